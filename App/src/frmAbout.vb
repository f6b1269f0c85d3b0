' Shows an about dialog with the running assembly's version and an optional configured image, and
' closes on Escape or on a click on the picture or panel. On load, the version label is filled
' first, then OnFormatForm reads an image name from configuration and loads it, swallowing any
' error.
Imports System.Data.SqlClient
Imports CommLib
Imports SysProg
Imports SysProg.DB


Public Class frmAbout

    Private Function getversion() As String
        On Error Resume Next
        getversion = "V 8.0"
        getversion = "V " & Split(Split(System.Reflection.Assembly.GetExecutingAssembly.FullName, ",")(1), "=")(1)
    End Function

    Private Sub frmAbout_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion.Text = getversion()
        OnFormatForm()
    End Sub

    Private Sub lblSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSite.Click
        On Error Resume Next
        ' Failures to start the browser are ignored.
        Diagnostics.Process.Start("http://www.contoso.example")
    End Sub

    Private Sub lblSite_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSite.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub lblSite_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSite.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub picleft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMain.Click, pnMain.Click
        Me.Close()
    End Sub

    Private Sub OnFormatForm()
        On Error GoTo ErrHandle
        Dim strIcon As String, ImgObj As Object
        strIcon = xReadSystemProFile(fConfigData, "FormFormat", "image-about")
        ImgObj = xGetImage(fConfigData, strIcon)
        ' Without an image, the picture set in the designer stays.
        If Not IsNothing(ImgObj) Then
            picMain.SizeMode = PictureBoxSizeMode.StretchImage
            picMain.Image = ImgObj
        End If
' Errors jump here, leaving the form as designed.
ErrHandle:
    End Sub
End Class
