' Stand-in for ADO (the COM classes ADODB.Connection and ADODB.Recordset, with their Fields and
' Field), which can't be had here. The statements go, as given, to the ADO.NET provider that
' DbProviderFactories registers for the connection string's OLE DB provider (the database stand-in,
' stubs/DbStandIn): no Provider or MSDASQL -> System.Data.Odbc, OraOLEDB/MSDAORA ->
' Oracle.DataAccess.Client, ASE OLE DB -> Sybase.Data.AseClient, any other -> System.Data.OleDb.
' A recordset holds all its rows (the client-side static cursor the callers ask for).
' Members: those the callers use (CommLib clsAdoCon, p8Form frmConn and the collectors'
' CreateObject("ADODB.*") sites).
Imports System.Data.Common
Imports System.Runtime.InteropServices

<ProgId("ADODB.Connection")>
Public Class AdoConnection
    Private mConnectionString As String = ""
    Private mConnection As DbConnection

    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            mConnectionString = value & ""
        End Set
    End Property

    ''' <summary>2 = adUseServer, 3 = adUseClient; 每个记录集都取回全部行, 两者一样。</summary>
    Public Property CursorLocation() As Integer = 2

    ''' <summary>语句的超时秒数 (0 = 不限), 交给提供程序的命令。</summary>
    Public Property CommandTimeout() As Integer = 30

    ''' <summary>0 = adStateClosed, 1 = adStateOpen.</summary>
    Public ReadOnly Property State() As Integer
        Get
            If mConnection IsNot Nothing AndAlso mConnection.State = ConnectionState.Open Then Return 1
            Return 0
        End Get
    End Property

    Public Sub Open(Optional ByVal ConnectionString As String = "")
        If ConnectionString <> "" Then mConnectionString = ConnectionString
        Dim sConn As String = mConnectionString
        Dim f As DbProviderFactory = DbProviderFactories.GetFactory(xInvariantName(sConn))
        mConnection = f.CreateConnection()
        mConnection.ConnectionString = sConn
        mConnection.Open()
    End Sub

    Public Sub Close()
        If mConnection IsNot Nothing Then mConnection.Close()
        mConnection = Nothing
    End Sub

    ''' <summary>执行语句; 有结果集时返回打开的记录集, 否则返回关闭的记录集。RecordsAffected 为受影响的行数。</summary>
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As AdoRecordset
        Dim rs As New AdoRecordset
        Using cmd As DbCommand = xCommand(CommandText)
            Using r As DbDataReader = cmd.ExecuteReader()
                If r.FieldCount > 0 Then rs.xLoad(r)
                RecordsAffected = r.RecordsAffected
            End Using
        End Using
        Return rs
    End Function

    ''' <summary>
    ''' 只有 adSchemaTables (20): 提供程序 GetSchema("Tables"/"Views") 中的表与视图,
    ''' 按 OLE DB 的规定以 TABLE_TYPE、TABLE_CATALOG、TABLE_SCHEMA、TABLE_NAME 排序。
    ''' </summary>
    Public Function OpenSchema(ByVal QueryType As Integer) As AdoRecordset
        If QueryType <> 20 Then Throw New NotSupportedException("OpenSchema " & QueryType)
        Dim dt As New DataTable("Tables")
        For Each sCol As String In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
            dt.Columns.Add(sCol, GetType(String))
        Next
        For Each sCollection As String In {"Tables", "Views"}
            Dim dtSchema As DataTable = mConnection.GetSchema(sCollection)
            For Each row As DataRow In dtSchema.Rows
                Dim sType As String = "VIEW"
                If sCollection = "Tables" Then sType = UCase(Replace(row("TABLE_TYPE") & "", "_", " "))
                If sType = "BASE TABLE" Then sType = "TABLE"
                dt.Rows.Add(row("TABLE_CATALOG") & "", row("TABLE_SCHEMA") & "", row("TABLE_NAME") & "", sType)
            Next
        Next
        dt.DefaultView.Sort = "TABLE_TYPE, TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME"
        Dim rs As New AdoRecordset
        rs.xLoad(dt.DefaultView.ToTable())
        Return rs
    End Function

    Friend Function xCommand(ByVal sSql As String) As DbCommand
        If State <> 1 Then Throw New InvalidOperationException("连接未打开 (ADODB.Connection)")
        Dim cmd As DbCommand = mConnection.CreateCommand()
        cmd.CommandText = sSql
        cmd.CommandTimeout = CommandTimeout
        Return cmd
    End Function

    ' OLE DB 提供程序 -> ADO.NET 提供程序的固定名称; MSDASQL (ADO 的缺省) 的串改成 ODBC 的写法
    Private Shared Function xInvariantName(ByRef sConn As String) As String
        Dim b As New DbConnectionStringBuilder()
        b.ConnectionString = sConn
        Dim sProvider As String = If(b.ContainsKey("Provider"), UCase(CStr(b("Provider"))), "")
        If sProvider.StartsWith("ORAOLEDB") OrElse sProvider.StartsWith("MSDAORA") Then Return "Oracle.DataAccess.Client"
        If sProvider.StartsWith("ASEOLEDB") OrElse sProvider.StartsWith("SYBASE.ASEOLEDB") Then Return "Sybase.Data.AseClient"
        If sProvider <> "" AndAlso Not sProvider.StartsWith("MSDASQL") Then Return "System.Data.OleDb"
        b.Remove("Provider")
        For Each arrKey() As String In {New String() {"Data Source", "DSN"}, New String() {"User ID", "UID"}, New String() {"Password", "PWD"}}
            If b.ContainsKey(arrKey(0)) Then b(arrKey(1)) = b(arrKey(0)) : b.Remove(arrKey(0))
        Next
        sConn = b.ConnectionString
        Return "System.Data.Odbc"
    End Function
End Class

<ProgId("ADODB.Recordset")>
Public Class AdoRecordset
    Private mView As DataView
    Private mNames As New List(Of String)
    Private mPos As Integer
    Private mFields As AdoFields
    Private mOwnConnection As AdoConnection

    ''' <summary>记录集的游标位置; 取回全部行, 与连接的设置一样不影响结果。</summary>
    Public Property CursorLocation() As Integer = 2

    ''' <summary>0 = adStateClosed, 1 = adStateOpen.</summary>
    Public ReadOnly Property State() As Integer
        Get
            If mView Is Nothing Then Return 0
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' 打开查询: ActiveConnection 是 ADODB.Connection 或连接串 (此时自己打开一个连接, Close 时关闭)。
    ''' 游标类型与锁类型 (3 静态, 1 只读) 即此处的做法。
    ''' </summary>
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Object, Optional ByVal CursorType As Integer = -1, Optional ByVal LockType As Integer = -1, Optional ByVal Options As Integer = -1)
        Dim cn As AdoConnection = TryCast(ActiveConnection, AdoConnection)
        If cn Is Nothing Then
            cn = New AdoConnection
            cn.Open(CStr(ActiveConnection))
            mOwnConnection = cn
        End If
        Try
            Using cmd As DbCommand = cn.xCommand(Source)
                Using r As DbDataReader = cmd.ExecuteReader()
                    xLoad(r)
                End Using
            End Using
        Catch
            Close()
            Throw
        End Try
    End Sub

    Public Sub Close()
        mView = Nothing
        If mOwnConnection IsNot Nothing Then mOwnConnection.Close()
        mOwnConnection = Nothing
    End Sub

    Friend Sub xLoad(ByVal r As DbDataReader)
        Dim dt As New DataTable
        mNames.Clear()
        For i As Integer = 0 To r.FieldCount - 1
            mNames.Add(r.GetName(i))
            ' 没有列名或列名重复的列在表里另起名 (Field.Name 仍是提供程序给的名称)
            dt.Columns.Add(If(r.GetName(i) = "" OrElse dt.Columns.Contains(r.GetName(i)), "Column" & i + 1, r.GetName(i)), GetType(Object))
        Next
        While r.Read()
            Dim arrValues(r.FieldCount - 1) As Object
            r.GetValues(arrValues)
            dt.Rows.Add(arrValues)
        End While
        xSetView(dt)
    End Sub

    Friend Sub xLoad(ByVal dt As DataTable)
        mNames.Clear()
        For Each c As DataColumn In dt.Columns
            mNames.Add(c.ColumnName)
        Next
        xSetView(dt)
    End Sub

    Private Sub xSetView(ByVal dt As DataTable)
        mView = New DataView(dt)
        mFields = New AdoFields(Me)
        mPos = 0
    End Sub

    ''' <summary>Filter: 条件串 (如 "TABLE_TYPE = 'TABLE'"), 空串或 0 为不筛选; 设置后回到第一行。</summary>
    Public Property Filter() As Object
        Get
            Return mView.RowFilter
        End Get
        Set(ByVal value As Object)
            mView.RowFilter = If(TypeOf value Is String, CStr(value), "")
            mPos = 0
        End Set
    End Property

    Public ReadOnly Property RecordCount() As Integer
        Get
            Return mView.Count
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return mPos >= mView.Count
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            Return mView.Count = 0
        End Get
    End Property

    ''' <summary>当前行的序号 (从 1 起); 设置即移到该行。</summary>
    Public Property AbsolutePosition() As Integer
        Get
            Return mPos + 1
        End Get
        Set(ByVal value As Integer)
            If value < 1 OrElse value > mView.Count Then Throw New ArgumentOutOfRangeException("AbsolutePosition", value, "记录位置超出范围")
            mPos = value - 1
        End Set
    End Property

    Public Sub MoveFirst()
        mPos = 0
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("BOF 或 EOF 中有一个为真, 或者当前记录已被删除")
        mPos += 1
    End Sub

    Public ReadOnly Property Fields() As AdoFields
        Get
            Return mFields
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As AdoField
        Get
            Return mFields(Index)
        End Get
    End Property

    ''' <summary>从当前行到末尾的各行, 二维数组 (字段, 行); 之后位于 EOF。</summary>
    Public Function GetRows() As Object
        Dim iRows As Integer = Math.Max(mView.Count - mPos, 0)
        Dim v(mNames.Count - 1, iRows - 1) As Object
        For iRow As Integer = 0 To iRows - 1
            For iCol As Integer = 0 To mNames.Count - 1
                v(iCol, iRow) = mView(mPos + iRow)(iCol)
            Next
        Next
        mPos = mView.Count
        Return v
    End Function

    Friend ReadOnly Property xNames() As List(Of String)
        Get
            Return mNames
        End Get
    End Property

    Friend Function xValue(ByVal iCol As Integer) As Object
        If EOF Then Throw New InvalidOperationException("BOF 或 EOF 中有一个为真, 或者当前记录已被删除")
        Return mView(mPos)(iCol)
    End Function
End Class

Public Class AdoFields
    Private mRecordset As AdoRecordset

    Friend Sub New(ByVal rs As AdoRecordset)
        mRecordset = rs
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mRecordset.xNames.Count
        End Get
    End Property

    ''' <summary>按序号 (从 0 起) 或字段名 (不分大小写) 取字段。</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As AdoField
        Get
            Dim i As Integer
            If TypeOf Index Is String Then
                i = mRecordset.xNames.FindIndex(Function(s) String.Compare(s, CStr(Index), True) = 0)
            Else
                i = CInt(Index)
            End If
            If i < 0 OrElse i >= Count Then Throw New IndexOutOfRangeException("集合中找不到与请求的名称或序号对应的项: " & CStr(Index))
            Return New AdoField(mRecordset, i)
        End Get
    End Property
