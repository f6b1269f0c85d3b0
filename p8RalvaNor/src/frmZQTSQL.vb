' Lists the databases on a SQL Server that hold a WagBill user table, shows them as checked tree
' nodes, and exports the financial data of each checked one to files. Selecting a node, or loading
' the tree, stores that node's row in vAcct; its third column is the connection string that
' OnLoadYear and the export use. OnLoadYear reads the year range from BasPeriod, and OnLoadPeriod
' always offers months 1 to 12. OnTranProc sets up the progress bar, then for each checked node
' points the shared client at that database and calls OnTranBatch. OnMyTranProc copies the chosen
' year and periods into fields and runs the export steps in a fixed order, stopping at the first
' failure or cancel.
Imports p8Form
Imports CommLib.clsComm
Imports CommLib
Imports CommLib.DBExpand

Public Class frmZQTSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Its MyP8Client is the one connection used by every query here. GetAcctTable, OnLoadYear and
    ''' OnTranProc each reassign its ConnectionString, so a query runs against whichever database
    ''' was set last.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Acct and AcctMore both end in GetAcctTable("WagBill"); any other value leaves the tree
    ''' empty.
    ''' </summary>
    Public m_LoadType As frmP8Form.eLoadType = eLoadType.Acct
    ''' <summary>
    ''' Row of the AcctData table built by GetAcctTable: column 0 is the database name, column 1 the
    ''' display name (the same name), column 2 the connection string.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress


    ''' <summary>
    ''' CurYear through iExportInfo are filled at the start of OnMyTranProc, so the export steps
    ''' must only run after that.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranPeriod and passed on to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base receives Nothing first and then the filled settings: collect from a database, SQL
    ''' Server only, financial export only. m_DataBaseType keeps SQL Server for the connection
    ''' strings built in GetAcctTable.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search is done here; the function returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrRoutine

        Exit Function
ErrRoutine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrRoutine
        Exit Function

