''' <summary>
''' Exports inventory data from a supply-chain program's SQL Server databases into the shared export
''' file set. OnP8Search finds the program's install folder in the registry, and OnAutoSearch reads
''' the server name from that folder's Data\system.ini. OnLoadTree lists the account databases on
''' the server as tree nodes. Selecting a node points m_sConn and the shared MyP8Client at that
''' database and reloads the year and period ranges. On transfer, OnTranProc creates the progress
''' bar and walks the tree; each checked account node rebinds the connection in iniTranPar and hands
''' off to the base batch routine, while OnMyTranProc writes the define file and then each selected
''' inventory file in a fixed order.
''' </summary>
Public Class frmYYTSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object passed to the base form; its MyP8Client is the single database client whose
    ''' ConnectionString every query here either sets or relies on.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = "" '选择的备份文件

    ''' <summary>
    ''' Account row of the node most recently selected or exported; OnLoadTree declares a local of
    ''' the same name that hides this field.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew in OnTranProc and used by OnMyTranProc and every OnTran* method, so those
    ''' methods depend on OnTranProc having run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer '当期天数
    '输入的起止会计期
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    '数据库类型
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo

    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String

    ''' <summary>
    ''' Most recently built connection string: it points at master while databases are listed and at
    ''' the chosen account database after a node is selected or exported, and OnLoadYear reuses
    ''' whatever it holds.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Database name taken from column 2 (Database) of the selected account row.
    ''' </summary>
    Private mDBName As String = ""

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base is first called with Nothing and then again with the filled settings: data is
    ''' collected from a database, only inventory export info is offered, and only SQL Server is
    ''' allowed.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub


    ''' <summary>
    ''' Returns at most one entry, a Hashtable whose sName is the program name and whose sPara is
    ''' the install path. The list stays empty when the App Paths value is missing or the folder no
    ''' longer exists.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim htP8 As New Hashtable
        Dim arrData As New ArrayList()
        Dim sReg As String = ""
        Dim sKey As String = ""
        Dim sPath As String = ""

        sReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\药易通·药业供应链管理系统"
        sPath = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sReg, "Path"))
        If sPath <> "" AndAlso IO.Directory.Exists(sPath) = True Then
            ' sName is an inherited field, so the detected name also stays on the form beyond this
            ' call.
            sName = "药易通·药业供应链管理系统"
            htP8.Add("sName", sName)
            htP8.Add("sPara", sPath)
            arrData.Add(htP8)
        End If

        Return arrData
    End Function

    ''' <summary>
    ''' StartPara is treated as the install folder; SERVERNAME is read from the LOGINCFG section of
    ''' Data\system.ini below it.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Dim sServer As String = ""
        Dim bSuccess As Boolean = False

        ' An empty folder returns the default False without reading any file.
        If StartPara = "" Then
            Exit Function
        End If

        sServer = CommLib.DBExpand.xReadProFile(StartPara & "\Data\system.ini", "LOGINCFG", "SERVERNAME")
        If sServer <> "" Then
            '获取到服务器名称
            mFormInfo.mAcctFile = sServer
            Me.cobServer.Text = sServer
            bSuccess = True
        End If

' Errors also land here, and bSuccess is only set after both assignments succeed, so any failure
' returns False.
L0:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the account list (aid, accountname, accountdb) from TsAccount in master and reshapes
    ''' it into the AcctData layout that the tree code expects.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0

        Dim flag As String = "'"

        Dim sSql As String
        Dim vData As DataTable = Nothing
        Dim MyReportData As New DataTable()
        Dim vRow As DataRow
        Dim iRow As Integer


        ' The result is set to Nothing before any work, so the empty-result exits and the error
        ' path (which just shows a message) all return Nothing.
        OnLoadAcct = vData

        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)

        sSql = "select aid"
        sSql &= ",accountname"
        sSql &= ",accountdb"

        sSql &= " from TsAccount "

        sSql &= " order by 1"

        '取数
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        vData = Me.mFormInfo.MyP8Client.GetDataTable

        '将vData转换到myReportData
        MyReportData = New DataTable
        MyReportData.TableName = "AcctData"
        MyReportData.Columns.Add("ZtBh")
        MyReportData.Columns.Add("ZtName")
        MyReportData.Columns.Add("Database")
        MyReportData.Columns.Add("ServerName")
        MyReportData.Columns.Add("DBType")
        ' Typing the column as the enum keeps DBType rows holding enum values rather than text.
        MyReportData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        MyReportData.Columns.Add("DispName")

        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无药易通财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        For iRow = 0 To vData.Rows.Count - 1
            ' Rows with an empty aid are dropped.
            If CommLib.clsComm.xFormat(vData.Rows(iRow)(0)) <> "" Then
                vRow = MyReportData.NewRow
                vRow("ZtBh") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0))
                vRow("ZtName") = CommLib.clsComm.xFormat(vData.Rows(iRow)(1))
                vRow("Database") = CommLib.clsComm.xFormat(vData.Rows(iRow)(2))
                vRow("ServerName") = Me.cobServer.Text
                vRow("DBType") = m_DataBaseType
                ' DispName joins id and name with "|", e.g. aid 001 and name Main give "001|Main";
                ' iniTranPar later splits on that bar to get the company name.
                vRow("DispName") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0)) & "|" & CommLib.clsComm.xFormat(vData.Rows(iRow)(1))
                MyReportData.Rows.Add(vRow)
            End If
        Next

        Return MyReportData

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Discovers accounts in two queries. The first lists user databases on the server, and the
    ''' second keeps only those that contain a SYSCONFIG user table. The result uses the same
    ''' AcctData layout as OnLoadAcct, and Nothing is returned on empty results or errors.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0

        Dim sSql As String
        Dim sDBName As String
        Dim vData As DataTable = Nothing
        Dim vDB As DataTable = Nothing
        Dim MyReportData As New DataTable()
        Dim vRow As DataRow
        Dim iRow As Integer


        OnLoadAcctMore = vData

        ' bolConWithServer chooses between a named server and an IP, instance and port connection;
        ' both connect to master.
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '获取数据库列表
        sSql = ""
        sSql = " Select name "
        sSql &= " from sysdatabases "
        ' System and sample databases are excluded by upper-cased name.
        sSql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        ' Only databases that are online and open to this login are listed.
        sSql &= " and has_dbaccess(name) = 1 "
        sSql &= " Order by name "

        '取数
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        vDB = Me.mFormInfo.MyP8Client.GetDataTable

        sSql = ""
        If IsNothing(vDB) = True OrElse vDB.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无药易通财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        ' Builds one UNION ALL query with a branch per database, e.g. databases A and B give
        ' "select 'A' n1,'A' n2 from [A].dbo.sysobjects where ... Union All select 'B' ..."
        ' followed by order by 1.
        For iRow = 0 To vDB.Rows.Count - 1
            If sSql <> "" Then
                sSql &= " Union All "
            End If

            ' Quotes are doubled inside the string literal and closing brackets are doubled inside
            ' the bracketed name, so names containing these characters still form valid SQL.
            sSql &= " select '" & Replace(CommLib.clsComm.xFormat(vDB.Rows(iRow)(0)), "'", "''") & "' n1"
            sSql &= ",'" & Replace(CommLib.clsComm.xFormat(vDB.Rows(iRow)(0)), "'", "''") & "' n2"
            sSql &= " from [" & Replace(CommLib.clsComm.xFormat(vDB.Rows(iRow)(0)), "]", "]]") & "].dbo.sysobjects "
            ' A database counts as an account only if it has a user table named SYSCONFIG.
            sSql &= " where (upper(name) ='SYSCONFIG')  and type ='U'"

        Next

        If sSql <> "" Then
            sSql &= " order by 1"
        End If

        '取数
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        vData = Me.mFormInfo.MyP8Client.GetDataTable

        '将vData转换到myReportData
        MyReportData = New DataTable
        MyReportData.TableName = "AcctData"
        MyReportData.Columns.Add("ZtBh")
        MyReportData.Columns.Add("ZtName")
        MyReportData.Columns.Add("Database")
        MyReportData.Columns.Add("ServerName")
        MyReportData.Columns.Add("DBType")
        MyReportData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        MyReportData.Columns.Add("DispName")

        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无药易通财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        For iRow = 0 To vData.Rows.Count - 1
            If CommLib.clsComm.xFormat(vData.Rows(iRow)(0)) <> "" Then
                vRow = MyReportData.NewRow
                ' The account number comes from the row position, formatted to three digits: row 0
                ' gives "001" and row 11 gives "012".
                vRow("ZtBh") = Format(iRow + 1, "000")
                vRow("ZtName") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0))
                vRow("Database") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0))
                ' ServerName takes the server box text in both connection modes.
                vRow("ServerName") = Me.cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = Format(iRow + 1, "000") & "|" & CommLib.clsComm.xFormat(vData.Rows(iRow)(0))
                MyReportData.Rows.Add(vRow)
            End If
        Next

        Return MyReportData

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Both arguments are ignored. The base is reset with 0 and 0, then the year range is read from
    ''' bill dates in billidx, through m_sConn as it is currently set.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iEndYear1 As Integer
        Dim bSuccess As Boolean

        ' This runs before On Error is set, so a failure inside the base call is not caught by L0.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        Dim sSql As String
        Dim vData As New DataTable

        sSql = ""
        sSql = "Select distinct  year(billDate)"
        sSql &= " from billidx"

        sSql &= " order by year(billDate)"

        '取数
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        vData = Me.mFormInfo.MyP8Client.GetDataTable

        '判断vData,是否有数据
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            ' When no bills are found, iBegYear and iEndYear1 keep their default of 0, and that
            ' empty range is what the base receives.
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' Because the query sorts years ascending, the first row is the earliest year and the
            ' last row is the latest.
            iBegYear = vData.Rows(0)(0)
            iEndYear1 = vData.Rows(vData.Rows.Count - 1)(0)
        End If

        '起止年度
        Call MyBase.OnLoadYear(iBegYear, iEndYear1)

        Exit Function

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The argument is ignored, and every account is offered periods 1 to 12; this also overwrites
    ''' the BegPeriod and EndPeriod fields until OnMyTranProc copies them again.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        Dim arrTmp As New ArrayList
        Dim i As Integer

        MyBase.OnLoadPeriod(Nothing)

        Dim vData As New DataTable
        Dim iYear As Integer = Me.mFormInfo.iBegYear

        BegPeriod = 1
        EndPeriod = 12

        '起止会计期间
        For i = BegPeriod To EndPeriod
            arrTmp.Add(i)
        Next
        Call MyBase.OnLoadPeriod(arrTmp)

        Exit Function

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the account tree: one top-level node per AcctData row, with the display text as the
    ''' node text and the whole DataRow as the Tag, so later code can tell account nodes by the Tag
    ''' type.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0

        Dim vAcct As DataTable = Nothing
        Dim ItemNode As TreeNode
        Dim i As Integer

        MyBase.OnLoadTree(Nothing)

        ' Taken before OnLoadAcctMore runs, so the DBType written into the new rows matches the
        ' current settings.
        m_DataBaseType = mFormInfo.eDataBaseType

        '清空节点
        Me.TVItems.Nodes.Clear()

        '账套树
        vAcct = New DataTable
        vAcct = OnLoadAcctMore()
        ' OnLoadAcctMore returns Nothing on an empty list or an error, which leaves the tree
        ' cleared.
        If IsNothing(vAcct) Then Exit Sub

        For i = 0 To vAcct.Rows.Count - 1
            ' Column 5 is DispName in the AcctData layout.
            ItemNode = Me.TVItems.Nodes.Add(vAcct.Rows(i)(5))

            ItemNode.Tag = vAcct.Rows(i)
        Next
        Me.TVItems.ExpandAll()

        Call MyBase.OnSelectFristAcct(Me.TVItems)

        Exit Sub

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' A node tagged with an account DataRow becomes the current account. Any other node is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sTitle As String = ""

        If TypeOf e.Tag Is DataRow Then
            vAcct = e.Tag

            mDBName = CommLib.clsComm.xFormat(vAcct(2))

            Me.txtCustName.Text = e.Text

            ' The connection must point at the account database before OnLoadYear runs, because
            ' that method queries billidx through m_sConn.
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub

    ''' <summary>
    ''' Recursively visits the children of e, which can be the TreeView or a TreeNode since Nodes is
    ''' resolved late-bound. Each checked leaf with a DataRow Tag is exported through iniTranPar.
    ''' The True result is set only at the level where such a leaf is found, and results from the
    ''' recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNode As TreeNode

        For Each vNode In e.Nodes
            If vNode.Checked = True AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(vNode)
            Else
                ' Unchecked nodes and nodes that have children are searched further, so checked
                ' accounts at any depth are found.
                GetNode(vNode)
            End If
        Next

    End Function

    ''' <summary>
    ''' Makes one account the current export target: it sets vAcct, mDBName, the company name and
    ''' the connection, and then runs the base batch routine for it. Repeating this for each checked
    ''' node exports the accounts one after another.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag

        mDBName = CStr(vAcct(2))

        '机构
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If


        '转账
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()


    End Function

    ''' <summary>
    ''' Stops early when OnCheckInput fails. Otherwise it builds a single-bar progress display,
    ''' registers it as the form's transfer progress and sizes its steps. It then exports every
    ''' checked account before calling OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then
            Exit Function
        End If

        Dim vStepContorl As p8Form.clsProStep

        Me.pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = Me.pAvi

        vStepContorl = New p8Form.clsProStep(Me)
        ' The step total is set before any export starts, so the xAddStep calls in OnMyTranProc
        ' and the OnTran* methods advance against it.
        pAvi.xSetProgressStep(vStepContorl.OnGetSetp, 0)

        Call GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Copies the year, period, target path and data-range settings from module values, then writes
    ''' the define file. The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        '年度
        CurYear = iCurYear
        '期间
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        '目标路径
        sExportPath = sTmpExportPath
        '数据范围
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")

        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                mFormInfo.eDataBaseType, iExportInfo, _
                                EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If

        ' One step is counted for the define file before the data files begin.
        pAvi.xAddStep()

        ' Data files are only written when inventory is in the selected export info; otherwise
        ' only the define file is written before OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Inv) = True Then
            ' Files are produced in this fixed order, each only if its type is selected. The first
            ' failure or stop returns False at once and skips OnExportOK.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICCate) = True Then
                If Not OnTranICCate() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICType) = True Then
                If Not OnTranICType() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICItem) = True Then
                If Not OnTranICItem() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICStock) = True Then
                If Not OnTranICStock() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBussType) = True Then
                If Not OnTranICBussType() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBal) = True Then
                If Not OnTranICBal() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICList) = True Then
                If Not OnTranICList() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Buy) = True Then
                If Not OnTranIC_Buy() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Sale) = True Then
                If Not OnTranIC_Sale() Then Exit Function
            End If

        End If

        Call mExportClass.OnExportOK()

        ' True is reached only after the define file and every selected file have succeeded.
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports categories as distinct class_id and name pairs from product rows that are not
    ''' deleted and have child_number above zero.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim sSql As String = ""

        OnTranICCate = False

        sSql = "SELECT distinct class_id, name"
        sSql &= " from products "
        sSql &= " WHERE  deleted =0 and child_number>0 order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICCate, Me.mFormInfo.MyP8Client, sSql, _
                   Me.pAvi, , 1) = False Then
            Exit Function
        End If

        ' The stop flag is checked only after a successful export, so a user stop ends the whole
        ' chain with False. Each OnTran* method uses the same export, stop check and step pattern.
        If pAvi.xStoped Then
            Exit Function
        End If

        ' The step is added only after both checks pass.
        pAvi.xAddStep()

        OnTranICCate = True

    End Function

    ''' <summary>
    ''' The type file is written empty through xExportZeroFile; no query is run.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim sSql As String = ""

        OnTranICType = False

        sSql = " "
        If mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICType, Me.pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranICType = True

    End Function

    ''' <summary>
    ''' Exports every non-deleted products row with its id, name, parent id and standard; the
    ''' remaining columns are constants (empty strings, three zeros and 2).
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim sSql As String = ""
        Dim bSuccess As Boolean

        OnTranICItem = False
        sSql = "SELECT products.product_id AS p_id, products.name AS name,"
        sSql &= " products.parent_id AS parent_id, '' AS Expr1, products.standard AS standard,"
        sSql &= " '', 0,0,0,2 "
        sSql &= " FROM products "
        sSql &= " where products.deleted=0"
        sSql &= " Order by p_id"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICItem, Me.mFormInfo.MyP8Client, sSql, _
                                Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports id and name of each non-deleted storage, ordered by id.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim sSql As String = ""

        OnTranICStock = False
        sSql = "SELECT storage_id AS s_id,  "
        sSql &= " name AS s_name"
        sSql &= " FROM storages"
        sSql &= " where deleted = 0"
        sSql &= " Order by s_id "
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICStock, Me.mFormInfo.MyP8Client, sSql, _
                                   Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICStock = True

    End Function

    ''' <summary>
    ''' Exports a fixed list of bill types as code, name and a 0 or 1 flag, built from literals
    ''' without reading any table.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim sSql As String = ""

        OnTranICBussType = False

        sSql = "SELECT  '20', '采购入库单',0 "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '48', '入库单',0"
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '10', '销售出库单',1 "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '49', '出库单',1  "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '12', '零售单',1 "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '21', '采购入库退货单',1 "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '222', '收货单',0  "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '11', '销售出库退货单',0  "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '212', '发货单',1  "   '销售'
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '220', '采购单',0  "
        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " SELECT  '210', '销售单',1 "

        ' Codes are strings, so they sort as text: 10, 11, 12, 20, 21, 210, 212, 220, 222, 48, 49.
        sSql &= " Order by 1,2 "

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBussType, Me.mFormInfo.MyP8Client, sSql, _
                               Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' No query is built for the balance file; the empty text goes to the same export call with the
    ''' usual stop and step handling.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sSql As String = ""

        OnTranICBal = False

        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBal, Me.mFormInfo.MyP8Client, sSql, _
                                Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports bill detail lines for the chosen year and periods. Three branches, one each for
    ''' purchase, sale and store detail tables, are joined to billidx and combined with UNION ALL.
    ''' Left joins keep bills that have no client or input employee, with '' in their place.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim sSql As String = ""

        OnTranICList = False
        sSql = " SELECT distinct null"
        sSql &= ",billidx.billtype AS billtype"

        ' The bill number falls back to the numeric bill id, converted to text, when billnumber is
        ' empty.
        sSql &= ",case when billidx.billnumber<>'' then billidx.billnumber else  cast (billidx.billid as varchar) end "

        sSql &= ",billidx.billdate AS billdate"
        sSql &= ",billidx.sin_id AS sin_id"
        sSql &= ",billidx.sout_id AS sout_id"
        sSql &= ",ISNULL(clients.name, '') AS cname"
        sSql &= ",buymanagebill.p_id AS p_id"
        sSql &= ",buymanagebill.buyprice AS buyprice"
        sSql &= ",buymanagebill.quantity AS quantity"
        sSql &= ",buymanagebill.totalmoney AS totalmoney"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",buymanagebill.comment AS comment"
        sSql &= ",ISNULL(emp.name, '') AS inputmanname"

        sSql &= " FROM billidx INNER JOIN "
        sSql &= " buymanagebill ON billidx.billid = buymanagebill.bill_id LEFT OUTER JOIN"
        sSql &= " clients ON billidx.c_id = clients.client_id LEFT OUTER JOIN"
        sSql &= " employees emp ON billidx.inputman = emp.emp_id "

        ' For periods 3 to 5 this gives month BETWEEN '03' AND '05'. SQL Server converts the
        ' quoted values to integers to compare them with month(), so the padding does not affect
        ' the result.
        sSql &= " WHERE month(billidx.billdate) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "' and year(billidx.billDate)='" & CurYear & "'"

        sSql &= " union all"

        sSql &= " SELECT distinct null"
        sSql &= ",billidx.billtype AS billtype"

        sSql &= ",case when billidx.billnumber<>'' then billidx.billnumber else  cast (billidx.billid as varchar) end "

        sSql &= ",billidx.billdate AS billdate"
        sSql &= ",billidx.sin_id AS sin_id"
        sSql &= ",billidx.sout_id AS sout_id"
        sSql &= ",ISNULL(clients.name, '') AS cname"
        sSql &= ",salemanagebill.p_id AS p_id"
        sSql &= ",salemanagebill.saleprice AS saleprice"
        sSql &= ",salemanagebill.quantity AS quantity"
        sSql &= ",salemanagebill.totalmoney AS totalmoney"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",salemanagebill.comment AS comment"
        sSql &= ",ISNULL(emp.name, '') AS inputmanname"

        sSql &= " FROM billidx INNER JOIN "
        sSql &= " salemanagebill ON billidx.billid = salemanagebill.bill_id LEFT OUTER JOIN"
        sSql &= " clients ON billidx.c_id = clients.client_id LEFT OUTER JOIN"
        sSql &= " employees emp ON billidx.inputman = emp.emp_id "

        sSql &= " WHERE month(billidx.billdate) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "' and year(billidx.billDate)='" & CurYear & "'"

        sSql &= " union all"

        sSql &= " SELECT distinct null"
        sSql &= ",billidx.billtype AS billtype"

        sSql &= ",case when billidx.billnumber<>'' then billidx.billnumber else  cast (billidx.billid as varchar) end "

        sSql &= ",billidx.billdate AS billdate"
        sSql &= ",billidx.sin_id AS sin_id"
        sSql &= ",billidx.sout_id AS sout_id"
        sSql &= ",ISNULL(clients.name, '') AS cname"
        sSql &= ",storemanagebill.p_id AS p_id"
        sSql &= ",storemanagebill.price AS price"
        sSql &= ",storemanagebill.quantity AS quantity"
        sSql &= ",storemanagebill.totalmoney AS totalmoney"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",storemanagebill.comment AS comment"
        sSql &= ",ISNULL(emp.name, '') AS inputmanname"

        sSql &= " FROM billidx INNER JOIN "
        sSql &= " storemanagebill ON billidx.billid = storemanagebill.bill_id LEFT OUTER JOIN"
        sSql &= " clients ON billidx.c_id = clients.client_id LEFT OUTER JOIN"
        sSql &= " employees emp ON billidx.inputman = emp.emp_id "

        sSql &= " WHERE month(billidx.billdate)BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "' and year(billidx.billDate)='" & CurYear & "'"


        ' This ORDER BY applies to the whole union: first bill type, then bill number, then date.
        ' DISTINCT removes duplicates within each branch only.
        sSql &= " ORDER BY 2, 3,4"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICList, Me.mFormInfo.MyP8Client, sSql, _
                                Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICList = True
    End Function


    ''' <summary>
    ''' No query is built for the purchase file; the empty text goes to the same export call.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sSql As String = ""

        OnTranIC_Buy = False

        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Buy, Me.mFormInfo.MyP8Client, sSql, _
                                Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' No query is built for the sales file; the empty text goes to the same export call.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim sSql As String = ""

        OnTranIC_Sale = False

        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Sale, Me.mFormInfo.MyP8Client, sSql, _
                                Me.pAvi, , 1) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranIC_Sale = True
    End Function
    ''' <summary>
    ''' True when the file type, passed through Val, is found in the selected file type list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps a field in the database-specific null replacement for m_DataBaseType, with "0" as the
    ''' default substitute.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String

        N2Z = CommLib.DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
