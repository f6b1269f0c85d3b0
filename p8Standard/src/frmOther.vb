' Exports the results of configured queries to XML files after the user picks a database type, a
' server or file, credentials and a database. OnStart reads a "type|code" start parameter, filters
' the T_Other configuration table by that code, and sets up the toolbar and server list. Picking a
' server calls OnLoadDB, and picking a database calls OnLoadTable, which leaves m_P8Client
' connected to that database. The export button checks the inputs, prepares an output folder named
' after the customer, and starts an AsyncHelper worker that runs each row's fSQL through
' m_P8Client and writes one XML file per row. When the worker completes, the log it wrote into the
' folder is shown.
Imports System.Data.Common
Imports System.Xml
Imports System.Threading
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports SysProg
Imports p8Form

''' <summary>
''' OnStart must run before the form is shown, because it fills the toolbar dictionary, TmpView and
''' the database type that the handlers below rely on.
''' </summary>
Public Class frmOther

#Region "属性定义"
    ''' <summary>
    ''' Output folder, made of the export path plus the customer name. btnTran_Click sets it; the
    ''' worker writes files and logs into it, and CompleteProc opens the log from it.
    ''' </summary>
    Private mPath As String
    Private TranPgr As SysProg.AsyncHelper
    Public sCaptionName As String = ""
    Public sExportPath As String = ""

    Public m_ClsMenu As clsMenu
    ''' <summary>
    ''' Maps each toolbar item to its caption, while the item's Tag holds its database type, so
    ''' setControlChecked can match an item either way.
    ''' </summary>
    Dim m_CtrlItemHas As New Hashtable
    Dim m_Thread As Thread
    Dim bolLoadServerOk As Boolean = True
    Dim m_BatchMode As Boolean = True
    Dim m_frmLog As CommLib.frmLog
    ''' <summary>
    ''' Currently selected database type. -1 means the Other button is selected with no subtype
    ''' picked yet, and most Select Case blocks fall through for it.
    ''' </summary>
    Dim m_eDataBaseType As CommLib.DBExpand.eDataBaseType
    Dim m_ComputersDialog As CommLib.ComputersDialog
    ''' <summary>
    ''' Client shared across methods. OnLoadDB builds one to list databases, OnLoadTable replaces it
    ''' with one bound to the chosen database, and the export worker runs its queries on whichever
    ''' was built last.
    ''' </summary>
    Dim m_P8Client As CommLib.P8Client
    ''' <summary>
    ''' Row count taken when the export starts; it is also the progress bar maximum.
    ''' </summary>
    Dim iTranCount As Integer = 0 '迁移记录数
    ''' <summary>
    ''' When True, connection strings use cobServer's text as the server. When False, they use the
    ''' separate IP, instance and port boxes.
    ''' </summary>
    Dim bolConWithServer As Boolean = True
    ''' <summary>
    ''' Stays True until the first OnLoadServer finishes, so cobServer_SelectedIndexChanged ignores
    ''' selections that fire while the list is being filled.
    ''' </summary>
    Dim bolLoading As Boolean = True
    Private frmLog As CommLib.frmLog
    ''' <summary>
    ''' Rows of T_Other whose fID equals mCode. Each row supplies an fTable output name and an fSQL
    ''' query.
    ''' </summary>
    Private TmpView As DataView
    Private mCode As String

#End Region

    ''' <summary>
    ''' Applies the shared images and icon, then centers the link-settings button horizontally in
    ''' its parent.
    ''' </summary>
    Private Sub frmDBExport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        clsFormExpand.setFormBackgroundImage(pnRight)
        clsFormExpand.setNavigateImage(picTop)
        clsFormExpand.setNavigateImage(picTop.Parent)
        clsFormExpand.setAppIcon(Me)
        cmdAcct.BackgroundImage = clsFormExpand.ResourceManager.GetObject("search")
        Me.cmdServer.BackgroundImage = clsFormExpand.ResourceManager.GetObject("search")

        btnLinkSet.ShowTxt = "链接方式"
        btnLinkSet.Left = (btnLinkSet.Parent.Width - btnLinkSet.Width) / 2
        btnLinkSet.Parent.Refresh()

    End Sub

    Private Sub AdvSet_EventClick(ByVal strShowTxt As String) Handles btnLinkSet.EventClick
        ' -1 is the Tag of the Other button, so the connection dialog opens only once a concrete
        ' type has been chosen.
        If Me.m_eDataBaseType = -1 Then
            MsgBox("请选择数据库类型！", MsgBoxStyle.Exclamation, "")
        Else
            Dim frmCon As New frmConn
            frmCon.m_selectDb = m_eDataBaseType
            frmCon.ShowDialog()
        End If
    End Sub

