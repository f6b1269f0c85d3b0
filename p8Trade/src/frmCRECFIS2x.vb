' Exports financial data from SQL Server account sets into export files. OnLoadTree lists account
' sets, either from one system table or by merging the A110Accg tables of every database that
' xSQL_FindDB returns. OnLoadTreeItem points the shared client at the chosen set's database, then
' loads its year range and periods. OnTranProc walks the checked tree nodes and sets the
' connection and company name for each before calling the base batch. OnMyTranProc writes the
' define file and then the financial files in a fixed order. The order matters because
' OnTranProjectType fills vProj, and the account, balance and voucher queries use vProj to build
' one column per project sort.
Imports CommLib
Imports p8Form
Imports SysProg
Public Class frmCRECFIS2x

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the client every query in
    ''' this class goes through, and its ConnectionString is reset before each database switch.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Row taken from a tree node's Tag. Column 0 is read as the account ID and column 3 as the
    ''' database name.
    ''' </summary>
    Private vAcct As System.Data.DataRow
    ''' <summary>
    ''' Passed to the base OnTranTableProc as the only item of a new list, replacing the list the
    ''' caller gave.
    ''' </summary>
    Private m_sFile As String '导出文件值（付款）

    Private pAvi As clsProgress '进度条

    ''' <summary>
    ''' These three take the global values when the form is built and are read again at the start of
    ''' each OnMyTranProc run. OnLoadPeriod also overwrites CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear '导出年度
    Private BegPeriod As Integer = iBegPeriod '开始期间
    Private EndPeriod As Integer = iEndPeriod '截止期间
    '显示信息
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType  '数据库类型
    Private m_sConn As String
    ''' <summary>
    ''' Number of project-sort columns put into the account, balance and voucher queries and passed
    ''' to xExport_ToFile. OnTranProjectType sets it to the sort count, but OnTranAccount then fixes
    ''' it at 10.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private m_AccgID As String  '帐套ID
    Private sDBName As String
    ''' <summary>
    ''' Fiscal-year key of the current account set and CurYear. It is looked up in OnMyTranProc and
    ''' filters every OnTran* query.
    ''' </summary>
    Private AccgYearID As String
    ''' <summary>
    ''' Rows of (AssbSortID, AssbSortNO) in ListOrder. Row i decides what the i-th project column
    ''' holds. It keeps its contents between runs until OnTranProjectType loads it again.
    ''' </summary>
    Private vProj As New DataTable

    ''' <summary>
    ''' Calls the base first with Nothing, then again once mFormInfo is restricted to database
    ''' collection, the Fin export category and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list. The error label is only reached on a runtime error, and the result is
    ''' then Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo Err_Renamed
        Dim vArr As New ArrayList
        Return vArr
