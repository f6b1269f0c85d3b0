' Exports financial data from archive files. Each archive packs a set of dBase tables, which this
' form unpacks into a temporary folder and queries with SQL. OnP8Start configures local-file
' collection, and OnLoadTree lists one tree node per archive. Selecting a node runs
' OnLoadTreeItem, which unpacks the archive through sGet_Conn, builds m_sConn over the unpacked
' folder and loads years and periods. OnTranProc walks the checked nodes and repeats the unpack
' and connection setup for each in iniTranPar. OnMyTranProc then writes the define file and the
' period, project, account, balance and voucher files in a fixed order, reading the bgN, pzhN and
' pzN tables found under mTempPath.
Imports CommLib
Imports System.IO
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports SysProg
Imports p8Form
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports CommLib.clsReg
Imports CommLib.DBExpand

Partial Public Class DbfExportForm
    Inherits frmP8Form
    Private Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function FindClose Lib "kernel32" Alias "FindClose" (ByVal hFindFile As Integer) As Integer
    ''' <summary>
    ''' sGet_Conn uses this to drop the previous temporary folder after deleting its files.
    ''' </summary>
    Private Declare Function RemoveDirectory Lib "kernel32" Alias "RemoveDirectoryA" (ByVal lpPathName As String) As Integer

    ''' <summary>
    ''' GetTempPath fills a caller-supplied ANSI buffer and returns the number of characters
    ''' written; xGetTempPath relies on that return value to cut the buffer.
    ''' </summary>
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Const MAX_PATH As Short = 260

    ''' <summary>
    ''' Mirrors the native ANSI find-data record; the fixed 260-character name fields make the
    ''' marshalled size match the native layout.
    ''' </summary>
    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        <VB.VBFixedString(MAX_PATH), MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_PATH)> Public cFileName() As Char
        <VB.VBFixedString(MAX_PATH), MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_PATH)> Public cAlternate() As Char
    End Structure

    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private m_sMainConn As String
    ''' <summary>
    ''' Folder holding the tables unpacked from the most recently opened archive, without a trailing
    ''' backslash. sGet_Conn sets it, and the balance and voucher steps test for files in it, so it
    ''' must belong to the account being exported.
    ''' </summary>
    Private mTempPath As String

    ''' <summary>
    ''' The base is first called with Nothing and then again once mFormInfo is filled in, so the
    ''' second call sees the final settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        ' Financial data is the only export kind offered, and dBase III is the only source type;
        ' OnLoadTree copies the selected type into m_DataBaseType.
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_DBaseIII}

        ' Account mode uses a file pattern without a path, while data mode expects a path chosen
        ' by the user.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.WXH"
        mFormInfo.AcctFileCaption = "通用帐套文件路径 (*.WXH)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.WXH"
        mFormInfo.DataFileCaption = "通用数据文件(*.WXH)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns either an empty list or one hashtable with keys "sName" and "sPara", where sPara is
    ''' the data folder read from the local-machine registry value DataPath.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim m_Hashtable As New Hashtable
        Dim m_ArrayList As New ArrayList
        Dim sPath As String

        sPath = ""
        sPath = RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\WXHSoft", "DataPath", "")

        If sPath <> "" Then
            sName = "北京通用财务@(Dbase)"
            m_Hashtable.Add("sName", sName)
            m_Hashtable.Add("sPara", sPath)
            m_ArrayList.Add(m_Hashtable)
        End If

        Return m_ArrayList
    End Function

    ''' <summary>
    ''' An empty StartPara falls back to the registry DataPath. The result is True only when the
    ''' folder exists, and that folder is then stored in mFormInfo.AcctFile, which OnLoadTree later
    ''' scans.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHand
        Dim bol As Boolean = False
        If StartPara = "" Then
            StartPara = RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\WXHSoft", "DataPath", "")
            bol = True
        End If

        If StartPara <> "" And System.IO.Directory.Exists(StartPara) = True Then
            mFormInfo.AcctFile = StartPara
            Return True
        Else
            Return False
        End If

