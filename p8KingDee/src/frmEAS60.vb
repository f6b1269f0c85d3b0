' Lists databases on a server that contain T_ORG_BaseUnit and builds a tree of database, company
' and account-table nodes. It then exports the checked accounts' finance data (periods, auxiliary
' item types, items, accounts, opening balances, vouchers) through mExportClass. Choosing a leaf
' sets vAcct, m_PK_Corp and mDBName, then reloads the year and period choices. An export runs on
' an AsyncHelper worker: GetNode walks the tree, and iniTranPar resets the per-account fields and
' m_sConn before calling OnTranBatch. OnMyTranProc runs the steps in a fixed order, and
' OnTranProjectType must come before the item, account, balance and voucher steps because it fills
' TmpData and iMaxProjectCount.
Imports CommLib
Imports p8Form
Imports SysProg

Public Class frmEAS60
    ''' <summary>
    ''' Settings handed to the base in OnP8Start; its MyP8Client is one shared query client whose
    ''' ConnectionString is repointed before most queries.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the chosen account database. It is rebuilt from mDBName in OnLoadCorp,
    ''' OnLoadYear and iniTranPar, and is read by fn_Check and every export query.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private sCorp As String = ""
    Private m_PK_Corp As String = ""
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Row from OnLoadAcct's query: 0 control unit ID, 1 scheme name, 2 start year, 3 current year,
    ''' 4 start period number, 5 current period number, 6 period type ID, 7 account table ID.
    ''' </summary>
    Private vAcct As System.Data.DataRow
    Dim TranPgr As AsyncHelper
    Dim m_dbArr() As System.Collections.ArrayList = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList

    ''' <summary>
    ''' Number of auxiliary item types kept by OnTranProjectType; it sets how many per-type columns
    ''' the item, account, balance and voucher queries build.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Form-level counter shared by the export steps' For loops that do not declare their own.
    ''' </summary>
    Dim i As Integer

    Dim s As String
    ''' <summary>
    ''' FID of the start period, looked up in OnMyTranProc and matched against FPeriodID in the
    ''' start-period opening-balance query.
    ''' </summary>
    Dim sBegPeriod As String

    ''' <summary>
    ''' After OnTranProjectType, holds the kept types as strings: column 0 FID, 1 number, 2 name, 3
    ''' related table, 4 mapping field, 5 company flag, 6 group ID, 7 group table, 9 multilevel
    ''' flag.
    ''' </summary>
    Dim TmpData As DataTable

    Dim sql As String = ""

    Dim iAcctCount As Integer = 0

    Dim vUnit As Object

    ''' <summary>
    ''' Calls the base first with Nothing, then again with the filled settings: three database
    ''' types, database collection, finance-only export, and SQL Server as the default type.
    ''' </summary>
    Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        '定义数据库类型
        With mFormInfo
            '数据库类型
            Dim TmpInt(2) As Integer
            TmpInt(0) = DBExpand.eDataBaseType.eDB_DB2
            TmpInt(1) = DBExpand.eDataBaseType.eDB_SQLServer
            TmpInt(2) = DBExpand.eDataBaseType.eDB_Oracle
            .IntArrDataBaseType = TmpInt
            .eCollectType = clsComm.eCollectType.DataBase
            '定义导出数据项类型
            Dim tmpIntArrExportInfo(0) As Integer
            tmpIntArrExportInfo(0) = clsComm.eExportInfo.iExportInfo_Fin
            .IntArrExportInfo = tmpIntArrExportInfo
            ' With the SQL Server default, fn_TBName adds no database prefix to table names.
            .eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

        End With

        MyBase.OnP8Start(mFormInfo)

    End Sub

    '功能：自动搜索数据库和帐套,返回是否成功
    '完成了就返回true不然返回false
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' No search is done here; an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    '功能：初始化树型结构,加载数据源数据
    Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any runtime error jumps to L1, which does nothing, so the tree keeps only the nodes
        ' added so far and the first account is not selected.
        On Error GoTo L1
        Dim sSQL As String

        TVItems.Nodes.Clear()

        ' The first element is a table of database names. The list is empty only when OnLoadDB
        ' failed, which ends the load here.
        Dim arr As ArrayList = OnLoadDB()
        If arr.Count = 0 Then
            Exit Sub
        End If

        Dim tbdb As DataTable = CType(arr(0), DataTable)
        If tbdb.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim NodeDB As System.Windows.Forms.TreeNode
        Dim NodeCorp As System.Windows.Forms.TreeNode
        Dim NodeAcct As System.Windows.Forms.TreeNode
        Dim tbCorp, tbAcct As DataTable

        Dim i, j, k As Integer
        For i = 0 To tbdb.Rows.Count - 1 Step 1
            NodeDB = New System.Windows.Forms.TreeNode
            NodeDB.Text = CType(tbdb.Rows(i).Item(0), String)
            NodeDB.Tag = tbdb.Rows(i).Item(0)
            Me.TVItems.Nodes.Add(NodeDB)

            ' OnLoadCorp builds its connection from mDBName, so this must be set before the call;
            ' after the loop it holds the last database.
            mDBName = CType(tbdb.Rows(i).Item(0), String)

            '获取数据库帐套
            tbCorp = OnLoadCorp()
            If IsNothing(tbCorp) OrElse tbCorp.Rows.Count = 0 Then
                Continue For
            End If

            For j = 0 To tbCorp.Rows.Count - 1 Step 1
                NodeCorp = New System.Windows.Forms.TreeNode
                NodeCorp.Text = CStr(tbCorp.Rows(j).Item(1))
                NodeCorp.Tag = tbCorp.Rows(j).Item(0)
                NodeDB.Nodes.Add(NodeCorp)

                ' OnLoadAcct filters on m_PK_Corp, so it is set from each company row before that
                ' call.
                m_PK_Corp = CType(tbCorp.Rows(j).Item(0), String)

                '获取公司帐套
                tbAcct = OnLoadAcct()
                ' Jumps to the Next of the company loop, leaving this company node with no
                ' children.
                If IsNothing(tbAcct) OrElse tbAcct.Rows.Count = 0 Then
                    GoTo L2
                End If

                tbAcct.TableName = "AcctData"

                For k = 0 To tbAcct.Rows.Count - 1
                    NodeAcct = New System.Windows.Forms.TreeNode
                    NodeAcct.Text = CStr(tbAcct.Rows(k).Item(1))
                    ' The whole row is stored, and a DataRow Tag is what OnLoadTreeItem,
                    ' GetTranTable and GetNode use to recognise an account leaf; database and
                    ' company nodes carry string tags.
                    NodeAcct.Tag = tbAcct.Rows(k)

                    NodeCorp.Nodes.Add(NodeAcct)
                Next
L2:
            Next
L3:
        Next
L4:
        iCompanyLevel = 1
        OnSelectFristAcct(Me.TVItems)

        Exit Sub
L1:

    End Sub

    '功能：树型结构单一节点选择事件
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only account leaves react. Company name and FID come from the parent node and the
        ' database name from the grandparent. These must be set before OnLoadYear, which rebuilds
        ' m_sConn; OnLoadPeriod then uses that connection.
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, DataRow)

            sCorp = e.Parent.Text
            m_PK_Corp = CStr(e.Parent.Tag)


            mDBName = e.Parent.Parent.Text

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    '功能；加载帐套数据库信息，返回gltable,cwtable,lasttable各数据库版本
    Private Function OnLoadDB() As ArrayList
        ' Any error shows a message and returns the empty list assigned below, so OnLoadTree
        ' stops.
        On Error GoTo L0
        Dim arr As New ArrayList
        ' Setting the return value first makes the Exit Function in the handler return an empty
        ' list rather than Nothing.
        OnLoadDB = arr
        Dim sConn As String
        Dim sql As String

        ' bolConWithServer chooses between the server combo and the IP, instance and port fields;
        ' both connect to the master database.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                            "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                            "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        '自动查找符合版本的数据库
        arr = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "T_ORG_BaseUnit")

        ' Only warns; the empty table is still returned and OnLoadTree exits on its zero row
        ' count.
        If arr(0).Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return arr
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Private Function OnLoadCorp() As DataTable
        '1.获取所有该版本的数据库名
        On Error GoTo L0

        ' Returns FID and name of company units that are neither union-only nor assistant orgs,
        ' ordered by number, or Nothing when mDBName is empty, no rows match or an error occurs.
        Dim tb As DataTable = Nothing
        Dim sql As String
        sql = ""

        ' Every early exit below returns this Nothing value.
        OnLoadCorp = tb
        If mDBName = "" Then
            Exit Function
        End If

        '打开帐套数据库
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                        mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                        mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        ' Connection string and database name, joined with "||", kept in the base member
        ' m_GetTableConn.
        m_GetTableConn = m_sConn & "||" & mDBName

        sql = "SELECT FID"
        sql += ",FName_L2"
        sql += " from " & fn_TBName("T_ORG_Company", "")
        sql += " where FIsCompanyOrgUnit =1"
        sql += " and FIsOnlyUnion = 0"
        sql += " and FIsAssistantOrg =0"
        sql += " order by FNumber "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        tb = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            Exit Function
        End If

        Return tb
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Callers often pass the alias inside sTableName, as in "T_BD_Period b"; on DB2 or Oracle with
    ''' mDBName "db1" that becomes "db1.T_BD_Period b".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, _
            Optional ByVal sAliasName As String = "") As String

        fn_TBName = ""

        ' DB2 and Oracle need the database prefix; SQL Server relies on the connection's
        ' database. For example, mDBName "db1" turns "T_BD_Period" into "db1.T_BD_Period", and
        ' alias "a" appends " a".
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Or mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If

    End Function

    '获取公司帐套版本号
    Function OnLoadAcct() As DataTable

        ' Returns this company's account row(s), or Nothing when m_PK_Corp is empty, nothing
        ' matches or an error occurs.
        On Error GoTo L0
        Dim tb As DataTable = Nothing
        Dim sql As String

        OnLoadAcct = tb
        If m_PK_Corp = "" Then
            Exit Function
        End If


        sql = "SELECT o.FControlUnitID"
        ' Scheme name is the company's own scheme when FAccountSchemeID is set, otherwise the
        ' scheme flagged FIsMaster.
        sql += ",case when not (o.FAccountSchemeID is null or o.FAccountSchemeID='')  "
        sql += " then (select FName_L2 from " & fn_TBName("T_BKS_AcountScheme", "") & " where FID = o.FAccountSchemeID) "
        sql += " else (select FName_L2 from " & fn_TBName("T_BKS_AcountScheme", "") & " where FIsMaster=1) "
        sql += " end"
        sql += ",b.FPeriodYear"
        sql += ",e.FPeriodYear"
        sql += ",b.FPeriodNumber"
        sql += ",e.FPeriodNumber"
        sql += ",o.FAccountPeriodID"
        sql += ",o.FAccountTableID"
        sql += " from " & fn_TBName("T_ORG_Company o", "")
        sql += " , " & fn_TBName("T_BD_SYSTEMSTATUSCTROL c", "")
        sql += " , " & fn_TBName("T_BD_Period b", "")
        sql += " , " & fn_TBName("T_BD_Period e", "")
        sql += " where o.FID = '" & m_PK_Corp & "'"
        ' Joins the company's started status-control rows (status FName 6) to its start period b
        ' and current period e, which give vAcct columns 2 to 5.
        sql += " and c.FSystemStatusID in (select FID from " & fn_TBName("T_BD_SYSTEMSTATUS", "") & " where FName=6)"
        sql += " and c.FCompanyID='" & m_PK_Corp & "'"
        sql += " and c.FIsStart=1"
        sql += " and b.FID = c.FStartPeriodID"
        sql += " and e.FID = c.FCurrentPeriodID"
        sql += " order by o.FIsAssistantOrg,o.FID"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tb = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            ' OnLoadAcct still holds Nothing here, so an empty result returns Nothing.
            Return OnLoadAcct
        End If

        Return tb
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    '功能：加载年度,输入起始期间起始年度和截止年度,返回OK
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is reset with 0,0 first. If no year is found, it is called again with 0,0
        ' because the two locals keep their defaults.
        Dim TmpStartYear As Integer
        Dim TmpEndYear As Integer
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)

        Dim sql As String
        Dim tb As DataTable = Nothing

        ' Column 7 is the account table ID, later used to filter accounts in OnTranAccount.
        m_PK_Acct = vAcct(7)
        sCompanyName = sCorp   '获取公司名称


        sql = "SELECT distinct FPeriodYear "
        sql += " from " & fn_TBName("T_BD_Period", "")
        sql += " where FTypeID = '" & vAcct(6) & "'"
        ' Years are limited to the start-to-current range, e.g. start 2019 and current 2021 give
        ' 2019, 2020 and 2021 when those periods exist.
        sql += " and FPeriodYear between " & vAcct(2) & " and " & vAcct(3)

        sql += " order by 1"

        ' m_sConn is rebuilt here for the chosen node, and OnLoadPeriod and the export queries
        ' reuse it.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                    mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                    mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tb = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            TmpStartYear = CInt(tb.Rows(0).Item(0))
            TmpEndYear = CInt(tb.Rows(tb.Rows.Count - 1).Item(0))
        End If

        Call MyBase.OnLoadYear(TmpStartYear, TmpEndYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Returns {period count, first period number} for a year, or {12, 1} when no period is found
    ''' or an error occurs.
    ''' </summary>
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        On Error GoTo L0
        Dim iEndPeriod As Integer
        Dim iBegPeriod As Integer
        Dim arr As New ArrayList
        Dim arrnull As ArrayList
        Dim sql As String
        Dim tb As DataTable = Nothing
        Dim arrTmp As New ArrayList

        arr.Add(12)
        arr.Add(1)
        arrnull = arr

        sql = "SELECT FPeriodNumber "
        sql += " from " & fn_TBName("T_BD_Period", "")
        sql += " where FTypeID = '" & vAcct(6) & "'"
        sql += " and FPeriodYear = " & TmpYear

        ' In the start year, periods before the start period are dropped, and in the current year
        ' periods after the current one. E.g. start period 3 of a 12-period year gives {10, 3};
        ' current period 5 gives {5, 1}.
        If TmpYear = vAcct(2) Then
            sql += " and FPeriodNumber >= " & vAcct(4)
        End If

        If TmpYear = vAcct(3) Then
            sql += " and FPeriodNumber <= " & vAcct(5)
        End If

        sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tb = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Return arrnull
        End If

        ' The first element is the row count, not the highest period number; the two match only
        ' when the list starts at 1.
        iEndPeriod = tb.Rows.Count
        iBegPeriod = CInt(tb.Rows(0).Item(0))

        arr.Clear()
        arr.Add(iEndPeriod)
        arr.Add(iBegPeriod)

        Return arr
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return arrnull
    End Function

    '功能：加载期间,输入起始期间数字和截止期间数字,返回OK
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Same filtering as OnGetPeriodCount, for the base's iBegYear. The base gets the list of
        ' period numbers, or Nothing when none are found.
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)
        Dim sql As String
        Dim tb As DataTable = Nothing
        Dim arr As New ArrayList

        sql = "SELECT FPeriodNumber "
        sql += " from " & fn_TBName("T_BD_Period", "")
        sql += " where FTypeID = '" & vAcct(6) & "'"
        sql += " and FPeriodYear = " & mFormInfo.iBegYear

        If mFormInfo.iBegYear = vAcct(2) Then
            sql += " and FPeriodNumber >= " & vAcct(4)
        End If

        If mFormInfo.iBegYear = vAcct(3) Then
            sql += " and FPeriodNumber <= " & vAcct(5)
        End If

        sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tb = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            arr = Nothing
        Else
            For i As Integer = 0 To tb.Rows.Count - 1
                arr.Add(tb.Rows(i).Item(0))
            Next
        End If

        Call MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Recursive walk that takes the TreeView first and then TreeNodes, both through late binding
    ''' on Nodes. It adds the database name of each checked account leaf, once per leaf, so a
    ''' database with two checked accounts appears twice.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(System.Data.DataRow) Then
                TmpdbArr.Add(n.Parent.Parent.Text)
            Else
                Call GetTranTable(n, TmpdbArr)
            End If
        Next
    End Function

    '功能：重载上传数据
    '需要重载一下
    Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        ' The passed dbname list is not used; the base gets the databases collected from the
        ' checked leaves instead.
        Dim TmpdbArr As New ArrayList
        Call GetTranTable(Me.TVItems, TmpdbArr)

        Call MyBase.OnTranTableProc(TmpdbArr, v)

    End Sub

    ''' <summary>
    ''' Same walk as GetTranTable, but each checked account leaf is exported in turn through
    ''' iniTranPar, in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(n)
            Else
                Call GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repoints all per-account state at this leaf, like OnLoadTreeItem, but sets sCompanyName
    ''' directly and does not reload years or periods.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        m_PK_Acct = vAcct.Item(7)
        m_PK_Corp = CStr(e.Parent.Tag)

        mDBName = e.Parent.Parent.Text

        sCompanyName = e.Parent.Text


        ' m_sConn must match this leaf's database before OnTranBatch, because every export query
        ' reads it.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                        mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                            mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        Call OnTranBatch()

    End Function

    ''' <summary>
    ''' Returns at once with the default False. Results are reported in CompleteProc once the worker
    ''' ends.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iDB)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        ' Shared through mFormInfo so other code holding the settings can report progress on the
        ' same dialog.
        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker. An exception becomes its message in e.Result, and the progress dialog is
    ''' disposed whether or not an error occurs.
    ''' </summary>
    Private Sub WorkProc(ByVal o As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Call GetNode(Me.TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        ' A non-Nothing Result is taken as failure, so OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the file type, converted with Val, is in the base's selected export-file-type
        ' list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overrides Function OnMyTranProc() As Boolean

        ' Runtime errors go to L1, which logs them under sTmpExportPath and leaves the result
        ' False.
        On Error GoTo L1
        Dim OnMyTranProcOK As Boolean = False

        m_dbArr = Nothing

        iAcctCount = 0

        ' Copies the base's year, period range, export path and export items into fields the step
        ' functions read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        sBegDate = ""
        sEndDate = ""
        strDate = ""
        sql = "SELECT FID "
        sql += " from " & fn_TBName("T_BD_Period", "")
        sql += " where FTypeID = '" & vAcct(6) & "'"
        sql += " and FPeriodYear = " & CurYear
        sql += " and FPeriodNumber = " & BegPeriod
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        ' FID of the start period of the chosen year, used by the start-period opening-balance
        ' query.
        sBegPeriod = mFormInfo.MyP8Client.GetValue

        'EAS的数据在本地抽取，这里不需要判断帐套名称
        vUnit = Nothing

        OnMyTranProc = False

        '导出帐套
        TranPgr.SetTipText("正在创建主文件...")


        ' fn_Check probes whether T_BD_AccountTable has an FSeparator column; when it does not,
        ' "." is used as the separator.
        If fn_Check(fn_TBName("T_BD_AccountTable", ""), "FSeparator") Then
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = "select FSeparator from " & fn_TBName("T_BD_AccountTable", "") & " where FID = '" & vAcct(7) & "'"
            s = mFormInfo.MyP8Client.GetValue
        Else
            s = "."
        End If

        ' The period count passed is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3. A
        ' failure returns False before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, _
                            BegPeriod, EndPeriod, s) = False Then
            Exit Function
        End If

        TranPgr.AddStep()



        '期间
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso OnTranPeriod() = False Then
                GoTo L2
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso OnTranProjectType() = False Then
                GoTo L2
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso OnTranProject() = False Then
                GoTo L2
            End If
            '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso OnTranAccount() = False Then
                GoTo L2
            End If
            '初始余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso OnTranGLBal() = False Then
                GoTo L2
            End If

            '凭证
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso OnTranGLVoucher() = False Then
                GoTo L2
            End If

        End If
        OnMyTranProcOK = True
' A failed or stopped step jumps here and skips the remaining steps; the define file is then not
' finished and False is returned.
L2:
        If OnMyTranProcOK = False Then Exit Function
        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()

        OnMyTranProc = True
        Exit Function
' Error path: the message is logged and the function returns its default False.
L1:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Exports number, begin date and end date for every period of the year, not just the chosen
    ''' range. It relies on the shared client still pointing at m_sConn, set in OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        sql = "SELECT FPeriodNumber "
        sql += ",FBeginDate"
        sql += ",FEndDate"
        sql += " from " & fn_TBName("T_BD_Period", "")
        sql += " where FTypeID = '" & vAcct(6) & "'"
        sql += " and FPeriodYear = " & CurYear
        sql += " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sql, TranPgr) = False Then
            Exit Function
        End If

        ' A user stop counts as failure, so OnMyTranProc skips the remaining steps.
        If TranPgr.Stoped = True Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranPeriod = True
    End Function

    '功能：更新科目类别
    Private Function OnTranProjectType() As Boolean
        ' Reads all auxiliary types, keeps those whose related table can be queried, and leaves
        ' them in TmpData with their count in iMaxProjectCount for the later steps.
        Dim sql As String = ""
        OnTranProjectType = False

        sql = "SELECT FID "
        sql += ",FNumber "
        sql += ",FName_L2 "
        sql += ",FRealtionDataObject"
        sql += ",FMappingFieldName"
        sql += ",FIsForCompany"
        sql += ",FGlAsstActTypeGrpID"
        sql += ",FGroupTableName"
        sql += ",FGroupMappingFieldName"
        sql += ",FIsMultilevel"
        sql += " from " & fn_TBName("T_BD_AsstActType", "")
        sql += " Order by FNumber"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        TmpData = mFormInfo.MyP8Client.GetDataTable

        Dim tmpTable As New DataTable
        tmpTable.TableName = "Data"
        tmpTable.Columns.Add("FID")
        tmpTable.Columns.Add("FNumber")
        tmpTable.Columns.Add("FName_L2")
        tmpTable.Columns.Add("FRealtionDataObject")
        tmpTable.Columns.Add("FMappingFieldName")
        tmpTable.Columns.Add("FIsForCompany")
        tmpTable.Columns.Add("FGlAsstActTypeGrpID")
        tmpTable.Columns.Add("FGroupTableName")
        tmpTable.Columns.Add("FGroupMappingFieldName")
        tmpTable.Columns.Add("FIsMultilevel")

        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            GoTo L1
        End If

        Dim iTmpRow As DataRow
        For i As Integer = 0 To TmpData.Rows.Count - 1
            ' fn_Check with field "1" runs "select 1 from <table>", so this keeps a type only when
            ' its related table (column 3) exists and can be read.
            If fn_Check(fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), ""), "1") Then
                iTmpRow = tmpTable.NewRow()
                ' xFormat values are stored as strings, so later steps compare flags such as
                ' columns 5 and 9 after converting them back.
                iTmpRow("FID") = clsComm.xFormat(TmpData.Rows(i).Item(0))
                iTmpRow("FNumber") = clsComm.xFormat(TmpData.Rows(i).Item(1))
                iTmpRow("FName_L2") = clsComm.xFormat(TmpData.Rows(i).Item(2))
                iTmpRow("FRealtionDataObject") = clsComm.xFormat(TmpData.Rows(i).Item(3))
                iTmpRow("FMappingFieldName") = clsComm.xFormat(TmpData.Rows(i).Item(4))
                iTmpRow("FIsForCompany") = clsComm.xFormat(TmpData.Rows(i).Item(5))
                iTmpRow("FGlAsstActTypeGrpID") = clsComm.xFormat(TmpData.Rows(i).Item(6))
                iTmpRow("FGroupTableName") = clsComm.xFormat(TmpData.Rows(i).Item(7))
                iTmpRow("FGroupMappingFieldName") = clsComm.xFormat(TmpData.Rows(i).Item(8))
                iTmpRow("FIsMultilevel") = clsComm.xFormat(TmpData.Rows(i).Item(9))
                tmpTable.Rows.Add(iTmpRow)
            End If
        Next

