' Lists accounting books stored in Access .mdb files, lets the user pick books, year and periods,
' and exports periods, auxiliary categories and items, accounts, opening balances and vouchers
' through the shared export class. OnP8Search and OnAutoSearch locate the install folder and its
' public\public.mdb. OnLoadTree turns either that index database or a single data file into tree
' nodes whose Tag is a row of the AcctData table. Selecting or checking a node copies that row
' into vAcct, mDBName, sKJN and sQYKJY and builds m_sConn, which OnGetOption and every export
' query then use through the shared client. OnTranProc visits each checked book, and OnMyTranProc
' writes the main file followed by each selected export file in a fixed order.
Imports CommLib

Public Class AccountTransferForm
    Inherits p8Form.frmP8Form

#Region "成员变量"
    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is the one database client for all queries,
    ''' and several methods reassign its ConnectionString before querying.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm       '窗体信息
    ''' <summary>
    ''' Last path passed to OnLoadTree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table read by column index: 2 is the book database path, 6 the
    ''' accounting year and 7 the start month.
    ''' </summary>
    Private vAcct As DataRow                        '选中账套的数据行
    Private pAvi As CommLib.clsProgress            '进度条
    Private lPeriodCount As Integer                '期间个数
    Private lDays As Integer                        '结转期间对应的天数
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared values and are refreshed at the start
    ''' of OnMyTranProc; OnLoadPeriod also overwrites CurYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear      '采集年度
    Private BegPeriod As Integer = iBegPeriod        '起始期间
    Private EndPeriod As Integer = iEndPeriod       '截至期间
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree, stored in each row's DBType column and passed to
    ''' xGetParentCode when building the auxiliary item query.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access '账套类型
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Column count handed to the item, account, auxiliary-balance and voucher exports; it is set
    ''' to 4, one for each category code BM, DW, GR and XM.
    ''' </summary>
    Private iMaxProjectCount As Integer             '辅助核算最大条数
    '读取数据库
    Private mDBName As String = ""        '库名
    ''' <summary>
    ''' Built by OnLoadTreeItem or iniTranPar; OnGetOption reapplies it before each query, so one of
    ''' those two must run before any option is read.
    ''' </summary>
    Private m_sConn As String         '连接字串
    Private sKJN As String = ""  '会计年度
    ''' <summary>
    ''' Start month of the selected book as text; OnLoadPeriod begins the period list from it.
    ''' </summary>
    Private sQYKJY As String = ""  '启用会计期
    
#End Region
#Region "框架默认操作"
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    '框架启动
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        ' Data comes from local files, only the financial export is offered, and only Access
        ' databases are allowed.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        '支持的数据库
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        ' In book mode the index database must be a file named public.mdb, while data-file mode
        ' accepts any .mdb file.
        mFormInfo.AcctFile = "public.mdb"
        mFormInfo.AcctFileCaption = "华兴帐套文件 (public.mdb)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        ' The base receives the settings only after every field above has been filled.
        MyBase.OnP8Start(mFormInfo)
    End Sub