#Region "执行数据迁移"

    ''' <summary>
    ''' The result blocks an export when it is zero and becomes the progress bar maximum.
    ''' </summary>
    Private Function GetTranCount() As Integer
        Return TmpView.Table.Rows.Count
    End Function

    Private Sub btnTran_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTran.Click
        ' Checks run in order: customer name, export path, server, export rows, then confirmation.
        ' The first failure focuses its field and stops.
        If txtCustName.Text = "" Then
            MsgBox("请输入单位名称!", MsgBoxStyle.Information, "")
            txtCustName.Focus()
            Exit Sub
        End If
        If txtExportPath.Text = "" Then
            MsgBox("请导出数据路径!", MsgBoxStyle.Information, "")
            txtExportPath.Focus()
            Exit Sub
        End If
        If cobServer.Text = "" Then
            MsgBox("请选择" & Me.lblServer.Text & "!", MsgBoxStyle.Information, "")
            If cobServer.Enabled Then cobServer.Focus()
            Exit Sub
        End If
        iTranCount = GetTranCount()
        If iTranCount = 0 Then
            MsgBox("请选择导出数据!", MsgBoxStyle.Information, "")
            Exit Sub
        End If
        If MsgBox("是否确认开始导出数据?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "") = MsgBoxResult.No Then
            Exit Sub
        End If
        '开始迁移
        mPath = txtExportPath.Text & "\" & txtCustName.Text
        If Not System.IO.Directory.Exists(mPath) Then
            clsFile.xCreateDir(mPath)
        Else
            ' Removing the old Export.log from a reused folder means the log viewer at the end
            ' shows only this run. Stale XML files are removed table by table by the worker.
            System.IO.File.Delete(mPath & "\" & "Export.log")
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

#End Region
#Region "基础函数"

    '依据传入的字符串在窗体上设置当前选择的数据库类型
    Private Sub setControlChecked(ByVal strTxt As String)
        ' Only ToolStripButton keys have Checked changed; other item types in the dictionary are
        ' left as they are.
        For Each d As DictionaryEntry In m_CtrlItemHas
            If d.Value.ToString() = strTxt Then
                If d.Key.GetType Is GetType(Windows.Forms.ToolStripButton) Then
                    d.Key.Checked = True
                End If
            Else
                If d.Key.GetType Is GetType(Windows.Forms.ToolStripButton) Then
                    d.Key.Checked = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like the text overload but matches on each item's Tag, so it can be used before any
    ''' caption is compared, as OnStart does.
    ''' </summary>
    Private Sub setControlChecked(ByVal edb As CommLib.DBExpand.eDataBaseType)
        For Each d As DictionaryEntry In m_CtrlItemHas
            If d.Key.tag = edb Then
                If d.Key.GetType Is GetType(Windows.Forms.ToolStripButton) Then
                    d.Key.Checked = True
                End If
            Else
                If d.Key.GetType Is GetType(Windows.Forms.ToolStripButton) Then
                    d.Key.Checked = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the server label, default credentials and database combo state for the current type,
    ''' then reloads the server list. The -1 case leaves labels and credentials unchanged but still
    ''' reloads.
    ''' </summary>
    Private Sub refreshControl()
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                lblServer.Text = "数据源名:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = True
            Case DBExpand.eDataBaseType.eDB_SQLServer
                lblServer.Text = "服务器名:"
                ' For a local server the user box is left blank; otherwise a default admin login
                ' is filled in.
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
            Case -1
            Case Else
                lblServer.Text = "数据位置:"
                txtUID.Text = ""
                txtPWD.Text = ""
                cobDB.Enabled = False
        End Select
        OnLoadServer()
        ' The extra database picker is enabled only for Access, where cmdAcctMore_Click lets the
        ' user browse for another .mdb.
        cmdAcctMore.Enabled = m_eDataBaseType = DBExpand.eDataBaseType.eDB_Access


    End Sub

    ''' <summary>
    ''' Builds ClsServerData entries for Oracle, Sybase and SQL Server from discovery calls and
    ''' passes them to LoadServer. File-based types get an empty list, which just clears the combo.
    ''' </summary>
    Private Sub OnLoadServer()
        Dim aryInstance As ArrayList
        Dim dt As DataTable
        Dim SD As p8Form.ClsServerData
        Dim aryItem As New ArrayList

        Try
            ' Detaching any data source is needed before Items.Clear and Items.Add in LoadServer
            ' and OnLoadDSN can change the list.
            cobServer.DataSource = Nothing
            Select Case m_eDataBaseType
                Case DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_InterBase, DBExpand.eDataBaseType.eDB_Paradox
                Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                    ' Nothing makes the method skip LoadServer at the end, because OnLoadDSN fills
                    ' the combo with plain DSN names itself.
                    aryItem = Nothing
                    OnLoadDSN()
                Case DBExpand.eDataBaseType.eDB_Oracle
                    aryInstance = DBExpand.xGetOracleServer
                    For i As Integer = 0 To aryInstance.Count - 1
                        SD = New ClsServerData
                        SD.sIP = CType(aryInstance(i), CommLib.ServerInfo).Host
                        SD.sInstance = CType(aryInstance(i), CommLib.ServerInfo).Instance
                        SD.sDisplay = CType(aryInstance(i), CommLib.ServerInfo).ServerName
                        SD.sPort = CType(aryInstance(i), CommLib.ServerInfo).Port
                        SD.sUid = "system"
                        SD.sPwd = "manager"
                        aryItem.Add(SD)
                    Next
                Case DBExpand.eDataBaseType.eDB_Sybase
                    aryInstance = DBExpand.xGetSybaseServer
                    For i As Integer = 0 To aryInstance.Count - 1
                        SD = New ClsServerData
                        SD.sIP = CType(aryInstance(i), CommLib.ServerInfo).Host
                        SD.sInstance = CType(aryInstance(i), CommLib.ServerInfo).Instance
                        SD.sDisplay = CType(aryInstance(i), CommLib.ServerInfo).ServerName
                        SD.sPort = CType(aryInstance(i), CommLib.ServerInfo).Port
                        SD.sUid = "sa"
                        SD.sPwd = ""
                        aryItem.Add(SD)
                    Next
                Case DBExpand.eDataBaseType.eDB_SQLServer
                    dt = DBExpand.xGetSQLInstance
                    For i As Integer = 0 To dt.Rows.Count - 1
                        SD = New ClsServerData
                        SD.sIP = dt.Rows(i).Item("ServerName")
                        ' For example, server PC1 with instance SQL2 is displayed as PC1\SQL2, and
                        ' a null instance is displayed as just PC1.
                        SD.sInstance = IIf(IsDBNull(dt.Rows(i).Item("InstanceName")), "", dt.Rows(i).Item("InstanceName"))
                        SD.sDisplay = IIf(SD.sInstance = "", SD.sIP, SD.sIP & "\" & SD.sInstance)
                        SD.sPort = ""
                        SD.sUid = IIf(clsComm.xCheckIsLocal(SD.sDisplay), "", "sa")
                        SD.sPwd = ""
                        aryItem.Add(SD)
                    Next
                Case Else
            End Select
            If Not aryItem Is Nothing Then LoadServer(aryItem)
        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Information, "")
        Finally
            ' Runs even if discovery throws, so handlers stop being suppressed after the first
            ' load attempt.
            LoadOK()
        End Try

    End Sub
    ''' <summary>
    ''' Delegate used to call LoadServer again on the UI thread.
    ''' </summary>
    Public Delegate Sub degLoadServer(ByVal aryItems As ArrayList)
    Private Sub LoadServer(ByVal aryItems As ArrayList)
        ' When the call comes from a non-UI thread, it is passed through Invoke with the list as
        ' its single argument.
        If Me.cobServer.InvokeRequired Then
            Dim dg As degLoadServer = AddressOf LoadServer
            Me.Invoke(dg, New Object() {(aryItems)})
        Else
            cobServer.Items.Clear()
            If aryItems Is Nothing OrElse aryItems.Count = 0 Then Exit Sub

            For i As Integer = 0 To aryItems.Count - 1
                cobServer.Items.Add(aryItems.Item(i))
            Next
            ' No item is preselected, so the user must choose a server; that choice then fills the
            ' IP, port and credential boxes.
            cobServer.SelectedIndex = -1
        End If

    End Sub

    ''' <summary>
    ''' One row per ODBC data source, holding the first three comma-separated fields of each entry
    ''' from xGetDSNs.
    ''' </summary>
    Private mDSN(,) As String
    ''' <summary>
    ''' sDSN is the name to reselect after reloading, as OnConfigDSN does with the current text.
    ''' </summary>
    Private Sub OnLoadDSN(Optional ByVal sDSN As String = "")
        Dim iPos As Integer = 0
        cobServer.Items.Clear()

        Try
            Dim asDSN() As String = Nothing
            Dim sAllDSN() As String
            Dim iDSNCount As Integer = clsComm.xGetDSNs(asDSN)
            If iDSNCount > 0 Then
                ' Rows are indexed directly by iPos. For example, entries at indexes 0 to 2 fill
                ' rows 0 to 2, each with columns 0 to 2.
                ReDim mDSN(UBound(asDSN) - LBound(asDSN), 2)

                For iPos = LBound(asDSN) To UBound(asDSN)
                    ' Each entry must split into at least three fields; the first is the name
                    ' shown in the combo.
                    sAllDSN = Split(asDSN(iPos), ",")
                    mDSN(iPos, 0) = sAllDSN(0)
                    mDSN(iPos, 1) = sAllDSN(1)
                    mDSN(iPos, 2) = sAllDSN(2)
                    cobServer.Items.Add(sAllDSN(0))
                Next
            End If
            ' iPos is still 0 only when no DSN was found. After the loop it is one past the last
            ' index, so reselection runs whenever any DSN was added.
            If iPos > 0 Then
                Dim i As Integer = 0
                While i <= cobServer.Items.Count - 1
                    If cobServer.Items.Item(i) = sDSN Then
                        cobServer.SelectedIndex = i
                    End If
                    i += 1
                End While
            End If
        Catch ex As Exception
            ModPub.MsgBox(ex.Message)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Shows the connection-mode toggle only for server databases. For other types it hides the
    ''' toggle, forces server-name mode and shows pnCtrlServerSet2.
    ''' </summary>
    Private Sub initserverbtn()
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase, DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_DB2
                Me.cmbDisplayCheck.Visible = True
            Case Else
                Me.cmbDisplayCheck.Visible = False
                bolConWithServer = True
                Me.cmbDisplayCheck.BackgroundImage = CType(clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
                Me.pnCtrlServerSet2.Visible = True
        End Select
    End Sub
    ''' <summary>
    ''' Fills cobDB with candidate databases and selects the first one, which fires
    ''' cobDB_SelectedIndexChanged and so OnLoadTable.
    ''' </summary>
    Private Sub OnLoadDB()
        Dim dts As New ArrayList, sDBCode As String = ""
        cobDB.Items.Clear()
        cobDB.Enabled = False
        Try
            Select Case m_eDataBaseType

                Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                    ' An empty server returns from inside Try, leaving cobDB cleared and disabled.
                    If Me.cobServer.Text = "" Then Exit Sub
                    ' For DSNs and for file or folder sources, the source itself is the only
                    ' database entry.
                    cobDB.Items.Add(Me.cobServer.Text)
                Case DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_InterBase, DBExpand.eDataBaseType.eDB_Paradox
                    If Me.cobServer.Text = "" Then Exit Sub
                    cobDB.Items.Add(Me.cobServer.Text)
                Case Else
                    m_P8Client = New CommLib.P8Client(m_eDataBaseType)
                    ' SQL Server and Sybase connect to master to list databases; other server
                    ' types pass the server text as the database.
                    If m_eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer OrElse m_eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase Then
                        sDBCode = "master"
                    Else
                        sDBCode = cobServer.Text
                    End If
                    ' For an Oracle entry from the discovered list, this switches to IP mode
                    ' (bolConWithServer becomes False), so the entry's host, instance and port
                    ' from the text boxes are used.
                    If CheckIsOracleTNS() Then
                        cmbDisplayCheck_Click(Nothing, Nothing)
                    End If
                    If bolConWithServer Then
                        m_P8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_eDataBaseType, sDBCode, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        m_P8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_eDataBaseType, sDBCode, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If

                    ' The first element of the returned list is a DataTable whose first column
                    ' holds the database names.
                    dts = CommLib.DBExpand.xSQL_FindDB(m_eDataBaseType, m_P8Client, "", 0)
                    For i As Integer = 0 To CType(dts(0), DataTable).Rows.Count - 1
                        cobDB.Items.Add(CType(dts(0), DataTable).Rows(i).Item(0))
                    Next
            End Select
        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Information, "")
        End Try

        ' Re-enabled even after an error, so the user can retry.
        cobDB.Enabled = True
        If cobDB.Items.Count > 0 Then cobDB.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Returns True only for Oracle in server-name mode when cobServer's text equals the sDisplay
    ''' of a listed ClsServerData. The scan stops with False at the first item of another type.
    ''' </summary>
    Public Function CheckIsOracleTNS() As Boolean
        CheckIsOracleTNS = False
        Try
            If m_eDataBaseType <> CommLib.DBExpand.eDataBaseType.eDB_Oracle OrElse Not bolConWithServer OrElse cobServer.Items.Count = 0 OrElse cobServer.Text = "" Then Exit Function
            For i As Integer = 0 To cobServer.Items.Count - 1
                If Not cobServer.Items(i).GetType Is GetType(ClsServerData) Then Exit Function
                If CType(cobServer.Items(i), ClsServerData).sDisplay = cobServer.Text Then
                    CheckIsOracleTNS = True
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds m_P8Client against the chosen database and fetches its table list as a connection
    ''' check. The client left here is the one the export worker queries.
    ''' </summary>
    Private Sub OnLoadTable()
        Dim sSQL As String = "", sHostServer As String, bOk As Boolean
        Dim dt As DataTable = Nothing
        Dim frm As SysProg.SysProgress = Nothing
        Try

            m_P8Client = New CommLib.P8Client(m_eDataBaseType)

            Dim sHostDb As String = cobDB.Text
            If bolConWithServer Then
                m_P8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_eDataBaseType, sHostDb, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_P8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_eDataBaseType, sHostDb, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            ' Only Oracle passes the selected database name to the table lookup; other types pass
            ' an empty string.
            dt = CommLib.DBExpand.xSQL_GetTables(m_P8Client, IIf(m_P8Client.CurDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle, cobDB.Text, ""))

            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Exit Sub
            End If
        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Information, "")
        Finally
            If Not frm Is Nothing Then frm.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Opens a modal preview of one table through the current client; an empty name does nothing.
    ''' </summary>
    Private Sub OnShowTable(ByVal sTable As String)
        If sTable = "" Then Exit Sub
        Dim frm As New frmDataView
        frm.OnStart(m_P8Client, sTable)
        frm.ShowDialog()
    End Sub
#End Region

    ''' <summary>
    ''' Tags every toolbar item with its database type and records its caption; the Other button
    ''' gets -1.
    ''' </summary>
    Private Sub loadCtrlDict()
        m_CtrlItemHas.Clear()
        tsItemODBC.Tag = CommLib.DBExpand.eDataBaseType.eDB_ODBC_Dns
        m_CtrlItemHas.Add(tsItemODBC, tsItemODBC.Text)
        tsItemSQL.Tag = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_CtrlItemHas.Add(tsItemSQL, tsItemSQL.Text)
        tsItemSybase.Tag = CommLib.DBExpand.eDataBaseType.eDB_Sybase
        m_CtrlItemHas.Add(tsItemSybase, tsItemSybase.Text)
        tsItemOracle.Tag = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        m_CtrlItemHas.Add(tsItemOracle, tsItemOracle.Text)
        tsItemAccess.Tag = CommLib.DBExpand.eDataBaseType.eDB_Access
        m_CtrlItemHas.Add(tsItemAccess, tsItemAccess.Text)
        tsItemOther.Tag = -1
        m_CtrlItemHas.Add(tsItemOther, tsItemOther.Text)

        tsItemAnyWhere.Tag = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
        m_CtrlItemHas.Add(tsItemAnyWhere, tsItemAnyWhere.Text)
        tsItemDB2.Tag = CommLib.DBExpand.eDataBaseType.eDB_DB2
        m_CtrlItemHas.Add(tsItemDB2, tsItemDB2.Text)
        tsItemDBaseIII.Tag = CommLib.DBExpand.eDataBaseType.eDB_DBaseIII
        m_CtrlItemHas.Add(tsItemDBaseIII, tsItemDBaseIII.Text)
        tsItemFoxProv.Tag = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
        m_CtrlItemHas.Add(tsItemFoxProv, tsItemFoxProv.Text)
        tsItemInterBase.Tag = CommLib.DBExpand.eDataBaseType.eDB_InterBase
        m_CtrlItemHas.Add(tsItemInterBase, tsItemInterBase.Text)
        tsItemParadox.Tag = CommLib.DBExpand.eDataBaseType.eDB_Paradox
        m_CtrlItemHas.Add(tsItemParadox, tsItemParadox.Text)

    End Sub

    ''' <summary>
    ''' 初始化窗体传入数据
    ''' </summary>
    ''' <param name="strCaption">窗体输出名称</param>
    ''' <param name="strExportPath">默认导出路径</param>
    ''' <param name="_clsMenu">传入菜单的类对象</param>
    ''' <param name="sRemark">备注</param>
    ''' <remarks></remarks>
    Public Sub OnStart(ByVal strCaption As String, ByVal strExportPath As String, ByVal StartPara As String, ByVal _clsMenu As clsMenu, Optional ByVal sRemark As String = "")
        ' Must run first, because setControlChecked below walks the dictionary it fills.
        loadCtrlDict()
        Me.Text = strCaption
        Me.Label8.Text = strCaption
        Me.txtExportPath.Text = strExportPath
        Dim b() As String
        ' StartPara has the form "type|code". The first part is cast to the database type and the
        ' second becomes mCode. An empty parameter means ODBC and leaves mCode unset.
        If StartPara <> "" Then
            b = Split(StartPara, "|")
            m_eDataBaseType = CInt(b(0))
            mCode = b(1)
        Else
            m_eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_ODBC_Dns
        End If
        ' Shared configuration is taken from the menu object only when none is loaded yet and a
        ' menu object was passed in.
        If Not IsNothing(CommLib.ModPub.ConfigData) OrElse IsNothing(_clsMenu) Then
        Else
            CommLib.ModPub.ConfigData = _clsMenu.fConfigData
        End If
        ' The filter compares fID with mCode as a quoted literal; for example, code A01 gives
        ' fID='A01'.
        TmpView = New DataView(ConfigData.Tables("T_Other"), "fID='" & mCode & "'", "fID", DataViewRowState.CurrentRows)
        setControlChecked(m_eDataBaseType)
        refreshControl()
        initserverbtn()
    End Sub

    ''' <summary>
    ''' Clears the connection inputs and the customer name when the database type changes, so values
    ''' from the previous type are not reused.
    ''' </summary>
    Private Sub retform()
        cobServer.Text = ""
        txtIP.Text = ""
        txtPort.Text = ""
        txtInstance.Text = ""
        txtUID.Text = ""
        txtPWD.Text = ""
        cobDB.Items.Clear()
        txtCustName.Text = ""
    End Sub
    Private Sub tsTab_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTab.ItemClicked
        retform()
        Dim o As Object = e.ClickedItem.Tag
        ' Buttons are checked by caption here, whereas OnStart checks them by Tag.
        setControlChecked(e.ClickedItem.Text)
        m_eDataBaseType = CType(o, CommLib.DBExpand.eDataBaseType)
        refreshControl()
        initserverbtn()
    End Sub

    Private Sub tsItemOther_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsItemOther.DropDownItemClicked
        Dim o As Object = e.ClickedItem.Tag
        ' A sub-item relabels the Other button and switches the type without clearing the form or
        ' changing which items are checked.
        tsItemOther.Text = e.ClickedItem.Text
        m_eDataBaseType = CType(o, CommLib.DBExpand.eDataBaseType)
        refreshControl()
        initserverbtn()


    End Sub


    ''' <summary>
    ''' Chooses the source picker by type: the ODBC administrator, a file dialog, a folder dialog or
    ''' the network computer list. A non-empty choice becomes the server text and reloads the
    ''' databases.
    ''' </summary>
    Private Sub cmdServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServer.Click
        Dim str As String = ""
        Select Case m_eDataBaseType
            Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                ' str stays empty, so OnLoadDB is not called here; OnConfigDSN reloads the list
                ' itself.
                OnConfigDSN()

            Case DBExpand.eDataBaseType.eDB_Access
                str = clsComm.xGetOpenFileName("*.mdb", "Access文件(*.mdb)|*.mdb|所有文件(*.*)|*.*||", "Access")
            Case DBExpand.eDataBaseType.eDB_AnyWhere
                str = clsComm.xGetOpenFileName("*.db", "AnyWhere文件(*.db)|*.db|所有文件(*.*)|*.*||", "AnyWhere")
            Case DBExpand.eDataBaseType.eDB_InterBase
                str = clsComm.xGetOpenFileName("*.gdb", "InterBase文件(*.gdb)|*.gdb|所有文件(*.*)|*.*||", "InterBase")

            Case DBExpand.eDataBaseType.eDB_DBaseIII, DBExpand.eDataBaseType.eDB_FoxProv, DBExpand.eDataBaseType.eDB_Paradox
                str = xGetSearchPath(DBExpand.xGetDatabaseTypeName(m_eDataBaseType))
            Case Else
                m_ComputersDialog = New ComputersDialog
                If m_ComputersDialog.GetComputers(Me) = Windows.Forms.DialogResult.OK Then
                    str = m_ComputersDialog.Selected
                Else
                    str = ""
                End If
        End Select

        If str <> "" Then
            cobServer.Text = str
            OnLoadDB()
        End If
    End Sub
    ''' <summary>
    ''' Returns the folder picked in the shared folder dialog, or an empty string on cancel.
    ''' </summary>
    Private Function xGetSearchPath(ByVal sTitle As String) As String
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return fbd.SelectedPath
        Else
            Return ""
        End If
    End Function

    '打开 ODBC 数据源管理器，关闭后重新加载数据源列表(同 frmP8Form.OnConfigDSN)
    Private Sub OnConfigDSN()
        Dim p As Process = Process.Start("odbcad32.exe")
        If Not IsNothing(p) Then p.WaitForExit()
        OnLoadDSN(cobServer.Text)
    End Sub

    Private Sub cmdAcct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAcct.Click
        ' In IP mode an empty server name is allowed, because the IP, instance and port boxes
        ' supply the connection.
        If cobServer.Text = "" AndAlso bolConWithServer Then
            MsgBox("请选择" & Me.lblServer.Text & "!", MsgBoxStyle.Information, "")
            Exit Sub
        End If
        OnLoadDB()

    End Sub


    ''' <summary>
    ''' Replaces cobDB's contents with one chosen .mdb; selecting it triggers the table load.
    ''' </summary>
    Private Sub cmdAcctMore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAcctMore.Click
        Dim str As String

        If m_eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            str = clsComm.xGetOpenFileName("*.mdb", "Access文件(*.mdb)|*.mdb|所有文件(*.*)|*.*||", "Access")
            If str <> "" Then
                cobDB.Items.Clear()
                cobDB.Items.Add(str)
                cobDB.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub cobDB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobDB.SelectedIndexChanged
        ' The customer name defaults to the database name without folder or extension, and it
        ' later names the output folder.
        txtCustName.Text = xGetFileNameWOExt(Me.cobDB.Text)
        OnLoadTable()
    End Sub
    ''' <summary>
    ''' Takes the text between the last backslash and the last dot. For C:\data\sales.mdb, lName is
    ''' 8 and lExt is 13, so Mid returns the 5 characters sales. master has neither, so lExt becomes
    ''' its length 6 and the whole string comes back. If the last dot comes before the last
    ''' backslash, as in C:\a.b\c, the negative length raises an error that On Error Resume Next
    ''' swallows, and "" is returned.
    ''' </summary>
    Public Function xGetFileNameWOExt(ByVal strSource As String) As String
        On Error Resume Next
        Dim lName As Long
        Dim lExt As Long
        Dim s As String = ""
        lName = InStrRev(strSource, "\")
        lExt = InStrRev(strSource, ".") - 1
        If lExt < 0 Then lExt = Len(strSource)
        s = Mid(strSource, lName + 1, lExt - lName)
        Return s
    End Function
#Region "执行数据转换"
    ''' <summary>
    ''' Locks both panels while the export runs; CompleteProc unlocks them.
    ''' </summary>
    Private Sub EnableTranStatus(ByVal bEnable As Boolean)
        pnLeft.Enabled = bEnable
        pnRight.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' A new AsyncHelper with fresh handlers is created for each run, and the progress range is set
    ''' before the worker starts.
    ''' </summary>
    Private Sub OnTranProc()
        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iShowProg, SysProgress.AviType.iFind)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressValue(iTranCount, 0)
        TranPgr.RunWorkerAsync()
    End Sub
