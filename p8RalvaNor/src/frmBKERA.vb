' Reads company ledgers from a SQL Server instance and exports them to files. OnLoadTree asks
' OnLoadDB for the databases that hold a GP_CORPORATION table, and OnLoadAcct lists each
' database's companies as tree nodes that carry their account row. Selecting a company node sets
' the shared ID, mDBName and m_sConn and fills the year and period lists. OnTranProc walks the
' checked company nodes through GetNode and iniTranPar, which reset that state for each company
' before the base batch runs. OnMyTranProc exports periods, item types, items, accounts, balances
' and vouchers in that order. Every SQL builder reads ID, mDBName, m_sConn and m_DataBaseType, so
' these must be set first.
Imports CommLib
Imports SysProg

''' <summary>
''' 博科ERA财务软件
''' </summary>
Public Class frmBKERA
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base in OnP8Start; its MyP8Client is the shared query client, and
    ''' each loader overwrites its ConnectionString before querying.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a company node's Tag; column 0 is the company ID copied into ID.
    ''' </summary>
    Dim vAcct As DataRow                '账套
    Dim pAvi As clsProgress             '进度条
    Dim lPeriodCount As Integer         '期间数
    Dim lDays As Integer                '天数
    ''' <summary>
    ''' These three start from the globals when the form is built, and OnMyTranProc reads them again
    ''' so the export uses the selection made at conversion time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear           '当前年
    Dim BegPeriod As Integer = iBegPeriod       '开始期间
    Dim EndPeriod As Integer = iEndPeriod       '结束期间
    ''' <summary>
    ''' Starts as SQL Server and is overwritten from mFormInfo in OnLoadTree; fn_TBName and the
    ''' Oracle/AnyWhere modulo branches read it.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer        '数库类型
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of item columns the export class pads to; OnMyTranProc and OnTranProjectType both set
    ''' it to 6.
    ''' </summary>
    Dim iMaxProjectCount As Integer     '最大项目核算层次
    ''' <summary>
    ''' Database being read; OnLoadAcct builds its connection from it and fn_TBName prefixes it for
    ''' AnyWhere.
    ''' </summary>
    Dim mDBName As String = ""          '账套数据库名
    ''' <summary>
    ''' Connection to the selected company's database; OnLoadYear, OnLoadPeriod, fn_Check and
    ''' xCheck_Table rely on it being set first.
    ''' </summary>
    Dim m_sConn As String               '连接串

    ''' <summary>
    ''' Company ID as text, concatenated straight into every "CorpID=" clause.
    ''' </summary>
    Dim ID As String                    '项目ID
    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' The base is started once with Nothing and again with settings for database collection, the
    ''' financial export only and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '初始化
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim htList As New Hashtable
        Dim prList As New ArrayList
        Dim sPath As String = ""
        Return prList
    End Function

    ''' <summary>
    ''' Returns False both normally and through the error handler, where the function value is still
    ''' its default.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_

        Return False
