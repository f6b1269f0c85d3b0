' Windows form that lists Oracle general-ledger branches in a tree and writes their financial data
' (periods, the JG auxiliary type and items, accounts, balances and vouchers) to export files
' through the shared export class. OnLoadTree builds three levels: database names from OnLoadDB,
' legal-entity branches from OnLoadOrg, and the working branches under each from OnLoadAcct, with
' each leaf tagged by an AcctData row. Selecting a leaf in OnLoadTreeItem sets the shared state
' vAcct, mCompanyCode, mDBName and m_sConn, then reloads years and periods. OnTranProc prepares
' the progress bar and walks the checked leaves through GetNode, which calls iniTranPar to reset
' that same state for each leaf before OnTranBatch. OnMyTranProc writes the definition file and
' each selected data file in a fixed order, stopping at the first failure. Every query names its
' tables through fn_TBName, so mDBName and m_DataBaseType must be set before any query runs.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran

Public Class frmDORTAVIKOra
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the settings handed to the base form; its MyP8Client is the one query client, and
    ''' every query here sets its ConnectionString and CommandText before GetDataTable or an export
    ''' call.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm '模块信息定义

    Dim m_sFile As String = "" '导出文件路径

    ''' <summary>
    ''' AcctData row of the leaf being shown or exported; item 0 is the branch number, item 2 the
    ''' database name, and ZTCode the account set code read by the year query and every export
    ''' query.
    ''' </summary>
    Dim vAcct As DataRow '帐套
    Private pAvi As CommLib.clsProgress '进度条
    Private lPeriodCount As Integer '期间数
    Private lDays As Integer '总天数

    ''' <summary>
    ''' The export range is copied from the globals when the form is created and again at the start
    ''' of OnMyTranProc, so an export uses the values current when it starts.
    ''' </summary>
    Dim CurYear As Integer = iCurYear '导出范围--年度
    Dim BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod '导出范围--开始--结束期间

    ''' <summary>
    ''' Starts as SQL Server, so fn_TBName gives bare table names until OnLoadTree copies the Oracle
    ''' type from mFormInfo.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer '数据库类型
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Used both as the database name in connection strings and as the schema prefix in fn_TBName;
    ''' OnLoadTree changes it for each database node, and OnLoadTreeItem and iniTranPar change it
    ''' for each leaf.
    ''' </summary>
    Private mDBName As String = "" '库名称
    ''' <summary>
    ''' Built for the selected leaf in OnLoadTreeItem and iniTranPar; OnLoadYear queries through it.
    ''' </summary>
    Private m_sConn As String '当前年度数据库连接
    ''' <summary>
    ''' Br_id of the selected leaf; the voucher export keeps only branches whose br_id equals it.
    ''' </summary>
    Private mCompanyCode As String '法人编号
    Dim TmpTable_P As New DataTable  '机构表
    Dim mParentName As String ''树形结构,TREEVIEW的根节点

    ''' <summary>
    ''' 构造函数,我的模块初始化
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()

        '该调用是设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' 模块初始化时,调用框架模板初始化
    ''' </summary>
    ''' <param name="vClsForm">框架传入的参数</param>
    ''' <remarks>作为导出时,需初始化的参数基本上系统已经设定好,
    ''' 只需要选择相应的标准导出数据库类型及导出的数据类型</remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing and then, on the last line, with mFormInfo after
        ' the collect type, export type and Oracle database type have been filled in.
        MyBase.OnP8Start(Nothing) '
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase '数据收取类型,导出/采集数据
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}  '导出的数据类型
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}  '可选的工具数据库类型(标准导出格式用到)
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle '当前的工具数据库类型(标准导出格式用到)

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Gives no search results: the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim lst As New ArrayList
        Return lst
    End Function

    ''' <summary>
    ''' 自动开始
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Exits straight away, so the result is always False.
        On Error GoTo 过程出错
        Exit Function



过程出错:

    End Function

    ''' <summary>
    ''' 加载法人机构
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadOrg() As DataTable
        On Error GoTo error_Renamed

        Dim sSql As String 'SQL语句
        Dim tmpTable As New DataTable
        Dim tmpTable_R As New DataTable
        ' The return value is bound to this first empty table; tmpTable is reassigned later, so
        ' the early exit on no rows and the error handler both return a table with no columns and
        ' no rows, which OnLoadTree's loop skips.
        OnLoadOrg = tmpTable

        Dim sConn As String
        ' bolConWithServer chooses between a connection by server name and one by IP, instance and
        ' port; the same choice is repeated in OnLoadAcct, OnLoadDB, OnLoadTreeItem and
        ' iniTranPar.
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' Only legal-entity branches (is_fr='Y'). The second column joins number and name with
        ' '|'; for example, 0101 and Head office give "0101|Head office". That text becomes the
        ' node text.
        sSql = "SELECT br_no"
        sSql &= " ,br_no || '|' || br_name"
        sSql &= " from " & fn_TBName("GLS_BRANCH")
        sSql &= " WHERE  is_fr='Y'"
        sSql &= " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tmpTable = mFormInfo.MyP8Client.GetDataTable
        Dim rs As New DataTable '法人表
        rs.TableName = "OrgData"
        rs.Columns.Add("OrgNO")
        rs.Columns.Add("OrgName")
        '法人表
        '判断查询出来的记录是否为空.
        If IsNothing(tmpTable) OrElse tmpTable.Rows.Count = 0 Then
            MsgBox("示例财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To tmpTable.Rows.Count - 1
            ' Rows with a blank branch number are skipped.
            If xFormat(tmpTable.Rows(i).Item(0)) <> "" Then
                '将数据库帐套循环添加到表rs中.
                Dim NewRow As DataRow = rs.NewRow
                NewRow("OrgNO") = xFormat(tmpTable.Rows(i).Item(0))
                NewRow("OrgName") = xFormat(tmpTable.Rows(i).Item(1))
                rs.Rows.Add(NewRow)
            End If
        Next i
        Return rs

error_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' 加载法人下属所有机构
    ''' </summary>
    ''' <param name="sCode">法人行编号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadAcct(ByVal sCode As String) As DataTable
        On Error GoTo error_Renamed

        Dim sSql As String 'SQL语句
        Dim tmpTable As New DataTable
        Dim tmpTable_R As New DataTable
        ' As in OnLoadOrg, an early exit or error returns this empty, column-less table.
        OnLoadAcct = tmpTable

        Dim sConn As String
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' Oracle hierarchical query: it starts at the given legal entity and follows up_br_no
        ' links down to every descendant at any depth. The WHERE filter is applied after the walk,
        ' so only branches with SUB_BR_YN='N' and WRK_STS='0' are returned, though their children
        ' are still reached.
        sSql = "SELECT br_no"
        sSql &= " ,br_no || '|' || br_name"
        sSql &= " ,br_name"
        sSql &= " ,ACC_CODE"
        sSql &= " ,br_id"
        sSql &= " from " & fn_TBName("GLS_COM_BRANCH")
        sSql &= " WHERE  SUB_BR_YN= 'N'"
        sSql &= " AND WRK_STS='0'"
        sSql &= " start with br_no='" & fn_SqlStr(sCode) & "'"
        sSql &= " connect by prior br_no=up_br_no"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tmpTable = mFormInfo.MyP8Client.GetDataTable
        ' Column order matters: OnLoadTree reads position 5 (DispName) as the node text, and
        ' OnLoadTreeItem and iniTranPar read position 2 (Database). Their lookup by "br_id" finds
        ' Br_id because DataTable column names are matched without regard to case.
        Dim rs As New DataTable '所有机构表
        rs.TableName = "AcctData"
        rs.Columns.Add("ZtBh")
        rs.Columns.Add("ZtName")
        rs.Columns.Add("Database")
        rs.Columns.Add("ServerName")
        rs.Columns.Add("DBType")
        rs.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        rs.Columns.Add("DispName")
        rs.Columns.Add("ZTCode")
        rs.Columns.Add("Br_id")

        '所有机构表
        '判断查询出来的记录是否为空.
        If IsNothing(tmpTable) OrElse tmpTable.Rows.Count = 0 Then
            MsgBox("示例财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To tmpTable.Rows.Count - 1
            If xFormat(tmpTable.Rows(i).Item(0)) <> "" Then
                '将数据库帐套循环添加到表rs中.
                Dim NewRow As DataRow = rs.NewRow
                NewRow("ZtBh") = xFormat(tmpTable.Rows(i).Item(0))
                NewRow("ZtName") = xFormat(tmpTable.Rows(i).Item(2))
                ' Stores mDBName at the time of the call, so each leaf remembers the database node
                ' it was loaded under.
                NewRow("Database") = mDBName
                NewRow("ServerName") = Me.cobServer.Text
                NewRow("DBType") = m_DataBaseType
                NewRow("DispName") = xFormat(tmpTable.Rows(i).Item(1))
                NewRow("ZTCode") = xFormat(tmpTable.Rows(i).Item(3))
                NewRow("Br_id") = xFormat(tmpTable.Rows(i).Item(4))
                rs.Rows.Add(NewRow)
            End If
        Next i
        Return rs

error_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function


    ''' <summary>
    ''' 加载数据库名称
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo LoadErr
        Dim listArr As New ArrayList
        OnLoadDB = listArr
        ' With no server entered, the empty list is returned without connecting.
        If Me.cobServer.Text = "" Then Exit Function

        Dim sConn As String '连接字符串
        If bolConWithServer Then
            ' The server text is also passed in the database-name position.
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.cobServer.Text, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.cobServer.Text, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        '查询数据库是否存在.
        listArr = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GLS_COM_BRANCH")
        If listArr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return listArr
LoadErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' 加载年度
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMinYear As Integer, iMaxYear As Integer
        ' Resets the base year range before querying; this call comes before the error handler, so
        ' an error in it is not caught here.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo LoadErr
        Dim sSql As String = ""

        ' Years are the first four characters of TX_DATE for the selected account set and branch
        ' number (vAcct item 0). The rows are sorted, so the first row is the minimum and the last
        ' the maximum: 2019, 2020, 2021 give 2019 to 2021.
        sSql = "SELECT distinct substr(TX_DATE,1,4)" '从月日账中查询出年份
        sSql &= " From " & fn_TBName("GLS_GL_SUB_BASE")
        sSql &= " where ACC_CODE = '" & fn_SqlStr(vAcct("ZTCode")) & "'"
        sSql &= " and BR_NO = '" & fn_SqlStr(vAcct.Item(0)) & "'"
        sSql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt_Years As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' With no rows, both bounds stay 0, and the base receives 0 and 0.
        If IsNothing(dt_Years) OrElse dt_Years.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iMinYear = CInt(dt_Years.Rows(0).Item(0))
            iMaxYear = CInt(dt_Years.Rows(dt_Years.Rows.Count - 1).Item(0))
        End If

        MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
LoadErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' 加载期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo LoadErr
        ' Clears the list first. When mFormInfo.iBegYear is 0 it stays cleared; otherwise periods
        ' 1 to 12 are offered, whatever the year.
        MyBase.OnLoadPeriod(Nothing)
        Dim dt_Period As New ArrayList, i As Integer
        Dim iStartYear As Integer = mFormInfo.iBegYear
        If iStartYear = 0 Then
            Exit Function
        End If

        For i = 1 To 12
            dt_Period.Add(i)
        Next
        MyBase.OnLoadPeriod(dt_Period)
        Exit Function
LoadErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' 系统加载时，初始化节点
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo LoadErr
        ' Must be set before any query, because fn_TBName reads it to add the schema prefix.
        m_DataBaseType = mFormInfo.eDataBaseType
        '根节点,添加行为下的数据库名称
        Dim NodeDB As TreeNode
        Dim NodeOrg As TreeNode
        Dim NodeAcct As TreeNode '所有机构

        Dim DbTable As DataTable
        Dim OrgTable As DataTable
        Dim AcctTable As DataTable
        Dim i As Integer, j As Integer, k As Integer

        Me.TVItems.Nodes.Clear()
        '查询出所有的帐套,然后循环添加到根节点下面
        Dim ListArr As ArrayList = OnLoadDB() '获取数据库列表
        DbTable = ListArr(0) ' 数据库名称
        '循环,将数据库名称添加到树形的根节点下面
        For i = 0 To DbTable.Rows.Count - 1
            NodeDB = Me.TVItems.Nodes.Add(DbTable.Rows(i).Item(0))
            NodeDB.Tag = DbTable.Rows(i).Item(0) '将数据库的名称保存到Root中
            ' Set before OnLoadOrg and OnLoadAcct so that their connections and table names point
            ' at this database; after the loop it holds the last database's name until a leaf is
            ' selected.
            mDBName = DbTable.Rows(i).Item(0) '获取库名称

            '获取法人行机构列表
            OrgTable = OnLoadOrg()
            For j = 0 To OrgTable.Rows.Count - 1
                ' The org node's tag is an OrgData row, which OnLoadTreeItem and GetNode ignore
                ' because they act only on AcctData rows.
                NodeOrg = NodeDB.Nodes.Add(OrgTable.Rows(j).Item(1))
                NodeOrg.Tag = OrgTable.Rows(j)

                '获取帐套列表
                AcctTable = OnLoadAcct(OrgTable.Rows(j).Item("OrgNO"))
                If IsNothing(AcctTable) OrElse AcctTable.Rows.Count = 0 Then Continue For
                AcctTable.TableName = "AcctData"

                For k = 0 To AcctTable.Rows.Count - 1
                    NodeAcct = NodeOrg.Nodes.Add(AcctTable.Rows(k).Item(5))
                    NodeAcct.Tag = AcctTable.Rows(k)
                Next
                NodeDB.Expand()
            Next
        Next
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
LoadErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' 加载树形节点的子节点
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sFilter As String = "" '条件

        ' Only AcctData leaves trigger loading; database nodes carry a String tag and org nodes an
        ' OrgData row, so clicking them does nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = e.Tag
                mCompanyCode = vAcct("br_id")
                mDBName = vAcct.Item(2)
                '获取机构名称(名称 可能带着 是主帐套的金额帐短信代码用“|” 区分开的)
                If InStr(e.Text, "|") > 0 Then
                    Me.txtCustName.Text = Trim(Split(e.Text, "|")(1))
                Else
                    Me.txtCustName.Text = Trim(e.Text)
                End If
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Years and then periods are reloaded only after m_sConn is assigned, because
                ' OnLoadYear queries through it.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        Else

        End If
    End Sub

    ''' <summary>
    ''' e is late-bound so it can be the TreeView or a TreeNode, since both expose Nodes. A node is
    ''' exported when it is checked, has no children and is tagged with a branch (AcctData) row. Other nodes are
    ''' searched recursively. The result is True only for a match among e's direct children.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim tmpNode As System.Windows.Forms.TreeNode
        For Each tmpNode In e.Nodes
            If tmpNode.Checked AndAlso tmpNode.Nodes.Count = 0 AndAlso tmpNode.Tag.GetType Is GetType(DataRow) AndAlso CType(tmpNode.Tag, DataRow).Table.TableName = "AcctData" Then
                '说明是机构
                GetNode = True
                ' Each match is exported at once, so checked leaves are handled one after another
                ' in tree order.
                iniTranPar(tmpNode)
            Else
                GetNode(tmpNode)
            End If
        Next
    End Function


    ''' <summary>
    ''' 初始化帐务参数
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Sets the same state as OnLoadTreeItem, but puts the name in sCompanyName and does not
        ' reload years or periods; the range comes from the globals copied in OnMyTranProc.
        vAcct = e.Tag
        mCompanyCode = vAcct("br_id")
        mDBName = vAcct.Item(2)
        '获取机构名称(名称 可能带着 是主帐套的金额帐短信代码用“|” 区分开的)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' The connection is built from this row's Database column, as OnLoadTreeItem does.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The OnTran* queries read vAcct, mCompanyCode and mDBName, so all of them are assigned
        ' before this call.
        OnTranBatch()
    End Function

    ''' <summary>
    ''' 导出处理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' If the input check fails, no progress bar is set up and nothing is exported.
        If OnCheckInput() = False Then Exit Function

        '实例化循环信息
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        ' This progress object is shared by every export step: each calls xAddStep on it and stops
        ' when xStoped is set.
        mFormInfo.TranPgr = pAvi

        Dim pStep As New p8Form.clsProStep(Me) '获取步长
        pAvi.xSetProgressStep(pStep.OnGetSetp)


        ' Starts from the TreeView itself, so every checked leaf under every database and legal
        ' entity is processed before OnTranBatchOK.
        GetNode(TVItems) '获取所选节点
        OnTranBatchOK()
    End Function

    '线程处理
    Public Overrides Function OnMyTranProc() As Boolean
        '获取导出范围
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod : sExportPath = sTmpExportPath : iExportInfo = mArrExportInfo
        ' The account and voucher exports always carry the one JG column.
        iMaxProjectCount = 1


        OnMyTranProc = False
        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The definition file receives the period count EndPeriod - BegPeriod + 1, so periods 3 to
        ' 5 give 3. A failure here returns False before any data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep() '
        ' Each file is written only when its type is selected; the first failing step returns
        ' False, which skips the later files and OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then '导出帐务数据
            ' OnTranProjectType sets iMaxProjectCount, which the account, balance and voucher
            ' exports read. If the type file is skipped, the value set above, 1, is used.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期间文件;文件2
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '核算主体类型代码表  ;文件 9
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '核算主体类型代码表  ;文件 8
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '导出科目;文件4
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '余额文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '账务文件
        End If
        ' Reached only when every selected file was written.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    '==========导出各类数据文件============================================================================================
    '同期间文件
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always writes 12 accounting periods for CurYear, whatever BegPeriod and EndPeriod are.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' 导出帐务辅助项类型表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 1
        '辅助项的定义按科目定义
        sSql = "SELECT 'JG'"
        sSql &= " ,'机构'"
        sSql &= " from dual"
        sSql &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' 导出辅助核算项
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        ' Every branch of the selected account set becomes a JG item: type, branch number, name,
        ' an empty column and two constant 1s. Unlike OnLoadAcct, there is no SUB_BR_YN or WRK_STS
        ' filter here.
        sSql = "select 'JG'"
        sSql &= " ,BR_NO"
        sSql &= " ,BR_NAME"
        sSql &= " ,''"
        sSql &= " ,1"
        sSql &= " ,1"
        sSql &= " from " & fn_TBName("GLS_COM_BRANCH")
        sSql &= " where ACC_CODE = '" & fn_SqlStr(vAcct("ZTCode")) & "'"
        sSql &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        ' Columns: number, name, first character of the number, and direction (1 when DC_IND=1,
        ' otherwise -1).
        sSql = "Select  gci.ACC_NO"
        sSql &= " ,gci.ACC_NAME"
        sSql &= " ,substr(gci.ACC_NO,1,1)"
        sSql &= " ,CASE WHEN GCI.DC_IND =1 THEN 1 ELSE -1 END "
        sSql &= " ,case when gaa.num is null then 0 else gaa.num end"
        sSql &= " ,case when gaa.num is null then '' else 'JG' end"
        ' Parent account: the largest ACC_NO in the same account set that is a strict prefix of
        ' this one. Prefixes of one string sort by length, so MAX picks the nearest: for 100101,
        ' with 1001 and 10 present, MAX gives 1001. A top-level account gets NULL.
        sSql &= " ,(select max(a.ACC_NO) "
        sSql &= " from " & fn_TBName("GLS_COM_ITEM  a")
        sSql &= " where GCI.ACC_NO like a.ACC_NO ||'%' and length(a.ACC_NO) < length(gci.ACC_NO) and a.ACC_CODE = gci.ACC_CODE)"
        sSql &= " ,gci.acc_lvl"
        ' Leaf flag: 1 when sub_acc_yn='N', otherwise 0.
        sSql &= " ,case when sub_acc_yn='N' then 1 else 0 end  "
        sSql &= " from " & fn_TBName("GLS_COM_ITEM gci")
        ' After the WD_ID=1 filter, DISTINCT over (ACC_CODE, in_acc_hrt, wd_id) leaves one row per
        ' account key, so num is 1 for an account with such a definition. Unmatched accounts get
        ' NULL, which the CASE columns turn into 0 and ''; matched accounts get 1 and 'JG'.
        sSql &= " left join (select ACC_CODE,in_acc_hrt,sum (case when wd_id<>0 then 1 else 0 end ) num" _
            & " from (select distinct ACC_CODE, in_acc_hrt, wd_id from " & fn_TBName("GLS_ASS_ACC_DEF") & " WHERE WD_ID=1)" _
            & " group by ACC_CODE,in_acc_hrt) gaa on gci.acc_hrt=gaa.in_acc_hrt and gci.ACC_CODE=gaa.ACC_CODE"
        sSql &= " WHERE GCI.ACC_CODE ='" & fn_SqlStr(vAcct("ZTCode")) & "'"
        ' Only accounts with ACC_IND up to 6.
        sSql &= " AND GCI.ACC_IND <=6 "
        sSql &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        ' OnIsZZGLBal chooses between one export call per period and a single call; either way one
        ' progress step is added.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                ' sSql is empty in both branches. The per-period loop passes False only for the
                ' first period.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        ' Two sources joined by UNION ALL, both giving 14 columns in this order: blank, date,
        ' period from characters 5–6 of the date text, note type, trace number, 0, account number,
        ' part_no, trimmed brief, debit, credit, two zeros, and EJF number.
        sSql = "Select  ''"
        sSql &= " ,to_date(a.ZZ_TX_DATE,'yyyy-MM-dd')"
        sSql &= " , to_number(SUBSTR(a.ZZ_TX_DATE,5,2))"
        sSql &= " ,a.NOTE_TYPE"
        sSql &= " ,a.SYS_TRACE_NO"
        sSql &= " ,0"
        sSql &= " ,b.acc_no"
        sSql &= " ,a.part_no"
        sSql &= " ,trim(a.BRF)"
        ' AMT goes to debit when DC_IND=1 and to credit when DC_IND=2; any other value gives 0 in
        ' both.
        sSql &= " ,case when a.DC_IND =1 then AMT ELSE 0 END"
        sSql &= " ,case when a.DC_IND =2 then AMT ELSE 0 END"
        sSql &= " ,0"
        sSql &= " ,0"
        sSql &= " ,a.SYS_EJFNO"
        sSql &= " FROM " & fn_TBName("GLS_DC_LOG_RZ a")
        sSql &= " inner join " & fn_TBName("GLS_COM_ITEM b")
        sSql &= " on a.acc_hrt=b.acc_hrt"
        sSql &= " inner join " & fn_TBName("GLS_COM_BRanch C")
        sSql &= " on a.TX_OPN_BR_NO=c.br_no"
        sSql &= " Where a.acc_code ='" & fn_SqlStr(vAcct("ZTCode")) & "'"
        ' Limited to the selected account set and to branches whose br_id equals the leaf's Br_id.
        sSql &= " and c.br_id ='" & fn_SqlStr(mCompanyCode) & "'"
        ' Year and month are compared with unquoted numbers. CurYear is appended as is, and
        ' String.Format receives the period as its format text, so period 3 is written as 3, not
        ' 03. Oracle then converts the substring, so '04' lies between 3 and 5.
        sSql &= " and SUBSTR(a.ZZ_TX_DATE,1,4) = " & CurYear
        sSql &= " and SUBSTR(a.ZZ_TX_DATE,5,2) between " & String.Format(BegPeriod, "00") & " and " & String.Format(EndPeriod, "00")
        sSql &= " AND b.acc_ind<=6 "
        ' Only the first source is limited to STS '0' or '1' and leaves out four tx_code values;
        ' the second source has neither filter.
        sSql &= " AND A.STS in ('0','1') "
        sSql &= " AND a.tx_code not in ('000201','sjgdsbkm','ZRZZTZ','zzwddz')"
        sSql &= " union ALL"
        sSql &= " Select  ''"
        sSql &= " ,to_date(a.REG_TX_DATE,'yyyy-MM-dd')"
        sSql &= " ,to_number(SUBSTR(a.REG_TX_DATE,5,2))"
        sSql &= " ,a.NOTE_TYPE"
        sSql &= " ,a.JZ_TRACE_NO"
        sSql &= " ,0"
        sSql &= " ,b.acc_no"
        sSql &= " ,a.part_no"
        sSql &= " ,trim(a.BRF)"
        sSql &= " ,case when a.DC_IND =1 then AMT ELSE 0 END"
        sSql &= " ,case when a.DC_IND =2 then AMT ELSE 0 END"
        sSql &= " ,0"
        sSql &= " ,0"
        sSql &= " ,a.JZ_EJFNO"
        sSql &= " FROM " & fn_TBName("GLS_TYJZ_REG a")
        ' Although this is a left join, the b.acc_ind filter in the WHERE clause drops rows with
        ' no matching item, as the inner join above does.
        sSql &= " left join " & fn_TBName("GLS_COM_ITEM b")
        sSql &= " on a.acc_hrt=b.acc_hrt"
        sSql &= " inner join " & fn_TBName("GLS_COM_BRanch C")
        sSql &= " on a.TX_OPN_BR_NO=c.br_no"
        sSql &= " Where a.acc_code ='" & fn_SqlStr(vAcct("ZTCode")) & "'"
        sSql &= " and c.br_id ='" & fn_SqlStr(mCompanyCode) & "'"
        sSql &= " and SUBSTR(a.REG_TX_DATE,1,4) = " & CurYear
        sSql &= " and SUBSTR(a.REG_TX_DATE,5,2) between " & String.Format(BegPeriod, "00") & " and " & String.Format(EndPeriod, "00")
        sSql &= " AND b.acc_ind<=6 "
        ' The ordering applies to the whole union: period, note type, trace number, then date.
        sSql &= " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the selected export file types include this type.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' 处理表名
    ''' </summary>
    ''' <param name="sTableName">表名</param>
    ''' <param name="sAliasName">别名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' An alias may also be inside the name: "GLS_COM_ITEM a" is only trimmed, so under Oracle
        ' it becomes the schema-prefixed name followed by " a".
        sTableName = Trim(sTableName)
        fn_TBName = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' For example, mDBName GL gives "GL.GLS_BRANCH". A database type not listed here gives
            ' "".
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
        Return fn_TBName
    End Function

    ''' <summary>
    ''' 处理SQL字符串值中的单引号
    ''' </summary>
    ''' <param name="vValue">值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_SqlStr(ByVal vValue As Object) As String
        ' Doubles each single quote, so O'Neil becomes O''Neil; Nothing converts to an empty
        ' string.
        Return Convert.ToString(vValue).Replace("'", "''")
    End Function

End Class
