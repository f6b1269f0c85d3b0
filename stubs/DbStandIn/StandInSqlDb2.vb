' Stand-in for IBM DB2's SQL (the ODBC Driver names DB2, StandInConnection.Engine): reads what the
' collectors' DB2 SQL needs the way DB2 reads it, on the token list of StandInSql.xTokens. The
' collectors write their DB2 SQL for DB2 with its Oracle compatibility (DUAL, TO_DATE, TO_CHAR,
' TO_NUMBER, a number added to a date as days); an empty string stays a string of length 0, as in
' a DB2 database created without VARCHAR2 compatibility.
'  - schema.table in a FROM list or after JOIN: a schema of the connection's own database (the
'    SQLite file holds its tables);
'  - DUAL: the one-row table (column DUMMY = 'X');
'  - N'..' / G'..' graphic string constants as strings;
'  - TO_DATE / TIMESTAMP_FORMAT (string, format) and TO_NUMBER / DECFLOAT_FORMAT (string) as the
'    registered db2_to_date / db2_to_number (StandInFunctionsDb2);
'  - date + n - m ... (date the result of TO_DATE / TIMESTAMP_FORMAT): n - m ... days added
'    (db2_add_days).
' "+" stays SQLite's (DB2 adds numbers, a string operand cast to a number); "||" joins strings.

''' <summary>DB2 的 SQL (见文件头)。</summary>
Friend Module StandInSqlDb2

    ' 值为日期时间的函数 (其后的 + n 为加 n 天)
    Private ReadOnly arrDateFunc() As String = {"to_date", "timestamp_format"}

    ''' <summary>把 DB2 的 SQL 记号读成 SQLite 的 (StandInSql.xRead 的 Db2 分支)。</summary>
    Friend Sub xRead(ByVal toks As List(Of SqlTok))
        xGraphic(toks)
        xTables(toks)
        xDateArith(toks)
        For i As Integer = 0 To toks.Count - 1
            Dim t As SqlTok = toks(i)
            If xCallOpen(toks, i) < 0 Then Continue For
            If t.IsWord(arrDateFunc) Then toks(i) = New SqlTok(eTok.Word, "db2_to_date")
            If t.IsWord("to_number", "decfloat_format") Then toks(i) = New SqlTok(eTok.Word, "db2_to_number")
        Next
    End Sub

    ' N'..' 与 G'..' (图形字符串常量) 即字符串
    Private Sub xGraphic(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 2 To 0 Step -1
            If toks(i).IsWord("N", "G") AndAlso toks(i + 1).Kind = eTok.Str AndAlso (i = 0 OrElse toks(i - 1).Kind <> eTok.Dot) Then toks.RemoveAt(i)
        Next
    End Sub

    ''' <summary>FROM 列表与 JOIN 之后的表: 模式.表 为本库的表; DUAL 为一行的表。</summary>
    Private Sub xTables(ByVal toks As List(Of SqlTok))
        ' 从后往前: 改写只在该 FROM/JOIN 之后
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("from", "join") OrElse (toks(i).IsWord("from") AndAlso Not xIsClause(toks, i)) Then Continue For
            Dim bList As Boolean = toks(i).IsWord("from")
            Dim k As Integer = xNext(toks, i)
            Do While k < toks.Count
                Dim t As SqlTok = toks(k)
                If t.Kind = eTok.Open Then
                    k = xClose(toks, k)
                ElseIf (t.Kind = eTok.Word AndAlso Not xIsKeyword(t)) OrElse t.Kind = eTok.Name Then
                    If k + 2 < toks.Count AndAlso toks(k + 1).Kind = eTok.Dot AndAlso (toks(k + 2).Kind = eTok.Word OrElse toks(k + 2).Kind = eTok.Name) AndAlso
                       Not (k + 3 < toks.Count AndAlso toks(k + 3).Kind = eTok.Dot) Then
                        ' 模式.表: 连接的库中的表
                        toks(k) = New SqlTok(eTok.Word, "main")
                        k += 2
                    ElseIf t.IsWord("dual") Then
                        Dim a As Integer = xNext(toks, k)
                        Dim bAlias As Boolean = a < toks.Count AndAlso (toks(a).IsWord("as") OrElse (toks(a).Kind = eTok.Word AndAlso Not xIsKeyword(toks(a))) OrElse toks(a).Kind = eTok.Name)
                        Dim lstNew As List(Of SqlTok) = xTokens("(SELECT 'X' AS DUMMY)" & If(bAlias, "", " dual"), eStandInEngine.Sqlite)
                        toks.RemoveAt(k)
                        toks.InsertRange(k, lstNew)
                        k += lstNew.Count - 1
                    End If
                Else
                    Exit Do
                End If
                ' 别名, 再是逗号后的下一个表
                Dim n As Integer = xNext(toks, k)
                If n < toks.Count AndAlso toks(n).IsWord("as") Then n = xNext(toks, n)
                If n < toks.Count AndAlso ((toks(n).Kind = eTok.Word AndAlso Not xIsKeyword(toks(n))) OrElse toks(n).Kind = eTok.Name) Then n = xNext(toks, n)
                If Not bList OrElse n >= toks.Count OrElse toks(n).Kind <> eTok.Comma Then Exit Do
                k = xNext(toks, n)
            Loop
        Next
    End Sub

    ' 位置 i 的 FROM 属于同层的 SELECT/DELETE (不是 TRIM(... FROM x)、EXTRACT(... FROM x) 中的)
    Private Function xIsClause(ByVal toks As List(Of SqlTok), ByVal i As Integer) As Boolean
        Dim iDepth As Integer = 0
        For j As Integer = i - 1 To 0 Step -1
            If toks(j).Kind = eTok.Close Then iDepth += 1
            If toks(j).Kind = eTok.Open Then
                If iDepth = 0 Then Return False
                iDepth -= 1
            End If
            If iDepth = 0 AndAlso toks(j).IsWord("select", "delete") Then Return True
        Next
        Return False
    End Function

    ''' <summary>日期 + n - m ...: 写成 db2_add_days(日期, 0 + n - m ...)。</summary>
    Private Sub xDateArith(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord(arrDateFunc) Then Continue For
            Dim iOpen As Integer = xCallOpen(toks, i)
            If iOpen < 0 Then Continue For
            Dim iClose As Integer = xClose(toks, iOpen)
            If iClose >= toks.Count Then Continue For
            ' 其后同层的 +/- 各项
            Dim iLast As Integer = iClose, j As Integer = xNext(toks, iClose)
            Do While j < toks.Count AndAlso toks(j).IsOp("+", "-")
                Dim iEnd As Integer = xTerm(toks, xNext(toks, j))
                If iEnd < 0 Then Exit Do
                iLast = iEnd
                j = xNext(toks, iEnd)
            Loop
            If iLast = iClose Then Continue For
            Dim sNew As String = "db2_add_days(" & xTokText(toks, i, iClose) & ", 0 " & xTokText(toks, iClose + 1, iLast) & ")"
            toks.RemoveRange(i, iLast - i + 1)
            toks.InsertRange(i, xTokens(sNew, eStandInEngine.Db2))
        Next
    End Sub

    ' 从 k 起的一项: 操作数 {* 或 / 操作数}; 返回其最后一个记号的位置 (不是一项时为 -1)
    Private Function xTerm(ByVal toks As List(Of SqlTok), ByVal k As Integer) As Integer
        Do
            Do While k < toks.Count AndAlso toks(k).IsOp("+", "-")
                k = xNext(toks, k)
            Loop
            If k >= toks.Count Then Return -1
            Dim t As SqlTok = toks(k)
            If t.Kind = eTok.Open Then
                k = xClose(toks, k)
            ElseIf t.IsWord("case") Then
                k = xCaseEnd(toks, k)
            ElseIf t.Kind = eTok.Name OrElse (t.Kind = eTok.Word AndAlso Not xIsKeyword(t)) Then
                ' 名称 a.b 或函数调用
                Do While k + 2 < toks.Count AndAlso toks(k + 1).Kind = eTok.Dot AndAlso (toks(k + 2).Kind = eTok.Word OrElse toks(k + 2).Kind = eTok.Name)
                    k += 2
                Loop
                Dim n As Integer = xNext(toks, k)
                If n < toks.Count AndAlso toks(n).Kind = eTok.Open Then k = xClose(toks, n)
            ElseIf t.Kind <> eTok.Num AndAlso t.Kind <> eTok.Str Then
                Return -1
            End If
            If k >= toks.Count Then Return -1
            Dim iNext As Integer = xNext(toks, k)
            If iNext >= toks.Count OrElse Not toks(iNext).IsOp("*", "/") Then Return k
            k = xNext(toks, iNext)
        Loop
    End Function
End Module
