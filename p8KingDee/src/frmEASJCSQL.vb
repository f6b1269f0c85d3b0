' Lists financial account sets found in SQL Server databases and exports the selected ones'
' periods, accounts, general-ledger balances and vouchers to files through the shared form base
' class. OnLoadTree builds a three-level tree of database, company and account set, and each
' leaf's Tag holds that account set's DataRow. Selecting a leaf copies that row and its parents'
' IDs into fields and refills the year and period lists. A conversion runs on a background helper:
' WorkProc walks the tree, and for every checked leaf iniTranPar reloads the same fields and calls
' the base OnTranBatch. OnMyTranProc and the OnTran* methods read those fields, so the connection
' string, company ID and account row have to be set before their queries run.
Imports CommLib
Public Class frmEASJCSQL
    Inherits p8Form.frmP8Form
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Holds the settings handed to the base in OnP8Start and the shared MyP8Client that the
    ''' queries here go through; each query sets ConnectionString and CommandText on it before
    ''' reading, so the client reflects whichever call ran last.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    Private m_vBegDate() As DateTime
    ''' <summary>
    ''' Connection string to the currently chosen database, rebuilt in OnLoadCorp, OnLoadYear and
    ''' iniTranPar; OnLoadAcct, OnGetPeriodCount, OnLoadPeriod, OnMyTranProc and fn_Check reuse it
    ''' without rebuilding.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name; besides choosing the connection, it is the schema prefix fn_TBName adds on
    ''' Oracle and DB2.
    ''' </summary>
    Private mDBName As String = ""
    Private sCorp As String = ""
    ''' <summary>
    ''' FID of the company whose rows are queried; OnLoadAcct returns Nothing while it is empty.
    ''' </summary>
    Private m_PK_Corp As String = ""
    ''' <summary>
    ''' Account table ID taken from column 7 of vAcct; it limits the account export.
    ''' </summary>
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Chosen account-set row from OnLoadAcct, read by position: 0 control unit, 1 scheme name, 2
    ''' start year, 3 current year, 4 start period, 5 current period, 6 period type ID, 7 account
    ''' table ID.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress helper created for each run in OnTranProc; the export methods use it for tips,
    ''' steps and the Stoped check.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper

    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' Year and period range copied from the base at the start of OnMyTranProc; the exports filter
    ''' on them.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList         '输出的信息

    ''' <summary>
    ''' Read by the account, balance and voucher exports; only OnTranProjectType assigns it, setting
    ''' it to 0.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Loop counter used by OnTranAccount; locals named i shadow it in other methods.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Account-number separator found in OnMyTranProc and passed to xExportDefineFile.
    ''' </summary>
    Private s As String
    ''' <summary>
    ''' FID of period BegPeriod in CurYear, looked up in OnMyTranProc and used by the
    ''' opening-balance branch of OnTranGLBal.
    ''' </summary>
    Private sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    ''' <summary>
    ''' Declares the form as a SQL Server database collector for financial export, then hands
    ''' mFormInfo to the base; the first base call passes Nothing before the settings are filled in.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Builds the database, company and account-set tree. mDBName and m_PK_Corp are set inside the
    ''' loops because OnLoadCorp and OnLoadAcct read those fields, so each inner query runs against
    ''' the node just added. Company nodes carry the company FID in Tag, while account leaves carry
    ''' the whole DataRow, which is how the other tree walks tell leaves apart. Any error ends the
    ''' load silently with the tree partly filled.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L1
        TVItems.Nodes.Clear()
        Dim arrDB As ArrayList = OnLoadDB()
        If arrDB.Count = 0 Then Exit Sub
        Dim DBData As DataTable = CType(arrDB(0), DataTable)
        If DBData.Rows.Count = 0 Then Exit Sub
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim e As TreeNode
        ' These locals shadow the vAcct field, so loading the tree leaves the chosen account row
        ' unchanged.
        Dim Corp, vAcct As DataTable
        Dim e2 As TreeNode
        Dim e1 As TreeNode
        Dim sOldBak As String = ""
        For i = 0 To DBData.Rows.Count - 1
            e = New TreeNode
            e.Text = DBData.Rows(i).Item(0)
            e.Tag = DBData.Rows(i).Item(0)
            Me.TVItems.Nodes.Add(e)

            mDBName = DBData.Rows(i).Item(0)

            Corp = OnLoadCorp()
            ' Rows.Count is used as a Boolean here: zero is False and any positive count is True.
            If Not IsNothing(Corp) AndAlso Corp.Rows.Count Then
                For j = 0 To Corp.Rows.Count - 1
                    e2 = New TreeNode
                    e2.Text = Corp.Rows(j).Item(1)
                    e2.Tag = Corp.Rows(j).Item(0)
                    e.Nodes.Add(e2)
                    Me.m_PK_Corp = Corp.Rows(j).Item(0)

                    vAcct = OnLoadAcct()
                    If Not IsNothing(vAcct) AndAlso vAcct.Rows.Count Then
                        vAcct.TableName = "AcctData"
                        For k = 0 To vAcct.Rows.Count - 1
                            e1 = New TreeNode
                            e1.Text = vAcct.Rows.Item(k).Item(1)
                            e1.Tag = vAcct.Rows.Item(k)
                            e2.Nodes.Add(e1)
                        Next
                    End If

                Next
            End If
        Next

        iCompanyLevel = 1
        Call OnSelectFristAcct(Me.TVItems)

        Exit Sub
L1:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Only account leaves (DataRow tags) act. The company name and FID come from the parent node
    ''' and the database name from the grandparent, matching the shape OnLoadTree builds.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            sCorp = e.Parent.Text
            m_PK_Corp = e.Parent.Tag
            mDBName = e.Parent.Parent.Text
            ' OnLoadYear must run first because it rebuilds m_sConn for this database, which
            ' OnLoadPeriod then queries through.
            OnLoadYear(0, 0)        '加载年度列表框
            OnLoadPeriod(Nothing)       '加载期间余额框
        Else

        End If
    End Sub

    ''' <summary>
    ''' Connects to the master database, either by server name or by IP, instance and port, and asks
    ''' DBExpand for the database list, passing T_ORG_BaseUnit. Element 0 of the result is a
    ''' DataTable whose first column OnLoadTree reads as database names.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim arrDB As New ArrayList
        Dim tmpDB(2) As String
        Dim sConn As String

        If Me.bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = sConn

        arrDB = DBExpand.xSQL_FindDB(Me.mFormInfo.eDataBaseType, Me.mFormInfo.MyP8Client, "T_ORG_BaseUnit", 0)
        ' An empty list is reported but still returned; OnLoadTree then stops at its own row
        ' check.
        If arrDB(0).Rows.Count = 0 Then
            modPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return arrDB
