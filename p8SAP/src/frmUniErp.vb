' Lists the units kept in SQL Server accounting databases and exports the checked units' ledger
' data through the inherited export class. OnLoadDB finds every database holding ZAA010T, and
' OnLoadTree adds one node per database, with child nodes that carry each unit's DataRow.
' Selecting a unit makes OnLoadTreeItem point the shared MyP8Client at that database and load its
' years and months. OnTranProc walks the checked units, and iniTranPar resets the connection,
' table owner and company code before each batch. OnMyTranProc runs the period, project, account,
' balance and voucher steps in a fixed order. Every query depends on the shared fields m_sConn,
' m_Owner and m_CompanyCode being set first, in that order.
Imports CommLib.clsComm
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms
Imports SysProg
Imports CommLib
Imports p8Form

Public Class frmUniErp
    Inherits frmP8Form
    ''' <summary>
    ''' Holds the settings given to the base form and the shared MyP8Client; many methods below
    ''' replace its ConnectionString, so each query sets the connection it needs.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' DataRow of the unit being loaded or exported; column 0 is its MINOR_CD code.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Becomes the single entry of the list that OnTranTableProc passes to the base class.
    ''' </summary>
    Dim m_sFile As String
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These three start from the globals when the form is built, and OnMyTranProc refreshes them
    ''' before each export; OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Used only by xGetSQLValues to build its own P8Client.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim m_sConn As String                '常用连接
    ''' <summary>
    ''' Reset to 0 by OnMyTranProc and OnTranAccount, and passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer  '最大科目级数
    Dim mDBName As String
    ''' <summary>
    ''' Schema owner that fn_TBName puts before every table name; it must be read after m_sConn
    ''' points at the right database.
    ''' </summary>
    Dim m_Owner As String
    Dim m_CompanyCode As String
    ''' <summary>
    ''' Calls the base twice, first with Nothing and then with mFormInfo set to database collection,
    ''' the financial export only and SQL Server only.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Every path returns Nothing, so this form offers no search list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err
        Exit Function
