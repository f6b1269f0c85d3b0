' Lists SQL Server account databases, loads each one's company entries, years and accounting
' periods, and exports finance and inventory data for the checked companies to files. OnLoadTree
' fills a two-level tree of databases and companies. Selecting a company node rebuilds the
' connection and reloads years and periods from that database. OnTranProc starts a background
' worker that walks the checked company nodes, and for each one iniTranPar sets the shared state
' and calls the base OnTranBatch. OnMyTranProc runs InitData first, because the export SQL
' builders read the period count and the item-class list that InitData fills into fields, and then
' runs each selected export step in a fixed order. Most queries share the single client in
' mFormInfo, so its connection string must point at the right database before CommandText is set.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form
Imports p8Form.frmP8Form
Imports SysProg
Imports SysProg.SysProgress
Imports SysProg.AsyncHelper

Public Class frmKISSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' that nearly every query here reuses, by setting ConnectionString and then CommandText before
    ''' GetDataTable.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private mIsKdSvrMgrFinded As Boolean
    ''' <summary>
    ''' Period start dates built by InitData, with PeriodCount + 1 slots. Slot k - 1 is the start of
    ''' period k, and the last slot is the start of the following year, so every period ends the day
    ''' before the next slot.
    ''' </summary>
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Database that the next connection string and queries target. The OnLoadTree loop sets it for
    ''' each database, and OnLoadTreeItem and iniTranPar set it from a company node's parent text.
    ''' </summary>
    Private mDBName As String = ""
    Private m_dbArr() As ArrayList = Nothing
    ''' <summary>
    ''' Shared SQL buffer written by OnLoadYear and xGetModule. OnLoadAcct and OnGetProjectType
    ''' declare local variables of the same name, so they leave this field alone.
    ''' </summary>
    Private sql As String
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' Period count filled by InitData and then passed to the define file and to OnTranPeriod.
    ''' </summary>
    Private lPeriodCount As Integer
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Item class IDs that have a matching column in t_ItemDetail, in ascending order, filled by
    ''' InitData through OnGetProjectType. The account, balance and voucher SQL builders add one
    ''' column per entry, so the order decides the column order in those files.
    ''' </summary>
    Private vProjectType As ArrayList
    ''' <summary>
    ''' Number of entries in vProjectType. When it is 0, the per-class loops in the SQL builders add
    ''' nothing.
    ''' </summary>
    Private iProjectCount As Integer
    ''' <summary>
    ''' Class-level loop counter shared by OnTranAccount and OnTranGLVoucher.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form's selections at the start of
    ''' OnMyTranProc, and every export query embeds them as numbers.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Progress and worker helper, created anew for each OnTranProc run. Export steps read its
    ''' Stoped flag and call AddStep after each finished file.
    ''' </summary>
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' DataRow behind the selected company node. Its columns follow the OnLoadAcct query: company
    ''' name, company name again, and database name.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Connection string for mDBName, built from either the server combo or the IP, instance and
    ''' port fields, together with the login fields.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Database that the period and option reads use. It is assigned only in OnLoadYear.
    ''' </summary>
    Private m_Curdbname As String
    ''' <summary>
    ''' Declared as Object but holds the Dictionary created in xGetModule, so its string indexer is
    ''' reached through late binding.
    ''' </summary>
    Private dtMod As Object

#Region " OnP8Start:P8Start "

    ''' <summary>
    ''' Controls such as TVItems, cobServer and the login text boxes exist only after
    ''' InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Passes Nothing to the base instead of TmpArrItems, so the list the caller supplies is not
    ''' forwarded.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadToolControl(ByVal TmpArrItems As System.Collections.ArrayList)
        MyBase.OnLoadToolControl(Nothing)
    End Sub

    ''' <summary>
    ''' Empty override: the advanced-settings text is accepted and nothing is done with it.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadAdvSet_Event(ByVal strShowTxt As String)
    End Sub

#End Region

#Region "OnAutoSearch_Event(p_searchSQL As string): p_searchSQL:访问数据库SQL语句"
    ''' <summary>
    ''' With an empty StartPara, fills the server box from GetKingDeeServer when that finds a name,
    ''' and returns False either way. With a StartPara, uses it as the server name and returns True.
    ''' Any runtime error jumps to Handler and returns False.
    ''' </summary>
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Handler
        OnAutoSearch = False
        Dim value As String
        If StartPara = "" Then
            value = GetKingDeeServer()
            If value <> "" Then
                cobServer.Text = value
            End If
        Else
            value = StartPara
            cobServer.Text = value
            OnAutoSearch = True
        End If
Handler:
    End Function
#End Region

    ''' <summary>
    ''' Calls the base once with Nothing, then fills mFormInfo (database collection, SQL Server as
    ''' the only database type, finance and inventory as the export groups) and calls the base again
    ''' with it.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' 父类调用
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase

        mFormInfo.IntArrDataBaseType = New Integer() {CType(eDataBaseType.eDB_SQLServer, Integer)}
        ' These two export groups are the ones OnMyTranProc checks before running its finance and
        ' inventory steps.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Inv}

        ' 赋值
        m_DataBaseType = eDataBaseType.eDB_SQLServer

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''检查是否存在选中的必须是核算项目
    Private Function CheckExitstsChecked(ByVal e) As Boolean
        ' Recursive search that returns True as soon as any checked node without children is found
        ' at any depth. Unchecked nodes and checked parents are both searched below. The parameter
        ' is late-bound, so a TreeView or a TreeNode can be passed, since both expose Nodes.
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked And node.Nodes.Count = 0 Then
                CheckExitstsChecked = True : Exit Function
            Else
                If CheckExitstsChecked(node) Then CheckExitstsChecked = True : Exit Function
            End If
        Next
    End Function
    '加载树
#Region "OnLoadTree(ByVal vDataBitem As Integer)"
    ''' <summary>
    ''' Rebuilds the tree with one root per database from OnLoadDB, tagged with its name, and one
    ''' child per company row, tagged with the DataRow. A database whose company query returns
    ''' nothing stays a childless root. Errors, including a Nothing result from OnLoadDB, end the
    ''' method silently through Handler.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Handler
        TVItems.Nodes.Clear()
        Dim BillDB As System.Data.DataTable = OnLoadDB()
        If BillDB.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim Dt As System.Data.DataTable
        Dim Node1, Node2 As TreeNode
        Dim X, Y As Integer
        For X = 0 To BillDB.Rows.Count - 1
            Node2 = New TreeNode
            Node2.Text = BillDB.Rows(X).Item(0)
            Node2.Tag = BillDB.Rows(X).Item(0)
            TVItems.Nodes.Add(Node2)
            '保存数据库名称
            mDBName = BillDB.Rows(X).Item(0)
            '取帐套信息
            Dt = OnLoadAcct()
            If IsNothing(Dt) OrElse Dt.Rows.Count = 0 Then
                Continue For
            End If
            Dt.TableName = "AcctData"
            For Y = 0 To Dt.Rows.Count - 1
                Node1 = New TreeNode
                ' The node shows the company name. When that value is NULL it shows column 2, the
                ' database name, instead: a row of (NULL, NULL, 'DB1') displays DB1.
                Node1.Text = CStr(IIf(IsDBNull(Dt.Rows(Y).Item(0)), Dt.Rows(Y).Item(2), Dt.Rows(Y).Item(0)))
                ' The DataRow tag is how OnLoadTreeItem, GetNode and iniTranPar tell company nodes
                ' from database nodes, whose tag is a string.
                Node1.Tag = Dt.Rows(Y)
                Node2.Nodes.Add(Node1)
            Next Y
            Node2.Expand()
        Next X
        iCompanyLevel = 1
        ' Only runs when every database was processed without error, because any failure jumps
        ' past it to Handler.
        OnSelectFristAcct(TVItems)
Handler:
        Exit Sub
    End Sub

#End Region

    '数据库列表
