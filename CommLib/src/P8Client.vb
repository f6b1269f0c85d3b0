' Runs SQL against many database kinds through one ADO.NET provider factory picked when the object
' is built. The constructor maps the database type to a provider name, points the process at
' bundled client libraries, and reads the configuration to set the shared ModPub.dbConnectType
' (ADO or ADO.NET). Only then does it build the factory and, when no expand object exists, the
' connection. Callers set ConnectionString and CommandText first, then call one query method. Each
' query method opens the connection when it is closed, runs the command, and all but GetDataReader
' close it again. For AnyWhere, Sybase and Informix, results are re-encoded, and the chosen
' encoding is published to clsComm.mEncoding. When an expand object is present, the properties and
' query methods forward to it through late binding.
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one connection plus the last command, reader, adapter and result in fields, so each query
''' call replaces what the previous call left there.
''' </summary>
Public Class P8Client
    ' <Summary>
    ' 数据库类型
    ' </Summary>
    Private mDataBaseType As DBExpand.eDataBaseType

    ''' <summary>
    ''' Provider invariant name looked up from mdictProvider; only the ADO.NET branch of the
    ''' constructor passes it to DbProviderFactories.
    ''' </summary>
    Private mProviderName As String
    ''' <summary>
    ''' Used for CreateConnection in the constructor and CreateDataAdapter in GetDataSet,
    ''' GetDataTable, GetValues and GetOraTns; stays Nothing if the constructor's Try block fails
    ''' before it is set.
    ''' </summary>
    Private mDbProviderFactory As System.Data.Common.DbProviderFactory
    Private mExeStr As String
    ''' <summary>
    ''' Created by the constructor only when there is no expand object; CheckPar refuses every local
    ''' query while it is Nothing.
    ''' </summary>
    Private mP8Connection As DbConnection
    Private mP8Command As DbCommand
    ''' <summary>
    ''' Kept so the next GetDataReader call can close it before opening another reader on the same
    ''' connection.
    ''' </summary>
    Private mP8DataReader As DbDataReader
    Private mP8DataAdapter As DbDataAdapter
    Private mP8Transaction As DbTransaction
    ''' <summary>
    ''' Backing value for CommandText when no expand object is present.
    ''' </summary>
    Private mCommandText As String
    ''' <summary>
    ''' Backing value for ConnectionString; it is copied into the connection only when a query
    ''' method finds the connection closed.
    ''' </summary>
    Private mConnectionString As String
    Private mDataSet As DataSet
    Private mDataTable As DataTable
    Private mDataRow As DataRow
    Private mClientPath As String

    ''' <summary>
    ''' Maps each database type to a provider invariant name; types without an entry fall back to
    ''' System.Data.Odbc.
    ''' </summary>
    Private mdictProvider As New Dictionary(Of DBExpand.eDataBaseType, String)
    ''' <summary>
    ''' Declared As Object, so every member call on it is late-bound. When it is not Nothing, the
    ''' forwarding properties and query methods hand the work to the same-named member on it instead
    ''' of using the local fields.
    ''' </summary>
    Private mClsExpandObject As Object

    ''' <summary>
    ''' Shared between OnSybaseConvertEncode and onChangeMessyCode. Key "Charsets" holds the
    ''' pipe-separated candidate encodings, and each candidate name keys its hit count.
    ''' "DefaultCharset" holds the winner once one is chosen. OnSybaseConvertEncode builds a new
    ''' dictionary on each call.
    ''' </summary>
    Private dictCount As Dictionary(Of String, Object)


    ''' <summary>
    ''' Raised by the ConnectionString setter with the new value, before it is stored, and only when
    ''' no expand object is present.
    ''' </summary>
    Public Event DbChange(ByVal sCon As String)

    ''' <summary>
    ''' Any exception in construction is shown in a message box and swallowed. The object then
    ''' exists without a factory or connection, and later query calls stop at CheckPar.
    ''' </summary>
    Public Sub New(ByVal vDataBaseType As DBExpand.eDataBaseType)
        ' <Summary>
        ' 初始化
        ' </Summary>

        Try
            mDataBaseType = vDataBaseType

            ' Several database types share the same OleDb or Odbc provider; the real driver is
            ' then chosen by the connection string the caller supplies.
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_SQLServer, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Oracle, "Oracle.DataAccess.Client")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_DM, "Dm")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Sybase, "Sybase.Data.AseClient")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_DB2, "System.Data.Odbc")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_InterBase, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_AnyWhere, "System.Data.Odbc")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_DBaseIII, "System.Data.Odbc")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_ODBC_Drv, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Access, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_TextCVS, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Excel, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_FoxProv, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_MySQL, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_ODBC_Dns, "System.Data.Odbc")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Paradox, "System.Data.OleDb")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_SQLLite, "System.Data.SQLite")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_Informix, "System.Data.Odbc")
            mdictProvider.Add(DBExpand.eDataBaseType.eDB_FireBird, "System.Data.OleDb")

            ' For example, a type missing from the dictionary gets "System.Data.Odbc"; eDB_Oracle
            ' gets "Oracle.DataAccess.Client".
            If mdictProvider.ContainsKey(vDataBaseType) Then
                mProviderName = mdictProvider(vDataBaseType)
            Else
                mProviderName = "System.Data.Odbc"
            End If

            ' Client libraries ship under a Support folder beside the application. Oracle also
            ' gets ORACLE_HOME set for this process, and most types pass their folder to
            ' clsComm.OnAddEnvironmentPath before any provider is loaded.
            If vDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                Environment.SetEnvironmentVariable("ORACLE_HOME", clsFile.GetSupportParentPath() & "\Support\Oracle")
                mClientPath = clsFile.GetSupportParentPath() & "\Support\Oracle"
                clsComm.OnAddEnvironmentPath(mClientPath)

            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_DM Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\DM\ADONET\"
                clsComm.OnAddEnvironmentPath(mClientPath)


            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\Sybase\ADONET\dll"
                clsComm.OnAddEnvironmentPath(mClientPath)
            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\DB2\bin"
                clsComm.OnAddEnvironmentPath(mClientPath)
            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_InterBase Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\InterBase"
            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_FireBird Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\InterBase"
                clsComm.OnAddEnvironmentPath(mClientPath)
            ElseIf vDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                mClientPath = clsFile.GetSupportParentPath() & "\Support\Anywhere"
                clsComm.OnAddEnvironmentPath(mClientPath)
            End If

            '加载程序集
            Dim mProviderType As String = ""
            Dim mProviderComment As String = ""
            ' Reads the "数据链接" section of ModPub.ConfigData for the current type's name, returning
            ' a provider type and its comment through the ByRef arguments.
            DBExpand.xReadSystemProFileWithComment(ModPub.ConfigData, "数据链接", DBExpand.xGetDatabaseTypeName(Me.mDataBaseType), mProviderType, mProviderComment)
            ' Decision table: a non-empty type with comment "ADO" selects ado and with "ADO.NET"
            ' selects ado_net. Otherwise an empty type selects ado_net and any other type selects
            ' ado. For example, type "X" with comment "" gives ado. The result is a shared module
            ' value, so building another client with a different type changes it for all.
            If mProviderType <> "" AndAlso mProviderComment = "ADO" Then
                ModPub.dbConnectType = ModPub.eDBConnectType.ado
            ElseIf mProviderType <> "" AndAlso mProviderComment = "ADO.NET" Then
                ModPub.dbConnectType = ModPub.eDBConnectType.ado_net
            Else
                If mProviderType = "" Then
                    ModPub.dbConnectType = ModPub.eDBConnectType.ado_net
                Else
                    ModPub.dbConnectType = ModPub.eDBConnectType.ado
                End If
            End If

            ' The ADO.NET path uses the mapped provider name. InterBase and FireBird also get a
            ' clsInterBase expand object, which makes the check at the end skip creating a local
            ' connection.
            If ModPub.dbConnectType = ModPub.eDBConnectType.ado_net Then
                '建立连接对象
                If mDataBaseType = DBExpand.eDataBaseType.eDB_InterBase Or mDataBaseType = DBExpand.eDataBaseType.eDB_FireBird Then
                    mClsExpandObject = New clsInterBase
                End If
                mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory(mProviderName)
            Else
                '建立连接对象
                If mDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    Select Case mProviderComment
                        Case "OracleOleDb"
                            Environment.SetEnvironmentVariable("ORACLE_HOME", DBExpand.xGetOraclePath)
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                        Case "MSOleDb"
                            Environment.SetEnvironmentVariable("ORACLE_HOME", clsFile.GetSupportParentPath() & "\Support\Oracle")
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                        Case "P8ODBC"
                            Environment.SetEnvironmentVariable("ORACLE_HOME", clsFile.GetSupportParentPath() & "\Support\Oracle")
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                        Case Else
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                    End Select
                ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                    Select Case mProviderComment
                        Case "ADO"
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                        Case Else
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                    End Select
                ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                    Select Case mProviderComment
                        Case "ADO.NET Odbc"
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                        Case "ADO.NET OleDb"
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                        Case Else
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")
                    End Select
                ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
                    Select Case mProviderComment
                        Case "ADO"
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                        Case Else
                            mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                    End Select
                Else
                    mDbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                End If
            End If

            ' With an expand object, the P8Connection getter exposes that object's connection
            ' rather than a local one.
            If mClsExpandObject Is Nothing Then
                mP8Connection = mDbProviderFactory.CreateConnection()
            End If

        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites CommandText with a query on nls_database_parameters and turns the name/value rows
    ''' into NLS_LANG as LANGUAGE_TERRITORY.CHARSET. For example, "AMERICAN", "AMERICA" and
    ''' "AL32UTF8" give "AMERICAN_AMERICA.AL32UTF8". It returns False when GetOraTns yields Nothing
    ''' or an empty table; a missing key reads back as Nothing from the Hashtable.
    ''' </summary>
    Public Function setOracleCharset() As Boolean
        Dim defaultLanguage As String = "SIMPLIFIED CHINESE"
        Dim defaultTerritroy As String = "CHINA"
        Dim defaultCharset As String = "ZHS16GBK"
        Dim sOraTns As String = ""

        Dim bRet As Boolean = False

        CommandText = "select * from nls_database_parameters"
        Dim nlsParams As Hashtable = GetOraTns()

        If nlsParams Is Nothing OrElse nlsParams.Count = 0 Then Return bRet

        defaultLanguage = nlsParams("NLS_LANGUAGE")
        defaultTerritroy = nlsParams("NLS_TERRITORY")
        defaultCharset = nlsParams("NLS_CHARACTERSET")

        Dim sLang As String = "nls_lang"
        ' Sets the variable for this process only; on Windows environment variable names are
        ' case-insensitive, so the lowercase name is the same variable as NLS_LANG.
        Environment.SetEnvironmentVariable(sLang, defaultLanguage & "_" & defaultTerritroy & "." & defaultCharset)

        Return True
    End Function

    Public ReadOnly Property CurDataBaseType() As DBExpand.eDataBaseType
        ' 获取当前数据库的类型
        Get
            CurDataBaseType = mDataBaseType
        End Get

    End Property

    ''' <summary>
    ''' Assigning an object redirects every forwarding member to it. Assigning Nothing returns to
    ''' the local connection, which is Nothing if the constructor had created an expand object.
    ''' </summary>
    Public Property ExpandObject() As Object
        ' <Summary>
        ' 调用扩展
        ' </Summary>
        Get
            ExpandObject = mClsExpandObject
        End Get
        Set(ByVal value As Object)
            mClsExpandObject = value
        End Set
    End Property
    ''' <summary>
    ''' The getter prefers the expand object's member, but the setter only writes the local field.
    ''' While an expand object is set, a value assigned here is not what the getter returns; the
    ''' other object properties below behave the same way.
    ''' </summary>
    Public Property P8Connection() As DbConnection
        ' <Summary>
        ' 数据库连接对象
        ' </Summary>
        Get
            If Not IsNothing(mClsExpandObject) Then
                Return mClsExpandObject.P8Connection
            Else
                Return mP8Connection
            End If
        End Get
        Set(ByVal value As DbConnection)
            mP8Connection = value
        End Set
    End Property

    Public Property P8Command() As DbCommand
        ' <Summary>
        ' 数据库命令对象
        ' </Summary>
        Get
            If Not IsNothing(mClsExpandObject) Then
                Return mClsExpandObject.P8Command
            Else
                Return mP8Command
            End If
        End Get
        Set(ByVal value As DbCommand)
            mP8Command = value
        End Set
    End Property

    Public Property P8DataReader() As DbDataReader
        ' <Summary>
        ' 数据库 DataReader对象
        ' </Summary>
        Get
            If Not IsNothing(mClsExpandObject) Then
                Return mClsExpandObject.P8DataReader
            Else
                Return mP8DataReader
            End If

        End Get
        Set(ByVal value As DbDataReader)
            mP8DataReader = value
        End Set
    End Property

    Public Property P8DataAdapter() As DbDataAdapter
        ' <Summary>
        ' 数据库适配对象
        ' </Summary>
        Get
            If Not IsNothing(mClsExpandObject) Then
                Return mClsExpandObject.P8DataAdapter
            Else
                Return mP8DataAdapter
            End If

        End Get
        Set(ByVal value As DbDataAdapter)
            mP8DataAdapter = value
        End Set
    End Property

    Public Property P8Transaction() As DbTransaction
        ' <Summary>
        ' 数据库事务对象
        ' </Summary>
        Get
            If Not IsNothing(mClsExpandObject) Then
                Return mClsExpandObject.P8Transaction
            Else
                Return mP8Transaction
            End If

        End Get
        Set(ByVal value As DbTransaction)
            On Error Resume Next
            mP8Transaction = value
        End Set
    End Property


    ''' <summary>
    ''' The setter raises DbChange, stores the string and closes an open local connection. The next
    ''' query then finds the connection closed and applies the new string before reopening.
    ''' </summary>
    Public Property ConnectionString() As String

        ' <Summary>
        ' 数据库的连接语句
        ' </Summary>
        Get
            If IsNothing(mClsExpandObject) Then
                ConnectionString = mConnectionString
            Else
                Return mClsExpandObject.ConnectionString
            End If
        End Get
        Set(ByVal value As String)
            If IsNothing(mClsExpandObject) Then
                RaiseEvent DbChange(value)
                mConnectionString = value

                If Not IsNothing(mP8Connection) Then
                    If mP8Connection.State = ConnectionState.Open Then
                        mP8Connection.Close()
                    End If
                End If
            Else
                mClsExpandObject.ConnectionString = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by CheckPar and by every local query method when it builds its command.
    ''' </summary>
    Public Property CommandText() As String
        ' <Summary>
        ' 操作语句
        ' </Summary>
        Get
            If IsNothing(mClsExpandObject) Then
                Return mCommandText
            Else
                Return mClsExpandObject.CommandText
            End If
        End Get
        Set(ByVal value As String)
            If IsNothing(mClsExpandObject) Then
                mCommandText = value
            Else
                mClsExpandObject.CommandText = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks the connection, then ConnectionString, then CommandText. The first failure shows a
    ''' message and returns False, and each caller turns that into its own empty result: Nothing, 0
    ''' or False.
    ''' </summary>
    Private Function CheckPar() As Boolean
        ' <Summary>
        ' 检查参数设置
        ' </Summary>

        Dim bRet As Boolean = False
        If IsNothing(mP8Connection) Then
            ModPub.MsgBox("当前提供的数据库程序名无效或不支持该数据库 ! ", MsgBoxStyle.Exclamation, "")
            Return bRet
        End If

        If ConnectionString = "" Then
            ModPub.MsgBox("请先指定连接字符串[ConnectionString] ! ", MsgBoxStyle.Exclamation, "")
            Return bRet
        End If

        If CommandText = "" Then
            ModPub.MsgBox("请先指定操作语句[CommandText] ! ", MsgBoxStyle.Exclamation, "")
            Return bRet
        End If

        Return True
    End Function


    ''' <summary>
    ''' Unlike the other query methods, this leaves the connection open because the returned reader
    ''' needs it. Any later method that closes the connection in its Finally block, or DisposeCon,
    ''' ends the reader's use.
    ''' </summary>
    Public Function GetDataReader() As DbDataReader
        ' <Summary>
        ' 返回 DataReader
        ' </Summary>

        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetDataReader()
        GetDataReader = Nothing

        Try
            If CheckPar() = False Then
                GetDataReader = Nothing
                Exit Function
            End If


            ' The string is copied only while the connection is closed, because ADO.NET does not
            ' allow changing ConnectionString on an open connection.
            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand()
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            ' A CommandTimeout of 0 makes ADO.NET wait for the command without limit.
            mP8Command.CommandTimeout = 0

            '关闭先前的 DR
            If Not IsNothing(mP8DataReader) Then
                If Not mP8DataReader.IsClosed Then
                    mP8DataReader.Close()
                End If
            End If

            '创建数据读取器
            mP8DataReader = mP8Command.ExecuteReader()
            GetDataReader = mP8DataReader

        Catch ex As Exception
            ' Rethrows through Err with the original number, source and description, so callers
            ' see the failure rather than an empty result.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataSet from CommandText, then applies per-database re-encoding. The connection is
    ''' closed in Finally, so the returned DataSet is disconnected.
    ''' </summary>
    Public Function GetDataSet() As DataSet
        ' <Summary>
        ' 返回 DataSet
        ' </Summary>
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetDataSet()
        GetDataSet = Nothing
        Try
            '检查输入的参数
            If CheckPar() = False Then
                GetDataSet = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand()

            '创建DataAdapter对象
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandTimeout = 0 '禁止超时
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            ' FillSchema loads column types from the source, so string columns are typed String;
            ' OnConvertEncode and OnSybaseConvertEncode only convert columns of that type.
            mP8DataAdapter.FillSchema(mDataSet, SchemaType.Source)
            ' The keys are dropped so that Fill keeps every returned row.
            For Each tbl As DataTable In mDataSet.Tables
                tbl.PrimaryKey = Nothing
            Next
            mP8DataAdapter.Fill(mDataSet)

            ' AnyWhere detection: read the server charset. If it is not cp936, first try that
            ' charset, then iso-8859-1, by sending a test SELECT disguised in the candidate
            ' encoding and checking that the reply round-trips to the test literal. An empty
            ' result means OnConvertEncode changes nothing.
            If mDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                Dim stmpCharset As String = ""
                Dim senCodingStr As String = ""
                Dim sTestStr As String = ""

                '先识别数据库本身的编码，如果不是gbk，则自动转换
                mP8Command.CommandText = "Select db_property('charset')"
                stmpCharset = mP8Command.ExecuteScalar()

                If stmpCharset <> "cp936" Then
                    Try
                        If OnGetEncodName(stmpCharset) <> "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding(stmpCharset).GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding(stmpCharset).GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", stmpCharset, "")
                        End If
                    Catch ex As Exception
                        '发生异常，1、数据乱码  2、数据库编码参数错误
                        senCodingStr = ""
                    End Try

                    '获取方法2：
                    Try
                        If senCodingStr = "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", "iso-8859-1", "")
                        End If
                    Catch ex As Exception
                        senCodingStr = ""
                    End Try

                    clsComm.mEncoding = senCodingStr


                    mDataSet = OnConvertEncode(mDataSet, stmpCharset, senCodingStr)
                End If
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                ' Sybase results go through onChangeMessyCode cell by cell, using the same
                ' command, while the connection is still open.
                mDataSet = OnSybaseConvertEncode(mDataSet)
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
                ' Informix values are read as Latin-1 text and re-decoded as GB2312. Each non-null
                ' cell, whatever its column type, is passed as text; the column is made writable
                ' first, since FillSchema can mark source columns read-only.
                clsComm.mEncoding = "iso-8859-1"
                '匹配编码
                If Not mDataSet Is Nothing Then
                    For i As Integer = 0 To mDataSet.Tables.Count - 1
                        For j As Integer = 0 To mDataSet.Tables(i).Rows.Count - 1
                            For k As Integer = 0 To mDataSet.Tables(i).Columns.Count - 1
                                If Not IsDBNull(mDataSet.Tables(i).Rows(j)(k)) Then
                                    mDataSet.Tables(i).Columns(k).ReadOnly = False
                                    mDataSet.Tables(i).Rows(j)(k) = GetEncodingString(mDataSet.Tables(i).Rows(j)(k))
                                End If
                            Next
                        Next
                    Next

                End If

            End If

            GetDataSet = mDataSet

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' Runs on success, failure and the CheckPar early exit alike, closing the connection
            ' opened above.
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetDataSet but for a single DataTable, with the same Finally close and
    ''' re-encoding branches.
    ''' </summary>
    Public Function GetDataTable() As DataTable
        ' <Summary>
        ' 返回 DataTable
        ' </Summary>
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetDataTable()
        GetDataTable = Nothing
        Try
            '检查输入的参数
            If CheckPar() = False Then
                GetDataTable = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mDataTable = New DataTable
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand()

            '创建DataAdapter对象
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandTimeout = 0 '禁止超时
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.FillSchema(mDataTable, SchemaType.Source)
            ' Clearing the key loaded by FillSchema lets Fill keep every returned row instead of
            ' merging rows that share a key value.
            mDataTable.PrimaryKey = Nothing
            mP8DataAdapter.Fill(mDataTable)

            If mDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                Dim stmpCharset As String = ""
                Dim senCodingStr As String = ""
                Dim sTestStr As String = ""

                '先识别数据库本身的编码，如果不是gbk，则自动转换
                mP8Command.CommandText = "Select db_property('charset')"
                ' A DBNull charset becomes "", which differs from cp936, so detection still runs
                ' and the scalar query is executed a second time to get a non-null value.
                stmpCharset = IIf(mP8Command.ExecuteScalar Is DBNull.Value, "", mP8Command.ExecuteScalar)

                If stmpCharset <> "cp936" Then
                    Try
                        If OnGetEncodName(stmpCharset) <> "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding(stmpCharset).GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding(stmpCharset).GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", stmpCharset, "")
                        End If
                    Catch ex As Exception
                        senCodingStr = ""
                    End Try

                    '获取方法2：
                    Try
                        If senCodingStr = "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", "iso-8859-1", "")
                        End If
                    Catch ex As Exception
                        senCodingStr = ""
                    End Try


                    clsComm.mEncoding = senCodingStr
                    mDataTable = OnConvertEncode(mDataTable, stmpCharset, senCodingStr)
                End If
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                mDataTable = OnSybaseConvertEncode(mDataTable)
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
                clsComm.mEncoding = "iso-8859-1"

                '匹配编码
                If Not mDataTable Is Nothing Then

                    For j As Integer = 0 To mDataTable.Rows.Count - 1
                        For k As Integer = 0 To mDataTable.Columns.Count - 1
                            If Not IsDBNull(mDataTable.Rows(j)(k)) Then
                                mDataTable.Columns(k).ReadOnly = False
                                mDataTable.Rows(j)(k) = GetEncodingString(mDataTable.Rows(j)(k))
                            End If
                        Next
                    Next

                End If
            End If

            GetDataTable = mDataTable

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the count ExecuteNonQuery reports, which ADO.NET gives as -1 for statements that
    ''' change no rows such as SELECT. It returns 0 when CheckPar fails and rethrows other errors.
    ''' </summary>
    Public Function GetRowCount() As Integer
        ' <Summary>
        ' 执行命令
        ' </Summary>
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetRowCount()

        GetRowCount = -1
        Try
            If CheckPar() = False Then
                GetRowCount = 0
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand()
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            GetRowCount = mP8Command.ExecuteNonQuery()

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row via ExecuteScalar, then re-encodes it like the
    ''' table methods. For AnyWhere a cp936 server returns at once, and Finally still closes the
    ''' connection.
    ''' </summary>
    Public Function GetValue() As Object
        ' <Summary>
        ' 返回 检索的值
        ' </Summary>
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetValue()

        GetValue = Nothing

        Try
            If CheckPar() = False Then
                GetValue = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand()
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            GetValue = mP8Command.ExecuteScalar()

            '转码处理
            If mDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                Dim stmpCharset As String = ""
                Dim senCodingStr As String = ""
                Dim sTestStr As String = ""

                '先识别数据库本身的编码，如果不是gbk，则自动转换
                mP8Command.CommandText = "Select db_property('charset')"
                stmpCharset = mP8Command.ExecuteScalar()

                If stmpCharset = "cp936" Then
                    Return GetValue
                Else
                    Try
                        If OnGetEncodName(stmpCharset) <> "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding(stmpCharset).GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding(stmpCharset).GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", stmpCharset, "")
                        End If
                    Catch ex As Exception
                        senCodingStr = ""
                    End Try

                    '获取方法2：
                    Try
                        If senCodingStr = "" Then
                            mP8Command.CommandText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                            sTestStr = mP8Command.ExecuteScalar()
                            sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(sTestStr))

                            '匹配编码
                            senCodingStr = IIf(UCase(sTestStr) = "测试编码", "iso-8859-1", "")
                        End If
                    Catch ex As Exception
                        senCodingStr = ""
                    End Try

                    clsComm.mEncoding = senCodingStr


                    GetValue = OnConvertEncode(GetValue, stmpCharset, senCodingStr)
                End If
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                GetValue = OnSybaseConvertEncode(GetValue)
            ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
                clsComm.mEncoding = "iso-8859-1"
                '匹配编码
                If GetValue <> "" Then
                    GetValue = GetEncodingString(GetValue)
                End If

            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of every row of the first table as an ArrayList. The list is empty
    ''' when there are no rows and Nothing when CheckPar fails.
    ''' </summary>
    Public Function GetValues() As ArrayList
        Dim iCount As Integer
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetValues()
        Dim mStringArray As New ArrayList
        GetValues = mStringArray

        Try
            If CheckPar() = False Then
                GetValues = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand()

            '创建DataAdapter对象
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.SelectCommand.CommandTimeout = 0 '禁止超时

            ' No FillSchema here, so column types come from what Fill infers; the encoding
            ' branches below still run only when at least one row came back.
            mP8DataAdapter.Fill(mDataSet)

            If Not IsNothing(mDataSet) AndAlso mDataSet.Tables.Count <> 0 AndAlso mDataSet.Tables(0).Rows.Count <> 0 Then
                If mDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    Dim stmpCharset As String = ""
                    Dim senCodingStr As String = ""
                    Dim sTestStr As String = ""

                    '先识别数据库本身的编码，如果不是gbk，则自动转换
                    mP8Command.CommandText = "Select db_property('charset')"
                    stmpCharset = mP8Command.ExecuteScalar()

                    If stmpCharset <> "cp936" Then
                        Try
                            If OnGetEncodName(stmpCharset) <> "" Then
                                mP8Command.CommandText = System.Text.Encoding.GetEncoding(stmpCharset).GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                                sTestStr = mP8Command.ExecuteScalar()
                                sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding(stmpCharset).GetBytes(sTestStr))

                                '匹配编码
                                senCodingStr = IIf(UCase(sTestStr) = "测试编码", stmpCharset, "")
                            End If
                        Catch ex As Exception
                            '发生异常，1、数据乱码  2、数据库编码参数错误
                            senCodingStr = ""
                        End Try

                        '获取方法2：
                        Try
                            If senCodingStr = "" Then
                                mP8Command.CommandText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(System.Text.Encoding.Default.GetBytes("Select '测试编码'"))
                                sTestStr = mP8Command.ExecuteScalar()
                                sTestStr = System.Text.Encoding.Default.GetString(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(sTestStr))

                                '匹配编码
                                senCodingStr = IIf(UCase(sTestStr) = "测试编码", "iso-8859-1", "")
                            End If
                        Catch ex As Exception
                            senCodingStr = ""
                        End Try

                        clsComm.mEncoding = senCodingStr
                        mDataSet = OnConvertEncode(mDataSet, stmpCharset, senCodingStr)
                    End If
                ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                    mDataSet = OnSybaseConvertEncode(mDataSet)
                ElseIf mDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
                    clsComm.mEncoding = "iso-8859-1"
                    '匹配编码
                    If Not mDataSet Is Nothing Then
                        For i As Integer = 0 To mDataSet.Tables.Count - 1
                            For j As Integer = 0 To mDataSet.Tables(i).Rows.Count - 1
                                For k As Integer = 0 To mDataSet.Tables(i).Columns.Count - 1
                                    If Not IsDBNull(mDataSet.Tables(i).Rows(j)(k)) Then
                                        mDataSet.Tables(i).Rows(j)(k) = GetEncodingString(mDataSet.Tables(i).Rows(j)(k))
                                    End If
                                Next
                            Next
                        Next

                    End If
                End If

                ' Only column 0 of table 0 is collected, after any re-encoding has replaced
                ' mDataSet.
                For iCount = 0 To mDataSet.Tables(0).Rows.Count - 1
                    mStringArray.Add(mDataSet.Tables(0).Rows(iCount).Item(0))
                Next

            End If

            GetValues = mStringArray

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable from the first two columns of each row, keyed by column 0. On duplicate
    ''' keys the first row wins. The expand object is asked for GetHashTable instead.
    ''' </summary>
    Private Function GetOraTns() As Hashtable
        Dim iCount As Integer
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.GetHashTable()

        Dim mHashTable As New Hashtable
        GetOraTns = mHashTable

        Try
            If CheckPar() = False Then
                GetOraTns = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand()

            '创建DataAdapter对象
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.SelectCommand.CommandTimeout = 0 '禁止超时

            mP8DataAdapter.Fill(mDataSet)

            If Not IsNothing(mDataSet) AndAlso mDataSet.Tables.Count <> 0 AndAlso mDataSet.Tables(0).Rows.Count <> 0 Then
                For iCount = 0 To mDataSet.Tables(0).Rows.Count - 1
                    If Not mHashTable.Contains(mDataSet.Tables(0).Rows(iCount).Item(0)) Then
                        mHashTable.Add(mDataSet.Tables(0).Rows(iCount).Item(0), mDataSet.Tables(0).Rows(iCount).Item(1))
                    End If
                Next

            End If

            GetOraTns = mHashTable

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                ' When the connection is open, the adapter, command and connection are disposed as
                ' well as closed, so this client's local connection object is finished after the
                ' call.
                mP8DataAdapter.Dispose()
                mP8Command.Dispose()
                mP8Connection.Close()
                mP8Connection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Judges CommandText by executing it with ExecuteScalar. It returns True when no exception
    ''' occurs and False otherwise, without a message. A statement that changes data does take
    ''' effect.
    ''' </summary>
    Public Function CheckSQL() As Boolean
        ' <Summary>
        ' 执行判断
        ' </Summary>
        CheckSQL = False
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.CheckSQL()
        Try
            If CheckPar() = False Then
                CheckSQL = False
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand()
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            mP8Command.ExecuteScalar()
            CheckSQL = True
        Catch ex As Exception
            CheckSQL = False
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs CommandText with ExecuteNonQuery. It returns "" on success, the exception message on
    ''' failure, and Nothing when CheckPar fails, so callers can tell the three cases apart.
    ''' </summary>
    Public Function Exec() As String
        ' <Summary>
        ' 执行命令
        ' </Summary>
        If Not IsNothing(mClsExpandObject) Then Return mClsExpandObject.Exec()
        Try
            Exec = ""
            If CheckPar() = False Then
                Exec = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                '打开联接
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand()
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0 '禁止超时

            mP8Command.ExecuteNonQuery()

        Catch ex As Exception
            Exec = ex.Message
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Each non-null String cell, or the scalar, is turned into bytes in sConvCharset and decoded
    ''' with the default code page. With a double-byte default such as GBK, two Latin-1 characters
    ''' forming one GBK pair become one character. An empty sConvCharset leaves values unchanged.
    ''' </summary>
    Private Function OnConvertEncode(ByVal o As Object, ByVal sCharset As String, ByVal sConvCharset As String) As Object
        Dim i As Integer, j As Integer
        If o Is Nothing Then Return o
        If o.GetType() Is GetType(DataTable) Then
            For i = 0 To o.Rows.Count - 1
                For j = 0 To o.Columns.Count - 1
                    If o.Columns(j).DataType Is GetType(String) And Not IsDBNull(o.Rows(i).Item(j)) AndAlso sConvCharset <> "" Then
                        o.Rows(i).Item(j) = System.Text.Encoding.GetEncoding(System.Text.Encoding.Default.BodyName).GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o.Rows(i).Item(j)))
                    End If
                Next
            Next
            ' AcceptChanges marks the rewritten rows Unchanged, so the conversion is not seen as
            ' user edits by later updates.
            o.AcceptChanges()
        ElseIf o.GetType() Is GetType(DataSet) Then
            Dim iTable As Integer
            For iTable = 0 To o.Tables.Count - 1
                For i = 0 To o.Tables(iTable).Rows.Count - 1
                    For j = 0 To o.Tables(iTable).Columns.Count - 1
                        If o.Tables(iTable).Columns(j).DataType Is GetType(String) And Not IsDBNull(o.Tables(iTable).Rows(i).Item(j)) AndAlso sConvCharset <> "" Then
                            o.Tables(iTable).Rows(i).Item(j) = System.Text.Encoding.GetEncoding(System.Text.Encoding.Default.BodyName).GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o.Tables(iTable).Rows(i).Item(j)))
                        End If
                    Next
                Next
            Next
            o.AcceptChanges()
        Else
            If (IsDBNull(o) OrElse sConvCharset = "") Then
                '无需处理
            Else
                o = System.Text.Encoding.GetEncoding(System.Text.Encoding.Default.BodyName).GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o))
            End If
        End If
        Return o
    End Function

    ''' <summary>
    ''' Reads the Sybase server's default character set from sp_configure. Unless it is empty, "171"
    ''' or "190", it runs every string value through onChangeMessyCode and then records the winning
    ''' candidate encoding in clsComm.mEncoding.
    ''' </summary>
    Private Function OnSybaseConvertEncode(ByVal o As Object) As Object
        Dim i As Integer, j As Integer
        Dim lMaxCount As Long
        Dim sDefaultDBCharacter As String = ""

        Dim mRd As Object

        lMaxCount = 0
        mRd = Nothing

        ' 读取 sybase server 所用的默认字符集
        mP8Command.CommandText = "sp_configure ""default character set"""


        mRd = mP8Command.ExecuteReader

        While (mRd.Read())
            For j = 0 To mRd.FieldCount - 1
                ' Only the column whose header trims to "RUN VALUE" is read; if several rows
                ' match, the last one's value is kept.
                If UCase(Trim(mRd.GetName(j))) = "RUN VALUE" Then
                    sDefaultDBCharacter = Trim(mRd.GetValue(j))

                    Exit For
                End If
            Next
        End While

        mRd.Close()

        mRd = Nothing

        If (sDefaultDBCharacter = "" Or sDefaultDBCharacter = "171" Or sDefaultDBCharacter = "190") Then
            Return o
        End If

        ' A fresh dictionary per call resets the hit counts, so each result set chooses its
        ' encoding from its own values.
        dictCount = New Dictionary(Of String, Object)
        dictCount("Charsets") = "iso-8859-1|cp850"

        If o Is Nothing Then Return o
        If (o.GetType() Is GetType(DataTable)) Then
            Dim iRows As Integer, iColumns As Integer
            For iRows = 0 To o.Rows.Count - 1
                For iColumns = 0 To o.Columns.Count - 1
                    If o.Columns(iColumns).DataType Is GetType(String) And Not IsDBNull(o.Rows(iRows).Item(iColumns)) Then
                        o.Columns(iColumns).ReadOnly = False
                        o.Rows(iRows).Item(iColumns) = onChangeMessyCode(CStr(o.Rows(iRows).Item(iColumns)))
                    End If
                Next
            Next
            o.AcceptChanges()
        ElseIf (o.GetType() Is GetType(DataSet)) Then
            Dim iTable As Integer, iRow As Integer, iColumn As Integer
            For iTable = 0 To o.Tables.Count - 1
                For iRow = 0 To o.Tables(iTable).Rows.Count - 1
                    For iColumn = 0 To o.Tables(iTable).Columns.Count - 1
                        If o.Tables(iTable).Columns(iColumn).DataType Is GetType(String) And Not IsDBNull(o.Tables(iTable).Rows(iRow).Item(iColumn)) Then
                            o.Tables(iTable).Columns(iColumn).ReadOnly = False
                            o.Tables(iTable).Rows(iRow).Item(iColumn) = onChangeMessyCode(CStr(o.Tables(iTable).Rows(iRow).Item(iColumn)))
                        End If
                    Next
                Next
            Next
            o.AcceptChanges()
        Else
            If Not IsDBNull(o) Then
                o = onChangeMessyCode(CStr(o))
            End If
        End If

        Dim dictCharsets As Object

        dictCharsets = Split(CStr(dictCount.Item("Charsets")), "|")

        ' Picks the candidate with the highest hit count; the comparison is strictly greater, so
        ' on a tie the earlier one in the list wins. For example, iso-8859-1 with 3 hits and cp850
        ' with 5 makes cp850 the DefaultCharset.
        For i = 0 To UBound(dictCharsets)
            If dictCount.ContainsKey(dictCharsets(i)) Then
                If dictCount(dictCharsets(i)) > lMaxCount Then
                    lMaxCount = CLng(dictCount(dictCharsets(i)))
                    dictCount("DefaultCharset") = dictCharsets(i)
                End If
            End If
        Next

        If dictCount.ContainsKey("DefaultCharset") Then
            clsComm.mEncoding = dictCount.Item("DefaultCharset")
        End If

        Return o
    End Function


    'Sybase非UTF-8库，执行后，可能存在乱码；此函数用于处理乱码
    Public Function onChangeMessyCode(ByVal strData As String) As String
        ' Needs dictCount set by OnSybaseConvertEncode. If it is missing, the exception is
        ' swallowed and the input comes back unchanged.
        onChangeMessyCode = strData

        If Trim(strData) = "" Then
            Return onChangeMessyCode
        End If

        Dim sStrPrefix As String, sStrMidfix As String
        sStrPrefix = ""
        sStrMidfix = ""

        ' regUTF8 accepts text made only of common CJK ideographs, ASCII letters, numerals,
        ' whitespace and ASCII or full-width punctuation. onlyStr accepts plain ASCII words,
        ' digits and a few symbols.
        Dim regUTF8 As RegularExpressions.Regex = New RegularExpressions.Regex("^[\u4E00-\u9FA5a-zA-Z\p{N}\n\r\t\ ~`·!！@#＃$￥%％^…&*()（）_—\-+={}\[\]｛｝【】:：;；'""‘’|\\、<>《》,，.。?/、〔〕－]+$")
        Dim onlyStr As RegularExpressions.Regex = New RegularExpressions.Regex("^[a-zA-Z0-9_.,，\-+=*/]+$")

        Dim dictCharsets As Object
        Try
            Dim i As Integer
            dictCharsets = Split(CStr(dictCount.Item("Charsets")), "|")
            ' Once any candidate has been accepted at least 10 times, it becomes the
            ' DefaultCharset for the rest of this result set.
            If Not dictCount.ContainsKey("DefaultCharset") Then

                For i = 0 To UBound(dictCharsets)
                    If dictCount.ContainsKey(dictCharsets(i)) Then
                        If dictCount(dictCharsets(i)) >= 10 Then
                            dictCount("DefaultCharset") = dictCharsets(i)
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Before a default exists, text that already looks readable is returned as is. After
            ' that, even plain ASCII is converted; its bytes are unchanged by the round-trip, but
            ' each one still adds a hit to the default.
            If (regUTF8.IsMatch(Trim(strData)) Or onlyStr.IsMatch(Trim(strData))) And Not dictCount.ContainsKey("DefaultCharset") Then
                onChangeMessyCode = strData
                Exit Function
            Else
                ' With a default chosen, every pass uses that same charset, so only the first pass
                ' can differ from the rest.
                For i = 0 To UBound(dictCharsets)
                    '默认字符集处理乱码
                    If dictCount.ContainsKey("DefaultCharset") Then
                        sStrPrefix = dictCount("DefaultCharset")
                    Else
                        sStrPrefix = dictCharsets(i)
                    End If

                    ' Rereads the string's bytes in the candidate charset as GBK, so an
                    ' N-character single-byte string made of GBK pairs becomes about N/2 Chinese
                    ' characters.
                    sStrMidfix = System.Text.Encoding.GetEncoding("gbk").GetString(System.Text.Encoding.GetEncoding(sStrPrefix).GetBytes(strData))

                    ' A result is accepted only if it matches regUTF8 and has at most one '?', the
                    ' mark left by bytes GBK cannot map. Acceptance adds a hit for that charset;
                    ' if no candidate is accepted, the original string is returned.
                    If regUTF8.IsMatch(Trim(sStrMidfix)) And System.Text.RegularExpressions.Regex.Matches(sStrMidfix, "\?").Count <= 1 Then
                        If Not dictCount.ContainsKey(sStrPrefix) Then
                            dictCount(sStrPrefix) = 0
                        End If
                        dictCount.Item(sStrPrefix) += 1
                        onChangeMessyCode = sStrMidfix
                        Exit For
                    End If

                Next
            End If
        Catch ex As Exception

        Finally
            dictCharsets = Nothing
            regUTF8 = Nothing
            onlyStr = Nothing
        End Try


    End Function

    ' 获取解码格式名称 
    Private Function OnGetEncodName(ByVal sCharset As String) As String
        ' Any charset name GetEncoding rejects jumps to L0 and returns "". Callers only test the
        ' result against "".
        On Error GoTo L0
        Return System.Text.Encoding.GetEncoding(sCharset).BodyName
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Calls DisposeCon on the expand object if present, then closes the local connection if open.
    ''' Both steps run when both exist, and the connection is closed but not disposed.
    ''' </summary>
    Public Sub DisposeCon()
        ' <Summary>
        ' 释放连接
        ' </Summary>
        Try
            If Not IsNothing(mClsExpandObject) Then mClsExpandObject.DisposeCon()

            If mP8Connection Is Nothing Then Exit Sub
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Takes each character as one Latin-1 byte, converts those bytes from GB2312 to UTF-16 and
    ''' builds the string. For example, four Latin-1 characters holding two GB2312 double-byte codes
    ''' become two Chinese characters.
    ''' </summary>
    Public Function GetEncodingString(ByVal srcString As String) As String
        Dim iso_8859_1 As Encoding = Encoding.GetEncoding("iso-8859-1")
        Dim gb2312 As Encoding = Encoding.GetEncoding("gb2312")
        Dim unicode As Encoding = Encoding.Unicode

        Dim bSource As Byte() = iso_8859_1.GetBytes(srcString)
        Dim bdest As Byte() = Encoding.Convert(gb2312, unicode, bSource)
        ' The array is sized from GetCharCount, so GetChars fills it exactly and the new string
        ' has no trailing padding.
        Dim ichars(unicode.GetCharCount(bdest, 0, bdest.Length) - 1) As Char
        unicode.GetChars(bdest, 0, bdest.Length, ichars, 0)
        Return New String(ichars)

    End Function

End Class
