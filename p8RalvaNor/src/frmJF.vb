' Implements an import form that reads general-ledger data from a set of accounting databases and
' writes it to export files through the inherited form's exporter. Accounts come from one of three
' sources: an INI account file, a single data folder, or the database names listed on a server.
' Each account becomes a tree node that carries its DataRow. Selecting a node builds m_sConn,
' which the year and period loaders then query. A batch export walks the checked nodes, repoints
' the shared client at each account's database, and runs the period, project-type, project,
' account, balance and voucher steps in that fixed order.
Option Strict Off
Option Explicit On

Public Class frmJF
	Inherits p8Form.frmP8Form
	
	''' <summary>
	''' Holds the settings handed to the base form in OnP8Start, and owns the MyP8Client whose
	''' ConnectionString every query method overwrites before it runs.
	''' </summary>
	Private mFormInfo As New p8Form.clsForm
	Private m_sFile As String = ""
	''' <summary>
	''' The DataRow of the account last selected or exported; column 2 of that row holds the
	''' database name.
	''' </summary>
	Private vAcct As DataRow
	Private pAvi As CommLib.clsProgress
	Private lPeriodCount As Integer
	Private lDays As Integer
	Private CurYear As Integer
	Private BegPeriod As Integer
	Private EndPeriod As Integer
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
	Private iExportInfo As System.Collections.ArrayList
	''' <summary>
	''' The number of auxiliary columns (customer, department, item) that the account, balance and
	''' voucher exports pass to the exporter and that OnTranGLBal pads its blank columns to.
	''' </summary>
	Private iMaxProjectCount As Integer = 3
	Private vItem As DataTable
	Private sItemValue As String
	''' <summary>
	''' Connection string for the current account's database; OnLoadTreeItem or iniTranPar must set
	''' it before OnLoadYear or OnLoadPeriod can query.
	''' </summary>
	Private m_sConn As String
	Private sBegPeriod As String
	Private mDBName As String = ""

    ''' <summary>
    ''' Copies the shared year, period range and export list into fields before the designer builds
    ''' the controls; OnMyTranProc copies them again at export time, so the values read here only
    ''' serve until an export starts.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        '该调用是设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化。
    End Sub
	
	''' <summary>
	''' Calls the base start once with Nothing, fills mFormInfo, then calls it again with the filled
	''' settings. Collection is from a database, finance export is the only export kind offered, and
	''' SQL Server is preselected among four database types.
	''' </summary>
	Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
		Call MyBase.OnP8Start(Nothing)
		
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_Sybase}

        '手动选择数据库类型
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        ' m_DataBaseType is the copy the SQL builders read; OnLoadTree refreshes it from mFormInfo
        ' whenever the tree is reloaded.
        m_DataBaseType = mFormInfo.eDataBaseType

        '选择帐套文件地址 
        mFormInfo.AcctUsePath = False
        ' The account file is chosen by name rather than by path, while the data source is chosen
        ' as a folder path.
        mFormInfo.AcctFile = "JFSoft.INI"
        mFormInfo.AcctFileCaption = "帐套文件(JFSoft.INI)"

        '选择帐套数据存放路劲
        mFormInfo.DataUsePath = True
        mFormInfo.DataFileCaption = "数据路径"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No automatic search is performed; the caller always receives an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Dim iArrReturn As New System.Collections.ArrayList

        Return iArrReturn
    End Function

    ''' <summary>
    ''' Returns True only when the start parameter names a folder that contains the account INI
    ''' file, in which case that full path becomes the account file. An empty parameter or any error
    ''' returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo Err_Line

        Dim bolReturn As Boolean = False

        If StartPara = "" Then Return bolReturn

        Dim sFile As String = StartPara & "\" & "JFSoft.INI"

        If System.IO.File.Exists(sFile) = True Then
            mFormInfo.AcctFile = sFile
            bolReturn = True
        End If

Err_Line:
        Return bolReturn
    End Function

    ''' <summary>
    ''' Builds one account row per INI section that has a non-empty Name key. If any read fails, the
    ''' error is shown and the function returns Nothing, which OnLoadTree treats as no accounts.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        On Error GoTo Err_Line

		Dim index As Integer
        Dim siArr As New Object
		Dim sItem As String
		Dim sTmpItem As String
        Dim myRow As DataRow
        Dim r_Data As DataTable

        sItem = ""
        sTmpItem = ""

        r_Data = New DataTable
        r_Data.TableName = "AcctData"
        r_Data.Columns.Add("ZtBh")
        r_Data.Columns.Add("ZtName")
        r_Data.Columns.Add("Database")
        r_Data.Columns.Add("ServerName")
        r_Data.Columns.Add("DBType")
        ' The DBType column is typed as the database-type enum so that later comparisons and the
        ' display-name formatting work on enum values rather than on text.
        r_Data.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        r_Data.Columns.Add("DispName")
        r_Data.Columns.Add("UserName")
        r_Data.Columns.Add("PassWord")

        ' xReadProFileSectionNames fills siArr and returns the section count, so a file with no
        ' sections skips the loop and returns an empty table.
        For index = 0 To CommLib.DBExpand.xReadProFileSectionNames(sFile, siArr) - 1
            sItem = siArr(index)
            sTmpItem = CommLib.DBExpand.xReadProFile(sFile, sItem, "Name")
            If sTmpItem <> "" Then
                myRow = r_Data.NewRow
                ' The account number is the last two characters of the section name, e.g. a
                ' section named X05 gives 05.
                myRow("ZtBh") = Strings.Right(sItem, 2)
                myRow("ZtName") = sTmpItem
                ' The INI DBType text is upper-cased before matching, so mssql and MSSQL both map
                ' to SQL Server. Any other value leaves DBType unset.
                Select Case UCase(CommLib.DBExpand.xReadProFile(sFile, sItem, "DBType"))
                    Case "STANDARD"
                        myRow("DBType") = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
                    Case "MSSQL"
                        myRow("DBType") = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
                    Case "ORACLE"
                        myRow("DBType") = CommLib.DBExpand.eDataBaseType.eDB_Oracle
                    Case "SYBASE"
                        myRow("DBType") = CommLib.DBExpand.eDataBaseType.eDB_Sybase
                End Select
                myRow("ServerName") = CommLib.DBExpand.xReadProFile(sFile, sItem, "DBServer")
                ' File-based databases store a full path, made of the DBServer folder and the
                ' DBName joined by a backslash; server databases keep DBName alone.
                If myRow("DBType") = CommLib.DBExpand.eDataBaseType.eDB_FoxProv Then
                    myRow("Database") = CommLib.DBExpand.xReadProFile(sFile, sItem, "DBServer") & "\" & CommLib.DBExpand.xReadProFile(sFile, sItem, "DBName")
                Else
                    myRow("Database") = CommLib.DBExpand.xReadProFile(sFile, sItem, "DBName")
                End If
                ' The display text takes the form number|name(type name), e.g. 05|Main(...).
                ' iniTranPar later splits on the bar to recover the company name.
                myRow("DispName") = Strings.Right(sItem, 2) & "|" & sTmpItem & "(" & CommLib.DBExpand.xGetDatabaseTypeName(CommLib.clsComm.xFormat(myRow("DBType"), CommLib.clsComm.iDataFormat.iString, Nothing, 0)) & ")"
                myRow("UserName") = CommLib.DBExpand.xReadProFile(sFile, sItem, "UserName")
                myRow("PassWord") = CommLib.DBExpand.xReadProFile(sFile, sItem, "PassWord")
                r_Data.Rows.Add(myRow)
            End If

        Next
        Return r_Data

