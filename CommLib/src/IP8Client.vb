Imports System.Data.Common
''' <summary>
''' This is built on System.Data.Common base types, so one contract covers several providers.
''' CurDataBaseType tells which one is in use.
''' </summary>
Public Interface IP8Client
    ''' <summary>
    ''' 获取当前数据库类型
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CurDataBaseType() As DBExpand.eDataBaseType
    ''' <summary>
    ''' This is typed Object, so callers must cast it to the concrete type they expect.
    ''' </summary>
    Property ExpandObject() As Object  '扩展对象 例如ServerInfo,RoleUser,AssetCardClient...

    Property P8Connection() As DbConnection

    ''' <summary>
    ''' 命令
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property P8Command() As DbCommand

    ''' <summary>
    ''' 数据阅读器
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property P8DataReader() As DbDataReader
    ''' <summary>
    ''' 数据查询
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property P8DataAdapter() As DbDataAdapter

    Property P8Transaction() As DbTransaction

    Function GetDataReader() As DbDataReader
    ''' <summary>
    ''' 获得每个SQL语句取回的数据集 按SQL先后顺序比如第一个SQL返回的数据集索引是0,
    ''' 第二个SQL就是1
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetDataSet() As DataSet
    Function GetDataTable() As DataTable
    Function GetRowCount() As Integer
    Function GetValue() As Object
    Function GetValues() As ArrayList
    Property ConnectionString() As String
    Property CommandText() As String
    Function CheckSQL() As Boolean
    ''' <summary>
    ''' Failure comes back as text rather than an exception. An empty string means success.
    ''' </summary>
    Function Exec() As String '返回执行结果 成功:"" 如果出错返回错误内容
    Sub DisposeCon()
End Interface