End Class

''' <summary>
''' 当前行的一个字段。Value 是它的缺省属性: 作为值参与转换与格式化时 (CStr(rs(0))、Format(rs(0), "00")、
''' xFormat(rs("type"))), 用的就是 Value, 与 ADO 一样。
''' </summary>
Public Class AdoField
    Implements IConvertible, IFormattable
    Private mRecordset As AdoRecordset
    Private mIndex As Integer

    Friend Sub New(ByVal rs As AdoRecordset, ByVal i As Integer)
        mRecordset = rs
        mIndex = i
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mRecordset.xNames(mIndex)
        End Get
    End Property

    Public ReadOnly Property Value() As Object
        Get
            Return mRecordset.xValue(mIndex)
        End Get
    End Property

    Private ReadOnly Property xConvertible() As IConvertible
        Get
            Return CType(Value, IConvertible)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Convert.ToString(Value)
    End Function

    Public Overloads Function ToString(ByVal format As String, ByVal provider As IFormatProvider) As String Implements IFormattable.ToString
        If TypeOf Value Is IFormattable Then Return CType(Value, IFormattable).ToString(format, provider)
        Return Convert.ToString(Value, provider)
    End Function

    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        Return Convert.GetTypeCode(Value)
    End Function
    Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return xConvertible.ToBoolean(provider)
    End Function
    Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
        Return xConvertible.ToChar(provider)
    End Function
    Public Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return xConvertible.ToSByte(provider)
    End Function
    Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return xConvertible.ToByte(provider)
    End Function
    Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return xConvertible.ToInt16(provider)
    End Function
    Public Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return xConvertible.ToUInt16(provider)
    End Function
    Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return xConvertible.ToInt32(provider)
    End Function
    Public Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return xConvertible.ToUInt32(provider)
    End Function
    Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return xConvertible.ToInt64(provider)
    End Function
    Public Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        Return xConvertible.ToUInt64(provider)
    End Function
    Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return xConvertible.ToSingle(provider)
    End Function
    Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return xConvertible.ToDouble(provider)
    End Function
    Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return xConvertible.ToDecimal(provider)
    End Function
    Public Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
        Return xConvertible.ToDateTime(provider)
    End Function
    Public Overloads Function ToString(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
        Return xConvertible.ToString(provider)
    End Function
    Public Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
        Return xConvertible.ToType(conversionType, provider)
    End Function
End Class
