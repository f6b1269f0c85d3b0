' Loads ledgers from SQL Server databases and exports each checked ledger's financial data through
' the shared export class into files. OnLoadTree lists the databases that contain cp_CompanyBook
' and adds one child node per ledger. Selecting a ledger node sets ID, mDBName and m_sConn, then
' loads that ledger's years and periods. OnTranProc walks the checked ledger nodes and calls
' iniTranPar for each one, which resets the same state and calls the base OnTranBatch.
' OnMyTranProc writes the main definition file and then runs the selected exports in a fixed
' order, using ID, m_sConn, the period fields and the pAvi progress object.
Option Explicit On '必须声明
Option Infer Off '禁止自动声明

Imports p8Form
Imports CommLib

Partial Public Class frmBKSJSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Settings object handed to the base form. Its MyP8Client is the one database client shared by
    ''' nearly every method here, and many of them reassign its ConnectionString, so the most recent
    ''' assignment decides which database a query runs against.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""

    ''' <summary>
    ''' Row stored in the Tag of the current ledger node; item 0 holds the ledger ID.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These start from the base form's values when the form is created. OnMyTranProc reads them
    ''' again so that the exports use the year and period range in effect when the run starts.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Taken from mFormInfo in OnLoadTree. It is written into each ledger row's DBType column and
    ''' decides which branch fn_TBName takes and how the check clients are built.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Passed as the last argument of xExport_ToFile for the project, account, balance and voucher
    ''' files; the period and project-type files pass 1.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Name of the database the current ledger lives in. OnLoadTree sets it once per database node
    ''' before loading ledgers, and ledger handlers set it from the parent node's Tag.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current ledger's database. It is built from either the server box
    ''' or the IP/instance/port boxes, and the year, period and check queries use it.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Ledger ID from cp_CompanyBook.ID, pasted directly into the export SQL. OnLoadYear,
    ''' OnTranPeriod, OnTranAccount and OnTranGLBal quote it; OnLoadPeriod and OnTranGLVoucher do
    ''' not.
    ''' </summary>
    Dim ID As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is called once with Nothing and again after mFormInfo is filled in. The second
        ' call therefore sees database collection, the financial export option and SQL Server as
        ' the only database type.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        '得到选择的项目
        Dim hashChecked As New Hashtable
        Dim arrChecked As New ArrayList
        Dim CommandText As String = ""

        Return arrChecked
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean '由上一个窗体自动传入参数
        On Error GoTo err
        Exit Function
