' Stand-in for the commercial SpreadsheetGear library, which no package registry here serves.
' It holds only the members that FrmRemoveMacro and MyAddVND call, and the library's interfaces
' are plain classes here. NPOI reads a file (GetWorkbook), calculates formulas (Text) and writes
' an Excel 97-2003 file (SaveAs); in between, a workbook keeps its sheets, cells and names in
' lists and dictionaries. Formulas are kept in NPOI's syntax and shown in the workbook's culture.

Public Enum FileFormat
    Excel8
End Enum

Public Enum SheetVisibility
    Visible
    Hidden
    VeryHidden
End Enum

Public NotInheritable Class Factory
    Private Sub New()
    End Sub

    ' A new workbook with one sheet.
    Public Shared Function GetWorkbook(culture As CultureInfo) As IWorkbook
        Dim book As New IWorkbook(culture, Nothing)
        book.Worksheets.Add()
        Return book
    End Function

    ' Opens the file by its content, whatever its extension.
    Public Shared Function GetWorkbook(fileName As String, culture As CultureInfo) As IWorkbook
        Dim book As New IWorkbook(culture, fileName)
        Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            book.Load(SS.WorkbookFactory.Create(stream))
        End Using
        Return book
    End Function
End Class

Public Class IWorkbook
    Friend ReadOnly Culture As CultureInfo
    Friend ReadOnly FullName As String
    Friend Active As IWorksheet
    ' The NPOI copy that Text calculates on, made again after any change.
    Private Calculated As HSSFWorkbook
    Private Evaluator As HSSFFormulaEvaluator

    Public ReadOnly Property WorkbookSet As IWorkbookSet
    Public ReadOnly Property Worksheets As IWorksheets
    Public ReadOnly Property Names As INames

    Friend Sub New(culture As CultureInfo, fullName As String)
        Me.Culture = culture
        Me.FullName = fullName
        WorkbookSet = New IWorkbookSet(Me)
        Worksheets = New IWorksheets(Me)
        Names = New INames(Me)
    End Sub

    Public ReadOnly Property Sheets As IWorksheets
        Get
            Return Worksheets
        End Get
    End Property

    ''' <summary>
    ''' Only each cell's formula and value, the sheet visibility and the defined names are read.
    ''' Cell formats, column widths and merged areas are dropped, so a workbook saved from here
    ''' loses them, where SpreadsheetGear keeps them.
    ''' </summary>
    Friend Sub Load(book As SS.IWorkbook)
        For i As Integer = 0 To book.NumberOfSheets - 1
            Dim sheet As IWorksheet = Worksheets.Add(book.GetSheetName(i))
            sheet.Visible = If(book.IsSheetVeryHidden(i), SheetVisibility.VeryHidden, If(book.IsSheetHidden(i), SheetVisibility.Hidden, SheetVisibility.Visible))
            For Each row As SS.IRow In book.GetSheetAt(i)
                For Each source As SS.ICell In row.Cells
                    Dim type As SS.CellType = source.CellType
                    Dim formula As String = Nothing
                    If type = SS.CellType.Formula Then
                        formula = source.CellFormula
                        type = source.CachedFormulaResultType
                    End If
                    Dim value As Object = Nothing
                    Select Case type
                        Case SS.CellType.Numeric : value = source.NumericCellValue
                        Case SS.CellType.String : value = source.StringCellValue
                        Case SS.CellType.Boolean : value = source.BooleanCellValue
                        Case SS.CellType.Error : value = ErrorEval.GetText(source.ErrorCellValue)
                    End Select
                    If formula IsNot Nothing OrElse value IsNot Nothing Then
                        sheet.Data((source.RowIndex, source.ColumnIndex)) = New Cell With {.Formula = formula, .Value = value}
                    End If
                Next
            Next
        Next
        ' A function name, such as a macro's that a formula calls, refers to nothing.
        For Each name As SS.IName In book.GetAllNames().Where(Function(n) Not n.IsFunctionName)
            Names.List.Add(New IName(Me, name.NameName, name.RefersToFormula))
        Next
    End Sub

    Friend Sub Changed()
        Calculated = Nothing
    End Sub

    ' Builds the NPOI workbook: sheets and names, and with cells, what the cells hold.
    Friend Function ToNpoi(withCells As Boolean) As HSSFWorkbook
        Dim book As New HSSFWorkbook()
        book.AddToolPack(WorkbookSet.Finder())
        For Each sheet As IWorksheet In Worksheets
            book.CreateSheet(sheet.Name)
            book.SetSheetHidden(book.NumberOfSheets - 1, CType(sheet.Visible, SS.SheetState))
        Next
        For Each name As IName In Names
            Dim created As SS.IName = book.CreateName()
            Try
                created.NameName = name.Name
                created.RefersToFormula = name.Formula
            Catch ex As Exception
                book.RemoveName(created)
            End Try
        Next
        If Not withCells Then Return book
        For Each sheet As IWorksheet In Worksheets
            Dim target As SS.ISheet = book.GetSheet(sheet.Name)
            For Each entry As KeyValuePair(Of (Integer, Integer), Cell) In sheet.Data
                Dim row As SS.IRow = If(target.GetRow(entry.Key.Item1), target.CreateRow(entry.Key.Item1))
                Dim cell As SS.ICell = row.CreateCell(entry.Key.Item2)
                If entry.Value.Formula IsNot Nothing Then
                    Try
                        cell.SetCellFormula(entry.Value.Formula)
                    Catch ex As Exception
                        ' Outside an Excel 97-2003 formula (a reference past row 65536, say): the value stays.
                    End Try
                End If
                Dim value As Object = entry.Value.Value
                If TypeOf value Is Double Then
                    cell.SetCellValue(CDbl(value))
                ElseIf TypeOf value Is Boolean Then
                    cell.SetCellValue(CBool(value))
                ElseIf value IsNot Nothing Then
                    cell.SetCellValue(CStr(value))
                End If
            Next
        Next
        Return book
    End Function

    Friend Function Calculate(sheet As IWorksheet, row As Integer, column As Integer) As Object
        If Calculated Is Nothing Then
            Calculated = ToNpoi(True)
            Evaluator = HSSFFormulaEvaluator.Create(Calculated, Nothing, WorkbookSet.Finder())
        End If
        Dim result As SS.CellValue = Evaluator.Evaluate(Calculated.GetSheet(sheet.Name).GetRow(row).GetCell(column))
        Select Case result.CellType
            Case SS.CellType.Numeric : Return result.NumberValue
            Case SS.CellType.Boolean : Return result.BooleanValue
            Case SS.CellType.Error : Return ErrorEval.GetText(result.ErrorValue)
        End Select
        Return result.StringValue
    End Function

    Public Sub SaveAs(fileName As String, format As FileFormat)
        Dim book As HSSFWorkbook = ToNpoi(True)
        Dim selected As Integer = Worksheets.List.IndexOf(Active)
        If selected >= 0 Then
            book.SetActiveSheet(selected)
            book.SetSelectedTab(selected)
        End If
        Using stream As New FileStream(fileName, FileMode.Create)
            book.Write(stream)
        End Using
    End Sub

    Public Sub Close()
        Changed()
        Worksheets.List.Clear()
        Names.List.Clear()
    End Sub

    ' A value as a cell shows it.
    Friend Function Show(value As Object) As String
        If TypeOf value Is Double Then Return CDbl(value).ToString(Culture)
        If TypeOf value Is Boolean Then Return If(CBool(value), "TRUE", "FALSE")
        Return CStr(value)
    End Function

    Friend Function ToCulture(formula As String) As String
        Return Translate(formula, ",", ".", Culture.TextInfo.ListSeparator, Culture.NumberFormat.NumberDecimalSeparator)
    End Function

    Friend Function FromCulture(formula As String) As String
        Return Translate(formula, Culture.TextInfo.ListSeparator, Culture.NumberFormat.NumberDecimalSeparator, ",", ".")
    End Function

    ' Swaps the list and decimal separators outside "strings" and 'sheet names'.
    Private Shared Function Translate(formula As String, list As String, point As String, toList As String, toPoint As String) As String
        Dim pattern As String = """(?:[^""]|"""")*""|'(?:[^']|'')*'|" & Regex.Escape(list) & "|(?<![\p{L}_])" & Regex.Escape(point) & "(?=\d)"
        Return Regex.Replace(formula, pattern, Function(m) If(m.Value = list, toList, If(m.Value = point, toPoint, m.Value)))
    End Function

    ' Points each sheet-qualified reference at the sheet in this workbook's file, as
    ' 'C:\folder\[file.xls]Sheet'!A1.
    Friend Function LinkFrom(formula As String) As String
        If FullName Is Nothing Then Return formula
        Dim cut As Integer = FullName.LastIndexOf(Path.DirectorySeparatorChar)
        Dim prefix As String = FullName.Substring(0, cut + 1) & "[" & FullName.Substring(cut + 1) & "]"
        Return Regex.Replace(formula, """(?:[^""]|"""")*""|(?:'((?:[^']|'')+)'|([\p{L}\p{N}_.]+))!",
                             Function(m) If(m.Value.StartsWith(""""), m.Value, "'" & prefix & m.Groups(1).Value & m.Groups(2).Value & "'!"))
    End Function
End Class

Public Class IWorkbookSet
    Private ReadOnly Book As IWorkbook
    Private ReadOnly Functions As New List(Of CustomFunctions.Function)

    Friend Sub New(book As IWorkbook)
        Me.Book = book
    End Sub

    Public Sub GetLock()
        Threading.Monitor.Enter(Me)
    End Sub

    Public Sub ReleaseLock()
        Threading.Monitor.Exit(Me)
    End Sub

    ' Lets the formulas of the set's workbooks call the function.
    Public Sub Add(customFunction As CustomFunctions.Function)
        Functions.Add(customFunction)
        Book.Changed()
    End Sub

    Friend Function Finder() As UDFFinder
        Return New DefaultUDFFinder(Functions.Select(Function(f) f.Name).ToArray(), Functions.ToArray())
    End Function
End Class

' What a workbook holds in order; For Each walks it.
Public MustInherit Class WorkbookList(Of T)
    Implements IEnumerable(Of T)
    Friend ReadOnly Book As IWorkbook
    Friend ReadOnly List As New List(Of T)

    Friend Sub New(book As IWorkbook)
        Me.Book = book
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return List.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class IWorksheets
    Inherits WorkbookList(Of IWorksheet)

    Friend Sub New(book As IWorkbook)
        MyBase.New(book)
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As IWorksheet
        Get
            Return List(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As IWorksheet
        Get
            Return List.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ' Appends a sheet under a free default name.
    Public Function Add() As IWorksheet
        Dim number As Integer = List.Count + 1
        While Item("Sheet" & number) IsNot Nothing
            number += 1
        End While
        Return Add("Sheet" & number)
    End Function

    Friend Function Add(name As String) As IWorksheet
        Dim sheet As New IWorksheet(Book, name)
        List.Add(sheet)
        Book.Changed()
        Return sheet
    End Function
End Class

Friend Class Cell
    Public Formula As String
    Public Value As Object
End Class

Public Class IWorksheet
    Friend ReadOnly Book As IWorkbook
    Friend ReadOnly Data As New Dictionary(Of (Integer, Integer), Cell)
    Private SheetName As String

    Public Property Visible As SheetVisibility

    Friend Sub New(book As IWorkbook, name As String)
        Me.Book = book
        SheetName = name
    End Sub

    Public Property Name As String
        Get
            Return SheetName
        End Get
        Set(value As String)
            SheetName = value
            Book.Changed()
        End Set
    End Property

    ' All the cells of an Excel 97-2003 sheet.
    Public ReadOnly Property Cells As IRange
        Get
            Return New IRange(Me, 0, 0, 65535, 255)
        End Get
    End Property

    ' From the first to the last used cell.
    Public ReadOnly Property UsedRange As IRange
        Get
            If Data.Count = 0 Then Return Cells(0, 0)
            Return New IRange(Me, Data.Keys.Min(Function(k) k.Item1), Data.Keys.Min(Function(k) k.Item2),
                              Data.Keys.Max(Function(k) k.Item1), Data.Keys.Max(Function(k) k.Item2))
        End Get
    End Property

    Public Sub [Select]()
        Book.Active = Me
    End Sub

    Public Sub Delete()
        Book.Worksheets.List.Remove(Me)
        Book.Changed()
    End Sub
End Class

Public Class IRange
    Implements IEnumerable(Of IRange)
    Private ReadOnly Sheet As IWorksheet
    Private ReadOnly Row1, Column1, Row2, Column2 As Integer

    Friend Sub New(sheet As IWorksheet, row1 As Integer, column1 As Integer, row2 As Integer, column2 As Integer)
        Me.Sheet = sheet
        Me.Row1 = row1
        Me.Column1 = column1
        Me.Row2 = row2
        Me.Column2 = column2
    End Sub

    ' The cell at (row, column) from this range's top left, both zero-based.
    Default Public ReadOnly Property Item(row As Integer, column As Integer) As IRange
        Get
            Return New IRange(Sheet, Row1 + row, Column1 + column, Row1 + row, Column1 + column)
        End Get
    End Property

    Default Public ReadOnly Property Item(address As String) As IRange
        Get
            Dim reference As New CellReference(address)
            Return Item(reference.Row, reference.Col)
        End Get
    End Property

    Public ReadOnly Property Row As Integer
        Get
            Return Row1
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return Column1
        End Get
    End Property

    Public ReadOnly Property RowCount As Integer
        Get
            Return Row2 - Row1 + 1
        End Get
    End Property

    Private ReadOnly Property Cell As Cell
        Get
            Dim found As Cell = Nothing
            Sheet.Data.TryGetValue((Row1, Column1), found)
            Return found
        End Get
    End Property

    ''' <summary>
    ''' Only the top-left cell of the range is written. Setting Value or Formula on a range of
    ''' several cells therefore changes one cell here, whereas SpreadsheetGear fills every cell of
    ''' the range.
    ''' </summary>
    Private Sub Store(formula As String, value As Object)
        If formula Is Nothing AndAlso value Is Nothing Then
            Sheet.Data.Remove((Row1, Column1))
        Else
            Sheet.Data((Row1, Column1)) = New Cell With {.Formula = formula, .Value = value}
        End If
        Sheet.Book.Changed()
    End Sub

    ' "=..." for a formula, the constant's text otherwise, "" when empty.
    Public Property Formula As String
        Get
            If Cell Is Nothing Then Return ""
            If Cell.Formula IsNot Nothing Then Return "=" & Sheet.Book.ToCulture(Cell.Formula)
            Return Sheet.Book.Show(Cell.Value)
        End Get
        Set(text As String)
            Dim number As Double
            If String.IsNullOrEmpty(text) Then
                Store(Nothing, Nothing)
            ElseIf text.StartsWith("=") Then
                ' The formula is stored without being parsed and beside the cell's old value. A
                ' malformed formula is therefore not rejected here as SpreadsheetGear rejects it:
                ' it surfaces only when Text calculates, or it is dropped by ToNpoi on save.
                Store(Sheet.Book.FromCulture(text.Substring(1)), Value)
            ElseIf Double.TryParse(text, NumberStyles.Float, Sheet.Book.Culture, number) Then
                Store(Nothing, number)
            Else
                Store(Nothing, text)
            End If
        End Set
    End Property

    ' For a formula, its last calculated value.
    Public Property Value As Object
        Get
            ' Nothing is calculated here. A formula cell gives the result cached in the file it
            ' was read from, or whatever value the cell held before the formula was set, while
            ' SpreadsheetGear calculates before answering.
            Return Cell?.Value
        End Get
        Set(newValue As Object)
            If TypeOf newValue Is String OrElse TypeOf newValue Is Boolean OrElse newValue Is Nothing Then
                Store(Nothing, newValue)
            Else
                Store(Nothing, CDbl(newValue))
            End If
        End Set
    End Property

    ' What the cell shows, its formula calculated.
    Public ReadOnly Property Text As String
        Get
            If Cell Is Nothing Then Return ""
            ' Numbers are shown with Double.ToString in the workbook culture and no number format,
            ' so 1234.5 in fr-FR shows as 1234,5 whatever format SpreadsheetGear would apply to
            ' the cell.
            If Cell.Formula Is Nothing Then Return Sheet.Book.Show(Cell.Value)
            Try
                Return Sheet.Book.Show(Sheet.Book.Calculate(Sheet, Row1, Column1))
            Catch ex As NotImplementedException
                ' It calls a function that neither NPOI nor the set has, such as a macro's: the
                ' value it had when the file was saved.
                Return Sheet.Book.Show(Cell.Value)
            End Try
        End Get
    End Property

    ' Copies the cells to the same place from the destination's top left; copied to another
    ' workbook, a formula's references to sheets point back at this workbook's file.
    Public Sub Copy(destination As IRange)
        Dim target As IWorksheet = destination.Sheet
        ' Formula text is copied unchanged, so relative references keep pointing at the same cells
        ' instead of moving by the offset as they do in a SpreadsheetGear copy.
        For Each entry As KeyValuePair(Of (Integer, Integer), Cell) In Sheet.Data.ToList()
            Dim row As Integer = entry.Key.Item1, column As Integer = entry.Key.Item2
            If row < Row1 OrElse row > Row2 OrElse column < Column1 OrElse column > Column2 Then Continue For
            Dim formula As String = entry.Value.Formula
            If formula IsNot Nothing AndAlso target.Book IsNot Sheet.Book Then formula = Sheet.Book.LinkFrom(formula)
            target.Data((row - Row1 + destination.Row1, column - Column1 + destination.Column1)) = New Cell With {.Formula = formula, .Value = entry.Value.Value}
        Next
        target.Book.Changed()
    End Sub

    ' The cells one by one, row by row.
    Public Iterator Function GetEnumerator() As IEnumerator(Of IRange) Implements IEnumerable(Of IRange).GetEnumerator
        For r As Integer = 0 To Row2 - Row1
            For c As Integer = 0 To Column2 - Column1
                Yield Item(r, c)
            Next
        Next
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class INames
    Inherits WorkbookList(Of IName)

    Friend Sub New(book As IWorkbook)
        MyBase.New(book)
    End Sub

    ' NPOI checks the name and parses the formula against the workbook's sheets and names; it
    ' throws on either.
    Public Function Add(name As String, refersTo As String) As IName
        Dim check As SS.IName = Book.ToNpoi(False).CreateName()
        check.NameName = name
        check.RefersToFormula = Book.FromCulture(refersTo.TrimStart("="c))
        Dim added As New IName(Book, name, check.RefersToFormula)
        List.Add(added)
        Book.Changed()
        Return added
    End Function
