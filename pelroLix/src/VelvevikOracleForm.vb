' Exports financial data from an Oracle accounting schema into files, using the base P8 form's
' tree, year, period and progress machinery. OnP8Start limits the form to one Oracle database
' source and the financial export. OnLoadTree finds the schema owned by the login user that holds
' ZW_ACCOUNT and shows it as a checked tree node, and OnLoadYear reads that schema's year range.
' OnTranProc walks the checked nodes, points the shared client at each one and calls the base
' batch. OnMyTranProc then writes the definition file and runs the selected export steps in a
' fixed order, with each finished step advancing the shared progress bar.
Imports CommLib

Public Class VelvevikOracleForm

	'-----------	P8 部分
    Dim mFormInfo As New p8Form.clsForm
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Chooses which loader OnLoadTree calls; any value other than Acct or AcctMore leaves the tree
    ''' empty.
    ''' </summary>
    Public m_LoadType As p8Form.frmP8Form.eLoadType = p8Form.frmP8Form.eLoadType.Acct
    Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is first called with Nothing, and then again with mFormInfo once its
        ' collection type, database type and export info are set.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        ' Kept separately because the connection string builder and the definition file export
        ' both take this value.
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHand

Quit:
        Exit Function
ErrHand:

        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        GoTo Quit
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHand

Quit:

        Exit Function
ErrHand:
        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        GoTo Quit
    End Function

    ''' <summary>
    ''' Current account row from OnLoadAcctMore: column 0 is AcctNum, 1 is AcctName and 2 is the
    ''' connection string that OnLoadYear and OnTranProc read.
    ''' </summary>
    Private vAcct As DataRow
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        ' vAcct must be set before OnLoadYear, because OnLoadYear connects through column 2 of
        ' that row.
        If vTreeNode.Tag.GetType Is GetType(System.Data.DataRow) Then
            Dim mData As DataRow = vTreeNode.Tag
            vAcct = mData
            OnLoadYear(0, 0)
            txtCustName.Text = mData(1)
        End If
    End Sub
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim vDataTable As DataTable
        ' Both load types end in OnLoadAcctMore, since OnLoadAcct only forwards to it.
        If m_LoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vDataTable = OnLoadAcct()
        ElseIf m_LoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vDataTable = OnLoadAcctMore()
        Else
            vDataTable = Nothing
        End If

        ' The tree is cleared before the Nothing check, so a failed load leaves the tree empty.
        TVItems.Nodes.Clear()
        If IsNothing(vDataTable) Then Exit Sub
        Dim i As Integer
        Dim mNode As TreeNode
        For i = 0 To vDataTable.Rows.Count - 1
            ' Node text is column 1 (AcctName), and the full row rides along in Tag for later
            ' steps.
            mNode = TVItems.Nodes.Add(vDataTable.Rows(i)(1))
            mNode.Tag = vDataTable.Rows(i)
        Next

        ' The first node is checked and its year range is loaded, so one schema can be exported
        ' without the user picking it.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            vAcct = vDataTable.Rows(0)
            OnLoadYear(0, 0)
            txtCustName.Text = vAcct(1)
        End If

        TVItems.ExpandAll()
    End Sub

    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrHand

        Return OnLoadAcctMore()

Quit:
        Exit Function
