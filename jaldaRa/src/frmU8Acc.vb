' Reads accounting data from Access databases, a system database that lists accounts and a
' per-account data database, and writes finance, inventory, wage and fixed-asset data to export
' files through mExportClass. OnP8Start configures the base form, OnP8Search and OnAutoSearch
' supply the system database path, and OnLoadTree lists its accounts as tree nodes. Selecting a
' node runs OnLoadTreeItem, which loads that account's years and periods. OnTranProc starts a
' background worker: WorkProc visits each checked node, points the shared client at that account's
' data file and calls OnTranBatch, and OnMyTranProc runs the enabled export steps in a fixed
' order. The steps share fields set at the start of OnMyTranProc (years, periods, dates, version,
' connection strings), so those must be set before any step runs.
Imports p8Form

Imports System.IO
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.Win32
Imports System.Data.SqlDbType
Imports System.Data.OleDb
Imports System.IO.StreamReader
Imports System.IO.StreamWriter


Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports SysProg
Imports SysProg.SysProgress
Imports SysProg.SysProgress.FormStyle
Imports System.ComponentModel

Public Class frmU8Acc

    ''' <summary>
    ''' Settings object handed to the base form; its MyP8Client is the shared query client whose
    ''' ConnectionString is switched between the system database and the account data database, so
    ''' every query runs against whichever was assigned last.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Path of the database in use: the system database after OnLoadTree, then replaced in WorkProc
    ''' by each checked account's data file before that account is exported.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Tag row of the selected or exported tree node. Column 0 is the account id used in the period
    ''' and date lookups, and column 3 is the account path or, in file mode, the file itself.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress and worker object created once per OnTranProc run; each export step checks Stoped
    ''' and calls AddStep only after its export succeeded.
    ''' </summary>
    Private TranPgr As AsyncHelper

    ''' <summary>
    ''' Number of exported periods, EndPeriod - BegPeriod + 1; periods 3 to 5 give 3.
    ''' </summary>
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These three start from the global values when the form is built and are re-read at the start
    ''' of each OnMyTranProc run, so each account export uses the current selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Chooses between Access syntax (iif, cdate, choose) and SQL Server syntax (case, convert) in
    ''' the generated SQL; OnMyTranProc resets it to Access before the steps run.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access

    ''' <summary>
    ''' Export groups selected for the run (finance, inventory, wage, fixed assets); OnMyTranProc
    ''' tests membership to decide which groups of steps run.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Set to 5 in OnMyTranProc and passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim iItemCount As Integer
    Dim vItem As DataTable
    ''' <summary>
    ''' SQL expression built by OnTranWage that picks one salary column per item row.
    ''' </summary>
    Dim sItemValue As String
    ''' <summary>
    ''' Connection string to the system database opened by OnLoadTree; the year, period and
    ''' period-date lookups run against it.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Connection string to the current account's data file, set per account in WorkProc and used
    ''' by the export queries, fn_Check and the wage item lookup.
    ''' </summary>
    Dim m_DataConn As String
    ''' <summary>
    ''' Version setting read from the data database in OnMyTranProc; steps convert it with CDbl and
    ''' compare against 8.5 and 10 to pick table and column names, so an empty or non-numeric value
    ''' raises an error inside those steps.
    ''' </summary>
    Dim sVersion As String
    ''' <summary>
    ''' Start and end of the exported period range as text, filled by OnGetPeriodDate and spliced
    ''' into the date filters of the inventory and fixed-asset queries.
    ''' </summary>
    Dim BegDate As String
    Dim EndDate As String

    Public Sub New()

        ' Windows 窗体设计器的支持所必需的
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The base is called first with Nothing and again with the filled mFormInfo. The settings make
    ''' data come from local files, offer the four export groups, allow only Access, and name the
    ''' account and data files by file name rather than by folder path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_FA, CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Wag, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "UFSystem.MDB"
        mFormInfo.AcctFileCaption = "用友帐套文件 (UFSystem.MDB)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "UFData.mdb"
        mFormInfo.DataFileCaption = "用友数据文件 (UFData.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Enumerates the install subkeys under the registry key and reads each one's CurrentInstGroup
    ''' default value. The first subkey with a non-empty value produces one Hashtable with sName and
    ''' sPara (the system database path); the loop then stops, so the list holds at most one entry
    ''' and is empty when no subkey qualifies.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim AccDB As String
        Dim arr() As String
        Dim vHash As New Hashtable
        Dim vArr As New ArrayList
        Dim sPath As String = ""

        '多帐套查询
        arr = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                "SOFTWARE\SelsaRo\UfErp-M\8.0\Install", "")
        For i As Long = 0 To arr.Length - 1
            sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                       "SOFTWARE\SelsaRo\UfErp-M\8.0\Install\" + arr(i) + "\CurrentInstGroup", _
                                       "", "")
            If sName <> "" Then
                ' The system database is expected in a UFSystem folder under the Windows system
                ' folder, for example C:\Windows\System32\UFSystem\UFSystem.MDB.
                AccDB = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\UFSystem\UFSystem.MDB"
                If sName = "" Then
                    sName = arr(i)
                End If
                vHash.Add("sName", sName)
                vHash.Add("sPara", AccDB)
                vArr.Add(vHash)
                ' Only the first matching install is returned.
                Exit For
            End If
        Next i
        Return vArr
    End Function

    ''' <summary>
    ''' StartPara is taken as the system database path and shown in cobServer. The return value is
    ''' preset to False, so an error jumps past the Return True and the method reports failure.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo get_error
        OnAutoSearch = False

        Dim AccDB As String = StartPara
        mFormInfo.mAcctFile = AccDB
        cobServer.Text = AccDB

        Return True

get_error:
    End Function

    ''' <summary>
    ''' The dbname list passed in is not forwarded; the base always receives a one-element list
    ''' holding the current m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim arr As New ArrayList
        arr.Add(m_sFile)
        MyBase.OnTranTableProc(arr, v)

    End Sub

    ''' <summary>
    ''' Stops at once when input validation fails. Otherwise the controls are disabled and the
    ''' export runs on a worker thread: WorkProc does the work and CompleteProc runs when it
    ''' finishes, which re-enables the controls.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then Exit Function

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, 31, AviType.iFind)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The progress step size comes from ProgStepManage for this form, and the helper is stored
        ' in mFormInfo so shared code can report progress through it.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker thread and visits the top-level tree nodes only; each checked node is
    ''' exported in turn with its own connection. Any exception stops the loop, and its message goes
    ''' into e.Result for CompleteProc to show. The Finally block closes the progress display
    ''' whether or not an error occurred.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Try
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If (TVItems.Nodes(i).Checked) Then
                    ' In account mode the data file is derived from the account folder (tag column
                    ' 3), the account id (tag column 0) and the start year; otherwise tag column 3
                    ' is the data file itself. GetZTDB returns "" when the derived file does not
                    ' exist.
                    If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                        m_sFile = GetZTDB(xFormat(TVItems.Nodes(i).Tag.item(3), clsComm.iDataFormat.iString), xFormat(TVItems.Nodes(i).Tag.item(0), clsComm.iDataFormat.iString), mFormInfo.iBegYear)
                    Else
                        m_sFile = xFormat(TVItems.Nodes(i).Tag.item(3), clsComm.iDataFormat.iString)
                    End If
                    ' vAcct must point at this node's row before OnTranBatch, because OnMyTranProc
                    ' reads the account id from it for the period dates.
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' Node text has the form id|name; the part after the bar is the company name,
                    ' so "001|Main Branch" gives "Main Branch". Text without a bar is used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If
                    ' The shared client is switched to this account's data file; every export
                    ' query for the account depends on this.
                    m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile)
                    mFormInfo.MyP8Client.ConnectionString = m_DataConn
                    OnTranBatch()
                End If
            Next
        Catch Ex As Exception
            e.Result = Ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the worker ends. A non-null Result holds an error message from WorkProc; it is
    ''' shown and OnTranBatchOK is skipped, so the success handling only follows a run without an
    ''' exception.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Lists the accounts of the chosen database as tree nodes. It leaves the tree empty when the
    ''' path is empty or the file is missing. In account mode each UA_Account row with a non-empty
    ''' id becomes a node. Otherwise the file itself becomes a single pseudo-account. Any runtime
    ''' error is shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo get_error

        MyBase.OnLoadTree(Nothing)

        Dim sSQL As String = ""
        If IsNothing(sFile) = True Or sFile = "" Then Exit Sub
        If Not File.Exists(sFile) Then Exit Sub
        m_sFile = sFile
        ' The system connection is kept in m_sConn because the year, period and date lookups go
        ' back to it after WorkProc has switched the shared client to a data file.
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile)
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim vDs As Object
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ' The columns form the node tag in this order: id (column 0), "trimmed id|name" as
            ' display text, name (column 2), and the account folder (column 3) that WorkProc
            ' passes to GetZTDB.
            sSQL = "SELECT cAcc_ID"
            sSQL = sSQL & ",trim(cAcc_ID)+'|'+cacc_Name"
            sSQL = sSQL & ",cacc_Name "
            sSQL = sSQL & ",cAcc_Path "
            sSQL = sSQL & " from UA_Account "
            sSQL = sSQL & " WHERE cAcc_ID<>''"
            sSQL = sSQL & " ORDER BY 1"
            mFormInfo.MyP8Client.CommandText = sSQL
            vDs = mFormInfo.MyP8Client.GetDataTable
            ' An empty account list shows a message and resets the server text and account file
            ' name, but the empty table still goes to the base loader.
            If IsNothing(vDs) = False AndAlso vDs.Rows.Count <> 0 Then
            Else
                MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                cobServer.Text = ""
                mFormInfo.AcctFile = "UFSystem.MDB"
            End If
        Else
            If File.Exists(sFile) = False Then Exit Sub
            ' The single row mimics the UA_Account column layout, so tag column 3 holds the file
            ' path that WorkProc reads in file mode.
            Dim dt As New DataTable
            dt.Columns.Add("cacc_id")
            dt.Columns.Add("cacc_name")
            dt.Columns.Add("iacc_id")
            dt.Columns.Add("cacc_path")
            Dim dr As DataRow = dt.NewRow
            dr("cacc_id") = ""
            ' The file name without extension serves as name and id, so D:\data\UFData.mdb gives
            ' UFData.
            dr("cacc_name") = clsComm.xGetFileNameWOExt(sFile)
            dr("iacc_id") = clsComm.xGetFileNameWOExt(sFile)
            dr("cacc_path") = sFile
            dt.Rows.Add(dr)
            vDs = dt
        End If

        ' After the base builds the tree, the first account is selected so its years and periods
        ' load at once.
        MyBase.OnLoadTree(vDs)

        'select first account
        OnSelectFristAcct(TVItems)
        Exit Sub