#Region "搜索帐套"
    '搜索帐套
    Public Overrides Function OnP8Search() As ArrayList
        ' The result holds at most one entry, a hashtable with keys sName and sPara.
        Dim mHash As Hashtable = New Hashtable '帐套信息
        Dim arrList As ArrayList = New ArrayList     '帐套信息列表
        Dim sUnName As String = "" '卸载名称
        Dim sPath As String = ""   '安装目录
        Dim sName As String = ""   '注册表项 显示名称
        '注册表信息
        sUnName = CommLib.clsComm.xGetUninstall("*华兴*帐务*")
        ' An empty key name from the wildcard uninstall lookup leaves the list empty.
        If sUnName <> "" Then
            sUnName = CommLib.clsComm.OnlyText(CStr(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sUnName, "DisplayName", "")))
            ' The install directory comes from the App Paths entry for CKV.exe, not from the
            ' uninstall entry; both values pass through OnlyText.
            sPath = CommLib.clsComm.OnlyText(CStr(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\CKV.exe", "Path", "")))


            mHash.Add("sName", sUnName)
            mHash.Add("sPara", sPath)

            arrList.Add(mHash)

        End If

        Return arrList
    End Function
    '根据输入的安装目录初始化
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHand
        Dim BolHave As Boolean = False
        If StartPara <> "" Then
            ' For example, StartPara "D:\App" is checked as "D:\App\public\public.mdb"; an empty
            ' StartPara or a missing file returns False.
            Dim sFile As String = StartPara + "\public\public.mdb"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                ' The found path is also shown in cobServer, which OnLoadAcctFile later copies
                ' into each row's ServerName.
                Me.cobServer.Text = sFile
                BolHave = True
            End If
        End If
        Return BolHave
' On error control falls through to End Function, so the result stays False.
ErrorHand:
    End Function


#End Region
    '加载账套信息
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorHand
        Dim pTable As DataTable = New DataTable  '返回结果集
        ' From here on the return value is this empty table, so the no-rows exit and the error
        ' handler both give OnLoadTree an empty table and no nodes.
        OnLoadAcctFile = pTable
        Dim Conn As String
        ' Connects to the index database with the server text and the user and password boxes.
        Conn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Dim Sql As String
        Sql = "SELECT a.F_TZH"
        ' Display text joins book number, name and year; for example "001", "Demo" and "2020" give
        ' "001|Demo(2020)".
        Sql = Sql & ",a.F_TZH + '|'+ a.F_TZM + '('+ y.F_KJN + ')'"
        Sql = Sql & ",a.F_TZM"
        '根据 public算的自动生成账套路径
        Sql = Sql & ",'" & Replace(CommLib.clsFile.GetParentPath(CommLib.clsFile.GetParentPath(sFile)), "'", "''") & "\TZ' + a.F_TZH + '\ZW' + y.F_KJN + '.mdb'"
        Sql = Sql & ",y.F_KJN"
        Sql = Sql & ",y.F_QYKJY"
        Sql = Sql & " FROM T_TZ a"
        Sql = Sql & " inner join T_TZRL y on a.F_TZH=y.F_TZH"
        ' The join with T_TZRL gives one row for each book and year, sorted by book number and
        ' then display text.
        Sql = Sql & " Order By 1,2"
        mFormInfo.MyP8Client.ConnectionString = Conn
        mFormInfo.MyP8Client.CommandText = Sql
        pTable = mFormInfo.MyP8Client.GetDataTable
        '自动生成账套库
        Dim pData As DataTable = New DataTable  '返回结果集
        pData.TableName = "AcctData"
        pData.Columns.Add("ZtBh") '账套编号
        pData.Columns.Add("ZtName") '账套名称
        pData.Columns.Add("Database") '账套库
        pData.Columns.Add("ServerName") '数据库位置
        pData.Columns.Add("DBType") '账套类型
        ' DBType holds the enum type rather than text.
        pData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        '显示名称
        pData.Columns.Add("DispName") '显示名称
        pData.Columns.Add("KJN") '会计年度
        pData.Columns.Add("QYKJY") '启用会计月
        If IsNothing(pTable) OrElse pTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无华兴财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To pTable.Rows.Count - 1
            '如果账套编号为空不添加
            If CommLib.clsComm.xFormat(pTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim pRow As DataRow = pData.NewRow
                pRow("ZtBh") = CommLib.clsComm.xFormat(pTable.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                pRow("ZtName") = CommLib.clsComm.xFormat(pTable.Rows(i)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                pRow("Database") = CommLib.clsComm.xFormat(pTable.Rows(i)(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                ' ServerName is the cobServer text, which OnAutoSearch sets to the index file
                ' path.
                pRow("ServerName") = Me.cobServer.Text
                pRow("DBType") = Me.m_DataBaseType
                pRow("DispName") = CommLib.clsComm.xFormat(pTable.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                pRow("KJN") = CommLib.clsComm.xFormat(pTable.Rows(i)(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                pRow("QYKJY") = CommLib.clsComm.xFormat(pTable.Rows(i)(5), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                pData.Rows.Add(pRow)
            End If

        Next
        Return pData
ErrorHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '加载账套信息
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim pTable As DataTable = Nothing  '返回结果集
        Dim pRow As DataRow
        ' A missing file returns Nothing, and OnLoadTree then stops without adding nodes.
        If System.IO.File.Exists(sFile) = False Then Exit Function
        Dim pData As DataTable = New DataTable  '返回结果集
        pData.TableName = "AcctData"
        pData.Columns.Add("ZtBh") '账套编号
        pData.Columns.Add("ZtName") '账套名称
        pData.Columns.Add("Database") '账套库
        pData.Columns.Add("ServerName") '数据库位置
        pData.Columns.Add("DBType") '账套类型
        pData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        '显示名称
        pData.Columns.Add("DispName") '显示名称
        pData.Columns.Add("KJN") '会计年度
        pData.Columns.Add("QYKJY") '启用会计月
        If System.IO.File.Exists(sFile) Then
            pRow = pData.NewRow
            ' A single data file becomes one book numbered "1" and named after the file; for
            ' example D:\data\ZW2020.mdb gives "ZW2020".
            pRow("ZtBh") = "1"
            pRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            pRow("Database") = sFile
            pRow("ServerName") = Me.cobServer.Text
            pRow("DBType") = Me.m_DataBaseType
            pRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            pRow("KJN") = "" '会计年度
            ' Start month "0" makes OnLoadPeriod fall back to period 1.
            pRow("QYKJY") = "0" '启用会计月
            pData.Rows.Add(pRow)
        End If
        pTable = pData
        OnLoadDataFile = pTable

    End Function
#Region "接口代码"
    '加载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrorHand

        ' With sField F_OBJ the query returns the key itself when the row exists, so an empty
        ' result means the T_SYSTEM row for this key is absent.
        If OnGetOption("已建帐", "F_OBJ") = "" Then
            CommLib.ModPub.MsgBox("该年度尚未建帐!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        ' Year is the first four characters of the system-date option, so "2020-05-31" gives 2020;
        ' begin and end come from the same value, so one year is offered.
        Dim iBegY As Integer = CInt(CommLib.clsComm.xFormat(Strings.Left(OnGetOption("系统日期"), 4), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))
        Dim iEndY As Integer = CInt(CommLib.clsComm.xFormat(Strings.Left(OnGetOption("系统日期"), 4), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))

        ' A year of zero or below is reported as lost and the base is left with the 0,0 call made
        ' above.
        If iBegY <= 0 Then
            CommLib.ModPub.MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        MyBase.OnLoadYear(iBegY, iEndY)

        Exit Function
ErrorHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '加载期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrorHand
        MyBase.OnLoadPeriod(Nothing)
        Dim pTable As DataTable = Nothing

        Dim arrPeriodTemp As ArrayList = New ArrayList
        ' The year comes from the base's iBegYear, not from sKJN.
        CurYear = Me.mFormInfo.iBegYear
        ' Periods run from the start month to 12; for example "4" gives 4 to 12, and an empty or
        ' "0" value gives 1 to 12.
        Dim BegP As Integer = CInt(CommLib.clsComm.xFormat(sQYKJY, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))
        If BegP <= 0 Then BegP = 1
        Dim EndP As Integer = 12
        For i As Integer = BegP To EndP
            arrPeriodTemp.Add(i)
        Next

        MyBase.OnLoadPeriod(arrPeriodTemp)

        Exit Function
ErrorHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '加载账套
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorHand

        ' The type is copied before loading so the rows built below carry it.
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim pTable As DataTable = Nothing
        m_sFile = sFile
        ' Book mode reads the index database named in mAcctFile; any other style treats sFile as a
        ' single data file.
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            '加载账套信息
            pTable = OnLoadAcctFile(Me.mFormInfo.mAcctFile)
        Else
            '加载账套信息
            pTable = OnLoadDataFile(sFile)
        End If

        If IsNothing(pTable) Then Exit Sub
        For i As Integer = 0 To pTable.Rows.Count - 1
            ' Node text is column 5, the display text, and the whole row goes into Tag for
            ' OnLoadTreeItem, GetNode and iniTranPar.
            Dim tnItem As TreeNode = Me.TVItems.Nodes.Add(pTable.Rows(i)(5))
            tnItem.Tag = pTable.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrorHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    '帐套信息变化
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Nodes whose Tag is not a DataRow are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            mDBName = vAcct(2) '库名
            sKJN = vAcct(6) '会计年度
            sQYKJY = vAcct(7) '启用会计月
            ' With server authentication the stored server and account are used; otherwise the IP,
            ' instance and port boxes supply the location.
            If Me.bolConWithServer Then
                '根据远程认证帐户返回账套连接信息
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

            Else
                '根据用户输入连接信息
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            ' The connection must be set before OnLoadYear and OnLoadPeriod, because OnGetOption
            ' queries through m_sConn and OnLoadPeriod reads sQYKJY assigned above.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            Call Me.OnLoadPeriod(Nothing)
            ' The customer name comes from the DWMC option and falls back to the node text when
            ' that option is empty.
            If OnGetOption("DWMC") = "" Then
                Me.txtCustName.Text = e.Text
            Else
                Me.txtCustName.Text = OnGetOption("DWMC")
            End If
        Else

            Return
        End If
    End Sub
    ''' <summary>
    ''' Recursive walk over the tree; each checked leaf with a DataRow tag goes through iniTranPar
    ''' in tree order, and every other node is searched for checked children.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean '选择了具体的账套
        For Each node As TreeNode In e.Nodes
            '如果是叶节点、并且被选中，将放置在数组中
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Me.iniTranPar(node)
            Else
                Me.GetNode(node)

            End If
        Next
    End Function
    '初始化账套连接信息
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2) '库名
        sKJN = vAcct(6) '会计年度
        sQYKJY = vAcct(7) '启用会计月
        ' Company name is the text after the first "|"; for example "001|Demo(2020)" gives
        ' "Demo(2020)", and text without "|" is used trimmed.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            '根据远程认证帐户返回账套连接信息
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

        Else
            '根据用户输入连接信息
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        ' The client is pointed at this book before OnTranBatch, so that book's export queries
        ' read its database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()

    End Function
    '采集
    Public Overrides Function OnTranProc() As Boolean
        ' Stops without exporting when the input check fails.
        If Not (OnCheckInput()) Then
            Exit Function
        End If
        ' The progress bar is created here and shared through TranPgr; each export step below
        ' calls xAddStep on it and checks xStoped.
        Me.pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me) '进度条
        Me.mFormInfo.TranPgr = pAvi
        Dim pProStep As New p8Form.clsProStep(Me)
        ' The number of steps comes from clsProStep.
        pAvi.xSetProgressStep(pProStep.OnGetSetp, 0)
        ' Each checked book is prepared and batched by GetNode before OnTranBatchOK runs.
        Call GetNode(TVItems)
        Call OnTranBatchOK()

    End Function
    '导出txt文件格式 OnTranProc点击确定后，运行，
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRet As Boolean = False
        '更新数据库信息,及导出相关的信息
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Four auxiliary categories: BM, DW, GR and XM.
        iMaxProjectCount = 4

        bolRet = False

        '导出主文件

        pAvi.xSetTipText("正在创建主文件...")
        ' Main definition file; the period count is EndPeriod - BegPeriod + 1, so periods 3 to 5
        ' give 3. A failure returns False before any other file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        '导出相关信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            Dim tmpFlag As Boolean
            'D1 期间         clsExportT.eExportFileType.iExportPeriod
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If tmpFlag AndAlso Not OnTranPeriod() Then Exit Function

            '项目分类  clsExportT.eExportFileType.iExportProjectType
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If tmpFlag AndAlso Not OnTranProjectType() Then Exit Function

            '辅助信息        clsExportT.eExportFileType.iExportProject
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportProject)

            If tmpFlag AndAlso Not OnTranProject() Then Exit Function
            '会计科目        clsExportT.eExportFileType.iExportAccount
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If tmpFlag AndAlso Not OnTranAccount() Then Exit Function
            '科目余额        clsExportT.eExportFileType.iExportGLBal
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If tmpFlag AndAlso Not OnTranGLBal() Then Exit Function
            '凭证            clsExportT.eExportFileType.iExportGLVoucher
            tmpFlag = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If tmpFlag AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        mExportClass.OnExportOK()

        bolRet = True
        Return bolRet
    End Function
    Private Function OnTranPeriod() As Boolean
        '导出期间信息
        Dim sSql As String = ""  '
        Dim bolRet As Boolean = False

        ' Exports 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        ' A stop from the progress bar returns False without counting the step.
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function

    '项目分类
    Private Function OnTranProjectType() As Boolean
        Dim pSql As String = ""   'sql
        Dim bolRet As Boolean = False
        ' iMaxProjectCount is also set in OnMyTranProc, so the project, account, balance and voucher
        ' exports read it even when this step is skipped.
        iMaxProjectCount = 4
        ' Four fixed category rows; DISTINCT over t_gakm gives one row per code when t_gakm has
        ' any row, and none when it is empty.
        pSql = "SELECT distinct 'BM'"
        pSql = pSql & ",'部门核算' from t_gakm"
        pSql = pSql & " union all"
        pSql = pSql & " SELECT distinct  'DW'"
        pSql = pSql & ",'单位核算' from t_gakm"
        pSql = pSql & " union all"
        pSql = pSql & " SELECT distinct 'GR'"
        pSql = pSql & ",'个人核算' from t_gakm"
        pSql = pSql & " union all"
        pSql = pSql & " SELECT distinct 'XM'"
        pSql = pSql & ",'项目核算' from t_gakm"
        pSql = pSql & " ORDER BY 1"
        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, pSql, pAvi, False, 1, "") = False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    Private Function OnTranProject() As Boolean
        Dim pSql As String = ""    '辅助核算sql
        Dim pTable As DataTable = Nothing         '返回的结果
        Dim bolRet As Boolean = False
        pSql = ""
        '部门
        pSql = pSql & " SELECT 'BM'"
        pSql = pSql & ",f_bmh"
        pSql = pSql & ",f_bmm"
        pSql = pSql & "," & CommLib.clsComm.xGetParentCode(Me.m_DataBaseType, "f_bmh", "334", "")
        pSql = pSql & ",f_bmjs"
        ' Access stores True as -1, so f_end = -1 becomes leaf flag 1 and anything else 0.
        pSql = pSql & ",iif(f_end=-1,1,0)"
        pSql = pSql & " FROM t_bmk"

        '单位
        pSql = pSql & " union all"
        pSql = pSql & " SELECT 'DW'"
        pSql = pSql & ",f_dwh"
        pSql = pSql & ",f_dwm"
        pSql = pSql & "," & CommLib.clsComm.xGetParentCode(Me.m_DataBaseType, "f_dwh", "334", "")
        pSql = pSql & ",f_dwjs"
        pSql = pSql & ",iif(f_end=-1,1,0)"

        pSql = pSql & " FROM t_dwk"

        '个人
        pSql = pSql & " union all"
        pSql = pSql & " SELECT 'GR'"
        pSql = pSql & ",f_grh"
        pSql = pSql & ",f_grm"
        pSql = pSql & "," & CommLib.clsComm.xGetParentCode(Me.m_DataBaseType, "f_grh", "334", "")
        pSql = pSql & ",f_grjs"
        pSql = pSql & ",iif(f_end=-1,1,0)"

        pSql = pSql & " FROM t_grk"

        '项目
        pSql = pSql & " union all"
        pSql = pSql & " SELECT 'XM'"
        pSql = pSql & ",f_xmh"
        pSql = pSql & ",f_xmm"
        pSql = pSql & "," & CommLib.clsComm.xGetParentCode(Me.m_DataBaseType, "f_xmh", "334", "")
        pSql = pSql & ",f_xmjs"
        pSql = pSql & ",iif(f_end=-1,1,0)"

        pSql = pSql & " FROM t_xmk"
        ' Sorted by category code and then item number.
        pSql = pSql & " order by 1,2"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, pSql, pAvi, False, iMaxProjectCount, "") = False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    Private Function OnTranAccount() As Boolean
        Dim pSql As String = ""    'sql
        Dim tempsql As String = ""  '比如部门、单位、个人
        Dim bolRet As Boolean = False
        pSql = "SELECT F_KMH"
        pSql = pSql & ",F_KMM"
        pSql = pSql & ",F_KMLXDM"
        ' Balance direction: 1 for debit (借), -1 otherwise.
        pSql = pSql & ",iif(F_FH = '借' ,1 ,-1)"
        ' Counts the auxiliary categories flagged on the account; for example F_FBM and F_FXM set
        ' to -1 give 2, followed by the columns BM, '', '', XM.
        pSql = pSql & ",iif(F_FBM = -1 ,1 ,0)+iif(F_FDW = -1 ,1 ,0)+iif(F_FGR = -1 ,1 ,0)+iif(F_FXM = -1 ,1 ,0)"
        pSql = pSql & ",iif(F_FBM = -1 ,'BM' ,'')"
        pSql = pSql & ",iif(F_FDW = -1 ,'DW' ,'')"
        pSql = pSql & ",iif(F_FGR = -1 ,'GR' ,'')"
        pSql = pSql & ",iif(F_FXM = -1 ,'XM' ,'')"
        pSql = pSql & " FROM t_gakm"
        pSql = pSql & " Order By 1"
        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, pSql, pAvi, False, iMaxProjectCount, "") = False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    ''' <summary>
    ''' 导出期初余额
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        '导出期初余额
        Dim i, j, betI As Integer '循环用
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
      

        ' The first branch writes one balance row per account for each selected period; the other
        ' writes one opening balance plus auxiliary opening rows.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                ' Opening for period i is F_NCY plus the net of months 1 to i-1, each month's
                ' (debit - credit) signed by F_NCFH, then negated when F_NCFH differs from the
                ' account direction. For example, 100 debit opening, month 1 30/10 and month 2
                ' 0/50 give 70 for i = 3, or -70 on a credit account.
                sSql = "select a.F_KMH , " & i
                sSql = sSql & " ,(b.F_NCY "
                For j = 1 To i - 1
                    sSql = sSql & " + (b.F_JHJ" & j & " - b.F_DHJ" & j & ") * iif(b.F_NCFH='借', 1 ,-1 )"
                Next
                sSql = sSql & ") * iif(b.F_NCFH=a.F_FH, 1 ,-1 )"
                sSql = sSql & " ,(s.F_NCY "
                For betI = 1 To i - 1
                    sSql = sSql & " + (s.F_JHJ" & betI & " - s.F_DHJ" & betI & ") * iif(s.F_NCFH='借', 1 ,-1 )"
                Next
                sSql = sSql & ") * iif(s.F_NCFH=a.F_FH, 1 ,-1 )"
                sSql = sSql & " ,b.F_JHJ" & i
                sSql = sSql & " ,b.F_DHJ" & i
                sSql = sSql & " ,s.F_JHJ" & i
                sSql = sSql & " ,s.F_DHJ" & i
                sSql = sSql & " FROM (t_gakm a"
                ' b is the T_KMHZ row with F_OBJ = 0 and s the row with F_OBJ = 1; the left joins
                ' keep accounts that have neither.
                sSql = sSql & " left join T_KMHZ b on (b.F_KMH=a.F_KMH and b.F_OBJ=0) "
                sSql = sSql & ")left join T_KMHZ s on (s.F_KMH=a.F_KMH and s.F_OBJ=1)"
                sSql = sSql & " order by 1,2"
                ' The boolean is False only on the first pass through the loop, and True for each
                ' later period.
                If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") = False) Then Exit Function
                If pAvi.xStoped() Then Exit Function

            Next
            ' All periods together count as one progress step.
            pAvi.xAddStep()
        Else

            ' Ledger rows leave the four auxiliary columns empty so they match the shape of the
            ' auxiliary rows in the union.
            sSql = "select a.F_KMH"
            sSql = sSql & " ,''"
            sSql = sSql & " ,''"
            sSql = sSql & " ,''"
            sSql = sSql & " ,''"
            sSql = sSql & " ,(b.F_NCY "
            ' Adds the months before BegPeriod; BegPeriod 1 adds nothing, so the balance is F_NCY
            ' with its sign set.
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + (b.F_JHJ" & i & " - b.F_DHJ" & i & ") * iif(b.F_NCFH='借', 1 ,-1 )"
            Next
            sSql = sSql & ") * iif(b.F_NCFH=a.F_FH, 1 ,-1 )"
            sSql = sSql & " ,(s.F_NCY "
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + (s.F_JHJ" & i & " - s.F_DHJ" & i & ") * iif(s.F_NCFH='借', 1 ,-1 )"
            Next
            sSql = sSql & ") * iif(s.F_NCFH=a.F_FH, 1 ,-1 )"
            sSql = sSql & " FROM (t_gakm a"
            sSql = sSql & " left join T_KMHZ b on (b.F_KMH=a.F_KMH and b.F_OBJ=0) "
            sSql = sSql & ")left join T_KMHZ s on (s.F_KMH=a.F_KMH and s.F_OBJ=1)"
            sSql = sSql & " union all"
            sSql = sSql & " select a.F_KMH"
            sSql = sSql & " ,f.F_BMH"
            sSql = sSql & " ,f.F_DWH"
            sSql = sSql & " ,f.F_GRH"
            sSql = sSql & " ,f.F_XMH"
            ' Auxiliary amount (debit - credit) is signed by the account direction; quantity is
            ' signed first by the row direction and then by the account direction.
            sSql = sSql & " ,sum(f.F_JIE - f.F_DAI) * iif(a.F_FH='借', 1 ,-1 )"
            sSql = sSql & " ,sum(f.F_SL * iif(f.F_FH='借', 1 ,-1 )) * iif(a.F_FH='借', 1 ,-1 )"
            sSql = sSql & " FROM  t_gakm a"
            sSql = sSql & " inner join T_FZQCK1 f on f.F_KMH=a.F_KMH"
            sSql = sSql & " group by a.F_KMH,f.F_BMH,f.F_DWH,f.F_GRH,f.F_XMH,a.F_FH"
            sSql = sSql & " ORDER BY 1, 2"
            If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False) Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()

        End If
        bolRet = True
        Return bolRet
    End Function

    Private Function OnTranGLVoucher() As Boolean
        '导出凭证信息
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        ' The first column is an empty placeholder, so each field below keeps its position in the
        ' file.
        sSql = "SELECT NULL"
        sSql = sSql & ",b.F_FDATE"
        sSql = sSql & ",m.F_MONTH"
        sSql = sSql & ",t.F_PZLB"
        sSql = sSql & ",m.f_hao"
        sSql = sSql & ",m.F_FJZS"
        sSql = sSql & ",b.F_KMH"
        sSql = sSql & ",b.F_BMH"
        sSql = sSql & ",b.F_DWH"
        sSql = sSql & ",b.F_GRH"
        sSql = sSql & ",b.F_XMH"
        sSql = sSql & ",b.f_zy"
        sSql = sSql & ",b.F_JIE"
        sSql = sSql & ",b.F_DAI"
        ' Quantity goes into the debit column or the credit column according to the line
        ' direction.
        sSql = sSql & ",iif(b.F_FH= '借' ,b.F_SL,0)"
        sSql = sSql & ",iif(b.F_FH= '贷' ,b.F_SL,0)"
        sSql = sSql & ",m.F_zd"
        ' Marked 1 when F_JZ is not empty.
        sSql = sSql & ",iif(m.F_JZ<>'',1 ,0)"
        sSql = sSql & ",b.F_XH"
        sSql = sSql & " FROM (T_GAPD m"
        sSql = sSql & " inner join T_GAPD1 b on b.F_ZH=m.F_ZH"
        sSql = sSql & ")inner join T_PZLB t on m.F_ZI=t.F_LBH"
        ' Year and month are compared as text; months are padded to two digits so that, for
        ' example, 3 to 11 becomes '03' to '11' and sorts correctly.
        sSql = sSql & " where m.F_YEAR = '" & CurYear & "'"
        sSql = sSql & " and m.F_MONTH between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Only voucher types with nonzero F_xuanze are exported.
        sSql = sSql & " and t.F_xuanze<>0"
        ' Ordered by month, voucher type, voucher number and then column 19, the line sequence
        ' F_XH.
        sSql = sSql & " order by 3,4,5,19"
        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        ' True when this file type is among the export types the user selected.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '获取账套参数信息 如果sfield为空，则获取F_NR(内容)字段内容，其他根据指定字段获取
    Private Function OnGetOption(ByVal sKey As String, Optional ByVal sField As String = "") As String
        Dim bolRet As String = ""
        Dim sSql As String
        ' The field defaults to F_NR; the key has apostrophes doubled, while sField is inserted as
        ' written.
        sSql = "select " & ((IIf(sField <> "", sField, "F_NR"))) & " from T_SYSTEM"
        sSql = sSql & " where F_OBJ ='" & Replace(sKey, "'", "''") & "'"

        ' Reapplies m_sConn each time, which also switches the shared client back to the book
        ' after OnLoadAcctFile pointed it at the index database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        Dim dtTable As DataTable
        dtTable = mFormInfo.MyP8Client.GetDataTable

        ' A missing table or no matching row gives ""; otherwise only the first row's first column
        ' is returned.
        If IsNothing(dtTable) OrElse dtTable.Rows.Count = 0 Then
            bolRet = ""
        Else
            bolRet = CommLib.clsComm.xFormat(dtTable.Rows(0)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        End If
        Return bolRet
    End Function
#End Region
#End Region
End Class
