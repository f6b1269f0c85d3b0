' Connects to an Access accounting database, lists its account sets in the TVItems tree, and
' exports the chosen sets' financial data through the shared export class. OnP8Start configures
' the base form. OnLoadTree fills the tree from either an account file or a single data file.
' Selecting a node rebuilds m_sConn and loads that set's years and periods. OnTranProc then walks
' the checked nodes, pointing mFormInfo.MyP8Client at each set's database before the base batch
' routine runs. OnMyTranProc writes the define file, then the period, project type, project,
' account, balance and voucher files in that order, sharing CurYear, BegPeriod, EndPeriod, pAvi
' and iMaxProjectCount.
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsReg
Imports CommLib.clsFormExpand
Imports CommLib
Imports p8Form
Imports SysProg

Public Class AccountBookForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings object handed to the base form in OnP8Start. Its MyP8Client is the one query client
    ''' used by every method, so each query sets ConnectionString before CommandText.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The DataRow stored in a tree node's Tag, built by OnLoadAcctFile or OnLoadDataFile. Column 2
    ''' holds the database file path.
    ''' </summary>
    Private vAcct As DataRow                      '选中的帐套
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the global year and period values. OnMyTranProc refreshes them before
    ''' exporting, and OnLoadPeriod overwrites BegPeriod and EndPeriod with the first and last
    ''' period found in the data.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed unchanged to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    '数据库名称
    Private mDBName As String = ""


    '连接字符串
    Private m_sConn As String

#Region "P8 Form"
    ''' <summary>
    ''' The base is first called with Nothing and then again once mFormInfo is filled: local-file
    ''' collection, only the financial export info, Access only, and *.mdb filters for both account
    ''' and data files.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "会计助手帐套文件 * .mdb"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "会计助手数据文件 *.mdb"
        mFormInfo.AcctUid = "administrator"
        mFormInfo.AcctPwd = "va"
        ' The Access workgroup file path, used as the server argument whenever a connection string
        ' is built from AcctServer.
        mFormInfo.AcctServer = SupportPath() & "Access\kjzs.mdw"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Finds an uninstall registry entry matching the name pattern. Only when its DisplayName
    ''' contains ERP, compared upper-cased, is the SvrPath setting read. The result holds at most
    ''' one Hashtable with keys sName and sPara, and is empty otherwise.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim sPara As String
        Dim _hs As New Hashtable
        Dim Ret As New ArrayList
        sPara = ""
        sName = xGetUninstall("*会计助手财务*")
        If sName <> "" Then
            sName = RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
            If UCase(sName) Like "*ERP*" Then
                sPara = RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\会计助手软件\Settings", "SvrPath", "")
                _hs.Add("sName", sName)
                _hs.Add("sPara", sPara)
                Ret.Add(_hs)
            End If
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' StartPara is treated as a folder. For example, "D:\Acct" is checked as
    ''' "D:\Acct\xzSystem.mdb", and if that file exists it becomes mAcctFile and the result is True.
    ''' An empty argument or any error leaves False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Dim sFile As String
        On Error GoTo Over
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        sFile = LCase(StartPara)
        sFile = StartPara & "\xzSystem.mdb"
        If System.IO.File.Exists(sFile) Then
            mFormInfo.mAcctFile = sFile
            OnAutoSearch = True
        End If
Over:
    End Function
#End Region

#Region "装载帐套文件"
    ''' <summary>
    ''' Reads the account book list from the account file and reshapes it into the AcctData table
    ''' that OnLoadTree consumes. The third query column is built inside the SQL as
    ''' GetParentPath(sFile) &amp; "\Data\" &amp; cDatabaseName &amp; ".mdb". For example, a parent
    ''' path of "D:\Acct" and a database name "A01" give "D:\Acct\Data\A01.mdb".
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo HandlerErr
        Dim I As Integer
        Dim dt As New DataTable
        Dim dt_item As DataTable = Nothing
        Dim row As DataRow
        Dim _Sql As String
        '连接帐套文件
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        _Sql = "SELECT b.cAccountID"            '帐套编号
        _Sql += ", b.cAccountName"              '显示帐套名称
        ' Single quotes in the path are doubled so the path stays one valid SQL string literal.
        _Sql += ",'" & Replace(GetParentPath(sFile), "'", "''") & "\Data\'" & "+ i.cDatabaseName + '.mdb'"
        _Sql += " FROM xz_AccountBook b"  '帐套文件
        _Sql += " INNER JOIN xz_AccountBookInfo i ON b.cAccountID = i.cAccountID"    '帐套信息
        _Sql += " Order By 1"
        mFormInfo.MyP8Client.CommandText = _Sql
        dt = mFormInfo.MyP8Client.GetDataTable()

        ' Same column layout as in OnLoadDataFile. Column order matters: OnLoadTree shows column 1
        ' as node text, and OnLoadTreeItem and iniTranPar read column 2 as the database.
        dt_item = New DataTable
        dt_item.TableName = "AcctData"
        dt_item.Columns.Add("ZtBh")
        dt_item.Columns.Add("ZtName")
        dt_item.Columns.Add("Database")
        dt_item.Columns.Add("ServerName")
        dt_item.Columns.Add("DBType")
        dt_item.Columns("DBType").DataType = GetType(eDataBaseType)
        dt_item.Columns.Add("DispName")
        ' With no account rows, a message is shown and the function returns Nothing.
        If dt.Rows.Count = 0 Or IsNothing(dt) Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For I = 0 To dt.Rows.Count - 1
            row = dt_item.NewRow
            row("ZtBh") = dt.Rows(I)(0)
            row("ZtName") = dt.Rows(I)(1)
            row("Database") = dt.Rows(I)(2)
            row("ServerName") = cobServer.Text
            row("DBType") = m_DataBaseType
            ' Number and name joined with a bar, e.g. "001|Main set".
            row("DispName") = dt.Rows(I)(0) & "|" & dt.Rows(I)(1)   ''帐套编号 帐套名
            dt_item.Rows.Add(row)
        Next
        If dt_item Is Nothing Or dt_item.Rows.Count = 0 Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Return dt_item

