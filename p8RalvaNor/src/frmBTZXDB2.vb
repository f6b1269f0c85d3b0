''' <summary>
''' Lists the account sets of a SQL Server ledger database and exports the chosen sets' financial
''' data through mExportClass. Loading finds the database that holds table T_ztbm on the typed
''' server and turns its sets into tree nodes; in the multi-database mode it turns each such
''' database into a node instead. Each node's Tag is an AcctData row of number, name and connection
''' string, and the selected row (vAcct) drives the year and period lists. A transfer starts an
''' async helper whose worker makes each checked node current and calls OnTranBatch. OnMyTranProc
''' writes the definition file and then the period, project type, project, account, balance and
''' voucher files in that order, stopping at the first failure. Every query shares
''' mFormInfo.MyP8Client, whose connection string and command text each step overwrites, so steps
''' must not interleave.
''' </summary>
Public Class frmBTZXDB2
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form descriptor handed to the base in OnP8Start. Its MyP8Client is the one database client
    ''' every method reuses, setting ConnectionString and CommandText just before each query, and
    ''' its iBegYear feeds CurYear in OnLoadPeriod.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = "" '当前的帐户路径
    ''' <summary>
    ''' Current account-set row from an AcctData table: index 0 is the set number used in every
    ''' zhtbm filter, 1 the display name, 2 the connection string. OnLoadTree, OnLoadTreeItem and
    ''' WorkProc replace it, and the export queries read it.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress and worker helper, created anew for each transfer in OnTranProc and shared with
    ''' mFormInfo; each export stage adds a step to it and checks Stoped.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Year and period bounds for the queries. They are copied from the inherited iCurYear,
    ''' iBegPeriod and iEndPeriod here and again in OnMyTranProc, while OnLoadPeriod overwrites
    ''' CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer

    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Last argument of the account, balance and voucher exports; the only value this code ever
    ''' gives it is zero, in OnTranProjectType.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Dim mDBName As String = ""

    Dim m_sConn As String

    ''' <summary>
    ''' The base is started once with no descriptor. The descriptor is then limited to database
    ''' collection, the financial export kind and SQL Server only, and the base is started again
    ''' with it. m_DataBaseType keeps the SQL Server type for every connection string built later.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '此行一定要放在MyBase.OnP8Start(Nothing)之后
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Return New ArrayList

    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandler


Finally_:
        Exit Function
