' Stand-in for the external functions (UDFs) that the InterBase/FireBird databases of the
' collected packages declare (DECLARE EXTERNAL FUNCTION ... MODULE_NAME 'pIBUDF', as CommLib's
' InterbaseInit declares them) and that the collectors' SQL calls, registered as SQLite functions
' with the behaviour their declarations, names and callers give:
'  pfn_substr(CSTRING(80), INTEGER, INTEGER) RETURNS CSTRING(80): the characters from the first
'    position to the second, both counted from 1 (InterBase's substr of ib_udf alike, which
'    StandInSqlInterBase reads substr as);
'  pfn_NVN(DOUBLE PRECISION) RETURNS DOUBLE PRECISION: the number, NULL as 0;
'  pfn_GetMonth(DATE) RETURNS INTEGER: the date's month;
'  pfn_DC(CSTRING(80)) RETURNS DOUBLE PRECISION: the sign of a debit/credit flag, 1 for debit
'    (D, 借), -1 for credit (C, 贷).
Imports System.Globalization
Imports Mono.Data.Sqlite

' pfn_substr(s, 起, 止): 第 起 至第 止 个字符
<SqliteFunction(Name:="pfn_substr", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class fnPfnSubstr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Or xIsNull(args(1)) Or xIsNull(args(2)) Then Return DBNull.Value
        Dim s As String = xText(args(0))
        Dim a As Integer = Math.Max(CInt(args(1)), 1), b As Integer = Math.Min(CInt(args(2)), s.Length)
        If b < a Then Return ""
        Return s.Substring(a - 1, b - a + 1)
    End Function
End Class

' pfn_NVN(x): 参数按声明为 DOUBLE PRECISION (文本转为数字), NULL 为 0
<SqliteFunction(Name:="pfn_NVN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnPfnNvn
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return 0.0
        Dim d As Double
        If Not Double.TryParse(xText(args(0)).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
            Throw New InvalidCastException("conversion error from string """ & xText(args(0)) & """")
        End If
        Return d
    End Function
End Class

' pfn_GetMonth(日期): 同 month
<SqliteFunction(Name:="pfn_GetMonth", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnPfnGetMonth
    Inherits fnMonth
End Class

' pfn_DC(借贷标志): 借 1, 贷 -1
<SqliteFunction(Name:="pfn_DC", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnPfnDc
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Dim s As String = xText(args(0)).Trim().ToUpper()
        If s.StartsWith("D") OrElse s.StartsWith("借") Then Return 1.0
        If s.StartsWith("C") OrElse s.StartsWith("贷") Then Return -1.0
        Throw New ArgumentException("pfn_DC: 不是借贷标志: " & xText(args(0)))
    End Function
End Class
