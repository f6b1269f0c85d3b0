' Reads general-ledger data from account databases and passes it to a shared export class that
' writes export files. OnP8Start sets up the base form for local Access files. OnLoadTree lists
' the account sets, taken either from the tblDataFileInfo catalog or from one chosen data file, as
' tree nodes whose Tag is a DataRow. Selecting a node builds m_sConn and loads that database's
' years and months. OnTranProc walks the checked leaf nodes; for each one, iniTranPar points the
' shared client at that database and asks the base form for a batch. OnMyTranProc runs the define
' file and then each selected export in a fixed order, all sharing pAvi, sExportPath and the
' CurYear/BegPeriod/EndPeriod fields.
Imports System.IO

Public Class frmYZAcc
    Inherits p8Form.frmP8Form
#Region "Property"
#Region "Private"
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account most recently selected or being exported; column 2 holds the database
    ''' path used to build m_sConn.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Every export step advances it and checks its stop
    ''' flag, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range, first taken from the shared globals and reloaded from them at the
    ''' start of each OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod


    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree and written into the DBType column of every tree row.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer

    Private mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current account. OnLoadYear and OnLoadPeriod query through it, so
    ''' it must be set before they are called.
    ''' </summary>
    Private m_sConn As String

#End Region
#Region "Protected"
#End Region
#End Region
#Region "Overrides"
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing, then again below with the filled-in settings
        ' object.
        MyBase.OnP8Start(Nothing)

        Me.mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile

        ' Only the financial export group and the Access database type are offered.
        Me.mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}

        Me.mFormInfo.DataUsePath = False
        Me.mFormInfo.DataFile = "*.efd"
        Me.mFormInfo.DataFileCaption = "数据文件"

        Me.mFormInfo.AcctUsePath = False
        Me.mFormInfo.AcctFile = "LocalData.mdb"
        Me.mFormInfo.AcctFileCaption = "帐套文件"

        MyBase.OnP8Start(Me.mFormInfo)

    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        ' Always returns an empty list.
        Dim aList As New ArrayList()
        Return aList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo err_line

        ' Always returns False, so this form offers no automatic search.
        Return False

err_line:


    End Function
    ''' <summary>
    ''' Builds the account list from the catalog table tblDataFileInfo in the accounts file. AutoId
    ''' becomes ZtBh, strDBName becomes ZtName and strDBPath becomes Database. On a missing file, an
    ''' empty catalog or an error, it returns a table without rows.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_line

        OnLoadAcctFile = New DataTable

        If sFile = "" Then Exit Function
        If File.Exists(sFile) = False Then Exit Function
        ' This connection comes from the server, user and password boxes on the form, not from the
        ' stored account settings used later.
        Dim sConn As String = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Dim sSQL As String
        sSQL = "select AutoId,strDBName"
        sSQL = sSQL & ",strDBPath"
        sSQL = sSQL & " from tblDataFileInfo"

        Me.mFormInfo.MyP8Client.ConnectionString = sConn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = Me.mFormInfo.MyP8Client.GetDataTable
        OnLoadAcctFile = New DataTable
        OnLoadAcctFile.TableName = "AcctData"

        OnLoadAcctFile.Columns.Add("ZtBh")
        OnLoadAcctFile.Columns.Add("ZtName")
        OnLoadAcctFile.Columns.Add("Database")
        OnLoadAcctFile.Columns.Add("ServerName")
        OnLoadAcctFile.Columns.Add("DBType")
        OnLoadAcctFile.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        OnLoadAcctFile.Columns.Add("DispName")

        ' With no catalog rows the user is told, and the table built above is returned with its
        ' columns but no rows.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无易芝财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim iCnt As Integer
        Dim vRetRow As DataRow

        For iCnt = 0 To dt.Rows.Count - 1
            ' Rows with an empty AutoId are skipped.
            If CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(0)) <> "" Then
                vRetRow = OnLoadAcctFile.NewRow
                vRetRow("ZtBh") = CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(0))
                vRetRow("ZtName") = CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(1))
                vRetRow("Database") = CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(2))
                vRetRow("ServerName") = Me.cobServer.Text
                vRetRow("DBType") = Me.m_DataBaseType
                ' The display text joins id and name with a pipe, for example id 3 and name ABC
                ' give "3|ABC". iniTranPar later splits on that pipe to get the company name.
                vRetRow("DispName") = CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(0)) & "|" & CommLib.clsComm.xFormat(dt.Rows(iCnt).Item(1))
                OnLoadAcctFile.Rows.Add(vRetRow)
            End If
        Next
        Exit Function
err_line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function

    End Function
    ''' <summary>
    ''' Treats a single data file as one account set, with the fixed number "001" and the file name
    ''' without its extension as its name.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        ' A missing file jumps straight to the return and gives Nothing, not an empty table.
        If File.Exists(sFile) = False Then GoTo err_line

        OnLoadDataFile = New DataTable
        OnLoadDataFile.TableName = "AcctData"

        OnLoadDataFile.Columns.Add("ZtBh")
        OnLoadDataFile.Columns.Add("ZtName")
        OnLoadDataFile.Columns.Add("Database")
        OnLoadDataFile.Columns.Add("ServerName")
        OnLoadDataFile.Columns.Add("DBType")
        OnLoadDataFile.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        OnLoadDataFile.Columns.Add("DispName")


        Dim vRetRow As DataRow


        If File.Exists(sFile) = True Then
            vRetRow = OnLoadDataFile.NewRow

            vRetRow("ZtBh") = "001"
            vRetRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            vRetRow("Database") = sFile
            vRetRow("ServerName") = Me.cobServer.Text
            vRetRow("DBType") = Me.m_DataBaseType
            vRetRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            OnLoadDataFile.Rows.Add(vRetRow)
        End If
        dt = OnLoadDataFile

