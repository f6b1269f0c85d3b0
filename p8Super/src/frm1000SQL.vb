' Lists the accounting databases on a SQL Server instance, lets the user pick one or more of them,
' and exports each chosen database's periods, projects, accounts, balances and vouchers to export
' files. OnLoadTree fills the tree from the master database. Selecting a node runs OnLoadTreeItem,
' which sets vAcct and then loads years and periods from AM_SYSPARAM. OnTranProc starts a
' background run in which WorkProc visits each checked node and calls OnTranBatch. OnMyTranProc
' opens the chosen database and runs the export steps in a fixed order. All queries share
' mFormInfo.MyP8Client, whose ConnectionString and CommandText each caller resets before running.
Imports SysProg.SysProgress
Imports p8Form
Imports CommLib

Public Class frm1000SQL
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the shared query client, so
    ''' any method that queries it changes the connection that later callers will see.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm()
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row from the selected or checked node's Tag. Column 0 holds the database name that
    ''' OnLoadYear and OnMyTranProc connect to.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Created again on each run in OnTranProc. Every export step checks Stoped to abort and calls
    ''' AddStep only after it succeeds.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the globals and are reset in OnMyTranProc.
    ''' OnLoadYear overwrites BegPeriod with the database's STARTMONTH.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Fixed to SQL Server. It is used for the define file and for the probe client in fn_Check.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 on each run and passed as the count argument to several exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim iItemCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    Dim m_sConn, m_DataConn As String
    Dim sVersion As String
    Dim BegDate, EndDate As String
    Dim m_Curdbname, GetZTDB As String
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is first started with Nothing, then with mFormInfo configured for database
    ''' collection, financial export only and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' An empty StartPara puts the local host name into the server box and returns False. A
    ''' non-empty StartPara becomes the server name and returns True. An error jumps to L0 and keeps
    ''' the initial False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        Dim HostName As String
        If StartPara = "" Then
            HostName = System.Net.Dns.GetHostName()
            If HostName <> "" Then
                cobServer.Text = HostName
            End If
        Else
            HostName = StartPara
            cobServer.Text = HostName
            Return True
        End If
        Return False
L0:
    End Function

    ''' <summary>
    ''' Ignores dbname and passes the base a one-element list that holds m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim fs As New ArrayList
        fs.Add(m_sFile)
        MyBase.OnTranTableProc(fs, v)
    End Sub

    ''' <summary>
    ''' Returns False if input validation fails. Otherwise it disables the controls and wires
    ''' WorkProc and CompleteProc before RunWorkerAsync, so the handlers are in place when work
    ''' starts. It also shares the helper through mFormInfo so the base code can reach the same
    ''' progress object.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Return False
        EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler Me.TranPgr.DoWork, AddressOf Me.WorkProc
        AddHandler Me.TranPgr.RunWorkerCompleted, AddressOf Me.CompleteProc
        Me.TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        Me.TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker and visits top-level nodes in order. For each checked node it sets vAcct
    ''' and sCompanyName the same way OnLoadTreeItem does, then calls OnTranBatch. An exception
    ''' stops the remaining nodes and puts its message into e.Result. The progress display is
    ''' disposed in either case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            For i = 0 To Me.TVItems.Nodes.Count - 1
                If Me.TVItems.Nodes(i).Checked = True Then
                    vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag) = True, "", Me.TVItems.Nodes(i).Tag)
                    ' Text "code | Name" gives sCompanyName "Name". Text without "|" is used whole
                    ' after trimming.
                    If InStr(Me.TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(Me.TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(Me.TVItems.Nodes(i).Text)
                    End If
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            Me.TranPgr.DisposeProgress()
        End Try

    End Sub

    ''' <summary>
    ''' A non-null Result is treated as an error message: it is shown and OnTranBatchOK is skipped.
    ''' Controls are re-enabled first in both cases.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Connects to master through either the server name or the IP box, depending on
    ''' bolConWithServer. For the eAcct style it keeps only databases that contain an aa_credence
    ''' user table. For other styles it uses xSQL_FindDB and then attaches each database's
    ''' COMPANYNAME. The resulting table is handed to the base to build the nodes.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim i As Integer
        Dim sSQL As String = ""

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        Dim TmpDt As Object
        Dim TopCount As Integer
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            sSQL = " Select name "
            sSQL += " from sysdatabases "
            ' The names are compared in upper case, so system databases are excluded whatever
            ' their letter case.
            sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sSQL += " Order by name "

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            TmpDt = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(TmpDt) = False AndAlso TmpDt.rows.count = 0 Then
                MsgBox("当前SQLServer中不存在数据库。", MsgBoxStyle.Critical)
                Exit Sub
            End If
            sSQL = ""
            For TopCount = 0 To TmpDt.rows.count - 1
                    If sSQL <> "" Then
                        sSQL += vbCrLf & " union all "
                    End If
                    ' One branch per database: it returns that database's name as n1, n2 and n3
                    ' only when its sysobjects holds a user table aa_credence. With databases A
                    ' and B where only B has the table, the union yields the single row
                    ' 'B','B','B'.
                    sSQL += " select '" & TmpDt.rows(TopCount).item("name") & "' n1" & ",'" & TmpDt.rows(TopCount).item("name") & "' n2" & ",'" & TmpDt.rows(TopCount).item("name") & "' n3 from " & TmpDt.rows(TopCount).item("name") & ".dbo.sysobjects "
                    sSQL += " where lower(name) ='aa_credence' and type ='U'"
            Next
            If sSQL <> "" Then
                ' Appended once after the whole union, so it sorts the combined rows by the first
                ' column.
                sSQL = sSQL & " order by 1"
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            TmpDt = mFormInfo.MyP8Client.GetDataTable()
            ' If no database had the table, the master connection is rebuilt and xSQL_FindDB
            ' searches for AA_Credence instead. Element 0 of its result becomes the table.
            If IsNothing(TmpDt) = False AndAlso TmpDt.rows.count = 0 Then
                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                TmpDt = CommLib.DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "AA_Credence", 0)(0)
            End If
        Else
            TmpDt = CommLib.DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "AA_Credence", 0)(0)
        End If

        If mFormInfo.eCollectStyle <> clsComm.eCollectStyle.eAcct Then
            sSQL = ""
            For i = 0 To TmpDt.rows.count - 1
                ' Each database is probed first. Only those whose AM_SYSPARAM can be read join the
                ' union, because one unreadable database would make the whole combined query fail.
                If fn_Check("select top 1 DATAVALUE from [" & TmpDt.rows(i).item(0) & "]..AM_SYSPARAM", m_sConn) Then
                    If sSQL <> "" Then
                        sSQL &= " union all "
                    End If
                    ' Each branch returns the database name and a scalar subquery for its
                    ' COMPANYNAME value, which is NULL when that parameter is absent.
                    sSQL = sSQL & "Select '" & TmpDt.rows(i).item(0) & "'"

                    sSQL &= ",(select DATAVALUE "
                    sSQL &= " from [" & TmpDt.rows(i).item(0) & "]..AM_SYSPARAM"
                    sSQL &= " WHERE upper(NAME)='COMPANYNAME')"

                End If
            Next
            If sSQL <> "" Then
                sSQL = sSQL & " order by 1"
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            TmpDt = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(TmpDt) = False AndAlso TmpDt.rows.count = 0 Then
                MsgBox("无速达财务软件帐套信息!", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If
        MyBase.OnLoadTree(TmpDt)
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Clears the node's children, then loads years before periods. That order matters because
    ''' OnLoadYear sets m_DataConn and BegPeriod, and OnLoadPeriod reads both.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        e.Nodes.Clear()
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Both branches take column 0 of vAcct as the database name. The method reads STARTYEAR into
    ''' d2, CURRACCYEAR into d1 and STARTMONTH into BegPeriod, then passes the start-to-current year
    ''' range to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim d1, d2 As Integer
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(0)
        Else
            m_Curdbname = vAcct(0)
        End If
        If bolConWithServer Then
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim sSQL As String = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dtTmp As DataTable
        dtTmp = mFormInfo.MyP8Client.GetDataTable()
        ' No AM_SYSPARAM row for STARTYEAR means the database has no year information. The message
        ' is shown and the base keeps the range it was given at the top.
        If IsNothing(dtTmp) OrElse dtTmp.rows.count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        d2 = CommLib.clsComm.xFormat(dtTmp.rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
        d1 = CommLib.clsComm.xFormat(SD_Option("CURRACCYEAR", m_DataConn), CommLib.clsComm.iDataFormat.iInteger)
        BegPeriod = CommLib.clsComm.xFormat(SD_Option("STARTMONTH", m_DataConn), CommLib.clsComm.iDataFormat.iInteger)
        ' A start year of zero or less is treated the same as a missing one.
        If d2 <= 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        MyBase.OnLoadYear(d2, d1)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' CurYear comes from the year the user chose in mFormInfo. A year outside
    ''' STARTYEAR..CURRACCYEAR only shows a warning, and periods are still loaded.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New System.Collections.ArrayList
        Dim iStartYear, iCurrentYear As Integer
        iStartYear = CommLib.clsComm.xFormat(SD_Option("STARTYEAR", m_DataConn), CommLib.clsComm.iDataFormat.iInteger)
        iCurrentYear = CommLib.clsComm.xFormat(SD_Option("CURRACCYEAR", m_DataConn), CommLib.clsComm.iDataFormat.iInteger)
        CurYear = mFormInfo.iBegYear
        If iStartYear > CurYear Or CurYear > iCurrentYear Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        End If
        Dim i As Integer
        ' In the start year, periods run from STARTMONTH to 12; for example, STARTMONTH 4 gives 4
        ' through 12, which is nine periods. Other years list all twelve months. A BegPeriod above
        ' 12 gives an empty list.
        If iStartYear = CurYear Then
            For i = BegPeriod To 12
                arr.Add(i)
            Next
        Else
            For i = 1 To 12
                arr.Add(i)
            Next
        End If
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. It returns False on an export failure or a user
    ''' stop, and advances the progress only on success. The steps below follow the same pattern.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If TranPgr.Stoped() = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' The query text is empty here, and the third-from-last argument 1 is the count passed to
        ' this export.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped() = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped() = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT subcode"
        sSQL += ",name"
        sSQL += ",left(subcode,1) "
        sSQL += ",case when DCFlag=1 then 1 else -1 end"
        sSQL += ",0"
        sSQL += " FROM L_Subject"
        sSQL += " Order By 1"
        ' This query is the one sent. It returns the subject id, the name, the first character of
        ' the id as its class, +1 when dcflag is 'T' and -1 otherwise, and a trailing 0.
        sSQL = " SELECT subid,name,left(subid,1) ,case when dcflag = 'T' then 1 else -1 end,0 FROM subject Order By 1 "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped() = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function


    ''' <summary>
    ''' Writes account balances. When OnIsZZGLBal holds, it runs one query per period from BegPeriod
    ''' to EndPeriod. Otherwise it runs a single query for BegPeriod alone.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        OnTranGLBal = False

        Dim userport As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For userport = BegPeriod To EndPeriod
                sSQL = " SELECT s.subcode"
                sSQL = sSQL & ", " & userport
                ' The movement is signed by direction: dcflag 1 keeps debit minus credit, and any
                ' other value negates it. Debit 100 and credit 30 give 70, or -70 when dcflag is
                ' not 1. The opening amount qcje is then added inside the sum.
                sSQL += ",sum((ISNULL(b.mbdebit,0) - ISNULL(b.mbcredit,0)) * (case when s.dcflag = 1 then 1 else -1 end)+ ISNULL(a.qcje,0)) as je,0 as sl "
                sSQL += ",sum((ISNULL(b.mbdebit,0)))"
                sSQL += ",sum((ISNULL(b.mbcredit,0)))"
                sSQL += ",0"
                sSQL += ",0"
                sSQL += " FROM aa_balance b " _
                        & " inner join L_Subject s on s.subid = b.subid " _
                        & " left join "
                sSQL += " (SELECT s.subcode,"
                ' The opening balance per subject code comes from AA_InitBalance with the same
                ' sign rule. The left join leaves subjects without an opening row as NULL, and
                ' ISNULL turns that into 0.
                sSQL += " sum((ISNULL(b.ybdebit,0) - ISNULL(b.ybcredit,0)) * (case when b.dcflag = 1 then 1 else -1 end)) as qcje,0 as qcsl"
                sSQL += " FROM AA_InitBalance b " _
                        & " inner join L_Subject s on s.subid = b.subid "
                sSQL += " group by s.subcode) a on s.subcode = a.subcode "
                ' The yearmon key is the four-digit year followed by the two-digit period, so
                ' period 3 ends in "03".
                sSQL += " where b.yearmon = '" & Format(CurYear, "0000") & Format(userport, "00") & "'"
                sSQL += " group by s.subcode"
                sSQL += " order by 1"
                ' The first period's export starts the file, and later periods append to it
                ' (True).
                If userport = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") = False Then Exit Function
                End If
            Next
            ' The stop check and AddStep run once after the loop, so all periods together count as
            ' one progress step.
            If TranPgr.Stoped() = True Then Exit Function
            TranPgr.AddStep()
        Else
            sSQL = " SELECT s.subcode,"
            sSQL += "sum((ISNULL(b.mbdebit,0) - ISNULL(b.mbcredit,0)) * (case when s.dcflag = 1 then 1 else -1 end)+ ISNULL(a.qcje,0)) as je,0 as sl "
            sSQL += " FROM aa_balance b " _
                    & " inner join L_Subject s on s.subid = b.subid " _
                    & " left join "
            sSQL += " (SELECT s.subcode,"
            sSQL += " sum((ISNULL(b.ybdebit,0) - ISNULL(b.ybcredit,0)) * (case when b.dcflag = 1 then 1 else -1 end)) as qcje,0 as qcsl"
            sSQL += " FROM AA_InitBalance b " _
                    & " inner join L_Subject s on s.subid = b.subid "
            sSQL += " group by s.subcode) a on s.subcode = a.subcode "
            sSQL += " where b.yearmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
            sSQL += " group by s.subcode"
            sSQL += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
            If TranPgr.Stoped() = True Then Exit Function
            TranPgr.AddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Joins voucher headers (credence) to their lines (creditem). The voucher type is left-joined,
    ''' so lines whose type is missing are still exported, with a null type name.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "SELECT ''"
        sSQL += ",m.creddate"
        sSQL += ",Month(m.creddate)"
        sSQL += ",t.name"
        sSQL += ",m.credcode"
        sSQL += ",m.billnumber"
        sSQL += ",b.subid"
        sSQL += ",b.brief"
        sSQL += ",b.debit"
        sSQL += ",b.credit"
        sSQL += ",0"
        sSQL += ",0"
        sSQL += ",m.billmaker"
        sSQL += " From credence m inner join creditem b on m.credid = b.credid"
        sSQL += " left join credtype t on m.credtypeid = t.id"
        ' The range runs from the first day of BegPeriod to the last day of EndPeriod in CurYear,
        ' both as computed by the clsComm helpers.
        sSQL += " where (m.creddate between '" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "' and  '" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "'" & ")"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped() = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Resets the period settings from the globals and connects MyP8Client to the database in
    ''' vAcct, because the export steps receive that client without setting a connection. It then
    ''' writes the define file and runs each step whose file type was selected. Success ends with
    ''' OnExportOK and returns True. An error writes a log entry.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        ' Inclusive count: BegPeriod 1 and EndPeriod 3 give 3 periods.
        lPeriodCount = (EndPeriod - BegPeriod + 1)
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(0)
        Else
            m_Curdbname = vAcct(0)
        End If
        If bolConWithServer Then
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, m_Curdbname, cobServer.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        TranPgr.SetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "") = False Then Exit Function
        TranPgr.AddStep()
      
        ' A step that returns False skips the rest and returns False. A raised error also skips
        ' the rest and jumps to the log at L0.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Checks whether the list of selected file types holds the numeric value of i.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the first AM_SYSPARAM value whose upper-cased NAME matches str in upper case, or ""
    ''' when there is no table or no row. It leaves MyP8Client connected to m_Data.
    ''' </summary>
    Private Function SD_Option(ByVal str As String, ByVal m_Data As String) As String
        mFormInfo.MyP8Client.ConnectionString = m_Data
        mFormInfo.MyP8Client.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" & UCase(str) & "'"
        Dim Rs As DataTable
        mFormInfo.MyP8Client.GetDataTable()
        Rs = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(Rs) = True OrElse Rs.Rows.Count = 0 Then
            Return ""
        End If
        Return Rs.Rows(0).Item(0)

    End Function
    ''' <summary>
    ''' Uses its own client, so the shared MyP8Client keeps its connection and command. It returns
    ''' True only when Exec returns an empty string. Any other result, or an error that jumps to L0,
    ''' leaves False.
    ''' </summary>
    Private Function fn_Check(ByVal Sql As String, ByVal mConn As String) As Boolean
        On Error GoTo L0
        Dim mp8client As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        mp8client.ConnectionString = mConn
        mp8client.CommandText = Sql
        If mp8client.Exec = "" Then
            Return True
        End If
        Exit Function
L0:
    End Function
End Class
