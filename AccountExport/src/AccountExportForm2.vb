' Exports one accounting ledger set from a desktop finance package's Access files into the
' program's export files, as a form built on the shared P8 form base. The account list file
' (anyisys.sys) names each company and where its data.mdb lives. Selecting a tree node loads that
' company's years and periods. OnTranProc starts a background worker that walks the checked nodes
' and sets the shared connection, year and period fields for each one. OnMyTranProc then writes a
' definition file followed by each selected section (periods, auxiliary types and items, accounts,
' balances, vouchers) in a fixed order, stopping at the first section that fails.
Imports System.ComponentModel
Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports p8Form.clsPeriodAssistant
Imports p8Form.clsAccountAssistant

Public Class AccountExportForm2
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Collection settings handed to the base form; the worker, tree loaders and export steps all
    ''' read the shared client, collect style and credentials from here.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Row of the selected company as produced by OnLoadTree; column 4 holds the full path of that
    ''' company's data.mdb.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Path of the account or data file last loaded into the tree; OnTranTableProc passes only this
    ''' file to the base.
    ''' </summary>
    Dim m_sFile As String

    ''' <summary>
    ''' Background worker and progress window; each export step checks Stoped and calls AddStep on
    ''' it.
    ''' </summary>
    Dim TranPgr As AsyncHelper

    ''' <summary>
    ''' Year and period range being exported, copied from the shared globals in the constructor and
    ''' again at the start of every OnMyTranProc run.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    Dim iExportInfo As ArrayList
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Connection to the account list file itself (m_sFile), used only to read the company table.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Connection to the selected company's data.mdb, rebuilt from vAcct(4) by OnLoadYear,
    ''' OnLoadPeriod and WorkProc before any query runs.
    ''' </summary>
    Dim m_DataConn As String
    ''' <summary>
    ''' Number of auxiliary code columns (往来, 部门, 项目) passed to the exporter for accounts, balances
    ''' and vouchers.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 3

    ''' <summary>
    ''' Takes a snapshot of the globally selected year, period range and export kinds before the
    ''' designer builds the controls.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Calls the base once with Nothing and then again with the filled settings: Access local
    ''' files, financial export only, and fixed account and data file names that the user must pick
    ''' rather than a folder.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.LocalFile '采集类型
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_ACCESS}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "anyisys.sys"
        mFormInfo.AcctFileCaption = "安易帐套文件 (anyisys.sys)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "data.mdb"
        mFormInfo.DataFileCaption = "安易数据文件 (data.mdb)"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Finds the installed program through its Start-menu shortcut and returns at most one
    ''' candidate: a Hashtable with sName and sPara keys, where sPara is the install folder. The
    ''' list is empty when no shortcut is found.
    ''' </summary>
    Public Overrides Function OnP8Search() As Collections.ArrayList
        Dim Ht As New Hashtable
        OnP8Search = New ArrayList
        Dim sName As String = ""
        Dim path As String = ""

        path = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        ' The shortcut sits in the current user's Programs folder; the path is built only when
        ' that folder is known.
        If (path <> "") Then path = path & "\安易财务V5\总账.lnk"

        If (IO.File.Exists(path)) Then
            ' Resolves the shortcut to its target executable, then takes the executable's folder
            ' as the install directory.
            path = Lnkrder(path)
            path = xGetPath(path)
        Else
            ' Second try: swap the user-name segment of the path for All Users to reach the shared
            ' Start-menu folder.
            path = Replace(path, "\" & Environment.UserName & "\", "\All Users\")
            If (IO.File.Exists(path)) Then
                path = Lnkrder(path)
                path = xGetPath(path)
            Else
                Exit Function
            End If
        End If
        sName = "安易财务V5@(Access)"
        Ht = New Hashtable

        Ht.Add("sName", sName)
        Ht.Add("sPara", path)
        OnP8Search.Add(Ht)

    End Function
    ''' <summary>
    ''' A menu-supplied folder is taken to hold anyisys.sys directly. An empty parameter, or any
    ''' runtime error, leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        'StartPara：菜单传递的参数
        'True：定位成功，False：定位失败

        On Error GoTo L0

        OnAutoSearch = False
        If (StartPara <> "") Then
            mFormInfo.mAcctFile = StartPara & "\anyisys.sys"
            cobServer.Text = mFormInfo.mAcctFile
            Return True
        End If

        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Ignores the incoming database list and processes only the file currently loaded into the
    ''' tree.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As Collections.ArrayList, ByVal v As Object)
        Dim arr As New ArrayList
        arr.Add(m_sFile)

        MyBase.OnTranTableProc(arr, v)
    End Sub
    ''' <summary>
    ''' Runs only after OnCheckInput passes. The transfer controls are disabled here and re-enabled
    ''' in CompleteProc, so the two must stay paired. The helper is stored in mFormInfo so the base
    ''' class reports progress on the same window.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '数据处理,由子类继承

        If (Not Me.OnCheckInput) Then Exit Function

        Me.EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' 针对算法单步处理的情况
        '（对于这种情况、进度显示时，一般情况下一个算法文件代表一个处理步骤的情况）

        ' 初始化步骤
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker thread. For each checked node, its Tag row gives the data.mdb path in
    ''' column 4 and the company name in column 2. The shared connection fields are set before
    ''' OnTranBatch, so each company is exported against its own file.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Dim idx As Integer

        Try
            For idx = 0 To Me.TVItems.Nodes.Count - 1
                If (Me.TVItems.Nodes(idx).Checked) Then
                    Me.m_sFile = Me.TVItems.Nodes(idx).Tag.item(4)
                    Me.vAcct = IIf(IsNothing(Me.TVItems.Nodes(idx).Tag), "", _
                                    Me.TVItems.Nodes(idx).Tag)
                    ' Points the shared client at the file in the node's fifth column;
                    ' OnMyTranProc later switches it to m_DataConn.
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
                    ' OnMyTranProc connects through m_DataConn, built as OnLoadYear builds it.
                    m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    sCompanyName = vAcct.Item(2).ToString.Trim '2：单位名称；1：单位编号
                    Me.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' A failure is reported as a message string in Result, not as Error, and this ends the
            ' loop over any remaining checked nodes.
            e.Result = ex.Message
        Finally
            ' The progress window is closed whether the loop finishes, stops or throws.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Any non-null Result means WorkProc caught an exception. The message is shown and the
    ''' batch-complete handler is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' Fills the company tree from the chosen file. In account mode it reads the company table.
    ''' Otherwise the chosen file is itself the data file and becomes a single-row table. The first
    ''' node is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)
        Dim str As String = ""

        If (IsNothing(sFile) OrElse (sFile = "")) Then Exit Sub

        m_sFile = sFile
        ' The account list file is opened directly; no server or credentials are used.
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")

        Dim Obj As Object
        If (mFormInfo.eCollectStyle = eCollectStyle.eAcct) Then
            Dim StrSql As String
            '====================================================
            StrSql = "SELECT dwdm"
            ' Column order is fixed because later code reads it by position: 0 code, 1 code|name
            ' display text, 2 name, 3 blank, 4 data file path.
            StrSql += ",dwdm+'|'+dwmc"
            StrSql += ",dwmc "
            StrSql += ",''"
            ' Builds each company's data path from the account file's folder. For a folder D:\X
            ' and code 001 this gives D:\X\data\001\data.mdb. Single quotes in the folder are
            ' doubled so the SQL literal stays valid.
            StrSql += ",'" & Replace(xGetPath(sFile), "'", "''") & "\data\' + dwdm + '\data.mdb'"
            StrSql += " FROM a_dwdm "
            StrSql += " ORDER BY 1"
            '====================================================
            mFormInfo.MyP8Client.CommandText = StrSql
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Obj = mFormInfo.MyP8Client.GetDataTable
            ' An empty or failed result clears the server box; the (possibly empty) result is
            ' still passed to the base loader below.
            If (Not IsNothing(Obj) AndAlso Obj.Rows.Count <> 0) Then
            Else
                ModPub.MsgBox("自动采集失败,安易财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                cobServer.Text = ""
            End If
        Else

            If (Not System.IO.File.Exists(sFile)) Then Exit Sub

            Dim Cols As New DataTable
            Cols.Columns.Add("Fcode")
            Cols.Columns.Add("Fname")
            Cols.Columns.Add("FAisYear")
            Cols.Columns.Add("FAisName")
            ' Same five-position layout as the account query, so FFullPath lands in column 4 where
            ' vAcct(4) expects the data file.
            Cols.Columns.Add("FFullPath")

            Dim row As DataRow = Cols.NewRow
            row("Fcode") = ""
            row("Fname") = xGetFileNameWOExt(sFile)
            row("FAisYear") = ""
            row("FAisName") = xGetFileNameWOExt(sFile)
            row("FFullPath") = sFile
            Cols.Rows.Add(row)
            Obj = Cols

        End If
        MyBase.OnLoadTree(Obj)
        OnSelectFristAcct(Me.TVItems)

    End Sub

    ''' <summary>
    ''' Stores the clicked node's row in vAcct, which every later query uses to find data.mdb. Years
    ''' are loaded before periods because OnLoadPeriod reads mFormInfo.iBegYear. Any error is shown
    ''' as a message box instead of propagating.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        Call OnLoadYear(0, 0)

        Call OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Builds the same single-row structure for one data file, keyed by its name without extension;
    ''' the column order must not change. On error it shows the message and returns Nothing.
    ''' </summary>
    Function OnLoadDataFile(ByVal sFile As String) As DataTable
        '加载DWMC表，构建TreeView的节点

        On Error GoTo L0
        Dim mTable As DataTable = Nothing

        ' 1.单位代码 2.单位名称
        ' 3.单位名称 4.路径 5.单位账簿日期
        OnLoadDataFile = New DataTable
        OnLoadDataFile.Columns.Add("Fcode") '不能改动（1.代码）
        OnLoadDataFile.Columns.Add("Fname") '不能改动（2.名称）
        OnLoadDataFile.Columns.Add("FDWMC") '不能改动（3.单位名称）
        OnLoadDataFile.Columns.Add("FPath") '不能改动（4.路径）
        OnLoadDataFile.Columns.Add("FDWRQ") '不能改动（5.单位账簿日期）

        Dim row As DataRow = OnLoadDataFile.NewRow
        row("Fcode") = ""
        row("Fname") = clsComm.xGetFileNameWOExt(sFile)
        row("FDWMC") = clsComm.xGetFileNameWOExt(sFile)
        row("FPath") = sFile
        row("FDWRQ") = ""

        OnLoadDataFile.Rows.Add(row)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return mTable
    End Function

    ''' <summary>
    ''' Reads the first and last year in the company's period table and hands that range to the
    ''' base, which fills the year selector. It also sets the global company name used by the export
    ''' header.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '加载年度范围值

        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)

        Dim mTable As DataTable

        Dim sql As String
        Dim iSYear As Integer, iEYear As Integer
        Dim sCompany As String

        ' m_sFile must still exist on disk; otherwise the user is told the ledger set is lost and
        ' no range is set.
        If (Not IO.File.Exists(m_sFile)) Then
            ModPub.MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

        '==============================================
        ' 获得年度范围
        sql = "select distinct min(left(ny,4))"
        sql += " ,max(left(ny,4)) "
        sql += " from a_qj "
        sql += " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = sql
        mTable = mFormInfo.MyP8Client.GetDataTable
        If (IsNothing(mTable) OrElse mTable.Rows.Count = 0) Then
            ModPub.MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            cobServer.Text = ""
        Else
            ' Non-numeric or null values format to 0. When no row comes back both years stay 0,
            ' which also triggers the current-year warning below.
            iSYear = xFormat(mTable.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0)
            iEYear = xFormat(mTable.Rows(0).Item(1), iDataFormat.iInteger, Nothing, 0)
        End If
        ' In account mode column 2 holds the company name. For a directly opened file column 1
        ' holds the file name.
        If (mFormInfo.eCollectStyle = eCollectStyle.eAcct) Then
            sCompany = vAcct.Item(2) '2：单位名称；1：单位编号
        Else
            sCompany = vAcct.Item(1) '2：单位名称；1：单位编号
        End If

        '==============================================
        If (iSYear <= 0) Then
            ModPub.MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If
        sCompanyName = sCompany
        Call MyBase.OnLoadYear(iSYear, iEYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Lists the two-character period codes of the start year chosen in the base form, such as 01
    ''' through 12, sorted, and passes them to the base period selector. No rows gives an empty list
    ''' plus a warning.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        '加载期间范围

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        '=====================================================================
        Dim mTable As DataTable
        Dim i As Integer
        Dim sTmp As String
        Dim sbeg As Integer
        Dim sArrPeriod As New ArrayList
        '=====================================================================
        sbeg = mFormInfo.iBegYear


        m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        '===================================================

        sTmp = "select right(ny,2)"
        sTmp += " from a_qj"
        sTmp += " where left(ny,4)='" & sbeg & "'"
        sTmp += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = sTmp
        mTable = mFormInfo.MyP8Client.GetDataTable
        If (IsNothing(mTable) OrElse mTable.Rows.Count = 0) Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To mTable.Rows.Count - 1
                sArrPeriod.Add(mTable.Rows(i).Item(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(sArrPeriod)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Writes one row per period of CurYear: code, start date and end date. Each end date is the
    ''' next period's start minus one day. The self-join matches ny plus one, so a period ending 03
    ''' pairs with 04. The last period has no match and ends the day before January 1 of the next
    ''' year.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim str As String = ""
        OnTranPeriod = False

        str = "select right(b.ny,2)" '期间编码
        str += ",CDate(b.ksrq)" '开始日期
        str += ",iif(IsNull(e.ksrq),CDate('" & CurYear + 1 & "-01-01'), CDate(e.ksrq))-1" '结束日期
        str += " from a_qj as b "
        str += " Left Join a_qj as e On CLng(b.ny) + 1 = CLng(e.ny) "
        str += " where left(b.ny,4) like '" & CurYear & "'"
        str += " order by b.ny"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, str, TranPgr, False, 1, "")) Then
            Exit Function
        End If

        If (TranPgr.Stoped) Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Emits one type row for each of 往来 (C), 部门 (D) and 项目 (P) that has any row for CurYear.
    ''' DISTINCT on constant columns collapses each table to at most one row.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        '辅助核算设置

        Dim str As String = ""
        OnTranProjectType = False

        ' OnTranAccount, OnTranGLBal and OnTranGLVoucher pass iMaxProjectCount as the auxiliary
        ' column count. It starts at 3 where it is declared and is set again here.
        iMaxProjectCount = 3

        '====================================================
        str = "SELECT distinct 'C'"
        str += ",'往来单位'"
        str += " FROM a_wl"
        str += " where yr = " & CurYear
        str += " union all"
        str += " SELECT distinct 'D'"
        str += ",'部门核算'"
        str += " FROM a_bm"
        str += " where yr = " & CurYear
        str += " union all"
        str += " SELECT distinct 'P'"
        str += ",'项目核算'"
        str += " FROM a_xm"
        str += " where yr = " & CurYear
        '====================================================
        str += " ORDER BY 1"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, str, TranPgr, False, 1, "")) Then
            Exit Function
        End If

        If (TranPgr.Stoped) Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Exports only leaf items (the MX flag equal to '1') of each auxiliary kind, tagged C, D or P
    ''' to match the type codes above. The trailing blank and two constant 1 columns fill the
    ''' exporter's fixed layout.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        Dim str As String = ""
        OnTranProject = False

        '====================================================
        str = "SELECT 'C'"
        str += ",wldm"
        str += ",wlmc"
        str += ",''"
        str += ",1"
        str += ",1"
        str += " FROM a_wl"
        str += " where yr = " & CurYear
        str += " and WLMX='1'"
        str += " union all"
        str += " SELECT 'D'"
        str += ",BMDM"
        str += ",BMMC"
        str += ",''"
        str += ",1"
        str += ",1"
        str += " FROM a_bm"
        str += " where yr = " & CurYear
        str += " and BMMX='1'"
        str += " union all"
        str += " SELECT 'P'"
        str += ",XMDM"
        str += ",XMMC"
        str += ",''"
        str += ",1"
        str += ",1"
        str += " FROM a_xm"
        str += " where yr = " & CurYear
        str += " and XMMX='1'"
        '====================================================
        str += " order by 1,2"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, str, TranPgr, False, 1, "")) Then
            Exit Function
        End If

        If (TranPgr.Stoped) Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranProject = True

    End Function

    ''' <summary>
    ''' For each account: code, name, nature, and balance direction, which is 1 for natures 1 and 4
    ''' and -1 otherwise. Next comes the number of auxiliary flags set (wl='1', bm='0', xm='1' gives
    ''' 2), then the C, D or P letter for each flag, or NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim str As String = ""
        OnTranAccount = False

        '====================================================
        str = "SELECT kmdm"
        str += ",kmmc"
        str += ",KMXZ"
        str += ",iif(kmxz= '1' or kmxz='4',1,-1)"
        str += ",val(wl)+val(bm)+val(xm) "
        str += ",iif(wl='1','C',NULL) "
        str += ",iif(bm='1','D',NULL) "
        str += ",iif(xm='1','P',NULL) "
        str += " FROM a_km "
        str += " where yr=" & CurYear
        str += " Order By kmdm"
        '====================================================

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, str, TranPgr, False, iMaxProjectCount, "")) Then
            Exit Function
        End If

        If (TranPgr.Stoped) Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranAccount = True

    End Function

    ''' <summary>
    ''' Two layouts, chosen by OnIsZZGLBal. Per-period mode writes one block per period with opening
    ''' balance and that period's debits and credits. Otherwise a single opening-balance file is
    ''' written at BegPeriod, split by auxiliary combination.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sTemp As String
        Dim sTemp1 As String
        OnTranGLBal = False

        If (clsFormExpand.OnIsZZGLBal(mFormInfo)) Then

            ' Opening balance of period i is the year-start net balance plus net movements of
            ' periods 1 to i-1, signed by account direction. For i=3 the amount becomes (ncjfye -
            ' ncdfye + jfje1 - dfje1 + jfje2 - dfje2) times the direction, and the same pattern
            ' applies to quantities.
            For i = BegPeriod To EndPeriod
                sTemp = "(y.ncjfye - y.ncdfye"
                sTemp1 = "(y.ncjfsl - y.ncdfsl"

                For j = 1 To i - 1
                    sTemp = sTemp & " + y.jfje" & j & " - y.dfje" & j
                    sTemp1 = sTemp1 & " + y.jfsl" & j & " - y.dfsl" & j
                Next

                sTemp = sTemp & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
                sTemp1 = sTemp1 & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

                '======================================================================
                sSql = "SELECT y.kmdm "
                sSql += "," & i
                sSql += "," & sTemp
                sSql += "," & sTemp1
                sSql += ",jfje" & i
                sSql += ",dfje" & i
                sSql += ",jfsl" & i
                sSql += ",dfsl" & i
                sSql += " FROM a_kmye y"
                sSql += " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
                sSql += " WHERE y.yr=" & CurYear
                '======================================================================
                If (i = BegPeriod) Then
                    If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "")) Then
                        Exit Function
                    End If
                    If (TranPgr.Stoped) Then
                        Exit Function
                    End If
                    TranPgr.AddStep()
                Else
                    If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, True, 1, "")) Then
                        Exit Function
                    End If
                    If (TranPgr.Stoped) Then
                        Exit Function
                    End If
                    TranPgr.AddStep()
                End If
            Next
        Else
            ' Same opening-balance formula, evaluated once at BegPeriod. With BegPeriod 1 the loop
            ' adds nothing and only the year-start balance remains.
            sTemp = "(y.ncjfye - y.ncdfye"
            sTemp1 = "(y.ncjfsl - y.ncdfsl"

            For j = 1 To BegPeriod - 1
                sTemp = sTemp & " + y.jfje" & j & " - y.dfje" & j
                sTemp1 = sTemp1 & " + y.jfsl" & j & " - y.dfsl" & j
            Next
            sTemp = sTemp & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
            sTemp1 = sTemp1 & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

            '======================================================================
            ' 年初余额（传月份）
            sSql = "SELECT y.kmdm "
            ' Account-level rows carry one blank code per auxiliary column. Every other SELECT in
            ' this union hard-codes three code columns, so the column counts agree only while
            ' iMaxProjectCount is 3.
            For k = 1 To iMaxProjectCount
                sSql += ",'' "
            Next
            sSql += "," & sTemp
            sSql += "," & sTemp1
            sSql += " FROM a_kmye y"
            sSql += " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            sSql += " WHERE y.yr=" & CurYear
            '======================================================================

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",y.wldm "
            sSql += ",'' "
            sSql += ",'' "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            sSql += " FROM (a_km k"
            sSql += "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            sSql += " WHERE k.yr=" & CurYear
            ' Each branch takes only accounts whose wl, bm and xm flags match its exact
            ' combination, and only leaf auxiliary items. A balance row therefore comes from
            ' exactly one detail table.
            sSql += " and k.wl='1' and k.bm='0' and k.xm='0'"
            sSql += " and w.wlmx='1'"
            '======================================================================
            ' 科目+科目单位+部门+部门单位+科目+部门+币种

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",'' "
            sSql += ",y.bmdm "
            sSql += ",'' "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            sSql += " FROM (a_km k"
            sSql += "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql += " WHERE k.yr=" & CurYear
            sSql += " and k.wl='0' and k.bm='1' and k.xm='0'"
            sSql += " and b.bmmx='1'"
            '======================================================================
            ' 科目+科目单位+项目+项目单位+科目+项目+币种

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",'' "
            sSql += ",'' "
            sSql += ",y.xmdm "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            sSql += " FROM (a_km k"
            sSql += "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            sSql += " WHERE k.yr=" & CurYear
            sSql += " and k.wl='0' and k.bm='0' and k.xm='1'"
            sSql += " and x.xmmx='1'"
            '======================================================================

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",y.wldm "
            sSql += ",y.bmdm "
            sSql += ",'' "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            ' Access needs the nested parentheses to join more than two tables.
            sSql += " FROM ((a_km k"
            sSql += "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql += ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"

            sSql += " WHERE k.yr=" & CurYear
            sSql += " and k.wl='1' and k.bm='1' and k.xm='0'"
            sSql += " and b.bmmx='1'"
            sSql += " and w.wlmx='1'"
            '======================================================================
            ' 科目+科目单位+部门+部门单位+项目+项目单位+科目+部门+项目+币种

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",'' "
            sSql += ",y.bmdm "
            sSql += ",y.xmdm "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            sSql += " FROM ((a_km k"
            sSql += "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql += ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"

            sSql += " WHERE k.yr=" & CurYear
            sSql += " and k.wl='0' and k.bm='1' and k.xm='1'"
            sSql += " and b.bmmx='1'"
            sSql += " and x.xmmx='1'"
            '======================================================================
            ' 科目+科目单位+往来单位+往来单位单位+项目+项目单位+科目+往来单位+项目+币种

            sSql += vbCrLf & " Union All" & vbCrLf

            '======================================================================
            ' 年初余额（传月份）
            sSql += " SELECT y.kmdm "
            sSql += ",y.wldm "
            sSql += ",'' "
            sSql += ",y.xmdm "
            sSql += "," & sTemp
            sSql += "," & sTemp1

            sSql += " FROM ((a_km k"
            sSql += "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql += ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            sSql += ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"

            sSql += " WHERE k.yr=" & CurYear
            sSql += " and k.wl='1' and k.bm='0' and k.xm='1'"
            sSql += " and x.xmmx='1'"
            sSql += " and w.wlmx='1'"

            '======================================================================
            sSql += " order by 1"

            For i = 1 To iMaxProjectCount
                sSql += "," & i + 1
            Next

            If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "")) Then
                Exit Function
            End If

            If (TranPgr.Stoped) Then
                Exit Function
            End If

            TranPgr.AddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for months BegPeriod to EndPeriod of CurYear. The first column is
    ''' always NULL. pzh is split at its eighth character: the trimmed first eight characters, then
    ''' the rest. Lines come in date, voucher and sequence order so each voucher's lines stay
    ''' together.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim str As String = ""

        str = "SELECT NULL"
        str += ",m.pzrq"
        str += ",m.mon"
        str += ",trim(left(m.pzh,8))"
        str += ",right(m.pzh,Len(m.pzh)-8)"
        str += ",m.fj"
        str += ",b.kmdm"
        str += ",b.wl"
        str += ",b.bm"
        str += ",b.xm"
        str += ",b.zy"
        str += ",b.j_je"
        str += ",b.d_je"
        str += ",b.jfsl"
        str += ",b.dfsl"
        str += ",m.lr"
        str += " FROM a_pzHead m "
        str += " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        str += " WHERE m.yr=" & CurYear
        str += " and m.mon between " & BegPeriod & " and " & EndPeriod
        str += " order by m.pzrq,m.pzh,b.seq"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, str, TranPgr, False, iMaxProjectCount, "")) Then
            Exit Function
        End If

        If (TranPgr.Stoped) Then
            Exit Function
        End If

        TranPgr.AddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Main export for one company, run from the worker for each checked node. It refreshes the
    ''' globals, writes the definition file, then each section selected in mArrExportFileType in a
    ''' fixed order. A failing or stopped section returns False, and OnExportOK runs only after all
    ''' of them succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' m_DataConn was set for this company by WorkProc just before this call.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        If (mFormInfo.eCollectStyle = eCollectStyle.eAcct) Then
            sCompanyName = vAcct.Item(2).ToString.Trim
        Else
            sCompanyName = vAcct.Item(1).ToString.Trim
        End If

        TranPgr.SetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 through 12 give 12.
        If (Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                               EndPeriod - BegPeriod + 1, _
                                               CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")) Then
            Exit Function
        End If

        TranPgr.AddStep()

        If (iExportInfo.Contains(eExportInfo.iExportInfo_Fin)) Then
            If (CheckExportFile(eExportFileType.iExportPeriod)) AndAlso Not OnTranPeriod() Then Exit Function
            If (CheckExportFile(eExportFileType.iExportProjectType)) AndAlso Not OnTranProjectType() Then Exit Function
            If (CheckExportFile(eExportFileType.iExportProject)) AndAlso Not OnTranProject() Then Exit Function
            If (CheckExportFile(eExportFileType.iExportAccount)) AndAlso Not OnTranAccount() Then Exit Function
            If (CheckExportFile(eExportFileType.iExportGLBal)) AndAlso Not OnTranGLBal() Then Exit Function
            If (CheckExportFile(eExportFileType.iExportGLVoucher)) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
L0:
        ' Runtime errors are logged under the export path and leave the result False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Membership is tested on the enum's numeric value.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns the parent folder of a path, ignoring one trailing backslash: C:\a\b\ and C:\a\b
    ''' both give C:\a. A path with no backslash gives an empty string.
    ''' </summary>
    Private Function xGetPath(ByVal sPath As String) As String
        On Error Resume Next
        Dim strPath As String = ""
        If (Strings.Right(sPath, 1) = "\") Then sPath = Strings.Left(sPath, Len(sPath) - 1)
        If (InStr(1, sPath, "\") = 0) Then
            strPath = ""
        Else
            strPath = Strings.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If
        Return strPath
    End Function
    ''' <summary>
    ''' Returns a shortcut's target through the WScript.Shell COM object. A missing file, a name not
    ''' ending in .lnk, or a COM failure gives an empty string; a failure also shows a message.
    ''' </summary>
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Dim strPath As String = ""
        Dim Ws As Object
        Dim wsh As Object
        '获取快捷方式目标对象真实路径
        If System.IO.File.Exists(LnkPath) = False Or Strings.Right(LnkPath, 4) <> ".lnk" Then
        Else
            Try
                Ws = CreateObject("wscript.shell")
                wsh = Ws.CreateShortcut(LnkPath)
                strPath = wsh.targetpath
            Catch ex As Exception
                ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly, "")
            End Try
        End If
        Return strPath
    End Function
End Class
