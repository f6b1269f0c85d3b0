' Lists the account sets of an accounting package kept in SQL Server, lets the user pick years and
' periods for one, and writes its periods, chart of accounts, balances and vouchers to export
' files through the base form's export class. OnLoadTree fills the tree from OnLoadAcct, which
' gives one database and one row per Parameter record, or from OnLoadAcctMore, which gives each
' user database holding an ObjectData table; each node's Tag is an account row whose column 2
' names the database. Selecting a node builds m_sConn and reloads years, then periods, because
' OnLoadPeriod reads the m_StartYear and m_StartPeriod that OnLoadYear stores. Converting walks
' the checked leaves, points the shared client at each database and hands over to the base batch.
' OnMyTranProc runs the selected export steps in a fixed order and stops at the first failure.
Imports CommLib
Imports p8Form.frmP8Form.eLoadType
Public Class frmHX181SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' every query and export here goes through, so each step sets its ConnectionString first.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    Dim m_sFile As String = ""
    ''' <summary>
    ''' Set by OnLoadTreeItem and iniTranPar from a node's Tag; its column 2 (Database) gives
    ''' mDBName.
    ''' </summary>
    Dim vAcct As DataRow '当前帐套信息
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Int32 '会计期间个数
    Dim lDays As Int32 '会计期间的天数之和

    ''' <summary>
    ''' Captured when the form is built. OnMyTranProc refreshes CurYear, BegPeriod and EndPeriod
    ''' from the base properties before exporting, and OnLoadPeriod also writes BegPeriod and
    ''' EndPeriod.
    ''' </summary>
    Dim CurYear As Integer = Me.iCurYear
    Dim BegPeriod As Integer = Me.iBegPeriod
    Dim EndPeriod As Integer = Me.iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server and is replaced by mFormInfo.eDataBaseType in OnLoadTree. It is written
    ''' into each account row's DBType column and used by N2Z.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = Me.mArrExportInfo
    Dim iMaxProjectCount As Int32

    Dim vItem As DataTable
    Dim sItemValue As String

    ''' <summary>
    ''' Connection string of the chosen account database. It is set by OnLoadTreeItem and iniTranPar
    ''' and read by OnLoadYear, so one of those must run before a year load.
    ''' </summary>
    Dim m_sConn As String

    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""


    ''' <summary>
    ''' Filled by OnLoadYear from Parameter.SystemYear and SystemMonth. OnLoadPeriod starts the
    ''' period list at m_StartPeriod only when the chosen start year equals m_StartYear.
    ''' </summary>
    Dim m_StartYear, m_StartPeriod As Long '意味着当前账套的起始年月

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    '重写基类的方法
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first started with Nothing. It is started again once mFormInfo declares
        ' database collection, financial export only, and SQL Server as the only database type.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)


    End Sub

    '加载客户数据
    Public Overrides Function OnP8Search() As ArrayList
        ' No search results are produced; the list is returned empty.
        Dim oRecord As Hashtable = New Hashtable
        Dim arrResult As ArrayList = New ArrayList

        Return arrResult
    End Function


    ''' <summary>
    ''' Nothing runs between the error trap and Exit Function, so this returns False on every call.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '20070327自动计算
        On Error GoTo lxErr
        'StartPara未用


        Exit Function
