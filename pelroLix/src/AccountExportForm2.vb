' Exports financial data from account-set databases on Oracle or SQL Server into export files
' through the frmP8Form base form. OnLoadTree lists the databases that DBExpand.xSQL_FindDB finds
' as tree nodes whose Tag is a DataRow; selecting a node builds m_sConn and loads years and
' periods. OnTranProc walks the checked nodes, and iniTranPar points the shared client at each
' database before calling OnTranBatch. OnMyTranProc writes a define file, then runs the period,
' project-type, project, account, balance and voucher exports in that order, stopping at the first
' failure. These steps share state held in fields: m_sConn, mDBName, CurYear, BegPeriod,
' EndPeriod, vProjKey, iMaxProjectCount and the progress object pAvi. Every table name passes
' through fn_TBName, which adds the database name as a prefix on Oracle.
Imports CommLib
Imports p8Form

Public Class AccountExportForm2
    Inherits frmP8Form

    Private mFormInfo As clsForm = New clsForm
    Private m_vBegDate As Date()
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private vAcct As DataRow
    ''' <summary>
    ''' Dialect switch read by every query builder below; OnLoadTree refreshes it from
    ''' mFormInfo.eDataBaseType, and Oracle builds use nvl/bitand/|| where the other branches use
    ''' isnull/&amp;/+.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private pAvi As clsProgress
    Private m_dbArr As ArrayList() = Nothing
    Private sBegDate, sEndDate, strDate As String
    ''' <summary>
    ''' Year and period range of the export, copied from the base form in OnMyTranProc and spliced
    ''' as literals into the balance and voucher queries.
    ''' </summary>
    Private CurYear, BegPeriod, EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of entries of vProjKey that the query builders read; it decides how many dimension
    ''' columns each account, balance and voucher row carries.
    ''' </summary>
    Private iMaxProjectCount As Integer = 9
    Private i As Integer
    Private s, sBegPeriod As String
    Private TmpData As DataTable
    Private m_sDriver As String
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    ''' <summary>
    ''' Holds the result of xSQL_FindDB; OnLoadAcct reads its first element as a DataTable of
    ''' database names.
    ''' </summary>
    Private SvAcct As ArrayList = New ArrayList
    Private vProjKey As ArrayList = New ArrayList(New String() {"B", "C", "D", "E", "G", "H", "I", "N", "S"})

    ''' <summary>
    ''' The base start routine is called twice: once with Nothing before mFormInfo is configured,
    ''' then again with the configured object. The options allow Oracle, SQL Server and Access, and
    ''' SQL Server is the default.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Returns True only when StartPara is non-empty and the file under its fixed relative path
    ''' exists; that path is then stored in mFormInfo.AcctFile and shown in cobServer. Any runtime
    ''' error jumps to L0 and returns the current value of bOK.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim bOK As Boolean = False

        If StartPara = "" Then
            Return bOK
        End If
        Dim AcctFile As String = StartPara + "\snsoft5\SnWorkSpace.txt"


        If System.IO.File.Exists(AcctFile) Then
            mFormInfo.AcctFile = AcctFile
            bOK = True
            cobServer.Text = AcctFile
        End If

