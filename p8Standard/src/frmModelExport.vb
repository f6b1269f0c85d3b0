' Exports accounting data (finance, inventory, wages and fixed assets) from a source database into
' exchange files, with every query and option read from an ini template the user picks. OnLoadTree
' lists the databases found through a connection to "master", asks for the template and turns on
' the export categories that its flags enable. Selecting a tree item points the shared connection
' at that database and fills the year and period choices from template values or template SQL.
' OnTranProc creates the progress bar and walks the checked leaves of the tree; for each leaf,
' iniTranPar sets the connection string and starts the base batch. OnMyTranProc writes the
' definition file and then runs the OnTran* exporters in a fixed order, each filling a template
' SQL through OnMakeSQL and writing one file, so the tree and template must be loaded before an
' export run.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports p8Form.clsP8Form

Public Class frmModelExport
    ''' <summary>
    ''' Path of the ini template chosen in OnLoadTree; it stays "" until a template is picked, and
    ''' every xReadProFile call in this form reads from it.
    ''' </summary>
    Dim mModelFile As String = ""
    Dim m_ClsComm As New CommLib.clsComm
    Dim mFormInfo As New p8Form.clsForm
    Dim m_clsdbset As CommLib.clsDBset
    Dim mAcctPos As Long
    ''' <summary>
    ''' Connection string for the currently selected account database, rebuilt in OnLoadTreeItem and
    ''' iniTranPar and applied to mFormInfo.MyP8Client before year lookups and batch runs.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' Starts as Oracle but is overwritten from mFormInfo.eDataBaseType at the start of OnLoadTree;
    ''' the database search and the definition file both use it.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = eDataBaseType.eDB_Oracle
    ''' <summary>
    ''' Taken from mArrExportInfo when the form is built and copied again at the start of each
    ''' OnMyTranProc, so a run sees the categories chosen at that moment.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Row of the account table behind a tree node: column 0 is AcctNum, column 1 is AcctName and
    ''' column 2 is DBName.
    ''' </summary>
    Dim vAcct As DataRow
    Dim CurYear As Integer '会计年度
    ''' <summary>
    ''' BegPeriod and EndPeriod, together with CurYear, are set at the start of OnMyTranProc and
    ''' fill the {Year} and period placeholders of every template SQL.
    ''' </summary>
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    ''' <summary>
    ''' Created anew by OnTranProc for each run; the OnTran* exporters use it to report progress and
    ''' to detect a user stop, so they depend on OnTranProc having run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    ''' <summary>
    ''' Number of available project slots, read with Val from the template key 财务/可用项目数, so a
    ''' missing or non-numeric value gives 0; it is passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 0

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' 初始化类定义
    ''' </summary>
    ''' <param name="vClsForm"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start-up runs once with Nothing before the definition is filled, then again
        ' below with mFormInfo.
        MyBase.OnP8Start(Nothing)
        AutoCollectVisible = False

        mFormInfo.eCollectType = eCollectType.DataBase
        ' Until a template is loaded, only the finance category is offered; OnLoadTree replaces
        ' this array from the template flags.
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        ' These database types are the ones the base form may offer for this export.
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_ODBC_Dns, CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_Sybase, CommLib.DBExpand.eDataBaseType.eDB_DBaseIII}


        '设置定义信息
        Call MyBase.OnP8Start(mFormInfo)
        ' Hides the base toolbar item labelled 容错采集 on this form.
        setToolHide("容错采集")

        '设置默认数据库
        setClickItem(CommLib.DBExpand.xGetDatabaseTypeName(1))

    End Sub

    ''' <summary>
    ''' 自动灌值
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Does no work: control falls through to the error label, so the function always returns
        ' False.
        On Error GoTo error_Renamed


error_Renamed:
        Return False

    End Function
    ''' <summary>
    ''' Prepares one batch for a checked tree node: it stores the node's row, derives the database
    ''' and company names, builds the connection string for that database and starts the base batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        ' When the text holds a "|", the company name is the trimmed second piece; for example
        ' "001 | Head Office" gives "Head Office", and text without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' A server connection uses the server name from cobServer; otherwise the IP, instance and
        ' port boxes are used. OnLoadTreeItem and OnLoadAcctMore build their connection strings
        ' the same way.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The connection string must be set before the batch starts, because the exporters query
        ' through mFormInfo.MyP8Client.
        Me.OnTranBatch()
    End Function
    ''' <summary>
    ''' Walks the tree depth first and calls iniTranPar for each checked leaf whose Tag is a DataRow
    ''' or a String, so one batch runs per checked account; other nodes are searched recursively.
    ''' The result is True only when such a leaf is found at this level, because results from
    ''' recursive calls are not added to it.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each Node As TreeNode In e.Nodes
            If Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            ElseIf Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(String) Then
                GetNode = True
                Call iniTranPar(Node)
            Else
                ' Unchecked leaves also come here and are recursed into, which returns at once
                ' because they have no child nodes.
                GetNode(Node)
            End If
        Next

    End Function
    ''' <summary>
    ''' Entry point of an export run: it validates input, sets up the progress bar shared with the
    ''' exporters, runs one batch per checked account and then finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        '设置进度条
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        ' The total number of progress steps comes from clsProStep, and the bar starts at 0.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        ' Each checked account gets its own OnTranBatch through GetNode and iniTranPar, so the
        ' accounts are exported one after another in tree order.
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Only forwards to OnLoadAcctMore; any error is raised again with the same number, source and
    ''' description, so OnLoadTree's handler reports it.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        '取得账套信息
        On Error GoTo ErrorH

        Return OnLoadAcctMore()
ErrorH:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function
    ''' <summary>
    ''' Builds the AcctData table (AcctNum, AcctName, DBName) of the account databases found on the
    ''' server. When nothing is found it shows a message and returns the empty table, so the tree
    ''' stays empty.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorH
        '取值到处理类，以明细账套方式进行
        Dim sConn As String
        Dim tmpdata, mAcct As DataTable
        Dim tmprow As DataRow
        Dim arrTmpData As ArrayList
        Dim i As Integer

        If bolConWithServer Then
            ' The search connects to the "master" database, not to an account database;
            ' OnLoadTreeItem later switches the shared client to the chosen database.
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        mAcct = New DataTable
        mAcct.TableName = "AcctData"
        mAcct.Columns.Add("AcctNum")
        mAcct.Columns.Add("AcctName")
        mAcct.Columns.Add("DBName")

        ' Only the first table returned by the search is used, and its first three columns are
        ' copied by position.
        arrTmpData = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client)
        If arrTmpData.Count > 0 Then
            tmpdata = arrTmpData(0)
            If tmpdata.Rows.Count <> 0 Then
                For i = 0 To tmpdata.Rows.Count - 1
                    tmprow = mAcct.NewRow
                    ' Columns 0, 1 and 2 of the search result map to AcctNum, AcctName and DBName,
                    ' so the search must return them in that order.
                    tmprow.Item(0) = tmpdata.Rows(i).Item(0)
                    tmprow.Item(1) = tmpdata.Rows(i).Item(1)
                    tmprow.Item(2) = tmpdata.Rows(i).Item(2)
                    mAcct.Rows.Add(tmprow)
                Next
            Else '取不到账套信息
                ' Both the "no rows" and the "no result table" cases show the same message and
                ' still return the empty three-column table.
                CommLib.ModPub.MsgBox("无账套信息!", MsgBoxStyle.Critical)
            End If
        Else '取不到DBName
            CommLib.ModPub.MsgBox("无账套信息!", MsgBoxStyle.Critical)
        End If
        Return mAcct

ErrorH:
        ' Errors are raised again to the caller with the original number, source and description.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function
    ''' <summary>
    ''' Rebuilds the account tree and then asks for the template file, which decides which export
    ''' categories are offered; any error is shown in a message box and stops the load.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorH
        '显示账套信息，返回账套代码，进行叶子节点的恢复处理
        Dim mAcct As DataTable
        Dim iStep As Integer
        Dim ParentNode As TreeNode
        ' The database type chosen on the form is copied here, so the database search below and
        ' the later exports use the current choice.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        '取值到处理类，以明细账套方式进行
        mAcct = Nothing
        ' Both branches end in OnLoadAcctMore, because OnLoadAcct only wraps it.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            mAcct = OnLoadAcct()
        Else
            mAcct = OnLoadAcctMore()
        End If


        For iStep = 0 To mAcct.Rows.Count - 1
            ' Each node shows the DBName column and carries its whole row in Tag, which
            ' OnLoadTreeItem and iniTranPar read back.
            ParentNode = TVItems.Nodes.Add(mAcct.Rows(iStep).Item(2))
            ParentNode.Tag = mAcct.Rows(iStep)

        Next

        TVItems.ExpandAll()

        '根据导出文件设置导出交换信息
        mModelFile = xGetOpenFileName("SSCM*.ini", "数据处理模板(SMCM*.ini)|*.*", "数据处理模板")
        ' If the dialog is cancelled, the tree stays loaded but the export categories keep their
        ' earlier values and mModelFile stays "".
        If mModelFile = "" Then Exit Sub

        ' Each 基础信息 flag equal to "1" adds its category and any other value adds 0; for example,
        ' flags 1,0,1,0 give {Fin, 0, Wag, 0}.
        mFormInfo.IntArrExportInfo = {
            IIf(xReadProFile(mModelFile, "基础信息", "财务标志") = "1", CommLib.clsComm.eExportInfo.iExportInfo_Fin, 0),
            IIf(xReadProFile(mModelFile, "基础信息", "存货标志") = "1", CommLib.clsComm.eExportInfo.iExportInfo_Inv, 0),
            IIf(xReadProFile(mModelFile, "基础信息", "工资标志") = "1", CommLib.clsComm.eExportInfo.iExportInfo_Wag, 0),
            IIf(xReadProFile(mModelFile, "基础信息", "固资标志") = "1", CommLib.clsComm.eExportInfo.iExportInfo_FA, 0)
            }

        '设置可选托收内容信息
        initChkExportInfo(mFormInfo.IntArrExportInfo)

        '选择第一个帐套
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrorH:
        ' Errors from the account load or the template reading are shown here, and the rest of the
        ' load is skipped.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Runs when an account node is chosen: it shows the account name, builds the connection string
    ''' for that node's database and reloads the year and period lists from the template. Nodes
    ''' whose Tag is not a DataRow are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '取得对应账套的密码及相关信息
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Column 1 (AcctName) is shown as the customer name, and column 2 (DBName) becomes the
            ' target database.
            txtCustName.Text = vAcct(1)
            mDBName = vAcct(2)


            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            ' Years are loaded before periods, because OnLoadPeriod reads mFormInfo.iBegYear into
            ' CurYear.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Fills the year choices from the template key 基础信息/会计年度. The result comes from the empty
    ''' value, the 起至年度 start/end keys or a SQL list, run against the selected account database.
    ''' Errors are shown in a message box and the function returns False.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo error_Renamed

        MyBase.OnLoadYear(0, 0)
        Dim i As Integer
        Dim iMax As Integer
        Dim mTmpYear As Integer
        Dim mVoucSQL As String
        Dim mData As Object
        '取得年度
        '设置连接值
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The value read here may be empty, the literal 起至年度, or SQL text that the database runs.
        mVoucSQL = xReadProFile(mModelFile, "基础信息", "会计年度")
        If mVoucSQL = "" Then
            ' With no template value, the range runs from 20 years before the current year to 5
            ' years after it; for a current year Y that is Y-20 to Y+5.
            i = Year(Today) - 20
            mTmpYear = Year(Today) + 5
            MyBase.OnLoadYear(i, mTmpYear)
        Else

            ' In 起至年度 mode the start and end come from two more keys, 会计年度起 and 会计年度至.
            If mVoucSQL = "起至年度" Then
                mVoucSQL = xReadProFile(mModelFile, "基础信息", "会计年度起")
                ' A numeric value is used as the year directly; any other value is run as SQL, and
                ' its single result is converted to an integer.
                If IsNumeric(mVoucSQL) Then
                    i = xFormat(mVoucSQL, iDataFormat.iInteger)
                Else
                    mFormInfo.MyP8Client.CommandText = mVoucSQL
                    i = xFormat(xSQL_GetValue(mFormInfo.MyP8Client), iDataFormat.iInteger)
                End If


                mVoucSQL = xReadProFile(mModelFile, "基础信息", "会计年度至")
                If IsNumeric(mVoucSQL) Then
                    mTmpYear = xFormat(mVoucSQL, iDataFormat.iInteger)
                Else
                    mFormInfo.MyP8Client.CommandText = mVoucSQL
                    mTmpYear = xFormat(xSQL_GetValue(mFormInfo.MyP8Client), iDataFormat.iInteger)
                End If

                MyBase.OnLoadYear(i, mTmpYear)
            Else


                ' The SQL here must return the years in ascending order: the first column of the
                ' first row is the start year and that of the last row is the end year.
                mFormInfo.MyP8Client.CommandText = mVoucSQL
                mData = xSQL_GetRows(mFormInfo.MyP8Client)
                ' The second dimension of the returned array indexes rows, so UBound(mData, 2) + 1
                ' is the row count; with no rows the year range from the call at the top is left
                ' unchanged.
                iMax = UBound(mData, 2) + 1
                If iMax > 0 Then
                    i = xFormat(mData(0, 0), iDataFormat.iInteger)
                    mTmpYear = xFormat(mData(0, UBound(mData, 2)), iDataFormat.iInteger)
                    MyBase.OnLoadYear(i, mTmpYear)
                End If
            End If
        End If

        Exit Function
