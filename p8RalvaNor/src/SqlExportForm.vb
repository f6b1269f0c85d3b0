' A data-export form that reads a SQL Server accounting database and writes export files through
' mExportClass. OnLoadTree looks up the candidate databases, lists each one's account sets from
' bd_fgs as tree nodes, and selecting an account node loads its years and periods from cw_pz.
' OnTranProc sets up the progress bar and walks the checked account leaves. For each account,
' iniTranPar sets the shared fields mGSNo, mDBName and m_sConn before starting a batch.
' OnMyTranProc then writes the define file and runs the selected export steps in a fixed order,
' stopping at the first one that fails or is cancelled.
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports p8Form.clsMenu
Imports p8Form.clsProStep
Imports CommLib.clsComm
Imports CommLib.clsFileSys
Imports CommLib.clsProgress

Imports CommLib.ModPub

Imports CommLib.DBExpand
Imports p8Form.mclsExportFileType
Imports CommLib.clsBizFile
Imports System.Data.SqlClient
Imports p8Form.mExportClass
Imports CommLib.clsExportTran
Imports CommLib.clsCustomModel
Imports CommLib.clsFormExpand


Public Class SqlExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings passed to the base form; its MyP8Client runs every query here, so each method
    ''' sets its ConnectionString before use.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' DataRow tag of the current account node, read by index: 0 is ZtBh, 1 is ZtName, 2 is
    ''' Database.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; OnMyTranProc and every export step use it, so
    ''' OnTranProc has to run before them.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    '----------------------
    Dim CurYear As Integer = iCurYear
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the globals here and copied again at the
    ''' start of each OnMyTranProc, so every batch uses the current selection.
    ''' </summary>
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Count of auxiliary columns passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Database used to build connection strings; OnLoadTree sets it per database before
    ''' OnLoadAcct, and account selection sets it from the row.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the selected account's database, which OnLoadYear and OnLoadPeriod
    ''' rely on.
    ''' </summary>
    Dim m_sConn As String
    '----------------------
    Dim SvAcct As New ArrayList()
    ''' <summary>
    ''' Value of ZtBh for the current account; every period, year, balance and voucher query filters
    ''' fgs on it, with single quotes doubled.
    ''' </summary>
    Private mGSNo As String
    Private mZTNo As String

    ''' <summary>
    ''' 启动(初始化界面信息)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called with Nothing first, then called again with the filled-in settings:
        ' database collection, the financial export item only, and SQL Server only.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No search list is offered; the tree is built by OnLoadTree instead.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vList As New ArrayList()
        Return vList
    End Function
    ''' <summary>
    ''' Automatic search is never reported as done.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Return False
