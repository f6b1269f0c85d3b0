' Exports financial data from an InterBase accounting set into the export files of the p8Form
' framework. A registry search or a chosen account-set file fills the tree with one row per
' account set; column 3 of that row holds the set's .gdb path and column 4 its server. Selecting a
' node opens that database and reads the set's start year and month, which decide the years and
' periods offered. Starting a transfer runs WorkProc on a background helper, which sets the
' connection for each checked node before calling the base batch routine. OnMyTranProc writes the
' define file and then each selected export in a fixed order. All of these share
' mFormInfo.MyP8Client, TranPgr and the year and period fields.
Imports CommLib.clsComm
Imports CommLib.clsCompressFile.clsGZip
Imports SysProg
Imports CommLib
Imports p8Form
Imports System.IO

Public Class frmE2Int
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' reused by every load and export query, so each method sets ConnectionString and CommandText
    ''' again before it runs a query.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    ''' <summary>
    ''' Account-set row taken from a tree node's Tag. Column 3 is the .gdb path and column 4 the
    ''' server, matching the column order built in OnLoadAcctFile and OnLoadDataFile.
    ''' </summary>
    Private vAcct As System.Data.DataRow
    Private m_sFile As String
    ''' <summary>
    ''' Progress helper created anew for each transfer in OnTranProc. Each export checks its Stoped
    ''' flag after writing and calls AddStep once for every finished file.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Private CurYear As Int32
    Private BegPeriod As Int32
    Private EndPeriod As Int32
    Private iExportInfo As ArrayList
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String
    ''' <summary>
    ''' Number of project columns written for accounts, balances and vouchers. OnMyTranProc sets it
    ''' to 2: one slot for the client code and one for the vendor code.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private m_SD_Ver As String
    ''' <summary>
    ''' Start year and month of the open account set, read in OnLoadYear. OnLoadPeriod uses them to
    ''' leave out months before the set began.
    ''' </summary>
    Private m_iStartYear, m_iStartMon As Int32
    ''' <summary>
    ''' Server used for account-set connections. When it is empty, OnLoadAcctFile replaces it with
    ''' this machine's host name, and that value then stays in place for later calls.
    ''' </summary>
    Private sServer As String

    ''' <summary>
    ''' Copies the shared year, period and export selection before the designer code runs.
    ''' OnMyTranProc copies them again at export time, so any changes made in the form take effect.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base start is called first with Nothing and again once mFormInfo is filled. The filled
    ''' settings must therefore be complete before the second call.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_InterBase}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*ACCSET*.*"
        mFormInfo.AcctFileCaption = "速达帐套文件 (*ACCSET*.*)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.gdb"
        mFormInfo.DataFileCaption = "速达数据文件 (*.gdb)"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Stops at the first registry subkey whose name contains "E2". It tries the single-user setup
    ''' path, then the server setup path, then the client ini, and returns at most one entry.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim iDBCounter As Long
        Dim ht As New Hashtable
        Dim arrHt As New ArrayList
        Dim sParam As String = ""
        Dim strRting() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\SuperData", "")
        For iDBCounter = 0 To strRting.Length - 1
            ' After the loop, sName holds the matching key name when Exit For fired; otherwise it
            ' holds the last key enumerated.
            sName = xFormat(strRting(iDBCounter), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
            If sName Like "*E2*" Then
                sParam = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData\" & strRting(iDBCounter) & "\E2.Single", "SetupPath", "") & "\E2AccSet"
                If System.IO.File.Exists(sParam) Then
                    sServer = ""
                    Exit For
                End If
                sParam = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData\" & strRting(iDBCounter) & "\E2.Server", "SetupPath", "") & "\E2AccSet"
                If System.IO.File.Exists(sParam) Then
                    sServer = ""
                    Exit For
                End If
                ' For a client install, the ini's Login/RemoteServer value names the server, and
                ' subkeys are enumerated with that server passed along. The first non-empty server
                ' setup path gets "\E2AccSet" appended; if none is found, sParam keeps the ini
                ' path.
                sParam = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData\" & strRting(iDBCounter) & "\E2.Client", "SetupPath", "") & "\SDE2.ini"
                If System.IO.File.Exists(sParam) Then
                    sServer = CommLib.DBExpand.xReadProFile(sParam, "Login", "RemoteServer")
                    Dim strSubSubKey() As String
                    strSubSubKey = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData", sServer)
                    Dim iSubSubKeycounter As Long
                    For iSubSubKeycounter = 0 To strSubSubKey.Length - 1
                        sParam = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData\" & strSubSubKey(iSubSubKeycounter) & "\E2.Server", "SetupPath", sServer)
                        If sParam <> "" Then
                            sParam &= "\E2AccSet"
                            Exit For
                        End If
                    Next
                End If
                ' Leaves after the first "E2" key whether or not any of the three files was found.
                Exit For
            End If
        Next
        ' sPara can name a file that does not exist when none of the three probes succeeded.
        If sName Like ("*E2*") Then
            ht.Add("sName", sName & "(Interbase)")
            ht.Add("sPara", sParam)
            arrHt.Add(ht)
        End If

        Return arrHt
    End Function

    ''' <summary>
    ''' Appends "\E2AccSet" to the given setup folder. Only when that file exists does it become the
    ''' account file and show in cobServer, and only then does the function return True.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        If StartPara <> "" Then
            StartPara &= "\E2AccSet"
            If System.IO.File.Exists(StartPara) Then
                mFormInfo.mAcctFile = StartPara
                cobServer.Text = mFormInfo.mAcctFile
                OnAutoSearch = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Ignores the passed name list and gives the base only m_sFile, the .gdb path of the set last
    ''' loaded or exported.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrDBNameIni As New ArrayList
        arrDBNameIni.Add(m_sFile)
        MyBase.OnTranTableProc(arrDBNameIni, v)
    End Sub

    ''' <summary>
    ''' The function never assigns its result, so it returns False; the real outcome arrives later
    ''' in CompleteProc. TranPgr is stored on mFormInfo so the base code reports to the same
    ''' progress window.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        MyBase.EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the background thread, handling one checked node after another. Any exception stops
    ''' the remaining nodes and passes its message through e.Result, and Finally closes the progress
    ''' window in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim i As Int32
        Try
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    m_sFile = TVItems.Nodes(i).Tag.item(3)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' The connection is built from the column 3 path with no server. The same
                    ' string goes to m_sConn and to the shared client used by the exports.
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
                    mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
                    ' For "Set|Corp" the company name becomes "Corp"; without a "|" the whole
                    ' trimmed text is used.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(0))
                    End If
                    MyBase.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Controls are re-enabled first so the form stays usable after a failure. A non-null Result
    ''' means WorkProc caught an exception, and in that case the success handler is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' In account-set style the file is queried for every set it lists; otherwise a single .gdb
    ''' file yields one row. Any error shows a message and leaves the tree as the first base call
    ''' left it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err1

        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim vDataTable As System.Data.DataTable = Nothing

        ' An empty name exits after the base reset, leaving the tree without rows.
        If IsNothing(sFile) Or sFile = "" Then Exit Sub

        m_sFile = sFile
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vDataTable = OnLoadAcctFile(m_sFile)
        Else
            vDataTable = OnLoadDataFile(m_sFile)
        End If

        MyBase.OnLoadTree(vDataTable)
        OnSelectFristAcct(TVItems)
        Exit Sub
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs when a node is chosen. OnLoadYear must come before OnLoadPeriod, because the period
    ''' list depends on the start year and month that OnLoadYear reads.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err1

        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        e.Nodes.Clear()
        m_sFile = vAcct(3)
        ' When the set's .gdb path is missing, the message differs by collect style and no years
        ' are loaded.
        If Not System.IO.File.Exists(m_sFile) Then
            If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ePeriod Then
                CommLib.ModPub.MsgBox("请数据文件！", MsgBoxStyle.Critical, "")
            Else
                CommLib.ModPub.MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Critical, "")
            End If
            Exit Sub
        End If

        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Lists the sets in the ACCSET table whose DELFLAG is the string 'False', ordered by set name.
    ''' The columns are name, "name|company", company, .gdb path, server and 0, so columns 3 and 4
    ''' line up with vAcct.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo Err1
        Dim vDataTable As System.Data.DataTable = Nothing
        If sServer = "" Then sServer = System.Net.Dns.GetHostName

        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile, sServer, "", "", "", "", "", "", "")
        Dim sql As String = "SELECT distinct ACCSETNAME"
        sql &= ",ACCSETNAME || '|' || CORPNAME  "
        sql &= ",CORPNAME,'"
        ' The directory and server are placed inside SQL string literals, so single quotes are
        ' doubled. For example, account file C:\Acc\E2AccSet and set A01 give C:\Acc\Data\A01.gdb.
        sql &= Replace(Path.GetDirectoryName(sFile), "'", "''") & "\Data\' || ACCSETNAME || '.gdb'"
        sql &= ",'" & Replace(sServer, "'", "''") & "'"
        sql &= ",0"
        sql &= " FROM ACCSET "
        sql &= " WHERE DELFLAG='False' "
        sql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        OnLoadAcctFile = mFormInfo.MyP8Client.GetDataTable
        Exit Function
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds a one-row table for a single .gdb file and returns Nothing if the file is missing.
    ''' Fcode is always "001", and both name columns fall back to the file name without extension
    ''' when AccInfo has no CORPNAME.
    ''' </summary>
    Public Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo Err1
        Dim myDataTable As New System.Data.DataTable
        Dim drNew As System.Data.DataRow
        If Not System.IO.File.Exists(sFile) Then Exit Function

        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile, sServer, "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = "select CORPNAME from AccInfo"

        Dim FDWMC As String = mFormInfo.MyP8Client.GetValue
        myDataTable.Columns.Add("Fcode")
        myDataTable.Columns.Add("Fname")
        myDataTable.Columns.Add("FDWMC")
        myDataTable.Columns.Add("FPath")
        myDataTable.Columns.Add("FServer")
        drNew = myDataTable.NewRow
        drNew("Fcode") = "001"
        drNew("Fname") = IIf(FDWMC = "", xGetFileNameWOExt(sFile), FDWMC)
        drNew("FDWMC") = IIf(FDWMC = "", xGetFileNameWOExt(sFile), FDWMC)
        drNew("FPath") = sFile
        drNew("FServer") = ""
        myDataTable.Rows.Add(drNew)
        OnLoadDataFile = myDataTable
        Exit Function
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Reads StartYear, CurrYear, StartMon and CurrMon through SD_Option, overwriting the iEndYear
    ''' argument. An empty option value fails the conversion to a number and lands in Err1.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo Err1
        Dim sAcctFile As String
        Dim sDataFile As String
        Dim vDataTable As New System.Data.DataTable

        MyBase.OnLoadYear(0, 0)

        sAcctFile = CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        sDataFile = CommLib.clsComm.xFormat(vAcct(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

        ' The set is reported missing only when no server is given and the local file is absent;
        ' with a server, the local existence check does not apply.
        If sDataFile = "" And Not System.IO.File.Exists(sAcctFile) Then
            CommLib.ModPub.MsgBox("帐套文件丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If


        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sAcctFile, sDataFile, "", "", "", "", "", "", "")
        iBegYear = SD_Option("StartYear")
        iEndYear = SD_Option("CurrYear")
        iBegPeriod = SD_Option("StartMon")
        iEndPeriod = SD_Option("CurrMon")
        ' Kept apart: iBegYear and BegPeriod take the year and period chosen for the export.
        m_iStartYear = iBegYear
        m_iStartMon = iBegPeriod

        ' A zero or negative year stops here, before the base receives any year range.
        If iBegYear <= 0 Or iEndYear <= 0 Then
            CommLib.ModPub.MsgBox("速达财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        MyBase.OnLoadYear(iBegYear, iEndYear)
        Exit Function
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
        Exit Function
    End Function

    ''' <summary>
    ''' The argument is ignored. If the chosen year is the set's start year and the start month is
    ''' 4, the list is 4 through 12; any other year gets 1 through 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim m As Int32

        MyBase.OnLoadPeriod(Nothing)

        Dim arrPeriods As New ArrayList
        CurYear = mFormInfo.iBegYear

        If m_iStartYear = CurYear Then
            For m = m_iStartMon To 12
                arrPeriods.Add(m)
            Next
        Else
            For m = 1 To 12
                arrPeriods.Add(m)
            Next
        End If
        MyBase.OnLoadPeriod(arrPeriods)
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim strGLPeriod As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' DISTINCT over a constant gives one row per table only when that table has rows, so type '1'
    ''' (clients) or '2' (vendors) appears only if such records exist. SD_Cast gives both literals
    ''' the same type across the union.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        strSql &= " SELECT distinct '1'"
        strSql &= "," & SD_Cast("'客户核算'")
        strSql &= " FROM Client"
        strSql &= vbCrLf & " union all" & vbCrLf
        strSql &= " SELECT distinct '2'"
        strSql &= "," & SD_Cast("'供应商核算'")
        strSql &= " FROM Vendor "
        strSql &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' The type codes '1' and '2' match OnTranProjectType, and rows are sorted by type and then by
    ''' code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        OnTranProject = False
        strSql = " SELECT '1'"
        strSql &= "," & SD_Cast("ClientNo")
        strSql &= "," & SD_Cast("shortname")
        strSql &= ",'',1,1"
        strSql &= " FROM Client "
        strSql &= vbCrLf & " union all" & vbCrLf
        strSql &= " SELECT '2'"
        strSql &= "," & SD_Cast("VendorNo")
        strSql &= "," & SD_Cast("shortname")
        strSql &= ",'',1,1"
        strSql &= " FROM Vendor "
        strSql &= vbCrLf & " Order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False
        strSql = "SELECT subcode"
        strSql &= ",name"
        strSql &= ",pfn_substr(subcode,1,1) "
        strSql &= ",pfn_DC(dcflag)"
        ' The last column keeps the character at position 2 of paytype times 11. For paytype 1,
        ' that is "11", which gives "1"; for paytype 0, it is "0", which gives an empty string.
        strSql &= ",cast(paytype/2 as integer)"
        strSql &= ",substr(cast((paytype * 11) as varchar(2)),2,2)"
        strSql &= " FROM subject"
        strSql &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Runs in one of two modes chosen by OnIsZZGLBal: one query per month of the chosen range, or
    ''' a single opening-balance query for BegPeriod. The single query adds client and vendor
    ''' balances as project rows.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strSql As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim iMonth As Integer
            For iMonth = BegPeriod To EndPeriod
                strSql = "SELECT k.subcode"
                strSql &= ", " & iMonth
                strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit))  "
                strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdamt) - pfn_NVN(b.bcamt))  "
                strSql &= ",pfn_NVN(b.bdebit)"
                strSql &= ",pfn_NVN(b.bcredit)"
                strSql &= ",pfn_NVN(b.bdamt)"
                strSql &= ",pfn_NVN(b.bcamt)"
                strSql &= " FROM balance b"
                strSql &= " inner Join subject k on b.subid=k.id"
                ' Format pads the month, so month 3 gives the four-digit year followed by "03". A
                ' range of 3 to 5 runs three queries, for months 03, 04 and 05.
                strSql &= " where b.yearmon = '" & Format(CurYear, "0000") & Format(iMonth, "00") & "'"

                ' All months go to the same GL balance file type; only the first month's call
                ' passes False for the flag, and later months pass True.
                If iMonth = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, TranPgr, True, 1, "") Then Exit Function
                End If
            Next
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            strSql = "SELECT k.subcode"
            Dim iCount As Integer
            ' The subject branch adds iMaxProjectCount blank columns, while the client and vendor
            ' branches always emit exactly two. The union columns therefore line up only while
            ' iMaxProjectCount is 2.
            For iCount = 1 To iMaxProjectCount
                strSql &= "," & SD_Cast("''")
            Next
            strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit))  "
            strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdamt) - pfn_NVN(b.bcamt))  "
            strSql &= " FROM balance b"
            strSql &= " inner Join subject k on b.subid=k.id"
            strSql &= " where b.yearmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"

            strSql &= vbCrLf & " union all" & vbCrLf
            strSql &= " SELECT k.subcode"
            strSql &= "," & SD_Cast("c.ClientNo")
            strSql &= "," & SD_Cast("''")
            strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) "
            ' Zero is cast to DOUBLE PRECISION so this column's type matches the amount column of
            ' the subject branch.
            strSql &= ",cast(0 as DOUBLE PRECISION)"
            strSql &= " FROM  ClientBala b"
            strSql &= " inner Join subject k on b.subid=k.id"
            strSql &= " inner Join Client c on b.Clientid=c.Clientid"
            strSql &= " where b.yearmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"

            strSql &= vbCrLf & " union all" & vbCrLf
            strSql &= " SELECT k.subcode"
            strSql &= "," & SD_Cast("''")
            strSql &= "," & SD_Cast("v.VendorNo")
            strSql &= ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) "
            strSql &= ",cast(0 as DOUBLE PRECISION)"
            strSql &= " FROM VendorBALA b"
            strSql &= " inner Join subject k on b.subid=k.id"
            strSql &= " inner Join Vendor v on b.VendorID=v.VendorID"
            strSql &= " where yearmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
            strSql &= " order by 1"

            ' With two project columns, the sort becomes "order by 1,2,3": subject, then client
            ' code, then vendor code.
            For iCount = 1 To iMaxProjectCount
                strSql &= "," & iCount + 1
            Next
            strSql &= " "

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' The inner joins require a subject and a voucher type. The left joins keep lines that have no
    ''' client or vendor, leaving those columns null.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False

        strSql = "SELECT m.credid"
        strSql &= ",m.creddate"
        strSql &= ",pfn_substr(m.yearmon,5,6)"
        strSql &= ",t.name"
        strSql &= ",m.credno"
        strSql &= ",m.billnumber"
        strSql &= ",k.subcode"
        strSql &= ",c.ClientNo"
        strSql &= ",v.VendorNo"
        strSql &= ",b.brief"
        strSql &= ",b.debit"
        strSql &= ",b.credit"
        strSql &= ",0"
        strSql &= ",0"
        strSql &= ",m.BILLMAKER"
        strSql &= " FROM credence m"

        strSql &= " inner Join creditem b on m.credid = b.credid"
        strSql &= " inner Join subject k on b.subid=k.id"
        strSql &= " inner Join credtype t on m.credtypeid = t.credtypeid"
        strSql &= " left Join Client c on b.Clientid=c.Clientid"
        strSql &= " left Join VENDOR v on b.Vendorid=v.Vendorid"

        ' The range runs from the start of BegPeriod to the end of EndPeriod within CurYear. The
        ' sort keeps each voucher's lines together in line-number order.
        strSql &= " Where m.creddate between '" & xOnGetBegDate(CurYear, BegPeriod, 0) & "'"
        strSql &= " and '" & xOnGetEndDate(CurYear, EndPeriod, 0) & "'"
        strSql &= " order by m.yearmon,m.credtypeid,m.credno,b.fenluno"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' The define file receives the period count EndPeriod - BegPeriod + 1; for example, 3 to 5
    ''' gives 3. Any error is written to a log in the export folder, and the function then returns
    ''' False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err1
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 2

        TranPgr.SetTipText("正在创建主文件...")
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")) Then Exit Function
        TranPgr.AddStep()

        ' AndAlso skips an unselected file type without running its query. A failed or stopped
        ' export returns False here, so the later files are not written and OnExportOK is not
        ' reached.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
Err1:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' True when the file type's numeric value is in the list of file types selected for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Uses m_sConn, so a connection string must already be set, as OnLoadYear does just before its
    ''' calls. The key is pasted into the SQL as a column name; the result is the first cell of the
    ''' first AccInfo row, or "" when there is none.
    ''' </summary>
    Private Function SD_Option(ByVal sKey As String) As String
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = "Select " & sKey & " from AccInfo"
        mFormInfo.MyP8Client.GetDataTable()
        Dim myDataTable As System.Data.DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(myDataTable) OrElse myDataTable.Rows.Count = 0 Then
            SD_Option = ""
            Exit Function
        End If
        SD_Option = myDataTable.Rows(0)(0)
    End Function

    ''' <summary>
    ''' "where 1=2" returns no rows, so the query only tests whether the column can be selected. The
    ''' result is True when Exec returns an empty string, and any raised error leaves it False. Its
    ''' own client leaves the shared client's settings untouched.
    ''' </summary>
    Private Function fn_FieldExist(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err1

        Dim vP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim sql As String

        fn_FieldExist = False
        sql = "Select " & sField & " from " & sTable & " where 1=2"
        vP8Client.ConnectionString = m_sConn
        vP8Client.CommandText = sql
        fn_FieldExist = (vP8Client.Exec = "")
        Exit Function
Err1:
        Exit Function
    End Function

    ''' <summary>
    ''' Gives literals and code columns the same varchar(40) type, so the branches of each union
    ''' have matching column types.
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        SD_Cast = "cast(" & sFeild & " as varchar(40))"
    End Function

End Class
