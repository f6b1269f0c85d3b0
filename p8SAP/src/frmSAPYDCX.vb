' Lists ledger databases that contain table T000 as a checkable tree and exports the checked
' account charts to files. The tree has four levels: database, client (T000), company (T001) and
' account chart (T004). OnLoadTree builds the tree. OnLoadTreeItem and iniTranPar walk back up
' from a chart node to set the shared fields (m_MANDT, m_BUKRS, m_KTOPL, m_SAKLN, mDBName,
' m_sConn, m_Owner) that every query builder reads. OnTranProc starts a background worker. That
' worker calls iniTranPar and OnTranBatch once per checked chart. OnMyTranProc then writes the
' define file and the selected exports in a fixed order, stopping at the first failure.
Option Explicit On

Imports SysProg.SysProgress
Imports System.ComponentModel
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports CommLib
Imports SysProg
Imports CommLib.clsFirstData
Imports CommLib.clsFormExpand
Imports CommLib.clsBustran
Imports CommLib.clsFile

Public Class frmSAPYDCX
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base form. Its MyP8Client is the one connection object that all
    ''' loaders and exports share; each step changes its ConnectionString and CommandText in turn.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate As Date()   '开始结账时间

    Dim m_sConn As String = ""    'SAP服务器连接字符串
    ''' <summary>
    ''' Schema prefix that fn_TBName puts before every table name. OnLoadCorp sets it for each
    ''' database while the tree loads, and iniTranPar sets it again before an export.
    ''' </summary>
    Dim m_Owner As String = ""  '用户SAP表的owner
    Dim mDBName As String = "" '数据库名称
    Dim m_MANDT As String    '客户端
    Dim m_BUKRS As String   '公司代码    
    Dim m_KTOPL As String      '科目表
    Dim m_SPRAS As String    '语系
    ''' <summary>
    ''' Number of trailing characters fn_Right keeps from account codes. It is read from column 1 of
    ''' the chosen chart row, and negative values are replaced by 10.
    ''' </summary>
    Dim m_SAKLN As Long     '会计科目的长度
    Dim mTypePos As Integer '下拉列表选择顺序



    Dim sCorp As String = "" '当前公司
    Dim m_PK_Corp As String = "" '当前公司
    Dim m_PK_Glorg As String = "" '核算账簿 

    Dim m_PK_Acct As String = ""
    ''' <summary>
    ''' The AcctData row of the chart node being worked on. OnLoadYear reads column 1 of it, so it
    ''' must be set before OnLoadYear is called.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress and worker object created by OnTranProc. The export functions read Stoped from it
    ''' and advance its steps.
    ''' </summary>
    Dim TranPgr As AsyncHelper      '后台处理类
    Dim m_dbArr As ArrayList() = Nothing

    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form's iCurYear, iBegPeriod and
    ''' iEndPeriod at the start of OnMyTranProc. Every export query reads these copies.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim m_DataBaseType As eDataBaseType
    Dim iExportInfo As ArrayList

    ''' <summary>
    ''' Number of auxiliary columns added to the account, balance and voucher exports. The same
    ''' count is also passed to xExport_ToFile.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter that several export loops reuse. Any method using it as a loop variable
    ''' overwrites its value.
    ''' </summary>
    Dim i As Integer
    Dim s As String
    Dim sBegPeriod As String
    Dim TmpData As DataTable
    Dim sql As String = "" '取数据SQL语句
    Dim iAcctCount As Integer = 0


    Public Sub New()

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' 第一步
    ''' </summary>
    ''' <param name="vClsForm"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: first with Nothing, before mFormInfo is filled, and then with
        ' the filled settings.
        MyBase.OnP8Start(Nothing)

        ' Only Oracle is offered as a database type, and only the financial export info is
        ' requested.
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle

        Me.CmbType.SelectedIndex = 0
        mTypePos = 0

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' The body is empty, so the function returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Returns an empty list and runs no search.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList

        Return New ArrayList
    End Function


    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any error ends loading with a message, which can leave the tree partly filled.
        On Error GoTo L2

        ' Cached so that OnLoadCorp, OnLoadComp, fn_Right and fn_ToDate can choose their SQL
        ' dialect without reading mFormInfo.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()


        Dim TableData As Data.DataTable
        Dim CompData As Data.DataTable
        Dim AcctData As Data.DataTable
        Dim dbArr As ArrayList
        Dim dtDB As Data.DataTable
        Dim sOracleLinkType As String()
        Dim ISType As String = "", ISValue As String = ""
        ' NLS_LANG is consulted only when no link type is configured. The character set after the
        ' first dot selects the ODP link type, which FormClosing resets.
        xReadSystemProFileWithComment(ConfigData, "数据链接", xGetDatabaseTypeName(m_DataBaseType), ISType, ISValue)
        If ISType = "" Then
            sOracleLinkType = Split(Environment.GetEnvironmentVariable("nls_lang"), ".")
            If sOracleLinkType.Length > 1 Then
                If sOracleLinkType(1).ToUpper = "WE8DEC" Then
                    xSetOracleLinkType(eOracleLinkType.ODP)
                End If
            End If
        End If
        ' A new client is created for each tree load. OnLoadDB sets its connection string right
        ' away, so this line must come before OnLoadDB.
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)
        '加载数据库节点
        dbArr = OnLoadDB()
        '将ArrayList类型的数据库draArr转换为dataTable类型的dtDB，用于下面的for循环
        If dbArr.Count > 0 Then
            ' Only the first table in the returned list is used. Column 0 of each row is a
            ' database name.
            dtDB = dbArr(0)
        Else
            Exit Sub
        End If

        If dtDB.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim i As Integer
        For i = 0 To dtDB.Rows.Count - 1

            Dim tmpNode1 As New TreeNode
            tmpNode1.Text = dtDB.Rows(i).Item(0)
            tmpNode1.Tag = dtDB.Rows(i).Item(0)
            '将数据库名称添加到节点第一层
            Me.TVItems.Nodes.Add(tmpNode1)

            ' mDBName must be set before OnLoadCorp, which connects to that database and sets
            ' m_Owner from it. OnLoadComp and OnLoadAcct then reuse that connection and owner.
            mDBName = dtDB.Rows(i).Item(0)
            CompData = OnLoadCorp() '加载逻辑集团
            ' An empty or failed result ends the whole load, not just this database. Later
            ' databases, iCompanyLevel and the first-account selection are then skipped.
            If IsNothing(CompData) OrElse CompData.Rows.Count = 0 Then Exit Sub
            TableData = OnLoadComp() '加载帐套
            If IsNothing(TableData) OrElse TableData.Rows.Count = 0 Then Exit Sub
            AcctData = OnLoadAcct()
            If IsNothing(AcctData) OrElse AcctData.Rows.Count = 0 Then Exit Sub
            ' This table name marks chart rows. OnLoadTreeItem and GetNode check it to tell chart
            ' nodes apart from company nodes, whose Tag is also a DataRow.
            AcctData.TableName = "AcctData"
            Dim m As Integer, j As Integer, k As Integer
            '将取出的数据按层添加到节点中
            For m = 0 To CompData.Rows.Count - 1
                Dim tmpNode4 As New TreeNode

                ' Client node: the text is the "code(text)" column and the Tag is the bare MANDT
                ' code. OnLoadTreeItem and iniTranPar read that code back as m_MANDT.
                tmpNode4.Text = CompData.Rows(m).Item(1)
                tmpNode4.Tag = CompData.Rows(m).Item(0)
                tmpNode1.Nodes.Add(tmpNode4)

                m_MANDT = CompData.Rows(m).Item(0)

                For j = 0 To TableData.Rows.Count - 1

                    ' Company rows are placed under a client when T001 column 4 (MANDT) equals
                    ' that client's code.
                    If TableData.Rows(j).Item(4) = m_MANDT Then
                        Dim tmpNode2 As New TreeNode

                        tmpNode2.Text = TableData.Rows(j).Item(1)
                        ' The whole T001 row is stored in the Tag, so later code can read BUKRS
                        ' from column 0 and KTOPL from column 2.
                        tmpNode2.Tag = TableData.Rows(j)
                        tmpNode4.Nodes.Add(tmpNode2)

                        Me.m_BUKRS = TableData.Rows(j).Item(0)
                        m_KTOPL = TableData.Rows(j).Item(2)
                        For k = 0 To AcctData.Rows.Count - 1

                            ' A chart row is kept if its MANDT and KTOPL match this company, or if
                            ' it is the fallback row from OnLoadAcct, where both are empty. Every
                            ' other row is skipped.
                            If AcctData.Rows(k).Item(2) = m_MANDT AndAlso AcctData.Rows(k).Item(0) = m_KTOPL Then
                            ElseIf AcctData.Rows(k).Item(2) = "" AndAlso AcctData.Rows(k).Item(0) = "" Then
                            Else
                                Continue For
                            End If

                            '将科目表加到节点第三层
                            If AcctData.Rows(k).Item(0) = "" Then
                                Dim tmpNode As New TreeNode
                                tmpNode.Text = m_KTOPL
                                tmpNode.Tag = AcctData.Rows(k)
                                tmpNode2.Nodes.Add(tmpNode)
                            Else
                                Dim tmpNode As New TreeNode
                                tmpNode.Text = AcctData.Rows(k).Item(0)
                                tmpNode.Tag = AcctData.Rows(k)
                                tmpNode2.Nodes.Add(tmpNode)
                            End If
                        Next
                    End If
                Next
            Next
        Next

        ' Set only after every database has loaded without an early exit.
        iCompanyLevel = 2
        Me.OnSelectFristAcct(TVItems)
