' Finds an installed accounting package's Access databases, lists their account sets in a tree,
' and exports one set's periods, projects, accounts, balances and vouchers to files. OnP8Search
' gets the install folder from the uninstall registry entry, and OnAutoSearch confirms the index
' database is there. OnLoadTree turns that database, or a single data file, into account-set rows,
' and OnLoadTreeItem loads the years and periods of the set picked. OnTranProc walks the checked
' sets and points the shared client at each one's data file before the batch runs, and
' OnMyTranProc writes the define file and then each selected export. All queries share
' mFormInfo.MyP8Client and m_sConn, and the export steps use pAvi, which only OnTranProc creates.
Imports p8Form.mP8Collect
Public Class frmSY1xAcc

    ''' <summary>
    ''' The settings handed to the base form in OnP8Start. Its MyP8Client is the one shared
    ''' connection for every query here, and each method sets its connection string before use.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = "" '帐套文件
    Private vAcct As DataRow '帐套数据行
    ''' <summary>
    ''' Progress bar made in OnTranProc. Each export step checks xStoped so the user can stop early,
    ''' and calls xAddStep after each file it finishes.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer '期间数
    Private lDays As Integer
    ''' <summary>
    ''' These three take the shared year and period values when the form is built, and OnMyTranProc
    ''' reads them again, so an export uses the values current when it starts.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' OnMyTranProc replaces this with the form's selected type. It is also the type given to the
    ''' private clients in fn_Check and GetSQLValues.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access 'PC版时特殊处理
    Private iExportInfo As ArrayList = mArrExportInfo

    '最大项目级次数
    Private iMaxProjectCount As Integer
    '刚开始导出
    '当月最大科目，年科目数,项目大类数,项目档案数,科目编码定义
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    Private m_sConn As String 'Sqlserver=帐套引擎,Access=账控的所选帐套引擎+帐套文件
    Private m_DataConn As String 'Sqlserver=数据引擎,Access=账控的所选帐套引擎+数据文件
    Private BegDate As String
    Private EndDate As String

    Public Sub New()
        ' 此调用是设计器所必需的。
        MyBase.New()
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' The base is first called with Nothing, then called again after mFormInfo is set up:
    ''' local-file collection, finance export only, Access only, and a fixed file name with no path
    ''' for both the index file and the data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        '设置窗体各参数
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "DCMS_INI.mdb"
        mFormInfo.AcctFileCaption = "帐套文件 (DCMS_INI.mdb)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list unless the uninstall entry has a DisplayName. Otherwise it returns one
    ''' Hashtable whose "sPara" is the folder OnGetSYPath derives from the UninstallString.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sPath As String
        Dim sValue As Hashtable = New Hashtable
        Dim arrP8Search As New ArrayList
        sPath = ""
        sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\施易财务软件 帐务子系统", "DisplayName", "")
        If sName <> "" Then
            sPath = OnGetSYPath(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\施易财务软件 帐务子系统", "UninstallString", ""))
            sName = "施易财务V1.0(@Access)"
            sValue.Add("sName", sName)
            sValue.Add("sPara", sPath)
            arrP8Search.Add(sValue)
        End If
        Return arrP8Search
    End Function
    ''' <summary>
    ''' Returns True only when the index database exists directly inside StartPara. An empty
    ''' parameter, a missing file or any error returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_err
        Dim sTemp As String

        If StartPara = "" Then Return False
        OnAutoSearch = False
        sTemp = StartPara & "\DCMS_INI.mdb"
        If IO.File.Exists(sTemp) Then
            '记录到账套文件
            mFormInfo.mAcctFile = sTemp
            ' The path is stored both in mFormInfo and in the combo box text.
            Me.cobServer.Text = sTemp 'OnP8Logon函数自动记录到ClsForm.AcctFile
            Return True
        End If
        Exit Function
