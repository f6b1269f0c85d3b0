''' <summary>
''' A modeless find dialog. OnStart fills the search box and shows the form, owned by objOwner when
''' one is given. Search Next raises EventSearch with the text and three option states, so the
''' event's subscriber does the actual search.
''' </summary>
Public Class frmSearchValue
    Private mSearchValue As String = ""
    Public Event EventSearch(ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean, ByVal bDirectDown As Boolean)
    Public Sub OnStart(ByVal sValue As String, ByVal objOwner As Form)
        mSearchValue = sValue
        Me.txtSearch.Text = mSearchValue
        ' If the dialog is already open, only the search text is replaced.
        If Not Me.Visible Then
            If objOwner Is Nothing Then
                Me.Show()
            Else
                Me.Show(objOwner)
            End If
        End If
    End Sub
    Private Sub frmSearchValue_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CommLib.clsFormExpand.setFormBackgroundImage(Me)
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSearchNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchNext.Click
        ' Empty text raises no event.
        If Me.txtSearch.Text = "" Then Exit Sub
        RaiseEvent EventSearch(Me.txtSearch.Text, Me.chkAll.Checked, Me.chkSize.Checked, Me.rdoDown.Checked)
    End Sub

End Class