L1:
        Exit Sub
L2:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        GoTo L1

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        ' Only chart nodes react. Parent is the company node (a T001 row), Parent.Parent is the
        ' client node (its MANDT code) and Parent.Parent.Parent is the database node.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = e.Tag
                Me.m_KTOPL = e.Parent.Tag(2)
                m_BUKRS = e.Parent.Tag(0)

                m_MANDT = e.Parent.Parent.Tag

                Me.sCompanyName = e.Parent.Text
                Me.mDBName = e.Parent.Parent.Parent.Text

                '根据账套所对应的数据库，建立连接
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                ' vAcct was set above, which OnLoadYear needs. The year and period lists are
                ' rebuilt for each chart that is selected.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim TmpData As New ArrayList
        ' The return value starts as the empty list, so an error sends back an empty list and
        ' OnLoadTree then stops.
        OnLoadDB = TmpData
        Dim sConn As String
        '加载数据库
        If bolConWithServer Then
            ' Connects to the database named "master" to list databases. Table name T000 is passed
            ' to xSQL_FindDB.
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        TmpData = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "T000")
        If TmpData.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return TmpData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' 获取帐套(数组)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L0
        Dim sql As String
        Dim TmpData As DataTable = Nothing

        ' The return value starts as Nothing. Because Exit Function returns that value, an empty
        ' name, an empty result or an error all give Nothing.
        OnLoadCorp = TmpData
        If mDBName = "" Then
            Exit Function
        End If
        '加载逻辑集团
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' On Oracle and ODBC the owner is the database (schema) name itself. Otherwise the owner
        ' is looked up as the user who owns the user table T000.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            m_Owner = mDBName
        Else
            sql = "select name from sysusers where uid in (select uid from sysobjects where name ='T000' and type ='U')"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sql
            m_Owner = mFormInfo.MyP8Client.GetValue
        End If

        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            ' Oracle and ODBC join strings with ||, the other types with +. Column 1 comes out as
            ' "code(text)" for the tree.
            sql = "Select MANDT, MANDT || '(' || MTEXT || ')'"
        Else
            sql = "Select MANDT, MANDT + '(' + MTEXT + ')'"
        End If
        ' fn_TBName uses the m_Owner value set just above, so the owner must be fixed before any
        ' query is built.
        sql &= " from " & fn_TBName("T000")
        sql &= " order by 1"
        ' This connection stays on the shared client. OnLoadComp and OnLoadAcct set only
        ' CommandText and rely on it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        TmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            Exit Function
        End If
        Return TmpData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadComp() As DataTable
        On Error GoTo L0
        Dim sql As String
        Dim TmpData As DataTable = Nothing

        OnLoadComp = TmpData
        '加载帐套
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            ' The column order is fixed: 0 BUKRS, 1 display text, 2 KTOPL, 3 SPRAS, 4 MANDT.
            ' OnLoadTree, OnLoadTreeItem and iniTranPar read these by index.
            sql = "Select BUKRS , BUKRS || '(' || BUTXT || ')', KTOPL,SPRAS,MANDT"
        Else
            sql = "Select BUKRS , BUKRS + '(' + BUTXT + ')', KTOPL,SPRAS,MANDT"
        End If
        sql &= " from " & fn_TBName("T001")
        sql &= " order by 1"

        mFormInfo.MyP8Client.CommandText = sql
        TmpData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            Exit Function
        End If
        Return TmpData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Adds the owner prefix after trimming the name. With m_Owner "X", "LFA1 a " becomes "X.LFA1
    ''' a". An alias passed separately is added after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_Owner & "." & sTableName
        If sAliasName <> "" Then
            fn_TBName &= " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function fn_SqlStr(ByVal sValue As String) As String
        fn_SqlStr = Replace(sValue, "'", "''")
    End Function
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sql As String
        Dim TmpData As New DataTable
        OnLoadAcct = TmpData
        ' The String field receives "1". OnTranAccount filters SKAT.SPRAS with this value.
        m_SPRAS = 1
        '加载会计科目表

        sql = "Select KTOPL"
        sql &= ",SAKLN,MANDT"
        sql &= " from " & fn_TBName("T004")
        sql &= " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        ' From here on, errors do not jump to L0. A failed T004 read is caught by the Err.Number
        ' check instead.
        On Error Resume Next
        TmpData = mFormInfo.MyP8Client.GetDataTable
        ' If the query throws, TmpData is still the new empty table. It gets one row with empty
        ' KTOPL and MANDT and SAKLN 10, which OnLoadTree turns into a single chart node per
        ' company.
        If Err.Number Then
            TmpData.Columns.Add("KTOPL")
            TmpData.Columns.Add("SAKLN")
            TmpData.Columns.Add("MANDT")
            Dim NewRow = TmpData.NewRow
            NewRow(0) = ""
            NewRow(1) = 10
            NewRow(2) = ""
            TmpData.Rows.Add(NewRow)
        End If
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            Exit Function
        End If
        OnLoadAcct = TmpData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '加载年
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called first with 0 and 0 and then with the real range. Years run from 20
        ' before the current year to 5 after it.
        MyBase.OnLoadYear(0, 0)
        ' Val turns text such as "10" into 10. Only negative results are replaced by 10.
        Me.m_SAKLN = Val(vAcct(1))
        If m_SAKLN < 0 Then m_SAKLN = 10
        iStartYear = Year(Today) - 20
        iEndYear = Year(Today) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)
        Dim NewArrPeriod As New ArrayList

        ' Offers periods 1 through 16.
        For i As Integer = 0 To 15
            NewArrPeriod.Add(i + 1)
        Next
        MyBase.OnLoadPeriod(NewArrPeriod)
    End Function
    ''' <summary>
    ''' Walks the tree recursively and collects the database name, three levels up, for each checked
    ''' leaf whose Tag is a DataRow. A database with several checked charts is added once per chart.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(node.Parent.Parent.Parent.Text)
            Else
                GetTranTable(node, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' The incoming dbname list is not used. The list is rebuilt from the checked tree nodes.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Recursive walk that handles every checked chart leaf in tree order. The true result is set
    ''' only when one is found at this level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) AndAlso CType(node.Tag, DataRow).Table.TableName = "AcctData" Then
                GetNode = True
                ' Each checked chart starts its own batch, one after another, on the worker
                ' thread.
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads the shared fields from a chart node the same way OnLoadTreeItem does, then also sets
    ''' m_SAKLN, the client connection and m_Owner before starting the batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        Me.m_SAKLN = Val(vAcct(1))
        If m_SAKLN < 0 Then m_SAKLN = 10
        Me.m_KTOPL = e.Parent.Tag(2)
        m_BUKRS = e.Parent.Tag(0)

        m_MANDT = e.Parent.Parent.Tag

        Me.sCompanyName = e.Parent.Text
        Me.mDBName = e.Parent.Parent.Parent.Text

        '根据账套所对应的数据库，建立连接
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)

        End If
        ' The exports read this database: its connection, and on Oracle its schema as the owner.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        m_Owner = mDBName

        ' Must come last, because the export queries read all the fields set above.
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing starts, and the controls stay enabled, if the input check fails.
        If Not OnCheckInput() Then Exit Function

        ' Controls stay disabled until CompleteProc runs.
        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)

        ' WorkProc runs on the worker. CompleteProc runs when it finishes and reports the error or
        ' success.
        AddHandler TranPgr.DoWork, New DoWorkEventHandler(AddressOf WorkProc)
        AddHandler TranPgr.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf CompleteProc)
        ' The total step count comes from the progress step manager for this form. Each export
        ' advances it by one with AddStep.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr


        TranPgr.RunWorkerAsync()

    End Function
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Runs every checked chart's export on the worker thread.
            GetNode(TVItems)

        Catch ex As Exception
            ' A non-Nothing Result is how CompleteProc tells a failure from a success.
            e.Result = ex.Message
        Finally
            ' The progress display is disposed whether the work succeeded or failed.
            TranPgr.DisposeProgress()
        End Try

    End Sub
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' An error message takes the place of OnTranBatchOK. Controls are re-enabled in both
        ' cases.
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    Private Sub CmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbType.SelectedIndexChanged
        mTypePos = CmbType.SelectedIndex
    End Sub
    ''' <summary>
    ''' True when the selected export file types include this type. The enum is passed through Val
    ''' before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1

        OnMyTranProc = False
        m_dbArr = Nothing
        ' Takes a snapshot of the period range, export path and export info from the base form for
        ' this run.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Resets the auxiliary column count for this run, so it is set even when the project type
        ' export is not selected.
        iMaxProjectCount = 2

        OnMyTranProc = False

        TranPgr.SetTipText("正在创建主文件...")

        ' The define file receives the number of periods. For example, BegPeriod 3 and EndPeriod 5
        ' give 5 - 3 + 1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s) Then
            Exit Function
        End If
        TranPgr.AddStep()

        ' Exports run in a fixed order: period, project type, project, account, balance, voucher.
        ' Each runs only if selected, and the first one that fails ends the run with False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only when every selected export succeeded.
        mExportClass.OnExportOK()
        Return True
        Exit Function
L1:
        ' Any error is written to the log in the export folder, and the function returns False.
        xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description)
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        ' Writes monthly periods for CurYear, passing 12 and 0 to xExportPeriod.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False

        ' The account, balance and voucher queries use iMaxProjectCount to decide how many
        ' auxiliary columns to emit. OnMyTranProc also sets it, for runs without this file.
        iMaxProjectCount = 2

        ' Each half returns at most one row because of distinct. 'C' with KH comes back when KNB1
        ' has rows for this client and company, and 'S' with GYS when LFB1 does.
        sql = "SELECT distinct 'C'" '客户
        sql &= ",'KH'  as kh"
        sql &= " FROM  " & fn_TBName("KNB1")
        sql &= " where MANDT = '" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and BUKRS = '" & fn_SqlStr(m_BUKRS) & "'"
        sql &= " union all"
        sql &= " SELECT distinct 'S'" '供应商
        sql &= ",'GYS' as gys"
        sql &= " FROM  " & fn_TBName("LFB1")
        sql &= " where MANDT = '" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and BUKRS = '" & fn_SqlStr(m_BUKRS) & "'"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        '客户
        sql = "SELECT 'C'" '类型
        sql &= ",a.KUNNR"
        sql &= ",a.NAME1"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        ' The alias is part of the name passed in, so it comes out as owner.KNA1 a.
        sql &= " FROM  " & fn_TBName("KNA1 a")
        sql &= " ," & fn_TBName("KNb1 b")
        sql &= " where a.MANDT=b.MANDT"
        sql &= " and  a.KUNNR=b.KUNNR"
        sql &= " and b.MANDT = '" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and b.BUKRS = '" & fn_SqlStr(m_BUKRS) & "'"
        sql &= " union all"
        '供应商
        sql &= " SELECT 'S'"
        sql &= ",a.LIFNR"
        sql &= ",a.NAME1"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " FROM  " & fn_TBName("LFA1 a ")
        sql &= " ," & fn_TBName("LFB1 b")
        sql &= " where  a.MANDT=b.MANDT"
        sql &= " and  a.LIFNR=b.LIFNR"
        sql &= " and b.MANDT = '" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and b.BUKRS = '" & fn_SqlStr(m_BUKRS) & "'"

        ' Sorted by type code and then by partner code, across both halves of the union.
        sql &= " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        '增长方向，左1，右-1
        sql = "select " & Me.fn_Right("b.SAKNR", m_SAKLN)
        ' Uses the account text in language m_SPRAS when there is one. Otherwise the cut account
        ' code is used.
        sql &= "," & xSQL_IsNull(m_DataBaseType, "max(case when t.SPRAS ='" & fn_SqlStr(m_SPRAS) & "' then t.txt20  else null end)", fn_Right("b.SAKNR", m_SAKLN))
        ' The category is 1 when XBILK is 'X', otherwise 5 when GVTYP is 'X', otherwise 6. XBILK
        ' is checked first.
        sql &= " ,case"
        sql &= " when a.XBILK='X' then 1"
        sql &= " when a.GVTYP='X' then 5"
        sql &= " else 6"
        sql &= " end"
        ' The direction is 1 for XBILK accounts and -1 for all others.
        sql &= ",case when a.XBILK ='X' then 1 else -1 end"
        ' The flag is 1 when mitkz is K or D. The next column maps K to 'S' and D to 'C', the same
        ' codes used by the project type and project exports.
        sql &= " ,case when b.mitkz='K' then 1 when b.mitkz='D' then 1 else 0 end "
        '多辅助核算
        sql &= " ,case when b.mitkz='K' then 'S' when b.mitkz='D' then 'C' end "
        ' Adds iMaxProjectCount empty columns, matching the count passed to xExport_ToFile.
        For i = 1 To iMaxProjectCount
            '核算主体'
            sql &= ",''"
        Next
        sql &= " from " & fn_TBName("SKB1 b")
        sql &= " , " & fn_TBName("SKA1 a")
        sql &= " , " & fn_TBName("SKAT t")
        sql &= " where b.MANDT='" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and a.MANDT='" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and t.MANDT='" & fn_SqlStr(m_MANDT) & "'"
        sql &= " and b.BUKRS='" & fn_SqlStr(m_BUKRS) & "'"
        sql &= " and a.KTOPL='" & fn_SqlStr(m_KTOPL) & "'"
        sql &= " and t.SPRAS='" & fn_SqlStr(m_SPRAS) & "'"
        sql &= " and b.SAKNR=a.SAKNR"
        sql &= " and a.SAKNR=t.SAKNR"
        sql &= " and a.KTOPL=t.KTOPL"
        ' Grouping collapses the SKAT text rows to one row per account. That is why the text is
        ' taken through max.
        sql &= " group by b.SAKNR,a.XBILK,a.GVTYP,b.mitkz"
        sql &= " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False
        ' OnIsZZGLBal chooses the layout. True exports one GLT0 query per period. False exports
        ' one FAGLFLEXT opening-balance query.
        If OnIsZZGLBal(mFormInfo) Then


            For i = BegPeriod To EndPeriod
                ' The outer query adds the opening rows and the movement rows into one line per
                ' account and period.
                sql = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                sql &= " from("
                '期初余额'
                sql &= "select " & Me.fn_Right("RACCT", m_SAKLN) & " KM"
                sql &= " ," & i & " QJ"
                sql &= " ,sum(HSLVT)"
                ' For i = 3 this adds " + sum(HSL01) + sum(HSL02)". For i = 1 the loop does not
                ' run, so only HSLVT is used.
                For j As Integer = 1 To i - 1
                    sql &= " + sum(HSL" & Format(j, "00") & ")"
                Next
                sql &= " QCYE"
                sql &= " ,0 QCSL"
                sql &= " ,0 JFFS"
                sql &= " ,0 DFFS"
                sql &= " ,0 JFSL"
                sql &= " ,0 DFSL"
                sql &= " From " & fn_TBName("GLT0")
                sql &= " where RCLNT='" & fn_SqlStr(m_MANDT) & "'"
                sql &= " and BUKRS='" & fn_SqlStr(m_BUKRS) & "'"

                sql &= " and RRCTY='0'"
                sql &= " and ryear='" & CurYear & "'"
                sql &= " group by RACCT,2"
                sql &= " Union all"
                '本期发生'
                sql &= " select " & Me.fn_Right("RACCT", m_SAKLN) & " KM"
                sql &= " ," & i & " QJ"
                sql &= " ,0 QCYE"
                sql &= " ,0 QCSL"
                ' Uses the Oracle decode function. 'S' rows put period i's HSL into JFFS, and 'H'
                ' rows put its absolute value into DFFS.
                sql &= " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                sql &= " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                sql &= " ,0 JFSL"
                sql &= " ,0 DFSL"
                sql &= " From " & fn_TBName("GLT0")
                sql &= " where RCLNT='" & fn_SqlStr(m_MANDT) & "'"
                sql &= " and BUKRS='" & fn_SqlStr(m_BUKRS) & "'"

                sql &= " and RRCTY='0'"
                sql &= " and ryear='" & CurYear & "'"
                sql &= ") a"
                sql &= " group by a.KM,a.QJ"
                sql &= " Order By 1,2"
                ' Each period is exported by its own call. The call for BegPeriod leaves out the
                ' True argument that the calls for later periods pass.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr) Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, True) Then
                        Exit Function
                    End If
                End If
            Next
            ' The whole period loop counts as a single progress step.
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else

            ' The first half gives one line per account with all auxiliary columns empty. The
            ' second half repeats the account for each zzlifnr value.
            sql = "SELECT " & Me.fn_Right("RACCT", m_SAKLN)
            For i = 1 To iMaxProjectCount  '核算主体
                sql &= " ,''"
            Next
            sql &= " ,SUM(HSLVT)"
            ' The opening balance at BegPeriod: HSLVT plus HSL01 up to the period before it. For
            ' BegPeriod 1 it is HSLVT alone.
            For i = 1 To BegPeriod - 1
                sql &= " + SUM(HSL" & (i).ToString("00") & ")"
            Next
            sql &= " ,0"  '本期借方发生额
            sql &= " FROM " & fn_TBName("FAGLFLEXT")
            sql &= " WHERE RCLNT='" & fn_SqlStr(m_MANDT) & "'"
            sql &= " AND RBUKRS='" & fn_SqlStr(m_BUKRS) & "'"
            sql &= " AND RRCTY='0'"
            sql &= " AND RYEAR='" & CurYear & "'"
            sql &= " AND rldnr='0L' "   '帐套
            sql &= " GROUP BY RACCT"
            sql &= " union all "
            sql &= " SELECT " & Me.fn_Right("RACCT", m_SAKLN)
            ' A blank zzlifnr is shown as '无代码'. Any remaining auxiliary columns stay empty.
            sql &= " ,case when zzlifnr=' ' then '无代码' else zzlifnr end "
            For i = 2 To iMaxProjectCount  '核算主体
                sql &= " ,''"
            Next
            sql &= " ,SUM(HSLVT)"
            For i = 1 To BegPeriod - 1
                sql &= " + SUM(HSL" & (i).ToString("00") & ")"
            Next
            sql &= " ,0"  '本期借方发生额
            sql &= " FROM " & fn_TBName("FAGLFLEXT")
            sql &= " WHERE RCLNT='" & fn_SqlStr(m_MANDT) & "'"
            sql &= " AND RBUKRS='" & fn_SqlStr(m_BUKRS) & "'"
            sql &= " AND RRCTY='0'"
            sql &= " AND RYEAR='" & CurYear & "'"
            sql &= " AND rldnr='0L' "   '帐套
            sql &= " GROUP BY RACCT,zzlifnr"
            sql &= " ORDER BY 1"
            ' With iMaxProjectCount 2 this makes "ORDER BY 1,2,3", sorting by account and then by
            ' each auxiliary column.
            For i = 1 To iMaxProjectCount  '核算主体
                sql &= "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False

        ' Columns: empty, posting date, period, the constant '记', document number, 0, account,
        ' partner, empty, debit amount, credit amount, debit quantity, credit quantity and user.
        sql = "select ''"
        ' BUDAT is rebuilt from characters 1-4, 5-6 and 7-8 with dashes in between, giving
        ' YYYY-MM-DD.
        sql &= "," & fn_ToDate("BUDAT")
        sql &= ",POPER"
        sql &= ",'记'"
        sql &= ",DOCNR"
        sql &= ",0,"
        sql &= fn_Right("RACCT", m_SAKLN)
        sql &= ",ZZLIFNR" '客户供应商
        sql &= ",''"
        sql &= ",case when DRCRK='S' then HSL else 0 end"
        ' The credit amount is written as -HSL, and the credit quantity as -MSL.
        sql &= ",case when DRCRK='H' then -HSL else 0 end"
        sql &= ",case when DRCRK='S' then MSL else 0 end"
        sql &= ",case when DRCRK='H' then -MSL else 0 end "
        sql &= ",USNAM"
        sql &= " from " & fn_TBName("FAGLFLEXA")
        sql &= " where RCLNT='" & fn_SqlStr(m_MANDT) & "' "
        sql &= " and RBUKRS='" & fn_SqlStr(m_BUKRS) & "'"
        sql &= " and RYEAR='" & CurYear & "'"
        ' KOKRS is compared with the chart code m_KTOPL. Documents with BSTAT 'S' are left out.
        sql &= " and KOKRS='" & fn_SqlStr(m_KTOPL) & "'"
        '凭证状态
        sql &= " and BSTAT<>'S'"
        sql &= " and RLDNR='0L'" '总帐
        ' Periods are compared as three-digit text. BegPeriod 1 and EndPeriod 12 give '001' to
        ' '012', which sorts correctly because the widths are equal.
        sql &= " and POPER BETWEEN '" & BegPeriod.ToString("000") & "' AND '" & EndPeriod.ToString("000") & "'"
        ' Sorted by period, then document number, then account.
        sql &= vbCrLf & " ORDER BY 3,5,7"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Builds SQL that keeps the last iLen characters of a field. Database types not listed here
    ''' get an empty string.
    ''' </summary>
    Private Function fn_Right(ByVal sFiledName As String, ByVal iLen As Integer) As String
        fn_Right = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            ' With "RACCT" and iLen 10 this gives "substr(RACCT, length(RACCT) - 9, 10)", which
            ' starts 9 characters before the end and so keeps the last 10.
            fn_Right = "substr(" & sFiledName & ", length(" & sFiledName & ") - " & iLen - 1 & ", " & iLen & ")"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Sybase Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Or m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_Right = "right(" & sFiledName & " , " & iLen & ")"
        End If
    End Function

    ''' <summary>
    ''' Builds SQL that turns an eight-character YYYYMMDD text into YYYY-MM-DD. Oracle and ODBC use
    ''' substr with ||, Sybase and SQL Server use left or substring with +, and other types get an
    ''' empty string.
    ''' </summary>
    Private Function fn_ToDate(ByVal sFiledName As String)
        fn_ToDate = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            fn_ToDate = "substr(" & sFiledName & ", 1,4) || '-' || substr(" & sFiledName & ", 5,2) || '-' || substr(" & sFiledName & ", 7,2)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Sybase Or m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_ToDate = "left(" & sFiledName & ",4) + '-' + substring(" & sFiledName & ", 5,2) + '-' + substring(" & sFiledName & ",7,2)"
        End If
    End Function


    ''' <summary>
    ''' Clears the Oracle link type that OnLoadTree may have set to ODP, so it does not stay set
    ''' after the form closes.
    ''' </summary>
    Private Sub frmSAPR3_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        xSetOracleLinkType(eOracleLinkType.None)
    End Sub
End Class