ErrHand:

        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        GoTo Quit
    End Function
    Private Function OnLoadAcctMore() As DataTable

        On Error GoTo ErrHand
        Dim vTable2 As DataTable = Nothing

        Dim vTable As New DataTable
        Dim sSqlMem As String
        ' Matches only the login user's own schema, and only if it contains ZW_ACCOUNT. The user
        ' ID is uppercased because Oracle stores unquoted names that way, and single quotes are
        ' doubled so the name stays inside the literal. For example, "fin" gives owner='FIN' and
        ' returns zero or one row.
        sSqlMem = "select owner from SYS.ALL_TABLES where table_name='ZW_ACCOUNT' and owner='" + Replace(UCase(txtUID.Text), "'", "''") + "' order by owner"
        ' bolConWithServer picks the form that uses a server name over the one that uses IP,
        ' instance and port.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' The same connection string is also stored in every result row, so later steps can
        ' reconnect per account from the row alone.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSqlMem

        vTable2 = mFormInfo.MyP8Client.GetDataTable
        vTable.TableName = "AcctData"
        vTable.Columns.Add("AcctNum")
        vTable.Columns.Add("AcctName")
        vTable.Columns.Add("sConn")
        Dim i As Integer
        Dim vRowNew As DataRow
        For i = 0 To vTable2.Rows.Count - 1
            vRowNew = vTable.NewRow
            ' AcctNum and AcctName both get the owner name, because that is the only column the
            ' query returns.
            vRowNew("AcctNum") = vTable2.Rows(i)(0)
            vRowNew("AcctName") = vTable2.Rows(i)(0)
            vRowNew("sConn") = m_sConn
            vTable.Rows.Add(vRowNew)
        Next

        Return vTable

Quit:
        Exit Function
ErrHand:

        ' After the message the function returns Nothing, and OnLoadTree then leaves the tree
        ' empty.
        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        GoTo Quit
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base gets 0,0 first and then the real range. The range is the max and min useyear in
        ' ZW_ACC_CUTDATE; rows for 2019 through 2021 give iMinYear 2019 and iMaxYear 2021.
        MyBase.OnLoadYear(0, 0)
        Dim iMaxYear, iMinYear As Integer
        Dim vTable As New DataTable
        Dim sSqlmem As String
        sSqlmem = "select max(useyear),min(useyear) from ZW_ACC_CUTDATE"
        mFormInfo.MyP8Client.ConnectionString = vAcct(2)
        mFormInfo.MyP8Client.CommandText = sSqlmem
        vTable = mFormInfo.MyP8Client.GetDataTable
        iMaxYear = vTable.Rows(0)(0)
        iMinYear = vTable.Rows(0)(1)
        MyBase.OnLoadYear(iMinYear, iMaxYear)

    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Periods are always months 1 to 12, whatever year is chosen; CurYear is taken from
        ' mFormInfo.iBegYear.
        MyBase.OnLoadPeriod(Nothing)
        Dim iFirst, iLast As Long
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        iFirst = 1
        iLast = 12
        Dim i As Integer
        For i = iFirst To iLast
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' If the input check fails, nothing is exported and no progress bar is created.
        If Not OnCheckInput() Then GoTo Quit

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim p8ProStep As New p8Form.clsProStep(Me)

        ' The total number of steps comes from clsProStep, and each export step below adds one.
        pAvi.xSetProgressStep(p8ProStep.OnGetSetp, 0)

        Dim i As Integer
        ' Each checked account runs its own batch. The client connection and sCompanyName are
        ' switched to that row first, and OnTranBatchOK runs once after all accounts.
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                mFormInfo.MyP8Client.ConnectionString = vAcct(2)
                sCompanyName = vAcct(1)
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
Quit:
    End Function
    ''' <summary>
    ''' Set by OnMyTranProc and read by the SQL built in the step functions, so those steps must run
    ''' after it.
    ''' </summary>
    Dim CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    Dim iExportInfo As ArrayList
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        '强制输出目录
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then GoTo Quit
        pAvi.xAddStep()

        ' A step runs only if its file type was selected. The first failure or user stop skips the
        ' remaining steps and OnExportOK, and OnMyTranProc returns False.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not Me.OnTranPeriod() Then GoTo Quit
            ' OnTranProjectType resets iMaxProjectCount to 0 before the project, account, balance
            ' and voucher steps pass it on.
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not Me.OnTranProjectType() Then GoTo Quit
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not Me.OnTranProject() Then GoTo Quit
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not Me.OnTranAccount() Then GoTo Quit
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not Me.OnTranGLBal() Then GoTo Quit
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not Me.OnTranGLVoucher() Then GoTo Quit
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
Quit:
    End Function

    Public Function CheckExportFile(i As clsExportTran.eExportFileType) As Boolean
         ' Val turns the enum into a number before it is looked up in the selected file types.
         Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private pAvi As CommLib.clsProgress
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        ' Exports 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then GoTo Quit
        If pAvi.xStoped Then GoTo Quit
        pAvi.xAddStep()
        OnTranPeriod = True
