' Stand-in for the connections of the providers that can't be had here (OleDbConnection,
' OracleConnection, AseConnection, DmConnection): opens the SQLite file that StandInSource finds for
' the connection string, through Mono.Data.Sqlite, with the owners' names attached (dbo, the login)
' and the engine's own objects that the callers read (Oracle/DM dual, ALL_TABLES, Oracle
' nls_database_parameters, the text files of a Jet text folder).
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
        If mFile <> ":memory:" AndAlso Not IO.File.Exists(mFile) Then Throw New IO.FileNotFoundException("数据库文件不存在: " & mFile, mFile)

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

        ' Jet 文本驱动 (文件夹): 每个 <名>.txt / <名>.csv 即表, 调用方写作 from <名>.txt, SQLite 读作库 <名>
        ' 的表 txt; 故每个文件附加为内存库 <名>, 内建表 txt/csv (列与行见 StandInSource.xReadTextFile)。
        ' SQLite 最多附加 10 个库: 超出的文件不可用。
        Dim sTextFolder As String = StandInSource.xTextFolder(mConnectionString)
        If sTextFolder <> "" Then
            Dim arrFiles() As String = IO.Directory.GetFiles(sTextFolder)
            Array.Sort(arrFiles, StringComparer.Ordinal)
            Dim setName As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sTextFile As String In arrFiles
                Dim sExt As String = IO.Path.GetExtension(sTextFile).TrimStart("."c).ToLower()
                If sExt <> "txt" And sExt <> "csv" Then Continue For
                Dim sName As String = """" & IO.Path.GetFileNameWithoutExtension(sTextFile).Replace("""", """""") & """"
                Dim lstRows As List(Of Object()) = StandInSource.xReadTextFile(mConnectionString, sTextFile)
                If lstRows(0).Length = 0 Then Continue For
                If setName.Add(sName) Then
                    Try
                        xExec("ATTACH DATABASE ':memory:' AS " & sName, "")
                    Catch ex As SqliteException
                        Exit For
                    End Try
                End If
                xExec("CREATE TABLE " & sName & "." & sExt & "(" & String.Join(",", lstRows(0).Select(Function(x) """" & CStr(x).Replace("""", """""") & """")) & ")", "")
                Using tr As SqliteTransaction = mSqlite.BeginTransaction(), cmd As SqliteCommand = mSqlite.CreateCommand()
                    cmd.CommandText = "INSERT INTO " & sName & "." & sExt & " VALUES(" & String.Join(",", Enumerable.Range(0, lstRows(0).Length).Select(Function(i) "@p" & i)) & ")"
                    For i As Integer = 1 To lstRows.Count - 1
                        cmd.Parameters.Clear()
                        For j As Integer = 0 To lstRows(0).Length - 1
                            cmd.Parameters.Add(New SqliteParameter("@p" & j, If(j < lstRows(i).Length, lstRows(i)(j), Nothing)))
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                    tr.Commit()
                End Using
            Next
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
