' Stand-in for the dialect functions of the database engines that can't be had here, registered as
' SQLite functions: only those that the collectors' SQL calls and SQLite lacks (Oracle nvl, decode,
' to_char; Jet/SQL Server year, month, len, mid, charindex). isnull(a,b), left(), right() can't be
' registered: SQLite parses ISNULL, LEFT and RIGHT as keywords.
Imports System.Globalization
Imports Mono.Data.Sqlite

Friend Module StandInValue
    Friend Function xIsNull(ByVal o As Object) As Boolean
        Return o Is Nothing OrElse IsDBNull(o)
    End Function

    ' 文本形式的日期 ('2020-01-31', '2020-01-31 00:00:00') 或 DateTime
    Friend Function xDate(ByVal o As Object) As Object
        If xIsNull(o) Then Return Nothing
        If TypeOf o Is DateTime Then Return o
        Dim d As DateTime
        If DateTime.TryParse(CStr(o), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Friend Function xText(ByVal o As Object) As String
        If TypeOf o Is Double Then Return CDbl(o).ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(o, CultureInfo.InvariantCulture)
    End Function
End Module

' nvl(a, b): a 为 NULL 时取 b
<SqliteFunction(Name:="nvl", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnNvl
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return If(xIsNull(args(0)), args(1), args(0))
    End Function
End Class

' decode(x, s1, r1, s2, r2, ..., [缺省]): NULL 与 NULL 视为相等
<SqliteFunction(Name:="decode", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnDecode
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim i As Integer
        For i = 1 To args.Length - 2 Step 2
            If xSame(args(0), args(i)) Then Return args(i + 1)
        Next
        Return If(args.Length Mod 2 = 0, args(args.Length - 1), DBNull.Value)
    End Function

    Private Function xSame(ByVal a As Object, ByVal b As Object) As Boolean
        If xIsNull(a) Or xIsNull(b) Then Return xIsNull(a) And xIsNull(b)
        If IsNumeric(a) And IsNumeric(b) And Not (TypeOf a Is String And TypeOf b Is String) Then Return CDbl(a) = CDbl(b)
        Return xText(a) = xText(b)
    End Function
End Class

' to_char(x [, 格式]): 日期格式 YYYY YY MM DD HH24 MI SS, 数字格式 0/9
<SqliteFunction(Name:="to_char", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnToChar
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        If args.Length < 2 OrElse xIsNull(args(1)) Then Return xText(args(0))
        Dim sFmt As String = CStr(args(1))
        If TypeOf args(0) IsNot String And Text.RegularExpressions.Regex.IsMatch(sFmt, "^[09.,]+$") Then
            Return CDbl(args(0)).ToString(sFmt.Replace("9", "#"), CultureInfo.InvariantCulture)
        End If
        Dim d As Object = xDate(args(0))
        If d Is Nothing Then Return xText(args(0))
        Dim sNet As String = Text.RegularExpressions.Regex.Replace(sFmt, "YYYY|YY|MM|DD|HH24|MI|SS", Function(m) xToken(m.Value.ToUpper()), Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return CDate(d).ToString(sNet, CultureInfo.InvariantCulture)
    End Function

    Private Function xToken(ByVal s As String) As String
        Select Case s
            Case "YYYY" : Return "yyyy"
            Case "YY" : Return "yy"
            Case "MM" : Return "MM"
            Case "DD" : Return "dd"
            Case "HH24" : Return "HH"
            Case "MI" : Return "mm"
            Case Else : Return "ss"
        End Select
    End Function
End Class

' year(日期)
<SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnYear
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Object = xDate(args(0))
        Return If(d Is Nothing, DBNull.Value, CObj(CDate(d).Year))
    End Function
End Class

' month(日期)
<SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Object = xDate(args(0))
        Return If(d Is Nothing, DBNull.Value, CObj(CDate(d).Month))
    End Function
End Class

' len(s): 不计尾部空格 (SQL Server / Jet)
<SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnLen
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return xText(args(0)).TrimEnd(" "c).Length
    End Function
End Class

' mid(s, 起始 [, 长度]): 起始从 1 计
<SqliteFunction(Name:="mid", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnMid
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        If args.Length > 2 Then Return Mid(xText(args(0)), CInt(args(1)), CInt(args(2)))
        Return Mid(xText(args(0)), CInt(args(1)))
    End Function
End Class

' charindex(子串, s [, 起始]): 位置从 1 计, 找不到为 0
<SqliteFunction(Name:="charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnCharIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Or xIsNull(args(1)) Then Return DBNull.Value
        Dim iStart As Integer = If(args.Length > 2, Math.Max(CInt(args(2)), 1), 1)
        Return InStr(iStart, xText(args(1)), xText(args(0)), CompareMethod.Text)
    End Function
End Class
