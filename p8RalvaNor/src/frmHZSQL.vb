' Lists accounting sets held in SQL Server databases that contain HZCW_* tables and exports one
' year of their ledger data through the shared export object. OnLoadTree fills TVItems from
' OnLoadAcct or OnLoadAcctMore, and each node's Tag holds its whole DataRow. Selecting a node
' (OnLoadTreeItem) sets mDBName, SID and m_sConn and then loads years and periods. OnTranProc
' walks the checked nodes through GetNode and iniTranPar, which re-point the shared client and
' call OnTranBatch. The SQL builders read SID, CurYear, BegPeriod and EndPeriod from fields, so
' those must be set before any export query runs.
Option Strict Off

Imports SysProg
Imports System.Data.OleDb
Imports CommLib
Imports CommLib.clsComm

Public Class frmHZSQL
    Inherits p8Form.frmP8Form

#Region "全局变量"
    ''' <summary>
    ''' Carries the collect type, export info and database type handed to the base form; its
    ''' MyP8Client is the one client every query here uses, and each method reassigns its
    ''' ConnectionString before running a command.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row taken from the selected tree node; it is read by position in dtNew's column order: 0
    ''' ZtBh, 2 Database, 6 DWMC.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc; each export step calls xAddStep on success and checks xStoped, so it
    ''' must exist before any export function runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last argument to the account,
    ''' opening-balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string for the selected set's own database, built in OnLoadTreeItem and
    ''' iniTranPar; OnLoadYear depends on it.
    ''' </summary>
    Private m_sConn As String
    Private BegDate, EndDate As String
    Private mDBName As String = ""
    Private SvAcct As New ArrayList
    ''' <summary>
    ''' Account set number from column 0 (ZtBh) of the node row, implicitly converted under Option
    ''' Strict Off and joined into every "帐套编号=" filter as a bare number, so "001" becomes 1.
    ''' </summary>
    Dim SID As Integer
#End Region

#Region "初始化"
    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        ' Starts as SQL Server; OnLoadTree overwrites it from mFormInfo.eDataBaseType before any
        ' account list is built.
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        iExportInfo = mArrExportInfo
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' The base is first called with Nothing, then called again after mFormInfo is filled, so only
    ''' financial export info and the SQL Server database type are offered.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Returns a new, empty list, so no search entries are supplied.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vP8Search As Hashtable
        Dim vDataList As ArrayList

        vP8Search = New Hashtable

        vDataList = New ArrayList

        Return vDataList
    End Function


    ''' <summary>
    ''' Exit Function comes before the label, so the normal path returns the Boolean default False,
    ''' and the error path returns False as well.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo EndHere

        Exit Function
EndHere:
        Return False
    End Function

#End Region

#Region "财务软件帐号信息加载"
    '功能，加载汇智帐号信息表
    Public Function OnLoadAcct() As DataTable
        On Error GoTo EndHere

        Dim Accts As New DataTable
        Dim RtnDataTable As DataTable
        ' RtnDataTable keeps the empty table created above, while Accts is reassigned to the query
        ' result, so the error path and the no-data path return an empty table with no columns
        ' rather than Nothing, and OnLoadTree then adds no nodes.
        RtnDataTable = Accts
        Dim ConnStr_Sql As String
        ' Connects to master by server name or by IP, instance and port, as bolConWithServer says.
        If bolConWithServer = True Then
            ConnStr_Sql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            ConnStr_Sql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = ConnStr_Sql

        ' Item 0 of the returned list is used as a DataTable whose first column holds the names of
        ' the databases to read HZCW_ZTML from.
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "HZCW_ZTML")
        Dim i As Integer, j As Long
        j = CType(SvAcct.Item(0), DataTable).Rows.Count
        Dim strJoin As String = ""
        ' Builds one UNION ALL query across databases: each contributes its own name as a literal
        ' plus 帐套编号, 单位名称 and 帐套名称. Quotes are doubled inside the literal and "]" inside the
        ' bracketed name so odd names stay valid SQL. For databases A and B this gives "select
        ' distinct 'A',帐套编号,... from [A].dbo.HZCW_ZTML Union All select distinct 'B',... from
        ' [B].dbo.HZCW_ZTML order by 1".
        If j > 0 Then
            For i = 0 To j - 1
                If CType(SvAcct.Item(0), DataTable).Rows.Item(i).Item(0) <> "" Then
                    If i <> 0 Then strJoin = strJoin & vbCrLf & " Union All " & vbCrLf
                    strJoin = strJoin & " select distinct " & "'" & Replace(CType(SvAcct.Item(0), DataTable).Rows.Item(i).Item(0), "'", "''") & "'" & ",帐套编号 "
                    strJoin = strJoin & ",单位名称"
                    strJoin = strJoin & ",帐套名称"
                    strJoin = strJoin & " from [" & Replace(CType(SvAcct.Item(0), DataTable).Rows.Item(i).Item(0), "]", "]]") & "].dbo.HZCW_ZTML "
                End If
            Next i
            ' "order by 1" applies to the whole union, so rows come out sorted by database name.
            strJoin = strJoin & " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = ConnStr_Sql
        mFormInfo.MyP8Client.CommandText = strJoin
        Accts = mFormInfo.MyP8Client.GetDataTable()
        Dim dtNew As DataTable
        Dim ns As DataRow

        ' The column order is relied on by position elsewhere: OnLoadTree uses index 5 (DispName)
        ' for node text, and the tree handlers use 0, 2 and 6, so inserting or reordering columns
        ' breaks them.
        dtNew = New DataTable
        dtNew.TableName = "AcctData"
        dtNew.Columns.Add("ZtBh")
        dtNew.Columns.Add("ZtName")
        dtNew.Columns.Add("Database")
        dtNew.Columns.Add("ServerName")
        dtNew.Columns.Add("DBType")
        dtNew.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtNew.Columns.Add("DispName")
        dtNew.Columns.Add("DWMC")
        If IsNothing(Accts) OrElse _
            Accts.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无汇智财务软件帐套信息!", MsgBoxStyle.Information)
            Return RtnDataTable
        End If

        ' Query columns map as 0 = database, 1 = 帐套编号, 2 = 单位名称, 3 = 帐套名称; rows with an empty
        ' database name are dropped.
        For i = 0 To Accts.Rows.Count - 1
            If CommLib.clsComm.xFormat(Accts.Rows(i).Item(0)) <> "" Then
                ns = dtNew.NewRow()
                ns.Item("ZtBh") = CommLib.clsComm.xFormat(Accts.Rows(i).Item(1))
                ns.Item("ZtName") = CommLib.clsComm.xFormat(Accts.Rows(i).Item(3))
                ns.Item("Database") = CommLib.clsComm.xFormat(Accts.Rows(i).Item(0))
                ' ServerName is taken from cobServer.Text even when the connection was made by IP,
                ' instance and port.
                ns.Item("ServerName") = cobServer.Text
                ns.Item("DBType") = m_DataBaseType              ' SQLServer
                ' DispName is "number|name", for example "001|Main"; iniTranPar later takes the
                ' text after "|" as the company name.
                ns.Item("DispName") = CommLib.clsComm.xFormat(Accts.Rows(i).Item(1)) & "|" & CommLib.clsComm.xFormat(Accts.Rows(i).Item(3))
                ns.Item("DWMC") = CommLib.clsComm.xFormat(Accts.Rows(i).Item(2))
                dtNew.Rows.Add(ns)
            End If
        Next i

        Return dtNew
EndHere:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return RtnDataTable
    End Function

    ''' <summary>
    ''' Lists every database in sysdatabases except the excluded names, keeps those that contain a
    ''' user table named HZCW_PZNR, and makes one tree row per database without reading HZCW_ZTML.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo EndHere

        Dim Accts As DataTable = Nothing
        Dim dsAccts As DataTable = Nothing
        Dim AcctOther As DataTable = Nothing
        ' Accts is Nothing here, so unlike OnLoadAcct, the empty path and the error path return
        ' Nothing, and OnLoadTree exits without touching the tree.
        Dim RtnDataTable As DataTable = Accts
        Dim ConnStr_Sql As String
        Dim SeletStr As String


        '先取出帐套号名称信息
        If bolConWithServer = True Then
            ConnStr_Sql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            ConnStr_Sql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        SeletStr = ""
        SeletStr = " Select name "
        SeletStr = SeletStr & " from sysdatabases "
        ' upper() makes the exclusion case-insensitive, so "master" and "Master" are both skipped.
        SeletStr = SeletStr & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        SeletStr = SeletStr & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = ConnStr_Sql
        mFormInfo.MyP8Client.CommandText = SeletStr
        dsAccts = mFormInfo.MyP8Client.GetDataTable()

        SeletStr = ""
        If IsNothing(dsAccts) OrElse _
            dsAccts.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无汇智财务软件帐套信息!", MsgBoxStyle.Information)
            Return RtnDataTable
        End If

        Dim iRow As Integer

        ' Each database adds a select that yields its own name only when its sysobjects has a type
        ' 'U' HZCW_PZNR, so databases without that table add no row to the union.
        For iRow = 0 To dsAccts.Rows.Count - 1
            If SeletStr <> "" Then
                SeletStr = SeletStr & vbCrLf & " union all "
            End If
            SeletStr = SeletStr & " select " & "'" & Replace(CommLib.clsComm.xFormat(dsAccts.Rows(iRow).Item(0)), "'", "''") & "'" & " n1"
            SeletStr = SeletStr & " from " & "[" & Replace(CommLib.clsComm.xFormat(dsAccts.Rows(iRow).Item(0)), "]", "]]") & "].dbo.sysobjects "
            SeletStr = SeletStr & " where name ='HZCW_PZNR' and type ='U'"
        Next
        If SeletStr <> "" Then SeletStr = SeletStr & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = ConnStr_Sql
        mFormInfo.MyP8Client.CommandText = SeletStr
        Accts = mFormInfo.MyP8Client.GetDataTable()
        Dim dtNew As DataTable
        Dim ns As DataRow

        dtNew = New DataTable
        dtNew.TableName = "AcctData"
        dtNew.Columns.Add("ZtBh")
        dtNew.Columns.Add("ZtName")
        dtNew.Columns.Add("Database")
        dtNew.Columns.Add("ServerName")
        dtNew.Columns.Add("DBType")
        dtNew.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtNew.Columns.Add("DispName")
        dtNew.Columns.Add("DWMC")
        If IsNothing(Accts) OrElse _
            Accts.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无汇智财务软件帐套信息!", MsgBoxStyle.Information)
            Return RtnDataTable
        End If

        For iRow = 0 To Accts.Rows.Count - 1
            If CommLib.clsComm.xFormat(Accts.Rows(iRow).Item(0)) <> "" Then
                ns = dtNew.NewRow()
                ' ZtBh is the 1-based position of the row in the name-sorted result, zero-padded,
                ' so the third match gets "003" and SID becomes 3. Adding or removing a database
                ' shifts every later number.
                ns.Item("ZtBh") = Format(iRow + 1, "000")
                ns.Item("ZtName") = CommLib.clsComm.xFormat(Accts.Rows(iRow).Item(0))
                ns.Item("Database") = CommLib.clsComm.xFormat(Accts.Rows(iRow).Item(0))
                ns.Item("ServerName") = cobServer.Text
                ns.Item("DBType") = m_DataBaseType              ' SQLServer
                ns.Item("DispName") = Format(iRow + 1, "000") & "|" & CommLib.clsComm.xFormat(Accts.Rows(iRow).Item(0))
                ' DWMC is left empty, which makes OnLoadTreeItem fall back to the node text for
                ' the customer name.
                ns.Item("DWMC") = ""
                dtNew.Rows.Add(ns)
            End If
        Next iRow

        Return dtNew
