''' <summary>
''' Contract a long task uses to drive a progress display: set text and bar values, poll Stoped for
''' cancellation, read elapsed RunTime, then Dispose.
''' </summary>
Public Interface IProgress
    Sub SetTipText(ByVal sTipTxt As String)
    Sub Dispose()
    Function Stoped() As Boolean
    Sub SetProgressValue(ByVal maxStep As Int32, ByVal currentStep As Integer)
    Sub SetProgressValue(ByVal currentStep As Integer)
    Sub SetProgressStep(ByVal maxStep As Int32, ByVal currentStep As Int32)
    Sub SetProgressStep(ByVal currentStep As Int32)
    Sub SetCaption(ByVal sCaption As String)
    Sub AddStep()
    Sub AddProgress()
    Function RunTime() As String
End Interface