Err:
    End Function

    ''' <summary>
    ''' Reads the account sets of the database in mDBName and returns them as an AcctData table with
    ''' six columns. If the query returns no rows or an error occurs, the empty table assigned at
    ''' the start is returned after a message.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        OnLoadAcct = New DataTable
        On Error GoTo Err

        Dim rsTemp As New DataTable
        Dim sConn As String
        Dim strSQL As String

        ' When bolConWithServer is set the server name from cobServer is used; otherwise IP,
        ' instance and port are used. The same choice is made wherever a connection string is
        ' built.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The three columns are dm, the display text "dm | qc", and qc. The rows are ordered by
        ' dm.
        strSQL = "select distinct dm,"
        strSQL = strSQL & "dm+' | '+qc,"
        strSQL = strSQL & "qc "
        strSQL = strSQL & "from bd_fgs "
        strSQL = strSQL & " ORDER BY 1"


        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        rsTemp = mFormInfo.MyP8Client.GetDataTable()

        Dim dt As New DataTable()
        dt.TableName = "AcctData"

        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        ' The column type is changed right after Add, while the table has no rows, so the enum
        ' value assigned to DBType later is stored as that type.
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        If IsNothing(rsTemp) OrElse rsTemp.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("高达财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To rsTemp.Rows.Count - 1
            ' Rows with a blank dm are skipped, so the returned table can be empty even when
            ' bd_fgs has rows.
            If xFormat(rsTemp.Rows(i)(0)) <> "" Then
                Dim dtr As DataRow = dt.NewRow()
                dtr("ZtBh") = xFormat(rsTemp.Rows(i)(0))
                dtr("ZtName") = xFormat(rsTemp.Rows(i)(2))
                dtr("Database") = mDBName
                dtr("ServerName") = cobServer.Text
                dtr("DBType") = m_DataBaseType
                ' DispName becomes the tree node text. iniTranPar later splits it on "|": for "01
                ' | Main", sCompanyName becomes "Main".
                dtr("DispName") = xFormat(rsTemp.Rows(i)(1))
                dt.Rows.Add(dtr)
            End If
        Next
        OnLoadAcct = dt
        Exit Function
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载所有帐套的数据库
    ''' </summary>
    ''' <returns>已加载的帐套信息</returns>
    ''' <remarks></remarks>
    Private Function OnLoadDB() As ArrayList
        ' Connects to master and asks the library for databases, passing the table name bd_fgs.
        ' OnLoadTree reads element 0 of the result as a DataTable whose first column holds
        ' database names.
        On Error GoTo Err
        Dim dbList As New ArrayList
        ' Preset so that an empty server name returns an empty list without querying.
        OnLoadDB = dbList
        If cobServer.Text = "" Then Exit Function

        Dim strSQL As String
        Dim sConnstring As String

        If bolConWithServer Then
            sConnstring = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnstring = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConnstring
        dbList = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "bd_fgs", 0)
        If dbList.Count = 0 Then
            Call CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        ' Returning here keeps a successful call from running into the error handler below.
        Return dbList
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The year range is reset first. If the query fails, the range stays reset, because the
        ' handler skips the second base call.
        MyBase.OnLoadYear(0, 0)
        Dim iMaxYear, iMinYear As Integer
        On Error GoTo Err

        Dim rsTemp As DataTable
        Dim strSQL As String

        strSQL = ""
        strSQL = "SELECT distinct "
        strSQL = strSQL & " iYear"
        strSQL = strSQL & " FROM cw_pz " & vbNewLine
        strSQL = strSQL & " where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
        strSQL = strSQL & " order by 1"

        ' m_sConn must already point at the selected account's database; OnLoadTreeItem and
        ' iniTranPar set it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        rsTemp = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(rsTemp) OrElse rsTemp.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' Because the query is ordered by iYear, the first row gives the smallest year and the
            ' last row the largest. If no rows come back, both stay 0 and the base receives 0, 0
            ' again.
            iMinYear = rsTemp.Rows(0)(0)
            iMaxYear = rsTemp.Rows(rsTemp.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo Err
        ' The period list is cleared first. A year of 0, or an error, leaves it empty.
        MyBase.OnLoadPeriod(Nothing)

        Dim iYear As Integer
        Dim strSQL As String
        Dim rs
        Dim PeriodList As New ArrayList

        ' The year comes from the form settings, so the year list has to be loaded before this
        ' runs.
        iYear = mFormInfo.iBegYear
        If iYear = 0 Then Exit Function

        strSQL = "SELECT distinct "
        strSQL = strSQL & " mon"
        strSQL = strSQL & " FROM cw_pz " & vbNewLine
        strSQL = strSQL & " where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
        strSQL = strSQL & " and iYear='" & iYear & "'" & vbNewLine
        strSQL = strSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = strSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        rs = mFormInfo.MyP8Client.GetDataTable()

        ' Each distinct mon value for the account and year becomes one entry, in ascending order.
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To rs.Rows.Count - 1
                PeriodList.Add(rs.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(PeriodList)
        Exit Function
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per database found. Each database node gets child nodes for
    ''' its account sets, with the DispName as text and the AcctData row as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        Dim rsAcct As DataTable
        Dim rs As DataTable
        Dim DBResult As ArrayList
        Dim nodeDB, nodeYear, nodeAcct As TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        DBResult = OnLoadDB()
        ' The first element of the OnLoadDB result holds the database names.
        rs = DBResult(0)

        For i As Integer = 0 To rs.Rows.Count - 1
            nodeDB = TVItems.Nodes.Add(rs.Rows(i)(0))
            nodeDB.Tag = rs.Rows(i)(0)
            ' OnLoadAcct reads mDBName, so it is set before each call.
            mDBName = rs.Rows(i)(0)
            rsAcct = OnLoadAcct()
            If IsNothing(rsAcct) OrElse rsAcct.Rows.Count = 0 Then
                ' A database with no account rows keeps its node but no children, and it is not
                ' expanded.
                GoTo Nexti
            End If
            rsAcct.TableName = "AcctData"
            For j As Integer = 0 To rsAcct.Rows.Count - 1
                nodeAcct = nodeDB.Nodes.Add(rsAcct.Rows(j)(5))
                nodeAcct.Tag = rsAcct.Rows(j)
            Next
            nodeDB.Expand()
Nexti:
        Next
        ' Hands the finished tree to the base form to select the first account.
        OnSelectFristAcct(TVItems)

        Exit Sub
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Reacts only to account nodes, whose Tag is the DataRow; database nodes carry a string Tag
    ''' and do nothing here.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sDisp As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mGSNo = vAcct(0)
            mZTNo = vAcct(1)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years are loaded before periods because OnLoadPeriod reads mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else


        End If
    End Sub

    ''' <summary>
    ''' Walks the nodes of a TreeView or TreeNode, passed late-bound as Object. A checked node with
    ''' no children and a DataRow Tag is exported through iniTranPar; any other node is searched
    ''' recursively. The Boolean result is not used by OnTranProc.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim CurrentNode As Windows.Forms.TreeNode
        For Each CurrentNode In e.Nodes
            If CurrentNode.Checked AndAlso CurrentNode.Nodes.Count = 0 AndAlso CurrentNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(CurrentNode)
            Else
                GetNode(CurrentNode)
            End If
        Next

    End Function
    ''' <summary>
    ''' Makes the given account current: it sets the shared fields and connection that the export
    ''' queries read, then starts one base batch. All of this must happen before OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mGSNo = vAcct(0)
        mZTNo = vAcct(1)
        mDBName = vAcct(2)
        ' The company name is the text after the first "|" in the node text, trimmed, or the whole
        ' text when there is no "|".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Checks input, then creates a single-bar progress whose step count comes from clsProStep. It
    ''' exports each checked account through GetNode and finally reports the whole batch through
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Returns False unless the define file and every selected step succeed. OnExportOK is reached
    ''' only when all of them do.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim iRet As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iRet = False

        'Step 1 创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 3 to 5 that is 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()


        ' The account, balance and voucher queries always carry the three auxiliary columns.
        iMaxProjectCount = 3
        'Step 2 内部文件
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only when its file type is selected. A selected step that returns
            ' False, including one cancelled through the progress bar, ends the whole procedure.
            ' The order is period, auxiliary type, auxiliary item, account, balance, voucher.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        iRet = True
        Return iRet
    End Function

    ''' <summary>
    ''' Exports MON, dt1 and dt2 from cw_accmon for the current account and CurYear. It adds one
    ''' progress step and returns False on export failure or cancellation.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim strSQL As String = ""
        OnTranPeriod = False

        'Step 2.1 期间月
        strSQL = "select MON,"
        strSQL = strSQL & "dt1,"
        strSQL = strSQL & "dt2" & vbNewLine
        strSQL = strSQL & "from cw_accmon" & vbNewLine
        strSQL = strSQL & "where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
        strSQL = strSQL & "and iyear='" & CurYear & "'" & vbNewLine
        strSQL = strSQL & "order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then Exit Function
        ' The stop flag is checked after writing, so a cancel is reported as failure, and
        ' OnMyTranProc stops before the next step.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' 辅助核算项目类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        ' The account, balance and voucher exports read this value as the auxiliary column count.
        ' OnMyTranProc also sets it to 3, so it holds when this step is not selected.
        iMaxProjectCount = 3
        OnTranProjectType = False

        ' The three type rows are literals, not read from a table. Their codes D, E and W are the
        ' same codes used in the item, account and balance exports.
        strSQL = "select 'D','部门核算' " & vbNewLine
        strSQL = strSQL & "union all select 'E','个人核算'" & vbNewLine
        strSQL = strSQL & "union all select 'W','往来核算'" & vbNewLine

        strSQL = strSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' 辅助核算明细
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean

        ' Departments come from bd_bm, employees from bd_emp, and dwtx entries from bd_dwtx. The
        ' last three columns are derived only for departments.
        Dim strSQL As String = ""
        OnTranProject = False

        strSQL = "select 'D',"
        strSQL = strSQL & "dm,"
        strSQL = strSQL & "mc,"
        ' The fourth column is the longest other bd_bm code that prefixes this code. For codes 01,
        ' 0101 and 010101, row 010101 gets 0101 and row 01 gets an empty string.
        strSQL = strSQL & "(SELECT isnull(MAX(dm),'') FROM bd_bm WHERE b.dm LIKE dm + '%' and b.dm>dm),"
        ' The fifth column is the number of prefix codes plus one. In the same example, 01 gives
        ' 1, 0101 gives 2 and 010101 gives 3.
        strSQL = strSQL & "(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM bd_bm WHERE b.dm LIKE dm + '%' and b.dm>dm),"
        ' The sixth column is 1 only when no longer code starts with this one, so 010101 gets 1
        ' while 01 and 0101 get 0.
        strSQL = strSQL & "(SELECT case when count(*)=0 then 1 else 0 end FROM bd_bm WHERE dm LIKE b.dm  + '%' and dm>b.dm) "
        strSQL = strSQL & " from bd_bm b " & vbNewLine
        strSQL = strSQL & "union all select 'E',"
        strSQL = strSQL & "dm,"
        strSQL = strSQL & "xm,"
        ' Employee and bd_dwtx rows always get an empty fourth column and 1 in the fifth and sixth
        ' columns.
        strSQL = strSQL & "'',"
        strSQL = strSQL & "1,"
        strSQL = strSQL & "1 "
        strSQL = strSQL & "from bd_emp" & vbNewLine
        strSQL = strSQL & "union all select 'W',"
        strSQL = strSQL & "dwdm,"
        strSQL = strSQL & "dwmc,"
        strSQL = strSQL & "'',"
        strSQL = strSQL & "1,"
        strSQL = strSQL & "1 "
        strSQL = strSQL & "from bd_dwtx "
        strSQL = strSQL & "order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' 科目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean

        Dim strSQL As String = ""
        OnTranAccount = False

        ' Columns are kmdm, kmmc, the first character of kmdm, -1 when yefx is '2' (otherwise 1),
        ' the count of bm, gr and wl flags equal to '1', then D, E or W for each set flag
        ' (otherwise NULL). With bm and wl set, that gives 2, D, NULL, W.
        strSQL = "select kmdm,"
        strSQL = strSQL & "kmmc,"
        strSQL = strSQL & "LEFT(kmdm,1),"
        strSQL = strSQL & "case when yefx='2' then -1 else 1 end,"
        strSQL = strSQL & "case when bm='1' then 1 else 0 end "
        strSQL = strSQL & "+ case when gr='1' then 1 else 0 end "
        strSQL = strSQL & "+ case when wl='1' then 1 else 0 end,"
        strSQL = strSQL & "case when bm='1' then 'D' end ,"
        strSQL = strSQL & "case when gr='1' then 'E' end ,"
        strSQL = strSQL & "case when wl='1' then 'W' end "
        strSQL = strSQL & "from cw_km "
        strSQL = strSQL & "order by 1 "

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' 科目余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        OnTranGLBal = False

        ' One of two forms is chosen according to OnIsZZGLBal: per-period rows with cumulative
        ' figures, or a single opening-balance export.
        If OnIsZZGLBal(mFormInfo) Then  '月初
            For I As Integer = BegPeriod To EndPeriod
                strSQL = " select kmdm as KMDM,"
                strSQL = strSQL & I & " AS QJ "
                strSQL = strSQL & ", isnull(qcje,0) AS QCYE "
                strSQL = strSQL & ", isnull(qcsl,0) AS QCSL "
                strSQL = strSQL & ", isnull(jje,0) AS JFLJJE "
                strSQL = strSQL & ", isnull(dje,0) AS DFLJJE "
                strSQL = strSQL & ", isnull(ssl,0) AS JFLJSL "
                strSQL = strSQL & ", isnull(fsl,0) AS DFLJSL "
                strSQL = strSQL & " from cw_kmhz "
                strSQL = strSQL & "where fgs='" & Replace(mGSNo, "'", "''") & "'"
                strSQL = strSQL & "and iyear='" & CurYear & "' "
                strSQL = strSQL & "and mon =" & I
                strSQL = strSQL & " order by 1,2"

                ' One query is made per period. The flag passed is False for BegPeriod and True
                ' for each later period, so periods 3 to 5 give False, True, True. The progress
                ' step is added only once, after the loop.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, I > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else    '月末
            ' Only opening amounts for BegPeriod are exported. Rows from cw_kmhz carry three empty
            ' auxiliary columns, and the cw_xmhz rows carry bm, gr and wl in those columns,
            ' matching iMaxProjectCount.
            strSQL = "select kmdm,"
            strSQL = strSQL & "'',"
            strSQL = strSQL & "'',"
            strSQL = strSQL & "'',"
            strSQL = strSQL & "isnull(qcje,0),"
            strSQL = strSQL & "isnull(qcsl,0) "
            strSQL = strSQL & "from "
            strSQL = strSQL & "cw_kmhz "
            strSQL = strSQL & "where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
            strSQL = strSQL & "and iyear='" & CurYear & "' " & vbNewLine
            strSQL = strSQL & "and mon =" & BegPeriod & vbNewLine
            strSQL = strSQL & "union all select kmdm,"
            strSQL = strSQL & "bm,"
            strSQL = strSQL & "gr,"
            strSQL = strSQL & "wl,"
            strSQL = strSQL & "isnull(qcje,0),"
            strSQL = strSQL & "isnull(qcsl,0) "
            strSQL = strSQL & "from cw_xmhz " & vbNewLine
            strSQL = strSQL & "where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
            strSQL = strSQL & "and iyear='" & CurYear & "' " & vbNewLine
            strSQL = strSQL & "and mon =" & BegPeriod & vbNewLine
            strSQL = strSQL & "order by 1 "

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' 凭证信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean

        Dim strSQL As String = ""
        OnTranGLVoucher = False

        ' Voucher lines for months BegPeriod through EndPeriod are exported. The first column is
        ' NULL and two columns are fixed at 0. Rows are ordered by pzrq, mon, pzlx, then pzh.
        strSQL = "select null,"
        strSQL = strSQL & "pzrq,"
        strSQL = strSQL & "mon,"
        strSQL = strSQL & "pzlx,"
        strSQL = strSQL & "pzh,"
        strSQL = strSQL & "fj,"
        strSQL = strSQL & "kmdm,"
        ' bmdm, empdm and dwdm fill the three auxiliary columns, in the order D, E, W used
        ' elsewhere.
        strSQL = strSQL & "bmdm,"
        strSQL = strSQL & "empdm,"
        strSQL = strSQL & "dwdm,"
        strSQL = strSQL & "zy,"
        strSQL = strSQL & "ISNULL(j,0),"
        strSQL = strSQL & "ISNULL(d,0),"
        strSQL = strSQL & "0,"
        strSQL = strSQL & "0,"
        strSQL = strSQL & "zdy " & vbNewLine
        strSQL = strSQL & "from dbo.cw_pz " & vbNewLine
        strSQL = strSQL & "where fgs='" & Replace(mGSNo, "'", "''") & "'" & vbNewLine
        strSQL = strSQL & "and iyear ='" & CurYear & "' " & vbNewLine
        strSQL = strSQL & "and mon between " & BegPeriod & " and " & EndPeriod & vbNewLine
        strSQL = strSQL & "order by  2,3,4,5 "


        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' 检查导出文件是否已经选定
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Looks up the numeric value of the file type, obtained with Val, in the shared list of
        ' selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the trimmed table name, prefixed with mDBName and a dot only for Oracle. The alias
    ''' is appended after a space when given. A database type not listed yields an empty name, with
    ''' the alias still appended.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""

        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_DB2 Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

End Class