#Region "OnLoadDB/OnLoadAcct"
    ''' <summary>
    ''' Asks xSQL_FindDB for databases that contain table T_CC_StockBill. The first list element is
    ''' a DataTable whose column 0 holds database names. On any error the message is shown and
    ''' Nothing is returned, which OnLoadTree treats as an error exit.
    ''' </summary>
    Private Function OnLoadDB() As System.Data.DataTable
        '取有用户数据的数据库
        On Error GoTo Handler
        Dim alFindDB As New ArrayList
        Dim dtResult As System.Data.DataTable = Nothing
        OnLoadDB = Nothing
        alFindDB = CommLib.DBExpand.xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "T_CC_StockBill", 0)
        If alFindDB.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", vbCritical)
        End If
        dtResult = alFindDB.Item(0)
        Return dtResult
Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
        Return OnLoadDB
    End Function
    ''' <summary>
    ''' Points the shared client at mDBName and reads the company name from that database's
    ''' t_SystemProfile (category General, key CompanyName). It returns three columns: the name, the
    ''' name again, and the database name as a literal. It returns Nothing when there are no rows or
    ''' an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As System.Data.DataTable
        On Error GoTo Handler
        Dim tbResult As System.Data.DataTable = Nothing
        Dim sql As String
        OnLoadAcct = tbResult
        ' The same server-versus-address branch appears in OnLoadTreeItem and iniTranPar, so a
        ' change to connection options must be made in all three places.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
            , mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text, , , )
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
            , mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , )
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        sql = "Select distinct fValue,fValue,'"
        ' The name is escaped twice: single quotes are doubled for the string literal, and a
        ' closing bracket is doubled for the bracketed identifier. For example, a]b'c becomes
        ' 'a]b''c' in the literal and [a]]b'c] in the FROM clause.
        sql += Replace(mDBName, "'", "''")
        sql += "' from [" + Replace(mDBName, "]", "]]") + "].dbo.t_SystemProfile where fCategory='General' and fKey='CompanyName'"
        mFormInfo.MyP8Client.CommandText = sql
        tbResult = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tbResult) OrElse tbResult.Rows.Count = 0 Then
            Exit Function
        End If
        Return tbResult

Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Function

#End Region

    '加载年和期间
#Region "OnLoadTreeItem(ByVal e As TreeNode)/OnLoadYear(0,0)"
    ''' <summary>
    ''' Only company nodes, tagged with a DataRow, react; clicks on database nodes are ignored. The
    ''' company name is the text after the first "|" when one is present, so "01|Acme" gives "Acme".
    ''' Years must load before periods, because OnLoadYear sets m_Curdbname, which OnLoadPeriod
    ''' reads options from.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, System.Data.DataRow)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' A company node's parent is its database node, whose text is the database name.
            mDBName = e.Parent.Text
            ' 选择年节点
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                , mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text, , , )
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                , mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , )
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
#End Region

#Region "OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer)"
    ''' <summary>
    ''' Clears the base year list, then asks for the lowest and highest year found in either voucher
    ''' years or stock bill dates. When both tables are empty, the range becomes 1900 to 1900 after
    ''' a notice. An end year later than the current year is pulled back to the current year. On a
    ''' query error only the message is shown, and the base never receives a range.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim nEndYear, nStartYear As Integer
        Dim rdrSQL As System.Data.DataTable
        On Error GoTo Handler

        MyBase.OnLoadYear(0, 0)
        m_Curdbname = mDBName
        ' Column 1 of the company row is the company name from OnLoadAcct.
        sCompanyName = (vAcct.Item(1)).ToString
        sql = "select isnull(min(fyear),0),isnull(max(fyear),0) "
        sql += " from ("
        sql += " select distinct FYear as fyear from  t_Voucher "
        sql += " union "
        sql += " select distinct year(fdate) as fyear from t_CC_StockBill "
        sql += " ) b"
        ' The aggregate returns a single row, so Rows(0) and the last row are the same row and the
        ' ORDER BY has no effect.
        sql += " order by 1"

        mFormInfo.MyP8Client.CommandText = sql
        rdrSQL = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(rdrSQL) OrElse rdrSQL.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", vbCritical)
        Else
            nStartYear = (rdrSQL.Rows(0).Item(0))
            ' isnull in the query turns an empty union into 0, which the next test catches.
            nEndYear = rdrSQL.Rows(rdrSQL.Rows.Count - 1).Item(1)
            If nStartYear = 0 And nEndYear = 0 Then
                CommLib.ModPub.MsgBox("该帐套无年度信息!", vbInformation)
                nStartYear = 1900
                nEndYear = 1900
            End If
            If nEndYear > Year(Now) Then
                nEndYear = Year(Now)
            End If
        End If
        rdrSQL = Nothing
        m_GetTableConn = m_sConn
        ' 显示所有年
        MyBase.OnLoadYear(nStartYear, nEndYear)
        Exit Function

Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbExclamation)
    End Function
#End Region

    ' 加载期间信息
#Region "OnLoadPeriod()"
    ''' <summary>
    ''' Builds the period list from the GL options PeriodCount, StartYear and StartPeriod, where a
    ''' missing option becomes 0. PeriodCount falls back to 12, and StartYear falls back to
    ''' mFormInfo.iBegYear. The stored start period is kept only when mFormInfo.iBegYear equals the
    ''' start year; otherwise the list starts at period 1. For example, count 12 and start period 4
    ''' in the start year give periods 4 to 12, and any other year gives 1 to 12.
    ''' </summary>
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' 显示用户期间信息
        On Error GoTo Handler

        MyBase.OnLoadPeriod(Nothing)
        Dim iBegPeriod As Integer
        Dim iPeriodCount As Integer
        Dim arrPeriodOut As New ArrayList
        iPeriodCount = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "PeriodCount"), iDataFormat.iInteger, 0, 0)
        Dim iStartYear As Integer = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "StartYear"), iDataFormat.iInteger, 0, 0)
        iBegPeriod = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "StartPeriod"), iDataFormat.iInteger, 0, 0)
        If iPeriodCount <= 0 Then iPeriodCount = 12
        If iStartYear <= 0 Then iStartYear = mFormInfo.iBegYear
        If mFormInfo.iBegYear <> iStartYear Then
            iBegPeriod = 1
        End If
        Dim idx As Integer
        ' Adds iPeriodCount - iBegPeriod + 1 entries, from iBegPeriod up to iPeriodCount
        ' inclusive.
        For idx = 0 To iPeriodCount - iBegPeriod
            arrPeriodOut.Add(iBegPeriod + idx)
        Next
        MyBase.OnLoadPeriod(arrPeriodOut)
        Exit Function

Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbExclamation)
    End Function

#End Region

#Region "OnTranTableProc"
    ''' <summary>
    ''' Depth-first collection of the tags of checked nodes that have no children. A checked
    ''' database root with no companies is also such a leaf, so its string tag is collected
    ''' alongside DataRow tags.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 Then
                TmpdbArr.Add(node.Tag)
            Else
                GetTranTable(node, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' Ignores the dbname argument and hands the base the tags gathered from the tree's checked
    ''' leaves.
    ''' </summary>
    Public Overloads Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub
#End Region

    ''' <summary>
    ''' Returns a two-item list: the number of periods from the effective start period through
    ''' MaxPeriod, and Ceiling((MaxPeriod - StartPeriod) / 3). For example, 12 periods with start
    ''' period 1 give 12 and 4; start period 4 in the start year gives 9 and 3. Options and
    ''' fallbacks follow the same rules as in OnLoadPeriod.
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        On Error GoTo Handler
        Dim ArrResult As New ArrayList
        Dim BeginPeriod As Integer = 0
        Dim Quarter As Integer = 0
        Dim StartPeriod As Integer
        Dim MaxPeriod As Integer
        Dim StartYear As Integer

        '接下来要读金蝶系统选项
        MaxPeriod = CInt(xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "PeriodCount"), clsComm.iDataFormat.iInteger, 0, 0))
        StartYear = CInt(xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "StartYear"), clsComm.iDataFormat.iInteger, 0, 0))
        StartPeriod = CInt(xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "StartPeriod"), clsComm.iDataFormat.iInteger, 0, 0))
        If MaxPeriod <= 0 Then MaxPeriod = 12
        If StartYear <= 0 Then StartYear = TmpYear

        If TmpYear <> StartYear Then
            StartPeriod = 1
        End If

        Dim idx As Integer
        ' The loop simply counts MaxPeriod - StartPeriod + 1 iterations.
        For idx = 0 To MaxPeriod - StartPeriod
            BeginPeriod = BeginPeriod + 1
        Next
        '计算出季度来
        Quarter = Math.Ceiling((MaxPeriod - StartPeriod) / 3)
        ArrResult.Add(BeginPeriod)
        ArrResult.Add(Quarter)
        Return ArrResult
Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbExclamation)
    End Function

    '处理流程
