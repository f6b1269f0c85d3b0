' Lists financial account-set databases on a SQL Server instance, loads the years and months found
' in the selected database's voucher table, and exports that data to files through mExportClass.
' OnLoadTree fills the tree using OnLoadAcct or OnLoadAcctMore, depending on m_eLoadType. Each
' node's Tag is a DataRow whose column 2 is the database name. Selecting a node builds m_sConn and
' reloads years and periods. OnTranProc creates the progress object pAvi and walks the checked
' leaves through GetNode and iniTranPar, which point the shared mFormInfo.MyP8Client at each
' database before calling the base batch. OnMyTranProc then runs the export steps in a fixed
' order, and they read the shared CurYear, BegPeriod, EndPeriod, sExportPath and pAvi.
Imports CommLib
Imports p8Form
Imports p8Form.frmP8Form

Public Class frmXPSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one client behind every
    ''' query here, so its connection string is reset before each query.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' The DataRow of the account node last selected or processed. Column 2 holds the database
    ''' name.
    ''' </summary>
    Private vAcct As DataRow

    '-------------  夕普 专用变量   ------------------
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These three start from the shared settings when the form is built. OnMyTranProc refreshes
    ''' them before each export, and OnLoadPeriod also overwrites CurYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into the DBType column of the account rows. OnLoadTree overwrites it from mFormInfo.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    ''' <summary>
    ''' Connection string for the selected account database, built in OnLoadTreeItem and iniTranPar.
    ''' The year, period and export queries depend on it.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""

    ''' <summary>
    ''' Filled by xSQL_FindDB. Item 0 is a DataTable whose first column is read as database names.
    ''' </summary>
    Dim SvAcct As New ArrayList()

    ''' <summary>
    ''' Calls the base once with Nothing, then again with mFormInfo configured for database
    ''' collection, the Fin export type and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim arr As New ArrayList

        Return arr
    End Function

    ''' <summary>
    ''' Always returns False, so no automatic search takes place.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo MyERR
        Return False
MyERR:
    End Function

    ''' <summary>
    ''' Connects to master and finds the databases that contain table cw_分录. It reads each one's
    ''' sys_Registry account-name value in a single UNION ALL query and returns one row per database
    ''' with a non-blank name.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo MyERR
        Dim dtData As DataTable = Nothing
        Dim vData As DataTable = Nothing
        Dim sSQL As String
        Dim iCount As Integer

        Dim m_sConnAll As String
        ' True builds the connection from the server combo box; otherwise the IP, instance and
        ' port boxes are used.
        If Me.bolConWithServer = True Then
            m_sConnAll = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConnAll = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConnAll
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "cw_分录", 0)
        iCount = CType(SvAcct(0), DataTable).Rows.Count

        dtData = New DataTable
        dtData.TableName = "AcctData"
        dtData.Columns.Add("ZtBh")
        dtData.Columns.Add("ZtName")
        dtData.Columns.Add("Database")
        dtData.Columns.Add("ServerName")
        dtData.Columns.Add("DBType")
        dtData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtData.Columns.Add("DispName")

        If iCount > 0 Then
            sSQL = ""
            For i As Integer = 0 To iCount - 1
                If i <> 0 Then
                    sSQL = sSQL & vbCrLf & " Union All " & vbCrLf
                End If
                ' Each database name appears both as a literal first column and as a bracketed
                ' three-part name. For databases A and B the query becomes "select 'A',Value from
                ' [A].dbo.sys_Registry ... Union All select 'B',Value from [B]...", and the final
                ' order by 1 sorts the whole union by database name.
                sSQL = sSQL & " select '" & CType(SvAcct(0), DataTable).Rows(i).Item(0) & "',Value "
                sSQL = sSQL & " from [" & CType(SvAcct(0), DataTable).Rows(i).Item(0) & "].dbo.sys_Registry where Code='sys\AccountName'"
            Next
            sSQL += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = m_sConnAll
            mFormInfo.MyP8Client.CommandText = sSQL
            vData = mFormInfo.MyP8Client.GetDataTable()
            ' A query with no rows returns Nothing, and OnLoadTree then leaves the tree empty.
            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                ModPub.MsgBox("无夕普财务软件帐套信息!", MsgBoxStyle.Information, "")
                Return Nothing
            End If

            For i As Integer = 0 To vData.Rows.Count - 1
                ' Every row gets ZtBh "001", so an account named X displays as "001|X". iniTranPar
                ' later splits on "|" to recover X.
                If (clsComm.xFormat(vData.Rows(i).Item(0)) <> "") Then
                    Dim drAcct As DataRow
                    drAcct = dtData.NewRow
                    drAcct.Item("ZtBh") = "001"
                    drAcct.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(1))
                    drAcct.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(0))
                    ' ServerName comes from the combo box even when the connection was built from
                    ' IP and port.
                    drAcct.Item("ServerName") = cobServer.Text
                    drAcct.Item("DBType") = m_DataBaseType
                    drAcct.Item("DispName") = "001|" & clsComm.xFormat(vData.Rows(i).Item(1))
                    dtData.Rows.Add(drAcct)
                End If
            Next
            Return dtData
        Else
            ModPub.MsgBox("无夕普财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Return Nothing
        End If
        Exit Function
MyERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Lists all databases from sysdatabases except the excluded names. It then queries each
    ''' database's sysobjects in one UNION ALL for user tables whose upper-cased name starts with
    ''' CW_凭证. The database name is repeated in columns n1 to n3, and a database yields one row per
    ''' matching table.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo MyERR
        Dim dtData As DataTable = Nothing
        Dim vData As DataTable = Nothing
        Dim sSQL As String
        Dim m_sConnAll As String
        If Me.bolConWithServer = True Then
            m_sConnAll = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConnAll = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' upper() makes the exclusion case-insensitive, so "master" and "Master" are both dropped.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = m_sConnAll
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()
        sSQL = ""
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("无夕普财务软件帐套信息!", MsgBoxStyle.Information, "")
            ' dtData is still Nothing at this point.
            Return dtData
        End If
        For i As Integer = 0 To vData.Rows.Count - 1
            If sSQL <> "" Then
                sSQL += vbCrLf & " union all "
            End If
            'Database Name
            sSQL = sSQL & " select '" & clsComm.xFormat(vData.Rows(i).Item(0)) & "' n1"
            'Acct_name
            sSQL = sSQL & ",'" & clsComm.xFormat(vData.Rows(i).Item(0)) & "' n2"
            sSQL = sSQL & ",'" & clsComm.xFormat(vData.Rows(i).Item(0)) & "' n3"
            sSQL = sSQL & " from [" & clsComm.xFormat(vData.Rows(i).Item(0)) & "].dbo.sysobjects "
            sSQL += " where upper(name) like 'CW_凭证%' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL += " order by 1"
        End If

        If sSQL = "" Then
            ModPub.MsgBox("无夕普财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dtData
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConnAll
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()

        dtData = New DataTable
        dtData.TableName = "AcctData"
        dtData.Columns.Add("ZtBh")
        dtData.Columns.Add("ZtName")
        dtData.Columns.Add("Database")
        dtData.Columns.Add("ServerName")
        dtData.Columns.Add("DBType")
        dtData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtData.Columns.Add("DispName")

        If Not IsNothing(vData) AndAlso vData.Rows.Count <> 0 Then
            For i As Integer = 0 To vData.Rows.Count - 1
                If (clsComm.xFormat(vData.Rows(i).Item(0)) <> "") Then
                    Dim drAcct As DataRow
                    drAcct = dtData.NewRow
                    ' Numbers come from the row index. The third row gets "003", and a skipped
                    ' blank row still uses up its number.
                    drAcct.Item("ZtBh") = Format(i + 1, "000")
                    drAcct.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(0))
                    drAcct.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(0))
                    drAcct.Item("ServerName") = cobServer.Text
                    drAcct.Item("DBType") = m_DataBaseType
                    drAcct.Item("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vData.Rows(i).Item(0))
                    dtData.Rows.Add(drAcct)
                End If
            Next
            Return dtData
        Else
            ' Shown when the per-database query returns no rows; Nothing is returned.
            ModPub.MsgBox("无海信ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return Nothing
        End If
        Exit Function
MyERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the base with (0,0), reads the distinct years of 期号 in
    ''' cw_凭证 through m_sConn, and passes the first and last rows of the ascending result as the
    ''' range. With three years, the first becomes the start and the third the end.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo MyERR
        Dim vData As DataTable = Nothing
        Dim iBegYear As Integer
        Dim iEndYear1 As Integer
        Dim sSQL As String = ""

        sSQL = "Select distinct year(期号)"
        sSQL += " from cw_凭证 order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()


        ' With no rows, both locals stay 0, so the base receives (0,0) after the message.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = vData.Rows(0).Item(0)
            iEndYear1 = vData.Rows(vData.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function
MyERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Uses mFormInfo.iBegYear as the year and also stores it in CurYear. It collects the distinct
    ''' months of 期号 for that year in ascending order and passes them to the base. The list is empty
    ''' when there are no rows.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim vData As DataTable = Nothing
        Dim vPeriod As New ArrayList
        Dim sSQL As String = ""

        CurYear = Me.mFormInfo.iBegYear

        sSQL = "Select distinct month(期号)"
        sSQL += " from cw_凭证 "
        sSQL += " Where year(期号) = " & CurYear
        sSQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To vData.Rows.Count - 1
                vPeriod.Add(vData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(vPeriod)
    End Function

    ''' <summary>
    ''' Picks the loader from m_eLoadType and adds each row as a top-level node. Column 5 (DispName)
    ''' becomes the node text and the DataRow becomes its Tag; the tree is then expanded and its
    ''' first account selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo MyERR

        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim dtAcct As DataTable = Nothing
        If Me.m_eLoadType = eLoadType.Acct Then
            dtAcct = Me.OnLoadAcct
        ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
            dtAcct = Me.OnLoadAcctMore
        End If
        ' Nothing from a loader, or any other load type, leaves the cleared tree empty.
        If IsNothing(dtAcct) Then Exit Sub

        For i As Integer = 0 To dtAcct.Rows.Count - 1
            Dim subItem As TreeNode = TVItems.Nodes.Add(dtAcct.Rows(i).Item(5))
            subItem.Tag = dtAcct.Rows(i)
        Next

        TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
MyERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It points the client at that row's database, then
    ''' loads years before periods, because the period query uses the year settings.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSQL As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text

            '--取数
            If Me.bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. Each checked leaf tagged with a DataRow is handed to iniTranPar,
    ''' and every other node is searched recursively. It accepts a TreeView or a TreeNode, since
    ''' both expose Nodes through late binding.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim objExecute As TreeNode

        For Each objExecute In e.Nodes
            If (objExecute.Checked = True) AndAlso (objExecute.Nodes.Count = 0) AndAlso (objExecute.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                Me.iniTranPar(objExecute)
            Else
                GetNode(objExecute)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account for export. The company name is the trimmed text after "|", so "001|X"
    ''' gives "X"; text without "|" is used whole. The connection is set before OnTranBatch, so each
    ''' checked account is exported in tree order against its own database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If (InStr(e.Text, "|") > 0) Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If
        If Me.bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when input validation fails. pAvi is created and attached to mFormInfo before the tree
    ''' walk, because every export step calls xAddStep and xStoped on it.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not Me.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iNoBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        GetNode(Me.TVItems)
        Me.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Reloads year, period range, export path and export types from the shared settings. It writes
    ''' the definition file with a period count of EndPeriod - BegPeriod + 1, so periods 3 to 5 give
    ''' 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bResult As Boolean = False

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo

        bResult = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If

        ' Counts one progress step for the definition file.
        pAvi.xAddStep()
        ' The steps run in this fixed order, each only when its file type is selected. A False
        ' from one step ends the export before the later ones.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        ' This is reached only when every selected step returned True.
        mExportClass.OnExportOK()
        bResult = True
        Return bResult
    End Function

    ''' <summary>
    ''' Each step function returns False when its export fails or the progress reports a stop.
    ''' Otherwise it adds one progress step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        ' Passes an empty query string for this file type.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        ' The third column is the first character of Code, so code 1001 gives 1. The fifth column
        ' is the constant 0.
        sSQL = "SELECT Code, Name ,left(Code,1), 余额方向,0 FROM cw_科目 order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False

        '科目封存的情况下
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod)) = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Opening balances come from audited vouchers (审核人 not null) whose 期号 falls before the
            ' first day of BegPeriod, grouped by account code. With debit 100, credit 40 and 余额方向
            ' 1 the result is 60; with 余额方向 -1 it is -60.
            sSQL = "select km.code,sum(借方金额*km.余额方向) - sum(贷方金额*km.余额方向),0"
            sSQL += " from cw_分录 fl"
            sSQL += " left join cw_凭证 pz on fl.凭证_ID = pz.ID"
            sSQL += " left join cw_科目 km on fl.科目_ID = km.ID"
            sSQL += " where pz.审核人 is not null"
            ' For CurYear Y and BegPeriod 3 this becomes 期号 < 'Y-03-01'.
            sSQL += " and pz.期号 < '" & CurYear & "-" & Format(BegPeriod, "00") & "-01'"
            sSQL += " group by km.code"
            sSQL += " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' The columns are: blank, date as yyyy-mm-dd (style 23), month of 期号, blank, voucher
        ' number, attachment count, account code, summary, debit, credit, 0, 0 and preparer.
        sSQL = "SELECT ''"

        sSQL += ",convert(varchar(10),cw_凭证.日期,23)"
        sSQL += ",month(cw_凭证.期号)"

        sSQL += ",''"
        sSQL += ",cw_凭证.号"
        sSQL += ",cw_凭证.附件张数"
        sSQL += ",cw_科目.Code"
        sSQL += ",cw_分录.摘要"
        sSQL += ",cw_分录.借方金额 "
        sSQL += ",cw_分录.贷方金额"
        sSQL += ",0"
        sSQL += ",0 "
        sSQL += ",cw_凭证.制单人"
        sSQL += " FROM cw_凭证 INNER JOIN cw_分录 "
        sSQL += " ON cw_凭证.ID = cw_分录.凭证_ID "
        sSQL += " INNER JOIN cw_科目 ON cw_分录.科目_ID = cw_科目.ID "

        ' Keeps vouchers of CurYear whose month lies from BegPeriod to EndPeriod inclusive.
        sSQL += " where ( year(cw_凭证.期号)=" & CurYear & " ) and ( month(cw_凭证.期号) between " & BegPeriod & " and " & EndPeriod & " ) "
        ' Column 4 is a constant blank, so rows sort by month, then voucher number, then date.
        sSQL += " order by 3,4,5,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the selected export file types include the numeric value of the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps the dialect's null-replacement expression for m_DataBaseType, with "0" as the default
    ''' replacement.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
