' Exports financial data from an Access .mdb accounting file into the framework's export files.
' OnP8Start fixes the source as a local Access file. OnLoadTree lists the file's account sets in
' the tree, and selecting a node rebuilds the connection and loads the year range and periods
' 1–12. OnTranProc walks the checked nodes through GetNode and iniTranPar, which point the shared
' client at each account set and call the base batch routine. OnMyTranProc writes the define file
' and then each selected category in a fixed order. The fields m_sConn, vAcct and sCompanyName are
' shared state, so a connection must be set up before any query or export runs.
Imports CommLib
Imports p8Form
Imports System.IO

Public Class JinBuAccountExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query in this
    ''' class, using whatever connection string was last assigned.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' A row of the AcctData table taken from a tree node's Tag: Item(1) is ZtName and Item(2) is
    ''' Database, which holds the .mdb path.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount, lDays As Integer
    ''' <summary>
    ''' These start from the shared values when the form is built and are refreshed from them in
    ''' OnMyTranProc before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and then passed as the count argument to later exports;
    ''' nothing in this class raises it.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    Private m_sConn As String
    Private SvAcct As New ArrayList
    Private mServer As String
    Private mUID As String
    Private mPWD As String
    Public Sub New()
        MyBase.New
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        ' The base is first started with Nothing and then started again with these filled-in
        ' settings, so the settings must be complete before the second call.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "金簿财务数据文件(*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Dim vArr As New ArrayList
        Return vArr
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo exit_function
        Exit Function
