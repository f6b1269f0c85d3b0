' Converts one Access ledger file into export files. OnLoadTree turns the chosen .mdb into a
' single tree node through OnLoadDataFile. Selecting that node builds the shared connection string
' and fills the year and month lists from the voucher table. OnTranProc sets up the progress bar
' and walks the checked nodes through GetNode; each one reaches iniTranPar, which reconnects and
' starts a batch. The OnMyTranProc override then writes the definition file and each selected
' table in a fixed order. The steps share m_sConn, pAvi, iMaxProjectCount and the year/period
' fields, and pAvi must exist before any export step runs.
Imports CommLib
Imports p8Form
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports p8Form.clsForm
Imports CommLib.clsProgress
Imports p8Form.clsExportFileType

Public Class frmKNAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Set up in OnP8Start. It carries the database client whose ConnectionString every query below
    ''' resets to m_sConn.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the .mdb last passed to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row from the tag of the selected or checked node; column 2 holds the database file path.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created afresh in each OnTranProc and used by every OnTran* step, so it is Nothing until the
    ''' first transfer starts.
    ''' </summary>
    Dim pAvi As clsProgress

    Dim lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' These three start from the shared globals when the form is built and are reloaded at the
    ''' start of every OnMyTranProc; OnLoadPeriod also overwrites CurYear with the first year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    Dim m_DataBaseType As eDataBaseType

    ''' <summary>
    ''' Export categories chosen for the run, reloaded from mArrExportInfo in OnMyTranProc.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed on to the project, account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer '最大项目个数
    Dim mDBName As String = ""
    ''' <summary>
    ''' Rebuilt whenever a node is selected (OnLoadTreeItem) or an account is transferred
    ''' (iniTranPar).
    ''' </summary>
    Dim m_sConn As String

    ''' <summary>
    ''' Sets up the form for a local Access file only: financial export only, and *.mdb filters for
    ''' both the account file and the data file. The base is called with Nothing first, then again
    ''' with the finished settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "科能帐套 (*.mdb)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vRptTitleLib As New Hashtable
        Dim arrLine As New ArrayList
        Return arrLine
    End Function

    ''' <summary>
    ''' Does nothing and returns False for any StartPara.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
10:     On Error GoTo L0
        Exit Function
L0:
    End Function

#Region "   --- 2 ---加载文件"
    ''' <summary>
    ''' 帐套信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Builds a one-row account table for the file. The fixed code "001" means each file yields
        ' exactly one account.
        Dim mDataTable As DataTable = Nothing
        Dim vData As DataRow
        ' A missing file returns Nothing; OnLoadTree then fails on .Rows and shows its error box.
        If Not System.IO.File.Exists(sFile) Then Exit Function
        mDataTable = New DataTable
        With mDataTable
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")

            ' Typed as the enum so the stored value keeps its eDataBaseType type when read back.
            .Columns("DBType").DataType = GetType(eDataBaseType)

            .Columns.Add("DispName")
            If System.IO.File.Exists(sFile) Then
                vData = .NewRow
                ' For example, "ledger.mdb" gives ZtName "ledger" and DispName "001ledger", with
                ' no separator.
                vData.Item("ZtBh") = "001"
                vData.Item("ZtName") = xGetFileNameWOExt(sFile)
                vData.Item("Database") = sFile
                ' Taken from the server box even though the source is a local file.
                vData.Item("ServerName") = cobServer.Text
                vData.Item("DBType") = m_DataBaseType
                vData.Item("DispName") = "001" & xGetFileNameWOExt(sFile)
                .Rows.Add(vData)
            End If
        End With
        Return mDataTable
    End Function

    ''' <summary>
    ''' 装入TreeView文件目录结构
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
10:     On Error GoTo L0
20:     Dim mDataTable As New DataTable
30:     Dim vData As DataRow
40:     Dim mAcctTable As TreeNode
50:     Dim ii As Integer

55:     m_DataBaseType = mFormInfo.eDataBaseType

60:     TVItems.Nodes.Clear()
70:     mDataTable = Nothing
72:     m_sFile = sFile

75:     mDataTable = OnLoadDataFile(m_sFile)

80:     For ii = 0 To mDataTable.Rows.Count - 1
90:         vData = mDataTable.Rows(ii)
100:        mAcctTable = TVItems.Nodes.Add(vData.Item(1))
105:        mAcctTable.Tag = mDataTable.Rows(ii)
110:    Next

