' Stand-in for the connections of the providers that can't be had here (OleDbConnection,
' OracleConnection, AseConnection, DmConnection): opens the SQLite file that StandInSource finds for
' the connection string, through Mono.Data.Sqlite, with the owners' names attached (dbo, the login)
' and the engine's own objects that the callers read (Oracle/DM dual, ALL_TABLES, Oracle
' nls_database_parameters).
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class StandInConnection
    Inherits DbConnection

    Private mDialect As eStandInDialect
    Private mConnectionString As String = ""
    Private mFile As String = ""
    Friend mSqlite As SqliteConnection

    Public Sub New(ByVal vDialect As eStandInDialect)
        mDialect = vDialect
    End Sub

    Friend ReadOnly Property Dialect() As eStandInDialect
        Get
            Return mDialect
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
        mFile = StandInSource.xGetSqliteFile(mConnectionString, sUser)
        If Not IO.File.Exists(mFile) Then Throw New IO.FileNotFoundException("数据库文件不存在: " & mFile, mFile)

        mSqlite = New SqliteConnection("Data Source=" & mFile & ";Version=3;FailIfMissing=True")
        mSqlite.Open()

        Dim arrOwner As New List(Of String)
        If mDialect = eStandInDialect.Oracle Or mDialect = eStandInDialect.Dm Then
            arrOwner.Add(sUser)
        ElseIf StandInSource.xIsServerForm(mConnectionString) Then
            arrOwner.Add("dbo")
        End If
        For Each sOwner As String In arrOwner
            If sOwner <> "" AndAlso String.Compare(sOwner, "main", True) <> 0 AndAlso String.Compare(sOwner, "temp", True) <> 0 Then
                xExec("ATTACH DATABASE @value AS """ & sOwner.Replace("""", """""") & """", mFile)
            End If
        Next

        ' Oracle/DM 自带的 dual 与 SYS.ALL_TABLES (登录用户的表, 取自 SQLite 文件)
        If mDialect = eStandInDialect.Oracle Or mDialect = eStandInDialect.Dm Then
            xExec("CREATE TEMP VIEW dual AS SELECT 'X' AS dummy", "")
            xExec("ATTACH DATABASE ':memory:' AS SYS", "")
            xExec("CREATE TABLE SYS.all_tables AS SELECT upper(@value) AS owner, upper(name) AS table_name FROM main.sqlite_master WHERE type = 'table'", sUser)
            xExec("CREATE TEMP VIEW all_tables AS SELECT * FROM SYS.all_tables", "")
        End If
        ' Oracle 的数据字典视图 nls_database_parameters: 字符集取自 SQLite 文件本身的编码
        If mDialect = eStandInDialect.Oracle Then
            Dim sCharset As String = If(CStr(xScalar("PRAGMA encoding")) = "UTF-8", "AL32UTF8", "AL16UTF16")
            xExec("CREATE TEMP VIEW nls_database_parameters AS SELECT 'NLS_CHARACTERSET' AS parameter, '" & sCharset & "' AS value", "")
        End If
    End Sub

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