exit_function:
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is missing or holds no account sets; otherwise it returns one
    ''' row per account set whose number is not empty. Query columns are 0 = number, 1 =
    ''' "number|name" and 2 = name, so number 001 with name A displays as "001|A".
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vRet As DataTable = Nothing
        If IO.File.Exists(sFile) = False Then Exit Function
        Dim vDataTable As New DataTable
        vDataTable.TableName = "AcctData"
        vDataTable.Columns.Add("ZtBh")
        vDataTable.Columns.Add("ZtName")
        vDataTable.Columns.Add("Database")
        vDataTable.Columns.Add("ServerName")
        vDataTable.Columns.Add("DBType")
        vDataTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vDataTable.Columns.Add("DispName")

        ' This connection targets the chosen file, using the server, user and password typed on
        ' the form.
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSql As String = "select 账套编号,账套编号+'|'+账套名称,账套名称,账套名称 from system基础信息表"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vDt As New DataTable
        vDt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            GoTo exit_Function
        End If
        For i As Integer = 0 To vDt.Rows.Count - 1
            If clsComm.xFormat(vDt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then

                Dim vR As DataRow
                vR = vDataTable.NewRow
                vR("ZtBh") = clsComm.xFormat(vDt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                vR("ZtName") = clsComm.xFormat(vDt.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
                ' The file path is stored as Database, so later connections built from
                ' vAcct.Item(2) reopen the same file.
                vR("Database") = sFile
                vR("ServerName") = cobServer.Text
                vR("DBType") = m_DataBaseType
                vR("DispName") = clsComm.xFormat(vDt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                vDataTable.Rows.Add(vR)
            End If
        Next
        vRet = vDataTable
exit_Function:
        Return vRet
    End Function
    ''' <summary>
    ''' Calls the base with 0,0 to clear the year range, then with the min and max 当前年度. If no row
    ''' comes back, iMin stays 0 and the year-missing message ends the call. Runtime errors drop to
    ''' ProErr and show their description.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ProErr
        Dim sSql As String = ""
        sCompanyName = vAcct.Item(1)
        sSql = "select min(当前年度),max(当前年度) from system基础信息表"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vDt As DataTable = mFormInfo.MyP8Client.GetDataTable
        Dim iMin, iMax As Integer
        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then
            MsgBox("财务软件可用年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' An aggregate with no GROUP BY yields a single row, so row 0 carries both the min and
            ' the max.
            iMin = vDt.Rows(0)(0)
            iMax = vDt.Rows(vDt.Rows.Count - 1)(1)
        End If
        If iMin <= 0 Then MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "") : Exit Function
        MyBase.OnLoadYear(iMin, iMax)
        Exit Function
ProErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The argument is ignored: months 1 to 12 are always offered. The shared iBegPeriod and
    ''' iEndPeriod are set to 1 and 12, and CurYear is set from the start year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ProErr

        MyBase.OnLoadPeriod(Nothing)
        Dim vPeriod As DataTable = Nothing
        Dim vArrPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        For i As Integer = iBegPeriod To iEndPeriod
            vArrPeriod.Add(i)
        Next

        MyBase.OnLoadPeriod(vArrPeriod)
        Exit Function
ProErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Clears the tree and adds one root node per account set, tagged with its DataRow, then
    ''' selects the first account so its years and periods load.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        '读取数据库信息，账套信息
        On Error GoTo ProErr
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim vDt As DataTable = Nothing
        m_sFile = sFile
        vDt = OnLoadDataFile(sFile)
        If IsNothing(vDt) Then Exit Sub
        Dim CurNode As TreeNode
        For i As Integer = 0 To vDt.Rows.Count - 1
            ' Column 5 is DispName, the "number|name" text.
            CurNode = TVItems.Nodes.Add(vDt.Rows(i)(5))
            CurNode.Tag = vDt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ProErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The connection uses either the saved account
    ''' server settings or the IP, instance and port boxes, chosen by bolConWithServer. Years and
    ''' periods are then reloaded for that account.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Depth-first walk that accepts a TreeView or a TreeNode, since both expose Nodes. A checked
    ''' node with no children and a DataRow tag is exported; every other node is searched further,
    ''' so checked nodes that have children are never exported themselves.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each fd As TreeNode In e.Nodes
            If fd.Checked = True AndAlso fd.Nodes.Count = 0 _
                AndAlso fd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(fd)
            Else
                GetNode(fd)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets the shared account, company name and connection for one account set before running the
    ''' base batch, so the batch always works on this node's file.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        ' Keeps the text after the first "|": "001|A" gives "A". Any text after a second "|" is
        ' dropped.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates input, sets up the two-bar progress display and its step count, exports every
    ''' checked account, then reports that the batch is finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        GetNode(TVItems)

        OnTranBatchOK()
        Exit Function
    End Function
    ''' <summary>
    ''' Returns False when the define file fails or when any category fails; the Exit Function paths
    ''' leave the default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRet As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '导出数据文件
        '创建主文件
        bolRet = False
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then GoTo exit_function
        pAvi.xAddStep()
        '*******************************************************************
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If

            ' Project types run before projects because OnTranProjectType resets iMaxProjectCount,
            ' which the later exports pass on.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        '*******************************************************************
        mExportClass.OnExportOK()
        bolRet = True
exit_function:
        Return bolRet
    End Function
    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. If the progress dialog reports a stop, it
    ''' returns False without adding a step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then GoTo exit_function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
exit_function:
        Return bolRet
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        iMaxProjectCount = 0
        sSql = ""
        ' An empty query with a count of 1 is passed for project types.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then GoTo exit_function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
exit_function:
        Return bolRet
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        sSql = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then GoTo exit_function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
exit_function:
        Return bolRet
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim sTmp As String = ""
        Dim bolRet As Boolean = False

        ' Columns are code, name, first character of the code as class, +1 for a debit direction
        ' or -1 otherwise, and 0. Account 1001 with 借 gives "1" and 1.
        sSql = "select facctid"
        sSql += " ,facctname"
        sSql += " ,left(facctid,1)"
        sSql += " ,iif(FDC='借',1,-1)"
        sSql += " ,0 "
        sSql += " from account"
        sSql += " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then GoTo exit_function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
exit_function:
        Return bolRet
    End Function

    ''' <summary>
    ''' Chooses between two sources with OnIsZZGLBal. The first builds one query per month; the
    ''' second reads opening balances for BegPeriod only.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        Dim bolRet As Boolean = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod

                ' Each month merges opening amounts from ID0000_YE with debit and credit sums from
                ' ID0000_PZGL_D, one row per KMDM. MAX(V.QJ) is simply the month, because both
                ' halves carry the constant i.
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql += " FROM ( "
                sSql += " select KMDM as KMDM,"
                sSql += i & " AS QJ "
                sSql += ", YC_J AS QCYE "
                sSql += ", YC_S AS QCSL "
                sSql += ", 0 AS JFLJJE "
                sSql += ", 0 AS DFLJJE "
                sSql += ", 0 AS JFLJSL "
                sSql += ", 0 AS DFLJSL "
                sSql += " from ID0000_YE "
                sSql += " where KJN=" & CurYear
                sSql += " and KJY=" & i
                sSql += " UNION ALL "
                sSql += " select KMDM as KMDM,"
                sSql += i & " AS QJ "
                sSql += ", 0 AS QCYE "
                sSql += ", 0 AS QCSL "
                ' A false JDBZ counts as debit and a true one as credit: JE 100 with JDBZ false
                ' adds 100 to JFLJJE.
                sSql += ", sum(iif(JDBZ,0,JE)) AS JFLJJE "
                sSql += ", sum(iif(JDBZ,JE,0)) AS DFLJJE "
                sSql += ", sum(iif(JDBZ,0,SL)) AS JFLJSL "
                sSql += ", sum(iif(JDBZ,SL,0)) AS DFLJSL "
                sSql += " from ID0000_PZGL_D  "
                sSql += " where KJN=" & CurYear & " and KJY = " & i
                sSql += " group by KMDM "
                sSql += " )V "
                sSql += " GROUP BY V.KMDM"
                sSql += " order by 1,2"
                ' The flag is False only for the first month and True for every later month; a
                ' stop exits before the step is added.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") = False Then GoTo exit_function
                If pAvi.xStoped Then GoTo exit_function
            Next
            pAvi.xAddStep()
        Else
            ' The sign is the product of the opening direction and the account direction. An
            ' opening of 500 on the credit side of a debit account gives -500; matching directions
            ' keep the value positive.
            sSql = "select 科目编码"
            sSql += " ,期初本币*iif(期初方向='借',1,-1)*(iif(方向='借',1,-1))"
            sSql += " ,期初数量 "
            sSql += " from 科目总账 "
            sSql += " where 会计期间=" & BegPeriod & " "
            sSql += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then GoTo exit_function
            If pAvi.xStoped Then GoTo exit_function
            pAvi.xAddStep()
        End If
        bolRet = True
exit_function:
        Return bolRet
    End Function
    ''' <summary>
    ''' Builds one query over every month's 月分录表 joined to its 月凭证表 on 顺序号. Periods 1 to 3 use
    ''' tables 1 to 3, joined by two union alls. The left join keeps entry lines with no matching
    ''' voucher header, leaving the header columns null.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        sSql = ""

        For i As Integer = BegPeriod To EndPeriod
            If i > BegPeriod Then
                ' UNION ALL keeps rows that are identical in every column, across months as well as
                ' within one.
                sSql += vbCr & " union all " & vbCr
            End If
            sSql += "select null,ta.日期,cint(ta.会计期间),ta.凭证字"
            sSql += " ,cint(ta.凭证号),ta.附件"
            sSql += " ,tb.科目编码,tb.摘要"
            sSql += " ,tb.借方金额,tb.贷方金额"
            sSql += " ,0,0"
            sSql += " ,ta.制单"
            sSql += " from " & i & "月分录表 tb"
            sSql += " left join " & i & "月凭证表 ta on ta.顺序号=tb.顺序号"
        Next
        ' Sorts by period, voucher word, voucher number and then date, using positions in the
        ' select list.
        sSql += vbCr & " order by 3, 4, 5, 2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then GoTo exit_function
        If pAvi.xStoped Then GoTo exit_function
        pAvi.xAddStep()
        bolRet = True
exit_function:
        Return bolRet
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type appears in the selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns ZTMC from the first row of backupzt through the current m_sConn, or an empty string
    ''' when no row comes back.
    ''' </summary>
    Private Function OnGetOption() As String
        Dim sRet As String = ""

        Dim sSql As String = "Select ZTMC from backupzt"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vDt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then GoTo exit_function
        sRet = clsComm.xFormat(vDt.Rows(0)(0), clsComm.iDataFormat.iString, Nothing, 0)

exit_function:
        Return sRet
    End Function

End Class
