' Lists the accounting databases on a SQL Server instance and exports the finance data of the
' checked ones to files through the p8Form export framework. At start the form is set to collect
' from SQL Server databases with finance export only. OnLoadTree finds every database that holds a
' 会计分录 table, reads its company name from 企业信息, and adds one tree node per database carrying its
' account DataRow. Selecting a node points the shared MyP8Client at that database and loads its
' years and the periods 1 to 12. OnTranProc walks the checked nodes, re-points the connection for
' each one and calls the base batch routine. OnMyTranProc writes the definition file and then runs
' the period, project type, project, account, balance and voucher steps in that order, all reading
' the shared year, period and connection fields.
Imports CommLib
Imports CommLib.DBExpand

Public Class frmDZERPSQL

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Filled in OnP8Start and handed to the base form. Its MyP8Client is the one database client
    ''' every query here uses, so whichever method last set ConnectionString decides which database
    ''' the next query reads.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the chosen account database. OnLoadTreeItem and iniTranPar set it, and
    ''' OnLoadYear reads it.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' The account row of the node being loaded or exported. Column 2 holds the database name.
    ''' </summary>
    Dim vAcct As DataRow
    Private m_DataBaseType As DBExpand.eDataBaseType

    Dim pAvi As CommLib.clsProgress            '进度条

    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate, sEndDate, strDate As String
    ''' <summary>
    ''' Copied from the base form at the start of OnMyTranProc and pasted into the SQL of every
    ''' export step.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Result of xSQL_FindDB. Element 0 is a DataTable whose first column holds database names.
    ''' </summary>
    Dim SvAcct As ArrayList = New ArrayList
    ''' <summary>
    ''' Passed to the account, balance and voucher exports. OnTranProjectType resets it to 0, and
    ''' nothing in this form assigns any other value.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter, used as the loop variable in OnTranGLBal.
    ''' </summary>
    Dim i As Integer

    '挂接第三方帐套用的

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start routine runs twice: first with Nothing, then at the end with the filled
        ' settings. The SQL Server and finance-only choices therefore reach the base only after
        ' its first pass.
        Call MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        ' Kept so each account row built in OnLoadAcct can carry it in the DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList          'P8窗体查询<不用>
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Returns immediately, so the result is always the Boolean default, False.
        On Error GoTo E
        Exit Function
