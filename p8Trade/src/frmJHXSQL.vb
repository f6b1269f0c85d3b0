' Reads accounting ledgers kept in SQL Server databases and writes their financial data out
' through the shared export class. OnLoadTree asks the master database for the databases that
' contain a user table AVOUCHER, and under each one adds a node for every currency in its AMNY
' table. Each node's Tag is a DataRow in which column 2 is the database and column 0 is the
' currency code, or the database name on a database node. Selecting a node builds m_sConn and
' loads the years and periods. On transfer, GetNode visits each checked leaf, and iniTranPar
' points the shared connection and currency fields at it before calling the base batch step.
' OnMyTranProc writes the define file, then runs the period, project type, project, account,
' balance and voucher exports in that order for each selected file type, and stops at the first
' failure.
Imports CommLib.clsDataLib
Imports CommLib.DBExpand
Imports CommLib

Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.clsComm
Public Class frmJHXSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client runs the queries in this
    ''' class, and its ConnectionString is reassigned before each use.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' Row of the tree node last selected or exported, set by OnLoadTreeItem and iniTranPar. The
    ''' local vAcct DataTable in OnLoadAcctMore is a separate variable that hides this field.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the globals when the form is built. OnMyTranProc reloads all three before
    ''' exporting, and OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Overwritten from mFormInfo.eDataBaseType in OnLoadTree. OnLoadBZ, N2Z and the DBType column
    ''' all read this field.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer  '数据库类型


    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed as the last argument of the account, standard
    ''' balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private vItem As DataTable

    Dim sItemValue As String
    ''' <summary>
    ''' Connection string for the database of the selected or exported node. OnLoadYear and
    ''' OnLoadPeriod use it, so it must already be set by OnLoadTreeItem.
    ''' </summary>
    Private m_sConn As String

    Dim BegDate, EndDate As String
    Private mDBName As String = ""

    ''' <summary>
    ''' Column 0 of the chosen row. On a currency node this is the Mny code that filters the balance
    ''' and voucher queries by A.MNY; on a database node it is the database name.
    ''' </summary>
    Private mAmnyCode As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing, then again after mFormInfo is set to database
        ' collection, finance export info and SQL Server as the only database type.
        MyBase.OnP8Start(Nothing)

        Me.mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        Me.mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(Me.mFormInfo)
    End Sub

    ''' <summary>
    ''' Offers no search entries and always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        On Error GoTo ExitHere

        Dim MyAL As New ArrayList

        Return MyAL

ExitHere:
    End Function

    ''' <summary>
    ''' Reports False whatever StartPara holds.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo ExitHere

        Return False

ExitHere:
    End Function

    ''' <summary>
    ''' Builds the DBData table of ledger databases in two queries: first it lists the user
    ''' databases, then it keeps those that hold an AVOUCHER table. It returns Nothing on an empty
    ''' result or an error.
    ''' </summary>
    Public Function OnLoadAcctMore() As System.Data.DataTable

        On Error GoTo ExitHere
        Dim aDT As DataTable
        Dim aDT1 As DataTable
        Dim aDT2 As DataTable
        Dim aDT3 As DataTable
        Dim sSQL As String
        aDT = Nothing
        aDT1 = Nothing
        aDT2 = Nothing
        aDT3 = Nothing
        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port fields. OnLoadBZ, OnLoadTreeItem and iniTranPar repeat the same
        ' choice.
        If bolConWithServer Then
            sSQL = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sSQL = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '查询该服务器下有哪些帐套
        Dim iFor As Integer
        Dim vAcct As DataTable
        Dim vSQL As String
        Dim iFor1 As Integer
        Dim vAcctTb As DataTable

        vSQL = ""
        vSQL = " Select name "
        vSQL = vSQL + " from sysdatabases "
        ' Skips system and sample databases. Names are upper-cased before the comparison, so
        ' letter case does not matter.
        vSQL = vSQL + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        vSQL = vSQL + " Order by name "

        '打开连接
        Me.mFormInfo.MyP8Client.ConnectionString = sSQL
        Me.mFormInfo.MyP8Client.CommandText = vSQL
        vAcct = Me.mFormInfo.MyP8Client.GetDataTable

        vSQL = ""

        ' Returns Nothing rather than an empty table; OnLoadTree checks IsNothing and stops.
        If IsNothing(vAcct) OrElse vAcct.Rows.Count = 0 Then
            ModPub.MsgBox("无九恒星帐套!", MsgBoxStyle.Information, "")
            Return aDT
        End If

        ' Adds one SELECT per database, joined with UNION ALL. A branch returns the database name
        ' as a literal only when that database's sysobjects has a user table AVOUCHER. Quotes are
        ' doubled in the literal and ] is doubled in the bracketed name, so a database named A'B]C
        ' becomes 'A''B]C' and [A'B]]C].
        For iFor = 0 To vAcct.Rows.Count - 1
            If vSQL <> "" Then vSQL = vSQL & ControlChars.NewLine & " union all "
            vSQL = vSQL & " select '" & Replace(xFormat(vAcct.Rows(iFor).Item(0)), "'", "''") & "' n1"
            vSQL = vSQL & " from [" & Replace(xFormat(vAcct.Rows(iFor).Item(0)), "]", "]]") & "].dbo.sysobjects "
            vSQL = vSQL & " where upper(name) ='AVOUCHER' and type ='U'"
        Next iFor

        If vSQL <> "" Then
            ' The ORDER BY is added once at the end, so it sorts the whole union.
            vSQL = vSQL & " order by 1"
        End If

        '打开连接
        Me.mFormInfo.MyP8Client.ConnectionString = sSQL
        Me.mFormInfo.MyP8Client.CommandText = vSQL
        aDT1 = Me.mFormInfo.MyP8Client.GetDataTable

        Dim MyTB As DataTable
        Dim aDR As DataRow
        MyTB = New DataTable
        MyTB.TableName = "DBData"
        '账套数据表:账套号,账套名称,数据库名称,数据库服务器,数据库类型,显示名称
        MyTB.Columns.Add("ZtBh")
        MyTB.Columns.Add("ZtName")
        MyTB.Columns.Add("Database")
        MyTB.Columns.Add("ServerName")

        MyTB.Columns.Add("DBType")
        MyTB.Columns("DBType").DataType = GetType(eDataBaseType)

        MyTB.Columns.Add("DispName")

        If IsNothing(aDT1) OrElse aDT1.Rows.Count = 0 Then
            ModPub.MsgBox("无九恒星帐套!", MsgBoxStyle.Information, "")
            Return aDT
        End If

        For iFor = 0 To aDT1.Rows.Count - 1
            ' For a database row, every text column holds the database name.
            If xFormat(aDT1.Rows(iFor).Item(0)) <> "" Then

                aDR = MyTB.NewRow
                aDR.Item("ZtBh") = xFormat(aDT1.Rows(iFor).Item(0))
                aDR.Item("ZtName") = xFormat(aDT1.Rows(iFor).Item(0))
                aDR.Item("Database") = xFormat(aDT1.Rows(iFor).Item(0))
                aDR.Item("ServerName") = Me.cobServer.Text
                aDR.Item("DBType") = Me.m_DataBaseType
                aDR.Item("DispName") = xFormat(aDT1.Rows(iFor).Item(0))
                MyTB.Rows.Add(aDR)
            End If

        Next
        Return MyTB
