' Exports accounting data kept in FoxPro .dbf tables to the export files of the p8Form framework.
' OnLoadTree reads the account list from a chosen yxcwuser.dbf into tree nodes whose Tag is a
' DataRow of AcctNo, AcctName and DBName. Selecting a node stores that row in vAcct and fills the
' year range from the folder names under DBName. OnTranProc sets vAcct and a connection to
' DBName\year\zw for each checked node before calling OnTranBatch. OnMyTranProc rebuilds that
' connection from vAcct, writes the define file and then runs each selected export in a fixed
' order, stopping at the first failure or when the progress bar is stopped.
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand

Public Class frmYXDBF

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client holds the connection and
    ''' command used by every query in this class.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Account row taken from the selected or checked tree node: item 0 is the account number, item
    ''' 1 its name, and item 2 the folder that holds its year folders.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in OnTranProc; every export step checks xStoped on it and advances it
    ''' with xAddStep.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' Copies taken when the form is built; OnMyTranProc refreshes them before exporting, and the
    ''' SQL month filters and the zw folder path are built from them.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree; OnLoadAcctFile and the export connections build their
    ''' connection strings from it.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Passed as the count argument of the account, single-query balance and voucher exports;
    ''' OnTranProjectType resets it to zero.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Declares a FoxPro local-file source that exports financial data. The account list comes from
    ''' a picked yxcwuser.dbf, while data files are picked by path. The base is called first with
    ''' Nothing and then with the filled settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "yxcwuser.dbf"
        mFormInfo.AcctFileCaption = "请选择账套文件(yxcwuser.dbf)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "请选择账套文件(*.dbf)"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Exits straight away, so it returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHand
        Exit Function
ErrHand:
        Return Nothing
    End Function

    ''' <summary>
    ''' Exits straight away, so it returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHand
        Exit Function
