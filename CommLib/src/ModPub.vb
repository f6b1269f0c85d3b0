' Holds application-wide settings and a replacement MsgBox. Assigning ConfigData reads the notice
' title from the configuration, falling back to a built-in default, and MsgBox uses that title as
' its caption when none is passed. MsgBox first closes any open ProgressBars forms, and it adds a
' Help button when sHelpPara is set. OnLinkToHelp uses the same sHelpPara to show a single shared
' help window.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms
Imports System.Drawing
Imports VB = Microsoft.VisualBasic
Public Module ModPub

    Public dbConnectType As eDBConnectType = eDBConnectType.ado_net
    Public Enum eDBConnectType
        ado_net = 0
        ado = 1
    End Enum
    Public m_ExportVersion As New clsExportVersion
    Public imgBackground As Image

    Public sHelpPara As String = ""

    Private mNoticeTitile As String = ""

    Public ExCompanyName, ExExportPath As String

    Public sExecPath As String = ""
    Private mFrmHelp As frmHelp
    Private mForms As FormCollection

    'Frame Config Info
    Private mDataSet As DataSet
    Public Property ConfigData() As DataSet
        Get
            Return mDataSet
        End Get
        Set(ByVal Value As DataSet)
            mDataSet = Value
            ' Refreshing the title here keeps message captions in step with the most recently
            ' assigned configuration.
            SetNoticeTitle()
        End Set
    End Property

    Private Sub SetNoticeTitle()
        Dim aStr As String
        aStr = DBExpand.xReadSystemProFile(ConfigData, "FormFormat", "NoticeTitle")
        If aStr = "" Then aStr = "数据采集软件"
        mNoticeTitile = aStr
    End Sub

    Public Function MsgBox(ByVal vPrompt As String, Optional ByVal vMsgBoxStyle As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal vTitle As String = "") As MsgBoxResult

        If vTitle = "" Then vTitle = mNoticeTitile

        mForms = System.Windows.Forms.Application.OpenForms
        Dim iIndex As Integer
        ' Iterates backwards because closing a form removes it from OpenForms, which would shift
        ' the indexes still to be visited.
        For iIndex = mForms.Count - 1 To 0 Step -1
            If mForms(iIndex).Name = GetType(ProgressBars).Name Then
                mForms(iIndex).Close()
            End If
        Next
        If sHelpPara = "" Then
            Return VB.MsgBox(vPrompt, vMsgBoxStyle, vTitle)
        Else
            ' The Help button appears only when sHelpPara is non-empty, the same condition
            ' OnLinkToHelp checks before acting.
            Return VB.MsgBox(vPrompt, vMsgBoxStyle + MsgBoxStyle.MsgBoxHelp, vTitle)
        End If

    End Function

    Public Sub OnLinkToHelp(ByVal o As Object, ByVal e As System.Windows.Forms.HelpEventArgs)
        On Error GoTo ErrorHandle
        Dim scommand As String = ""
        If sHelpPara = "" Then Exit Sub
        scommand = sHelpPara
        ' Reuses one help form and creates a new one only when none exists yet or the previous one
        ' was closed and disposed.
        If IsNothing(mFrmHelp) OrElse mFrmHelp.IsDisposed Then
            mFrmHelp = New frmHelp
        End If
        mFrmHelp.UrlPath = scommand
        mFrmHelp.Show()
        mFrmHelp.Activate()
        Exit Sub
ErrorHandle:
    End Sub

End Module
