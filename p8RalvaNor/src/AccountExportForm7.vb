' Lists account-set databases on a SQL Server, lets the user check one or more, and exports each
' checked set's periods, project data, chart of accounts, opening balances and vouchers through
' the shared export class. OnLoadTree fills the tree from one of two discovery queries, and each
' node keeps its account row in Tag. Selecting a node points m_sConn and the shared client at that
' database, then reloads years and periods. OnTranProc sets up progress and walks the tree, and
' for each checked leaf iniTranPar sets the connection and company name before OnTranBatch runs.
' OnMyTranProc copies year, period range, path and export selection from shared settings into
' fields that every OnTran* query is built from, and runs the steps in a fixed order.
Imports CommLib
Imports CommLib.DBExpand
Public Class AccountExportForm7
    Inherits p8Form.frmP8Form


    '程序自定义定义
    Dim mFormInfo As New p8Form.clsForm()   '窗体级用于数据库连接等
    Dim m_sFile As String = ""  '记录要导出文件的绝对路径


    ''' <summary>
    ''' Row of the AcctData table for the selected or exporting account set; column 0 is ZtBh and
    ''' column 2 is Database.
    ''' </summary>
    Dim vAcct As DataRow            '当前帐套

    '导出控制
    Dim pAvi As CommLib.clsProgress     '导出进度条
    Dim lPeriodCount As Integer         '导出期数
    Dim lDays As Integer                '导出天数
    ''''''''''''''''''''''''''''''''''''


    Dim CurYear As Integer = iCurYear
    ''' <summary>
    ''' Seeded from the shared settings when the form is built and refreshed at the start of
    ''' OnMyTranProc; OnLoadPeriod also overwrites them with 1 and 12.
    ''' </summary>
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Copied into each AcctData row's DBType column; OnLoadTree replaces it with
    ''' mFormInfo.eDataBaseType before the account lists are built.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo


    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, single-query balance and voucher
    ''' exports; if that step is not selected it keeps its earlier value.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string to the chosen account set's own database, built in OnLoadTreeItem and
    ''' iniTranPar; OnLoadYear queries through it.
    ''' </summary>
    Dim m_sConn As String

    Dim mDBName As String = ""
    Dim m_AcctID As String = ""

    ''' <summary>
    ''' Calls the base twice: first with Nothing, then with mFormInfo after marking it as a database
    ''' source exporting only financial data from SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList()
    End Function

    ''' <summary>
    ''' Does nothing and returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHandler
        Exit Function
ErrHandler:
    End Function

    ''' <summary>
    ''' Builds the AcctData table from the unit list in wzxdbase: first confirms on master that the
    ''' database exists, then reads pw_dw and pw_zt from its UnitTable.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandler
        Dim vData As DataTable
        Dim vOldData As DataTable
        Dim sConnstring As String
        Dim sSQL As String

        vData = New DataTable
        '加载帐套信息
        OnLoadAcct = vOldData

        '先判断帐套信息文件存在？

        If bolConWithServer = True Then
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = " Select name "
        sSQL &= " from sysdatabases "
        sSQL &= " Where [name]='wzxdbase'"
        sSQL &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConnstring
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("皖智心财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Reads the unit list from that database, connected in the same way.
        If bolConWithServer = True Then
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "wzxdbase", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "wzxdbase", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = "SELECT pw_dw"
        sSQL &= ",pw_zt"
        sSQL &= " FROM UnitTable"
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConnstring
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable

        ' Callers read these columns by index (Item(0) ZtBh, Item(2) Database, Item(5) DispName),
        ' so their order must be kept.
        vOldData = New DataTable
        vOldData.TableName = "AcctData"
        vOldData.Columns.Add("ZtBh")
        vOldData.Columns.Add("ZtName")
        vOldData.Columns.Add("Database")
        vOldData.Columns.Add("ServerName")
        vOldData.Columns.Add("DBType")
        vOldData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vOldData.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("皖智心财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        Dim vNewRow As DataRow
        For i = 0 To vData.Rows.Count - 1
            ' Rows with an empty pw_dw are skipped, but ZtBh still uses the source index, so
            ' dropping the second of three rows gives ZtBh values 1 and 3.
            If clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vNewRow = vOldData.NewRow()
                vNewRow.Item("ZtBh") = i + 1
                vNewRow.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                ' pw_zt fills both ZtName and Database, so it is the database a node later
                ' connects to, while pw_dw is only the display text.
                vNewRow.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                ' ServerName is taken from the server combo text even when connecting by IP.
                vNewRow.Item("ServerName") = cobServer.Text
                vNewRow.Item("DBType") = m_DataBaseType
                vNewRow.Item("DispName") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vOldData.Rows.Add(vNewRow)
            End If
        Next
        OnLoadAcct = vOldData
        Exit Function
ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function


    ''' <summary>
    ''' Finds account sets by scanning every non-system database on the server for a user table
    ''' PZBANK1 and lists each match under its database name.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHandler
        Dim vData As DataTable
        Dim vOldData As DataTable
        Dim sConnstring As String
        Dim sSQL As String
        Dim vDataName As DataTable
        Dim Vdata1 As DataTable
        Dim vDatabase As DataTable
        vData = Nothing
        vDataName = Nothing
        Vdata1 = Nothing
        vDatabase = Nothing
        '加载帐套信息
        OnLoadAcctMore = vData

        '先判断帐套信息文件存在？
        '加载帐套信息
        If bolConWithServer = True Then
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnstring = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL &= " from sysdatabases "
        ' Excludes the standard SQL Server system and sample databases plus UFSYSTEM, compared in
        ' upper case.
        sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConnstring
        mFormInfo.MyP8Client.CommandText = sSQL
        vDataName = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(vDataName) OrElse vDataName.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("皖智心财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Builds one UNION ALL query with a SELECT per database: for databases a and b it reads
        ' select 'a' n1 from [a].dbo.sysobjects where ... Union All select 'b' ..., so a database
        ' yields its own name only when it holds PZBANK1.
        For i As Integer = 0 To vDataName.Rows.Count - 1
            If sSQL <> "" Then
                sSQL &= " Union All "
            End If
            ' Quotes are doubled inside the string literal and closing brackets doubled inside the
            ' bracketed name, so names containing ' or ] stay within the literal and the
            ' identifier.
            sSQL &= "select '" & Replace(clsComm.xFormat(vDataName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQL &= " from [" & Replace(clsComm.xFormat(vDataName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQL &= " where upper(name)  like 'PZBANK1' and type ='U'"
        Next

        If sSQL <> "" Then
            sSQL &= " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConnstring
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        vOldData = New DataTable
        vOldData.TableName = "AcctData"
        vOldData.Columns.Add("ZtBh")
        vOldData.Columns.Add("ZtName")     '书写帐套名称
        vOldData.Columns.Add("Database")
        vOldData.Columns.Add("ServerName")
        vOldData.Columns.Add("DBType")
        vOldData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vOldData.Columns.Add("DispName")
        ' An empty result means no database on the server holds PZBANK1.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("未找到皖智心财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To vData.Rows.Count - 1
            If clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim vNewRow As DataRow
                vNewRow = vOldData.NewRow()
                ' ZtBh is the position in the name-sorted result, starting at 1.
                vNewRow.Item("ZtBh") = i + 1
                vNewRow.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow.Item("ServerName") = cobServer.Text
                vNewRow.Item("DBType") = m_DataBaseType
                vNewRow.Item("DispName") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vOldData.Rows.Add(vNewRow)
            End If
        Next
        OnLoadAcctMore = vOldData
        Exit Function
ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Derives the year range from voucher dates in PZBANK1 of the database in m_sConn. For
    ''' distinct years Y1 &lt; Y2 &lt; Y3 the query returns them ascending, so the base receives Y1
    ''' and Y3. With no vouchers a message is shown, and both values stay 0 when called with
    ''' Nothing, as OnLoadTreeItem does.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(Nothing, Nothing)
        On Error GoTo ErrHandler
        Dim sSQL As String = ""
        Dim vData As DataTable
        Dim YearStart As Integer

        sSQL = "SELECT distinct YEAR(PZ_RQ)"
        sSQL &= " FROM PZBANK1"
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            YearStart = vData.Rows(0).Item(0)
            ' The incoming iStartYear parameter is reused to hold the latest year.
            iStartYear = vData.Rows(vData.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(YearStart, iStartYear)
        Exit Function
ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores its argument and offers periods 1 to 12, also resetting the BegPeriod and EndPeriod
    ''' fields to that range.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        On Error GoTo ErrHandler
        Dim i1 As Integer
        Dim vPeriod As New ArrayList

        i1 = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For i As Integer = BegPeriod To EndPeriod
            vPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(vPeriod)
        Exit Function
ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree as one root node per account set, after taking the database type from
    ''' mFormInfo.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandler
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim vData1 As DataTable = Nothing
        ' AcctMore loads from the wzxdbase unit list and Acct from the PZBANK1 database scan.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vData1 = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vData1 = OnLoadAcctMore()
        End If
        If vData1 Is Nothing Then Exit Sub

        Dim vNode As TreeNode
        For i As Integer = 0 To vData1.Rows.Count - 1
            ' Item(5) is DispName; the whole row goes into Tag so OnLoadTreeItem and iniTranPar
            ' can read the account and database from it.
            vNode = TVItems.Nodes.Add(vData1.Rows(i).Item(5))
            vNode.Tag = vData1.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Makes the clicked account set current: stores its row, id and database name, builds m_sConn
    ''' to that database, then reloads years and periods. m_sConn must be set before OnLoadYear,
    ''' which queries through it. Nodes whose Tag is not a DataRow change nothing.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '更新帐套信息LABEL
        Dim vText As String = ""

        If e.Tag.GetType Is GetType(DataRow) = True Then
            vAcct = e.Tag
            m_AcctID = vAcct.Item(0)
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(Nothing, Nothing)
            OnLoadPeriod(Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Walks the tree depth-first and starts one export for each checked leaf whose Tag is an
    ''' account row. The untyped parameter takes the TreeView itself or a TreeNode, since both
    ''' expose Nodes. Other nodes are searched recursively, and the results of the recursive calls
    ''' are not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each vSubNode As TreeNode In e.Nodes

            If vSubNode.Checked = True AndAlso vSubNode.Nodes.Count = 0 AndAlso vSubNode.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                iniTranPar(vSubNode)
            Else
                GetNode(vSubNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the account fields, company name and shared connection from the node's row before
    ''' OnTranBatch runs, so the batch works against this node's database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        m_AcctID = vAcct.Item(0)
        mDBName = vAcct.Item(2)

        ' Text "code | name" gives the company name "name"; text without "|" is used whole after
        ' trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates input, creates a one-bar progress shared through mFormInfo.TranPgr and sized from
    ''' clsProStep, exports every checked account through GetNode, then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        GetNode(TVItems)

        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Refreshed on every call, so each account in a batch uses the current year, range, path
        ' and selection.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. 3 for periods 4 to 6.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType,
        iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()


        '---将信息输出到文件---
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            '项目分类
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            '项目档案
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            '会计科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            '期初余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            '凭证主表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Also reached when financial data is not selected, in which case only the main file was
        ' written.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports 12 accounting periods for CurYear whatever range was chosen.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct,
        12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' A stop requested on the progress bar makes the step return False, which halts
        ' OnMyTranProc.
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports project types with an empty query string.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Reads the chart of accounts from KMBANK_ followed by CurYear: code, name, first code
    ''' character, direction (1 when km_jd is 借, otherwise -1) and a constant 0 for the
    ''' foreign-currency flag.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT km_dm"
        sSQL &= ",km_mc"
        sSQL &= ",left(km_dm,1)"
        sSQL &= ",case when km_jd='借' then 1 else -1 end"
        sSQL &= ",0 " '是否外币科目
        sSQL &= " FROM KMBANK_" & CurYear
        sSQL &= " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Exports opening balances in one of two shapes chosen by clsFormExpand.OnIsZZGLBal: one query
    ''' per period with that month's movements, or a single snapshot at BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iPeriod As Integer = BegPeriod To EndPeriod
                Dim sPeriod As String
                ' Column suffixes are two digits: period 3 gives 03, so the columns are km_jye03
                ' and km_dye03, while period 11 stays 11.
                If iPeriod < 10 Then sPeriod = "0" & iPeriod Else sPeriod = iPeriod

                sSQL = "select a.km_dm"
                sSQL &= "," & iPeriod & " as qj"
                ' The balance is debit minus credit, negated for credit-direction accounts: jye
                ' 500 and dye 200 give 300 for a 借 account and -300 otherwise.
                sSQL &= ",(a.km_jye" & sPeriod & " - a.km_dye" & sPeriod & ") * (case when km_jd = '借' then 1 else -1 end) as qcye"
                sSQL &= ",0 as qcsl"     '科目期初余额数量
                ' Exact postings from b win, and the prefix totals from c are used only when b has
                ' no row for the account.
                sSQL &= ",isnull(b.jffs,c.jffs) as jffs"
                sSQL &= ",isnull(b.dffs,c.dffs) as dffs"
                sSQL &= ",0 as jfsl"     '借方数量
                sSQL &= ",0 as dfsl"     '贷方数量
                sSQL &= " from KMBANK_" & CurYear & " a"
                ' Subquery b totals voucher lines posted to exactly this account code in CurYear
                ' and this month.
                sSQL &= " left join (select pz_km"
                sSQL &= ",SUM(pz_jf) as jffs"
                sSQL &= ",SUM(pz_df) as dffs"
                sSQL &= " from(select a.pz_km"
                sSQL &= ",YEAR(b.pz_rq) as pz_nd"
                sSQL &= ",MONTH(b.pz_rq) as pz_qj"
                sSQL &= ",a.pz_jf"
                sSQL &= ",a.pz_df"
                sSQL &= " from PZBANK2 a"
                sSQL &= " left join PZBANK1 b on a.PZ_ID = b.PZ_ID) a"
                sSQL &= " where pz_nd = " & CurYear
                sSQL &= " and pz_qj = " & iPeriod
                sSQL &= " group by pz_km) b"
                sSQL &= " on a.km_dm = b.PZ_KM"

                '例如有些是不带三级科目代码的
                sSQL &= " left join(select a.km_dm"
                sSQL &= ",sum(b.pz_jf) as jffs"
                sSQL &= ",sum(b.PZ_DF) as dffs"
                sSQL &= " from(select km_dm"
                sSQL &= " from KMBANK_" & CurYear
                sSQL &= " where km_mx = 0) a"
                sSQL &= " left join"
                sSQL &= " (select pz_km"
                sSQL &= ",pz_jf"
                sSQL &= ",pz_df"
                sSQL &= " from PZBANK2 a"
                sSQL &= " left join PZBANK1 b"
                sSQL &= " on a.PZ_ID = b.PZ_ID"
                sSQL &= " where YEAR(b.pz_rq) = " & CurYear
                sSQL &= " and MONTH(b.pz_rq) = " & iPeriod & ") b"
                ' For non-detail accounts (km_mx = 0) lines are matched by code prefix, so a
                ' parent 1002 gathers postings to 100201 and 100202.
                sSQL &= " on b.pz_km like a.km_dm + '%' group by a.km_dm) c"
                sSQL &= " on a.km_dm = c.km_dm"
                sSQL &= " order by 1,2"

                ' The sixth argument is False only for the first period and True for every later
                ' one.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, iPeriod > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next
        Else
            ' Reads only BegPeriod's stored columns, with amount and quantity each multiplied by
            ' the direction.
            Dim sPeriod As String
            If BegPeriod < 10 Then sPeriod = "0" & BegPeriod Else sPeriod = BegPeriod

            sSQL = "SELECT km_dm"
            sSQL &= ",(km_jye" & sPeriod & " - km_dye" & sPeriod & ") * dire"
            sSQL &= ",(km_jys" & sPeriod & " - km_dys" & sPeriod & ") * dire"
            sSQL &= " from ("
            sSQL &= "SELECT km_dm"
            sSQL &= ",CASE WHEN km_jd = '借' THEN 1 ELSE - 1 END AS dire"
            sSQL &= ",km_jye" & sPeriod
            sSQL &= ",km_dye" & sPeriod
            sSQL &= ",km_jys" & sPeriod
            sSQL &= ",km_dys" & sPeriod
            sSQL &= " FROM KMBANK_" & CurYear & ") AS A"
            sSQL &= " ORDER BY 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
        End If
        ' One progress step per call, however many periods the loop exported.
        pAvi.xAddStep()

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports header-to-detail voucher lines for CurYear, months BegPeriod through EndPeriod
    ''' inclusive, ordered by date, PZ_LB and PZ_HM; the first column is always NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL &= ",A.PZ_RQ"
        sSQL &= ",month(A.PZ_RQ)"
        sSQL &= ",A.PZ_LB"
        sSQL &= ",A.PZ_HM"
        sSQL &= ",A.PZ_FJ"
        sSQL &= ",B.PZ_KM"
        sSQL &= ",B.PZ_ZY"
        sSQL &= ",B.PZ_JF"
        sSQL &= ",B.PZ_DF"
        ' PZ_SL goes to the debit quantity column when PZ_JF is nonzero and to the credit one when
        ' PZ_DF is nonzero, otherwise '0.000'.
        sSQL &= ",CASE WHEN B.PZ_JF <> '0' THEN B.PZ_SL ELSE '0.000' END"
        sSQL &= ",CASE WHEN B.PZ_DF <> '0' THEN B.PZ_SL ELSE '0.000' END"
        sSQL &= ",A.PZ_ZZ"
        sSQL &= " FROM PZBANK1 A"
        sSQL &= " INNER JOIN PZBANK2 B ON A.PZ_ID = B.PZ_ID"
        sSQL &= " Where (year(A.PZ_RQ) = '" & CurYear & "')"
        sSQL &= " and month(A.PZ_RQ) Between " & BegPeriod & " and " & EndPeriod
        sSQL &= " Order by A.PZ_RQ,A.PZ_LB,A.PZ_HM"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the file type, passed through Val, is among the selected types in
    ''' mclsExportFileType.mArrExportFileType.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
