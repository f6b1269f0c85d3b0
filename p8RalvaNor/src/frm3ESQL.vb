' Exports financial data from databases on a SQL Server instance into files through the shared
' export classes. Account loading scans the server's user databases for those holding a ZH_KJKM
' table, reads each one's Sys_Zt rows, and shows them as tree nodes whose Tag holds the account
' row. Selecting a node points the per-account connection string at that database and loads its
' year range and a fixed list of twelve periods. A transfer walks each checked leaf node,
' retargets the connection and runs the batch for it. OnMyTranProc writes the define file, then
' the period, project type, project, account, balance and voucher exports in that fixed order,
' each gated by the enabled file types.
Option Explicit On

Imports CommLib
Imports CommLib.clsComm
Imports p8Form
Imports SysProg
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsExportTran

Public Class frm3ESQL
    Inherits frmP8Form

    ''' <summary>
    ''' Form settings handed to the base form; its MyP8Client is the one query client whose
    ''' ConnectionString is reassigned before each query set, so the method that ran last decides
    ''' which database a query hits.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the currently selected account database, set in OnLoadTreeItem and
    ''' iniTranPar and read by OnLoadYear; OnLoadAcctMore declares a local of the same name, so its
    ''' master-database string never lands here.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name taken from column 2 (DBName) of the selected account row; fn_TBName prefixes
    ''' it for Oracle.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Account row of the selected or currently transferring node; its columns are read by index,
    ''' so they follow the column order built in OnLoadAcctMore.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    Private pAvi As clsProgress
    ''' <summary>
    ''' Reset to Nothing at the start of each OnMyTranProc run.
    ''' </summary>
    Private m_dbArr() As Collections.ArrayList = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    ''' <summary>
    ''' Year and period range of the current transfer, copied from the base values in OnMyTranProc;
    ''' OnLoadPeriod also sets CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Export categories chosen for the run; only the financial category triggers the per-file
    ''' exports.
    ''' </summary>
    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Class-level counter reused as the period loop variable in OnTranGLBal, so after a complete
    ''' balance loop it holds EndPeriod + 1.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Shared query text used by OnLoadYear; the transfer methods declare their own local sql.
    ''' </summary>
    Private sql As String = ""
    ''' <summary>
    ''' Calls the base once with Nothing, then sets mFormInfo to allow only SQL Server collection
    ''' and the financial export category and calls the base again with it; m_DataBaseType keeps the
    ''' chosen type for the account rows.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)

        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer '默认给SQL2000
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No search results are offered; an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Return New ArrayList

    End Function

    ''' <summary>
    ''' Does nothing and returns False; the error handler only ends the function.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrLine

        Exit Function
