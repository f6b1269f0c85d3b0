' Reads ledgers, years and accounting periods from a SQL Server finance database and exports
' periods, auxiliary items, accounts, balances and vouchers through the shared export class.
' Ledgers are found either in one fixed database or by probing every user database on the server.
' The chosen ledger is shown as a tree node whose DataRow tag sets ZHTH, mDBName and m_sConn.
' Later queries and every RJ_Option lookup depend on those fields. OnTranProc walks the checked
' nodes and runs one batch per ledger. OnMyTranProc then runs the export steps in a fixed order
' and stops at the first failure.
Imports System.Data
Imports System.Data.OleDb
Imports CommLib.DBExpand
Imports CommLib.DB
Imports CommLib.clsComm
Imports CommLib
Imports p8Form
Imports p8Form.frmP8Form

Public Class frmRJSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client is the one query client that every
    ''' method here repoints by setting ConnectionString before each query.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Export year and period range, seeded from the shared globals and refreshed at the start of
    ''' each OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Auxiliary item column count passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable, sItemValue As String
    ''' <summary>
    ''' m_sConn is the connection string for the ledger now selected; RJ_Option and all export
    ''' queries rely on it being set first.
    ''' </summary>
    Private m_sConn As String, BegDate As String, EndDate As String
    ''' <summary>
    ''' mDBName and ZHTH come from columns 2 and 0 of the selected ledger row and scope every
    ''' per-ledger query.
    ''' </summary>
    Private mDBName As String = "", ZHTH As String = ""

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' The base is called once with Nothing, then again once the collect type, the export kind
    ''' (finance only) and the database type (SQL Server only) are filled in.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns one data-source entry only when the registry holds a non-empty server value, and an
    ''' empty list otherwise.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vOraSvr As Hashtable = New Hashtable
        Dim vItems As New ArrayList
        Dim sMySqlPara As String = ""
        Dim sMSSqlPara As String = ""
        sMSSqlPara = OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\RockSoft", "serverip", "")))
        '加载SQL SERVER 数据源  
        If sMSSqlPara <> "" Then
            sName = "润嘉财务软件@(SQL Server)"
            ' Each entry is a Hashtable with keys sName and sPara, the display name and the server
            ' text.
            vOraSvr.Add("sName", sName)
            vOraSvr.Add("sPara", sMSSqlPara)
            vItems.Add(vOraSvr)
        End If
        Return vItems
    End Function

    ''' <summary>
    ''' With a parameter, the text goes into the server box and the result is True; with none, the
    ''' host name is read but False is returned.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Dim bolR As Boolean = False
        Dim sIP As String
        If StartPara = "" Then
            sIP = System.Net.Dns.GetHostName()
        Else
            sIP = StartPara
            cobServer.Text = sIP
            Return True
        End If
Err:
        Return bolR
    End Function

    ''' <summary>
    ''' Lists ledgers from the ZW_ZHT table of one fixed database and returns a table whose column
    ''' order the tree code relies on: 0 is the code, 2 the database and 5 the display text.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim vAcct As DataTable
        Dim AcctConnStr As String, sSQL As String
        Dim rs As DataTable
        Dim GetAcct As New DataTable
        Dim Ldr As DataRow

        vAcct = GetAcct
        If bolConWithServer Then
            AcctConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "rockzht", mFormInfo.AcctServer, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            AcctConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "rockzht", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' GROUP BY collapses repeated code and name pairs, so each ledger shows once even when
        ' ZW_ZHT holds several year rows for it.
        sSQL = "SELECT ZHTH,ZHTH+'|'+ZHTMCH,ZHTMCH"
        sSQL = sSQL + " from ZW_ZHT "
        sSQL = sSQL + " GROUP BY ZHTH,ZHTMCH "
        sSQL = sSQL + " ORDER BY ZHTH,ZHTMCH"

        '得到润嘉数据库相关信息数据表
        mFormInfo.MyP8Client.ConnectionString = AcctConnStr
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable

        '创建DataTable
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns.Item("DBType").DataType = GetType(eDataBaseType)
        vAcct.Columns.Add("DispName")

        ' The empty table returned here has no columns, so the tree loop simply adds no nodes.
        If IsNothing(rs) = True OrElse rs.Rows.Count = 0 Then
            MsgBox("无润嘉财务软件帐套!", MsgBoxStyle.Information)
            Return GetAcct
        End If
        For i = 0 To rs.Rows.Count - 1
            ' Rows with an empty ledger code are skipped.
            If xFormat(rs.Rows(i).Item(0)) <> "" Then
                Ldr = vAcct.NewRow
                Ldr("ZtBh") = xFormat(rs.Rows(i).Item(0))
                Ldr("ZtName") = xFormat(rs.Rows(i).Item(2))
                Ldr("Database") = "rockzht"
                Ldr("ServerName") = mFormInfo.AcctServer
                Ldr("DBType") = m_DataBaseType
                Ldr("DispName") = xFormat(rs.Rows(i).Item(1))
                vAcct.Rows.Add(Ldr)
            End If
        Next

        Return vAcct

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return GetAcct
    End Function

    ''' <summary>
    ''' Finds ledgers on every user database in three passes: list databases, keep those that hold a
    ''' ZW_ZHT user table, then union the ledger rows of all of them.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim vAcct As DataTable
        Dim AcctConnStr As String, sSQL As String
        Dim rs As DataTable = Nothing, rsData As DataTable = Nothing
        Dim GetAcct As New DataTable
        Dim Ldr As DataRow

        vAcct = GetAcct
        If bolConWithServer Then
            AcctConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            AcctConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '查找所有的sql帐套
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL + " from sysdatabases "
        ' System databases are left out by upper-cased name, so the filter does not depend on
        ' letter case.
        sSQL = sSQL + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL + " Order by name "

        '查找所有的sql帐套
        mFormInfo.MyP8Client.ConnectionString = AcctConnStr
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable

        '循环创建所有的帐套里的润嘉帐套表
        sSQL = ""
        If IsNothing(rs) = True OrElse rs.Rows.Count = 0 Then
            MsgBox("无润嘉财务软件帐套!", MsgBoxStyle.Information)
            Return vAcct
        End If
        ' Builds one SELECT per database against its own sysobjects. A database without a ZW_ZHT
        ' user table yields no row, so the union returns only the databases that qualify. Example:
        ' for databases A and B, only those holding the table come back in column 0.
        For j = 0 To rs.Rows.Count - 1
            If sSQL <> "" Then sSQL = sSQL + " Union All "
            sSQL = sSQL + " select '" & SqlText(xFormat(rs.Rows(j).Item(0))) & "' n1"
            sSQL = sSQL + ",'" & SqlText(xFormat(rs.Rows(j).Item(0))) & "' n2"
            sSQL = sSQL + ",'" & SqlText(xFormat(rs.Rows(j).Item(0))) & "' n3"
            sSQL = sSQL + ",'" & SqlText(xFormat(rs.Rows(j).Item(0))) & "' n4"
            ' SqlName brackets the database name so names with spaces or brackets still form a
            ' valid three-part name.
            sSQL = sSQL + " from " & SqlName(xFormat(rs.Rows(j).Item(0))) & ".dbo.sysobjects "
            sSQL = sSQL + " where upper(name) ='ZW_ZHT' and type ='U'"

        Next

        '查找所有的sql帐套
        mFormInfo.MyP8Client.ConnectionString = AcctConnStr
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(rs) = True OrElse rs.Rows.Count = 0 Then
            MsgBox("无润嘉财务软件帐套!", MsgBoxStyle.Information)
            Return vAcct
        End If
        For i = 0 To rs.Rows.Count - 1
            If xFormat(rs.Rows(i).Item(0)) <> "" Then
                If sSQL <> "" Then sSQL = sSQL + vbCrLf + "union all" + vbCrLf
                sSQL = sSQL + "select ZHTH"
                sSQL = sSQL + ",ZHTH+'|'+ZHTMCH"
                sSQL = sSQL + ",ZHTMCH"
                ' The source database name is carried as the fourth column so each ledger row
                ' remembers which database to connect to.
                sSQL = sSQL + ",'" & SqlText(xFormat(rs.Rows(i).Item(0))) & "'"
                sSQL = sSQL + " from " & SqlName(rs.Rows(i).Item(0)) & ".dbo.ZW_ZHT"
            End If
        Next
        If sSQL <> "" Then
            ' Ordering by the first column sorts the combined rows by ledger code across all
            ' databases.
            sSQL = sSQL + " order by 1"
        End If

        '得到润嘉数据库相关信息数据表
        mFormInfo.MyP8Client.ConnectionString = AcctConnStr
        mFormInfo.MyP8Client.CommandText = sSQL
        rsData = mFormInfo.MyP8Client.GetDataTable

        '创建DataTable
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns.Item("DBType").DataType = GetType(eDataBaseType)
        vAcct.Columns.Add("DispName")

        '生成润嘉财务软件帐套
        If IsNothing(rsData) = True OrElse rsData.Rows.Count = 0 Then
            MsgBox("无润嘉财务软件帐套!", MsgBoxStyle.Information)
            Return GetAcct
        End If
        For i = 0 To rsData.Rows.Count - 1
            If xFormat(rsData.Rows(i).Item(0)) <> "" Then
                Ldr = vAcct.NewRow
                ' Codes here are positional rather than taken from the data. The third kept row, i
                ' = 2, gets 003 and a display text of 003|code.
                Ldr("ZtBh") = Format(i + 1, "000")
                Ldr("ZtName") = xFormat(rsData.Rows(i).Item(0))
                Ldr("Database") = xFormat(rsData.Rows(i).Item(3))
                Ldr("ServerName") = cobServer.Text
                Ldr("DBType") = m_DataBaseType
                Ldr("DispName") = Format(i + 1, "000") & "|" & xFormat(rsData.Rows(i).Item(0))
                vAcct.Rows.Add(Ldr)
            End If
        Next
        Return vAcct

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return GetAcct
    End Function

    ''' <summary>
    ''' Calls the base with 0, 0 before the query, then passes the smallest and largest year stored
    ''' for the ledger.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim rs As DataTable

        MyBase.OnLoadYear(0, 0)


        On Error GoTo Err


        '加载所有可用的帐套年度信息
        Dim sSQL As String = ""


        ' Years come from ZW_ZHT for the current ZHTH over m_sConn, so OnLoadTreeItem must have
        ' set both first.
        sSQL = "Select nd from ZW_ZHT "
        sSQL = sSQL & " where ZHTH = '" & SqlText(ZHTH) & "'"
        sSQL = sSQL + " order by ND"

        '加载所有可用的帐套年度信息
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(rs) = True OrElse rs.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim iMaxYear As Integer = 0
        Dim iMinYear As Integer = 0
        ' The query orders by ND, so the first row holds the earliest year and the last row the
        ' latest.
        iMinYear = Val(rs.Rows(0).Item(0))
        iMaxYear = Val(rs.Rows(rs.Rows.Count - 1).Item(0))

        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Builds the period list for the start year from two ledger options. It runs from the BegMonth
    ''' value up to the count of non-zero entries in the KjqEndMonth list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim vPeriod As ArrayList

        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)


        Dim iYear As Integer
        Dim iBegMonth As Long, iEndMonth As Long
        Dim sTmp As Object

        vPeriod = New ArrayList
        '加载所有可用的帐套年度信息
        iYear = mFormInfo.iBegYear
        ' A missing option comes back from RJ_Option as an empty string and is formatted as an
        ' integer here.
        iBegMonth = xFormat(RJ_Option("BegMonth", ZHTH, iYear), clsComm.iDataFormat.iInteger, Nothing)
        sTmp = Split(xFormat(RJ_Option("KjqEndMonth", ZHTH, iYear)), ",")

        iEndMonth = 0
        ' Counts end-month entries until the first zero. For the list 1,2,3,0,0 the end is 3, so
        ' with BegMonth 1 the periods are 1, 2 and 3.
        For i As Integer = 0 To UBound(sTmp)
            If xFormat(sTmp(i), clsComm.iDataFormat.iInteger) = 0 Then Exit For
            iEndMonth = iEndMonth + 1
        Next

        For i As Integer = iBegMonth To iEndMonth
            vPeriod.Add(i)
        Next

        MyBase.OnLoadPeriod(vPeriod)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Reloads the tree as one flat level of nodes, one per ledger row, using the loader chosen by
    ''' m_eLoadType.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        MyBase.OnLoadTree(Nothing)

        Dim vAcct As DataTable

        m_DataBaseType = mFormInfo.eDataBaseType

        Dim subNode As TreeNode
        Dim i As Integer

        Me.TVItems.Nodes.Clear()

        vAcct = Nothing
        If m_eLoadType = eLoadType.Acct Then
            vAcct = Me.OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vAcct = Me.OnLoadAcctMore()
        End If

        For i = 0 To vAcct.Rows.Count - 1
            ' Column 5 is DispName and becomes the node text; the whole DataRow goes into Tag for
            ' OnLoadTreeItem and iniTranPar.
            subNode = Me.TVItems.Nodes.Add(vAcct.Rows(i)(5))
            subNode.Tag = vAcct.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Runs when a node is chosen. A DataRow tag selects that ledger: its state and connection are
    ''' set, then years and periods are reloaded. Any other tag is ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSQL As String = ""

        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            ZHTH = vAcct(0)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Both loads read ZHTH and m_sConn through queries, so they must follow the
            ' assignments above.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Recursively visits the nodes. A checked node with no children and a DataRow tag starts one
    ''' ledger batch through iniTranPar; any other node is descended into, which does nothing when
    ''' it has no children.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim OneNode As System.Windows.Forms.TreeNode

        For Each OneNode In e.Nodes
            'first class
            If OneNode.Checked AndAlso OneNode.Nodes.Count = 0 AndAlso OneNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(OneNode)
            Else
                GetNode(OneNode)
            End If
        Next

    End Function
    ''' <summary>
    ''' Loads one ledger's state from a tree node the same way OnLoadTreeItem does, sets the company
    ''' name and then starts that ledger's batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ZHTH = vAcct(0)
        txtCustName.Text = e.Text
        ' The company name is the text after the first bar. Example: 001|Head Office gives Head
        ' Office; text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops quietly if input checks fail. Otherwise it creates the progress display shared by all
    ''' export steps, sets its step count, runs a batch for each checked ledger and ends with
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim MyClsProGress As New clsProStep(Me)
        pAvi.xSetProgressStep(MyClsProGress.OnGetSetp())
        GetNode(TVItems)

        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Export steps run in a fixed order: define file, periods, item types, items, accounts,
    ''' balances, vouchers. Each runs only when its file type is selected; the first one that
    ''' returns False ends the run before OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolR As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolR = False
        '建立数据结构
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 3 to 5 that is 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If

        pAvi.xAddStep()
        ' The account, balance and voucher queries carry one item column, so the count is set
        ' here too, for runs that do not export the project types.
        iMaxProjectCount = 1
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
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
        bolR = True
        Return bolR

    End Function

    ''' <summary>
    ''' Builds twelve rows, numbered 1 to 12, each with a start and an end date put together from
    ''' four comma-separated ledger options for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim SqlStr As String
        Dim bolR As Boolean
        Dim vTmpField As ArrayList

        SqlStr = ""
        bolR = False

        '取所有的系统可用年度信息
        vTmpField = New ArrayList
        ' The lists hold, in order, start months, start days, end months and end days. Each must
        ' have at least twelve entries, because indexes 0 to 11 are read.
        vTmpField.Add(Split(RJ_Option("KjqBegMonth", ZHTH, CurYear), ","))
        vTmpField.Add(Split(RJ_Option("KjqBegDay", ZHTH, CurYear), ","))
        vTmpField.Add(Split(RJ_Option("KjqEndMonth", ZHTH, CurYear), ","))
        vTmpField.Add(Split(RJ_Option("KjqEndDay", ZHTH, CurYear), ","))

        For i As Integer = 0 To 11
            If i <> 0 Then SqlStr = SqlStr & vbCrLf & " union all " & vbCrLf
            SqlStr = SqlStr & " Select " & i + 1
            ' Each date is CurYear, a dash, the month formatted with the pattern 00, a dash and
            ' the day formatted the same way.
            SqlStr = SqlStr & ",'" & CurYear & "-" & Format(vTmpField(0)(i), "00") & "-" & Format(vTmpField(1)(i), "00") & "'"
            SqlStr = SqlStr & ",'" & CurYear & "-" & Format(vTmpField(2)(i), "00") & "-" & Format(vTmpField(3)(i), "00") & "'"
        Next

        SqlStr = SqlStr & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, SqlStr, pAvi) = False Then
            Return False
        End If
        ' A stop request returns the default False without adding a progress step, which aborts
        ' the remaining steps in OnMyTranProc.
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        bolR = True
        Return bolR
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim SqlStr As String = ""
        Dim bolR As Boolean = False

        ' The account, balance and voucher exports pass this value on. OnMyTranProc sets the same
        ' value before the steps, for runs where file 109 is not selected.
        iMaxProjectCount = 1

        ' DISTINCT over constant columns gives at most one item-type row, and only when ZW_HD has
        ' rows for this ledger and year.
        SqlStr = "SELECT distinct 'B'"
        SqlStr = SqlStr + ",'往来核算'"
        SqlStr = SqlStr + " from ZW_HD"
        SqlStr = SqlStr + " where ZHTH='" + SqlText(ZHTH) + "'"
        SqlStr = SqlStr + " And ND='" & CurYear & "'"
        SqlStr = SqlStr + " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SqlStr, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolR = True
        Return bolR
    End Function

    Private Function OnTranProject() As Boolean
        Dim SqlStr As String = ""
        Dim bolR As Boolean = False


        SqlStr = ""
        ' Item codes and names are prefixed with the account code and a dash. This matches the
        ' composite code built in the balance and voucher queries, so exported references line up.
        SqlStr = "select HEADCODE + '-' + HDCODE"
        SqlStr = SqlStr + ",HEADCODE + '-' + HDNAME"
        SqlStr = SqlStr + " from ZW_HD"
        SqlStr = SqlStr + " where ZHTH='" + SqlText(ZHTH) + "'"
        SqlStr = SqlStr + " And ND='" & CurYear & "'"
        SqlStr = SqlStr + " order by 1"


        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, SqlStr, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolR = True
        Return bolR
    End Function

    Private Function OnTranAccount() As Boolean
        Dim SqlStr As String = ""
        Dim bolR As Boolean = False

        SqlStr = "SELECT HEADCODE"
        SqlStr = SqlStr + ",HEADNAME"
        ' Account categories map to 1 to 5 in the listed order, and any other ITEMTYPE falls to 6.
        ' The debit marker in BRANCH gives balance direction 1, anything else -1.
        SqlStr = SqlStr + ",case when ITEMTYPE='资产' then 1 "
        SqlStr = SqlStr + "      when ITEMTYPE='负债' then 2"
        SqlStr = SqlStr + "      when ITEMTYPE='权益' then 3"
        SqlStr = SqlStr + "      when ITEMTYPE='成本' then 4"
        SqlStr = SqlStr + "      when ITEMTYPE='损益' then 5"
        SqlStr = SqlStr + "      else 6 end"
        SqlStr = SqlStr + ",Case when BRANCH = '借' then 1 else -1 end"
        SqlStr = SqlStr + ",HD"
        SqlStr = SqlStr + " from ZW_KMZD"
        SqlStr = SqlStr + " where ZHTH='" + SqlText(ZHTH) + "'"
        SqlStr = SqlStr + " And ND='" & CurYear & "'"
        SqlStr = SqlStr + " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, SqlStr, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolR = True
        Return bolR
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim SqlStr As String = ""
        Dim bolR As Boolean = False
        Dim i As Integer

        ' In this mode one export call is made per period with an empty query. The sixth argument
        ' is False for the first period and True for every later one.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SqlStr, pAvi, (i > BegPeriod)) = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            SqlStr = "SELECT k.HEADCODE"
            ' Rows with no item code get an empty item column; others get account code, dash, item
            ' code.
            SqlStr = SqlStr + ",case when IsNull(y.HDCODE,'')='' then '' else k.HEADCODE + '-' + y.HDCODE  end"
            ' Opening amount = year-start balance signed by FX (J is +1, else -1), plus each
            ' earlier period's debit minus credit, all times the account's direction sign. For
            ' BegPeriod 3 this adds + y.JJE1 - y.DJE1 + y.JJE2 - y.DJE2. For BegPeriod 1 the loop
            ' adds nothing.
            SqlStr = SqlStr & ",(y.NCYE * (case when y.FX='J' then 1 else -1 end)"
            For i = 1 To BegPeriod - 1
                SqlStr = SqlStr & " + y.JJE" & i & " - y.DJE" & i
            Next
            SqlStr = SqlStr & " ) * (Case when k.BRANCH = '借' then 1 else -1 end)"

            ' Quantity uses the same formula on ZW_YESL, joined on the same item code and limited
            ' to LX = S rows.
            SqlStr = SqlStr & ",(s.NCYE * (case when s.FX='J' then 1 else -1 end)"
            For i = 1 To BegPeriod - 1
                SqlStr = SqlStr & " + s.JJE" & i & " - s.DJE" & i
            Next
            SqlStr = SqlStr & " ) * (Case when k.BRANCH = '借' then 1 else -1 end)"

            SqlStr = SqlStr + " FROM ZW_KMZD as k"
            ' Left joins keep every account of the ledger and year even when it has no amount or
            ' quantity row; those balance columns are then NULL.
            SqlStr = SqlStr + " Left Join ZW_YEJE as y On k.ZHTH=y.ZHTH and k.ND=y.ND and k.HEADCODE=y.HEADCODE "
            SqlStr = SqlStr + " Left Join ZW_YESL as s On k.ZHTH=s.ZHTH and k.ND=s.ND and k.HEADCODE=s.HEADCODE and s.LX='S' and s.HDCODE=y.HDCODE"
            SqlStr = SqlStr + " where k.ZHTH='" + SqlText(ZHTH) + "'"
            SqlStr = SqlStr + " and k.ND='" & CurYear & "'"
            SqlStr = SqlStr + " order by 1,2"

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SqlStr, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        bolR = True
        Return bolR
    End Function

    ''' <summary>
    ''' Exports vouchers of the period range from two tables with identical column lists joined by
    ''' UNION ALL. The only difference is column 14, 0 for ZW_VOUC and an empty string for ZW_UNVOU.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim SqlStr As String = ""
        Dim bolR As Boolean = False

        SqlStr = "SELECT NULL"
        ' Dates are joined as text from ND, DMONTH and DDAY, and the voucher type name comes from
        ' ZW_PZHLX.
        SqlStr = SqlStr + ",v.ND +'-' + DMONTH + '-' + DDAY"
        SqlStr = SqlStr + ",v.KJQ"
        SqlStr = SqlStr + ",t.MCH"
        SqlStr = SqlStr + ",v.VOUCHER_N"
        SqlStr = SqlStr + ",v.ATTEST"
        SqlStr = SqlStr + ",v.HEADCODE"
        SqlStr = SqlStr + ",case when IsNull(v.HDCODE,'')='' then '' else v.HEADCODE + '-' + v.HDCODE end"
        SqlStr = SqlStr + ",v.ABSTRACT"
        ' Amount and quantity are split into debit and credit columns: a row whose FX is the debit
        ' marker fills the debit column and puts 0 in the credit column, and any other row does
        ' the reverse.
        SqlStr = SqlStr + ",case when v.FX='借' then v.AMOUNT_M else 0 end"
        SqlStr = SqlStr + ",case when v.FX='借' then 0 else v.AMOUNT_M end"
        SqlStr = SqlStr + ",case when v.FX='借' then v.QUANTITY else 0 end"
        SqlStr = SqlStr + ",case when v.FX='借' then 0 else v.QUANTITY end"
        SqlStr = SqlStr + ",0"
        SqlStr = SqlStr + ",v.VOUCHER_R"
        SqlStr = SqlStr + " From ZW_VOUC v"
        SqlStr = SqlStr + " Inner join ZW_PZHLX t on v.ZHTH=t.ZHTH and v.ND=t.ND and v.VOUCHER_T=t.BH"
        SqlStr = SqlStr + " where v.ZHTH='" + SqlText(ZHTH) + "'"
        SqlStr = SqlStr + " and v.ND='" & CurYear & "'"
        ' KJQ is compared as two-digit text, so periods 3 to 5 become between '03' and '05'. This
        ' relies on KJQ being stored zero-padded.
        SqlStr = SqlStr + " and (v.KJQ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "

        SqlStr = SqlStr + vbCrLf + " union all" + vbCrLf
        SqlStr = SqlStr + " SELECT NULL"
        SqlStr = SqlStr + ",v.ND +'-' + DMONTH + '-' + DDAY"
        SqlStr = SqlStr + ",v.KJQ"
        SqlStr = SqlStr + ",t.MCH"
        SqlStr = SqlStr + ",v.VOUCHER_N"
        SqlStr = SqlStr + ",v.ATTEST"
        SqlStr = SqlStr + ",v.HEADCODE"
        SqlStr = SqlStr + ",case when IsNull(v.HDCODE,'')='' then '' else v.HEADCODE + '-' + v.HDCODE end"
        SqlStr = SqlStr + ",v.ABSTRACT"
        SqlStr = SqlStr + ",case when v.FX='借' then v.AMOUNT_M else 0 end"
        SqlStr = SqlStr + ",case when v.FX='借' then 0 else v.AMOUNT_M end"
        SqlStr = SqlStr + ",case when v.FX='借' then v.QUANTITY else 0 end"
        SqlStr = SqlStr + ",case when v.FX='借' then 0 else v.QUANTITY end"
        SqlStr = SqlStr + ",''"
        SqlStr = SqlStr + ",v.VOUCHER_R"
        SqlStr = SqlStr + " From ZW_UNVOU v"
        SqlStr = SqlStr + " Inner join ZW_PZHLX t on v.ZHTH=t.ZHTH and v.ND=t.ND and v.VOUCHER_T=t.BH"
        SqlStr = SqlStr + " where v.ZHTH='" + SqlText(ZHTH) + "'"
        SqlStr = SqlStr + " and v.ND='" & CurYear & "'"
        SqlStr = SqlStr + " and (v.KJQ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "

        ' Sorted by date, voucher type name, voucher number and then VOUCHER_R, the fifteenth
        ' column.
        SqlStr = SqlStr + " order by 2,4,5,15"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SqlStr, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolR = True
        Return bolR
    End Function
    ''' <summary>
    ''' True when the selected export file-type list holds this type's numeric value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns ITEMVALUE from ZW_ZHTJG for one ledger, year and option name, or an empty string
    ''' when no row matches. When several rows match, only the first is used.
    ''' </summary>
    Private Function RJ_Option(ByVal sItem As String, Optional ByVal sNo As String = "", Optional ByVal iYear As Long = 0) As String
        Dim SQL As String = "", rs As DataTable
        RJ_Option = ""

        SQL = "select ITEMVALUE from ZW_ZHTJG "
        SQL = SQL & " where ZHTH = '" & SqlText(sNo) & "'"
        SQL = SQL & " And ND = '" & iYear & "'"
        SQL = SQL & " And ITEM = '" & SqlText(sItem) & "'"

        ' The connection is reset to m_sConn because the shared client may still point at another
        ' database from an earlier query.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL
        rs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(rs) = True OrElse rs.Rows.Count = 0 Then
            RJ_Option = ""
        Else
            RJ_Option = rs.Rows(0).Item(0)
        End If
    End Function
    ''' <summary>
    ''' Wraps a column in the database type's null-replacement expression, defaulting to 0.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
    Private Function SqlText(ByVal sValue As String) As String
        ' Doubles single quotes so a value stays inside its SQL string literal; O'Neil becomes
        ' O''Neil.
        Return Replace(sValue, "'", "''")
    End Function
    Private Function SqlName(ByVal sValue As String) As String
        ' Brackets a SQL identifier and doubles any closing bracket; a]b becomes [a]]b].
        Return "[" & Replace(sValue, "]", "]]") & "]"
    End Function
End Class
