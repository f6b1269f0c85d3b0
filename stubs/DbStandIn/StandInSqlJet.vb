' Stand-in for the SQL of Jet (Microsoft.Jet/ACE OLE DB: Access, Paradox, dBase, text and Excel; the
' ODBC dBase driver) and of Visual FoxPro (VFPOLEDB): reads a statement as those engines read it and
' hands SQLite the same statement in SQLite's words (StandInSql.xRead's Jet and FoxPro branch):
'  - "..." is a string literal; #date# (Jet) is a date literal, written as the text 'yyyy-MM-dd';
'  - & (Jet) joins two values as text, Null as empty (Null & Null is Null): jet_concat;
'  - + joins two strings and adds numbers; a date plus or minus a number of days is a date, a date
'    minus a date the days between: jet_add, jet_sub (StandInFunctionsJet);
'  - IsNull(x) with one argument is "x IS NULL"; Left/Right (SQLite keywords) are sql_left/sql_right;
'    Jet's Format and Str (SQLite has a format, T-SQL a str) are jet_format, jet_str; the other
'    functions the collectors' SQL calls are registered under their names (StandInFunctionsJet);
'  - TOP n is LIMIT n; a function's result compared with a number (=, <, >, BETWEEN ...) is compared
'    as a number, as Jet converts the text;
'  - FoxPro: a table after FROM or JOIN is its file's name, which may begin with digits (2020aakm)
'    or hold a hyphen (mx-km).
' The SQLite files hold dates as text (yyyy-MM-dd [HH:mm:ss]); such text is a date to + and -.
' &, + and - are read left to right at one level (Jet binds & after + and -).
Imports System.Globalization
Imports System.Text

''' <summary>读 Jet 与 Visual FoxPro 的 SQL (见文件头)。</summary>
Friend Module StandInSqlJet

    ''' <summary>把 Jet / FoxPro 的 SQL 读成 SQLite 的记号。</summary>
    Friend Function xReadJet(ByVal sSql As String, ByVal vEngine As eStandInEngine) As List(Of SqlTok)
        If vEngine = eStandInEngine.Jet Then sSql = xDateLiterals(sSql)
        Dim toks As List(Of SqlTok) = xTokens(sSql, vEngine)
        If vEngine = eStandInEngine.FoxPro Then xDigitTables(toks)
        If vEngine = eStandInEngine.FoxPro Then xHyphenTables(toks)
        ' "..." 为字符串
        For i As Integer = 0 To toks.Count - 1
            If toks(i).Kind = eTok.Name AndAlso toks(i).Text.StartsWith("""") Then
                toks(i) = New SqlTok(eTok.Str, xQuote(toks(i).Bare.Replace("""""", """")))
            End If
        Next
        xJetFunctions(toks, vEngine)
        xTop(toks)
        Dim dictOp As New Dictionary(Of String, String) From {{"+", "jet_add"}, {"-", "jet_sub"}}
        If vEngine = eStandInEngine.Jet Then dictOp.Add("&", "jet_concat")
        xChains(toks, dictOp)
        xNumericCompare(toks)
        xNumericBetween(toks)
        Return toks
    End Function

    ''' <summary>
    ''' #日期# (#1/31/2020#、#2020-01-31#, 可带时间) 写成字符串 'yyyy-MM-dd [HH:mm:ss]'; 名称中的 #
    ''' (a#txt) 与字符串、[名称] 中的不动。
    ''' </summary>
    Private Function xDateLiterals(ByVal s As String) As String
        If Not s.Contains("#") Then Return s
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        Do While i < s.Length
            Dim c As Char = s(i), j As Integer
            If c = "'"c OrElse c = """"c OrElse c = "["c Then
                ' 字符串与 [名称] 原样
                Dim cEnd As Char = If(c = "["c, "]"c, c)
                j = s.IndexOf(cEnd, i + 1)
                j = If(j < 0, s.Length, j + 1)
                sb.Append(s, i, j - i)
                i = j
                Continue Do
            End If
            If c = "#"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c)) Then
                j = s.IndexOf("#"c, i + 1)
                Dim d As DateTime
                If j > i + 1 AndAlso DateTime.TryParse(s.Substring(i + 1, j - i - 1), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    sb.Append(xQuote(xJetDateText(d)))
                    i = j + 1
                    Continue Do
                End If
            End If
            sb.Append(c)
            i += 1
        Loop
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 函数: IsNull(x) 为 ((x) IS NULL); Left/Right 为 sql_left/sql_right; Jet 的 Format、Str 为 jet_format、jet_str。
    ''' </summary>
    Private Sub xJetFunctions(ByVal toks As List(Of SqlTok), ByVal vEngine As eStandInEngine)
        For i As Integer = toks.Count - 1 To 0 Step -1
            Dim t As SqlTok = toks(i)
            Dim iOpen As Integer = xCallOpen(toks, i)
            If iOpen < 0 Then Continue For
            If t.IsWord("isnull") AndAlso xArgs(toks, iOpen).Count = 1 Then
                Dim iClose As Integer = xClose(toks, iOpen)
                toks.InsertRange(iClose + 1, xTokens(" IS NULL)", eStandInEngine.Sqlite))
                toks.RemoveRange(i, iOpen - i)
                toks.Insert(i, New SqlTok(eTok.Open, "("))
            ElseIf t.IsWord("left", "right") Then
                toks(i) = New SqlTok(eTok.Word, "sql_" & t.Text.ToLower())
            ElseIf t.IsWord("format", "str") AndAlso vEngine = eStandInEngine.Jet Then
                toks(i) = New SqlTok(eTok.Word, "jet_" & t.Text.ToLower())
            End If
        Next
    End Sub

    ''' <summary>FoxPro 的表名即文件名, 可以数字开头: FROM/JOIN 后的数字紧接一个词 (2020aakm) 为一个名称。</summary>
    Private Sub xDigitTables(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 3 To 0 Step -1
            Dim a As Integer = xPrev(toks, i)
            If toks(i).Kind = eTok.Num AndAlso toks(i + 1).Kind = eTok.Space AndAlso toks(i + 2).Kind = eTok.Word AndAlso a >= 0 AndAlso toks(a).IsWord("from", "join") Then
                toks(i) = New SqlTok(eTok.Name, "[" & toks(i).Text & toks(i + 2).Text & "]")
                toks.RemoveRange(i + 1, 2)
            End If
        Next
    End Sub

    ''' <summary>FoxPro 的表名即文件名, 可以含连字符: FROM/JOIN 后紧连的 词-词 (mx-km) 为一个名称。</summary>
    Private Sub xHyphenTables(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 3 To 0 Step -1
            Dim a As Integer = xPrev(toks, i)
            If toks(i).Kind = eTok.Word AndAlso toks(i + 1).Text = "-" AndAlso toks(i + 2).Kind = eTok.Word AndAlso a >= 0 AndAlso toks(a).IsWord("from", "join") Then
                toks(i) = New SqlTok(eTok.Name, "[" & toks(i).Text & "-" & toks(i + 2).Text & "]")
                toks.RemoveRange(i + 1, 2)
            End If
        Next
    End Sub

    ''' <summary>函数或括号的结果 BETWEEN 数字 AND ...: 按数字比较, 同 xNumericCompare。</summary>
    Private Sub xNumericBetween(ByVal toks As List(Of SqlTok))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("between") Then Continue For
            Dim a As Integer = xPrev(toks, i), b As Integer = xNext(toks, i)
            If a >= 0 AndAlso b < toks.Count AndAlso toks(a).Kind = eTok.Close AndAlso toks(b).Kind = eTok.Num Then toks.Insert(a + 1, New SqlTok(eTok.Word, " + 0"))
        Next
    End Sub
End Module