Err_Renamed:
    End Function

    ''' <summary>
    ''' The result is False whatever StartPara holds.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        If StartPara = "" Then

        Else

        End If
    End Function

    ''' <summary>
    ''' Ignores the incoming dbname list and replaces it with a one-item list holding m_sFile.
    ''' </summary>
    Public Overloads Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim s As New ArrayList
        s.Add(m_sFile)
        MyBase.OnTranTableProc(s, v)
        Exit Sub
    End Sub


    ''' <summary>
    ''' Nothing runs when the base input check fails. Otherwise the progress window is created
    ''' first, because OnMyTranProc and every OnTran* step advance it through mFormInfo.TranPgr and
    ''' pAvi.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me) '创建进度窗体
        mFormInfo.TranPgr = pAvi '======定义进度条


        Dim vTranStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vTranStep.OnGetSetp, 0)
        '=================导出所选的账套======================================
        Dim i As Integer
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' The node Tag holds the row that OnLoadAcct or OnLoadAcctMore returned. Column 3
                ' is the database name and column 0 the account ID, matching the column order of
                ' both queries.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sDBName = clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                m_AccgID = clsComm.xFormat(vAcct.Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                ' bolConWithServer picks the server-combo name with no instance or port; otherwise
                ' IP, instance and port are passed. The same branch repeats in the tree, year and
                ' account loaders.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                             mFormInfo.eDataBaseType, _
                             sDBName, _
                             cobServer.Text, _
                             "", _
                             "", _
                             txtUID.Text, _
                             txtPWD.Text, _
                             "", _
                             "", _
                             "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                            mFormInfo.eDataBaseType, _
                                            sDBName, _
                                            txtIP.Text, _
                                            txtInstance.Text, _
                                            txtPort.Text, _
                                            txtUID.Text, _
                                            txtPWD.Text, _
                                            "", _
                                            "", _
                                            "")
                End If
                ' Repointing the shared client here makes the base batch work, including
                ' OnMyTranProc, run against this node's database.
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                ' Here the text after "|" is used, as in OnLoadTreeItem. Text
                ' without "|" is used whole in both places.
                sCompanyName = If(InStr(TVItems.Nodes(i).Text, "|") > 0,
                                        Trim(Split(TVItems.Nodes(i).Text, "|")(1)),
                                        Trim(TVItems.Nodes(i).Text))
                '如果选中了
                MyBase.OnTranBatch()

            End If
        Next
        ' Called once after every checked node has been processed, even when no node was checked.
        MyBase.OnTranBatchOK()
    End Function


    ''' <summary>
    ''' The base is called first with Nothing and then with the loaded table. The eAcct style reads
    ''' one system table, and any other style scans several databases. Any runtime error ends in a
    ''' message box.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_Renamed
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim vTable As DataTable = Nothing
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTable = OnLoadAcct()
        Else
            vTable = OnLoadAcctMore()
        End If
        MyBase.OnLoadTree(vTable)
        ' After the tree is filled, the first account set is selected.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Rebuilds the state for one clicked account set: company name, database name, account ID and
    ''' connection. The year and period lists are then reloaded from that database.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        On Error GoTo Err_Renamed
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)


        e.Nodes.Clear()
        ' For the text "001|Head Office", Split gives "Head Office" at index 1 and Trim removes
        ' the spaces. For "a|b|c" only "b" is kept.
        sCompanyName = If(InStr(e.Text, "|") > 0,
                                        Trim(Split(e.Text, "|")(1)),
                                        Trim(e.Text))

        sDBName = clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iString, Nothing, 0)
        m_AccgID = clsComm.xFormat(vAcct.Item(0), clsComm.iDataFormat.iString, Nothing, 0)
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                     mFormInfo.eDataBaseType, _
                     sDBName, _
                     cobServer.Text, _
                     "", _
                     "", _
                     txtUID.Text, _
                     txtPWD.Text, _
                     "", _
                     "", _
                     "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                    mFormInfo.eDataBaseType, _
                                    sDBName, _
                                    txtIP.Text, _
                                    txtInstance.Text, _
                                    txtPort.Text, _
                                    txtUID.Text, _
                                    txtPWD.Text, _
                                    "", _
                                    "", _
                                    "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' OnLoadYear reads vAcct and m_AccgID, which are set just above. OnLoadPeriod reads
        ' m_sConn and mFormInfo.iBegYear, so it must come after both.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Connects with an empty database name and reads distinct rows of unit code, "code|name", unit
    ''' name and ZT_YHM, sorted by ZT_YHM. Column 3 (ZT_YHM) is what callers later read as the
    ''' database name. Returns Nothing when no rows come back or an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_Renamed
        OnLoadAcct = Nothing
        Dim vTable As DataTable
        vTable = Nothing
        If bolConWithServer Then

            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                            mFormInfo.eDataBaseType, _
                             "", _
                             cobServer.Text, _
                             "", _
                             "", _
                              txtUID.Text, _
                             txtPWD.Text, _
                             "", _
                             "", _
                             "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                   mFormInfo.eDataBaseType, _
                                   "", _
                                   txtIP.Text, _
                                   txtInstance.Text, _
                                   txtPort.Text, _
                                   txtUID.Text, _
                                   txtPWD.Text, _
                                   "", _
                                   "", _
                                   "")
        End If
        Dim sSQL As String
        sSQL = " select distinct DWDM"
        ' A code "001" with the name "Head Office" gives "001|Head Office", the code|name shape
        ' that OnLoadTreeItem and OnTranProc split on "|".
        sSQL += ",DWDM +'|'+ DWMC "
        sSQL += ",DWMC"
        sSQL += ",ZT_YHM"
        sSQL += " from SYSCW.ST_YHZT"
        sSQL += " ORDER BY ZT_YHM"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            Exit Function
        End If
        OnLoadAcct = vTable
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_Renamed

        Dim vi As ArrayList
        vi = New ArrayList
        Dim vTable As DataTable = New DataTable
        Dim sSQL As String = ""
        OnLoadAcctMore = vTable
        If bolConWithServer Then

            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                            mFormInfo.eDataBaseType, _
                             "", _
                             cobServer.Text, _
                             "", _
                             "", _
                              txtUID.Text, _
                             txtPWD.Text, _
                             "", _
                             "", _
                             "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                   mFormInfo.eDataBaseType, _
                                   "", _
                                   txtIP.Text, _
                                   txtInstance.Text, _
                                   txtPort.Text, _
                                   txtUID.Text, _
                                   txtPWD.Text, _
                                   "", _
                                   "", _
                                   "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' vi(0) is read as a table whose first column names a database holding A110Accg. Each such
        ' database adds one SELECT branch below.
        vi = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "A110Accg", 0)
        If CType(vi(0), System.Data.DataTable).Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Dim ii As Integer
        For ii = 0 To CType(vi(0), System.Data.DataTable).Rows.Count - 1
            ' "union all" goes between branches, never before the first, so n databases give n-1
            ' joins.
            If ii <> 0 Then
                sSQL += vbCrLf & " union all " & vbCrLf
            End If
            sSQL += " select AccgID"
            ' For a database P8A and an account set "Main", this column reads "(P8A) Main".
            ' SqlText doubles any quote so the database name stays inside the literal.
            sSQL += ", '(" & SqlText(CType(vi(0), System.Data.DataTable).Rows(ii)(0)) & ") ' + AccgName "
            sSQL += ", AccgName "
            ' The fourth column repeats the database name, so vAcct.Item(3) gives the database to
            ' connect to for this account set.
            sSQL += ", '" & SqlText(CType(vi(0), System.Data.DataTable).Rows(ii)(0)) & "'"
            ' SqlName wraps the database name in brackets so that names with spaces or "]" still
            ' form a valid three-part name.
            sSQL += " from " & SqlName(CType(vi(0), System.Data.DataTable).Rows(ii)(0)) & ".dbo.A110Accg"
            ' Only valid, started account sets are listed.
            sSQL += " where IsValid = 1"
            sSQL += " and IsStart = 1"
        Next

        If sSQL <> "" Then
            ' Added only when at least one branch exists. It then sorts the whole union by AccgID.
            sSQL += " order by 1"
        End If

        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            Exit Function
        End If
        OnLoadAcctMore = vTable
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The incoming years are ignored. The range comes from the min and max FiscalYear of the valid
    ''' years for m_AccgID, in the database named in vAcct column 3.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String
        If bolConWithServer Then

            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                            mFormInfo.eDataBaseType, _
                             clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iString, Nothing, 0), _
                             cobServer.Text, _
                             "", _
                             "", _
                              txtUID.Text, _
                             txtPWD.Text, _
                             "", _
                             "", _
                             "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                   mFormInfo.eDataBaseType, _
                                   clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iString, Nothing, 0), _
                                   txtIP.Text, _
                                   txtInstance.Text, _
                                   txtPort.Text, _
                                   txtUID.Text, _
                                   txtPWD.Text, _
                                   "", _
                                   "", _
                                   "")
        End If
        sSQL = "select min(FiscalYear)"
        sSQL += " ,max(FiscalYear)"
        sSQL += " from A111AccgYear"
        sSQL += " where AccgID = '" & SqlText(m_AccgID) & "'"
        sSQL += " and IsValid = 1"
        sSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim vTable As DataTable
        vTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iStartYear = clsComm.xFormat(vTable.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEndYear = clsComm.xFormat(vTable.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)

        ' A year that formats to zero or less falls back to a fixed window: with current year Y,
        ' the start becomes Y-20 and the end Y+5.
        If iStartYear <= 0 Then iStartYear = Year(Today) - 20
        If iEndYear <= 0 Then iEndYear = Year(Today) + 5

        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' The argument is ignored. The year comes from mFormInfo.iBegYear, and the valid AccPeriod
    ''' values of that year are passed to the base in ascending order.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        'arrPeriod 是年度，期间，期间是否重新加载标志
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim vi As New ArrayList
        Dim sYearID As String = ""
        CurYear = mFormInfo.iBegYear
        ' GetSQLValues uses its own client, so the shared client keeps the connection set in
        ' OnLoadYear for the period query below.
        sYearID = GetSQLValues(m_sConn, "select AccgYearID from A111AccgYear where AccgID = '" & SqlText(m_AccgID) & "' and FiscalYear='" & CurYear & "'")
        sSQL = "select AccPeriod"
        sSQL += " from A111AccPeriod"
        sSQL += " where AccgYearID = '" & SqlText(sYearID) & "'"
        sSQL += " and IsValid = 1"
        sSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim ii As Integer
        For ii = 0 To vTable.Rows.Count - 1
            vi.Add(vTable.Rows(ii).Item(0))
        Next
        MyBase.OnLoadPeriod(vi)
    End Function

    '导出期间 101 账套期间设置
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Each OnTran* step follows the same pattern. It builds a query, hands it to
        ' xExport_ToFile, and returns False on a failed export or a stopped progress window.
        ' Otherwise it advances the progress one step and returns True.
        sSQL = "select AccPeriod"
        sSQL += " ,BeginDate"
        sSQL += " ,EndDate"
        sSQL += " from A111AccPeriod"
        sSQL += " where AccgYearID = '" & SqlText(AccgYearID) & "'"
        sSQL += " and IsValid = 1"
        sSQL += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
        Exit Function
    End Function

    '导出项目分类 109
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' This first query is never exported. It fills vProj in ListOrder, which fixes which sort
        ' each later project column stands for.
        sSQL = "select AssbSortID "
        sSQL += ",AssbSortNO "
        sSQL += " from A111AssbSort"
        sSQL += " where AccgYearID = '" & SqlText(AccgYearID) & "'"
        sSQL += " order by ListOrder,AssbSortNO"

        'Project Sort
        mFormInfo.MyP8Client.CommandText = sSQL
        vProj = mFormInfo.MyP8Client.GetDataTable()
        iMaxProjectCount = vProj.Rows.Count

        ' The exported sort list, number and name, is ordered by number rather than by ListOrder.
        sSQL = "select AssbSortNO "
        sSQL += ",AssbSortName "
        sSQL += " from A111AssbSort"
        sSQL += " where AccgYearID = '" & SqlText(AccgYearID) & "'"
        sSQL += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
        Exit Function
    End Function

    '导出项目 108
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim vi As New ArrayList
        Dim vTable As DataTable = New DataTable
        OnTranProject = False
        ' Six columns: the item's sort number from a correlated lookup, item number, item name, an
        ' empty string and two constant 1s. Rows are sorted by sort number, then item number.
        sSQL = "select (select AssbSortNO from A111AssbSort where AssbSortID =i.AssbSortID)"
        sSQL += ",AssbItemNO "
        sSQL += ",AssbItemName "
        sSQL += ",'' "
        sSQL += ",1"
        sSQL += ",1"
        sSQL += " from A111AssbItem i"
        sSQL += " where AccgYearID = '" & SqlText(AccgYearID) & "'"
        sSQL += " order by 1,2"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
        Exit Function
    End Function

    '导出会计科目 104
    Private Function OnTranAccount() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""
        OnTranAccount = False
        'Project Sort
        iMaxProjectCount = 10
        sSQL = "SELECT AcctNO"
        sSQL += ",AcctName"
        sSQL += ",AccClass"
        ' BalanceDirection 0 maps to 1 and any other value to -1. The balance query multiplies by
        ' the same sign.
        sSQL += ",case when BalanceDirection = 0 then 1 else -1 end"

        ' Number of project sorts linked to the account's sort group.
        sSQL += ",(select count(*) from A111AssbSortConn where AssbSortGroupID=a.AssbSortGroupID)"

        For i = 0 To iMaxProjectCount - 1
            'Project Sort
            If i < vProj.Rows.Count Then
                ' Yields the sort number from vProj column 1 when the account's group links that
                ' sort ID. When no link row exists, the subquery gives NULL.
                sSQL += ",(select '" & SqlText(vProj.Rows(i)(1)) & "'"
                sSQL += " from A111AssbSortConn"
                sSQL += " where AssbSortGroupID=a.AssbSortGroupID "
                sSQL += " and AssbSortID ='" & SqlText(vProj.Rows(i)(0)) & "'"
                sSQL += ")"
            Else
                sSQL += ",null"
            End If
        Next

        sSQL += " from A111AccTitle a"
        sSQL += " where AccgYearID = '" & SqlText(AccgYearID) & "'"
        sSQL += " and IsValid = 1"
        sSQL += " order by 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '导出会计平衡 105
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim i As Integer

        ' In this branch each period from BegPeriod to EndPeriod is exported with an empty query.
        ' The flag is False for the first period and True for the rest, so BegPeriod 1 to
        ' EndPeriod 3 gives False, True, True. When BegPeriod > EndPeriod the loop does not run.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = ""
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
                        ' A failed period skips the progress step and leaves the result False.
                        GoTo L100
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, True, 1, "") Then
                        GoTo L100
                    End If
                End If
            Next
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' The first half of the union gives account-level opening balances. It rolls every
            ' account's totals up into each parent p and applies the parent's balance sign.
            sSQL = "SELECT p.AcctNO"
            ' These NULL columns give the first half the same shape as the project columns of the
            ' second half.
            For i = 0 To iMaxProjectCount - 1
                'Project Sort
                sSQL += ",null"
            Next

            sSQL += ",sum(b.fDAmt-b.fCAmt) * (case when p.BalanceDirection = 0 then 1 else -1 end)"
            sSQL += ",sum(b.fDQty-b.fCQty) * (case when p.BalanceDirection = 0 then 1 else -1 end)"
            sSQL += " from A111AccTitle t"
            sSQL += " inner join ("
            sSQL += " SELECT AcctID"
            sSQL += ",sum(VoucRDMoney) fDAmt"
            sSQL += ",sum(VoucRCMoney) fCAmt"
            sSQL += ",sum(case when VoucRDMoney <> 0 then VoucAmount else 0 end) fDQty"
            sSQL += ",sum(case when VoucRCMoney <> 0 then VoucAmount else 0 end) fCQty"
            sSQL += " from A111VoucherEntry"
            sSQL += " where IsValid = 1 and VoucherID in ("
            sSQL += " select v.VoucherID"
            sSQL += " from A111Voucher v"
            sSQL += " inner join A111AccPeriod p on v.AccpID = p.AccpID "
            sSQL += " where v.IsValid = 1 "
            sSQL += " and p.AccgYearID = '" & SqlText(AccgYearID) & "'"
            ' Opening balances count vouchers from periods before BegPeriod plus any voucher with
            ' an empty VoucherSortID. For BegPeriod 3, that means periods 1 and 2 and all unsorted
            ' vouchers.
            sSQL += " And (p.AccPeriod < " & BegPeriod & " or v.VoucherSortID = '')"
            sSQL += ")"
            sSQL += " group by AcctID"
            sSQL += " ) b on t.AcctID = b.AcctID"
            sSQL += " ,A111AccTitle p"
            sSQL += " where p.AccgYearID = '" & SqlText(AccgYearID) & "'"
            sSQL += " and p.IsValid = 1"
            ' Parent "1001" collects "1001" and "1001-01" but not "10010", because a child must
            ' start with the parent's code plus "-".
            sSQL += " and (t.AcctNo like p.AcctNo +'-%' or t.AcctNo = p.AcctNo)"
            sSQL += " group by p.AcctNo,p.BalanceDirection"


            ' The second half gives one row per account and auxiliary item group. Each project
            ' column holds the item number linked to that group for sort i.
            sSQL += vbCrLf & " union all" & vbCrLf
            sSQL += " SELECT t.AcctNO"

            'Project Sort
            For i = 0 To iMaxProjectCount - 1
                If i < vProj.Rows.Count Then
                    sSQL += ",(select (select AssbItemNO from A111AssbItem where AssbItemID = c.AssbItemID)"
                    sSQL += " from A111AssbItemConn c"
                    sSQL += " where c.AssbItemGroupID=b.AssbItemGroupID "
                    sSQL += " and c.AssbSortID ='" & SqlText(vProj.Rows(i)(0)) & "'"
                    sSQL += ")"
                Else
                    sSQL += ",null"
                End If
            Next

            ' Here the sign comes from the account itself, and no roll-up to parents is done.
            sSQL += ",(b.fDAmt-b.fCAmt) * (case when t.BalanceDirection = 0 then 1 else -1 end)"
            sSQL += ",(b.fDQty-b.fCQty) * (case when t.BalanceDirection = 0 then 1 else -1 end)"
            sSQL += " from A111AccTitle t"
            sSQL += " inner join ("
            sSQL += " SELECT AcctID"
            sSQL += ",AssbItemGroupID"
            sSQL += ",sum(VoucRDMoney) fDAmt"
            sSQL += ",sum(VoucRCMoney) fCAmt"
            sSQL += ",sum(case when VoucRDMoney <> 0 then VoucAmount else 0 end) fDQty"
            sSQL += ",sum(case when VoucRCMoney <> 0 then VoucAmount else 0 end) fCQty"
            sSQL += " from A111AssbEntry"
            ' Only auxiliary rows belonging to valid voucher entries marked IsAssbEntry = 1 are
            ' summed, under the same period rule as the first half.
            sSQL += " where VoucEntryID in ("
            sSQL += " select b.VoucEntryID"
            sSQL += " from A111Voucher v"
            sSQL += " inner join A111AccPeriod p on v.AccpID = p.AccpID "
            sSQL += " inner join A111VoucherEntry b on v.VoucherID = b.VoucherID and b.IsAssbEntry=1 and b.IsValid = 1"
            sSQL += " where v.IsValid = 1 "
            sSQL += " and p.AccgYearID = '" & SqlText(AccgYearID) & "'"
            sSQL += " And (p.AccPeriod < " & BegPeriod & " or v.VoucherSortID = '')"
            sSQL += ")"
            sSQL += " group by AcctID,AssbItemGroupID"
            sSQL += " ) b on t.AcctID = b.AcctID"

            sSQL += " ORDER BY 1"

            ' Appends the column positions 2 to iMaxProjectCount+1, so with 10 sorts the result is
            ' "ORDER BY 1,2,...,11": account first, then each project column.
            For i = 1 To iMaxProjectCount
                sSQL += "," & (i + 1)
            Next


            ' Passes the same column count that was used to build the SELECT.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

