' Reads the account sets of a locally installed accounting program and exports their fiscal data
' to files through the base form's export class. OnP8Search finds the install's ini file from an
' ODBC driver path in the registry, and OnLoadTree fills TVItems with one node per account-set
' database, each tagged with a DataRow whose column 2 holds the database file path. Selecting a
' node builds m_sConn and reloads years and then periods. OnTranProc records which nodes are
' checked and starts a background worker that, for each checked set, points the shared client at
' that database and calls OnTranBatch. OnMyTranProc writes the define file and then each enabled
' export step in a fixed order, and OnTranProjectType must run before the account, balance and
' voucher steps because it fills hTmpTable and iMaxProjectCount for them.
Imports CommLib
Public Class frmYQAny
    Inherits p8Form.frmP8Form

    Private mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    Dim m_sFile As String
    ''' <summary>
    ''' Connection string of the current account set. It is rebuilt on node selection, in iniTranPar
    ''' and for each set in WorkProc, and every query method assigns it to the shared client before
    ''' running.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' DataRow of the current account set, taken from a node Tag; column 2 is the database file
    ''' path.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim TranPgr As SysProg.AsyncHelper
    Private m_dbArr() As ArrayList = Nothing
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    ''' <summary>
    ''' Copied from mArrExportInfo at the start of each export; only the financial flag is tested.
    ''' </summary>
    Dim iExportInfo As ArrayList

    ''' <summary>
    ''' Row count of hTmpTable, set by OnTranProjectType; it sets how many per-project columns the
    ''' account, balance and voucher queries generate and is passed to the exporter as the column
    ''' count.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Project-type codes (fzbz from fzhsk, ascending); row i supplies the code for generated
    ''' column i in later queries.
    ''' </summary>
    Dim hTmpTable As DataTable
    ''' <summary>
    ''' Checked state of each top-level node, recorded in OnTranProc before the worker starts; index
    ''' ii matches TVItems.Nodes index ii.
    ''' </summary>
    Dim m_bChecked() As Boolean
    ''' <summary>
    ''' The base is called first with Nothing and then again with the filled mFormInfo: local-file
    ''' collection, a single allowed database type and the financial export flag.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere

        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Quicc.ini"
        mFormInfo.AcctFileCaption = "安装路径"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "quicc_*.DB"
        mFormInfo.DataFileCaption = "数据文件"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a list of Hashtables with keys sName and sPara. At most one entry is added, because
    ''' the fallback runs only when the first branch added none and exits on its first match. Any
    ''' error shows a message and returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo EndFunc
        Dim hAcctDir As Hashtable = New Hashtable
        Dim vInsNames As ArrayList = New ArrayList
        Dim i As Integer = 0
        ' Reads the 64-bit registry view first, then the Wow6432Node view, which holds the entry
        ' when a 32-bit driver is installed on 64-bit Windows.
        Dim sInsPath As String = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\ODBC\ODBCINST.INI\Adaptive Server Anywhere 9.0", "Driver", ""))
        If sInsPath = "" Then sInsPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\Adaptive Server Anywhere 9.0", "Driver", ""))


        If Not sInsPath = "" Then
            ' The ini file is looked for in the parent of the parent of the driver path, and is
            ' used only if it exists.
            sInsPath = clsFile.GetParentPath(clsFile.GetParentPath(sInsPath)) & "\quicc.ini"
            If IO.File.Exists(sInsPath) Then
                hAcctDir = New Hashtable
                hAcctDir.Add("sName", Me.sName)
                hAcctDir.Add("sPara", sInsPath)
                vInsNames.Add(hAcctDir)
                i = i + 1
            End If
        End If

        ' Fallback: takes the first start-menu folder whose first four characters match those of
        ' sName. sPara keeps whatever sInsPath holds here, which is empty when no driver entry was
        ' found.
        If i = 0 Then
            Dim vTitle() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Start Menu2\Programs", "")
            If IsArray(vTitle) Then
                For ii As Integer = 0 To vTitle.Length - 1
                    If Strings.Left(vTitle(ii), 4) = Strings.Left(Me.sName, 4) Then
                        hAcctDir = New Hashtable
                        hAcctDir.Add("sName", vTitle(ii))
                        hAcctDir.Add("sPara", sInsPath)
                        vInsNames.Add(hAcctDir)
                        i = i + 1
                        Exit For
                    End If
                Next
            End If
        End If
        Return vInsNames
EndFunc:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing

    End Function
    ''' <summary>
    ''' A non-empty parameter is taken as the account file path and goes into both mAcctFile and the
    ''' server box; an empty one returns False and changes nothing.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo EndFunc
        Dim bResult As Boolean = False

        Dim sFile As String = StartPara

        bResult = False
        If sFile <> "" Then
            mFormInfo.mAcctFile = sFile
            cobServer.Text = sFile
            bResult = True
        End If
