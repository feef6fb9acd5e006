<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test parallelization is turned off for the assembly because Open's timer closes every open form
''' other than its own form, which would close the forms of tests running at the same time.
''' </summary>
Public Class FrmRemoveMacroTests
    ''' <summary>
    ''' French culture has a semicolon as its list separator and a comma as its decimal separator,
    ''' so formulas here are written as =IF(TRUE;KQ;0) and the workbook translates them to commas
    ''' for NPOI.
    ''' </summary>
    Private Shared ReadOnly Fr As New CultureInfo("fr-FR")

    ' Shows the form, and closes each message box that comes up over it.
    Private Shared Function Open() As FrmRemoveMacro
        Dim form As New FrmRemoveMacro()
        form.Show()
        ' A Windows Forms timer ticks on the UI thread inside whatever message loop is running,
        ' including the modal loop of a window raised during PerformClick. So every 100 ms tick
        ' closes each other open form, and the click can return.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each other As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If other IsNot form Then other.Close()
                                    Next
                                End Sub
        ' Disposing the timer with its form stops it from closing forms that a later test opens.
        AddHandler form.FormClosed, Sub() closer.Dispose()
        closer.Start()
        Return form
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        ' Looks only among the form's direct controls, by their Name. A control inside a panel or
        ' group box is not found, and the cast then gives Nothing.
        Return CType(form.Controls(name), T)
    End Function

    ' Puts the path in the box and clicks "Gỡ bỏ Macro"; gives the status it ends with.
    Private Shared Function Clean(path As String, Optional rename As Boolean = True) As String
        Dim form As FrmRemoveMacro = Open()
        Find(Of CheckBox)(form, "ChkDoiTenFile").Checked = rename
        Find(Of TextBox)(form, "TxtFilename").Text = path
        Dim button As Button = Find(Of Button)(form, "Cmdremovemacro")
        ' PerformClick does nothing on a disabled button, so the button is enabled in case the
        ' form keeps it disabled until a file is chosen.
        button.Enabled = True
        button.PerformClick()
        ' The click handler has run to its end inside PerformClick, so the label already holds the
        ' final status.
        Dim status As String = Find(Of Label)(form, "LblStatus").Text
        form.Close()
        Return status
    End Function

    ' A workbook with a quantity sheet, a data sheet with vnd cells, a hidden sheet and a name.
    Private Shared Function MakeSource() As String
        ' A fresh folder for each source keeps each test's _Clean copies apart, and the
        ' Assert.Single checks on the folder rely on that.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim book As IWorkbook = Factory.GetWorkbook(Fr)
        book.WorkbookSet.Add(MyAddVND.MyAddVNDSingleton)
        Dim quantities As IWorksheet = book.Worksheets(0)
        quantities.Name = "Tiên lượng"
        Dim data As IWorksheet = book.Worksheets.Add()
        data.Name = "Data"
        book.Worksheets.Add().Name = "An"
        book.Worksheets("An").Visible = SheetVisibility.Hidden
        book.Names.Add("KQ", "='Tiên lượng'!$C$1")
        ' Both C cells are set through Value, so they hold text, not numbers. "2x3=6" has a number
        ' after "=", and "12" has none; the asserts on K1 and K2 expect 6 and 0 from them.
        quantities.Cells("C1").Value = "2x3=6"
        quantities.Cells("C2").Value = "12"
        quantities.Cells("K1").Formula = "=IF(TRUE;KQ;0)"
        quantities.Cells("K2").Formula = "=IF(TRUE;KQ;0)"
        quantities.Cells("D1").Formula = "=Data!A1*2"
        ' The Integer is stored as the Double 1234567, so B2 calculates vnd(1234568).
        data.Cells("A1").Value = 1234567
        data.Cells("B1").Formula = "=vnd(A1)"
        data.Cells("B2").Formula = "=vnd(A1+1)"
        ' The .dtc8 extension makes no difference to the file: SaveAs always builds an Excel
        ' 97-2003 workbook, and GetWorkbook opens a file by its content.
        Dim source As String = Path.Combine(folder, "du toan.dtc8")
        book.SaveAs(source, FileFormat.Excel8)
        Return source
    End Function

    <Fact>
    Public Sub OptionsSetTheBrowseCaptionAndDongCloses()
        Dim form As FrmRemoveMacro = Open()
        Dim browse As Button = Find(Of Button)(form, "CmdChonExcel")
        Find(Of RadioButton)(form, "OptDuToan").Checked = True
        Assert.Equal("&Chọn tệp dự toán", browse.Text)
        Find(Of RadioButton)(form, "OptExcel").Checked = True
        Assert.Equal("&Chọn tệp Excel", browse.Text)
        Find(Of Button)(form, "cmdhuybo").PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub RemoveMacroWritesACleanCopy()
        Dim source As String = MakeSource()
        Assert.Equal("Đã diệt xong", Clean(source))

        Dim copy As IWorkbook = Factory.GetWorkbook(Path.Combine(Path.GetDirectoryName(source), "du toan_Clean.dtc8"), Fr)
        Assert.Equal({"Tiên lượng", "Data", "An"}, copy.Worksheets.Select(Function(s) s.Name))
        Assert.Equal(SheetVisibility.Hidden, copy.Worksheets("An").Visible)
        Dim data As IWorksheet = copy.Worksheets("Data")
        ' The vnd formula has been replaced by the text it gave, so Formula returns that text with
        ' no "=".
        Assert.Equal("Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi bảy đồng", data.Cells("B1").Formula)
        Assert.Equal("Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi tám đồng", data.Cells("B2").Formula)
        Dim quantities As IWorksheet = copy.Worksheets("Tiên lượng")
        Assert.Equal("=Data!A1*2", quantities.Cells("D1").Formula)
        ' Each K formula reads the number after "=" in column C of its own row.
        Assert.StartsWith("=IF(TRUE;IF(ISNUMBER(VALUE(SUBSTITUTE(MID('Tiên lượng'!$C1&", quantities.Cells("K1").Formula)
        Assert.Equal("6", quantities.Cells("K1").Text)
        Assert.Equal("0", quantities.Cells("K2").Text)
        Assert.Equal("='Tiên lượng'!$C$1", copy.Names.Single().RefersTo)
        Assert.Equal("KQ", copy.Names.Single().Name)
    End Sub

    <Fact>
    Public Sub RemoveMacroBranches()
        ' A path that does not exist: nothing is written.
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        Assert.Equal("Ready", Clean(missing))
        Assert.False(File.Exists(missing.Replace(".xls", "_Clean.xls")))

        ' "Đổi tên File" unchecked: the source itself becomes the clean copy.
        Dim source As String = MakeSource()
        Assert.Equal("Đã diệt xong", Clean(source, rename:=False))
        Assert.Equal("Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi bảy đồng", Factory.GetWorkbook(source, Fr).Worksheets("Data").Cells("B1").Formula)
        ' Only the source remains in its folder, so no separate _Clean file was written.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(source)))

        ' A target that another program holds open.
        source = MakeSource()
        ' FileShare.None makes any other attempt to open the target fail until the Using block
        ' ends.
        Using held As New FileStream(Path.Combine(Path.GetDirectoryName(source), "du toan_Clean.dtc8"), FileMode.Create, FileAccess.Write, FileShare.None)
            Assert.Equal("File đích đang mở", Clean(source))
        End Using

        ' An .xlsx source: the copy is an Excel 97-2003 file, so it is named .xls.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        source = Path.Combine(folder, "a.xlsx")
        Dim workbook As New NPOI.XSSF.UserModel.XSSFWorkbook()
        workbook.CreateSheet("Data").CreateRow(0).CreateCell(0).SetCellValue(5)
        Using stream As FileStream = File.Create(source)
            workbook.Write(stream)
        End Using
        Assert.Equal("Đã diệt xong", Clean(source))
        Assert.Equal("5", Factory.GetWorkbook(Path.Combine(folder, "a_Clean.xls"), Fr).Worksheets("Data").Cells("A1").Text)
        Assert.Single(Directory.GetFiles(folder, "a_Clean.*"))
    End Sub

    <Fact>
    Public Sub VndReadsAmountsInWords()
        ' Each key is an amount put into the cell's formula. For 1000005 the groups, lowest first,
        ' are 5, 0 and 1. Group 1 reads "một triệu" and the zero group is skipped. Group 5 is not
        ' the top group, so it is read with its hundreds as "không trăm linh năm". For -15, the
        ' single group 15 gives "mười lăm", with "âm" put in front.
        Dim expected As New Dictionary(Of String, String) From {
            {"0", "Không đồng"}, {"-15", "Âm mười lăm đồng"}, {"11", "Mười một đồng"}, {"14", "Mười bốn đồng"},
            {"15", "Mười lăm đồng"}, {"21", "Hai mươi mốt đồng"}, {"34", "Ba mươi tư đồng"}, {"105", "Một trăm linh năm đồng"},
            {"1234567", "Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi bảy đồng"},
            {"1000005", "Một triệu không trăm linh năm đồng"}, {"2000000000", "Hai tỷ đồng"},
            {"3000000000000", "Ba nghìn tỷ đồng"}}
        Dim book As IWorkbook = Factory.GetWorkbook(Fr)
        book.WorkbookSet.Add(MyAddVND.MyAddVNDSingleton)
        Dim cells As IRange = book.Worksheets(0).Cells
        Dim row As Integer = 0
        For Each amount As String In expected.Keys
            cells(row, 0).Formula = "=vnd(" & amount & ")"
            row += 1
        Next
        ' Keys and Values of an unchanged Dictionary enumerate in matching order, so row r holds
        ' the amount whose expected words are the r-th value. Text calculates each vnd call
        ' through the function registered on the workbook set above.
        Assert.Equal(expected.Values, Enumerable.Range(0, row).Select(Function(r) cells(r, 0).Text))
    End Sub
End Class
