' Lists the stores kept in the doc_shop table of each SQL Server database and exports ledger and
' inventory data for the stores the user checks. OnLoadTree builds the tree: one parent node per
' database and one child node per active store, each child tagged with its doc_shop row.
' OnLoadTreeItem prepares the selected store and loads its years and periods. OnTranProc creates
' the progress bar and walks the tree through GetNode, and iniTranPar points the shared client at
' each checked store's database before the base class's OnTranBatch runs. OnMyTranProc then writes
' the define file and one file per selected type. The steps share vAcct, sDBName, m_sConn, the
' year and period fields, and pAvi, so each step reads whatever the previous step left in them.
Imports System.Data.SqlClient
Imports CommLib
Imports CommLib.clsExportTran
Imports SysProg
Imports p8Form
Public Class frmGspYYGLSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' The settings object passed to the base in OnP8Start. Its MyP8Client runs every query in the
    ''' form, and its ConnectionString is reassigned many times, so the method that set it last
    ''' decides which database the next query reads.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' The doc_shop row of the store being loaded or exported. Column 0 is the store ID that every
    ''' store-filtered query splices in; iniTranPar and OnLoadTreeItem set it.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' The single entry OnTranTableProc hands to the base in place of the database list it
    ''' receives.
    ''' </summary>
    Dim m_sFile As String
    ''' <summary>
    ''' Progress object created in OnTranProc. Every OnTran* step reads xStoped and calls xAddStep
    ''' on it, so the export steps need OnTranProc to have run first.
    ''' </summary>
    Dim pAvi As clsProgress
    ''' <summary>
    ''' Export year. OnMyTranProc copies it from iCurYear, and OnLoadPeriod overwrites it with
    ''' mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer
    ''' <summary>
    ''' First and last months of the export range, inclusive. They drive the per-month loops in the
    ''' ledger and inventory queries.
    ''' </summary>
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    ''' <summary>
    ''' Export categories. OnMyTranProc checks this list for the finance and inventory categories to
    ''' decide which group of steps runs.
    ''' </summary>
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Set to SQL Server in OnP8Start. Connection strings are built from mFormInfo.eDataBaseType
    ''' rather than from this field.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Connection string for one database. OnLoadTree rebuilds it for every database it lists, so
    ''' after loading it points at the last database until a store node is selected or exported.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the count argument to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Database name taken from a parent node's Tag. OnLoadAcct returns Nothing while it is empty.
    ''' </summary>
    Dim sDBName As String
    ''' <summary>
    ''' Store ID copied from vAcct(0). fn_TBName appends it to table names.
    ''' </summary>
    Dim mAcct As String
    Private colParent As String
    Private strCATEGORY As String
    Private dictData

    Public Sub New()
        '该调用是 Windows 窗体设计器所必需的。
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Calls the base twice: first with Nothing, then again once mFormInfo holds the collect type,
    ''' the allowed export categories and the allowed database types.
    ''' </summary>
    Public Overrides OverLoads Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Offers the inventory category alone.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        ' SQL Server is the single database type offered; OnLoadDB and the store queries use SQL
        ' Server syntax such as convert and year().
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.Onp8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Performs no search. The function returns Nothing because nothing is ever assigned to its
    ''' result.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err_
Err_:
    End Function

    ''' <summary>
    ''' Reports that automatic search is not supported by this form.
    ''' </summary>
    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Ignores the incoming database list and passes the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim strArr As New ArrayList
        strArr.Add(m_sFile)
        MyBase.Ontrantableproc(strArr, v)
    End Sub

    ''' <summary>
    ''' Export entry point. It validates the input, sets up the progress bar, exports every checked
    ''' store through GetNode, then tells the base the batch is finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        ' When validation fails, the method leaves before pAvi is created, so none of the export
        ' steps can run.
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' The progress object is also stored on mFormInfo so the base can reach it.
        mFormInfo.TranPgr = pAvi
        Dim proStep As New p8Form.clsProStep(Me)
        ' The total step count comes from clsProStep.OnGetSetp; each export step that succeeds
        ' adds one step.
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)
        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function


    ''' <summary>
    ''' Recursive depth-first walk of the tree. A node qualifies when it is checked, has no children
    ''' and carries a DataRow tag, which is the shape OnLoadTree gives store nodes. Any other node
    ''' is descended into instead. Each qualifying node triggers a full export through iniTranPar,
    ''' in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim iNode As TreeNode
        Dim b As Boolean

        For Each iNode In e.Nodes
            ' AndAlso short-circuits, so GetType is reached only for checked leaves. Example:
            ' database node D (Tag is a string, has children) fails the test and is recursed into;
            ' its checked store A passes and is exported; unchecked store B fails, and recursing
            ' into its empty Nodes does nothing.
            b = iNode.Checked = True AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.[GetType]() Is GetType(DataRow)
            If b Then
                ' The result is True only when a qualifying node sits at this level; True values
                ' from the recursive calls are not passed upward.
                GetNode = True
                iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads one store's state before its export. It sets vAcct and mAcct from the row, sets
    ''' sDBName from the parent node, points MyP8Client at that database and sets sCompanyName, then
    ''' calls OnTranBatch. The store queries read vAcct(0) and the client, so these assignments must
    ''' come before OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' GetNode has already checked that the Tag is a DataRow, so the cast succeeds here.
        vAcct = CType(IIf(IsNothing(e.Tag), "", e.Tag), DataRow)
        ' The parent's Tag is the database name OnLoadTree stored on it.
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)
        ' bolConWithServer chooses between the server combo box and the separate IP, instance and
        ' port fields when building the connection string.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        ' Store node text comes from OnLoadAcct column 1 in the form "ID|name", so "12|Main" gives
        ' "Main". Text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Rebuilds the tree from scratch. Each database returned by OnLoadDB becomes a parent node
    ''' whose text and Tag are its name, and each active store in that database becomes a child
    ''' node. A database with no active stores still gets a parent node, with no children. Any error
    ''' shows a message and stops building, which can leave the tree partly filled.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err_
        TVItems.Nodes.Clear()
        Dim iCust As DataTable
        Dim arrDB As ArrayList
        Dim dtDB As DataTable
        Dim MyNode As TreeNode
        Dim MyParentNode As TreeNode
        Dim i As Integer
        Dim j As Integer
        '----要求先加载所有的数据库
        arrDB = OnLoadDB()
        ' With no database found, the tree stays empty and no store is selected.
        If arrDB.Count = 0 Then Exit Sub
        ' The first list element is read as a table of database names, with the name in column 0.
        dtDB = arrDB(0)
        If dtDB.Rows.Count = 0 Then Exit Sub
        For i = 0 To dtDB.Rows.Count - 1
            MyParentNode = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            MyParentNode.Tag = dtDB.Rows(i)(0)
            sDBName = dtDB.Rows(i)(0)
            ' The connection string is rebuilt per database so OnLoadAcct reads that database's
            ' doc_shop table.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            iCust = OnLoadAcct()
            ' Jumping to the label skips the children but still expands the parent node.
            If IsNothing(iCust) OrElse iCust.Rows.Count = 0 Then GoTo _1
            ' OnLoadTreeItem checks for this table name to tell store rows apart from any other
            ' DataRow tag.
            iCust.TableName = "AcctData"
            For j = 0 To iCust.Rows.Count - 1
                ' Node text is the "ID|name" column; the full row, ID in column 0, goes into the
                ' Tag.
                MyNode = MyParentNode.Nodes.Add(iCust.Rows(j)(1))
                MyNode.Tag = iCust.Rows(j)
            Next