L0:
        Return bOK
    End Function
    ''' <summary>
    ''' Builds the table that OnLoadTree turns into tree nodes, with one row for each non-empty name
    ''' in the first column of the first table returned by xSQL_FindDB for "MONTHLOGB". The server,
    ''' database type and credentials in each row come from the form's current inputs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim acctCount As Long
        Dim the_AcctData As DataTable

        Dim conn As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "MONTHLOGB", 0)
        acctCount = CType(SvAcct(0), DataTable).Rows.Count
        the_AcctData = New DataTable
        the_AcctData.TableName = "AcctData"
        ' Column order matters: other code reads these rows by index, with index 2 (Database) read
        ' by OnLoadTreeItem and iniTranPar and index 7 (DispName) read by OnLoadTree.
        the_AcctData.Columns.Add("ZtBh")
        the_AcctData.Columns.Add("ZtName")
        the_AcctData.Columns.Add("Database")
        the_AcctData.Columns.Add("ServerName")
        the_AcctData.Columns.Add("DBType")
        the_AcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        the_AcctData.Columns.Add("UID")
        the_AcctData.Columns.Add("PWD")
        the_AcctData.Columns.Add("DispName")
        If acctCount > 0 Then
            For i As Integer = 0 To acctCount - 1
                If CType(SvAcct(0), DataTable).Rows(i)(0) <> "" Then
                    Dim the_row As DataRow = the_AcctData.NewRow()
                    ' ZtBh, ZtName, Database and DispName all receive the same database name; e.g.
                    ' a found name "ACC01" yields a node labelled "ACC01" that connects to
                    ' database "ACC01".
                    the_row("ZtBh") = CType(SvAcct(0), DataTable).Rows(i)(0)
                    the_row("ZtName") = CType(SvAcct(0), DataTable).Rows(i)(0)
                    the_row("Database") = CType(SvAcct(0), DataTable).Rows(i)(0)
                    the_row("ServerName") = cobServer.Text
                    the_row("DBType") = m_DataBaseType
                    the_row("UID") = txtUID.Text
                    the_row("PWD") = txtPWD.Text
                    the_row("DispName") = CType(SvAcct(0), DataTable).Rows(i)(0)
                    the_AcctData.Rows.Add(the_row)
                End If
            Next
        Else
            ' Reached when xSQL_FindDB returned no rows; the empty table is still returned, so the
            ' tree stays empty without the error path.
            ModPub.MsgBox("南北帐套数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return the_AcctData

' On error the function returns Nothing, and OnLoadTree then leaves the tree empty.
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Loads the year range of the selected account set and passes it to the base class. Distinct
    ''' years with month &gt; 0 come back in ascending order, so the first row is the earliest year
    ''' and the last row the latest; e.g. years 3, 4 and 5 give (3, 5). With no rows, a message is
    ''' shown and (0, 0) is passed on.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0

        Dim iEndY = 0, iBegY = 0

        sql = "select distinct year "
        sql = sql & " from " & fn_TBName("monthlogb")
        sql = sql & " where month >0"
        sql = sql & " order by 1"

        ' Points the shared client at the database chosen in OnLoadTreeItem; OnLoadPeriod, which
        ' runs next, sends its query without setting the connection itself.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim dt As System.Data.DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegY = dt.Rows(0)(0)
            iEndY = dt.Rows(dt.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBegY, iEndY)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Lists the months with month &gt; 0 recorded in monthlogb for mFormInfo.iBegYear, in
    ''' ascending order, and passes them to the base class. CurYear is set here as a side effect,
    ''' and OnGetPeriodCount reads it later.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sql As String, tep As DataTable = Nothing
        Dim arr As ArrayList = New ArrayList

        CurYear = mFormInfo.iBegYear
        sql = "select distinct month "
        sql = sql & " from " & fn_TBName("monthlogb")
        sql = sql & " where year = " & CurYear
        sql = sql & " and month >0"
        sql = sql & " order by 1"

        mFormInfo.MyP8Client.CommandText = sql
        tep = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tep) = True OrElse tep.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To tep.Rows.Count - 1
                arr.Add(tep.Rows(i)(0))
            Next
        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Rebuilds the tree as one top-level node per account database, labelled with DispName (column
    ''' 7) and tagged with its DataRow. If OnLoadAcct returns Nothing, the tree is left cleared.
    ''' Because the nodes have no children, GetNode treats every checked node as a leaf.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim ds As DataTable = Nothing

        ds = OnLoadAcct()
        If IsNothing(ds) Then Exit Sub
        Dim vItem As TreeNode
        For i As Integer = 0 To ds.Rows.Count - 1
            vItem = TVItems.Nodes.Add(ds.Rows(i)(7))
            vItem.Tag = ds.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Runs when a node is chosen. It builds m_sConn either from the server name or from IP,
    ''' instance and port, depending on bolConWithServer. Then it shows the company name from the
    ''' defs table, falling back to the node text, and loads years before periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If Me.bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            '加载公司信息
            If fn_UserName() <> "" Then
                txtCustName.Text = fn_UserName()
            Else
                txtCustName.Text = e.Text
            End If

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    ''' <summary>
    ''' Returns a two-item list: the number of distinct months with month &gt; 0 in CurYear, then
    ''' the first such month. E.g. months 3 to 12 give [10, 3]. With no rows the default [12, 1] is
    ''' returned. TmpYear is not read; CurYear must already be set, which OnLoadPeriod or
    ''' OnMyTranProc does.
    ''' </summary>
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList

        Dim BegPeriod As Integer
        Dim iMaxPeriod As Integer
        Dim arr As ArrayList = New ArrayList
        Dim ArrRtn As ArrayList = New ArrayList
        Dim sql As String, tep As DataTable = Nothing
        Dim res As ArrayList = New ArrayList

        arr.Add(12)
        arr.Add(1)
        ArrRtn = arr
        sql = "select distinct month "
        sql = sql & " from " & fn_TBName("monthlogb")
        sql = sql & " where year = " & CurYear
        sql = sql & " and month >0"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tep = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tep) = True OrElse tep.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMaxPeriod = tep.Rows.Count
            BegPeriod = tep.Rows(0)(0)
            arr.Clear()
            arr.Add(iMaxPeriod)
            arr.Add(BegPeriod)
            ArrRtn = arr
        End If
        Return ArrRtn


    End Function

    ''' <summary>
    ''' Walks the tree depth-first. e is late-bound, so both the TreeView and a TreeNode work, since
    ''' each exposes Nodes. A checked node with no children and a DataRow tag is exported through
    ''' iniTranPar; any other node is searched recursively, so checked nodes that have children are
    ''' never exported themselves.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        If Not e Is Nothing Then
            For Each vNode As TreeNode In e.Nodes
                If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                    GetNode = True
                    iniTranPar(vNode)
                Else
                    GetNode(vNode)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Prepares one account database for export: it sets vAcct, mDBName and the company name,
    ''' rebuilds m_sConn the same way OnLoadTreeItem does, points the shared client at it, and then
    ''' runs OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the text after the first "|", trimmed; e.g. "01 | Head Office" gives
        ' "Head Office". Text without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If Me.bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()

    End Function
    ''' <summary>
    ''' When OnCheckInput fails, nothing runs. Otherwise it creates a single-bar progress object,
    ''' sets its step count from clsProStep, exports every checked account node and then calls
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then

        Else
            pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
            mFormInfo.TranPgr = pAvi
            Dim vStep As clsProStep = New clsProStep(Me)
            pAvi.xSetProgressStep(vStep.OnGetSetp(), 0)


            GetNode(TVItems)
            OnTranBatchOK()

        End If
    End Function
    ''' <summary>
    ''' Reports whether the export file type i is among the types selected in mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the base form's year, period range, export path and export-info list into fields,
    ''' then writes the define file with a period count of EndPeriod - BegPeriod + 1 (e.g. periods 3
    ''' to 5 give 3).
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRes As Boolean = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolRes = False
        pAvi.xSetTipText("正在创建主文件...")
        ' If any step fails, Exit Function returns False and OnExportOK is never called, so a
        ' partial export is not finalised.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then

            Return bolRes
        Else
            pAvi.xAddStep()
            ' OnTranProjectType sets iMaxProjectCount to 9 and appends the nine keys to vProjKey;
            ' both also start that way where they are declared. The project, account, balance
            ' and voucher exports all loop over them.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                    If Not OnTranPeriod() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                    If Not OnTranProjectType() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                    If Not OnTranProject() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                    If Not OnTranAccount() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                    If Not OnTranGLBal() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                    If Not OnTranGLVoucher() Then Exit Function
                End If
            End If
            mExportClass.OnExportOK()
            bolRes = True

        End If
        Return bolRes
    End Function
    ''' <summary>
    ''' Exports one row per month &gt; 0 from the month table: the month number, its start date and
    ''' its end date. The year is CurYear plus the optional byear/eyear offset. A missing bmonth or
    ''' emonth falls back to the row's month, and a missing bday falls back to day 1.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql = "SELECT month"
            sSql = sSql & ",to_date("
            sSql = sSql & "   to_Char(" & CurYear & " + nvl(byear,0),'0000')"
            sSql = sSql & "   || to_char(nvl(bmonth,month),'00')"
            sSql = sSql & "   || to_char(nvl(bday,1),'00')"
            sSql = sSql & "   ,'yyyymmdd')"
            ' A null eday means the period ends on the last day of its end month: Oracle uses
            ' last_day, and the other branch adds one month to the 1st and subtracts a day. E.g.
            ' month 2 with every column null ends on the last day of February of CurYear.
            sSql = sSql & ",case when eday is null then"
            sSql = sSql & "   last_day(to_date("
            sSql = sSql & "       to_Char(" & CurYear & " + nvl(eyear,0),'0000')"
            sSql = sSql & "       ||to_char(nvl(emonth,month),'00')"
            sSql = sSql & "   ,'yyyymm'))"
            sSql = sSql & " else"
            sSql = sSql & "   to_date("
            sSql = sSql & "       to_char(" & CurYear & " + nvl(eyear,0),'0000')"
            sSql = sSql & "       ||to_char(nvl(emonth,month),'00')"
            sSql = sSql & "       ||to_char(eday,'00')"
            sSql = sSql & "   ,'yyyymmdd')"
            sSql = sSql & " end"
        Else
            ' On the non-Oracle branch the start date is a string built without zero padding, e.g.
            ' Y-2-1 for month 2, while the end date is a datetime.
            sSql = "SELECT month,"
            sSql = sSql & "   convert(varchar(4), " & CurYear & " + isnull(byear,0) )"
            sSql = sSql & "   +'-'+ convert(varchar(2),isnull(bmonth,month))"
            sSql = sSql & "   +'-'+ convert(varchar(2),isnull(bday,1))"
            sSql = sSql & ",case when eday is null then"
            sSql = sSql & "   dateadd(mm,1,"
            sSql = sSql & "   convert(datetime,"
            sSql = sSql & "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
            sSql = sSql & "     +'-'+ convert(varchar(2),isnull(emonth,month))"
            sSql = sSql & "     +'-01')"
            sSql = sSql & "   ) -1"
            sSql = sSql & " else"
            sSql = sSql & "   convert(datetime,"
            sSql = sSql & "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
            sSql = sSql & "     +'-'+ convert(varchar(2),isnull(emonth,month))"
            sSql = sSql & "     +'-'+ convert(varchar(2),eday )"
            sSql = sSql & "   )"
            sSql = sSql & " end"
        End If
        sSql = sSql & " From " & fn_TBName("month")

        sSql = sSql & " where month >0"

        sSql = sSql & " Order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            '------此处是出错退出。
            Exit Function
        Else
            '检查是否取消了
            If pAvi.xStoped Then GoTo L999
            pAvi.xAddStep()
            '检查是否取消结束。

            bolRes = True

        End If
L999:

        Return (bolRes)
    End Function
    ''' <summary>
    ''' Exports the upper-cased substring of TBLNAME and the TBLEXPL text for each dimension table
    ''' listed in tbldef. The tables are matched by the lower-case names '&lt;key&gt;code', e.g.
    ''' 'bcode' for key B.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False

        iMaxProjectCount = 9
        ' vProjKey is a field that starts with these nine keys and is appended to on every
        ' call, so it grows by nine each time. Only the first iMaxProjectCount entries are ever
        ' read.
        ' Position 0 ("B") is special: later queries test it through blevl, while keys 1 to 8
        ' are tested through property bits.
        vProjKey.Add("B")
        vProjKey.Add("C")
        vProjKey.Add("D")
        vProjKey.Add("E")
        vProjKey.Add("G")
        vProjKey.Add("H")
        vProjKey.Add("I")
        vProjKey.Add("N")
        vProjKey.Add("S")
        sSql = "SELECT upper(" & DBExpand.xSQL_SubString(m_DataBaseType, "TBLNAME", "1", "1") & "),TBLEXPL"
        sSql = sSql & " from " & fn_TBName("tbldef")
        sSql = sSql & " where TBLNAME in ("
        For i = 0 To iMaxProjectCount - 1
            If i > 0 Then
                sSql = sSql & ","
            End If

            sSql = sSql & " '" & LCase(vProjKey(i)) & "code'"
        Next
        sSql = sSql & ")"
        sSql = sSql & vbCrLf & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            '------此处是出错退出。
            Exit Function
        Else
            '检查是否取消了
            If pAvi.xStoped Then GoTo L999
            pAvi.xAddStep()
            '检查是否取消结束。

            bolRes = True
        End If
L999:

        Return (bolRes)
    End Function
    ''' <summary>
    ''' Builds one SELECT per dimension key over its &lt;key&gt;CODE table, o, and joins them with
    ''' UNION ALL. Each row gives the key letter, the code and the name, then three subqueries that
    ''' compare codes by prefix. Rows whose code is a single space are skipped.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False


        For i = 0 To iMaxProjectCount - 1
            If sSql <> "" Then
                sSql = sSql & vbCrLf & " union all" & vbCrLf

            End If

            sSql = sSql & " SELECT '" & vProjKey(i) & "'"
            sSql = sSql & "," & vProjKey(i) & "CODE"
            sSql = sSql & "," & vProjKey(i) & "NAME"
            ' The parent is the largest other code that is a prefix of o's code, which is its
            ' longest proper prefix. The count includes o itself and gives the depth. The leaf
            ' flag is 0 when more than one code starts with o's code. E.g. for codes 01, 0101 and
            ' 010101, code 0101 gets parent 01, count 2 and leaf flag 0.
            sSql = sSql & ",(select max(" & vProjKey(i) & "CODE) "
            sSql = sSql & " from " & fn_TBName(vProjKey(i) & "CODE")
            sSql = sSql & " where o." & vProjKey(i) & "CODE like " & vProjKey(i) & "CODE||'%'"
            sSql = sSql & " and " & vProjKey(i) & "CODE <>o." & vProjKey(i) & "CODE)"
            sSql = sSql & ",(select count(*) "
            sSql = sSql & " from " & fn_TBName(vProjKey(i) & "CODE")
            sSql = sSql & " where o." & vProjKey(i) & "CODE like " & vProjKey(i) & "CODE||'%')"
            sSql = sSql & ",(select case when count(*) >1 then 0 else 1 end "
            sSql = sSql & " from " & fn_TBName(vProjKey(i) & "CODE")
            sSql = sSql & " where " & vProjKey(i) & "CODE like o." & vProjKey(i) & "CODE||'%')"

            sSql = sSql & " FROM  " & fn_TBName(vProjKey(i) & "CODE o")
            sSql = sSql & " WHERE " & vProjKey(i) & "CODE <> ' '"

        Next


        sSql = sSql & " ORDER BY 1,2"
        ' Oracle concatenates with ||, and the other dialect here uses +, so the finished text is
        ' rewritten for non-Oracle databases.
        If Not m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql = Replace(sSql, "||", "+")
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            '------此处是出错退出。
            Exit Function
        Else
            '检查是否取消了
            If pAvi.xStoped Then GoTo L999
            pAvi.xAddStep()
            '检查是否取消结束。

            bolRes = True

        End If
L999:

        Return (bolRes)
    End Function
    ''' <summary>
    ''' Exports the chart of accounts. Each row has the code, name, type and dc, then the number of
    ''' dimensions the account uses and one column per dimension key, followed by the parent, levl
    ''' and the detail flag. The last argument passes iMaxProjectCount to the exporter, which
    ''' matches the number of key columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False

        sSql = "SELECT ACODE"
        sSql = sSql & ",ANAME"
        sSql = sSql & ",TYPE"
        sSql = sSql & ",DC"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' Dimension B is detected through blevl > 0, and the others through a non-zero AND of
            ' property with the mask fn_Property reads from BFIELD. E.g. blevl 2 plus bits for C
            ' and D gives a count of 3 and the columns B, C, D, then NULLs.
            sSql = sSql & ",case when nvl(blevl,0)>0 then 1 else 0 end"
            For i = 1 To iMaxProjectCount - 1

                sSql = sSql & " + (case when bitand(property," & fn_Property(vProjKey(i)) & ")<>0  then 1 else 0 end)"

            Next
            sSql = sSql & ",case when nvl(blevl,0)>0 then 'B' else NULL end"
            For i = 1 To iMaxProjectCount - 1

                sSql = sSql & ",case when bitand(property," & fn_Property(vProjKey(i)) & ")<> 0 then '" & vProjKey(i) & "' else NULL end"

            Next
        Else
            sSql = sSql & ",case when isnull(blevl,0)>0 then 1 else 0 end"
            For i = 1 To iMaxProjectCount - 1

                sSql = sSql & " + (case when (property & " & fn_Property(vProjKey(i)) & ") <>0  then 1 else 0 end)"

            Next
            sSql = sSql & ",case when isnull(blevl,0)>0 then 'B' else NULL end"
            For i = 1 To iMaxProjectCount - 1

                sSql = sSql & ",case when (property & " & fn_Property(vProjKey(i)) & ") <> 0 then '" & vProjKey(i) & "' else NULL end"

            Next
        End If
        ' The parent is the largest shorter code that is a prefix of a.acode, which is the longest
        ' such prefix; e.g. with codes 10, 1002 and 100201, account 100201 gets parent 1002.
        sSql = sSql & ",(SELECT MAX(b.acode)"
        sSql = sSql & "FROM " & fn_TBName("ACODE") & " b"
        sSql = sSql & " WHERE a.acode LIKE b.acode ||'%' AND " & DBExpand.xSQL_Len(m_DataBaseType, "b.acode") & " < " & DBExpand.xSQL_Len(m_DataBaseType, "a.acode") & ") AS parent"
        sSql = sSql & ",levl,"
        sSql = sSql & "Case WHEN"
        ' detail is decided by the smallest longer code that starts with a.acode.
        sSql = sSql & " (SELECT MIN(c.acode)"
        sSql = sSql & " FROM " & fn_TBName("ACODE") & " c"
        sSql = sSql & "  WHERE c.acode LIKE a.acode ||'%' AND " & DBExpand.xSQL_Len(m_DataBaseType, "c.acode") & " > " & DBExpand.xSQL_Len(m_DataBaseType, "a.acode") & ")"
        sSql = sSql & "<> '' THEN 0 ELSE 1 END AS detail"
        ' The || to + rewrite runs before FROM and ORDER BY are appended, which contain no ||.
        If Not m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql = Replace(sSql, "||", "+")
        End If

        sSql = sSql & " FROM  " & fn_TBName("ACODE") & " a"

        sSql = sSql & " Order by 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            '------此处是出错退出。
            Exit Function
        Else
            '检查是否取消了
            If pAvi.xStoped Then GoTo L999
            pAvi.xAddStep()
            '检查是否取消结束。

            bolRes = True

        End If
L999:

        Return (bolRes)
    End Function
    ''' <summary>
    ''' Exports general-ledger balances. One branch writes one file section per period; the other
    ''' writes opening balances broken down by dimension. The progress step is added once, after
    ''' either branch finishes.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' For each period i, one query joins two parts. The first gives the debit and credit
            ' sums for month i. The second gives the closing balance of month i - 1 as the opening
            ' amount, with its sign flipped when a child account's dc differs from the ancestor's.
            ' The outer GROUP BY adds the two parts into one row per acode.
            For i = BegPeriod To EndPeriod
                sSql = "SELECT acode,MAX(month),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                sSql = sSql & "  FROM ( "
                sSql = sSql & "  SELECT a.acode as acode,"

                sSql = sSql & i & " as month "
                sSql = sSql & ", 0 as qcye"
                sSql = sSql & ", 0 as qcsl"
                sSql = sSql & ", SUM(rmbdebit) as ljjfje"
                sSql = sSql & ", SUM(rmbcredit) as ljdfje"
                sSql = sSql & ", SUM(qtydebit) as ljjfsl"
                sSql = sSql & ", SUM(qtycredit) as ljdfsl"
                sSql = sSql & "  FROM " & fn_TBName("balance b")
                sSql = sSql & "," & fn_TBName("acode a")
                sSql = sSql & "," & fn_TBName("acode k")
                sSql = sSql & " where b.year= " & CurYear
                sSql = sSql & " and b.month=" & i
                sSql = sSql & " and b.acode=k.acode"
                ' Rolls each posting account k up into every account a whose code is a prefix of
                ' k's code, by comparing a.acode with the first len(a.acode) characters of
                ' k.acode; e.g. a balance on 100201 counts toward 10, 1002 and 100201.
                sSql = sSql & " and a.acode = " & DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(m_DataBaseType, "a.acode"))
                sSql = sSql & " GROUP BY a.acode,b.month  "
                sSql = sSql & " UNION "
                sSql = sSql & "  SELECT a.acode as acode,"

                sSql = sSql & i & " as month "
                sSql = sSql & ", SUM(b.rmbbalance * case when k.dc=a.dc then 1 else -1 end) as qcye"
                sSql = sSql & ", SUM(b.qtybalance * case when k.dc=a.dc then 1 else -1 end) as qcsl"
                sSql = sSql & ", 0 as ljjfje"
                sSql = sSql & ", 0 as ljdfje"
                sSql = sSql & ", 0 as ljjfsl"
                sSql = sSql & ", 0 as ljdfsl"
                sSql = sSql & "  FROM " & fn_TBName("balance b")
                sSql = sSql & "," & fn_TBName("acode a")
                sSql = sSql & "," & fn_TBName("acode k")
                sSql = sSql & " where b.year= " & CurYear
                ' Opening amounts come from the previous month; e.g. BegPeriod 1 reads month 0 of
                ' CurYear.
                sSql = sSql & " and b.month=" & i - 1
                sSql = sSql & " and b.acode=k.acode"
                sSql = sSql & " and a.acode = " & DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(m_DataBaseType, "a.acode"))
                sSql = sSql & " GROUP BY a.acode,b.month) n  "
                sSql = sSql & vbCrLf & " group by acode order by 1"
                ' The first period is written with the append argument False, and each later
                ' period with True, so all periods go to one file type.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then
                    '------此处是出错退出。
                    Exit Function
                Else
                    '检查是否取消了
                    If pAvi.xStoped Then GoTo L999
                End If
            Next
        Else

            ' The first part gives rolled-up, signed totals for month BegPeriod - 1, with
            ' iMaxProjectCount empty dimension columns. The second part adds one row per account
            ' and distinct dimension combination. Both parts produce acode, nine dimension columns
            ' and two amounts, so UNION ALL lines them up.
            sSql = "SELECT a.acode"
            For i = 1 To iMaxProjectCount
                sSql = sSql & ",''"
            Next
            sSql = sSql & ",SUM(b.rmbbalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sSql = sSql & ",SUM(b.qtybalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"

            sSql = sSql & " FROM " & fn_TBName("balance b")
            sSql = sSql & "," & fn_TBName("acode a")
            sSql = sSql & "," & fn_TBName("acode k")
            sSql = sSql & " where b.year= " & CurYear
            sSql = sSql & " and b.month=" & BegPeriod - 1
            sSql = sSql & " and b.acode=k.acode"
            sSql = sSql & " and a.acode = " & DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(m_DataBaseType, "a.acode"))
            sSql = sSql & " GROUP BY a.acode"
            sSql = sSql & vbCrLf & " union all" & vbCrLf
            sSql = sSql & " SELECT a.acode"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                ' A dimension the account uses but whose code is a single space is written as the
                ' literal '无'; a dimension the account does not use becomes NULL.
                sSql = sSql & ",case when nvl(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
                For i = 1 To iMaxProjectCount - 1

                    sSql = sSql & ",case when bitand(a.property," & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"

                Next
            Else
                sSql = sSql & ",case when isnull(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
                For i = 1 To iMaxProjectCount - 1

                    sSql = sSql & ",case when (a.property & " & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"

                Next
            End If
            sSql = sSql & ",sum(b.rmbbalance)"
            sSql = sSql & ",sum(b.qtybalance)"
            sSql = sSql & " FROM " & fn_TBName("balance b")
            sSql = sSql & " ," & fn_TBName("acode a")
            sSql = sSql & " Where year= " & CurYear
            sSql = sSql & " and month=" & BegPeriod - 1
            sSql = sSql & " and a.acode=b.acode"
            ' Limits the second part to accounts that use at least one dimension. Its amounts are
            ' unsigned and not rolled up, because it joins acode directly on b.acode.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql = sSql & " and (nvl(a.blevl,0)>0"
                For i = 1 To iMaxProjectCount - 1
                    sSql = sSql & " or bitand(a.property," & fn_Property(vProjKey(i)) & ")<>0"
                Next
                sSql = sSql & ")"
            Else
                sSql = sSql & " and (isnull(a.blevl,0)>0"
                For i = 1 To iMaxProjectCount - 1
                    sSql = sSql & " or (a.property & " & fn_Property(vProjKey(i)) & ")<>0"
                Next
                sSql = sSql & ")"
            End If
            sSql = sSql & " group by a.acode,a.blevl,a.property"
            ' Grouping by every <key>code column gives one row per distinct dimension combination,
            ' e.g. acode 1122 with customers C1 and C2 yields two rows.
            For i = 0 To iMaxProjectCount - 1
                sSql = sSql & "," & vProjKey(i) & "code"
            Next
            sSql = sSql & vbCrLf & " order by 1"
            ' Sorts by account, then by each dimension column in turn: with nine keys this gives
            ' ORDER BY 1,2,...,10.
            For i = 1 To iMaxProjectCount
                sSql = sSql & "," & i + 1
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                '------此处是出错退出。
                Exit Function
            Else
                '检查是否取消了
                If pAvi.xStoped Then GoTo L999

            End If
        End If


        pAvi.xAddStep()
        bolRes = True