#Region "TranProc_Event"

    ''' <summary>
    ''' Returns at once without setting a result, so the function yields False. The real outcome is
    ''' reported later by CompleteProc. The form is disabled first and re-enabled only in
    ''' CompleteProc.
    ''' </summary>
    Public Overloads Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then Exit Function


        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from ProgStepManage for this form, so each AddStep in the export
        ' advances a known bar.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker. Any exception's message is put in e.Result for CompleteProc to show, and
    ''' the progress window is disposed whether the walk succeeds or fails.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' A non-Nothing Result can only hold an error message from WorkProc. When it is present, the
    ''' message is shown and OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), vbCritical)
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Calls iniTranPar for every checked leaf tagged with a DataRow, in tree order. Unchecked
    ''' company nodes and childless database roots reach the Else branch, find no children, and are
    ''' skipped.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso _
                node.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
#End Region
#Region "iniTranPar(ByVal e As TreeNode)"
    ''' <summary>
    ''' Sets the company row, database name, company name and connection string for one node, then
    ''' runs the base OnTranBatch. Only m_sConn is built here; OnMyTranProc copies it into the
    ''' shared client.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, System.Data.DataRow)
        mDBName = e.Parent.Text
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
            , mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text, , , )
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
            , mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , )
        End If

        OnTranBatch()
    End Function

#End Region

    '数据初始化
#Region "InitData(ByRef sBegDate As String,...)"
#Region "导出数据预处理InitData(ByRef sBegDate,ByRef sEndDate As String, ByRef PeriodCount As String,"
    ''' <summary>
    ''' Builds m_vBegDate from the GL option PeriodDates, read as four digits per period: two for
    ''' the month and two for the day. It then returns the selected range as date strings and loads
    ''' the item-class list. For example, PeriodDates beginning 0101 0201 0301 0401 gives periods
    ''' that start on the first of months 1 to 4, so BegPeriod 1 and EndPeriod 3 yield the first day
    ''' of month 1 through the last day of month 3.
    ''' </summary>
    Private Function InitData(ByRef sBegDate As String, ByRef sEndDate As String, ByRef PeriodCount As Integer, ByRef strDate As String, ByVal CurYear As Integer, ByVal BegPeriod As Integer, ByVal EndPeriod As Integer, ByVal mPath As String, ByRef vProject As ArrayList, ByRef iProjectCount As Integer) As Boolean
        'sBegDate,iProjectCount...:条件指定的起始日期和结束日期,核算项目数
        '        strDate,ByRef PeriodCount):各期间的日期(20/04/~30/03/),期间数
        '        CurYear, BegPeriod,EndPeriod):当前年(2005年),起始期间(1),结束期间(3)
        '返回
        'sBegDate:条件指定的起始日期
        '        sEndDate):条件指定的结束日期
        Dim idx, iMonth, iDay, iYear As Integer
        Dim YearDifference As Integer
        On Error GoTo Handler
        InitData = False
        PeriodCount = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "PeriodCount"), clsComm.iDataFormat.iInteger, 0, 0)
        strDate = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "PeriodDates"), clsComm.iDataFormat.iString, Nothing, 0)
        If PeriodCount <= 0 Then PeriodCount = 12
        ' VB ReDim gives an upper bound of PeriodCount, which leaves one extra slot for the next
        ' year's start.
        ReDim m_vBegDate(PeriodCount)

        YearDifference = xFormat(OnGetKingDeeOption(m_Curdbname, "GL", "YearDifference"), clsComm.iDataFormat.iInteger, Nothing, 0)
        '接下来要生成会计期间
        For idx = 0 To PeriodCount - 1
            ' The calendar year of every period is CurYear shifted back by the YearDifference
            ' option, which is 0 when missing.
            iYear = CurYear - YearDifference
            iMonth = CInt(Val(Mid(strDate, 1 + 4 * idx, 2)))
            iDay = CInt(Val(Mid(strDate, 3 + 4 * idx, 2)))
            '通过读月，日的值，再根据其大小，决定是否要加1或者减1（即判断是否是跨年了，可以不减一）
            If iMonth > 12 Then iYear = iYear + 1 : iMonth = iMonth - 12
            m_vBegDate(idx) = DateSerial(iYear, iMonth, iDay)
        Next
        ' The final slot is period 1's start plus one year, and it serves as the end bound of the
        ' last period.
        m_vBegDate(PeriodCount) = DateAdd("yyyy", 1, m_vBegDate(0))
        '接下来再生成开始日期、结束日期
        sBegDate = xFormat(m_vBegDate(BegPeriod - 1), clsComm.iDataFormat.iDate, Nothing, 0)
        sEndDate = xFormat(m_vBegDate(EndPeriod).AddDays(-1), clsComm.iDataFormat.iDate, Nothing, 0)
        '接下来生成核算项目类别
        Return OnGetProjectType(vProject, iProjectCount)
Handler:
        xWriteLogs(mPath, "导出数据失败:" + Err.Description, True)
        Return InitData
    End Function
#End Region

    ''' <summary>
    ''' Finds item classes of FType 1 whose ID has a column named "F" plus the ID in table
    ''' t_ItemDetail, using the system catalog views; for example, class 3 needs column F3. The IDs
    ''' come back in ascending order. The function returns True even when none are found, leaving
    ''' the count at 0.
    ''' </summary>
    Private Function OnGetProjectType(ByRef vProject As ArrayList, ByRef iProjectCount As Integer) As Boolean
        Dim tmpIdx As Integer
        Dim sql As String

        OnGetProjectType = False
        '生成核算项目类别数组
        vProject = New System.Collections.ArrayList
        iProjectCount = 0


        sql = " select t.fItemClassID"
        sql += " from syscolumns c "
        sql += " inner join sysobjects o on c.id =o.id "
        sql += " inner join t_ItemClass t on c.name = 'F'+convert(varchar(20),t.fItemClassID)"
        sql += " where o.name='t_ItemDetail' "
        sql += " and o.type='U'"
        sql += " and t.FType = 1"
        sql += " and t.fItemClassID >0"
        sql += " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        Dim rdr As System.Data.DataTable = mFormInfo.MyP8Client.GetDataTable
        ' A Nothing or empty result leaves an empty list rather than failing the export.
        If Not (IsNothing(rdr) OrElse rdr.Rows.Count = 0) Then
            iProjectCount = rdr.Rows.Count
            For tmpIdx = 0 To rdr.Rows.Count - 1
                vProject.Add((rdr.Rows(tmpIdx).Item(0)))
            Next
        End If
        OnGetProjectType = True
    End Function

#End Region
#Region "OnTranProjectType() As Boolean:子程序-导出数据库核算项目到文本文件"
    ''' <summary>
    ''' Exports item class numbers and names. Like every export step below, it returns False when
    ''' xExport_ToFile fails or the user stopped the run, and it calls AddStep only after a finished
    ''' file.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT FNumber"
        strSql += ",fName"
        strSql += " FROM t_ItemClass "
        strSql += " Where FItemClassID>0 "
        strSql += " And FType=1 "
        strSql += " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