E:
    End Function

    ''' <summary>
    ''' 加载东哲ERP帐套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OnLoadAcct() As DataTable
        ' Any runtime error jumps to ErrHand, which shows the message and returns Nothing, the
        ' value set below. OnLoadTree treats Nothing as no accounts.
        On Error GoTo ErrHand
        Dim nCount As Integer
        Dim rtDataTable As DataTable = Nothing
        Dim dt As DataTable
        Dim sConn As String
        Dim strSql As String
        Dim iRow As DataRow
        Dim i As Integer

        OnLoadAcct = Nothing

        ' Connects to master either by server name alone or by IP, instance and port, depending on
        ' bolConWithServer.
        If Me.bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        ' The table name is only a marker for finding account databases. The loop below relies on
        ' element 0 being a table of database names.
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "会计分录")     '此处不一定是财务进销存，所有名字相关的都可以
        nCount = CType(SvAcct(0), DataTable).Rows.Count

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        If nCount > 0 Then
            strSql = ""
            ' Builds one SELECT per database, joined with UNION ALL. For databases A and B this
            ' gives "select distinct 'A','',单位全称,'' from [A].dbo.企业信息 Union All ... [B].dbo.企业信息
            ' order by 1". Quotes are doubled inside the literal and ] is doubled inside the
            ' bracketed name.
            For i = 0 To nCount - 1
                If (i <> 0) Then
                    strSql = strSql & vbNewLine & " Union All " & vbNewLine
                End If
                ' Result columns: 0 is the database name, 1 and 3 are empty, and 2 is the company
                ' full name. The loop below reads items 0 and 2.
                strSql = strSql & " select distinct '" & Convert.ToString(CType(SvAcct(0), DataTable).Rows(i).Item(0)).Replace("'", "''") & "','' "
                strSql = strSql & ",单位全称"
                strSql = strSql & ",''"
                strSql = strSql & " from [" & Convert.ToString(CType(SvAcct(0), DataTable).Rows(i).Item(0)).Replace("]", "]]") & "].dbo.企业信息 "
            Next
            strSql = strSql & " order by 1"

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = strSql
            rtDataTable = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(rtDataTable) OrElse rtDataTable.Rows.Count = 0 Then
                MsgBox("无东哲ERP财务软件帐套信息!", MsgBoxStyle.Information)
                Exit Function
            End If
            ' A row with an empty database name is skipped, but numbering still uses the row
            ' index, so a skipped second row yields 001 then 003.
            For i = 0 To rtDataTable.Rows.Count - 1
                If clsComm.xFormat(rtDataTable.Rows(i).Item(0)) <> "" Then
                    iRow = dt.NewRow

                    ' DispName (column 5) is the tree text read by OnLoadTree. iniTranPar later
                    ' takes the part after "|" as the company name.
                    iRow("ZtBh") = Format(i + 1, "000")                                     '帐套编号
                    iRow("ZtName") = clsComm.xFormat(rtDataTable.Rows(i).Item(2))           '帐套名称
                    iRow("Database") = clsComm.xFormat(rtDataTable.Rows(i).Item(0))         '数据库名称
                    ' Filled from cobServer even when the connection was made by IP.
                    iRow("ServerName") = cobServer.Text '帐套所在服务器

                    iRow("DBType") = m_DataBaseType                                         '帐套类型
                    iRow("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(rtDataTable.Rows(i).Item(2))
                    dt.Rows.Add(iRow)

                End If
            Next
            Return dt
        Else
            MsgBox("无东哲ERP财务软件帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If


ErrHand:

        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo Skip2
Skip2:
        Return OnLoadAcct
    End Function
    ''' <summary>
    ''' 加载年度
    ''' </summary>
    ''' <param name="iStartYear">起始年，固定传入：0</param>
    ''' <param name="iEndYear">结束年，固定传入：0</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iEndYear1 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHand
        Dim vYear As DataTable = Nothing                    '用于取年度信息
        Dim strSql As String = ""
        Dim m As Integer
        Dim sConn As String = ""

        OnLoadYear = False
        ' Years come back ascending. For 2018, 2019 and 2020, iEndYear1 becomes 2018 and iBegYear
        ' becomes 2020, so the base receives the earliest year first and the latest second.
        strSql = "Select distinct 年"
        strSql = strSql & " from 会计分录"
        strSql = strSql & " order by 1"
        ' Uses m_sConn, so the account database must already be chosen. With no rows, control
        ' jumps to ExitSub and the base receives 0 and 0.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql

        vYear = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vYear) OrElse vYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            GoTo ExitSub
        End If
        iEndYear1 = CInt(vYear.Rows(0).Item(0))
        iBegYear = CInt(vYear.Rows(vYear.Rows.Count - 1).Item(0))
ExitSub:

        MyBase.OnLoadYear(iEndYear1, iBegYear)
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo Skip2
Skip2:

    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrHand
        Dim rtDataTable As DataTable = Nothing
        MyBase.OnLoadPeriod(Nothing)

        OnLoadPeriod = False
        Dim arr As ArrayList = New ArrayList

        ' Reads the year the base stored from OnLoadYear. The periods are fixed at 1 to 12
        ' whatever the data holds.
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1   '期间从1开始
        iEndPeriod = 12
        Dim i As Integer
        For i = iBegPeriod To iEndPeriod
            arr.Add(i)
        Next i

ExitSub:
        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo Skip2
Skip2:

    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)          '根据帐套取树
        On Error GoTo errH
        Dim i As Integer
        Dim vItem As TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        MyBase.OnLoadTree(Nothing)

        Dim rtDataTable As DataTable = Nothing


        ' When loading fails, the tree stays empty because it was cleared above.
        rtDataTable = Me.OnLoadAcct
        If rtDataTable Is Nothing Then Exit Sub
        For i = 0 To rtDataTable.Rows.Count - 1
            ' Column 5 is DispName, e.g. "001|company". The DataRow tag is what OnLoadTreeItem and
            ' GetNode test for.
            vItem = Me.TVItems.Nodes.Add(rtDataTable.Rows(i).Item(5))
            vItem.Tag = rtDataTable.Rows(i)
        Next i

        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(TVItems)
        Exit Sub

errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)           '取帐套数据(树节点选择后触发) 
        Dim sComment As String = ""

        ' Only nodes tagged with an account row react. Column 2 of the row is the database name.
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)

            txtCustName.Text = e.Text

            If Me.bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' The connection must be set before the year load, which queries through m_sConn.
            ' Periods come after years because OnLoadPeriod reads the year the base stored.
            Call OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
Skip2:
    End Sub
    ''' <summary>
    ''' Depth-first walk. A checked leaf tagged with an account row starts one export; any other
    ''' node is searched recursively, so checked accounts at any depth export one by one in tree
    ''' order. The result is True only for a match among direct children, because nested results are
    ''' discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked = True AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                Call GetNode(vNode)
            End If
        Next vNode
    End Function
    ''' <summary>
    ''' For node text "001|Acme", sCompanyName becomes "Acme"; text without "|" is used whole. The
    ''' connection is re-pointed before MyBase.OnTranBatch, since the export queries run through
    ''' MyP8Client.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If Me.bolConWithServer = True Then

            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean       '选择科目后点击
        Dim GetStep As p8Form.clsProStep
        ' When validation fails, the method returns False before any progress bar exists.
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)          '建立进度条
        mFormInfo.TranPgr = pAvi
        GetStep = New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep. Each export step below adds one step on success.
        pAvi.xSetProgressStep(GetStep.OnGetSetp, 0)                                          '建立进度条步进数

        Call GetNode(TVItems)

        ' Called once, after every checked account has gone through iniTranPar.
        MyBase.OnTranBatchOK()
        Exit Function

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bContinue As Boolean = False    '是否继续
        Dim iExportCount As Integer
        Dim iCount As Integer
        Dim j As Integer
        Dim bolOK As Boolean = False

        m_dbArr = Nothing

        ' The year, periods and path are copied from the base form. Periods 1 to 12, for example,
        ' give a count of 12 for the definition file.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = Me.mArrExportInfo

        OnMyTranProc = False
        bContinue = False       '有错继续为true，无错不继续为False

        pAvi.xSetTipText("正在创建主文件...")
        ' If the definition file fails, the method returns False and no data step runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            GoTo Skip2
        End If

        pAvi.xAddStep()

        ' Steps run in this fixed order, each only if its file type is selected. A failing step
        ' ends the export before the later ones.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function


        End If

        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()

        OnMyTranProc = True
        Exit Function
Skip2:
    End Function

    ''' <summary>
    ''' 转换会计期间
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean

        Dim strSql As String = ""

        OnTranPeriod = False

        '转换会计期间
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function       '取消了窗体数据转换
        pAvi.xAddStep()
        OnTranPeriod = True

        Exit Function
End_Err:

    End Function


    ''' <summary>
    ''' 导出多个项目分类
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean

        '02.核算项目分类
        Dim strSql As String
        Dim iRdr As DataTable
        Dim i As Integer
        Dim sprojectCode As String
        Dim sprojectName As String
        strSql = ""

        OnTranProjectType = False
        Dim iMaxPCount As Integer


        iMaxProjectCount = 0
        ''1.导入数据
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSql, pAvi) = False Then Exit Function
        If pAvi.xStoped Then Exit Function       '取消了窗体数据转换

        pAvi.xAddStep()
        OnTranProjectType = True


        Exit Function