ExitHere:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return aDT
    End Function

    ''' <summary>
    ''' Lists the currencies of one ledger database as AcctData rows laid out like DBData, with the
    ''' currency code in ZtBh.
    ''' </summary>
    Public Function OnLoadBZ(ByVal sDBName As String) As System.Data.DataTable
        On Error GoTo ExitHere
        Dim aDT As New DataTable
        Dim aEmptyDT As DataTable
        Dim sSQL As String

        ' aEmptyDT keeps the table created at declaration, which has no columns and no rows,
        ' because aDT is reassigned below. Failures return this empty table, not Nothing, and
        ' OnLoadTree skips it because it has zero rows.
        aEmptyDT = aDT

        If bolConWithServer Then
            sSQL = xGetConntionString(ConfigData, Me.m_DataBaseType, sDBName, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sSQL = xGetConntionString(ConfigData, Me.m_DataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '查询该帐套有哪些币种
        Dim vSQL As String
        ' The second column joins code and name with '-'.
        vSQL = "select Mny"
        vSQL = vSQL & " , Mny + '-' + MnyName "
        vSQL = vSQL + " From " + fn_TBName("AMNY")
        vSQL = vSQL + " order by 1"

        '打开连接
        Me.mFormInfo.MyP8Client.ConnectionString = sSQL
        Me.mFormInfo.MyP8Client.CommandText = vSQL
        aDT = Me.mFormInfo.MyP8Client.GetDataTable
        Dim MyTB As DataTable
        Dim aDR As DataRow
        MyTB = New DataTable
        MyTB.TableName = "AcctData"

        MyTB.Columns.Add("ZtBh")
        MyTB.Columns.Add("ZtName")
        MyTB.Columns.Add("Database")
        MyTB.Columns.Add("ServerName")

        MyTB.Columns.Add("DBType")
        MyTB.Columns("DBType").DataType = GetType(eDataBaseType)

        MyTB.Columns.Add("DispName")

        If IsNothing(aDT) OrElse aDT.Rows.Count = 0 Then
            ModPub.MsgBox("九恒星财务软件无币种信息!", MsgBoxStyle.Information, "")
            Return aEmptyDT
        End If

        Dim iFor As Integer
        For iFor = 0 To aDT.Rows.Count - 1
            ' For Mny '01' and MnyName 'X', ZtName becomes '01-X' and DispName becomes '01|01-X'.
            ' Rows with a blank code are skipped.
            If xFormat(aDT.Rows(iFor).Item(0)) <> "" Then

                aDR = MyTB.NewRow
                aDR.Item("ZtBh") = xFormat(aDT.Rows(iFor).Item(0))
                aDR.Item("ZtName") = xFormat(aDT.Rows(iFor).Item(1))
                aDR.Item("Database") = sDBName
                aDR.Item("ServerName") = Me.cobServer.Text
                aDR.Item("DBType") = Me.m_DataBaseType
                aDR.Item("DispName") = xFormat(aDT.Rows(iFor).Item(0)) & "|" & xFormat(aDT.Rows(iFor).Item(1))
                MyTB.Rows.Add(aDR)
            End If

        Next

        Return MyTB
ExitHere:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return aEmptyDT

    End Function

    '检查年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        ' The base is cleared with 0,0 first; if the query raises an error, the handler shows the
        ' message and the cleared values stay.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ExitHere

        Dim iFor2 As Integer
        Dim vSQL, vYearSQL As String
        Dim iBegYear, iLastYear As Integer
        Dim vYear As DataTable


        vYearSQL = ""
        vYearSQL = "SELECT DISTINCT YR"
        vYearSQL = vYearSQL + " From " + fn_TBName("AYEAR")
        vYearSQL = vYearSQL + " order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = vYearSQL
        vYear = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vYear) OrElse vYear.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The years are sorted ascending, so the first row is the earliest year and the last
            ' row the latest. With no rows, both values stay 0 when passed to the base.
            iBegYear = vYear.Rows(0).Item(0)
            iLastYear = vYear.Rows(vYear.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(iBegYear, iLastYear)

        Exit Function
ExitHere:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        Dim MyAL As ArrayList

        On Error GoTo ExitHere
        MyBase.OnLoadPeriod(Nothing)

        Dim iFor, iFor2 As Integer
        Dim vSQL, vPeriodSQL As String
        Dim vPeriod As DataTable
        Dim iXNMQ As Integer
        vPeriodSQL = ""
        vPeriod = New DataTable
        MyAL = New ArrayList
        ' Periods are taken for the form's begin year only, and the CurYear field is changed as a
        ' side effect.
        CurYear = Me.mFormInfo.iBegYear

        vPeriodSQL = "SELECT DISTINCT PRD"
        vPeriodSQL = vPeriodSQL + " From " + fn_TBName("AVOUCHER")
        ' Only periods that have vouchers in AVOUCHER for that year are listed.
        vPeriodSQL = vPeriodSQL + " where YR=" & CurYear
        vPeriodSQL = vPeriodSQL + " order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = vPeriodSQL
        vPeriod = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vPeriod) OrElse vPeriod.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)

        Else
            For iFor = 0 To vPeriod.Rows.Count - 1
                MyAL.Add(vPeriod.Rows(iFor).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(MyAL)

        Exit Function
ExitHere:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim vJDBZ As Object
        Dim vBZ As DataTable
        Dim aNode As TreeNode
        Dim iFor As Integer
        Dim iFor1 As Integer
        Dim asNode As TreeNode

        On Error GoTo ExitHere
        MyBase.OnLoadTree(Nothing)

        ' Must run before OnLoadAcctMore and OnLoadBZ, because OnLoadBZ builds its connection
        ' string and DBType column from this field.
        m_DataBaseType = Me.mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim aDT As DataTable
        aDT = Nothing
        aDT = Me.OnLoadAcctMore
        If IsNothing(aDT) Then Exit Sub


        For iFor = 0 To aDT.Rows.Count - 1
            ' The node text comes from DispName. The Tag keeps the whole row so OnLoadTreeItem and
            ' iniTranPar can read the database (2) and the code (0).
            aNode = TVItems.Nodes.Add(aDT.Rows(iFor).Item(5))
            aNode.Tag = aDT.Rows(iFor)

            vBZ = Me.OnLoadBZ(aNode.Tag.Item(2))
            ' A database with no currencies stays a leaf node tagged with its own row. GetNode can
            ' still export it, with mAmnyCode set to the database name.
            If IsNothing(vBZ) OrElse vBZ.Rows.Count = 0 Then
            Else
                vBZ.TableName = "AcctData"

                For iFor1 = 0 To vBZ.Rows.Count - 1
                    asNode = aNode.Nodes.Add(vBZ.Rows(iFor1).Item(5))
                    asNode.Tag = vBZ.Rows(iFor1)
                Next

                aNode.Expand()
            End If
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub
ExitHere:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        vSQL = ""
        ' Only DataRow tags are handled; nodes with other tags change nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            Me.vAcct = e.Tag
            mDBName = vAcct.Item(2)
            mAmnyCode = vAcct.Item(0)

            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years load before periods. OnLoadPeriod takes its year from mFormInfo.iBegYear.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first and runs iniTranPar for each node that qualifies. The recursive
    ''' calls' return values are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        Dim iFor As Object
        Dim aNode As TreeNode
        For Each aNode In e.Nodes
            ' A node qualifies only if it is checked, has no children and carries a DataRow. A
            ' checked node that has children is not exported itself; its children are examined
            ' instead, whether or not the parent is checked.
            If aNode.Checked = True AndAlso aNode.Nodes.Count = 0 AndAlso aNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Me.iniTranPar(aNode)
            Else
                GetNode(aNode)
            End If
        Next

    End Function

    ''' <summary>
    ''' Points the shared fields and connection at one checked node, then runs the base batch step
    ''' for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Dim vSQL As String
        Dim vDBName As String, vYearSQL As String

        Me.vAcct = e.Tag

        mDBName = vAcct.Item(2)
        mAmnyCode = vAcct.Item(0)

        ' On a currency node the text after '|' becomes the company name, so '01|01-X' gives
        ' '01-X'. A database node uses its whole trimmed text.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim mProStep As p8Form.clsProStep
        Dim iFor As Integer
        Dim sDBName As String
        Dim iCount As Integer

        If Not MyBase.OnCheckInput Then
            Exit Function
        End If

        ' The progress bar is created and registered before the tree walk. Its step count comes
        ' from clsProStep, and each export step below adds one step.
        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = Me.pAvi

        mProStep = New p8Form.clsProStep(Me)
        Me.pAvi.xSetProgressStep(mProStep.OnGetSetp(), 0)

        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()

    End Function

    '导出总账部分的信息
    Public Overrides Function OnMyTranProc() As Boolean
        Dim iFor As Integer
        Dim bBool As Boolean = False
        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        ' The export range is reloaded from the globals, replacing any values OnLoadPeriod left in
        ' these fields.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo


        bBool = False

        '创建DEFINE&FILE文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function

        pAvi.xAddStep()

        '---------------------------------------基础信息的处理-------------------------
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '期间("期间数据文件")
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not Me.OnTranPeriod() Then Exit Function

            '项目类型("项目类型数据文件")
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not Me.OnTranProjectType() Then Exit Function

            '项目表("项目表数据文件")
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not Me.OnTranProject() Then Exit Function

            '会计科目("会计科目代码表")
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not Me.OnTranAccount() Then Exit Function

            '科目余额("科目余额表")
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not Me.OnTranGLBal() Then Exit Function

            '记账凭证("凭证表及表体")
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not Me.OnTranGLVoucher() Then Exit Function

        End If

        mExportClass.OnExportOK()
        Return True
    End Function


    Private Function OnTranPeriod() As Boolean


        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        OnTranPeriod = False

        vSQL = ""
        ' Exports monthly periods with 12 periods for CurYear.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, _
                            pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        ' Checked after each export, so a stopped run exits before its progress step is counted.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True


    End Function


    Private Function OnTranProjectType() As Boolean

        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        OnTranProjectType = False

        vSQL = ""
        ' Later exports pass this field as their last argument.
        iMaxProjectCount = 0

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                        mFormInfo.MyP8Client, vSQL, pAvi, , 1) = False Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True


    End Function

    Private Function OnTranProject() As Boolean
        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        OnTranProject = False

        vSQL = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                        mFormInfo.MyP8Client, vSQL, pAvi, , 1) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True


    End Function

    Private Function OnTranAccount() As Boolean

        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String

        OnTranAccount = False

        vSQL = ""
        vSQL = "SELECT KM "
        vSQL = vSQL + ",KMNAME "
        ' The first character of the account code, so '1001' gives '1'.
        vSQL = vSQL + ",SUBSTRING(KM,1,1) "
        ' DIR 2 becomes -1; any other value passes through unchanged.
        vSQL = vSQL + ",CASE WHEN  DIR=2 THEN -1 ELSE  DIR END"
        vSQL = vSQL + ",0"
        vSQL = vSQL + " FROM AKM "
        ' The table name is not passed through fn_TBName; it is resolved in the database named in
        ' m_sConn.
        vSQL = vSQL + " WHERE YR= " & Me.CurYear
        vSQL = vSQL + " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                        mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean

        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String
        Dim iFor As Integer

        OnTranGLBal = False

        vSQL = ""
        ' Uses one of two balance layouts: a per-period layout with opening balance and period
        ' totals, or a single opening-balance query.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '自制科目表
            For iFor = BegPeriod To EndPeriod
                ' The outer SUM merges two parts per account: the opening balance from periods
                ' before iFor, and period iFor's debit and credit totals. If an account has DIR 1,
                ' debit 100 in PRD 0, and debit 20 and credit 5 in PRD 1, then iFor=1 gives QCYE
                ' 100, JFLJJE 20 and DFLJJE 5.
                vSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                vSQL = vSQL + " FROM ( "
                vSQL = vSQL + " SELECT A.KM AS KMDM, "
                vSQL = vSQL & iFor & " AS QJ "
                ' The sign follows DIR. Debit 30 and credit 100 with DIR 2 gives (30-100)*-1 = 70.
                vSQL = vSQL + " ,(SUM(A.JVAL)-SUM(A.DVAL))*MAX(CASE WHEN B.DIR=2 THEN -1 ELSE B.DIR END) AS QCYE "
                vSQL = vSQL + " ,(SUM(A.JQTY)-SUM(A.DQTY))*MAX(CASE WHEN B.DIR=2 then -1 ELSE  B.DIR END) AS QCSL "
                vSQL = vSQL + " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                vSQL = vSQL + " from AINITVAL A,AKM B"
                vSQL = vSQL + " Where A.KM=B.KM AND A.YR=B.YR "
                vSQL = vSQL + " AND A.PRD <" & iFor
                vSQL = vSQL + " AND  A.YR=" & CurYear
                vSQL = vSQL + " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
                vSQL = vSQL + " GROUP BY A.KM"

                vSQL = vSQL + " UNION ALL "

                vSQL = vSQL + " SELECT A.KM AS KMDM, "
                vSQL = vSQL & iFor & " AS QJ "
                vSQL = vSQL + " ,0 AS QCYE "
                vSQL = vSQL + " ,0 AS QCSL "
                vSQL = vSQL + " ,SUM(A.JVAL) AS JFLJJE ,SUM(A.DVAL) AS DFLJJE ,SUM(A.JQTY) AS JFLJSL ,SUM(A.DQTY) AS DFLJSL "
                vSQL = vSQL + " from AINITVAL A,AKM B"
                vSQL = vSQL + " Where A.KM=B.KM AND A.YR=B.YR "
                vSQL = vSQL + " AND A.PRD =" & iFor
                vSQL = vSQL + " AND  A.YR=" & CurYear
                vSQL = vSQL + " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
                vSQL = vSQL + " GROUP BY A.KM"
                vSQL = vSQL + " )V "
                vSQL = vSQL + " GROUP BY V.KMDM"
                vSQL = vSQL + " order by 1,2"

                ' The sixth argument is False for the first period and True for each later one.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                mFormInfo.MyP8Client, vSQL, pAvi, (iFor > BegPeriod), 1) = False Then Exit Function

                If pAvi.xStoped Then Exit Function

            Next iFor
            ' The whole period loop counts as a single progress step.
            pAvi.xAddStep()
        Else
            '标准科目表
            vSQL = "select A.KM,(SUM(A.JVAL)-SUM(A.DVAL))*MAX(CASE WHEN B.DIR=2 THEN -1 ELSE B.DIR END)"
            vSQL = vSQL + ", (SUM(A.JQTY)-SUM(A.DQTY))*MAX(CASE WHEN B.DIR=2 then -1 ELSE  B.DIR END) "
            vSQL = vSQL + " from AINITVAL A,AKM B"
            ' The standard layout reads only PRD 0 rows, and signs amount and quantity in the same
            ' way.
            vSQL = vSQL + " Where A.KM=B.KM AND A.YR=B.YR  AND A.PRD=0 "
            vSQL = vSQL + " AND  A.YR=" & CurYear
            vSQL = vSQL + " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
            vSQL = vSQL + " GROUP BY A.KM"
            vSQL = vSQL + " ORDER BY 1"


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                            mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True


    End Function

    Private Function OnTranGLVoucher() As Boolean

        Dim vSQL As String
        Dim vDBName As String
        Dim vYearSQL As String
        Dim iFor As Integer

        OnTranGLVoucher = False

        '记账凭证
        vSQL = " SELECT '' ,A.VDATE ,A.PRD,C.VGNAME,A.VNO,A.APPENDIX,KM,B.EXPLAIN "
        ' The amount is split by line direction: DIR 1 fills the debit column, DIR 2 fills the
        ' credit column, and the other column gets 0. VAL 50 with DIR 2 gives 0 and 50. Quantities
        ' are split the same way.
        vSQL = vSQL + " ,CASE WHEN B.DIR=1 THEN B.VAL ELSE 0 END "
        vSQL = vSQL + " ,CASE WHEN B.DIR=2 THEN B.VAL ELSE 0 END"
        vSQL = vSQL + " ,CASE WHEN B.DIR=1 THEN B.QTY ELSE 0 END"
        vSQL = vSQL + " ,CASE WHEN B.DIR=2 THEN B.QTY ELSE 0 END"
        vSQL = vSQL + " ,A.CREATOR "
        vSQL = vSQL + " FROM  AVOUCHER A,AVCHITEM B,AVCHGRP C "
        ' Header, lines and voucher groups are joined on year as well as on id.
        vSQL = vSQL + " WHERE A.VID=B.VID AND A.YR=B.YR  AND A.VGNO=C.VGNO AND A.YR=C.YR "
        vSQL = vSQL + " AND A.YR=" & CurYear
        ' BETWEEN includes both ends of the period range.
        vSQL = vSQL + " AND A.PRD BETWEEN " & BegPeriod & " AND " & EndPeriod
        vSQL = vSQL + " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
        ' Rows are sorted by period, then voucher group name, then voucher number.
        vSQL = vSQL + " order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                        mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

#Region "函数部分"

    ''' <summary>
    ''' True when the enum's numeric value is in the list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Appends the alias after a space when one is given, so ("AKM", "B") gives "AKM B".
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = sTable
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If

    End Function

    ''' <summary>
    ''' Wraps xSQL_IsNull for the current m_DataBaseType, with "0" as the default replacement value.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

#End Region

End Class
