''' <summary>
''' 帮助信息传递事件对象
''' </summary>
''' <remarks></remarks>
Public Class P8HelpEventAgrs : Inherits HelpEventArgs

    ''' <summary>
    ''' Extra help text carried alongside the mouse position that the base HelpEventArgs holds.
    ''' </summary>
    Private mHelpPara As String
    Public Property sHelpPara() As String
        Get
            Return mHelpPara
        End Get
        Set(ByVal value As String)
            mHelpPara = value
        End Set
    End Property

    ''' <summary>
    ''' The mouse position goes to the HelpEventArgs base, and the help text is stored in mHelpPara.
    ''' </summary>
    Public Sub New(ByVal mousePos As System.Drawing.Point, ByVal _mHelpPara As String)
        MyBase.New(mousePos)
        mHelpPara = _mHelpPara
    End Sub
End Class
