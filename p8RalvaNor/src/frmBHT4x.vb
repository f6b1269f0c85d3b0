' Exports account sets of a finance and payroll package, whose books sit either in a data folder
' or in SQL Server databases. Installed copies are found through the registry, the account sets
' are shown as tree nodes, and choosing a node builds a connection string in m_sConn, then reads
' that set's year and periods. On transfer, each checked leaf node is visited in turn; each one
' resets the shared connection and calls the base batch routine. OnMyTranProc writes a definition
' file, then one query-driven file for each selected export kind. Most SQL runs through
' mFormInfo.MyP8Client, so its ConnectionString must point at the chosen database before any
' per-set query.
Imports CommLib
Imports VB = Microsoft.VisualBasic


Partial Public Class frmBHT4x
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the shared query client
    ''' whose ConnectionString is overwritten whenever another database is needed.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Holds whatever was last passed to OnLoadTree (a folder path for file data).
    ''' </summary>
    Private m_sFile As String = "" '数据文件
    '临时变量
    Private vAcct As DataRow '    主体
    ''' <summary>
    ''' Created in OnTranProc; each export step calls xAddStep after writing its file and checks
    ''' xStoped to end the export early.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the module-level values and are reloaded from them at the start of
    ''' every OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server in OnP8Start and is replaced by mFormInfo.eDataBaseType in OnLoadTree;
    ''' it picks the SQL dialect for xSQL_Case, xSQL_SubString and OnTranPeriod, and the client type
    ''' in GetSQLValues.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed as the count argument to the project,
    ''' account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer  '最末级
    Private mDBName As String = "" '    帐套名称
    ''' <summary>
    ''' Connection to the selected set's own database, rebuilt by OnLoadTreeItem and iniTranPar;
    ''' OnLoadPeriod and OnGetOption read it, so it must be built before they run.
    ''' </summary>
    Private m_sConn As String '    连接语句

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Calls the base first with Nothing, then fills mFormInfo: database collection, finance and
    ''' wage exports, Access or SQL Server, and a *.CWD file pattern with no path. It then calls the
    ''' base again with the filled object.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Wag}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_SQLServer}
        ' Default dialect until OnLoadTree copies the type the user actually chose.
        m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.CWD"
        mFormInfo.DataFileCaption = "保会通数据文件 (*.CWD)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Lists each registry subkey under the package key whose name contains "4." or "3."; a subkey
    ''' named 4.10 becomes the caption ending "Ver4.10". Each match gives a Hashtable with sName
    ''' (caption) and sPara (that subkey's DataDir value, "" when missing). With no subkeys or no
    ''' matches, an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim Search_Str As Hashtable = New Hashtable
        Dim arrReturn As ArrayList = New ArrayList
        Dim sPath As String = ""
        Dim sName As String = ""

        Dim arrKey As String() = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\SmFiles\Smcw", "")
        If arrKey.Length > 0 Then
            Dim i As Long
            For i = 0 To arrKey.Length - 1
                ' Like with *4.* matches "4." anywhere in the name, so a subkey such as 14.0 also
                ' qualifies.
                If arrKey(i) Like "*4.*" Or arrKey(i) Like "*3.*" Then
                    sName = "保会通财务软件 Ver" & arrKey(i)
                    sPath = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\SmFiles\Smcw\" & arrKey(i), "DataDir", "")))
                    ' A fresh Hashtable per match is needed because the ArrayList stores
                    ' references; reusing one table would make every entry show the last match.
                    Search_Str = New Hashtable
                    Search_Str.Add("sName", sName)
                    Search_Str.Add("sPara", sPath)
                    arrReturn.Add(Search_Str)
                End If
            Next
        End If
        Return arrReturn
    End Function

    ''' <summary>
    ''' Returns True only when StartPara names an existing file; it then switches to Access and
    ''' stores the path in DataFile and the server box. An empty argument, a missing file or any
    ''' error leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_Renamed
        OnAutoSearch = False
        If StartPara <> "" Then
            If System.IO.File.Exists(StartPara) = True Then
                mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
                mFormInfo.DataFile = StartPara
                cobServer.Text = StartPara
                OnAutoSearch = True
            End If
        End If
        Exit Function