ErrLine:

    End Function

    ''' <summary>
    ''' Delegates to OnLoadAcctMore; returns Nothing when that does or when an error is raised,
    ''' after showing the error text.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrLine
        Return OnLoadAcctMore()
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Builds the account table in three rounds of queries on the master connection: user
    ''' databases, then those holding a ZH_KJKM user table, then the Sys_Zt rows of each. Any empty
    ''' round shows a message and returns Nothing, as does any raised error.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrLine

        Dim dtAcct As DataTable
        Dim dtAcct_kjkm As DataTable = Nothing
        Dim dtAcct_Server As DataTable = Nothing
        Dim dtAcct_Server2 As DataTable = Nothing

        Dim m_sConn As String = ""
        Dim sql As String
        Dim DBCount As Integer

        OnLoadAcctMore = Nothing

        ' bolConWithServer picks between the server name in cobServer and the separate IP,
        ' instance and port fields.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        sql = " Select name "
        sql = sql & " from sysdatabases "
        ' System databases are left out by name, compared in upper case.
        sql = sql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sql = sql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        dtAcct_Server2 = mFormInfo.MyP8Client.GetDataTable
        sql = ""
        If IsNothing(dtAcct_Server2) OrElse dtAcct_Server2.Rows.Count = 0 Then
            MsgBox("无3E财务数据!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If

        ' One SELECT per database, joined by UNION ALL, each returning the database name only when
        ' its sysobjects has a user table named ZH_KJKM; with databases A and B where only B has
        ' it, the result is one row, B.
        For DBCount = 0 To dtAcct_Server2.Rows.Count - 1
            If sql <> "" Then
                sql = sql & vbCrLf & " union all "
            End If
            sql = sql & " select '" & xFormat(dtAcct_Server2.Rows(DBCount).Item(0), iDataFormat.iString) & "' n1"
            ' Square brackets quote the database name so names with spaces or special characters
            ' still work as a three-part prefix.
            sql = sql & " from [" & xFormat(dtAcct_Server2.Rows(DBCount).Item(0), iDataFormat.iString) & "].dbo.sysobjects "
            sql = sql & " where upper(name) ='ZH_KJKM' and type ='U'"
        Next
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        dtAcct_Server = mFormInfo.MyP8Client.GetDataTable
        sql = ""
        If IsNothing(dtAcct_Server) OrElse dtAcct_Server.Rows.Count = 0 Then
            MsgBox("无3E财务数据!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If

        ' For each qualifying database, reads distinct Ztdm, Dwmc and ZtMc from its Sys_Zt with
        ' the database name first, so the result columns are 0 database, 1 Ztdm, 2 Dwmc, 3 ZtMc.
        For DBCount = 0 To dtAcct_Server.Rows.Count - 1
            If sql <> "" Then
                sql = sql & vbCrLf & "union all" & vbCrLf
            End If
            sql = sql & " select distinct '" & xFormat(dtAcct_Server.Rows(DBCount).Item(0), iDataFormat.iString) & "',Ztdm "
            sql = sql & ",Dwmc"
            sql = sql & ",ZtMc"
            sql = sql & " from [" & xFormat(dtAcct_Server.Rows(DBCount).Item(0), iDataFormat.iString) & "].dbo.Sys_Zt "
        Next

        If sql = "" Then
            MsgBox("无3E财务数据！", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If

        If sql <> "" Then
            ' Sorts by database name across the whole union.
            sql = sql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        dtAcct_kjkm = mFormInfo.MyP8Client.GetDataTable

        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"

        ' Column order matters: OnLoadTree reads index 7 (DispName), and OnLoadTreeItem and
        ' iniTranPar read index 2 (DBName) and 8 (DWMC).
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("DBName")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("DWMC")

        If IsNothing(dtAcct_kjkm) OrElse dtAcct_kjkm.Rows.Count = 0 Then
            MsgBox("无百顺达帐套!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Return OnLoadAcctMore
        End If

        Dim row As DataRow

        For DBCount = 0 To dtAcct_kjkm.Rows.Count - 1
            ' Rows with an empty database name are skipped.
            If xFormat(dtAcct_kjkm.Rows(DBCount).Item(0), iDataFormat.iString) <> "" Then
                row = dtAcct.NewRow
                row.Item("ZtBh") = xFormat(dtAcct_kjkm.Rows(DBCount).Item(1), iDataFormat.iString)
                row.Item("ZtName") = xFormat(dtAcct_kjkm.Rows(DBCount).Item(3), iDataFormat.iString)
                row.Item("DBName") = xFormat(dtAcct_kjkm.Rows(DBCount).Item(0), iDataFormat.iString)
                ' ServerName always takes cobServer.Text, even when the connection was built from
                ' the IP fields.
                row.Item("ServerName") = cobServer.Text
                row.Item("DBType") = m_DataBaseType
                row.Item("UID") = txtUID.Text
                row.Item("PWD") = txtPWD.Text
                ' Display text is Ztdm and ZtMc joined by a bar, for example 001|Main; iniTranPar
                ' later takes the part after the bar as the company name.
                row.Item("DispName") = xFormat(dtAcct_kjkm.Rows(DBCount).Item(1), iDataFormat.iString) & "|" & xFormat(dtAcct_kjkm.Rows(DBCount).Item(3), iDataFormat.iString)
                row.Item("DWMC") = xFormat(dtAcct_kjkm.Rows(DBCount).Item(2), iDataFormat.iString)
                dtAcct.Rows.Add(row)
            End If
        Next

        Return dtAcct

ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)

        Return OnLoadAcctMore
    End Function

    ''' <summary>
    ''' Resets the base year range with 0, 0, then reads the distinct KJND values from PZ_MX through
    ''' m_sConn and passes the first and last as the range; sorted values 1, 4, 6 give 1 to 6. With
    ''' no rows the range stays 0 to 0 after the message; an error skips the second base call.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iEndYear2 As Integer
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ErrLine

        sql = "Select distinct KJND"
        sql = sql & " from PZ_MX"
        sql = sql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim dtYear As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        Else
            iBegYear = dtYear.Rows(0)(0)
            iEndYear2 = dtYear.Rows(dtYear.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores arrPeriod and always offers periods 1 through 12 after clearing the base list with
    ''' Nothing; CurYear is set from mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim tBegPeriod As Long
        Dim tEndPeriod As Long
        Dim i As Integer
        Dim arrPeriod2 As New ArrayList

        MyBase.OnLoadPeriod(Nothing)

        CurYear = mFormInfo.iBegYear
        tBegPeriod = 1
        tEndPeriod = 12

        For i = tBegPeriod To tEndPeriod
            arrPeriod2.Add(i)
        Next
        MyBase.OnLoadPeriod(arrPeriod2)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the account table, one top-level node per row with the row itself as
    ''' Tag, then expands it and selects the first account; a Nothing table leaves the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrLine

        Dim n As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)

        Dim dtAcct As DataTable = Nothing
        If Me.m_eLoadType = eLoadType.Acct Then
            dtAcct = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dtAcct = OnLoadAcctMore()
        End If
        If IsNothing(dtAcct) Then Exit Sub

        Dim i As Integer
        For i = 0 To dtAcct.Rows.Count - 1
            n = TVItems.Nodes.Add(dtAcct.Rows(i).Item(7))
            n.Tag = dtAcct.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow count as accounts: the row's database name and DWMC are
    ''' taken, m_sConn is pointed at that database, and years and periods are reloaded. OnLoadYear
    ''' must follow the m_sConn assignment because it queries through that field.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = vAcct.Item(8)
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub

    ''' <summary>
    ''' Walks the tree recursively; each checked leaf tagged with a DataRow is transferred at once
    ''' through iniTranPar, in tree order, and every other node is searched for children. Nested
    ''' results are discarded, so True only means a match among the direct children of e.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node the current account: sets vAcct, mDBName and the customer name, takes
    ''' sCompanyName from the text after the first bar (001|Main gives Main; text without a bar is
    ''' used whole), points m_sConn and the query client at the account database, then runs the
    ''' batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        txtCustName.Text = vAcct.Item(8)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if the input checks fail; otherwise creates a single-bar progress tracker, sets its
    ''' step count from clsProStep, transfers each checked account through GetNode, and finishes
    ''' with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim clsStep As New clsProStep(Me)
        pAvi.xSetProgressStep(clsStep.OnGetSetp, 0)

        GetNode(Me.TVItems)

        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of enabled export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    ''' <summary>
    ''' Copies the run's year, period range, export path and categories into fields, writes the
    ''' define file with period count EndPeriod - BegPeriod + 1 (periods 3 to 5 give 3), then runs
    ''' each enabled financial export in order. The first failure returns False and skips
    ''' OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean


        OnMyTranProc = False
        m_dbArr = Nothing

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath

        Me.iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "-") Then Exit Function

        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then 'eExportInfo.iExportInfo_Fin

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

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear; a stop request on the progress tracker returns
    ''' False before the step is counted.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String
        OnTranPeriod = False
        sql = ""


        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty query for project types and resets iMaxProjectCount to 0 before the later
    ''' exports read it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String
        OnTranProjectType = False

        sql = ""
        iMaxProjectCount = 0

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sql As String
        OnTranProject = False


        sql = ""



        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the ZH_KJKM rows as KMDM, KMMC, KMLB, YEFX and a constant 0, ordered by KMDM.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String
        OnTranAccount = False

        sql = ""
        sql = "SELECT KMDM"
        sql = sql & ",KMMC"
        sql = sql & ",KMLB"
        sql = sql & ",YEFX "
        sql = sql & ",0 "
        sql = sql & " FROM zh_kjkm "
        sql = sql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Two ways of building balances, chosen by clsFormExpand.OnIsZZGLBal: one query per month from
    ''' BegPeriod to EndPeriod, or one opening-balance set as of the start of CurYear.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String
        OnTranGLBal = False
        sql = ""
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' The sixth argument to the export is False for the first period and True for each
            ' later one.
            For i = BegPeriod To EndPeriod
                sql = ""
                sql = "SELECT V.KMDM, "
                sql = sql & i
                sql = sql & ",SUM(V.QCYE) "
                sql = sql & ",SUM(V.QCSL) "
                sql = sql & ",SUM(V.LJJF) "
                sql = sql & ",SUM(V.LJDF) "
                sql = sql & ", 0 "
                sql = sql & ", 0 "
                sql = sql & " FROM ( "
                sql = sql & " SELECT A.KMDM AS KMDM "
                ' The opening balance sign follows YEFX: with YEFX = 1 it is YE_QC + debits -
                ' credits, otherwise YE_QC + credits - debits; YE_QC 100 with prior debits 30 and
                ' credits 10 gives 120 or 80.
                sql = sql & ",CASE WHEN YEFX=1 THEN (ISNULL(A.YE_QC,0)+ISNULL(B.JFLJ,0)-ISNULL(B.DFLJ,0)) ELSE (ISNULL(A.YE_QC,0)+ISNULL(B.DFLJ,0)-ISNULL(B.JFLJ,0)) END AS QCYE  "
                sql = sql & ",0 AS QCSL,0 AS LJJF,0 AS LJDF "
                ' Only rows with SFMX = 'Y' carry opening balances; the LEFT JOIN keeps them even
                ' with no postings, and ISNULL turns the missing sums into 0.
                sql = sql & " FROM (SELECT KMDM,YE_QC,YEFX,DW,BM,GR,XM FROM ZH_KJKM WHERE SFMX='Y')A "
                sql = sql & " LEFT JOIN "
                ' Prior postings are those from earlier years or from months before i in CurYear,
                ' so for period 3 January and February are included.
                sql = sql & " (SELECT F.KMDM,SUM(F.JFJE)AS JFLJ,SUM(F.DFJE) AS DFLJ FROM PZ_MX F WHERE YEAR(F.PZRQ) < " & CurYear
                sql = sql & " OR (YEAR(F.PZRQ) = " & CurYear & "AND MONTH(F.PZRQ) < " & Format(i, "00") & ") GROUP BY KMDM ) B "
                sql = sql & " ON A.KMDM=B.KMDM "
                ' The second half adds month i's own debit and credit totals for every KMDM posted
                ' that month, and the outer GROUP BY merges both halves into one row per KMDM.
                sql = sql & " UNION ALL "
                sql = sql & " SELECT KMDM AS KMDM,0 AS QCYE,0 AS QCSL,SUM(JFJE)AS JFLJ,SUM(DFJE) AS DFLJ "
                sql = sql & " FROM PZ_MX "
                sql = sql & " WHERE " & "YEAR(PZRQ) = " & CurYear & " AND " & "MONTH(PZRQ) = " & Format(i, "00")
                sql = sql & " GROUP BY KMDM ) V "
                sql = sql & " GROUP BY V.KMDM "
                sql = sql & " ORDER BY 1"


                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function

            Next
        Else
            ' Without per-period balances, one query gives each SFMX = 'Y' account its balance
            ' carried into CurYear: YE_QC plus postings from the first day of the earliest KJND
            ' through the last day of the year before CurYear, signed by YEFX as above.
            sql = "SELECT A.KMDM"
            sql = sql & ",CASE WHEN YEFX=1 THEN (ISNULL(A.YE_QC,0)+ISNULL(B.JFLJ,0)-ISNULL(B.DFLJ,0)) ELSE (ISNULL(A.YE_QC,0)+ISNULL(B.DFLJ,0)-ISNULL(B.JFLJ,0)) END AS QCYE  "
            sql = sql & ",0"
            sql = sql & " FROM (SELECT KMDM,YE_QC,YEFX,DW,BM,GR,XM FROM ZH_KJKM WHERE SFMX='Y')A "
            sql = sql & " LEFT JOIN "
            sql = sql & " (SELECT F.KMDM,SUM(F.JFJE)AS JFLJ,SUM(F.DFJE) AS DFLJ FROM PZ_MX F,(SELECT MIN(KJND)AS MIN_ND FROM PZ_MX) J WHERE F.PZRQ BETWEEN J.MIN_ND+'-01-01' "
            sql = sql & " AND '" & (CurYear - 1) & "-12-31'  GROUP BY KMDM ) B "
            sql = sql & " ON A.KMDM=B.KMDM "
            sql = sql & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then Exit Function

        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines joined to their header and to the PZZ mapped from the header's PZLX;
    ''' headers whose PZLX has no pzmb_main row drop out, and a PZLX mapped to several PZZ values
    ''' repeats its lines once per value. Results are ordered by KJQJ, PZZ and PZH.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String

        OnTranGLVoucher = False
        sql = ""


        sql = ""
        sql = "SELECT NULL"
        sql = sql & ",A.PZRQ"
        sql = sql & ",A.KJQJ"
        sql = sql & ",C.PZZ"
        sql = sql & ",A.PZH"
        sql = sql & ",A.DJZS"
        sql = sql & ",B.KMDM"
        sql = sql & ",B.ZY"
        sql = sql & ",B.JFJE"
        sql = sql & ",B.DFJE"
        sql = sql & ",0"
        sql = sql & ",0"
        sql = sql & ",A.ZRKJ"
        sql = sql & " FROM pz_main A,pz_mx B,(SELECT DISTINCT PZLX,PZZ FROM pzmb_main) C "
        ' Filtered by year and by the months BegPeriod to EndPeriod of CurYear.
        sql = sql & " WHERE A.PZID=B.PZID AND A.PZLX=C.PZLX AND A.KJND= " & CurYear & " AND MONTH(A.PZRQ) BETWEEN " & BegPeriod & " AND " & EndPeriod & "  ORDER BY 3,4,5  "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Returns the table name, prefixed with mDBName and a dot only for Oracle, followed by the
    ''' alias when one is given: PZ_MX with alias A gives PZ_MX A on SQL Server.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ''添加表名
        Dim sTable As String

        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            sTable = mDBName & "." & sTableName
        Else
            sTable = sTableName
        End If
        If sAliasName <> "" Then
            sTable = sTable & " " & sAliasName
        End If
        fn_TBName = sTable
    End Function

End Class
