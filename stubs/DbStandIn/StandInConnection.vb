' Stand-in for the connections of the providers that can't be had here (OleDbConnection,
' OracleConnection, AseConnection, DmConnection, OdbcConnection): opens the SQLite file that
' StandInSource finds for the connection string, through Mono.Data.Sqlite, with the owners' names
' attached (dbo, the login) and the engine's own objects that the callers read (Oracle/DM dual,
' ALL_TABLES, ALL_USERS, Oracle nls_database_parameters; the text files of a Jet text folder and
' Excel sheets are read in StandInSqlJetTables). It names the engine whose SQL the commands read
' (StandInSql) and gives that reading the other databases of the same server (attached under their
' names) and the server's catalog (StandInCatalog).
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class StandInConnection
    Inherits DbConnection

    Private mDialect As eStandInDialect
    Private mConnectionString As String = ""
    Private mFile As String = ""
    Private mUser As String = ""
    Friend mSqlite As SqliteConnection
    ' 同一服务器上另外附加的库 (按附加的先后) 与已建立的系统表
    Private mAttached As New List(Of String)
    Private mCatalog As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal vDialect As eStandInDialect)
        mDialect = vDialect
    End Sub

    Friend ReadOnly Property Dialect() As eStandInDialect
        Get
            Return mDialect
        End Get
    End Property

    ''' <summary>
    ''' 命令的 SQL 按哪一种引擎读: ASE、Oracle/DM 依提供程序; OLE DB 依 Provider, ODBC 依 Driver。
    ''' </summary>
    Public ReadOnly Property Engine() As eStandInEngine
        Get
            Select Case mDialect
                Case eStandInDialect.Ase : Return eStandInEngine.Ase
                Case eStandInDialect.Oracle, eStandInDialect.Dm : Return eStandInEngine.Oracle
            End Select
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = mConnectionString
            Dim sKey As String = If(mDialect = eStandInDialect.Odbc, "Driver", "Provider")
            Dim s As String = If(b.ContainsKey(sKey), CStr(b(sKey)).ToLower(), "")
            If mDialect = eStandInDialect.Odbc Then
                If s.Contains("anywhere") Then Return eStandInEngine.AnyWhere
                If s.Contains("db2") Then Return eStandInEngine.Db2
                If s.Contains("informix") Then Return eStandInEngine.Informix
                If s.Contains("dbase") Then Return eStandInEngine.Jet
                Return eStandInEngine.Sqlite
            End If
            If s.StartsWith("sqloledb") OrElse s.StartsWith("sqlncli") OrElse s.StartsWith("msoledbsql") Then Return eStandInEngine.SqlServer
            If s.StartsWith("microsoft.jet") OrElse s.StartsWith("microsoft.ace") Then Return eStandInEngine.Jet
            If s.StartsWith("vfpoledb") Then Return eStandInEngine.FoxPro
            If s.Contains("ibprovider") Then Return eStandInEngine.InterBase
            If s.StartsWith("oraoledb") OrElse s.StartsWith("msdaora") Then Return eStandInEngine.Oracle
            If s.StartsWith("mysql") Then Return eStandInEngine.MySql
            Return eStandInEngine.Sqlite
        End Get
    End Property

    Public Overrides Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            mConnectionString = If(value, "")
        End Set
    End Property

    Public Overrides ReadOnly Property Database() As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(mFile)
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource() As String
        Get
            Return mFile
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion() As String
        Get
            Return If(mSqlite Is Nothing, "", mSqlite.ServerVersion)
        End Get
    End Property

    Public Overrides ReadOnly Property State() As ConnectionState
        Get
            Return If(mSqlite Is Nothing, ConnectionState.Closed, mSqlite.State)
        End Get
    End Property

    ''' <summary>
    ''' 打开连接串所指的 SQLite 文件(不存在时报错, 不新建), 再把同一文件按属主名附加,
    ''' 使 dbo.表 / 用户.表 这样的写法原样可用。
    ''' </summary>
    Public Overrides Sub Open()
        If State = ConnectionState.Open Then Throw New InvalidOperationException("连接已打开")
        Dim sUser As String = ""
        Dim bTSql As Boolean = StandInSql.xIsTSql(Engine)
        ' SQL Server、ASE 未指明库时连到 master; 服务器文件夹中没有 master.db 时为空的 master
        mFile = StandInSource.xGetSqliteFile(mConnectionString, sUser, If(bTSql, "master", ""))
        Dim sOpen As String = mFile
        If bTSql AndAlso Not IO.File.Exists(mFile) AndAlso String.Compare(IO.Path.GetFileName(mFile), "master.db", True) = 0 Then sOpen = ":memory:"
        If xIsNewWorkbook() Then sOpen = ":memory:"
        If sOpen <> ":memory:" AndAlso Not IO.File.Exists(mFile) Then Throw New IO.FileNotFoundException("数据库文件不存在: " & mFile, mFile)
        mUser = sUser
        mAttached.Clear()
        mCatalog.Clear()

        mSqlite = New SqliteConnection("Data Source=" & sOpen & ";Version=3;FailIfMissing=True")
        mSqlite.Open()

        Dim arrOwner As New List(Of String)
        If mDialect = eStandInDialect.Oracle Or mDialect = eStandInDialect.Dm Or mDialect = eStandInDialect.Odbc Then
            arrOwner.Add(sUser)
            ' SQL Anywhere 的表属于 DBA (登录用户为空或别的用户时也如此)
            If Engine = eStandInEngine.AnyWhere AndAlso String.Compare(sUser, "DBA", True) <> 0 Then arrOwner.Add("DBA")
        ElseIf StandInSource.xIsServerForm(mConnectionString) Then
            arrOwner.Add("dbo")
            ' SQL Server、ASE 登录用户自己的表 (用户.表)
            If String.Compare(sUser, "dbo", True) <> 0 Then arrOwner.Add(sUser)
        End If
        For Each sOwner As String In arrOwner
            If sOwner <> "" AndAlso String.Compare(sOwner, "main", True) <> 0 AndAlso String.Compare(sOwner, "temp", True) <> 0 AndAlso sOpen <> ":memory:" Then
                xExec("ATTACH DATABASE @value AS """ & sOwner.Replace("""", """""") & """", sOpen)
            End If
        Next

        ' Oracle/DM 自带的 dual 与 SYS.ALL_TABLES、SYS.ALL_USERS (登录用户的表与登录用户, 取自 SQLite 文件)
        If mDialect = eStandInDialect.Oracle Or mDialect = eStandInDialect.Dm Then
            xExec("CREATE TEMP VIEW dual AS SELECT 'X' AS dummy", "")
            xExec("ATTACH DATABASE ':memory:' AS SYS", "")
            xExec("CREATE TABLE SYS.all_tables AS SELECT upper(@value) AS owner, upper(name) AS table_name FROM main.sqlite_master WHERE type = 'table'", sUser)
            xExec("CREATE TEMP VIEW all_tables AS SELECT * FROM SYS.all_tables", "")
            xExec("CREATE TABLE SYS.all_users AS SELECT upper(name) AS username, seq AS user_id FROM pragma_database_list WHERE name = @value", sUser)
            xExec("CREATE TEMP VIEW all_users AS SELECT * FROM SYS.all_users", "")
        End If
        ' Oracle 的数据字典视图 nls_database_parameters: 字符集取自 SQLite 文件本身的编码
        If mDialect = eStandInDialect.Oracle Then
            Dim sCharset As String = If(CStr(xScalar("PRAGMA encoding")) = "UTF-8", "AL32UTF8", "AL16UTF16")
            xExec("CREATE TEMP VIEW nls_database_parameters AS SELECT 'NLS_CHARACTERSET' AS parameter, '" & sCharset & "' AS value", "")
        End If

        ' Jet 文本驱动 (文件夹) 的文本文件: 语句用到时读入为临时表 (StandInSqlJetTables)
    End Sub

    ''' <summary>库的所有者名 (db.owner.t 的中间一段, owner.t 的前一段): dbo、登录用户 (SQL Anywhere 还有 DBA)。</summary>
    Friend Function xIsOwner(ByVal sName As String) As Boolean
        Return String.Compare(sName, "dbo", True) = 0 OrElse (mUser <> "" AndAlso String.Compare(sName, mUser, True) = 0) OrElse
            (Engine = eStandInEngine.AnyWhere AndAlso String.Compare(sName, "DBA", True) = 0)
    End Function

    ''' <summary>
    ''' 同一服务器上的库 sDb 在 SQLite 中的名称: 当前库 (或空) 为 main; 其他库的文件 (服务器文件夹中
    ''' 的 &lt;库&gt;.db; Oracle 其他用户的方案为服务器文件旁同名文件夹中的 &lt;用户&gt;.db) 以库名附加。
    ''' SQLite 至多附加 10 个库, 满了先分离最早附加的。
    ''' </summary>
    Friend Function xSchema(ByVal sDb As String) As String
        If sDb = "" OrElse String.Compare(sDb, Database, True) = 0 Then Return "main"
        Dim sName As String = """" & sDb.Replace("""", """""") & """"
        If mAttached.Contains(sDb, StringComparer.OrdinalIgnoreCase) Then Return sName
        Dim sFile As String = IO.Path.Combine(If(Engine = eStandInEngine.Oracle, IO.Path.ChangeExtension(mFile, Nothing), IO.Path.GetDirectoryName(mFile)), sDb & ".db")
        If Not IO.File.Exists(sFile) Then Return sName
        If CInt(xScalar("SELECT count(*) FROM pragma_database_list")) >= 12 AndAlso mAttached.Count > 0 Then
            xExec("DETACH DATABASE """ & mAttached(0).Replace("""", """""") & """", "")
            mAttached.RemoveAt(0)
        End If
        xExec("ATTACH DATABASE @value AS " & sName, sFile)
        mAttached.Add(sDb)
        Return sName
    End Function

    ''' <summary>
    ''' 库 sDb (空为当前库) 的系统表 sTable 所在的临时表, 连接打开后第一次用到时由 StandInCatalog 建立;
    ''' sysdatabases、sysaltfiles 为服务器的 (master 的)。
    ''' </summary>
    Friend Function xCatalog(ByVal sDb As String, ByVal sTable As String) As String
        If sDb = "" Then sDb = Database
        If String.Compare(sTable, "sysdatabases", True) = 0 OrElse String.Compare(sTable, "sysaltfiles", True) = 0 Then sDb = "master"
        Dim sName As String = sDb & "." & sTable.ToLower()
        If mCatalog.Add(sName) Then
            Dim sFile As String = If(String.Compare(sDb, Database, True) = 0, mFile, IO.Path.Combine(IO.Path.GetDirectoryName(mFile), sDb & ".db"))
            StandInCatalog.xBuild(mSqlite, sName, sTable.ToLower(), sFile)
        End If
        Return "temp.""" & sName.Replace("""", """""") & """"
    End Function

    Private Sub xExec(ByVal sSql As String, ByVal sValue As String)
        Using cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = sSql
            If sSql.Contains("@value") Then cmd.Parameters.Add(New SqliteParameter("@value", sValue))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function xScalar(ByVal sSql As String) As Object
        Using cmd As SqliteCommand = mSqlite.CreateCommand()
            cmd.CommandText = sSql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Overrides Sub Close()
        If Not mSqlite Is Nothing Then
            mSqlite.Dispose()
            mSqlite = Nothing
        End If
    End Sub

    ' Dispose 只关闭: 调用方 (P8Client.GetOraTns) 释放后仍用同一对象重新打开
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
    End Sub

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Throw New NotSupportedException("ChangeDatabase")
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return mSqlite.BeginTransaction()
    End Function

    ' 元数据 (表、视图、列 ...; DBExpand.xSQL_GetTables 与 ADO OpenSchema 所用) 由 SQLite 给出
    Public Overrides Function GetSchema(ByVal collectionName As String) As DataTable
        Return mSqlite.GetSchema(collectionName)
    End Function

    Public Overrides Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As DataTable
        Return mSqlite.GetSchema(collectionName, restrictionValues)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand(Me)
    End Function
End Class
