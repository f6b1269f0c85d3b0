' Exports the financial and inventory data of one Access *.gdb ledger file into the export files
' of the shared export class. The chosen file becomes a single tree node whose tag row carries the
' file path. Selecting that node builds m_sConn, loads the year range and periods, and fills in
' the customer name. A transfer creates the progress bar, walks the tree, and for each checked
' leaf rebinds the shared client to that file and runs the batch. OnMyTranProc writes the define
' file and then each selected export in a fixed order, and every query first resets the shared
' client's ConnectionString to m_sConn.
Imports System.IO
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports SysProg
Imports CommLib.clsDataTypeString
Imports CommLib.DBExpand

Public Class frmWinFiAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' that every query in this form shares, and its iBegYear and eDataBaseType are read back
    ''' later.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the ledger file last loaded into the tree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Tag row of the node last selected or transferred; column 2 holds the database file path.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Created in OnTranProc. Every export step calls xAddStep on it and checks xStoped, so it must
    ''' exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Year and period range of the export. They start from the shared globals, and OnMyTranProc
    ''' reloads them from the same globals before exporting. OnLoadPeriod overwrites CurYear with
    ''' the selected begin year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access and is replaced in OnLoadTree by the type held in mFormInfo; OnLoadDataFile
    ''' stores it in the row's DBType column.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    ''' <summary>
    ''' Selected export categories (financial, inventory); reloaded in OnMyTranProc, where they gate
    ''' the two export groups.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current ledger file. It is rebuilt in OnLoadTreeItem and
    ''' iniTranPar and reapplied to the shared client before each query.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Calls the base with Nothing first, then fills mFormInfo and calls it again. The settings
    ''' limit collection to one local *.gdb file, the Access database type, and the financial and
    ''' inventory export categories.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.gdb"
        mFormInfo.DataFileCaption = "万能数据文件 (*.gdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list, so search finds no ledgers.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Does no work and leaves the result False.
    ''' </summary>
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Exit Function
L0:
    End Function


    ''' <summary>
    ''' Builds the one-row table describing the ledger file. The row holds the fixed code "01", a
    ''' name and display name taken from the file name without extension (shop.gdb gives shop), the
    ''' path in Database, the cobServer text and the current database type. Returns Nothing when the
    ''' file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim r As DataRow

        If Not File.Exists(sFile) Then Exit Function

        dt = New DataTable
        dt.TableName = "AcctData"
        ' Column order matters: OnLoadTree reads DispName by index 5, and the tree handlers read
        ' Database by index 2.
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        ' Typed as the enum, so DBType holds eDataBaseType values rather than text.
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")

        If File.Exists(sFile) Then
            r = dt.NewRow
            r("ZtBh") = "01"
            r("ZtName") = xGetFileNameWOExt(sFile)
            r("Database") = sFile
            r("ServerName") = cobServer.Text
            r("DBType") = m_DataBaseType
            r("DispName") = xGetFileNameWOExt(sFile)
            dt.Rows.Add(r)
        End If

        OnLoadDataFile = dt
    End Function

    ''' <summary>
    ''' Reads the distinct years from AccountYear in ascending order, so the first row is the
    ''' earliest year and the last row is the latest. With three years, the base receives the first
    ''' and the third. With no rows it shows a message and passes 0, 0. The arguments are not used.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim lBegYear As Integer, lEndYear As Integer
        ' The base is called once with 0, 0 before the query, then again with the range that was
        ' found.
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String
        On Error GoTo L0
        sSql = "SELECT distinct intYear"
        sSql = sSql & " From AccountYear "
        sSql = sSql & " order by 1"
        '创建连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            lBegYear = CInt(dt.Rows(0)(0))
            lEndYear = CInt(dt.Rows(dt.Rows.Count - 1)(0))
        End If
        MyBase.OnLoadYear(lBegYear, lEndYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the period numbers of the begin year held in mFormInfo and hands them to the base,
    ''' which is first called with Nothing. Only periods that start on or after the ledger start
    ''' date in Business, or that contain it, are listed. With a start date in the middle of period
    ''' 4, period 4 is kept and periods 1 to 3 are dropped.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim aR As New ArrayList

        ' CurYear follows the selected begin year here; OnMyTranProc later reloads it from
        ' iCurYear.
        CurYear = mFormInfo.iBegYear

        sSql = "select p.bytPeriod"
        sSql = sSql & ",p.strStartDate"
        sSql = sSql & ",p.strEndDate"
        sSql = sSql & " From AccountPeriod as p, Business as b"
        sSql = sSql & " where (p.strStartDate >= b.StrStartDate"
        sSql = sSql & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        ' The year is formatted as an integer and passed through Val, so only a number goes into
        ' the SQL text.
        sSql = sSql & " and p.intYear=" & Val(clsComm.xFormat(CurYear, clsComm.iDataFormat.iInteger))
        sSql = sSql & " order by 1"

        '创建连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To dt.Rows.Count - 1
                aR.Add(dt.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(aR)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the ledger file: one node per row of OnLoadDataFile, with DispName as
    ''' text and the DataRow as tag, then selects the first node. If the file is missing, dt is
    ''' Nothing, so reading dt.Rows raises an error that the handler shows in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        Dim node As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing

        m_sFile = sFile
        dt = OnLoadDataFile(sFile)

        For i As Integer = 0 To dt.Rows.Count - 1
            node = TVItems.Nodes.Add(dt.Rows(i)(5))
            node.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' For a node tagged with a ledger row, points the shared client at that file and reloads years
    ''' and periods. The connection uses the configured account server when bolConWithServer is set,
    ''' otherwise the IP, instance and port typed on the form. iniTranPar repeats the same choice,
    ''' so the two must be kept in step.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                    mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                    txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years are loaded first; OnLoadPeriod then queries the periods of mFormInfo.iBegYear.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

            ' The customer name is the Business user name when one is stored, otherwise the node
            ' text. OnGetOption is queried a second time to fill the box.
            If OnGetOption() = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGetOption()
            End If
        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. e is late-bound, so the same routine takes the TreeView at the
    ''' top and each TreeNode below it. Every checked node without children whose tag is a ledger
    ''' row is transferred through iniTranPar; other nodes are descended into. The result is True
    ''' only at the level where such a node was found, because the results of the recursive calls
    ''' are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim node As TreeNode

        For Each node In e.Nodes

            If node.Checked AndAlso (node.Nodes.Count = 0) AndAlso (node.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If

        Next
    End Function
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' The company name is the trimmed second piece of the text split at '|', or the whole
        ' trimmed text when there is no '|': "01 | ABC" gives "ABC".
        If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(Split(e.Text, "|")(1)) _
        Else sCompanyName = Trim(e.Text)

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        ' The connection is set before OnTranBatch, so the queries that follow run against this
        ' node's ledger.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Runs only when OnCheckInput passes. It creates the double progress bar with time, shares it
    ''' through mFormInfo.TranPgr and sets the step count from clsProStep. It then transfers each
    ''' checked ledger via GetNode and calls OnTranBatchOK once for all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then

        Else
            '=======================================
            pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
            mFormInfo.TranPgr = pAvi
            Dim cls As New p8Form.clsProStep(Me)
            pAvi.xSetProgressStep(cls.OnGetSetp)
            '=======================================
            GetNode(TVItems)

            Call OnTranBatchOK()
        End If
    End Function
    ''' <summary>
    ''' Returns True only when the define file and every selected export succeed. The first failure
    ''' or stop returns False at once, and OnExportOK is then not called. The define file gets the
    ''' period count EndPeriod − BegPeriod + 1, so periods 3 to 5 give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        ' Year, periods, export path and categories are reloaded from the shared globals at the
        ' start of every run.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0) Then Exit Function

        pAvi.xAddStep()
        ' Project types must be exported before projects, accounts, balances and vouchers, because
        ' OnTranProjectType sets iMaxProjectCount, which those exports use for their column
        ' counts.
        ' Customers are the only dimension, so the later exports read one dimension column even
        ' when the project types are not exported.
        iMaxProjectCount = 1
        ' Financial files are written before the inventory file. Within each group, a file is
        ' exported only if CheckExportFile finds its type among the selected file types.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then Exit Function
            End If
        End If

        Call mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Writes the number, start date and end date of each period from BegPeriod to EndPeriod of
    ''' CurYear. Like every export below, it returns False when writing fails or the user stopped
    ''' the progress, and it advances the progress by one step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False

        sSql = "Select bytPeriod"
        sSql = sSql & ",strStartDate"
        sSql = sSql & ",strEndDate"
        sSql = sSql & " from AccountPeriod"
        sSql = sSql & " where bytPeriod between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " and intYear = " & CurYear
        sSql = sSql & " order by bytPeriod"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    ''' <summary>
    ''' Writes the single dimension type 'W' with its label. DISTINCT over Customer yields one row
    ''' when the table has any customer and no row when it is empty.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        OnTranProjectType = False

        iMaxProjectCount = 1

        sSql = "SELECT distinct 'W'"
        sSql = sSql & ",'往来核算' from Customer"
        sSql = sSql & " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Writes every customer as an item of type 'W': code, name, an empty field and two constant 1
    ''' values, ordered by code within the type.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        OnTranProject = False

        sSql = "select 'W',strCustomerCode"
        sSql = sSql & ",strCustomerName,'',1,1"
        sSql = sSql & " from Customer"
        sSql = sSql & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Writes every account with its code, name and type id. It adds a direction of 1 when
    ''' intDirection is 1 and −1 otherwise, a 1/0 customer flag, and the dimension type 'W' only for
    ''' customer accounts. Ordering by code puts each parent such as 1122 before its sub-accounts
    ''' such as 1122-01.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False

        sSql = "SELECT strAccountCode"
        sSql = sSql & ",strAccountName"
        sSql = sSql & ",lngAccountTypeID"
        sSql = sSql & ",iif(intDirection=1,1,-1)"
        sSql = sSql & ",iif(blnIsCustomer,1,0)"
        sSql = sSql & ",iif(blnIsCustomer,'W','')"
        sSql = sSql & " FROM Account"
        sSql = sSql & " Order By strAccountCode"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Chooses one of two balance layouts through OnIsZZGLBal. When it returns True, one query per
    ''' period writes each account's balance before the period and its debit and credit totals
    ''' within it, without a customer column. Otherwise a single query writes only the balance
    ''' before BegPeriod, split by customer.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False

        If OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                '扫描科目表，直接导出
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql = sSql & " FROM ( "
                sSql = sSql & " SELECT p.strAccountCode AS KMDM, "
                sSql = sSql & i & " AS QJ "
                ' The sign factor turns each child's debit minus credit into the parent's balance
                ' side. A debit parent and debit child with debit 500 and credit 200 give 1 × 1 ×
                ' 300 = 300. A credit parent and credit child with debit 100 and credit 400 give 1
                ' × −1 × −300 = 300.
                sSql = sSql & " ,Sum(iif(a.intDirection=p.intDirection,1,-1)*iif(p.intDirection=1,1,-1) * (b.dblPostedDebit - b.dblPostedCredit)) AS QCYE "
                sSql = sSql & " ,Sum(iif(a.intDirection=p.intDirection,1,-1)*iif(p.intDirection=1,1,-1) * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) AS QCSL "
                sSql = sSql & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql = sSql & " FROM (AccountDaily as b"
                sSql = sSql & " Inner Join Account as a on b.lngAccountID = a.lngAccountID)"
                sSql = sSql & " ,Account as p"
                ' Each OnGetStrDate or OnGetEndDate call runs its own query on the shared client
                ' while sSql is still being built. The dates are compared as text, so strDate
                ' values must sort in date order.
                sSql = sSql & " Where b.strDate < '" & OnGetStrDate(CurYear, i) & "'"
                ' Parents are accounts that are not detail accounts, or detail accounts flagged
                ' for customers.
                sSql = sSql & " and (not p.blnIsDetail or (p.blnIsDetail and p.blnIsCustomer))"
                ' A parent matches by its code plus '-': p = 1122 matches 1122-01 and 1122-01-03,
                ' but not 1122 itself or 11220.
                sSql = sSql & " and a.strAccountCode Like p.strAccountCode + '-%'"
                sSql = sSql & " Group By p.strAccountCode"
                sSql = sSql & " UNION ALL "
                sSql = sSql & " select a.strAccountCode as KMDM, "
                sSql = sSql & i & " AS QJ "
                sSql = sSql & ",Sum(iif(a.intDirection=1,1,-1) * (b.dblPostedDebit - b.dblPostedCredit)) as QCYE"
                sSql = sSql & ",Sum(iif(a.intDirection=1,1,-1) * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as QCSL"
                sSql = sSql & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql = sSql & " FROM ((AccountDaily as b"
                sSql = sSql & " Inner Join Account as a on b.lngAccountID=a.lngAccountID)"
                sSql = sSql & " Left Join Customer as c on b.lngCustomerID=c.lngCustomerID)"
                sSql = sSql & " Where b.strDate < '" & OnGetStrDate(CurYear, i) & "'"
                sSql = sSql & " Group By a.strAccountCode "
                sSql = sSql & " UNION ALL "
                sSql = sSql & " SELECT p.strAccountCode AS KMDM, "
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,0 AS QCYE "
                sSql = sSql & " ,0 AS QCSL "
                sSql = sSql & " ,sum(b.dblPostedDebit) AS JFLJJE ,sum(b.dblPostedCredit) AS DFLJJE "
                sSql = sSql & " ,sum(b.dblQuantityPostedDebit) AS JFLJSL ,sum(b.dblQuantityPostedCredit) AS DFLJSL "
                sSql = sSql & " FROM (AccountDaily as b"
                sSql = sSql & " Inner Join Account as a on b.lngAccountID = a.lngAccountID)"
                sSql = sSql & " ,Account as p"
                ' Movements take postings from the period's start date through its end date
                ' inclusive. Amounts and quantities are raw debit and credit totals, without the
                ' sign factor.
                sSql = sSql & " Where b.strDate >= '" & OnGetStrDate(CurYear, i) & "'"
                sSql = sSql & " and b.strDate <= '" & OnGetEndDate(CurYear, i) & "'"
                sSql = sSql & " and (not p.blnIsDetail or (p.blnIsDetail and p.blnIsCustomer))"
                sSql = sSql & " and a.strAccountCode Like p.strAccountCode + '-%'"
                sSql = sSql & " Group By p.strAccountCode"
                sSql = sSql & " UNION ALL "
                sSql = sSql & " select a.strAccountCode as KMDM, "
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,0 AS QCYE "
                sSql = sSql & " ,0 AS QCSL "
                sSql = sSql & " ,sum(b.dblPostedDebit) AS JFLJJE ,sum(b.dblPostedCredit) AS DFLJJE "
                sSql = sSql & " ,sum(b.dblQuantityPostedDebit) AS JFLJSL ,sum(b.dblQuantityPostedCredit) AS DFLJSL "
                sSql = sSql & " FROM ((AccountDaily as b"
                sSql = sSql & " Inner Join Account as a on b.lngAccountID=a.lngAccountID)"
                sSql = sSql & " Left Join Customer as c on b.lngCustomerID=c.lngCustomerID)"
                sSql = sSql & " Where b.strDate >= '" & OnGetStrDate(CurYear, i) & "'"
                sSql = sSql & " and b.strDate <= '" & OnGetEndDate(CurYear, i) & "'"
                sSql = sSql & " Group By a.strAccountCode "
                sSql = sSql & " )V "
                sSql = sSql & " GROUP BY V.KMDM"
                sSql = sSql & " order by 1,2"
                ' The flag after pAvi is False for the first period and True for every later one,
                ' so only the first call for this file differs. The progress advances once, after
                ' all periods.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If

                If pAvi.xStoped Then Exit Function
            Next i
            pAvi.xAddStep()
        Else
            ' One NULL is added per dimension column so the parent part has as many columns as the
            ' customer part. With iMaxProjectCount = 1, both give account, customer, amount and
            ' quantity.
            sSql = "select p.strAccountCode"
            For i As Integer = 1 To iMaxProjectCount
                sSql = sSql & ",NULL"
            Next
            sSql = sSql & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*iif(p.intDirection=1,1,-1) * (b.dblPostedDebit - b.dblPostedCredit)) as fAmt"
            sSql = sSql & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*iif(p.intDirection=1,1,-1) * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as fQty"
            sSql = sSql & " FROM (AccountDaily b"
            sSql = sSql & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            sSql = sSql & " ,Account as p"
            sSql = sSql & " Where b.strDate < '" & OnGetStrDate(CurYear, BegPeriod) & "'"
            ' As in the per-period branch, a parent matches only its sub-accounts; its own amounts
            ' come from the next part.
            sSql = sSql & " and a.strAccountCode Like p.strAccountCode + '-%'"
            sSql = sSql & " Group By p.strAccountCode"
            sSql = sSql & " Union All"
            sSql = sSql & " select a.strAccountCode as fAcctCode"
            ' Grouping by account and customer code gives customer accounts one row per customer.
            ' Postings without a customer join to no Customer row and share one row with a NULL
            ' code.
            sSql = sSql & ",c.strCustomerCode as fCustCode"
            sSql = sSql & ",Sum(iif(a.intDirection=1,1,-1) * (b.dblPostedDebit - b.dblPostedCredit)) as fAmt"
            sSql = sSql & ",Sum(iif(a.intDirection=1,1,-1) * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as fQty"
            sSql = sSql & " FROM ((AccountDaily as b"
            sSql = sSql & " Inner Join Account as a on b.lngAccountID=a.lngAccountID)"
            sSql = sSql & " Left Join Customer as c on b.lngCustomerID=c.lngCustomerID)"
            sSql = sSql & " Where b.strDate < '" & OnGetStrDate(CurYear, BegPeriod) & "'"
            sSql = sSql & " Group By a.strAccountCode, c.strCustomerCode"
            sSql = sSql & " ORDER BY 1, 2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Writes one row per line of every non-void voucher of CurYear in the period range. Rows are
    ''' ordered by voucher id and line, so each voucher's lines stay together. Customer code and
    ''' operator name come from left joins and are NULL when absent. Voucher type and account use
    ''' inner joins, so a line without a matching type or account is left out.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False

        sSql = "SELECT v.lngVoucherID"
        sSql = sSql & ",v.strDate"
        sSql = sSql & ",v.bytPeriod"
        sSql = sSql & ",t.strVoucherTypeName"
        sSql = sSql & ",v.intVoucherNO"
        sSql = sSql & ",v.intNumber"
        sSql = sSql & ",a.strAccountCode"
        sSql = sSql & ",k.strCustomerCode"
        sSql = sSql & ",b.strRemark"
        ' The line amount goes to the debit column when intDirection is 1 and to the credit column
        ' otherwise: a line of direction 2 and amount 80 gives 0 and 80. Quantities split the same
        ' way.
        sSql = sSql & ",iif(b.intDirection=1,b.dblAmount,0)"
        sSql = sSql & ",iif(b.intDirection=1,0,b.dblAmount)"
        sSql = sSql & ",iif(b.intDirection=1,b.dblQuantity,0)"
        sSql = sSql & ",iif(b.intDirection=1,0,b.dblQuantity)"
        sSql = sSql & ",E.strEmployeeName"
        sSql = sSql & " FROM (((((Voucher as v"
        sSql = sSql & " Inner Join VoucherDetail as b on v.lngvoucherid = b.lngvoucherid)"
        sSql = sSql & " Inner Join VoucherType as t on v.lngvouchertypeid = t.lngvouchertypeid)"
        sSql = sSql & " Inner Join Account as a on b.lngaccountid = a.lngaccountid)"
        sSql = sSql & " Left  Join Customer as k on b.lngCustomerID = k.lngCustomerID)"
        sSql = sSql & " Left  Join Employee as E on v.lngOperatorID = E.lngEmployeeID)"
        sSql = sSql & " Where v.intYear=" & CurYear
        sSql = sSql & " And v.bytPeriod between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " and Not v.blnIsVoid"
        sSql = sSql & " order by v.lngVoucherID,b.lngRowID"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Writes, for each item and month of CurYear from BegPeriod to EndPeriod, the receipt and
    ''' issue quantity and amount plus an opening quantity and amount. Subquery w sums the movements
    ''' by item and month. Subquery v sums all movements of earlier years per item, as receipts
    ''' minus issues. The left join keeps items with no earlier movements, whose opening values are
    ''' then NULL, and every month of one item carries the same v figures.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sSql As String = ""
        OnTranICBal = False

        sSql = ""
        ' Columns are period, item code, opening quantity and amount, four zeros, receipt quantity
        ' and amount, issue quantity and amount, and eight zeros.
        sSql = sSql & " SELECT  w.会计期间 "
        sSql = sSql & ", w.存货代码 "
        sSql = sSql & ", v.期初数量 "
        sSql = sSql & ", v.期初金额 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", w.本期收入数量 "
        sSql = sSql & ", w.本期收入金额 "
        sSql = sSql & ", w.本期发出数量 "
        sSql = sSql & ", w.本期发出金额 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & ", 0 "
        sSql = sSql & " FROM  ( "
        ' Periods here are calendar months of strDate, not rows of AccountPeriod. An item or month
        ' with no movements produces no row.
        sSql = sSql & " select month(a.strDate) as 会计期间,b.strItemCode as 存货代码 "
        sSql = sSql & ", sum(dblSRQ) as 本期收入数量,sum(dblSRA) as 本期收入金额,SUM(dblZCQ) as 本期发出数量,sum(dblZCA) as 本期发出金额 "
        sSql = sSql & " FROM  ( "
        ' ItemDaily2 supplies most receipt and issue fields, ItemDaily1 the borrow purchase, lend
        ' sale and stage sale fields, and EntrustInToOutQuery issues only.
        sSql = sSql & " SELECT ItemDaily2.lngItemID, ItemDaily2.strDate, "
        ' Purchase quantity and amount from ItemDaily2 count only for items whose blnIsBorrow is
        ' false.
        sSql = sSql & " IIF(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseQuantity,0)+0+ItemDaily2.dblEntrustInQuantity+ItemDaily2.dblInQuantity+ItemDaily2.dblCheckUpQuantity AS dblSRQ,  "
        ' For cost method '6' the amount is quantity × dblPlanPrice, and for '7' it is quantity ×
        ' dblRetainPrice. Any other method uses the recorded amounts. With method '6', a plan
        ' price of 2.5 and 10 received, dblSRA is 25.
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*(iif(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseQuantity,0)+0+ItemDaily2.dblEntrustInQuantity+ItemDaily2.dblInQuantity+ItemDaily2.dblCheckUpQuantity), iif(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseAmount+ItemDaily2.dblPurchaseExpense,0) +0+ItemDaily2.dblEntrustInAmount+ItemDaily2.dblEntrustExpense+ItemDaily2.dblInAmount+ItemDaily2.dblCostInAmount+ItemDaily2.dblCheckUpAmount) AS dblSRA, "
        sSql = sSql & " ItemDaily2.dblSaleQuantity+0+0+0+ItemDaily2.dblOutQuantity+ItemDaily2.dblCheckDownQuantity AS dblZCQ,  "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*(ItemDaily2.dblSaleQuantity+0+0+0+ItemDaily2.dblOutQuantity+ItemDaily2.dblCheckDownQuantity ),(ItemDaily2.dblSaleCost+0+0+0+ItemDaily2.dblOutAmount+ItemDaily2.dblCheckDownAmount+(ItemDaily2.dblCostAdj+ItemDaily2.dblCostCostAdj))) AS dblZCA "
        sSql = sSql & " FROM (ItemDaily2 INNER JOIN Item ON ItemDaily2.lngItemID = Item.lngItemID) "
        sSql = sSql & " INNER JOIN ItemNature ON Item.lngItemNatureID=ItemNature.lngItemNatureID "
        sSql = sSql & " union all "
        sSql = sSql & " SELECT ItemDaily1.lngItemID, ItemDaily1.strDate,  "
        sSql = sSql & " ItemDaily1.dblBorrowPurchaseQuantity AS dblSRQ,  "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))* ItemDaily1.dblBorrowPurchaseQuantity, ItemDaily1.dblBorrowPurchaseAmount) AS dblSRA, "
        sSql = sSql & " ItemDaily1.dblLendSaleQuantity+ItemDaily1.dblStageSaleQuantity  AS dblZCQ, "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*( ItemDaily1.dblLendSaleQuantity+ItemDaily1.dblStageSaleQuantity),(ItemDaily1.dblLendSaleCost+ItemDaily1.dblStageSaleCost)) AS dblZCA "
        sSql = sSql & " FROM (ItemDaily1 INNER JOIN Item ON ItemDaily1.lngItemID = Item.lngItemID) INNER JOIN ItemNature ON Item.lngItemNatureID=ItemNature.lngItemNatureID "
        sSql = sSql & " union all "
        sSql = sSql & " SELECT EntrustInToOutQuery.lngItemID, EntrustInToOutQuery.EIOstrDate, "
        sSql = sSql & " 0 AS dblSRQ, 0 AS dblSRA, "
        sSql = sSql & " EntrustInToOutQuery.EIOQ2   AS dblZCQ, "
        sSql = sSql & " EntrustInToOutQuery.EIOA2   AS dblZCA  "
        sSql = sSql & " FROM  EntrustInToOutQuery "
        sSql = sSql & " )a,Item b "
        sSql = sSql & " where year(a.strDate)=" & CurYear
        sSql = sSql & " and   month(a.strDate) between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " and a.lngItemID =b.lngItemID "
        sSql = sSql & " group by b.strItemCode,month(a.strDate) "
        sSql = sSql & " ) w "
        sSql = sSql & " left join "
        sSql = sSql & " ( "

        sSql = sSql & " select b.strItemCode as 存货代码,(sum(dblSRQ) - SUM(dblZCQ))  as 期初数量,(sum(dblSRA) - sum(dblZCA)) as 期初金额 "
        sSql = sSql & " from ( "
        sSql = sSql & " SELECT ItemDaily2.lngItemID, ItemDaily2.strDate,"
        sSql = sSql & " IIF(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseQuantity,0)+0+ItemDaily2.dblEntrustInQuantity+ItemDaily2.dblInQuantity+ItemDaily2.dblCheckUpQuantity AS dblSRQ, "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*(iif(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseQuantity,0)+0+ItemDaily2.dblEntrustInQuantity+ItemDaily2.dblInQuantity+ItemDaily2.dblCheckUpQuantity), iif(Item.blnIsBorrow=false,ItemDaily2.dblPurchaseAmount+ItemDaily2.dblPurchaseExpense,0) +0+ItemDaily2.dblEntrustInAmount+ItemDaily2.dblEntrustExpense+ItemDaily2.dblInAmount+ItemDaily2.dblCostInAmount+ItemDaily2.dblCheckUpAmount) AS dblSRA, "
        sSql = sSql & " ItemDaily2.dblSaleQuantity+0+0+0+ItemDaily2.dblOutQuantity+ItemDaily2.dblCheckDownQuantity AS dblZCQ, "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*(ItemDaily2.dblSaleQuantity+0+0+0+ItemDaily2.dblOutQuantity+ItemDaily2.dblCheckDownQuantity ),(ItemDaily2.dblSaleCost+0+0+0+ItemDaily2.dblOutAmount+ItemDaily2.dblCheckDownAmount+(ItemDaily2.dblCostAdj+ItemDaily2.dblCostCostAdj))) AS dblZCA "
        sSql = sSql & " FROM (ItemDaily2 INNER JOIN Item ON ItemDaily2.lngItemID = Item.lngItemID) "
        sSql = sSql & " INNER JOIN ItemNature ON Item.lngItemNatureID=ItemNature.lngItemNatureID "
        sSql = sSql & " union all"
        sSql = sSql & " SELECT ItemDaily1.lngItemID, ItemDaily1.strDate, "
        sSql = sSql & " ItemDaily1.dblBorrowPurchaseQuantity AS dblSRQ,  "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))* ItemDaily1.dblBorrowPurchaseQuantity, ItemDaily1.dblBorrowPurchaseAmount) AS dblSRA, "
        sSql = sSql & " ItemDaily1.dblLendSaleQuantity+ItemDaily1.dblStageSaleQuantity  AS dblZCQ, "
        sSql = sSql & " IIF(ItemNature.strCostMethod   in ('6','7'),IIF(ItemNature.strCostMethod='6', Item.dblPlanPrice, IIF(ItemNature.strCostMethod='7',Item.dblRetainPrice,0))*( ItemDaily1.dblLendSaleQuantity+ItemDaily1.dblStageSaleQuantity),(ItemDaily1.dblLendSaleCost+ItemDaily1.dblStageSaleCost)) AS dblZCA "
        sSql = sSql & " FROM (ItemDaily1 INNER JOIN Item ON ItemDaily1.lngItemID = Item.lngItemID) INNER JOIN ItemNature ON Item.lngItemNatureID=ItemNature.lngItemNatureID "
        sSql = sSql & " union all "
        sSql = sSql & " SELECT EntrustInToOutQuery.lngItemID, EntrustInToOutQuery.EIOstrDate, "
        sSql = sSql & " 0 AS dblSRQ, 0 AS dblSRA, "
        sSql = sSql & " EntrustInToOutQuery.EIOQ2   AS dblZCQ, "
        sSql = sSql & " EntrustInToOutQuery.EIOA2   AS dblZCA  "
        sSql = sSql & " FROM  EntrustInToOutQuery "
        sSql = sSql & "  )a,Item b "
        ' Only years before CurYear count here, so movements earlier in the current year are not
        ' included in the opening figures.
        sSql = sSql & " where year(a.strDate) < " & CurYear & "  and a.lngItemID =b.lngItemID  group by b.strItemCode "
        sSql = sSql & "  ) v  "
        sSql = sSql & " on  w.存货代码=v.存货代码  "
        sSql = sSql & " ORDER BY 1,2"


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of selected export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns the first strUserName in Business, or an empty string when the query gives no table
    ''' or no rows.
    ''' </summary>
    Private Function OnGetOption() As String
        '创建连接
        Dim sSql As String = "select strUserName from Business"
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = xFormat(dt.Rows(0)(0))
        End If
    End Function

    ''' <summary>
    ''' Returns the start date text of the given period of the year. It applies the same
    ''' ledger-start filter as OnLoadPeriod, so a period wholly before the ledger start has no row
    ''' and gives an empty string. Both arguments are strings, so the integer year and period passed
    ''' in are converted, and the period goes into the SQL unquoted.
    ''' </summary>
    Private Function OnGetStrDate(ByVal sYear As String, ByVal sPeriod As String) As String
        '创建连接
        Dim sSql As String = "select p.strStartDate"
        sSql = sSql & " From AccountPeriod as p, Business as b"
        sSql = sSql & " where (p.strStartDate >= b.StrStartDate"
        sSql = sSql & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        sSql = sSql & " and p.intYear =" & Val(clsComm.xFormat(sYear, clsComm.iDataFormat.iInteger))
        sSql = sSql & " and p.bytPeriod =" & sPeriod
        sSql = sSql & " order by 1"

        ' This replaces the shared client's connection and command. Callers keep their own SQL in
        ' sSql and pass it to the export call afterwards, so the replacement does not disturb
        ' them.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            OnGetStrDate = ""
        Else
            OnGetStrDate = xFormat(dt.Rows(0)(0))
        End If
    End Function

    ''' <summary>
    ''' Returns the end date text of the period the same way OnGetStrDate returns its start.
    ''' OnTranGLBal uses it as the inclusive upper bound of a period's movements.
    ''' </summary>
    Private Function OnGetEndDate(ByVal sYear As String, ByVal sPeriod As String) As String
        '创建连接
        Dim sSql As String = "select p.strEndDate"
        sSql = sSql & " From AccountPeriod as p, Business as b"
        sSql = sSql & " where (p.strStartDate >= b.StrStartDate"
        sSql = sSql & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        sSql = sSql & " and p.intYear =" & Val(clsComm.xFormat(sYear, clsComm.iDataFormat.iInteger))
        sSql = sSql & " and p.bytPeriod =" & sPeriod
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            OnGetEndDate = ""
        Else
            OnGetEndDate = xFormat(dt.Rows(0)(0))
        End If
    End Function
End Class
