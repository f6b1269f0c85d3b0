' Exports account data from SQL Server accounting databases into export files, and drives the
' form's account, year and period pickers. OnLoadTree asks OnLoadAcctMore for every database on
' the server that holds a user table named Dlyndx, and puts one tree node per database in TVItems.
' Picking a node (OnLoadTreeItem) builds m_sConn for that database and reloads the year and period
' lists from T_GBL_MonthProc. OnTranProc walks the checked nodes through GetNode and iniTranPar;
' iniTranPar points the shared client at each database and calls the base batch routine.
' OnMyTranProc writes the define file and then each selected finance and inventory file in a fixed
' order. Each OnTran* step writes one file, returns False at the first export failure or when the
' user stops, and advances the shared progress bar pAvi by one step.
Imports System.Windows.Forms
Imports CommLib
Imports p8Form.clsform
Imports CommLib.clsStr
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports p8Form

''' <summary>
''' Form that collects account data; every query runs through the single client in
''' mFormInfo.MyP8Client, whose ConnectionString is switched between master, the picked account
''' database and each checked database.
''' </summary>
Public Class frmGJPCMSQSQL

    '取手工输入的帐套信息时，需要的参数
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' DataRow of the account now picked or being exported; column 2 is the "Database" column built
    ''' in OnLoadAcctMore.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc and shared by every export step for tip text, step
    ''' counting and the stop check.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the global year and period values when the form is built, and
    ''' OnMyTranProc reloads them before each export, so the SQL uses the user's latest choice.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into the DBType column of every account row, and replaced in OnLoadTree by the type
    ''' chosen on the form.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Dimension count passed to the account, balance and voucher exports; it matches the four
    ''' codes BM, XM, GR and WL used by the project exports.
    ''' </summary>
    Private iMaxProjectCount As Integer = 4
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string of the picked account database. OnLoadYear and OnLoadPeriod query it, so
    ''' OnLoadTreeItem or iniTranPar must set it first.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Database name taken from the picked tree node's row and used to build m_sConn.
    ''' </summary>
    Private mDBName As String = ""
    Private sVersion As String
    Private BegDate, EndDate As String

    ''' <summary>
    ''' Sets the form up for database collection on SQL Server with the finance and inventory export
    ''' groups. The base is called first with Nothing and then again with the filled mFormInfo.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsform)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_Inv}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No server discovery: an empty list is returned, so servers must be typed in by hand.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo error1
        Dim arrServer As New ArrayList()
        Return arrServer
error1:
    End Function

    ''' <summary>
    ''' Automatic search is never done; False is returned whatever StartPara holds.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo error1
        Return False
error1:
    End Function

    ''' <summary>
    ''' Wrapper around OnLoadAcctMore. Any error shows a message box, and the result is Nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo error1
        Return OnLoadAcctMore()