err_line:
        Return dt
    End Function

    ''' <summary>
    ''' Finds the first and last year that have periods in aGlPeriod and passes that range to the
    ''' base form.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        Dim iMinYeari As Integer
        Dim iMaxYear As Integer

        ' The base is reset with 0, 0 before the query. The error handler is only installed after
        ' this call.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_line

        Dim sSQL As String
        sSQL = "SELECT distinct Year(dtmStartDate)"
        sSQL = sSQL & " FROM aGlPeriod "
        sSQL = sSQL & " order by 1"
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim dt As DataTable = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' The query is ordered ascending, so the first row is the lowest year and the last row the
        ' highest; rows for years Y1 < Y2 < Y3 give the range Y1 to Y3.
        iMinYeari = dt.Rows(0).Item(0)
        iMaxYear = dt.Rows(dt.Rows.Count - 1).Item(0)

        MyBase.OnLoadYear(iMinYeari, iMaxYear)
        Exit Function
err_line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Loads the distinct month numbers of period start dates and passes them to the base form as
    ''' the period list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_line

        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String


        Dim dt As DataTable = Nothing

        Dim lPeriod As ArrayList = New ArrayList


        CurYear = Me.mFormInfo.iBegYear


        ' The query has no year filter, so the months come from every year stored in aGlPeriod.
        sSQL = "SELECT distinct month(dtmStartDate)"
        sSQL = sSQL & " From aGlPeriod  "
        sSQL = sSQL & " order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        dt = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            lPeriod.Add(dt.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(lPeriod)
        Exit Function
err_line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the accounts file or the data file, depending on the collect style.
    ''' Each node's text is the DispName column and its Tag is the whole row.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_line

        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim myData As DataTable = Nothing

        m_sFile = sFile
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            myData = OnLoadAcctFile(Me.mFormInfo.mAcctFile)
        Else
            myData = OnLoadDataFile(sFile)
        End If


        Dim mynode As TreeNode
        Dim i As Integer
        For i = 0 To myData.Rows.Count - 1
            ' Column index 5 is DispName, the last column added by both loader functions.
            mynode = Me.TVItems.Nodes.Add(myData.Rows(i).Item(5))
            mynode.Tag = myData.Rows(i)
        Next

        Me.TVItems.ExpandAll()

        ' The first account is selected automatically once the tree is filled.
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
err_line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Only nodes whose Tag is a DataRow are handled; any other node does nothing.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            txtCustName.Text = e.Text

            ' Column 2 is Database, the path to that account's own database.
            mDBName = vAcct(2)

            ' bolConWithServer selects between the stored server settings and the IP, instance and
            ' port boxes on the form. User and password come from mFormInfo in both cases.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
            End If

            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years are loaded before periods, and both use the m_sConn set just above.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If


    End Sub
    ''' <summary>
    ''' Recursively walks the tree. A node that is checked, has no children and carries a DataRow is
    ''' exported through iniTranPar. Any other node, including a checked node with children, is
    ''' searched through its children instead. The value returned by the recursive call is
    ''' discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(n)
            Else
                Call GetNode(n)
            End If

        Next
    End Function
    ''' <summary>
    ''' Prepares one account for export: it sets vAcct, mDBName, the company name and the
    ''' connection, then asks the base form for a batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        ' For "3|ABC" the company name is "ABC". Data-file nodes have no pipe, so their whole
        ' trimmed text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
        End If

        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops if the input check fails. Otherwise it creates the progress bar, sets its step count,
    ''' exports every checked account and then tells the base form the batch is finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then Exit Function

        Dim vStep As p8Form.clsProStep


        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = pAvi


        vStep = New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep, and each export step below calls xAddStep once
        ' against it.
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)

        Call GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()

    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRet As Boolean = False

        '*****************参数初始化***********
        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        ' The export path and the selected file types are also reloaded here, so each run uses the
        ' current global choices.
        sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo


        bolRet = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, Me.iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", 0, 0, "", "") = False Then GoTo err_line

        pAvi.xAddStep()


        ' Each export below runs only if its file type is selected. A failing step stops the
        ' steps after it and the function returns False.
        If Me.iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Me.OnTranPeriod() = False Then GoTo err_line
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Me.OnTranProjectType() = False Then GoTo err_line
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Me.OnTranProject() = False Then GoTo err_line
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Me.OnTranAccount() = False Then GoTo err_line
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Me.OnTranGLBal() = False Then GoTo err_line
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Me.OnTranGLVoucher() = False Then GoTo err_line
            End If

        End If

        ' Called once every selected export has run successfully.
        Call Me.mExportClass.OnExportOK()
        bolRet = True
        Return bolRet