EndFunc:
        Return bResult
    End Function
    ''' <summary>
    ''' Reads the count key of the ztgl_info section and, for i from 1 to that count, expects a
    ''' database at DB\quicc_i.db next to the ini file. Missing database files are skipped. A
    ''' missing ini returns an empty table with no columns. On error a message is shown and that
    ''' same empty table is returned.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo EndFunc
        Dim iMaxFile As Integer
        Dim i As Integer
        Dim sDbFile As String
        Dim sDbName As String
        Dim mTable As DataTable = New DataTable
        OnLoadAcctFile = mTable
        ' Nothing falls back to the path typed in the server box.
        If IsNothing(sFile) Then sFile = cobServer.Text
        If IO.File.Exists(sFile) = False Then Exit Function
        Dim ObjectTable As DataTable = New DataTable
        ObjectTable.TableName = "AcctData"
        ObjectTable.Columns.Add("ZtBh")
        ObjectTable.Columns.Add("ZtName")
        ObjectTable.Columns.Add("Database")
        ObjectTable.Columns.Add("ServerName")
        ObjectTable.Columns.Add("DBType")
        ObjectTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ObjectTable.Columns.Add("DispName")

        iMaxFile = clsComm.xFormat(DBExpand.xReadProFile(sFile, "ztgl_info", "count"), clsComm.iDataFormat.iInteger, Nothing, 0)
        For i = 1 To iMaxFile
            sDbFile = clsFile.GetParentPath(sFile) & "\DB\quicc_" & i & ".db"
            If Not IO.File.Exists(sDbFile) Then Continue For
            sDbName = DBExpand.xReadProFile(sFile, "ztgl_info", CStr(i))
            ' A set with no name in the ini gets a numbered default name built from i.
            If sDbName = "" Then sDbName = "第" & i & "套帐"

            Dim ObjectRow As DataRow = ObjectTable.NewRow
            ' Example: i = 3 gives ZtBh "003" and DispName "003|<name>"; iniTranPar later splits
            ' this text on "|" to get the company name.
            ObjectRow("ZtBh") = Format(i, "000")
            ObjectRow("ZtName") = sDbName
            ObjectRow("Database") = sDbFile
            ObjectRow("ServerName") = cobServer.Text
            ObjectRow("DBType") = m_DataBaseType
            ObjectRow("DispName") = Format(i, "000") & "|" & sDbName
            ObjectTable.Rows.Add(ObjectRow)
        Next

        Return ObjectTable
EndFunc:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctFile

    End Function
    ''' <summary>
    ''' Builds a single-row table for one chosen data file. ZtBh is fixed at "001", and the name and
    ''' display text are the file name without its extension.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        If IO.File.Exists(sFile) = False Then Exit Function
        Dim ObjectTable As DataTable = New DataTable
        ObjectTable.TableName = "AcctData"
        ObjectTable.Columns.Add("ZtBh")
        ObjectTable.Columns.Add("ZtName")
        ObjectTable.Columns.Add("Database")
        ObjectTable.Columns.Add("ServerName")
        ObjectTable.Columns.Add("DBType")
        ObjectTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ObjectTable.Columns.Add("DispName")

        If IO.File.Exists(sFile) Then
            Dim ObjectRow As DataRow = ObjectTable.NewRow
            ObjectRow("ZtBh") = "001"
            ObjectRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            ObjectRow("Database") = sFile
            ObjectRow("ServerName") = cobServer.Text
            ObjectRow("DBType") = m_DataBaseType
            ObjectRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            ObjectTable.Rows.Add(ObjectRow)
        End If
        OnLoadDataFile = ObjectTable

    End Function
    ''' <summary>
    ''' Distinct years from yek come back in ascending order, so the first row is the earliest year
    ''' and the last row is the latest. The base is reset with 0,0 first. On an empty result the
    ''' message shows and the base receives 0,0, the integers' default. On error only the message
    ''' runs.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSQL As String
        Dim ObjectTable As DataTable
        Dim iBegYear As Integer
        Dim iLastYear As Integer

        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHand
        sSQL = "SELECT distinct Year"
        sSQL = sSQL & " FROM yek "
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        ObjectTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(ObjectTable) OrElse ObjectTable.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo EndFunction
        End If

        iBegYear = CInt(ObjectTable.Rows(0).Item(0))
        iLastYear = CInt(ObjectTable.Rows(ObjectTable.Rows.Count - 1).Item(0))
EndFunction:
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Lists the distinct months of mFormInfo.iBegYear from yek and passes them to the base. After
    ''' a missing-data message, an empty list is passed.
    ''' </summary>
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrHand
        MyBase.OnLoadPeriod(Nothing)
        Dim vTempDataTable As DataTable = Nothing
        Dim vTempArry As ArrayList = New ArrayList
        Dim i As Integer, sSQL As String
        CurYear = mFormInfo.iBegYear
        sSQL = "select distinct month "
        sSQL = sSQL & " from yek"
        sSQL = sSQL & " where year = " & CurYear
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTempDataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTempDataTable) OrElse vTempDataTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo EndFuntion
        End If

        For i = 0 To vTempDataTable.Rows.Count - 1
            vTempArry.Add(vTempDataTable.Rows(i).Item(0))
        Next
EndFuntion:
        MyBase.OnLoadPeriod(vTempArry)

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Rebuilds the tree. In account style the sets come from the ini file; otherwise the single
    ''' data file passed in is used. Column 5 (DispName) becomes the node text, and the whole row is
    ''' stored in Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHand
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim ObjectTable As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ObjectTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            ObjectTable = OnLoadDataFile(sFile)
        End If
        Dim i As Integer, ObjectNode As TreeNode
        For i = 0 To ObjectTable.Rows.Count - 1
            ObjectNode = Me.TVItems.Nodes.Add(ObjectTable.Rows(i).Item(5))
            ObjectNode.Tag = ObjectTable.Rows(i)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems) '设置第一个有效帐套
        Exit Sub
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow react. Empty user or password boxes fall back to built-in
    ''' defaults, and the chosen values are stored in mFormInfo, where WorkProc later reads them.
    ''' Years load before periods because OnLoadPeriod reads the begin year from mFormInfo.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = CStr(vAcct(2))
            txtCustName.Text = e.Text
            Dim sUid As String
            Dim sPwd As String
            If Me.txtUID.Text <> "" Then
                sUid = Me.txtUID.Text
            Else
                sUid = "dba"
            End If
            mFormInfo.AcctUid = sUid
            If Me.txtPWD.Text <> "" Then
                sPwd = Me.txtPWD.Text
            Else
                sPwd = "DB_PASSWORD"
            End If
            mFormInfo.AcctPwd = sPwd
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", sUid, sPwd, "", "", "")
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Recursively collects the Tag rows of checked leaf nodes. Any node that is not a checked
    ''' DataRow leaf is descended into instead.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim child As TreeNode

        For Each child In e.Nodes
            If child.Checked = True AndAlso child.Nodes.Count = 0 AndAlso _
            child.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(child.Tag)
            Else
                GetTranTable(child, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' Ignores the passed list and hands the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim Tmpdbname As ArrayList

        Tmpdbname = New ArrayList
        Tmpdbname.Add(m_sFile)

        MyBase.OnTranTableProc(Tmpdbname, v)
    End Sub
    ''' <summary>
    ''' Walks the tree recursively and calls iniTranPar, which runs a full batch, for each checked
    ''' DataRow leaf. It returns True at the top level only if a direct child matched.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim child As TreeNode

        For Each child In e.Nodes
            If child.Checked = True AndAlso child.Nodes.Count = 0 AndAlso _
            child.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(child)
            Else
                GetNode(child)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the connection and credentials like OnLoadTreeItem, then runs the base batch for this
    ''' node. Example: node text "003|Main" gives company name "Main"; text without "|" is used
    ''' trimmed as a whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = CStr(vAcct(2))
        Dim sUid As String
        Dim sPwd As String
        If Me.txtUID.Text <> "" Then
            sUid = Me.txtUID.Text
        Else
            sUid = "dba"
        End If
        mFormInfo.AcctUid = sUid
        If Me.txtPWD.Text <> "" Then
            sPwd = Me.txtPWD.Text
        Else
            sPwd = "DB_PASSWORD"
        End If
        mFormInfo.AcctPwd = sPwd
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", sUid, sPwd, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Exits with False when the base input check fails. Otherwise the transfer controls are
    ''' disabled until CompleteProc re-enables them. The progress helper is stored in mFormInfo so
    ''' that base code can reach it.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        MyBase.EnableTranStatus(False) '转换设置保持不变化
        TranPgr = New SysProg.AsyncHelper(Me, , SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr
        ' Example: 3 top-level nodes give indices 0 to 2, one for each node.
        ReDim m_bChecked(Me.TVItems.Nodes.Count - 1)
        For ii As Integer = 0 To Me.TVItems.Nodes.Count - 1
            m_bChecked(ii) = Me.TVItems.Nodes.Item(ii).Checked
        Next
        TranPgr.RunWorkerAsync()
    End Function


    ''' <summary>
    ''' Runs on the worker. For each recorded checked node, column 2 of its Tag row is used both as
    ''' m_sFile and as the database in the connection, with the credentials saved in mFormInfo.
    ''' Unlike iniTranPar, the full node text, prefix included, becomes the company name. Any
    ''' exception's message becomes e.Result, and the progress display is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For ii As Integer = 0 To Me.TVItems.Nodes.Count - 1
                If m_bChecked(ii) Then
                    m_sFile = Me.TVItems.Nodes.Item(ii).Tag.item(2)
                    vAcct = IIf(IsNothing(TVItems.Nodes.Item(ii).Tag), "", TVItems.Nodes.Item(ii).Tag)
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    mFormInfo.MyP8Client.ConnectionString = m_sConn
                    Me.sCompanyName = Me.TVItems.Nodes.Item(ii).Text
                    Call Me.OnTranBatch()
                End If
            Next

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub


    ''' <summary>
    ''' A non-null Result can only come from WorkProc's catch, so it is shown as an error; otherwise
    ''' the base completion handler runs.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True) '转换设置保持不变化
        If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso e.Result IsNot Nothing Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
        Else
            MyBase.OnTranBatchOK()
        End If
    End Sub

    ''' <summary>
    ''' True when the export-type list holds the numeric value of i.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the base's current year, period range, export path and export flags into fields used
    ''' by the step methods. Example: periods 3 to 5 give a period count of 5 - 3 + 1 = 3 for the
    ''' define file. Each enabled step that returns False ends the run with False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False

        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bResult = False
        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
        mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
        CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then GoTo EndFunction

        TranPgr.AddStep()
        ' The order matters: OnTranProjectType refreshes hTmpTable and iMaxProjectCount, which the
        ' account, balance and voucher queries below index into.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' A failed definition file or step stops the run before this call.
        Call mExportClass.OnExportOK()
        bResult = True
EndFunction:
        Return bResult
    End Function
    ''' <summary>
    ''' Exports a monthly calendar of 12 periods for CurYear. A stop request returns False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean
        bResult = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, _
            12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then GoTo EndFunction
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bResult = True
EndFunction:
        Return bResult
    End Function
    ''' <summary>
    ''' The first query only loads the project-type codes into hTmpTable; the second one exports
    ''' each code with its name.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean

        bResult = False
        sTmpSql = "select fzbz"
        sTmpSql = sTmpSql & " from fzhsk "
        sTmpSql = sTmpSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTmpSql
        hTmpTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(hTmpTable) OrElse hTmpTable.Rows.Count = 0 Then
            MsgBox("该核算项目数已经丢失!", MsgBoxStyle.Critical, "")
            iMaxProjectCount = 0
        Else
            ' Set from the row count when rows exist. An empty result sets it to 0.
            iMaxProjectCount = hTmpTable.Rows.Count
        End If


        sTmpSql = "select fzbz"
        sTmpSql = sTmpSql & ",fzmc"
        sTmpSql = sTmpSql & " from fzhsk "
        sTmpSql = sTmpSql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sTmpSql, TranPgr, False, 1, "") Then GoTo EndFuntion
        If TranPgr.Stoped Then GoTo EndFuntion
        TranPgr.AddStep()
        bResult = True
