' Connects to a SQL Server instance, finds the accounting databases on it, lists them as tree
' nodes and exports the financial data of each checked database through the shared export class.
' OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore, and each node's Tag holds a DataRow
' with the columns ZtBh, ZtName, Database, ServerName, DBType and DispName. Selecting a node
' points m_sConn at that database and reloads its years and periods. OnTranProc walks the checked
' leaf nodes, and iniTranPar reconnects for each one before the base batch runs. OnMyTranProc
' exports the sections in a fixed order and stops at the first failure. The methods share m_sConn,
' mDBName, vAcct, the period fields and the progress object pAvi.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports p8Form
Imports p8Form.frmP8Form
Imports p8Form.clsForm

Public Class frmQLMSQL
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow '帐套
    Dim pAvi As CommLib.clsProgress '进度条
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These three fields take their values from the shared globals when the form is created, and
    ''' OnMyTranProc copies them again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Defaults to SQL Server. OnLoadTree overwrites it with mFormInfo.eDataBaseType before either
    ''' loader runs, so the DBType column and N2Z use the configured type.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType resets this to 0, and the account, balance and voucher exports then pass
    ''' it on.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String

    ''' <summary>
    ''' Holds the connection string for the selected account database. OnLoadTreeItem and iniTranPar
    ''' set it, and OnLoadYear reads it, so a database must be chosen before years can load.
    ''' </summary>
    Dim m_sConn As String '数据库连接
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""
    ''' <summary>
    ''' xSQL_FindDB fills this list. OnLoadAcct reads only item 0, a DataTable whose first column is
    ''' a database name.
    ''' </summary>
    Dim SvAcct As New ArrayList

    ''' <summary>
    ''' Calls the base once with Nothing, then limits the form to database collection, financial
    ''' export only and SQL Server only, and calls the base again with the filled-in settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CInt(CommLib.clsComm.eExportInfo.iExportInfo_Fin)}
        mFormInfo.IntArrDataBaseType = New Integer() {CInt(DBExpand.eDataBaseType.eDB_SQLServer)}

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list, so a search never offers results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vList As New ArrayList

        Return vList
    End Function
    ''' <summary>
    ''' Does nothing, and because the function value is never set it returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L1
        Exit Function
