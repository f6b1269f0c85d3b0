' Reads an accounting package's data from SQL Server and feeds it to the export pipeline of the
' p8Form base form. Discovery looks for the product's Windows uninstall entry, and an ini file
' supplies the server name. OnLoadTree lists the account sets held in the OFIS2SYS system database
' as tree nodes. Selecting a node points the shared connection string at that set's own database
' and loads its years and periods. At export time each checked leaf node is made current before
' the base batch call, and OnMyTranProc writes periods, projects, accounts, balances and vouchers
' from tables named by account set and year.
Imports p8Form
Imports CommLib
Public Class frmOLDSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base class; OnAutoSearch fills its login fields and every query
    ''' runs through its MyP8Client.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set currently selected or being exported; column 1 is ZtName and column 2
    ''' is the database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the global year and period values when the form is created, and
    ''' OnMyTranProc refreshes them before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server, is replaced by the form's chosen type in OnLoadTree, and is written
    ''' into every account row's DBType column.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private vItem As datatable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string to the current account set's database, rebuilt whenever a node is selected
    ''' or exported; the year, period and unit-name queries all depend on it.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Account set name that is part of every per-set table name built by BJ_Table.
    ''' </summary>
    Private ztName As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start-up runs first with Nothing, and then again with this form's settings once
        ' they are filled in: database collection, financial export only, SQL Server only.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' sDir is never assigned, so the sPara entry is always empty.
        Dim sDir As String = ""
        Dim hashACCT As New Hashtable
        Dim arrProductInfo As New ArrayList
        Dim sPath As String = ""
        Dim substring As String = ""
        Dim uninstall As String = ""
        'HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall
        Dim regPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        substring = "*奥林岛财务*"
        'Unistall String O'Linedaocaiwuruanjian
        uninstall = clsComm.xGetUninstall(substring)
        If uninstall <> "" Then
            ' The product entry's DisplayName from HKLM becomes the name shown for the detected
            ' product.
            sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, regPath + uninstall, "DisplayName", "")
            hashACCT.Add("sName", sPath)
            hashACCT.Add("sPara", sDir)
            arrProductInfo.Add(hashACCT)
        End If

        Return arrProductInfo
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err1
        Dim pFileName As String = ""
        Dim LastDir As String = ""
        Dim sFilters As String = ""
        Dim sPath As String = ""
        Dim sServer As String = ""
        Dim sDatabase As String = ""
        Dim sUid As String = ""
        Dim sPswd As String = ""
        Dim ini As String = ""
        Dim TF As Boolean = False

        ' The ini file sits in the parent of the System folder; a missing file or missing
        ' ServerName key leaves the server empty.
        ini = clsFile.GetParentPath(Environment.GetFolderPath(Environment.SpecialFolder.System)) & "\OFIS2.ini"
        If System.IO.File.Exists(ini) Then
            sServer = DBExpand.xReadProFile(ini, "General", "ServerName")
        Else
            sServer = ""
        End If
        ' Fixed login credentials are supplied only when a server name was found.
        If sServer <> "" Then
            sUid = "OFIS2"
            sPswd = "<db-password>"
        End If
        mFormInfo.AcctServer = sServer
        mFormInfo.AcctUid = sUid
        mFormInfo.AcctPwd = sPswd
        If sServer <> "" Then
            TF = True
        End If