Quit:
    End Function

    Private iMaxProjectCount As Integer
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' No SQL text is given for project types, and 1 is passed where later steps pass
        ' iMaxProjectCount.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, "", pAvi, False, 1, "") Then GoTo Quit
        If pAvi.xStoped Then GoTo Quit
        pAvi.xAddStep()
        OnTranProjectType = True
Quit:
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, "", pAvi, False, iMaxProjectCount, "") Then GoTo Quit
        If pAvi.xStoped Then GoTo Quit
        pAvi.xAddStep()
        OnTranProject = True
Quit:
    End Function

    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        ' Columns are account code, full name, type, balance direction (1 if null) and a constant
        ' 0, limited to CurYear.
        Dim sSql As String = "select kmnumber,longname,kmtype,nvl(remaindir,1),0 " + _
                " from zw_km where useyear=" & CommLib.clsComm.xFormat(CurYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo Quit
        If pAvi.xStoped Then GoTo Quit
        pAvi.xAddStep()
        OnTranAccount = True
Quit:
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSql As String = ""
        If Not CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            ' Opening balance per account sums every ZW_ACC_CUTDATE row in month 1 of CurYear
            ' whose code starts with the account code, so sub-accounts roll up. The amount is
            ' debit minus credit, times the direction. For example, debit 500 and credit 200 give
            ' 300, or -300 when remaindir is -1. Quantities are not multiplied by the direction.
            sSql = "select a.kmnumber,(sum(nvl(b.begmondebit,0)*nvl(a.remaindir,1))-sum(nvl(b.begmonlender,0)*nvl(a.remaindir,1))) as ncye,(sum(nvl(b.begmondebitqty,0))-sum(nvl(b.begmonlenderqty,0))) as ncsl from zw_km a "
            sSql = sSql + "left join zw_acc_cutdate b on b.kmnumber like to_char(a.kmnumber) || '%' where a.useyear=" & CommLib.clsComm.xFormat(CurYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " and b.useyear=" & CommLib.clsComm.xFormat(CurYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " and b.usemonth=1 group by a.kmnumber order by a.kmnumber"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo Quit
            If pAvi.xStoped Then GoTo Quit
            pAvi.xAddStep()
        Else
            Dim i As Integer
            ' One export call per period, so periods 1 to 3 give three calls.
            For i = BegPeriod To EndPeriod
                ' The SQL is empty in this branch. True is passed for every period after the
                ' first, and one progress step is added after the last period.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then GoTo Quit
                If pAvi.xStoped Then GoTo Quit

            Next
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
Quit:
    End Function

    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        ' Voucher lines for CurYear within BegPeriod..EndPeriod, with null amounts as 0. The first
        ' column is a null placeholder and the sixth a constant 0. Ordering by month, type and
        ' sequence keeps each voucher's lines together.
        Dim sSql As String = "select null,credate,usemonth,certtype,certseq,0," + _
        "detailcertnumber,summary,nvl(debit,0),nvl(lender,0),nvl(debitqty,0),nvl(lenderqty,0),inputmanname" + _
                " from zw_account" + _
                " where useyear=" & CommLib.clsComm.xFormat(CurYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                 " and usemonth between " & CommLib.clsComm.xFormat(BegPeriod, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " and " & CommLib.clsComm.xFormat(EndPeriod, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                 " order by usemonth,certtype,certseq"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo Quit
        If pAvi.xStoped Then GoTo Quit
        pAvi.xAddStep()
        OnTranGLVoucher = True

Quit:
    End Function

    ''' <summary>
    ''' Last connection string built by OnLoadAcctMore.
    ''' </summary>
    Dim m_sConn As String

End Class
