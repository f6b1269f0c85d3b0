' Stand-in for the functions and operators of Jet (Access, Paradox, dBase, text, Excel) and Visual
' FoxPro that the collectors' SQL calls and SQLite lacks, registered as SQLite functions: the
' operators & (jet_concat), + (jet_add) and - (jet_sub) as StandInSqlJet writes them, Val, CDate, CInt,
' CLng, Int, CDbl, CStr, UCase, Format (jet_format), Str (jet_str), Switch and InStr with a start (instr of 3 arguments).
' Null in gives Null out, but where Jet raises "Invalid use of Null" (Val, CDate, CInt, CLng, CDbl, CStr, Str).
' Dates are held as text in the SQLite files; text of the form yyyy-MM-dd [HH:mm:ss[.fff]] is a date
' here, and a date result is written that way (without the time when it is midnight).
Imports System.Globalization
Imports Mono.Data.Sqlite

Friend Module StandInJetValue
    Private ReadOnly arrDateForm() As String = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss"}

    ''' <summary>日期 (DateTime 或上述形式的文本); 不是日期时为 Nothing。</summary>
    Friend Function xJetDate(ByVal o As Object) As Object
        If TypeOf o Is DateTime Then Return o
        If TypeOf o IsNot String Then Return Nothing
        Dim d As DateTime
        If DateTime.TryParseExact(CStr(o).Trim(), arrDateForm, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>日期写成文本: yyyy-MM-dd, 有时间时 yyyy-MM-dd HH:mm:ss。</summary>
    Friend Function xJetDateText(ByVal d As DateTime) As String
        Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>数字, 或可读作数字的文本。</summary>
    Friend Function xJetNumber(ByVal o As Object, ByRef d As Double) As Boolean
        If TypeOf o Is Long OrElse TypeOf o Is Integer OrElse TypeOf o Is Double OrElse TypeOf o Is Decimal Then d = CDbl(o) : Return True
        If TypeOf o Is String Then Return Double.TryParse(CStr(o).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d)
        Return False
    End Function

    ''' <summary>值的文本 (数字至多 15 位有效数字, 如 Jet 的 CStr)。</summary>
    Friend Function xJetText(ByVal o As Object) As String
        If xIsNull(o) Then Return ""
        If TypeOf o Is Double Then Return CDbl(o).ToString("G15", CultureInfo.InvariantCulture)
        If TypeOf o Is DateTime Then Return xJetDateText(CDate(o))
        Return xText(o)
    End Function

    ''' <summary>两个数的和或差: 都是整数时为整数。</summary>
    Friend Function xJetArith(ByVal a As Object, ByVal b As Object, ByVal da As Double, ByVal db As Double, ByVal iSign As Integer) As Object
        Dim r As Double = da + iSign * db
        If (TypeOf a Is Long Or TypeOf a Is Integer) AndAlso (TypeOf b Is Long Or TypeOf b Is Integer) Then Return CLng(r)
        Return r
    End Function

    Friend Sub xJetNullError(ByVal o As Object)
        If xIsNull(o) Then Throw New InvalidCastException("无效使用 Null")
    End Sub

    ''' <summary>转换函数 (CInt、CDbl、Str) 的数: Null 为无效使用 Null, 读不作数为类型不匹配。</summary>
    Friend Function xJetConvNumber(ByVal o As Object) As Double
        xJetNullError(o)
        Dim d As Double
        If Not xJetNumber(o, d) Then Throw New InvalidCastException("类型不匹配: " & xJetText(o))
        Return d
    End Function
End Module

' jet_concat(a, b): Jet 的 a & b
<SqliteFunction(Name:="jet_concat", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnJetConcat
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) And xIsNull(args(1)) Then Return DBNull.Value
        Return xJetText(args(0)) & xJetText(args(1))
    End Function
End Class

