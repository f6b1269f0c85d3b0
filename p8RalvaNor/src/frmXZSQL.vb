''' <summary>
''' Reads accounting data from SQL Server databases and passes it to the shared export class as a
''' series of export files. OnLoadTree fills the tree with one node per database found by
''' OnLoadAcct, and each node's Tag holds that database's DataRow. Selecting a node builds m_sConn,
''' and the year and period lists are then loaded from pzhead through it. OnTranProc walks the
''' checked account nodes through GetNode and iniTranPar, which point the shared client at each
''' database and run the base batch. OnMyTranProc writes the definition file and then runs the
''' period, project type, project, account, balance and voucher steps in that order, sharing pAvi,
''' m_sConn and the year and period fields.
''' </summary>
Public Class frmXZSQL
    ''' <summary>
    ''' Holds the form's collection settings and the client used for every query; its
    ''' ConnectionString is reassigned before each group of queries, so the query that follows
    ''' always runs against the most recently chosen database.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""

    '------------------------------------------------------------------------------------------
    '   这几个变量用于传送数据，不能删除
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer     '记账期间数
    Private lDays As Integer            '记账期间的总天数
    ''' <summary>
    ''' These start from the globals, OnMyTranProc reloads them from the same globals before
    ''' exporting, and OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into each account row's DBType column and used by N2Z; OnLoadTree replaces it with
    ''' mFormInfo.eDataBaseType before listing databases.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to zero by OnTranProjectType and then passed to the account, opening-balance and
    ''' voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    '   传递的数据定义--结束
    '-------------------------------------------------------------------------------------------
    Private m_sConn As String
    Private BegDate, EndDate As String
    Private mDBName As String = ""
    Private SvAcct As New ArrayList
    '-------------------------------------------------------------------------------------------

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs once with Nothing and again after mFormInfo is filled: collect from
        ' a database, finance export only, SQL Server as the only database type.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' No search results are offered; the list is always empty.
        Dim Ar As New ArrayList
        Return Ar
    End Function

    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean
        On Error GoTo errProc
        ' Automatic search is never performed.
        Return False
errProc:
    End Function

    ''' <summary>
    ''' Works in two passes against master: first it lists all databases except a fixed set of
    ''' system and sample names, then one UNION ALL query keeps only databases that contain a user
    ''' table named PZDETA. Returns Nothing after a message when either pass finds nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo errProc
        Dim tDataTable As DataTable
        Dim sConn, sSql As String
        Dim AllAcctDT, vDataTable As DataTable
        tDataTable = Nothing
        AllAcctDT = Nothing
        vDataTable = tDataTable
        ' bolConWithServer chooses how the server is addressed: by the name in cobServer alone, or
        ' by IP, instance and port.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSql = " Select name "
        sSql = sSql & " from sysdatabases "
        sSql = sSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSql = sSql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        AllAcctDT = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        ' With no databases listed, the method shows a message and returns Nothing.
        If IsNothing(AllAcctDT) OrElse AllAcctDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无兴竹软件帐套信息!", vbInformation)
            Return vDataTable
        End If
        '   也许DataBase 为空的!
        Dim i As Integer
        For i = 0 To AllAcctDT.Rows.Count - 1
            If sSql <> "" Then
                sSql = sSql & vbCrLf & " union all "
            End If
            ' For databases A and B this builds " select 'A' n1,'A' n2,'A' n3 from
            ' [A].dbo.sysobjects where ... union all select 'B' ...". Doubling ' in the literals
            ' and ] in the bracketed name keeps names containing those characters from breaking
            ' the statement.
            sSql = sSql & " select '" & Replace(CommLib.clsComm.xFormat((AllAcctDT.Rows(i)(0)), CommLib.clsComm.iDataFormat.iString), "'", "''") & "' n1"
            sSql = sSql & ",'" & Replace(CommLib.clsComm.xFormat((AllAcctDT.Rows(i)(0)), CommLib.clsComm.iDataFormat.iString), "'", "''") & "' n2"
            sSql = sSql & ",'" & Replace(CommLib.clsComm.xFormat((AllAcctDT.Rows(i)(0)), CommLib.clsComm.iDataFormat.iString), "'", "''") & "' n3"
            '---------------------------------
            sSql = sSql & " from [" & Replace(CommLib.clsComm.xFormat((AllAcctDT.Rows(i)(0)), CommLib.clsComm.iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            ' LIKE with no wildcard matches the upper-cased name exactly, so a database only
            ' yields a row when it has this table.
            sSql = sSql & " where upper(name) like 'PZDETA' and type ='U'"

        Next
        If sSql <> "" Then
            ' Added once after the loop so the sort applies to the whole union, ordering the
            ' result by database name.
            sSql = sSql & " order by 1"
        End If
        If sSql = "" Then
            CommLib.ModPub.MsgBox("无兴竹软件帐套信息！", vbInformation)
            Return vDataTable
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        AllAcctDT = mFormInfo.MyP8Client.GetDataTable
        ' Column positions matter to callers: OnLoadTree shows column 5 (DispName), and
        ' OnLoadTreeItem reads column 2 (Database) and column 6 (EntName).
        tDataTable = New DataTable
        tDataTable.TableName = "AcctData"
        tDataTable.Columns.Add("ZtBh")
        tDataTable.Columns.Add("ZtName")
        tDataTable.Columns.Add("Database")
        tDataTable.Columns.Add("ServerName")
        tDataTable.Columns.Add("DBType")
        ' The column is retyped to the database-type enum while the table is still empty.
        tDataTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        tDataTable.Columns.Add("DispName")
        tDataTable.Columns.Add("EntName")

        Dim vRow As DataRow
        Dim j As Integer
        If IsNothing(AllAcctDT) OrElse AllAcctDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无兴竹软件帐套信息!", vbInformation)
            Return vDataTable
        End If
        '   也许DataBase 为空的!
        For j = 0 To AllAcctDT.Rows.Count - 1
            ' Blank names are skipped, but numbering still uses j + 1, so a skipped row leaves a
            ' gap in ZtBh.
            If CommLib.clsComm.xFormat(AllAcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString) <> "" Then
                vRow = tDataTable.NewRow
                ' Example: the third row of database SALES gets ZtBh "003" and DispName
                ' "003|SALES".
                vRow("ZtBh") = Format(j + 1, "000")
                vRow("ZtName") = CommLib.clsComm.xFormat(AllAcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString)
                vRow("Database") = CommLib.clsComm.xFormat(AllAcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString)
                ' ServerName always takes the cobServer text, even when the connection was built
                ' from IP, instance and port.
                vRow("ServerName") = cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = Format(j + 1, "000") & "|" & CommLib.clsComm.xFormat(AllAcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString)
                vRow("EntName") = CommLib.clsComm.xFormat(AllAcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString)
                tDataTable.Rows.Add(vRow)
            End If
        Next
        Return tDataTable
errProc:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Function

    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo errProc
        ' Gives the same account list as OnLoadAcct.
        Return OnLoadAcct()
errProc:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer _
                                         , ByVal iEndYear As Integer) As Boolean
        ' The base is first called with 0, 0, then with the earliest and latest four-character
        ' pz_id prefixes. Because the query is distinct and ordered, these are the first and last
        ' rows.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo errProc
        Dim ivBeg, ivEnd As Integer
        Dim sSql As String = ""
        sSql = "Select distinct left(pz_id,4) "
        sSql = sSql & " from pzhead order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim Rst As DataTable
        Rst = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Rst) OrElse Rst.Rows.Count = 0 Then
            ' When no rows come back, ivBeg and ivEnd stay 0, and the base again receives 0, 0
            ' after the message.
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", vbCritical)
        Else
            ivBeg = Rst.Rows(0)(0)
            ivEnd = Rst.Rows(Rst.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(ivBeg, ivEnd)
        '-------------------------------------------------
        Exit Function
errProc:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim mArr As New ArrayList
        Dim sSql As String = ""
        ' Periods come from characters 5 and 6 of pz_id for vouchers whose first four characters
        ' match CurYear; CurYear is concatenated unquoted into the query.
        CurYear = mFormInfo.iBegYear
        sSql = "Select distinct substring(pz_id,5,2) "
        sSql = sSql & " from pzhead "
        sSql = sSql & " Where left(pz_id,4) = " & CurYear
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim Rst As DataTable
        Rst = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Rst) OrElse Rst.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", vbCritical)
        Else
            For i As Integer = 0 To Rst.Rows.Count - 1
                ' Each period is added exactly as returned, e.g. the text "01", in ascending
                ' order.
                mArr.Add(Rst.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(mArr)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo errProc
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vDt As DataTable = Nothing
        ' Only the Acct and AcctMore load types fill the tree; any other type leaves vDt as
        ' Nothing and the tree empty.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vDt = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vDt = OnLoadAcctMore()
        End If
        If IsNothing(vDt) Then Exit Sub
        Dim vNode As TreeNode
        Dim i As Integer
        For i = 0 To vDt.Rows.Count - 1
            ' The text is the DispName column; the whole row goes into Tag so later handlers can
            ' read the database and entity names back from it.
            vNode = TVItems.Nodes.Add(vDt.Rows(i)(5))
            vNode.Tag = vDt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
errProc:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSql As String = ""
        ' Only account nodes, whose Tag is a DataRow, switch the connection; other nodes are
        ' ignored.
        If TypeOf e.Tag Is DataRow Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = vAcct(6)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Both loads query pzhead through m_sConn, which is why the connection is assigned
            ' just before them.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive depth-first walk. A checked node with no children and a DataRow tag is handed to
    ''' iniTranPar; every other node has its children searched. Each checked account therefore
    ''' triggers its own batch, in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vN As TreeNode
        For Each vN In e.Nodes
            If vN.Checked AndAlso vN.Nodes.Count = 0 AndAlso vN.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vN)
            Else
                GetNode(vN)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the form at one account. The company name is the text after "|" (e.g. "003|SALES"
    ''' gives "SALES"), or the whole text otherwise. Then it rebuilds m_sConn and runs the base
    ''' batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is created or exported when the base input check fails.
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If
        ' One progress object serves the whole run; every OnTran step adds its steps to it and
        ' checks xStoped to halt early.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim cProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(cProStep.OnGetSetp)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolTran As Boolean = False
        ' Reloaded from the globals so each run uses the current year and period choices rather
        ' than the field initial values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolTran = False
        '----------------------------------------------------------------------------------------------
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3; a failed
        ' definition file ends the run with False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType _
                                              , iExportInfo, EndPeriod - BegPeriod + 1 _
                                              , CurYear, BegPeriod, EndPeriod _
                                              ) Then
            Exit Function
        End If
        '----------------------------------------------------------------------------------------------
        pAvi.xAddStep()
        '---------------------------------------------------'导出会计信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' AndAlso makes each step run only when its file type is selected. A selected step
            ' that fails ends the run with False, skipping the later steps and OnExportOK.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        bolTran = True
        '---------------------------------------------------
        Return bolTran
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports twelve monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12 _
                                          , 0, CurYear _
                                          , pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' The project type and project exports pass an empty query string.
        If Not mExportClass.xExport_ToFile(sExportPath _
                                           , CommLib.clsExportTran.eExportFileType.iExportProjectType _
                                           , mFormInfo.MyP8Client _
                                           , sSql _
                                           , pAvi, False _
                                           ) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath _
                                           , CommLib.clsExportTran.eExportFileType.iExportProject _
                                           , mFormInfo.MyP8Client _
                                           , sSql _
                                           , pAvi, False _
                                           ) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        ' Columns are code, name, the first character of the code (e.g. "1001" gives "1"), 1 when
        ' ncjye is nonzero and -1 otherwise, and 0.
        sSql = " select kmdm,kmmc,left(kmdm,1),case when ncjye<>0 then 1 else -1 end ,0 from kmk order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath _
                                           , CommLib.clsExportTran.eExportFileType.iExportAccount _
                                           , mFormInfo.MyP8Client _
                                           , sSql _
                                           , pAvi, False _
                                           , iMaxProjectCount _
                                           ) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim sjSql As String = ""
        Dim sdSql As String = ""
        OnTranGLBal = False
        Dim j, i As Integer
        ' OnIsZZGLBal chooses the layout: one balance query per period across
        ' BegPeriod..EndPeriod, or a single opening-balance query as of BegPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = "select k.kmdm "
                sSql = sSql & "," & i
                ' Period 1 takes the year-opening balance, ncjye when it is nonzero and otherwise
                ' ncdye, as its opening value.
                If i = 1 Then
                    sSql = sSql & ",case when k.ncjye<>0 then k.ncjye else k.ncdye end"
                Else
                    sjSql = ""
                    sdSql = ""
                    ' For i = 3, sjSql is "isnull(j_01,0) +isnull(j_02,0)". The opening value is
                    ' ncjye plus j_ totals minus ncdye minus d_ totals when ncjye is nonzero, and
                    ' the mirrored sum otherwise.
                    For j = 1 To i - 1
                        If j = 1 Then
                            sjSql = sjSql & "isnull(j_" & j.ToString("00") & ",0) "
                            sdSql = sdSql & "isnull(d_" & j.ToString("00") & ",0)"
                        Else
                            sjSql = sjSql & "+isnull(j_" & j.ToString("00") & ",0)"
                            sdSql = sdSql & "+isnull(d_" & j.ToString("00") & ",0)"
                        End If
                    Next
                    sSql = sSql & ",case when k.ncjye<>0 then k.ncjye +" & sjSql & "-k.ncdye-(" & sdSql & ") else k.ncdye +" & sdSql & "-k.ncjye-(" & sjSql & ") end "
                End If
                sSql = sSql & ",0"
                ' Period i's own j_ and d_ values from kmjek follow the opening value; the left
                ' join gives accounts with no kmjek row zeros here.
                sSql = sSql & ",isnull(y.j_" & i.ToString("00") & ",0) "
                sSql = sSql & ",isnull(y.d_" & i.ToString("00") & ",0)"
                sSql = sSql & ",0 "
                sSql = sSql & ",0"
                sSql = sSql & " from kmk k left join kmjek y on k.kmdm=y.kmdm"
                sSql = sSql & " order by 1 "
                ' The flag is False only for the first period of the range and True for the rest.
                If Not mExportClass.xExport_ToFile(sExportPath _
                                                   , CommLib.clsExportTran.eExportFileType.iExportGLBal _
                                                   , mFormInfo.MyP8Client _
                                                   , sSql _
                                                   , pAvi, (i > BegPeriod) _
                                                   ) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            ' The progress bar advances one step for the whole balance export, however many
            ' periods it covers.
            pAvi.xAddStep()
        Else
            ' In the single-query case, BegPeriod 1 takes the year-opening value directly;
            ' otherwise periods 1..BegPeriod-1 are accumulated in the same way as above.
            If BegPeriod = 1 Then
                sSql = "select kmdm, case when ncjye<>0 then ncjye else ncdye end,0 from kmk order by 1 "
            Else
                sSql = "select k.kmdm "
                sjSql = ""
                sdSql = ""
                For i = 1 To BegPeriod - 1
                    If i = 1 Then
                        sjSql = sjSql & "isnull(j_" & i.ToString("00") & ",0) "
                        sdSql = sdSql & "isnull(d_" & i.ToString("00") & ",0)"
                    Else
                        sjSql = sjSql & "+isnull(j_" & i.ToString("00") & ",0)"
                        sdSql = sdSql & "+isnull(d_" & i.ToString("00") & ",0)"
                    End If
                Next
                sSql = sSql & ",case when k.ncjye<>0 then k.ncjye +" & sjSql & "-k.ncdye-(" & sdSql & ") else k.ncdye +" & sdSql & "-k.ncjye-(" & sjSql & ") end "
                sSql = sSql & ",0"
                sSql = sSql & " from kmk k left join kmjek y on k.kmdm=y.kmdm"
                sSql = sSql & " order by 1 "
            End If
            If Not mExportClass.xExport_ToFile(sExportPath _
                                               , CommLib.clsExportTran.eExportFileType.iExportGLBal _
                                               , mFormInfo.MyP8Client _
                                               , sSql _
                                               , pAvi, False _
                                               , iMaxProjectCount _
                                               ) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        ' The voucher date is built from pz_id characters 1-4, "-", characters 5-6, "-", then the
        ' day column; characters 5-6 also give the period. The left join keeps headers that have
        ' no detail rows.
        sSql = "select '',left(h.pz_id,4) + '-' + substring(h.pz_id,5,2) +'-' + [day],substring(h.pz_id,5,2),'',h.pz_id,0,d.kmdm,d.zy,d.jje,d.dje,0,0,h.lry"
        sSql = sSql & " from pzhead h left join pzdeta d on h.pz_id=d.pz_id  "
        ' Periods are padded with ToString("00") so the text comparison on substring(pz_id,5,2)
        ' follows numeric order, e.g. between 03 and 05.
        sSql = sSql & " where left(h.pz_id,4)=" & CurYear & " and substring(h.pz_id,5,2) between " & BegPeriod.ToString("00") & " and " & EndPeriod.ToString("00")
        ' Detail lines are written grouped by voucher and ordered by flh within each voucher.
        sSql = sSql & " order by h.pz_id,d.flh"
        If Not mExportClass.xExport_ToFile(sExportPath _
                                           , CommLib.clsExportTran.eExportFileType.iExportGLVoucher _
                                           , mFormInfo.MyP8Client _
                                           , sSql _
                                           , pAvi, False _
                                           , iMaxProjectCount _
                                           ) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number for the lookup in the list of selected export file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a field in the null-substitute expression for m_DataBaseType, using "0" unless
        ' another default is given.
        N2Z = CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
