' Lists the account sets of an Access-based accounting package and exports each checked set's
' yearly financial data through the shared export class. OnP8Start tells the base form to expect a
' local public account-set file and per-year Acc*.mdb data files. OnLoadTree fills the tree with
' sets, and OnLoadTreeItem then loads that set's years from file names and its periods from the
' voucher table. OnTranProc starts a background worker whose WorkProc points the client connection
' at each checked set's file for the current year before running a batch. OnMyTranProc writes the
' definition file and then the selected tables in a fixed order. Most members share state through
' fields such as vAcct, m_sFile and CurYear, and through the connection on mFormInfo.MyP8Client,
' so each step depends on the one before having set them.
Imports SysProg
Imports CommLib
Imports System.ComponentModel

Public Class frmHYCWAcc

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its client runs every query here, and it
    ''' carries the progress helper during a transfer.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Row for the account set in use: column 1 is its name and column 2 its folder, matching both
    ''' tables built in OnLoadTree.
    ''' </summary>
    Private vAcct As DataRow

    Private m_sFile As String

    Private TranPgr As AsyncHelper

    Private mDBName As String

    Private m_sConn As String

    Private mUID As String

    Private mPWD As String

    Private lPeriodCount As Integer

    Private lDays As Integer

    Private CurYear As Integer

    Private BegPeriod As Integer

    Private EndPeriod As Integer
    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last numeric argument to the balance and
    ''' voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Year, period range and export selections are copied from shared values here and copied again
    ''' in OnMyTranProc, so changes made after construction still apply to an export.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The base is called first with Nothing and then with the filled settings; data files are
    ''' found by the Acc*.mdb pattern, and all four export-info entries are financial.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() _
                            {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Fin _
                            , CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() _
                      {CommLib.DBExpand.eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Public.MDB"
        mFormInfo.AcctFileCaption = "华易帐套文件(Public.MDB)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "Acc*.mdb"
        mFormInfo.DataFileCaption = "华易数据文件(Acc*.MDB)"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' There is nothing to search for, so an empty list is returned; any error is shown in a
    ''' message box.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err
        OnP8Search = New ArrayList
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err
        OnAutoSearch = True
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The incoming list is ignored; only the current m_sFile is passed on to the base table
    ''' transfer.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim tmpDBNames As New ArrayList
        tmpDBNames.Add(m_sFile)
        MyBase.OnTranTableProc(tmpDBNames, v)
    End Sub

    ''' <summary>
    ''' If the input check fails, the function returns without disabling controls or starting the
    ''' worker.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        EnableTranStatus(False)

        '开始创建传输线程
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep Or SysProgress.FormStyle.iUp_Down, SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' The progress window gets its step total before the worker starts, and the same helper is
        ' stored on mFormInfo.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr

        ' The worker starts a batch for each checked set.
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread and walks only the top-level tree nodes. For each checked set it
    ''' builds the path from the folder and CurYear, e.g. folder D:\Data\TZ001 and year 2010 give
    ''' D:\Data\TZ001\acc2010.mdb. An exception stops the loop, and its message is stored as the
    ''' result. The progress window is disposed on both success and failure.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try

            Dim i As Int32
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked = True Then
                    m_sFile = TVItems.Nodes(i).Tag.item(2)

                    '获取账套记录
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)

                    mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2) & "\acc" & CurYear & ".mdb", mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

                    ' The company name is set per node before the batch, so each set's export
                    ' carries its own name.
                    sCompanyName = TVItems.Nodes(i).Text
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
    ''' A message left in e.Result by WorkProc is shown, and OnTranBatchOK is skipped; without such
    ''' a message the batch is reported as finished.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        EnableTranStatus(True)

        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso e.Result IsNot Nothing Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' In account-set mode, the set list is read from T_Tz in the public file. In file mode, one
    ''' set is made up from the chosen file itself.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)
        Dim tmpAcctDT As Object = Nothing
        Dim strSQL As String = ""
        If IsNothing(sFile) = True OrElse sFile = "" Then
            Exit Sub
        End If

        m_sFile = sFile

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then

            ' The third column is built as the folder of sFile plus "\TZ" plus the set code, e.g.
            ' D:\HY and 001 give D:\HY\TZ001. Single quotes in the folder are doubled so the SQL
            ' literal stays valid.
            strSQL = "select f_tzh,f_tzm,'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "\TZ'+f_tzh"
            strSQL = strSQL & " from T_Tz "
            strSQL = strSQL & " order by 1"
            ' Query errors are ignored here, and an empty or missing table is reported just below.
            Try
                mFormInfo.MyP8Client.CommandText = strSQL
                tmpAcctDT = mFormInfo.MyP8Client.GetDataTable()
            Catch ex As Exception
            End Try
            ' When no sets are found, the server text and the account file name are reset to their
            ' starting values.
            If IsNothing(tmpAcctDT) = True OrElse tmpAcctDT.Rows.Count = 0 Then
                MsgBox("自动采集失败,华易财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                cobServer.Text = ""
                mFormInfo.AcctFile = "Public.MDB"
            End If
        Else

            If System.IO.File.Exists(sFile) = False Then
                Exit Sub
            End If

            ' Gives a single set with code "0001", the file's name without extension as its name,
            ' and its folder as its path.
            Dim tempDT As New DataTable
            tempDT.Columns.Add("ZTBH")
            tempDT.Columns.Add("ZTName")
            tempDT.Columns.Add("ZTPath")

            Dim tempRow As DataRow = tempDT.NewRow
            tempRow.Item("ZTBH") = "0001"
            tempRow.Item("ZTName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            tempRow.Item("ZTPath") = clsFile.GetParentPath(sFile)
            tempDT.Rows.Add(tempRow)
            tmpAcctDT = tempDT
        End If

        If tmpAcctDT Is Nothing = False Then
            MyBase.OnLoadTree(tmpAcctDT)
            OnSelectFristAcct(TVItems)
        End If
    End Sub
    ''' <summary>
    ''' Runs when a set node is chosen: the node's children are cleared, and the set's path,
    ''' connection and company name are taken from its row before the years and then the periods are
    ''' loaded.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        m_sFile = vAcct(2)
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")

        sCompanyName = vAcct(1)

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
    End Sub

    ''' <summary>
    ''' Finds acc????.mdb files in the set's folder and keeps the last four characters of each name
    ''' as a year, so acc2009.mdb gives 2009. The first and last names, in the order Dir returns
    ''' them, become the start and end years. If none are found a message is shown, and the function
    ''' returns without passing years to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo Err
        MyBase.OnLoadYear(0, 0)
        Dim tmpHashTable As New Hashtable
        Dim strFilePath As String = vAcct.Item(2)
        Dim tmpFile As String, tmpindex As Int32

        '获取xxx.mdb文件列表
        tmpindex = 0
        tmpFile = Dir(strFilePath & "\" & "acc????.mdb", FileAttribute.Normal)
        While tmpFile <> ""
            If System.IO.File.Exists(strFilePath & "\" & tmpFile) Then
                ' Keys are 0 to tmpindex-1, so the first and last years can be read back by index.
                tmpHashTable(tmpindex) = clsComm.xGetFileNameWOExt(tmpFile).Substring(clsComm.xGetFileNameWOExt(tmpFile).Length - 4)
                tmpindex += 1
            End If
            tmpFile = Dir()
        End While
        If tmpindex = 0 Then
            MsgBox("华易财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iStartYear = tmpHashTable(0)
        iEndYear = tmpHashTable(tmpindex - 1)

        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Function
    ''' <summary>
    ''' Reads the distinct period codes used by vouchers in the year file for mFormInfo.iBegYear.
    ''' Period '00' is left out because it holds opening balances, which OnTranGLBal reads
    ''' separately.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)
        Dim strSQL As String
        Dim tmpArr As New ArrayList
        Dim tmpdt As New DataTable
        Dim i As Integer
        CurYear = mFormInfo.iBegYear
        strSQL = "select distinct f_qj "
        strSQL = strSQL & " from t_zw_pz"
        strSQL = strSQL & " where f_qj <> '00'"
        strSQL = strSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2) & "\acc" & CurYear & ".mdb", "", "", "", "", "", "", "", "")

        mFormInfo.MyP8Client.CommandText = strSQL
        tmpdt = mFormInfo.MyP8Client.GetDataTable

        For i = 0 To tmpdt.Rows.Count - 1
            tmpArr.Add(tmpdt.Rows(i).Item(0).ToString)
        Next
        MyBase.OnLoadPeriod(tmpArr)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Function

    ''' <summary>
    ''' Recurses through the tree; each checked leaf whose tag is a DataRow runs a batch through
    ''' iniTranPar, and other nodes are searched further down.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each tmpItem As TreeNode In e.Nodes
            If tmpItem.Checked = True AndAlso tmpItem.Nodes.Count = 0 AndAlso tmpItem.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tmpItem)
            Else
                GetNode(tmpItem)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets the set row, the year file and the company name. For text with a "|", the name is the
    ''' trimmed part after the first one, so "001 | Main" gives "Main". The connection uses the
    ''' server fields or the IP fields, chosen by bolConWithServer.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean


        vAcct = e.Tag


        mDBName = vAcct(2) & "\acc" & CurYear & ".mdb"

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mUID, mPWD, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    '传输期间表
    Private Function OnTranPeriod() As Boolean
        Dim strSQl As String = ""
        OnTranPeriod = False
        ' Twelve monthly periods are written for CurYear. Like every step below, this returns
        ' False on an export failure or a user stop, and only success advances the progress bar.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then
            GoTo errProc
        End If
        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranPeriod = True
errProc:
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim strSQl As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0


        ' An empty SQL string is passed, so the export class decides what to read for project
        ' types; projects below do the same.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, _
            strSQl, TranPgr, False, 1L, "") = False Then
            GoTo errProc
        End If
        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranProjectType = True
errProc:
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSQl As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, _
            strSQl, TranPgr, False, 1L, "") = False Then
            GoTo errProc
        End If
        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranProject = True
errProc:
    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSQl As String = ""
        OnTranAccount = False

        ' The debit direction ('借') maps to 1 and any other direction maps to -1; the fifth column
        ' is a constant 0.
        strSQl = "SELECT F_bm"
        strSQl = strSQl & ",F_mc"
        strSQl = strSQl & ",F_Kmlx"
        strSQl = strSQl & ",iif(F_FX='借',1,-1)"
        strSQl = strSQl & ",0"
        strSQl = strSQl & " FROM T_Pub_ZwKm"
        strSQl = strSQl & " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
            strSQl, TranPgr, False, 1L, "") = False Then
            GoTo errProc
        End If

        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranAccount = True
errProc:
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim strSQl As String = ""
        OnTranGLBal = False

        ' Balances come either from T_Balance, for the year and period range, or from period-'00'
        ' voucher rows. With debit 500, credit 200 and a debit-side account, the opening balance
        ' is 300; otherwise it is -300.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            strSQl = "SELECT b.cSubCode"
            strSQl = strSQl & ",b.cPeriod"
            strSQl = strSQl & ",(b.msbegbalj-b.msbegbald)*iif(s.cjdorien='借',1 ,-1 )"
            strSQl = strSQl & ",0"
            strSQl = strSQl & ",b.mSCurOccJ"
            strSQl = strSQl & ",b.mSCurOccD"
            strSQl = strSQl & ",b.msEndBalJ"
            strSQl = strSQl & ",b.msEndBalD"
            strSQl = strSQl & " from T_Balance b "
            strSQl = strSQl & " left join tc_SubCode s on b.cSubCode=s.cSubCode"
            strSQl = strSQl & " Where b.cAcctYear= " & CurYear
            strSQl = strSQl & " and b.cPeriod BETWEEN " & BegPeriod & " AND " & EndPeriod
            strSQl = strSQl & " ORDER by 1,2"
        Else
            strSQl = "SELECT F_kmbm "
            ' For opening rows, the debit amount is taken when the direction is debit; otherwise
            ' the credit amount is taken.
            strSQl = strSQl & ",iif(F_FX='借',F_Jfje,F_Dfje)"
            strSQl = strSQl & ",F_Sl"
            strSQl = strSQl & " FROM T_ZW_Pz"
            strSQl = strSQl & " where F_Qj = '00'"
            strSQl = strSQl & " order by 1,2"
        End If


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
            strSQl, TranPgr, False, iMaxProjectCount, "") = False Then
            GoTo errProc
        End If

        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranGLBal = True
errProc:
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQl As String = ""
        OnTranGLVoucher = False

        strSQl = "SELECT F_Xh"
        strSQl = strSQl & ",F_Date"
        strSQl = strSQl & ",F_Qj"
        strSQl = strSQl & ",F_Zi"
        strSQl = strSQl & ",F_Hao"
        strSQl = strSQl & ",F_Fjs"
        strSQl = strSQl & ",F_kmbm"
        strSQl = strSQl & ",F_Zy"
        strSQl = strSQl & ",F_Jfje"
        strSQl = strSQl & ",F_Dfje"
        ' Quantity goes to the debit or credit column according to the row's direction, and the
        ' other column gets 0.
        strSQl = strSQl & ",iif(F_Fx='借',F_Sl,0)"
        strSQl = strSQl & ",iif(F_Fx='贷',F_Sl,0)"
        strSQl = strSQl & ",F_Zy"
        strSQl = strSQl & " from T_ZW_Pz "
        ' Periods are padded to two digits, so 1 to 3 becomes '01' to '03'; this makes the text
        ' BETWEEN match the stored codes.
        strSQl = strSQl & " where F_Qj between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "'"
        strSQl = strSQl & " and F_Qj <>'00'"
        ' Rows are ordered by period, voucher type, voucher number, account and date.
        strSQl = strSQl & " order by 3,4,5,7,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
            strSQl, TranPgr, False, iMaxProjectCount, "") = False Then
            GoTo errProc
        End If

        If TranPgr.Stoped Then
            GoTo errProc
        End If
        TranPgr.AddStep()
        OnTranGLVoucher = True
errProc:
    End Function
    ''' <summary>
    ''' Reloads the shared selections and derives the period count, e.g. periods 1 to 12 give 12. A
    ''' failed definition file exits at once with False. Each table step runs only if
    ''' CheckExportFile lists it; AndAlso skips unselected steps. Any runtime error is logged to the
    ''' export path, and False is returned.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrorProc1
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        lPeriodCount = EndPeriod - BegPeriod + 1

        TranPgr.SetTipText("正在创建主文件...")
        '创建定义文件
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            GoTo CloseDB
        End If

        ' One progress step for the definition file.
        TranPgr.AddStep()

        ' The table steps run only when financial info is among the selected export info.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso OnTranPeriod() = False Then
                GoTo ErrorProc
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso OnTranProjectType() = False Then
                GoTo ErrorProc
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso OnTranProject() = False Then
                GoTo ErrorProc
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso OnTranAccount() = False Then
                GoTo ErrorProc
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso OnTranGLBal() = False Then
                GoTo ErrorProc
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso OnTranGLVoucher() = False Then
                GoTo ErrorProc
            End If
        End If

        mExportClass.OnExportOK()
        Return True
ErrorProc:
        ' Reached after a failed or cancelled step. The export is closed and False is
        ' returned.
        mExportClass.OnExportOK()
        Return False
CloseDB:
        Exit Function
ErrorProc1:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function



    ''' <summary>
    ''' Tells whether the numeric value of the given export type is in the selected export-file
    ''' list.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
