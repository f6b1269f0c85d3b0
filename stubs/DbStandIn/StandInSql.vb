' Stand-in for the SQL of the database engines that can't be had here: reads the statement the
' way its engine reads it and hands SQLite the same statement in SQLite's words. The reading is
' token by token: string literals and bracketed names stay as they are; a number run into a
' keyword ("2order by") is two tokens. What each engine's SQL needs (StandInConnection names the
' engine from the provider and the connection string):
'  - Transact-SQL (SQL Server, Sybase ASE, SQL Anywhere): isnull, left, right, convert(type, x
'    [, style]) and the date functions (their first argument handed as text) as registered
'    functions (StandInFunctions); "db..t", "db.dbo.t", "[db].dbo.t" as the database db of the
'    same server (StandInConnection.xSchema), the catalog sysdatabases/sysobjects/syscolumns ...
'    (StandInCatalog), has_dbaccess(db) (1 for an online database of the server);
'    TOP n as LIMIT n (of its own member in a UNION); select items "alias =
'    expr"; "+" and "-" as Transact-SQL adds and subtracts (two strings join, numbers add, a
'    datetime plus or minus a number moves by days, NULL gives NULL); "*=" / "=*" as LEFT JOIN
'    where the FROM list is plain tables and the WHERE conditions are joined by AND; a string
'    compared with a number is read as a number (year/month/day(x) with a string too); joins nested
'    without parentheses (a LEFT JOIN b JOIN c ON x ON y) as a LEFT JOIN (b JOIN c ON x) ON y; N'...' as '...';
'    LIKE with a [...] character class as GLOB (StandInSql.xLikeClasses); UPDATE t SET .. FROM t JOIN x ON c
'    as UPDATE t SET .. FROM x WHERE c (StandInSql.xUpdateFrom).
'  - Jet and FoxPro: StandInSqlJet (expressions) and StandInSqlJetTables (text files, Excel sheets
'    and ranges, IN '<file>'); Oracle: StandInSqlOracle; InterBase/FireBird: StandInSqlInterBase;
'    DB2: StandInSqlDb2.
Imports System.Text

''' <summary>数据库引擎: 决定 SQL 按哪一种方言读。</summary>
Public Enum eStandInEngine
    Sqlite
    SqlServer
    Ase
    AnyWhere
    Db2
    Informix
    Jet
    FoxPro
    Oracle
    InterBase
    MySql
End Enum

Friend Enum eTok
    Space
    Word
    Name
    Str
    Num
    Op
    Open
    Close
    Comma
    Dot
    Semi
End Enum

''' <summary>SQL 的一个记号。</summary>
Friend Class SqlTok
    Public Kind As eTok
    Public Text As String

    Public Sub New(ByVal vKind As eTok, ByVal sText As String)
        Kind = vKind
        Text = sText
    End Sub

    ''' <summary>是该关键字/名称 (不区分大小写) 之一。</summary>
    Public Function IsWord(ByVal ParamArray arrWords() As String) As Boolean
        If Kind <> eTok.Word Then Return False
        For Each s As String In arrWords
            If String.Compare(Text, s, True) = 0 Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(ByVal ParamArray arrOps() As String) As Boolean
        Return Kind = eTok.Op AndAlso arrOps.Contains(Text)
    End Function

    ''' <summary>名称本身 (去掉 [] 或 "")。</summary>
    Public ReadOnly Property Bare() As String
        Get
            If Kind = eTok.Name Then Return Text.Substring(1, Text.Length - 2)
            Return Text
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>读各引擎的 SQL, 写成 SQLite 的 SQL (见文件头)。</summary>
Public Module StandInSql

    ' 结束一个表达式的关键字 (其余的词是名称)
    Private ReadOnly setKeyword As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "from", "where", "and", "or", "not", "on", "as", "by", "group", "order", "having",
        "union", "all", "distinct", "when", "then", "else", "end", "case", "in", "is", "like", "between",
        "escape", "join", "inner", "left", "right", "outer", "cross", "full", "into", "values", "set",
        "update", "insert", "delete", "exists", "asc", "desc", "limit", "collate", "top", "with", "except",
        "intersect", "create", "table", "drop", "view", "index", "begin", "commit", "rollback", "go",
        "natural", "using", "offset", "fetch", "for", "glob", "regexp", "match", "any", "some", "to"}

    ''' <summary>SQL Server、Sybase ASE 的系统表 (StandInCatalog 给出)。</summary>
    Friend ReadOnly setCatalog As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sysdatabases", "sysaltfiles", "sysobjects", "syscolumns", "sysusers", "systypes", "sysxtypes", "syscomments", "sysprocedures"}

    ''' <summary>
    ''' 把 sSql 按 vEngine 的方言读成 SQLite 的 SQL; vConn 给出库名 (db..t) 与系统表。
    ''' </summary>
    Public Function xRead(ByVal sSql As String, ByVal vEngine As eStandInEngine, ByVal vConn As StandInConnection) As String
        If String.IsNullOrEmpty(sSql) OrElse vEngine = eStandInEngine.Sqlite Then Return sSql
        Dim toks As List(Of SqlTok) = xTokens(sSql, vEngine)
        Select Case vEngine
            Case eStandInEngine.SqlServer, eStandInEngine.Ase, eStandInEngine.AnyWhere
                xNames(toks, vConn)
                xUpdateFrom(toks)
                xFunctions(toks, vConn)
                xLikeClasses(toks)
                xTop(toks)
                xSelectAlias(toks)
                xOuterJoins(toks)
                xChains(toks, New Dictionary(Of String, String) From {{"+", "sql_add"}, {"-", "sql_sub"}})
                xNumericCompare(toks)
                xDatePartCompare(toks)
                xNestedJoins(toks)
            Case eStandInEngine.Jet, eStandInEngine.FoxPro
                toks = xReadJet(sSql, vEngine)
                If vEngine = eStandInEngine.Jet Then xJetTables(toks, vConn)
            Case eStandInEngine.Oracle
                StandInSqlOracle.xRead(toks, vConn)
            Case eStandInEngine.InterBase
                StandInSqlInterBase.xRead(toks, vConn)
            Case eStandInEngine.Db2
                StandInSqlDb2.xRead(toks)
        End Select
        Return String.Concat(toks.Select(Function(t) t.Text))
    End Function

