' Stand-in for the ADO.NET provider factories that can't be had here: System.Data.OleDb (SQL Server,
' Access, Excel, text, FoxPro, Paradox, InterBase through OLE DB), Oracle.DataAccess.Client and
' Dm (Sybase.Data.AseClient: stubs/Sybase.Data.AseClient, on this base). The test and run
' configuration registers them under those invariant names (stubs/App.exe.config, tests/App.config).
' The SQL goes, as given, to SQLite through Mono.Data.Sqlite; StandInSource says which SQLite file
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
End Enum

''' <summary>Stand-in of System.Data.OleDb.OleDbFactory.</summary>
Public Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory(eStandInDialect.OleDb)

    Private mDialect As eStandInDialect

    Shared Sub New()
        ' 只注册采集程序 SQL 中用到、SQLite 没有的方言函数
        SqliteFunction.RegisterFunction(GetType(fnNvl))
        SqliteFunction.RegisterFunction(GetType(fnDecode))
        SqliteFunction.RegisterFunction(GetType(fnToChar))
        SqliteFunction.RegisterFunction(GetType(fnYear))
        SqliteFunction.RegisterFunction(GetType(fnMonth))
        SqliteFunction.RegisterFunction(GetType(fnLen))
        SqliteFunction.RegisterFunction(GetType(fnMid))
        SqliteFunction.RegisterFunction(GetType(fnCharIndex))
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

''' <summary>DataAdapter of the stand-in; Fill/FillSchema run through SelectCommand.</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class