EndHere:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

        Return RtnDataTable

    End Function

    '加载汇智帐套年度信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is first reset with 0, 0. The query uses m_sConn and SID, so OnLoadTreeItem
        ' must set both before calling this. Because the years are distinct and sorted, the first
        ' row is the earliest and the last row the latest. With no rows, BegYear and EndYear stay
        ' 0 and the base receives 0, 0.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo EndHere
        Dim SeletStr As String = ""
        Dim Years As DataTable
        Dim BegYear, EndYear As Integer
        '加载汇智帐套年度信息 
        SeletStr = "Select distinct year(起始日期)"
        SeletStr = SeletStr & " from hzcw_ztml"
        SeletStr = SeletStr & " where 帐套编号=" & SID
        SeletStr = SeletStr & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SeletStr
        Years = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(Years) OrElse _
            Years.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无汇智财务软件可用年度信息!", MsgBoxStyle.Critical)
        Else
            BegYear = CommLib.clsComm.xFormat(Years.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger)
            EndYear = CommLib.clsComm.xFormat(Years.Rows(Years.Rows.Count - 1).Item(0), CommLib.clsComm.iDataFormat.iInteger)
        End If

        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function
EndHere:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' arrPeriod is ignored. After the base is cleared, nothing more is loaded when
    ''' mFormInfo.iBegYear is 0 or less; otherwise months 1 through 12 are offered. As a side effect
    ''' BegPeriod and EndPeriod are set to 1 and 12 until OnMyTranProc refreshes them.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo EndHere

        Call MyBase.OnLoadPeriod(Nothing)

        Dim arrPeriodTemp As New ArrayList
        Dim iPeriodIn, iBegYear, iBegPeriod, iEndPeriod As Integer
        iBegYear = mFormInfo.iBegYear

        If iBegYear <= 0 Then Exit Function

        iBegPeriod = 1
        iEndPeriod = 12

        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        For iPeriodIn = BegPeriod To EndPeriod
            arrPeriodTemp.Add(iPeriodIn)
        Next

        Call MyBase.OnLoadPeriod(arrPeriodTemp)

        Exit Function
