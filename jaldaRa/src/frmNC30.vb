' Lists the databases on a server that hold a BD_CORP table and builds a three-level tree of
' database, company and ledger. It then exports the checked ledgers' periods, customer data,
' subjects, balances and vouchers to files through mExportClass. OnLoadTree fills the tree, and
' selecting a ledger leaf loads its years and periods through OnLoadYear and OnLoadPeriod.
' OnTranProc starts a progress helper whose WorkProc walks the checked leaves. For each leaf,
' iniTranPar rewrites the shared fields vAcct, m_PK_Corp, mDBName and the client connection string
' before handing over to OnTranBatch. OnMyTranProc runs the chosen financial exports in a fixed
' order, and every SQL builder depends on m_DataBaseType and mDBName through fn_TBName, so those
' must be set first.
Imports CommLib
Imports CommLib.clsExportTran

Public Class frmNC30

#Region " 点NC30窗体 开始根据需要导出的FORM "
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date  ''//取账务起用时间
    Private m_sConn As String = "" ''//当前数据源的连接串
    Private mDBName As String = "" ''//当前数据源的名称
    Private m_PK_Corp As String = ""
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Row taken from a ledger leaf's Tag; OnLoadYear reads Item(5), the year-and-month column
    ''' built by OnLoadAcct.
    ''' </summary>
    Private vAcct As DataRow
    Private TranPgr As SysProg.AsyncHelper ''//导出数据显示进度条
    ''' <summary>
    ''' Cleared at the start of each OnMyTranProc run.
    ''' </summary>
    Private m_dbArr() As Collections.ArrayList = Nothing
    Dim CurYear As Integer    '//当前账务年
    Dim BegPeriod As Integer  '//起始期间
    Dim EndPeriod As Integer  '//结束期间
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As Collections.ArrayList
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level i is also the period counter of the per-period loop in OnTranGLBal.
    ''' </summary>
    Dim i As Integer, s As String
    Dim sBegPeriod As String
    Dim TmpData As DataTable
    Dim sql As String = ""
    ''' <summary>
    ''' Running total filled by the recursive OnGetAcctCount; OnGetSetp resets it to zero before
    ''' each count.
    ''' </summary>
    Dim iAcctCount As Integer = 0
    Dim m_PK_StartAccPeriod As String
    Dim m_StartAccYear As String
    ''' <summary>
    ''' Key of the first year row read by OnLoadYear; both OnLoadPeriod and OnTranPeriod filter
    ''' months by it.
    ''' </summary>
    Dim m_PK_AccPeriod As String
    Dim sBD_Accsubj As String
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first started with Nothing, then again once mFormInfo holds the supported
        ' database types, the database collect type, the finance and inventory export groups and
        ' the Oracle default.
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_DB2}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' The body is empty, so the function returns the Boolean default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
    End Function
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function
    ''' <summary>
    ''' Counts the file types the user kept, out of those belonging to the selected export groups.
    ''' Example: with only finance selected (six types) and two of them unchecked in
    ''' mclsExportFileType, the count goes 6 → 4.
    ''' </summary>
    Private Function xGetStepValues() As Integer
        Dim Count As Integer
        Dim arr As New Collections.ArrayList
        With mArrExportInfo
            If .Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                arr.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
                arr.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
                arr.Add(Val(clsExportTran.eExportFileType.iExportProject))
                arr.Add(Val(clsExportTran.eExportFileType.iExportAccount))
                arr.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
                arr.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
            End If
            If .Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                arr.Add(Val(clsExportTran.eExportFileType.iExportICCate))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICType))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICItem))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICStock))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICBussType))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICBal))
                arr.Add(Val(clsExportTran.eExportFileType.iExportICList))
                arr.Add(Val(clsExportTran.eExportFileType.iExportIC_Buy))
                arr.Add(Val(clsExportTran.eExportFileType.iExportIC_Sale))
            End If

            Count = arr.Count
            For i As Integer = 0 To arr.Count - 1
                ' Val is applied on both sides here and in CheckExportFile, so the Contains
                ' comparisons use the same numeric form.
                If mclsExportFileType.mArrExportFileType.Contains(Val(arr.Item(i))) = False Then
                    Count -= 1
                End If
            Next
        End With
        Return Count

    End Function

    ''' <summary>
    ''' Recurses through every node; only a checked node with no children whose Tag is a DataRow (a
    ''' ledger leaf) is counted. Any other node, including an unchecked leaf, is searched, and an
    ''' empty Nodes collection simply ends that branch.
    ''' </summary>
    Private Function OnGetAcctCount(ByVal e) As Boolean


        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                iAcctCount += 1
            Else
                OnGetAcctCount(n)
            End If
        Next n

    End Function
    ''' <summary>
    ''' Steps = (file types + 1) × format factor × checked ledgers. With six file types the base is
    ''' 7; the month format over one year multiplies by 13, and two ledgers give 7 × 13 × 2 = 182. A
    ''' zero ledger count leaves the product unchanged.
    ''' </summary>
    Private Function OnGetSetp() As Integer
        Dim iReturn As Integer = 0
        Dim shengchengyongshi As Integer '//生成一个用户需要的时间
        Dim iPeriodCount As Integer = 0
        Dim iTranYearCount As Integer = 0
        Dim iTranPeriodCount As Integer = 0
        Dim i As Integer = 0
        Dim arr As Collections.ArrayList
        shengchengyongshi = xGetStepValues() + 1
        iAcctCount = 0
        ' Leaves the number of checked ledgers in iAcctCount, and that number becomes the
        ' multiplier below.
        OnGetAcctCount(TVItems)

        iReturn = iAcctCount
        For i = iBegYear To iEndYear
            iTranYearCount += 1
            ' OnGetPeriodCount returns 13 months and 4 quarters for every year, so two years give
            ' iPeriodCount 26 and iTranPeriodCount 8; the quarter format with six file types then
            ' yields 7 × 8 = 56 before the ledger factor.
            arr = OnGetPeriodCount(i)
            iPeriodCount += arr.Item(0)
            iTranPeriodCount += arr.Item(1)
        Next i
        If m_CurCollectFormat = clsMenu.eCollectFormat.Month Then
            shengchengyongshi *= iPeriodCount
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then
            shengchengyongshi *= iTranPeriodCount
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
            ' iTranYearCount stays 0 only when iBegYear is later than iEndYear, and the guard
            ' keeps the step count from dropping to zero.
            If iTranYearCount <> 0 Then
                shengchengyongshi *= iTranYearCount
            End If
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            shengchengyongshi *= 1
        End If
        If iReturn <> 0 Then
            shengchengyongshi *= iReturn
        End If
        Return shengchengyongshi
    End Function

    ''' <summary>
    ''' Any runtime error jumps to L1, which ends the sub without a message, so the tree keeps
    ''' whatever nodes were added so far.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L1
        ' m_DataBaseType is set only here, and fn_TBName and every dialect branch read it, so the
        ' tree must be loaded before any SQL is built.
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim dc As DataTable
        Dim dcr As DataTable
        Dim dca As DataTable
        Dim e1 As TreeNode
        Dim e2 As TreeNode
        Dim e3 As TreeNode
        Dim dbArr As Collections.ArrayList
        Dim I, J, K As Integer

        TVItems.Nodes.Clear()
        dbArr = OnLoadDB()

        ' Item(0) is expected to be a table of database names; an empty list from OnLoadDB makes
        ' this raise and falls through to L1.
        dc = dbArr.Item(0)

        If dc.Rows.Count = 0 Then
            Exit Sub
        End If
        For I = 0 To dc.Rows.Count - 1
            e1 = New TreeNode
            e1.Text = dc.Rows(I).Item(0)
            e1.Tag = dc.Rows(I).Item(0)
            TVItems.Nodes.Add(e1)
            ' mDBName must hold the current database before OnLoadCorp, which builds the
            ' connection and the Oracle schema prefix from it.
            mDBName = dc.Rows(I).Item(0)
            dcr = OnLoadCorp()

            If IsNothing(dcr) = True OrElse dcr.Rows.Count = 0 Then
                Continue For
            End If
            For J = 0 To dcr.Rows.Count - 1
                e2 = New TreeNode
                ' Column 3 is the code|name text and column 2 is pk_corp; the corp node's Tag is
                ' later read back as m_PK_Corp.
                e2.Text = dcr.Rows(J).Item(3)
                e2.Tag = dcr.Rows(J).Item(2)
                e1.Nodes.Add(e2)
                ' OnLoadAcct filters by m_PK_Corp, so it has to be assigned before the call.
                m_PK_Corp = dcr.Rows(J).Item(2)
                dca = OnLoadAcct()

                If IsNothing(dca) = True OrElse dca.Rows.Count = 0 Then
                    Continue For
                End If
                dca.TableName = "AcctData"
                For K = 0 To dca.Rows.Count - 1
                    e3 = New TreeNode
                    e3.Text = dca.Rows(K).Item(1)
                    ' The leaf Tag is the whole DataRow; the DataRow type test is how the rest of
                    ' the class tells ledger leaves from database and company nodes.
                    e3.Tag = dca.Rows(K)
                    e2.Nodes.Add(e3)
                Next
            Next
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
L1:
    End Sub
    ''' <summary>
    ''' Selecting a leaf restores the full ledger context from the tree (row, company key from the
    ''' parent, database name from the grandparent) before years and periods reload; other nodes are
    ''' ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo L1
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            m_PK_Corp = e.Parent.Tag
            mDBName = e.Parent.Parent.Text
            ' OnLoadYear reads vAcct and builds SQL with mDBName, so the three assignments above
            ' must come first.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
        Exit Sub
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Connects to the "master" catalogue either by server name or by IP, instance and port. If
    ''' both server name and IP are empty it returns an empty list without connecting.
    ''' </summary>
    Private Function OnLoadDB() As Collections.ArrayList
        On Error GoTo L1
        Dim arrResult As New Collections.ArrayList
        OnLoadDB = arrResult
        If cobServer.Text = "" And txtIP.Text = "" Then
            Return arrResult
        End If

        Dim sConn As String
        If bolConWithServer Then
            ' The server-name form passes empty instance and port.
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn

        arrResult = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "BD_CORP", 0)
        If arrResult.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return arrResult
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Builds a connection to mDBName, stores it in m_sConn and in m_GetTableConn as
    ''' "connection||database", then lists the companies that have accounts and are not deleted
    ''' (dr=0). It returns Nothing when there are no rows or an error occurs.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L1
        Dim dt As DataTable = Nothing
        If mDBName = "" Then
            Return dt
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        m_GetTableConn = m_sConn + "||" + mDBName
        Dim sQry As String = "Select unitcode "
        sQry &= " , unitname "
        sQry &= " , pk_corp "
        ' Oracle and DB2 join strings with ||, other types with +; the result is the code|name
        ' text shown on company nodes.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle OrElse m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            sQry &= " , unitcode || '|' || unitname"
        Else
            sQry &= " , unitcode + '|' + unitname"
        End If
        sQry &= " from " + fn_TBName("bd_corp")
        sQry &= " where ishasaccount = 'Y'"
        sQry &= " and dr=0"
        sQry &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sQry
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            Exit Function
        Else
            Return dt
        End If
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' On Oracle the table is qualified with mDBName as schema, e.g. "gl_balance" with alias "b"
    ''' becomes "mDBName.gl_balance b"; on SQL Server and DB2 the bare name is used.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)

        Dim y As String = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            y = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            y = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            y = mDBName + "." + sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            y = sTableName
        End If

        ' Callers that need no alias may put it inside sTableName instead, as OnLoadAcct does with
        ' "SM_CREATECORP c".
        If sAliasName <> "" Then
            y = y + " " + sAliasName
        End If
        Return y
    End Function
    ''' <summary>
    ''' Returns seven columns whose positions matter: 1 is the unit name used as leaf text and 5 is
    ''' ACCOUNTYEAR joined with ACCOUNTMONTH, later read as vAcct.Item(5). The rows are those of
    ''' SM_CREATECORP for m_PK_Corp with funccode '2002'. It returns Nothing on no rows or on error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L1

        Dim dt As DataTable = Nothing
        Dim sQry As String
        sQry = "Select ''"
        sQry &= ",b.unitname"
        sQry &= ",''"
        sQry &= ",b.PK_CURRENCY"
        sQry &= ",''"
        ' SQL Server concatenates with +, and any other type falls to ||.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sQry &= ",ACCOUNTYEAR + ACCOUNTMONTH"
        Else
            sQry &= ",ACCOUNTYEAR||ACCOUNTMONTH"
        End If
        sQry &= ",''"
        sQry &= " from " + fn_TBName("SM_CREATECORP c")
        sQry &= "," + fn_TBName("bd_corp b")
        sQry &= " where b.pk_corp = '" & m_PK_Corp & "'"
        sQry &= " and c.pk_corp = '" & m_PK_Corp & "'"
        sQry &= " and c.funccode = '2002' "
        sQry &= " order by 1"

        mFormInfo.MyP8Client.CommandText = sQry
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            Exit Function
        Else
            Return dt
        End If
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Builds the ledger's connection, then reads every undeleted accounting-year row sorted by
    ''' year. The first row supplies the first year and m_PK_AccPeriod, and the last row supplies
    ''' the last year. If no rows come back a message is shown and the base receives 0, 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iFirstYear, iLastYear As Integer
        On Error GoTo L1
        MyBase.OnLoadYear(0, 0)
        Dim sQry As String
        sQry = "Select  unitname"
        sQry &= " from " + fn_TBName("bd_corp")
        sQry &= " where ishasaccount = 'Y' and pk_corp='" & m_PK_Corp & "'"
        sQry &= " and dr=0"
        sQry &= " order by 1"

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sQry

        ' vAcct must already be set; a Nothing row raises here and goes to L1.
        m_PK_StartAccPeriod = vAcct.Item(5)
        sQry = "select p.pk_accperiod, p.periodyear "
        sQry &= " from " + fn_TBName("bd_accperiod", "p")
        sQry &= " where  p.dr=0"
        sQry &= " order by 2"
        mFormInfo.MyP8Client.CommandText = sQry
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iFirstYear = dt.Rows(0).Item(1)
            m_PK_AccPeriod = dt.Rows(0).Item(0)
            iLastYear = dt.Rows(dt.Rows.Count - 1).Item(1)
        End If
        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' ipea is never given a value before the test, so it is always 12: the loop runs 0 to 12 and
    ''' counts 13 periods, and Math.Ceiling(12 / 3) gives 4 quarters. TmpYear and ipe do not affect
    ''' the result.
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As Collections.ArrayList
        Dim iReturn As Integer
        Dim ipe As Integer
        Dim ipea As Integer
        Dim arr As New Collections.ArrayList
        Dim iPeriodCount As Integer = 0 '//月份个数
        Dim iTranPeriodCount As Integer = 0 '//季度只生成一个
        Dim TmpPeriod As Integer
        iReturn = 0
        TmpPeriod = 0
        ipe = mFormInfo.iBegYear
        If ipea <= 0 Then ipea = 12
        For TmpPeriod = 0 To ipea - iReturn

            iPeriodCount += 1
        Next TmpPeriod
        iTranPeriodCount = Math.Ceiling((ipea - iReturn) / 3)
        arr.Add(iPeriodCount)
        arr.Add(iTranPeriodCount)
        Return arr
    End Function
    ''' <summary>
    ''' Loads the month codes of m_PK_AccPeriod, leaving out adjustment months (isadj='Y') and
    ''' deleted rows, and passes them to the base. An empty result passes Nothing instead of an
    ''' empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L1
        MyBase.OnLoadPeriod(Nothing)
        Dim dtsource As DataTable = Nothing
        Dim sQry As String
        Dim periods As New Collections.ArrayList
        sQry = "select month "
        sQry &= " from " + fn_TBName("bd_accperiodmonth")
        sQry &= " where pk_accperiod = '" & m_PK_AccPeriod & "'"
        If mFormInfo.iBegYear = m_StartAccYear Then
            ' Keeps only the last four characters of the year-and-month value taken from
            ' vAcct.Item(5), compared as text with the month column.
            sQry &= " and month >= '" & Strings.Right(m_PK_StartAccPeriod, 4) & "'"
        End If
        sQry &= " and (isadj<>'Y' or isadj is null)"
        sQry &= " and (dr=0 or dr is null)"
        sQry &= " order by 1"

        mFormInfo.MyP8Client.CommandText = sQry

        dtsource = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtsource) = True OrElse dtsource.Rows.Count = 0 Then
            periods = Nothing
        Else
            Dim i As Integer
            For i = 0 To dtsource.Rows.Count - 1
                periods.Add(dtsource.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(periods)
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Adds the database name (the grandparent node's text) once per checked ledger leaf, so two
    ''' ledgers in one database add that name twice.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As Collections.ArrayList) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then

                TmpdbArr.Add(n.Parent.Parent.Text)
            Else
                GetTranTable(n, TmpdbArr)
            End If
        Next n
    End Function
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim dbArr3 As New Collections.ArrayList
        ' The incoming dbname list is not used; the base receives the databases of the checked
        ' leaves instead.
        GetTranTable(TVItems, dbArr3)
        MyBase.OnTranTableProc(dbArr3, v)
    End Sub
    ''' <summary>
    ''' Visits checked ledger leaves in tree order and runs a full export for each one in turn.
    ''' Every call overwrites the same shared fields, so ledgers cannot be processed in parallel.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next n
    End Function
    ''' <summary>
    ''' Switches the class to one ledger. The account row, company key and database name come from
    ''' the leaf and its ancestors, and the company name is the part after "|" when the text
    ''' contains one. It then rebuilds the connection on mFormInfo.MyP8Client before OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean


        vAcct = e.Tag
        m_PK_Corp = e.Parent.Tag
        mDBName = e.Parent.Parent.Text

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean

        ' Nothing starts if input checks fail, and the transfer controls stay enabled.
        If Not OnCheckInput() Then Exit Function
        EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        ' Both handlers are attached before RunWorkerAsync so the completion callback cannot be
        ' missed.
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' The step total comes from ProgStepManage.GetStep, and mFormInfo keeps the same helper so
        ' other code reports progress into it.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' An exception's message is stored in e.Result for CompleteProc; Finally runs even on the
    ''' early Return, so the progress display is always disposed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
            Return
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Controls are re-enabled first in every case; a non-empty Result is shown as an error and
    ''' OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the base's current year and period range into fields shared by the export helpers,
    ''' writes the main define file, then runs the checked finance exports in fixed order. The first
    ''' failure or stop returns False, and a runtime error is logged to the export folder and also
    ''' returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        Dim Ok As Boolean = False
        Dim iDefine As Boolean

        m_dbArr = Nothing


        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1

        Ok = False
        TranPgr.SetTipText("正在创建主文件...")
        ''创建主文件
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s, 0, 0, "", "") = False Then
            Return Ok
        Else
            TranPgr.AddStep()
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' AndAlso skips an export that was not chosen; a chosen export returning False ends
            ' the run before OnExportOK.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso OnTranPeriod() = False Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso OnTranProjectType() = False Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso OnTranProject() = False Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso OnTranAccount() = False Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso OnTranGLBal() = False Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso OnTranGLVoucher() = False Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
        Exit Function
