''' <summary>
''' Help window that loads a local page into a WebBrowser and can then auto-click a link inside it.
''' Assigning UrlPath passes a "|"-separated string of file path, link id and caption suffix, and
''' navigation starts at once. When the document completes, the handler finds the link by id,
''' updates the caption and clicks it. The bolloadfirst flag limits that auto-click to the first
''' page loaded.
''' </summary>
Public Class frmHelp
    Private mUrlPath As String = ""
    Public Property UrlPath() As String
        Get
            Return mUrlPath
        End Get
        Set(ByVal value As String)
            mUrlPath = value
            ' Navigation starts inside the setter, so the form's browser must exist before UrlPath
            ' is assigned.
            showUrl()
        End Set
    End Property
    Private strPar() As String
    Private iIndex As Integer = 0
    Private bolloadfirst As Boolean = True
    Private Sub showUrl()
        On Error Resume Next
        If mUrlPath = "" Then Exit Sub
        strPar = Split(mUrlPath, "|")
        ' A missing file stops silently; On Error Resume Next also hides any failure in the split
        ' or navigation.
        If Not IO.File.Exists(strPar(0)) Then Exit Sub
        iIndex = 0
        If iIndex < strPar.Length Then
            bolloadfirst = True
            wbHelp.DocumentText = "正在加载,请稍等..."
            wbHelp.Navigate(strPar(iIndex))
        End If
    End Sub
    Private Sub WebError(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementErrorEventArgs)
    End Sub
    Private Sub wbHelp_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbHelp.DocumentCompleted
        iIndex = 1
        On Error Resume Next
        If Not bolloadfirst Then Exit Sub
        ' Needs all three parts, e.g. "help.htm|lnk3|Export" matches the link with id "lnk3" and
        ' sets the caption to "帮助文档 -Export".
        If strPar.Length > 2 Then
            Dim hStr As HtmlDocument = wbHelp.Document
            Dim hLinks As HtmlElementCollection = hStr.Links
            For Each ihtml As Object In hLinks
                If ihtml.Id = strPar(1) Then
                    Me.Text = "帮助文档 -" & strPar(2)
                    ihtml.InvokeMember("click")
                    ' Clearing the flag stops the page loaded by the click from triggering another
                    ' auto-click on its own DocumentCompleted.
                    bolloadfirst = False
                End If
            Next
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub frmHelp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        clsFormExpand.setFormBackgroundImage(Me.pnMain)
        clsFormExpand.setAppIcon(Me)
        wbHelp.ScriptErrorsSuppressed = True '隐藏错误信息
    End Sub


End Class