ErrorHandler:

    End Function


    ''' <summary>
    ''' Builds the single-database AcctData table. It connects to master with the typed server, user
    ''' and password, takes the first database that xSQL_FindDB reports for T_ztbm, and lists that
    ''' database's sets, with ZTBM as number and ZTMC as name. The result is bound to tmpDT early,
    ''' so an exit for no database, or an error, returns that same table, empty or partly filled,
    ''' after a message box.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrorProc

        Dim sConn As String '默认帐套连接
        Dim tmpDT As DataTable
        Dim i As Integer
        Dim DTTmp As DataTable
        Dim R As DataRow
        Dim SQLTmp As String = ""

        sConn = CommLib.DBExpand.xGetConntionString(
            CommLib.ModPub.ConfigData, m_DataBaseType,
            "master", Me.cobServer.Text, "", "",
            Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

        tmpDT = New DataTable
        Dim mConn As String = ""

        OnLoadAcct = tmpDT

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SQLTmp

        DTTmp = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer,
            mFormInfo.MyP8Client, "T_ztbm")(0)
        If (DTTmp Is Nothing OrElse DTTmp.Rows.Count = 0) Then
            CommLib.ModPub.MsgBox("无博通资讯帐套！", MsgBoxStyle.Information, "")

            Exit Function
        End If

        ' Only the first row's first column names the database; any further databases found are
        ' ignored in this mode.
        mConn = CommLib.DBExpand.xGetConntionString(
            CommLib.ModPub.ConfigData, m_DataBaseType,
            DTTmp.Rows(0)(0), Me.cobServer.Text, "", "",
            Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

        SQLTmp = "select ZTBM,ZTMC FROM T_ztbm"

        ' Sorting by the first selected column orders the sets by ZTBM.
        SQLTmp &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = mConn
        mFormInfo.MyP8Client.CommandText = SQLTmp
        DTTmp = mFormInfo.MyP8Client.GetDataTable

        tmpDT.TableName = "AcctData"
        tmpDT.Columns.Add("AcctNum")
        tmpDT.Columns.Add("AcctName")
        tmpDT.Columns.Add("sConn")

        For i = 0 To DTTmp.Rows.Count - 1
            R = tmpDT.NewRow
            R("AcctNum") = CStr(DTTmp.Rows(i)(0))
            R("AcctName") = CStr(DTTmp.Rows(i)(1))
            ' Every set of T_ztbm is kept in the database that holds T_ztbm (the queries tell the
            ' sets apart by zhtbm).
            R("sConn") = mConn

            tmpDT.Rows.Add(R)
        Next
        OnLoadAcct = tmpDT
        Exit Function
ErrorProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the multi-database AcctData table, one row per database that xSQL_FindDB reports for
    ''' T_ztbm, each with a connection string pointing at that database. The result starts as
    ''' Nothing, so when no database is found the caller gets Nothing after the message and the tree
    ''' stays empty.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorHandler

        Dim R As DataRow
        Dim DTTmp As DataTable = Nothing
        Dim tmpDT As New DataTable
        Dim sa As New ArrayList

        OnLoadAcctMore = DTTmp
        Dim sConn As String = CommLib.DBExpand.xGetConntionString(
           CommLib.ModPub.ConfigData, m_DataBaseType,
           "master", Me.cobServer.Text, "", "",
           Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = sConn

        DTTmp = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer,
            mFormInfo.MyP8Client, "T_ztbm")(0)
        If DTTmp Is Nothing OrElse DTTmp.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无博通资讯帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        tmpDT.TableName = "AcctData"
        tmpDT.Columns.Add("AcctNum")
        tmpDT.Columns.Add("AcctName")
        tmpDT.Columns.Add("sConn")

        For i As Integer = 0 To DTTmp.Rows.Count - 1
            R = tmpDT.NewRow
            R("AcctNum") = DTTmp.Rows(i)(0)
            ' The name repeats column 0, so the tree shows the database name.
            R("AcctName") = DTTmp.Rows(i)(0)
            R("sConn") = CommLib.DBExpand.xGetConntionString(
               CommLib.ModPub.ConfigData, m_DataBaseType,
                CStr(DTTmp.Rows(i)(0)), Me.cobServer.Text, "", "",
                Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            tmpDT.Rows.Add(R)
        Next

        If tmpDT Is Nothing Or tmpDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无博通资讯帐套！", MsgBoxStyle.Information, "")

            Exit Function
        End If

        Return tmpDT

Finally_:
        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return DTTmp
    End Function


    ''' <summary>
    ''' Loads the year range for vAcct. The base is first reset with 0,0; then the set's vouchers in
    ''' T_PZ are grouped by nian, with quotes in the set number doubled, and the lowest and highest
    ''' year go to the base. With no voucher rows a message is shown and the base keeps 0,0. Errors
    ''' are not caught here and reach the caller.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim iMaxYear, iMinYear As Integer
        Dim sFile As String
        Dim SQLTmp As String = ""
        Dim mDT, tmpDT As DataTable

        Dim vAcctTmp As New DataTable

        sFile = CStr(vAcct(0))
        SQLTmp = "select nian,min(yue),max(yue) from T_PZ where zhtbm='" & sFile.Replace("'", "''") & "' "

        SQLTmp &= " group by nian"
        SQLTmp &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = CStr(vAcct(2))

        mFormInfo.MyP8Client.CommandText = SQLTmp
        mDT = mFormInfo.MyP8Client.GetDataTable
        If (mDT Is Nothing OrElse mDT.Rows.Count = 0) Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失！", MsgBoxStyle.Information, "")
            GoTo Finally_
        End If

        ' Re-runs the unchanged command text, so tmpDT holds the same rows as mDT.
        tmpDT = mFormInfo.MyP8Client.GetDataTable
        ' One row per voucher year, in order: the first and last rows give the range.
        iMaxYear = CommLib.clsComm.xFormat(tmpDT.Rows(tmpDT.Rows.Count - 1)(0), CommLib.clsComm.iDataFormat.iInteger)
        iMinYear = CommLib.clsComm.xFormat(tmpDT.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
        MyBase.OnLoadYear(iMinYear, iMaxYear)

Finally_:
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores arrPeriod: resets the base period list, takes CurYear from mFormInfo.iBegYear and
    ''' offers the fixed months 1 to 12, whatever the set's data holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)

        Dim p As New ArrayList

        CurYear = mFormInfo.iBegYear

        Dim iBeginP As Long = 1
        Dim iEndP As Long = 12

        For i As Integer = iBeginP To iEndP
            p.Add(i)
        Next
        MyBase.OnLoadPeriod(p)

    End Function

    ''' <summary>
    ''' Rebuilds the tree from OnLoadAcct or OnLoadAcctMore according to m_eLoadType; any other load
    ''' type, or a Nothing or empty table, leaves the tree empty. Each node shows column 1 and
    ''' carries its whole row in Tag, which later becomes vAcct.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim tmpDT As DataTable
        Dim tmpNode As TreeNode
        Dim i As Integer

        If (m_eLoadType = p8Form.frmP8Form.eLoadType.Acct) Then
            tmpDT = OnLoadAcct()
        ElseIf (m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore) Then
            tmpDT = OnLoadAcctMore()
        Else
            tmpDT = Nothing
        End If

        TVItems.Nodes.Clear()

        If tmpDT Is Nothing Then
        ElseIf (tmpDT.Rows.Count = 0) Then
            Exit Sub

        Else
            For i = 0 To tmpDT.Rows.Count - 1
                tmpNode = New TreeNode
                tmpNode.Text = tmpDT.Rows(i)(1)
                tmpNode.Tag = tmpDT.Rows(i)
                Me.TVItems.Nodes.Add(tmpNode)
            Next
            ' The first set is checked and made current, so the year range and customer name match
            ' a selection right after loading.
            If (Me.TVItems.Nodes.Count > 0) Then
                Me.TVItems.Nodes.Item(0).Checked = True
                vAcct = tmpDT.Rows(0)
                OnLoadYear(0, 0)
                txtCustName.Text = vAcct(1)
            End If
            Me.TVItems.ExpandAll()
        End If
    End Sub

    ''' <summary>
    ''' Makes the clicked node's row current, derives sCompanyName, and refreshes the year and
    ''' period choices, notifying the base before and after. Any error is shown as a message and
    ''' ends the method.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrorHandler

        MyBase.OnLoadTreeItem(Nothing)

        vAcct = CType(e.Tag, System.Data.DataRow)

        ' For a text such as "001 | Alpha" the name is "Alpha", the trimmed second piece. With
        ' more bars, as in "a|b|c", only "b" is taken, and text without a bar is used whole.
        If InStr(e.Text, "|", CompareMethod.Binary) > 0 Then
            sCompanyName = Trim(Split(e.Text, "|", , CompareMethod.Binary)(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnLoadYear(0, 0) '设置新的年度选择信息
        OnLoadPeriod(Nothing) '设置新的期间选择信息

        MyBase.OnLoadTreeItem(Nothing)

Finally_:
        Exit Sub
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information, "")

    End Sub
    ''' <summary>
    ''' Checks input, disables the controls, starts the transfer on the async helper and returns at
    ''' once. WorkProc does the work and CompleteProc re-enables the form and reports. The step
    ''' total comes from ProgStepManage for this form.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not Me.OnCheckInput() Then Exit Function
        Me.EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iUp_Down,
                        SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf Me.WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf Me.CompleteProc

        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs each checked node in tree order as one batch. Its row becomes vAcct, the shared client
    ''' switches to its connection string, sCompanyName is derived as in OnLoadTreeItem, and
    ''' OnTranBatch runs. The first exception ends the loop, so later nodes are not run, and its
    ''' message goes into e.Result for CompleteProc. The progress display is disposed either way.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim i As Integer
        Try
            For i = 0 To Me.TVItems.Nodes.Count - 1
                If Me.TVItems.Nodes.Item(i).Checked Then
                    Me.vAcct = IIf(IsNothing(Me.TVItems.Nodes.Item(i).Tag), "", Me.TVItems.Nodes.Item(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = Me.vAcct(2)
                    If (InStr(Me.TVItems.Nodes.Item(i).Text, "|", CompareMethod.Binary) > 0) Then
                        Me.sCompanyName = Trim(Split(Me.TVItems.Nodes.Item(i).Text, "|", , CompareMethod.Binary)(1))
                    Else
                        Me.sCompanyName = Trim(Me.TVItems.Nodes.Item(i).Text)
                    End If

                    Me.OnTranBatch()

                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)

        ' A failed run shows the worker's error instead of finishing the batch.
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(e.Result, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Refreshes year, periods, export path and kinds from the inherited selection. It then writes
    ''' the definition file with the period count EndPeriod - BegPeriod + 1 (periods 3 to 5 give 3)
    ''' and runs the selected financial stages in a fixed order. The first stage that fails or is
    ''' stopped jumps to Finally_, so OnExportOK runs and True is returned only when every selected
    ''' stage succeeded.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim Ret As Boolean

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Ret = False

        TranPgr.SetTipText("正在创建主文件...")
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
               CurYear, BegPeriod, EndPeriod)) Then
            GoTo Finally_
        End If

        TranPgr.AddStep()
        ' Stages run only when the financial kind is chosen and CheckExportFile finds their file
        ' type; an unselected type is skipped without failing. OnTranProjectType resets
        ' iMaxProjectCount, which the later account, balance and voucher stages pass on.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo Finally_ '期间文件
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo Finally_
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo Finally_
            If (CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount)) AndAlso Not OnTranAccount() Then GoTo Finally_
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then GoTo Finally_
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then GoTo Finally_
        End If
        mExportClass.OnExportOK()
        Ret = True

Finally_:
        OnMyTranProc = Ret
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the period file as 12 monthly periods of CurYear; returns False if the export fails
    ''' or the progress reports Stoped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim Ret As Boolean
        Ret = False

        If Not (mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client)) Then
            GoTo Finally_
        End If
        If TranPgr.Stoped Then GoTo Finally_
        TranPgr.AddStep()

        Ret = True

Finally_:
        Return Ret
    End Function

    ''' <summary>
    ''' Resets iMaxProjectCount, then exports project types with an empty query text and a last
    ''' argument of 1; returns False on failure or a stop.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim Ret As Boolean

        iMaxProjectCount = 0
        Ret = False

        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client,
                    sSQL, TranPgr, False, 1)) Then
            GoTo Finally_
        End If
        If TranPgr.Stoped Then GoTo Finally_
        TranPgr.AddStep()

        Ret = True