err:
        Exit Function
    End Function

    ''' <summary>
    ''' Reads every ledger from cp_CompanyBook in the database named by mDBName and maps it into an
    ''' "AcctData" table with six columns. The last column, DispName, becomes the tree node text.
    ''' When no rows come back, or an error occurs, the user sees a message and an empty table is
    ''' returned rather than Nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandle
        Dim ConnectionString As String
        Dim Selectstring As String

        Dim DTDB As New DataTable
        ' dTmp keeps a reference to the original empty table. DTDB is reassigned to the query
        ' result below, so this is what the empty and error paths return.
        Dim dTmp As DataTable = DTDB
        If bolConWithServer Then
            ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        Selectstring = "SELECT ID,Code,Name"
        Selectstring += " from cp_CompanyBook"
        ' The id '-1' row is left out here, as it is in every hierarchy query in the project
        ' export.
        Selectstring += " where id<>'-1'"
        Selectstring += " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = ConnectionString
        mFormInfo.MyP8Client.CommandText = Selectstring
        DTDB = mFormInfo.MyP8Client.GetDataTable

        Dim DT As New DataTable
        DT.TableName = "AcctData"
        DT.Columns.Add("ZtID")
        DT.Columns.Add("ZtBh")
        DT.Columns.Add("ZtName")
        DT.Columns.Add("Database")
        DT.Columns.Add("DBType")
        ' The column is typed as the enum so that m_DataBaseType can be stored without conversion.
        DT.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)

        DT.Columns.Add("DispName")
        If IsNothing(DTDB) OrElse DTDB.Rows.Count = 0 Then
            MsgBox("博科ERA财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return dTmp
        End If

        Dim i As Integer
        Dim Row As DataRow
        For i = 0 To DTDB.Rows.Count - 1
            ' Source rows whose ID formats to an empty string are skipped and get no tree node.
            If clsComm.xFormat((DTDB.Rows(i).Item(0)), clsComm.iDataFormat.iString) <> "" Then
                Row = DT.NewRow
                Row.Item("ZtID") = clsComm.xFormat(DTDB.Rows(i).Item(0), clsComm.iDataFormat.iString)
                Row.Item("ZtBh") = clsComm.xFormat(DTDB.Rows(i).Item(1), clsComm.iDataFormat.iString)
                Row.Item("ZtName") = clsComm.xFormat(DTDB.Rows(i).Item(2), clsComm.iDataFormat.iString)
                ' The Database column takes the server box text, not mDBName; the tree keeps the
                ' database name in the parent node's Tag instead.
                Row.Item("Database") = cobServer.Text
                Row.Item("DBType") = m_DataBaseType
                ' DispName is "code|name"; for example, code 001 and name Main give "001|Main".
                ' iniTranPar later splits on "|" to recover the name.
                Row.Item("DispName") = clsComm.xFormat(DTDB.Rows(i).Item(1), clsComm.iDataFormat.iString) & "|" & clsComm.xFormat(DTDB.Rows(i).Item(2), clsComm.iDataFormat.iString)
                DT.Rows.Add(Row)
            End If
        Next
        Return DT
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dTmp
    End Function

    ''' <summary>
    ''' Connects to master with the same server or IP/instance/port choice and asks xSQL_FindDB for
    ''' databases that hold cp_CompanyBook. OnLoadTree reads element 0 as a DataTable whose first
    ''' column holds the database names. An empty server box returns an empty list without a
    ''' message.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrHandle
        Dim Array As New ArrayList
        Dim arrtmp As ArrayList = Array
        If cobServer.Text = "" Then Return arrtmp
        Dim ConnectionString As String

        If bolConWithServer Then
            ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = ConnectionString
        Array = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "cp_CompanyBook")
        If Array.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return Array
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return arrtmp
    End Function

    ''' <summary>
    ''' The incoming arguments are ignored. The base is first reset with (0, 0), and then receives
    ''' the first and last year returned by the query. Because the years are distinct and sorted,
    ''' those are the minimum and maximum; for example, rows 2007, 2008 and 2009 pass (2007, 2009).
    ''' The query needs m_sConn and ID, so OnLoadTreeItem or iniTranPar must have run first.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle
        Dim SelectString As String = ""
        Dim DTYear As DataTable

        SelectString = "SELECT    distinct l.Year"
        SelectString += " FROM    CP_AllOrg AS b"
        SelectString += " INNER JOIN CP_PeriodSet_H AS p ON b.PeriodSetID = p.ID"
        SelectString += " CROSS JOIN CP_PeriodSet_l AS l"
        ' AND binds before OR. A period line therefore qualifies when it belongs to the org's
        ' period set, or when its ID is -1; both cases still require p.ID > 0.
        SelectString += " WHERE ((p.ID > 0) AND (p.ID = l.ID) OR"
        SelectString += " (p.ID > 0) AND (l.ID = - 1))"
        SelectString += " and   b.OrgID ='" & ID & "' and l.Year<>-1"
        SelectString += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SelectString
        DTYear = mFormInfo.MyP8Client.GetDataTable

        Dim iBegYear As Integer
        Dim iLastYear As Integer
        If IsNothing(DTYear) OrElse DTYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iBegYear = DTYear.Rows(0).Item(0)
            iLastYear = DTYear.Rows(DTYear.Rows.Count - 1).Item(0)
        End If

        ' When no years were found, both locals are still 0, so the base receives (0, 0) again.
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Loads the two-digit period numbers for the year held in mFormInfo.iBegYear. The base is
    ''' reset with Nothing first, and the method returns early when that year is 0. Each value is
    ''' the right two characters of PeriodYearMonth; for example, 200803 gives "03". Because every
    ''' value has two digits, sorting them as strings keeps 10 after 09.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHandle
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer = mFormInfo.iBegYear
        Dim arr As New ArrayList
        If iYear = 0 Then Exit Function

        Dim CommandText As String = "SELECT     RIGHT (l.PeriodYearMonth,2)"
        CommandText += " FROM  CP_AllOrg AS b"
        CommandText += " INNER JOIN CP_PeriodSet_H AS p ON b.PeriodSetID = p.ID CROSS JOIN"
        CommandText += " CP_PeriodSet_l AS l "
        CommandText += " WHERE    ( (p.ID > 0) AND (p.ID = l.ID) "
        CommandText += " OR  (p.ID > 0) AND (l.ID = - 1))"
        CommandText += " and l.Year=" & iYear & " and b.OrgID =" & ID
        CommandText += " Order by 1"

        mFormInfo.MyP8Client.CommandText = CommandText
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim DTPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(DTPeriod) OrElse DTPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            Dim i As Integer
            For i = 0 To DTPeriod.Rows.Count - 1
                arr.Add(DTPeriod.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per database found by OnLoadDB and, under each, one node per
    ''' ledger from OnLoadAcct. A database node's Tag is the database name. A ledger node's Tag is
    ''' its AcctData row and its text is DispName. Databases without ledgers stay as childless
    ''' nodes, and the base then selects the first ledger.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object) '得到帐套,e.g NULL结果集
        On Error GoTo ErrHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim DTAcctData As DataTable
        Dim arr As ArrayList = OnLoadDB()
        If arr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' xSQL_FindDB's first list element is expected to be a DataTable of database names in
        ' column 0.
        Dim dtDB As DataTable = arr(0)
        If dtDB.Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
            Exit Sub
        End If
        For i As Integer = 0 To dtDB.Rows.Count - 1
            Dim DBnode As TreeNode = TVItems.Nodes.Add(dtDB.Rows(i).Item(0))
            DBnode.Tag = dtDB.Rows(i).Item(0)
            ' OnLoadAcct builds its connection from mDBName, so it must be set before the call.
            ' OnLoadTreeItem and iniTranPar set it again from the ledger node's parent.
            mDBName = dtDB.Rows(i).Item(0)
            DTAcctData = OnLoadAcct()
            ' A database without ledgers gets no children and is not expanded; the loop simply
            ' continues.
            If IsNothing(DTAcctData) OrElse DTAcctData.Rows.Count = 0 Then
            Else
                DTAcctData.TableName = "AcctData"
                Dim AcctNode As TreeNode
                For ii As Integer = 0 To DTAcctData.Rows.Count - 1
                    ' Column 5 is DispName, the "code|name" text built in OnLoadAcct.
                    AcctNode = DBnode.Nodes.Add(DTAcctData.Rows(ii).Item(5))
                    AcctNode.Tag = DTAcctData.Rows(ii)
                Next
                DBnode.Expand()
            End If
        Next
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    '选择帐套节点
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim sTmp As String = ""
        ' Only ledger nodes, whose Tag is a DataRow, are handled; clicking a database node, whose
        ' Tag is a string, does nothing. Years must load before periods, because OnLoadPeriod
        ' reads the start year the year load just produced.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ID = vAcct.Item(0)
            txtCustName.Text = e.Text
            mDBName = CStr(e.Parent.Tag)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. The parameter is untyped, so it is late bound and works for both
    ''' the TreeView and a TreeNode, since each has Nodes. A checked leaf whose Tag is a DataRow is
    ''' exported through iniTranPar. Every other node is descended into, so a checked database node
    ''' only matters through its own checked ledgers.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean '处理子节点
        Dim tmp As TreeNode
        For Each tmp In e.Nodes
            ' AndAlso short-circuits, so Tag.GetType is only reached for checked nodes with no
            ' children. A checked, childless database node has a string Tag, falls to the Else
            ' branch and recurses into an empty collection.
            If tmp.Checked AndAlso tmp.Nodes.Count = 0 AndAlso tmp.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tmp)
            Else
                Call GetNode(tmp)
            End If
        Next

    End Function

    ''' <summary>
    ''' Sets up the same per-ledger state as OnLoadTreeItem (ID, mDBName, m_sConn and the client's
    ''' connection) and also sCompanyName, then runs one base OnTranBatch. As a result, each checked
    ''' ledger is exported with its own ID and database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ID = vAcct.Item(0)
        If InStr(e.Text, "|") > 0 Then
            ' Only the second "|" segment is kept: "001|Main Co" gives "Main Co", and "001|A|B"
            ' gives "A". Text without "|" is used whole after trimming.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        mDBName = CStr(e.Parent.Tag)

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Returns without doing anything when OnCheckInput fails. Otherwise it creates the progress
    ''' object, shares it through mFormInfo.TranPgr, and sets its step count before walking the
    ''' tree, because the exports add steps to pAvi. OnTranBatchOK is called once, after every
    ''' checked ledger has been processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '处理选定的节点数据并转换

        If Not OnCheckInput() Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim oProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(oProStep.OnGetSetp)

        Call GetNode(TVItems)

        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Writes the main definition file with the period count EndPeriod - BegPeriod + 1; for
    ''' example, periods 1 to 12 give 12. It then runs each selected export in order: periods,
    ''' project types, projects, accounts, balances, vouchers. If the definition file or any export
    ''' fails, the method returns False before OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim iStep As Long
        Dim lPeriods As Long
        Dim iSpace As Integer

        Dim bolSucc As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 7


        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0) Then

        Else
            pAvi.xAddStep() '1

            ' When the financial option is not among the requested export info, no data files are
            ' written; OnExportOK still runs and the method returns True.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                    If Not OnTranPeriod() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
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
        End If
    End Function

    ''' <summary>
    ''' Exports one row per period of CurYear: the two-digit period number, the start date and the
    ''' end date. The row source is the same period-set join used by OnLoadYear. If the user stopped
    ''' the progress after the file was written, the method returns False and no step is added.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim CommandText As String = ""

        OnTranPeriod = False

        CommandText = "SELECT  RIGHT (l.PeriodYearMonth,2),l.StartDate, l.EndDate "
        CommandText += " FROM   CP_AllOrg AS b INNER JOIN"
        CommandText += " CP_PeriodSet_H AS p ON b.PeriodSetID = p.ID"
        CommandText += " CROSS JOIN CP_PeriodSet_l AS l "
        CommandText += " WHERE ( (p.ID > 0) AND (p.ID = l.ID)"
        CommandText += "  OR (p.ID > 0) AND (l.ID = - 1))"
        CommandText += " and l.Year=" & CurYear & " and b.OrgID ='" & ID & "'"
        CommandText += " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, CommandText, pAvi, False, 1) Then

        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    ''' <summary>
    ''' Each part selects DISTINCT constants from a category table. It yields one row when the table
    ''' has any rows and none when it is empty, so a category appears only if it has data. The seven
    ''' parts line up with iMaxProjectCount = 7, and UNION with order by 1,2 sorts the rows by
    ''' category code.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim CommandText As String = ""
        OnTranProjectType = False
        ' This is also set in OnMyTranProc, so the Project, Account, GLBalance and GLVoucher
        ' exports get 7 even if this export is skipped.
        iMaxProjectCount = 7
        CommandText = "Select distinct 'Materials','物料核算'  from  CP_Materials"
        CommandText += " Union"
        CommandText += " Select distinct 'WareHouse','仓库核算'  from  CP_WareHouse"
        CommandText += " Union"
        CommandText += " Select distinct 'Employee','人员核算'  from  CP_Employee"
        CommandText += " Union"
        CommandText += " Select distinct 'Dealer','供应商核算'  from  CP_Dealer"
        CommandText += " Union"
        CommandText += " Select distinct 'Org_Administrative','部门核算'  from  CP_Org_Administrative"
        CommandText += " Union"
        CommandText += " Select distinct 'Project','项目核算'  from  CP_Project"
        CommandText += " Union"
        CommandText += " Select distinct 'gxxn','高新项目核算'  from  CP_gxxn"
        CommandText += " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, CommandText, pAvi, False, 1) Then

        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    ''' <summary>
    ''' Lists every item of the seven category tables except id '-1' as: category code, id, name,
    ''' parent id, level, leaf flag. The leaf flag counts rows whose parent is this item and gives 1
    ''' when there are none. For example, an item with two children gets 0, and each child without
    ''' children of its own gets 1.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim CommandText As String = ""
        OnTranProject = False

        CommandText = "Select 'Materials'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        ' COUNT returns an integer, so the comparison with '0' relies on SQL Server converting the
        ' string to a number.
        CommandText += ",(Select case when  COUNT(1)='0' then 1 else 0 end  from cp_Materials c where c.parentid =p.ID) "
        CommandText += " from   cp_Materials p where ID<>'-1' "
        CommandText += " union"
        CommandText += " Select 'WareHouse'"
        CommandText += ",id,Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        CommandText += ",(Select case when  COUNT(1)='0' then 1 else 0 end  from CP_WareHouse c where c.parentid =p.ID) "
        CommandText += " from   CP_WareHouse p where ID<>'-1' "
        CommandText += " union"
        CommandText += " Select 'Employee'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        CommandText += ",(Select case when  COUNT(1)='0' then 1 else 0 end  from cp_Employee c where c.parentid =p.ID) "
        CommandText += " from    cp_Employee p where ID<>'-1' "
        CommandText += " union"
        CommandText += " Select 'Dealer'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        CommandText += ",(select case when COUNT(*)='0' then 1 else 0 end   from CP_Dealer c where c.ParentID = p.ID)"
        CommandText += " from CP_Dealer p"
        CommandText += " where ID<>'-1'"
        CommandText += " union"
        CommandText += " Select 'Org_Administrative'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        ' This table's level column is ORG_Level, unlike the [Level] column of the other six.
        CommandText += ",ORG_Level"
        CommandText += ",(Select case when COUNT(*)='0' then 1 else 0 end   from CP_Org_Administrative c where c.ParentID = p.ID)"
        CommandText += " from CP_Org_Administrative p"
        CommandText += " where ID<>'-1'"
        CommandText += " union "
        CommandText += " Select 'Project'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        CommandText += ",(Select case when  COUNT(1)='0' then 1 else 0 end  from CP_Project c where c.parentid =p.ID) "
        CommandText += " from   CP_Project p where ID<>'-1' "
        CommandText += " union "
        CommandText += " Select 'gxxn'"
        CommandText += ",id"
        CommandText += ",Name"
        CommandText += ",parentid"
        CommandText += ",[Level]"
        CommandText += ",(Select case when  COUNT(1)='0' then 1 else 0 end  from CP_gxxn c where c.parentid =p.ID) "
        CommandText += " from   CP_gxxn p where ID<>'-1' "
        ' The union output is sorted by category code, then id, then name.
        CommandText += " order by 1,2,3"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, CommandText, pAvi, False, iMaxProjectCount) Then

        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    ''' <summary>
    ''' Exports the chart of accounts linked to this ledger through AccListID: code, name, type and
    ''' direction, then one category name per auxiliary flag that is non-zero, the parent account's
    ''' code, the level, and 1 for NodeType 0. The WHERE filter on C.ID drops accounts with no
    ''' matching company book, so the left join behaves like an inner join.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim CommandText As String = ""
        OnTranAccount = False

        CommandText = " select h.UseCode"
        CommandText += ",h.Name"
        CommandText += ",h.Accounttype"
        CommandText += ",h.Direction"
        CommandText += ",(IsMaterial+IsWarehouse+IsEmployee+IsDealer+IsDepartment+Isitem+IsSD0)/2"
        CommandText += ",case when IsMaterial<>0 then 'Material' else '' end"
        CommandText += ",case when IsWarehouse<>0 then 'Warehouse' else '' end"
        CommandText += ",case when IsEmployee<>0 then 'Employee' else '' end"
        CommandText += ",case when IsDealer<>0 then 'Dealer' else '' end"
        CommandText += ",case when IsDepartment<>0 then 'Org_Administrative' else '' end"
        CommandText += ",case when Isitem<>0 then 'Project' else '' end"
        CommandText += ",case when IsSD0<>0 then 'gxxm' else '' end"
        CommandText += ",(select ah.UseCode  from cp_Account_H ah where ah.ID= h.ParentID )"
        CommandText += ",h.Level "
        CommandText += ",case when h.NodeType =0 then 1 else 0 end"
        CommandText += " from dbo.cp_Account_H h"
        CommandText += " left join cp_CompanyBook c on c.AccListID  =h.AccListID"
        CommandText += " where  C.ID  ='" & ID & "'"
        CommandText += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, CommandText, pAvi, False, iMaxProjectCount) Then

        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function

    ''' <summary>
    ''' The query shape depends on clsFormExpand.OnIsZZGLBal. The first branch exports per-period
    ''' totals for every account in CurYear. The second exports the opening balances of BegPeriod,
    ''' split by auxiliary values. Both read GL_VoucherBalance for this ledger only.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim CommandText As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            CommandText = "Select ah.UseCode "
            CommandText += ",m.PeriodId "
            CommandText += ",SUM(m.nativemoney_c) "
            CommandText += ",SUM(m.nativemoney_e) "
            CommandText += ",SUM(m.NativeMoney_Debit) "
            CommandText += ",SUM(m.NativeMoney_Credit) "
            CommandText += ",SUM(m.Amount_Debit) "
            CommandText += ",SUM(m.Amount_Credit) "
            CommandText += " from cp_Account_H ah"
            CommandText += " left join("
            CommandText += " Select h.UseCode"     '2009.4.15 修改期初字段
            CommandText += ",cast(right(b.PeriodId,2) as integer) as PeriodId"
            CommandText += ",SUM(b.nativemoney_c) as nativemoney_c"
            CommandText += ",SUM(b.nativemoney_e) as nativemoney_e"
            CommandText += ",SUM(b.NativeMoney_Debit) as NativeMoney_Debit"
            CommandText += ",SUM(b.NativeMoney_Credit) as NativeMoney_Credit"
            CommandText += ",SUM(b.Amount_Debit) as Amount_Debit"
            CommandText += ",SUM(b.Amount_Credit) as Amount_Credit"
            CommandText += " from   GL_VoucherBalance b"
            CommandText += " left join cp_CompanyBook c on c.ID =b.CorpID"
            CommandText += " inner join cp_Account_H h on c.AccListID  =h.AccListID  and b.accountid =h.ID "
            ' Only rows whose assproperty contains nothing but slashes are summed, so balances
            ' carrying auxiliary values stay out of this total.
            CommandText += " where left(b.PeriodId,4)=" & CurYear & " and b.CorpID ='" & ID & "' and replace(b.assproperty,'/','')=''"
            CommandText += " group by  b.PeriodId,h.UseCode "
            ' Joining on LIKE code + '%' rolls every detail account into each of its ancestors.
            ' For example, if 100101 has 50 and 100102 has 30 in period 3, then account 1001 gets
            ' 80 for period 3, plus any amount posted to 1001 itself.
            CommandText += " )m on m.UseCode like ah.UseCode +'%'"
            CommandText += " left join cp_CompanyBook c on ah.AccListID =c.AccListID "
            ' Accounts with no balance in any period produce a NULL PeriodId and are left out.
            CommandText += " where c.ID ='" & ID & "' and m.PeriodId is not null"
            CommandText += " group by  m.PeriodId,ah.UseCode"
            CommandText += " order by 1,2"


            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, CommandText, pAvi, False, 1) Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
            End If
        Else
            '' add 2009.3.31
            CommandText = "select h.UseCode"
            CommandText += ",''"
            CommandText += ",''"
            CommandText += ",''"
            CommandText += ",''"
            CommandText += ",''"
            CommandText += ",''"
            CommandText += ",''"
            ' Each value is multiplied by the account's Direction, which sets its sign. The seven
            ' empty columns before it keep this unaggregated row in line with the seven auxiliary
            ' columns of the second SELECT.
            CommandText += ",sum(b.nativemoney_e*h.Direction)" '月初数 
            CommandText += ",sum(b.amount_e *h.Direction) "
            CommandText += " from   GL_VoucherBalance b"
            CommandText += " left join cp_CompanyBook c on c.ID =b.CorpID"
            CommandText += " left join cp_Account_H h on c.AccListID  =h.AccListID  and b.accountid =h.ID "
            ' The period key is the year followed by the two-digit period; for example, 2008 and 3
            ' give 200803.
            CommandText += " where b.PeriodId=" & CurYear & Format(BegPeriod, "00") & ""
            CommandText += " and  b.CorpID ='" & ID & "' "
            CommandText += " and b.nativemoney_e<>0"
            CommandText += " group by h.UseCode"
            CommandText += " Union"
            CommandText += " select h.UseCode "
            ' These expressions cut assproperty at slash positions found with CHARINDEX and remove
            ' the slashes. The result is seven auxiliary columns in the same positions as the
            ' empty columns above.
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,1),charindex('/',assproperty,2)-charindex('/',assproperty,1)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,2),charindex('/',assproperty,3)-charindex('/',assproperty,2)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,3),charindex('/',assproperty,4)-charindex('/',assproperty,3)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,4),charindex('/',assproperty,charindex('/',assproperty,4)+1)-charindex('/',assproperty,4)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,5),charindex('/',assproperty,charindex('/',assproperty,5)+1)-charindex('/',assproperty,5)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,charindex('/',assproperty,5)+1)+1,charindex('/',assproperty,charindex('/',assproperty,6)+1)-charindex('/',assproperty,5)),'/','')"
            CommandText += ",replace(substring(assproperty,charindex('/',assproperty,charindex('/',assproperty,6)+1)+1,charindex('/',assproperty,charindex('/',assproperty,7)+1)-charindex('/',assproperty,6)),'/','')"
            CommandText += ",b.nativemoney_e*h.Direction  "
            CommandText += ",b.amount_e *h.Direction "
            CommandText += " from   GL_VoucherBalance b"
            CommandText += " left join cp_CompanyBook c on c.ID =b.CorpID"
            CommandText += " left join cp_Account_H h on c.AccListID  =h.AccListID  and b.accountid =h.ID "
            CommandText += " where b.PeriodId=" & CurYear & Format(BegPeriod, "00") & "   and  b.CorpID ='" & ID & "' "
            CommandText += "order by 1,2,3,4,5,6,7,8"


            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, CommandText, pAvi, False, iMaxProjectCount) Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            End If
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports one row per voucher detail line in periods BegPeriod to EndPeriod of CurYear, for
    ''' example 200801 to 200803. Each row carries header data, the account code, the seven
    ''' auxiliary IDs with -1 turned into NULL, the summary, the amounts split by direction, and the
    ''' maker's name. The output is sorted by period, voucher type, serial number, account and date.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim CommandText As String = ""
        OnTranGLVoucher = False

        CommandText = "select ''"
        CommandText += ",h.BillDate "
        CommandText += ",right(h.PeriodId,2) "
        CommandText += ",vt.Name "
        CommandText += ",h.SerialNo "
        CommandText += ",h.Attachment  "
        CommandText += ",ah.UseCode"
        CommandText += ",case when d.MaterialId<>-1 then d.MaterialId else NULL end"
        CommandText += ",case when d.Warehouseid<>-1 then d.Warehouseid else NULL end"
        CommandText += ",case when d.employeeid<>-1 then d.employeeid else NULL end"
        CommandText += ",case when d.dealerid <>-1 then d.dealerid else NULL end"
        CommandText += ",case when d.departmentid<>-1 then d.departmentid else NULL end"
        CommandText += ",case when d.projectid <>-1 then d.projectid else NULL end"
        CommandText += ",case when d.SD0Id <>-1 then d.SD0Id else NULL end"
        CommandText += ",d.[resume]"
        ' vdirection 1 puts the amount in the debit column and -1 in the credit column. For
        ' example, 100 with vdirection -1 gives debit 0 and credit 100; any other value gives 0 in
        ' both.
        CommandText += ",case when d.vdirection =1 then d.nativemoney else 0 end"
        CommandText += ",case when d.vdirection =-1 then d.nativemoney else 0 end"
        CommandText += ",case when d.vdirection =1 then d.amount else 0 end "
        CommandText += ",case when d.vdirection =-1 then d.amount else 0 end"
        CommandText += ",o.NAME "
        CommandText += " from GL_VoucherDtl d"
        CommandText += " inner join GL_VoucherHead h on h.BillID =d.BillID "
        CommandText += " left join cp_CompanyBook c on c.ID =h.CorpID"
        CommandText += " left join cp_Account_H ah on c.AccListID  =ah.AccListID  and d.accountid =ah.ID "
        CommandText += " left join CP_VoucherType vt on vt.ID =h.vouchertypeid "
        CommandText += " left join GP_OPERATOR o on o.ID=h.makerid "
        CommandText += " where h.CorpId = " & ID
        CommandText += " and h.PeriodId between " & Format(CurYear, "0000") & Format(BegPeriod, "00") & " and " & Format(CurYear, "0000") & Format(EndPeriod, "00")
        CommandText += " order by 3,4,5,7,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, CommandText, pAvi, False, iMaxProjectCount) Then

        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If

    End Function


    ''' <summary>
    ''' Reports whether the given export file type is in the selected list of mclsExportFileType.
    ''' OnMyTranProc uses it to skip files the user did not select.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs "select field from table" with a separate client on m_sConn. It returns True only when
    ''' Exec returns an empty string; any error jumps to the end, leaving False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_Renamed
        Dim cCheck As New CommLib.P8Client(m_DataBaseType)
        Dim strSql As String
        Dim bytValue As Byte

        fn_Check = False

        strSql = " select " & sField & " from " & sTable

        cCheck.ConnectionString = m_sConn
        cCheck.CommandText = strSql
        If cCheck.Exec = "" Then
            fn_Check = True
        End If

Err_Renamed:
    End Function

    ''' <summary>
    ''' Returns the trimmed table name followed by a space and the alias when one is given; for
    ''' example, ("cp_Account_H", "h") gives "cp_Account_H h". A database type outside the listed
    ''' branches gives an empty name, so only " " plus the alias would be returned.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            fn_TBName = sTableName

        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Same pattern as fn_Check, but selects every column, so the result shows whether the table
    ''' can be queried on m_sConn; an error returns False.
    ''' </summary>
    Private Function xCheck_Table(ByVal sTable As String) As Boolean
        On Error GoTo Err_Renamed
        Dim cCheck As New CommLib.P8Client(m_DataBaseType)
        Dim strSql As String
        Dim bytValue As Byte

        xCheck_Table = False

        strSql = " select * from " & sTable

        cCheck.ConnectionString = m_sConn
        cCheck.CommandText = strSql
        If cCheck.Exec = "" Then
            xCheck_Table = True
        End If

Err_Renamed:
    End Function

End Class
