' Drives a data-export form for an accounting system kept in an Access database: it finds the
' installed database, lists its account sets and years, and writes periods, auxiliary dimensions,
' accounts, balances and vouchers to export files. OnLoadTree opens the file and fills the tree
' from SYS_TZ. Selecting a node sets vAcct, which OnLoadYear, OnLoadPeriod and every export query
' use to pick the account set. OnTranProc runs a batch for each checked node, and the base class
' then calls OnMyTranProc, which runs the export steps in a fixed order. All queries go through
' the shared mFormInfo.MyP8Client, so each method resets its connection string before it queries.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub

Public Class frmBSAcc
#Region "变量定义"
    '定义标准变量
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the database file opened by OnLoadTree. OnTranTableProc also passes it on as the
    ''' only file to pack.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row taken from the selected tree node's Tag. Column 0 is used as the account-set code in
    ''' every query and table prefix, and column 1 is the fallback company name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer '会计期间个数
    Private lDays As Integer '到用友表中的天数
    ''' <summary>
    ''' Year and period range start from the shared globals and are read again at the start of each
    ''' OnMyTranProc run, so the export uses the values chosen in the UI.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of auxiliary columns in the account, balance and voucher exports. It stays 0 until
    ''' OnMyTranProc sets it to 5.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string built in OnLoadTree. Later methods put it back on the shared client
    ''' because other code may have changed it.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
#End Region
#Region "P8事件"
    ''' <summary>
    ''' The base is first called with Nothing and then with the filled form info. The settings
    ''' declare a local-file source, finance-only export, an Access database, and fixed file names
    ''' instead of paths.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Yngh.MDB"
        mFormInfo.AcctFileCaption = "博思帐套文件 (Yngh.MDB)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "Yngh.mdb"
        mFormInfo.DataFileCaption = "博思数据文件 (Yngh.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    '////检测系统已安装的所有同一产品的版本
    Public Overrides Function OnP8Search() As ArrayList
        ' Adds at most one entry: a hashtable holding the display name and the expected database
        ' path under the install folder. If no uninstall key matches, the list is empty.
        Dim sPara As String
        Dim vHash As New Hashtable
        OnP8Search = New ArrayList
        sPara = ""
        sName = xGetUninstall("*博思*")
        If sName <> "" Then
            sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
            sPara = xGetUninstallPath(sName, " ") & "\应用服务器\yngh.mdb"
            vHash.Add("sName", sName)
            vHash.Add("sPara", sPara)
            OnP8Search.Add(vHash)
        End If
        Return OnP8Search
    End Function
    '启动时自动寻找
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to the end of the function, which then returns the default False.
        On Error GoTo L0
        Dim sGetPara As String = StartPara
        mFormInfo.mAcctFile = sGetPara
        cobServer.Text = sGetPara
        Return True
L0:
    End Function
    '目的:打包
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' The dbname list is replaced with one that holds only the opened database file.
        Dim vAcct As New ArrayList
        vAcct.Add(m_sFile)
        MyBase.OnTranTableProc(vAcct, v)
    End Sub
    '////系统升级
    Public Overrides Function OnTranProc() As Boolean
        ' Returns without doing anything if the base input check fails. The progress bar is
        ' created here because every export step later reports to pAvi.
        If MyBase.OnCheckInput = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '////输入正确
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        ' Each checked node is processed in turn. vAcct and sCompanyName are set before
        ' OnTranBatch so that batch exports that account set, with the name from SYS_DWINFO or, if
        ' none is found, the row's name column.
        For jj As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(jj).Checked = True Then
                vAcct = IIf(IsNothing(TVItems.Nodes(jj).Tag), "", TVItems.Nodes(jj).Tag)
                sCompanyName = SD_Option(vAcct(0))
                If sCompanyName = "" Then sCompanyName = vAcct(1)
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function
    '打开帐套，加载年度，加载科目、集团数据，加载树
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim mSQL As String = ""
        ' A null, empty or missing path leaves the tree empty after the base reset.
        If IsNothing(sFile) = True OrElse sFile = "" Then Exit Sub
        If System.IO.File.Exists(sFile) = False Then Exit Sub
        m_sFile = sFile
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Reads code and name pairs, sorted by code. Column order matters because vAcct(0) and
        ' vAcct(1) are read by position.
        mSQL = "SELECT TZH"
        mSQL &= ",TZM"
        mSQL &= " from SYS_TZ "
        mSQL &= " order by 1"
        mFormInfo.MyP8Client.CommandText = mSQL
        Dim dtAvi As Object = mFormInfo.MyP8Client.GetDataTable()
        ' An empty list warns the user and resets the file fields, but the base tree load still
        ' runs with the empty result.
        If IsNothing(dtAvi) = True OrElse dtAvi.Rows.Count = 0 Then
            MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
            cobServer.Text = ""
            mFormInfo.AcctFile = "yngh.MDB"
        End If
        MyBase.OnLoadTree(dtAvi)
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    '加载科目+部门+个人+往来等数据信息到mdb/mdf
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    '加载年度信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sbegYear As Integer
        Dim sEndYear As Integer
        On Error GoTo L0
        ' The base is reset with 0,0 before the real range is known. The real range is passed at
        ' the end.
        MyBase.OnLoadYear(0, 0) '设置标准年度0,0,防止重复设置
        '**********先打开帐套取得财务软件的年度信息表SYS_KJRL
        If System.IO.File.Exists(m_sFile) = False Then
            MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim m_sCompanyName As String = SD_Option(vAcct(0))
        If m_sCompanyName = "" Then m_sCompanyName = vAcct(1)
        '****************FSYS_KJRL(KJND,KJQJ,StaDate,EndDate)
        Dim mSQL As String = "SELECT distinct KJND"
        ' Every row carries the same minimum and maximum year for the account set, so only the
        ' first row is read. For example, years 3, 4 and 5 give begin 3 and end 5.
        mSQL &= ",(select min(kjnd) from SYS_KJRL where TZH = '" & fn_SqlValue(vAcct(0)) & "')"
        mSQL &= ",(select max(kjnd) from SYS_KJRL where TZH = '" & fn_SqlValue(vAcct(0)) & "')"
        mSQL &= " from SYS_KJRL "
        mSQL &= " where TZH = '" & fn_SqlValue(vAcct(0)) & "'"
        mSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSQL
        Dim dtAvi As DataTable = mFormInfo.MyP8Client.GetDataTable()
        ' If no rows come back, both years stay 0. The second check then also warns, and the base
        ' gets 0,0.
        If IsNothing(dtAvi) = True OrElse dtAvi.Rows.Count = 0 Then
            MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            cobServer.Text = ""
            mFormInfo.AcctFile = "yngh.MDB"
        Else
            sbegYear = xFormat(dtAvi.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
            sEndYear = xFormat(dtAvi.Rows(0)(2), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        If sbegYear <= 0 Then
            MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If
        sCompanyName = m_sCompanyName
        MyBase.OnLoadYear(sbegYear, sEndYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '加载期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        '*******************加载期间信息**************
        MyBase.OnLoadPeriod(Nothing)
        Dim vPeriodList As New ArrayList
        Dim vYear As Integer = mFormInfo.iBegYear
        ' In account style the periods come from the calendar rows of the begin year for the
        ' selected account set.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            '****************FSYS_KJRL(KJND,KJQJ,StaDate,EndDate)
            Dim mSQL As String = "SELECT KJQJ"
            mSQL &= " from SYS_KJRL "
            mSQL &= " Where KJND='" & vYear & "'"
            mSQL &= " and TZH = '" & fn_SqlValue(vAcct(0)) & "'"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = mSQL
            Dim dtAvi As Object = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(dtAvi) = True OrElse dtAvi.Rows.Count = 0 Then
                MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                For ii As Integer = 0 To dtAvi.Rows.Count - 1
                    ' Values that are not numeric become 0 through xFormat's default.
                    vPeriodList.Add(xFormat(dtAvi.Rows(ii).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0))
                Next
            End If
        Else
            ' Outside the CaiGou style the list is periods 1 to 12.
            For ii As Integer = 1 To 12
                vPeriodList.Add(ii)
            Next
        End If
        Call MyBase.OnLoadPeriod(vPeriodList)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region
#Region "用户事件"
    '目的:导出会计期间信息
    Private Function OnTranPeriod() As Boolean
        Dim mSQL As String = ""
        OnTranPeriod = False
        ' StaDate and EndDate are assumed to be eight characters. They are cut into the first
        ' four, the middle two and the last two characters and joined with dashes, so the file
        ' gets a dashed date.
        mSQL = "SELECT KJQJ"
        mSQL &= ",left(StaDate,4)+'-'+mid(StaDate,5,2)+'-'+right(StaDate,2)"
        mSQL &= ",left(EndDate,4)+'-'+mid(EndDate,5,2)+'-'+right(EndDate,2)"
        mSQL &= " from SYS_KJRL "
        mSQL &= " where TZH = '" & fn_SqlValue(vAcct(0)) & "'"
        mSQL &= " and KJND = '" & CurYear & "'"
        mSQL &= " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") = False Then Exit Function
        ' Each export step checks for a user stop before it advances the progress bar. Returning
        ' False here ends the remaining steps in OnMyTranProc.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '////导出项目类别
    Private Function OnTranProjectType() As Boolean
        Dim mSQL As String = ""
        Dim bFind As Boolean
        OnTranProjectType = False
        mSQL = ""
        ' All five tables must exist in the current year's set. The non-short-circuit And probes
        ' every table even after one is missing, and a missing table leaves mSQL empty for the
        ' export call.
        bFind = fn_TBName("PUB_BM") <> "" And fn_TBName("PUB_GR") <> "" And fn_TBName("PUB_WLDW") <> "" And fn_TBName("PUB_XMFL") <> "" And fn_TBName("PUB_ZFZ") <> ""
        If bFind = True Then
            ' Each SELECT gives one row only if its table has any rows. The letters B, E, C, P and
            ' Z are the type codes that OnTranProject and OnTranAccount also emit.
            mSQL &= " SELECT distinct 'B','部门核算' from " & fn_TBName("PUB_BM")
            mSQL &= " Union All"
            mSQL &= " SELECT distinct 'E','个人核算' from " & fn_TBName("PUB_GR")
            mSQL &= " Union All"
            mSQL &= " SELECT distinct 'C','往来核算' from " & fn_TBName("PUB_WLDW")
            mSQL &= " Union All"
            mSQL &= " SELECT distinct 'P','项目核算' from " & fn_TBName("PUB_XMFL")
            mSQL &= " Union All"
            mSQL &= " SELECT distinct 'Z','其他辅助' from " & fn_TBName("PUB_ZFZ")
            mSQL &= " ORDER BY 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '////导出各种信息
    Private Function OnTranProject() As Boolean
        Dim mSQL As String = ""
        Dim bFind As Boolean
        OnTranProject = False
        bFind = fn_TBName("PUB_BM") <> "" And fn_TBName("PUB_GR") <> "" And fn_TBName("PUB_WLDW") <> "" And fn_TBName("PUB_XMFL") <> "" And fn_TBName("PUB_XM") <> ""
        If bFind = True Then
            mSQL = ""
            ' Parent code is the largest code that is a proper prefix of the row's code. A longer
            ' prefix sorts higher, so the nearest ancestor wins. For example, codes 01 and 0102
            ' make 01 the parent of 0102, and 01 gets NULL.
            mSQL &= " select 'B',BM,mc"
            mSQL &= ",(select max(BM) "
            mSQL &= " from " & fn_TBName("PUB_BM")
            mSQL &= " where b.BM like BM+'%'"
            mSQL &= " and BM <>b.BM)"
            mSQL &= ",JS,ZXJ"
            mSQL &= " from " & fn_TBName("PUB_BM b")
            mSQL &= " Union All"
            ' Person and correspondent rows are flat. They get an empty parent, level 1 and last
            ' column 1.
            mSQL &= " select 'E',bm,mc,'',1,1 "
            mSQL &= " from " & fn_TBName("PUB_GR")
            mSQL &= " Union All"
            mSQL &= " select 'C',bm,mc,'',1,1"
            mSQL &= " from " & fn_TBName("PUB_WLDW")
            mSQL &= " Union All"
            mSQL &= " select 'P',bm,mc"
            mSQL &= ",(select max(BM) "
            mSQL &= " from " & fn_TBName("PUB_XMFL")
            mSQL &= " where b.BM like BM+'%'"
            mSQL &= " and BM <>b.BM)"
            ' Project categories get 0 in the last column, while the project items below get 1.
            ' This puts each item one level under its category (JS+1) with the category code as
            ' its parent.
            mSQL &= ",JS,0"
            mSQL &= " from " & fn_TBName("PUB_XMFL b")
            mSQL &= " Union All"
            mSQL &= " select 'P',x.bm,x.mc,x.FL,f.JS+1,1"
            mSQL &= " from " & fn_TBName("PUB_XM x")
            mSQL &= " inner join " & fn_TBName("PUB_XMFL f") & " on f.BM = x.FL"
            ' The other-auxiliary table is optional here. Without it, the union ends at projects.
            If fn_TBName("PUB_ZFZ") <> "" Then
                mSQL &= " Union All"
                mSQL &= " select 'Z',bm,mc"
                mSQL &= ",(select max(BM) "
                mSQL &= " from " & fn_TBName("PUB_ZFZ")
                mSQL &= " where b.BM like BM+'%'"
                mSQL &= " and BM <>b.BM)"
                mSQL &= ",JS,ZXJ"
                mSQL &= " from " & fn_TBName("PUB_ZFZ b")
            End If
            ' Sorting by type then code puts parents before children, because a prefix sorts
            ' before the longer codes that extend it.
            mSQL &= " order by 1,2"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '////导出会计科目
    Private Function OnTranAccount() As Boolean
        Dim mSQL As String = ""
        OnTranAccount = False
        If fn_TBName("PUB_KM") <> "" Then
            mSQL = "SELECT BH"
            mSQL &= ",MC"
            mSQL &= ",LX"
            mSQL &= ",1"
            ' The flags are added, so the column counts how many auxiliary dimensions the account
            ' uses. Each later column gives the matching type letter or an empty string. E is set
            ' when either person flag is 1.
            mSQL &= ",BMHS+DWWL+GRWL+GRHS+XMHS+ZFZHS"
            mSQL &= ",iif(BMHS= 1,'B','')"
            mSQL &= ",iif(GRWL= 1 or GRHS= 1,'E','')"
            mSQL &= ",iif(DWWL= 1,'C','')"
            mSQL &= ",iif(XMHS= 1,'P','')"
            mSQL &= ",iif(ZFZHS= 1,'Z','')"
            mSQL &= " FROM " & fn_TBName("PUB_KM")
            mSQL &= " Order By 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '////导出期初余额
    Private Function OnTranGLBal() As Boolean
        Dim mSQL As String = ""
        OnTranGLBal = False
        If fn_TBName("PUB_KM") <> "" And fn_TBName("ZW_KMZZ") <> "" And fn_TBName("ZW_FZZZ") <> "" Then
            If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
                ' One query runs per period. The opening balance of period jj is read from the
                ' ledger row of period jj-1. For example, period 1 reads KJQJ '00' and period 4
                ' reads '03'.
                For jj As Integer = BegPeriod To EndPeriod
                    mSQL = "SELECT a.BH"
                    mSQL &= ", " & jj
                    mSQL &= ",sum(Jz_Jhj-Jz_Dhj)"
                    mSQL &= ",sum(Jz_Jhs-Jz_Dhs)"
                    mSQL &= ",sum(Jz_Jhj)"
                    mSQL &= ",sum(Jz_Dhj)"
                    mSQL &= ",sum(Jz_Jhs)"
                    mSQL &= ",sum(Jz_Dhs)"
                    mSQL &= " FROM (" & fn_TBName("ZW_KMZZ y")
                    ' The prefix join rolls each detail ledger row up into every account whose
                    ' code is a prefix of it. For example, ledger code 100201 adds into both 1002
                    ' and 100201.
                    mSQL &= " left join " & fn_TBName("PUB_KM a") & " on y.Kmh like a.BH+'%') "
                    mSQL &= " where y.KJQJ = '" & Format(jj - 1, "00") & "'"
                    mSQL &= " group by a.BH"
                    ' Only the first period's export passes False as the sixth argument. Every
                    ' later period passes True to the same file type.
                    If jj = BegPeriod Then
                        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") = False Then Exit Function
                    Else
                        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, True, 1, "") = False Then Exit Function
                    End If
                Next
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
            Else
                mSQL = "SELECT a.BH"
                ' One empty column per auxiliary slot, so the account totals line up with the five
                ' auxiliary code columns of the second SELECT in the union.
                For ii As Integer = 1 To iMaxProjectCount
                    mSQL &= ",''"
                Next
                mSQL &= ",sum(Jz_Jhj-Jz_Dhj)"
                mSQL &= ",sum(Jz_Jhs-Jz_Dhs)"
                mSQL &= " FROM (" & fn_TBName("ZW_KMZZ y")
                mSQL &= " left join " & fn_TBName("PUB_KM a") & " on y.Kmh like a.BH+'%') "
                mSQL &= " where y.KJQJ = '" & Format(BegPeriod - 1, "00") & "'"
                mSQL &= " group by a.BH"
                mSQL &= " Union All"
                mSQL &= " SELECT y.Kmh "
                mSQL &= ",y.BMH"
                mSQL &= ",y.GRH"
                mSQL &= ",y.DWH"
                mSQL &= ",y.XMH"
                mSQL &= ",y.ZFZH"
                mSQL &= ",Jz_Jhj-Jz_Dhj"
                mSQL &= ",Jz_Jhs-Jz_Dhs"
                mSQL &= " FROM " & fn_TBName("ZW_FZZZ y")
                mSQL &= " where y.KJQJ = '" & Format(BegPeriod - 1, "00") & "'"
                mSQL &= " order by 1"
                ' Adds the auxiliary columns to the sort. With iMaxProjectCount 5 the clause
                ' becomes order by 1,2,3,4,5,6.
                For ii As Integer = 1 To iMaxProjectCount
                    mSQL &= "," & ii + 1
                Next
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
            End If
        End If
        Return True
    End Function
    '////导出凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim mSQL As String = ""
        OnTranGLVoucher = False
        If fn_TBName("ZW_PZ") <> "" Then
            mSQL = "SELECT ''"
            ' The voucher date is the export year joined with the stored month and day strings.
            mSQL &= ",'" & CurYear & "-' + v.month + '-' + v.day"
            mSQL &= ",v.month"
            mSQL &= ",v.ZiMc"
            mSQL &= ",v.HAO"
            mSQL &= ",v.FJZS"
            mSQL &= ",v.KMH"
            mSQL &= ",v.BMH"
            mSQL &= ",v.GRH"
            mSQL &= ",v.DWH"
            mSQL &= ",v.XMH"
            mSQL &= ",v.ZFZH"
            mSQL &= ",v.ZY"
            ' The single amount and quantity are split by direction: 'J' fills the debit columns,
            ' 'D' the credit columns, and the other side gets 0.
            mSQL &= ",iif(v.JDFX = 'J',v.je,0)"
            mSQL &= ",iif(v.JDFX = 'D',v.je,0)"
            mSQL &= ",iif(v.JDFX = 'J',v.sl,0)"
            mSQL &= ",iif(v.JDFX = 'D',v.sl,0)"
            mSQL &= ",v.ZD"
            mSQL &= " from " & fn_TBName("ZW_PZ v")
            ' Months are compared as two-digit strings. Zero-padding keeps the order right, so
            ' periods 3 to 9 select '03' through '09'.
            mSQL &= " where v.month between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
            mSQL &= " order by v.Zh,v.SXH"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '////导出帐套信息
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        OnMyTranProc = False
        ' Globals are read again here, so a run uses the year and periods selected at export time,
        ' not those present when the form was built.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access
        iExportInfo = mArrExportInfo
        ' The 5 matches the five auxiliary code columns (department, person, correspondent,
        ' project, other) used in the balance and voucher queries.
        iMaxProjectCount = 5 '部门+往来个人
        lPeriodCount = EndPeriod - BegPeriod + 1 '会计期间个数
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is created first and gets the period count and range. If that fails,
        ' nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, _
                                          CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        ' Steps run in dependency order: periods, dimension types, dimension values, accounts,
        ' balances, vouchers.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' Each step runs only if its file type is selected. A failed step stops the later
            ' ones and the function returns False.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
' Errors are written to the log in the export folder, and the function returns False.
L0:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number so it matches the values stored in the selected-types
        ' list.
        Return (mclsExportFileType.mArrExportFileType.Contains(Val(i)))
    End Function
    Private Function SD_Option(ByVal str As String) As String
        '////获取公司帐套名称
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The code is upper-cased and quotes are escaped. If no company row is found, the caller
        ' falls back to the account name.
        mFormInfo.MyP8Client.CommandText = "select DWMC from SYS_DWINFO where Tzh ='" & fn_SqlValue(UCase(str)) & "'"
        mFormInfo.MyP8Client.GetDataTable()
        Dim dt As DataTable
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            Return ""
        End If
        Return dt.Rows(0)(0)
    End Function
    Private Function fn_TBName(ByVal sTBName As String) As String
        On Error GoTo L0
        Dim sFullName As String
        ' Builds T, the account code padded to three digits, the four-digit year, and the base
        ' name. Code 7 with base PUB_KM gives T007_, the year, then _PUB_KM. Text after the base
        ' name, such as an alias, is carried along.
        sFullName = "T" & Format(Val(vAcct(0)), "000") & "_" & Format(CurYear, "0000") & "_" & sTBName
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Probes the table by selecting from it. If the query fails, the handler returns an empty
        ' string, which callers treat as a missing table.
        mFormInfo.MyP8Client.CommandText = "select * from " & UCase(sFullName) & ""
        mFormInfo.MyP8Client.GetDataTable()
        Return sFullName
L0:
        Return ""
    End Function
    '////SQL字符串值转义
    Private Function fn_SqlValue(ByVal vValue As Object) As String
        ' Concatenating with an empty string turns Nothing into an empty string. Each single quote
        ' is then doubled, so a'b becomes a''b inside SQL literals.
        Return Replace(vValue & "", "'", "''")
    End Function
#End Region
End Class
