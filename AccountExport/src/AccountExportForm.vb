' Lets a user pick account sets from a DBF-based accounting installation and export their wage
' data in the background. OnP8Start configures the base form for a local account file plus a data
' folder. OnLoadTree fills the tree from the account table, and OnLoadTreeItem checks the chosen
' set and loads years and periods from its gz file names. OnTranProc starts an AsyncHelper whose
' WorkProc sets vAcct, sPath, m_sConn and the company name for each checked node before calling
' OnTranBatch. OnMyTranProc writes the definition file and calls OnTranWage, which reads sPath and
' m_sConn, so those fields must be set first.
Imports p8Form
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsComm.eCollectType
Imports SysProg
Imports SysProg.SysProgress
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.ModPub
Imports System.IO.Path
Imports System.IO.File
Imports CommLib.clsFile

Public Class AccountExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the settings handed to the base form and carries MyP8Client, the client every query in
    ''' this class runs through.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Row of the selected account set, laid out as OnLoadAcctFile's columns: index 2 is the unit
    ''' name and index 3 is the set's folder path.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' These start from the global values at construction; OnMyTranProc copies the globals again
    ''' before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree; every m_sConn built here uses it.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim m_sConn As String
    Dim iMaxProjectCount As Integer

    Dim sPath As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing and again after mFormInfo is filled, so the second
        ' call sees the complete settings.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        ' Only wage export and dBase III sources are offered.
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Wag}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_DBaseIII}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "g_dwdm.DBF"
        mFormInfo.AcctFileCaption = "安易帐套文件 (g_dwdm.DBF)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择安易财务软件数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As Collections.ArrayList
        On Error GoTo errH
        Return Nothing
        Exit Function
errH:
       CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
        Return (Nothing)
    End Function
    ''' <summary>
    ''' Returns False for an empty start parameter; otherwise it points the account file at the
    ''' ZWsys subfolder of the given root and shows it in cobServer.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo errH
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        mFormInfo.mAcctFile = StartPara & "\ZWsys\a_dwdm.dbf"
        cobServer.Text = mFormInfo.mAcctFile
        Return True
        Exit Function
