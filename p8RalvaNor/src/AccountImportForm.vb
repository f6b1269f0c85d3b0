' Lists the account sets found on a SQL Server database in a tree and exports the chosen sets'
' financial data (periods, project types, projects, accounts, balances, vouchers) through the
' shared export class. OnLoadTree fills the tree with one DataRow per account set. Selecting a
' node stores its row in vAcct and loads years and periods. OnTranProc runs OnTranBatch once for
' each checked node, after pointing m_sConn and the shared client at that set. OnMyTranProc then
' runs the export steps in a fixed order. OnTranProjectType must run before the later steps,
' because it fills vProjKey and they build their column and table names from it.
Imports CommLib
Public Class AccountImportForm
    Inherits p8Form.frmP8Form


    ''' <summary>
    ''' Settings object handed to the base form; its MyP8Client is the single data client, and each
    ''' load or export step repoints its ConnectionString before querying.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    ''' <summary>
    ''' Row taken from a tree node's Tag and read by index. Rows from OnLoadDataFile hold number,
    ''' name, display name and file path; rows from OnLoadAcctMore add a connection string after the
    ''' database name, so index 3 is the path or the database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' Start from the shared iCurYear, iBegPeriod and iEndPeriod at construction; OnMyTranProc
    ''' copies them again before every export run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    ''' <summary>
    ''' Set to 9 in OnMyTranProc; it sizes vProjKey and sets how many project columns every
    ''' project-aware query emits.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private dict As Generic.Dictionary(Of String, Object)
    Private mZTNO As String
    ''' <summary>
    ''' Key letters filled by OnTranProjectType; the other steps build names from them, e.g. "C"
    ''' gives table CCODE and columns Ccode and Cname.
    ''' </summary>
    Private vProjKey() As String

    ''' <summary>
    ''' Calls the base once with Nothing, then again after limiting the form to database collection,
    ''' financial export info only and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.Database
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList()
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    '装载帐套数据
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Any error shows its message, and the function returns Nothing, which OnLoadTree treats
        ' as nothing to show.
        On Error GoTo ErrHandle

        If sFile = "" Then Exit Function
        OnLoadAcctFile = OnLoadDataFile(sFile)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    '装载SQL数据
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim tbResult As DataTable = Nothing, tbDatabase As DataTable
        Dim sSQL As String, i As Integer
        Dim oDataTable As DataTable
        Dim tbRow As DataRow

        ' A missing file returns Nothing without opening a connection.
        If Not System.IO.File.Exists(sFile) Then Exit Function

        ' The file path goes in the database argument; server, user and password come from the
        ' form's controls.
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        sSQL = "select name from SYS000"


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tbDatabase = New DataTable
        ' The client's result replaces the empty table made on the line above.
        tbDatabase = mFormInfo.MyP8Client.GetDataTable()

        oDataTable = New DataTable
        oDataTable.TableName = "SQLData"
        oDataTable.Columns.Add("ZtBh")
        oDataTable.Columns.Add("ZtName")
        oDataTable.Columns.Add("DispName")
        oDataTable.Columns.Add("Database")


        If IsNothing(tbDatabase) OrElse tbDatabase.Rows.Count = 0 Then
            MsgBox("无小蜜蜂财务软件帐套信息!", MsgBoxStyle.Information)
        Else

            ' Rows whose name is empty are skipped, but numbering still uses the row index, so
            ' names in rows 0, 1 (empty) and 2 get 001 and 003.
            For i = 0 To tbDatabase.Rows.Count - 1
                If clsComm.xFormat(tbDatabase.Rows(i)(0), clsComm.iDataFormat.iString) <> "" Then
                    tbRow = oDataTable.NewRow
                    tbRow("ZtBh") = Format(i + 1, "000")
                    tbRow("ZtName") = clsComm.xFormat(tbDatabase.Rows(i)(0), clsComm.iDataFormat.iString)
                    tbRow("DispName") = clsComm.xFormat(tbDatabase.Rows(i)(0), clsComm.iDataFormat.iString)
                    ' Stored at index 3, which OnLoadYear later reads as vAcct(3) to connect.
                    tbRow("Database") = sFile
                    oDataTable.Rows.Add(tbRow)
                End If
            Next

            tbResult = oDataTable
        End If
        Return tbResult

    End Function
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHandle
        Dim tbAcct As New DataTable, tbConn As New ArrayList, vConn As Integer, tbResult As DataTable = Nothing
        Dim i As Integer
        Dim mySvrConn As String, tbDatabase As DataTable
        mySvrConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        '查找中纺华帐套
        tbDatabase = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "MONTHLOGB")(0)
        ' Uses the first table that xSQL_FindDB returns from its search for MONTHLOGB through the
        ' shared client; each of its rows names one database.
        If tbDatabase Is Nothing OrElse tbDatabase.Rows.Count = 0 Then
            MsgBox("无南北中纺财务帐套！", MsgBoxStyle.Information)
            Exit Function
        End If

        tbAcct.TableName = "AcctData"
        tbAcct.Columns.Add("AcctNum")
        tbAcct.Columns.Add("AcctName")
        tbAcct.Columns.Add("DispName")
        tbAcct.Columns.Add("DBName")
        tbAcct.Columns.Add("sConn")
        ' Each found database becomes one row with its own connection string; DBName sits at index
        ' 3 for OnLoadYear.
        For i = 0 To tbDatabase.Rows.Count - 1
            Dim tbRow As DataRow
            tbRow = tbAcct.NewRow
            tbRow("AcctNum") = vConn + 1
            tbRow("AcctName") = tbDatabase.Rows(i)(0)
            tbRow("DispName") = tbDatabase.Rows(i)(0)
            tbRow("DBName") = tbDatabase.Rows(i)(0)
            tbRow("sConn") = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, tbDatabase.Rows(i)(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            tbAcct.Rows.Add(tbRow)
        Next
        If tbAcct Is Nothing Or tbAcct.Rows.Count = 0 Then
            MsgBox("无南北中纺财务帐套！", MsgBoxStyle.Information)
            Exit Function
        End If
        OnLoadAcctMore = tbAcct
        Exit Function
ErrHandle:
        MsgBox(Err.Description, vbCritical, "")
    End Function
    ''' <summary>
    ''' Joins a table name and an optional alias with a space, e.g. ("acode", "a") gives "acode a";
    ''' many callers instead put the alias inside sTable, as in "balance b".
    ''' </summary>
    Private Function fn_TableName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim sSQL As String

        sSQL = sTable
        If sAliasName <> "" Then
            sSQL = sSQL & " " & sAliasName
        End If
        fn_TableName = sSQL
    End Function

    '设置帐套年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrHandle

        ' Clears the base year range before the query, so a failed query leaves it at (0, 0).
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String = ""

        '获取数据库连接
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        ' Every later query in the selected set runs on this connection, built from index 3 of the
        ' selected row.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '年度
        sSQL = "select distinct year "
        sSQL = sSQL & " from " & fn_TableName("monthlogb", "")
        sSQL = sSQL & " where month >0"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim tbYear As DataTable = mFormInfo.MyP8Client.GetDataTable()

        ' This local hides the shared iCurYear, so the shared value is untouched; it stays 0 when
        ' no years are found.
        Dim iCurYear As Integer
        Dim iMaxYear As Integer
        If IsNothing(tbYear) OrElse tbYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' Relies on "order by 1": the first row holds the smallest year and the last row the
            ' largest, and the base receives that range.
            iCurYear = tbYear.Rows(0)(0)
            iMaxYear = tbYear.Rows(tbYear.Rows.Count - 1)(0)
        End If
        Call MyBase.OnLoadYear(iCurYear, iMaxYear)

        Exit Function


ErrHandle:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    '设置帐套月份
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrHandle


        ' Both arguments are ignored; the list always offers months 1 to 12.
        Call MyBase.OnLoadPeriod(Nothing)
        '月份
        Dim i As Integer
        Dim tbPeriod As DataTable = Nothing
        Dim vPeriod As ArrayList = New ArrayList()
        ' CurYear is read from the year the base form holds after OnLoadYear.
        CurYear = mFormInfo.iBegYear
        ' Writes the shared iBegPeriod and iEndPeriod, which OnMyTranProc later copies into
        ' BegPeriod and EndPeriod.
        iBegPeriod = 1
        iEndPeriod = 12
        ' i runs 0 to 11, adding 1 + i, i.e. months 1 through 12.
        For i = 0 To iEndPeriod - iBegPeriod
            vPeriod.Add(iBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(vPeriod)

        Exit Function

ErrHandle:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    '加载帐套信息 【该事件可选】 
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle
        ' Refreshed here because the SQL dialect helpers in the export steps read m_DataBaseType.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tbDefine As DataTable = Nothing
        m_sFile = sFile
        ' Account-file style reads SYS000 from the given path; otherwise SQL Server scans the
        ' server for databases holding MONTHLOGB, and any other type falls back to the path.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            tbDefine = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then '更多中纺华帐套
                tbDefine = OnLoadAcctMore()
            Else
                tbDefine = OnLoadDataFile(sFile)
            End If
        End If

        If tbDefine Is Nothing Then Exit Sub

        Dim AcctNode As TreeNode, i As Integer
        ' Node text is column 2, the display name; the whole row goes in Tag for OnLoadTreeItem
        ' and OnTranProc.
        For i = 0 To tbDefine.Rows.Count - 1
            AcctNode = TVItems.Nodes.Add(tbDefine.Rows(i)(2))
            AcctNode.Tag = tbDefine.Rows(i)
        Next
        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)


        Exit Sub
ErrHandle:
        MsgBox(Err.Description, vbCritical, "")
    End Sub
    '选择帐套后,装载某帐套的年度,期间信息 【该事件可选】
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        ' Only nodes holding a DataRow are handled; other tags change nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Years load before periods because OnLoadPeriod takes CurYear from
            ' mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)
        End If

    End Sub
    '批处理方式的转换过程 【该事件可选】
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is exported unless the base input check passes.
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        ' The same progress object is handed to the form info and used by every export step for
        ' xAddStep and xStoped.
        mFormInfo.TranPgr = pAvi

        Dim mProStep As p8Form.clsProStep = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(mProStep.OnGetSetp)

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' Refreshes vAcct, company name, number and connection for each checked node, so
                ' every OnTranBatch call runs against that node's set.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' Index 1 is the database argument here; for rows from OnLoadAcctMore it holds the
                ' same name as index 3.
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(1), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next

        ' Called once after the loop has handled all checked sets.
        OnTranBatchOK()

    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Re-reads the shared year, period and export settings so each batch run uses the current
        ' choices.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        ' The define file gets the period count EndPeriod - BegPeriod + 1, e.g. 12 for periods 1
        ' to 12; a failure stops the run with False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' With AndAlso, a step runs only when its file type is selected, and a False result
            ' ends the run before later steps.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' Must be set before OnTranProjectType, which sizes vProjKey from it.
            iMaxProjectCount = 9
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached only when every selected step has succeeded.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    '是否导出
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number, which is looked up in the selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '导出期间表
    Private Function OnTranPeriod() As Boolean
        ' One row per month above 0 in table month: its number, a start date and an end date, each
        ' built from CurYear plus the year offsets.
        Dim sSQL As String = ""
        OnTranPeriod = False
        '期间
        sSQL = "SELECT month,"
        sSQL += "   convert(varchar(4), " & CurYear & " + isnull(byear,0) )"
        sSQL += "   +'-'+ convert(varchar(2),isnull(bmonth,month))"
        sSQL += "   +'-'+ convert(varchar(2),isnull(eday,1))"
        ' With no eday, the end is the first of the end month plus one month minus one day; e.g.
        ' month 3 with no emonth or eyear gives Y-3-01 + 1 month = Y-4-01, minus 1 = Y-3-31.
        sSQL += ",case when eday is null then"
        sSQL += "   dateadd(mm,1,"
        sSQL += "   convert(datetime,"
        sSQL += "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
        sSQL += "     +'-'+ convert(varchar(2),isnull(emonth,month))"
        sSQL += "     +'-01')"
        sSQL += "   ) -1"
        sSQL += " else"
        sSQL += "   convert(datetime,"
        sSQL += "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
        sSQL += "     +'-'+ convert(varchar(2),isnull(emonth,month))"
        sSQL += "     +'-'+ convert(varchar(2),eday )"
        sSQL += "   )"
        sSQL += " end"

        sSQL += " From " & fn_TableName("month", "")
        sSQL += " where month >0"
        sSQL += " Order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If
        ' Checked after each export, so cancelling in the progress window stops the remaining
        ' steps.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function

    '导出核算项目类型表
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim i As Integer
        Dim sSQL As String = ""
        Dim n As Integer = 0
        ' Gives indexes 0 to iMaxProjectCount - 1; the nine fixed letters below need it to be at
        ' least 9.
        ReDim vProjKey(iMaxProjectCount - 1)
        vProjKey(0) = "B"
        vProjKey(1) = "C"
        vProjKey(2) = "D"
        vProjKey(3) = "E"
        vProjKey(4) = "G"
        vProjKey(5) = "H"
        vProjKey(6) = "I"
        vProjKey(7) = "N"
        vProjKey(8) = "S"

        '核算项目类型
        sSQL = "SELECT upper(" & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "TBLNAME", "1", "1") & "),TBLEXPL"
        sSQL += " from " & fn_TableName("tbldef", "")
        sSQL += " where TBLNAME in ("
        ' Builds the list 'bcode', 'ccode', and so on, one entry per key letter.
        For i = 0 To iMaxProjectCount - 1
            If i > 0 Then sSQL += ","
            sSQL += " '" & LCase(vProjKey(i)) & "code'"
        Next
        sSQL += ")"
        sSQL += vbCrLf
        sSQL += " order by 1"

        ' The project count is passed along with the query, so the output file carries that many
        ' project types.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function

    '导出核算项目表
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSQL As String = ""
        Dim i As Integer
        sSQL = ""
        ' One SELECT per key letter, joined by union all: letter, code and name with spaces
        ' removed, an empty mnemonic and two constant 1 columns.
        For i = 0 To iMaxProjectCount - 1
            If Not (sSQL = "") Then sSQL = sSQL & vbCrLf & " union all" & vbCrLf
            sSQL = sSQL & " SELECT Distinct '" & vProjKey(i) & "'"
            sSQL = sSQL & ",Replace(" & vProjKey(i) & "CODE,' ','')"
            sSQL = sSQL & ",Replace(" & vProjKey(i) & "NAME,' ','')"
            sSQL = sSQL & ",''" '助记符
            sSQL = sSQL & ",1" '状态
            sSQL = sSQL & ",1" '条数
            sSQL = sSQL & " FROM  " & fn_TableName(vProjKey(i) & "CODE o")
            ' Rows whose code is a single space are left out.
            sSQL = sSQL & " WHERE " & vProjKey(i) & "CODE <> ' '"
        Next
        ' Added after the loop, so it sorts the whole union by letter, then code.
        sSQL = sSQL & " ORDER BY 1,2"
        sSQL = Replace(sSQL, "||", "+")


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True

    End Function
    Private Function fn_Property(ByVal tbKey As String) As Long

        ' On any error the function returns 0, so that letter's bit test matches no account.
        On Error GoTo ErrHandle
        Dim sqlPro As Object, sSQL As String
        Dim vResult As Long = 0
        '获取核算项目权值
        sqlPro = CreateObject("ADODB.Recordset")
        sSQL = "select PROPERTY"
        sSQL = sSQL & " from " & fn_TableName("vfield", "")

        sSQL = sSQL & " where FLDNAME = '" & LCase(tbKey) & "code'"
        sSQL = sSQL & " Order by 1"
        ' 3 and 1 are the ADO static cursor and read-only lock; only the first row's PROPERTY is
        ' used.
        sqlPro.Open(sSQL, m_sConn, 3, 1)
        If Not sqlPro.EOF Then
            vResult = clsComm.xFormat(sqlPro("PROPERTY"), clsComm.iDataFormat.iInteger)
        Else
            vResult = 0
        End If
        sqlPro.Close()
        Return vResult

