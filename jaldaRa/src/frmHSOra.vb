' Lists the Oracle databases on a server and the companies in each as a tree, loads the year and
' period range of the selected company, and exports its finance and inventory data to files.
' Picking a company node sets the shared company code, database name and connection string that
' the year, period and SQL-building export methods then read. A batch transfer runs on a
' background worker: it walks the tree, loads those fields for each checked company in turn and
' hands over to the base batch routine. OnMyTranProc first writes a define file, then one file per
' requested export type in a fixed order, stopping at the first failure or user stop. Each export
' step builds one SQL statement with the company code and year spliced in as literals and passes
' it to the export class.
Option Strict Off
Option Explicit On 

Imports CommLib.clsExportTran
Imports SysProg
Imports SysProg.SysProgress

Public Class frmHSOra

    ''' <summary>
    ''' Form settings handed to the base in OnP8Start; its MyP8Client is the shared query client
    ''' whose ConnectionString and CommandText are reassigned by most methods below.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm                 '窗体参数

    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string of the current company's database, rebuilt by OnLoadAcct, OnLoadTreeItem
    ''' and iniTranPar and reused by fn_TBExist.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Current database name; fn_TBName prefixes it to every table name, so it must match the
    ''' company whose SQL is being built.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Company code of the selected node with single quotes doubled, because every WHERE clause
    ''' splices it in as a quoted literal.
    ''' </summary>
    Private m_PK_Corp As String = ""
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' The selected company's DataRow: column 0 is the code, column 1 the name, as returned by
    ''' OnLoadAcct.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress helper created in OnTranProc; export steps use it for tip text, AddStep and the
    ''' Stoped check.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Private m_dbArr() As ArrayList = Nothing '需要迁移的数据库集合

    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base values at the start of
    ''' OnMyTranProc and read by all SQL builders.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Shared loop counter used by the For loops in OnTranGLBal.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' sBegDate and sEndDate are set only when inventory export is requested and bound the
    ''' bill-date filters.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    Private TmpData As DataTable

    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private m_PK_StartAccPeriod As String '起始方案所在的期间
    Private m_StartAccYear As String   '起始所在的年度
    Private m_PK_AccPeriod As String  '导入所在的年度
    Private sBD_Accsubj As String
    ''' <summary>
    ''' The base is called first with Nothing and again with the filled mFormInfo, so the database
    ''' type, collect type and export flags below are set before the second call.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        '迁移类型
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase

        '导出标记
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Inv}

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No automatic search is offered; the base always gets False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Rebuilds the tree: one top node per database from OnLoadDB, with one child per company whose
    ''' Tag holds the company DataRow. That Tag type is what OnLoadTreeItem, GetNode and
    ''' GetTranTable use to tell company nodes from database nodes.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any error jumps to L1 without a message, leaving whatever nodes were already added.
        On Error GoTo L1
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim arr As ArrayList = OnLoadDB()
        ' When OnLoadDB returns an empty list, arr(0) raises and control goes to L1, so the tree
        ' stays empty.
        Dim DataBase As DataTable = arr(0)
        If DataBase.Rows.Count = 0 Then Exit Sub
        Dim n As TreeNode = Nothing
        Dim n1 As TreeNode
        For iDataBase As Integer = 0 To DataBase.Rows.Count - 1
            n = New TreeNode
            n.Text = CType(DataBase.Rows(iDataBase)(0), String)
            n.Tag = DataBase.Rows(iDataBase)(0)
            Me.TVItems.Nodes.Add(n)
            ' mDBName must be set before OnLoadAcct, since both its connection string and
            ' fn_TBName read it.
            mDBName = CType(DataBase.Rows(iDataBase)(0), String)
            Dim Data As DataTable = OnLoadAcct()
            ' A database without companies keeps its top node with no children.
            If IsNothing(Data) = True OrElse Data.Rows.Count = 0 Then Continue For
            Data.TableName = "AcctData"
            For i As Integer = 0 To Data.Rows.Count - 1
                n1 = New TreeNode
                n1.Text = CType(Data.Rows(i)(1), String)
                n1.Tag = Data.Rows(i)
                n.Nodes.Add(n1)
            Next
        Next
        ' Runs once all databases are loaded, so the first company of the whole tree is selected.
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L1:
    End Sub
    ''' <summary>
    ''' Reacts only to company nodes: records the company code and database, points the shared
    ''' client at that database, then reloads years before periods. The order matters because
    ''' OnLoadYear reads vAcct and feeds the year range to the base, and OnLoadPeriod then filters
    ''' by mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo L0
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' Doubling quotes keeps the spliced literal intact, e.g. code A'1 becomes A''1 inside
            ' '...'.
            m_PK_Corp = Replace(CStr(vAcct.Item(0)), "'", "''")
            ' The parent node's text is the database name set in OnLoadTree.
            mDBName = e.Parent.Text

            ' bolConWithServer chooses between the server combo box and the IP, instance and port
            ' fields; the same choice recurs in OnLoadDB, OnLoadAcct and iniTranPar.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Sub


    ''' <summary>
    ''' Connects with database name "master" and asks xSQL_FindDB for databases that contain
    ''' CA_COMPANY; the result's first item is the table OnLoadTree reads.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim arr As New ArrayList
        ' Assigning the return value first means every exit path, including the error path, yields
        ' at least this empty list.
        OnLoadDB = arr
        ' With neither a server name nor an IP there is nothing to connect to, so the empty list
        ' is returned.
        If Me.cobServer.Text = "" And Me.txtIP.Text = "" Then Exit Function
        ' This local shadows the m_sConn field, so the field keeps its company connection.
        Dim m_sConn As String
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        arr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "CA_COMPANY", 0)

        ' The message is informational only; the empty result is still returned.
        If arr.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return arr
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Qualifies a table with the current database; an alias passes through, e.g. "BA_MEND m" with
    ''' mDBName X gives "X.BA_MEND m".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String) As String
        If mDBName = "" Then Return sTableName
        Return mDBName & "." & sTableName
    End Function
    ''' <summary>
    ''' Returns the distinct companies of the current database that have at least one BA_MEND row,
    ''' as (code, name) ordered by code, or Nothing when there are none or the query fails.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim TmpData As DataTable = Nothing
        Dim sql As String = ""
        sql = "SELECT distinct c.DWDM , c.DWMC"
        sql = sql & " from " & fn_TBName("CA_COMPANY c")
        sql = sql & "," & fn_TBName("BA_MEND m")
        sql = sql & " where c.DWDM=m.SDWDM"
        sql = sql & " order by 1 "
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        TmpData = mFormInfo.MyP8Client.GetDataTable
        ' Callers test for Nothing rather than an empty table.
        If IsNothing(TmpData) = True OrElse TmpData.Rows.Count = 0 Then

            Return Nothing
        End If
        Return TmpData
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    ''' <summary>
    ''' Ignores its arguments: clears the base range with 0, 0, then reads the smallest and largest
    ''' SYEAR of the company in BA_MEND and passes them to the base. With years 2014 to 2016 on
    ''' record the base receives 2014 and 2016; with no row both stay 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim nEndYear As Integer
        Dim nStartYear As Integer
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim TmpData As DataTable = Nothing
        ' vAcct must already hold the company row; when it is Nothing the error goes to L0 and a
        ' message is shown.
        Me.sCompanyName = CType(vAcct.Item(1), String)
        Dim sql As String = ""
        sql = "SELECT distinct min(SYEAR),max(SYEAR) "
        sql = sql & " from " & fn_TBName("BA_MEND")
        sql = sql & " where SDWDM = '" & m_PK_Corp & "'"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        TmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpData) = True OrElse TmpData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            nStartYear = CommLib.clsComm.xFormat(TmpData.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            nEndYear = CommLib.clsComm.xFormat(TmpData.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)

        End If
        MyBase.OnLoadYear(nStartYear, nEndYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Collects the company's period numbers for year mFormInfo.iBegYear in ascending order and
    ''' hands them to the base, or Nothing when none are found.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim e As Integer
        Dim Tdata As DataTable = Nothing
        Dim arr As New ArrayList
        Dim sql As String = ""
        sql = "select IPERIOD"
        sql = sql & " From " & fn_TBName("BA_MEND")
        sql = sql & " where SYEAR='" & mFormInfo.iBegYear & "'"
        sql = sql & " and SDWDM = '" & m_PK_Corp & "'"
        ' Period 0 rows are left out, so only periods from 1 upward are offered.
        sql = sql & " and IPERIOD >0"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        Tdata = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Tdata) = True OrElse Tdata.Rows.Count = 0 Then
            arr = Nothing
        Else

            For e = 0 To Tdata.Rows.Count - 1
                arr.Add(Tdata.Rows(e)(0))
            Next
        End If
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Recursive walk that adds, for each checked company node, its parent's text (the database
    ''' name). A database with two checked companies is therefore added twice; every other node is
    ''' descended into.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each Node As TreeNode In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso (Node.Tag.GetType Is GetType(DataRow)) Then
                TmpdbArr.Add(Node.Parent.Text)
            Else
                GetTranTable(Node, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' Replaces the incoming list with one built from the checked tree nodes before calling the
    ''' base.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(Me.TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Same walk as GetTranTable, but each checked company node triggers iniTranPar, so batches run
    ''' one company at a time in tree order. The return value is set True only for a match directly
    ''' under e; recursive results are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each Node As TreeNode In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso (Node.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads the fields the export SQL depends on (vAcct, company code, database name, company
    ''' name, connection string) from a company node, then starts the base batch for that company.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        m_PK_Corp = Replace(CStr(vAcct.Item(0)), "'", "''")
        mDBName = e.Parent.Text
        Me.sCompanyName = e.Text
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates input, disables the transfer controls and starts the background export. Both
    ''' handlers are attached before RunWorkerAsync so the completion handler is in place to
    ''' re-enable the controls.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        ' Returns the default False when the input check fails, without starting any work.
        If OnCheckInput() = False Then Exit Function

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The total step count comes from ProgStepManage for this form; each export step later
        ' calls AddStep once.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' Runs on the worker thread; an exception's message becomes e.Result for CompleteProc, and the
    ''' progress display is disposed whether or not an error occurred.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(Me.TVItems)

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the controls first; a non-null Result means the worker failed, so the message is
    ''' shown and OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub


    ''' <summary>
    ''' True when the numeric value of i is among the configured export file types; OnMyTranProc
    ''' uses it to skip steps that were not requested.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#Region " 导出账套数据 "
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''导出账套数据
    Public Overrides Function OnMyTranProc() As Boolean
        ' A runtime error anywhere below jumps to L1, which logs it and returns the value held at
        ' that moment.
        On Error GoTo L1
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear '支持跨年
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        ' The chosen export flags decide below whether the finance block, the inventory block or
        ' both run.
        iExportInfo = Me.mArrExportInfo
        iMaxProjectCount = 5


        OnMyTranProc = False

        TranPgr.SetTipText("正在创建主文件...")

        ' The define file receives the period count EndPeriod - BegPeriod + 1, e.g. periods 3 to 5
        ' give 3; if it cannot be written no data step runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function

        '增加步骤
        TranPgr.AddStep()


        ' The finance files are written in this order. A failed or stopped step jumps to L0, which
        ' skips every later step and OnExportOK, and False is returned.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso OnTranPeriod() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso OnTranProjectType() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportProject) AndAlso OnTranProject() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso OnTranAccount() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso OnTranGLBal() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso OnTranGLVoucher() = False Then GoTo L0
        End If


        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Inv) Then

            ' Both dates are derived with lDays 0: for periods 3 to 5 of year Y, sBegDate is day 1
            ' of month 3 and sEndDate is the last day of month 5.
            sBegDate = xOnGetBegDate(CurYear, BegPeriod, 0)
            sEndDate = xOnGetEndDate(CurYear, EndPeriod, 0)
            If CheckExportFile(eExportFileType.iExportICCate) AndAlso OnTranICCate() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICType) AndAlso OnTranICType() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICItem) AndAlso OnTranICItem() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICStock) AndAlso OnTranICStock() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICBussType) AndAlso OnTranICBussType() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICBal) AndAlso OnTranICBal() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportICList) AndAlso OnTranICList() = False Then GoTo L0
            If CheckExportFile(eExportFileType.iExportIC_Buy) AndAlso OnTranIC_Buy() = False Then GoTo L0 '导出采购
            If CheckExportFile(eExportFileType.iExportIC_Sale) AndAlso OnTranIC_Sale() = False Then GoTo L0 '导出销售
        End If

        ' Reached only when every requested step returned True.
        OnMyTranProc = True