error1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Builds the account table in two queries against master. The first lists the user databases
    ''' and the second keeps only those that hold a Dlyndx user table. On no databases, no matches
    ''' or any error, the function returns Nothing, because of the assignment just below. Callers
    ''' such as OnLoadTree test for that.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo error1
        Dim VacctMore As DataTable
        Dim vData As DataTable = Nothing
        Dim vData1 As DataTable = Nothing
        Dim TmpData As DataTable = Nothing
        Dim vAcctTemp As DataRow
        Dim strSQL As String
        ' Sets the default return value to Nothing, so every Exit Function below returns Nothing.
        OnLoadAcctMore = vData

        ' Connection to master on the chosen server. The server-combo form is used when
        ' bolConWithServer is set, and IP, instance and port otherwise.
        Dim tmpDatabase As String
        If bolConWithServer = True Then
            tmpDatabase = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            tmpDatabase = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        strSQL = ""

        strSQL = " Select name "
        strSQL = strSQL & " from sysdatabases "
        ' Skips system databases and a fixed list of other names. upper() makes the test
        ' case-insensitive.
        strSQL = strSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        strSQL = strSQL & " Order by name "

        mFormInfo.MyP8Client.ConnectionString = tmpDatabase
        mFormInfo.MyP8Client.CommandText = strSQL
        vData1 = mFormInfo.MyP8Client.GetDataTable

        strSQL = ""
        If IsNothing(vData1) OrElse vData1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无管家婆财贸双全软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' One SELECT per database, joined with Union All. Each returns the database name in four
        ' columns, but only when [db].dbo.sysobjects has a user table (type 'U') named Dlyndx. For
        ' databases A and B the query becomes select 'A' n1,... from [A].dbo.sysobjects where ...
        ' Union All select 'B' ... order by 1, and it yields rows only for the databases that have
        ' the table.
        For i As Integer = 0 To vData1.Rows.Count - 1
            If strSQL <> "" Then
                strSQL = strSQL & " Union All "
            End If
            strSQL = strSQL & " select '" & xFormat(vData1.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n1"
            strSQL = strSQL & ",'" & xFormat(vData1.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n2"
            strSQL = strSQL & ",'" & xFormat(vData1.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n3"
            strSQL = strSQL & ",'" & xFormat(vData1.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n4"
            ' The name is put inside square brackets, so database names with spaces still parse as
            ' a three-part object name.
            strSQL = strSQL & " from [" & xFormat(vData1.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "].dbo.sysobjects "
            strSQL = strSQL & " where name ='Dlyndx' and type ='U'"
        Next
        If strSQL <> "" Then
            strSQL = strSQL & " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = tmpDatabase
        mFormInfo.MyP8Client.CommandText = strSQL

        vData = mFormInfo.MyP8Client.GetDataTable

        '创建帐套数据表
        VacctMore = New DataTable
        VacctMore.TableName = "AcctData"

        VacctMore.Columns.Add("ZtBh")
        VacctMore.Columns.Add("ZtName")
        VacctMore.Columns.Add("Database")
        VacctMore.Columns.Add("ServerName")
        VacctMore.Columns.Add("DBType")
        ' The type is set after the column exists. It works because the table has no rows yet.
        VacctMore.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        VacctMore.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无管家婆财贸双全软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Numbers come from the row index, so the third row becomes ZtBh "003" and DispName
        ' "003|name". A row skipped for a blank name leaves a gap in the numbering.
        For i As Integer = 0 To vData.Rows.Count - 1
            If xFormat(vData.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vAcctTemp = VacctMore.NewRow
                vAcctTemp.Item("ZtBh") = Format(i + 1, "000")
                vAcctTemp.Item("ZtName") = xFormat(vData.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                vAcctTemp.Item("Database") = xFormat(vData.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                ' ServerName always comes from cobServer, even when the connection was built from
                ' IP and instance.
                vAcctTemp.Item("ServerName") = cobServer.Text
                vAcctTemp.Item("DBType") = m_DataBaseType
                vAcctTemp.Item("DispName") = Format(i + 1, "000") & "|" & xFormat(vData.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                VacctMore.Rows.Add(vAcctTemp)
            End If
        Next
        Return VacctMore
error1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Fills the year range from the distinct years in T_GBL_MonthProc of the picked database
    ''' (m_sConn). The base is first called with 0, 0 to reset it, and then with the real range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '调用父过程
        MyBase.OnLoadYear(0, 0)

        Dim strSQL As String
        Dim tmpdata As DataTable
        Dim tmpBegYear As Integer
        Dim tmpEndYear As Integer

        On Error GoTo error1
        strSQL = ""
        strSQL = "Select distinct year  "
        strSQL = strSQL & " from T_GBL_MonthProc"
        strSQL = strSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL

        tmpdata = mFormInfo.MyP8Client.GetDataTable

        ' Because the query sorts ascending, the first row holds the earliest year and the last
        ' row the latest. With no rows both values stay 0, and the base gets 0, 0 after the
        ' message.
        If IsNothing(tmpdata) OrElse tmpdata.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            tmpBegYear = CInt(tmpdata.Rows(0).Item(0))
            tmpEndYear = CInt(tmpdata.Rows(tmpdata.Rows.Count - 1).Item(0))
        End If
        '调用父过程
        MyBase.OnLoadYear(tmpBegYear, tmpEndYear)
        Exit Function