End_Err:

    End Function

    Private Function OnTranProject() As Boolean
        '03.核算项目
        Dim strSql As String
        Dim iMaxPCount As Integer
        OnTranProject = False
        strSql = ""

        ' As with project types, the query string passed here is empty.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSql, pAvi) = False Then Exit Function

        If pAvi.xStoped Then Exit Function       '取消了窗体数据转换

        pAvi.xAddStep()
        OnTranProject = True

        Exit Function
End_Err:

    End Function

    Private Function OnTranAccount() As Boolean         '转换会计科目
        Dim strSql As String

        OnTranAccount = False
        strSql = ""

        ' The nature is the first character of the code, e.g. '1001' gives '1'. The direction is 1
        ' for 借 and -1 otherwise, followed by a constant 0 column.
        strSql = "SELECT 代码 AS 科目代码"
        strSql = strSql & ",名称 AS 科目名称"
        strSql = strSql & ",SUBSTRING(代码,1,1) AS 科目性质"
        strSql = strSql & ",CASE WHEN 方向='借' THEN 1 ELSE -1 END "
        strSql = strSql & ",0"
        strSql = strSql & " FROM dbo.会计科目"
        strSql = strSql & " Order By 1"


        '1.导入数据
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True

        Exit Function
End_Err:

    End Function


    ''' <summary>
    ''' 转换科目余额表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean   '转换科目余额表（含期初+本年发生额+期末余额）
        Dim strSql As String
        OnTranGLBal = False
        strSql = ""

        ' When OnIsZZGLBal holds, one query is run per period, from BegPeriod to EndPeriod,
        ' through the class-level i.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                ' The inner rows use FX -2 as a placeholder, so MAX(FX) picks the account
                ' direction, 1 or -1, from 会计科目. The balance is opening plus direction × (earlier
                ' debits − earlier credits). For example: 1000 + 1×(300−100) = 1200 for a 借
                ' account, or 1000 − 200 = 800 for a 贷 one. MAX(QJ) is always i.
                strSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE)+MAX(V.FX)*(SUM(DNJFLJJE)-SUM(DNDFLJJE)) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(V.JFLJSL) , SUM(V.DFLJSL) "
                strSql = strSql & " FROM ( "

                ' Opening balances are the 上年结转 rows of CurYear. The code is 科目编码 when it is
                ' positive, otherwise 子目编码.
                strSql = strSql & " SELECT CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END as KMDM,"
                strSql = strSql & i & " AS QJ "
                strSql = strSql & ",-2 AS FX"
                strSql = strSql & ",余额  AS QCYE "
                strSql = strSql & ", 0 AS QCSL "
                strSql = strSql & ", 0 AS JFLJJE "
                strSql = strSql & ", 0 AS DFLJJE "
                strSql = strSql & ", 0 AS DNJFLJJE"
                strSql = strSql & ", 0 AS DNDFLJJE"
                strSql = strSql & ", 0 AS JFLJSL "
                strSql = strSql & ", 0 AS DFLJSL "
                strSql = strSql & " FROM dbo.会计分录"
                strSql = strSql & " WHERE 摘要='上年结转' AND 年=" & CurYear

                strSql = strSql & " UNION ALL "

                ' Debit and credit totals of month i only, excluding the summary rows, become the
                ' period's movement columns.
                strSql = strSql & " SELECT CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END as KMDM,"
                strSql = strSql & i & " AS QJ "
                strSql = strSql & ",-2 AS FX"
                strSql = strSql & ", 0  AS QCYE "
                strSql = strSql & ", 0 AS QCSL "
                strSql = strSql & ", SUM(借方) AS JFLJJE "
                strSql = strSql & ", SUM(贷方) AS DFLJJE "
                strSql = strSql & ", 0 AS DNJFLJJE"
                strSql = strSql & ", 0 AS DNDFLJJE"
                strSql = strSql & ", 0 AS JFLJSL "
                strSql = strSql & ", 0 AS DFLJSL "
                strSql = strSql & " FROM dbo.会计分录"
                strSql = strSql & " WHERE 摘要 NOT IN ('本月合计','上年结转','本年合计') AND 年=" & CurYear
                strSql = strSql & " AND 月=" & i
                strSql = strSql & " GROUP BY (CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END) "
                strSql = strSql & " UNION ALL "

                ' Totals of months before i feed the balance carried into period i. For i = 1
                ' nothing matches, so the balance equals the opening.
                strSql = strSql & " SELECT CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END as KMDM,"
                strSql = strSql & i & " AS QJ "
                strSql = strSql & ",-2 AS FX"
                strSql = strSql & ", 0  AS QCYE "
                strSql = strSql & ", 0 AS QCSL "
                strSql = strSql & ", 0 AS JFLJJE "
                strSql = strSql & ", 0 AS DFLJJE "
                strSql = strSql & ", SUM(借方) AS DNJFLJJE"
                strSql = strSql & ", SUM(贷方) AS DNDFLJJE"
                strSql = strSql & ", 0 AS JFLJSL "
                strSql = strSql & ", 0 AS DFLJSL "
                strSql = strSql & " FROM dbo.会计分录"
                strSql = strSql & " WHERE 摘要 NOT IN ('本月合计','上年结转','本年合计') AND 年=" & CurYear
                strSql = strSql & " AND 月<" & i
                strSql = strSql & " GROUP BY (CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END) "

                strSql = strSql & " UNION ALL "

                ' Supplies each account's direction, matched to the other parts through the shared
                ' KMDM grouping.
                strSql = strSql & " SELECT 代码 as KMDM,"
                strSql = strSql & i & " AS QJ "
                strSql = strSql & ",CASE WHEN 方向='借' THEN 1 ELSE -1 END AS FX"
                strSql = strSql & ", 0  AS QCYE "
                strSql = strSql & ", 0 AS QCSL "
                strSql = strSql & ", 0 AS JFLJJE "
                strSql = strSql & ", 0 AS DFLJJE "
                strSql = strSql & ", 0 AS DNJFLJJE"
                strSql = strSql & ", 0 AS DNDFLJJE"
                strSql = strSql & ", 0 AS JFLJSL "
                strSql = strSql & ", 0 AS DFLJSL "
                strSql = strSql & " FROM dbo.会计科目"
                strSql = strSql & " )V "

                strSql = strSql & " GROUP BY V.KMDM"
                strSql = strSql & " order by 1,2"

                ' The sixth argument is False only for the first period and True for each later
                ' one.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, i > BegPeriod) = False Then Exit Function
                If pAvi.xStoped Then Exit Function  '取消了窗体数据转换
            Next

        Else
            ' Otherwise only the year's opening balances are exported, one row per 上年结转 entry,
            ' with a trailing 0.
            strSql = "SELECT CASE WHEN 科目编码>0 THEN 科目编码 ELSE 子目编码 END"
            strSql = strSql & ",余额 AS 期初余额 "
            strSql = strSql & ",0"
            strSql = strSql & " FROM dbo.会计分录"
            strSql = strSql & " WHERE 摘要='上年结转' AND 年=" & CurYear
            strSql = strSql & " ORDER BY 1"


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped Then Exit Function  '取消了窗体数据转换
        End If

        pAvi.xAddStep()
        OnTranGLBal = True

        Exit Function