err_line:
        ' Nothing converts to False for a Boolean return, so any failed step reports False.
        Return Nothing
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear through the shared client. It returns False if
    ''' the export fails or the user stops the progress bar.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        If Me.mExportClass.xExportPeriod(Me.sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) = False Then GoTo err_line
        If pAvi.xStoped Then GoTo err_line
        pAvi.xAddStep()

        OnTranPeriod = True

err_line:
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' iMaxProjectCount is reset here, and this class sets it to no other value. Project,
        ' account, balance and voucher exports therefore pass zero unless this step did not run.
        Me.iMaxProjectCount = 0

        ' An empty SQL string is passed, so the export class supplies whatever it writes for this
        ' type.
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, 1, "") = False Then GoTo err_line
        If pAvi.xStoped Then GoTo err_line
        pAvi.xAddStep()

        OnTranProjectType = True

err_line:
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then GoTo err_line
        If pAvi.xStoped Then GoTo err_line
        pAvi.xAddStep()

        OnTranProject = True

err_line:
    End Function
    ''' <summary>
    ''' Exports one row per account code: code, name, class id, a direction of 1 when fProperty is
    ''' true and -1 otherwise, and a constant 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False


        sSQL = "SELECT strCode"
        sSQL = sSQL & ",strCodeName"
        sSQL = sSQL & ",intCodeClassID"
        sSQL = sSQL & ",iif(fProperty,1,-1) "
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM aGLCode"
        sSQL = sSQL & " Order by 1"


        If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then GoTo err_line
        If pAvi.xStoped Then GoTo err_line
        pAvi.xAddStep()

        OnTranAccount = True

