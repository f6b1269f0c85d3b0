' Finds an installed desktop accounting program, lists its account sets and exports one or more of
' them into intermediate files. The account sets come from two sources. One is the per-user
' registry settings it wrote. The other is a scan of the SQL Server databases for those holding a
' user table named ini. A set is chosen in TVItems, either by selecting a node (OnLoadTreeItem) or
' by checking nodes (OnTranProc, through GetNode and iniTranPar). Either way the form builds
' m_sConn for that database and points the shared mFormInfo.MyP8Client at it, and all later
' queries run on that client. OnMyTranProc then runs the selected exports in a fixed order and
' stops at the first failure or cancellation.
Imports System.Resources
Imports System.IO
Imports SysProg
Imports CommLib
Imports SysProg.clsDS
Imports CommLib.clsComm
Imports P8Form.frmP8Form
Imports CommLib.ModDate

''' <summary>
''' Export state is kept in fields so that the per-file export functions can share it. This covers
''' the year, the period range, the progress object and the client-column count.
''' </summary>
Public Class AccountLoaderForm

    ''' <summary>
    ''' The form settings passed to the base class also own MyP8Client, the one query client used
    ''' for every lookup and export. Each query either sets ConnectionString itself or relies on the
    ''' last value set.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from module-level values and are refreshed at the start of each export run
    ''' in OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server and is replaced by mFormInfo.eDataBaseType in OnLoadTree. It is written
    ''' into each DBType cell and used by N2Z.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the account, balance and voucher exports; OnMyTranProc and OnTranProjectType set
    ''' it to 1.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string for the currently selected account database. It is set by OnLoadTreeItem
    ''' and iniTranPar, and read by fn_Option and OnLoadPeriod.
    ''' </summary>
    Private m_sConn As String

    Private BegDate As String
    Private EndDate As String

    Private mDBName As String = ""
    Private BZ As String = ""
    Private wsFile As String = ""
    Private mSystemPath As String
    Private sID As String = ""
    Private BeginUseDate As String = ""

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' The base class is called once with Nothing and then with the configured settings. Those
    ''' settings declare database collection, the finance export as the only export kind, and SQL
    ''' Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As P8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Looks up an uninstall entry matching the wildcard name and takes its install folder from the
    ''' text after "-n ". The entry counts only if the program's executable exists there, so the
    ''' returned list holds either one Hashtable or none. The Hashtable's sName is the entry's
    ''' registry DisplayName and its sPara is the folder, which is also stored as AcctFile and shown
    ''' in cobServer.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim iHash As Hashtable = New Hashtable
        Dim iArr As New ArrayList
        Dim sPath As String = ""
        Dim sName As String = ""

        sName = CommLib.clsComm.xGetUninstall("鹏程账务*")
        If sName <> "" Then
            sPath = CommLib.clsComm.xGetUninstallPath(sName, "-n ")
            If File.Exists(sPath & "\PC_GLS.exe") Then
                sName = clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))
                mFormInfo.AcctFile = sPath
                cobServer.Text = sPath
                iHash.Add("sName", sName)
                iHash.Add("sPara", sPath)
                iArr.Add(iHash)
            End If
        End If
        Return iArr
    End Function

    ''' <summary>
    ''' Records the local machine's host name as the account server and returns True. If anything
    ''' raises an error, it returns False instead.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim bln As Boolean = False

        Dim mServer As String = System.Net.Dns.GetHostName
        mFormInfo.AcctServer = mServer

        Return True