L1:
        ' When no type passes the check, iMaxProjectCount is 0 and TmpData is the empty table.
        If Not (IsNothing(tmpTable) OrElse tmpTable.Rows.Count = 0) Then
            iMaxProjectCount = tmpTable.Rows.Count

            TmpData = tmpTable
        Else
            iMaxProjectCount = 0
            TmpData = tmpTable
        End If

        ' The exported type list is not filtered, so it can include types that the check above
        ' dropped from TmpData.
        sql = "SELECT FNumber "
        sql += ",FName_L2"
        sql += " from " & fn_TBName("T_BD_AsstActType", "")
        sql += " Order by 1 "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr) = False Then
            GoTo L2
        End If

        If TranPgr.Stoped = True Then
            GoTo L2
        End If

        TranPgr.AddStep()

        OnTranProjectType = True
        Exit Function

L2:
    End Function

    '功能：更新项目
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False

        ' With no kept types, an empty item file is written and the step still counts as done.
        If iMaxProjectCount = 0 Then
            If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, TranPgr) = False Then GoTo L2
            TranPgr.AddStep()
            OnTranProject = True
            Exit Function
        End If

        sql = ""
        ' Builds one SELECT per type, joined with UNION, which removes duplicate rows. E.g. two
        ' types give "select '<num1>',... from <table1> a where 1=1 union select '<num2>',...".
        For i = 0 To iMaxProjectCount - 1
            If i <> 0 Then
                sql += vbCrLf & " union " & vbCrLf
            End If
            sql += "select '" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(1))) & "'"
            ' Types with a group ID export FLongNumber as the item code; others export FNumber.
            sql += "," & IIf(CStr(clsComm.xFormat(TmpData.Rows(i).Item(6))) = "", "FNumber", "FLongNumber")
            sql += ",FName_L2"
            ' Parent code, level and leaf flag are read only for multilevel types without a group
            ' table whose table has fIsLeaf; otherwise every item is exported flat as NULL, 1, 1.
            If clsComm.xFormat(TmpData.Rows(i).Item(7)) = "" _
                        And clsComm.xFormat(TmpData.Rows(i).Item(9), clsComm.iDataFormat.iInteger) = 1 _
                        And fn_Check(fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), ""), "fIsLeaf") Then
                sql += ",(select " & IIf(CStr(clsComm.xFormat(TmpData.Rows(i).Item(6))) = "", "FNumber", "FLongNumber") & " from " & fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), "") & " where FID = a.fParentID)"
                sql += ",fLevel"
                sql += ",fIsLeaf"
            Else
                sql += ",NULL"
                sql += ",1"
                sql += ",1"
            End If

            sql += " from " & fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), "a")
            sql += " where 1=1"
            ' Company-level types keep items of this company, or control-unit items with no
            ' company, when the table has FCompanyID; otherwise they filter FControlUnitID on the
            ' company FID.
            If clsComm.xFormat(TmpData.Rows(i).Item(5), clsComm.iDataFormat.iInteger) = 1 Then
                If fn_Check(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), "FCompanyID") = True Then
                    sql += " and (FCompanyID = '" & m_PK_Corp & "' or (FControlUnitID = '" & vAcct(0) & "'and (FCompanyID is null or FCompanyID='')))"
                Else
                    sql += " and FControlUnitID = '" & m_PK_Corp & "'"
                End If
            End If

            If clsComm.xFormat(TmpData.Rows(i).Item(6)) <> "" Then
                sql += " and FGroupID='" & clsComm.xFormat(TmpData.Rows(i).Item(6)) & "'"
            End If
        Next
        ' Ordered by type number, then item code.
        sql += " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr) = False Then
            GoTo L2
        End If

        If TranPgr.Stoped = True Then
            GoTo L2
        End If

        TranPgr.AddStep()

        OnTranProject = True
        Exit Function
