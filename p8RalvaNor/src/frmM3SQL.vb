' Reads an accounting system's ledgers and exports their general-ledger data to files. Ledgers are
' listed either from a local Access `linkset` table or by scanning every SQL Server database that
' holds an `FVOUCHERMST` table. Each ledger becomes a tree node whose Tag is a DataRow. Selecting
' a node points `m_sConn` at that ledger's database, then fills the years and periods from its
' `FSysParams` settings. A transfer walks the checked nodes, repoints `m_sConn` for each one and
' calls `OnTranBatch`. `OnMyTranProc` runs fixed export steps that share `pAvi`, `sExportPath`,
' `CurYear`, `BegPeriod`, `EndPeriod` and the single `mFormInfo.MyP8Client`.
Imports p8Form
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsComm.eExportInfo
Imports CommLib.clsString
Imports CommLib.clsFile
Imports CommLib.clsReg
Imports CommLib.DBExpand
Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.clsProgress
Imports CommLib.clsProgress.iProgressBarType
Imports CommLib.ModPub
Imports CommLib.clsFormExpand

Partial Public Class frmM3SQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form, which also owns `MyP8Client`, the one query client whose
    ''' ConnectionString every method here overwrites before use.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the ledger currently selected or being exported; its column 2 is the "Database"
    ''' column of the table built by the loaders.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in `OnTranProc`; every export step checks `xStoped` and adds a step
    ''' through it, so it must exist before `OnMyTranProc` runs.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' These three start from the shared globals; `OnLoadPeriod` overwrites `BegPeriod`/`EndPeriod`
    ''' for display, and `OnMyTranProc` reloads all three from the globals before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Replaced by `mFormInfo.eDataBaseType` in `OnLoadTree`; it fills the DBType column of each
    ''' ledger row and selects the null-substitution syntax in `N2Z`.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType = eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Project-column count passed to the account, opening-balance and voucher exports;
    ''' `OnMyTranProc` and `OnTranProjectType` both set it to 1.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string for the selected ledger database; `OnGetOption` always switches the client
    ''' back to it, so it must be set before any option is read.
    ''' </summary>
    Dim m_sConn As String

    Dim BegDate As String, EndDate As String

    Dim mDBName As String = ""

    ''' <summary>
    ''' The base is called first with Nothing and again with the filled settings. The form collects
    ''' from a database, offers only the finance export and only SQL Server, and reads a ledger file
    ''' named without a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        '设置  导出格式
        mFormInfo.IntArrExportInfo = New Integer() {iExportInfo_Fin}
        '设置  数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {eDB_SQLServer}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Template.db"
        mFormInfo.AcctFileCaption = "M3帐套文件(Template.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Looks up the uninstall entry in HKLM. If its display name matches the pattern `*M3*`, the
    ''' folder of the uninstall command becomes the ledger path and the server text. The result
    ''' holds one hashtable with sName/sPara, or nothing when no match is found.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim dParamHash As New Hashtable
        Dim iResut As New ArrayList
        Dim iPath As String = ""
        ' `sName` is not declared in this class; the display name is stored there and also
        ' returned in the hashtable.
        sName = clsComm.OnlyText(clsReg.RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                    "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\M3ERP", _
                                                    "DisplayName", ""))
        If sName Like "*M3*" Then
            iPath = clsComm.OnlyText(clsReg.RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                        "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\M3ERP", _
                                                        "UninstallString", ""))
            iPath = clsFile.GetParentPath(iPath)
            mFormInfo.mAcctFile = iPath
            cobServer.Text = iPath
            dParamHash.Add("sName", sName)
            dParamHash.Add("sPara", iPath)
            iResut.Add(dParamHash)
        End If
        Return iResut
    End Function

    ''' <summary>
    ''' Automatic search is not offered: the function returns False before reaching the handler
    ''' label.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    ''' <summary>
    ''' Returns ledgers from the `linkset` table of the Access file named in `mFormInfo.AcctFile`.
    ''' On an empty table or an error it returns the first, column-less table assigned to the
    ''' result, so the caller's loop over rows adds nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim dtAcct As New DataTable, dt As DataTable
        Dim sConn As String
        Dim sSQL As String
        dt = New DataTable
        OnLoadAcct = dtAcct

        ' Access connection to the ledger list file, using the login text boxes as its user and
        ' password.
        sConn = xGetConntionString(ConfigData, eDB_Access, mFormInfo.AcctFile, "", "", "", _
                          txtUID.Text, txtPWD.Text, "", "", "")

        ' Column order matters because rows are read by index: 0 bh, 1 "bh|mc" display text, 2 mc,
        ' 3 port, 4 server, 5 name, 6 Passkey, 7 dbName.
        sSQL = "select bh"
        sSQL = sSQL & ",bh+'|'+mc"
        sSQL = sSQL & ",mc"
        sSQL = sSQL & ",port"
        sSQL = sSQL & ",server"
        sSQL = sSQL & ",name"
        sSQL = sSQL & ",Passkey"
        sSQL = sSQL & ",dbName"
        sSQL = sSQL & " from linkset"
        sSQL = sSQL & " order by bh"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"
        ' Column positions are relied on elsewhere: `OnLoadTree` reads index 5 (DispName) for node
        ' text, and `vAcct.Item(2)` reads Database. Both loaders must keep this order.
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("Port")
        dtAcct.Columns.Add("Name")
        dtAcct.Columns.Add("Passkey")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("M3ERP财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim r As DataRow
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            ' Rows whose number (bh) is blank are skipped, so they never reach the tree.
            If clsComm.xFormat(dt.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) <> "" Then
                r = dtAcct.NewRow
                r.Item("ZtBh") = clsComm.xFormat(dt.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                r.Item("ZtName") = clsComm.xFormat(dt.Rows(i).Item(2), iDataFormat.iString, Nothing, 0)

                r.Item("Database") = clsComm.xFormat(dt.Rows(i).Item(7), iDataFormat.iString, Nothing, 0)
                r.Item("ServerName") = clsComm.xFormat(dt.Rows(i).Item(4), iDataFormat.iString, Nothing, 0)
                r.Item("DBType") = m_DataBaseType
                r.Item("DispName") = clsComm.xFormat(dt.Rows(i).Item(1), iDataFormat.iString, Nothing, 0)

                r.Item("Port") = clsComm.xFormat(dt.Rows(i).Item(3), iDataFormat.iString, Nothing, 0)
                r.Item("Name") = clsComm.xFormat(dt.Rows(i).Item(5), iDataFormat.iString, Nothing, 0)
                r.Item("Passkey") = clsComm.xFormat(dt.Rows(i).Item(6), iDataFormat.iString, Nothing, 0)
                dtAcct.Rows.Add(r)
            End If
        Next

        OnLoadAcct = dtAcct
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists ledgers by scanning the server itself. It reads every non-system database from
    ''' `master`, then keeps those that contain a user table named `FVOUCHERMST`. Ledger numbers are
    ''' built as 001, 002, … from the row position.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim dtAcct As New DataTable, dtZtFile As DataTable, dtTmp As DataTable, dtDB As DataTable
        Dim sConn As String
        Dim sSQL As String
        OnLoadAcctMore = dtAcct

        ' The server is taken either from the combo text or from the separate IP, instance and
        ' port boxes. The same choice is repeated wherever a connection is built.
        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", _
                              "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, _
                              txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' Skips the system and sample databases by upper-cased name.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtDB = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        If IsNothing(dtDB) OrElse dtDB.Rows.Count = 0 Then
            MsgBox("无M3ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To dtDB.Rows.Count - 1
            ' Builds one UNION ALL query. For databases A and B it becomes "select 'A' n1,…,'A' n4
            ' from [A].dbo.sysobjects where … Union All select 'B' … order by 1". A database
            ' appears only if it has the voucher table. Quotes are doubled in literals and `]` is
            ' doubled inside brackets.
            If sSQL <> "" Then
                sSQL = sSQL & " Union All "
            End If
            sSQL = sSQL & " select '" & Replace(clsComm.xFormat(dtDB.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(dtDB.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(dtDB.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(dtDB.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            sSQL = sSQL & " from [" & Replace(clsComm.xFormat(dtDB.Rows(i).Item(0), iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQL = sSQL & " where upper(name) ='FVOUCHERMST' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL = sSQL & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtZtFile = mFormInfo.MyP8Client.GetDataTable

        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("Port")
        dtAcct.Columns.Add("Name")
        dtAcct.Columns.Add("Passkey")

        If IsNothing(dtZtFile) OrElse dtZtFile.Rows.Count = 0 Then
            MsgBox("无M3ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim r As DataRow

        For i = 0 To dtZtFile.Rows.Count - 1
            If clsComm.xFormat(dtZtFile.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) <> "" Then
                r = dtAcct.NewRow
                ' The number comes from the row index, so a skipped blank row leaves a gap in the
                ' numbering (e.g. 001, 003).
                r.Item("ZtBh") = Strings.Format(i + 1, "000")
                r.Item("ZtName") = clsComm.xFormat(dtZtFile.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                r.Item("Database") = clsComm.xFormat(dtZtFile.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                ' Server name is the combo text even when the IP/instance boxes were used to
                ' connect; port, user name and password columns stay empty.
                r.Item("ServerName") = cobServer.Text
                r.Item("DBType") = m_DataBaseType
                r.Item("DispName") = Strings.Format(i + 1, "000") & "|" & clsComm.xFormat(dtZtFile.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                r.Item("Port") = ""
                r.Item("Name") = ""
                r.Item("Passkey") = ""
                dtAcct.Rows.Add(r)
            End If
        Next
        OnLoadAcctMore = dtAcct
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the year list, then reloads it from the `StartYear` and
    ''' `CurrentYear` GL options of the selected ledger (`m_sConn`). The return value is never
    ''' assigned, so it returns False.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim iStartYear1 As Integer = xFormat(OnGetOption("StartYear", "GL"), iDataFormat.iInteger, Nothing, 0)
        Dim iEndYear1 As Integer = xFormat(OnGetOption("CurrentYear", "GL"), iDataFormat.iInteger, Nothing, 0)

        Call MyBase.OnLoadYear(iStartYear1, iEndYear1)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Period list runs up to 12. It starts at the `StartPeriod` option only when the chosen start
    ''' year equals the `StartYear` option, otherwise at 1. Example: start year equal and
    ''' `StartPeriod` = 4 gives 4..12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        Dim i As Integer

        Call MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriodOut As New ArrayList

        If mFormInfo.iBegYear = xFormat(OnGetOption("StartYear", "GL"), iDataFormat.iInteger, Nothing, 0) Then
            ' The option text is converted to Integer implicitly; a non-numeric value jumps to the
            ' error handler.
            BegPeriod = OnGetOption("StartPeriod", "GL")
        Else
            BegPeriod = 1
        End If

        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arrPeriodOut.Add(i)
        Next
        MyBase.OnLoadPeriod(arrPeriodOut)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds a flat tree with one node per ledger row, using the loader chosen by `m_eLoadType`.
    ''' Node text is DispName and Tag is the DataRow itself. The first ledger is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Dim i As Integer
        Call MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If

        For i = 0 To dt.Rows.Count - 1
            Dim nNode As TreeNode = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            nNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Reacts only to nodes tagged with a ledger DataRow. The connection must be set before the
    ''' company name, years and periods are read, because `OnGetOption` queries through `m_sConn`.
    ''' Years are loaded before periods because the period start depends on the chosen begin year.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sBook As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct.Item(2)
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", _
                          txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, _
                                             txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Company name comes from the ledger's `CompanyName` option when present, otherwise
            ' from the node text.
            If OnGetOption("CompanyName", "GL") <> "" Then
                txtCustName.Text = OnGetOption("CompanyName", "GL")
            Else
                txtCustName.Text = e.Text
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Recursively visits a TreeView or TreeNode (late-bound, both expose Nodes). Each checked leaf
    ''' with a DataRow tag is exported through `iniTranPar`, in tree order. It returns True only
    ''' when a match occurs at the level it was called on; results of the recursive calls are
    ''' discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nNode As TreeNode
        For Each nNode In e.Nodes
            If nNode.Checked AndAlso nNode.Nodes.Count = 0 AndAlso _
               nNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(nNode)
            Else
                GetNode(nNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one checked ledger for export: sets `vAcct`, `mDBName`, the company name and
    ''' `m_sConn`, then starts the batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct.Item(2)
        ' The company name is the text after the first `|`, so "001|Sales" gives "Sales", and
        ' "a|b|c" gives "b". Text without `|` is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", _
                      txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, _
                                         txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function

    ''' <summary>
    ''' Entry point of a transfer. After input validation it creates a single-bar progress, shares
    ''' it through `mFormInfo.TranPgr`, sizes the steps, exports each checked ledger, then finishes
    ''' the batch. The return value is never set.
    ''' </summary>
    Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function


        pAvi = New clsProgress(iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim mStep As New clsProStep(Me)

        pAvi.xSetProgressStep(mStep.OnGetSetp, 0)

        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs the export for the current ledger. Period settings, export path and export kinds are
    ''' reloaded from the globals first. The master file is written next, then each selected file
    ''' type in a fixed order. The first failing step returns False, and `OnExportOK` runs only
    ''' after all succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' Period count is EndPeriod − BegPeriod + 1, e.g. 4..12 gives 9.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
           iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Steps run in order: periods, project types, projects, accounts, balances, vouchers. Each
        ' step runs only when `CheckExportFile` shows its file type is selected.
        If iExportInfo.Contains(iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function

    ''' <summary>
    ''' Exports the fiscal periods. With `PeriodByMonth` = "1` the export class builds 12 monthly
    ''' periods itself. Otherwise one row (number, start, end) is built per period from the
    ''' `PeriodDates` text. Each period uses 4 characters there, MMDD.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False
        Dim iperiodcount As Integer = _
            xFormat(OnGetOption("PeriodCount", "GL"), iDataFormat.iInteger, Nothing, 0)
        If OnGetOption("PeriodByMonth", "GL") = "1" Then
            If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, _
                                        12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        Else
            sSQL = ""
            Dim i As Integer
            ' For period i the start month is at character 4i−3 and the day at 4i−1; for i = 2
            ' that is positions 5 and 7. The end is the next period's start minus one day.
            For i = 1 To iperiodcount
                If i > 1 Then sSQL = sSQL & " union all"
                sSQL = sSQL & " Select " & CStr(i)
                sSQL = sSQL & ",convert(datetime, '" & CStr(CurYear) & "-' + substring(KeyValue," & CStr(i * 4 - 3) & ",2) + '-' + substring(KeyValue," & CStr(i * 4 - 1) & ",2))"
                ' The last period ends one day before the first period's start date in the
                ' following year.
                If i = iperiodcount Then
                    sSQL = sSQL & ",convert(datetime, '" & CStr(CurYear + 1) & "-' + substring(KeyValue,1,2) + '-' + substring(KeyValue,3,2)) - 1"
                Else
                    sSQL = sSQL & ",convert(datetime, '" & CStr(CurYear) & "-' + substring(KeyValue," & CStr((i + 1) * 4 - 3) & ",2) + '-' + substring(KeyValue," & CStr((i + 1) * 4 - 1) & ",2)) - 1"
                End If

                sSQL = sSQL & " from FSysParams"
                sSQL = sSQL & " where TypeNo='GL'"
                sSQL = sSQL & " and  KeyNo='PeriodDates'"
            Next
            sSQL = sSQL & " Order By 1"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' Later account, balance and voucher exports pass iMaxProjectCount, the one project
        ' column their queries carry.
        iMaxProjectCount = 1
        ' A single constant row: one project type 'W' for client/supplier accounting.
        sSQL = " SELECT distinct 'W'"
        sSQL = sSQL + ",'往来核算'"
        sSQL = sSQL + " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        ' Clients and suppliers are exported under type 'W'. Their codes are prefixed 'C' and 'S'
        ' so the two sets cannot collide. The same prefixes are rebuilt in the balance and voucher
        ' queries.
        sSQL = "select 'W','C'+CltNO,CltName,'',1,1"
        sSQL = sSQL & " from FClient"
        sSQL = sSQL & " Union All "
        sSQL = sSQL & " select 'W','S'+SupNO,SupName,'',1,1"
        sSQL = sSQL & " from FSupplier"
        sSQL = sSQL & " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT a.AccountNO"
        sSQL = sSQL & ",a.AccountName"
        sSQL = sSQL & ",left(a.AccountNO,1)"
        ' Balance direction: dc = 0 exports 1, any other value exports −1.
        sSQL = sSQL & ",case when a.dc= 0 then 1 else -1 end"
        sSQL = sSQL & ",p.IsWL"
        sSQL = sSQL & " from FAccount a"
        ' IsWL is 1 for accounts linked to a project drawn from the client or supplier tables.
        ' Accounts without such a link get NULL from the left join.
        sSQL = sSQL & " left join ("
        sSQL = sSQL & " select AccountID"
        sSQL = sSQL & ", (case when count(*) >0 then 1 else 0 end) IsWL"
        sSQL = sSQL & " from FActProject "
        sSQL = sSQL & " where ProjectID in (select ProjectID from FProjectMST where TableName in ('FClient','FSupplier'))"
        sSQL = sSQL & " group by AccountID"
        sSQL = sSQL & " ) p on a.AccountID = p.AccountID"
        sSQL = sSQL & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports balances in one of two layouts chosen by `OnIsZZGLBal`. Amounts and quantities are
    ''' signed by account direction, so a credit-direction account with AmountInit 500 exports −500.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim iPeriod As Integer
        OnTranGLBal = False

        ' Per-period layout: one query per period from BegPeriod to EndPeriod, with opening values
        ' plus period debit/credit amounts and quantities. No project column is included.
        If OnIsZZGLBal(mFormInfo) Then
            For iPeriod = BegPeriod To EndPeriod
                sSQL = " select a.AccountNo,"
                sSQL = sSQL & iPeriod
                sSQL = sSQL & ",b.AmountInit * (case when a.dc= 0 then 1 else -1 end)"
                sSQL = sSQL & ",b.QtyInit * (case when a.dc= 0 then 1 else -1 end)"

                sSQL = sSQL & " ,Debit"
                sSQL = sSQL & " ,Credit"
                sSQL = sSQL & " ,DebitQty"
                sSQL = sSQL & " ,CreditQty"

                sSQL = sSQL & " FROM FBalance b"
                sSQL = sSQL & " inner join FAccount a on b.AccountID=a.AccountID"
                sSQL = sSQL & " left  join FProjectDTLH p on p.PrjItemID =b.PrjItemID and (p.FClient>0 or FSupplier>0)"
                sSQL = sSQL & " left  join FClient c on p.FClient=c.CltID"
                sSQL = sSQL & " left  join FSupplier s on p.FSupplier=s.SupID"

                sSQL = sSQL & " WHERE b.VYear= " & CurYear
                sSQL = sSQL & " and b.VPeriod= " & iPeriod
                sSQL = sSQL & " order by 1,2"

                ' The flag argument is False only for the first period and True for later ones, so
                ' all periods go to the same balance file. The progress step is added once after
                ' the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, iPeriod > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Opening-only layout: balances of BegPeriod, with the client ('C'+code) or supplier
            ' ('S'+code) project code, or '' when the row has neither.
            sSQL = " select a.AccountNo"
            sSQL = sSQL & ",case "
            sSQL = sSQL & " when p.FClient>0   then 'C'+c.CltNo "
            sSQL = sSQL & " when p.FSupplier>0 then 'S'+s.SupNo "
            sSQL = sSQL & " else '' end"
            sSQL = sSQL & ",b.AmountInit * (case when a.dc= 0 then 1 else -1 end)"
            sSQL = sSQL & ",b.QtyInit * (case when a.dc= 0 then 1 else -1 end)"

            sSQL = sSQL & " FROM FBalance b"
            sSQL = sSQL & " inner join FAccount a on b.AccountID=a.AccountID"
            sSQL = sSQL & " left  join FProjectDTLH p on p.PrjItemID =b.PrjItemID and (p.FClient>0 or FSupplier>0)"
            sSQL = sSQL & " left  join FClient c on p.FClient=c.CltID"
            sSQL = sSQL & " left  join FSupplier s on p.FSupplier=s.SupID"

            sSQL = sSQL & " WHERE b.VYear= " & CurYear
            sSQL = sSQL & " and b.VPeriod= " & BegPeriod
            sSQL = sSQL & " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for CurYear between BegPeriod and EndPeriod. The line's dc splits
    ''' Amount and Qty into debit or credit columns: dc = 1 with Amount 200 gives debit 0, credit
    ''' 200. A dc other than 0 or 1 gives zero on both sides.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT m.VoucherID"
        sSQL = sSQL & ",m.VoucherDate"
        sSQL = sSQL & ",m.VPeriod"
        sSQL = sSQL & ",t.VchTypeName"
        sSQL = sSQL & ",m.VoucherNo"
        sSQL = sSQL & ",m.AttachCount"
        sSQL = sSQL & ",a.AccountNo"
        sSQL = sSQL & ",case "
        sSQL = sSQL & " when p.FClient>0   then 'C'+c.CltNo "
        sSQL = sSQL & " when p.FSupplier>0 then 'S'+s.SupNo "
        sSQL = sSQL & " else '' end"
        sSQL = sSQL & ",b.Content"
        sSQL = sSQL & ",case when b.dc = 0 then b.Amount else 0 end"
        sSQL = sSQL & ",case when b.dc = 1 then b.Amount else 0 end"
        sSQL = sSQL & ",case when b.dc = 0 then b.Qty else 0 end"
        sSQL = sSQL & ",case when b.dc = 1 then b.Qty else 0 end"
        sSQL = sSQL & ",z.EmployeeName"
        sSQL = sSQL & ",b.EntryID"

        sSQL = sSQL & " FROM FVoucherMST m"
        sSQL = sSQL & " inner join FVoucherDTL b on m.VoucherID=b.VoucherID"
        sSQL = sSQL & " inner join FAccount a on b.AccountID=a.AccountID"
        ' Inner joins drop lines whose account or voucher type has no match. Project and creator
        ' joins are left joins, so missing ones yield an empty code or a null name.
        sSQL = sSQL & " inner join FVoucherType t on m.VchTypeID=t.VchTypeID"
        sSQL = sSQL & " left  join FProjectDTLH p on p.PrjItemID =b.PrjItemID and (p.FClient>0 or FSupplier>0)"
        sSQL = sSQL & " left  join FClient c on p.FClient=c.CltID"
        sSQL = sSQL & " left  join FSupplier s on p.FSupplier=s.SupID"

        sSQL = sSQL & " left  join SEmployee z on m.CreatorID=z.EmployeeID"

        sSQL = sSQL & " WHERE m.VYear=" & CurYear
        sSQL = sSQL & " and m.VPeriod between " & BegPeriod & " and " & EndPeriod & ""
        ' Sorted by period, voucher type name, voucher number and then entry ID (column 15),
        ' keeping each voucher's lines together and in entry order.
        sSQL = sSQL & " order by 3,4,5,15"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the selected export file types contain this type's value, converted with
        ' `Val`.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads one `KeyValue` from `FSysParams` for the given type and key, with quotes doubled. The
    ''' client is always reset to `m_sConn`, so options come from the selected ledger even right
    ''' after the `master` scan. It returns "" when no row is found, and the first row if there are
    ''' several.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String, Optional ByVal sType As String = "GL") As String
        Dim sSQL As String
        Dim dtOpt As DataTable

        sSQL = "select KeyValue from FSysParams"
        sSQL = sSQL & " where TypeNo = '" & Replace(sType, "'", "''") & "'"
        sSQL = sSQL & " And KeyNo = '" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtOpt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtOpt) OrElse dtOpt.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = dtOpt.Rows(0).Item(0)
        End If
    End Function

    ''' <summary>
    ''' Wraps a field in the null-substitution expression for `m_DataBaseType`, defaulting to "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