L0:
        Return bln
    End Function

    ''' <summary>
    ''' Builds the account-set table from the program's per-user registry settings. SETS gives the
    ''' count, and for each index n the values SETn, DATABASEn, SERVERn, PATHn and TYPEn fill one
    ''' row. If the count is zero or not numeric, the empty, column-less dt is returned.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim lCount As Integer
        Dim lValue As Long
        Dim nTable As DataTable
        Dim dt As New DataTable
        Dim dr As DataRow

        OnLoadAcct = dt

        lValue = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "SETS", "")), clsComm.iDataFormat.iInteger)
        If lValue = 0 Then
            Exit Function
        End If

        nTable = New DataTable
        nTable.TableName = "AcctData"
        nTable.Columns.Add("ZtBh")
        nTable.Columns.Add("ZtName")
        nTable.Columns.Add("Database")
        nTable.Columns.Add("ServerName")
        nTable.Columns.Add("DBType")
        nTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        nTable.Columns.Add("DispName")
        nTable.Columns.Add("PATH")
        nTable.Columns.Add("TYPE")


        ' The registry keys are read with the 1-based index lCount, while the number shown is
        ' lCount + 1. For example, index 1 reads SET1 but gets ZtBh "002".
        For lCount = 1 To lValue
            dr = nTable.NewRow
            dr("ZtBh") = Format(lCount + 1, "000")
            dr("ZtName") = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "SET" & lCount, "")))
            dr("Database") = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "DATABASE" & lCount, "")))
            dr("ServerName") = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "SERVER" & lCount, "")))
            dr("DBType") = m_DataBaseType
            ' Column 5 is the text OnLoadTree puts on each node. The part after "|" is later taken
            ' as the company name by iniTranPar.
            dr("DispName") = Format(lCount + 1, "000") & "|" & xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "SET" & lCount, "")))
            dr("PATH") = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "PATH" & lCount, "")))
            dr("TYPE") = xFormat(OnlyText(CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\VB and VBA Program Settings\Pc Run Parameter\GLS_SETS", "TYPE" & lCount, "")))
            nTable.Rows.Add(dr)
        Next
        Return nTable
L0:
        ' On any error the message is shown and the empty dt is returned, so the tree stays empty.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function

    ''' <summary>
    ''' Lists account sets straight from the server in two queries. The first, run against master,
    ''' lists the non-system databases. The second is one UNION ALL query with one branch per
    ''' database. Each branch returns a row only when that database has a user table named ini, so
    ''' only databases with that table become account sets. When either query finds nothing, a
    ''' message is shown and Nothing is returned.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim lCount As Integer
        Dim nTable As DataTable
        Dim dr As DataRow
        Dim ds As DataTable = Nothing
        Dim ds2 As DataTable = Nothing
        Dim ds3 As DataTable = Nothing

        OnLoadAcctMore = ds

        Dim mConString As String
        ' bolConWithServer picks the server named in cobServer. Otherwise the connection is built
        ' from the separate IP, instance and port boxes.
        If bolConWithServer Then
            mConString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            mConString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        Dim mComString As String = ""

        mComString = " Select name "
        mComString += " from sysdatabases "
        ' Names are upper-cased before the comparison, so the exclusion list matches regardless of
        ' case.
        mComString += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        mComString += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = mConString
        mFormInfo.MyP8Client.CommandText = mComString
        ds2 = mFormInfo.MyP8Client.GetDataTable
        mComString = ""

        If IsNothing(ds2) OrElse ds2.Rows.Count = 0 Then
            MsgBox("鹏程账务V6财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For lCount = 0 To ds2.Rows.Count - 1
            If mComString <> "" Then mComString += " Union All "
            ' The database name is used as a string literal through SqlText and, further down, as
            ' a bracketed identifier with "]" doubled. Both are needed because names can contain
            ' quotes or brackets.
            mComString &= " select '" & SqlText(xFormat(ds2.Rows(lCount).Item(0))) & "' n1"
            mComString &= ",'" & SqlText(xFormat(ds2.Rows(lCount).Item(0))) & "' n2"
            mComString &= ",'" & SqlText(xFormat(ds2.Rows(lCount).Item(0))) & "' n3"
            mComString &= ",'SQLSERVER' n4"
            ' Columns n5 to n7 come from mFormInfo, not from the server entered in the form. The
            ' row's ServerName is read from n5, which is item 4.
            mComString &= ",'" & SqlText(mFormInfo.AcctServer) & "' n5"
            mComString &= ",'" & SqlText(mFormInfo.AcctUid) & "' n6"
            mComString &= ",'" & SqlText(mFormInfo.AcctPwd) & "' n7"
            mComString &= " from [" & Replace(CStr(xFormat(ds2.Rows(lCount).Item(0))), "]", "]]") & "].dbo.sysobjects "
            mComString += " where name = 'ini' and type ='U'"
        Next

        mFormInfo.MyP8Client.ConnectionString = mConString
        mFormInfo.MyP8Client.CommandText = mComString
        ds = mFormInfo.MyP8Client.GetDataTable
        nTable = New DataTable
        nTable.TableName = "AcctData"
        nTable.Columns.Add("ZtBh")
        nTable.Columns.Add("ZtName")
        nTable.Columns.Add("Database")
        nTable.Columns.Add("ServerName")
        nTable.Columns.Add("DBType")
        nTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        nTable.Columns.Add("DispName")
        nTable.Columns.Add("PATH")
        nTable.Columns.Add("TYPE")

        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            MsgBox("鹏程账务V6财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' ZtBh follows the row's position in the result, and rows with an empty name are skipped.
        ' The numbers can therefore have gaps, but they stay in database-name order.
        For lCount = 0 To ds.Rows.Count - 1
            If xFormat(ds.Rows(lCount).Item(0)) <> "" Then
                dr = nTable.NewRow
                dr("ZtBh") = Format(lCount + 1, "000")
                dr("ZtName") = xFormat(ds.Rows(lCount).Item(0))
                dr("Database") = xFormat(ds.Rows(lCount).Item(0))
                dr("ServerName") = xFormat(ds.Rows(lCount).Item(4))
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format(lCount + 1, "000") & "|" & xFormat(ds.Rows(lCount).Item(0))
                dr("PATH") = ""
                dr("TYPE") = ""
                nTable.Rows.Add(dr)
            End If
        Next
        Return nTable
L0:
        ' The error path returns ds. That is Nothing if the failure came before the second query
        ' ran.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return ds
    End Function

    ''' <summary>
    ''' The start and end years are the first four characters of the start and end period values in
    ''' the ini table. A value starting "2023" gives 2023. The base is reset with 0, 0 first, and on
    ''' error a message is shown and the function returns False.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim iBeg As Integer
        Dim iEnd As Integer

        On Error GoTo L0

        iBeg = xFormat(Strings.Left(fn_Option("会计期间", "开账期间"), 4), clsComm.iDataFormat.iInteger)
        iEnd = xFormat(Strings.Left(fn_Option("会计期间", "结束期间"), 4), clsComm.iDataFormat.iInteger)

        MyBase.OnLoadYear(iBeg, iEnd)

        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the accounting months of mFormInfo.iBegYear from the session table and hands them to
    ''' the base class. If there are none, the list stays empty after the message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String = ""
        Dim mData As DataTable = Nothing
        Dim vPeriod As New ArrayList
        Dim lCount As Integer

        CurYear = mFormInfo.iBegYear

        sSQL = "select acc_month"
        sSQL &= ",star_date"
        sSQL &= ",stop_date"
        sSQL += " from session"
        sSQL &= " where acc_year ='" & CurYear & "'"
        ' Only in the year the books were opened, months before the opening month are dropped.
        ' This uses the last two characters of the start period, so a start value ending "04" in
        ' that year keeps months '04' and later.
        If CurYear = xFormat(Strings.Left(fn_Option("会计期间", "开账期间"), 4), clsComm.iDataFormat.iInteger, , 0) Then
            sSQL &= " and acc_month >='" & Strings.Right(xFormat(fn_Option("会计期间", "开账期间"), clsComm.iDataFormat.iString), 2) & "'"
        End If
        sSQL &= " order by 1"

        ' This runs on the selected set's m_sConn, so a set must have been chosen first.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(mData) OrElse mData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For lCount = 0 To mData.Rows.Count - 1
                vPeriod.Add(mData.Rows(lCount).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(vPeriod)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from whichever loader m_eLoadType selects. Any other load type leaves dt
    ''' as Nothing and exits.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing

        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If

        Dim tmpNode As TreeNode
        Dim lCount As Integer
        ' A loader that returned Nothing has already shown its message.
        If IsNothing(dt) Then Exit Sub
        For lCount = 0 To dt.Rows.Count - 1
            ' Both loaders add their columns in the same order, so index 5 is always DispName. The
            ' node's Tag keeps the whole row for later selection and export.
            tmpNode = TVItems.Nodes.Add(dt.Rows(lCount)(5))
            tmpNode.Tag = dt.Rows(lCount)

        Next

        TVItems.ExpandAll()

        ' The first account is selected after the tree is filled.
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. Column 2 of the row is the database name, from
    ''' which m_sConn is built. The customer name comes from the set's ini table, or from the node
    ''' text when that option is empty. Years are loaded before periods because OnLoadPeriod reads
    ''' mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim mComString As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' fn_Option runs a query on the freshly set connection; this branch calls it twice.
            If fn_Option("单位信息", "名称") <> "" Then
                txtCustName.Text = fn_Option("单位信息", "名称")
            Else
                txtCustName.Text = e.Text
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf whose Tag is a DataRow is handed to
    ''' iniTranPar, and every other node is searched. The parameter is untyped so that both the
    ''' TreeView and its TreeNodes, which each expose Nodes, can be passed. The return value is not
    ''' used by callers.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim m As System.Windows.Forms.TreeNode

        For Each m In e.Nodes
            If m.Checked AndAlso m.Nodes.Count = 0 AndAlso m.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(m)
            Else
                GetNode(m)
            End If
        Next

    End Function

    ''' <summary>
    ''' Makes the checked node the current set: vAcct, mDBName, sCompanyName and m_sConn are set
    ''' before the base batch step runs. The company name is the text after "|", so "003|Sales"
    ''' gives "Sales"; text without "|" is used whole.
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
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if OnCheckInput fails. Otherwise it creates a single-bar progress object, shares it
    ''' through mFormInfo.TranPgr and sizes it from clsProStep. It then walks the tree so that each
    ''' checked set is queued, and finally tells the base class the batch is complete.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim RS As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(RS.OnGetSetp)
        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs the export for one set. The year and period range are refreshed from module values and
    ''' the definition file is written, with the period count taken as EndPeriod - BegPeriod + 1
    ''' (periods 1 to 12 give 12). The selected exports then run in order. Any False return or
    ''' cancellation exits before OnExportOK, leaving the function False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' The account, balance and voucher exports pass iMaxProjectCount on. Their queries carry
        ' one client column, so it is 1 even when the type export is not selected.
        iMaxProjectCount = 1
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' AndAlso means an unselected file type is skipped without running its query. A
            ' selected one that fails ends the whole run.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports every month of CurYear, with its start and stop dates. Unlike OnLoadPeriod, this
    ''' does not drop months before the opening month.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        sSQL = "select acc_month"
        sSQL &= ",star_date"
        sSQL &= ",stop_date"
        sSQL += " from session"
        sSQL &= " where acc_year ='" & CurYear & "'"
        sSQL &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If
        ' Cancellation is checked after each export. Returning False here stops the remaining
        ' exports in OnMyTranProc.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function


    ''' <summary>
    ''' A fixed one-row query with no FROM clause gives a single auxiliary type whose code is 'W'.
    ''' The client and account exports reuse 'W' to point to this type.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 1

        sSQL = " SELECT distinct 'W'"
        sSQL &= ",'往来核算'"
        sSQL &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        ' One row per client under type 'W'. The last three columns are constants, so every client
        ' gets the same values there.
        sSQL = "select 'W',client_code,client_name,'',1,1"
        sSQL += " from client"
        sSQL += " order by 1,2"
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT ac_code"
        sSQL &= ",ac_name"
        sSQL &= ",left(ac_code,1)"
        ' Balance direction is 1 for debit and -1 for credit when ac_drcr is D or C. Otherwise it
        ' depends on the first code digit: '1' or '4' gives 1 and anything else -1. For example,
        ' "4101" with no flag gives 1 and "2202" gives -1.
        sSQL += ",case when ac_drcr='D' then 1 when ac_drcr='C' then -1 else case when left(ac_code,1) ='1' or left(ac_code,1) ='4' then 1 else -1 end end"
        sSQL += ",clientyn"
        sSQL &= ",'W'"
        sSQL &= " FROM ac_chart"
        sSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSQL = ""
        ' OnIsZZGLBal picks between two modes. The first writes one balance set per period with
        ' the month's movements. The second writes a single opening balance that also has
        ' per-client rows.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query per period. Periods 3 to 5 give three queries, each using months before
            ' and equal to '03', '04' and '05'.
            For I As Integer = BegPeriod To EndPeriod
                sSQL = " select a.ac_code,"
                sSQL &= I
                ' Amounts and quantities are signed by the same direction rule as the account
                ' export, so credit-natured accounts come out positive.
                sSQL &= " ,sum(b.famt * case when a.ac_drcr='D' then 1 when a.ac_drcr='C' then -1 else case when left(a.ac_code,1) ='1' or left(a.ac_code,1) ='4' then 1 else -1 end end)"
                sSQL &= " ,sum(b.fqty * case when a.ac_drcr='D' then 1 when a.ac_drcr='C' then -1 else case when left(a.ac_code,1) ='1' or left(a.ac_code,1) ='4' then 1 else -1 end end)"
                sSQL &= " ,sum(b.ljjfje)"
                sSQL &= " ,sum(b.ljdfje)"
                sSQL &= " ,sum(b.ljjfsl)"
                sSQL &= " ,sum(b.ljdfsl)"
                sSQL &= vbCrLf & " from (" & vbCrLf
                sSQL &= " SELECT p.ac_id"
                sSQL &= ",sum(b.s_dr-b.s_cr) as famt"
                sSQL &= ",0 as ljjfje"
                sSQL &= ",0 as ljdfje"
                sSQL &= ",0 as fqty"
                sSQL &= " ,0 as ljjfsl"
                sSQL &= " ,0 as ljdfsl"
                sSQL &= " FROM ac_chart p"
                ' This prefix self-join rolls each account's figures up to every ancestor code.
                ' Parent "1001" matches both "1001" and "100101", so a parent's row includes its
                ' children.
                sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
                sSQL &= " inner join balan_m b on b.ac_id = a.ac_id"
                sSQL &= " Where b.acc_year= '" & CurYear & "'"
                sSQL &= " and b.acc_month < '" & Format(I, "00") & "'"
                sSQL &= " and b.acc_post='1'"
                sSQL &= " group by p.ac_id"
                sSQL &= vbCrLf & " union all " & vbCrLf
                sSQL &= " SELECT p.ac_id"
                sSQL &= ",0 as famt"
                ' UNION ALL matches columns by position. This branch's third and fourth values
                ' therefore land in the derived table's ljjfje and ljdfje columns.
                sSQL &= ",sum(b.s_cr) as ljjfje"
                sSQL &= ",sum(b.s_dr) as ljjfje"
                sSQL &= ",0 as fqty"
                sSQL &= " ,0 as ljjfsl"
                sSQL &= " ,0 as ljdfsl"
                sSQL &= " FROM ac_chart p"
                sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
                sSQL &= " inner join balan_m b on b.ac_id = a.ac_id"
                sSQL &= " Where b.acc_year= '" & CurYear & "'"
                sSQL &= " and b.acc_month = '" & Format(I, "00") & "'"
                sSQL &= " and b.acc_post='1'"
                sSQL &= " group by p.ac_id"
                sSQL &= vbCrLf & " union all " & vbCrLf
                sSQL &= " SELECT p.ac_id"
                sSQL &= ",0 as famt"
                sSQL &= ",0 as ljjfje"
                sSQL &= ",0 as ljdfje"
                sSQL &= ",sum(b.o_dr-b.o_cr) as fqty"
                sSQL &= " ,0 as ljjfsl"
                sSQL &= " ,0 as ljdfsl"
                sSQL &= " FROM ac_chart p"
                sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
                sSQL &= " inner join balan_q b on b.ac_id = a.ac_id"
                sSQL &= " Where b.acc_year= '" & CurYear & "'"
                sSQL &= " and b.acc_month < '" & Format(I, "00") & "'"
                sSQL &= " and b.acc_post='1'"
                sSQL &= " group by p.ac_id"
                sSQL &= vbCrLf & " union all " & vbCrLf
                sSQL &= " SELECT p.ac_id"
                sSQL &= ",0 as famt"
                sSQL &= ",0 as ljjfje"
                sSQL &= ",0 as ljdfje"
                sSQL &= ",0 as fqty"
                sSQL &= " ,sum(b.o_cr) as ljjfsl"
                sSQL &= " ,sum(b.o_dr) as ljdfsl"
                sSQL &= " FROM ac_chart p"
                sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
                sSQL &= " inner join balan_q b on b.ac_id = a.ac_id"
                sSQL &= " Where b.acc_year= '" & CurYear & "'"
                sSQL &= " and b.acc_month = '" & Format(I, "00") & "'"
                sSQL &= " and b.acc_post='1'"
                sSQL &= " group by p.ac_id"
                sSQL &= vbCrLf & " ) b"
                sSQL &= " inner join ac_chart a on a.ac_id=b.ac_id"
                sSQL &= vbCrLf & " group by a.ac_code"
                sSQL &= vbCrLf & " ORDER BY 1, 2"

                ' False is passed for the first period and True for each later one, so only the
                ' first call is told it is not continuing an earlier write.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, I > BegPeriod) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function

            Next
            ' Progress moves one step for the whole period loop, not once per period.
            pAvi.xAddStep()
        Else
            ' Opening balances before BegPeriod come from four branches. The amount and quantity
            ' branches rolled up by prefix carry a NULL client. The per-client branches take
            ' balan_m and balan_q rows directly, with no roll-up. As a result, an account with
            ' clients A and B gives one NULL-client total row plus one row for each client.
            sSQL = " select a.ac_code"
            sSQL &= " ,(select client_code from client where client_id = b.client_id)"
            sSQL &= " ,sum(b.famt * case when a.ac_drcr='D' then 1 when a.ac_drcr='C' then -1 else case when left(a.ac_code,1) ='1' or left(a.ac_code,1) ='4' then 1 else -1 end end)"
            sSQL &= " ,sum(b.fqty * case when a.ac_drcr='D' then 1 when a.ac_drcr='C' then -1 else case when left(a.ac_code,1) ='1' or left(a.ac_code,1) ='4' then 1 else -1 end end)"
            sSQL &= vbCrLf & " from (" & vbCrLf
            sSQL &= " SELECT p.ac_id"
            sSQL &= ",NULL client_id"
            sSQL &= ",sum(b.s_dr-b.s_cr) famt"
            sSQL &= ",0 fqty"
            sSQL &= " FROM ac_chart p"
            sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
            sSQL &= " inner join balan_m b on b.ac_id = a.ac_id"
            sSQL &= " Where b.acc_year= '" & CurYear & "'"
            ' With BegPeriod 1 the filter is months < '01', which matches no months of the year.
            sSQL &= " and b.acc_month < '" & Format(BegPeriod, "00") & "'"
            sSQL &= " and b.acc_post='1'"
            sSQL &= " group by p.ac_id"

            sSQL &= vbCrLf & " union all " & vbCrLf

            sSQL &= " SELECT p.ac_id"
            sSQL &= ",NULL"
            sSQL &= ",0"
            sSQL &= ",sum(b.o_dr-b.o_cr)"
            sSQL &= " FROM ac_chart p"
            sSQL &= " inner join ac_chart a on left(a.ac_code, len(p.ac_code))=p.ac_code"
            sSQL &= " inner join balan_q b on b.ac_id = a.ac_id"
            sSQL &= " Where b.acc_year= '" & CurYear & "'"
            sSQL &= " and b.acc_month < '" & Format(BegPeriod, "00") & "'"
            sSQL &= " and b.acc_post='1'"
            sSQL &= " group by p.ac_id"
            sSQL &= vbCrLf & " union all " & vbCrLf

            sSQL &= " SELECT b.ac_id"
            sSQL &= ",b.client_id"
            sSQL &= ",sum(b.s_dr-b.s_cr)"
            sSQL &= ",0"
            sSQL &= " FROM balan_m b "
            sSQL &= " Where b.acc_year= '" & CurYear & "'"
            sSQL &= " and b.acc_month < '" & Format(BegPeriod, "00") & "'"
            sSQL &= " and b.acc_post='1'"
            ' Rows with an empty client id go only into the NULL-client totals, so they are not
            ' split out per client.
            sSQL &= " and b.client_id <>''"
            sSQL &= " group by b.ac_id,b.client_id"

            sSQL &= vbCrLf & " union all " & vbCrLf

            sSQL &= " SELECT b.ac_id"
            sSQL &= ",b.client_id"
            sSQL &= ",0"
            sSQL &= ",sum(b.o_dr-b.o_cr)"
            sSQL &= " FROM balan_q b"
            sSQL &= " Where b.acc_year= '" & CurYear & "'"
            sSQL &= " and b.acc_month < '" & Format(BegPeriod, "00") & "'"
            sSQL &= " and b.acc_post='1'"
            sSQL &= " and b.client_id <>''"
            sSQL &= " group by b.ac_id,b.client_id"

            sSQL &= vbCrLf & " ) b"
            sSQL &= " inner join ac_chart a on a.ac_id=b.ac_id"
            sSQL &= vbCrLf & " group by a.ac_code,b.client_id"
            sSQL &= vbCrLf & " ORDER BY 1, 2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            ' Each mode adds one progress step.
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines in the period range. drcr splits each amount and quantity into
    ''' separate debit and credit columns. The left join keeps lines with no client as NULL, while
    ''' the inner join drops lines whose account is not in ac_chart. The first and last columns are
    ''' constants.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL &= ",v.vo_date"
        sSQL &= ",v.acc_month"
        sSQL &= ",v.vo_type"
        sSQL &= ",v.vo_tyno"
        sSQL &= ",v.vo_bills"
        sSQL += ",a.ac_code"
        sSQL += ",c.client_code"
        sSQL += ",v.brief"
        sSQL &= ",case when v.drcr='D' then v.sta_amt else 0 end"
        sSQL &= ",case when v.drcr='C' then v.sta_amt else 0 end"
        sSQL &= ",case when v.drcr='D' then v.quant else 0 end"
        sSQL &= ",case when v.drcr='C' then v.quant else 0 end"
        sSQL &= ",''"
        sSQL &= " FROM vouch v"
        sSQL &= " inner join ac_chart a on a.ac_id=v.ac_id"
        sSQL &= " left join client c on c.client_id=v.client_id"
        sSQL &= " Where v.acc_year = '" & CurYear & "'"
        ' Both bounds are two-digit strings, so a range of 3 to 5 compares acc_month between '03'
        ' and '05'.
        sSQL &= " and v.acc_month Between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' line_no keeps each voucher's lines in their original order within month, type and
        ' number.
        sSQL &= " Order by v.acc_month,v.vo_type,v.vo_tyno,v.line_no"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the file type is in the list of export files chosen for this run.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads one setting from the set's ini table, matched by section ini_t and name ini_n, and
    ''' returns the first row's ini_v or "" when there is none. It also sets MyP8Client to m_sConn,
    ''' so later queries run on the selected set.
    ''' </summary>
    Private Function fn_Option(ByVal sType As String, ByVal sName As String) As String
        Dim sSQL As String = "select ini_v"
        sSQL &= " from ini"
        sSQL &= " where ini_t ='" & SqlText(sType) & "'"
        sSQL &= " and ini_n ='" & SqlText(sName) & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Return ""
        Else
            Return dt.Rows(0).Item(0)
        End If
    End Function

    ''' <summary>
    ''' Wraps a field in the database type's null-replacement expression, with "0" as the default.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal, turning it's into
    ''' it''s.
    ''' </summary>
    Private Function SqlText(ByVal vValue As Object) As String
        Return Replace(CStr(vValue), "'", "''")
    End Function
End Class
