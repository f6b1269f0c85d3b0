' Form that reads an Access accounting database and exports its periods, dimension types,
' dimension items, accounts, balances and vouchers through the shared export class. OnP8Start
' configures the base form for either an account file or a *.KFX data file. OnLoadTree fills the
' tree with one node per account set, each tagged with a DataRow whose item 2 (Database) later
' becomes the connection target. Selecting a node builds m_sConn and loads the year and month
' lists from 凭证库. OnTranProc sets m_sConn for each checked leaf node in iniTranPar and starts a
' batch; OnMyTranProc then runs the selected exports in a fixed order and stops at the first
' failure or when the progress dialog is stopped.
Imports CommLib.clsFormExpand
Imports p8Form
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran

Public Class frmLH2KAcc
    Inherits frmP8Form

    ''' <summary>
    ''' Holds the settings handed to the base form in OnP8Start; its MyP8Client is the shared client
    ''' that the load and export queries reconfigure.
    ''' </summary>
    Dim mFormInfo As clsForm = New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' DataRow of the account set last selected or last prepared for export, copied from a tree
    ''' node's Tag.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These three start from the shared year and period values and are reread in OnMyTranProc, so
    ''' exports use the values current when a transfer starts.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of dimension columns (department, project, unit) passed to the exports; it shapes the
    ''' NULL padding and the ORDER BY of the balance query.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the selected account set, set in OnLoadTreeItem and iniTranPar and
    ''' used by the year, period and option queries.
    ''' </summary>
    Dim m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing and then again with the filled settings once the
        ' collect type, export type, database type and file names are set.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}

        '设置是否用路径
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "anyisys.sys"
        mFormInfo.AcctFileCaption = "灵狐帐套文件 (anyisys.sys)"

        '设置是否使用文件
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.KFX"
        mFormInfo.DataFileCaption = "灵狐数据文件 (*.KFX)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vDataTable As Hashtable = New Hashtable
        Dim vArrayList As ArrayList = New ArrayList
        Dim vStartPath As String = ""
        Dim vPath As String = ""

        ' The result is one entry with sName and sPara when the program menu path is found;
        ' otherwise the list is empty.
        vStartPath = xOnGet_ProgramMenuItemPath("灵狐", "会计核算")
        If vStartPath <> "" Then
            vPath = "灵狐财务V5@(Access)"
            vDataTable.Add("sName", vPath)
            vDataTable.Add("sPara", vStartPath)
            vArrayList.Add(vDataTable)
        End If

        Return vArrayList
    End Function

    ''' <summary>
    ''' Succeeds only when the account file exists in the folder named by StartPara; an empty
    ''' StartPara or any runtime error returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim bOK As Boolean = False
        Dim sFile As String
        If StartPara <> "" Then
            sFile = StartPara & "\anyisys.sys"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                cobServer.Text = sFile
                bOK = True
            End If
        End If
