' Stand-in for Oracle's export and import programs (exp.exe, imp.exe), which can't be had here; one
' program that acts by the name it is started under. Both take Oracle's command line (the userid
' user/password@tns first or as userid=, then keyword=value: file, full, owner for exp; file,
' fromuser, touser, ignore for imp) and work on the stand-in database file of the login's schema on
' that server (StandInSource: a TNS name alone is <StandInDataFolder>/<tns>.db). exp writes the
' schema's tables (their CREATE statements and rows) into the dump file, a SQLite file, naming the
' exported users in its table EXP$USER; imp takes the tables of the dump's users named by fromuser
' into touser's schema (an existing table only with ignore=y: its rows are added). Messages go to
' standard error as Oracle's do; the exit code is 0, 1 when it failed, 3 when it ended with warnings.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Module ExpImpMain
    Private Const sUsers As String = "EXP$USER"

    Function Main(ByVal args() As String) As Integer
        Dim sProg As String = Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location).ToLower()
        Dim dictArg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            Dim iEq As Integer = args(i).IndexOf("="c)
            If iEq < 0 AndAlso i = 0 Then
                dictArg("userid") = args(i)
            ElseIf iEq < 0 Then
                Console.Error.WriteLine("LRM-00108: invalid positional parameter value '" & args(i) & "'")
                Return 1
            Else
                dictArg(args(i).Substring(0, iEq).Trim()) = args(i).Substring(iEq + 1).Trim().Trim(""""c, "'"c)
            End If
        Next
        Try
            If sProg = "imp" Then Return xImport(dictArg)
            Return xExport(dictArg)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine(If(sProg = "imp", "IMP-00000: Import terminated unsuccessfully", "EXP-00000: Export terminated unsuccessfully"))
            Return 1
        End Try
    End Function

    Private Function xArg(ByVal dictArg As Dictionary(Of String, String), ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        Return If(dictArg.ContainsKey(sKey), dictArg(sKey), sDefault)
    End Function

    ' 用户名列表: (A,B) 或 A
    Private Function xList(ByVal s As String) As List(Of String)
        Return s.Trim("("c, ")"c).Split(","c).Select(Function(x) x.Trim().ToUpper()).Where(Function(x) x <> "").ToList()
    End Function

    ' 文件名: \ 为文件夹分隔 (调用方的 Windows 写法)
    Private Function xPath(ByVal s As String) As String
        If Path.DirectorySeparatorChar = "/"c Then s = s.Replace("\"c, "/"c)
        Return Path.GetFullPath(s)
    End Function

    ''' <summary>userid 所登录的用户与其方案 (服务器上的库文件)。</summary>
    Private Function xSchemaFile(ByVal sUserId As String, ByVal sTool As String, ByRef sUser As String) As String
        Dim iAt As Integer = sUserId.LastIndexOf("@"c)
        If sUserId = "" OrElse iAt < 0 Then Throw New Exception(sTool & "-00056: ORACLE error 12560 encountered" & vbLf & "ORA-12560: TNS:protocol adapter error")
        Dim b As New DbConnectionStringBuilder()
        b("Data Source") = sUserId.Substring(iAt + 1)
        b("User Id") = sUserId.Substring(0, iAt).Split("/"c)(0)
        b("Password") = If(sUserId.Substring(0, iAt).Contains("/"), sUserId.Substring(0, iAt).Split("/"c)(1), "")
        Dim sFile As String = DbStandIn.StandInSource.xGetSqliteFile(b.ConnectionString, sUser)
        If Not File.Exists(sFile) Then Throw New Exception(sTool & "-00056: ORACLE error 12154 encountered" & vbLf & "ORA-12154: TNS:could not resolve the connect identifier specified")
        sUser = sUser.ToUpper()
        Return sFile
    End Function

    Private Function xOpen(ByVal sFile As String) As SqliteConnection
        Dim con As New SqliteConnection("Data Source=" & sFile & ";Version=3")
        con.Open()
        Return con
    End Function

    Private Function xExec(ByVal con As SqliteConnection, ByVal sSql As String, ByVal ParamArray arrValue() As Object) As Integer
        Using cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = sSql
            For i As Integer = 0 To arrValue.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, arrValue(i)))
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ' 库 sSchema 中的表: (名称, CREATE 语句)
    Private Function xTables(ByVal con As SqliteConnection, ByVal sSchema As String) As List(Of String())
        Dim lst As New List(Of String())
        Using cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = "SELECT name, sql FROM """ & sSchema & """.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name <> @p0 ORDER BY rowid"
            cmd.Parameters.Add(New SqliteParameter("@p0", sUsers))
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    lst.Add(New String() {rd.GetString(0), rd.GetString(1)})
                Loop
            End Using
        End Using
        Return lst
    End Function

    Private Function xQuote(ByVal s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ''' <summary>exp: 登录用户方案的表写入 file (full=y 为整个库, owner= 为所列用户的)。</summary>
    Private Function xExport(ByVal dictArg As Dictionary(Of String, String)) As Integer
        Dim sUser As String = ""
        Dim sSource As String = xSchemaFile(xArg(dictArg, "userid"), "EXP", sUser)
        Dim sDump As String = xPath(xArg(dictArg, "file", "expdat.dmp"))
        Dim bFull As Boolean = xArg(dictArg, "full", "n").ToLower().StartsWith("y")
        Dim lstOwner As List(Of String) = If(bFull OrElse xArg(dictArg, "owner") = "", New List(Of String) From {sUser}, xList(xArg(dictArg, "owner")))
        If File.Exists(sDump) Then File.Delete(sDump)
        Console.Error.WriteLine(If(bFull, "About to export the entire database ...", "About to export specified users ..."))
        Using con As SqliteConnection = xOpen(sDump)
            xExec(con, "ATTACH DATABASE @p0 AS src", sSource)
            xExec(con, "CREATE TABLE " & xQuote(sUsers) & "(name TEXT)")
            For Each sOwner As String In lstOwner
                xExec(con, "INSERT INTO " & xQuote(sUsers) & " VALUES(@p0)", sOwner)
                Console.Error.WriteLine(". about to export " & sOwner & "'s tables via Conventional Path ...")
            Next
            For Each t As String() In xTables(con, "src")
                xExec(con, t(1))
                Dim n As Integer = xExec(con, "INSERT INTO main." & xQuote(t(0)) & " SELECT * FROM src." & xQuote(t(0)))
                Console.Error.WriteLine(". . exporting table " & t(0).ToUpper().PadLeft(30) & n.ToString().PadLeft(10) & " rows exported")
            Next
            xExec(con, "DETACH DATABASE src")
        End Using
        Console.Error.WriteLine("Export terminated successfully without warnings.")
        Return 0
    End Function

    ''' <summary>imp: dump 中 fromuser 的表导入 touser 的方案 (ignore=y 时已有的表也导入其行)。</summary>
    Private Function xImport(ByVal dictArg As Dictionary(Of String, String)) As Integer
        Dim sUser As String = ""
        Dim sTarget As String = xSchemaFile(xArg(dictArg, "userid"), "IMP", sUser)
        Dim sDump As String = xPath(xArg(dictArg, "file", "expdat.dmp"))
        If Not File.Exists(sDump) Then Throw New Exception("IMP-00002: failed to open " & xArg(dictArg, "file", "expdat.dmp") & " for read")
        Dim bIgnore As Boolean = xArg(dictArg, "ignore", "n").ToLower().StartsWith("y")
        Dim iWarn As Integer = 0
        Using con As SqliteConnection = xOpen(sTarget)
            xExec(con, "ATTACH DATABASE @p0 AS dmp", sDump)
            Dim lstIn As New List(Of String)
            Try
                Using cmd As SqliteCommand = con.CreateCommand()
                    cmd.CommandText = "SELECT name FROM dmp." & xQuote(sUsers)
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        Do While rd.Read()
                            lstIn.Add(rd.GetString(0).ToUpper())
                        Loop
                    End Using
                End Using
            Catch ex As SqliteException
                Throw New Exception("IMP-00010: not a valid export file, header failed verification")
            End Try
            Dim lstFrom As List(Of String) = If(xArg(dictArg, "fromuser") = "", lstIn, xList(xArg(dictArg, "fromuser")))
            Dim lstTo As List(Of String) = If(xArg(dictArg, "touser") = "", lstFrom, xList(xArg(dictArg, "touser")))
            For i As Integer = 0 To lstFrom.Count - 1
                If Not lstIn.Contains(lstFrom(i)) Then
                    Console.Error.WriteLine("IMP-00034: Warning: FromUser """ & lstFrom(i) & """ not found in export file")
                    iWarn += 1
                    Continue For
                End If
                Console.Error.WriteLine(". importing " & lstFrom(i) & "'s objects into " & If(i < lstTo.Count, lstTo(i), lstFrom(i)))
                Dim setHave As New HashSet(Of String)(xTables(con, "main").Select(Function(t) t(0)), StringComparer.OrdinalIgnoreCase)
                For Each t As String() In xTables(con, "dmp")
                    If setHave.Contains(t(0)) AndAlso Not bIgnore Then
                        Console.Error.WriteLine("IMP-00015: following statement failed because the object already exists:" & vbLf & " """ & t(1) & """")
                        iWarn += 1
                        Continue For
                    End If
                    If Not setHave.Contains(t(0)) Then xExec(con, t(1))
                    ' 逐行插入: 违反约束的行被拒, 其余照样导入
                    Dim lstRow As New List(Of Long), n As Integer = 0
                    Using cmd As SqliteCommand = con.CreateCommand()
                        cmd.CommandText = "SELECT rowid FROM dmp." & xQuote(t(0)) & " ORDER BY rowid"
                        Using rd As SqliteDataReader = cmd.ExecuteReader()
                            Do While rd.Read()
                                lstRow.Add(rd.GetInt64(0))
                            Loop
                        End Using
                    End Using
                    For Each iRow As Long In lstRow
                        Try
                            n += xExec(con, "INSERT INTO main." & xQuote(t(0)) & " SELECT * FROM dmp." & xQuote(t(0)) & " WHERE rowid = @p0", iRow)
                        Catch ex As SqliteException
                            Console.Error.WriteLine("IMP-00019: row rejected due to ORACLE error" & vbLf & ex.Message)
                            iWarn += 1
                        End Try
                    Next
                    Console.Error.WriteLine(". . importing table " & ("""" & t(0).ToUpper() & """").PadLeft(30) & n.ToString().PadLeft(10) & " rows imported")
                Next
            Next
            xExec(con, "DETACH DATABASE dmp")
        End Using
        Console.Error.WriteLine(If(iWarn = 0, "Import terminated successfully without warnings.", "Import terminated successfully with warnings."))
        Return If(iWarn = 0, 0, 3)
    End Function
End Module