Err_Line:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Treats the chosen folder as a single account numbered 0001 and named after the folder
    ''' without extension. A missing folder returns Nothing, so the tree stays empty.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim bolReturn As DataTable = Nothing

        '判断帐套数据路径是否存在
        If Not System.IO.Directory.Exists(sFile) Then
            Exit Function
        End If

        Dim myTable As DataTable
        Dim myRow As DataRow

        myTable = New DataTable
        myTable.TableName = "AcctData"
        myTable.Columns.Add("ZtBh")
        myTable.Columns.Add("ZtName")
        myTable.Columns.Add("Database")
        myTable.Columns.Add("ServerName")
        myTable.Columns.Add("DBType")
        myTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        myTable.Columns.Add("DispName")
        myTable.Columns.Add("UserName")
        myTable.Columns.Add("PassWord")

        '判断帐套数据库文件是否存在
        If System.IO.Directory.Exists(sFile) Then
            myRow = myTable.NewRow
            myRow("ZtBh") = "0001"
            myRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            myRow("Database") = sFile
            myRow("ServerName") = cobServer.Text
            myRow("DBType") = Me.m_DataBaseType
            myRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            myRow("UserName") = ""
            myRow("PassWord") = ""
            myTable.Rows.Add(myRow)
        End If

        bolReturn = myTable

        Return bolReturn
    End Function

    ''' <summary>
    ''' Connects to the server's master database and lists the databases returned by xSQL_FindDB for
    ''' comsys, making one account row per non-blank name.
    ''' </summary>
    Function OnLoadAcct() As DataTable

        On Error GoTo Err_Line

        Dim X As Integer

        Dim sConn As String
        Dim r_DataSet As ArrayList

        Dim myTable As DataTable

        Dim myRow As DataRow

        OnLoadAcct = Nothing

        ' bolConWithServer chooses between the server name in the combo box and the separate IP,
        ' instance and port fields; OnLoadTreeItem and iniTranPar repeat the same choice.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn

        r_DataSet = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "comsys", 0)

        ' Only the first table of the result is used, and its first column is read as the database
        ' name.
        X = CType(r_DataSet(0), DataTable).Rows.Count

        myTable = New DataTable
        myTable.TableName = "AcctData"
        myTable.Columns.Add("ZtBh")
        myTable.Columns.Add("ZtName")
        myTable.Columns.Add("Database")
        myTable.Columns.Add("ServerName")
        myTable.Columns.Add("DBType")
        myTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        myTable.Columns.Add("DispName")
        myTable.Columns.Add("UserName")
        myTable.Columns.Add("PassWord")
        OnLoadAcct = myTable

        If X > 0 Then
            For i As Integer = 0 To X - 1
                If CType(r_DataSet(0), DataTable).Rows(i)(0) <> "" Then
                    myRow = myTable.NewRow
                    ' Numbers come from the row index, so a skipped blank name leaves a gap. For
                    ' example, i = 7 gives 007.
                    myRow("ZtBh") = Format(i, "000")
                    myRow("ZtName") = CommLib.clsComm.xFormat(CType(r_DataSet(0), DataTable).Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("ServerName") = cobServer.Text
                    myRow("Database") = CommLib.clsComm.xFormat(CType(r_DataSet(0), DataTable).Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    myRow("DBType") = Me.m_DataBaseType
                    myRow("DispName") = Format(i, "000") & "|" & CommLib.clsComm.xFormat(CType(r_DataSet(0), DataTable).Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    ' Server accounts take the account credentials from mFormInfo, not from the
                    ' login text boxes used for the connection.
                    myRow("UserName") = mFormInfo.AcctUid
                    myRow("PassWord") = mFormInfo.AcctPwd
                    myTable.Rows.Add(myRow)
                End If
            Next
        Else
            Call CommLib.ModPub.MsgBox("无九方财务软件帐套信息!", MsgBoxStyle.Critical, "")
        End If

        Exit Function

Err_Line:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads the TERMCUR value, whose first four characters are a year, and passes the smallest and
    ''' largest years found to the base form. The base is cleared first with 0, 0. A missing or
    ''' empty result shows a message and leaves the year list empty.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Line
        Dim I As Integer
        Dim max, min As Integer
        Dim vPeriod As DataTable
        Dim sSql As String
        vPeriod = New DataTable
        sSql = ""
        ' The starting values are set so that any four-digit year replaces them. For a single
        ' value 2019.12, both min and max become 2019.
        min = 9999
        max = 1000
		
		sSql = " select FValue from " & fn_TBName("glsys", "") & " where FCode = 'TERMCUR' "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        ' The query runs only when CheckSQL succeeds; otherwise vPeriod stays as the empty new
        ' table and the lost-year message is shown.
        If mFormInfo.MyP8Client.CheckSQL Then vPeriod = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(vPeriod) OrElse vPeriod.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

		
        For I = 0 To vPeriod.Rows.Count - 1
            ' Left(…, 4) is text, and Option Strict Off converts it to a number for the comparison
            ' and the assignment.
            If Strings.Left(CType(vPeriod.Rows(I).Item(0), String), 4) < min Then min = Strings.Left(CType(vPeriod.Rows(I).Item(0), String), 4)
            If Strings.Left(CType(vPeriod.Rows(I).Item(0), String), 4) > max Then max = Strings.Left(CType(vPeriod.Rows(I).Item(0), String), 4)
        Next
        MyBase.OnLoadYear(min, max)
        Exit Function
Err_Line:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the periods of the chosen starting year by taking the last two characters of each
    ''' TERMCUR value whose year matches, as the period count.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_Line

        Dim i As Integer
        Dim j As Integer
        Dim sSql As String

        Dim vPeriod As DataTable
        Dim arrPeriods As ArrayList

        ' Clears the base period list before querying, so a failure below leaves it empty instead
        ' of stale.
        MyBase.OnLoadPeriod(Nothing)

        vPeriod = Nothing
        arrPeriods = New ArrayList

        CurYear = mFormInfo.iBegYear

        sSql = " select FValue from " & fn_TBName("glsys", "") & " where FCode = 'TERMCUR'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vPeriod = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(vPeriod) OrElse vPeriod.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For i = 0 To vPeriod.Rows.Count - 1
            If Strings.Left(CType(vPeriod.Rows(i).Item(0), String), 4) = CurYear Then
                ' For a value of 2019.12 and CurYear 2019, j runs from 0 to 11, so periods 1
                ' through 12 are added.
                For j = 0 To CType(Strings.Right(CType(vPeriod.Rows(i).Item(0), String), 2) - 1, Integer)
                    arrPeriods.Add(j + 1)
                Next
            End If
        Next


        MyBase.OnLoadPeriod(arrPeriods)

        Exit Function

