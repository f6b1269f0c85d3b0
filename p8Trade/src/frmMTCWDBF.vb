' Turns a folder of per-year MTCW DBF tables into the export package for finance data, built as a
' form on the shared p8 form base. Choosing a folder fills the tree with one account set.
' Selecting that node builds a connection string and scans CWK/CWM file names to offer years and
' months. A transfer walks the checked leaf nodes, reconnects for each one and runs the export
' steps in a fixed order: define file, periods, project types, projects, accounts, balances,
' vouchers. The steps share the progress bar, the connection and the year and period fields set at
' the start of each run.
Imports SysProg
Imports CommLib
Imports CommLib.ModPub
Imports p8Form


Public Class frmMTCWDBF
	Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client also runs every query in this form.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Folder last passed to OnLoadTree.
    ''' </summary>
    Private m_sFile As String = ""

    ''' <summary>
    ''' Tree row of the account set being loaded or transferred, set by OnLoadTreeItem and
    ''' iniTranPar.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Progress bar created in OnTranProc and advanced once by each finished export step.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range used by the queries, copied again from the shared values at the start
    ''' of each OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Database type stored into each tree row, taken from mFormInfo when the tree loads.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = 0
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Passed as a count to the project, account, balance and voucher exports; OnTranProjectType
    ''' sets it to 0 first.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Folder holding the CWK/CWM/CWY DBF tables; used in file checks and in the connection string.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Current connection string, rewritten before each query so the shared client targets this
    ''' account set.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Account codes that vouchers put on the cash and bank side lines, looked up at the start of
    ''' OnTranGLVoucher.
    ''' </summary>
    Private mCashCode As String
    Private mBankCode As String

    ''' <summary>
    ''' The base is called first with Nothing and then with the filled settings: local DBF files,
    ''' finance export only, FoxPro type, a folder as the data path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.DBF"
        mFormInfo.DataFileCaption = "MTCW数据 (*.DBF)"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No search step is offered, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim mHash As New Hashtable
        Dim iArray As New ArrayList
        Return iArray
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ERROR_Renamed


ERROR_Renamed:
    End Function

    ''' <summary>
    ''' Builds the one-row table that describes the account set. The folder name gives the display
    ''' name, the full path goes in Database and the code is blank. A path that is not an existing
    ''' folder returns Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vDataTable As DataTable = Nothing
        Dim vRow As DataRow

        If Not IO.Directory.Exists(sFile) Then
            Exit Function
        End If

        vDataTable = New DataTable
        With vDataTable
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            ' DBType is typed as the enum so later reads get the enum value, not a string.
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With
        If IO.Directory.Exists(sFile) Then
            vRow = vDataTable.NewRow
            vRow("ZtBh") = ""
            vRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vRow("Database") = sFile
            vRow("ServerName") = Me.cobServer.Text()
            vRow("DBType") = m_DataBaseType
            vRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            vDataTable.Rows.Add(vRow)
        End If
        OnLoadDataFile = vDataTable
    End Function

    ''' <summary>
    ''' Scans for CWKyy.DBF in the data folder and reports the span of years found.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ERROR_Renamed

        ' lMax starts at 0 and lMin at 9999, so a folder with no CWK file reports 9999 to 0.
        Dim lMin, lMax As Integer
        lMin = 9999
        Dim iLoopCur As Integer
        Dim iTmpCurYear As Integer
        For iLoopCur = 0 To 99
            Dim mFile As String = Me.mDBName & "\" & "CWK" & Format(iLoopCur, "00") & ".DBF"
            If IO.File.Exists(mFile) Then
                ' Two-digit year mapping: CWK98 gives 1998, CWK05 gives 2005 and CWK80 gives 2080,
                ' since only values above 80 fall in the 1900s.
                iTmpCurYear = IIf(iLoopCur > 80, 1900 + iLoopCur, 2000 + iLoopCur)
                If (iTmpCurYear < lMin) Then lMin = iTmpCurYear
                If (iTmpCurYear > lMax) Then lMax = iTmpCurYear
            End If
        Next

        MyBase.OnLoadYear(lMin, lMax)

        Exit Function