End_Err:

    End Function


    ''' <summary>
    ''' 导入记账凭证数据
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String
        OnTranGLVoucher = False
        strSql = ""

        strSql = ""
        strSql = "SELECT NULL"
        ' Joins 年, 月 and 日 with hyphens into the voucher date. The first column is always NULL,
        ' and the quantities and preparer are constants.
        strSql = strSql & ",年+'-'+月+'-'+日 AS 制单日期"
        strSql = strSql & ",月 AS 期间"
        strSql = strSql & ",种类 AS 凭证类型"
        strSql = strSql & ",单号 AS 凭证号码"
        strSql = strSql & ",附件"
        ' Picks the deepest nonzero code. 细目编码 wins when positive; if 细目编码 = 0 and 子目编码 = 100201,
        ' the result is 100201; otherwise 科目编码 is used.
        strSql = strSql & ",CASE WHEN 细目编码>0 THEN 细目编码  WHEN 细目编码=0 AND 子目编码>0 THEN 子目编码 ELSE 科目编码 END AS 科目代码"
        strSql = strSql & ",摘要"
        strSql = strSql & ",借方 AS 借方金额"
        strSql = strSql & ",贷方 AS 贷方金额"
        strSql = strSql & ",0 AS 借方数量"
        strSql = strSql & ",0 AS 贷方数量"
        strSql = strSql & ",'' AS 制单人"
        strSql = strSql & " FROM dbo.会计分录"
        ' Carry-forward and month/year total rows are dropped, leaving only the entries of CurYear
        ' within the chosen periods.
        strSql = strSql & " WHERE 摘要 NOT IN ('上年结转','本月合计','本年合计') AND 年=" & CurYear
        strSql = strSql & " AND 月 BETWEEN " & BegPeriod & " AND " & EndPeriod
        ' Sorted by period, voucher type and voucher number.
        strSql = strSql & "    ORDER BY 3,4,5  "
        '1.导入数据 
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function       '取消了窗体数据转换

        pAvi.xAddStep()

        OnTranGLVoucher = True

        Exit Function
End_Err:

    End Function


    ''' <summary>
    ''' Tests whether the numeric value of the file type is in the list of file types selected for
    ''' export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


End Class
