' Exports the financial data of a Sybase accounting set through the p8Form framework. OnLoadTree
' lists the server's user databases as account nodes. Selecting a node builds that database's
' connection string in m_sConn and loads its years and months from JZBZ. OnTranProc walks the
' checked nodes and points MyP8Client at each database before starting a batch. OnMyTranProc then
' writes the definition file and runs the period, auxiliary-type, auxiliary-item, account, balance
' and voucher queries in that order, passing each to mExportClass.xExport_ToFile with the shared
' progress object pAvi.
Imports System.Net

Imports CommLib
Imports CommLib.clsComm
Imports SysProg
Imports p8Form

Partial Public Class SybaseExportForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Form settings shared with the base form. MyP8Client is the single query client, and every
    ''' method here reuses its current connection string.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table built by OnLoadAcctMore. Item(2) is the Database column and item 7
    ''' is DispName.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. The export steps call it without a null check, so it must exist
    ''' before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Year and month range copied from globals when the form is built, and copied again at the
    ''' start of OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase

    Private iExportInfo As ArrayList = mArrExportInfo

    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string for the selected account database. It is set by OnLoadTreeItem or
    ''' iniTranPar, and OnLoadYear relies on it already being set.
    ''' </summary>
    Private m_sConn As String
    Private m_DataConn As String
    Private sVersion As String
    Private BegDate As String
    Private EndDate As String
    Private m_Curdbname As String
    Private GetZTDB As String
    Private mDBName As String = ""

    'P8初始化
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs once with Nothing and again below, after the collect type, export
        ' info and database type have been filled in.
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.DataBase    '必须设置帐套种类
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin} '设置可输出的信息
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Sybase} '设置可支持的数据库类型

        Call MyBase.OnP8Start(mFormInfo)

    End Sub

    '传入参数，搜索帐套，返回帐套集合，可实现异步传输
    Public Overrides Function OnP8Search() As ArrayList
        ' Accounts come from OnLoadTree instead, so this search returns an empty list.
        Dim vAccts As New ArrayList

        Return vAccts

    End Function

    '传入启动参数，根据启动参数执行帐套搜索
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Dim bResult As Boolean = False
        Dim strServerName As String

        ' With no parameter, the local host name is shown as the server and execution falls
        ' through, returning False. A given server name is shown and the function returns True.
        If StartPara = "" Then
            '获取本机名
            strServerName = Dns.GetHostName
            If strServerName <> "" Then
                Me.cobServer.Text = strServerName
            End If
        Else
            strServerName = StartPara
            Me.cobServer.Text = strServerName
            Return (True)
        End If

        Exit Function
