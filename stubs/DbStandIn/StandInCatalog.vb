' Stand-in for the system tables of the SQL Server and Sybase ASE servers that can't be had here,
' as the collectors and the ASE data enumerator (SybaseVSIntegrationASE) read them: sysdatabases (the database files
' of the server's folder; one that is not an SQLite file is offline, status 512), and per database sysobjects, syscolumns, sysusers, systypes, sysxtypes,
' syscomments and sysprocedures, taken from that database's SQLite file. Each is a temporary table
' of the connection, made when a statement first names it (StandInSql, StandInConnection.xCatalog).
' sysaltfiles (p8Tool's frmBackup): each database's data and log file (StandInServerCommands).
Imports System.IO
Imports Mono.Data.Sqlite

Friend Module StandInCatalog

    ' 类型: 名称, 类型号 (xtype, 也作 usertype), 长度
    Private ReadOnly arrType(,) As Object = {
        {"image", 34, 16}, {"text", 35, 16}, {"tinyint", 48, 1}, {"smallint", 52, 2}, {"int", 56, 4},
        {"smalldatetime", 58, 4}, {"real", 59, 4}, {"money", 60, 8}, {"datetime", 61, 8}, {"float", 62, 8},
        {"ntext", 99, 16}, {"bit", 104, 1}, {"decimal", 106, 17}, {"numeric", 108, 17}, {"bigint", 127, 8},
        {"varbinary", 165, 255}, {"varchar", 167, 255}, {"binary", 173, 255}, {"char", 175, 255},
        {"nvarchar", 231, 510}, {"nchar", 239, 510}}

    ''' <summary>在 con 中建立临时表 sName (库.表), 内容为系统表 sTable; sFile 为该库的 SQLite 文件。</summary>
    Public Sub xBuild(ByVal con As SqliteConnection, ByVal sName As String, ByVal sTable As String, ByVal sFile As String)
        Dim sTemp As String = "temp.""" & sName.Replace("""", """""") & """"
        Select Case sTable
            Case "sysdatabases"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(name TEXT, dbid INTEGER, sid BLOB, mode INTEGER, status INTEGER, status2 INTEGER, crdate TEXT, category INTEGER, cmptlevel INTEGER, filename TEXT)")
                Dim iId As Integer = 0
                Dim arrFile() As String = If(Directory.Exists(Path.GetDirectoryName(sFile)), Directory.GetFiles(Path.GetDirectoryName(sFile), "*.db"), New String() {})
                Array.Sort(arrFile, StringComparer.OrdinalIgnoreCase)
                For Each s As String In arrFile
                    iId += 1
                    ' status 512 (offline): a file that is not empty and not an SQLite database can't be opened
                    Dim bHead(15) As Byte
                    Using fs As New FileStream(s, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        fs.Read(bHead, 0, 16)
                    End Using
                    Dim iStatus As Integer = If(New FileInfo(s).Length > 0 AndAlso Text.Encoding.ASCII.GetString(bHead) <> "SQLite format 3" & vbNullChar, 512, 0)
                    xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, @p1, NULL, 0, @p4, 0, @p2, 0, 80, @p3)",
                          Path.GetFileNameWithoutExtension(s), iId, File.GetCreationTime(s).ToString("yyyy-MM-dd HH:mm:ss"), s, iStatus)
                Next
            Case "sysaltfiles"
                ' 每个库的数据文件 (groupid 1) 与日志文件 (groupid 0), 库号同 sysdatabases; 文件为链接所指的 (StandInServerCommands)
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(dbid INTEGER, fileid INTEGER, groupid INTEGER, size INTEGER, maxsize INTEGER, growth INTEGER, status INTEGER, name TEXT, filename TEXT)")
                Dim iId As Integer = 0
                Dim sServer As String = Path.GetDirectoryName(sFile)
                Dim arrFile() As String = If(Directory.Exists(sServer), Directory.GetFiles(sServer, "*.db"), New String() {})
                Array.Sort(arrFile, StringComparer.OrdinalIgnoreCase)
                For Each s As String In arrFile
                    iId += 1
                    Dim sDb As String = Path.GetFileNameWithoutExtension(s)
                    If Not File.Exists(s) Then Continue For
                    Dim sData As String = StandInServerCommands.xPhysical(s), sLog As String = StandInServerCommands.xLogFile(sServer, sDb)
                    xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, 1, 1, @p1, -1, 10, 2, @p2, @p3)", iId, (New FileInfo(sData).Length + 8191) \ 8192, sDb, sData)
                    xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, 2, 0, @p1, -1, 10, 66, @p2, @p3)", iId, (New FileInfo(sLog).Length + 8191) \ 8192, sDb & "_log", sLog)
                Next
            Case "sysobjects"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(id INTEGER, name TEXT, uid INTEGER, type TEXT, xtype TEXT, crdate TEXT, sysstat2 INTEGER, userstat INTEGER, status INTEGER, parent_obj INTEGER, deltrig INTEGER, category INTEGER)")
                For Each r As Object() In xMaster(sFile)
                    Dim sType As String = If(CStr(r(2)) = "view", "V", "U")
                    xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, @p1, 1, @p2, @p2, @p3, 0, 0, 0, 0, 0, 0)", r(0), r(1), sType, File.GetCreationTime(sFile).ToString("yyyy-MM-dd HH:mm:ss"))
                Next
            Case "syscolumns"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(id INTEGER, name TEXT, colid INTEGER, xtype INTEGER, type INTEGER, usertype INTEGER, length INTEGER, prec INTEGER, scale INTEGER, status INTEGER, cdefault INTEGER, xdbid INTEGER, isnullable INTEGER)")
                If File.Exists(sFile) Then
                    Using src As New SqliteConnection("Data Source=" & sFile & ";Version=3;FailIfMissing=True;Read Only=True")
                        src.Open()
                        For Each r As Object() In xMaster(sFile)
                            Using cmd As SqliteCommand = src.CreateCommand()
                                cmd.CommandText = "SELECT cid, name, type, ""notnull"" FROM pragma_table_info(@p0)"
                                cmd.Parameters.Add(New SqliteParameter("@p0", r(1)))
                                Using rd As SqliteDataReader = cmd.ExecuteReader()
                                    Do While rd.Read()
                                        Dim iType As Integer = xTypeIndex(rd.GetString(2))
                                        Dim iLen As Integer = CInt(arrType(iType, 2))
                                        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(rd.GetString(2), "\(\s*(\d+)\s*(,\s*(\d+)\s*)?\)")
                                        If m.Success AndAlso CInt(arrType(iType, 1)) >= 165 Then iLen = CInt(m.Groups(1).Value)
                                        xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, @p1, @p2, @p3, @p3, @p3, @p4, @p5, @p6, @p7, 0, NULL, @p8)",
                                              r(0), rd.GetString(1), rd.GetInt32(0) + 1, arrType(iType, 1), iLen,
                                              If(m.Success, CObj(CInt(m.Groups(1).Value)), DBNull.Value), If(m.Groups(3).Success, CObj(CInt(m.Groups(3).Value)), DBNull.Value),
                                              If(rd.GetInt32(3) = 0, 8, 0), If(rd.GetInt32(3) = 0, 1, 0))
                                    Loop
                                End Using
                            End Using
                        Next
                    End Using
                End If
            Case "sysusers"
                xExec(con, "CREATE TEMP TABLE " & sTemp & " AS SELECT 1 AS uid, 0 AS gid, 'dbo' AS name")
            Case "systypes"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(name TEXT, usertype INTEGER, type INTEGER, xtype INTEGER, length INTEGER)")
                For i As Integer = 0 To arrType.GetUpperBound(0)
                    xExec(con, "INSERT INTO " & sTemp & " VALUES(@p0, @p1, @p1, @p1, @p2)", arrType(i, 0), arrType(i, 1), arrType(i, 2))
                Next
            Case "sysxtypes"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(xtid INTEGER, xtname TEXT)")
            Case "syscomments"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(id INTEGER, colid INTEGER, text TEXT)")
            Case "sysprocedures"
                xExec(con, "CREATE TEMP TABLE " & sTemp & "(id INTEGER, sequence INTEGER, type INTEGER)")
        End Select
    End Sub

    ' 库文件中的表与视图: (rowid, 名称, 类型)
    Private Function xMaster(ByVal sFile As String) As List(Of Object())
        Dim lst As New List(Of Object())
        If Not File.Exists(sFile) Then Return lst
        Using src As New SqliteConnection("Data Source=" & sFile & ";Version=3;FailIfMissing=True;Read Only=True")
            src.Open()
            Using cmd As SqliteCommand = src.CreateCommand()
                cmd.CommandText = "SELECT rowid, name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\' ORDER BY rowid"
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do While rd.Read()
                        lst.Add(New Object() {rd.GetInt64(0), rd.GetString(1), rd.GetString(2)})
                    Loop
                End Using
            End Using
        End Using
        Return lst
    End Function

    ' 声明的类型 (如 varchar(20)、INTEGER、TEXT) 在 arrType 中的位置
    Private Function xTypeIndex(ByVal sDecl As String) As Integer
        Dim s As String = Text.RegularExpressions.Regex.Replace(sDecl.ToLower(), "\(.*$", "").Trim()
        For i As Integer = 0 To arrType.GetUpperBound(0)
            If CStr(arrType(i, 0)) = s Then Return i
        Next
        ' SQLite 的类型亲和性: INT 整数, CHAR/CLOB/TEXT 文本, REAL/FLOA/DOUB 浮点, 其他为数值
        If s.Contains("int") Then Return 4
        If s.Contains("char") OrElse s.Contains("clob") OrElse s.Contains("text") OrElse s = "" Then Return 16
        If s.Contains("real") OrElse s.Contains("floa") OrElse s.Contains("doub") Then Return 9
        If s.Contains("date") OrElse s.Contains("time") Then Return 8
        Return 13
    End Function

    Private Sub xExec(ByVal con As SqliteConnection, ByVal sSql As String, ByVal ParamArray arrValue() As Object)
        Using cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = sSql
            For i As Integer = 0 To arrValue.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, arrValue(i)))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
