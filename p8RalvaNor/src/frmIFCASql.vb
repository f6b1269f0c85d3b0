' Reads a SQL Server general-ledger database and exports one or more of its account sets through
' the base form's export class. OnLoadTree finds the databases that hold GL_AccountSetting and
' lists their account sets under them. Choosing an account node in OnLoadTreeItem builds the
' connection string and loads that set's years and periods. OnTranProc walks the tree and hands
' each checked account to iniTranPar, which runs one base batch per account. OnMyTranProc copies
' the chosen year and periods and runs the exports in a fixed order. Every query reads the shared
' fields m_sConn, m_PK_Acct, CurYear, BegPeriod and EndPeriod, so they must be set first.
Imports p8Form
Imports CommLib
Public Class frmIFCASql

#Region " 自动生成的代码 "
    ''' <summary>
    ''' Settings passed to the base in OnP8Start. Its MyP8Client is the single data client; each
    ''' query here overwrites its ConnectionString and CommandText before running.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date

    ''' <summary>
    ''' Connection string to the selected account-set database. OnLoadTreeItem, OnLoadAcct and
    ''' iniTranPar rebuild it from mDBName and the login fields.
    ''' </summary>
    Private m_sConn As String = "" '获取连接字符串


    ''' <summary>
    ''' Name of the database being handled. OnLoadAcct returns an empty table while it is blank.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' AccountSettingID from column 0 of the chosen account row. It is joined into each WHERE
    ''' clause as text, so it must be set before any year, period or export query.
    ''' </summary>
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Row from the GL_AccountSetting query, kept in an account node's Tag.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Every OnTran export reads it, so OnTranProc must run
    ''' before them.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    '需要导出的变量
    Dim CurYear As Int32
    ''' <summary>
    ''' BegPeriod and EndPeriod are inclusive month bounds. From 3 to 5, OnMyTranProc passes 5-3+1 =
    ''' 3 periods.
    ''' </summary>
    Dim BegPeriod As Int32
    Dim EndPeriod As Int32
    ''' <summary>
    ''' Export kinds chosen on the base form. OnMyTranProc acts only when the financial kind is
    ''' present.
    ''' </summary>
    Dim iExportInfo As System.Collections.ArrayList
    ''' <summary>
    ''' Passed as the count argument to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