Err_Line:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Picks the account source from the database type: file-based types (FoxPro, Sybase) read the
    ''' INI file or the data folder, depending on the collect style, and other types list databases
    ''' on the server. It then makes one top-level node per account and selects the first one.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo Err_Line
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim vAcctData As DataTable = Nothing
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv Or m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase Then
            If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                vAcctData = OnLoadAcctFile(mFormInfo.mAcctFile)
            Else
                vAcctData = OnLoadDataFile(vData)
            End If
        Else
            vAcctData = OnLoadAcct()
        End If
        If IsNothing(vAcctData) Then Exit Sub

        Dim i As Integer
        Dim acctNode As TreeNode

        For i = 0 To vAcctData.Rows.Count - 1
            With TVItems.Nodes
                ' Column 5 is DispName. The whole DataRow goes in Tag, and OnLoadTreeItem and
                ' GetNode test for that DataRow.
                acctNode = .Add(vAcctData.Rows(i)(5))
                acctNode.Tag = vAcctData.Rows(i)
            End With
        Next

        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)
        Exit Sub

Err_Line:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' For an account node, builds the connection to that account's database and reloads years,
    ''' then periods, in that order: OnLoadPeriod reads mFormInfo.iBegYear, which the base form sets
    ''' from the year list.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursively walks every node under e. Each checked leaf whose Tag is a DataRow is handed to
    ''' iniTranPar, so each checked account is exported in turn.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        Dim DefNode As TreeNode

        For Each DefNode In e.Nodes
            If DefNode.Checked = True AndAlso DefNode.Nodes.Count = 0 AndAlso DefNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(DefNode)
            Else
                GetNode(DefNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node's account current. It recovers the company name from the text after the bar
    ''' in the display name, e.g. 05|Main(...) gives Main(...), repoints the shared client at that
    ''' account's database, and starts the base batch export.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        
		vAcct = e.Tag
        mDBName = vAcct(2)
		
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates the input, creates a single-bar progress object shared by all export steps, sizes
    ''' it from the step count, exports each checked account, and then reports the batch as done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vClsStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vClsStep.OnGetSetp, 0)

        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs one account's export. It refreshes the year, period range, path and export list from
    ''' the shared values, writes the definition file, and then runs each selected finance step in
    ''' dependency order. The first step that returns False ends the export.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed here is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function

        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        '====================================================================================
        mExportClass.OnExportOK()

        ' A step that returns False ends the export, so this reports True only once every
        ' step has run.
        Return True

    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear no matter which range was chosen. It returns False if
    ''' the export fails or the user stops the progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim isBln As Boolean = False

        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function


        pAvi.xAddStep()

        isBln = True

        OnTranPeriod = isBln
    End Function

    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""
        Dim isBln As Boolean = False

        ' iMaxProjectCount also starts at 3 where it is declared. The account, balance and voucher
        ' exports read it, and 3 matches the three kinds C, D and I.
        iMaxProjectCount = 3

        '=============================================================================================================================================================
        'Return, Description of Project type
        sSql = ""

        ' Each branch selects constant values with DISTINCT, so a table with rows yields exactly
        ' one kind row (C, D or I) and an empty table yields none.
        sSql = " SELECT distinct 'C','往来' from " & fn_TBName("glcus", "")
        sSql = sSql & vbNewLine & " union all" & vbNewLine
        sSql = sSql & " SELECT distinct 'D','部门' from " & fn_TBName("gldpt", "")
        sSql = sSql & vbNewLine & " union all" & vbNewLine
        sSql = sSql & " SELECT distinct 'I','项目' from " & fn_TBName("glitm", "")
        sSql = sSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        isBln = True

        '==============================================================================================================================================================================================
        OnTranProjectType = isBln
    End Function

    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""
        Dim isBln As Boolean = False

        '==============================================================================================================================================================================================
        'Return, Description of item
        sSql = ""

        ' Each row is the kind code, the code, the description, a blank, and two constant 1
        ' columns. Rows are sorted by kind and then by code, so all C rows come before D and I.
        sSql = sSql & "select 'C',FCode,FDesc,'',1,1 from " & fn_TBName("glcus", "")
        sSql = sSql & vbNewLine & " union all" & vbNewLine
        sSql = sSql & " SELECT 'D',FCode,FDesc,'',1,1 from " & fn_TBName("gldpt", "")
        sSql = sSql & vbNewLine & " union all" & vbNewLine
        sSql = sSql & " SELECT 'I',FCode,FDesc,'',1,1 from " & fn_TBName("glitm", "")
        sSql = sSql & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        isBln = True

        OnTranProject = isBln

    End Function

    ''' <summary>
    ''' Exports the chart of accounts, skipping rows with a blank description, and sorts them by
    ''' account code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sSql As String = ""
        Dim isBln As Boolean = False

        sSql = "SELECT FCode"

        sSql = sSql & ",FDesc"

        '科目ID
        sSql = sSql & "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "FQULT", 1, 1)


        '借方 1:借,-1:贷
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FDC= '借'", 1, -1)


        '往来户科目标志 1:是往来科目代码标志,0:是别的科目或空
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlCus='T'", 1, 0)

        '部门科目标志 1:是部门科目代码标志,0:是别的科目或空
        sSql = sSql & "+" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlDpt='T'", 1, 0)

        '项目科目标志 1:是项目科目代码标志,0:是别的科目或空
        sSql = sSql & "+" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlItm='T'", 1, 0)


        '往来缺省级别('C','','')
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlCus='T'", "'C'", "''")


        '部门缺省级别('C','','')
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlDpt='T'", "'D'", "''")


        '项目缺省级别('C','','')
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "FlItm='T'", "'I'", "''")

        sSql = sSql & " from " & fn_TBName("glacnt", "") & " where FDesc<>''"
        sSql = sSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        isBln = True

        OnTranAccount = isBln

    End Function

    ''' <summary>
    ''' Exports opening balances. When OnIsZZGLBal holds, the exporter is called once per period
    ''' with an empty query. Otherwise one query unions account totals with totals split by
    ''' customer, department and item, for months before BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim isBln As Boolean = False
        Dim i As Integer

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                ' The sixth argument is False only on the first period, which sets the first call
                ' apart from the later ones.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()

        Else

            sSql = " select b.FCode"

            ' Pads the account-level half with one blank per auxiliary kind, so its column count
            ' matches the three code columns of the second half of the union.
            For i = 1 To iMaxProjectCount
                sSql = sSql & ",''"
            Next
            ' Amounts are debit minus credit, flipped to negative for credit-side accounts, so
            ' each balance is positive on the account's normal side.
            sSql = sSql & ",sum(b.FMD-b.FMC) * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.FDC= '借'", 1, -1)
            sSql = sSql & ",sum(b.FQD-b.FQC) * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.FDC= '借'", 1, -1)
            sSql = sSql & " FROM " & fn_TBName("glacntr b", "")
            sSql = sSql & "," & fn_TBName("glacnt a", "")
            ' FMonth is compared as two-digit text: BegPeriod 3 gives FMonth < '03', which covers
            ' periods 01 and 02.
            sSql = sSql & " WHERE b.FMonth < '" & Format(BegPeriod, "00") & "'"
            sSql = sSql & " and a.FCode = b.FCode "
            sSql = sSql & " group by b.FCode,a.FDC"
            sSql = sSql & vbNewLine & " union all" & vbNewLine
            sSql = sSql & " select b.FCode"
            sSql = sSql & ",b.FCusco"
            sSql = sSql & ",b.FDptco"
            sSql = sSql & ",b.FItmco"
            sSql = sSql & ",sum(b.FMD-b.FMC) * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.FDC= '借'", 1, -1)
            sSql = sSql & ",sum(b.FQD-b.FQC) * " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.FDC= '借'", 1, -1)
            sSql = sSql & " FROM " & fn_TBName("glacntr b", "")
            sSql = sSql & "," & fn_TBName("glacnt a", "")
            sSql = sSql & " WHERE b.FMonth < '" & Format(BegPeriod, "00") & "'"
            ' Only accounts with at least one auxiliary flag appear in the detailed half, so
            ' accounts without flags have only their total row.
            sSql = sSql & " and a.FCode = b.FCode and (FlCus='T' or FlDpt='T' or FlItm='T')"
            sSql = sSql & " group by b.FCode,a.FDC"
            sSql = sSql & ",b.FCusco"
            sSql = sSql & ",b.FDptco"
            sSql = sSql & ",b.FItmco"
            sSql = sSql & " order by 1"

            ' Appends the auxiliary columns to the sort, giving order by 1,2,3,4 when
            ' iMaxProjectCount is 3.
            For i = 1 To iMaxProjectCount
                sSql = sSql & "," & (i + 1)
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If

        isBln = True

        OnTranGLBal = isBln
    End Function

    ''' <summary>
    ''' Exports voucher lines in the chosen period range, sorted by term, voucher number and line
    ''' sequence.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim isBln As Boolean = False

        '********************************************************************************************
        '财务部分
        sSql = ""
        sSql = "SELECT NULL"
        '1.年度(1,4)+'-'+2.期间(6,2)+'-'+3天(数)
        sSql = sSql & "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "v.FTerm", 1, 4) & "+'-'+" & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "v.FTerm", 6, 2) & "+'-'+v.FDay"

        ' Replaces + with || for Oracle string concatenation. It runs before any later column is
        ' appended, so only the date expression is changed.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then sSql = Replace(sSql, "+", "||")


        '2.期间(6,2)
        sSql = sSql & "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "v.FTerm", 6, 2)


        '凭证号(1,4), 凭证号重复数(5,4)
        sSql = sSql & "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "v.FNo", 1, 4)
        ' FNo splits into a four-character voucher number and the four characters that follow it.
        sSql = sSql & "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "v.FNo", 5, 4)

        '9. 附件张数(数)
        sSql = sSql & ",v.FAtt"

        '11. 科目代码(20)
        sSql = sSql & ",v.FCode"

        '12. 客户代码(10)
        sSql = sSql & ",v.FCusco"
        '13. 部门代码(10)
        sSql = sSql & ",v.FDptco"
        '14. 项目代码(10)
        sSql = sSql & ",v.FItmco"
        '16. 摘要(40)
        sSql = sSql & ",v.FDig"

        '17. 借方金额(数)
        sSql = sSql & ",v.FMD"

        '18. 贷方金额(数)
        sSql = sSql & ",v.FMC"

        '19. 数量(数)
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "v.FMD<>0", "v.FQTY", "0")

        '20. 数量(数)
        sSql = sSql & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "v.FMC<>0", "v.FQTY", "0")
        sSql = sSql & ",v.FMaker"
        sSql = sSql & " FROM " & fn_TBName("glvch v", "")

        ' Terms compare as yyyy.mm text, e.g. CurYear 2019 with periods 1 to 3 gives '2019.01' to
        ' '2019.03'.
        sSql = sSql & " WHERE v.FTerm between '" & CurYear & "." & Format(BegPeriod, "00") & "' and '" & CurYear & "." & Format(EndPeriod, "00") & "'"

        sSql = sSql & " order by v.FTerm ,v.FNO ,v.FSeq"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        isBln = True

        '********************************************************************************************

        OnTranGLVoucher = isBln
    End Function

    ''' <summary>
    ''' True when the export-file list contains this file type's numeric value. OnMyTranProc uses it
    ''' to skip the steps that were not selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Builds a null-default expression for the current database type, defaulting to 0.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function


    ''' <summary>
    ''' Trims the table name, prefixes it with m_DBName and a dot only for Oracle, and appends the
    ''' alias if one is given. Callers that put the alias inside the table name, such as glacntr b,
    ''' get it through unchanged.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        sTableName = Trim(sTableName)

        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = m_DBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
End Class
