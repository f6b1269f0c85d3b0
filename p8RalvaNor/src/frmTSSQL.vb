''' <summary>
''' Reads account sets from a SQL Server instance and exports their periods, project data, accounts,
''' opening balances and vouchers through the shared export class. OnLoadTree fills the tree from
''' OnLoadAcct or OnLoadAcctMore, which both query through the master database and return an
''' AcctData table; the sixth column becomes the node text and the whole row becomes the node Tag.
''' Choosing a node rebuilds m_sConn for that database and reloads years and periods. OnTranProc
''' creates the progress bar and walks the checked leaf nodes, pointing the shared client at each
''' database before calling OnTranBatch. OnMyTranProc writes the definition file and then each
''' selected export in a fixed order, and the steps share CurYear, BegPeriod, EndPeriod, pAvi and
''' iMaxProjectCount.
''' </summary>
Public Class frmTSSQL

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Settings handed to the base class in OnP8Start. Its MyP8Client is the one client that every
    ''' query here reuses by overwriting ConnectionString and CommandText, so each query sets both
    ''' before GetDataTable.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the chosen account database, set by OnLoadTreeItem or iniTranPar;
    ''' OnLoadYear queries through it, so it must be set before years are loaded.
    ''' </summary>
    Dim m_sConn As String = ""

    Dim mDBName As String = ""

    ''' <summary>
    ''' AcctData row of the current node: index 2 is the database name and index 6 the company name,
    ''' following the column order built in OnLoadAcct.
    ''' </summary>
    Dim vAcct As DataRow


    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' Created in OnTranProc; every export step reads xStoped and calls xAddStep on it, so
    ''' OnTranProc must run before OnMyTranProc.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Dim m_dbArr() As ArrayList = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' Year and period range read by the export steps; OnLoadPeriod sets the range to 1..12 and
    ''' OnMyTranProc overwrites all three from the base form's selections.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Count passed to the account, balance and voucher exports; OnTranProjectType resets it to 0,
    ''' so later steps receive 0 once that step has run.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter used by OnLoadAcctMore and the period loop in OnTranGLBal; methods that
    ''' declare a local i shadow it.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Calls the base first with Nothing, then fills mFormInfo for SQL Server and financial export
    ''' only and calls the base again with it. m_DataBaseType is copied here so the DBType column of
    ''' both account tables gets the same value.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        Me.mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        Me.mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        Me.mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = Me.mFormInfo.eDataBaseType

        MyBase.OnP8Start(Me.mFormInfo)

    End Sub
    ''' <summary>
    ''' 检查需要导出的信息
    ''' 账号
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the file type into its numeric value, which is then looked up in the
        ' export-file list held by the base form.
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Return New ArrayList

    End Function

    ''' <summary>
    ''' Returns False; the error label only stops errors from propagating.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_

        OnAutoSearch = False
        Exit Function
