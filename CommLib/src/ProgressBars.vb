' A borderless progress window whose layout (zero, one or two bars, with or without an
' elapsed-time label and cancel button) is fixed by the constructor and applied in the Load
' handler. Load calls OnStart, which sizes the form and records the start time, and then starts a
' foreground thread that recomputes the elapsed time once a second and writes it to lblTime.
' Callers doing long work report through the x* methods, and each of those pumps the message loop
' with Application.DoEvents so the window repaints. Cancelling is shared through the bolstop flag:
' the cancel button or xDispose sets it, callers poll it through xStoped, and it also ends the
' timer loop.
Imports System.Threading
Imports System.Windows.Forms
Public Class ProgressBars '具有时间
    ''' <summary>
    ''' The six layouts. OnStart disables btnExit for the three plain ones, so only the WithTime
    ''' layouts let the user cancel.
    ''' </summary>
    Public Enum iProgressBarType
        iNoBar = 0
        iOneBar
        iDoubleBar
        iNoBarWithTime
        iOneBarWithTime
        iDoubleBarWithTime
    End Enum


    ''' <summary>
    ''' Form heights in pixels, which OnStart assigns to Me.Height for the matching layout. For
    ''' example, iOneBarWithTime sets the height to 103.
    ''' </summary>
    Public Enum iWindowHeight
        ''' <summary>
        ''' 无进度条 有时间标签
        ''' </summary>
        ''' <remarks></remarks>
        iNoBarWithTime = 77
        ''' <summary>
        ''' 一个进度条 有时间标签
        ''' </summary>
        ''' <remarks></remarks>
        iOneBarWithTime = 103
        ''' <summary>
        ''' 两个进度条 有时间标签
        ''' </summary>
        ''' <remarks></remarks>
        iDoubleBarWithTime = 130
        ''' <summary>
        ''' 无进度条 无时间标签无取消按钮
        ''' </summary>
        ''' <remarks></remarks>
        iNoBar = 43
        ''' <summary>
        ''' 一个进度条 无时间标签无取消按钮
        ''' </summary>
        ''' <remarks></remarks>
        iOneBar = 70
        ''' <summary>
        ''' 两个个进度条无时间标签无取消按钮
        ''' </summary>
        ''' <remarks></remarks>
        iDoubleBar = 97
    End Enum

    ''' <summary>
    ''' Maps the chosen layout to its height without touching the form, so a caller can read the
    ''' height before the form is shown. For example, iDoubleBar gives 97.
    ''' </summary>
    Public ReadOnly Property FormHeight() As iWindowHeight
        Get
            Dim tmpHeight As iWindowHeight

            Select Case _ProgressBarsType
                Case iProgressBarType.iDoubleBar
                    tmpHeight = iWindowHeight.iDoubleBar
                Case iProgressBarType.iDoubleBarWithTime
                    tmpHeight = iWindowHeight.iDoubleBarWithTime
                Case iProgressBarType.iNoBar
                    tmpHeight = iWindowHeight.iNoBar
                Case iProgressBarType.iNoBarWithTime
                    tmpHeight = iWindowHeight.iNoBarWithTime
                Case iProgressBarType.iOneBar
                    tmpHeight = iWindowHeight.iOneBar
                Case iProgressBarType.iOneBarWithTime
                    tmpHeight = iWindowHeight.iOneBarWithTime
            End Select

            Return tmpHeight
        End Get
    End Property

    ''' <summary>
    ''' Uses the iNoBar layout, which has no bars and a disabled cancel button.
    ''' </summary>
    Public Sub New()
        bolstop = False
        bBox = False
        _ProgressBarsType = iProgressBarType.iNoBar
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The layout must be chosen here, because OnStart reads it only once, when the form loads.
    ''' </summary>
    Public Sub New(ByVal vprogressBarType As iProgressBarType)

        bolstop = False
        bBox = False
        Me._ProgressBarsType = vprogressBarType
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Set only by the constructors and read by OnStart and FormHeight.
    ''' </summary>
    Dim _ProgressBarsType As iProgressBarType


    ''' <summary>
    ''' startTime is fixed in OnStart. The timer thread overwrites curTime on every tick and stores
    ''' curTime minus startTime in mTimeSpan.
    ''' </summary>
    Dim startTime, curTime As DateTime
    Dim mTimeSpan As TimeSpan

    ''' <summary>
    ''' The timer thread is started in the Load handler and runs showTime.
    ''' </summary>
    Dim Th_Time As Thread
    ''' <summary>
    ''' Stop flag shared by the UI thread, the calling code and the timer thread. It is cleared in
    ''' both constructors, set by the cancel button and xDispose, and read by xStoped and showTime.
    ''' </summary>
    Private bolstop As Boolean
    Private bBox As Boolean
    '''<summary>
    '''私有变量
    '''</summary>
    Dim mParForm As Form
    Dim sImg As String
    Dim TmpImage As Image
    ''' <summary>
    ''' Runs once from the Load handler. It applies the layout, then records the start time that all
    ''' elapsed-time values are measured from.
    ''' </summary>
    Private Sub OnStart()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Select Case _ProgressBarsType

            Case iProgressBarType.iNoBarWithTime
                ' In the WithTime layouts the label and button are anchored to the bottom edge, so
                ' they follow the bottom when the height is set below. The plain layouts anchor
                ' them to the top instead.
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                    System.Windows.Forms.AnchorStyles.Bottom
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                    System.Windows.Forms.AnchorStyles.Bottom
                Me.Height = iWindowHeight.iNoBarWithTime
                Me.progressBarMain.Visible = False
                Me.progressBarSub.Visible = False

            Case iProgressBarType.iOneBarWithTime
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                    System.Windows.Forms.AnchorStyles.Bottom
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                System.Windows.Forms.AnchorStyles.Bottom
                Me.Height = iWindowHeight.iOneBarWithTime
                ' A visible bar is given the Blocks style. A bar that is not used is hidden
                ' instead.
                Me.progressBarMain.Style = ProgressBarStyle.Blocks
                Me.progressBarSub.Visible = False

            Case iProgressBarType.iDoubleBarWithTime
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                  System.Windows.Forms.AnchorStyles.Bottom
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                System.Windows.Forms.AnchorStyles.Bottom
                Me.Height = iWindowHeight.iDoubleBarWithTime
                Me.progressBarMain.Style = ProgressBarStyle.Blocks
                Me.progressBarSub.Style = ProgressBarStyle.Blocks
            Case iProgressBarType.iNoBar
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                 System.Windows.Forms.AnchorStyles.Top
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                System.Windows.Forms.AnchorStyles.Top
                Me.Height = iWindowHeight.iNoBar
                Me.progressBarMain.Visible = False
                Me.progressBarSub.Visible = False
                Me.btnExit.Enabled = False
            Case iProgressBarType.iOneBar
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                System.Windows.Forms.AnchorStyles.Top
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                System.Windows.Forms.AnchorStyles.Top
                Me.Height = iWindowHeight.iOneBar
                Me.progressBarMain.Style = ProgressBarStyle.Blocks
                Me.progressBarSub.Visible = False
                Me.btnExit.Enabled = False
            Case iProgressBarType.iDoubleBar
                Me.lblTime.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                System.Windows.Forms.AnchorStyles.Top
                Me.btnExit.Anchor = System.Windows.Forms.AnchorStyles.Left Or _
                                System.Windows.Forms.AnchorStyles.Top
                Me.Height = iWindowHeight.iDoubleBar
                Me.progressBarMain.Style = ProgressBarStyle.Blocks
                Me.progressBarSub.Style = ProgressBarStyle.Blocks
                Me.btnExit.Enabled = False
        End Select
        ' The form is repainted before timing starts, so the chosen layout shows at once.
        Me.Refresh()
        startTime = Date.Now
        ' This value is replaced on the first tick of showTime.
        curTime = Date.Now.AddSeconds(1)
    End Sub

    ''' <summary>
    ''' Advances only progressBarSub, by one step.
    ''' </summary>
    Public Sub xAddStep()
        On Error Resume Next
        ' The guard stops the bar at Maximum. With Maximum 10 and Value 10, a call leaves the
        ' value at 10.
        If Me.progressBarSub.Value < Me.progressBarSub.Maximum Then
            Me.progressBarSub.Value += 1
        End If
        ' Lets the window repaint while the caller's loop keeps the UI thread busy.
        Application.DoEvents()
        OnGetActivate()
    End Sub

    ''' <summary>
    ''' 设置可显示的进度条值范围和当前值 
    ''' </summary>
    ''' <param name="maxStep">最大值</param>
    ''' <param name="currentStep">当前值</param>
    ''' <param name="iBar">设置进度条</param>
    ''' <remarks></remarks>
    Public Sub xSetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer, ByVal iBar As Integer)
        ' A currentStep outside the bar's range makes the Value setter throw, and Resume Next
        ' skips it, so the old value stays.
        On Error Resume Next
        ' iBar 2 selects progressBarSub and iBar 1 selects progressBarMain. Any other value
        ' changes no bar but still pumps messages.
        If iBar = 2 Then
            ' Maximum is set before Value, so currentStep is checked against the new range. For
            ' example, going from 0..100 to 0..5 and then setting 5 works.
            Me.progressBarSub.Maximum = maxStep
            Me.progressBarSub.Value = currentStep
        ElseIf iBar = 1 Then
            Me.progressBarMain.Maximum = maxStep
            Me.progressBarMain.Value = currentStep
        End If
        Application.DoEvents()
        OnGetActivate()
    End Sub
    ''' <summary>
    ''' 设置当前进度条值范围的 当前值
    ''' </summary>
    ''' <param name="currentStep">当前值</param>
    ''' <param name="iBar">设置进度条</param>
    ''' <remarks></remarks>
    Public Sub xSetProgressValue(ByVal currentStep As Integer, ByVal iBar As Integer)
        ' Keeps the bar's current range. A value above its Maximum throws, and the throw is
        ' skipped, so the value is left unchanged.
        On Error Resume Next
        If iBar = 2 Then
            Me.progressBarSub.Value = currentStep
        ElseIf iBar = 1 Then
            Me.progressBarMain.Value = currentStep
        End If
        Application.DoEvents()
        OnGetActivate()
    End Sub

    ''' <summary>
    ''' 显示操作数据信息提示
    ''' </summary>
    ''' <param name="sTipTxt">提示信息</param>
    ''' <remarks></remarks>
    Public Sub xSetTipText(ByVal sTipTxt As String)
        ' Errors are skipped, so text updates from the caller never interrupt its work.
        On Error Resume Next
        Me.lblNotice.Text = sTipTxt
        Application.DoEvents()
        ' Refresh repaints the label right away, after DoEvents has handled pending messages.
        Me.lblNotice.Refresh()
        OnGetActivate()
    End Sub

    ''' <summary>
    ''' Sets the window title through the base Form's Text.
    ''' </summary>
    Public Sub xSetCaption(ByVal sCaption As String)
        On Error Resume Next
        MyBase.Text = sCaption
        Application.DoEvents()
        OnGetActivate()
    End Sub

    ''' <summary>
    ''' 返回程序的执行时间
    ''' </summary>
    Public Function xRunTime() As TimeSpan
        ' Updated only by the timer thread, about once a second, so the result trails the real
        ' elapsed time by up to about one second.
        Return Me.mTimeSpan
    End Function

    ''' <summary>
    ''' 是否停止本次操作 
    ''' </summary>
    Public Property xStoped() As Boolean
        Get
            ' Callers poll this flag inside long loops to notice that the user cancelled.
            Return Me.bolstop
        End Get
        Set(ByVal value As Boolean)
            Me.bolstop = value
        End Set
    End Property
    ''' <summary>
    ''' 完全关闭对象
    ''' </summary>
    Public Function xDispose() As Boolean
        ' Also ends the showTime loop on its next check.
        Me.bolstop = True
        ' Setting DialogResult closes a modal form and makes it return Cancel.
        Me.DialogResult = DialogResult.Cancel
    End Function

    ''' <summary>
    ''' 激活窗口
    ''' </summary>
    Public Sub OnGetActivate()

    End Sub

    ''' <summary>
    ''' Asks for confirmation before stopping. DefaultButton2 makes "No" the default, so pressing
    ''' Enter does not cancel.
    ''' </summary>
    Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        bBox = True
        If MsgBox("是否确定取消本次操作?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "系统提示") = MsgBoxResult.Yes Then
            bBox = False
            ' The flag is set before Close, so the caller and the timer thread both see the
            ' cancel.
            bolstop = True
            Close()
        End If
        bBox = False
    End Sub
    Private Sub ProgressBars_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Control.CheckForIllegalCrossThreadCalls = False '不处理Control.CheckForIllegalCrossThreadCalls=True时可能产生的效率问题

        ' OnStart must run before the thread starts, so startTime is set before the first elapsed
        ' time is computed.
        OnStart()

        Th_Time = New Thread(AddressOf Me.showTime)
        ' A foreground thread keeps the process running until showTime's loop exits.
        Th_Time.IsBackground = False
        Th_Time.Start()


    End Sub

    ''' <summary>
    ''' Holds the delegate that Invoke uses to call setTime again on the UI thread.
    ''' </summary>
    Private mDegsetTime As DegsetTime

    Delegate Sub DegsetTime()
    Private Sub setTime()
        On Error Resume Next
        Dim second As Integer
        Dim minutes As Integer
        Dim hours As Integer
        ' When called from the timer thread, setTime re-runs itself on lblTime's thread through
        ' Invoke, and only that pass writes the text.
        If Me.lblTime.InvokeRequired Then
            mDegsetTime = AddressOf setTime
            Me.lblTime.Invoke(mDegsetTime)
        Else

            With Me.lblTime
                ' Uses the hour, minute and second parts of the span. For example, 3725 seconds
                ' shows as 01:02:05. Any whole days are not part of the displayed hours.
                hours = mTimeSpan.Hours
                minutes = mTimeSpan.Minutes
                second = mTimeSpan.Seconds
                .Text = "运行时间： " & hours.ToString("00") & ":" & minutes.ToString("00") & ":" & second.ToString("00")
            End With

            Me.Refresh()
        End If
    End Sub

    Private Sub showTime() 'SecondThreadProc
        On Error Resume Next


        ' The loop runs only while the stop flag is clear and the form has an Owner. A form shown
        ' without an owner exits at once, and no time is displayed.
        While (Not bolstop) AndAlso (Not Me.Owner Is Nothing)
            curTime = Date.Now
            mTimeSpan = curTime.Subtract(startTime)
            setTime()

            ' One tick per second sets how often the label and mTimeSpan update.
            System.Threading.Thread.Sleep(1000)

        End While

    End Sub
End Class
