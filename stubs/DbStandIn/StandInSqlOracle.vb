' Stand-in for the reading of Oracle's SQL (ODP.NET, DM, OraOLEDB/MSDAORA connections) by the
' Oracle engine that can't be had here: StandInSql.xRead hands the statement's tokens to xRead,
' which writes what Oracle reads its own way in SQLite's words:
'  - the old outer join "a.x = b.y(+)" (b the inner table; also "b.z(+) = 1"): where the FROM
'    list is plain tables and the WHERE conditions are joined by AND, the conditions that carry
'    (+) on a table's columns become that table's LEFT JOIN ... ON, the others stay in WHERE (as
'    Oracle applies them after the join);
'  - a character value compared with a number is compared as a number, as Oracle converts it
'    (to_char(d,'yyyy') = 2018, to_char(d,'mm') between 01 and 12);
'  - Oracle's functions SQLite lacks are registered in StandInFunctionsOracle.vb.
Imports System.Text

Friend Module StandInSqlOracle

    ''' <summary>Oracle 的 SQL 读作 SQLite 的 SQL (见文件头)。</summary>
    Friend Sub xRead(ByVal toks As List(Of SqlTok))
        xOuterJoins(toks)
        xNumericCompare(toks)
        xNumericBetween(toks)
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

    ' 限定名 x.列 的 x
    Private Function xRefs(ByVal lst As List(Of SqlTok)) As HashSet(Of String)
        Dim hs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For k As Integer = 0 To lst.Count - 2
            If (lst(k).Kind = eTok.Word Or lst(k).Kind = eTok.Name) AndAlso lst(k + 1).Kind = eTok.Dot AndAlso (k = 0 OrElse lst(k - 1).Kind <> eTok.Dot) Then hs.Add(lst(k).Bare)
        Next
        Return hs
    End Function

    Private Sub xOuterJoin(ByVal toks As List(Of SqlTok), ByVal iSelect As Integer)
        ' 本查询同层的 FROM、WHERE 与条件的结束
        Dim iFrom As Integer = -1, iWhere As Integer = -1, iEnd As Integer = toks.Count, iDepth As Integer = 0
        For j As Integer = iSelect + 1 To toks.Count - 1
            Dim t As SqlTok = toks(j)
            If t.Kind = eTok.Open Then iDepth += 1
            If t.Kind = eTok.Close Then iDepth -= 1
            If iDepth < 0 OrElse (iDepth = 0 AndAlso (t.Kind = eTok.Semi Or t.IsWord("group", "order", "having", "union", "minus", "intersect", "select", "connect", "start"))) Then iEnd = j : Exit For
            If iDepth = 0 AndAlso t.IsWord("from") AndAlso iFrom < 0 Then iFrom = j
            If iDepth = 0 AndAlso t.IsWord("where") AndAlso iWhere < 0 Then iWhere = j
        Next
        If iFrom < 0 OrElse iWhere < 0 Then Exit Sub

        ' 条件 (以同层 AND 分开; BETWEEN 的 AND 不算), 有同层 OR 时不改; 各条件中 (+) 的位置
        Dim lstCond As New List(Of List(Of SqlTok)), cur As New List(Of SqlTok), bBetween As Boolean = False, bOuter As Boolean = False
        iDepth = 0
        Dim j2 As Integer = iWhere + 1
        Do While j2 < iEnd
            Dim t As SqlTok = toks(j2)
            Dim iPlus As Integer = xPlusEnd(toks, j2)
            If iPlus >= 0 Then
                ' (+) 记作一个记号, 其后再去掉
                cur.Add(New SqlTok(eTok.Op, "(+)"))
                bOuter = True
                j2 = iPlus + 1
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
            j2 += 1
        Loop
        lstCond.Add(cur)
        If Not bOuter Then Exit Sub

        ' FROM 中的表: 名称 [AS] [别名] (表的文本, 别名)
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
                If arr.Count = 0 OrElse arr.Take(iName + 1).Any(Function(x) x.Kind <> eTok.Word And x.Kind <> eTok.Name And x.Kind <> eTok.Dot) OrElse xIsKeyword(arr(0)) Then Exit Sub
                Dim rest As List(Of SqlTok) = arr.Skip(iName + 1).Where(Function(x) Not x.IsWord("as")).ToList()
                If rest.Count > 1 OrElse (rest.Count = 1 AndAlso (rest(0).Kind <> eTok.Word And rest(0).Kind <> eTok.Name)) OrElse (rest.Count = 1 AndAlso xIsKeyword(rest(0))) Then Exit Sub
                lstTable.Add(Tuple.Create(String.Concat(item.Select(Function(x) x.Text)).Trim(), If(rest.Count = 1, rest(0).Bare, arr(iName).Bare)))
                item = New List(Of SqlTok)
            Else
                item.Add(t)
            End If
        Next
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

        ' 外表在前, 内表依其 ON 所涉及的表排在后面; 没有外表时 (+) 无所连接, 条件照常
        Dim sb As New StringBuilder(" ")
        Dim setDone As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tb In lstTable.Where(Function(x) Not dictOn.ContainsKey(x.Item2))
            sb.Append(If(setDone.Count > 0, ", ", "") & tb.Item1)
            setDone.Add(tb.Item2)
        Next
        If setDone.Count = 0 Then
            lstWhere = dictOn.Values.SelectMany(Function(x) x).Concat(lstWhere).ToList()
            dictOn.Clear()
            sb.Append(String.Join(", ", lstTable.Select(Function(x) x.Item1)))
        End If
        Dim lstLeft As List(Of Tuple(Of String, String)) = lstTable.Where(Function(x) dictOn.ContainsKey(x.Item2)).ToList()
        Do While lstLeft.Count > 0
            Dim tb As Tuple(Of String, String) = lstLeft.FirstOrDefault(Function(x) xRefs(xTokens(String.Join(" ", dictOn(x.Item2)), eStandInEngine.Oracle)).All(Function(r) setDone.Contains(r) Or String.Compare(r, x.Item2, True) = 0))
            If tb Is Nothing Then tb = lstLeft(0)
            sb.Append(" LEFT JOIN " & tb.Item1 & " ON " & String.Join(" AND ", dictOn(tb.Item2)))
            setDone.Add(tb.Item2)
            lstLeft.Remove(tb)
        Loop
        If lstWhere.Count > 0 Then sb.Append(" WHERE " & String.Join(" AND ", lstWhere))
        sb.Append(" ")
        toks.RemoveRange(iFrom + 1, iEnd - iFrom - 1)
        toks.InsertRange(iFrom + 1, xTokens(sb.ToString(), eStandInEngine.Oracle))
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