#Region "记号"
    ''' <summary>把 SQL 切成记号; 空白与注释为 Space。</summary>
    Friend Function xTokens(ByVal s As String, ByVal vEngine As eStandInEngine) As List(Of SqlTok)
        Dim lst As New List(Of SqlTok)
        Dim i As Integer = 0
        Do While i < s.Length
            Dim c As Char = s(i), j As Integer = i + 1
            If Char.IsWhiteSpace(c) Then
                Do While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                    j += 1
                Loop
                lst.Add(New SqlTok(eTok.Space, s.Substring(i, j - i)))
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                j = s.IndexOf(vbLf, i)
                If j < 0 Then j = s.Length
                lst.Add(New SqlTok(eTok.Space, s.Substring(i, j - i)))
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", i + 2)
                j = If(j < 0, s.Length, j + 2)
                lst.Add(New SqlTok(eTok.Space, s.Substring(i, j - i)))
            ElseIf (c = "N"c Or c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c AndAlso xIsTSql(vEngine) AndAlso (i = 0 OrElse Not (xIsWordChar(s(i - 1)) Or Char.IsDigit(s(i - 1)))) Then
                ' Transact-SQL 的 N'...' 即 '...'
                i += 1
                Continue Do
            ElseIf c = "'"c OrElse c = """"c Then
                ' '' 或 "" 为引号本身
                Do While j < s.Length
                    If s(j) = c Then
                        If j + 1 < s.Length AndAlso s(j + 1) = c Then j += 2 : Continue Do
                        j += 1 : Exit Do
                    End If
                    j += 1
                Loop
                lst.Add(New SqlTok(If(c = "'"c, eTok.Str, eTok.Name), s.Substring(i, j - i)))
            ElseIf c = "["c Then
                j = s.IndexOf("]"c, i)
                j = If(j < 0, s.Length, j + 1)
                lst.Add(New SqlTok(eTok.Name, s.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                Do While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                    j += 1
                Loop
                If j + 1 < s.Length AndAlso (s(j) = "e"c Or s(j) = "E"c) AndAlso (Char.IsDigit(s(j + 1)) OrElse ((s(j + 1) = "+"c Or s(j + 1) = "-"c) AndAlso j + 2 < s.Length AndAlso Char.IsDigit(s(j + 2)))) Then
                    j += 2
                    Do While j < s.Length AndAlso Char.IsDigit(s(j))
                        j += 1
                    Loop
                End If
                lst.Add(New SqlTok(eTok.Num, s.Substring(i, j - i)))
                ' 数字后紧接的词 (2order) 是另一个记号
                If j < s.Length AndAlso xIsWordChar(s(j)) Then lst.Add(New SqlTok(eTok.Space, " "))
            ElseIf xIsWordChar(c) Then
                Do While j < s.Length AndAlso (xIsWordChar(s(j)) OrElse Char.IsDigit(s(j)))
                    j += 1
                Loop
                lst.Add(New SqlTok(eTok.Word, s.Substring(i, j - i)))
            ElseIf c = "("c Then
                lst.Add(New SqlTok(eTok.Open, "("))
            ElseIf c = ")"c Then
                lst.Add(New SqlTok(eTok.Close, ")"))
            ElseIf c = ","c Then
                lst.Add(New SqlTok(eTok.Comma, ","))
            ElseIf c = "."c Then
                lst.Add(New SqlTok(eTok.Dot, "."))
            ElseIf c = ";"c Then
                lst.Add(New SqlTok(eTok.Semi, ";"))
            Else
                ' 两个字符的运算符; *= 与 =* 只在 Transact-SQL 中是外连接
                Dim sTwo As String = If(j < s.Length, s.Substring(i, 2), "")
                If {"<>", "!=", "<=", ">=", "||", "!<", "!>", "=="}.Contains(sTwo) OrElse (xIsTSql(vEngine) AndAlso (sTwo = "*=" Or sTwo = "=*")) Then j += 1
                lst.Add(New SqlTok(eTok.Op, s.Substring(i, j - i)))
            End If
            i = j
        Loop
        Return lst
    End Function

    Friend Function xIsTSql(ByVal vEngine As eStandInEngine) As Boolean
        Return vEngine = eStandInEngine.SqlServer Or vEngine = eStandInEngine.Ase Or vEngine = eStandInEngine.AnyWhere
    End Function

    Private Function xIsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c OrElse AscW(c) > 127
    End Function

    ''' <summary>i 之后第一个非空白记号的位置 (没有时为 Count)。</summary>
    Friend Function xNext(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        i += 1
        Do While i < toks.Count AndAlso toks(i).Kind = eTok.Space
            i += 1
        Loop
        Return i
    End Function

    ''' <summary>位置 i 是函数调用 (不在 . 之后的词, 其后为 "(") 时为其 "(" 的位置, 否则 -1。</summary>
    Friend Function xCallOpen(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        If toks(i).Kind <> eTok.Word OrElse (i > 0 AndAlso toks(i - 1).Kind = eTok.Dot) Then Return -1
        Dim iOpen As Integer = xNext(toks, i)
        If iOpen >= toks.Count OrElse toks(iOpen).Kind <> eTok.Open Then Return -1
        Return iOpen
    End Function

    ''' <summary>i 之前第一个非空白记号的位置 (没有时为 -1)。</summary>
    Friend Function xPrev(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        i -= 1
        Do While i >= 0 AndAlso toks(i).Kind = eTok.Space
            i -= 1
        Loop
        Return i
    End Function

    ''' <summary>位置 i 的 ( 所配的 ) 的位置 (没有时为 Count)。</summary>
    Friend Function xClose(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        Dim iDepth As Integer = 0
        For j As Integer = i To toks.Count - 1
            If toks(j).Kind = eTok.Open Then iDepth += 1
            If toks(j).Kind = eTok.Close Then iDepth -= 1 : If iDepth = 0 Then Return j
        Next
        Return toks.Count
    End Function

    ''' <summary>位置 iOpen 的 ( 中以逗号分开的各参数: (起, 止) 位置, 不含逗号与空白。</summary>
    Friend Function xArgs(ByVal toks As List(Of SqlTok), ByVal iOpen As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim lst As New List(Of Tuple(Of Integer, Integer))
        Dim iEnd As Integer = xClose(toks, iOpen), iStart As Integer = iOpen + 1, j As Integer = iOpen + 1
        Do While j <= iEnd
            If j = iEnd OrElse toks(j).Kind = eTok.Comma Then
                Dim a As Integer = iStart, b As Integer = j - 1
                Do While a <= b AndAlso toks(a).Kind = eTok.Space
                    a += 1
                Loop
                Do While b >= a AndAlso toks(b).Kind = eTok.Space
                    b -= 1
                Loop
                If a <= b OrElse j < iEnd OrElse lst.Count > 0 Then lst.Add(Tuple.Create(a, b))
                iStart = j + 1
            ElseIf toks(j).Kind = eTok.Open Then
                j = xClose(toks, j)
            End If
            j += 1
        Loop
        Return lst
    End Function

    Friend Function xTokText(ByVal toks As List(Of SqlTok), ByVal a As Integer, ByVal b As Integer) As String
        Dim sb As New StringBuilder
        For i As Integer = a To b
            sb.Append(toks(i).Text)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>文本作为 SQL 字符串常量。</summary>
    Friend Function xQuote(ByVal s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Friend Function xIsKeyword(ByVal t As SqlTok) As Boolean
        Return t.Kind = eTok.Word AndAlso setKeyword.Contains(t.Text)
    End Function
#End Region

#Region "Transact-SQL"
    ''' <summary>
    ''' 三段名 db.owner.object / db..object / [db].dbo.object: 库为同一服务器上的库 (vConn.xSchema);
    ''' 系统表为该库的系统表 (StandInCatalog)。未限定的系统表为当前库的。
    ''' </summary>
    Private Sub xNames(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        Dim i As Integer = 0
        Do While i < toks.Count
            Dim t As SqlTok = toks(i)
            If (t.Kind = eTok.Word Or t.Kind = eTok.Name) AndAlso (i = 0 OrElse toks(i - 1).Kind <> eTok.Dot) Then
                ' 收集 a.b.c (段可为空: db..t)
                Dim arrPart As New List(Of SqlTok) From {t}
                Dim j As Integer = i + 1
                Do While j < toks.Count AndAlso toks(j).Kind = eTok.Dot
                    If j + 1 < toks.Count AndAlso (toks(j + 1).Kind = eTok.Word Or toks(j + 1).Kind = eTok.Name) Then
                        arrPart.Add(toks(j + 1)) : j += 2
                    ElseIf j + 1 < toks.Count AndAlso toks(j + 1).Kind = eTok.Dot Then
                        arrPart.Add(Nothing) : j += 1
                    Else
                        Exit Do
                    End If
                Loop
                Dim iCount As Integer = 0, sDb As String = "", objTok As SqlTok = Nothing
                If arrPart.Count >= 3 AndAlso arrPart(0) IsNot Nothing AndAlso arrPart(2) IsNot Nothing AndAlso (arrPart(1) Is Nothing OrElse Not vConn.xIsOwner(arrPart(0).Bare)) Then
                    iCount = If(arrPart(1) Is Nothing, 4, 5) : sDb = arrPart(0).Bare : objTok = arrPart(2)
                ElseIf arrPart.Count = 1 AndAlso t.Kind = eTok.Word AndAlso setCatalog.Contains(t.Text) AndAlso (j >= toks.Count OrElse toks(xNext(toks, j - 1)).Kind <> eTok.Open) Then
                    iCount = 1 : objTok = t
                ElseIf arrPart.Count = 2 AndAlso arrPart(0).Kind = eTok.Word AndAlso vConn.xIsOwner(arrPart(0).Text) AndAlso setCatalog.Contains(arrPart(1).Bare) Then
                    iCount = 3 : objTok = arrPart(1)
                End If
                If iCount > 0 Then
                    toks.RemoveRange(i, iCount)
                    Dim lstNew As New List(Of SqlTok)
                    If setCatalog.Contains(objTok.Bare) Then
                        ' 系统表: 该库的临时表; 后面没有别名时以表名为别名
                        lstNew.Add(New SqlTok(eTok.Name, vConn.xCatalog(sDb, objTok.Bare)))
                        Dim n As Integer = xNext(toks, i - 1)
                        If n >= toks.Count OrElse Not (toks(n).IsWord("as") OrElse (toks(n).Kind = eTok.Word AndAlso Not xIsKeyword(toks(n))) OrElse toks(n).Kind = eTok.Name) Then
                            lstNew.Add(New SqlTok(eTok.Space, " "))
                            lstNew.Add(New SqlTok(eTok.Word, "AS"))
                            lstNew.Add(New SqlTok(eTok.Space, " "))
                            lstNew.Add(New SqlTok(eTok.Word, objTok.Bare))
                        End If
                    Else
                        lstNew.Add(New SqlTok(eTok.Name, vConn.xSchema(sDb)))
                        lstNew.Add(New SqlTok(eTok.Dot, "."))
                        lstNew.Add(objTok)
                    End If
                    toks.InsertRange(i, lstNew)
                    i += lstNew.Count
                    Continue Do
                End If
                i = j
                Continue Do
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' 函数: isnull(a, b) 为 ifnull; left/right (SQLite 的关键字) 为 sql_left/sql_right;
    ''' convert 与 dateadd/datediff/datepart/datename 的第一个参数 (类型、日期部分) 作为文本;
    ''' object_id('db.dbo.t') 为该库 sysobjects 中的 id; has_dbaccess(db) 为 db 在 sysdatabases 中且未脱机时的 1。
    ''' </summary>
    Private Sub xFunctions(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        For i As Integer = toks.Count - 1 To 0 Step -1
            Dim t As SqlTok = toks(i)
            Dim iOpen As Integer = xCallOpen(toks, i)
            If iOpen < 0 Then Continue For
            Dim lstArg As List(Of Tuple(Of Integer, Integer)) = xArgs(toks, iOpen)
            If t.IsWord("object_id") AndAlso lstArg.Count = 1 AndAlso lstArg(0).Item1 = lstArg(0).Item2 AndAlso toks(lstArg(0).Item1).Kind = eTok.Str Then
                ' object_id('db.dbo.t'): 该库 sysobjects 中 t 的 id
                Dim arrPart() As String = toks(lstArg(0).Item1).Text.Trim("'"c).Replace("''", "'").Split("."c)
                Dim sSub As String = "(SELECT id FROM " & vConn.xCatalog(If(arrPart.Length >= 3, arrPart(0).Trim("["c, "]"c), ""), "sysobjects") &
                    " WHERE name = " & xQuote(arrPart(arrPart.Length - 1).Trim("["c, "]"c)) & ")"
                toks.RemoveRange(i, xClose(toks, iOpen) - i + 1)
                toks.InsertRange(i, xTokens(sSub, eStandInEngine.Sqlite))
            ElseIf t.IsWord("has_dbaccess") AndAlso lstArg.Count = 1 Then
                ' has_dbaccess(db): 1 for a database of this server that is online (all are open to the
                ' login), else NULL
                Dim iClose As Integer = xClose(toks, iOpen)
                toks.RemoveAt(iClose)
                toks.InsertRange(iClose, xTokens(") IN (SELECT name FROM " & vConn.xCatalog("", "sysdatabases") & " WHERE status & 512 = 0) THEN 1 END)", eStandInEngine.Sqlite))
                toks.RemoveRange(i, iOpen - i + 1)
                toks.InsertRange(i, xTokens("(CASE WHEN (", eStandInEngine.Sqlite))
            ElseIf t.IsWord("isnull") AndAlso lstArg.Count = 2 Then
                toks(i) = New SqlTok(eTok.Word, "ifnull")
            ElseIf t.IsWord("left", "right") Then
                toks(i) = New SqlTok(eTok.Word, "sql_" & t.Text.ToLower())
            ElseIf t.IsWord("convert", "dateadd", "datediff", "datepart", "datename") Then
                Dim arg As Tuple(Of Integer, Integer) = lstArg(0)
                Dim sArg As String = xTokText(toks, arg.Item1, arg.Item2).Trim().Trim("'"c)
                toks.RemoveRange(arg.Item1, arg.Item2 - arg.Item1 + 1)
                toks.Insert(arg.Item1, New SqlTok(eTok.Str, xQuote(sArg)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' SELECT [DISTINCT] TOP n [PERCENT] ...: 去掉 TOP n, 在该查询末尾加 LIMIT n。UNION 等复合查询中的
    ''' 一项只取该项的 n 行 (末尾的 ORDER BY 属于整个复合查询): 该项写成 SELECT * FROM (... LIMIT n)。
    ''' </summary>
    Friend Sub xTop(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("select") Then Continue For
            Dim k As Integer = xNext(toks, i)
            If k < toks.Count AndAlso toks(k).IsWord("distinct", "all") Then k = xNext(toks, k)
            If k >= toks.Count OrElse Not toks(k).IsWord("top") Then Continue For
            Dim n As Integer = xNext(toks, k), iLast As Integer = n
            Dim sCount As String
            If n < toks.Count AndAlso toks(n).Kind = eTok.Open Then
                iLast = xClose(toks, n)
                sCount = xTokText(toks, n, iLast)
            ElseIf n < toks.Count AndAlso toks(n).Kind = eTok.Num Then
                sCount = toks(n).Text
            Else
                Continue For
            End If
            If xNext(toks, iLast) < toks.Count AndAlso toks(xNext(toks, iLast)).IsWord("percent") Then iLast = xNext(toks, iLast)
            ' 查询的末尾: 同层的 ) 或 ;, 否则语句末尾; 复合查询的一项到同层的 UNION/EXCEPT/INTERSECT
            ' (前面有这些词时也到同层的 ORDER BY)
            Dim p As Integer = xPrev(toks, i)
            Dim bMember As Boolean = p >= 0 AndAlso (toks(p).IsWord("union", "except", "intersect") OrElse
                (toks(p).IsWord("all", "distinct") AndAlso xPrev(toks, p) >= 0 AndAlso toks(xPrev(toks, p)).IsWord("union", "except", "intersect")))
            Dim iEnd As Integer = toks.Count, iDepth As Integer = 0
            For j As Integer = iLast + 1 To toks.Count - 1
                If toks(j).Kind = eTok.Open Then iDepth += 1
                If toks(j).Kind = eTok.Close Then iDepth -= 1
                If iDepth < 0 OrElse (iDepth = 0 AndAlso toks(j).Kind = eTok.Semi) Then iEnd = j : Exit For
                If iDepth = 0 AndAlso (toks(j).IsWord("union", "except", "intersect") OrElse (bMember AndAlso toks(j).IsWord("order"))) Then
                    bMember = True : iEnd = j : Exit For
                End If
            Next
            toks.InsertRange(iEnd, {New SqlTok(eTok.Space, " "), New SqlTok(eTok.Word, "LIMIT"), New SqlTok(eTok.Space, " "), New SqlTok(eTok.Num, sCount), New SqlTok(eTok.Space, " ")})
            If bMember Then toks.Insert(iEnd + 4, New SqlTok(eTok.Close, ")"))
            toks.RemoveRange(k, iLast - k + 1)
            If bMember Then toks.InsertRange(i, xTokens("SELECT * FROM (", eStandInEngine.Sqlite))
        Next
    End Sub

    ''' <summary>
    ''' UPDATE t SET ... FROM t [INNER] JOIN x ON c [WHERE w]: 其中 FROM 的 t 即被更新的行 (SQLite 的
    ''' UPDATE FROM 自带 t, 再写一次 t 则列名有歧义), 写成 UPDATE t SET ... FROM x WHERE (c) AND (w)。
    ''' </summary>
    Private Sub xUpdateFrom(ByVal toks As List(Of SqlTok))
        Dim iT As Integer = xNext(toks, xNext(toks, -1))
        If iT >= toks.Count OrElse Not toks(xNext(toks, -1)).IsWord("update") Then Return
        ' 同层的 FROM、其后第一个 ON、ON 条件的末尾 (下一个连接、WHERE、; 或语句末尾) 与 WHERE
        Dim iFrom As Integer = -1, iOn As Integer = -1, iOnEnd As Integer = toks.Count, iWhere As Integer = -1, iEnd As Integer = toks.Count, iDepth As Integer = 0
        For i As Integer = iT + 1 To toks.Count - 1
            If toks(i).Kind = eTok.Open Then iDepth += 1
            If toks(i).Kind = eTok.Close Then iDepth -= 1
            If iDepth <> 0 Then Continue For
            If toks(i).Kind = eTok.Semi Then iEnd = i : iOnEnd = Math.Min(iOnEnd, i) : Exit For
            If iFrom < 0 AndAlso toks(i).IsWord("from") Then iFrom = i
            If iFrom >= 0 AndAlso iOn < 0 AndAlso toks(i).IsWord("on") Then iOn = i : Continue For
            If iOn >= 0 AndAlso iOnEnd = toks.Count AndAlso toks(i).IsWord("inner", "left", "right", "full", "cross", "join", "where") Then iOnEnd = i
            If iFrom >= 0 AndAlso toks(i).IsWord("where") Then iWhere = i
        Next
        If iFrom < 0 OrElse iOn < 0 Then Return
        Dim a As Integer = xNext(toks, iFrom), b As Integer = xNext(toks, a)
        If String.Compare(toks(a).Bare, toks(iT).Bare, True) <> 0 OrElse b >= toks.Count Then Return
        If toks(b).IsWord("inner") Then b = xNext(toks, b)
        If b >= toks.Count OrElse Not toks(b).IsWord("join") Then Return
        Dim lstCond As List(Of SqlTok) = toks.GetRange(iOn + 1, iOnEnd - iOn - 1)
        If iWhere >= 0 Then
            toks.Insert(iEnd, New SqlTok(eTok.Close, ")"))
            toks.InsertRange(iWhere + 1, xTokens(" (", eStandInEngine.Sqlite).Concat(lstCond).Concat(xTokens(") AND (", eStandInEngine.Sqlite)))
        Else
            toks.InsertRange(iEnd, xTokens(" WHERE ", eStandInEngine.Sqlite).Concat(lstCond))
        End If
        toks.RemoveRange(iOn, iOnEnd - iOn)
        toks.RemoveRange(a, b - a + 1)
    End Sub

    ''' <summary>查询列 "别名 = 表达式" 为 "表达式 AS 别名"。</summary>
    Private Sub xSelectAlias(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("select") Then Continue For
            Dim iItem As Integer = xNext(toks, i)
            Do While iItem < toks.Count
                ' 本项: 到同层的逗号或列表的结束
                Dim j As Integer = iItem, iDepth As Integer = 0
                Do While j < toks.Count
                    Dim t As SqlTok = toks(j)
                    If t.Kind = eTok.Open Then iDepth += 1
                    If t.Kind = eTok.Close Then iDepth -= 1
                    If iDepth < 0 OrElse (iDepth = 0 AndAlso (t.Kind = eTok.Comma Or t.Kind = eTok.Semi Or t.IsWord("from", "into", "where", "union", "group", "order", "having"))) Then Exit Do
                    j += 1
                Loop
                Dim iEq As Integer = xNext(toks, iItem)
                If (toks(iItem).Kind = eTok.Word Or toks(iItem).Kind = eTok.Name) AndAlso Not xIsKeyword(toks(iItem)) AndAlso Not toks(iItem).Text.StartsWith("@") AndAlso
                   iEq < j AndAlso toks(iEq).IsOp("=") Then
                    Dim iLast As Integer = xPrev(toks, j)
                    Dim tAlias As SqlTok = toks(iItem)
                    toks.InsertRange(iLast + 1, {New SqlTok(eTok.Space, " "), New SqlTok(eTok.Word, "AS"), New SqlTok(eTok.Space, " "), tAlias})
                    toks.RemoveRange(iItem, xNext(toks, iEq) - iItem)
                    j = iItem
                    ' 重新找本项的结束
                    iDepth = 0
                    Do While j < toks.Count
                        Dim t As SqlTok = toks(j)
                        If t.Kind = eTok.Open Then iDepth += 1
                        If t.Kind = eTok.Close Then iDepth -= 1
                        If iDepth < 0 OrElse (iDepth = 0 AndAlso (t.Kind = eTok.Comma Or t.Kind = eTok.Semi Or t.IsWord("from", "into", "where", "union", "group", "order", "having"))) Then Exit Do
                        j += 1
                    Loop
                End If
                If j >= toks.Count OrElse toks(j).Kind <> eTok.Comma Then Exit Do
                iItem = xNext(toks, j)
            Loop
        Next
    End Sub

    ''' <summary>
    ''' 旧式外连接 a.x *= b.y (b 为内表) 与 a.x =* b.y (a 为内表): FROM 为单纯的表、WHERE 的条件都以
    ''' AND 相连时, 写成 FROM 外表, ... LEFT JOIN 内表 ON (其外连接条件与只涉及该表的条件)。
    ''' </summary>
    Friend Sub xOuterJoins(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If toks(i).IsWord("select") Then xOuterJoin(toks, i)
        Next
    End Sub

    ''' <summary>
    ''' 位置 iSelect 的查询同层的 FROM、WHERE 与条件的结束 (同层的 ; 或 arrEnd 中的词, 或外层的 ));
    ''' 没有 FROM 或 WHERE 时返回 False。
    ''' </summary>
    Friend Function xQueryRange(ByVal toks As List(Of SqlTok), ByVal iSelect As Integer, ByVal arrEnd() As String, ByRef iFrom As Integer, ByRef iWhere As Integer, ByRef iEnd As Integer) As Boolean
        Dim iDepth As Integer = 0
        iFrom = -1 : iWhere = -1 : iEnd = toks.Count
        For j As Integer = iSelect + 1 To toks.Count - 1
            Dim t As SqlTok = toks(j)
            If t.Kind = eTok.Open Then iDepth += 1
            If t.Kind = eTok.Close Then iDepth -= 1
            If iDepth < 0 OrElse (iDepth = 0 AndAlso (t.Kind = eTok.Semi Or t.IsWord(arrEnd))) Then iEnd = j : Exit For
            If iDepth = 0 AndAlso t.IsWord("from") AndAlso iFrom < 0 Then iFrom = j
            If iDepth = 0 AndAlso t.IsWord("where") AndAlso iWhere < 0 Then iWhere = j
        Next
        Return iFrom >= 0 AndAlso iWhere >= 0
    End Function

    ''' <summary>
    ''' FROM 与 WHERE 之间的表: (表的文本, 别名), 各为 名称 [AS] [别名]; 不是单纯的表时为 Nothing。
    ''' </summary>
    Friend Function xFromTables(ByVal toks As List(Of SqlTok), ByVal iFrom As Integer, ByVal iWhere As Integer) As List(Of Tuple(Of String, String))
        Dim lstTable As New List(Of Tuple(Of String, String))
        Dim item As New List(Of SqlTok)
        For j As Integer = iFrom + 1 To iWhere
            Dim t As SqlTok = toks(j)
            If j = iWhere OrElse t.Kind = eTok.Comma Then
                Dim arr As List(Of SqlTok) = item.Where(Function(x) x.Kind <> eTok.Space).ToList()
                Dim iName As Integer = 0
                Do While iName + 2 < arr.Count AndAlso arr(iName + 1).Kind = eTok.Dot
                    iName += 2
                Loop
                If arr.Count = 0 OrElse arr.Take(iName + 1).Any(Function(x) x.Kind <> eTok.Word And x.Kind <> eTok.Name And x.Kind <> eTok.Dot) OrElse xIsKeyword(arr(0)) Then Return Nothing
                Dim rest As List(Of SqlTok) = arr.Skip(iName + 1).Where(Function(x) Not x.IsWord("as")).ToList()
                If rest.Count > 1 OrElse (rest.Count = 1 AndAlso (rest(0).Kind <> eTok.Word And rest(0).Kind <> eTok.Name)) OrElse (rest.Count = 1 AndAlso xIsKeyword(rest(0))) Then Return Nothing
                lstTable.Add(Tuple.Create(String.Concat(item.Select(Function(x) x.Text)).Trim(), If(rest.Count = 1, rest(0).Bare, arr(iName).Bare)))
                item = New List(Of SqlTok)
            Else
                item.Add(t)
            End If
        Next
        Return lstTable
    End Function

    ''' <summary>记号中限定名 x.列 的 x (条件涉及的表)。</summary>
    Friend Function xRefs(ByVal lst As List(Of SqlTok)) As HashSet(Of String)
        Dim hs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For k As Integer = 0 To lst.Count - 2
            If (lst(k).Kind = eTok.Word Or lst(k).Kind = eTok.Name) AndAlso lst(k + 1).Kind = eTok.Dot AndAlso (k = 0 OrElse lst(k - 1).Kind <> eTok.Dot) Then hs.Add(lst(k).Bare)
        Next
        Return hs
    End Function

    ''' <summary>
    ''' 外连接写成的 FROM 之后的文本: 外表在前 (以逗号分开), 内表 (dictOn 的键, 值为其 ON 的条件) 依其 ON
    ''' 所涉及的表排在后面作 LEFT JOIN, 再接 WHERE 与其余条件。有内表而没有外表时为 Nothing。
    ''' </summary>
    Friend Function xJoinedFrom(ByVal lstTable As List(Of Tuple(Of String, String)), ByVal dictOn As Dictionary(Of String, List(Of String)), ByVal lstWhere As List(Of String)) As String
        Dim sb As New StringBuilder(" ")
        Dim setDone As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tb In lstTable.Where(Function(x) Not dictOn.ContainsKey(x.Item2))
            sb.Append(If(setDone.Count > 0, ", ", "") & tb.Item1)
            setDone.Add(tb.Item2)
        Next
        Dim lstLeft As List(Of Tuple(Of String, String)) = lstTable.Where(Function(x) dictOn.ContainsKey(x.Item2)).ToList()
        If lstLeft.Count > 0 AndAlso setDone.Count = 0 Then Return Nothing
        Do While lstLeft.Count > 0
            Dim tb As Tuple(Of String, String) = lstLeft.FirstOrDefault(Function(x) xRefs(xTokens(String.Join(" ", dictOn(x.Item2)), eStandInEngine.Sqlite)).All(Function(r) setDone.Contains(r) Or String.Compare(r, x.Item2, True) = 0))
            If tb Is Nothing Then tb = lstLeft(0)
            sb.Append(" LEFT JOIN " & tb.Item1 & " ON " & String.Join(" AND ", dictOn(tb.Item2)))
            setDone.Add(tb.Item2)
            lstLeft.Remove(tb)
        Loop
        If lstWhere.Count > 0 Then sb.Append(" WHERE " & String.Join(" AND ", lstWhere))
        Return sb.Append(" ").ToString()
    End Function

    Private Sub xOuterJoin(ByVal toks As List(Of SqlTok), ByVal iSelect As Integer)
        Dim iFrom, iWhere, iEnd As Integer
        If Not xQueryRange(toks, iSelect, {"group", "order", "having", "union", "select"}, iFrom, iWhere, iEnd) Then Exit Sub

        ' 条件 (以同层 AND 分开; BETWEEN 的 AND 不算), 有同层 OR 时不改
        Dim lstCond As New List(Of List(Of SqlTok)), cur As New List(Of SqlTok), bBetween As Boolean = False, bOuter As Boolean = False
        Dim iDepth As Integer = 0
        For j As Integer = iWhere + 1 To iEnd - 1
            Dim t As SqlTok = toks(j)
            If t.Kind = eTok.Open Then iDepth += 1
            If t.Kind = eTok.Close Then iDepth -= 1
            If iDepth = 0 AndAlso t.IsWord("or") Then Exit Sub
            If iDepth = 0 AndAlso t.IsWord("between") Then bBetween = True
            If iDepth = 0 AndAlso t.IsWord("and") AndAlso Not bBetween Then
                lstCond.Add(cur) : cur = New List(Of SqlTok) : Continue For
            End If
            If iDepth = 0 AndAlso t.IsWord("and") Then bBetween = False
            If iDepth = 0 AndAlso t.IsOp("*=", "=*") Then bOuter = True
            cur.Add(t)
        Next
        lstCond.Add(cur)
        If Not bOuter Then Exit Sub

        Dim lstTable As List(Of Tuple(Of String, String)) = xFromTables(toks, iFrom, iWhere)
        If lstTable Is Nothing Then Exit Sub

        ' *= 右边 (=* 左边) 所涉及的表为内表, 条件作其 ON; 只涉及一个内表的其他条件也作其 ON
        Dim dictOn As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim lstWhere As New List(Of String)
        Dim lstPlain As New List(Of List(Of SqlTok))
        For Each c As List(Of SqlTok) In lstCond
            Dim iOp As Integer = c.FindIndex(Function(x) x.IsOp("*=", "=*"))
            If iOp < 0 Then lstPlain.Add(c) : Continue For
            Dim inner As HashSet(Of String) = xRefs(If(c(iOp).Text = "*=", c.Skip(iOp + 1).ToList(), c.Take(iOp).ToList()))
            If inner.Count <> 1 OrElse Not lstTable.Any(Function(x) String.Compare(x.Item2, inner.First, True) = 0) Then Exit Sub
            Dim sInner As String = lstTable.First(Function(x) String.Compare(x.Item2, inner.First, True) = 0).Item2
            If Not dictOn.ContainsKey(sInner) Then dictOn(sInner) = New List(Of String)
            dictOn(sInner).Add(String.Concat(c.Take(iOp).Select(Function(x) x.Text)).Trim() & " = " & String.Concat(c.Skip(iOp + 1).Select(Function(x) x.Text)).Trim())
        Next
        For Each c As List(Of SqlTok) In lstPlain
            Dim refs As HashSet(Of String) = xRefs(c)
            Dim sText As String = String.Concat(c.Select(Function(x) x.Text)).Trim()
            If refs.Count = 1 AndAlso dictOn.ContainsKey(refs.First) Then
                dictOn.First(Function(x) String.Compare(x.Key, refs.First, True) = 0).Value.Add(sText)
            Else
                lstWhere.Add(sText)
            End If
        Next

        Dim sFrom As String = xJoinedFrom(lstTable, dictOn, lstWhere)
        If sFrom Is Nothing Then Exit Sub
        toks.RemoveRange(iFrom + 1, iEnd - iFrom - 1)
        toks.InsertRange(iFrom + 1, xTokens(sFrom, eStandInEngine.Sqlite))
    End Sub

    ''' <summary>
    ''' 加法一级的运算: 同层的 a op b op c ... 中 dictOp 所列的运算符 (如 + 为 sql_add) 写成函数,
    ''' 从左到右结合; 表达式以逗号、比较运算符与关键字为界; 括号与 CASE ... END 内各自处理。
    ''' </summary>
    Friend Sub xChains(ByVal toks As List(Of SqlTok), ByVal dictOp As Dictionary(Of String, String))
        Dim i As Integer = 0
        Do While i < toks.Count
            Dim iEnd As Integer = 0
            Dim lstTerm As List(Of Tuple(Of Integer, Integer)) = Nothing, lstOp As List(Of String) = Nothing
            If xChain(toks, i, dictOp, iEnd, lstTerm, lstOp) AndAlso lstOp.Any(Function(x) dictOp.ContainsKey(x)) Then
                ' 各项先各自处理 (其中的括号), 再合成
                Dim arrTerm As New List(Of List(Of SqlTok))
                For Each tm In lstTerm
                    Dim lstTermToks As List(Of SqlTok) = toks.GetRange(tm.Item1, tm.Item2 - tm.Item1 + 1)
                    xChainsInside(lstTermToks, dictOp)
                    arrTerm.Add(lstTermToks)
                Next
                Dim sAcc As String = String.Concat(arrTerm(0).Select(Function(x) x.Text))
                For k As Integer = 0 To lstOp.Count - 1
                    Dim sTerm As String = String.Concat(arrTerm(k + 1).Select(Function(x) x.Text))
                    If dictOp.ContainsKey(lstOp(k)) Then
                        sAcc = dictOp(lstOp(k)) & "(" & sAcc & ", " & sTerm & ")"
                    Else
                        sAcc = "(" & sAcc & " " & lstOp(k) & " " & sTerm & ")"
                    End If
                Next
                Dim iFirst As Integer = lstTerm(0).Item1, iLastTok As Integer = lstTerm(lstTerm.Count - 1).Item2
                toks.RemoveRange(iFirst, iLastTok - iFirst + 1)
                Dim lstNew As List(Of SqlTok) = xTokens(sAcc, eStandInEngine.Sqlite)
                toks.InsertRange(iFirst, lstNew)
                i = iFirst + lstNew.Count
                Continue Do
            End If
            i += 1
        Loop
    End Sub

    ' 只处理 toks 中括号与 CASE 之内的 (本层为一项)
    Private Sub xChainsInside(ByVal toks As List(Of SqlTok), ByVal dictOp As Dictionary(Of String, String))
        Dim i As Integer = 0
        Do While i < toks.Count
            If toks(i).Kind = eTok.Open Then
                Dim iClose As Integer = xClose(toks, i)
                Dim inner As List(Of SqlTok) = toks.GetRange(i + 1, Math.Max(0, Math.Min(iClose, toks.Count) - i - 1))
                xChains(inner, dictOp)
                toks.RemoveRange(i + 1, Math.Max(0, Math.Min(iClose, toks.Count) - i - 1))
                toks.InsertRange(i + 1, inner)
                i = xClose(toks, i) + 1
            ElseIf toks(i).IsWord("case") Then
                Dim iEndCase As Integer = xCaseEnd(toks, i)
                Dim inner As List(Of SqlTok) = toks.GetRange(i + 1, Math.Max(0, iEndCase - i - 1))
                xChains(inner, dictOp)
                toks.RemoveRange(i + 1, Math.Max(0, iEndCase - i - 1))
                toks.InsertRange(i + 1, inner)
                i = xCaseEnd(toks, i) + 1
            Else
                i += 1
            End If
        Loop
    End Sub

    ' CASE 所配的 END 的位置
    Friend Function xCaseEnd(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        Dim iDepth As Integer = 0
        For j As Integer = i To toks.Count - 1
            If toks(j).IsWord("case") Then iDepth += 1
            If toks(j).IsWord("end") Then iDepth -= 1 : If iDepth = 0 Then Return j
        Next
        Return toks.Count
    End Function

    ''' <summary>
    ''' 从 i 起读一个加法一级的表达式: 各项 (起, 止) 与其间的运算符; iEnd 为表达式之后的位置。
    ''' i 处不是表达式的开头时返回 False。
    ''' </summary>
    Private Function xChain(ByVal toks As List(Of SqlTok), ByVal i As Integer, ByVal dictOp As Dictionary(Of String, String), ByRef iEnd As Integer,
                            ByRef lstTerm As List(Of Tuple(Of Integer, Integer)), ByRef lstOp As List(Of String)) As Boolean
        lstTerm = New List(Of Tuple(Of Integer, Integer)) : lstOp = New List(Of String)
        iEnd = i + 1
        If toks(i).Kind = eTok.Space Then Return False
        ' 前一记号须为表达式的开头处 (不是一个操作数之后)
        Dim p As Integer = xPrev(toks, i)
        If p >= 0 AndAlso (xEndsOperand(toks(p)) OrElse toks(p).Kind = eTok.Dot) Then Return False
        Dim j As Integer = i, iTermStart As Integer = i, bExpect As Boolean = True, iLast As Integer = -1
        Do While j < toks.Count
            Dim t As SqlTok = toks(j)
            If t.Kind = eTok.Space Then j += 1 : Continue Do
            If bExpect Then
                If t.IsOp("+", "-", "~") Then
                    j += 1 : Continue Do
                ElseIf t.Kind = eTok.Open Then
                    j = xClose(toks, j)
                ElseIf t.IsWord("case") Then
                    j = xCaseEnd(toks, j)
                ElseIf t.Kind = eTok.Num Or t.Kind = eTok.Str Or t.Kind = eTok.Name Or t.IsWord("null") Or (t.Kind = eTok.Word AndAlso Not xIsKeyword(t)) Then
                    ' 名称 a.b.c 或函数调用
                    Do While j + 2 < toks.Count AndAlso toks(j + 1).Kind = eTok.Dot AndAlso toks(j + 2).Kind <> eTok.Space
                        j += 2
                    Loop
                    Dim n As Integer = xNext(toks, j)
                    If (t.Kind = eTok.Word Or t.Kind = eTok.Name) AndAlso n < toks.Count AndAlso toks(n).Kind = eTok.Open Then j = xClose(toks, n)
                Else
                    Exit Do
                End If
                iLast = Math.Min(j, toks.Count - 1)
                bExpect = False
                j += 1
            Else
                If t.Kind = eTok.Op AndAlso (dictOp.ContainsKey(t.Text) OrElse t.Text = "-" OrElse t.Text = "+") Then
                    lstTerm.Add(Tuple.Create(iTermStart, iLast))
                    lstOp.Add(t.Text)
                    iTermStart = xNext(toks, j)
                    bExpect = True
                    j += 1
                ElseIf t.IsOp("*", "/", "%", "&", "|", "^") AndAlso Not dictOp.ContainsKey(t.Text) Then
                    bExpect = True
                    j += 1
                Else
                    Exit Do
                End If
            End If
        Loop
        If iLast < 0 OrElse bExpect Then Return False
        lstTerm.Add(Tuple.Create(iTermStart, iLast))
        iEnd = iLast + 1
        Return True
    End Function

    ' 记号结束一个操作数 (其后的 + 为二元运算)
    Private Function xEndsOperand(ByVal t As SqlTok) As Boolean
        Return t.Kind = eTok.Close OrElse t.Kind = eTok.Num OrElse t.Kind = eTok.Str OrElse t.Kind = eTok.Name OrElse t.IsWord("null", "end") OrElse (t.Kind = eTok.Word AndAlso Not xIsKeyword(t))
    End Function

    ''' <summary>
    ''' 函数或括号的结果与数字常量比较 (right(name,4) >= 2008): 按数字比较, 如 Transact-SQL 把字符串
    ''' 转为数字再比。
    ''' </summary>
    Friend Sub xNumericCompare(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsOp("=", "<>", "!=", "<", ">", "<=", ">=") Then Continue For
            Dim a As Integer = xPrev(toks, i), b As Integer = xNext(toks, i)
            If a < 0 OrElse b >= toks.Count Then Continue For
            If toks(b).Kind = eTok.Num AndAlso toks(a).Kind = eTok.Close Then
                toks.Insert(a + 1, New SqlTok(eTok.Word, " + 0"))
            ElseIf toks(a).Kind = eTok.Num AndAlso (toks(b).Kind = eTok.Word AndAlso Not xIsKeyword(toks(b))) AndAlso xNext(toks, b) < toks.Count AndAlso toks(xNext(toks, b)).Kind = eTok.Open Then
                toks.Insert(xClose(toks, xNext(toks, b)) + 1, New SqlTok(eTok.Word, " + 0"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' year/month/day(x) 与字符串常量比较 (year(d) = '2020', month(d) between '1' and '3'): Transact-SQL 把字符串转为 int 再比, 常量写成数字。
    ''' </summary>
    Private Sub xDatePartCompare(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            Dim iOpen As Integer = xCallOpen(toks, i)
            If iOpen < 0 OrElse Not toks(i).IsWord("year", "month", "day") Then Continue For
            Dim iOp As Integer = xNext(toks, xClose(toks, iOpen))
            If iOp >= toks.Count OrElse Not (toks(iOp).IsOp("=", "<>", "!=", "<", ">", "<=", ">=") OrElse toks(iOp).IsWord("between")) Then Continue For
            Dim b As Integer = xNext(toks, iOp)
            If b >= toks.Count OrElse toks(b).Kind <> eTok.Str Then Continue For
            toks.Insert(b + 1, New SqlTok(eTok.Word, " + 0"))
            ' BETWEEN 'a' AND 'b': the second bound as well
            b = xNext(toks, xNext(toks, b + 1))
            If toks(iOp).IsWord("between") AndAlso b < toks.Count AndAlso toks(b).Kind = eTok.Str Then toks.Insert(b + 1, New SqlTok(eTok.Word, " + 0"))
        Next
    End Sub

    ''' <summary>
    ''' LIKE 'pattern' 的模式含 [...] 字符类 (name like 'cwd____[0-9][0-9]'): SQLite 的 LIKE 无字符类,
    ''' 写成同义的 GLOB ('%' 为 '*', '_' 为 '?', 字母与字符类兼含大小写, 如 Transact-SQL 不区分大小写)。
    ''' </summary>
    Private Sub xLikeClasses(ByVal toks As List(Of SqlTok))
        For i As Integer = 0 To toks.Count - 1
            If Not toks(i).IsWord("like") Then Continue For
            Dim b As Integer = xNext(toks, i)
            If b >= toks.Count OrElse toks(b).Kind <> eTok.Str OrElse Not toks(b).Text.Contains("[") Then Continue For
            If xNext(toks, b) < toks.Count AndAlso toks(xNext(toks, b)).IsWord("escape") Then Continue For
            Dim sLike As String = toks(b).Text.Substring(1, toks(b).Text.Length - 2).Replace("''", "'")
            Dim sb As New StringBuilder
            Dim j As Integer = 0
            Do While j < sLike.Length
                Dim c As Char = sLike(j)
                Dim k As Integer = If(c = "["c, sLike.IndexOf("]"c, j + 1), -1)
                If k > j Then
                    Dim sClass As String = sLike.Substring(j + 1, k - j - 1)
                    Dim sNot As String = If(sClass.StartsWith("^"), "^", "")
                    sClass = sClass.Substring(sNot.Length)
                    sb.Append("[" & sNot & sClass & sClass.ToUpperInvariant() & sClass.ToLowerInvariant() & "]")
                    j = k + 1
                    Continue Do
                End If
                If c = "%"c Then
                    sb.Append("*")
                ElseIf c = "_"c Then
                    sb.Append("?")
                ElseIf c = "*"c Or c = "?"c Or c = "["c Then
                    sb.Append("[" & c & "]")
                ElseIf Char.ToUpperInvariant(c) <> Char.ToLowerInvariant(c) Then
                    sb.Append("[" & Char.ToLowerInvariant(c) & Char.ToUpperInvariant(c) & "]")
                Else
                    sb.Append(c)
                End If
                j += 1
            Loop
            toks(i) = New SqlTok(eTok.Word, "glob")
            toks(b) = New SqlTok(eTok.Str, xQuote(sb.ToString()))
        Next
    End Sub

    ''' <summary>
    ''' 不加括号的嵌套连接 a LEFT JOIN b INNER JOIN c ON x ON y (b 与 c 先连接, ON y 配给 b 的 JOIN):
    ''' 写成 a LEFT JOIN (b INNER JOIN c ON x) ON y。表 (名称 [AS] 别名, 或括号) 之后紧接着另一个连接的
    ''' JOIN, 其表前加 "(", 配给它的 ON 前加 ")"; 各层括号中的 ON 配给该层最近一个尚未配到 ON 的 JOIN。
    ''' </summary>
    Private Sub xNestedJoins(ByVal toks As List(Of SqlTok))
        Dim dictAt As New SortedDictionary(Of Integer, String)
        Dim stk As New Stack(Of Stack(Of Boolean))
        stk.Push(New Stack(Of Boolean))
        For i As Integer = 0 To toks.Count - 1
            If toks(i).Kind = eTok.Open Then
                stk.Push(New Stack(Of Boolean))
            ElseIf toks(i).Kind = eTok.Close Then
                If stk.Count > 1 Then stk.Pop()
            ElseIf toks(i).IsWord("on") AndAlso stk.Peek.Count > 0 Then
                If stk.Peek.Pop() Then dictAt(i) = ")"
            ElseIf toks(i).IsWord("join") AndAlso Not toks(xPrev(toks, i)).IsWord("cross") Then
                Dim iTab As Integer = xNext(toks, i), j As Integer = iTab
                If j < toks.Count AndAlso toks(j).Kind = eTok.Open Then j = xNext(toks, xClose(toks, j))
                Do While j < toks.Count AndAlso (toks(j).Kind = eTok.Dot OrElse toks(j).IsWord("as") OrElse ((toks(j).Kind = eTok.Word Or toks(j).Kind = eTok.Name) AndAlso Not xIsKeyword(toks(j))))
                    j = xNext(toks, j)
                Loop
                Dim bNested As Boolean = j < toks.Count AndAlso toks(j).IsWord("inner", "left", "right", "full", "cross", "join")
                If bNested Then dictAt(iTab) = "("
                stk.Peek.Push(bNested)
            End If
        Next
        For Each kv In dictAt.Reverse()
            toks.Insert(kv.Key, New SqlTok(If(kv.Value = "(", eTok.Open, eTok.Close), kv.Value))
        Next
    End Sub
#End Region
End Module
