' Lists SQL Server databases that hold accounting data, shows each as a tree node, and exports the
' checked ones to period, project, account, balance and voucher files through mExportClass.
' OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore. Each node's Tag is an "AcctData"
' DataRow. Selecting a node (OnLoadTreeItem) or batching it (iniTranPar) builds m_sConn for that
' database, and the later queries depend on that value. OnTranProc walks the checked nodes through
' GetNode and iniTranPar. OnMyTranProc then runs the export steps in a fixed order, sharing
' CurYear, BegPeriod, EndPeriod, iMaxProjectCount and the pAvi progress object.
Imports CommLib
Imports p8Form

Public Class frmRSSQL

    ''' <summary>
    ''' Copies the year, period range and export selection from the base class before the designer
    ''' runs; mDBName stays empty until a tree node is chosen.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        Me.iExportInfo = mArrExportInfo
        Me.mDBName = ""
        SvAcct = New ArrayList()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

#Region "声明变量和常量"

    Dim mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row layout is ZtBh(0), ZtName(1), Database(2), ServerName(3), DBType(4), DispName(5), so
    ''' vAcct(2) is the database to connect to.
    ''' </summary>
    Private vAcct As DataRow   ' 帐套信息
    Private pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    Private CurYear As Integer '当前年
    Private BegPeriod As Integer '开始期间
    Private EndPeriod As Integer '结束期间
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList    '导出信息
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer ' 最大的项目数量
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection to the currently selected account database; OnLoadYear, OnLoadPeriod and the
    ''' export queries all run against it.
    ''' </summary>
    Private m_sConn As String   ' 连接

    '一个帐套包含一个年度 部分帐表一年对应一个.Mdfp
    Private BegDate As String '开始日期
    Private EndDate As String '结束日期
    Private mDBName As String
    Private SvAcct As ArrayList


#End Region

#Region "OnP8Start-P8启动"

    ''' <summary>
    ''' Calls the base first with Nothing, then again once mFormInfo limits collection to a database
    ''' source, the financial export type and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '-----------------------------------------------
        '- 函数名     :P8Start
        '- 参数列表   :ByVal vClsForm As clsForm  - P8框架传入的窗体操作对象
        '- 返回值     :    
        '-----------------------------------------------
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub

#End Region

#Region "导入帐套"
    ''' <summary>
    ''' No search is done here; the base always receives an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim alAcct As New ArrayList
        Return alAcct
    End Function

    ''' <summary>
    ''' Does no work and returns the default False, with errors swallowed.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle


        Exit Function