L2:
    End Function

    '功能：更新科目
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        Dim sSQLtmp As String = ""

        OnTranAccount = False
        ' Columns: code, name, first character of the account type number, and FDC, followed by
        ' the auxiliary columns built below.
        sql = "SELECT a.FNumber"
        sql += ",a.FName_L2"
        sql += ",(select " & CommLib.DBExpand.xSQL_SubString(mFormInfo.eDataBaseType, "FNumber", 1, 1) & " from " & fn_TBName("T_BD_AccountType", "") & " where FID = a.FAccountTypeID)"
        sql += ",a.FDC"

        ' When the group-detail table exists, each type column holds the type number if the
        ' account's auxiliary group includes that type, else NULL, after the FCount column.
        If fn_Check(fn_TBName("T_BD_AsstActGroupDetail", ""), "1") Then
            sql += ",(select FCount from " & fn_TBName("T_BD_AsstAccount", "") & " where FID =a.FCAA)"
            For i = 0 To iMaxProjectCount - 1
                sql += ",(select '" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(1))) & "'"
                sql += " from " & fn_TBName("T_BD_AsstActGroupDetail", "")
                sql += " where FAsstAccountID = a.FCAA"
                sql += " and FAsstActTypeID ='" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(0))) & "'"
                sql += ")"
            Next

        Else
            ' Without it, the count is the number of type names found with charindex inside the
            ' auxiliary account's name, and each type column holds the type number or ''.
            sql += ","
            For i = 0 To iMaxProjectCount - 1
                If i = 0 Then
                    sql += "(CASE WHEN charindex ('" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(2))) & "',(select FNAME_L2 from " & fn_TBName("T_BD_AsstAccount", "") & " where FID =a.FCAA) ,0)>0 then 1 else 0 end)"
                Else
                    sql += "+(CASE WHEN charindex ('" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(2))) & "',(select FNAME_L2 from " & fn_TBName("T_BD_AsstAccount", "") & " where FID =a.FCAA) ,0)>0 then 1 else 0 end)"
                End If
            Next
            For i = 0 To iMaxProjectCount - 1
                sql += ",(CASE WHEN charindex ('" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(2))) & "',(select FNAME_L2 from " & fn_TBName("T_BD_AsstAccount", "") & " where FID =a.FCAA) ,0)>0 then '" & CStr(clsComm.xFormat(TmpData.Rows(i).Item(1))) & "' else '' end)"
            Next
        End If

        sql += " from " & fn_TBName("T_BD_AccountView a", "")
        ' Same company rule as items: this company's accounts, or the control unit's accounts with
        ' no company.
        sql += " where (FCompanyID = '" & m_PK_Corp & "' or (FControlUnitID = '" & vAcct(0) & "'and (FCompanyID is null or FCompanyID='')))"
        sql += " and FAccountTableID ='" & m_PK_Acct & "'"
        '科目类别是科目体系,EAS自带嗨,要再过滤掉.
        sql += " and faccounttypeid<>'GjqiI31SS4SECxrorZO1pZ2o7Ls='"
        sql += " Order by 1"

        'eas是现有十个核算项目的,先取名称后直接用序号取.
        For i = 1 To iMaxProjectCount
            sql += "," & CStr(i + 1)
        Next
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) = False Then
            GoTo L2
        End If

        If TranPgr.Stoped = True Then
            GoTo L2
        End If

        TranPgr.AddStep()

        OnTranAccount = True
        Exit Function
