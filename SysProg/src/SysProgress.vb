' Wraps a progress window that callers drive through IProgress. The constructor builds and shows
' the window at once, placing it by the parent form: centered on screen, owned and kept centered
' over a top-level parent, or embedded as a child control. Every later call first asks
' CheckProgressObjExists whether the window is still alive, forwards to it, and swallows any
' exception. After Dispose, calls do nothing and Stoped reports True.
Imports System.Windows.Forms
Imports System.Drawing
Imports SysProg.SysProgress
Imports System.Windows


Public Class SysProgress
    Implements IProgress
    ''' <summary>
    ''' Set once by Dispose and never cleared, so CheckProgressObjExists rejects every call from
    ''' that point on.
    ''' </summary>
    Dim mDisposing As Boolean = False
    Dim mFrmProgress As FrmProgress = Nothing
    Dim mFrmParent As Form
    Private mFormStyle As FormStyle
    Private mAviType As AviType
    ''' <summary>
    ''' Powers of two that combine with Or; iUp_Down is 0, so it applies when iLeft_Right is absent.
    ''' The default of 3 is iLeft_Right Or iShowTime (1 + 2).
    ''' </summary>
    Public Enum FormStyle
        iUp_Down = 0
        iLeft_Right = 1
        iShowTime = 2
        iShowProg = 4
        iShowStop = 8
        iShowStep = 16
    End Enum
    Public Enum AviType
        iNone = 0
        iCopy = 101
        iFind = 102
        iDB = 103
    End Enum
    Public Sub New(ByVal _FrmPara As Form, Optional ByVal iFormStyle As FormStyle = 3, Optional ByVal iAviType As AviType = AviType.iFind)
        mFrmParent = _FrmPara
        mFormStyle = iFormStyle
        mAviType = iAviType
        RunProgress()
    End Sub

    Private Sub RunProgress()
        Try
            If CheckProgressObjExists() = False Then
                mFrmProgress = New FrmProgress(mFormStyle, mAviType)
            End If

            ' Center on screen when there is no parent, the parent sits at (0,0), or the parent is
            ' no larger than the window in width or height.
            If mFrmParent Is Nothing OrElse mFrmParent.Location.IsEmpty OrElse mFrmParent.Width <= mFrmProgress.Width OrElse mFrmParent.Height <= mFrmProgress.Height Then
                mFrmProgress.StartPosition = FormStartPosition.CenterScreen
            ElseIf mFrmParent.TopLevel Then
                mFrmProgress.Owner = mFrmParent
                mFrmProgress.StartPosition = FormStartPosition.Manual
                AddHandler mFrmParent.LocationChanged, AddressOf Me.MoveCenter
                mFrmProgress.Location = New System.Drawing.Point(mFrmParent.Location.X + (mFrmParent.Width / 2 - mFrmProgress.Width / 2), mFrmParent.Location.Y + (mFrmParent.Height / 2 - mFrmProgress.Height / 2))
            Else
                ' A parent that is not top-level hosts the window as a child control, so Left and
                ' Top are relative to the parent and no move handler is attached.
                mFrmProgress.TopLevel = False
                mFrmParent.Controls.Add(mFrmProgress)
                mFrmProgress.BringToFront()
                mFrmProgress.WindowState = FormWindowState.Normal
                mFrmProgress.Left = ((mFrmParent.Width - mFrmProgress.Width) / 2)
                mFrmProgress.Top = ((mFrmParent.Height - mFrmProgress.Height) / 2)
            End If

            mFrmProgress.Show()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Repeats the centering formula from RunProgress; it is attached only for a top-level parent
    ''' and does nothing once the window is gone.
    ''' </summary>
    Private Sub MoveCenter(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.Location = New System.Drawing.Point(mFrmParent.Location.X + (mFrmParent.Width / 2 - mFrmProgress.Width / 2), mFrmParent.Location.Y + (mFrmParent.Height / 2 - mFrmProgress.Height / 2))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetTipText(ByVal sTipTxt As String) Implements IProgress.SetTipText
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetTipText(sTipTxt)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Dispose() Implements IProgress.Dispose
        Try
            If mFrmParent IsNot Nothing Then
                ' The handler is removed before closing so that MoveCenter cannot run against a
                ' closing form, and also when the window was already closed by its stop button.
                RemoveHandler mFrmParent.LocationChanged, AddressOf Me.MoveCenter
            End If
            If CheckProgressObjExists() = True Then
                SyncLock mFrmProgress
                    ' Raised before Hide and Close so CheckProgressObjExists returns False from
                    ' here on, even before the reference is cleared.
                    mDisposing = True
                    mFrmProgress.Hide()
                    mFrmProgress.Owner = Nothing
                    mFrmProgress.Close()
                    mFrmProgress = Nothing
                End SyncLock
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the window's stop flag while it lives and True once it is gone, so a loop polling
    ''' this ends after Dispose or after the window is closed.
    ''' </summary>
    Public Function Stoped() As Boolean Implements IProgress.Stoped
        Try
            If CheckProgressObjExists() = True Then
                Stoped = mFrmProgress.Stoped
            Else
                Stoped = True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The third argument is 1 here and 2 in both SetProgressStep overloads; that number alone
    ''' separates the two kinds of update in FrmProgress.
    ''' </summary>
    Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetProgressValue(maxStep, currentStep, 1)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetProgressValue(ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetProgressValue(currentStep, 1)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetProgressStep(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressStep
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetProgressValue(maxStep, currentStep, 2)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetProgressStep(ByVal currentStep As Integer) Implements IProgress.SetProgressStep
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetProgressValue(currentStep, 2)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetCaption(ByVal sCaption As String) Implements IProgress.SetCaption
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.SetCaption(sCaption)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub AddStep() Implements IProgress.AddStep
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.AddStep()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub AddProgress() Implements IProgress.AddProgress
        Try
            If CheckProgressObjExists() = True Then
                mFrmProgress.AddProgress()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Formats the elapsed TimeSpan as two-digit hours, minutes and seconds, e.g. 1 h 5 min 9 s
    ''' gives 01:05:09; only the Hours component is read, so days are not shown. The text null comes
    ''' back when the window is gone or reading fails.
    ''' </summary>
    Public Function RunTime() As String Implements IProgress.RunTime
        Dim tmpRunTime As TimeSpan
        Try
            RunTime = "null"
            If CheckProgressObjExists() = True Then
                tmpRunTime = mFrmProgress.RunTime
                RunTime = tmpRunTime.Hours.ToString("00") & ":" & tmpRunTime.Minutes.ToString("00") & ":" & tmpRunTime.Seconds.ToString("00")
            End If

        Catch ex As Exception
            RunTime = "null"
        Finally
            tmpRunTime = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Liveness test shared by every member: not disposing, a reference set, and the form not
    ''' disposed, which also covers a window closed from its own stop button.
    ''' </summary>
    Private Function CheckProgressObjExists() As Boolean
        CheckProgressObjExists = False
        Try
            CheckProgressObjExists = (mDisposing = False AndAlso mFrmProgress IsNot Nothing AndAlso mFrmProgress.IsDisposed = False)
        Catch ex As Exception

        End Try
    End Function

End Class
