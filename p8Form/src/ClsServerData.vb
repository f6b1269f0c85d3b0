''' <summary>
''' 服务器下拉框(cobServer)中的一项
''' </summary>
Public Class ClsServerData
    Public sIP As String = ""
    Public sInstance As String = ""
    Public sDisplay As String = ""
    Public sPort As String = ""
    Public sUid As String = ""
    Public sPwd As String = ""

    '下拉框显示 sDisplay，CheckIsOracleTNS 以它与 cobServer.Text 比较
    Public Overrides Function ToString() As String
        Return sDisplay
    End Function
End Class