L1:
    End Function
    ''' <summary>
    ''' Connects to master and asks xSQL_FindDB for the databases that match "enti". It then reads
    ''' s_no and s_name from each database's dbo.suit table in one UNION ALL query, with each row
    ''' tagged by its database name. It returns Nothing when no databases or rows are found or when
    ''' an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L1

        Dim vUnit As DataTable = Nothing
        ' Sets the result to Nothing first, so the early exits and the error handler all return
        ' Nothing.
        OnLoadAcct = vUnit

        Dim szConn As String
        ' When true, the server name comes from the combo box. Otherwise the connection string is
        ' built from the IP, instance and port fields.
        If bolConWithServer Then
            szConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            szConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = szConn
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "enti")

        Dim lZtCount As Integer = CType(SvAcct(0), DataTable).Rows.Count '该文件所含数据库的数量

        Dim vAcctData As New DataTable                '帐套信息
        vAcctData.TableName = "AcctData"
        vAcctData.Columns.Add("ZtBh")
        vAcctData.Columns.Add("ZtName")
        vAcctData.Columns.Add("Database")
        vAcctData.Columns.Add("ServerName")
        vAcctData.Columns.Add("DBType")
        vAcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcctData.Columns.Add("DispName")

        If lZtCount > 0 Then
            '---查询SQL语句--------
            Dim sSql As String = ""
            For i As Integer = 0 To lZtCount - 1
                ' For two databases A and B this builds: select distinct 'A', s_no, s_name FROM
                ' [A].dbo.suit Union All select distinct 'B', s_no, s_name FROM [B].dbo.suit order
                ' by 1.
                If i <> 0 Then sSql = sSql & vbCrLf & " Union All " & vbCrLf
                ' Single quotes are doubled here because the name sits inside a string literal.
                ' The name below doubles "]" because it sits inside a bracketed identifier.
                sSql = sSql & "  select distinct '" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0).ToString, "'", "''") & "'"
                sSql = sSql & ", s_no"          '.ZtBh
                sSql = sSql & ", s_name"          '.ZtMc
                sSql = sSql & " FROM [" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0).ToString, "]", "]]") & "].dbo.suit"
            Next
            ' Sorts by the first column, the database name.
            sSql = sSql & " order by 1"

            Dim vData As DataTable = Nothing
            mFormInfo.MyP8Client.ConnectionString = szConn
            mFormInfo.MyP8Client.CommandText = sSql
            vData = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                MsgBox("无千里马财务软件帐套信息!", MsgBoxStyle.Information)
                Exit Function
            End If

            ' Result columns are 0 for the database name, 1 for s_no and 2 for s_name. Rows with
            ' an empty database name are skipped.
            For i As Integer = 0 To vData.Rows.Count - 1
                If xFormat(vData.Rows(i)(0)) <> "" Then
                    Dim vRow As DataRow = vAcctData.NewRow
                    vRow("ZtBh") = xFormat(vData.Rows(i)(1)) '.ZtBh
                    vRow("ZtName") = xFormat(vData.Rows(i)(2)) '.ZtMc
                    vRow("Database") = xFormat(vData.Rows(i)(0))
                    vRow("ServerName") = cobServer.Text
                    vRow("DBType") = m_DataBaseType
                    ' DispName has the form "s_no|s_name". OnLoadTree uses it as the node text,
                    ' and iniTranPar later splits it on "|" to get the company name.
                    vRow("DispName") = xFormat(vData.Rows(i)(1)) & "|" & xFormat(vData.Rows(i)(2))
                    vAcctData.Rows.Add(vRow)
                End If
            Next
            OnLoadAcct = vAcctData
        Else
            MsgBox("无千里马财务软件帐套信息!", MsgBoxStyle.Critical)
        End If

        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Lists every database in sysdatabases except the excluded system and sample names. It then
    ''' checks each one's sysobjects for a user table named ENTI, so only databases that hold that
    ''' table come back. Accounts are numbered in result order instead of being read from a suit
    ''' table.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L1

        Dim vUnit As DataTable = Nothing
        Dim vData As DataTable = Nothing
        OnLoadAcctMore = vUnit
        Dim szConn As String
        If bolConWithServer Then
            szConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            szConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        Dim sSql As String = " Select name "

        sSql = sSql & " from sysdatabases "
        ' Comparing upper-cased names makes the exclusion ignore case.
        sSql = sSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSql = sSql & " Order by name "

        Dim vEntiData As DataTable = Nothing
        mFormInfo.MyP8Client.ConnectionString = szConn
        mFormInfo.MyP8Client.CommandText = sSql
        vEntiData = mFormInfo.MyP8Client.GetDataTable

        sSql = ""
        Dim sTmp As String

        If IsNothing(vEntiData) OrElse vEntiData.Rows.Count = 0 Then
            MsgBox("无千里马财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        For i As Integer = 0 To vEntiData.Rows.Count - 1
            If sSql <> "" Then sSql = sSql & vbCrLf & " union all "
            ' Each branch repeats the database name as n1, n2 and n3. It yields a row only if the
            ' database has the table, so a database without it adds nothing to the union.
            sTmp = " select '" & Replace(xFormat(vEntiData.Rows(i)(0)), "'", "''") & "' n1"
            sTmp = sTmp & ",'" & Replace(xFormat(vEntiData.Rows(i)(0)), "'", "''") & "' n2"
            sTmp = sTmp & ",'" & Replace(xFormat(vEntiData.Rows(i)(0)), "'", "''") & "' n3"
            sTmp = sTmp & " from [" & Replace(xFormat(vEntiData.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            ' The pattern has no wildcards, so this is an exact name match, made case-insensitive
            ' by upper().
            sTmp = sTmp & " where upper(name) like 'ENTI' and type ='U'"
            sSql = sSql & sTmp
        Next
        If sSql <> "" Then sSql = sSql & " order by 1"

        If sSql = "" Then
            MsgBox("无千里马财务软件帐套信息！", MsgBoxStyle.Information)
            Exit Function
        End If

        mFormInfo.MyP8Client.ConnectionString = szConn
        mFormInfo.MyP8Client.CommandText = sSql
        vData = mFormInfo.MyP8Client.GetDataTable

        Dim vAcctData As New DataTable                '帐套信息
        vAcctData.TableName = "AcctData"
        vAcctData.Columns.Add("ZtBh")
        vAcctData.Columns.Add("ZtName")
        vAcctData.Columns.Add("Database")
        vAcctData.Columns.Add("ServerName")
        vAcctData.Columns.Add("DBType")
        vAcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcctData.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("无千里马财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        For i As Integer = 0 To vData.Rows.Count - 1
            If xFormat(vData.Rows(i)(0)) <> "" Then
                Dim vRow As DataRow = vAcctData.NewRow
                ' ZtBh is the row position plus one, padded to three digits. The third row gives
                ' "003" and the DispName "003|name". A skipped row leaves a gap in the numbering.
                vRow("ZtBh") = Format((i + 1), "000") '.ZtBh
                vRow("ZtName") = xFormat(vData.Rows(i)(0)) '.ZtMc
                vRow("Database") = xFormat(vData.Rows(i)(0))
                vRow("ServerName") = cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = Format((i + 1), "000") & "|" & xFormat(vData.Rows(i)(0))
                vAcctData.Rows.Add(vRow)
            End If
        Next

        Return vAcctData

L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Resets the base year range, then reads the distinct years of t_date from enti in the
    ''' database behind m_sConn. Because the years are sorted, the first row is the smallest and the
    ''' last row is the largest. With no rows a message appears and the base gets 0 and 0. On an
    ''' error only the message is shown.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L1
        Dim sSql As String = ""
        sSql = "SELECT distinct "
        sSql = sSql & " year(t_date)"
        sSql = sSql & " FROM enti "
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vUnit As DataTable = mFormInfo.MyP8Client.GetDataTable
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        If IsNothing(vUnit) OrElse vUnit.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iMinYear = vUnit.Rows(0)(0)
            iMaxYear = vUnit.Rows(vUnit.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Ignores its argument and always offers periods 1 to 12. It also sets CurYear from the form's
    ''' starting year. The base is cleared with Nothing before the list is passed in.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim x As Long
        Dim iMaxPeriod As Long
        Dim vData As New ArrayList  '要返回的数组
        Dim sSql As String = ""
        x = 1
        iMaxPeriod = 12
        CurYear = mFormInfo.iBegYear
        For i As Integer = x To iMaxPeriod
            vData.Add(i)
        Next
        MyBase.OnLoadPeriod(vData)
    End Function
    ''' <summary>
    ''' Clears the tree and loads the account rows with the loader that matches m_eLoadType. It adds
    ''' one top-level node per row, with DispName (column 5) as the text and the DataRow as the Tag,
    ''' and then selects the first account. If neither load type matches or the loader returns
    ''' Nothing, the tree stays empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L1
        MyBase.OnLoadTree(Nothing)
        ' Must be set before the loaders run, because they copy it into every row's DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vAcctData As DataTable = Nothing
        If m_eLoadType = frmP8Form.eLoadType.Acct Then
            vAcctData = OnLoadAcct()
        ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            vAcctData = OnLoadAcctMore()
        End If
        If vAcctData Is Nothing Then Exit Sub
        For i As Integer = 0 To vAcctData.Rows.Count - 1
            Dim vNode As TreeNode = TVItems.Nodes.Add(vAcctData.Rows(i).Item(5))
            vNode.Tag = vAcctData.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Reacts only to nodes whose Tag is an account DataRow. Column 2 gives the database and column
    ''' 1 gives the code shown in txtCustName. The years are loaded before the periods because
    ''' OnLoadYear depends on the m_sConn built here.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sBottID As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2) '数据库名称
            txtCustName.Text = vAcct(1)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    '判断节点
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Late-bound walk, so e can be the TreeView or a TreeNode, since both expose Nodes. A
        ' checked node with no children and a DataRow Tag is exported at once through iniTranPar.
        ' Every other node is searched recursively, and an unchecked leaf simply recurses into
        ' zero children.
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then '选中的末级帐套
                GetNode = True
                iniTranPar(vNode)
            Else '其中有节点
                GetNode(vNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Makes the node's account current by setting vAcct, mDBName, the company name and the
    ''' connection. Only then does it start the base batch for that account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2) '数据库名称
        ' Takes the text after the first "|", so "001|Main" gives "Main". Text without "|" is used
        ' whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function
    ''' <summary>
    ''' Stops if the input check fails. Otherwise it creates a single progress bar, shares it
    ''' through mFormInfo and sizes its steps with clsProStep. It exports each checked account by
    ''' walking the tree and then signals that the batch is done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Copies the current year, periods, export path and export selection from the globals, then
    ''' writes the define file. The period count passed is EndPeriod - BegPeriod + 1, so periods 3
    ''' to 5 give 3. Each selected section then runs in a fixed order. The first failure returns
    ''' False without calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bolFound As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        bolFound = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then '期间
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then '核算项目类别 
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then '核算项目
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then '科目信息
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then '科目余额
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then '凭证   
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        '完成移行，用来生成相关文件。
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    '期间表
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False

        ' Writes twelve monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        ' Every section checks for a user stop after its export, so cancelling ends the chain
        ' through the False result.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    '项目类有 “部门”、“三栏式”、“数量单价金额式”等项目大类，项目大类下包含多个“部门编码”、“应收帐款”等具体项目
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0
        sSql = " "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Passes an empty query string to the export class.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        OnTranProject = False
        sSql = ""

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    ''' <summary>
    ''' Maps a_c = 2 to direction -1 and every other value to 1. The parent code is the prefix of
    ''' a_no whose length equals the code lengths found at level a_b - 1. For example, code 100201
    ''' at level 3, with level-2 codes of length 4, gets parent 1002. Codes of one character are
    ''' excluded.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False
        sSql = " SELECT a_no,a_name,a_e"
        sSql = sSql & " , case when a_c =2 then -1 else 1 end , 0 " '借贷
        sSql = sSql & " , case when len(left(a_no,C.c))=1 then '' else left(a_no,C.c) end "
        sSql = sSql & " , b.a_b,b.a_a "
        sSql = sSql & "  from acc b left join (select distinct len(a_no) as c,a_b from acc) C on b.a_b-1=c.a_b"
        sSql = sSql & "  where len(a_no)<>1  order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    ''' <summary>
    ''' In automatic mode it exports once per period from BegPeriod to EndPeriod with a blank query,
    ''' passing False for the first period and True for each later one. Otherwise it reads a_bal1
    ''' from bal for CurYear and BegPeriod only.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False
        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '自动查找科目余额表
            For i = BegPeriod To EndPeriod
                sSql = " "
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = " select a_no,a_bal1,0 "
            sSql = sSql & " FROM bal "
            ' a_yymm is split into a four-character year prefix and a two-character period suffix.
            ' A suffix of 03 matches BegPeriod 3.
            sSql = sSql & " WHERE convert(int,left(a_yymm,4))=" & CurYear.ToString("0000")
            sSql = sSql & "and convert(int,right(a_yymm,2))=" & CStr(BegPeriod)
            sSql = sSql & " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports the enti rows for CurYear whose month falls in the chosen period range. Ordering by
    ''' month, t_class and t_no keeps each voucher's lines together. The first column is null and
    ''' the sixth is empty.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False
        sSql = " select  null"
        sSql = sSql & " , t_date,month(t_date),t_class,t_no "
        sSql = sSql & " , '',t_acc,t_par,t_dr,t_cr,0,0,0 "
        sSql = sSql & " from enti "
        sSql = sSql & " where year(t_date)=" & CurYear
        sSql = sSql & " and month(t_date) between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
        sSql = sSql & " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type appears in the list of selected export file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Wraps a field in the null-replacement expression that xSQL_IsNull gives for m_DataBaseType,
    ''' with "0" as the default.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
