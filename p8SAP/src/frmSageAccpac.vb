' A Windows form that lets the user choose companies held in SQL Server databases and exports
' their general ledger data to files. OnLoadTree asks OnLoadDB for the databases on the chosen
' server. For each one it sets mDBName and calls OnLoadAcct, which reads that database's CSCOM
' companies into child nodes whose Tag is a DataRow. Selecting a child or transferring a checked
' one sets the shared fields ORGID, mDBName and m_sConn. The year, period and export queries read
' those fields, and every ledger query filters AUDTORG on ORGID. OnTranProc walks the checked
' nodes, and OnMyTranProc writes the selected file types in a fixed order.
Imports System.Data
Imports p8Form
Imports CommLib
Imports SysProg
Imports System.Windows.Forms
Public Class frmSageAccpac
    Inherits frmP8Form
#Region "全局变量"
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a company node's Tag. Column 0 holds the company id that becomes ORGID, and
    ''' the "Database" column names its database.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Year and period fields start from the globals when the form is built and are read again from
    ''' them at the start of OnMyTranProc, so each export uses the current selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Decides how fn_TBName builds table names. OnLoadTree copies it from mFormInfo before any
    ''' table name is built.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer ''DataBase的类型
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 only in OnTranProjectType and then passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Database in use. OnLoadAcct reads it both for its connection and for the Database column, so
    ''' it must be set before that call.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection to the selected company's database, built by OnLoadTreeItem or iniTranPar and
    ''' used by the year and period queries.
    ''' </summary>
    Dim m_sConn As String
    Dim SvAcct As New System.Collections.ArrayList
    ''' <summary>
    ''' Company id set from column 0 of the node's DataRow. It is doubled by fn_SqlStr wherever it
    ''' goes into an AUDTORG filter.
    ''' </summary>
    Dim ORGID As String
#End Region
    ''' <summary>
    ''' 初始函数
    ''' </summary>
    ''' <param name="vClsForm"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing, then again after mFormInfo is filled. Only the
        ' financial export and SQL Server are offered.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase ''本表单的帐套类型
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin} ''SAP支持的导出数据
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer} ''SAP支持的数据库类型
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer ''SAP的默认数据库
        MyBase.OnP8Start(mFormInfo) ''初始控件信息
    End Sub
    ''' <summary>
    ''' 搜索
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' No search is done; an empty list is returned.
        Dim arrData As New ArrayList
        Return arrData
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err

        Exit Function