EndHere:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' m_eLoadType picks the list builder; any other value leaves orgTable Nothing and exits with
    ''' an empty tree. Each node shows DispName (index 5) and carries its whole row in Tag for
    ''' OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo EndHere

        MyBase.OnLoadTree(Nothing)

        '每个账套可能数据库不同，根据具体的账套判断。给数据库类型变量赋值。
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()


        Dim orgTable As DataTable = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            orgTable = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            orgTable = OnLoadAcctMore()
        End If
        If IsNothing(orgTable) Then Exit Sub

        Dim TN As TreeNode
        Dim i As Integer

        For i = 0 To orgTable.Rows.Count - 1
            TN = TVItems.Nodes.Add(orgTable.Rows(i).Item(5))
            TN.Tag = orgTable.Rows(i)
        Next i

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
EndHere:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim strSql As String = ""

        ' Only nodes tagged with a DataRow update the selection; others leave vAcct, SID and the
        ' connection unchanged.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            SID = vAcct.Item(0)
            ' A non-empty DWMC (unit name) becomes the customer name; otherwise the node text is
            ' used, which is always the case for OnLoadAcctMore rows.
            If vAcct.Item(6) <> "" Then
                txtCustName.Text = vAcct.Item(6)
            Else
                txtCustName.Text = e.Text
            End If
            ' Both branches target the set's own database rather than master. The connection is
            ' stored and applied to the client before OnLoadYear, whose query depends on it;
            ' OnLoadPeriod runs after and depends on mFormInfo.iBegYear.
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                    txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk over the untyped argument, which is late-bound so both the TreeView and a
    ''' TreeNode work through .Nodes. Each checked leaf tagged with a DataRow is exported at once
    ''' through iniTranPar; every other node is recursed into. True is returned only when a direct
    ''' child matched, because the recursive results are discarded.
    ''' </summary>
    Private Overloads Function GetNode(ByVal e) As Boolean
        Dim TnChild As TreeNode
        For Each TnChild In e.Nodes
            If (TnChild.Checked = True AndAlso TnChild.Nodes.Count = 0 AndAlso TnChild.Tag.GetType Is GetType(DataRow)) Then '循环，如果有选择树上的节点 
                GetNode = True
                Call iniTranPar(TnChild)
            Else
                Call GetNode(TnChild)
            End If
        Next

    End Function

    ''' <summary>
    ''' Sets the same per-set fields as OnLoadTreeItem, plus sCompanyName, and only then calls
    ''' OnTranBatch, because the export queries read SID and the client connection.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        SID = vAcct.Item(0)
        ' Takes the second "|" piece, trimmed, so "001|Main" gives "Main" and "a|b|c" gives "b";
        ' text without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()

    End Function

#End Region

#Region "数据导出"
    ''' <summary>
    ''' Returns at once when OnCheckInput fails. Otherwise it creates the single-bar progress,
    ''' registers it in mFormInfo.TranPgr and sizes its steps before GetNode, so every per-set
    ''' export can use pAvi; OnTranBatchOK runs after all checked sets.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim ps As p8Form.clsProStep
        If OnCheckInput() = False Then Exit Function


        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        ps = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(ps.OnGetSetp, 0)

        GetNode(TVItems)

        OnTranBatchOK()
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        Dim bResult As Boolean


        ' These values are copied from the base on every run, so a year, period or path chosen
        ' after construction takes effect.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        '创建主体
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 1 to 12 that is 12. A failure
        ' here exits with False before any data file is written.
        bResult = mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod)
        If bResult = False Then Exit Function
        Call pAvi.xAddStep()

        '当导出类型有一般信息时，导出以下信息
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ''导出期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ''导出项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            ''导出项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            ''导出会计科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '导出余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '导出账页
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        ' Reached only when every selected export succeeded; any failure or user stop above exits
        ' first, leaving the result False and skipping this call.
        mExportClass.OnExportOK()

        OnMyTranProc = True


    End Function


    ''' <summary>
    ''' Always exports 12 monthly periods for CurYear. A stop jumps past xAddStep with the result
    ''' still False, which makes OnMyTranProc abort the rest of the chain.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bResult As Boolean


        Dim strSQL As String = ""
        OnTranPeriod = False

        '导出期间 
        bResult = mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client)

        If bResult = False Then Exit Function
        ' The same stop handling is used by every export function below: a stop leaves the result
        ' False.
        If pAvi.xStoped() = True Then GoTo EndHere
        Call pAvi.xAddStep()
        OnTranPeriod = True
