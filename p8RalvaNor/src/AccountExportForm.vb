''' <summary>
''' Lists the account sets of a locally installed accounting database and exports the checked ones
''' to files through mExportClass. OnLoadTree fills TVItems from either the master account table or
''' one data file, and tags each node with its DataRow. Selecting a node builds m_sConn, sets mZTID
''' and loads years and periods. OnTranProc walks the checked leaves through GetNode and iniTranPar,
''' which reset the per-set state before OnTranBatch. Every table name embeds mZTID, so OnGetZTID
''' must run before any query that uses OnGetTableName, and OnGetOption also needs m_sConn to be set
''' first.
''' </summary>
Public Class AccountExportForm
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These three values are copied from the shared year and period settings when the form is
    ''' built, and OnMyTranProc copies them again before each export, so later changes are picked
    ''' up.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access and is replaced by mFormInfo.eDataBaseType in OnLoadTree before any DBType
    ''' cell is filled.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    Dim m_sConn As String
    ''' <summary>
    ''' A four-character set code set by OnGetZTID; OnGetTableName puts it into every table name, so
    ''' queries before it is set hit tables named "TZ_...".
    ''' </summary>
    Dim mZTID As String = ""
    Dim sSplit As String = ""

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called twice: first with Nothing, then at the end with the filled
        ' mFormInfo.
        MyBase.OnP8Start(Nothing)
        '这部分信息必需填写
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}

        '这部分信息不必填,如果不填页使用系统默认的
        '数据文件,如果不涉及到,使用者可以不填以下信息

        mFormInfo.DataUsePath = False
        ' Each '?' matches one character, so the pattern fits "ZT" plus the four characters that
        ' OnGetZTID reads from position 3 of the file name.
        mFormInfo.DataFile = "ZT????.mdb"

        mFormInfo.DataFileCaption = "A9数据文件 (ZT????.mdb)"

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "A9CWXT.MDB"
        mFormInfo.AcctFileCaption = "A9帐套文件 (A9CWXT.MDB)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, or one Hashtable when a matching uninstall entry exists; DisplayName
    ''' and the App Paths "Path" value are read from HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim m_clsHashTable As New Hashtable
        Dim arrNames As New ArrayList
        Dim sPath As String = ""
        sName = CommLib.clsComm.xGetUninstall("*A9财务*")
        If sName <> "" Then
            sName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))

            sPath = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                            "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\A9CWXT.exe", "Path", ""))

            ' The caller reads the keys "sName" and "sPara", so they must keep these spellings.
            m_clsHashTable.Add("sName", sName)
            m_clsHashTable.Add("sPara", sPath)
            arrNames.Add(m_clsHashTable)
        End If

        Return arrNames
    End Function

    ''' <summary>
    ''' StartPara is treated as the install folder. The master file is expected under its Database
    ''' subfolder, and both mAcctFile and the server box get that path. Any error jumps to L0 and
    ''' leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Dim sTempPath As String
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            sTempPath = StartPara & "\Database\A9CWXT.MDB"
            If IO.File.Exists(sTempPath) Then
                mFormInfo.mAcctFile = sTempPath
                cobServer.Text = sTempPath
                OnAutoSearch = True
            End If
        End If

        Exit Function
L0:
    End Function
    ''' <summary>
    ''' Reads every account set from the master table and returns rows in the same six-column layout
    ''' as OnLoadDataFile. OnLoadTree reads column 5, and the node handlers read column 2.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim mTempData As New DataTable
        ' The return value is bound to this first empty table; reassigning mTempData later does
        ' not change it. So the error path and the no-sets path both return an empty table with no
        ' columns.
        OnLoadAcctFile = mTempData
        Dim cfgConfigData As String = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSql As String = ""
        sSql = "SELECT ZTID"
        sSql = sSql & " ,ZTMC"
        ' Builds the display text "ZTID|ZTMC", for example "0001|Head Office". iniTranPar later
        ' splits it on "|" to get the company name.
        sSql = sSql & " ,ZTID + '|'+ ZTMC"
        ' Builds each set's data file path from the master file's folder. For example, master
        ' C:\App\Database\X.MDB with ZTID 0001 gives C:\App\Database\ZT0001.mdb.
        sSql = sSql & " ,'" & CommLib.clsFile.GetParentPath(sFile) & "\ZT'+ ZTID + '.mdb'"
        sSql = sSql & " FROM TZ_XT_ZTXX"
        sSql = sSql & " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = cfgConfigData
        mFormInfo.MyP8Client.CommandText = sSql
        mTempData = mFormInfo.MyP8Client.GetDataTable
        Dim mData As New DataTable
        mData.TableName = "AcctData"
        mData.Columns.Add("ZtBh")
        mData.Columns.Add("ZtName")
        mData.Columns.Add("Database")
        mData.Columns.Add("ServerName")
        mData.Columns.Add("DBType")
        mData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        mData.Columns.Add("DispName")

        '数据库表中没有一个帐套
        If IsNothing(mTempData) OrElse mTempData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无A9财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        Dim mNewRow As DataRow
        For i = 0 To mTempData.Rows.Count - 1
            ' Rows with a blank ZTID are skipped. Item indexes follow the SELECT order: 0 ZTID, 1
            ' ZTMC, 2 display text, 3 file path.
            If CommLib.clsComm.xFormat(mTempData.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                mNewRow = mData.NewRow
                mNewRow("ZtBh") = CommLib.clsComm.xFormat(mTempData.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                mNewRow("ZtName") = CommLib.clsComm.xFormat(mTempData.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                mNewRow("Database") = CommLib.clsComm.xFormat(mTempData.Rows(i).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                mNewRow("ServerName") = cobServer.Text
                mNewRow("DBType") = m_DataBaseType
                mNewRow("DispName") = CommLib.clsComm.xFormat(mTempData.Rows(i).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                mData.Rows.Add(mNewRow)
            End If
        Next
        Return mData
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds a one-row table for a single chosen data file. It returns Nothing when the file does
    ''' not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim newRow As DataRow

        If Not IO.File.Exists(sFile) Then Exit Function
        Dim mTempData As New DataTable
        mTempData.TableName = "AcctData"
        mTempData.Columns.Add("ZtBh")
        mTempData.Columns.Add("ZtName")
        mTempData.Columns.Add("Database")
        mTempData.Columns.Add("ServerName")
        mTempData.Columns.Add("DBType")
        mTempData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        mTempData.Columns.Add("DispName")

        If IO.File.Exists(sFile) Then
            newRow = mTempData.NewRow
            ' Takes the file name from character 3 with no length, so ZT0001.mdb gives "0001".
            ' Unlike OnGetZTID, longer names keep all their trailing characters.
            newRow("ZtBh") = Mid(CommLib.clsComm.xGetFileNameWOExt(sFile), 3)
            newRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            newRow("Database") = sFile
            newRow("ServerName") = cobServer.Text
            newRow("DBType") = m_DataBaseType
            newRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            mTempData.Rows.Add(newRow)
        End If
        Return mTempData
    End Function
#Region "年度，月份"

    ''' <summary>
    ''' Clears the base year range first. If the set code cannot be obtained, it stays at 0,0.
    ''' Otherwise the years come from the options QYKJN and DQKJN, and an empty option makes CInt
    ''' fail into L0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBeginYear As Integer
        Dim iLastYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        If Not OnGetZTID(mDBName) Then Exit Function
        iBeginYear = CInt(OnGetOption("QYKJN"))
        iLastYear = CInt(OnGetOption("DQKJN"))
        MyBase.OnLoadYear(iBeginYear, iLastYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the KJY values stored for the selected year in the HJQJ table. The list starts at
    ''' QYKJY only when the year equals QYKJN, and at 1 otherwise.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String = ""
        Dim mPeriodData As DataTable = Nothing
        Dim newPeriod As ArrayList = New ArrayList
        Dim i As Integer
        Dim iBeginPeriod As Integer

        CurYear = mFormInfo.iBegYear
        ' For example, if QYKJN matches the selected year and QYKJY is 7, only periods 7 and later
        ' are listed; for any other year the list starts at 1.
        If CurYear = OnGetOption("QYKJN") Then
            iBeginPeriod = CInt(CommLib.clsComm.xFormat(OnGetOption("QYKJY"), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))
        Else
            iBeginPeriod = 1
        End If

        sSql = "select KJY"
        sSql = sSql & " from " & OnGetTableName("HJQJ")
        sSql = sSql & " where KJN = " & CurYear
        sSql = sSql & " and KJY >= " & iBeginPeriod
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mPeriodData = mFormInfo.MyP8Client.GetDataTable
        ' When no periods are found, the message is shown and the base still receives the empty
        ' list, so earlier periods are cleared.
        If IsNothing(mPeriodData) OrElse mPeriodData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To mPeriodData.Rows.Count - 1
                newPeriod.Add(mPeriodData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(newPeriod)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#End Region
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        '修改tree中dbType的数据库类型值[在treeview中所有的数据类型都不正常]
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim mData As DataTable = Nothing
        m_sFile = sFile

        ' The collect style chooses the source: account mode reads the master file set up in
        ' OnAutoSearch, and any other style treats sFile itself as one data file.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            mData = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            mData = OnLoadDataFile(sFile)
        End If

        Dim tempnode As TreeNode
        Dim i As Integer
        For i = 0 To mData.Rows.Count - 1
            ' Item(5) is DispName. The Tag keeps the whole DataRow so that OnLoadTreeItem and
            ' iniTranPar can read the file path from column 2.
            tempnode = TVItems.Nodes.Add(mData.Rows(i).Item(5))
            tempnode.Tag = mData.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow react. The connection is set before OnLoadYear because
    ''' OnGetOption and OnLoadPeriod query through m_sConn. OnLoadYear must run before OnLoadPeriod
    ''' because it sets mZTID.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim c As DataRow
        If e.Tag.GetType Is GetType(DataRow) Then
            c = e.Tag
            vAcct = c
            mDBName = c(2)
            ' bolConWithServer chooses between the form's saved account server settings and the
            ' IP, instance and port boxes. The same choice is repeated in iniTranPar.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            ' The company name falls back to the node text when the DWMC option is empty or
            ' missing.
            If OnGetOption("DWMC") = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGetOption("DWMC")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search that takes e late-bound, so it accepts the TreeView at the top and
    ''' TreeNodes below it. A node is exported only if it is checked, has no children and is tagged
    ''' with a DataRow; any other node is searched through its children. Results of the recursive
    ''' calls are ignored.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tempNode As TreeNode
        For Each tempNode In e.Nodes
            If tempNode.Checked AndAlso tempNode.Nodes.Count = 0 AndAlso tempNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tempNode)
            Else
                Call GetNode(tempNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets the per-set state in order: row, file path, set code, company name, then connection.
    ''' OnTranBatch runs only after all of it is in place.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Dim c As DataRow = e.Tag
        vAcct = c
        mDBName = c(2)
        ' The result is ignored; if the code is not four digits, mZTID keeps whatever the prompt
        ' returned.
        OnGetZTID(mDBName)
        If InStr(e.Text, "|") > 0 Then
            ' For example, "0001|Head Office" gives "Head Office"; text without "|" is used whole
            ' after trimming.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops before creating the progress bar when input checks fail. The bar is stored in
    ''' mFormInfo.TranPgr and pAvi, and every export step calls xAddStep on it. Its step count comes
    ''' from clsProStep before any set is processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim mclsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mclsProStep.OnGetSetp, 0)

        Call Me.GetNode(TVItems)
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 4
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        sSplit = Me.xGetSplitCode()
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        ' Each export runs only when its file type is selected; AndAlso skips the call otherwise,
        ' so an unselected step cannot fail. The first step that returns False ends the run
        ' without OnExportOK and with a False result.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '账套基本信息表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            '工时项目基本信息表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            '工时明细科目信息表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '科目余额及变动表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            '期初余额表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            '凭证表
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports the periods of CurYear with the KSRQ and JSRQ columns, for all periods and not only
    ''' BegPeriod to EndPeriod.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        sSql = "SELECT KJY"
        sSql = sSql & ",KSRQ"
        sSql = sSql & ",JSRQ"
        sSql = sSql & " FROM " & OnGetTableName("HJQJ")
        sSql = sSql & " where KJN = " & CurYear
        sSql = sSql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        ' A user stop returns False, and OnMyTranProc then skips the remaining exports.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""
        OnTranProjectType = False

        ' Four matches the four HSXM columns in the balance and voucher queries. iMaxProjectCount
        ' is also set in OnMyTranProc, so the later exports that pass it see 4 even when this step
        ' is skipped.
        iMaxProjectCount = 4

        sSql = "SELECT LBBH"
        sSql = sSql & ",LBMC"
        sSql = sSql & " FROM " & OnGetTableName("HSXMLB")
        sSql = sSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Reads the category list, then builds one UNION ALL query with one SELECT per category's own
    ''' detail table. For example, categories 01 and 02 read TZ0001_HSXMMX01 and TZ0001_HSXMMX02,
    ''' each row led by its category code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim mData As DataTable = Nothing

        Dim lTypeCode As String
        Dim i As Integer
        OnTranProject = False
        sSql = "SELECT LBBH"
        sSql = sSql & ",LBMC"
        sSql = sSql & " FROM " & OnGetTableName("HSXMLB")
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        ' Runs on m_sConn, the connection of the set being exported.
        mData = mFormInfo.MyP8Client.GetDataTable

        sSql = ""
        For i = 0 To mData.Rows.Count - 1
            lTypeCode = mData.Rows(i).Item(0)
            If i > 0 Then sSql = sSql & " union all"
            sSql = sSql & " SELECT '" & lTypeCode & "'"
            sSql = sSql & ",MXBH"
            sSql = sSql & ",MXMC"
            ' The constant '' and the two 1 columns fill the fixed column layout of the project
            ' export.
            sSql = sSql & ",''"
            sSql = sSql & ",1"
            sSql = sSql & ",1"
            sSql = sSql & " FROM " & OnGetTableName("HSXMMX" & lTypeCode)
        Next

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' The type column is the first character of KMDM, so "1001" gives "1". The direction column
    ''' maps YEFX '0' to 1 and any other value to -1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        '科目代码,科目名称,科目类型, 余额方向 0为借 1为贷,核算类别编号
        sSql = "SELECT KMDM"
        sSql = sSql & ",KMMC"
        sSql = sSql & ",left(KMDM,1)"
        sSql = sSql & ",iif(YEFX='0',1,-1)"
        sSql = sSql & ",HSLBBH"
        sSql = sSql & " FROM " & OnGetTableName("KMDM")
        sSql = sSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLBal = False

        ' OnIsZZGLBal chooses the mode. The first branch writes one block per period; the other
        ' writes only BegPeriod opening values, with project splits.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Each period joins that period's KMYE opening values to its PZGL_D sums: JDBZ '0'
            ' goes into the JFLJ columns and '1' into the DFLJ columns. Grouping by KMDM folds
            ' both halves into one row per account, and MAX(V.QJ) is simply i.
            For i = BegPeriod To EndPeriod
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql = sSql & " FROM ( "
                sSql = sSql & " SELECT KMDM AS KMDM, "
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,YC_J AS QCYE "
                sSql = sSql & " ,YC_S AS QCSL "
                sSql = sSql & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql = sSql & " FROM " & OnGetTableName("KMYE")
                sSql = sSql & " where KJN= " & CurYear
                sSql = sSql & " and   KJY= " & i
                sSql = sSql & " UNION ALL "
                sSql = sSql & " SELECT KMDM AS KMDM, "
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,0 AS QCYE "
                sSql = sSql & " ,0 AS QCSL "
                sSql = sSql & " ,SUM(IIF(JDBZ='0',JE,0)) AS JFLJJE "
                sSql = sSql & " ,SUM(IIF(JDBZ='1',JE,0)) AS DFLJJE "
                sSql = sSql & " ,SUM(IIF(JDBZ='0',SL,0)) AS JFLJSL "
                sSql = sSql & " ,SUM(IIF(JDBZ='1',SL,0)) AS DFLJSL "
                sSql = sSql & " FROM " & OnGetTableName("PZGL_D")
                sSql = sSql & " where KJN= " & CurYear
                sSql = sSql & " and   KJY= " & i
                sSql = sSql & " group by KMDM"
                sSql = sSql & " )V "
                sSql = sSql & " GROUP BY V.KMDM"
                sSql = sSql & " order by 1,2"

                ' The flag is False only for the first period. For periods 3 to 5, the call for 3
                ' passes False and the calls for 4 and 5 pass True. The progress step is added
                ' once, after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            '期初值
            sSql = "select KMDM"
            sSql = sSql & ",NULL"
            sSql = sSql & ",NULL"
            sSql = sSql & ",NULL"
            sSql = sSql & ",NULL"
            sSql = sSql & ",YC_J"
            sSql = sSql & ",YC_S"
            sSql = sSql & " FROM " & OnGetTableName("KMYE")
            sSql = sSql & " where KJN= " & CurYear
            sSql = sSql & " and   KJY= " & BegPeriod

            '项目期初数
            sSql = sSql & " UNION ALL "
            sSql = sSql & " select KMDM "
            ' HSXM is read as comma-separated "category:code" segments, and each column takes the
            ' text after one colon up to the next comma. For "01:A1,02:B7": the colon is at 3 and
            ' the comma at 6, so Mid(4, 6-1-3=2) gives "A1". The second colon at 9 with no further
            ' comma gives Mid(10, 11-9=2), "B7". Columns three and four get '' because the text
            ' has fewer than two commas.
            sSql = sSql & ",mid(HSXM,InStr(1,HSXM,':')+1,iif(HSXM like '%,%',InStr(1,HSXM,',')-1,len(HSXM))-InStr(1,HSXM,':')) "
            sSql = sSql & " ,iif(HSXM like '%,%',mid(HSXM,instr(InStr(1,HSXM,':')+1,HSXM,':')+1 "
            sSql = sSql & " ,iif(HSXM like '%,%,%',InStr(InStr(1,HSXM,',')+1,HSXM,',')-1,len(HSXM))- instr(InStr(1,HSXM,':')+1,HSXM,':')),'') "

            sSql = sSql & " ,iif(HSXM like '%,%,%'"
            sSql = sSql & " ,mid(HSXM,instr(instr(InStr(1,HSXM,':')+1,HSXM,':')+1,HSXM,':')+1 "
            sSql = sSql & " ,iif(HSXM like '%,%,%,%',instr(InStr(InStr(1,HSXM,',')+1,HSXM,',')+1,HSXM,',')-1,len(HSXM))- instr(instr(InStr(1,HSXM,':')+1,HSXM,':')+1,HSXM,':')),'') "

            sSql = sSql & " ,iif(HSXM like '%,%,%,%'"
            sSql = sSql & " ,mid(HSXM,instr(instr(instr(InStr(1,HSXM,':')+1,HSXM,':')+1,HSXM,':')+1,HSXM,':')+1"
            sSql = sSql & " ,len(HSXM)- instr(instr(instr(InStr(1,HSXM,':')+1,HSXM,':')+1,HSXM,':')+1,HSXM,':')),'')"

            sSql = sSql & ",YC_J"
            sSql = sSql & ",YC_S"
            sSql = sSql & " FROM " & OnGetTableName("HSXMYE")
            sSql = sSql & " where KJN= " & CurYear
            sSql = sSql & " and   KJY= " & BegPeriod
            sSql = sSql & " ORDER BY 1,2,3,4,5"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for CurYear, periods BegPeriod to EndPeriod. Project codes are split
    ''' from HSXM the same way as in OnTranGLBal.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        'A9的凭证可以分几本，但是是跟着年度+期间，所以可以用期间来分账簿

        sSql = "SELECT NULL"
        ' Takes characters 1–4, 6–7 and the last two of PZRQ and joins them with "-". The
        ' separators in the source text are dropped.
        sSql = sSql & ",left(m.PZRQ,4)+'-'+mid(m.PZRQ,6,2)+'-'+right(m.PZRQ,2)"
        sSql = sSql & ",m.KJY"
        sSql = sSql & ",t.MC"
        sSql = sSql & ",m.PZH"
        sSql = sSql & ",m.YSPZZS"
        sSql = sSql & ",b.KMDM"
        sSql = sSql & ",mid(b.HSXM,InStr(1,b.HSXM,':')+1,iif(b.HSXM like '%,%',InStr(1,b.HSXM,',')-1,len(b.HSXM))-InStr(1,b.HSXM,':')) "
        sSql = sSql & " ,iif(b.HSXM like '%,%',mid(b.HSXM,instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')+1 "
        sSql = sSql & " ,iif(b.HSXM like '%,%,%',InStr(InStr(1,b.HSXM,',')+1,b.HSXM,',')-1,len(b.HSXM))- instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')),'') "

        sSql = sSql & " ,iif(b.HSXM like '%,%,%'"
        sSql = sSql & " ,mid(b.HSXM,instr(instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')+1 "
        sSql = sSql & " ,iif(b.HSXM like '%,%,%,%',instr(InStr(InStr(1,b.HSXM,',')+1,b.HSXM,',')+1,b.HSXM,',')-1,len(b.HSXM))- instr(instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')),'') "

        sSql = sSql & " ,iif(b.HSXM like '%,%,%,%'"
        sSql = sSql & " ,mid(b.HSXM,instr(instr(instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')+1"
        sSql = sSql & " ,len(b.HSXM)- instr(instr(instr(InStr(1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')+1,b.HSXM,':')),'')"

        sSql = sSql & ",b.ZY"
        sSql = sSql & ",iif(b.JDBZ='0',b.JE,0)"
        sSql = sSql & ",iif(b.JDBZ='1',b.JE,0)"
        sSql = sSql & ",iif(b.JDBZ='0',b.SL,0)"
        sSql = sSql & ",iif(b.JDBZ='1',b.SL,0)"
        sSql = sSql & ",m.ZZR"
        sSql = sSql & ",b.XH"

        ' The alias is passed inside the name, so the result is "TZ<ZTID>_PZGL_M m". The
        ' parentheses around the first join follow the Access rule for chaining several joins.
        sSql = sSql & " FROM (" & OnGetTableName("PZGL_M m")
        sSql = sSql & " inner Join " & OnGetTableName("PZGL_D b") & " on m.KJN = b.KJN and m.KJY = b.KJY and m.PZLBBM = b.PZLBBM and m.PZH = b.PZH"
        sSql = sSql & ")inner Join " & OnGetTableName("PZLB t") & " on m.PZLBBM = t.BM"

        sSql = sSql & " Where m.KJN = " & CurYear
        sSql = sSql & " and m.KJY between " & BegPeriod & " and " & EndPeriod
        ' Sorts by KJY, voucher type name MC, PZH and then line number XH, which is column 18.
        sSql = sSql & " order by 3,4,5,18"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Returns True when the numeric value of i is in the list of selected export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Matches XXDM case-insensitively and returns the XXZ value of the first row, or "" when no
    ''' row or no result comes back. It runs on m_sConn, so a set must be selected first.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim mTempdata As DataTable
        Dim mSql As String
        OnGetOption = ""
        mSql = "select XXZ "
        mSql = mSql & " from " & OnGetTableName("ZTSDXX")
        mSql = mSql & " where ucase(XXDM) = '" & UCase(sKey) & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql
        mTempdata = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mTempdata) OrElse mTempdata.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = CommLib.clsComm.xFormat(mTempdata.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        End If
    End Function


    ''' <summary>
    ''' For example, mZTID "0001" and "KMDM" give "TZ0001_KMDM".
    ''' </summary>
    Function OnGetTableName(ByVal sTableName As String) As String
        OnGetTableName = "TZ" & Me.mZTID & "_" & sTableName
    End Function

    ''' <summary>
    ''' Takes characters 3–6 of the file name, so ZT0001.mdb gives "0001". If those are not four
    ''' numeric characters, the user is asked for the code, and the result is True only when the
    ''' final value is four numeric characters.
    ''' </summary>
    Function OnGetZTID(ByVal sFile As String) As Boolean
        On Error GoTo L0
        OnGetZTID = False
        mZTID = Mid(CommLib.clsComm.xGetFileNameWOExt(sFile), 3, 4)
        If (Len(mZTID) = 4) And IsNumeric(mZTID) Then
        Else
            '请自行需从界面输入
            mZTID = InputBox("请输入帐套编号", "请输入帐套编号")
        End If
        OnGetZTID = (Len(mZTID) = 4) And IsNumeric(mZTID)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns "." when any KMDM contains a dot, because MAX is then non-empty, and "" otherwise.
    ''' It uses its own client on m_sConn, and errors also give "".
    ''' </summary>
    Private Function xGetSplitCode() As String

        On Error GoTo L0
        Dim mclsClient As New CommLib.P8Client(m_DataBaseType)
        Dim ssql, smax As String
        xGetSplitCode = ""

        ssql = "SELECT MAX(KMDM) FROM " & Me.OnGetTableName("KMDM") & " WHERE KMDM LIKE '%.%'"

        mclsClient.ConnectionString = m_sConn
        mclsClient.CommandText = ssql

        smax = mclsClient.GetValue

        If smax <> "" Then
            xGetSplitCode = "."
            Exit Function
        End If

        Exit Function
L0:

    End Function

End Class
