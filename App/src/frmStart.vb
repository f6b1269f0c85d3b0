''' <summary>
''' Splash dialog that shows the version and an animated status line while the delegate in InitWoker
''' runs on a background thread. A one-shot timer starts that work. InitOK then either ends the
''' process on an error message or closes the dialog with OK, so the caller's ShowDialog returns.
''' </summary>
Public Class frmStart

    Public Delegate Function InitHandler() As String
    Public InitWoker As InitHandler
    Private sInfo As String = ""
    Private sTime As String = "."

    Private Function getversion() As String
        On Error Resume Next
        getversion = "V 8.0"
        ' Takes the text after "=" in the second comma part of FullName, i.e. the Version value.
        ' If parsing fails, Resume Next keeps "V 8.0".
        getversion = "V " & Split(Split(System.Reflection.Assembly.GetExecutingAssembly().FullName, ",")(1), "=")(1)
    End Function
    Private Sub frmStart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '显示版本信息
        Me.lblVersion.Text = getversion()
        '启动定时器
        Me.Timer_Load.Enabled = True
        Me.Timer_Init.Enabled = True
    End Sub

    Private Sub Timer_Load_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Load.Tick
        '动态显示提示信息
        If sTime.Length > 30 Then
            sTime = ""
        Else
            sTime &= "."
        End If

        Me.lblInfo.Text = "正在启动智能搜索引擎" & sTime
    End Sub

    Private Sub Timer_Init_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Init.Tick
        ' Disabled first so the init work starts only once.
        Me.Timer_Init.Enabled = False
        If Me.InitWoker IsNot Nothing Then
            '异步调用常驻内存DLL成员
            InitWoker.BeginInvoke(AddressOf InitOK, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Called on the worker thread when InitWoker finishes. End terminates the whole process.
    ''' </summary>
    Private Sub InitOK(ByVal ar As System.IAsyncResult)
        '获取初始化结果
        sInfo = Me.InitWoker.EndInvoke(ar)
        '有错误则退出
        If sInfo <> "" Then
            Interaction.MsgBox(sInfo, MsgBoxStyle.Exclamation, "系统提示")
            End
        End If
        '关闭窗体
        If Me.Visible Then Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