' On error the message is shown and arrDB is returned as it stands, possibly the empty list
' created above, which OnLoadTree treats as nothing found.
L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return arrDB
    End Function

    ''' <summary>
    ''' Returns the companies in mDBName with FID in column 0 and name in column 1, or Nothing when
    ''' no database is set. It also stores the connection in m_sConn and, joined with the database
    ''' name by "||", in m_GetTableConn; OnLoadAcct depends on m_sConn being set here.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L0
        Dim sSql As String
        Dim Data As DataTable = Nothing
        If Me.mDBName = "" Then Return Data
        If Me.bolConWithServer = True Then
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        m_GetTableConn = Me.m_sConn & "||" & mDBName

        sSql = "SELECT FID"
        sSql = sSql & ",FName_L2"
        sSql = sSql & " from " & fn_TBName("T_ORG_Company")
        ' Keeps rows flagged as company org units and drops union-only and assistant
        ' organisations.
        sSql = sSql & " where FIsCompanyOrgUnit =1"
        sSql = sSql & " and FIsOnlyUnion = 0"
        sSql = sSql & " and FIsAssistantOrg =0"
        sSql = sSql & " order by FNumber "
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Data = Me.mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Data) OrElse Data.Rows.Count = 0 Then Return Data

        Return Data
L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Data
    End Function
    ''' <summary>
    ''' Qualifies a table name for the active database type. On Oracle or DB2 mDBName is prefixed,
    ''' so "T_BD_Period" becomes mDBName &amp; ".T_BD_Period"; other types, including the SQL Server
    ''' type set in OnP8Start, keep the name as given. Callers may put an alias inside the name, as
    ''' in "T_BD_Period b", because the prefix only goes in front.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim tmpTbName As String
        If Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            tmpTbName = Me.mDBName & "." & sTableName
        Else
            tmpTbName = sTableName
        End If

        If sAliasName <> "" Then
            tmpTbName = tmpTbName & " " & sAliasName
        End If

        fn_TBName = tmpTbName
    End Function
    ''' <summary>
    ''' Returns the account sets of m_PK_Corp in the column layout described at vAcct, or Nothing
    ''' when no company is set, querying through m_sConn as OnLoadCorp left it. Start and current
    ''' periods come from the status control row whose status FName is 6 and whose FIsStart is 1; a
    ''' company without such a row gets no leaves.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sSql As String
        Dim Data As DataTable = Nothing
        If Me.m_PK_Corp = "" Then Return Data

        sSql = "SELECT o.FControlUnitID"
        ' Uses the company's own account scheme name, or the master scheme's name when the company
        ' has none.
        sSql = sSql & ",case when not (o.FAccountSchemeID is null or o.FAccountSchemeID='')  "
        sSql = sSql & " then (select FName_L2 from " & fn_TBName("T_BKS_AcountScheme") & " where FID = o.FAccountSchemeID) "
        sSql = sSql & " else (select FName_L2 from " & fn_TBName("T_BKS_AcountScheme") & " where FIsMaster=1) "
        sSql = sSql & " end"
        sSql = sSql & ",b.FPeriodYear"
        sSql = sSql & ",e.FPeriodYear"
        sSql = sSql & ",b.FPeriodNumber"
        sSql = sSql & ",e.FPeriodNumber"
        sSql = sSql & ",o.FAccountPeriodID"
        sSql = sSql & ",o.FAccountTableID"
        sSql = sSql & " from " & fn_TBName("T_ORG_Company o")
        sSql = sSql & " , " & fn_TBName("T_BD_SYSTEMSTATUSCTROL c")
        sSql = sSql & " , " & fn_TBName("T_BD_Period b")
        sSql = sSql & " , " & fn_TBName("T_BD_Period e")
        sSql = sSql & " where o.FID = '" & Me.m_PK_Corp & "'"
        sSql = sSql & " and c.FSystemStatusID in (select FID from " & fn_TBName("T_BD_SYSTEMSTATUS") & " where FName=6)"
        sSql = sSql & " and c.FCompanyID='" & m_PK_Corp & "'"
        sSql = sSql & " and c.FIsStart=1"
        sSql = sSql & " and b.FID = c.FStartPeriodID"
        sSql = sSql & " and e.FID = c.FCurrentPeriodID"
        sSql = sSql & " order by o.FIsAssistantOrg,o.FID"
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Data = Me.mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Data) OrElse Data.Rows.Count = 0 Then Return Data

        Return Data
