' Reads the account sets of an Access-based finance package and writes them out as export files
' through the shared p8 form framework. OnP8Start sets the expected files, and OnP8Search finds
' the installed list database through the registry. OnLoadTree fills the tree with one node per
' account set, each tagged with a DataRow whose third column is that set's database path, and
' OnLoadTreeItem connects to it and loads years and periods. OnTranProc creates the progress bar
' and walks the checked leaves; for each one iniTranPar points m_sConn and the shared client at
' its database and starts the batch. OnMyTranProc then writes the files in a fixed order, with the
' project type step filling TmpTable_P and iMaxProjectCount for the later queries.
Option Explicit On 

Imports System.IO

Public Class frmZWAcc

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the settings handed to the base form and the shared client, MyP8Client, through which
    ''' every query in this class runs.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set being loaded or converted; column 2 holds its database path.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in OnTranProc; every conversion step reports to it and checks xStoped
    ''' on it, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Copied from the shared values when the form is built and copied again at the start of
    ''' OnMyTranProc, so each run uses the current year and period range.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access, is replaced from mFormInfo in OnLoadTree, and is written into the DBType
    ''' column of every account row.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of accounting types read from z_hs by OnTranProjectType; it sets how many per-type
    ''' columns the account, balance and voucher queries build.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Connection string for the selected account set's database, set by OnLoadTreeItem when
    ''' browsing and by iniTranPar before each conversion.
    ''' </summary>
    Private m_sConn As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Accounting type ids from z_hs, one per row in id order; the later queries read them by index
    ''' from 0 to iMaxProjectCount - 1.
    ''' </summary>
    Private TmpTable_P As New DataTable


#Region "启动设置全局变量"

    ''' <summary>
    ''' Sets collection from local files, financial export only, and Access databases, with ztb.mdb
    ''' as the account list file and any .mdb as a single data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '提取信息
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        '帐套文件信息
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ztb.mdb"
        mFormInfo.AcctFileCaption = "帐套文件"
        '数据文件
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件"
        ' The settings object is passed only after every field is filled; the earlier call passes
        ' Nothing.
        MyBase.OnP8Start(mFormInfo)
    End Sub
#End Region

#Region "检查是否有中网软件"
    ''' <summary>
    ''' Returns at most one entry, holding the display name of the matched uninstall entry and, when
    ''' ztb.mdb exists in the install folder, its path under "sPara".
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim DivHash As New Hashtable
        Dim DivLi As New ArrayList
        Dim sPath As String = ""
        Dim sName As String = ""
        Dim UnInstallId As String = ""
        UnInstallId = CommLib.clsComm.xGetUninstall("*中网*")
        sName = CommLib.clsComm.OnlyText(CStr(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & UnInstallId, "DisplayName", "")))
        sPath = CommLib.clsComm.xGetUninstallPath(UnInstallId, "-n ")
        ' A missing or empty install path adds nothing, so the caller receives an empty list.
        If IO.Directory.Exists(sPath) And Not sPath = "" Then
            sPath &= "\ztb.mdb"
            If IO.File.Exists(sPath) Then
                DivHash.Add("sPara", sPath)
            End If
            ' The combo shows the expected ztb.mdb path even when the file is absent, and that
            ' path is later copied into every account row's ServerName.
            Me.cobServer.Text = sPath
            DivHash.Add("sName", sName)
            DivLi.Add(DivHash)
        End If
        Return DivLi
    End Function
#End Region

#Region "自动搜寻"
    ''' <summary>
    ''' A non-empty start parameter is taken as the account list file and reported as found; an
    ''' empty one, or any error, returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandle
        Dim bolResult As Boolean = False
        If Not StartPara = "" Then
            mFormInfo.mAcctFile = StartPara
            bolResult = True
        End If
        Return bolResult
ErrorHandle:

    End Function