200:    TVItems.ExpandAll()
210:    OnSelectFristAcct(TVItems)
217:    Exit Sub
' Any error while loading, including a missing file, ends here as a message box, leaving the tree
' empty or partly filled.
L0:
240:    MsgBox(Err.Description, MsgBoxStyle.Critical, "错误")
250: End Sub

    ' Node text is ZtName (column 1). The year load must come before the period load, because
    ' OnLoadPeriod reads mFormInfo.iBegYear.
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        '加载节点信息
10:     If Not (e.Tag.GetType Is GetType(DataRow)) Then Exit Sub '判断节点信息类型
17:     vAcct = e.Tag
20:     mDBName = vAcct.Item(2)
24:     If (InStr(e.Text, "|") > 0) Then   '获取公司名
            ' Text after the first "|" is the company name, e.g. "001 | ledger" gives "ledger".
            ' Nodes built by OnLoadTree have no "|", so the whole text is used.
            sCompanyName = Split(e.Text, "|")(1).Trim
        Else
            sCompanyName = e.Text.Trim
        End If

        ' For a server connection this uses the saved AcctServer/AcctUid/AcctPwd, whereas
        ' iniTranPar reads the text boxes instead.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If


30:     mFormInfo.MyP8Client.ConnectionString = m_sConn

35:     OnLoadYear(0, 0)
40:     OnLoadPeriod(Nothing)
    End Sub

#End Region

#Region "   --- OnTranProc ---转换入口"

    ''' <summary>
    ''' Depth-first walk. Each checked leaf whose tag is a DataRow is transferred. Every other node,
    ''' including checked nodes that have children, is searched further. Results of nested calls are
    ''' dropped, so True only means a match was found directly under e.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each mNode As TreeNode In e.Nodes
            If mNode.Checked AndAlso mNode.Nodes.Count = 0 AndAlso mNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(mNode) '获取传入参数
            Else
                GetNode(mNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs once per checked account. It repoints the shared client to that account's file and
    ''' starts the base batch, which uses the fields set here. It returns the default False.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        If (InStr(e.Text, "|") > 0) Then   '获取公司名
            sCompanyName = Split(e.Text, "|")(1).Trim
        Else
            sCompanyName = e.Text.Trim
        End If

        If bolConWithServer Then
            ' Unlike OnLoadTreeItem, the server, user and password come from the text boxes at
            ' transfer time.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Finds the first and last year that appear in voucher dates and passes that range to the
    ''' base. The base is called with 0,0 before the query runs.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer, iLastYear As Integer
        MyBase.OnLoadYear(0, 0)
10:     On Error GoTo L0
        Dim mDataTable As DataTable
        Dim sSQL As String = ""

        ' An aggregate without GROUP BY always returns one row. With no vouchers that row holds
        ' nulls, and converting them to Integer raises an error handled at L0.
        sSQL = "select min(year(日期)),max(year(日期)) from voucher"
 
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mDataTable = mFormInfo.MyP8Client.GetDataTable
        ' If the table is missing, both years stay 0 and the base receives 0,0 after the message.
        If IsNothing(mDataTable) OrElse mDataTable.Rows.Count = 0 Then
            MsgBox("无金财软件可用年度信息!", vbCritical, "错误")
        Else
            iBegYear = mDataTable.Rows(0).Item(0)
            iLastYear = mDataTable.Rows(0).Item(1)
        End If

        MyBase.OnLoadYear(iBegYear, iLastYear)
35:     Exit Function
' Query or conversion errors end here, and the second base call is skipped.
L0:
50:     MsgBox(Err.Description, MsgBoxStyle.Critical, "错误")
60: End Function

    ' Ignores arrPeriod and builds the list from the distinct voucher months of the first loaded
    ' year.
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
10:     On Error GoTo L0
        ' Called with Nothing first, before the query, so an error leaves only that first call
        ' made.
        MyBase.OnLoadPeriod(Nothing)
20:     Dim sTypeID As String, sID As String
24:     Dim sSQL As String
30:     Dim mDataTable As DataTable = Nothing
45:     Dim arrPoint As New ArrayList

47:     CurYear = mFormInfo.iBegYear

52:     sSQL = "select distinct month(日期) "     '期初是0月
53:     sSQL += " from voucher "
57:     sSQL += " where year(日期)=" & CurYear
59:     sSQL += " order by 1"

60:     mFormInfo.MyP8Client.ConnectionString = m_sConn
65:     mFormInfo.MyP8Client.CommandText = sSQL
70:     mDataTable = mFormInfo.MyP8Client.GetDataTable
75:     If IsNothing(mDataTable) OrElse mDataTable.Rows.Count = 0 Then
100:        MsgBox("该年度期间信息已经丢失!", vbCritical, "错误")
120:    Else
130:        Dim ii As Integer
140:        For ii = 0 To mDataTable.Rows.Count - 1
150:            arrPoint.Add(mDataTable.Rows(ii).Item(0))
160:        Next
170:    End If

        ' Months are passed as found, with no gaps filled; vouchers in months 1, 2 and 5 give {1,
        ' 2, 5}. An empty list is passed after the warning.
        MyBase.OnLoadPeriod(arrPoint)
400:    Exit Function
' Any failure skips the second base call and only shows the message.
L0:
440:    MsgBox(Err.Description, MsgBoxStyle.Critical, "错误")

    End Function

    ''' <summary>
    ''' Stops at once if input checks fail. Otherwise it runs every checked account, then lets the
    ''' base finish the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function '数据检查

        ' Must be created before GetNode, because the export steps reached through each batch call
        ' pAvi directly.
        pAvi = New clsProgress(iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp)

        ' Passes the TreeView itself; GetNode is late-bound and only needs its Nodes collection.
        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Per-account export. Any step that fails stops the run with False, and OnExportOK is then
    ''' never reached.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolReturn As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolReturn = False

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo,
              EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod,) Then Exit Function

        pAvi.xAddStep()

        ' Without the financial category, only the definition file is written before OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then


            ' Order matters: project type resets iMaxProjectCount before the project export and
            ' the later exports receive it. Unselected types are skipped.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期间数据表
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '项目类型数据表
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目数据表
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目表
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '科目金额表
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证数据表
        End If

        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()
        bolReturn = True

        Return bolReturn
    End Function