get_error:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Runs when an account node is opened. It sets vAcct and the company name, clears the old
    ''' child nodes, and then loads the years before the periods, because OnLoadPeriod filters on
    ''' mFormInfo.iBegYear. Errors are shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)

        On Error GoTo get_error

        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()                                 'clear last nodes

        ' Same id|name split as in WorkProc, so the name shown here matches the one used during
        ' export.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        '========    加载年度    =========
        OnLoadYear(0, 0)

        '========    加载期间    =========
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
get_error:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Finds the first and last year held for the account and passes them to the base. Account mode
    ''' reads min and max iYear from UA_Period for the account id in vAcct column 0. File mode reads
    ''' the iSystemYear setting from AccInformation, taking min and max of its text values. A
    ''' missing file stops before any query.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo get_error

        MyBase.OnLoadYear(0, 0)

        Dim BegYear As Integer
        Dim EndYear As Integer

        '期初年份，期末年份，和系统当前年
        If File.Exists(m_sFile) = False Then
            MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim cAcc_ID As String = vAcct(2)
        Dim sSQL As String
        Dim vDs As DataTable

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            sSQL = "select distinct min(iYear),max(iYear) "
            sSQL = sSQL & " from UA_Period "
            ' Apostrophes in the id are doubled so the value stays inside the SQL literal: O'K
            ' becomes 'O''K'.
            sSQL = sSQL & " where cAcc_ID='" & Replace(xFormat(vAcct(0), clsComm.iDataFormat.iString), "'", "''") & "'"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            vDs = mFormInfo.MyP8Client.GetDataTable

            ' When no period row comes back, BegYear stays 0, so the current-year warning further
            ' down is shown as well and the base receives (0, 0).
            If IsNothing(vDs) = False AndAlso vDs.Rows.Count <> 0 Then
                BegYear = xFormat(vDs.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
                EndYear = xFormat(vDs.Rows(0).Item(1), clsComm.iDataFormat.iInteger)
            Else
                MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
                cobServer.Text = ""
                mFormInfo.AcctFile = "UFSystem.MDB"
            End If
        Else
            ' In file mode m_sConn points at the single data file opened by OnLoadTree, so this
            ' query reads that file's own settings.
            sSQL = "select min(cValue),max(cValue) from AccInformation where cSysID='AA' and cName='iSystemYear'"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            vDs = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(vDs) = False AndAlso vDs.Rows.Count <> 0 Then
            Else
                MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
                Exit Function
            End If

            BegYear = xFormat(vDs.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
            EndYear = xFormat(vDs.Rows(0).Item(1), clsComm.iDataFormat.iInteger)
        End If

        ' A zero or negative start year only triggers a warning; the base call still runs with
        ' these values.
        If BegYear <= 0 Then
            MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function
get_error:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the list of selectable periods. Account mode lists the iID values in UA_Period for
    ''' the account in mFormInfo.iBegYear from the global iBegPeriod onward, and passes Nothing when
    ''' none match. File mode fills the list from a 1-to-12 loop.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo get_error

        MyBase.OnLoadPeriod(Nothing)

        Dim vPeriod As New ArrayList
        Dim iLimitYear As Integer = mFormInfo.iBegYear
        ' This local hides the CurYear field and is never assigned, so in file mode CurYear + i
        ' gives the values 1 to 12.
        Dim CurYear As Integer

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            Dim sSQL As String
            sSQL = "Select iID"
            sSQL = sSQL & " From UA_Period"
            sSQL = sSQL & " Where cAcc_id='" & Replace(xFormat(vAcct(0), clsComm.iDataFormat.iString), "'", "''") & "'"
            sSQL = sSQL & " and iYear=" & iLimitYear
            ' The filter uses the global iBegPeriod, not the BegPeriod field; with iBegPeriod 4
            ' the list starts at period 4.
            sSQL = sSQL & " and iID>=" & iBegPeriod
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL

            Dim vDs As Object = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(vDs) = False AndAlso vDs.Rows.Count <> 0 Then
                For i As Integer = 0 To vDs.Rows.Count - 1
                    vPeriod.Add(vDs.Rows(i).Item(0))
                Next
            Else
                vPeriod = Nothing
            End If
        Else

            For i As Integer = 1 To 12
                vPeriod.Add(CurYear + i)
            Next i

        End If
        MyBase.OnLoadPeriod(vPeriod)
        Exit Function
get_error:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the period definition as 12 monthly periods of CurYear through mExportClass. Like
    ''' every export step, it returns False when the export call fails or the user has stopped the
    ''' progress, and it advances the progress bar only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath _
                                   , clsComm.ePeriodType.iPeriodMonth _
                                   , 12 _
                                   , 0 _
                                   , CurYear _
                                   , TranPgr _
                                   , mFormInfo.MyP8Client) = False Then Exit Function

        '==========================================================

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Writes one row per kind of auxiliary dimension: S vendor, C customer, D department, P
    ''' person, plus one row per item class coded 'I' + class. The DISTINCT constant selects yield a
    ''' row only when the source table has rows, so an empty Vendor table gives no S row.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean

        Dim sSQL As String = ""

        OnTranProjectType = False


        '==========================================================

        sSQL = ""
        sSQL = sSQL & " SELECT distinct 'S','供应商'"
        sSQL = sSQL & " FROM Vendor"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'C','客户'"
        sSQL = sSQL & " FROM Customer"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'D','部门'"
        sSQL = sSQL & " FROM Department"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'P','人员'"
        sSQL = sSQL & " FROM Person"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT 'I' + citem_class ,citem_name"
        sSQL = sSQL & " FROM fItem"
        sSQL = sSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportProjectType _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranProjectType = True

    End Function

    ''' <summary>
    ''' Writes every auxiliary dimension member with the columns type, code, name, parent code,
    ''' level and leaf flag. Vendors, customers and persons are flat (parent '', level 1, leaf 1).
    ''' Departments carry a parent code, grade and end flag. Each item class whose table holds at
    ''' least one code adds its members with type 'I' + class, matching the types from
    ''' OnTranProjectType.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        Dim sSQL As String = ""
        Dim i As Integer

        OnTranProject = False

        '==========================================================
        sSQL = ""
        sSQL = sSQL & " SELECT 'S'"
        sSQL = sSQL & ",cVenCode"
        sSQL = sSQL & ",cVenName"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM Vendor"
        sSQL = sSQL & " where cVenCode <> ''"
        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT 'C'"
        sSQL = sSQL & ",cCusCode"
        sSQL = sSQL & ",cCusName"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM Customer"
        sSQL = sSQL & " where cCusCode <> ''"
        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT 'D'"
        sSQL = sSQL & ",cDepCode"
        sSQL = sSQL & ",cDepName"
        ' The parent code expression comes from xGetParentCode, using the department coding
        ' setting cDepLevel read from the current data connection.
        sSQL = sSQL & "," & clsComm.xGetParentCode(m_DataBaseType, "cDepCode", OnGetU8Option(mFormInfo.MyP8Client.ConnectionString, "AA", "cDepLevel"))
        sSQL = sSQL & ",iDepGrade"
        sSQL = sSQL & ",bDepEnd"
        sSQL = sSQL & " FROM Department"
        sSQL = sSQL & " where cDepCode <> ''"
        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT 'P'"
        sSQL = sSQL & ",cPersonCode"
        sSQL = sSQL & ",cPersonName"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM Person"
        sSQL = sSQL & " where cPersonCode <> ''"

        Dim xSQL As String
        xSQL = "select citem_class,ctable "
        xSQL = xSQL & " from fItem"
        xSQL = xSQL & " where citem_class <> ''"
        xSQL = xSQL & " order by 1"

        ' The fItem query runs on the shared client, which OnMyTranProc has pointed at the
        ' account's data file.
        mFormInfo.MyP8Client.CommandText = xSQL
        Dim vDs As Object = mFormInfo.MyP8Client.GetDataTable


        ' When fItem has no rows the item-class loop is skipped and the query ends with the four
        ' fixed dimensions.
        If IsNothing(vDs) = False AndAlso vDs.Rows.Count <> 0 Then
        Else
            GoTo xxx
        End If

        ' An item class is added only when its table returns an item code. A check returning ""
        ' (empty table or failing query) skips the class.
        For i = 0 To vDs.Rows.Count - 1
            If OnIsExistItemClass(mFormInfo.MyP8Client.ConnectionString, vDs.Rows(i).Item(1)) <> "" Then
                sSQL = sSQL & " union all"
                ' The inventory table stores its codes in cInvCode and cInvName; other item tables
                ' use citemcode and citemname. This is the same column choice OnIsExistItemClass
                ' makes, so a class that passed the check is queried on the columns that were
                ' probed.
                If LCase(xFormat(vDs.Rows(i).Item(1), clsComm.iDataFormat.iString, "", 0)) = "inventory" Then
                    sSQL = sSQL & " SELECT 'I" & vDs.Rows(i).Item(0) & "'"
                    sSQL = sSQL & ",cInvCode"
                    sSQL = sSQL & ",cInvName"
                    sSQL = sSQL & ",''"
                    sSQL = sSQL & ",1"
                    sSQL = sSQL & ",1"
                    sSQL = sSQL & " FROM " & vDs.Rows(i).Item(1)
                    sSQL = sSQL & " where cInvCode <> ''"
                Else
                    sSQL = sSQL & " SELECT 'I" & vDs.Rows(i).Item(0) & "'"
                    sSQL = sSQL & ",citemcode"
                    sSQL = sSQL & ",citemname"
                    sSQL = sSQL & ",''"
                    sSQL = sSQL & ",1"
                    sSQL = sSQL & ",1"
                    sSQL = sSQL & " FROM " & vDs.Rows(i).Item(1)
                    sSQL = sSQL & " where citemcode <> ''"
                End If
            End If
        Next

xxx:
        ' Sorting by type and then code keeps each dimension's members together in the file.
        sSQL = sSQL & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath _
                                      , clsExportTran.eExportFileType.iExportProject _
                                      , mFormInfo.MyP8Client _
                                      , sSQL _
                                      , TranPgr _
                                      , False _
                                      , 1 _
                                      , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranProject = True

    End Function


    ''' <summary>
    ''' Writes the chart of accounts: code, name, class number, balance direction, a weighted count
    ''' of auxiliary flags, and one column per auxiliary type that is set. The five type columns
    ''' hold S, C, D, P or 'I' + item class, or NULL when not used.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim xSQL As String = ""

        OnTranAccount = False

        '==========================================================
        xSQL = "SELECT  distinct ccode"
        xSQL = xSQL & ",ccode_name"
        ' Maps the account class text to a number: assets 1, liabilities 2, equity 3, cost 4,
        ' anything else 5.
        xSQL = xSQL & "," & DBExpand.xSQL_Case(m_DataBaseType _
                            , "cclass='资产'" _
                            , "1" _
                            , "cclass ='负债'" _
                            , "2" _
                            , "cclass ='权益'" _
                            , "3" _
                            , "cclass ='成本'" _
                            , "4" _
                            , "5")
        ' Accounts with the bproperty flag set get direction 1, the others -1.
        xSQL = xSQL & ",iif(bproperty,1,-1)"
        ' Access stores True as -1, so abs turns each flag into 1. The person flag counts twice
        ' because it also fills the D column. A person-only account gives 2, matching its two
        ' non-null columns D and P.
        xSQL = xSQL & ",abs(bsup)+abs(bcus)+abs(bdept)+abs(bperson)*2+abs(bitem) "
        xSQL = xSQL & ",iif(bsup,'S',NULL) "
        xSQL = xSQL & ",iif(bcus,'C',NULL) "
        xSQL = xSQL & ",iif(bdept or bperson,'D',NULL) "
        xSQL = xSQL & ",iif(bperson,'P',NULL) "
        ' The item type is built as 'I' + class, the same form used for item-class dimension
        ' types, so accounts link to those dimensions.
        xSQL = xSQL & ",iif(bitem,'I' + cass_item,NULL) "
        xSQL = xSQL & " FROM code"
        xSQL = xSQL & " Order by ccode"
        If mExportClass.xExport_ToFile(sExportPath _
                                      , clsExportTran.eExportFileType.iExportAccount _
                                      , mFormInfo.MyP8Client _
                                      , xSQL _
                                      , TranPgr _
                                      , False _
                                      , iMaxProjectCount _
                                      , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranAccount = True

    End Function

    ''' <summary>
    ''' Writes general ledger balances in one of two shapes chosen by OnIsZZGLBal. The first gives
    ''' per account and period the signed opening amount and quantity plus debit and credit amounts
    ''' and quantities for the period range. The second gives only opening balances at BegPeriod,
    ''' with account rows from GL_accsum and auxiliary rows from GL_accass.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSQL As String = ""

        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            sSQL = " SELECT b.ccode"
            sSQL = sSQL & ",b.iperiod"
            ' The opening balance keeps its sign when its recorded direction matches the account's
            ' nature (debit when bproperty is set, otherwise credit) and is negated otherwise. A
            ' credit-nature account holding a debit opening of 100 gives -100.
            sSQL = sSQL & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & ",b.md"
            sSQL = sSQL & ",b.mc"
            sSQL = sSQL & ",b.nd_s "
            sSQL = sSQL & ",b.nc_s "
            sSQL = sSQL & " FROM GL_accsum b"
            sSQL = sSQL & " inner JOIN Code a ON b.ccode=a.ccode "

            ' fn_Check tells whether GL_accsum has the iYPeriod column. If it does, the filter
            ' compares the year followed by a two-digit period, so periods 3 to 5 become the
            ' year's digits followed by 03 and 05. If not, the filter uses the plain period
            ' number.
            If fn_Check("GL_accsum", "iYPeriod") = True Then
                sSQL = sSQL & " WHERE b.iYPeriod BETWEEN " & CurYear & Strings.Format(BegPeriod, "00") & " AND " & CurYear & Strings.Format(EndPeriod, "00")
            Else
                sSQL = sSQL & " WHERE b.iperiod BETWEEN " & BegPeriod & " AND " & EndPeriod
            End If
            sSQL = sSQL & " ORDER BY 1,2"
        Else
            sSQL = "SELECT b.ccode"
            sSQL = sSQL & ",NULL"
            sSQL = sSQL & ",NULL"
            sSQL = sSQL & ",NULL"
            sSQL = sSQL & ",NULL"
            sSQL = sSQL & ",NULL"
            sSQL = sSQL & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & " FROM GL_accsum b "
            sSQL = sSQL & " inner JOIN Code a ON b.ccode=a.ccode "

            If fn_Check("GL_accsum", "iYPeriod") = True Then
                sSQL = sSQL & " Where b.iYPeriod = " & CurYear & Strings.Format(BegPeriod, "00")
            Else
                sSQL = sSQL & " Where b.iPeriod = " & BegPeriod
            End If

            ' UNION, unlike UNION ALL, drops rows that are identical in every column across the
            ' two parts.
            sSQL = sSQL & " UNION  "
            sSQL = sSQL & " SELECT b.ccode"
            sSQL = sSQL & ",b.csup_id "
            sSQL = sSQL & ",b.ccus_id "
            sSQL = sSQL & ",b.cdept_id "
            sSQL = sSQL & ",b.cperson_id "
            sSQL = sSQL & ",b.citem_id "
            sSQL = sSQL & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
            sSQL = sSQL & " FROM GL_accass b"
            sSQL = sSQL & " inner JOIN code a ON b.ccode=a.ccode  "

            If fn_Check("GL_accass", "iYPeriod") = True Then
                sSQL = sSQL & " Where b.iYPeriod = " & CurYear & Strings.Format(BegPeriod, "00")
            Else
                sSQL = sSQL & " Where b.iPeriod = " & BegPeriod
            End If

            sSQL = sSQL & " Order by 1,2,3,4,5,6"
        End If

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportGLBal _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , iMaxProjectCount _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Writes voucher lines for the period range whose bill date falls in CurYear and whose iflag
    ''' is null, ordered by period, voucher type, number and line. The dimension, amount and
    ''' quantity columns are copied from the table as they are.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSQL As String = ""

        OnTranGLVoucher = False

        '==========================================================
        sSQL = "SELECT null"
        sSQL = sSQL & ",v.dbill_date"
        sSQL = sSQL & ",v.iperiod"

        ' When the dsign table exists the voucher type is written as its text from dsign;
        ' otherwise the raw csign code is written.
        If DBExpand.CheckTableExist(mFormInfo.MyP8Client, "dsign") = True Then
            sSQL = sSQL & ",(select top 1 ctext from dsign where csign =v.csign)"
        Else
            sSQL = sSQL & ",v.csign"
        End If

        sSQL = sSQL & ",v.ino_id"
        sSQL = sSQL & ",v.idoc"
        sSQL = sSQL & ",v.ccode"
        sSQL = sSQL & ",v.csup_id "
        sSQL = sSQL & ",v.ccus_id "
        sSQL = sSQL & ",v.cdept_id "
        sSQL = sSQL & ",v.cperson_id "
        sSQL = sSQL & ",v.citem_id "
        sSQL = sSQL & ",v.cdigest"
        sSQL = sSQL & ",v.md"
        sSQL = sSQL & ",v.mc"
        sSQL = sSQL & ",v.nd_s"
        sSQL = sSQL & ",v.nc_s"
        sSQL = sSQL & ",v.cbill "
        sSQL = sSQL & ",v.inid"

        sSQL = sSQL & " FROM GL_accvouch v"
        sSQL = sSQL & " Where (v.iperiod between " & BegPeriod & " and " & EndPeriod & ")"
        '为减少篇幅,仅导出本年度数据
        sSQL = sSQL & " and Year(v.dbill_date)=" & CurYear & " and v.iflag is null "

        sSQL = sSQL & " Order by v.iperiod,v.csign,v.ino_id,v.inid"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportGLVoucher _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , iMaxProjectCount _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranGLVoucher = True

    End Function

    ''' <summary>
    ''' Writes inventory categories as code and name, sorted by code.
    ''' </summary>
    Private Function OnTranICCate() As Boolean

        Dim sSQL As String = ""

        OnTranICCate = False

        '==========================================================
        sSQL = "SELECT cInvCCode"
        sSQL = sSQL & ",cInvCName"
        sSQL = sSQL & " FROM InventoryClass "
        sSQL = sSQL & " Order by cInvCCode"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICCate _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICCate = True

    End Function

    ''' <summary>
    ''' No source table is read for this file; xExportZeroFile writes it without data rows.
    ''' </summary>
    Private Function OnTranICType() As Boolean

        Dim sSQL As String = ""

        OnTranICType = False

        sSQL = " "

        If mExportClass.xExportZeroFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICType _
                                       , TranPgr) = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICType = True

    End Function

    ''' <summary>
    ''' Writes inventory items. From version 8.5 the unit name comes from ComputationUnit through
    ''' cComUnitCode; before that the item's own cInvM_Unit is used. The valuation column is 0
    ''' before 8.5; from 8.5 the costing method text maps to a code: planned cost 1,
    ''' first-in-first-out 4, last-in-first-out 5, specific identification 6, moving average 3,
    ''' others 2.
    ''' </summary>
    Private Function OnTranICItem() As Boolean

        Dim sSQL As String = ""

        OnTranICItem = False

        '==========================================================
        sSQL = "SELECT i.cInvCode"
        sSQL = sSQL & ",i.cInvName"
        sSQL = sSQL & ",i.cInvCCode"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",i.cInvStd"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & ",u.cComunitName"
        Else
            sSQL = sSQL & ",i.cInvM_Unit"
        End If
        sSQL = sSQL & ",i.iInvRCost"
        sSQL = sSQL & ",i.iInvSCost"
        sSQL = sSQL & ",i.iInvSPrice"
        If CDbl(sVersion) < 8.5 Then
            sSQL = sSQL & ",0"
        Else
            sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType _
                                , "i.cValueType='计划价法'", "1" _
                                , "i.cValueType='先进先出法'", "4" _
                                , "i.cValueType='后进先出法'", "5" _
                                , "i.cValueType='个别计价法'", "6" _
                                , "i.cValueType='移动平均法'", "3" _
                                , "2")
        End If
        sSQL = sSQL & " FROM Inventory i"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sSQL = sSQL & " Order by i.cInvCode"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICItem _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranICItem = True

    End Function


    ''' <summary>
    ''' Writes warehouses as code and name, sorted by code.
    ''' </summary>
    Private Function OnTranICStock() As Boolean

        Dim sSQL As String = ""

        OnTranICStock = False

        '=========    仓库信息表    =========

        sSQL = "SELECT distinct cWhCode"
        sSQL = sSQL & ",cWhName"
        sSQL = sSQL & " FROM Warehouse"
        sSQL = sSQL & " Order by cWhCode "

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICStock _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICStock = True

    End Function

    ''' <summary>
    ''' Writes stock movement types in three parts. The first gives the leaf types of Rd_Style, with
    ''' direction 0 when bRdFlag is set and 1 otherwise. The second gives one row per voucher type
    ''' and direction for records without a type code. The third adds one fixed transfer-out row
    ''' with code '######' and direction 2, which appears only when TransVouch has at least one row.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean

        Dim sSQL As String = ""

        OnTranICBussType = False

        '==========================================================
        sSQL = "SELECT distinct cRdCode"
        sSQL = sSQL & ",cRdCode + '-' + cRdName"
        ' Access tests a Yes/No column directly in iif and WHERE, while SQL Server needs an
        ' explicit comparison with 1, so each clause is built in two forms.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & ",iif(bRdFlag,0,1) "
        Else
            sSQL = sSQL & ",case when bRdFlag=1 then 0 else 1 end "
        End If
        sSQL = sSQL & " FROM Rd_Style "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & " Where bRdEnd"
        Else
            sSQL = sSQL & " Where bRdEnd=1 "
        End If

        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT cVouchType"
        sSQL = sSQL & ",cVouchType + '-' + max(cBusType)"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & ",iif(bRdFlag,0,1) "
        Else
            sSQL = sSQL & ",case when bRdFlag=1 then 0 else 1 end "
        End If
        ' From version 10 the record header table is RdRecord01; earlier versions use RdRecord.
        ' OnTranICList makes the same choice.
        If CDbl(sVersion) >= 10 Then
            sSQL = sSQL & " FROM RdRecord01 "
        Else
            sSQL = sSQL & " FROM RdRecord "
        End If
        sSQL = sSQL & " WHERE cRdCode is null"
        sSQL = sSQL & " GROUP BY cVouchType, bRdFlag"
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " Select Top 1 '######'"
        sSQL = sSQL & ",'调拨出库'"
        sSQL = sSQL & ",2 "
        sSQL = sSQL & " From  TransVouch"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICBussType _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICBussType = True

    End Function


    ''' <summary>
    ''' Writes inventory balances per item and period. Each period i from BegPeriod to EndPeriod
    ''' adds one SELECT over IA_Summary rows up to month i, grouped by item. It holds the opening
    ''' balance of month i, in and out totals through month i, month i's in and out, and its closing
    ''' balance, for quantity, money and difference. Periods 3 to 4 give two SELECTs joined by UNION
    ''' ALL, tagged 3 and 4.
    ''' </summary>
    Private Function OnTranICBal() As Boolean

        Dim i As Integer
        Dim sSQL As String = ""

        OnTranICBal = False

        For i = BegPeriod To EndPeriod
            If i = BegPeriod Then
                sSQL = ""
            Else
                sSQL = sSQL & vbCrLf & " UNION ALL" & vbCrLf
            End If
            sSQL = sSQL & " SELECT " & i
            sSQL = sSQL & ",cInvCode"
            ' The opening value of month i is that month's balance minus its inflow plus its
            ' outflow. A month row with iNum 50, iINum 20 and iONum 10 gives 40.
            sSQL = sSQL & "," & GetCurBeg(m_DataBaseType, "iNum", "iINum", "iONum", i)
            sSQL = sSQL & "," & GetCurBeg(m_DataBaseType, "iMoney", "iIMoney", "iOMoney", i)
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iINum") & ")"
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iIMoney") & ")"
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iONum") & ")"
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iOMoney") & ")"
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iINum", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iIMoney", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iONum", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iOMoney", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iNum", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iMoney", i)
            sSQL = sSQL & "," & GetCurBeg(m_DataBaseType, "iDif", "iIDif", "iODif", i)
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iIDif") & ")"
            sSQL = sSQL & ",sum(" & GetIsNull(m_DataBaseType, "iODif") & ")"
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iIDif", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iODif", i)
            sSQL = sSQL & "," & GetCurSum(m_DataBaseType, "iDif", i)
            sSQL = sSQL & " FROM IA_Summary"
            ' iMonth <= i makes the plain sums cumulative from the first month through month i,
            ' while GetCurSum and GetCurBeg limit their terms to month i alone.
            sSQL = sSQL & " Where iMonth<=" & i
            sSQL = sSQL & " GROUP BY cInvCode "
        Next i

        sSQL = sSQL & " ORDER BY  1,2 "

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICBal _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranICBal = True

    End Function

    ''' <summary>
    ''' Writes stock movement lines for BegDate to EndDate: receive and dispatch records joined to
    ''' their lines and to vendor or customer names, plus transfer vouchers typed '######' with in
    ''' and out warehouses. Both parts share the same column layout and are sorted by date, type,
    ''' document number and line id.
    ''' </summary>
    Private Function OnTranICList() As Boolean

        Dim sSQL As String = ""

        OnTranICList = False

        sSQL = "SELECT NULL"
        ' The default argument here is another column, so the type falls back to cVouchType when
        ' cRdCode is null.
        sSQL = sSQL & "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")
        ' The document number joins warehouse code and record code, so equal record codes in
        ' different warehouses stay distinct.
        sSQL = sSQL & ",m.cWhCode + m.cCode "
        sSQL = sSQL & ",m.dDate"
        sSQL = sSQL & ",m.cWhCode"
        sSQL = sSQL & ",''"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            ' The counterparty is the customer name when the record has a customer code, otherwise
            ' the vendor name.
            sSQL = sSQL & ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
        Else
            sSQL = sSQL & ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
        End If
        sSQL = sSQL & ",f.cInvCode"
        sSQL = sSQL & ",f.iUnitCost"
        sSQL = sSQL & ",f.iQuantity"
        sSQL = sSQL & ",f.iPrice"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",m.cMemo"
        sSQL = sSQL & ",m.cMaker"
        sSQL = sSQL & ",f.AutoID"
        If CDbl(sVersion) >= 10 Then
            sSQL = sSQL & " FROM ((RdRecord01 m "
            sSQL = sSQL & "  INNER JOIN RdRecords01 f ON m.ID = f.ID"
        Else
            sSQL = sSQL & " FROM ((RdRecord m "
            sSQL = sSQL & "  INNER JOIN RdRecords f ON m.ID = f.ID"
        End If
        sSQL = sSQL & ") left join Vendor v ON v.cVenCode = m.cVenCode"
        sSQL = sSQL & ") left join Customer c ON c.cCusCode = m.cCusCode"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            ' Access needs cdate to compare the date text with a date column; the SQL Server form
            ' compares the text directly.
            sSQL = sSQL & " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sSQL = sSQL & " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If

        sSQL = sSQL & " UNION ALL "

        sSQL = sSQL & " SELECT NULL"
        sSQL = sSQL & ",'######'"
        sSQL = sSQL & ",m.cTVCode"
        sSQL = sSQL & ",m.dTVDate"
        sSQL = sSQL & ",m.cIWhCode"
        sSQL = sSQL & ",m.cOWhCode"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",f.cInvCode"
        sSQL = sSQL & ",f.iTVACost"
        sSQL = sSQL & ",f.iTVQuantity"
        sSQL = sSQL & ",f.iTVAPrice"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",m.cTVMemo"
        sSQL = sSQL & ",m.cMaker"
        sSQL = sSQL & ",f.AutoID"
        sSQL = sSQL & " FROM TransVouch m INNER JOIN TransVouchs f ON m.cTVCode = f.cTVCode"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & " WHERE (m.dTVDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sSQL = sSQL & " WHERE (m.dTVDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If

        ' The positions refer to date, type, document number and the line AutoID.
        sSQL = sSQL & " ORDER BY 4,2,3,16"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportICList _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranICList = True

    End Function

    ''' <summary>
    ''' Writes purchase invoice lines for BegDate to EndDate with invoice type name, vendor,
    ''' currency, rate, item, quantity, unit, unit price, amount, tax rate and tax price. The
    ''' invoice code fills two columns, and the unit source depends on the 8.5 version split.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean

        Dim sSQL As String = ""

        OnTranIC_Buy = False

        '==========================================================
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.dPBVDate"
        sSQL = sSQL & ",p.cTypeName"
        sSQL = sSQL & ",m.cPBVCode"
        sSQL = sSQL & ",m.cPBVCode"
        sSQL = sSQL & ",v.cVenName"
        sSQL = sSQL & ",m.cexch_name"
        sSQL = sSQL & ",m.cExchRate"
        sSQL = sSQL & ",b.cInvCode"
        sSQL = sSQL & ",b.iPBVQuantity"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & ",u.cComunitName"
        Else
            sSQL = sSQL & ",i.cInvM_Unit"
        End If
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            ' Unit price is the amount divided by quantity, with 0 for a zero quantity so the
            ' query does not divide by zero.
            sSQL = sSQL & ",iif(b.iPBVQuantity=0,0, b.iOriSum/b.iPBVQuantity)"
        Else
            sSQL = sSQL & ",(case when b.iPBVQuantity=0 then 0 else b.iOriSum/b.iPBVQuantity end)"
        End If
        sSQL = sSQL & ",b.iOriSum"
        sSQL = sSQL & ",1"
        ' The tax rate is stored as a percentage and written as a fraction: 17 becomes 0.17.
        sSQL = sSQL & ",m.iPBVTaxRate/100"
        sSQL = sSQL & ",b.iOriTaxPrice"
        sSQL = sSQL & ",m.cPBVMemo"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",m.cPBVMaker"
        ' Access requires nested parentheses when several joins are chained; the optional
        ' ComputationUnit join sits inside the last pair, so both versions stay balanced.
        sSQL = sSQL & " FROM ((((PurBillVouch m"
        sSQL = sSQL & " Inner join PurBillVouchs b on m.PBVID=b.PBVID)"
        sSQL = sSQL & " Left Join Ap_VouchType p ON m.cPBVBillType = p.cTypeCode)"
        sSQL = sSQL & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sSQL = sSQL & " )"
        sSQL = sSQL & " Left Join Vendor v ON v.cVenCode = m.cVenCode"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & " WHERE (m.dPBVDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sSQL = sSQL & " WHERE (m.dPBVDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If
        sSQL = sSQL & " Order by m.dPBVDate, m.PBVID,b.ID"


        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportIC_Buy _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranIC_Buy = True

    End Function

    ''' <summary>
    ''' Writes sales invoice lines for BegDate to EndDate in the same column layout as purchases,
    ''' with the customer as counterparty. Invoices with a non-empty cInvalider are skipped.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean

        Dim sSQL As String = ""

        OnTranIC_Sale = False

        '==========================================================
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.dDate"
        sSQL = sSQL & ",p.cTypeName"
        sSQL = sSQL & ",m.cSBVCode"
        sSQL = sSQL & ",m.cSBVCode"
        sSQL = sSQL & ",v.cCusName"
        sSQL = sSQL & ",m.cexch_name"
        sSQL = sSQL & ",m.iExchRate"
        sSQL = sSQL & ",b.cInvCode"
        sSQL = sSQL & ",b.iQuantity"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & ",u.cComunitName"
        Else
            sSQL = sSQL & ",i.cInvM_Unit"
        End If
        sSQL = sSQL & ",b.iTaxUnitPrice"
        sSQL = sSQL & ",b.iSum"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",m.iTaxRate/100"
        sSQL = sSQL & ",b.iTax"
        sSQL = sSQL & ",m.cMemo"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",m.cMaker"
        sSQL = sSQL & " FROM ((((SaleBillVouch m"
        sSQL = sSQL & " Inner join SaleBillVouchs b on m.SBVID=b.SBVID)"
        sSQL = sSQL & " Left Join Ap_VouchType p ON m.cVouchType = p.cTypeCode)"
        sSQL = sSQL & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If CDbl(sVersion) >= 8.5 Then
            sSQL = sSQL & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sSQL = sSQL & " )"
        sSQL = sSQL & " Left Join Customer v ON v.cCusCode = m.cCusCode"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sSQL = sSQL & " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If
        sSQL = sSQL & " and (m.cInvalider is NULL or m.cInvalider = '')"
        sSQL = sSQL & " Order by m.dDate, m.SBVID,b.AutoID"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportIC_Sale _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranIC_Sale = True

    End Function

    ''' <summary>
    ''' Writes salary data for CurYear and the period range. First it lists the salary item ids
    ''' configured in WA_GZtblset with iSetGZItemStyle 0. From them it builds an expression that
    ''' returns, for each item row, the matching d.F_&lt;id&gt; column of WA_GZData. The main query
    ''' then outputs month, person, grade, tax flag, item name with category, and that value.
    ''' </summary>
    Private Function OnTranWage() As Boolean

        Dim i As Integer
        Dim sSQL As String = ""
        Dim clsP8Client As New P8Client(m_DataBaseType)

        OnTranWage = False

        sSQL = "select distinct i.iGZItem_id "
        sSQL = sSQL & " from WA_GZItem i"
        sSQL = sSQL & " inner join WA_GZtblset t on i.iGZItem_id=t.iGZItem_id"
        sSQL = sSQL & " where t.iSetGZItemStyle=0"
        sSQL = sSQL & " order by 1"

        ' The item list is read through a separate client on the account's data connection, so the
        ' shared client keeps its settings.
        clsP8Client.ConnectionString = m_DataConn
        clsP8Client.CommandText = sSQL
        Dim vList As Object = clsP8Client.GetValues
        ' With no configured items, every row gets a fixed text value in place of a salary column.
        If vList.Count = 0 Then
            sItemValue = "'<无名称>'"
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sItemValue = "case i.iGZItem_id "
                For i = 0 To vList.Count - 1
                    sItemValue = sItemValue & " when " & xFormat(vList.Item(i), clsComm.iDataFormat.iInteger) & " then d.F_" & xFormat(vList.Item(i), clsComm.iDataFormat.iInteger)
                Next i
                sItemValue = sItemValue & " else 0 end"
            Else
                ' Access choose returns its n-th listed value for index n. The ids 1, 2 and 3 give
                ' choose(i.iGZItem_id,d.F_1,d.F_2,d.F_3), which yields d.F_2 for item 2.
                sItemValue = "choose(i.iGZItem_id"
                For i = 0 To vList.Count - 1
                    sItemValue = sItemValue & ",d.F_" & xFormat(vList.Item(i), clsComm.iDataFormat.iInteger)
                Next i
                sItemValue = sItemValue & ")"
            End If
        End If

        sSQL = "select d.iMonth"
        sSQL = sSQL & ",d.cPsn_Num"
        sSQL = sSQL & ",d.cPsn_Name"
        sSQL = sSQL & ",l.cPsnGrd"
        sSQL = sSQL & ",p.bTaxBz"
        sSQL = sSQL & ",n.cSetGZItemName + '(' + a.cGZGradeName + ')' "
        sSQL = sSQL & "," & sItemValue
        sSQL = sSQL & " from ((((WA_GZItem i"
        sSQL = sSQL & " inner join WA_GZtblset n on n.iGZItem_id=i.iGZItem_id)"
        sSQL = sSQL & " inner join WA_GZData d on i.cGZGradeNum=d.cGZGradeNum)"
        sSQL = sSQL & " inner join WA_psn p on d.cGZGradeNum=p.cGZGradeNum and d.cPsn_Num=p.cPsn_Num and d.cPsn_Name=p.cPsn_Name)"
        sSQL = sSQL & " inner join WA_grade l on p.iPsnGrd_id=l.iPsnGrd_id)"
        sSQL = sSQL & " inner join WA_account a on a.cGZGradeNum = p.cGZGradeNum"
        sSQL = sSQL & " where d.iYear=" & CurYear
        sSQL = sSQL & " and d.iMonth between " & BegPeriod & " and " & EndPeriod
        ' Sorting by person columns and then by the item's iOrder keeps each person's items
        ' together in the configured order.
        sSQL = sSQL & " order by 1,2,3,4,5, i.iOrder"

        If mExportClass.xExport_ToFile(sExportPath _
                               , clsExportTran.eExportFileType.iExportWage _
                               , mFormInfo.MyP8Client _
                               , sSQL _
                               , TranPgr _
                               , False _
                               , 1 _
                               , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranWage = True

    End Function


    ''' <summary>
    ''' Writes fixed-asset categories with code, name, parent, level and a leaf flag that is 1 when
    ''' lChilds is 0. Rows at level 0 are excluded.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean

        Dim sSQL As String = ""

        OnTranFA_Cate = False

        '=========================================================

        sSQL = "select sNum"
        sSQL = sSQL & ",sName"
        sSQL = sSQL & ",sParentNum"
        sSQL = sSQL & ",iLevel"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = sSQL & ",case when lChilds=0 then 1 else 0 end"
        Else
            sSQL = sSQL & ",iif(lChilds=0 ,1 ,0)"
        End If
        sSQL = sSQL & " from fa_AssetTypes"
        sSQL = sSQL & " where iLevel >0"
        sSQL = sSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportFA_Cate _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Cate = True

    End Function


    ''' <summary>
    ''' Writes one card per card number: the row with the highest sCardID among those with no
    ''' transaction date or one before EndDate. This gives each card's latest state before the end
    ''' of the range, joined to its depreciation method name and the unit of its category.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean

        Dim sSQL As String = ""

        OnTranFA_Card = False

        '=========================================================
        sSQL = "select c.sTypeNum"
        sSQL = sSQL & ",c.sCardNum"
        sSQL = sSQL & ",c.sAssetNum"
        sSQL = sSQL & ",c.sAssetName"
        sSQL = sSQL & ",c.sStyle"
        sSQL = sSQL & ",t.sUnit"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",c.dInputDate"
        sSQL = sSQL & ",z.sName"
        sSQL = sSQL & ",c.lLife"
        sSQL = sSQL & ",c.dblValue"                '原值
        sSQL = sSQL & ",c.dblTransInDeprTCard"       '累计折旧
        sSQL = sSQL & ",c.dblBVRate"         '残值
        sSQL = sSQL & " from (fa_Cards c"
        sSQL = sSQL & " Inner Join fa_Depreciations z on c.sDeprMethodID=z.sID) "
        sSQL = sSQL & " Inner Join fa_AssetTypes t on c.sTypeNum=t.sNum "
        sSQL = sSQL & " where c.sCardID IN("
        sSQL = sSQL & " SELECT  MAX(sCardID) "
        sSQL = sSQL & " FROM fa_Cards "
        sSQL = sSQL & " where (dTransDate is null "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = sSQL & " or dTransDate < convert(datetime, '" & EndDate & "')"
        Else
            sSQL = sSQL & " or dTransDate < CDate('" & EndDate & "')"
        End If
        sSQL = sSQL & " )"
        sSQL = sSQL & " GROUP BY sCardNum"
        sSQL = sSQL & " )"
        sSQL = sSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportFA_Card _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Card = True

    End Function

    ''' <summary>
    ''' Writes depreciation per card and period. The table stores each month in numbered columns, so
    ''' each period i adds a SELECT over dblMonthValue{i}, dblDeprRate{i} and dblDepr{i}, limited to
    ''' cards with non-zero depreciation that month. The SELECTs are joined by UNION ALL.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean

        Dim i As Integer
        Dim sSQL As String = ""

        OnTranFA_Depreciation = False

        '=========================================================

        sSQL = ""
        For i = BegPeriod To EndPeriod
            If sSQL <> "" Then
                sSQL = sSQL & vbCrLf & "union all"
            End If
            sSQL = sSQL & " select " & i
            ' The month-end date is the first of the next month minus one day, so period 4 gives
            ' April 30 of CurYear.
            sSQL = sSQL & ",'" & Strings.Format(DateAdd("m", 1, DateSerial(CurYear, i, 1)).AddDays(-1), "yyyy-MM-dd") & "'"
            sSQL = sSQL & ",sCardNum"
            sSQL = sSQL & ",dblMonthValue" & i '上期期末价值
            sSQL = sSQL & ",dblDeprRate" & i     '当期期末折旧率
            sSQL = sSQL & ",dblDepr" & i '当期期末折旧
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & " from fa_DeprTransactions"
            sSQL = sSQL & " where dblDepr" & i & " <> 0"
        Next i
        ' The sort is by period and then card number.
        sSQL = sSQL & vbCrLf & " order by 1,3"

        If mExportClass.xExport_ToFile(sExportPath _
                                       , clsExportTran.eExportFileType.iExportFA_Depreciation _
                                       , mFormInfo.MyP8Client _
                                       , sSQL _
                                       , TranPgr _
                                       , False _
                                       , 1 _
                                       , "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function


        TranPgr.AddStep()

        OnTranFA_Depreciation = True

    End Function


    '======================================================================================
    '   执行转换函数, 必须按标准设计函数体
    '======================================================================================
    Public Overrides Function OnMyTranProc() As Boolean

        ' Any runtime error in this method or in a step that has no handler of its own jumps to
        ' sError, which logs it and returns False.
        On Error GoTo sError

        OnMyTranProc = False

        ' All run settings are re-read here for each account, because WorkProc calls the batch
        ' once per checked node.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 5
        lPeriodCount = EndPeriod - BegPeriod + 1
        ' The shared client must point at this account's data file before the version lookup and
        ' the export steps.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        ' The version must be read before any step that compares CDbl(sVersion) against 8.5 or 10.
        sVersion = xFormat(OnGetU8Option(mFormInfo.MyP8Client.ConnectionString, "AA", "VersionFlag"), clsComm.iDataFormat.iString)

        ' Period dates come from the system database through m_sConn, using the account id in
        ' vAcct column 0. The date-filtered steps need BegDate and EndDate, so this lookup runs
        ' before them.
        OnGetPeriodDate(m_sConn, xFormat(vAcct(0), clsComm.iDataFormat.iString), CurYear _
                        , clsComm.ePeriodType.iPeriodMonth, 0, BegPeriod, EndPeriod, BegDate, EndDate)

        '=========   1.0 创建目标数据库   =========
        TranPgr.SetTipText("正在创建主文件...")
        ' The main definition file is created first; if that fails the method returns False and no
        ' data step runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath _
                                          , m_DataBaseType, iExportInfo _
                                          , lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0 _
                                          , "", "") = False Then Exit Function

        TranPgr.AddStep()

        ' The groups run in the fixed order finance, inventory, wage, fixed assets. Within each
        ' group a step runs only when its file type is selected in CheckExportFile.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If OnTranPeriod() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If OnTranProjectType() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If OnTranProject() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If OnTranAccount() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If OnTranGLBal() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If OnTranGLVoucher() = False Then GoTo Tran_Error
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) = True Then
                If OnTranICCate() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) = True Then
                If OnTranICType() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) = True Then
                If OnTranICItem() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) = True Then
                If OnTranICStock() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) = True Then
                If OnTranICBussType() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) = True Then
                If OnTranICBal() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) = True Then
                If OnTranICList() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) = True Then
                If OnTranIC_Buy() = False Then GoTo Tran_Error
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) = True Then
                If OnTranIC_Sale() = False Then GoTo Tran_Error
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) = True Then
                If OnTranWage() = False Then GoTo Tran_Error
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) = True Then
                If OnTranFA_Cate() = False Then GoTo Tran_Error
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) = True Then
                If OnTranFA_Card() = False Then GoTo Tran_Error
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) = True Then
                If OnTranFA_Depreciation() = False Then GoTo Tran_Error
            End If
        End If

        ' Export completion is signalled only after every selected step has succeeded.
        mExportClass.OnExportOK()

        Return True