err_err:
        Exit Function
    End Function
    ''' <summary>
    ''' The dbname list passed in is ignored. The base gets a one-item list holding the file
    ''' OnLoadTree last accepted.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrDbname As New ArrayList
        arrDbname.Add(m_sFile)
        MyBase.OnTranTableProc(arrDbname, v)
    End Sub
    ''' <summary>
    ''' The order matters: check the input, create the progress bar, attach it to mFormInfo, size
    ''' its steps, and only then walk the tree so the exports can report progress.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As p8Form.clsProStep
        '检查参数设置是否完整，若不完整，则退出程序
        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        '填写数据库附加信息
        mFormInfo.TranPgr = pAvi
        '设置进度条
        pStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Searches the tree depth first. A node counts as an account set only when it is checked, has
    ''' no children and its Tag is a DataRow; any other node is searched through its children. It
    ''' returns True when a set was found among this node's own children; results from deeper levels
    ''' are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim n As System.Windows.Forms.TreeNode
        For Each n In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(n)
            Else
                Call GetNode(n)
            End If
        Next n
    End Function
    ''' <summary>
    ''' Node text follows the "year|name(dept)" form built in OnLoadTree, and the company is the
    ''' part after the first bar. For example, "2010|Sales(HQ)" gives "Sales(HQ)". Column 2 of the
    ''' row is the full path of the set's data file, and it must be on the shared client before
    ''' OnTranBatch runs.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag

        '当前公司
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '执行数据转换过程
        OnTranBatch()

    End Function
    ''' <summary>
    ''' An empty or missing file leaves the tree as the first base call left it. Otherwise the file
    ''' becomes m_sFile, and the shared client is pointed at it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo err_Err
        MyBase.OnLoadTree(Nothing)
        Dim sSQL As String = ""

        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub
        If IO.File.Exists(sFile) = False Then Exit Sub
        m_sFile = sFile
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        '载入帐套数据行
        '############################
        '以下语句容易引起Access的BOM
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim iClient As Object
        ' In account-set mode the file is the index database. Its query returns one row per
        ' flagged set with three columns: folder, "year|name(dept)" and folder plus file name.
        ' Rows are sorted by department, name and year.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            sSQL = "SELECT rtrim(XT_zt.zt_pos),"
            sSQL &= " rtrim(XT_ztinfo.zt_syear) + '|'+ rtrim(XT_zt.zt_name) + '(' + rtrim(XT_zt.zt_deptname) + ')',"
            sSQL &= " rtrim(XT_zt.zt_pos) + rtrim(XT_ztinfo.zt_filename)"
            sSQL &= " FROM XT_zt INNER JOIN XT_ztinfo ON XT_zt.zt_ID = XT_ztinfo.zt_ID"
            sSQL &= " WHERE XT_ztinfo.zt_flag='1'"
            sSQL &= " Order By XT_zt.zt_deptname,XT_zt.zt_name ,XT_ztinfo.zt_syear"
            mFormInfo.MyP8Client.CommandText = sSQL
            iClient = mFormInfo.MyP8Client.GetDataTable
            ' When no set is found the user is told, the server text is cleared and the file name
            ' falls back to the default. The empty or missing table still goes to the base.
            If IsNothing(iClient) OrElse iClient.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                Me.cobServer.Text = ""
                mFormInfo.AcctFile = "DCMS_INI.MDB"
            End If
        Else
            ' In the other mode the file is a single data file, so a one-row table is built with
            ' the same three-column layout. This keeps column 2 as the data file path in both
            ' modes.
            If IO.File.Exists(sFile) = False Then Exit Sub
            Dim dtTable As New DataTable
            Dim dtRow As DataRow
            Dim sCompany As String = Me.GetSQLValues(CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "", "", "", "", ""), "select rtrim(zt_name) + '(' + rtrim(zt_deptname) + ')' from zt_info where zt_flag='1'")
            dtTable.Columns.Add("cacc_path")
            dtTable.Columns.Add("cacc_name")
            dtTable.Columns.Add("cacc_file")
            dtRow = dtTable.NewRow
            dtRow("cacc_path") = IO.Path.GetDirectoryName(sFile) & "\"
            ' The company from the data file is added after a bar only when the lookup returns
            ' text, so "2010.mdb" with company "Sales(HQ)" becomes "2010|Sales(HQ)".
            dtRow("cacc_name") = CommLib.clsComm.xGetFileNameWOExt(sFile) & IIf(sCompany = "", "", "|" & sCompany)
            dtRow("cacc_file") = sFile
            dtTable.Rows.Add(dtRow)
            iClient = dtTable
        End If
        Call MyBase.OnLoadTree(iClient)
        Call OnSelectFristAcct(TVItems)
        Exit Sub
err_Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Does the same company and connection work as iniTranPar, but only stores the connection
    ''' string. The shared client is set later by the year and period queries.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo err_Err
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            '当前公司
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), "", "", "", "", "", "", "", "")
            '载入年度
            OnLoadYear(0, 0) '只能获取单位所有年度
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
err_Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' The existence check is made on m_sFile, the file loaded into the tree. The year query itself
    ''' runs on the selected set's data file through m_sConn.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iToYear As Integer
        On Error GoTo err_Err
        Call MyBase.OnLoadYear(0, 0)
        If IO.File.Exists(m_sFile) = False Then
            CommLib.ModPub.MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        '载入年度范围
        Dim sSQL As String = "select min(zt_syear),max(zt_syear) from zt_info "
        Dim iClient As DataTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        iClient = mFormInfo.MyP8Client.GetDataTable
        ' With no rows, both years stay 0, so the second message also shows and the base gets the
        ' range 0 to 0. With years 2008 to 2010 stored, the base gets 2008 and 2010.
        If IsNothing(iClient) OrElse iClient.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            Me.cobServer.Text = ""
            mFormInfo.AcctFile = "DCMS_INI.MDB"
        Else
            iBegYear = CommLib.clsComm.xFormat(iClient.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iToYear = CommLib.clsComm.xFormat(iClient.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        If iBegYear <= 0 Then
            CommLib.ModPub.MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If
        Call MyBase.OnLoadYear(iBegYear, iToYear)
        Exit Function
err_Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Periods come from the start year stored in mFormInfo, as distinct values in order. If none
    ''' are found, an empty list is still passed to the base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim arrList As New ArrayList 'p8Form.clsPeriod
        Dim iYear As Integer
        Dim sSQL As String
        Dim iClient As Object
        On Error GoTo err_Err
        Call MyBase.OnLoadPeriod(Nothing)
        '获取开始年度
        iYear = mFormInfo.iBegYear
        sSQL = "select distinct accperiod from zw_accperiod where fiscalyear='" & iYear & "' order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        iClient = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(iClient) OrElse iClient.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            Dim j As Integer

            j = iClient.Rows.Count - 1
            For i = 0 To j
                arrList.Add(iClient.Rows(i).Item(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(arrList)
        Exit Function
err_Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Every export step below follows one pattern. An export failure returns False at once. A user
    ''' stop jumps to Step_Err, which also returns False without counting a step. Success counts one
    ''' progress step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sExpMsg As String = ""
        OnTranPeriod = False
        '导出期间表
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then GoTo Step_Err
        pAvi.xAddStep()
        OnTranPeriod = True
Step_Err:
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        '导出项目类别
        sSQL = ""
        ' The query text is empty here, so no source table is read by this method itself.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo Step_Err
        pAvi.xAddStep()
        OnTranProjectType = True
Step_Err:
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        '导出项目档案
        sSQL = ""
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo Step_Err
        pAvi.xAddStep()
        OnTranProject = True
Step_Err:
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        '导出科目表
        'Acccode	Varchar	30
        'Accname	Varchar	50
        'Acclevel	Tinyint	1
        'Accclass	Varchar	5
        sSQL = "SELECT distinct acccode"
        sSQL &= ",accname"
        ' The class column is the first digit of the code, with any digit above '5' folded into
        ' '6', so '7101' gives '6'. The balance direction is 1 when a_property is '0', otherwise
        ' -1.
        sSQL &= ",iif(left(acccode,1)>'5','6',left(acccode,1)) "
        sSQL &= ",iif(a_property='0',1,-1)"
        sSQL &= ",0 "
        sSQL &= " FROM ZW_Acccode"
        sSQL &= " Order By acccode "
        ' iMaxProjectCount is reset to 0 by OnMyTranProc before this runs.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo Step_Err
        pAvi.xAddStep()
        OnTranAccount = True
Step_Err:
    End Function
    ''' <summary>
    ''' Balances are built in one of two ways, depending on OnIsZZGLBal for the current form
    ''' settings.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim i As Integer
        Dim iMaxNo As Integer
        '导出科目余额表
        'Acccode	varchar	30
        'Accperiod	varchar	30
        'Mc	Number	18-2
        'Md	Number	18-2
        'jy	Number	18-2
        'dy	Number	18-2
        'Jsl	Number	18-2
        'Dsl	Number	18-2
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = ""
            ' Runs one pass per period in the range, numbered from i = 0. The period text is BegPeriod + i
            ' padded to two digits, so BegPeriod 3 to EndPeriod 5 gives three passes labelled 03,
            ' 04 and 05.
            iMaxNo = EndPeriod - BegPeriod
            For i = 0 To iMaxNo
                sSQL = "select v.Acccode,"
                sSQL &= " '" & Format(BegPeriod + i, "00") & "',"
                sSQL &= " sum(v.ye),"
                sSQL &= " sum(v.sl),"
                sSQL &= " sum(v.jfje),"
                sSQL &= " sum(v.dfje),"
                sSQL &= " sum(v.jfsl),"
                sSQL &= " sum(v.dfsl)"
                sSQL &= " from "
                sSQL &= " (SELECT Acccode "
                ' The opening balance of a period is debit minus credit over opening vouchers plus
                ' all vouchers of earlier periods in the year. The second part adds that period's
                ' own debits and credits, leaving out opening vouchers. Periods are compared as
                ' text, so the two-digit padding keeps '09' before '10'.
                sSQL &= " ,iif(isnull(ZW_VCHENTRY.Md),0,ZW_VCHENTRY.Md) -iif(isnull(ZW_VCHENTRY.Mc),0,ZW_VCHENTRY.Mc) as ye"
                sSQL &= " ,0 as sl    "
                sSQL &= " ,0 as jfje"
                sSQL &= " ,0 as dfje "
                sSQL &= " ,0 as jfsl"
                sSQL &= " ,0 as dfsl"
                sSQL &= " FROM zw_vchentry, zw_voucher "
                sSQL &= " WHERE(zw_voucher.voucher_id = zw_vchentry.voucher_id)"
                sSQL &= " AND (Trim(zw_Voucher.VchSign)='年初' or zw_voucher.accperiod < '" & Format(BegPeriod + i, "00") & "')"
                sSQL &= " AND zw_voucher.fiscalyear = '" & CurYear & "'"
                sSQL &= " union all "
                sSQL &= " Select Acccode"
                sSQL &= " ,0"
                sSQL &= " ,0"
                sSQL &= " ,iif(isnull(ZW_VCHENTRY.Md),0,ZW_VCHENTRY.Md)"
                sSQL &= " ,iif(isnull(ZW_VCHENTRY.Mc),0,ZW_VCHENTRY.Mc)"
                sSQL &= " ,0"
                sSQL &= " ,0"
                sSQL &= " FROM zw_vchentry, zw_voucher"
                sSQL &= " WHERE(zw_voucher.voucher_id = zw_vchentry.voucher_id)"
                sSQL &= " AND zw_voucher.fiscalyear = '" & CurYear & "' AND zw_voucher.accperiod = '" & Format(BegPeriod + i, "00") & "' and Trim(zw_Voucher.VchSign)<>'年初') v "
                sSQL &= " group by v.Acccode"
                sSQL &= " order by 1"
                ' The first pass starts the file and each later pass appends its period.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > 0), 1, "") = False Then Exit Function
                If pAvi.xStoped = True Then GoTo Step_Err
                pAvi.xAddStep()
                OnTranGLBal = True
            Next
        Else
            ' A single balance query as of BegPeriod, counting opening vouchers and vouchers from
            ' earlier periods. The second part signs each posted account's debit minus credit by
            ' its own direction. The first part also rolls every entry up to each non-leaf account
            ' whose code plus "-" starts the entry's code, multiplying by both directions. For
            ' example, debit parent '1002' and child '1002-01', with 500 debit and 200 credit,
            ' give 300 for each.
            sSQL = "select p.acccode as fAcctCode"
            sSQL &= " ,Sum(iif(a.a_property='0',1,-1) * iif(p.a_property='0',1,-1) * (iif(isnull(b.md),0,b.md)-iif(isnull(b.mc),0,b.mc))) as fAmt"
            sSQL &= " ,0"
            sSQL &= " FROM ((ZW_voucher m"
            sSQL &= " INNER JOIN ZW_vchentry b ON m.voucher_id = b.voucher_id)"
            sSQL &= " Inner join ZW_Acccode a on b.acccode = a.acccode )"
            sSQL &= " , ZW_Acccode p"
            sSQL &= " where m.fiscalyear = '" & CurYear & "'"
            sSQL &= " and (m.accperiod < '" & Format(BegPeriod, "00") & "' or trim(m.vchsign)='年初')"
            sSQL &= " and p.a_isend='0'"
            sSQL &= " and b.acccode like trim(p.acccode) + '-%'"
            sSQL &= " Group By p.acccode"
            sSQL &= " Union All"
            sSQL &= " select a.acccode as fAcctCode"
            sSQL &= " ,Sum(iif(a.a_property='0',1,-1) * (iif(isnull(b.md),0,b.md)-iif(isnull(b.mc),0,b.mc))) as fAmt"
            sSQL &= " ,0"
            sSQL &= " FROM ((ZW_voucher m"
            sSQL &= " INNER JOIN ZW_vchentry b ON m.voucher_id = b.voucher_id)"
            sSQL &= " Inner join ZW_Acccode a on b.acccode = a.acccode )"
            sSQL &= " where m.fiscalyear = '" & CurYear & "'"
            sSQL &= " and (m.accperiod < '" & Format(BegPeriod, "00") & "' or trim(m.vchsign)='年初')"
            sSQL &= " Group By a.acccode"
            sSQL &= " ORDER BY 1, 2"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then GoTo Step_Err
            pAvi.xAddStep()
            OnTranGLBal = True
        End If
Step_Err:
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT ZW_voucher.voucher_id"
        sSQL &= ",ZW_voucher.vchdate"
        sSQL &= ",ZW_voucher.accperiod"
        sSQL &= ",ZW_voucher.vchsign"
        sSQL &= ",ZW_voucher.vchno"
        sSQL &= ",ZW_voucher.affix"
        sSQL &= ",ZW_vchentry.acccode"
        sSQL &= ",ZW_vchentry.digest"
        sSQL &= ",ZW_vchentry.md"
        sSQL &= ",ZW_vchentry.mc"
        sSQL &= ",0"
        sSQL &= ",0"
        sSQL &= ",ZW_voucher.biller "
        sSQL &= " FROM ZW_voucher INNER JOIN ZW_vchentry ON ZW_voucher.voucher_id = ZW_vchentry.voucher_id "
        ' The year is padded to four digits and periods to two. BETWEEN is inclusive, so 3 to 5
        ' takes '03', '04' and '05'. Rows with a dctype value set are left out.
        sSQL &= " Where ZW_voucher.fiscalyear='" & Format$(CurYear, "0000") & "' and " _
                  & " (ZW_voucher.accperiod Between '" & Format$(BegPeriod, "00") & "' and '" & Format$(EndPeriod, "00") & "') "
        sSQL = sSQL & " and (ZW_voucher.dctype is null or ZW_voucher.dctype='') "
        ' Sorting by voucher and then row number keeps each voucher's entries together and in
        ' their stored order.
        sSQL &= " Order by ZW_voucher.voucher_id, ZW_vchentry.rowno"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo Step_Err
        pAvi.xAddStep()
        OnTranGLVoucher = True
Step_Err:
    End Function

    ''' <summary>
    ''' Reads the year, period range, export path, database type and export selection again, so this
    ''' run uses the values current now rather than those from when the form was built.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err_Err
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        m_DataBaseType = mFormInfo.eDataBaseType
        iExportInfo = mArrExportInfo

        '最大项目级次数
        iMaxProjectCount = 0
        '刚开始导出
        '当月最大科目，年科目数,项目大类数,项目档案数,科目编码定义
        iItemCount = 0
        '开始初始化导出
        lPeriodCount = EndPeriod - BegPeriod + 1
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file must be written first. If it fails, no data file is exported.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        ' Each step runs only if its file type is selected. A failing step stops the next ones,
        ' and False is returned.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' This is reached only when every selected step succeeded. Any runtime error is written to
        ' the log in the export folder, and False is returned.
        mExportClass.OnExportOK()
        Return True
err_Err:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    '是否导出文件类型
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' The enum is turned into a number with Val so it can be compared with the stored list of
        ' selected file types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Runs the select on its own client built from m_DataConn. It returns True only when Exec
    ''' gives back an empty string, and any error gives False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo err_Err
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        Dim sSQL As String = " select " & sField & " from " & sTable
        mP8Client.ConnectionString = m_DataConn
        mP8Client.CommandText = sSQL
        fn_Check = mP8Client.Exec = ""
        Exit Function
err_Err:
        Exit Function
    End Function
    ''' <summary>
    ''' Drops everything up to and including the first space, then keeps the directory of what is
    ''' left. So "uninst.exe D:\App\setup.log" gives "D:\App". With no space, InStr gives 0 and the
    ''' whole string is kept. Errors are skipped rather than raised.
    ''' </summary>
    Private Function OnGetSYPath(ByVal sPath As String) As String
        On Error Resume Next
        Dim dPos As Long
        sPath = CommLib.clsComm.xFormat(Trim(sPath), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        dPos = InStr(1, sPath, " ")
        sPath = Mid(sPath, dPos + 1)
        sPath = IO.Path.GetDirectoryName(sPath)
        Return sPath
    End Function
    ''' <summary>
    ''' Uses a private client so the shared one is left alone. It returns the first value as text,
    ''' or an empty string when there is no value or an error occurs.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo err_Err
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSQL
        Dim sTemp As String = CommLib.clsComm.xFormat(mP8Client.GetValue.ToString, CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        If sTemp <> "" Then Return sTemp
        Exit Function
err_Err:
        Exit Function
    End Function

End Class