' Reached on normal completion with the result True, or by the jump from a failed period export
' with the result still False.
L100:

    End Function
    '导出会计分录 106 
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        Dim i As Integer
        ' The first column is always NULL. Voucher date, period, voucher sort name, voucher
        ' number, attachments and account number follow, then iMaxProjectCount project columns,
        ' then digest, debit, credit, the two quantities and the preparer.
        sSQL = "SELECT NULL"
        sSQL += ",v.PrepVoucDate"
        sSQL += ",p.AccPeriod"
        sSQL += ",(select VoucherSortName from A111VoucherSort where VoucherSortID =v.VoucherSortID)"
        sSQL += ",v.VoucherSortON"
        sSQL += ",v.Attachments"
        sSQL += ",(select AcctNO from A111AccTitle where AcctID =b.AcctID)"

        For i = 0 To iMaxProjectCount - 1
            'Project Sort
            If i < vProj.Rows.Count Then
                sSQL += ",(select (select AssbItemNO from A111AssbItem where AssbItemID = c.AssbItemID)"
                sSQL += " from A111AssbItemConn c"
                sSQL += " where c.AssbItemGroupID=a.AssbItemGroupID "
                sSQL += " and c.AssbSortID ='" & SqlText(vProj.Rows(i)(0)) & "'"
                sSQL += ")"
            Else
                sSQL += ",null"
            End If
        Next

        ' Entries not marked as auxiliary take their values from the voucher entry. Marked entries
        ' take them from each joined auxiliary row, so one entry can give several output rows.
        sSQL += ",case when b.IsAssbEntry=0 then b.Digest else a.Digest end"
        sSQL += ",case when b.IsAssbEntry=0 then b.VoucRDMoney else a.VoucRDMoney end"
        sSQL += ",case when b.IsAssbEntry=0 then b.VoucRCMoney else a.VoucRCMoney end"
        ' A quantity goes to the debit or credit column by the voucher entry's own money side,
        ' even when the amount comes from the auxiliary row.
        sSQL += ",case when b.VoucRDMoney <> 0 then case when b.IsAssbEntry=0 then b.VoucAmount else a.VoucAmount end else 0 end"
        sSQL += ",case when b.VoucRCMoney <> 0 then case when b.IsAssbEntry=0 then b.VoucAmount else a.VoucAmount end else 0 end"
        sSQL += ",v.Preparer"

        sSQL += " from A111Voucher v"
        sSQL += " inner join A111AccPeriod p on v.AccpID = p.AccpID "
        sSQL += " inner join A111VoucherEntry b on v.VoucherID = b.VoucherID"
        sSQL += " left join A111AssbEntry a on a.VoucEntryID = b.VoucEntryID and a.IsValid=1"
        ' Vouchers with an empty VoucherSortID are left out here; OnTranGLBal counts them in the
        ' opening balance instead.
        sSQL += " where v.IsValid = 1 and b.IsValid = 1 and v.VoucherSortID <> ''"
        sSQL += " and p.AccgYearID = '" & SqlText(AccgYearID) & "'"
        ' BETWEEN is inclusive, so periods 1 and 3 export periods 1, 2 and 3.
        sSQL += " And p.AccPeriod between " & BegPeriod & " and " & EndPeriod


        ' The sort keeps each voucher's lines together and in entry order, with auxiliary rows
        ' ordered by group within an entry.
        sSQL += " order by p.AccPeriod,v.VoucherSortID,v.VoucherSortON,b.VoucEntryON,a.AssbItemGroupID"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
        Exit Function
    End Function
    '导出TXT
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_Renamed

        OnMyTranProc = False
        ' The globals are read again on every run, so each account set in a batch uses the current
        ' year, periods, path and categories.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' Uses m_sConn, which OnTranProc set for the node being exported, to find the fiscal-year
        ' key that every step filters on.
        AccgYearID = GetSQLValues(m_sConn, "select AccgYearID from A111AccgYear where AccgID = '" & SqlText(m_AccgID) & "' and FiscalYear='" & CurYear & "'")

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 4 to 6 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()


        ' The financial files are written only when the Fin category is among the selected export
        ' info.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '导出会计期间  
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                ' A failed or stopped step ends the export and False is returned.
                If Not OnTranPeriod() Then Exit Function
            End If
            '导出项目分类  
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                ' Must run before the account, balance and voucher steps, because it reloads
                ' vProj. When this file is not selected, those steps use whatever vProj already
                ' holds.
                If Not OnTranProjectType() Then Exit Function
            End If
            '导出项目  
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '导出会计科目  
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '导出会计平衡  
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '导出会计分录  
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' This is reached only when every selected file succeeded. A runtime error skips it, in
        ' which case the error is logged and False is returned.
        mExportClass.OnExportOK()
        Return True
