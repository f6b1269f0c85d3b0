' Lists SQL Server databases that contain company data, shows each company as a checkable tree
' node, and exports the checked companies' general-ledger data to files. Picking a company node
' loads its year range and then its period range from the voucher headers, so the year and period
' choices match that company's data. Exporting walks the tree, builds a connection string for each
' checked company, and starts a batch. Each batch writes a define file and then runs the selected
' period, project, account, balance and voucher steps in a fixed order. m_Curdbname,
' m_CompanyCode, vAcct and m_sConn are shared state, set on each selection or export and read by
' the later steps.
Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.ModPub
Imports p8Form.clsP8FormProc

Public Class SqlExportForm
    ''' <summary>
    ''' Form settings passed to the base form. The base form's database client, MyP8Client, is
    ''' reused for every query here by resetting its ConnectionString and CommandText before each
    ''' call.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The sys_company row of the company last selected or exported. Later steps read column 0
    ''' (company_code) from it when m_CompanyCode is still empty.
    ''' </summary>
    Private vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These three start from the shared year and period values and are read again in OnMyTranProc,
    ''' so changes made in the form after loading are picked up at export time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string set by OnLoadYear, OnLoadAcct or iniTranPar. OnLoadPeriod uses it without
    ''' rebuilding it, so OnLoadYear must run first, as OnLoadTreeItem does.
    ''' </summary>
    Dim m_sConn As String
    Dim m_Curdbname As String
    Dim m_CompanyCode As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base form is started once with Nothing, then again with mFormInfo after it is set to
        ' database collection, the financial export option and SQL Server.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Returns at once, so the result is always False and no automatic search takes place.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Ignores the database list it receives and passes on a one-item list holding m_sFile instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim d As New ArrayList
        d.Add(m_sFile)
        MyBase.OnTranTableProc(d, v)
    End Sub
    ''' <summary>
    ''' Returns without exporting if input checking fails. Otherwise it attaches a one-bar progress
    ''' window to mFormInfo, sets its step count from the step helper, exports every checked company
    ''' and then finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim ProcStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProcStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function


    ''' <summary>
    ''' Builds two levels: one node per database found, tagged with the database name, and under it
    ''' one node per company, tagged with its sys_company row. Company nodes are what GetNode and
    ''' OnLoadTreeItem look for.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Dim vNodeDB As TreeNode
        Dim vNode As TreeNode
        Dim DB As DataTable
        Dim Acct As DataTable
        '加载数据库
        TVItems.Nodes.Clear()
        DB = OnLoadDB()
        If DB.Rows.Count = 0 Then Exit Sub
        '加载依存表
        Dim i1 As Integer
        Dim i2 As Integer
        For i1 = 0 To DB.Rows.Count - 1
            vNodeDB = TVItems.Nodes.Add(DB.Rows(i1)(0))
            vNodeDB.Tag = DB.Rows(i1)(0)
            ' OnLoadAcct reads m_Curdbname, so it has to be set before the call for each database.
            m_Curdbname = DB.Rows(i1)(0)
            Acct = OnLoadAcct()
            If IsNothing(Acct) OrElse Acct.Rows.Count = 0 Then Continue For

            Acct.TableName = "AcctData"
            '加载科目代码
            For i2 = 0 To Acct.Rows.Count - 1
                ' Column 1 is the "code | name" text built in OnLoadAcct; the name after the bar
                ' is split out again when the node is selected or exported.
                vNode = vNodeDB.Nodes.Add(Acct.Rows(i2)(1))
                vNode.Tag = Acct.Rows(i2)
            Next i2
            vNodeDB.Expand() '加载科目显示
        Next i1
        ' The company level is fixed at 1 before the first company is selected.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only company nodes, whose Tag is a DataRow, change the selection; database nodes, tagged
    ''' with a string, are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' The parent's Tag is the database name, so selecting a company also switches the
            ' database used by the year and period queries.
            m_Curdbname = e.Parent.Tag.ToString
            m_CompanyCode = vAcct(0).ToString
            ' With text "01 | Head Office", the name becomes "Head Office"; text without a bar is
            ' used whole.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            ' Years are loaded before periods because OnLoadPeriod uses the start year and the
            ' connection string that OnLoadYear sets.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Connects to the master database, either by server name or by IP, instance and port. It asks
    ''' CommLib for the databases, passing the sys_company table name, and returns the first item of
    ''' the result as a table. On any error it shows the message and returns an empty table.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        On Error GoTo L0
        '查找服务所有数据库
        Dim ips As String = ""
        Dim UID As String = ""

        Dim s_expr As New ArrayList
        Dim dt As New DataTable
        Dim clist As New ArrayList
        Dim retTable As DataTable = dt
        ' An empty server box ends the lookup silently when connecting by server name. The empty
        ' table makes OnLoadTree stop.
        If bolConWithServer AndAlso cobServer.Text = "" Then
            Return retTable
        End If
        '数据库连接串
        If bolConWithServer Then
            '非初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
           "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            '初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                      "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        clist = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "sys_company", 0)

        dt = CType(clist(0), DataTable)

        ' The empty table is still returned after the warning, so OnLoadTree adds no nodes.
        If dt.Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return dt

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return retTable

    End Function
    ''' <summary>
    ''' Returns the sys_company rows of the database in m_Curdbname, or Nothing when no name is set,
    ''' no rows come back or an error occurs. OnLoadTree skips a database when it gets Nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sSql As String
        Dim retTable As DataTable = Nothing

        If m_Curdbname = "" Then Return retTable
        '数据库连接串
        If bolConWithServer Then
            '非初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
               m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            '初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
               m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSql = "select company_code"
        ' The second column is the code and name joined by " | ". For example, code 01 and name
        ' Head Office give "01 | Head Office".
        sSql = sSql & " ,company_code+' | '+company_name"
        sSql = sSql & " ,company_name"
        sSql = sSql & " from sys_company"
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        retTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(retTable) OrElse retTable.Rows.Count = 0 Then
            MsgBox("该数据库帐套信息已经丢失!", MsgBoxStyle.Critical, "")
            ' Exit Function returns the function's unset value, Nothing, not retTable.
            Exit Function
        End If
        Return retTable

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Walks the tree depth first. A checked node that has no children and holds a DataRow is
    ''' exported through iniTranPar. Any other node is searched further, so an unchecked database
    ''' node still has its checked companies exported. Results from the recursive calls are not
    ''' used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each mNode As System.Windows.Forms.TreeNode In e.Nodes
            If mNode.Checked AndAlso mNode.Nodes.Count = 0 AndAlso mNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(mNode)
            Else
                GetNode(mNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets the shared company state from the node, points the client at that company's database
    ''' and starts a batch for it. The database name comes from the parent's Text, which OnLoadTree
    ''' sets to the same value as its Tag.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        m_Curdbname = e.Parent.Text
        m_CompanyCode = vAcct(0).ToString
        If m_Curdbname = "" Then Exit Function
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '数据库连接串
        If bolConWithServer Then
            '非初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, _
           cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            '初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, _
                       txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Runs with the connection string set just above, so the export steps query this company's
        ' database.
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Finds the earliest and latest year in this company's voucher headers and gives them to the
    ''' base form. The first four characters of period_code are the year.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Int32, ByVal iEndYear As Int32) As Boolean
        On Error GoTo L0
        Dim sSql As String
        Dim vTable As DataTable
        Dim vMinYear As Integer
        Dim vMaxYear As Integer
        ' The base year list is reset with 0,0 first, so a failed lookup leaves no years from the
        ' previous company.
        MyBase.OnLoadYear(0, 0)
        If m_Curdbname = "" Then Exit Function
        If m_CompanyCode = "" Then
            m_CompanyCode = vAcct(0).ToString
        End If
        '数据库连接串
        If bolConWithServer Then
            '非初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, _
           cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            '初始化帐号
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, _
                       txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSql = "Select min(SUBSTRING(period_code,1,4))"
        sSql = sSql & ",max(SUBSTRING(period_code,1,4))"
        sSql = sSql & " from gl_voucher_head"
        sSql = sSql & " where company_code='" & Replace(m_CompanyCode, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vTable = mFormInfo.MyP8Client.GetDataTable
        ' An aggregate without GROUP BY returns one row even when no voucher matches, so the
        ' values go through xFormat. When this message is shown, both years stay 0.
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            vMinYear = CInt(xFormat(vTable.Rows(0)(0), iDataFormat.iInteger, Nothing, 0))
            vMaxYear = CInt(xFormat(vTable.Rows(0)(1), iDataFormat.iInteger, Nothing, 0))
        End If
        MyBase.OnLoadYear(vMinYear, vMaxYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the period list from the months used in the start year's vouchers. Characters 6 and 7
    ''' of a 'YYYY/MM' period_code are the month.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim sSql As String
        Dim vTable As Object
        Dim vMinPeriod As Integer
        Dim vMaxPeriod As Integer
        Dim arr As New ArrayList
        If m_CompanyCode = "" Then
            m_CompanyCode = vAcct(0).ToString
        End If
        '取年初期末期间
        sSql = "select min(SUBSTRING(period_code,6,2))"
        sSql = sSql & ",max(SUBSTRING(period_code,6,2))"
        sSql = sSql & " from gl_voucher_head"
        sSql = sSql & " where SUBSTRING(period_code,1,4)='" & mFormInfo.iBegYear & "'"
        sSql = sSql & " and company_code='" & Replace(m_CompanyCode, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            vMinPeriod = CInt(xFormat(vTable.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0))
            vMaxPeriod = CInt(xFormat(vTable.Rows(0).Item(1), iDataFormat.iInteger, Nothing, 0))
        End If
        ' Zero or a negative value means nothing usable was found. The range then falls back to
        ' months 1 to 12.
        If vMinPeriod <= 0 Then vMinPeriod = 1
        If vMaxPeriod <= 0 Then vMaxPeriod = 12
        ' For months 3 to 9 this gives "03", "04", …, "09". Each item is zero-padded to two
        ' digits.
        For i = vMinPeriod To vMaxPeriod
            arr.Add(Strings.Format(i, "00"))
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#Region "增量转换"

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear through the export class and advances the progress
    ''' bar. It returns False if writing fails or the user stops the export.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, _
                 mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True

    End Function
    '导出项目类别
    Private Function OnTranProjectType() As Boolean
        ' No query is passed, and the same single-step pattern is used for project types and,
        ' below, for projects.
        Dim sSql As String = ""
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, _
         mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True

    End Function
    '导出项目
    Private Function OnTranProject() As Boolean
        ' Same pattern as project types, with the project file type.
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, _
                   mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

    End Function

    ''导出科目
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        If m_CompanyCode = "" Then
            m_CompanyCode = vAcct(0).ToString
        End If

        ' The first part of the UNION selects detail accounts that have no matching row in
        ' gl_acct_tree. The second part adds every tree account, so each account code comes from
        ' one source only.
        sSql = "SELECT gl_acct_deti.acct_code"
        ' Keeps only the text after the last '/'. For 'Assets/Cash/Bank', REVERSE finds '/' at
        ' position 5, so RIGHT returns the last 4 characters, 'Bank'.
        sSql = sSql & ",CASE WHEN CHARINDEX('/', REVERSE(gl_acct_deti.acct_desc), 1) > 0 THEN RIGHT(gl_acct_deti.acct_desc, CHARINDEX('/', REVERSE(gl_acct_deti.acct_desc), 1) - 1) ELSE gl_acct_deti.acct_desc END"
        sSql = sSql & ",gl_acct_deti.acct_type"
        ' A debit balance flag 'D' is written as 1; any other flag, including NULL, is written as
        ' -1.
        sSql = sSql & ",CASE WHEN gl_acct_deti.balance_flag = 'D' THEN 1 ELSE - 1 END AS EXPR1 "
        sSql = sSql & ",0 AS EXPR2 "
        sSql = sSql & " FROM gl_acct_deti left outer join gl_acct_tree on gl_acct_deti.company_code=gl_acct_tree.company_code and  gl_acct_deti.acct_code=gl_acct_tree.acct_code "
        sSql = sSql & " WHERE gl_acct_deti.company_code='" & Replace(m_CompanyCode, "'", "''") & "' and gl_acct_tree.acct_code is null"
        sSql = sSql & " UNION ALL"
        sSql = sSql & " SELECT acct_code"
        sSql = sSql & ",CASE WHEN CHARINDEX('/', REVERSE(acct_desc), 1) > 0 THEN RIGHT(acct_desc, CHARINDEX('/', REVERSE(acct_desc), 1) - 1) ELSE acct_desc END"
        sSql = sSql & ",acct_type"
        sSql = sSql & ",CASE WHEN balance_flag = 'D' THEN 1 ELSE - 1 END AS EXPR1 "
        sSql = sSql & ",0 AS EXPR2 "
        sSql = sSql & " FROM  gl_acct_tree "
        sSql = sSql & " WHERE (company_code = '" & Replace(m_CompanyCode, "'", "''") & "')"
        sSql = sSql & " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, _
                           mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True


    End Function

    '导出总账初始数
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        If m_CompanyCode = "" Then
            m_CompanyCode = CStr(vAcct(0))
        End If

        ' When the monthly balance mode is on, one query runs for each period from BegPeriod to
        ' EndPeriod. Each query gives every account its initial amounts plus that month's debit
        ' and credit totals. Otherwise only the initial amounts at BegPeriod are exported, in one
        ' query.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' With BegPeriod 3 and EndPeriod 5, three queries run and the progress bar advances
            ' three times.
            For j As Integer = BegPeriod To EndPeriod
                sSql = "SELECT ltrim(rtrim(a.acct_code))"
                ' The period number is placed in the query as a literal second column, so each row
                ' carries its own month.
                sSql = sSql & " ," & j & ""
                sSql = sSql & " ,a.amt_initial  "
                sSql = sSql & " ,a.quant_initial "
                sSql = sSql & " ,isnull(v.JFJE,0)"
                sSql = sSql & " ,isnull(v.DFJE,0)"
                sSql = sSql & " ,isnull(v.JFSL,0)"
                sSql = sSql & " ,isnull(v.DFSL,0)"
                sSql = sSql & " FROM (SELECT distinct acct_code,amt_initial,quant_initial,company_code,period_code,d_amt,c_amt from gl_query_gl_acct) a "
                sSql = sSql & " left join ("
                '期初数
                sSql = sSql & " Select a.acct_code"
                sSql = sSql & " ,sum(CASE WHEN a.d_c_flag = 'D' THEN a.amt ELSE 0 END) JFJE"
                sSql = sSql & " ,sum(CASE WHEN a.d_c_flag = 'C' THEN a.amt ELSE 0 END) DFJE"
                sSql = sSql & " ,sum(CASE WHEN a.d_c_flag = 'D' THEN a.quant ELSE 0 END) JFSL"
                sSql = sSql & " ,sum(CASE WHEN a.d_c_flag = 'C' THEN a.quant ELSE 0 END) DFSL"
                sSql = sSql & " FROM gl_voucher_detail a LEFT join  gl_voucher_head b "
                sSql = sSql & " ON a.company_code = b.company_code and a.voucher_id = b.voucher_id  "
                sSql = sSql & " WHERE b.company_code = '" & Replace(m_CompanyCode, "'", "''") & "'"
                ' Period codes are compared as 'YYYY/MM' text: CurYear padded to four digits, a
                ' slash, then j padded to two, e.g. j = 3 gives '…/03'.
                sSql = sSql & " and b.period_code = '" & Strings.Format(CurYear, "0000") & "/" & Strings.Format(j, "00") & "'"
                sSql = sSql & " group by a.acct_code) v"
                sSql = sSql & " on a.acct_code=v.acct_code"
                sSql = sSql & " where a.company_code = '" & Replace(m_CompanyCode, "'", "''") & "' and a.period_code='" & Strings.Format(CurYear, "0000") & "/" & Strings.Format(j, "00") & "'"
                sSql = sSql & " and a.acct_code<>'' "
                sSql = sSql & " ORDER BY 1,2"


                ' The flag is False only for the first period and True for later ones, so all
                ' periods go to the same balance file type in turn.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
                            mFormInfo.MyP8Client, sSql, pAvi, j > BegPeriod, 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            Next
        Else
            '期初数
            sSql = "SELECT ltrim(rtrim(a.acct_code))"
            sSql = sSql & ",a.amt_initial  "
            sSql = sSql & ",a.quant_initial "
            sSql = sSql & " FROM (SELECT distinct acct_code,amt_initial,quant_initial,company_code,period_code,d_amt,c_amt from gl_query_gl_acct) a  "
            sSql = sSql & " where a.company_code = '" & Replace(m_CompanyCode, "'", "''") & "' and a.period_code='" & Strings.Format(CurYear, "0000") & "/" & Strings.Format(BegPeriod, "00") & "'"
            sSql = sSql & " and a.acct_code<>'' "
            sSql = sSql & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
                          mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    ''导出总账凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        If m_CompanyCode = "" Then
            m_CompanyCode = CStr(vAcct(0))
        End If

        ' The first column is always NULL. The rest gives the date, the two-digit month, the
        ' description, the voucher number, a constant 0, the account, the summary, the debit and
        ' credit amounts, the quantities and input_desc.
        sSql = "SELECT NULL"
        ' Slashes in the stored date are replaced with dashes.
        sSql = sSql & ",replace(gl_voucher_head.voucher_date,'/','-')"
        sSql = sSql & ",RIGHT(gl_voucher_head.period_code, 2)"
        sSql = sSql & ",gl_voucher_head.voucher_desc"
        sSql = sSql & ",gl_voucher_head.voucher_no"
        sSql = sSql & ",0"
        sSql = sSql & ",gl_voucher_detail.acct_code"
        sSql = sSql & ",gl_voucher_detail.summary"
        sSql = sSql & ",CASE WHEN gl_voucher_detail.d_c_flag = 'D' THEN gl_voucher_detail.amt ELSE 0 END"
        sSql = sSql & ",CASE WHEN gl_voucher_detail.d_c_flag = 'C' THEN gl_voucher_detail.amt ELSE 0 END"
        sSql = sSql & ",CASE WHEN gl_voucher_detail.d_c_flag = 'D' THEN gl_voucher_detail.quant ELSE 0 END"
        sSql = sSql & ",CASE WHEN gl_voucher_detail.d_c_flag = 'C' THEN gl_voucher_detail.quant ELSE 0 END"
        sSql = sSql & ",gl_voucher_head.input_desc"
        sSql = sSql & " FROM gl_voucher_detail LEFT join  gl_voucher_head ON gl_voucher_detail.company_code = gl_voucher_head.company_code and gl_voucher_detail.voucher_id = gl_voucher_head.voucher_id "
        sSql = sSql & " WHERE gl_voucher_head.company_code = '" & Replace(m_CompanyCode, "'", "''") & "'"
        sSql = sSql & " and left(gl_voucher_head.period_code,4) = '" & Strings.Format(CurYear, "0000") & "'"
        ' The bounds are not quoted, so the two-character month is compared with them as a number;
        ' 03 and 05 select months 3 to 5.
        sSql = sSql & " and right(gl_voucher_head.period_code,2) between " & Strings.Format(BegPeriod, "00") & " and " & Strings.Format(EndPeriod, "00")
        ' Rows are sorted by month, description and voucher number, then by detail seq_no, so the
        ' lines of each voucher stay together and in order.
        sSql = sSql & " ORDER BY 3,4,5, gl_voucher_detail.seq_no"


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, _
                       mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()


        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Runs one company's export. It reloads the year, periods, path and options from the shared
    ''' values, writes the define file, then runs the selected steps. On any error it writes the
    ''' message to the log in the export path and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        ' Inclusive count: periods 3 to 5 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1

        pAvi.xSetTipText("正在创建主文件...")
        ' A failure here ends the export before any data step, without a log entry.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, _
                iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Each later step runs only when the init-data option is chosen and its file type is
        ' selected. A failed or stopped step ends the export before the rest and OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then        '年度
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then  '项目类别
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then      '项目
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then  '科目
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then       '总账初始数
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then   '凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True

L0:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' True when the given file type is one of the selected export file types; the enum value goes
    ''' through Val before the lookup.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region
End Class
