' Finds account-set databases on a SQL Server instance, lists them in a tree, and exports
' calendar, project, account, balance and voucher data from each checked one through mExportClass.
' OnLoadTree calls OnLoadAcctMore, which uses a master connection to list the databases and keep
' those holding user tables named DBAC..., and each tree node carries its row as Tag. Choosing a
' node builds m_sConn for that database and reloads years and periods from TacCalendar. OnTranProc
' walks the checked nodes, and iniTranPar repoints the shared connection and name fields before
' calling OnTranBatch, so the accounts are handled one after another. OnMyTranProc writes the
' define file and then each selected export in a fixed order, stopping at the first failure.
Option Explicit On

Imports CommLib
Imports CommLib.DBExpand
Public Class frmJZLSQLserver
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings object handed to the base form in OnP8Start. Its MyP8Client runs every query in
    ''' this form, and its ConnectionString is reassigned before each group of queries, so the last
    ''' assignment decides which database is read.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag, built in OnLoadAcctMore; column 2 is the Database column,
    ''' which becomes mDBName.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Created in OnTranProc. Every export method reads xStoped and calls xAddStep on it, so those
    ''' methods need OnTranProc to have run first.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod take the shared values at construction. OnMyTranProc copies
    ''' them again before an export, and OnLoadPeriod also sets CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear '年度
    Private BegPeriod As Integer = iBegPeriod '期间
    Private EndPeriod As Integer = iEndPeriod '期间
    ''' <summary>
    ''' OnLoadTree overwrites this with mFormInfo.eDataBaseType. It is written into the DBType
    ''' column of each account row and passed to xSQL_IsNull by N2Z.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer '数据库类型
    Private iExportInfo As ArrayList = mArrExportInfo  '导出信息
    Private iMaxProjectCount As Integer   '导包含往来核算 个人核算 部门核算 共计3个
    Private vItem As DataTable         '科目信息
    Private sItemValue As String     '编码方式
    ''' <summary>
    ''' Connection string for the currently chosen account database, built in OnLoadTreeItem and
    ''' iniTranPar. OnLoadYear and OnLoadPeriod read it, so a node must be chosen before they return
    ''' data.
    ''' </summary>
    Private m_sConn As String
    Private mDBName As String = ""

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base start runs first with Nothing, and again after mFormInfo is filled. The settings
    ''' limit this form to out-of-library collection, the financial export and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase '库外
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Lists the subkeys of HKLM\Software and returns a list holding at most one Hashtable with
    ''' keys sName and sPara, where sPara stays empty. If no subkey matches, the list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim p8Info As New Hashtable()
        Dim arrResult As New ArrayList()
        Dim sPara As String = ""
        Dim sName As String = ""

        Dim sKeys() As String = New String() {}


        '***************************************
        sKeys = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software", "")

        Dim iIndex As Integer
        If sKeys.Length > 0 Then
            For iIndex = 0 To sKeys.Length - 1
                sName = sKeys(iIndex)
                ' Any subkey of HKLM\Software starting with 棕榈 counts as an installation. The
                ' fixed display name is reported instead of the key name, once however many match.
                If sName Like "棕榈*" Then
                    sName = "金棕榈财务管理系统2000(网络版b)"
                    p8Info.Add("sName", sName)
                    p8Info.Add("sPara", sPara)
                    arrResult.Add(p8Info)
                    Exit For
                End If
            Next
        End If
        Return arrResult
    End Function

    ''' <summary>
    ''' Returns False before anything else runs, so automatic search never reports a find.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Return False
Err:
    End Function


    ''' <summary>
    ''' Runs two queries over a master connection. The first lists candidate database names. The
    ''' second checks each of them for DBAC user tables. Matches come back as a table with columns
    ''' ZtBh, ZtName, Database, ServerName, DBType and DispName, which OnLoadTree reads by position.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo errHandle
        Dim AccttmpTab As DataTable = Nothing
        Dim vAccttmpTab As DataTable = Nothing
        ' retTab is set while AccttmpTab is still Nothing, and the later reassignment at the
        ' second query does not change it. Every early return and the error path therefore return
        ' Nothing.
        Dim retTab As DataTable = AccttmpTab
        Dim acctData As DataTable
        Dim sConn As String
        Dim sSQL As String
        '****************************************************
        '创建帐套的连接字符串
        '****************************************************
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                    "master", cobServer.Text, "", "", _
                    txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                    "master", txtIP.Text, txtInstance.Text, txtPort.Text, _
                    txtUID.Text, txtPWD.Text, "", "", "")
        End If
        '****************************************************
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' The names are upper-cased before comparison, so the excluded system and sample databases
        ' are skipped whatever their case.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vAccttmpTab = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        '***************************************
        '讨论此处是放入union但每次只放1个union(每个库比较集合)
        '然后只要有一个库有dbac1101就可以了
        '另外可以考虑如果不加union All就可以等于各库自己连接
        '如果加了就是联合其他库。也可以考虑加一个sytem库的连接只要dbsys表
        '***************************************
        If IsNothing(vAccttmpTab) OrElse vAccttmpTab.Rows.Count = 0 Then
            MsgBox("无金棕榈财务软件帐套信息!", vbInformation, "")
            Return retTab
        End If
        Dim iAcctDBRowIndex As Integer
        Dim newRow As DataRow
        ' Builds one SELECT per database, joined with UNION ALL, so a single query finds which
        ' databases hold DBAC tables. The database name fills all four columns (quotes doubled) and
        ' is bracketed with ']' doubled in the FROM.
        For iAcctDBRowIndex = 0 To vAccttmpTab.Rows.Count - 1
            ' UNION ALL goes only between SELECTs, so the first one has no leading joiner.
            If sSQL <> "" Then
                sSQL = sSQL & " Union All "
            End If
            sSQL = sSQL & " select distinct '" & Replace(clsComm.xFormat(vAccttmpTab.Rows(iAcctDBRowIndex)(0), clsComm.iDataFormat.iString), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(vAccttmpTab.Rows(iAcctDBRowIndex)(0), clsComm.iDataFormat.iString), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(vAccttmpTab.Rows(iAcctDBRowIndex)(0), clsComm.iDataFormat.iString), "'", "''") & "' n3"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(vAccttmpTab.Rows(iAcctDBRowIndex)(0), clsComm.iDataFormat.iString), "'", "''") & "' n4"
            sSQL = sSQL & " from [" & Replace(clsComm.xFormat(vAccttmpTab.Rows(iAcctDBRowIndex)(0), clsComm.iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            ' A database with several matching tables returns one row (distinct).
            sSQL = sSQL & " where upper(name) like 'DBAC%' and type ='U' and (status & 512 = 0) "

        Next

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        ' One row per database that has at least one matching table; column 0 holds the database
        ' name, which fills ZtName and Database alike.
        AccttmpTab = mFormInfo.MyP8Client.GetDataTable
        acctData = New DataTable
        acctData.TableName = "AcctData"
        acctData.Columns.Add("ZtBh")
        acctData.Columns.Add("ZtName")
        acctData.Columns.Add("Database")
        acctData.Columns.Add("ServerName")
        acctData.Columns.Add("DBType")
        ' DBType is typed as the enum, so the row stores eDataBaseType values rather than text.
        acctData.Columns("DBType").DataType = GetType(eDataBaseType)
        acctData.Columns.Add("DispName")

        If IsNothing(AccttmpTab) OrElse AccttmpTab.Rows.Count = 0 Then
            MsgBox("无金棕榈财务软件帐套信息!", vbInformation, "")
            Return retTab
        End If
        Dim iAcctRowIndex As Integer

        For iAcctRowIndex = 0 To AccttmpTab.Rows.Count - 1
            ' Rows with an empty name are skipped, but the row index still counts them, so the
            ' numbers in ZtBh can have gaps.
            If clsComm.xFormat(AccttmpTab.Rows(iAcctRowIndex)(0), clsComm.iDataFormat.iString) <> "" Then
                newRow = acctData.NewRow
                ' The number is the row index plus one, padded to three digits: index 0 gives
                ' "001", and DispName becomes "001|name". iniTranPar later splits DispName on "|"
                ' to recover the name.
                newRow("ZtBh") = Format(iAcctRowIndex + 1, "000")
                newRow("ZtName") = clsComm.xFormat(AccttmpTab.Rows(iAcctRowIndex)(0), clsComm.iDataFormat.iString)
                newRow("Database") = clsComm.xFormat(AccttmpTab.Rows(iAcctRowIndex)(0), clsComm.iDataFormat.iString)
                ' ServerName takes cobServer.Text in both connection modes.
                newRow("ServerName") = cobServer.Text
                newRow("DBType") = m_DataBaseType
                newRow("DispName") = Format(iAcctRowIndex + 1, "000") & "|" & clsComm.xFormat(AccttmpTab.Rows(iAcctRowIndex)(0), clsComm.iDataFormat.iString)
                acctData.Rows.Add(newRow)
            End If
        Next
        Return acctData
errHandle:
        MsgBox(Err.Description, vbCritical, "")
        Return retTab
    End Function

    ''' <summary>
    ''' Clears the year range through the base, then reads the distinct years of DFromDate. Because
    ''' of "order by 1", the first row is the smallest year and the last row the largest. With no
    ''' rows, the message is shown and the base gets 0 and 0, since neither variable was assigned.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim sSQL As String = ""
        sSQL = "Select distinct year(DFromDate)"
        sSQL = sSQL & " from TacCalendar "
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vTran As DataTable = mFormInfo.MyP8Client.GetDataTable

        Dim iMinYear As Integer
        Dim iMaxYear As Integer

        If IsNothing(vTran) OrElse vTran.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", vbCritical, "")
        Else
            iMinYear = vTran.Rows(0)(0)
            iMaxYear = vTran.Rows(vTran.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iMinYear, iMaxYear)

        ' Nothing converts to False for the Boolean result, so the method reports False even after
        ' loading years.
        Return Nothing
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Reads the periods of mFormInfo.iBegYear, which also becomes CurYear, and hands them to the
    ''' base as an ArrayList. An empty list is passed when the year has no periods.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err

        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String = ""
        Dim vTran As New DataTable
        Dim arrPRe As New ArrayList

        CurYear = mFormInfo.iBegYear

        sSQL = "Select TPeriod"
        sSQL = sSQL & " from TacCalendar "
        sSQL = sSQL & " Where year(DFromDate) = " & CurYear
        ' Converting TPeriod to int sorts the periods numerically, so "10" follows "9" instead of
        ' "1".
        sSQL = sSQL & " order by convert(int, TPeriod)"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTran = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vTran) OrElse vTran.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", vbCritical, "")
        Else
            For i As Integer = 0 To vTran.Rows.Count - 1
                arrPRe.Add(vTran.Rows(i)(0))
            Next
        End If


        MyBase.OnLoadPeriod(arrPRe)
        Return Nothing
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        ' Clears through the base first. m_DataBaseType is refreshed before OnLoadAcctMore runs
        ' because that method stores it in each row.
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim _accttmpTab As DataTable = Nothing

        ' OnLoadAcctMore returns Nothing when no account set is found or on error, after its own
        ' message, and the tree is then left empty.
        _accttmpTab = OnLoadAcctMore()

        If IsNothing(_accttmpTab) Then Exit Sub
        For Row As Integer = 0 To _accttmpTab.Rows.Count - 1
            Dim newnode As TreeNode
            ' Column 5 is DispName, used as the node text. The Tag keeps the whole DataRow, which
            ' OnLoadTreeItem and GetNode test for.
            newnode = TVItems.Nodes.Add(_accttmpTab.Rows(Row)(5))
            newnode.Tag = _accttmpTab.Rows(Row)
        Next

        TVItems.ExpandAll()
        ' After the nodes are added, OnSelectFristAcct is given the tree.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Acts only when the node's Tag is a DataRow. It sets vAcct and mDBName, builds m_sConn for
    ''' that database, and then loads years before periods, both read over the new connection.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim sSQL As String = ""


        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            ' The caption shows the node text, including the "nnn|" prefix.
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                        mDBName, _
                                                        cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                       mDBName, _
                       txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn


            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If


    End Sub

    '获取所有帐套分别处理
    Private Function GetNode(ByVal e) As Boolean
        ' Walks the tree depth first. A checked leaf whose Tag is a DataRow is exported through
        ' iniTranPar, and any other node is searched through its children. The flag is True only
        ' when a node at this level was exported; the recursive calls' results are not added to
        ' it.
        Dim _Flag As Boolean

        For Each m_node As TreeNode In e.Nodes
            If m_node.Checked = True AndAlso m_node.Nodes.Count = 0 AndAlso m_node.Tag.GetType Is GetType(DataRow) Then
                _Flag = True
                iniTranPar(m_node)
            Else
                GetNode(m_node)
            End If
        Next m_node
        Return _Flag
    End Function


    ''' <summary>
    ''' Points the shared fields vAcct, mDBName, sCompanyName and m_sConn at one account, then runs
    ''' OnTranBatch. Each checked account overwrites these fields in turn.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' The company name is the text after the first "|": "001|abc" gives "abc", and text
        ' without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                    mDBName, _
                                                    cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                   mDBName, _
                   txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops silently if OnCheckInput fails. Otherwise it creates the one-bar progress, shares it
    ''' through mFormInfo.TranPgr, sizes it from clsProStep, processes every checked account, and
    ''' calls OnTranBatchOK once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Dim iStep As p8Form.clsProStep

        mFormInfo.TranPgr = pAvi

        iStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(iStep.OnGetSetp(), 0)
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

 
    ''' <summary>
    ''' Copies the current shared year, periods, path and export selection into fields before
    ''' building anything, so all the queries below use the same values. The result is True only
    ''' after the define file and every selected export succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        Dim bolExists As Boolean = False

        CurYear = iCurYear '年度
        BegPeriod = iBegPeriod '期间
        EndPeriod = iEndPeriod '期间
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo  '导出信息
        iMaxProjectCount = 3

        bolExists = False
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1: periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, _
                                          sExportPath, _
                                          mFormInfo.eDataBaseType, _
                                          iExportInfo, _
                                          EndPeriod - BegPeriod + 1, _
                                          CurYear, _
                                          BegPeriod, _
                                          EndPeriod, "", 0L, 0L, "", "") = True Then

            pAvi.xAddStep()

            bolExists = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
            If bolExists = True Then
                ' CheckExportFile is tested first, so with AndAlso an unselected file type is
                ' skipped. A selected export that returns False ends the method with False, before
                ' OnExportOK and before any later file type.
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
            End If
            mExportClass.OnExportOK()
            OnMyTranProc = True
        End If
    End Function

    ''' <summary>
    ''' Exports the number, start date and end date of every period of CurYear in numeric period
    ''' order. Like the other export methods below, it returns False on a failed write or when the
    ''' progress is stopped, and otherwise adds one progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim sSQL As String
        sSQL = ""

        OnTranPeriod = False

        sSQL = "Select TPeriod"
        sSQL = sSQL & ",DFromDate"
        sSQL = sSQL & ",DToDate"
        sSQL = sSQL & " From TacCalendar "
        sSQL = sSQL & " Where year(DFromDate)=" & CurYear
        sSQL = sSQL & " Order by convert(int,TPeriod)"
        If mExportClass.xExport_ToFile(sExportPath, _
                                        clsExportTran.eExportFileType.iExportPeriod, _
                                        mFormInfo.MyP8Client, _
                                        sSQL, pAvi, False, 1L, "") = False Then
            Exit Function
        Else

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If

    End Function

    Private Function OnTranProjectType() As Boolean

        Dim sSQL As String

        OnTranProjectType = False

        ' iMaxProjectCount is also set in OnMyTranProc, so the account, balance and voucher
        ' exports get 3 when the project type file is not selected.
        iMaxProjectCount = 3
        ' Each branch uses DISTINCT over TacCalendar, so it yields exactly one row (C, P or D with
        ' its label) when TacCalendar has rows, and nothing when it is empty.
        sSQL = "SELECT distinct 'C' "
        sSQL = sSQL & ",'往来核算'"
        sSQL = sSQL & " from TacCalendar"
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT distinct 'P' "
        sSQL = sSQL & ",'个人核算'"
        sSQL = sSQL & " from TacCalendar"
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT distinct 'D' "
        sSQL = sSQL & ",'部门核算'"
        sSQL = sSQL & " from TacCalendar"

        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportProjectType, _
                                        mFormInfo.MyP8Client, _
                                        sSQL, pAvi, False, 1L, "") = False Then

            Exit Function
        Else

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If

    End Function

    ''' <summary>
    ''' Customers, persons and departments are tagged C, P and D, matching the project type codes,
    ''' and each carries Iid, name, an empty string and two constant 1s.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String


        OnTranProject = False

        sSQL = "SELECT 'C' "
        sSQL = sSQL & ",Iid"
        sSQL = sSQL & ",Tcname"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from Tcustomer"
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT 'P' "
        sSQL = sSQL & ",Iid"
        sSQL = sSQL & ",Tcname"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from Tperson"
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT 'D' "
        sSQL = sSQL & ",Iid"
        sSQL = sSQL & ",Tcname"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from Tdepart"
        ' Sorting by tag and then Iid groups the rows by type.
        sSQL = sSQL & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportProject, _
                                                mFormInfo.MyP8Client, _
                                                sSQL, pAvi, False, 1L, "") = False Then
            Exit Function
        Else

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If

    End Function


    Private Function OnTranAccount() As Boolean
        Dim sSQL As String


        OnTranAccount = False

        ' Exports one row per account, sorted by code, with the number of project types in use and
        ' the letters of those types.
        sSQL = "SELECT tcode"
        sSQL = sSQL & ",tcname"
        ' Class text maps to 1 to 4, and any other class, including NULL, maps to 5.
        sSQL = sSQL & ",case when tclass='资产' then 1 when tclass='负债' then 2 when tclass='权益' then 3 when tclass='成本' then 4 else 5 end "
        ' boflag = -1 gives direction 1, and every other value gives -1. The balance queries use
        ' the same test to sign the period movements.
        sSQL = sSQL & ",case when boflag=-1 then 1 else -1 end"
        ' Counts how many of bcflag, bdflag and bpflag are nonzero, from 0 to 3. With bcflag and
        ' bpflag set, the row carries 2, 'C', '' and 'P' in the next columns.
        sSQL = sSQL & ",(case when bcflag=0 then 0 else 1 end) + (case when bdflag=0 then 0 else 1 end) + (case when bpflag=0 then 0 else 1 end) "
        sSQL = sSQL & ",case when bcflag=0 then '' else 'C' end"
        sSQL = sSQL & ",case when bdflag=0 then '' else 'D' end"
        sSQL = sSQL & ",case when bpflag=0 then '' else 'P' end"
        sSQL = sSQL & " FROM Taccount"
        sSQL = sSQL & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, _
                                        clsExportTran.eExportFileType.iExportAccount, _
                                                mFormInfo.MyP8Client, _
                                                sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If

    End Function

    Private Function OnTranGLBal() As Boolean

        Dim sSQL As String
        Dim sMamtName As String
        Dim sNqtyName As String
        Dim i As Integer
        sSQL = ""
        sMamtName = ""
        sNqtyName = ""
        ' Two layouts, chosen by clsFormExpand.OnIsZZGLBal: one write per period with opening
        ' balance and movement, or a single opening balance at BegPeriod that includes the
        ' project-level balances.
        OnTranGLBal = False

        '如果是座子
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            '先取开始期间累计金额

            For i = BegPeriod To EndPeriod
                ' The sums are rebuilt from empty for each period, so each query covers periods 1
                ' to i-1 only.
                sMamtName = ""
                sNqtyName = ""
                If i > 1 Then
                    ' For i = 3 this builds "b.MamtD01 - b.MamtC01 + b.MamtD02 - b.MamtC02".
                    ' Format(j, "00") supplies the two-digit column suffix.
                    For j As Integer = 1 To i - 1
                        If sMamtName = "" Then
                            sMamtName = "b.MamtD" & Format(j, "00") & " - b.MamtC" & Format(j, "00")
                        Else
                            sMamtName = sMamtName & " + b.MamtD" & Format(j, "00") & " - b.MamtC" & Format(j, "00")
                        End If
                        If sNqtyName = "" Then
                            sNqtyName = "b.NqtyD" & Format(j, "00") & " - b.NqtyC" & Format(j, "00")
                        Else
                            sNqtyName = sNqtyName & " + b.NqtyD" & Format(j, "00") & " - b.NqtyC" & Format(j, "00")
                        End If
                    Next
                End If
                sSQL = "SELECT b.tcode ,"
                sSQL = sSQL & i

                If i = 1 Then
                    sSQL = sSQL & ",b.mamtR01"
                    sSQL = sSQL & ",b.NqtyR01"
                Else
                    ' Opening for period i is mamtR01 plus the net debit of the earlier periods,
                    ' times 1 when boflag = -1 and -1 otherwise. Period 1 uses mamtR01 alone.
                    sSQL = sSQL & ",b.mamtR01 + ( " & sMamtName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
                    sSQL = sSQL & ",b.NqtyR01 + ( " & sNqtyName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
                End If

                ' The movement columns for period i itself follow the opening amount and quantity.
                sSQL = sSQL & " ,b.MamtD" & Format(i, "00")
                sSQL = sSQL & " ,b.MamtC" & Format(i, "00")
                sSQL = sSQL & " ,b.NqtyD" & Format(i, "00")
                sSQL = sSQL & " ,b.NqtyC" & Format(i, "00")
                sSQL = sSQL & " from tgensum b inner join Taccount a on b.tcode=a.tcode "
                sSQL = sSQL & " order by 1,2 "


                ' The sixth argument is False for BegPeriod and True for each later period. A
                ' failed write or a stop returns False before the remaining periods.
                If mExportClass.xExport_ToFile(sExportPath, _
                            clsExportTran.eExportFileType.iExportGLBal, _
                                    mFormInfo.MyP8Client, _
                                    sSQL, pAvi, (i > BegPeriod), 1L, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            ' Only one progress step is added for the whole loop.
            pAvi.xAddStep()
        Else
            ' The sums cover periods 1 to BegPeriod-1, so with BegPeriod = 1 they stay empty and
            ' the bare mamtR01 branch below is used.
            If BegPeriod > 1 Then
                For i = 1 To BegPeriod - 1
                    If sMamtName = "" Then
                        sMamtName = "b.MamtD" & Format(i, "00") & " - b.MamtC" & Format(i, "00")
                    Else
                        sMamtName = sMamtName & " + b.MamtD" & Format(i, "00") & " - b.MamtC" & Format(i, "00")
                    End If
                    If sNqtyName = "" Then
                        sNqtyName = "b.NqtyD" & Format(i, "00") & " - b.NqtyC" & Format(i, "00")
                    Else
                        sNqtyName = sNqtyName & " + b.NqtyD" & Format(i, "00") & " - b.NqtyC" & Format(i, "00")
                    End If

                Next
            End If
            ' The ledger rows from tgensum carry three empty project columns, so they line up with
            ' the project-level rows in the UNION.
            sSQL = "SELECT b.tcode"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            If BegPeriod = 1 Then
                sSQL = sSQL & ",b.mamtR01"
                sSQL = sSQL & ",b.NqtyR01"
            Else
                sSQL = sSQL & ",b.mamtR01 + ( " & sMamtName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
                sSQL = sSQL & ",b.NqtyR01 + ( " & sNqtyName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
            End If

            sSQL = sSQL & " from tgensum b inner join Taccount a on b.tcode=a.tcode "

            sSQL = sSQL & " UNION ALL "
            sSQL = sSQL & " SELECT b.tcode"
            ' A zero id becomes an empty string, matching the empty columns of the ledger rows.
            sSQL = sSQL & ",case when b.Icustomerid=0 then '' else convert(varchar(50),b.Icustomerid) end"
            sSQL = sSQL & ",case when b.Idepartid=0 then '' else convert(varchar(50),b.Idepartid) end"
            sSQL = sSQL & ",case when b.Ipersonid=0 then '' else convert(varchar(50),b.Ipersonid) end"
            If BegPeriod = 1 Then
                sSQL = sSQL & ",b.mamtR01"
                sSQL = sSQL & ",b.NqtyR01"
            Else
                sSQL = sSQL & ",b.mamtR01 + ( " & sMamtName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
                sSQL = sSQL & ",b.NqtyR01 + ( " & sNqtyName & " ) * (case when a.boflag=-1 then 1 else -1 end)"
            End If

            ' Sorting on all four leading columns places the rows of each account in code and
            ' project order.
            sSQL = sSQL & " from tasssum b inner join Taccount a on b.tcode=a.tcode "
            sSQL = sSQL & " order by 1,2,3,4"
            ' This passes iMaxProjectCount, which OnMyTranProc sets to 3.
            If mExportClass.xExport_ToFile(sExportPath, _
                    clsExportTran.eExportFileType.iExportGLBal, _
                     mFormInfo.MyP8Client, _
                      sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If

        ' Reached only after the chosen layout was written without a failure or stop.
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines with their header date, type, number and attachment count, the line
    ''' account and project ids, the split debit and credit amounts, and the entering user's login.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSQL As String


        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.ddate"
        sSQL = sSQL & ",Month(m.ddate)"
        sSQL = sSQL & ",m.ttype"
        sSQL = sSQL & ",m.ino"
        sSQL = sSQL & ",m.Iattachnum"
        sSQL = sSQL & ",l.taccode"
        sSQL = sSQL & ",case when l.Icustomerid=0 then '' else convert(varchar(50),l.Icustomerid) end"
        sSQL = sSQL & ",case when l.Idepartid=0 then '' else convert(varchar(50),l.Idepartid) end"
        sSQL = sSQL & ",case when l.Ipersonid=0 then '' else convert(varchar(50),l.Ipersonid) end"
        sSQL = sSQL & ",l.tdescrip"
        ' tdc = -1 fills the debit columns and tdc = 0 the credit columns; any other tdc value
        ' gives 0 in both.
        sSQL = sSQL & ",case when l.tdc=-1 then l.mamount else 0 end "
        sSQL = sSQL & ",case when l.tdc=0 then l.mamount else 0 end "
        sSQL = sSQL & ",case when l.tdc=-1 then l.Nquantity else 0 end "
        sSQL = sSQL & ",case when l.tdc=0 then l.Nquantity else 0 end "
        sSQL = sSQL & ",t.TLoginName"
        ' The left join keeps vouchers whose Iinputid matches no Tuser row, leaving the login
        ' NULL.
        sSQL = sSQL & " FROM tvoucherl m inner join tvoucherd l on m.Iid = l.Iid left join Tuser t on m.Iinputid=t.IUserId"

        ' Vouchers are chosen by the calendar month of ddate within CurYear, not by TPeriod.
        sSQL = sSQL & " where ( year(m.ddate)=" & CurYear & " ) and ( month(m.ddate) between " & BegPeriod & " and " & EndPeriod & " ) "

        ' Ordering by header Iid and then Iline keeps each voucher's lines together and in line
        ' order.
        sSQL = sSQL & " order by m.Iid,l.Iline"

        If mExportClass.xExport_ToFile(sExportPath, _
                                        clsExportTran.eExportFileType.iExportGLVoucher, _
                                        mFormInfo.MyP8Client, _
                                        sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If

    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in
        ' mclsExportFileType.mArrExportFileType.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps the field in the NULL-replacement expression for m_DataBaseType, with "0" as the
        ' default replacement.
        N2Z = CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function


End Class