' jet_add(a, b): Jet / FoxPro 的 a + b: 两个字符串相连; 日期加天数为日期; 数 (或数字文本) 相加
<SqliteFunction(Name:="jet_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnJetAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim a As Object = args(0), b As Object = args(1)
        If xIsNull(a) Or xIsNull(b) Then Return DBNull.Value
        If TypeOf a Is String And TypeOf b Is String Then Return CStr(a) & CStr(b)
        Dim da As Double, db As Double
        If xJetDate(a) IsNot Nothing AndAlso xJetNumber(b, db) Then Return xJetDateText(CDate(xJetDate(a)).AddDays(db))
        If xJetDate(b) IsNot Nothing AndAlso xJetNumber(a, da) Then Return xJetDateText(CDate(xJetDate(b)).AddDays(da))
        If xJetNumber(a, da) AndAlso xJetNumber(b, db) Then Return xJetArith(a, b, da, db, 1)
        Throw New InvalidCastException("类型不匹配: " & xJetText(a) & " + " & xJetText(b))
    End Function
End Class

' jet_sub(a, b): Jet / FoxPro 的 a - b: 日期减天数为日期, 日期相减为天数; 数 (或数字文本) 相减
<SqliteFunction(Name:="jet_sub", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnJetSub
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim a As Object = args(0), b As Object = args(1)
        If xIsNull(a) Or xIsNull(b) Then Return DBNull.Value
        Dim da As Double, db As Double
        Dim dtA As Object = xJetDate(a), dtB As Object = xJetDate(b)
        If dtA IsNot Nothing AndAlso dtB IsNot Nothing Then Return (CDate(dtA) - CDate(dtB)).TotalDays
        If dtA IsNot Nothing AndAlso xJetNumber(b, db) Then Return xJetDateText(CDate(dtA).AddDays(-db))
        If xJetNumber(a, da) AndAlso xJetNumber(b, db) Then Return xJetArith(a, b, da, db, -1)
        Throw New InvalidCastException("类型不匹配: " & xJetText(a) & " - " & xJetText(b))
    End Function
End Class

' val(s): 开头可读作数字的部分 (VB 的 Val), 读不出为 0
<SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetVal
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        xJetNullError(args(0))
        Return Val(xJetText(args(0)))
    End Function
End Class

' switch(c1, v1, c2, v2, ...): 第一个为真 (非 0) 的条件的值, 都不为真时为 Null
<SqliteFunction(Name:="switch", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetSwitch
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Double
        For i As Integer = 0 To args.Length - 2 Step 2
            If xJetNumber(args(i), d) AndAlso d <> 0 Then Return args(i + 1)
        Next
        Return DBNull.Value
    End Function
End Class

' cdate(x): 日期 (文本按当地习惯读, 数为 1899-12-30 后的天数)
<SqliteFunction(Name:="cdate", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetCDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        xJetNullError(args(0))
        If xJetDate(args(0)) IsNot Nothing Then Return xJetDateText(CDate(xJetDate(args(0))))
        If TypeOf args(0) Is Long OrElse TypeOf args(0) Is Double Then Return xJetDateText(DateTime.FromOADate(CDbl(args(0))))
        Dim d As DateTime
        If DateTime.TryParse(xJetText(args(0)), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return xJetDateText(d)
        Throw New InvalidCastException("类型不匹配: " & xJetText(args(0)))
    End Function
End Class

' cint(x): 四舍六入五成双取整 (VB 的 CInt)
<SqliteFunction(Name:="cint", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetCInt
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return CLng(Math.Round(xJetConvNumber(args(0)), MidpointRounding.ToEven))
    End Function
End Class

' clng(x): 同 cint
<SqliteFunction(Name:="clng", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetCLng
    Inherits fnJetCInt
End Class

' int(x): 不大于它的最大整数 (VB 的 Int); Null 为 Null
<SqliteFunction(Name:="int", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetInt
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return CLng(Math.Floor(xJetConvNumber(args(0))))
    End Function
End Class

' cdbl(x): 双精度数; Null 与不是数的文本为错误
<SqliteFunction(Name:="cdbl", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetCDbl
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return xJetConvNumber(args(0))
    End Function
End Class

' cstr(x): 文本; Null 为错误
<SqliteFunction(Name:="cstr", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetCStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        xJetNullError(args(0))
        Return xJetText(args(0))
    End Function
End Class

' ucase(x): 大写的文本; Null 为 Null
<SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetUCase
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return xJetText(args(0)).ToUpper()
    End Function
End Class

' jet_format(x, 格式): Jet 的 Format (StandInSqlJet 把 format 写成 jet_format, SQLite 自有 format):
' 数按 0 # , . 的格式; 日期按 yyyy yy mm m dd d hh nn ss (mm 在 h 之后为分); 其余原样
<SqliteFunction(Name:="jet_format", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnJetFormat
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Dim sFmt As String = xJetText(args(1)), d As Double
        If xJetNumber(args(0), d) Then Return d.ToString(sFmt, CultureInfo.InvariantCulture)
        Dim dt As Object = xJetDate(args(0))
        If dt Is Nothing Then Return xJetText(args(0))
        ' 日期格式的记号写成 .NET 的: m/mm 紧跟 h/hh 之后为分, 否则为月; n 为分; 其余字符原样
        Dim sb As New Text.StringBuilder, bAfterHour As Boolean = False
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sFmt, "y+|m+|d+|h+|n+|s+|.", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim sTok As String = m.Value.ToLower()
            Select Case sTok(0)
                Case "y"c, "d"c, "s"c : sb.Append(sTok) : bAfterHour = False
                Case "h"c : sb.Append(sTok.ToUpper()) : bAfterHour = True
                Case "n"c : sb.Append(sTok.Replace("n"c, "m"c)) : bAfterHour = False
                Case "m"c : sb.Append(If(bAfterHour AndAlso sTok.Length <= 2, sTok, sTok.ToUpper())) : bAfterHour = False
                Case Else : sb.Append("\" & m.Value)
            End Select
        Next
        Return CDate(dt).ToString(sb.ToString(), CultureInfo.InvariantCulture)
    End Function
End Class

' jet_str(x): Jet 的 Str (StandInSqlJet 把 Jet 的 str 写成 jet_str; FoxPro 的 STR 即已注册的 str):
' 数的文本, 非负数前留一个符号位空格
<SqliteFunction(Name:="jet_str", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Double = xJetConvNumber(args(0))
        Dim s As String = d.ToString("G15", CultureInfo.InvariantCulture)
        Return If(d < 0, s, " " & s)
    End Function
End Class

' instr(起始, s1, s2): Jet 的 InStr 带起始位置 (两个参数的 instr 为 SQLite 自带的): 位置从 1 计, 找不到为 0
<SqliteFunction(Name:="instr", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class fnJetInStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(1)) Or xIsNull(args(2)) Then Return DBNull.Value
        Return InStr(CInt(args(0)), xJetText(args(1)), xJetText(args(2)), CompareMethod.Text)
    End Function
End Class