#Region "OnTranProject As Boolean:子程序-导出数据库核算项目到文本文件"
    ''' <summary>
    ''' Exports items of FType 1 classes with their class number, parent number (blank at level 1),
    ''' level and detail flag. The WHERE clause keeps only items whose level agrees with having a
    ''' parent.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        OnTranProject = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT c.FNumber"
        strSql += ",t.FNumber"
        strSql += ",t.FName"
        strSql += ",case when t.FLevel=1 then '' else p.FNumber end"
        strSql += ",t.FLevel"
        strSql += ",t.FDetail"
        strSql += " FROM t_Item t"
        strSql += " inner join t_ItemClass c on t.FItemClassID=c.FItemClassID"
        strSql += " Left  join t_Item p on p.FItemID = t.FParentID"
        strSql += " Where t.FItemID > 0"
        strSql += " and c.FType=1"
        strSql += " and ((t.FLevel>1 and t.FParentID <>0) or (t.FLevel=1 and t.FParentID =0))"
        strSql += " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

#End Region

#Region "OnTranAccount As Boolean:子程序-导出数据库会计科目到文本文件"
    ''' <summary>
    ''' Builds columns for account number, name, group class (6 when the account has no group) and
    ''' FDC. Next comes one summed column counting the item classes attached to the account, then
    ''' one column per class holding that class's number or NULL. With classes {1, 2} and an account
    ''' where only F1 is nonzero, the row ends with 1, the class 1 number, and NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False
        strSql = "SELECT a.FNumber"
        strSql += ",a.FName"
        '导入科目类别
        strSql += ",IsNull(g.FClassID,6)"
        strSql += ",a.FDC"
        '导入科目核算项目
        For i = 0 To iProjectCount - 1
            ' The first class adds "," and later classes add "+", so all the 0/1 flags join into
            ' one summed column.
            strSql &= IIf(i <> 0, "+", ",")
            strSql = strSql & "(case when d.F" & vProjectType.Item(i) & " <> 0 then 1 else 0 end)"
        Next i
        For i = 0 To iProjectCount - 1
            strSql = strSql & ",case when d.F" & vProjectType.Item(i) & " <> 0 then (Select FNumber from t_ItemClass where FItemClassID = " & vProjectType.Item(i) & ") else null end"
        Next i
        strSql += " FROM t_Account a"
        strSql += " Left Join T_AcctGroup g on a.FGroupID=g.FGroupID"
        strSql += " LEFT JOIN t_ItemDetail d ON d.fDetailID=a.FDetailID "
        strSql += " ORDER BY fNumber"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
                                           strSql, TranPgr, , iProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

#Region "OnTranGLBal As Boolean:子程序-导出数据库总帐余额到文本文件"
    ''' <summary>
    ''' Two query shapes depend on OnIsZZGLBal(mFormInfo). The first totals each account and period
    ''' over BegPeriod to EndPeriod. The second gives only the opening balance at BegPeriod, grouped
    ''' by account and by one item column per class. Both read currency 0 only and sign opening
    ''' amounts and quantities by the account's FDC.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim idx As Integer
        Dim strSql As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            ' The amount half writes 0 for quantities and the quantity half writes 0 for amounts,
            ' so UNION ALL followed by SUM merges one account and period into a single row.
            strSql = "select FNumber,FPeriod,sum(FBegin),sum(FBeginQty),sum(FDebit),sum(FCredit),sum(FDebitQty),sum(FCreditQty) " + vbCr
            strSql += " from ( " + vbCr

            strSql += "select ta.FNumber,"
            strSql += " tb.FPeriod"
            strSql += ",tb.FBeginBalance * ta.FDC as FBegin"
            strSql += ",0 as FBeginQty"
            strSql += ",tb.FDebit"
            strSql += ",tb.FCredit"
            strSql += ",0 as FDebitQty"
            strSql += ",0 as FCreditQty" + vbCr
            strSql += " from t_balance tb" + vbCr
            strSql += " left join t_account ta on tb.faccountid=ta.faccountid" + vbCr
            strSql = strSql & " where tb.FYear=" & CurYear & " "
            strSql = strSql & " and tb.FPeriod between " & BegPeriod & " and " & EndPeriod
            strSql += " and tb.FCurrencyID = 0"

            ' Quantities come from a separate table, t_QuantityBalance, and are joined through the
            ' same account table.
            strSql += vbCr + " union all " + vbCr

            strSql += "select ta.FNumber,"
            strSql += " tb.FPeriod"
            strSql += ",0 as FBegin"
            strSql += ",FBeginQty * ta.FDC"
            strSql += ",0 as FDebit"
            strSql += ",0 as FCredit"
            strSql += ",FDebitQty"
            strSql += ",FCreditQty" + vbCr
            strSql += " from t_QuantityBalance tb" + vbCr
            strSql += " left join t_account ta on tb.faccountid=ta.faccountid" + vbCr
            strSql = strSql & " where tb.FYear=" & CurYear & " "
            strSql = strSql & " and tb.FPeriod between " & BegPeriod & " and " & EndPeriod
            strSql += " and tb.FCurrencyID = 0" + vbCr
            strSql += " ) b " + vbCr
            strSql += " group by FNumber,FPeriod " + vbCr
            strSql += " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                 strSql, TranPgr, , 1) Then Exit Function
        Else
            ' The aliases FP0, FP1 and so on must match the names given in both inner selects and
            ' in the GROUP BY list.
            strSql = "select FNumber"

            For idx = 0 To iProjectCount - 1
                strSql += ",FP" & idx
            Next idx
            strSql += ",sum(fAmt)"
            strSql += ",sum(fQty)"
            strSql += " from ("
            strSql += " SELECT a.FNumber"
            For idx = 0 To iProjectCount - 1
                strSql = strSql & ",case when d.F" & vProjectType.Item(idx) & " <> 0 then "
                strSql += " isnull("
                strSql += "(Select FNumber from t_Item "
                strSql = strSql & " where FItemClassID = " & vProjectType.Item(idx)
                strSql = strSql & " and FItemID = d.F" & vProjectType.Item(idx)
                ' When an item ID has no row in t_Item, a marker text holding the class ID and the
                ' missing item ID is returned instead of NULL. The row then still groups and can
                ' be traced.
                strSql = strSql & "), '丢失的核算项目 类别：" & vProjectType.Item(idx) & " ID：' + convert(varchar(80),d.F" & vProjectType.Item(idx) & "))"
                strSql += " else null end FP" & idx
            Next idx

            strSql += ",b.FBeginBalance * a.FDC fAmt"
            strSql += ",0 fQty"
            strSql += " from t_Balance b "
            strSql += " Inner join t_Account a ON b.FAccountID = a.FAccountID "
            strSql += " Inner join t_ItemDetail d ON b.FDetailID = d.FDetailID"
            strSql += " where b.FYear = " + CurYear.ToString
            strSql += " and b.FPeriod = " & BegPeriod
            strSql += " and b.FCurrencyID = 0"
            ' The amount half reads t_Balance and the quantity half reads t_QuantityBalance. Both
            ' use inner joins, so rows without an account or detail record are dropped.
            strSql += " union all"
            strSql += " SELECT a.FNumber"
            For idx = 0 To iProjectCount - 1
                strSql = strSql & ",case when d.F" & vProjectType.Item(idx) & " <> 0 then "
                strSql += " isnull("
                strSql += "(Select FNumber from t_Item "
                strSql = strSql & " where FItemClassID = " & vProjectType.Item(idx)
                strSql = strSql & " and FItemID = d.F" & vProjectType.Item(idx)
                strSql = strSql & "), '丢失的核算项目 类别：" & vProjectType.Item(idx) & " ID：' + convert(varchar(80),d.F" & vProjectType.Item(idx) & "))"
                strSql += " else null end FP" & idx
            Next idx
            strSql += ",0 fAmt"
            strSql += ",b.FBeginQty * a.FDC fQty"
            strSql += " from t_QuantityBalance b"
            strSql += " Inner join t_Account a ON b.FAccountID = a.FAccountID "
            strSql += " Inner join t_ItemDetail d ON b.FDetailID = d.FDetailID"
            strSql += " where b.FYear = " + CurYear.ToString
            strSql += " and b.FPeriod = " & BegPeriod
            ' The currency filter is added only if fn_Check shows that t_QuantityBalance has an
            ' FCurrencyID column.
            If fn_Check("t_QuantityBalance", "FCurrencyID") Then strSql += " and b.FCurrencyID = 0"
            strSql += ") t"
            strSql += " group by FNumber"
            For idx = 0 To iProjectCount - 1
                strSql += ",FP" & idx
            Next
            strSql += " ORDER BY 1"
            ' Sorts by account and then by each item column. With 2 classes the clause becomes
            ' "ORDER BY 1, 2, 3".
            For idx = 1 To iProjectCount
                strSql += ", " + (1 + idx).ToString
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
              strSql, TranPgr, , iProjectCount) Then Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
