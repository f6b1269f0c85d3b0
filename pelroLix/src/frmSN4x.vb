' Reads accounts, items, balances and vouchers from a finance package's Access databases and
' writes them through the shared export class into the standard export files. Accounts are found
' either from the Act table of the account-set file snact.mdb or from one chosen .mdb, and each
' becomes a tree node whose Tag is an AcctData row. Selecting a node builds m_sConn and fills the
' year and period lists from monthlog. A transfer walks the checked nodes, points the shared query
' client at each database and starts the base batch; OnMyTranProc then writes the define file and
' each selected export in a fixed order. The export steps share the year, period range and
' item-key fields set at its start.
Imports SysProg
Imports p8Form
Imports CommLib
Public Class frmSN4x
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one query client here:
    ''' each query sets ConnectionString and CommandText before GetDataTable, so a query that skips
    ''' ConnectionString runs on whatever database was set last.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the selected account database, built in OnLoadTreeItem and again in
    ''' iniTranPar; the fn_ helpers reapply it before they query.
    ''' </summary>
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Prefix used by fn_TBName for Informix table names only.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' AcctData row of the node being loaded or exported. It is read by position: 2 is Path, 3 is
    ''' DBName, following the column order built in OnLoadAcctFile and OnLoadDataFile.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Stamped into the DBType column and passed to the DBExpand and clsComm SQL helpers;
    ''' OnLoadTree reads it again from mFormInfo.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress object created anew by each OnTranProc; every export step checks xStoped and calls
    ''' xAddStep.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress

    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form in OnMyTranProc and embedded
    ''' in every export query; OnLoadPeriod also sets CurYear.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Number of item keys the queries read from vProjKey. Index 0 (B) is tied to the account's
    ''' blevl column, while indexes 1 to count-1 are tied to property bits from fn_Property.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 9
    ''' <summary>
    ''' Class-level loop counter shared by the project-type, project, account, balance and voucher
    ''' exports, none of which declares its own.
    ''' </summary>
    Dim i As Integer
    Dim s As String
    Dim sBegPeriod As String
    Dim TmpData As DataTable
    Dim m_sDriver As String
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Item key letters. Each letter X names the table XCODE with columns XCODE and XNAME, and the
    ''' column Xcode in the balance and voucher-line tables.
    ''' </summary>
    Dim vProjKey As New ArrayList(New String() {"B", "C", "D", "E", "G", "H", "I", "N", "S"})
#Region "p8Form"
    '==================================================================================================
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base form is started with Nothing before the settings are filled, then again at the
        ' end with the finished mFormInfo.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        ' Reads the type the settings hold at this point; OnLoadTree reads it again before
        ' loading, so a later change is picked up there.
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "snact.mdb"
        mFormInfo.AcctFileCaption = "南北帐套文件 (snact.mdb)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "南北数据文件(*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    '==================================================================================================
    Public Overloads Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHandle
        Dim sName, sPara As String
        Dim arrName As New Hashtable
        Dim arrReturn As New ArrayList

        sName = ""
        ' DisplayName from the package's uninstall registry key; the default "" means it is not
        ' installed, and the method then returns an empty list.
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\南北财务软件", "DisplayName", "")

        If sName <> "" Then
            ' The list holds at most one Hashtable, with keys sName and sPara.
            sPara = clsComm.xGetUninstallPath(sName, "-f")


            arrName = New Hashtable()
            arrName.Add("sName", sName)
            arrName.Add("sPara", sPara)
            arrReturn.Add(arrName)
        End If
        Return arrReturn

' After the message the function ends without a Return, so the caller gets Nothing.
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '==================================================================================================
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to ErrHandle, which returns bReturn as it stands, so a failure counts as
        ' not found.
        On Error GoTo ErrHandle
        Dim bReturn As Boolean = False
        Dim i As Integer
        Dim sFile As String
        ' StartPara is taken as a folder. For example "D:\Fin" becomes "D:\Fin\" and then
        ' "D:\Fin\snact.mdb". An empty StartPara returns False.
        If StartPara <> "" Then
            sFile = StartPara
            If Strings.Right(sFile, 1) <> "\" Then
                sFile = sFile & "\"
            End If
            sFile = sFile & "snact.mdb"

            ' Only an existing file is accepted; it becomes the account file and is shown in
            ' cobServer.
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                bReturn = True
                cobServer.Text = sFile
            End If
        End If
ErrHandle:
        Return bReturn

    End Function


    '==================================================================================================
    Public Function OnLoadAcctFile() As DataTable
        On Error GoTo ErrHandle

        Dim tbData As New DataTable
        Dim tbReturn As DataTable
        Dim sConn As String
        Dim sSQL As String

        Dim acctData As DataTable
        Dim rw As DataRow
        Dim iRow As Integer


        ' tbReturn keeps the empty table created above. The failure paths return it, not the query
        ' result, so OnLoadTree loops over zero rows.
        tbReturn = tbData

        ' Opens the account-set file named in cobServer, not mAcctFile.
        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, cobServer.Text, "", "", "", "", "", "", "", "")
        sSQL = "SELECT id"
        ' Display column is id|Name(FName); for id 3, Name "A" and FName "B" it gives "3|A(B)".
        ' iniTranPar later takes the text after the bar as the company name.
        sSQL = sSQL & " ,CSTR(id) + '|' + [Name] + '(' + FName + ')'"
        sSQL = sSQL & ",FName,Path,dbname "
        sSQL = sSQL & " from Act"
        sSQL = sSQL & " order by id"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tbData = mFormInfo.MyP8Client.GetDataTable()

        ' Same column order as OnLoadDataFile, so OnLoadTree (DispName at 7) and the path code
        ' (Path at 2, DBName at 3) work for both styles.
        acctData = New DataTable
        acctData.TableName = "AcctData"
        acctData.Columns.Add("ZtBh")
        acctData.Columns.Add("ZtName")
        acctData.Columns.Add("Path")
        acctData.Columns.Add("DBName")
        acctData.Columns.Add("DBType")
        acctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        acctData.Columns.Add("UID")
        acctData.Columns.Add("PWD")
        acctData.Columns.Add("DispName")

        If tbData.Rows.Count > 0 Then

            For iRow = 0 To tbData.Rows.Count - 1
                ' Rows whose id formats to an empty string are skipped.
                If clsComm.xFormat(tbData.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    rw = acctData.NewRow
                    rw.Item("ZtBh") = clsComm.xFormat(tbData.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                    ' Act columns by position: 0 id, 1 display text, 2 FName, 3 Path, 4 dbname.
                    rw.Item("ZtName") = clsComm.xFormat(tbData.Rows(iRow).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                    rw.Item("Path") = clsComm.xFormat(tbData.Rows(iRow).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                    rw.Item("DBName") = clsComm.xFormat(tbData.Rows(iRow).Item(4), clsComm.iDataFormat.iString, Nothing, 0)
                    rw.Item("DBType") = m_DataBaseType
                    ' User and password come from the form's text boxes at load time and are
                    ' stored in each row.
                    rw.Item("UID") = txtUID.Text
                    rw.Item("PWD") = txtPWD.Text
                    rw.Item("DispName") = clsComm.xFormat(tbData.Rows(iRow).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    acctData.Rows.Add(rw)
                End If
            Next

            Return acctData
        Else
            MsgBox("没有搜索到南北财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return tbReturn
        End If

        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return tbReturn
    End Function

    '==================================================================================================
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Builds a one-row AcctData table for a single database file, with the same columns as
        ' OnLoadAcctFile.
        Dim acctData As DataTable
        Dim rSelect As DataRow
        acctData = New DataTable
        acctData.TableName = "AcctData"
        acctData.Columns.Add("ZtBh")
        acctData.Columns.Add("ZtName")
        acctData.Columns.Add("Path")
        acctData.Columns.Add("DBName")
        acctData.Columns.Add("DBType")
        acctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        acctData.Columns.Add("UID")
        acctData.Columns.Add("PWD")
        acctData.Columns.Add("DispName")


        ' An empty argument falls back to mFormInfo.DataFile. If that path does not exist as a
        ' file, the table is returned with no rows.
        If sFile = "" Then sFile = mFormInfo.DataFile

        If System.IO.File.Exists(sFile) Then
            rSelect = acctData.NewRow
            ' A single file always gets account number "0001". Its file name without extension is
            ' both the name and the display text, and DBName holds the full path used for the
            ' connection.
            rSelect.Item("ZtBh") = "0001"
            rSelect.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            rSelect.Item("Path") = clsFile.GetParentPath(sFile)
            rSelect.Item("DBName") = sFile
            rSelect.Item("DBType") = m_DataBaseType
            rSelect.Item("UID") = txtUID.Text
            rSelect.Item("PWD") = txtPWD.Text
            rSelect.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)
            acctData.Rows.Add(rSelect)
        End If
        Return acctData

    End Function

    '==================================================================================================
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim tbData As New DataTable
        Dim iBeg As Integer
        Dim iEnd As Integer

        ' The base form is called with zero years before the query and again with the range found.
        ' If nothing is found, iBeg and iEnd stay 0.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle

        ' Month 0 rows are left out. Because the result is sorted, the first row is the earliest
        ' year and the last row the latest.
        sql = "select distinct [year] "
        sql = sql & " from monthlog    "
        sql = sql & " where month >0"
        sql = sql & " order by 1"


        ' Uses m_sConn, so it needs a prior account selection that built the connection string.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tbData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBeg = tbData.Rows(0).Item(0)
            iEnd = tbData.Rows(tbData.Rows.Count - 1).Item(0)

        End If

        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function

ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '==================================================================================================
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim sSQL As String
        Dim tbData As DataTable = Nothing
        Dim arrPeriods As New ArrayList
        Dim i As Integer
        On Error GoTo ErrHandle
        MyBase.OnLoadPeriod(Nothing)
        ' The year comes from the base form's begin year, so the periods listed are those of that
        ' one year.
        CurYear = mFormInfo.iBegYear

        sSQL = "select distinct [month] "
        sSQL = sSQL & " from monthlog"
        sSQL = sSQL & " where [year] = " & CurYear
        sSQL = sSQL & " and month >0"
        sSQL = sSQL & " order by 1"
        ' ConnectionString is not set here. The call relies on OnLoadYear having just set it to
        ' m_sConn, which is why OnLoadTreeItem calls OnLoadYear first.
        mFormInfo.MyP8Client.CommandText = sSQL

        tbData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' Each distinct month above 0 becomes one period in ascending order; none are added
            ' when nothing is found.
            For i = 0 To tbData.Rows.Count - 1
                arrPeriods.Add(tbData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrPeriods)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '==================================================================================================
#End Region
#Region "import"
    '==================================================================================================
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim tbData As DataTable = Nothing
        Dim ojbNode As TreeNode
        Dim i As Integer

        ' Account-set style lists every account in snact.mdb; otherwise the chosen data file
        ' becomes one node.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then
            tbData = OnLoadAcctFile()
        Else
            tbData = OnLoadDataFile(CType(sFile, String))
        End If


        For i = 0 To tbData.Rows.Count - 1
            ' Column 7 is DispName. The row goes into Tag, and OnLoadTreeItem, GetNode and
            ' iniTranPar only act on nodes whose Tag is a DataRow.
            ojbNode = Me.TVItems.Nodes.Add(tbData.Rows(i).Item(7))
            ojbNode.Tag = (tbData.Rows(i))
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)

        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    '==================================================================================================
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sName As String = ""
        Dim sPath As String = ""
        ' Nodes without a DataRow tag are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            txtCustName.Text = e.Text

            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then

                ' Resolves the account's Path against the folder of the account-set file. With
                ' mAcctFile "D:\Fin\snact.mdb", ".\data" becomes "D:\Fin\data" and "." becomes
                ' "D:\Fin\". Drive and UNC paths stay as they are, a path starting with one
                ' backslash gets that file's drive, and any other name is kept unchanged.
                sPath = clsFile.GetParentPath(mFormInfo.mAcctFile) + "\"
                sName = vAcct.Item(2)
                If Strings.Left(sName, 2) = ".\" Then
                    sName = sPath + Mid(sName, 3)
                ElseIf sName = "." Then
                    sName = sPath
                ElseIf Mid(sName, 2, 1) = ":" Then
                    sName = sName
                ElseIf Strings.Left(sName, 2) = "\\" Then
                    sName = sName
                ElseIf Strings.Left(sName, 1) = "\" Then
                    sName = Strings.Left(sPath, 2) + "\" + sName
                End If
                ' A trailing backslash is ensured before DBName is appended, giving the full
                ' database path.
                If Strings.Right(sName, 1) <> "\" Then
                    sName = sName + "\"
                End If
                sName = sName & vAcct.Item(3)

            Else
                ' In data-file style DBName already holds the full path.
                sName = vAcct.Item(3)
            End If



            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            ' Years must load before periods; see OnLoadPeriod.
            Me.OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk taking a TreeView or a TreeNode late-bound, since both expose Nodes. A
    ''' checked leaf with a DataRow tag is exported at once through iniTranPar; every other node is
    ''' searched through its children, so a checked parent with children is not itself exported. The
    ''' value of the inner calls is discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node1 As TreeNode
        For Each node1 In e.Nodes
            If node1.Checked AndAlso node1.Nodes.Count = 0 AndAlso node1.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Me.iniTranPar(node1)
            Else
                GetNode(node1)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets up one account for transfer: company name, connection string, then the base batch run.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Dim sDefPath As String = ""
        Dim sName As String = ""

        vAcct = e.Tag
        ' Takes the text after the first bar, so "3|A(B)" gives "A(B)"; data-file nodes, which
        ' have no bar, use the whole text.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then

            ' Resolves the path with the same rules as OnLoadTreeItem, which should be changed
            ' together with it.
            sDefPath = clsFile.GetParentPath(mFormInfo.mAcctFile) + "\"

            sName = vAcct.Item(2)
            If Strings.Left(sName, 2) = ".\" Then
                sName = sDefPath + Mid(sName, 3)
            ElseIf sName = "." Then
                sName = sDefPath
            ElseIf Mid(sName, 2, 1) = ":" Then
                sName = sName
            ElseIf Strings.Left(sName, 2) = "\\" Then
                sName = sName
            ElseIf Strings.Left(sName, 1) = "\" Then
                sName = Strings.Left(sDefPath, 2) + "\" + sName
            End If
            If Strings.Right(sName, 1) <> "\" Then
                sName = sName + "\"
            End If
            sName = sName & vAcct.Item(3)
        Else
            sName = vAcct.Item(3)
        End If

        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")


        ' The query client is pointed at this account before the batch starts. The export queries
        ' never set ConnectionString themselves, though the fn_ helpers reset it to the same
        ' m_sConn.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()

    End Function

    '==================================================================================================
    Public Overrides Function OnTranProc() As Boolean
        ' Stops when the base form's input check fails, before any progress bar exists.
        If OnCheckInput() = False Then Exit Function

        ' A new single-bar progress object is shared with the base form through TranPgr. Its step
        ' total comes from clsProStep, and each export step adds one.
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim mClsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mClsProStep.OnGetSetp(), 0)
        ' Exports every checked account in tree order, then lets the base form finish the batch.
        Call GetNode(TVItems)

        OnTranBatchOK()

    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the user's selected export file types include this type.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#Region "OnMyTranProc"
    '==================================================================================================
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        ' Year and range come from the base form for the account being exported; the define file
        ' gets the period count, e.g. periods 1 to 3 give 3.
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath '形成本年的导出数据文件存放路径，并且让它继承父窗体
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                              (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        ' The later steps read the item keys. They start with the nine keys where they are
        ' declared, so the project-type file need not be selected.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If (CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)) AndAlso Not OnTranPeriod() Then Exit Function
            If (CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)) AndAlso Not OnTranProjectType() Then Exit Function
            If (CheckExportFile(clsExportTran.eExportFileType.iExportProject)) AndAlso Not OnTranProject() Then Exit Function
            If (CheckExportFile(clsExportTran.eExportFileType.iExportAccount)) AndAlso Not OnTranAccount() Then Exit Function
            If (CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)) AndAlso Not OnTranGLBal() Then Exit Function
            If (CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
#End Region
    '==================================================================================================
#End Region
#Region "tranData"
    ''' <summary>
    ''' Writes one row per period: the month number, its begin date and its end date.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        sSQL = "SELECT [month]"
        ' Begin date is year CurYear plus byear, month bmonth, day bday. Nulls fall back to offset
        ' 0, the period's own month and day 1, so byear -1 puts a begin in the previous year.
        sSQL = sSQL & ",dateserial(" & CurYear & " + iif(isnull(byear),0,byear),iif(isnull(bmonth),[month],bmonth),iif(isnull(bday),1,bday))"
        ' With eday null, the end is day 1 of the end month plus one month minus one day, i.e.
        ' that month's last day; for month 2 that is day 28 or 29. Otherwise the given eday is
        ' used.
        sSQL = sSQL & ",iif(isnull(eday)"
        sSQL = sSQL & ",dateadd('m',1,dateserial(" & CurYear & " + iif(isnull(eyear),0,eyear), iif(isnull(emonth),[month],emonth),1) ) -1"
        sSQL = sSQL & ",dateserial(" & CurYear & " + iif(isnull(eyear),0,eyear),iif(isnull(emonth),[month],emonth),eday)"
        sSQL = sSQL & " )"
        sSQL = sSQL & " From [month]"
        sSQL = sSQL & " where [month] >0"
        sSQL = sSQL & " Order by 1 "
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    '==================================================================================================
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' vProjKey and iMaxProjectCount also start with these nine keys where they are declared.
        ' The project, account, balance and voucher exports read both.
        iMaxProjectCount = 9

        ' This appends the same nine keys after the nine from the declaration. The loop below and
        ' all later steps read only indexes 0 to iMaxProjectCount-1, which are the declared ones.
        vProjKey.Add("B")
        vProjKey.Add("C")
        vProjKey.Add("D")
        vProjKey.Add("E")
        vProjKey.Add("G")
        vProjKey.Add("H")
        vProjKey.Add("I")
        vProjKey.Add("N")
        vProjKey.Add("S")

        ' Reads the caption of each item table. For example TBLNAME 'bcode' gives key 'B' through
        ' UCase of its first letter.
        sSQL = "SELECT UCase(left(TBLNAME,1)),TBLEXPL"
        sSQL = sSQL & " from tbldef"
        sSQL = sSQL & " where TBLNAME in ("
        For i = 0 To iMaxProjectCount - 1
            If i > 0 Then sSQL = sSQL & ","
            sSQL = sSQL & " '" & LCase(vProjKey(i)) & "code'"
        Next
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True


    End Function

    '==================================================================================================
    Private Function OnTranProject() As Boolean
        ' Builds one UNION ALL branch per key over table XCODE: key letter, code, name, parent
        ' code, level and a detail flag.
        Dim SqlFieldLen As String
        Dim sSql_Select As String = ""
        OnTranProject = False

        sSql_Select = ""
        For i = 0 To iMaxProjectCount - 1
            ' Level code lengths joined by commas, such as "2,2,3"; a value without a comma means
            ' at most one level.
            SqlFieldLen = fn_CodeLen(vProjKey(i) & "CODE")
            If sSql_Select <> "" Then
                sSql_Select = sSql_Select + vbCrLf + " union all" + vbCrLf
            End If
            sSql_Select = sSql_Select & " SELECT '" & vProjKey(i) & "'"
            sSql_Select = sSql_Select & "," & vProjKey(i) & "CODE"
            sSql_Select = sSql_Select & "," & vProjKey(i) & "NAME"

            ' For multi-level codes the clsComm helpers derive the parent and detail flag from the
            ' lengths, and LEVL 0 is exported as 1.
            If InStr(1, SqlFieldLen, ",") <> 0 Then
                sSql_Select = sSql_Select + "," + clsComm.xGetParentCode(m_DataBaseType, vProjKey(i) & "CODE", SqlFieldLen, ",")
                sSql_Select = sSql_Select & "," & DBExpand.xSQL_Case(m_DataBaseType, "LEVL=0", "1", "LEVL")
                sSql_Select = sSql_Select & "," + clsComm.xIsDetailCode(m_DataBaseType, vProjKey(i) & "CODE", SqlFieldLen, ",")
            Else
                ' A single-level code has no parent, level 1 and is always detail.
                sSql_Select = sSql_Select & ",''"
                sSql_Select = sSql_Select & ",1"
                sSql_Select = sSql_Select & ",1"
            End If

            sSql_Select = sSql_Select & " FROM  " & vProjKey(i) & "CODE"
            ' Rows whose code is a single space are left out.
            sSql_Select = sSql_Select & " WHERE " & vProjKey(i) & "CODE <> ' '"
        Next
        ' The ORDER BY closes the whole union, sorting by key letter and then by code.
        sSql_Select = sSql_Select + " ORDER BY 1,2"
        ' Any || in the generated text becomes + on engines other than Informix.
        If m_DataBaseType <> DBExpand.eDataBaseType.eDB_Informix Then
            sSql_Select = Replace(sSql_Select, "||", "+")
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                                           mFormInfo.MyP8Client, sSql_Select, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    '==================================================================================================
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT ACODE"
        sSQL = sSQL & ",ANAME"
        sSQL = sSQL & ",TYPE"
        sSQL = sSQL & ",DC"
        ' Item-count column: 1 if blevl is above 0, plus 1 for each key from 1 on whose property
        ' bit is set on the account. For example, blevl 2 with the C and N bits set gives 3.
        sSQL = sSQL & ",iif(iif(isnull(blevl),0,blevl)>0,1,0)"

        ' fn_Property runs one query per key in each of the two loops.
        For i = 1 To iMaxProjectCount - 1
            sSQL = sSQL & " + " & DBExpand.xSQL_Case(m_DataBaseType, "(property band " & fn_Property(vProjKey(i)) & ") <>0 ", "1", "0")
        Next
        ' Then one column per key: the key letter when the account uses it, else NULL, with B tied
        ' to blevl.
        sSQL = sSQL & ",iif(iif(isnull(blevl),0,blevl)>0, 'B',NULL)"
        For i = 1 To iMaxProjectCount - 1
            sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "(property band " & fn_Property(vProjKey(i)) & ") <> 0", "'" & vProjKey(i) & "'", "NULL")
        Next
        sSQL = sSQL & " FROM ACODE"
        sSQL = sSQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    '==================================================================================================
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        ' One style exports a balance row per account and period; the other exports only opening
        ' balances by item.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Each period gets its own query. The exporter's append flag is i > BegPeriod, so the
            ' first period starts the file and the rest append; BegPeriod 3 to EndPeriod 5 writes
            ' periods 3, 4 and 5.
            For i = BegPeriod To EndPeriod
                sSQL = "SELECT acode,MAX(rmonth),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                sSQL = sSQL & "  FROM ( "

                ' The first branch sums the debit and credit amounts and quantities of month i.
                sSQL = sSQL & "  SELECT a.acode as acode,"
                sSQL = sSQL & CStr(i) & " as rmonth "
                sSQL = sSQL & ", 0 as qcye"
                sSQL = sSQL & ", 0 as qcsl"
                sSQL = sSQL & ", SUM(rmbdebit) as ljjfje"
                sSQL = sSQL & ", SUM(rmbcredit) as ljdfje"
                sSQL = sSQL & ", SUM(qtydebit) as ljjfsl"
                sSQL = sSQL & ", SUM(qtycredit) as ljdfsl"
                sSQL = sSQL & "  FROM " & fn_TBName("balance b")
                sSQL = sSQL & "," & fn_TBName("acode a")
                sSQL = sSQL & "," & fn_TBName("acode k")
                sSQL = sSQL & " where b.year= " & CurYear
                sSQL = sSQL & " and b.month=" & i
                sSQL = sSQL & " and b.acode=k.acode"
                ' Rolls each balance row k up to every account a whose code is a prefix of k's
                ' code, so a parent account gets the totals of all its sub-accounts.
                sSQL = sSQL & " and a.acode = " + DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(Me.m_DataBaseType, "a.acode"))
                sSQL = sSQL & " GROUP BY a.acode,b.month  "

                sSQL = sSQL & " UNION "

                ' The second branch takes month i-1's balance as the opening balance, turned to
                ' the parent's side. A child with the same direction counts +1, else -1, so a
                ' credit child balance of 50 under a debit parent adds -50.
                sSQL = sSQL & "  SELECT a.acode as acode,"
                sSQL = sSQL & CStr(i) & " as rmonth "
                sSQL = sSQL & ",SUM(b.rmbbalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
                sSQL = sSQL & ",SUM(b.qtybalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
                sSQL = sSQL & ", 0 as ljjfje"
                sSQL = sSQL & ", 0 as ljdfje"
                sSQL = sSQL & ", 0 as ljjfsl"
                sSQL = sSQL & ", 0 as ljdfsl"
                sSQL = sSQL & "  FROM " & fn_TBName("balance b")
                sSQL = sSQL & "," & fn_TBName("acode a")
                sSQL = sSQL & "," & fn_TBName("acode k")
                sSQL = sSQL & " where b.year= " & CurYear
                sSQL = sSQL & " and b.month=" & i - 1
                sSQL = sSQL & " and b.acode=k.acode"
                sSQL = sSQL & " and a.acode = " + DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(Me.m_DataBaseType, "a.acode"))
                sSQL = sSQL & " GROUP BY a.acode,b.month) n  "


                ' The outer query merges both branches per account. MAX(rmonth) is i, since both
                ' branches carry i.
                sSQL = sSQL & vbCrLf & " group by acode order by 1"
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' First branch: rolled-up, sign-turned opening balance at BegPeriod-1 for every
            ' account, with blank item columns.
            sSQL = "SELECT a.acode"
            ' The iMaxProjectCount blanks give 12 columns here, matching acode, 9 item columns and
            ' 2 sums in the second branch.
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & ",''"
            Next
            sSQL = sSQL & ",SUM(b.rmbbalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sSQL = sSQL & ",SUM(b.qtybalance * " & DBExpand.xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ")"
            sSQL = sSQL & " FROM " & fn_TBName("balance b")
            sSQL = sSQL & "," & fn_TBName("acode a")
            sSQL = sSQL & "," & fn_TBName("acode k")
            sSQL = sSQL & " where b.year= " & CurYear
            sSQL = sSQL & " and b.month=" & BegPeriod - 1
            sSQL = sSQL & " and b.acode=k.acode"
            sSQL = sSQL & " and a.acode = " + DBExpand.xSQL_SubString(m_DataBaseType, "k.acode", 1, DBExpand.xSQL_Len(Me.m_DataBaseType, "a.acode"))
            sSQL = sSQL & " GROUP BY a.acode"

            sSQL = sSQL & vbCrLf & " union all" & vbCrLf
            ' Second branch: raw balances of accounts that carry items, per item combination. A
            ' code of a single space becomes the placeholder string, and keys the account does not
            ' use become NULL.
            sSQL = sSQL & " SELECT a.acode"
            sSQL = sSQL & ",iif(iif(isnull(a.blevl),0,a.blevl)>0, iif(b.bcode = ' ','无',b.bcode),NULL)"
            For i = 1 To iMaxProjectCount - 1
                sSQL = sSQL & ",iif((a.property band " & fn_Property(vProjKey(i)) & ")<>0, iif(b." & vProjKey(i) & "code = ' ','无', b." & vProjKey(i) & "code), NULL)"

            Next
            sSQL = sSQL & ",sum(b.rmbbalance)"
            sSQL = sSQL & ",sum(b.qtybalance)"
            sSQL = sSQL & " FROM balance b"
            sSQL = sSQL & " inner join acode a on b.acode = a.acode"
            sSQL = sSQL & " Where b.[year]= " & CurYear
            sSQL = sSQL & " and b.[month]=" & BegPeriod - 1
            ' Keeps only accounts with blevl above 0 or at least one item property bit.
            sSQL = sSQL & " and (iif(isnull(a.blevl),0,a.blevl)>0"
            For i = 1 To iMaxProjectCount - 1
                sSQL = sSQL & " or (a.property band " & fn_Property(vProjKey(i)) & ")<>0"
            Next
            sSQL = sSQL & ")"
            sSQL = sSQL & " group by a.acode,a.blevl,a.property"
            For i = 0 To iMaxProjectCount - 1
                sSQL = sSQL & ",b." & vProjKey(i) & "code"
            Next
            sSQL = sSQL & vbCrLf & " order by 1"
            ' Sorted by account and then by each item column, ORDER BY 1 to 10 with nine keys.
            For i = 0 To iMaxProjectCount - 1
                sSQL = sSQL & "," & (i + 1)
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()

        Return True

    End Function

    '==================================================================================================
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = ""
        ' One row per voucher line in the selected months; the first column is always NULL.
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.vdate"
        sSQL = sSQL & ",m.[month]"
        sSQL = sSQL & ",t.vname"
        sSQL = sSQL & ",m.vno"
        sSQL = sSQL & ",m.vappendix"
        sSQL = sSQL & ",b.acode"
        ' Item columns follow the same rules as the balance export's second branch.
        sSQL = sSQL & ",iif(iif(isnull(a.blevl),0,a.blevl)>0, iif(b.bcode = ' ','无',b.bcode),NULL)"
        For i = 1 To iMaxProjectCount - 1
            sSQL = sSQL & ",iif((a.property band " & fn_Property(vProjKey(i)) & ")<>0, iif(b." & vProjKey(i) & "code = ' ','无', b." & vProjKey(i) & "code), NULL)"

        Next
        sSQL = sSQL & ",b.expl"
        ' vdc 1 puts the amount and quantity in the debit columns, -1 in the credit columns; other
        ' values give 0 in both.
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0")
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0")
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0")
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0")
        sSQL = sSQL & ",m.vPrepare"
        sSQL = sSQL & " from ((hvoucher m"
        sSQL = sSQL & "  inner join vtype t on t.vtype = m.vtype"
        sSQL = sSQL & ") inner join ivoucher b on b.[year]=m.[year] and b.[month] = m.month and b.vtype = m.vtype and b.vno = m.vno"
        sSQL = sSQL & ") inner join acode a on b.acode = a.acode"
        sSQL = sSQL & " Where m.[year] =" & CurYear
        sSQL = sSQL & " and ( m.[month] between " & BegPeriod & " and " & EndPeriod & ") "
        ' Ordered by month, voucher type, number and line, so the lines of each voucher stay
        ' together.
        sSQL = sSQL & " Order by m.[month],m.vtype,m.vno,b.ino"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    '==================================================================================================
