' Lists the account databases found on a SQL Server as a tree and exports the chosen accounts'
' periods, project types, projects, accounts, opening balances and vouchers through the shared
' export class. OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore. Each of those queries
' master for user databases, keeps the ones that hold a ReportInfo table, and shapes the result
' into an AcctData table whose rows become node tags. Selecting a node, or exporting a checked one
' through OnTranProc or iniTranPar, points m_sConn and the shared client at that account's
' database before the next step runs. OnMyTranProc writes the define file and then runs the
' selected export steps in a fixed order. The connection string, the current account row and the
' year and period range are form fields shared by all of these, so each must be set before the
' step that reads it.
Imports CommLib
Imports p8Form.clsForm.eOptionColl
Imports p8Form.clsForm

Public Class frmHYCSSQL : Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Describes this form to the base class in OnP8Start and carries the shared client MyP8Client;
    ''' every query here sets its ConnectionString and CommandText before calling GetDataTable.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table for the account in use. Its columns are read by position: 2 is the
    ''' database name and 6 the unit name.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    '凭证期间数
    Dim lPeriodCount As Integer
    '凭证日期
    Dim lDays As Integer
    ''' <summary>
    ''' Year and period range for the export. They are seeded from the shared values when the form
    ''' is built and read from them again at the start of OnMyTranProc, while OnLoadPeriod
    ''' overwrites CurYear with the base form's start year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    '本工程导入的科目信息
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed as the count argument to the account export,
    ''' the single-query opening-balance export and the voucher export.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    '导出指标
    Private vItem As DataTable
    Dim sItemValue As String

    ''' <summary>
    ''' Connection string to the selected account's database, built from the login fields and the
    ''' database name. OnLoadYear, OnLoadPeriod and OnTranGLBal read it, so OnLoadTreeItem,
    ''' iniTranPar or OnTranProc must set it first.
    ''' </summary>
    Dim m_sConn As String
    Dim mDBName As String = ""

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start-up runs once with Nothing, and then again with mFormInfo after the
        ' collect type, the export kind (financial only) and the database type (SQL Server only)
        ' are filled in.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return (New ArrayList)
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' The function returns False on both the normal path and the handler path, because the
        ' handler falls through to the default value.
        On Error GoTo errHand
        Return False
