' Reads a menu configuration DataSet (decrypted or plain XML) and uses its tMenu table to choose a
' form class in a DLL, create it by reflection and show it modally. Both constructors fix the
' config file and the folder DLLs are loaded from. OnLoadDllAuto first tries a configured RunForm
' id. Otherwise it rebuilds the "00xx" auto rows by asking each detail row's class for its
' OnP8Search list and launches the first one, falling back to the frmConfig dialog when the list
' is empty. The shared m_ConfigData is edited in memory by that search pass and handed to the
' launched form and to the dialog.
Imports CommLib
Imports System.Windows.Forms
Public Class clsEntry
    ''' <summary>
    ''' Holds the tMenu table and system settings; tMenu rows whose fID starts with "00" and whose
    ''' fLevel is above 1 are replaced on each auto search.
    ''' </summary>
    Private m_ConfigData As DataSet
    Private ArrSearch As New ArrayList
    Private sConfigFile As String = ""
    ''' <summary>
    ''' Folder, ending in a backslash, in which every DLL named by fClass is looked up.
    ''' </summary>
    Private sExecPath As String
    Public Sub New()
        m_ConfigData = New DataSet
        sConfigFile = CommLib.clsFile.AppPath & "pApp\Support.xml"
        sExecPath = CommLib.clsFile.AppPath & "pApp\"
        ' The clsEncrypt flag decides whether the file is decrypted into the DataSet or read as
        ' plain XML.
        If clsEncrypt.bEncrypt Then
            clsEncrypt.DecryptData(m_ConfigData, sConfigFile)
        Else
            m_ConfigData.ReadXml(sConfigFile)
        End If
    End Sub
    Public Sub New(ByVal v_sConfig As String)
        m_ConfigData = New DataSet
        sConfigFile = v_sConfig
        ' Unlike the default constructor, the DLL folder is built by clsFile.GetParentPath from
        ' the config file's directory, and a trailing backslash is added so DLL names can be
        ' appended directly.
        sExecPath = clsFile.GetParentPath(IO.Path.GetDirectoryName(sConfigFile)) & "\"
        If clsEncrypt.bEncrypt Then
            clsEncrypt.DecryptData(m_ConfigData, sConfigFile)
        Else
            m_ConfigData.ReadXml(sConfigFile)
        End If
    End Sub
    Private Function OnSearchAuto() As ArrayList
        Dim tempArrSearch As New ArrayList()
        Dim tempArrList As New ArrayList
        Dim OneData As clsMenu
        Dim oRow As DataRowView

        '删除自动搜索
        Dim dv As New DataView(m_ConfigData.Tables("tMenu"), "fID like '00%' and fLevel>1 ", "fID", DataViewRowState.CurrentRows)
        dv.AllowDelete = True
        ' The upper bound is fixed when the loop starts, and each delete drops the row from this
        ' CurrentRows view, so deleting index 0 every time removes every matching row.
        For i As Integer = 0 To dv.Count - 1
            dv.BeginInit()
            dv.Delete(0)
            dv.EndInit()
        Next
        ' Commits the deletions before new "00xx" rows are added to the same table.
        m_ConfigData.AcceptChanges()

        tempArrSearch = OnP8Search()
        ' When nothing is found the old auto rows are already gone and an empty list is returned.
        If tempArrSearch.Count <= 0 Then Return tempArrList
        dv = m_ConfigData.Tables("tMenu").DefaultView

        dv.AllowNew = True
        For i As Integer = 0 To tempArrSearch.Count - 1
            oRow = dv.AddNew
            oRow.BeginEdit()
            ' Ids follow search order: i=0 gives "0001" and i=11 gives "0012"; past 99 the number
            ' grows to three digits, for example "00100".
            oRow("fID") = "00" & Format$(i + 1, "00")
            oRow("fName") = CType(tempArrSearch(i), Hashtable)("sName")
            oRow("fParent") = "00"
            oRow("fLevel") = "2"
            oRow("fIsDetail") = "1"
            ' May carry a "|sPara" suffix added by OnP8Search, which OnLoadDllManual strips when
            ' it picks the type name.
            oRow("fClass") = CType(tempArrSearch(i), Hashtable)("sClass")
            oRow.EndEdit()

            OneData = New clsMenu
            OneData.fID = oRow("fID")
            OneData.fName = oRow("fName")
            OneData.fParent = oRow("fParent")
            OneData.fLevel = oRow("fLevel")
            OneData.fIsDetail = oRow("fIsDetail")
            OneData.fClass = oRow("fClass")
            tempArrList.Add(OneData)
        Next
        ' Commits the added rows so later DataView lookups by fID find them as current rows.
        m_ConfigData.AcceptChanges()
        Return tempArrList
    End Function
    Public Function OnLoadDllAuto(Optional ByVal vOwner As Object = Nothing, Optional vExportClass As Object = Nothing) As Boolean
        Dim Ret As Boolean
        Dim sRunForm As String = ""
        ' A non-empty RunForm setting launches that id directly and skips the auto search.
        sRunForm = DBExpand.xReadSystemProFile(m_ConfigData, "FormFormat", "RunForm")
        If sRunForm <> "" Then
            Call OnLoadDllManual(sRunForm, vOwner, vExportClass)
            Return Ret
        End If
        ArrSearch = OnSearchAuto()
        If ArrSearch.Count = 0 Then
            Call OnLoadConfig(vOwner)
            Return Ret
        End If
        ' Launches the first auto entry, whose fID is "0001".
        Call OnLoadDllManual(CType(ArrSearch(0), clsMenu).fID, vOwner, vExportClass)
        Return Ret
    End Function

    Public Function OnLoadDllManual(ByVal vfid As String, Optional ByVal vOwner As Object = Nothing, Optional ByVal vExportClass As Object = Nothing) As Boolean

        ' Any runtime error, including a late-bound member the created object lacks, jumps to
        ' ErrHandle, which shows the message and reactivates the owner.
        On Error GoTo ErrHandle
        Dim retClass As Object
        Dim assem As System.Reflection.Assembly
        Dim OneData As clsMenu
        Dim sClassFile As String
        Dim sClassName As String
        Dim sDefaultPath As String
        Dim oType As System.Type
        sDefaultPath = ""

        ' Only a row with this fID and fIsDetail = 1 qualifies; otherwise the unsupported message
        ' is shown.
        OneData = GetclsMenu(vfid)
        If IsNothing(OneData) Then
            MsgBox("暂不支持此财务软件 ! ", MsgBoxStyle.Critical)
            Exit Function
        End If
        OneData.fCollectFormat = DBExpand.xReadSystemProFile(m_ConfigData, "FormFormat", "CollectFormat")

        OneData.fConfigData = m_ConfigData

        ' For fClass "Abc.FrmX#1|p" the DLL is sExecPath & "Abc.dll" and the type is "Abc.FrmX".
        ' With no "." in fClass, Substring raises an error that ErrHandle reports.
        sClassFile = sExecPath & OneData.fClass.Substring(0, OneData.fClass.IndexOf(".")) & ".dll"
        sClassName = Split(Split(OneData.fClass, "|")(0), "#")(0)

        If Not IO.File.Exists(sClassFile) Then
            MsgBox("暂不支持此财务软件 ! ", MsgBoxStyle.Critical)
            Exit Function
        End If

        assem = Reflection.Assembly.LoadFrom(sClassFile)
        oType = assem.GetType(sClassName)
        If IsNothing(oType) Then
            MsgBox("暂不支持此财务软件 ! ", MsgBoxStyle.Critical)
            Exit Function
        End If
        retClass = Activator.CreateInstance(oType)

        ' Late-bound calls: the created type must expose Owner, Text, m_CurPath,
        ' m_CureExportClass, OnStart, ShowInTaskbar and ShowDialog.
        If Not IsNothing(vOwner) Then retClass.Owner = vOwner
        retClass.Text = OneData.fName.Replace(vbCrLf, "")
        ' For a startup path of "D:\Tools" on a fixed or removable drive, the export path is
        ' "D:\数据导出"; any other drive type uses that folder on the desktop.
        Select Case clsComm.xGetDriverType(Application.StartupPath)
            Case IO.DriveType.Fixed, IO.DriveType.Removable
                sDefaultPath = IO.Path.GetPathRoot(Application.StartupPath) & "数据导出"
            Case Else
                sDefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\数据导出"
        End Select
        '赋默认路径
        retClass.m_CurPath = sExecPath
        retClass.m_CureExportClass = vExportClass

        Call retClass.OnStart(OneData.fName.Replace(vbCrLf, ""), sDefaultPath, "", OneData)
        retClass.ShowInTaskbar = False
        ' Modal, so owner activation below runs only after the form closes.
        retClass.ShowDialog()

        If Not IsNothing(vOwner) Then
            retClass.Owner.Activate()
        End If


        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        If Not IsNothing(vOwner) Then
            vOwner.Activate()
        End If
    End Function
    ''' <summary>
    ''' The dialog shares the same DataSet and file path; the selected menu is returned only when
    ''' the dialog ends with OK, otherwise Nothing.
    ''' </summary>
    Public Function OnLoadConfig(Optional ByVal vOwner As Object = Nothing) As clsMenu
        Dim retData As clsMenu = Nothing
        Dim frmConfig As New frmConfig

        frmConfig.m_ConfigData = m_ConfigData
        frmConfig.sConfigFile = sConfigFile
        If IsNothing(vOwner) Then
            frmConfig.StartPosition = FormStartPosition.CenterScreen
        Else
            frmConfig.Owner = vOwner
            frmConfig.StartPosition = FormStartPosition.CenterParent
        End If
        frmConfig.ShowInTaskbar = False
        If frmConfig.ShowDialog() = DialogResult.OK Then
            retData = frmConfig.SelectMenu
        End If
        Return retData

    End Function
    Private Function GetclsMenu(ByVal fid As String) As clsMenu
        Dim retData As New clsMenu
        Dim iRow As Integer = 0
        ' The fid is placed inside quotes in the filter text; only the first matching row is used.
        Dim dvdw As New DataView(m_ConfigData.Tables("tMenu"), "fID = '" & fid & "' and fIsDetail = 1 ", "fID", DataViewRowState.CurrentRows)
        Dim dtMenu As DataTable = dvdw.ToTable()
        If IsNothing(dtMenu) OrElse dtMenu.Rows.Count = 0 Then
            Return Nothing
        End If
        ' Null fID becomes "" and null fID1 to fID3 become 0; the other columns are assigned
        ' without a null check.
        retData.fID = IIf(IsDBNull(dtMenu.Rows(iRow)("fID")), "", dtMenu.Rows(iRow)("fID"))
        retData.fClass = dtMenu.Rows(iRow)("fClass")
        retData.fID1 = IIf(IsDBNull(dtMenu.Rows(iRow)("fID1")), 0, dtMenu.Rows(iRow)("fID1"))
        retData.fID2 = IIf(IsDBNull(dtMenu.Rows(iRow)("fID2")), 0, dtMenu.Rows(iRow)("fID2"))
        retData.fID3 = IIf(IsDBNull(dtMenu.Rows(iRow)("fID3")), 0, dtMenu.Rows(iRow)("fID3"))
        retData.fIsDetail = dtMenu.Rows(iRow)("fIsDetail")
        retData.fLevel = dtMenu.Rows(iRow)("fLevel")
        retData.fName = dtMenu.Rows(iRow)("fName")
        retData.fParent = dtMenu.Rows(iRow)("fParent")
        Return retData
    End Function

    Private Function OnP8Search() As ArrayList
        ' With Resume Next, a failing statement is skipped and the loop keeps going, so one bad
        ' row or DLL does not stop the search.
        On Error Resume Next
        Dim sclass As String
        Dim sCompareName As String
        Dim sname As String
        Dim tempArrlist As New ArrayList()
        Dim tableArrList As New ArrayList
        Dim tableHashTable As New Hashtable

        Dim sDt As DataTable
        sDt = searchdata()

        For i As Integer = 0 To sDt.Rows.Count - 1
            sCompareName = sDt.Rows(i)("fName").ToString.Replace(vbCrLf, "")
            sclass = Split(sDt.Rows(i)("fClass"), "#")(0)
            ' A name such as "Name@X" is cut to "Name" before the "@".
            If sCompareName Like "*@*" Then
                sname = Split(sCompareName, "@")(0)
            Else
                sname = sCompareName
            End If

            ' The DLL name is the part of the class name before its first ".", as in
            ' OnLoadDllManual.
            tempArrlist = loadsearchdata(sExecPath & Split(sclass, ".")(0) & ".dll", sclass)
            ' Nothing comes back when the DLL or type is missing or the call fails, and that row
            ' adds no entries.
            If IsNothing(tempArrlist) Then Continue For
            ' With exactly one match, sClass is the fClass part before "#" plus "|sPara" when
            ' sPara is not empty. With several matches, each starts again from the full fClass.
            If tempArrlist.Count = 1 Then
                tableHashTable = New Hashtable
                If CType(tempArrlist(0), Hashtable)("sPara") <> "" Then
                    sclass = sclass & "|" & CType(tempArrlist(0), Hashtable)("sPara")
                End If
                tableHashTable.Add("sName", CType(tempArrlist(0), Hashtable)("sName"))
                tableHashTable.Add("sClass", sclass)
                tableArrList.Add(tableHashTable)
            Else
                For n As Integer = 0 To tempArrlist.Count - 1
                    sclass = sDt.Rows(i)("fClass")
                    tableHashTable = New Hashtable
                    If CType(tempArrlist(n), Hashtable)("sPara") <> "" Then
                        sclass = sclass & "|" & CType(tempArrlist(n), Hashtable)("sPara")
                    End If
                    tableHashTable.Add("sName", CType(tempArrlist(n), Hashtable)("sName"))
                    tableHashTable.Add("sClass", sclass)
                    tableArrList.Add(tableHashTable)
                Next
            End If
        Next
        Return tableArrList
    End Function

    ''' <summary>
    ''' Returns every non-"00" detail row's fName and fClass, plus its parent row's fName in
    ''' fParName.
    ''' </summary>
    Private Function searchdata() As DataTable
        Dim oDataTable As New DataTable("tMenu")
        Dim oColumn As DataColumn
        Dim oRow As DataRow
        Dim sDt As DataTable

        oColumn = New DataColumn("fName")
        oDataTable.Columns.Add(oColumn)
        oColumn = New DataColumn("fClass")
        oDataTable.Columns.Add(oColumn)
        oColumn = New DataColumn("fParName")
        oDataTable.Columns.Add(oColumn)

        Dim dv As New DataView(m_ConfigData.Tables("tMenu"), "not fID like '00%' and fIsDetail = 1", "fID", DataViewRowState.CurrentRows)
        sDt = dv.ToTable()

        For i As Integer = 0 To sDt.Rows.Count - 1
            oRow = oDataTable.NewRow
            oRow("fName") = sDt.Rows(i)("fName")
            oRow("fClass") = sDt.Rows(i)("fClass")
            ' Reuses the same view with a new filter to find the parent row by fID.
            dv.RowFilter = "fID='" & sDt.Rows(i)("fParent") & "'"
            oRow("fParName") = dv.ToTable().Rows(0)("fName")
            oDataTable.Rows.Add(oRow)
        Next

        Return oDataTable
    End Function

    ''' <summary>
    ''' Creates vType from vDll and returns its own OnP8Search result, a list whose Hashtables the
    ''' caller reads by "sName" and "sPara".
    ''' </summary>
    Private Function loadsearchdata(ByVal vDll As String, ByVal vType As String) As ArrayList
        On Error GoTo ErrHandle

        If Not IO.File.Exists(vDll) Then
            Return Nothing
        End If

        Dim assem As System.Reflection.Assembly
        Dim retClass
        assem = Reflection.Assembly.LoadFrom(vDll)
        Dim oType As System.Type
        oType = assem.GetType(vType)
        If IsNothing(oType) Then
            Return Nothing
        End If
        retClass = Activator.CreateInstance(oType)

        ' Late-bound call, so a type without OnP8Search raises an error that ErrHandle turns into
        ' Nothing.
        Return retClass.OnP8Search()
ErrHandle:
        Return Nothing
    End Function

End Class