EndFuntion:
        Return bResult
    End Function
    ''' <summary>
    ''' Each exported row holds the type code, the item code and the item name, followed by the
    ''' constants '', 1 and 1.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean

        bResult = False
        sTmpSql = "select fzbz"
        sTmpSql = sTmpSql & ",fzdm"
        sTmpSql = sTmpSql & ",fzmc"
        sTmpSql = sTmpSql & ",'',1,1"
        sTmpSql = sTmpSql & " from fzdmk "
        sTmpSql = sTmpSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sTmpSql, TranPgr, False, 1, "") Then GoTo EndFuntion
        If TranPgr.Stoped Then GoTo EndFuntion
        TranPgr.AddStep()
        bResult = True
EndFuntion:
        Return bResult
    End Function
    ''' <summary>
    ''' The direction column is 1 when yefx is '0' and -1 otherwise. The level column is
    ''' (length(fzbz) - 1) / 2; for example, a length of 5 gives 2. Each project code adds a column
    ''' that holds the code when the account's fzbz contains "*code*". Example: code 01 with fzbz
    ''' "*01*03*" gives "01".
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean
        Dim I As Integer

        bResult = False
        sTmpSql = "SELECT kmdm"
        sTmpSql = sTmpSql & ",kmmc"
        sTmpSql = sTmpSql & ",km"
        sTmpSql = sTmpSql & ",case when yefx='0' then 1 else -1 end "
        sTmpSql = sTmpSql & ",((length(fzbz)-1) /2)"
        For I = 0 To iMaxProjectCount - 1
            sTmpSql = sTmpSql & ",case when fzbz like '%*" & hTmpTable.Rows(I).Item(0) & "*%' then '" & hTmpTable.Rows(I).Item(0) & "' else '' end"
        Next
        sTmpSql = sTmpSql & " FROM kmk"
        sTmpSql = sTmpSql & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sTmpSql, TranPgr, False, iMaxProjectCount, "") Then GoTo EndFuntion
        If TranPgr.Stoped Then GoTo EndFuntion

        TranPgr.AddStep()
        bResult = True