L999:

        Return (bolRes)
    End Function

    ''' <summary>
    ''' Exports every voucher line in CurYear whose month lies between BegPeriod and EndPeriod,
    ''' inclusive. Each row carries a leading NULL, date, month, voucher type name, number,
    ''' appendix, account and nine dimension columns. These are followed by the line text, the
    ''' amount split into debit and credit by vdc = 1 / -1, the quantity split the same way, and the
    ''' preparer.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        Dim bolRes As Boolean = False


        sSql = ""


        sSql = "SELECT NULL"
        sSql = sSql & ",m.vdate"
        sSql = sSql & ",m.month"
        sSql = sSql & ",t.vname"
        sSql = sSql & ",m.vno"
        sSql = sSql & ",m.vappendix"
        sSql = sSql & ",b.acode"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql = sSql & ",case when nvl(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For i = 1 To iMaxProjectCount - 1
                sSql = sSql & ",case when bitand(a.property," & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"
            Next
        Else
            sSql = sSql & ",case when isnull(a.blevl,0)>0 then case when b.bcode = ' ' then '无' else b.bcode end else NULL end"
            For i = 1 To iMaxProjectCount - 1
                sSql = sSql & ",case when (a.property &" & fn_Property(vProjKey(i)) & ")<>0 then case when b." & vProjKey(i) & "code = ' ' then '无' else b." & vProjKey(i) & "code end else NULL end"
            Next
        End If

        sSql = sSql & ",b.expl"

        sSql = sSql & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0")
        sSql = sSql & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0")
        sSql = sSql & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0")
        sSql = sSql & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0")
        sSql = sSql & ",m.vPrepare"
        sSql = sSql & " from " & fn_TBName("hvoucher m")
        sSql = sSql & "," & fn_TBName("ivoucher b")
        sSql = sSql & "," & fn_TBName("vtype t")
        sSql = sSql & "," & fn_TBName("acode a")
        sSql = sSql & " Where b.year= m.year "
        sSql = sSql & " and b.month = m.month"
        sSql = sSql & " and b.vtype = m.vtype"
        sSql = sSql & " and b.vno = m.vno"
        sSql = sSql & " and t.vtype = m.vtype"
        sSql = sSql & " and m.year =" & CurYear
        sSql = sSql & " and a.acode=b.acode"

        sSql = sSql & " and ( m.month between " & BegPeriod & " and " & EndPeriod & ") "

        ' Lines are ordered by month, voucher type, voucher number and line number, which keeps
        ' each voucher's lines together.
        sSql = sSql & " Order by m.month,m.vtype,m.vno,b.ino"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            '------此处是出错退出。
            Exit Function
        Else
            '检查是否取消了
            If pAvi.xStoped Then GoTo L999
            pAvi.xAddStep()
            '检查是否取消结束。

            bolRes = True

        End If