Err_:
    End Function
    Private SvAcct As New ArrayList

    ''' <summary>
    ''' Finds account databases through xSQL_FindDB with the name SDEP and reads the COMPNO, NAME
    ''' and OPEN_DAT values from each one's SYSPARAM in a single UNION ALL query. Returns the empty
    ''' table created at the start when nothing is found or an error occurs.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo Err_

        Dim ldt As New DataTable
        Dim sSQL As String = ""

        OnLoadAcct = ldt
        Dim tmpconn As String
        ' bolConWithServer chooses between the server name in cobServer and the IP, instance and
        ' port fields; every connection string in this class repeats that choice.
        If Me.bolConWithServer Then
            tmpconn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, , , "")
        Else
            tmpconn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , "")
        End If

        Me.mFormInfo.MyP8Client.ConnectionString = tmpconn
        SvAcct = CommLib.DBExpand.xSQL_FindDB(Me.mFormInfo.eDataBaseType, Me.mFormInfo.MyP8Client, "SDEP", 0)

        Dim lngAcctCount As Long
        ' Only the first table in the returned list is used, and its row count decides whether any
        ' account database exists.
        lngAcctCount = SvAcct(0).Rows.Count

        If lngAcctCount <= 0 Then
            CommLib.ModPub.MsgBox("天思财务软件帐套数据库不存在!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim i, j As Integer

        If lngAcctCount > 0 Then
            For i = 0 To lngAcctCount - 1
                If i <> 0 Then
                    sSQL = sSQL & vbCrLf & " Union All " & vbCrLf
                End If
                ' The database name goes in once as a string literal with single quotes doubled,
                ' and in FROM as a bracketed identifier with closing brackets doubled, so the name
                ' stays intact in both places.
                sSQL = sSQL & " select distinct '" & Replace(SvAcct(0).Rows(i)(0), "'", "''") & "',s1.DATAVALUE AS 帐套ID "
                sSQL = sSQL & ",s2.DATAVALUE AS 单位名称"
                sSQL = sSQL & ",s2.DATAVALUE AS 帐套名称"
                sSQL = sSQL & ",s3.DATAVALUE AS 起始期间"
                sSQL = sSQL & " FROM [" & Replace(SvAcct(0).Rows(i)(0), "]", "]]") & "].dbo.SYSPARAM s1 LEFT OUTER JOIN"
                ' The joins attach the NAME and OPEN_DAT rows to the COMPNO row. NAME is selected
                ' twice, so the result columns are 0 database, 1 COMPNO, 2 and 3 NAME, and 4
                ' OPEN_DAT.
                sSQL = sSQL & "[" & Replace(SvAcct(0).Rows(i)(0), "]", "]]") & "].dbo.SYSPARAM s2 ON s1.NAME = 'COMPNO' AND s2.NAME = 'NAME' LEFT OUTER JOIN"
                sSQL = sSQL & "[" & Replace(SvAcct(0).Rows(i)(0), "]", "]]") & "].dbo.SYSPARAM s3 ON s1.NAME = 'COMPNO' AND s3.NAME = 'OPEN_DAT'"
                sSQL = sSQL & " WHERE (s1.NAME = 'COMPNO') and s1.DATAVALUE is not null and s1.DATAVALUE is not null "
            Next
            ' With two databases the SQL holds two SELECT blocks joined by one Union All, and this
            ' single order by sorts the whole union by database name.
            sSQL = sSQL & " order by 1"

        End If

        Me.mFormInfo.MyP8Client.ConnectionString = tmpconn
        Me.mFormInfo.MyP8Client.CommandText = sSQL

        ldt = Me.mFormInfo.MyP8Client.GetDataTable
        Dim ldt_Sub As New DataTable
        ldt_Sub.TableName = "AcctData"

        ' Column order matters: OnLoadTree reads index 5 as node text, and OnLoadTreeItem and
        ' iniTranPar read indexes 2 and 6.
        ldt_Sub.Columns.Add("ZtBh") '帐套编号
        ldt_Sub.Columns.Add("ZtName")
        ldt_Sub.Columns.Add("Database")
        ldt_Sub.Columns.Add("ServerName")
        ldt_Sub.Columns.Add("DBType")
        ' Typing DBType makes the column hold the enum value rather than text.
        ldt_Sub.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        ldt_Sub.Columns.Add("DispName")
        ldt_Sub.Columns.Add("CustName") '公司名称

        If IsNothing(ldt) OrElse ldt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无天思财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For j = 0 To ldt.Rows.Count - 1
            ' Rows with a blank database name are dropped. For a row with COMPNO 01 and NAME Demo,
            ' ZtBh is 01 and DispName becomes 01|Demo.
            If CommLib.clsComm.xFormat(ldt.Rows(j)(0)) <> "" Then
                Dim NewRows As DataRow
                NewRows = ldt_Sub.NewRow
                NewRows("ZtBh") = CommLib.clsComm.xFormat(ldt.Rows(j)(1))
                NewRows("ZtName") = CommLib.clsComm.xFormat(ldt.Rows(j)(3))
                NewRows("Database") = CommLib.clsComm.xFormat(ldt.Rows(j)(0))
                ' ServerName comes from mFormInfo.AcctServer here, whereas OnLoadAcctMore uses
                ' cobServer.Text.
                NewRows("ServerName") = mFormInfo.AcctServer
                NewRows("DBType") = m_DataBaseType
                NewRows("DispName") = CommLib.clsComm.xFormat(ldt.Rows(j)(1)) & "|" & CommLib.clsComm.xFormat(ldt.Rows(j)(3))
                NewRows("CustName") = CommLib.clsComm.xFormat(ldt.Rows(j)(2))
                ldt_Sub.Rows.Add(NewRows)
            End If
        Next
        OnLoadAcct = ldt_Sub
        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the server's databases other than MASTER, PUBS, NORTHWIND, MSDB, MODEL and TEMPDB,
    ''' then keeps those that contain a user table named COMP by querying each one's sysobjects in
    ''' one UNION ALL. Returns Nothing when the first query finds no database or an error occurs.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_

        Dim ldt As DataTable = Nothing
        Dim ldt_Sub As DataTable = Nothing
        Dim tmpconn As String
        If Me.bolConWithServer Then
            tmpconn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, , , "")
        Else
            tmpconn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , "")
        End If

        Dim sSQL As String = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' upper makes the exclusion list match regardless of letter case.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL = sSQL & " Order by name "
        Me.mFormInfo.MyP8Client.ConnectionString = tmpconn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        ldt_Sub = Me.mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(ldt_Sub) OrElse ldt_Sub.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无天思财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim liRows As Integer
        For i = 0 To ldt_Sub.Rows.Count - 1
            If sSQL <> "" Then
                sSQL = sSQL & vbCrLf & " union all "
            End If
            sSQL = sSQL & " select '" & Replace(CommLib.clsComm.xFormat(ldt_Sub.Rows(i)(0)), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(CommLib.clsComm.xFormat(ldt_Sub.Rows(i)(0)), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(CommLib.clsComm.xFormat(ldt_Sub.Rows(i)(0)), "'", "''") & "' n3"
            sSQL = sSQL & " from [" & Replace(CommLib.clsComm.xFormat(ldt_Sub.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            ' A database without a user table named COMP contributes no row to the union.
            sSQL = sSQL & " where upper(name) ='COMP' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL = sSQL & " order by 1"
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = tmpconn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        ldt = Me.mFormInfo.MyP8Client.GetDataTable

        ldt_Sub = New DataTable
        ldt_Sub.TableName = "AcctData"

        ldt_Sub.Columns.Add("ZtBh") '帐套编号
        ldt_Sub.Columns.Add("ZtName")
        ldt_Sub.Columns.Add("Database")
        ldt_Sub.Columns.Add("ServerName")
        ldt_Sub.Columns.Add("DBType")
        ldt_Sub.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        ldt_Sub.Columns.Add("DispName")
        ldt_Sub.Columns.Add("CustName") '公司名称

        If IsNothing(ldt) OrElse ldt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无天思财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For liRows = 0 To ldt.Rows.Count - 1
            If CommLib.clsComm.xFormat(ldt.Rows(liRows)(0)) <> "" Then
                Dim NewRows As DataRow
                NewRows = ldt_Sub.NewRow
                ' Numbering follows the row position in the result, so the third kept database
                ' gets ZtBh 003 and DispName 003|name; its name also fills ZtName, Database and
                ' CustName.
                NewRows("ZtBh") = Format(liRows + 1, "000")
                NewRows("ZtName") = CommLib.clsComm.xFormat(ldt.Rows(liRows)(0))
                NewRows("Database") = CommLib.clsComm.xFormat(ldt.Rows(liRows)(0))
                NewRows("ServerName") = cobServer.Text
                NewRows("DBType") = m_DataBaseType
                NewRows("DispName") = Format(liRows + 1, "000") & "|" & CommLib.clsComm.xFormat(ldt.Rows(liRows)(0))
                NewRows("CustName") = CommLib.clsComm.xFormat(ldt.Rows(liRows)(0))
                ldt_Sub.Rows.Add(NewRows)
            End If
        Next

        OnLoadAcctMore = ldt_Sub

        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The argument values are not used. The base is first reset with 0, 0; then the distinct YEARS
    ''' values in SDEP of the chosen database are read through m_sConn. The first and last sorted
    ''' rows give the range, so 2019, 2020, 2021 yields 2019 to 2021. With no rows the message shows
    ''' and the base receives 0 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer, iEndYear_ As Integer
        OnLoadYear = MyBase.OnLoadYear(0, 0)

        On Error GoTo Err_

        Dim sSQL As String

        sSQL = "Select distinct YEARS"

        sSQL = sSQL & " from SDEP"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim ldt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(ldt) OrElse ldt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iBegYear = ldt.Rows(0)(0)
            iEndYear_ = ldt.Rows(ldt.Rows.Count - 1)(0)
        End If

        OnLoadYear = MyBase.OnLoadYear(iBegYear, iEndYear_)
        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The argument is not used: periods 1 through 12 are always offered, and BegPeriod and
    ''' EndPeriod are set to 1 and 12 along the way.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_
        OnLoadPeriod = MyBase.OnLoadPeriod(Nothing)

        Dim arrPeriod_ As New ArrayList
        Dim i As Integer
        Dim intBegYear As Integer
        Dim intEndYear As Integer
        intBegYear = Me.mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arrPeriod_.Add(i)
        Next

        OnLoadPeriod = MyBase.OnLoadPeriod(arrPeriod_)
        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo Err_

        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType


        TVItems.Nodes.Clear()
        Dim ldt As DataTable = Nothing
        ' m_eLoadType picks the source; any value other than Acct or AcctMore leaves ldt Nothing,
        ' so the tree stays empty.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            ldt = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            ldt = OnLoadAcctMore()
        End If

        If ldt Is Nothing Then
            Exit Sub
        End If

        Dim RootNode As TreeNode

        Dim intI As Integer

        For intI = 0 To ldt.Rows.Count - 1
            ' Each node shows DispName and carries its whole AcctData row as Tag, which
            ' OnLoadTreeItem and GetNode test for.
            RootNode = TVItems.Nodes.Add(ldt.Rows(intI)(5))
            RootNode.Tag = ldt.Rows(intI)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
Err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It sets mDBName and the company text box, rebuilds
    ''' m_sConn for that database, then reloads years before periods, because OnLoadYear reads
    ''' m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        '加载帐套 年 期间
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            txtCustName.Text = vAcct(6)

            If Me.bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, , , "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , "")
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk. A checked node with no children and a DataRow tag is exported through
    ''' iniTranPar; every other node is searched recursively, so each checked leaf account is
    ''' handled in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim ln As TreeNode

        For Each ln In e.Nodes
            If ln.Checked AndAlso ln.Nodes.Count = 0 AndAlso ln.Tag.GetType Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(ln)
            Else
                GetNode(ln)
            End If
        Next
    End Function

    ''' <summary>
    ''' sCompanyName takes the text after the first |, so 001|Demo gives Demo; text without | is
    ''' used whole. Then m_sConn and the shared client are pointed at the node's database before
    ''' OnTranBatch runs for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        txtCustName.Text = vAcct(6)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Me.OnTranBatch()
    End Function

    ''' <summary>
    ''' Runs only when OnCheckInput passes. The one-bar progress object is created, registered on
    ''' mFormInfo and given its step count from clsProStep before any checked node is visited.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pTmp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pTmp.OnGetSetp, 0)

        Me.GetNode(Me.TVItems)

        ' Called once, after every checked account has been passed to OnTranBatch.
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Copies the year, period range, export path and export-info list from the base form, then
    ''' writes the definition file with EndPeriod - BegPeriod + 1 periods, so 1 to 12 gives 12. With
    ''' financial info selected, the chosen steps run as periods, project types, projects, accounts,
    ''' opening balances, vouchers; the first False returns False and OnExportOK is not called.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        Me.m_dbArr = Nothing
        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = Me.mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        '生成主文件
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", 0, 0, "", "") Then

            Exit Function
        End If
        pAvi.xAddStep()

        If (iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin)) Then

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then '期间
                If Not Me.OnTranPeriod() Then Exit Function
            End If
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then '项目分类
                If Not Me.OnTranProjectType() Then Exit Function
            End If
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then '项目
                If Not Me.OnTranProject() Then Exit Function
            End If
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then '科目
                If Not Me.OnTranAccount() Then Exit Function
            End If
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then '期初表
                If Not Me.OnTranGLBal() Then Exit Function
            End If
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then '凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function
    Private Function OnTranPeriod() As Boolean
        Dim loDT As DataTable

        Dim sSQL As String = ""
        Dim sValue As String = ""

        OnTranPeriod = False
        ' Exports 12 monthly periods for CurYear through the shared client; a failed export or a
        ' stop request returns False before the step is counted.
        If Not mExportClass.xExportPeriod(Me.sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, pAvi, Me.mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Exports project types with an empty SQL string and a count of 1; a failed export or a stop
    ''' request returns False without counting the step.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim SQL As String = ""
        Dim slngMaxID As Long
        Dim sValue As String = ""

        OnTranProjectType = False

        ' Reset here, before the account, balance and voucher steps read it.
        iMaxProjectCount = 0

        SQL = ""


        If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, SQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim SQL As String = ""
        Dim slngMaxID As Long
        Dim sValue As String = ""

        OnTranProject = False

        SQL = ""

        ' Same call as for project types, with the project file type.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, SQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""
        Dim sValue As String = ""

        OnTranAccount = False

        ' Gives each account its code, name, SW_ARP, a direction of 1 when dc is 'D' and -1
        ' otherwise, a constant 0, the parent code and REL_CLS minus one.
        SQL = "SELECT a.ACC_NO"
        SQL = SQL & ",a.NAME"
        SQL = SQL & ",a.SW_ARP"
        SQL = SQL & ",CASE WHEN a.dc = 'D' THEN 1 ELSE - 1 END AS Expr1"
        SQL = SQL & ",0 AS Expr2"
        SQL = SQL & ",a.ACC_NO_UP"
        SQL = SQL & ",a.REL_CLS-1"
        ' 1 when no other code starts with this one, else 0: with 1001 and 100101 present, 1001
        ' gets 0 and 100101 gets 1.
        SQL = SQL & ",(Select case when Count(*)>0 then 0 else 1 end FROM ACCN b where b.ACC_NO like a.ACC_NO+'%' and b.ACC_NO<>a.ACC_NO)"
        SQL = SQL & " FROM ACCN a "
        ' Codes of a single character are left out.
        SQL = SQL & " WHERE (LEN(a.ACC_NO) > 1)"
        SQL = SQL & " Order By 1"

        ' Written with the iExportAccount2 file type, while iExportAccount is the one checked in
        ' OnMyTranProc.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, Me.mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean

        Dim SQL As String = ""
        Dim sValue As String = ""

        OnTranGLBal = False


        ' OnIsZZGLBal chooses between a per-period export with an empty SQL string and a single
        ' yearly query on SDEP.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i = Me.BegPeriod To Me.EndPeriod
                ' The flag is False only for the first period, so periods 1 to 3 pass False, True,
                ' True; the loop uses the class-level i.
                If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, SQL, pAvi, i > Me.BegPeriod, 1, "") Then
                    Exit Function
                End If

                If pAvi.xStoped Then Exit Function


            Next
        Else



            ' Sums AMTN_INT per ACC_NO for CurYear, skipping rows where it is zero, and adds 0 as
            ' a third column.
            SQL = "SELECT ACC_NO AS 科目代码"
            SQL = SQL & ",sum(AMTN_INT) AS 期初余额 "
            SQL = SQL & ",0"
            SQL = SQL & " FROM SDEP"
            SQL = SQL & " WHERE AMTN_INT <> 0 AND YEARS=" & CurYear
            SQL = SQL & " GROUP BY ACC_NO ORDER BY 1"

            If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function

        End If

        ' The step is counted once, whichever path ran.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim SQL As String = ""
        Dim sValue As String = ""

        OnTranGLVoucher = False

        SQL = ""

        ' The first column is NULL; style 23 formats the voucher date as yyyy-mm-dd, and the
        ' period is the month of that date.
        SQL = "SELECT NULL"
        SQL = SQL + ",convert(varchar(10),VHED.VOH_DAT,23)"
        SQL = SQL + ",month(VHED.VOH_DAT) AS 会计期间"
        SQL = SQL + ",VHED.VOH_ID AS 凭证类型"
        SQL = SQL + ",VHED.VOH_NO AS 凭证号码"
        SQL = SQL + ",isnull(AFFIX_QTY,0) AS 附件张数"
        SQL = SQL + ",VDTL.ACC_NO AS 科目代码"
        SQL = SQL + ",VDTL.ACC_REM AS 凭证摘要"
        ' DC sends AMTN to the debit or credit column with 0 on the other side; both quantity
        ' columns are constant 0.
        SQL = SQL + ",case when VDTL.DC='D' then VDTL.AMTN else 0 end AS 借方金额"
        SQL = SQL + ",case when VDTL.DC='C' then VDTL.AMTN else 0 end AS 贷方金额"
        SQL = SQL + ",0 AS 借方数量"
        SQL = SQL + ",0 AS 贷方数量"
        SQL = SQL + ",VHED.USR AS 制单人"
        SQL = SQL + " FROM VHED INNER JOIN VDTL ON VHED.MAK_NO = VDTL.MAK_NO "
        ' VOH_ID is compared as text from '2' to '8'. Only vouchers in CurYear whose month lies
        ' between BegPeriod and EndPeriod are kept, so 1 and 3 give BETWEEN 1 AND 3; rows are
        ' sorted by period, type and number.
        SQL = SQL + " WHERE (VDTL.VOH_ID >='2') AND (VDTL.VOH_ID <='8') AND  YEAR(VHED.VOH_DAT)= " & CurYear & " AND MONTH(VHED.VOH_DAT) BETWEEN " & BegPeriod & " AND " & EndPeriod & "    ORDER BY 3,4,5  "


        If Not mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
End Class