' Any error jumps here with TF still False, so the search reports success only after the server
' name has been read and stored.
Err1:
        Return TF
    End Function

    Function OnLoadAcct() As DataTable
        On Error GoTo Err1
        Dim vData As New datatable, vTemp As New DataTable
        Dim vRow As DataRow
        Dim iCount As Integer
        Dim iPos As Integer
        Dim sConn As String
        Dim sSql As String
        ' The return value is set to this first, column-less table before vTemp is replaced, so
        ' the early exit and the error path both return an empty table instead of Nothing.
        OnLoadAcct = vTemp
        If Me.bolConWithServer Then
            ' The connection targets the OFIS2SYS system database, either by the server picked in
            ' the combo box or by IP, instance and port.
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "OFIS2SYS", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "OFIS2SYS", Me.txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        sSql = "select set_id "
        ' Column 1 builds the display text, e.g. set_id 001 with set_name Main gives "001|Main";
        ' iniTranPar later splits on the "|".
        sSql = sSql & ",set_id + '|'+ set_name"
        sSql = sSql & ",set_name"
        sSql = sSql & ",set_dbname"
        sSql = sSql & " from ACCOUNT_SET "
        sSql = sSql & " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = sConn
            .CommandText = sSql
            vData = .GetDataTable
        End With

        vTemp = New datatable
        vTemp.TableName = "AcctData"
        vTemp.Columns.Add("ZtBh")
        vTemp.Columns.Add("ZtName")
        vTemp.Columns.Add("Database")
        vTemp.Columns.Add("ServerName")
        vTemp.Columns.Add("DBType")
        vTemp.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTemp.Columns.Add("DispName")

        ' With no account sets, the caller gets the empty table and the tree stays empty.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("无奥林岛财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        With vData
            For iPos = 0 To .Rows.Count - 1
                ' Rows whose set_id formats to an empty string are skipped.
                If clsComm.xFormat(.Rows(iPos)(0)) <> "" Then
                    vRow = vTemp.NewRow
                    vRow.Item("ZtBh") = clsComm.xFormat(.Rows(iPos)(0))
                    vRow.Item("ZtName") = clsComm.xFormat(.Rows(iPos)(2))
                    vRow.Item("Database") = clsComm.xFormat(.Rows(iPos)(3))
                    ' ServerName always takes the combo box text, even when the connection was
                    ' made by IP.
                    vRow.Item("ServerName") = Me.cobServer.Text
                    vRow.Item("DBType") = m_DataBaseType
                    vRow.Item("DispName") = clsComm.xFormat(.Rows(iPos)(1))
                    vTemp.Rows.Add(vRow)
                End If
            Next iPos
        End With
        ' Returning here skips the error handler below, which is reached only through On Error.
        Return vTemp
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Function OnLoadAcctMore() As DataTable
        On Error GoTo Err1
        Dim vData As datatable
        Dim vTemp As DataTable
        Dim vRow As DataRow
        Dim iCount As Integer
        Dim iPos As Integer
        Dim sConn As String
        Dim sSql As String
        ' Returns Nothing after the message, which makes OnLoadTree stop without adding nodes.
        vTemp = Nothing
        OnLoadAcctMore = vTemp
        ModPub.MsgBox("奥林岛财务软件无法使用该功能，请使用帐套查询方式!", MsgBoxStyle.Information)
        Exit Function
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base year list is first loaded with 0,0, and the real range is passed only after the
        ' query succeeds; on a failed query it stays at 0,0.
        MyBase.OnLoadYear(0, 0)

        Dim sSql As String
        Dim ifrm As Integer
        Dim iTo As Integer

        On Error GoTo Errd
        sSql = ""
        sSql = "Select distinct year_id"
        sSql = sSql & " from FISCAL_YEAR "
        sSql = sSql & " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_sConn
            .CommandText = sSql
            Dim rs As DataTable = .GetDataTable
            If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
                ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If
            ' The query is sorted, so the first and last rows give the lowest and highest fiscal
            ' years, e.g. 2018 and 2021.
            ifrm = rs.Rows(0)(0)
            iTo = rs.Rows(rs.Rows.Count - 1)(0)
        End With
        MyBase.OnLoadYear(ifrm, iTo)
        Exit Function
