' Lists an accounting system's account sets from Access data files and exports the chosen sets'
' periods, dimension types, dimension items, accounts, balances and vouchers through mExportClass.
' OnLoadTree fills TVItems with one node per account set, and each node's Tag holds an "AcctData"
' DataRow. Selecting a node in OnLoadTreeItem builds m_sConn from that row and loads years, then
' periods. OnTranProc walks the checked leaf nodes through GetNode, and iniTranPar points the
' shared MyP8Client at each set before calling the base batch step. OnMyTranProc writes the export
' files in a fixed order, using CurYear, BegPeriod, EndPeriod, iMaxProjectCount and the progress
' object pAvi shared across the form.
Imports CommLib
Imports SysProg
Imports p8Form

Public Class AccountSyncForm
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' that every query here runs on, so whichever method last set its ConnectionString decides
    ''' which database is read.
    ''' </summary>
    Dim mFormInfo As clsForm = New clsForm()
    ''' <summary>
    ''' Holds the last argument passed to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = ""

    ''' <summary>
    ''' Row of the account set last selected or being exported. Column 2 ("Database") is the path of
    ''' its data file.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. The export methods check xStoped after each file and call xAddStep on
    ''' success, so pAvi must exist before OnMyTranProc runs.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Start from the shared iCurYear/iBegPeriod/iEndPeriod when the form is built and are
    ''' refreshed in OnMyTranProc. OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of dimension columns (customer/department/project codes) that the project, account,
    ''' balance and voucher exports work with.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current account set, built in OnLoadTreeItem or iniTranPar and
    ''' read by OnLoadYear and OnLoadPeriod.
    ''' </summary>
    Dim m_sConn As String
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base is called first with Nothing and again once mFormInfo is filled in, so the second
    ''' call receives the completed settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        Call MyBase.OnP8Start(Nothing)
        ' Only local-file collection, only the financial export and only the Access database type
        ' are offered.
        Me.mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        Me.mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}

        '可以放在公共数据类中进行初始化
        Me.mFormInfo.AcctUsePath = False
        ' The account-set file is matched by exact name and data files by the "*data.mdb" pattern.
        ' Both are picked without a stored path.
        Me.mFormInfo.AcctFile = "anyisys.sys"
        Me.mFormInfo.AcctFileCaption = "安易帐套文件 (anyisys.sys)"
        Me.mFormInfo.DataUsePath = False
        Me.mFormInfo.DataFile = "*data.mdb"
        Me.mFormInfo.DataFileCaption = "安易数据文件 (data.mdb)"
        Call MyBase.OnP8Start(Me.mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns a list of Hashtables with keys "sName" (display text) and "sPara" (folder). The list
    ''' holds one entry at most, and none when the menu lookup returns an empty path.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vRow As Hashtable = New Hashtable
        Dim vTab As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim StrPath As String = ""
        Dim StrSearch As String = ""

        '查找安易帐套信息
        StrPath = ""
        ' Finds the installed program's folder through its Start-menu entry.
        StrPath = clsComm.xOnGet_ProgramMenuItemPath("安易财务V5", "总账")
        If StrPath <> "" Then
            StrSearch = "安易财务V5@(Access)"
            vRow.Add("sName", StrSearch)
            vRow.Add("sPara", StrPath)
            vTab.Add(vRow)
        End If

        Return vTab
    End Function
    ''' <summary>
    ''' Treats StartPara as a folder. Example: "C:\Acc" is checked as "C:\Acc\anyisys.sys", and if
    ''' that file exists it becomes mAcctFile and the server text and the result is True. An empty
    ''' folder, a missing file or any runtime error leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '安易V5
        On Error GoTo L0
        Dim sRc As Boolean = False
        Dim mPathName, mFileName As String

        mPathName = StartPara
        If mPathName <> "" Then
            mFileName = mPathName + "\anyisys.sys"
            If System.IO.File.Exists(mFileName) Then
                mFormInfo.mAcctFile = mFileName
                cobServer.Text = mFileName
                sRc = True
            End If
        End If