L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Data
    End Function
    ''' <summary>
    ''' Fills the year list for the chosen account set; it reads vAcct, so a leaf must be chosen
    ''' first, and it rebuilds m_sConn for mDBName. The distinct years of the period type from the
    ''' start year (column 2) to the current year (column 3) are read in order, and the first and
    ''' last rows become the range passed to the base. With no rows a message is shown and the base
    ''' is left with the (0, 0) call made at the start.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Int32, ByVal iEndYear As Int32) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String
        Dim Data As DataTable = Nothing
        Dim iBegYear As Integer
        Dim iLastYear As Integer

        m_PK_Acct = vAcct.Item(7)
        MyBase.sCompanyName = sCorp
        sSql = "SELECT distinct FPeriodYear "
        sSql = sSql & " from " & fn_TBName("T_BD_Period")
        sSql = sSql & " where FTypeID = '" & vAcct.Item(6) & "'"
        sSql = sSql & " and FPeriodYear between " & vAcct.Item(2) & " and " & vAcct.Item(3)
        sSql = sSql & " order by 1"
        If Me.bolConWithServer = True Then
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Data = Me.mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Data) OrElse Data.Rows.Count = 0 Then
            modPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        Else
            iBegYear = Data.Rows(0).Item(0)
            iLastYear = Data.Rows(Data.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function

L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Returns [period count, first period number] for one year. In the start year periods before
    ''' column 4 are dropped, and in the current year those after column 5, so a start year running
    ''' from period 4 to 12 yields [9, 4]; the count is the number of rows, not the last period
    ''' number. With no rows or on error the defaults [12, 1] come back.
    ''' </summary>
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        On Error GoTo L0
        Dim iBegPeriod As Integer
        Dim iEndPeriod As Integer

        Dim arrP As New ArrayList
        Dim sSql As String
        Dim Data As DataTable = Nothing
        Dim TmpArr As New ArrayList
        arrP.Add(12)                                     '最大期间数
        arrP.Add(1)                                         '最小期间
        Dim RzArr As ArrayList = arrP                     '使用期间为缺省值,防止异常中断!!!
        sSql = "SELECT FPeriodNumber "
        sSql = sSql & " from " & fn_TBName("T_BD_Period")
        sSql = sSql & " where FTypeID = '" & vAcct.Item(6) & "'"
        sSql = sSql & " and FPeriodYear = " & TmpYear
        If TmpYear = vAcct.Item(2) Then sSql = sSql & " and FPeriodNumber >= " & vAcct.Item(4)
        If TmpYear = vAcct.Item(3) Then sSql = sSql & " and FPeriodNumber <= " & vAcct.Item(5)
        sSql = sSql & " order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Data = Me.mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Data) OrElse Data.Rows.Count = 0 Then
            modPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Return RzArr
        Else
            iEndPeriod = Data.Rows.Count
            iBegPeriod = Data.Rows(0).Item(0)
        End If
        arrP.Clear()
        arrP.Add(iEndPeriod)
        arrP.Add(iBegPeriod)
        Return arrP
L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return RzArr
    End Function
    ''' <summary>
    ''' Fills the period list for mFormInfo.iBegYear with the same start and current period bounds
    ''' as OnGetPeriodCount and passes the period numbers to the base in order, or Nothing when none
    ''' are found. It queries through m_sConn, so OnLoadYear has to have set it for this database.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim Data As DataTable = Nothing
        Dim TmpArr As New ArrayList
        Dim i As Integer
        sSql = "SELECT FPeriodNumber "
        sSql = sSql & " from " & fn_TBName("T_BD_Period")
        sSql = sSql & " where FTypeID = '" & vAcct.Item(6) & "'"
        sSql = sSql & " and FPeriodYear = " & mFormInfo.iBegYear

        If mFormInfo.iBegYear = vAcct.Item(2) Then sSql = sSql & " and FPeriodNumber >= " & vAcct.Item(4)
        If mFormInfo.iBegYear = vAcct.Item(3) Then sSql = sSql & " and FPeriodNumber <= " & vAcct.Item(5)

        sSql = sSql & " order by 1"

        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Data = Me.mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Data) OrElse Data.Rows.Count = 0 Then
            TmpArr = Nothing
        Else
            For i = 0 To Data.Rows.Count - 1
                TmpArr.Add(Data.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(TmpArr)

        Exit Function
L0:
        modPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    '选择需要转换数据的数据库
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        ' Walks the tree depth first; each checked account leaf adds its grandparent's text, the
        ' database name, so two checked accounts in one database add that name twice.
        For Each tv As TreeNode In e.Nodes
            If tv.Checked = True AndAlso tv.Nodes.Count = 0 AndAlso tv.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(tv.Parent.Parent.Text)
            Else
                Call GetTranTable(tv, TmpdbArr)
            End If
        Next
    End Function
    '选择需要转换数据的数据库
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        ' The list given to the base is built from the checked tree nodes by GetTranTable.
        Dim arr As New ArrayList
        Call GetTranTable(Me.TVItems, arr)
        MyBase.OnTranTableProc(arr, v)
    End Sub

    Private Function GetNode(ByVal e) As Boolean

        ' Same depth-first walk as GetTranTable, but each checked account leaf starts a full batch
        ' through iniTranPar, so several checked accounts export one after another in tree order.
        ' Results of the recursive calls are not combined.
        For Each tv As TreeNode In e.Nodes
            If tv.Checked = True AndAlso tv.Nodes.Count = 0 AndAlso tv.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tv)
            Else
                Call GetNode(tv)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean    '初始化转换所需要的参数!!!
        ' Restores every field the exports read from the leaf, as OnLoadTreeItem does, then starts
        ' the base batch. mDBName has to be set before the connection string is built, since it
        ' names the database to connect to.
        vAcct = e.Tag
        m_PK_Acct = vAcct.Item(7)

        m_PK_Corp = e.Parent.Tag
        mDBName = e.Parent.Parent.Text
        MyBase.sCompanyName = e.Parent.Text
        If Me.bolConWithServer = True Then
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            Me.m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Validates input and disables the controls, then runs WorkProc on a new progress helper.
        ' Both handlers are attached before RunWorkerAsync, the helper is also stored in
        ' mFormInfo.TranPgr, and the controls are re-enabled only in CompleteProc.
        If OnCheckInput() = False Then Exit Function
        Me.EnableTranStatus(False)

        '设置加载文件
        Me.TranPgr = New SysProg.AsyncHelper(Me, 31, SysProg.SysProgress.AviType.iFind)
        AddHandler Me.TranPgr.DoWork, AddressOf Me.WorkProc
        AddHandler Me.TranPgr.RunWorkerCompleted, AddressOf Me.CompleteProc

        Me.TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        Me.mFormInfo.TranPgr = Me.TranPgr
        Me.TranPgr.RunWorkerAsync()
    End Function
    '转换の入口 
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Any exception becomes its message string in e.Result, which CompleteProc treats as
        ' failure; the progress display is disposed in Finally whether GetNode succeeded or threw.
        Try
            Call GetNode(TVItems)
            Exit Sub
        Catch ex As Exception
            e.Result = ex.Message
            Exit Sub
        Finally
            Me.TranPgr.DisposeProgress()
        End Try
    End Sub
    '转换完成
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Controls come back first, so they are usable even when an error message is shown;
        ' OnTranBatchOK runs only when the result is not a String.
        Me.EnableTranStatus(True)
        If TypeOf e.Result Is String Then
            modPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is among the export file types chosen in
        ' mclsExportFileType.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        ' Exports one account set from the fields iniTranPar left and the year and period range
        ' chosen in the base. It writes the definition file first and returns without calling
        ' OnExportOK if that fails. When financial info is chosen, each selected file type is
        ' written in a fixed order; a failed step skips the rest, but OnExportOK still runs and
        ' False is returned.
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        sBegDate = ""
        sEndDate = ""
        strDate = ""
        ' Finds the FID of period BegPeriod in CurYear; the opening-balance branch of OnTranGLBal
        ' filters on it.
        sql = "SELECT FID "
        sql = sql & " from " & fn_TBName("T_BD_Period")
        sql = sql & " where FTypeID = '" & vAcct.Item(6) & "'"
        sql = sql & " and FPeriodYear = " & CurYear
        sql = sql & " and FPeriodNumber = " & BegPeriod
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sql
        sBegPeriod = Me.mFormInfo.MyP8Client.GetValue()
        OnMyTranProc = False
        Me.TranPgr.SetTipText("正在创建主文件...")

        Dim bResult As Boolean
        ' When T_BD_AccountTable has no FSeparator column, fn_Check returns False and "." is used
        ' as the separator.
        If fn_Check(fn_TBName("T_BD_AccountTable"), "FSeparator") = True Then
            Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
            Me.mFormInfo.MyP8Client.CommandText = "select FSeparator from " & fn_TBName("T_BD_AccountTable") & " where FID = '" & vAcct.Item(7) & "'"
            s = Me.mFormInfo.MyP8Client.GetValue()
        Else
            s = "."
        End If
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        bResult = Me.mExportClass.xExportDefineFile(Me.m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, Me.iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s, 0, 0, "", "")

        If bResult = False Then               '创建文件失败
            Exit Function
        End If

        Me.TranPgr.AddStep()
        bResult = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
        If bResult = True Then      '基础信息

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then    '期间--------------------------
                bResult = OnTranPeriod()
                If bResult = False Then GoTo L0
            End If
            ' OnTranProjectType is the only place iMaxProjectCount is assigned, and the account,
            ' balance and voucher exports that follow read it.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then  '项目分类表


                bResult = OnTranProjectType()
                If bResult = False Then GoTo L0
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then      '项目表

                bResult = OnTranProject()
                If bResult = False Then GoTo L0
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then    '辅助账
                bResult = OnTranAccount()
                If bResult = False Then GoTo L0
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then        '总账
                bResult = OnTranGLBal()
                If bResult = False Then GoTo L0
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then    '记帐凭证
                bResult = OnTranGLVoucher()
                If bResult = False Then GoTo L0
            End If

        Else
            bResult = True
        End If
