Imports System.IO
Imports System.Data.OleDb
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand

Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

    Public Delegate Sub degLoadServer(ByVal aryItems As ArrayList)
    Public Enum eLoadType
        Acct
        AcctMore
    End Enum

    Private Sub m_ClsForm_DbChange(ByVal sCon As String) Handles m_ClsForm.DbChange
        Dim sANY_ID As String = ""
        Dim sANY_Pass As String = ""
        Dim sANY_Para As String = ""
        ' Returns early when the connection string is unchanged or the database type is not SQL Anywhere.
        ' Both operands of Or are always evaluated.
        If mANYCurrentDbCon = sCon Or m_ClsForm.eDataBaseType <> eDataBaseType.eDB_AnyWhere Then
            Exit Sub
        End If
        ' Storing the string first means a later DbChange with the same string exits early instead
        ' of restarting the engine again.
        mANYCurrentDbCon = sCon
        xGetANYParas(sCon, sANY_Para, sANY_ID, sANY_Pass)
        KillProcess("dbeng*,dbsrv*", True, True)
        OnCloseANY(sANY_ID, sANY_Pass)
        OnLoadANY(sANY_Para, sANY_ID, sANY_Pass)
    End Sub
    Public Sub EnableTranStatus(ByVal bEnable As Boolean)
        Me.pnLeft.Enabled = bEnable
        Me.pnRight.Enabled = bEnable

    End Sub
    Private Sub initExpandObject()
        On Error GoTo ErrorHandle
        If ConfigData Is Nothing Then
            ConfigData = Me.m_ClsMenu.fConfigData
        End If
        If ConfigData Is Nothing Then Exit Sub
        Dim sClass As String = xReadSystemProFile(ConfigData, "FormFormat", "ExpandObject")
        If sClass = "" Then Exit Sub
        Dim zDllFile As String
        ' The DLL name comes from the text before the first dot, e.g. "Ext.Export.Cls" gives
        ' StartupPath\Ext.dll, while GetType below uses the full "Ext.Export.Cls".
        zDllFile = System.Windows.Forms.Application.StartupPath & "\" & Split(sClass, ".")(0) & ".dll"
        If Not File.Exists(zDllFile) Then Exit Sub
        Dim objAsm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(zDllFile)
        Dim objType As Type = objAsm.GetType(sClass)
        If IsNothing(objType) Then Exit Sub

        Dim objFromType As [Object] = Activator.CreateInstance(objType)
        If Not (objFromType Is Nothing) Then
            m_CureExportClass = objFromType
        End If
        Exit Sub
' Any error while loading leaves m_CureExportClass as it was, and no error is reported.
ErrorHandle:
    End Sub

    Private Sub txtExportPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtExportPath.TextChanged
        On Error Resume Next
        ExExportPath = txtExportPath.Text
    End Sub
End Class
