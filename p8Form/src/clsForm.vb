Imports CommLib

''' <summary>
''' 采集窗体的描述信息：每个采集窗体在 OnP8Start 中填写，再交给 frmP8Form.OnP8Start。
''' CommLib 的 clsExportTran/clsExportFileType 以后期绑定读取其中的 IntArrExportInfo、TranPgr、sExportCaption。
''' </summary>
Public Class clsForm
    ''' <summary>
    ''' P8Client 每次设置 ConnectionString 都引发 DbChange，这里转发给 frmP8Form（SQL Anywhere 引擎的启停）。
    ''' </summary>
    Public Event DbChange(ByVal sCon As String)

    Private WithEvents mMyP8Client As P8Client
    Public Property MyP8Client() As P8Client
        Get
            Return mMyP8Client
        End Get
        Set(ByVal value As P8Client)
            mMyP8Client = value
        End Set
    End Property

    Private Sub mMyP8Client_DbChange(ByVal sCon As String) Handles mMyP8Client.DbChange
        RaiseEvent DbChange(sCon)
    End Sub

    '-1 代表尚未选择数据库类型
    Public eDataBaseType As DBExpand.eDataBaseType = CType(-1, DBExpand.eDataBaseType)
    Public IntArrExportInfo As Integer()        '可导出的信息类别(clsComm.eExportInfo)
    Public IntArrDataBaseType As Integer()      '可选的数据库类型(DBExpand.eDataBaseType)
    Public eCollectType As clsComm.eCollectType
    Public eCollectStyle As clsComm.eCollectStyle
    Public TranPgr As SysProg.IProgress         '导出进度
    Public iBegYear As Integer

    Public AcctFile As String = ""              '帐套文件(名称或通配符)
    Public AcctFileCaption As String = ""
    Public AcctUsePath As Boolean
    Public DataFile As String = ""              '数据文件(名称或通配符，例如 *.mdb)
    Public DataFileCaption As String = ""
    Public DataUsePath As Boolean
    Public AcctServer As String = ""
    Public AcctUid As String = ""
    Public AcctPwd As String = ""
    Public mAcctFile As String = ""

    Public sExportFile As String = ""           '当前导出的临时目录
    Public sExportCaption As String = ""        '进度提示的前缀
    Public mCanExportFileType As ArrayList
End Class