L2:
    End Function

    '功能：更新初始余额
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False

        ' OnIsZZGLBal chooses between per-period balances for the chosen range and start-period
        ' balances split by auxiliary items.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            sql = "select (select FNumber from " & fn_TBName("T_BD_AccountView", "") & " where FID = b.FAccountID)"
            sql += ",p.FPeriodNumber"
            ' Opening balance and quantity are multiplied by the account's FDC value; the debit
            ' and credit totals are exported as stored.
            sql += ",b.FBeginBalanceLocal * a.FDC"
            sql += ",b.FBeginQty * a.FDC"
            sql += ",b.FDebitLocal"
            sql += ",b.FCreditLocal"
            sql += ",b.FDebitQty"
            sql += ",b.FCreditQty"
            sql += " FROM " & fn_TBName("T_GL_AccountBalance b", "")
            sql += " ," & fn_TBName("T_BD_AccountView a", "")
            sql += " ," & fn_TBName("T_BD_Period p", "")
            sql += " WHERE b.FPeriodID = p.FID and b.FBalType = 1"
            '目前不考虑多币种
            sql += " and b.FCurrencyID = '11111111-1111-1111-1111-111111111111DEB58FDC'"
            sql += " and b.FOrgUnitID = '" & m_PK_Corp & "'"
            sql += " and p.FPeriodYear =" & CStr(CurYear) & " and p.FPeriodNumber between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
            sql += " and b.FAccountID =a.FID"
            sql += " order by 1,2"
        Else
            ' Account-level rows carry NULL in each type column so that both UNION ALL halves have
            ' 1 + n + 2 columns.
            sql = "select (select FNumber from " & fn_TBName("T_BD_AccountView", "") & " where FID = b.FAccountID)"
            For i = 1 To iMaxProjectCount
                sql += ",NULL"
            Next
            sql += ",b.FBeginBalanceLocal * a.FDC"
            sql += ",b.FBeginQty * a.FDC"
            sql += " FROM " & fn_TBName("T_GL_AccountBalance b", "")
            sql += " ," & fn_TBName("T_BD_AccountView a", "")
            sql += " WHERE b.FBalType = 1"
            '目前不考虑多币种
            sql += " and b.FCurrencyID = '11111111-1111-1111-1111-111111111111DEB58FDC'"
            sql += " and b.FOrgUnitID = '" & m_PK_Corp & "'"
            sql += " and b.FPeriodID  ='" & sBegPeriod & "'"
            sql += " and b.FAccountID =a.FID"

            sql += vbCrLf & " union all" & vbCrLf    '多取辅助帐的
            ' Auxiliary rows look up each type's item code in the type's related table, through
            ' the T_BD_AssistantHG field named in TmpData column 4.
            sql += " select (select FNumber from " & fn_TBName("T_BD_AccountView", "") & " where FID = b.FAccountID)"
            For i = 0 To iMaxProjectCount - 1
                sql += ",(select " & IIf(CStr(clsComm.xFormat(TmpData.Rows(i).Item(6))) = "", "FNumber", "FLongNumber") & " from " & fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), "") & " where FID = h." & CStr(clsComm.xFormat(TmpData.Rows(i).Item(4))) & ")"
            Next
            sql += ",b.FBeginBalanceLocal * a.FDC"
            sql += ",b.FBeginQty * a.FDC"
            sql += " FROM " & fn_TBName("T_GL_AssistBalance b", "")
            sql += " ," & fn_TBName("T_BD_AccountView a", "")
            sql += " ," & fn_TBName("T_BD_AssistantHG h", "")
            sql += " WHERE b.FBalType = 1"
            '目前不考虑多币种
            sql += " and b.FCurrencyID = '11111111-1111-1111-1111-111111111111DEB58FDC'"
            sql += " and b.FOrgUnitID = '" & m_PK_Corp & "'"
            sql += " and b.FPeriodID  ='" & sBegPeriod & "'"
            sql += " and b.FAccountID =a.FID"
            sql += " and h.FID=b.FAssistGrpID"
            ' With two types the sort becomes "Order By 1,2,3", which is the account code followed
            ' by both type columns.
            sql += " Order By 1"
            For i = 1 To iMaxProjectCount
                sql += "," & CStr(i + 1)
            Next

        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) = False Then
            GoTo L2
        End If

        If TranPgr.Stoped = True Then
            GoTo L2
        End If

        TranPgr.AddStep()

        OnTranGLBal = True
        Exit Function
