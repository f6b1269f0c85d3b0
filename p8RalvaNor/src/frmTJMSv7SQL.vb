' Exports accounting data from a SQL Server finance database into the export files written by the
' shared export class. OnLoadTree lists as account-set nodes those non-excluded databases that
' hold a user table named VOUCH. Selecting a node builds m_sConn for that database and fills the
' year and period choices from dbo.vouch. OnTranProc walks the checked tree nodes, and for each
' leaf iniTranPar points the shared client at that database and starts a batch. OnMyTranProc
' writes the definition file, then periods, project types, projects, accounts, balances and
' vouchers in that fixed order, stopping at the first failure and advancing the progress bar after
' each finished step.
Imports CommLib.clsComm.iDataFormat
Imports CommLib.clsComm.eCollectType
Imports CommLib.clsComm.eExportInfo
Imports CommLib.clsExportTran.eExportFileType
Imports p8Form.clsForm
Imports CommLib.DBExpand.eDataBaseType
Imports p8Form.clsProStep
Imports System.Data.SqlClient
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports CommLib.clsSmartXls
Imports CommLib.clsDic
Imports System.Data.Odbc
Imports CommLib
Imports CommLib.DBExpand
Imports p8Form.clsStep
Imports SysProg

Partial Public Class frmTJMSv7SQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Shared form settings; its MyP8Client is the one query client reused by every method, so each
    ''' query sets ConnectionString before CommandText.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the selected account-set database, rebuilt on node selection and in
    ''' iniTranPar; OnLoadYear, OnLoadPeriod and fn_Check query through it.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Row from the account table built by OnLoadAcctMore; item 2 is its Database column.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private pAvi As CommLib.clsProgress
    Private m_dbArr As ArrayList() = Nothing
    Private sBegDate, sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' CurYear and the period range are copied from the base form at the start of OnMyTranProc and
    ''' spliced into the export SQL.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private SvAcct As New ArrayList
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed to the account, balance and voucher exports;
    ''' nothing else in this file changes it.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter used as the period loop variable in OnTranGLBal; the other methods
    ''' declare their own local i.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' The base is called twice: first with Nothing, then after the settings below are set
    ''' (database collection, SQL Server only, financial export info), so the second call builds the
    ''' export format from them.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {iExportInfo_Fin}
        '将控件和变量同步 
        mFormInfo.eDataBaseType = eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo) '构建导出格式
    End Sub
    ''' <summary>
    ''' No search results are offered; account sets come from the tree instead.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_
        OnAutoSearch = True
        Exit Function
Err_:
    End Function
    ''' <summary>
    ''' Runs two queries against master: one lists databases, the next keeps only those with a VOUCH
    ''' table. Returns Nothing on no data or on error, because the result is preset at 67.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_
        Dim dtAcctData, dtTmp As DataTable
        Dim strConn As String = ""
        Dim strLeft As String = ""
        Dim strSum As String = ""

        dtTmp = Nothing
        OnLoadAcctMore = dtTmp

        ' bolConWithServer picks between the server name in cobServer and the separate IP,
        ' instance and port fields.
        If bolConWithServer Then
            strConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        strLeft = ""
        strSum = ""
        strLeft = " Select name "
        strLeft += " from sysdatabases "
        ' System and sample databases are excluded by name; upper() makes the match
        ' case-insensitive.
        strLeft += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        strLeft += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = strLeft
        dtAcctData = mFormInfo.MyP8Client.GetDataTable

        strLeft = ""
        strSum = ""
        If IsNothing(dtAcctData) OrElse dtAcctData.Rows.Count = 0 Then
            MsgBox("无天健明盛v7财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        ' Builds one SELECT per database joined by UNION ALL; each yields its name four times only
        ' when that database's sysobjects holds a user table named VOUCH, so databases without it
        ' drop out. For databases A and B the text is "select 'A' n1,... from [A].dbo.sysobjects
        ' ... union all select 'B' ...". Quotes are doubled for the literal and closing brackets
        ' for the identifier.
        For i = 0 To dtAcctData.Rows.Count - 1
            If strSum <> "" Then strSum += vbCrLf & " union all "

            strSum += " select '" & Replace(xFormat(dtAcctData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            strSum += ",'" & Replace(xFormat(dtAcctData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            strSum += ",'" & Replace(xFormat(dtAcctData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            strSum += ",'" & Replace(xFormat(dtAcctData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            strSum += " from [" & Replace(xFormat(dtAcctData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            ' With no wildcard, like acts as an equality test on the uppercased name.
            strSum += " where upper(name) like 'VOUCH' and type ='U'"

        Next
        If strSum <> "" Then
            ' A trailing order by sorts the whole union, not just its last branch.
            strSum += " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = strSum
        dtTmp = mFormInfo.MyP8Client.GetDataTable
        dtAcctData = New DataTable
        dtAcctData.TableName = "AcctData"
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")
        ' Typed as the enum so readers of the row get the database type back, not a string.
        dtAcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtAcctData.Columns.Add("DispName")

        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            MsgBox("无天健明盛v7财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim nRow As DataRow
        ' ZtBh comes from the row index, padded to three digits: the fourth row gives "004" and
        ' DispName "004|name". Rows with an empty name are skipped but still use up a number, so
        ' gaps can appear.
        For i = 0 To dtTmp.Rows.Count - 1
            If xFormat(dtTmp.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) <> "" Then
                nRow = dtAcctData.NewRow()
                nRow.Item("ZtBh") = Strings.Format(i + 1, "000")
                nRow.Item("ZtName") = xFormat(dtTmp.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                nRow.Item("Database") = xFormat(dtTmp.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                ' ServerName always takes cobServer.Text, even when the connection was built from
                ' the IP fields.
                nRow.Item("ServerName") = cobServer.Text
                nRow.Item("DBType") = m_DataBaseType
                nRow.Item("DispName") = Strings.Format(i + 1, "000") & "|" & xFormat(dtTmp.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                dtAcctData.Rows.Add(nRow)
            End If
        Next
        Return dtAcctData
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Clears the base year list with (0,0), then reads the distinct voucher years. Rows come back
    ''' in ascending order, so the first row is the earliest year and the last the latest. If there
    ''' are none, BegYear and EndYear stay 0 and the base gets 0,0 again.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_
        Dim strSql As String = ""
        Dim dtTmp As DataTable
        Dim BegYear As Integer
        Dim EndYear As Integer

        strSql = ""
        strSql = "Select distinct accyear"
        strSql += " from dbo.vouch"
        strSql += " order by 1"

        ' Uses m_sConn, so it must run after a node has been selected or prepared by iniTranPar.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        dtTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            '对初始完全匹配的期间处理
            BegYear = dtTmp.Rows(0).Item(0)
            EndYear = dtTmp.Rows(dtTmp.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(BegYear, EndYear)
        Exit Function
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Fills the period list with the distinct months that hold vouchers in the chosen start year;
    ''' months without vouchers are not offered. This method has no error handler.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim strSql As String
        Dim nextmonth As Long
        Dim lastmonth As Long
        Dim strDate As String
        Dim dtTmp As DataTable
        Dim arrPeriodMore As New ArrayList

        '建立期间列数组
        strSql = ""
        nextmonth = 0
        lastmonth = 0

        ' Overwrites the CurYear field; OnMyTranProc sets it again before exporting.
        CurYear = mFormInfo.iBegYear


        strSql = "SELECT distinct accmonth"
        strSql += " FROM dbo.vouch where accyear=" & CurYear
        strSql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        dtTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For iRow As Integer = 0 To dtTmp.Rows.Count - 1
                arrPeriodMore.Add(dtTmp.Rows(iRow).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrPeriodMore)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from OnLoadAcctMore. Each row becomes a top-level node whose text is
    ''' column 5 (DispName) and whose Tag is the DataRow that OnLoadTreeItem and iniTranPar read
    ''' back. The first account set is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ERR_

        m_DataBaseType = mFormInfo.eDataBaseType
        Dim i As Integer
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)


        Dim dTree As DataTable = Nothing
        dTree = OnLoadAcctMore()


        ' Nothing means no account sets or a load error, already reported by OnLoadAcctMore.
        If IsNothing(dTree) Then Exit Sub
        For i = 0 To dTree.Rows.Count - 1
            Dim TVNode As TreeNode = TVItems.Nodes.Add(dTree.Rows(i).Item(5))
            TVNode.Tag = dTree.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
ERR_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' For a node tagged with a DataRow, rebuilds m_sConn for its database and refreshes years,
    ''' then periods. That order matters because OnLoadPeriod reads mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim m_NoErr As String
        m_NoErr = ""
        If (e.Tag.GetType Is GetType(DataRow)) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct.Item(2) '数据库名称
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Depth-first walk over every node. A checked leaf tagged with a DataRow is exported through
    ''' iniTranPar; any other node is recursed into, so checked leaves under unchecked parents are
    ''' still found. The untyped parameter is late-bound, so both the TreeView and TreeNodes work
    ''' since each has Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each Node As TreeNode In e.Nodes
            If Node.Checked AndAlso (Node.Nodes.Count = 0) AndAlso (Node.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function


    ''' <summary>
    ''' Prepares one export: takes the database from the row and the company name from the text
    ''' after "|" ("004|ABC" gives "ABC"). It then rebuilds the connection and starts a batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates input and creates a single-bar progress sized by clsProStep. It then exports every
    ''' checked account set and signals batch completion once, after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim proStep As New clsProStep(Me)
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)

        '逐一选择并导出
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Returns False unless every selected step succeeds; OnExportOK runs only on full success.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")

        '建立设置文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Steps run only when financial info is requested and each runs only if its file type is
        ' selected. A step failure or user stop returns False and skips the rest.
        If iExportInfo.Contains(iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    '导出期间信息
    Private Function OnTranPeriod() As Boolean
        Dim SQL As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods of CurYear, whatever range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        ' A stop request after a successful write still returns False, halting the remaining
        ' steps.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim SQL As String = ""
        iMaxProjectCount = 0
        '建立项目分类文件
        OnTranProjectType = False
        ' The SQL passed here is empty.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim SQL As String = ""
        OnTranProject = False
        ' The SQL passed here is empty.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        ' Columns: subject code, name, its first character as the top-level class, and a direction
        ' of 1 for debit subjects else -1. Subject "1001" with debit=1 gives class "1" and
        ' direction 1. One-character codes are left out.
        sql = "SELECT subid,"
        sql += "subname,"
        sql += "left(subid,1),"
        sql += "case when debit=1 then 1 else -1 end,"
        sql += "0 "
        sql += "FROM subject "
        sql += "where len(subid)<>1 "
        sql += "Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False
        ' Two modes: per-period rows with opening balance and movements, or a single opening
        ' balance before BegPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query per period. It unions an opening-balance row (vouchers before the period)
            ' with a movement row (debit and credit totals within the period) for each subject.
            For i = BegPeriod To EndPeriod

                sql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sql += " FROM ( "

                sql += " select a.subid as KMDM,"
                sql += i & " AS QJ "
                sql += ", sum(isnull(w.qcye,0)*(case when debit=1 then 1 else -1 end))*(case when a.debit= 1 then 1 else -1 end) AS QCYE"
                sql += ", 0 AS QCSL "
                sql += ", 0 AS JFLJJE "
                sql += ", 0 AS DFLJJE "
                sql += ", 0 AS JFLJSL "
                sql += ", 0 AS DFLJSL "
                sql += " FROM subject a left join "
                sql += "(SELECT a.subid ,"
                ' Inside w, a is the voucher table, so a.debit marks a line as debit (1) or credit
                ' (0); debit minus credit is then signed by the subject's direction via b.debit.
                sql += "(sum(convert(decimal(20,2),case when a.debit=1 then money else 0 end))-sum(convert(decimal(20,2),case when a.debit=0 then money else 0 end)))"
                sql += "*(case when b.debit=1 then 1  else -1 end ) as qcye "
                sql += "from dbo.vouch a, dbo.subject b "
                sql += "where a.subid=b.subid "
                ' Period keys are year plus a two-digit month compared as strings: month 3 gives
                ' "Y03", which sorts before "Y10". Without the padding "Y3" would sort after
                ' "Y10".
                sql += "and CONVERT(VARCHAR(10),a.accyear)+right('00'+CONVERT(VARCHAR(10),a.accmonth),2)"
                sql += "< CONVERT(VARCHAR(10)," & CurYear & " )+right('00'+CONVERT(VARCHAR(10)," & i & " ),2)"
                sql += " group by a.subid ,b.debit ) w "
                ' The prefix match rolls child subjects into each parent: subject "1001" also
                ' gathers "100101" and "100102", and itself.
                sql += "on w.subid like a.subid + '%' "
                sql += "where len(a.subid)<>1 "
                sql += "group by a.subid,a.debit "

                sql += " UNION ALL "
                sql += " select a.subid as KMDM,"
                sql += i & " AS QJ "
                sql += ", 0 AS QCYE"
                sql += ", 0 AS QCSL "
                sql += ", SUM(ISNULL(W.JFJE,0)) AS JFLJJE "
                sql += ", SUM(ISNULL(W.DFJE,0)) AS DFLJJE "
                sql += ", 0 AS JFLJSL "
                sql += ", 0 AS DFLJSL "
                sql += " FROM subject a left join "
                sql += "(SELECT a.subid "
                sql += " ,sum(convert(decimal(20,2),case when a.debit=1 then money else 0 end)) as JFJE"
                sql += " ,sum(convert(decimal(20,2),case when a.debit=0 then money else 0 end)) as DFJE "
                sql += "from dbo.vouch a, dbo.subject b "
                sql += "where a.subid=b.subid "
                sql += "and CONVERT(VARCHAR(10),a.accyear)+right('00'+CONVERT(VARCHAR(10),a.accmonth),2)"
                sql += "= CONVERT(VARCHAR(10)," & CurYear & " )+right('00'+CONVERT(VARCHAR(10)," & i & " ),2)"
                sql += " group by a.subid ,b.debit ) w "
                sql += "on w.subid like a.subid + '%' "
                sql += "where len(a.subid)<>1 "
                sql += "group by a.subid,a.debit "

                ' Grouping by subject merges the two rows: QJ is the same i on both, and the sums
                ' add the balance row to the movement row.
                sql += " )V "
                sql += " GROUP BY V.KMDM"
                sql += " order by 1,2"


                '余额表
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, (i > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next i

        Else
            ' Opening balance of each subject from all vouchers dated before BegPeriod of CurYear,
            ' with a trailing zero column.
            sql = "SELECT a.subid,"
            sql += "sum(isnull(v.qcye,0)"
            sql += "*(case when debit=1 then 1 else -1 end))*(case when a.debit= 1 then 1 else -1 end),"
            sql += "0 "

            sql += "FROM subject a left join "
            sql += "(SELECT a.subid ,"
            sql += "(sum(convert(decimal(20,2),case when a.debit=1 then money else 0 end)) "
            sql += "-sum(convert(decimal(20,2),case when a.debit=0 then money else 0 end))) "
            sql += "*(case when b.debit=1 then 1  else -1 end ) as qcye "
            sql += "from dbo.vouch a, dbo.subject b "
            sql += "where a.subid=b.subid "
            sql += "and CONVERT(VARCHAR(10),a.accyear)+right('00'+CONVERT(VARCHAR(10),a.accmonth),2)"
            sql += "<CONVERT(VARCHAR(10)," & CurYear & " )+right('00'+CONVERT(VARCHAR(10)," & BegPeriod & " ),2) "
            sql += " group by a.subid ,b.debit ) v "
            sql += "on v.subid like a.subid + '%' "
            sql += "where len(a.subid)<>1 "
            sql += "group by a.subid,a.debit "
            sql += "Order By 1"

            '余额表
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' One row per voucher line in CurYear within the period range. Money goes to the debit column
    ''' when debit=1 and to the credit column when debit=0. Rows are ordered by date, month, voucher
    ''' type and number, with constant placeholders in the other columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = ""
        sql = "select NULL,"
        sql += "accdate,"
        sql += "accmonth,"
        sql += "vouchtype,"
        sql += "vouchid ,"
        sql += "0,"
        sql += "subid,"
        sql += "[digest],"
        sql += "case when debit=1 then money else 0 end,"       '借方
        sql += "case when debit=0 then money else 0 end,"        '贷方
        sql += "0,"
        sql += "0,"
        sql += "''"
        sql += " from dbo.vouch "
        sql += "where accyear = " & CurYear
        sql += " and accmonth between " & BegPeriod & " and " & EndPeriod
        sql += " order by 2,3,4,5  "
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' Val turns the enum into its number, which is looked up in the list of selected export file
    ''' types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' True only when the query returns at least one row. Any error jumps to the label and leaves
    ''' the False set at 491.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo ERR_
        Dim strSql As String = ""
        fn_Check = False
        strSql = " select " & sField & " from " & sTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        Dim dtTmp As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            Return False
        End If
        Return True
ERR_:
    End Function
End Class