' Any step returning False arrives here. It skips the remaining steps and OnExportOK, and False is
' returned. A runtime error reaches sError and also returns False.
Tran_Error:
        Return OnMyTranProc

sError:
        ' The error text is appended to the log in the export folder before False is returned.
        Call clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Return OnMyTranProc
    End Function

    ''' <summary>
    ''' True when the file type's numeric value is in the list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Builds the account's yearly data file path as folder\ZT&lt;account&gt;\&lt;four-digit
    ''' year&gt;\&lt;DataFile&gt;, dropping one trailing backslash from the folder first. Folder
    ''' D:\Acc\ with account 001 gives D:\Acc\ZT001\ followed by the year and UFData.mdb. Returns ""
    ''' when that file does not exist.
    ''' </summary>
    Private Function GetZTDB(ByVal sPath As String, ByVal sAccno As String, ByVal iYear As Long) As String

        If Strings.Right(sPath, 1) = "\" Then
            sPath = Strings.Left(sPath, Len(sPath) - 1)
        End If

        GetZTDB = sPath & "\ZT" & sAccno & "\" & Strings.Format(iYear, "0000") & "\" & mFormInfo.DataFile
        If File.Exists(GetZTDB) = False Then
            GetZTDB = ""
        End If
    End Function

    ''' <summary>
    ''' Reads one setting value from AccInformation by system id and name, through a separate client
    ''' on the given connection. Returns "" when the value is empty, when no row comes back
    ''' (ToString on a missing value raises and lands in the handler), or on any query error.
    ''' </summary>
    Private Function OnGetU8Option(ByVal sConn As String _
                                   , ByVal sCategory As String _
                                   , ByVal sKey As String) As String

        On Error GoTo get_error

        Dim clsP8Client As New P8Client(m_DataBaseType)
        OnGetU8Option = ""

        Dim xSQL As String
        xSQL = "Select cValue "
        xSQL = xSQL & " from AccInformation"
        xSQL = xSQL & " where cSysID='" & Replace(sCategory, "'", "''") & "'"
        xSQL = xSQL & " and cName='" & Replace(sKey, "'", "''") & "'"

        Dim vOption As String

        clsP8Client.ConnectionString = sConn
        clsP8Client.CommandText = xSQL
        vOption = xFormat(clsP8Client.GetValue.ToString, clsComm.iDataFormat.iString)
        If vOption <> "" Then
            Return vOption
        End If

        Exit Function

get_error:
        Exit Function

    End Function

    ''' <summary>
    ''' Returns the first item code of sTable (cInvCode for the inventory table, otherwise
    ''' citemcode). It returns "" when the table is empty, lacks that
    ''' column, or the query fails. Callers treat a non-empty result as "class has rows".
    ''' </summary>
    Private Function OnIsExistItemClass(ByVal sConn As String _
                                        , ByVal sTable As String) As String

        On Error GoTo get_error

        Dim clsP8Client As New P8Client(m_DataBaseType)
        OnIsExistItemClass = ""

        Dim xSQL As String
        ' Top 1 limits the probe to a single row, so the check stays cheap on large tables.
        xSQL = "SELECT Top 1 " & IIf(LCase(sTable) = "inventory", "cInvCode", "citemcode")
        xSQL = xSQL & " FROM " & sTable

        Dim vOption As String

        clsP8Client.ConnectionString = sConn
        clsP8Client.CommandText = xSQL
        vOption = xFormat(clsP8Client.GetValue.ToString, clsComm.iDataFormat.iString)
        If vOption <> "" Then
            Return vOption
        End If

        Exit Function

