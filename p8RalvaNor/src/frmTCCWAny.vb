' Lists the account sets stored in a local database file of an accounting package and exports a
' chosen year and period range from them through the shared export class, as periods, project
' types, projects, accounts, general-ledger balances and vouchers. OnP8Start sets up file-based
' collection. OnLoadTree uses OnLoadDataFile to fill TVItems with one node per account set.
' Picking a node fills vAcct, acctCode and startYear and reloads the year and period lists.
' OnTranProc walks the checked nodes through GetNode and iniTranPar. OnMyTranProc writes the main
' definition file first and then each selected export in a fixed order, all reading the shared
' connection string, account row and year and period fields.
Imports System
Imports System.IO
Imports SysProg
Imports Microsoft.VisualBasic
Imports System.Data
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsProcTran


Public Class frmTCCWAny

    Inherits p8Form.frmP8Form

    '窗体参数(不同的软件需重新定义)
    ''' <summary>
    ''' 窗体变量，需要重新定义
    ''' </summary>
    ''' <remarks></remarks>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date '起始日期（G5515软件用）
    ''' <summary>
    ''' Set when OnLoadDataFile opens a file and reused by iniTranPar, so every export queries the
    ''' file that was last loaded into the tree.
    ''' </summary>
    Private m_sConn As String = "" '数据库连接
    Private acctCode As String
    Private acctName As String
    ''封db软件用,项目包一器暂时取成起始年做判断
    Private startYear As Integer
    ''' <summary>
    ''' Row of the AcctData table for the current account set: index 0 code, 1 name, 2 start year, 3
    ''' end year (the zt columns inityear and curyear).
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' 系统进度条
    ''' </summary>
    ''' <remarks></remarks>

    Private pAvi As CommLib.clsProgress
    '----------------------------------------
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String  '取开年第一期的第一天
    Private sEndDate As String  '取开年第N期的最后一天
    Private strDate As String   '取账套内取值日期参数
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form's selection in OnMyTranProc
    ''' and are read by every export query below.
    ''' </summary>
    Private CurYear As Integer  '取账套内取值年份
    Private BegPeriod As Integer   '取取值起月
    Private EndPeriod As Integer   '取取值止月
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to zero by OnTranProjectType and passed as the project count to the account, balance
    ''' and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer '对于合并、转换、升级时的最大项目数

    '其他变量定义
    Dim i As Integer
    Dim s As String                 '取软件版本
    Dim sBegPeriod As String    '起始期
    Private m_sDriver As String  '驱动
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0       '帐套总数

    '公司账套信息
    Dim UID As String       '登陆帐号
    '结束定义变量


    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '初始化基类窗体
        MyBase.OnP8Start(Nothing)
        '以下代码必须改动
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile   '--文件数据采集
        ' The database type is declared here and in eDataBaseType below; m_DataBaseType keeps a
        ' copy so OnLoadDataFile can stamp it on each account-set row.
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_AnyWhere}  '--天财软件
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType

        '获取数据库目录文件信息。

        '是否使用系统设置路径下的目录文件。
        mFormInfo.AcctUsePath = False
        '指定数据库目录文件名称。
        mFormInfo.AcctFile = "TCCW.ini"
        '指定账套目录文件中文描述(请先将文件窗体初始化中数据文件描述,其它代码不需要再定义)
        mFormInfo.AcctFileCaption = "天财帐套文件(TCCW.ini)"

        '获取会计软件数据文件名称。
        '系统是否使用默认路径下的数据文件。
        mFormInfo.DataUsePath = False
        '获取数据文件通配符,多个以分号隔开
        mFormInfo.DataFile = "*.db"
        '获取数据文件通配符中文名称(中文名称需要在窗体初始化中定义)
        mFormInfo.DataFileCaption = "天财数据文件(*.db)"


        ' The earlier call with Nothing prepares the base form; this second call hands it the
        ' fully filled settings.
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' 自动查找会计软件安装目录下的所有数据文件.
    ''' </summary>
    ''' <returns>存放会计软件安装目录下所有数据的集合.</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        ' Any registry error jumps to the empty handler, so the function returns Nothing instead
        ' of a partial list.
        On Error GoTo PROC_ERR

        '定义返回子节点哈希表(子节点名称-->子节点文件名).
        Dim myTable As Hashtable = New Hashtable
        Dim mArrList As New ArrayList
        Dim strIniFile As String
        Dim strPath As String
        Dim myChildNode() As String
        Dim i As Integer

        ' Each subkey name under this HKEY_LOCAL_MACHINE key is treated as one installed product.
        myChildNode = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司", "")

        For i = LBound(myChildNode) To UBound(myChildNode)
            strIniFile = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司\" & myChildNode(i), "inifile", "")

            ' Keeps only entries whose inifile value is non-empty and contains both Chinese
            ' keywords; each match becomes a table with a display name (label@subkey) and the
            ' uninstall path looked up with the "-f" option.
            If strIniFile <> "" And strIniFile Like "*天财*" And strIniFile Like "*财务*" Then
                '如果获取的ini文件不为空,则加入哈希表(XXXX软件<-->XXXX.ini )
                '多数会计软件数据文件目录均为软件安装目录.
                strPath = clsComm.xGetUninstallPath(myChildNode(i), "-f")
                strIniFile = "天财软件" & "@" & myChildNode(i)
                ' A new Hashtable is made for every match, so entries in mArrList do not share one
                ' table.
                myTable = New Hashtable
                myTable.Add("sName", strIniFile)
                myTable.Add("sPara", strPath)
                mArrList.Add(myTable)
            End If
        Next i
        Return mArrList