ERROR_Renamed:
        MsgBox(Err.Description(), CInt(MsgBoxStyle.Critical), "")
    End Function

    ''' <summary>
    ''' Offers each month of the chosen start year that has a voucher table.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ERROR_Renamed

        MyBase.OnLoadPeriod(Nothing)

        Dim iCurMonth As Integer
        Dim mArrPeriod As New ArrayList


        Dim mFile As String
        CurYear = mFormInfo.iBegYear
        For iCurMonth = 1 To 12
            ' For year 2005 and month 3 this builds CWM0503, then adds .DBF on the next line.
            mFile = mDBName & "\" & "CWM" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(iCurMonth, "00")
            mFile = mFile & ".DBF"
            If IO.File.Exists(mFile) Then
                mArrPeriod.Add(iCurMonth)
            End If
        Next
        MyBase.OnLoadPeriod(mArrPeriod)
        Exit Function

ERROR_Renamed:
        MsgBox(Err.Description(), CInt(MsgBoxStyle.Critical), "")
    End Function

    ''' <summary>
    ''' Clears the tree and adds one node per account-set row. The row goes in the node Tag, which
    ''' later code checks before use. The first account is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim mNode As TreeNode
        Dim iLoop As Integer
        Dim vDataTable As DataTable = Nothing

        On Error GoTo ERROR_Renamed

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        m_sFile = sFile
        vDataTable = OnLoadDataFile(sFile)

        For iLoop = 0 To vDataTable.Rows.Count - 1
            ' Column 5 is DispName, the folder name without extension.
            mNode = Me.TVItems.Nodes.Add(vDataTable.Rows.Item(iLoop)(5))
            mNode.Tag = vDataTable.Rows.Item(iLoop)
        Next


        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)

        Exit Sub

ERROR_Renamed:
        MsgBox(Err.Description(), CInt(MsgBoxStyle.Critical), "")
    End Sub

    ''' <summary>
    ''' Runs on selecting a node. For a node with a row Tag it sets the data folder and connection,
    ''' then reloads the year and period lists.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            txtCustName.Text = e.Text
            mDBName = vAcct("Database")
            ' A path that does not start with a drive letter is placed under the ZtBh value; the
            ' loader leaves ZtBh blank.
            If Not (mDBName Like "?:\*") Then
                mDBName = clsComm.xFormat(Trim(vAcct("ZtBh")), clsComm.iDataFormat.iString) & "\" & mDBName
            End If

            ' Either the account server from the form settings is used, or the IP, instance and
            ' port typed on the form.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf holding a row is transferred through
    ''' iniTranPar, and other nodes are searched through their children.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vTmpNode As TreeNode
        For Each vTmpNode In e.Nodes
            If vTmpNode.Checked AndAlso vTmpNode.Nodes.Count = 0 AndAlso vTmpNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vTmpNode)
            Else
                GetNode(vTmpNode)
            End If
        Next

    End Function

    ''' <summary>
    ''' Sets up one checked account set the same way OnLoadTreeItem does, then starts its batch
    ''' transfer.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct("Database")
        If Not (mDBName Like "?:\*") Then
            mDBName = clsComm.xFormat(Trim(vAcct("ZtBh")), clsComm.iDataFormat.iString) & "\" & mDBName
        End If
        ' With node text such as "code | name" the company name is the part after the first bar;
        ' otherwise the whole text is used.
        If (InStr(e.Text, "|") > 0) Then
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

    ''' <summary>
    ''' Checks the input, creates the one-bar progress with the step count from clsProStep,
    ''' transfers each checked account set, then completes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pGs As clsProStep
        If Not Me.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = pAvi
        pGs = New clsProStep(Me)
        pAvi.xSetProgressStep(pGs.OnGetSetp(), 0)

        GetNode(Me.TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Runs the export for one account set. It returns False as soon as any step fails, and then
    ''' OnExportOK is not reached.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '导出主文件
        OnMyTranProc = False
        Me.pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first. It gets the period count, for example periods 3 to 5
        ' gives 3, together with the year and range.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then
            Exit Function
        End If
        Me.pAvi.xAddStep()


        ' All data steps run only when finance export is chosen, each one only if its file type is
        ' selected and in this order. The project step follows the project-type step, which resets
        ' iMaxProjectCount.
        If (iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If (CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)) Then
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

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear, then stops with False if the user halted the
    ''' progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strTmp As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports project types with a count of 1, after setting iMaxProjectCount to 0 for the later
    ''' steps.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strTmp As String = ""

        OnTranProjectType = False

        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strTmp, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strTmp As String = ""

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strTmp, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Column order for the account file: code, name, first character of the code as its class,
    ''' direction (" 1" when fl is A, otherwise "-1"), and 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strTmp As String = ""
        Dim strNB As String = ""

        OnTranAccount = False

        strTmp = strTmp & "select bm,"
        strTmp = strTmp & " km,"
        strTmp = strTmp & " left(bm,1),"
        strTmp = strTmp & " iif(fl='A',' 1','-1'),"
        strTmp = strTmp & " 0 "
        ' For CurYear 2005 the table read is cwk05.
        strTmp = strTmp & " from cwk" & Microsoft.VisualBasic.Right(CurYear, 2)
        strTmp = strTmp & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strTmp, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports account balances in one of two layouts chosen by OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim iCurPeriod As Integer
        Dim strTmp As String = ""

        OnTranGLBal = False

        ' Per-period layout: one query for each period, joining the account table to that month's
        ' CWY table, with columns code, period, opening, 0, debit, credit, 0, 0.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iCurPeriod = BegPeriod To EndPeriod
                strTmp = "select a.BM,"
                strTmp = strTmp & iCurPeriod
                strTmp = strTmp & " ,b.QC"
                strTmp = strTmp & " ,0 "
                strTmp = strTmp & " ,b.JF"
                strTmp = strTmp & " ,b.DF"
                strTmp = strTmp & " ,0,0"
                strTmp = strTmp & " from CWK" & Microsoft.VisualBasic.Right(CurYear, 2) & " a "
                ' A left join keeps every account even when it has no row in that month's table;
                ' its amount columns are then null.
                strTmp = strTmp & " left join CWY" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(iCurPeriod, "00") & " b on a.bm=b.bm "
                strTmp = strTmp & " order by 1"
                ' The append flag is False only for the first period. For periods 3 to 5, cwy0503
                ' starts the file and cwy0504 and cwy0505 are added to it.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strTmp, pAvi, (iCurPeriod > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped() Then
                    Exit Function
                End If
            Next
            ' The step is counted once after all periods, not once per period.
            pAvi.xAddStep()
        Else
            ' Opening-balance layout: only QC from the start period's CWY table, with 0.00 as the
            ' second amount.
            strTmp = "select a.BM,"
            strTmp = strTmp & " b.QC,"
            strTmp = strTmp & " 0.00 "
            strTmp = strTmp & " from CWK" & Microsoft.VisualBasic.Right(CurYear, 2) & " a "
            strTmp = strTmp & " left join CWY" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(BegPeriod, "00") & " b on a.bm=b.bm "
            strTmp = strTmp & " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strTmp, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped() Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If
        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Builds the voucher export from the monthly CWM tables in the chosen range and writes it with
    ''' one query.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim iCurMonth As Integer
        Dim strSql As String = ""
        Dim strSqlVoucher As String = ""

        mCashCode = xGetCashCode(CurYear)
        mBankCode = xGetBankCode(CurYear)

        strSqlVoucher = ""
        OnTranGLVoucher = False
        For iCurMonth = BegPeriod To EndPeriod
            Dim mFile As String = Me.mDBName & "\" & "CWM" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(iCurMonth, "00")
            mFile = mFile & ".DBF"
            ' Months with no voucher file are skipped, so the union holds only the tables that
            ' exist.
            If Not IO.File.Exists(mFile) Then
                Continue For
            End If
            If strSqlVoucher = "" Then
                strSqlVoucher = "select * from cwm" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(iCurMonth, "00")
            Else
                strSqlVoucher = strSqlVoucher & " union all "
                strSqlVoucher = strSqlVoucher & " select * from cwm" & Microsoft.VisualBasic.Right(CurYear, 2) & Format(iCurMonth, "00")
            End If
        Next
        ' When no month had a file the query stays empty and is still passed to the export call.
        If (strSqlVoucher = "") Then
            strSql = ""
        Else
            ' First half: each voucher line as stored. The amount goes to debit when JD is J and
            ' to credit when JD is D.
            strSql = "select '',"
            ' rq holds month then day: year 2005 with rq 0315 gives 2005-03-15, and the month
            ' column gives 03.
            strSql = strSql & " '" & CurYear & "'+'-'+left(rq,2)+'-'+right(rq,2),"
            strSql = strSql & " left(rq,2),"
            ' The voucher word is the LB code followed by a label for the type codes listed; other
            ' codes keep only the code.
            strSql = strSql & " iif(isnull(LB),'',LB)"
            strSql = strSql & " +iif(LB='11','现收','')"
            strSql = strSql & " +iif(LB='12','现付','') "
            strSql = strSql & " +iif(LB='21','银收','') "
            strSql = strSql & " +iif(LB='22','银付','') "
            strSql = strSql & " +iif(LB='33','转帐','') "
            strSql = strSql & " +iif(LB='41','专收','') "
            strSql = strSql & " +iif(LB='42','专付','') "
            strSql = strSql & " +iif(LB='51','内收','') "
            strSql = strSql & " +iif(LB='52','内付',''),"
            strSql = strSql & " PZH,"
            strSql = strSql & " 0.00,"
            strSql = strSql & " BM,"
            strSql = strSql & " iif(isnull(DW),'',DW)"
            strSql = strSql & " +iif(isnull(XM),'',XM)"
            strSql = strSql & " +iif(isnull(ZY),'',ZY),"
            strSql = strSql & " iif(JD='J',JE ,0000000000.00),"
            strSql = strSql & " iif(JD='D',JE ,0000000000.00),"
            strSql = strSql & " 0.00,"
            strSql = strSql & " 0.00,"
            strSql = strSql & " '' "
            strSql = strSql & " from (" & strSqlVoucher & ") v "
            ' Second half: for cash and bank vouchers only, a balancing line on the cash or bank
            ' account is added for each line.
            strSql = strSql & " union all "
            strSql = strSql & " select '',"
            strSql = strSql & " '" & CurYear & "'+'-'+left(rq,2)+'-'+right(rq,2),"
            strSql = strSql & " left(rq,2),"
            strSql = strSql & " iif(isnull(LB),'',LB)"
            strSql = strSql & " +iif(LB='11','现收','')"
            strSql = strSql & " +iif(LB='12','现付','') "
            strSql = strSql & " +iif(LB='21','银收','') "
            strSql = strSql & " +iif(LB='22','银付','') "
            strSql = strSql & " +iif(LB='33','转帐','') "
            strSql = strSql & " +iif(LB='41','专收','') "
            strSql = strSql & " +iif(LB='42','专付','') "
            strSql = strSql & " +iif(LB='51','内收','') "
            strSql = strSql & " +iif(LB='52','内付',''),"
            strSql = strSql & " PZH,"
            strSql = strSql & " 0.00,"
            ' Codes starting with 1 post to the cash code and codes starting with 2 to the bank
            ' code plus ZH. With LB 12 and a cash code of 101, the line goes to 101.
            strSql = strSql & " iif(left(LB,1)='1','" & mCashCode & "',iif(left(LB,1)='2','" & mBankCode & "'+iif(isnull(ZH),'',ZH),'')) as BM,"
            strSql = strSql & " iif(isnull(DW),'',DW)"
            strSql = strSql & " +iif(isnull(XM),'',XM)"
            strSql = strSql & " +iif(isnull(ZY),'',ZY),"
            ' A type ending in 1 puts the amount on the debit side and one ending in 2 on the
            ' credit side, so LB 12 gives a credit.
            strSql = strSql & " iif(right(LB,1)='1',JE,0000000000.00),"
            strSql = strSql & " iif(right(LB,1)='2',JE,0000000000.00),"
            strSql = strSql & " 0.00,"
            strSql = strSql & " 0.00,"
            strSql = strSql & " '' "
            strSql = strSql & " from (" & strSqlVoucher & ") v "
            strSql = strSql & " where lb in ('11','12','21','22')"
            ' Sorted by month, voucher word, voucher number, then date, so each voucher's lines
            ' and balancing lines stay together.
            strSql = strSql & " order by 3,4,5,2"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the selected export list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Runs a query and returns the first cell of the first row as a string. An empty query, a
    ''' Nothing result or no rows give "".
    ''' </summary>
    Private Function GJP_Option(ByVal Strsql As String, Optional ByVal bIS_CW_Option As Boolean = True) As String
        Dim tmp_err_Str As String = ""
        Dim tmp_str As String = ""
        Dim pDataTable As System.Data.DataTable

        GJP_Option = tmp_str

        If Strsql = "" Then
            Exit Function
        End If

        ' The connection is set again before each query because the shared client may point
        ' elsewhere.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = Strsql
        pDataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDataTable) OrElse pDataTable.Rows.Count = 0 Then
            tmp_str = ""
        Else
            tmp_str = CommLib.clsComm.xFormat(pDataTable.Rows.Item(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If

        GJP_Option = tmp_str
    End Function

    ''' <summary>
    ''' Returns the lowest code whose name contains the cash word in that year's account table. For
    ''' 2005 it reads cwk05. No match or any error gives 101.
    ''' </summary>
    Private Function xGetCashCode(ByVal iYear As Long) As String
        On Error GoTo ERROR_Renamed
        Dim strSql As String
        Dim pDataTable As System.Data.DataTable
        Dim strReturn As String
        strSql = "select bm from cwk" & Microsoft.VisualBasic.Right(iYear, 2) & " where km like '%现金%' order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        pDataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDataTable) OrElse pDataTable.Rows.Count = 0 Then
            strReturn = ""
        Else
            strReturn = CommLib.clsComm.xFormat(pDataTable.Rows.Item(0).Item(0))
        End If
        If (strReturn = "") Then strReturn = "101"

        Return strReturn
ERROR_Renamed:
        Return "101"
    End Function
    ''' <summary>
    ''' Same lookup for the bank deposit word, falling back to 102 when nothing matches or an error
    ''' occurs.
    ''' </summary>
    Private Function xGetBankCode(ByVal iYear As Long) As String
        On Error GoTo ERROR_Renamed
        Dim strSql As String
        Dim pDataTable As System.Data.DataTable
        Dim strReturn As String
        strSql = "select bm from cwk" & Microsoft.VisualBasic.Right(iYear, 2) & " where km like '%银行存款%' order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        pDataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDataTable) OrElse pDataTable.Rows.Count = 0 Then
            strReturn = ""
        Else
            strReturn = CommLib.clsComm.xFormat(pDataTable.Rows.Item(0).Item(0))
        End If
        If (strReturn = "") Then strReturn = "102"

        Return strReturn

ERROR_Renamed:
        Return "102"
    End Function

End Class
