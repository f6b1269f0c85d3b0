' Reads accounting data from Sybase databases on a chosen server and writes it out through the
' shared export class. OnP8Start configures the form for database collection. OnLoadTree asks the
' master database for candidate databases and shows one tree node per database, with its DataRow
' in the Tag. Selecting a node builds a connection string and reloads the years and periods.
' OnTranProc walks the checked nodes and reconnects for each one. OnMyTranProc then exports
' periods, project types, projects, accounts, balances and vouchers, in that order. The connection
' string, year and period range, and progress bar are kept in fields that these steps share.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm

Public Class frmSJYCSybase
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base form; its MyP8Client is the client the export steps query
    ''' through.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As DateTime '与TVItems对应 开始启用日期
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Row of the account table that was selected or is being exported: column 3 holds the database
    ''' name and column 4 the server-side value passed to the connection builder.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Progress bar created in OnTranProc; every export step reads its xStoped flag and advances
    ''' it.
    ''' </summary>
    Private pAvi As clsProgress
    Private m_dbArr As ArrayList() = Nothing

    Dim sBegDate, sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    ''' <summary>
    ''' Copy of the base form's export-info list, taken at the start of OnMyTranProc.
    ''' </summary>
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc and in OnTranProjectType, then passed to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called once with Nothing before the settings are filled in, and again
        ' afterward with the configured object.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Sybase}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Sybase
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err_Handle
        Dim arrResult As New ArrayList
        Dim htRow As New Hashtable
        Dim Net_para As String = ""
        Dim Net_User As String = ""
        ' Looks up an uninstall entry whose key matches the wildcard pattern; an empty result
        ' skips both registry reads.
        Dim sinstallPath As String = CommLib.clsComm.xGetUninstall("*soltaro*财务*")

        If sinstallPath <> "" Then
            Net_User = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sinstallPath, "DisplayName", "")
            Net_para = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\TelmebexSoft\DsnSetup", "Sjgy")
        End If

        ' A result row is added only when a display name was found, so the list comes back empty
        ' otherwise. On an error the message is shown and the function returns Nothing.
        If Net_User <> "" Then
            htRow.Add("sName", Net_User)
            htRow.Add("sPara", Net_para)
            arrResult.Add(htRow)
        End If
        Return arrResult
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        'FastType,startPara 安装目录和展示平台文件
        On Error GoTo Err_Handle

        Dim bIsFind As Boolean = False
        Dim sValue As String = StartPara

        bIsFind = False

        ' A non-empty start parameter becomes the data file and counts as found. The error label
        ' falls through to the same Return, so an error after the flag is set still returns True.
        If sValue <> "" Then
            mFormInfo.DataFile = sValue
            bIsFind = True
        End If
Err_Handle:
        Return bIsFind
    End Function

    ''' <summary>
    ''' Builds the five-column account table for the tree when collecting by account. The rows come
    ''' from databases on the server typed in cobServer, found through a "sa" connection to master.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Handle
        Dim TmpTable As New DataTable, AcctTable As New DataTable
        Dim MyRow As DataRow

        ' Set first so that both the error path and the empty-result path return Nothing.
        OnLoadAcctFile = Nothing

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , "sa")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim DBArray As ArrayList
        ' Each item in the returned list is a DataTable; the first column of each row is taken as
        ' a database name.
        DBArray = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "acc_invoice_ljpz")
        If DBArray.Count > 0 Then
            For i As Integer = 0 To DBArray.Count - 1
                TmpTable = CType(DBArray.Item(i), DataTable)
                For j = 0 To TmpTable.Rows.Count - 1
                    ' Columns are added only once, on the first row, so a search that finds no
                    ' rows gives a table with no columns.
                    AcctTable.TableName = "AcctData"
                    If AcctTable.Columns.Count = 0 Then
                        AcctTable.Columns.Add("ZtBh")
                        AcctTable.Columns.Add("ZtShow")
                        AcctTable.Columns.Add("Ztmc")
                        AcctTable.Columns.Add("Dsn_bn")
                        AcctTable.Columns.Add("Dsn_wn")
                    End If
                    MyRow = AcctTable.NewRow()
                    '俩系统测试时账套编号 ZtBh 设成"001"
                    MyRow.Item("ZtBh") = "001"
                    MyRow.Item("ZtShow") = TmpTable.Rows(j).Item(0)
                    MyRow.Item("Ztmc") = TmpTable.Rows(j).Item(0)
                    MyRow.Item("Dsn_bn") = TmpTable.Rows(j).Item(0)
                    ' This variant stores the passed file argument in Dsn_wn; OnLoadDataFile
                    ' stores the server text there instead.
                    MyRow.Item("Dsn_wn") = sFile
                    AcctTable.Rows.Add(MyRow)
                Next
            Next
        Else
            ' When nothing is found, the function returns Nothing and OnLoadTree leaves the tree
            ' empty.
            CommLib.ModPub.MsgBox("无山经数据库!")
            Exit Function
        End If
        Return AcctTable
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Same as OnLoadAcctFile except for where Dsn_wn comes from; it is used when the collect style
    ''' is not by account.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Handle
        Dim TmpTable As New DataTable, AcctTable As New DataTable
        Dim MyRow As DataRow

        OnLoadDataFile = Nothing

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , "sa")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim DBArray As ArrayList
        DBArray = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "acc_invoice_ljpz")
        If DBArray.Count > 0 Then
            For i As Integer = 0 To DBArray.Count - 1
                TmpTable = CType(DBArray.Item(i), DataTable)
                For j = 0 To TmpTable.Rows.Count - 1
                    AcctTable.TableName = "AcctData"
                    If AcctTable.Columns.Count = 0 Then
                        AcctTable.Columns.Add("ZtBh")
                        AcctTable.Columns.Add("ZtShow")
                        AcctTable.Columns.Add("Ztmc")
                        AcctTable.Columns.Add("Dsn_bn")
                        AcctTable.Columns.Add("Dsn_wn")
                    End If

                    MyRow = AcctTable.NewRow()
                    '俩系统测试时账套编号 ZtBh 设成"001"
                    MyRow.Item("ZtBh") = "001"
                    MyRow.Item("ZtShow") = TmpTable.Rows(j).Item(0)
                    MyRow.Item("Ztmc") = TmpTable.Rows(j).Item(0)
                    MyRow.Item("Dsn_bn") = TmpTable.Rows(j).Item(0)
                    ' Dsn_wn is later passed as the server argument when a node's connection
                    ' string is built.
                    MyRow.Item("Dsn_wn") = cobServer.Text
                    AcctTable.Rows.Add(MyRow)
                Next
            Next
        Else
            CommLib.ModPub.MsgBox("无山经数据库!")
            Exit Function
        End If
        Return AcctTable
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Resets the base year list before the query, so the list stays cleared if the query
        ' fails.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Handle
        Dim iMinYear As Integer, iMaxYear As Integer
        Dim MyP8Client As CommLib.P8Client
        Dim sSQL As String
        Dim dt As New DataTable

        ' Uses m_sConn, so a node must have been selected to point the connection at a database.
        MyP8Client = New CommLib.P8Client(m_DataBaseType)
        sSQL = "select top 20 acc_name from acc_table"
        MyP8Client.CommandText = sSQL
        MyP8Client.ConnectionString = m_sConn
        dt = MyP8Client.GetDataTable()

        sSQL = "SELECT min(zw_year), max(zw_year)"
        sSQL = sSQL & "from  zw_data_order "
        sSQL = sSQL & " order by 1"
        MyP8Client.CommandText = sSQL
        MyP8Client.ConnectionString = m_sConn
        dt = MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        Else
            ' The first row holds the minimum and maximum of zw_year in zw_data_order.
            iMinYear = dt.Rows(0).Item(0)
            iMaxYear = dt.Rows(0).Item(1)
            ' A zero or negative year falls back to a default window: a minimum of 0 becomes the
            ' current year minus 20, and a maximum of 0 becomes the current year plus 5.
            If iMinYear <= 0 Then iMinYear = Year(Now) - 20
            If iMaxYear <= 0 Then iMaxYear = Year(Now) + 5
        End If

        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' Clears the base period list before the per-year query runs.
        MyBase.OnLoadPeriod(Nothing)
        Dim iMinPeriod As String, iMaxPeriod As String
        Dim MyP8Client As CommLib.P8Client
        Dim sSQL As String
        Dim arrP8Period As New ArrayList
        Dim MyTable As DataTable

        MyP8Client = New CommLib.P8Client(m_DataBaseType)

        MyTable = New DataTable

        ' The year comes from mFormInfo.iBegYear, so this runs after the year list has been
        ' loaded.
        CurYear = mFormInfo.iBegYear

        sSQL = "select min(zw_month)"
        sSQL = sSQL & " ,max(zw_month)"
        sSQL = sSQL & " from zw_data_order"
        sSQL = sSQL & " where zw_year = " & CurYear
        sSQL = sSQL & " order by 1"
        MyP8Client.CommandText = sSQL
        MyP8Client.ConnectionString = m_sConn
        MyTable = MyP8Client.GetDataTable()

        If IsNothing(MyTable) OrElse MyTable.Rows.Count = 0 OrElse IsDBNull(MyTable.Rows(0).Item(0)) Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        Else
            ' These are Strings, so the comparisons and arithmetic below work by numeric
            ' conversion. A year with no rows gives NULL and is stopped by the test above.
            iMinPeriod = MyTable.Rows(0).Item(0)
            iMaxPeriod = MyTable.Rows(0).Item(1)
            ' A zero or negative minimum becomes period 1, and a zero or negative maximum becomes
            ' 12.
            If iMinPeriod <= 0 Then iMinPeriod = 1
            If iMaxPeriod <= 0 Then iMaxPeriod = 12

            ' Adds every period from the minimum through the maximum. For example, a minimum of 3
            ' and a maximum of 5 loops i = 0..2 and adds 3, 4 and 5.
            For i As Integer = 0 To iMaxPeriod - iMinPeriod
                arrP8Period.Add(iMinPeriod + i)
            Next

            MyBase.OnLoadPeriod(arrP8Period)
        End If
    End Function

    Public Overloads Overrides Sub OnLoadTree(ByVal sFile As Object)
        'sFile 展示平台帐套文件
        On Error GoTo Err_Handle
        Dim tmpnode As TreeNode
        ' Copied here because OnLoadYear, OnLoadPeriod and fn_CheckYear build their own clients
        ' from this field.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim TreeTable As DataTable = Nothing
        ' The collect style decides which loader fills the tree. The two loaders differ only in
        ' the Dsn_wn value.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            TreeTable = OnLoadAcctFile(sFile)
        Else
            TreeTable = OnLoadDataFile(sFile)
        End If
        If IsNothing(TreeTable) Then Exit Sub

        For i As Integer = 0 To TreeTable.Rows.Count - 1
            ' Column 1 (ZtShow) becomes the node text; the whole row is kept in Tag for later use
            ' in OnLoadTreeItem and iniTranPar.
            tmpnode = TVItems.Nodes.Add(TreeTable.Rows(i).Item(1))
            tmpnode.Tag = TreeTable.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Runs when a tree node is selected. Only nodes tagged with a DataRow change the current
    ''' account.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(3)
            ' For text with a bar, the part after the first bar becomes the company name; for
            ' example, "001 | Name" gives "Name".
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' The connection string is rebuilt for the node's own database before the years and
            ' periods are reloaded, because both queries run against m_sConn.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, vAcct.Item(4), , , "sa")

            ' Years load before periods because OnLoadPeriod reads the begin year from mFormInfo.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. Each checked leaf tagged with a DataRow is exported through
    ''' iniTranPar. Any other node is searched recursively, so checked leaves under unchecked
    ''' parents are still found.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim TreeNode As TreeNode
        For Each TreeNode In e.Nodes
            If TreeNode.Checked AndAlso TreeNode.Nodes.Count = 0 AndAlso TreeNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(TreeNode)
            Else
                Call GetNode(TreeNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats the account setup from OnLoadTreeItem for one checked node. It also points the
    ''' shared client at that database, then runs the base batch export for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, vAcct.Item(4), "", "", "sa", "", "", "", "")
        ' The export steps query through mFormInfo.MyP8Client, so it must point at this node's
        ' database before OnTranBatch runs.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        ' The progress bar is created before the tree walk and stored on mFormInfo, so every
        ' exported account shares it.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        GetNode(TVItems)
        ' Called once, after all checked nodes have been processed.
        OnTranBatchOK()
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number, which is then looked up in the list of export file
        ' types enabled for this run.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bResult As Boolean = False

        ' Clears per-run state before each account is exported.
        m_dbArr = Nothing

        '---定义临时变量，参数调用
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        iMaxProjectCount = 0
        bResult = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first with the number of periods in the range; for example,
        ' periods 1 to 12 give 12 - 1 + 1 = 12. A failure stops the run.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo _
                    , EndPeriod - BegPeriod + 1 _
                    , CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        '--导出前面的资料
        pAvi.xAddStep()
        ' The steps run in this fixed order. A failed or stopped step stops the following ones,
        ' and False is returned.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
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
        ' Reached only when every enabled step succeeded and none was stopped.
        Call mExportClass.OnExportOK()
        Return True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim Select_sql As String = ""
        Dim bResult As Boolean = False

        ' Exports monthly periods with 12 periods for the current year.
        If mExportClass _
           .xExportPeriod(sExportPath, _
                          clsComm.ePeriodType.iPeriodMonth, _
                          12, 0, CurYear, _
                          pAvi, mFormInfo.MyP8Client) = False Then

            Exit Function
        End If
        ' A stop requested during the export ends the step without advancing the progress bar, and
        ' the step returns False.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        bResult = True

        Return bResult
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim Select_sql As String = ""
        ' Reset here so that the later account, balance and voucher exports receive 0.
        iMaxProjectCount = 0

        Dim bResult As Boolean = False

        ' The select text is empty here and for the project export, so the query comes from the
        ' export class.
        If mExportClass _
           .xExport_ToFile(sExportPath, _
                            clsExportTran.eExportFileType.iExportProjectType, _
                            mFormInfo.MyP8Client, _
                            Select_sql, _
                            pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        bResult = True

        Return bResult
    End Function

    Private Function OnTranProject() As Boolean
        Dim Select_sql As String = ""

        Dim bResult As Boolean = False

        If mExportClass _
           .xExport_ToFile(sExportPath, _
                            clsExportTran.eExportFileType.iExportProject, _
                            mFormInfo.MyP8Client, _
                            Select_sql, _
                            pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        bResult = True

        Return bResult
    End Function

    ''' <summary>
    '''  科目分类
    ''' </summary>
    ''' <returns></returns>
    Private Function OnTranAccount() As Boolean
        Dim Select_sql As String = ""

        Dim bResult As Boolean = False

        Select_sql = "SELECT acc_code"
        Select_sql = Select_sql & ",acc_name"
        Select_sql = Select_sql & ",acc_type"
        ' Balance direction is 1 when acc_dc_flag is '1' and -1 otherwise; the fifth column is a
        ' constant 0.
        Select_sql = Select_sql & ",case when acc_dc_flag='1' then 1 else -1 end "
        Select_sql = Select_sql & ",0"
        Select_sql = Select_sql & " FROM acc_table"
        Select_sql = Select_sql & " Order by 1"

        If mExportClass _
           .xExport_ToFile(sExportPath, _
                           clsExportTran.eExportFileType.iExportAccount, _
                           mFormInfo.MyP8Client, _
                           Select_sql, _
                           pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        bResult = True

        Return bResult
    End Function

    ''' <summary>
    ''' 总帐余额
    ''' </summary>
    ''' <returns></returns>
    Private Function OnTranGLBal() As Boolean

        Dim Select_sql As String = ""
        Dim bResult As Boolean = False

        ' The balance layout depends on the form settings. One branch writes monthly totals for
        ' every period in the range; the other writes only opening balances.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            Select_sql = "select acc_code"
            Select_sql = Select_sql & " ,acc_month"
            Select_sql = Select_sql & " ,Acc_QC_YE"
            Select_sql = Select_sql & " ,Acc_QC_Amount"
            Select_sql = Select_sql & " ,acc_debit"
            Select_sql = Select_sql & " ,acc_credit"
            Select_sql = Select_sql & " ,acc_debit_amount"
            Select_sql = Select_sql & " ,acc_credit_amount "

            ' One row per account and month, sorted by month and then account code.
            Select_sql = Select_sql & " from DBA.acc_yeb "
            Select_sql = Select_sql & " where acc_year = " & CurYear
            Select_sql = Select_sql & " and acc_month between " & BegPeriod & " and " & EndPeriod
            Select_sql = Select_sql & " order by 2,1"

            If mExportClass.xExport_ToFile(sExportPath, _
                                           clsExportTran.eExportFileType.iExportGLBal, _
                                           mFormInfo.MyP8Client, _
                                           Select_sql, _
                                           pAvi, False, 1, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then Exit Function
        Else
            ' Joins each account to its balances and keeps only accounts with acc_category '0'.
            ' Only the opening balance and amount of BegPeriod for the year are taken.
            Select_sql = "select a.acc_code, b.acc_qc_ye,b.acc_qc_amount "
            Select_sql = Select_sql & "from acc_table a inner join acc_yeb b "
            Select_sql = Select_sql & "on b.acc_code = a.acc_code "
            Select_sql = Select_sql & "where a.acc_category='0' "
            Select_sql = Select_sql & " and b.acc_year = " & CurYear
            Select_sql = Select_sql & " and b.acc_month= " & BegPeriod
            Select_sql = Select_sql & " ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, _
                                clsExportTran.eExportFileType.iExportGLBal, _
                                mFormInfo.MyP8Client, _
                                Select_sql, _
                                pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then Exit Function
        End If

        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 导出会计日记帐
    ''' </summary>
    ''' <returns></returns>
    Private Function OnTranGLVoucher() As Boolean
        Dim bResult As Boolean = False
        Dim Select_sql As String = ""
        Select_sql = ""
        ' The first column is a NULL placeholder. Amount columns split acc_amount by side: a line
        ' with a nonzero acc_debit puts it in the debit amount column, and any other line puts it
        ' in the credit amount column.
        Select_sql = "SELECT NULL"
        Select_sql = Select_sql & ",m.acc_invoice_date"
        Select_sql = Select_sql & ",m.acc_invoice_month"
        Select_sql = Select_sql & ",m.acc_invoice_type"
        Select_sql = Select_sql & ",m.acc_invoice_num"
        Select_sql = Select_sql & ",m.acc_invoice_fjs"
        Select_sql = Select_sql & ",b.acc_code"
        Select_sql = Select_sql & ",b.acc_profile"
        Select_sql = Select_sql & ",case when b.acc_debit=null then 0 else b.acc_debit end"
        Select_sql = Select_sql & ",case when b.acc_credit=null then 0 else b.acc_credit end "
        Select_sql = Select_sql & ",case when b.acc_debit<>0 then b.acc_amount else 0 end"
        Select_sql = Select_sql & ",case when b.acc_debit<>0 then 0 else b.acc_amount end"
        Select_sql = Select_sql & ",m.acc_invoice_zd"
        Select_sql = Select_sql & ",b.acc_xh"
        ' Voucher headers are joined to detail lines on year, month and voucher number, limited to
        ' the current year and period range.
        Select_sql = Select_sql & " FROM acc_invoice_ljpz m, acc_mxb b"
        Select_sql = Select_sql & " Where m.acc_invoice_year = b.acc_invoice_year"
        Select_sql = Select_sql & " and m.acc_invoice_month = b.acc_invoice_month"
        Select_sql = Select_sql & " and m.acc_invoice_num = b.acc_invoice_num"
        Select_sql = Select_sql & " and m.acc_invoice_year=" & CurYear
        Select_sql = Select_sql & " and m.acc_invoice_month between " & BegPeriod & " and " & EndPeriod

        ' When fn_CheckYear reports the year's flag as 0, lines from acc_invoice are added with
        ' Union All and the same column layout.
        If fn_CheckYear(CurYear) = True Then
            Select_sql = Select_sql & vbCrLf & " Union All" & vbCrLf
            Select_sql = Select_sql & " SELECT NULL"
            Select_sql = Select_sql & ",acc_invoice_date"
            Select_sql = Select_sql & ",acc_invoice_month "
            Select_sql = Select_sql & ",acc_invoice_type"
            Select_sql = Select_sql & ",acc_invoice_num"
            Select_sql = Select_sql & ",acc_invoice_fjs"
            Select_sql = Select_sql & ",acc_code"
            Select_sql = Select_sql & ",acc_profile"
            Select_sql = Select_sql & ",case when acc_debit=null then 0 else acc_debit end "
            Select_sql = Select_sql & ",case when acc_credit=null then 0 else acc_credit end "
            Select_sql = Select_sql & ",case when acc_debit<>0 then acc_amount else 0 end"
            Select_sql = Select_sql & ",case when acc_debit<>0 then 0 else acc_amount end"
            Select_sql = Select_sql & ",acc_invoice_zd "
            Select_sql = Select_sql & ",acc_xh"
            Select_sql = Select_sql & " FROM acc_invoice"
            Select_sql = Select_sql & " Where acc_invoice_year=" & CurYear
            Select_sql = Select_sql & " and acc_invoice_month between " & BegPeriod & " and " & EndPeriod
        End If

        ' Added after any union, so it orders the combined rows by month, voucher type, voucher
        ' number and line sequence (acc_xh).
        Select_sql = Select_sql & " order by 3,4,5,14"

        If mExportClass.xExport_ToFile(sExportPath, _
                            clsExportTran.eExportFileType.iExportGLVoucher, _
                            mFormInfo.MyP8Client, _
                            Select_sql, _
                            pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        bResult = True

        Return bResult
    End Function



    ''' <summary>
    ''' Reads the smallest zw_data_character for the year through a new client on m_sConn and
    ''' returns True only when it formats to 0. An error returns False.
    ''' </summary>
    Private Function fn_CheckYear(ByVal iYear As Integer) As Boolean
        On Error GoTo Err_Handle
        Dim myP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim sSQl As String

        Dim sTmp As String
        fn_CheckYear = False
        sSQl = "SELECT min(zw_data_character) FROM zw_data_order WHERE zw_year= " & iYear
        myP8Client.ConnectionString = m_sConn
        myP8Client.CommandText = sSQl
        sTmp = myP8Client.GetValue()
        ' The value is formatted as an integer before it is compared with 0.
        If CommLib.clsComm.xFormat(sTmp, CommLib.clsComm.iDataFormat.iInteger) = 0 Then
            Return True
        End If
Err_Handle:
        Exit Function
    End Function
End Class
