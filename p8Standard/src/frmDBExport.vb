' Exports the tables a user picks from a chosen database into one XML file each, in a folder named
' after the customer under the export path, and writes progress to a log shown when the export
' ends. OnStart must run first: it builds the list column, maps the database-type toolbar items
' and applies any preset connection string. After that, control flows from the database type to
' the server list (OnLoadServer), then the database list (OnLoadDB), then the table list
' (OnLoadTable), and finally to a background export (OnTranProc, WorkProc, CompleteProc). These
' steps share m_eDataBaseType, bolConWithServer and m_P8Client, and the export reuses the client
' that the last table load built.
Imports CommLib
Imports SysProg
Imports System.ComponentModel
Imports System.Threading
Imports p8Form

Public Class frmDBExport
    ''' <summary>
    ''' Export folder for the current run, set by btnTran_Click as export path plus "\" plus
    ''' customer name; WorkProc writes into it and CompleteProc loads its log.
    ''' </summary>
    Private mPath As String
    ''' <summary>
    ''' Progress helper that runs WorkProc in the background; it is created anew for each export in
    ''' OnTranProc.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Public sCaptionName As String = ""
    Public sExportPath As String = ""
    Public m_ClsMenu As clsMenu
    ''' <summary>
    ''' Maps each database-type toolbar item (the key) to its caption (the value); loadCtrlDict
    ''' fills it and both setControlChecked overloads walk it.
    ''' </summary>
    Private m_CtrlItemHas As New Hashtable
    Private m_Thread As Thread
    Private bolLoadServerOk As Boolean = True
    Private m_BatchMode As Boolean = True
    Private m_frmLog As frmLog
    ''' <summary>
    ''' The selected database type; -1 means the "other" toolbar entry before a subtype is picked.
    ''' </summary>
    Private m_eDataBaseType As DBExpand.eDataBaseType
    Private m_ComputersDialog As ComputersDialog
    Private m_P8Client As CommLib.P8Client
    Private iTranCount As Integer = 0            '需要导出的数量
    '---------------------------------------------------------
    Private bolConWithServer As Boolean = True   'TRUE HAVE SERVER FALSE NO SERVER
    ''' <summary>
    ''' Keeps cobServer_SelectedIndexChanged from copying server details into the text boxes until
    ''' the first OnLoadServer call has finished; LoadOK clears it.
    ''' </summary>
    Private bolLoading As Boolean = True 'TRUE LOADING FALSE NO LOADING
    Private frmLog As frmLog
    ''' <summary>
    ''' DSN table filled by OnLoadDSN, with one row per data source and columns for name, driver and
    ''' server.
    ''' </summary>
    Private mDSN(,) As String

    Private Sub iniList()
        ' A single hidden-header column as wide as the client area makes the ListView act as a
        ' plain checked list of table names.
        Me.TVItems.Columns.Add("采集内容")
        TVItems.HeaderStyle = ColumnHeaderStyle.None
        TVItems.CheckBoxes = True
        TVItems.Columns(0).Width = TVItems.ClientSize.Width
    End Sub

    Private Sub frmDBExport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CommLib.clsFormExpand.setFormBackgroundImage(pnRight)
        CommLib.clsFormExpand.setNavigateImage(picTop)
        CommLib.clsFormExpand.setNavigateImage(picTop.Parent)
        CommLib.clsFormExpand.setAppIcon(Me)
        cmdAcct.BackgroundImage = CommLib.clsFormExpand.ResourceManager.GetObject("search")
        cmdServer.BackgroundImage = CommLib.clsFormExpand.ResourceManager.GetObject("search")
        btnLinkSet.ShowTxt = "链接方式"
        ' Centres the link-settings button in its parent panel, since its width is only known
        ' after ShowTxt is set.
        btnLinkSet.Left = (btnLinkSet.Parent.Width - btnLinkSet.Width) / 2
        btnLinkSet.Parent.Refresh()
    End Sub

    Private Sub AdvSet_EventClick(ByVal strShowTxt As String) Handles btnLinkSet.EventClick
        ' The connection dialog needs a concrete type, so the "other" group (-1) is refused until
        ' a subtype is chosen.
        If m_eDataBaseType = -1 Then
            MsgBox("请选择数据库类型！", MsgBoxStyle.Exclamation)
            Return
        End If

        Dim data As New frmConn
        data.m_selectDb = m_eDataBaseType
        data.ShowDialog()
    End Sub

    Private Function GetTranCount() As Integer
        Dim iCount As Integer = 0
        Dim I As Integer
        ' Counts checked table items; btnTran_Click stores the result in iTranCount, which becomes
        ' the progress maximum.
        For I = 0 To TVItems.Items.Count - 1
            If TVItems.Items(I).Checked Then iCount = iCount + 1
        Next I
        Return iCount
    End Function

    Private Sub btnTran_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTran.Click
        ' Validation runs in screen order and stops at the first empty field, putting focus on it,
        ' so the export never starts with a missing name, path, server or table selection.
        If txtCustName.Text = "" Then
            MsgBox("请输入单位名称!", MsgBoxStyle.Information)
            txtCustName.Focus()
            Exit Sub
        End If

        If txtExportPath.Text = "" Then
            MsgBox("请导出数据路径!", MsgBoxStyle.Information)
            txtExportPath.Focus()
            Exit Sub
        End If

        If cobServer.Text = "" Then
            MsgBox("请选择" & lblServer.Text & "!", MsgBoxStyle.Information)
            If cobServer.Enabled Then cobServer.Focus()
            Exit Sub
        End If

        iTranCount = GetTranCount()
        If iTranCount = 0 Then
            MsgBox("请选择导出数据!", MsgBoxStyle.Information)
            If TVItems.Enabled Then TVItems.Focus()
            Exit Sub
        End If

        '检查文件夹名称是否存在，如存在则删除在建立，不存在则建立
        If MsgBox("是否确认开始导出数据?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        ' Example: export path "D:\out" and customer "shop" give "D:\out\shop". A new folder is
        ' created. For an existing folder only Export.log is removed, so the log starts fresh,
        ' while older XML files stay until a table of the same name overwrites them.
        mPath = txtExportPath.Text + "\" + txtCustName.Text
        If Not System.IO.Directory.Exists(mPath) Then
            clsFile.xCreateDir(mPath)
        Else
            System.IO.File.Delete(mPath + "\Export.log")
        End If
        OnTranProc()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnExportPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportPath.Click
        If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtExportPath.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub setControlChecked(ByVal strTxt As String)
        ' Checks the ToolStripButton whose caption equals strTxt and unchecks every other
        ' ToolStripButton; items of other types in the table are left as they are.
        Dim objDic As DictionaryEntry
        Dim iter As IDictionaryEnumerator = m_CtrlItemHas.GetEnumerator
        Do While iter.MoveNext
            objDic = iter.Current
            If objDic.Value.ToString = strTxt Then
                If objDic.Key.GetType Is GetType(ToolStripButton) Then
                    objDic.Key.Checked = True
                End If
            Else
                If objDic.Key.GetType Is GetType(ToolStripButton) Then
                    objDic.Key.Checked = False
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Same as the caption overload, but it matches on the Tag holding the database type, so
    ''' OnStart can mark the right button from a numeric type alone.
    ''' </summary>
    Private Sub setControlChecked(ByVal edb As DBExpand.eDataBaseType)
        Dim objDic As DictionaryEntry
        Dim iter As IDictionaryEnumerator = m_CtrlItemHas.GetEnumerator
        Do While iter.MoveNext
            objDic = iter.Current
            If objDic.Key.tag = edb Then
                If objDic.Key.GetType Is GetType(ToolStripButton) Then
                    objDic.Key.Checked = True
                End If
            Else
                If objDic.Key.GetType Is GetType(ToolStripButton) Then
                    objDic.Key.Checked = False
                End If
            End If
        Loop
    End Sub

    Private Sub refreshControl()
        ' Sets the server label, default login and whether a database can be picked for each type.
        ' Example: for SQL Server on the local machine the user box is left empty, while for a
        ' remote one it becomes "sa".
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                lblServer.Text = "数据源名:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_SQLServer
                lblServer.Text = "服务器名:"
                txtUID.Text = IIf(clsComm.xCheckIsLocal(cobServer.Text), "", "sa")
                txtPWD.Text = ""
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_Oracle
                lblServer.Text = "服 务 名:"
                txtUID.Text = "system"
                txtPWD.Text = "manager"
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_Sybase
                lblServer.Text = "服务器名:"
                txtUID.Text = IIf(clsComm.xCheckIsLocal(cobServer.Text), "", "sa")
                txtPWD.Text = ""
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_Access
                lblServer.Text = "工作组库:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_InterBase
                lblServer.Text = "数据库名:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = False
            Case DBExpand.eDataBaseType.eDB_DB2
                lblServer.Text = "数据库名:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = True
            ' The "other" group keeps the current label and login until a subtype is chosen from
            ' its drop-down.
            Case -1 '其它
            Case Else
                lblServer.Text = "数据位置:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = False
        End Select
        ' Reloads the server list for the new type after the defaults are set; this also ends the
        ' initial loading state through LoadOK.
        OnLoadServer()

        '仅ACCESS时可以导入附加数据库
        cmdAcctMore.Enabled = m_eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    End Sub

    '取得所有服务器
    Private Sub OnLoadServer()
        ' File-based types need no server list, so their empty aryItems only clears the combo.
        ' ODBC sets aryItems to Nothing because OnLoadDSN fills the combo with DSN names itself.
        ' Types not listed also end up with an empty list.
        Dim aryActives As ArrayList
        Dim dtActives As DataTable
        Dim srvData As ClsServerData
        Dim aryItems As New ArrayList
        Try
            cobServer.DataSource = Nothing
            Select Case m_eDataBaseType
                Case DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_InterBase, DBExpand.eDataBaseType.eDB_Paradox, DBExpand.eDataBaseType.eDB_FireBird
                Case DBExpand.eDataBaseType.eDB_ODBC_Dns : aryItems = Nothing : OnLoadDSN()
                Case DBExpand.eDataBaseType.eDB_Oracle
                    aryActives = DBExpand.xGetOracleServer()
                    ' Oracle and Sybase entries carry host, instance, name and port, plus the same
                    ' default login that refreshControl uses for that type, so that selecting an
                    ' entry fills the direct-connection boxes.
                    For I As Integer = 0 To aryActives.Count - 1
                        srvData = New ClsServerData
                        srvData.sIP = CType(aryActives(I), ServerInfo).Host
                        srvData.sInstance = CType(aryActives(I), ServerInfo).Instance
                        srvData.sDisplay = CType(aryActives(I), ServerInfo).ServerName
                        srvData.sPort = CType(aryActives(I), ServerInfo).Port
                        srvData.sUid = "system"
                        srvData.sPwd = "manager"
                        aryItems.Add(srvData)
                    Next
                Case DBExpand.eDataBaseType.eDB_Sybase
                    aryActives = DBExpand.xGetSybaseServer()
                    For I As Integer = 0 To aryActives.Count - 1
                        srvData = New ClsServerData
                        srvData.sIP = CType(aryActives(I), ServerInfo).Host
                        srvData.sInstance = CType(aryActives(I), ServerInfo).Instance
                        srvData.sDisplay = CType(aryActives(I), ServerInfo).ServerName
                        srvData.sPort = CType(aryActives(I), ServerInfo).Port
                        srvData.sUid = "sa"
                        srvData.sPwd = ""
                        aryItems.Add(srvData)
                    Next
                Case DBExpand.eDataBaseType.eDB_SQLServer
                    dtActives = DBExpand.xGetSQLInstance()
                    For I As Integer = 0 To dtActives.Rows.Count - 1
                        srvData = New ClsServerData
                        srvData.sIP = dtActives.Rows(I)("ServerName")
                        ' A NULL instance name becomes empty, so the display text is just the
                        ' server, for example "PC01"; with instance "SQL2008" it becomes
                        ' "PC01\SQL2008". The local check decides between a blank user and "sa".
                        srvData.sInstance = IIf(IsDBNull(dtActives.Rows(I)("InstanceName")), "", dtActives.Rows(I)("InstanceName"))
                        srvData.sDisplay = IIf(srvData.sInstance = "", srvData.sIP, srvData.sIP & "\" & srvData.sInstance)
                        srvData.sPort = ""
                        srvData.sUid = IIf(clsComm.xCheckIsLocal(srvData.sDisplay), "", "sa")
                        srvData.sPwd = ""
                        aryItems.Add(srvData)
                    Next
            End Select

            If Not aryItems Is Nothing Then LoadServer(aryItems)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
        Finally
            ' Runs whether or not enumeration failed, so bolLoading is always cleared after the
            ' first load attempt.
            LoadOK()
        End Try
    End Sub

    Delegate Sub degLoadServer(ByVal aryItems As ArrayList)
    Private Sub LoadServer(ByVal aryItems As ArrayList)
        ' Enumeration may be called from a non-UI thread, so the call is marshalled back through
        ' Invoke before the combo is touched.
        If cobServer.InvokeRequired Then
            Dim D As New degLoadServer(AddressOf LoadServer)
            Me.Invoke(D, New Object() {aryItems})
        Else
            cobServer.Items.Clear()
            If aryItems Is Nothing OrElse aryItems.Count = 0 Then Exit Sub
            For I As Integer = 0 To aryItems.Count - 1
                cobServer.Items.Add(aryItems(I))
            Next I
            ' Items are added but none is selected, so cobServer_SelectedIndexChanged does not
            ' overwrite the login fields until the user picks one.
            cobServer.SelectedIndex = -1
        End If
    End Sub

    Private Sub OnLoadDSN(Optional ByVal sDSN As String = "")
        Dim iPos As Integer
        '-----------------------------------------------------------
        cobServer.Items.Clear()
        Try
            '-----------------------------------------------------------------------
            'DSN,Driver,Server
            '-----------------------------------------------------------------------
            Dim sDSNs() As String = Nothing
            Dim sDSNSplits() As String
            ' Each DSN string is "name,driver,server"; an entry with fewer than three parts
            ' throws, and the Catch reports it and stops filling the list.
            If clsComm.xGetDSNs(sDSNs) > 0 Then
                ' Rows are sized as upper minus lower bound and indexed by iPos, which lines up
                ' when the returned array starts at 0.
                ReDim mDSN(UBound(sDSNs) - LBound(sDSNs), 2)
                For iPos = LBound(sDSNs) To UBound(sDSNs)
                    sDSNSplits = Split(sDSNs(iPos), ",")
                    mDSN(iPos, 0) = sDSNSplits(0)
                    mDSN(iPos, 1) = sDSNSplits(1)
                    mDSN(iPos, 2) = sDSNSplits(2)
                    cobServer.Items.Add(sDSNSplits(0))
                Next iPos
                '----------------------------------------
                If iPos > 0 Then
                    For iPos = 0 To cobServer.Items.Count - 1
                        If cobServer.Items(iPos) = sDSN Then cobServer.SelectedIndex = iPos
                    Next iPos
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
        End Try
    End Sub

    Private Sub initserverbtn()
        ' Only server-based types show the toggle between a named server and direct
        ' IP/instance/port entry. The others hide it and return to named-server mode with the
        ' server panel visible.
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_DB2, DBExpand.eDataBaseType.eDB_Sybase, DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer
                cmbDisplayCheck.Visible = True
            Case Else
                cmbDisplayCheck.Visible = False
                bolConWithServer = True
                cmbDisplayCheck.BackgroundImage = CType(CommLib.clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
                pnCtrlServerSet2.Visible = True
        End Select
    End Sub

    Private Sub OnLoadDB()
        Dim aryCur As New ArrayList
        Dim sSQL As String = ""

        ' Clearing both lists first means that an early exit for an empty server leaves the
        ' database combo cleared and disabled.
        cobDB.Items.Clear()
        cobDB.Enabled = False
        TVItems.Items.Clear()
        Try
            Select Case m_eDataBaseType
                Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                    If cobServer.Text = "" Then Exit Sub
                    ' For ODBC and file-based types the DSN or file path itself is the only
                    ' database choice.
                    cobDB.Items.Add(cobServer.Text)
                Case DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_InterBase, DBExpand.eDataBaseType.eDB_Paradox, DBExpand.eDataBaseType.eDB_FireBird
                    If cobServer.Text = "" Then Exit Sub
                    cobDB.Items.Add(cobServer.Text)
                Case Else
                    m_P8Client = New P8Client(m_eDataBaseType)
                    ' SQL Server and Sybase list their databases while connected to "master"; the
                    ' other server types pass the server text as the database argument.
                    If m_eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer OrElse m_eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                        sSQL = "master"
                    Else
                        sSQL = cobServer.Text
                    End If
                    ' When an enumerated Oracle entry is selected, the toggle is flipped to direct
                    ' mode, so the connection uses the IP, instance and port that the selection
                    ' copied into the text boxes.
                    If Me.CheckIsOracleTNS Then Me.cmbDisplayCheck_Click(Nothing, Nothing)
                    If bolConWithServer Then
                        m_P8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_eDataBaseType, sSQL, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        m_P8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_eDataBaseType, sSQL, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If
                    ' The first element of the returned list is a DataTable whose first column
                    ' holds the database names.
                    aryCur = DBExpand.xSQL_FindDB(m_eDataBaseType, m_P8Client, "", 0)
                    For q As Integer = 0 To CType(aryCur(0), DataTable).Rows.Count - 1
                        cobDB.Items.Add(CType(aryCur(0), DataTable).Rows(q)(0))
                    Next q
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
        End Try

        cobDB.Enabled = True
        ' Selecting the first database raises cobDB_SelectedIndexChanged, which loads that
        ' database's tables at once.
        If cobDB.Items.Count > 0 Then cobDB.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns True only for Oracle in named-server mode when the combo text matches the display
    ''' text of an enumerated ClsServerData entry. A plain string item in the list ends the search
    ''' with False.
    ''' </summary>
    Public Function CheckIsOracleTNS() As Boolean
        Dim bolResult As Boolean = False
        Dim I As Integer
        Try
            If m_eDataBaseType <> DBExpand.eDataBaseType.eDB_Oracle OrElse Not bolConWithServer Then GoTo OOO
            If cobServer.Items.Count = 0 OrElse cobServer.Text = "" Then GoTo OOO
            For I = 0 To cobServer.Items.Count - 1
                If cobServer.Items(I).GetType IsNot GetType(ClsServerData) Then GoTo OOO
                If CType(cobServer.Items(I), ClsServerData).sDisplay = cobServer.Text Then
                    bolResult = True
                    Exit For
                End If
            Next I
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try

OOO:
        Return bolResult
    End Function

    Private Sub OnLoadTable()
        Dim DtTab As DataTable = Nothing
        Dim Pgr As SysProgress = Nothing
        Dim sDB As String = ""
        Dim sOwner As String
        Dim sTable As String
        Dim I As Integer
        '----------------------------------------------------------------
        Try
            TVItems.Items.Clear()
            ' A fresh client bound to the selected database replaces the one from OnLoadDB;
            ' WorkProc and OnShowTable later use this client.
            m_P8Client = New P8Client(m_eDataBaseType)

            sDB = cobDB.Text
            If bolConWithServer Then
                m_P8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_eDataBaseType, sDB, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_P8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_eDataBaseType, sDB, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' For Oracle the selected database text is passed as the second argument; other types
            ' pass an empty string.
            DtTab = DBExpand.xSQL_GetTables(m_P8Client, IIf(m_P8Client.CurDataBaseType = DBExpand.eDataBaseType.eDB_Oracle, cobDB.Text, ""))
            '-----------------------------------------------------------
            If IsNothing(DtTab) OrElse DtTab.Rows.Count = 0 Then Exit Sub
            ' The progress window is only created while the form is visible, because OnStart can
            ' reach this before the form is shown.
            If Me.Visible Then
                Pgr = New SysProgress(Me, SysProgress.FormStyle.iUp_Down, SysProgress.AviType.iNone)
                Pgr.SetTipText("正在读取数据,请稍等...")
            End If
            ' Columns 1 and 2 of each row hold the owner and table name. Example: owner "dbo" and
            ' table "Order Items" become "dbo.[Order Items]". That text is later used both in the
            ' SELECT and as the XML file name.
            For I = 0 To DtTab.Rows.Count - 1
                sTable = clsComm.xFormat(DtTab.Rows(I).Item(2))
                sOwner = clsComm.xFormat(DtTab.Rows(I).Item(1))
                If sTable <> "" Then
                    If InStr(sTable, " ") Then sTable = "[" & sTable & "]"
                    TVItems.Items.Add(IIf(sOwner = "", "", sOwner & ".") & sTable)
                End If
            Next I
            If Me.Visible Then Pgr.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
        Finally
            If Not (Pgr Is Nothing) Then Pgr.Dispose()
        End Try
    End Sub

    Private Sub OnShowTable(ByVal sTable As String)
        Dim myTab As frmDataView
        If sTable = "" Then Exit Sub
        myTab = New frmDataView
        ' The viewer gets the current client, so it reads from the database that was last loaded
        ' into the table list.
        myTab.OnStart(m_P8Client, sTable)
        myTab.ShowDialog()
    End Sub

    Private Sub loadCtrlDict()
        m_CtrlItemHas.Clear()

        ' Each Tag holds the database type that tsTab_ItemClicked and setControlChecked read; the
        ' "other" item gets -1 because its real type comes from its drop-down.
        tsItemODBC.Tag = DBExpand.eDataBaseType.eDB_ODBC_Dns
        m_CtrlItemHas.Add(tsItemODBC, tsItemODBC.Text)
        tsItemSQL.Tag = DBExpand.eDataBaseType.eDB_SQLServer
        m_CtrlItemHas.Add(tsItemSQL, tsItemSQL.Text)
        tsItemSybase.Tag = DBExpand.eDataBaseType.eDB_Sybase
        m_CtrlItemHas.Add(tsItemSybase, tsItemSybase.Text)
        tsItemOracle.Tag = DBExpand.eDataBaseType.eDB_Oracle
        m_CtrlItemHas.Add(tsItemOracle, tsItemOracle.Text)
        tsItemAccess.Tag = DBExpand.eDataBaseType.eDB_Access
        m_CtrlItemHas.Add(tsItemAccess, tsItemAccess.Text)
        tsItemOther.Tag = -1
        m_CtrlItemHas.Add(tsItemOther, tsItemOther.Text)

        tsItemAnyWhere.Tag = DBExpand.eDataBaseType.eDB_AnyWhere
        m_CtrlItemHas.Add(tsItemAnyWhere, tsItemAnyWhere.Text)
        tsItemDB2.Tag = DBExpand.eDataBaseType.eDB_DB2
        m_CtrlItemHas.Add(tsItemDB2, tsItemDB2.Text)
        tsItemDBaseIII.Tag = DBExpand.eDataBaseType.eDB_DBaseIII
        m_CtrlItemHas.Add(tsItemDBaseIII, tsItemDBaseIII.Text)
        tsItemFoxProv.Tag = DBExpand.eDataBaseType.eDB_FoxProv
        m_CtrlItemHas.Add(tsItemFoxProv, tsItemFoxProv.Text)
        tsItemInterBase.Tag = DBExpand.eDataBaseType.eDB_InterBase
        m_CtrlItemHas.Add(tsItemInterBase, tsItemInterBase.Text)
        tsItemParadox.Tag = DBExpand.eDataBaseType.eDB_Paradox
        m_CtrlItemHas.Add(tsItemParadox, tsItemParadox.Text)
        tsItemFireBird.Tag = DBExpand.eDataBaseType.eDB_FireBird
        m_CtrlItemHas.Add(tsItemFireBird, tsItemFireBird.Text)
        tsItemDM.Tag = DBExpand.eDataBaseType.eDB_DM
        m_CtrlItemHas.Add(tsItemDM, tsItemDM.Text)
    End Sub

    ''' <summary>
    ''' StartPara, when given, is "type|server|database|user|password|ip|instance|port"; all eight
    ''' fields must be present. An empty database field triggers a database lookup, while a given
    ''' one is added as the only choice and selected, which loads its tables.
    ''' </summary>
    Public Sub OnStart(ByVal strCaption As String, ByVal strExportPath As String, ByVal StartPara As String, ByVal _clsMenu As clsMenu, Optional ByVal sRemark As String = "")
        iniList()
        loadCtrlDict()
        Me.Text = strCaption
        Label8.Text = strCaption
        txtExportPath.Text = strExportPath

        If StartPara <> "" Then
            Dim sParaArray() As String = Split(StartPara, "|")
            m_eDataBaseType = CInt(sParaArray(0))
            cobServer.Text = sParaArray(1)
            txtUID.Text = sParaArray(3)
            txtPWD.Text = sParaArray(4)
            txtIP.Text = sParaArray(5)
            txtInstance.Text = sParaArray(6)
            txtPort.Text = sParaArray(7)
            If sParaArray(2) = "" Then
                OnLoadDB()
            Else
                cobDB.Items.Clear()
                cobDB.Items.Add(sParaArray(2))
                cobDB.SelectedIndex = 0
                cobDB.Enabled = True
            End If
        Else
            m_eDataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns
        End If
        ' Configuration data, if not already set, is taken from the menu object so that later
        ' connection strings can be built.
        If IsNothing(ConfigData) AndAlso Not IsNothing(_clsMenu) Then ConfigData = _clsMenu.fConfigData

        setControlChecked(m_eDataBaseType)
        refreshControl()
        ' refreshControl has just overwritten the login with type defaults, so the preset user and
        ' password are put back afterwards.
        If StartPara <> "" Then
            txtUID.Text = Split(StartPara, "|")(3)
            txtPWD.Text = Split(StartPara, "|")(4)
        End If
        initserverbtn()
    End Sub

    Private Sub retform()
        ' Switching database type drops every field tied to the previous connection, including the
        ' table list and customer name.
        cobServer.Text = ""
        txtIP.Text = ""
        txtPort.Text = ""
        txtInstance.Text = ""
        txtUID.Text = ""
        txtPWD.Text = ""
        cobDB.Items.Clear()
        TVItems.Items.Clear()
        txtCustName.Text = ""
    End Sub

    Private Sub tsTab_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTab.ItemClicked
        retform()
        ' The order matters: captions are marked, the type is set, then refreshControl reloads
        ' servers for that type and initserverbtn applies the server toggle rules.
        Dim iTag As Object = e.ClickedItem.Tag
        setControlChecked(e.ClickedItem.Text)
        m_eDataBaseType = iTag
        refreshControl()
        initserverbtn()
    End Sub

    Private Sub tsItemOther_DropDownItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsItemOther.DropDownItemClicked
        Dim iTag As Object = e.ClickedItem.Tag
        ' The "other" button takes the caption of the chosen subtype, and the subtype's Tag
        ' becomes the active type.
        tsItemOther.Text = e.ClickedItem.Text
        m_eDataBaseType = iTag
        refreshControl()
        initserverbtn()
    End Sub

    Private Sub cmdServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServer.Click
        Dim sServer As String
        ' Each type gets its own way of picking a source: the ODBC administrator, a file dialog
        ' for single-file databases, a folder for dBase, FoxPro and Paradox, or a network computer
        ' browser for server types.
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_ODBC_Dns : OnConfigDSN()
            Case DBExpand.eDataBaseType.eDB_Access : sServer = clsComm.xGetOpenFileName("*.mdb", "Access文件(*.mdb)|*.mdb|所有文件(*.*)|*.*||", "Access")
            Case DBExpand.eDataBaseType.eDB_AnyWhere : sServer = clsComm.xGetOpenFileName("*.db", "AnyWhere文件(*.db)|*.db|所有文件(*.*)|*.*||", "AnyWhere")
            Case DBExpand.eDataBaseType.eDB_InterBase : sServer = clsComm.xGetOpenFileName("*.gdb", "InterBase文件(*.gdb)|*.gdb|所有文件(*.*)|*.*||", "InterBase")
            Case DBExpand.eDataBaseType.eDB_FireBird : sServer = clsComm.xGetOpenFileName("*.ib", "FireBird文件(*.ib)|*.ib|所有文件(*.*)|*.*||", "FireBird")
            Case DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_Paradox
                '-----------------------------------------------------------------------------
                sServer = xGetSearchPath(DBExpand.xGetDatabaseTypeName(m_eDataBaseType))
                '-----------------------------------------------------------------------------
            Case Else
                m_ComputersDialog = New ComputersDialog()
                If (m_ComputersDialog.GetComputers(Me) = Windows.Forms.DialogResult.OK) Then
                    sServer = m_ComputersDialog.Selected
                Else
                    sServer = ""
                End If
        End Select

        ' The ODBC branch leaves sServer unset, which VB compares as empty, so no database reload
        ' happens here; OnConfigDSN refreshes the DSN list itself.
        If sServer <> "" Then
            cobServer.Text = sServer
            OnLoadDB()
        End If
    End Sub

    Private Function xGetSearchPath(ByVal sTitle As String) As String
        ' Returns the chosen folder, or an empty string on cancel, which makes cmdServer_Click
        ' skip the reload.
        If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then Return fbd.SelectedPath
        Return ""
    End Function

    '打开 ODBC 数据源管理器，关闭后重新加载数据源列表(同 frmP8Form.OnConfigDSN)
    Private Sub OnConfigDSN()
        ' Waiting for the administrator to close makes sure the reload sees DSNs that were added
        ' or changed there.
        Dim p As Process = Process.Start("odbcad32.exe")
        If Not IsNothing(p) Then p.WaitForExit()
        OnLoadDSN(cobServer.Text)
    End Sub

    Private Sub cmdAcct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAcct.Click
        ' A server name is only required in named-server mode; direct mode connects with the IP,
        ' instance and port boxes.
        If cobServer.Text = "" AndAlso bolConWithServer Then
            MsgBox("请选择" & lblServer.Text & "!", MsgBoxStyle.Information)
            Return
        End If
        OnLoadDB()
    End Sub

    Private Sub cmdAcctMore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAcctMore.Click
        Dim sTmp As String
        '----------------------------------------------------------------
        If m_eDataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sTmp = clsComm.xGetOpenFileName("*.mdb", "Access文件(*.mdb)|*.mdb|所有文件(*.*)|*.*||", "Access")
            If sTmp <> "" Then
                cobDB.Items.Clear()
                cobDB.Items.Add(sTmp)
                cobDB.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub cobDB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobDB.SelectedIndexChanged
        ' Proposes the database name without folder or extension as the customer name, which
        ' btnTran_Click then uses as the export subfolder.
        txtCustName.Text = xGetFileNameWOExt(cobDB.Text)
        OnLoadTable()
    End Sub

    ''' <summary>
    ''' Takes the text after the last backslash and before the last dot. Example: "C:\data\shop.mdb"
    ''' gives st1 = 8 and p2 = 12, so Mid returns "shop". With no dot the whole remainder is kept,
    ''' and with no backslash st1 stays 0.
    ''' </summary>
    Function xGetFileNameWOExt(ByVal strSource As String) As String
        On Error Resume Next
        Dim st1%
        Dim model1 As String = ""
        If InStr(strSource, "\") <> 0 Then
            st1 = InStrRev(strSource, "\")
        End If
        Dim p2&
        p2 = InStrRev(strSource, ".") - 1
        If p2 < 0 Then
            p2 = Len(strSource)
        End If
        model1 = Mid(strSource, st1 + 1, (p2 - st1))
        xGetFileNameWOExt = model1
    End Function

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Dim I As Integer
        For I = 0 To TVItems.Items.Count - 1
            TVItems.Items(I).Checked = True
        Next I
    End Sub

    Private Sub cmdSelectRev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectRev.Click
        Dim I As Integer
        For I = 0 To TVItems.Items.Count - 1
            TVItems.Items(I).Checked = Not TVItems.Items(I).Checked
        Next I
    End Sub

    Private Sub cmdSelectKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectKey.Click
        ' Static, so the last pattern is offered again on the next click.
        Static sSelected As String = ""
        Dim sHelp As String
        Dim sKey As String
        Dim I As Integer
        If TVItems.SelectedItems Is Nothing OrElse TVItems.SelectedItems.Count = 0 Then Exit Sub
        sHelp = "? 任意单个字符"
        sHelp += vbCrLf + "*" + " 任意字符"
        sHelp += vbCrLf + "# 任意单个数字(0 - 9)"
        sHelp += vbCrLf + "[字符串] 在字符串中任意单个字符"
        sHelp += vbCrLf + "[!字符串] 不包含在字符串中任意单个字符"
        sKey = InputBox(sHelp, "输入关键字", sSelected)
        If sKey = "" Then Exit Sub
        sSelected = sKey
        ' Uses the VB Like operator with the wildcards listed in the prompt. Matching items are
        ' only ever checked, never unchecked, so repeated searches add to the selection.
        For I = 0 To TVItems.Items.Count - 1
            If TVItems.Items(I).Text Like sSelected Then TVItems.Items(I).Checked = True
        Next I
    End Sub

    Private Sub cmdSelectNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectNone.Click
        Dim I As Integer
        For I = 0 To TVItems.Items.Count - 1
            TVItems.Items(I).Checked = False
        Next I
    End Sub

    Private Sub cmdView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdView.Click
        ' Only the first selected item is shown, read through the current client.
        If TVItems.SelectedItems Is Nothing OrElse TVItems.SelectedItems.Count = 0 Then Exit Sub
        OnShowTable(TVItems.SelectedItems(0).Text)
    End Sub

    Private Sub EnableTranStatus(ByVal bEnable As Boolean)
        ' Both panels are disabled during the export so the user cannot change the connection or
        ' table selection mid-run; CompleteProc enables them again.
        pnLeft.Enabled = bEnable
        pnRight.Enabled = bEnable
    End Sub

    Private Sub OnTranProc()
        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, CType(7, SysProgress.FormStyle), SysProgress.AviType.iFind)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' Sets the progress maximum to the checked-table count, so progress reaches the maximum
        ' when every checked table has been exported.
        TranPgr.SetProgressValue(iTranCount, 0)
        TranPgr.RunWorkerAsync()
    End Sub

    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Dim dsTemp As DataSet
        Dim dtTemp As DataTable
        Dim iCount As Integer
        Dim iCountR As Integer
        Dim I As Integer
        '----------------------------------------------------------------
        Dim sTable As String = ""
        Dim sSave As String = ""
        Dim objDs As Object = Nothing
        '----------------------------------------------------------------
        Dim sLogFile As String = ""
        Dim bolOK As Boolean = False
        '----------------------------------------------------------------
        iCount = 0
        Try
            TranPgr.SetTipText("准备导出...")
            Dim sExportPath As String = mPath.ToString()
            iCountR = 0
            clsFile.xWriteLogs(sExportPath, "开始导出 " + txtCustName.Text + "(" + cobServer.Text + ")", True)
            TranPgr.SetProgressValue(iTranCount, 0)
            For I = 0 To TVItems.Items.Count - 1
                ' Cancellation is checked before each item. The interruption is logged and the
                ' loop exits, and the Finally block still closes the progress window.
                If TranPgr.Stoped() Then
                    '-------------------------------------------------------
                    clsFile.xWriteLogs(sExportPath, "用户中断导出", True)
                    Exit Sub
                End If
                System.Diagnostics.Debug.Print(TVItems.Items(I).Checked)
                If TVItems.Items(I).Checked Then
                    sTable = TVItems.Items(I).Text
                    sSave = sExportPath + "\" + sTable + ".xml"
                    TranPgr.SetTipText("正在导出 " + sTable + " ...")
                    ' Any earlier file for the table is deleted first, so a failed read leaves no
                    ' stale export behind.
                    If System.IO.File.Exists(sSave) Then System.IO.File.Delete(sSave)
                    m_P8Client.CommandText = "select * from " + sTable
                    dtTemp = m_P8Client.GetDataTable
                    If Not IsNothing(dtTemp) Then
                        dsTemp = New DataSet
                        dsTemp.Tables.Add(dtTemp)
                        ' Writing the schema along with the rows keeps column types in the XML
                        ' file, so the file can be read back as a typed table.
                        dsTemp.WriteXml(sSave, XmlWriteMode.WriteSchema)
                        iCount = dtTemp.Rows.Count
                        ' iCountR counts only tables that returned data; it drives the progress
                        ' bar and the final file count in the log.
                        clsFile.xWriteLogs(sExportPath, "导出 " & sTable & " 记录数: " & iCount, True) : iCountR = iCountR + 1
                    End If
                    TranPgr.SetProgressValue(iCountR)
                End If
            Next I
            clsFile.xWriteLogs(sExportPath, "共导出 " & CStr(iCountR) & " 个文件, 用时: " & TranPgr.RunTime().ToString(), True)
        Catch ex As Exception
            ' An exception ends the whole export; its message is passed to CompleteProc through
            ' Result.
            e.Result = ex.Message
        Finally
            objDs = Nothing
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A message appears only when WorkProc stored an exception message in Result.
        If e.Result <> "" Then MsgBox(e.Result.ToString(), MsgBoxStyle.Exclamation)

        frmLog = New frmLog
        ' The log viewer is opened for the same folder the run wrote to, whether the run finished,
        ' stopped or failed.
        frmLog.LoadFile(mPath)
        Me.Activate()
        frmLog.ShowDialog()
    End Sub

    Private Sub cmbDisplayCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDisplayCheck.Click
        ' Toggles between named-server and direct IP/instance/port entry, showing the server
        ' settings panel only in named-server mode. OnLoadDB also calls this to switch to direct
        ' mode for enumerated Oracle entries.
        If bolConWithServer Then
            bolConWithServer = False
            cmbDisplayCheck.BackgroundImage = CType(CommLib.clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
            pnCtrlServerSet2.Visible = False
        Else
            bolConWithServer = True
            cmbDisplayCheck.BackgroundImage = CType(CommLib.clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
            pnCtrlServerSet2.Visible = True
        End If
    End Sub

    Private Sub cobServer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobServer.SelectedIndexChanged
        Dim tmpServerData As ClsServerData

        ' Ignored until the first server load finishes, and when the selection is empty.
        If bolLoading Then Exit Sub
        If DirectCast(sender, ComboBox).Items.Count = 0 OrElse DirectCast(sender, ComboBox).SelectedItem Is Nothing OrElse DirectCast(sender, ComboBox).Text = "" Then Exit Sub

        ' Only enumerated server entries carry connection details; DSN names are plain strings and
        ' change nothing here.
        If DirectCast(sender, ComboBox).SelectedItem.GetType Is GetType(ClsServerData) Then
            tmpServerData = DirectCast(sender, ComboBox).SelectedItem
            txtIP.Text = tmpServerData.sIP
            txtInstance.Text = tmpServerData.sInstance
            txtPort.Text = tmpServerData.sPort
            txtUID.Text = tmpServerData.sUid
            txtPWD.Text = tmpServerData.sPwd
        End If
    End Sub

    Private Sub LoadOK()
        ' Called from OnLoadServer's Finally block so that later server selections fill in the
        ' connection fields.
        bolLoading = False
    End Sub
End Class