errH:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As Collections.ArrayList, ByVal v As Object)
        Dim vf As New Collections.ArrayList
        ' The base receives a one-item list holding m_sFile instead of the list it was given.
        vf.Add(m_sFile)
        MyBase.OnTranTableProc(vf, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean

        ' If the input check fails, the function returns its default of False and nothing starts.
        If OnCheckInput() = False Then Exit Function

        EnableTranStatus(0)

        TranPgr = New AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread. Any exception ends the loop over the remaining nodes and puts its
    ''' message in e.Result for CompleteProc. The Finally block disposes the progress display on
    ''' both success and failure.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    m_sFile = TVItems.Nodes(i).Tag.item(3)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
                    ' OnTranWage reads this set's folder and connection, as OnLoadYear builds them.
                    sPath = Trim(vAcct(3))
                    m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sPath)

                    ' Node text in the form code|name yields the part after the bar; for example
                    ' "001|Plant" gives "Plant".
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If

                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub
    ''' <summary>
    ''' A non-null e.Result can only come from WorkProc's Catch, so it is shown as an error and
    ''' OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        EnableTranStatus(1)
        If e.Error Is Nothing AndAlso Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()

    End Sub
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo errH
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType
        Dim dt As DataTable = Nothing

        ' Without a file the method returns before the tree is loaded, leaving it as the first
        ' base call set it.
        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub
        m_sFile = sFile
        ' The eAcct style reads every set from the account table; other styles treat the chosen
        ' path itself as a single set.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(m_sFile)
        Else
            dt = OnLoadDataFile(m_sFile)

        End If
        MyBase.OnLoadTree(dt)
        OnSelectFristAcct(TVItems)
        Exit Sub
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
    End Sub


    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo errH
        MyBase.OnLoadTreeItem(Nothing)
        ' Clearing the children first keeps repeated expansions from adding duplicate nodes.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        '是否第一次下载而获取的子节点
        e.Nodes.Clear()
        m_sFile = vAcct(3)

        ' A set folder without g_cz.DBF has no data, so it is rejected with a message that depends
        ' on the collect style.
        If Not CommLib.FileExist(m_sFile & "\g_cz.DBF") Then

            If mFormInfo.eCollectStyle = eCollectStyle.ePeriod Then
                CommLib.ModPub.MsgBox("请最下级文件夹，或其他文件夹！", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
            Else
                CommLib.ModPub.MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
            End If

            Exit Sub
        End If

        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
    End Sub


    Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        Dim vd As DataTable = Nothing
        On Error GoTo errH
        Dim sSql As String
        ' The connection targets the folder that holds the account file, so [g_dwdm] resolves as a
        ' table in that folder.
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, GetDirectoryName(sFile))

        sSql = "SELECT DWDM"
        sSql += ",DWDM+'|'+DWMC"
        sSql += ",DWMC"
        ' Builds column 3, the set's folder: the account file's grandparent folder plus "\" plus
        ' DWLJ. For example, C:\A\ZW\g_dwdm.DBF with DWLJ 001 gives C:\A\001. Single quotes are
        ' doubled so the path stays a valid SQL literal.
        sSql += ",'" & Microsoft.VisualBasic.Strings.Replace(GetDirectoryName(GetDirectoryName(sFile)), "'", "''") & "\' + DWLJ"
        sSql += ",DWRQ"
        sSql += " FROM [g_dwdm] "
        ' Rows with an empty DWRQ are left out of the tree.
        sSql += " WHERE DWRQ<>''"
        sSql += " ORDER BY DWDM"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vd = mFormInfo.MyP8Client.GetDataTable()
        Return vd

        Exit Function
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        Return vd
    End Function
    ''' <summary>
    ''' Builds one row in the same five-column layout as OnLoadAcctFile, so vAcct(3) is the chosen
    ''' path and the name comes from the file name.
    ''' </summary>
    Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo errH

        Dim vd As DataTable = Nothing
        Dim dt As DataTable
        Dim dtRow As DataRow
        dt = New DataTable
        dt.Columns.Add("Fcode")
        dt.Columns.Add("Fname")
        dt.Columns.Add("FDWMC")
        dt.Columns.Add("FPath")
        dt.Columns.Add("FDWRQ")

        dtRow = dt.NewRow

        dtRow("Fcode") = ""
        dtRow("Fname") = CommLib.clsComm.xGetFileNameWOExt(sFile)
        dtRow("FDWMC") = CommLib.clsComm.xGetFileNameWOExt(sFile)
        dtRow("FPath") = sFile
        dtRow("FDWRQ") = "1900 1"

        dt.Rows.Add(dtRow)

        Return dt

        Exit Function
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
        Return vd

    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo errH

        Dim arrYear As New ArrayList, iYear As Integer
        MyBase.OnLoadYear(0, 0)

        sCompanyName = vAcct(2)
        sPath = Trim(vAcct(3))

        Dim sDir As String
        ' Each gz*.dbf name carries its year in characters 3 to 6: gz200503.dbf gives 2005. Names
        ' whose text there is not numeric give 0 and are skipped.
        sDir = Dir$(sPath & "\gz*.dbf")
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sPath)

        Do While sDir <> ""
            iYear = Val(Mid(sDir, 3, 4))
            If iYear > 0 Then arrYear.Add(iYear)
            sDir = Dir()
        Loop

        ' The first and last years in Dir's enumeration order become the range passed to the base.
        If arrYear.Count Then
            MyBase.OnLoadYear(arrYear(0), arrYear(arrYear.Count - 1))
        Else
            CommLib.ModPub.MsgBox("无可用的帐套文件!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        End If
        Exit Function
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)

    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As Collections.ArrayList) As Boolean
        On Error GoTo errH
        MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriods As New ArrayList, iPeriod As Integer

        sPath = Trim(vAcct(3))
        ' Only files for the year shown in cobYear are scanned; characters 7 and 8 hold the
        ' period, so gz200503.dbf gives 3.
        Dim sDir As String = Dir$(sPath & "\gz" & cobYear.Text & "*.dbf")

        Do While sDir <> ""
            iPeriod = Val(Mid(sDir, 7, 2))
            ' Several files can share a period, so iExist keeps each period once.
            If iPeriod > 0 And Not iExist(iPeriod, arrPeriods) Then arrPeriods.Add(iPeriod)
            sDir = Dir()
        Loop

        If arrPeriods.Count > 0 Then
            MyBase.OnLoadPeriod(arrPeriods)
        Else
            CommLib.ModPub.MsgBox("无可用期间", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")
        End If
        Exit Function
errH:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "")

    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo errH

        OnMyTranProc = False
        ' Refreshing from the globals picks up the year and period range the user chose after the
        ' form was built.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 3 to 5 give 3. A failed
        ' definition file stops the export with False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod) Then Exit Function

        TranPgr.AddStep()
        If iExportInfo.Contains(eExportInfo.iExportInfo_Wag) Then
            ' If the wage file type is not selected, the wage step is skipped without failing the
            ' export.
            If CheckExportFile(eExportFileType.iExportWage) AndAlso Not OnTranWage() Then Exit Function

        End If
        mExportClass.OnExportOK()
        Return True
        Exit Function
errH:

        ' Errors are logged to the export path, and the function returns its default of False.
        xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
    End Function
    Private Function fn_TbName(ByVal sTbName As String, Optional sAlias As String = "") As String
        ' Appends a four-digit year and an optional alias; ("gz", 2005, "a") gives "gz2005 a".
        Return sTbName & Strings.Format(CurYear, "0000") & IIf(sAlias <> "", " " & sAlias, "")
    End Function

    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function OnTranWage() As Boolean
        OnTranWage = False
        Dim i As Integer, sTmp As String
        Dim sSql As String, iNum As Integer, dt As DataTable = Nothing
        ' For each period whose g1 file exists, item definitions are read from the g1 table. A
        ' filter on name and xmkd=12 drops label rows such as department, name, type, code and
        ' signature fields.
        For i = BegPeriod To EndPeriod
            sTmp = i.ToString("00")
            If System.IO.File.Exists(sPath & "\g1" & CurYear & sTmp) Then
                sSql = "SELECT dyxm,name FROM g1" & CurYear & sTmp
                sSql += " WHERE name NOT IN ('','名称','签    字','代发银行','个人帐号','计税方法','身份证号','储蓄卡号')"
                sSql += " AND name NOT LIKE '部门%'"
                sSql += " AND name NOT LIKE '%姓名%'"
                sSql += " AND name NOT LIKE '%类型%'"
                sSql += " AND name NOT LIKE '%代码%'"
                sSql += " AND name NOT LIKE '签%字'"
                sSql += " AND xmkd=12"
                sSql += " ORDER BY 1"
                mFormInfo.MyP8Client.CommandText = sSql
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                dt = mFormInfo.MyP8Client.GetDataTable()
                sSql = ""
                ' Builds one SELECT per remaining item and joins them with UNION ALL. Each row
                ' holds the period, L04, L05, L02, the constant 1, the item name as a literal and
                ' the item's dyxm value spliced in unquoted. Results are sorted by period, L02 and
                ' L04.
                For iNum = 0 To dt.Rows.Count - 1
                    If sSql <> "" Then sSql += " UNION ALL "
                    sSql += " SELECT " & i
                    sSql += ",L04"
                    sSql += ",L05"
                    sSql += ",L02"
                    sSql += ",1"
                    sSql += ",'" & Microsoft.VisualBasic.Strings.Replace(dt.Rows(iNum)(1).ToString(), "'", "''") & "'"
                    sSql += "," & dt.Rows(iNum)(0)
                    sSql += " FROM " & ("gz" & CurYear & sTmp)
                Next
                If sSql <> "" Then sSql += " ORDER BY 1,4,2"

                ' The append flag is True for every period after BegPeriod, so later periods add
                ' to the file that earlier ones wrote.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportWage, mFormInfo.MyP8Client, sSql, TranPgr, (i > BegPeriod)) Then Exit Function
                ' Pressing Stop ends the export with False after the current period is written.
                If TranPgr.Stoped Then Exit Function
                TranPgr.AddStep()

            End If
        Next

        OnTranWage = True
    End Function
    ''' <summary>
    ''' Linear search of v for ii; returns False for an empty list.
    ''' </summary>
    Private Function iExist(ByVal ii As Integer, ByVal v As Collections.ArrayList) As Boolean
        iExist = False
        Dim i As Integer

        For i = 0 To v.Count - 1
            If ii = v(i) Then iExist = True : Exit Function
        Next

    End Function

End Class
