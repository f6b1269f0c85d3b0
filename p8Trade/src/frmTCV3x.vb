' Exports ledger data from SQL Server account-set databases into the program's export files, with
' the frmP8Form base class driving the screens. OnP8Search finds install folders through uninstall
' registry keys, and OnAutoSearch reads the server name from the folder's Tc.ini. OnLoadTree lists
' the account-set databases found on that server, and OnLoadTreeItem connects to one of them to
' fill the year and period lists. OnTranProc runs OnTranBatch once for each checked account set
' after setting the shared connection and company name. OnMyTranProc writes the define file and
' then each selected export file in a fixed order. The steps share m_sConn, the period fields,
' iMaxProjectCount and the progress object pAvi.
Imports System.IO
Imports p8Form
Imports SysProg
Imports CommLib
Public Class frmTCV3x
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client connection string is replaced each time
    ''' another account set is loaded or exported.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Tag row of a tree node, in the column order built by OnLoadAcctMore: 0 is Database, 1 is
    ''' Display, 2 is ServerName.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String
    ''' <summary>
    ''' Created in OnTranProc; every export step calls xAddStep after its file and checks xStoped so
    ''' the user can stop the run.
    ''' </summary>
    Private pAvi As clsProgress

    ''' <summary>
    ''' These start from module values when the form is built; OnMyTranProc reloads them before
    ''' exporting, so later changes to the year or period range are used.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String
    ''' <summary>
    ''' Set to 2 in OnMyTranProc and passed to xExport_ToFile for the account, balance and voucher
    ''' files, which is the number of auxiliary dimensions (B and C) the account query can flag; the
    ''' other files pass 1.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vPeriodTab As DataTable
    Private sDBName As String
    Private sServer As String
    ''' <summary>
    ''' Earliest voucher year, set by OnLoadYear.
    ''' </summary>
    Private BegYear As Integer


    Sub New()
        MyBase.new()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' The base is called once with Nothing, then again once mFormInfo is filled: database
    ''' collection, financial export only, SQL Server only, and a Tc.ini account file that is not
    ''' tied to a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Tc.ini"
        mFormInfo.AcctFileCaption = "软件帐套文件(Tc.ini)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Three uninstall keys are checked in turn. A key counts only if its DisplayName is not empty
    ''' and the folder derived from its UninstallString exists. Each match adds a Hashtable with
    ''' sName (display name) and sPara (folder). Any error jumps to err_handle, so the function
    ''' returns Nothing rather than a partial list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err_handle
        Dim newhash As New Hashtable
        Dim aListCompany As New ArrayList

        Dim sName As String
        Dim sPath As String
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\高校财务管理系统3.5", "DisplayName", "")
        If sName <> "" Then
            sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\高校财务管理系统3.5", "UninstallString", "")
            ' The first two keys both point at the gxcw3.5 subfolder; the third uses tccw4.0.
            sPath = OnGetSYPath(sPath) & "\gxcw3.5"
            If Not Directory.Exists(sPath) Then sPath = ""
            If sPath <> "" Then
                newhash.Add("sName", sName)
                newhash.Add("sPara", sPath)
                aListCompany.Add(newhash)
            End If
        End If


        sName = ""
        sPath = ""

        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\天财高校财务管理系统4.0", "DisplayName", "")
        If sName <> "" Then
            sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\天财高校财务管理系统4.0", "UninstallString", "")
            sPath = OnGetSYPath(sPath) & "\gxcw3.5"
            If Not Directory.Exists(sPath) Then sPath = ""
            If sPath <> "" Then
                ' A fresh Hashtable is needed because the earlier one may already be in the list,
                ' and adding "sName" to it again would throw on the duplicate key.
                newhash = New Hashtable
                newhash.Add("sName", sName)
                newhash.Add("sPara", sPath)
                aListCompany.Add(newhash)
            End If
        End If

        sName = ""
        sPath = ""
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\天财财务管理信息系统4.0", "DisplayName", "")
        If sName <> "" Then
            sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\天财财务管理信息系统4.0", "UninstallString", "")
            sPath = OnGetSYPath(sPath) & "\tccw4.0"
            If Not Directory.Exists(sPath) Then sPath = ""
            If sPath <> "" Then
                newhash = New Hashtable
                newhash.Add("sName", sName)
                newhash.Add("sPara", sPath)
                aListCompany.Add(newhash)
            End If
        End If

        Return aListCompany
err_handle:
    End Function
    ''' <summary>
    ''' StartPara is an sPara folder from OnP8Search. The result is True only when that folder holds
    ''' Tc.ini. In that case the uppercased servername from its [database] section goes into
    ''' cobServer, and the full ini path becomes AcctFile.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        If StartPara <> "" Then

            Dim sServer As String
            StartPara = StartPara & "\Tc.ini"
            If File.Exists(StartPara) Then
                sServer = UCase(DBExpand.xReadProFile(StartPara, "database", "servername"))
                mFormInfo.AcctFile = StartPara
                cobServer.Text = sServer
                OnAutoSearch = True
            End If

        End If
    End Function

    ''' <summary>
    ''' The dbname list passed in is ignored; the base always gets a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim sdb As New ArrayList
        sdb.Add(m_sFile)
        MyBase.OnTranTableProc(sdb, v)
    End Sub


    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is exported when OnCheckInput rejects the connection fields.
        If Not OnCheckInput() Then Exit Function

        ' The progress object must exist before any export step runs, since each step calls pAvi.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        Dim iCount As Integer
        For iCount = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(iCount).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(iCount).Tag) = True, "", TVItems.Nodes(iCount).Tag)
                sDBName = vAcct(0)
                sServer = vAcct(2)

                ' With bolConWithServer the server comes from the account row; otherwise the IP,
                ' instance and port fields are used. Both branches take the user name and password
                ' fields.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Node text is "database|company", and the part after the first bar is the company
                ' name; for example "db01|Unit A" gives "Unit A". Text without a bar is used
                ' whole.
                If InStr(TVItems.Nodes(iCount).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes(iCount).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes(iCount).Text)
                End If
                OnTranBatch()
            End If
        Next
        ' Called once after all checked account sets have been processed.
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Both load types end in OnLoadAcctMore, which queries the server, so m_DataBaseType is copied
    ''' first for the queries it runs. Errors are shown in a message box and the tree is left as the
    ''' first base call made it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle

        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim tabAcct As DataTable = Nothing
        If m_eLoadType = frmP8Form.eLoadType.Acct Then
            tabAcct = OnLoadAcct()
        ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            tabAcct = OnLoadAcctMore()
        End If
        MyBase.OnLoadTree(tabAcct)
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Rebuilds the connection for the clicked account set and reloads years and periods; its child
    ''' nodes are cleared first.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrHandle
        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
        e.Nodes.Clear()

        sDBName = vAcct(0)
        sServer = vAcct(2)

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' m_sConn and the client connection must be set here, because OnLoadYear and OnLoadPeriod
        ' both query through them.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' OnLoadPeriod reads the year selection from cobYear and mFormInfo.iBegYear, so it runs
        ' after the year list is loaded.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Reads account sets from an ini file. [zt] ZTMC holds section names separated by semicolons,
    ''' and each section gives DATABASE and SERVERNAME. For example "A;B;" yields rows for A and B,
    ''' and the empty trailing entry is skipped. The result is Nothing for an empty path, and also,
    ''' with a message, for a missing file or when no rows are found.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim vName As Object, bill As DataTable
        If sFile = "" Then Exit Function
        If File.Exists(sFile) = False Then
            MsgBox("数据库配置文件丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        bill = New DataTable
        bill.TableName = "AcctData"
        bill.Columns.Add("Database")
        bill.Columns.Add("Display")
        bill.Columns.Add("ServerName")

        vName = Split(DBExpand.xReadProFile(sFile, "zt", "ZTMC"), ";")

        If IsArray(vName) = False Then Exit Function
        Dim i As Integer
        Dim _sDB As String, _sServer As String
        Dim row As DataRow
        For i = LBound(vName) To UBound(vName)
            Me.sName = clsComm.xFormat(vName(i))
            If sName <> "" Then
                row = bill.NewRow
                _sDB = clsComm.xFormat(DBExpand.xReadProFile(sFile, sName, "DATABASE"))
                _sServer = clsComm.xFormat(DBExpand.xReadProFile(sFile, sName, "SERVERNAME"))
                row.Item("Database") = _sDB
                ' sName is known to be non-empty here, so Display is always "database|section".
                row.Item("Display") = _sDB & IIf(sName = "", "", "|" & sName)
                row.Item("ServerName") = _sServer
                bill.Rows.Add(row)
            End If
        Next

        If bill Is Nothing Or bill.Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        OnLoadAcctFile = bill
    End Function

    ''' <summary>
    ''' Delegates to OnLoadAcctMore; on an error it shows the message and returns Nothing.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo err_handle

        Return OnLoadAcctMore()
err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing
    End Function

    ''' <summary>
    ''' Connects to master on the chosen server and asks xSQL_FindDB for databases matching zwbmzd.
    ''' For each database it opens a second connection to read the company name from zwxtcs
    ''' (ZW_SYDWMC). dt refers to the same table as bill, so the error path returns whatever rows
    ''' were added before the failure.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo err_handle

        Dim Arr As New ArrayList
        Dim bill As New DataTable
        bill.Columns.Add("Database")
        bill.Columns.Add("Display")
        bill.Columns.Add("ServerName")
        Dim dt As DataTable = bill
        Dim row As DataRow
        Dim _sDB As String, _sServer As String, _sCompanyName As String, _sConn As String
        Dim i As Integer

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Arr = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "zwbmzd")
        If DirectCast(Arr(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            ' An empty result shows a message and returns the column-only table, not Nothing.
            Return dt
        End If
        For i = 0 To DirectCast(Arr(0), DataTable).Rows.Count - 1
            row = bill.NewRow
            _sDB = DirectCast(Arr(0), DataTable).Rows(i).Item(0)
            If bolConWithServer Then
                _sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _sDB, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                _sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _sDB, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            _sCompanyName = GetSQLValues(_sConn, "select val from zwxtcs where csmc='ZW_SYDWMC'")

            row("Database") = _sDB
            ' The server stored is cobServer.Text even when connecting by IP, and OnTranProc and
            ' OnLoadTreeItem later read it as vAcct(2).
            row("ServerName") = cobServer.Text
            ' For example "db01" with company "X" gives "db01|X", and with no company name just
            ' "db01".
            row("Display") = _sDB & IIf(_sCompanyName = "", "", "|" & _sCompanyName)
            bill.Rows.Add(row)
        Next



        Return bill
err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function


    ''' <summary>
    ''' The arguments are ignored; the range is the min and max kjnd in zwpzb. An aggregate without
    ''' GROUP BY returns one row even for an empty table, so an account set with no vouchers gives
    ''' NULLs, which format to 0. Given min 2019 and max 2021, the base receives 2019 and 2021.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String = "select min(kjnd),max(kjnd) from zwpzb"
        Dim vImported As DataTable

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        vImported = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vImported) = True OrElse vImported.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        iStartYear = clsComm.xFormat(vImported.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        BegYear = iStartYear
        iEndYear = clsComm.xFormat(vImported.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim Arr As System.Collections.ArrayList
        Dim vPeriod As Object
        Dim i, iBeg, iEnd As Integer
        MyBase.OnLoadPeriod(Nothing)
        Arr = New ArrayList


        CurYear = mFormInfo.iBegYear


        ' ZW_QYNDQJ is read as a six-digit year and period: "202104" gives year 2021 (held in
        ' iEnd) and start period 4. A missing value gives 0, whose last two characters give 0,
        ' which is then raised to 1.
        iBeg = clsComm.xFormat(GetSQLValues(m_sConn, "select val from zwxtcs where csmc='ZW_QYNDQJ'"), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEnd = clsComm.xFormat(Microsoft.VisualBasic.Left(iBeg, 4), clsComm.iDataFormat.iInteger, Nothing, 0)
        iBeg = clsComm.xFormat(Microsoft.VisualBasic.Right(iBeg, 2), clsComm.iDataFormat.iInteger, Nothing, 0)
        If iBeg <= 0 Then iBeg = 1

        Dim sSQL As String
        sSQL = "select distinct qjbh"
        sSQL = sSQL & " From zwkjqj"
        ' Only when the selected year equals the start year are earlier periods dropped (qjbh >=
        ' '04' in the example); other years list every distinct period.
        If iEnd = Me.cobYear.Text Then sSQL = sSQL & " Where qjbh>='" & Format(iBeg, "00") & "'"
        sSQL = sSQL & " Order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        vPeriod = mFormInfo.MyP8Client.GetDataTable

        ' The period table is kept in vPeriodTab even when it is empty.
        vPeriodTab = vPeriod

        If IsNothing(vPeriod) = True OrElse vPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        For i = 0 To vPeriod.Rows.Count - 1
            Arr.Add(vPeriod.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(Arr)
    End Function


#Region " Export Data "


    ''' <summary>
    ''' qsrq and jsrq are held as MMDD and prefixed with CurYear, so with CurYear 2021 '0301'
    ''' becomes '2021-03-01'. Only periods from BegPeriod on are exported. Like the other steps, it
    ''' returns False on export failure or a stop, and adds a progress step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = "SELECT qjbh "
        sSQL = sSQL & ",'" & CurYear & "' + '-' + left(qsrq,2) + '-' + right(qsrq,2)"
        sSQL = sSQL & ",'" & CurYear & "' + '-' + left(jsrq,2) + '-' + right(jsrq,2)"
        sSQL = sSQL & " FROM zwkjqj "
        sSQL = sSQL & " Where qjbh>='" & Format(BegPeriod, "00") & "'"
        sSQL = sSQL & " ORDER BY qjbh"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L) = False) Then
        ElseIf pAvi.xStoped() Then
        Else
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    ''' <summary>
    ''' Two constant rows need no table: B for department and C for project. These codes must match
    ''' the ones OnTranProject and OnTranAccount emit.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        sSQL = "SELECT distinct 'B'"
        sSQL = sSQL & ",'部门核算'"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'C'"
        sSQL = sSQL & ",'项目核算'"


        sSQL = sSQL & " ORDER BY 1"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L) = False) Then
        ElseIf pAvi.xStoped() Then
        Else
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    ''' <summary>
    ''' Departments come from zwbmzd, with the parent code derived from the table's coding rule by
    ''' xGetParentCode, plus level (jc) and leaf flag (mx). Only leaf projects from zwxmzd are
    ''' added, with an empty parent, level 1 and leaf 1. The project code is xmnm, the same column
    ''' the balance and voucher queries emit, so those references match. Rows are sorted by type and
    ''' then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = ""
        sSQL = sSQL & " SELECT 'B'"
        sSQL = sSQL & ",bmbh"
        sSQL = sSQL & ",bmmc"
        sSQL = sSQL & "," & clsComm.xGetParentCode(m_DataBaseType, "bmbh", OnGetOption(m_sConn, "zwbmzd"), "")
        sSQL = sSQL & ",jc"
        sSQL = sSQL & ",mx"
        sSQL = sSQL & " FROM zwbmzd"

        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'C'"
        sSQL = sSQL & ",xmnm"
        sSQL = sSQL & ",xmmc"
        sSQL = sSQL & ",''"

        sSQL = sSQL & ",1" 'jc
        sSQL = sSQL & ",1" 'mx
        sSQL = sSQL & " FROM zwxmzd"
        sSQL = sSQL & " where mx=1"

        sSQL = sSQL & " order by 1,2"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L) = False) Then
        ElseIf pAvi.xStoped() Then
        Else
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    ''' <summary>
    ''' 导出科目信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT distinct kmbh"
        sSQL = sSQL & ",kmmc "
        sSQL = sSQL & ",kmsx "
        ' yefx '1' gives direction 1 and any other value gives -1; the balance query uses the same
        ' sign.
        sSQL = sSQL & ",case when yefx='1' then 1 else -1 end "
        ' Counts the auxiliary dimensions of the account: with both bmhs and xmhs '1' the count is
        ' 2, matching iMaxProjectCount. The next two columns give the dimension codes B and C.
        sSQL = sSQL & ",CAST(bmhs as int)+ Cast(xmhs as int)"
        sSQL = sSQL & ",case when bmhs='1' then 'B' else ''end "
        sSQL = sSQL & ",case when xmhs='1' then 'C' else ''end "

        ' The parent account code is derived from the zwkmzd coding rule fetched by OnGetOption.
        sSQL = sSQL & "," & CommLib.clsComm.xGetParentCode(m_DataBaseType, "kmbh", OnGetOption(m_sConn, "zwkmzd"), "") '取上级科目
        sSQL = sSQL & ",jc"
        sSQL = sSQL & ",mx"
        sSQL = sSQL & " FROM zwkmzd "
        sSQL = sSQL & " ORDER BY kmbh"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, (Me.iMaxProjectCount)) = False) Then
        ElseIf pAvi.xStoped() Then
        Else
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function

    ''' <summary>
    ''' OnIsZZGLBal picks the mode. The first mode exports account balances for every period in the
    ''' range from zwkmje. The second exports only BegPeriod, with account rows from zwkmje plus
    ''' department and project rows from zwfzje. A failed export or a stop jumps past the
    ''' assignment, so False is returned.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            sSQL = "SELECT b.kmbh"
            sSQL = sSQL & " ,b.kjqj"
            ' The opening balance is dqye - sign*(jffs - dffs), with dqye read as the period's
            ' ending balance. With sign 1, dqye 500, debit 200 and credit 50, the result is 350.
            ' With sign -1 and the same figures, it is 650.
            sSQL = sSQL & " ,b.dqye - (case when k.yefx='1' then 1 else -1 end ) * (b.jffs - b.dffs)"
            sSQL = sSQL & " ,0 "
            sSQL = sSQL & " ,b.jffs"
            sSQL = sSQL & " ,b.dffs"
            sSQL = sSQL & " ,0" 'bwbz
            sSQL = sSQL & " ,0" 'hddw
            sSQL = sSQL & " From zwkmje b left join zwkmzd k on b.kmbh = k.kmbh"
            sSQL = sSQL & " WHERE b.kjnd = '" & Format(CurYear, "0000") & "'"
            sSQL = sSQL & " and b.kjqj between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
            sSQL = sSQL & " order by 2,1"
            If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L) = False) Then GoTo errhand
            If pAvi.xStoped() Then GoTo errhand
            pAvi.xAddStep()
        Else
            sSQL = "SELECT b.kmbh"
            ' Account-level rows carry empty department and project so both halves of the UNION
            ' ALL have five columns.
            sSQL = sSQL & ",'' "
            sSQL = sSQL & ",'' "
            sSQL = sSQL & ",b.dqye - (case when k.yefx='1' then 1 else -1 end ) * (b.jffs - b.dffs)"
            sSQL = sSQL & ",0 "

            sSQL = sSQL & " From zwkmje b left join zwkmzd k on b.kmbh = k.kmbh"
            sSQL = sSQL & " WHERE b.kjnd = '" & Format(CurYear, "0000") & "' and b.kjqj='" & Format(BegPeriod, "00") & "'"

            sSQL = sSQL & " Union all"

            sSQL = sSQL & " SELECT b.kmbh"
            sSQL = sSQL & ",b.bmbh "
            sSQL = sSQL & ",z.xmnm "
            sSQL = sSQL & ",b.dqye - (case when k.yefx='1' then 1 else -1 end ) * (b.jffs - b.dffs)"
            sSQL = sSQL & ",0 " 'bwbz
            ' The left join to zwxmzd on bmbh and xmbh keeps auxiliary balance rows with no
            ' matching project row, with an empty xmnm, as the voucher query does.
            sSQL = sSQL & " From zwfzje b left join zwkmzd k on b.kmbh = k.kmbh left join zwxmzd z on b.bmbh = z.bmbh and b.xmbh=z.xmbh "
            sSQL = sSQL & " WHERE b.kjnd = '" & Format(CurYear, "0000") & "' and b.kjqj='" & Format(BegPeriod, "00") & "'"
            sSQL = sSQL & " Order by b.kmbh"
            If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount) = False) Then GoTo errhand
            If pAvi.xStoped() Then GoTo errhand
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
errhand:
    End Function

    ''' <summary>
    ''' One row is written per voucher line, ordered by voucher internal number and then line number
    ''' so each voucher's lines stay together. pzrq is yyyymmdd, so '20210315' becomes '2021-03-15'.
    ''' Because zwpzfl is left-joined, a voucher with no lines still gives one row with null line
    ''' columns. The range is CurYear and BegPeriod through EndPeriod.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        sSQL = "SELECT NULL "
        sSQL = sSQL & ",left(v.pzrq,4) + '-' + substring(v.pzrq,5,2) + '-' + right(v.pzrq,2) "
        sSQL = sSQL & ",v.kjqj"
        sSQL = sSQL & ",g.lxmc"
        sSQL = sSQL & ",v.pzbh"
        sSQL = sSQL & ",v.fjzs"
        sSQL = sSQL & ",f.kmbh"

        sSQL = sSQL & ",f.bmbh "
        sSQL = sSQL & ",z.xmnm "

        sSQL = sSQL & ",f.zy "
        sSQL = sSQL & ",f.jje "
        sSQL = sSQL & ",f.dje "
        sSQL = sSQL & ",0 "
        sSQL = sSQL & ",0 "
        sSQL = sSQL & ",v.zdr "
        sSQL = sSQL & " FROM zwpzb v"
        sSQL = sSQL & " LEFT JOIN zwpzfl f ON v.pznm = f.pznm"
        sSQL = sSQL & " LEFT  JOIN zwpzlx g ON v.lxbh = g.lxbh"
        sSQL = sSQL & " LEFT  JOIN zwxmzd z ON f.bmbh = z.bmbh and f.xmbh=z.xmbh "
        sSQL = sSQL & " WHERE v.kjnd = '" & Format(CurYear, "0000") & "'"
        sSQL = sSQL & " AND v.kjqj BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "'"
        sSQL = sSQL & " ORDER BY v.pznm,f.flbh"

        If (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount) = False) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Reloads the year and period range and the export path, then writes the define file with the
    ''' period count, for example 12 for periods 1 to 12. Each file type is then exported only when
    ''' the financial export info is selected and CheckExportFile includes it. Any runtime error is
    ''' logged to the export path and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        Me.iMaxProjectCount = 2

        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then    '基本档案
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '会计期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '项目核算类型信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目档案
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目档案
            ' A failed or stopped step stops the later files, and False is returned.
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Reached only after every selected file has been written without a failure or a stop.
        mExportClass.OnExportOK()

        OnMyTranProc = True
        Exit Function
err:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the file type is in the mArrExportFileType selection list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region


#Region " Private GetSomeInfo "
    Private Function OnGetSYPath(ByVal sPath As String) As String
        On Error Resume Next
        sPath = Trim(sPath)
        Dim Part As Long
        Part = InStr(1, sPath, " ")
        sPath = Mid(sPath, Part + 1)
        OnGetSYPath = xGetPathName(sPath)
    End Function

    ''' <summary>
    ''' One trailing backslash is removed, then the text is cut at the last backslash. "C:\App\Sub\"
    ''' gives "C:\App", and text with no backslash gives "".
    ''' </summary>
    Private Function xGetParentDirectory(ByVal sPath As String) As String
        On Error Resume Next
        Dim sParent As String = ""

        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
        If InStr(1, sPath, "\") = 0 Then
            sParent = ""
        Else
            ' InStr on the reversed text finds the last backslash from the end. For "C:\App\x.log"
            ' (12 characters), it is at 6, so the first 6 characters "C:\App" are kept.
            sParent = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If
        xGetParentDirectory = sParent
    End Function
    Private Function xGetPathName(ByVal sFile As String)
        On Error Resume Next
        xGetPathName = xGetParentDirectory(sFile)
    End Function

    ''' <summary>
    ''' Runs the query on a new client for the given connection and returns its first value
    ''' formatted, or "" when that is empty. If GetValue yields Nothing, ToString throws and the
    ''' function returns Nothing. In VB string comparison Nothing equals "", so callers that test
    ''' for "" also catch this case.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo err_handle

        Dim sRet As String
        Dim pClient As New CommLib.P8Client(m_DataBaseType)
        sRet = ""
        pClient.ConnectionString = sConn
        pClient.CommandText = sSQL
        Dim vValue As String
        vValue = clsComm.xFormat(pClient.GetValue().ToString())
        If vValue <> "" Then
            Return vValue
        End If
        Return sRet
err_handle:
    End Function

    ''' <summary>
    ''' Returns the coding rule (bmgz) stored in zwbmgz for a dictionary table such as zwbmzd or
    ''' zwkmzd, or "" when it cannot be read; xGetParentCode uses it to derive parent codes.
    ''' </summary>
    Function OnGetOption(ByVal sConn As String, ByVal sKey As String) As String
        On Error GoTo err_handle

        Dim strSQL As String
        OnGetOption = ""

        strSQL = "Select bmgz "
        strSQL = strSQL & " from zwbmgz"
        strSQL = strSQL & " where bmbm='" & sKey & "'"
        OnGetOption = clsComm.xFormat(GetSQLValues(sConn, strSQL))

        Exit Function
err_handle:

    End Function

#End Region
End Class