L2:
    End Function

    '功能：更新凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False

        ' Row layout: blank, booked date, period, voucher type name, number, attachments, account
        ' code, n type codes, description, debit amount, credit amount, debit quantity, credit
        ' quantity, creator name.
        sql = "SELECT ''"
        sql += ",v.FBookedDate"
        sql += ",p.FPeriodNumber "
        sql += ",(select FName_L2 from " & fn_TBName("T_BD_VoucherTypes", "") & " where FID = v.FVoucherTypeID)"
        sql += ",v.FNumber"
        sql += ",v.FAttachments"
        sql += ",(select FNumber from " & fn_TBName("T_BD_AccountView", "") & " where FID = b.FAccountID)"

        For i = 0 To iMaxProjectCount - 1
            sql += ",(select " & IIf(CStr(clsComm.xFormat(TmpData.Rows(i).Item(6))) = "", "FNumber", "FLongNumber") & " from " & fn_TBName(CStr(clsComm.xFormat(TmpData.Rows(i).Item(3))), "") & " where FID = h." & CStr(clsComm.xFormat(TmpData.Rows(i).Item(4))) & ")"
        Next

        sql += ",b.FDescription"
        ' An entry with auxiliary records yields one row per record using that record's amount.
        ' E.g. a debit of 100 split 60/40 gives two rows, 60 and 40, in the debit column, while
        ' FEntryDC 0 fills the credit columns instead.
        sql += ",case when b.FEntryDC=1 then case when f.FID is null then b.FLocalAmount else f.FLocalAmount end else 0 end "
        sql += ",case when b.FEntryDC=0 then case when f.FID is null then b.FLocalAmount else f.FLocalAmount end else 0 end "
        sql += ",case when b.FEntryDC=1 then case when f.FID is null then b.FQuantity else f.FQuantity end else 0 end"
        sql += ",case when b.FEntryDC=0 then case when f.FID is null then b.FQuantity else f.FQuantity end else 0 end"
        sql += ",(select FName_L2 from " & fn_TBName("T_PM_User", "") & " where FID = v.FCreatorID)"
        sql += " FROM " & fn_TBName("T_GL_Voucher v", "")
        sql += " inner join " & fn_TBName("T_BD_Period p", "") & " on v.FPeriodID = p.FID"
        sql += " inner join " & fn_TBName("T_GL_VoucherEntry b", "") & " on v.FID = b.FBillID"
        ' Left joins keep entries without auxiliary records; their type columns come out NULL and
        ' the entry's own amounts are used.
        sql += " left join " & fn_TBName("T_GL_VoucherAssistRecord f", "") & " on b.FID = f.FEntryID"
        sql += " left join " & fn_TBName("T_BD_AssistantHG h", "") & " on f.FAssGrpID = h.FID"
        sql += " WHERE v.FCompanyID = '" & m_PK_Corp & "'"
        sql += " and p.FTypeID = '" & vAcct(6) & "'"
        sql += " and p.FPeriodYear = " & CStr(CurYear)
        sql += " and p.FPeriodNumber between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
        ' Ordered so that a voucher's entries and their auxiliary records stay together and in
        ' sequence.
        sql += " order by p.FPeriodNumber,v.FVoucherTypeID,v.FNumber,b.FSeq,f.FSeq"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, , iMaxProjectCount) = False Then
            GoTo L2
        End If

        If TranPgr.Stoped = True Then
            GoTo L2
        End If

        TranPgr.AddStep()

        OnTranGLVoucher = True
        Exit Function