_1:
            MyParentNode.Expand()
        Next
        iCompanyLevel = 1 '直接选择第一个工号
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Prepares the clicked store: sets vAcct, sDBName, mAcct and sCompanyName, rebuilds the
    ''' connection string for the store's database, then loads years and periods. Nodes that are not
    ''' store rows return right after the base call.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim tmp As String
        On Error GoTo Err_
        MyBase.OnLoadTreeItem(Nothing)
        ' Database parent nodes carry a string Tag and leave here.
        If Not e.Tag.[GetType]() Is GetType(DataRow) Then Exit Sub
        If CType(e.Tag, DataRow).Table.TableName <> "AcctData" Then Exit Sub
        vAcct = CType(IIf(IsNothing(e.Tag), "", e.Tag), DataRow)
        ' Clearing the children keeps a store node a leaf, which GetNode requires before it
        ' exports the node.
        e.Nodes.Clear()
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)
        ' This assignment still uses the previous m_sConn. The string is rebuilt for this node's
        ' database below and assigned again before OnLoadYear queries.
        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        Exit Sub
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Connects to master and asks xSQL_FindDB, passing the table name doc_shop, for the list of
    ''' databases. An empty result shows a message. On an error the message is shown and the
    ''' still-empty list is returned, which makes OnLoadTree stop. Afterwards MyP8Client is left
    ''' pointing at master.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err_
        Dim iCust As New ArrayList
        Dim tmp As String
        If bolConWithServer Then
            tmp = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            tmp = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString() = tmp
        iCust = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "doc_shop", 0)
        If iCust.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return iCust
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return iCust
    End Function
    ''' <summary>
    ''' Returns the active stores of the database in sDBName. Columns are store ID, "ID|name" and
    ''' name, filtered by 是否停用='否'. The result is Nothing when sDBName is empty, when no rows match,
    ''' or when an error occurs, because the error path never sets the result.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo Err_
        Dim tmpSql As String
        tmpSql = ""
        Dim iCust As DataTable = Nothing
        If sDBName = "" Then Exit Function
        tmpSql = "select 门店ID"
        ' The ID is converted to varchar(10) so it can be concatenated: ID 12 with name N gives
        ' "12|N", which OnLoadTreeItem and iniTranPar split on the bar.
        tmpSql = tmpSql & ",convert(varchar(10),门店ID)+'|'+名称"
        tmpSql = tmpSql & ",名称"
        tmpSql = tmpSql & " from doc_shop "
        tmpSql = tmpSql & " where 是否停用='否'"


        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpSql
        iCust = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(iCust) OrElse iCust.Rows.Count = 0 Then
            Return Nothing
        End If
        Return iCust
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its arguments. It resets the base range, then looks up the earliest and latest year
    ''' of 日期 in rec_Piao_Out for the current store. If the earliest row falls in year A and the
    ''' latest in year B, the base receives (A, B). With no data, a message is shown and the base
    ''' keeps the reset range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSQL As String
        Dim iTable As DataTable

        MyBase.OnLoadYear(0, 0)
        ' An aggregate with no GROUP BY returns one row even when nothing matches, with NULL
        ' values, so the IsDBNull check below is what detects a store that has no rows.
        sSQL = "Select distinct min(year(日期)),max(year(日期))"
        sSQL = sSQL & " from rec_Piao_Out"
        sSQL = sSQL & " where 日期<>''"
        ' The store ID is quoted here as a string literal, whereas the inventory queries compare
        ' it as a bare number.
        sSQL = sSQL & " and 门店ID = '" & vAcct(0) & "'"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        iTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(iTable) OrElse iTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        If IsDBNull(iTable.Rows(0)(0)) Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        iStartYear = clsComm.xFormat(iTable.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEndYear = clsComm.xFormat(iTable.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    ''' <summary>
    ''' Ignores its argument and always offers months 1 to 12. CurYear is taken from the base's
    ''' chosen start year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrTmp As New ArrayList
        CurYear = mFormInfo.iBegYear
        For i As Integer = 1 To 12
            arrTmp.Add(i)
        Next
        MyBase.OnLoadPeriod(arrTmp)
    End Function
    ''' <summary>
    ''' Writes the period file: 12 monthly periods of CurYear. Like every OnTran* step, it returns
    ''' False when the export fails or the user stops the progress bar, and True only after adding a
    ''' progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim tmp As String = ""
        OnTranPeriod = False
        tmp = ""
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Exports the project-type file with an empty query and resets iMaxProjectCount to 0 for the
    ''' steps that follow.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim tmp As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        tmp = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Exports the project file with an empty query and a count of 1.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim tmp As String = ""
        OnTranProject = False
        tmp = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Account file from zw_kmdm: code, name, the code's first character and jdbs, then 0. For
    ''' example, code "1001" gives "1" in the third column.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim tmp As String = ""
        OnTranAccount = False
        tmp = "select kmdm"
        tmp = tmp & ",kmmc_1"
        tmp = tmp & ",left(kmdm,1)"
        tmp = tmp & ",jdbs"
        tmp = tmp & ",0" & vbCr
        tmp = tmp & " From zw_kmdm"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, tmp, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Two paths. When OnIsZZGLBal holds, the file is written once per month with an empty query,
    ''' and the stop check runs only after the loop. Otherwise a single query reads the opening
    ''' balance from the month table of BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim tmp As String = ""
        OnTranGLBal = False
        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                tmp = ""
                ' The Boolean argument is False for the first month and True for later ones: for
                ' months 3 to 5 it passes False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, tmp, pAvi, (i <> BegPeriod), 1, "") Then Exit Function
            Next i
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            tmp = "select kmdm"
            ' The balance is qcye1 multiplied by the qcyebs and jdbs columns, so the sign follows
            ' those two columns.
            tmp = tmp & ",qcye1*qcyebs*jdbs"
            tmp = tmp & ",0" & vbCr
            ' The table name is zw_kmdm followed by the year and a two-digit month: with year Y
            ' and BegPeriod 3, it becomes zw_kmdmY03.
            tmp = tmp & " From zw_kmdm" & CurYear & Format(BegPeriod, "00")
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, tmp, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Builds one UNION ALL over the monthly voucher tables zw_jzpz plus year plus two-digit month,
    ''' one SELECT per month from BegPeriod to EndPeriod. Months 1 to 2 give two SELECTs joined by
    ''' one UNION ALL. The combined rows are sorted by date, month, voucher type and voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim tmp As String = ""
        OnTranGLVoucher = False
        Dim i As Integer
        For i = BegPeriod To EndPeriod
            ' The separator is added before every SELECT except the first, because tmp is empty
            ' until the first SELECT is appended.
            If tmp <> "" Then tmp = tmp & vbCr & " union all " & vbCr
            tmp = tmp & "select null"
            ' The date column is built by joining the yyyy, mm and dd strings with dashes.
            tmp = tmp & ",yyyy+'-'+mm+'-'+dd"
            tmp = tmp & ",mm"
            tmp = tmp & ",pzlx"
            tmp = tmp & ",pzh"
            tmp = tmp & ",0"
            tmp = tmp & ",kmdm"
            tmp = tmp & ",zy"
            tmp = tmp & ",jf1"
            tmp = tmp & ",df1"
            tmp = tmp & ",0"
            tmp = tmp & ",0"
            tmp = tmp & ",zdr"
            tmp = tmp & " from zw_jzpz" & CurYear & Format(i, "00")
        Next
        tmp = tmp & vbCr & " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, tmp, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Export driver. It refreshes the shared year, period and category values, writes the define
    ''' file, then runs each selected finance step and each selected inventory step in a fixed
    ''' order, and calls OnExportOK last. Any runtime error is logged to the export path and the
    ''' result stays False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_Handler
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so months 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Ledger and stock steps stop at the first failure, so OnExportOK is not reached and the
        ' result stays False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' AndAlso means a step runs only when its file type is in the selected list; a type
            ' that is not selected is skipped without failing the export.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            ' The nested single-line If behaves the same as the AndAlso form used in the finance
            ' block.
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then If Not OnTranICCate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then If Not OnTranICType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then If Not OnTranICItem() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then If Not OnTranICStock() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then If Not OnTranICBussType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then If Not OnTranICBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then If Not OnTranICList() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then If Not OnTranIC_Buy() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then If Not OnTranIC_Sale() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
Err_Handler:
        ' After an error, OnExportOK is never reached and the result keeps the False set at the
        ' start.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Produces one fixed category row ('0', 所有类别) when doc_Small_Items has any rows; DISTINCT
    ''' collapses it to one row. An empty table gives zero rows.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim tmp As String = ""
        OnTranICCate = False
        tmp = "select distinct '0','所有类别' from doc_Small_Items"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICCate = True
    End Function
    ''' <summary>
    ''' Writes the item-type file through xExportZeroFile instead of running a query.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim tmp As String = ""
        OnTranICType = False
        tmp = "select distinct '0','所有性质' from doc_Small_Items"

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICType = True
    End Function
    ''' <summary>
    ''' Item file from doc_Goods: ID, name, two '0' codes, specification, unit, 0, retail price,
    ''' latest purchase price, 0, ordered by ID.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim tmp As String = ""
        OnTranICItem = False
        tmp = "SELECT 商品ID, 品名, '0', '0', 规格,单位,0,零售价,最新进价,0"
        tmp = tmp & "FROM doc_Goods "
        tmp = tmp & "order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICItem = True
    End Function
    ''' <summary>
    ''' Warehouses of the current store, taken from doc_Lib.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim tmp As String = ""
        OnTranICStock = False
        tmp = "select 仓库ID,仓库名称 from doc_Lib "
        tmp = tmp & " where 门店ID = '" & vAcct(0) & "'"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICStock = True
    End Function
    ''' <summary>
    ''' Business types from receipts, transfers and sales, using each type name as both code and
    ''' name. The third column is 0 for receipts, 2 for transfers and 1 for sales. UNION removes
    ''' rows repeated across the three sources.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim tmp As String = ""
        OnTranICBussType = False
        tmp = "select distinct 入库方式,入库方式,0 from rec_Piao_In "
        tmp = tmp & "Union "
        tmp = tmp & "select distinct 调库方式,调库方式,2 from rec_Piao_To "
        tmp = tmp & "Union "
        tmp = tmp & "select distinct 出库方式,出库方式,1 from rec_Piao_Out "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBussType = True
    End Function
    ''' <summary>
    ''' Per-item stock balance for each month in the range. For each month p, twelve grouped SELECTs
    ''' are added: four sources (receipts, inter-store transfers in, transfers out, sales) times
    ''' three windows (before month p, months up to p of CurYear, month p itself). Each SELECT fills
    ''' one pair of quantity and amount columns and zeros the rest. The outer query sums the pairs
    ''' per month and item.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim tmp As String = ""
        OnTranICBal = False
        Dim iBegPeriod As Integer
        tmp = "select 期间,商品id"
        tmp = tmp & ",sum(期初数量) as 期初数量,sum(期初金额) as 期初金额"
        tmp = tmp & ",sum(本年累计收入数量) as 本年累计收入数量,sum(本年累计收入金额) as 本年累计收入金额"
        tmp = tmp & ",sum(本年累计发出数量) as 本年累计发出数量,sum(本年累计发出金额) as 本年累计发出金额"
        tmp = tmp & ",sum(本期收入数量) as 本期收入数量,sum(本期收入金额) as 本期收入金额"
        tmp = tmp & ",sum(本期发出数量) as 本期发出数量,sum(本期发出金额) as 本期发出金额 "
        tmp = tmp & ",sum(期初数量)+sum(本期收入数量)-sum(本期发出数量) as 期末数量,sum(期初金额)+sum(本期收入金额)-sum(本期发出金额) as  期末金额"
        tmp = tmp & ",0,0,0,0,0,0"
        tmp = tmp & " From"
        tmp = tmp & vbCr & " ("
        ' The local iBegPeriod is the month each block is built for; it hides the BegPeriod field
        ' only in name.
        For iBegPeriod = BegPeriod To EndPeriod
            ' UNION ALL is placed between month blocks. Inside a block the separators follow each
            ' SELECT except the last.
            If iBegPeriod > BegPeriod Then
                tmp = tmp & vbCr & " Union All"
            End If
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & ",sum(rec_zhang_in.数量) as 期初数量,sum(rec_zhang_in.实际金额) as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from (((  rec_zhang_in"
            tmp = tmp & " left join rec_piao_in on rec_zhang_in.入库票id = rec_piao_in.入库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_in.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_in.门店id)"
            ' Only receipts with status 已审核 are counted.
            tmp = tmp & " where rec_Piao_In.审核状态 = '已审核' "
            ' The opening window takes any earlier year, plus earlier months of CurYear: for p = 1
            ' it covers earlier years only.
            tmp = tmp & " and ((year(rec_Piao_In.日期)<" & CurYear & ")"
            tmp = tmp & " or (year(rec_Piao_In.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_In.日期)<" & iBegPeriod & "))"
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & "group by rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & ",sum(rec_zhang_to.数量) as 期初数量,sum(rec_zhang_to.金额) as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_to"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.到门店ID)"
            ' Inbound side: only 店外调拨 transfers, credited to the store in 到门店ID, with status 已审核.
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核') and rec_piao_to.调库方式='店外调拨'"
            tmp = tmp & " and ((year(rec_piao_to.日期)<" & CurYear & ")"
            tmp = tmp & " or (year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)<" & iBegPeriod & "))"
            tmp = tmp & " and rec_piao_to.到门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名 "
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & "select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            ' Outgoing transfers and sales enter the opening columns negated, so the opening
            ' figure is receipts minus issues.
            tmp = tmp & ",-sum(rec_zhang_to.数量) as 期初数量,-sum(rec_zhang_to.金额) as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from (((rec_zhang_to"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.从门店ID)"
            ' The sending store also counts status 已调出, while the receiving side above requires
            ' 已审核.
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核' or  rec_piao_to.审核状态='已调出' ) and rec_piao_to.调库方式='店外调拨' "
            tmp = tmp & " and ((year(rec_piao_to.日期)<" & CurYear & ")"
            tmp = tmp & " or (year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)<" & iBegPeriod & "))"
            tmp = tmp & " and rec_piao_to.从门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_out.商品id,doc_goods.品名"
            tmp = tmp & ",-sum(rec_zhang_out.数量) as 期初数量,-sum(rec_zhang_out.实收金额) as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_out"
            tmp = tmp & " left join rec_piao_out on rec_zhang_out.销售票id = rec_piao_out.销售票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_out.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_out.门店id)"
            tmp = tmp & " where rec_Piao_Out.审核状态 = '已审核'"
            tmp = tmp & " and ((year(rec_Piao_Out.日期)<" & CurYear & ")"
            tmp = tmp & " or (year(rec_Piao_Out.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_Out.日期)<" & iBegPeriod & "))"
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_out.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"

            ' Year-to-date window: months 1 to p of CurYear, with receipts and issues kept in
            ' separate columns and both positive.
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",sum(rec_zhang_in.数量) as 本年累计收入数量,sum(rec_zhang_in.实际金额) as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from (((  rec_zhang_in"
            tmp = tmp & " left join rec_piao_in on rec_zhang_in.入库票id = rec_piao_in.入库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_in.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_in.门店id)"
            tmp = tmp & " where rec_Piao_In.审核状态 = '已审核' "
            tmp = tmp & " and year(rec_Piao_In.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_In.日期)<=" & iBegPeriod & ""
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & "group by rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",sum(rec_zhang_to.数量) as 本年累计收入数量,sum(rec_zhang_to.金额) as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_to"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.到门店ID)"
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核') and rec_piao_to.调库方式='店外调拨'"
            tmp = tmp & " and year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)<=" & iBegPeriod & ""
            tmp = tmp & " and rec_piao_to.到门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名 "
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & "select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",sum(rec_zhang_to.数量) as 本年累计发出数量,sum(rec_zhang_to.金额) as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from (((rec_zhang_to"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.从门店ID)"
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核' or  rec_piao_to.审核状态='已调出' ) and rec_piao_to.调库方式='店外调拨' "
            tmp = tmp & " and year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)<=" & iBegPeriod & ""
            tmp = tmp & " and rec_piao_to.从门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_out.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",sum(rec_zhang_out.数量) as 本年累计发出数量,sum(rec_zhang_out.实收金额) as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_out"
            tmp = tmp & " left join rec_piao_out on rec_zhang_out.销售票id = rec_piao_out.销售票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_out.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_out.门店id)"
            tmp = tmp & " where rec_Piao_Out.审核状态 = '已审核'"
            tmp = tmp & " and year(rec_Piao_Out.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_Out.日期)<=" & iBegPeriod & ""
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_out.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            ' Current-period window: month p of CurYear alone.
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",sum(rec_zhang_in.数量) as 本期收入数量, sum(rec_zhang_in.实际金额) as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from (((  rec_zhang_in"
            tmp = tmp & " left join rec_piao_in on rec_zhang_in.入库票id = rec_piao_in.入库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_in.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_in.门店id)"
            tmp = tmp & " where rec_Piao_In.审核状态 = '已审核' "
            tmp = tmp & " and year(rec_Piao_In.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_In.日期)=" & iBegPeriod & ""
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & "group by rec_zhang_in.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",sum(rec_zhang_to.数量) as 本期收入数量,sum(rec_zhang_to.金额) as 本期收入金额"
            tmp = tmp & ",0 as 本期发出数量,0 as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_to"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.到门店ID)"
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核') and rec_piao_to.调库方式='店外调拨'"
            tmp = tmp & " and year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)=" & iBegPeriod & ""
            tmp = tmp & " and rec_piao_to.到门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名 "
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & "select " & iBegPeriod & " as 期间,rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",sum(rec_zhang_to.数量) as 本期发出数量,sum(rec_zhang_to.金额) as 本期发出金额 "
            tmp = tmp & " from (((rec_zhang_to"
            tmp = tmp & " left join doc_goods on doc_goods.商品id=rec_zhang_to.商品id)"
            tmp = tmp & " left join rec_piao_to on rec_zhang_to.调库票id = rec_piao_to.调库票id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_to.从门店ID)"
            tmp = tmp & " where   (rec_piao_to.审核状态='已审核' or  rec_piao_to.审核状态='已调出' ) and rec_piao_to.调库方式='店外调拨' "
            tmp = tmp & " and year(rec_piao_to.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_piao_to.日期)=" & iBegPeriod & ""
            tmp = tmp & " and rec_piao_to.从门店ID=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_to.商品id,doc_goods.品名"
            tmp = tmp & vbCr & " Union All"
            tmp = tmp & vbCr & " select " & iBegPeriod & " as 期间,rec_zhang_out.商品id,doc_goods.品名"
            tmp = tmp & ",0 as 期初数量,0 as 期初金额"
            tmp = tmp & ",0 as 本年累计收入数量,0 as 本年累计收入金额"
            tmp = tmp & ",0 as 本年累计发出数量,0 as 本年累计发出金额"
            tmp = tmp & ",0 as 本期收入数量,0 as 本期收入金额"
            tmp = tmp & ",sum(rec_zhang_out.数量) as 本期发出数量,sum(rec_zhang_out.实收金额) as 本期发出金额"
            tmp = tmp & " from ((( rec_zhang_out"
            tmp = tmp & " left join rec_piao_out on rec_zhang_out.销售票id = rec_piao_out.销售票id)"
            tmp = tmp & " left join doc_goods on doc_goods.商品id = rec_zhang_out.商品id)"
            tmp = tmp & " left join doc_shop on doc_shop.门店id=rec_piao_out.门店id)"
            tmp = tmp & " where rec_Piao_Out.审核状态 = '已审核'"
            tmp = tmp & " and year(rec_Piao_Out.日期)=" & CurYear & " "
            tmp = tmp & " and month(rec_Piao_Out.日期)=" & iBegPeriod & ""
            tmp = tmp & " and doc_shop.门店id=" & vAcct(0) & " "
            tmp = tmp & " group by rec_zhang_out.商品id,doc_goods.品名"
        Next
        ' Closing = opening + period receipts − period issues: opening 10, receipts 5 and issues 3
        ' give 12.
        tmp = tmp & vbCr & " ) as tmp "
        tmp = tmp & " group by 期间,商品id,品名"
        ' Sorted by month, then item ID.
        tmp = tmp & " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True
    End Function
    ''' <summary>
    ''' Inventory detail for CurYear months BegPeriod to EndPeriod: receipts, transfers and sales in
    ''' one layout. The columns are type, ticket number, date, warehouse, second warehouse, partner
    ''' name, item, price, quantity, amount, remark and operator.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim tmp As String = ""
        OnTranICList = False
        tmp = "select null,t1.入库方式,t1.票号,t1.日期,t2.仓库ID,'',供应商名称,商品ID,实际进价,数量,实际金额,0,0,t1.备注,t1.操作员 "
        tmp = tmp & " from rec_Zhang_In t2 "
        tmp = tmp & " left join  rec_Piao_In t1 on t1.入库票ID=t2.入库票ID "
        tmp = tmp & " Where (Year(t1.日期) = " & CurYear
        tmp = tmp & " and month(t1.日期) between " & BegPeriod & " and " & EndPeriod & ") "
        tmp = tmp & " and t1.门店ID = " & vAcct(0) & " "
        ' UNION rather than UNION ALL drops rows that are identical across the whole column list.
        tmp = tmp & " union "
        tmp = tmp & " select null,t1.调库方式,t1.票号,t1.日期,t2.到仓库ID,t2.从仓库ID,'',商品ID,进价,数量,金额,0,0,t1.备注,t1.操作员"
        tmp = tmp & " from rec_Zhang_To t2 "
        tmp = tmp & " left join  rec_piao_To t1 on t1.调库票ID=t2.调库票ID"
        tmp = tmp & " Where (Year(t1.日期) = " & CurYear
        tmp = tmp & " and month(t1.日期) between " & BegPeriod & " and " & EndPeriod & ") "
        ' A transfer is included when the store is either its source or its destination.
        tmp = tmp & " and (从门店ID = " & vAcct(0) & " or  到门店ID = " & vAcct(0) & ") "
        tmp = tmp & " union "
        tmp = tmp & "  select null,t1.出库方式,t1.票号,t1.日期,t2.仓库ID,仓库ID,t1.顾客名称,t2.商品ID,t2.实际售价,t2.数量,t2.实收金额,0,0,t1.备注,t1.操作员"
        tmp = tmp & " from rec_Zhang_Out t2"
        tmp = tmp & " left join  rec_piao_Out t1 on t1.销售票ID=t2.销售票ID"
        tmp = tmp & " Where (Year(t1.日期) = " & CurYear
        tmp = tmp & " and month(t1.日期) between " & BegPeriod & " and " & EndPeriod & ") "
        tmp = tmp & " and t1.门店ID = " & vAcct(0) & " "
        ' Rows are ordered by date, then business type, then ticket number.
        tmp = tmp & " order by 4,2,3"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICList = True
    End Function
    ''' <summary>
    ''' Exports the purchase file with an empty query and a count of 1.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim tmp As String = ""
        OnTranIC_Buy = False
        tmp = ""

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Buy = True
    End Function
    ''' <summary>
    ''' Exports the sales file with an empty query and a count of 1.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim tmp As String = ""
        OnTranIC_Sale = False
        tmp = ""

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, tmp, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' True when the list of chosen file types contains the numeric value of the type, obtained
    ''' through Val; every export step in OnMyTranProc is gated on this check.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Appends the current store ID to the trimmed table name and adds an optional alias after a
    ''' space: "rec_x " with alias "t" and mAcct "12" gives "rec_x12 t".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            '是否有AS连接起来
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

End Class