' On an error the result is True only when the registry fallback was taken.
ErrorHand:
        Return bol
    End Function

    ''' <summary>
    ''' Builds the account table with one row per archive in folder sFile. ZtBh and DBName hold the
    ''' full archive path, which sGet_Conn later unpacks, and ZtName and DispName hold the file name
    ''' with ".WXH" removed.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorHand
        Dim lpFindFileData As WIN32_FIND_DATA = Nothing
        Dim strFilePath As String = ""
        Dim strFilter As String = ""
        Dim iCount As Integer = 0
        Dim WxhFiles As FileInfo()
        Dim i As Integer
        Dim sAttributes As String = Hex(16)
        Dim ID As Long
        Dim d_AcctData As DataTable
        Dim dRow As DataRow
        Dim sName As String

        d_AcctData = New DataTable
        d_AcctData.TableName = "AcctData"
        d_AcctData.Columns.Add("ZtBh")
        d_AcctData.Columns.Add("ZtName")
        d_AcctData.Columns.Add("Path")
        d_AcctData.Columns.Add("DBName")
        d_AcctData.Columns.Add("DBType")
        d_AcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        d_AcctData.Columns.Add("UID")
        d_AcctData.Columns.Add("PWD")
        d_AcctData.Columns.Add("DispName")

        'If sFile is "c:\folder1\" skip last "\" char
        If Strings.Right(sFile, 1) = "\" Then sFile = Strings.Left(sFile, Len(sFile) - 1)

        ID = -1

        ' The trailing backslash is first stripped and then added back, so "C:\d" and "C:\d\" both
        ' become "C:\d\".
        strFilePath = sFile & "\"

        ' A missing folder makes GetFiles throw, which lands in ErrorHand and shows the message
        ' with an empty table.
        WxhFiles = New DirectoryInfo(strFilePath).GetFiles("*.WXH")

        iCount = WxhFiles.Length

        ' With no matching files the empty table, with its columns, is still returned so the tree
        ' simply shows nothing.
        If iCount = 0 Then
            Return d_AcctData
        End If

        For i = 0 To iCount - 1

            sName = xTrim(WxhFiles(i).Name)

            If sName <> "." And _
                sName <> ".." And _
                (lpFindFileData.dwFileAttributes And sAttributes) <> sAttributes Then

                ID += 1
                dRow = d_AcctData.NewRow
                dRow.Item("ZtBh") = sFile & "\" & sName
                ' Replace uses a binary compare by default, so only an upper-case ".WXH" is
                ' removed from the display name.
                dRow.Item("ZtName") = Replace(sName, ".WXH", "")
                dRow.Item("Path") = sFile
                dRow.Item("DBName") = sFile & "\" & sName

                dRow.Item("DBType") = m_DataBaseType
                dRow.Item("UID") = txtUID.Text
                dRow.Item("PWD") = txtPWD.Text
                dRow.Item("DispName") = Replace(sName, ".WXH", "")
                d_AcctData.Rows.Add(dRow)
            End If

        Next

        Return d_AcctData

        Exit Function