ErrHandle:

    End Function

    '核算科目表
    Private Function OnTranAccount() As Boolean
        ' Per account: code, name, type, direction, project count, nine project letters, parent
        ' code, level and a detail flag.
        OnTranAccount = False
        Dim i As Integer
        Dim sSQL As String = ""
        sSQL = "SELECT ACODE"
        sSQL = sSQL & ",ANAME"
        sSQL = sSQL & ",TYPE"
        sSQL = sSQL & ",DC"
        ' Project count: 1 when levl is above 0 (key B), plus 1 for each other key whose bit from
        ' fn_Property is set in the account's property.
        sSQL = sSQL & ",case when isnull(levl,0)>0 then 1 else 0 end"
        For i = 1 To iMaxProjectCount - 1
            sSQL += " + (case when (property & " & fn_Property(vProjKey(i)) & ") <>0  then 1 else 0 end)"
        Next
        sSQL += ",case when isnull(levl,0)>0 then 'B' else NULL end"
        For i = 1 To iMaxProjectCount - 1
            sSQL += ",case when (property & " & fn_Property(vProjKey(i)) & ") <> 0 then '" & vProjKey(i) & "' else NULL end"
        Next
        ' Parent is the largest shorter code that prefixes this one, which is the longest prefix;
        ' e.g. with 1001, 100101 and 10010101, the parent of 10010101 is 100101.
        sSQL += ",(SELECT MAX(b.acode)"
        sSQL += "FROM " & fn_TableName("ACODE") & " b"
        sSQL += " WHERE a.acode LIKE b.acode ||'%' AND length(b.acode) < length(a.acode)) AS parent"
        ' Level is the number of shorter prefix codes plus one; both branches give count + 1, e.g.
        ' 10010101 above has two, so level 3.
        sSQL += ",(SELECT case when count(*)=0 then 1 else count(*)+1 end"
        sSQL += " FROM ACODE d "
        sSQL += " WHERE a.acode LIKE d.acode + '%' AND len(a.acode) > len(d.acode)) as levl,"
        ' When no longer code starts with this one, MIN is NULL and the test is not true, so
        ' detail is 1; accounts with children get 0.
        sSQL += "Case WHEN"
        sSQL += " (SELECT MIN(c.acode)"
        sSQL += " FROM " & fn_TableName("ACODE") & " c"
        sSQL += "  WHERE c.acode LIKE a.acode ||'%' AND length(c.acode) > length(a.acode))"
        sSQL += "<> '' THEN 0 ELSE 1 END AS detail"
        ' Turns || into + and length into len for SQL Server; it runs before FROM is added, so
        ' table names are not affected.
        sSQL = Replace(sSQL, "||", "+")
        sSQL = Replace(sSQL, "length", "len")
        sSQL += " FROM  " & fn_TableName("ACODE") & " a"
        sSQL += " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function

    '会计科目余额表
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim i As Integer
        Dim sSQL As String = ""
        Dim ii As Integer '项目
        ' Two layouts: per-period balances without project columns, or one opening-balance query
        ' split by project codes.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                '写入当前科目余额数据
                sSQL = " select w.acode," & i & " as qj,sum(w.qcj),sum(w.qcs),sum(w.jfj),sum(w.dfj),sum(w.jfs),sum(w.dfs)"
                sSQL = sSQL & "from ("

                '本期
                sSQL = sSQL & "SELECT a.acode,b.month,0 as qcj,"
                ' A child whose dc differs from the parent's counts negative, e.g. 50 on a child
                ' opposite to its parent adds -50.
                sSQL = sSQL & "isnull(SUM(b.qtybalance * case when k.dc=a.dc then 1 else -1 end),0) as qcs , "
                sSQL = sSQL & "isnull(SUM(b.rmbdebit * case when k.dc=a.dc then 1 else -1 end),0) as jfj,"
                sSQL = sSQL & "isnull(SUM(b.rmbcredit * case when k.dc=a.dc then 1 else -1 end),0) as dfj ,"
                sSQL = sSQL & "isnull(SUM(b.qtydebit * case when k.dc=a.dc then 1 else -1 end),0) as jfs, "
                sSQL = sSQL & "isnull(SUM(b.qtycredit * case when k.dc=a.dc then 1 else -1 end),0) as dfs "
                sSQL = sSQL & " FROM balance b,acode a,acode k  "
                sSQL = sSQL & "where(b.year = " & CurYear
                sSQL = sSQL & "and b.month=" & i
                ' a.acode matches every k whose leading characters equal it, so parents roll up
                ' their children's rows.
                sSQL = sSQL & "And b.acode = k.acode And a.acode = substring(k.acode, 1, DATALENGTH(RTrim(a.acode))))"
                sSQL = sSQL & "group by a.acode,b.month "

                sSQL = sSQL & "union all "

                '期初
                sSQL = sSQL & "SELECT a.acode,b.month,isnull(SUM(b.rmbbalance * case when k.dc=a.dc then 1 else -1 end),0) as qcj,0,0,0,0,0"
                sSQL = sSQL & "FROM balance b,acode a,acode k  "
                sSQL = sSQL & "where(b.year = " & CurYear
                sSQL = sSQL & "and b.month=" & i - 1
                sSQL = sSQL & "And b.acode = k.acode And a.acode = substring(k.acode, 1, DATALENGTH(RTrim(a.acode))))"
                sSQL = sSQL & "group by a.acode,b.month "


                ' The outer group turns the movement row and the opening row into one row per
                ' account.
                sSQL = sSQL & " )  w group by w.acode "

                sSQL = sSQL & "  order by 1,2"


                ' The sixth argument is False only for BegPeriod and True for each later period.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod)) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()

            Next
        Else
            ' First part: each account's opening amount and quantity rolled up over its
            ' descendants, with nine blank project columns so the column count matches the second
            ' part.
            sSQL = "SELECT a.acode"

            For ii = 0 To iMaxProjectCount - 1
                sSQL += ",''"
            Next

            '期初
            sSQL += ",SUM(b.rmbbalance * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sSQL += ",SUM(b.qtybalance * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"

            sSQL = sSQL & " FROM " & fn_TableName("balance b", "")
            sSQL = sSQL & "," & fn_TableName("acode a", "")
            sSQL = sSQL & "," & fn_TableName("acode k", "")
            sSQL = sSQL & " where b.year= " & CurYear
            ' Opening values come from the month before BegPeriod.
            sSQL = sSQL & " and b.month=" & BegPeriod - 1
            sSQL = sSQL & " and b.acode=k.acode"
            sSQL = sSQL & " and a.acode = " & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, CommLib.DBExpand.xSQL_Len(m_DataBaseType, "a.acode"))
            sSQL += " GROUP BY a.acode"

            sSQL += vbCrLf & " union all" & vbCrLf

            sSQL += " SELECT a.acode"

            ' Key B uses levl instead of a property bit; a code of one space becomes a fixed
            ' placeholder.
            sSQL = sSQL & ",case when isnull(a.levl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"

            ' Starts at 1 because index 0, key B, is handled by the column above.
            For ii = 1 To iMaxProjectCount - 1
                sSQL += ",case when (a.property & " & fn_Property(vProjKey(ii)) & ")" & "<>0 then case when b." & vProjKey(ii) & "code = ' ' then '无' else b." & vProjKey(ii) & "code end else NULL end"
            Next

            '期末
            sSQL += ",sum(b.rmbbalance)"
            sSQL += ",sum(b.qtybalance)"

            sSQL += " FROM " & fn_TableName("balance b", "")
            sSQL += " ," & fn_TableName("acode a", "")
            sSQL += " Where year= " & CurYear
            sSQL += " and month=" & BegPeriod - 1
            sSQL += " and a.acode=b.acode"
            ' Second part: accounts with levl above 0 or any project bit set, split by their
            ' project code columns without roll-up.
            sSQL += " and (isnull(a.levl,0)>0"
            For ii = 1 To iMaxProjectCount - 1
                sSQL += " or (a.property & " & fn_Property(vProjKey(ii)) & ")" & "<>0"
            Next
            sSQL += ")"
            ' The same CASE expressions are repeated because SQL Server needs every non-aggregated
            ' select expression in GROUP BY.
            sSQL += " group by a.acode,a.levl,a.property"
            sSQL += ",case when isnull(a.levl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For ii = 1 To iMaxProjectCount - 1
                sSQL += ",case when (a.property & " & fn_Property(vProjKey(ii)) & ")" & "<>0 then case when b." & vProjKey(ii) & "code = ' ' then '无' else b." & vProjKey(ii) & "code end else NULL end"
            Next

            sSQL += vbCrLf & " order by 1"
            ' Sorts by account, then columns 2 to 10, the nine project columns.
            For ii = 0 To iMaxProjectCount - 1
                sSQL += "," & ii + 2
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function

    '会计帐凭证表
    Private Function OnTranGLVoucher() As Boolean

        ' One row per voucher line in CurYear between BegPeriod and EndPeriod, joining header m,
        ' lines b, type t and account a.
        OnTranGLVoucher = False
        Dim i As Integer
        Dim sSQL As String = ""
        sSQL = "SELECT NULL" '公司代码
        sSQL = sSQL & ",m.vdate"
        sSQL = sSQL & ",m.month"
        sSQL = sSQL & ",t.vname"
        sSQL = sSQL & ",m.vno"
        sSQL = sSQL & ",m.vappendix"
        sSQL = sSQL & ",b.acode"
        ' Project columns follow the rules of OnTranGLBal: B from levl, other keys from property
        ' bits, a single space mapped to a placeholder.
        sSQL = sSQL & ",case when isnull(a.levl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
        For i = 1 To iMaxProjectCount - 1
            sSQL += ",case when (a.property &" & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"
        Next
        sSQL = sSQL & ",b.expl"
        ' vdc 1 puts the amount in the debit column and vdc -1 in the credit column; the quantity
        ' columns below split the same way.
        sSQL = sSQL & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0") '事务币分借方 
        sSQL = sSQL & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0") '事务币分贷方 
        sSQL = sSQL & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0") '实物量分借方 
        sSQL = sSQL & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0") '实物量分贷方 
        sSQL = sSQL & ",m.vPrepare"

        sSQL = sSQL & " from " & fn_TableName("hvoucher m", "")
        sSQL = sSQL & "," & fn_TableName("ivoucher b", "")
        sSQL = sSQL & "," & fn_TableName("vtype t", "")
        sSQL = sSQL & "," & fn_TableName("acode a", "")
        sSQL = sSQL & " Where b.year= m.year "
        sSQL = sSQL & " and b.month = m.month"
        sSQL = sSQL & " and b.vtype = m.vtype"
        sSQL = sSQL & " and b.vno = m.vno"
        sSQL = sSQL & " and t.vtype = m.vtype"
        sSQL = sSQL & " and m.year =" & CurYear
        sSQL = sSQL & " and a.acode=b.acode"
        sSQL = sSQL & " and ( m.month between " & BegPeriod & " and " & EndPeriod & ") "
        ' Sorting by month, type, number and line keeps each voucher's lines together and in
        ' order.
        sSQL = sSQL & " Order by m.month,m.vtype,m.vno,b.ino"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

End Class
