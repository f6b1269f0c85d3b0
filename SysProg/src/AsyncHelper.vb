' Lets worker-thread code drive a progress window by turning each IProgress call into a NoticeInfo
' that holds a MethodType code and its arguments. That NoticeInfo is posted through
' ReportProgress. OnProgressChanged then unpacks it on the BackgroundWorker's reporting context
' and replays the call on the SysProgress held in mProgress. RunTime and Stoped are the
' exceptions: they answer straight away on the calling thread. The argument order put in sPara by
' each sender must match the indexes read by OnProgressChanged.
Imports System.ComponentModel

Public Class AsyncHelper
    Inherits BackgroundWorker
    Implements IProgress

    ''' <summary>
    ''' The code picks the replay branch in OnProgressChanged. The 1 and 2 suffixes separate the
    ''' one-argument and two-argument overloads.
    ''' </summary>
    Public Enum MethodType
        AddProgress = 0
        AddStep = 1
        DisposeProgress = 2
        RunTime = 3
        SetCaption = 4
        SetTipText = 5
        SetProgressStep1 = 6
        SetProgressStep2 = 7
        SetProgressValue1 = 8
        SetProgressValue2 = 9
        Stoped = 10
        CustomInfo = 11
    End Enum

    Public Structure NoticeInfo
        Public iMethod As MethodType
        ''' <summary>
        ''' Holds the call's arguments in call order. It is Nothing for AddProgress and
        ''' DisposeProgress, and an empty list for AddStep.
        ''' </summary>
        Public sPara As ArrayList
    End Structure

    Private mStartTime As DateTime
    Private mEndTime As DateTime
    Private mTimeSpan As TimeSpan
    ''' <summary>
    ''' Each sender overwrites this field. Because NoticeInfo is a structure, ReportProgress
    ''' receives a boxed copy, so a later overwrite does not change a notice already posted.
    ''' </summary>
    Private mNoticeInfo As NoticeInfo
    Public mProgress As IProgress

    Public Sub New(ByVal _FrmPara As Form,
                   Optional ByVal iFormStyle As SysProgress.FormStyle = 3,
                   Optional ByVal iAviType As SysProgress.AviType = SysProgress.AviType.iFind)
        ' BackgroundWorker.ReportProgress throws InvalidOperationException unless this is True, so
        ' every notifier here depends on it.
        WorkerReportsProgress = True
        WorkerSupportsCancellation = True
        mProgress = New SysProg.SysProgress(_FrmPara, iFormStyle, iAviType)
        ' Elapsed time in RunTime is measured from construction, not from RunWorkerAsync.
        mStartTime = DateTime.Now
    End Sub

    Protected Overrides Sub OnDoWork(ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Only raises DoWork, so the work itself must come from DoWork handlers.
        MyBase.OnDoWork(e)
    End Sub

    Public Sub AddProgress() Implements IProgress.AddProgress
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.AddProgress
        mNoticeInfo.sPara = Nothing
        ' The percentage is always 0; only the user state carries meaning.
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub AddStep() Implements IProgress.AddStep
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.AddStep
        mNoticeInfo.sPara = New ArrayList
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub Dispose() Implements IProgress.Dispose
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.DisposeProgress
        mNoticeInfo.sPara = Nothing
        ReportProgress(0, mNoticeInfo)
    End Sub

    ''' <summary>
    ''' Closes the progress window, as Dispose does.
    ''' </summary>
    Public Sub DisposeProgress()
        ' This resolves to the IProgress Dispose of this class, so it posts a notice rather than
        ' disposing the worker.
        Me.Dispose()
    End Sub

    Public Function RunTime() As String Implements IProgress.RunTime
        mEndTime = DateTime.Now
        mTimeSpan = mEndTime.Subtract(mStartTime)
        Dim iHour, iMinute, iSecond As Integer
        ' Only the Hours component is used, so whole days are dropped: an elapsed time of 25h 3m
        ' 4s formats as 01:03:04.
        iHour = mTimeSpan.Hours
        iMinute = mTimeSpan.Minutes
        iSecond = mTimeSpan.Seconds
        Return String.Concat(iHour.ToString("00"), ":", iMinute.ToString("00"), ":", iSecond.ToString("00"))
    End Function

    Public Sub SetCaption(sCaption As String) Implements IProgress.SetCaption
        Dim arylist As ArrayList = New ArrayList
        arylist.Add(sCaption)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetCaption
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressStep(currentStep As Integer) Implements IProgress.SetProgressStep
        Dim arylist As ArrayList = New ArrayList
        ' Boxed as Object. OnProgressChanged reads it back at index 0, so the position must stay
        ' in step.
        arylist.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressStep1
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressStep(maxStep As Integer, currentStep As Integer) Implements IProgress.SetProgressStep
        Dim arylist As ArrayList = New ArrayList
        ' The order is maxStep at index 0 and currentStep at index 1, matching the two-argument
        ' replay.
        arylist.Add(maxStep)
        arylist.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressStep2
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressValue(currentStep As Integer) Implements IProgress.SetProgressValue
        Dim arylist As ArrayList = New ArrayList
        arylist.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressValue1
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressValue(maxStep As Integer, currentStep As Integer) Implements IProgress.SetProgressValue
        Dim arylist As ArrayList = New ArrayList
        arylist.Add(maxStep)
        arylist.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressValue2
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetTipText(sTipTxt As String) Implements IProgress.SetTipText
        Dim arylist As ArrayList = New ArrayList
        arylist.Add(sTipTxt)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetTipText
        mNoticeInfo.sPara = arylist
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Function Stoped() As Boolean Implements IProgress.Stoped
        ' Looks up an open form by the FrmProgress type name, so this returns True once that
        ' window has closed or before it exists.
        Return Application.OpenForms(GetType(FrmProgress).Name) Is Nothing
    End Function

    ''' <summary>
    ''' No Select branch handles CustomInfo, so this list reaches only the ProgressChanged
    ''' subscribers raised by the base call.
    ''' </summary>
    Public Sub DoCustom(ByVal ary As ArrayList)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.CustomInfo
        mNoticeInfo.sPara = ary
        ReportProgress(0, mNoticeInfo)
    End Sub

    Protected Overrides Sub OnProgressChanged(ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Raising the event first lets subscribers see every notice, including the ones that are
        ' skipped below.
        MyBase.OnProgressChanged(e)
        If mProgress Is Nothing Then Exit Sub
        ' User states that are not a NoticeInfo, such as those from direct ReportProgress calls,
        ' are ignored.
        If e.UserState Is Nothing OrElse e.UserState.GetType IsNot GetType(NoticeInfo) Then Exit Sub
        Dim cNotice As NoticeInfo = CType(e.UserState, NoticeInfo)
        Select Case cNotice.iMethod
            Case MethodType.AddProgress
                mProgress.AddProgress()
            Case MethodType.AddStep
                mProgress.AddStep()
            Case MethodType.DisposeProgress
                mProgress.Dispose()
            ' RunTime and Stoped compute their result on the caller's thread, so these codes
            ' trigger no action here.
            Case MethodType.RunTime

            Case MethodType.Stoped

            Case MethodType.SetCaption
                ' sPara elements are Object and are converted to the target parameter types at
                ' call time.
                mProgress.SetCaption(cNotice.sPara(0))
            Case MethodType.SetProgressStep1
                mProgress.SetProgressStep(cNotice.sPara(0))
            Case MethodType.SetProgressStep2
                mProgress.SetProgressStep(cNotice.sPara(0), cNotice.sPara(1))
            Case MethodType.SetProgressValue1
                mProgress.SetProgressValue(cNotice.sPara(0))
            Case MethodType.SetProgressValue2
                mProgress.SetProgressValue(cNotice.sPara(0), cNotice.sPara(1))
            Case MethodType.SetTipText
                mProgress.SetTipText(cNotice.sPara(0))
        End Select
    End Sub

End Class