get_error:
        Exit Function

    End Function

    ''' <summary>
    ''' Checks that a column exists by running a SELECT of it on the account's data connection. Exec
    ''' returning "" counts as success and gives True; any other return or a raised error gives
    ''' False. The balance export uses it to choose between iYPeriod and iPeriod filters.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean

        On Error GoTo get_error

        Dim clsP8Client As New P8Client(m_DataBaseType)
        fn_Check = False

        Dim xSQL As String = " select " & sField & " from " & sTable

        Dim sReturn As String
        clsP8Client.ConnectionString = m_DataConn
        clsP8Client.CommandText = xSQL
        sReturn = clsP8Client.Exec
        If sReturn = "" Then
            Return True
        Else
            Exit Function
        End If

        Exit Function

get_error:
        Exit Function
    End Function

    ''' <summary>
    ''' Builds a SUM that only counts rows of month iMonth, with nulls as 0. For Access and month 3
    ''' this is Sum(iif(iMonth=3,iif(Isnull(f),0,f),0)). Any database type other than Access or SQL
    ''' Server gives "", which leaves an empty column in the calling query.
    ''' </summary>
    Private Function GetCurSum(ByVal dbType As DBExpand.eDataBaseType, ByVal sFieldName As String, _
                               ByVal iMonth As Long) As String


        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            Return "Sum(iif(iMonth=" & iMonth & "," & GetIsNull(dbType, sFieldName, "0") & ",0))"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            Return "Sum(case when iMonth = " & iMonth & " then " & GetIsNull(dbType, sFieldName, "0") & " else 0 end)"
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Same per-month SUM as GetCurSum, but over end minus in plus out, giving the opening value of
    ''' that month.
    ''' </summary>
    Private Function GetCurBeg(ByVal dbType As DBExpand.eDataBaseType, ByVal sEName As String, ByVal sIName As String, ByVal sOName As String, _
                               ByVal iMonth As Long) As String
        Dim str As String = GetIsNull(dbType, sEName, "0") & " - " & GetIsNull(dbType, sIName, "0") & " + " & GetIsNull(dbType, sOName, "0")
        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            Return "Sum(iif(iMonth=" & iMonth & "," & str & ",0))"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            Return "Sum(case when iMonth = " & iMonth & " then " & str & " else 0 end)"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Null-replacement expression in the syntax of each database: Access nests Isnull in iif, SQL
    ''' Server uses Isnull(field, default). sDefault is inserted as SQL text, so it may be a column
    ''' name as well as a constant.
    ''' </summary>
    Private Function GetIsNull(ByVal dbType As DBExpand.eDataBaseType, ByVal sFieldName As String, _
                               Optional ByVal sDefault As String = "0") As String

        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            Return "iif(Isnull(" & sFieldName & ")," & sDefault & "," & sFieldName & ")"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            Return "Isnull(" & sFieldName & "," & sDefault & ")"
        Else
            Return ""
        End If
    End Function