Err_Renamed:
        ' The failure is written to the log in the export path, and the result stays False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in mArrExportFileType. OnMyTranProc only
    ''' exports the types for which this holds.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Reads a single value through its own P8Client, leaving the shared client's text and
    ''' connection as they were. Returns "" on an empty value or on any error.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo Err_Renamed
        Dim vClient As CommLib.P8Client = New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        vClient.ConnectionString = sConn
        vClient.CommandText = sSQL
        Dim s As String

        ' A Nothing from GetValue makes ToString raise an error, and the handler then returns "".
        s = clsComm.xFormat(vClient.GetValue().ToString(), clsComm.iDataFormat.iString, Nothing, 0)
        If s <> "" Then
            GetSQLValues = s
        End If
        Exit Function
Err_Renamed:
        GetSQLValues = ""
    End Function
    ''' <summary>
    ''' Doubles single quotes for use inside a SQL literal, so it's becomes it''s. Nothing and
    ''' DBNull give "".
    ''' </summary>
    Private Function SqlText(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return Replace(v.ToString(), "'", "''")
    End Function
    ''' <summary>
    ''' Brackets an identifier and doubles any "]", so a]b becomes [a]]b]. Nothing, DBNull and ""
    ''' give "".
    ''' </summary>
    Private Function SqlName(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Dim s As String = v.ToString()
        If s = "" Then Return ""
        Return "[" & Replace(s, "]", "]]") & "]"
    End Function
End Class