err_line:
    End Function

    ''' <summary>
    ''' Exports opening balances, either period by period built from journals or as one set from
    ''' aGLSummary for BegPeriod, depending on OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False


        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i As Integer = Me.BegPeriod To Me.EndPeriod
                ' The outer query groups the union by account. Opening amount = year initial +
                ' (debits before period i - credits before period i) * direction. For example,
                ' initial 100, prior debits 50, prior credits 20 and direction -1 give 100 + 30 *
                ' -1 = 70. Quantity columns are always zero in this query.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) + SUM(V.JFLJJE1-V.DFLJJE1)*MAX(V.FX) , SUM(V.QCSL)+SUM(V.JFLJSL1-V.DFLJSL1)*MAX(V.FX) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "

                sSQL = sSQL & " FROM ( "
                sSQL = sSQL & " SELECT strCode AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,dblYearInitial AS QCYE "
                sSQL = sSQL & " ,0 AS QCSL "
                sSQL = sSQL & " ,0 AS JFLJJE1 ,0 AS DFLJJE1 ,0 AS JFLJSL1 ,0 AS DFLJSL1 "
                sSQL = sSQL & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                ' Only aGLCode rows carry a real direction of 1 or -1. Journal rows carry -2, so
                ' MAX(V.FX) picks the account's own direction. An account with journals but no
                ' aGLCode row gets -2.
                sSQL = sSQL & " ,iif(fProperty,1,-1) as FX"
                sSQL = sSQL & " FROM aGLCode "
                sSQL = sSQL & " UNION ALL "


                sSQL = sSQL & " SELECT b.strAccountID AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,0 AS QCYE "
                sSQL = sSQL & " ,0 AS QCSL "
                sSQL = sSQL & " ,SUM(b.dblDebit) AS JFLJJE1 "
                sSQL = sSQL & " ,SUM(b.dblCredit) AS DFLJJE1 "
                sSQL = sSQL & " ,0 AS JFLJSL1 "
                sSQL = sSQL & " ,0 AS DFLJSL1 "
                sSQL = sSQL & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL = sSQL & " ,-2 AS FX"
                sSQL = sSQL & " FROM aGLJournal a,aGLJournalDetail b"
                sSQL = sSQL & " where a.strJournalID=b.strJournalID"
                ' Only journals of CurYear are counted, bucketed by the month of dtmRST.
                sSQL = sSQL & " and year(a.dtmRST)=" & Me.CurYear
                ' Months strictly before period i make up the cumulative part before the period;
                ' the next branch takes month i alone for the period's own debit and credit.
                sSQL = sSQL & " and month(a.dtmRST)<" & i
                sSQL = sSQL & " group by b.strAccountID"


                sSQL = sSQL & " UNION ALL "
                sSQL = sSQL & " SELECT b.strAccountID AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,0 AS QCYE "
                sSQL = sSQL & " ,0 AS QCSL "
                sSQL = sSQL & " ,0 AS JFLJJE1 "
                sSQL = sSQL & " ,0 AS DFLJJE1 "
                sSQL = sSQL & " ,0 AS JFLJSL1 "
                sSQL = sSQL & " ,0 AS DFLJSL1 "
                sSQL = sSQL & " ,SUM(b.dblDebit) AS JFLJJE ,SUM(b.dblCredit) AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL = sSQL & " ,-2 AS FX"
                sSQL = sSQL & " FROM aGLJournal a,aGLJournalDetail b"
                sSQL = sSQL & " where a.strJournalID=b.strJournalID"
                sSQL = sSQL & " and year(a.dtmRST)=" & Me.CurYear
                sSQL = sSQL & " and month(a.dtmRST)=" & i
                sSQL = sSQL & " group by b.strAccountID"


                sSQL = sSQL & " )V "
                sSQL = sSQL & " GROUP BY V.KMDM"
                sSQL = sSQL & " order by 1,2"

                ' The sixth argument is False for the first period and True for every later one.
                ' The stop flag is checked after each period, while the progress step is added
                ' only once, after the loop.
                If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, i > Me.BegPeriod, 1, "") = False Then GoTo err_line
                If pAvi.xStoped Then GoTo err_line

            Next
            pAvi.xAddStep()
        Else
            ' The single-set branch takes aGLSummary rows whose period starts in month BegPeriod
            ' of CurYear, with the initial balance signed by the account's direction.
            sSQL = "select a.strAccountID"
            sSQL = sSQL & ",a.dblInitialBalance*iif(b.fProperty,1,-1)"
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM aGLSummary a, aGLCode b"
            sSQL = sSQL & " Where year(a.dtmperiodstartdate)=" & Me.CurYear & ""
            sSQL = sSQL & " And month(a.dtmperiodstartdate)=" & Me.BegPeriod & ""
            sSQL = sSQL & " And a.strAccountID= b.strCode"
            sSQL = sSQL & " ORDER BY 1"

            If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then GoTo err_line
            If pAvi.xStoped Then GoTo err_line
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

err_line:
    End Function

    ''' <summary>
    ''' Exports voucher lines for CurYear between BegPeriod and EndPeriod, one row per journal
    ''' detail line joined to its journal header.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' The leading NULL, the empty string and the two zeros fill fixed column positions in the
        ' voucher export layout.
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",a.dtmDate"
        sSQL = sSQL & ",month(a.dtmDate)"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",a.strJournalID"
        sSQL = sSQL & ",a.intAttachVoucherNumber"
        sSQL = sSQL & ",b.strAccountID"
        sSQL = sSQL & ",b.strDigest"
        sSQL = sSQL & ",b.dblDebit"
        sSQL = sSQL & ",b.dblCredit"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",a.strDocMaker"
        sSQL = sSQL & " FROM aGLJournal a,aGLJournalDetail b"
        sSQL = sSQL & " where a.strJournalID=b.strJournalID"
        sSQL = sSQL & " And year(a.dtmDate)=" & Me.CurYear & ""
        ' Periods are padded to two digits, so 3 becomes "03", which SQL still reads as the number
        ' 3.
        sSQL = sSQL & " And month(a.dtmDate) BETWEEN " & Me.BegPeriod.ToString("00") & " AND " & Me.EndPeriod.ToString("00")
        ' Rows are sorted by date, month and then journal id, so the lines of one journal stay
        ' together.
        sSQL = sSQL & " order by 2,3,4,5"

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then GoTo err_line
        If pAvi.xStoped Then GoTo err_line
        pAvi.xAddStep()

        OnTranGLVoucher = True

err_line:
    End Function


    ''' <summary>
    ''' Tells whether the numeric value of the given export type is in the list of file types chosen
    ''' for export.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region

End Class