#End Region

#Region "OnTranGLVoucher As Boolean:子程序-导出数据库凭证到文本文件"
    ''' <summary>
    ''' Exports one row per voucher entry in CurYear between BegPeriod and EndPeriod: voucher header
    ''' fields, account number, one item number per class, the explanation, and the preparer name.
    ''' Amount and quantity are split into two columns each by the entry's FDC: 1 fills the first
    ''' column and 0 the second.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False

        '接下来要生成相应的SQL语句
        strSql = "SELECT v.FVoucherID"
        strSql = strSql + ",v.FDate"
        strSql = strSql + ",v.FPeriod"
        strSql = strSql + ",g.FName"
        strSql = strSql + ",v.FNumber"
        strSql = strSql + ",v.FAttachments"
        strSql = strSql + ",a.FNumber"
        '导入核算项目代码
        For i = 0 To iProjectCount - 1
            strSql = strSql & ",case when d.F" & vProjectType.Item(i) & " <> 0 then "
            strSql = strSql + "("
            strSql = strSql + " Select FNumber from t_Item "
            strSql = strSql & " where FItemClassID = " & vProjectType.Item(i)
            strSql = strSql & " and FItemID = d.F" & vProjectType.Item(i)
            strSql = strSql + ") "
            strSql = strSql + " else null end"
        Next i
        strSql = strSql + ",e.FExplanation"
        ' An entry with FDC other than 0 or 1 would show 0 in both amount columns.
        strSql = strSql + ",case when e.FDC =1 then e.FAmount else 0 end"
        strSql = strSql + ",case when e.FDC =0 then e.FAmount else 0 end"
        strSql = strSql + ",case when e.FDC =1 then e.FQuantity else 0 end"
        strSql = strSql + ",case when e.FDC =0 then e.FQuantity else 0 end"
        strSql = strSql + ",u.FName"

        strSql = strSql + " FROM t_Voucher v"
        strSql = strSql + " INNER JOIN t_VoucherEntry e ON v.FVoucherID = e.FVoucherID"
        strSql = strSql + " LEFT  JOIN t_VoucherGroup g ON v.FGroupID = g.FGroupID"
        strSql = strSql + " LEFT  JOIN t_Account      a ON e.FAccountID = a.FAccountID"
        strSql = strSql + " LEFT  JOIN t_ItemDetail   d ON e.FDetailID = d.FDetailID  "
        strSql = strSql + " LEFT  JOIN t_User         u on u.fUserID =v.FPreparerID"
        strSql = strSql + " WHERE v.FYear = " + CurYear.ToString
        strSql = strSql & " AND v.FPeriod BETWEEN " & BegPeriod & " AND " & EndPeriod
        strSql = strSql + " ORDER BY e.FVoucherID, e.FEntryID"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
            strSql, TranPgr, , iProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

    '库存分类
#Region "库存增加分类信息-OnTranICCate As Boolean"
    ''' <summary>
    ''' Exports the distinct numbers and names of non-detail, non-deleted items with FItemClassID 4.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim strSql As String = ""
        OnTranICCate = False
        '接下来要生成相应的SQL语句

        strSql = "SELECT DISTINCT fNumber"
        strSql = strSql & ",FName   "
        strSql = strSql & " FROM t_Item "
        strSql = strSql & " Where FItemClassID=4 and fItemID<>0 and fDetail=0  and FDeleted=0 "
        strSql = strSql & " Order by fNumber"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, _
                strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

#Region "库存增加分类属性-OnTranICType As Boolean"
    ''' <summary>
    ''' Passes an empty query string, so what gets written for iExportICType depends entirely on
    ''' xExport_ToFile.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim strSql As String = ""
        OnTranICType = False

        strSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICType, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

#Region "OnTranICItem:子程序-导出物料信息(是否启用为15;物料代码902,进销存模块代码903)"
    ''' <summary>
    ''' Exports every t_ICItem row with its parent number (a "*" parent becomes blank), model, unit
    ''' name, FXSPrice twice, cost price, and a code derived from FTrack.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim strSql As String = ""
        OnTranICItem = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT distinct t_ICItem.FNumber"
        strSql = strSql & ",t_ICItem.FName"
        strSql = strSql & ",case when t_Item.fNumber='*' then '' else t_Item.fNumber end "
        strSql = strSql & ",''"
        strSql = strSql & ",t_ICItem.FModel"
        strSql = strSql & ",t_MeasureUnit.fName"
        strSql = strSql & ",t_ICItem.FXSPrice"
        strSql = strSql & ",t_ICItem.FXSPrice"
        strSql = strSql & ",t_ICItem.FCostPrice"
        ' FTrack values 76 to 80 become codes 2 to 6, 81 becomes 1, and any other value becomes 2.
        strSql = strSql & ",case t_ICItem.FTrack when 76 then 2 when 77 then 3 when 78 then 4 when 79 then 5 "
        strSql = strSql & " when 80 then 6 when 81 then 1 else 2 end "
        strSql = strSql & " FROM t_ICItem"
        strSql = strSql & "  left join t_MeasureUnit on t_ICItem.fUnitID = t_MeasureUnit.FMeasureUnitID "
        strSql = strSql & "  left join t_Item on t_ICItem.fParentID =t_Item.fItemID"
        strSql = strSql & " Order by t_ICItem.fNumber"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, _
               strSql, TranPgr, , 1) Then Exit Function

        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
#End Region

#Region "OnTranICStock:子程序-导出仓库信息"
    ''' <summary>
    ''' Exports the numbers and names of stores that are not deleted.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim strSql As String = ""
        OnTranICStock = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT distinct fNumber"
        strSql = strSql & ",FName"
        strSql = strSql & " FROM t_Stock"
        strSql = strSql & " where FDeleted=0 "
        strSql = strSql & " Order by fNumber "
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()


        Return True
    End Function
#End Region

#Region "OnTranICBussType:子程序-导出业务类型信息"
    ''' <summary>
    ''' Exports each ICClassType with its trimmed name and a 0, 1 or 2 code chosen by matching that
    ''' name against the listed bill names. Names not in the list get 2.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim strSql As String = ""
        OnTranICBussType = False
        '接下来要生成相应的SQL语句
        strSql = "select distinct FID,rtrim(FNAME_CHS)"
        strSql = strSql & " ,case rtrim(FNAME_CHS) when '购货单' then 0 when '估价入库单' then 0 "
        strSql = strSql & " when '销售单' then 1 when '委托代销单' then 1 "
        strSql = strSql & " when '其他入库单' then 0 when '其他出库单' then 1 "
        strSql = strSql & " when '盘盈单' then 0 when '盘亏单' then 1 "
        strSql = strSql & " when '调拨单' then 2 when '调价单' then 2 "
        strSql = strSql & " else 2 end"
        strSql = strSql & " from ICClassType "
        strSql = strSql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        Return True
    End Function
#End Region

