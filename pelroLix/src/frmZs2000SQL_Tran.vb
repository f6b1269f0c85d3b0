' Reads account sets, years, periods and financial data from a SQL Server accounting database and
' writes them to export files through the host form framework. OnLoadTree lists account sets, via
' OnLoadAcct or OnLoadAcctMore, as tree nodes tagged with DataRows. Selecting a node in
' OnLoadTreeItem builds m_sConn for that set's database and fills the year and period lists from
' PeriodCustom. OnTranProc walks the checked leaf nodes through GetNode, and iniTranPar points the
' shared connection, database name and company name at each one before calling the base
' OnTranBatch. The per-set export in OnMyTranProc writes a definition file, then each selected
' data file in a fixed order, and every finished step advances the shared progress object pAvi.
#Region "导入命名空间"

Imports SysProg
Imports CommLib

#End Region

Partial Public Class frmZs2000SQL

#Region "本窗体成员变量"

    ''' <summary>
    ''' Holds the settings handed to the base form and its MyP8Client query object; several methods
    ''' reassign MyP8Client.ConnectionString, so each query sets it immediately before running.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    ' 帐套信息
    Private vAcct As DataRow
    ' 数据传输进度插件
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Seeded from the shared year and period values; OnMyTranProc reloads all three before each
    ''' export, and OnLoadPeriod overwrites CurYear with the chosen begin year.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Feeds N2Z's null-replacement syntax and the DBType column of account rows; OnLoadTree
    ''' refreshes it from mFormInfo.eDataBaseType.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to xExport_ToFile by the account, non-periodic
    ''' balance and voucher exports, so it must be set before they run.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String

    ''' <summary>
    ''' Connection string for the currently selected account-set database, set in OnLoadTreeItem and
    ''' iniTranPar and read by SD_Option, OnLoadYear and OnLoadPeriod.
    ''' </summary>
    Private m_sConn As String
    Private m_DataConn As String

    Private sVersion As String
    Private BegDate As String
    Private EndDate As String

    ''' <summary>
    ''' Taken from column 2 ("Database") of the selected node's DataRow.
    ''' </summary>
    Private mDBName As String = ""

#End Region

#Region "数据初始化与界面加载"
    ''' <summary>
    ''' 数据初始化
    ''' </summary>
    ''' <remarks>主要完成数组和集合的初始化</remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base start runs twice: first with Nothing, then, after the collection type, export
        ' info and database type arrays are filled, with mFormInfo.
        MyBase.OnP8Start(Nothing)

        Me.mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        ' New Integer(0) {...} is a one-element array, so only the financial export and only SQL
        ' Server are offered.
        Me.mFormInfo.IntArrExportInfo = New Integer(0) {clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer(0) {DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(Me.mFormInfo)

    End Sub
#End Region

#Region "OnP8Search"
    Public Overrides Function OnP8Search() As ArrayList
        Dim clsHashDataList As New Hashtable
        Dim vList As New ArrayList
        Dim sPath As String = ""
        Dim sPara As String = ""

        ' An empty result from the uninstall lookup means nothing matched, and the returned list
        ' stays empty.
        sName = clsComm.xGetUninstall("*至商*")

        If sName <> "" Then

            sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
            "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\winsale.exe", "Path", "")

            ' The uninstall key name is replaced by its DisplayName value, so the list shows the
            ' readable name.
            sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & _
            sName, "DisplayName", "")

            ' Each found entry is a Hashtable with keys sName and sPara; sPara stays empty here.
            clsHashDataList.Add("sName", sName)
            clsHashDataList.Add("sPara", sPara)

            vList.Add(clsHashDataList)

        End If

        Return vList

    End Function
#End Region

#Region "自动查询服务器信息"
    ''' <summary>
    ''' 自动查询服务器信息
    ''' </summary>
    ''' <param name="StartPara">多个不同的参数(调用时确定)，用分割符隔开!</param>
    ''' <returns>如果查询成功返回True，否则返回False</returns>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any runtime error jumps to ErrExit and returns False.
        On Error GoTo ErrExit
        Dim bolReturn As Boolean = False
        Dim sTmpServer As String = ""

        ' With no start parameter the local host name fills the server box, but the function still
        ' returns False; only an explicit parameter returns True.
        If StartPara = "" Then
            sTmpServer = System.Net.Dns.GetHostName()
            If sTmpServer <> "" Then
                Me.cobServer.Text = sTmpServer
            End If
        Else
            sTmpServer = StartPara
            Me.cobServer.Text = sTmpServer
        End If

        If StartPara <> "" Then
            Return True
        Else
            Return bolReturn
        End If

