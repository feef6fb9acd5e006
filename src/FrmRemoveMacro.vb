' Turns a chosen spreadsheet into a stripped copy. The source is opened with SpreadsheetGear, and
' each worksheet's cells and visibility, plus the defined names, are copied into a fresh workbook
' that is saved in Excel 97-2003 format. Cells whose formula contains "=vnd(" are recorded with
' their displayed text before copying, and that text is written back as a plain value afterwards.
' On a sheet named Tiên lượng, column K formulas containing ";KQ;" have KQ replaced by an
' expression built from column C of the same row.
Imports System.Globalization
Imports SpreadsheetGear

Public Class FrmRemoveMacro
    Private File1 As String
    Private File2 As String
    ''' <summary>
    ''' One recorded vnd cell: its sheet name, its zero-based row and column as SpreadsheetGear
    ''' reports them, and the text it displayed.
    ''' </summary>
    Private Structure StrucVND
        Dim SheetName As String
        Dim Row As Integer
        Dim Col As Integer
        Dim CongTHuc As String
    End Structure
    ''' <summary>
    ''' Refilled on each run while the source is scanned, then replayed into the copy once its
    ''' formulas have been rewritten.
    ''' </summary>
    Private ListVND As New List(Of StrucVND)
    Private Sub cmdhuybo_Click(sender As Object, e As EventArgs) Handles cmdhuybo.Click
        Me.Close()
    End Sub

    Private Sub CmdChonExcel_Click(sender As Object, e As EventArgs) Handles CmdChonExcel.Click
        Try
            ' The option only changes the dialog title and filter; the conversion handles any
            ' picked file the same way.
            If OptExcel.Checked = True Then
                OpenFileDialog1.Title = "Chọn tệp Excel"
                OpenFileDialog1.Filter = "Tệp Excel(* .xls, * .xlsx)|*.xls*"
            Else
                OpenFileDialog1.Title = "Chọn tệp dự toán"
                OpenFileDialog1.Filter = "Tệp dự toán Delta (*.dtc8)|*.dtc8"
            End If
            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                TxtFilename.Text = OpenFileDialog1.FileName
                ' The convert button stays disabled until a file has been picked here.
                Cmdremovemacro.Enabled = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Thông báo")
        End Try
    End Sub

    Private Sub OptDuToan_CheckedChanged(sender As Object, e As EventArgs) Handles OptDuToan.CheckedChanged
        If OptDuToan.Checked = True Then CmdChonExcel.Text = "&Chọn tệp dự toán" Else CmdChonExcel.Text = "&Chọn tệp Excel"

    End Sub

    Private Sub Cmdremovemacro_Click(sender As Object, e As EventArgs) Handles Cmdremovemacro.Click
        Dim MyWKB As IWorkbook = Nothing
        Dim MyWKB1 As IWorkbook = Nothing
        ' Both workbooks use the fr-FR culture, so formula text here separates arguments with
        ' semicolons, as the ";KQ;" test and strSum expect.
        Dim MyCultureInfo As New CultureInfo("fr-FR")
        Dim Wsh1 As IWorksheet
        Dim strFormulor, Macro As String
        Dim MoSubTL As Boolean = False
        Dim SheetTL = "Tiên lượng"
        Dim ListTLRange As New List(Of IRange)

        Try
            File1 = TxtFilename.Text
            If System.IO.File.Exists(File1) = False Then
                MsgBox("Têp: " + File1 + vbCrLf + "Không tồn tại, vui lòng chọn lại tệp excel khác", vbInformation, "Thông báo")
                TxtFilename.Focus()
                Exit Sub
            End If
            ' For "C:\du an\a.xls" this gives "C:\du an\[a.xls]", the text a formula uses to point
            ' into the source file; removing it later leaves references within the new workbook.
            Dim Folder1 As String = File1.Substring(0, File1.LastIndexOf(IO.Path.DirectorySeparatorChar)) + IO.Path.DirectorySeparatorChar + "[" + File1.Substring(File1.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) + "]"
            Me.Cursor = Cursors.WaitCursor
            Cmdremovemacro.Enabled = False
            cmdhuybo.Enabled = False
            CmdChonExcel.Enabled = False
            Dim dot As Integer = File1.LastIndexOf(".")
            ' For example "C:\du an\a.xls" becomes "C:\du an\a_Clean.xls". When the box is
            ' unchecked, the source file itself is overwritten. The copy is saved as an Excel 97-2003
            ' file, so an .xlsx, .xlsm or .xlsb name takes ".xls" instead.
            If ChkDoiTenFile.Checked = True Then File2 = File1.Substring(0, dot) + "_Clean" + "." + File1.Substring(dot + 1) Else File2 = File1
            If IO.Path.GetExtension(File2).ToLower.StartsWith(".xls") Then File2 = IO.Path.ChangeExtension(File2, ".xls")

            LblStatus.Text = "Opening.."
            LblStatus.Refresh()
            MyWKB = Factory.GetWorkbook(File1, MyCultureInfo)
            ' Both workbook sets stay locked for the whole run, and the Finally block releases
            ' both locks and closes both workbooks, including after errors or the early exit on a
            ' locked target.
            MyWKB.WorkbookSet.GetLock()
            ' The same MyAddVND.MyAddVNDSingleton object is added to both workbook sets, so the
            ' source and the copy share it.
            MyWKB.WorkbookSet.Add(MyAddVND.MyAddVNDSingleton)
            LblStatus.Text = "Opening1.."
            LblStatus.Refresh()
            MyWKB1 = Factory.GetWorkbook(MyCultureInfo)
            MyWKB1.WorkbookSet.GetLock()
            MyWKB1.WorkbookSet.Add(MyAddVND.MyAddVNDSingleton)
            ' The new workbook's starting sheet gets a name unlikely to clash with a copied sheet,
            ' and it is deleted at the end.
            MyWKB1.Sheets(0).Name = "willdelete888"
            ListVND = New List(Of StrucVND)
            For Each Wsh1 In MyWKB.Worksheets
                LblStatus.Text = "getting vnd .. " + Wsh1.Name
                LblStatus.Refresh()
                For Each foundCell As IRange In Wsh1.UsedRange
                    If Not (foundCell Is Nothing) Then
                        If Not foundCell.Formula Is Nothing Then
                            strFormulor = foundCell.Formula
                            If strFormulor <> "" Then
                                If strFormulor.StartsWith("=") Then
                                    ' Only formulas containing the exact text "=vnd(" are
                                    ' recorded, and Text keeps the formatted value the cell shows
                                    ' rather than its raw value.
                                    If strFormulor.Contains("=vnd(") Then
                                        Dim MyStruc As New StrucVND With {
                                                .SheetName = Wsh1.Name,
                                                .Row = foundCell.Row,
                                                .Col = foundCell.Column,
                                                .CongTHuc = foundCell.Text
                                            }
                                        ListVND.Add(MyStruc)

                                    End If
                                End If
                            End If
                        End If

                    End If
                Next foundCell
            Next Wsh1
            Dim wshtmp As IWorksheet
            For Each Wsh1 In MyWKB.Worksheets
                wshtmp = MyWKB1.Worksheets.Add()
                wshtmp.Name = Wsh1.Name

                ' Any casing of the name matches, and SheetTL keeps the actual spelling so the
                ' later lookup by name succeeds.
                If Wsh1.Name.ToUpper = "TIÊN LƯỢNG" Then
                    SheetTL = Wsh1.Name
                    MoSubTL = True
                End If
                wshtmp.Visible = Wsh1.Visible           ' Copy properties
                Wsh1.Cells.Copy(wshtmp.Cells("A1"))      ' Copy data
                LblStatus.Text = "Copying worksheet.. " + Wsh1.Name
                LblStatus.Refresh()

            Next Wsh1
            If MoSubTL = True Then
                Dim WshTL As IWorksheet = MyWKB1.Worksheets(SheetTL)
                ' Reads column C of the row, appends "=", takes the part after the first "=",
                ' removes every "=", and uses the number if VALUE succeeds, else 0. For example,
                ' "2*3=6" gives "2*3=6=", then "6=", then "6", and so 6. Text with no "=", such as
                ' "abc", leaves "" and so 0.
                Dim strSum As String = "IF(ISNUMBER(VALUE(SUBSTITUTE(MID('Tiên lượng'!$C@dong&""="";FIND(""="";'Tiên lượng'!$C@dong&""="";1)+1;LEN('Tiên lượng'!$C@dong&""="")-FIND(""="";'Tiên lượng'!$C@dong&""="")+1);""="";"""")));VALUE(SUBSTITUTE(MID('Tiên lượng'!$C@dong&""="";FIND(""="";'Tiên lượng'!$C@dong&""="";1)+1;LEN('Tiên lượng'!$C@dong&""="")-FIND(""="";'Tiên lượng'!$C@dong&""="")+1);""="";""""));0)"
                Dim formu10 As String = ""

                ' Rows are zero-based, so the loop runs from row 0 to the last used row. Column
                ' index 10 is column K, and i + 1 is the one-based row number that the $C
                ' reference in strSum needs.
                For i As Integer = 0 To WshTL.UsedRange.Row + WshTL.UsedRange.RowCount - 1
                    If WshTL.Cells(i, 10).Value Is Nothing = False Then
                        If WshTL.Cells(i, 10).Formula Is Nothing = False Then
                            formu10 = WshTL.Cells(i, 10).Formula
                            If formu10.Contains(";KQ;") Then
                                Dim newformu10 As String = strSum.Replace("@dong", (i + 1).ToString)
                                ' Every "KQ" in the formula is replaced, not only the one between
                                ' semicolons.
                                formu10 = formu10.Replace("KQ", newformu10)
                                WshTL.Cells(i, 10).Formula = formu10
                            End If
                        End If
                    End If
                Next
            End If


            For Each oName As IName In MyWKB.Names
                ' Each name is copied on its own, so a failure shows its message and the loop goes
                ' on with the next name.
                Try
                    MyWKB1.Names.Add(oName.Name, oName.RefersTo)
                    LblStatus.Text = "Copying Names.. " + oName.Name
                    LblStatus.Refresh()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Next
            'remove link excel
            For Each Wsh As IWorksheet In MyWKB1.Worksheets
                LblStatus.Text = "Update formula.. " + Wsh.Name
                LblStatus.Refresh()
                For Each foundCell As IRange In Wsh.UsedRange
                    If Not (foundCell Is Nothing) Then

                        strFormulor = foundCell.Formula
                        If strFormulor <> "" Then
                            If strFormulor.StartsWith("=") Then
                                ' Only formula text starting with "=" is touched. Constants are
                                ' left alone, and the cleaned formula is assigned back in place.
                                strFormulor = strFormulor.Replace(Folder1, "")
                                foundCell.Formula = strFormulor

                            End If
                        End If
                    End If
                Next foundCell
            Next Wsh
            ' These writes come after the link pass, so the recorded vnd cells end up holding
            ' constant text instead of formulas.
            For Each MyVnd As StrucVND In ListVND
                MyWKB1.Worksheets(MyVnd.SheetName).Cells(MyVnd.Row, MyVnd.Col).Value = MyVnd.CongTHuc
            Next MyVnd
            ' Worksheets.Add put every copied sheet after the placeholder, so index 0 is still the
            ' placeholder.
            MyWKB1.Sheets(0).Delete()
            ' Makes the Tiên lượng sheet the active one when the saved file opens. When no sheet
            ' has that name, nothing is selected here.
            For Each wshtmp In MyWKB1.Worksheets
                If SheetTL = wshtmp.Name Then
                    wshtmp.Select()
                    Exit For
                End If
            Next
            Try
                ' FileFormat.Excel8 writes the Excel 97-2003 format that the .xls name chosen
                ' above matches.
                MyWKB1.SaveAs(File2, FileFormat.Excel8)
                LblStatus.Text = "Saving.. "
                LblStatus.Refresh()
                MsgBox("Đã chuyển đổi xong, quý khách yên tâm gửi Email ", vbInformation, "Thông báo")
                LblStatus.Text = "Đã diệt xong"
                LblStatus.Refresh()
                ' Opens Explorer on the output folder so the saved file can be found.
                System.Diagnostics.Process.Start("explorer.exe", System.IO.Path.GetDirectoryName(File2))
            Catch ex As Exception
                ' &H80070020 is the sharing violation of a target that another program holds open.
                If ex.HResult = &H80070020 Then
                    MsgBox("File: " + File2 + vbCrLf + "Dang ở bởi excel, vui lòng đóng lại trước rồi bấm nút Diệt Virus", vbExclamation, "Thông báo")
                    LblStatus.Text = "File đích đang mở"
                    LblStatus.Refresh()
                    Exit Sub
                End If
                MsgBox(ex.Message)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If MyWKB IsNot Nothing Then
                MyWKB.WorkbookSet.ReleaseLock()
                MyWKB.Close()
            End If
            If MyWKB1 IsNot Nothing Then
                MyWKB1.WorkbookSet.ReleaseLock()
                MyWKB1.Close()
            End If
            Me.Cursor = Cursors.Default
            Cmdremovemacro.Enabled = True
            cmdhuybo.Enabled = True
            CmdChonExcel.Enabled = True
        End Try
    End Sub

    Private Sub FrmRemoveMacro_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim FilePath As String
        ' The program ends at once when SpreadsheetGear.dll is not in the application folder,
        ' because every conversion depends on it.
        FilePath = My.Application.Info.DirectoryPath + "\SpreadsheetGear.dll"
        If Not System.IO.File.Exists(FilePath) Then
            MsgBox("Bạn cần để File chạy này trong thư mục cài dự toán (C:\delta8.x)", vbInformation, "Thông báo")
            End
        End If

    End Sub
End Class
