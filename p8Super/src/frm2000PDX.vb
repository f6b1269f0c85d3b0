' Lists the account sets of a Paradox-format accounting database and exports the chosen sets'
' financial data to files. OnP8Start configures the base form to pick an ACCSET.DB file and a data
' folder. Loading the tree queries the ACCSET table, and selecting a node checks its folder for
' Subject.DB before reading the years from AccInfo and offering twelve periods. OnTranProc starts
' a background worker that points the shared client and m_sConn at each checked node's folder and
' runs the base batch. OnMyTranProc writes the define file, then the period, project type,
' project, account, balance and voucher files in that order, stopping at the first failure.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports p8Form.clsForm
Imports p8Form
Imports CommLib.clsFile
Imports System.IO.Path
Imports CommLib.clsExportFileType
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.clsReportDefine

Public Class frm2000PDX
    Inherits frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client connection string is reset
    ''' whenever another account folder is selected or exported.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Tree node row, read by index: column 2 holds the company name and column 3 the account
    ''' folder path.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Holds the picked file after OnLoadTree, and is later overwritten with the selected node's
    ''' folder path.
    ''' </summary>
    Private m_sFile As String '传入的文件
    Private TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' Copied from the base values in New and again in OnMyTranProc; the balance and voucher
    ''' queries build their year-month filters and date ranges from these.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer
    Dim iExportInfo As ArrayList

    ''' <summary>
    ''' Copied in OnLoadTree; SD_Option and fn_FieldExist create their own P8Client with this type.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Used by SD_Option and fn_FieldExist, so it must already point at the current account folder
    ''' before they run.
    ''' </summary>
    Private m_sConn As String '连接字符串
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed as the last argument of several exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Takes the period and export selections from the base values before the designer controls are
    ''' built.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' Calls the base once with Nothing, then again with the filled settings: local file
        ' collection, financial info only, Paradox database type.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Paradox}

        mFormInfo.AcctUsePath = False '选择文件
        mFormInfo.AcctFile = "ACCSET.DB" '选择ACCSET.db
        mFormInfo.AcctFileCaption = "速达帐套文件 (ACCSET.DB)" '选择ACCSET.db的标题

        mFormInfo.DataUsePath = True '选择路径
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择速达财务软件数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)

    End Sub


    ''' <summary>
    ''' Returns Nothing; this form has no search step.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return Nothing
    End Function
    ''' <summary>
    ''' 自动进行数据导入
    ''' </summary>
    ''' <param name="StartPara">自动进行数据导入的输入值，可以为目录；</param>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Returns False without trying any import, whatever StartPara holds.
        Return False

    End Function
    ''' <summary>
    ''' Ignores the dbname list and passes the base a one-item list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim f As New ArrayList
        f.Add(m_sFile)
        MyBase.OnTranTableProc(f, v)
    End Sub

    ''' <summary>
    ''' Returns without starting anything if input checks fail; otherwise it disables the controls
    ''' and starts the worker, returning before the export finishes, with the outcome handled in
    ''' CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        MyBase.EnableTranStatus(False) '设置使能

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The number of progress steps comes from ProgStepManage for this form; each export step
        ' below calls AddStep once.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()


    End Function

    ''' <summary>
    ''' Runs on the worker thread and handles checked nodes in tree order; an exception in any
    ''' account ends the loop, so later accounts are skipped.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    m_sFile = TVItems.Nodes(i).Tag.item(3)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' Both m_sConn and the shared client get the node's folder, because field
                    ' checks and option reads use m_sConn while the exports use the client.
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
                    ' For node text such as "A01|Acme Co" the company name becomes "Acme Co"; text
                    ' without a bar is used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If

                    MyBase.OnTranBatch() '执行转换中的转换
                End If
            Next
        Catch ex As Exception
            ' The error text becomes the worker result, which CompleteProc takes as the failure
            ' signal.
            e.Result = ex.Message
        Finally
            ' The progress window is disposed whether the loop finished or failed.
            TranPgr.DisposeProgress()
        End Try

    End Sub

    ''' <summary>
    ''' A non-null result is always an error message from WorkProc; only when there is none does
    ''' OnTranBatchOK run.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' With a Nothing or empty sFile only the base reset runs and the tree is left unfilled.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim table1 As DataTable = Nothing
        If Not IsNothing(sFile) AndAlso sFile <> "" Then
            m_sFile = sFile
            ' Account style lists every set in ACCSET; any other style builds a one-row table from
            ' the file itself.
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                table1 = OnLoadAcctFile(m_sFile)
            Else
                table1 = OnLoadDataFile(m_sFile)
            End If

            MyBase.OnLoadTree(table1)
            ' After filling the tree the first account is selected.
            OnSelectFristAcct(TVItems)
        End If
        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' Loads years and periods only when the node's folder contains Subject.DB; otherwise a message
    ''' that depends on the collect style is shown and the base is not called a second time.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim strConn As String
        On Error GoTo Err

        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()


        ' Column 3 is the folder path built by OnLoadAcctFile or the file path from
        ' OnLoadDataFile.
        m_sFile = vAcct(3)
        strConn = m_sFile
        If System.IO.File.Exists(strConn & "\" & "Subject.DB") Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3))
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ePeriod Then
                MsgBox("请最下级文件夹，或其他文件夹！", MsgBoxStyle.Critical)
            Else
                MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Critical)
            End If
            Exit Sub
        End If

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Connects to the folder holding ACCSET.DB and returns four columns: set name, "name|company"
    ''' display text, company name, and set folder path; the success path returns before the error
    ''' label.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err
        Dim sSQL As String
        Dim dt As DataTable = Nothing

        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, GetDirectoryName(sFile))

        sSQL = "SELECT distinct ACCSETNAME"
        sSQL = sSQL & ",ACCSETNAME + '|' + CORPNAME  "
        sSQL = sSQL & ",CORPNAME "
        ' For sFile "C:\SD\ACCSET.DB" and set name "A01" the path column becomes "C:\SD\A01";
        ' single quotes in the folder name are doubled so the SQL literal stays intact.
        sSQL = sSQL & ",'" & Replace(GetDirectoryName(sFile), "'", "''") & "\' + ACCSETNAME"
        sSQL = sSQL & " FROM ACCSET "
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Return mFormInfo.MyP8Client.GetDataTable()
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function

    ''' <summary>
    ''' Builds the same four-column layout as the ACCSET query, with one row whose code is "001",
    ''' whose name and company are the file name without extension, and whose path is the file.
    ''' </summary>
    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err

        Dim dr As DataRow
        Dim dt As DataTable = Nothing


        dt = New DataTable
        dt.Columns.Add("Fcode")
        dt.Columns.Add("Fname")
        dt.Columns.Add("FDWMC")
        dt.Columns.Add("FPath")
        dr = dt.NewRow
        dr("Fcode") = "001"
        dr("Fname") = clsComm.xGetFileNameWOExt(sFile)
        dr("FDWMC") = clsComm.xGetFileNameWOExt(sFile)
        dr("FPath") = sFile
        dt.Rows.Add(dr)

        Return dt
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function

    ''' <summary>
    ''' Reads the start and current year from AccInfo in the selected folder; if STARTYEAR yields 0
    ''' the year of startdate is used, and a start year still 0 leaves the year list empty and shows
    ''' a message.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)
        sCompanyName = vAcct(2)
        Dim sPath = Trim(vAcct(3))
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sPath)

        '开始年份与年度
        iBegYear = xFormat(SD_Option("STARTYEAR"), iDataFormat.iInteger, Nothing, 0)
        iCurYear = xFormat(SD_Option("CURRYEAR"), iDataFormat.iInteger, Nothing, 0)
        If iBegYear = 0 Then
            iBegYear = Year(xFormat(SD_Option("startdate"), iDataFormat.iDate, Nothing, 0))
        End If
        If iBegYear <> 0 Then
            MyBase.OnLoadYear(iBegYear, iCurYear)
        Else
            MsgBox("无可用的帐套文件!", MsgBoxStyle.Critical)
        End If
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12, whatever is passed in, and sets CurYear to the form's start
    ''' year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        For i = 1 To 12
            arr.Add(i)
        Next i
        MyBase.OnLoadPeriod(arr)

    End Function

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear; like every export step it returns False on export
    ''' failure or when the user stops, otherwise it advances one progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Writes an empty project type file and clears iMaxProjectCount before the later exports use
    ''' it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, TranPgr) Then
            Exit Function
        End If

        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectType = True

    End Function

    ''' <summary>
    ''' Writes an empty project file.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProject = True

    End Function

    ''' <summary>
    ''' Exports each subject with its code, name, first character of the code as its category,
    ''' direction 1 when dcflag is true and -1 otherwise, and a 0 column.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT subid"
        sSQL = sSQL & ",name"
        sSQL = sSQL & ",left(subid,1) "
        sSQL = sSQL & ",iif(dcflag,1,-1)"
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM subject"
        sSQL = sSQL & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' With per-month balances one query per period from BegPeriod to EndPeriod is exported;
    ''' otherwise only the BegPeriod opening balance is exported, with fewer columns.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '按月导出
            For i As Integer = BegPeriod To EndPeriod
                sSQL = "SELECT k.subid"
                sSQL = sSQL & ", " & i
                ' Opening balance is debit minus credit with nulls as 0, negated when dcflag is
                ' false: bdebit 500, bcredit 200, dcflag false gives -300.
                sSQL = sSQL & ",iif(k.dcflag,1,-1) * (iif(isnull(b.bdebit),0,b.bdebit) - iif(isnull(b.bcredit),0,b.bcredit))  "
                ' BAmt and moneyid are used only when fn_FieldExist finds them, so databases
                ' without these columns still run.
                If fn_FieldExist("balance", "BAmt") Then
                    sSQL = sSQL & ",b.BAmt"
                Else
                    sSQL = sSQL & ",0"
                End If
                sSQL = sSQL & " ,debit"
                sSQL = sSQL & " ,credit"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & " FROM balance b"
                sSQL = sSQL & " inner Join subject k on b.subid=k.subid"
                ' The filter is the four-digit year followed by the two-digit month, so period 3
                ' adds the suffix "03".
                sSQL = sSQL & " where b.yearmon = '" & Format(CurYear, "0000") & Format(i, "00") & "'"
                If fn_FieldExist("balance", "moneyid") Then sSQL = sSQL & " and b.moneyid=99"
                sSQL = sSQL & " order by 1,2"
                ' The first period's export passes False for this flag and each later period
                ' passes True.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1) Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1) Then Exit Function
                End If
            Next
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            sSQL = "SELECT k.subid"
            sSQL = sSQL & ",iif(k.dcflag,1,-1) * (iif(isnull(b.bdebit),0,b.bdebit) - iif(isnull(b.bcredit),0,b.bcredit))  "
            If fn_FieldExist("balance", "BAmt") Then
                sSQL = sSQL & ",b.BAmt"
            Else
                sSQL = sSQL & ",0"
            End If
            sSQL = sSQL & " FROM balance b"
            sSQL = sSQL & " inner Join subject k on b.subid=k.subid"
            sSQL = sSQL & " where b.yearmon = '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
            If fn_FieldExist("balance", "moneyid") Then sSQL = sSQL & " and b.moneyid=99"
            sSQL = sSQL & " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount) Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' Voucher lines are joined to their headers and limited to the dates from the start of
        ' BegPeriod to the end of EndPeriod, ordered by date, voucher number and line number.
        sSQL = "SELECT m.credid"
        sSQL = sSQL & ",m.creddate"
        sSQL = sSQL & ",month(m.creddate)"
        sSQL = sSQL & ",NULL"
        sSQL = sSQL & ",m.credno"
        sSQL = sSQL & ",m.billnumber"
        sSQL = sSQL & ",b.subid"
        sSQL = sSQL & ",b.brief"
        sSQL = sSQL & ",b.debit"
        sSQL = sSQL & ",b.credit"
        If fn_FieldExist("creditem", "AMOUNT") Then
            ' The quantity goes to the debit side only when debit is not null and to the credit
            ' side only when credit is not null; otherwise that side is 0.
            sSQL = sSQL & ",iif(isnull(b.debit) ,0, b.AMOUNT)"
            sSQL = sSQL & ",iif(isnull(b.credit),0, b.AMOUNT)"
        Else
            sSQL = sSQL & ",0"
            sSQL = sSQL & ",0"
        End If
        sSQL = sSQL & ",m.BILLMAKER"
        sSQL = sSQL & " FROM credence m"
        sSQL = sSQL & " inner Join creditem b on m.credid = b.credid"
        sSQL = sSQL & " Where m.creddate between cdate('" & xOnGetBegDate(CurYear, BegPeriod, 0) & "')"
        sSQL = sSQL & " and cdate('" & xOnGetEndDate(CurYear, EndPeriod, 0) & "')"
        sSQL = sSQL & " order by m.creddate,m.credno,b.fenluno"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranGLVoucher = True
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRes As Boolean = False

        ' Any error logs to sExportPath and returns False, and OnExportOK is then skipped. A step
        ' returning False below also stops the later ones and skips OnExportOK.
        On Error GoTo Myerr

        ' Period and export choices are read again here, and files go to the temporary export
        ' path.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        TranPgr.SetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1, so periods 1 to 3 give
        ' 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                              CurYear, BegPeriod, EndPeriod) _
                              Then
            Exit Function
        End If
        TranPgr.AddStep()

        ' Table files are written only when financial info is selected, each only if its type is
        ' chosen, in this fixed order.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function               '期间定义表
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function       '项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function              '项目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function               '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function                '期末余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function            '凭证

        End If
        mExportClass.OnExportOK()
        Return True