Finally_:
        Return Ret

    End Function

    ''' <summary>
    ''' Same call as for project types, for the project file; iMaxProjectCount is left as it is.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim Ret As Boolean

        Ret = False

        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client,
                    sSQL, TranPgr, False, 1)) Then
            GoTo Finally_
        End If
        If TranPgr.Stoped Then GoTo Finally_
        TranPgr.AddStep()

        Ret = True

Finally_:
        Return Ret

    End Function

    ''' <summary>
    ''' Account columns: code, name, the code's first character (code "1002" gives "1"), yefx and a
    ''' constant 0. Rows are limited to vAcct's set, with quotes doubled, and ordered by code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim Ret As Boolean

        Ret = False
        sSQL = "SELECT kmbm"
        sSQL &= ",kmmc"
        sSQL &= ",left(kmbm,1)"
        sSQL &= ",yefx "
        sSQL &= ",0 "
        sSQL &= " FROM T_KMBM "
        sSQL &= " where zhtbm='" & vAcct(0).ToString.Replace("'", "''") & "'"
        sSQL &= " Order By 1"

        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client,
                sSQL, TranPgr, False, iMaxProjectCount)) Then
            GoTo Finally_
        End If
        If TranPgr.Stoped Then GoTo Finally_
        TranPgr.AddStep()

        Ret = True

Finally_:
        Return Ret

    End Function

    ''' <summary>
    ''' Uses two balance sources. When OnIsZZGLBal holds, one query per period from BegPeriod to
    ''' EndPeriod reads the per-year table named TJK followed by CurYear. Otherwise one query sums
    ''' T_KMYE opening balances for the first period. Either way one progress step covers the whole
    ''' stage.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim Ret As Boolean
        Ret = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod

                ' 代码 loses its first two characters: a six-character value keeps characters 3 to
                ' 6.
                sSQL = "SELECT substring(代码,3,len(代码)-2)" '科目代码
                ' Balance = sign * (结余 + 贷额 - 借额), with sign +1 for codes starting with 1 or 4,
                ' else -1. E.g. 结余 100, 贷额 30 and 借额 50 give 80, and -80 for a code starting with
                ' 2.
                sSQL &= ",(case when left(substring(代码,3,len(代码)-2),1)='1' or left(substring(代码,3,len(代码)-2),1)='4' then 1 else -1 end) * (结余+贷额-借额) "
                sSQL &= ",0"
                sSQL &= " ,借额 "
                sSQL &= " ,贷额 "
                sSQL &= " ,数借 "
                sSQL &= " ,数贷 "
                sSQL &= " FROM TJK" & CurYear
                sSQL &= " where 月份=" & i
                sSQL &= " and 代码 is not null"
                sSQL &= " ORDER BY 1"

                ' The fifth argument is False only for the first period (i = BegPeriod) and True
                ' for every later one.
                If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client,
