' Exports financial ledger data from a Firebird accounting database into export files through the
' base form's batch framework. OnP8Start sets the file filters and export options, OnLoadTree
' fills the tree with account rows, and OnLoadTreeItem opens the chosen row's database and loads
' its years and periods. OnTranProc records the checkbox states and runs WorkProc on a background
' helper; for each checked node, WorkProc sets the connection and calls OnTranBatch. OnMyTranProc
' writes the define file and then each selected export file in a fixed order. The shared fields
' m_sFile, m_sConn, vAcct and the period fields carry state between these steps.
Imports CommLib
Imports CommLib.clsComm
Imports p8Form

Public Class LedgerExportForm2
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Current account row, in the five-column layout built by OnLoadAcctFile and OnLoadDataFile:
    ''' item 2 is the company name, item 3 the database path and item 4 the server.
    ''' </summary>
    Dim vAcct As DataRow
    Private m_sFile As String

    Private TranPgr As SysProg.AsyncHelper

    ''' <summary>
    ''' These start from the shared values when the form is built and are read again at the start of
    ''' OnMyTranProc, so each export uses the latest year and period choices.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String
    Private iMaxProjectCount As Integer
    Private m_SD_Ver As String
    Private sPeriod As Integer, ePeriod As Integer
    ''' <summary>
    ''' Checkbox states taken in OnTranProc before the worker starts. Each entry has the same index
    ''' as its node in TVItems.Nodes.
    ''' </summary>
    Private m_bChecked() As Boolean

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing and then again after mFormInfo is filled, so the
        ' second call sees the file filters and export options.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile

        ' Only the financial export info and the Firebird database type are offered.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FireBird}


        mFormInfo.AcctUsePath = False
        ' Account-set files are picked by this name pattern and data files by the .ib extension.
        mFormInfo.AcctFile = "SDACCSET*.*"
        mFormInfo.AcctFileCaption = "用易通第九版帐套文件 (SDACCSET*.*)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.ib"
        mFormInfo.DataFileCaption = "用易通第九版数据文件 (*.ib)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim arrList As New ArrayList

        Return arrList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Replaces the incoming list with a single entry, the current m_sFile, which WorkProc or
    ''' OnLoadTreeItem set last.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim vdbname As New ArrayList
        vdbname.Add(m_sFile)

        MyBase.OnTranTableProc(vdbname, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any work if the base input check fails. Otherwise it disables the transfer
        ' controls until CompleteProc enables them again.
        If Not MyBase.OnCheckInput Then Return False
        MyBase.EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iShowProg, SysProg.SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        ' The checked states are copied on this thread so that WorkProc reads the array and not
        ' the live checkboxes. The array length matches the node count at this moment.
        ReDim m_bChecked(TVItems.Nodes.Count - 1)
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            m_bChecked(i) = TVItems.Nodes(i).Checked
        Next

        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' Handles each checked node in tree order. Item 3 of the node's row is both the file name and
    ''' the database path for the connection. An exception ends the loop, and its message is placed
    ''' in e.Result for CompleteProc. The progress display is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If m_bChecked(i) Then

                    m_sFile = TVItems.Nodes(i).Tag.item(3)
                    Me.vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.vAcct.Item(3), "", "", "", "", "", "", "", "")
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.vAcct.Item(3), "", "", "", "", "", "", "", "")

                    ' The company name is the text after the first '|', trimmed. For example,
                    ' "001|Acme Ltd" gives "Acme Ltd"; text with no '|' is used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)

                    End If

                    ' Runs the base export for this account, using the connection string set just
                    ' above.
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
    ''' A message in e.Result, which comes only from WorkProc's catch, is shown as an error and
    ''' OnTranBatchOK is skipped. Otherwise the batch is reported as finished.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso e.Result IsNot Nothing Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Return
        End If
        MyBase.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' The base tree is reset first. A Nothing or empty path leaves the tree empty. eCollectStyle
    ''' decides whether the file is read as an account-set list or as a single data file. The first
    ''' account is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim dbverifyinfo As DataTable = Nothing
        If Not IsNothing(sFile) AndAlso sFile <> "" Then
        Else
            Return
        End If

        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dbverifyinfo = OnLoadAcctFile(m_sFile)
        Else
            dbverifyinfo = OnLoadDataFile(m_sFile)
        End If
        MyBase.OnLoadTree(dbverifyinfo)

        OnSelectFristAcct(TVItems)
        Exit Sub
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err_
        MyBase.OnLoadTreeItem(Nothing)
        ' The node's row becomes the current account, and its child nodes are cleared before they
        ' are reloaded.
        Me.vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        m_sFile = vAcct(3)
        ' If the database file does not exist, the message depends on the collect style, and no
        ' years or periods are loaded.
        If Not System.IO.File.Exists(m_sFile) Then
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ePeriod Then
                MsgBox("请数据文件！", MsgBoxStyle.Critical, "")
            Else
                MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Critical, "")
            End If
            Return
        End If

        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), "", "", "", "", "", "", "", "")

        ' Loads the years first, because OnLoadYear sets sCompanyName and m_sConn from vAcct. The
        ' periods follow.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' The server comes from a registry value, or from the local host name when that value is
    ''' empty. The query returns one row for each account set with five columns: the name,
    ''' "name|corp" for the tree text, the company, a database path and the server.
    ''' </summary>
    Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_
        Dim dbverifyinfo As DataTable = Nothing
        Dim vsql As String


        Dim sFirebirdSeverIP As String = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SuperData\SD3000\net", "SDServer", "")
        If sFirebirdSeverIP = "" Then sFirebirdSeverIP = System.Net.Dns.GetHostName
        m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile, sFirebirdSeverIP, "", "", "", "", "", "", "")

        vsql = "SELECT distinct ACCSETNAME"
        vsql += ",ACCSETNAME || '|' || CORPNAME  "
        vsql += ",CORPNAME "
        ' The path is the directory of sFile plus "\Data\" plus the set name plus ".gdb". For
        ' example, C:\Acc\file with set 001 gives C:\Acc\Data\001.gdb. Single quotes are doubled
        ' so the directory stays inside the SQL literal.
        vsql += ",'" & Replace(System.IO.Path.GetDirectoryName(sFile), "'", "''") & "\Data\' || ACCSETNAME || '.gdb'"
        vsql += ",'" & Replace(sFirebirdSeverIP, "'", "''") & "'"
        vsql += " FROM ACCSET "
        vsql += " order by 1"


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vsql
        ' Returns the result straight away. On error, the handler shows the message and returns
        ' Nothing.
        Return mFormInfo.MyP8Client.GetDataTable

Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dbverifyinfo
    End Function
    ''' <summary>
    ''' Builds a one-row table in the same column order as OnLoadAcctFile. Both the name and the
    ''' company are the file name without its extension, the path is sFile itself, and the server is
    ''' empty.
    ''' </summary>
    Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_
        Dim dbverifyinfo As DataTable = Nothing
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Fcode")

        dt.Columns.Add("Fname")

        dt.Columns.Add("FDWMC")

        dt.Columns.Add("FPath")
        dt.Columns.Add("FServer")

        Dim r As DataRow = dt.NewRow

        r("Fcode") = "001"

        r("Fname") = clsComm.xGetFileNameWOExt(sFile)

        r("FDWMC") = clsComm.xGetFileNameWOExt(sFile)
        r("FPath") = sFile
        r("FServer") = ""
        dt.Rows.Add(r)
        Return dt
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dbverifyinfo
    End Function
    ''' <summary>
    ''' Connects with vAcct item 3 as the database and item 4 as the server. The start and end years
    ''' are read from the first and last rows of the result and passed to the base. No rows means a
    ''' message and a False result.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim dt As New DataTable, vsql As String, sDb1 As String, sDb2 As String
        Call MyBase.OnLoadYear(0, 0)
        sCompanyName = vAcct(2)
        sDb1 = clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iString, Nothing, 0)
        sDb2 = clsComm.xFormat(vAcct.Item(4), clsComm.iDataFormat.iString, Nothing, 0)

        m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDb1, sDb2, "", "", "", "", "", "", "")

        vsql = "Select DISTINCT min(I_YEAR) from PERIOD ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vsql
        dt = mFormInfo.MyP8Client.GetDataTable


        If dt.Rows.Count = 0 Then
            MsgBox("通用第九版财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
            Return False
        End If
        iStartYear = dt.Rows(0).Item(0)
        iEndYear = dt.Rows(dt.Rows.Count - 1).Item(0)
        Call MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' The base list is cleared first and then filled with the fixed months 1 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_
        Call MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        For i As Integer = 1 To 12
            arr.Add(i)
        Next
        Call MyBase.OnLoadPeriod(arr)
        Exit Function
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. It returns True only when the export succeeds and
    ''' the progress helper has not been stopped; AddStep then advances the progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vsql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the project type file as an empty file. It also resets iMaxProjectCount to 0, and
    ''' that value is later passed to the account, balance and voucher exports.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim vsql As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 0
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, TranPgr) Then
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If
    End Function

    Private Function OnTranProject() As Boolean
        Dim vsql As String = ""
        OnTranProject = False

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, TranPgr) Then
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If
    End Function


    Private Function OnTranAccount() As Boolean
        Dim vsql As String = ""
        OnTranAccount = False

        ' Columns are code, name, 1, a direction of 1 for '借' and -1 otherwise, and 0.
        vsql = "select I_KMNO,I_KMNAME,1,CASE WHEN I_JD='借' THEN 1 ELSE -1 END,0 from SUBJECT"

        vsql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vsql, TranPgr, False, iMaxProjectCount, "") Then
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If
    End Function

    ''' <summary>
    ''' With the ledger-balance option on, one query is run for each period from BegPeriod to
    ''' EndPeriod. The first query creates the file and later ones append to it. For example,
    ''' periods 3 to 5 give three queries: period 3 writes the file, and periods 4 and 5 append.
    ''' With the option off, only the opening balances of BegPeriod are exported.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim vsql As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                vsql = "SELECT a.I_KMNO"
                vsql += ", " + CStr(i)
                ' Each amount is multiplied by two sign factors, one from a.I_JD and one from
                ' b.I_JD, and each factor is 1 for '借' and -1 otherwise. For example,
                ' I_L = 500 gives 500 when both are '借' and -500 when only one of them is.
                vsql += ",a.I_L * CASE WHEN a.I_JD='借' THEN 1 ELSE -1 END* CASE WHEN b.I_JD='借' THEN 1 ELSE -1 END"
                vsql += ",0"

                vsql += " ,a.I_JALL * CASE WHEN a.I_JD='借' THEN 1 ELSE -1 END* CASE WHEN b.I_JD='借' THEN 1 ELSE -1 END"
                vsql += " ,a.I_DALL * CASE WHEN a.I_JD='借' THEN 1 ELSE -1 END* CASE WHEN b.I_JD='借' THEN 1 ELSE -1 END"
                vsql += " ,0"
                vsql += " ,0"

                vsql += " FROM BG a left join SUBJECT b"
                vsql += " on a.I_KMNO=b.I_KMNO "
                ' Format(i, "0") gives the period without padding, so period 3 is compared as '3'.
                vsql += " WHERE  a.I_PERIOD = '" & Format(i, "0") & "'"
                vsql += " ORDER BY 1 "

                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vsql, TranPgr, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vsql, TranPgr, True, 1, "") Then
                        Exit Function
                    End If
                End If

            Next

            ' A stop is checked only after every period has been written.
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

        Else
            vsql = "SELECT a.I_KMNO"
            vsql += ",a.I_L * CASE WHEN a.I_JD='借' THEN 1 ELSE -1 END* CASE WHEN b.I_JD='借' THEN 1 ELSE -1 END"
            vsql += ",0"
            vsql += " FROM BG a left join SUBJECT b"
            vsql += " on a.I_KMNO=b.I_KMNO "
            vsql += " WHERE  a.I_PERIOD = '" & Format(BegPeriod, "0") & "'"
            vsql += " ORDER BY 1 "
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vsql, TranPgr, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Joins the voucher lines in PZ to their headers in PZH by voucher number and period. Both ''
    ''' columns and the zeros keep the column positions of the voucher file layout.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim vsql As String = ""
        OnTranGLVoucher = False

        vsql = "SELECT ''"
        vsql += ",b.I_DATE"
        vsql += ",b.I_PERIOD"
        vsql += ",''"
        vsql += ",a.I_PZH"
        vsql += ",0 "
        vsql += ",a.I_KMNO"
        vsql += ",a.I_MEM"
        vsql += ",a.I_J"
        vsql += ",a.I_D"
        vsql += ",0"
        vsql += ",0"
        vsql += ",b.I_MAKE"


        vsql += " FROM PZ a left join PZH b on a.I_PZH=b.I_PZH and a.I_PERIOD=b.I_PERIOD"
        ' Format(…, "00") pads the bounds and leaves them unquoted. For example, periods 1 to 3
        ' give ">= 01 and <= 03".
        vsql += " where b.I_PERIOD >= " & Format(BegPeriod, "00") & " and  b.I_PERIOD <= " & Format(EndPeriod, "00") & " "

        ' Sorts by period, then by the empty fourth column, then by voucher number.
        vsql += " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vsql, TranPgr, False, iMaxProjectCount, "") Then
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            Return True
        End If
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        TranPgr.SetTipText("正在创建主文件...")
        ' The define file is written before any data file. Its period count is EndPeriod -
        ' BegPeriod + 1, so periods 1 to 12 give 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        TranPgr.AddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Each file is exported only if its type is selected. A failed step ends the export
            ' before the later ones.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If


        ' Reached only when every selected step has succeeded. Any runtime error goes to the log
        ' in sExportPath, and the function returns False.
        mExportClass.OnExportOK()

        Return True
Err_:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" + Err.Description, True)
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the selected file-type list contains the numeric value of the type.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the column named by sKey from AccInfo through a separate client on m_sConn. An error
    ''' returns Nothing.
    ''' </summary>
    Private Function SD_Option(ByVal sKey As String) As String
        On Error GoTo Err_
        Dim mp8Client As New CommLib.P8Client(m_DataBaseType)
        Dim vsql As String
        vsql = "select " & sKey & " from AccInfo"

        mp8Client.ConnectionString = m_sConn
        mp8Client.CommandText = vsql
        Return mp8Client.GetValue
Err_:
    End Function
    Private Function fn_FieldExist(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_
        Dim mp8Client As New CommLib.P8Client(m_DataBaseType)
        Dim vsql As String
        fn_FieldExist = False
        ' "where 1=2" returns no rows, so the statement only shows whether the column can be
        ' selected. The result is True when Exec returns an empty string, and stays False on
        ' error.
        vsql = "Select " & sField & " from " & sTable & " where 1=2"
        mp8Client.ConnectionString = m_sConn
        mp8Client.CommandText = vsql
        fn_FieldExist = (mp8Client.Exec = "")
Err_:
    End Function

End Class
