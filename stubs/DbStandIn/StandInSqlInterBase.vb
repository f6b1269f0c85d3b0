' Stand-in for the reading of InterBase/FireBird SQL (OLE DB *IBProvider connections, CommLib's
' clsInterBase) by the engine that can't be had here: StandInSql.xRead hands the statement's
' tokens to xRead, which writes what InterBase reads its own way in SQLite's words:
'  - substr(s, a, b) is the UDF of InterBase's ib_udf library (there is no built-in substr): the
'    characters from position a to position b, as the packages' own pfn_substr
'    (StandInFunctionsInterBase.vb, where the packages' UDFs are registered);
'  - an unqualified column that several tables of the query have (FROM BG a LEFT JOIN SUBJECT b
'    ... I_JD) is the column of the table named last, the first one InterBase's name lookup
'    meets (it looks through the query's tables from the last one named; SQLite refuses such a
'    name as ambiguous);
'  - a string compared with a number is compared as a number (pfn_substr(PERIODBH,1,4) = 2020).
Friend Module StandInSqlInterBase

    ''' <summary>InterBase 的 SQL 读作 SQLite 的 SQL (见文件头)。</summary>
    Friend Sub xRead(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        For i As Integer = 0 To toks.Count - 1
            If toks(i).IsWord("substr") AndAlso (i = 0 OrElse toks(i - 1).Kind <> eTok.Dot) AndAlso xNext(toks, i) < toks.Count AndAlso toks(xNext(toks, i)).Kind = eTok.Open Then
                toks(i) = New SqlTok(eTok.Word, "pfn_substr")
            End If
        Next
        Dim dictCols As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For i As Integer = toks.Count - 1 To 0 Step -1
            If toks(i).IsWord("select") Then xQualify(toks, i, vConn, dictCols)
        Next
        xNumericCompare(toks)
    End Sub

    ' 表的列名 (SQLite 文件中的表; 不是表时为空)
    Private Function xColumns(ByVal vConn As StandInConnection, ByVal sTable As String, ByVal dictCols As Dictionary(Of String, HashSet(Of String))) As HashSet(Of String)
        If Not dictCols.ContainsKey(sTable) Then
            Dim hs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd As Mono.Data.Sqlite.SqliteCommand = vConn.mSqlite.CreateCommand()
                cmd.CommandText = "SELECT name FROM pragma_table_info(@t)"
                cmd.Parameters.Add(New Mono.Data.Sqlite.SqliteParameter("@t", sTable))
                Using rd As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                    Do While rd.Read()
                        hs.Add(rd.GetString(0))
                    Loop
                End Using
            End Using
            dictCols(sTable) = hs
        End If
        Return dictCols(sTable)
    End Function

    ''' <summary>
    ''' 位置 iSelect 的查询: 未限定的列名在本查询 FROM 的几个表中都有时, 写成最后一个这样的表的列
    ''' (别名.列)。子查询另行处理 (各自的 SELECT)。
    ''' </summary>
    Private Sub xQualify(ByVal toks As List(Of SqlTok), ByVal iSelect As Integer, ByVal vConn As StandInConnection, ByVal dictCols As Dictionary(Of String, HashSet(Of String)))
        ' 本查询的范围 (同层, 不含子查询) 与 FROM 子句
        Dim lstPos As New List(Of Integer), iFrom As Integer = -1, iFromEnd As Integer = -1, iDepth As Integer = 0
        Dim j As Integer = iSelect + 1
        Do While j < toks.Count
            Dim t As SqlTok = toks(j)
            If t.Kind = eTok.Open AndAlso xNext(toks, j) < toks.Count AndAlso toks(xNext(toks, j)).IsWord("select") Then
                j = xClose(toks, j) + 1
                Continue Do
            End If
            If t.Kind = eTok.Open Then iDepth += 1
            If t.Kind = eTok.Close Then iDepth -= 1
            If iDepth < 0 OrElse (iDepth = 0 AndAlso (t.Kind = eTok.Semi Or t.IsWord("union", "select"))) Then Exit Do
            If iDepth = 0 AndAlso t.IsWord("from") AndAlso iFrom < 0 Then iFrom = j
            If iDepth = 0 AndAlso iFrom >= 0 AndAlso iFromEnd < 0 AndAlso t.IsWord("where", "group", "order", "having", "plan", "rows") Then iFromEnd = j
            lstPos.Add(j)
            j += 1
        Loop
        If iFrom < 0 Then Exit Sub
        If iFromEnd < 0 Then iFromEnd = j

        ' FROM 的表: 逗号或 JOIN 之后的 名称 [AS] [别名] (别名, 表名); ON 的条件不是表
        Dim lstTable As New List(Of Tuple(Of String, String)), setTablePos As New HashSet(Of Integer)
        Dim bExpect As Boolean = True
        For Each p As Integer In lstPos.Where(Function(x) x > iFrom AndAlso x < iFromEnd)
            Dim t As SqlTok = toks(p)
            If t.Kind = eTok.Space Then Continue For
            If t.Kind = eTok.Comma OrElse t.IsWord("join") Then
                bExpect = True
            ElseIf t.IsWord("on") Then
                bExpect = False
            ElseIf bExpect AndAlso (t.Kind = eTok.Word Or t.Kind = eTok.Name) AndAlso Not xIsKeyword(t) Then
                setTablePos.Add(p)
                Dim n As Integer = xNext(toks, p)
                If n < toks.Count AndAlso toks(n).IsWord("as") Then n = xNext(toks, n)
                Dim sAlias As String = t.Bare
                If n < iFromEnd AndAlso (toks(n).Kind = eTok.Word Or toks(n).Kind = eTok.Name) AndAlso Not xIsKeyword(toks(n)) Then sAlias = toks(n).Bare : setTablePos.Add(n)
                lstTable.Add(Tuple.Create(sAlias, t.Bare))
                bExpect = False
            End If
        Next
        If lstTable.Count < 2 Then Exit Sub

        For Each p As Integer In lstPos
            Dim t As SqlTok = toks(p)
            If t.Kind <> eTok.Word OrElse xIsKeyword(t) OrElse setTablePos.Contains(p) Then Continue For
            If p > 0 AndAlso toks(p - 1).Kind = eTok.Dot Then Continue For
            Dim n As Integer = xNext(toks, p), b As Integer = xPrev(toks, p)
            If n < toks.Count AndAlso (toks(n).Kind = eTok.Dot OrElse toks(n).Kind = eTok.Open) Then Continue For
            ' 别名的位置 (AS 之后, 或紧接在一个值之后)
            If b >= 0 AndAlso (toks(b).IsWord("as") OrElse toks(b).Kind = eTok.Close OrElse toks(b).Kind = eTok.Num OrElse toks(b).Kind = eTok.Str OrElse toks(b).Kind = eTok.Name OrElse (toks(b).Kind = eTok.Word AndAlso Not xIsKeyword(toks(b)))) Then Continue For
            Dim arrHas = lstTable.Where(Function(x) xColumns(vConn, x.Item2, dictCols).Contains(t.Text)).ToList()
            If arrHas.Count > 1 Then toks(p) = New SqlTok(eTok.Word, arrHas(arrHas.Count - 1).Item1 & "." & t.Text)
        Next
    End Sub
End Module