Err_Handle:
        Exit Function
    End Function

    ''' <summary>
    ''' Picks the loader by m_eLoadType; any other load type leaves vAcct Nothing and the tree
    ''' empty. Node text is DispName ("ZtBh|ZtName") and the Tag is the whole row, which
    ''' OnLoadTreeItem and iniTranPar read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Handle
        MyBase.OnLoadTree(Nothing)

        Dim Node As TreeNode

        ' Captured before the loaders run because they stamp it into each row's DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        '取得帐套信息
        Dim vAcct As DataTable = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vAcct = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vAcct = OnLoadAcctMore()
        End If

        If IsNothing(vAcct) Then Exit Sub
        For i As Integer = 0 To vAcct.Rows.Count - 1
            Node = TVItems.Nodes.Add(vAcct.Rows(i).Item(5))
            Node.Tag = vAcct.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Handle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Only nodes tagged with a DataRow switch the account set; the connection string uses either
    ''' the server-name fields or the IP, instance and port fields depending on bolConWithServer.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sCompanyID As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            Me.vAcct = CType(e.Tag, DataRow)

            mDBName = vAcct(2)
            sCompanyName = vAcct(1)
            If Me.bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            ' Every following query on MyP8Client now hits this database, so years and periods
            ' load only after the switch.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.txtCustName.Text = sCompanyName
            ' Years are loaded before periods; OnLoadPeriod queries the year held in
            ' mFormInfo.iBegYear.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
        End If


    End Sub

#Region "导入帐套子程序 OnLoadAcct-从EXCEL中导入帐套 OnLoadAcct-从SQL中导入帐套 GetNode-遍历树"

    '从SQL中导入帐套
    Function OnLoadAcct() As DataTable
        ' Connects to master, asks xSQL_FindDB for databases containing SYS_Knowledge, and reads
        ' each one's UnitName entry in one UNION ALL query. Returns Nothing on no data or on
        ' error, which OnLoadTree treats as an empty tree.
        On Error GoTo Err_Handle

        Dim i As Integer
        Dim vRS As DataTable
        Dim sConn As String
        Dim sSQL As String

        Dim NullDT As DataTable = Nothing
        Dim AcctDT As DataTable = NullDT
        Dim vData As DataTable = Nothing    '存放select到的所有帐套数据
        ' Presetting the result to Nothing makes every Exit Function and the error path return
        ' Nothing.
        OnLoadAcct = AcctDT
        If Me.bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        '选择数据库时连接字符串才是没有数据库的名字
        mFormInfo.MyP8Client.ConnectionString = sConn

        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SYS_Knowledge", 0)
        ' The first item of SvAcct is a DataTable whose column 0 holds database names; i is its
        ' row count, and zero falls through to the message at the end.
        i = CType(SvAcct(0), DataTable).Rows.Count

        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")    '在导入帐套成功时将往DataTable中Add一个DataRow为“AcctData”
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database") '为数据库的名字，也是必要的该数组要塞到节点的Tag中，方便以后使用该字符串连接到DB。
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")

        If i > 0 Then
            sSQL = ""

            For sel As Integer = 0 To i - 1
                If sel <> 0 Then
                    sSQL += vbNewLine + " Union All " + vbNewLine
                End If
                ' Each branch yields (database name, sequence, unit name). With databases A and B
                ' the text becomes select distinct 'A','000',... FROM [A].dbo.SYS_Knowledge ...
                ' Union All select distinct 'B','001',... FROM [B].dbo.SYS_Knowledge. SqlText and
                ' SqlName escape the literal and the bracketed identifier.
                sSQL = sSQL & "  select distinct '" & SqlText(CType(SvAcct(0), DataTable).Rows(sel).Item(0)) & "'"
                ' The index in the found list, zero-padded to three digits, so index 7 gives
                ' "007"; it becomes ZtBh and the first half of DispName.
                sSQL += ",  '" + sel.ToString("000") + "'"
                sSQL += ", sys_knowledge_content"
                sSQL = sSQL & " FROM [" & SqlName(CType(SvAcct(0), DataTable).Rows(sel).Item(0)) & "].dbo.SYS_Knowledge"
                sSQL += " where sys_knowledge_code='UnitName'"
            Next
            ' ORDER BY after the last branch sorts the whole union by database name.
            sSQL += " order by 1"

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSQL

            vRS = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(vRS) OrElse vRS.Rows.Count = 0 Then
                ModPub.MsgBox("无仁寿财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            For i = 0 To vRS.Rows.Count - 1
                ' Rows with a blank database name are dropped; each kept row becomes
                ' ZtBh=sequence, ZtName=unit name, Database=database name, DispName like "000|unit
                ' name".
                If clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then

                    Dim newrow As DataRow = vData.NewRow()
                    newrow("ZtBh") = clsComm.xFormat(vRS.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0) ' UI中显示的账套编号
                    newrow("ZtName") = clsComm.xFormat(vRS.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                    newrow("Database") = clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                    newrow("ServerName") = Me.cobServer.Text
                    newrow("DBType") = Me.m_DataBaseType
                    newrow("DispName") = clsComm.xFormat(vRS.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(vRS.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                    vData.Rows.Add(newrow)
                End If
            Next
            Return vData
        End If

        ModPub.MsgBox("无仁寿财务软件帐套信息!", MsgBoxStyle.Critical, "")
        Exit Function
Err_Handle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '从SQL中导入N个帐套
    Function OnLoadAcctMore() As DataTable
        ' Enumerates every database except the system and sample ones, then keeps only those
        ' having a user table named SYS_KNOWLEDGE. Each kept database is numbered by its position
        ' in the result.
        On Error GoTo Err_Handle

        Dim i As Integer
        Dim vRS As DataTable
        Dim sConn As String
        Dim sSQL As String

        Dim NullDT As DataTable = Nothing
        Dim AcctDT As DataTable = NullDT
        Dim rDB As DataTable = Nothing
        OnLoadAcctMore = AcctDT
        If Me.bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' Filters by upper-cased name, so the excluded names match regardless of case.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rDB = mFormInfo.MyP8Client.GetDataTable()

        sSQL = ""
        If IsNothing(rDB) OrElse rDB.Rows.Count = 0 Then
            ModPub.MsgBox("无仁寿财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i = 0 To rDB.Rows.Count - 1
            If sSQL <> "" Then
                sSQL += vbNewLine + " union all "
            End If
            ' Each branch returns the database name three times only when that database's
            ' sysobjects has the table, so databases without it contribute no row.
            sSQL = sSQL & " select '" & SqlText(clsComm.xFormat(rDB.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n1"
            sSQL = sSQL & ",'" & SqlText(clsComm.xFormat(rDB.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n2"
            sSQL = sSQL & ",'" & SqlText(clsComm.xFormat(rDB.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n3"
            sSQL = sSQL & " from [" & SqlName(clsComm.xFormat(rDB.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "].dbo.sysobjects "
            sSQL += " where upper(name) like 'SYS_KNOWLEDGE' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL += " order by 1"
        End If

        If sSQL = "" Then
            ModPub.MsgBox("无仁寿财务软件帐套信息！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vRS = mFormInfo.MyP8Client.GetDataTable

        Dim vData As New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")    '在导入帐套成功时将往DataTable中Add一个DataRow为“AcctData”
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database") '为数据库的名字，也是必要的该数组要塞到节点的Tag中，方便以后使用该字符串连接到DB。
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")
        Dim newrow As DataRow

        If IsNothing(vRS) OrElse vRS.Rows.Count = 0 Then
            ModPub.MsgBox("无仁寿财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' With databases Acc1 and Acc2 where only Acc2 has the table, vRS has one row and the node
        ' reads "001|Acc2"; ZtName and Database both hold the database name.
        For i = 0 To vRS.Rows.Count - 1
            If clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                newrow = vData.NewRow()
                '- 考虑数据库较多 不太合适 改为显示顺序号 然后加一良好的名称
                newrow("ZtBh") = Format(i + 1, "000") ' UI中显示的账套编号

                newrow("ZtName") = clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                newrow("Database") = clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                newrow("ServerName") = Me.cobServer.Text
                newrow("DBType") = Me.m_DataBaseType
                newrow("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vRS.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(newrow)
            End If
        Next
        ' Returning here keeps the success path from reaching the error message below.
        Return vData
Err_Handle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#End Region

#End Region

#Region "导出条件设置"
    ''' <summary>
    ''' Resets the base year list, then passes the first and last voucher years where
    ''' acc_voucher_modify=0; vouchers dated 2019 through 2021 give (2019, 2021).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBeg As Integer
        Dim iEnd As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Handle
        Dim sSQL As String = ""

        '取年度信息
        sSQL = "select distinct YEAR(acc_voucher_date) "
        sSQL += "from ACC_Voucher "
        sSQL += "where acc_voucher_modify=0"
        sSQL += "order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vYear As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' When no vouchers are found, iBeg and iEnd stay 0 and the base is given (0, 0) after the
        ' message.
        If IsNothing(vYear) OrElse vYear.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBeg = CInt(vYear.Rows(0).Item(0))
            iEnd = CInt(vYear.Rows(vYear.Rows.Count - 1).Item(0))
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
Err_Handle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the distinct voucher months of mFormInfo.iBegYear and hands them to the base; vouchers
    ''' only in January and March give {1, 3}. Also sets CurYear as a side effect.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim vRS As DataTable

        Dim arrRzlx As New ArrayList()


        sSQL = ""
        '取期间信息
        CurYear = mFormInfo.iBegYear
        sSQL = "select distinct month(acc_voucher_date) "
        sSQL += "from ACC_Voucher "
        sSQL += "where YEAR(acc_voucher_date)=" & CurYear & vbNewLine
        sSQL += "and acc_voucher_modify=0 "
        sSQL += "order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vRS = mFormInfo.MyP8Client.GetDataTable
        ' An empty or missing result still reaches the base call, with an empty list.
        If IsNothing(vRS) OrElse vRS.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim j As Integer
            For j = 0 To vRS.Rows.Count - 1
                arrRzlx.Add(vRS.Rows(j).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrRzlx)
        Exit Function
    End Function

    ''' <summary>
    ''' Needs pAvi from OnTranProc. Refreshes the year, period range, path and export selection from
    ''' the base, writes the define file, then runs each selected step. The first failing step
    ''' returns False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        '10.创建主文件
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Every file step below runs only when the financial export type is selected; each also
        ' needs its own file type in the export list.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then   ' 科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then                   ' 导出期间文件
                If Not OnTranPeriod() Then Exit Function
            End If
            ' Runs before the account, balance and voucher steps because it resets
            ' iMaxProjectCount, which they pass on.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then              ' 导出项目大类文件
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        '关闭所有库
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear; a stop request on the progress object returns
    ''' False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        Dim sSQL As String = ""
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim sSql As String = ""
        '20.导出项目大类文件
        iMaxProjectCount = 0
        ' Passes an empty query, so the export class supplies the content for this file type.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSQL As String = ""
        '30.导出项目文件
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Columns are code, name, first character of the code as category, direction (1 when
    ''' acc_subject_lending is 0, else -1) and 0; code "1001" gives category "1".
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSQL As String = ""
        ' 导出科目文件
        sSQL = "select acc_subject_code,"
        sSQL += "acc_subject_name,"
        sSQL += "left(acc_subject_code,1),"
        sSQL += "case when acc_subject_lending=0 then 1 else -1 end,"
        sSQL += "0 "
        sSQL += "from ACC_Subject "
        sSQL += "order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' When OnIsZZGLBal holds, one empty-query export per period is made and every call after the
    ''' first passes True. Otherwise one query derives opening balances for BegPeriod from
    ''' acc_subject_value and voucher totals.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        '获取月末总账
        Dim sSQL As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = ""
            ' Reads the year of the AccountsDate entry twice; when it equals CurYear or converts
            ' to 0, acc_subject_value is treated as the start of CurYear.
            If (CurYear = clsComm.xFormat(DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, "select year(sys_knowledge_content) from SYS_Knowledge " & _
                                "where sys_knowledge_code='AccountsDate'"), clsComm.iDataFormat.iInteger, Nothing, 0)) Or _
                clsComm.xFormat(DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, "select year(sys_knowledge_content) from SYS_Knowledge " & _
                                "where sys_knowledge_code='AccountsDate'"), clsComm.iDataFormat.iInteger, Nothing, 0) = 0 Then
                ' For period 1 the stored value is the opening balance as it is.
                If BegPeriod = 1 Then
                    sSQL = "select acc_subject_code,"
                    sSQL += "acc_subject_value,"
                    sSQL += "0 "
                    sSQL += "from ACC_Subject "
                Else
                    ' Adds the signed net of months 1 to BegPeriod-1. With lending 0, value 100,
                    ' debits 30 and credits 10 in months 1 to 3, BegPeriod 4 gives 100 + 1*(30-10)
                    ' = 120.
                    sSQL = "select k.acc_subject_code,"
                    sSQL += "("
                    sSQL += "isnull(acc_subject_value,0)"
                    sSQL += "+(case when acc_subject_lending=0 then 1 else -1 end)"
                    sSQL += "*(sum(isnull(v.acc_voucherdetail_debit,0))"
                    sSQL += "-sum(isnull(v.acc_voucherdetail_credit,0)))),"
                    sSQL += "0 "
                    sSQL += "from ACC_Subject k "
                    sSQL += "left join ("
                    sSQL += "select a.acc_subject_code ,"
                    sSQL += "a.acc_voucherdetail_debit,"
                    sSQL += "a.acc_voucherdetail_credit "
                    sSQL += "from ACC_VoucherDetail a "
                    sSQL += "left join ACC_Voucher b "
                    sSQL += "on a.acc_voucher_id=b.acc_voucher_id "
                    sSQL += "where year(b.acc_voucher_date)= " & CurYear & vbNewLine
                    sSQL += "and month(b.acc_voucher_date) between 1 and " & BegPeriod - 1 & vbNewLine
                    sSQL += "and b.acc_voucher_modify=0 ) v "
                    ' The LIKE prefix join rolls child lines into every ancestor, so detail on
                    ' "100101" also counts toward "1001"; subjects without detail keep their
                    ' stored value through isnull.
                    sSQL += " on v.acc_subject_code like k.acc_subject_code + '%' "
                    sSQL += " group by k.acc_subject_code ,k.acc_subject_value ,k.acc_subject_lending "
                End If
            Else
                '期初余额 = 借当期 - 贷当期
                sSQL = "select k.acc_subject_code,"
                sSQL += "("
                sSQL += "isnull(acc_subject_value,0)"
                sSQL += "-(case when acc_subject_lending=0 then 1 else -1 end)"
                sSQL += "*(sum(isnull(v.acc_voucherdetail_debit,0))"
                sSQL += "-sum(isnull(v.acc_voucherdetail_credit,0)))),"
                sSQL += "0 "
                sSQL += "from ACC_Subject k "
                sSQL += "left join ("
                sSQL += "select a.acc_subject_code ,"
                sSQL += "a.acc_voucherdetail_debit,"
                sSQL += "a.acc_voucherdetail_credit "
                sSQL += "from ACC_VoucherDetail a "
                sSQL += "left join ACC_Voucher b "
                sSQL += "on a.acc_voucher_id=b.acc_voucher_id "
                sSQL += "where year(b.acc_voucher_date)= " & CurYear & vbNewLine
                sSQL += "and month(b.acc_voucher_date) between " & BegPeriod & " and 12" & vbNewLine
                sSQL += "and b.acc_voucher_modify=0 ) v "
                sSQL += " on v.acc_subject_code like k.acc_subject_code + '%' "
                sSQL += " group by k.acc_subject_code ,k.acc_subject_value ,k.acc_subject_lending"
            End If
            sSQL += vbNewLine + "order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String = ""
        '60.导出凭证文件
        sSQL = "select null,"
        sSQL += "b.acc_voucher_date,"
        sSQL += "month(b.acc_voucher_date),"
        sSQL += "凭证类型='',"
        sSQL += "b.acc_voucher_number,"
        sSQL += "b.acc_voucher_adjunct,"
        sSQL += "a.acc_subject_code,"
        sSQL += "a.acc_voucherdetail_abstract,"
        sSQL += "a.acc_voucherdetail_debit,"
        sSQL += "a.acc_voucherdetail_credit,"
        sSQL += "0,0,"
        sSQL += "c.sys_user_name "
        sSQL += "from ACC_VoucherDetail a "
        sSQL += "left join ACC_Voucher b on a.acc_voucher_id=b.acc_voucher_id "
        sSQL += "left join SYS_User c on b.acc_voucher_inputperson=c.sys_user_accounts "
        ' Only unmodified vouchers in CurYear between BegPeriod and EndPeriod inclusive are
        ' exported.
        sSQL += "where year(b.acc_voucher_date) = " & CurYear & vbNewLine
        sSQL += " and month(b.acc_voucher_date) between " & BegPeriod & " and " & EndPeriod & vbNewLine
        sSQL += " and b.acc_voucher_modify=0 "
        sSQL += " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True only when the given file type is present in mclsExportFileType.mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = False
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then CheckExportFile = True
    End Function
#End Region

    ''' <summary>
    ''' Wraps sField in the database-specific null replacement, defaulting to "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function

    '字符串常量中的单引号转义
    Private Function SqlText(ByVal vValue As Object) As String
        ' Concatenating with "" turns Nothing or DBNull into an empty string before quotes are
        ' doubled: O'Brien becomes O''Brien.
        Return CStr(vValue & "").Replace("'", "''")
    End Function

    '方括号标识符中的右括号转义
    Private Function SqlName(ByVal vValue As Object) As String
        ' Doubles the closing bracket so a name like a]b stays inside [a]]b].
        Return CStr(vValue & "").Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates one single-bar progress object shared
    ''' through mFormInfo.TranPgr, batches each checked account set, and finishes with
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim TranStep As New clsProStep(Me)
        pAvi.xSetProgressStep(TranStep.OnGetSetp, 0)
        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Takes the TreeView or a TreeNode late-bound, since both expose Nodes. Checked leaves tagged
    ''' with a DataRow are batched; every other node is searched recursively. Returns True only if a
    ''' leaf was batched at this level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim NextNode As TreeNode

        For Each NextNode In e.Nodes
            If NextNode.Checked AndAlso NextNode.Nodes.Count = 0 AndAlso NextNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(NextNode)
            Else
                Call GetNode(NextNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Switches to the node's database and runs one base batch for it; sCompanyName is the text
    ''' after "|", so "003|Main" gives "Main", or the whole trimmed text when there is no bar.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Me.vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(Split(e.Text, "|")(1)) Else sCompanyName = Trim(e.Text)
        If Me.bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

End Class