L0:
        ' L0 serves both success and failure; the function's current value tells them apart.
        If OnMyTranProc = False Then Exit Function

        ' Finalises the export only after all data files were written.
        mExportClass.OnExportOK()

        OnMyTranProc = True

        Exit Function
L1:
        ' Logs the error text to the export path instead of showing a message.
        CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the period file for year CurYear as 12 monthly periods. Like every step below, it
    ''' returns False on export failure or when the user stopped, and otherwise advances progress by
    ''' one step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False

        '导出有数据的区间
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function


        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranPeriod = True


    End Function
    ''' <summary>
    ''' Exports the auxiliary classes: one 'I' plus SITEMCLASS row per BA_FITEM class of the company
    ''' and year, followed by four fixed classes C, V, P and D. These codes are what OnTranProject
    ''' and OnTranAccount put in their class columns.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""

        OnTranProjectType = False


        '项目大类
        '增加项目大类
        iMaxProjectCount = 5

        sql = "SELECT 'I'||SITEMCLASS"
        sql = sql & ",SITEMNAME"
        sql = sql & " FROM " & fn_TBName("BA_FITEM")
        sql = sql & " WHERE SDWDM = '" & m_PK_Corp & "'"
        sql = sql & " and   SYEAR ='" & CurYear & "'"

        sql = sql & vbCrLf & " union all" & vbCrLf
        sql = sql & " SELECT 'C','客户核算'"
        ' Selecting from dual yields exactly one row holding the constants.
        sql = sql & " FROM dual"

        sql = sql & vbCrLf & " union all" & vbCrLf
        sql = sql & " SELECT 'V','供应商核算'"
        sql = sql & " FROM dual"


        sql = sql & vbCrLf & " union all" & vbCrLf
        sql = sql & " SELECT 'P','个人核算'"
        sql = sql & " FROM dual"


        sql = sql & vbCrLf & " union all" & vbCrLf
        sql = sql & " SELECT 'D','部门核算'"
        sql = sql & " FROM dual"

        sql = sql & " ORDER by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then Exit Function


        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports all auxiliary items as (class, code, name, parent code, level, leaf flag).
    ''' Customers, vendors, persons and detailed items are top-level entries with level 1 and flag
    ''' 1; departments carry their own hierarchy.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""

        OnTranProject = False

        '客户
        sql = "SELECT 'C'"
        sql = sql & ",SCUSCODE"
        sql = sql & ",SCUSNAME"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " FROM " & fn_TBName("BA_CUSTOMER")
        sql = sql & " WHERE SDWDM = '" & m_PK_Corp & "'"

        '供应商
        sql = sql & vbCrLf & " Union All " & vbCrLf
        sql = sql & " SELECT 'V'"
        sql = sql & ",SVENCODE"
        sql = sql & ",SVENNAME"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " FROM " & fn_TBName("BA_VENDOR")
        sql = sql & " WHERE SDWDM = '" & m_PK_Corp & "'"

        ' Person rows are added only when CA_USERSEXT exists in the database, otherwise the union
        ' leaves them out.
        Dim bolexist As Boolean = fn_TBExist("CA_USERSEXT")
        If bolexist Then
            '查询人员信息时，不包括公司人员
            sql = sql & vbCrLf & " Union All " & vbCrLf
            sql = sql & " SELECT 'P'"
            sql = sql & ",ACCOUNT"
            sql = sql & ",USRNAME"
            sql = sql & ",''"
            sql = sql & ",1"
            sql = sql & ",1"
            sql = sql & " FROM " & fn_TBName("CA_USERSEXT")
            sql = sql & " WHERE DWDM = '" & m_PK_Corp & "'"
        End If
        '部门核算
        sql = sql & vbCrLf & " Union All " & vbCrLf
        sql = sql & " SELECT 'D'"
        sql = sql & ",d.DEPTID"
        ' Appends the part name in parentheses when present, e.g. DEPTNAME Sales with PARTNAME
        ' East gives Sales(East).
        sql = sql & ",d.DEPTNAME || case when d.PARTNAME is null then '' else '('||d.PARTNAME||')' end"
        ' A missing level counts as 1, and level-1 departments get an empty parent code.
        sql = sql & ",case when NVL(d.DEPTLEVEL,'1')='1' then '' else d.UPDEPTID end"
        sql = sql & ",cast(NVL(d.DEPTLEVEL,'1') as int)"
        ' Leaf flag: 0 when some department of the same company names this one as UPDEPTID, else
        ' 1.
        sql = sql & ",(select case when count(*) >0 then 0 else 1 end"

        sql = sql & " FROM " & fn_TBName("CA_DEPTPART")
        sql = sql & " where DWDM = d.DWDM"
        sql = sql & " and UPDEPTID = d.DEPTID"
        sql = sql & " )"
        sql = sql & " FROM " & fn_TBName("CA_DEPTPART d")
        sql = sql & " WHERE d.DWDM = '" & m_PK_Corp & "'"
        ' Only departments with CA_DISPLAY '1' are exported.
        sql = sql & " and d.CA_DISPLAY ='1'"

        '明细项目
        sql = sql & vbCrLf & " Union All " & vbCrLf
        sql = sql & " select 'I'||SITEMCLASS"
        sql = sql & ",SITEMCODE"
        sql = sql & ",SITEMNAME"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " FROM " & fn_TBName("BA_FDETAILEDITEM")
        sql = sql & " WHERE SDWDM = '" & m_PK_Corp & "'"
        sql = sql & " and   SYEAR ='" & CurYear & "'"

        ' Sorting by class then code groups each class's items together.
        sql = sql & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        '增加一步
        TranPgr.AddStep()

        OnTranProject = True


    End Function

    ''' <summary>
    ''' Exports accounts of the company and year as code, name, first character of the code, a
    ''' direction of 1 or -1, the count of ticked auxiliary flags and five class columns. For
    ''' BCUSTOMER and BDEPT set to '1', the count is 2 and the class columns are C, NULL, NULL, D,
    ''' NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False


        sql = "SELECT k.SCODE"
        sql = sql & ",k.SCODENAME"

        sql = sql & ",SUBSTR(k.SCODE,1,1)"
        ' Direction is 1 only when BSUBPROPERTY is '1'; any other value, including NULL, gives -1.
        sql = sql & ",case when k.BSUBPROPERTY = '1' then 1 else -1 end"
        sql = sql & ",case when k.BCUSTOMER='1' then 1 else 0 end"
        sql = sql & "+case when k.BSUPPLY='1'   then 1 else 0 end"
        sql = sql & "+case when k.BPERSON='1'   then 1 else 0 end"
        sql = sql & "+case when k.BDEPT='1'     then 1 else 0 end"
        sql = sql & "+case when k.BITEM='1'     then 1 else 0 end"

        sql = sql & ",case when k.BCUSTOMER='1' then 'C' else NULL end"
        sql = sql & ",case when k.BSUPPLY='1'   then 'V' else NULL end"
        sql = sql & ",case when k.BPERSON='1'   then 'P' else NULL end"
        sql = sql & ",case when k.BDEPT='1'     then 'D' else NULL end"
        ' The item class reuses the 'I' prefix, so it matches the class codes from
        ' OnTranProjectType.
        sql = sql & ",case when k.BITEM='1'     then 'I'||SITEMCLASS else NULL end"


        sql = sql & " FROM " & fn_TBName("BA_SUBCODE k")
        sql = sql & " WHERE k.SDWDM = '" & m_PK_Corp & "'"
        sql = sql & " AND k.SYEAR = '" & CurYear & "'"


        sql = sql & " Order By 1"

        ' iMaxProjectCount tells the export how many class columns follow.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' When OnIsZZGLBal holds, writes an empty balance file; otherwise exports opening balances of
    ''' period BegPeriod, first per account from BA_ACCSUM and then per auxiliary combination from
    ''' BA_ACCASS.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False


        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportGLBal, TranPgr) = False Then GoTo L0
            If TranPgr.Stoped Then GoTo L0
            TranPgr.AddStep()
        Else


            sql = "select k.SCODE"
            ' Pads the account-level rows with iMaxProjectCount empty auxiliary columns so both
            ' halves of the union have the same column count.
            For i = 1 To iMaxProjectCount
                sql = sql & ",''"
            Next
            '取借方期初
            sql = sql & ",a.NB * (case when (k.BSUBPROPERTY='1' and a.SBEGINDC='借') or (k.BSUBPROPERTY='0' and a.SBEGINDC='贷') then 1 else -1 end)"
            ' The sign multiplier is 1 when BSUBPROPERTY '1' pairs with SBEGINDC '借' or '0' pairs
            ' with '贷', else -1; NB 100 with '1' and '贷' exports -100.
            sql = sql & ",a.NBS* (case when (k.BSUBPROPERTY='1' and a.SBEGINDC='借') or (k.BSUBPROPERTY='0' and a.SBEGINDC='贷') then 1 else -1 end)"
            sql = sql & " FROM " & fn_TBName("BA_ACCSUM a")
            sql = sql & "," & fn_TBName("BA_SUBCODE k")
            sql = sql & " WHERE a.SDWDM = '" & m_PK_Corp & "'"
            sql = sql & " AND a.SYEAR = '" & CurYear & "'"
            ' Only the opening row of the start period is read, not the later periods.
            sql = sql & " AND a.IPERIOD = " & BegPeriod
            sql = sql & " and a.SDWDM = k.SDWDM"
            sql = sql & " AND a.SYEAR = k.SYEAR"
            sql = sql & " AND a.SCODE = k.SCODE"



            sql = sql & vbCrLf & " union all" & vbCrLf
            sql = sql & " select k.SCODE"
            sql = sql & ",a.SCUSID"
            sql = sql & ",a.SSUPID"
            sql = sql & ",a.SPERSONID"
            sql = sql & ",a.SDEPTID"
            sql = sql & ",a.SITEMID"

            sql = sql & ",a.NB * (case when (k.BSUBPROPERTY='1' and a.SBEGINDC='借') or (k.BSUBPROPERTY='0' and a.SBEGINDC='贷') then 1 else -1 end)"
            sql = sql & ",a.NBS* (case when (k.BSUBPROPERTY='1' and a.SBEGINDC='借') or (k.BSUBPROPERTY='0' and a.SBEGINDC='贷') then 1 else -1 end)"
            sql = sql & " FROM " & fn_TBName("BA_ACCASS a")
            sql = sql & "," & fn_TBName("BA_SUBCODE k")
            sql = sql & " WHERE a.SDWDM = '" & m_PK_Corp & "'"
            sql = sql & " AND a.SYEAR = '" & CurYear & "'"
            sql = sql & " AND a.IPERIOD = " & BegPeriod
            sql = sql & " and a.SDWDM = k.SDWDM"
            sql = sql & " AND a.SYEAR = k.SYEAR"
            sql = sql & " AND a.SCODE = k.SCODE"

            ' BA_ACCASS rows with all five auxiliary ids null are dropped.
            sql = sql & " and not (a.SCUSID is null"
            sql = sql & " and a.SSUPID is null "
            sql = sql & " and a.SPERSONID is null "
            sql = sql & " and a.SDEPTID is null "
            sql = sql & " and a.SITEMID is null"
            sql = sql & " )"

            sql = sql & " order by 1"

            ' Extends the sort to the auxiliary columns: with 5 the clause becomes order by
            ' 1,2,3,4,5,6.
            For i = 1 To iMaxProjectCount
                sql = sql & "," & i + 1
            Next

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then GoTo L0


            If TranPgr.Stoped Then GoTo L0

            TranPgr.AddStep()

        End If
        OnTranGLBal = True
' Failures and stops jump here with the function still False.
L0:


    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = "SELECT NULL"
        sql = sql & ",v.DBILLDATE"
        sql = sql & ",v.IPERIOD"
        sql = sql & ",v.SSIGN"
        sql = sql & ",v.INOID"
        sql = sql & ",v.IDOC"
        sql = sql & ",v.SCODE"

        sql = sql & ",v.SCUSID"
        sql = sql & ",v.SSUPID"
        sql = sql & ",v.SPERSONID"
        sql = sql & ",v.SDEPTID"
        sql = sql & ",v.SITEMID"

        sql = sql & ",v.SDIGEST_EXT"
        sql = sql & ",v.ND"
        sql = sql & ",v.NC"
        sql = sql & ",v.NDS"
        sql = sql & ",v.NCS"
        sql = sql & ",v.SBILL"

        sql = sql & " FROM " & fn_TBName("BA_ACCVOUCH v")
        sql = sql & " WHERE v.SDWDM = '" & m_PK_Corp & "'"
        sql = sql & " AND v.SYEAR = '" & CurYear & "'"
        sql = sql & " AND v.IPERIOD between " & BegPeriod & " and " & EndPeriod
        sql = sql & " AND (v.iFlag=0 or v.iFlag is null)"
        sql = sql & " order by v.IPERIOD,v.SSIGN,v.INOID,v.INID"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function


        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranGLVoucher = True

    End Function

    ''' <summary>
    ''' Only categories with SFLGLASTLEVEL 'T' are written.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim Sql As String = ""
        OnTranICCate = False
        '在迁移库存物品时,要导出存货分类编码表
        Sql = "SELECT SCODENO"
        Sql = Sql & ",SCODENAME   "
        Sql = Sql & " FROM " & fn_TBName("ST_PRODUCTTYPE")
        Sql = Sql & " WHERE SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " and SFLGLASTLEVEL='T'"
        Sql = Sql & " Order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function


        TranPgr.AddStep()

        OnTranICCate = True

    End Function
    ''' <summary>
    ''' Writes an empty file for this type through xExportZeroFile; no query is run.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim Sql As String = ""
        OnTranICType = False

        Sql = " "
        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, TranPgr) = False Then Exit Function


        If TranPgr.Stoped Then Exit Function


        TranPgr.AddStep()

        OnTranICType = True

    End Function
    ''' <summary>
    ''' Exports each product of the company with fixed trailing values 0, 0, 0 and 2.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim Sql As String = ""
        OnTranICItem = False

        Sql = "SELECT SPRODID"
        Sql = Sql & ",SPRODNAME"
        Sql = Sql & ",SCLASSID "
        Sql = Sql & ",''"
        Sql = Sql & ",SSPEC"
        Sql = Sql & ",SUNIT"

        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",2"

        Sql = Sql & " FROM " & fn_TBName("ST_COMPRODUCT")
        Sql = Sql & " WHERE SDWDM = '" & m_PK_Corp & "'"

        Sql = Sql & " Order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function


        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICItem = True
    End Function
    ''' <summary>
    ''' Only warehouses with a non-null SCOSTUSE are exported.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim Sql As String = ""
        OnTranICStock = False
        Sql = "SELECT SWAREHOUSEID"
        Sql = Sql & ",SWAREHOUSENAME"
        Sql = Sql & " FROM " & fn_TBName("ST_COMWAREHOUSE")
        Sql = Sql & " WHERE SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " and not SCOSTUSE is null"
        Sql = Sql & " Order by 1 "
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports in/out business types from ST_BILLINOUTTYPE for the company and year, limited to
    ''' SFLGLASTLEVEL 'T', together with ST_BILLTYPE rows whose SDC is '0', which receive '2' in the
    ''' FLAGIO column.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim Sql As String = ""
        OnTranICBussType = False

        Sql = "SELECT b.SCODENO"
        Sql = Sql & ",b.SCODENAME"
        Sql = Sql & ",b.FLAGIO "
        Sql = Sql & " FROM " & fn_TBName("ST_BILLINOUTTYPE b")
        Sql = Sql & " WHERE b.SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " and b.SYEAR = '" & CurYear & "'"
        Sql = Sql & " and b.SFLGLASTLEVEL='T'"
        Sql = Sql & vbCrLf & " union all " & vbCrLf
        Sql = Sql & " SELECT b.STYPECODE"
        Sql = Sql & ",b.STYPENAME"
        Sql = Sql & ",'2' "
        Sql = Sql & " FROM " & fn_TBName("ST_BILLTYPE b")
        Sql = Sql & " where SDC='0'"
        Sql = Sql & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function


        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Exports one opening row per product for the year, tagged with BegPeriod, summing quantity
    ''' and amount over all its ST_COMWAREAMOUNT rows, followed by 16 zero columns. Two rows holding
    ''' 3 and 2 units give 5.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim Sql As String = ""
        OnTranICBal = False

        Sql = "SELECT " & BegPeriod
        Sql = Sql & ",SPRODID"
        Sql = Sql & ",SUM(NBEGINQTY)"
        Sql = Sql & ",SUM(NAMOUNT)"

        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"

        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"

        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"

        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",0"

        Sql = Sql & " FROM " & fn_TBName("ST_COMWAREAMOUNT")
        Sql = Sql & " WHERE SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " and SYEAR ='" & CurYear & "'"
        Sql = Sql & " GROUP BY SPRODID "
        Sql = Sql & " ORDER BY 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICBal = True
    End Function


    ''' <summary>
    ''' Exports stock documents dated between sBegDate and sEndDate: bill lines from
    ''' ST_STKBILLDETAIL, then transfer lines from ST_STKMOVEDETAIL whose type code comes from
    ''' ST_BILLTYPE through IFLAG.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim Sql As String = ""
        OnTranICList = False


        '库存物品入库单
        Sql = "SELECT NULL"
        Sql = Sql & ",b.SBILLTYPE"
        Sql = Sql & ",b.SBILLNO"
        Sql = Sql & ",b.DBILLDATE"
        Sql = Sql & ",b.SWAREHOUSEID"
        Sql = Sql & ",''"
        ' Whichever customer and vendor names exist are joined, because NULL parts of an Oracle
        ' concatenation contribute nothing.
        Sql = Sql & ",NVL(b.SCUSTOMERNAME,'') ||NVL(c.SCUSNAME,'')||NVL(v.SVENNAME,'')"
        Sql = Sql & ",b.SPRODID"
        Sql = Sql & ",b.NCOSTPRICE"
        Sql = Sql & ",b.NQTY"
        Sql = Sql & ",b.NCURRENTCOST"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",b.SREMARK"
        Sql = Sql & ",1"
        Sql = Sql & ",b.ISERNO"
        Sql = Sql & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        Sql = Sql & " LEFT JOIN " & fn_TBName("BA_CUSTOMER c") & " ON b.SDWDM = c.SDWDM and b.SCUSTOMERID = c.SCUSCODE"
        Sql = Sql & " LEFT JOIN " & fn_TBName("BA_VENDOR v") & " ON b.SDWDM = v.SDWDM and b.SCUSTOMERID = v.SVENCODE"
        Sql = Sql & " WHERE b.SDWDM = '" & m_PK_Corp & "'"
        ' The dates come as formatted strings from xOnGetBegDate and xOnGetEndDate.
        Sql = Sql & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        Sql = Sql & vbCrLf & " union all " & vbCrLf
        Sql = Sql & " SELECT NULL"
        Sql = Sql & ",t.STYPECODE"
        Sql = Sql & ",b.SBILLNO"
        Sql = Sql & ",b.DBILLDATE"
        ' Transfer rows put SNEWWAREID in the warehouse column and SWAREHOUSEID in the next, where
        ' bill rows leave that column empty.
        Sql = Sql & ",b.SNEWWAREID"
        Sql = Sql & ",b.SWAREHOUSEID"
        Sql = Sql & ",''"
        Sql = Sql & ",b.SPRODID"
        Sql = Sql & ",b.NPRICE"
        Sql = Sql & ",b.NQTY"
        Sql = Sql & ",b.NAMT"
        Sql = Sql & ",0"
        Sql = Sql & ",0"
        Sql = Sql & ",b.SREMARK"
        Sql = Sql & ",''"
        Sql = Sql & ",b.ISERNO"
        Sql = Sql & " FROM " & fn_TBName("ST_STKMOVEDETAIL b")
        Sql = Sql & " inner join " & fn_TBName("ST_BILLTYPE t") & " on b.IFLAG=t.IFROMFLAG"
        Sql = Sql & " WHERE b.SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        ' Sorts by date, type, bill number and ISERNO, the fourth, second, third and sixteenth
        ' columns.
        Sql = Sql & " ORDER BY 4,2,3,16"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICList = True
    End Function

    ''' <summary>
    ''' Exports purchase lines, the bills with IFLAG 110 in the date range, with the vendor name,
    ''' the currency literal '人民币' at rate 1, and tax rate and amount.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim Sql As String = ""
        OnTranIC_Buy = False

        Sql = "SELECT NULL"
        Sql = Sql & ",b.DBILLDATE"
        Sql = Sql & ",t.STYPENAME"
        Sql = Sql & ",b.SBILLNO"      '票号
        Sql = Sql & ",''"
        Sql = Sql & ",NVL(v.SVENNAME,'')"
        Sql = Sql & ",'人民币'"
        Sql = Sql & ",1"
        Sql = Sql & ",b.SPRODID"
        Sql = Sql & ",b.NQTY "
        Sql = Sql & ",b.SUNIT"
        Sql = Sql & ",b.NPRICE"
        Sql = Sql & ",b.NAMT "
        Sql = Sql & ",1"
        Sql = Sql & ",b.NTAXRATE"
        Sql = Sql & ",b.NTAXAMT"
        Sql = Sql & ",b.SREMARK"
        Sql = Sql & ",''"
        Sql = Sql & ",''"

        Sql = Sql & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        Sql = Sql & " INNER JOIN " & fn_TBName("ST_BILLTYPE t") & " ON b.IFLAG = t.IFROMFLAG"
        Sql = Sql & " LEFT JOIN " & fn_TBName("BA_VENDOR v") & " ON b.SDWDM = v.SDWDM and b.SCUSTOMERID = v.SVENCODE"
        Sql = Sql & " WHERE b.SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        Sql = Sql & " and b.IFLAG=110"
        Sql = Sql & " order by b.DBILLDATE,b.IFLAG,b.SBILLNO,b.ISERNO"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' Exports sale lines, the bills with IFLAG 121, in the same column layout as OnTranIC_Buy but
    ''' with the customer name in place of the vendor.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim Sql As String = ""
        OnTranIC_Sale = False

        Sql = "SELECT NULL"
        Sql = Sql & ",b.DBILLDATE"
        Sql = Sql & ",t.STYPENAME"
        Sql = Sql & ",b.SBILLNO"      '票号
        Sql = Sql & ",''"
        Sql = Sql & ",NVL(c.SCUSNAME,'')"
        Sql = Sql & ",'人民币'"
        Sql = Sql & ",1"
        Sql = Sql & ",b.SPRODID"
        Sql = Sql & ",b.NQTY "
        Sql = Sql & ",b.SUNIT"
        Sql = Sql & ",b.NPRICE"
        Sql = Sql & ",b.NAMT "
        Sql = Sql & ",1"
        Sql = Sql & ",b.NTAXRATE"
        Sql = Sql & ",b.NTAXAMT"
        Sql = Sql & ",b.SREMARK"
        Sql = Sql & ",''"
        Sql = Sql & ",''"

        Sql = Sql & " FROM " & fn_TBName("ST_STKBILLDETAIL b")
        Sql = Sql & " INNER JOIN " & fn_TBName("ST_BILLTYPE t") & " ON b.IFLAG = t.IFROMFLAG"
        Sql = Sql & " LEFT JOIN " & fn_TBName("BA_CUSTOMER c") & " ON b.SDWDM = c.SDWDM and b.SCUSTOMERID = c.SCUSCODE"
        Sql = Sql & " WHERE b.SDWDM = '" & m_PK_Corp & "'"
        Sql = Sql & " AND (b.DBILLDATE BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        Sql = Sql & " and b.IFLAG=121"
        Sql = Sql & " order by b.DBILLDATE,b.IFLAG,b.SBILLNO,b.ISERNO"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, Sql, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranIC_Sale = True
    End Function

#End Region

#Region "其他函数2016-02-24"
    ''' <summary>
    ''' Looks up the upper-cased table name in SYS.ALL_TABLES on a separate client using m_sConn, so
    ''' the shared client's command is left untouched; the result is True when a row is found and
    ''' stays False on any error.
    ''' </summary>
    Private Function fn_TBExist(ByVal sTableName As String) As String
        On Error GoTo L0
        Dim m_cli As New CommLib.P8Client(m_DataBaseType)
        fn_TBExist = False
        Dim Sql As String = ""

        Sql = "SELECT TABLE_NAME "
        Sql = Sql & " from SYS.ALL_TABLES"
        Sql = Sql & " where OWNER = '" & m_DBName & "'"
        Sql = Sql & " and TABLE_NAME ='" & UCase(sTableName) & "'"
        Sql = Sql & " order by 1"

        m_cli.ConnectionString = Me.m_sConn

        m_cli.CommandText = Sql

        Dim dtTable As DataTable = m_cli.GetDataTable
        Return Not IsNothing(dtTable) AndAlso dtTable.Rows.Count > 0