ErrExit:
        Return bolReturn
    End Function
#End Region

#Region "加载帐套信息"

    ''' <summary>
    ''' 加载帐套信息
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrExit

        Dim vTmp As New DataTable
        Dim vData As New DataTable
        Dim vSQL As String = ""
        Dim sConn As String
        Dim i As Integer
        Dim vAcct As DataRow

        Dim vSource As DataTable = vTmp

        ' bolConWithServer selects server-name mode over IP/instance/port mode; in server-name
        ' mode an empty server box stops with an empty table.
        If bolConWithServer AndAlso Me.cobServer.Text = "" Then
            MsgBox("请输入服务器名称!", MsgBoxStyle.Information)
            Return vSource
        End If

        If bolConWithServer Then
            ' The connection targets the master database, where the STDataBase listing is queried.
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
            Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
            Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' Lists each account set's ID and database name, ordered by ID.
        vSQL = "select ID"
        vSQL = vSQL + ",DBName"
        vSQL = vSQL + " from STDataBase "
        vSQL = vSQL + " order by ID"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable

        ' Same schema as OnLoadAcctMore: OnLoadTree reads column 7 (DispName) for node text, and
        ' OnLoadTreeItem and iniTranPar read column 2 (Database).
        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("UID")
        vData.Columns.Add("PWD")
        vData.Columns.Add("DispName")

        ' vSource still refers to the empty table first assigned to vTmp, so failures return a
        ' table with no columns rather than the query result.
        If IsNothing(vTmp) OrElse vTmp.Rows.Count = 0 Then
            MsgBox("至商2000+财务软件帐套信息丢失!", MsgBoxStyle.Information)
            Return vSource
        End If

        For i = 0 To vTmp.Rows.Count - 1
            ' Rows whose ID formats to an empty string are skipped; ZtName and Database both take
            ' the DBName column.
            If clsComm.xFormat(vTmp.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vAcct = vData.NewRow
                vAcct.Item("ZtBh") = clsComm.xFormat(vTmp.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vAcct.Item("ZtName") = clsComm.xFormat(vTmp.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vAcct.Item("Database") = clsComm.xFormat(vTmp.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vAcct.Item("ServerName") = Me.cobServer.Text
                vAcct.Item("DBType") = Me.m_DataBaseType
                vAcct.Item("UID") = Me.txtUID.Text
                vAcct.Item("PWD") = Me.txtPWD.Text
                ' DispName joins ID and name with "|", e.g. ID 3 and DBName ACC03 give "3|ACC03";
                ' iniTranPar later takes the part after "|" as the company name.
                vAcct.Item("DispName") = clsComm.xFormat(vTmp.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & _
                clsComm.xFormat(vTmp.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(vAcct)
            End If
        Next

        Return vData

ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return vSource

    End Function


    ''' <summary>
    ''' 加载帐套信息
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrExit

        Dim vTmp As New DataTable
        Dim arrData As New ArrayList
        Dim vData As DataTable = New DataTable
        Dim i As Integer
        Dim vAcct As DataRow
        Dim vSource As DataTable = vData

        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("UID")
        vData.Columns.Add("PWD")
        vData.Columns.Add("DispName")

        ' The first element of the returned list is a DataTable whose first column holds database
        ' names found with the PeriodCustom table name passed in.
        arrData = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "PeriodCustom", 0)

        If CType(arrData(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Return vSource
        End If

        For i = 0 To CType(arrData(0), DataTable).Rows.Count - 1

            vAcct = vData.NewRow

            ' Set numbers are generated from row position, so the third database gets "003" and
            ' DispName "003|name".
            vAcct.Item("ZtBh") = Format((i + 1), "000")
            vAcct.Item("ZtName") = CType(arrData(0), DataTable).Rows(i).Item(0)
            vAcct.Item("Database") = CType(arrData(0), DataTable).Rows(i).Item(0)
            vAcct.Item("ServerName") = Me.cobServer.Text
            vAcct.Item("DBType") = Me.m_DataBaseType
            vAcct.Item("UID") = Me.txtUID.Text
            vAcct.Item("PWD") = Me.txtPWD.Text
            vAcct.Item("DispName") = Format((i + 1), "000") & "|" & CType(arrData(0), DataTable).Rows(i).Item(0)
            vData.Rows.Add(vAcct)
        Next

        Return vData

ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return vSource

    End Function
#End Region

#Region "加载年度"

    ''' <summary>
    ''' 加载年度
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Errors show a message; as on every path, the function returns False.
        On Error GoTo ErrExit
        ' The base is first called with 0,0 and then again with the range read below.
        MyBase.OnLoadYear(0, 0)

        Dim sSQL As String = ""
        Dim vTmp As New DataTable
        Dim i As Integer
        Dim vStartYear As Integer
        Dim vEndYear As Integer

        ' An empty Iniover option means the set has not been opened, so years are not queried.
        If SD_Option("Iniover") = "" Then
            MsgBox("该帐套尚未开帐!", MsgBoxStyle.Critical)
            Return False
        End If

        ' Years come from the first four characters of StartDate, distinct and sorted; rows 2019,
        ' 2020 and 2021 give the range 2019 to 2021, and no rows leave both at 0.
        sSQL = "Select distinct left(StartDate,4) "
        sSQL = sSQL + " from PeriodCustom"
        sSQL = sSQL + " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vTmp) OrElse vTmp.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            vStartYear = CType(vTmp.Rows(0).Item(0), Integer)
            vEndYear = CType(vTmp.Rows(vTmp.Rows.Count - 1).Item(0), Integer)
        End If

        MyBase.OnLoadYear(vStartYear, vEndYear)

        Return False

ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
#End Region

#Region "加载期间信息"

    ''' <summary>
    ''' 加载期间信息
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrExit
        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String = ""
        Dim vTmp As New DataTable
        Dim i As Integer
        Dim vPeriod As ArrayList = New ArrayList

        ' Periods are listed only for the base's chosen begin year, matched against the first four
        ' characters of StartDate.
        CurYear = mFormInfo.iBegYear
        sSQL = "Select distinct period "
        sSQL = sSQL + " from PeriodCustom"
        sSQL = sSQL + " where left(StartDate,4)=" & CurYear
        sSQL = sSQL + " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable

        ' With no rows an empty list still goes to the base, clearing the period choices.
        If IsNothing(vTmp) OrElse vTmp.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To vTmp.Rows.Count - 1
                vPeriod.Add(vTmp.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(vPeriod)

        Return False

ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

#End Region

#Region "获取选择的节点信息"

    ''' <summary>
    ''' 获取选择的节点信息
    ''' </summary>
    ''' <param name="e">TVItems节点集合</param>
    Private Function GetNode(ByVal e) As Boolean

        ' Recursive walk: a checked node with no children and a DataRow tag triggers iniTranPar,
        ' and every other node is descended into; AndAlso keeps Tag.GetType from being evaluated
        ' on unchecked or parent nodes.
        For Each vnode As TreeNode In e.Nodes
            If vnode.Checked AndAlso vnode.Nodes.Count = 0 AndAlso vnode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vnode)
            Else
                GetNode(vnode)
            End If
        Next

        Return GetNode

    End Function
#End Region

#Region "初始化传输参数"

    ''' <summary>
    ''' 初始化传输参数
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        ' Company name is the trimmed text after "|", e.g. "003|ACC03" gives "ACC03"; without "|"
        ' the whole trimmed text is used.
        sCompanyName = If(InStr(e.Text, "|") > 0, Trim(Split(e.Text, "|")(1)), Trim(e.Text))
        ' Same two connection modes as OnLoadAcct, but aimed at the selected set's database
        ' instead of master.
        m_sConn = If(bolConWithServer, DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", ""), DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", ""))

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' OnTranBatch runs once per checked account set, with the shared fields already pointing
        ' at that set.
        Me.OnTranBatch()

    End Function
#End Region

#Region "数据传输主函数"

    ''' <summary>
    ''' 数据传输主函数
    ''' </summary>
    ''' <remarks>主要完成多个帐套数据传输的控制</remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' If the base input check fails, the export stops before any progress bar is created.
        If Not MyBase.OnCheckInput = True Then Exit Function

		' One progress bar serves the whole run; its step count comes from clsProStep, and each
		' export step calls xAddStep.
		pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
		mFormInfo.TranPgr = pAvi

		Dim mclsProStep As New p8Form.clsProStep(Me)
		pAvi.xSetProgressStep(mclsProStep.OnGetSetp(), 0)

		GetNode(Me.TVItems)

		' Called after every checked set has been processed.
		MyBase.OnTranBatchOK()

    End Function
#End Region

#Region "加载数据源树型列表"

    ''' <summary>
    ''' 加载数据源树型列表
    ''' </summary>
    ''' <param name="vData">可以是HashTable，也可以是其它类型,由函数的最后一个参数决定</param>
    Public Overrides Sub OnLoadTree(ByVal vData)
        On Error GoTo ErrExit

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim vSource As DataTable = Nothing
        Dim vNode As TreeNode
        Dim i As Integer

        ' The load type chooses between the STDataBase listing and the database scan.
        If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vSource = OnLoadAcct()
        ElseIf Me.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vSource = OnLoadAcctMore()
        End If


        For i = 0 To vSource.Rows.Count - 1
            ' Column 7 is DispName; the row itself is stored in Tag for OnLoadTreeItem and
            ' iniTranPar.
            vNode = TVItems.Nodes.Add(vSource.Rows(i).Item(7))
            vNode.Tag = vSource.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)

        Exit Sub

ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
#End Region

#Region "节点选中后需要触发的函数"
    ''' <summary>
    ''' 节点选中后需要触发的函数
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sPar As String = ""

        ' Nodes whose Tag is not a DataRow are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then

            '加载账套信息
            vAcct = e.Tag
            mDBName = vAcct.Item(2)

            ' m_sConn must be set before OnLoadYear, OnLoadPeriod and SD_Option, since all three
            ' query through it.
            m_sConn = If(bolConWithServer, DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", ""), DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", ""))

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

            ' Customer name prefers the CO_ShortName system option and falls back to the node
            ' text.
            If SD_Option("CO_ShortName") = "" Then
                Me.txtCustName.Text = e.Text
            Else
                Me.txtCustName.Text = SD_Option("CO_ShortName")
            End If

        Else

        End If

    End Sub
#End Region

#Region "数据传输函数"

    ''' <summary>
    ''' 数据传输函数
    ''' </summary>
    ''' <returns>如果数据传输成功返回True,反之返回False</returns>
    ''' <remarks>主要完成各个步骤的控制</remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolReturn As Boolean = False

        ' Year, periods, export path and export selection are reloaded from the shared values
        ' before each account set.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolReturn = False

        pAvi.xSetTipText("正在创建主文件...")

        ' 创建主文件失败
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
        iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, _
        EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Each file is written only if its type is selected; any failed or cancelled step returns
        ' False at once, skipping the later files and OnExportOK. Project types run before
        ' accounts and vouchers because they reset iMaxProjectCount.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        mExportClass.OnExportOK()
        bolReturn = True

        Return bolReturn
    End Function

#End Region

#Region "导出科目期间信息"

    ''' <summary>
    ''' 导出科目期间信息
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bolReturn As Boolean = False

        ' Only periods whose StartDate falls in CurYear are exported.
        sSQL = "select period"
        sSQL = sSQL + ",StartDate"
        sSQL = sSQL + ",EndDate"
        sSQL = sSQL + " from PeriodCustom "
        sSQL = sSQL + " where left(StartDate,4)=" & CurYear
        sSQL = sSQL + " order by 1"

        ' 写入数据文件失败
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
        mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        ' A cancel seen after the write returns False, which stops OnMyTranProc.
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

#End Region

#Region "导出项目分类"

    ''' <summary>
    ''' 导出项目分类
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bolReturn As Boolean = False

        ' Reset before the later exports read it.
        iMaxProjectCount = 0

        ' 写入数据文件失败
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
        mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

#End Region

#Region "导出项目信息"

    ''' <summary>
    ''' 导出项目信息
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bolReturn As Boolean = False

        ' 写入数据文件失败
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
        mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

#End Region

#Region "导出科目信息"

    ''' <summary>
    ''' 导出科目信息
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bolReturn As Boolean = False

        sSQL = "SELECT  SelfID"
        sSQL = sSQL + ",ShortName"
        ' The fifth character of SelfID acts as the account class; classes 1 and 4 get direction 1
        ' and all others -1, so a fifth character of 2 gives -1. Only rows with NodeIndex above 0
        ' and SelfID longer than five characters are exported.
        sSQL = sSQL + ",substring(SelfID,5,1)"
        sSQL = sSQL + ",case when substring(SelfID,5,1)=1 or substring(SelfID,5,1)=4 then 1 else -1 end "
        sSQL = sSQL + ",0 "
        sSQL = sSQL + " FROM AccountInfo "
        sSQL = sSQL + " where NodeIndex>0 and len(SelfID)>5"
        sSQL = sSQL + " Order by 1"

        ' 写入数据文件失败
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
        mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function
#End Region

#Region "导出科目余额"

    ''' <summary>
    ''' 导出科目余额
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim sSQLAll As String = ""
        Dim bolReturn As Boolean = False
        Dim i As Integer
        Dim j As Integer
        ' OnIsZZGLBal chooses between one balance query per period and a single opening-balance
        ' query.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            ' One query per period, all written to the balance file; the flag passed is False for
            ' the first period and True after, so with BegPeriod 3 it is False for 3 and True for
            ' 4 and 5.
            For i = BegPeriod To EndPeriod
                sSQLAll = ""
                sSQL = "SELECT a.SelfID, "
                sSQL = sSQL & i

                For j = 1 To i - 1

                    ' Opening balance for period i is the base SumTo plus every SumToNN from
                    ' period 1 up to i-1, each wrapped by N2Z. With i=3 this adds SumTo01 and
                    ' SumTo02, also when the export starts at a later period. For i=1 the loop adds
                    ' nothing, so the opening balance is SumTo alone.
                    sSQLAll = sSQLAll & " + " & N2Z("a.SumTo" & Format(j, "00") & "", "0")

                Next

                ' Columns are SelfID, period, opening balance, 0, the period's own SumToNN amount,
                ' and 0.
                sSQL = sSQL & ",a.SumTo" & sSQLAll
                sSQL = sSQL & ",0"
                sSQL = sSQL & "," & N2Z("a.SumTo" & Format(i, "00") & "", "0")
                sSQL = sSQL & ",0"
                ' First half: leaf accounts only, since the left join finds no child row, each
                ' with its own values.
                sSQL = sSQL & " FROM AccountInfo a left join AccountInfo b on a.SelfID=b.ParentID"
                sSQL = sSQL & " where a.NodeIndex>0 and len(a.SelfID)>5 and b.selfid is null "
                sSQL = sSQL & " Union All"
                ' Second half: each parent account gets the sums of its direct children's columns,
                ' where b.ParentID equals a.SelfID.
                sSQL = sSQL & " SELECT a.SelfID,"
                sSQL = sSQL & " MAX(" & i & ")"
                ' Replace rewrites the a.SumToNN terms built above to b.SumToNN so the opening sum
                ' reads the child rows.
                sSQL = sSQL & ",sum(b.SumTo" & Replace(sSQLAll, "a.SumTo", "b.SumTo") & ")"
                sSQL = sSQL & ",0"
                sSQL = sSQL & ",SUM(" & N2Z("b.SumTo" & Format(i, "00"), "0") & ")"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " from AccountInfo a ,AccountInfo b"
                sSQL = sSQL & " Where a.NodeIndex > 0 And Len(a.SelfID) > 5 And b.ParentID = a.SelfID"
                sSQL = sSQL & " group by a.SelfID"
                sSQL = sSQL & " Order by 1"

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped() Then Exit Function

            Next
            ' One progress step covers the whole period loop.
            pAvi.xAddStep()

        Else

            ' Opening balance only: leaf accounts give their SumTo, and parents give the sum of
            ' their direct children's SumTo.
            sSQL = "SELECT a.SelfID "
            sSQL = sSQL & ",a.SumTo"
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM AccountInfo a left join AccountInfo b on a.SelfID=b.ParentID"
            sSQL = sSQL & " where a.NodeIndex>0 and len(a.SelfID)>5 and b.selfid is null "
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " SELECT a.SelfID "

            sSQL = sSQL & ",sum(b.SumTo)"

            sSQL = sSQL & ",0"
            sSQL = sSQL & " from AccountInfo a ,AccountInfo b"
            sSQL = sSQL & " Where a.NodeIndex > 0 And Len(a.SelfID) > 5 And b.ParentID = a.SelfID"
            sSQL = sSQL & " group by a.SelfID"
            sSQL = sSQL & " Order by 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If

            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()

        End If
        Return True

    End Function

#End Region

#Region "导出科目凭证"

    ''' <summary>
    ''' 导出科目凭证
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim bolReturn As Boolean = False

        ' Voucher lines are joined to their master row on BillID and Date to get the summary,
        ' limited to periods BegPeriod..EndPeriod whose date starts with CurYear.
        sSQL = "SELECT distinct m.BillSerial"
        sSQL = sSQL + ",m.[Date]"
        sSQL = sSQL + ",m.period"
        sSQL = sSQL + ",''"
        sSQL = sSQL + ",m.BillID"
        sSQL = sSQL + ",0"
        sSQL = sSQL + ",m.AccountID"
        sSQL = sSQL + ",k.summary"
        ' SumTo is handled as text: a leading '-' moves the value, without the sign, into the
        ' credit column, and otherwise it goes to debit. "-120.5" gives debit 0 and credit
        ' 120.5000; "80" gives debit 80.0000 and credit 0.
        sSQL = sSQL + ",case when left(m.SumTo,1)='-' then 0 else cast(m.SumTo as decimal(18,4)) end "
        sSQL = sSQL + ",case when left(m.SumTo,1)='-' then cast(right(m.SumTo,len(m.SumTo)-1) as decimal(18,4)) else 0 end"
        sSQL = sSQL + ",0"
        sSQL = sSQL + ",0"
        sSQL = sSQL + ",''"
        sSQL = sSQL + " FROM BillDetailAccount m INNER JOIN"
        sSQL = sSQL + " BillMasterAll k ON m.BillID = k.BillID AND"
        sSQL = sSQL + " m.[Date] = k.[Date]"
        sSQL = sSQL + " WHERE m.period between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL + " and left(m.[Date],4) = " & CurYear
        ' Rows are sorted by the third, fourth and fifth columns: period, the empty literal, and
        ' BillID.
        sSQL = sSQL + " order by 3,4,5"

        ' 写入数据文件失败
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
        mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

#End Region

#Region "检验是否是导入文件"

    ''' <summary>
    ''' 检验是否是导入文件
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the enum value's number is in mArrExportFileType.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(CType(i, Integer)))
    End Function

#End Region

#Region "获取选项值"
    Private Function SD_Option(ByVal sKey As String) As String
        Dim sSQL As String

        ' Single quotes in the key are doubled so it stays a string literal; the first row's
        ' SubValue is returned, or "" when no row matches.
        sSQL = "Select SubValue from SystemOption where subname= '" & Replace(sKey, "'", "''") & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.GetDataTable()
        Dim vTemp As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vTemp) OrElse vTemp.Rows.Count = 0 Then
            Return ""
        Else
            Return vTemp.Rows(0).Item(0)
        End If

    End Function
#End Region

#Region "空值转换为0"
    ''' <summary>
    ''' Wraps the field in the database type's null-replacement expression, using "0" by default.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
#End Region

End Class