L2:
    End Function

    '功能：获取某个公司节点代码,如果没有就按层级往上找
    '返回公司级节点代码
    Private Sub GetControlUnit(ByVal sUnitID As String, ByRef vUnit As Object)
        ' Uses whatever connection string the shared client already holds. It matches sUnitID as
        ' FID first, then as FControlUnitID.
        Dim iLevelNum As Long
        Dim sSQL As String

        sSQL = " select DISTINCT FControlUnitID,FPARENTID,FLEVEL from " & fn_TBName("T_ORG_Company ", "") & "  where FID='" & sUnitID & "' "

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim temp As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(temp) OrElse temp.Rows.Count = 0 Then
            sSQL = " select DISTINCT FControlUnitID,FPARENTID,FLEVEL from " & fn_TBName("T_ORG_Company ", "") & "  where FControlUnitID='" & sUnitID & "' "
            mFormInfo.MyP8Client.CommandText = sSQL
            temp = mFormInfo.MyP8Client.GetDataTable
        End If

        If temp.Rows.Count > 0 Then
            iLevelNum = temp.Rows(0).Item(2)
            sUnitID = CStr(clsComm.xFormat(temp.Rows(0).Item(1)))

            ' A unit above level 1 with exactly one row stores its control unit in a one-slot
            ' array and stops. E.g. level 3 gives vUnit(0) only, with no walk to the parent.
            If iLevelNum > 1 And temp.Rows.Count = 1 Then
                If vUnit Is Nothing Then
                    vUnit = New Object(0) {}
                End If
                vUnit(0) = temp.Rows(0).Item(0)
            Else
                ' Otherwise the array is sized to the level and filled at index level - 1, then
                ' the call recurses with FPARENTID until level 1 fills index 0.
                If vUnit Is Nothing Then
                    vUnit = New Object(iLevelNum - 1) {}
                End If
                If iLevelNum > 1 Then
                    vUnit(iLevelNum - 1) = temp.Rows(0).Item(0)
                    Call GetControlUnit(sUnitID, vUnit)
                Else
                    vUnit(0) = temp.Rows(0).Item(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Probe used for table and column existence: True only when running "select &lt;field&gt; from
    ''' &lt;table&gt;" on m_sConn makes Exec return an empty string; any error gives False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo L0
        ' A separate client leaves the shared MyP8Client's connection and command untouched.
        Dim client As New CommLib.P8Client(mFormInfo.eDataBaseType)
        fn_Check = False

        Dim sSql As String = " select " & sField & " from " & sTable
        client.ConnectionString = m_sConn
        client.CommandText = sSql
        Return client.Exec = ""
L0:
        Exit Function
    End Function
End Class