#Region "Old Functions"

    ''' <summary>
    ''' Fills BegDate and EndDate for the period range. Without a connection string, the clsComm
    ''' helpers compute them, passing iDays only for non-monthly period types. With one, UA_Period
    ''' supplies dBegin of the first period and dEnd of the last. Because both are ByRef, a value
    ''' already present survives when the lookup returns nothing and it is still a valid date. An
    ''' error exits and leaves the values as they were.
    ''' </summary>
    Private Sub OnGetPeriodDate(ByVal sMainConn As String, ByVal sAccno As String, ByVal CurYear As Long,
                             ByVal iPeriodType As clsComm.ePeriodType, ByVal iDays As Long,
                             ByVal BegPeriod As Long, ByVal EndPeriod As Long,
                             ByRef BegDate As String, ByRef EndDate As String)


        On Error GoTo get_error

        Dim clsP8Client As New P8Client(m_DataBaseType)

        If sMainConn = "" Then
            If iPeriodType = clsComm.ePeriodType.iPeriodMonth Then
                BegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, 0)
                EndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, 0)
            Else
                BegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, iDays)
                EndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, iDays)
            End If
        Else
            Dim xSQL As String
            Dim sReturn As String

            xSQL = "Select dBegin "
            xSQL = xSQL & " from UA_Period"
            xSQL = xSQL & " where Cacc_id='" & Replace(sAccno, "'", "''") & "'"
            xSQL = xSQL & " and iYear=" & CurYear
            xSQL = xSQL & " and iID = " & BegPeriod
            clsP8Client.ConnectionString = sMainConn
            clsP8Client.CommandText = xSQL
            sReturn = clsComm.xFormat(CStr(clsP8Client.GetValue), clsComm.iDataFormat.iString)
            If sReturn <> "" Then
                BegDate = sReturn
            End If

            ' The fallback start is the first day of the month, so period 3 gives the year, then
            ' -03-01.
            If BegDate = "" Or IsDate(BegDate) = False Then
                BegDate = Strings.Format(CurYear, "0000") & "-" & Strings.Format(BegPeriod, "00") & "-01"
            End If

            xSQL = "Select dEnd "
            xSQL = xSQL & " from UA_Period"
            xSQL = xSQL & " where cAcc_id='" & Replace(sAccno, "'", "''") & "'"
            xSQL = xSQL & " and iYear=" & CurYear
            xSQL = xSQL & " and iID = " & EndPeriod

            clsP8Client.CommandText = xSQL
            sReturn = clsComm.xFormat(CStr(clsP8Client.GetValue), clsComm.iDataFormat.iString)
            If sReturn <> "" Then
                EndDate = sReturn
            End If
            ' The fallback end is the last day of EndPeriod's month, found as the first of the
            ' next month minus one day.
            If EndDate = "" Or IsDate(EndDate) = False Then
                EndDate = Strings.Format(DateAdd("m", 1, DateSerial(CurYear, EndPeriod, 1)).AddDays(-1), "yyyy-MM-dd")
            End If
        End If

        Exit Sub

get_error:
        Exit Sub

    End Sub
#End Region

End Class