sSQL, TranPgr, (i > BegPeriod), 1)) Then
                    GoTo Finally_
                End If
                ' A stop ends the stage with False before its step is added.
                If TranPgr.Stoped Then GoTo Finally_
            Next
            TranPgr.AddStep()

        Else

            ' Opening balances of month BegPeriod in CurYear for vAcct's leaf accounts that have a
            ' nonzero amount or quantity. They are summed per account code, so several T_KMYE rows
            ' for one code give one line.
            sSQL = "SELECT b.kmbm"
            sSQL &= ",sum(a.qchye)"
            sSQL &= ",sum(a.qchshl)"
            sSQL &= " from T_KMYE a "
            sSQL &= " left join T_KMBM b on a.kmid=b.kmid "
            sSQL &= " WHERE a.nian=" & CurYear & " "
            sSQL &= " and a.yue=" & BegPeriod & " "
            sSQL &= " and b.zhtbm='" & vAcct(0).ToString.Replace("'", "''") & "'"
            sSQL &= " and (a.qchye<>0 or a.qchshl<>0)"
            sSQL &= " and b.mx='1'" '末级科目

            sSQL &= " group by b.kmbm"
            sSQL &= " ORDER BY b.kmbm"

            If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client,
                    sSQL, TranPgr, False, iMaxProjectCount)) Then
                GoTo Finally_
            End If
            If TranPgr.Stoped Then GoTo Finally_
            TranPgr.AddStep()

        End If
        Ret = True

