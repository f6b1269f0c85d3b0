' Exports financial data, and inventory data when requested, from an Oracle accounting schema into
' export files, one company at a time. The tree lists each schema found by probing for MA_COMPANY,
' with that schema's companies under it; selecting a company loads its fiscal years and twelve
' periods. Starting an export checks input and then runs GetNode on a background worker, which
' walks the checked company nodes and sets the shared company, schema and connection fields in
' iniTranPar before calling the base batch routine. OnMyTranProc writes a define file and then
' each selected export step in a fixed order. The item-type step fills TmpData and
' iMaxProjectCount, which the account, opening-balance and voucher steps read to build one SQL
' column per item type.
Imports CommLib
Imports CommLib.clsExportTran
Imports SysProg
Imports System.ComponentModel

Public Class frmACZZWOra
    Inherits p8Form.frmP8Form

    '窗体信息(前台里有各窗体数据库类型要求，以保证只有符合所需数据的几个窗体才可用)
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the current schema, rebuilt from the server or IP fields by
    ''' OnLoadAcct, OnLoadTreeItem and iniTranPar; fn_TBExist opens its own client on it.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Schema name, used as the database name in connection strings and, through fn_TBName, as the
    ''' prefix of every table name. OnLoadTree overwrites it for each schema while building the
    ''' tree, so after loading it holds the last schema until a company is selected.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Company code taken from column 0 of the MA_COMPANY row; every company-specific export query
    ''' filters on it after escaping by fn_SQLStr.
    ''' </summary>
    Private m_PK_Corp As String = "" '公司PK
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' MA_COMPANY row of the selected company: column 0 is the code and column 1 is the name that
    ''' OnLoadYear hands to the base as the company name.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew for each export run in OnTranProc; each export step calls AddStep on success
    ''' and checks Stoped to abort.
    ''' </summary>
    Private TranPgr As AsyncHelper   '进度条类()
    Private m_dbArr() As ArrayList = Nothing

    Private CurYear As Integer  '当前年度
    Private BegPeriod As Integer  '起始期间
    Private EndPeriod As Integer  '截止期间


    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''导出信息包括：0  账套信息
    ''             1  总帐信息
    ''             2  库存信息
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of item types found by OnTranProjectType; the account, opening-balance and voucher
    ''' exports pass it on as their item column count.
    ''' </summary>
    Private iMaxProjectCount As Integer '最大核算项目个数
    ''' <summary>
    ''' Class-level counter used only by the ORDER BY loop in OnTranGLBal; the other loops declare
    ''' their own local i.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Set only in the inventory branch of OnMyTranProc and read as SQL date literals by the bill,
    ''' purchase and sales queries.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    ''' <summary>
    ''' Item types from OnTranProjectType, with column 0 holding ACC_ITEM_CODE. Later steps use each
    ''' code as a column name, so OnTranProjectType must run earlier in the same pass; OnLoadTree
    ''' and OnLoadYear declare a local TmpData and leave this field alone.
    ''' </summary>
    Private TmpData As DataTable
    Private sql As String = ""
    Private iAcctCount As Integer = 0   '用以计数帐套个数
    Private m_PK_StartAccPeriod As String '起始期间
    Private m_StartAccYear As String
    Private m_PK_AccPeriod As String  '截止期间
    Private sBD_Accsubj As String

    '定义窗体信息
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: first with Nothing, then again once mFormInfo names Oracle as
        ' the only database type, database collection as the collect type, and financial data as
        ' the export info.
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer(0) {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer(0) {clsComm.eExportInfo.iExportInfo_Fin}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    '根据输入的内容的到下一选择的列表
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' No auto-completion is offered, so the result is always False.
        Return False
    End Function
    '术语检索
    Public Overrides Function OnP8Search() As ArrayList
        ' Term search always returns an empty list.
        Return New ArrayList
    End Function
    '加载树
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any error jumps to L1 and ends without a message, leaving the tree cleared. This
        ' includes the error raised when OnLoadDB returns an empty list and arrDB(0) is read.
        On Error GoTo L1
        '出错 转到L1处理

        m_DataBaseType = mFormInfo.eDataBaseType        '数据库类型

        Me.TVItems.Nodes.Clear()
        ' OnLoadDB's first item is a one-column table holding one row per schema name.
        Dim arrDB As ArrayList = Me.OnLoadDB
        Dim TmpData As DataTable = CType(arrDB(0), DataTable)  '按数据库[n行1列]放置DB名
        '不存在数据库
        If TmpData.Rows.Count = 0 Then

            Exit Sub
        End If
        '加载数据库信息
        Dim ParTreeNode As TreeNode = Nothing
        Dim TreeNode As TreeNode
        Dim Acct As DataTable
        For i As Integer = 0 To TmpData.Rows.Count - 1
            ParTreeNode = New TreeNode
            ParTreeNode.Text = TmpData.Rows(i).Item(0)
            ParTreeNode.Tag = TmpData.Rows(i).Item(0)
            Me.TVItems.Nodes.Add(ParTreeNode)
            ' mDBName must be set before OnLoadAcct, which uses it both as the connection database
            ' and as the table prefix.
            mDBName = TmpData.Rows(i).Item(0)
            Acct = Me.OnLoadAcct
            If Not IsNothing(Acct) AndAlso Acct.Rows.Count <> 0 Then
                Acct.TableName = "AcctData"
                For j As Integer = 0 To Acct.Rows.Count - 1
                    TreeNode = New TreeNode
                    TreeNode.Text = Acct.Rows(j).Item(1)
                    ' The DataRow tag marks a company node; OnLoadTreeItem, GetNode and
                    ' GetTranTable act only on nodes tagged this way.
                    TreeNode.Tag = Acct.Rows(j)
                    ParTreeNode.Nodes.Add(TreeNode)
                Next
            End If
        Next
        Call OnSelectFristAcct(Me.TVItems)
        Exit Sub

L1:

    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L
        ' Only company nodes react; a schema node, whose tag is a string, does nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)    '获取DataRow对象
            m_PK_Corp = vAcct.Item(0)
            Me.mDBName = e.Parent.Text
            ' The connection must point at the company's schema before OnLoadYear, which queries
            ' through MyP8Client and reads the vAcct and m_PK_Corp values set just above.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            '2010-08-21
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Call OnLoadYear(0, 0)
            Call Me.OnLoadPeriod(Nothing)
        Else    '非法操作

        End If
        Exit Sub
L:
        ' Errors from the connection or from the year and period loads are shown as a warning.
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "")
    End Sub
    ''加载所有的数据库信息
    Private Function OnLoadDB() As ArrayList
        ' When neither a server nor an IP is filled in, the empty list is returned unchanged.
        On Error GoTo L
        Dim arrDB As New ArrayList
        ' Assigning to the function name sets the value returned when the handler at L is reached,
        ' so an error returns this empty list after the message.
        OnLoadDB = arrDB
        If Me.cobServer.Text = "" And Me.txtIP.Text = "" Then
            Return (arrDB)
        End If
        Dim sServerConn As String
        If bolConWithServer Then
            ' Connects with "master" as the database name in order to look up the schemas.
            sServerConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sServerConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        '2010-08-21
        mFormInfo.MyP8Client.ConnectionString = sServerConn

        ' Asks DBExpand for the schemas that contain MA_COMPANY.
        arrDB = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "MA_COMPANY", 0)

        If arrDB.Count = 0 Then

            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return (arrDB)
L:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function fn_TBName(ByVal sTableName As String) As String
        ' The schema is prefixed only when one is set, and an alias in the argument passes
        ' through: with mDBName X, "GL_BAL a" becomes "X.GL_BAL a".
        If mDBName = "" Then
            Return sTableName
        Else
            Return mDBName & "." & sTableName
        End If

    End Function

    '转义SQL字符串中的单引号
    Private Function fn_SQLStr(ByVal sValue As String) As String
        ' Doubles each single quote so a value can sit inside a SQL string literal; for example
        ' A'B becomes A''B.
        Return Replace(sValue, "'", "''")
    End Function

    ''加载帐套信息(所属数据库)
    Public Function OnLoadAcct() As DataTable
        ' Reads distinct company code and name pairs from the current schema's MA_COMPANY, ordered
        ' by code. An empty result or any error returns Nothing, so OnLoadTree adds no company
        ' nodes.
        On Error GoTo L
        Dim dtAcct As DataTable = Nothing
        Dim SQL As String
        SQL = "SELECT distinct CO_CODE , CO_NAME"
        SQL = SQL & " from " & fn_TBName("MA_COMPANY ")
        SQL = SQL & " order by 1 "

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        '2010-08-21
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = SQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            Return (Nothing)
        End If
        Return (dtAcct)
L:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return (Nothing)
    End Function

    '加载年度信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L
        ' Clears the base year range first, then reads the smallest and largest ND for the
        ' company.
        Call MyBase.OnLoadYear(0, 0)
        Dim SQL As String
        Dim TmpData As DataTable = Nothing
        Dim BeginYear As Integer
        Dim EndYear As Integer
        ' vAcct must already hold the selected company row; OnLoadTreeItem sets it before calling.
        MyBase.sCompanyName = vAcct.Item(1)
        SQL = "SELECT distinct min(ND),max(ND) "
        SQL = SQL & " from " & fn_TBName("MA_COMPANY")
        SQL = SQL & " where CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = SQL
        TmpData = mFormInfo.MyP8Client.GetDataTable()
        ' When no row arrives, both bounds stay 0 and are still passed to the base below.
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            Call ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            BeginYear = clsComm.xFormat(TmpData.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            EndYear = clsComm.xFormat(TmpData.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        Call MyBase.OnLoadYear(BeginYear, EndYear)
        Exit Function
L:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return (False)
    End Function

    '根据帐套信息，得到期间信息()
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L
        ' Clears the base list, then offers periods 1 through 12 whatever company is selected.
        Call MyBase.OnLoadPeriod(Nothing)
        Dim SQL As String
        Dim TmpData As DataTable = Nothing
        Dim itemArr As New ArrayList

        '当a=1月    b=12月
        '循环加入月份信息
        For i As Integer = 1 To 12
            itemArr.Add(i)
        Next
        Call MyBase.OnLoadPeriod(itemArr)
        Exit Function
L:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return (False)
    End Function


    '得到所有选中的日历表
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean

        ' Depth-first walk over the tree. A checked leaf with a DataRow tag adds its parent's
        ' text, the schema name, so a schema with two checked companies appears twice; every other
        ' node, checked or not, is searched in turn.
        Dim tvi As TreeNode
        For Each tvi In e.Nodes
            If tvi.Checked AndAlso tvi.Nodes.Count = 0 AndAlso tvi.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(tvi.Parent.Text)
            Else
                GetTranTable(tvi, TmpdbArr)
            End If
        Next
    End Function

    '期初余额的数据对象选择太死，只能数据库，现更新为帐套
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim tmpdb As New ArrayList

        ' The dbname argument is replaced with the schema names of the checked company nodes
        ' before the base is called.
        Call GetTranTable(Me.TVItems, tmpdb)
        Call MyBase.OnTranTableProc(tmpdb, v)
    End Sub

    '得到所有的账套
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Each checked company leaf goes through iniTranPar, one after another in tree order.
        ' Unchecked nodes and nodes with children are searched recursively, so companies under an
        ' unchecked schema node are still found.
        Dim tvi As TreeNode
        For Each tvi In e.Nodes
            If tvi.Checked AndAlso tvi.Nodes.Count = 0 AndAlso tvi.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tvi)
            Else
                GetNode(tvi)
            End If
        Next
    End Function

    '初始化节点的相关信息
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Sets all the per-company state the export queries depend on (company code, schema for
        ' fn_TBName, company name and connection string) before the base batch runs, so the base
        ' call must stay last.
        vAcct = CType(e.Tag, DataRow)    '获取DataRow对象
        m_PK_Corp = vAcct.Item(0)
        Me.mDBName = e.Parent.Text
        MyBase.sCompanyName = e.Text
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        MyBase.OnTranBatch()
    End Function

    '导出数据的主函数
    Public Overrides Function OnTranProc() As Boolean
        '加载内容检查
        If Not OnCheckInput() Then
            Exit Function
        End If
        ' Disables the export controls; CompleteProc turns them back on when the worker finishes,
        ' whether it succeeded or not.
        EnableTranStatus(False)

        '进度条改造
        TranPgr = New SysProg.AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        ' Both handlers are attached before RunWorkerAsync, so neither the work event nor the
        ' completion event is missed.
        AddHandler TranPgr.DoWork, AddressOf WorkProc  '启动导出工作函数
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc    '完成工作函数    
        ' The step count comes from ProgStepManage for this form, starting at 0.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        ' Starts the background run and returns at once; the function returns the default False,
        ' which does not report the export outcome.
        TranPgr.RunWorkerAsync()
    End Function

    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Try
            ' An exception becomes e.Result as its message text, which CompleteProc treats as
            ' failure; the progress display is disposed in every case.
            Call GetNode(Me.TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Call EnableTranStatus(True)
        ' A Result that is not Nothing means WorkProc caught an error, so the message is shown and
        ' OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Call OnTranBatchOK()
    End Sub

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Tests whether a file type was selected by looking up Val(i), the enum's numeric value as
        ' a Double, in the base's list of chosen export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '用自己的循环导导主函数
    Public Overrides Function OnMyTranProc() As Boolean
        ' Runtime errors land at L1, including those raised inside the step functions, since those
        ' have no handler of their own.
        On Error GoTo L1
        Dim blExportSuccess As Boolean = False
        '初始化数值
        m_dbArr = Nothing

        ' Copies the base's year and period choice into fields that the step queries read.
        CurYear = iCurYear       '年度 
        BegPeriod = iBegPeriod  '起始期间 
        EndPeriod = iEndPeriod  '截止期间

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        blExportSuccess = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The define file is written first, with a period count of EndPeriod - BegPeriod + 1; for
        ' example, periods 3 to 5 give 3. If this fails, the function returns the default False
        ' without writing a log.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        '总帐表导出
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '账套信息
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then GoTo L '
            End If
            ''总帐信息
            '加载核算类型信息
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                ' OnTranProjectType must run before the account, opening-balance and voucher
                ' steps, because it fills TmpData and iMaxProjectCount, which those steps read to
                ' build their item columns.
                If Not OnTranProjectType() Then GoTo L '
            End If

            '加载核算项目
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo L '
            End If

            '科目信息表
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo L
            End If

            '总帐期初表
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo L
            End If

            '凭证表
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo L
            End If

        End If

        '库存信息导出
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then


            ' The date range is computed only here, with lDays 0, so it runs from the first day of
            ' BegPeriod to the last day of EndPeriod in CurYear.
            sBegDate = xOnGetBegDate(CurYear, BegPeriod, 0) '获取开始日期
            sEndDate = xOnGetEndDate(CurYear, EndPeriod, 0)  '获取截止日期
            ''产品大类
            If CheckExportFile(eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then GoTo L
            End If

            ''产品属性(目前无资料)
            If CheckExportFile(eExportFileType.iExportICType) Then
                If Not OnTranICType() Then GoTo L
            End If

            ''产品
            If CheckExportFile(eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then GoTo L
            End If

            ''仓库
            If CheckExportFile(eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then GoTo L
            End If

            ''库存收发类型文件
            If CheckExportFile(eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then GoTo L
            End If

            '库存期初
            If CheckExportFile(eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then GoTo L
            End If

            '出入库单
            If CheckExportFile(eExportFileType.iExportICList) Then
                If Not OnTranICList() Then GoTo L
            End If


            '采购详细信息
            If CheckExportFile(eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then GoTo L
            End If

            '销售详细信息
            If CheckExportFile(eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then GoTo L
            End If

        End If

        ' Reached only when every selected step returned True.
        Call mExportClass.OnExportOK()
        '数据导出成功
        Return (True)
' A step that returns False jumps here. The remaining steps are skipped, OnExportOK does not run
' and False is returned. Runtime errors reach L1, write the log and return False.
L:
        Return (blExportSuccess)
L1:
        Call clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Return (blExportSuccess)
    End Function

    '2006-05-20
    '导期间信息() =========================================================================
    '期间信息
    Private Function OnTranPeriod() As Boolean
        Dim SQL As String = ""
        ' Setting the function name to False first makes each early Exit Function return False,
        ' including when the user has stopped the progress. Every step below follows the same
        ' pattern, and OnMyTranProc then jumps to L.
        OnTranPeriod = False

        ' Exports 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '导出客户财务部自定义(科目)辅助账分类
    Private Function OnTranProjectType() As Boolean
        Dim SQL As String = ""

        OnTranProjectType = False
        ' Item types used in CurYear, ordered by code; the row count becomes iMaxProjectCount, so
        ' three used types give 3.
        SQL = "SELECT ACC_ITEM_CODE,ACC_ITEM_NAME  "
        SQL = SQL & " FROM " & fn_TBName("MA_ACC_ITEM")
        SQL = SQL & " WHERE FISCAL=" & CurYear
        SQL = SQL & "AND IS_USED='Y'"
        SQL = SQL & " ORDER by 1"


        mFormInfo.MyP8Client.CommandText = SQL
        ' Kept in the class field TmpData for the later steps.
        TmpData = mFormInfo.MyP8Client.GetDataTable
        If TmpData.Rows.Count > 0 Then  '得到最大核算项目个数
            iMaxProjectCount = TmpData.Rows.Count
        Else    '没有核算项目
            iMaxProjectCount = 0
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '导出核算项目信息
    Private Function OnTranProject() As Boolean
        Dim SQL As String = ""

        OnTranProject = False
        ' One row per used item of the company: item type, code, name, parent code and tier, then
        ' 1 when IS_LOWEST is 'Y' and 0 otherwise. DISTINCT drops duplicate rows.
        SQL = " select DISTINCT ACC_ITEM_CODE"
        SQL = SQL & " ,GL_ITEM_CODE"
        SQL = SQL & " ,GL_ITEM_NAME "
        SQL = SQL & " ,PARENT_ITEM_CODE"
        SQL = SQL & " ,TIER"
        SQL = SQL & " ,CASE WHEN IS_LOWEST='Y' THEN 1 ELSE 0 END"
        SQL = SQL & "  FROM " & fn_TBName("GL_ACC_ITEM")
        SQL = SQL & " WHERE FISCAL=" & CurYear
        SQL = SQL & " AND IS_USED='Y'"
        SQL = SQL & " AND  CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND ACCOUNT_ID=001"
        SQL = SQL & "  order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""

        OnTranAccount = False
        SQL = "Select  ACC_CODE"
        SQL = SQL & ",ACC_NAME"
        SQL = SQL & ",ACC_TYPE"
        SQL = SQL & ",ACC_BAL"

        ' Each item type's ACC_ITEM_CODE is used as a column of GL_COA_ACC holding 'Y' when the
        ' account carries that item. With codes A and B, the first loop yields one column CASE A +
        ' CASE B that counts the flagged items. The second loop adds one column per type holding
        ' 'A' or 'B' when flagged and NULL otherwise. With no types, only a single 0 column is
        ' added.
        If TmpData.Rows.Count > 0 Then
            For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                If i = 0 Then
                    SQL = SQL & " ,CASE WHEN " & TmpData.Rows(i).Item(0) & "='Y' THEN 1 ELSE 0 END "
                Else
                    SQL = SQL & " +CASE WHEN " & TmpData.Rows(i).Item(0) & "='Y' THEN 1 ELSE 0 END "
                End If
            Next

            For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                '核算形式 = 核算类型代码_辅助核算类型
                SQL = SQL & " ,CASE WHEN " & TmpData.Rows(i).Item(0) & "='Y' THEN '" & TmpData.Rows(i).Item(0) & "' ELSE NULL END "
            Next
        Else
            SQL = SQL & ",0"
        End If

        SQL = SQL & " ,PAR_ACC_CODE"
        ' Level: counts accounts with the same company, year and ACCOUNT_ID whose code is a strict
        ' prefix of this code. No match gives 1 and otherwise the count plus 1, so 100201 under
        ' 1002, with nothing shorter, gives 2.
        SQL = SQL & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM " & fn_TBName("GL_COA_ACC b") & " where  a.ACC_CODE like b.ACC_CODE||'%' and a.ACC_CODE>b.ACC_CODE and b.CO_CODE=a.CO_CODE and b.FISCAL=a.FISCAL and b.ACCOUNT_ID=a.ACCOUNT_ID) "
        ' Leaf flag: 1 when no longer code in the same set starts with this code, else 0.
        SQL = SQL & ",(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("GL_COA_ACC b") & "  where  b.ACC_CODE like a.ACC_CODE||'%' and b.ACC_CODE>a.ACC_CODE and b.CO_CODE=a.CO_CODE and b.FISCAL=a.FISCAL and b.ACCOUNT_ID=a.ACCOUNT_ID )"

        SQL = SQL & " FROM " & fn_TBName("GL_COA_ACC a")
        SQL = SQL & " WHERE CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND FISCAL = '" & CurYear & "'"
        SQL = SQL & " AND ACCOUNT_ID =001 "
        SQL = SQL & " Order By 1"
        ' Written as the iExportAccount2 file type, with iMaxProjectCount as the item column
        ' count.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return (True)
    End Function

    '导出科目初值表
    Private Function OnTranGLBal() As Boolean
        Dim SQL As String = ""
        OnTranGLBal = False

        ' When OnIsZZGLBal reports True for this form, an empty balance file is written instead of
        ' running a query.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then  '不需要导出

            If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportGLBal, TranPgr) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            ' The opening balance is debit minus credit summed over the periods before BegPeriod
            ' in CurYear, multiplied by the account's ACC_BAL from GL_COA_ACC. An account with no
            ' match in the left join gets a NULL product.
            SQL = "SELECT  a.ACC_CODE"
            If TmpData.Rows.Count > 0 Then
                For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                    ' The first branch groups by account and by every item column, turning '*'
                    ' into NULL.
                    SQL = SQL & " ,CASE WHEN a." & TmpData.Rows(i).Item(0) & "='*' THEN NULL ELSE a." & TmpData.Rows(i).Item(0) & " END "
                Next
            End If
            SQL = SQL & ",SUM(a.DR_AMT-a.CR_AMT)*b.ACC_BAL "
            SQL = SQL & ",0"  '没有外币信息
            SQL = SQL & " FROM " & fn_TBName("GL_BAL a")
            SQL = SQL & " left join " & fn_TBName("GL_COA_ACC b")
            SQL = SQL & " on a.ACC_CODE=b.ACC_CODE"
            SQL = SQL & " AND a.FISCAL=b.FISCAL AND a.CO_CODE=b.CO_CODE "
            SQL = SQL & " WHERE a.CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
            SQL = SQL & " AND a.FISCAL = '" & CurYear & "'"
            SQL = SQL & " AND a.FIS_PERD < " & BegPeriod
            SQL = SQL & " GROUP BY a.ACC_CODE,b.ACC_BAL"
            If TmpData.Rows.Count > 0 Then
                For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                    SQL = SQL & " , a." & TmpData.Rows(i).Item(0) & ""
                Next
            End If

            SQL = SQL & vbCrLf & " union all" & vbCrLf
            '没有核算的
            SQL = SQL & "SELECT  a.ACC_CODE"
            If TmpData.Rows.Count > 0 Then
                For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                    SQL = SQL & " ,null "
                Next
            End If
            SQL = SQL & ",SUM(a.DR_AMT-a.CR_AMT)*b.ACC_BAL "
            SQL = SQL & ",0"
            SQL = SQL & " FROM " & fn_TBName("GL_BAL a")
            SQL = SQL & " left join " & fn_TBName("GL_COA_ACC b")
            SQL = SQL & " on a.ACC_CODE=b.ACC_CODE"
            SQL = SQL & " AND a.FISCAL=b.FISCAL AND a.CO_CODE=b.CO_CODE "
            SQL = SQL & " WHERE a.CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
            SQL = SQL & " AND a.FISCAL = '" & CurYear & "'"
            SQL = SQL & " AND a.FIS_PERD < " & BegPeriod
            SQL = SQL & " GROUP BY a.ACC_CODE,b.ACC_BAL"
            SQL = SQL & " order by 1"


            ' Extends ORDER BY 1 with one position per item column; for example, two item types
            ' give ORDER BY 1,2,3.
            For i = 1 To TmpData.Rows.Count
                SQL = SQL & "," & (i + 1)
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If

        Return (True)
    End Function

    '导出凭证文件() =====================================================================
    Private Function OnTranGLVoucher() As Boolean
        Dim SQL As String = ""

        OnTranGLVoucher = False
        ' Detail lines from GL_VOU_DETAIL_ASS joined to the voucher header and voucher type, for
        ' the company and CurYear, periods BegPeriod to EndPeriod inclusive.
        SQL = "SELECT NULL"
        SQL = SQL & ",a.VOU_DATE"
        SQL = SQL & ",v.FIS_PERD"
        SQL = SQL & ",t.VOU_TYPE_NAME"
        SQL = SQL & ",v.VOU_NO"
        SQL = SQL & ",0"
        SQL = SQL & ",v.ACC_CODE"
        If TmpData.Rows.Count > 0 Then
            For i As Integer = 0 To TmpData.Rows.Count - 1 '核算项目多次
                ' The item columns are unqualified here, and '*' becomes NULL as in the balance
                ' export.
                SQL = SQL & " ,CASE WHEN " & TmpData.Rows(i).Item(0) & "='*' THEN NULL ELSE " & TmpData.Rows(i).Item(0) & " END "
            Next
        End If
        SQL = SQL & ",v.BOD_NO"
        ' DR_CR picks the side: 1 puts STAD_AMT and QTY in the debit columns and -1 puts them in
        ' the credit columns, with 0 on the other side. For example, DR_CR -1 with an amount of
        ' 500 gives debit 0 and credit 500.
        SQL = SQL & ",CASE WHEN v.DR_CR=1 THEN v.STAD_AMT ELSE 0 END "
        SQL = SQL & ",CASE WHEN v.DR_CR=-1 THEN v.STAD_AMT ELSE 0 END"
        SQL = SQL & ",CASE WHEN v.DR_CR=1 THEN v.QTY ELSE 0 END"
        SQL = SQL & ",CASE WHEN v.DR_CR=-1 THEN v.QTY ELSE 0 END"
        SQL = SQL & ",a.INPUTOR"
        SQL = SQL & " FROM " & fn_TBName("GL_VOU_DETAIL_ASS v")
        SQL = SQL & " LEFT JOIN  " & fn_TBName("GL_VOU_HEAD a")
        SQL = SQL & " ON  v.CO_CODE=a.CO_CODE  AND v.FISCAL=a.FISCAL AND v.VOU_NO=a.VOU_NO  "
        SQL = SQL & " LEFT JOIN  " & fn_TBName("GL_VOU_TYPE t")
        SQL = SQL & " ON a.VOU_TYPE_CODE=t.VOU_TYPE_CODE AND a.CO_CODE=t.CO_CODE  AND a.FISCAL=t.FISCAL"
        SQL = SQL & " WHERE v.CO_CODE = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND v.FISCAL = '" & CurYear & "'"
        SQL = SQL & " AND v.FIS_PERD between " & BegPeriod & " and " & EndPeriod
        ' Ordered by period, voucher type name and voucher number, then date.
        SQL = SQL & " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return (True)
    End Function

    '商品大类 商品属性没有
    Private Function OnTranICCate() As Boolean
        Dim SQL As String = ""

        OnTranICCate = False
        ' Only the company's last-level product types, those with SFLGLASTLEVEL 'T', are exported.
        SQL = "SELECT SCODENO"
        SQL = SQL & ",SCODENAME   "
        SQL = SQL & " FROM " & fn_TBName("ST_PRODUCTTYPE")
        SQL = SQL & " WHERE SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " and SFLGLASTLEVEL='T'"
        SQL = SQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '商品分类 
    Private Function OnTranICType() As Boolean
        Dim SQL As String = ""

        OnTranICType = False
        SQL = " "

        ' No query is run; an empty file is written for this type.
        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '商品表
    Private Function OnTranICItem() As Boolean
        Dim SQL As String = ""

        OnTranICItem = False
        ' Product code, name and class, then an empty text, spec and unit, three quantity columns
        ' fixed at 0, and the constant 2.
        SQL = "SELECT SPRODID"
        SQL = SQL & ",SPRODNAME"
        SQL = SQL & ",SCLASSID "

        SQL = SQL & ",''"
        SQL = SQL & ",SSPEC" '规格
        SQL = SQL & ",SUNIT" '单位
        SQL = SQL & ",0" '数量
        SQL = SQL & ",0" '数量
        SQL = SQL & ",0" '数量

        SQL = SQL & ",2"
        SQL = SQL & " FROM " & fn_TBName("ST_COMPRODUCT")
        SQL = SQL & " WHERE SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '仓库表
    Private Function OnTranICStock() As Boolean
        Dim SQL As String = ""

        OnTranICStock = False
        SQL = "SELECT SWAREHOUSEID"
        SQL = SQL & ",SWAREHOUSENAME"
        SQL = SQL & " FROM " & fn_TBName("ST_COMWAREHOUSE")
        SQL = SQL & " WHERE SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        ' Only warehouses whose SCOSTUSE is set are exported.
        SQL = SQL & " and not SCOSTUSE is null"
        SQL = SQL & " Order by 1 "
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '库存收发类型公司
    Private Function OnTranICBussType() As Boolean
        Dim SQL As String = ""

        OnTranICBussType = False
        ' Last-level in/out types of the company for CurYear, followed by the bill types with SDC
        ' '0', whose direction column is the constant '2'. The second branch has no company
        ' filter.
        SQL = "SELECT b.SCODENO"
        SQL = SQL & ",b.SCODENAME"
        SQL = SQL & ",b.FLAGIO "
        SQL = SQL & " FROM " & fn_TBName("ST_BILLINOUTTYPE b")
        SQL = SQL & " WHERE b.SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " and b.SYEAR = '" & CurYear & "'"
        SQL = SQL & " and b.SFLGLASTLEVEL='T'"
        SQL = SQL & vbCrLf & " union all " & vbCrLf
        '修改只有单据类型
        SQL = SQL & " SELECT b.STYPECODE"
        SQL = SQL & ",b.STYPENAME"
        SQL = SQL & ",'2' "
        SQL = SQL & " FROM " & fn_TBName("ST_BILLTYPE b")
        SQL = SQL & " where SDC='0'"
        SQL = SQL & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '期初数量表
    Private Function OnTranICBal() As Boolean
        Dim SQL As String = ""

        OnTranICBal = False
        ' BegPeriod becomes the first column of every row. Quantity and amount are summed per
        ' product over all of the year's SYEAR rows, followed by sixteen 0 columns.
        SQL = "SELECT " & BegPeriod
        SQL = SQL & ",SPRODID"
        SQL = SQL & ",SUM(NBEGINQTY)"
        SQL = SQL & ",SUM(NAMOUNT)"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",0"

        SQL = SQL & " FROM " & fn_TBName("ST_COMWAREAMOUNT")
        SQL = SQL & " WHERE SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " and SYEAR ='" & CurYear & "'"

        SQL = SQL & " GROUP BY SPRODID "
        SQL = SQL & " ORDER BY 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    '出入库单
    Private Function OnTranICList() As Boolean
        Dim SQL As String = ""

        OnTranICList = False

        SQL = "SELECT NULL"
        SQL = SQL & ",b.SBILLTYPE"
        SQL = SQL & ",b.SBILLNO"
        SQL = SQL & ",b.DBILLDATE"
        SQL = SQL & ",b.SWAREHOUSEID"
        SQL = SQL & ",''"
        ' Oracle's || treats NULL as empty, so whichever of bill customer name, customer name and
        ' vendor name is present ends up in this single column.
        SQL = SQL & ",NVL(b.SCUSTOMERNAME,'') ||NVL(c.SCUSNAME,'')||NVL(v.SVENNAME,'')"
        SQL = SQL & ",b.SPRODID"
        SQL = SQL & ",b.NCOSTPRICE"
        SQL = SQL & ",b.NQTY"
        SQL = SQL & ",b.NCURRENTCOST"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",b.SREMARK"
        SQL = SQL & ",1"
        SQL = SQL & ",b.ISERNO"
        SQL = SQL & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        SQL = SQL & " LEFT JOIN " & fn_TBName("BA_CUSTOMER c") & " ON b.SDWDM = c.SDWDM and b.SCUSTOMERID = c.SCUSCODE"
        SQL = SQL & " LEFT JOIN " & fn_TBName("BA_VENDOR v") & " ON b.SDWDM = v.SDWDM and b.SCUSTOMERID = v.SVENCODE"
        SQL = SQL & " WHERE b.SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        ' sBegDate and sEndDate are embedded as text literals, so they must be set by the
        ' inventory branch of OnMyTranProc.
        SQL = SQL & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        SQL = SQL & vbCrLf & " union all " & vbCrLf
        '移库单
        SQL = SQL & " SELECT NULL"
        SQL = SQL & ",t.STYPECODE"
        SQL = SQL & ",b.SBILLNO"
        SQL = SQL & ",b.DBILLDATE"
        SQL = SQL & ",b.SNEWWAREID"
        SQL = SQL & ",b.SWAREHOUSEID"
        SQL = SQL & ",''"
        SQL = SQL & ",b.SPRODID"
        SQL = SQL & ",b.NPRICE"
        SQL = SQL & ",b.NQTY"
        SQL = SQL & ",b.NAMT"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",b.SREMARK"
        SQL = SQL & ",''"
        SQL = SQL & ",b.ISERNO"
        SQL = SQL & " FROM " & fn_TBName("ST_STKMOVEDETAIL b")
        SQL = SQL & " inner join " & fn_TBName("ST_BILLTYPE t") & " on b.IFLAG=t.IFROMFLAG"
        SQL = SQL & " WHERE b.SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        ' Sorted by date, bill type, bill number and line serial (column 16).
        SQL = SQL & " ORDER BY 4,2,3,16"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    Private Function OnTranIC_Buy() As Boolean
        Dim SQL As String = ""

        OnTranIC_Buy = False
        ' Purchase lines with IFLAG 110 only. Each carries the vendor name, a fixed currency text
        ' with rate 1, quantity, unit, price, amount and tax.
        SQL = "SELECT NULL"
        SQL = SQL & ",b.DBILLDATE"
        SQL = SQL & ",t.STYPENAME"
        SQL = SQL & ",b.SBILLNO"
        SQL = SQL & ",''"
        SQL = SQL & ",NVL(v.SVENNAME,'')"
        SQL = SQL & ",'人民币'"
        SQL = SQL & ",1"
        SQL = SQL & ",b.SPRODID"
        SQL = SQL & ",b.NQTY "
        SQL = SQL & ",b.SUNIT"
        SQL = SQL & ",b.NPRICE"
        SQL = SQL & ",b.NAMT "
        SQL = SQL & ",1"
        SQL = SQL & ",b.NTAXRATE"
        SQL = SQL & ",b.NTAXAMT"
        SQL = SQL & ",b.SREMARK"
        SQL = SQL & ",''"
        SQL = SQL & ",''"
        SQL = SQL & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        SQL = SQL & " INNER JOIN " & fn_TBName("ST_BILLTYPE t") & " ON b.IFLAG = t.IFROMFLAG"
        SQL = SQL & " LEFT JOIN " & fn_TBName("BA_VENDOR v") & " ON b.SDWDM = v.SDWDM and b.SCUSTOMERID = v.SVENCODE"
        SQL = SQL & " WHERE b.SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        SQL = SQL & " and b.IFLAG=110"
        SQL = SQL & " order by b.DBILLDATE,b.IFLAG,b.SBILLNO,b.ISERNO"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function

    Private Function OnTranIC_Sale() As Boolean
        Dim SQL As String = ""

        OnTranIC_Sale = False
        ' Same shape as OnTranIC_Buy, but restricted to IFLAG 121 and using the customer name
        ' instead of the vendor name.
        SQL = "SELECT NULL"
        SQL = SQL & ",b.DBILLDATE"
        SQL = SQL & ",t.STYPENAME"
        SQL = SQL & ",b.SBILLNO"
        SQL = SQL & ",''"
        SQL = SQL & ",NVL(c.SCUSNAME,'')"
        SQL = SQL & ",'人民币'"
        SQL = SQL & ",1"
        SQL = SQL & ",b.SPRODID"
        SQL = SQL & ",b.NQTY "
        SQL = SQL & ",b.SUNIT"
        SQL = SQL & ",b.NPRICE"
        SQL = SQL & ",b.NAMT "
        SQL = SQL & ",1"
        SQL = SQL & ",b.NTAXRATE"
        SQL = SQL & ",b.NTAXAMT"
        SQL = SQL & ",b.SREMARK"
        SQL = SQL & ",''"
        SQL = SQL & ",''"
        SQL = SQL & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        SQL = SQL & " INNER JOIN " & fn_TBName("ST_BILLTYPE t") & " ON b.IFLAG = t.IFROMFLAG"
        SQL = SQL & " LEFT JOIN " & fn_TBName("BA_CUSTOMER c") & " ON b.SDWDM = c.SDWDM and b.SCUSTOMERID = c.SCUSCODE"
        SQL = SQL & " WHERE b.SDWDM = '" & fn_SQLStr(m_PK_Corp) & "'"
        SQL = SQL & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        SQL = SQL & " and b.IFLAG=121"
        SQL = SQL & " order by b.DBILLDATE,b.IFLAG,b.SBILLNO,b.ISERNO"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return (True)
    End Function


    '检查所要导出的表是否存在于给定的表中
    Private Function fn_TBExist(ByVal sTableName As String) As String
        On Error GoTo L
        ' Uses a separate P8Client on m_sConn to look the table up in SYS.ALL_TABLES by owner and
        ' upper-cased name. The result is whether Exec returned an empty string; any error leaves
        ' the False set at the start.
        Dim Client As New CommLib.P8Client(m_DataBaseType)
        fn_TBExist = False
        Dim SQL As String = "SELECT TABLE_NAME "
        SQL = SQL & " from SYS.ALL_TABLES"
        SQL = SQL & " where OWNER = '" & fn_SQLStr(m_DBName) & "'"
        SQL = SQL & " and TABLE_NAME ='" & fn_SQLStr(UCase(sTableName)) & "'"
        SQL = SQL & " order by 1"
        Client.ConnectionString = m_sConn
        Client.CommandText = SQL
        fn_TBExist = (Client.Exec = "")
        Exit Function
L:
    End Function

    '取截止日期
    Public Function xOnGetEndDate(ByVal IntYear As Long, ByVal IntMonth As Long, ByVal lDays As Long) As String
        Dim dEndDate As Date
        ' Month 12 always ends on day 31. With lDays 0, the end is the month's last day, found as
        ' the first of the next month minus one day, so month 4 gives day 30.
        If IntMonth = 12 Then
            dEndDate = DateSerial(IntYear, IntMonth, 31)
        ElseIf lDays = 0 Then
            dEndDate = DateAdd("m", 1, DateSerial(IntYear, IntMonth, 1)).AddDays(-1)
        Else
            ' DateSerial rolls an overlong day into the next month, so month 4 day 31 becomes day
            ' 1 of month 5. The month check catches this and falls back to the month's last day.
            dEndDate = DateSerial(IntYear, IntMonth, lDays)
            If Month(dEndDate) <> IntMonth Then
                dEndDate = DateAdd("m", 1, DateSerial(IntYear, IntMonth, 1)).AddDays(-1)
            End If

        End If
        ' Returned as text from clsComm.xFormat, which the inventory queries embed in SQL.
        Return clsComm.xFormat(dEndDate, clsComm.iDataFormat.iDate, Nothing, 0)
    End Function

    '取开始日期
    Public Function xOnGetBegDate(ByVal IntYear As Long, ByVal IntMonth As Long, ByVal lDays As Long) As String
        Dim dBegDate As Date
        ' Month 1 and lDays 0 both start on day 1 of the month. Month 1 takes this branch even
        ' when lDays is set, so the start never moves into the previous year.
        If IntMonth = 1 Then
            dBegDate = DateSerial(IntYear, IntMonth, 1)
        ElseIf lDays = 0 Then
            dBegDate = DateSerial(IntYear, IntMonth, 1)
        Else
            ' Otherwise the period starts the day after lDays in the previous month; for example,
            ' month 5 with lDays 25 starts on day 26 of month 4.
            dBegDate = DateSerial(IntYear, IntMonth - 1, lDays + 1)
        End If
        Return clsComm.xFormat(dBegDate, clsComm.iDataFormat.iDate, Nothing, 0)
    End Function

End Class