End Class

Public Class IName
    Private ReadOnly Book As IWorkbook
    Public ReadOnly Property Name As String
    Friend ReadOnly Formula As String

    Friend Sub New(book As IWorkbook, name As String, formula As String)
        Me.Book = book
        Me.Name = name
        Me.Formula = formula
    End Sub

    Public ReadOnly Property RefersTo As String
        Get
            Return "=" & Book.ToCulture(Formula)
        End Get
    End Property
End Class

Namespace CustomFunctions
    Public Enum Volatility
        Invariant
    End Enum

    Public Enum ValueType
        Text
    End Enum

    ' A function that the formulas of a workbook set can call; NPOI calls it as a user function.
    ' Its result is always text here, so the volatility and value type are not used.
    Public MustInherit Class [Function]
        Implements FreeRefFunction
        Public ReadOnly Property Name As String

        Protected Sub New(name As String, volatility As Volatility, valueType As ValueType)
            Me.Name = name
        End Sub

        Public MustOverride Sub Evaluate(arguments As IArguments, result As IValue)

        Private Function Calculate(args As ValueEval(), context As OperationEvaluationContext) As ValueEval Implements FreeRefFunction.Evaluate
            Try
                Dim result As New IValue()
                Evaluate(New IArguments(args, context), result)
                Return New StringEval(result.Text)
            Catch ex As EvaluationException
                Return ex.GetErrorEval()
            End Try
        End Function
    End Class

    Public Class IArguments
        Private ReadOnly Args As ValueEval()
        Private ReadOnly Context As OperationEvaluationContext

        Friend Sub New(args As ValueEval(), context As OperationEvaluationContext)
            Me.Args = args
            Me.Context = context
        End Sub

        Public Function GetNumber(index As Integer) As Double
            Return OperandResolver.CoerceValueToDouble(OperandResolver.GetSingleValue(Args(index), Context.RowIndex, Context.ColumnIndex))
        End Function
    End Class

    Public Class IValue
        Public Property Text As String
    End Class
End Namespace
