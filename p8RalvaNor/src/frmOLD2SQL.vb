' Lists the SQL Server databases that hold an ACCOUNT_AUX_RELATION table, reads accounting data
' from them and writes it out as export files through the shared export class of the form
' framework. GetAccts builds one row per matching database, and later code reads columns 1, 2 and
' 3 of that row as display name, company name and connection string. Selecting a tree node stores
' its row in vAcct, whose connection string is then used to load the fiscal year range. OnTranProc
' runs one base batch per checked node. OnMyTranProc writes the definition file and then runs the
' selected export steps in a fixed order, stopping at the first one that fails or when the
' progress window reports a stop.
Imports CommLib.clsComm
Imports CommLib.clsComm.eInputType
Imports CommLib.clsComm.eCollectType
Imports CommLib.clsComm.eExportInfo
Imports CommLib.clsExportTran.eExportFileType
Imports CommLib.clsExportTran.eUnit
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports p8Form.frmP8Form

Public Class frmOLD2SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Shared settings object: its MyP8Client connection string is reassigned by GetAccts,
    ''' OnLoadYear and OnTranProc, so each query runs against whichever database was set last.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm '定义窗体基类信息实例

    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start and reused when building connection strings and the
    ''' definition file.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Chooses the loader in OnLoadTree; any value other than ACCT or AcctMore leaves the tree
    ''' empty.
    ''' </summary>
    Public m_LoadType As frmP8Form.eLoadType = Nothing

    ''' <summary>
    ''' Current account row from GetAccts: AcctNum, AcctName, DbName, sConn, read by index 1 to 3
    ''' elsewhere.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew in each OnTranProc run; every export step uses it for tip text, step counts and
    ''' stop checks, so those steps rely on OnTranProc having run first.
    ''' </summary>
    Private pAvi As clsProgress

    ''' <summary>
    ''' Set from the chosen start year in OnLoadPeriod and overwritten from the inherited iCurYear,
    ''' iBegPeriod and iEndPeriod at the start of OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Passed to every xExport_ToFile call except the per-period balance loop; OnTranPeriod resets
    ''' it to 0.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Earliest year_id in FISCAL_YEAR for the current account; OnTranGLBal compares it with
    ''' CurYear to choose its balance query.
    ''' </summary>
    Private iBeginYear As Integer

    ''' <summary>
    ''' 窗体初期
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs once with no form info and again at the end, after mFormInfo has
        ' been filled in.
        MyBase.OnP8Start(Nothing)

        '输入信息定义
        mFormInfo.eCollectType = DataBase
        ' Only SQL Server is offered as a source, and only the financial export set.
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {iExportInfo_Fin}

        '数据库设置
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' 人工查询
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo errHand

        Exit Function

errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 自动查询
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo errHand

        Exit Function

errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载客户树节点项目
    ''' </summary>
    ''' <param name="vTreeNode"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)

        ' Only nodes whose Tag holds a DataRow, as OnLoadTree sets them, switch the current
        ' account.
        If vTreeNode.Tag.GetType Is GetType(DataRow) Then

            Dim vRow As DataRow = CType(vTreeNode.Tag, DataRow)
            vAcct = vRow

            ' Years are loaded before the name is shown because OnLoadYear connects through the
            ' sConn column of the row just stored in vAcct.
            OnLoadYear(0, 0)
            txtCustName.Text = vRow.Item(1)

        End If

    End Sub

    ''' <summary>
    ''' 加载客户TreeNodes
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        Dim dtAcct As DataTable
        ' Both load types end up calling GetAccts with the same table name.
        If m_LoadType = frmP8Form.eLoadType.ACCT Then
            dtAcct = OnLoadAcct()
        ElseIf m_LoadType = frmP8Form.eLoadType.AcctMore Then
            dtAcct = OnLoadAcctMore()
        Else
            dtAcct = Nothing
        End If

        ' The tree is cleared before the null check, so a failed load leaves it empty.
        TVItems.Nodes.Clear()

        Dim TNode As TreeNode
        Dim iRow As Integer

        If IsNothing(dtAcct) Then Exit Sub
        For iRow = 0 To dtAcct.Rows.Count - 1
            ' Node text is column 1, AcctName, which GetAccts fills with the database name.
            TNode = TVItems.Nodes.Add(dtAcct.Rows(iRow).Item(1))
            TNode.Tag = dtAcct.Rows(iRow)
        Next

        If TVItems.Nodes.Count > 0 Then

            ' The first account is checked and loaded by default, so a year range exists without a
            ' click.
            TVItems.Nodes(0).Checked = True
            vAcct = dtAcct.Rows(0)

            OnLoadYear(0, 0)
            txtCustName.Text = vAcct.Item(1)

        End If

        TVItems.ExpandAll()

    End Sub

    ''' <summary>
    ''' 加载客户列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcct() As DataTable

        ' On an error the message is shown and the function falls through with Nothing, which
        ' OnLoadTree treats as no accounts.
        On Error GoTo errHand
        Return OnLoadAcctMore()

errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo errHand

        Return GetAccts("ACCOUNT_AUX_RELATION")

errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载年度
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim maxYear, minYear As Integer
        Dim vRetValue As Boolean
        Dim strSQL As String = ""
        Dim vTable As New DataTable

        ' Returns one row holding the largest and smallest year_id; vAcct must already be set,
        ' since its connection string is used next.
        strSQL = "SELECT MAX(year_id),MIN(year_id) from FISCAL_YEAR ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = vAcct.Item(3)
        mFormInfo.MyP8Client.CommandText = strSQL
        vTable = mFormInfo.MyP8Client.GetDataTable

        maxYear = CType(vTable.Rows(0).Item(0), Integer)
        minYear = CType(vTable.Rows(0).Item(1), Integer)
        ' Kept for OnTranGLBal before the base receives the actual range.
        iBeginYear = minYear
        MyBase.OnLoadYear(minYear, maxYear)

        Return vRetValue
    End Function

    ''' <summary>
    ''' 加载会计期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim retValue As Boolean
        Dim iBegSetPeriod, iEndSetPeriod As Long
        Dim iCurInt As Integer

        Dim arrForeCastAcctYearPeriod As New ArrayList

        CurYear = mFormInfo.iBegYear

        ' Always offers the 12 monthly periods, whatever the account.
        iBegSetPeriod = 1
        iEndSetPeriod = 12

        For iCurInt = CInt(iBegSetPeriod) To CInt(iEndSetPeriod)
            arrForeCastAcctYearPeriod.Add(iCurInt)
        Next

        MyBase.OnLoadPeriod(arrForeCastAcctYearPeriod)

        Return retValue
    End Function

    ''' <summary>
    ''' 数据转换
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean

        ' If the base input check fails, nothing runs and the function returns the default False.
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStep As New p8Form.clsProStep(Me)
        ' The progress bar total comes from clsProStep before any account is processed.
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)
        '获取账套数据
        Dim iRow As Integer
        ' For each checked node the client is pointed at that account's sConn, sCompanyName takes
        ' its DbName, and one base batch runs.
        For iRow = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(iRow).Checked Then
                vAcct = CType(IIf(IsNothing(TVItems.Nodes(iRow).Tag), "", TVItems.Nodes(iRow).Tag), DataRow)
                mFormInfo.MyP8Client.ConnectionString = vAcct.Item(3)
                sCompanyName = vAcct.Item(2)
                MyBase.OnTranBatch()
            End If
        Next

        ' Called once after every checked account has been handed to OnTranBatch.
        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' 转入账套数据
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is derived from the range, so periods 3 to 5 give 5 - 3 + 1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                          m_DataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), _
                          CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        ' Steps run in this order; each is skipped unless its file type is selected, and a False
        ' from any step ends the run without OnExportOK.
        If iExportInfo.Contains(iExportInfo_Fin) Then
            If CheckExportFile(iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True

        Exit Function

    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the numeric value of the file type is among the selected export file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' 转入会计期间
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False

        ' Writes the period file as 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, _
        0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        ' Only this step resets iMaxProjectCount, so later steps start from 0 when periods are
        ' exported.
        iMaxProjectCount = 0

        OnTranPeriod = True

        Exit Function

    End Function

    ''' <summary>
    ''' 转入项目大类
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False

        ' No query runs for this step; the file is written by xExportZeroFile alone.
        If Not mExportClass.xExportZeroFile(sExportPath, iExportProjectType, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True

        Exit Function

    End Function

    ''' <summary>
    ''' 转入项目
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        OnTranProject = False

        If Not mExportClass.xExportZeroFile(sExportPath, iExportProject, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

        Exit Function

    End Function

    ''' <summary>
    ''' 账户
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        Dim strSQL As String
        '账户表

        strSQL = "SELECT account_id,"
        strSQL += "account_name,"
        ' Column order: id, name, the first character of the id, two constants, parent id, level,
        ' and a leaf flag.
        strSQL += "LEFT(account_id,1),"
        strSQL += "1,"
        strSQL += "0,"
        ' A one-character group_id becomes NULL, so an account under group '1' is exported with no
        ' parent, while a longer group_id is kept as the parent.
        strSQL += "CASE WHEN LEN(group_id)=1 THEN NULL ELSE group_id END,"
        strSQL += "account_level,"
        ' Group accounts get 0 and all others 1.
        strSQL += "CASE WHEN is_group=1 THEN 0 ELSE 1 END "
        strSQL += "FROM account "
        strSQL += "WHERE group_id is not null "
        strSQL += "ORDER BY 1"

        ' Written as iExportAccount2 even though the selection was checked for iExportAccount.
        If Not mExportClass.xExport_ToFile(sExportPath, iExportAccount2, _
        mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True

        Exit Function

    End Function

    ''' <summary>
    ''' 会计期间账户余额
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False

        Dim strSQL As String = "", iCurInt As Integer

        If Not OnIsZZGLBal(mFormInfo) Then

            ' When the earliest year is CurYear or the year before, opening amounts and quantities
            ' are read straight from GEN_LEDGER for that year.
            If iBeginYear = CurYear Or iBeginYear = CurYear - 1 Then
                strSQL = "SELECT account_id,amt_begin,qty_begin " & _
                         "FROM GEN_LEDGER " & _
                         "WHERE year_id=" & iBeginYear & " ORDER BY 1"
            Else
                ' Otherwise the opening amount is amt_begin plus prior-year debits minus credits
                ' from SUB_LEDGER: 100 + 50 - 20 = 130; quantity is 0.
                Dim strSQLArr() As String = {"SELECT a.account_id,a.qcye+a.ye,0 FROM (SELECT a.account_id,a.ye,ISNULL(b.amt_begin,0) as qcye " & _
                "FROM (SELECT account_id,(SUM(ISNULL(debit_amt,0))-SUM(ISNULL(credit_amt,0))) as ye FROM SUB_LEDGER WHERE year_id<", CurYear, _
                " GROUP BY account_id) a " & _
                "LEFT JOIN GEN_LEDGER b ON a.account_id=b.account_id) a " & _
                "UNION " & _
                "SELECT account_id,amt_begin,0 FROM GEN_LEDGER " & _
                "WHERE account_id not in (SELECT DISTINCT account_id FROM SUB_LEDGER WHERE year_id<", CurYear, ") ORDER BY 1"}

                strSQL = String.Concat(strSQLArr)
            End If

            If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, _
            mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        Else

            If iBeginYear = CurYear Or iBeginYear = CurYear - 1 Then

            End If

            ' The flag is False only for the first period and True for each later one, so periods
            ' 3 to 5 pass False, True, True.
            For iCurInt = BegPeriod To EndPeriod
                '期间余额
                If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (iCurInt > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

        Exit Function

    End Function

    ''' <summary>
    ''' 会计凭证
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim strSQL As String

        ' The first column is always NULL and the month of the voucher date serves as its period.
        strSQL = "SELECT NULL,"
        strSQL += "a.voucher_date,"
        strSQL += "MONTH(a.voucher_date),"
        strSQL += "c.voucher_type_name,"
        strSQL += "a.voucher_id,"
        strSQL += "a.voucher_attach,"
        strSQL += "b.account_id,"
        strSQL += "b.explanation,"
        ' Missing debit or credit amounts are exported as 0.
        strSQL += "CASE WHEN b.debit_amt is not null then b.debit_amt ELSE 0 END,"
        strSQL += "CASE WHEN b.credit_amt is not null then b.credit_amt ELSE 0 END,"
        strSQL += "0,"
        strSQL += "0,"
        strSQL += "a.voucher_checked "

        strSQL += "FROM VOUCHER a "
        ' LEFT JOIN keeps a voucher with no rows as one row with a NULL account and zero amounts.
        strSQL += "LEFT JOIN VOUCHER_ROW b ON a.voucher_id=b.voucher_id "
        strSQL += "LEFT JOIN VOUCHER_TYPE c ON a.voucher_type_id=c.voucher_type_id "
        ' Periods 3 to 5 select vouchers dated in months 3, 4 and 5 of CurYear.
        strSQL += "WHERE YEAR(a.voucher_date)=" & CurYear & " and MONTH(a.voucher_date) between " & BegPeriod & " and " & EndPeriod & " "
        ' Sorting by month, type name and voucher id keeps each voucher's rows together.
        strSQL += "ORDER BY 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, iExportGLVoucher, _
        mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True

        Exit Function

    End Function

    ''' <summary>
    ''' 获取所有数据库包含指定表名的数据库、将结果DataTable返回（账套及连接信息）
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Private Function GetAccts(ByVal tableName As String) As DataTable
        Dim vTable As DataTable = Nothing
        Dim iFieldValue As Integer

        Dim vDataTable As New DataTable

        Dim strDBName As String
        Dim strSQL As String

        strSQL = "SELECT name "
        strSQL += "FROM sysdatabases "
        ' System and sample databases are left out by name, regardless of case.
        strSQL += "WHERE UPPER(name) NOT IN ('MASTER','MODEL','MSDB','TEMPDB','PUBS','NORTHWIND')"

        ' The first query connects to master on the chosen server with the user id and password
        ' typed on the form.
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, _
        "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        mFormInfo.MyP8Client.CommandText = strSQL


        vTable = mFormInfo.MyP8Client.GetDataTable()

        strSQL = ""

        Dim iRow As Integer
        ' One UNION ALL query is built that yields one row per database with a count of matching
        ' tables.
        For iRow = 0 To vTable.Rows.Count - 1
            strDBName = CStr(vTable.Rows(iRow).Item(0))

            If strSQL <> "" Then
                strSQL += " UNION ALL "
            End If

            ' Quotes are doubled in literals and closing brackets doubled inside the bracketed
            ' name, so odd database names still form valid SQL.
            strSQL += "SELECT '" & strDBName.Replace("'", "''") & "',COUNT(*) "
            strSQL += "FROM [" & strDBName.Replace("]", "]]") & "].dbo.sysobjects "
            ' Counts user tables whose id matches the named table in that database, giving 1 when
            ' present and 0 otherwise.
            strSQL += "WHERE xtype='U' AND id=OBJECT_ID('" & strDBName.Replace("'", "''") & ".dbo." & tableName & "')"

        Next

        mFormInfo.MyP8Client.CommandText = strSQL

        vTable = mFormInfo.MyP8Client.GetDataTable()

        vDataTable.TableName = "AcctData"
        ' The column order matters: other methods read AcctName, DbName and sConn by index 1, 2
        ' and 3.
        vDataTable.Columns.Add("AcctNum")
        vDataTable.Columns.Add("AcctName")
        vDataTable.Columns.Add("DbName")
        vDataTable.Columns.Add("sConn")

        For iRow = 0 To vTable.Rows.Count - 1

            ' The count is converted through xFormat, and databases with a count of 0 are skipped.
            iFieldValue = CType(xFormat(vTable.Rows(iRow).Item(1), iDataFormat.iInteger, Nothing, 0), Integer)

            If iFieldValue > 0 Then
                Dim vDatarow As DataRow

                vDatarow = vDataTable.NewRow

                Dim sDbName As String = vTable.Rows(iRow).Item(0)

                vDatarow.Item("AcctNum") = sDbName
                vDatarow.Item("AcctName") = sDbName
                vDatarow.Item("DbName") = sDbName
                ' Each row gets its own connection string to that database, reused when the
                ' account is loaded or exported.
                vDatarow.Item("sConn") = xGetConntionString(ConfigData, m_DataBaseType, _
               xFormat(sDbName, iDataFormat.iString, Nothing, 0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                vDataTable.Rows.Add(vDatarow)
            End If
        Next iRow

        Return vDataTable
    End Function

End Class
