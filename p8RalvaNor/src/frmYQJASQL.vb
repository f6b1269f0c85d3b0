' Lists the account-set databases on a SQL Server in a tree and exports the checked ones'
' financial data: periods, subject types and attributes, accounts, general-ledger balances and
' vouchers. OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore, and each node's Tag holds
' an AcctData row. Selecting a node builds m_sConn for that database and reloads its years and
' periods. OnTranProc walks the checked leaves through GetNode, and iniTranPar points the shared
' client at each database before calling the base batch. OnMyTranProc snapshots year and period
' range into fields that the OnTran* steps read, writes the definition file first and then runs
' each permitted step in a fixed order.
Option Explicit On
Public Class frmYQJASQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one client every query
    ''' here uses, so each method sets ConnectionString before CommandText.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As DateTime
    ''' <summary>
    ''' Connection string for the currently selected account database, built in OnLoadTreeItem and
    ''' iniTranPar; OnLoadYear queries through it.
    ''' </summary>
    Dim m_sConn As String = "" 'DBAccess
    ''' <summary>
    ''' Database name taken from column 2 (Database) of the selected AcctData row.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Last AcctData row taken from a node Tag; columns are ZtBh, ZtName, Database, ServerName,
    ''' DBType, DispName in that order.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Copied from mFormInfo and stamped into the DBType column of every listed account.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress object created in OnTranProc; every OnTran* step checks xStoped and calls xAddStep
    ''' on success.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate As String, sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' Year being exported: set from mFormInfo.iBegYear in OnLoadPeriod, then overwritten from
    ''' iCurYear in OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer
    '20120216多期间数据导出
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Result of xSQL_FindDB; element 0 is a DataTable whose first column holds a database name.
    ''' </summary>
    Dim SvAcct As New ArrayList
    '科目排序依据
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter; the period loop in OnTranGLBal uses this field because it declares no
    ''' local of its own.
    ''' </summary>
    Dim i As Integer

#Region "应用程序标准函数"

    ''' <summary>
    ''' The base is called first with Nothing and later with the filled mFormInfo, which allows SQL
    ''' Server only and financial export only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase '20130720
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer} '20120823
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin} '20121027
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        ' OnLoadTree copies this again, so tree rows always carry the current type.
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Returns the default False for any StartPara.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo l1
        Exit Function