#Region "OnTranICBal:子程序-导出库存期初信息(是否启用为15;物料代码902,进销存模块代码903)"
    ''' <summary>
    ''' Sums t_cc_stock per period and item over the selected range. The literal zero columns keep
    ''' the file's column positions fixed.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim strSql As String = ""
        OnTranICBal = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT b.FPeriod"
        strSql = strSql & ",i.FNumber"

        strSql = strSql & ",SUM(b.FBegQty)"
        strSql = strSql & ",SUM(b.FBegBal)"
        strSql = strSql & ",0"
        strSql = strSql & ",0"
        strSql = strSql & ",0"
        strSql = strSql & ",0"
        strSql = strSql & ",SUM(b.FReceive)"
        strSql = strSql & ",SUM(b.FDebit)"
        strSql = strSql & ",SUM(b.FSend)"

        strSql = strSql & ",SUM(b.FCredit)"
        strSql = strSql & ",SUM(b.FEndQty)"
        strSql = strSql & ",SUM(b.FEndBal)"


        strSql = strSql & ",0"              '应收冲减数量（SaleNegtiveQty）
        strSql = strSql & ",0"              '应收冲减金额（SaleNegtiveAmount）
        strSql = strSql & ",0"              'VMI库存销售数量（CostQty）
        strSql = strSql & ",0"              'VMI库存销售金额（CostAmount）
        strSql = strSql & ",0"              'VMI库存销售单价（Explanation）
        strSql = strSql & ",0"              'VMI库存结算数量（GoodsSendQty）

        strSql = strSql & " FROM t_cc_stock b "
        strSql = strSql & " LEFT JOIN t_ICItem i On b.FItemID = i.FItemID "
        strSql = strSql & " Where b.fYear =" + CurYear.ToString
        strSql = strSql & " And   b.fPeriod between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " and   b.fPeriod between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " GROUP BY b.FPeriod,i.FNumber "
        strSql = strSql & " ORDER BY 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

#End Region

#Region "OnTranICList:子程序-导出库存明细信息(是否启用为15;物料代码902,进销存模块代码903)"
    ''' <summary>
    ''' Exports stock bill entries whose bill date falls in CurYear. The period bounds are compared
    ''' to the calendar month of the bill date, so periods are treated as months 1 to 12 here. Cost
    ''' price and cost amount fall back to price and amount when they are zero.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim strSql As String = ""
        OnTranICList = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT tSB.FID"
        strSql = strSql & ",tSB.FClassTypeID"
        strSql = strSql & ",tSB.FBillNo"
        strSql = strSql & ",tSB.FDate"
        strSql = strSql & ",tS1.FNumber"
        strSql = strSql & ",tS2.FNumber"
        strSql = strSql & ",case when tSB.FCustID<>0 then tCus.FName else tSup.FName end"
        strSql = strSql & ",tI.FNumber"
        strSql = strSql & ",(case when tSBE.FCostPrice<>0 then tSBE.FCostPrice else tSBE.FPrice end)"
        ' Rows whose bill type name is one of the five listed return types get negative quantity,
        ' cost amount and amount; all other rows keep their sign.
        strSql = strSql & ",tSBE.fQty * (case when rtrim(tBBT.FName) in ('采购退货','估价退货','估价冲回(红单)','销售退货','委托结算退货') then -1 else 1 end)"
        strSql = strSql & ",(case when tSBE.FCostAmount<>0 then tSBE.FCostAmount else tSBE.FAmount end) * (case when rtrim(tBBT.FName) in ('采购退货','估价退货','估价冲回(红单)','销售退货','委托结算退货') then -1 else 1 end)"
        strSql = strSql & ",tSBE.FPrice"
        strSql = strSql & ",tSBE.FAmount * (case when rtrim(tBBT.FName) in ('采购退货','估价退货','估价冲回(红单)','销售退货','委托结算退货') then -1 else 1 end)"
        strSql = strSql & ",tSB.FExplanation"
        strSql = strSql & ",tU.FName"


        strSql = strSql & " from  T_CC_StockBillEntry tSBE"

        strSql = strSql & " left join T_CC_StockBill tSB on tSB.FID=tSBE.FID"

        strSql = strSql & " left join t_item tCus on tSB.FCustID=tCus.FItemID"

        strSql = strSql & " left join t_item tSup on tSB.FSupplyID=tSup.FItemID"

        strSql = strSql & " left join t_Stock  tS1 ON tSBE.FSCStockID = tS1.FItemID"
        strSql = strSql & " left join t_Stock  tS2 ON tSBE.FDCStockID = tS2.FItemID"

        strSql = strSql & " left join t_ICItem tI on tSBE.FItemID=tI.FItemID"
        strSql = strSql & " left join t_user tu on tSB.FBillerID=tU.FUserID"

        ' Left joins keep the entry even when its bill type is missing. The sign factor then
        ' becomes 1.
        strSql = strSql & " left join t_BaseBillTypeData tBBT on tBBT.FID=tSB.FBillTypeID"   '将采购退货、估价退货、估价冲回、销售退货、委托结算退货做负数处理

        strSql = strSql & " where year(tSB.Fdate)=" + CurYear.ToString
        strSql = strSql & " and month(tSB.Fdate) between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " order by tSB.FID, tSBE.FEntryID"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region
#Region "OnTranIC_Buy As Boolean:子程序-导出购货单到文本文件"
    ''' <summary>
    ''' Same entry source as OnTranICList, limited to bills whose class-type name equals the
    ''' purchase-bill name. Three listed return types are negated. The currency is a fixed literal
    ''' with rate 1, and the tax flag is 1 when the tax amount is positive.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim strSql As String = ""
        OnTranIC_Buy = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT tSB.FID"
        strSql = strSql & ",tSB.FDate"
        strSql = strSql & ",tInvT.FName"
        strSql = strSql & ",tSB.FBillNo"
        strSql = strSql & ",tSB.FInvoiceNO"
        strSql = strSql & ",tSup.FName"
        strSql = strSql & ",'人民币'"
        strSql = strSql & ",1"
        strSql = strSql & ",tICI.FNumber"
        strSql = strSql & ",tSBE.fQty * (case when rtrim(tBBT.FName) in ('采购退货','估价退货','估价冲回(红单)') then -1 else 1 end)"
        strSql = strSql & ",tMU.FName"
        strSql = strSql & ",tSBE.FPrice"
        strSql = strSql & ",tSBE.FAmount * (case when rtrim(tBBT.FName) in ('采购退货','估价退货','估价冲回(红单)') then -1 else 1 end)"
        strSql = strSql & ",case when tSBE.FTaxAmount>0 then 1 else 0 end"
        strSql = strSql & ",tSBE.FTaxRate"
        strSql = strSql & ",tSBE.FTaxAmount    "
        strSql = strSql & ",tSB.FExplanation"
        strSql = strSql & ",''"
        strSql = strSql & ",tU.FName"


        strSql = strSql & " from  t_CC_StockBillEntry tSBE"
        strSql = strSql & " left join t_CC_StockBill tSB on tSB.FID=tSBE.FID"
        strSql = strSql & " left join t_item tSup on tSB.FSupplyID=tSup.FItemID"
        strSql = strSql & " left join t_ICItem tICI on tSBE.FItemID=tICI.FItemID"

        strSql = strSql & " left join t_user tU on tSB.FBillerID=tU.FUserID"
        strSql = strSql & " left join t_BaseBillTypeData tBBT on tBBT.FID=tSB.FBillTypeID"
        strSql = strSql & " left join t_BaseBillTypeData tInvT on tInvT.FID=tSB.FInvoiceType"
        strSql = strSql & " left join ICClassType ICCT on ICCT.FID=tSB.FClassTypeID"
        strSql = strSql & " left join t_MeasureUnit tMU on tMU.FMeasureUnitID=tICI.FUnitID"
        strSql = strSql & " where year(tSB.Fdate)=" + CurYear.ToString
        strSql = strSql & " and month(tSB.Fdate) between " & BegPeriod & " and " & EndPeriod
        ' A bill with no matching ICClassType has a NULL name and is left out by this test.
        strSql = strSql & " and rtrim(ICCT.FName_CHS)='购货单' "
        strSql = strSql & " order by tSB.FID, tSBE.FEntryID"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region
#Region "OnTranIC_Sale As Boolean:子程序-导出销售发票到文本文件"
    ''' <summary>
    ''' Mirror of OnTranIC_Buy for sale bills. It takes the customer name instead of the supplier
    ''' name and negates only the two listed sale return types.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim strSql As String = ""
        OnTranIC_Sale = False
        '接下来要生成相应的SQL语句
        strSql = "SELECT tSB.FID"
        strSql = strSql & ",tSB.FDate"
        strSql = strSql & ",tInvT.FName"
        strSql = strSql & ",tSB.FBillNo"
        strSql = strSql & ",tSB.FInvoiceNO"
        strSql = strSql & ",tCus.FName"
        strSql = strSql & ",'人民币'"
        strSql = strSql & ",1"
        strSql = strSql & ",tICI.FNumber"
        strSql = strSql & ",tSBE.fQty * (case when rtrim(tBBT.FName) in ('销售退货','委托结算退货') then -1 else 1 end)"
        strSql = strSql & ",tMU.FName"
        strSql = strSql & ",tSBE.FPrice"
        strSql = strSql & ",tSBE.FAmount * (case when rtrim(tBBT.FName) in ('销售退货','委托结算退货') then -1 else 1 end)"
        strSql = strSql & ",case when tSBE.FTaxAmount>0 then 1 else 0 end"
        strSql = strSql & ",tSBE.FTaxRate"
        strSql = strSql & ",tSBE.FTaxAmount    "
        strSql = strSql & ",tSB.FExplanation"
        strSql = strSql & ",''"
        strSql = strSql & ",tU.FName"

        strSql = strSql & " from  t_CC_StockBillEntry tSBE"
        strSql = strSql & " left join t_CC_StockBill tSB on tSB.FID=tSBE.FID"
        strSql = strSql & " left join t_item tCus on tSB.FCustID=tCus.FItemID"
        strSql = strSql & " left join t_ICItem tICI on tSBE.FItemID=tICI.FItemID"
        strSql = strSql & " left join t_user tU on tSB.FBillerID=tU.FUserID"
        strSql = strSql & " left join t_BaseBillTypeData tBBT on tBBT.FID=tSB.FBillTypeID"
        strSql = strSql & " left join t_BaseBillTypeData tInvT on tInvT.FID=tSB.FInvoiceType"
        strSql = strSql & " left join ICClassType ICCT on ICCT.FID=tSB.FClassTypeID"
        strSql = strSql & " left join t_MeasureUnit tMU on tMU.FMeasureUnitID=tICI.FUnitID"
        strSql = strSql & " where year(tSB.Fdate)=" + CurYear.ToString
        strSql = strSql & " and month(tSB.Fdate) between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " and rtrim(ICCT.FName_CHS)='销售单' "
        strSql = strSql & " order by tSB.FID, tSBE.FEntryID"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, _
            strSql, TranPgr, , 1) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

    '导期间