errHand:
    End Function
    ''' <summary>
    ''' Builds AcctData with one row for each distinct number and report name pair in the ReportInfo
    ''' table of each user database. It runs three queries through master: the database names, then
    ''' which of them hold ReportInfo, then the report rows. It shows a message and ends early if
    ''' any of the three yields no rows.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo errHand
        Dim tb As DataTable = Nothing
        Dim tbInfo As DataTable = Nothing
        Dim tbreport As DataTable = Nothing


        ' The return value is fixed to Nothing here, before tb is loaded, so every Exit Function
        ' below and the error handler return Nothing; OnLoadTree then leaves the tree empty.
        OnLoadAcctMore = tb
        Dim strSQL As String
        Dim tmpConn As String

        ' bolConWithServer selects a connection by the server name in cobServer, or by IP,
        ' instance and port. Every connection string in this form makes the same choice.
        If bolConWithServer = True Then
            tmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            tmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        strSQL = ""
        strSQL = " Select name "
        strSQL = strSQL & " from sysdatabases "
        ' The names are compared in upper case, so system and sample databases are excluded
        ' whatever their case.
        strSQL = strSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        strSQL = strSQL & " Order by name "
        '
        mFormInfo.MyP8Client.ConnectionString = tmpConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tbInfo = mFormInfo.MyP8Client.GetDataTable
        strSQL = ""
        If IsNothing(tbInfo) OrElse tbInfo.Rows.Count = 0 Then
            MsgBox("无恒源财税软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' One SELECT per database, joined by UNION ALL, returns that database's name when its
        ' sysobjects holds a user table named REPORTINFO. The name is quoted twice: as a string
        ' literal with each ' doubled, and as a bracketed identifier with each ] doubled, so A]B
        ' becomes [A]]B].
        For i As Integer = 0 To tbInfo.Rows.Count - 1
            If strSQL <> "" Then strSQL = strSQL & " Union All "
            strSQL = strSQL & " select '" & Replace(clsComm.xFormat(tbInfo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            strSQL = strSQL & " from [" & Replace(clsComm.xFormat(tbInfo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            strSQL = strSQL & " where upper(name) ='REPORTINFO' and type ='U'"
        Next
        '
        mFormInfo.MyP8Client.ConnectionString = tmpConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tbreport = mFormInfo.MyP8Client.GetDataTable
        strSQL = ""
        If IsNothing(tbreport) OrElse tbreport.Rows.Count = 0 Then
            MsgBox("无恒源财税软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Result columns are 0 for the database name, 1 for 序号, and 2 and 3 for 报表名称 twice.
        ' DISTINCT removes repeats within one database only, UNION ALL keeps repeats across
        ' databases, and the whole result is ordered by database name.
        For i As Integer = 0 To tbreport.Rows.Count - 1
            '
            If strSQL <> "" Then strSQL = strSQL & vbCrLf & " Union All " & vbCrLf
            strSQL = strSQL & " select distinct '" & Replace(clsComm.xFormat(tbreport.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "',序号 "
            strSQL = strSQL & ",[报表名称]"
            strSQL = strSQL & ",[报表名称]"
            strSQL = strSQL & " from [" & Replace(clsComm.xFormat(tbreport.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.[ReportInfo] "
        Next
        If strSQL <> "" Then
            strSQL = strSQL & " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = tmpConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tb = mFormInfo.MyP8Client.GetDataTable

        ' Keep this column order, because OnLoadTree reads index 5 (DispName) and the export code
        ' reads index 2 (Database) and 6 (DWMC).
        Dim tbAcct As New DataTable
        tbAcct.TableName = "AcctData"
        tbAcct.Columns.Add("ZtBh")      '帐套编号
        tbAcct.Columns.Add("ZtName")    '帐套名称
        tbAcct.Columns.Add("Database")  '数据库名
        tbAcct.Columns.Add("ServerName") ' 服务器名
        tbAcct.Columns.Add("DBType")     ' 数据库类型
        tbAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tbAcct.Columns.Add("DispName") '显示名称
        tbAcct.Columns.Add("DWMC")       ' 单位名称

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("无恒源财税软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Rows with an empty database name are skipped. For example, 序号 1 with report name Balance
        ' gives ZtBh "1", ZtName "Balance" and DispName "1|Balance".
        For i As Integer = 0 To tb.Rows.Count - 1
            If (clsComm.xFormat(tb.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) = "") Then
                Continue For
            End If
            Dim dr As DataRow
            dr = tbAcct.NewRow
            dr("ZtBh") = clsComm.xFormat(tb.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ZtName") = clsComm.xFormat(tb.Rows(i)(3), clsComm.iDataFormat.iString, Nothing, 0)
            dr("Database") = clsComm.xFormat(tb.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ServerName") = cobServer.Text
            dr("DBType") = m_DataBaseType
            dr("DispName") = (clsComm.xFormat(tb.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(tb.Rows(i)(3), clsComm.iDataFormat.iString, Nothing, 0))
            dr("DWMC") = clsComm.xFormat(tb.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
            tbAcct.Rows.Add(dr)
        Next
        Return tbAcct
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Runs the same scan but stops after the second query. It returns one row per user database
    ''' that holds ReportInfo, and that database's name fills ZtName, Database and DWMC.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo errHand
        Dim tb As DataTable = Nothing
        Dim tbInfo As DataTable = Nothing
        Dim tbreport As DataTable = Nothing


        OnLoadAcct = tb
        Dim strSQL As String
        Dim tmpConn As String

        If bolConWithServer = True Then
            tmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            tmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        strSQL = ""
        strSQL = " Select name "
        strSQL = strSQL & " from sysdatabases "
        strSQL = strSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        strSQL = strSQL & " Order by name "
        '
        mFormInfo.MyP8Client.ConnectionString = tmpConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tbInfo = mFormInfo.MyP8Client.GetDataTable
        strSQL = ""
        If IsNothing(tbInfo) OrElse tbInfo.Rows.Count = 0 Then
            MsgBox("无恒源财税软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To tbInfo.Rows.Count - 1
            If strSQL <> "" Then strSQL = strSQL & " Union All "
            ' i + 1 counts the position among all listed user databases, not among those that pass
            ' the check, so numbers can skip. With three databases where only the second has the
            ' table, the one row gets ZtBh "2".
            strSQL = strSQL & " select '" & (i + 1) & "','" & Replace(clsComm.xFormat(tbInfo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            strSQL = strSQL & " from [" & Replace(clsComm.xFormat(tbInfo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            strSQL = strSQL & " where upper(name) ='REPORTINFO' and type ='U'"
        Next
        '
        mFormInfo.MyP8Client.ConnectionString = tmpConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tbreport = mFormInfo.MyP8Client.GetDataTable
        strSQL = ""
        Dim tbAcct As New DataTable
        tbAcct.TableName = "AcctData"
        tbAcct.Columns.Add("ZtBh")      '帐套编号
        tbAcct.Columns.Add("ZtName")    '帐套名称
        tbAcct.Columns.Add("Database")  '数据库名
        tbAcct.Columns.Add("ServerName") ' 服务器名
        tbAcct.Columns.Add("DBType")     ' 数据库类型
        tbAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tbAcct.Columns.Add("DispName") '显示名称
        tbAcct.Columns.Add("DWMC")       ' 单位名称

        If IsNothing(tbreport) OrElse tbreport.Rows.Count = 0 Then
            MsgBox("无恒源财税软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Here tbreport column 0 is that position number and column 1 is the database name.
        For i As Integer = 0 To tbreport.Rows.Count - 1
            If (clsComm.xFormat(tbreport.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) = "") Then
                Continue For
            End If
            Dim dr As DataRow
            dr = tbAcct.NewRow
            dr("ZtBh") = clsComm.xFormat(tbreport.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ZtName") = clsComm.xFormat(tbreport.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("Database") = clsComm.xFormat(tbreport.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ServerName") = cobServer.Text
            dr("DBType") = m_DataBaseType
            dr("DispName") = (clsComm.xFormat(tbreport.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(tbreport.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0))
            dr("DWMC") = clsComm.xFormat(tbreport.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            tbAcct.Rows.Add(dr)
        Next
        Return tbAcct
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#Region "创建目录树"
    ''' <summary>
    ''' Reads the range of 会计年度 from AccountPeriod in the database named by m_sConn. The base form
    ''' is first reset with 0 and 0, then given the first and last values of the ascending list. If
    ''' that list is empty, both stay 0 after the message.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMaxYear, iMinYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo errHand
        Dim sql As String = ""
  
        sql = "Select distinct [会计年度]"
        sql &= " from [AccountPeriod]"
        sql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim tb As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMinYear = tb.Rows(0).Item(0)
            iMaxYear = tb.Rows(tb.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Collects the 会计期间 values found in AccountPeriod for the base form's start year, which also
    ''' becomes CurYear. If none are found, the base form receives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrHaveAccount As New ArrayList
        Dim sql As String = ""
        Dim dBalBegin As Long = 0, dBalEnd As Long = 0
        CurYear = mFormInfo.iBegYear
        sql = "SELECT distinct [会计期间]"
        sql &= " FROM [AccountPeriod] where [会计年度]=" & CurYear
        sql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim tb As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To tb.Rows.Count - 1
                arrHaveAccount.Add(tb.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrHaveAccount)

    End Function
    ''' <summary>
    ''' Rebuilds the tree. Load type Acct picks the per-database list; any other type picks the
    ''' per-report list. Each node shows DispName and keeps its AcctData row in Tag, which
    ''' OnLoadTreeItem, GetNode and OnTranProc read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo errHand
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tbAcct As DataTable = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            tbAcct = OnLoadAcct()
        Else
            tbAcct = OnLoadAcctMore()
        End If
        If IsNothing(tbAcct) Then Exit Sub
        For i As Integer = 0 To tbAcct.Rows.Count - 1
            Dim tmpNode As TreeNode
            tmpNode = TVItems.Nodes.Add(tbAcct.Rows(i)(5))
            tmpNode.Tag = tbAcct.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sCust As String = ""
        ' Only nodes tagged with a DataRow are handled. The customer name shows the unit name, or
        ' the node text when the unit name is empty.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If vAcct(6) <> "" Then
                txtCustName.Text = vAcct(6)
            Else
                txtCustName.Text = e.Text
            End If
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' m_sConn is set before OnLoadYear and OnLoadPeriod because both query the selected
            ' database through it.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
        Exit Sub
    End Sub
#End Region

#Region "数据转换"
    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf tagged with a DataRow starts a full export
    ''' through iniTranPar, and every other node is searched recursively. The result is set to True
    ''' only by a match among e's own child nodes.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                Dim lpro As TreeNode = node
                GetNode = True
                iniTranPar(lpro)
            Else

                GetNode(node)
            End If
        Next

    End Function
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the trimmed text after the first "|", so "2|Sales" gives "Sales".
        ' Text without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()

    End Function
    ''' <summary>
    ''' Returns early when OnCheckInput fails. One progress bar, with its step count from
    ''' clsProStep, is shared through pAvi and mFormInfo.TranPgr by every export step. Only
    ''' top-level nodes are scanned, which matches the flat tree that OnLoadTree builds.
    ''' OnTranBatchOK runs once after all checked accounts.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mStep.OnGetSetp, 0)
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' The company name comes from the unit name, or from the node text when the unit
                ' name is empty, as in OnLoadTreeItem.
                If vAcct(6) <> "" Then
                    sCompanyName = vAcct(6)
                    txtCustName.Text = sCompanyName
                Else
                    sCompanyName = TVItems.Nodes(i).Text
                    txtCustName.Text = sCompanyName
                End If

                ' As in OnLoadTreeItem and iniTranPar, bolConWithServer chooses the server name or
                ' the IP, instance and port.
                If bolConWithServer = True Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Returns True only after every selected step and OnExportOK have run. Any jump to
    ''' OnTranEndErr leaves the default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bolSucc As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolSucc = False

        pAvi.xSetTipText("正在创建主文件...")
        '创建定义文件
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            GoTo OnTranEndErr
        End If

        pAvi.xAddStep()
        ' A step that fails or is stopped ends the export here, before the later steps and
        ' OnExportOK run.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            '期间
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then GoTo OnTranEndErr
            End If
            '项目分类
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then GoTo OnTranEndErr
            End If
            '项目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then GoTo OnTranEndErr
            End If
            '科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then GoTo OnTranEndErr
            End If
            '期初余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then GoTo OnTranEndErr
            End If
            '凭证
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then GoTo OnTranEndErr
            End If
        End If
        mExportClass.OnExportOK()
        bolSucc = True
        Return bolSucc
OnTranEndErr:
    End Function

    ''' <summary>
    ''' Writes 12 monthly periods for CurYear whatever BegPeriod and EndPeriod are. Like the other
    ''' OnTran functions, it returns False unless the export succeeds and is not stopped, and it
    ''' adds a progress step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            GoTo OnTranEnd

        End If
        If pAvi.xStoped = True Then
            GoTo OnTranEnd
        End If

        pAvi.xAddStep()
        OnTranPeriod = True
OnTranEnd:
    End Function
    ''' <summary>
    ''' Passes an empty query and resets iMaxProjectCount, which the later account, balance and
    ''' voucher exports receive.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
            GoTo OnTranEnd

        End If
        If pAvi.xStoped = True Then
            GoTo OnTranEnd
        End If

        pAvi.xAddStep()
        OnTranProjectType = True
OnTranEnd:
    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
            GoTo OnTranEnd

        End If
        If pAvi.xStoped = True Then
            GoTo OnTranEnd
        End If

        pAvi.xAddStep()
        OnTranProject = True
OnTranEnd:
    End Function
    ''' <summary>
    ''' 科目性质 is the first character of the account code, so code 1002 gives 1. 借贷方向 is 1 for 借 and
    ''' −1 for any other value, and the last column is a constant 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        sql = "SELECT [科目编码] AS 科目代码"
        sql = sql & ",[科目名称] AS 科目名称"
        sql = sql & ",LEFT(科目编码,1) AS 科目性质"
        sql = sql & ",CASE  WHEN [余额方向] ='借' THEN 1 ELSE -1 END AS 借贷方向 "
        sql = sql & ",0"
        sql = sql & " FROM [Subject]"
        sql = sql & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
            GoTo OnTranEnd

        End If
        If pAvi.xStoped = True Then
            GoTo OnTranEnd
        End If

        pAvi.xAddStep()
        OnTranAccount = True
OnTranEnd:
    End Function
    ''' <summary>
    ''' OnIsZZGLBal chooses between a per-period export of closing balances and one query of opening
    ''' balances.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        Dim Proceid As Long
        OnTranGLBal = False
        Dim tb As DataTable
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                ' For each period i, the closing balance of i is exported, signed by the account's
                ' direction (借 gives +, anything else −), with i in the second column. As in the
                ' else branch, a progress step is added after the loop.
                sql = "SELECT A.[科目编码] AS 科目代码," & i
                sql = sql & " ,A.[期末余额]*(CASE  WHEN B.余额方向 ='借' THEN 1 ELSE -1 END) AS 期初余额 "
                sql = sql & " ,0"
                sql = sql & " ,A.期末余额"
                sql = sql & " ,A.期末余额"
                sql = sql & " ,0"
                sql = sql & " ,0"
                sql = sql & " FROM [SubjectPeriod] A ,[Subject] B"
                sql = sql & " WHERE A.科目编码=B.科目编码 AND A.[会计年度]=" & CurYear
                sql = sql & " AND A.[会计期间]=" & i
                sql = sql & " ORDER BY 1"
                ' The flag i > BegPeriod is False for the first period and True for every later
                ' one. For periods 1 to 3 it gives False, True, True, so only the first call in
                ' the loop passes False.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1, "") = False Then
                    GoTo OnTranEnd

                End If
                If pAvi.xStoped = True Then
                    GoTo OnTranEnd
                End If

            Next
            pAvi.xAddStep()
        Else
            ' The opening balances are the closing balances of the period before BegPeriod. When
            ' BegPeriod is 1, that period is the highest 会计期间 recorded for the previous year. When
            ' BegPeriod is 4, it is period 3 of CurYear.
            sql = "SELECT MAX([会计期间])"
            sql = sql & " FROM [SubjectPeriod] where [会计年度]=" & CurYear - 1
            sql = sql & " order by 1"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sql
            tb = mFormInfo.MyP8Client.GetDataTable

            ' If the previous year has no rows, Proceid keeps its initial 0, and the query then
            ' asks for period 0.
            If IsNothing(tb) OrElse tb.Rows.Count = 0 OrElse IsDBNull(tb.Rows(0).Item(0)) Then
            Else
                Proceid = tb.Rows(0).Item(0)
            End If

            sql = "SELECT 科目编码 AS 科目代码"
            sql = sql & ",期末余额 AS 期初余额 "
            sql = sql & ",0"
            sql = sql & " FROM SubjectPeriod "
            If BegPeriod = 1 Then
                sql = sql & " WHERE 会计期间=" & Proceid
                sql = sql & " AND 会计年度=" & CurYear - 1
            Else
                sql = sql & " WHERE 会计期间=" & BegPeriod - 1
                sql = sql & " AND 会计年度=" & CurYear
            End If
            sql = sql & " ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
                GoTo OnTranEnd
            End If

            If pAvi.xStoped = True Then
                GoTo OnTranEnd
            End If

            pAvi.xAddStep()
        End If
        OnTranGLBal = True
OnTranEnd:
    End Function

    ''' <summary>
    ''' Exports one row per voucher line for CurYear in periods BegPeriod to EndPeriod. The first
    ''' column is NULL and the voucher type is fixed to 记. Ordering by period, type and number keeps
    ''' the lines of each voucher together.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = "SELECT NULL"
        sql = sql & ",[日期]"
        sql = sql & ",[会计期间] AS 会计期间"
        sql = sql & ",'记' AS 凭证类型"
        sql = sql & ",[凭证编号] AS 凭证号码"
        sql = sql & ",[附件] AS 附件张数"
        sql = sql & ",[科目编码] AS 科目代码"
        sql = sql & ",[摘要] AS 凭证摘要"
        sql = sql & ",[借方金额] AS 借方金额"
        sql = sql & ",[贷方金额] AS 贷方金额"
        sql = sql & ",[借方数量] AS 借方数量"
        sql = sql & ",[贷方数量] AS 贷方数量"
        sql = sql & ",[制单] AS 制单人"
        sql = sql & " FROM [Vouch] "
        sql = sql & " WHERE  [会计年度]= " & CurYear
        sql = sql & " AND [会计期间]  BETWEEN " & BegPeriod & " AND " & EndPeriod
        sql = sql & " ORDER BY 3,4,5  "

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
            GoTo OnTranEnd
        End If

        If pAvi.xStoped = True Then
            GoTo OnTranEnd
        End If

        pAvi.xAddStep()
        OnTranGLVoucher = True
OnTranEnd:
    End Function

#End Region


    ''' <summary>
    ''' True when the file type is in the selected list mArrExportFileType. Val turns the enum into
    ''' a number before the lookup.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps the field in the null replacement for m_DataBaseType, with "0" as the default value.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return (CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue))
    End Function


End Class