l1:
    End Function


    ''' <summary>
    ''' Connects to master, finds the databases that contain VODB, then reads each one's CDCORP
    ''' company row in a single UNION query and returns an AcctData table. Returns Nothing when
    ''' nothing is found or on error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo l1
        Dim i As Integer
        Dim dt As DataTable
        Dim dt1 As DataTable = Nothing
        Dim sConn As String, sSQL As String
        ' Return value starts as Nothing, so every Exit Function path yields Nothing and
        ' OnLoadTree skips building nodes.
        OnLoadAcct = dt1

        ' bolConWithServer chooses the named server in cobServer; otherwise IP, instance and port
        ' make up the address.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "VODB", 0)
        ' i is the number of databases found. It is reused below as the row index of dt1.
        i = CType(SvAcct(0), DataTable).Rows.Count

        dt = New DataTable
        With dt
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With

        If i > 0 Then
            sSQL = ""
            For j As Integer = 0 To i - 1
                If j <> 0 Then
                    sSQL += vbCrLf & " Union All " & vbCrLf
                End If
                ' Each branch emits the database name as a literal, with single quotes doubled;
                ' the bracketed name below doubles ']' instead. For databases A and B this gives
                ' "select distinct 'A', CODE,... FROM [A].dbo. CDCORP Union All select distinct
                ' 'B', ...".
                sSQL += "select distinct '" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(j)(0)), "'", "''") & "', CODE" '20130713
                sSQL += ",CODE+'|'+NAME"
                sSQL += ",SNAME"
                sSQL += " FROM [" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(j)(0)), "]", "]]") & "].dbo. CDCORP"
            Next

            ' Column 1 is the database name, so the combined rows sort by database.
            sSQL += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            dt1 = mFormInfo.MyP8Client.GetDataTable()

            If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无友强锦安财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            ' Mapping: column 0 goes to Database, 1 (CODE) to ZtBh, 2 (CODE|NAME) to DispName and
            ' 3 (SNAME) to ZtName. Rows with a blank database name are skipped.
            For i = 0 To dt1.Rows.Count - 1
                If CommLib.clsComm.xFormat(dt1.Rows(i).Item(0)) <> "" Then '20130115大小写
                    Dim dr As DataRow = dt.NewRow
                    dr("ZtBh") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(1)) '20130713
                    dr("ZtName") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(3))
                    dr("Database") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(0)) '20130713
                    dr("ServerName") = cobServer.Text
                    dr("DBType") = m_DataBaseType
                    dr("DispName") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(2))
                    dt.Rows.Add(dr)
                End If
            Next
            Return dt
        Else
            CommLib.ModPub.MsgBox("无友强锦安财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Exit Function
' Any runtime error shows its text and leaves the return value Nothing.
l1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the user databases from sysdatabases, excluding the named system ones, and keeps only
    ''' those holding a user table named VODB. Unlike OnLoadAcct, the accounts are numbered
    ''' sequentially instead of being read from a company table.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo l1
        Dim dt As DataTable
        Dim dt1 As DataTable = Nothing
        Dim sConn As String, sSQL As String
        Dim dt2 As DataTable = Nothing
        OnLoadAcctMore = dt2
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        '查找所有的帐套 
        sSQL = ""
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' upper() makes the exclusion list case-insensitive.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt1 = mFormInfo.MyP8Client.GetDataTable()

        sSQL = "" '重置sSQL的值

        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无友强锦安财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If


        For i As Integer = 0 To dt1.Rows.Count - 1
            If sSQL <> "" Then
                sSQL += vbCrLf & " union all "
            End If
            ' The name is repeated as n1 to n4, but a branch returns a row only when that
            ' database's sysobjects has a user table VODB. A database without it contributes
            ' nothing.
            sSQL = sSQL & " select '" & Replace(Convert.ToString(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0))), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(Convert.ToString(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0))), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(Convert.ToString(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0))), "'", "''") & "' n3"
            sSQL = sSQL & ",'" & Replace(Convert.ToString(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0))), "'", "''") & "' n4"
            sSQL = sSQL & " from [" & Replace(Convert.ToString(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0))), "]", "]]") & "].dbo.sysobjects "
            sSQL += " where upper(name) like 'VODB' and type ='U'"
        Next
        ' The empty check guards the ORDER BY. dt1 is already known to be non-empty at this point.
        If sSQL <> "" Then
            sSQL += " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt2 = mFormInfo.MyP8Client.GetDataTable()

        dt = New DataTable
        With dt
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With

        If IsNothing(dt2) OrElse dt2.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无友强锦安财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To dt2.Rows.Count - 1
            If CommLib.clsComm.xFormat(dt2.Rows(i).Item(0)) <> "" Then
                Dim dr As DataRow = dt.NewRow
                ' ZtBh is the 1-based row position in three digits: i = 0 gives "001" and DispName
                ' "001|dbname". Skipped blank rows leave gaps in the numbering.
                dr("ZtBh") = Format(i + 1, "000")
                dr("ZtName") = CommLib.clsComm.xFormat(dt2.Rows(i).Item(0))
                dr("Database") = CommLib.clsComm.xFormat(dt2.Rows(i)(0))
                dr("ServerName") = cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(dt2.Rows(i)(0))
                dt.Rows.Add(dr)
            End If
        Next

        ' Returning here keeps the error message below for real errors only.
        Return dt
