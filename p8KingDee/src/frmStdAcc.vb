' Finds an installed accounting package through the registry, lists the account sets in its Access
' database in a tree, and exports the chosen sets' ledger, inventory, payroll and fixed-asset data
' to files. OnP8Start fills mFormInfo, whose MyP8Client is the one database client every query
' here uses. OnLoadTree and OnLoadTreeItem switch that client's connection string to the selected
' set before reading years and periods. OnTranProc starts a progress helper whose WorkProc walks
' the checked nodes and calls the base batch routine. OnMyTranProc is the override that writes the
' main definition file and then runs each enabled export step in a fixed order, each step
' advancing the shared progress helper once.
Imports CommLib
Imports SysProg
Imports p8Form
Imports System.ComponentModel
Imports System.IO

Public Class frmStdAcc
    ''' <summary>
    ''' Settings object handed to the base class at start. Its MyP8Client connection is repointed at
    ''' each account set's file, so every option read and export query runs against whichever set
    ''' was switched to last.
    ''' </summary>
    Dim mFormInfo As New clsForm
    ''' <summary>
    ''' Row taken from the selected tree node's Tag. Column 4 is FFullPath in both row layouts built
    ''' by OnLoadTree, and that path becomes the database in each connection string.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Set to the loaded file by OnLoadTree and to the current node's FFullPath by WorkProc;
    ''' OnTranTableProc passes it on as the only database name.
    ''' </summary>
    Dim m_sFile As String
    ''' <summary>
    ''' Created anew by each OnTranProc call and shared through mFormInfo.TranPgr; every export step
    ''' checks its Stoped flag and calls AddStep on it.
    ''' </summary>
    Dim TranPgr As AsyncHelper
    ''' <summary>
    ''' Passed to the main definition file and the period export; OnMyTranProc sets it to the chosen
    ''' period span, and OnTranPeriod overrides it with 12 for natural months.
    ''' </summary>
    Dim lPeriodCount As Integer '期间数
    Dim lDays As Integer '每期天数
    ''' <summary>
    ''' The SQL builders read these fields, not the base globals, so OnMyTranProc copies the globals
    ''' in again before any export runs.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Search results use labels shaped as fixed prefix, this separator, then a registry key name
    ''' or product value.
    ''' </summary>
    Private Const gsAt As String = "@" '名称与版本之间的分隔符(App 列表把 @ 显示为换行)

    ''' <summary>
    ''' Copies the base period range and export selection into the form's fields before the designer
    ''' code builds the controls.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base hook runs twice: first with Nothing, then with mFormInfo once every field below is
    ''' set. The result is local-file collection from an Access database, with all four export
    ''' categories offered until OnLoadYear narrows them.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA, clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Wag, clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False '账套文件名不缀加路径
        mFormInfo.AcctFile = "KdAisMng.KAM"
        mFormInfo.AcctFileCaption = "金蝶帐套文件 (KdAisMng.KAM)"
        mFormInfo.DataUsePath = False '账套文件名不缀加路径
        ' Semicolon-separated patterns. Each "?" matches one character, so "*.A0?" accepts an
        ' extension such as ".A01".
        mFormInfo.DataFile = "*.AIS;*.AIY;*.ARA;*.A0?;*.A1?;*.A2?;*.A3?;*.A8?;*.A9?"
        mFormInfo.DataFileCaption = "金蝶数据文件 (*.AIS)"
        mFormInfo.AcctUid = "morningstar"
        mFormInfo.AcctPwd = "<ACCT_PASSWORD>"

        ' Passed as the server argument to every connection string built in this form, together
        ' with AcctUid and AcctPwd.
        mFormInfo.AcctServer = clsFile.SupportPath & "Access\system.mda"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns one Hashtable per candidate installation, holding "sName" (the display label) and
    ''' "sPara" (a path). The probes run in a fixed order, and nothing removes duplicates, so one
    ''' installation can be listed more than once.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sTmp, sTmpPath As String
        Dim oTmp As Hashtable = New Hashtable()
        Dim ArrFind As New ArrayList()
        Dim arrRet As String()
        Dim i As Integer
        sTmpPath = ""

        ' Each subkey of the vendor root is looked up under the uninstall key of the same name. It
        ' is kept only if that entry's DisplayName contains the fixed text matched by Like.
        arrRet = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee")
        For i = 0 To arrRet.Length - 1
            sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & arrRet(i), "DisplayName")
            If sTmp <> "" And sTmp Like "*金蝶*" Then
                sTmp = "金蝶软件" & gsAt & arrRet(i)
                ' The path comes from the uninstall entry through xGetUninstallPath; the flag
                ' argument differs between probes ("-f" here, "-n " for the kingdeegyb entry).
                sTmpPath = clsComm.xGetUninstallPath(arrRet(i), "-f")
                oTmp = New Hashtable()
                oTmp.Add("sName", sTmp)
                oTmp.Add("sPara", sTmpPath)
                ArrFind.Add(oTmp)
            End If
        Next

        ' Second probe: each subkey under 2000XP is labelled by its Product value rather than its
        ' key name, and its path is read from ExePath.
        arrRet = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee\2000XP")
        For i = 0 To arrRet.Length - 1
            sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee\2000XP\" & arrRet(i), "Product")
            If sTmp <> "" Then
                sTmp = "金蝶软件" & gsAt & sTmp
                sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee\2000XP\" & arrRet(i), "ExePath")
                oTmp = New Hashtable()
                oTmp.Add("sName", sTmp)
                oTmp.Add("sPara", sTmpPath)
                ArrFind.Add(oTmp)
            End If
        Next

        ' Fixed single keys follow. The value is read as "EXEPath" here and "ExePath" elsewhere;
        ' Windows registry value names are case-insensitive, so both spellings reach the same
        ' value.
        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KD2000\BZB", "Product")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KD2000\BZB", "EXEPath")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If

        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee\KD2000\GYB", "Product")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\KingDee\KD2000\GYB", "ExePath")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If
        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\kingdeegyb", "DisplayName")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsComm.xGetUninstallPath("kingdeegyb", "-n ")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If
        ' The KDKIS keys keep their label in DisplayName and their install folder in Path, unlike
        ' the Product/ExePath keys above.
        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_BZB", "DisplayName")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_BZB", "Path")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If
        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_MNB", "DisplayName")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_MNB", "Path")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If
        sTmp = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_IC", "DisplayName")
        If sTmp <> "" Then
            sTmp = "金蝶软件" & gsAt & sTmp
            sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Kingdee\KDKIS_IC", "Path")
            oTmp = New Hashtable()
            oTmp.Add("sName", sTmp)
            oTmp.Add("sPara", sTmpPath)
            ArrFind.Add(oTmp)
        End If
        Return ArrFind

    End Function

    ''' <summary>
    ''' With no start parameter, the install folder is found by GetKingDeePath. The account file
    ''' name is appended, e.g. "C:\App" becomes "C:\App\KdAisMng.KAM", and the result is stored in
    ''' mAcctFile and shown in cobServer. It returns False when no folder is found or any runtime
    ''' error occurs.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim Result As Boolean = False
        Dim sTmp As String
        If StartPara = "" Then
            sTmp = GetKingDeePath()
        Else
            sTmp = StartPara
        End If

        If sTmp = "" Then
            Return Result
        End If

        sTmp = sTmp + "\KdAisMng.KAM"

        mFormInfo.mAcctFile = sTmp

        cobServer.Text = sTmp

        Return True
L0:
        Return Result
    End Function

    ''' <summary>
    ''' The incoming list is ignored; the base routine always receives a one-item list holding the
    ''' current m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim TmpArrList As New ArrayList
        TmpArrList.Add(m_sFile)

        MyBase.OnTranTableProc(TmpArrList, v)
    End Sub


    ''' <summary>
    ''' Counts the export steps that will actually run for one account set. It lists the file types
    ''' of each enabled category in the same order OnMyTranProc uses (6 ledger, 9 inventory, 1
    ''' payroll, 3 fixed-asset), then drops any the user has not selected. Example: ledger and
    ''' payroll enabled gives 7 candidates; if 2 are unselected, it returns 5.
    ''' </summary>
    Private Function xGetStepValues() As Integer
        Dim oStepValue As Integer
        Dim ArrTmp As New ArrayList
        Dim iInfo As ArrayList = mArrExportInfo
        If iInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportProject))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportAccount))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
        End If
        If iInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICCate))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICType))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICItem))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICStock))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICBussType))

            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICBal))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportICList))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportIC_Buy))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportIC_Sale))
        End If
        If iInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportWage))
        End If
        If iInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportFA_Cate))
            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportFA_Card))

            ArrTmp.Add(Val(clsExportTran.eExportFileType.iExportFA_Depreciation))
        End If
        oStepValue = ArrTmp.Count
        For i As Integer = 0 To ArrTmp.Count - 1
            ' Val is applied as in CheckExportFile, so a type is counted here exactly when
            ' CheckExportFile would let its step run.
            If mclsExportFileType.mArrExportFileType.Contains(Val(ArrTmp.Item(i))) = False Then
                oStepValue = oStepValue - 1
            End If
        Next
        Return oStepValue
    End Function

    ''' <summary>
    ''' Returns a two-item list: [number of periods from the start period through the year's last
    ''' period, number of quarters]. Example: 12 periods starting at 4 gives [9, Ceiling(8/3) = 3];
    ''' starting at 1 gives [12, Ceiling(11/3) = 4].
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        '该函数取得两个值,一个是财务下的期间,一个是供应链下的季度
        On Error GoTo L0
        Dim sTmp As String
        Dim i As Integer
        Dim iStartPeriod As Integer
        Dim iCount As Integer
        Dim iPerQuantum As Integer
        Dim arrRet As ArrayList = New ArrayList()
        Dim iYear1, iMonth2 As Integer
        iCount = 0
        iPerQuantum = 0
        iYear1 = TmpYear
        ' The set's start period applies only in its start year; any other year begins at period
        ' 1.
        If iYear1 = Val(clsComm.xFormat(OnGetKingDeeOption("FStartYear"))) Then
            iStartPeriod = Val(clsComm.xFormat(OnGetKingDeeOption("FStartPeriod")))
        Else
            iStartPeriod = 1
        End If

        ' FPeriodByMonth selects the period mode: 1 counts the year's dated GLPeriod rows, -1
        ' means 12 calendar months, and any other value uses FPeriodsPerYear.
        Select Case Val(clsComm.xFormat(OnGetKingDeeOption("FPeriodByMonth")))
            Case 1
                sTmp = "Select count(*) From GLPeriod "
                sTmp = sTmp & " Where fYear=" & iYear1
                sTmp = sTmp & " and fPeriod>0"
                sTmp = sTmp & " and not fStartDate is null"
                sTmp = sTmp & " and not fEndDate is null "
                mFormInfo.MyP8Client.CommandText = sTmp
                iMonth2 = Val(clsComm.xFormat(mFormInfo.MyP8Client.GetValue))
            Case -1
                iMonth2 = 12
            Case Else
                iMonth2 = Val(clsComm.xFormat(OnGetKingDeeOption("FPeriodsPerYear")))
        End Select
        ' A zero, negative or unreadable count falls back to 12 periods.
        If iMonth2 <= 0 Then iMonth2 = 12
        ' Adds one per period from the start period through iMonth2, i.e. iMonth2 - iStartPeriod +
        ' 1. If the start period is past the last period, the loop does not run and the count is
        ' 0.
        For i = 0 To iMonth2 - iStartPeriod
            iCount = iCount + 1
        Next
        iPerQuantum = Math.Ceiling((iMonth2 - iStartPeriod) / 3)

        arrRet.Add(iCount)
        arrRet.Add(iPerQuantum)
        Return arrRet
L0:
        ' On error the list may hold fewer than two items; OnGetSetp only uses results with at
        ' least two.
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
        Return arrRet
    End Function

    ''' <summary>
    ''' Estimates total progress steps: (export steps + 1 for the main file) times a multiplier
    ''' chosen by collect format, times the number of checked top-level nodes. Example: 7 steps + 1
    ''' = 8; Month format over one year of 12 periods gives 96; two checked sets give 192.
    ''' </summary>
    Private Function OnGetSetp() As Integer
        Dim iChecked As Integer = 0
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim xStep As Integer = 0
        Dim arrRet As ArrayList
        Dim iMonth1, iMonth2 As Integer
        iMonth1 = 0 '期间数
        iMonth2 = 0 '季度数
        xStep = xGetStepValues() + 1 '是否导出供应链+主文件
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                iChecked = iChecked + 1
            End If
        Next

        ' Each year's period and quarter counts are read through the current connection; j counts
        ' the years and is the multiplier for Year format.
        For i = iBegYear To iEndYear
            j = j + 1
            arrRet = OnGetPeriodCount(i)
            If arrRet.Count >= 2 Then
                iMonth1 = iMonth1 + arrRet(0)
                iMonth2 = iMonth2 + arrRet(1)
            End If
        Next
        If m_CurCollectFormat = clsMenu.eCollectFormat.Month Then
            xStep = xStep * iMonth1
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then
            xStep = xStep * iMonth2
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
            If j <> 0 Then
                xStep = xStep * j
            End If
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            xStep = xStep * 1
        End If

        ' With no node checked, the count is left unmultiplied instead of becoming zero.
        If iChecked <> 0 Then
            xStep = xStep * iChecked
        End If
        Return xStep
    End Function

    ''' <summary>
    ''' Stops when base input validation fails. Otherwise it disables the controls and runs the
    ''' export in the background through the progress helper, with CompleteProc re-enabling the
    ''' controls when it ends.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim oRet As Boolean

        oRet = MyBase.OnCheckInput()
        If oRet = False Then Exit Function

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, New DoWorkEventHandler(AddressOf WorkProc)
        AddHandler TranPgr.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf CompleteProc)
        ' The step total is set before the run starts, so the AddStep calls made by OnMyTranProc
        ' and the export steps count against it.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        ' Shared through mFormInfo so other code holding the settings object reaches the same
        ' progress helper.
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs the batch once per checked top-level node. Before each run it repoints m_sFile, vAcct,
    ''' the connection string and sCompanyName at that node, because the base batch and the export
    ''' queries read these shared fields.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Try
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    ' Tag is the DataRow added by OnLoadTree; item 4 is its FFullPath column.
                    m_sFile = TVItems.Nodes(i).Tag.item(4)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                                    vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
                    ' The node text is used as the company name for this run, replacing any name
                    ' set while loading.
                    sCompanyName = TVItems.Nodes(i).Text
                    MyBase.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' A non-Nothing Result is the failure signal CompleteProc looks for; the loop stops at
            ' the first exception, so later checked nodes are not processed.
            e.Result = ex.Message
        Finally
            ' Runs on success and on failure alike, so the progress display is always closed
            ' before CompleteProc runs.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Shows WorkProc's error text only when the run ended normally but left a message in Result.
    ''' The success hook runs in every other case, including when e.Error is set or the run was
    ''' cancelled.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso Not IsNothing(e.Result) Then
            Call ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
        Else
            MyBase.OnTranBatchOK()
        End If
    End Sub

    ''' <summary>
    ''' Loads the tree from one of two sources. In account-set style it queries SysAisMngr for every
    ''' undeleted set, sorted by name then year. Otherwise it builds a one-row table for the single
    ''' data file given. Both tables put FFullPath in column 4, which later code relies on.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)
        Dim sTmp As String
        Dim vData As Object
        Dim ex As Exception
        Dim dtTmp As DataTable
        Dim drNew As DataRow
        vData = Nothing
        sTmp = ""
        ' OrElse keeps the string comparison from running when nothing was passed.
        If IsNothing(sFile) = True OrElse sFile = "" Then
            Exit Sub
        Else
            m_sFile = CStr(sFile)
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                sTmp = "SELECT FAisNo"
                ' Access SQL: "+" joins text and CStr turns the year into text, so each set is
                ' labelled as its name followed by its year in parentheses.
                sTmp = sTmp & ",FAisName + '(' + CStr(FAisYear) + ')'"
                sTmp = sTmp & ",FAisYear,FAisName,FFullPath "
                sTmp = sTmp & " From SysAisMngr "
                sTmp = sTmp & " Where fDeleted = 0 "
                sTmp = sTmp & " Order By FAisName,fAisYear "
                Try
                    mFormInfo.MyP8Client.CommandText = sTmp
                    ' Query errors are swallowed here; vData stays Nothing, and the check below
                    ' reports it as missing set data.
                    vData = mFormInfo.MyP8Client.GetDataTable
                Catch ex
                End Try
                ' After the message, the tree is still passed whatever vData holds, which may be
                ' Nothing or an empty table.
                If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
                    Call ModPub.MsgBox("自动采集失败,金蝶财务软件帐套信息丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
                    cobServer.Text = ""
                    mFormInfo.AcctFile = "KdAisMng.KAM"
                End If
            Else
                ' A file that does not exist leaves the tree as the first base call left it and
                ' skips selecting a first set.
                If File.Exists(CStr(sFile)) = False Then Exit Sub

                dtTmp = New DataTable
                dtTmp.Columns.Add("Fcode")
                dtTmp.Columns.Add("Fname")
                dtTmp.Columns.Add("FAisYear")
                dtTmp.Columns.Add("FAisName")
                dtTmp.Columns.Add("FFullPath")
                drNew = dtTmp.NewRow

                drNew.Item("Fcode") = ""
                ' FCompany is read through the client's current connection, not from sFile itself,
                ' and is stripped of characters not allowed in file names.
                drNew.Item("Fname") = xCheckFileName(clsComm.xFormat(OnGetKingDeeOption("FCompany")))
                drNew.Item("FAisYear") = ""
                drNew.Item("FAisName") = clsComm.xGetFileNameWOExt(CStr(sFile))
                drNew.Item("FFullPath") = sFile

                dtTmp.Rows.Add(drNew)
                vData = dtTmp
            End If
        End If

        MyBase.OnLoadTree(vData)
        Call MyBase.OnSelectFristAcct(Me.TVItems)
    End Sub

    ''' <summary>
    ''' Called when a set is chosen. It switches the shared connection to that set's file before
    ''' loading years and periods, so both read options from the newly chosen set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()

        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)

        Call OnLoadYear(0, 0)

        Call OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
    End Sub

    ''' <summary>
    ''' Both arguments are ignored. The year range is always the single current year FCurrYear read
    ''' from the set, and the categories offered depend on whether the set holds any inventory
    ''' items.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0

        MyBase.OnLoadYear(0, 0)

        ' Item 4 of the row is the set's FFullPath; a missing file stops loading before any option
        ' is read from it.
        If My.Computer.FileSystem.FileExists(CStr(vAcct(4))) = False Then
            Call ModPub.MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
            Exit Function
        End If

        ' Saves the connection string in m_GetTableConn so it is kept after the shared client is
        ' repointed.
        m_GetTableConn = mFormInfo.MyP8Client.ConnectionString
        sCompanyName = xCheckFileName(clsComm.xFormat(OnGetKingDeeOption("FCompany")))

        Dim FBegYear As Integer = Val(clsComm.xFormat(OnGetKingDeeOption("FCurrYear")))
        Dim FEndYear As Integer = FBegYear
        ' A missing year only produces a message; loading continues with the non-positive year.
        If FBegYear <= 0 Then
            Call ModPub.MsgBox("金蝶财务软件当前年度信息丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        End If
        '如果使用了供应链则显示所有的导出内容
        If OnExistIC() Then
            mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA, clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Wag, clsComm.eExportInfo.iExportInfo_Inv}
        Else
            mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA, clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Wag}
        End If

        Call MyBase.initChkExportInfo(mFormInfo.IntArrExportInfo)
        Call MyBase.OnLoadYear(FBegYear, FEndYear)

        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' The argument is ignored. It builds the selectable period numbers from the start period
    ''' through the year's last period, using the same period-mode and start-year rules as
    ''' OnGetPeriodCount. Example: 12 periods and start period 4 gives 4 through 12. A start period
    ''' past the end gives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)
        Dim sTmp As String
        Dim i As Integer
        Dim iStartPeriod As Integer
        Dim iCount As Integer

        Dim arrRet As ArrayList
        Dim iStartYear As Integer = mFormInfo.iBegYear

        Select Case Val(clsComm.xFormat(OnGetKingDeeOption("FPeriodByMonth")))
            Case 1
                sTmp = "Select count(*) From GLPeriod "
                sTmp = sTmp & " Where fYear=" & iStartYear
                sTmp = sTmp & " and fPeriod>0"
                sTmp = sTmp & " and not fStartDate is null"
                sTmp = sTmp & " and not fEndDate is null "
                mFormInfo.MyP8Client.CommandText = sTmp
                iCount = Val(clsComm.xFormat(mFormInfo.MyP8Client.GetValue))
            Case -1
                iCount = 12
            Case Else
                iCount = Val(clsComm.xFormat(OnGetKingDeeOption("FPeriodsPerYear")))

        End Select
        If iCount <= 0 Then iCount = 12
        If iStartYear = Val(clsComm.xFormat(OnGetKingDeeOption("FStartYear"))) Then
            iStartPeriod = Val(clsComm.xFormat(OnGetKingDeeOption("FStartPeriod")))
        Else
            iStartPeriod = 1
        End If

        arrRet = New ArrayList
        For i = 0 To iCount - iStartPeriod
            arrRet.Add(iStartPeriod + i)
        Next
        Call MyBase.OnLoadPeriod(arrRet)
        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Writes the period table for CurYear in one of three ways chosen by FPeriodByMonth. Like
    ''' every export step below, it returns False if the export call fails or the user has stopped
    ''' the run, and it calls AddStep only after success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sTmp As String = ""
        OnTranPeriod = False
        Select Case clsComm.xFormat(OnGetKingDeeOption("FPeriodByMonth"), clsComm.iDataFormat.iInteger, 0)
            ' Periods with real start and end dates are copied from GLPeriod rather than
            ' generated.
            Case 1 '期间重新计算
                sTmp = "Select fPeriod"
                sTmp = sTmp & ",fStartDate"
                sTmp = sTmp & ",fEndDate"
                sTmp = sTmp & " From GLPeriod "
                sTmp = sTmp & " Where (fYear=" & CurYear & ")"
                sTmp = sTmp & " and (fPeriod>0) "
                sTmp = sTmp & " and (not fStartDate is null)"
                sTmp = sTmp & " and (not fEndDate is null) "
                sTmp = sTmp & " Order by fPeriod"
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function
            Case -1 '自然期间
                lPeriodCount = 12
                ' Generates 12 monthly periods; lDays is passed as it stands and is not set on
                ' this path.
                If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, lPeriodCount, lDays, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
            Case Else '根据起用年度自然顺延
                ' A fixed number of days per period comes from the set; zero or unreadable falls
                ' back to 25. The period count is the span OnMyTranProc computed.
                lDays = clsComm.xFormat(OnGetKingDeeOption("FDaysPerPeriod"), clsComm.iDataFormat.iInteger, 0)
                If lDays <= 0 Then lDays = 25
                If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodDay, lPeriodCount, lDays, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        End Select

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports the auxiliary-accounting classes; ID 0 is excluded.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sTmp As String = ""
        OnTranProjectType = False

        sTmp = "SELECT FClsID"
        sTmp = sTmp & ",FClsName"
        sTmp = sTmp & " FROM GLCls "
        sTmp = sTmp & " Where FClsID>0 "
        sTmp = sTmp & " ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports the items of each class. Class 0 and the "*" placeholder ID are left out. The '' and
    ''' two 1 columns are fixed values filling slots of the output layout.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sTmp As String = ""
        OnTranProject = False

        sTmp = "SELECT FClsID"
        sTmp = sTmp & ",FObjID"
        sTmp = sTmp & ",FObjName "
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",1"
        sTmp = sTmp & " FROM GLObj"
        sTmp = sTmp & " Where FClsID >0 "
        sTmp = sTmp & " and FObjID <> '*'"
        sTmp = sTmp & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' The account group is reduced to the first digit of its number, e.g. 12 becomes "1". Balance
    ''' direction becomes 1 for debit and -1 for credit, followed by a 1/0 flag for whether the
    ''' account has a class.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sTmp As String = ""
        OnTranAccount = False

        sTmp = "SELECT FAcctID"
        sTmp = sTmp & ",fAcctName"
        sTmp = sTmp & ",left(format(fGroup,'0'),1)"
        sTmp = sTmp & ",iif(FDC='D',1,-1)"
        sTmp = sTmp & ",iif(fClsID>0,1,0)"
        sTmp = sTmp & ",fClsID"
        sTmp = sTmp & " FROM GLAcct"
        sTmp = sTmp & " Order By 1 "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports ledger balances in one of two layouts chosen by OnIsZZGLBal. In both, credit-natured
    ''' accounts have opening amount and quantity negated, e.g. a credit account with FBegBal 100
    ''' exports -100. The WHERE conditions on b drop accounts with no GLBal row.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sTmp As String = ""
        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Layout one: one row per account and period over BegPeriod..EndPeriod, limited to
            ' rows with currency "*" and class 0, with period debit and credit amounts and
            ' quantities.
            sTmp = "SELECT a.FAcctID"
            sTmp = sTmp & ",b.FPeriod"
            sTmp = sTmp & ",iif(a.fDC='C',-b.FBegBal,b.FBegBal)"
            sTmp = sTmp & ",iif(a.fDC='C',-q.FBegQty,q.FBegQty) "
            sTmp = sTmp & ",b.FDebit"
            sTmp = sTmp & ",b.FCredit"
            sTmp = sTmp & ",q.FDebit"
            sTmp = sTmp & ",q.FCredit"
            sTmp = sTmp & " from (GLAcct a"
            sTmp = sTmp & " left JOIN GLBal b on b.fAcctID=a.fAcctID) "
            sTmp = sTmp & " Left JOIN GLQtyBal q on b.fAcctID=q.fAcctID and b.fPeriod=q.fPeriod and b.fObjID = q.fObjID and b.fClsID=q.fClsID"
            sTmp = sTmp & " Where b.fPeriod BETWEEN " & BegPeriod & " AND " & EndPeriod
            sTmp = sTmp & " and b.FBase=0 "
            sTmp = sTmp & " and b.fCyID='*' and b.fClsID=0 "
            sTmp = sTmp & " ORDER BY 1,2"
        Else
            ' Layout two: opening balances for BegPeriod only, one row per object, with the "*"
            ' object ID exported as NULL; rows are kept if they name an object or belong to class
            ' 0.
            sTmp = "SELECT a.FAcctID"
            sTmp = sTmp & ",iif(b.fObjID='*',NULL,b.fObjID)"
            sTmp = sTmp & ",iif(a.fDC='C',-b.FBegBal,b.FBegBal)"
            sTmp = sTmp & ",iif(a.fDC='C',-q.FBegQty,q.FBegQty) "
            sTmp = sTmp & " from (GLAcct a"
            sTmp = sTmp & " left JOIN GLBal b on b.fAcctID=a.fAcctID) "
            sTmp = sTmp & " Left JOIN GLQtyBal q on b.fAcctID=q.fAcctID and b.fPeriod=q.fPeriod and b.fObjID = q.fObjID and b.fClsID=q.fClsID"
            sTmp = sTmp & " Where b.fPeriod=" & BegPeriod
            sTmp = sTmp & " and b.FBase=0 "
            sTmp = sTmp & " and b.fCyID='*' and (b.fObjID<>'*' or b.fClsID=0) "
            sTmp = sTmp & " ORDER BY 1,2"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports undeleted voucher entries in the period range. Ordering by period, group, number and
    ''' entry keeps each voucher's lines together and in order.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sTmp As String = ""
        OnTranGLVoucher = False


        sTmp = "SELECT null"
        sTmp = sTmp & ",v.FDate"
        sTmp = sTmp & ",v.fPeriod"
        sTmp = sTmp & ",v.FGroup"
        sTmp = sTmp & ",v.FNum"
        sTmp = sTmp & ",v.FAttachment"
        sTmp = sTmp & ",v.FAcctID"
        sTmp = sTmp & ",v.FObjID"
        sTmp = sTmp & ",v.FExp"
        sTmp = sTmp & ",v.FDebit"
        sTmp = sTmp & ",v.FCredit"
        ' The single quantity column is split in two: it goes into the debit-quantity column when
        ' the entry has a debit amount, into the credit-quantity column when it has a credit
        ' amount, and 0 otherwise.
        sTmp = sTmp & ",iif(v.FDebit<>0 ,v.FQty,0)"
        sTmp = sTmp & ",iif(v.FCredit<>0,v.FQty,0)"
        sTmp = sTmp & ",v.FPreparer "
        sTmp = sTmp & " FROM GLVch v"
        sTmp = sTmp & " Where v.fPeriod Between " & BegPeriod & " and " & EndPeriod
        sTmp = sTmp & " and v.FDeleted=0 "
        sTmp = sTmp & " Order by v.fPeriod,v.FGroup,v.FNum,v.FEntryID"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function


    ''' <summary>
    ''' Item categories are the distinct accounts items are posted to; the inner join drops items
    ''' whose account is missing from GLAcct.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim sTmp As String = ""
        OnTranICCate = False

        sTmp = "SELECT DISTINCT ICItem.FAcctID"
        sTmp = sTmp & ",GLAcct.fAcctName "
        sTmp = sTmp & " From ICItem inner join  GLAcct on GLAcct.FAcctID = ICItem.FAcctID "
        sTmp = sTmp & " WHERE ICItem.FAcctID<>'' "
        sTmp = sTmp & " Order by ICItem.FAcctID "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    Private Function OnTranICType() As Boolean
        Dim sTmp As String = ""
        OnTranICType = False

        sTmp = ""
        ' No query text is built for this type; the export call receives an empty string.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICType, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    Private Function OnTranICItem() As Boolean
        Dim sTmp As String = ""
        OnTranICItem = False


        sTmp = "SELECT distinct ICItem.FItemID"
        sTmp = sTmp & ",ICItem.fItemName"
        sTmp = sTmp & ",ICItem.FAcctID"
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",ICItem.FModel"
        sTmp = sTmp & ",ICItem.FUnit"
        sTmp = sTmp & ",0"
        sTmp = sTmp & ",0"
        sTmp = sTmp & ",0"
        ' The tracking method is remapped: 0→3, 1→2, 2→4, 3→5, 4→6, 5→1, and any other value →2.
        sTmp = sTmp & ",iif(ICItem.FTrack=0,3"
        sTmp = sTmp & ",iif(ICItem.FTrack=1,2"
        sTmp = sTmp & ",iif(ICItem.FTrack=2,4"
        sTmp = sTmp & ",iif(ICItem.FTrack=3,5"
        sTmp = sTmp & ",iif(ICItem.FTrack=4,6"
        sTmp = sTmp & ",iif(ICItem.FTrack=5,1,2)))))) "
        sTmp = sTmp & " FROM ICItem "
        sTmp = sTmp & " WHERE ICItem.FItemID<>'' "
        sTmp = sTmp & " Order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    Private Function OnTranICStock() As Boolean
        Dim sTmp As String = ""
        OnTranICStock = False


        sTmp = "SELECT distinct FStockID"
        sTmp = sTmp & ",FStockName"
        sTmp = sTmp & " FROM ICStock  "
        sTmp = sTmp & " Where FStockID<>0 "
        sTmp = sTmp & " Order by FStockID"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    Private Function OnTranICBussType() As Boolean
        Dim sTmp As String = ""
        OnTranICBussType = False


        ' One row per document type found in ICVch. Adding 20000 gives the type code, e.g. -10
        ' becomes 19990; ICList applies the same offset so its codes match these rows. The final
        ' column is 2 for type 0, 0 for positive types and 1 for negative types.
        sTmp = "Select fType + 20000"
        sTmp = sTmp & ",iif(fType=0 ,'调拨'"
        sTmp = sTmp & ",iif(fType=10 ,'外购入库单'"
        sTmp = sTmp & ",iif(fType=30 ,'自制收货'"
        sTmp = sTmp & ",iif(fType=1000 ,'其他收货'"
        sTmp = sTmp & ",iif(fType=10000 ,'外购退货'"
        sTmp = sTmp & ",iif(fType=-10 ,'销售出库'"
        sTmp = sTmp & ",iif(fType=-30 ,'生产领料'"
        sTmp = sTmp & ",iif(fType=-40 ,'盘亏'"
        sTmp = sTmp & ",iif(fType=-1000 ,'其他发货'"
        sTmp = sTmp & ",iif(fType=-10000 ,'销售退货'"
        sTmp = sTmp & ",iif(fType=-10030 ,'生产退料'"
        sTmp = sTmp & ",'盘盈入库')))))))))))"
        sTmp = sTmp & ",iif(fType=0 ,2 ,iif(fType>0,0,1))"
        sTmp = sTmp & " from ICVch"
        sTmp = sTmp & " group by fType"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Sums balances per period and item over rows with FStockID 0, so each item gets one row per
    ''' period; the literal zeros fill output columns with no source field.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sTmp As String = ""
        OnTranICBal = False

        sTmp = "SELECT ICBal.FPeriod"
        sTmp = sTmp & ",ICBal.FItemID"
        sTmp = sTmp & ",SUM(ICBal.FBegQty)"
        sTmp = sTmp & ",SUM(ICBal.FBegBal)"
        sTmp = sTmp & ",SUM(ICBal.FYtdReceive)"
        sTmp = sTmp & ",SUM(ICBal.FYtdDebit)"
        sTmp = sTmp & ",SUM(ICBal.FYtdSend)"
        sTmp = sTmp & ",SUM(ICBal.FYtdCredit)"

        sTmp = sTmp & ",SUM(ICBal.FReceive)"
        sTmp = sTmp & ",SUM(ICBal.FDebit)"
        sTmp = sTmp & ",SUM(ICBal.FSend)"
        sTmp = sTmp & ",SUM(ICBal.FCredit)"

        sTmp = sTmp & ",SUM(ICBal.FEndQty)"
        sTmp = sTmp & ",SUM(ICBal.FEndBal)"
        sTmp = sTmp & ",SUM(ICBal.FBegDiff)"
        sTmp = sTmp & ",0"
        sTmp = sTmp & ",0"
        sTmp = sTmp & ",SUM(ICBal.FReceiveDiff)"
        sTmp = sTmp & ",0"
        sTmp = sTmp & ",0 "
        sTmp = sTmp & " FROM ICBal "
        sTmp = sTmp & " WHERE (ICBal.fPeriod Between " & BegPeriod & " and " & EndPeriod & " ) and ICBal.FStockID=0 "
        sTmp = sTmp & " GROUP BY ICBal.FPeriod"
        sTmp = sTmp & ",ICBal.FItemID "
        sTmp = sTmp & " ORDER BY ICBal.FPeriod"
        sTmp = sTmp & ",ICBal.FItemID "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    Private Function OnTranICList() As Boolean
        Dim sTmp As String = ""
        OnTranICList = False

        ' The document key combines period and number, e.g. period 3, number 15 gives 30000015;
        ' keys stay distinct while numbers are below 10,000,000.
        sTmp = "SELECT ICVch.FPeriod * 10000000 + ICVch.FNum"
        sTmp = sTmp & ",ICVch.FType + 20000"
        sTmp = sTmp & ",ICVch.FNoteNum"
        sTmp = sTmp & ",ICVch.FDate"
        sTmp = sTmp & ",ICVch.FStockID"
        sTmp = sTmp & ",ICVch.FFromStockID "
        ' The counterparty name is filled only when the object belongs to class 1; the right join
        ' keeps documents that have no matching object.
        sTmp = sTmp & ",iif(GLObj.fClsID=1,GLObj.FObjName,'') as fObjNames"
        sTmp = sTmp & ",ICVchEntry.FItemID"
        sTmp = sTmp & ",ICVchEntry.FUnitCost"
        ' Types 10000, -10000 and -10030 are the reversing types; their quantity, amount and
        ' planned-cost amount are negated.
        sTmp = sTmp & ",ICVchEntry.FQty * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 , -1 ,1)"
        sTmp = sTmp & ",ICVchEntry.FAmount * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 ,-1 ,1)"
        sTmp = sTmp & ",ICVchEntry.FPlannedCost"
        sTmp = sTmp & ",ICVchEntry.FQty * ICVchEntry.FPlannedCost * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 ,-1 ,1)"
        sTmp = sTmp & ",ICVch.FExp "
        sTmp = sTmp & ",ICVch.FPreparer"
        sTmp = sTmp & " FROM (GLObj RIGHT JOIN ICVch ON (GLObj.FObjID = ICVch.FObjID) AND (GLObj.FClsID = ICVch.FClsID)) "
        sTmp = sTmp & " INNER JOIN ICVchEntry ON (ICVch.FNum = ICVchEntry.FNum) AND (ICVch.FPeriod = ICVchEntry.FPeriod) "
        sTmp = sTmp & " WHERE (ICVch.fPeriod between " & BegPeriod & " and " & EndPeriod & ") "
        sTmp = sTmp & " Order by ICVch.FPeriod, ICVch.FNum,ICVchEntry.FEntryID"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports purchase bill lines in the period range. A type with absolute value above 9999 marks
    ''' a return: it changes the label and negates quantity, tax-inclusive amount and tax. The
    ''' stored tax rate is divided by 10000, e.g. 1700 becomes 0.17. Left joins keep lines whose
    ''' item, currency or vendor is missing.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sTmp As String = ""
        OnTranIC_Buy = False

        sTmp = "SELECT NULL"
        sTmp = sTmp & ",m.fDate"
        sTmp = sTmp & ",iif(ABS(m.fType)>9999,'退货','采购')"
        sTmp = sTmp & ",m.fBillID"
        sTmp = sTmp & ",m.FInvoiceNoteNum"
        sTmp = sTmp & ",o.FObjName"
        sTmp = sTmp & ",c.fCyName"
        sTmp = sTmp & ",m.FExchRate"
        sTmp = sTmp & ",b.FItemID"
        sTmp = sTmp & ",b.fQty * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",i.FUnit"
        sTmp = sTmp & ",b.FTaxPrice"
        sTmp = sTmp & ",(b.FAmount + b.FTax) * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",b.FTaxRate/10000"
        sTmp = sTmp & ",b.FTax * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",m.FExp "
        sTmp = sTmp & ",m.FOldBillID"
        sTmp = sTmp & ",''"
        sTmp = sTmp & " FROM (((ICBill m"
        sTmp = sTmp & " Inner join ICBillEntry b on m.FBillID=b.FBillID)"
        sTmp = sTmp & " Left Join ICItem i ON b.FItemID = i.FItemID)"
        sTmp = sTmp & " Left Join GLCy c ON m.FCyID = c.FCyID)"
        sTmp = sTmp & " Left Join GLObj o ON (o.FObjID = m.FVendorID) AND (o.FClsID = m.FVendorClsID)"
        sTmp = sTmp & " WHERE m.fPeriod between " & BegPeriod & " and " & EndPeriod
        sTmp = sTmp & " Order by m.FPeriod, m.FBillID,b.FEntryID"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Same layout and sign rules as OnTranIC_Buy, read from invoices, with the customer in place
    ''' of the vendor.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim sTmp As String = ""
        OnTranIC_Sale = False

        sTmp = "SELECT NULL"
        sTmp = sTmp & ",m.fDate"
        sTmp = sTmp & ",iif(ABS(m.fType)>9999,'退货','销售')"
        sTmp = sTmp & ",m.FInvoiceID"
        sTmp = sTmp & ",m.FInvoiceNoteNum"
        sTmp = sTmp & ",o.FObjName"
        sTmp = sTmp & ",c.fCyName"
        sTmp = sTmp & ",m.FExchRate"
        sTmp = sTmp & ",b.FItemID"
        sTmp = sTmp & ",b.fQty * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",i.FUnit"
        sTmp = sTmp & ",b.FTaxPrice"
        sTmp = sTmp & ",(b.FAmount + b.FTax) * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",b.FTaxRate/10000"
        sTmp = sTmp & ",b.FTax * iif(ABS(m.fType)>9999,-1,1)"
        sTmp = sTmp & ",m.FExp "
        sTmp = sTmp & ",m.FOldInvoiceID"
        sTmp = sTmp & ",''"
        sTmp = sTmp & " FROM (((ICInvoice m"
        sTmp = sTmp & " Inner join ICInvoiceEntry b on m.FInvoiceID=b.FInvoiceID)"
        sTmp = sTmp & " Left Join ICItem i ON b.FItemID = i.FItemID)"
        sTmp = sTmp & " Left Join GLCy c ON m.FCyID = c.FCyID)"
        sTmp = sTmp & " Left Join GLObj o ON (o.FObjID = m.FCustID) AND (o.FClsID = m.FCustClsID)"
        sTmp = sTmp & " WHERE m.fPeriod between " & BegPeriod & " and " & EndPeriod
        sTmp = sTmp & " Order by m.FPeriod, m.FInvoiceID,b.FEntryID"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports payroll values in the period range. The inner joins keep only values whose item,
    ''' employee, group and object all exist. Only grouped employees and payroll items with a
    ''' sequence number are kept, and sorting ends on FSNO so each employee's items come out in item
    ''' order.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sTmp As String = ""
        OnTranWage = False

        sTmp = "select p.FPeriod"
        sTmp = sTmp & ",p.FEmpID"
        sTmp = sTmp & ",o.FObjName"
        sTmp = sTmp & ",g.FEmpGroupName"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",i.FItemName"
        sTmp = sTmp & ",p.FData"
        sTmp = sTmp & " from (((PAData p"
        sTmp = sTmp & " inner join PAItem i on i.FItemID=p.FItemID )"
        sTmp = sTmp & " inner join GLEmp e on e.FObjID=p.FEmpID)"
        sTmp = sTmp & " inner join GLEmpGroup g on g.FEmpGroupID=e.FEmpGroup)"
        sTmp = sTmp & " inner join GLObj o on (o.FObjID=e.FObjID AND o.FClsID = e.FClsID)"
        sTmp = sTmp & " where p.FPeriod between " & BegPeriod & " and " & EndPeriod
        sTmp = sTmp & " and e.FEmpGroup>0"
        sTmp = sTmp & " and i.FIsPayrollData <> 0"
        sTmp = sTmp & " and not i.FSNO Is Null"
        sTmp = sTmp & " order by 1,2,3,4,5,i.FSNO"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports asset groups; the '' and two 1 columns are fixed values for slots of the output
    ''' layout.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim sTmp As String = ""
        OnTranFA_Cate = False

        sTmp = "select FGroupID"
        sTmp = sTmp & ",FGroupName"
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",1"
        sTmp = sTmp & " from FAGroup"
        sTmp = sTmp & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports one row per asset from its period-0 balance row; the asset ID fills both the code
    ''' and the number column.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim sTmp As String = ""
        OnTranFA_Card = False

        sTmp = "select b.FGroupID"
        sTmp = sTmp & ",c.FAssetID"
        sTmp = sTmp & ",c.FAssetID"
        sTmp = sTmp & ",c.FAssetName"
        sTmp = sTmp & ",c.FModel"
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",1"
        sTmp = sTmp & ",c.FServiceDate"
        ' Choose is 1-based, so method 0 maps to the first name and 4 to the fifth; a value
        ' outside 0..4 gives Null.
        sTmp = sTmp & ",Choose(b.FDeprMethod+1,'不计提折旧','平均年限法','工作量法','双倍余额递减法','年数总和法')"
        sTmp = sTmp & ",b.FLife"
        sTmp = sTmp & ",b.FOrgVal"
        sTmp = sTmp & ",b.FAccumDepr"
        ' Salvage rate is salvage over original value, e.g. 5000 / 100000 = 0.05, and 0 when the
        ' original value is 0.
        sTmp = sTmp & ",iif(b.FOrgVal=0, 0, b.FSalvage/b.FOrgVal)"
        sTmp = sTmp & " from FACard c"
        sTmp = sTmp & " left join FABal b on b.FAssetID=c.FAssetID"
        sTmp = sTmp & " Where b.fPeriod =0"
        sTmp = sTmp & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Exports per-period depreciation in the range, with rate = depreciation / original value, or
    ''' 0 when the original value is 0.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim sTmp As String = ""
        OnTranFA_Depreciation = False


        sTmp = "select FPeriod"
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",FAssetID"
        sTmp = sTmp & ",FOrgVal"
        sTmp = sTmp & ",iif(FOrgVal<>0, FDepr/FOrgVal,0)"
        sTmp = sTmp & ",FDepr"
        sTmp = sTmp & ",''"
        sTmp = sTmp & ",''"
        sTmp = sTmp & " from FABal  "
        sTmp = sTmp & " Where "
        sTmp = sTmp & " FPeriod between " & BegPeriod & " and " & EndPeriod
        sTmp = sTmp & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sTmp, TranPgr) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function
        Call TranPgr.AddStep()

        Return True
    End Function

    ''' <summary>
    ''' Runs the export for the current account set. It refreshes the shared period fields, writes
    ''' the main definition file, then runs each selected step of each enabled category in a fixed
    ''' order. Any step returning False ends it without calling OnExportOK. A runtime error is
    ''' logged to the export path, and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Number of periods exported, e.g. periods 1 to 12 gives 12.
        lPeriodCount = EndPeriod - BegPeriod + 1

        sCompanyName = xCheckFileName(clsComm.xFormat(OnGetKingDeeOption("FCompany")))

        TranPgr.SetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        Else
            ' This AddStep plus one per step below equals xGetStepValues() + 1 per account set,
            ' the per-set count OnGetSetp uses.
            TranPgr.AddStep()
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then If OnTranPeriod() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then If OnTranProjectType() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then If OnTranProject() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then If OnTranAccount() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then If OnTranGLBal() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then If OnTranGLVoucher() = False Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then If OnTranICCate() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then If OnTranICType() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then If OnTranICItem() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then If OnTranICStock() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then If OnTranICBussType() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then If OnTranICBal() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then If OnTranICList() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then If OnTranIC_Buy() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then If OnTranIC_Sale() = False Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then If OnTranWage() = False Then Exit Function
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then If OnTranFA_Cate() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then If OnTranFA_Card() = False Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then If OnTranFA_Depreciation() = False Then Exit Function
        End If