#End Region
#Region "创建并导入帐套基本信息"

    ''' <summary>
    ''' 连接服务器获取帐套列表
    ''' </summary>
    ''' <param name="sFile">帐套文件</param>
    ''' <returns></returns>
    ''' <remarks>导入到DataTable</remarks>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorHandle
        Dim SqlCode As String
        Dim ConnString As String
        Dim AcctFileData As New DataTable '帐套服务器数据
        Dim AcctData As DataTable  '帐套基本信息
        ' The function value is set to an empty table with no columns first, so an empty list or
        ' an error returns that table and OnLoadTree adds no nodes.
        OnLoadAcctFile = AcctFileData

        ConnString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        SqlCode = "select code"
        SqlCode += ",name+'('+cstr([year])+')'"
        SqlCode += ",unit"
        ' Builds each set's database path from its folder, code and year; for code 001 and year Y
        ' this gives ztpath\001\Y\new.mdb.
        SqlCode += ",ztpath+'\'+code+'\' + cstr([year])+'\new.mdb'"

        SqlCode += " from l_ztb"
        ' Column positions matter below: 0 is the code, 1 the name with the year in brackets, 2
        ' the unit and 3 the database path.
        SqlCode += " order by 1,2"
        mFormInfo.MyP8Client.ConnectionString = ConnString
        mFormInfo.MyP8Client.CommandText = SqlCode
        AcctFileData = mFormInfo.MyP8Client.GetDataTable()

        AcctData = New DataTable
        AcctData.TableName = "AcctData"
        AcctData.Columns.Add("ZtBh")
        AcctData.Columns.Add("ZtName")
        AcctData.Columns.Add("Database")
        AcctData.Columns.Add("ServerName")
        AcctData.Columns.Add("DBType")
        AcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        AcctData.Columns.Add("DispName")
        AcctData.Columns.Add("Unit")
        If IsNothing(AcctFileData) OrElse AcctFileData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("中网财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        Dim Row As DataRow
        For i = 0 To AcctFileData.Rows.Count - 1
            ' Rows with a blank code are skipped and get no tree node.
            If CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Row = AcctData.NewRow
                Row.Item("ZtBh") = CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                Row.Item("ZtName") = CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                Row.Item("Database") = CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                Row.Item("ServerName") = Me.cobServer.Text
                Row.Item("DBType") = m_DataBaseType
                ' DispName becomes the node text, for example "001|A(Y)", and iniTranPar later
                ' takes the company name from the part after the bar.
                Row.Item("DispName") = CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                Row.Item("Unit") = CommLib.clsComm.xFormat(AcctFileData.Rows(i).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                AcctData.Rows.Add(Row)
            End If
        Next
        Return AcctData
ErrorHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载非帐套文件的账套
    ''' </summary>
    ''' <param name="sFile">非帐套文件</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        Dim Row As DataRow
        Dim AcctData As New DataTable
        AcctData.TableName = "AcctData"
        AcctData.Columns.Add("ZtBh")
        AcctData.Columns.Add("ZtName")
        AcctData.Columns.Add("Database")
        AcctData.Columns.Add("ServerName")
        AcctData.Columns.Add("DBType")
        AcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        AcctData.Columns.Add("DispName")
        AcctData.Columns.Add("Unit")

        ' A missing file gives a table with the columns but no rows; an existing one gives a
        ' single set with code 001, named after the file without its extension.
        If System.IO.File.Exists(sFile) Then
            Row = AcctData.NewRow
            Row.Item("ZtBh") = "001"
            Row.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            Row.Item("Database") = sFile
            Row.Item("ServerName") = Me.cobServer.Text
            Row.Item("DBType") = m_DataBaseType
            Row.Item("DispName") = "001" & "|" & CommLib.clsComm.xGetFileNameWOExt(sFile)
            Row.Item("Unit") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            AcctData.Rows.Add(Row)
        End If
        Return AcctData
    End Function
#End Region
#Region "初始加载年份月份"

    ''' <summary>
    ''' The year range comes from the distinct years in z_pz under m_sConn, taken from the first and
    ''' last rows of the ascending list; the arguments are not used.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim intMaxYear As Integer
        Dim intMinYear As Integer
        ' Called with 0, 0 before the query so the base form starts from an empty range if the
        ' lookup fails.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrorHandle
        Dim Sql As String = "SELECT distinct Year"
        Sql += " FROM z_pz "
        Sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = Sql
        Dim AcctInfoTable As DataTable = mFormInfo.MyP8Client.GetDataTable
        '获得起始年月
        If IsNothing(AcctInfoTable) OrElse AcctInfoTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("中网财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
        Else
            ' With no voucher years the message is shown and both bounds stay 0, so the base form
            ' receives 0, 0 again.
            intMinYear = AcctInfoTable.Rows(0).Item(0)
            intMaxYear = AcctInfoTable.Rows(AcctInfoTable.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(intMinYear, intMaxYear)
        Exit Function
ErrorHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Always offers periods 1 to 12 and takes the year from mFormInfo.iBegYear; the argument is
    ''' not used.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrorHandle
        MyBase.OnLoadPeriod(Nothing)
        Dim minPeriod As Integer
        Dim arrP As New ArrayList

        CurYear = mFormInfo.iBegYear
        ' These set the shared iBegPeriod and iEndPeriod, not the BegPeriod and EndPeriod fields,
        ' which pick them up in OnMyTranProc.
        iBegPeriod = 1
        iEndPeriod = 12
        For minPeriod = iBegPeriod To iEndPeriod
            arrP.Add(minPeriod)
        Next
        MyBase.OnLoadPeriod(arrP)
        Exit Function
ErrorHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


#End Region


#Region "显示帐套结构树"
    ''' <summary>
    ''' Rebuilds the tree from scratch, reading the account list from l_ztb in account style or
    ''' treating the file as one set otherwise, then selects the first node.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        '导入TreeView控件
        TVItems.Nodes.Clear()
        Dim AcctData As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            '取得DataTable
            AcctData = Me.OnLoadAcctFile(sFile)
        Else
            AcctData = Me.OnLoadDataFile(sFile)
        End If
        '对DataTable进行处理
        Dim Node As TreeNode
        Dim i As Integer
        Dim Row As DataRow
        For i = 0 To AcctData.Rows.Count - 1
            Row = AcctData.Rows(i)
            ' Column 5 is DispName; the whole DataRow goes into Tag so OnLoadTreeItem and GetNode
            ' can find the database path.
            Node = TVItems.Nodes.Add(Row.Item(5))
            Node.Tag = AcctData.Rows(i)
        Next
        TVItems.ExpandAll()
        '选中首节点
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrorHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' 加载树
    ''' </summary>
    ''' <param name="e">树节点</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '获取账套信息
        If e.Tag.GetType Is GetType(DataRow) Then
            ' Nodes whose Tag is not a DataRow are ignored; for a row, the path in column 2 must
            ' exist or loading stops after the message.
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            '加载公司名
            Me.txtCustName.Text = e.Text
            If Not IO.File.Exists(mDBName) Then
                CommLib.ModPub.MsgBox("无可用数据", MsgBoxStyle.Information, "")
                Exit Sub
            End If

            ' In server mode the host and credentials come from mFormInfo; otherwise host,
            ' instance and port come from the form boxes, with credentials still from mFormInfo.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            '加载起止年月
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

#End Region

#Region "操作转换"
    ''' <summary>
    ''' Walks the tree depth first and runs iniTranPar on each checked leaf whose Tag is a DataRow,
    ''' so account sets are converted one after another in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim iitem As TreeNode
        Dim bolFind As Boolean
        For Each iitem In e.Nodes
            If iitem.Checked AndAlso iitem.Nodes.Count = 0 AndAlso iitem.Tag.GetType Is GetType(DataRow) Then
                bolFind = True
                Call iniTranPar(iitem)
            Else
                ' Unchecked or non-leaf nodes are searched recursively; a leaf has no children, so
                ' the call returns at once.
                GetNode(iitem)
            End If
        Next
        Return bolFind

    End Function


    ''' <summary>
    ''' Prepares one account set for conversion and then starts the batch for it; the connection
    ''' must be set first because the conversion queries run through mFormInfo.MyP8Client.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        ' A set whose database file is missing is skipped after the message and its batch is not
        ' started.
        If Not IO.File.Exists(mDBName) Then
            CommLib.ModPub.MsgBox("无可用数据", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Takes the text after the first bar, trimmed: "001|A(Y)" gives "A(Y)", and "a|b|c" gives
        ' "b"; text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Unlike OnLoadTreeItem, credentials here come from the UID and PWD boxes, and server mode
        ' passes no host fields.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()


    End Function

    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        ' The progress bar must be created before the tree walk, because each batch reports to
        ' pAvi.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim stepCt As New p8Form.clsProStep(Me)
        ' The total step count comes from the framework's step helper, starting at 0.
        pAvi.xSetProgressStep(stepCt.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Returns True only when every selected step succeeds; any failure or stop leaves through Exit
    ''' Function with the default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolResult As Boolean = False
        ' Refreshes the run settings from the shared values so that changes made on the form after
        ' construction take effect.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolResult = False


        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 1 to 12 the definition file
        ' gets 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then Exit Function
        pAvi.xAddStep()

        '转换单位核算信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file type is selected, in this order; the project,
            ' account, balance and voucher queries need the TmpTable_P and iMaxProjectCount that
            ' OnTranProjectType fills, and without it they keep their earlier values (0 and an
            ' empty table at first).
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            '转换项目信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '转换科目信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '转换总账期初
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '转换总账凭证
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then

                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        Return True
    End Function

#End Region

    ''' <summary>
    ''' 转换会计期间
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim SqlStr As String = ""
        OnTranPeriod = False

        ' Writes 12 monthly periods for CurYear; a failed export or a stopped progress bar ends
        ' the step with False before its progress step is added.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim SqlStr As String = ""
        Dim SelStr As String = ""
        OnTranProjectType = False

        SqlStr = "select hs_id"
        SqlStr += " from z_hs "
        SqlStr += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SqlStr
        ' Fills the shared type list and its count; only this step sets them, so it must come
        ' before every step that builds per-type columns.
        TmpTable_P = mFormInfo.MyP8Client.GetDataTable
        iMaxProjectCount = TmpTable_P.Rows.Count
        SelStr = "select hs_id"
        SelStr += ",hs_name"
        SelStr += " from z_hs "
        SelStr += " order by 1"
        ' The project type file is written through xExportZeroFile, which takes only the path, the
        ' file type and the progress bar.
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, pAvi) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        Dim i As Integer

        Dim SqlStr As String = ""
        OnTranProject = False
        SqlStr = ""
        ' Builds one select per type from that type's own table z_hs_<id>; types 01 and 02 give
        ' "select '01',hscode,hsname,'',1,1 from z_hs_01 union all select '02',... from z_hs_02
        ' order by 1,2".
        For i = 0 To iMaxProjectCount - 1
            If i <> 0 Then SqlStr &= vbNewLine & " union all " & vbNewLine
            SqlStr &= " select '" & TmpTable_P.Rows(i).Item(0) & "'"
            SqlStr &= ",hscode"
            SqlStr &= ",hsname"
            SqlStr &= ",'',1,1"
            SqlStr &= " from z_hs_" & TmpTable_P.Rows(i).Item(0)
        Next
        SqlStr &= " order by 1,2"
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 转换会计科目
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim i As Integer
        Dim SqlStr As String = ""
        OnTranAccount = False

        SqlStr = "SELECT code"
        SqlStr &= ",name"
        SqlStr &= ",class"
        ' Direction 2 maps to -1 and any other value to 1; len(hs) gives the length of the
        ' account's accounting type string.
        SqlStr &= ",iif(jd=2,-1,1) "
        SqlStr &= ",len(hs)"
        For i = 0 To iMaxProjectCount - 1
            ' Adds one column per type holding the id when the account's hs text contains it, or
            ' '' otherwise; with types 01 and 02 and hs = "01" the columns are '01' and ''.
            SqlStr &= ",iif(hs like '%" & TmpTable_P.Rows(i).Item(0) & "%' , '" & TmpTable_P.Rows(i).Item(0) & "','')"
        Next
        SqlStr &= " FROM z_kemu"
        SqlStr &= " Order by 1"

        ' The type count is passed with the query, so the exporter receives the same number of
        ' per-type columns that the loop above appended.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, SqlStr, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 转换会计主体总账余额
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim SqlStr As String = ""
        OnTranGLBal = False

        ' With the framework's ledger balance option on, every period in the range is exported
        ' with monthly totals; otherwise only opening balances of BegPeriod are exported.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                SqlStr = "select y.code as KMDM,"
                SqlStr &= i
                ' The sign is the account direction factor times (1 - y.jd*2), which maps y.jd 0
                ' to 1 and 1 to -1; for an account with jd = 2 and a row with y.jd = 1, the result
                ' is (-1)*(-1) = 1.
                SqlStr &= ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.init as QCYE"
                SqlStr &= ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.numinit as QCSL"
                SqlStr &= ",J as JFLJJE"
                SqlStr &= ",D as DFLJJE"
                SqlStr &= ",Num_J as JFLJSL"
                SqlStr &= ",Num_D as DFLJSL"
                SqlStr &= " FROM z_yu y"
                SqlStr &= " inner join z_kemu k on y.code = k.code"
                SqlStr &= " where y.month = " & i
                SqlStr &= " ORDER BY 1"
                ' The flag is False only for the first period's call and True for every later
                ' period.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SqlStr, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                Else
                    If pAvi.xStoped Then
                        Exit Function
                    End If
                End If
            Next
            pAvi.xAddStep()
        Else
            ' Puts one empty column per accounting type between the code and the amounts, so the
            ' layout matches the per-type width passed to the exporter.
            SqlStr = "select y.code"
            For i = 0 To iMaxProjectCount - 1
                SqlStr &= ",''"

            Next
            SqlStr &= ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.init "
            SqlStr &= ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.numinit"
            SqlStr &= " FROM z_yu y"
            SqlStr &= " inner join z_kemu k on y.code = k.code"
            SqlStr &= " where y.month = " & BegPeriod
            SqlStr &= " ORDER BY 1"
            ' Extends "ORDER BY 1" with one more position per type; with two types it becomes
            ' "ORDER BY 1,2,3".
            For i = 1 To iMaxProjectCount
                SqlStr &= "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SqlStr, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' 转换会计凭证
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer
        Dim SqlStr As String = ""
        OnTranGLVoucher = False

        ' Each detail line is joined to its voucher header on year, month, sign and number; the
        ' leading NULL fills the first column of the export layout.
        SqlStr = "SELECT NULL"
        SqlStr &= ",DateSerial(m.year,m.month, m.day)"
        SqlStr &= ",m.month"
        SqlStr &= ",m.sign"
        SqlStr &= ",m.Number"
        SqlStr &= ",m.bills"
        SqlStr &= ",v.code"
        ' One column per accounting type is read from v.hs_<id>, in the same order as TmpTable_P.
        For i = 0 To iMaxProjectCount - 1
            SqlStr &= ",v.hs_" & TmpTable_P.Rows(i).Item(0)
        Next
        SqlStr &= ",v.fnote"
        ' Flag 0 puts the amount and quantity in the debit columns and flag 1 in the credit
        ' columns; a line with flag 1 and money 100 gives 0 and 100, and any other flag gives
        ' zeros in both.
        SqlStr &= ",iif(v.flag=0, v.money,0)"
        SqlStr &= ",iif(v.flag=1, v.money,0)"
        SqlStr &= ",iif(v.flag=0, v.Quantity,0)"
        SqlStr &= ",iif(v.flag=1, v.Quantity,0)"
        SqlStr &= ",m.maker"
        SqlStr &= " FROM z_pz02 v"
        SqlStr &= " inner join z_pz m on m.Year=v.Year and m.Month=v.Month and m.sign=v.sign and m.Number=v.Number"
        SqlStr &= " Where m.Year=" & CurYear
        SqlStr &= " and m.month between " & BegPeriod & " and " & EndPeriod
        ' The order keeps each voucher's lines together and in their recorded order.
        SqlStr &= " order by v.Year,v.Month,v.sign,v.Number,v.Records_no"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SqlStr, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function


    ''' <summary>
    ''' 检查导出文件类型是否在导出类型列表中
    ''' </summary>
    ''' <param name="i">导出文件类型</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double, and ArrayList.Contains compares with Equals, so a
        ' match needs the list entry stored as a Double with the same value.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
