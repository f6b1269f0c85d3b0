' Exports inventory data from SQL Server account databases into export files. The account tree is
' filled by one of two loaders, chosen by the load type: one reads the ztdb account table, and the
' other finds every database that has a BuyBill user table. Selecting a node sets m_sConn and
' mDBName for that account and then loads its years and periods. Running the transfer walks the
' checked leaf nodes. For each one it points MyP8Client at that account and starts a batch, whose
' export steps build SQL from the shared CurYear, BegPeriod, EndPeriod and isExit fields.
Imports SysProg
Imports p8Form
Imports CommLib.ModPub
Imports CommLib
Imports CommLib.DBExpand
Public Class frmQFBJ2SQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Shared settings object: OnP8Start configures it, the account loaders and export steps run
    ''' every query through its MyP8Client, and the export steps read their data from it.
    ''' </summary>
    Private mFormInfo As New clsForm
    ' 记录导出日期 yyyy-mm-dd 数组
    Private m_vBegDate() As Date
    '连接字符串
    Private m_sConn As String = ""
    '导出帐套数据库
    Private mDBName As String = ""
    ''' <summary>
    ''' DataRow of the current account as built by the loaders; column 2 holds the database name.
    ''' </summary>
    Private vAcct As DataRow

    '导入数据库类型
    Private m_DataBaseType As DBExpand.eDataBaseType
    '进度条
    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer

    Private i As Integer
    ''' <summary>
    ''' True when the cstype probe in OnMyTranProc succeeds; it makes the list, buy and sale queries
    ''' take counterparty names from cstype instead of btype.
    ''' </summary>
    Private isExit As Boolean
    ''添加窗体启动函数
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is started once with Nothing, then again after mFormInfo is filled, so the
        ' second call sees SQL Server as the only database type and inventory as the only export
        ' info.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase '定义用到哪些表
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Inv}
        ''定义数据库类型
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''查找ERP模式的帐套信息
    Public Overrides Function OnP8Search() As ArrayList
        ' Returns an empty list, so the base search gets no ERP-mode accounts from this form.
        Return New ArrayList
    End Function
    ''自动进行账套查找函数
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to the final Return, so the caller gets False unless the assignment to
        ' True was already reached.
        On Error GoTo ErrHandler
        OnAutoSearch = False
        If StartPara <> "" Then
            ' A non-empty start parameter makes the local machine's host name the account server.
            mFormInfo.AcctServer = System.Net.Dns.GetHostName '自动进行账套查询
            OnAutoSearch = True
        End If
ErrHandler:
        Return OnAutoSearch
    End Function
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandler
        Dim dtAcct As System.Data.DataTable = Nothing
        Dim dtZt As System.Data.DataTable
        Dim strSQL As String
        Dim strConn As String
        dtZt = Nothing
        OnLoadAcct = dtAcct
        If Me.bolConWithServer Then
            ' The first connection targets master, and the server is given either by the server
            ' list or by IP, instance and port; each later connection string in this form uses the
            ' same two forms.
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn
        ' Only the first table of the xSQL_FindDB result is used, and its first column is read as
        ' a database name on each loop.
        dtAcct = CommLib.DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ztdb")(0)
        If dtAcct Is Nothing OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Return OnLoadAcct
        End If
        Dim strDB As String
        ' OnLoadAcct is replaced with a new table on each pass, so the caller gets the accounts of
        ' the last database in dtAcct. If a database's ztdb is empty, the table of the previous
        ' database is returned.
        For i As Integer = 0 To dtAcct.Rows.Count - 1
            strDB = clsComm.xFormat(dtAcct.Rows(i)(0))
            If Me.bolConWithServer Then
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, strDB, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, strDB, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            strSQL = "select ztid"
            ' DispName joins id and name with a bar, for example ztid 3 and ztname ABC give 3|ABC.
            ' iniTranPar later splits on the bar to recover ABC as the company name.
            strSQL = strSQL & ",convert(varchar,ztid)+'|'+ztname"
            strSQL = strSQL & ",ztname"
            strSQL = strSQL & ",dbname"
            strSQL = strSQL & " from ztdb "
            strSQL = strSQL & " order by ztid"
            mFormInfo.MyP8Client.ConnectionString = strConn
            mFormInfo.MyP8Client.CommandText = strSQL
            dtZt = mFormInfo.MyP8Client.GetDataTable

            ' Column order matters: OnLoadTree shows column 5 (DispName), and OnLoadTreeItem and
            ' iniTranPar read column 2 (Database).
            Dim dt As DataTable = New DataTable()
            dt.TableName = "AcctData"
            dt.Columns.Add("ZtBh")
            dt.Columns.Add("ZtName")
            dt.Columns.Add("Database")
            dt.Columns.Add("ServerName")
            dt.Columns.Add("DBType")
            dt.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            dt.Columns.Add("DispName")
            If IsNothing(dtZt) OrElse dtZt.Rows.Count = 0 Then
                MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
                Return OnLoadAcct
            End If
            Dim drNew As DataRow
            For j As Integer = 0 To dtZt.Rows.Count - 1
                ' Rows with a blank ztid are skipped, so they never become tree nodes.
                If clsComm.xFormat(dtZt.Rows(j)(0)) <> "" Then
                    drNew = dt.NewRow()
                    drNew("ZtBh") = clsComm.xFormat(dtZt.Rows(j)(0))
                    drNew("ZtName") = clsComm.xFormat(dtZt.Rows(j)(2))
                    drNew("Database") = clsComm.xFormat(dtZt.Rows(j)(3))
                    drNew("ServerName") = Me.cobServer.Text
                    drNew("DBType") = m_DataBaseType
                    drNew("DispName") = clsComm.xFormat(dtZt.Rows(j)(1))
                    dt.Rows.Add(drNew)
                End If
            Next
            OnLoadAcct = dt
        Next
        Return OnLoadAcct
ErrHandler:
        ' On any error the message is shown and the last assigned table, possibly Nothing, is
        ' returned.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadAcct
    End Function

    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHandler
        Dim dtAcctst As System.Data.DataTable = Nothing
        Dim dtAcct As System.Data.DataTable = Nothing
        Dim dtAcctst2 As System.Data.DataTable = Nothing
        Dim strSQL As String
        Dim strConn As String
        OnLoadAcctMore = dtAcctst
        If Me.bolConWithServer Then
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        strSQL = ""

        strSQL = " Select name "
        strSQL = strSQL & " from sysdatabases "
        ' Known system and sample databases are left out by upper-cased name, so case differences
        ' in their names do not matter.
        strSQL = strSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        strSQL = strSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable

        strSQL = ""
        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If
        ' Builds one UNION ALL query with a branch per database. A branch returns that database's
        ' name only when its sysobjects has a user table named BuyBill, so databases without that
        ' table add no rows.
        For i As Integer = 0 To dtAcct.Rows.Count - 1
            If strSQL <> "" Then
                strSQL = strSQL & " Union All "
            End If
            ' The name is placed in a string literal with single quotes doubled, for example a'b
            ' becomes 'a''b'. In the bracketed identifier below, a closing bracket is doubled
            ' instead.
            strSQL = strSQL & " select '" & Replace(clsComm.xFormat(dtAcct.Rows(i)(0)), "'", "''") & "' n1"
            strSQL = strSQL & ",'" & Replace(clsComm.xFormat(dtAcct.Rows(i)(0)), "'", "''") & "' n2"
            strSQL = strSQL & ",'" & Replace(clsComm.xFormat(dtAcct.Rows(i)(0)), "'", "''") & "' n3"
            strSQL = strSQL & ",'" & Replace(clsComm.xFormat(dtAcct.Rows(i)(0)), "'", "''") & "' n4"
            strSQL = strSQL & " from [" & Replace(clsComm.xFormat(dtAcct.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            strSQL = strSQL & " where name ='BuyBill' and type ='U'"
        Next

        If (strSQL <> "") Then
            ' Sorting by the first column orders the found databases by name before they are
            ' numbered.
            strSQL = strSQL & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtAcctst = mFormInfo.MyP8Client.GetDataTable

        Dim dt As DataTable = New DataTable()
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        If IsNothing(dtAcctst) OrElse dtAcctst.Rows.Count = 0 Then
            MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If
        Dim drNew As DataRow
        For j As Integer = 0 To dtAcctst.Rows.Count - 1
            If clsComm.xFormat(dtAcctst.Rows(j)(0)) <> "" Then
                drNew = dt.NewRow()
                ' Account numbers come from row position, padded to three digits, for example the
                ' first row becomes 001 and DispName becomes 001|dbname.
                drNew("ZtBh") = Format(j + 1, "000")
                drNew("ZtName") = clsComm.xFormat(dtAcctst.Rows(j)(0))
                drNew("Database") = clsComm.xFormat(dtAcctst.Rows(j)(0))
                drNew("ServerName") = Me.cobServer.Text
                drNew("DBType") = m_DataBaseType
                drNew("DispName") = Format(j + 1, "000") & "|" & clsComm.xFormat(dtAcctst.Rows(j)(0))
                dt.Rows.Add(drNew)
            End If
        Next
        ' The table is returned only after at least one database matched. Otherwise the function
        ' returns Nothing after a message.
        Return dt
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadAcctMore
    End Function
    '读取年度信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iFirstYear As Integer
        Dim iLastYear As Integer
        ' The year range is cleared first, so a failed lookup leaves the base with no stale years
        ' from the previous account.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandler
        Dim strSQL As String
        ' The year range comes from bill dates in Billindex of the account behind m_sConn. The
        ' first and last rows of the sorted distinct years give the bounds.
        strSQL = "Select distinct  year(BillDate)"
        strSQL = strSQL & " from Billindex"
        strSQL = strSQL & " order by year(BillDate)"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' With no bills both bounds stay 0, and 0, 0 is still passed to the base below.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iFirstYear = dt.Rows(0).Item(0)
            iLastYear = dt.Rows(dt.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Return OnLoadYear
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadYear
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        ' The year for the export query is taken from the beginning year held in mFormInfo, and
        ' periods are always months 1 to 12.
        CurYear = mFormInfo.iBegYear
        For I As Integer = 1 To 12
            arr.Add(I)
        Next
        MyBase.OnLoadPeriod(arr)
        Return OnLoadPeriod
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandler

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim dt As System.Data.DataTable = Nothing

        ' The load type decides which loader fills the tree. For any other type dt stays Nothing
        ' and the tree is left empty.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If Not dt Is Nothing Then
            Dim tn As TreeNode
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each account becomes a top-level node labelled with DispName and tagged with its
                ' whole DataRow, which OnLoadTreeItem and GetNode later test for.
                tn = TVItems.Nodes.Add(dt.Rows(i).Item(5))
                tn.Tag = dt.Rows(i)
            Next
            TVItems.ExpandAll()
            OnSelectFristAcct(Me.TVItems)
        End If
        Exit Sub
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '获取连接字符串
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text
            If Me.bolConWithServer Then
                ' m_sConn must be built before the year and period loads below, because OnLoadYear
                ' queries through it.
                m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            Me.OnLoadYear(0, 0)               '进行年度加载
            Me.OnLoadPeriod(Nothing)          '进行月份季度加载
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf tagged with a DataRow is exported through
    ''' iniTranPar, in tree order. Any other node is searched for children, so checked nodes that
    ''' have children are not exported themselves.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes

            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
    '传递参数
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' Takes the part after the first bar as the company name, for example 001|SalesDB gives
        ' SalesDB. A label without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' MyP8Client is pointed at this account before OnTranBatch, so every export query in the
        ' batch runs against this database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is set up when the input check fails.
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim aPro As New clsProStep(Me)

        ' The progress bar's step total comes from clsProStep. Each define file and each export
        ' step later advances it by one.
        pAvi.xSetProgressStep(aPro.OnGetSetp)
        GetNode(TVItems)
        ' Runs once after all checked accounts have gone through iniTranPar.
        OnTranBatchOK()
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tells whether the given file type is in the list of export file types chosen for this
        ' run; the export steps below check it one by one.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrHandler
        OnMyTranProc = False
        m_dbArr = Nothing
        '初始化传递年月日数组
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        ' Probes whether cstype can be queried in the current account. The answer picks cstype or
        ' btype as the counterparty table in the list, buy and sale queries.
        isExit = fn_Execute("select * from cstype")

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is inclusive, for example periods 3 to 5 give 3. If the define file
        ' fails, the export stops with False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Return OnMyTranProc
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            ' A failed or stopped step ends the export here, so the later steps do not run.
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then Exit Function


        End If

        ' Reached only when every selected step returned True.
        mExportClass.OnExportOK()
        Return True

ErrHandler:
        ' Errors are written to the log in the temporary export path rather than shown, and the
        ' function returns False.
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description)
        Return OnMyTranProc
    End Function
    Private Function OnTranICCate() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False
        ' Categories are the non-deleted ptype rows at level 1.
        sSQL = "SELECT typeId,FullName From ptype Where (leveal = 1) And (deleted = 0)"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICType() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False

        sSQL = " "
        ' No source query here: an empty file is written for this type.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICItem() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False
        ' The literal columns ('' , 0, 0 and 2) fill fixed positions, so the file keeps its column
        ' order even where the source has no data.
        sSQL = "SELECT distinct typeId"
        sSQL = sSQL & ",FullName"
        sSQL = sSQL & ",ParId "
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",Standard"
        sSQL = sSQL & ",Unit1"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",recPrice"
        sSQL = sSQL & ",2  "
        sSQL = sSQL & " FROM ptype "
        ' Rows whose parent is root are excluded, and distinct removes repeated typeId rows that
        ' are identical in every column.
        sSQL = sSQL & " where ParId <>'root' and deleted=0"
        sSQL = sSQL & " Order by typeId"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICStock() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False
        sSQL = "SELECT distinct typeId, "
        sSQL = sSQL & "FullName"
        sSQL = sSQL & " FROM Stock"
        ' Exports warehouses from Stock, with the same root and deleted filter as items.
        sSQL = sSQL & " where ParId <>'root' and deleted=0"
        sSQL = sSQL & " Order by typeId "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICBussType() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False
        sSQL = "SELECT distinct BillType, BillName ,"
        ' Sorts bill types into three groups, for example 45 gives 0, 151 gives 1 and any unlisted
        ' type such as 7 gives 2.
        sSQL = sSQL & " case when (BillType=34 or BillType=45 or BillType=91) then 0 "
        sSQL = sSQL & " when(BillType=6 or BillType=151 or BillType=11 or BillType=92) then 1 else 2 end  FROM BillType Order by BillType "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICBal() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False
        sSQL = ""
        ' An empty file is written for balances, with no query against the account.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranICList() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False

        ' The leading null and the two zeros keep output columns at fixed positions. Qty and total
        ' are made positive with abs, so a detail quantity of -5 is exported as 5.
        sSQL = "Select null"
        sSQL = sSQL & " ,i.BillType"
        sSQL = sSQL & " ,i.BillCode"
        sSQL = sSQL & " ,i.BillDate"
        sSQL = sSQL & " ,s.typeId"
        sSQL = sSQL & " ,st.typeId"
        sSQL = sSQL & " ,cs.FullName "
        sSQL = sSQL & " ,t.typeId"
        sSQL = sSQL & " ,b.Price"
        sSQL = sSQL & " ,abs(isnull(b.Qty, 0)) AS Qty"
        sSQL = sSQL & " ,abs(isnull(b.total, 0)) AS Total"
        sSQL = sSQL & " ,0"
        sSQL = sSQL & " ,0"
        sSQL = sSQL & " ,i.Comment"
        sSQL = sSQL & " , e.FullName from"

        ' The six detail tables are stacked by column position, so each branch must list its nine
        ' columns in the same order. Union All keeps detail rows that are identical in all nine
        ' columns.
        sSQL = sSQL & " (Select BillID,PRec,Qty,unit,DiscountPrice as Price,total,tax,Comment,ProviderId from saleBill "
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " Select BillID,PRec,Qty,unit,DiscountPrice as Price,total,tax,Comment,ProviderId from buyBill"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " Select BillID,PRec,Qty,unit,Price,difftotal,0,Comment,ProviderId from pricediffbill"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " Select BillID,PRec,Qty,unit,salePrice,total,0,Comment,ProviderId from sendbill"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " Select BillID,PRec,Qty,unit,Price,total,0,Comment,ProviderId from moveBill"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " Select BillID,PRec,Qty,unit,DiscountPrice,total,tax,Comment,ProviderId from CommissionBill) b"
        ' Inner joins drop detail rows with no matching bill header or product. The left joins
        ' keep rows that lack an employee, warehouse or counterparty and output nulls for them.
        sSQL = sSQL & " inner join billindex i on i.BillID =b.BillID"
        sSQL = sSQL & " inner join ptype  t on b.PRec =t.rec"
        sSQL = sSQL & " left join employee e on e.REC =i.eRec"
        sSQL = sSQL & " left join Stock s on s.Rec =i.KRec"
        ' The bill's second warehouse, through KRec2, is joined separately so both ends of a
        ' transfer appear in their own columns.
        sSQL = sSQL & " left join Stock st on st.Rec =i.KRec2"
        If isExit Then
            sSQL = sSQL & " left join cstype cs on cs.Rec =b.ProviderId"
        Else
            sSQL = sSQL & " left join btype cs on cs.Rec =b.ProviderId"
        End If

        ' Keeps bills with RedWord 0 in the chosen month range of one year, for example periods 3
        ' to 5 give BETWEEN 03 AND 05. The padded values are unquoted, so SQL reads them as the
        ' numbers 3 and 5.
        sSQL = sSQL & " where  RedWord = 0" & " and (month(i.BillDate)  BETWEEN " & BegPeriod.ToString("00") & " AND " & EndPeriod.ToString("00") & ") and  year(i.BillDate)=" & CurYear

        ' Sorts by the second to fourth output columns: bill type, bill code and bill date.
        sSQL = sSQL & " order by  2,3,4"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    Private Function OnTranIC_Buy() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False

        sSQL = "Select null"
        sSQL = sSQL & " ,i.BillDate"
        sSQL = sSQL & " ,bt.billName "
        sSQL = sSQL & " ,i.BillCode"
        sSQL = sSQL & " ,'' "
        sSQL = sSQL & " ,cs.FullName"
        sSQL = sSQL & " , ''"
        sSQL = sSQL & " ,0"
        sSQL = sSQL & " ,t.typeId"
        sSQL = sSQL & " ,isnull(b.Qty, 0) AS Qty"
        sSQL = sSQL & " ,b.unit"
        sSQL = sSQL & " ,b.DiscountPrice"
        sSQL = sSQL & " ,isnull(b.total, 0) AS Total"
        ' The tax flag is 0 when tax is 0 and 1 for any other value.
        sSQL = sSQL & " ,case when b.tax=0 then 0 else 1 end"

        sSQL = sSQL & " ,b.tax"

        ' Tax amount per unit, for example a discount price of 10 and tax of 0.13 give 1.3.
        sSQL = sSQL & " ,b.DiscountPrice *b.tax"
        sSQL = sSQL & " ,b.Comment"
        sSQL = sSQL & " ,''"
        sSQL = sSQL & " , e.FullName from BuyBill b"

        sSQL = sSQL & " inner join billindex i on i.BillID =b.BillID"
        sSQL = sSQL & " inner join ptype  t on b.PRec =t.rec"
        sSQL = sSQL & " left join employee e on e.REC =i.eRec"
        If isExit Then
            sSQL = sSQL & " left join cstype cs on cs.Rec =b.ProviderId"
        Else
            sSQL = sSQL & " left join btype cs on cs.Rec =b.ProviderId"
        End If
        sSQL = sSQL & " left join BillType bt on bt.BillType=i.billtype"
        sSQL = sSQL & " where  RedWord = 0" & " and (month(i.BillDate)  BETWEEN " & BegPeriod.ToString("00") & " AND " & EndPeriod.ToString("00") & ") and  year(i.BillDate)=" & CurYear

        ' Sorts by bill date, bill type name and bill code.
        sSQL = sSQL & " order by  2,3,4"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    ''' <summary>
    ''' Same columns, joins and filters as the buy export, but reads detail rows from saleBill.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim sSQL As String = ""
        Dim bolResult As Boolean = False

        sSQL = "Select null"
        sSQL = sSQL & " ,i.BillDate"
        sSQL = sSQL & " ,bt.billName"
        sSQL = sSQL & " ,i.BillCode"
        sSQL = sSQL & " ,'' "
        sSQL = sSQL & " ,cs.FullName"
        sSQL = sSQL & " , ''"
        sSQL = sSQL & " ,0"
        sSQL = sSQL & " ,t.typeId"
        sSQL = sSQL & " ,isnull(b.Qty, 0) AS Qty"
        sSQL = sSQL & " ,b.unit"
        sSQL = sSQL & " ,b.DiscountPrice"
        sSQL = sSQL & " ,isnull(b.total, 0) AS Total"
        sSQL = sSQL & " ,case when b.tax=0 then 0 else 1 end"

        sSQL = sSQL & " ,b.tax"

        sSQL = sSQL & " ,b.DiscountPrice *b.tax"
        sSQL = sSQL & " ,b.Comment"
        sSQL = sSQL & " ,''"
        sSQL = sSQL & " , e.FullName from saleBill b"

        sSQL = sSQL & " inner join billindex i on i.BillID =b.BillID"
        sSQL = sSQL & " inner join ptype  t on b.PRec =t.rec"
        sSQL = sSQL & " left join employee e on e.REC =i.eRec"
        If isExit Then
            sSQL = sSQL & " left join cstype cs on cs.Rec =b.ProviderId"
        Else
            sSQL = sSQL & " left join btype cs on cs.Rec =b.ProviderId"
        End If
        sSQL = sSQL & " left join BillType bt on bt.BillType=i.billtype"
        sSQL = sSQL & " where  RedWord = 0" & " and (month(i.BillDate)  BETWEEN " & BegPeriod.ToString("00") & " AND " & EndPeriod.ToString("00") & ") and  year(i.BillDate)=" & CurYear

        sSQL = sSQL & " order by  2,3,4"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolResult = True
        Return bolResult
    End Function
    ''' <summary>
    ''' Runs the statement on a new P8Client so the shared MyP8Client keeps its connection and
    ''' command text. It returns True only when Exec returns an empty string. Any error is shown and
    ''' gives False.
    ''' </summary>
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo ErrHandler
        Dim p8c As New P8Client(m_DataBaseType)
        fn_Execute = False
        p8c.ConnectionString = m_sConn
        p8c.CommandText = sql
        Return (p8c.Exec() = "")
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return fn_Execute
    End Function
    ''' <summary>
    ''' For Access the table name is prefixed with mDBName. For other types it is used as given,
    ''' with an optional alias appended, for example ptype and t give ptype t.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim strTB As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            strTB = mDBName & "." & sTableName
        Else
            strTB = sTableName
        End If
        If sAliasName <> "" Then strTB = strTB & " " & sAliasName
        Return strTB
    End Function
End Class
