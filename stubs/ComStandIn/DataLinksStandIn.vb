' Stand-in for the OLE DB data link dialog (the COM class DataLinks, "Data Link Properties"), which
' can't be had here: a plain dialog in which the connection string is typed or edited. Members: those
' p8Form frmConn.txtConn_DoubleClick uses (PromptNew, PromptEdit).
Imports System.Runtime.InteropServices

<ProgId("DataLinks")>
Public Class DataLinks
    ''' <summary>新建连接串; 返回带该串的 ADODB.Connection, 取消时返回 Nothing。</summary>
    Public Function PromptNew() As Object
        Dim s As String = xPrompt("")
        If s Is Nothing Then Return Nothing
        Dim cn As New AdoConnection
        cn.ConnectionString = s
        Return cn
    End Function

    ''' <summary>编辑连接对象的连接串; 确定时写回并返回 True。</summary>
    Public Function PromptEdit(ByRef ADOConnection As Object) As Boolean
        Dim s As String = xPrompt(ADOConnection.ConnectionString)
        If s Is Nothing Then Return False
        ADOConnection.ConnectionString = s
        Return True
    End Function

    Private Function xPrompt(ByVal sConn As String) As String
        Using f As New Form With {.Text = "数据链接属性", .ClientSize = New Size(420, 110), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
            Dim txt As New TextBox With {.Name = "txtConnectionString", .Text = sConn, .Multiline = True, .Bounds = New Rectangle(10, 10, 400, 56)}
            Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Bounds = New Rectangle(250, 76, 75, 25)}
            Dim btnCancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(335, 76, 75, 25)}
            f.Controls.AddRange(New Control() {txt, btnOK, btnCancel})
            f.AcceptButton = btnOK : f.CancelButton = btnCancel
            If f.ShowDialog() <> DialogResult.OK Then Return Nothing
            Return txt.Text
        End Using
    End Function
End Class
