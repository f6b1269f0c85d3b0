' Stand-in for the statements that the SQL Server and Sybase ASE servers run themselves on their
' database files (not SQL that SQLite could read), as p8Tool's frmBackup sends them:
'  - SQL Server: BACKUP DATABASE d TO DISK = 'f' [WITH INIT | NOINIT | NAME = .. | DESCRIPTION = ..];
'    RESTORE HEADERONLY / FILELISTONLY FROM DISK = 'f' [WITH FILE = n] (rows read from the backup
'    file); RESTORE DATABASE d FROM DISK = 'f' [WITH RECOVERY, REPLACE, FILE = n, MOVE 'l' TO 'p']
'    (the set's files written where MOVE says, else into the server folder); [EXEC] sp_attach_db
'    (the data file taken in where it lies); DROP DATABASE (its files deleted).
'  - Sybase ASE: DUMP DATABASE d TO 'f', LOAD DATABASE d FROM 'f' (into the existing database's
'    file), ONLINE DATABASE d, DROP DATABASE.
' A server is the folder <StandInDataFolder>/<server>; its database d is the data file d.db and the
' log file d.ldf there, or links there to the files where a restore (MOVE) or an attach put them.
' SQLite keeps no separate log: a log file is empty, made beside the data file when the server
' first lists the database's files (sysaltfiles) or takes the database in.
' A backup or dump file is a SQLite file of backup sets (table backupset: the database's name, its
' files' logical and physical names and their contents).
Imports System.Data.Common
Imports System.IO
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

''' <summary>服务器自己执行的语句出错 (消息同引擎的)。</summary>
Public Class StandInServerException
    Inherits DbException

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub
End Class

Friend Module StandInServerCommands

    <DllImport("libc", SetLastError:=True)>
    Private Function symlink(ByVal sTarget As String, ByVal sLink As String) As Integer
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Function readlink(ByVal sPath As String, ByVal buf() As Byte, ByVal iSize As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' sText 是服务器自己执行的语句时执行之, 返回结果 (没有行的语句为空表); 否则返回 Nothing (交给 SQLite)。
    ''' </summary>
    Public Function xRun(ByVal sText As String, ByVal con As StandInConnection) As DataTable
        Dim vEngine As eStandInEngine = con.Engine
        If vEngine <> eStandInEngine.SqlServer AndAlso vEngine <> eStandInEngine.Ase Then Return Nothing
        Dim p As New Parser(StandInSql.xTokens(If(sText, ""), vEngine))
        Dim sServer As String = Path.GetDirectoryName(con.DataSource)
        Dim bAse As Boolean = (vEngine = eStandInEngine.Ase)
        If p.Word("backup") AndAlso Not bAse Then
            p.Need("database") : Dim sDb As String = p.Name()
            p.Need("to") : p.Need("disk") : p.Need("=") : Dim sFile As String = p.Str()
            Dim bInit As Boolean = p.Options("init", "noinit", "name", "description").Any(Function(o) o(0) = "init")
            xBackup(sServer, sDb, sFile, bInit)
        ElseIf p.Word("dump") AndAlso bAse Then
            p.Need("database") : Dim sDb As String = p.Name()
            p.Need("to") : Dim sFile As String = p.Str()
            p.Options()
            xBackup(sServer, sDb, sFile, True)
        ElseIf p.Word("restore") AndAlso Not bAse Then
            Dim sWhat As String = p.Word()
            Dim sDb As String = If(sWhat = "database", p.Name(), "")
            p.Need("from") : p.Need("disk") : p.Need("=") : Dim sFile As String = p.Str()
            Dim iFile As Integer = 1, bReplace As Boolean = False
            Dim dictMove As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each o As String() In p.Options("file", "recovery", "replace", "move")
                If o(0) = "file" Then iFile = CInt(o(1))
                If o(0) = "replace" Then bReplace = True
                If o(0) = "move" Then dictMove(o(1)) = o(2)
            Next
            Select Case sWhat
                Case "headeronly" : Return xHeader(sFile)
                Case "filelistonly" : Return xFileList(sFile, iFile)
                Case "database" : xRestore(sServer, sDb, sFile, iFile, dictMove, bReplace)
                Case Else : Throw New StandInServerException("Incorrect syntax near '" & sWhat & "'.")
            End Select
        ElseIf p.Word("load") AndAlso bAse Then
            p.Need("database") : Dim sDb As String = p.Name()
            p.Need("from") : Dim sFile As String = p.Str()
            p.Options()
            xLoad(sServer, sDb, sFile)
        ElseIf p.Word("online") AndAlso bAse Then
            p.Need("database") : Dim sDb As String = p.Name()
            p.Options()
            If Not xExists(sServer, sDb) Then Throw New StandInServerException(xNoDb(sDb, True))
        ElseIf p.Words("drop", "database") Then
            Dim lst As New List(Of String) From {p.Name()}
            Do While p.Comma()
                lst.Add(p.Name())
            Loop
            p.Options()
            For Each sDb As String In lst
                xDrop(sServer, sDb, con.Database, bAse)
            Next
        ElseIf Not bAse AndAlso (p.Words("sp_attach_db") OrElse p.Words("exec", "sp_attach_db") OrElse p.Words("execute", "sp_attach_db")) Then
            Dim lstArg As New List(Of String)
            Do
                Dim sParam As String = p.Param()
                If sParam <> "" Then p.Need("=")
                lstArg.Add(p.Str())
            Loop While p.Comma()
            p.Options()
            xAttach(sServer, lstArg(0), lstArg.Skip(1).ToList())
        Else
            Return Nothing
        End If
        Return New DataTable()
    End Function