Err:
    End Function
    ''' <summary>
    ''' 查找帐套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadAcct() As DataTable
        ' Any error jumps to Err, which shows the message and returns DtReturn.
        On Error GoTo Err

        Dim DtTemp As New DataTable ''临时数据表
        Dim DtReturn As DataTable = DtTemp
        Dim sConnString As String = ""
        Dim StrSQL As String = ""
        ' bolConWithServer picks between the server name from cobServer and the separate IP,
        ' instance and port boxes. The same choice is repeated wherever a connection string is
        ' built.
        If bolConWithServer = True Then
            sConnString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConnString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        StrSQL = "SELECT ORGID,"
        StrSQL = StrSQL & " CONAME "
        StrSQL = StrSQL & " FROM " & fn_TBName("CSCOM")
        StrSQL = StrSQL & " Order by 1 "
        mFormInfo.MyP8Client.ConnectionString = sConnString
        mFormInfo.MyP8Client.CommandText = StrSQL
        DtTemp = mFormInfo.MyP8Client.GetDataTable

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh") ''字段:账套编号
        dt.Columns.Add("ZtName") ''字段:账套名称
        dt.Columns.Add("Database") ''字段:数据库
        dt.Columns.Add("ServerName") ''字段:服务器
        dt.Columns.Add("DBType") ''字段:数据库类型
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ' OnLoadTree reads column index 5, so DispName must stay the sixth column.
        dt.Columns.Add("DispName")
        ''加载好帐套后每个帐套
        If IsNothing(DtTemp) OrElse DtTemp.Rows.Count = 0 Then
            ModPub.MsgBox("赛捷Accpac ERP财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return DtReturn
        Else
            Dim lCount As Integer = 0
            Dim r As Integer
            For r = lCount To DtTemp.Rows.Count - 1
                ' Rows with a blank first column are dropped.
                If CommLib.clsComm.xFormat(DtTemp.Rows(r).Item(0), clsComm.iDataFormat.iString) <> "" Then
                    Dim Row As DataRow = dt.NewRow
                    Row("ZtBh") = CommLib.clsComm.xFormat(DtTemp.Rows(r).Item(0), clsComm.iDataFormat.iString)
                    Row("ZtName") = CommLib.clsComm.xFormat(DtTemp.Rows(r).Item(1), clsComm.iDataFormat.iString)
                    Row("Database") = mDBName
                    Row("ServerName") = cobServer.Text
                    Row("DBType") = m_DataBaseType
                    ' A company "A1" named "Main" gives DispName "A1|Main". iniTranPar later
                    ' splits on "|" to recover "Main".
                    Row("DispName") = CommLib.clsComm.xFormat(DtTemp.Rows(r).Item(0), clsComm.iDataFormat.iString) & "|" & CommLib.clsComm.xFormat(DtTemp.Rows(r).Item(1), clsComm.iDataFormat.iString)
                    dt.Rows.Add(Row)
                End If
            Next
        End If
        Return dt

' Reached only through On Error, because Return dt exits first on success.
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return DtReturn
    End Function
    ''' <summary>
    ''' 加载账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDB() As ArrayList ''参数帐套类型
        ' Connects to the master database and passes the table name GLAMF to DBExpand.xSQL_FindDB.
        ' OnLoadTree uses element 0 of the result as a DataTable whose first column is a database
        ' name.
        On Error GoTo Err

        Dim arrData As New ArrayList
        Dim arrReturn As ArrayList = arrData

        ' With no server entered, an empty list is returned and no message is shown.
        If cobServer.Text = "" Then ''如果没有找到服务器
            Return arrReturn
        End If
        Dim conn As String
        If bolConWithServer = True Then
            conn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            conn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = conn
        ''默认SQL查询账套
        arrData = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GLAMF")
        If arrData.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return arrData
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return arrReturn

    End Function
    ''' <summary>
    ''' 加载年间
    ''' </summary>
    ''' <param name="iStartYear">起始年度</param>
    ''' <param name="iEndYear">结束年度</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called with (0, 0) first to clear the year controls. The real range is
        ' passed at the end.
        Dim Upyear, Downyear As Integer
        MyBase.OnLoadYear(0, 0) '调用父类清空date控件
        On Error GoTo Err
        ''SQL查询语句
        Dim StrSQL As String = ""
        ' fn_TBName trims the trailing space in "GLJEH ".
        StrSQL = "select  DISTINCT FSCSYR  from " & fn_TBName("GLJEH ") ''查询年度
        StrSQL = StrSQL & " where AUDTORG='" & fn_SqlStr(ORGID) & "' order by 1" '' GroupID ==AUDTORG
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = StrSQL
        Dim mDatatable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mDatatable) OrElse mDatatable.Rows.Count = 0 Then '筛选无数据
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else ''获取数据库最大年度和最小年度
            ' The years are sorted ascending, so for years A < B < C, Upyear gets A (the smallest)
            ' and Downyear gets C. When no rows come back, both stay 0 and the base receives (0,
            ' 0).
            Upyear = mDatatable.Rows(0).Item(0)
            Downyear = mDatatable.Rows(mDatatable.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(Upyear, Downyear)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return False
    End Function
    ''' <summary>
    ''' 加载期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Clears the period list through the base, then fills it with the distinct periods of the
        ' start year for the current ORGID.
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)
        Dim iBegYear As Integer = mFormInfo.iBegYear '起始时间
        ' With no start year (0), the list is left empty.
        If iBegYear = 0 Then Exit Function
        ''SQL查询语句
        Dim StrSQL As String = "select distinct FSCSPERD "
        StrSQL = StrSQL & " From " & fn_TBName("GLJEH")
        StrSQL = StrSQL & " where AUDTORG='" & fn_SqlStr(ORGID) & "'"
        ' The year is compared against the fiscal year FSCSYR, as the exports do.
        StrSQL = StrSQL & " And FSCSYR = " & iBegYear
        StrSQL = StrSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = StrSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim mDatatable = mFormInfo.MyP8Client.GetDataTable
        Dim arrData As New ArrayList
        If IsNothing(mDatatable) OrElse mDatatable.Rows.Count = 0 Then '筛选无数据
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else ''获取期间
            Dim r As Integer
            For r = 0 To mDatatable.Rows.Count - 1
                ' Period values are passed to the base as read, in ascending order.
                arrData.Add(mDatatable.Rows(r).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrData)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return False
    End Function
    ''' <summary>
    ''' 加载树状图
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim objNode As TreeNode '父节点
        Dim dtAcct As DataTable ''账套

        On Error GoTo Err
        ''账套初始类型
        m_DataBaseType = mFormInfo.eDataBaseType
        ''树状图清空数据
        TVItems.Nodes.Clear()
        ''加载帐套,用表数据类型存放，可以通过数据表行列操作帐套信息
        Dim arrDB As ArrayList = OnLoadDB()

        ' OnLoadDB returns an empty list when no server is entered or it fails, and the tree then
        ' stays empty.
        If arrDB.Count = 0 Then Exit Sub
        Dim dtDB As DataTable = arrDB(0)
        Dim i, j As Integer
        For i = 0 To dtDB.Rows.Count - 1
            ' Parent node per database. Its Tag is the name string, which keeps it apart from
            ' company nodes, whose Tag is a DataRow.
            objNode = TVItems.Nodes.Add(dtDB.Rows(i).Item(0)) ''添加一个父节点
            objNode.Tag = dtDB.Rows(i).Item(0) ''使标签等于数据库名称
            ' OnLoadAcct builds its connection and Database column from mDBName, so this
            ' assignment has to come before the call.
            mDBName = dtDB.Rows(i).Item(0)
            dtAcct = OnLoadAcct()
            If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
                ' A database with no companies keeps its node but gets no children and is not
                ' expanded.
                Continue For ''跳回循环继续
            Else    ''筛选账套信息  账套的数据表：服务器名称、数据库、数据库类型、账套编号、名称
                dtAcct.TableName = "AcctData" ''账套数据表
                For j = 0 To dtAcct.Rows.Count - 1
                    ' Column 5 is DispName. The DataRow Tag is what OnLoadTreeItem and GetNode
                    ' test to recognise a company node.
                    Dim objSubNode = objNode.Nodes.Add(dtAcct.Rows(j).Item(5)) ''dispname
                    objSubNode.Tag = dtAcct.Rows(j) ''使标签等于数据行
                Next
            End If
            objNode.Expand() ''展开账套
        Next

        OnSelectFristAcct(TVItems) ''默认加载时从第一帐套添加

        Exit Sub
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' 重写方法，加载树子项信息
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Acts only on company nodes. It points the shared fields and the client connection at
        ' that company, then reloads years and periods.
        Dim sConn As String = ""
        Dim d As Boolean
        d = e.Tag.GetType() Is GetType(DataRow)
        If d Then
            vAcct = e.Tag
            'Get Account Conn String
            ORGID = vAcct(0)
            mDBName = vAcct("Database")
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years load before periods, because OnLoadPeriod queries the year held in
            ' mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' 遍历节点
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNode(ByVal e) As Boolean
        ' Walks the tree recursively. The untyped parameter is used late-bound, so either the
        ' TreeView or a TreeNode can be passed through .Nodes. A node that is not a checked
        ' company leaf is searched in turn. For example, an unchecked database node with a checked
        ' company child still gets that child transferred. The Boolean returned reflects only
        ' matches at this level, since the recursive results are discarded.
        Dim d As Boolean
        Dim dNode As TreeNode
        For Each dNode In e.Nodes
            d = dNode.Checked AndAlso dNode.Nodes.Count = 0 AndAlso dNode.Tag.GetType() Is GetType(DataRow)
            If d Then
                GetNode = True
                iniTranPar(dNode)
            Else
                GetNode(dNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' 赋值ORGID
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Sets the shared fields for one checked company, then runs one export for it through
        ' OnTranBatch. Several checked companies are handled one after another, each overwriting
        ' ORGID, mDBName and m_sConn.
        vAcct = e.Tag
        ORGID = vAcct(0)
        mDBName = vAcct("Database")
        If InStr(e.Text, "|") > 0 Then ''按|分隔
            ' Text "A1|Main" gives sCompanyName "Main". Text without "|" is used whole after
            ' trimming.
            sCompanyName = Trim$(Split(e.Text, "|")(1)) ''获取公司名称
        Else
            sCompanyName = Trim$(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    ''' <summary>
    ''' 重写是导入流程 区分导出流程
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        '如果不全
        If Not OnCheckInput() Then
            ' When OnCheckInput fails, nothing is created and no node is visited.
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' The progress object is shared through mFormInfo.TranPgr and pAvi. Every step function
        ' below advances or checks it.
        mFormInfo.TranPgr = pAvi
        Dim clsPS As New clsProStep(Me)
        ''Applly的设置步长
        Call pAvi.xSetProgressStep(clsPS.OnGetSetp)

        GetNode(TVItems)

        ' Runs after all checked companies have been processed.
        OnTranBatchOK() 'Reset Button
    End Function
    ''' <summary>
    ''' 重写导出参数部分
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolR As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolR = False

        pAvi.xSetTipText("正在创建主文件...")
        ''主文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod) + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep() ''前进一个步长

        ' The selected file types run in a fixed order. The first failure or cancel returns False
        ' without calling OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            pAvi.xSetTipText("正在处理财务信息...")
            ''创建期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            ''创建科目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        bolR = True

        Return bolR
    End Function
    ''' <summary>
    ''' 转换期间信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = "" ''查询语句
        OnTranPeriod = False ''表示出错
        ' Writes a monthly calendar of 12 periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' Cancel is checked after each file is written, so a file already in progress is completed
        ' before stopping.
        If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
        pAvi.xAddStep() ''前进一个步长
        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' 转换SAP期间的项目类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = "" ''查询语句
        iMaxProjectCount = 0
        OnTranProjectType = False ''表示出错

        ' Passes an empty query string to xExport_ToFile.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
        pAvi.xAddStep() ''前进一个步长
        OnTranProjectType = True

    End Function
    ''' <summary>
    ''' 转换SAP项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = "" ''查询语句
        OnTranProject = False ''表示出错
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
        pAvi.xAddStep() ''前进一个步长
        OnTranProject = True

    End Function
    ''' <summary>
    ''' 转换SAP科目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = "" ''查询语句

        OnTranAccount = False ''表示出错

        ' Columns are the account id, its description, its first character, a direction of 1 when
        ' acctbal is 1 and −1 otherwise, then constant values. GLAMF is named directly here rather
        ' than through fn_TBName.
        strSQL = "SELECT DISTINCT acctid, "
        strSQL = strSQL & " ACCTDESC, LEFT(acctid, 1) AS Expr1, "
        strSQL = strSQL & " CASE WHEN acctbal = 1 THEN 1 ELSE - 1 END AS t, 0 ,'',1,1 AS Expr2 "
        strSQL = strSQL & " FROM GLAMF "
        strSQL = strSQL & " where AUDTORG='" & fn_SqlStr(ORGID) & "'"
        strSQL = strSQL & " ORDER BY acctid"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
        pAvi.xAddStep() ''前进一个步长
        OnTranAccount = True

    End Function
    ''' <summary>
    ''' 转换SAP科目期初
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = "" ''查询语句
        OnTranGLBal = False
        ' OnIsZZGLBal chooses between one row set per period from BegPeriod to EndPeriod and a
        ' single opening balance at BegPeriod.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                ' The opening balance of period i is openbal plus NETPERD1 through NETPERD(i−1).
                ' For i = 3 that is openbal + NETPERD1 + NETPERD2. For i = 1 the inner loop does
                ' not run, leaving openbal alone. Period numbers become column names, so each must
                ' match an existing NETPERD column.
                strSQL = " select GLAMF.ACCtid AS KMDM ," & i & " AS QJ "
                strSQL = strSQL & " ,(GLAFS.openbal"
                For y As Integer = 2 To i
                    strSQL = strSQL & " +GLAFS.NETPERD" + CStr(y - 1)
                Next
                ' The sum is multiplied by 1 when acctbal is 1 and by −1 otherwise, matching the
                ' direction used in the account export.
                strSQL = strSQL & ") * CASE WHEN acctbal = 1 THEN 1 ELSE - 1 END  AS QCYE "
                strSQL = strSQL & " ,0 AS QCSL "
                ' The whole net of period i goes to one side only: debit when acctbal is 1, credit
                ' otherwise. It is not split by the sign of the amount.
                strSQL = strSQL & " ,CASE WHEN acctbal = 1 THEN GLAFS.NETPERD" & i & " ELSE 0 END AS JFFSJE"
                strSQL = strSQL & " ,CASE WHEN acctbal <> 1 THEN GLAFS.NETPERD" & i & " ELSE 0 END AS DFFSJE"
                strSQL = strSQL & " ,0 AS JFFSSL,0 AS DFFSSL"
                strSQL = strSQL & " from GLAFS,GLAMF "
                strSQL = strSQL & " where GLAFS.acctid=GLAMF.acctid "
                strSQL = strSQL & " and glafs.CURNTYPE = 'F' AND glafs.FSCSDSG = 'A' "
                strSQL = strSQL & " AND glafs.ACTIVITYSW <> 0 "
                strSQL = strSQL & " and glafs.fscsyr=" & CurYear
                strSQL = strSQL & " and glafs.AUDTORG='" & fn_SqlStr(ORGID) & "'"
                ' The flag i > BegPeriod is False only for the first period. Cancel is checked
                ' after each period, while the progress bar advances once after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, i > BegPeriod) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
            Next
            pAvi.xAddStep() ''前进一个步长
        Else
            ' Opening balance at the start of BegPeriod only. For BegPeriod 4 it is openbal +
            ' NETPERD1 + NETPERD2 + NETPERD3, and for BegPeriod 1 it is openbal.
            strSQL = " select GLAMF.ACCtid "
            strSQL = strSQL & " ,(GLAFS.openbal"
            For i As Integer = 2 To BegPeriod
                strSQL = strSQL & " +GLAFS.NETPERD" + CStr(i - 1)
            Next
            strSQL = strSQL & ") * CASE WHEN acctbal = 1 THEN 1 ELSE - 1 END,0 "
            strSQL = strSQL & " from GLAFS,GLAMF "
            strSQL = strSQL & " where GLAFS.acctid=GLAMF.acctid "
            strSQL = strSQL & " and glafs.CURNTYPE = 'F' AND glafs.FSCSDSG = 'A' "
            strSQL = strSQL & " AND glafs.ACTIVITYSW <> 0 "
            strSQL = strSQL & " and glafs.fscsyr=" & CurYear
            strSQL = strSQL & " and glafs.AUDTORG='" & fn_SqlStr(ORGID) & "'"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
            pAvi.xAddStep() ''前进一个步长
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' 转换SAP科目凭证
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = "" ''查询语句

        OnTranGLVoucher = False ''表示出错

        ' The voucher key is the trimmed batch number and journal id joined by "-". It appears
        ' both as the first column and as the voucher number.
        strSQL = " select rtrim(D.batchnbr)+'-'+rtrim(D.journalid)"                 'RJLSH
        ' The year, month and day are cast to text without zero padding, so month 3 and day 7 give
        ' "-3-7" in the assembled string.
        strSQL = strSQL & " ,convert(varchar(10),CAST(year(CAST(D.audtdate as varchar(10))) as varchar(4)) + '-'+ CAST(month(CAST(D.audtdate as varchar(10))) as varchar(2))+ '-'+CAST(day(CAST(D.audtdate as varchar(10))) as varchar(2)),23) as rq" 'RQ
        strSQL = strSQL & " ,H.FSCSPERD" '会计期
        strSQL = strSQL & " ,'', rtrim(D.batchnbr)+'-'+rtrim(D.journalid),0,"  'PZH
        strSQL = strSQL & " acctid"   'Pxh
        strSQL = strSQL & " ,D.transdesc" 'ZY
        ' A positive amount goes to debit and anything else to credit as an absolute value: −150
        ' gives debit 0 and credit 150, and 0 gives 0 on both sides. Quantities are split the same
        ' way.
        strSQL = strSQL & " ,case when D.transamt>0 then D.transamt else 0 end" 'JFJE
        strSQL = strSQL & " ,case when D.transamt>0 then 0 else abs(D.transamt) end"  'DFJE
        strSQL = strSQL & " ,case when D.transqty>0 then D.transqty else 0 end" 'JFSLRATE
        strSQL = strSQL & " ,case when D.transqty>0 then 0 else abs(D.transqty) end,D.audtuser "  'DFSLRATE,USERID
        strSQL = strSQL & " FROM   GLJEH H "
        ' Together with "D.batchnbr is not null", the left join keeps only headers that have
        ' detail lines.
        strSQL = strSQL & " left join GLJED D on H.BATCHID=D.batchnbr "
        strSQL = strSQL & " and H.BTCHENTRY = D.journalid "
        strSQL = strSQL & " WHERE H.FSCSYR = " & CurYear
        strSQL = strSQL & " and H.AUDTORG='" & fn_SqlStr(ORGID) & "'"
        ' BETWEEN includes both ends, so periods 3 to 5 take 3, 4 and 5 of CurYear.
        strSQL = strSQL & " and H.FSCSPERD Between " & BegPeriod & " and " & EndPeriod
        strSQL = strSQL & " and D.batchnbr is not null "
        strSQL = strSQL & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function ''如果FROM窗体不为空 并用户点击取消按钮，中止操作
        pAvi.xAddStep() ''前进一个步长
        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' 如果选择了相应的文件
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double before the lookup. ArrayList.Contains compares with
        ' Equals, so a stored item only matches when it is equal as that Double.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' 根据不同的数据库类型组装表名称
    ''' </summary>
    ''' <param name="sTableName"></param>
    ''' <param name="sAliasName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' The name is trimmed first: "GLJEH " becomes "GLJEH". Only Access prefixes mDBName and a
        ' dot. An unmatched type leaves an empty name, to which any alias is still appended.
        sTableName = Trim$(sTableName)
        Dim sRetVar As String = "" ''SQL 构成的表名称
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sRetVar = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sRetVar = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sRetVar = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sRetVar = sTableName
        End If
        ' With alias "H", "GLJEH" becomes "GLJEH H".
        If sAliasName <> "" Then sRetVar = sRetVar & " " & sAliasName

        Return sRetVar
    End Function
    ''' <summary>
    ''' SQL字符串值中的单引号转义
    ''' </summary>
    ''' <param name="sValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_SqlStr(ByVal sValue As String) As String
        ' Each single quote is doubled, so O'Neil becomes O''Neil and stays inside the quoted SQL
        ' literal it is placed in.
        Return Replace(sValue, "'", "''")
    End Function
End Class
