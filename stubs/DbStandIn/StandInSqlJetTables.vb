' Stand-in for the tables of Jet's file sources that can't be had here (the Jet text driver, the
' Jet Excel driver and Jet's IN clause), part of the reading of Jet's SQL (StandInSql.xRead's Jet
' branch):
'  - a text folder (Extended Properties 'text'): name#txt, [name#txt], name.txt and [name.txt]
'    (txt, csv, tab, asc) are the folder's text file name.txt, whatever the case of its name: a
'    temporary table of the connection filled from the file (StandInSource.xReadTextFile) when a
'    statement first names it, and again when the file has changed since;
'  - an Excel workbook (.xls, .xlsx) is a SQLite file; its sheet <sheet> is the table "<sheet>$"
'    whose columns A, B, C ... are the sheet's columns and whose rows are the sheet's rows in order
'    (rowid = row number; an empty row between others is a row of NULLs). [Sheet$] reads the sheet
'    from its first row and column A, [Sheet$A1:Q4] (also unbracketed) the range, [Sheet$A5:Z] from
'    A5 to the sheet's last row; with HDR=Yes
'    (Jet's default) the first row of either names the columns (F<n> where empty or repeated),
'    with HDR=No the columns are F1, F2 ... from the first column read;
'    a workbook that doesn't exist opens as an empty database (Jet opens it and writes the file
'    when a table is created; no table is written here);
'  - FROM t IN '<file>' ['<type>;...'] reads the FROM's tables from that file, attached to the
'    connection; HDR in the type string counts for its sheets.
' Also Jet's IsDate, which the Excel collectors call and SQLite lacks.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>Jet 的文件数据源中的表: 文本文件、Excel 工作表与区域、IN '文件' (见文件头)。</summary>
Friend Module StandInSqlJetTables

    Private ReadOnly setTextExt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"txt", "csv", "tab", "asc"}

    ''' <summary>把 Jet 的文本表、工作表与 IN 子句读成 SQLite 的表 (vConn 的临时表、附加的库)。</summary>
    Friend Sub xJetTables(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection)
        ' IN 子句所在的 FROM 中的表 -> (库, 该文件的 Extended Properties)
        Dim dictSource As New Dictionary(Of SqlTok, Tuple(Of String, String))
        xInClauses(toks, vConn, dictSource)
        Dim bText As Boolean = StandInSource.xTextFolder(vConn.ConnectionString) <> ""
        Dim sProps As String = xExtendedProperties(vConn.ConnectionString)
        For i As Integer = toks.Count - 1 To 0 Step -1
            Dim t As SqlTok = toks(i)
            If (t.Kind <> eTok.Word AndAlso Not (t.Kind = eTok.Name AndAlso t.Text.StartsWith("["))) OrElse (i > 0 AndAlso toks(i - 1).Kind = eTok.Dot) Then Continue For
            Dim src As Tuple(Of String, String) = If(dictSource.ContainsKey(t), dictSource(t), Tuple.Create("main", sProps))
            Dim sName As String = t.Bare, iLast As Integer = i
            ' 未加括号的区域 Sheet$A1:Q4 为三个记号
            If t.Kind = eTok.Word AndAlso i + 2 < toks.Count AndAlso toks(i + 1).IsOp(":") AndAlso toks(i + 2).Kind = eTok.Word Then
                sName &= ":" & toks(i + 2).Text : iLast = i + 2
            End If
            Dim sNew As String = Nothing
            Dim m As Match = Regex.Match(sName, "^(.+)\$([A-Za-z]+\d+(:[A-Za-z]+\d*)?)?$")
            If m.Success Then
                sNew = vConn.xSheetQuery(src.Item1, m.Groups(1).Value, m.Groups(2).Value, Not Regex.IsMatch(src.Item2, "HDR\s*=\s*No", RegexOptions.IgnoreCase))
            ElseIf bText Then
                ' name#txt / [name.txt] 或 name . txt
                Dim mText As Match = Regex.Match(sName, "^(.+)[#.]([A-Za-z]+)$")
                If mText.Success AndAlso setTextExt.Contains(mText.Groups(2).Value) Then
                    sNew = vConn.xTextTable(mText.Groups(1).Value & "." & mText.Groups(2).Value)
                ElseIf i + 2 < toks.Count AndAlso toks(i + 1).Kind = eTok.Dot AndAlso toks(i + 2).Kind = eTok.Word AndAlso setTextExt.Contains(toks(i + 2).Text) AndAlso
                        (i + 3 >= toks.Count OrElse toks(i + 3).Kind <> eTok.Dot) Then
                    sNew = vConn.xTextTable(sName & "." & toks(i + 2).Text)
                    If sNew <> "" Then iLast = i + 2
                End If
            End If
            If Not String.IsNullOrEmpty(sNew) Then
                toks.RemoveRange(i, iLast - i + 1)
                toks.InsertRange(i, xTokens(sNew, eStandInEngine.Sqlite))
            ElseIf src.Item1 <> "main" Then
                ' IN 所指文件中的其他表
                toks.InsertRange(i, {New SqlTok(eTok.Name, src.Item1), New SqlTok(eTok.Dot, ".")})
            End If
        Next
    End Sub

    ''' <summary>
    ''' FROM ... IN '文件' ['类型;...']: 文件附加到连接, 该 FROM 中的表 (FROM、JOIN 或同层逗号之后的名称)
    ''' 记入 dictSource; IN 子句本身去掉。IN 之后不是字符串时为 x IN (...) 的 IN, 不动。
    ''' </summary>
    Private Sub xInClauses(ByVal toks As List(Of SqlTok), ByVal vConn As StandInConnection, ByVal dictSource As Dictionary(Of SqlTok, Tuple(Of String, String)))
        For i As Integer = toks.Count - 1 To 0 Step -1
            If Not toks(i).IsWord("in") Then Continue For
            Dim iFile As Integer = xNext(toks, i)
            If iFile >= toks.Count OrElse toks(iFile).Kind <> eTok.Str Then Continue For
            Dim iEnd As Integer = iFile, sType As String = ""
            Dim iType As Integer = xNext(toks, iFile)
            If iType < toks.Count AndAlso toks(iType).Kind = eTok.Str Then iEnd = iType : sType = xStrValue(toks(iType))
            ' 同层的 FROM
            Dim iDepth As Integer = 0, iFrom As Integer = -1
            For j As Integer = i - 1 To 0 Step -1
                If toks(j).Kind = eTok.Close Then iDepth += 1
                If toks(j).Kind = eTok.Open Then iDepth -= 1
                If iDepth < 0 Then Exit For
                If iDepth = 0 AndAlso toks(j).IsWord("from") Then iFrom = j : Exit For
            Next
            If iFrom < 0 Then Continue For
            Dim src As Tuple(Of String, String) = Tuple.Create(vConn.xAttachFile(xStrValue(toks(iFile))), sType)
            iDepth = 0
            Dim bTable As Boolean = True
            For j As Integer = iFrom + 1 To i - 1
                Dim t As SqlTok = toks(j)
                If t.Kind = eTok.Open Then iDepth += 1
                If t.Kind = eTok.Close Then iDepth -= 1
                If t.Kind = eTok.Space OrElse t.Kind = eTok.Open Then Continue For
                If bTable AndAlso (t.Kind = eTok.Word OrElse t.Kind = eTok.Name) AndAlso Not xIsKeyword(t) Then dictSource(t) = src
                bTable = t.IsWord("join") OrElse (iDepth = 0 AndAlso t.Kind = eTok.Comma)
            Next
            toks.RemoveRange(i, iEnd - i + 1)
        Next
    End Sub

    Private Function xStrValue(ByVal t As SqlTok) As String
        Return t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'")
    End Function

    Friend Function xExtendedProperties(ByVal sConn As String) As String
        Dim b As New Data.Common.DbConnectionStringBuilder()
        b.ConnectionString = sConn
        Return If(b.ContainsKey("Extended Properties"), CStr(b("Extended Properties")), "")
    End Function
End Module

Partial Public Class StandInConnection
    ' 已读入的文本表: 表名 -> 文件的修改时间与长度
    Private mTextStamp As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Function xQuoteName(ByVal s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' 文本文件夹中的文件 sFileName (不分大小写) 的临时表 temp."文件名"; 第一次用到或文件改变后由文件读入。
    ''' 文件不存在时为空。
    ''' </summary>
    Friend Function xTextTable(ByVal sFileName As String) As String
        Dim sFolder As String = StandInSource.xTextFolder(mConnectionString)
        If sFolder = "" Then Return ""
        Dim sFile As String = IO.Directory.GetFiles(sFolder).FirstOrDefault(Function(s) String.Compare(IO.Path.GetFileName(s), sFileName, True) = 0)
        If sFile Is Nothing Then Return ""
        Dim fi As New IO.FileInfo(sFile)
        Dim sStamp As String = fi.LastWriteTimeUtc.Ticks & "/" & fi.Length
        Dim sName As String = "temp." & xQuoteName(fi.Name)
        Using cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM temp.sqlite_master WHERE name = @value"
            cmd.Parameters.Add(New SqliteParameter("@value", fi.Name))
            If CLng(cmd.ExecuteScalar()) > 0 AndAlso mTextStamp.ContainsKey(fi.Name) AndAlso mTextStamp(fi.Name) = sStamp Then Return sName
        End Using
        ' 列与行见 StandInSource.xReadTextFile; 空文件为一列 F1 的空表
        Dim lstRows As List(Of Object()) = StandInSource.xReadTextFile(mConnectionString, sFile)
        If lstRows(0).Length = 0 Then lstRows(0) = New Object() {"F1"}
        xExec("DROP TABLE IF EXISTS " & sName, "")
        xExec("CREATE TEMP TABLE " & xQuoteName(fi.Name) & "(" & String.Join(",", lstRows(0).Select(Function(x) xQuoteName(CStr(x)))) & ")", "")
        Using tr As SqliteTransaction = mSqlite.BeginTransaction(), cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = "INSERT INTO " & sName & " VALUES(" & String.Join(",", Enumerable.Range(0, lstRows(0).Length).Select(Function(i) "@p" & i)) & ")"
            For i As Integer = 1 To lstRows.Count - 1
                cmd.Parameters.Clear()
                For j As Integer = 0 To lstRows(0).Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@p" & j, If(j < lstRows(i).Length, lstRows(i)(j), Nothing)))
                Next
                cmd.ExecuteNonQuery()
            Next
            tr.Commit()
        End Using
        mTextStamp(fi.Name) = sStamp
        Return sName
    End Function

    ''' <summary>
    ''' Excel 连接 (Extended Properties 'Excel ...') 所指的工作簿不存在: Jet 照样打开连接 (建表时才写出文件),
    ''' 此处打开为空的内存库。
    ''' </summary>
    Friend Function xIsNewWorkbook() As Boolean
        Return Engine = eStandInEngine.Jet AndAlso Not IO.File.Exists(mFile) AndAlso
            xExtendedProperties(mConnectionString).TrimStart().StartsWith("Excel", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' IN '文件' 所指的库: 连接本身的文件为 main, 否则该文件附加到连接 (已附加的沿用), 返回其库名。
    ''' </summary>
    Friend Function xAttachFile(ByVal sPath As String) As String
        Dim fnFull = Function(s As String) IO.Path.GetFullPath(If(IO.Path.DirectorySeparatorChar = "/"c, s.Replace("\"c, "/"c), s))
        sPath = fnFull(sPath)
        If mFile <> "" AndAlso mFile <> ":memory:" AndAlso fnFull(mFile) = sPath Then Return "main"
        Dim iCount As Integer = 0
        Using cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = "SELECT name, file FROM pragma_database_list"
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    iCount += 1
                    If r(1).ToString() = sPath Then Return xQuoteName(r.GetString(0))
                End While
            End Using
        End Using
        If Not IO.File.Exists(sPath) Then Throw New IO.FileNotFoundException("数据库文件不存在: " & sPath, sPath)
        Dim sName As String = xQuoteName("in" & iCount)
        xExec("ATTACH DATABASE @value AS " & sName, sPath)
        Return sName
    End Function

    ''' <summary>
    ''' 工作表 sSheet (库 sSchema 的表 "sSheet$", 列 A、B ...) 的区域 sRange (空为整张表) 作为子查询;
    ''' bHeader 时首行为列名。没有该表时为 Nothing。
    ''' </summary>
    Friend Function xSheetQuery(ByVal sSchema As String, ByVal sSheet As String, ByVal sRange As String, ByVal bHeader As Boolean) As String
        Dim sTable As String = sSchema & "." & xQuoteName(sSheet & "$")
        ' 表的列: 列号 (A = 1) -> 列名
        Dim dictCol As New Dictionary(Of Integer, String)
        Using cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = "PRAGMA " & sSchema & ".table_info(" & xQuoteName(sSheet & "$") & ")"
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim sCol As String = r("name").ToString()
                    If Regex.IsMatch(sCol, "^[A-Za-z]{1,3}$") Then dictCol(xColumnNumber(sCol)) = sCol
                End While
            End Using
        End Using
        If dictCol.Count = 0 Then Return Nothing
        Dim iC1, iC2 As Integer, iR1, iR2 As Long
        Dim m As Match = Regex.Match(sRange, "^([A-Za-z]+)(\d+)(?::([A-Za-z]+)(\d*))?$")
        If m.Success Then
            iC1 = xColumnNumber(m.Groups(1).Value) : iR1 = CLng(m.Groups(2).Value)
            iC2 = If(m.Groups(3).Success, xColumnNumber(m.Groups(3).Value), iC1) : iR2 = If(m.Groups(4).Value <> "", CLng(m.Groups(4).Value), If(m.Groups(3).Success, CLng(xScalar("SELECT ifnull(max(rowid), 0) FROM " & sTable)), iR1))
        Else
            iC1 = 1 : iC2 = dictCol.Keys.Max()
            Dim o As Object = xScalar("SELECT min(rowid) FROM " & sTable)
            iR1 = If(IsDBNull(o), 1, CLng(o))
            o = xScalar("SELECT max(rowid) FROM " & sTable)
            iR2 = If(IsDBNull(o), 0, CLng(o))
        End If
        Dim arrSource As List(Of String) = Enumerable.Range(iC1, iC2 - iC1 + 1).Select(Function(c) If(dictCol.ContainsKey(c), xQuoteName(dictCol(c)), "NULL")).ToList()
        ' 列名: 首行的值 (HDR=Yes), 空的或重复的为 Fn
        Dim arrHead(arrSource.Count - 1) As Object
        If bHeader Then
            Using cmd As SqliteCommand = mSqlite.CreateCommand()
                cmd.CommandText = "SELECT " & String.Join(",", arrSource) & " FROM " & sTable & " WHERE rowid = " & iR1
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    If r.Read() Then r.GetValues(arrHead)
                End Using
            End Using
            iR1 += 1
        End If
        Dim lstName As New List(Of String)
        For k As Integer = 0 To arrSource.Count - 1
            Dim sName As String = If(arrHead(k) Is Nothing OrElse IsDBNull(arrHead(k)), "", Trim(CStr(arrHead(k))))
            If sName = "" OrElse lstName.Contains(sName, StringComparer.OrdinalIgnoreCase) Then sName = "F" & (k + 1)
            lstName.Add(sName)
        Next
        Return "(SELECT " & String.Join(", ", Enumerable.Range(0, arrSource.Count).Select(Function(k) arrSource(k) & " AS " & xQuoteName(lstName(k)))) &
            " FROM " & sTable & " WHERE rowid BETWEEN " & iR1 & " AND " & iR2 & " ORDER BY rowid)"
    End Function

    ' 列字母 -> 列号: A = 1, Z = 26, AA = 27
    Private Shared Function xColumnNumber(ByVal s As String) As Integer
        Dim n As Integer = 0
        For Each c As Char In s.ToUpper()
            n = n * 26 + (AscW(c) - AscW("A"c) + 1)
        Next
        Return n
    End Function
End Class

' isdate(x) (Jet IsDate): 日期或可读作日期的文本为 True (-1), 其他 (数字、NULL) 为 False (0)
<SqliteFunction(Name:="isdate", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class fnJetIsDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return If((TypeOf args(0) Is String OrElse TypeOf args(0) Is DateTime) AndAlso xDate(args(0)) IsNot Nothing, -1, 0)
    End Function
End Class