Errd:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err1
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String = ""
        Dim rs As New datatable
        Dim arrValue As New ArrayList
        Dim i As Integer
        ' Periods are read for mFormInfo.iBegYear, so this must run after OnLoadYear has set up
        ' the year range.
        CurYear = mFormInfo.iBegYear
        sSql = "Select distinct period_id"
        sSql = sSql & " from FISCAL_PERIOD "
        ' The year is quoted as a string literal in the filter.
        sSql = sSql & " Where year_id = '" & CurYear & "'"
        sSql = sSql & " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_sConn
            .CommandText = sSql
            rs = .GetDataTable
            If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
                ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If
            For i = 0 To rs.Rows.Count - 1
                arrValue.Add(rs.Rows(i)(0))
            Next
        End With
        MyBase.OnLoadPeriod(arrValue)
        Exit Function
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err1
        Dim vNode As TreeNode
        Dim iRow As Integer
        MyBase.OnLoadTree(Nothing)
        ' Takes the form's database type before the account rows are built, because each row
        ' records it.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vAcct As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            vAcct = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vAcct = OnLoadAcctMore()
        End If
        If vAcct Is Nothing Then Exit Sub
        For iRow = 0 To vAcct.Rows.Count - 1
            ' Column 5 is DispName, so node text has the "id|name" form; the DataRow in Tag marks
            ' a node as an account set.
            vNode = TVItems.Nodes.Add(vAcct.Rows(iRow)(5))
            vNode.Tag = vAcct.Rows(iRow)
        Next iRow
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
Err1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sID As String = ""
        ' Only nodes tagged with an account DataRow switch the current set; any other node is
        ' ignored.
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ztName = vAcct(1)
            If Me.bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            ' The connection must point at the set's database before the year, period and
            ' unit-name queries, all of which read m_sConn.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            ' Falls back to the node text when the set stores no unit name; OnGet_DWMC runs a
            ' second query when a name exists.
            If OnGet_DWMC() = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGet_DWMC()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. Accepts either the TreeView or a TreeNode through late binding
    ''' on Nodes. Each checked leaf with an account row is exported at once, and every other node is
    ''' searched for checked children; the result reported only reflects matches at the top level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNode As System.Windows.Forms.TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(vNode)
            Else
                Call GetNode(vNode)
            End If
        Next vNode
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        ztName = vAcct(1)
        ' Company name is the text after the first "|", e.g. "001|Main" gives "Main"; text without
        ' a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If Me.bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The account fields and connection above must be set before the batch runs, because the
        ' export functions read them as shared state.
        Call OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As clsProStep

        ' Stops before any progress or export work if the base input check fails.
        If OnCheckInput() = False Then
            Exit Function
        End If
        '创建相应的文件
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        pStep = New p8Form.clsProStep(Me)

        ' The progress bar's step total comes from the step helper before any node is exported.
        pAvi.xSetProgressStep(pStep.OnGetSetp)

        GetNode(Me.TVItems)

        ' Runs once after every checked account has been processed.
        Call OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolToMdb As Boolean = False

        ' Reloads the global year, period, path and export selections for each account so that all
        ' of them use the same settings.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '导出基础文件
        bolToMdb = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function

        pAvi.xAddStep()

        ' The exports run in a fixed order, each only if its file type is selected; the first one
        ' that fails ends the run without OnExportOK, and the function returns False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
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
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever period range is chosen.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, _
                   pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' Reset before the project exports; the same variable is later passed to the account,
        ' balance and voucher exports.
        iMaxProjectCount = 0
        ' The SQL passed is empty, so the export class decides what to read for project types.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, _
                           pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, _
                           pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = "SELECT headCode"
        sSql = sSql & ",headName"
        sSql = sSql & ",itemType"
        ' Turns the account's side into a sign: 'D' gives 1, and any other value gives -1.
        sSql = sSql & ",case when direction='D' then 1 else -1 end"
        sSql = sSql & ",0" '是银行帐则为1
        sSql = sSql & " FROM " & BJ_Table("Kmzd")
        sSql = sSql & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, _
                    pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' In the first branch, one export runs per period with an empty SQL; the final flag is
        ' False for the first period and True for each later one. The second branch builds a
        ' single opening-balance query.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, _
                    pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "SELECT a.headCode"
            ' Each total is multiplied by the account sign, so balances are expressed relative to
            ' the account's normal side.
            sSql = sSql & ",(case when a.direction='D' then 1 else -1 end) * SUM(b.yeValue) "
            sSql = sSql & ",(case when a.direction='D' then 1 else -1 end) * SUM(s.yeValue)"
            ' BJ_Table appends the alias to the table name, e.g. ztName Main, year 2021 gives
            ' "zwtblMain2021Kmzd a".
            sSql = sSql & " FROM  " & BJ_Table("Kmzd a")
            ' Months are compared as two-digit strings, so BegPeriod 3 becomes '03' and only
            ' months '01' and '02' count; without the padding, '10' would sort before '3'.
            '借方
            sSql = sSql & " left join (select b.headCode, SUM((b.direction*-2 + 1) * b.yeValue) as yeValue from " & BJ_Table("Zwye b") & " where (b.direction =0 or b.direction=1) and b.yeMonth < '" & Format(BegPeriod, "00") & "' group by b.headCode) b on a.headCode = b.headCode"
            '贷方
            sSql = sSql & " left join (select s.headCode, SUM((s.direction*-2 + 9) * s.yeValue) as yeValue from " & BJ_Table("Zwye s") & " where (s.direction =4 or s.direction=5) and s.yeMonth < '" & Format(BegPeriod, "00") & "' group by s.headCode) s on a.headCode = s.headCode"
            ' Left joins keep accounts with no earlier entries; their sums come back as NULL.
            sSql = sSql & " group by a.headCode, a.direction"
            sSql = sSql & " ORDER BY 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, _
                    pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False


        sSql = "SELECT NULL"
        ' Builds the voucher date as text, e.g. year 2021, month '03', day '15' give '2021-03-15'.
        sSql = sSql & ",'" & CurYear & "-' + m.pzMonth + '-'+ m.pzDay"
        sSql = sSql & ",m.pzMonth"
        sSql = sSql & ",t.voucher_name"
        sSql = sSql & ",m.voucher_n"
        sSql = sSql & ",m.attest_n"
        sSql = sSql & ",m.headCode"
        sSql = sSql & ",m.pzAbstract"
        ' Splits each amount and quantity into separate debit and credit columns by direction; any
        ' row is non-zero on only one side.
        sSql = sSql & ",case when m.direction='D' then m.jeMoney else 0 end"
        sSql = sSql & ",case when m.direction='C' then m.jeMoney else 0 end"
        sSql = sSql & ",case when m.direction='D' then m.quantity else 0 end"
        sSql = sSql & ",case when m.direction='C' then m.quantity else 0 end"
        sSql = sSql & ",m.make_c"
        sSql = sSql & ",m.v_row"

        sSql = sSql & " FROM " & BJ_Table("Ckv m")
        sSql = sSql & " inner join " & BJ_Table("Pzfl t") & " on m.voucher_t = t.voucher_type"
        ' Keeps only vouchers in the chosen months, with the bounds padded to two digits to match
        ' pzMonth.
        sSql = sSql & " where m.pzMonth between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        ' Sorts by month, voucher type name, voucher number and row.
        sSql = sSql & " order by 3,4,5,14"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, _
                    pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Converts the enum value to a number before checking whether it is in the selected file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function BJ_Table(ByVal sTBName) As String
        ' Per-set table names join the prefix, set name, year and suffix, e.g. Main, 2021, Zwcs
        ' gives "zwtblMain2021Zwcs".
        BJ_Table = "zwtbl" + ztName & CurYear & sTBName
    End Function
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
    Private Function OnGet_DWMC() As String
        On Error GoTo Err1
        Dim v_Value As String = ""
        OnGet_DWMC = ""
        Dim sSql As String = ""
        sSql = "select keyChrVal "
        sSql += " from " & BJ_Table("Zwcs")
        ' Matches the key regardless of case.
        sSql += " where lower(keyName) = 'unitname'"
        With mFormInfo.MyP8Client
            .ConnectionString = m_sConn
            .CommandText = sSql
            v_Value = .GetValue
        End With
        ' An empty value or a query error both give an empty string, which makes OnLoadTreeItem
        ' fall back to the node text.
        If v_Value <> "" Then
            OnGet_DWMC = v_Value
            Exit Function
        End If
        Exit Function
Err1:
        OnGet_DWMC = ""
    End Function
End Class
