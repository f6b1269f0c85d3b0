' Builds a data-collection form that connects to a SQL Server, finds the accounting sets stored
' there, and exports the chosen sets' finance data to files. OnLoadTree calls OnLoadAcctMore to
' list the sets as tree nodes. Selecting a node makes OnLoadTreeItem build the connection string
' in m_sConn and load years and periods. OnTranProc walks the checked nodes through GetNode and
' iniTranPar. Each one reconnects and hands off to OnTranBatch, after which OnMyTranProc writes
' the define file and then the period, project type, project, account, balance and voucher files
' in that order, sharing pAvi, sExportPath and iMaxProjectCount.
Imports System.Data
Imports System.Data.SqlClient
Imports CommLib
Imports p8Form
Imports CommLib.clsComm
Imports CommLib.DBExpand

Public Class frmHQErpSQL
    Inherits frmP8Form

    Private mFormInfo As New clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' Row of the AcctData table taken from a node's Tag; column 2 holds the database name that the
    ''' connection string points at.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Progress object created in OnTranProc; every export step reports through it and stops when
    ''' xStoped is set.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer

    ''' <summary>
    ''' Starts as SQL Server; OnLoadTree replaces it with mFormInfo.eDataBaseType before the set
    ''' list is built, and that value is stored in each row's DBType column.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = eDataBaseType.eDB_SQLServer

    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Passed to the account, balance and voucher exports; OnTranProjectType resets it to 1 before
    ''' those steps run.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1

    Private vItem As DataTable

    Private sItemValue As String

    ''' <summary>
    ''' Connection string for the selected set's own database, built in OnLoadTreeItem and
    ''' iniTranPar and used by OnLoadYear.
    ''' </summary>
    Private m_sConn As String

    Private BegDate As String
    Private EndDate As String

    Private mDBName As String = ""

    ''' <summary>
    ''' Copies the shared year, period and export-info values into this form's fields before the
    ''' designer controls are created; OnMyTranProc copies them again at export time.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The base is called once with Nothing, then again with the populated mFormInfo: database
    ''' collection, the finance export as the only export type, and SQL Server as the only database
    ''' type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        ReDim mFormInfo.IntArrExportInfo(0)
        mFormInfo.IntArrExportInfo(0) = eExportInfo.iExportInfo_Fin

        ReDim mFormInfo.IntArrDataBaseType(0)
        mFormInfo.IntArrDataBaseType(0) = eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Returns an empty list, so this form offers no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vPara As New Hashtable
        Dim vReturn As New ArrayList
        Return vReturn
    End Function


    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean


        On Error GoTo Err
        Return False
Err:
    End Function

    ''' <summary>
    ''' Runs three queries on the master database. The first lists the non-system databases. The
    ''' second keeps those that contain a user table named ACCT_ACCTSETINFO. The third unions
    ''' Acct_AcctSetInfo from each of those databases. The result has columns ZtBh, ZtName,
    ''' Database, ServerName, DBType and DispName, in that order, which fixes the indexes 2 and 5
    ''' that callers use. If any stage returns no rows, or an error is raised, the function returns
    ''' Nothing after showing a message.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHandle
        Dim vData, vServer, vDBName As DataTable
        Dim RtnVal As DataTable = Nothing
        Dim vSql As String
        Dim vConn As String
        Dim vData1 As DataTable = Nothing
        Dim vData2 As DataTable = Nothing
        Dim vData3 As DataTable = Nothing

        RtnVal = vData1
        ' With bolConWithServer the server name from cobServer is used; otherwise the address is
        ' made from the IP, instance and port boxes. OnLoadTreeItem and iniTranPar repeat the same
        ' choice.
        If bolConWithServer Then
            vConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            vConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        vSql = ""
        vSql = " Select name "
        vSql = vSql & " from sysdatabases "
        vSql = vSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        vSql = vSql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = vSql
        vDBName = mFormInfo.MyP8Client.GetDataTable()

        vSql = ""
        If IsNothing(vDBName) OrElse (vDBName.Rows.Count = 0) Then
            MsgBox("无宏桥ERP帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Each database adds one branch to a UNION ALL; the branch returns the database name only
        ' when its sysobjects has the table, so databases without it give no row.
        For i As Integer = 0 To vDBName.Rows.Count - 1
            If vSql <> "" Then
                vSql = vSql & vbCrLf & " union all "
            End If
            vSql = vSql & " select '" & xFormat(vDBName.Rows(i)(0)) & "' n1"
            vSql = vSql & " from [" & xFormat(vDBName.Rows(i)(0)) & "].dbo.sysobjects "
            vSql = vSql & " where upper(name) like 'ACCT_ACCTSETINFO' and type ='U'"
        Next
        If vSql <> "" Then vSql = vSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = vSql
        vServer = mFormInfo.MyP8Client.GetDataTable()
        vSql = ""
        If IsNothing(vServer) OrElse (vServer.Rows.Count = 0) Then
            MsgBox("无宏桥ERP帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' Column 1 joins the set ID and name with a pipe, for example ID 001 and name Main give
        ' "001|Main"; iniTranPar later splits node text on that pipe.
        For i As Integer = 0 To vServer.Rows.Count - 1
            If vSql <> "" Then
                vSql = vSql & vbCrLf & "union all" & vbCrLf
            End If
            vSql = vSql & "select AcctSetID"
            vSql = vSql & ",AcctSetID+'|'+AcctName"
            vSql = vSql & ",AcctName"
            vSql = vSql & ",DBName"
            vSql = vSql & " from [" & xFormat(vServer.Rows(i)(0)) & "].dbo.Acct_AcctSetInfo"
        Next
        If vSql <> "" Then
            vSql = vSql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = vSql
        vData = mFormInfo.MyP8Client.GetDataTable()

        RtnVal = New DataTable
        RtnVal.TableName = "AcctData"
        RtnVal.Columns.Add("ZtBh")
        RtnVal.Columns.Add("ZtName")
        RtnVal.Columns.Add("Database")
        RtnVal.Columns.Add("ServerName")
        RtnVal.Columns.Add("DBType")
        RtnVal.Columns("DBType").DataType = GetType(eDataBaseType)
        RtnVal.Columns.Add("DispName")

        If IsNothing(vData) OrElse (vData.Rows.Count = 0) Then
            MsgBox("无宏桥ERP帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To vData.Rows.Count - 1
            ' Rows whose set ID is empty are skipped rather than added to the tree.
            If xFormat(vData.Rows(i)(0)) <> "" Then
                Dim vRow As DataRow = RtnVal.NewRow
                vRow("ZtBh") = xFormat(vData.Rows(i)(0))
                vRow("ZtName") = xFormat(vData.Rows(i)(2))
                vRow("Database") = xFormat(vData.Rows(i)(3))
                ' Every row records the cobServer text as its server, even when the connection
                ' used the IP fields.
                vRow("ServerName") = cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = xFormat(vData.Rows(i)(1))
                RtnVal.Rows.Add(vRow)
            End If
        Next
        Return RtnVal

ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the years of Acct_AcctSetInfo rows whose AcctState is 'C', sorted ascending, so the
    ''' first row gives the start year and the last row the end year. For example, rows 3, 4 and 5
    ''' give the range 3 to 5. When no rows come back, a message is shown and the base receives 0
    ''' and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim vStartYear As Integer
        Dim vEndYear As Integer
        Call MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle
        Dim vSql As String

        Dim vData As DataTable

        vSql = ""
        vSql = "SELECT AcctYear"
        vSql = vSql & " FROM Acct_AcctSetInfo where AcctState='C'"
        vSql = vSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSql

        vData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then

            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else

            vStartYear = CInt(vData.Rows(0)(0))
            vEndYear = CInt(vData.Rows(vData.Rows.Count - 1)(0))


        End If


        Call MyBase.OnLoadYear(vStartYear, vEndYear)

        Return OnLoadYear

ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Ignores arrPeriod and always offers periods 1 to 12, also resetting BegPeriod and EndPeriod
    ''' to that range.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo ErrHandle

        MyBase.OnLoadPeriod(Nothing)
        Dim vBegYear As Integer
        Dim i As Integer

        Dim arrPeriods As New ArrayList
        vBegYear = mFormInfo.iBegYear

        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            arrPeriods.Add(i)
        Next

        Call MyBase.OnLoadPeriod(arrPeriods)

        Return OnLoadPeriod

ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree as a flat list: one node per set, titled with DispName (column 5) and
    ''' tagged with its DataRow. The first set is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandle
        Call MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vTmp As DataTable = Nothing
        vTmp = OnLoadAcctMore()
        If IsNothing(vTmp) Then Exit Sub

        For i As Integer = 0 To vTmp.Rows.Count - 1
            Dim oTreeNode As TreeNode = TVItems.Nodes.Add(vTmp.Rows(i)(5))

            oTreeNode.Tag = vTmp.Rows(i)
        Next

        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)


        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow, so the tree itself and any other node are ignored.
    ''' It points the shared client at the set's database before loading years, because OnLoadYear
    ''' queries through that connection.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim vSelectSQL As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag

            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Walks the tree recursively. A checked node with no children and a DataRow tag starts one
    ''' export through iniTranPar; any other node has its children searched.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vNode As System.Windows.Forms.TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else

                GetNode(vNode)
            End If
        Next vNode
    End Function

    ''' <summary>
    ''' Reconnects the shared client to the node's database and sets sCompanyName from the node
    ''' text. Text after the first pipe is used when one exists, so "001|Main" gives "Main".
    ''' OnTranBatch follows only once the connection is set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag

        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops unless OnCheckInput passes. It creates the progress bar with the step count from
    ''' clsProStep, exports each checked set through GetNode, and then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim ProSteps As New clsProStep(Me)

        pAvi.xSetProgressStep(ProSteps.OnGetSetp(), 0)

        GetNode(TVItems)

        Call OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim vReturn As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        vReturn = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count passed here is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Files are written only when Account_1 is selected, and each one only if its type is in
        ' the chosen file list. A step returning False ends the export before the next one.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function


            ' This step sets iMaxProjectCount, which also starts at 1 where it is declared. The
            ' account, balance and voucher exports pass that value on.
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        vReturn = True
        Return vReturn
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear through the shared client.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vsql As String = ""


        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Writes a single project type, code 'W'. The account export marks accounts that carry partner
    ''' codes with that same code.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim vsql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 1

        vsql = "SELECT distinct 'W'"
        vsql = vsql & ",'往来核算'"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client _
            , vsql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports each distinct trimmed partner code with its name from Acct_wangldw, skipping rows
    ''' whose code is empty, ordered by code.
    ''' </summary>
    Private Function OnTranProject() As Boolean


        Dim vsql As String = ""

        vsql = "SELECT DISTINCT rtrim(ltrim(wangldwbm)) as bm, wangldwmc"
        vsql = vsql & " From Acct_wangldw WHERE (wangldwbm <> '')"
        vsql = vsql & " ORDER BY bm "

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, vsql, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True

    End Function

    ''' <summary>
    ''' The left join to acct_kemyeb can repeat an account, and DISTINCT removes identical rows.
    ''' Type text maps to 1 to 5 for asset, liability, equity, cost and profit/loss, and to 6
    ''' otherwise. Direction 'J' gives 1 and anything else -1. The partner columns give 1 and 'W'
    ''' when a joined balance row has a non-empty partner code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim vsql As String = ""
        OnTranAccount = False
        vsql = " SELECT distinct rtrim(ltrim(a.kembm)), a.kembymc,"
        vsql = vsql & " CASE WHEN kemlx = '资产' THEN 1 WHEN kemlx = '负债' THEN 2 WHEN kemlx = '权益'"
        vsql = vsql & " THEN 3 WHEN kemlx = '成本' THEN 4 WHEN kemlx = '损益' THEN 5 ELSE 6 END,"
        vsql = vsql & " CASE WHEN kemfx = 'J' THEN 1 ELSE - 1 END,"
        vsql = vsql & " case when charindex('往来',kembymc)>0 then 1 else 0 end,"
        vsql = vsql & " case when b.wangldwbm<>'' then 1 else 0 end,"
        vsql = vsql & " case when b.wangldwbm<>'' then 'W' else '' end"
        vsql = vsql & " From acct_kembm a"
        vsql = vsql & " left join acct_kemyeb b on a.kembm=b.kembm"
        vsql = vsql & " order by 1 "


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, vsql, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    ''' <summary>
    ''' When OnIsZZGLBal accepts mFormInfo, one export runs for each period from BegPeriod to
    ''' EndPeriod. The sixth argument is False for the first period and True for later ones, so
    ''' periods 1 to 3 pass False, True, True. Otherwise one query builds the opening balances.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim vsql As String = ""
        OnTranGLBal = False

        If OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vsql, pAvi, i > BegPeriod) Then Exit Function

                If pAvi.xStoped Then Exit Function

            Next
            pAvi.xAddStep()
        Else
            ' The first half totals balances per account and partner. Opening amounts are
            ' multiplied by 1 for direction 'J' and by -1 otherwise, so an amount of 100 on a
            ' non-'J' account becomes -100.
            vsql = " SELECT DISTINCT rtrim(ltrim(acct_kemyeb.kembm)) as kmbm, rtrim(ltrim(acct_kemyeb.wangldwbm)) as dwbm,"
            vsql = vsql & " sum(acct_kemyeb.qicye)*CASE WHEN acct_kembm.kemfx = 'J' THEN 1 ELSE - 1 END, sum(acct_kemyeb.sulqcye)"
            vsql = vsql & " FROM acct_kemyeb left outer join acct_kembm on rtrim(ltrim(acct_kembm.kembm))=rtrim(ltrim(acct_kemyeb.kembm))"
            ' The month key is the four-digit year followed by the two-digit period, so year 7 and
            ' period 3 give '000703'.
            vsql = vsql & " WHERE (acct_kemyeb.acctmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "')"
            vsql = vsql & " group by acct_kemyeb.kembm,acct_kemyeb.wangldwbm,acct_kembm.kemfx"
            vsql = vsql & " Union All"
            ' The second half adds one row per account with an empty partner code, summing only
            ' the rows that have a partner. The final order by account then partner puts the ''
            ' row first.
            vsql = vsql & " SELECT DISTINCT rtrim(ltrim(acct_kemyeb.kembm)) as kmbm, '' as dwbm,"
            vsql = vsql & " sum(qicye)*CASE WHEN acct_kembm.kemfx = 'J' THEN 1 ELSE - 1 END,"
            vsql = vsql & " Sum (acct_kemyeb.sulqcye)"
            vsql = vsql & " FROM acct_kemyeb left outer join acct_kembm on rtrim(ltrim(acct_kembm.kembm))=rtrim(ltrim(acct_kemyeb.kembm))"
            vsql = vsql & " WHERE (acctmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "' and rtrim(ltrim(acct_kemyeb.wangldwbm))<>'')"
            vsql = vsql & " group by acct_kemyeb.kembm,acct_kembm.kemfx"
            vsql = vsql & " order by 1,2"


            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vsql, pAvi, False, iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Each voucher line joins its header through fenlxxljz. The first ten characters of AcctDate
    ''' are reordered from ab/cd/efgh to efgh-ab-cd. The period is the last two characters of
    ''' AcctMon.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim vsql As String = ""
        OnTranGLVoucher = False

        vsql = " SELECT null,right(left(AcctDate,10),4)+'-'+left(left(AcctDate,10),2)+'-'+substring(left(AcctDate,10),4,2),"
        vsql = vsql & " right(rtrim(Acct_Yijzpzjbxx.AcctMon),2) AS 期间,"
        vsql = vsql & " Acct_Yijzpzjbxx.pingzz,"
        vsql = vsql & " Acct_Yijzpzjbxx.fenlxxljz,"
        vsql = vsql & " 0,"
        vsql = vsql & " rtrim(ltrim(Acct_yijzpzflxx.kembm)),"
        vsql = vsql & " rtrim(ltrim(Acct_yijzpzflxx.wangldwbm)),"
        vsql = vsql & " Acct_yijzpzflxx.resume,"
        vsql = vsql & " jiefje ,"
        vsql = vsql & " daifje,"
        vsql = vsql & " 0,"
        vsql = vsql & " 0,"
        vsql = vsql & " 1"
        vsql = vsql & " FROM Acct_yijzpzflxx INNER JOIN"
        vsql = vsql & " Acct_Yijzpzjbxx ON Acct_yijzpzflxx.fenlxxljz = Acct_Yijzpzjbxx.fenlxxljz"
        ' The year filter compares characters 7 to 10 of AcctDate. The period filter compares
        ' two-digit text, which sorts the same as the numbers because both sides are zero padded,
        ' so 03 to 11 lies between '03' and '11'.
        vsql = vsql & " WHERE right(left(AcctDate,10),4) = '" & Format(CurYear, "0000") & "'"
        vsql = vsql & " AND right(rtrim(Acct_Yijzpzjbxx.AcctMon),2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "'"
        vsql = vsql & " order by 期间,Acct_Yijzpzjbxx.pingzz,Acct_Yijzpzjbxx.fenlxxljz"


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vsql, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the given file type is in the user's chosen file list; OnMyTranProc skips any
    ''' export step whose type is absent.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Wraps a field in the null-replacement expression for m_DataBaseType; the default replacement
    ''' is "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function


End Class
