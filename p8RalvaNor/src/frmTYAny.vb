' Lists the account sets found in an AnyWhere database file the user picks, fills the year and
' period choices from each set's vouchers, and exports the financial data of every checked set
' through the base form's export class. OnP8Start sets the form up for a single local .db file.
' OnLoadTree opens that file through OnLoadDataFile and shows one node per account set; selecting
' a node reloads the years and then the periods. OnTranProc walks the checked nodes, and
' iniTranPar loads each set's code and start year into shared fields before calling the base
' batch. OnMyTranProc writes the define file and runs the period, project, account, balance and
' voucher steps in that order, stopping at the first that fails.
Imports CommLib
Imports SysProg
Imports System.Windows.Forms
Imports System.Collections
Imports System.Data
Imports p8Form
Public Class frmTYAny
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the settings handed to the base form and the MyP8Client used for every query here; its
    ''' ConnectionString is set to m_sConn before each query.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_vBegDate() As Date

    ''' <summary>
    ''' Built by OnLoadDataFile and reused by every later query and export, so a data file must be
    ''' loaded before years, periods or exports are read.
    ''' </summary>
    Private m_sConn As String = ""

    ''' <summary>
    ''' acctCode and startYear filter every voucher and account query; OnLoadTreeItem and iniTranPar
    ''' set them from the node's DataRow, and only OnLoadTreeItem sets acctName.
    ''' </summary>
    Private acctCode, acctName As String, startYear As Integer
    '选择的帐套的帐套信息
    Private vAcct As DataRow
    '数据库类型
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Created anew by each OnTranProc run; every export step checks xStoped after writing and then
    ''' advances it by one step.
    ''' </summary>
    Dim pAvi As clsProgress
    Private m_dbArr() As System.Collections.ArrayList = Nothing
    ''' <summary>
    ''' Not used by the code in this class.
    ''' </summary>
    Dim sBegDate As String, sEndDate As String, strDate As String
    ''' <summary>
    ''' OnMyTranProc copies these from the base form's selection; OnLoadPeriod also sets CurYear
    ''' from mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    '需要导出的选项
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' OnTranProjectType resets this to 0, and the account, non-period balance and voucher exports
    ''' pass it on; nothing here raises it.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim i As Integer, s As String, sBegPeriod As String

    Dim m_sDriver As String

    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    Dim UID As String

    ''' <summary>
    ''' Calls the base with Nothing first, then fills mFormInfo and passes it to the base a second
    ''' time.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        '输入数据库类型接口
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        '设置输出信息接口
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        '设置数据库类型
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        ' Kept so OnLoadDataFile can stamp it into the DBType column of every account-set row.
        m_DataBaseType = mFormInfo.eDataBaseType

        ' With no path and a *.db pattern, the user chooses one file rather than a folder.
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "数据文件(*.db)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Offers no search results: the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrProc
        Dim MyArr As New ArrayList
        OnP8Search = MyArr
        Exit Function
ErrProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrProc
        Return False
ErrProc:
    End Function
    ''' <summary>
    ''' Returns a table named AcctData holding code, name and start year as strings plus the
    ''' database type, or Nothing when there is no file name or the book table has no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim AcctInfo As New DataTable
        Dim TarAcctInfo As DataTable = Nothing
        ' An empty argument falls back to mFormInfo.DataFile, which OnP8Start set to the *.db
        ' pattern.
        If mFormInfo.DataFile <> "" AndAlso sFile = "" Then sFile = mFormInfo.DataFile
        If sFile = "" Then
            GoTo ErrProc
        End If
        ' Stored in the field because every later query on this form reconnects with it.
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "dba", "YOUR_DB_PASSWORD", "", "", "")

        Dim sCommand As String = ""
        '读取登陆过帐套信息

        sCommand = "SELECT ACCOUNT_BOOK_CODE"
        sCommand = sCommand & ",ACCOUNT_BOOK_NAME"
        sCommand = sCommand & ",START_YEAR"
        sCommand = sCommand & " FROM CODE_ACCOUNT_BOOK"
        sCommand = sCommand & " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sCommand
        '读取数据库
        AcctInfo = mFormInfo.MyP8Client.GetDataTable()
        Dim MyExAcct As DataTable
        MyExAcct = New DataTable
        MyExAcct.TableName = "AcctData"
        MyExAcct.Columns.Add("AccCode") : MyExAcct.Columns.Add("AccName")
        MyExAcct.Columns.Add("StartYear") : MyExAcct.Columns.Add("DBType")
        MyExAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        If AcctInfo.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To AcctInfo.Rows.Count - 1
                ' Rows whose code formats to an empty string are skipped, so they never become
                ' tree nodes.
                If clsComm.xFormat(AcctInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim aRow1 As DataRow = MyExAcct.NewRow()
                    aRow1("AccCode") = clsComm.xFormat(AcctInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                    aRow1("AccName") = clsComm.xFormat(AcctInfo.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    aRow1("StartYear") = clsComm.xFormat(AcctInfo.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                    aRow1("DBType") = m_DataBaseType
                    MyExAcct.Rows.Add(aRow1)
                End If
            Next i
            ' Only set when the query returned rows; if every code was blank, an empty table comes
            ' back and OnLoadTree adds no nodes.
            TarAcctInfo = MyExAcct
        Else
            MsgBox("无太阳财务软件帐套信息!", MsgBoxStyle.Information, "")
        End If

' Reached both by the jump on a missing file name and by falling through, so both paths return
' TarAcctInfo.
ErrProc:
        Return TarAcctInfo
    End Function
    ''' <summary>
    ''' Clears the base year range first, then finds the lowest and highest voucher year of the
    ''' current set from its start year on; for example, vouchers in years Y to Y+2 with startYear
    ''' Y+1 give the range Y+1 to Y+2.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrProc
        Dim iMinYear As Integer, iMaxYear As Integer

        Dim sCommand As String
        Dim YearInfo As New DataTable
        sCommand = "SELECT MIN(SLIP_YEAR)"
        sCommand = sCommand & ",MAX(SLIP_YEAR)"
        sCommand = sCommand & " FROM SLIP_MAIN"
        sCommand = sCommand & " WHERE SLIP_YEAR >= " & Str(startYear)
        sCommand = sCommand & " AND ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
        sCommand = sCommand & " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sCommand
        YearInfo = mFormInfo.MyP8Client.GetDataTable()
        If YearInfo.Rows.Count > 0 Then
            iMinYear = clsComm.xFormat(YearInfo.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            iMaxYear = clsComm.xFormat(YearInfo.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        ' A zero minimum is replaced by the maximum, so the base never gets a range starting at 0
        ' with a nonzero end.
        If iMinYear = 0 Then iMinYear = iMaxYear
        Call MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
ErrProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Defaults to periods 1 to 12 and narrows them to the lowest and highest voucher period of the
    ''' set in the chosen year; the list holds every whole number between them.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Call MyBase.OnLoadPeriod(Nothing)

        Dim iMin, iMax As String
        Dim sCommand As String
        Dim PeriodArr As New ArrayList
        Dim PeriodInfo As New DataTable
        iMin = 1 : iMax = 12
        ' Read from the base form, which is why OnLoadTreeItem calls OnLoadYear before this
        ' method.
        CurYear = mFormInfo.iBegYear

        If CStr(CurYear) <> "" Then
            sCommand = "SELECT MIN(SLIP_PERIOD)"
            sCommand = sCommand & ",MAX(SLIP_PERIOD)"
            sCommand = sCommand & " FROM SLIP_MAIN"
            sCommand = sCommand & " WHERE SLIP_YEAR = " & Str(CurYear)
            sCommand = sCommand & " AND ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
            sCommand = sCommand & " ORDER BY 1"

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sCommand
            PeriodInfo = mFormInfo.MyP8Client.GetDataTable()
            If PeriodInfo.Rows.Count > 0 Then
                iMin = clsComm.xFormat(PeriodInfo.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
                iMax = clsComm.xFormat(PeriodInfo.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
            End If

        End If

        ' iMin and iMax are strings converted back to numbers here; for example, periods 3 and 7
        ' make the loop run 0 to 4 and add 3, 4, 5, 6 and 7.
        For i As Integer = 0 To iMax - iMin
            PeriodArr.Add(iMin + i)
        Next

        Call MyBase.OnLoadPeriod(PeriodArr)
    End Function

    ''' <summary>
    ''' vData is passed on as the data file name; each node shows the set name and carries its whole
    ''' DataRow in Tag, which OnLoadTreeItem and GetNode use to recognise account-set nodes.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrProc
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim AcctInfo As DataTable = Nothing

        AcctInfo = OnLoadDataFile(vData)
        Dim MyNode As TreeNode
        ' With no account sets the tree stays empty and no node is selected.
        If IsNothing(AcctInfo) Then Exit Sub
        For i As Integer = 0 To AcctInfo.Rows.Count - 1
            MyNode = TVItems.Nodes.Add(AcctInfo.Rows(i).Item(1))
            MyNode.Tag = AcctInfo.Rows(i)
        Next i
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow; Int16.Parse throws when the start year text is not
    ''' a number.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '加载节点时运行该函数 
        If e.Tag.GetType() Is GetType(DataRow) Then
            Dim vRow As DataRow = CType(e.Tag, DataRow)
            vAcct = vRow
            acctCode = vRow.Item(0).ToString()
            acctName = vRow.Item(1).ToString()
            startYear = Int16.Parse(vRow.Item(2).ToString())
            Me.txtCustName.Text = e.Text
            ' Years are loaded before periods because OnLoadPeriod reads the base form's begin
            ' year.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk: a checked leaf tagged with a DataRow starts one export through iniTranPar,
    ''' and any other node is searched through its children, so each checked set is exported once,
    ''' in tree order. Only matches among the direct children make the returned value True; the
    ''' recursive calls' results are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim chk As TreeNode
        For Each chk In e.Nodes
            If chk.Checked AndAlso chk.Nodes.Count = 0 AndAlso chk.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(chk)
            Else : GetNode(chk)
            End If
        Next chk
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' The export queries read this set's row, code and start year, as OnLoadTreeItem sets them.
        vAcct = CType(e.Tag, DataRow)
        acctCode = vAcct.Item(0).ToString()
        startYear = Int16.Parse(vAcct.Item(2).ToString())
        ' Uses the text after the first bar when there is one, so a node text of "01 | Main" gives
        ' "Main"; otherwise the whole trimmed text.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Reset before each batch so every set is read from the loaded file.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when the base input check fails; otherwise it sets up the progress bar with the step
    ''' count from clsProStep, exports each checked set, then tells the base the batch is done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If MyBase.OnCheckInput = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mvarTranStep As New clsProStep(Me)
        pAvi.xSetProgressStep(mvarTranStep.OnGetSetp, 0)

        GetNode(TVItems)

        Call MyBase.OnTranBatchOK()
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the given file type is among the types the base form selected for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the chosen year, period range, path and export info into this form's fields before
    ''' any step runs, because the step methods read only those fields.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath        '文件路径
        iExportInfo = mArrExportInfo   '要导出的数据
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Each selected step runs in this order, and the first failure or stop leaves the result
        ' False and skips OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '刷新期间文件基本信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '刷新关联辅助核算基本信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    '3.2、生成SrcMonth.DBF
    Private Function OnTranPeriod() As Boolean
        Dim vPeriod As clsComm.ePeriodType = clsComm.ePeriodType.iPeriodMonth, s As String = ""
        OnTranPeriod = False
        ' Writes a monthly calendar of 12 periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, vPeriod, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        ' Reset here so the later account, balance and voucher exports start from 0.
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    '4.4、生成项目定义
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    '4.1、生成科目定义
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False

        ' Columns are the code, the description, the code's first character as its class, 1 for a
        ' credit-side balance and -1 otherwise, and a constant 0; for example, code 1001 with
        ' BALANCE_POS 'C' gives class 1 and direction 1.
        sql = "select ACNT_CODE"
        sql = sql & ",ACNT_DESC"
        sql = sql & ",left(ACNT_CODE,1)"
        sql = sql & ",case when BALANCE_POS = 'C' then 1 else -1 end"
        sql = sql & ",0"
        sql = sql & " FROM CODE_ACNT"
        ' Codes of two characters or fewer are left out.
        sql = sql & " where LENGTH(ACNT_CODE) > 2"
        sql = sql & " and ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
        sql = sql & " order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    '5.1、生成科目余额表
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False
        '有辅助核算
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Uses the class field i as the loop counter, so it also sets the period written into
            ' each row.
            For i = BegPeriod To EndPeriod
                sql = "select a.ACNT_CODE"
                sql = sql & "," & i
                sql = sql & ",a.qcye"
                sql = sql & ",0"
                sql = sql & ",b.jffs"
                sql = sql & ",b.dffs"
                sql = sql & ",0"
                sql = sql & ",0"
                sql = sql & " from (select a.ACNT_CODE"
                ' The opening balance is the initial balance plus (C sum minus D sum) times the
                ' direction, 1 for a credit-side account and -1 otherwise.
                sql = sql & ",sum(a.BALANCE)+(sum(a.jfje)-sum(a.dfje))*(case when b.BALANCE_POS = 'C' then 1 else -1 end) as qcye"
                sql = sql & " from (select ACNT_CODE"
                sql = sql & ",BALANCE"
                sql = sql & ",0 jfje"
                sql = sql & ",0 dfje"
                sql = sql & " from DBA.CHECK_ITEM_INITIAL "
                sql = sql & " union all"
                sql = sql & " select d.acnt_code"
                sql = sql & ",0 as qcye"
                sql = sql & ",sum(case when a.dbcr_tag = 'C' then a.amount else 0 end) as jfje"
                sql = sql & ",sum(case when a.dbcr_tag = 'D' then a.amount else 0 end) as dfje"
                sql = sql & " from slip_main a"
                sql = sql & " left join slip_parent b on a.slip_year = b.slip_year"
                sql = sql & " and a.slip_period = b.slip_period"
                sql = sql & " and a.slip_seq = b.slip_seq"
                sql = sql & " left join C_SLIP_TAG c on a.slip_tag = c.slip_tag "
                ' The prefix match rolls each voucher line up into every account whose code starts
                ' it, so a line on 100101 counts for both 1001 and 100101.
                sql = sql & " inner join CODE_ACNT d on a.acnt_code like d.ACNT_CODE + '%'"
                ' For period 1 only earlier years count; for a later period, say 3, earlier years
                ' plus periods 1 and 2 of CurYear count, always from the set's start year on.
                If i = 1 Then
                    sql = sql & " where a.slip_year < " & CurYear
                Else
                    sql = sql & " where (a.slip_year < " & CurYear
                    sql = sql & " or (a.slip_year = " & CurYear & " and a.slip_period < " & i & "))"
                End If
                sql = sql & " and a.slip_year >= " & startYear
                sql = sql & " and a.ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
                sql = sql & " and d.ACNT_LEVEL <> 0"
                sql = sql & " group by d.acnt_code) a"
                sql = sql & " left join CODE_ACNT b on a.ACNT_CODE = b.ACNT_CODE"
                sql = sql & " group by a.ACNT_CODE,b.BALANCE_POS) a"
                ' Adds the C and D totals posted in period i itself; accounts with no postings in
                ' the period still appear, with null amounts.
                sql = sql & " left join (select ACNT_CODE"
                sql = sql & " ,SLIP_PERIOD"
                sql = sql & " ,sum(case when DBCR_TAG = 'C' then amount else 0 end) as jffs"
                sql = sql & " ,sum(case when DBCR_TAG = 'D' then amount else 0 end) as dffs"
                sql = sql & " from SLIP_MAIN"
                sql = sql & " where slip_year = " & CurYear
                sql = sql & " and SLIP_PERIOD = " & i
                sql = sql & " and ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
                sql = sql & " group by acnt_code,slip_period) b"

                sql = sql & " on a.ACNT_CODE = b.ACNT_CODE"
                sql = sql & " order BY 1,2"
                ' The sixth argument is False only for the first period and True for every later
                ' one.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' One opening balance per account as of the start of CurYear, built from the initial
            ' balances and every voucher from the start year up to the year before.
            sql = "select a.ACNT_CODE"
            sql = sql & ",sum(BALANCE)+(sum(jfje)-sum(dfje))*(case when b.BALANCE_POS = 'C' then 1 else -1 end)"
            sql = sql & ",0"
            sql = sql & " from(select ACNT_CODE"
            sql = sql & ",BALANCE"
            sql = sql & ",0 jfje"
            sql = sql & ",0 dfje"
            sql = sql & " from DBA.CHECK_ITEM_INITIAL "
            sql = sql & " union all"
            sql = sql & " select d.acnt_code"
            sql = sql & ",0 as qcye"
            sql = sql & ",sum(case when a.dbcr_tag = 'C' then a.amount else 0 end) as jfje"
            sql = sql & ",sum(case when a.dbcr_tag = 'D' then a.amount else 0 end) as dfje"
            sql = sql & " from slip_main a"
            sql = sql & " left join slip_parent b on a.slip_year = b.slip_year"
            sql = sql & " and a.slip_period = b.slip_period"
            sql = sql & " and a.slip_seq = b.slip_seq"
            sql = sql & " left join C_SLIP_TAG c on a.slip_tag = c.slip_tag"
            sql = sql & " inner join CODE_ACNT d on a.acnt_code like d.ACNT_CODE + '%'"
            sql = sql & " where a.slip_year < " & CurYear
            sql = sql & " and a.slip_year >= " & startYear
            sql = sql & " and a.ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
            sql = sql & " and d.ACNT_LEVEL <> 0"
            sql = sql & " group by d.acnt_code) a"
            sql = sql & " left join CODE_ACNT b"
            sql = sql & " on a.ACNT_CODE=b.ACNT_CODE"
            sql = sql & " group by a.ACNT_CODE,b.BALANCE_POS"
            sql = sql & " order BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        ' The whole balance export counts as one progress step, however many periods it wrote.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    '5.2、生成凭证文件
    Private Function OnTranGLVoucher() As Boolean
        Dim sl As String = ""
        OnTranGLVoucher = False

        ' Exports every voucher line of the set in CurYear within the chosen periods; the first
        ' column is left null, and amount and quantity are split into two columns each by the C or
        ' D tag.
        sl = "SELECT NULL"
        sl = sl & ",b.slip_date"
        sl = sl & ",a.slip_period"
        sl = sl & ",c.slip_name"
        sl = sl & ",a.slip_seq"
        sl = sl & ",b.bill_qty"
        sl = sl & ",a.acnt_code"
        sl = sl & ",a.remark"
        sl = sl & ",case when a.dbcr_tag = 'C' then a.amount else 0 end"
        sl = sl & ",case when a.dbcr_tag = 'D' then a.amount else 0 end"
        sl = sl & ",case when a.dbcr_tag = 'C' then a.quantity else 0 end"
        sl = sl & ",case when a.dbcr_tag = 'D' then a.quantity else 0 end"
        sl = sl & ",b.input"
        sl = sl & " from slip_main a"
        sl = sl & " left join slip_parent b on a.slip_year = b.slip_year"
        sl = sl & " and a.slip_period = b.slip_period"
        sl = sl & " and a.slip_seq = b.slip_seq"
        sl = sl & " left join C_SLIP_TAG c on a.slip_tag = c.slip_tag"
        sl = sl & " where a.slip_year = " & CurYear
        sl = sl & " and a.slip_period between " & BegPeriod & " and " & EndPeriod
        sl = sl & " and a.ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
        ' Sorted by period, then voucher number, then account code.
        sl = sl & " order by 3,5,7"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sl, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


End Class