#Region "        ---- 导出基础资料"

    '--- 期间数据表

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        sSQL = ""

        ' Always writes 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    '-- 项目类型
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' Cleared here so the project export receives a fresh count rather than one left over from
        ' an earlier account.
        iMaxProjectCount = 0

        sSQL = ""

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    '--- 项目数据表
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = ""

        ' iMaxProjectCount goes in as the seventh argument, the same variable that was reset just
        ' before.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    '--- 科目基础资料
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim sSumFld As String = ""
        OnTranAccount = False

        ' One row per balance account: code, name, first character of the code, sign, constant 0,
        ' parent, level and leaf flag.
        sSQL = "select distinct 科目编号"
        sSQL += " ,科目名称"
        ' The first character of the code, e.g. "1" for "100201".
        sSQL += " ,left(科目编号,1)"
        ' +1 for debit-side accounts and -1 for credit-side ones.
        sSQL += " ,iif(借贷='借',1,-1)"
        sSQL += " ,0 "
        ' Codes that are prefixes of this one are its ancestors; the largest is the longest
        ' prefix, i.e. the direct parent. For "100201" with "1002" present this gives "1002", and
        ' null for a top-level code.
        sSQL += ",(select max(科目编号) from balance where b.科目编号 like 科目编号 + '%' and b.科目编号<>科目编号)"
        ' Level = number of ancestors + 1: "1002" gives 1 and "100201" gives 2.
        sSQL += ",(select count(1)+1 from balance where b.科目编号 like 科目编号 + '%' and b.科目编号<>科目编号)"
        ' Looks for codes that start with this one. If none exist, max is null, the comparison is
        ' not true, and the flag is 1 (leaf); "1002" with "100201" below it gets 0.
        sSQL += ",(select iif(max(科目编号)<>'',0,1) from balance where 科目编号 like b.科目编号 + '%' and b.科目编号<>科目编号)"

        sSQL += " from balance b "
        sSQL += " order by 1"

        ' Written as the iExportAccount2 file type.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
6667:
    End Function

#End Region