ErrRoutine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Only tags that are DataRows, which OnLoadTree sets, change the current account, and the year
    ''' range is then reloaded from that database.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        '加载节点

        If vTreeNode.Tag.GetType Is GetType(DataRow) Then
            Dim vData As DataRow = vTreeNode.Tag
            vAcct = vData
            OnLoadYear(0, 0)
            txtCustName.Text = vData.Item(1)

        End If
    End Sub

    ''' <summary>
    ''' Each node is labelled with column 1 and tagged with its whole row. The first node is checked
    ''' and made current so the year list matches it without a click.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        '加载树节点
        Dim tb As DataTable
        If m_LoadType = eLoadType.Acct Then
            tb = OnLoadAcct()
        ElseIf m_LoadType = eLoadType.AcctMore Then
            tb = OnLoadAcctMore()
        Else
            tb = Nothing
        End If
        TVItems.Nodes.Clear()
        If tb Is Nothing Then Exit Sub
        Dim i As Integer
        Dim n As TreeNode
        For i = 0 To tb.Rows.Count - 1
            n = TVItems.Nodes.Add(tb.Rows(i).Item(1))
            n.Tag = tb.Rows(i)
        Next
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes.Item(0).Checked = True
            vAcct = tb.Rows(0)
            OnLoadYear(0, 0)
            txtCustName.Text = vAcct.Item(1)
        End If
        TVItems.ExpandAll()
    End Sub

    ''' <summary>
    ''' On error the message is shown and Nothing is returned, which OnLoadTree treats as having no
    ''' accounts.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrRoutine


        OnLoadAcct = OnLoadAcctMore()
        Exit Function
ErrRoutine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo errRoutine

        Return GetAcctTable("WagBill")

        Exit Function
errRoutine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' vAcct must already be set, because its column 2 selects the database. The base gets (0, 0)
    ''' first, then the smallest and largest Year found in BasPeriod as the start and end of the
    ''' range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim vMaxYear As Integer
        Dim vMinYear As Integer
        Dim sSQL As String = ""
        Dim tb As New DataTable

        sSQL = "SELECT MAX(Year),MIN(Year) FROM BasPeriod"

        mFormInfo.MyP8Client.ConnectionString = vAcct.Item(2)
        mFormInfo.MyP8Client.CommandText = sSQL
        tb = mFormInfo.MyP8Client.GetDataTable

        vMaxYear = tb.Rows(0).Item(0)
        vMinYear = tb.Rows(0).Item(1)

        MyBase.OnLoadYear(vMinYear, vMaxYear)
    End Function

    ''' <summary>
    ''' The arrPeriod argument is ignored: the periods are always the twelve months, and CurYear is
    ''' taken from the chosen begin year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim vArr As New ArrayList
        CurYear = mFormInfo.iBegYear
        For i = 1 To 12
            vArr.Add(i)
        Next
        MyBase.OnLoadPeriod(vArr)
    End Function

    ''' <summary>
    ''' If OnCheckInput fails, nothing starts. The progress step count comes from clsProStep. Every
    ''' checked node sets the connection and sCompanyName before OnTranBatch, and OnTranBatchOK runs
    ''' once after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)

        Dim i As Integer
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes.Item(i).Tag)

                mFormInfo.MyP8Client.ConnectionString = vAcct.Item(2)
                sCompanyName = vAcct.Item(1)
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' The main file gets the period count EndPeriod - BegPeriod + 1; for example, periods 3 to 5
    ''' give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function


        pAvi.xAddStep()
        ' Steps run only when financial info is chosen, and each only if its file type is
        ' selected. A False return leaves the later files unwritten and skips OnExportOK.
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

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' A step runs only when its file type, passed through Val, is found in mclsExportFileType's
    ''' list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Writes twelve monthly periods of CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        iMaxProjectCount = 0
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Writes the project type file through xExportZeroFile, with no data query.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False

        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Writes the project file the same way, with no data query.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Only codes longer than two characters are taken, skipping one typeid and deleted rows. KMXZ
    ''' is the first character of the code, and JDFX is 1 for direction 'd', otherwise -1. For
    ''' example, code '1001' with direction 'd' gives KMXZ '1' and JDFX 1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSQL As String

        sSQL = "SELECT DISTINCT UserCode as KMDM,"
        sSQL = sSQL & "FullName as KMMC,"
        sSQL = sSQL & "LEFT(UserCode,1) as KMXZ,"
        sSQL = sSQL & "(CASE WHEN direction='d' THEN 1 ELSE -1 END) as JDFX,"
        sSQL = sSQL & "0 as XMS "
        sSQL = sSQL & "FROM BasSubject "
        sSQL = sSQL & "WHERE LEN(UserCode)>2 AND typeid<>'000010000100187' "
        sSQL = sSQL & " and deleted=0 "
        sSQL = sSQL & "ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSQL As String = ""
        Dim i As Integer

        ' The opening balance is DebitTTL00 minus LendTTL00, signed by direction. For example,
        ' debit 500 and lend 200 give 300 for 'd' and -300 otherwise.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then
            sSQL = "SELECT UserCode as KMDM,"
            sSQL = sSQL & "(DebitTTL00-LendTTL00)*(CASE WHEN direction='d' THEN 1 ELSE -1 END) as QCYE,"
            sSQL = sSQL & "0 as QCSL "
            sSQL = sSQL & "FROM BasSubject "
            sSQL = sSQL & "WHERE LEN(UserCode)>2 "
            sSQL = sSQL & "ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' One call per period, with the flag argument False only for BegPeriod and True for
            ' the rest.
            For i = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps detail lines whose atypeid has no BasSubject row; their KMDM is NULL.
    ''' The period filter is inclusive at both ends, and since PZLX is always 1, the rows are
    ''' ordered by period and then by vchcode.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String

        sSQL = "SELECT NULL as BZH,"
        sSQL = sSQL & "a.date as ZDRQ,"
        sSQL = sSQL & "a.period as QJ,"
        sSQL = sSQL & "1 as PZLX,"
        sSQL = sSQL & "a.vchcode as PZH,"
        sSQL = sSQL & "0 as FJ,"
        sSQL = sSQL & "b.UserCode as KMDM,"
        sSQL = sSQL & "a.comment as BZ,"
        sSQL = sSQL & "debittotal as JFE,"
        sSQL = sSQL & "lendtotal as DFE,"
        sSQL = sSQL & "debitqty as JSL,"
        sSQL = sSQL & "lendqty as DSL,"
        sSQL = sSQL & "'' as ZDR "
        sSQL = sSQL & "FROM AccBillDetail a "
        sSQL = sSQL & "LEFT JOIN BasSubject b ON a.atypeid=b.typeid "
        sSQL = sSQL & "WHERE a.period BETWEEN " & xFormat(BegPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " AND " & xFormat(EndPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " "
        sSQL = sSQL & "ORDER BY 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' The first query, run on master, lists the databases except the names in the list. The second
    ''' builds one UNION ALL query that counts, per database, the dbo user tables (xtype 'U') named
    ''' tableName, and only databases with a count above 0 become rows.
    ''' </summary>
    Private Function GetAcctTable(ByVal tableName As String) As DataTable
        Dim tblSrc As DataTable = Nothing
        Dim tb As New DataTable
        Dim sDbName As String
        Dim sDbIdent As String

        Dim sSQL As String = "SELECT name "
        sSQL = sSQL & "FROM sysdatabases "
        sSQL = sSQL & "WHERE UPPER(name) NOT IN ('MASTER','MODEL','MSDB','TEMPDB','PUBS','NORTHWIND')"

        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.CommandText = sSQL
        tblSrc = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        For i As Integer = 0 To tblSrc.Rows.Count - 1
            sDbName = CStr(tblSrc.Rows(i).Item(0))
            ' Brackets quote the name and any ']' is doubled, so a]b becomes [a]]b]; inside the
            ' string literals every ' is doubled too.
            sDbIdent = "[" & sDbName.Replace("]", "]]") & "]"
            If sSQL <> "" Then sSQL = sSQL & " UNION ALL "
            sSQL = sSQL & "SELECT '" & sDbName.Replace("'", "''") & "',COUNT(*) "
            sSQL = sSQL & "FROM " & sDbIdent & ".dbo.sysobjects "
            sSQL = sSQL & "WHERE xtype='U' AND id=OBJECT_ID('" & sDbIdent.Replace("'", "''") & ".dbo." & tableName & "')"
        Next

        mFormInfo.MyP8Client.CommandText = sSQL
        tblSrc = mFormInfo.MyP8Client.GetDataTable

        tb.TableName = "AcctData"
        tb.Columns.Add("AcctNum")
        tb.Columns.Add("AcctName")
        tb.Columns.Add("sConn")

        Dim iCheck As Integer
        For i As Integer = 0 To tblSrc.Rows.Count - 1
            ' The count is converted to Integer; a database whose count is 0 gets no row.
            iCheck = clsComm.xFormat(tblSrc.Rows(i).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
            If iCheck > 0 Then
                Dim tbRow As DataRow = tb.NewRow
                tbRow("AcctNum") = tblSrc.Rows(i).Item(0)
                tbRow("AcctName") = tblSrc.Rows(i).Item(0)
                ' Each row gets its own connection string with that database name, using the same
                ' server and login as the master query.
                tbRow("sConn") = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, clsComm.xFormat(tblSrc.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                tb.Rows.Add(tbRow)
            End If
        Next

        Return tb
    End Function


End Class