#End Region

#Region "SubProcedure"
    '==================================================================================================
    Private Function fn_Property(ByVal tbKey As String) As Long
        ' Returns the PROPERTY bit mask of field "xcode" from BFIELD. It returns 0 when the field
        ' is missing or the query fails, and a mask of 0 makes the callers' band test false, so
        ' the key is treated as unused.
        On Error GoTo ErrHandle
        Dim sSQL As String
        Dim tbData As New DataTable
        fn_Property = 0

        sSQL = "select PROPERTY"
        sSQL = sSQL & " from " & fn_TBName("BFIELD")
        sSQL = sSQL & " where FIELDNAME = '" & LCase(tbKey) & "code'"
        sSQL = sSQL & " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tbData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then Return 0
        Return CommLib.clsComm.xFormat(tbData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)

        Exit Function

ErrHandle:
    End Function

    '==================================================================================================
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Informix names get the mDBName prefix. The calls here pass the alias inside the name, as
        ' in "balance b", so sAliasName stays empty.
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Informix Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    '==================================================================================================
    Private Function fn_UserName() As String
        ' Returns the defname of the defs row with sysid 1 and deftype 0, or "" when there is
        ' none. On a query error it returns Nothing.
        On Error GoTo ErrHandle
        Dim sSQL As String
        Dim tbData As New DataTable
        sSQL = "SELECT defname "
        sSQL = sSQL & " from " & fn_TBName("defs")
        sSQL = sSQL & " where sysid=1"
        sSQL = sSQL & " and deftype=0"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tbData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then Return ""
        Return CommLib.clsComm.xFormat(tbData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        Exit Function

ErrHandle:
    End Function

    '====================================================================================================================================
    Private Function fn_CodeLen(ByVal tbName As String) As String
        On Error GoTo ErrHandle
        Dim sSQL As String
        Dim iRowCount As Integer
        Dim sReturn As String = ""
        Dim iRow As Integer
        Dim tbData As New DataTable
        ' Lengths per code level for one item table, ordered by LevlID.
        sSQL = "select LevlID,CodeLen"
        sSQL = sSQL & " from codelevl"
        sSQL = sSQL & " where TBLID in ("
        sSQL = sSQL & " select TBLID "
        sSQL = sSQL & " from tbldef"
        sSQL = sSQL & " where TBLNAME ='" & LCase(tbName) & "'"
        sSQL = sSQL & " )"
        sSQL = sSQL & " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tbData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then
        Else
            For iRow = 0 To tbData.Rows.Count - 1
                ' A row with LevlID below 2 starts the string again and later rows append ",
                ' length". Rows (1,2),(2,2),(3,3) give "2,2,3", and no rows give "".
                If tbData.Rows(iRow).Item(0) < 2 Then
                    sReturn = clsComm.xFormat(tbData.Rows(iRow).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
                Else
                    sReturn = sReturn & "," & clsComm.xFormat(tbData.Rows(iRow).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
                End If

            Next
        End If
        Return sReturn
        Exit Function
ErrHandle:
    End Function

#End Region

End Class