#Region "        ---- 导出凭证"
    '--- 科目余额表
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim ii As Integer

        ' In this mode one query runs per period, and all periods are written to the same file.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For ii = BegPeriod To EndPeriod
                sSQL = "select "
                sSQL += " vv.科目编号"

                sSQL += " ," & ii
                sSQL += " ,sum(vv.期初金额)+(sum(syjfje)-sum(sydfje))*(iif(b.借贷='借',1,-1)) as QCJE"
                sSQL += " ,sum(vv.期初数量)+(sum(syjfsl)-sum(sydfsl))*(iif(b.借贷='借',1,-1)) as QCSL"
                sSQL += " ,sum(dyjfje)"
                sSQL += " ,sum(dydfje)"
                sSQL += " ,sum(dyjfsl)"
                sSQL += " ,sum(dydfsl)"

                sSQL += " From"
                sSQL += " (select 科目编号"
                sSQL += " ,期初金额"
                sSQL += " ,期初数量"
                sSQL += " ,0 as syjfje"
                sSQL += " ,0 as sydfje"
                sSQL += " ,0 as syjfsl"
                sSQL += " ,0 as sydfsl"
                sSQL += " ,0 as dyjfje"
                sSQL += " ,0 as dydfje"
                sSQL += " ,0 as dyjfsl"
                sSQL += " ,0 as dydfsl"
                sSQL += " From balance"
                sSQL += " Union All"
                sSQL += " Select b.科目编号"
                sSQL += " ,0 as qcje"
                sSQL += " ,0 as qcsl"

                sSQL += " ,sum(iif(month(日期)<" & ii & ",借方金额,0)) as syjfje"
                sSQL += " ,sum(iif(month(日期)<" & ii & ",贷方金额,0)) as sydfje"
                sSQL += " ,sum(iif(month(日期)<" & ii & ",借方数量,0)) as syjfsl"
                sSQL += " ,sum(iif(month(日期)<" & ii & ",贷方数量,0)) as sydfsl"

                sSQL += " ,sum(iif(month(日期)=" & ii & ",借方金额,0)) as dyjfje"
                sSQL += " ,sum(iif(month(日期)=" & ii & ",贷方金额,0)) as dydfje"
                sSQL += " ,sum(iif(month(日期)=" & ii & ",借方数量,0)) as dyjfsl"
                sSQL += " ,sum(iif(month(日期)=" & ii & ",贷方数量,0)) as dydfsl"

                ' The prefix join rolls each voucher into its own account and every ancestor, so
                ' parent totals include their sub-accounts.
                sSQL += " from voucher a right join balance b on a.科目编号 like b.科目编号 + '%'"
                ' Accounts with no vouchers get null dates and drop out of this half, but still
                ' appear through the balance half of the union.
                sSQL += " Where Year(日期) = " & CurYear
                ' The outer join back to balance supplies 借贷, so the sign can turn prior net
                ' movement into opening balance. For a debit account with opening 100, prior
                ' debits 50 and credits 20: 100 + 30 = 130. A credit account would give 100 - 30 =
                ' 70.
                sSQL += " group by b.科目编号) vv right join balance b on vv.科目编号=b.科目编号"
                sSQL += " group by vv.科目编号,b.借贷"
                sSQL += " order by 1"

                ' The sixth argument is False for the first period and True for later ones.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, ii > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' From period 1 the opening values are taken straight from balance, with no voucher
            ' movement added.
            If BegPeriod = 1 Then
                sSQL = "select 科目编号,"
                sSQL += " 期初金额,"
                sSQL += " 期初数量"
                sSQL += " from balance "
                sSQL += " order by 1"
            Else
                ' Same opening formula as above, with BegPeriod as the cutoff and no
                ' current-period columns.
                sSQL = "select "
                sSQL += " vv.科目编号"
                sSQL += " ,sum(vv.期初金额)+(sum(syjfje)-sum(sydfje))*(iif(b.借贷='借',1,-1)) as QCJE"
                sSQL += " ,sum(vv.期初数量)+(sum(syjfsl)-sum(sydfsl))*(iif(b.借贷='借',1,-1)) as QCSL"
                sSQL += " From"
                sSQL += " (select 科目编号"
                sSQL += " ,期初金额"
                sSQL += " ,期初数量"
                sSQL += " ,0 as syjfje"
                sSQL += " ,0 as sydfje"
                sSQL += " ,0 as syjfsl"
                sSQL += " ,0 as sydfsl"
                sSQL += " From balance"
                sSQL += " Union All"
                sSQL += " Select b.科目编号"
                sSQL += " ,0 as qcje"
                sSQL += " ,0 as qcsl"
                sSQL += " ,sum(iif(month(日期)<" & BegPeriod & ",借方金额,0)) as syjfje"
                sSQL += " ,sum(iif(month(日期)<" & BegPeriod & ",贷方金额,0)) as sydfje"
                sSQL += " ,sum(iif(month(日期)<" & BegPeriod & ",借方数量,0)) as syjfsl"
                sSQL += " ,sum(iif(month(日期)<" & BegPeriod & ",贷方数量,0)) as sydfsl"

                sSQL += " from voucher a right join balance b on a.科目编号 like b.科目编号 + '%'"
                sSQL += " Where Year(日期) = " & CurYear
                sSQL += " group by b.科目编号) vv right join balance b on vv.科目编号=b.科目编号"
                sSQL += " group by vv.科目编号,b.借贷"
                sSQL += " order by 1"
            End If

            ' In this mode only a single opening-balance query is written.
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If
        OnTranGLBal = True
        Exit Function
9999:
    End Function

    '--- 凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = ""

        ' The seventh argument is iMaxProjectCount, as in the project and account exports.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
#End Region

    ''' <summary>
    ''' True when the numeric value of the file type is in the selected list held by
    ''' mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region
End Class