Finally_:
        Return Ret

    End Function

    ''' <summary>
    ''' Voucher lines of vAcct's set for CurYear in months BegPeriod to EndPeriod inclusive, joined
    ''' to voucher header, account code and voucher type. The first column is an empty string.
    ''' Quantity goes to the debit column when fx is 1, to the credit column when fx is -1, and to
    ''' neither otherwise.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim sQC As String = ""
        Dim Ret As Boolean
        Ret = False
        sSQL = "SELECT ''"

        sSQL &= ",b.pzrq"
        sSQL &= ",b.yue"
        sSQL &= ",d.qc"
        sSQL &= ",b.pzhID"
        sSQL &= ",b.fjs"
        sSQL &= ",c.kmbm"
        sSQL &= ",a.zhaiyao"
        sSQL &= ",a.jfje"
        sSQL &= ",a.dfje"
        sSQL &= ",case when a.fx=1 then a.sl else 0 end"
        sSQL &= ",case when a.fx=-1 then a.sl else 0 end"
        sSQL &= ",b.zhdr"
        sSQL &= " from t_pzmx a  "
        sSQL &= " left join t_pz b on a.pzhid=b.pzhid"
        sSQL &= " left join T_KMBM c on a.KMID=c.kmid"
        sSQL &= " left join t_pzlx d on b.pzlxbm=d.pzlxbm"
        sSQL &= " where b.zhtbm='" & vAcct(0).ToString.Replace("'", "''") & "' and b.nian=" & CurYear & ""
        sSQL &= " and b.yue >= " & BegPeriod & " and b.yue <= " & EndPeriod & ""
        ' Positions 3, 4 and 5 are yue, qc and pzhID, so lines sort by month, voucher type and
        ' voucher; adding or moving a select column changes this order.
        sSQL &= " ORDER BY 3,4,5 "

        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client,
                    sSQL, TranPgr, False, iMaxProjectCount)) Then
            GoTo Finally_
        End If
        If TranPgr.Stoped Then GoTo Finally_
        TranPgr.AddStep()

        Ret = True

Finally_:
        Return Ret

    End Function


    ''' <summary>
    ''' Tells whether a file type was chosen. Val turns the enum into a Double and
    ''' ArrayList.Contains compares with Equals, so only entries stored as a Double of the same
    ''' number match.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


End Class
