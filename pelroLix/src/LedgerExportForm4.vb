' Exports one accounting set's general-ledger data (periods, project dimensions, accounts,
' balances and vouchers) into export files through mExportClass, for SQL Server, Oracle or Sybase
' sets. OnLoadTree connects to the server's master database and lists every database holding
' F_MONTHLOG as a tree node. Selecting a node builds m_sConn and loads that set's years and
' periods. OnTranProc walks the checked nodes, and each one gets its connection from iniTranPar
' before OnTranBatch runs. OnMyTranProc writes a define file and then each enabled section in a
' fixed order. The sections share vProjKey and iMaxProjectCount, which only OnTranProjectType
' fills, so it must run before the project, account, balance and voucher sections.
Imports p8Form ' frmP8Form.vb
Imports CommLib.clsComm
Imports CommLib
Imports CommLib.DBExpand
Imports SysProg
Imports CommLib.clsExportTran
Imports pelroLix.clsExportSnCfg
Imports System.IO
Imports CommLib.clsFormExpand
Imports Microsoft.VisualBasic.Compatibility
Imports System.Windows.Forms
Imports p8Form.clsProStep

''' <summary>
''' Every query rebuilds its SQL text and resets the shared client's ConnectionString first, because
''' OnLoadAcctMore leaves that client pointed at the master database.
''' </summary>
Public Class LedgerExportForm4
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the one database client
    ''' that every query method in this form reuses.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Built from mDBName and the login fields in OnLoadTreeItem and iniTranPar; each later query
    ''' copies it back onto MyP8Client before it runs.
    ''' </summary>
    Private m_sConn As String = "" ' 帐套连接字符串
    ''' <summary>
    ''' Taken from column 2 of the account-set row; on Oracle fn_TBName uses it as the schema prefix
    ''' of every table name.
    ''' </summary>
    Private mDBName As String = ""

    ''' <summary>
    ''' The DataRow stored in the Tag of the tree node currently being loaded or exported.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree; the SQL builders use it to choose Oracle syntax (nvl,
    ''' bitand, ||) or the other dialect (isnull, &amp;, +).
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Created anew on each OnTranProc call; every section method checks xStoped and adds one step
    ''' after a successful export.
    ''' </summary>
    Private pAvi As clsProgress ' 传输进度条类
    Private m_dbArr() As ArrayList = Nothing

    ''' <summary>
    ''' Year and period range of the running export; OnMyTranProc copies them from the base form's
    ''' iCurYear, iBegPeriod and iEndPeriod.
    ''' </summary>
    Dim sBegDate As String '起始日期
    Dim sEndDate As String '截止日期
    Dim strDate As String '期初日
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Row count of vProjKey; it bounds every loop that emits one SQL column per project dimension.
    ''' </summary>
    Private iMaxProjectCount As Integer '记账项目最大个数
    Dim i As Integer
    ''' <summary>
    ''' One row per balance dimension from f_vfield, ordered by ismain: 0 level, 1 code field, 2
    ''' display name, 3 source table, 4 property bit mask, 5 definition text, 6 raw field name.
    ''' fn_GetProjKey rewrites columns 1 to 3.
    ''' </summary>
    Private vProjKey As DataTable
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    ''' <summary>
    ''' The base is called first with Nothing and then again with the filled mFormInfo. The form
    ''' declares finance data as its only export category and sets Oracle as its database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)


        '导出类别定义{供应商、客户、银行账号、项目}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase '客户

        '表示支持的帐套数据库类型：XX("数据库名称",数据库软件产品类型,端口,数据库类型)
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Oracle, eDataBaseType.eDB_Sybase}

        '支持的数据类别
        ' 导出按原始凭证生成导出类 mExportClass
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}


        '表示表单可以导出,导出单电子帐套
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No daily-query menu items are offered, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        '打开所有的日常查询菜单.
        ' VSP IN:
        '   mClsParentConnObj
        ' VSP OUT:
        '   无定义.
        Return New ArrayList
    End Function
    ''' <summary>
    ''' The result depends on whether snsoft5\SnWorkSpace.txt exists under StartPara. An empty
    ''' StartPara returns False at once, and every other path shown also leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        ' 表示首先系统调用.
        ' IN：
        '   无定义
        ' OUT:
        '   True:表示成功，但向下移动目次树.
        '   False:表示不成功,停在本节点.

        On Error GoTo errHandle

        Dim vRetValue As Boolean = False
        If StartPara = "" Then Return vRetValue
        Dim tPath As String = StartPara + "\snsoft5\SnWorkSpace.txt"
        If System.IO.File.Exists(tPath) Then
            vRetValue = False
        Else
            Return vRetValue
        End If

        Exit Function ' Runtime error routine