Err_:
        Exit Function
    End Function

    ''' <summary>
    ''' 获取帐套列表
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        ' On any error the message is shown and the empty table assigned to the function name is
        ' returned.
        On Error GoTo Err_

        Dim dtAcct As New DataTable
        ' Assigning the function name here makes each early exit (no rows, error) return an empty,
        ' column-less table; OnLoadTree treats zero rows as "skip this database".
        OnLoadAcct = dtAcct
        Dim sConn As String
        Dim SQL As String

        ' With bolConWithServer only the server name is used; otherwise IP, instance and port
        ' build the address. mDBName must already name the database to read.
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        SQL = "SELECT ID,Name"
        SQL = SQL & " from " & fn_TBName("GP_CORPORATION")
        SQL = SQL & " ORDER BY 1"
        With mFormInfo.MyP8Client
            .ConnectionString = sConn
            .CommandText = SQL
            dtAcct = .GetDataTable
        End With

        ' Shape the tree relies on: OnLoadTree reads column 4 (DispName) for node text, and
        ' OnLoadTreeItem reads column 0 as the company ID.
        Dim dtResult As New DataTable
        With dtResult
            .TableName = "AcctData"
            .Columns.Add("ZtBh")            '账套编号
            .Columns.Add("ZtName")          '账套名称
            .Columns.Add("Database")        '数据库
            .Columns.Add("DBType")          '数据库类型
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            '显示所用
            .Columns.Add("DispName")        '显示名称
        End With
        If IsNothing(dtAcct) = True OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("博科ERA财务软件系统帐套信息丢失!", vbInformation + vbOKOnly, "")
            Exit Function
        End If
        Dim NewRow As DataRow
        For i As Integer = 0 To dtAcct.Rows.Count - 1
            ' Rows with a blank ID are left out.
            If clsComm.xFormat(dtAcct.Rows(i)(0)) <> "" Then
                NewRow = dtResult.NewRow
                NewRow("ZtBh") = clsComm.xFormat(dtAcct.Rows(i)(0))
                NewRow("ZtName") = clsComm.xFormat(dtAcct.Rows(i)(1))
                NewRow("Database") = cobServer.Text
                NewRow("DBType") = m_DataBaseType
                ' With ID 1 and name "Head" this gives "1|Head"; iniTranPar later splits on "|" to
                ' take "Head".
                NewRow("DispName") = clsComm.xFormat(dtAcct.Rows(i)(0)) & "|" & clsComm.xFormat(dtAcct.Rows(i)(1))
                dtResult.Rows.Add(NewRow)
            End If
        Next
        Return dtResult
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Queries the master database through xSQL_FindDB for databases containing GP_CORPORATION.
    ''' OnLoadTree treats element 0 of the returned list as a DataTable of database names.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err_

        Dim dtResult As New ArrayList
        OnLoadDB = dtResult
        ' A blank server name yields the empty list without connecting.
        If cobServer.Text = "" Then
            Exit Function
        End If

        Dim sConn As String
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        dtResult = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GP_CORPORATION")
        If dtResult.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return dtResult
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' 加载年度信息
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Both stay 0 when no periods are found, so the base then receives the range 0 to 0.
        Dim Beg As Integer
        Dim Ext As Integer
        ' Clears the base's year list before querying, so a failed query leaves nothing stale.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_

        Dim SQL As String = ""

        ' Period IDs are year*100+period (OnLoadPeriod queries iYear00 to iYear99), so ID 202403
        ' rounds to 202400 and divides to 2024.
        SQL = "select distinct round(ID ,-2)/100 "
        SQL = SQL & " from " & fn_TBName("CP_PERIOD")
        SQL = SQL & " where CorpID=" & ID
        '是否有期间状态
        If fn_Check("CP_PERIOD", "Status") = True Then
            SQL = SQL & " and Status=1"
        End If
        SQL = SQL & " order by 1"
        ' Uses the connection built in OnLoadTreeItem; ID must already hold the company.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL

        Dim dtPeriod As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtPeriod) = True OrElse dtPeriod.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' Because of "order by 1", the first and last rows are the earliest and latest years.
            Beg = CInt(dtPeriod.Rows(0)(0))
            Ext = CInt(dtPeriod.Rows(dtPeriod.Rows.Count - 1)(0))
        End If
        MyBase.OnLoadYear(Beg, Ext)
        Exit Function
Err_:
        ' The error path skips the second base call, leaving the list as cleared above.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' 加载期间信息
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_

        ' Clears the base period list first, as OnLoadYear does for years.
        MyBase.OnLoadPeriod(Nothing)
        Dim dtPeriod As Object
        Dim SQL As String
        Dim dtResult As New ArrayList
        Dim iYear As Integer
        iYear = mFormInfo.iBegYear
        ' Zero means no year is loaded, so the list stays cleared.
        If iYear = 0 Then
            Exit Function
        End If

        ' Oracle and AnyWhere need mod(); other types use %. Either way 202403 gives period 3.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            SQL = "select mod(id,100)"
        Else
            SQL = "select id%100"
        End If
        SQL = SQL & ",startdate,enddate "
        SQL = SQL & " from " & fn_TBName("CP_PERIOD")
        ' For year 2024 this reads IDs 202400 to 202499.
        SQL = SQL & " where id between " & iYear & "00 and " & iYear & "99"
        SQL = SQL & " and CorpID=" & ID
        '是否有期间状态
        If fn_Check("CP_PERIOD", "Status") = True Then
            SQL = SQL & " and Status=1"
        End If
        SQL = SQL & " Order by 1"
        mFormInfo.MyP8Client.CommandText = SQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        dtPeriod = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtPeriod) = True OrElse dtPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For row As Integer = 0 To dtPeriod.Rows.Count - 1
                ' Only column 0, the period number, is handed to the base.
                dtResult.Add(dtPeriod.Rows(row).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(dtResult)
        Exit Function
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function


    ''' <summary>
    ''' 加载树形目录
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_

        ' Copied first so fn_TBName and the SQL variants match the chosen database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dtAcct As DataTable
        Dim arrDB As ArrayList = OnLoadDB()
        If arrDB.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        ' Element 0 of the list returned by OnLoadDB holds the database names.
        Dim dtDB As DataTable = arrDB(0)
        If dtDB.Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Dim nodeAcct As TreeNode
        Dim nodeDB As TreeNode
        Dim i As Integer
        Dim j As Integer
        For i = 0 To dtDB.Rows.Count - 1
            nodeDB = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            nodeDB.Tag = dtDB.Rows(i)(0)
            ' Set on each pass because OnLoadAcct builds its connection from mDBName; after the
            ' loop it holds the last database.
            mDBName = dtDB.Rows(i)(0)
            dtAcct = OnLoadAcct()
            If IsNothing(dtAcct) = True OrElse dtAcct.Rows.Count = 0 Then
                Continue For
            End If
            dtAcct.TableName = "AcctData"
            For j = 0 To dtAcct.Rows.Count - 1
                ' Node text is DispName. The Tag is the whole row, and that DataRow type is how
                ' OnLoadTreeItem and GetNode tell company nodes from database nodes, whose Tag is
                ' a string.
                nodeAcct = nodeDB.Nodes.Add(dtAcct.Rows(j)(4))
                nodeAcct.Tag = dtAcct.Rows(j)
            Next
            nodeDB.Expand()
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub


    ''' <summary>
    ''' 加载账套信息
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim Flag As String = ""
        '加载账套信息
        If e.Tag.GetType Is GetType(DataRow) = True Then
            vAcct = e.Tag

            ID = vAcct(0)
            ' The parent node's Tag is the database name stored by OnLoadTree.
            mDBName = CStr(e.Parent.Tag)
            txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Order matters: the connection must be set before the year query, and the year must
            ' be loaded before OnLoadPeriod reads iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk starting from the TreeView. The parameter is untyped, so the late-bound
    ''' e.Nodes works for both the view and its nodes. Each checked leaf company node triggers one
    ''' conversion through iniTranPar; any other node is searched further down.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each v As TreeNode In e.Nodes
            '只有选中子节点的帐套且没有选择年度和期间时才加载信息
            If v.Checked = True AndAlso v.Nodes.Count = 0 AndAlso v.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                '核算帐套
                iniTranPar(v)
            Else
                GetNode(v)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the shared state for one company and then starts the base batch, so each company's
    ''' export reads its own database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        ID = vAcct(0)
        mDBName = CStr(e.Parent.Tag)

        '创建转换目录
        If InStr(e.Text, "|") > 0 Then
            ' Keeps the text after "|", so "1|Head" gives "Head"; text with no "|" is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        '设置账套连接串
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' The export queries run on MyP8Client, so its connection must point at this company
        ' before OnTranBatch.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean

        ' Returns False with nothing started when input checks fail.
        If Me.OnCheckInput = False Then
            Exit Function
        End If
        ' One progress bar, shared through mFormInfo.TranPgr. Its step count comes from
        ' clsProStep, and each export step advances it once.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pr As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pr.OnGetSetp)

        '循环加载 
        GetNode(TVItems)
        ' Called after every checked company has been visited.
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        '执行转换
        OnMyTranProc = False
        '初始化条件
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod-BegPeriod+1, so periods 1 to 12 give 12. If the define
        ' file fails, no data files are written and False is returned.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Periods, types, items, accounts, balances and vouchers run in this order. The account
        ' and voucher queries always carry the six item columns.
        iMaxProjectCount = 6
        ' Every step is gated by CheckExportFile, and the first failing step returns False, so
        ' OnExportOK runs only when all selected steps succeed.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then      '全科目获取
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then                                           '会计期间
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then '核算类型
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then     '核算内容
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then               '科目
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
        Return True
    End Function

    ''' <summary>
    ''' 获取期间信息
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        ' Despite its name, m_Fail becomes True only after the export succeeds and the user has
        ' not stopped.
        Dim m_Sql As String = ""
        Dim m_Fail As Boolean = False

        '生成总账日期
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            m_Sql = "select mod(id,100)"
        Else
            m_Sql = "select id%100"
        End If
        m_Sql = m_Sql & ",startdate"
        m_Sql = m_Sql & ",enddate "
        m_Sql = m_Sql & " from " & fn_TBName("CP_PERIOD")
        ' Reads every period of the conversion year, for example 202400 to 202499.
        m_Sql = m_Sql & " where id between " & CurYear & "00 and " & CurYear & "99"
        m_Sql = m_Sql & " and CorpID=" & ID
        m_Sql = m_Sql & " Order by 1"
        ' xExport_ToFile writes the query result for this file type. A False result ends the step
        ' without advancing the progress bar.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, m_Sql, pAvi) = False Then
            Exit Function
        End If
        ' A user stop also returns False, which makes OnMyTranProc abandon the remaining steps.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        m_Fail = True
        Return m_Fail
    End Function

    ''' <summary>
    ''' 获取核算类型
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim m_Sql As String = ""
        Dim m_Fail As Boolean = False

        ' The item, account, balance and voucher exports read iMaxProjectCount. OnMyTranProc
        ' also sets it, so they see 6 when the type file is not selected for export.
        iMaxProjectCount = 6

        ' Each branch selects distinct constants, so it yields one row for its fixed type code (1
        ' to 6) when its table has any row for the company, and no row otherwise.
        m_Sql = " SELECT distinct '1','物料核算'"
        ' xCheck_Table picks CP_MATERIAL when it can be read; otherwise CP_MATERIALTYPE is used.
        m_Sql = m_Sql & " from " & fn_TBName(IIf(xCheck_Table("CP_MATERIAL"), "CP_MATERIAL", "CP_MATERIALTYPE"))
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " SELECT distinct '2','仓库核算'"
        m_Sql = m_Sql & " from " & fn_TBName("CP_WAREHOUSE")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " SELECT distinct '3','人员核算'"
        m_Sql = m_Sql & " from " & fn_TBName("CP_EMPLOYEE")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " SELECT distinct '4','往来核算'"
        ' The filter is on b.CorpID, so only dealers with a detail row for this company make type
        ' 4 appear.
        m_Sql = m_Sql & " from " & fn_TBName("CP_DLR") & " as a"
        m_Sql = m_Sql & " LEFT  JOIN " & fn_TBName("CP_DLRDTL") & " as b"
        m_Sql = m_Sql & " ON a.ID = b.ID "
        m_Sql = m_Sql & " where b.CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " SELECT distinct '5','部门核算'"
        m_Sql = m_Sql & " from " & fn_TBName("CP_DEPARTMENT")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " SELECT distinct '6','项目核算'"
        m_Sql = m_Sql & " from " & fn_TBName("CP_ITEM")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, m_Sql, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 获取核算内容
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim m_Sql As String = ""
        Dim m_Fail As Boolean = False

        ' Each branch emits the type code matching OnTranProjectType, the id and name, an empty
        ' string and two constant 1s. All branches except warehouses keep only nodetype 0 rows.
        m_Sql = " select '1'"
        m_Sql = m_Sql & ",id"
        m_Sql = m_Sql & ",name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName(IIf(xCheck_Table(fn_TBName("CP_MATERIAL")), "CP_MATERIAL", "CP_MATERIALTYPE"))
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & " and nodetype = 0 "
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " select '2'"
        m_Sql = m_Sql & ",id"
        m_Sql = m_Sql & ",name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName("CP_WAREHOUSE")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " select '3'"
        m_Sql = m_Sql & ",id"
        m_Sql = m_Sql & ",name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName("CP_EMPLOYEE")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & " and nodetype = 0 "
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " select '4'"
        m_Sql = m_Sql & ",a.id"
        m_Sql = m_Sql & ",a.name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName("CP_DLR") & " as a"
        m_Sql = m_Sql & " LEFT  JOIN " & fn_TBName("CP_DLRDTL") & " as b"
        m_Sql = m_Sql & " ON a.ID = b.ID"
        m_Sql = m_Sql & " where b.CorpID=" & ID
        m_Sql = m_Sql & " and a.nodetype = 0 "
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " select '5'"
        m_Sql = m_Sql & ",id"
        m_Sql = m_Sql & ",name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName("CP_DEPARTMENT")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & " and nodetype = 0 "
        m_Sql = m_Sql & ControlChars.NewLine & " union all " & ControlChars.NewLine
        m_Sql = m_Sql & " select '6'"
        m_Sql = m_Sql & ",id"
        m_Sql = m_Sql & ",name"
        m_Sql = m_Sql & ",''"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & ",1"
        m_Sql = m_Sql & " from " & fn_TBName("CP_ITEM")
        m_Sql = m_Sql & " where CorpID=" & ID
        m_Sql = m_Sql & " and nodetype = 0 "
        m_Sql = m_Sql & " Order by 1,2"
        ' iMaxProjectCount is passed so the export class knows the item column count.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, m_Sql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 获取科目信息
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim m_Sql As String = ""
        Dim m_Fail As Boolean = False


        ' Columns are code, name, type, direction, the count of item flags, then six columns
        ' holding the type codes. With IsDealer and IsDepartment set, the count is 2 and the codes
        ' read '', '', '', '4', '5', ''.
        m_Sql = " select a.Code,"                                       'Code
        m_Sql = m_Sql & "a.Name,"                                       'Name
        m_Sql = m_Sql & "a.AccountType,"                                'AccountType
        m_Sql = m_Sql & "a.Direction,"                                  'Direction
        m_Sql = m_Sql & "case when a.IsMaterial<>0 then 1 else 0 end"   'IsMeasure
        m_Sql = m_Sql & " +case when a.IsWarehouse<>0 then 1 else 0 end"
        m_Sql = m_Sql & " +case when a.IsEmployee<>0 then 1 else 0 end"
        m_Sql = m_Sql & " +case when a.IsDealer<>0 then 1 else 0 end"
        m_Sql = m_Sql & " +case when a.IsDepartment<>0 then 1 else 0 end"
        m_Sql = m_Sql & " +case when a.IsItem<>0 then 1 else 0 end"
        m_Sql = m_Sql & " ,case when a.IsMaterial<>0 then '1' else '' end"
        m_Sql = m_Sql & " ,case when a.IsWarehouse<>0 then '2' else '' end"
        m_Sql = m_Sql & " ,case when a.IsEmployee<>0 then '3' else '' end"
        m_Sql = m_Sql & " ,case when a.IsDealer<>0 then '4' else '' end"
        m_Sql = m_Sql & " ,case when a.IsDepartment<>0 then '5' else '' end"
        m_Sql = m_Sql & " ,case when a.IsItem<>0 then '6' else '' end"
        ' The self-join on ParentId within the same company supplies the parent's code; top-level
        ' accounts get ''.
        m_Sql = m_Sql & " ,isnull(b.Code,''),"                                    'ParentCode
        '层数
        m_Sql = m_Sql & " a.Level,"                                      'Level
        ' NodeType 1 maps to 0 and every other value to 1.
        m_Sql = m_Sql & " case when a.NodeType=1 then 0 else 1 end"     'Sealed
        ' Unlike the period and item queries, these table names are written directly with the dbo
        ' schema rather than through fn_TBName.
        m_Sql = m_Sql & " from dbo.ERA_Account a "                               'Account
        m_Sql = m_Sql & " left join ERA_Account b on a.ParentId=b.Id and a.CorpId=b.CorpId"
        m_Sql = m_Sql & " Where a.CorpId = " & ID
        m_Sql = m_Sql & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, m_Sql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' 获取科目余额信息
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim iAssCount As Integer
        Dim m_Sql As String = ""
        Dim i As Integer
        Dim Fail As Boolean = False

        '期初、借方、贷方、期末
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' right(periodid,2) is the period and left(periodid,4) the year, so 202403 counts as
            ' year 2024, period 3.
            m_Sql = "select code,cast(right(periodid,2) as integer),sum(nativemoney_c),sum(amount_c),sum(nativemoney_o),sum(nativemoney_i),sum(amount_o),sum(amount_i) "
            m_Sql = m_Sql & " from (select periodid,code ,nativemoney_c,nativemoney_o,nativemoney_i,amount_c,amount_o,amount_i "
            '生成科目余额表信息 
            m_Sql = m_Sql & " from ERA_Balance a"
            m_Sql = m_Sql & " left join ERA_Account b on a.AccountID=b.id and a.corpid=b.corpid"
            m_Sql = m_Sql & " where  left( periodid,4)=" & CurYear & " and cast(right(periodid,2) as integer)>=" & BegPeriod & " "
            m_Sql = m_Sql & " and  cast(right(periodid,2) as integer)<=" & EndPeriod
            m_Sql = m_Sql & " and a.corpid=" & ID
            m_Sql = m_Sql & " ) as c"
            m_Sql = m_Sql & " group by periodid,code"
            m_Sql = m_Sql & " order by periodid,code"
            '执行
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, m_Sql, pAvi) = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' First part: the opening balance totalled per account and signed by that account's
            ' Direction.
            m_Sql = "select c.Code"
            '期初
            For i = 1 To iMaxProjectCount
                m_Sql = m_Sql & ",NULL"
            Next i
            m_Sql = m_Sql & ",SUM(isnull(a.NativeMoney_c,0)) * c.Direction"
            m_Sql = m_Sql & ",SUM(isnull(a.Amount_c,0)) * c.Direction"
            m_Sql = m_Sql & " from ERA_Balance a"
            m_Sql = m_Sql & " left join ERA_Account b on a.AccountId=b.Id and a.CorpId =b.CorpId"
            '添加一级科目
            m_Sql = m_Sql & " left join ERA_Account c on b.Code like c.code+'%' and b.CorpId=c.CorpId"
            ' Year 2024, period 1 gives PeriodId 202401.
            m_Sql = m_Sql & " Where PeriodId = " & Format(CurYear, "0000") & Format(BegPeriod, "00")
            m_Sql = m_Sql & " and a.CorpId =" & ID
            m_Sql = m_Sql & " group by c.Code,c.Direction"
            m_Sql = m_Sql & ControlChars.NewLine & "Union All" & ControlChars.NewLine
            'AId1
            m_Sql = m_Sql & "select b.Code,"
            ' Slashes become spaces and the ends are trimmed, so "/A/" yields "A" for the first
            ' item column.
            m_Sql = m_Sql & "rtrim(ltrim(replace(a.AssProperty,'/',' ')))"
            For i = 2 To iMaxProjectCount
                m_Sql = m_Sql & ",NULL"
            Next i
            m_Sql = m_Sql & ",isnull(NativeMoney_c,0) * b.Direction"
            m_Sql = m_Sql & ",isnull(Amount_c,0) * b.Direction"
            m_Sql = m_Sql & " from ERA_Balance a"
            m_Sql = m_Sql & " left join ERA_Account b on a.AccountId=b.Id and a.CorpId =b.CorpId"
            m_Sql = m_Sql & " Where PeriodId = " & Format(CurYear, "0000") & Format(BegPeriod, "00")
            m_Sql = m_Sql & " and a.CorpId =" & ID
            ' The difference counts the separators left inside the value: "A/B" gives len("A
            ' B")-len("AB") = 1 and "A" gives 0, so this branch takes single-item rows.
            m_Sql = m_Sql & " and len(rtrim(ltrim(replace(a.AssProperty,'/',' '))))-len(replace(a.AssProperty,'/',''))=0"   '需要加上空的，不然aid0为NULL的不会转到
            m_Sql = m_Sql & " and rtrim(ltrim(replace(a.AssProperty,'/',' ')))<>''"                                          '余额表中空的核算不用转到

            If iAssCount >= 1 Then
                m_Sql = m_Sql & ControlChars.NewLine & "Union All" & ControlChars.NewLine
                'AId2
                m_Sql = m_Sql & "select b.Code,"
                ' Splits at the first space, so "12 34" gives "12" and "34" as the first two item
                ' columns.
                m_Sql = m_Sql & "left(rtrim(ltrim(replace(a.AssProperty,'/',' '))),CHARINDEX(' ',rtrim(ltrim(replace(a.AssProperty,'/',' '))))-1)"
                m_Sql = m_Sql & ",SUBSTRING(rtrim(ltrim(replace(a.AssProperty,'/',' '))),CHARINDEX(' ',rtrim(ltrim(replace(a.AssProperty,'/',' '))))+1,LEN(rtrim(ltrim(replace(a.AssProperty,'/',' ')))))"
                For i = 3 To iMaxProjectCount
                    m_Sql = m_Sql & ",NULL"
                Next i
                m_Sql = m_Sql & ",isnull(NativeMoney_c,0) * b.Direction"
                m_Sql = m_Sql & ",isnull(Amount_c,0) * b.Direction"
                m_Sql = m_Sql & " from ERA_Balance a"
                m_Sql = m_Sql & " left join ERA_Account b on a.AccountId=b.Id and a.CorpId =b.CorpId"
                m_Sql = m_Sql & " Where PeriodId = " & Format(CurYear, "0000") & Format(BegPeriod, "00")
                m_Sql = m_Sql & " and a.CorpId = " & ID
                m_Sql = m_Sql & " and len(rtrim(ltrim(replace(a.AssProperty,'/',' '))))-len(replace(a.AssProperty,'/',''))=1"
            End If

            If iAssCount >= 2 Then
                m_Sql = m_Sql & ControlChars.NewLine & "Union all" & ControlChars.NewLine
                'Aid3
                m_Sql = m_Sql & "select b.Code,"
                m_Sql = m_Sql & "left(rtrim(ltrim(replace(a.AssProperty,'/',' '))),CHARINDEX(' ',rtrim(ltrim(replace(a.AssProperty,'/',' '))))-1)"
                m_Sql = m_Sql & ",SUBSTRING(rtrim(ltrim(replace(a.AssProperty,'/',' '))),CHARINDEX(' ',rtrim(ltrim(replace(a.AssProperty,'/',' '))))+1,CHARINDEX(' ',reverse(rtrim(ltrim(replace(a.AssProperty,'/',' ')))))-1)"
                m_Sql = m_Sql & ",RIGHT(rtrim(ltrim(replace(a.AssProperty,'/',' '))),CHARINDEX(' ',rtrim(ltrim(replace(a.AssProperty,'/',' '))))-1)"
                For i = 4 To iMaxProjectCount
                    m_Sql = m_Sql & ",NULL"
                Next i
                m_Sql = m_Sql & ",isnull(NativeMoney_c,0) * b.Direction"
                m_Sql = m_Sql & ",isnull(Amount_c,0) * b.Direction"
                m_Sql = m_Sql & " from ERA_Balance a"
                m_Sql = m_Sql & " left join ERA_Account b on a.AccountId=b.Id and a.CorpId =b.CorpId"
                m_Sql = m_Sql & " Where PeriodId = " & Format(CurYear, "0000") & Format(BegPeriod, "00")
                m_Sql = m_Sql & " and a.CorpId = " & ID
                m_Sql = m_Sql & " and len(rtrim(ltrim(replace(a.AssProperty,'/',' '))))-len(replace(a.AssProperty,'/',''))=2"
            End If
            ' Sorts by account code and then by the first item column.
            m_Sql = m_Sql & "order by 1,2"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, m_Sql, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' 获取凭证信息
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim m_Sql As String = ""
        Dim m_Fail As Boolean = False

        ' The first column is always NULL; the period is the last two digits of PeriodId.
        m_Sql = "select null,"
        m_Sql = m_Sql & "b.BillDate,"
        m_Sql = m_Sql & "right(b.PeriodId,2),"
        m_Sql = m_Sql & "d.Name,"                           '摘要类型
        m_Sql = m_Sql & "b.VoucherTypeNo"
        m_Sql = m_Sql & ",b.Attachment"
        m_Sql = m_Sql & ",c.Code"
        ' -1 marks a missing item, and it is exported as NULL.
        m_Sql = m_Sql & ",case when MaterialId<>-1 then MaterialId else NULL end"
        m_Sql = m_Sql & ",case when WareHouseId<>-1 then WareHouseId else NULL end"
        m_Sql = m_Sql & ",case when EmployeeId<>-1 then EmployeeId else NULL end"
        m_Sql = m_Sql & ",case when DealerId<>-1 then DealerId else NULL end"
        m_Sql = m_Sql & ",case when DepartmentId<>-1 then DepartmentId else NULL end"
        m_Sql = m_Sql & ",case when ItemId<>-1 then ItemId else NULL end"
        m_Sql = m_Sql & ",a.[Resume]"
        ' VDirection 1 puts the amount in the debit columns and -1 in the credit columns:
        ' NativeMoney 500 with -1 gives 0 and 500.
        m_Sql = m_Sql & ",case when a.VDirection=1 then NativeMoney else 0 end"
        m_Sql = m_Sql & ",case when a.VDirection=-1 then NativeMoney else 0 end"
        m_Sql = m_Sql & ",case when a.VDirection=1 then Amount else 0 end"
        m_Sql = m_Sql & ",case when a.VDirection=-1 then Amount else 0 end"
        m_Sql = m_Sql & ",e.Name"
        m_Sql = m_Sql & " from ERA_VoucherDtl a"
        m_Sql = m_Sql & " left join ERA_VoucherHead b on a.BillID=b.BillID"
        m_Sql = m_Sql & " left join ERA_Account c on a.AccountId=c.Id"
        m_Sql = m_Sql & " left join ERA_VoucherType d on b.VoucherTypeId=d.Id and b.CorpId=d.CorpId"
        m_Sql = m_Sql & " left join GP_OPERATOR e on b.MakerId=e.ID"
        m_Sql = m_Sql & " where b.CorpId = " & ID
        ' For year 2024 and periods 1 to 12 this reads 202401 to 202412.
        m_Sql = m_Sql & " and b.PeriodId between " & Format(CurYear, "0000") & Format(BegPeriod, "00") & " and " & Format(CurYear, "0000") & Format(EndPeriod, "00")
        ' Vouchers come out ordered by date, period, voucher type name and voucher number.
        m_Sql = m_Sql & " order by 2,3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, m_Sql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' A step is exported only when its file type appears in the selected list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' 检查字段信息
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_

        ' A fresh client on m_sConn runs a plain select of the column. An empty Exec result counts
        ' as the column existing, and any error returns False.
        Dim Client As New P8Client(m_DataBaseType)
        Dim bolResult As Boolean = False
        Dim sSQL As String = " select " & sField & " from " & sTable
        Client.ConnectionString = m_sConn
        Client.CommandText = sSQL
        Return Client.Exec = ""
Err_:
        Return bolResult
    End Function

    ''' <summary>
    ''' 获取表名
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sResult As String
        sTableName = Trim(sTableName)
        sResult = ""

        ' Only AnyWhere gets the database prefix: with mDBName "D1", "CP_PERIOD" becomes
        ' "D1.CP_PERIOD". Other listed types use the bare name, and any unlisted type gives "".
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sResult = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_FoxProv Then
            sResult = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sResult = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sResult = sTableName
        End If
        If sAliasName <> "" Then
            sResult = sResult & " " & sAliasName
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' 检查表是否存在
    ''' </summary>
    Private Function xCheck_Table(ByVal sTable As String) As Boolean
        On Error GoTo Err_

        Dim Client As New P8Client(m_DataBaseType)
        Dim sSQL As String
        Dim bolResult As Boolean = False

        ' The table counts as present when selecting from it on m_sConn returns an empty Exec
        ' result; any error gives False.
        sSQL = " select * from " & sTable
        Client.ConnectionString = m_sConn
        Client.CommandText = sSQL
        Return Client.Exec = ""
Err_:
        Return bolResult
    End Function
End Class