' Any failure shows the error text and returns whatever rows were added before it.
ErrorHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "")
        Return d_AcctData
    End Function

    ''' <summary>
    ''' Data mode gives at most one row: when sFile is an existing folder, that folder itself is the
    ''' account; otherwise the table has columns but no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim d_DataFile As DataTable = Nothing
        Dim d_AcctData As DataTable

        d_AcctData = New DataTable
        d_AcctData.TableName = "AcctData"
        d_AcctData.Columns.Add("ZtBh")
        d_AcctData.Columns.Add("ZtName")
        d_AcctData.Columns.Add("Path")
        d_AcctData.Columns.Add("DBName")
        d_AcctData.Columns.Add("DBType")
        d_AcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        d_AcctData.Columns.Add("UID")
        d_AcctData.Columns.Add("PWD")
        d_AcctData.Columns.Add("DispName")

        If System.IO.Directory.Exists(sFile) = True Then
            Dim dRow As DataRow
            dRow = d_AcctData.NewRow
            dRow.Item("ZtBh") = sFile
            dRow.Item("ZtName") = xGetFileNameWOExt(sFile)
            dRow.Item("Path") = clsFile.GetParentPath(sFile)
            dRow.Item("DBName") = sFile
            dRow.Item("DBType") = m_DataBaseType
            dRow.Item("UID") = txtUID.Text
            dRow.Item("PWD") = txtPWD.Text
            dRow.Item("DispName") = xGetFileNameWOExt(sFile)
            d_AcctData.Rows.Add(dRow)
        End If

        d_DataFile = d_AcctData

        Return d_DataFile
    End Function


    ''' <summary>
    ''' The query's ORDER BY makes the first row the earliest year and the last row the latest. For
    ''' example, years 3, 4 and 5 in the period table give a range of 3 to 5, which is handed to the
    ''' base form.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iCYear As Integer
        Dim iBYear As Integer
        Dim bol As Boolean

        On Error GoTo ErrorHand
        ' The base is reset with zeros before querying. If no rows come back, iBYear and iCYear
        ' stay 0 and zeros are passed again after the warning.
        Call MyBase.OnLoadYear(0, 0)

        Dim sSql As String = ""
        Dim d_YearData As New DataTable

        sSql = ""

        sSql = "Select distinct 年度 from period order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        d_YearData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(d_YearData) = False AndAlso d_YearData.Rows.Count <> 0 Then
            iBYear = CInt(d_YearData.Rows(0).Item(0))
            iCYear = CInt(d_YearData.Rows(d_YearData.Rows.Count - 1).Item(0))
        Else
            Call MsgBox("财务软件年度信息丢失!", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
        End If

        Call MyBase.OnLoadYear(iBYear, iCYear)
        Return bol

ErrorHand:
        ' For that one numeric error the code resumes at the next statement, so the base still
        ' receives the year range; every other error shows its text and returns.
        If Err.Description = -2147467259 Then
            Resume Next
        End If
        Call MsgBox(Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
        Return bol
    End Function

    ''' <summary>
    ''' Lists the periods of one year in ascending order and hands the list to the base form.
    ''' PCounts and iBPeriod record the count and the first period.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrorHand
        Call MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String = ""
        Dim d_PeriodData As New DataTable
        Dim arrData As New ArrayList

        ' CurYear keeps this year until OnMyTranProc reloads it from iCurYear.
        CurYear = mFormInfo.iBegYear

        sSql = "Select 期间"

        sSql = sSql & " from  period "
        sSql = sSql & " where 年度= " & CurYear
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        d_PeriodData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(d_PeriodData) = False AndAlso d_PeriodData.Rows.Count <> 0 Then
            PCounts = d_PeriodData.Rows.Count
            iBPeriod = CInt(d_PeriodData.Rows(0).Item(0))
            Dim i As Integer
            For i = 0 To d_PeriodData.Rows.Count - 1
                arrData.Add(d_PeriodData.Rows(i).Item(0))
            Next
        Else
            Call MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
        End If

        Call MyBase.OnLoadPeriod(arrData)
        Return True

