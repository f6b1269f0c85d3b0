''' <summary>
''' Exports general-ledger data from the company schemas of an Oracle database into text files
''' through the p8Form export framework. OnLoadAcct finds every schema that owns a COMPANY table and
''' lists its companies, and OnLoadTree puts them in the tree. Selecting a node sets the company
''' code, currency, schema and connection string, then reloads years and periods. OnTranProc walks
''' the checked tree nodes, and iniTranPar points the shared connection at each node's schema before
''' calling OnTranBatch. OnMyTranProc then writes the definition file and each selected file type in
''' a fixed order, so that order sets what each later query can use.
''' </summary>
Public Class AccountExportForm
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client runs every query here, so each query
    ''' first sets the connection string and command text on it.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date '公司适用期间的起始日期
    ''' <summary>
    ''' Connection string for the selected company's schema, rebuilt in OnLoadTreeItem and
    ''' iniTranPar from the same form fields as the server-level one in OnLoadAcct.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Schema owner of the selected company; fn_TBName puts it in front of every table name, so it
    ''' must be set before any export query is built.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Row of the AcctData table from the selected tree node; columns are read by position: 0
    ''' company code, 1 name, 2 schema, 8 currency.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' Progress object created in OnTranProc; every export step adds a step to it and stops early
    ''' when xStoped is set.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    '帐套 y 含工作底稿    (暂时封存2)
    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project columns passed to the account, balance and voucher exports, and the number
    ''' of blank columns padded in the balance query.
    ''' </summary>
    Private iMaxProjectCount As Integer = 5
    ''' <summary>
    ''' Class-level counter; OnTranGLBal uses it as its loop variable, so its value changes during
    ''' that export.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String

    Private m_sDriver As String '驱动 同sCnnStr2
    Private sql As String = ""
    ''' <summary>
    ''' Company code used in the WHERE clause of every query, set from column 0 of the selected
    ''' account row.
    ''' </summary>
    Private mCompanyCode As String
    ''' <summary>
    ''' Currency code from column 8 of the account row, used to filter balances by B_SYM.
    ''' </summary>
    Private mCurrencyID As String
    Private iAcctCount As Integer = 0
    Private vProjKey As New ArrayList
    Private StartPrd As Integer = 0

    Private ServiceID As String = ""

