' Stand-in for the reading of Oracle's SQL (ODP.NET, DM, OraOLEDB/MSDAORA connections) by the
' Oracle engine that can't be had here: StandInSql.xRead hands the statement's tokens to xRead,
' which writes what Oracle reads its own way in SQLite's words:
'  - another user's table "owner.t": that user's schema, the file <OWNER>.db in the folder named
'    as the server's file (<StandInDataFolder>/<tns>/), attached under the user's name;
'  - the old outer join "a.x = b.y(+)" (b the inner table; also "b.z(+) = 1"): where the FROM
'    list is plain tables and the WHERE conditions are joined by AND, the conditions that carry
'    (+) on a table's columns become that table's LEFT JOIN ... ON, the others stay in WHERE (as
'    Oracle applies them after the join);
'  - a character value compared with a number is compared as a number, as Oracle converts it
'    (to_char(d,'yyyy') = 2018, to_char(d,'mm') between 01 and 12);
'  - Oracle's functions SQLite lacks are registered in StandInFunctionsOracle.vb.

Friend Module StandInSqlOracle

    ''' <summary>Oracle 的 SQL 读作 SQLite 的 SQL (见文件头)。</summary>
    Friend Sub xRead(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        xOwners(toks, vConn)
        xOuterJoins(toks)
        xNumericCompare(toks)
        xNumericBetween(toks)
    End Sub

    ''' <summary>
    ''' 其他用户的表 owner.t: 该用户的方案 (StandInConnection.xSchema) 以用户名附加; 不加引号的名称
    ''' 如 Oracle 读作大写。
    ''' </summary>
    Private Sub xOwners(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        For i As Integer = 0 To toks.Count - 2
            If (toks(i).Kind = eTok.Word Or toks(i).Kind = eTok.Name) AndAlso toks(i + 1).Kind = eTok.Dot AndAlso (i = 0 OrElse toks(i - 1).Kind <> eTok.Dot) AndAlso Not vConn.xIsOwner(toks(i).Bare) Then
                vConn.xSchema(If(toks(i).Kind = eTok.Word, toks(i).Text.ToUpper(), toks(i).Bare))
            End If
        Next
    End Sub

    ''' <summary>各查询 (从后往前, 子查询先于外层) 的 (+) 外连接写成 LEFT JOIN。</summary>
    Private Sub xOuterJoins(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If toks(i).IsWord("select") Then xOuterJoin(toks, i)
        Next
    End Sub

    ' 位置 i 起是 (+) 时为其 ) 的位置, 否则 -1
    Private Function xPlusEnd(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Integer
        If toks(i).Kind <> eTok.Open Then Return -1
        Dim p As Integer = xNext(toks, i)
        If p >= toks.Count OrElse Not toks(p).IsOp("+") Then Return -1
        Dim c As Integer = xNext(toks, p)
        If c >= toks.Count OrElse toks(c).Kind <> eTok.Close Then Return -1
        Return c
    End Function

    Private Sub xOuterJoin(ByVal toks As List(Of SqlTok), ByVal iSelect As Integer)
        Dim iFrom, iWhere, iEnd As Integer
        If Not xQueryRange(toks, iSelect, {"group", "order", "having", "union", "minus", "intersect", "select", "connect", "start"}, iFrom, iWhere, iEnd) Then Exit Sub

        ' 条件 (以同层 AND 分开; BETWEEN 的 AND 不算), 有同层 OR 时不改; 各条件中 (+) 的位置
        Dim lstCond As New List(Of List(Of SqlTok)), cur As New List(Of SqlTok), bBetween As Boolean = False, bOuter As Boolean = False
        Dim iDepth As Integer = 0
        Dim j As Integer = iWhere + 1
        Do While j < iEnd
            Dim t As SqlTok = toks(j)
            Dim iPlus As Integer = xPlusEnd(toks, j)
            If iPlus >= 0 Then
                ' (+) 记作一个记号, 其后再去掉
                cur.Add(New SqlTok(eTok.Op, "(+)"))
                bOuter = True
                j = iPlus + 1
                Continue Do
            End If
            If t.Kind = eTok.Open Then iDepth += 1
            If t.Kind = eTok.Close Then iDepth -= 1
            If iDepth = 0 AndAlso t.IsWord("or") Then Exit Sub
            If iDepth = 0 AndAlso t.IsWord("between") Then bBetween = True
            If iDepth = 0 AndAlso t.IsWord("and") AndAlso Not bBetween Then
                lstCond.Add(cur) : cur = New List(Of SqlTok)
            Else
                If iDepth = 0 AndAlso t.IsWord("and") Then bBetween = False
                cur.Add(t)
            End If
            j += 1
        Loop
        lstCond.Add(cur)
        If Not bOuter Then Exit Sub

        Dim lstTable As List(Of Tuple(Of String, String)) = xFromTables(toks, iFrom, iWhere)
        If lstTable Is Nothing Then Exit Sub
        Dim fnTable = Function(s As String) lstTable.FirstOrDefault(Function(x) String.Compare(x.Item2, s, True) = 0)

        ' 带 (+) 的条件: (+) 所在列的表为内表, 条件 (去掉 (+)) 作其 ON; 其余条件留在 WHERE
        Dim dictOn As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim lstWhere As New List(Of String)
        For Each c As List(Of SqlTok) In lstCond
            Dim sText As String = String.Concat(c.Where(Function(x) x.Text <> "(+)").Select(Function(x) x.Text)).Trim()
            If Not c.Any(Function(x) x.Text = "(+)") Then lstWhere.Add(sText) : Continue For
            ' (+) 前的列 x.列 (或只有一个表时的列)
            Dim setInner As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For k As Integer = 0 To c.Count - 1
                If c(k).Text <> "(+)" Then Continue For
                Dim p As Integer = k - 1
                Do While p >= 0 AndAlso c(p).Kind = eTok.Space
                    p -= 1
                Loop
                If p >= 2 AndAlso c(p - 1).Kind = eTok.Dot Then
                    setInner.Add(c(p - 2).Bare)
                ElseIf lstTable.Count = 1 Then
                    setInner.Add(lstTable(0).Item2)
                Else
                    Exit Sub
                End If
            Next
            If setInner.Count <> 1 OrElse fnTable(setInner.First) Is Nothing Then Exit Sub
            Dim sInner As String = fnTable(setInner.First).Item2
            If Not dictOn.ContainsKey(sInner) Then dictOn(sInner) = New List(Of String)
            dictOn(sInner).Add(sText)
        Next

        ' 没有外表时 (+) 无所连接, 条件照常
        If lstTable.All(Function(x) dictOn.ContainsKey(x.Item2)) Then
            lstWhere = dictOn.Values.SelectMany(Function(x) x).Concat(lstWhere).ToList()
            dictOn.Clear()
        End If
        toks.RemoveRange(iFrom + 1, iEnd - iFrom - 1)
        toks.InsertRange(iFrom + 1, xTokens(xJoinedFrom(lstTable, dictOn, lstWhere), eStandInEngine.Oracle))
    End Sub

    ''' <summary>
    ''' 函数或括号的结果 BETWEEN 数字常量 AND ...: 按数字比较 (to_char(d,'mm') between 01 and 12),
    ''' 如 Oracle 把字符转为数字再比。
    ''' </summary>
    Private Sub xNumericBetween(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("between") Then Continue For
            Dim a As Integer = xPrev(toks, i), b As Integer = xNext(toks, i)
            If a >= 0 AndAlso toks(a).IsWord("not") Then a = xPrev(toks, a)
            If b < toks.Count AndAlso toks(b).IsOp("-", "+") Then b = xNext(toks, b)
            If a < 0 OrElse b >= toks.Count Then Continue For
            If toks(a).Kind = eTok.Close AndAlso toks(b).Kind = eTok.Num Then toks.Insert(a + 1, New SqlTok(eTok.Word, " + 0"))
        Next
    End Sub
End Module