' Any runtime error is shown in a message box, and the function returns Nothing.
HandlerErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#End Region

#Region "装载数据文件"
    ''' <summary>
    ''' 装载数据文件
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim Ret As DataTable = Nothing
        Dim dt_item As DataTable
        Dim row As DataRow

        If System.IO.File.Exists(sFile) = False Then Return Ret

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        dt_item = New DataTable
        dt_item.TableName = "AcctData"
        dt_item.Columns.Add("ZtBh")
        dt_item.Columns.Add("ZtName")
        dt_item.Columns.Add("Database")
        dt_item.Columns.Add("ServerName")
        dt_item.Columns.Add("DBType")
        dt_item.Columns("DBType").DataType = GetType(eDataBaseType)
        dt_item.Columns.Add("DispName")
        row = dt_item.NewRow
        row("ZtBh") = "01" '帐套编号 帐套名
        row("ZtName") = xGetFileNameWOExt(sFile)
        row("Database") = sFile
        row("ServerName") = cobServer.Text
        row("DBType") = m_DataBaseType
        row("DispName") = "01" & "|" & xGetFileNameWOExt(sFile) '帐套编号 帐套名
        dt_item.Rows.Add(row)
        Ret = dt_item

        Return Ret

    End Function
#End Region

#Region "装载年度信息"
    ''' <summary>
    ''' 装载年度信息
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo HandlerErr
        Dim iEStart As Integer = 2000
        Dim iEEnd As Integer = 2020
        Dim _Sql As String
        Dim dt As DataTable

        _Sql = "select distinct cacctyear "
        _Sql += " from A_VoucherPro "
        _Sql += " order by 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = _Sql

        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iEStart = dt.Rows(0)(0)
            iEEnd = dt.Rows(dt.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iEStart, iEEnd)

        Exit Function

HandlerErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region

