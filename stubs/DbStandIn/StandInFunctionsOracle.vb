' Stand-in for the Oracle functions that the collectors' Oracle SQL calls and SQLite lacks,
' registered as SQLite functions (StandInFactory registers every SqliteFunction of the assembly):
' to_date. Oracle's nvl, decode and to_char are in StandInFunctions.vb.
Imports System.Globalization
Imports Mono.Data.Sqlite

' to_date(文本 [, 格式]): 格式 YYYY YY MM DD HH24 HH MI SS (不分大小写, 其余字符照写); 没有格式时按
' 日期文本读。日期写成 yyyy-MM-dd, 有时刻时 yyyy-MM-dd HH:mm:ss, 与库中日期文本的次序一致。
<SqliteFunction(Name:="to_date", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnToDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Dim d As DateTime
        If args.Length > 1 AndAlso Not xIsNull(args(1)) Then
            Dim sNet As String = Text.RegularExpressions.Regex.Replace(xText(args(1)), "YYYY|YY|MM|DD|HH24|HH|MI|SS|.",
                Function(m) xToken(m.Value), Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not DateTime.TryParseExact(xText(args(0)).Trim(), sNet, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Throw New FormatException("ORA-01861: 文字与格式字符串不匹配: " & xText(args(0)))
            End If
        Else
            Dim o As Object = xDate(args(0))
            If o Is Nothing Then Throw New FormatException("ORA-01858: 日期无效: " & xText(args(0)))
            d = CDate(o)
        End If
        Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
    End Function

    Private Function xToken(ByVal s As String) As String
        Select Case s.ToUpper()
            Case "YYYY" : Return "yyyy"
            Case "YY" : Return "yy"
            Case "MM" : Return "MM"
            Case "DD" : Return "dd"
            Case "HH24" : Return "HH"
            Case "HH" : Return "hh"
            Case "MI" : Return "mm"
            Case "SS" : Return "ss"
            Case Else : Return If(Char.IsLetterOrDigit(s(0)), "'" & s & "'", "\" & s)
        End Select
    End Function
End Class