L0:
        Me.mExportClass.OnExportOK()
        OnMyTranProc = bResult
    End Function
    '期间--------------------------------------------------------------------
    Private Function OnTranPeriod() As Boolean
        ' Writes number, begin date and end date for every period of CurYear, not only BegPeriod
        ' to EndPeriod. A failed write or a stop request returns False before the progress step is
        ' added.
        OnTranPeriod = False
        Dim sSql As String = ""
        sSql = "SELECT FPeriodNumber "
        sSql = sSql & ",FBeginDate"
        sSql = sSql & ",FEndDate"
        sSql = sSql & " from " & fn_TBName("T_BD_Period")
        sSql = sSql & " where FTypeID = '" & vAcct.Item(6) & "'"
        sSql = sSql & " and FPeriodYear = " & CurYear
        sSql = sSql & " order by 1"
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportPeriod, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean             '项目分类表
        OnTranProjectType = False
        Dim sSql As String = ""
        ' The account, balance and voucher exports after this one see 0.
        iMaxProjectCount = 0


        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean             '项目表
        OnTranProject = False
        Dim sSql As String = ""

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean             '科目表
        OnTranAccount = False
        Dim sSql As String = ""
        ' Columns are account number, name, the first character of the account type number (built
        ' by xSQL_SubString for the active dialect), FDC, and a constant 0.
        sSql = "SELECT FNumber"
        sSql = sSql & ",FName_L2"
        sSql = sSql & ",(select " & DBExpand.xSQL_SubString(Me.mFormInfo.eDataBaseType, "FNumber", 1, 1) & " from " & fn_TBName("T_BD_AccountType") & " where FID = a.FAccountTypeID)"
        sSql = sSql & ",FDC"

        sSql = sSql & ",0 "

        sSql = sSql & " from " & fn_TBName("T_BD_AccountView a")
        ' Takes accounts owned by the company plus accounts of its control unit (vAcct column 0)
        ' that have no company; the next lines limit them to the account table in m_PK_Acct and
        ' exclude one account type ID.
        sSql = sSql & " where (FCompanyID = '" & Me.m_PK_Corp & "' or (FControlUnitID = '" & Me.vAcct.Item(0) & "'" & "and (FCompanyID is null or FCompanyID='')))"
        sSql = sSql & " and FAccountTableID ='" & Me.m_PK_Acct & "'"
        sSql = sSql & " and faccounttypeid<>'GjqiI31SS4SECxrorZO1pZ2o7Ls='"
        sSql = sSql & " Order by 1"
        ' Appends sort positions after the ORDER BY: with iMaxProjectCount = 2 the clause becomes
        ' "Order by 1,2,3", and with 0, as OnTranProjectType sets it, nothing is added.
        For i = 1 To Me.iMaxProjectCount
            sSql = sSql & "," & i + 1                      '核算项目
        Next
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean             '总账
        OnTranGLBal = False
        Dim sSql As String = ""
        ' OnIsZZGLBal chooses between balances for each period and opening balances only. The
        ' per-period query returns, for each account and each period from BegPeriod to EndPeriod,
        ' the opening amount and quantity multiplied by the account's FDC, then debit and credit
        ' amounts and quantities, sorted by account then period.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            sSql = "select (select FNumber from " & fn_TBName("T_BD_AccountView") & " where FID = b.FAccountID)"
            sSql = sSql & ",p.FPeriodNumber"
            sSql = sSql & ",b.FBeginBalanceLocal * a.FDC"
            sSql = sSql & ",b.FBeginQty * a.FDC"
            sSql = sSql & ",b.FDebitLocal"
            sSql = sSql & ",b.FCreditLocal"
            sSql = sSql & ",b.FDebitQty"
            sSql = sSql & ",b.FCreditQty"

            sSql = sSql & " FROM " & fn_TBName("T_GL_AccountBalance b")
            sSql = sSql & " ," & fn_TBName("T_BD_AccountView a")
            sSql = sSql & " ," & fn_TBName("T_BD_Period p")
            ' Both branches filter on the same balance type, currency ID and company.
            sSql = sSql & " WHERE b.FPeriodID = p.FID and b.FBalType = 1"
            sSql = sSql & " and b.FCurrencyID = '11111111-1111-1111-1111-111111111111DEB58FDC'"
            sSql = sSql & " and b.FOrgUnitID = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and p.FPeriodYear =" & Me.CurYear & " and p.FPeriodNumber between " & Me.BegPeriod & " and " & Me.EndPeriod
            sSql = sSql & " and b.FAccountID =a.FID"
            sSql = sSql & " order by 1,2"
        Else
            ' Otherwise only the opening amount and quantity are read, for the single start period
            ' whose FID OnMyTranProc stored in sBegPeriod.
            sSql = "select (select FNumber from " & fn_TBName("T_BD_AccountView") & " where FID = b.FAccountID)"
            sSql = sSql & ",b.FBeginBalanceLocal * a.FDC"
            sSql = sSql & ",b.FBeginQty * a.FDC"

            sSql = sSql & " FROM " & fn_TBName("T_GL_AccountBalance b")
            sSql = sSql & " ," & fn_TBName("T_BD_AccountView a")
            sSql = sSql & " WHERE b.FBalType = 1"
            sSql = sSql & " and b.FCurrencyID = '11111111-1111-1111-1111-111111111111DEB58FDC'"
            sSql = sSql & " and b.FOrgUnitID = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and b.FPeriodID  ='" & Me.sBegPeriod & "'"
            sSql = sSql & " and b.FAccountID =a.FID"
            sSql = sSql & " Order By 1"
        End If
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean             '记帐凭证-------------------------------
        OnTranGLVoucher = False
        Dim sSql As String = ""
        ' The first column is an empty string; the rest are booked date, period, voucher type
        ' name, voucher number, attachments, account number, description, debit and credit
        ' amounts, debit and credit quantities, and creator name.
        sSql = "SELECT ''"
        sSql = sSql & ",v.FBookedDate"
        sSql = sSql & ",p.FPeriodNumber "
        sSql = sSql & ",(select FName_L2 from " & fn_TBName("T_BD_VoucherTypes") & " where FID = v.FVoucherTypeID)"
        sSql = sSql & ",v.FNumber"
        sSql = sSql & ",v.FAttachments"
        sSql = sSql & ",(select FNumber from " & fn_TBName("T_BD_AccountView") & " where FID = b.FAccountID)"
        sSql = sSql & ",b.FDescription"

        ' FEntryDC 1 puts the value in the debit column and 0 in the credit column, with 0 in the
        ' other. When an entry has assist records, each record's amount and quantity replace the
        ' entry's, so an entry with two records gives two rows.
        sSql = sSql & ",case when b.FEntryDC=1 then case when f.FID is null then b.FLocalAmount else f.FLocalAmount end else 0 end "
        sSql = sSql & ",case when b.FEntryDC=0 then case when f.FID is null then b.FLocalAmount else f.FLocalAmount end else 0 end "
        sSql = sSql & ",case when b.FEntryDC=1 then case when f.FID is null then b.FQuantity else f.FQuantity end else 0 end"
        sSql = sSql & ",case when b.FEntryDC=0 then case when f.FID is null then b.FQuantity else f.FQuantity end else 0 end"

        sSql = sSql & ",(select FName_L2 from " & fn_TBName("T_PM_User") & " where FID = v.FCreatorID)"
        sSql = sSql & " FROM " & fn_TBName("T_GL_Voucher v")
        sSql = sSql & " inner join " & fn_TBName("T_BD_Period p") & " on v.FPeriodID = p.FID"
        sSql = sSql & " inner join " & fn_TBName("T_GL_VoucherEntry b") & " on v.FID = b.FBillID"
        sSql = sSql & " left join " & fn_TBName("T_GL_VoucherAssistRecord f") & " on b.FID = f.FEntryID"
        sSql = sSql & " left join " & fn_TBName("T_BD_AssistantHG h") & " on f.FAssGrpID = h.FID"
        sSql = sSql & " WHERE v.FCompanyID = '" & Me.m_PK_Corp & "'"
        sSql = sSql & " and p.FTypeID = '" & Me.vAcct.Item(6) & "'"
        sSql = sSql & " and p.FPeriodYear = " & Me.CurYear
        sSql = sSql & " and p.FPeriodNumber between " & Me.BegPeriod & " and " & Me.EndPeriod
        ' Sorting by period, voucher type, number, entry FSeq and assist FSeq keeps each voucher's
        ' lines together and in order.
        sSql = sSql & " order by p.FPeriodNumber,v.FVoucherTypeID,v.FNumber,b.FSeq,f.FSeq"

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSql, Me.TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.TranPgr.Stoped = True Then Exit Function
        Me.TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    Private Sub GetControlUnit(ByVal sUnitID As String, ByRef vUnit As Object)
        ' Collects control unit IDs along a company's parent chain into vUnit, indexed by level
        ' minus one. The first call sizes the array from the starting unit's FLEVEL, and each call
        ' fills its own slot and recurses to FPARENTID until level 1. For a level 3 unit, slot 2
        ' comes from the unit, slot 1 from its parent and slot 0 from the root. Every ID must
        ' exist in T_ORG_Company because Rows(0) is read directly, and the query uses whatever
        ' connection MyP8Client already holds.
        Dim lUnitLev As Long
        Dim sSql As String
        Dim dtUnit As DataTable
        sSql = " select FControlUnitID,FPARENTID,FLEVEL from " & fn_TBName("T_ORG_Company ") & "  where FID='" & sUnitID & "' "
        Me.mFormInfo.MyP8Client.CommandText = sSql
        dtUnit = Me.mFormInfo.MyP8Client.GetDataTable
        lUnitLev = dtUnit.Rows(0).Item(2)
        sUnitID = CommLib.clsComm.xFormat(dtUnit.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

        If vUnit Is Nothing Then ReDim vUnit(lUnitLev - 1)
        If lUnitLev > 1 Then
            vUnit(lUnitLev - 1) = dtUnit.Rows(0).Item(0)
            Call GetControlUnit(sUnitID, vUnit)
        Else
            vUnit(0) = dtUnit.Rows(0).Item(0)
        End If

    End Sub

    Dim iAcctCount As Integer = 0
    Private vUnit
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Tests whether a column exists by selecting it through its own P8Client on m_sConn,
        ' leaving the shared client's connection and command untouched. True means Exec returned
        ' an empty string; on any error the function exits with False.
        On Error GoTo L0
        Dim tmp As New CommLib.P8Client(Me.mFormInfo.eDataBaseType)
        fn_Check = False
        Dim sSql As String = " select " & sField & " from " & sTable
        tmp.ConnectionString = Me.m_sConn
        tmp.CommandText = sSql
        Return tmp.Exec() = ""
L0:
    End Function
End Class
