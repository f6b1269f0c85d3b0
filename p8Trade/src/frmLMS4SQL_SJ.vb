' Exports financial data (accounting periods, auxiliary item types and items, the chart of
' accounts, ledger balances and vouchers) from SQL Server accounting databases into export files.
' Loading the tree scans the server for databases that hold SYSTEM_REPORTS and joins their
' account-set rows into one table. Selecting a node rebuilds the connection string for that node's
' database and fills the year and period lists. Starting an export runs WorkProc on an AsyncHelper
' worker, which walks the tree and, for each checked account-set leaf, sets the shared vAcct,
' mDBName and m_sConn before starting the base batch. OnMyTranProc first resolves the table names
' through GetSQLValues, then runs each selected export phase in a fixed order, and every phase
' advances the shared progress helper pAvi.
Imports system.IO
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsFormExpand
Imports SysProg
Imports CommLib.DBExpand

Imports p8Form
Imports p8Form.ProgStepManage

Public Class frmLMS4SQL_SJ
    Inherits p8Form.frmP8Form
    Private mFormInfo As New clsForm
    '当前帐套
    Private vAcct As DataRow
    Private m_sFile As String
    ''' <summary>
    ''' A new helper is created by each OnTranProc call; every export phase reads its Stoped flag
    ''' and advances its step count.
    ''' </summary>
    Private pAvi As AsyncHelper
    Private CurYear, BegPeriod, EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private m_DataBaseType As eDataBaseType
    Private m_sConn As String
    Private iMaxProjectCount As Integer
    Private m_AccgID As String
    Private mDBName As String
    'Arraylist 实行 FIFO 列队 数组实行 Stack 堆栈 先进后出
    Private sPZTable As String(), sZzTable As String(), sPZType
    ''' <summary>
    ''' sZzT holds the resolved ledger table, sPzT the voucher table being exported, and str is
    ''' scratch text taken after the descriptor marker.
    ''' </summary>
    Private str, sZzT, sPzT As String
    Private IsAppend As Boolean
    ''' <summary>
    ''' Takes a snapshot of the shared year, period range and export selection; OnMyTranProc reads
    ''' them again at export time, so later changes in the dialog take effect.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is called once with Nothing and again with the filled settings, which limit this
    ''' form to database collection, the financial export category and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Adds no search results; an error jumps to the label, and the function then returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo QuitP8
        Dim vArr As New ArrayList
        Return vArr