EndFuntion:
        Return bResult
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean
        Dim I As Integer
        Dim K As Integer

        bResult = False
        ' In this mode one query runs for each period from BegPeriod to EndPeriod, with the period
        ' number as the second column. The flag passed to the exporter is False for the first
        ' period and True for every later one.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For I = BegPeriod To EndPeriod
                sTmpSql = "select y.kmdm,"
                sTmpSql = sTmpSql & I
                sTmpSql = sTmpSql & " ,y.qcye "
                sTmpSql = sTmpSql & " ,y.qcysl "
                sTmpSql = sTmpSql & " ,y.jje "
                sTmpSql = sTmpSql & " ,y.dje "
                sTmpSql = sTmpSql & " ,y.ssl "
                sTmpSql = sTmpSql & " ,y.fsl "
                sTmpSql = sTmpSql & " FROM yek y"
                sTmpSql = sTmpSql & " ,kmk k"
                sTmpSql = sTmpSql & " Where y.kmdm = k.kmdm"
                sTmpSql = sTmpSql & " and y.year = " & CurYear
                sTmpSql = sTmpSql & " and y.month = " & I
                sTmpSql = sTmpSql & " ORDER BY 1,2 "
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sTmpSql, TranPgr, (I > BegPeriod), 1, "") Then GoTo EndFuntion
                If TranPgr.Stoped Then GoTo EndFuntion
            Next
        Else

            ' Otherwise opening balances of BegPeriod only are exported, with one column per
            ' project code. The column is empty when the row has no fzbz. When the account's fzbz
            ' lists the code, it holds y.fzdm if the row's fzbz equals that code, or the
            ' placeholder '无' if not. Any other case gives empty.
            sTmpSql = "select y.kmdm"
            For i = 0 To iMaxProjectCount - 1
                sTmpSql = sTmpSql & ",case "
                sTmpSql = sTmpSql & " when y.fzbz = '' or y.fzbz is null then ''"
                sTmpSql = sTmpSql & " when k.fzbz like '%*" & hTmpTable.Rows(i).Item(0) & "*%' then "
                sTmpSql = sTmpSql & " case when y.fzbz = '" & hTmpTable.Rows(i).Item(0) & "' then y.fzdm else '无' end"
                sTmpSql = sTmpSql & " else '' "
                sTmpSql = sTmpSql & " end"
            Next
            sTmpSql = sTmpSql & ",y.qcye"
            sTmpSql = sTmpSql & ",y.qcysl"

            sTmpSql = sTmpSql & " FROM yek y"
            sTmpSql = sTmpSql & " ,kmk k"
            sTmpSql = sTmpSql & " Where y.kmdm = k.kmdm"
            sTmpSql = sTmpSql & " and y.year = " & CurYear
            sTmpSql = sTmpSql & " and y.month = " & BegPeriod
            sTmpSql = sTmpSql & " ORDER BY 1"
            ' Extends ORDER BY 1 with the project columns. Example: 2 codes give ORDER BY 1,2,3,
            ' sorting by account and then by each project column.
            For K = 1 To iMaxProjectCount
                sTmpSql = sTmpSql & "," & (K + 1)
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
            mFormInfo.MyP8Client, sTmpSql, TranPgr, False, iMaxProjectCount, "") Then GoTo EndFuntion
            If TranPgr.Stoped Then GoTo EndFuntion
        End If
        TranPgr.AddStep()
        bResult = True