errHandle:
        ' After a runtime error the message is shown and the function returns its default, False.
        CommLib.ModPub.MsgBox(Err.Description, , "")
    End Function
    ''' <summary>
    ''' Builds a master-database connection from either the server combo box or the IP, instance and
    ''' port fields, chosen by bolConWithServer. It then asks xSQL_FindDB for the databases that
    ''' contain F_MONTHLOG and returns the first table of that result.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        'IN::
        '  sDBList 帐套列表
        ' RETURN::
        '  Boolean 成功/失败
        On Error GoTo errHandle
        Dim Strsql As String
        Dim vAcctList As DataTable = Nothing
        Dim vRetValue As DataTable = vAcctList
        ' 打开本地数据库
        ' 打开本地数据库
        If bolConWithServer = True Then
            Strsql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            Strsql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' This overwrites the shared client's connection, so later account-set queries must
        ' restore m_sConn.
        mFormInfo.MyP8Client.ConnectionString = Strsql

        vAcctList = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "F_MONTHLOG", 0)(0)

        ' When no set is found, the message is shown and the method returns Nothing, which makes
        ' OnLoadTree stop before touching the tree.
        If IsNothing(vAcctList) OrElse vAcctList.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无南北汇丰财务软件帐套信息!", MsgBoxStyle.Information)
        Else
            Return vAcctList
        End If


        Return vRetValue
        Exit Function ' Runtime error routine
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, , "")
    End Function
    ''' <summary>
    ''' Reads the distinct years with a month greater than 0 from f_monthlog. Because the rows are
    ''' sorted ascending, the first row is the earliest year and the last row is the latest, and
    ''' that range is passed to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' 取有数据年
        ' Table MONTHLOG
        ' 1.mStartYear to mEndYear
        ' 2.
        '   sqlnb_cfg::xfyear_getfromMonthLog,第一次只有第一个月
        '             xfyear_getfromMonthLog,第二以后都没有第一个月的数据
        ' 3.
        '   sqlnb_cfg::xfyear_getfromMonthLog,只有帐套建立期间
        '             xfyear_getfromMonthLog,

        ' ::::::::::Two (默认用第二种)
        'IN:
        '   mFormInfo.MyP8Client MSSQL_ 2000 connection
        '   sqlnb_cfg::xfyear_getfromMonthLog
        'Return Value::
        '   Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo errHandle
        Dim vYearBeg = 0
        Dim vYearEnd = 0
        ' 年起止区间
        Dim sqlstr As String


        Dim Table_ As DataTable = Nothing

        ' ::::default:::
        '- • merge the two PERIOD_ ,MONTHLOG,PERIOD,PERIOD_
        'PERIOD,PERIOD_ Need open multi base,

        sqlstr = "select distinct ayear "
        sqlstr = sqlstr & " from " & fn_TBName("f_monthlog")
        sqlstr = sqlstr & " where amonth >0"
        sqlstr = sqlstr & " order by 1"

        ' Switches the shared client back from master to the selected account set.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sqlstr
        Table_ = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(Table_) OrElse Table_.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            ' When no years are found, the jump skips the assignments, so the base receives the
            ' range 0 to 0.
            GoTo L1
        End If
        vYearBeg = Table_.Rows(0)(0)
        vYearEnd = Table_.Rows(Table_.Rows.Count - 1)(0)
        ' ::::default:::
