' Stand-in for the ADO.NET provider factories that can't be had here: System.Data.OleDb (SQL Server,
' Access, Excel, text, FoxPro, Paradox, InterBase through OLE DB), Oracle.DataAccess.Client, Dm and
' System.Data.Odbc (SQL Anywhere, DB2, dBase, Informix drivers); Sybase.Data.AseClient is
' stubs/Sybase.Data.AseClient, on this base. The test and run configuration registers them under
' those invariant names (stubs/App.exe.config, tests/App.config). The SQL goes to SQLite through
' Mono.Data.Sqlite, read as each engine reads it (StandInSql); StandInSource says which SQLite file
' a connection string names.
Imports System.Data.Common
Imports Mono.Data.Sqlite

''' <summary>
''' 数据库方言: 决定附加哪些属主 (dbo / 登录用户) 以及服务器自带的系统对象。
''' </summary>
Public Enum eStandInDialect
    OleDb
    Oracle
    Ase
    Dm
    Odbc
End Enum

''' <summary>Stand-in of System.Data.OleDb.OleDbFactory.</summary>
Public Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory(eStandInDialect.OleDb)

    Private mDialect As eStandInDialect

    Shared Sub New()
        ' 注册本程序集中的方言函数 (StandInFunctions 等: 采集程序 SQL 中用到、SQLite 没有的)
        For Each t As Type In GetType(StandInFactory).Assembly.GetTypes()
            If t.IsSubclassOf(GetType(SqliteFunction)) AndAlso t.IsDefined(GetType(SqliteFunctionAttribute), False) Then SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    Protected Sub New(ByVal vDialect As eStandInDialect)
        mDialect = vDialect
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection(mDialect)
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function
End Class

''' <summary>Stand-in of Oracle.DataAccess.Client.OracleClientFactory.</summary>
Public Class OracleStandInFactory
    Inherits StandInFactory
    Public Shared Shadows ReadOnly Instance As New OracleStandInFactory()
    Private Sub New()
        MyBase.New(eStandInDialect.Oracle)
    End Sub
End Class

''' <summary>Stand-in of the DM (Dm) ADO.NET provider factory.</summary>
Public Class DmStandInFactory
    Inherits StandInFactory
    Public Shared Shadows ReadOnly Instance As New DmStandInFactory()
    Private Sub New()
        MyBase.New(eStandInDialect.Dm)
    End Sub
End Class

''' <summary>Stand-in of System.Data.Odbc.OdbcFactory (SQL Anywhere, DB2, dBase, Informix drivers).</summary>
Public Class OdbcStandInFactory
    Inherits StandInFactory
    Public Shared Shadows ReadOnly Instance As New OdbcStandInFactory()
    Private Sub New()
        MyBase.New(eStandInDialect.Odbc)
    End Sub
End Class

''' <summary>DataAdapter of the stand-in; Fill/FillSchema run through SelectCommand.</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class
