' The worksheet function vnd(amount): the whole amount read in Vietnamese words, in đồng.
' For example =vnd(1234567) shows "Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi bảy đồng".
Public Class MyAddVND
    Inherits SpreadsheetGear.CustomFunctions.Function

    Public Shared ReadOnly MyAddVNDSingleton As New MyAddVND()

    Private Shared ReadOnly ChuSo() As String = {"không", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín"}
    Private Shared ReadOnly DonVi() As String = {"", " nghìn", " triệu", " tỷ", " nghìn tỷ", " triệu tỷ"}

    Private Sub New()
        MyBase.New("vnd", SpreadsheetGear.CustomFunctions.Volatility.Invariant, SpreadsheetGear.CustomFunctions.ValueType.Text)
    End Sub

    Public Overrides Sub Evaluate(arguments As SpreadsheetGear.CustomFunctions.IArguments, result As SpreadsheetGear.CustomFunctions.IValue)
        Dim soTien As Decimal = Math.Round(CDec(arguments.GetNumber(0)), MidpointRounding.AwayFromZero)
        Dim soDuong As Decimal = Math.Abs(soTien)
        ' Groups of three digits, the lowest first.
        Dim nhom As New List(Of Integer)
        Do
            nhom.Add(CInt(soDuong Mod 1000))
            soDuong = Decimal.Truncate(soDuong / 1000)
        Loop While soDuong > 0
        Dim chu As String = ""
        For i As Integer = nhom.Count - 1 To 0 Step -1
            If nhom(i) > 0 Then chu &= " " & DocNhom(nhom(i), i < nhom.Count - 1) & DonVi(i)
        Next
        If soTien = 0 Then chu = " không"
        If soTien < 0 Then chu = " âm" & chu
        chu = chu.Substring(1) & " đồng"
        result.Text = Char.ToUpper(chu(0)) & chu.Substring(1)
    End Sub

    ' One group of three digits; a group after the first is read with its hundreds.
    Private Shared Function DocNhom(so As Integer, duHangTram As Boolean) As String
        Dim tram As Integer = so \ 100, chuc As Integer = (so \ 10) Mod 10, donvi As Integer = so Mod 10
        Dim chu As New List(Of String)
        If duHangTram OrElse tram > 0 Then chu.Add(ChuSo(tram) & " trăm")
        If chuc = 0 Then
            If donvi > 0 AndAlso chu.Count > 0 Then chu.Add("linh")
        ElseIf chuc = 1 Then
            chu.Add("mười")
        Else
            chu.Add(ChuSo(chuc) & " mươi")
        End If
        If donvi = 1 AndAlso chuc > 1 Then
            chu.Add("mốt")
        ElseIf donvi = 4 AndAlso chuc > 1 Then
            chu.Add("tư")
        ElseIf donvi = 5 AndAlso chuc > 0 Then
            chu.Add("lăm")
        ElseIf donvi > 0 Then
            chu.Add(ChuSo(donvi))
        End If
        Return String.Join(" ", chu)
    End Function
End Class
