' Stand-in for the DB2 functions that the collectors' DB2 SQL calls and SQLite lacks, registered as
' SQLite functions under names of their own (StandInSqlDb2 reads the DB2 names as these):
' TO_DATE / TIMESTAMP_FORMAT (db2_to_date), TO_NUMBER / DECFLOAT_FORMAT (db2_to_number) and a
' number of days added to a date (db2_add_days). A timestamp is the text yyyy-MM-dd HH:mm:ss.
Imports System.Globalization
Imports Mono.Data.Sqlite

' db2_to_date(s, 格式): 格式元素 YYYY YY MM DD HH24 HH MI SS, 其余字符原样
<SqliteFunction(Name:="db2_to_date", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnDb2ToDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Or xIsNull(args(1)) Then Return DBNull.Value
        Dim sNet As String = Text.RegularExpressions.Regex.Replace(CStr(args(1)), "YYYY|YY|MM|DD|HH24|HH|MI|SS|.",
            Function(m) xElement(m.Value), Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim d As DateTime
        If Not DateTime.TryParseExact(xText(args(0)).Trim(), sNet, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Throw New FormatException("TO_DATE: 字符串与格式不符: " & xText(args(0)))
        End If
        Return StandInDatePart.xDateText(d)
    End Function

    Private Function xElement(ByVal s As String) As String
        Select Case s.ToUpper()
            Case "YYYY" : Return "yyyy"
            Case "YY" : Return "yy"
            Case "MM" : Return "MM"
            Case "DD" : Return "dd"
            Case "HH24", "HH" : Return "HH"
            Case "MI" : Return "mm"
            Case "SS" : Return "ss"
        End Select
        Return "\" & s
    End Function
End Class

' db2_to_number(s): 字符串为数字 (整数为整数); 不是数字时报错
<SqliteFunction(Name:="db2_to_number", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnDb2ToNumber
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Dim d As Double
        If Not Double.TryParse(xText(args(0)).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
            Throw New InvalidCastException("TO_NUMBER: 不是数字: " & xText(args(0)))
        End If
        If d = Math.Floor(d) AndAlso Math.Abs(d) < Long.MaxValue Then Return CLng(d)
        Return d
    End Function
End Class

' db2_add_days(日期, n): 日期加 n 天 (n 可带小数)
<SqliteFunction(Name:="db2_add_days", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnDb2AddDays
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Object = xDate(args(0))
        If d Is Nothing Or xIsNull(args(1)) Then Return DBNull.Value
        Return StandInDatePart.xDateText(CDate(d).AddDays(CDbl(args(1))))
    End Function
End Class
