' Declares the Windows Forms form that hosts the export screen: panels, buttons, export-option
' check boxes, dialogs and custom SuperButton controls, along with the state that form code
' shares. The constructor builds the controls, and Dispose tears down the component container
' before the base form. The fields record the selected year and period range, export paths, load
' type, export helper objects and lookup tables. Other parts of the same partial class read and
' update these fields.
Imports System.Data.SqlClient
Imports CommLib
Imports SysProg
Imports System.Windows.Forms.Control

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run first, because every WithEvents control field below is Nothing
    ''' until it is assigned there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on an explicit Dispose call, when disposing is True, and
        ' only if it was created; the finalizer path leaves managed objects alone.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call always runs, whatever the branch above did, so the form's own controls and
        ' window handle are released.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnLeft As System.Windows.Forms.Panel
    Friend WithEvents pnRight As System.Windows.Forms.Panel
    Friend WithEvents picTop As System.Windows.Forms.PictureBox
    Friend WithEvents pnBottom As System.Windows.Forms.Panel
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents gbExport As System.Windows.Forms.GroupBox
    Friend WithEvents chkExportInfo_FA As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportInfo_Wag As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportInfo_Inv As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportInfo_Fin As System.Windows.Forms.CheckBox
    Friend WithEvents btnTran As System.Windows.Forms.Button
    Friend WithEvents lbldw As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnExportPath As System.Windows.Forms.Button
    Friend WithEvents txtExportPath As System.Windows.Forms.TextBox
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents pnCtrlUsePwd As System.Windows.Forms.Panel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents pnCtrlServerSet As System.Windows.Forms.Panel
    Friend WithEvents pnCtrlTab As System.Windows.Forms.Panel
    Friend WithEvents pnPeriod As System.Windows.Forms.Panel
    Friend WithEvents lblBegPeriod As System.Windows.Forms.Label
    Friend WithEvents lblYear As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tsItemAuto As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' The folder browser and the open-file dialog (ofd) are kept as fields so that one instance
    ''' can be reused across clicks.
    ''' </summary>
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnAdv As p8Form.SuperButton
    Friend WithEvents btnRemote As p8Form.SuperButton
    Friend WithEvents btnLinkSet As p8Form.SuperButton
    Friend WithEvents btnloadAcct As System.Windows.Forms.Button
    Friend WithEvents lblEndYear As System.Windows.Forms.Label
    Friend WithEvents tsItemhand As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsTab As System.Windows.Forms.ToolStrip
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents lblCollectType As System.Windows.Forms.Label
    Friend WithEvents btnHelp As p8Form.SuperButton
    Friend WithEvents pnCtrlServerSet2 As System.Windows.Forms.Panel
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents cmbDisplayCheck As System.Windows.Forms.Button
    Friend WithEvents btnSearchMachine As System.Windows.Forms.Button
    Friend WithEvents lblPeriod As System.Windows.Forms.Label
    Friend WithEvents pnYear As System.Windows.Forms.Panel
    Friend WithEvents pnCollectType As System.Windows.Forms.Panel
    Friend WithEvents pnCustName As System.Windows.Forms.Panel
    Friend WithEvents pnExportPath As System.Windows.Forms.Panel
    Friend WithEvents btnAcctView As System.Windows.Forms.Button
    Friend WithEvents ofd As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnloadAcctMore As System.Windows.Forms.Button
    Friend WithEvents pnCollectSelect As System.Windows.Forms.Panel

#Region "成员变量"

    Private mFormInitFlag As Boolean = False
    Public m_ClsMenu As clsMenu   '菜单项
    ''' <summary>
    ''' Because this field is declared WithEvents, methods marked Handles m_ClsForm receive events
    ''' from whatever clsForm instance is assigned here, and they lose them once the field is
    ''' reassigned or cleared.
    ''' </summary>
    Private WithEvents m_ClsForm As clsForm
    ''' <summary>
    ''' With a Hashtable, Add throws on a duplicate key, while assignment through the indexer
    ''' replaces the existing entry.
    ''' </summary>
    Private m_CtrlItemHas As New Hashtable  '用于动态创建的控件
    Private m_BatchMode As Boolean = True   '连接方式，True代表由服务器直连
    Private m_frmLog As frmLog
    Private m_ComputersDialog As ComputersDialog
    Public bolConWithServer As Boolean = True
    Private bolLoading As Boolean = False
    Private m_HelpParameter As String = ""
    ''' <summary>
    ''' This two-dimensional array is Nothing until something allocates it, so indexing it earlier
    ''' raises NullReferenceException.
    ''' </summary>
    Private m_vDSN(,) As String
    Public m_Code As String = ""
    Public m_GetTableConn As String = ""
    Public m_DBName As String = ""
    Public vRet() As String
    Public m_CurPath As String = ""
    ''' <summary>
    ''' Because the field is typed Object, member calls made through it are late-bound and checked
    ''' only at run time.
    ''' </summary>
    Public m_CureExportClass As Object = Nothing

    Public sCaptionName As String = ""
    Public sExportPath As String = ""
    Public sTmpExportPath As String = ""

    ''' <summary>
    ''' These year and period integers start at 0 until form code assigns them.
    ''' </summary>
    Public iCurYear As Integer
    Public iCurMonth As Integer
    Public iBegYear As Integer
    Public iEndYear As Integer
    Public iBegPeriod As Integer
    Public iEndPeriod As Integer

    Public mArrExportInfo As New ArrayList
    Public sName As String = ""
    ''' <summary>
    ''' This array is Nothing until it is assigned.
    ''' </summary>
    Public mIntArreExportFileType As Integer()

    Public mExportClass As clsExportTran
    Public mclsExportFileType As clsExportFileType
    Public m_CurCollectFormat As clsMenu.eCollectFormat

    ''' <summary>
    ''' Declared without As, so its type is Object and any use of it is late-bound.
    ''' </summary>
    Private clickTabItem = Nothing

    Private checkedNodeName As New ArrayList

    ''' <summary>
    ''' Starts at -1 rather than the Integer default of 0.
    ''' </summary>
    Public iCompanyLevel As Integer = -1

    ''' <summary>
    ''' The load type starts as eLoadType.Acct unless other form code changes it.
    ''' </summary>
    Public m_eLoadType As eLoadType = eLoadType.Acct
    ''' <summary>
    ''' This dictionary uses the default case-sensitive string comparer, and Add throws when a key
    ''' is already present.
    ''' </summary>
    Private mANYServices As New Dictionary(Of String, String)
    Private mANYCurrentDbCon As String

    Private bolCheckPathIsSame As Boolean = False

    ''导出配置,并送你的文件保存路径
    '用于在导出完成后判断是否需要保存方案
    Private bIsSaveConfig As String = ""
    Private mModifyNodeFont As Font
    ''' <summary>
    ''' The values are typed Object, so callers must cast each entry back to its actual type.
    ''' </summary>
    Private mDictAcct As New Dictionary(Of String, Object)

#End Region
End Class
