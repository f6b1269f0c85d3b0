' Exports financial data from SQL Server ledger databases into export files. OnLoadTree lists
' every database that OnLoadDB finds and the account rows inside each one. Each export then walks
' the checked account leaves on a background worker. For each account, iniTranPar sets the shared
' fields (mDBName, m_PK_Acct, m_sConn, vAcct) before the base batch runs. OnMyTranProc then writes
' the define file and each selected export in a fixed order. The order matters because
' OnTranProjectType fills vProj and iMaxProjectCount, and the account, balance and voucher queries
' read them to size their project columns.
Imports SysProg
Imports CommLib
Imports p8Form

Public Class frmV9ERP

    Private mFormInfo As New clsForm
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Account code taken from column 0 of vAcct. Every export query filters on it through its dwbm
    ''' condition.
    ''' </summary>
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Row tagged on the account node that is being loaded or exported. Column 0 is the code and
    ''' column 2 is the name.
    ''' </summary>
    Private vAcct As DataRow
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' Only ever reset to Nothing in OnMyTranProc.
    ''' </summary>
    Private m_dbArr() As ArrayList = Nothing
    ''' <summary>
    ''' Copied from the base year and period values at the start of OnMyTranProc, so every query in
    ''' one run uses the same range.
    ''' </summary>
    Private CurYear As Int32
    Private BegPeriod As Int32
    Private EndPeriod As Int32
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project-category slots. After OnTranProjectType it is the category count, but
    ''' never less than 3, and it sets how many project columns the account, balance and voucher
    ''' exports carry.
    ''' </summary>
    Private iMaxProjectCount As Int32
    ''' <summary>
    ''' i is a shared loop counter used by several export methods. iAcctCount is filled by
    ''' OnGetAcctCount and must be reset to zero before each count.
    ''' </summary>
    Private i, iAcctCount As Integer
    ''' <summary>
    ''' Two-row array filled by OnTranProjectType. Row 0 holds category codes (padded with "" up to
    ''' three slots) and row 1 holds the matching FJFA values.
    ''' </summary>
    Private vProj As Object

    Private strBaseCurrency As String = ""

    ''' <summary>
    ''' Calls the base with Nothing first, then again with mFormInfo once it is set up for SQL
    ''' Server database collection with financial export info only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Int32() {DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Int32() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Auto search is never used, and the manual search returns an empty list. Databases and
    ''' accounts come from OnLoadTree instead.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList()
    End Function

    ''' <summary>
    ''' Counts the six financial export types that are both requested and selected in
    ''' mclsExportFileType. It returns 0 when financial export is not requested. Example: with Fin
    ''' requested and only period, account and voucher selected, 6 - 3 = 3.
    ''' </summary>
    Private Function xGetStepValues() As Int32
        Dim iSteps As Int32
        Dim arrList As New ArrayList()

        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            arrList.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
            arrList.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
            arrList.Add(Val(clsExportTran.eExportFileType.iExportProject))
            arrList.Add(Val(clsExportTran.eExportFileType.iExportAccount))
            arrList.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
            arrList.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
        End If

        iSteps = arrList.Count
        For i As Int32 = 0 To arrList.Count - 1
            If mclsExportFileType.mArrExportFileType.Contains(Val(arrList(i))) = False Then
                iSteps = iSteps - 1
            End If
        Next

        Return iSteps
    End Function

    ''' <summary>
    ''' Walks the tree recursively and adds one to iAcctCount for each checked leaf whose Tag is a
    ''' DataRow, which is an account node. The count builds up in the field rather than being
    ''' returned, so the caller must zero iAcctCount first.
    ''' </summary>
    Private Function OnGetAcctCount(ByVal e) As Boolean
        Dim vNode As TreeNode
        Dim bIsTagTable As Boolean

        For Each vNode In e.Nodes
            bIsTagTable = (vNode.Checked) AndAlso (vNode.Nodes.Count = 0) AndAlso (vNode.Tag.GetType Is GetType(DataRow))

            If bIsTagTable = True Then
                iAcctCount = iAcctCount + 1
            Else
                OnGetAcctCount(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Progress step total is (export steps + 1) × period multiplier × checked accounts. The +1
    ''' covers the AddStep after the define file in OnMyTranProc. Example: 6 exports give 7, Year
    ''' format over 2 years gives 14, and 3 accounts give 42. A zero multiplier from the year or
    ''' account count is skipped rather than applied.
    ''' </summary>
    Private Function OnGetSetp() As Int32
        Dim iAcctStep As Int32 = 0
        Dim iActCount, iSplitCount As Int32
        Dim iYearCout As Int32 = 0
        Dim vMenuArr As ArrayList
        Dim iStep As Int32

        iActCount = 0
        iSplitCount = 0
        iStep = 0

        iStep = xGetStepValues() + 1

        ' Reset is required because OnGetAcctCount only adds to the field.
        iAcctCount = 0
        OnGetAcctCount(TVItems)
        iAcctStep = iAcctCount

        For iAcc As Integer = iBegYear To iEndYear
            iYearCout += 1

            ' Element 0 is the single-period count and element 1 is the quarter count for that
            ' year. Both are summed over the whole year range.
            vMenuArr = OnGetPeriodCount(iAcc)
            iActCount = iActCount + vMenuArr(0)
            iSplitCount = iSplitCount + vMenuArr(1)
        Next

        If Me.m_CurCollectFormat = clsMenu.eCollectFormat.Month Then
            iStep = iStep * iActCount
        ElseIf Me.m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then
            iStep = iStep * iSplitCount
        ElseIf Me.m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
            If iYearCout <> 0 Then
                iStep = iStep * iYearCout
            End If
        ElseIf Me.m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            ' Period format keeps the base step count unchanged.
            iStep = iStep * 1
        End If

        If iAcctStep <> 0 Then iStep = iStep * iAcctStep

        Return iStep

    End Function

    ''' <summary>
    ''' Builds one root node per database, tagged with the database name, and under each one a child
    ''' per account, tagged with its DataRow. Leaf detection elsewhere depends on that Tag type
    ''' difference. Any error jumps to ErrHandle, which ends the load without a message.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandle
        Dim vMainNode, vChildNode As TreeNode
        Dim vTmpTable As DataTable
        Dim arrDBs As ArrayList
        Dim DBTable As DataTable

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        arrDBs = OnLoadDB()
        ' Element 0 is used as a table whose first column is the database name.
        DBTable = arrDBs(0)

        If DBTable.Rows.Count = 0 Then Exit Sub

        For i As Integer = 0 To DBTable.Rows.Count - 1
            vMainNode = New TreeNode
            vMainNode.Text = CType(DBTable.Rows(i).Item(0), String)
            vMainNode.Tag = DBTable.Rows(i).Item(0)
            TVItems.Nodes.Add(vMainNode)

            ' Must be set before OnLoadAcct, which builds its connection string and table prefix
            ' from mDBName.
            mDBName = CType(DBTable.Rows(i).Item(0), String)

            vTmpTable = OnLoadAcct()
            If IsNothing(vTmpTable) OrElse (vTmpTable.Rows.Count = 0) Then
                Continue For
            End If
            vTmpTable.TableName = "AcctData"

            For j As Integer = 0 To vTmpTable.Rows.Count - 1
                vChildNode = New TreeNode
                ' Column 1 is the "code|name" text built by OnLoadAcct.
                vChildNode.Text = CType(vTmpTable.Rows(j).Item(1), String)
                vChildNode.Tag = vTmpTable.Rows(j)
                vMainNode.Nodes.Add(vChildNode)
            Next
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandle:

    End Sub

    ''' <summary>
    ''' Only account nodes load years and periods. mDBName comes from the parent node's text, and
    ''' vAcct has to be set before OnLoadYear reads column 2.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = e.Parent.Text
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Connects to the master database and asks xSQL_FindDB for the databases that have SYS_DWML.
    ''' It returns an empty list when both server and IP are blank. On error it shows the message
    ''' and returns Nothing.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrHandle
        Dim vConnString As String
        Dim arrList As New ArrayList

        If cobServer.Text = "" And txtIP.Text = "" Then Return arrList

        ' bolConWithServer picks between the server combo box and the IP, instance and port
        ' fields. The same choice is repeated wherever a connection string is built.
        If bolConWithServer Then
            vConnString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            vConnString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = vConnString

        arrList = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SYS_DWML", 0)


        If arrList.Count = 0 Then ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        Return arrList
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns one row per unit that has a non-null sjdwmc: code, "code|name" and name, ordered by
    ''' code. It returns Nothing when the query is empty or fails, because the function value is set
    ''' to Nothing first and the error path falls through. It also leaves m_sConn and the shared
    ''' client pointed at mDBName.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandle
        Dim vDataTable As DataTable = Nothing
        Dim vSQL As String
        OnLoadAcct = vDataTable

        vSQL = "select dwbm"
        vSQL = vSQL & " ,dwbm || '|' || dwmc"
        vSQL = vSQL & " ,dwmc "
        vSQL = vSQL & " from " & fn_TBName("sys_dwml")
        vSQL = vSQL & " where not sjdwmc is null"
        vSQL = vSQL & " order by dwbm"

        ' SQL Server concatenates strings with + instead of ||.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            vSQL = Replace(vSQL, "||", "+")
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vDataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
            Return OnLoadAcct
        End If

        Return vDataTable
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads the first and last year from sys_kjnd and passes them to the base. The base is first
    ''' called with 0,0. If the query returns no rows, the base is called again with 0,0 after the
    ''' message.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrHandle
        Dim beginYear, endYear As Integer
        Dim vSQL As String

        MyBase.OnLoadYear(0, 0)

        Dim vDataTable As DataTable = Nothing
        ' vAcct must already be set by OnLoadTreeItem.
        sCompanyName = CType(vAcct(2), String)
        vSQL = "select distinct min(nd),max(nd) "
        vSQL = vSQL & " from " & fn_TBName("sys_kjnd")
        vSQL = vSQL & " Order by 1"

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vDataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            beginYear = CType(vDataTable.Rows(0).Item(0), Integer)
            ' The query returns one min/max row, so row 0 column 0 holds the first year and the
            ' last row's column 1 holds the last year.
            endYear = CType(vDataTable.Rows(vDataTable.Rows.Count - 1).Item(1), Integer)
        End If

        MyBase.OnLoadYear(beginYear, endYear)
        Exit Function
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns an ArrayList of {period count, quarter count} for one year. The first loop adds one
    ''' for each value from 0 to vEndPeriod - vBeginPeriod. The quarter count divides the span by 3
    ''' and rounds up. TmpYear and vBegYear do not change the result.
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Int32) As ArrayList
        Dim vBeginPeriod As Int32
        Dim vEndPeriod As Int32
        Dim vBegYear As Int32
        Dim iActCount, iSplitCount As Int32
        Dim arrList As New ArrayList

        iActCount = 0
        iSplitCount = 0

        vBegYear = mFormInfo.iBegYear

        ' A period end of zero or less falls back to 12.
        If vEndPeriod <= 0 Then vEndPeriod = 12

        For i As Int32 = 0 To vEndPeriod - vBeginPeriod
            iActCount = iActCount + 1
        Next

        iSplitCount = Math.Ceiling((vEndPeriod - vBeginPeriod) / (6 \ 2))

        arrList.Add(iActCount)
        arrList.Add(iSplitCount)

        Return arrList
    End Function

    ''' <summary>
    ''' Always offers periods 1 to 12, whatever arrPeriod holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim vDataTable As ArrayList
        vDataTable = New ArrayList
        Dim i As Int32
        i = 1
        Do
            vDataTable.Add(i)
            i = i + 1
        Loop Until i > 12
        MyBase.OnLoadPeriod(vDataTable)
    End Function

    ''' <summary>
    ''' Adds the parent database name of each checked account leaf to TmpdbArr, recursing into all
    ''' other nodes. A database appears once for each checked account under it.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim vNode As TreeNode
        Dim bIsTagTable As Boolean

        For Each vNode In e.Nodes
            bIsTagTable = (vNode.Checked) AndAlso (vNode.Nodes.Count = 0) AndAlso (vNode.Tag.GetType Is GetType(DataRow))

            If bIsTagTable = True Then
                TmpdbArr.Add(vNode.Parent.Text)
            Else
                GetTranTable(vNode, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The incoming dbname list is not used. The base gets the database list built from the tree's
    ''' checked accounts instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList


        GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Walks the tree and exports each checked account in turn through iniTranPar, in tree order.
    ''' The return value is set to True only when a checked account is found at this level.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vNode As TreeNode
        Dim bIsTagTable As Boolean

        For Each vNode In e.Nodes
            bIsTagTable = (vNode.Checked) AndAlso (vNode.Nodes.Count = 0) AndAlso (vNode.Tag.GetType Is GetType(DataRow))

            If bIsTagTable = True Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next

    End Function

    ''' <summary>
    ''' Sets vAcct, m_PK_Acct, mDBName, sCompanyName and the client connection for one account, then
    ''' runs the base batch. These fields must be set first because the export queries read them.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        m_PK_Acct = CType(vAcct(0), String)
        mDBName = e.Parent.Text
        sCompanyName = CType(vAcct(2), String)

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns False without starting if input validation fails. Otherwise it disables the form's
    ''' transfer controls, then starts the export on a background worker with a progress window. It
    ''' returns right away, and CompleteProc turns the controls back on.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then Return Nothing

        Me.EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' Step total comes from ProgStepManage.GetStep, and the export methods advance it with
        ' AddStep.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread. An exception message is passed on through e.Result, and the
    ''' progress window is disposed whether or not the export failed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' A non-null Result means WorkProc caught an error. In that case the message is shown and
    ''' OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        Me.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Runs the export for the current account. It writes the define file first, then each selected
    ''' financial export in a fixed order. Any export that returns False, or is stopped, ends the
    ''' run with False. Errors are logged to the export folder and also return False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrHandle
        Dim vMsg As Boolean = False

        m_dbArr = Nothing

        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        vMsg = False

        TranPgr.SetTipText("正在创建主文件...")
        ' Period count passed here is inclusive, so periods 1 to 12 give (12 - 1) + 1 = 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
                                       iExportInfo, (EndPeriod - BegPeriod) + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Return vMsg

        TranPgr.AddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Must be fetched before OnTranGLBal, whose queries filter on the base currency code.
            strBaseCurrency = OnGetCurrency()
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If OnTranPeriod() = False Then Exit Function
            End If
            ' Needs to run before the account, balance and voucher exports, which size their
            ' project columns from vProj and iMaxProjectCount. If it is not selected, those values
            ' are left as they were.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If OnTranProjectType() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If OnTranProject() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If OnTranAccount() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If OnTranGLBal() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If OnTranGLVoucher() = False Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True
ErrHandle:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Exports the month number and start and end dates for CurYear. The year is padded to four
    ''' digits to match the text column.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vSQL As String = ""

        OnTranPeriod = False

        vSQL = "Select yf"
        vSQL = vSQL & ",qsrq"
        vSQL = vSQL & ",jsrq"
        vSQL = vSQL & " From " & fn_TBName("sys_kjqj")
        vSQL = vSQL & " Where nd='" & Format(CurYear, "0000") & "'"
        vSQL = vSQL & " Order by yf"

        ' Any export failure or user stop ends with False before the progress step is advanced.
        ' The other export methods follow the same pattern.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, vSQL, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' First loads the account's project categories into vProj and sets iMaxProjectCount to at
    ''' least 3, then exports each category's code and name.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim vSQL As String = ""
        Dim tmpDataTable As DataTable = New DataTable

        OnTranProjectType = False

        vSQL = "SELECT DLBM"
        vSQL = vSQL & ",FJFA"
        vSQL = vSQL & " FROM " & fn_TBName("ZZ_DL")
        vSQL = vSQL & " Where dwbm = '" & m_PK_Acct & "'"
        vSQL = vSQL & " ORDER BY 1"
        mFormInfo.MyP8Client.CommandText = vSQL
        tmpDataTable = mFormInfo.MyP8Client.GetDataTable()
        iMaxProjectCount = tmpDataTable.Rows.Count
        ' Fewer than three categories are padded to three slots, so the balance and voucher
        ' queries can always name xmbm1 to xmbm3. Example: 2 categories give vProj(0,2) = "" and a
        ' count of 3.
        If iMaxProjectCount < 3 Then
            ReDim Preserve vProj(1, 2)
            For i = 0 To tmpDataTable.Rows.Count - 1
                vProj(0, i) = tmpDataTable.Rows(i).Item(0)
                vProj(1, i) = tmpDataTable.Rows(i).Item(1)
            Next
            For i = tmpDataTable.Rows.Count To 2
                vProj(0, i) = ""
            Next
            iMaxProjectCount = 3
        Else
            ' With three or more categories, each one gets its own slot. Example: 5 categories
            ' give slots 0 to 4 and a count of 5.
            ReDim Preserve vProj(1, iMaxProjectCount - 1)
            For i = 0 To tmpDataTable.Rows.Count - 1
                vProj(0, i) = tmpDataTable.Rows(i).Item(0)
                vProj(1, i) = tmpDataTable.Rows(i).Item(1)
            Next
        End If

        vSQL = "SELECT DLBM"
        vSQL = vSQL & ",DLMC"

        vSQL = vSQL & " FROM " & fn_TBName("ZZ_DL")
        vSQL = vSQL & " Where dwbm = '" & m_PK_Acct & "'"
        vSQL = vSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vSQL, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Exports each project with its category, code, name, parent code, short name and a leaf flag
    ''' of 1 when MJBZ is 'Y'.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim vSQL As String = ""

        OnTranProject = False

        vSQL = "Select DLBM"
        vSQL = vSQL & ",xmbm"
        vSQL = vSQL & ",xmmc"

        ' Parent code is the longest shorter code in the same category that this code starts with.
        ' Example: for 010101 the candidates are 01 and 0101, and max gives 0101.
        vSQL = vSQL & ",(select max(xmbm) "
        vSQL = vSQL & " from " & fn_TBName("zz_xm")
        vSQL = vSQL & " Where dwbm = '" & m_PK_Acct & "'"
        vSQL = vSQL & " and DLBM=x.DLBM"
        vSQL = vSQL & " and x.xmbm like xmbm || '%'"
        vSQL = vSQL & " and xmbm <>x.xmbm)"

        vSQL = vSQL & ",xmjc"
        vSQL = vSQL & ",case when MJBZ ='Y' then 1 else 0 end"

        ' fn_TBName keeps the alias "x", so on SQL Server this becomes "mDBName.zz_xm x".
        vSQL = vSQL & " FROM " & fn_TBName("zz_xm x")
        vSQL = vSQL & " Where dwbm='" & m_PK_Acct & "'"
        vSQL = vSQL & " Order by 1,2"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            vSQL = Replace(vSQL, "||", "+")
        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSQL, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Exports each account with its code, name, first code character, balance direction (1 when
    ''' YEFX is '1', otherwise -1) and the number of categories linked to it for CurYear. These are
    ''' followed by one column per category slot.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim vSQL As String = ""

        OnTranAccount = False

        vSQL = "SELECT a.KMBM"
        vSQL = vSQL & ",a.KMMC"
        vSQL = vSQL & "," & DBExpand.xSQL_SubString(m_DataBaseType, "a.KMBM", 1, 1)
        vSQL = vSQL & ",case when a.YEFX='1' then 1 else -1 end"

        vSQL = vSQL & ",(select count(*) from " & fn_TBName("ZZ_DLKM")
        vSQL = vSQL & " Where dwbm = '" & m_PK_Acct & "'"
        vSQL = vSQL & " and   kmbm = a.kmbm"
        vSQL = vSQL & " and   QSND <= '" & CurYear & "'"
        vSQL = vSQL & " and   ZZND >= '" & CurYear & "'"
        vSQL = vSQL & ")"

        ' Each slot column returns the slot's category code when the account is linked to it in
        ' CurYear. Padded "" slots match only a blank DLBM. The total column count is 5 +
        ' iMaxProjectCount.
        For i = 0 To iMaxProjectCount - 1
            vSQL = vSQL & ",(select DLBM from " & fn_TBName("ZZ_DLKM")
            vSQL = vSQL & " Where dwbm = '" & m_PK_Acct & "'"
            vSQL = vSQL & " and   kmbm = a.kmbm"
            vSQL = vSQL & " and   DLBM = '" & vProj(0, i) & "'"
            vSQL = vSQL & " and   QSND <= '" & CurYear & "'"
            vSQL = vSQL & " and   ZZND >= '" & CurYear & "'"
            vSQL = vSQL & ")"
        Next

        vSQL = vSQL & " FROM " & fn_TBName("ZZ_KM a")
        vSQL = vSQL & " Where DWBM ='" & m_PK_Acct & "'"
        vSQL = vSQL & " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Exports base-currency balances. When OnIsZZGLBal is true, it makes one export call per
    ''' period with balances and movements. Otherwise it makes a single opening-balance export for
    ''' BegPeriod that combines account and project rows.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim vSQL As String = ""

        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                vSQL = " SELECT kmbm"
                vSQL = vSQL & ",kjqj"
                vSQL = vSQL & ",qcye3"
                vSQL = vSQL & ",QCQUANTITY"
                vSQL = vSQL & ",jfse3"
                vSQL = vSQL & ",dfse3"
                vSQL = vSQL & ",JQUANTITY"
                vSQL = vSQL & ",DQUANTITY"

                vSQL = vSQL & " From " & fn_TBName("zz_ye")
                vSQL = vSQL & " WHERE dwbm='" & m_PK_Acct & "' "
                vSQL = vSQL & " and kjnd='" & Format(CurYear, "0000") & "'"
                ' Period is padded to two digits to match the text column. Example: 3 gives '03'.
                vSQL = vSQL & " and kjqj = '" & Format(i, "00") & "'"
                vSQL = vSQL & " and bzbm='" & strBaseCurrency & "'"
                vSQL = vSQL & " ORDER BY 1,2"

                ' The branches differ only in the sixth argument: False for the first period and
                ' True for each later one. Each period also advances the progress by one step.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, TranPgr, False, 1, "") = False Then Exit Function
                    If TranPgr.Stoped = True Then Exit Function
                    TranPgr.AddStep()
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, TranPgr, True, 1, "") = False Then Exit Function
                    If TranPgr.Stoped = True Then Exit Function
                    TranPgr.AddStep()
                End If
            Next

        Else

            ' Both halves of the UNION ALL must have the same columns: kmbm, iMaxProjectCount
            ' project columns, then the balance and quantity. The account half fills the project
            ' columns with blanks.
            vSQL = "SELECT kmbm"
            For i = 0 To iMaxProjectCount - 1
                vSQL = vSQL & ",'' "
            Next
            vSQL = vSQL & ",qcye3"
            vSQL = vSQL & ",QCQUANTITY"
            vSQL = vSQL & " From " & fn_TBName("zz_ye")
            vSQL = vSQL & " WHERE dwbm='" & m_PK_Acct & "' "
            vSQL = vSQL & " and kjnd='" & Format(CurYear, "0000") & "'"
            vSQL = vSQL & " and kjqj='" & Format(BegPeriod, "00") & "'"
            vSQL = vSQL & " and bzbm='" & strBaseCurrency & "'"
            vSQL = vSQL & " UNION ALL "

            ' The project half puts its three fixed project codes first and pads the rest with
            ' blanks. Example: a count of 5 gives xmbm1 to xmbm3 plus two '' columns, so both
            ' halves have 8 columns.
            vSQL = vSQL & " SELECT kmbm"
            vSQL = vSQL & ",xmbm1 "
            vSQL = vSQL & ",xmbm2 "
            vSQL = vSQL & ",xmbm3 "
            For i = 3 To iMaxProjectCount - 1
                vSQL = vSQL & ",''"
            Next
            vSQL = vSQL & ",qcye3"
            vSQL = vSQL & ",QCQUANTITY"
            vSQL = vSQL & " From " & fn_TBName("zz_xmye")
            vSQL = vSQL & " Where dwbm='" & m_PK_Acct & "'"
            vSQL = vSQL & " and kjnd='" & Format(CurYear, "0000") & "'"
            vSQL = vSQL & " and kjqj='" & Format(BegPeriod, "00") & "'"
            vSQL = vSQL & " and bzbm='" & strBaseCurrency & "'"
            vSQL = vSQL & " Order by 1,2,3,4"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            TranPgr.AddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Exports voucher lines joined to their headers on GLH and DWBM for the period range, ordered
    ''' by voucher and line. The project columns are three fixed codes padded with blanks up to
    ''' iMaxProjectCount.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim vSQL As String = ""

        OnTranGLVoucher = False

        vSQL = "SELECT f.GLH"
        vSQL = vSQL & ",p.ZDRQ"
        vSQL = vSQL & ",p.KJQJ"
        vSQL = vSQL & ",p.LBJC"
        vSQL = vSQL & ",p.PZBM"
        vSQL = vSQL & ",p.FDJS"
        vSQL = vSQL & ",f.KMBM"
        vSQL = vSQL & ",f.XMBM1"
        vSQL = vSQL & ",f.XMBM2"
        vSQL = vSQL & ",f.XMBM3"
        For i = 3 To iMaxProjectCount - 1
            vSQL = vSQL & ",''"
        Next
        vSQL = vSQL & ",f.ZYNR"
        vSQL = vSQL & ",f.JFSE3"
        vSQL = vSQL & ",f.DFSE3"
        vSQL = vSQL & ",f.JQuantity"
        vSQL = vSQL & ",f.DQuantity"
        vSQL = vSQL & ",p.ZDRM"

        vSQL = vSQL & " FROM " & fn_TBName("ZZ_PZ p")
        vSQL = vSQL & "," & fn_TBName("ZZ_FL f")
        vSQL = vSQL & " Where p.KJND = '" & Format(CurYear, "0000") & "'"
        ' Periods are compared as two-digit strings, so periods 1 to 12 become '01' to '12' and
        ' sort correctly.
        vSQL = vSQL & " AND p.KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        vSQL = vSQL & " AND p.dwbm='" & m_PK_Acct & "'"
        vSQL = vSQL & " and p.GLH = f.GLH "
        vSQL = vSQL & " and p.DWBM = f.DWBM"
        vSQL = vSQL & " Order by f.GLH, f.FLH "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Uses its own client on m_sConn to read the currency code flagged with bbbz 'Y' (in any case)
    ''' for the account. On any error it returns "1".
    ''' </summary>
    Private Function OnGetCurrency() As String
        On Error GoTo qErr
        Dim vMySQL As String
        Dim vValue As String

        Dim tmpP8Client As New CommLib.P8Client(m_DataBaseType)

        vMySQL = "SELECT bzbm "
        vMySQL = vMySQL & " FROM " & fn_TBName("zz_bz")
        vMySQL = vMySQL & " Where dwbm='" & m_PK_Acct & "'"
        vMySQL = vMySQL & " and upper(bbbz)='Y'"

        tmpP8Client.ConnectionString = m_sConn
        tmpP8Client.CommandText = vMySQL
        Return CStr(tmpP8Client.GetValue)
qErr:
        If vValue = "" Then vValue = "1"
        Return vValue
    End Function

    ''' <summary>
    ''' On SQL Server, the table name is prefixed with the current mDBName: mDBName "ABC" and
    ''' "sys_dwml" give "ABC.sys_dwml". Other database types get the name unchanged. mDBName must
    ''' therefore be set before any query is built.
    ''' </summary>
    Private Function fn_TBName(ByVal sTB As String) As String
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTB
        Else
            fn_TBName = sTB
        End If
    End Function

End Class