#End Region
    ''' <summary>
    ''' Runs as the worker's DoWork. For each filtered row it checks for a stop, deletes any old
    ''' XML, runs fSQL on m_P8Client and writes the result, with its schema, to fTable.xml.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim ds As DataSet
        Dim dt As DataTable
        Dim iCount As Integer
        Dim lCount As Long
        Dim strExportPath As String
        Dim sFullName As String = ""
        Dim sTable As String = ""

        Try
            TranPgr.SetTipText("准备导出...")
            strExportPath = mPath.ToString()
            iCount = 0
            clsFile.xWriteLogs(strExportPath, "开始导出 " & txtCustName.Text & "(" & cobServer.Text & ")", True)
            TranPgr.SetProgressValue(iTranCount, 0)
            ' ToTable builds a new DataTable from the view's current filtered rows on every call,
            ' including the calls inside the loop.
            For i As Integer = 0 To TmpView.ToTable.Rows.Count - 1 Step 1
                ' A stop ends the run after logging it. Finally still disposes the progress
                ' window, and CompleteProc still shows the log.
                If TranPgr.Stoped() Then
                    clsFile.xWriteLogs(strExportPath, "用户中断导出", True)
                    Exit Sub
                End If
                sTable = TmpView.ToTable().Rows.Item(i).Item("fTable")
                sFullName = strExportPath & "\" & sTable & ".xml"
                TranPgr.SetTipText("正在导出 " & sTable)
                If System.IO.File.Exists(sFullName) Then System.IO.File.Delete(sFullName)
                m_P8Client.CommandText = TmpView.ToTable().Rows.Item(i).Item("fSQL")
                ' A failing query is logged and skipped, so the remaining tables are still
                ' exported.
                Try
                    dt = m_P8Client.GetDataTable
                Catch ex As Exception
                    clsFile.xWriteLogs(strExportPath, "导出 " & sTable & " 失败: " & ex.Message, True)
                    Continue For
                End Try

                If Not IsNothing(dt) Then
                    ds = New DataSet
                    ds.Tables.Add(dt)
                    ds.WriteXml(sFullName, XmlWriteMode.WriteSchema)
                    lCount = dt.Rows.Count
                    clsFile.xWriteLogs(strExportPath, "导出 " & sTable & " 记录数: " & CStr(lCount), True)
                    ' iCount counts written files, so progress advances only for successful
                    ' tables. For example, with one failure among 5 rows, the final count and
                    ' progress value are 4.
                    iCount += 1
                End If
                TranPgr.SetProgressValue(iCount)
            Next
            clsFile.xWriteLogs(strExportPath, "共导出 " & CStr(iCount) & " 个文件, 用时: " & TranPgr.RunTime().ToString, True)

        Catch ex As Exception
            ' Only an unexpected error reaches here; its message becomes the result that
            ' CompleteProc shows.
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the worker: re-enables the form, reports any error message, then opens the log
    ''' viewer on the output folder.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A Nothing result compares equal to "" in Visual Basic, so a normal finish shows no
        ' message.
        If e.Result <> "" Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Exclamation, "")
        End If

        frmLog = New CommLib.frmLog
        frmLog.LoadFile(mPath)
        Me.Activate()
        frmLog.ShowDialog()
    End Sub


    ''' <summary>
    ''' Toggles between server-name mode and IP mode, hiding pnCtrlServerSet2 in IP mode and showing
    ''' it again in server-name mode.
    ''' </summary>
    Private Sub cmbDisplayCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDisplayCheck.Click
        If bolConWithServer Then
            bolConWithServer = False
            Me.cmbDisplayCheck.BackgroundImage = CType(clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
            Me.pnCtrlServerSet2.Visible = False
        Else
            bolConWithServer = True
            Me.cmbDisplayCheck.BackgroundImage = CType(clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap
            Me.pnCtrlServerSet2.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected discovered server's host, instance, port and credentials into the text
    ''' boxes. Plain DSN strings and selections made during the first load are ignored.
    ''' </summary>
    Private Sub cobServer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobServer.SelectedIndexChanged
        Dim o As p8Form.ClsServerData
        If bolLoading Then Exit Sub
        If CType(sender, ComboBox).Items.Count = 0 OrElse CType(sender, ComboBox).SelectedItem Is Nothing OrElse CType(sender, ComboBox).Text = "" Then Exit Sub
        If Not CType(sender, ComboBox).SelectedItem.GetType Is GetType(p8Form.ClsServerData) Then Exit Sub
        o = CType(CType(sender, ComboBox).SelectedItem, p8Form.ClsServerData)
        txtIP.Text = o.sIP
        txtInstance.Text = o.sInstance
        txtPort.Text = o.sPort
        txtUID.Text = o.sUid
        txtPWD.Text = o.sPwd
    End Sub

    ''' <summary>
    ''' Called from the Finally block of OnLoadServer.
    ''' </summary>
    Private Sub LoadOK()
        bolLoading = False
    End Sub
End Class
