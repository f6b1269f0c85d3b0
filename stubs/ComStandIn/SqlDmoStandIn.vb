' Stand-in for SQL-DMO's COM class SQLDMO.SQLServer (the SQL Server service control), which can't be
' had here: the database stand-in's servers are files that no service holds open, so Stop and Start
' only change Status. Members: those p8Tool frmBackup.OnCopySQLServer uses.
Imports System.Runtime.InteropServices

<ProgId("SQLDMO.SQLServer")>
Public Class SqlDmoServer
    Public Property Name() As String = ""
    Public Property Login() As String = ""
    Public Property Password() As String = ""

    ''' <summary>服务状态: 1 运行 (SQLDMOSvc_Running), 3 停止 (SQLDMOSvc_Stopped)。</summary>
    Public ReadOnly Property Status() As Integer
        Get
            Return mStatus
        End Get
    End Property
    Private mStatus As Integer = 1

    Public Sub [Stop]()
        mStatus = 3
    End Sub

    Public Sub Start(ByVal StartMode As Boolean, Optional ByVal Server As String = "", Optional ByVal Login As String = "", Optional ByVal Password As String = "")
        mStatus = 1
    End Sub
End Class