L0:
    End Function
    ''' <summary>
    ''' Returns the formatted end date of a month: December always ends on the 31st; with lDays 0 it
    ''' is the day before the next month's first, e.g. 29 for month 2 of a leap year. A non-zero
    ''' lDays is used as the day unless it overflows the month, so lDays 31 in month 4 falls back to
    ''' the 30th.
    ''' </summary>
    Public Function xOnGetEndDate(ByVal IntYear As Long, ByVal IntMonth As Long, ByVal lDays As Long) As String
        Dim dDate As Date
        Dim db As Date
        If IntMonth = 12 Then
            dDate = DateSerial(IntYear, IntMonth, 31)
        Else
            If lDays = 0 Then
                db = DateAdd("m", 1, DateSerial(IntYear, IntMonth, 1))
                dDate = db.AddDays(-1)
            Else
                dDate = DateSerial(IntYear, IntMonth, lDays)
                If Month(dDate) <> IntMonth Then
                    db = DateAdd("m", 1, DateSerial(IntYear, IntMonth, 1))
                    dDate = db.AddDays(-1)
                End If
            End If
        End If

        Return CommLib.clsComm.xFormat(dDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)
    End Function

    ''' <summary>
    ''' Returns the formatted start date: day 1 for month 1 or when lDays is 0; otherwise day lDays
    ''' + 1 of the previous month, so month 3 with lDays 25 gives the 26th of month 2.
    ''' </summary>
    Public Function xOnGetBegDate(ByVal IntYear As Long, ByVal IntMonth As Long, ByVal lDays As Long) As String
        Dim dDate As Date


        If IntMonth = 1 Then
            dDate = DateSerial(IntYear, IntMonth, 1)
        Else
            If lDays = 0 Then
                dDate = DateSerial(IntYear, IntMonth, 1)
            Else
                dDate = DateSerial(IntYear, IntMonth - 1, lDays + 1)
            End If
        End If

        Return CommLib.clsComm.xFormat(dDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)
    End Function
#End Region

End Class