err_Renamed:
    End Function

    ''' <summary>
    ''' Connects to the master database, by server name or by IP, instance and port depending on
    ''' bolConWithServer. It lists databases named "cwd" plus four characters plus four digits. For
    ''' a database cwdABCD1234, the code is ABCD, the name is cwdABCD1234 and the display text is
    ''' ABCD|cwdABCD1234.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo err_Renamed
        Dim vTable As DataTable = New DataTable
        ' Presetting the return value means the no-data exit and the error handler hand back an
        ' empty, column-less table rather than Nothing.
        OnLoadAcct = vTable
        Dim sConnstr As String
        If bolConWithServer = True Then
            sConnstr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnstr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim sSQL As String
        Dim arrZt As DataTable
        ' Characters 4 to 7 of the name are the four characters after the "cwd" prefix; the name
        ' appears twice so that columns 1 and 2 feed both ZtName and Database.
        sSQL = "select substring(name,4,4) "
        sSQL = sSQL & ",name"
        sSQL = sSQL & ",name "
        sSQL = sSQL & " from sysdatabases "
        sSQL = sSQL & " where name like 'cwd____[0-9][0-9][0-9][0-9]' "
        sSQL = sSQL & " order by name "
        mFormInfo.MyP8Client.ConnectionString = sConnstr
        mFormInfo.MyP8Client.CommandText = sSQL
        arrZt = mFormInfo.MyP8Client.GetDataTable
        Dim Result As DataTable = New DataTable
        Result.TableName = "AcctData"
        Result.Columns.Add("ZtBh")
        Result.Columns.Add("ZtName")
        Result.Columns.Add("Database")
        Result.Columns.Add("ServerName")
        Result.Columns.Add("DBType")
        Result.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        Result.Columns.Add("DispName")
        ' With no matching database, a message is shown and the preset empty table is returned
        ' instead of Result.
        If IsNothing(arrZt) = True OrElse arrZt.Rows.Count = 0 Then
            MsgBox("保会通财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim iRow As Integer
        Dim Row_Detail As DataRow
        For iRow = 0 To arrZt.Rows.Count - 1
            ' Rows whose code column formats to blank are skipped.
            If clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Row_Detail = Result.NewRow
                Row_Detail("ZtBh") = clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
                Row_Detail("ZtName") = clsComm.xFormat(arrZt.Rows(iRow)(1), clsComm.iDataFormat.iString, Nothing, 0)
                Row_Detail("Database") = clsComm.xFormat(arrZt.Rows(iRow)(2), clsComm.iDataFormat.iString, Nothing, 0)
                Row_Detail("ServerName") = cobServer
                Row_Detail("DBType") = m_DataBaseType
                ' DispName is "code|name"; it is column 5, which OnLoadTree uses as node text, and
                ' iniTranPar later splits it on "|" to get the company name.
                Row_Detail("DispName") = clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(arrZt.Rows(iRow)(1), clsComm.iDataFormat.iString, Nothing, 0)
                Result.Rows.Add(Row_Detail)
            End If
        Next
        Return Result
' Reached only on an error, because the normal path returns before this label; the caller then
' receives the preset empty table.
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists every database on the server except master, pubs, Northwind, msdb, model and tempdb;
    ''' upper() makes the exclusion case-insensitive. Codes are numbered from the row position, so
    ''' the third database listed gets code 003 and display text "003|" plus its name.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo err_Renamed
        Dim vTable As DataTable = New DataTable
        OnLoadAcctMore = vTable
        Dim sConn As String
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim sSQL As String
        Dim arrZt As DataTable
        mFormInfo.MyP8Client.ConnectionString = sConn
        sSQL = "select name"
        sSQL = sSQL & ",name"
        sSQL = sSQL & ",name "
        sSQL = sSQL & " from sysdatabases "
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL = sSQL & " order by name "
        Dim Result As DataTable = New DataTable
        Result.TableName = "AcctData"
        Result.Columns.Add("ZtBh")
        Result.Columns.Add("ZtName")
        Result.Columns.Add("Database")
        Result.Columns.Add("ServerName")
        Result.Columns.Add("DBType")
        Result.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        Result.Columns.Add("DispName")
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        arrZt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(arrZt) = True OrElse arrZt.Rows.Count = 0 Then
            MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim iRow As Integer
        Dim Row_Detail As DataRow
        For iRow = 0 To arrZt.Rows.Count - 1
            If clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Row_Detail = Result.NewRow
                ' Numbering follows iRow rather than a counter of added rows, so a skipped blank
                ' row would leave a gap in the codes.
                Row_Detail("ZtBh") = VB.Format(iRow + 1, "000")
                Row_Detail("ZtName") = clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
                Row_Detail("Database") = clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
                Row_Detail("ServerName") = cobServer
                Row_Detail("DBType") = m_DataBaseType
                Row_Detail("DispName") = VB.Format(iRow + 1, "000") & "|" & clsComm.xFormat(arrZt.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
                Result.Rows.Add(Row_Detail)
            End If
        Next
        Return Result
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the one-row account table for file data. The argument must be an existing directory;
    ''' it becomes set 001, named after the folder's last path part without extension, with the full
    ''' path as Database. Any other path returns the table with columns but no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtDataTable As DataTable = Nothing
        Dim result As New DataTable
        result.TableName = "AcctData"
        result.Columns.Add("ZtBh")
        result.Columns.Add("ZtName")
        result.Columns.Add("Database")
        result.Columns.Add("ServerName")
        result.Columns.Add("DBType")
        result.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        result.Columns.Add("DispName")

        If System.IO.Directory.Exists(sFile) = True Then
            Dim DataRow_Detail As DataRow
            DataRow_Detail = result.NewRow
            DataRow_Detail("ZtBh") = "001"
            DataRow_Detail("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            DataRow_Detail("Database") = sFile
            DataRow_Detail("ServerName") = cobServer.Text
            DataRow_Detail("DBType") = m_DataBaseType
            DataRow_Detail("DispName") = "001|" & clsComm.xGetFileNameWOExt(sFile)
            result.Rows.Add(DataRow_Detail)
        End If

        dtDataTable = result

        OnLoadDataFile = dtDataTable
    End Function  'OnLoadDatatFile

    ''' <summary>
    ''' Ignores its arguments and reads the single year in SYSTAB column PY, so the begin and end
    ''' years are always equal. A year of zero or less shows a message and stops. An empty result
    ''' cannot be converted to Integer, so it raises an error that the handler reports.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_Renamed
        Dim iBegYear As Integer = OnGetOption("PY")
        Dim iLastYear As Integer = OnGetOption("PY")
        If iBegYear <= 0 Then
            MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads SYSCSTAB rows with CS=4 and CSN below 13, in ascending order, through m_sConn; each
    ''' CSN value becomes one period entry. If nothing comes back, a message is shown and the base
    ''' receives an empty list. CurYear is taken from mFormInfo.iBegYear at this point.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo err_Renamed

        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String
        Dim arrValue As DataTable = Nothing
        Dim vArry As ArrayList = New ArrayList

        CurYear = mFormInfo.iBegYear
        '获取期间信息 
        sSQL = "select CSN"
        sSQL = sSQL & " from SYSCSTAB"
        sSQL = sSQL & " where CS =4"
        sSQL = sSQL & " and CSN <13"
        sSQL = sSQL & " order by 1"
        '挂载
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        '取数据
        arrValue = mFormInfo.MyP8Client.GetDataTable
        '数据初始化
        If IsNothing(arrValue) = True OrElse arrValue.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim iRow As Integer
            For iRow = 0 To arrValue.Rows.Count - 1
                vArry.Add(arrValue.Rows(iRow)(0))
            Next
        End If
        MyBase.OnLoadPeriod(vArry)
        Exit Function
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Picks the account source by database type: folder data goes through OnLoadDataFile, and SQL
    ''' Server goes through OnLoadAcct or OnLoadAcctMore depending on m_eLoadType. Each row becomes
    ''' a top-level node whose text is DispName and whose Tag is the DataRow; the first set is then
    ''' selected. If neither load type applies, arrZtData stays Nothing, and reading its Rows raises
    ''' an error that the handler reports.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_Renamed
        ' Copied first so that the DBType stored in each row, and the SQL dialect used later,
        ' match the type the user chose.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim arrZtData As DataTable = Nothing ' 账套信息	文件或服务器
        '获取基本信息
        m_sFile = sFile
        '获取帐套信息
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            arrZtData = OnLoadDataFile(sFile)
        Else
            If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
                arrZtData = OnLoadAcct()
            ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
                arrZtData = OnLoadAcctMore()
            End If
        End If
        '加载账套节点信息
        Dim iRow As Integer
        Dim vTmpnote As TreeNode
        For iRow = 0 To arrZtData.Rows.Count - 1
            vTmpnote = TVItems.Nodes.Add(arrZtData.Rows.Item(iRow).Item(5))
            vTmpnote.Tag = arrZtData.Rows.Item(iRow)
        Next iRow
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Runs only for nodes tagged with a DataRow. It builds m_sConn for that set's database, points
    ''' the shared client at it, and fills the customer name from SYSTAB column NA, falling back to
    ''' the node text. Year and periods are loaded last because both depend on m_sConn already being
    ''' set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                                mFormInfo.eDataBaseType, _
                                                mDBName, _
                                                cobServer.Text, _
                                                "", _
                                                "", _
                                                txtUID.Text, _
                                                txtPWD.Text, _
                                                "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                                mFormInfo.eDataBaseType, _
                                                mDBName, _
                                                txtIP.Text, _
                                                txtInstance.Text, _
                                                txtPort.Text, _
                                                txtUID.Text, _
                                                txtPWD.Text, _
                                                "", "", "")

            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Each OnGetOption call opens its own query, so NA is read twice when it is present.
            If OnGetOption("NA") <> "" Then
                txtCustName.Text = OnGetOption("NA")
            Else
                txtCustName.Text = e.Text

            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    '返回选中的节点
    Private Function GetNode(ByVal e) As Boolean
        For Each vTreenode As TreeNode In e.Nodes
            If vTreenode.Checked = True AndAlso vTreenode.Nodes.Count = 0 AndAlso vTreenode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vTreenode)
            Else
                GetNode(vTreenode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account set for export: it takes the row and database name from the node, then
    ''' sets sCompanyName from the text after "|" (001|Books gives Books), or the whole text when
    ''' there is no bar. It rebuilds m_sConn and the shared client's connection before running the
    ''' base batch, so each batch reads its own set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        '获取公司名称
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                            mFormInfo.eDataBaseType, _
                                            mDBName, _
                                            cobServer.Text, _
                                            "", _
                                            "", _
                                            txtUID.Text, _
                                            txtPWD.Text, _
                                            "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                            mFormInfo.eDataBaseType, _
                                            mDBName, _
                                            txtIP.Text, _
                                            txtInstance.Text, _
                                            txtPort.Text, _
                                            txtUID.Text, _
                                            txtPWD.Text, _
                                            "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if input checks fail. Otherwise it creates a single-bar progress object, shares it
    ''' through mFormInfo.TranPgr, and sizes it from clsProStep. It then exports every checked set
    ''' through GetNode and finishes with the base OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vClsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vClsProStep.OnGetSetp, 0)
        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Refreshes the year, period range, export path and export kinds from the module-level values.
    ''' It writes the definition file with a period count of EndPeriod - BegPeriod + 1 (periods 3 to
    ''' 5 give 3). The finance files then run in a fixed order: periods, project types, projects,
    ''' accounts, balances, vouchers. Wages come last. OnExportOK is reached only when every
    ''' selected step succeeds.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
                            iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Each step returns False on its own failure or stop, and that ends the export before
        ' the later steps.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' AndAlso keeps a step from running unless its file type was selected.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function '系统期间信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function '核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function '会计科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function '发生额及余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function '凭证
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                If Not OnTranWage() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True
    End Function

    '期间信息
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = "select b.CSN"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & ",DateSerial(LEFT(b.CSVAL,4) , mid(b.CSVAL,5,2) , mid(b.CSVAL,7,2))"
            sSQL = sSQL & ",DateSerial(LEFT(e.CSVAL,4) , mid(e.CSVAL,5,2) , mid(e.CSVAL,7,2)) - iif(e.CSN=13,0,1)"
        Else
            sSQL = sSQL & ",convert(datetime,LEFT(b.CSVAL,4)+'-'+substring(b.CSVAL,5,2)+'-'+substring(b.CSVAL,7,2),20)"
            sSQL = sSQL & ",convert(datetime,LEFT(e.CSVAL,4)+'-'+substring(e.CSVAL,5,2)+'-'+substring(e.CSVAL,7,2),20) - (case when e.CSN=13 then 0 else 1 end)"
        End If
        sSQL = sSQL & " from SYSCSTAB b"
        sSQL = sSQL & " left join SYSCSTAB e on b.CS=e.CS and b.CSN=e.CSN-1"

        sSQL = sSQL & " where b.CS=4"
        sSQL = sSQL & " and b.CSN<13"

        sSQL = sSQL & " order by 1"
        '写文件
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Resetting iMaxProjectCount to 0 here means the later project, account, balance and voucher
    ''' exports receive 0 as their count argument.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportProjectType, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         1, "") = False Then Exit Function
        '写文件
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports projects through the shared client, passing the count set by OnTranProjectType.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportProject, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         iMaxProjectCount, "") = False Then Exit Function
        '写文件
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' One row per account in SUBT: code, name, first code character as class, a direction flag,
    ''' and a constant 0. The flag is 1 when the code starts with 1 or 4 and -1 otherwise, so 1001
    ''' gives 1 and 2201 gives -1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim sSubno As String = ""
        OnTranAccount = False
        sSQL = "SELECT KNO"
        sSQL = sSQL & ",NA"
        sSQL = sSQL & ",LEFT(KNO,1)"
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "LEFT(KNO,1)='1' or LEFT(KNO,1)='4'", 1, -1)
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM SUBT"
        '执行语句
        sSQL = sSQL & " Order By 1"
        '写文件
        If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportAccount, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '余额表
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod
                ' The outer query adds the two UNION branches per account: one branch carries only
                ' opening amounts and the other only movements, so summing gives one complete row
                ' per account for period i.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL = sSQL & " FROM ( "
                sSQL = sSQL & " select a.KNO as KMDM,"
                sSQL = sSQL & i & " AS QJ "
                ' Each line is signed by f (1 debit, -1 credit, as the CASE columns below read
                ' it), then multiplied by the account's direction; a debit of 100 to account 1002
                ' gives +100 and the same debit to 2201 gives -100.
                sSQL = sSQL & ",sum(b.f * b.MY) * " & DBExpand.xSQL_Case(m_DataBaseType, "LEFT(a.KNO,1)='1' or LEFT(a.KNO,1)='4'", 1, -1) & " AS QCYE "
                sSQL = sSQL & ",sum(b.f * b.NU) * " & DBExpand.xSQL_Case(m_DataBaseType, "LEFT(a.KNO,1)='1' or LEFT(a.KNO,1)='4'", 1, -1) & " AS QCSL "
                sSQL = sSQL & ", 0 AS JFLJJE "
                sSQL = sSQL & ", 0 AS DFLJJE "
                sSQL = sSQL & ", 0 AS JFLJSL "
                sSQL = sSQL & ", 0 AS DFLJSL "
                sSQL = sSQL & " FROM SUBT a"
                sSQL = sSQL & ",P0 b "
                ' Matching the code itself or the code followed by "-" rolls sub-accounts up into
                ' their parent, so 1002-01 counts toward 1002 but 10021 does not.
                sSQL = sSQL & " where (b.KNO LIKE rtrim(a.KNO) + '-%' or b.KNO = a.KNO)"
                ' Periods are compared as two-digit text; Format pads 3 to "03", so "03" sorts
                ' before "10" as the numbers do.
                sSQL = sSQL & " and (b.RN=0 or b.TT < '" & Format(i, "00") & "')"
                sSQL = sSQL & " group by a.KNO"
                sSQL = sSQL & " UNION ALL "
                sSQL = sSQL & " select a.KNO as KMDM,"
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & ", 0 AS QCYE "
                sSQL = sSQL & ", 0 AS QCSL "
                sSQL = sSQL & ", SUM(CASE WHEN B.F=1 THEN B.MY ELSE 0 END)  AS JFLJJE "
                sSQL = sSQL & ", SUM(CASE WHEN B.F=-1 THEN B.MY ELSE 0 END) AS DFLJJE "
                sSQL = sSQL & ", SUM(CASE WHEN B.F=1 THEN B.NU ELSE 0 END) AS JFLJSL "
                sSQL = sSQL & ", SUM(CASE WHEN B.F=-1 THEN B.NU ELSE 0 END) AS DFLJSL "
                sSQL = sSQL & " FROM SUBT a"
                sSQL = sSQL & ",P0 b "
                sSQL = sSQL & " where (b.KNO LIKE rtrim(a.KNO) + '-%' or b.KNO = a.KNO)"
                ' Only rows with RN=0 or period exactly i feed the movement columns.
                sSQL = sSQL & " and (b.RN=0 or b.TT = '" & Format(i, "00") & "')"
                sSQL = sSQL & " group by a.KNO"
                sSQL = sSQL & " )V "
                sSQL = sSQL & " GROUP BY V.KMDM"
                sSQL = sSQL & " order by 1,2"
                '写文件
                If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportGLBal, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         i > BegPeriod, _
                                         1, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            ' One progress step for the whole balance export, taken after all periods are written.
            pAvi.xAddStep()
        Else
            ' Without per-period mode, a single query gives each account's signed opening amount
            ' and quantity from rows with RN=0 or a period before BegPeriod.
            sSQL = "select a.KNO"
            sSQL = sSQL & ",sum(b.f * b.MY) * " & DBExpand.xSQL_Case(m_DataBaseType, "LEFT(a.KNO,1)='1' or LEFT(a.KNO,1)='4'", 1, -1)
            sSQL = sSQL & ",sum(b.f * b.NU) * " & DBExpand.xSQL_Case(m_DataBaseType, "LEFT(a.KNO,1)='1' or LEFT(a.KNO,1)='4'", 1, -1)
            sSQL = sSQL & " FROM SUBT a"
            sSQL = sSQL & ",P0 b "
            sSQL = sSQL & " where (b.KNO LIKE rtrim(a.KNO) + '-%' or b.KNO = a.KNO)"
            sSQL = sSQL & " and (b.RN=0 or b.TT < '" & Format(BegPeriod, "00") & "')"
            sSQL = sSQL & " group by a.KNO"
            '执行语句
            sSQL = sSQL & " ORDER BY 1, 2"
            '写文件
            If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportGLBal, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' One row per voucher line, joining the header (CERDIR) to its lines (P0) on period and
    ''' voucher number, within BegPeriod to EndPeriod. Rows are ordered by period, voucher and line
    ''' number. The voucher kind is the CERCLS name whose CNO prefixes the voucher number, and the
    ''' handler's name comes from OPR.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT NULL"
        ' fn_Date turns the header's text date into a dashed date string.
        sSQL = sSQL & "," & fn_Date("m.T")
        sSQL = sSQL & ",m.TT" '期间	
        sSQL = sSQL & ",(select NA from CERCLS where m.CER like rtrim(CNO)+'%')" '凭证种类名称	
        sSQL = sSQL & ",m.CER" '凭证编号	
        sSQL = sSQL & ",m.PN" '附件数	
        sSQL = sSQL & ",b.KNO" '科目代码	
        sSQL = sSQL & ",b.MRY" '摘要	
        ' Amount and quantity go to the debit columns when f=1 and to the credit columns
        ' otherwise, with 0 in the other column.
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "b.MY", 0) '借方金额	
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.MY") '贷方金额	
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "b.NU", 0) '数量借方	
        sSQL = sSQL & "," & DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.NU") '数量贷方	
        sSQL = sSQL & ",(select NA from OPR where OPNO = m.OPP)" '经手人	
        sSQL = sSQL & " FROM CERDIR m"
        sSQL = sSQL & " INNER JOIN P0 b on m.TT=b.TT and m.CER=b.CER"
        sSQL = sSQL & " Where m.TT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL = sSQL & " order by m.TT,m.CER,b.RN"
        '写文件
        If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportGLVoucher, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Exports wage values from GzVal for periods BegPeriod to EndPeriod, ordered by period,
    ''' employee code and column. Names are looked up from GzMen (per period and code), GzDw
    ''' (department) and GzCol (per format and column), with a constant 1 in the fifth column.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sSQL As String = ""
        OnTranWage = False
        '获取周期信息
        sSQL = "select v.TT"
        sSQL = sSQL & ",v.KNO"
        sSQL = sSQL & ",(select NA from GzMen where TT=v.TT and KNO=v.KNO)"
        sSQL = sSQL & ",(select NA from GzDw where KNO=v.DW)"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",(select NA from GzCol where FMT=v.FMT and KNO=v.COL)"
        sSQL = sSQL & ",v.MY"
        sSQL = sSQL & " from GzVal v"
        sSQL = sSQL & " where v.TT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL = sSQL & " order by v.TT,v.KNO,v.COL"
        '写文件
        If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportWage, _
                                         mFormInfo.MyP8Client, _
                                         sSQL, _
                                         pAvi, _
                                         False, _
                                         1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranWage = True
    End Function


    ''' <summary>
    ''' True when the user's selected file types include the numeric value of i; each export step in
    ''' OnMyTranProc is gated by this.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads column sKey from SYSTAB through m_sConn and returns the first value as text. The key
    ''' is pasted into the SQL, so only fixed column names such as PY and NA are passed here.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSQL As String = "select " & sKey & " from SYSTAB"
        OnGetOption = GetSQLValues(m_sConn, sSQL)
    End Function

    ''' <summary>
    ''' Uses its own P8Client of the current dialect, leaving the shared client's command untouched.
    ''' It returns the formatted first value, or "" when the value is blank or any error occurs.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo err_Renamed
        Dim mclsData As New P8Client(m_DataBaseType)

        GetSQLValues = ""
        mclsData.ConnectionString = sConn
        mclsData.CommandText = sSQL
        Dim sValue As String = clsComm.xFormat(mclsData.GetValue.ToString, clsComm.iDataFormat.iString, Nothing, 0)
        If sValue <> "" Then Return sValue
        Exit Function
err_Renamed:
    End Function

    ''' <summary>
    ''' Builds a SQL expression for the dialect in m_DataBaseType that joins characters 1-4, 5-6 and
    ''' 7-8 of an eight-character date column with dashes, so yyyymmdd becomes yyyy-mm-dd.
    ''' </summary>
    Private Function fn_Date(ByVal fDate As String) As String
        fn_Date = DBExpand.xSQL_SubString(m_DataBaseType, fDate, 1, 4) & "+'-'+" & DBExpand.xSQL_SubString(m_DataBaseType, fDate, 5, 2) & "+'-'+" & DBExpand.xSQL_SubString(m_DataBaseType, fDate, 7, 2)
    End Function

End Class
