' Lists SQL Server account databases as tree nodes and exports each checked account's
' general-ledger data into the files written by mExportClass. OnLoadTree fills TVItems from
' OnLoadAcct or OnLoadAcctMore and tags each node with its account DataRow. Selecting a node
' points m_sConn and sCompanyName at that database and reloads its years and periods. OnTranProc
' walks the checked leaf nodes through GetNode and iniTranPar, which reset the same connection
' fields before each MyBase.OnTranBatch call. OnMyTranProc writes the define file, then the
' period, project type, project, account, balance and voucher files in that order. Per-company
' tables are named [Company$Table] by fn_TBName, so sCompanyName must be set before any export
' query is built.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports p8Form

Public Class frmDynamicsNavSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Form settings shared with the base class. Its MyP8Client is the database client reused by
    ''' most queries here, so each caller sets ConnectionString before CommandText.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_sFile As String = ""
    ''' <summary>
    ''' Account row of the node last selected or exported, in the AcctData layout: Item(1) is ZtName
    ''' and Item(2) is Database.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount, lDays As Integer
    ''' <summary>
    ''' The year and period range start from the globals. OnLoadPeriod overwrites the period bounds
    ''' with 1 and 12, and OnMyTranProc reloads all three from the globals before exporting.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Only ever set to 0 in this class, so the account, balance and voucher exports receive 0 for
    ''' this argument.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string to the chosen account database. It is rebuilt on node selection and again
    ''' for each exported node. OnLoadYear, fn_Check and fn_CompanyName depend on it.
    ''' </summary>
    Private m_sConn As String
    Private BegDate, EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Holds the result of the database search in OnLoadAcct. Its first element is read as a
    ''' DataTable whose first column holds database names.
    ''' </summary>
    Private SvAcct As New ArrayList
    Private m_Flag As Boolean
    Private m_CompanyName As String

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Registers the form as a database collector for financial export on SQL Server only. The base
    ''' is called with Nothing first and then with the filled settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim Arr As New ArrayList
        Return Arr
    End Function

    ''' <summary>
    ''' Automatic search is not supported: the method returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Label_Err
        Return False

Label_Err:
    End Function

    ''' <summary>
    ''' Builds the account list by reading the company name from dbo.Company in every database
    ''' returned by the search. Each row is shaped for OnLoadTree: ZtBh, ZtName, Database,
    ''' ServerName, DBType, DispName.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Label_Err
        Dim i, j As Integer
        Dim vAcct As DataTable = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim sConn, sSQL As String
        ' When bolConWithServer is set, the server is addressed by the cobServer name; otherwise
        ' by IP, instance and port. Both connect to master, so each candidate database can be
        ' queried by its three-part name.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                                    MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                                    "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                                    MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                                    "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        ' Only the first element of the list returned by the database search (arguments "chart",
        ' 0) is used.
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "chart", 0)
        Dim Rows As Integer = CType(SvAcct(0), DataTable).Rows.Count
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        If Rows > 0 Then
            sSQL = ""
            ' Builds one UNION ALL query. Each database name is embedded both as a string literal
            ' with quotes doubled and as a bracketed identifier with ] doubled, so a name a'b
            ' becomes 'a''b' in the literal and [a'b] in the identifier.
            For i = 0 To Rows - 1
                If i <> 0 Then
                    sSQL &= vbNewLine + " Union All " + vbNewLine
                End If
                sSQL &= "  select distinct '" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(i)(0)), "'", "''") & "'"
                sSQL += ",name"
                sSQL &= " FROM [" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(i)(0)), "]", "]]") & "].dbo.Company"
            Next
            ' Ordering by column 1 sorts the accounts by database name, which fixes the 001, 002
            ' numbering below.
            sSQL += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            vAcct = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(vAcct) = True OrElse vAcct.Rows.Count = 0 Then
                ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
                Return dt
            End If
            ' Numbers follow the query row index: the third row gets ZtBh "003" and DispName
            ' "003|" plus its company name. A row with an empty database name is skipped but still
            ' uses up its number.
            For i = 0 To vAcct.Rows.Count - 1
                If xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    dr = dt.NewRow()
                    dr("ZtBh") = (i + 1).ToString("000")
                    dr("ZtName") = xFormat(vAcct.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    dr("Database") = xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    dr("ServerName") = MyBase.cobServer.Text
                    dr("DBType") = Me.m_DataBaseType
                    dr("DispName") = (i + 1).ToString("000") + "|" + xFormat(vAcct.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    dt.Rows.Add(dr)
                End If
            Next
            Return dt
        Else
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Return dt
        End If
' Any error, including a failed query, ends here. dt is still Nothing if the failure happens
' before it is created, and OnLoadTree then shows no nodes.
Label_Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dt
    End Function
    ''' <summary>
    ''' Alternative account list: scans every non-system database on the server and keeps those
    ''' holding a user table named COMPANY. The database name is used for both ZtName and Database.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Label_Err
        Dim i, j As Integer
        Dim vRetrun As DataTable = Nothing
        Dim vAcct, dt As DataTable
        Dim dr As DataRow
        Dim sConn, sSQL As String
        vAcct = Nothing
        dt = Nothing
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                                    MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                                    "Auto Translate=False")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                                    MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                                    "Auto Translate=False")
        End If
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' System and sample databases are excluded by comparing the upper-cased name.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        ' Returns Nothing rather than an empty table when no database is listed; OnLoadTree then
        ' stops without adding nodes.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vRetrun
        End If
        ' Each sub-select yields the database name three times, and only when that database's
        ' sysobjects has a user table (type U) named COMPANY. A LIKE without wildcards acts as an
        ' equality test, so databases without the table add no row.
        For i = 0 To dt.Rows.Count - 1
            If sSQL <> "" Then
                sSQL &= vbNewLine + " union all "
            End If
            sSQL &= " select '" & CommLib.clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n1"
            sSQL &= ",'" & CommLib.clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n2"
            sSQL &= ",'" & CommLib.clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "' n3"
            sSQL &= " from [" & CommLib.clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "].dbo.sysobjects "
            sSQL &= " where upper(name) like 'COMPANY' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL &= " order by 1"
        End If
        If sSQL = "" Then
            ModPub.MsgBox("无财务软件帐套信息！", MsgBoxStyle.Information, "")
            Return vRetrun
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vAcct = mFormInfo.MyP8Client.GetDataTable
        vRetrun = New DataTable
        vRetrun.TableName = "AcctData"
        vRetrun.Columns.Add("ZtBh")
        vRetrun.Columns.Add("ZtName")
        vRetrun.Columns.Add("Database")
        vRetrun.Columns.Add("ServerName")
        vRetrun.Columns.Add("DBType")
        vRetrun.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vRetrun.Columns.Add("DispName")
        ' From this point an empty table, not Nothing, is returned when no database matched.
        If IsNothing(vAcct) = True OrElse vAcct.Rows.Count = 0 Then
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vRetrun
        End If
        For i = 0 To vAcct.Rows.Count - 1
            If xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                dr = vRetrun.NewRow()
                dr("ZtBh") = Format(i + 1, "000")
                ' ZtName is the database name here. OnLoadTreeItem copies it into sCompanyName, so
                ' in this mode table names are prefixed with the database name.
                dr("ZtName") = xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr("Database") = xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr("ServerName") = MyBase.cobServer.Text
                dr("DBType") = Me.m_DataBaseType
                dr("DispName") = Format(i + 1, "000") + "|" + xFormat(vAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRetrun.Rows.Add(dr)
            End If
        Next

        Return vRetrun
Label_Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vRetrun
    End Function

    ''' <summary>
    ''' Passes the earliest and latest year found in the company's Accounting Period table to the
    ''' base. m_sConn and sCompanyName must already point at the selected account.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Label_Err
        Dim i, t As Integer
        Dim vAcct As DataTable
        Dim sSQL As String = ""
        ' Uses distinct years of [Starting Date]: periods starting in two different years give two
        ' rows.
        sSQL = "select  distinct year([Starting Date]) from " + fn_TBName("Accounting Period", Me.sCompanyName) + " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vAcct = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vAcct) = True OrElse vAcct.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The rows are ascending, so the first and last rows are the start and end year. If no
            ' year is found, both stay 0 and the base still gets (0, 0).
            t = vAcct.Rows(0)(0)
            i = vAcct.Rows(vAcct.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(t, i)
        Exit Function
Label_Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Offers periods 1 to 12 for every year. BegPeriod and EndPeriod stay at 1 and 12 until
    ''' OnMyTranProc reloads them from the globals.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Label_Err
        MyBase.OnLoadPeriod(Nothing)
        Dim j As Integer
        Dim vYear As Integer
        Dim vArr As ArrayList = New ArrayList
        vYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For j = BegPeriod To EndPeriod
            vArr.Add(j)
        Next
        MyBase.OnLoadPeriod(vArr)
        Exit Function
Label_Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds TVItems as a flat list, one node per account row, labelled with column 5 (DispName)
    ''' and tagged with the row itself. m_eLoadType decides which loader runs; any other value
    ''' leaves the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrLabel
        MyBase.OnLoadTree(Nothing)
        Me.m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim i As Integer
        Dim vTreeNode As Windows.Forms.TreeNode
        Dim vAcctData As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            vAcctData = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vAcctData = OnLoadAcctMore()
        End If
        If IsNothing(vAcctData) Then Exit Sub
        For i = 0 To vAcctData.Rows.Count - 1
            vTreeNode = TVItems.Nodes.Add(vAcctData.Rows(i)(5))
            vTreeNode.Tag = vAcctData.Rows(i)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrLabel:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow switch the account. mDBName, sCompanyName, m_sConn and the
    ''' client connection are set first because OnLoadYear queries the new company's tables.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As Windows.Forms.TreeNode)
        Dim str As String = ""
        '帐套切换，继续导出事件
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            Me.sCompanyName = vAcct.Item(1)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                               "Auto Translate=False")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                               MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, _
                               , , "Auto Translate=False")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.txtCustName.Text = sCompanyName
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth-first, starting from the TreeView itself (e is late-bound and needs
    ''' only a Nodes collection). Runs iniTranPar for each checked leaf tagged with a DataRow. A
    ''' checked node with children is only descended into. Results of the recursive calls are
    ''' discarded, so True means a match at this level only.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        '重载到最底层节点
        For Each t As Windows.Forms.TreeNode In e.Nodes
            If t.Checked AndAlso t.Nodes.Count = 0 AndAlso t.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(t)
            Else
                GetNode(t)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one checked account and hands control to the base batch routine. The company name
    ''' is the node text after "|": "002|ABC" gives "ABC", the ZtName part of DispName.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, , , _
                               "Auto Translate=False")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                               MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, _
                               , , "Auto Translate=False")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Runs an export: stops with False if the base input check fails. Creates the progress bar
    ''' shared through pAvi and mFormInfo.TranPgr, sizes its steps, exports every checked account,
    ''' then reports the batch as finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '检查必须项

        If MyBase.OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Exports the account that m_sConn and sCompanyName currently point at, using the year and
    ''' period range from the globals.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bok As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bok = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so 4 to 6 gives 3. If the define file
        ' fails, the method returns False and no data file is written.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
        Else
            pAvi.xAddStep()
            ' Each file runs only when its type is selected, in a fixed order. The first step
            ' returning False ends the method with False and skips OnExportOK.
            If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) = True Then
                '会计分录
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function '会计期间文件;
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function '项目分类
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function '项目
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function ' 科目文件;
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function '科目余额;
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function '凭证文件;
            End If
            mExportClass.OnExportOK()
            bok = True
        End If
        Return bok
    End Function


    '导出期间
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bok As Boolean = False
        '"DOCTYPE,PROJECTTYPE; "年", "会计年", "数字12表示一年的会计期间12个月"
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped = True Then Return bok
        pAvi.xAddStep()
        bok = True
        Return bok
    End Function
    '导出项目分类文件,由于是无流水号,则调用自动转换功能
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bok As Boolean = False
        ' Resets the shared count before the project-type export. That export passes an empty
        ' query and a count of 1.
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped = True Then Return bok
        pAvi.xAddStep()
        bok = True
        Return bok
    End Function
    '导出项目文件
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bok As Boolean = False
        ' Also passes an empty query and a count of 1.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped = True Then Return bok
        pAvi.xAddStep()
        bok = True
        Return bok
    End Function
    '导出科目文件
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bok As Boolean = False

        ' Each G/L account supplies its number, its name, a class (first character) and a
        ' direction of 1 for numbers starting with 1 or 4, else -1. Account 1110 gives class 1 and
        ' direction 1; account 2210 gives class 2 and direction -1.
        sSQL = " SELECT [no_] "
        sSQL &= ",name"
        sSQL &= ",left(no_,1)"
        sSQL &= ",case when left(no_,1)=1 OR LEFT(no_,1)=4 then 1 else -1 end "
        sSQL &= ",0 "
        sSQL &= " from " + fn_TBName("G_L Account", Me.sCompanyName)
        sSQL &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped = True Then Return bok
        pAvi.xAddStep()
        bok = True
        Return bok
    End Function
    '导出期间余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim bok As Boolean = False
        ' When OnIsZZGLBal is true, the export class is called once per period with an empty
        ' query, passing False for the first period and True for later ones. Otherwise one
        ' opening-balance query is built here.
        If OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                sSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped = True Then Return bok
            Next
            pAvi.xAddStep()
        Else
            sSQL = ""
            ' Opening balance is debit minus credit of all entries before the start period, signed
            ' by the same 1/4 rule as the accounts. BegPeriod 1 counts earlier years only;
            ' BegPeriod 4 adds months 1 to 3 of CurYear. Debit 100 and credit 300 on an account
            ' starting with 2 gives (100 - 300) * -1 = 200.
            If BegPeriod = 1 Then
                sSQL = " SELECT [g_l account no_] "
                sSQL &= " ,(sum(CONVERT(DECIMAL(18,2),[Debit Amount]))-sum(CONVERT(DECIMAL(18,2),[Credit Amount])))*(case when left([g_l account no_],1)=1 or left([g_l account no_],1)=4 then 1 else -1 end)"
                sSQL &= " ,0"
                sSQL &= "  from " + fn_TBName("G_L Entry", Me.sCompanyName)
                sSQL &= "  where year([posting date])<" & CurYear
                sSQL &= "  group by [g_l account no_]"
            Else
                sSQL = " SELECT [g_l account no_] "
                sSQL &= " ,(sum(CONVERT(DECIMAL(18,2),[Debit Amount]))-sum(CONVERT(DECIMAL(18,2),[Credit Amount])))*(case when left([g_l account no_],1)=1 or left([g_l account no_],1)=4 then 1 else -1 end)"
                sSQL &= " ,0"
                sSQL &= "  from " + fn_TBName("G_L Entry", Me.sCompanyName)
                sSQL &= "  where year([posting date])<" & CurYear
                sSQL &= "  or (month([posting date])<" & BegPeriod & " and year([posting date])=" & CurYear & ")"
                sSQL &= "  group by [g_l account no_]"
            End If
            ' Balances are sorted by account number.
            sSQL = sSQL + vbNewLine + "order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped = True Then Return bok

            pAvi.xAddStep()
        End If
        bok = True
        Return bok
    End Function
    '凭证
    Private Function OnTranGLVoucher() As Boolean
        ' Each G/L entry posted in CurYear within months BegPeriod to EndPeriod becomes one
        ' voucher line. The transaction number groups the lines, the month gives the period,
        ' amounts are cast to two decimals, and the user ID is the last column; the '' and 0
        ' columns fill fixed positions.
        Dim sSQL As String = ""
        Dim bok As Boolean = False
        sSQL = ""
        sSQL &= " select ''"
        sSQL &= ",CONVERT(DATE,[posting date]) "
        sSQL &= ",MONTH(CONVERT(DATE,[posting date])) "
        sSQL &= ",''"
        sSQL &= " ,[transaction no_]"
        sSQL &= ",0"
        sSQL &= ",[G_L Account No_]"
        sSQL &= ",RTRIM([Description])"
        sSQL &= ",CONVERT(DECIMAL(18,2),[Debit Amount])"
        sSQL &= ",CONVERT(DECIMAL(18,2),[Credit Amount])"
        sSQL &= ",0"
        sSQL &= ",0"
        sSQL &= ",[User ID]"

        sSQL &= " from " + fn_TBName("G_L Entry", Me.sCompanyName)
        sSQL &= " where year([posting date])=" & CurYear
        sSQL &= " and month([posting date]) between " & BegPeriod & " and " & EndPeriod
        '按期间,类型,单据号,流水号排序'
        sSQL &= " order by 3,4,5,7,2"

        ' Column 4 is a constant, so rows arrive grouped by month, then transaction number, then
        ' account, then posting date.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped = True Then Return bok

        pAvi.xAddStep()
        bok = True
        Return bok
    End Function

    ''' <summary>
    ''' True when the given file type is in the list of file types chosen for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Checks whether a field can be selected from a table on m_sConn, using its own client.
    ''' Returns True when Exec returns an empty string and False on any error.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Label_Err
        Dim m_Client As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        Dim vSql As String = " select " & sField & " from " & sTable
        m_Client.ConnectionString = m_sConn
        m_Client.CommandText = vSql
        Return (m_Client.Exec = "")
Label_Err:
    End Function

    ''' <summary>
    ''' Reads the company name from a database's dbo.company table through m_sConn, doubling ] in
    ''' the database name.
    ''' </summary>
    Private Function fn_CompanyName(ByVal sDBName As String) As String
        Dim m_Client As New CommLib.P8Client(m_DataBaseType)
        Dim vSql As String = " select name from [" & Replace(sDBName, "]", "]]") & "].dbo.company"
        m_Client.ConnectionString = m_sConn
        m_Client.CommandText = vSql
        Return CStr(m_Client.GetValue)
    End Function

    ''' <summary>
    ''' Builds the bracketed name of a per-company table: ("G_L Entry", "ABC") gives [ABC$G_L
    ''' Entry]. A ] in the company name is doubled, and an empty company gives [G_L Entry].
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sCompanyName As String = "") As String
        Dim sName As String = ""
        If sCompanyName <> "" Then
            sName = "[" + Replace(sCompanyName, "]", "]]") + "$" + sTableName + "]"
        Else
            sName = "[" + sTableName + "]"
        End If
        Return sName
    End Function
End Class
