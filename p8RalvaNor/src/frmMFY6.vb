' Reads an Access-based accounting data file (*.BAC), lists the account sets it contains, and
' exports the chosen sets' periods, auxiliary dimensions, accounts, opening balances and vouchers
' through the shared export class. OnLoadTree fills the tree from AccountConfig. Selecting a node
' in OnLoadTreeItem sets sID, mDBName and m_sConn, then loads years and periods. OnTranProc walks
' the checked nodes, and each one sets the same fields and starts a batch, which reaches
' OnMyTranProc and its ordered export steps. Every table name comes from fn_TbName, so CurYear and
' sID must be current before any query string is built.
Imports CommLib.clsComm
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib

Public Class frmMFY6
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag, laid out as in OnLoadDataFile: column 0 is the account id
    ''' and column 2 is the data file path.
    ''' </summary>
    Dim vAcct As DataRow

    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' These three start from the shared year and period values, and OnMyTranProc reloads them
    ''' before each export so that every query uses the user's current choice.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the export calls as the number of dimension columns they carry; OnMyTranProc sets
    ''' it to 3.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    Dim m_sConn As String
    ''' <summary>
    ''' Account id of the selected set; it feeds the AccountConfig year query and the table-name
    ''' prefix in fn_TbName.
    ''' </summary>
    Dim sID As Integer

    ''' <summary>
    ''' The base is started once with Nothing and again after mFormInfo is filled. The fill limits
    ''' the form to a local file, financial export and the Access type, and stores the account and
    ''' workgroup-file settings that every later connection string reuses.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.BAC"
        mFormInfo.DataFileCaption = "蜜蜂源数据文件(*.BAC)"
        mFormInfo.AcctUid = "BeeSource"
        mFormInfo.AcctPwd = "`yaB\缎UlUdC罓~0WA\J]徉"
        mFormInfo.AcctServer = clsFile.SupportPath & "\Access\mfyv4.mdw"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns at most one entry, and only when the LastLink registry value is non-empty; sPara
    ''' carries the DefaultDataPath value as the suggested folder.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim Ht As New Hashtable
        Dim arr As New ArrayList
        Dim sPara As String = "", sName As String = ""

        If clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\深圳蜜蜂源软件有限公司\蜜蜂源财务软件V6\DBConnection" _
                                            , "LastLink", "")) <> "" Then
            sName = "蜜蜂源财务软件V6"
            sPara = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\深圳蜜蜂源软件有限公司\蜜蜂源财务软件V6\DBConnection" _
                                                , "DefaultDataPath", ""))
            Ht.Add("sName", sName)
            Ht.Add("sPara", sPara)
            arr.Add(Ht)
        End If

        Return arr
    End Function
    ''' <summary>
    ''' The path is StartPara, then LastLink, then ".bac", joined with no separator, so StartPara
    ''' must already end in one. For example, "D:\Data\" and "Demo" give "D:\Data\Demo.bac". Any
    ''' error jumps to the label, which returns bState.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle
        Dim sLink As String = "", bState As Boolean = False
        If StartPara <> "" Then
            sLink = StartPara & clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\深圳蜜蜂源软件有限公司\蜜蜂源财务软件V6\DBConnection" _
                                    , "LastLink", "")) & ".bac"
            If System.IO.File.Exists(sLink) Then
                mFormInfo.mAcctFile = sLink
                cobServer.Text = sLink
                bState = True
            End If
        End If
Err_Handle:
        Return bState

    End Function

    ''' <summary>
    ''' Builds the account list for one data file. Each distinct positive account id with a positive
    ''' year becomes one row. For example, id 3 in "C:\x\Demo.bac" gives ZtBh 3 and DispName
    ''' "3|Demo". Column order matters because OnLoadTree reads column 5 and OnLoadTreeItem reads
    ''' columns 0 and 2.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing, dtAcct As DataTable = dt
        Dim sConn As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Dim sSql As String = "SELECT distinct BeeSourceAccountID"
        sSql = sSql & " from AccountConfig "
        sSql = sSql & " where BeeSourceAccountID >0"
        sSql = sSql & " and Year > 0"
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable()
        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtAcct.Columns.Add("DispName")
        ' An empty or failed query shows a message and returns Nothing, which OnLoadTree treats as
        ' "no tree".
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("无蜜蜂源6X财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return Nothing
        End If
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Ids that format to an empty string are skipped, so those rows never reach the tree.
            If xFormat(dt.Rows(i)(0), iDataFormat.iString, Nothing, 0) <> "" Then
                Dim row As DataRow = dtAcct.NewRow
                row("ZtBh") = xFormat(dt.Rows(i)(0), iDataFormat.iInteger, Nothing, 0)
                row("ZtName") = xGetFileNameWOExt(sFile)
                row("Database") = sFile
                row("ServerName") = mFormInfo.AcctServer
                row("DBType") = m_DataBaseType
                row("DispName") = xFormat(dt.Rows(i)(0), iDataFormat.iString, Nothing, 0) & "|" & xGetFileNameWOExt(sFile)
                dtAcct.Rows.Add(row)
            End If
        Next
        Return dtAcct
    End Function

    ''' <summary>
    ''' The parameters are ignored. The year range is read from AccountConfig for the current sID,
    ''' whose ascending order makes the first row the earliest year and the last row the latest. The
    ''' base is reset with 0, 0 first, and if no years are found it is called again with 0, 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Handle
        Dim mYear As Integer, mAcctYear As Integer
        Dim sSql As String = ""
        sSql = "SELECT distinct Year"
        sSql = sSql & " from AccountConfig "
        sSql = sSql & " where BeeSourceAccountID = " & sID
        sSql = sSql & " and Year > 0"
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("无蜜蜂源6X财务软件可用年度信息!", MsgBoxStyle.Critical, "")
        Else
            mAcctYear = dt.Rows(0)(0)
            mYear = dt.Rows(dt.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(mAcctYear, mYear)
        Exit Function
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Always offers the twelve monthly periods 1 to 12. CurYear is taken from the begin year
    ''' chosen on the base form, so OnLoadYear must run first.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Handle
        MyBase.OnLoadPeriod(Nothing)
        Dim dt As DataTable = Nothing
        Dim arr As New ArrayList
        Dim i As Integer
        CurYear = mFormInfo.iBegYear
        ' The shared period bounds are written here; OnMyTranProc later copies them into BegPeriod
        ' and EndPeriod.
        iBegPeriod = 1
        iEndPeriod = 12
        For i = iBegPeriod To iEndPeriod
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Clears and rebuilds a flat tree with one node per account row, shown by DispName, with the
    ''' DataRow kept in Tag for later selection and export.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_Handle
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = CType(sFile, String)
        '装载可转帐套
        dt = OnLoadDataFile(CType(sFile, String))
        If IsNothing(dt) Then
            Exit Sub
        End If
        Dim e As Windows.Forms.TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            e = TVItems.Nodes.Add(dt.Rows(i)(5))
            e.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Nodes whose Tag is not a DataRow are ignored. For a row, the account state is set and the
    ''' connection string is built from the stored server settings or from the IP, instance and port
    ''' boxes, depending on bolConWithServer.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If (e.Tag.GetType Is GetType(DataRow)) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct.Item(2)
            sID = vAcct.Item(0)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            '加载年度信息
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else
            Return
        End If
    End Sub

#Region "加入结账方法,软件自动结账"
    ''' <summary>
    ''' Recursive walk. Each checked leaf whose Tag is a DataRow starts its own transfer through
    ''' iniTranPar, and any other node is searched further. The result is True when such a leaf is
    ''' found among this node's direct children.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim CurNode As TreeNode, bolExport As Boolean
        For Each CurNode In e.Nodes
            If CurNode.Checked AndAlso CurNode.Nodes.Count = 0 _
              AndAlso (CurNode.Tag.GetType Is GetType(DataRow)) Then
                bolExport = True
                iniTranPar(CurNode)
            Else
                GetNode(CurNode)
            End If
        Next
        Return bolExport
    End Function
    ''' <summary>
    ''' Repeats OnLoadTreeItem's account setup for an export node, then runs the batch, which leads
    ''' to OnMyTranProc for that account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct.Item(2)
        sID = vAcct.Item(0)
        ' The company name is the text after "|", so "3|Demo" gives "Demo"; text without "|" is
        ' used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
#End Region

    ''' <summary>
    ''' Stops when input checks fail. Otherwise it creates a two-bar progress display, sets its step
    ''' count, runs every checked account through GetNode, and then signals that the batch is
    ''' finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim clsStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(clsStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Refreshes the year, periods, path and selection from the shared values, then writes the
    ''' definition file with the period count. For periods 1 to 12 that count is 12 - 1 + 1 = 12.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bSucess As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bSucess = False

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
                                        iExportInfo, EndPeriod - BegPeriod + 1, _
                                        CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            ' A failed definition file ends the run with False, and no data files are written.
            Exit Function
        End If
        pAvi.xAddStep()

        ' Customers, departments and staff are the three dimensions the account, balance and
        ' voucher queries always carry, so the count is 3 even when the project types are not
        ' exported.
        iMaxProjectCount = 3
        ' The steps run in a fixed order, and each runs only if its file type is selected. The
        ' first failure returns False, skipping OnExportOK and every later step.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        bSucess = True
        Return bSucess
    End Function
    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. When the user stops the run, it returns False,
    ''' which ends OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim sSql As String = ""
        Dim bSucess As Boolean = False
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then GoTo Exit_ProNode
        pAvi.xAddStep()

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function
    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""
        Dim bSucess As Boolean = False
        ' OnMyTranProc sets the same value before the exports, so the later exports also get 3
        ' when the project-type file is not selected.
        iMaxProjectCount = 3

        sSql = ""
        ' Each part yields one row with a fixed type code and name (1, 2 or 4) only when its table
        ' has rows, because DISTINCT over constants collapses all rows to one and an empty table
        ' gives none.
        sSql += " SELECT distinct '1','部门核算' from " & fn_TbName("K1")
        sSql += " Union All"
        sSql += " SELECT distinct '2','个人核算' from " & fn_TbName("K2")
        sSql += " Union All"
        sSql += " SELECT distinct '4','往来核算' from " & fn_TbName("K4")
        sSql += " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, _
                                        mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then GoTo Exit_ProNode
        pAvi.xAddStep()

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function
    ''' <summary>
    ''' Lists every item of the three dimension tables with the same type codes used for the project
    ''' types. Customer items take their code and name from KHBH and KHName instead of bm and mc.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bSucess As Boolean = False


        sSql = ""
        sSql += " select '1',bm,mc,'',1,1 from " & fn_TbName("K1")
        sSql += " Union All"
        sSql += " select '2',bm,mc,'',1,1 from " & fn_TbName("K2")
        sSql += " Union All"
        sSql += " select '4',KHBH,KHName,'',1,1 from " & fn_TbName("K4")
        sSql += " order by 1,2"


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, _
                                        mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            GoTo Exit_ProNode
        End If
        pAvi.xAddStep()

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function
    ''' <summary>
    ''' One row per account. The balance direction is 1 for 'J' and -1 otherwise, followed by a
    ''' count of the dimensions in use and their type codes in the fixed order customer, department,
    ''' personal. For example, USE_KH 'Y', USE_BM 'N' and USE_ZY 'Y' give a count of 2 and codes
    ''' '4', '', '2'.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = "", qSql As String = ""
        Dim bSucess As Boolean = False

        sSql = "SELECT KMBM"
        sSql += ",KMMC"
        ' The category is looked up as the K0 ID whose DM matches the account's KMLB.
        sSql += ",(select ID from " & fn_TbName("K0") & " where DM = a.KMLB)"
        sSql += ",iif(YEFX= 'J',1,-1)"
        sSql += ",iif(USE_KH= 'Y',1,0)+iif(USE_BM= 'Y',1,0)+iif(USE_ZY= 'Y',1,0)"
        sSql += ",iif(USE_KH= 'Y','4','')"
        sSql += ",iif(USE_BM= 'Y','1','')"
        sSql += ",iif(USE_ZY= 'Y','2','')"
        sSql += " FROM " & fn_TbName("K8 a")
        sSql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, _
                                        mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            GoTo Exit_ProNode
        End If
        pAvi.xAddStep()

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bSucess As Boolean = False
        Dim i As Integer

        ' Two layouts are used. If OnIsZZGLBal is True, one query runs per period for account
        ' totals only. Otherwise a single query returns the opening balances of the totals and the
        ' three dimension tables together.
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = "SELECT y.KMBM, "
                sSql &= i
                ' Column suffixes are period numbers. Period i takes the opening balance from
                ' column i - 1 and movements from column i, so i = 3 reads ZYE2, ZYJ3 and ZYD3.
                ' Balances are sign-flipped when the account direction is not 'J'.
                sSql += ",iif(b.YEFX='J',1,-1) * y.ZYE" & i - 1 & " as Bal"
                sSql += ",iif(b.YEFX='J',1,-1) * s.SYE" & i - 1 & " as Qty"
                sSql += ",y.ZYJ" & i
                sSql += ",y.ZYD" & i
                sSql += ",s.SYJ" & i
                sSql += ",s.SYD" & i
                sSql += " FROM (" & fn_TbName("KB y")
                sSql += " left join " & fn_TbName("K8 b") & " on y.KMBM=b.kmbm ) "
                sSql += " LEFT JOIN " & fn_TbName("KA s") & " on s.KMBM=y.KMBM "
                sSql += " where y.ZWBZL = '$$$'"
                sSql += " order by 1,2"

                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
                                        mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then
                    GoTo Exit_ProNode
                End If
            Next
            pAvi.xAddStep()
        Else

            ' Four parts are joined by Union All, and each fills only its own dimension column,
            ' leaving the others ''. All of them read the balance column just before BegPeriod, so
            ' BegPeriod 1 reads ZYE0, KZYE0, BZYE0 and ZZYE0.
            sSql = "SELECT y.KMBM "
            sSql += ",'' as fCustID"
            sSql += ",'' as fBMID"
            sSql += ",'' as fZYID"
            sSql += ",iif(b.YEFX='J',1,-1) * y.ZYE" & BegPeriod - 1 & " as Bal"
            sSql += ",iif(b.YEFX='J',1,-1) * s.SYE" & BegPeriod - 1 & " as Qty"
            sSql += " FROM (" & fn_TbName("KB y")
            sSql += " left join " & fn_TbName("K8 b") & " on y.KMBM=b.kmbm ) "
            sSql += " LEFT JOIN " & fn_TbName("KA s") & " on s.KMBM=y.KMBM "
            ' Every part keeps only rows whose own marker column equals '$$$'.
            sSql += " where y.ZWBZL = '$$$'"

            sSql += " Union All"

            sSql += " SELECT y.KMBM "
            sSql += ",y.KHBM as fCustID"
            sSql += ",'' as fBMID"
            sSql += ",'' as fZYID"
            sSql += ",iif(b.YEFX='J',1,-1) * y.KZYE" & BegPeriod - 1 & " as Bal"
            sSql += ",iif(b.YEFX='J',1,-1) * s.KSYE" & BegPeriod - 1 & " as Qty"
            sSql += " FROM (" & fn_TbName("KE y")
            sSql += " left join " & fn_TbName("K8 b") & " on y.KMBM=b.kmbm )"
            sSql += " LEFT JOIN " & fn_TbName("KD s") & " on y.KMBM=s.KMBM and y.KHBM=s.KHBM"
            sSql += " where y.KZWBZL = '$$$'"

            sSql += " Union All"

            sSql += " SELECT y.KMBM "
            sSql += ",'' as fCustID"
            sSql += ",y.BMBM as fBMID"
            sSql += ",'' as fZYID"
            sSql += ",iif(b.YEFX='J',1,-1) * y.BZYE" & BegPeriod - 1 & " as Bal"
            sSql += ",iif(b.YEFX='J',1,-1) * s.BSYE" & BegPeriod - 1 & " as Qty"
            sSql += " FROM (" & fn_TbName("KH y")
            sSql += " left join " & fn_TbName("K8 b") & " on y.KMBM=b.kmbm )"
            sSql += " LEFT JOIN " & fn_TbName("KG s") & " on y.KMBM=s.KMBM and y.BMBM=s.BMBM"
            sSql += " where y.BZWBZL = '$$$'"

            sSql += " Union All"

            sSql += " SELECT y.KMBM "
            sSql += ",'' as fCustID"
            sSql += ",'' as fBMID"
            sSql += ",y.ZYBM as fZYID"
            sSql += ",iif(b.YEFX='J',1,-1) * y.ZZYE" & BegPeriod - 1 & " as Bal"
            sSql += ",iif(b.YEFX='J',1,-1) * s.ZSYE" & BegPeriod - 1 & " as Qty"
            sSql += " FROM (" & fn_TbName("KK y")
            sSql += " left join " & fn_TbName("K8 b") & " on y.KMBM=b.kmbm )"
            sSql += " LEFT JOIN " & fn_TbName("KJ s") & " on y.KMBM=s.KMBM and y.ZYBM=s.ZYBM"
            sSql += " where y.ZZWBZL = '$$$'"

            sSql += " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
                                    mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then
                GoTo Exit_ProNode
            End If
            pAvi.xAddStep()
        End If

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function
    ''' <summary>
    ''' One row per voucher line. The lines in P1 are joined to the P2 headers on voucher number,
    ''' category and month, and only months between BegPeriod and EndPeriod are kept.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bSucess As Boolean = False

        ' The first column is always NULL; the iif lets the provider infer a numeric column type.
        sSql = "SELECT iif(1=1,NULL,0)"
        ' The date text is CurYear plus the month and day padded to two digits, so month 3, day 7
        ' gives the year followed by "-03-07".
        sSql += ",'" & CurYear & "-' + Format(m.yue,'00') + '-' + Format(m.ri,'00')"
        sSql += ",m.Yue"
        sSql += ",(select mc from " & fn_TbName("P0") & " where dm = m.lb)"
        sSql += ",m.pdh"
        sSql += ",b.fjzs"
        sSql += ",m.kmh"
        sSql += ",m.khbm"
        sSql += ",m.bmbm"
        sSql += ",m.zybm"
        sSql += ",m.zy"
        ' Amount and quantity go to the debit columns when jd is 'J' and to the credit columns
        ' otherwise, with 0 in the other column.
        sSql += ",iif(m.jd = 'J',m.je,0)"
        sSql += ",iif(m.jd = 'J',0,m.je)"
        sSql += ",iif(m.jd = 'J',m.sl,0)"
        sSql += ",iif(m.jd = 'J',0,m.sl)"
        sSql += ",b.jzr"
        sSql += " from " & fn_TbName("P2 b")
        sSql += " INNER JOIN " & fn_TbName("P1 m") & " ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue"

        sSql += " where m.yue between " & BegPeriod & " and " & EndPeriod

        ' Sorting by month, category, voucher number and line keeps the lines of each voucher
        ' together and in order.
        sSql += " order by m.yue,m.lb,m.pdh,m.bh"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, _
                                   mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            GoTo Exit_ProNode
        End If
        pAvi.xAddStep()

        bSucess = True
Exit_ProNode:
        Return bSucess
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#Region "表名格式化"
    ''' <summary>
    ''' Prefixes a name with CurYear as four digits and sID as three digits, so sID 5 gives "005"
    ''' after the year. An alias such as "K8 a" passes through, giving the prefixed table followed
    ''' by its alias.
    ''' </summary>
    Private Function fn_TbName(ByVal sTbName As String) As String
        Return Format(CurYear, "0000") & Format(sID, "000") & sTbName
    End Function
#End Region
End Class