L0:
        Return bOK
    End Function

    '获得账套信息
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim myDataTable As DataTable = New DataTable()
        Dim Table As DataTable = myDataTable
        Dim sConn As String

        ' The connection opens the account file itself, which holds the 基本信息 table, not the data
        ' file of a single set.
        sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Dim sSQL As String

        ' Each row gets the constant code 01, a display name that prefixes that code plus a bar to
        ' 用户名称, the name itself, and the folder of the account file as a literal that becomes the
        ' Database column.
        sSQL = "SELECT '01'"
        sSQL += ",'01|'+用户名称"
        sSQL += ",用户名称 "
        ' Single quotes in the folder path are doubled so the literal stays valid; a folder a'b is
        ' written as 'a''b'.
        sSQL += ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "' "
        sSQL += " FROM 基本信息 "
        sSQL += " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        myDataTable = mFormInfo.MyP8Client.GetDataTable()

        Dim mDataTable As New DataTable
        mDataTable.TableName = "AcctData"
        mDataTable.Columns.Add("ZtBh")
        mDataTable.Columns.Add("ZtName")
        mDataTable.Columns.Add("Database")
        mDataTable.Columns.Add("ServerName")
        mDataTable.Columns.Add("DBType")
        mDataTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mDataTable.Columns.Add("DispName")

        ' When the query gives no rows or no table, the message is shown and the empty table
        ' created at the start is returned, with none of the AcctData columns, so the tree stays
        ' empty.
        If Not IsNothing(myDataTable) AndAlso myDataTable.Rows.Count <> 0 Then
        Else
            MsgBox("无灵狐财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return Table
        End If

        Dim i As Integer
        Dim mRow As DataRow
        For i = 0 To myDataTable.Rows.Count - 1
            ' Rows with an empty first column are skipped; only the filled ones become account
            ' sets.
            If xFormat(myDataTable.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) = "" Then
            Else
                mRow = mDataTable.NewRow()
                mRow.Item("ZtBh") = xFormat(myDataTable.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                mRow.Item("ZtName") = xFormat(myDataTable.Rows(i).Item(2), iDataFormat.iString, Nothing, 0)
                mRow.Item("Database") = xFormat(myDataTable.Rows(i).Item(3), iDataFormat.iString, Nothing, 0)
                ' ServerName and DBType come from the form, not from the query, so every row
                ' shares them.
                mRow.Item("ServerName") = cobServer.Text
                mRow.Item("DBType") = m_DataBaseType
                mRow.Item("DispName") = xFormat(myDataTable.Rows(i).Item(1), iDataFormat.iString, Nothing, 0)
                mDataTable.Rows.Add(mRow)
            End If
        Next
        OnLoadAcctFile = mDataTable
        Exit Function
L0:
        ' Any runtime error is shown and the empty table from the start is returned.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        OnLoadAcctFile = Table
    End Function

    '单数据包的情况下，获取第一帐套的帐套编号
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' When the file does not exist the function returns Nothing before any table is built.
        Dim mDataTable As DataTable = Nothing
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If

        mDataTable = New DataTable
        mDataTable.TableName = "AcctData"
        mDataTable.Columns.Add("ZtBh")
        mDataTable.Columns.Add("ZtName")
        mDataTable.Columns.Add("Database")
        mDataTable.Columns.Add("ServerName")
        mDataTable.Columns.Add("DBType")
        mDataTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mDataTable.Columns.Add("DispName")

        If System.IO.File.Exists(sFile) Then
            Dim mRow As DataRow
            mRow = mDataTable.NewRow()
            ' A data file holds exactly one set, so the code is fixed at 001 and both names are
            ' the file name without its extension; for a file ABC.KFX both are ABC.
            mRow.Item("ZtBh") = "001"
            mRow.Item("ZtName") = xGetFileNameWOExt(sFile)
            mRow.Item("Database") = sFile
            mRow.Item("ServerName") = cobServer.Text
            mRow.Item("DBType") = m_DataBaseType
            mRow.Item("DispName") = xGetFileNameWOExt(sFile)
            mDataTable.Rows.Add(mRow)
        End If
        Return mDataTable
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        Dim sSQL As String
        Dim myDataTable As DataTable
        Dim iEnd As Integer
        Dim iBeg As Integer

        sSQL = ""

        ' The years come from voucher dates, sorted ascending, so the first row is the earliest
        ' year and the last row the latest.
        sSQL = "select distinct year(凭证日期) "
        sSQL += " FROM 凭证库 "
        sSQL += " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        myDataTable = mFormInfo.MyP8Client.GetDataTable()

        If Not IsNothing(myDataTable) AndAlso myDataTable.Rows.Count <> 0 Then
        Else
            ' When no voucher exists, iBeg and iEnd keep their default of zero and the base
            ' receives 0 and 0.
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo L1
        End If

        iBeg = myDataTable.Rows(0).Item(0)
        iEnd = myDataTable.Rows(myDataTable.Rows.Count - 1).Item(0)

L1:
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
L0:
        ' A runtime error shows the message and skips the base call, leaving the empty year list
        ' set by the first base call.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim arr As New ArrayList
        Dim sSQL As String = ""
        Dim iEnd As Long = 0
        Dim iBeg As Long = 0
        Dim mTable As DataTable

        ' The year is read from the form settings, so this must run after the year list has been
        ' loaded, as OnLoadTreeItem does.
        CurYear = mFormInfo.iBegYear

        ' Lists the distinct months holding vouchers in that year; a year with vouchers only in
        ' months 1 and 3 yields the list 1, 3.
        sSQL = "select distinct month(凭证日期) "
        sSQL += " FROM 凭证库 "
        sSQL += " where year(凭证日期)=" & CurYear
        sSQL += " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mTable = mFormInfo.MyP8Client.GetDataTable()

        If Not IsNothing(mTable) AndAlso mTable.Rows.Count <> 0 Then
        Else
            ' With no months found, an empty list still reaches the base call.
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo L1
        End If

        For i = 0 To mTable.Rows.Count - 1
            arr.Add(mTable.Rows(i).Item(0))
        Next

L1:
        MyBase.OnLoadPeriod(arr)
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim myDataTable As DataTable = Nothing
        m_sFile = CStr(sFile)

        ' The account-file path lists the sets inside 基本信息; the data-file path yields a single set
        ' built from the file name.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            myDataTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            myDataTable = OnLoadDataFile(sFile)
        End If

        Dim i As Integer
        Dim rSub As System.Windows.Forms.TreeNode
        For i = 0 To myDataTable.Rows.Count - 1
            ' Item 5 is DispName, and the whole DataRow is kept in Tag so selection and export can
            ' read its Database column.
            rSub = Me.TVItems.Nodes.Add(myDataTable.Rows(i).Item(5))
            rSub.Tag = myDataTable.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        ' Selecting the first set triggers the same setup as a user click, so a connection and
        ' year range exist right after loading.
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Nodes whose Tag is not a DataRow are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            Me.txtCustName.Text = e.Text

            ' With bolConWithServer the server and login saved in the settings are used; otherwise
            ' the address, instance and port typed on the form are used.
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Both calls read m_sConn, so it must be set first, and the year range is loaded
            ' before the months.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

            ' A non-empty 用户名称 in 基本信息 replaces the node text as the customer name; an empty value
            ' or a failed query keeps the node text.
            If fn_Option("用户名称") <> "" Then
                txtCustName.Text = fn_Option("用户名称")
            Else
                txtCustName.Text = e.Text
            End If
        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first: each checked leaf whose Tag is a DataRow is exported at once
    ''' through iniTranPar, and every other node is searched for such leaves.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim bolOK As Boolean

        For Each tn In e.Nodes

            'tn为叶节点
            If tn.Checked = True AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                bolOK = True
                Call iniTranPar(tn)
            Else
                Call GetNode(tn)
            End If
        Next
        ' The value is True only when a matching leaf sits directly under the node passed in.
        GetNode = bolOK
    End Function

    '转换初始设置
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Called once per checked set, so vAcct, mDBName, sCompanyName and m_sConn always describe
        ' the set being exported.
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' A non-empty 用户名称 from 基本信息 becomes the company name; otherwise the full node text is
        ' used.
        If fn_Option("用户名称") <> "" Then
            sCompanyName = fn_Option("用户名称")
        Else
            sCompanyName = e.Text
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The batch runs only after the shared client points at this set's database.
        Call OnTranBatch()

    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing starts when the input check fails.
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi
        Dim mProStep As New clsProStep(Me)

        ' The step count comes from clsProStep, and each export below advances one step on
        ' success.
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)

        ' Each checked set is exported in turn before the base reports the batch as finished.
        Call GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bSuccess As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bSuccess = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The definition file gets the number of periods as EndPeriod - BegPeriod + 1; periods 1
        ' to 12 give 12.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Departments, projects and units are the three dimensions the account, balance and
        ' voucher queries always carry, so the count is 3 even when the project types are not
        ' exported.
        iMaxProjectCount = 3
        ' The order matters: periods and dimension types are written before the items and accounts
        ' that refer to them, and balances and vouchers come last. Any step returning False ends
        ' the run without OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        bSuccess = True
        OnMyTranProc = bSuccess
    End Function

    '导出会计期间
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False
        ' Writes twelve monthly periods for CurYear.
        If mExportClass.xExportPeriod(Me.sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        ' A stop requested in the progress dialog ends the export before the step counter moves.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True
        OnTranPeriod = bOK
    End Function

    '导出项目类型
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False

        ' iMaxProjectCount is 3 here, to match the three types B, X and W. OnMyTranProc sets the
        ' same value before the exports, so it is also 3 when the 项目类型 export is not selected.
        iMaxProjectCount = 3
        ' Each branch yields one row only when its table has at least one row, so a type with no
        ' items is left out; ORDER BY 1 sorts them B, W, X.
        sSQL = "SELECT distinct 'B'"
        sSQL += ",'部门核算'"
        sSQL += " FROM 部门编号"
        sSQL += " union all"
        sSQL += " SELECT distinct 'X'"
        sSQL += ",'项目核算'"
        sSQL += " FROM 项目编号"
        sSQL += " union all"
        sSQL += " SELECT distinct 'W'"
        sSQL += ",'往来单位'"
        sSQL += " FROM 单位编号"
        sSQL += " ORDER BY 1"

        ' A single dimension column is passed here, unlike the item, account, balance and voucher
        ' exports, which pass iMaxProjectCount.
        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True
        OnTranProjectType = bOK
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim mDataTable As DataTable = Nothing
        Dim bOK As Boolean = False

        ' Every item row carries its type code, its own code and name, an empty string and the
        ' constants 1 and 1; sorting by type and then code keeps each type's items together.
        sSQL += " SELECT 'B'"
        sSQL += ",部门编号"
        sSQL += ",部门名称"
        sSQL += ",''"
        sSQL += ",1"
        sSQL += ",1"
        sSQL += " FROM 部门编号"
        sSQL += " union all"

        sSQL += " SELECT 'X'"
        sSQL += ",项目编号"
        sSQL += ",项目名称"
        sSQL += ",''"
        sSQL += ",1"
        sSQL += ",1"
        sSQL += " FROM 项目编号"
        sSQL += " union all"

        sSQL += " SELECT 'W'"
        sSQL += ",单位编号"
        sSQL += ",单位名称"
        sSQL += ",''"
        sSQL += ",1"
        sSQL += ",1"
        sSQL += " FROM 单位编号"
        sSQL += " order by 1,2"

        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True
        OnTranProject = bOK
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim sReplaceSQL As String = ""
        Dim bOK As Boolean = False

        ' The third column is the first character of the account code, and the fourth is 1 for a
        ' debit-side account (余额方向 '借') and -1 otherwise.
        sSQL = "SELECT 科目编号"
        sSQL += ",科目名称"
        sSQL += ",left(科目编号,1)"
        sSQL += ",IIF( 余额方向='借' , 1 , -1)"
        ' Counts the dimensions the account uses and lists their codes in a fixed B, X, W order;
        ' an account with department and unit tracking gives 2, 'B', NULL, 'W'.
        sSQL += ",IIF( 部门核算=True,1,0) + IIF(项目核算=True,1,0) + IIF(往来核算=True,1,0)"
        sSQL += ",IIF( 部门核算=True,'B', NULL) "
        sSQL += ",IIF( 项目核算=True,'X', NULL) "
        sSQL += ",IIF( 往来核算=True,'W', NULL) "
        sSQL += " FROM 科目库"
        sSQL += " Order By 1"

        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True
        OnTranAccount = bOK
    End Function

    '科目余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False
        Dim i As Integer
        Dim e, b As Integer

        ' One branch writes a row set per period with opening balance, debit and credit totals and
        ' quantities; the other writes only opening balances for BegPeriod, split by dimension.
        If OnIsZZGLBal(mFormInfo) Then
            ' The flag passed to the export is False only for BegPeriod and True for each later
            ' period; periods 3 to 5 give False, True, True.
            For i = BegPeriod To EndPeriod
                sSQL = "SELECT a.科目编号,"
                sSQL += CStr(i)
                ' Each 标识 = 1 account sums every account whose code starts with its code; a
                ' sub-account whose side differs is subtracted, so a credit child of 100 under a
                ' debit parent adds -100.
                sSQL += ",sum(b.月初余额 * IIF(a.余额方向=k.余额方向 , 1 , -1 )) "
                sSQL += ",sum(b.数量月初余额 * IIF(a.余额方向=k.余额方向 , 1 , -1 ))"
                sSQL += ",sum(b.借方合计)"
                sSQL += ",sum(b.贷方合计)"
                sSQL += ",sum(b.数量借方合计)"
                sSQL += ",sum(b.数量贷方合计)"
                sSQL += " from 科目库 a"
                sSQL += " ,科目汇总 b"
                sSQL += " ,科目库 k"
                sSQL += " Where b.科目编号 like a.科目编号+'%'"
                sSQL += " and k.科目编号= b.科目编号"
                sSQL += " and a.标识 = 1"
                sSQL += " and b.年月 = " & i
                sSQL += " group by a.科目编号"
                sSQL += vbCrLf + " union all " + vbCrLf
                ' This part adds the unrolled totals of each account in 科目汇总 for the same period.
                sSQL += " SELECT 科目编号,"
                sSQL += CStr(i)
                sSQL += ",sum(月初余额)"
                sSQL += ",sum(数量月初余额)"
                sSQL += ",sum(借方合计)"
                sSQL += ",sum(贷方合计)"
                sSQL += ",sum(数量借方合计)"
                sSQL += ",sum(数量贷方合计)"
                sSQL += " FROM 科目汇总 "
                sSQL += " Where 年月= " & i
                sSQL += " group by 科目编号"
                sSQL += " Order by 1"

                If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = "SELECT a.科目编号"
            ' Three NULL columns line these rows up with the department, project and unit columns
            ' of the third part of the union.
            For e = 1 To iMaxProjectCount
                sSQL += ",NULL"
            Next e
            sSQL += ",sum(b.月初余额 * IIF(a.余额方向=k.余额方向 , 1 , -1 )) "
            sSQL += ",sum(b.数量月初余额 * IIF(a.余额方向=k.余额方向 , 1 , -1 ))"
            sSQL += " from 科目库 a"
            sSQL += " ,科目汇总 b"
            sSQL += " ,科目库 k"
            sSQL += " Where b.科目编号 like a.科目编号+'%'"
            sSQL += " and k.科目编号= b.科目编号"
            sSQL += " and a.标识 = 1"
            sSQL += " and b.年月 = " & BegPeriod
            sSQL += " group by a.科目编号"
            sSQL += vbCrLf + " union all " + vbCrLf
            sSQL += " SELECT 科目编号"
            For e = 1 To iMaxProjectCount
                sSQL += ",NULL"
            Next e
            sSQL += ",sum(月初余额)"
            sSQL += ",sum(数量月初余额)"
            sSQL += " FROM 科目汇总 "
            sSQL += " Where 年月= " & BegPeriod
            sSQL += " group by 科目编号"
            sSQL += vbCrLf + " union all " + vbCrLf
            ' Rows with at least one non-empty dimension code give the opening balance per account
            ' and dimension combination.
            sSQL += " SELECT 科目编号"
            sSQL += ",部门编号"
            sSQL += ",项目编号"
            sSQL += ",单位编号"
            sSQL += ",sum(月初余额)"
            sSQL += ",sum(数量月初余额)"
            sSQL += " FROM 科目汇总"
            sSQL += " Where 年月= " & BegPeriod
            sSQL += " and(  部门编号 <>''"
            sSQL += "   or 项目编号 <>''"
            sSQL += "   or  单位编号 <>'')"
            sSQL += " group by 科目编号,部门编号,项目编号,单位编号"
            sSQL += " ORDER BY 1"

            ' Appended after ORDER BY 1, this loop yields ORDER BY 1,2,3,4 when iMaxProjectCount
            ' is 3, so rows sort by account and then by each dimension column.
            For b = 1 To iMaxProjectCount
                sSQL += "," & b + 1
            Next

            If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If
        bOK = True
        OnTranGLBal = bOK
    End Function


    '科目凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False

        ' The first column is always NULL; quantity goes to the debit side only when the debit
        ' amount is non-zero, and to the credit side only when the credit amount is non-zero.
        sSQL = "SELECT NULL"
        sSQL += ",凭证日期"
        sSQL += ",年月"
        sSQL += ",凭证类别"
        sSQL += ",凭证编号"
        sSQL += ",附件"
        sSQL += ",科目编号"
        sSQL += ",部门编号"
        sSQL += ",项目编号"
        sSQL += ",单位编号"
        sSQL += ",摘要"
        sSQL += ",借方金额"
        sSQL += ",贷方金额"
        sSQL += ",iif(借方金额 <>0,数量,0)"
        sSQL += ",iif(贷方金额 <>0,数量,0)"
        sSQL += ",制单"
        sSQL += " FROM 凭证库 "
        ' Vouchers are filtered by the 年月 column between the start and end periods, both included,
        ' and sorted by period, voucher type and voucher number.
        sSQL += " Where 年月 Between " & BegPeriod & " and " & EndPeriod & ""
        sSQL += " Order by 3,4,5"

        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bOK = True
        OnTranGLVoucher = bOK
    End Function

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' True when the given export file type is among the types chosen for export.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function fn_Option(ByVal sField As String) As String
        Dim sSQL As String

        ' The field name is inserted as given, and the query reads it from 基本信息 on the current
        ' m_sConn.
        sSQL = "select " & sField
        sSQL += " from 基本信息"

        fn_Option = GetSQLValues(m_sConn, sSQL)
    End Function

    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0
        Dim sValue As String
        ' A separate client is created for each call, so the shared client's connection and
        ' command are left unchanged.
        Dim mP8Client As P8Client = New P8Client(m_DataBaseType)

        GetSQLValues = ""

        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSQL
        ' An empty result gives an empty string, and any runtime error, including a missing value,
        ' also returns an empty string through L0.
        sValue = xFormat((mP8Client.GetValue).ToString, iDataFormat.iString, Nothing, 0)

        If sValue <> "" Then
            GetSQLValues = sValue
        End If
        Exit Function
L0:
        GetSQLValues = ""
    End Function

End Class