#Region "装载期间信息"
    ''' <summary>
    ''' 装载期间信息
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo HandlerErr
        MyBase.OnLoadPeriod(Nothing)
        Dim I As Integer
        Dim _Sql As String
        Dim dt As DataTable
        Dim arrNew As New ArrayList
        Dim iYear As Integer = mFormInfo.iBegYear
        '
        _Sql = "select distinct cPeriod "
        _Sql += " from A_VoucherPro"
        _Sql += " where cacctYear=" & iYear
        _Sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = _Sql
        dt = mFormInfo.MyP8Client.GetDataTable
        '
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            BegPeriod = dt.Rows(0)(0)
            EndPeriod = dt.Rows(dt.Rows.Count - 1)(0)
        End If
        For I = BegPeriod To EndPeriod
            arrNew.Add(I)
        Next

        MyBase.OnLoadPeriod(arrNew)
        Exit Function

HandlerErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
#End Region

#Region "装载帐套明细"
    ''' <summary>
    ''' 装载帐套明细
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo HandlerErr

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then
            dt = OnLoadAcctFile(sFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If

        Dim I As Integer
        Dim tn As TreeNode

        For I = 0 To dt.Rows.Count - 1
            tn = TVItems.Nodes.Add(dt.Rows(I)(1))
            tn.Tag = dt.Rows(I)
        Next
        TVItems.ExpandAll()
        '选取第一个帐套
        OnSelectFristAcct(TVItems)

        Exit Sub

HandlerErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
#End Region

#Region "选择帐套处理"
    ''' <summary>
    ''' 选择帐套处理
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Dim _Sql As String

            _Sql = "select ccompname from sys_accountinfo"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = _Sql
            txtCustName.Text = mFormInfo.MyP8Client.GetValue.ToString()

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
#End Region

#Region "装载帐套数据"
    ''' <summary>
    ''' 装载帐套数据 
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Node As TreeNode

        For Each Node In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node's set current and points the shared client at its database. With
    ''' bolConWithServer, the workgroup path from AcctServer is used; otherwise the IP, instance and
    ''' port text boxes supply the server details. It then runs the base batch for this set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)  '得到数据库名称

        '如果用户要求与服务器联接，则抛开路径字符串    

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()

    End Function
#End Region

#Region "执行归集"
    ''' <summary>
    ''' 执行归集
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        '----------------------------
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        GetNode(TVItems)

        OnTranBatchOK()
    End Function

#End Region

#Region "财务数据归集处理"
    ''' <summary>
    ''' 财务数据归集处理
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        '---------------------------------
        '更新年度期间信息
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        '---------------------------------
        '导出路径
        sExportPath = sTmpExportPath
        '----------------------
        '导出信息
        iExportInfo = mArrExportInfo
        '---------------------------
        '正式导出
        OnMyTranProc = False
        '------------------------------------
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1; for example, periods 3
        ' to 5 give 3. A failure here ends the export before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        ' The six files are exported only when 合法性财务信息 is chosen, and each only if its file
        ' type is selected. A failed or stopped step ends the export with False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If


            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
#End Region

#Region "财务期间"
    ''' <summary>
    ''' Each step below follows the same pattern: export, return False if the export failed or the
    ''' user stopped the progress, otherwise advance the progress by one step and return True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strErr As String = ""
        OnTranPeriod = False
        '----------------------------------
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

#End Region

#Region "项目类型"
    ''' <summary>
    ''' iMaxProjectCount is zeroed here, while this export and the project export pass a fixed 1
    ''' instead.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strErr As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        '------------------------------------------------
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strErr, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

#End Region

#Region "项目目录"
    Private Function OnTranProject() As Boolean

        Dim strErr As String = ""
        Dim dt As New DataTable
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strErr, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
#End Region