L1:
        Return MyBase.OnLoadYear(vYearBeg, vYearEnd)
        Exit Function ' Runtime error routine
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, , "")

    End Function


    ''' <summary>
    ''' Lists the distinct months greater than 0 that f_monthlog holds for mFormInfo.iBegYear, in
    ''' ascending order, and passes them to the base. When there are none, an empty list is passed
    ''' after the message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        ' 仅针对单帐表的处理方式.
        ' 加载该年下的所有的期间
        ' Table:MONTHLOG...PERIOD
        ' 1.m_sYear
        ' 即由 OnLoadYear(0,0)直接调用过来的
        ' ::::::::::Two (Default Use Two)
        ' Table:PERIOD,PERIOD_ option
        ' 2.mStartYear
        ' ::||||||All Period over one year
        ' ::||||||All Period PERIOD_ over one year
        ' 3.mStartYear+1
        MyBase.OnLoadPeriod(Nothing)
        On Error GoTo errHandle

        Dim sqlstr As String
        Dim Table_ As DataTable = Nothing
        Dim TablePrior As DataTable = Nothing
        Dim arrPeriods As New ArrayList
        ' ::::default:::
        ' Three Table('MONTHLOG...PERIOD','PERIOD','PERIOD_')
        CurYear = mFormInfo.iBegYear
        sqlstr = "select distinct amonth "
        sqlstr = sqlstr & " from " & fn_TBName("f_monthlog")
        sqlstr = sqlstr & " where ayear = " & CurYear
        sqlstr = sqlstr & " and amonth >0"
        sqlstr = sqlstr & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sqlstr
        Table_ = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(Table_) OrElse Table_.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To Table_.Rows.Count - 1
                arrPeriods.Add(Table_.Rows(i)(0))
            Next
        End If


        ' ::::default:::
        Return MyBase.OnLoadPeriod(arrPeriods)
        Exit Function ' Runtime error routine
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, , "")
    End Function
    ''' <summary>
    ''' Rebuilds the tree with one top-level node per account-set row. Column 1 of the row is the
    ''' node text and the whole DataRow is the node Tag, which OnLoadTreeItem and GetNode later
    ''' read.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        '装入要处理的所有目录树中控件
        ' IN:::
        '   变量说明
        '   sParentCode :: 当前父级帐套
        '   sDBList :: in ComCfgDB Exec SNPRG_Select
        '   objAcct         对象
        '   Acct-EXEC       帐套对象
        '   Acct-sDBName    帐套名称
        '   Acct-sDBType    帐套类型
        '   Acct-sAttri     帐套属性
        ' ::::Out,
        ' 调用模块::********************************
        ' 本模块内调用::
        '   OnTreeLoad
        ' 外部模块调用::
        '   OnLoadTree
        ' VSP IN:
        '   无定义.
        ' VSP OUT:
        'TreeView
        ' 说明与modification history::****************
        '   >> gobjConn 全局通用的公司连接，账套连接对象全部
        Dim tNode As TreeNode
        On Error GoTo errHandle

        ' Captured here so the SQL builders see the form's database type even before any export
        ' starts.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vAcctTbl As DataTable = Nothing
        vAcctTbl = OnLoadAcctMore()

        If vAcctTbl Is Nothing Then Exit Sub
        vAcctTbl.TableName = "AcctData"


        For i As Integer = 0 To vAcctTbl.Rows.Count - 1
            ' 树加入了级别，帐套带下级目录了
            tNode = Me.TVItems.Nodes.Add(vAcctTbl.Rows(i).Item(1))

            tNode.Tag = vAcctTbl.Rows(i)
        Next

        Me.TVItems.ExpandAll()

        ' Selecting the first set triggers the per-set loading of connection, years and periods.
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, , "")
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are account sets. The method builds m_sConn for that set,
    ''' reloads its years and then its periods, and fills the customer name from the defs table,
    ''' falling back to the node text.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2) 'sDBName

            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            ' Years are loaded before periods because OnLoadPeriod reads mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            If fn_UserName() = "" Then
                Me.txtCustName.Text = e.Text
            Else
                Me.txtCustName.Text = fn_UserName()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Every checked leaf tagged with a DataRow is exported through
    ''' iniTranPar, and any other node is searched recursively, so a checked node that has children
    ''' is never exported itself. The return value reflects only matches found directly at this
    ''' level, because recursive results are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        GetNode = False
        For Each objNode As TreeNode In e.Nodes
            If objNode.Checked = True AndAlso objNode.Nodes.Count = 0 AndAlso objNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(objNode)
            Else
                Call GetNode(objNode)

            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account set for export. It sets vAcct and mDBName, takes the company name from
    ''' the node text after the first "|" (for example "01 | North" gives "North"), builds m_sConn,
    ''' and then starts the batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' 初始账套数据库连接
        vAcct = e.Tag
        mDBName = vAcct(2) 'sDBName
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' OnTranBatch runs against this connection, so it has to be assigned first.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()


    End Function
    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates a single-bar progress bar sized by
    ''' clsProStep, exports every checked account set, and then calls OnTranBatchOK once.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New clsProStep(Me)
        Call pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)

        GetNode(TVItems)

        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the file type's numeric value is in the list of enabled export file types; Val
    ''' turns the enum into that number.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean

        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function
    ''' <summary>
    ''' Runs the export for the account set that is currently connected. It writes the define file
    ''' and then each enabled section, and the first failure or user stop returns the default False.
    ''' The order matters, because project type fills vProjKey, which the later sections read.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        '传输函数

        '变量说明
        '   mFormInfo.MyConn ::=指定帐套的连接
        ' 执行总账,还是账表结账处理.
        ' IN::--------------------
        ' OUT::-------------------
        ' VSP  IN::----------------
        ' VSP OUT::---------------
        ' 说明::--------------------
        ' >>请先设置mFormInfo.MyConn

        Dim vRetValue As Boolean = False

        ' The define file is told the number of periods, EndPeriod - BegPeriod + 1; for periods 3
        ' to 5 that is 3.
        m_dbArr = Nothing


        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        vRetValue = False

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function '创建主文件
        End If
        pAvi.xAddStep()


        ' A section runs only if its file type is enabled and the finance category was requested.
        ' When CheckExportFile is False, AndAlso skips the call entirely.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期头
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '项目类型表
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证表
        End If

        ' end
        mExportClass.OnExportOK()
        vRetValue = True
        Return vRetValue

    End Function
    ''' <summary>
    ''' Exports a 12-month period header for CurYear through the shared client.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        'iiLoadFormat, loadformat.vb
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False
        '
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function '期头
        End If

        ' A user stop counts as failure and does not advance the progress bar.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function

    ''' <summary>
    ''' Loads the balance dimensions (isbalance 'T', ismain above 1) into vProjKey. Column 2 is an
    ''' empty placeholder, and fldname is selected twice so that fn_GetProjKey can replace column 1
    ''' while column 6 keeps the raw field name used against f_balance and f_ivoucher.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False

        sqlstr = "SELECT f.ismain"
        sqlstr = sqlstr & ",f.fldname"
        sqlstr = sqlstr & ",''"
        sqlstr = sqlstr & ",(select tblname from " & fn_TBName("tbldef") & " where tblid=f.tblid)"
        sqlstr = sqlstr & ",f.property"
        sqlstr = sqlstr & ",f.propertys"
        sqlstr = sqlstr & ",f.fldname"
        sqlstr = sqlstr & " from " & fn_TBName("f_vfield f")
        sqlstr = sqlstr & " where f.isbalance ='T'"
        sqlstr = sqlstr & " and f.ismain>1"
        sqlstr = sqlstr & " order by f.ismain"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sqlstr
        vProjKey = mFormInfo.MyP8Client.GetDataTable()
        ' Row.Count is turned into a string and then implicitly converted back to Integer on
        ' assignment.
        iMaxProjectCount = vProjKey.Rows.Count.ToString
        fn_GetProjKey(vProjKey) '从sqlstr中取用于分析的信息

        ' This second query, of level and display name only, is the content actually written to
        ' the project-type file.
        sqlstr = "SELECT ismain,dispname"
        sqlstr = sqlstr & " from " & fn_TBName("f_vfield")
        sqlstr = sqlstr & " where isbalance ='T'"
        sqlstr = sqlstr & " and ismain>1"
        sqlstr = sqlstr & vbCrLf & " order by ismain"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sqlstr, pAvi, False, 1) Then
            Exit Function '项目目录结构
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function

    ''' <summary>
    ''' Builds one SELECT per dimension over its source table (column 3) and joins them with UNION
    ''' ALL. Each row carries the level, code and name, the highest other code that prefixes this
    ''' code, the count of codes that prefix it (itself included), and 1 when no other code starts
    ''' with it. For the codes 01, 0101 and 010101, the row for 0101 gives 01, 2 and 0, and the row
    ''' for 010101 gives 0101, 3 and 1.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim i As Integer
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False

        sqlstr = ""
        For i = 0 To iMaxProjectCount - 1
            If Not IsNothing(vProjKey.Rows(i).Item(3)) Then
                If sqlstr <> "" Then
                    sqlstr = sqlstr & vbCrLf & " union all" & vbCrLf
                End If
                sqlstr = sqlstr & " SELECT " & vProjKey.Rows(i).Item(0) '项目目录级次
                sqlstr = sqlstr & "," & vProjKey.Rows(i).Item(1) '项目编号
                sqlstr = sqlstr & "," & vProjKey.Rows(i).Item(2) '项目名称
                sqlstr = sqlstr & ",(select max(" & vProjKey.Rows(i).Item(1) & ") " 'bc_analused
                sqlstr = sqlstr & " from " & fn_TBName(vProjKey.Rows(i).Item(3))
                sqlstr = sqlstr & " where o." & vProjKey.Rows(i).Item(1) & " like " & vProjKey.Rows(i).Item(1) & "||'%'"
                sqlstr = sqlstr & " and " & vProjKey.Rows(i).Item(1) & " <>o." & vProjKey.Rows(i).Item(1) & ")"
                sqlstr = sqlstr & ",(select count(*) "
                sqlstr = sqlstr & " from " & fn_TBName(vProjKey.Rows(i).Item(3))
                sqlstr = sqlstr & " where o." & vProjKey.Rows(i).Item(1) & " like " & vProjKey.Rows(i).Item(1) & "||'%')"
                sqlstr = sqlstr & ",(select case when count(*) >1 then 0 else 1 end "
                sqlstr = sqlstr & " from " & fn_TBName(vProjKey.Rows(i).Item(3))
                sqlstr = sqlstr & " where " & vProjKey.Rows(i).Item(1) & " like o." & vProjKey.Rows(i).Item(1) & "||'%')"
                sqlstr = sqlstr & " FROM  " & fn_TBName(vProjKey.Rows(i).Item(3) & " o")
                ' Codes stored as a single space are left out.
                sqlstr = sqlstr & " WHERE " & vProjKey.Rows(i).Item(1) & "<> ' '"
            End If
        Next


        ' This ORDER BY follows the last union member and orders the whole result by level and
        ' then code.
        sqlstr = sqlstr & " ORDER BY 1,2"
        If m_DataBaseType <> eDataBaseType.eDB_Oracle Then
            ' Oracle concatenates strings with ||, while the other supported databases use +, so
            ' the prefix patterns are rewritten here.
            sqlstr = Replace(sqlstr, "||", "+")
        End If


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sqlstr, pAvi, False, 1) Then
            Exit Function '项目表
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function
    ''' <summary>
    ''' When OnIsZZGLBal holds, the account list is code, name, type, direction and 0. Otherwise the
    ''' query adds a count of the account's dimensions and one column per dimension: key 0's level
    ''' when blevl &gt; 0, and each later key's level when its bit is set in property. With 3 keys,
    ''' blevl = 2 and only key 2's bit set, the count is 2 and the columns are level0, NULL, level2.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False


        If OnIsZZGLBal(mFormInfo) Then
            sqlstr = "SELECT ACODE"
            sqlstr = sqlstr & ",ANAME"
            sqlstr = sqlstr & ",ATYPE"
            sqlstr = sqlstr & ",DC"
            sqlstr = sqlstr & ",0"
            sqlstr = sqlstr & " FROM  " & fn_TBName("ACODE")
            sqlstr = sqlstr & " Order by 1"

        Else

            sqlstr = "SELECT ACODE"
            sqlstr = sqlstr & ",ANAME"
            sqlstr = sqlstr & ",ATYPE"
            sqlstr = sqlstr & ",DC"
            ' Oracle has no & operator for bits, so bitand and nvl are used; the other dialect
            ' uses & and isnull.
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                sqlstr = sqlstr & ",case when nvl(blevl,0)>0 then 1 else 0 end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & " + (case when bitand(property," & vProjKey.Rows(i).Item(4) & ")<>0  then 1 else 0 end)"
                Next
                sqlstr = sqlstr & ",case when nvl(blevl,0)>0 then " & vProjKey.Rows(0).Item(0) & " else NULL end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & ",case when bitand(property," & vProjKey.Rows(i).Item(4) & ")<> 0 then '" & vProjKey.Rows(i).Item(0) & "' else NULL end"
                Next
            Else
                sqlstr = sqlstr & ",case when isnull(blevl,0)>0 then 1 else 0 end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & " + (case when (property & " & vProjKey.Rows(i).Item(4) & ") <>0  then 1 else 0 end)"
                Next
                sqlstr = sqlstr & ",case when isnull(blevl,0)>0 then " & vProjKey.Rows(0).Item(0) & " else NULL end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & ",case when (property & " & vProjKey.Rows(i).Item(4) & ") <> 0 then '" & vProjKey.Rows(i).Item(0) & "' else NULL end"
                Next
            End If

            sqlstr = sqlstr & " FROM  " & fn_TBName("ACODE")
            sqlstr = sqlstr & " Order by 1"

        End If


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sqlstr, pAvi, False, iMaxProjectCount) Then
            Exit Function '总帐科目表
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function

    ''' <summary>
    ''' Exports opening balances and period activity with each account rolled up into every ancestor
    ''' account. Parent a matches child k when the first len(a.acode) characters of k.acode equal
    ''' a.acode. A child's amounts count +1 when its direction equals the parent's and -1 otherwise.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False

        If OnIsZZGLBal(mFormInfo) Then
            ' One query and one export call per period. For periods 3 to 5, the opening balances
            ' come from months 2, 3 and 4, and the debits and credits from months 3, 4 and 5.
            For i = BegPeriod To EndPeriod
                sqlstr = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sqlstr = sqlstr & " FROM ( "
                sqlstr = sqlstr & " SELECT a.acode AS KMDM, "
                sqlstr = sqlstr & i & " AS QJ "
                sqlstr = sqlstr & " ,SUM(b.rmbbalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ") AS QCYE "
                sqlstr = sqlstr & " ,SUM(b.qtybalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ") AS QCSL "
                sqlstr = sqlstr & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "

                sqlstr = sqlstr & " FROM " & fn_TBName("f_balance b")
                sqlstr = sqlstr & "," & fn_TBName("acode a")
                sqlstr = sqlstr & "," & fn_TBName("acode k")
                sqlstr = sqlstr & " where b.ayear= " & CurYear
                sqlstr = sqlstr & " and b.amonth=" & i - 1
                sqlstr = sqlstr & " and b.acode=k.acode"
                sqlstr = sqlstr & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
                sqlstr = sqlstr & " GROUP BY a.acode"
                sqlstr = sqlstr & " UNION ALL "
                sqlstr = sqlstr & " SELECT a.acode AS KMDM, "
                sqlstr = sqlstr & i & " AS QJ "
                sqlstr = sqlstr & " ,0 AS QCYE "
                sqlstr = sqlstr & " ,0 AS QCSL "
                sqlstr = sqlstr & " ,sum(b.rmbdebit) AS JFLJJE ,sum(b.rmbcredit) AS DFLJJE ,sum(b.qtydebit) AS JFLJSL ,sum(b.qtycredit) AS DFLJSL "
                sqlstr = sqlstr & " FROM " & fn_TBName("f_balance b")
                sqlstr = sqlstr & "," & fn_TBName("acode a")
                sqlstr = sqlstr & "," & fn_TBName("acode k")

                sqlstr = sqlstr & " where b.ayear= " & CurYear
                sqlstr = sqlstr & " and b.amonth=" & i
                sqlstr = sqlstr & " and b.acode=k.acode"
                sqlstr = sqlstr & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
                sqlstr = sqlstr & " GROUP BY a.acode"

                sqlstr = sqlstr & " )V "
                ' Grouping by account merges the opening-balance half with the activity half, and
                ' MAX(QJ) is simply the period i.
                sqlstr = sqlstr & " GROUP BY V.KMDM"
                sqlstr = sqlstr & " order by 1,2"

                ' The first period writes the file fresh; every later period passes True so that
                ' its rows are appended.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sqlstr, pAvi, (i > BegPeriod), 1) Then
                    Exit Function '会计总帐统计
                End If
                If pAvi.xStoped Then Exit Function

            Next
        Else
            ' Without OnIsZZGLBal, only opening balances at month BegPeriod - 1 are exported. The
            ' first half rolls up to ancestor accounts with empty dimension columns; the second
            ' half lists per-dimension balances for accounts that have any dimension.
            sqlstr = "SELECT a.acode"
            For i = 0 To iMaxProjectCount - 1
                sqlstr = sqlstr & ",''" '目录代码
            Next
            sqlstr = sqlstr & ",SUM(b.rmbbalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sqlstr = sqlstr & ",SUM(b.qtybalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sqlstr = sqlstr & " FROM " & fn_TBName("f_balance b")
            sqlstr = sqlstr & "," & fn_TBName("acode a")
            sqlstr = sqlstr & "," & fn_TBName("acode k")
            sqlstr = sqlstr & " where b.ayear= " & CurYear
            sqlstr = sqlstr & " and b.amonth=" & BegPeriod - 1
            sqlstr = sqlstr & " and b.acode=k.acode"
            sqlstr = sqlstr & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
            sqlstr = sqlstr & " GROUP BY a.acode"

            sqlstr = sqlstr & vbCrLf & " union all" & vbCrLf
            sqlstr = sqlstr & " SELECT a.acode"
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                ' A dimension code of a single space is exported as 无, and dimensions the account
                ' does not use become NULL.
                sqlstr = sqlstr & ",case when nvl(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & ",case when bitand(a.property," & vProjKey.Rows(i).Item(4) & ")<>0 then case when b." & vProjKey.Rows(i).Item(6) & " = ' ' then '无' else b." & vProjKey.Rows(i).Item(6) & " end else NULL end"
                Next
            Else
                sqlstr = sqlstr & ",case when isnull(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & ",case when (a.property & " & vProjKey.Rows(i).Item(4) & ")<>0 then case when b." & vProjKey.Rows(i).Item(6) & " = ' ' then '无' else b." & vProjKey.Rows(i).Item(6) & " end else NULL end"
                Next
            End If

            ' Unlike the first half, these sums use raw balances without direction signing or
            ' ancestor roll-up.
            sqlstr = sqlstr & ",sum(b.rmbbalance)"
            sqlstr = sqlstr & ",sum(b.qtybalance)"
            sqlstr = sqlstr & " FROM " & fn_TBName("f_balance b")
            sqlstr = sqlstr & " ," & fn_TBName("acode a")
            sqlstr = sqlstr & " Where b.ayear= " & CurYear
            sqlstr = sqlstr & " and b.amonth=" & BegPeriod - 1
            sqlstr = sqlstr & " and a.acode=b.acode"
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                sqlstr = sqlstr & " and (nvl(a.blevl,0)>0"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & " or bitand(a.property," & vProjKey.Rows(i).Item(4) & ")<>0"
                Next
                sqlstr = sqlstr & ")"
            Else
                sqlstr = sqlstr & " and (isnull(a.blevl,0)>0"
                For i = 1 To iMaxProjectCount - 1
                    sqlstr = sqlstr & " or (a.property & " & vProjKey.Rows(i).Item(4) & ")<>0"
                Next
                sqlstr = sqlstr & ")"
            End If

            ' Grouping adds each dimension's raw field (column 6) so that every code combination
            ' gets its own row.
            sqlstr = sqlstr & " group by a.acode,a.blevl,a.property"
            For i = 0 To iMaxProjectCount - 1
                sqlstr = sqlstr & ",b." & vProjKey.Rows(i).Item(6)
            Next
            sqlstr = sqlstr & vbCrLf & " order by 1"
            ' Sorts by account and then every dimension column; with iMaxProjectCount = 3 this
            ' yields " order by 1,2,3,4".
            For i = 1 To iMaxProjectCount
                sqlstr = sqlstr & "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sqlstr, pAvi, False, iMaxProjectCount) Then
                Exit Function '会计总帐统计
            End If
            If pAvi.xStoped Then Exit Function

        End If
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function
    ''' <summary>
    ''' Exports voucher lines for CurYear, months BegPeriod to EndPeriod, joining header, lines,
    ''' voucher type and account. The first column is a NULL placeholder, and the dimension columns
    ''' follow the same rules as the balance export. Amounts and quantities go to the debit column
    ''' when vdc is 1 and to the credit column when it is -1.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sqlstr As String = ""
        Dim vRetValue As Boolean = False

        sqlstr = ""
        sqlstr = "SELECT NULL" 'pzid
        sqlstr = sqlstr & ",m.vdate"
        sqlstr = sqlstr & ",m.amonth"
        sqlstr = sqlstr & ",t.vname"
        sqlstr = sqlstr & ",m.vno"
        sqlstr = sqlstr & ",m.vappendix"
        sqlstr = sqlstr & ",b.acode"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sqlstr = sqlstr & ",case when nvl(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For i = 1 To iMaxProjectCount - 1
                sqlstr = sqlstr & ",case when bitand(a.property," & vProjKey.Rows(i).Item(4) & ")<>0 then case when b." & vProjKey.Rows(i).Item(6) & "= ' ' then '无' else b." & vProjKey.Rows(i).Item(6) & " end else NULL end"
            Next
        Else
            sqlstr = sqlstr & ",case when isnull(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For i = 1 To iMaxProjectCount - 1
                sqlstr = sqlstr & ",case when (a.property & " & vProjKey.Rows(i).Item(4) & ")<>0 then case when b." & vProjKey.Rows(i).Item(6) & " = ' ' then '无' else b." & vProjKey.Rows(i).Item(6) & " end else NULL end"
            Next
        End If


        sqlstr = sqlstr & ",b.expl"
        sqlstr = sqlstr & "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0")
        sqlstr = sqlstr & "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0")
        sqlstr = sqlstr & "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0")
        sqlstr = sqlstr & "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0")
        sqlstr = sqlstr & ",m.vPrepare"


        sqlstr = sqlstr & " from " & fn_TBName("f_hvoucher m")
        sqlstr = sqlstr & "," & fn_TBName("f_ivoucher b")
        sqlstr = sqlstr & "," & fn_TBName("f_vtype t")
        sqlstr = sqlstr & "," & fn_TBName("acode a")
        sqlstr = sqlstr & " Where b.ayear= m.ayear "
        sqlstr = sqlstr & " and b.amonth = m.amonth"
        sqlstr = sqlstr & " and b.vtype = m.vtype"
        sqlstr = sqlstr & " and b.vno = m.vno"
        sqlstr = sqlstr & " and t.vtype = m.vtype"
        sqlstr = sqlstr & " and m.ayear =" & CurYear
        sqlstr = sqlstr & " and a.acode=b.acode"
        sqlstr = sqlstr & " and ( m.amonth between " & BegPeriod & " and " & EndPeriod & ") "
        ' The ordering keeps the lines of each voucher together and in line order.
        sqlstr = sqlstr & " Order by m.amonth,m.vtype,m.vno,b.ino"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sqlstr, pAvi, False, iMaxProjectCount) Then
            Exit Function '凭证表
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vRetValue = True
        Return vRetValue

    End Function

    ''' <summary>
    ''' On Oracle the table name is prefixed with the schema mDBName, so with mDBName ACC1, "acode
    ''' a" becomes "ACC1.acode a". Callers pass the alias inside sTableName, which works because the
    ''' prefix is added before the whole string.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim vRetValue As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            vRetValue = mDBName & "." & sTableName
        Else
            vRetValue = sTableName
        End If
        If sAliasName <> "" Then
            vRetValue = vRetValue & " " & sAliasName
        End If
        Return vRetValue
    End Function

    ''' <summary>
    ''' Reads the defname of the defs row with sysid 1 and deftype 0 from the selected set. It
    ''' returns "" when there is no row; an error jumps to the handler and leaves without setting a
    ''' value.
    ''' </summary>
    Private Function fn_UserName() As String
        On Error GoTo errHandle
        Dim sSQL As String
        Dim vData = ""
        Dim Table_ As DataTable = Nothing

        sSQL = "SELECT defname "
        sSQL = sSQL & " from " & fn_TBName("defs")
        sSQL = sSQL & " where sysid=1"
        sSQL = sSQL & " and deftype=0"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Table_ = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(Table_) OrElse Table_.Rows.Count = 0 Then Return ""
        Return xFormat(Table_.Rows(0)(0), iDataFormat.iString)

        Exit Function
errHandle:
    End Function
    ''' <summary>
    ''' Parses each dimension's definition text in column 5. A "DISPLAYNAME=x;…CODEFILED=y;" form
    ''' sets name x and code field y. Otherwise a "SELECT nm FROM tb;" form sets name nm and source
    ''' table tb. Each value must end with ";", because the end position comes from InStr.
    ''' </summary>
    Private Sub fn_GetProjKey(ByVal vKey As DataTable)
        Dim vProj As String
        Dim i, k As Integer
        For i = 0 To vKey.Rows.Count - 1
            vProj = vKey.Rows(i).Item(5)
            ' Definitions that are blank apart from line breaks leave the row unchanged.
            If Replace(vProj, vbCrLf, "") <> "" Then
                k = InStr(1, UCase(vProj), "DISPLAYNAME=")
                If k Then
                    ' 12 is the length of "DISPLAYNAME=", so k now points at the first character
                    ' of the value; 10 below is the length of "CODEFILED=".
                    k = k + 12
                    vKey.Rows(i).Item(2) = Mid(vProj, k, InStr(k, vProj, ";") - k)
                    k = InStr(1, UCase(vProj), "CODEFILED=")
                    If k Then
                        k = k + 10
                        vKey.Rows(i).Item(1) = Mid(vProj, k, InStr(k, vProj, ";") - k)
                    End If
                Else
                    k = InStr(1, UCase(vProj), "SELECT ")
                    Dim l As Integer = 0
                    If k > 0 Then l = InStr(k, UCase(vProj), "FROM ")
                    If k > 0 And l > 0 Then
                        ' 7 and 5 skip "SELECT " and "FROM ", so the name is the text between
                        ' them.
                        k = k + 7
                        vKey.Rows(i).Item(2) = Mid(vProj, k, l - k)
                        l = l + 5
                        vKey.Rows(i).Item(3) = Mid(vProj, l, InStr(l, vProj, ";") - l)
                    End If
                End If
                ' Trimming removes the spaces left around the SELECT and FROM parts.
                vKey.Rows(i).Item(2) = Trim(vKey.Rows(i).Item(2))
                vKey.Rows(i).Item(3) = Trim(vKey.Rows(i).Item(3))
            End If
        Next i
    End Sub
End Class
