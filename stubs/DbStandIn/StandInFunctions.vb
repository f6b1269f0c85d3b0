' Stand-in for the dialect functions of the database engines that can't be had here, registered as
' SQLite functions: only those that the collectors' SQL calls and SQLite lacks (Oracle nvl, decode,
' to_char; Jet/SQL Server year, month, len, mid, charindex; Transact-SQL convert, dateadd, datediff,
' datepart, datalength; SQL Anywhere db_property; ASE get_xtypename, char_length). SQLite parses
' ISNULL, LEFT and RIGHT as keywords, so StandInSql reads isnull(a, b) as SQLite's ifnull and
' left()/right() as sql_left()/sql_right(); Transact-SQL's "+" and "-" are sql_add and sql_sub.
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

' sql_left(s, n) / sql_right(s, n): Transact-SQL 的 left/right
<SqliteFunction(Name:="sql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Or xIsNull(args(1)) Then Return DBNull.Value
        Return Left(xText(args(0)), Math.Max(0, CInt(args(1))))
    End Function
End Class

<SqliteFunction(Name:="sql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Or xIsNull(args(1)) Then Return DBNull.Value
        Return Right(xText(args(0)), Math.Max(0, CInt(args(1))))
    End Function
End Class

' sql_add(a, b): Transact-SQL 的 +: 两个字符串相连, 数字相加 (字符串与数字时字符串转为数字), 日期加数字为加天数, NULL 得 NULL
<SqliteFunction(Name:="sql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return StandInArith.xAddSub(args(0), args(1), 1)
    End Function
End Class

' sql_sub(a, b): Transact-SQL 的 -: 数字相减 (字符串转为数字), 日期减数字为减天数, NULL 得 NULL
<SqliteFunction(Name:="sql_sub", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnSub
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return StandInArith.xAddSub(args(0), args(1), -1)
    End Function
End Class

Friend Module StandInArith
    ''' <summary>
    ''' a + b (iSign 1) 或 a - b (iSign -1), 如 Transact-SQL: 两个字符串相加为相连; 日期时间 (StandInDatePart
    ''' 写出的 yyyy-MM-dd[ HH:mm:ss] 文本) 加减数字为加减天数; 其余转为数字计算, 转不成时出错。
    ''' </summary>
    Friend Function xAddSub(ByVal a As Object, ByVal b As Object, ByVal iSign As Integer) As Object
        If xIsNull(a) Or xIsNull(b) Then Return DBNull.Value
        Dim bTextA As Boolean = TypeOf a Is String OrElse TypeOf a Is Byte(), bTextB As Boolean = TypeOf b Is String OrElse TypeOf b Is Byte()
        If iSign > 0 And bTextA And bTextB Then Return xText(a) & xText(b)
        Dim da As Double, db As Double
        If bTextA And Not bTextB AndAlso Text.RegularExpressions.Regex.IsMatch(xText(a), "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$") Then
            Return xDateText(CDate(xDate(a)).AddDays(iSign * CDbl(b)))
        ElseIf iSign > 0 And bTextB And Not bTextA AndAlso Text.RegularExpressions.Regex.IsMatch(xText(b), "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$") Then
            Return xDateText(CDate(xDate(b)).AddDays(CDbl(a)))
        End If
        If Not Double.TryParse(xText(a).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, da) OrElse Not Double.TryParse(xText(b).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, db) Then
            Throw New InvalidCastException("转换为数字时出错: " & xText(If(bTextA, a, b)))
        End If
        If (TypeOf a Is Long Or bTextA) And (TypeOf b Is Long Or bTextB) AndAlso da = Math.Floor(da) AndAlso db = Math.Floor(db) Then Return CLng(da) + iSign * CLng(db)
        Return da + iSign * db
    End Function
End Module

''' <summary>Transact-SQL 的日期部分名 (dateadd/datediff/datepart 的第一个参数)。</summary>
Friend Module StandInDatePart
    Friend Function xPart(ByVal s As String) As String
        Select Case s.Trim().ToLower()
            Case "yy", "yyyy", "year" : Return "year"
            Case "qq", "q", "quarter" : Return "quarter"
            Case "mm", "m", "month" : Return "month"
            Case "dy", "y", "dayofyear" : Return "dayofyear"
            Case "dd", "d", "day" : Return "day"
            Case "wk", "ww", "week" : Return "week"
            Case "dw", "weekday" : Return "weekday"
            Case "hh", "hour" : Return "hour"
            Case "mi", "n", "minute" : Return "minute"
            Case "ss", "s", "second" : Return "second"
            Case "ms", "millisecond" : Return "millisecond"
        End Select
        Throw New ArgumentException("日期部分无效: " & s)
    End Function

    ''' <summary>日期写成文本 yyyy-MM-dd HH:mm:ss (有毫秒时 .fff)。</summary>
    Friend Function xDateText(ByVal d As DateTime) As String
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>文本、DateTime 或 yyyyMMdd 形式的日期; 数字为 1900-01-01 后的天数。</summary>
    Friend Function xToDate(ByVal o As Object) As Object
        If xIsNull(o) Then Return Nothing
        If TypeOf o Is Long OrElse TypeOf o Is Double Then Return New DateTime(1900, 1, 1).AddDays(CDbl(o))
        Dim d As DateTime
        If DateTime.TryParseExact(xText(o).Trim(), {"yyyyMMdd", "yyyyMMdd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return xDate(o)
    End Function
End Module

' convert(类型, 值 [, 样式]): 类型以文本传入 (StandInSql); 日期按样式写成文本
<SqliteFunction(Name:="convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnConvert
    Inherits SqliteFunction
    Private Shared ReadOnly dictStyle As New Dictionary(Of Integer, String) From {
        {0, "MMM d yyyy h:mmtt"}, {100, "MMM d yyyy h:mmtt"}, {1, "MM/dd/yy"}, {101, "MM/dd/yyyy"}, {2, "yy.MM.dd"}, {102, "yyyy.MM.dd"},
        {3, "dd/MM/yy"}, {103, "dd/MM/yyyy"}, {4, "dd.MM.yy"}, {104, "dd.MM.yyyy"}, {5, "dd-MM-yy"}, {105, "dd-MM-yyyy"},
        {6, "dd MMM yy"}, {106, "dd MMM yyyy"}, {7, "MMM dd, yy"}, {107, "MMM dd, yyyy"}, {8, "HH:mm:ss"}, {108, "HH:mm:ss"},
        {10, "MM-dd-yy"}, {110, "MM-dd-yyyy"}, {11, "yy/MM/dd"}, {111, "yyyy/MM/dd"}, {12, "yyMMdd"}, {112, "yyyyMMdd"},
        {20, "yyyy-MM-dd HH:mm:ss"}, {120, "yyyy-MM-dd HH:mm:ss"}, {21, "yyyy-MM-dd HH:mm:ss.fff"}, {121, "yyyy-MM-dd HH:mm:ss.fff"},
        {23, "yyyy-MM-dd"}, {126, "yyyy-MM-ddTHH:mm:ss.fff"}}

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(1)) Then Return DBNull.Value
        Dim sType As String = xText(args(0)).Trim().ToLower()
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sType, "^(\w+)\s*(\(\s*(\w+)\s*(,\s*(\d+)\s*)?\))?")
        Dim sBase As String = m.Groups(1).Value, o As Object = args(1)
        Select Case sBase
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname"
                Dim s As String
                Dim d As Object = If(args.Length > 2 AndAlso Not xIsNull(args(2)), xToDate(o), Nothing)
                If d IsNot Nothing AndAlso dictStyle.ContainsKey(CInt(args(2))) Then
                    s = CDate(d).ToString(dictStyle(CInt(args(2))), CultureInfo.InvariantCulture)
                Else
                    s = xText(o)
                End If
                ' 长度: 未写为 30, max 为不限
                Dim n As Integer = 30
                If m.Groups(3).Success Then n = If(IsNumeric(m.Groups(3).Value), CInt(m.Groups(3).Value), Integer.MaxValue)
                If s.Length > n Then s = s.Substring(0, n)
                If (sBase = "char" Or sBase = "nchar") AndAlso m.Groups(3).Success Then s = s.PadRight(n)
                Return s
            Case "datetime", "smalldatetime", "date", "datetime2"
                Dim d As Object = xToDate(o)
                If d Is Nothing Then Throw New InvalidCastException("转换为日期时出错: " & xText(o))
                Return If(sBase = "date", CDate(d).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), xDateText(CDate(d)))
            Case "int", "integer", "smallint", "tinyint", "bigint", "bit"
                Dim v As Double = Double.Parse(xText(o).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
                If sBase = "bit" Then Return If(v <> 0, 1L, 0L)
                Return CLng(Math.Truncate(v))
            Case "decimal", "numeric", "money", "smallmoney", "float", "real", "double"
                Dim v As Double = Double.Parse(xText(o).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
                If m.Groups(5).Success Then Return Math.Round(v, CInt(m.Groups(5).Value), MidpointRounding.AwayFromZero)
                If sBase = "decimal" Or sBase = "numeric" Then Return Math.Round(v, 0, MidpointRounding.AwayFromZero)
                If sBase.EndsWith("money") Then Return Math.Round(v, 4, MidpointRounding.AwayFromZero)
                Return v
        End Select
        Return o
    End Function
End Class

' dateadd(部分, 数, 日期)
<SqliteFunction(Name:="dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class fnDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim o As Object = xToDate(args(2))
        If o Is Nothing Or xIsNull(args(1)) Then Return DBNull.Value
        Dim d As DateTime = CDate(o), n As Integer = CInt(args(1))
        Select Case xPart(xText(args(0)))
            Case "year" : d = d.AddYears(n)
            Case "quarter" : d = d.AddMonths(3 * n)
            Case "month" : d = d.AddMonths(n)
            Case "week" : d = d.AddDays(7 * n)
            Case "hour" : d = d.AddHours(n)
            Case "minute" : d = d.AddMinutes(n)
            Case "second" : d = d.AddSeconds(n)
            Case "millisecond" : d = d.AddMilliseconds(n)
            Case Else : d = d.AddDays(n)
        End Select
        Return xDateText(d)
    End Function
End Class

' datediff(部分, 起, 止): 跨过的边界数
<SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class fnDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim o1 As Object = xToDate(args(1)), o2 As Object = xToDate(args(2))
        If o1 Is Nothing Or o2 Is Nothing Then Return DBNull.Value
        Dim a As DateTime = CDate(o1), b As DateTime = CDate(o2)
        Select Case xPart(xText(args(0)))
            Case "year" : Return CLng(b.Year - a.Year)
            Case "quarter" : Return CLng((b.Year - a.Year) * 4 + (b.Month - 1) \ 3 - (a.Month - 1) \ 3)
            Case "month" : Return CLng((b.Year - a.Year) * 12 + b.Month - a.Month)
            Case "week" : Return CLng(Math.Floor((b.Date.AddDays(-b.DayOfWeek) - a.Date.AddDays(-a.DayOfWeek)).TotalDays / 7))
            Case "hour" : Return CLng(Math.Floor((b - a).TotalHours))
            Case "minute" : Return CLng(Math.Floor((b - a).TotalMinutes))
            Case "second" : Return CLng(Math.Floor((b - a).TotalSeconds))
            Case "millisecond" : Return CLng((b - a).TotalMilliseconds)
            Case Else : Return CLng((b.Date - a.Date).TotalDays)
        End Select
    End Function
End Class

' datepart(部分, 日期)
<SqliteFunction(Name:="datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim o As Object = xToDate(args(1))
        If o Is Nothing Then Return DBNull.Value
        Dim d As DateTime = CDate(o)
        Select Case xPart(xText(args(0)))
            Case "year" : Return CLng(d.Year)
            Case "quarter" : Return CLng((d.Month - 1) \ 3 + 1)
            Case "month" : Return CLng(d.Month)
            Case "dayofyear" : Return CLng(d.DayOfYear)
            Case "week" : Return CLng(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday))
            Case "weekday" : Return CLng(d.DayOfWeek) + 1
            Case "hour" : Return CLng(d.Hour)
            Case "minute" : Return CLng(d.Minute)
            Case "second" : Return CLng(d.Second)
            Case "millisecond" : Return CLng(d.Millisecond)
            Case Else : Return CLng(d.Day)
        End Select
    End Function
End Class

' datalength(x): 字节数 (文本按数据库的代码页, 即 Encoding.Default)
<SqliteFunction(Name:="datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnDataLength
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        If TypeOf args(0) Is Byte() Then Return CLng(CType(args(0), Byte()).Length)
        If TypeOf args(0) Is Long Then Return 4L
        If TypeOf args(0) Is Double Then Return 8L
        Return CLng(Text.Encoding.Default.GetByteCount(xText(args(0))))
    End Function
End Class

' char_length(s) (ASE): 字符数
<SqliteFunction(Name:="char_length", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnCharLength
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return CLng(xText(args(0)).Length)
    End Function
End Class

' db_property('charset') (SQL Anywhere): 文本到客户端时已经解码, 如同客户端代码页的库, 客户端不必转换
<SqliteFunction(Name:="db_property", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnDbProperty
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If String.Compare(xText(args(0)), "charset", True) = 0 Then Return "cp936"
        Return DBNull.Value
    End Function
End Class

' get_xtypename(xtype, xdbid) (ASE): Java 类型名; 替身没有 Java 类型, 为 NULL
<SqliteFunction(Name:="get_xtypename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class fnGetXTypeName
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return DBNull.Value
    End Function
End Class

' reverse(s)
<SqliteFunction(Name:="reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnReverse
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return StrReverse(xText(args(0)))
    End Function
End Class

' space(n)
<SqliteFunction(Name:="space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnSpace
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Return New String(" "c, Math.Max(0, CInt(args(0))))
    End Function
End Class

' str(数 [, 长度 [, 小数位]]): 右对齐, 长度缺省 10, 小数位缺省 0; 放不下时为 *
<SqliteFunction(Name:="str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class fnStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return DBNull.Value
        Dim n As Integer = If(args.Length > 1, CInt(args(1)), 10), d As Integer = If(args.Length > 2, CInt(args(2)), 0)
        Dim s As String = Math.Round(CDbl(args(0)), d, MidpointRounding.AwayFromZero).ToString("F" & d, CultureInfo.InvariantCulture)
        Return If(s.Length > n, New String("*"c, n), s.PadLeft(n))
    End Function
End Class

' isnumeric(x): 能转为数字为 1, 否则 0
<SqliteFunction(Name:="isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnIsNumeric
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If xIsNull(args(0)) Then Return 0L
        Dim d As Double
        Return If(Double.TryParse(xText(args(0)).Trim(), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class
