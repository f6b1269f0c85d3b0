' Lists the organisations found in SQL Server databases that hold an A0Orgn table, and exports one
' fiscal year of financial data for each organisation the user checks. OnLoadTree uses OnLoadDB
' and OnLoadAcct to build a tree with one node per database and one child per organisation.
' Selecting an organisation node, or reaching it during an export, sets the shared state that
' every query builder reads: vAcct, mDBName, m_sConn, plus m_sOwner through fn_TBName. OnTranProc
' runs WorkProc in the background, and WorkProc walks the checked nodes through GetNode and
' iniTranPar. OnMyTranProc writes the define file and then the enabled tables in a fixed order,
' stopping at the first failure.
Imports CommLib
Imports p8Form
Imports SysProg
Public Class frmLCZT
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the shared client that runs
    ''' almost every query in this form.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the currently selected database, rebuilt from the server fields by
    ''' OnLoadAcct, OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private sCorp As String = ""
    Private m_PK_Corp As String = ""
    Private m_AcctNO As String = ""
    ''' <summary>
    ''' Row from the OnLoadAcct query: column 0 is orgnid, used as the OrgnID filter in every
    ''' export; column 1 is "orgnno|orgnname"; column 2 is orgnname.
    ''' </summary>
    Private vAcct As DataRow
    Dim TranPgr As AsyncHelper
    Private m_dbArr As ArrayList() = Nothing
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Number of auxiliary-item columns passed to the exporter; it matches the fixed 20-slot loops
    ''' that build the account, balance and voucher queries.
    ''' </summary>
    Private iMaxProjectCount As Integer = 20
    ''' <summary>
    ''' Class-level counter shared by the For loops that build the SQL text.
    ''' </summary>
    Dim i As Integer

    Private sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    ''' <summary>
    ''' Schema owner that fn_TBName puts in front of every table name; OnLoadAcct sets it.
    ''' </summary>
    Private m_sOwner As String
    Private m_KJRL As String
    Private m_KMTX As String
    Private vProj As ArrayList
    Private iProjLen As Int64
    ''' <summary>
    ''' Calls the base first with Nothing and then with mFormInfo filled in, so that the base sees
    ''' SQL Server as the only database type and financial data as the export kind.
    ''' </summary>
    Public Overrides Sub OnP8Start(vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '设置系统信息
        With mFormInfo
            .IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
            .eCollectType = clsComm.eCollectType.AccountFormat_MultiYearPeriod
            .IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}     '导出类型
            .eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        End With
        '向窗口写入菜单
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Automatic search is not supported: the method always returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean
        OnAutoSearch = False
    End Function
    ''' <summary>
    ''' Returns an empty list, so a search never yields results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        OnP8Search = New ArrayList()
    End Function
   
    ''' <summary>
    ''' Rebuilds the tree from scratch; any error along the way is shown in a message box and ends
    ''' the load.
    ''' </summary>
    Public Overrides Sub OnLoadTree(vData As Object)
        On Error GoTo Err1
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim AcctData As DataTable
        Dim N1 As TreeNode
        '将所有数据库加入节点
        Dim iArr As System.Collections.ArrayList
        iArr = OnLoadDB()
        ' OnLoadDB returns an empty list when no server is entered or when its lookup failed, and
        ' the tree then stays empty.
        If iArr.Count = 0 Then Exit Sub
        Dim DBTable As DataTable = iArr(0)
        Dim i As Integer
        For i = 0 To DBTable.Rows.Count - 1
            Dim Node As TreeNode = TVItems.Nodes.Add(DBTable.Rows(i)(0))
            Node.Tag = DBTable.Rows(i)(0)
            ' mDBName must be set before OnLoadAcct, which builds m_sConn from it; after the loop
            ' it holds the last database in the list.
            mDBName = DBTable.Rows(i)(0)
            AcctData = OnLoadAcct()
            ' A database without organisations, or whose lookup failed, stays in the tree as a
            ' node with no children.
            If IsNothing(AcctData) OrElse AcctData.Rows.Count = 0 Then Continue For
            AcctData.TableName = "AcctData"
            Dim j As Integer
            '将所有符合导入数据库中的账套加一个父节点的账套
            For j = 0 To AcctData.Rows.Count - 1
                N1 = Node.Nodes.Add(AcctData.Rows(j)(1))
                ' The whole DataRow goes in the Tag; other methods tell organisation nodes from
                ' database nodes by the DataRow type, since database nodes carry a String.
                N1.Tag = AcctData.Rows(j)
            Next
            Node.Expand()
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Reacts only to organisation nodes. It takes the company name from the text after the bar, so
    ''' "001|Main" becomes "Main", then reconnects to the parent database.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            mDBName = e.Parent.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            ' OnLoadYear sets the connection string on the shared client and is called first;
            ' OnLoadPeriod reuses that connection and reads mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Connects to the master database, either by the server combo or by IP, instance and port, and
    ''' asks DBExpand for the databases that contain A0Orgn. The caller uses element 0 as a
    ''' DataTable.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err1
        Dim ArrReturn As New ArrayList()
        ' Assigned before anything can fail, so an early exit or a jump to Err1 still returns an
        ' empty list rather than Nothing.
        OnLoadDB = ArrReturn
        Dim sConn As String
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function

        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        ArrReturn = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "A0Orgn", 0)
        If ArrReturn.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return ArrReturn
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Builds an owner-qualified table name. With owner X, ("A2Acct", 0, "aa") gives "X.A2Acct aa",
    ''' and a nonzero year is zero-padded to four digits, so year 7 gives "X.A2Acct0007".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal iYear As Int64 = 0, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_sOwner & "." & sTableName
        If iYear <> 0 Then fn_TBName += Format(iYear, "0000")
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Sets m_sOwner and m_sConn for mDBName as side effects and returns the organisations flagged
    ''' IsInCorp = '1', ordered by orgnid. It returns Nothing when there are none or on error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err1
        Dim MyClient As New P8Client(m_DataBaseType)
        Dim sSQL As String
        Dim TempData As DataTable = Nothing
        OnLoadAcct = TempData
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' On SQL Server the owner is the user that owns the user table A0ORGN, matched without
        ' regard to case; a separate client runs this lookup so the shared one is left alone.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select u.name "
            sSQL = sSQL & " from sysusers u "
            sSQL = sSQL & " inner join sysobjects o on u.uid=o.uid"
            sSQL = sSQL & " where upper(o.name) = 'A0ORGN' "
            sSQL = sSQL & " and o.type ='U'"
            MyClient.ConnectionString = m_sConn
            MyClient.CommandText = sSQL
            m_sOwner = MyClient.GetValue()
        Else
            m_sOwner = mDBName
        End If
        sSQL = "Select orgnid"
        ' Column 1 joins number and name with a bar; the tree shows it as node text, and
        ' OnLoadTreeItem splits it apart again.
        sSQL = sSQL & " ,orgnno + '|' + orgnname"
        sSQL = sSQL & " ,orgnname "
        sSQL = sSQL & " from " & fn_TBName("A0Orgn")
        sSQL = sSQL & " WHERE IsInCorp = '1'"
        sSQL = sSQL & " order by 1"
        ' Leaves the shared client pointed at this database for the queries that follow.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        TempData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(TempData) OrElse TempData.Rows.Count = 0 Then Exit Function
        Return TempData
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its arguments: it resets the base range with 0, 0 and then passes the smallest and
    ''' largest FiscalYear in A2FiscalYear, which is not filtered by organisation.
    ''' </summary>
    Public Overrides Function OnLoadYear(iStartYear As Integer, iEndYear As Integer) As Boolean
        Dim BegYear As Integer
        Dim EndYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err1
        m_AcctNO = vAcct(0)
        ' Takes the plain organisation name, replacing the value that OnLoadTreeItem split from
        ' the node text.
        sCompanyName = vAcct(2)
        sql = "Select distinct min(FiscalYear),max(FiscalYear)"
        sql = sql & " From " & fn_TBName("A2FiscalYear")
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim TempData As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(TempData) OrElse TempData.Rows.Count = 0 Then ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "") : Exit Function
        ' An empty A2FiscalYear returns one row of nulls; converting a null to Integer raises an
        ' error, and the handler shows it.
        BegYear = TempData.Rows(0)(0)
        EndYear = TempData.Rows(0)(1)
        MyBase.OnLoadYear(BegYear, EndYear)
        Exit Function
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Ignores arrPeriod and loads the CorpPeriod values whose StartDate falls in
    ''' mFormInfo.iBegYear, in ascending order.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(arrPeriod As ArrayList) As Boolean
        On Error GoTo Err1
        MyBase.OnLoadPeriod(Nothing)
        Dim sql As String
        Dim TempData As DataTable = Nothing
        Dim ArrPeriod1 As New ArrayList()
        CurYear = mFormInfo.iBegYear
        sql = "Select CorpPeriod "
        sql = sql & " From " & fn_TBName("A2CorpPeriod")
        sql = sql & " Where year(StartDate)='" & CurYear & "'"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        TempData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(TempData) OrElse TempData.Rows.Count = 0 Then ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "") : Exit Function
        Dim IP As Integer
        For IP = 0 To TempData.Rows.Count - 1
            ArrPeriod1.Add(TempData.Rows(IP)(0))
        Next
        MyBase.OnLoadPeriod(ArrPeriod1)
        Exit Function
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Walks the tree recursively and adds the parent database name of each checked leaf
    ''' organisation node. A database with two checked organisations is added twice, and a checked
    ''' database node is only descended into.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim m_bolFlag As Boolean
        For Each item As TreeNode In e.Nodes
            m_bolFlag = item.Checked AndAlso item.Nodes.Count = 0 AndAlso item.Tag.GetType Is GetType(DataRow)
            If m_bolFlag Then    '当帐套前的复选框被选中时
                TmpdbArr.Add(item.Parent.Text)
            Else
                GetTranTable(item, TmpdbArr)   '没选择,递归其子节点
            End If
        Next
    End Function
    ''' <summary>
    ''' The dbname argument is not used; the list passed on comes from the checked nodes in the
    ''' tree.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(dbname As System.Collections.ArrayList, v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub
    ''' <summary>
    ''' Same walk as GetTranTable, but it runs iniTranPar for each checked organisation in tree
    ''' order, so each organisation's export finishes before the next one starts.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim m_bolFlag As Boolean
        For Each item As TreeNode In e.Nodes
            m_bolFlag = item.Checked AndAlso item.Nodes.Count = 0 AndAlso item.Tag.GetType Is GetType(DataRow)
            If m_bolFlag Then    '当帐套前的复选框被选中时
                GetNode = True
                iniTranPar(item)
            Else
                GetNode(item)   '没选择,递归其子节点
            End If
        Next

    End Function
    ''' <summary>
    ''' Sets the same shared state as OnLoadTreeItem for node e, without reloading years or periods,
    ''' and then hands over to OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Text
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        OnTranBatch()

    End Function
    ''' <summary>
    ''' Checks the input, disables the controls and starts the background export. The progress
    ''' helper is also stored in mFormInfo.TranPgr so that the exports can report steps and see a
    ''' stop request.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' DoWork handler. An exception becomes e.Result as its message text, and the progress window
    ''' is disposed whether the work succeeds or fails.
    ''' </summary>
    Private Sub WorkProc(ByVal o As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
        Catch eX As Exception
            e.Result = eX.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Re-enables the controls. A non-empty Result means the work failed: its message is shown and
    ''' OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()  '恢复标题 
    End Sub
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the numeric value of the file type is in the list of file types chosen for
        ' export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the base form's year, period range, path and export kinds into fields that the query
    ''' builders read. It then runs the enabled exports, and the first failure returns the default
    ''' False without calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolReturn As Boolean = False '-----默认返回值
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolReturn = False
        TranPgr.SetTipText("正在创建主文件...") '步骤二:确定处理进度

        ' The period count is inclusive: periods 3 to 5 give 5 - 3 + 1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        TranPgr.AddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '期间表
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            '辅助项码表
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            '辅助项表
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '科目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '科目余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '账套凭证表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()

        ' Reached only when every selected table export returned True.
        Return True
    End Function
    ''' <summary>
    ''' Every table exporter follows the same pattern: build the SQL, write the file, return False
    ''' if the user stopped, otherwise add a progress step and return True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        '期间表
        Dim sql As String = ""
        OnTranPeriod = False
        sql = "SELECT CorpPeriod"
        sql = sql & ",StartDate"
        sql = sql & ",EndDate"
        sql = sql & " From " & fn_TBName("A2CorpPeriod")
        sql = sql & " Where year(StartDate)='" & CurYear & "'"
        sql = sql & " Order by CorpPeriod "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sql, TranPgr) Then Exit Function
        ' A stop leaves the result False, so OnMyTranProc skips every table after this one.
        If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
        TranPgr.AddStep()
        OnTranPeriod = True

    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False
        ' Reset to 20 on each run, before OnTranAccount, OnTranGLBal and OnTranGLVoucher use it.
        iMaxProjectCount = 20
        sql = "select aa.AsstSortNO "
        sql = sql & ",aa.AsstSortName  "
        sql = sql & " from " & fn_TBName("A2AsstSort") & " aa"
        sql = sql & " left join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and aa.OrgnID ='" & vAcct(0) & "'"
        ' Adds the auxiliary sorts shared under OrgnID 'public' to the organisation's own sorts;
        ' UNION drops rows that appear in both.
        sql = sql & " union "
        sql = sql & " select aa.AsstSortNO "
        sql = sql & ",aa.AsstSortName  "
        sql = sql & " from " & fn_TBName("A2AsstSort") & " aa"
        sql = sql & " left join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and aa.OrgnID ='public'"
        sql = sql & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
        TranPgr.AddStep()
        OnTranProjectType = True

    End Function

    ''' <summary>
    ''' Exports the auxiliary items of the organisation and of 'public' for CurYear: sort number,
    ''' item number, name, parent item number, level and lowest flag, ordered by sort and then item.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""

        OnTranProject = False

        sql = "select aa.AsstSortNO "
        sql = sql & ",ai.AsstItemNO"
        sql = sql & ",ai.AsstItemName"
        sql = sql & ",aai.AsstItemNO"
        sql = sql & ",ai.NOLevel"
        sql = sql & ",ai.IsLowest"
        sql = sql & " from " & fn_TBName("A2AsstItem") & " ai"
        sql = sql & " left join " & fn_TBName("A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
        ' Self-join to find the parent item through pid within the same organisation and fiscal
        ' year; a top-level item gets a null parent number.
        sql = sql & " left join " & fn_TBName("A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
        sql = sql & " left join " & fn_TBName("A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and ai.OrgnID ='" & vAcct(0) & "'"
        sql = sql & " union "
        sql = sql & " select aa.AsstSortNO "
        sql = sql & ",ai.AsstItemNO"
        sql = sql & ",ai.AsstItemName"
        sql = sql & ",aai.AsstItemNO"
        sql = sql & ",ai.NOLevel"
        sql = sql & ",ai.IsLowest"
        sql = sql & " from " & fn_TBName("A2AsstItem") & " ai"
        sql = sql & " left join " & fn_TBName("A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
        sql = sql & " left join " & fn_TBName("A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
        sql = sql & " left join " & fn_TBName("A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and ai.OrgnID ='public'"

        sql = sql & " ORDER BY 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
        TranPgr.AddStep()
        OnTranProject = True

    End Function

    ''' <summary>
    ''' Exports the organisation's accounts for CurYear. Each row holds the number, name, first
    ''' character of the number, a direction sign, a value computed from the sort flags, and 20 slot
    ''' columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False

        sql = "select count(*) from  " & fn_TBName("A2Acct") & " aa"
        sql = sql & " inner join " & fn_TBName("A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        sql = sql & " left join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and aaa.OrgnID ='" & vAcct(0) & "'"
        mFormInfo.MyP8Client.CommandText = sql
        Dim iMaxRow As Int64
        iMaxRow = clsComm.xFormat(DBExpand.xSQL_GetValue(mFormInfo.MyP8Client), clsComm.iDataFormat.iInteger)
        sql = "select aa.AcctNO "
        sql = sql & ",aa.AcctName"
        sql = sql & ",left(aa.AcctNO,1)"
        ' Rows whose Direction equals the literal get 1; every other value, null included, gets
        ' -1.
        sql = sql & ",case " & " when aa.Direction ='借' then 1 else -1 end"

        ' Sums the 20 AsstSort flags as integers and divides by 2 with integer division, so a sum
        ' of 2 gives 1 and a sum of 3 also gives 1.
        sql = sql & ",("
        For i = 1 To 20
            If i <> 1 Then sql = sql & "+"
            sql = sql & " cast(aaa.AsstSort" & CStr(i) & " as int)"
        Next
        sql = sql & ")/2"
        For i = 1 To 20
            ' One column per slot: a flag other than '0' in AsstSort3 gives '03', and a '0' gives
            ' an empty string.
            sql = sql & ",case when aaa.AsstSort" & CStr(i) & " <>'0' then '" & i.ToString("00") & "' else '' end"
        Next
        sql = sql & " from " & fn_TBName("A2Acct") & " aa"
        sql = sql & " inner join " & fn_TBName("A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        sql = sql & " inner join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
        sql = sql & " and aaa.OrgnID ='" & vAcct(0) & "'"
        sql = sql & " order by 1"
        ' The column count passed here is iMaxProjectCount, which OnTranProjectType sets to 20.
        ' It also starts at 20, so skipping the category export leaves it at 20.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
        TranPgr.AddStep()
        OnTranAccount = True

    End Function
    ''' <summary>
    ''' When OnIsZZGLBal is true, the exporter gets an empty query for the balance file. Otherwise
    ''' the method builds the opening balances described below.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False
        Dim bolXiangJiang As Boolean = clsFormExpand.OnIsZZGLBal(mFormInfo)
        If bolXiangJiang Then
            sql = ""
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
            TranPgr.AddStep()
        Else
            ' Opening balances for period '01' of CurYear: auxiliary-item balances with their 20
            ' item numbers, combined by UNION with account balances whose 20 item columns are
            ' empty. Each amount is signed by the account direction, and zero balances are left
            ' out.
            sql = "Select fz.ZWFZYE_KMBH "
            For i = 1 To 20
                sql = sql & ",fz.ZWFZYE_XMBH" & CStr(i) & ""
            Next
            sql = sql & ",fz.ZWFZYE_NCYE*(case " & " when mm.Direction ='借' then 1 else -1 end)"
            sql = sql & ",0"
            sql = sql & " from " & fn_TBName("A2SYFZYE") & " fz"
            sql = sql & " left join " & fn_TBName("A0Orgn") & " ao on ao.OrgnNO  =fz.ZWFZYE_DWBH"
            sql = sql & " left join (select aa.AcctNo,aa.Direction"
            sql = sql & " from " & fn_TBName("A2Acct") & " aa"
            sql = sql & " inner join " & fn_TBName("A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
            sql = sql & " inner join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
            sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
            sql = sql & " and aaa.OrgnID ='" & vAcct(0) & "'"
            ' Left join: a balance whose account is missing from the organisation's account list
            ' has a null Direction, so its amount is multiplied by -1.
            sql = sql & " ) mm on mm.AcctNo=fz.ZWFZYE_KMBH"
            sql = sql & " where  fz.ZWFZYE_KJND ='" & CurYear & "'"
            sql = sql & " and fz.ZWfzYE_KJQJ='01'"
            sql = sql & " and ao.OrgnID ='" & vAcct(0) & "'"
            sql = sql & " and fz.ZWFZYE_NCYE<>0"
            sql = sql & " Union"
            sql = sql & " select SK.ZWKMYE_KMBH"
            For i = 1 To 20
                sql = sql & ",''"
            Next
            sql = sql & ",SK.ZWKMYE_NCYE*(case " & " when MM.Direction ='借' then 1 else -1 end)"
            sql = sql & ",0"
            sql = sql & " from " & fn_TBName("A2SYKMYE") & " sk"
            sql = sql & " inner join " & fn_TBName("A0Orgn") & " ao on ao.OrgnNO  =sk.ZWKMYE_DWBH"
            sql = sql & " left join (select aa.AcctNo,aa.Direction"
            sql = sql & " from " & fn_TBName("A2Acct") & " aa"
            sql = sql & " inner join " & fn_TBName("A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
            sql = sql & " inner join " & fn_TBName("A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
            sql = sql & " where  f.FiscalYear='" & CurYear & "'  "
            sql = sql & " and aaa.OrgnID ='" & vAcct(0) & "'"
            sql = sql & " ) mm on mm.AcctNo=sk.ZWKMYE_KMBH"
            sql = sql & " where  SK.ZWKMYE_KJND ='" & CurYear & "'"
            sql = sql & " and sk.ZWKMYE_KJQJ='01'"
            sql = sql & " and ao.OrgnID ='" & vAcct(0) & "'"
            sql = sql & " and SK.ZWKMYE_NCYE<>0"
            sql = sql & " Order By 1"
            ' Adds sort keys 2 through 21 (i + 1 for i from 1 to 20), so rows are ordered by
            ' account and then by each item column in turn.
            For i = 1 To 20
                sql = sql & "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
            TranPgr.AddStep()
        End If


        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports the voucher lines of CurYear whose voucher month lies between BegPeriod and
    ''' EndPeriod. Each row holds the date, month, sort short name, number, attachments, account, 20
    ''' item numbers, summary, two amounts and the preparer.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False

        sql = "SELECT   ''"
        sql = sql & ",V.VchDate"
        sql = sql & ", MONTH(V.VchDate)"
        sql = sql & ", VS.VchSortSName"
        sql = sql & ", V.VchNO"
        sql = sql & ", v.Attachments"
        sql = sql & ", A.AcctNO"
        For i = 1 To 20
            sql = sql & ",AI" & CStr(i) & ".AsstItemNO"
        Next
        sql = sql & ", VE.Summary"

        ' If any item slot is filled, the amounts come from the auxiliary entry, otherwise from
        ' the voucher entry. A null item number fails the <> '' test, so a line with no auxiliary
        ' entry falls back to the voucher entry.
        sql = sql & ",CASE VE.IsSpecial WHEN 1 THEN "
        sql = sql & " Case when  "
        For i = 1 To 20
            If i <> 1 Then sql = sql & " or "
            sql = sql & " AI" & CStr(i) & ".AsstItemNO<>''"
        Next
        sql = sql & " then - AE.RCMoney else - VE.RCMoney end"
        sql = sql & " else "
        sql = sql & " Case when  "
        For i = 1 To 20
            If i <> 1 Then sql = sql & " or "
            sql = sql & " AI" & CStr(i) & ".AsstItemNO<>''"
        Next
        sql = sql & " then  AE.RDMoney else VE.RDMoney end"
        sql = sql & " End "
        ' When IsSpecial is 1 the two columns swap and change sign. With debit 100 and credit 0, a
        ' normal line gives 100 and 0, while a special line gives 0 and -100.
        sql = sql & ",CASE VE.IsSpecial WHEN 1 THEN "
        sql = sql & " Case when  "
        For i = 1 To 20
            If i <> 1 Then sql = sql & " or "
            sql = sql & " AI" & CStr(i) & ".AsstItemNO<>''"
        Next
        sql = sql & " then - AE.RDMoney else - VE.RDMoney end"
        sql = sql & " else "
        sql = sql & " Case when  "
        For i = 1 To 20
            If i <> 1 Then sql = sql & " or "
            sql = sql & " AI" & CStr(i) & ".AsstItemNO<>''"
        Next
        sql = sql & " then  AE.RCMoney else VE.RCMoney end"
        sql = sql & " End "

        sql = sql & ",0"
        sql = sql & ",0"
        sql = sql & ",V.Preparer"

        sql = sql & " FROM " & fn_TBName("A2VchEntry") & " AS VE INNER JOIN"
        sql = sql & " " & fn_TBName("A2Vch") & " AS V ON V.VchID = VE.VchID INNER JOIN"
        sql = sql & " " & fn_TBName("A2VchSort") & " AS VS ON VS.VchSortID = V.VchSortID INNER JOIN"
        sql = sql & " " & fn_TBName("A2Acct") & " AS A ON A.AcctID = VE.AcctID INNER JOIN"

        sql = sql & " " & fn_TBName("A2AcctAttr") & " AS AA ON AA.FiscalYearID = VE.FiscalYearID AND AA.OrgnID = VE.OrgnID AND AA.AcctID = VE.AcctID LEFT OUTER JOIN"

        sql = sql & " " & fn_TBName("A2AsstEntry") & " AS AE "
        ' Slot i joins an item only when its sort has ListOrder i; the nested INNER JOIN ... ON
        ' ... ON form keeps the entry row when that slot has no matching item.
        For i = 1 To 20
            sql = sql & "  LEFT OUTER JOIN "
            sql = sql & fn_TBName("A2AsstItem") & " AS AI" & CStr(i) & " INNER JOIN"
            sql = sql & " " & fn_TBName("A2AsstSort") & " AS S" & CStr(i) & " ON S" & CStr(i) & ".AsstSortID = AI" & CStr(i) & ".AsstSortID and S" & CStr(i) & ".ListOrder = " & CStr(i) & " on AI" & CStr(i) & ".AsstItemID = AE.AsstItemID" & CStr(i) & ""
        Next
        ' Auxiliary entries are left-joined to voucher entries: a line with no auxiliary entry
        ' still appears once, and a line with several appears once per auxiliary entry.
        sql = sql & " ON AE.VchEntryID = VE.VchEntryID"
        sql = sql & " inner join " & fn_TBName("A2FiscalYear") & " f on ve.FiscalYearID=f.FiscalYearID"
        sql = sql & " where  VE.OrgnID ='" & vAcct(0) & "'"
        sql = sql & " and  f.FiscalYear='" & CurYear & "' "
        ' The filter uses the calendar month of the voucher date, not CorpPeriod; rows are sorted
        ' by month, sort name, number and then date.
        sql = sql & " and (MONTH(V.VchDate) between '" & BegPeriod & "' and '" & EndPeriod & "') "
        sql = sql & " Order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function '返回，不执行后面的操作
        TranPgr.AddStep()

        OnTranGLVoucher = True

    End Function


End Class
