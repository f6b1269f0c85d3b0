' Reads accounts, balances and vouchers from SQL Server databases and writes them through the
' shared export class as period, project type, project, account, balance and voucher files.
' OnLoadTree fills the tree with one node per candidate database, using OnLoadAcct or
' OnLoadAcctMore, and stores that row as the node's Tag. Selecting a node builds m_sConn for that
' database and loads its years and periods. OnTranProc walks the checked leaves, points the client
' at each database and calls OnTranBatch. OnMyTranProc runs the OnTran* steps in a fixed order;
' m_Flag, set by OnLoadYear, picks prefixed or plain table names in every later query.
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Imports CommLib.ModPub
Imports CommLib
Imports SysProg
Public Class frmFRSQL
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table for the current database: index 1 is ZtName and index 2 is
    ''' Database. OnLoadTreeItem and iniTranPar read it by position.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the global year and period values, and OnMyTranProc copies them again
    ''' before every export. OnLoadPeriod overwrites BegPeriod and EndPeriod with 1 and 12.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType resets this to 0, and later exports pass it on as a count. If the project
    ''' type step is not selected, it keeps its earlier value.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable

    Private sItemValue As String

    ''' <summary>
    ''' Connection string for the one selected database, as opposed to the per-call "master" string.
    ''' OnLoadYear, fn_Check and every export step rely on it being set first.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""

    ''' <summary>
    ''' Result of xSQL_FindDB. Element 0 is read as a DataTable whose first column holds the
    ''' database names.
    ''' </summary>
    Private SvAcct As New ArrayList

    ''' <summary>
    ''' True when CWMIS_Zwsjk_Cwyek can be queried in the current database. Account, balance and
    ''' voucher queries then use the CWMIS_Zwsjk_-prefixed table names instead of Cwyek, Cwqz and
    ''' Cwpz. It keeps the value from the last OnLoadYear call.
    ''' </summary>
    Private m_Flag As Boolean

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing, and again at the end once mFormInfo limits the
        ' form to database collection, the financial export set and SQL Server.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' This form has no search, so the base always gets an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    '自动启动
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err

        Exit Function
err:
        Return False
    End Function

    '加载帐套 
    Public Function OnLoadAcct() As DataTable
        ' Any runtime error jumps to err, shows its text and leaves the return value as Nothing.
        On Error GoTo err
        Dim sConn As String
        Dim i As Integer
        Dim mRow As DataRow
        Dim mTable As DataTable
        Dim sSql As String
        Dim LocalData As DataTable
        LocalData = Nothing
        ' Returns Nothing on every early exit and on error, after its own message. OnLoadTree
        ' then stops with an empty tree.
        OnLoadAcct = LocalData
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn

        ' If xSQL_FindDB returns an empty list, indexing element 0 raises an error, which is
        ' handled at err.
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "CWMIS_Kzsjk_Kzdm_Info")

        Dim SvCount As Integer = CType(SvAcct(0), DataTable).Rows.Count

        mTable = New DataTable
        mTable.TableName = "AcctData"
        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        mTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        mTable.Columns.Add("DispName")


        If SvCount > 0 Then
            sSql = ""
            ' Builds one UNION ALL branch per database. Each branch returns the database name as a
            ' literal plus corp_code and corp_name. Single quotes are doubled inside the literal
            ' and "]" is doubled inside the bracketed name, so a database called a]b becomes
            ' [a]]b].
            For i = 0 To SvCount - 1
                If Not i = 0 Then
                    sSql = sSql & vbCrLf & " Union All " & vbCrLf
                End If
                sSql = sSql & "  select distinct '" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0).ToString, "'", "''") & "'"
                sSql = sSql & ",corp_code"
                sSql = sSql & ",corp_name"
                sSql = sSql & " FROM [" & Replace(CType(SvAcct(0), DataTable).Rows(i)(0).ToString, "]", "]]") & "].dbo.CWMIS_Kzsjk_Kzdm_Info"
            Next

            ' Column 1 is the database name, so rows come back grouped by database.
            sSql = sSql & " order by 1"
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSql
            LocalData = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(LocalData) OrElse LocalData.Rows.Count = 0 Then
                MsgBox("无福润财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            Else
                For i = 0 To LocalData.Rows.Count - 1
                    ' Rows with a blank database name are skipped. DispName, at column 5, is the
                    ' text that OnLoadTree shows, e.g. code 01 and name X give "01|X".
                    If Not xFormat(LocalData.Rows(i)(0)) = "" Then
                        mRow = mTable.NewRow
                        mRow("ZtBh") = xFormat(LocalData.Rows(i)(1))
                        mRow("ZtName") = xFormat(LocalData.Rows(i)(2))
                        mRow("Database") = xFormat(LocalData.Rows(i)(0))
                        mRow("ServerName") = cobServer.Text
                        mRow("DBType") = m_DataBaseType
                        mRow("DispName") = xFormat(LocalData.Rows(i)(1)) & "|" & xFormat(LocalData.Rows(i)(2))
                        mTable.Rows.Add(mRow)
                    End If
                Next
            End If

        Else
            MsgBox("无福润财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function

        End If
        Return mTable
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '加载帐套 
    Public Function OnLoadAcctMore() As DataTable
        ' This is the alternative loader: it lists every non-system database and keeps those
        ' holding a user table whose upper-cased name ends in CWYEK.
        On Error GoTo err
        Dim sConn As String
        Dim i As Integer
        Dim mRow As DataRow

        Dim mTable As DataTable
        Dim sSql As String
        Dim LocalData As DataTable = Nothing

        Dim LocalData2 As DataTable
        LocalData2 = Nothing
        OnLoadAcctMore = LocalData2
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSql = " Select name "
        sSql &= " from sysdatabases "
        ' The system databases are excluded by upper-cased name, so casing on the server does not
        ' matter.
        sSql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSql &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        LocalData = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If IsNothing(LocalData) OrElse LocalData.Rows.Count = 0 Then
            MsgBox("无福润财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Each branch selects the database name three times from that database's sysobjects. A
        ' database with two matching tables, such as Cwyek and CWMIS_Zwsjk_Cwyek, therefore yields
        ' two rows.
        For i = 0 To LocalData.Rows.Count - 1
            If Not sSql = "" Then
                sSql &= Chr(13) & Chr(10) & " union all "
            End If
            sSql &= " select '" & Replace(xFormat(LocalData.Rows(i)(0)), "'", "''") & "' n1"
            sSql &= ",'" & Replace(xFormat(LocalData.Rows(i)(0)), "'", "''") & "' n2"
            sSql &= ",'" & Replace(xFormat(LocalData.Rows(i)(0)), "'", "''") & "' n3"
            sSql &= " from [" & Replace(xFormat(LocalData.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            sSql &= " where upper(name) like '%CWYEK' and type ='U'"
        Next
        If Not sSql = "" Then
            sSql &= " order by 1"
        End If
        If sSql = "" Then
            MsgBox("无福润财务软件帐套信息！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        LocalData2 = mFormInfo.MyP8Client.GetDataTable

        mTable = New DataTable
        mTable.TableName = "AcctData"
        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        mTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        mTable.Columns.Add("DispName")

        If IsNothing(LocalData2) OrElse LocalData2.Rows.Count = 0 Then
            MsgBox("无福润财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' ZtBh comes from the row position, not from the data: the first row gets "001" and the
        ' tenth gets "010". A skipped blank row still uses up its number.
        For i = 0 To LocalData2.Rows.Count - 1
            If Not xFormat(LocalData2.Rows(i)(0)) = "" Then
                mRow = mTable.NewRow
                mRow("ZtBh") = Format(i + 1, "000")
                mRow("ZtName") = xFormat(LocalData2.Rows(i)(0))
                mRow("Database") = xFormat(LocalData2.Rows(i)(0))
                mRow("ServerName") = cobServer.Text
                mRow("DBType") = m_DataBaseType
                mRow("DispName") = Format(i + 1, "000") & "|" & xFormat(LocalData2.Rows(i)(0))
                mTable.Rows.Add(mRow)
            End If
        Next i
        Return mTable
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '加载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is cleared first and filled at the end with the year range found. If no years
        ' are found, both values stay 0.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err
        Dim sSql As String = ""
        Dim LocalData As DataTable
        Dim tmpStartYear, tmpEndYear As Integer
        ' m_Flag must be set here, before any export, because it decides which table names every
        ' later query uses.
        m_Flag = fn_Check("CWMIS_Zwsjk_Cwyek", "1")
        If m_Flag = True Then
            ' Takes the distinct years of cd1 from the first and twelfth monthly Cwqz tables.
            ' Sorted ascending, the first row is the start year and the last row is the end year;
            ' rows 2019 and 2021 give a range of 2019 to 2021.
            sSql = "select distinct ND from (select year(cd1) ND from  CWMIS_Zwsjk_Cwqz01"
            sSql &= " Union select year(cd1) from  CWMIS_Zwsjk_Cwqz12) a order by ND"
        Else
            sSql = "select distinct ND from (select year(cd1) ND from  Cwqz01"
            sSql &= " Union select year(cd1) from  Cwqz12) a order by ND"
        End If
        ' This uses m_sConn, so OnLoadTreeItem or iniTranPar must have set it for the chosen
        ' database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        LocalData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(LocalData) OrElse LocalData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            tmpStartYear = LocalData.Rows(0)(0)
            tmpEndYear = LocalData.Rows(LocalData.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(tmpStartYear, tmpEndYear)
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    '加载期间列表
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo err

        MyBase.OnLoadPeriod(Nothing)
        Dim i, lYear As Integer
        Dim mCollect As ArrayList
        mCollect = New ArrayList

        lYear = mFormInfo.iBegYear
        ' Periods are always 1 to 12, whatever the year. These form fields are also what
        ' OnTranGLBal and OnTranGLVoucher loop over unless OnMyTranProc reloads them.
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            mCollect.Add(i)
        Next
        MyBase.OnLoadPeriod(mCollect)
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    '加载账套树
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err
        MyBase.OnLoadTree(Nothing)

        ' m_DataBaseType is taken from the form before loading, so the rows built in the loaders
        ' carry the current database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim LocalData As DataTable = Nothing

        If m_eLoadType = eLoadType.Acct Then
            LocalData = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            LocalData = OnLoadAcctMore()
        End If
        ' Both loaders return Nothing after showing their own message, so the tree simply stays
        ' empty.
        If IsNothing(LocalData) Then Exit Sub

        Dim mNode As TreeNode
        Dim j As Integer
        For j = 0 To LocalData.Rows.Count - 1

            ' Column 5 is DispName, and the whole DataRow is kept in Tag. GetNode and
            ' OnLoadTreeItem both recognise an account node by that DataRow tag.
            mNode = TVItems.Nodes.Add(LocalData.Rows(j)(5))
            mNode.Tag = LocalData.Rows(j)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    '选择帐套后，传递选择的帐套情况
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sConn As String = ""

        ' Only account nodes carry a DataRow tag; any other node leaves the current selection
        ' unchanged.
        If e.Tag.GetType Is GetType(DataRow) Then '-----------添加单帐套参数传入
            '单帐套处理
            vAcct = e.Tag
            mDBName = vAcct(2)
            sCompanyName = vAcct(1)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            ' m_sConn is set before OnLoadYear and OnLoadPeriod, because OnLoadYear queries the
            ' selected database through it.
            mFormInfo.MyP8Client.ConnectionString = m_sConn


            txtCustName.Text = sCompanyName
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else
            '多帐套处理
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf with a DataRow tag is exported at once through
    ''' iniTranPar, while any other node is searched for children. True is set only when a matching
    ''' node is found at this level; the result of the recursive call is not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim iNode As TreeNode
        For Each iNode In e.Nodes
            '仅将有选中的记录增加到传输节点中，无他
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                '赋予内容
                Call iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
    End Function

    '初始数值
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Unlike OnLoadTreeItem, the company name here comes from the node text after "|".
        ' "003|Acct" gives "Acct", and text without "|" is used whole.
        vAcct = e.Tag
        mDBName = vAcct(2)


        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The shared client must point at this database before OnTranBatch, because every export
        ' step passes mFormInfo.MyP8Client on.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '-----------------------20100528 批量转出时运行OnTranBatch
        OnTranBatch()

    End Function

    '------------2009-12-28，增加OnTranProc事件，当单帐套或多帐套时同时使用
    '执行批量转数事件
    '执行批量转数
    Public Overrides Function OnTranProc() As Boolean
        ' A progress bar is created before the tree walk, because the export steps called under
        ' OnTranBatch advance pAvi and check it for a stop.
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp)
        Call GetNode(TVItems)

        OnTranBatchOK()
    End Function


    Public Overrides Function OnMyTranProc() As Boolean

        ' Year, periods, path and export set are reloaded from the globals on every run, so values
        ' that OnLoadPeriod left in the fields are replaced.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The define file receives the period count, e.g. periods 3 to 5 give 5 - 3 + 1 = 3. If it
        ' fails, nothing else is written and the result stays False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        '输出的数据文件定义
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '创建文件期间        
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '文件类型
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '项目文件
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            '科目文件
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            '科目内容
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            '凭证文件
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        '返回导出成功
        OnMyTranProc = True
    End Function

    '下载期间 
    Private Function OnTranPeriod() As Boolean
        Dim msSQL As String = ""

        OnTranPeriod = False

        ' Writes twelve monthly periods for CurYear. The empty SQL and the shared client are
        ' handed to the export class.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    '下载文件类型
    Private Function OnTranProjectType() As Boolean
        Dim msSQL As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 0

        ' With an empty SQL string the export class decides what to write. iMaxProjectCount is
        ' reset just before, so later steps pass 0 unless something else changes it.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, msSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        Return True
    End Function

    '下载项目
    Private Function OnTranProject() As Boolean
        Dim msSQL As String = ""

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, msSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        Return True
    End Function

    '下载科目
    Private Function OnTranAccount() As Boolean
        Dim msSQL As String = ""
        OnTranAccount = False

        msSQL = "select distinct ck1"
        ' Strips the code wrapped in {}, [] or () out of ccck1, so that only the account name is
        ' left. The third column is the first digit of the code, and the fourth is the sign: 1 for
        ' codes starting with 1 or 4, otherwise -1.
        msSQL &= ", replace(replace(replace(ccck1,'{'+rtrim(ck1)+'}',''),'['+rtrim(ck1)+']',''),'('+rtrim(ck1)+')','')"
        msSQL &= ",left(ck1,1)"
        msSQL &= ",case when left(ck1,1)='1' or left(ck1,1)='4' then 1 else -1 end"
        msSQL &= ",0 "
        If m_Flag Then
            msSQL &= " from CWMIS_Zwsjk_Cwyek"
        Else
            msSQL &= " from Cwyek"
        End If

        msSQL &= " where ck1<>''"
        msSQL &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, msSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    '下载余额
    Private Function OnTranGLBal() As Boolean
        Dim msSQL As String = ""
        Dim i As Integer

        OnTranGLBal = False
        ' When OnIsZZGLBal is true, balances are exported once per period with empty SQL. The
        ' append-style flag is False for the first period and True for every later one, and the
        ' progress bar advances once for the whole loop.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                msSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, msSQL, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            msSQL = ""

            ' The opening balance column depends on the start period: period 1 reads je300, and a
            ' later start reads the column of the month before. BegPeriod = 4 gives je3 & "03",
            ' i.e. je303.
            If BegPeriod = 1 Then
                msSQL = "select ck1"
                ' The balance is multiplied by the same sign as in OnTranAccount, so account 2101
                ' is exported negated and account 1001 is exported as stored.
                msSQL &= ",je300 * (case when left(ck1,1)='1' or left(ck1,1)='4' then 1 else -1 end)"
                msSQL &= ",0 "
                If m_Flag Then
                    msSQL &= " from CWMIS_Zwsjk_Cwyek "
                Else
                    msSQL &= " from Cwyek "
                End If

                ' ck2='' keeps only the rows with a blank ck2, and rows with a blank account code
                ' are dropped.
                msSQL &= " where ck2='' and ck1<>''"
            Else
                msSQL = "select ck1"
                msSQL &= ",je3" & Format(BegPeriod - 1, "00") & " * (case when left(ck1,1)='1' or left(ck1,1)='4' then 1 else -1 end) "
                msSQL &= ",0 "
                If m_Flag Then
                    msSQL &= " from CWMIS_Zwsjk_Cwyek "
                Else
                    msSQL &= " from Cwyek "
                End If
                msSQL &= " where ck2=''  and ck1<>''"
            End If
            msSQL &= Chr(13) & Chr(10) & "order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, msSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()

        End If
        Return True
    End Function

    '下载凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim msSQL As String = ""

        OnTranGLVoucher = False

        msSQL = ""
        Dim i As Integer
        ' Builds one UNION ALL branch per period, joining that month's Cwpz and Cwqz tables on
        ' pzho. BegPeriod 3 and EndPeriod 5 use the tables numbered 03, 04 and 05.
        For i = BegPeriod To EndPeriod
            If Not i = BegPeriod Then
                msSQL &= " union all "
            End If

            msSQL &= " select ''"
            msSQL &= ",qz.cd1"
            msSQL &= ",month(qz.cd1)"
            msSQL &= ",''"
            msSQL &= ",qz.pzh "
            msSQL &= ",0"
            msSQL &= ",pz.ck1"
            msSQL &= ",pz.ay"
            ' The value of jd decides whether a line exports its je1 and sl1 pair or its je2 and
            ' sl2 pair; the other column gets 0.
            msSQL &= ",case when pz.jd='借' then pz.je1 else 0 end"
            msSQL &= ",case when pz.jd='贷' then pz.je2 else 0 end"
            msSQL &= ",case when pz.jd='借' then pz.sl1 else 0 end"
            msSQL &= ",case when pz.jd='贷' then pz.sl2 else 0 end"
            msSQL &= ",pz.ccck3"
            If m_Flag Then
                msSQL &= " from  CWMIS_Zwsjk_Cwpz" & i.ToString("00") & " pz"
                msSQL &= " inner join CWMIS_Zwsjk_Cwqz" & i.ToString("00") & "  qz on pz.pzho =qz.pzho "
            Else
                msSQL &= " from   Cwpz" & i.ToString("00") & " pz"
                msSQL &= " inner join Cwqz" & i.ToString("00") & "  qz on pz.pzho =qz.pzho "
            End If

        Next

        ' The result is sorted by month, the blank fourth column and voucher number, then account
        ' code and date, so the lines of each voucher stay together.
        msSQL &= " order by 3,4,5,7,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, msSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Tests whether the numeric value of the file type appears in the list of file types
        ' chosen for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '检查表是否存在字段
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo err
        Dim LocalData As New P8Client(m_DataBaseType)
        fn_Check = False
        Dim sSql As String = " select " & sField & " from " & sTable

        LocalData.ConnectionString = m_sConn
        LocalData.CommandText = sSql

        Return LocalData.Exec = ""
err:
    End Function
End Class