Err:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Ignores the given database list and gives the base a one-item list containing m_sFile.
    ''' </summary>
    Public Overloads Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As System.Object)
        Dim arrRet As New ArrayList
        arrRet.Add(m_sFile)
        MyBase.OnTranTableProc(arrRet, v)
    End Sub
    '数据采集主更新
    Public Overloads Overrides Function OnTranProc() As Boolean
        ' Returns early if OnCheckInput fails. Otherwise it creates the progress bar, sizes it
        ' from clsProStep and runs one batch per checked unit through GetNode. OnTranBatchOK is
        ' called once, after every unit.
        Dim pStep As clsProStep
        '进入数据采集类型选择
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        pStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        ' pAvi must exist before this call, because the export steps reached from each batch call
        ' pAvi.xStoped and pAvi.xAddStep.
        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function
    '获取所有选中的账套
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Recursive walk: a checked node with no children and a DataRow tag is a unit and starts a
        ' batch; every other node is searched through its children. A checked database node does
        ' not select its units; only the checked unit nodes count. The value returned by a
        ' recursive call is not used.
        Dim myNode As TreeNode
        For Each myNode In e.Nodes
            If myNode.Checked AndAlso myNode.Nodes.Count = 0 AndAlso myNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(myNode)
            Else
                GetNode(myNode)
            End If
        Next
    End Function
    '初始化采集参数
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' The unit node's parent is its database node, whose tag is the database name, so the
        ' unit's connection can be built from it.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        mDBName = e.Parent.Tag
        ' Single quotes are doubled so that the code can sit inside the quoted literals of the
        ' balance, period and voucher queries.
        m_CompanyCode = Replace(CStr(vAcct(0)), "'", "''")
        ' The first form connects by server name alone; the second uses the IP, instance and port
        ' fields.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text _
             , txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' Each checked unit may live in a different database, so the connection and the owner of
        ' its tables are read again before its batch runs.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' sGetOwner queries through m_sConn, so it must follow the connection branch above.
        m_Owner = sGetOwner()
        ' Unit node text is "code|name", so "01|Plant" gives the company name "Plant"; text
        ' without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '进入自定义业务流程
        MyBase.OnTranBatch()
    End Function
    '数据单元显示
    Public Overloads Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Any error jumps to ErrP and leaves silently, which can leave the tree only partly built.
        On Error GoTo ErrP
        TVItems.Nodes.Clear()
        Dim arrDB As ArrayList = OnLoadDB()
        ' OnLoadDB returns an empty list when the database lookup fails or finds nothing.
        If arrDB.Count = 0 Then Exit Sub
        Dim DBData As DataTable = CType(arrDB(0), DataTable)
        Dim DBRow As DataTable
        If DBData.Rows.Count = 0 Then Exit Sub
        Dim i As Integer, J As Integer
        Dim MyItem As TreeNode, MyItem1 As TreeNode
        For i = 0 To DBData.Rows.Count - 1
            MyItem = Me.TVItems.Nodes.Add(DBData.Rows(i).Item(0))
            ' A database node's tag is its name as a plain value, not a DataRow; GetNode and
            ' OnLoadTreeItem use this difference to tell database nodes from unit nodes.
            MyItem.Tag = DBData.Rows(i)(0)
            mDBName = DBData.Rows(i)(0)
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text _
                 , txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            ' sGetOwner returns an empty string when its lookup fails, so names for this database
            ' are then left unqualified instead of keeping the previous database's owner.
            m_Owner = ""
            m_Owner = sGetOwner()
            ' OnLoadAcct uses m_sConn and fn_TBName, so it must follow the connection and owner
            ' lookup.
            DBRow = OnLoadAcct()
            ' A database with no units keeps its node but gets no children.
            If IsNothing(DBRow) OrElse DBRow.Rows.Count = 0 Then Continue For
            ' OnLoadTreeItem checks this table name to recognise unit rows.
            DBRow.TableName = "AcctData"
            For J = 0 To DBRow.Rows.Count - 1
                ' Column 1 is "code|name", which the name parsing in iniTranPar and OnLoadTreeItem
                ' depends on.
                MyItem1 = MyItem.Nodes.Add(DBRow.Rows(J).Item(1))
                MyItem1.Tag = DBRow.Rows(J)
            Next
            MyItem.Expand()
        Next
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrP:
    End Sub
    ''' <summary>
    ''' When a unit is selected, this points the shared client at the unit's database and refills
    ''' the year range and month list. The base method runs before and after that work. Errors are
    ''' shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrP
        MyBase.OnLoadTreeItem(Nothing)
        ' Database nodes carry a non-DataRow tag, so selecting one runs only the two base calls.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                e.Nodes.Clear()
                mDBName = e.Parent.Tag
                m_CompanyCode = Replace(CStr(vAcct(0)), "'", "''")
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text _
                     , txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                m_Owner = sGetOwner()
                ' Years are loaded before months, because OnLoadPeriod builds its query from
                ' mFormInfo.iBegYear rather than from a parameter.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrP:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    '显示数据库数据
    Private Function OnLoadDB() As ArrayList
        ' Connects to the master database and asks DBExpand.xSQL_FindDB for the databases that
        ' hold ZAA010T. OnLoadTree reads the first element as a DataTable with the database name
        ' in column 0. The shared client is left pointing at master.
        On Error GoTo ErrP
        OnLoadDB = New ArrayList
        Dim m_sConnMaster As String
        If bolConWithServer Then
            m_sConnMaster = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConnMaster = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text _
             , txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConnMaster
        OnLoadDB = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZAA010T")
        If OnLoadDB.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Exit Function
ErrP:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    '显示科目数据
    Public Function OnLoadAcct() As DataTable
        ' Returns Nothing when no database is selected or the query fails. The subquery finds the
        ' MAJOR_CD of the ZAA010T header row, whose MINOR_CD is '$' and whose CD_NM is the given
        ' literal. The outer query returns that code's detail rows, leaving out the header. For a
        ' detail row with MINOR_CD '01' and CD_NM 'Plant', the columns are '01', '01|Plant' and
        ' 'Plant'.
        On Error GoTo ErrP
        Dim m_sSql As String
        OnLoadAcct = Nothing
        If mDBName = "" Then Exit Function
        m_sSql = "select MINOR_CD,"
        m_sSql = m_sSql & " MINOR_CD + '|' + CD_NM,"
        m_sSql = m_sSql & " CD_NM"
        m_sSql = m_sSql & " from " & fn_TBName("ZAA010T")
        m_sSql = m_sSql & " where MAJOR_CD in ("
        m_sSql = m_sSql & " SELECT MAJOR_CD FROM " & fn_TBName("ZAA010T")
        m_sSql = m_sSql & " where [CD_NM] ='事业场代码' and MINOR_CD='$' )"
        m_sSql = m_sSql & " and MINOR_CD<>'$'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = m_sSql
        OnLoadAcct = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(OnLoadAcct) OrElse OnLoadAcct.Rows.Count = 0 Then
            Exit Function
        End If
        Exit Function
ErrP:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    '获取年度范围
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Resets the base range to 0,0 and then reads the first and last year of the unit's
        ' postings in FAB060T.
        Dim m_sSql As String
        MyBase.OnLoadYear(0, 0)
        m_sSql = "select min(year(ac_dt)),max(year(ac_dt)) "
        m_sSql = m_sSql & " from " & fn_TBName("FAB060T")
        m_sSql = m_sSql & " where COMP_CD = '" & m_CompanyCode & "'"
        m_sSql = m_sSql & " order by 1"
        mFormInfo.MyP8Client.CommandText = m_sSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim rsYear As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' MIN and MAX without GROUP BY return one row even when the unit has no postings, so this
        ' message appears only when GetDataTable returns Nothing; otherwise null years are passed
        ' through xFormat.
        If IsNothing(rsYear) OrElse rsYear.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
        Else
            iStartYear = xFormat(rsYear.Rows(0)(0), clsComm.iDataFormat.iInteger)
            iEndYear = xFormat(rsYear.Rows(0)(1), clsComm.iDataFormat.iInteger)
            MyBase.OnLoadYear(iStartYear, iEndYear)
        End If

    End Function

    ''' <summary>
    ''' The argument is ignored. The method lists the distinct months that have postings in the
    ''' year, so postings in January and March give the list {1, 3}. It does not set
    ''' ConnectionString and relies on the connection left by OnLoadYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim m_sSql As String
        Dim rs As Object
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        m_sSql = "select distinct month(ac_dt) "
        m_sSql = m_sSql & " from " & fn_TBName("FAB060T")
        m_sSql = m_sSql & " where COMP_CD = '" & m_CompanyCode & "'"
        m_sSql = m_sSql & " and year(ac_dt)=" & CurYear
        m_sSql = m_sSql & " order by 1"
        mFormInfo.MyP8Client.CommandText = m_sSql
        rs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            Dim i As Integer
            For i = 0 To rs.Rows.Count - 1
                arr.Add(rs.Rows(i).Item(0))
            Next
            MyBase.OnLoadPeriod(arr)
        End If
    End Function
    ''' <summary>
    ''' Writes twelve monthly periods for CurYear without any SQL. Like every export step below, it
    ''' returns False if the export fails or the user stops the progress bar; otherwise it advances
    ''' the progress bar one step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        sSql = ""
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        sSql = ""
        ' An empty query is passed, so the export class alone decides what this file holds;
        ' OnTranProject does the same.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        sSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports the chart of accounts from FAA040T, leaving out one-character codes. The columns
    ''' are: code, name, first character as category, direction (-1 when baln_fg is 2, else 1), 0,
    ''' parent, level and leaf flag. The parent is the largest shorter code that is a prefix. For
    ''' codes 1001, 100101 and 10010101, the row 10010101 has prefixes 1001 and 100101, so its
    ''' parent is 100101 and its level is 2+1=3. Row 1001 gets parent '', level 1 and leaf flag 0,
    ''' because longer codes start with it.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        iMaxProjectCount = 0
        sSql = "SELECT distinct accnt,"
        sSql = sSql & " ac_d_nm,"
        sSql = sSql & " left(accnt,1)," '科目类别
        sSql = sSql & " case when baln_fg=2 then -1 else 1 end," '方向
        sSql = sSql & " 0 ,"
        sSql = sSql & " (SELECT isnull(MAX(accnt),'') FROM " & fn_TBName("FAA040T")
        sSql = sSql & " WHERE len(accnt)<>1 and b.accnt LIKE accnt + '%' and b.accnt>accnt),"
        sSql = sSql & " (SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM " & fn_TBName("FAA040T")
        sSql = sSql & " WHERE len(accnt)<>1 and b.accnt LIKE accnt + '%' and b.accnt>accnt),"
        sSql = sSql & " (SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("FAA040T")
        sSql = sSql & " WHERE len(accnt)<>1 and accnt LIKE b.accnt + '%' and accnt>b.accnt)"
        sSql = sSql & " FROM " & fn_TBName("FAA040T", "b")
        sSql = sSql & " where len(accnt)<>1 "
        sSql = sSql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Balances are built from two sources: year-opening amounts in fac010t, at ac_dt equal to
    ''' CurYear followed by "01", and postings in FAB060T. Both are rolled up to every account whose
    ''' code is a prefix of the posted code. Which of the two layouts below is used depends on
    ''' clsFormExpand.OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query per period, from BegPeriod to EndPeriod; every query after the first is
            ' appended to the same file.
            For i = BegPeriod To EndPeriod
                ' For period 1, the opening balance is the year opening, and the debit and credit
                ' columns hold January's postings, where dr_cr 1 is a debit and dr_cr 2 is a
                ' credit.
                If i = 1 Then
                    sSql = "Select v.accnt, "
                    sSql = sSql & i & ","
                    sSql = sSql & " sum(v.qcje),"
                    sSql = sSql & " sum(v.qcsl),"
                    sSql = sSql & " sum(v.jfje),"
                    sSql = sSql & " sum(v.dfje),"
                    sSql = sSql & " sum(v.jfsl),"
                    sSql = sSql & " sum(v.dfsl)"
                    sSql = sSql & " from ("
                    sSql = sSql & " select a.accnt,"
                    ' Each opening amount is negated when its own baln_fg is 2, and the sum is
                    ' negated again when the parent account's baln_fg is 2.
                    sSql = sSql & " sum(b.tamt*(case when b.baln_fg=2 then -1 else 1 end))*(case when a.baln_fg=2 then -1 else 1 end) as qcje,"
                    sSql = sSql & " 0 as qcsl,"
                    sSql = sSql & " 0 as jfje,"
                    sSql = sSql & " 0 as dfje,"
                    sSql = sSql & " 0 as jfsl,"
                    sSql = sSql & " 0 as dfsl"
                    sSql = sSql & " from " & fn_TBName("FAA040T", "a")
                    sSql = sSql & " left join " & fn_TBName("fac010t", "b")
                    sSql = sSql & " on b.accnt like a.accnt + '%' "
                    sSql = sSql & " where b.ac_dt='" & CurYear & "01' "
                    sSql = sSql & " and b.COMP_CD='" & m_CompanyCode & "'"
                    sSql = sSql & " and len(a.accnt)<>1 "
                    sSql = sSql & " group by a.accnt,a.baln_fg "
                    sSql = sSql & " union all "
                    sSql = sSql & " select upper(b.accnt),"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " sum(case when a.dr_cr=1 then amt else 0 end),"
                    sSql = sSql & " sum(case when a.dr_cr=2 then amt else 0 end),0,0 "
                    sSql = sSql & " from " & fn_TBName("FAB060T", "a")
                    sSql = sSql & " left join " & fn_TBName("FAA040T", "b")
                    sSql = sSql & " on upper(a.accnt) like upper(b.accnt) + '%' "
                    sSql = sSql & " where year(a.ac_dt)=" & CurYear
                    sSql = sSql & " and month(a.ac_dt)=" & i
                    sSql = sSql & " and a.COMP_CD='" & m_CompanyCode & "'"
                    sSql = sSql & " and len(b.accnt)<>1 "
                    sSql = sSql & " group by upper(b.accnt) ) v "
                    sSql = sSql & " left join " & fn_TBName("FAA040T", "a")
                    sSql = sSql & " on v.accnt=a.accnt "
                    sSql = sSql & " group by v.accnt,a.baln_fg"
                    sSql = sSql & " order by 2,1"
                Else
                    ' For a later period i, the opening balance is the year opening plus the
                    ' debits minus the credits of months 1 to i-1, multiplied by the account's
                    ' direction sign. For example, a baln_fg 2 account with an opening of 100 and,
                    ' in months 1 and 2, debits of 30 and credits of 50 opens period 3 at 100 +
                    ' (30 − 50) × (−1) = 120. Month i's own postings fill the dy columns, and
                    ' every quantity is 0.
                    sSql = "Select v.accnt,"
                    sSql = sSql & i & ","
                    sSql = sSql & " sum(v.qcje)+(sum(v.jfje)-sum(v.dfje))*(case when a.baln_fg=2 then -1 else 1 end),"
                    sSql = sSql & " sum(v.qcsl)+(sum(v.jfsl)-sum(v.dfsl))*(case when a.baln_fg=2 then -1 else 1 end),"
                    sSql = sSql & " sum(v.dyjfje),"
                    sSql = sSql & " sum(v.dydfje),"
                    sSql = sSql & " sum(v.dyjfsl),"
                    sSql = sSql & " sum(v.dydfsl)"
                    sSql = sSql & " from ("
                    sSql = sSql & " select a.accnt,"
                    sSql = sSql & " sum(b.tamt*(case when b.baln_fg=2 then -1 else 1 end))*(case when a.baln_fg=2 then -1 else 1 end) as qcje,"
                    sSql = sSql & " 0 as qcsl,"
                    sSql = sSql & " 0 as jfje,"
                    sSql = sSql & " 0 as dfje,"
                    sSql = sSql & " 0 as jfsl,"
                    sSql = sSql & " 0 as dfsl,"
                    sSql = sSql & " 0 as dyjfje,"
                    sSql = sSql & " 0 as dydfje,"
                    sSql = sSql & " 0 as dyjfsl,"
                    sSql = sSql & " 0 as dydfsl"
                    sSql = sSql & " from " & fn_TBName("FAA040T", "a")
                    sSql = sSql & " left join " & fn_TBName("fac010t", "b")
                    sSql = sSql & " on b.accnt like a.accnt + '%' "
                    sSql = sSql & " where b.ac_dt='" & CurYear & "01' "
                    sSql = sSql & " and b.COMP_CD='" & m_CompanyCode & "'"
                    sSql = sSql & " and len(a.accnt)<>1 "
                    sSql = sSql & " group by a.accnt,a.baln_fg "
                    sSql = sSql & " union all "
                    sSql = sSql & " select upper(b.accnt),"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " sum(case when a.dr_cr=1 then amt else 0 end),"
                    sSql = sSql & " sum(case when a.dr_cr=2 then amt else 0 end),0,0,0,0,0,0 "
                    sSql = sSql & " from " & fn_TBName("FAB060T", "a")
                    sSql = sSql & " left join " & fn_TBName("FAA040T", "b")
                    sSql = sSql & " on upper(a.accnt) like upper(b.accnt) + '%' "
                    sSql = sSql & " where year(a.ac_dt)=" & CurYear
                    sSql = sSql & " and month(a.ac_dt) between 1 and " & i - 1
                    sSql = sSql & " and a.COMP_CD='" & m_CompanyCode & "'"
                    sSql = sSql & " and len(b.accnt)<>1 "
                    sSql = sSql & " group by upper(b.accnt) "
                    sSql = sSql & " union all "
                    sSql = sSql & " select upper(b.accnt),"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " 0,"
                    sSql = sSql & " sum(case when a.dr_cr=1 then amt else 0 end),"
                    sSql = sSql & " sum(case when a.dr_cr=2 then amt else 0 end),0,0"
                    sSql = sSql & " from " & fn_TBName("FAB060T", "a")
                    sSql = sSql & " left join " & fn_TBName("FAA040T", "b")
                    sSql = sSql & " on upper(a.accnt) like upper(b.accnt) + '%' "
                    sSql = sSql & " where year(a.ac_dt)=" & CurYear
                    sSql = sSql & " and month(a.ac_dt) = " & i
                    sSql = sSql & " and a.COMP_CD='" & m_CompanyCode & "'"
                    sSql = sSql & " and len(b.accnt)<>1 "
                    sSql = sSql & " group by upper(b.accnt) "
                    sSql = sSql & ") v "
                    sSql = sSql & " left join " & fn_TBName("FAA040T", "a")
                    sSql = sSql & " on v.accnt=a.accnt "
                    sSql = sSql & " group by v.accnt,a.baln_fg"
                    sSql = sSql & " order by 2,1"
                End If
                ' The append flag is False only for the first period, so the file is started fresh
                ' on the first pass.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i <> BegPeriod) Then
                    Exit Function
                End If
            Next
            ' A stop request is checked only after every period has been written.
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else '不计本年累计
            ' In this layout a single query gives each account's opening balance for BegPeriod:
            ' the year opening alone when BegPeriod is 1, or the year opening plus the movements
            ' of months 1 to BegPeriod-1 otherwise.
            If BegPeriod = 1 Then
                sSql = "select a.accnt,"
                sSql = sSql & " sum(b.tamt*(case when b.baln_fg=2 then -1 else 1 end))*(case when a.baln_fg=2 then -1 else 1 end),"
                sSql = sSql & " 0 "
                sSql = sSql & " from " & fn_TBName("FAA040T", "a")
                sSql = sSql & " left join " & fn_TBName("fac010t", "b")
                sSql = sSql & " on b.accnt like a.accnt + '%' "
                sSql = sSql & " where b.ac_dt='" & CurYear & "01' "
                sSql = sSql & " and b.COMP_CD='" & m_CompanyCode & "'"
                sSql = sSql & " and len(a.accnt)<>1 "
                sSql = sSql & " group by a.accnt,a.baln_fg "
                sSql = sSql & " order by 1"
            Else
                sSql = "Select v.accnt,sum(v.qcje)+(sum(v.jfje)-sum(v.dfje))*(case when a.baln_fg=2 then -1 else 1 end),"
                sSql = sSql & " sum(v.qcsl)+(sum(v.jfsl)-sum(v.dfsl))*(case when a.baln_fg=2 then -1 else 1 end)"
                sSql = sSql & " from ("
                sSql = sSql & " select a.accnt,"
                sSql = sSql & " sum(b.tamt*(case when b.baln_fg=2 then -1 else 1 end))*(case when a.baln_fg=2 then -1 else 1 end) as qcje,"
                sSql = sSql & " 0 as qcsl,"
                sSql = sSql & " 0 as jfje,"
                sSql = sSql & " 0 as dfje,"
                sSql = sSql & " 0 as jfsl,"
                sSql = sSql & " 0 as dfsl"
                sSql = sSql & " from " & fn_TBName("FAA040T", "a")
                sSql = sSql & " left join " & fn_TBName("fac010t", "b")
                sSql = sSql & " on b.accnt like a.accnt + '%' "
                sSql = sSql & " where b.ac_dt='" & CurYear & "01' "
                sSql = sSql & " and b.COMP_CD='" & m_CompanyCode & "'"
                sSql = sSql & " and len(a.accnt)<>1 "
                sSql = sSql & " group by a.accnt,a.baln_fg "
                sSql = sSql & " union all "
                sSql = sSql & " select upper(b.accnt),"
                sSql = sSql & " 0,"
                sSql = sSql & " 0,"
                sSql = sSql & " sum(case when a.dr_cr=1 then amt else 0 end),"
                sSql = sSql & " sum(case when a.dr_cr=2 then amt else 0 end),0,0 "
                sSql = sSql & " from " & fn_TBName("FAB060T", "a")
                sSql = sSql & " left join " & fn_TBName("FAA040T", "b")
                sSql = sSql & " on upper(a.accnt) like upper(b.accnt) + '%' "
                sSql = sSql & " where year(a.ac_dt)=" & CurYear
                sSql = sSql & " and month(a.ac_dt) between 1 and " & BegPeriod - 1
                sSql = sSql & " and a.COMP_CD='" & m_CompanyCode & "'"
                sSql = sSql & " and len(b.accnt)<>1 "
                sSql = sSql & " group by upper(b.accnt) ) v "
                sSql = sSql & " left join " & fn_TBName("FAA040T", "a")
                sSql = sSql & " on v.accnt=a.accnt "
                sSql = sSql & " group by v.accnt,a.baln_fg"
                sSql = sSql & " order by 1"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Exports one line per FAB060T posting of the unit in the selected year and month range,
    ''' upper-casing the account code. A dr_cr of 1 fills the debit column and 2 fills the credit
    ''' column; any other value leaves both at 0. Rows are sorted by date, then month, then asl_no.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        sSql = ""
        sSql = "select null,"
        sSql = sSql & " a.ac_dt,"
        sSql = sSql & " month(a.ac_dt),"
        sSql = sSql & " '',"
        sSql = sSql & " a.asl_no,"
        sSql = sSql & " 0,"
        sSql = sSql & " upper(a.accnt),"
        sSql = sSql & " a.rmk,"
        sSql = sSql & " case when a.dr_cr=1 then amt else 0 end,"
        sSql = sSql & " case when a.dr_cr=2 then amt else 0 end,"
        sSql = sSql & " 0,"
        sSql = sSql & " 0,"
        sSql = sSql & " ''"
        sSql = sSql & " from " & fn_TBName("FAB060T", " a")
        sSql = sSql & " where year(a.ac_dt)= " & CurYear
        sSql = sSql & " and month(a.ac_dt) between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " and a.COMP_CD='" & m_CompanyCode & "'"
        sSql = sSql & " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '开始采集数据总入口
    Public Overrides Function OnMyTranProc() As Boolean
        ' Refreshes the year, periods, export path and export choices from the globals, then
        ' writes the main definition file. Its period count is EndPeriod − BegPeriod + 1, so
        ' periods 3 to 5 give 3. The enabled steps then run in a fixed order, and the first
        ' failure stops the rest. Any error is logged and the method returns False.
        On Error GoTo Err
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo _
         , EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Accounts are exported before balances and vouchers; OnTranAccount resets
            ' iMaxProjectCount, which the later steps receive.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached only when every enabled step succeeded.
        mExportClass.OnExportOK()
        Return True
Err:
        xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of file types chosen for
        ' export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' The name is trimmed, prefixed with the owner if one is known, and followed by the alias.
    ''' With owner dbo, ("FAA040T", "a") gives "dbo.FAA040T a"; with no owner it gives "FAA040T a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = sTableName
        If m_Owner <> "" Then
            fn_TBName = m_Owner & "." & sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Uses the SQL Server catalog views sysobjects and sysusers to find the user that owns ZAA010T
    ''' in the database named by m_sConn. Returns an empty string when no row is found or the query
    ''' fails.
    ''' </summary>
    Public Function sGetOwner() As String
        On Error GoTo Err
        Dim sSql As String
        sGetOwner = ""
        sSql = "select sysusers.name from sysobjects ,sysusers Where sysobjects.uid = sysusers.uid and sysobjects.name ='ZAA010T'"
        sGetOwner = xGetSQLValues(sSql)
        Exit Function
Err:
    End Function
    Private Function xGetSQLValues(ByVal sSQL As String) As String
        On Error GoTo Err
        ' A separate client is built here, so the shared MyP8Client keeps its connection and
        ' command text. The first value of the result is returned as text, and an empty result or
        ' an error gives an empty string.
        Dim rs As P8Client = New P8Client(m_DataBaseType)
        Dim sRet As String
        xGetSQLValues = ""
        rs.ConnectionString = m_sConn
        rs.CommandText = sSQL
        sRet = xFormat(rs.GetValue)
        If sRet <> "" Then
            Return sRet
        End If
        Exit Function
Err:
    End Function
End Class