EndFuntion:
        Return bResult
    End Function
    ''' <summary>
    ''' For each project code, the voucher's fzdm string is searched for "*code-" and the text
    ''' between it and the next "*" is taken. Example: code 01 in "*01-A100*02-B7*" gives a match at
    ''' 1, a start of 1 + 2 + 2 = 5, the remainder "A100*02-B7*", and the result "A100". When there
    ''' is no match, the column is empty.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sTmpSql As String = "", bResult As Boolean
        Dim rToa As String
        Dim rTob As String
        Dim i As Integer
        bResult = False
        sTmpSql = ""
        sTmpSql = "SELECT NULL"
        sTmpSql = sTmpSql & ",m.rq"
        sTmpSql = sTmpSql & ",m.kjmonth"
        sTmpSql = sTmpSql & ",(select pzlmc from pzlk where pzlh = m.pzlh)"
        sTmpSql = sTmpSql & ",m.pzh"
        sTmpSql = sTmpSql & ",m.fjs"
        sTmpSql = sTmpSql & ",m.kmdm"
        For i = 0 To iMaxProjectCount - 1
            rToa = "charindex('*" & hTmpTable.Rows(i).Item(0) & _
            "-',fzdm)"
            rTob = "substring(fzdm, " & rToa & "+" & 2 + Len(hTmpTable.Rows(i).Item(0)) & _
            ", length(fzdm)- " & rToa & "+" & 2 + Len(hTmpTable.Rows(i).Item(0)) & ")"
            sTmpSql = sTmpSql & ",case when " & rToa & ">0"
            sTmpSql = sTmpSql & " then substring(" & rTob & _
             ",1 ,charindex ('*', " & rTob & ")-1)"
            sTmpSql = sTmpSql & " else ''"
            sTmpSql = sTmpSql & " end"
        Next

        sTmpSql = sTmpSql & ",m.zy"
        sTmpSql = sTmpSql & ",m.jje"
        sTmpSql = sTmpSql & ",m.dje"
        ' The single quantity column sl goes to the debit-quantity column when the debit amount is
        ' nonzero, and to the credit-quantity column when the credit amount is nonzero; otherwise
        ' each gets 0.
        sTmpSql = sTmpSql & ",case when m.jje<>0 then m.sl else 0 end"
        sTmpSql = sTmpSql & ",case when m.dje<>0 then m.sl else 0 end"
        sTmpSql = sTmpSql & ",m.lry"

        sTmpSql = sTmpSql & " FROM pzk m"
        sTmpSql = sTmpSql & " Where m.kjyear=" & CurYear
        sTmpSql = sTmpSql & " and m.kjmonth between " & BegPeriod & " and " & EndPeriod

        ' Lines come out grouped by month, voucher type and voucher number, in their stored row
        ' order.
        sTmpSql = sTmpSql & " order by m.kjmonth,m.pzlh,m.pzh,m.row_sort"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sTmpSql, TranPgr, False, iMaxProjectCount, "") Then GoTo EndFuntion
        If TranPgr.Stoped Then GoTo EndFuntion
        TranPgr.AddStep()
        bResult = True
EndFuntion:
        Return bResult
    End Function

    ''' <summary>
    ''' For SQL Server the table name is prefixed with mDBName and a dot. For other types it is used
    ''' bare. A non-empty alias is appended after a space; for example, ("kmk", "k") gives "kmk k".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
End Class
