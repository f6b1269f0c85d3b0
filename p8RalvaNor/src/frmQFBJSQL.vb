' Exports inventory data from a SQL Server accounting database into export files through the
' shared p8Form export framework. Account sets are listed either from the ztdb table in master or
' by finding every user database with a BuyBill table, and each one becomes a tree node whose Tag
' is a DataRow. Selecting a node builds m_sConn for that database and loads its years and the
' periods 1 to 12. A transfer walks the checked leaf nodes, rebinds the shared MyP8Client to each
' database in turn and hands off to OnTranBatch. OnMyTranProc then writes the definition file and
' runs the enabled export steps in a fixed order, each advancing the shared progress object pAvi.
Imports CommLib
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports p8Form.frmP8Form

''' <summary>
''' Form that specializes frmP8Form: it fills in the base class hooks for loading account sets,
''' years and periods, and for running the export steps.
''' </summary>
Public Class frmQFBJSQL
    '=====================================================


    '专用窗体变量
    Dim mFormInfo As New p8Form.clsForm

    '帐套连接字符串
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Name of the selected database, taken from column 2 (Database) of the node's DataRow;
    ''' fn_TBName uses it as a prefix and both connection-string builders pass it as the catalog.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' DataRow behind the current node, in the AcctData column layout built by OnLoadAcct and
    ''' OnLoadAcctMore; index 2 is Database and index 5 is DispName.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start and again in OnLoadTree, and written into each AcctData
    ''' row's DBType column.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType

    ''' <summary>
    ''' Progress object created in OnTranProc and shared with mFormInfo.TranPgr; every export step
    ''' checks xStoped and calls xAddStep on it, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Dim pAvi As clsProgress
    '起始日期
    Dim m_vBegDate() As Date


    '共享队列数组,支持多个子任务 2008-06-27
    Dim m_dbArr As ArrayList() = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String

    ''' <summary>
    ''' Year and inclusive month range for the current export; OnMyTranProc copies them from the
    ''' base fields, and the bill queries build their WHERE clauses from them.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    ''' <summary>
    ''' Export categories selected in the base form; only the inventory category triggers the export
    ''' steps.
    ''' </summary>
    Dim iExportInfo As ArrayList

    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Class-level counter; the methods that loop declare their own local i, which hides this one.
    ''' </summary>
    Dim i As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    '用于专用窗体的通用接口设置

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: once with Nothing before mFormInfo is filled, then with the
        ' completed settings.
        MyBase.OnP8Start(Nothing)

        '设置窗体属性信息
        With mFormInfo
            .eCollectType = clsComm.eCollectType.DataBase
            ' SQL Server is the only database type offered, and the only export category offered
            ' is the inventory one.
            .IntArrDataBaseType = New Integer(0) {CommLib.DBExpand.eDataBaseType.eDB_SQLServer} 'MS SQLServer
            .IntArrExportInfo = New Integer(0) {CommLib.clsComm.eExportInfo.iExportInfo_Inv} '仅导出电子采集
            .eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        End With
        ' Kept in step with mFormInfo so that every row built later carries the same DBType.
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
        '---------------------------------------------------------------------
        '程序启动
    End Sub

    ''' <summary>
    ''' No automatic search is done; an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList

    End Function

    ''' <summary>
    ''' With On Error the function returns False on any failure, and it also returns False when
    ''' StartPara is empty.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False

        If StartPara <> "" Then

            ' For a non-empty start parameter the account server is set to the local machine's
            ' host name and True is returned.
            mFormInfo.AcctServer = System.Net.Dns.GetHostName()

            OnAutoSearch = True
        End If
L0:
    End Function

    ''' <summary>
    ''' Lists account sets from the ztdb registry table in master and returns them as an AcctData
    ''' table, or Nothing when the query finds none or fails.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim td As DataTable = Nothing
        ' The return value is set to Nothing now, so the early Exit Function below returns Nothing
        ' and not an empty table.
        OnLoadAcct = td
        Dim sConn As String
        ' bolConWithServer chooses between connecting by server name and connecting by IP,
        ' instance and port; the same choice appears in OnLoadAcctMore, OnLoadTreeItem and
        ' iniTranPar.
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim sCmd As String
        sCmd = "select ztid"
        ' Column 1 is the display text "id|name"; a ztid of 3 with name X gives "3|X", and
        ' iniTranPar later splits on the bar to get the company name.
        sCmd &= ",convert(varchar,ztid)+'|'+ztname"
        sCmd &= ",ztname"
        sCmd &= ",dbname"
        sCmd &= " from ztdb "
        sCmd &= " order by ztid"


        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sCmd
        td = mFormInfo.MyP8Client.GetDataTable()

        '====================================================================
        '根据SQL帐套信息选项重新建一个TABLE 表
        '2006-04-19
        Dim tbl As New DataTable
        ' Column order matters: OnLoadTree reads index 5 (DispName) and OnLoadTreeItem and
        ' iniTranPar read index 2 (Database).
        tbl.TableName = "AcctData"
        tbl.Columns.Add("ZtBh")
        tbl.Columns.Add("ZtName")
        tbl.Columns.Add("Database")
        tbl.Columns.Add("ServerName")
        tbl.Columns.Add("DBType")
        ' DBType holds the enum value itself and not its text.
        tbl.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tbl.Columns.Add("DispName")
        If IsNothing(td) OrElse td.Rows.Count = 0 Then
            ModPub.MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To td.Rows.Count - 1
            ' Rows with an empty ztid are skipped.
            If xFormat(td.Rows(i).Item(0), iDataFormat.iString) <> "" Then

                Dim row As DataRow
                row = tbl.NewRow()
                row("ZtBh") = xFormat(td.Rows(i).Item(0), iDataFormat.iString)
                row("ZtName") = xFormat(td.Rows(i).Item(2), iDataFormat.iString)
                row("Database") = xFormat(td.Rows(i).Item(3), iDataFormat.iString)
                ' ServerName always comes from cobServer, even when the connection was made by IP.
                row("ServerName") = Me.cobServer.Text
                row("DBType") = Me.m_DataBaseType
                row("DispName") = xFormat(td.Rows(i).Item(1), iDataFormat.iString)
                tbl.Rows.Add(row)


            End If
        Next

        OnLoadAcct = tbl
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Finds account sets by scanning every database on the server, without using ztdb: each
    ''' non-system database is checked for a user table named BuyBill, and only databases that have
    ''' one are listed.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim td As DataTable = Nothing
        OnLoadAcctMore = td
        Dim td1 As DataTable = Nothing
        Dim td2 As DataTable = Nothing
        Dim sConn As String
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim sCmd As String

        sCmd = ""
        sCmd = " Select name "
        sCmd += " from sysdatabases "
        ' Removes the system and sample databases and UFSYSTEM by comparing upper-cased names, so
        ' the filter ignores case.
        sCmd += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sCmd += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sCmd
        td2 = mFormInfo.MyP8Client.GetDataTable()


        sCmd = ""
        ' With no candidate databases the message is shown and Nothing is returned; this also
        ' keeps the union below from being empty.
        If IsNothing(td2) OrElse td2.Rows.Count = 0 Then
            ModPub.MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To td2.Rows.Count - 1
            ' Adds one SELECT per database, joined with Union All; each SELECT returns the
            ' database name four times and produces a row only if that database's sysobjects holds
            ' a user table (type U) named BuyBill.
            If sCmd <> "" Then
                sCmd += " Union All "
            End If
            ' Single quotes are doubled for the string literal, and below, ']' is doubled inside
            ' the bracketed name, so a name such as a'b becomes 'a''b' and [a'b].
            sCmd += " select '" & Replace(xFormat(td2.Rows(i).Item(0), iDataFormat.iString), "'", "''") & "' n1"
            sCmd += ",'" & Replace(xFormat(td2.Rows(i).Item(0), iDataFormat.iString), "'", "''") & "' n2"
            sCmd += ",'" & Replace(xFormat(td2.Rows(i).Item(0), iDataFormat.iString), "'", "''") & "' n3"
            sCmd += ",'" & Replace(xFormat(td2.Rows(i).Item(0), iDataFormat.iString), "'", "''") & "' n4"
            sCmd += " from [" & Replace(xFormat(td2.Rows(i).Item(0), iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            sCmd += " where name ='BuyBill' and type ='U'"

        Next

        If sCmd <> "" Then
            ' Sorts the combined result by its first column, the database name.
            sCmd &= " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sCmd
        td = mFormInfo.MyP8Client.GetDataTable()

        '====================================================================
        '根据SQL帐套信息选项重新建一个TABLE 表
        '2006-04-19
        Dim tbl As New DataTable
        tbl.TableName = "AcctData"
        tbl.Columns.Add("ZtBh")
        tbl.Columns.Add("ZtName")
        tbl.Columns.Add("Database")
        tbl.Columns.Add("ServerName")
        tbl.Columns.Add("DBType")
        tbl.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tbl.Columns.Add("DispName")
        If IsNothing(td) OrElse td.Rows.Count = 0 Then
            ModPub.MsgBox("无千方百剂财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        ' The code is the 1-based row index padded to three digits, so the third row gives ZtBh
        ' "003" and DispName "003|name"; a skipped blank row still uses up its number.
        For i = 0 To td.Rows.Count - 1
            If xFormat(td.Rows(i).Item(0), iDataFormat.iString) <> "" Then
                Dim row As DataRow
                row = tbl.NewRow()
                row("ZtBh") = Format(i + 1, "000")
                row("ZtName") = xFormat(td.Rows(i).Item(0), iDataFormat.iString)
                row("Database") = xFormat(td.Rows(i).Item(0), iDataFormat.iString)
                row("ServerName") = Me.cobServer.Text
                row("DBType") = Me.m_DataBaseType
                row("DispName") = Format(i + 1, "000") & "|" & xFormat(td.Rows(i).Item(0), iDataFormat.iString)
                tbl.Rows.Add(row)


            End If
        Next

        OnLoadAcctMore = tbl
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Sets the year range from the distinct years of BillDate in Billindex of the selected
    ''' database; it needs m_sConn to be set first, as OnLoadTreeItem does.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is first given 0, 0, so when the query fails only that zero range is set.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim sCmd As String
        sCmd = "Select distinct  year(BillDate)"
        sCmd &= " from Billindex"
        sCmd &= " order by year(BillDate)"
        mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        mFormInfo.MyP8Client.CommandText = sCmd
        Dim td As DataTable = mFormInfo.MyP8Client.GetDataTable()

        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        ' When no years are found a message is shown and both bounds stay 0, which is then passed
        ' on to the base.
        If IsNothing(td) OrElse td.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The rows are sorted by year, so the first row is the earliest year and the last row
            ' is the latest.
            iMinYear = td.Rows(0).Item(0)
            iMaxYear = td.Rows(td.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The argument is ignored; the periods offered are always the months 1 to 12, and CurYear is
    ''' taken from the base's starting year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim ar As New ArrayList

        CurYear = mFormInfo.iBegYear
        Dim i As Integer
        For i = 1 To 12
            ar.Add(i)
        Next

        MyBase.OnLoadPeriod(ar)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the account-set source chosen by m_eLoadType; any other load type
    ''' leaves the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim tb As DataTable = Nothing
        If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            tb = OnLoadAcct()
        Else
            If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
                tb = OnLoadAcctMore()
            End If

        End If
        Dim ny As TreeNode
        Dim i As Integer

        If Not IsNothing(tb) Then
            For i = 0 To tb.Rows.Count - 1
                ' Index 5 is DispName; the whole DataRow is put in Tag, which OnLoadTreeItem and
                ' GetNode test for.
                ny = Me.TVItems.Nodes.Add(tb.Rows(i).Item(5))


                ny.Tag = tb.Rows(i)

            Next
        End If

        Me.TVItems.ExpandAll()
        ' After the nodes are expanded, the first account node is selected, which raises the
        ' node-selection handling for it.
        Me.OnSelectFristAcct(Me.TVItems)

        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only nodes whose Tag is a DataRow are acted on; any other node is left alone.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If TypeOf (e.Tag) Is DataRow Then
            '----------------------------------------------------
            Me.vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)

            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                ' m_sConn must be rebuilt before OnLoadYear, because that method queries Billindex
                ' through it.
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively, taking a TreeView or a TreeNode by late binding on Nodes. Each
    ''' checked leaf whose Tag is a DataRow is exported at once through iniTranPar, and any other
    ''' node is descended into. Returns True only when a checked leaf was found directly at this
    ''' level, and the result of the recursive calls is not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        Dim nde As TreeNode
        For Each nde In e.Nodes
            If nde.Checked AndAlso nde.Nodes.Count = 0 AndAlso nde.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(nde)

            Else
                GetNode(nde)
            End If
        Next
    End Function


    ''' <summary>
    ''' Makes the given leaf the current account set and starts its batch: it sets vAcct, mDBName,
    ''' the company name and the connection string shared by every export step, then calls
    ''' OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' For display text "003|name" the company name becomes "name"; text without a bar is used
        ' whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' Every export step reads from mFormInfo.MyP8Client, so pointing it at this database here
        ' decides where all the queries for this batch run.
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        Me.OnTranBatch()
    End Function

    ''' <summary>
    ''' Entry point for a transfer: checks the input, sets up progress, exports every checked
    ''' account set through GetNode, and then reports the batch as done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not Me.OnCheckInput Then
            Exit Function
        End If
        '------------------------------------------------------

        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' The progress bar is sized from the step count given by clsProStep before any export step
        ' runs, because each step calls xAddStep.
        mFormInfo.TranPgr = Me.pAvi
        '设置共享对象
        Dim pExp As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(pExp.OnGetSetp()) '设置任务完成量


        GetNode(Me.TVItems)

        '在事务处理完成后调用改函数以告知处理完成
        Call OnTranBatchOK()
    End Function



    ''' <summary>
    ''' Val turns the enum into a Double, and ArrayList.Contains compares with Equals, so a match
    ''' needs the list to hold the same value as a boxed Double.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs the export for the current account set. It returns True only after every enabled step
    ''' has succeeded and OnExportOK has been called. Any step that fails or is stopped makes it
    ''' return False, and a runtime error is written to the log in the temporary export path.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        '复核事务处理
        Dim rtn As Boolean = False

        ' Clears the shared queue array before each run.
        m_dbArr = Nothing


        '10.条件计算，装入参数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '20.开始导入数据--------------------------------------------------------
        rtn = False
        pAvi.xSetTipText("正在创建主文件...")
        '将计算条件数据及选择内容写入主文件,如分期多月,帐类数组等
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' The steps run in this fixed order, and each runs only when its file type is enabled; the
        ' first one to fail stops the whole run.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICType) Then
                If Not OnTranICType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportICList) Then
                If Not OnTranICList() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        Return True
L0:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
    End Function


    ''' <summary>
    ''' Exports the top-level product categories: ptype rows at level 1 that are not deleted.
    ''' </summary>
    Private Function OnTranICCate() As Boolean

        Dim sql As String = ""

        OnTranICCate = False

        sql = "SELECT typeId,FullName From ptype Where (leveal = 1) And (deleted = 0)"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If
        ' Checked after each file, so a user stop also makes the step return False and ends
        ' OnMyTranProc.
        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranICCate = True
    End Function

    ''' <summary>
    ''' No query is run; this file type is written through xExportZeroFile.
    ''' </summary>
    Private Function OnTranICType() As Boolean

        Dim sql As String = ""

        OnTranICType = False

        sql = " "

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICType = True

    End Function
    ''' <summary>
    ''' Exports the items: every ptype row that is not deleted and whose parent is not 'root'. The
    ''' constant columns ('' , 0, 0 and 2) only fill positions in the fixed file layout.
    ''' </summary>
    Private Function OnTranICItem() As Boolean

        Dim sql As String = ""

        OnTranICItem = False
        sql = "SELECT distinct " & _
            "typeId" & _
            ",FullName" & _
            ",ParId " & _
            ",''" & _
            ",Standard" & _
            ",Unit1" & _
            ",0" & _
            ",0" & _
            ",recPrice" & _
            ",2  " & _
            " FROM ptype " & _
            " where ParId <>'root' and deleted=0" & _
            " Order by typeId"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports the warehouses from Stock, keeping the same rules on parent and deletion as for
    ''' items.
    ''' </summary>
    Private Function OnTranICStock() As Boolean

        Dim sql As String = ""

        OnTranICStock = False

        sql = "SELECT distinct typeId, " & _
              "FullName" & _
              " FROM Stock" & _
              " where ParId <>'root' and deleted=0" & _
              " Order by typeId "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICStock = True
    End Function

    Private Function OnTranICBussType() As Boolean

        Dim sql As String = ""

        OnTranICBussType = False

        ' The third column groups the bill types: 34, 45 and 91 give 0; 6, 151, 11 and 92 give 1;
        ' anything else gives 2. So type 11 maps to 1 and type 7 to 2.
        sql = "SELECT distinct BillType, BillName ," & _
       " case when (BillType=34 or BillType=45 or BillType=91) then 0 " & _
       " when(BillType=6 or BillType=151 or BillType=11 or BillType=92) then 1 else 2 end  FROM BillType Order by BillType "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICBussType = True
    End Function
    ''' <summary>
    ''' No query is run; the balance file is written through xExportZeroFile.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sql As String = ""

        OnTranICBal = False

        sql = ""

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICBal, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICBal = True
    End Function
    ''' <summary>
    ''' Exports bill lines from all eight detail tables for the chosen year and months. Each table
    ''' is joined to ptype and combined with Union All, then joined to the bill headers, which carry
    ''' the employee full name or '' when none matches. The inner JOIN drops headers that have no
    ''' lines.
    ''' </summary>
    Private Function OnTranICList() As Boolean

        Dim sql As String = ""

        OnTranICList = False

        ' The date is built as year-month-day without zero padding, so the fifth day of March in
        ' year Y becomes "Y-3-5".
        sql = "select  null," & _
             "h.BillType, h.BillCode" & _
             " ,cast(datepart(year,h.BillDate) as varchar(4))+'-'+" & _
             " cast(datepart(month,h.BillDate) as varchar(2))+'-'+" & _
             " cast(datepart(day,h.BillDate) as varchar(2)) as Bdate, h.ktypeid, '','',p.PtypeId," & _
             " p.Price,isnull(p.Qty, 0) AS Qty,isnull(p.total, 0) AS Total,0,0,h.Comment, h.etype" & _
             " FROM (SELECT *," & _
             " isnull((SELECT b.fullname" & _
             " FROM employee b" & _
             "  WHERE a.etypeid = b.typeid),'') AS etype" & _
             "  FROM billindex a) h JOIN" & _
             " ( SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.SalePrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM BuyBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t.Qty, 0) * t.CostPrice" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo, case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.CostPrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM SaleBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM InOutBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.CostPrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM BuyBackBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.CostPrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             "  n.recPrice" & _
             " FROM SaleBackBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.Price As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM CommissionBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.Price As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM MoveBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t" & _
             " Union All" & _
             " SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.Price As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM MoveBjBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t  ) p" & _
             " on h.billnumberid = p.billnumberid" & _
             " where  RedWord = 0 and (month(h.BillDate)  BETWEEN " & Format(BegPeriod, "00") & " AND " & Format(EndPeriod, "00") & ") and  year(h.BillDate)=" & CurYear
        ' The WHERE clause keeps only bills with RedWord 0, months BegPeriod to EndPeriod (3 and 5
        ' become BETWEEN 03 AND 05) and year CurYear; the rows are sorted by date, then code, then
        ' type.
        sql += " order by billdate,billcode,billtype"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranICList = True
    End Function

    ''' <summary>
    ''' Exports only BuyBill lines for the chosen period, with the same header join and filter as
    ''' the full list but in a different column layout: date, type, code, item, quantity, unit,
    ''' price and total, then the comment and the employee name.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean

        Dim sql As String = ""

        OnTranIC_Buy = False

        ' In the detail subquery ValidityPeriod gives year-month when its seconds part is 1, and
        ' year-month-day otherwise.
        sql = "select  null" & _
             " ,cast(datepart(year,h.BillDate) as varchar(4))+'-'+" & _
             " cast(datepart(month,h.BillDate) as varchar(2))+'-'+" & _
             " cast(datepart(day,h.BillDate) as varchar(2)) as Bdate,h.BillType, h.BillCode, '', ''," & _
             " '',0,p.PtypeId,isnull(p.Qty, 0) AS Qty,p.unit1,p.Price,isnull(p.total, 0) AS Total,0,0,0,h.Comment,'', h.etype" & _
             " FROM (SELECT *," & _
             " isnull((SELECT b.fullname" & _
             " FROM employee b" & _
             "  WHERE a.etypeid = b.typeid),'') AS etype" & _
             "  FROM billindex a) h JOIN" & _
             " ( SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo,case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.SalePrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM BuyBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t) p" & _
             " on h.billnumberid = p.billnumberid" & _
             " where  RedWord = 0 and (month(h.BillDate)  BETWEEN " & Format(BegPeriod, "00") & " AND " & Format(EndPeriod, "00") & ") and  year(h.BillDate)=" & CurYear
        sql += " order by billdate,billcode,billtype"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranIC_Buy = True

    End Function

    ''' <summary>
    ''' Same as the buy export but reads SaleBill lines; as the query stands, the price column still
    ''' comes from SalePrice.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean

        Dim sql As String = ""

        OnTranIC_Sale = False

        sql = "select  null" & _
             " ,cast(datepart(year,h.BillDate) as varchar(4))+'-'+" & _
             " cast(datepart(month,h.BillDate) as varchar(2))+'-'+" & _
             " cast(datepart(day,h.BillDate) as varchar(2)) as Bdate,h.BillType, h.BillCode, '', ''," & _
             " '',0,p.PtypeId,isnull(p.Qty, 0) AS Qty,p.unit1,p.Price,isnull(p.total, 0) AS Total,0,0,0,h.Comment,'', h.etype" & _
             " FROM (SELECT *," & _
             " isnull((SELECT b.fullname" & _
             " FROM employee b" & _
             "  WHERE a.etypeid = b.typeid),'') AS etype" & _
             "  FROM billindex a) h JOIN" & _
             " (SELECT t.billnumberid,t .PtypeId, t .Fullname, t .UserCode, isnull(t .Qty, 0) AS Qty, t .jobnumber, isnull(t .total, 0)" & _
             " AS Total, t .Standard, t .unit1, t .Area, t .TradeMark, t .PermitNo, case datepart(second,t.ValidityPeriod) when 1 then" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))" & _
             " Else" & _
             " cast(datepart(year,t.ValidityPeriod) as varchar(4))+'-'+" & _
             " cast(datepart(month,t.ValidityPeriod) as varchar(2))+'-'+" & _
             " cast(datepart(day,t.ValidityPeriod) as varchar(2))" & _
             " end  as UsefulLifeMonth," & _
             " t .BatchStdPrice, t .RetailStdPrice, t .Type, t .recPrice,t.SalePrice As Price" & _
             " FROM (SELECT m.*, n.Fullname, n.UserCode, n.Standard, n.unit1, n.Area, n.TradeMark," & _
             " n.PermitNo, n.UsefulLifeMonth, n.BatchStdPrice, n.RetailStdPrice, n.Type," & _
             " n.recPrice" & _
             " FROM SaleBill m INNER JOIN" & _
             " ptype n ON n.typeId = m.PtypeId) t) p" & _
             " on h.billnumberid = p.billnumberid" & _
             " where  RedWord = 0 and (month(h.BillDate)  BETWEEN " & Format(BegPeriod, "00") & " AND " & Format(EndPeriod, "00") & ") and  year(h.BillDate)=" & CurYear
        sql += " order by billdate,billcode,billtype"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Returns a table reference for a FROM clause: on Sybase it is prefixed with mDBName, on any
    ''' other type it is the bare name, and an alias is added when one is given. For example
    ''' ("ptype", "n") gives "ptype n" on SQL Server.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If

    End Function



End Class
