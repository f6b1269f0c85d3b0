' Lists the accounting sets found on a SQL Server and exports a chosen set's periods, accounts,
' balances and vouchers through the shared export class. Account loading (single or
' multi-database) fills the tree, with each node's Tag holding a DataRow. Selecting a node builds
' m_sConn and sets sID, and every later query depends on both: fn_TBName prefixes sID to each
' table name. Export runs OnTranProc, then GetNode, which calls iniTranPar for each checked
' account, and then the base batch, which calls OnMyTranProc to run the steps in a fixed order.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand


Partial Public Class frmAc990SQL


    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the currently selected account, in the AcctData layout: column 0 is the set id,
    ''' column 2 is the database name and column 5 is the display text.
    ''' </summary>
    Dim vAcct As DataRow

    Dim pAvi As CommLib.clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These initializers read the shared values only once, when the form is built; OnMyTranProc
    ''' copies them again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer   'SqlServer
    Dim iExportInfo As ArrayList = mArrExportInfo '数据类型
    Dim iMaxProjectCount As Integer '项目核算最大级数


    Dim vItem As DataTable
    Dim sItemValue As String
    ''' <summary>
    ''' Connection string for the selected account's database, rebuilt whenever a node is selected
    ''' or exported; the year, period and export queries all run on it.
    ''' </summary>
    Dim m_sConn As String

    Dim BegDate$
    Dim EndDate$
    Dim mDBName As String = ""
    ''' <summary>
    ''' Set id taken from the selected row; fn_TBName puts it in front of every table name, so it
    ''' must be set before any query runs.
    ''' </summary>
    Dim sID As String = ""

#Region "窗体初始化信息"
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: first with Nothing, then again with mFormInfo once the
        ' collection type, the export kinds and the SQL Server database type are set, so only the
        ' financial export and SQL Server are offered.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase


        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}


        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' Adds one candidate only when the registry setting read by GetSetting holds a server
        ' name; otherwise the returned list is empty.
        Dim cHash As New Hashtable
        Dim arr As New ArrayList
        Dim tmp As String
        tmp = ""
        tmp = GetSetting("AC990ZW", "Client", "ServerName", "")
        If tmp <> "" Then
            cHash.Add("sName", "AC990/9x@(SQLServer)")
            cHash.Add("sPara", tmp)
            arr.Add(cHash)
        End If
        Return arr
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo LError
        OnAutoSearch = False
        ' StartPara carries the server name found by OnP8Search; the login and password come from
        ' the same registry section, and they default to empty strings when missing.
        If StartPara <> "" Then
            mFormInfo.AcctServer = StartPara
            mFormInfo.AcctUid = GetSetting("AC990ZW", "Client", "Login", "")
            mFormInfo.AcctPwd = GetSetting("AC990ZW", "Client", "Password", "")
            OnAutoSearch = True
        End If
LError:
    End Function

    Public Function OnLoadAcct() As DataTable
        On Error GoTo LError
        Dim DT As New DataTable
        OnLoadAcct = DT
        Dim mConn As String
        ' bolConWithServer chooses how the server is addressed: by the server combo text alone, or
        ' by IP, instance and port.
        If bolConWithServer = True Then
            mConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "AC990ZW", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            mConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "AC990ZW", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        Dim csSql As String
        ' ZTMC is selected twice so that column 3 can feed the display text; column 2 is a blank
        ' placeholder that keeps the column positions in step with the multi-database query.
        csSql = "select ZTID,ZTMC,'',ZTMC"
        csSql = csSql & " from ZTXX order by ZTID"
        mFormInfo.MyP8Client.ConnectionString = mConn
        mFormInfo.MyP8Client.CommandText = csSql
        DT = mFormInfo.MyP8Client.GetDataTable
        Dim dtAcct As New DataTable
        dtAcct.TableName = "AcctData"

#Region "定义类"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        dtAcct.Columns.Add("DispName")
#End Region

        ' With no rows, the empty table created above is returned after the message, so the caller
        ' gets a table with no rows rather than Nothing.
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            MsgBox("无Ac990财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        Dim RSTItem As DataRow
        For i = 0 To (DT.Rows.Count - 1)
            ' Rows with a blank id are skipped. Every kept row points at the same fixed database,
            ' and its display text is id|name, for example "01|Main".
            If xFormat(DT.Rows(i)(0)) <> "" Then
                RSTItem = dtAcct.NewRow
                RSTItem("ZtBh") = xFormat(DT.Rows(i)(0))
                RSTItem("ZtName") = xFormat(DT.Rows(i)(1))
                RSTItem("Database") = "AC990ZW"
                RSTItem("ServerName") = cobServer.Text
                RSTItem("DBType") = m_DataBaseType
                RSTItem("DispName") = xFormat(DT.Rows(i)(0)) & "|" & xFormat(DT.Rows(i)(3))
                dtAcct.Rows.Add(RSTItem)


            End If
        Next

        Return dtAcct
LError:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo LError
        OnLoadAcctMore = Nothing

        Dim dtData As DataTable = Nothing
        Dim dtDB As DataTable = Nothing
        Dim dtZT As DataTable = Nothing

        Dim mConn As String
        If bolConWithServer = True Then
            mConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            mConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        Dim csSql As String
        csSql = ""
        ' Lists the user databases on the server; the filter compares upper-cased names so that
        ' system and sample databases are left out whatever their case.
        csSql = " Select name "
        csSql = csSql & " from sysdatabases "
        csSql = csSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        csSql = csSql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = mConn
        mFormInfo.MyP8Client.CommandText = csSql
        dtDB = mFormInfo.MyP8Client.GetDataTable

        csSql = ""
        If IsNothing(dtDB) OrElse dtDB.Rows.Count = 0 Then
            MsgBox("无Ac990帐套!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        ' Builds one probe per database and joins them with UNION ALL; each probe returns the
        ' database name only if that database has a user table called ZTXX. Quotes are doubled for
        ' the string literal and ] is doubled for the bracketed name, so a database named a]b is
        ' written [a]]b].
        For i = 0 To (dtDB.Rows.Count - 1)
            If csSql <> "" Then csSql = csSql & vbCrLf & " union all "
            csSql = csSql & " select '" & Replace(xFormat(dtDB.Rows(i)(0)), "'", "''") & "' n1"
            csSql = csSql & " from [" & Replace(xFormat(dtDB.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            csSql = csSql & " where upper(name) ='ZTXX' and type ='U'"
        Next
        If csSql <> "" Then csSql = csSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = mConn
        mFormInfo.MyP8Client.CommandText = csSql
        dtZT = mFormInfo.MyP8Client.GetDataTable


        csSql = ""
        If IsNothing(dtZT) OrElse dtZT.Rows.Count = 0 Then
            MsgBox("无Ac990帐套!", MsgBoxStyle.Information)
            Exit Function
        End If
        ' Reads ZTXX from each database that passed the probe. Column 1 becomes dbname|ZTMC and
        ' column 2 is the database name, which later becomes the account's connection target.
        For i = 0 To (dtZT.Rows.Count - 1)
            If csSql <> "" Then csSql = csSql & vbCrLf & "union all" & vbCrLf
            csSql = csSql & "select ZTID"
            csSql = csSql & ",'" & Replace(xFormat(dtZT.Rows(i)(0)), "'", "''") & "|' + ZTMC"
            csSql = csSql & ",'" & Replace(xFormat(dtZT.Rows(i)(0)), "'", "''") & "'"
            csSql = csSql & ",ZTMC"
            csSql = csSql & " from [" & Replace(xFormat(dtZT.Rows(i)(0)), "]", "]]") & "].dbo.ZTXX"
        Next
        If csSql <> "" Then csSql = csSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = mConn
        mFormInfo.MyP8Client.CommandText = csSql
        dtData = mFormInfo.MyP8Client.GetDataTable

        Dim j As Integer
        Dim RSTItem As DataRow
        Dim dtAcct As New DataTable
        dtAcct.TableName = "AcctData"
#Region "定义类"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        dtAcct.Columns.Add("DispName")
#End Region
        If IsNothing(dtData) OrElse dtData.Rows.Count = 0 Then
            MsgBox("无Ac990帐套!", MsgBoxStyle.Information)
            Exit Function
        End If
        ' Unlike the single-database list, the Database column holds each row's own database name,
        ' so selecting a row connects to that database.
        For j = 0 To (dtData.Rows.Count - 1)

            If xFormat(dtData.Rows(j)(0)) <> "" Then
                RSTItem = dtAcct.NewRow
                RSTItem("ZtBh") = xFormat(dtData.Rows(j)(0))
                RSTItem("ZtName") = xFormat(dtData.Rows(j)(1))
                RSTItem("Database") = xFormat(dtData.Rows(j)(2))
                RSTItem("ServerName") = cobServer.Text
                RSTItem("DBType") = m_DataBaseType
                RSTItem("DispName") = xFormat(dtData.Rows(j)(0)) & "|" & xFormat(dtData.Rows(j)(3))
                dtAcct.Rows.Add(RSTItem)
            End If
        Next

        Return dtAcct
LError:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

#End Region

#Region "sQL格式语句导出"

    ''' <summary>
    ''' Finds the range of years by selecting the distinct KJN values in ascending order; the first
    ''' row is the earliest and the last row is the latest, so rows 5, 6 and 7 give 5 and 7.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim i_Begin As Integer
        Dim i_End As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo LError
        Dim sSql As String = ""
        sSql = "select distinct KJN "
        sSql = sSql & " from " & fn_TBName("YE")
        sSql = sSql & " Order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' When no rows come back, both bounds stay 0 and the base receives (0, 0) after the
        ' message.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            i_Begin = dt.Rows(0)(0)
            i_End = dt.Rows(dt.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(i_Begin, i_End)
        Exit Function
LError:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

#End Region

#Region "加载期间信息"
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo LError
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim retArr As New ArrayList
        ' Periods are read for the year in mFormInfo.iBegYear, and the arrPeriod argument does not
        ' take part in the query.
        CurYear = mFormInfo.iBegYear
        sSql = "select KJY"
        sSql = sSql & " from " & fn_TBName("YE")
        sSql = sSql & " Where KJN = " & CurYear
        sSql = sSql & " Group By KJY"
        sSql = sSql & " Order By KJY"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            Dim i As Integer
            ' Each distinct KJY value of that year is added in ascending order; with no rows, the
            ' base still receives an empty list.
            For i = 0 To dt.Rows.Count - 1
                retArr.Add(dt.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(retArr)
        Exit Function
LError:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
#End Region

#Region "账套选择"
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo LError
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType '数据库类型
        TVItems.Nodes.Clear()
        Dim rs As DataTable = Nothing
        ' The load type decides which account source fills the tree; any other type leaves the
        ' tree empty.
        If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            rs = OnLoadAcct()               '加载账套
        ElseIf Me.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            rs = OnLoadAcctMore()
        Else
            Exit Sub
        End If
        If IsNothing(rs) Then Exit Sub

        Dim N As TreeNode
        Dim i As Integer
        For i = 0 To rs.Rows.Count - 1
            ' Column 5 is DispName; the whole DataRow goes into Tag so that later selection and
            ' export can read the database name and set id from it.
            N = TVItems.Nodes.Add(rs.Rows(i)(5))
            N.Tag = rs.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
' The normal path also runs into this label, so the message appears only when an error was
' actually raised.
LError:
        If Err.Number <> 0 Then
            MsgBox(Err.Description, MsgBoxStyle.Critical)
        End If
    End Sub

#End Region

#Region "账套信息切换一次"
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sMsg As String = ""
        ' Nodes whose Tag is not a DataRow are ignored, and the current connection and year and
        ' period lists stay as they were.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            mDBName = vAcct(2)
            sID = vAcct(0)
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                ' The connection must target the selected row's database before the two loaders
                ' run, because both of them query through m_sConn.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years are loaded before periods, and OnLoadPeriod reads its year from mFormInfo.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
#End Region

#Region "检查TREE已经被选择"
    Private Function GetNode(ByVal e) As Boolean
        Dim n As TreeNode
        ' Walks the tree depth-first. A checked leaf with a DataRow Tag starts an export of that
        ' account through iniTranPar; any other node is searched for such leaves among its
        ' children.
        For Each n In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        sID = vAcct(0)
        ' Takes the company name from the text after the first "|", so "01|Main" gives "Main";
        ' text without a pipe is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' The client and the shared fields must point at this account before MyBase.OnTranBatch
        ' runs, because the export steps read sID, m_sConn and mFormInfo.MyP8Client.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function
#End Region

#Region "执行导出过程"
    Public Overrides Function OnTranProc() As Boolean
        ' Input is validated before any progress window is created, and nothing is exported if
        ' validation fails.
        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pCls As New p8Form.clsProStep(Me)
        ' The progress bar gets its step count from clsProStep; each export step that finishes
        ' calls xAddStep once.
        pAvi.xSetProgressStep(pCls.OnGetSetp, 0)
        GetNode(TVItems)
        ' Runs only after GetNode has handed every checked account to the batch.
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Copies the shared year, period range, path and export kinds again, so that each account
        ' uses the values current at export time and not those from form construction.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the number of periods, EndPeriod - BegPeriod + 1, so a range of
        ' 1 to 12 gives 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' The steps run in a fixed order, and each one runs only if its file type is selected. Any
        ' failure leaves the function returning False at once, so OnExportOK runs only when all
        ' selected steps succeed.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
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
#End Region

#Region "导出核算期间"

    '2)核算期间+B:HSQJ
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever period range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

#End Region

#Region "导出核算类别数据"

    '3)核算类别+C:HSLB
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' Reset here because the account, balance and voucher exports later pass iMaxProjectCount
        ' to xExport_ToFile.
        iMaxProjectCount = 0
        ' An empty SQL string is passed for this file type; what gets written depends on
        ' xExport_ToFile.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

#End Region

#Region "导出核算信息数据"

    '4)核算信息+D:HSZD
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

#End Region

#Region "导出会计科目数据"
    '5)会计科目+E:KMXX
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT KMDM"
        sSQL = sSQL & ",KMMC"
        ' The third column is the first character of the account code, and the fourth turns JDFX
        ' into a sign: '0' gives 1 and any other value gives -1.
        sSQL = sSQL & ",LEFT(KMDM,1)"
        sSQL = sSQL & ",case when JDFX='0' then 1 else -1 end"
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM " & fn_TBName("YE")
        ' Accounts are read from the balance table at EndPeriod of CurYear, so only codes that
        ' have a balance row in that period are exported.
        sSQL = sSQL & " WHERE KJN = " & CurYear
        sSQL = sSQL & " AND KJY = " & EndPeriod
        sSQL = sSQL & " ORDER BY KMDM"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
#End Region

#Region "导出科目余额"
    '6)科目余额+F:KMQC
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' When OnIsZZGLBal is true, one balance query per period is run. Otherwise only the
        ' opening balances of BegPeriod are exported.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                ' For each period, the inner UNION ALL joins the opening balances from YE (rows
                ' whose amount or quantity is nonzero) with the voucher line totals from PZGL_D.
                ' Lines with JDBZ '0' add to the first total and lines with JDBZ '1' to the
                ' second. The outer GROUP BY then merges them into one row per account code.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL = sSQL & " FROM ( "
                sSQL = sSQL & " SELECT KMDM AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,YC_J AS QCYE "
                sSQL = sSQL & " ,YC_S AS QCSL "
                sSQL = sSQL & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL = sSQL & " FROM " & fn_TBName("YE")
                sSQL = sSQL & " WHERE KJN=" & CurYear
                sSQL = sSQL & " and KJY=" & i
                sSQL = sSQL & " and (YC_J<>0 or YC_S<>0)"
                sSQL = sSQL & " UNION ALL "
                sSQL = sSQL & " SELECT KMDM AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,0 AS QCYE "
                sSQL = sSQL & " ,0 AS QCSL "
                sSQL = sSQL & " ,SUM(CASE WHEN JDBZ='0' THEN JE ELSE 0 END) AS JFLJJE "
                sSQL = sSQL & " ,SUM(CASE WHEN JDBZ='1' THEN JE ELSE 0 END) AS DFLJJE "
                sSQL = sSQL & " ,SUM(CASE WHEN JDBZ='0' THEN SL ELSE 0 END) AS JFLJSL "
                sSQL = sSQL & " ,SUM(CASE WHEN JDBZ='1' THEN SL ELSE 0 END) AS DFLJSL "
                sSQL = sSQL & " FROM " & fn_TBName("PZGL_D")
                sSQL = sSQL & " WHERE KJN=" & CurYear
                sSQL = sSQL & " and KJY=" & i
                sSQL = sSQL & " group by KMDM"
                sSQL = sSQL & " )V "
                sSQL = sSQL & " GROUP BY V.KMDM"
                sSQL = sSQL & " order by 1,2"
                ' The flag is False only for the first period and True for each later one; for
                ' periods 3 to 5 the calls pass False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' The whole loop counts as one progress step, however many periods it covers.
            pAvi.xAddStep()
        Else
            sSQL = "SELECT KMDM"
            sSQL = sSQL & ",YC_J"
            sSQL = sSQL & ",YC_S "
            sSQL = sSQL & " FROM " & fn_TBName("YE")
            sSQL = sSQL & " WHERE KJN=" & CurYear
            sSQL = sSQL & " and KJY=" & BegPeriod
            sSQL = sSQL & " ORDER BY KMDM"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

#End Region

#Region "导出记账凭证 "

    '7)帐务处理凭证从表+G:G:ZWPZ
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT null"
        ' Rebuilds the voucher date from characters 1–4, 6–7 and the last two, joined by hyphens,
        ' so a value shaped like abcd/ef/gh becomes abcd-ef-gh.
        sSQL = sSQL & ",left(m.PZRQ,4) + '-' + substring(m.PZRQ,6,2) + '-' + right(m.PZRQ,2)"
        sSQL = sSQL & ",m.KJY"
        sSQL = sSQL & ",m.PZLX"
        sSQL = sSQL & ",m.PZH"
        sSQL = sSQL & ",m.YSPZZS"
        sSQL = sSQL & ",b.KMDM"
        sSQL = sSQL & ",b.ZY"
        ' Each line's amount and quantity go to the first column of the pair when JDBZ is '0' and
        ' to the second when it is '1'; the other column gets 0.
        sSQL = sSQL & ",case when b.JDBZ='0' then b.JE else 0 end"
        sSQL = sSQL & ",case when b.JDBZ='1' then b.JE else 0 end"
        sSQL = sSQL & ",case when b.JDBZ='0' then b.SL else 0 end"
        sSQL = sSQL & ",case when b.JDBZ='1' then b.SL else 0 end"
        sSQL = sSQL & ",m.ZZR"
        ' The alias is passed inside the table argument, which gives a table name like 001_PZGL_M
        ' m.
        sSQL = sSQL & " FROM " & fn_TBName("PZGL_M m")
        sSQL = sSQL & " INNER JOIN " & fn_TBName("PZGL_D b")
        ' Header and line rows are matched on voucher number, period and year, because voucher
        ' numbers alone can repeat across periods.
        sSQL = sSQL & " ON  (m.PZH = b.PZH) AND (m.KJY = b.KJY) AND (m.KJN = b.KJN) "
        sSQL = sSQL & " WHERE m.KJN=" & CurYear
        sSQL = sSQL & " AND (m.KJY between " & BegPeriod & " and " & EndPeriod & ") "
        ' Lines are ordered by voucher date and number, then by PZFYXH, so each voucher's lines
        ' come out together and in order.
        sSQL = sSQL & " ORDER BY m.PZRQ,m.PZH,b.PZFYXH "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region

#Region "检查是否需要导出的文件"
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tells whether this file type is among the types selected for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        ' Puts the set id and an underscore in front of the table name: with sID "001", "YE"
        ' becomes "001_YE", and an alias is added after a space.
        fn_TBName = sID & "_" & sTable
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Builds a null-replacement expression for sField, using the default given, in the syntax
        ' of m_DataBaseType.
        Return xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