Myerr:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
        Return bRes
    End Function


    ''' <summary>
    ''' Compares by numeric value against the list of chosen export file types.
    ''' </summary>
    Public Overloads Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean

        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function
    ''' <summary>
    ''' Reads one AccInfo column through m_sConn; on any error it falls through to the label and
    ''' returns Nothing.
    ''' </summary>
    Private Function SD_Option(ByVal sKey As String) As String '从①.DB中selOption值  
        Dim sSQL As String
        Dim RS As New P8Client(m_DataBaseType)

        On Error GoTo error1
        sSQL = "select " & sKey & " from AccInfo"
        RS.ConnectionString = m_sConn
        RS.CommandText = sSQL
        Return RS.GetValue
error1:
    End Function

    ''' <summary>
    ''' The "where 1=2" query returns no rows, so it only tests that the column can be selected; it
    ''' returns True when Exec gives an empty string, and False on any error.
    ''' </summary>
    Private Function fn_FieldExist(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo ErrH
        Dim RS As New P8Client(m_DataBaseType)
        Dim Sql As String
        fn_FieldExist = False
        Sql = "Select " & sField & " from " & sTable & " where 1=2"
        RS.ConnectionString = m_sConn
        RS.CommandText = Sql
        Return (RS.Exec = "")
ErrH:
    End Function


End Class