EndHere:

    End Function
    ''' <summary>
    ''' Passes an empty SQL string; the reset of iMaxProjectCount is what the later account,
    ''' opening-balance and voucher exports receive.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0


        '导出项目类别
        bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1)

        If bResult = False Then Exit Function
        If pAvi.xStoped() = True Then GoTo EndHere
        Call pAvi.xAddStep()
        OnTranProjectType = True
EndHere:

    End Function
    Private Function OnTranProject() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        OnTranProject = False


        '导出项目
        bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1)

        If bResult = False Then Exit Function
        If pAvi.xStoped() = True Then GoTo EndHere
        Call pAvi.xAddStep()
        OnTranProject = True
EndHere:

    End Function
    ''' <summary>
    ''' Each row is code, name, first character of the code as the category ("1001" gives "1"), 1
    ''' for a 借方 direction and -1 otherwise, then 0, limited to the current SID.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False

        '导出会计科目

        strSQL = "SELECT 会计科目"
        strSQL = strSQL & ",科目名称"
        strSQL = strSQL & ",LEFT(会计科目,1)"
        strSQL = strSQL & ",CASE WHEN 或='借方' THEN 1 ELSE -1 END "
        strSQL = strSQL & ",0"
        strSQL = strSQL & " FROM HZCW_KJKM"
        strSQL = strSQL & " WHERE 帐套编号=" & SID
        strSQL = strSQL & " Order By 1"

        bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount)

        If bResult = False Then Exit Function
        If pAvi.xStoped() = True Then GoTo EndHere
        Call pAvi.xAddStep()
        OnTranAccount = True