ErrHand:
        Return False
    End Function

    ''' <summary>
    ''' Builds the account table from the chosen yxcwuser.dbf. A missing file yields an empty table
    ''' after a message. A failing query goes to the handler, which shows the error and leaves the
    ''' result as Nothing; OnLoadTree checks for that.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim AcctDataTable As New DataTable
        Dim sDataPath As String
        On Error GoTo ErrHand

        AcctDataTable.TableName = "AcctData"

        AcctDataTable.Columns.Add("AcctNo")
        AcctDataTable.Columns.Add("AcctName")
        AcctDataTable.Columns.Add("DBName")

        If System.IO.File.Exists(sFile) = False Then
            CommLib.ModPub.MsgBox("账套文件不存在: " & sFile, MsgBoxStyle.Critical, "")
            Return AcctDataTable
        End If

        ' Folder of the account file, with its trailing backslash; the connection opens this
        ' folder as the FoxPro data path.
        sDataPath = xGetParentPath(sFile)

        Dim CURCONNECTTION As String
        CURCONNECTTION = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDataPath, "", "", "", "", "", "", "", "")

        Dim sSQL As String
        ' XH becomes the account number and DW its name.
        sSQL = "SELECT XH,DW FROM yxcwuser ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = CURCONNECTTION
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim ltypeDatatable As DataTable
        ltypeDatatable = mFormInfo.MyP8Client.GetDataTable()

        Dim ltCount As Integer
        ltCount = ltypeDatatable.Rows.Count

        If ltCount = 0 Then
            CommLib.ModPub.MsgBox("无账套信息", MsgBoxStyle.OkOnly, "")
        Else
            Dim ltRow As DataRow
            Dim n As Integer = 0
            For n = 0 To ltCount - 1
                ltRow = AcctDataTable.NewRow
                ltRow("AcctNo") = ltypeDatatable.Rows(n).Item(0)
                ltRow("AcctName") = ltypeDatatable.Rows(n).Item(1)
                ' Example: the file C:\a\sys\yxcwuser.dbf gives sDataPath C:\a\sys\ and its parent
                ' C:\a\, so XH 001 gives the folder C:\a\yx001.
                ltRow("DBName") = xGetParentPath(sDataPath) & "yx" & ltypeDatatable.Rows(n).Item(0)
                AcctDataTable.Rows.Add(ltRow)
            Next
        End If

        Return AcctDataTable

ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the subfolders of sFile whose names start with yx as accounts. Each one uses its
    ''' folder name as both number and name and points at the full folder path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim AcctDataTable As New DataTable
        Dim sYearPaths As String
        On Error GoTo ErrHand

        AcctDataTable.TableName = "AcctData"

        AcctDataTable.Columns.Add("AcctNo")
        AcctDataTable.Columns.Add("AcctName")
        AcctDataTable.Columns.Add("DBName")

        If System.IO.Directory.Exists(sFile) = False Then
            CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
            Return Nothing
        End If


        sYearPaths = Dir(sFile & "\yx" & "*", FileAttribute.Directory)

        Dim n As Integer = 0
        Do While sYearPaths <> ""
            ' Names containing a dot are skipped, which also drops the . and .. entries.
            If InStr(1, sYearPaths, ".") > 0 Then
                sYearPaths = Dir()
                Continue Do
            End If
            Dim NewRow As DataRow = AcctDataTable.NewRow
            NewRow("AcctNo") = sYearPaths
            NewRow("AcctName") = sYearPaths
            NewRow("DBName") = sFile & "\" & sYearPaths
            AcctDataTable.Rows.Add(NewRow)

            sYearPaths = Dir()
        Loop


        Return AcctDataTable
ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Fills the year range from the folder names under the selected account's folder. The export
    ''' later connects to DBName\year\zw, so these names are read as years.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo ErrHand
        MyBase.OnLoadYear(0, 0)

        Dim sDataPath As String
        sDataPath = vAcct.Item(2)


        Dim sYearPaths As String
        Dim al As New ArrayList

        sYearPaths = Dir(sDataPath & "\" & "*", FileAttribute.Directory)

        Do While sYearPaths <> ""
            If sYearPaths = "." Or sYearPaths = ".." Then
                sYearPaths = Dir()
                Continue Do
            End If

            al.Add(Trim(sYearPaths))

            sYearPaths = Dir()
        Loop

        ' The sort is by string, which orders four-digit year names correctly; the first and last
        ' become the start and end years. An empty list makes al(0) raise an error, which goes to
        ' the handler.
        al.Sort()
        MyBase.OnLoadYear(al(0), al(al.Count - 1))

        Exit Function
ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function


    ''' <summary>
    ''' Offers the twelve months whatever the argument holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        On Error GoTo ErrHand
        MyBase.OnLoadPeriod(Nothing)


        Dim arr As New ArrayList
        Dim i As Integer
        For i = 1 To 12
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)

        Exit Function
ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per account, labelled with its name and tagged with its
    ''' account row, then selects the first account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHand

        Dim i As Integer
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim TvNode, NewNode As TreeNode

        TVItems.Nodes.Clear()

        Dim AcctDataTable As DataTable = OnLoadAcctFile(sFile)
        If IsNothing(AcctDataTable) Then Exit Sub

        For i = 0 To AcctDataTable.Rows.Count - 1
            NewNode = TVItems.Nodes.Add(AcctDataTable.Rows(i)(1))
            NewNode.Tag = AcctDataTable.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrHand

        ' Only account rows load the year and period lists; vAcct is replaced first because
        ' OnLoadYear reads the folder from it.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct.Item(1)

        End If
        Exit Sub
ErrHand:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs the export once per checked account node, then calls OnTranBatchOK after all nodes.
    ''' When the input check fails, it returns before any progress bar is made.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim clsProStep As New p8Form.clsProStep(Me)
        ' The total step count comes from clsProStep.
        pAvi.xSetProgressStep(clsProStep.OnGetSetp, 0)

        Dim i As Integer

        For i = 0 To TVItems.Nodes.Count - 1

            If TVItems.Nodes(i).Checked Then

                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)

                sCompanyName = vAcct.Item(1)
                mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct.Item(2) & "\" & CurYear & "\zw", "", "", "", "", "", "", "", "")

                OnTranBatch()
            End If
        Next

        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Refreshes the year, periods, export path and export kinds from the shared values, then
    ''' reconnects to the zw folder of vAcct for that year. Any step that fails or finds the
    ''' progress bar stopped makes it return False and skips the remaining steps; only a full run
    ''' calls OnExportOK and returns True.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bOK As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bOK = False

        pAvi.xSetTipText("正在创建主文件...")

        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct.Item(2) & "\" & CurYear & "\zw", "", "", "", "", "", "", "", "")

        ' The period count is inclusive: periods 3 to 5 give 5 - 3 + 1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If


        pAvi.xAddStep()


        ' Runs in this order: periods, project types, projects, accounts, balances, vouchers.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then '财务核算数据

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then '年度期间
                If Not OnTranPeriod() Then Exit Function
            End If


            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then '核算项目分类
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then '核算项目表
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then '会计科目表
                If Not OnTranAccount() Then Exit Function
            End If


            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then '科目余额表
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then '会计凭证表
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()

        bOK = True
        Return bOK
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim bOK As Boolean = False

        ' Always exports twelve monthly periods of CurYear, whatever period range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        bOK = True
        Return bOK

    End Function

    ''' <summary>
    ''' Writes the project-type file through xExportZeroFile without querying the data. It also
    ''' resets iMaxProjectCount to 0 for the later exports.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim bOK As Boolean = False
        iMaxProjectCount = 0
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        bOK = True
        Return bOK

    End Function

    Private Function OnTranProject() As Boolean
        Dim bOK As Boolean = False
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        bOK = True
        Return bOK

    End Function

    Private Function OnTranAccount() As Boolean
        Dim bOK As Boolean = False

        Dim sSQL As String

        ' Columns are the code, the name, the code's first character, a direction and 0. The
        ' direction is 1 when the opening balance NCS is zero or positive and -1 when it is
        ' negative, so NCS 0 gives direction 1.
        sSQL = "select KMA,KMM,left(KMA,1),iif(NCS>=0,1,-1),0 from KM12 order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True

        Return bOK
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim bOK As Boolean = False
        Dim sSQL As String = ""

        ' OnIsZZGLBal picks one of two layouts. The first gives one opening-balance row per
        ' account for BegPeriod. The second gives one row per account for each period, with its
        ' opening balance, debit and credit.
        If Not CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Multiplying by the sign of NCS gives its absolute value, which pairs with the
            ' direction column of the account export: NCS = -150 exports as 150 with direction -1.
            ' The voucher lines of the months before BegPeriod are added to NCS first.
            sSQL = "select KM12.KMA,(KM12.NCS+sum(iif(MONTH(MXZ_0.RQ)<" & BegPeriod & ",MXZ_0.JJ-MXZ_0.DD,0)))*iif(KM12.NCS>=0,1,-1),0" & _
                " from KM12 left join MXZ_0 on MXZ_0.KMA=KM12.KMA and MXZ_0.PZHM is not null group by KM12.KMA,KM12.NCS order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        Else
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                ' Period i opens with the year's NCS and the voucher lines of the months before it, in
                ' the account's direction as above; its debit and credit are the lines of its month.
                sSQL = "select KM12.KMA," & i & ",(KM12.NCS+sum(iif(MONTH(MXZ_0.RQ)<" & i & ",MXZ_0.JJ-MXZ_0.DD,0)))*iif(KM12.NCS>=0,1,-1),0," & _
                    "sum(iif(MONTH(MXZ_0.RQ)=" & i & ",MXZ_0.JJ,0)),sum(iif(MONTH(MXZ_0.RQ)=" & i & ",MXZ_0.DD,0)),0,0" & _
                    " from KM12 left join MXZ_0 on MXZ_0.KMA=KM12.KMA and MXZ_0.PZHM is not null group by KM12.KMA,KM12.NCS order by 1"

                ' The flag is False for the first period only, and the count argument is 1 rather
                ' than iMaxProjectCount. With BegPeriod 3 and EndPeriod 5, three queries run, for
                ' months 3, 4 and 5.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function

                If pAvi.xStoped Then Exit Function

            Next
            ' Adds one progress step for the whole loop, matching the single step of the other
            ' branch.
            pAvi.xAddStep()
        End If

        bOK = True
        Return bOK

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim bOK As Boolean

        Dim sSQL As String

        ' Takes only lines that have a voucher number and fall in months BegPeriod to EndPeriod.
        ' The month serves as the period and every voucher gets the same type text. Rows are
        ' ordered by period, type and number, which keeps the lines of one voucher together.
        sSQL = "select null,RQ,MONTH(RQ),'记账凭证',PZHM,0,KMA,ZY,JJ,DD,0,0,'' from MXZ_0 where PZHM is not null and MONTH(RQ) between " & BegPeriod & " and " & EndPeriod & " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        bOK = True
        Return bOK

    End Function

    ''' <summary>
    ''' True when this file type is in the list of export file types held by mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Returns the text up to and including the last backslash; a path ending in a backslash drops
    ''' it first and returns its parent. C:\a\sys\f.dbf gives C:\a\sys\, and C:\a\sys\ gives C:\a\.
    ''' A path with no backslash gives an empty string.
    ''' </summary>
    Private Function xGetParentPath(ByVal sFile As String) As String

        Dim iPos As Integer
        iPos = InStrRev(sFile, "\")

        If iPos = Len(sFile) Then
            sFile = Mid(sFile, 1, iPos - 1)
            Dim ipos2 As Integer
            ipos2 = InStrRev(sFile, "\")
            Return Mid(sFile, 1, ipos2)

        End If
        Return Mid(sFile, 1, iPos)

    End Function


End Class