ErrorHand:
        Call MsgBox(Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
        Return False
    End Function

    ''' <summary>
    ''' Shared form settings: OnP8Start fills it, and its MyP8Client runs every query in this form.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Parameter e is untyped so the same routine accepts the TreeView and any TreeNode, since both
    ''' expose Nodes. A checked leaf whose Tag is a DataRow is exported through iniTranPar; every
    ''' other node is searched recursively. The recursive results are not used, so the return value
    ''' reflects only the current level.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each nodItem As TreeNode In e.Nodes
            If nodItem.Checked = True _
            AndAlso nodItem.Nodes.Count = 0 _
            AndAlso nodItem.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(nodItem)
            Else
                Call GetNode(nodItem)
            End If
        Next
    End Function

    ''' <summary>
    ''' Copied into each account row's DBType column; OnLoadTree sets it from mFormInfo before rows
    ''' are built.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_DBaseIII
    ''' <summary>
    ''' These initialisers copy the base values when the form is built; OnMyTranProc rereads them at
    ''' run time so later changes are picked up.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo

    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    Private CurYear As Integer = iCurYear

    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String

    Private mDBName As String = ""

    Private ii As Integer

    ''' <summary>
    ''' One-based positions in the period table across all years, produced by the count queries in
    ''' OnMyTranProc; they pick which bgN, pzhN and pzN tables are read.
    ''' </summary>
    Private iPeriodIndex As Long
    Private iBegPeriodIndex As Long
    Private iEndPeriodIndex As Long
    Private iBPeriod As Integer = 1
    Private PCounts As Integer = 0

    ''' <summary>
    ''' Set to 0 by the project-type step and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String

    ''' <summary>
    ''' Prepares one checked account for export. It unpacks the archive, takes the company name from
    ''' the text after "|" in the node caption (or the whole caption), builds m_sConn over the
    ''' unpacked folder and then runs the batch export.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(3)
        Dim sConName As String
        ' sGet_Conn replaces mTempPath with this account's folder, so it must run before
        ' OnTranBatch for the file checks in the balance and voucher steps to refer to the right
        ' account.
        sConName = sGet_Conn(vAcct.Item(0))

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' The unpacked folder is passed as the database name in both branches. The server branch
        ' uses cobServer.Text as host; the other branch uses the IP, instance and port boxes.
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sConName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sConName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Nothing runs unless the input check passes. The progress object is created before the tree
    ''' walk because every export step advances it and checks it for a stop request.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim clsProStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(clsProStep.OnGetSetp, 0)

        Call Me.GetNode(Me.TVItems)
        ' Runs after all checked accounts have been handled by GetNode.
        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Rebuilds the tree from either the archive folder (account style) or vData (data style).
    ''' Column 7 is DispName, and each node keeps its whole DataRow in Tag for later use.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrorHand
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim d_FilesSource As DataTable = Nothing
        If mFormInfo.eCollectStyle = eCollectStyle.ACCT_STYLE Then
            d_FilesSource = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            d_FilesSource = OnLoadDataFile(vData)
        End If

        Dim iTmp As Integer
        Dim iCurNode As TreeNode

        For iTmp = 0 To d_FilesSource.Rows.Count - 1
            iCurNode = TVItems.Nodes.Add(d_FilesSource.Rows(iTmp).Item(7))
            iCurNode.Tag = d_FilesSource.Rows(iTmp)
        Next
        TVItems.ExpandAll()

        ' The first account is selected after the tree is filled, which presumably loads its years
        ' and periods through OnLoadTreeItem.
        OnSelectFristAcct(TVItems)

        Exit Sub
ErrorHand:
        Call MsgBox(Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled. The archive is unpacked, the resulting folder
    ''' is shown in cobServer, and then years and then periods are loaded, in that order, since
    ''' OnLoadPeriod reads the start year set by the year load.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sPath As String

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(3)

            ' vAcct.Item(0) is the full archive path; the returned value is the temporary folder,
            ' or "" when the archive is missing.
            sPath = sGet_Conn(vAcct.Item(0))

            Me.cobServer.Text = sPath
            txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sPath, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sPath, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If


            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs the export for the current account. Each step that returns False stops the run, so
    ''' later files are not written and the result stays False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean


        Dim bSuccess As Boolean = False '是否成功
        CurYear = iCurYear

        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Dim sSql As String

        ' The filter compares year*100+period with the year followed by a two-digit period. For
        ' period 3 that is the year followed by "03", and if 14 period rows sort before that
        ' value, the index is 15.
        sSql = " select count(*)+1 from period where 年度 * 100 + 期间 < " & CurYear & BegPeriod.ToString("00") & ""
        iBegPeriodIndex = mFormInfo.MyP8Client.GetValue(m_sConn, sSql)

        sSql = " select count(*)+1 from period where 年度 * 100 + 期间 < " & CurYear & EndPeriod.ToString("00") & ""
        iEndPeriodIndex = mFormInfo.MyP8Client.GetValue(m_sConn, sSql)

        ' The index of period 1 of the current year; the balance step reads opening balances from
        ' that period's bg table.
        sSql = " select count(*)+1 from period where 年度 * 100 + 期间 < " & CurYear & "01"

        iPeriodIndex = mFormInfo.MyP8Client.GetValue(m_sConn, sSql)


        bSuccess = False

        '先判断有无定义文件，并创建定义文件

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 through 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()


        ' The file steps run only when financial export was requested, each one only if its file
        ' type is selected, and always in this order.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
            '创建期间文件
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '创建核算项目类型文件
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '创建核算项目文件
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            '创建科目信息文件
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            '创建余额文件
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            '创建传票文件
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()

        bSuccess = True


        Return bSuccess

    End Function


    ''' <summary>
    ''' Writes a monthly period file with 12 periods for CurYear using the shared client.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean


        Dim sSql As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        ' A stop requested in the progress window ends the run as a failure before the step is
        ' counted.
        If pAvi.xStoped() = True Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranPeriod = True

    End Function


    '项目类型文件生成
    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 0
        ' An empty query is passed for the project type and project files.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped() = True Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranProjectType = True


    End Function

    '核算项目文件生成
    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""
        OnTranProject = False


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If


        If pAvi.xStoped() = True Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranProject = True

    End Function

    '科目信息文件生成
    Private Function OnTranAccount() As Boolean

        '生成科目表文件
        Dim sSql As String = ""
        OnTranAccount = False

        ' Columns: code, name, first character of the code, direction as 1 for debit and -1
        ' otherwise, and 0. Distinct plus ORDER BY 1 give one row per subject, sorted by code.
        sSql = "SELECT Distinct 科目代码"
        sSql = sSql & ",科目名称"
        sSql = sSql & ",left(科目代码,1)"
        sSql = sSql & ",iif( 借贷='借',1,-1)"
        sSql = sSql & ",0 "

        sSql = sSql & " FROM subject Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped() = True Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranAccount = True

    End Function


    '余额文件生成
    Private Function OnTranGLBal() As Boolean

        ' When the first period's bg table was not unpacked, an empty balance file is written
        ' instead and the step still succeeds.
        Dim sSql As String = ""
        OnTranGLBal = False

        Dim iPNum As Integer
        If Not File.Exists(mTempPath & "\bg" & iPeriodIndex & ".dbf") Then
            If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportGLBal, pAvi) Then
                Exit Function
            End If
        Else
            ' The first branch exports one block per period index; the other branch exports one
            ' roll-up from the start-of-year table.
            If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
                Dim iP As Integer = BegPeriod

                ' Period numbers iP start at BegPeriod and rise by one with each table index from
                ' iPeriodIndex to iEndPeriodIndex.
                For iPNum = iPeriodIndex To iEndPeriodIndex
                    sSql = "select Z.fAcctCode "
                    sSql = sSql & " , " & iP
                    sSql = sSql & " ,SUM(Z.fAmt),SUM(Z.fQty),SUM(Z.JFLJJE),SUM(Z.DFLJJE),SUM(Z.JFLJSL),SUM(Z.DFLJSL) "
                    sSql = sSql & " from ( "

                    ' Rolls each top-level subject p (one whose full name is empty) up from every
                    ' code starting with p's code. Each child's balance and quantity are negated
                    ' when the child's direction differs from p's, and again when p is a credit
                    ' subject.
                    sSql = sSql & " select p.科目代码 as fAcctCode"
                    sSql = sSql & " ,Sum(iif( a.借贷=p.借贷,1,-1)*iif( p.借贷='借',1,-1)*b.期初余额) as fAmt"
                    sSql = sSql & " ,Sum(iif( a.借贷=p.借贷,1,-1)*iif( p.借贷='借',1,-1)*b.商品数量) as fQty"
                    sSql = sSql & " ,0 as JFLJJE"
                    sSql = sSql & " ,0 AS DFLJJE"
                    sSql = sSql & " ,0 AS JFLJSL"
                    sSql = sSql & " ,0 AS DFLJSL"

                    sSql = sSql & " FROM (bg" & iPNum & " as b"
                    sSql = sSql & " Inner Join subject as a on b.科目代码 = a.科目代码)"

                    sSql = sSql & " ,subject as p"
                    sSql = sSql & " Where ((p.科目全称 is null) or p.科目全称='') "
                    sSql = sSql & " and a.科目代码 Like p.科目代码 + '%'"

                    sSql = sSql & " Group By p.科目代码"

                    sSql = sSql & " UNION ALL "

                    ' The raw rows add each code's own balance, quantity and debit and credit
                    ' totals. The outer GROUP BY then merges both halves into one row per code.
                    sSql = sSql & " select 科目代码 as fAcctCode ,期初余额 as fAmt,商品数量 as fQty,"
                    sSql = sSql & " 借方累计 AS JFLJJE,贷方累计 AS DFLJJE,0 AS JFLJSL,0 AS DFLJSL "
                    sSql = sSql & " FROM bg" & iPNum & " )Z "

                    sSql = sSql & " GROUP BY Z.fAcctCode"

                    sSql = sSql & " ORDER BY 1"

                    iP = iP + 1

                    If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (iP > BegPeriod), 1, "") Then
                        Exit Function
                    End If
                    If pAvi.xStoped() = True Then
                        Exit Function
                    End If
                Next
                pAvi.xAddStep()
            Else
                ' Sums the descendants' signed opening balances for each subject b, using debit as
                ' + and credit as -, then applies b's own sign. For example, under debit subject
                ' 1001, a debit child of 500 and a credit child of 200 give 300.
                sSql = "select b.科目代码 "
                sSql = sSql & " ,sum(a.期初余额*iif(a.借贷='借',1,-1)) * iif(b.借贷='借',1,-1)"
                sSql = sSql & " ,sum(a.商品数量*iif(a.借贷='借',1,-1)) * iif(b.借贷='借',1,-1)"
                sSql = sSql & " from bg" & iPeriodIndex & " a"
                sSql = sSql & " left join subject b on a.科目代码 like b.科目代码 + '%'"
                sSql = sSql & " group by b.科目代码,b.借贷"
                sSql = sSql & " order by 1"

                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                    Exit Function
                End If

                If pAvi.xStoped() = True Then
                    Exit Function
                End If

                pAvi.xAddStep()
            End If
        End If

        OnTranGLBal = True

    End Function

    '传票文件生成
    Private Function OnTranGLVoucher() As Boolean

        Dim sSql As String = ""
        OnTranGLVoucher = False

        ' Joins each period's header table pzhN to its line table pzN on the voucher number,
        ' skipping periods whose header file was not unpacked. If none exist, the empty query is
        ' still passed to the export call.
        For ii = iBegPeriodIndex To iEndPeriodIndex
            If File.Exists(mTempPath & "\pzh" & ii & ".dbf") Then
                ' UNION ALL is inserted only between blocks, so the first block starts the query.
                sSql = sSql & IIf(sSql = "", "", " UNION ALL ")
                sSql = sSql & " SELECT null"
                sSql = sSql & ",v.日期"
                sSql = sSql & ",month(v.日期)"
                sSql = sSql & ",''"
                sSql = sSql & ",v.凭证号"
                sSql = sSql & ",v.附单据"
                sSql = sSql & ",p.科目代码"
                sSql = sSql & ",p.摘要"
                sSql = sSql & ",p.借方金额"
                sSql = sSql & ",p.贷方金额"
                ' Quantity is placed on the debit side only when the debit amount is non-zero, and
                ' on the credit side likewise.
                sSql = sSql & ",iif(p.借方金额<>0,p.商品数量,0)"
                sSql = sSql & ",iif(p.贷方金额<>0,p.商品数量,0)"
                sSql = sSql & ",v.制单 "
                sSql = sSql & ",p.序号"
                ' The ORDER BY appended afterwards sorts by month, voucher number and line
                ' sequence, which are columns 3, 5 and 14 of this select list.
                sSql = sSql & " FROM pzh" & ii & " v inner join pz" & ii & " p "
                sSql = sSql & "      on v.凭证号 = p.凭证号"

            End If
        Next

        '最后,ORDER BY

        If sSql <> "" Then sSql = sSql & " Order by 3,5,14 "

        '执行文件提取 

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped() = True Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranGLVoucher = True

    End Function

    ''' <summary>
    ''' True when the file type is among the types selected for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Returns the text between the last "\" and the last ".". For "C:\data\abc.WXH", the start is
    ''' 8 and the end is 11, giving "abc". Without a dot, the end is the full length, so
    ''' "C:\data\abc" also gives "abc".
    ''' </summary>
    Private Function xGetFileNameWOExt(ByVal strSource As String) As String
        On Error Resume Next
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim strRes As String

        strRes = ""

        iStartPos = InStrRev(strSource, "\")
        iEndPos = InStrRev(strSource, ".") - 1
        If iEndPos < 0 Then
            iEndPos = Len(strSource)
        End If

        strRes = Mid(strSource, iStartPos + 1, iEndPos - iStartPos)

        Return strRes

    End Function

    Private Function xGetTempPath() As String
        Dim lpBuff = New With {.Value = New String(Chr(0), 1024)}
        Dim lResult As Integer
        Dim sRes As String

        sRes = ""
        lpBuff.Value = New String(Chr(0), Len(lpBuff.Value))
        ' The call writes into the preallocated 1024-character buffer, and only as many characters
        ' as it reports are kept.
        lResult = GetTempPath(Len(lpBuff.Value), lpBuff.Value)
        If lResult > 0 Then
            sRes = Strings.Left(lpBuff.Value, lResult)
        End If

        ' A failed call falls back to "C:". The trailing backslash is removed so callers can
        ' append "\name".
        If sRes = "" Then
            sRes = "C:"
        End If

        If Strings.Right(sRes, 1) = "\" Then
            sRes = Strings.Left(sRes, Len(sRes) - 1)
        End If
        Return sRes

    End Function


    ''' <summary>
    ''' Creates every missing folder along strDir. Because strDir is ByRef, the caller's string
    ''' gains a trailing backslash.
    ''' </summary>
    Private Function xCreateDir(ByRef strDir As String) As Boolean
        On Error GoTo Err_CreateDir

        Dim i As Byte
        Dim iDirLen As Byte
        Dim strTempDir As String
        Dim bolSucess As Boolean = False
        Dim bfirstserver As Boolean

        bolSucess = False

        bfirstserver = True


        If Strings.Right(strDir, 1) <> "\" Then
            strDir = strDir & "\"
        End If
        ' The length is held in a Byte, so a path longer than 255 characters raises an overflow,
        ' and the handler returns False.
        iDirLen = Len(strDir)

        bolSucess = True


        ' The scan starts at position 4 to skip a drive root such as "C:\". For "C:\tmp\abc\", the
        ' backslashes at 7 and 11 create "C:\tmp" and then "C:\tmp\abc".
        For i = 4 To iDirLen
            If Mid(strDir, i, 1) = "\" Then
                strTempDir = Strings.Left(strDir, i - 1)
                If Strings.Left(strTempDir, 2) <> "\\" Then
                    If Not Directory.Exists(strTempDir & "\") Then
                        MkDir(strTempDir & "\")
                    End If
                Else
                    ' For a network path the first prefix, which ends at the server name, is not
                    ' created; later prefixes are created like local ones.
                    If bfirstserver Then
                        bfirstserver = False
                    Else
                        '由于服务器名不同，所以需要重新判断
                        If Not Directory.Exists(strTempDir & "\") Then
                            MkDir(strTempDir & "\")
                        End If
                    End If
                End If

            End If
        Next

        ' When the final folder is missing, the function exits with the default False.
        If Directory.Exists(strDir & "\") Then
            Return True
        End If

        Exit Function

Err_CreateDir:
        Return False
    End Function

    ''' <summary>
    ''' Both paths are resolved to full form, and the base gains a trailing "\" so that "C:\T\ab"
    ''' does not count as inside "C:\T\a". For example, base "C:\T\abc" with "C:\T\abc\..\x"
    ''' resolves to "C:\T\x" and gives False. Any exception during resolution also gives False.
    ''' </summary>
    Private Function xIsInsideDir(ByVal sBase As String, ByVal sPath As String) As Boolean
        Try
            Dim sFullBase As String = Path.GetFullPath(sBase)
            If Not sFullBase.EndsWith("\") Then sFullBase = sFullBase & "\"
            Return Path.GetFullPath(sPath).StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cuts the text at the first NUL character, as found in fixed-width name fields. Text without
    ''' a NUL is returned unchanged.
    ''' </summary>
    Private Function xTrim(ByVal str As String) As String
        Dim posNull As Long
        posNull = InStr(1, str, Chr(0))

        If posNull Then
            xTrim = Strings.Left(str, posNull - 1)
        Else
            xTrim = str
        End If
    End Function

    ''' <summary>
    ''' One record header in the archive: a 120-byte name (indices 0 to 119) followed by a 4-byte
    ''' length, 124 bytes in all, matching the initial iBuf.
    ''' </summary>
    Private Structure t_FileInfo
        <VB.VBFixedArray(119)> Public sName() As Byte
        Public iLen As Integer
        Public Sub Initialize()
            ReDim sName(119)
        End Sub

    End Structure

    ''' <summary>
    ''' Unpacks an archive into a fresh temporary folder and returns that folder's path. A missing
    ''' archive shows a message and returns "". Because On Error Resume Next is active, failing
    ''' steps are skipped rather than reported.
    ''' </summary>
    Private Function sGet_Conn(ByVal sFile As String) As String
        Dim tmpFile As String
        Dim desFileNum As Integer
        Dim sourFileNumm As Integer
        Dim iBuf As Integer
        Dim i As t_FileInfo
        Dim iCount As Integer
        Dim m_tmpData() As Byte
        Dim sRes As String
        Dim iFGet As Integer
        Dim mDBFile As String

        On Error Resume Next
        sRes = ""

        If Not File.Exists(sFile) Then
            Call MsgBox("该帐套信息已经丢失!", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "")
            Return sRes
        End If

        ' The previous account's folder is emptied and removed first, so mTempPath only ever holds
        ' one archive's tables.
        If mTempPath <> "" Then
            Kill(mTempPath & "\*.*")
            RemoveDirectory(mTempPath)
        End If

        mDBFile = sFile

        mTempPath = xGetTempPath()

        If mTempPath = "" Then
            mTempPath = "C:"
        End If

        ' The folder is named after the archive without its extension. xCreateDir appends a
        ' backslash, which the next lines strip again.
        mTempPath = mTempPath & "\" & xGetFileNameWOExt(mDBFile)
        xCreateDir(mTempPath)
        If Strings.Right(mTempPath, 1) = "\" Then
            mTempPath = Strings.Left(mTempPath, Len(mTempPath) - 1)
        End If

        sourFileNumm = FreeFile()
        iBuf = 124
        iFGet = 4
        FileOpen(sourFileNumm, mDBFile, OpenMode.Binary, OpenAccess.Read)

        iCount = 0   ' 设置行计数器。
        Do While Not EOF(sourFileNumm)       ' 循环，直到文件尾
            ' Each loop reads one header and then that many data bytes, so the reads must stay in
            ' this order for the next header to line up.
            FileGet(sourFileNumm, i) ' 以字节读取数据
            ' The name bytes are decoded with the system default ANSI code page and cut at the
            ' first NUL.
            tmpFile = xTrim(StrConv(System.Text.Encoding.Default.GetString(i.sName), VbStrConv.None)).ToString


            If tmpFile <> "" Then
                tmpFile = mTempPath & "\" & tmpFile

                ' A length of 0 leaves m_tmpData unread and writes an empty file.
                iBuf = i.iLen
                If iBuf > 0 Then
                    ReDim m_tmpData(iBuf - 1)
                    FileGet(sourFileNumm, m_tmpData)
                End If

                ' Data for a name that would resolve outside mTempPath has already been read,
                ' keeping the stream aligned, but is not written to disk.
                If xIsInsideDir(mTempPath, tmpFile) Then
                    desFileNum = FreeFile()
                    FileOpen(desFileNum, tmpFile, OpenMode.Binary, OpenAccess.Write)
                    If iBuf > 0 Then
                        FilePut(desFileNum, m_tmpData)
                    End If
                    FileClose(desFileNum)
                End If
            End If
        Loop
        FileClose(sourFileNumm)

        ' The folder is returned even when some entries failed, so callers see a path whenever the
        ' archive existed.
        sRes = mTempPath
        Return sRes


    End Function
End Class