#Region "OnTranPeriod() As Boolean:子程序-导出期间信息到文本文件"
    ''' <summary>
    ''' Returns False before doing anything if the user has already stopped the run. Otherwise it
    ''' writes lPeriodCount monthly periods of CurYear through xExportPeriod.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        OnTranPeriod = False
        If TranPgr.Stoped Then Exit Function

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, lPeriodCount, 0, _
                                          CurYear, TranPgr, mFormInfo.MyP8Client) Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function
#End Region

    ''' <summary>
    ''' True when the numeric value of the file type is in mArrExportFileType, the list of file
    ''' types chosen for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#Region "变量初始化:iExportInfo,lCancelSaleVchID,CurYear,... "
    ''' <summary>
    ''' The order of steps matters. InitData must fill lPeriodCount, vProjectType and iProjectCount
    ''' before the define file and the finance steps read them, and if it fails nothing is exported.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False

        '变量赋值-----------------------------------------------------
        CurYear = Me.iCurYear

        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        m_DataBaseType = eDataBaseType.eDB_SQLServer

        ' mArrExportInfo holds the chosen export groups, which decide which of the two step groups
        ' below run.
        iExportInfo = mArrExportInfo
        '-----------------------------------------------------
        sBegDate = ""
        sEndDate = ""
        strDate = ""
        ' These fields are reset before InitData refills them, so values from the previously
        ' exported company do not carry over.
        vProjectType = Nothing

        '开始创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        ' iniTranPar only builds m_sConn, so it is applied here to point every export query at the
        ' company being exported.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' 数据初始化
        If Not InitData(sBegDate, sEndDate, lPeriodCount, strDate, CurYear, BegPeriod, EndPeriod, _
                        sExportPath, vProjectType, iProjectCount) Then Exit Function
        ' Each finished stage, including InitData and the define file, advances the progress bar
        ' by one step.
        TranPgr.AddStep()


        '生成定义文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
            iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod) Then Exit Function
        TranPgr.AddStep()
        '-----------------------------------------------------

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file type is selected. A step that returns False,
            ' including after a stop in the progress window, jumps to LOOPEnd and skips all later
            ' steps in both groups, and the export is not finished.
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then GoTo LOOPEnd
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo LOOPEnd
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then GoTo LOOPEnd
            End If
            If CheckExportFile(eExportFileType.iExportICType) Then
                If Not OnTranICType() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportICList) Then
                If Not OnTranICList() Then GoTo LOOPEnd
            End If

            If CheckExportFile(eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then GoTo LOOPEnd
            End If
            If CheckExportFile(eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then GoTo LOOPEnd
            End If
        End If
        bResult = True
LOOPEnd:
        ' Reached after the last step or the first failing one. After a failing one bResult is
        ' still False, so OnExportOK is skipped and False is returned.
        If Not bResult Then Return bResult
        ' Reached only when bResult is True, after all selected steps have succeeded.
        mExportClass.OnExportOK()

        Return bResult
    End Function
#End Region

#Region "OnExportPeriod(ByVal sPath As String, ByVal lPeriodCount As Integer,...)"
    ''' <summary>
    ''' Writes a Period table with 1-based period numbers and formatted start and end dates to a
    ''' temporary XML file with its schema. It passes that file path as the query text for
    ''' iExportPeriod, then deletes the file. vBegDate needs lPeriodCount + 1 entries, as m_vBegDate
    ''' has, because each end date is the next start minus one day.
    ''' </summary>
    Private Function OnExportPeriod(ByVal sPath As String, ByVal lPeriodCount As Integer, ByVal vBegDate() As Date, ByVal objAvi As clsProgress) As Boolean
        ' 导出期间信息--------：生成会计期间到临时文件中，然后用xExport_ToFile 将其导出到sPath
        '描述:sPath:目标文件,lPeriodCount:期数,vBegDate: 各期期初日期
        '返回:是否成功

        Dim bolResult As Boolean = False
        Dim tmpIdx As Integer
        Dim acc As CommLib.P8Client = mFormInfo.MyP8Client
        Dim FileDataSet As New DataSet
        ' 定义数据表结构
        Dim pTable As New DataTable("Period")
        Dim pColumn As DataColumn
        Dim pRow As DataRow
        pColumn = New DataColumn("fPeriod")
        pTable.Columns.Add(pColumn)
        pColumn = New DataColumn("fBegDate")
        pTable.Columns.Add(pColumn)
        pColumn = New DataColumn("fEndDate")
        pTable.Columns.Add(pColumn)

        For tmpIdx = 0 To lPeriodCount - 1
            pRow = pTable.NewRow
            pRow.Item("fPeriod") = tmpIdx + 1
            pRow.Item("fBegDate") = xFormat(vBegDate(tmpIdx), clsComm.iDataFormat.iDate, Nothing, 0)
            ' With 12 periods, period 12 ends the day before vBegDate(12), the start of the next
            ' year.
            pRow.Item("fEndDate") = xFormat(vBegDate(tmpIdx + 1).AddDays(-1), clsComm.iDataFormat.iDate, Nothing, 0)
            ' 添加到表中
            pTable.Rows.Add(pRow)
        Next tmpIdx
        FileDataSet.Tables.Add(pTable)
        Dim sFile As String = IO.Path.GetTempFileName
        FileDataSet.WriteXml(sFile, XmlWriteMode.WriteSchema)
        bolResult = mExportClass.xExport_ToFile(sPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sFile, objAvi)
        IO.File.Delete(sFile)
        Return bolResult
    End Function
#End Region

#Region "fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean"
    ''' <summary>
    ''' Runs "select top 1" on the field and returns CheckSQL's result. Any runtime error gives
    ''' False. The table and field names are placed in the SQL unquoted, and callers here pass fixed
    ''' names.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        '查询某字段在表是否存在
        On Error GoTo Handler
        mFormInfo.MyP8Client.CommandText = " select top 1 " + sField + " from " + sTable
        Return mFormInfo.MyP8Client.CheckSQL
Handler:
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Looks through the subkeys of the vendor registry key for the first whose resolved path
    ''' contains KDCom.cfg. If General/IsSingleServer is "1", it returns General/SingleServer;
    ''' otherwise it returns GL/Server. An empty answer falls back to the machine's host name. With
    ''' no subkeys, it returns an empty string.
    ''' </summary>
    Private Function GetKingDeeServer() As String
        Dim strReturn As String
        Dim kdcomFile As String = ""
        Dim vRegPath() As String
        Dim idx As Integer
        strReturn = ""
        ' 读注册表
        vRegPath = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                             "SOFTWARE\深圳金蝶软件科技有限公司", "")

        ' 查找包含KDCom.cfg文件的路径
        If vRegPath.Length = 0 Then     '没有安装金蝶ERP8.0以上版本
        Else
            For idx = 0 To vRegPath.Length - 1
                kdcomFile = xGetUninstallPath(vRegPath(idx), "-f") _
                     + "\KDCom.cfg"
                If IO.File.Exists(kdcomFile) Then
                    Exit For
                End If
            Next idx
            '从文件中读取信息
            If xReadProFile(kdcomFile, "General", "IsSingleServer") = "1" Then
                strReturn = xReadProFile(kdcomFile, "General", "SingleServer")
                If strReturn = "" Then
                    strReturn = Net.Dns.GetHostName
                End If
            Else
                strReturn = xReadProFile(kdcomFile, "GL", "Server")
            End If
            '上面都出错了,取本机名

            If strReturn = "" Then
                strReturn = Net.Dns.GetHostName
            End If
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Reads one fValue from the given database's t_SystemProfile by category and key, escaping
    ''' names the same way as OnLoadAcct. It returns Nothing when there is no row or the value is
    ''' NULL. Callers pass the result through xFormat with a default, so a missing option turns into
    ''' 0 and then into their own fallback, such as 12 periods.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByVal sdbName As String, ByVal sCategory As String, ByVal sKey As String) As String
        ' Parameters:
        '    sKey:选项的标识
        ' Result:
        '  选项值
        On Error GoTo Handler
        Dim RdrTemp As System.Data.DataTable
        OnGetKingDeeOption = Nothing
        Dim strSql As String = ""
        strSql = "  Select fValue "
        strSql = strSql & " from [" & Replace(sdbName, "]", "]]") & "].dbo.t_SystemProfile"
        strSql = strSql & " where fCategory='" & Replace(sCategory, "'", "''") & "'"
        strSql = strSql & " and fKey='" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.CommandText = strSql
        RdrTemp = mFormInfo.MyP8Client.GetDataTable

        ' An empty or failed read returns Nothing rather than an empty string.
        If IsNothing(RdrTemp) OrElse RdrTemp.Rows.Count = 0 Then Return Nothing
        If Not IsDBNull(RdrTemp.Rows(0).Item("fValue")) Then
            Return xFormat(RdrTemp.Rows(0).Item("fValue"), iDataFormat.iString, Nothing, 0)
        End If
        Exit Function