error1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Loads the periods of the base form's starting year (mFormInfo.iBegYear) only, then passes
    ''' them to the base. The base is first called with Nothing to clear the old list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo error1

        '调用父过程
        MyBase.OnLoadPeriod(Nothing)

        Dim tmpYear As Integer
        Dim strSQL As String
        Dim vData As DataTable
        Dim arrPeriod1 As ArrayList = New ArrayList

        strSQL = ""
        tmpYear = mFormInfo.iBegYear
        ' A period longer than two characters is cut to its last two, so a value such as 123405
        ' gives 05, while 5 stays 5. Distinct and sort then work on these short values.
        strSQL = "Select distinct case when len(period)>2 then right(period,2) else period end "
        strSQL = strSQL & " from T_GBL_MonthProc"
        strSQL = strSQL & " Where Year=" & CStr(tmpYear)
        strSQL = strSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL

        vData = mFormInfo.MyP8Client.GetDataTable

        ' On no rows, a message is shown and the base still gets an empty list.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To vData.Rows.Count - 1
                arrPeriod1.Add(vData.Rows(i).Item(0))
            Next
        End If

        '调用父过程
        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function
error1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds TVItems with one top-level node per account. The node text is DispName and the
    ''' whole DataRow is stored in Tag, which OnLoadTreeItem and GetNode test for later. After
    ''' expanding, the first account is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo error1
        '调用父过程
        MyBase.OnLoadTree(Nothing)
        ' Read before OnLoadAcctMore, so the new rows carry the database type now chosen on the
        ' form.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tmpAcct As DataTable = Nothing
        tmpAcct = OnLoadAcctMore()
        If IsNothing(tmpAcct) Then Exit Sub
        For i As Integer = 0 To tmpAcct.Rows.Count - 1
            Dim TVNode As TreeNode = TVItems.Nodes.Add(tmpAcct.Rows(i).Item(5))
            TVNode.Tag = tmpAcct.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
error1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Runs when a node is picked. Only nodes whose Tag is a DataRow are acted on. It points the
    ''' shared client at that account's database and then reloads the years and periods, in that
    ''' order, because OnLoadPeriod uses the starting year that OnLoadYear sets.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' A node with no Tag would fail here. Every node added by OnLoadTree has a DataRow Tag.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = DirectCast(e.Tag, DataRow)
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first; e is a TreeView or a TreeNode, and both expose Nodes through
    ''' late binding. For each checked leaf node with a DataRow Tag, iniTranPar runs, so the
    ''' accounts are exported one after another in tree order. Other nodes are searched further
    ''' down.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each TVNode As TreeNode In e.Nodes
            If TVNode.Checked = True AndAlso TVNode.Nodes.Count = 0 AndAlso TVNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(TVNode)
            Else
                GetNode(TVNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Gets one checked account ready and starts the base batch for it. It sets vAcct, mDBName,
    ''' sCompanyName and the shared connection, so everything the export steps read now points at
    ''' this database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = DirectCast(e.Tag, DataRow)
        mDBName = vAcct.Item(2)
        ' The company name is the part after the bar, so "003|name" gives "name". Text without a
        ' bar is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Starts the export. It stops at once if the input check fails. Then it creates a one-bar
    ''' progress object whose total step count comes from clsProStep, runs every checked account
    ''' through GetNode, and then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        ' The progress object must exist before GetNode, because every export step calls into
        ' pAvi.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim D = New clsProStep(Me)
        pAvi.xSetProgressStep(D.OnGetSetp, 0)
        GetNode(TVItems)

        OnTranBatchOK()
    End Function



    ''' <summary>
    ''' Exports one account. The define file comes first, then each selected finance file, then each
    ''' selected inventory file, in a fixed order. The first step that fails or is stopped ends the
    ''' run with False, and the files after it are not written. OnExportOK is called and True
    ''' returned only after every selected step has finished.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        '初始化公共变量
        Dim bolRes As Boolean = False
        ' Reloads the period range, export path and chosen groups from the globals, so each
        ' account in a batch uses the current settings.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolRes = False

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The fifth argument is the number of periods: BegPeriod 1 and EndPeriod 12 give 12 - 1 +
        ' 1 = 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                        EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, _
                                        "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        '财务信息导出
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '导出时间信息
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '导出项目类型信息
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '导出项目信息
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            '导出科目信息
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            '导出科目余额信息
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            '导出记帐凭证信息
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If


        '进销存信息导出
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then
            '导出商品分类信息
            If CheckExportFile(eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then Exit Function
            End If

            '导出商品类型信息
            If CheckExportFile(eExportFileType.iExportICType) Then
                If Not OnTranICType() Then Exit Function
            End If

            '导出商品信息
            If CheckExportFile(eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then Exit Function
            End If

            '导出仓库信息
            If CheckExportFile(eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then Exit Function
            End If

            '导出业务类型信息
            If CheckExportFile(eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then Exit Function
            End If

            '导出期初库存信息
            If CheckExportFile(eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then Exit Function
            End If

            '导出库存流水账
            If CheckExportFile(eExportFileType.iExportICList) Then
                If Not OnTranICList() Then Exit Function
            End If

            '导出采购发票账
            If CheckExportFile(eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then Exit Function
            End If

            '导出销售发票账
            If CheckExportFile(eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then Exit Function
            End If
        End If

        ' Reached only when every selected step returned True.
        mExportClass.OnExportOK()
        bolRes = True
        OnMyTranProc = bolRes
    End Function

    '导出时间信息
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        strSQL = "select case when len(period)>2 then right(period,2) else period end"
        strSQL = strSQL & ",StartDate"
        strSQL = strSQL & ",EndDate"
        strSQL = strSQL & " from T_GBL_MonthProc "
        strSQL = strSQL & " order by 1"

        ' Each step follows the same shape: the export call returns False on failure, the stop
        ' check follows it, and only after both does the progress bar move by one.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '导出项目类型信息
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        OnTranProjectType = False

        ' iMaxProjectCount also starts at 4 where it is declared, so the account, balance and
        ' voucher exports pass 4 even if the project-type file is not selected.
        iMaxProjectCount = 4
        strSQL = ""
        ' A SELECT with no FROM returns one constant row, so the four Union All parts give exactly
        ' four rows.
        strSQL = " SELECT  distinct 'BM' "
        strSQL = strSQL & ",'部门核算' "
        strSQL = strSQL & " Union All"
        strSQL = strSQL & " SELECT  distinct 'XM' "
        strSQL = strSQL & ",'项目核算' "
        strSQL = strSQL & " Union All"
        strSQL = strSQL & " SELECT  distinct 'GR' "
        strSQL = strSQL & ",'个人核算' "

        strSQL = strSQL & " Union All"
        strSQL = strSQL & " SELECT  distinct 'WL' "
        strSQL = strSQL & ",'往来核算' "
        strSQL = strSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '导出项目信息
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False

        strSQL = "select 'BM'"
        ' The empty string and the two 1 values fill the same fixed columns in every part, so the
        ' Union All column lists line up.
        strSQL = strSQL & ",typeid, FullName,'',1,1"
        strSQL = strSQL & " from Department"
        strSQL = strSQL & " where sonnum=0"
        strSQL = strSQL & " and leveal>0"
        strSQL = strSQL & " and deleted=0"

        strSQL = strSQL & " Union All"
        strSQL = strSQL & " select 'XM',typeid"
        strSQL = strSQL & ", FullName,'',1,1"
        strSQL = strSQL & " from Mtype"
        strSQL = strSQL & " where sonnum=0"
        strSQL = strSQL & " and leveal>0"
        strSQL = strSQL & " and deleted=0"

        strSQL = strSQL & " Union All"
        strSQL = strSQL & " select 'GR',typeid"
        strSQL = strSQL & ", FullName,'',1,1"
        strSQL = strSQL & " from Employee"
        strSQL = strSQL & " where sonnum=0"
        strSQL = strSQL & " and leveal>0"
        strSQL = strSQL & " and deleted=0"

        strSQL = strSQL & " Union All"
        strSQL = strSQL & " select 'WL',typeid"
        strSQL = strSQL & ", FullName,'',1,1"
        strSQL = strSQL & " from Btype"
        strSQL = strSQL & " where sonnum=0"
        strSQL = strSQL & " and leveal>0"
        strSQL = strSQL & " and deleted=0"
        ' Sorts by dimension code and then by typeid, so each code's values are written as one
        ' block.
        strSQL = strSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '科目信息导出
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False

        strSQL = "SELECT c.UserCode"
        strSQL = strSQL & ",c.FullName"
        ' The first character of the account code is written as the class column, so code 1001
        ' goes in class 1.
        strSQL = strSQL & ",left(c.UserCode,1)"
        ' Direction 'd' gives 1 and anything else gives -1. The same sign is used on balances in
        ' OnTranGLBal.
        strSQL = strSQL & ",case when c.direction= 'd' then 1 else -1 end"
        ' Sums the five check flags, so an account with department and client checking gives 2.
        ' CheckBtype and CheckClient both map to the one WL column below.
        strSQL = strSQL & ",cast(c.Checkdep as int)+cast(c.CheckMtype as int)"
        strSQL = strSQL & "+cast(c.CheckEtype as int)+cast(c.CheckClient as int)+ cast(c.CheckBtype as int)"

        strSQL = strSQL & ",case when c.Checkdep=1 then 'BM' else '' end"
        strSQL = strSQL & ",case when c.CheckMtype=1 then 'XM' else'' end"
        strSQL = strSQL & ",case when c.CheckEtype=1 then 'GR' else ''end"
        strSQL = strSQL & ",case when c.CheckBtype=1 or c.CheckClient=1 then 'WL' else ''end "

        ' The table is joined to itself through parrec to get the parent code. A parent below
        ' level 2 is blank, because top-level rows are left out of this file.
        strSQL = strSQL & ",case when m.leveal<2 then '' else m.usercode end"
        ' Levels are shifted down by one, because the top level is skipped: a level-2 account is
        ' written as level 1.
        strSQL = strSQL & ",c.leveal-1"
        ' Accounts with no children are flagged 1, meaning a detail account.
        strSQL = strSQL & ",case when c.soncount=0 then 1 else 0 end"

        strSQL = strSQL & " FROM atypecw c left join atypecw m on c.parrec=m.rec"

        strSQL = strSQL & " where c.leveal>1"            '不为一级科目
        strSQL = strSQL & " and c.deleted=0"            '非已删除科目

        strSQL = strSQL & " Order By 1"

        ' This uses the iExportAccount2 layout and iMaxProjectCount, while the file is selected as
        ' iExportAccount in OnMyTranProc.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '科目余额表信息导出
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim strSQL As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            ' The running-total columns are named by two-digit period. For i = 3, the opening is
            ' (DebitTTL02 - LendTTL02) times the direction sign, the debit is DebitTTL03 -
            ' DebitTTL02 and the credit is LendTTL03 - LendTTL02.
            For i = BegPeriod To EndPeriod
                strSQL = "SELECT UserCode "
                strSQL = strSQL & ", " & i
                strSQL = strSQL & ", (DebitTTL" & Format(i - 1, "00") & " - LendTTL" & Format(i - 1, "00") & " ) * (case when direction= 'd' then 1 else -1 end)"
                strSQL = strSQL & ", 0"
                strSQL = strSQL & ", DebitTTL" & Format(i, "00") & " - DebitTTL" & Format(i - 1, "00")
                strSQL = strSQL & ", LendTTL" & Format(i, "00") & " - LendTTL" & Format(i - 1, "00")
                strSQL = strSQL & ", 0, 0"
                strSQL = strSQL & " FROM atypecw"
                strSQL = strSQL & " where leveal>1"            '不为一级科目
                strSQL = strSQL & " and deleted=0"              '非已删除科目
                strSQL = strSQL & " Order by 1"

                ' The append flag is False only for the first period, so the file is started fresh
                ' once and each later period is added to it.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (i > BegPeriod), 1, "") = False Then
                    Exit Function
                End If
                '判断用户是否点击停止按钮
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
            OnTranGLBal = True
            Exit Function
        End If

        '获取期初余额
        strSQL = "SELECT UserCode "
        strSQL = strSQL & ",'' "
        strSQL = strSQL & ",'' "
        strSQL = strSQL & ",'' "
        strSQL = strSQL & ",'' "
        strSQL = strSQL & ",(DebitTTL" & Format(BegPeriod - 1, "00") & " - LendTTL" & Format(BegPeriod - 1, "00") & " ) * (case when direction= 'd' then 1 else -1 end)"
        strSQL = strSQL & ",0"
        strSQL = strSQL & " FROM atypecw"
        strSQL = strSQL & " where leveal>1"            '不为一级科目
        strSQL = strSQL & " and deleted=0"
        strSQL = strSQL & " Union All"
        '获取部门、项目、个人、往来明细账
        strSQL = strSQL & " SELECT a.UserCode "
        strSQL = strSQL & ",v.projectid "
        strSQL = strSQL & ",v.mtypeid "
        strSQL = strSQL & ",v.etypeid"
        strSQL = strSQL & ",v.btypeid as fCustID"
        strSQL = strSQL & ",v.fBegBal * (case when a.direction= 'd' then 1 else -1 end)"
        strSQL = strSQL & ",0"

        strSQL = strSQL & " FROM atypecw a"
        strSQL = strSQL & " inner join ( "
        strSQL = strSQL & " select v.atypeid, v.projectid,v.mtypeid,v.etypeid,v.btypeid, sum(v.fBal) as fBegBal"
        strSQL = strSQL & " from ("
        strSQL = strSQL & " select atypeid, projectid,mtypeid,etypeid,btypeid, sum(debittotal - lendtotal) as fbal"
        strSQL = strSQL & " from t_CW_DLY "
        strSQL = strSQL & " where period < " & BegPeriod
        ' Only rows with at least one dimension are kept, so this part never repeats the plain
        ' account rows above.
        strSQL = strSQL & " and (btypeid<> ''or projectid<>''or mtypeid<>'' or etypeid<>'') "
        strSQL = strSQL & " group by atypeid, projectid,mtypeid,etypeid,btypeid"
        strSQL = strSQL & " union all"
        ' The initial table's dtypeid is used as projectid, and its btypeid and clientid are
        ' trimmed and joined into one party id, to match the btypeid column of the movement rows.
        strSQL = strSQL & " select atypeid, dtypeid as projectid,mtypeid,etypeid,ltrim(btypeid)+ltrim(clientid) as btypeid, (debitttl00 - lendttl00) as fbal"
        strSQL = strSQL & " from T_CW_Atodini "
        strSQL = strSQL & " where (ltrim(btypeid)+ltrim(clientid))<>'' or dtypeid<>''or mtypeid<>'' or etypeid<>''  "
        strSQL = strSQL & ") v"
        strSQL = strSQL & " group by v.atypeid, v.projectid,v.mtypeid,v.etypeid,v.btypeid"
        ' The inner join drops combinations whose atypeid has no matching atypecw row.
        strSQL = strSQL & ") v on v.atypeid=a.typeid"
        strSQL = strSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    '记帐凭证信息导出
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        '输出记帐凭证分录
        strSQL = "SELECT ''"
        strSQL = strSQL & ",m.[Date]"
        ' The period is cut to two characters as elsewhere, while the filter below compares the
        ' full value.
        strSQL = strSQL & ",case when len(m.period)>2 then right(m.period,2) else m.period end"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",m.VoucherNo"
        strSQL = strSQL & ",m.attach"
        strSQL = strSQL & ",a.UserCode"
        strSQL = strSQL & ",v.projectid"

        strSQL = strSQL & ",v.mtypeid"
        strSQL = strSQL & ",v.etypeid"
        strSQL = strSQL & ",v.btypeid"
        strSQL = strSQL & ",v.comment1"
        strSQL = strSQL & ",v.debittotal"
        strSQL = strSQL & ",v.lendtotal"
        strSQL = strSQL & ",v.debitqty"
        strSQL = strSQL & ",v.lendqty"
        strSQL = strSQL & ",E.name"
        strSQL = strSQL & ",v.dlyorder"
        strSQL = strSQL & " FROM t_CW_DLY v "
        strSQL = strSQL & " inner join T_CW_Dlyndx m on v.vchcode=m.vchcode"
        strSQL = strSQL & " Inner Join atypecw a on v.atypeid=a.typeid"
        strSQL = strSQL & " Inner Join Employee E on m.InputNo=E.typeid"
        ' The filter uses year*100+period. For BegPeriod 3 and EndPeriod 5 it keeps values from
        ' CurYear*100+3 through CurYear*100+5.
        strSQL = strSQL & " WHERE v.period between " & CurYear * 100 + BegPeriod & " and " & CurYear * 100 + EndPeriod
        ' Sorts by short period, then the blank column, then voucher number and date, so the lines
        ' of one voucher stay together.
        strSQL = strSQL & " order by 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '导出商品类型信息
    Private Function OnTranICType() As Boolean
        Dim strSQL As String = ""
        OnTranICType = False

        strSQL = "select typeid "
        strSQL = strSQL & ",FullName "
        strSQL = strSQL & " from t_goodsprop "
        strSQL = strSQL & " where sonnum = 0 "
        strSQL = strSQL & " order by 1"

        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, pAvi) = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICType = True
    End Function

    '导出商品分类信息
    Private Function OnTranICCate() As Boolean
        Dim strSQL As String = ""
        OnTranICCate = False
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICCate = True

    End Function

    '导出商品信息
    Private Function OnTranICItem() As Boolean
        Dim strSQL As String = ""
        OnTranICItem = False

        strSQL = "SELECT userCOde "

        strSQL = strSQL & ",FullName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",GoodsProp"
        strSQL = strSQL & ",Standard"
        strSQL = strSQL & ",Unit1"
        strSQL = strSQL & ",preprice1"
        strSQL = strSQL & ",recprice"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",0"
        strSQL = strSQL & " FROM ptype "
        strSQL = strSQL & " where sonnum = 0 "
        strSQL = strSQL & " Order by 1"

        '-调用有关的导出函数
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICItem = True

    End Function

    '导出仓库信息
    Private Function OnTranICStock() As Boolean
        Dim strSQL As String = ""
        OnTranICStock = False

        strSQL = "SELECT TYPEID"
        strSQL = strSQL & ",FullName"
        strSQL = strSQL & " FROM Stock"
        strSQL = strSQL & " WHERE sonnum = 0 "

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function

        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICStock = True
    End Function


    '导出业务类型信息
    Private Function OnTranICBussType() As Boolean
        Dim strSQL As String = ""
        OnTranICBussType = False

        strSQL = "SELECT vchtype"
        strSQL = strSQL & ",name"
        strSQL = strSQL & ",case when vchtype in('13','34','45','46','71','73','88','100','140','150','161','167','169') then 0 "
        strSQL = strSQL & "  when vchtype in('6','9','11','12','18','23','47','72','87','101','141','151','166','168','170','171') then 1"
        strSQL = strSQL & "  when vchtype in ('17','21','48') then 2 end "
        strSQL = strSQL & " from T_GBL_Vchtype "
        strSQL = strSQL & " where sonnum =0 "
        strSQL = strSQL & " order by 1 "

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBussType = True
    End Function


    '导出期初库存信息
    Private Function OnTranICBal() As Boolean
        Dim strSQL As String = ""
        OnTranICBal = False

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True

    End Function

    '导出库存流水账
    Private Function OnTranICList() As Boolean
        Dim strSQL As String = ""
        OnTranICList = False

        strSQL = "SELECT NULL"
        strSQL = strSQL & ",P.NAME"
        strSQL = strSQL & ",N.NUMBER"                  '凭证编号
        strSQL = strSQL & ",S.[DATE]"                  '日期
        strSQL = strSQL & ",S.ktypeid"                  'K3中的仓库
        strSQL = strSQL & ",S.ktypeid2"                 'K3中的仓库二
        strSQL = strSQL & ",S.Custom1"                 '对方名称
        strSQL = strSQL & ",S.Ptypeid"                   '存货代码
        strSQL = strSQL & ",S.price"                  '单价
        strSQL = strSQL & ",S.Qty"                   '数量
        strSQL = strSQL & ",S.total"                   '金额

        strSQL = strSQL & ",S.discountPrice"                  '售价
        strSQL = strSQL & ",S.discounttotal"                   '售价挂账

        strSQL = strSQL & ",S.comment"                   '摘要
        strSQL = strSQL & ",''"
        strSQL = strSQL & " FROM DlyBuy S "
        strSQL = strSQL & " LEFT JOIN dlyndx N  ON S.Vchcode = N.VchCode "
        strSQL = strSQL & " LEFT JOIN T_GBL_Vchtype P on S.Vchtype=P.Vchtype "
        strSQL = strSQL & " WHERE S.VchType in ('13','34','45','46','71','73','88','100','140','150','161','167','169','6','9','11','12','18','23','47','72','87','101','141','151','166','168','170','171','17','21','48') "

        ' Sorts by date, then type name, then voucher number.
        strSQL = strSQL & " ORDER BY 4,2,3"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICList = True

    End Function

    '导出采购发票账
    Private Function OnTranIC_Buy() As Boolean
        Dim strSQL As String = ""
        OnTranIC_Buy = False

        strSQL = "SELECT NULL"

        strSQL = strSQL & ",S.[DATE]"                  '日期
        strSQL = strSQL & ",P.NAME"
        strSQL = strSQL & ",N.NUMBER"                  '凭证编号
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",S.Custom1"                 '对方名称
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",S.Ptypeid"                   '存货代码
        strSQL = strSQL & ",S.Qty"                   '数量
        strSQL = strSQL & ",Q.Unit1"                   '单位
        strSQL = strSQL & ",S.costPrice"                  '单价
        strSQL = strSQL & ",S.costtotal"                   '金额

        strSQL = strSQL & ",0"
        ' Both tax columns come from TaxPrice minus costPrice: the first divides the difference by
        ' 100 and the second writes it unchanged.
        strSQL = strSQL & ",(S.TaxPrice-S.costprice)/100"
        strSQL = strSQL & ",(S.TaxPrice-S.costprice)"

        strSQL = strSQL & ",N.summary"                   '摘要

        strSQL = strSQL & ",S.comment"                   '摘要
        strSQL = strSQL & ",''"

        strSQL = strSQL & " FROM DlyBuy S "
        strSQL = strSQL & " LEFT JOIN dlyndx N  ON S.Vchcode = N.VchCode "
        strSQL = strSQL & " LEFT JOIN T_GBL_Vchtype P on S.Vchtype=P.Vchtype "
        strSQL = strSQL & " LEFT JOIN Ptype  Q  ON Q.Typeid=S.Ptypeid "
        strSQL = strSQL & " WHERE S.VchType in ('6','34','37','82','142','150') "
        ' Sorts by type name, then date, then voucher number.
        strSQL = strSQL & " Order by 3,2,4"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Buy = True
    End Function

    '导出销售发票账
    Private Function OnTranIC_Sale() As Boolean
        Dim strSQL As String = ""
        OnTranIC_Sale = False

        strSQL = "SELECT NULL"
        strSQL = strSQL & ",S.[DATE]"                  '日期

        strSQL = strSQL & ",P.NAME"
        strSQL = strSQL & ",N.NUMBER"                  '凭证编号
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",S.Custom1"                 '对方名称
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",S.Ptypeid"                 '存货代码
        strSQL = strSQL & ",S.Qty"                   '数量
        strSQL = strSQL & ",Q.Unit1"                   '单位
        strSQL = strSQL & ",S.costPrice"                  '单价
        strSQL = strSQL & ",S.costtotal"                   '金额

        strSQL = strSQL & ",0"
        strSQL = strSQL & ",(S.TaxPrice-S.costprice)/100"
        strSQL = strSQL & ",(S.TaxPrice-S.costprice)"

        strSQL = strSQL & ",N.summary"                   '摘要

        strSQL = strSQL & ",S.comment"                   '摘要
        strSQL = strSQL & ",''"

        strSQL = strSQL & " FROM DlyBuy S "
        strSQL = strSQL & " LEFT JOIN dlyndx N  ON S.Vchcode = N.VchCode "
        strSQL = strSQL & " LEFT JOIN T_GBL_Vchtype P on S.Vchtype=P.Vchtype "
        strSQL = strSQL & " LEFT JOIN Ptype  Q  ON Q.Typeid=S.Ptypeid "
        strSQL = strSQL & " WHERE S.VchType in  ('11','12','13','18','45','81','89','139','151')"
        strSQL = strSQL & " Order by 3,2,4"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        '判断用户是否点击停止按钮
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' True when the given file type is in the list of selected export files. Val turns the enum
    ''' into a number before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
