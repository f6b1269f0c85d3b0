''' <summary>
''' Reads accounting sets from SQL Server databases that hold a comsys table, shows them in a tree,
''' and exports the chosen sets' financial data through the shared export class. OnLoadTree fills
''' the tree from OnLoadAcct or OnLoadAcctMore, and selecting a node builds m_sConn for that
''' database and then loads its years and periods from glvch. OnTranProc creates the progress object
''' and walks the checked nodes. For each one, iniTranPar points the shared client at that node's
''' database before the base batch step. OnMyTranProc writes the definition file and then each
''' enabled export file in a fixed order. The client's connection string, m_sConn, vAcct and pAvi
''' are shared by all these steps, and pAvi stays Nothing until OnTranProc has run, so every export
''' step depends on that call coming first.
''' </summary>
Public Class frmSDSQL

    Inherits p8Form.frmP8Form
    '############################################################################################
    '########            系统变量定义
    '############################################################################################

    '采集窗口信息
    Private mFormInfo As New p8Form.clsForm
    '导出路径
    Private m_sFile As String = ""
    '帐套信息
    Private vAcct As DataRow       '帐套信息
    '程序进度条
    Private pAvi As CommLib.clsProgress

    '迁移 日期
    Private lPeriodCount As Integer
    Private lDays As Integer
    '开始年度、结束年度
    Private CurYear As Integer = iCurYear
    ''' <summary>
    ''' Start with the global period range and are reloaded from the globals each time OnMyTranProc
    ''' runs, so the values used by the export SQL are the ones from the latest run.
    ''' </summary>
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Overwritten from mFormInfo in OnLoadTree and written into the DBType column of every account
    ''' row built afterwards.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

    '初始化导出财务信息数组
    Private iExportInfo As ArrayList = mArrExportInfo

    '桑达动态最大核算项目数
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    ''' <summary>
    ''' Connection string for the selected account's own database, rebuilt on each node selection
    ''' and in iniTranPar; year and period loading read it.
    ''' </summary>
    Private sItemValue As String


    Private m_sConn As String
    Private BegDate As String '迁移 日期
    Private EndDate As String '迁移 日期
    ''' <summary>
    ''' Database name taken from column 2 (Database) of the selected account row.
    ''' </summary>
    Private mDBName As String = ""
    Private SvAcct As New ArrayList

    ''' <summary>
    ''' The base is called with Nothing first and then again once mFormInfo is set up for database
    ''' collection, financial export only and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    '自动查找
    Public Overrides Function OnP8Search() As ArrayList
        ' No search keys are offered, so the returned list is always empty.
        Dim mArrKeys As New ArrayList
        Return mArrKeys
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Both the normal path and the error label leave the result False.
        On Error GoTo err_handle
        Return False
