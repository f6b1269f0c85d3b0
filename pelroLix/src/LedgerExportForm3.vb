' Exports financial ledger data from Sybase account-set databases into export files through the
' shared export framework. Account sets are found by looking for databases that hold a MONTHLOGB
' table, and each one becomes a tree node whose Tag is its DataRow. Selecting a node builds
' m_sConn and fills the year and period lists; those must exist before the export queries run. On
' export, every checked leaf node in turn sets m_sConn and the client connection, then runs the
' batch. OnMyTranProc writes the define file and then the period, project-type, project, account,
' balance and voucher files in that order, stopping at the first failure or when the progress
' dialog is stopped.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFormExpand
Imports p8Form
Imports CommLib.ModPub
Imports CommLib.DBExpand

Public Class LedgerExportForm3
    Inherits frmP8Form

    ''' <summary>
    ''' Shared form settings: database type, export info, the client that every query runs through,
    ''' the selected years and the progress bar.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date '全部会计期间的起始日期(便于查询子过程时找到相应的上期结转记录)
    ''' <summary>
    ''' Connection string for the selected account set, rebuilt by OnLoadTreeItem and iniTranPar;
    ''' fn_Property, fn_UserName, OnLoadYear and OnGetPeriodCount copy it into the client before
    ''' querying.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""

    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Progress dialog created in OnTranProc; every export step adds one step and checks xStoped so
    ''' the user can cancel.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Private m_dbArr() As ArrayList = Nothing


    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project dimensions that the query loops read from vProjKey; it matches the nine
    ''' letters declared below.
    ''' </summary>
    Private iMaxProjectCount As Integer = 9
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Private TmpData As DataTable
    Private m_sDriver As String

    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private SvAcct As New ArrayList
    ''' <summary>
    ''' Project dimension letters; each letter L maps to a table and column named Lcode plus Lname.
    ''' Index 0 ("B") is keyed on the account's levl column, and indexes 1 to 8 are keyed on
    ''' property bitmasks.
    ''' </summary>
    Private vProjKey As New ArrayList(New String() {"B", "C", "D", "E", "G", "H", "I", "N", "S"})

    ''' <summary>
    ''' The base is called once with Nothing and again after mFormInfo is set, restricting this form
    ''' to Sybase database collection and financial export.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Sybase}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Sybase

        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList  '简单查询
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Exit Function
L0:
    End Function

    ''加载帐套
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        ' Element 0 of the result is read as a table whose first column holds the database names;
        ' its row count drives the loop below.
        SvAcct = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "MONTHLOGB", 0)
        iAcctCount = SvAcct(0).Rows.Count

        Dim vAcct As New DataTable

        With vAcct
            .TableName = "AcctData"

            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(eDataBaseType)
            .Columns.Add("UID")
            .Columns.Add("PWD")
            .Columns.Add("DispName")
        End With

        ' Rows with an empty database name are skipped; the name fills the number, name, database
        ' and display columns. OnLoadTree reads column 7 (DispName), and OnLoadTreeItem and
        ' iniTranPar read column 2 (Database).
        If iAcctCount > 0 Then
            For a As Integer = 0 To iAcctCount - 1
                If SvAcct(0).Rows(a)(0) <> "" Then
                    Dim NewRow As DataRow
                    NewRow = vAcct.NewRow()
                    NewRow("ZtBh") = SvAcct(0).Rows(a)(0)
                    NewRow("ZtName") = SvAcct(0).Rows(a)(0)
                    NewRow("Database") = SvAcct(0).Rows(a)(0)
                    NewRow("ServerName") = Me.cobServer.Text
                    NewRow("DBType") = m_DataBaseType
                    NewRow("UID") = Me.txtUID.Text
                    NewRow("PWD") = Me.txtPWD.Text
                    NewRow("DispName") = SvAcct(0).Rows(a)(0)
                    vAcct.Rows.Add(NewRow)
                End If
            Next
        Else
            MsgBox("南北帐套数据库不存在!", MsgBoxStyle.Critical)
        End If

        Return vAcct
