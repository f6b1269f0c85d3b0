''' <summary>
''' Lists database names from a data reader as checkable items and returns the checked ones to the
''' caller through mRet. OnLoadData fills the list and the backup button reads it back; mRet becomes
''' an array with rows 0 and 1 holding each checked item's position and name, or an empty string
''' when exit is pressed.
''' </summary>
Public Class frmSQL
    Dim m_clsComm As New CommLib.clsComm
    Public mRet As Object

    Private Sub frmSQL_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call CommLib.clsFormExpand.setFormBackgroundImage(Me.Panel2)
    End Sub

    Public Function OnLoadData(ByVal r As System.Data.Common.DbDataReader)
        ' Any failing row read or format is skipped silently and the loop continues.
        On Error Resume Next

        Dim i As Integer
        OnLoadData = Nothing
        Do While r.Read
            i = CommLib.clsComm.xFormat(r.Item("Position"), CommLib.clsComm.iDataFormat.iInteger)
            Dim strName As String = CommLib.clsComm.xFormat(r.Item("DatabaseName"), CommLib.clsComm.iDataFormat.iString)

            Dim obj As ListViewItem = Me.lvwData.Items.Add(strName)
            obj.Tag = "X" & i
        Loop
    End Function

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        mRet = ""
        Me.Close()
    End Sub

    Private Sub btnBackUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackUp.Click
        Dim iSelectCount As Integer = -1
        ' Starting at (1, 0) means ReDim Preserve only ever grows the last dimension, the only one
        ' it may change.
        ReDim mRet(1, iSelectCount + 1)
        Dim strDBName As String
        For i As Integer = 0 To Me.lvwData.Items.Count - 1
            If Me.lvwData.Items.Item(i).Checked = True Then
                iSelectCount += 1
                ReDim Preserve mRet(1, iSelectCount)
                strDBName = Me.lvwData.Items.Item(i).Text
                mRet(0, iSelectCount) = CommLib.clsComm.xFormat(Mid(Me.lvwData.Items.Item(i).Tag, 2), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                mRet(1, iSelectCount) = strDBName
            End If
        Next i

        ' When nothing is checked the form stays open, and mRet keeps its initial single empty
        ' column.
        If iSelectCount <> -1 Then
            Me.Close()
        Else
            CommLib.ModPub.MsgBox("请选择需要恢复的数据库!", MsgBoxStyle.Information, "")
        End If
    End Sub
End Class