L1:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Exports month, start and end date for m_PK_AccPeriod, skipping adjustment and deleted
    ''' months. Like the other exporters it returns True only when the file was written and the user
    ''' has not pressed stop; either failure leaves the default False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False
        sSQl = "SELECT month "
        sSQl &= ",begindate"
        sSQl &= ",enddate"
        sSQl = sSQl & " from " + fn_TBName("bd_accperiodmonth")
        sSQl = sSQl & " where pk_accperiod = '" & m_PK_AccPeriod & "'"
        sSQl &= " and (isadj<>'Y' or isadj is null)"
        sSQl &= " and (dr = 0 or dr is null)"
        sSQl &= " Order by 1 "
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQl, TranPgr, False, 1, "") = False Then

        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If



    End Function
    ''' <summary>
    ''' DISTINCT collapses one constant row per bd_corp record into a single 'WL' type row, as long
    ''' as bd_corp has any rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False
        sSQl = "SELECT  distinct 'WL' "
        sSQl &= ",'往来核算'"
        sSQl = sSQl & " from " + fn_TBName("bd_corp")

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQl, TranPgr, False, 1, "") = False Then

        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If


    End Function
    ''' <summary>
    ''' Exports customers of this company, of '0001' or with empty pk_corp, plus one placeholder row
    ''' '往来单位代码丢失' that balances use when a customer code is missing.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False
        sSQl = "SELECT distinct 'wl',custcode"
        sSQl &= ",custname"
        sSQl &= ",''"
        sSQl &= ",1"
        sSQl &= ",1"
        sSQl = sSQl & " FROM  " + fn_TBName("bd_cubasdoc")
        sSQl = sSQl & " where (pk_corp = '" & m_PK_Corp & "' or pk_corp ='0001' or pk_corp= '')"
        sSQl &= " and   dr = 0"
        sSQl &= " union all"
        sSQl &= " SELECT distinct 'wl','往来单位代码丢失'"
        sSQl &= ",'往来单位代码丢失'"
        sSQl &= ",''"
        sSQl &= ",1"
        sSQl &= ",1"
        ' The placeholder row needs a FROM on Oracle (dual) and on DB2 (bd_corp, reduced to one
        ' row by DISTINCT); SQL Server accepts a SELECT without FROM.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQl &= " FROM  dual"
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            sSQl = sSQl & " FROM  " + fn_TBName("bd_corp")
        End If

        sSQl &= " ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQl, TranPgr, False, 1, "") = False Then

        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If


    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False

        ' The balance and voucher exports also pass iMaxProjectCount, which OnMyTranProc also
        ' sets to 1, so they see 1 even when this export is not selected.
        iMaxProjectCount = 1
        sSQl = "SELECT a.subjcode"
        sSQl &= ",a.subjname"
        sSQl &= ",t.typeindex"
        ' Direction is +1 when balanorient is 1 and -1 otherwise.
        sSQl &= ",case when a.balanorient = 1 then 1 else -1 end"
        ' The correlated subquery gives 1 when any assist item of the subject points at
        ' pk_cubasdoc and 0 when none does. It yields NULL when the subject has no assist rows at
        ' all.
        sSQl &= ",(select max(case  when i.TABLEPKNAME='pk_cubasdoc' then 1 else 0 end) fIsCust"
        sSQl = sSQl & " from " + fn_TBName("bd_subjass", "s")
        sSQl = sSQl & " , " + fn_TBName("bd_bdinfo", "i")
        sSQl &= " where s.pk_bdinfo = i.pk_bdinfo"
        sSQl &= " and a.pk_accsubj = s.pk_accsubj"
        sSQl &= " group by s.pk_accsubj"
        sSQl &= ")"
        sSQl = sSQl & " FROM " + fn_TBName("bd_accsubj", "a")
        sSQl = sSQl & ", " + fn_TBName("bd_subjtype", "t")
        sSQl = sSQl & " where a.PK_CORP = '" & m_PK_Corp & "'"
        sSQl &= " and   a.dr = 0"
        sSQl &= " and   a.pk_subjtype = t.pk_subjtype"
        sSQl &= " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQl, TranPgr, False, iMaxProjectCount, "") = False Then

        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If

    End Function
    ''' <summary>
    ''' Two modes chosen by OnIsZZGLBal: one result set per period from BegPeriod to EndPeriod, or
    ''' opening balances before BegPeriod split by customer.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False
        Dim iMax As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            i = BegPeriod
            iMax = EndPeriod
            ' Each pass exports one period's query and adds one progress step; a failed export or
            ' a stop ends the function with False.
            While i <= iMax
                sSQl = "SELECT subjcode"
                sSQl = sSQl & ",qj "
                sSQl &= " ,sum(qcje)"
                sSQl = sSQl & " ,sum(qcsl)"
                sSQl = sSQl & " ,sum(jf)"
                sSQl = sSQl & " ,sum(df)"
                sSQl = sSQl & " ,sum(jfsl)"
                sSQl = sSQl & " ,sum(dfsl)"
                sSQl = sSQl & " from ("
                sSQl &= "SELECT p.subjcode"
                sSQl = sSQl & "," + CStr(i) + " qj "
                ' Amounts are rolled up to every ancestor subject p whose code prefixes a.subjcode
                ' (the subject itself included). Example: with balanorient 2, debit 100 and credit
                ' 30 give -1 × 70 = -70.
                sSQl &= " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
                sSQl &= " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
                sSQl &= " ,0 jf"
                sSQl &= " ,0 df"
                sSQl &= " ,0 jfsl"
                sSQl &= " ,0 dfsl"
                sSQl = sSQl & " FROM " + fn_TBName("gl_balance", "b")
                sSQl = sSQl & " ," + fn_TBName("bd_accsubj", "a")
                sSQl = sSQl & " ," + fn_TBName("bd_accsubj", "p")
                sSQl = sSQl & " where a.PK_CORP = '" + m_PK_Corp + "'"
                sSQl &= " and p.PK_CORP = a.PK_CORP"
                sSQl &= " and b.PK_CORP = a.PK_CORP"
                sSQl &= " and a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                    sSQl &= " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQl &= " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                    ' DB2 tests the prefix with substr and length instead of LIKE.
                    sSQl &= " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If
                sSQl = sSQl & " and b.year = '" + Format(CurYear, "0000") + "'"
                ' Year and period are compared as zero-padded text, e.g. period 3 becomes '03'.
                sSQl = sSQl & " and b.period = '" + Format(i, "00") + "'"
                sSQl = sSQl & " and (b.dr = 0 or b.dr is null)"
                sSQl &= " group by p.pk_accsubj,p.subjcode,p.balanorient"
                ' The second half lists the raw debit, credit and quantity columns under the same
                ' ancestor subjects; the outer GROUP BY sums both halves per subject and period.
                sSQl &= vbCrLf & " UNION ALL " & vbCrLf
                sSQl = sSQl & " SELECT p.subjcode"
                sSQl = sSQl & "," + CStr(i) + " qj "
                sSQl &= " ,0 qcje"
                sSQl &= " ,0 qcsl"
                sSQl &= " ,b.localdebitamount jf"
                sSQl &= " ,b.localcreditamount df"
                sSQl &= " ,b.debitquantity jfsl"
                sSQl &= " ,b.creditquantity dfsl"
                sSQl = sSQl & " FROM " + fn_TBName("gl_balance", "b")
                sSQl = sSQl & " ," + fn_TBName("bd_accsubj", "a")
                sSQl = sSQl & " ," + fn_TBName("bd_accsubj", "p")
                sSQl = sSQl & " where a.PK_CORP = '" + m_PK_Corp + "'"
                sSQl &= " and p.PK_CORP = a.PK_CORP"
                sSQl &= " and b.PK_CORP = a.PK_CORP"
                sSQl &= " and a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                    sSQl &= " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQl &= " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                    sSQl &= " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If
                sSQl = sSQl & " and b.year = '" + Format(CurYear, "0000") + "'"
                sSQl = sSQl & " and b.period = '" + Format(i, "00") + "'"
                sSQl = sSQl & " and (b.dr = 0 or b.dr is null)"
                sSQl = sSQl & " ) a"

                sSQl &= " group by subjcode,qj"
                sSQl &= " order by 1,2"
                ' The first period writes the file anew (append False) and later periods append to
                ' it (True).
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQl, TranPgr, False, 1, "") = False Then
                        Exit Function
                    Else
                        If TranPgr.Stoped Then Exit Function
                        TranPgr.AddStep()
                    End If
                Else
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQl, TranPgr, True, 1, "") = False Then
                        Exit Function
                    Else
                        If TranPgr.Stoped Then Exit Function
                        TranPgr.AddStep()
                    End If
                End If
                i += 1
            End While
        Else
            sSQl = "SELECT p.subjcode,''"

            sSQl &= " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
            sSQl &= " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
            sSQl = sSQl & " FROM " + fn_TBName("bd_accsubj", "a")
            sSQl = sSQl & " ," + fn_TBName("bd_accsubj", "p")
            sSQl = sSQl & " ," + fn_TBName("gl_balance", "b")
            sSQl = sSQl & " where a.PK_CORP = '" + m_PK_Corp & "'"
            sSQl &= " and p.PK_CORP = a.PK_CORP"
            sSQl &= " and b.PK_CORP = a.PK_CORP"
            sSQl &= " and a.pk_accsubj = b.pk_accsubj"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQl &= " and a.subjcode Like p.subjcode + '%'"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQl &= " and a.subjcode Like p.subjcode || '%'"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                sSQl &= " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
            End If
            sSQl = sSQl & " and b.year = '" & Format(CurYear, "0000") & "'"
            ' Text comparison on padded values: BegPeriod 3 gives '03', so only periods sorting
            ' before '03' in the current year are summed.
            sSQl = sSQl & " and b.period < '" + Format(BegPeriod, "00") & "'"
            sSQl &= " and b.dr = 0"
            sSQl &= " group by p.pk_accsubj,p.subjcode,p.balanorient"
            sSQl &= vbCrLf
            sSQl &= " UNION ALL "
            ' The second half repeats the opening amounts per subject and customer code through
            ' gl_freevalue. A NULL valuecode is replaced by the placeholder exported by
            ' OnTranProject, and the first half's '' column marks the subject-level total.
            sSQl &= " SELECT a.subjcode"
            sSQl &= " ,case when f.valuecode is null then '往来单位代码丢失' else f.valuecode end"

            sSQl &= " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
            sSQl &= " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"

            sSQl = sSQl & " FROM " + fn_TBName("bd_accsubj", "a")
            sSQl = sSQl & " ," + fn_TBName("gl_balance", "b")
            sSQl = sSQl & " ," + fn_TBName("gl_freevalue") + " f"
            sSQl = sSQl & " ," + fn_TBName("bd_bdinfo") + " i"
            sSQl = sSQl & " where a.PK_CORP = '" + m_PK_Corp + "'"
            sSQl &= " and b.PK_CORP = a.PK_CORP"
            sSQl &= " and i.TABLEPKNAME='pk_cubasdoc'"
            sSQl &= " and a.pk_accsubj = b.pk_accsubj"
            sSQl &= " and b.assid = f.freevalueid"
            sSQl &= " and f.checktype = i.pk_bdinfo"
            sSQl = sSQl & " and b.year = '" + Format(CurYear, "0000") & "'"
            sSQl = sSQl & " and b.period < '" + Format(BegPeriod, "00") & "'"
            sSQl = sSQl & " and b.dr = 0"
            sSQl = sSQl & " group by a.pk_accsubj,a.subjcode,a.balanorient,f.valuecode"
            sSQl &= " Order By 1,2"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQl, TranPgr, False, iMaxProjectCount, "") = False Then
                Exit Function
            Else
                If TranPgr.Stoped Then Exit Function
                TranPgr.AddStep()
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Exports detail lines of undiscarded, undeleted vouchers of the company in CurYear between
    ''' BegPeriod and EndPeriod, excluding voucher kinds 2 and 255. The customer code comes from a
    ''' correlated subquery on the line's assid.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQl As String = ""
        Dim Ok As Boolean = False
        sSQl = "SELECT ''"
        sSQl = sSQl & ",v.prepareddate"
        sSQl = sSQl & ",v.period"
        sSQl = sSQl & ",t.vouchtypename"
        sSQl = sSQl & ",v.no"
        sSQl = sSQl & ",v.attachment"
        sSQl = sSQl & ",a.subjcode"
        sSQl = sSQl & ",(select f.valuecode "
        sSQl = sSQl & " from " + fn_TBName("gl_freevalue", "f")
        sSQl = sSQl & ", " + fn_TBName("bd_bdinfo", "i")
        sSQl = sSQl & " where f.freevalueid = d.assid"
        sSQl = sSQl & " and f.checktype = i.pk_bdinfo"
        sSQl = sSQl & " and i.TABLEPKNAME='pk_cubasdoc' "
        sSQl = sSQl & " and f.dr=0"
        sSQl = sSQl & ")"
        sSQl = sSQl & ",d.explanation"
        sSQl = sSQl & ",d.localdebitamount"
        sSQl = sSQl & ",d.localcreditamount"
        sSQl = sSQl & ",d.debitquantity"
        sSQl = sSQl & ",d.creditquantity"
        sSQl = sSQl & ",1"
        sSQl = sSQl & " FROM " + fn_TBName("gl_voucher", "v")
        sSQl = sSQl & ", " + fn_TBName("gl_detail", "d")
        sSQl = sSQl & ", " + fn_TBName("bd_voucherType", "t")
        sSQl = sSQl & ", " + fn_TBName("bd_accsubj", "a")
        sSQl = sSQl & " where v.pk_corp ='" + m_PK_Corp & "'"
        ' Unlike the balance queries, the year is compared without Format, as CurYear's plain
        ' text.
        sSQl = sSQl & " and v.year = '" & CurYear & "'"
        sSQl = sSQl & " and v.period between '" + Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQl = sSQl & " and v.voucherkind <> 2 "
        sSQl = sSQl & " and v.voucherkind <> 255 "
        sSQl = sSQl & " and v.DISCARDFLAG='N'"
        sSQl = sSQl & " and v.dr=0"
        sSQl = sSQl & " and d.dr=0"
        sSQl = sSQl & " and v.pk_voucher = d.pk_voucher"
        sSQl = sSQl & " and v.pk_vouchertype = t.pk_vouchertype"
        sSQl = sSQl & " and d.pk_accsubj = a.pk_accsubj"
        ' Ordering by voucher key then detail key keeps each voucher's lines together and in entry
        ' order in the file.
        sSQl = sSQl & " order by v.pk_voucher,d.pk_detail"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQl, TranPgr, False, iMaxProjectCount, "") = False Then

        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If

    End Function
#End Region
End Class
