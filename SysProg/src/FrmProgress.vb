' Shows a progress dialog whose layout is set once, from bit flags and an animation type passed to
' the constructor. InitForm shows or hides the picture, the two bars, the cancel button and the
' time label, then shrinks the form to fit. Callers then drive the bars through the public
' setters, where pgbSub counts outer steps and pgbMain counts progress within the current step. A
' timer refreshes the elapsed-time label. Callers poll the stop flag, which the cancel button,
' xDispose or the Stoped property can set.
Imports SysProg.SysProgress

Friend Class FrmProgress
    Private mStartTime As Date
    Private mEndTime As Date
    Private mFinishTime As Date
    Private mTimeSpan As TimeSpan
    Private mIsStop As Boolean
    Private mAviType As AviType
    Private mFormStyle As FormStyle

    Private Delegate Sub DelSFT()

    Sub New(ByVal iFormStyle As FormStyle, ByVal iAviType As AviType)

        mIsStop = False
        mFormStyle = iFormStyle
        mAviType = iAviType

        Me.InitializeComponent()  '必须放在在最前面 否则根据控件大小设置的东西不起作用
        Call InitForm()

        mStartTime = Now()
        ' mEndTime is replaced with the current time on the first timer tick.
        mEndTime = Now.AddSeconds(1)

        tmrRunTime.Enabled = True

    End Sub

    Private Function CheckFormStyle(ByVal _FormStyle As FormStyle) As Boolean
        ' Tests bits, so a combined argument counts only if every one of its flags is set in
        ' mFormStyle.
        Return ((mFormStyle And _FormStyle) = _FormStyle)
    End Function

    Private Sub ResizeForm()
        ' lblEnd marks the bottom of the content, and the height adds two border widths plus a
        ' 5-pixel margin.
        Me.Height = lblEnd.Top + SystemInformation.BorderSize.Height * 2 + 5
        Me.Refresh()
    End Sub

    Private Sub InitForm()
        On Error Resume Next
        Select Case mAviType
            Case AviType.iNone
                picUpDownShow.Visible = False
                picLeftRightShow.Visible = False
            Case Else
                If CheckFormStyle(FormStyle.iLeft_Right) Then
                    picLeftRightShow.Image = My.Resources._101
                Else
                    picUpDownShow.Image = My.Resources._101
                End If
        End Select

        ' If both direction flags are set, left-right wins, and with AviType.iNone both pictures
        ' stay hidden whatever the flags.
        If CheckFormStyle(FormStyle.iLeft_Right) AndAlso Not mAviType = AviType.iNone Then
            picLeftRightShow.Visible = True : picUpDownShow.Visible = False
            lblNotice.TextAlign = ContentAlignment.MiddleLeft
        ElseIf CheckFormStyle(FormStyle.iUp_Down) AndAlso Not mAviType = AviType.iNone Then
            picUpDownShow.Visible = True : picLeftRightShow.Visible = False
            lblNotice.TextAlign = ContentAlignment.MiddleCenter
        Else
            picUpDownShow.Visible = False : picLeftRightShow.Visible = False
            lblNotice.TextAlign = ContentAlignment.MiddleCenter
        End If

        pgbMain.Visible = CheckFormStyle(FormStyle.iShowProg)
        pgbSub.Visible = CheckFormStyle(FormStyle.iShowStep)

        btnCancel.Visible = CheckFormStyle(FormStyle.iShowStop)
        lblTime.Visible = CheckFormStyle(FormStyle.iShowTime)
        ' The panel stays visible if it still holds either the cancel button or the time label.
        If Not (CheckFormStyle(FormStyle.iShowStop) OrElse CheckFormStyle(FormStyle.iShowTime)) Then
            pnlCancel.Visible = False
        Else
            pnlCancel.Visible = True
        End If

        ResizeForm()

    End Sub

    Private Sub CalcFinishTime()
        On Error Resume Next
    End Sub

    Private Sub FrmProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Turns off the cross-thread check, so the public setters can run from a non-UI thread
        ' without raising an exception.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Public Sub AddStep()
        On Error Resume Next

        ' Advancing a step resets pgbMain to 0 so it measures progress within the new step, and at
        ' the maximum neither bar changes.
        If pgbSub.Value < pgbSub.Maximum Then
            pgbSub.Value += 1 : pgbMain.Value = 0
        End If
        CalcFinishTime()
        ' Sleep(0) gives up the rest of the current time slice.
        System.Threading.Thread.Sleep(0)
        Me.GetActivate()
    End Sub

    Public Sub AddProgress()
        On Error Resume Next

        If pgbMain.Value < pgbMain.Maximum Then pgbMain.Value += 1
        CalcFinishTime()
        System.Threading.Thread.Sleep(0)
        Me.GetActivate()
    End Sub

    Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer, ByVal iBar As Integer)
        On Error Resume Next

        ' iBar 2 selects pgbSub and 1 selects pgbMain, and any other value changes nothing.
        ' Maximum is set first, and an out-of-range value is skipped by On Error Resume Next. For
        ' example, maxStep 10 with currentStep 12 sets Maximum to 10 but leaves Value unchanged.
        If iBar = 2 Then
            pgbSub.Maximum = maxStep : pgbSub.Value = currentStep
        ElseIf iBar = 1 Then
            pgbMain.Maximum = maxStep : pgbMain.Value = currentStep
        End If
        CalcFinishTime()
        System.Threading.Thread.Sleep(0)
        Me.GetActivate()
    End Sub

    Public Sub SetProgressValue(ByVal currentStep As Integer, ByVal iBar As Integer)
        On Error Resume Next

        If iBar = 2 Then
            pgbSub.Value = currentStep
        ElseIf iBar = 1 Then
            pgbMain.Value = currentStep
        End If
        CalcFinishTime()
        System.Threading.Thread.Sleep(0)
        Me.GetActivate()
    End Sub

    Public Sub SetTipText(ByVal sTipTxt As String)
        On Error Resume Next

        lblNotice.Text = sTipTxt
        System.Threading.Thread.Sleep(0)
        ' Refresh repaints the label immediately instead of waiting for the message loop.
        lblNotice.Refresh()
        Me.GetActivate()
    End Sub

    Public Sub SetCaption(ByVal sCaption As String)
        On Error Resume Next
        Me.Text = sCaption
        System.Threading.Thread.Sleep(0)
        Me.GetActivate()
    End Sub

    Public Function RunTime() As TimeSpan
        ' Returns the span computed at the last tick, so it is zero before the first tick.
        Return mTimeSpan
    End Function

    Public Property Stoped() As Boolean
        Get
            Return mIsStop
        End Get
        Set(ByVal Value As Boolean)
            mIsStop = Value
        End Set
    End Property

    Public Function xDispose() As Boolean
        Me.mIsStop = True
        ' Setting DialogResult closes a form shown with ShowDialog, and the method returns True.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Return True
    End Function

    Public Sub GetActivate()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' DefaultButton2 makes No the default answer, and the stop flag is set before Close so
        ' pollers see it.
        If MsgBox("是否确定取消本次操作?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "系统提示") = MsgBoxResult.Yes Then
            mIsStop = True
            Me.Close()
        End If
    End Sub

    Private Sub tmrRunTime_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrRunTime.Tick
        Try
            mEndTime = Now
            mTimeSpan = mEndTime.Subtract(mStartTime)
            ' Each part is padded to two digits, so 1 minute 5 seconds shows as 00:01:05.
            lblTime.Text = "运行时间：" & mTimeSpan.Hours.ToString("00") & ":" & mTimeSpan.Minutes.ToString("00") & ":" & mTimeSpan.Seconds.ToString("00")
        Catch ex As Exception
        End Try
    End Sub
End Class