err_handle:
    End Function

    ''' <summary>
    ''' Returns a table with columns ZtBh, ZtName, Database, ServerName, DBType and DispName, or
    ''' Nothing when no account is found or an error is shown.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo err_handle
        Dim i As Integer
        Dim sSQL As String

        Dim vDataTable As DataTable = Nothing
        Dim vAcct As DataTable
        ' Sets the default result to Nothing, which every Exit Function and the error path return.
        OnLoadAcct = vDataTable
        Dim SourceName As String
        ' Connects to master either by the chosen server name or by IP, instance and port; the
        ' same choice is repeated wherever a connection string is built.
        If bolConWithServer Then
            SourceName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            SourceName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = SourceName

        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "comsys", 0)
        ' The first element of the list is read as a table whose first column holds database
        ' names.
        i = CType(SvAcct(0), DataTable).Rows.Count

        '生成DataTable 的数据结构
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcct.Columns.Add("DispName")

        If i > 0 Then
            sSQL = ""
            ' The upper bound i - 1 is evaluated once, before the loop reassigns i; with 3
            ' databases the loop runs 0, 1, 2.
            For i = 0 To i - 1
                If i <> 0 Then sSQL &= vbNewLine & " Union All " & vbNewLine
                ' Each branch returns one comsys row tagged with its database name as a literal,
                ' with single quotes doubled, so a database named O'Brien becomes 'O''Brien'.
                sSQL &= "  select TOP 1 '" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0) & "", "'", "''") & "'"
                sSQL &= ", Fcode"
                sSQL &= ", FValue"
                ' Closing brackets are doubled so the name stays one bracketed identifier.
                sSQL &= " FROM [" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0) & "", "]", "]]") & "].dbo.comsys"
            Next
            sSQL = sSQL & " order by 1"
            mFormInfo.MyP8Client.ConnectionString = SourceName
            mFormInfo.MyP8Client.CommandText = sSQL
            vDataTable = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无桑达财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            For i = 0 To vDataTable.Rows.Count - 1
                ' Rows with an empty database-name column are skipped; column 1 (Fcode) becomes
                ' the account code and column 2 (FValue) the account name.
                If CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim vNewRow As DataRow = vAcct.NewRow
                    vNewRow("ZtBh") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vNewRow("ZtName") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vNewRow("Database") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vNewRow("ServerName") = Me.cobServer.Text
                    vNewRow("DBType") = Me.m_DataBaseType
                    ' DispName is "code|name"; iniTranPar later splits the node text on this bar.
                    vNewRow("DispName") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(vDataTable.Rows(i)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vAcct.Rows.Add(vNewRow)
                End If
            Next
            Return vAcct
        Else
            CommLib.ModPub.MsgBox("无桑达财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
err_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '取所有数据库的帐套信息
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo err_handle

        Dim vAcct As DataTable
        Dim SourceName, sSQL As String
        Dim i As Integer

        Dim vDataTable As DataTable = Nothing
        Dim vTMPDT As DataTable = Nothing
        OnLoadAcctMore = vDataTable
        If bolConWithServer Then
            SourceName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            SourceName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        '先取所有数据库
        sSQL = " Select name "
        sSQL &= " from sysdatabases "
        ' System and sample databases are excluded by name, compared in upper case.
        sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = SourceName
        mFormInfo.MyP8Client.CommandText = sSQL
        vTMPDT = mFormInfo.MyP8Client.GetDataTable()

        sSQL = ""
        If IsNothing(vTMPDT) OrElse vTMPDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无桑达财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i = 0 To vTMPDT.Rows.Count - 1
            If sSQL <> "" Then sSQL &= vbNewLine & " union all "
            ' Each database contributes its name three times (n1, n2, n3), but only when its own
            ' sysobjects holds a user table named COMSYS; LIKE without wildcards acts as a
            ' case-insensitive equality here.
            sSQL &= " select '" & Replace(CommLib.clsComm.xFormat(vTMPDT.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "'"
            sSQL &= " n1"
            sSQL &= ",'" & Replace(CommLib.clsComm.xFormat(vTMPDT.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "'"
            sSQL &= " n2"
            sSQL &= ",'" & Replace(CommLib.clsComm.xFormat(vTMPDT.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "'"
            sSQL &= " n3"
            sSQL &= " from [" & Replace(CommLib.clsComm.xFormat(vTMPDT.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQL &= " where upper(name) like 'COMSYS' and type ='U'"
        Next
        If sSQL <> "" Then sSQL &= " order by 1"

        If sSQL = "" Then
            CommLib.ModPub.MsgBox("无桑达财务软件帐套信息！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = SourceName
        mFormInfo.MyP8Client.CommandText = sSQL
        '当前数据库不一定有桑达数据，改成上面那种方式（注意没有过滤掉备份的数据库--因为桑达的备份机制为：生成一个bak，而不是一个库，用还原时的数据库操作即可恢复）
        vDataTable = mFormInfo.MyP8Client.GetDataTable()
        '生成DataTable 的数据结构
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcct.Columns.Add("DispName")
        If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无桑达财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To vDataTable.Rows.Count - 1
            If CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim vNewRow As DataRow = vAcct.NewRow
                ' The account code is the 1-based row position padded to three digits: the first
                ' row gives "001", the twelfth "012". Skipped blank rows still use up a number.
                vNewRow("ZtBh") = Format(i + 1, "000")
                vNewRow("ZtName") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow("Database") = CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vNewRow("ServerName") = Me.cobServer.Text
                vNewRow("DBType") = Me.m_DataBaseType
                vNewRow("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(vDataTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vAcct.Rows.Add(vNewRow)
            End If
        Next

        Return vAcct
err_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '查找年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is reset before the error handler is set, so a failure in that reset call is
        ' not caught here.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_handle
        Dim sYear As String = ""
        ' Years are the first four characters of FTerm in the voucher table; ordering lets the
        ' first row be the earliest year and the last row the latest.
        sYear = "select distinct left(Fterm,4) from glvch order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sYear
        Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable()
        Dim mBegYear, mEndYear As Integer
        If Not IsNothing(vData) AndAlso vData.Rows.Count <> 0 Then
            ' String values are converted implicitly to Integer; with rows 2019, 2020, 2021 the
            ' range passed on is 2019 to 2021.
            mBegYear = vData.Rows(0)(0)
            mEndYear = vData.Rows(vData.Rows.Count - 1)(0)
        Else
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        ' When no rows are found, both years are still 0 and that range is passed to the base.
        MyBase.OnLoadYear(mBegYear, mEndYear)
        Exit Function
err_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim Period As New ArrayList
        Dim sPeriod As String = ""
        Dim i, j As Long
        i = 0
        j = 0

        ' The period list is built for the starting year only, and CurYear is overwritten with it.
        CurYear = mFormInfo.iBegYear

        ' Characters 6 and 7 of FTerm are taken as the period, so each entry is a two-character
        ' string such as "03", ordered as text.
        sPeriod = "select distinct substring(Fterm,6,2) "
        sPeriod &= " From  glvch"
        sPeriod &= " where left(Fterm,4) ='" & CurYear & "'"
        sPeriod &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sPeriod
        Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To vData.Rows.Count - 1
                Period.Add(vData.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(Period)
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_handle
        MyBase.OnLoadTree(Nothing)
        Me.m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        ' A load type other than Acct or AcctMore leaves vAcct as Nothing, and the tree stays
        ' empty.
        Dim vAcct As DataTable = Nothing
        If Me.m_eLoadType = eLoadType.Acct Then
            vAcct = Me.OnLoadAcct()
        ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
            vAcct = Me.OnLoadAcctMore()
        End If
        If IsNothing(vAcct) Then Exit Sub
        Dim vNode As TreeNode
        Dim i As Integer
        For i = 0 To vAcct.Rows.Count - 1
            ' Node text is column 5 (DispName), and the whole account row is kept in Tag for later
            ' selection and transfer.
            vNode = Me.TVItems.Nodes.Add(vAcct.Rows(i)(5))
            vNode.Tag = vAcct.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
err_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim svConn As String = ""
        ' Only nodes tagged with an account row react; column 1 (ZtName) is shown as the customer
        ' name.
        If e.Tag.GetType Is GetType(DataRow) Then
            ''查找年度期间
            vAcct = CType(e.Tag, DataRow)
            '帐套ID
            Me.mDBName = vAcct(2)
            Me.txtCustName.Text = vAcct(1)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            '''''''''''''''''''''''''''''''''
            '打开数据库连接
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years are loaded before periods because OnLoadPeriod reads mFormInfo.iBegYear; both
            ' queries use the m_sConn just built.
            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Takes a TreeView or a TreeNode late-bound, since both expose Nodes, and recurses through
    ''' every level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            ' Only checked leaf nodes carrying an account row are transferred; any other node is
            ' searched for children, so an unchecked leaf does nothing.
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 _
            AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                ' The result of the nested call is discarded, so the value returned from the top
                ' call reflects only matches at its own level.
                GetNode(vNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        Me.mDBName = vAcct(2)
        ' The company name is the text after the bar, so "001|Sales" gives "Sales"; text without a
        ' bar is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' The shared client is repointed at this account's database before the base batch step, so
        ' checked accounts are handled one after another against their own databases.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is created or walked when the base input check fails, and the result stays
        ' False.
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi
        Dim mClsProStep As New p8Form.clsProStep(Me)
        ' The progress object is attached to mFormInfo and its step count is set before any node
        ' is transferred, since each export step advances it.
        pAvi.xSetProgressStep(mClsProStep.OnGetSetp(), 0)
        Call GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function

    '迁移数据处理过程
    Public Overrides Function OnMyTranProc() As Boolean
        Dim Success As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        '主要是处理自动化升级后的动态信息
        iExportInfo = mArrExportInfo
        Success = False
        '开始处理财务数据迁移信息

        '正式开始转账前，进行相应的参数设定
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12 and
        ' periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        '导出财务数据文件
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '期间设置
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '核算项目类型
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '核算项目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '科目余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '凭证数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sWhere = ""
        OnTranPeriod = False

        ' Periods are always written as 12 monthly periods of CurYear, whatever range was chosen.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function '导出
        '初始化主文件
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False
        ' Reset before the later account, balance and voucher exports read it.
        iMaxProjectCount = 0

        '导入核算项目(未接数据表结构，先预留)
        sSQL = " "
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    '核算项目
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False
        '导入科目
        sSQL = "select FCode,FDesc,left(FCode,1),case when FDC='借' then 1 else -1 end,0 from glacnt"
        sSQL &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '科目余额
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""
        OnTranGLBal = False

        ' Picks between one export call per chosen period and a single opening-balance query.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                sSQL = ""

                ' The flag argument is False for the first period and True for every later one.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Opening balance is debit minus credit over FMonth '00' rows, with nulls taken as 0,
            ' times the account direction. An example is FMD 500 and FMC 200 on an account whose
            ' FDC is not '借', which gives (500 - 200) * -1 = -300.
            sSQL = " select A.kmdm,A.ncye*(case when FDC='借' then 1 else -1 end),0"
            sSQL &= " from (select FCode as kmdm,sum(isnull(FMD,0))-sum(isnull(FMC,0)) as ncye from glacntr where FMonth='00' group by FCode) A "
            ' With the left join, a code missing from glacnt has a null FDC, so the case gives -1.
            sSQL &= " left join glacnt B on A.kmdm=B.FCode"
            sSQL &= " order by 1,2"

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    '迁移凭证 

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        ' Columns are a null id, the date from FTerm and FDay, the period from the last two
        ' characters of FTerm, a fixed voucher word, FNo, an empty field, account code, FDig,
        ' debit, credit, two zeros and the maker; nulls in debit and credit become 0.
        sSQL = "select Null 标志号"
        sSQL &= " ,convert(datetime,FTerm+'.'+FDay)"
        sSQL &= " ,convert(int,right(FTerm,2))"
        sSQL &= " ,'记账凭证'"
        sSQL &= " ,FNo"
        sSQL &= " ,''"
        sSQL &= " ,FCode"
        sSQL &= " ,FDig"
        sSQL &= " ,isnull(FMD,0)"
        sSQL &= " ,isnull(FMC,0)"
        sSQL &= " ,0"
        sSQL &= " ,0"
        sSQL &= " ,fmaker"
        sSQL &= " from glvch"
        ' Only CurYear and the periods BegPeriod to EndPeriod, read from FTerm as in the columns
        ' above.
        sSQL &= " where left(FTerm,4)='" & CurYear & "' and convert(int,right(FTerm,2)) between " & BegPeriod & " and " & EndPeriod
        ' Rows are ordered by date, period, voucher word and number, so the lines of one voucher
        ' stay together.
        sSQL &= " order by 2,3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function
    '检查是否需要导出财务数据，可从配置参数中"极限勾选"模式获得，
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Returns whether the given file type is in the list of selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a field in the null-replacing expression for the current database type, defaulting
        ' to "0".
        Return CommLib.DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
