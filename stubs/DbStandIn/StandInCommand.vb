' Stand-in for the commands of the providers that can't be had here (OleDbCommand, OracleCommand,
' AseCommand, DmCommand, OdbcCommand): runs the command text on the connection's SQLite file, read
' as the connection's engine reads it (StandInSql; the text itself stays as given). The one
' server procedure the callers run (Sybase ASE: sp_configure "default character set", P8Client
' OnSybaseConvertEncode) is answered with 190 (utf8) for every file: SQLite hands text to .NET already
' decoded, so that is the charset under which P8Client converts nothing. The statements the SQL
' Server and ASE servers run on their database files themselves (backup, restore, attach, drop ...)
' are StandInServerCommands'.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class StandInCommand
    Inherits DbCommand

    Private mConnection As StandInConnection
    Private mSqlite As New SqliteCommand()
    Private mText As String = ""

    Public Sub New(ByVal vConnection As StandInConnection)
        mConnection = vConnection
    End Sub

    Public Overrides Property CommandText() As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property

    ' SQLite 无超时概念; 0 = 无限等待, 与调用方的设定一致
    Public Overrides Property CommandTimeout() As Integer
        Get
            Return mSqlite.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            mSqlite.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType() As CommandType
        Get
            Return mSqlite.CommandType
        End Get
        Set(ByVal value As CommandType)
            mSqlite.CommandType = value
        End Set
    End Property

    Protected Overrides Property DbConnection() As DbConnection
        Get
            Return mConnection
        End Get
        Set(ByVal value As DbConnection)
            mConnection = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
        Get
            Return mSqlite.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction() As DbTransaction
        Get
            Return mSqlite.Transaction
        End Get
        Set(ByVal value As DbTransaction)
            mSqlite.Transaction = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overrides Property UpdatedRowSource() As UpdateRowSource
        Get
            Return mSqlite.UpdatedRowSource
        End Get
        Set(ByVal value As UpdateRowSource)
            mSqlite.UpdatedRowSource = value
        End Set
    End Property

    Public Overrides Sub Cancel()
        mSqlite.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        xBind()
        mSqlite.Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return mSqlite.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        xBind()
        Dim m As Match = Regex.Match(mText, "^\s*(exec(ute)?\s+)?sp_configure\s+([""'])(.+)\3\s*$", RegexOptions.IgnoreCase)
        If m.Success AndAlso mConnection.Dialect = eStandInDialect.Ase Then Return xSpConfigure(m.Groups(4).Value, behavior)
        Dim t As DataTable = StandInServerCommands.xRun(mText, mConnection)
        If t IsNot Nothing Then Return t.CreateDataReader()
        Return mSqlite.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        xBind()
        If StandInServerCommands.xRun(mText, mConnection) IsNot Nothing Then Return -1
        Return mSqlite.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        xBind()
        Return mSqlite.ExecuteScalar()
    End Function

    ' 释放时一并释放 SQLite 命令 (其语句不留到回收时, 连接关闭时即关闭文件)
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then mSqlite.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ' 每次执行前把 SQLite 命令挂到连接当前打开的 SQLite 连接上, 命令文本按连接的引擎读
    Private Sub xBind()
        If mConnection Is Nothing OrElse mConnection.mSqlite Is Nothing Then Throw New InvalidOperationException("连接未打开")
        mSqlite.Connection = mConnection.mSqlite
        mSqlite.CommandText = StandInSql.xRead(mText, mConnection.Engine, mConnection)
    End Sub

    ''' <summary>
    ''' ASE 的 sp_configure: 只有 "default character set" 一项有值, 即服务器字符集编号。
    ''' SQLite 以 Unicode 存放文本, 对应 ASE 的 utf8 (190)。
    ''' </summary>
    Private Function xSpConfigure(ByVal sName As String, ByVal behavior As CommandBehavior) As DbDataReader
        If String.Compare(Trim(sName), "default character set", True) <> 0 Then
            Throw New NotSupportedException("sp_configure: 参数不存在 " & sName)
        End If
        Const iCharset As Integer = 190
        Dim cmd As SqliteCommand = mConnection.mSqlite.CreateCommand()
        cmd.CommandText = "SELECT @name AS [Parameter Name], @id AS [Default], 0 AS [Memory Used], @id AS [Config Value], @id AS [Run Value], 'id' AS [Unit], 'static' AS [Type]"
        cmd.Parameters.Add(New SqliteParameter("@name", Trim(sName)))
        cmd.Parameters.Add(New SqliteParameter("@id", iCharset))
        Return cmd.ExecuteReader(behavior)
    End Function
End Class
