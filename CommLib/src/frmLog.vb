''' <summary>
''' Shows log text read through clsFile.xReadLogs in a text box and lets the user save that text to
''' a file. LoadFile fills the box, and the Save button writes its current contents.
''' </summary>
Public Class frmLog
    Dim mStreamReader As IO.StreamReader

    Private Sub frmLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        clsFormExpand.setFormBackgroundImage(Me)
        clsFormExpand.setAppIcon(Me)
    End Sub
    Public Sub LoadFile(ByVal sPath As String)
        txtLog.Text = clsFile.xReadLogs(sPath)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim sFileName As String = ""
        sfd.FileName = "导出报告.txt"
        sfd.Filter = "文本文件|*.txt"
        ' The dialog opens at the root of the drive the application runs from.
        sfd.InitialDirectory = IO.Path.GetPathRoot(Application.StartupPath)
        sfd.RestoreDirectory = True
        If sfd.ShowDialog() = DialogResult.OK Then
            sFileName = sfd.FileName
            ' Deleting first makes AppendAllText produce a fresh file instead of adding to old
            ' contents.
            If IO.File.Exists(sFileName) Then
                IO.File.Delete(sFileName)
            End If
            IO.File.AppendAllText(sFileName, txtLog.Text)
        End If
    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