#Region "会计科目"
    ''' <summary>
    ''' strErr carries the SQL given to the export. Its columns are account code, name, the first
    ''' character of the code, a direction of 1 for 借 and -1 otherwise, and 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strErr As String = ""
        OnTranAccount = False
        strErr = _
            "select csubcode ,csubname ,left(csubcode,1) ,iif(cjdorien='借',1,-1),0 " & _
            "from A_SubCode " & _
            "order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strErr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
#End Region

#Region "科目余额"
    ''' <summary>
    ''' OnIsZZGLBal chooses the query shape. The first form returns one row per account and period,
    ''' with the opening balance and the debit and credit amounts multiplied by the account
    ''' direction. The second form returns only period 1 opening figures. For example, with
    ''' direction 贷, mSBegBalJ = 100 and mSBegBalD = 300, the opening balance is (100 - 300) * -1 =
    ''' 200.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strErr As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            strErr = "select a.csubcode "
            strErr += " ,a.Cperiod"
            strErr += " ,(a.mSBegBalJ-a.mSBegBalD)*iif(b.cjdorien='借',1,-1)"
            strErr += ",0 "
            strErr += ",a.mSCurOccJ*iif(b.cjdorien='借',1,-1) "
            strErr += ",a.mSCurOccD*iif(b.cjdorien='借',1,-1) "
            strErr += ",0 "
            strErr += ",0 "
            strErr += " from A_Balance a"
            strErr += " left join A_SubCode b"
            strErr += " on a.csubcode=b.csubcode"
            strErr += " where a.cacctyear = " & CurYear & ""
            strErr += " order by 1,2"
        Else
            strErr = "select a.csubcode "
            strErr += " ,(a.mSBegBalJ-a.mSBegBalD)*iif(b.cjdorien='借',1,-1)"
            strErr += " ,(a.nBegJ-a.nBegD)*iif(b.cjdorien='借',1,-1)"
            strErr += " from A_Balance a"
            strErr += " left join A_SubCode b"
            strErr += " on a.csubcode=b.csubcode"
            strErr += " where a.cacctyear = " & CurYear & ""
            strErr += " and a.cPeriod=1"
            strErr += " order by 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strErr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
#End Region

#Region "导入凭证"
    Private Function OnTranGLVoucher() As Boolean
        Dim strErr As String = ""
        OnTranGLVoucher = False
        ' The first column is a literal null. The date is formatted as yyyy-mm-dd, so ordering by
        ' columns 2 and 5 sorts rows by date and then voucher number.
        strErr = "select null,Format(a.dvoucherdate,'yyyy-mm-dd'),a.cperiod,a.cvouchword "
        strErr += ",a.ivoucherno ,0 ,b.csubcode ,b.cdigest,b.mmoneyj "
        strErr += ",b.mmoneyd ,0,0,a.cformmaker"
        strErr += " from A_VoucherPro a,A_VoucherEntry b "
        ' Only entries whose voucher header is in CurYear and the chosen periods are exported;
        ' entries without a matching header are dropped by the join.
        strErr += " Where a.cacctyear = " & CurYear & "  And a.nvoucherid = b.nvoucherid"
        strErr += " and a.cperiod between " & BegPeriod & " and " & EndPeriod
        strErr += " order by 2,5"
        '---------------------------------------------------------
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strErr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region

#Region "检查是否需要导出"
    '检查是否需要导出
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = False
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then CheckExportFile = True
    End Function
#End Region

#Region "取期需求的设置"
    ''' <summary>
    ''' Reads one setting: it finds the first user table (type 1 in MSysObjects) whose name starts
    ''' with XZLS, then reads column sKey from that table's first row as a string. sKey is inserted
    ''' into the SQL as a column name. The result is "" when no such table or row exists.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sTable As String
        Dim _Sql As String
        Dim dt As DataTable

        OnGetOption = ""
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '取设置表
        mFormInfo.MyP8Client.CommandText = "select name from MSysObjects where ucase(name) like 'XZLS%' and type =1"
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Exit Function
        '-----------------
        sTable = dt.Rows(0)(0)
        '-----------------
        '
        _Sql = "select " & sKey & " from " & sTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = _Sql
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = xFormat(dt.Rows(0)(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If
    End Function

#End Region


End Class