L0:
        Return sRc
    End Function
    ''' <summary>
    ''' Reads the account-set list from the sys file into an "AcctData" table. Each row carries a
    ''' code, a name, the data-file path, the server text, the database type and a "code|name"
    ''' display string. On no rows or any error it shows a message and returns dtAcct, which has no
    ''' columns and no rows.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim dtAcct As DataTable = New DataTable
        Dim dtZTInfo As DataTable
        ' Points at the same empty table as dtAcct, so the fallback result never carries partly
        ' filled data.
        Dim dupDataTable As DataTable = dtAcct
        Dim vData As DataTable
        Dim vSql As String

        m_DataBaseType = mFormInfo.eDataBaseType

        '帐套名称
        Dim sConn As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        '从配置文件中读取帐套信息
        vSql = "SELECT dwdm"
        ' This second column becomes DispName, "code|name", which iniTranPar later splits on "|".
        vSql = vSql & ",dwdm+'|'+dwmc"
        vSql = vSql & ",dwmc "
        ' Builds each set's data path as the sys file's parent path + "\data\" + code +
        ' "\data.mdb". Example: parent "D:\Acc" and code "001" give "D:\Acc\data\001\data.mdb".
        ' Single quotes in the path are doubled so it stays inside the SQL string literal.
        vSql = vSql & ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "' + '\data\' + dwdm + '\data.mdb'"
        vSql = vSql & " FROM a_dwdm "
        vSql = vSql & " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = vSql
        ' The connection string built from sFile is set just before this query, so it reads the
        ' sys file rather than a set's data file.
        dtZTInfo = mFormInfo.MyP8Client.GetDataTable()

        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        ' The type is set right after Add, while the table is still empty, so the column holds the
        ' enum rather than text.
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")

        If IsNothing(dtZTInfo) OrElse dtZTInfo.Rows.Count = 0 Then
            MsgBox("无易桥财税通财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dupDataTable
        End If

        Dim row As DataRow
        Dim i As Integer
        For i = 0 To dtZTInfo.Rows.Count - 1
            ' Rows whose code formats to an empty string are skipped. Query column 0 maps to ZtBh,
            ' 2 to ZtName, 3 to Database and 1 to DispName.
            If clsComm.xFormat(dtZTInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                row = vData.NewRow()
                row.Item("ZtBh") = clsComm.xFormat(dtZTInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                row.Item("ZtName") = clsComm.xFormat(dtZTInfo.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                row.Item("Database") = clsComm.xFormat(dtZTInfo.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                row.Item("ServerName") = cobServer.Text
                row.Item("DBType") = m_DataBaseType
                row.Item("DispName") = clsComm.xFormat(dtZTInfo.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(row)
            End If
        Next i

        Return vData
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dupDataTable
    End Function

    ''' <summary>
    ''' Wraps a single chosen data file as one account set with the fixed code "001", named after
    ''' the file without its extension. The columns are laid out exactly as in OnLoadAcctFile
    ''' because callers read them by position (2 = Database, 5 = DispName). Returns Nothing when the
    ''' file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vData As DataTable = Nothing
        Dim vRow As DataRow

        If Not System.IO.File.Exists(sFile) Then Exit Function

        vData = New DataTable

        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")

        If System.IO.File.Exists(sFile) Then
            vRow = vData.NewRow()
            vRow.Item("ZtBh") = "001"
            vRow.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vRow.Item("Database") = sFile
            vRow.Item("ServerName") = cobServer.Text
            vRow.Item("DBType") = m_DataBaseType
            vRow.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)
            vData.Rows.Add(vRow)
        End If

        Return vData
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the base year range, then takes the distinct first four
    ''' characters of a_qj.ny on m_sConn and passes the first and last as the range. Example: ny
    ''' values "202301"…"202412" give 2023 to 2024. m_sConn must already point at a set's data file.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim sSql As String = ""
        '期间信息
        sSql = "select distinct left(ny,4) "
        sSql = sSql & " from a_qj "
        sSql = sSql & " Order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dtYear As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' The four-character strings are converted implicitly to Integer.
        iStartYear = dtYear.Rows(0).Item(0)
        iEndYear = dtYear.Rows(dtYear.Rows.Count - 1).Item(0)

        Call MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Lists the periods of mFormInfo.iBegYear as the last two characters of ny ("01", "02", …),
    ''' sorted as text. When none are found it shows a message and still passes an empty list to the
    ''' base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Call MyBase.OnLoadPeriod(Nothing)

        Dim arrList As ArrayList = New ArrayList
        Dim sSQL As String = ""
        Dim li_i As Integer = 0

        Dim lYear As Long = 0
        Dim lProjCount As Long = 0

        '期间数据
        CurYear = mFormInfo.iBegYear
        sSQL = "Select right(ny,2) "
        sSQL = sSQL & " From a_qj "
        ' The year prefix match means "2023%" takes every ny that starts with 2023.
        sSQL = sSQL & " Where ny like '" & CurYear & "%'"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dtPerid As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtPerid) OrElse dtPerid.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For li_i = 0 To dtPerid.Rows.Count - 1
                arrList.Add(dtPerid.Rows(li_i).Item(0))
            Next
        End If

        Call MyBase.OnLoadPeriod(arrList)
    End Function

    ''' <summary>
    ''' Rebuilds the tree. In account-set mode it reads mFormInfo.mAcctFile and ignores sFile;
    ''' otherwise it wraps sFile as a single data file. Each row becomes a top-level node whose text
    ''' is DispName (column 5) and whose Tag is the DataRow itself, which OnLoadTreeItem and GetNode
    ''' both test for. Then the first account set is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        ' Cleared first so that reloading does not append duplicate nodes.
        TVItems.Nodes.Clear()

        Dim vData As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vData = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vData = OnLoadDataFile(sFile)
        End If

        Dim tNodes As TreeNode
        Dim i As Integer
        For i = 0 To vData.Rows.Count - 1
            tNodes = Me.TVItems.Nodes.Add(CStr(vData.Rows(i).Item(5)))
            tNodes.Tag = vData.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. It takes the data path from column 2 and builds
    ''' m_sConn either from the stored server and credentials or from the IP, instance and port
    ''' boxes. Years are loaded before periods; OnLoadPeriod reads mFormInfo.iBegYear, not a value
    ''' returned by OnLoadYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim bFlag As Boolean

        bFlag = e.Tag.GetType Is GetType(DataRow)
        If bFlag Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text
            If Me.bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                '没有配置地市，还是Access文件
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Call Me.OnLoadYear(0, 0)
            Call Me.OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. A checked node that has no children and a DataRow Tag is
    ''' exported through iniTranPar; any other node is searched for children, so a checked parent is
    ''' not exported itself. The parameter is untyped, so both the TreeView and a TreeNode can be
    ''' passed, since each has Nodes. Only a match at the current level sets the result; the
    ''' recursive call's result is not kept.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        GetNode = False
        For Each t As TreeNode In e.Nodes
            If t.Checked AndAlso t.Nodes.Count = 0 _
                AndAlso t.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(t)
            Else
                GetNode(t)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account set and runs the base batch step for it, so checked sets are handled
    ''' one after another in tree order. The company name is the text after "|", e.g. "001|North
    ''' Branch" gives "North Branch", or the whole trimmed text when there is no "|". The connection
    ''' is built the same way as in OnLoadTreeItem.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        Dim bFlag As Boolean = InStr(e.Text, "|") > 0
        If bFlag Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            '没有配置地市，还是Access文件
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates the input, creates a single-bar progress and stores it on mFormInfo, sizes its
    ''' steps from clsProStep, exports every checked set through GetNode and calls the base
    ''' completion step only after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStep As New clsProStep(Me)

        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)

        Call GetNode(Me.TVItems)
        Call MyBase.OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Builds one set's export. It first refreshes year, periods, export path and export choices
    ''' from shared values. The define file gets the period count EndPeriod − BegPeriod + 1, e.g. 1
    ''' to 12 gives 12. If the define file fails it returns False, and OnExportOK runs only after
    ''' every selected export has succeeded.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOK As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 3

        bOK = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' These exports run only when the balance-table export is selected, and each one only
        ' if its file type is enabled. One returning False ends the export before the later ones.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
    End Function

    ''' <summary>
    ''' Exports one row per period of CurYear: the two-digit period, its start date, and its end
    ''' date, taken as the next period's start minus one day. Example: 202303 starting 2023-03-01
    ''' and 202304 starting 2023-04-01 give an end of 2023-03-31. For 202312 the join looks for
    ''' 202313, finds nothing, and uses CurYear+1-01-01 minus one day, i.e. 12-31.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False

        sSql = "select right(b.ny,2)"
        sSql = sSql & ",CDate(b.ksrq)"
        sSql = sSql & ",iif(IsNull(e.ksrq),CDate('" & CurYear + 1 & "-01-01'), CDate(e.ksrq))-1"
        sSql = sSql & " from a_qj as b "
        sSql = sSql & " Left Join a_qj as e On CLng(b.ny) + 1 = CLng(e.ny) "
        sSql = sSql & " where b.ny like '" & CurYear & "%'"
        sSql = sSql & " order by b.ny"
        ' A failed write or a user stop returns False, which makes OnMyTranProc end the whole
        ' export.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Each union branch uses DISTINCT over a constant, so it gives exactly one row ('C', 'D' or
    ''' 'P' with its label) when that dimension table has rows for CurYear, and no row when it is
    ''' empty. ORDER BY 1 yields C, D, P.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        OnTranProjectType = False

        ' iMaxProjectCount is also assigned in OnMyTranProc. The project, account, balance and
        ' voucher exports pass it on or build columns from it, so it is 3 even when this export
        ' is skipped.
        iMaxProjectCount = 3

        sSql = "SELECT distinct 'C'"
        sSql = sSql & ",'往来单位'"
        sSql = sSql & " FROM a_wl"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct 'D'"
        sSql = sSql & ",'部门核算'"
        sSql = sSql & " FROM a_bm"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct 'P'"
        sSql = sSql & ",'项目核算'"
        sSql = sSql & " FROM a_xm"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports the dimension items of CurYear flagged with '1' in their own flag column: type
    ''' letter, code, name, an empty string and two constant 1 columns. The rows are ordered by
    ''' type, then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim dtTable As DataTable = Nothing

        OnTranProject = False

        sSql = ""
        sSql = "SELECT 'C'"
        sSql = sSql & ",wldm"
        sSql = sSql & ",wlmc"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM a_wl"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " and WLMX='1'"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT 'D'"
        sSql = sSql & ",BMDM"
        sSql = sSql & ",BMMC"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM a_bm"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " and BMMX='1'"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT 'P'"
        sSql = sSql & ",XMDM"
        sSql = sSql & ",XMMC"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM a_xm"
        sSql = sSql & " where yr = " & CurYear
        sSql = sSql & " and XMMX='1'"
        sSql = sSql & " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProject = True
    End Function
    ''' <summary>
    ''' Exports CurYear's accounts. The sign is 1 when kmxz is '1' or '4' and -1 otherwise. The
    ''' dimension count is the sum of the three flags, e.g. wl '1', bm '1', xm '0' gives 2, followed
    ''' by 'C'/'D'/'P' or NULL for each flag.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim tmpkn As String = ""

        OnTranAccount = False

        sSql = "SELECT kmdm"
        sSql = sSql & ",kmmc"
        sSql = sSql & ",KMXZ"
        sSql = sSql & ",iif(kmxz= '1' or kmxz='4',1,-1)"
        sSql = sSql & ",val(wl)+val(bm)+val(xm) "
        sSql = sSql & ",iif(wl='1','C',NULL) "
        sSql = sSql & ",iif(bm='1','D',NULL) "
        sSql = sSql & ",iif(xm='1','P',NULL) "
        sSql = sSql & " FROM a_km "
        sSql = sSql & " where yr=" & CurYear
        sSql = sSql & " Order By kmdm"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()


        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim mfyeName As String
        Dim mfslName As String
        Dim iprj As Integer
        Dim tmpAcct As Integer
        OnTranGLBal = False

        ' Two layouts. One gives per-period rows without dimensions; the other gives opening
        ' balances at BegPeriod split by dimension.
        If (CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo)) Then
            sSql = ""
            ' One SELECT per period from BegPeriod to EndPeriod, joined with UNION ALL. A period's
            ' opening balance is the year opening net plus the net of every earlier month. Example
            ' for period 3: (ncjfye−ncdfye)+(jfje1−dfje1)+(jfje2−dfje2), then multiplied by the
            ' sign.
            For tmpAcct = BegPeriod To EndPeriod
                If Not sSql = "" Then
                    sSql = sSql & " Union all "
                End If
                sSql = sSql & "select ky.kmdm"
                sSql = sSql & "," & tmpAcct
                ' Period 1 has no earlier months, so only the year-opening columns are used.
                If tmpAcct = 1 Then
                    ' In this layout the sign comes from the account code's first character (1 or
                    ' 4 gives +1), not from kmxz.
                    sSql = sSql & ",(ky.ncjfye-ky.ncdfye)*iif(left(km.kmdm,1)=1 or left(km.kmdm,1)=4,1,-1)"
                    sSql = sSql & ",(ky.ncjfsl-ky.ncdfsl)*iif(left(km.kmdm,1)=1 or left(km.kmdm,1)=4,1,-1)"
                Else
                    sSql = sSql & ",((ky.ncjfye-ky.ncdfye)"
                    For iprj = 1 To tmpAcct - 1
                        sSql = sSql & "+(ky.jfje" & iprj & "-ky.dfje" & iprj & ")"
                    Next
                    sSql = sSql & ")*iif(left(km.kmdm,1)=1 or left(km.kmdm,1)=4,1,-1)"
                    sSql = sSql & ",((ky.ncjfsl-ky.ncdfsl)"
                    For iprj = 1 To tmpAcct - 1
                        sSql = sSql & "+(ky.jfsl" & iprj & "-ky.dfsl" & iprj & ")"
                    Next
                    sSql = sSql & ")*iif(left(km.kmdm,1)=1 or left(km.kmdm,1)=4,1,-1)"
                End If
                ' After the opening amount and quantity come that period's own debit and credit
                ' amounts and quantities.
                sSql = sSql & ",ky.jfje" & tmpAcct
                sSql = sSql & ",ky.dfje" & tmpAcct
                sSql = sSql & ",ky.jfsl" & tmpAcct
                sSql = sSql & ",ky.dfsl" & tmpAcct
                sSql = sSql & " from (a_kmye ky"
                ' A left join keeps balance rows even when no matching account row exists for that
                ' year.
                sSql = sSql & " left join a_km km on ky.kmdm=km.kmdm and ky.yr=km.yr)"
                sSql = sSql & " where(ky.yr = " & CurYear & ")"
            Next
            If Not sSql = "" Then
                sSql = sSql & " order by 1,2"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' Opening balance at BegPeriod: year-opening net plus months 1 to BegPeriod−1. With
            ' BegPeriod = 1 the loop does not run and only the year-opening net is used.
            mfyeName = "(y.ncjfye - y.ncdfye"
            mfslName = "(y.ncjfsl - y.ncdfsl"
            For iprj = 1 To BegPeriod - 1
                mfyeName = mfyeName & " + y.jfje" & iprj & " - y.dfje" & iprj
                mfslName = mfslName & " + y.jfsl" & iprj & " - y.dfsl" & iprj
            Next
            mfyeName = mfyeName & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
            mfslName = mfslName & " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

            '期间数据
            sSql = "SELECT y.kmdm "
            ' This pads three empty dimension columns, matching the three dimension columns
            ' hardcoded in every later block, so the union lines up whatever iMaxProjectCount is.
            For tmpAcct = 1 To 3
                sSql = sSql & ",'' "
            Next
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName

            sSql = sSql & " FROM a_kmye y"
            sSql = sSql & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            sSql = sSql & " WHERE y.yr=" & CurYear

            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            ' Every branch returns six columns in the same order: account, customer code,
            ' department code, project code, amount, quantity. Dimensions a table does not carry
            ' are filled with ''.
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",y.wldm "
            sSql = sSql & ",'' "
            sSql = sSql & ",'' "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM (a_km k"
            sSql = sSql & "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            ' The flag filter picks accounts that carry only this dimension, so each balance comes
            ' from the table matching that exact combination. Only detail items (mx = '1') are
            ' kept.
            sSql = sSql & " and k.wl='1' and k.bm='0' and k.xm='0'"
            sSql = sSql & " and w.wlmx='1'"

            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",'' "
            sSql = sSql & ",y.bmdm "
            sSql = sSql & ",'' "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM (a_km k"
            sSql = sSql & "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            sSql = sSql & " and k.wl='0' and k.bm='1' and k.xm='0'"
            sSql = sSql & " and b.bmmx='1'"

            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",'' "
            sSql = sSql & ",'' "
            sSql = sSql & ",y.xmdm "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM (a_km k"
            sSql = sSql & "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            sSql = sSql & " and k.wl='0' and k.bm='0' and k.xm='1'"
            sSql = sSql & " and x.xmmx='1'"

            ' **************************
            '   两分类  Begin 
            ' *************************
            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            ' Two-dimension balances come from the pair tables, with both items required to be
            ' detail items.
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",y.wldm "
            sSql = sSql & ",y.bmdm "
            sSql = sSql & ",'' "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM ((a_km k"
            sSql = sSql & "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql = sSql & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            sSql = sSql & " and k.wl='1' and k.bm='1' and k.xm='0'"
            sSql = sSql & " and b.bmmx='1'"
            sSql = sSql & " and w.wlmx='1'"


            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",'' "
            sSql = sSql & ",y.bmdm "
            sSql = sSql & ",y.xmdm "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM ((a_km k"
            sSql = sSql & "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            sSql = sSql & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            sSql = sSql & " and k.wl='0' and k.bm='1' and k.xm='1'"
            sSql = sSql & " and b.bmmx='1'"
            sSql = sSql & " and x.xmmx='1'"


            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT y.kmdm "
            sSql = sSql & ",y.wldm "
            sSql = sSql & ",'' "
            sSql = sSql & ",y.xmdm "
            sSql = sSql & "," & mfyeName
            sSql = sSql & "," & mfslName
            sSql = sSql & " FROM ((a_km k"
            sSql = sSql & "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            sSql = sSql & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            sSql = sSql & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            sSql = sSql & " WHERE k.yr=" & CurYear
            sSql = sSql & " and k.wl='1' and k.bm='0' and k.xm='1'"
            sSql = sSql & " and x.xmmx='1'"
            sSql = sSql & " and w.wlmx='1'"
            ' ************************
            '  两分类 End
            ' ************************
            sSql = sSql & " order by 1"
            ' With iMaxProjectCount = 3 the order clause becomes "order by 1,2,3,4", sorting by
            ' account and then each dimension code.
            For iprj = 1 To iMaxProjectCount
                sSql = sSql & "," & iprj + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports CurYear's voucher lines for months BegPeriod to EndPeriod, pairing each head with
    ''' its body lines on number, year and month. The number pzh is split at eight characters, e.g.
    ''' "ABCD    0005" gives "ABCD" and "0005". Lines are ordered by date, number and seq so each
    ''' voucher's entries stay in their original order. The leading NULL fills the first output
    ''' column.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False
        sSql = "SELECT NULL"
        sSql = sSql & ",m.pzrq"
        sSql = sSql & ",m.mon"
        sSql = sSql & ",trim(left(m.pzh,8))"
        sSql = sSql & ",right(m.pzh,Len(m.pzh)-8)"
        sSql = sSql & ",m.fj"
        sSql = sSql & ",b.kmdm"
        sSql = sSql & ",b.wl"
        sSql = sSql & ",b.bm"
        sSql = sSql & ",b.xm"
        sSql = sSql & ",b.zy"
        sSql = sSql & ",b.j_je"
        sSql = sSql & ",b.d_je"
        sSql = sSql & ",b.jfsl"
        sSql = sSql & ",b.dfsl"
        sSql = sSql & ",m.lr"
        sSql = sSql & " FROM a_pzHead m "
        sSql = sSql & " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        sSql = sSql & " WHERE m.yr=" & CurYear
        sSql = sSql & " and m.mon between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " order by m.pzrq,m.pzh,b.seq"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the enum's numeric value is in the list of file types chosen for export.
    ''' OnMyTranProc skips any export whose type is not there.
    ''' </summary>
    Public Overloads Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