#End Region
    ''' <summary>
    ''' The base is called first with Nothing and then again once mFormInfo names SQL Server as the
    ''' only database type, database collection and financial export.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '调用前恢复界面上的选择信息...
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Auto search is turned off: this returns False, and OnP8Search below returns an empty list.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function
    '虚函数加载数据库树
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
3:      On Error GoTo 1

        '函数功能：加载BS树
        Dim dt As New DataTable
        Dim dtdb As New DataTable
        Dim i As Integer
        Dim tn As TreeNode
        Dim iArr As System.Collections.ArrayList
        Dim j As Integer
        Dim tnDb As TreeNode

        ' Rebuilds the tree. Each database gets a top node whose Tag is its name, and each account
        ' set gets a child whose Tag is its DataRow. Any error jumps to label 1 and leaves without
        ' a message.
        TVItems.Nodes.Clear()

        ' The first item of the returned list is a table of database names. An empty list or empty
        ' table leaves the tree cleared.
        iArr = OnLoadDB()
        If iArr.Count = 0 Then Exit Sub

        dtdb = iArr(0)
        If dtdb.Rows.Count = 0 Then Exit Sub

        For i = 0 To dtdb.Rows.Count - 1

            tnDb = TVItems.Nodes.Add(dtdb.Rows(i)(0))
            tnDb.Tag = dtdb.Rows(i)(0)

            ' Must be set before OnLoadAcct, which builds its connection string from mDBName.
            mDBName = dtdb.Rows(i)(0)

            dt = OnLoadAcct()

            ' A database with no account sets keeps its node but gets no children.
            If IsNothing(dt) = True Then
                Continue For
            ElseIf dt.Rows.Count = 0 Then
                Continue For
            End If

            dt.TableName = "AcctData"

            For j = 0 To dt.Rows.Count - 1

                ' Column 1 is "Code | Name". Later the name is taken after the bar, so "01 | Head
                ' Office" gives "Head Office".
                tn = tnDb.Nodes.Add(dt.Rows(j)(1))
                tn.Tag = dt.Rows(j)

            Next

            tnDb.Expand()

        Next

        iCompanyLevel = 1

        Call OnSelectFristAcct(TVItems)
2:      Exit Sub
1:      GoTo 2

    End Sub

    '虚函数加载数据库树节点
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only account nodes react here. Database nodes carry a String Tag and fall through to
        ' Exit Sub.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            mDBName = e.Parent.Text
            ' bolConWithServer chooses between the server-name field and the separate IP, instance
            ' and port fields.
            If Me.bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            m_PK_Acct = vAcct(0)

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' Both loads query through m_sConn and m_PK_Acct, which were set just above.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If


    End Sub
    '加载数据库信息
    Private Function OnLoadDB() As System.Collections.ArrayList
        On Error GoTo 1
        ' Connects to master with the same login and asks xSQL_FindDB for the databases that
        ' contain a GL_AccountSetting table.
        Dim iArr As New System.Collections.ArrayList

        Dim strConn As String
        If Me.bolConWithServer Then
            strConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            strConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn

        iArr = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GL_AccountSetting")

        ' An empty result is warned about but still returned. If the list itself has no item, the
        ' error handler shows the message instead.
        If iArr(0).Rows.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If

2:      Return iArr
        Exit Function
1:      ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        ' After the error message, whatever iArr holds is returned. If the search threw, that is
        ' the empty list, and OnLoadTree then stops.
        GoTo 2
    End Function
    '获取财务帐套 
    Function OnLoadAcct() As DataTable
3:      On Error GoTo 1
        Dim sql As String

        Dim dt As New DataTable
        Dim funReturn As New DataTable

        ' funReturn is an empty table. It is returned for a blank database name or no rows, so
        ' callers get a table rather than Nothing.
        funReturn = dt

        If Me.mDBName = "" Then Return funReturn

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' Columns: 0 is the ID, 1 is the display text, 2 is the code and 3 is the name. Rows are
        ' sorted by ID.
        sql = "select AccountSettingID "
        sql = sql & " ,AccountSettingCode + ' | ' + AccountSettingName"
        sql = sql & " ,AccountSettingCode"
        sql = sql & " ,AccountSettingName"
        sql = sql & " from GL_AccountSetting"
        sql = sql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical)
            Return funReturn
        End If

2:      Return dt
        Exit Function
1:      ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo 2

    End Function

    '加载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
3:      On Error GoTo 1


        ' The base first receives 0,0. If no year is found, the function exits and that is the
        ' only call the base gets.
        MyBase.OnLoadYear(0, 0)

        Dim dt As DataTable = Nothing
        Dim sql As String
        Dim iBegYear As Int32
        Dim iFinYear As Int32
        ' Reads vAcct again, so an account row must already be chosen. Otherwise the error handler
        ' runs.
        m_PK_Acct = vAcct(0)

        ' Distinct active voucher years, ascending, so the first row is the earliest and the last
        ' the latest. Years 2019, 2020 and 2021 give a range of 2019 to 2021.
        sql = "select distinct Year from GL_Voucher"
        '#4181
        sql = sql & " Where AccountSettingID = " & m_PK_Acct
        sql &= " and RecordStatus <>'Inactive'"
        sql = sql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        iBegYear = dt.Rows(0)(0)
        iFinYear = dt.Rows(dt.Rows.Count - 1)(0)

        MyBase.OnLoadYear(iBegYear, iFinYear)

2:      Exit Function
1:      ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo 2

    End Function

    '加载该年度的会计期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
3:      On Error GoTo 1

        MyBase.OnLoadPeriod(Nothing)

        Dim dt As DataTable = Nothing
        Dim sql As String
        Dim arr As New System.Collections.ArrayList
        Dim i As Integer

        ' The year whose months are listed comes from mFormInfo.iBegYear.
        CurYear = mFormInfo.iBegYear

        ' Only months with active vouchers appear, so a year could yield 1, 2, 4. They go to the
        ' base as an ArrayList in ascending order.
        sql = "select distinct Month from GL_Voucher"
        '#4181
        sql = sql & " Where AccountSettingID = " & m_PK_Acct
        sql = sql & " and Year=" & CurYear
        sql &= " and RecordStatus <>'Inactive'"
        sql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        For i = 0 To dt.Rows.Count - 1
            arr.Add(dt.Rows(i)(0))
        Next

        MyBase.OnLoadPeriod(arr)

2:      Exit Function
1:      ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo 2

    End Function


    '递归查找树中打勾的节点(数据库名|帐套)
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Depth-first walk. A checked node with no children and a DataRow Tag starts iniTranPar;
        ' every other node is searched below. OnTranProc ignores the result.
        Dim tn As TreeNode
        For Each tn In e.Nodes
            If tn.Checked = True AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True '==> 节点找到;  
                Call iniTranPar(tn)
                '******执行转账******
            Else '未找到或未重复
                Call GetNode(tn)
            End If
        Next
        Exit Function
    End Function

    '初始化转账参数-----
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean

        '获取TAG值
        vAcct = e.Tag
        ' Sets the shared account, database, connection and company-name fields before
        ' OnTranBatch. Each checked account therefore runs one batch against its own database, in
        ' tree order.
        m_PK_Acct = vAcct(0)
        mDBName = e.Parent.Text

        If mDBName = "" Then
            Exit Function
        ElseIf Me.bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' The client is pointed at the account database here, since the export methods do not
        ' reset the connection.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
        '==> 开始参数化转账...

    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' The order matters: the input check comes first, then the one-bar progress that
        ' OnMyTranProc and the exports depend on, then the tree walk, then OnTranBatchOK.
        If Not OnCheckInput() Then Exit Function

        '开始转账
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi


        Dim pStep1 As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep1.OnGetSetp, 0)

        Call GetNode(TVItems)

        Call OnTranBatchOK()

    End Function

    ''******************导出数据*****************


    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the given file type is in the base's list of selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolFalse As Boolean = False
        '文件赋值(MyBase.OnTranProc()赋值无用的临时属性)
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolFalse = False
        pAvi.xSetTipText("正在创建主文件...")
        ' Writes the main define file with the period count EndPeriod-BegPeriod+1, so 1 to 12
        ' gives 12. If this fails, False is returned and nothing else is exported.
        If Not Me.mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType, Me.iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, BegPeriod, EndPeriod, "会计软件服务公司", 0, 0, "版本", "") Then Exit Function

        Call pAvi.xAddStep()

        ' Exports run in a fixed order: periods, project types, projects, accounts, balances,
        ' vouchers. An unselected type is skipped. The first failure returns False without calling
        ' OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        Call mExportClass.OnExportOK()

        bolFalse = True

2:      Return bolFalse
    End Function

#Region "导出GL_Period"
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        sql = ""
        '调用标准类模块导出账户信息
        If Not mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse
    End Function
#End Region
#Region "导出GL_ProjectType"
    '<summary>
    '导出核算类别
    '</summary>
    '<returns></returns>
    '<remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        ' An empty query is passed, so the export class alone decides what to write for project
        ' types. OnTranProject does the same for projects.
        sql = ""
        '调用标准类模块导出账户信息

        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse

    End Function
#End Region

#Region "导出GL_Project"
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        sql = ""
        '调用标准类模块导出账户信息
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse
    End Function
#End Region
#Region "导出GL_AccountCode"
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        sql = ""
        ' One row per distinct active account code. The type is the code's first character, so
        ' "1002" gives "1". Level and parent are fixed at 1 and 0.
        sql &= "select distinct AccountCode"  '科目编码
        sql &= " ,CodeName"  '科目名称
        sql &= " ,LEFT(AccountCode,1)"    '科目类型,取科目编码头1位
        sql &= " ,1"             '层次（暂定1）
        sql &= " ,0 "      '科目级次、父科目
        sql &= " from GL_AccountCode"
        sql &= " where AccountSettingID=" & m_PK_Acct
        sql &= " and RecordStatus <>'Inactive'"
        sql &= " order by 1"

        '调用标准类模块导出账户信息
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse
    End Function


#End Region

#Region "导出Vch_Balance"
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        sql = ""

        '返回终极科目(根据启用年度的科目设置最末级科目)
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            sql = "select C.AccountCode" '科目编码
            sql &= " ,a.Month"  '月份
            ' Assets and Expenses keep the summed opening amount. Every other type has its sign
            ' flipped, so 500 becomes -500 and -200 becomes 200.
            sql &= " ,case when C.CodeType in ('Assets','Expenses') then sum(isnull(a.BaseFirstAmt,0)) else case when sum(isnull(a.BaseFirstAmt,0))>0 then 0-sum(isnull(a.BaseFirstAmt,0)) else 0-sum(isnull(a.BaseFirstAmt,0)) end end"
            ' For Assets and Expenses the opening quantity is its absolute value. For other types
            ' a positive sum is negated and any other sum is kept, so 5 and -5 both give -5.
            sql &= " ,case when c.CodeType in ('Assets','Expenses') then case when sum(isnull(a.FirstQty,0))>0 then sum(isnull(a.FirstQty,0)) else 0-sum(isnull(a.FirstQty,0)) end else case when sum(isnull(a.FirstQty,0))>0 then 0-sum(isnull(a.FirstQty,0)) else sum(isnull(a.FirstQty,0)) end end " '期初数量
            sql &= " ,SUM(a.BaseDebitAmt)"      '本月发生，借方
            sql &= " ,SUM(a.BaseCreditAmt)"      '本月发生，贷方

            sql &= " ,SUM(a.DebitQty)" '本月发生，借方-数量
            sql &= " ,SUM(a.CreditQty)" '本月发生，贷方-数量

            sql = sql & " from GL_Balance a "
            sql = sql & " left join GL_AccountCode b on a.AccountCodeID=b.AccountCodeID "
            sql = sql & " and a.AccountSettingID=b.AccountSettingID "
            ' The prefix join rolls each balance row up into every account whose code begins it. A
            ' row on 100201 is summed under both 1002 and 100201.
            sql = sql & " left join GL_AccountCode c on b.AccountCode like c.AccountCode + '%' "
            sql = sql & " and b.AccountSettingID=c.AccountSettingID"
            sql = sql & " where a.Year=" & CurYear
            sql = sql & " and a.Month between " & BegPeriod & " and " & EndPeriod
            sql &= " and a.AccountSettingID=" & m_PK_Acct
            sql = sql & " and c.RecordStatus <>'Inactive'"
            sql = sql & " group by c.AccountCode ,c.CodeType,a.Month"
            ' Sorted by month first, then by account code.
            sql = sql & " order by 2,1"
        Else
            sql = "select C.AccountCode" '科目编码
            sql = sql & " ,case when C.CodeType in ('Assets','Expenses') then sum(isnull(a.BaseFirstAmt,0)) else case when sum(isnull(a.BaseFirstAmt,0))>0 then 0-sum(isnull(a.BaseFirstAmt,0)) else 0-sum(isnull(a.BaseFirstAmt,0)) end end"
            sql = sql & " ,case when c.CodeType in ('Assets','Expenses') then case when sum(isnull(a.FirstQty,0))>0 then sum(isnull(a.FirstQty,0)) else 0-sum(isnull(a.FirstQty,0)) end else case when sum(isnull(a.FirstQty,0))>0 then 0-sum(isnull(a.FirstQty,0)) else sum(isnull(a.FirstQty,0)) end end " '期初数量

            sql = sql & " from GL_Balance a "
            sql = sql & " left join GL_AccountCode b on a.AccountCodeID=b.AccountCodeID "
            sql = sql & " and a.AccountSettingID=b.AccountSettingID "
            sql = sql & " left join GL_AccountCode c on b.AccountCode like c.AccountCode + '%' "
            sql = sql & " and b.AccountSettingID=c.AccountSettingID"
            sql = sql & " where a.Year=" & CurYear
            ' Only the single month BegPeriod is read here, sorted by account code.
            sql = sql & " and a.Month=" & BegPeriod
            sql &= " and a.AccountSettingID=" & m_PK_Acct
            sql = sql & " and c.RecordStatus <>'Inactive'"
            sql = sql & " group by c.AccountCode ,c.CodeType" '科目
            sql = sql & " order by 1" '科目
        End If

        '调用标准类模块导出账户信息
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse
    End Function
#End Region

#Region "导出Vch_GLVoucher"
    '<summary>
    '导出凭证
    '</summary>
    '<returns></returns>
    '<remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        Dim bolFalse As Boolean = False

        sql = ""
        ' Column order matches the voucher file layout: an empty mark, date, month, type name,
        ' number, 0 attachments, account, digest, amounts, quantities and a trailing empty field.
        sql = sql & "select ''" '"凭证标记"
        sql = sql & " ,a.CreateDate" '凭证日期-没有序列号
        sql = sql & " ,MONTH" '月份
        ' Looks up the voucher type name. It is null when the type is missing or inactive.
        sql = sql & " ,(select top 1 VoucherTypeName from GL_VoucherType where AccountSettingID =" & m_PK_Acct & " and VoucherTypeID=a.VoucherTypeID and RecordStatus <>'Inactive')" '凭证类型
        sql = sql & " ,VoucherNo" '凭证号
        sql = sql & " ,0" '附件张数
        sql = sql & " ,b.AccountCode" '科目编号
        sql = sql & " ,a.Digest" '摘要
        sql = sql & " ,BaseDebitAmt" '借方金额
        sql = sql & " ,BaseCreditAmt" '贷方金额
        sql = sql & " ,DebitQty,CreditQty" '数量（无单价）
        sql = sql & " ,'' from GL_Voucher a "
        sql = sql & " left join GL_AccountCode b "
        sql = sql & " on a.AccountCodeID=b.AccountCodeID "
        sql = sql & " and a.AccountSettingID=b.AccountSettingID"
        ' This condition is in the ON clause, so a voucher line on an inactive account stays but
        ' gets a null account code.
        sql &= " and b.RecordStatus <>'Inactive'"
        sql = sql & " where a.Year =" & CurYear
        sql = sql & " and a.AccountSettingID=" & m_PK_Acct
        sql = sql & " and Month between " & BegPeriod & " and " & EndPeriod & " and a.RecordStatus <>'Inactive'"

        ' Sorted by date, month, voucher type name and voucher number.
        sql = sql & " order by 2,3,4,5"

        '调用标准类模块导出账户信息
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        '停止不保存
        If pAvi.xStoped Then GoTo 2

        pAvi.xAddStep()

        bolFalse = True

2:      Return bolFalse
    End Function
#End Region

End Class
