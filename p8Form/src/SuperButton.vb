' Wraps one menu item that acts as a button with an optional drop-down list, exposes that list as
' item texts, and reports every click through one event carrying the clicked text. Clicking the
' top item raises the event only when it has no drop-down entries; otherwise each entry click
' raises it with that entry's text.
Imports System.Windows.Forms


Public Class SuperButton
    Dim mArrItems As ArrayList
    Public Property ArrItems() As ArrayList
        Get
            ' The list is rebuilt from the current drop-down texts on every read, hidden entries
            ' included.
            mArrItems = New ArrayList
            Dim i As Integer
            For i = 0 To DefaultMenuItem.DropDownItems.Count - 1
                mArrItems.Add(DefaultMenuItem.DropDownItems.Item(i).Text)
            Next
            Return mArrItems
        End Get
        Set(ByVal value As ArrayList)
            mArrItems = value
            If IsNothing(mArrItems) Then Exit Property
            Dim i As Integer
            For i = 0 To mArrItems.Count - 1
                ' Entries are appended after any existing drop-down items; none are removed first.
                DefaultMenuItem.DropDownItems.Add(mArrItems.Item(i))
            Next
        End Set
    End Property
    Sub HideItem(ByVal vName As String)
        Dim i As Integer
        For i = 0 To DefaultMenuItem.DropDownItems.Count - 1
            If DefaultMenuItem.DropDownItems.Item(i).Text = vName Then
                DefaultMenuItem.DropDownItems.Item(i).Visible = False
            End If
        Next
    End Sub
    Dim mShowTxt As String
    Public Property ShowTxt() As String
        Get
            Return mShowTxt
        End Get
        Set(ByVal value As String)
            mShowTxt = value
            ' In Visual Basic, Nothing also equals an empty string, so both leave the displayed
            ' text unchanged.
            If mShowTxt = "" Then
                Exit Property
            Else
                DefaultMenuItem.Text = mShowTxt
            End If
        End Set
    End Property
    Public Event EventClick(ByVal strShowTxt As String)
    Private Sub DefaultMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DefaultMenuItem.Click
        If DefaultMenuItem.DropDownItems.Count = 0 Then
            RaiseEvent EventClick(DefaultMenuItem.Text)
        End If
    End Sub

    Private Sub DefaultMenuItem_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles DefaultMenuItem.DropDownItemClicked
        RaiseEvent EventClick(e.ClickedItem.Text)
    End Sub
   
End Class