Handler:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Function

#Region "OnLoadkdSvrMgr:选择-金蝶帐套"
    ''' <summary>
    ''' Reads the account list from AcctCtl.dat, an Access file in the system folder's KDCom
    ''' directory, and adds it to vAcct as one DataTable. The columns are number, "number(name)",
    ''' database name, server, user, password and connect string. It returns True and stores the
    ''' Access connection string in m_sConn only when rows exist. A missing file or a runtime error
    ''' returns False silently.
    ''' </summary>
    Private Function OnLoadKdSvrMgr(ByRef vAcct As System.Collections.ArrayList) As Boolean
        On Error GoTo Handler
        Dim strSql As String '-sql语句
        Dim AcctCtlConnStr As String '-AcctCTL.DAT数据库连接字符串
        Dim AcctCtlFilePath As String 'AcctCTL.DAT文件全路径
        Dim accCtlAccessConn As CommLib.P8Client  'ADO操作连接

        OnLoadKdSvrMgr = False

        '选择-帐套
        mIsKdSvrMgrFinded = False
        accCtlAccessConn = New CommLib.P8Client(eDataBaseType.eDB_Access)
        AcctCtlFilePath = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\KDCom\AcctCtl.dat"
        If IO.File.Exists(AcctCtlFilePath) Then
            AcctCtlConnStr = _
                xGetConntionString(ConfigData, eDataBaseType.eDB_Access, AcctCtlFilePath, AcctCtlFilePath, , , "ACCTCTL_USER", "ACCTCTL_PASSWORD", , , )

            strSql = "SELECT fAcctNumber"
            strSql += ",fAcctNumber + '(' + FAcctName + ')'"
            strSql += ",FDBName,FServer,FSysUser,FSysPwd ,FConnectString"
            strSql += " From t_ad_kdAccount_gl "
            strSql += " Order By fAcctNumber "
            accCtlAccessConn.CommandText = strSql
            accCtlAccessConn.ConnectionString = AcctCtlConnStr
            vAcct.Add(accCtlAccessConn.GetDataTable)

            ' vAcct(0) is the table just added, assuming vAcct was empty on entry.
            If vAcct(0).Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("金蝶财务软件帐套信息丢失!", vbCritical)
            Else
                OnLoadKdSvrMgr = True
                m_sConn = AcctCtlConnStr
            End If
        End If
        Exit Function
Handler:
    End Function
#End Region

#Region "库存科目启用,初始化conMod"
    ''' <summary>
    ''' Creates the dictionary on first use, then stores the item-class and item query texts under
    ''' the keys sqlProjectType and sqlProject. Both texts match the queries in OnTranProjectType
    ''' and OnTranProject. The shared sql field is overwritten in the process.
    ''' </summary>
    Private Sub xGetModule()
        If dtMod Is Nothing Then dtMod = New System.Collections.Generic.Dictionary(Of String, Object)
        ' 工程信息
        sql = "SELECT FNumber"
        sql += ",fName"
        sql += " FROM t_ItemClass "
        sql += " Where FItemClassID>0 "
        sql += " And FType=1 "
        sql += " ORDER BY 1"
        dtMod("sqlProjectType") = sql

        sql = "SELECT c.FNumber"
        sql += ",t.FNumber"
        sql += ",t.FName"
        sql += ",case when t.FLevel=1 then '' else p.FNumber end"
        sql += ",t.FLevel"
        sql += ",t.FDetail"
        sql += " FROM t_Item t"
        sql += " inner join t_ItemClass c on t.FItemClassID=c.FItemClassID"
        sql += " Left  join t_Item p on p.FItemID = t.FParentID"
        sql += " Where t.FItemID > 0"
        sql += " and c.FType=1"
        sql += " and ((t.FLevel>1 and t.FParentID <>0) or (t.FLevel=1 and t.FParentID =0))"
        sql += " order by 1,2"
        dtMod("sqlProject") = sql

    End Sub
#End Region
End Class
