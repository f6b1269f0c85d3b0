' Lists a financial package's account sets from SQL Server, lets the user pick years and periods
' for one of them, and exports its periods, project classes, items, accounts, balances and
' vouchers to files through the shared export class. OnLoadTree fills the tree from OnLoadAcct or
' OnLoadAcctMore, and each node keeps its result row as Tag. OnLoadTreeItem turns that row into
' m_sConn and then loads the years and the periods. OnTranProc walks the checked leaves with
' GetNode, and iniTranPar points the shared client at each account database before it calls the
' base batch. OnMyTranProc runs the selected export steps in a fixed order, and the steps share
' the period range, export path, progress object and iMaxProjectCount through fields.
Imports p8Form
Imports CommLib
Imports SysProg

''' <summary>
''' Overrides the frmP8Form hooks for loading, selecting and exporting. State passes between those
''' hooks only through the fields below, so the order in which the base form calls them matters.
''' </summary>
Public Class frmSuperStarSQL
    Inherits p8Form.frmP8Form

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器支持所需的
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Handed to the base form in OnP8Start. Its MyP8Client runs every query here, and its
    ''' ConnectionString is switched between master, the catalogue database and the selected account
    ''' database. Each query therefore runs against whatever was assigned last.
    ''' </summary>
    Private mFormInfo As New clsForm()

#Region "输入变量"
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the selected account database. OnLoadTreeItem and iniTranPar build it
    ''' from the node row, and OnLoadYear uses it.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name read by ordinal from column 2 ("Database") of the node's row.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag. Its ordinals follow the AcctData column order: 2 is
    ''' Database and 6 is CustName.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Copied from mFormInfo and written into the DBType column of every AcctData row.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType
#End Region

#Region "输出变量"
    ''' <summary>
    ''' Created in OnTranProc and used by every export step for stop checks and step counting, so it
    ''' must exist before OnMyTranProc runs.
    ''' </summary>
    Dim pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing

#End Region

#Region "方法"

    Dim sBegDate, sEndDate As String, strDate As String
    ''' <summary>
    ''' Copied from the base values at the start of OnMyTranProc, so every export step sees the same
    ''' year and period range.
    ''' </summary>
    Dim CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Count of auxiliary columns passed to the account, balance and voucher exports. It matches
    ''' the four auxiliary slots in those queries.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' The base is called first with Nothing and again once mFormInfo is filled, so the second call
    ''' sees SQL Server as both the only allowed type and the default type, and financial data as
    ''' the only export kind.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        ''默认数据库为SQL Server
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        ' Copied after the default is set, so rows built later carry SQL Server as their DBType.
        m_DataBaseType = mFormInfo.eDataBaseType


        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Reads ProductName under the vendor key as a list of subkey names, then reads Version under
    ''' each subkey. A hashtable is added only when the version contains the fixed label; its sName
    ''' is "label@subkey" and its sPara is that subkey's InstallPath. When no subkey matches, the
    ''' list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Dim vRootKeys As Hashtable = New Hashtable
        Dim vTmp As Hashtable, iCount As Integer
        Dim vTmpArr As ArrayList = New ArrayList
        Dim ac As String, sVName As String = ""
        Dim sTmp As String


        Dim vRet() As String = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\SuperStar", "ProductName", "")

        iCount = 0
        For iCount = 0 To vRet.Length - 1
            sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\SuperStar\" & vRet(iCount), "Version", "")

            ' Like with a leading and trailing * is a substring test. An empty Version is rejected
            ' by the first test. With And, both tests are always evaluated.
            If sTmp <> "" And sTmp Like "*奇星*" Then

                ac = "奇星软件@" & vRet(iCount)
                sVName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\SuperStar\" & vRet(iCount), "InstallPath", "")
                vTmp = New Hashtable
                vTmp.Add("sName", ac)
                vTmp.Add("sPara", sVName)
                vTmpArr.Add(vTmp)
            End If


        Next

        Return vTmpArr
    End Function

    '自动查找
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo EndProc

        '自动查找,一步,仅仅实现寻找注册表或ini,表明存在该软件.

EndProc:
    End Function
    ''' <summary>
    ''' 读取账套信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcct() As DataTable

        ' On any runtime error, control jumps to EndProc, which shows the error text. The return
        ' value stays the last one assigned.
        On Error GoTo EndProc

        '******************************************************
        '参数:无
        '作用:读取帐套信息
        '返回:成功 返回记录集
        '     失败 返回False
        '时间: 2004年1月14日 星期三

        Dim mClsProTmp As clsProgress, sRetSQL As String
        Dim dtAcct As New DataTable
        Dim dt As DataTable

        sRetSQL = ""
        Dim sConn As String = ""
        ' Early exits return this empty table with no columns. OnLoadTree sees it as a table with
        ' zero rows and adds no nodes.
        OnLoadAcct = dtAcct

        '判断是否安装了奇星系统.
        If bolConWithServer Then
            ' bolConWithServer picks the server name from the combo box; otherwise the IP,
            ' instance and port boxes are used. The first connection goes to master to check
            ' whether the catalogue database exists.
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        '查找是否有 奇星帐套.
        dt = CType(DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SuperFin", 0)(0), DataTable)

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无奇星财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        '根据不同的账套,来汇总帐套信息,放入同一个结果集中.
        If bolConWithServer Then
            ' Reconnects to the catalogue database itself, because the account list lives in its
            ' s_Accounts and s_EnterPrise tables.
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "SuperFin", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "SuperFin", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If

        ' The result ordinals are used below: 0 is the enterprise code, 1 is the account code, 3
        ' is the enterprise name, 4 is the display text and 5 is the database name.
        sRetSQL &= "select a.fEntCode"
        sRetSQL &= ",a.fAccountCode"
        sRetSQL &= ",a.fYear"
        '客户名称,并不能保证唯一.
        sRetSQL &= ",e.fEntName"
        ' The display text joins enterprise and account. For example, enterprise "East", account
        ' "Main" and fYear y give "East|Main(y)". iniTranPar later keeps only the part after the
        ' bar.
        sRetSQL &= ",e.fEntName + '|' + a.fAccountName + '(' + convert(varchar(4),a.fYear) + ')'"
        sRetSQL &= ",a.fDataBase"
        sRetSQL &= " from s_Accounts a"
        sRetSQL &= " inner join s_EnterPrise e on a.fEntCode=e.fEntCode"
        ' Sorting by enterprise, account code and year puts every year of one account code on
        ' consecutive rows.
        sRetSQL &= " order by 1,2,3"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sRetSQL
        dt = mFormInfo.MyP8Client.GetDataTable()

        '创建返回结果集
        Dim vDt As New DataTable
        ' OnLoadAcctMore builds the same layout. OnLoadTree reads DispName by ordinal 5, and
        ' OnLoadTreeItem reads ordinals 2 and 6, so the column order must not change.
        vDt.TableName = "AcctData"
        vDt.Columns.Add("ZtBh")
        vDt.Columns.Add("ZtName")
        vDt.Columns.Add("Database")
        vDt.Columns.Add("ServerName")
        vDt.Columns.Add("DBType")
        vDt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vDt.Columns.Add("DispName")
        vDt.Columns.Add("CustName")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无奇星财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim vRow As DataRow
        Dim iCount As Integer
        For iCount = 0 To dt.Rows.Count - 1
            ' Rows with a blank enterprise code are skipped.
            If clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vRow = vDt.NewRow()
                vRow("ZtBh") = clsComm.xFormat(dt.Rows(iCount).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ZtName") = clsComm.xFormat(dt.Rows(iCount).Item(4), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("Database") = clsComm.xFormat(dt.Rows(iCount).Item(5), clsComm.iDataFormat.iString, Nothing, 0)
                ' Here ServerName comes from mFormInfo.AcctServer, while OnLoadAcctMore uses the
                ' server combo text.
                vRow("ServerName") = mFormInfo.AcctServer
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = clsComm.xFormat(dt.Rows(iCount).Item(4), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("CustName") = clsComm.xFormat(dt.Rows(iCount).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                vDt.Rows.Add(vRow)
            End If
        Next

        OnLoadAcct = vDt

        Exit Function
' Reached only through On Error. The message is shown and the table assigned earlier is returned.
EndProc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' 加载该服务器上的帐套信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctMore() As DataTable

        ' Any runtime error jumps to EndProc, which shows the error text and returns the value
        ' last assigned.
        On Error GoTo EndProc

        '******************************************************
        '参数:无
        '作用:读取帐套信息
        '返回:成功 返回记录集
        '     失败 返回False
        '时间: 2004年1月14日 星期三
        '******************************************************
        Dim mClsProTmp As clsProgress, sRetSQL As String
        Dim dtAcct As DataTable = Nothing
        Dim dt As DataTable = Nothing
        Dim dtHaveZtInfo As DataTable = Nothing
        Dim sTableName As String


        Dim sConn As String = ""
        sRetSQL = ""

        ' Starts as Nothing, so an early exit makes OnLoadTree stop without touching the tree,
        ' apart from the Clear it has already done.
        OnLoadAcctMore = dtAcct
        '取出该服务器上所有的帐套.

        '判断是否安装了奇星系统.
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If

        ' Lists every database on the server except the system and sample names. upper() makes the
        ' exclusion case-insensitive.
        sRetSQL = " Select name "
        sRetSQL &= " from sysdatabases "
        sRetSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sRetSQL &= " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sRetSQL
        dtHaveZtInfo = mFormInfo.MyP8Client.GetDataTable()

        sRetSQL = ""
        If IsNothing(dtHaveZtInfo) OrElse dtHaveZtInfo.Rows.Count = 0 Then

            ModPub.MsgBox("无奇星财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        Else
            ' Builds one SELECT per database, joined with UNION ALL. Each SELECT returns the
            ' database name three times only when that database has a user table named
            ' G_VOUCHERLIST; a database without that table adds no row.
            For iDb As Integer = 0 To dtHaveZtInfo.Rows.Count - 1

                If sRetSQL <> "" Then
                    sRetSQL = sRetSQL & vbCrLf & " union all "
                End If
                ' Single quotes are doubled inside the literal. For example, O'Brien becomes
                ' 'O''Brien'.
                sRetSQL = sRetSQL & " select '" & Replace(CStr(clsComm.xFormat(dtHaveZtInfo.Rows(iDb).Item(0), clsComm.iDataFormat.iString, Nothing, 0)), "'", "''") & "' n1"
                sRetSQL = sRetSQL & ",'" & Replace(CStr(clsComm.xFormat(dtHaveZtInfo.Rows(iDb).Item(0), clsComm.iDataFormat.iString, Nothing, 0)), "'", "''") & "' n2"
                sRetSQL = sRetSQL & ",'" & Replace(CStr(clsComm.xFormat(dtHaveZtInfo.Rows(iDb).Item(0), clsComm.iDataFormat.iString, Nothing, 0)), "'", "''") & "' n3"
                ' Closing brackets are doubled inside the bracketed name. For example, a]b becomes
                ' [a]]b].
                sRetSQL = sRetSQL & " from [" & Replace(CStr(clsComm.xFormat(dtHaveZtInfo.Rows(iDb).Item(0), clsComm.iDataFormat.iString, Nothing, 0)), "]", "]]") & "].dbo.sysobjects "
                sRetSQL = sRetSQL & " where upper(name) ='G_VOUCHERLIST' and type ='U'"
            Next

        End If
        ' One ORDER BY after the last SELECT sorts the whole union, not just its last part.
        If sRetSQL <> "" Then
            sRetSQL = sRetSQL & " order by 1"
        End If
        '将有的帐套放入数组中.

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sRetSQL
        dt = mFormInfo.MyP8Client.GetDataTable()

        '创建返回结果集
        Dim vDt As New DataTable
        vDt.TableName = "AcctData"
        vDt.Columns.Add("ZtBh")
        vDt.Columns.Add("ZtName")
        vDt.Columns.Add("Database")
        vDt.Columns.Add("ServerName")
        vDt.Columns.Add("DBType")
        vDt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vDt.Columns.Add("DispName")
        vDt.Columns.Add("CustName")
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then

            ModPub.MsgBox("无奇星财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim vRow As DataRow
        Dim iCount As Integer
        For iCount = 0 To dt.Rows.Count - 1
            If clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vRow = vDt.NewRow()
                ' The code is the row's 1-based position padded to three digits, so the third row
                ' gets "003" and DispName "003|name". Numbers follow the name order and shift when
                ' databases are added. A skipped blank row still uses up a number.
                vRow("ZtBh") = Format(iCount + 1, "000")
                vRow("ZtName") = clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("Database") = clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ServerName") = MyBase.cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = Format(iCount + 1, "000") & "|" & clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("CustName") = clsComm.xFormat(dt.Rows(iCount).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vDt.Rows.Add(vRow)
            End If

        Next

        OnLoadAcctMore = vDt
        Exit Function
EndProc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' 得到帐套的年份
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base receives 0,0 first and then the real range. The range is the first and last
        ' fYear after sorting.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo EndProc

        ' 读取该帐套的年度帐信息
        Dim sSQL As String
        Dim iFirstYear As Integer, iLastYear As Integer

        sSQL = "Select fYear "
        sSQL &= " from s_Accounts"
        sSQL &= " order by 1"

        ' Runs on m_sConn, so OnLoadTreeItem or iniTranPar must set it first. This also leaves the
        ' client on the account database for OnLoadPeriod.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()

        ' With no rows, both years stay 0 and the base receives 0,0 after the message.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iFirstYear = CInt(dt.Rows(0).Item(0))
            iLastYear = CInt(dt.Rows(dt.Rows.Count - 1).Item(0))
        End If

        MyBase.OnLoadYear(iFirstYear, iLastYear)

        Exit Function
EndProc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        OnLoadYear = False
    End Function
    ''' <summary>
    ''' 加载期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' The base is cleared with Nothing first and gets the real list at the end.
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer, orsTemp As Object

        Dim vTmpArr As New ArrayList
        Dim sSQL As String = ""
        ' The query uses the begin year from mFormInfo and the connection left by OnLoadYear; no
        ' connection string is set here.
        i = mFormInfo.iBegYear

        sSQL = "Select fPeriod "
        sSQL &= " from s_Period"
        ' Keeps periods from the year's start period onward. For example, fStartPeriod 4 over
        ' periods 1 to 12 gives 4 to 12.
        sSQL &= " where fPeriod >= (select fStartPeriod from s_Accounts where fYear =" & i & ")"
        sSQL &= " Order By 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        ' orsTemp is declared as Object, so .Rows below is resolved late at runtime.
        orsTemp = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(orsTemp) OrElse orsTemp.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For i = 0 To orsTemp.Rows.Count - 1
            vTmpArr.Add(orsTemp.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(vTmpArr)

    End Function
    ''' <summary>
    ''' 加载帐套信息
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        ' Any runtime error jumps to ENbdProc and shows the error text.
        On Error GoTo ENbdProc

        '多帐套时 可能 会查找到多个账套

        m_DataBaseType = mFormInfo.eDataBaseType


        ' The tree is cleared before loading, so a failed load leaves it empty.
        TVItems.Nodes.Clear()

        Dim dtAcct As DataTable = Nothing
        ' m_eLoadType picks either the catalogue list of one database or a scan of every database
        ' on the server.
        If m_eLoadType = frmP8Form.eLoadType.Acct Then
            dtAcct = OnLoadAcct()
        ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            dtAcct = OnLoadAcctMore()
        End If

        If IsNothing(dtAcct) Then Exit Sub

        Dim nodx As TreeNode
        Dim iCount As Integer
        For iCount = 0 To dtAcct.Rows.Count - 1
            ' Every row becomes a root node with DispName as its text. The whole row goes into
            ' Tag, where OnLoadTreeItem and iniTranPar read it.
            nodx = TVItems.Nodes.Add(dtAcct.Rows(iCount).Item(5))
            nodx.Tag = dtAcct.Rows(iCount)
        Next


        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub
ENbdProc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' 选择节点事件
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)

        '添加帐套信息
        If e.Tag.GetType Is GetType(DataRow) Then

            ' Only nodes whose Tag is a DataRow are handled; any other node is ignored.
            vAcct = CType(e.Tag, DataRow)
            mDBName = CStr(vAcct(2))

            txtCustName.Text = CStr(vAcct(6))
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")

            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If
            ' The order is needed: OnLoadYear sets the client connection from m_sConn, and
            ' OnLoadPeriod then queries through that same connection.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree recursively. A checked node with no children and a DataRow tag is exported at
    ''' once through iniTranPar; any other node is searched through its children. Because AndAlso
    ''' short-circuits, the Tag type is checked only after the first two tests pass. Each checked
    ''' leaf runs its own batch.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        '这里 将 选中 了是否是 根.如果不是根 忽略该节点的处理.
        '如果是根 则 调用 根下的功能.
        Dim vNode As TreeNode
        For Each vNode In e.Nodes


            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the account fields from the node's row, points the shared client at that account
    ''' database, and then starts one base batch for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '添加帐套信息
        vAcct = CType(e.Tag, DataRow)
        mDBName = CStr(vAcct(2))

        txtCustName.Text = CStr(vAcct(6))

        '得到该节点的路径和账套名称.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")

        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' 转换
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' Stops when the base input check fails. Otherwise it creates one progress bar, sizes its
        ' steps from clsProStep, runs a batch for each checked account, and then calls the base
        ' completion hook.
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim proStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Returns True when the form's selected export file types include this type. The enum is
    ''' passed through Val before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Returns False as soon as the definition file or any selected step fails or is stopped. In
    ''' that case OnExportOK is not called.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim Result As Boolean = False
        ' Copies the base values once, so the steps below share the same range and path.
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Result = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1. For example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                              (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, ".", 0, 0, "", _
                                              "") Then Exit Function

        pAvi.xAddStep()

        ' The account, balance and voucher queries always carry four auxiliary columns, so the
        ' count is set here too, for runs that do not export the project classes.
        iMaxProjectCount = 4
        ' Each step runs only when its file type is selected. The order is periods, project
        ' classes, items, accounts, balances, then vouchers, and the first False ends the run.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Result = True

        Return Result
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        ' Every step follows the same pattern: export the query to its file type, stop if the user
        ' cancelled, then advance the progress by one step. The flag argument is False here; only
        ' the balance loop passes True, and only after its first period.
        strSQL = "select fPeriod"
        strSQL &= ",fBegDate"
        strSQL &= ",fEndDate"
        strSQL &= " From s_Period "
        strSQL &= " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean

        Dim strSQL As String = ""
        OnTranProjectType = False

        ' The account, balance and voucher exports pass iMaxProjectCount as the count of auxiliary
        ' columns. OnMyTranProc sets the same value before the steps, for runs that do not export
        ' project classes.
        iMaxProjectCount = 4

        ' Exports the project classes from p_Class, ordered by class ID.
        strSQL = "SELECT fClsID"
        strSQL &= ",fClsName"
        strSQL &= " FROM p_Class"
        strSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False

        strSQL = ""
        ' Exports the items ordered by class and then code, so each class's items are contiguous.
        strSQL &= " SELECT fClsID"
        strSQL &= ",fItemCode"
        strSQL &= ",fItemName"
        strSQL &= ",fParent"
        strSQL &= ",fLevel"
        strSQL &= ",fIsDetail"
        strSQL &= " FROM p_ClassItem"
        strSQL &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False

        strSQL = "SELECT fAcctCode"
        strSQL &= ",fAcctName"
        strSQL &= ",fProperty"
        strSQL &= ",fDC"
        '多项是指 是否有 辅助核算.
        strSQL &= ",fIsCust + fIsDept + fIsEmp + (case when fClsID >0 then 1 else 0 end)"

        ' Four fixed slots follow, matching iMaxProjectCount. The example above gives 1, 2, NULL,
        ' 7: customer is 1, department is 2, employee is 3, and the class ID fills the last slot.
        strSQL &= ",case when fIsCust=1 then 1 else NULL end "
        strSQL &= ",case when fIsDept=1 then 2 else NULL end "
        strSQL &= ",case when fIsEmp=1  then 3 else NULL end "
        strSQL &= ",case when fClsID>0  then fClsID else NULL end "
        strSQL &= " FROM p_Account "
        strSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Dim i As Integer
    Private Function OnTranGLBal() As Boolean

        Dim strSQL As String = ""
        OnTranGLBal = False

        ' In the per-period branch, the export is called once for each period in the range. The
        ' flag is False only for the first period, so periods 3 to 5 give False, True, True. The
        ' stop check runs after each call.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function

                If pAvi.xStoped Then
                    Exit Function
                End If

            Next
        Else
            ' Otherwise, exports the opening balances of BegPeriod only, for rows with an empty
            ' fCyCode. They are sorted by account and then by the four auxiliary codes.
            strSQL = "select fAcctCode"
            strSQL &= ",fCustCode"
            strSQL &= ",fDeptCode"
            strSQL &= ",fEmpCode"
            strSQL &= ",fItemCode"
            strSQL &= ",fBegBal,fBegQty"
            strSQL &= " from g_Bal"
            strSQL &= " where fPeriod = " & BegPeriod
            strSQL &= " and fCyCode = ''"
            strSQL &= " order by 1,2,3,4,5"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

            If pAvi.xStoped Then
                Exit Function
            End If
        End If

        ' One progress step is added for the whole balance export, whichever branch ran.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False


        ' Each voucher line is joined to its header, so the header columns repeat on every line.
        strSQL = "SELECT m.fVchID"
        strSQL &= ",m.fDate"
        strSQL &= ",m.fPeriod"
        strSQL &= ",m.fGroup"
        strSQL &= ",m.fGroupNo"
        strSQL &= ",m.fAttachment"

        strSQL &= ",b.fAcctCode"
        strSQL &= ",b.fCustCode"
        strSQL &= ",b.fDeptCode"
        strSQL &= ",b.fEmpCode"
        strSQL &= ",b.fItemCode"
        strSQL &= ",b.fSummary"
        strSQL &= ",b.fDebit"
        strSQL &= ",b.fCredit"
        strSQL &= ",b.fDebitQty"
        strSQL &= ",b.fCreditQty"

        strSQL &= ",m.fPreparer"

        strSQL &= " From g_Voucher m"

        strSQL &= " Inner join g_VoucherList b on m.fVchID=b.fVchID"

        ' BETWEEN includes both ends of the period range. Vouchers flagged as deleted are left
        ' out.
        strSQL &= " where m.fPeriod between " & BegPeriod & " and " & EndPeriod
        strSQL &= " and m.fIsDeleted=0"

        ' Sorting by period, voucher and line number keeps each voucher's lines together and in
        ' entry order.
        strSQL &= " order by m.fPeriod,m.fVchID,b.fRow"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

#End Region


End Class