L999:

        Return (bolRes)
    End Function
    ''' <summary>
    ''' Returns the PROPERTY mask for the field '&lt;key&gt;code' from BFIELD, lower-cased, e.g.
    ''' 'ccode' for key C. It returns 0 when no row exists or an error occurs, because the function
    ''' value is set to 0 first. A 0 mask makes every bit test on that dimension false.
    ''' </summary>
    Private Function fn_Property(ByVal tbKey As String) As Long
        On Error GoTo L0

        Dim sql As String, tep As DataTable = New DataTable
        fn_Property = 0
        sql = "select PROPERTY"
        sql = sql & " from " & fn_TBName("BFIELD")
        sql = sql & " where FIELDNAME = '" & LCase(tbKey) & "code'"
        sql = sql & " Order by 1"
        ' Resets the shared client to m_sConn and runs one query per call; the query builders call
        ' this once for each key in each loop.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tep = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tep) = True OrElse tep.Rows.Count = 0 Then
            Return 0
        Else
            Return clsComm.xFormat((tep.Rows(0)(0)), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
L0:
    End Function
    ''' <summary>
    ''' On Oracle, prefixes the name with the selected database name, e.g. "ACC01.monthlogb" or
    ''' "ACC01.balance b" when an alias is embedded; other types get the name unchanged. The alias
    ''' parameter adds " alias" only when non-empty.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Returns the first defname from defs where sysid = 1 and deftype = 0, or "" when there is
    ''' none; on an error it returns Nothing. It also points the shared client at m_sConn.
    ''' </summary>
    Private Function fn_UserName() As String
        On Error GoTo L0

        Dim tep As DataTable = New DataTable
        Dim sql As String = "SELECT defname "
        sql = sql & " from " & fn_TBName("defs")
        sql = sql & " where sysid=1"
        sql = sql & " and deftype=0"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tep = mFormInfo.MyP8Client.GetDataTable()
        If (IsNothing(tep) = True OrElse tep.Rows.Count = 0) Then
            Return ""
        Else
            Return clsComm.xFormat(tep.Rows(0)(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If


L0:
    End Function

End Class
