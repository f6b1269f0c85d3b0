' Wraps a ProgressBars window behind the IProgress interface. A constructor creates the window,
' places it over the given owner form or in the centre of the screen, and shows it at once. Every
' later member first asks OnCheckProgressObjExists whether the window is still usable, and does
' nothing if it is not. Calls made after Dispose, or after the window has closed, are therefore
' ignored. Each member traps runtime errors with On Error and returns its default value instead of
' raising them.
Imports System.Drawing
Imports System.Windows.Forms
Imports SysProg

Public Class clsProgress
    Implements IProgress


    Sub New(ByVal mFrmPara As Form)
        On Error GoTo L1

        ' On a new instance the field is still Nothing, so this always creates a ProgressBars with
        ' its default layout.
        If Not OnCheckProgressObjExists() Then mProgressBars = New ProgressBars()

        ' An owner whose location is (0,0) is treated like no owner, and the window is centred on
        ' the screen.
        If mFrmPara Is Nothing OrElse mFrmPara.Location.IsEmpty Then
            mProgressBars.StartPosition = FormStartPosition.CenterScreen
        Else
            mProgressBars.Owner = mFrmPara
            mProgressBars.StartPosition = FormStartPosition.Manual
            ' Take an owner at (100,50) sized 800x600 and a window 300 wide with a FormHeight of
            ' 120. X is 100 + 400 - 150 = 350 and Y is 50 + 300 - 60 = 290.
            mProgressBars.Location = New Point(mFrmPara.Location.X + (((mFrmPara.Width / 2) - (mProgressBars.Width / 2))), mFrmPara.Location.Y + (((mFrmPara.Height / 2) - (mProgressBars.FormHeight / 2))))
        End If
        mProgressBars.Show()
L1:
    End Sub
    ''' <summary>
    ''' Placement matches the other constructor, but ProgressBars is built with the chosen
    ''' iProgressBarType layout.
    ''' </summary>
    Sub New(ByVal mIProgressBarType As iProgressBarType, ByVal mFrmPara As Form)
        On Error GoTo L1

        If Not OnCheckProgressObjExists() Then mProgressBars = New ProgressBars(mIProgressBarType)

        If mFrmPara Is Nothing OrElse mFrmPara.Location.IsEmpty Then
            mProgressBars.StartPosition = FormStartPosition.CenterScreen
        Else
            mProgressBars.Owner = mFrmPara
            mProgressBars.StartPosition = FormStartPosition.Manual
            mProgressBars.Location = New Point(mFrmPara.Location.X + (((mFrmPara.Width / 2) - (mProgressBars.Width / 2))), mFrmPara.Location.Y + (((mFrmPara.Height / 2) - (mProgressBars.FormHeight / 2))))
        End If

        mProgressBars.Show()
L1:
    End Sub

    ''' <summary>
    ''' Dispose sets this once. From then on OnCheckProgressObjExists reports False, even while the
    ''' form object still exists.
    ''' </summary>
    Private mDisposing As Boolean = False

    Private mTime As TimeSpan
    Private mProgressBars As ProgressBars = Nothing
    Enum iProgressBarType
        iNoBar = 0 '不带进度条
        iOneBar = 1 '带一个进度条
        iDoubleBar = 2 '带两个进度条
        iNoBarWithTime = 3
        iOneBarWithTime = 4
        iDoubleBarWithTime = 5
    End Enum

    Public Sub xSetTipText(ByVal sTipTxt As String) Implements IProgress.SetTipText
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetTipText(sTipTxt)
        End If
        Exit Sub
L0:
    End Sub
    ''' <summary>
    ''' The flag is raised first so that no forwarded call runs while the window is being closed. A
    ''' second Dispose does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IProgress.Dispose
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mDisposing = True
            mProgressBars.Hide()
            mProgressBars.Owner = Nothing
            mProgressBars.Close()
            mProgressBars = Nothing
        End If
        Exit Sub
L0:
    End Sub


    ''' <summary>
    ''' Returns True once the window is gone, so a polling loop ends after Dispose or after the
    ''' window closes. A trapped error returns False.
    ''' </summary>
    Public Function xStoped() As Boolean Implements IProgress.Stoped
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            xStoped = mProgressBars.xStoped
        Else
            xStoped = True
        End If

        Exit Function
L0:
    End Function
    ''' <summary>
    ''' Passes 1 as the last argument to ProgressBars.xSetProgressValue. xSetProgressStep makes the
    ''' same call with 2.
    ''' </summary>
    Public Sub xSetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetProgressValue(maxStep, currentStep, 1)
        End If
        Exit Sub
L0:
    End Sub

    Public Sub xSetProgressValue(ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetProgressValue(currentStep, 1)
        End If
        Exit Sub
L0:
    End Sub


    Public Sub xSetProgressStep(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressStep
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetProgressValue(maxStep, currentStep, 2)
        End If
        Exit Sub
L0:
    End Sub

    Public Sub xSetProgressStep(ByVal currentStep As Integer) Implements IProgress.SetProgressStep
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetProgressValue(currentStep, 2)
        End If
        Exit Sub
L0:
    End Sub


    Public Sub SetCaption(ByVal sCaption As String) Implements IProgress.SetCaption
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xSetCaption(sCaption)
        End If
        Exit Sub
L0:
    End Sub

    Public Sub xAddStep() Implements IProgress.AddStep
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xAddStep()
        End If

        Exit Sub
L0:
    End Sub

    ''' <summary>
    ''' Uses the same ProgressBars.xAddStep call as xAddStep.
    ''' </summary>
    Public Sub AddProgress() Implements IProgress.AddProgress
        On Error GoTo L0
        If OnCheckProgressObjExists() Then
            mProgressBars.xAddStep()
        End If
        Exit Sub
L0:
    End Sub
    ''' <summary>
    ''' Returns "null" when the window is gone or an error occurs. TimeSpan.Hours excludes whole
    ''' days, so 1 h 5 min 9 s gives "01:05:09" and 26 hours shows as "02:00:00".
    ''' </summary>
    Public Function RunTime() As String Implements IProgress.RunTime
        On Error GoTo L0
        RunTime = "null"
        If OnCheckProgressObjExists() Then
            mTime = mProgressBars.xRunTime()
            RunTime = mTime.Hours.ToString("00") + ":" + mTime.Minutes.ToString("00") + ":" + mTime.Seconds.ToString("00")
        End If

        Exit Function
L0:
    End Function



    ''' <summary>
    ''' Starts from False so that a trapped error reports the window as unusable. IsDisposed covers
    ''' a window the user has closed.
    ''' </summary>
    Private Function OnCheckProgressObjExists() As Boolean
        On Error GoTo L0
        OnCheckProgressObjExists = False
        OnCheckProgressObjExists = Not (mDisposing OrElse mProgressBars Is Nothing OrElse mProgressBars.IsDisposed)
        Exit Function
L0:
    End Function
End Class