#Region "Service"
    ''' <summary>
    ''' Calls the base start first with Nothing, then fills mFormInfo so that the form collects from
    ''' a database, offers only Oracle and only the financial export info, and calls the base start
    ''' again with these settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        '初始化主窗体
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        m_DataBaseType = mFormInfo.eDataBaseType

        Call MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Search and auto search are not used by this form: search returns an empty list and auto
    ''' search reports False.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Builds the AcctData table for the account tree. On an empty result or an error it shows a
    ''' message and returns Nothing, which OnLoadTree checks for.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim dt1 As DataTable = Nothing
        Dim dtAcct As DataTable = Nothing
        Dim dt2 As DataTable = Nothing

        OnLoadAcct = dt1

        '构建帐套内容表;
        Dim row As DataRow
        Dim sqlcon As String     '数据连接字符串
        Dim sql1 As String   '账套获取的sql语句
        Dim x As Integer

        '1.建立帐套选择树结构表
        dtAcct = New DataTable '帐套选择表
        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("ZtBh") '帐套号
        dtAcct.Columns.Add("ZtName") '帐套名称
        dtAcct.Columns.Add("Database") '数据库
        dtAcct.Columns.Add("ServerName") '数据库所在服务器
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtAcct.Columns.Add("UID") '用户ID
        dtAcct.Columns.Add("PWD") '用户密码
        dtAcct.Columns.Add("DispName") '用于树显示帐套
        dtAcct.Columns.Add("CurrencyID") '本位币

        row = dtAcct.NewRow

        '2.获得帐套信息
        If bolConWithServer Then
            ' Two ways to connect, chosen by bolConWithServer: a server name from the combo box,
            ' or IP, instance and port. No schema is given here, because the query only reads the
            ' system catalog.
            sqlcon = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "" _
                                                         , Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sqlcon = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "" _
                                                         , Me.txtIP.Text, Me.txtInstance.Text _
                                                         , Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If


        ' Each owner of a table named COMPANY is treated as one company schema; the owners are
        ' sorted so the union below is built in a stable order.
        sql1 = " select OWNER "
        sql1 = sql1 & " from SYS.ALL_TABLES"
        sql1 = sql1 & " where TABLE_NAME ='COMPANY'"
        sql1 = sql1 & " order by OWNER "
        mFormInfo.MyP8Client.ConnectionString = sqlcon
        mFormInfo.MyP8Client.CommandText = sql1
        dt2 = mFormInfo.MyP8Client.GetDataTable
        sql1 = ""
        If IsNothing(dt2) OrElse dt2.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("无帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        ' Builds one UNION ALL query with one SELECT per schema. Columns are 0 code, 1 display
        ' text, 2 name, 3 currency, 4 schema owner; e.g. owner FIN, code 01, name Head gives
        ' display text "(FIN)01|Head".
        For x = 0 To dt2.Rows.Count - 1
            If sql1 <> "" Then
                sql1 = sql1 & vbCrLf & " union all " & vbCrLf
            End If
            sql1 = sql1 & " select COMPANY_CODE"
            sql1 = sql1 & ",'('" & " || " & "'" & CommLib.clsComm.xFormat(dt2.Rows(x).Item(0)) & "'" & " || " & "')'" _
                & " || " & "COMPANY_CODE || '|' || " & "COMPANY_NAME "
            sql1 = sql1 & ",COMPANY_NAME"
            sql1 = sql1 & ",COMPANY_SYM"
            sql1 = sql1 & ",'" & CommLib.clsComm.xFormat(dt2.Rows(x).Item(0)) & "'"
            sql1 = sql1 & " from " & CommLib.clsComm.xFormat(dt2.Rows(x).Item(0)) & ".COMPANY"
            row.Item("Database") = CommLib.clsComm.xFormat(dt2.Rows(x).Item(0))
        Next

        ' Sorts by the display text, so the tree lists companies by schema first and then by code.
        sql1 = sql1 & vbCrLf & "order by 2"
        mFormInfo.MyP8Client.ConnectionString = sqlcon
        mFormInfo.MyP8Client.CommandText = sql1
        dt1 = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("无帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        '3.将查询到的内容，添加到帐套选择表中
        For x = 0 To dt1.Rows.Count - 1
            ' Rows with an empty company code are skipped. The result columns are mapped by
            ' position: 0 to ZtBh, 2 to ZtName, 4 to Database, 1 to DispName, 3 to CurrencyID.
            If CommLib.clsComm.xFormat(dt1.Rows(x).Item(0)) <> "" Then
                row = dtAcct.NewRow
                row.Item("ZtBh") = CommLib.clsComm.xFormat(dt1.Rows(x).Item(0)) '帐套号
                row.Item("ZtName") = CommLib.clsComm.xFormat(dt1.Rows(x).Item(2)) '帐套名称
                row.Item("Database") = CommLib.clsComm.xFormat(dt1.Rows(x).Item(4)) '数据库
                row.Item("ServerName") = Me.cobServer.Text '数据库所在服务器id
                row.Item("DBType") = m_DataBaseType
                row.Item("UID") = Me.txtUID.Text '用户ID
                row.Item("PWD") = Me.txtPWD.Text '用户密码
                row.Item("DispName") = CommLib.clsComm.xFormat(dt1.Rows(x).Item(1)) '用于树显示帐套
                row.Item("CurrencyID") = CommLib.clsComm.xFormat(dt1.Rows(x).Item(3)) '本位币
                dtAcct.Rows.Add(row)
            End If

        Next
        ' The normal path returns here, before the error label, so the message below only shows
        ' when On Error jumps to L0.
        Return dtAcct

L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Reads the distinct fiscal years of the selected company from the calendar rows with period
    ''' number 0 and hands the lowest and highest to the base class.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        '加载年度信息
        '1.获取年度范围

        On Error GoTo L0
        Dim dt3 As DataTable
        Dim iMinYear As Integer
        Dim iMaxYear As Integer

        ' Uses the class-level sql field and m_sConn, so OnLoadTreeItem must have set the company
        ' code, schema and connection first.
        sql = "select DISTINCT COMPANY_FY "
        sql = sql & " from " & fn_TBName("ACCTCAL", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and p_PNO=0"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        dt3 = mFormInfo.MyP8Client.GetDataTable
        ' When no year rows come back, a message is shown and both bounds stay 0; they are still
        ' passed to the base class.
        If IsNothing(dt3) OrElse dt3.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' Because the query is ordered by year, the first row is the earliest year and the
            ' last row the latest, e.g. 2019, 2020, 2021 give 2019 and 2021.
            iMinYear = dt3.Rows(0).Item(0)
            iMaxYear = dt3.Rows(dt3.Rows.Count - 1).Item(0)
        End If
        '2.获取各年度的起始期间
        '3.调用 Mybase.OnLoadYear 将年度范围及起始期间加载到界面控件
        Call MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function

L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the period numbers above 0 for the year in mFormInfo.iBegYear and hands them to the
    ''' base class; on no rows a message is shown and an empty list is passed.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        '加载期间信息
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)

        Dim sql As String
        Dim dt4 As DataTable = Nothing
        Dim dt5 As DataTable = Nothing
        Dim arrTmp As New ArrayList
        Dim iBegPeriod As Integer
        Dim iEndPeriod As Integer
        Dim x As Integer

        ' Also stored in CurYear, which OnMyTranProc later overwrites from iCurYear before any
        ' export.
        CurYear = mFormInfo.iBegYear
        sql = "select P_PNO"
        sql = sql & ",P_SDATE"
        sql = sql & ",P_EDATE"
        sql = sql & " from " & fn_TBName("ACCTCAL", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and COMPANY_FY = " & CurYear
        sql = sql & " and P_PNO >0"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        dt4 = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt4) OrElse dt4.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            '获取各期间的相关信息
            '1.获得各年度的期间信息
            '2.加载期间信息到期间维护中
            For x = 0 To dt4.Rows.Count - 1
                arrTmp.Add(dt4.Rows(x).Item(0))

            Next
        End If

        Call MyBase.OnLoadPeriod(arrTmp)
        Exit Function
L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)


    End Function

    ''' <summary>
    ''' Rebuilds the tree from OnLoadAcct, one root node per company with the display text as label
    ''' and the whole DataRow as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        '加载账套
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim dt1 As DataTable = Nothing
        Dim i As Integer

        dt1 = OnLoadAcct()
        If IsNothing(dt1) Then Exit Sub

        For i = 0 To dt1.Rows.Count - 1
            ' Column 7 is DispName; the Tag row is what OnLoadTreeItem and iniTranPar read by
            ' position later.
            Dim aNode As TreeNode = TVItems.Nodes.Add(dt1.Rows(i).Item(7))
            aNode.Tag = dt1.Rows(i)
        Next i

        '加载帐套信息树
        TVItems.ExpandAll()
        ' Selects the first account, which is expected to trigger the per-node loading in
        ' OnLoadTreeItem.
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are company nodes; for them the company fields and
    ''' connection are set, then years and periods reloaded.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Positions follow the AcctData columns: 0 ZtBh, 8 CurrencyID, 2 Database, 1 ZtName.
            mCompanyCode = vAcct(0)
            mCurrencyID = vAcct(8)
            mDBName = vAcct(2)

            Me.txtCustName.Text = vAcct(1)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType _
                                                              , mDBName _
                                                              , Me.cobServer.Text, "", "" _
                                                              , Me.txtUID.Text _
                                                              , Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType _
                                                              , mDBName, Me.txtIP.Text, Me.txtInstance.Text _
                                                              , Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            ' Years are loaded before periods, because the period query reads mFormInfo.iBegYear
            ' and uses the connection set just above.
            Call OnLoadYear(0, 0)

            Call OnLoadPeriod(Nothing)
        Else

        End If

    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf tagged with a DataRow is exported at once
    ''' through iniTranPar; any other node is searched recursively.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim i As TreeNode

        ' A checked node with children is not exported itself; only its checked leaf descendants
        ' are.
        For Each i In e.Nodes
            If i.Checked _
                AndAlso i.Nodes.Count = 0 _
                AndAlso i.Tag.GetType Is GetType(DataRow) Then

                GetNode = True
                iniTranPar(i)
            Else
                ' The value returned by the recursive call is not used, so the result of this
                ' function reflects only matches among direct children.
                GetNode(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points all shared state at one company before its export: company code, currency, schema,
    ''' display name and connection string, then starts the batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag

        mCompanyCode = vAcct(0)
        mCurrencyID = vAcct(8)
        mDBName = vAcct(2)

        ' Takes the text after the first "|" as the company name, e.g. "(FIN)01|Head" gives
        ' "Head"; a label without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType _
                                                          , mDBName _
                                                          , Me.cobServer.Text, "", "" _
                                                          , Me.txtUID.Text _
                                                          , Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType _
                                                          , mDBName, Me.txtIP.Text, Me.txtInstance.Text _
                                                          , Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' Sets the connection on the shared client here, because the export queries set only the
        ' command text and rely on this connection.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()

    End Function

    ''' <summary>
    ''' Runs the export: checks input, creates the progress bar, exports each checked company
    ''' through GetNode, then calls OnTranBatchOK. Stops with no export when the input check fails.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '1.验证信息是否完善
        If OnCheckInput() = False Then
            Exit Function
        End If
        '2.创建进度条
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim m_clsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(m_clsProStep.OnGetSetp)

        Call GetNode(TVItems)

        Call Me.OnTranBatchOK()


    End Function

    ''' <summary>
    ''' Reports whether a file type is in the selected list held by mclsExportFileType; OnMyTranProc
    ''' uses it to skip unselected exports.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains((Val(i)))
    End Function

    ''' <summary>
    ''' Exports one company for the year and period range set on the form. It returns True only
    ''' after every selected step succeeds and OnExportOK has been called; any failing step returns
    ''' False at once.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean  '当月数据
        '4.Call OnTran*() 生成 *.txt 文件
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        '生成主文件 TTRADFMT.txt
        pAvi.xSetTipText("正在创建主文件...")
        ' Writes the definition file first; the period count is EndPeriod - BegPeriod + 1, e.g.
        ' periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        '如果有导入基本信息,则将基本信息导出
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then '导出基本信息
            ' The export order matters. OnTranProjectType sets iMaxProjectCount, which the
            ' account, balance and voucher exports rely on. If that file type is not selected,
            ' the count keeps its earlier value, 5 at first.
            Dim bolZZST As Boolean = False

            '导出会计期
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod)
            If bolZZST AndAlso Not OnTranPeriod() Then Exit Function

            '导出项目逻辑类型
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType)
            If bolZZST AndAlso Not OnTranProjectType() Then Exit Function


            '导出项目
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject)
            If bolZZST AndAlso Not OnTranProject() Then Exit Function

            '导出科目表
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount)
            If bolZZST AndAlso Not OnTranAccount() Then Exit Function

            '导出科目余额表
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal)
            If bolZZST AndAlso Not OnTranGLBal() Then Exit Function

            '导出凭证表 iExportInfo
            bolZZST = CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher)
            If bolZZST AndAlso Not OnTranGLVoucher() Then Exit Function


        End If
        ' Reached only when no selected step failed or was stopped.
        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function


    ''' <summary>
    ''' Exports the calendar rows of the selected year whose period numbers lie in the range;
    ''' BETWEEN includes both ends.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        sql = "Select P_PNO"
        sql = sql & ",P_SDATE"
        sql = sql & ",P_EDATE"
        sql = sql & " from " & fn_TBName("ACCTCAL", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and P_PNO between " & BegPeriod & " and " & EndPeriod
        sql = sql & " and COMPANY_FY = " & CurYear
        sql = sql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False
        ' Reset to 5 on each call, matching the five type columns in the account, balance and
        ' voucher queries.
        iMaxProjectCount = 5

        sql = "SELECT distinct 'W','往来核算'"
        sql = sql & " from " & fn_TBName("CUSTOM", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '部门
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT distinct 'O','部门核算'"
        sql = sql & " from " & fn_TBName("GLDEPT", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '人员
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT distinct 'I','人员核算'"
        sql = sql & " from " & fn_TBName("PREMP", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '存货
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT distinct 'C','存货核算'"
        sql = sql & " from " & fn_TBName("itemaster", "")
        sql = sql & " where CORPID = '" & mCompanyCode & "'"

        sql = sql & vbCrLf & " Union All" & vbCrLf
        ' Self-defined types get the code "S" followed by md_id; ids '1' and 'C' are left out.
        sql = sql & " SELECT distinct 'S'||md_id,md_desc"
        sql = sql & " from " & fn_TBName("mcoltype", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and mdattr='D' and md_id!='1' and md_id!='C'"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports all project items of the company in one UNION ALL query with six columns: type code,
    ''' item code, name, parent code, level, and a flag that is 1 for a positive DLVL and 0
    ''' otherwise.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        sql = ""
        '往来
        sql = "select 'W'"
        sql = sql & ",CUSTID"
        sql = sql & ",CNAME"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " from " & fn_TBName("CUSTOM", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '部门
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT 'O'"
        sql = sql & ",DCODE"
        sql = sql & ",CNAME"
        sql = sql & ",PDCODE"
        sql = sql & ",abs(DLVL)"
        ' Departments keep the level as abs(DLVL) and take the flag from the sign, e.g. DLVL -2
        ' gives level 2 and flag 0.
        sql = sql & ",case when DLVL >0 then 1 else 0 end"
        sql = sql & " from " & fn_TBName("GLDEPT", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '人员
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT 'I'"
        sql = sql & ",EMPNO"
        sql = sql & ",CNAME"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " from " & fn_TBName("PREMP", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        '存货
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT 'C'"
        sql = sql & ",ITEMID"
        ' Adds spec and model in brackets when present, e.g. name Bolt, spec M6, no model gives
        ' "Bolt (M6) ".
        sql = sql & ",CNAME || case when SPEC is null then '' else ' (' || SPEC || ') 'end || case when MODEL is null then '' else ' (' || MODEL || ') 'end"
        sql = sql & ",''"
        sql = sql & ",1"
        sql = sql & ",1"
        sql = sql & " from " & fn_TBName("itemaster", "")
        sql = sql & " where CORPID = '" & mCompanyCode & "'"


        '专辅项 1 - 10
        sql = sql & vbCrLf & " Union All" & vbCrLf
        sql = sql & " SELECT 'S'||mdid"
        sql = sql & ",SEGID"
        sql = sql & ",CNAME"
        ' The parent code is the prefix of SEGID as long as the segments before this level, e.g.
        ' level 3 with segment lengths 2 and 2 gives prefix length 4, so "010203" gives "0102". At
        ' level 1 the sum has no rows and is NULL, so the parent is NULL.
        sql = sql & ",substr(SEGID,1,"
        sql = sql & "(select sum(SEGLEN)"
        sql = sql & " From " & fn_TBName("ATTRSEG", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and mdid = glseg1.mdid"
        sql = sql & " and SEGSEQ < abs(glseg1.DLVL)"
        sql = sql & ")"
        sql = sql & ")"
        sql = sql & ",abs(DLVL)"
        sql = sql & ",case when DLVL >0 then 1 else 0 end"
        sql = sql & " from " & fn_TBName("glseg1", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and mdid!='C'"

        ' Sorted by type code, then item code.
        sql = sql & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports the chart of accounts except accounts with ATTR_B '9'. The columns are code, name,
    ''' type, direction (1 when BALTYPE is 0, else -1), the number of project types, then five type
    ''' codes, one per type.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        sql = "SELECT CHART_ID"
        '科目全码
        '科目名称
        sql = sql & ",CHN_DESC"

        '科目类型 1
        sql = sql & ",CHART_TYPE"
        '科目方向 1
        sql = sql & ",case when BALTYPE=0 then 1 else -1 end"

        '需要将专辅项编码转化为S*

        '科目项目类型个数
        sql = sql & ",case when ATTR_W='1' then 1 else 0 end"
        ' Counts the project types of an account, 0 to 5, e.g. ATTR_W '1' and ATTR_S set gives 2,
        ' with type columns W, '', '', '', S plus the ATTR_S code.
        sql = sql & "+case when ATTR_O='1' then 1 else 0 end"
        sql = sql & "+case when ATTR_I='1' then 1 else 0 end"
        sql = sql & "+case when ATTR_C='1' then 1 else 0 end"
        sql = sql & "+case when not ATTR_S is null then 1 else 0 end"
        '项目逻辑类型
        sql = sql & ",case when ATTR_W='1' then 'W' else '' end"
        sql = sql & ",case when ATTR_O='1' then 'O' else '' end"
        sql = sql & ",case when ATTR_I='1' then 'I' else '' end"
        sql = sql & ",case when ATTR_C='1' then 'C' else '' end"
        sql = sql & ",case when not ATTR_S is null then 'S'||ATTR_S else '' end"

        sql = sql & " from " & fn_TBName("ACCTCHART", "")
        sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " And ATTR_B <> '9'"
        sql = sql & " order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports opening balances. Which layout is used is chosen by OnIsZZGLBal: one query per
    ''' period with debit and credit totals, or one query for the first period split by project.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""

        OnTranGLBal = False
        '科目期初余额表(包到2000)
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then  '期别合一综合
            ' Runs one query per period from BegPeriod to EndPeriod, using the class-level counter
            ' i; the period number is written as the month column.
            For i = BegPeriod To EndPeriod
                sql = " select CHART_ID ,"
                sql = sql & i & " as month "
                sql = sql & ", B_BAL "
                sql = sql & ", 0 Q_BAL"
                sql = sql & ", B_CR"
                sql = sql & ", B_DR"
                sql = sql & ", 0 as ljjfsl"
                sql = sql & ", 0 as ljdfsl"
                sql = sql & " from " & fn_TBName("GLBAL", "")
                sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
                sql = sql & " and COMPANY_FY = " & CurYear
                sql = sql & " and B_PNO = " & i
                sql = sql & " and B_SYM = '" & mCurrencyID & "'"
                sql = sql & vbCrLf & " order by 1"
                ' The flag is False only for the first period's call and True for each later one,
                ' so all periods go to the same file type in order.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Account-level rows get as many blank project columns as iMaxProjectCount, which with
            ' 5 gives the same column count as the project rows below, as UNION ALL needs.
            sql = " select CHART_ID"
            For i = 1 To iMaxProjectCount
                sql = sql & ", ' '"
            Next
            '本行余额
            sql = sql & ",B_BAL"
            sql = sql & ",0 Q_BAL"
            sql = sql & " from " & fn_TBName("GLBAL", "")
            sql = sql & " where COMPANY_CODE = '" & mCompanyCode & "'"
            sql = sql & " and COMPANY_FY = " & CurYear
            sql = sql & " and B_PNO = " & BegPeriod
            sql = sql & " and B_SYM = '" & mCurrencyID & "'"
            sql = sql & vbCrLf & " Union All" & vbCrLf
            sql = sql & " select b.CHART_ID"
            ' The project balance table holds the text 'NULL' for an unused project; it becomes
            ' '无' when the account uses that project type and SQL NULL otherwise.
            sql = sql & ",case when b.CUSTID = 'NULL' then case when a.ATTR_W='1' then '无' else NULL end else b.CUSTID end"
            sql = sql & ",case when b.DCODE  = 'NULL' then case when a.ATTR_O='1' then '无' else NULL end else b.DCODE  end"
            sql = sql & ",case when b.EMPNO  = 'NULL' then case when a.ATTR_I='1' then '无' else NULL end else b.EMPNO  end"
            sql = sql & ",case when b.ITEMID = 'NULL' then case when a.ATTR_C='1' then '无' else NULL end else b.ITEMID end"
            sql = sql & ",case when b.SEGID  = 'NULL' then case when not a.ATTR_S is null then '无' else NULL end else b.SEGID  end"
            sql = sql & ",sum(b.B_BAL)"
            sql = sql & ",sum(b.Q_BAL)"
            sql = sql & " from " & fn_TBName("GLATRBAL", "") & " b"
            sql = sql & " ," & fn_TBName("ACCTCHART", "") & " a"
            sql = sql & " where a.COMPANY_CODE = '" & mCompanyCode & "'"
            sql = sql & " and b.COMPANY_CODE = '" & mCompanyCode & "'"
            sql = sql & " and b.COMPANY_FY = " & CurYear
            sql = sql & " and b.B_PNO = " & BegPeriod
            ' Only accounts with LEVEL_ID above 0 and at least one project type give project rows,
            ' summed per account and project code set.
            sql = sql & " and a.LEVEL_ID > 0"
            sql = sql & " and b.B_SYM = '" & mCurrencyID & "'"
            sql = sql & " and a.CHART_ID=b.CHART_ID"
            sql = sql & " and (a.ATTR_W='1'"
            sql = sql & " or a.ATTR_O='1'"
            sql = sql & " or a.ATTR_I='1'"
            sql = sql & " or a.ATTR_C='1'"
            sql = sql & " or not a.ATTR_S is null)"
            sql = sql & " group by b.CHART_ID"
            sql = sql & ",case when b.CUSTID = 'NULL' then case when a.ATTR_W='1' then '无' else NULL end else b.CUSTID end"
            sql = sql & ",case when b.DCODE  = 'NULL' then case when a.ATTR_O='1' then '无' else NULL end else b.DCODE  end"
            sql = sql & ",case when b.EMPNO  = 'NULL' then case when a.ATTR_I='1' then '无' else NULL end else b.EMPNO  end"
            sql = sql & ",case when b.ITEMID = 'NULL' then case when a.ATTR_C='1' then '无' else NULL end else b.ITEMID end"
            sql = sql & ",case when b.SEGID  = 'NULL' then case when not a.ATTR_S is null then '无' else NULL end else b.SEGID  end"
            sql = sql & " order by 1"
            ' Adds the project columns to the sort, e.g. with 5 projects the clause ends "order by
            ' 1,2,3,4,5,6".
            For i = 1 To iMaxProjectCount
                sql = sql & "," & CStr(i + 1)
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports the voucher lines of the year in the period range, each joined to its header and to
    ''' its account, with empty project codes filled in as in the balance export.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = ""
        ' The first column is a NULL placeholder; the rest are date, period, voucher type text,
        ' voucher number and the line details.
        sql = "SELECT NULL"
        sql = sql & ",h.V_DATE"
        sql = sql & ",h.V_PNO"
        '凭证类型
        sql = sql & ",(select TYPE_DESC "
        sql = sql & " from " & fn_TBName("VOUTYPE", "")
        sql = sql & " where V_TYPE = h.V_TYPE)"
        sql = sql & ",h.V_NO"
        '摘要
        sql = sql & ",h.V_PS"
        '科目编号
        sql = sql & ",v.V_CHART_ID"
        '往来编号
        sql = sql & ",case when v.V_MCODE is null then case when a.ATTR_W='1' then '无' else NULL end else v.V_MCODE end"
        '部门编号
        sql = sql & ",case when v.VITEM8  is null then case when a.ATTR_O='1' then '无' else NULL end else v.VITEM8  end"
        '人员编号
        sql = sql & ",case when v.VAMT20  is null then case when a.ATTR_I='1' then '无' else NULL end else v.VAMT20  end"
        '存货编号
        sql = sql & ",case when v.VITEM10 is null then case when a.ATTR_C='1' then '无' else NULL end else v.VITEM10 end"
        '专辅项编号
        sql = sql & ",case when v.VITEM7  is null then case when not a.ATTR_S is null then '无' else NULL end else v.VITEM7 end"
        '备注
        sql = sql & ",v.V_DESC"
        '借方金额
        sql = sql & ",case when v.V_CR_DR=0 then v.V_D_AMT else 0 end"
        '贷方金额
        sql = sql & ",case when v.V_CR_DR=1 then v.V_D_AMT else 0 end"
        '借方数量
        sql = sql & ",case when v.V_CR_DR=0 then v.V_QTY else 0 end"
        '贷方数量
        sql = sql & ",case when v.V_CR_DR=1 then v.V_QTY else 0 end"
        '制单人编号
        sql = sql & ",h.V_OPERATOR"

        ' The alias is passed inside the table name, so fn_TBName puts the schema in front of the
        ' name and the alias stays after it, e.g. "FIN.DLBKSH h".
        sql = sql & " from " & fn_TBName("DLBKSH h", "")
        sql = sql & ", " & fn_TBName("DLBKS v", "")

        sql = sql & ", " & fn_TBName("ACCTCHART a", "")

        sql = sql & " where h.COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and a.COMPANY_CODE = '" & mCompanyCode & "'"
        sql = sql & " and h.COMPANY_FY = " & CurYear
        sql = sql & " and h.V_PNO between " & BegPeriod & " and " & EndPeriod
        sql = sql & " and h.COMPANY_CODE = v.COMPANY_CODE"
        sql = sql & " and h.COMPANY_FY = v.COMPANY_FY"
        sql = sql & " and h.V_TYPE = v.V_TYPE"
        sql = sql & " and h.V_PNO = v.V_PNO"
        sql = sql & " and h.V_NO = v.V_NO"
        sql = sql & " and v.V_CHART_ID = a.CHART_ID"
        ' Orders by date, voucher type text and voucher number, then by line sequence. Debit and
        ' credit are split by V_CR_DR, e.g. amount 100 with V_CR_DR 1 gives debit 0 and credit
        ' 100.
        sql = sql & " order by 2,4,5 ,v.V_SEQ"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Qualifies a table with the selected schema for Oracle, which OnP8Start sets; e.g. schema FIN
    ''' and GLBAL give "FIN.GLBAL". Other types use the bare name, and a non-empty alias is added
    ''' after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        '表名增加库名前缀
        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function


End Class