' Reached only after every enabled step has succeeded.
L0:
        mExportClass.OnExportOK()
        Return True
L1:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Return False
    End Function

    ''' <summary>
    ''' Finds an install folder in two ways for each subkey of the vendor root. First it looks for
    ''' an ExePath that names an existing folder under that subkey's own subkeys. Then it looks for
    ''' an uninstall entry whose DisplayName or key name equals the subkey name, using its path if
    ''' not empty. The first hit is returned. It returns "" when either root has no subkeys or
    ''' nothing matches.
    ''' </summary>
    Private Function GetKingDeePath() As String
        Dim sRegPath, sRetPath, sTmpPath, sTmpDispName As String
        Dim arrFirKey, arrSecKey, arrSubKey As String()
        Dim i, m, j As Integer

        Const sRegPathHead As String = "SOFTWARE\KingDee"
        Const sUnInstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        sRetPath = ""
        arrFirKey = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sRegPathHead)

        If arrFirKey.Length = 0 Then Return sRetPath
        arrSecKey = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sUnInstall)
        If arrSecKey.Length = 0 Then Return sRetPath

        For i = 0 To arrFirKey.Length - 1
            sRegPath = sRegPathHead & "\" & arrFirKey(i)
            arrSubKey = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sRegPath)

            If arrSubKey.Length > 0 Then
                For m = 0 To arrSubKey.Length - 1
                    sRegPath = sRegPathHead & "\" & arrFirKey(i) & "\" & arrSubKey(m)
                    sTmpPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sRegPath, "ExePath")

                    If sTmpPath <> "" Then
                        If Directory.Exists(sTmpPath) Then
                            sRetPath = sTmpPath
                            Return sRetPath
                        End If
                    End If
                Next
            End If

            For j = 0 To arrSecKey.Length - 1
                sRegPath = sUnInstall & "\" & arrSecKey(j)
                sTmpDispName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sRegPath, "DisplayName")

                ' Unlike the ExePath route, this path is returned without checking that the folder
                ' exists.
                If sTmpDispName = arrFirKey(i) Or arrSecKey(j) = arrFirKey(i) Then
                    sTmpPath = clsComm.xGetUninstallPath(arrSecKey(j), "-f")
                    If sTmpPath <> "" Then
                        sRetPath = sTmpPath
                        Return sRetPath
                    End If
                End If
            Next
        Next
        Return sRetPath
    End Function

    ''' <summary>
    ''' Reads one column from GLPref through the current connection. Under Resume Next, a failed
    ''' read returns Nothing, so callers pass the result through clsComm.xFormat before using it.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByVal sKey As String) As Object
        On Error Resume Next
        mFormInfo.MyP8Client.CommandText = "Select " & sKey & " from GLPref"
        Return mFormInfo.MyP8Client.GetValue
    End Function

    ''' <summary>
    ''' True when CheckSQL reports success for a query on ICItem; any runtime error leaves it False.
    ''' </summary>
    Private Function OnExistIC() As Boolean
        On Error GoTo L0
        OnExistIC = False
        mFormInfo.MyP8Client.CommandText = "Select top 1 fItemID from ICItem"
        OnExistIC = mFormInfo.MyP8Client.CheckSQL()
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Gate for each export step; it matches the selection test in xGetStepValues, which keeps the
    ''' progress total in line with the steps that run.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Removes every \, /, *, ?, ", &lt;, &gt; and | from the name, e.g. "A/B*C" becomes "ABC".
    ''' Other characters, such as ":", are kept.
    ''' </summary>
    Private Function xCheckFileName(ByVal strFileName As String) As String
        Dim i As Integer
        Dim strA As String
        Dim xStr As String
        xStr = ""
        '文件名和文件路径中不应该包含 \ / * ? " < >
        strA = "\/*?""<>|"
        For i = 1 To Len(strA)
            strFileName = Replace(strFileName, Mid(strA, i, 1), "")
        Next i
        xStr = strFileName
        Return xStr
    End Function


End Class