PROC_ERR:
    End Function


    ''' <summary>
    ''' 加载账套文件
    ''' </summary>
    ''' <param name="StartPara">自动查找返回参数,如果手工查找,返回"".</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks>
    ''' 1.如果为手工查找,参数为空字符串,将默认加载基本数据中数据文件设置值.
    ''' 2.加载目录文件完毕需将mFormInfo.mAcctFile赋值.
    ''' </remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo PROC_ERR
        Dim sAcctFile As String = ""
        ' Returns False only through the error handler; with an empty StartPara the account file
        ' and the combo text are both set to an empty string.
        OnAutoSearch = False
        '手工查找
        If StartPara <> "" Then
            sAcctFile = StartPara
        End If
        mFormInfo.mAcctFile = sAcctFile
        cobServer.Text = sAcctFile
        Return True
PROC_ERR:

    End Function

    ''' <summary>
    ''' 获取帐套数据表
    ''' </summary>
    ''' <param name="sFile">帐套文件</param>
    ''' <returns>data.datatable帐套表</returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        '--帐套表格式一定要规范，表头设置说明：
        ' 1--帐套编码, 2--帐套名称, 3--开始年, 4--结束年，5--数据库类型
        Dim m_myTable, dtTable As DataTable
        Dim strSql As String = ""
        Dim myRow As DataRow
        Dim i As Integer

        dtTable = New DataTable
        OnLoadDataFile = Nothing

        ' An empty argument falls back to the DataFile setting, which OnP8Start sets to the
        ' wildcard pattern.
        If mFormInfo.DataFile <> "" And sFile = "" Then
            sFile = mFormInfo.DataFile
        End If

        ' With no file name at all, Nothing is returned and OnLoadTree stops without filling the
        ' tree.
        If sFile = "" Then Exit Function

        '根据ConnName确定ConnName对应的ConnString
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "", "", "", "", "")

        ' Reads the code, name, start year and current year of every account set from zt, ordered
        ' by code.
        strSql = "select zth,ztmc,inityear,curyear from zt order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        dtTable = mFormInfo.MyP8Client.GetDataTable()

        m_myTable = New DataTable
        m_myTable.TableName = "AcctData"
        m_myTable.Columns.Add("AccCode")
        m_myTable.Columns.Add("AccName")
        m_myTable.Columns.Add("StartYear")
        m_myTable.Columns.Add("EndYear")
        m_myTable.Columns.Add("DBType")
        ' DBType holds the enum value, not text, unlike the other string columns.
        m_myTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        If dtTable.Rows.Count > 0 Then
            For i = 0 To dtTable.Rows.Count - 1
                ' Rows whose code formats to an empty string are skipped, so the table returned
                ' can be empty even when zt has rows.
                If clsComm.xFormat(dtTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    myRow = m_myTable.NewRow()
                    myRow("AccCode") = clsComm.xFormat(dtTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("AccName") = clsComm.xFormat(dtTable.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("StartYear") = clsComm.xFormat(dtTable.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("EndYear") = clsComm.xFormat(dtTable.Rows(i)(3), clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("DBType") = m_DataBaseType
                    m_myTable.Rows.Add(myRow)
                End If
            Next
            OnLoadDataFile = m_myTable
        Else
            ' An empty zt shows a message and returns Nothing.
            ModPub.MsgBox("无天财财务软件帐套信息!", MsgBoxStyle.Information, "")
        End If
    End Function

    ''' <summary>
    ''' 加载年度.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base list is cleared with 0,0 first, then filled with the real range below.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo PROC_ERR
        Dim BegYear As Integer
        Dim EndYear As Integer
        ' Years come from the selected account-set row; if no set has been chosen yet, vAcct is
        ' Nothing and the error handler shows the message.
        BegYear = CType(clsComm.xFormat(vAcct(2), clsComm.iDataFormat.iInteger, Nothing, 0), Integer)
        EndYear = CType(clsComm.xFormat(vAcct(3), clsComm.iDataFormat.iInteger, Nothing, 0), Integer)
        '如果没有最小年份,则赋值最大.
        If BegYear = 0 Then
            ' Example: start year blank or 0 with end year 2020 gives a single-year range of 2020
            ' to 2020.
            BegYear = EndYear
        End If
        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function

PROC_ERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载期间
    ''' </summary>
    ''' <param name="arrPeriod">ArrayList 传参数[期间] As Integer]</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' The arrPeriod argument is ignored; the list is cleared and then always offers months 1
        ' to 12.
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim AllPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear

        For i = 1 To 12
            AllPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(AllPeriod)
    End Function

    ''' <summary>
    ''' 加载树形账套信息.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo PROC_ERR

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim m_dbTable As DataTable = Nothing
        Dim chdNode As TreeNode
        Dim i As Integer

        ' vData is passed on as the data-file path; a Nothing result leaves the tree empty.
        m_dbTable = OnLoadDataFile(vData)
        If m_dbTable Is Nothing Then Exit Sub

        For i = 0 To m_dbTable.Rows.Count - 1
            ' The tree is one level deep: node text is the set name and the Tag holds its whole
            ' AcctData row, which OnLoadTreeItem and GetNode rely on.
            chdNode = TVItems.Nodes.Add(m_dbTable.Rows(i)(1))
            chdNode.Tag = m_dbTable.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub

PROC_ERR:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' 加载点击账套后的事件.(选择账套后可以查询该账套的期间，从而默认选择期间，则可以不用填写年度期间.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with an AcctData row change the current set; other nodes are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            acctCode = vAcct(0).ToString
            acctName = vAcct(1).ToString
            ' A blank or non-numeric start year raises an exception here, because this method sets
            ' no error handler.
            startYear = CType(vAcct(2).ToString, Short)
            txtCustName.Text = e.Text
            ' Years are reloaded before periods, since OnLoadPeriod reads iBegYear from the year
            ' list.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively; each checked leaf carrying an AcctData row starts one batch
    ''' through iniTranPar, and every other node has its children searched instead.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True '只要有一个达到条件,则返回TRUE
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '在这里定义连接字符串等初始化信息
        ' The export queries read this set's row, code and start year, as OnLoadTreeItem sets them.
        vAcct = CType(e.Tag, DataRow)
        acctCode = vAcct(0).ToString
        startYear = CType(vAcct(2).ToString, Short)
        ' The company name is the text after the first "|" when present, for example "001 | Head
        ' office" gives "Head office"; otherwise the whole trimmed node text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' All checked sets use the same connection string, so they must come from the one loaded
        ' file.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '先获取基类信息
        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' 转换的主要方法,子类为业务实现
    ''' </summary>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is exported if the base form's input check fails.
        If MyBase.OnCheckInput = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi    '将进度赋值给接口中定义的TranPgr,相当于指针进度
        Dim myProStep As New p8Form.clsProStep(Me)
        ' The progress bar's step total comes from clsProStep, and each export step below calls
        ' xAddStep once.
        pAvi.xSetProgressStep(myProStep.OnGetSetp, 0)
        '多个转换类
        GetNode(TVItems)  '获取所有结点集合,主要取选择的结点值
        ' Called once after every checked node has been processed.
        MyBase.OnTranBatchOK() 'end of all

    End Function

    ''' <summary>
    ''' 判断i值是否在数组中
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns>存在：true;不存在：false</returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Tests whether the numeric value of the export type is in the list of export types chosen
        ' on the form.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing

        '取软件内的年度期间数据
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        '获取包括年度月份的导出目录.
        sExportPath = sTmpExportPath
        '定义范围变量.
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        '--------------------------------------
        '1.首先生成主文件.
        '2.依据"主文件"中"转换范围"给出的导出类型及"导出方案"中选中的表→导出.
        '--------------------------------------

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, for example periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                 EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function   '主文件生成失败,则跳出,否则又会创建空的文件
        End If

        pAvi.xAddStep()

        ' Exports run in a fixed order: period, project type, project, account, balance, voucher.
        ' The first one that fails or is stopped returns False, and OnExportOK is then skipped.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            '导出期间
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            '导出一级项目类型
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            '导出一级项目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            '导出科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            '导出总帐余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '导出总帐凭证
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        mExportClass.OnExportOK()

        Return True

    End Function


    ''' <summary>
    ''' 导出期间
    ''' </summary>
    ''' <returns>False/Ture</returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        '获取导出期间数据SQL语句.
        Dim sSQL As String = ""
        OnTranPeriod = False

        '导出到的目的地，数据起始期，数据结束期
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        ' A stop by the user returns False, which ends OnMyTranProc before the later exports.
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        iMaxProjectCount = 0
        OnTranProjectType = False

        '获取项目一级类型数据

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    '导出一级项目
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        ' Like the project-type export, this passes an empty query and a count of 1.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    '导出科目
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False

        '获取科目数据SQL
        sSQL = "select kmbm"
        sSQL = sSQL & " ,kmmc"
        sSQL = sSQL & " ,kmlx"
        ' Balance direction from the first digit of the account code: "1001" or "4001" gives 1,
        ' "2201" gives -1.
        sSQL = sSQL & " ,case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end"
        sSQL = sSQL & " ,0 "
        ' The current year of the set (end year) is read from zb; any earlier year is read from
        ' zb_history filtered by that year.
        If CurYear = vAcct(3) Then
            sSQL = sSQL & " from DBA.zb "
            sSQL = sSQL & " where zth =" & vAcct(0)
        Else
            sSQL = sSQL & " from DBA.zb_history"
            sSQL = sSQL & " where  zth=" & vAcct(0) & " and  year =" & CurYear
        End If
        sSQL = sSQL & " Order by 1 "

        '导出科目数据.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    '导出总帐余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        ' Two ways to get balances: voucher-based per-period queries when OnIsZZGLBal is true,
        ' otherwise one query of stored balances from zb or zb_history.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then

            ' One query and one export call per period, each giving the opening balance and that
            ' period's amounts for every account.
            For i = BegPeriod To EndPeriod
                sSQL = "select a.ACNT_CODE"
                sSQL = sSQL & "," & i
                sSQL = sSQL & ",a.qcye"
                sSQL = sSQL & ",0"
                sSQL = sSQL & ",b.jffs"
                sSQL = sSQL & ",b.dffs"
                sSQL = sSQL & ",0"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " from (select a.ACNT_CODE"
                ' Opening balance is initial balance plus (C total minus D total), times 1 when
                ' BALANCE_POS is 'C' and -1 otherwise. Example: initial 100, C 30, D 10, position
                ' 'D' gives 100 + 20 × -1 = 80.
                sSQL = sSQL & ",sum(a.BALANCE)+(sum(a.jfje)-sum(a.dfje))*(case when b.BALANCE_POS = 'C' then 1 else -1 end) as qcye"
                sSQL = sSQL & " from (select ACNT_CODE"
                sSQL = sSQL & ",BALANCE"
                sSQL = sSQL & ",0 jfje"
                sSQL = sSQL & ",0 dfje"
                sSQL = sSQL & " from DBA.CHECK_ITEM_INITIAL "
                sSQL = sSQL & " union all"
                sSQL = sSQL & " select d.acnt_code"
                sSQL = sSQL & ",0 as qcye"
                sSQL = sSQL & ",sum(case when a.dbcr_tag = 'C' then a.amount else 0 end) as jfje"
                sSQL = sSQL & ",sum(case when a.dbcr_tag = 'D' then a.amount else 0 end) as dfje"
                sSQL = sSQL & " from slip_main a"
                sSQL = sSQL & " left join slip_parent b on a.slip_year = b.slip_year"
                sSQL = sSQL & " and a.slip_period = b.slip_period"
                sSQL = sSQL & " and a.slip_seq = b.slip_seq"
                sSQL = sSQL & " left join C_SLIP_TAG c on a.slip_tag = c.slip_tag "
                ' The prefix join adds a voucher line to every account whose code starts the
                ' line's code, so a line on 100201 counts under both 1002 and 100201.
                sSQL = sSQL & " inner join CODE_ACNT d on a.acnt_code like d.ACNT_CODE + '%'"
                ' Period 1 takes every year before CurYear. Later periods also take CurYear with
                ' slip_period below i: for CurYear 2020 and i = 3, slip_year < 2020, or
                ' slip_year = 2020 and slip_period < 3.
                If i = 1 Then '由于起始年份可能出现数据有问题的情况，所以期初的时候自动找最前一年。
                    sSQL = sSQL & " where a.slip_year < " & CurYear
                Else
                    sSQL = sSQL & " where (a.slip_year < " & CurYear
                    sSQL = sSQL & " or (a.slip_year = " & CurYear & " and a.slip_period < " & i & "))"
                End If
                ' Vouchers before the set's start year are never counted, even in the period 1
                ' case.
                sSQL = sSQL & " and a.slip_year >= " & startYear
                ' Single quotes in the account code are doubled so the code stays one SQL string
                ' literal.
                sSQL = sSQL & " and a.ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
                sSQL = sSQL & " and d.ACNT_LEVEL <> 0"
                sSQL = sSQL & " group by d.acnt_code) a"
                sSQL = sSQL & " left join CODE_ACNT b on a.ACNT_CODE = b.ACNT_CODE"
                sSQL = sSQL & " group by a.ACNT_CODE,b.BALANCE_POS) a"
                ' The current period's C and D totals are left-joined, so accounts with no
                ' movement in period i still appear with NULL amounts.
                sSQL = sSQL & " left join (select ACNT_CODE"
                sSQL = sSQL & " ,SLIP_PERIOD"
                sSQL = sSQL & " ,sum(case when DBCR_TAG = 'C' then amount else 0 end) as jffs"
                sSQL = sSQL & " ,sum(case when DBCR_TAG = 'D' then amount else 0 end) as dffs"
                sSQL = sSQL & " from SLIP_MAIN"
                sSQL = sSQL & " where slip_year = " & CurYear
                sSQL = sSQL & " and SLIP_PERIOD = " & i
                sSQL = sSQL & " and ACCOUNT_BOOK_CODE = '" & Replace(acctCode, "'", "''") & "'"
                sSQL = sSQL & " group by acnt_code,slip_period) b"
                sSQL = sSQL & " on a.ACNT_CODE = b.ACNT_CODE"
                sSQL = sSQL & " order BY 1,2"
                '导出总账余额表
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then Exit Function

                If pAvi.xStoped = True Then Exit Function
            Next
        Else
            sSQL = "select kmbm"
            ' Starting at period 1, the opening balance is ncye, signed first by yebz and then by
            ' the first digit of the account code.
            If BegPeriod = 1 Then
                sSQL = sSQL & " ,ncye*(case when yebz=1 then 1 else -1 end)*(case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end)"
            Else
                sSQL = sSQL & " ,(m+" & BegPeriod - 1 & "+1-m+" & BegPeriod - 1 & "+2)"
                sSQL = sSQL & " *(case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end)"
            End If
            sSQL = sSQL & " ,0 "
            ' Same table choice as the account export: zb for the set's end year, zb_history for
            ' earlier years.
            If CurYear = vAcct(3) Then
                sSQL = sSQL & " from DBA.zb "
                sSQL = sSQL & " where zth =" & vAcct(0)
            Else
                sSQL = sSQL & " from DBA.zb_history"
                sSQL = sSQL & " where  zth=" & vAcct(0) & " and  year =" & CurYear
            End If
            sSQL = sSQL & " order by 1"


            '导出总帐余额数据.
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

            If pAvi.xStoped = True Then Exit Function
        End If


        pAvi.xAddStep()
        Return True

    End Function

    '导出总帐凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""

        OnTranGLVoucher = False
        ' Voucher columns keep the export's fixed thirteen-column layout; the voucher number,
        ' project and project data are filled with constants.
        sSQL = "select ''" '凭证编号 1
        sSQL = sSQL & " ,p.rq" '凭证日期 2
        sSQL = sSQL & " ,f.ym" '会计期间 3
        sSQL = sSQL & " ,''" '核算一级项目 4
        sSQL = sSQL & " ,p.pzh" '凭证号 5
        sSQL = sSQL & " ,p.fjs" '附件张数 6
        sSQL = sSQL & " ,f.kmbm" '科目编码 7
        sSQL = sSQL & " ,f.zy" '摘要 8
        sSQL = sSQL & " ,f.jfje" '借方 9
        sSQL = sSQL & " ,f.dfje" '贷方 10
        sSQL = sSQL & " ,0" '数量 11
        sSQL = sSQL & " ,0" '单价 12
        sSQL = sSQL & " ,NULL " '一级项目数据 13
        sSQL = sSQL & " from DBA.fl f "
        ' Lines in fl are matched to their voucher header in pz on set, year, period and voucher
        ' number together.
        sSQL = sSQL & " inner join DBA.pz p on p.zth=f.zth and p.nm=f.nm and p.ym=f.ym and p.pzh=f.pzh "
        sSQL = sSQL & " where f.nm=" & CurYear
        sSQL = sSQL & " and f.zth=" & vAcct(0)
        ' The period range is inclusive at both ends, for example 3 to 5 takes periods 3, 4 and 5.
        sSQL = sSQL & " and f.ym between " & BegPeriod & " and " & EndPeriod
        ' Sorted by period, then the empty project column, then voucher number, then date, so
        ' lines of one voucher stay together.
        sSQL = sSQL & " order by 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function


End Class