error_Renamed:
        ' Errors are reported here and the function returns False.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Fills the period choices: 自然月 gives months 1 to 12, and any other value is run as SQL whose
    ''' first column supplies one period per row. When the SQL returns no rows, the list is not
    ''' refilled.
    ''' </summary>
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo error_Renamed
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Long
        Dim mTmpArray As New ArrayList
        Dim mTmpData As Object
        Dim mTmpstr As String
        Dim mTmpCout As Integer
        ' CurYear takes the first selected year here; OnMyTranProc sets it again from iCurYear
        ' before exporting.
        CurYear = mFormInfo.iBegYear
        '读取存放财务期间的SQL语句,注意:必须是年,期间
        mTmpstr = xReadProFile(mModelFile, "基础信息", "会计期间")
        ' 自然月 gives the fixed list 1, 2, …, 12, and no query is run.
        If mTmpstr = "自然月" Then
            For i = 0 To 11
                mTmpArray.Add(1 + i)
            Next
            MyBase.OnLoadPeriod(mTmpArray)
            Exit Function
        End If

        ' Otherwise the template value is run as SQL against the connection set for the selected
        ' account.
        mFormInfo.MyP8Client.CommandText = mTmpstr
        mTmpData = xSQL_GetRows(mFormInfo.MyP8Client)
        mTmpCout = UBound(mTmpData, 2) + 1
        If mTmpCout > 0 Then

            For i = 0 To mTmpCout - 1
                ' Only column 0 of each row is added, in the order the query returns the rows.
                mTmpArray.Add(mTmpData(0, i))
            Next

            MyBase.OnLoadPeriod(mTmpArray)
        End If


        Exit Function
error_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' 覆盖OnMyTranProc过程
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function OnMyTranProc() As Boolean
        ' Copies the current year, period range, export path and categories into fields, so every
        ' OnTran* exporter and OnMakeSQL in this run uses the same values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Read here as well as in OnTranProjectType, so the account, balance and voucher exports
        ' get a value even when project types are not exported.
        iMaxProjectCount = Val(xReadProFile(mModelFile, "财务", "可用项目数"))
        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3. The
        ' account separator, account code mode and inventory separator come from the template, and
        ' the code mode is converted to an integer.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod _
        , xReadProFile(mModelFile, "财务", "科目分割符") _
        , xFormat(xReadProFile(mModelFile, "财务", "科目代码方式"), iDataFormat.iInteger) _
        , 0 _
        , xReadProFile(mModelFile, "存货", "存货分割符") _
        , "") Then
            ' If the definition file cannot be written, the run stops before any data export and
            ' OnMyTranProc returns False.
            Exit Function
        End If
        pAvi.xAddStep()

        '开始导入数据
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Finance exports run in this fixed order: periods, project types, projects, accounts,
            ' balances, vouchers. Each runs only when CheckExportFile lists its type.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then GoTo ExportOK
            End If
            ' Project types must be exported before accounts, balances and vouchers.
            ' OnTranProjectType sets iMaxProjectCount, which those three exports receive; it is
            ' read from the template above too, for runs without this type.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo ExportOK
            End If

        End If

        ' Inventory exports run in order: categories, types, items, warehouses, business types,
        ' balances, documents, purchases, sales.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then
                If Not OnTranICType() Then GoTo ExportOK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then
                If Not OnTranICList() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then GoTo ExportOK
            End If
        End If

        ' Wages have a single export type.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                If Not OnTranWage() Then GoTo ExportOK
            End If
        End If

        ' Fixed assets export categories, then cards, then depreciation details.
        If iExportInfo.Contains(eExportInfo.iExportInfo_FA) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If Not OnTranFA_Cate() Then GoTo ExportOK
            End If


            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If Not OnTranFA_Card() Then GoTo ExportOK
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If Not OnTranFA_Depreciation() Then GoTo ExportOK
            End If
        End If
        ' Reached only when no step failed or was stopped; it finishes the export before True is
        ' returned.
        mExportClass.OnExportOK()
        OnMyTranProc = True
' Every failed or stopped step jumps here, so all remaining export types are skipped, the
' export is not finished and False is returned.
ExportOK:
    End Function

    ''' <summary>
    ''' Tests whether the numeric value of the file type is in the list of selected export file
    ''' types, so the caller exports only the file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Exports accounting periods and returns True only when the export succeeded and the user did
    ''' not stop; on any other outcome it returns False, which ends OnMyTranProc. The other OnTran*
    ''' functions follow the same pattern.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim mSQL As String
        Dim bolHaveData As Boolean = False
        ' The natural-month choice is tested on 基础信息/会计期间, but the period SQL below is read from a
        ' different key, 财务/会计期间.
        If xReadProFile(mModelFile, "基础信息", "会计期间") = "自然月" Then
            If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        Else
            ' Placeholders such as {Year} and {BegPeriod} in the template SQL are filled from the
            ' run's year and period range.
            mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "会计期间"), CurYear, BegPeriod, EndPeriod)
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function
        End If


        ' A stop requested during the export ends the step without advancing the progress bar.
        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        ' The flag is set only after a successful, unstopped export, so it is the function's
        ' result.
        bolHaveData = True

        OnTranPeriod = bolHaveData
    End Function


    ''' <summary>
    ''' Exports project types and refreshes iMaxProjectCount from the template before the exports
    ''' that use it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim mSQL As String
        Dim bolHaveData As Boolean = False

        ' As in OnMyTranProc, Val turns a missing or non-numeric value into 0.
        iMaxProjectCount = Val(xReadProFile(mModelFile, "财务", "可用项目数"))

        mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "项目类型"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True


        OnTranProjectType = bolHaveData
    End Function

    ''' <summary>
    ''' Exports the projects themselves from the SQL in 财务/核算项目.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim mSQL As String
        Dim bolHaveData As Boolean = False

        mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "核算项目"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True


        OnTranProject = bolHaveData
    End Function
    ''' <summary>
    ''' Exports accounts; the account code mode chooses the file layout.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        '导入科目信息
        Dim mSQL As String
        Dim bolHaveData As Boolean = False

        mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "会计科目"), CurYear, BegPeriod, EndPeriod)

        ' Code mode "1" writes the iExportAccount2 layout, and any other value writes
        ' iExportAccount; the optional argument before iMaxProjectCount is left at its default.
        If Not mExportClass.xExport_ToFile(sExportPath, IIf(xReadProFile(mModelFile, "财务", "科目代码方式") = "1", clsExportTran.eExportFileType.iExportAccount2, clsExportTran.eExportFileType.iExportAccount), mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function


        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranAccount = bolHaveData
    End Function


    ''' <summary>
    ''' Exports account balances, either as one template query or, when OnIsZZGLBal says so for this
    ''' definition, period by period.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        '导入科目余额，每个月一个。
        Dim mSQL As String
        Dim iStep As Integer
        Dim bolHaveData As Boolean = False
        ' Outside the per-period mode the whole period range comes from the single SQL in 财务/科目余额.
        If Not OnIsZZGLBal(mFormInfo) Then
            mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "科目余额"), CurYear, BegPeriod, EndPeriod)
            ' The optional argument is left at its default here, unlike the per-period loop, which
            ' passes it explicitly.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then Exit Function

            '将进度跳到下一步
            pAvi.xAddStep()

        Else
            ' One balance export is written per period, each with an empty SQL. The flag is False
            ' only for the first period. For example, periods 3 to 5 pass False, True, True. The
            ' progress step advances once after the last period.
            For iStep = BegPeriod To EndPeriod
                mSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, iStep > BegPeriod, iMaxProjectCount) Then Exit Function


                If pAvi.xStoped Then Exit Function

            Next
            pAvi.xAddStep()
        End If

        bolHaveData = True


        OnTranGLBal = bolHaveData
    End Function
    ''' <summary>
    ''' Exports vouchers from the 财务/会计凭证 SQL for the selected year and period range, passing
    ''' iMaxProjectCount.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim mSQL As String
        Dim bolHaveData As Boolean = False

        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "财务", "会计凭证"), CurYear, BegPeriod, EndPeriod)

        ' A failed export returns False, so OnMyTranProc skips all later export types.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True


        OnTranGLVoucher = bolHaveData
    End Function

    ''' <summary>
    ''' Exports inventory categories from the SQL in 存货/存货性质.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        '导入存货分类
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "存货性质"), CurYear, BegPeriod, EndPeriod)
        ' Like every inventory exporter, it passes no project count, unlike the account, balance
        ' and voucher exports.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function


        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICCate = bolHaveData
    End Function

    ''' <summary>
    ''' Exports inventory types from the SQL in 存货/存货类别.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "存货类别"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICType, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function


        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICType = bolHaveData
    End Function

    ''' <summary>
    ''' Exports inventory items from the SQL in 存货/存货; it runs after categories and types in
    ''' OnMyTranProc.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        '导入存货明细
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "存货"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICItem = bolHaveData
    End Function
    ''' <summary>
    ''' Exports warehouses from the SQL in 存货/仓库.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "仓库"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICStock = bolHaveData
    End Function
    ''' <summary>
    ''' Exports inventory business types from the SQL in 存货/业务类型.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "业务类型"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICBussType = bolHaveData
    End Function
    ''' <summary>
    ''' Exports inventory balances from the SQL in 存货/存货余额, filled with the run's year and periods.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "存货余额"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICBal = bolHaveData
    End Function
    ''' <summary>
    ''' Exports inventory documents from the SQL in 存货/存货单据.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "存货单据"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranICList = bolHaveData
    End Function
    ''' <summary>
    ''' Exports purchase documents from the SQL in 存货/采购单据.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "采购单据"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranIC_Buy = bolHaveData
    End Function
    ''' <summary>
    ''' Exports sales documents from the SQL in 存货/销售单据, the last inventory step.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "存货", "销售单据"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranIC_Sale = bolHaveData
    End Function

    ''' <summary>
    ''' Exports wage details from the SQL in 工资/工资明细.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "工资", "工资明细"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranWage = bolHaveData
    End Function

    ''' <summary>
    ''' Exports fixed-asset categories from the SQL in 固定资产/固定资产类别.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "固定资产", "固定资产类别"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranFA_Cate = bolHaveData
    End Function
    ''' <summary>
    ''' Exports fixed-asset cards from the SQL in 固定资产/固定资产卡片.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "固定资产", "固定资产卡片"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranFA_Card = bolHaveData
    End Function
    ''' <summary>
    ''' Exports depreciation details from the SQL in 固定资产/固定资产折旧明细, the last step before the export
    ''' is finished.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim mSQL As String = ""
        Dim bolHaveData As Boolean = False
        '生成SQL语句
        mSQL = OnMakeSQL(xReadProFile(mModelFile, "固定资产", "固定资产折旧明细"), CurYear, BegPeriod, EndPeriod)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        '将进度跳到下一步
        pAvi.xAddStep()
        bolHaveData = True

        OnTranFA_Depreciation = bolHaveData
    End Function
    ''' <summary>
    ''' Fills the placeholders of a template SQL with the run's year and periods; values are
    ''' inserted as plain text, so the template supplies any quoting. Tokens not present are left
    ''' untouched.
    ''' </summary>
    Private Function OnMakeSQL(ByVal sql As String, ByVal iYear As Long, ByVal iBegPeriod As Long, ByVal iEndPeriod As Long) As String
        '生成SQL语句
        Dim mCapSQL As String = sql

        ' The year is padded to four digits; for example, 987 gives "0987". Periods are inserted
        ' unpadded, so 3 gives "3".
        mCapSQL = Replace(mCapSQL, "{Year}", Format(iYear, "0000"))
        mCapSQL = Replace(mCapSQL, "{BegPeriod}", iBegPeriod)
        mCapSQL = Replace(mCapSQL, "{EndPeriod}", iEndPeriod)

        ' The two-character forms use the last two digits of the padded year and two-digit
        ' periods; for example, year 987 gives "87", and periods 3 and 12 give "03" and "12". The
        ' order of replacement is free, because "{Year}" is not part of "{Year2}".
        mCapSQL = Replace(mCapSQL, "{Year2}", Strings.Right(Format(iYear, "0000"), 2))
        mCapSQL = Replace(mCapSQL, "{BegPeriod2}", Format(iBegPeriod, "00"))
        mCapSQL = Replace(mCapSQL, "{EndPeriod2}", Format(iEndPeriod, "00"))
        OnMakeSQL = mCapSQL
    End Function

End Class