QuitP8:

    End Function

    ''' <summary>
    ''' Neither branch does anything, so the function returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean

        If StartPara = "" Then

        Else

        End If
    End Function

    ''' <summary>
    ''' Prepares one checked account-set leaf for export. It sets the account row, the database name
    ''' and the company name (the text after '|' in the node label, or else the whole label). It
    ''' then builds a connection string from either the server combo or the IP, instance and port
    ''' fields.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = DirectCast(e.Tag, DataRow)
        mDBName = CStr(vAcct(4))
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        Dim str As String
        str = cobServer.Text

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                         mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")

        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' This runs only after the connection and account row above are set, because the batch
        ' works from the form's current state.
        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' Validates the input, locks the controls, builds a fresh progress helper sized by GetStep and
    ''' starts WorkProc in the background; CompleteProc unlocks the controls when the worker ends.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() = True Then
            Exit Function
        End If
        Me.EnableTranStatus(False)
        pAvi = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler pAvi.DoWork, AddressOf WorkProc
        AddHandler pAvi.RunWorkerCompleted, AddressOf CompleteProc
        pAvi.SetProgressStep(GetStep(Me), 0)
        ' Storing the helper in mFormInfo lets shared export code report into the same progress
        ' display.
        mFormInfo.TranPgr = pAvi
        pAvi.RunWorkerAsync()

    End Function
    ''' <summary>
    ''' An exception becomes a message string in e.Result, which CompleteProc treats as a failure;
    ''' the progress window is disposed whether or not the walk succeeds.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(Me.TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            pAvi.DisposeProgress()

        End Try

    End Sub

    ''' <summary>
    ''' A non-null result means WorkProc caught an error, so the message is shown and OnTranBatchOK
    ''' is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Depth-first walk: a checked leaf whose Tag is a DataRow is an account set and is exported,
    ''' and every other node is searched for such leaves below it.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim bol As Boolean
        For Each t As TreeNode In e.Nodes
            If t.Checked AndAlso t.Nodes.Count = 0 AndAlso t.Tag.GetType Is GetType(DataRow) Then
                bol = True
                iniTranPar(t)
            Else
                GetNode(t)
            End If
        Next
        Return bol
    End Function
    ''' <summary>
    ''' Clears the tree through the base, loads the account-set table using the current server
    ''' settings, fills the tree with it and selects the first account set.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo QuitP8
        MyBase.OnLoadTree(Nothing)
        Me.m_DataBaseType = mFormInfo.eDataBaseType
        Dim tmp As DataTable = Nothing
        tmp = OnLoadAcctMore()
        MyBase.OnLoadTree(tmp)
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
QuitP8:     MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' This runs on each selection, so mDBName, m_AccgID and m_sConn describe the node loaded most
    ''' recently.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo QuitP8
        MyBase.OnLoadTreeItem(Nothing) '是否展开加括号
        vAcct = DirectCast(IIf(IsNothing(e.Tag), "", e.Tag), DataRow)
        e.Nodes.Clear()
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        mDBName = xFormat(vAcct(4))
        m_AccgID = xFormat(vAcct(3))

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                         mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
QuitP8:     MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Connects without a database name, asks xSQL_FindDB for the databases that hold
    ''' SYSTEM_REPORTS, and builds one UNION ALL query that reads each database's A9=10 rows. For
    ''' example, databases D1 and D2 give "select ... 'D1' from D1.dbo.SYSTEM_REPORTS where A9=10
    ''' union all select ... 'D2' from D2.dbo.SYSTEM_REPORTS where A9=10 order by 1".
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo QuitP8
        Dim arr As New ArrayList
        Dim tabNext As New DataTable
        Dim sSQL As String = ""
        Dim i As Integer
        Dim TableAcct As DataTable

        TableAcct = tabNext
        If bolConWithServer Then
            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                            "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        arr = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "SYSTEM_REPORTS", 0)
        ' When no database matches, the user is warned and the empty table is returned, so the
        ' tree stays empty.
        If DirectCast(arr(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Return TableAcct
        End If
        For i = 0 To DirectCast(arr(0), DataTable).Rows.Count - 1
            If i <> 0 Then
                sSQL += vbCrLf + " union all " + vbCrLf
            End If
            sSQL += " select a1,a14,B2,b3"
            ' The database name literal becomes column 4, which OnLoadTreeItem and iniTranPar read
            ' as mDBName.
            sSQL = sSQL & ", '" & DirectCast(arr(0), DataTable).Rows(i)(0) & "'"
            sSQL = sSQL & " from " & DirectCast(arr(0), DataTable).Rows(i)(0) & ".dbo.SYSTEM_REPORTS"
            sSQL += " where A9=10"
        Next
        If sSQL <> "" Then
            ' A single ORDER BY at the end sorts the whole union by a1.
            sSQL += " order by 1"
        End If
        mFormInfo.MyP8Client.CommandText = sSQL
        tabNext = mFormInfo.MyP8Client.GetDataTable
        ' A missing or empty result falls through to the empty table.
        If Not IsNothing(tabNext) Then
            If tabNext.Rows.Count Then
                Return tabNext
            End If
        End If
        If 1 Then Return TableAcct
QuitP8:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return TableAcct
    End Function

    ''' <summary>
    ''' Ignores its arguments and offers the years from twenty before to five after the current
    ''' year.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        iStartYear = Year(Today()) - 20
        iEndYear = Year(Today()) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' Offers periods 1 to 12 whatever the argument holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim arr As New ArrayList
        MyBase.OnLoadPeriod(Nothing)
        For k As Integer = 0 To 11
            arr.Add(k + 1)
        Next
        MyBase.OnLoadPeriod(arr)
    End Function

    '导出会计期间, 这是一个独立的流程
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports twelve accounting periods of CurYear. A failure or a user stop returns False,
        ' which ends OnMyTranProc.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.Stoped Then Exit Function
        pAvi.AddStep()
        Return True
    End Function


    '导出核算项目类别
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        ' An empty query is passed, so the export class decides what is read.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.Stoped Then Exit Function
        pAvi.AddStep()
        Return True
    End Function

    '导出核算项目
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.Stoped Then Exit Function
        pAvi.AddStep()
        Return True
    End Function
    '导出会计科目
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        iMaxProjectCount = 0
        ' The columns are code, name, the first code digit as the class, direction (1 when A18 is
        ' '借', otherwise -1), a constant 0, the parent code, level B21-1 and b20.
        sSql = "SELECT distinct A1"
        sSql += ",A11"
        sSql += ",LEFT(A1,1)"
        sSql += ",case when A18='借' then 1   else -1 end"
        sSql += ",0"
        ' The parent is the greatest shorter code that is a prefix of this one, which is the
        ' nearest ancestor. For 10010101, with 1001 and 100101 present, MAX picks 100101. Rows
        ' with B21=2 get an empty parent.
        sSql += ",case when B21=2 then '' else (SELECT MAX(b.A1)"
        sSql += " from " + sZzT + " b"
        sSql += " where a.A1 like b.A1 +'%' AND len(b.A1) < len(a.A1)) end AS parent  "
        sSql += ",B21-1"
        sSql += ",b20"
        sSql += " FROM " & sZzT & " a"
        ' Only rows for the selected year, with codes longer than one character and with a
        ' non-empty name, are exported.
        sSql += " where A2=" & CurYear & " And Len(A1) > 1"
        sSql += " and A11<>'' "
        sSql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.Stoped Then Exit Function
        pAvi.AddStep()
        Return True
    End Function

    '导出余额
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        Dim i As Integer
        ' When OnIsZZGLBal holds, each period from BegPeriod to EndPeriod is exported with an
        ' empty query. The first period writes a new file and later ones append (i > BegPeriod),
        ' and only one progress step is added for the whole loop.
        If OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                sSql = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                       sSql, pAvi, (i > BegPeriod), 1, "") Then
                    Exit Function
                End If
            Next i
            If pAvi.Stoped Then Exit Function
            pAvi.AddStep()
        Else
            ' Otherwise the balances come from each account's BegPeriod row in the ledger table:
            ' the code, A43 and A44.
            sSql = "SELECT  A1"
            sSql += ",A43"
            sSql += ",A44"
            sSql += " FROM " & sZzT
            sSql += " where A2=" & CurYear & " And A3=" & BegPeriod & " And Len(A1) > 1"
            sSql += " Order By 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.Stoped Then Exit Function
            pAvi.AddStep()
        End If
        Return True
    End Function
    '导出凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        Dim i As Integer, ii As Integer
        For i = 0 To UBound(sPZTable)        '凭证文件太多 ,还是挨个表导
            ' Only descriptors whose type label ends in '凭证' are exported.
            If sPZTable(i) <> "" And sPZType(1, i) Like "*凭证" Then
                sPzT = Replace(sPZTable(i), "_l1", "_" & vAcct(0)) & _
                       "_" & CurYear
                For ii = BegPeriod To EndPeriod
                    ' The table name replaces '_l1' with '_' plus account-set column 0, then adds
                    ' the year and a two-digit period; period 3, for example, gives the suffix
                    ' '_<CurYear>_03'.
                    sPzT = Replace(sPZTable(i), "_l1", "_" & vAcct(0)) & _
                    "_" & CurYear & "_" & ii.ToString("00")
                    ' A period whose table is missing or cannot be read is skipped without a
                    ' message.
                    If Not OnIsExistTable(m_sConn, sPzT) Then
                    Else
                        ' The first column is an empty string and the type label is written as a
                        ' literal column; rows are sorted by month, type label, A5 and then A1.
                        sSql = "SELECT ''"
                        sSql += ",convert ( varchar(10),A2,23)"
                        sSql += ",MONTH (a2)"
                        sSql += ",'" & sPZType(1, i) & "'"
                        sSql += ",A5"
                        sSql += ",A34"
                        sSql += ",A11"
                        sSql += ",a29"
                        sSql += ",A14"
                        sSql += ",A15"
                        sSql += ",A24"
                        sSql += ",A25"
                        sSql += ",A38"
                        sSql += ",A1"

                        sSql += " FROM " + sPzT
                        sSql += " order by 3,4,5,A1"
                        ' Each table is appended (True) to the voucher file and adds one progress
                        ' step.
                        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, True, iMaxProjectCount, "") Then
                            Exit Function
                        End If
                        If pAvi.Stoped Then Exit Function
                        pAvi.AddStep()
                    End If
                Next
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the year, period range, export path and selection again from the globals and resolves
    ''' the ledger and voucher tables. It stops if the ledger table cannot be read, then writes the
    ''' definition file covering EndPeriod-BegPeriod+1 periods.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo QuitP8
        Dim isOk As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        If GetSQLValues(m_sConn) = False Then Exit Function
        If Me.OnIsExistTable(m_sConn, sZzT) = False Then Exit Function
        pAvi.SetTipText("正在创建主文件...")

        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
             EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then Exit Function
        If pAvi.Stoped Then Exit Function
        pAvi.AddStep()
        ' Each phase runs only if its file type was chosen, and the first phase that fails ends
        ' the run with False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        Return True
' A runtime error is logged to the export path and the function returns the default False.
QuitP8:     xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function

    End Function
    ''' <summary>
    ''' Reports whether the given export file type is among those chosen for this run.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function GetSQLValues(ByVal sConn As String) As Boolean
        On Error GoTo QuitP8
        Dim p8conntion As New P8Client(m_DataBaseType)
        Dim sSql As String
        Dim i As Integer
        Dim tmpTable As New DataTable
        GetSQLValues = False
        ' Looks up the account set's settings row whose key is CurYear followed by 'VOUCHER' and
        ' the report's B2 value; its A2 holds the table descriptors for that year.
        sSql = "select b.A2 from SYSTEM_REPORTS a "
        sSql += " left join  SYSTEM_SETTINGS b on  b.A1 =  '" & CurYear & "VOUCHER' + cast (a.b2 as nvarchar(50))"
        sSql += " where a.A9=10 " & " and B3= '" & xFormat(vAcct(3)) & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tmpTable = mFormInfo.MyP8Client.GetDataTable
        If tmpTable.Rows.Count > 0 Then
            ' An empty descriptor list means the chosen year has no data, so the user is told and
            ' False is returned.
            If IsDBNull(tmpTable.Rows(0)(0)) OrElse tmpTable.Rows(0)(0) = "" Then
                MsgBox("没有该年度数据,请选择正确的年度！", MsgBoxStyle.Information)
                Exit Function
            End If
            ' Descriptors are separated by a long run of spaces. The last one stands as the ledger
            ' table until a labelled match is found below.
            sPZTable = Split(tmpTable.Rows(0)(0), "                             ")
        End If
        sZzT = sPZTable(UBound(sPZTable))

        ReDim sPZType(1, UBound(sPZTable))
        For i = 0 To UBound(sPZTable)
            ' A descriptor containing '@%m' is cut after that marker and split on '-'. The first
            ' segment, with dots turned into underscores and 'R_' in front, becomes the base name;
            ' the second goes to sPZType(0, i), and the third, up to its first space, is the type
            ' label. For example, 'A.B-x-Y z' gives 'R_A_B', 'x' and 'Y'.
            If UBound(Split(sPZTable(i), "@%m")) > 0 Then
                str = Split(sPZTable(i), "@%m")(1)
                If sPZTable(i) <> "" Then
                    sPZTable(i) = "R_" + Replace(Split(str, "-")(0), ".", "_")
                    sPZType(0, i) = Split(str, "-")(1)
                    sPZType(1, i) = Split(Split(str, "-")(2), " ")(0)
                End If
            Else
                ' Descriptors without the marker are blanked so the later loops skip them.
                sPZTable(i) = ""
                sPZType(0, i) = ""
                sPZType(1, i) = ""
            End If
        Next
        ' The first descriptor labelled '账簿' sets the ledger table, with '_l1' swapped for the
        ' account-set suffix and the year appended. If there is none, sZzT keeps the raw last
        ' descriptor.
        For i = 0 To UBound(sPZTable)
            If sPZType(1, i) = "账簿" Then
                sZzT = Replace(sPZTable(i), "_l1", "_" & vAcct(0)) & _
                    "_" & CurYear
                Exit For
            End If
        Next
        Return True
QuitP8:     Exit Function
    End Function

    ''' <summary>
    ''' Probes a table by reading one row over a separate connection. An empty string from Exec
    ''' counts as the table existing; any other return or a runtime error gives False.
    ''' </summary>
    Public Function OnIsExistTable(ByVal sConn As String, ByVal sTable As String) As Boolean
        On Error GoTo QuitP8
        Dim p8conntion As New P8Client(m_DataBaseType)
        Dim sSql As String
        OnIsExistTable = False
        sSql = "SELECT Top 1 *"
        sSql += " FROM " & sTable
        p8conntion.ConnectionString = sConn
        p8conntion.CommandText = sSql
        Return IIf(p8conntion.Exec = "", True, False)
QuitP8:     Exit Function
    End Function 'IsExistTable

End Class