l1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Both arguments are ignored. It reads the distinct years of VO_DATE in the selected
    ''' database's VODB through m_sConn and passes the first and last to the base. An empty result
    ''' shows a message and passes 0, 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo l1

        Dim iBegYear As Integer, iEndYear1 As Integer
        Dim sSQL As String = ""
        sSQL = "SELECT distinct "
        sSQL += " YEAR(VO_DATE)"
        sSQL += " FROM VODB "
        sSQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The query sorts ascending, so row 0 is the earliest year and the last row is the
            ' latest; years Y1, Y2, Y3 give the range Y1 to Y3.
            iBegYear = CInt(dt.Rows(0)(0))
            iEndYear1 = CInt(dt.Rows(dt.Rows.Count - 1)(0))
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function
l1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' arrPeriod is ignored: months 1 to 12 are always offered, and CurYear is taken from
    ''' mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo l1
        Call MyBase.OnLoadPeriod(Nothing)
        Dim dt As DataTable = Nothing
        Dim arrTemp As New ArrayList

        CurYear = mFormInfo.iBegYear
        '20120216多期间导出
        iBegPeriod = 1
        iEndPeriod = 12

        For i As Integer = iBegPeriod To iEndPeriod
            arrTemp.Add(i)
        Next

        MyBase.OnLoadPeriod(arrTemp)

        Exit Function
l1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo l1

        ' Rebuilds the tree from scratch; which loader runs depends on m_eLoadType.
        m_DataBaseType = mFormInfo.eDataBaseType '20120227
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)
        Dim dt1 As DataTable = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            dt1 = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            dt1 = OnLoadAcctMore()
        End If
        ' Nothing means the load failed, found nothing or the load type matched neither branch;
        ' the tree then stays empty.
        If IsNothing(dt1) Then Exit Sub
        For i As Integer = 0 To dt1.Rows.Count - 1
            ' Column 5 is DispName. The whole row is kept in Tag for OnLoadTreeItem and GetNode.
            Dim tTreeNode As TreeNode = TVItems.Nodes.Add(dt1.Rows(i)(5))
            tTreeNode.Tag = dt1.Rows(i)
        Next
        TVItems.ExpandAll()
        ' The first account is selected automatically after loading.
        Call OnSelectFristAcct(TVItems)
        Exit Sub
l1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    '单击二级节点触发此事件
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sDBType As String = ""
        '账套名称是放在Tag中的

        If e.Tag.GetType Is GetType(DataRow) Then
            ' Only DataRow-tagged nodes react. Column 2 gives the database and column 1 (ZtName)
            ' fills txtCustName.
            vAcct = CType(e.Tag, DataRow)
            mDBName = CStr(vAcct(2))
            Me.txtCustName.Text = CStr(vAcct(1))
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' m_sConn must be set first because OnLoadYear queries through it; periods are
            ' reloaded after the years.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing) '20120216
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk. Each checked leaf tagged with a DataRow is transferred in tree order, and
    ''' every other node is recursed into. e is late-bound so both the TreeView and a TreeNode can
    ''' be passed, since each exposes Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tNode As TreeNode
        For Each tNode In e.Nodes
            If tNode.Checked AndAlso tNode.Nodes.Count = 0 AndAlso tNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tNode) '账套传输的 标准化方法
            Else
                Call GetNode(tNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account for transfer. sCompanyName is the trimmed text after '|', so
    ''' "001|dbname" gives "dbname"; text without '|' is used whole, trimmed.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = CStr(vAcct(2))
        '20121010
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1)) '20121018
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The connection is switched to this account's database before the base batch runs, so the
        ' export queries read that database.
        MyBase.OnTranBatch() '要保留此方法，在其中可以进行总的帐套信息验证
    End Function

    '当TranBatch命令触发后，触发此函数，真正进行帐套数据的传输
    Public Overrides Function OnTranProc() As Boolean
        ' Validates input, creates a one-bar progress sized by clsProStep, transfers every checked
        ' account, then reports batch completion to the base.
        If Not MyBase.OnCheckInput() Then Exit Function ''帐套信息有效性检查

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        ' Shared with mFormInfo so the base works on the same progress object.
        mFormInfo.TranPgr = pAvi

        With New p8Form.clsProStep(Me)
            pAvi.xSetProgressStep(.OnGetSetp(), 0)
        End With

        Call GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''开始进行数据传输
    Public Overrides Function OnMyTranProc() As Boolean
        ' Runs one account's export. Any failed or stopped step exits with the default False, and
        ' only a full pass returns True.
        Dim bolReturn As Boolean = False

        '取消CollectStep以实现标准化流程 20110811

        m_dbArr = Nothing
        ' Snapshots the base selections into the fields that the OnTran* steps read.
        CurYear = iCurYear
        '20120216多期间数据导出
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        '20121002
        sExportPath = sTmpExportPath
        '20121016 没有定义导出目的地 跳出
        iExportInfo = mArrExportInfo

        bolReturn = False

        pAvi.xSetTipText("正在创建主文件...")
        '20130812 传入基础资料
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, , , , , "") Then Exit Function
        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Fixed order: periods, subject types, subject attributes, accounts, balances,
            ' vouchers. A step is skipped when CheckExportFile disallows it.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '科目类别
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '科目属性

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '总帐余额表
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '总帐凭证表
        End If
        ' Reached only when every permitted step succeeded.
        mExportClass.OnExportOK() '20121226

        Return True
    End Function

    '获取会计期间
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '分行类别 凭证类别大类(103) 科目类型(109)
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        ' Reset before the later steps that receive iMaxProjectCount. This export and the next
        ' pass an empty query string.
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '凭证类别(102) 科目属性(108)
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '传输科目信息
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False

        ' The union combines parent rows, grouped by the first 5 characters of item_cd with max
        ' name and direction, with every detail item (item_NA2 unless empty, else item_NA1).
        ' Output columns: code, name, first character as category, direction (D = 1, C = -1,
        ' otherwise 0) and 0. Ordering by code puts a parent ahead of its longer children.
        sSQL = " SELECT A.kmdm ,A.kmmc,left(A.kmdm,1),case when A.CD='D' then 1  WHEN A.CD='C' THEN -1 else 0 end,0 "
        sSQL += "  from ( "
        sSQL += "  select left(item_cd,5) kmdm,max(item_NA1) kmmc ,MAX(CD) AS CD  "
        sSQL += "    from CDITEM group by left(item_cd,5) "
        sSQL += "  union all "
        sSQL += "  select item_cd,case when item_NA2='' then item_na1 else item_na2 end ,CD "
        sSQL += "  from CDITEM ) A  "
        sSQL += "  order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    '传输总帐余额表
    Private Function OnTranGLBal() As Boolean
        Dim SSQL As String = ""
        OnTranGLBal = False
        '总帐科目余额表  在YQJA V7.0改成新的才有月平均余额字段
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then '20130830 大小写
            For i = BegPeriod To EndPeriod '20120216
                ' For period i, the first half takes the signed balance from ACCDB at DAT = year +
                ' (i-1) as the opening balance. The second half takes the debit and credit totals
                ' and quantities at DAT = year + i. With year Y and i = 3, the opening comes from
                ' 'Y02' and the movements from 'Y03'; i = 1 reads its opening from 'Y00'. The
                ' outer GROUP BY merges both halves per account.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL += " FROM ( "
                sSQL += " select A.ITEM_CD as KMDM,"
                sSQL += i & " AS QJ "
                sSQL += ", SUM(A.LSUM)*MAX((CASE WHEN B.CD='D' THEN 1 WHEN B.CD='C' THEN -1 ELSE 0 END )) AS QCYE  "
                sSQL += ", SUM(A.LAMOUNT)*MAX((CASE WHEN B.CD='D' THEN 1 WHEN B.CD='C' THEN -1 ELSE 0 END )) AS QCSL "
                sSQL += ", 0  AS JFLJJE "
                sSQL += ", 0  AS DFLJJE "
                sSQL += ", 0 AS JFLJSL "
                sSQL += ", 0 AS DFLJSL "
                sSQL += " from ACCDB A, CDITEM B"
                sSQL += " where A.ITEM_CD=B.ITEM_CD AND  A.DAT ='" & Format(CurYear, "0000") & Format(i - 1, "00") & "'"
                sSQL += " group by A.ITEM_CD "
                sSQL += " UNION ALL "
                sSQL += " select A.ITEM_CD as KMDM,"
                sSQL += i & " AS QJ "
                sSQL += ", 0 AS QCYE  "
                sSQL += ", 0 AS QCSL "
                sSQL += ", SUM(A.LDSUM)  AS JFLJJE "
                sSQL += ", SUM(A.LCSUM)  AS DFLJJE "
                sSQL += ", SUM(A.LDAMOUNT) AS JFLJSL "
                sSQL += ", SUM(A.LCAMOUNT) AS DFLJSL "
                sSQL += " from ACCDB A, CDITEM B"
                sSQL += " where A.ITEM_CD=B.ITEM_CD AND  A.DAT ='" & Format(CurYear, "0000") & Format(i, "00") & "'"
                sSQL += " group by A.ITEM_CD "
                sSQL += " )V "
                sSQL += " GROUP BY V.KMDM"
                sSQL += " order by 1,2"
                ' Passes i > BegPeriod, so only the first period's call gets False.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Only the opening balance at DAT = year + '00' is exported, signed by direction, with
            ' a constant 0 column.
            sSQL = " select A.ITEM_CD, SUM(A.lsum)*MAX((CASE WHEN B.CD='D' THEN 1 WHEN B.CD='C' THEN -1 ELSE 0 END )),0 "
            sSQL += " from ACCDB A, CDITEM B"
            sSQL += " where A.ITEM_CD=B.ITEM_CD AND  A.DAT ='" & Format(CurYear, "0000") & "00' group by A.ITEM_CD "
            sSQL += " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    '传输总的凭证表
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = ""
        ' Each VODB line becomes one voucher row: the date, its month, VO_NO, ITEM_CD and the
        ' note, with VO_SUM as debit when VO_C_D is D or as credit when it is C. Other columns are
        ' fixed null, '' or 0.
        sSQL = " select  null"
        sSQL += " , VO_DATE,MONTH(VO_DATE),'',VO_NO,0,ITEM_CD,VO_NOTE "
        sSQL += " , case when VO_C_D='D' then VO_SUM else 0 end,case when VO_C_D='C' then VO_SUM else 0 end,0,0,0 "
        sSQL += " from VODB "
        ' Months BegPeriod to EndPeriod of CurYear, inclusive at both ends.
        sSQL += " where year(VO_DATE)=" & CurYear & " and month(VO_DATE) between " & BegPeriod & " and " & EndPeriod '20120216
        sSQL += " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '检查是否允许导出该文件
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the enum's numeric value, converted by Val, is contained in
        ' mArrExportFileType.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region

End Class