EndHere:

    End Function
    ''' <summary>
    ''' OnIsZZGLBal selects between one balance query per period and a single opening-balance query.
    ''' In the per-period mode only the first period passes False as the fifth export argument;
    ''' later periods pass True.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False


        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then

            For i = BegPeriod To EndPeriod

                ''导出当月余额
                strSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) + MAX(V.FX)*SUM(V.DYJFLJJE - V.DYDFLJJE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                ' The union has three parts per account code: the opening balance with FX = ±1,
                ' postings before month i, and postings in month i. The posting parts use FX = -2,
                ' so MAX(FX) returns the account's own ±1. The start-of-month balance is 期初金额 + FX
                ' × (prior debits − prior credits): for a debit account with 100 opening, 50
                ' debits and 20 credits before the month, that is 100 + 1 × 30 = 130.
                strSQL = strSQL & " FROM ( "
                strSQL = strSQL & " SELECT 会计科目 AS KMDM, "
                strSQL = strSQL & i & " AS QJ "
                strSQL = strSQL & " ,CASE WHEN 或='借方' THEN 1 ELSE -1 END AS FX"
                strSQL = strSQL & " ,ISNULL(期初金额,0) AS QCYE "
                strSQL = strSQL & " ,ISNULL(期初数量,0) AS QCSL "
                strSQL = strSQL & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                strSQL = strSQL & " ,0 AS DYJFLJJE ,0 AS DYDFLJJE ,0 AS DYJFLJSL ,0 AS DYDFLJSL "
                strSQL = strSQL & " FROM HZCW_KJKM "
                strSQL = strSQL & " WHERE 帐套编号=" & SID
                strSQL = strSQL & " UNION ALL "

                ' The account code prefers the third-level match, then the second level, then the
                ' first. The same rule appears in the grouping and in the voucher query, so all
                ' three must change together.
                strSQL = strSQL & " SELECT CASE WHEN E.会计科目 IS NOT NULL THEN E.会计科目 WHEN E.会计科目 IS NULL AND D.会计科目 IS NOT NULL THEN D.会计科目 ELSE C.会计科目 END AS KMDM, "
                strSQL = strSQL & i & " AS QJ "
                strSQL = strSQL & " ,-2 AS FX"
                strSQL = strSQL & " ,0 AS QCYE "
                strSQL = strSQL & " ,0 AS QCSL "
                strSQL = strSQL & " ,0 AS JFLJJE "
                strSQL = strSQL & " ,0 AS DFLJJE "
                strSQL = strSQL & " ,0 AS JFLJSL "
                strSQL = strSQL & " ,0 AS DFLJSL "
                strSQL = strSQL & " ,SUM(ISNULL(A.借方金额,0)) AS DYJFLJJE "
                strSQL = strSQL & " ,SUM(ISNULL(A.贷方金额,0)) AS DYDFLJJE "
                strSQL = strSQL & " ,0 AS DYJFLJSL "
                strSQL = strSQL & " ,0 AS DYDFLJSL "
                strSQL = strSQL & " FROM HZCW_PZNR A LEFT OUTER JOIN HZCW_KJKM C ON A.一级科目编号=C.科目编号 "
                strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM D ON A.二级科目编号=D.科目编号 "
                strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM E ON A.参考三级科目编号=E.科目编号 "
                strSQL = strSQL & " INNER JOIN HZCW_PZ B ON A.凭证编号=B.凭证编号 AND A.帐套编号=B.帐套编号 "
                strSQL = strSQL & " AND A.帐套编号=" & SID & " AND YEAR(B.记帐日期)=" & CurYear
                ' For period 1, "< 1" matches no month, so that period's opening equals the stored
                ' 期初金额.
                strSQL = strSQL & " AND MONTH(B.记帐日期) < " & i
                strSQL = strSQL & " group by  (CASE WHEN E.会计科目 IS NOT NULL THEN E.会计科目 WHEN E.会计科目 IS NULL AND D.会计科目 IS NOT NULL THEN D.会计科目 ELSE C.会计科目 END)"
                strSQL = strSQL & " UNION ALL "

                strSQL = strSQL & " SELECT CASE WHEN E.会计科目 IS NOT NULL THEN E.会计科目 WHEN E.会计科目 IS NULL AND D.会计科目 IS NOT NULL THEN D.会计科目 ELSE C.会计科目 END AS KMDM, "
                strSQL = strSQL & i & " AS QJ "
                strSQL = strSQL & " ,-2 AS FX"
                strSQL = strSQL & " ,0 AS QCYE "
                strSQL = strSQL & " ,0 AS QCSL "
                strSQL = strSQL & " ,SUM(ISNULL(A.借方金额,0)) AS JFLJJE "
                strSQL = strSQL & " ,SUM(ISNULL(A.贷方金额,0)) AS DFLJJE "
                strSQL = strSQL & " ,0 AS JFLJSL "
                strSQL = strSQL & " ,0 AS DFLJSL "
                strSQL = strSQL & " ,0 AS DYJFLJJE "
                strSQL = strSQL & " ,0 AS DYDFLJJE "
                strSQL = strSQL & " ,0 AS DYJFLJSL "
                strSQL = strSQL & " ,0 AS DYDFLJSL "
                strSQL = strSQL & " FROM HZCW_PZNR A LEFT OUTER JOIN HZCW_KJKM C ON A.一级科目编号=C.科目编号 "
                strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM D ON A.二级科目编号=D.科目编号 "
                strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM E ON A.参考三级科目编号=E.科目编号 "
                strSQL = strSQL & " INNER JOIN HZCW_PZ B ON A.凭证编号=B.凭证编号 AND A.帐套编号=B.帐套编号 "
                strSQL = strSQL & " AND A.帐套编号=" & SID & " AND YEAR(B.记帐日期)=" & CurYear
                strSQL = strSQL & " AND MONTH(B.记帐日期) = " & i
                strSQL = strSQL & " group by  (CASE WHEN E.会计科目 IS NOT NULL THEN E.会计科目 WHEN E.会计科目 IS NULL AND D.会计科目 IS NOT NULL THEN D.会计科目 ELSE C.会计科目 END)"
                ' The outer GROUP BY collapses the three parts into one row per code. The quantity
                ' movement columns are always 0; only the opening quantity comes from HZCW_KJKM.
                strSQL = strSQL & " )V "
                strSQL = strSQL & " GROUP BY V.KMDM"
                strSQL = strSQL & " order by 1,2"
                bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (i > BegPeriod), 1)
                If bResult = False Then Exit Function
                If pAvi.xStoped() = True Then Exit Function
            Next i
            Call pAvi.xAddStep()
        Else
            ''导出期初余额
            strSQL = "SELECT 会计科目"
            ' Opening mode exports code, 期初金额 with NULL as 0, and a 0 column for each account of
            ' the set.
            strSQL = strSQL & ",ISNULL(期初金额,0) "
            strSQL = strSQL & ",0"
            strSQL = strSQL & " from HZCW_KJKM "
            strSQL = strSQL & " WHERE 帐套编号=" & SID
            strSQL = strSQL & " ORDER BY 1"
            bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount)
            If bResult = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            Call pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports one row per voucher line for CurYear, months BegPeriod to EndPeriod. Columns are:
    ''' NULL, posting date, month, voucher type, voucher number, attachments, account code, summary,
    ''' debit, credit, two zeros and bookkeeper.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        '按年查询凭证信息, 8.3.2.5
        strSQL = "SELECT NULL"
        strSQL = strSQL & ",B.记帐日期"
        strSQL = strSQL & ",month(B.记帐日期)"
        strSQL = strSQL & ",B.凭证类型"
        strSQL = strSQL & ",A.凭证编号"
        strSQL = strSQL & ",B.附件数"
        strSQL = strSQL & ",CASE WHEN E.会计科目 IS NOT NULL THEN E.会计科目 WHEN E.会计科目 IS NULL AND D.会计科目 IS NOT NULL THEN D.会计科目 ELSE C.会计科目 END"
        strSQL = strSQL & ",A.摘要"
        strSQL = strSQL & ",ISNULL(A.借方金额,0)"
        strSQL = strSQL & ",ISNULL(A.贷方金额,0)"
        strSQL = strSQL & ",0"
        strSQL = strSQL & ",0"
        strSQL = strSQL & ",B.记帐人"
        strSQL = strSQL & " FROM HZCW_PZNR A LEFT OUTER JOIN HZCW_KJKM C ON A.一级科目编号=C.科目编号 "
        strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM D ON A.二级科目编号=D.科目编号 "
        strSQL = strSQL & " LEFT OUTER JOIN HZCW_KJKM E ON A.参考三级科目编号=E.科目编号 "
        strSQL = strSQL & " INNER JOIN HZCW_PZ B ON A.凭证编号=B.凭证编号 AND A.帐套编号=B.帐套编号 "
        strSQL = strSQL & " AND A.帐套编号=" & SID & " AND YEAR(B.记帐日期)=" & CurYear
        strSQL = strSQL & " AND MONTH(B.记帐日期) BETWEEN " & BegPeriod & " AND " & EndPeriod
        ' Ordinals 3, 4, 5 sort by month, then voucher type, then voucher number.
        strSQL = strSQL & "    ORDER BY 3,4,5  "
        bResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount)
        If bResult = False Then Exit Function
        If pAvi.xStoped() = True Then GoTo EndHere
        Call pAvi.xAddStep()
        OnTranGLVoucher = True
EndHere:
    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        ' True when the numeric value of the file type is present in the selected export file
        ' list; OnMyTranProc uses it to skip unselected exports rather than fail.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    ''' <summary>
    ''' Wraps the library NULL-replacement for m_DataBaseType, with "0" as the default replacement
    ''' text.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function


#End Region


End Class