Err:
    End Function

    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim vDatas As New ArrayList
        Dim dtTmp As New DataTable
        Dim dTmp As New DataTable
        Dim dt As DataTable
        Dim sProCode As String
        Dim drTemp As DataRow
        Dim iRow As Integer
        Dim sConn As String
        Dim strCmd As String = ""

        ' The column order matters: OnLoadTree reads index 7 (DispName) and the account-node code
        ' reads index 2 (Database).
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("ZtBh")
        dtTmp.Columns.Add("ZtName")
        dtTmp.Columns.Add("Database")
        dtTmp.Columns.Add("ServerName")
        dtTmp.Columns.Add("DBType")
        dtTmp.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtTmp.Columns.Add("UID")
        dtTmp.Columns.Add("PWD")
        dtTmp.Columns.Add("DispName")

        sConn = ""

        '取得连接 
        dt = dtTmp
        '返回值

        If bolConWithServer Then
            ' Connects to master, either by server name or by IP, instance and port, using the
            ' typed credentials.
            sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        strCmd = " Select name "
        strCmd = strCmd + " from sysdatabases "
        ' Every user database is listed as an account. The four system databases are excluded.
        strCmd = strCmd + " Where upper(name) not in ('MASTER','MODEL','TEMPDB','SYBSYSTEMPROCS') "
        strCmd = strCmd + " Order by name "

        If sConn <> "" Then
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = strCmd
            dTmp = mFormInfo.MyP8Client.GetDataTable
            '取得符合过滤条件的帐套

        Else
            ' Without a connection string, the error handler shows Err.Description and returns dt,
            ' which is the same still-empty table as dtTmp.
            GoTo Err
        End If

        If dTmp.Rows.Count > 0 Then
            For iRow = 0 To dTmp.Rows.Count - 1
                drTemp = dtTmp.NewRow
                ' Sequence numbers are zero-padded to three digits: the first database gets 001,
                ' the twelfth 012.
                drTemp("ZtBh") = Format(iRow + 1, "000")
                drTemp("ZtName") = dTmp.Rows(iRow)(0)
                drTemp("ServerName") = cobServer.Text
                drTemp("Database") = dTmp.Rows(iRow)(0)
                drTemp("DBType") = m_DataBaseType
                drTemp("UID") = txtUID.Text
                drTemp("PWD") = txtPWD.Text
                drTemp("DispName") = dTmp.Rows(iRow)(0)

                dtTmp.Rows.Add(drTemp)
            Next
        Else
            MsgBox("无长益商友帐套！")
        End If

        ' The normal path returns here, so the Err block below runs only after a jump.
        Return (dtTmp)

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function

    '传入年度参数，执行年度加载
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err

        Dim iStart As Integer
        Dim iEnd As Integer

        Dim strTmp As String
        strTmp = ""
        ' Years come from the distinct NIAN values that have a start date, in ascending order. The
        ' first row becomes the start year and the last row the end year.
        strTmp = "Select distinct NIAN "
        strTmp = strTmp + " from JZBZ"
        strTmp = strTmp + " where KSRQ is not null"
        strTmp = strTmp + " Order by 1"

        ' Uses the connection of the account chosen in OnLoadTreeItem.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strTmp
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        ' On an empty result, iStart and iEnd stay 0, so the base form receives 0, 0.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iStart = dt.Rows(0)(0)
            iEnd = dt.Rows(dt.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iStart, iEnd)

        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    '加载期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err

        MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim arr As New ArrayList

        ' The start year chosen on the form decides which months are read. The client still
        ' carries the connection set during year loading.
        CurYear = mFormInfo.iBegYear

        ' Only months with a start date in JZBZ are listed, ascending. They are passed to the base
        ' form as a list.
        sSql = "Select distinct YUE "
        sSql = sSql & " from JZBZ"
        sSql = sSql & " WHERE NIAN=" & CurYear
        sSql = sSql & " and not KSRQ is null"
        sSql = sSql + " order by 1 "

        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                arr.Add(dt.Rows(i)(0))
            Next i
        End If

        MyBase.OnLoadPeriod(arr)

        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    '获取选中或者在冒泡帐套中的节点
    Private Function GetNode(ByVal e) As Boolean
        For Each iNode As TreeNode In e.Nodes
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
    End Function

    '初始化参数
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        ' A node text such as "001 | Name" gives the company name after the bar. Text without a
        ' bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call MyBase.OnTranBatch()
    End Function

    '传入转输入参数，根据参数执行数据转入
    Public Overrides Function OnTranProc() As Boolean
        ' Checking happens first. If it fails, nothing is created and no node is processed.
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim proStep As New clsProStep(Me)
        ' The step total is taken from clsProStep. Each export step below calls xAddStep once
        ' against that total.
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)

        ' Runs the batch for every checked account before the base form is told the batch is
        ' finished.
        GetNode(Me.TVItems)

        Call MyBase.OnTranBatchOK()

    End Function

    'p8Form基础窗体无参数，系统会自动从UI取得ItemsData,对传入参数，需要在基础窗体参数的vData传入
    '加载主树
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        Dim iRow As Integer
        Dim nNode As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType

        ' Rebuilds the tree from scratch. Each database becomes one root node showing DispName,
        ' and its DataRow is kept in Tag for GetNode and OnLoadTreeItem.
        TVItems.Nodes.Clear()

        Dim dtAcct As DataTable = Nothing


        dtAcct = OnLoadAcctMore()
        For iRow = 0 To dtAcct.Rows.Count - 1
            nNode = TVItems.Nodes.Add(dtAcct.Rows(iRow)(7))
            nNode.Tag = dtAcct.Rows(iRow)
        Next


        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only account nodes, tagged with a DataRow, trigger loading. Years must load before
        ' periods because OnLoadPeriod reads the start year chosen there.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            Call OnLoadYear(0, 0)
            '年度加载
            Call OnLoadPeriod(Nothing)
            '期间加载
        Else
        End If
    End Sub

    '正式扩展转出函数，正式转入函数为OnTranProc
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False
        ' The year and month range are refreshed from the globals chosen in the UI, so earlier
        ' values do not carry over.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo
        bResult = False
        ' Two auxiliary types exist: units (D) and persons (P). This count is passed to the
        ' account, balance and voucher exports.
        iMaxProjectCount = 2

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1. For months 3 to 5 the file declares 3
        ' periods.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Steps run in this order, each only when its file type is selected. A failing step ends
            ' the export before the later ones.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' This is reached only when every step above succeeded.
        mExportClass.OnExportOK()

        bResult = True
        Return bResult
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' One row per month of the current year that has a start date, holding the month, start
        ' date and end date.
        sSql = "select YUE"
        sSql = sSql + ",KSRQ"
        sSql = sSql + ",JSRQ"
        sSql = sSql + " from JZBZ "
        sSql = sSql & " where NIAN = " & CurYear
        sSql = sSql + " and not KSRQ is null"
        sSql = sSql + " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' Defines the two auxiliary types as fixed rows, D and P. OnTranProject and OnTranAccount
        ' use the same letters.
        sSql = "SELECT 'D','往来单位'"
        sSql = sSql & " union all "
        sSql = sSql & "select 'P','人员核算'"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' Both halves produce six columns: type letter, code, name, an empty value, 1 and 1. The
        ' person ID is converted to varchar so it unions with the text unit codes. The rows are
        ' read from the ZD_JXC database through a database-qualified name and sorted by type, then
        ' code.
        sSql = "select 'D',"
        sSql = sSql & "CODE,"
        sSql = sSql & "NAME,"
        sSql = sSql & "'',"
        sSql = sSql & "1,"
        sSql = sSql & "1 "
        sSql = sSql & "from ZD_JXC..WLDW " & vbCrLf
        sSql = sSql & "union all " & vbCrLf
        sSql = sSql & "select 'P',"
        sSql = sSql & "convert(varchar(10),PERSON_ID),"
        sSql = sSql & "PERSON_NAME,"
        sSql = sSql & "'',"
        sSql = sSql & "1,"
        sSql = sSql & "1 "
        sSql = sSql & "from ZD_JXC..RYXX "
        sSql = sSql & "order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) Then
            Return bResult
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' Columns: code, name, category, direction (1 when NCJDFX=1, otherwise -1), the number of
        ' auxiliary types, and the D and P flags. A flag is set when the code appears in the unit
        ' ledger or the person ledger.
        sSql = "select a.KMDM,"
        sSql = sSql & "a.MC,"
        sSql = sSql & "a.FL,"
        sSql = sSql & "case when d.NCJDFX=1 then 1 else -1 end,"
        sSql = sSql & "case when b.KMDM<>'' then 1 else 0 end + case when c.KMDM<>'' then 1 else 0 end,"
        sSql = sSql & "case when b.KMDM<>'' then 'D' else '' end ,"
        sSql = sSql & "case when c.KMDM<>'' then 'P' else '' end,"
        ' Parent, level and leaf are derived from code prefixes. For codes 1001 and 100101, row
        ' 100101 gets parent 1001, level 2 and leaf 1, while row 1001 gets an empty parent, level
        ' 1 and leaf 0.
        sSql = sSql & "(SELECT isnull(MAX(KMDM),'') FROM KM{Year} WHERE a.KMDM LIKE KMDM + '%' and a.KMDM>KMDM),"
        sSql = sSql & "(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM KM{Year} WHERE a.KMDM LIKE KMDM + '%' and a.KMDM>KMDM),"
        sSql = sSql & "(SELECT case when count(*)=0 then 1 else 0 end FROM KM{Year} WHERE KMDM LIKE a.KMDM  + '%' and KMDM>a.KMDM)"
        sSql = sSql & " from KM{Year} a"
        sSql = sSql & " left join (select distinct KMDM from DWWLMXZ{Year}) b on a.KMDM=b.KMDM"
        sSql = sSql & " left join (select DISTINCT KMDM from GRWLZZ{Year}) c on a.KMDM=c.KMDM"
        sSql = sSql & " left join ZZ{Year} d on a.KMDM=d.KMDM"
        sSql = sSql & " order by 1"
        ' The {Year} placeholders become the plain year, so for 2015 the tables read are KM2015,
        ' DWWLMXZ2015, GRWLZZ2015 and ZZ2015.
        sSql = Replace(sSql, "{Year}", Format(CurYear), , , CompareMethod.Binary)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' In this branch one query runs per month. The opening balance of month i is NCYE plus the
        ' direction-signed debit minus credit of months 1 to i-1, followed by a 0 and month i's
        ' debit and credit. For i = 3 that is NCYE + s*(JFJE01-DFJE01) + s*(JFJE02-DFJE02), with
        ' JFJE03 and DFJE03 as the movement.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                sSql = "select KMDM"
                sSql = sSql & "," & i
                sSql = sSql & ",convert(decimal(20,2),NCYE)"
                For j As Integer = 1 To i - 1
                    sSql = sSql & "+(case when d.NCJDFX=1 then 1 else -1 end)"
                    sSql = sSql & "*(convert(decimal(20,2),JFJE" & Format(j, "00") & ")"
                    sSql = sSql & "- convert(decimal(20,2),DFJE" & Format(j, "00") & "))"
                Next
                sSql = sSql & ",0"
                sSql = sSql & ",convert(decimal(20,2),JFJE" & Format(i, "00") & ")"
                sSql = sSql & ",convert(decimal(20,2),DFJE" & Format(i, "00") & ")"
                sSql = sSql & " from ZZ" & Format(CurYear, "0000") & " d"
                sSql = sSql & " order by 1,2"

                ' The last argument is False only for the first month and True for every later
                ' one.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            ' The step counter advances once for the whole month loop, not once per month.
            pAvi.xAddStep()
        Else
            ' Opening balances are built from three sources: account totals, unit detail (WLDW)
            ' and person detail (RYDM). The latter two take only rows with QCBZ=1. Each part has
            ' the condition 1=BegPeriod, so rows are returned only when the export starts at month
            ' 1.
            sSql = "select KMDM,"
            sSql = sSql & "'',"
            sSql = sSql & "'',"
            sSql = sSql & "CONVERT(decimal(20,2),NCYE),"
            sSql = sSql & "0 "
            sSql = sSql & "from ZZ{Year} " & vbCrLf
            sSql = sSql & "where 1=" & BegPeriod & vbCrLf
            sSql = sSql & "union all " & vbCrLf
            sSql = sSql & "select KMDM,"
            sSql = sSql & "WLDW,"
            sSql = sSql & "'',"
            sSql = sSql & "CONVERT(VARCHAR(50),JFJE-DFJE),"
            sSql = sSql & "0 "
            sSql = sSql & "from DWWLMXZ{Year} "
            sSql = sSql & "where QCBZ=1 and 1=" & BegPeriod & vbCrLf
            sSql = sSql & "union all " & vbCrLf
            sSql = sSql & "select KMDM,"
            sSql = sSql & "'',"
            sSql = sSql & "convert(varchar(10),RYDM),"
            sSql = sSql & "CONVERT(VARCHAR(50),JFJE-DFJE),"
            sSql = sSql & "0 "
            sSql = sSql & "from GRWLMXZ{Year} "
            sSql = sSql & "where QCBZ=1 and 1=" & BegPeriod
            sSql = sSql & "order by 1"
            sSql = Replace(sSql, "{Year}", Format(CurYear), , , CompareMethod.Binary)

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        bResult = True
        Return bResult
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bResult As Boolean = False

        ' One row per voucher line in the chosen month range. The voucher category name comes from
        ' PZLB through a left join, so lines without a category keep a null name. Rows are sorted
        ' by date, month, category name and voucher number.
        sSql = "select null,"
        sSql = sSql & "PZRQ,"
        sSql = sSql & "YUE,"
        sSql = sSql & "b.MC,"
        sSql = sSql & "PZBH,"
        sSql = sSql & "0,"
        sSql = sSql & "KMDM,"
        sSql = sSql & "WLDW,"
        sSql = sSql & "RYDM,"
        sSql = sSql & "ZY,"
        sSql = sSql & "CONVERT(VARCHAR(50),JFJE),"
        sSql = sSql & "CONVERT(VARCHAR(50),DFJE),"
        sSql = sSql & "0,"
        sSql = sSql & "0,"
        sSql = sSql & "'' "
        sSql = sSql & "from GZPZITEM{Year} a "
        sSql = sSql & "left join PZLB b on a.PZLB=b.DM "
        sSql = sSql & "where a.YUE between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & "order by 2,3,4,5"
        sSql = Replace(sSql, "{Year}", Format(CurYear), , , CompareMethod.Binary)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    ''' <summary>
    ''' Reports whether the given file type is among those selected for export. OnMyTranProc uses it
    ''' to skip unselected steps.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