L0:
        ' On error, the function returns Nothing, and OnLoadTree then leaves the tree empty.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''加载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim endyear As Integer
        Dim begyear As Integer

        ' The query sorts years ascending, so row 0 holds the smallest year and the last row the
        ' largest. They go to the base as start and end despite the local names. With no rows,
        ' both stay 0.
        MyBase.OnLoadYear(Nothing, Nothing)

        On Error GoTo L0
        sql = "select distinct year "
        sql = sql & " from " & fn_TBName("monthlogb")
        sql = sql & " where month >0"
        sql = sql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        Dim mData As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mData) OrElse mData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            endyear = mData.Rows(0)(0)
            begyear = mData.Rows(mData.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(endyear, begyear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''加载期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim tmpPeriod As String
        Dim mData As DataTable = Nothing
        Dim arrTmp As New ArrayList

        ' Reads the start year chosen in the base form. Months are listed ascending and month 0 is
        ' excluded; this relies on OnLoadYear having already put m_sConn into the client.
        CurYear = mFormInfo.iBegYear
        tmpPeriod = "select distinct month "
        tmpPeriod = tmpPeriod & " from " & fn_TBName("monthlogb")
        tmpPeriod = tmpPeriod & " where year = " & CStr(CurYear)
        tmpPeriod = tmpPeriod & " and month >0"
        tmpPeriod = tmpPeriod & " order by 1"

        mFormInfo.MyP8Client.CommandText = tmpPeriod
        mData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mData) OrElse mData.Rows.Count() = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To mData.Rows.Count() - 1
                arrTmp.Add(mData.Rows(i)(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrTmp)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''加载帐套数树
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim vNode As TreeNode

        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        Dim mData As DataTable = Nothing
        ' OnLoadAcct returns Nothing after an error; the tree has already been cleared, so it
        ' stays empty.
        mData = OnLoadAcct()
        If IsNothing(mData) Then Exit Sub
        For i As Integer = 0 To mData.Rows.Count() - 1
            ' The node shows DispName and keeps the whole DataRow as its Tag, which GetNode and
            ' OnLoadTreeItem test for.
            vNode = Me.TVItems.Nodes.Add(mData.Rows(i)(7))
            vNode.Tag = mData.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''加载帐套树节点
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only account-set nodes carry a DataRow Tag; any other node is ignored.
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            ' With bolConWithServer the server name is used alone; otherwise the IP, instance and
            ' port fields build the connection.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            ' fn_UserName queries the new m_sConn, so the connection must be built first; if no
            ' name is stored, the node text is used.
            If fn_UserName() <> "" Then
                Me.txtCustName.Text = fn_UserName()
            Else
                Me.txtCustName.Text = e.Text
            End If

            ' Years must load before periods, because OnLoadPeriod uses the year and the
            ' connection that OnLoadYear leaves in place.
            OnLoadYear(Nothing, Nothing)    ''加载年度
            OnLoadPeriod(Nothing)    ''加载期号
        End If
    End Sub

    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        Dim iStartPeriod As Integer
        Dim iPeriodCount As Integer
        Dim retval As New ArrayList
        Dim tmpPeriod As String
        Dim mData As DataTable = Nothing
        Dim arrTmp As New ArrayList

        ' Defaults to 12 periods starting at 1, which is returned when the month query finds
        ' nothing.
        retval.Add(12)
        retval.Add(1)
        OnGetPeriodCount = retval

        tmpPeriod = "select distinct month "
        tmpPeriod = tmpPeriod & " from " & fn_TBName("monthlogb")
        tmpPeriod = tmpPeriod & " where year = " & CStr(CurYear)
        tmpPeriod = tmpPeriod & " and month >0"
        tmpPeriod = tmpPeriod & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpPeriod
        mData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(mData) OrElse mData.Rows.Count() = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The count and the first month replace the default. For months 3 to 12 the result is
            ' {10, 3}. The query filters on CurYear rather than TmpYear.
            iPeriodCount = mData.Rows.Count()
            iStartPeriod = mData.Rows(0)(0)

            retval.Clear()
            retval.Add(iPeriodCount)
            retval.Add(iStartPeriod)
            OnGetPeriodCount = retval
        End If
    End Function

    ''' <summary>
    ''' Walks the tree recursively, taking e late-bound so it accepts both the TreeView and a
    ''' TreeNode. Each checked leaf with a DataRow Tag is exported at once, in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each tn As TreeNode In e.Nodes
            ' A checked node that has children is not exported itself; its children are searched
            ' instead.
            If (tn.Checked = True) AndAlso (tn.Nodes.Count = 0) AndAlso (tn.Tag.GetType() Is GetType(System.Data.DataRow)) Then
                GetNode = True
                iniTranPar(tn)
            Else
                ' The recursive result is discarded, so True is returned only when a match is
                ' found directly under e.
                GetNode(tn)
            End If
        Next
    End Function

    ''生成(导入)
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Points every shared field (vAcct, mDBName, sCompanyName, m_sConn and the client) at this
        ' account set before the batch runs, so earlier state never leaks into the next set.
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' For node text "01|Name" the company name is "Name"; only the segment after the first bar
        ' is taken.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()   '转换单个帐套

    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As clsProStep
        '******************进度及状态栏的定义*******************
        If Not OnCheckInput() Then Exit Function

        ' A single-bar progress dialog is shared through mFormInfo.TranPgr, and its step total
        ' comes from clsProStep.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        pStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        ' Every checked account set is exported before OnTranBatchOK runs once.
        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the user's selected export-file list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing

        ' Copies the base form's year, period range, path and export info into fields that the
        ' query builders read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed in is EndPeriod - BegPeriod + 1; for periods 3 to 5 that is 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                    CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' The project, account, balance and voucher queries all loop over vProjKey and
        ' iMaxProjectCount. Both start with the nine keys where they are declared, so file 109
        ' need not be selected.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file was selected. A False result, from failure or
            ' cancel, ends the procedure before OnExportOK.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function         ''会计期间(期间数据573)
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function    ''项目类型表
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function        ''项目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function        ''科目表

            '' 明细账文件 
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function           ''账户余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function       ''记账凭证
        End If

        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''会计期间(期间数据573)
    Private Function OnTranPeriod() As Boolean
        Dim t_sql As String = ""
        OnTranPeriod = False

        '********************************************************* 
        t_sql = "SELECT month,"
        ' Start date is CurYear plus the byear offset, with bmonth (or the period's own month) and
        ' eday (or 1) as month and day. This builds a text date such as CurYear-2-1.
        t_sql = t_sql & "   convert(varchar(4), " & CurYear & " + isnull(byear,0) )"
        t_sql = t_sql & "   +'-'+ convert(varchar(2),isnull(bmonth,month))"
        t_sql = t_sql & "   +'-'+ convert(varchar(2),isnull(eday,1))"
        ' With no eday, the end date is one month after day 1 of emonth (or month) minus one day,
        ' i.e. that month's last day: month 2 gives the day before day 1 of month 3.
        t_sql = t_sql & ",case when eday is null then"
        t_sql = t_sql & "   dateadd(mm,1,"
        t_sql = t_sql & "   convert(datetime,"
        t_sql = t_sql & "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
        t_sql = t_sql & "     +'-'+ convert(varchar(2),isnull(emonth,month))"
        t_sql = t_sql & "     +'-01')"
        t_sql = t_sql & "   ) -1"
        t_sql = t_sql & " else"
        t_sql = t_sql & "   convert(datetime,"
        t_sql = t_sql & "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
        t_sql = t_sql & "     +'-'+ convert(varchar(2),isnull(emonth,month))"
        t_sql = t_sql & "     +'-'+ convert(varchar(2),eday )"
        t_sql = t_sql & "   )"
        t_sql = t_sql & " end"
        t_sql = t_sql & " From " & fn_TBName("month")
        t_sql = t_sql & " where month >0"
        t_sql = t_sql & " Order by 1 "
        '********************************************************* 

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, t_sql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''项目类型文件 
    ''D.1 项目类型表
    Private Function OnTranProjectType() As Boolean
        Dim t_sql As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 9
        vProjKey.Add("B")
        vProjKey.Add("C")
        vProjKey.Add("D")
        vProjKey.Add("E")
        vProjKey.Add("G")
        vProjKey.Add("H")
        vProjKey.Add("I")
        vProjKey.Add("N")
        vProjKey.Add("S")


        '********************************************************* 
        t_sql = "SELECT upper(" + xSQL_SubString(m_DataBaseType, "TBLNAME", "1", "1") + "),TBLEXPL"
        t_sql = t_sql & " from " & fn_TBName("tbldef")
        t_sql = t_sql & " where TBLNAME in ("
        For i = 0 To iMaxProjectCount - 1
            If i > 0 Then t_sql = t_sql & ","
            t_sql = t_sql & " '" & LCase(vProjKey(i)) & "code'"
        Next i
        t_sql = t_sql & ")"
        t_sql = t_sql & vbNewLine & " order by 1"
        '********************************************************* 

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, t_sql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function

    ''D.2 项目表 
    Private Function OnTranProject() As Boolean
        Dim t_sql As String = ""
        OnTranProject = False

        '********************************************************* 
        For i = 0 To iMaxProjectCount - 1
            If t_sql <> "" Then
                t_sql = t_sql & vbNewLine & " union all" & vbNewLine
            End If
            ' One SELECT per project dimension is joined with union all; the literal letter in
            ' column 1 tells rows of different dimensions apart.
            t_sql = t_sql & " SELECT '" & vProjKey(i) & "'"
            t_sql = t_sql & "," & vProjKey(i) & "CODE"
            t_sql = t_sql & "," & vProjKey(i) & "NAME"
            ' Inner codes that prefix the outer code and differ from it are ancestors; the
            ' greatest is the nearest parent. For 0101 under 01 this gives 01.
            t_sql = t_sql & ",(select max(" & vProjKey(i) & "CODE) "
            t_sql = t_sql & " from " & fn_TBName(vProjKey(i) & "CODE")
            t_sql = t_sql & " where o." & vProjKey(i) & "CODE like " & vProjKey(i) & "CODE||'%'"
            t_sql = t_sql & " and " & vProjKey(i) & "CODE <>o." & vProjKey(i) & "CODE)"
            ' Counts the prefixes of the outer code, itself included, giving its level. The next
            ' column counts codes that start with it; more than one means it has children and is
            ' not detail. For 0101 with 010101 below, the level is 2 and detail is 0.
            t_sql = t_sql & ",(select count(*) "
            t_sql = t_sql & " from " & fn_TBName(vProjKey(i) & "CODE")
            t_sql = t_sql & " where o." & vProjKey(i) & "CODE like " & vProjKey(i) & "CODE||'%')"
            'NEW:当[下级便总数]为1  [是否明细]=1
            '    当[下级便总数]大于1  [是否明细]=0
            t_sql = t_sql & ",(select case when count(*) >1 then 0 else 1 end "
            t_sql = t_sql & " from " & fn_TBName(vProjKey(i) & "CODE")
            t_sql = t_sql & " where " & vProjKey(i) & "CODE like o." & vProjKey(i) & "CODE||'%')"
            t_sql = t_sql & " FROM  " & fn_TBName(vProjKey(i) & "CODE o")
            ' Rows whose code is a single space are left out.
            t_sql = t_sql & " WHERE " & vProjKey(i) & "CODE <> ' '"
        Next i
        t_sql = t_sql & " ORDER BY 1,2"
        ' The || concatenation is turned into + so the prefix patterns work on Sybase.
        t_sql = Replace(t_sql, "||", "+")
        '********************************************************
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, t_sql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''D.3 科目表 
    Private Function OnTranAccount() As Boolean
        Dim t_sql As String = ""
        OnTranAccount = False

        '********************************************************* 
        t_sql = "SELECT ACODE"
        t_sql = t_sql & ",ANAME"
        t_sql = t_sql & ",TYPE"
        t_sql = t_sql & ",DC"
        ' Counts the project dimensions on the account: 1 for B when levl is positive, plus 1 for
        ' each other key whose property bit is set.
        t_sql = t_sql & ",case when isnull(levl,0)>0 then 1 else 0 end"
        'D.3 项目指示: 与 Property 来判断，例如科目属性为15，15换算为二进制为000001111可知，指示字段前4位为1其他为0
        For i = 1 To iMaxProjectCount - 1
            t_sql = t_sql & " + (case when (property & " & fn_Property(vProjKey(i)) & ") <>0  then 1 else 0 end)"
        Next i
        'D.5 科目类型(9位) 
        t_sql = t_sql & ",case when isnull(levl,0)>0 then 'B' else NULL end"
        For i = 1 To iMaxProjectCount - 1
            t_sql = t_sql & ",case when (property & " & fn_Property(vProjKey(i)) & ") <> 0 then '" & vProjKey(i) & "' else NULL end"
        Next

        'NEW:上级科目
        t_sql = t_sql & ",(SELECT MAX(b.acode)"
        t_sql = t_sql & "FROM " & fn_TBName("ACODE") & " b"
        t_sql = t_sql & " WHERE a.acode LIKE b.acode ||'%' AND len(b.acode) < len(a.acode)) AS parent"
        ' Level is one more than the number of shorter prefix codes; top-level accounts get 1.
        t_sql = t_sql & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end"
        t_sql = t_sql & " FROM ACODE d "
        t_sql = t_sql & " WHERE a.acode LIKE d.acode + '%' AND len(a.acode) > len(d.acode)) as levl,"
        ' An account is detail (1) only when no longer code starts with it.
        t_sql = t_sql & "Case WHEN"
        t_sql = t_sql & " (SELECT MIN(c.acode)"
        t_sql = t_sql & " FROM " & fn_TBName("ACODE") & " c"
        t_sql = t_sql & "  WHERE c.acode LIKE a.acode ||'%' AND len(c.acode) > len(a.acode))"
        t_sql = t_sql & "<> '' THEN 0 ELSE 1 END AS detail"
        t_sql = t_sql & " FROM  " & fn_TBName("ACODE") & " a"
        t_sql = t_sql & " Order by 1"
        t_sql = Replace(t_sql, "||", "+")
        '********************************************************* 

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, t_sql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''期初余额与余额文件 
    Private Function OnTranGLBal() As Boolean
        Dim t_sql As String = ""
        OnTranGLBal = False

        '********************************************************* 
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                t_sql = "SELECT acode,MAX(month),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                t_sql = t_sql & "  FROM ( "
                t_sql = t_sql & "  SELECT a.acode as acode,"
                ' Each period builds its own query; month i supplies debit and credit totals, and
                ' month i - 1 supplies the opening balance.
                t_sql = t_sql & i & " as month "
                t_sql = t_sql & ", 0 as qcye"
                t_sql = t_sql & ", 0 as qcsl"
                t_sql = t_sql & ", SUM(rmbdebit) as ljjfje"
                t_sql = t_sql & ", SUM(rmbcredit) as ljdfje"
                t_sql = t_sql & ", SUM(qtydebit) as ljjfsl"
                t_sql = t_sql & ", SUM(qtycredit) as ljdfsl"
                t_sql = t_sql & "  FROM " & fn_TBName("balance b")
                t_sql = t_sql & "," & fn_TBName("acode a")
                t_sql = t_sql & "," & fn_TBName("acode k")
                t_sql = t_sql & " where b.year= " & CurYear
                t_sql = t_sql & " and b.month=" & i
                t_sql = t_sql & " and b.acode=k.acode"
                ' Posting account k is rolled up into every account a whose code is a prefix of k.
                ' With accounts 1002 and 100201, a posting to 100201 counts toward both.
                t_sql = t_sql & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
                t_sql = t_sql & " GROUP BY a.acode,b.month  "
                t_sql = t_sql & " UNION "
                t_sql = t_sql & "  SELECT a.acode as acode,"
                t_sql = t_sql & i & " as month "
                ' A child balance is negated when its debit/credit direction differs from the
                ' parent's, so the two sides net out.
                t_sql = t_sql & ", SUM(b.rmbbalance * case when k.dc=a.dc then 1 else -1 end) as qcye"
                t_sql = t_sql & ", SUM(b.qtybalance * case when k.dc=a.dc then 1 else -1 end) as qcsl"
                t_sql = t_sql & ", 0 as ljjfje"
                t_sql = t_sql & ", 0 as ljdfje"
                t_sql = t_sql & ", 0 as ljjfsl"
                t_sql = t_sql & ", 0 as ljdfsl"
                t_sql = t_sql & "  FROM " & fn_TBName("balance b")
                t_sql = t_sql & "," & fn_TBName("acode a")
                t_sql = t_sql & "," & fn_TBName("acode k")
                t_sql = t_sql & " where b.year= " & CurYear
                ' For BegPeriod 1 the opening balance is read from month 0.
                t_sql = t_sql & " and b.month=" & i - 1
                t_sql = t_sql & " and b.acode=k.acode"
                t_sql = t_sql & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
                t_sql = t_sql & " GROUP BY a.acode,b.month) n  "
                t_sql = t_sql & vbNewLine & " group by acode order by 1"
                ' The fifth argument is False only for the first period and True for each later
                ' one, so every later period's rows go to the same file after the first.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, t_sql, pAvi, _
                                                   (i > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next i
        Else
            t_sql = "SELECT a.acode"
            ' Nine empty project columns keep this part's column count equal to the project rows
            ' below, as union all requires.
            For i = 1 To iMaxProjectCount
                t_sql = t_sql & ",''"
            Next i
            t_sql = t_sql & ",SUM(b.rmbbalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            t_sql = t_sql & ",SUM(b.qtybalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            t_sql = t_sql & " FROM " & fn_TBName("balance b")
            t_sql = t_sql & "," & fn_TBName("acode a")
            t_sql = t_sql & "," & fn_TBName("acode k")
            t_sql = t_sql & " where b.year= " & CurYear
            t_sql = t_sql & " and b.month=" & BegPeriod - 1
            t_sql = t_sql & " and b.acode=k.acode"
            t_sql = t_sql & " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
            t_sql = t_sql & " GROUP BY a.acode"
            t_sql = t_sql & vbNewLine & " union all" & vbNewLine
            ' Project-level rows come from accounts with any project dimension. A code of a single
            ' space becomes '无', a dimension the account lacks becomes NULL, and sums are neither
            ' sign-adjusted nor rolled up.
            t_sql = t_sql & " SELECT a.acode"
            t_sql = t_sql & ",case when isnull(a.levl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For i = 1 To iMaxProjectCount - 1
                t_sql = t_sql & ",case when (a.property & " & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"
            Next i
            t_sql = t_sql & ",sum(b.rmbbalance)"
            t_sql = t_sql & ",sum(b.qtybalance)"
            t_sql = t_sql & " FROM " & fn_TBName("balance b")
            t_sql = t_sql & " ," & fn_TBName("acode a")
            t_sql = t_sql & " Where year= " & CurYear
            t_sql = t_sql & " and month=" & BegPeriod - 1
            t_sql = t_sql & " and a.acode=b.acode"
            t_sql = t_sql & " and (isnull(a.levl,0)>0"
            For i = 1 To iMaxProjectCount - 1
                t_sql = t_sql & " or (a.property & " & fn_Property(vProjKey(i)) & ")<>0"
            Next i
            t_sql = t_sql & ")"
            t_sql = t_sql & " group by a.acode,a.levl,a.property"
            ' Grouping is by all nine project code columns so that each dimension combination gets
            ' its own balance row.
            For i = 0 To iMaxProjectCount - 1
                t_sql = t_sql & "," & vProjKey(i) & "code"
            Next i
            t_sql = t_sql & vbNewLine & " order by 1"
            ' Sorts by account and then by columns 2 to 10, the nine project columns.
            For i = 1 To iMaxProjectCount
                t_sql = t_sql & "," & i + 1
            Next i
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, t_sql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''记账凭证文件 
    Private Function OnTranGLVoucher() As Boolean
        Dim t_sql As String = ""
        OnTranGLVoucher = False
        '********************************************************* 
        t_sql = ""
        ' Column 1 is a fixed NULL, followed by date, period, type name, number, attachment count
        ' and account.
        t_sql = "SELECT NULL"
        t_sql = t_sql & ",m.vdate"
        t_sql = t_sql & ",m.month"
        t_sql = t_sql & ",t.vname"
        t_sql = t_sql & ",m.vno"
        t_sql = t_sql & ",m.vappendix"
        t_sql = t_sql & ",b.acode"
        ' The project columns follow the same rules as the balance file: B by levl, others by
        ' property bits, with a single space shown as '无'.
        t_sql = t_sql & ",case when isnull(a.levl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"

        'D.2 项目关联: 与 Property 来判断，例如科目属性为7，7换算为二进制为000000111可知，只有前三位为1其他为0
        For i = 1 To iMaxProjectCount - 1
            t_sql = t_sql & ",case when (a.property &" & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"
        Next i
        t_sql = t_sql & ",b.expl"
        ' vdc 1 puts the amount and quantity in the debit columns and vdc -1 in the credit
        ' columns; the other side gets 0.
        t_sql = t_sql & "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0")
        t_sql = t_sql & "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0")
        t_sql = t_sql & "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0")
        t_sql = t_sql & "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0")
        t_sql = t_sql & ",m.vPrepare"
        t_sql = t_sql & " from " & fn_TBName("hvoucher m")
        t_sql = t_sql & "," & fn_TBName("ivoucher b")
        t_sql = t_sql & "," & fn_TBName("vtype t")
        t_sql = t_sql & "," & fn_TBName("acode a")
        t_sql = t_sql & " Where b.year= m.year "
        t_sql = t_sql & " and b.month = m.month"
        t_sql = t_sql & " and b.vtype = m.vtype"
        t_sql = t_sql & " and b.vno = m.vno"
        t_sql = t_sql & " and t.vtype = m.vtype"
        t_sql = t_sql & " and m.year =" & CurYear
        t_sql = t_sql & " and a.acode=b.acode"
        ' Vouchers come from CurYear only, with both ends of the period range included.
        t_sql = t_sql & " and ( m.month between " & BegPeriod & " and " & EndPeriod & ") "
        ' Lines stay grouped by voucher, in entry order (ino).
        t_sql = t_sql & " Order by m.month,m.vtype,m.vno,b.ino"
        '********************************************************* 


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, t_sql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Returns the PROPERTY bitmask stored in vfield for field Lcode; 0 when nothing is found or
    ''' the query fails, which makes every bit test on it false.
    ''' </summary>
    Private Function fn_Property(ByVal tbKey As String) As Long
        On Error GoTo L0
        Dim sql As String
        Dim mData As DataTable = New DataTable
        fn_Property = 0

        sql = "select PROPERTY"
        sql = sql & " from " & fn_TBName("vfield")
        sql = sql & " where FLDNAME = '" & LCase(tbKey) & "code'"
        sql = sql & " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        mData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mData) OrElse mData.Rows().Count = 0 Then
            fn_Property = 0
        Else
            fn_Property = xFormat(mData.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
        End If
        Exit Function

L0:

    End Function

    ''' <summary>
    ''' Returns the name, adding the alias when one is given; callers here pass the alias inside the
    ''' name, e.g. "balance b".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = sTableName
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Returns the defname of the defs row with sysid 1 and deftype 0 for the current m_sConn; an
    ''' empty string when no row is found or the query fails.
    ''' </summary>
    Private Function fn_UserName() As String
        On Error GoTo L0

        Dim sql As String
        Dim mData As DataTable = New DataTable

        sql = "SELECT defname "
        sql = sql & " from " & fn_TBName("defs")
        sql = sql & " where sysid=1"
        sql = sql & " and deftype=0"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        mData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mData) OrElse mData.Rows().Count = 0 Then
            fn_UserName = ""
        Else
            fn_UserName = xFormat(mData.Rows(0)(0), iDataFormat.iString, Nothing, 0)
        End If
        Exit Function

L0:

    End Function
End Class