#Region "文件"
    ' 调用方的路径可能用 \ (MONO_IOMAP 下的 .NET 文件操作照样认得), SQLite 与符号链接用 /
    Private Function xNative(ByVal sPath As String) As String
        If Path.DirectorySeparatorChar = "/"c Then sPath = sPath.Replace("\"c, "/"c)
        Return Path.GetFullPath(sPath)
    End Function

    ''' <summary>服务器上库 sDb 的数据文件 (服务器文件夹中的 &lt;库&gt;.db, 或链接)。</summary>
    Public Function xDataLink(ByVal sServer As String, ByVal sDb As String) As String
        Return Path.Combine(sServer, sDb & ".db")
    End Function

    Private Function xLogLink(ByVal sServer As String, ByVal sDb As String) As String
        Return Path.Combine(sServer, sDb & ".ldf")
    End Function

    Private Function xIsLink(ByVal sPath As String) As Boolean
        Return readlink(sPath, New Byte(0) {}, New IntPtr(1)).ToInt64() >= 0
    End Function

    ''' <summary>文件本身所在 (链接所指的文件; 不是链接时即其本身)。</summary>
    Public Function xPhysical(ByVal sPath As String) As String
        For i As Integer = 1 To 8
            Dim buf(4095) As Byte
            Dim n As Long = readlink(sPath, buf, New IntPtr(buf.Length)).ToInt64()
            If n < 0 Then Exit For
            sPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(sPath), Text.Encoding.UTF8.GetString(buf, 0, CInt(n))))
        Next
        Return sPath
    End Function

    Private Function xExists(ByVal sServer As String, ByVal sDb As String) As Boolean
        Return File.Exists(xDataLink(sServer, sDb)) OrElse xIsLink(xDataLink(sServer, sDb))
    End Function

    ''' <summary>库 sDb 的日志文件; 没有时在数据文件旁建一个空的 (SQLite 不另记日志)。</summary>
    Public Function xLogFile(ByVal sServer As String, ByVal sDb As String) As String
        Dim sLink As String = xLogLink(sServer, sDb)
        If Not File.Exists(sLink) Then
            If xIsLink(sLink) Then File.Delete(sLink)
            Dim sData As String = xPhysical(xDataLink(sServer, sDb))
            ' 数据文件在服务器文件夹中时为 <库>.ldf, 在别处时为其旁的 <库>_log.ldf (同 SQL Server 附加时重建的日志)
            Dim sLog As String = If(sData = xNative(xDataLink(sServer, sDb)), sLink, Path.Combine(Path.GetDirectoryName(sData), sDb & "_log.ldf"))
            If Not File.Exists(sLog) Then File.WriteAllBytes(sLog, New Byte() {})
            xLink(sLog, sLink)
        End If
        Return xPhysical(sLink)
    End Function

    ' 库的文件放在 sLink 之外时, sLink 为指向它的链接
    Private Sub xLink(ByVal sTarget As String, ByVal sLink As String)
        If String.Compare(xNative(sTarget), xNative(sLink), False) = 0 Then Return
        If symlink(xNative(sTarget), sLink) <> 0 Then Throw New StandInServerException("Unable to open the physical file """ & sTarget & """. Operating system error " & Marshal.GetLastWin32Error() & ".")
    End Sub

    ' 删除库的文件与链接
    Private Sub xDelete(ByVal sLink As String)
        If Not File.Exists(sLink) AndAlso Not xIsLink(sLink) Then Return
        Dim sFile As String = xPhysical(sLink)
        If File.Exists(sFile) Then File.Delete(sFile)
        If xIsLink(sLink) Then File.Delete(sLink)
    End Sub

    ' 该文件正被服务器的别的库用着时, 那个库的名称
    Private Function xUsedBy(ByVal sServer As String, ByVal sFile As String, ByVal sExcept As String) As String
        If Not Directory.Exists(sServer) Then Return ""
        For Each s As String In Directory.GetFiles(sServer)
            Dim sExt As String = Path.GetExtension(s).ToLower()
            If (sExt = ".db" OrElse sExt = ".ldf") AndAlso String.Compare(Path.GetFileNameWithoutExtension(s), sExcept, True) <> 0 AndAlso
               xPhysical(s) = xNative(sFile) Then Return Path.GetFileNameWithoutExtension(s)
        Next
        Return ""
    End Function

    Private Function xNoDb(ByVal sDb As String, ByVal bAse As Boolean) As String
        If bAse Then Return "Attempt to locate entry in sysdatabases for database '" & sDb & "' by name failed - no entry found under that name. Make sure that name is entered properly."
        Return "Database '" & sDb & "' does not exist. Make sure that the name is entered correctly."
    End Function
#End Region

#Region "备份文件"
    Private Function xOpen(ByVal sFile As String, ByVal bNew As Boolean) As SqliteConnection
        Dim sPath As String = xNative(sFile)
        If Not bNew AndAlso Not File.Exists(sPath) Then Throw New StandInServerException("Cannot open backup device '" & sFile & "'. Operating system error 2(The system cannot find the file specified.).")
        If bNew AndAlso Not Directory.Exists(Path.GetDirectoryName(sPath)) Then Throw New StandInServerException("Cannot open backup device '" & sFile & "'. Operating system error 3(The system cannot find the path specified.).")
        Dim con As New SqliteConnection("Data Source=" & sPath & ";Version=3")
        con.Open()
        Try
            If bNew Then xExec(con, "CREATE TABLE IF NOT EXISTS backupset(position INTEGER PRIMARY KEY, database_name TEXT, server_name TEXT, backup_start TEXT, backup_finish TEXT, data_name TEXT, data_file TEXT, data BLOB, log_name TEXT, log_file TEXT, log BLOB)")
            xExec(con, "SELECT count(*) FROM backupset")
        Catch ex As SqliteException
            con.Dispose()
            Throw New StandInServerException("The media family on device '" & sFile & "' is incorrectly formed. SQL Server cannot process this media family.")
        End Try
        Return con
    End Function

    Private Function xExec(ByVal con As SqliteConnection, ByVal sSql As String, ByVal ParamArray arrValue() As Object) As DataTable
        Using cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = sSql
            For i As Integer = 0 To arrValue.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, arrValue(i)))
            Next
            Dim t As New DataTable()
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                t.Load(rd)
            End Using
            Return t
        End Using
    End Function

    ' 备份集 iFile 的一行
    Private Function xSet(ByVal con As SqliteConnection, ByVal sFile As String, ByVal iFile As Integer) As DataRow
        Dim t As DataTable = xExec(con, "SELECT * FROM backupset WHERE position = @p0", iFile)
        If t.Rows.Count = 0 Then Throw New StandInServerException("Cannot find file ID " & iFile & " on device '" & sFile & "'.")
        Return t.Rows(0)
    End Function

    ''' <summary>BACKUP DATABASE / DUMP DATABASE: 库的数据与日志写入备份文件 (bInit 时取代其中已有的备份集)。</summary>
    Private Sub xBackup(ByVal sServer As String, ByVal sDb As String, ByVal sFile As String, ByVal bInit As Boolean)
        If Not xExists(sServer, sDb) Then Throw New StandInServerException(xNoDb(sDb, False))
        Dim sData As String = xPhysical(xDataLink(sServer, sDb)), sLog As String = xLogFile(sServer, sDb)
        If bInit AndAlso File.Exists(xNative(sFile)) Then File.Delete(xNative(sFile))
        Dim sStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        Using con As SqliteConnection = xOpen(sFile, True)
            xExec(con, "INSERT INTO backupset(database_name, server_name, backup_start, backup_finish, data_name, data_file, data, log_name, log_file, log) VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                  sDb, Path.GetFileName(sServer), sStart, Now.ToString("yyyy-MM-dd HH:mm:ss"), sDb, sData, File.ReadAllBytes(sData), sDb & "_log", sLog, File.ReadAllBytes(sLog))
        End Using
    End Sub

    ''' <summary>RESTORE HEADERONLY: 备份文件中的每个备份集一行。</summary>
    Private Function xHeader(ByVal sFile As String) As DataTable
        Using con As SqliteConnection = xOpen(sFile, False)
            Return xExec(con, "SELECT data_name AS BackupName, NULL AS BackupDescription, 1 AS BackupType, position AS Position, 2 AS DeviceType, server_name AS ServerName, database_name AS DatabaseName, " &
                         "length(data) + length(log) AS BackupSize, backup_start AS BackupStartDate, backup_finish AS BackupFinishDate FROM backupset ORDER BY position")
        End Using
    End Function

    ''' <summary>RESTORE FILELISTONLY: 备份集 iFile 中的文件 (数据 D, 日志 L)。</summary>
    Private Function xFileList(ByVal sFile As String, ByVal iFile As Integer) As DataTable
        Using con As SqliteConnection = xOpen(sFile, False)
            xSet(con, sFile, iFile)
            Return xExec(con, "SELECT data_name AS LogicalName, data_file AS PhysicalName, 'D' AS Type, 'PRIMARY' AS FileGroupName, length(data) AS Size, 1 AS FileId FROM backupset WHERE position = @p0 " &
                         "UNION ALL SELECT log_name, log_file, 'L', NULL, length(log), 2 FROM backupset WHERE position = @p0", iFile)
        End Using
    End Function

    ''' <summary>
    ''' RESTORE DATABASE: 备份集 iFile 成为库 sDb; 数据与日志写到 MOVE 所给的文件 (没有 MOVE 时为服务器文件夹中的
    ''' sDb.db、sDb.ldf); 已有的库 sDb 被取代 (其文件删除), 备份的是别的库时须 REPLACE。
    ''' </summary>
    Private Sub xRestore(ByVal sServer As String, ByVal sDb As String, ByVal sFile As String, ByVal iFile As Integer, ByVal dictMove As Dictionary(Of String, String), ByVal bReplace As Boolean)
        Dim r As DataRow
        Using con As SqliteConnection = xOpen(sFile, False)
            r = xSet(con, sFile, iFile)
        End Using
        For Each sLogical As String In dictMove.Keys
            If String.Compare(sLogical, CStr(r("data_name")), True) <> 0 AndAlso String.Compare(sLogical, CStr(r("log_name")), True) <> 0 Then
                Throw New StandInServerException("Logical file '" & sLogical & "' is not part of database '" & sDb & "'. Use RESTORE FILELISTONLY to list the logical file names.")
            End If
        Next
        If xExists(sServer, sDb) AndAlso Not bReplace AndAlso String.Compare(CStr(r("database_name")), sDb, True) <> 0 Then
            Throw New StandInServerException("The backup set holds a backup of a database other than the existing '" & sDb & "' database.")
        End If
        Dim sData As String = If(dictMove.ContainsKey(CStr(r("data_name"))), dictMove(CStr(r("data_name"))), xDataLink(sServer, sDb))
        Dim sLog As String = If(dictMove.ContainsKey(CStr(r("log_name"))), dictMove(CStr(r("log_name"))), xLogLink(sServer, sDb))
        For Each s As String In {sData, sLog}
            If Not Directory.Exists(Path.GetDirectoryName(xNative(s))) Then Throw New StandInServerException("Directory lookup for the file """ & s & """ failed with the operating system error 3(The system cannot find the path specified.).")
            Dim sOther As String = xUsedBy(sServer, s, sDb)
            If sOther <> "" Then Throw New StandInServerException("The file '" & s & "' cannot be overwritten.  It is being used by database '" & sOther & "'.")
        Next
        xDelete(xDataLink(sServer, sDb))
        xDelete(xLogLink(sServer, sDb))
        File.WriteAllBytes(xNative(sData), CType(r("data"), Byte()))
        File.WriteAllBytes(xNative(sLog), If(IsDBNull(r("log")), New Byte() {}, CType(r("log"), Byte())))
        xLink(sData, xDataLink(sServer, sDb))
        xLink(sLog, xLogLink(sServer, sDb))
    End Sub

    ''' <summary>LOAD DATABASE (ASE): 转储的数据写入已有的库 sDb 的文件。</summary>
    Private Sub xLoad(ByVal sServer As String, ByVal sDb As String, ByVal sFile As String)
        If Not xExists(sServer, sDb) Then Throw New StandInServerException(xNoDb(sDb, True))
        Dim r As DataRow
        Using con As SqliteConnection = xOpen(sFile, False)
            r = xSet(con, sFile, 1)
        End Using
        File.WriteAllBytes(xPhysical(xDataLink(sServer, sDb)), CType(r("data"), Byte()))
    End Sub
#End Region

#Region "附加、删除"
    ''' <summary>sp_attach_db: 数据文件 (与日志文件) 就地成为库 sDb; 只给数据文件时在其旁建日志。</summary>
    Private Sub xAttach(ByVal sServer As String, ByVal sDb As String, ByVal lstFile As List(Of String))
        If xExists(sServer, sDb) Then Throw New StandInServerException("Database '" & sDb & "' already exists. Choose a different database name.")
        If lstFile.Count = 0 Then Throw New StandInServerException("Procedure or function 'sp_attach_db' expects parameter '@filename1', which was not supplied.")
        For Each s As String In lstFile
            If Not File.Exists(xNative(s)) Then Throw New StandInServerException("Unable to open the physical file """ & s & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            Dim sOther As String = xUsedBy(sServer, s, sDb)
            If sOther <> "" Then Throw New StandInServerException("The file '" & s & "' cannot be used. It is being used by database '" & sOther & "'.")
        Next
        Dim bHead(15) As Byte
        Using fs As New FileStream(xNative(lstFile(0)), FileMode.Open, FileAccess.Read)
            fs.Read(bHead, 0, 16)
        End Using
        If Text.Encoding.ASCII.GetString(bHead) <> "SQLite format 3" & vbNullChar Then Throw New StandInServerException("The header for file '" & lstFile(0) & "' is not a valid database file header.")
        xLink(lstFile(0), xDataLink(sServer, sDb))
        If lstFile.Count > 1 Then xLink(lstFile(1), xLogLink(sServer, sDb))
        xLogFile(sServer, sDb)
    End Sub

    ''' <summary>DROP DATABASE: 库的数据与日志文件删除。</summary>
    Private Sub xDrop(ByVal sServer As String, ByVal sDb As String, ByVal sCurrent As String, ByVal bAse As Boolean)
        If Not xExists(sServer, sDb) Then
            If bAse Then Throw New StandInServerException("Cannot drop the database '" & sDb & "' because it doesn't exist in the system catalogs.")
            Throw New StandInServerException("Cannot drop the database '" & sDb & "', because it does not exist or you do not have permission.")
        End If
        If String.Compare(sDb, sCurrent, True) = 0 Then Throw New StandInServerException("Cannot drop database """ & sDb & """ because it is currently in use.")
        xDelete(xDataLink(sServer, sDb))
        xDelete(xLogLink(sServer, sDb))
    End Sub
#End Region

    ''' <summary>按记号读服务器语句 (空白已去掉)。</summary>
    Private Class Parser
        Private mToks As List(Of SqlTok)
        Private mPos As Integer = 0

        Public Sub New(ByVal toks As List(Of SqlTok))
            mToks = toks.Where(Function(t) t.Kind <> eTok.Space).ToList()
        End Sub

        Private ReadOnly Property Cur() As SqlTok
            Get
                Return If(mPos < mToks.Count, mToks(mPos), New SqlTok(eTok.Semi, ""))
            End Get
        End Property

        Private Function Fail() As Exception
            Return New StandInServerException("Incorrect syntax near '" & If(Cur.Text = "", "end of statement", Cur.Text) & "'.")
        End Function

        ''' <summary>当前为关键字 s 时读过它。</summary>
        Public Function Word(ByVal s As String) As Boolean
            If Cur.IsWord(s) Then mPos += 1 : Return True
            Return False
        End Function

        ''' <summary>当前起为关键字 arrWords 时读过它们; 否则不动。</summary>
        Public Function Words(ByVal ParamArray arrWords() As String) As Boolean
            Dim iStart As Integer = mPos
            For Each s As String In arrWords
                If Not Word(s) Then mPos = iStart : Return False
            Next
            Return True
        End Function

        ''' <summary>读一个关键字 (小写)。</summary>
        Public Function Word() As String
            If Cur.Kind <> eTok.Word Then Throw Fail()
            mPos += 1
            Return mToks(mPos - 1).Text.ToLower()
        End Function

        Public Sub Need(ByVal s As String)
            If Not (Cur.IsWord(s) OrElse (Cur.Kind = eTok.Op AndAlso Cur.Text = s)) Then Throw Fail()
            mPos += 1
        End Sub

        Public Function Comma() As Boolean
            If Cur.Kind = eTok.Comma Then mPos += 1 : Return True
            Return False
        End Function

        ''' <summary>库名: 词或 [名称]。</summary>
        Public Function Name() As String
            If Cur.Kind <> eTok.Word AndAlso Cur.Kind <> eTok.Name Then Throw Fail()
            mPos += 1
            Dim t As SqlTok = mToks(mPos - 1)
            Return If(t.Kind = eTok.Name, t.Bare.Replace("]]", "]"), t.Text)
        End Function

        ''' <summary>字符串常量 ('..' 或 N'..') 的值。</summary>
        Public Function Str() As String
            If Cur.IsWord("N") AndAlso mPos + 1 < mToks.Count AndAlso mToks(mPos + 1).Kind = eTok.Str Then mPos += 1
            If Cur.Kind = eTok.Str AndAlso Cur.Text.StartsWith("N'") Then mPos += 1 : Return mToks(mPos - 1).Text.Substring(2, mToks(mPos - 1).Text.Length - 3).Replace("''", "'")
            If Cur.Kind <> eTok.Str Then Throw Fail()
            mPos += 1
            Return mToks(mPos - 1).Text.Substring(1, mToks(mPos - 1).Text.Length - 2).Replace("''", "'")
        End Function

        ''' <summary>存储过程的参数名 (@名 =), 没有时为空。</summary>
        Public Function Param() As String
            If Cur.Kind = eTok.Word AndAlso Cur.Text.StartsWith("@") Then mPos += 1 : Return mToks(mPos - 1).Text
            Return ""
        End Function

        ''' <summary>
        ''' WITH 之后的选项 (限于 arrKnown), 各为 {名 (小写), 值, 值2}: FILE = n、NAME = '..' 的值, MOVE '..' TO '..'
        ''' 的两个值。语句须在此结束。
        ''' </summary>
        Public Function Options(ByVal ParamArray arrKnown() As String) As List(Of String())
            Dim lst As New List(Of String())
            If Word("with") Then
                Do
                    Dim o() As String = {Word(), "", ""}
                    If Not arrKnown.Contains(o(0)) Then Throw New StandInServerException("'" & o(0) & "' is not a recognized option.")
                    If o(0) = "move" Then
                        o(1) = Str() : Need("to") : o(2) = Str()
                    ElseIf Cur.Kind = eTok.Op AndAlso Cur.Text = "=" Then
                        mPos += 1
                        If Cur.Kind = eTok.Num Then o(1) = Cur.Text : mPos += 1 Else o(1) = Str()
                    End If
                    lst.Add(o)
                Loop While Comma()
            End If
            If Cur.Kind = eTok.Semi Then mPos += 1
            If mPos < mToks.Count Then Throw Fail()
            Return lst
        End Function
    End Class
End Module
