' Lists the Oracle schemas on a server that hold KJDW tables, shows each schema's accounts in a
' tree, and exports account data (periods, chart of accounts, balances and vouchers) through the
' inherited export class. OnLoadTree calls OnLoadDB and then OnLoadAcct for each schema. Selecting
' an account node in OnLoadTreeItem sets vAcct, mDBName and m_sConn, then reloads years and
' periods. OnTranProc walks the tree with GetNode, and iniTranPar sets the same three fields for
' each checked account before the base batch routine runs. OnMyTranProc uses the pAvi created in
' OnTranProc, checks for XMLB to choose between two query layouts, and runs the export steps in a
' fixed order through the shared MyP8Client.
Imports CommLib

Public Class OracleExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Configuration handed to the base form; its MyP8Client is the single database client, whose
    ''' ConnectionString is overwritten by loading and export code alike.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the account being loaded or exported; column 0 is the KJDW id that scopes most export
    ''' queries.
    ''' </summary>
    Dim vAcct As System.Data.DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' These three start from the shared globals when the form is built and are copied again at the
    ''' start of each OnMyTranProc, so later changes to the globals are picked up.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Decides how fn_TBName qualifies table names; OnLoadTree copies it from mFormInfo before any
    ''' query is built.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
    Dim iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Only ever assigned 0 in this class, so the account, balance and voucher exports pass 0 as
    ''' their count.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Current schema: fn_TBName uses it as the table prefix and fn_ExistTable uses it as the owner
    ''' filter, so it must be set before either runs.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the selected account's schema, built in OnLoadTreeItem or iniTranPar
    ''' and reused by the year, period and export queries.
    ''' </summary>
    Dim m_sConn As String
    Dim mCompanyCode As String
    Dim TmpTable_P As New System.Data.DataTable
    ''' <summary>
    ''' True when the schema has an XMLB table; switches the account, balance and voucher queries to
    ''' the layout that joins and filters on KJDW id.
    ''' </summary>
    Dim bVer3 As Boolean
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs twice: first with Nothing, then with mFormInfo after it is
        ' configured for database collection, financial export and Oracle only.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Financial export is the only info type offered, and it is the one OnMyTranProc checks
        ' before running any export step.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' Returns an empty list; the server and schema lists come from OnLoadTree instead.
        Dim arrDB As New ArrayList
        Return arrDB
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' No search runs here, so the function always returns False.
        On Error GoTo L0

L0:
        Return False
    End Function

    Public Function OnLoadAcct() As System.Data.DataTable
        On Error GoTo L0
        Dim dt As New System.Data.DataTable
        Dim dt1 As New System.Data.DataTable
        Dim mConnection As String
        Dim sSQL As String
        ' The return value is bound to this first empty table. The early Exit Function and the
        ' error handler therefore return a table with no columns, which OnLoadTree treats as
        ' having no accounts.
        OnLoadAcct = dt
        ' Two connection modes: with bolConWithServer the server combo text names the server;
        ' otherwise IP, instance and port are used. In both cases the database is mDBName, so the
        ' caller sets it first.
        If bolConWithServer Then
            mConnection = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            mConnection = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = "select rtrim(KJDW_KJDWID)"
        sSQL &= ",rtrim(KJDW_QC)"
        sSQL &= " from " & fn_TBName("KJDW")
        sSQL &= " order by 1"
        ' Overwrites the shared client's connection; OnLoadTreeItem and iniTranPar set it again
        ' before account queries run.
        mFormInfo.MyP8Client.ConnectionString = mConnection
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable()

        Dim dtm_Account As New System.Data.DataTable
        dtm_Account.TableName = "AcctData"
        dtm_Account.Columns.Add("ZtBh")
        dtm_Account.Columns.Add("ZtName")
        dtm_Account.Columns.Add("Database")
        dtm_Account.Columns.Add("ServerName")
        dtm_Account.Columns.Add("DBType")
        dtm_Account.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtm_Account.Columns.Add("DispName")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("金思维财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        Else
            Dim iRow As Integer
            For iRow = 0 To dt.Rows.Count - 1
                ' Rows whose formatted id is empty are skipped, so a KJDW row with a blank id
                ' never becomes a tree node.
                If clsComm.xFormat(dt.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim m_dataNewRow As System.Data.DataRow
                    m_dataNewRow = dtm_Account.NewRow
                    m_dataNewRow("ZtBh") = clsComm.xFormat(dt.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                    m_dataNewRow("ZtName") = clsComm.xFormat(dt.Rows(iRow).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    m_dataNewRow("Database") = mDBName
                    m_dataNewRow("ServerName") = Me.cobServer.Text
                    m_dataNewRow("DBType") = m_DataBaseType
                    ' DispName repeats the name and is column 5, the column OnLoadTree uses as the
                    ' node text.
                    m_dataNewRow("DispName") = clsComm.xFormat(dt.Rows(iRow).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    dtm_Account.Rows.Add(m_dataNewRow)
                End If
            Next
        End If
        Return dtm_Account
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadDB() As System.Collections.ArrayList
        On Error GoTo L0
        Dim arrDB As New ArrayList
        OnLoadDB = arrDB
        Dim mConnection As String
        ' No server entered means no lookup; the empty list makes OnLoadTree stop without adding
        ' nodes.
        If Me.cobServer.Text = "" Then
            Exit Function
        End If
        If bolConWithServer Then
            ' The server combo text is passed as both the database and the server here, because
            ' the real schema is not known until xSQL_FindDB lists the ones holding KJDW.
            mConnection = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.cobServer.Text, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            mConnection = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.cobServer.Text, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = mConnection
        ' OnLoadTree uses item 0 of the result as a DataTable whose first column holds schema
        ' names.
        arrDB = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "KJDW", 0)
        If arrDB.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return arrDB
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is reset with 0, 0 before the query, so a failed query leaves it reset rather
        ' than showing the previous account's years.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim sSQL As String = ""
        Dim dt As System.Data.DataTable
        sSQL = "Select distinct ZZPZ_YEAR"
        sSQL &= " from " & fn_TBName("ZZPZ")
        ' Only years that have vouchers for this KJDW id and month above 0 are counted; the
        ' distinct, ascending list makes row 0 the earliest year and the last row the latest.
        sSQL &= " where ZZPZ_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "' and ZZPZ_MONTH>0"
        sSQL &= " order by ZZPZ_YEAR "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable()
        Dim iBegYear, iLastYear As Integer
        ' With no rows both years stay 0, and 0, 0 is what reaches the base below.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = dt.Rows(0)(0)
            iLastYear = dt.Rows(CInt(dt.Rows.Count - 1))(0)
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        Dim sSQL As String, vItems As Object
        Dim arrPeriods As New ArrayList

        ' Depends on mFormInfo.iBegYear, which is why OnLoadTreeItem loads years before periods; 0
        ' means no year, so the method returns after only the reset call.
        iYear = mFormInfo.iBegYear
        If iYear = 0 Then
            Exit Function
        End If
        sSQL = "Select KJQJ_MONTH"
        sSQL &= " from " & fn_TBName("KJQJ")
        sSQL &= " where KJQJ_YEAR=" & iYear
        sSQL &= " order by KJQJ_MONTH  "
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' vItems is an Object, so Rows is late-bound; each KJQJ_MONTH value is added to the list
        ' as returned, ordered by month.
        vItems = mFormInfo.MyP8Client.GetDataTable()
        If Not IsNothing(vItems) AndAlso vItems.Rows.Count <> 0 Then
            Dim iRow As Integer
            For iRow = 0 To vItems.Rows.Count - 1
                arrPeriods.Add(vItems.Rows(iRow).Item(0))
            Next
        Else
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        MyBase.OnLoadPeriod(arrPeriods)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        ' Taken from mFormInfo here so that fn_TBName qualifies names by the configured type
        ' during the whole load.
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim iRow As Integer, iRow2 As Integer
        Dim arrDB As ArrayList
        Dim m_ds As System.Data.DataTable
        Dim it As System.Data.DataTable
        Dim mNodeDB As System.Windows.Forms.TreeNode
        Dim mNodeAcct As System.Windows.Forms.TreeNode

        arrDB = OnLoadDB()
        If arrDB.Count = 0 Then Exit Sub
        m_ds = arrDB.Item(0)
        For iRow = 0 To m_ds.Rows.Count - 1
            ' Schema nodes carry the schema name string as Tag and account nodes carry their
            ' DataRow. OnLoadTreeItem and GetNode use the tag type to tell the two levels apart.
            mNodeDB = Me.TVItems.Nodes.Add(m_ds.Rows(iRow).Item(0))
            mNodeDB.Tag = m_ds.Rows(iRow).Item(0)
            ' Must be set before OnLoadAcct, whose table prefix and connection string use it.
            ' After the loop it keeps the last schema listed, until an account node sets it
            ' again from its parent node.
            mDBName = m_ds.Rows(iRow).Item(0)
            it = OnLoadAcct()
            ' A schema without accounts stays as a childless, unexpanded node.
            If IsNothing(it) OrElse it.Rows.Count = 0 Then
            Else
                it.TableName = "AcctData"
                For iRow2 = 0 To it.Rows.Count - 1
                    mNodeAcct = mNodeDB.Nodes.Add(it.Rows(iRow2).Item(5))
                    mNodeAcct.Tag = it.Rows(iRow2)
                Next
                mNodeDB.Expand()
            End If
        Next
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSQL As String = ""
        Dim vIsType As Type = Nothing
        Dim vType As Type = Nothing
        vType = e.Tag.GetType
        vIsType = GetType(System.Data.DataRow)
        ' Only account nodes act; a click on a schema node, whose tag is a String, does nothing.
        If vType Is vIsType Then
            vAcct = e.Tag
            mCompanyCode = vAcct(0)
            Me.txtCustName.Text = e.Text
            ' The schema comes from the parent node's tag rather than from mDBName, which after
            ' loading holds the last schema listed.
            mDBName = CStr(e.Parent.Tag)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years before periods: OnLoadPeriod reads mFormInfo.iBegYear, and both queries use
            ' the m_sConn just set.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    Private Function GetNode(ByVal e As Object) As Boolean
        Dim objNode As System.Windows.Forms.TreeNode
        Dim bolBln As Boolean

        ' Late-bound walk that starts from the TreeView itself. A checked leaf whose tag is a
        ' DataRow starts one account run; every other node is searched recursively, and leaves end
        ' the recursion because they have no child nodes.
        For Each objNode In e.Nodes
            bolBln = objNode.Checked AndAlso objNode.Nodes.Count = 0 AndAlso objNode.Tag.GetType Is GetType(System.Data.DataRow)
            If bolBln Then
                GetNode = True
                Call iniTranPar(objNode)
            Else
                Call GetNode(objNode)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Sets the account, schema and connection that every export query reads, so these must be
        ' set before MyBase.OnTranBatch runs for this node.
        vAcct = e.Tag

        mCompanyCode = vAcct(0)
        mDBName = CStr(e.Parent.Tag)

        ' Text after the first "|" becomes the company name: "A | B" gives "B"; text with no bar
        ' is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        ' One progress object is shared by all checked accounts; the step count comes from
        ' clsProStep.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mStep.OnGetSetp, 0)

        ' Runs iniTranPar and the base batch once for each checked account leaf, in tree order,
        ' before the batch is closed below.
        Call GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Uses late-bound ADO: client cursor (3), static (3), read-only (1). all_tables is searched
    ''' in the selected schema, and any error yields False.
    ''' </summary>
    Private Function fn_ExistTable(ByVal sTbl As String) As Boolean
        On Error GoTo L0

        fn_ExistTable = False
        Dim cnn1 As Object = CreateObject("ADODB.Recordset")
        ' Cursor location 3 is the client-side cursor noted above; the recordset's own connection
        ' string is m_sConn, so the shared client is not touched.
        cnn1.CursorLocation = 3

        Dim strSql As String
        ' The name is compared as given, so a lower-case argument does not match Oracle's stored
        ' upper-case names.
        strSql = "select * from all_tables where TABLE_NAME='" & Replace(sTbl, "'", "''") & "' and OWNER='" & Replace(mDBName, "'", "''") & "'"
        cnn1.Open(strSql, m_sConn, 3, 1)
        If Not cnn1.EOF Then
            fn_ExistTable = True
        End If
        cnn1.Close()
        Exit Function
L0:
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        ' Globals are read again on each run, because the field initializers captured them only
        ' once when the form was built.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' Must run before the export steps, since the account, balance and voucher queries branch
        ' on bVer3.
        bVer3 = fn_ExistTable("XMLB")

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12 and periods 3
        ' to 5 give 3.
        If Not Me.mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
            iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Steps run in a fixed order. Through AndAlso, an unselected file type skips its step
            ' instead of failing. The first selected step that returns False ends the run with
            ' False, and OnExportOK is not called.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        Me.mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = "Select KJQJ_MONTH"
        sSQL = sSQL & ",KJQJ_START"
        sSQL = sSQL & ",KJQJ_END"
        sSQL = sSQL & " from " & fn_TBName("KJQJ")
        ' Uses CurYear from the run rather than the year chosen on screen, and reads through the
        ' client whose connection iniTranPar set.
        sSQL = sSQL & " where KJQJ_YEAR=" & CurYear
        sSQL = sSQL & " order by KJQJ_MONTH  "
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        ' Each step checks the stop flag after writing, so a cancel ends the chain with False
        ' before the step is counted.
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        '项目类别
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        ' Columns: code, name, first character of the code as the class, balance direction (1
        ' debit, -1 credit), 0, then three values taken from other codes of the same year. Parent
        ' is the largest shorter code that is a prefix, i.e. the nearest ancestor. Level is the
        ' number of prefix codes plus one: with 1001, 100101 and 10010101, the last has two
        ' prefixes and gets level 3. The last column is 1 when no longer code starts with this
        ' one, so leaves get 1. The subqueries read KJKM of the selected schema and match on year,
        ' and on company when bVer3.
        Dim sKmWhere As String = ""
        ' Empty unless bVer3, so without XMLB the parent, level and leaf subqueries compare codes
        ' across all KJDW ids of the year.
        If bVer3 Then sKmWhere = " and KJKM_KJDWID=b.KJKM_KJDWID"
        sSQL = "SELECT distinct rtrim(b.KJKM_KMID)" _
        & ",rtrim(b.KJKM_MC)" _
        & ",substr(b.KJKM_KMID,1,1)" _
        & ",case when b.KJKM_JD='J' then 1 else -1 end " _
        & ",0" _
        & ",(SELECT max(KJKM_KMID) as pcode FROM " & fn_TBName("KJKM") & " where  b.KJKM_KMID like KJKM_KMID||'%' and b.KJKM_KMID>KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR" & sKmWhere & ")" _
        & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  as jc  FROM " & fn_TBName("KJKM") & " where  b.KJKM_KMID like KJKM_KMID||'%' and b.KJKM_KMID>KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR" & sKmWhere & ")" _
        & ",(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("KJKM") & " where  KJKM_KMID like b.KJKM_KMID||'%' and KJKM_KMID>b.KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR" & sKmWhere & ")"

        sSQL &= " FROM " & fn_TBName("KJKM", "b")

        If bVer3 Then
            ' Without XMLB the rows are not filtered by KJDW id, and DISTINCT merges rows that are
            ' identical in every column.
            sSQL = sSQL & " Where b.KJKM_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "' and b.KJKM_YEAR=" & CurYear
        Else
            sSQL = sSQL & " Where b.KJKM_YEAR=" & CurYear
        End If
        sSQL &= " Order By 1"

        ' Writes with file type iExportAccount2, while OnMyTranProc gates this step on
        ' iExportAccount.
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        ' When OnIsZZGLBal holds for mFormInfo, one query runs per period and the method returns
        ' inside this branch. Otherwise a single opening-balance query runs after the branch.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim I As Integer
            For I = BegPeriod To EndPeriod
                sSQL = " select v.kmhz_kmid "
                sSQL &= "," & I & " AS QJ "
                sSQL &= ",sum (v.qcje),0,sum(v.jffs),sum(v.dffs),0,0 from "
                sSQL &= " (select a.kmhz_kmid,(a.kmhz_Jfje-a.kmhz_DFJE) as qcje,0 as jffs,0 dffs "
                sSQL &= " from " & fn_TBName("kmhz") & " a left join " & fn_TBName("kjkm") & "  b  "
                sSQL &= " on a.kmhz_kmid=b.kjkm_kmid  "
                sSQL &= " and a.kmhz_year=b.kjkm_year "
                sSQL &= " and a.kmhz_kjdwid=b.kjkm_kjdwid"
                ' Only totals with a blank project and a blank department, for this KJDW id and
                ' year, are read; to_number lets month be compared as a number.
                sSQL &= " where  a.KMHZ_XMID=' ' and a.KMHZ_BMID=' ' and to_number(a.kmhz_month)<" & I & " and a.kmhz_kjdwid='" & Replace(vAcct(0).ToString, "'", "''") & "' and a.kmhz_year=" & CurYear
                sSQL &= " union all "
                sSQL &= " select b.ZZMX_kmid,0,sum (b.zzmx_jfje),sum (b.zzmx_dfje) "
                sSQL &= " from " & fn_TBName("zzpz") & " a "
                sSQL &= " inner join  " & fn_TBName("zzmx") & "  b on a.ZZPZ_KJDWID=b.ZZMX_KJDWID "
                sSQL &= " and a.ZZPZ_Year=b.zzmx_year "
                sSQL &= " and a.ZZPZ_month=b.zzmx_month "
                sSQL &= " and a.ZZPZ_zpzh=b.zzmx_zpzh "
                ' Vouchers whose JZY or SHY equals the literal marker are left out; rows where
                ' either is NULL also fail the <> test and drop out.
                sSQL &= " where  rtrim(a.ZZPZ_JZY)<>'作废' and rtrim(a.ZZPZ_SHY)<>'作废' and a.ZZPZ_month=" & I & " and a.ZZPZ_Year=" & CurYear & " and a.ZZPZ_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "'"
                sSQL &= " group by b.ZZMX_kmid "
                sSQL &= " ) v group by v.kmhz_kmid "
                sSQL &= " order by 1,2"
                ' The sixth argument is False only for the first period and True for every later
                ' one.
                If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (I > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next
            pAvi.xAddStep()
            OnTranGLBal = True
            Exit Function
        Else
            If bVer3 Then


                sSQL = "select rtrim(p.kjkm_kmid)"
                ' Rolls each account's balance into every code that is a prefix of it, the account
                ' itself included. The sign is the product of two factors: 1 if the prefix and the
                ' account share a balance direction, else -1; and 1 if the prefix is J, else -1.
                ' Example: a J prefix with a J child whose debit is 500 and credit 200 gets +300;
                ' a J child under a non-J prefix gets (-1)(-1)(300) = +300.
                sSQL = sSQL & ",sum((case when p.kjkm_jd=a.kjkm_jd then 1 else -1 end)*(case when p.kjkm_jd='J' then 1 else -1 end)*(b.kmhz_jfje-b.kmhz_dfje))"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & " from ( " & fn_TBName("kmhz") & " b inner join " & fn_TBName("kjkm") & "  "
                sSQL = sSQL & " a on b.kmhz_kjdwid=a.kjkm_kjdwid and b.kmhz_year=a.kjkm_year and b.kmhz_kmid=a.kjkm_kmid )," & fn_TBName("kjkm") & "  p"
                sSQL = sSQL & " where p.kjkm_year=a.kjkm_year and p.kjkm_kjdwid=a.kjkm_kjdwid and p.kjkm_year=" & CurYear & " and (rtrim(a.kjkm_kmid) like rtrim(p.kjkm_kmid) || '%') and b.kmhz_kjdwid='" & Replace(vAcct(0).ToString, "'", "''") & "'"
                ' Opening balance means months before BegPeriod, compared as numbers, with a blank
                ' project and a blank department.
                sSQL = sSQL & " and b.kmhz_year=" & CurYear & " and b.kmhz_month<" & BegPeriod & " and b.kmhz_xmid=' ' and b.kmhz_bmid=' '"
                sSQL = sSQL & " group by rtrim(p.kjkm_kmid)"
            Else

                sSQL = "Select rtrim(b.KMHZ_KMID)"
                ' Debit minus credit, negated for accounts whose direction is not J, with no
                ' roll-up to parent codes.
                sSQL = sSQL & ",sum((b.KMHZ_JFJE-b.KMHZ_DFJE)*(case when k.KJKM_JD='J' then 1 else -1 end ))"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " from " & fn_TBName("KMHZ") & " b right join " & fn_TBName("KJKM") & " k on b.KMHZ_YEAR=k.KJKM_YEAR and b.KMHZ_KMID=k.KJKM_KMID "
                ' The join matches year and code only. Because the WHERE tests columns of b, only
                ' accounts that have KMHZ rows survive the right join.
                sSQL = sSQL & " where b.KMHZ_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "' and b.KMHZ_YEAR=" & CurYear & _
                                " and b.KMHZ_MONTH<'" & BegPeriod.ToString("00") & "'"
                sSQL = sSQL & " and b.KMHZ_XMID=' ' and b.KMHZ_BMID=' '  "
                sSQL = sSQL & " group by rtrim(b.KMHZ_KMID) "
            End If
            sSQL = sSQL & " order by 1"
        End If
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' Column order is fixed by the GLVoucher file layout: a NULL first column, date, month,
        ' voucher type, number, attachment count, account, summary, debit, credit, two zeros, then
        ' the entry user.
        sSQL = "SELECT NULL"
        sSQL &= ",m.zzpz_jzrq"
        sSQL &= ",m.zzpz_month"
        If bVer3 Then
            ' With XMLB the type's MC column is exported; without it, the raw PZLB code is.
            sSQL &= ",l.pzlb_mc"
        Else
            sSQL &= ",l.pzlb_pzlb"
        End If
        sSQL &= ",m.zzpz_fpzh"
        sSQL &= ",m.zzpz_fdjs"
        sSQL &= ",s.zzmx_kmid"
        sSQL &= ",s.zzmx_ZY "
        sSQL &= ",s.zzmx_jfje"
        sSQL &= ",s.zzmx_dfje"
        sSQL &= ",0"
        sSQL &= ",0 "
        sSQL &= ",m.ZZPZ_LRY"
        If bVer3 Then
            sSQL = sSQL & " from (" & fn_TBName("zzpz") & " m inner join " & fn_TBName("zzmx") & " s on m.ZZPZ_KJDWID=s.ZZMX_KJDWID "
            sSQL = sSQL & " and m.ZZPZ_Year=s.zzmx_year and m.ZZPZ_month=s.zzmx_month and m.ZZPZ_zpzh=s.zzmx_zpzh ) left join " & fn_TBName("kjkm")
            sSQL = sSQL & " k on s.zzmx_kjdwid=k.kjkm_kjdwid and s.ZZmx_Year=k.kjkm_year and s.ZZmx_kmid=k.kjkm_kmid left join " & fn_TBName("pzlb")
            sSQL = sSQL & " l on m.zzpz_kjdwid=l.pzlb_kjdwid and m.ZZpz_pzlb=l.pzlb_pzlb "
            sSQL = sSQL & " where m.zzpz_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "' and m.zzpz_YEAR=" & CurYear
            ' This layout also keeps vouchers whose JZY or SHY is NULL; the other layout's plain
            ' <> drops them.
            sSQL = sSQL & " and (rtrim(m.ZZPZ_JZY)<>'作废' or m.ZZPZ_JZY is null) "
            sSQL = sSQL & " and (rtrim(m.ZZPZ_SHY)<>'作废'  or m.ZZPZ_SHY is null) "
            ' Two-digit padded bounds make the text BETWEEN match numeric periods, for example
            ' '03' to '05'.
            sSQL = sSQL & " and (m.zzpz_month between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "') "
        Else
            sSQL = sSQL & " from (" & fn_TBName("zzpz") & " m inner join " & fn_TBName("zzmx") & " s on m.ZZPZ_KJDWID=s.ZZMX_KJDWID "
            sSQL = sSQL & " and m.ZZPZ_Year=s.zzmx_year and m.ZZPZ_month=s.zzmx_month and m.ZZPZ_zpzh=s.zzmx_zpzh ) left join " & fn_TBName("kjkm")
            sSQL = sSQL & " k on s.ZZmx_Year=k.kjkm_year and s.ZZmx_kmid=k.kjkm_kmid " _
                & " left join " & fn_TBName("pzlb") & " l on m.ZZpz_pzlb=l.pzlb_pzlb "
            sSQL = sSQL & " where m.zzpz_KJDWID='" & Replace(vAcct(0).ToString, "'", "''") & "' and m.zzpz_YEAR=" & CurYear
            sSQL = sSQL & " and rtrim(m.ZZPZ_JZY)<>'作废' and rtrim(m.ZZPZ_SHY)<>'作废' and (m.zzpz_month between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "') "
        End If
        ' Ordered by month, type, number and detail sequence, so each voucher's lines stay
        ' together in entry order.
        sSQL = sSQL & " order by m.zzpz_month,m.zzpz_pzlb,m.zzpz_fpzh,s.zzmx_flxh"
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the shared mArrExportFileType list holds this file type; OnMyTranProc uses it
        ' to skip unselected steps.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""
        ' Only Oracle names are qualified by schema: with mDBName S, ("KJKM", "b") becomes "S.KJKM
        ' b". Excel, Access and SQL Server use the bare name, and any other type gives an empty
        ' name followed by the alias.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Excel Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName &= " " & sAliasName
        End If
    End Function

End Class