lxErr:
        Return False
    End Function
    ''' <summary>
    ''' Builds the account list for a single-database setup by connecting to the database named
    ''' AccountBook and turning each Parameter row into one account row. When there are no rows it
    ''' shows a message, and on error it shows the error text; in both cases it returns an empty
    ''' table with no columns.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo lxErr
        Dim vResult As DataTable
        Dim sqlcon As String
        Dim sSQL As String
        Dim vData As DataTable
        Dim vAcctData As DataTable

        vResult = New DataTable
        vData = vResult
        ' With a server link, the server combo text names the server; otherwise IP, instance and
        ' port build the address. OnLoadAcctMore, OnLoadTreeItem and iniTranPar repeat the same
        ' choice.
        If Me.bolConWithServer Then
            sqlcon = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "AccountBook", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sqlcon = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "AccountBook", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' The first column is the literal database name, so every account row points at
        ' AccountBook; the second column is the unit name shown to the user.
        sSQL = "select 'AccountBook',UnitName"
        sSQL = sSQL & ",SystemYear"
        sSQL = sSQL & ",SystemMonth"
        sSQL = sSQL & " from Parameter order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = sqlcon
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        vData = Me.mFormInfo.MyP8Client.GetDataTable

        ' Column order matters: OnLoadTree reads DispName by index 5, and OnLoadTreeItem and
        ' iniTranPar read Database by index 2.
        vAcctData = New DataTable
        vAcctData.TableName = "AcctData"
        vAcctData.Columns.Add("ZtBh")
        vAcctData.Columns.Add("ZtName")
        vAcctData.Columns.Add("Database") 'LocalName
        vAcctData.Columns.Add("ServerName")
        vAcctData.Columns.Add("DBType")
        vAcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcctData.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("无HX181工业会计电算化系统财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vResult
        End If
        Dim iRow As Integer
        Dim vNewRow As DataRow
        For iRow = 0 To vData.Rows.Count - 1
            ' Rows with an empty first column are skipped, but numbering still follows the row
            ' index, so codes can have gaps.
            If CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vNewRow = vAcctData.NewRow
                ' ZtBh is the one-based row index padded to three digits, so the third row gives
                ' 003. DispName then becomes 003|UnitName, which iniTranPar splits at the bar to
                ' get the company name.
                vNewRow("ZtBh") = Strings.Format(iRow + 1, "000")
                vNewRow("ZtName") = CommLib.clsComm.xFormat(vData.Rows(iRow)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow("Database") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                ' ServerName takes the server combo text even when IP and port were used to
                ' connect.
                vNewRow("ServerName") = Me.cobServer.Text
                vNewRow("DBType") = m_DataBaseType
                vNewRow("DispName") = Strings.Format(iRow + 1, "000") + "|" & CommLib.clsComm.xFormat(vData.Rows(iRow)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vAcctData.Rows.Add(vNewRow)
            End If
        Next

        Return vAcctData
lxErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vResult
    End Function
    ''' <summary>
    ''' Builds the account list for a multi-database setup: each non-system database on the server
    ''' that holds a user table named ObjectData becomes one account. Unlike OnLoadAcct, it returns
    ''' Nothing rather than an empty table when nothing is found or an error occurs.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo lxErr
        Dim vResult As DataTable
        Dim sqlcon As String
        Dim sSQL As String
        Dim vData As DataTable = Nothing
        Dim vData2 As DataTable = Nothing
        Dim vData3 As DataTable = Nothing
        Dim vAcctData As DataTable

        ' vData is still Nothing here, so every early return from this function yields Nothing and
        ' OnLoadTree leaves the tree empty.
        vResult = vData
        If Me.bolConWithServer Then
            sqlcon = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sqlcon = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' System and sample databases are skipped by upper-cased name; every other database is
        ' probed below.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "
        Me.mFormInfo.MyP8Client.ConnectionString = sqlcon
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        vData2 = Me.mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(vData2) OrElse vData2.Rows.Count = 0 Then
            ModPub.MsgBox("无HX181工业会计电算化系统帐套!", MsgBoxStyle.Information, "")
            Return vResult
        Else
            Dim iRow_1 As Integer
            For iRow_1 = 0 To vData2.Rows.Count - 1
                ' Builds one SELECT per database, joined by union all; each yields the database
                ' name only when that database's sysobjects has a user table (type U) named
                ' ObjectData. If the login cannot open any one database, the whole query fails and
                ' control lands in lxErr.
                If sSQL <> "" Then
                    sSQL = sSQL & vbCrLf + " union all "
                End If
                ' Doubling quotes keeps the name a valid string literal, and doubling ] keeps it a
                ' valid bracketed identifier, so a database named a]b is read as [a]]b].
                sSQL = sSQL + " select '" & Replace(CommLib.clsComm.xFormat(vData2.Rows(iRow_1)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
                sSQL = sSQL + " from [" & Replace(CommLib.clsComm.xFormat(vData2.Rows(iRow_1)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
                sSQL = sSQL + " where name ='ObjectData' and type ='U'"
            Next
        End If
        ' The empty-list case has already returned, so sSQL is non-empty here, and order by 1
        ' sorts the whole union by name.
        If sSQL <> "" Then
            sSQL = sSQL + " order by 1"
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = sqlcon
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        vData = Me.mFormInfo.MyP8Client.GetDataTable

        vAcctData = New DataTable
        vAcctData.TableName = "AcctData"
        vAcctData.Columns.Add("ZtBh")
        vAcctData.Columns.Add("ZtName")
        vAcctData.Columns.Add("Database") 'LocalName
        vAcctData.Columns.Add("ServerName")
        vAcctData.Columns.Add("DBType")
        vAcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcctData.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("无HX181工业会计电算化系统帐套!", MsgBoxStyle.Information, "")
            Return vResult
        End If
        Dim iRow As Integer
        Dim vNewRow As DataRow
        For iRow = 0 To vData.Rows.Count - 1
            If CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vNewRow = vAcctData.NewRow
                vNewRow("ZtBh") = Strings.Format(iRow + 1, "000")
                ' The database name serves as both the display name and the Database value.
                vNewRow("ZtName") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow("Database") = CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow("ServerName") = Me.cobServer.Text
                vNewRow("DBType") = m_DataBaseType
                vNewRow("DispName") = Strings.Format(iRow + 1, "000") + "|" & CommLib.clsComm.xFormat(vData.Rows(iRow)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vAcctData.Rows.Add(vNewRow)
            End If
        Next

        Return vAcctData
lxErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vResult
    End Function
    '加载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '根据当前账套，装载年度
        MyBase.OnLoadYear(0, 0)
        ' Reads the first Parameter row through m_sConn. SystemYear becomes the start year and
        ' m_StartYear, and SystemMonth becomes m_StartPeriod. The end year is MyYear, raised to
        ' SystemYear when smaller, so with SystemYear S and a lower MyYear the base gets the
        ' single year S to S. With no row, both years stay 0.
        On Error GoTo lxErr
        Dim iBeg, iEnd As Integer
        Dim sSQL As String = ""
        sSQL = "select SystemYear,MyYear"
        sSQL = sSQL & ",SystemMonth"
        sSQL = sSQL & " from Parameter order by 1"
        ' m_sConn must already point at the account database; OnLoadTreeItem sets it before
        ' calling here.
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        Dim vData As DataTable = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iEnd = CommLib.clsComm.xFormat(vData.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iBeg = CommLib.clsComm.xFormat(vData.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            m_StartYear = iEnd
            m_StartPeriod = CommLib.clsComm.xFormat(vData.Rows(0)(2), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            ' Ensures the end year passed to the base never falls below the start year.
            If iBeg < iEnd Then
                iBeg = iEnd
            End If
        End If
        MyBase.OnLoadYear(iEnd, iBeg)
        Exit Function
lxErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the period list for the start year chosen in the base form. When that year equals
    ''' m_StartYear, the list runs from m_StartPeriod to 12; otherwise it runs from 1 to 12. With
    ''' m_StartPeriod 4 the list holds 4 through 12, nine periods. A start year of 0 leaves the base
    ''' with the empty list set at the top.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        '根据当前账套，装载会计期间
        On Error GoTo lxErr
        MyBase.OnLoadPeriod(Nothing)
        Dim iBegYear As Integer
        Dim arr As New ArrayList
        iBegYear = Me.mFormInfo.iBegYear
        If iBegYear = 0 Then
            Exit Function
        End If
        If CommLib.clsComm.xFormat(iBegYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) = m_StartYear Then
            Me.BegPeriod = m_StartPeriod
        Else
            Me.BegPeriod = 1
        End If
        ' The upper bound is fixed at 12, matching the twelve-period calendar exported by
        ' OnTranPeriod.
        Me.EndPeriod = 12

        Dim i As Integer
        For i = Me.BegPeriod To Me.EndPeriod
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
lxErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '加载账套列表
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Picks the loader by m_eLoadType and adds one root node per account row. Each node's text
        ' comes from DispName (index 5) and its Tag is the DataRow itself; OnLoadTreeItem and
        ' GetNode recognise accounts by that DataRow Tag.
        On Error GoTo lxErr
        MyBase.OnLoadTree(Nothing)
        ' Copied before loading so the DBType column of the new rows matches the form's chosen
        ' database type.
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        '加载客户数据,到树中
        Dim vAcct As DataTable = Nothing

        ' Any other load type, or a loader that fails after its message, leaves vAcct as Nothing,
        ' and the tree stays empty.
        If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vAcct = OnLoadAcct()
        ElseIf Me.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vAcct = OnLoadAcctMore()
        End If
        Dim vNode As TreeNode
        Dim iRow As Integer

        If IsNothing(vAcct) Then Exit Sub
        For iRow = 0 To vAcct.Rows.Count - 1
            vNode = Me.TVItems.Nodes.Add(vAcct.Rows.Item(iRow).Item(5))
            vNode.Tag = vAcct.Rows.Item(iRow)
        Next

        '展开树
        Me.TVItems.ExpandAll()

        '选择第一个客户
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
lxErr:


        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Runs when a node is chosen. Only nodes tagged with an account row act: they rebind the
    ''' shared client to that row's database, then load years before periods, because OnLoadPeriod
    ''' depends on what OnLoadYear stores.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim strDataBase As String = ""

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            '选择了一个客户
            Me.vAcct = e.Tag
            ' Index 2 is the Database column added by OnLoadAcct and OnLoadAcctMore.
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text

            If Me.bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn


            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
            '选择了一个分支
        End If
    End Sub
    '判断是否有账，如果有返回true
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Walks the node collection of e, which may be the tree view itself or a node. Each
        ' checked leaf tagged with an account row is converted at once through iniTranPar; any
        ' other node is searched through its own children.
        Dim bl As Boolean = False
        For Each n As TreeNode In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(System.Data.DataRow) Then
                bl = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
        Return bl
    End Function
    ''' <summary>
    ''' Prepares and runs one account's conversion by setting vAcct, mDBName and sCompanyName from
    ''' the node, rebinding the shared client and starting the base batch. The company name is the
    ''' trimmed text after the first bar, so 002|Unit A gives Unit A; text without a bar is used
    ''' whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        Dim bl As Boolean
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If Me.bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
        Return bl
    End Function
    '重载的转换方法
    Public Overrides Function OnTranProc() As Boolean

        ' Stops before any setup when the input checks fail. The progress object is shared through
        ' pAvi and mFormInfo.TranPgr, so every export step advances and checks the same bar.
        If Not Me.OnCheckInput Then Exit Function
        Me.pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)


        Me.mFormInfo.TranPgr = Me.pAvi


        Dim oStep As New p8Form.clsProStep(Me)
        ' The total step count comes from clsProStep; each export step below calls xAddStep once
        ' when it finishes.
        pAvi.xSetProgressStep(oStep.OnGetSetp, 0)

        '获取选中的账户节点
        GetNode(Me.TVItems)
        ' Runs once, after every checked account has gone through the base batch.
        MyBase.OnTranBatchOK()
        Exit Function

    End Function
    ''' <summary>
    ''' Runs the selected exports for the current account. Year and periods are re-read from the
    ''' base properties first, so values set while browsing the tree do not carry over. Returns True
    ''' only when the define file and every selected step succeed; any failure exits with the
    ''' default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False
        Me.CurYear = Me.iCurYear
        Me.BegPeriod = Me.iBegPeriod
        Me.EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        Me.iExportInfo = Me.mArrExportInfo

        bRet = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count given to the define file is EndPeriod - BegPeriod + 1, so periods 3 to
        ' 12 give 10.
        If Not Me.mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, _
        Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", 0L, 0L, "", "") Then Exit Function

        pAvi.xAddStep()
        ' The order is fixed: periods, project types, projects, accounts, balances, vouchers. Each
        ' step runs only when its file type is selected, and the first failing step ends the
        ' export before OnExportOK.
        If Me.iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        Me.mExportClass.OnExportOK()

        bRet = True

        Return bRet

    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bRet As Boolean = False

        ' Exports a monthly calendar of 12 periods for CurYear; the count does not follow
        ' BegPeriod or EndPeriod.
        If Not Me.mExportClass.xExportPeriod(Me.sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) Then Exit Function


        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        bRet = True

        Return bRet
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bRet As Boolean = False
        ' This is the only place iMaxProjectCount is set; the account, balance and voucher exports
        ' pass it as iProjectCount.
        Me.iMaxProjectCount = 0
        ' Passes an empty query with a project count of 1, while iMaxProjectCount, which the later
        ' steps use, stays 0.
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
        Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, bAppend:=False, iProjectCount:=1, sProjSplitKey:="") Then Exit Function

        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        bRet = True

        Return bRet
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bRet As Boolean = False

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
        Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, bAppend:=False, iProjectCount:=1, sProjSplitKey:="") Then Exit Function

        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        bRet = True

        Return bRet

    End Function

    '导出会计科目

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bRet As Boolean = False
        ' Builds the chart of accounts for CurYear from six level tables. Level one uses
        ' LedgerCode, and each deeper level appends its parent codes and its own MyCode with
        ' dashes, so a Subject3 row with 101, 02, 03 becomes 101-02-03. The third column is the
        ' first character of the ledger code, the fourth is 1 when Aspect is 0 and -1 otherwise,
        ' and the fifth is 0.
        sSQL = " SELECT distinct LedgerCode, max(LedgerName),left(LedgerCode,1),CASE WHEN Aspect = 0 THEN 1 ELSE - 1 END,0"
        sSQL = sSQL & " From Subject1 Where UseYear = " & CurYear & " group by LedgerCode,Aspect"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct LedgerCode+'-'+MyCode, max(MyName),left(LedgerCode,1),"
        ' Deeper levels take their sign from the level-one row with the same LedgerCode and year.
        ' The scalar subquery allows at most one such Subject1 row; more than one makes the query
        ' raise an error.
        sSQL = sSQL & " (SELECT  CASE WHEN Subject1.Aspect = 0 THEN 1 ELSE - 1 END From Subject1 where Subject1.LedgerCode=Subject2.LedgerCode and Subject1.UseYear=Subject2.UseYear),0"
        sSQL = sSQL & " From Subject2 Where Subject2.UseYear = " & CurYear
        sSQL = sSQL & " group by Subject2.LedgerCode,Subject2.MyCode,Subject2.UseYear"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct LedgerCode+'-'+TwoCode+'-'+MyCode, max(MyName),left(LedgerCode,1),"
        sSQL = sSQL & " (SELECT  CASE WHEN Subject1.Aspect = 0 THEN 1 ELSE - 1 END From Subject1 where Subject1.LedgerCode=Subject3.LedgerCode and Subject1.UseYear=Subject3.UseYear),0"
        sSQL = sSQL & " From Subject3 Where Subject3.UseYear =" & CurYear
        sSQL = sSQL & " group by Subject3.LedgerCode,Subject3.TwoCode,Subject3.MyCode,Subject3.UseYear"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct LedgerCode+'-'+TwoCode+'-'+ThreeCode+'-'+MyCode, max(MyName),left(LedgerCode,1),"
        sSQL = sSQL & " (SELECT  CASE WHEN Subject1.Aspect = 0 THEN 1 ELSE - 1 END From Subject1 where Subject1.LedgerCode=Subject4.LedgerCode and Subject1.UseYear=Subject4.UseYear),0"
        sSQL = sSQL & " From Subject4 Where Subject4.UseYear =" & CurYear
        sSQL = sSQL & " group by Subject4.LedgerCode,Subject4.TwoCode,Subject4.ThreeCode,Subject4.MyCode,Subject4.UseYear"
        sSQL = sSQL & " Union All SELECT distinct LedgerCode+'-'+TwoCode+'-'+ThreeCode+'-'+FourCode+'-'+MyCode, max(MyName),left(LedgerCode,1),"
        sSQL = sSQL & " (SELECT  CASE WHEN Subject1.Aspect = 0 THEN 1 ELSE - 1 END From Subject1 where Subject1.LedgerCode=Subject5.LedgerCode and Subject1.UseYear=Subject5.UseYear),0"
        sSQL = sSQL & " From Subject5 Where Subject5.UseYear =" & CurYear
        sSQL = sSQL & " group by Subject5.LedgerCode,Subject5.TwoCode,Subject5.ThreeCode,Subject5.FourCode,Subject5.MyCode,Subject5.UseYear"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct LedgerCode+'-'+TwoCode+'-'+ThreeCode+'-'+FourCode+'-'+FiveCode+'-'+MyCode, max(MyName),left(LedgerCode,1),"
        sSQL = sSQL & " (SELECT  CASE WHEN Subject1.Aspect = 0 THEN 1 ELSE - 1 END From Subject1 where Subject1.LedgerCode=Subject6.LedgerCode and Subject1.UseYear=Subject6.UseYear),0"
        sSQL = sSQL & " From Subject6 Where Subject6.UseYear =" & CurYear
        sSQL = sSQL & " group by Subject6.LedgerCode,Subject6.TwoCode,Subject6.ThreeCode,Subject6.FourCode,Subject6.FiveCode,Subject6.MyCode,Subject6.UseYear"
        ' order by 1 applies to the whole union, and because the dashed code starts with its
        ' parent's code, each account sorts after its parent: 101 comes before 101-01.
        sSQL = sSQL & " order by 1"
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
                     Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, bAppend:=False, iProjectCount:=Me.iMaxProjectCount, sProjSplitKey:="") Then Exit Function

        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        bRet = True

        Return bRet

    End Function


    '导出余额
    Private Function OnTranGLBal() As Boolean
        ' OnIsZZGLBal chooses between two paths. The first exports each period from BegPeriod to
        ' EndPeriod; for periods 4 to 6, period 4 creates the file and periods 5 and 6 append to
        ' it. The second reads the opening balances of BegPeriod only.
        Dim iPerid As Integer
        Dim bRet As Boolean = False
        Dim sSQL As String = ""
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            ' After the first period each file is appended rather than overwritten. The progress
            ' step is added after the loop.
            For iPerid = Me.BegPeriod To Me.EndPeriod
                If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                        Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, iPerid > Me.BegPeriod, 1, "") Then Exit Function

                If Me.pAvi.xStoped Then Exit Function
            Next
            Me.pAvi.xAddStep()
        Else
            ' The account code joins Code1 to Code6 with dashes, where ** marks an unused level,
            ' so 101, 01, ** and so on gives 101-01. Only rows for CurYear with a nonzero
            ' BeginMoney are exported, and the two columns after the amount are fixed at 0.
            sSQL = " SELECT  Code1"
            sSQL = sSQL & " + CASE WHEN Code2 <> '**' THEN '-' + Code2 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code3 <> '**' THEN '-' + Code3 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code4 <> '**' THEN '-' + Code4 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code5 <> '**' THEN '-' + Code5 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code6 <> '**' THEN '-' + Code6 ELSE '' END AS code,"
            sSQL = sSQL & " BeginMoney AS Expr2,"
            sSQL = sSQL & " 0 AS Expr3, 0 AS Expr4"
            ' The table name carries the start period in two digits, so BegPeriod 3 reads
            ' Balance03.
            sSQL = sSQL & " From Balance" & Strings.Format(Me.BegPeriod, "00")
            sSQL = sSQL & " Where  BeginMoney<>0 and MyYear = " & Me.CurYear
            sSQL = sSQL & " ORDER BY 1"
            If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                      Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, bAppend:=False, iProjectCount:=Me.iMaxProjectCount, sProjSplitKey:="") Then Exit Function

            If Me.pAvi.xStoped Then Exit Function

            Me.pAvi.xAddStep()

        End If

        bRet = True

        Return bRet


    End Function

    '导出凭证
    Private Function OnTranGLVoucher() As Boolean
        ' Builds one query over the monthly voucher tables, with one SELECT per period joined by
        ' union all, so periods 4 to 6 read Voucher04, Voucher05 and Voucher06. When BegPeriod
        ' exceeds EndPeriod, the loop adds nothing and an empty query is passed on.
        Dim iPerid As Integer
        Dim bRet As Boolean = False
        Dim sSQL As String = ""


        sSQL = ""
        For iPerid = Me.BegPeriod To Me.EndPeriod
            If sSQL <> "" Then
                sSQL = sSQL & " Union all"
            End If
            ' The date is built without zero padding, so month 4, day 7 gives year-4-7.
            sSQL = sSQL & " SELECT NULL AS Expr1, CONVERT(varchar(4), MyYear) + '-' + CONVERT(varchar(2),"
            sSQL = sSQL & " MyMonth) + '-' + CONVERT(varchar(2), MyDay) AS Expr2, MyMonth, VoucherType,"
            sSQL = sSQL & " VoucherNo, 0 AS Expr3,"
            sSQL = sSQL & " Code1"
            sSQL = sSQL & " + CASE WHEN Code2 <> '**' THEN '-' + Code2 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code3 <> '**' THEN '-' + Code3 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code4 <> '**' THEN '-' + Code4 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code5 <> '**' THEN '-' + Code5 ELSE '' END"
            sSQL = sSQL & " + CASE WHEN Code6 <> '**' THEN '-' + Code6 ELSE '' END AS Expr4, Summary,"
            ' Aspect 0 puts MyMoney in Expr5 and Aspect 15 puts it in Expr6; rows with any other
            ' Aspect carry 0 in both.
            sSQL = sSQL & " CASE WHEN Aspect = 0 THEN MyMoney ELSE 0 END AS Expr5,"
            sSQL = sSQL & " CASE WHEN Aspect = 15 THEN MyMoney ELSE 0 END AS Expr6, 0 AS Expr7,"
            sSQL = sSQL & " 0 AS Expr8, '' AS Expr9"
            sSQL = sSQL & " From Voucher" & Strings.Format(iPerid, "00")
            sSQL = sSQL & " Where MyYear = " & Me.CurYear
        Next
        ' The ORDER BY follows the last SELECT and sorts the combined union by month, voucher type
        ' and voucher number.
        If sSQL <> "" Then
            sSQL = sSQL & " ORDER BY MyMonth, VoucherType, VoucherNo"
        End If
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                 Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, bAppend:=False, iProjectCount:=Me.iMaxProjectCount, sProjSplitKey:="") Then Exit Function

        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()

        bRet = True

        Return bRet

    End Function

    ''' <summary>
    ''' True when file type i is in the selected list. Val turns the enum into a Double, and
    ''' ArrayList.Contains compares with Equals, so it matches only when mArrExportFileType holds
    ''' Double values.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Delegates to DBExpand.xSQL_IsNull with the current m_DataBaseType, using 0 as the default
    ''' value unless another is given.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return CommLib.DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
