' Reads the account sets of an Access accounting database and exports each checked set's periods,
' customer projects, accounts, balances and vouchers through the shared export class. OnP8Start
' configures the form and the search methods locate the INI or data file. OnLoadTree then fills
' TVItems with one node per set and stores that set's ten-column DataRow in the node's Tag.
' Selecting a node (OnLoadTreeItem) or walking the checked nodes (GetNode, iniTranPar) copies that
' row into sID, mDBName, the year and period fields and m_sConn, which OnLoadYear, OnLoadPeriod
' and the OnTran steps read. The export queries name their tables from m_Table, so OnMyTranProc
' must build it before any step runs.
Imports CommLib.clsComm.eDataType
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib

Public Class frmBee3xAcc
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the set being loaded or exported; its columns are read by index in the order
    ''' OnLoadAcctFile and OnLoadDataFile create them.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod take the shared values when the form is built, and
    ''' OnMyTranProc copies them again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access and is replaced in OnLoadTree by the type chosen on the form; every row
    ''' loaded into the tree is stamped with this value.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed as the last argument of the project, account, balance and voucher exports; both
    ''' OnMyTranProc and OnTranProjectType set it to 1.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    Dim m_sConn As String
    ''' <summary>
    ''' Use_Year and NIAN of the current set. A value of 0 (as from OnLoadDataFile) makes OnLoadYear
    ''' read them again from SYS000.
    ''' </summary>
    Dim iUse_Year As Integer
    Dim iCur_Year As Integer
    ''' <summary>
    ''' Use_Month and YUE of the current set, which OnLoadPeriod uses as the first and last period.
    ''' </summary>
    Dim iBegPrd As Integer
    Dim iEndPrd As Integer
    ''' <summary>
    ''' Table-name prefix built in OnMyTranProc; suffixes such as K8, KB or P1 are appended to it in
    ''' the export queries.
    ''' </summary>
    Dim m_Table As String
    Dim sID As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started with Nothing first, and again with mFormInfo once the INI file, the
        ' *.BAC data file and the Access-only finance export are set.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "BEEACCNT.INI"
        mFormInfo.AcctFileCaption = "小蜜蜂帐套文件(BEEACCNT.INI)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.BAC"
        mFormInfo.DataFileCaption = "小蜜蜂数据文件(*.BAC)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Dim rArrayList As New ArrayList
        Dim rHashTable As New Hashtable
        Dim iFileName As String = ""
        Dim iAcctName As String = ""
        ' Only the Windows directory is checked, so the returned list holds either no entry or one
        ' entry whose sPara is the INI path.
        iFileName = clsComm.xGetWindowsDirectory & "\BEEACCNT.INI"
        If IO.File.Exists(iFileName) Then
            iAcctName = "小蜜蜂软件3x@(Access)"
            cobServer.Text = iFileName
            rHashTable.Add("sName", iAcctName)
            rHashTable.Add("sPara", iFileName)
            rArrayList.Add(rHashTable)
        End If
        OnP8Search = rArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to the end with the result still False; True is returned only for a
        ' non-empty path to an existing file.
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        If Not IO.File.Exists(StartPara) Then Exit Function
        mFormInfo.mAcctFile = StartPara
        cobServer.Text = StartPara
        OnAutoSearch = True
L0:
    End Function
    ''' <summary>
    ''' Builds the account-set table from an INI file. Returns Nothing when the file is missing, and
    ''' an empty table with columns when SYS000 has no rows.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim iAcctServer As String
        Dim iAcctFile As String
        Dim DataMgrp As DataTable
        Dim rDataTable As New DataTable
        ' rDataTable is reset to Nothing so that the missing-file return gives the caller Nothing
        ' rather than an empty table.
        rDataTable = Nothing
        If Not IO.File.Exists(sFile) Then
            Return rDataTable
        End If
        ' The INI section init gives the database folder and file name, which are joined into the
        ' Access path that replaces sFile for the rest of the method.
        iAcctServer = xReadProFile(sFile, "init", "DatabasePath")
        iAcctFile = xReadProFile(sFile, "init", "DataBaseName")
        mFormInfo.mAcctFile = iAcctServer & "\" & iAcctFile
        sFile = mFormInfo.mAcctFile
        Dim iConnectionString As String
        iConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim iSql As String
        iSql = "select ID"
        iSql += ",Name"
        ' The database path is selected as a literal, with quotes doubled, so it lands in result
        ' column 2 and becomes each row's Database value.
        iSql += ",'" & Replace(sFile, "'", "''") & "'"
        iSql += ",BWB"
        iSql += ",Use_Month"
        iSql += ",Use_Year"
        iSql += ",NIAN"
        iSql += ",YUE"
        iSql += " from SYS000 "
        iSql += " where ID > 0"
        iSql += " order by ID"
        mFormInfo.MyP8Client.ConnectionString = iConnectionString
        mFormInfo.MyP8Client.CommandText = iSql
        DataMgrp = mFormInfo.MyP8Client.GetDataTable
        ' The result columns follow a fixed order: ZtBh 0, ZtName 1, Database 2, ServerName 3,
        ' DBType 4, DispName 5, Use_Month 6, Use_Year 7, NIAN 8, YUE 9. OnLoadTree, OnLoadTreeItem
        ' and iniTranPar read these by index.
        OnLoadAcctFile = New DataTable
        OnLoadAcctFile.TableName = "AcctData"
        OnLoadAcctFile.Columns.Add("ZtBh")
        OnLoadAcctFile.Columns.Add("ZtName")
        OnLoadAcctFile.Columns.Add("Database")
        OnLoadAcctFile.Columns.Add("ServerName")
        OnLoadAcctFile.Columns.Add("DBType")
        OnLoadAcctFile.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        OnLoadAcctFile.Columns.Add("DispName")
        OnLoadAcctFile.Columns.Add("Use_Month")
        OnLoadAcctFile.Columns.Add("Use_Year")
        OnLoadAcctFile.Columns.Add("NIAN")
        OnLoadAcctFile.Columns.Add("YUE")
        ' The table is created before this check, so a query with no rows still returns a
        ' column-only table.
        If IsNothing(DataMgrp) OrElse DataMgrp.Rows.Count = 0 Then
            MsgBox("无小蜜蜂3x财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim ni As Integer
        Dim DataRow As DataRow
        For ni = 0 To DataMgrp.Rows.Count - 1
            ' Rows with an empty ID are skipped. Query columns 4 to 7 (Use_Month, Use_Year, NIAN,
            ' YUE) map to table columns 6 to 9.
            If xFormat(DataMgrp.Rows(ni)(0), clsComm.iDataFormat.iString) <> "" Then
                DataRow = OnLoadAcctFile.NewRow
                DataRow("ZtBh") = xFormat(DataMgrp.Rows(ni)(0), clsComm.iDataFormat.iString)
                DataRow("ZtName") = xFormat(DataMgrp.Rows(ni)(1), clsComm.iDataFormat.iString)
                DataRow("Database") = xFormat(DataMgrp.Rows(ni)(2), clsComm.iDataFormat.iString)
                DataRow("ServerName") = Me.cobServer.Text
                DataRow("DBType") = m_DataBaseType
                ' DispName is "ID|Name", for example "3|Main". iniTranPar later splits on the bar
                ' to take the company name.
                DataRow("DispName") = xFormat(DataMgrp.Rows(ni)(0), clsComm.iDataFormat.iString) & "|" & xFormat(DataMgrp.Rows(ni)(1), clsComm.iDataFormat.iString)
                DataRow("Use_Month") = xFormat(DataMgrp.Rows(ni)(4), clsComm.iDataFormat.iInteger)
                DataRow("Use_Year") = xFormat(DataMgrp.Rows(ni)(5), clsComm.iDataFormat.iInteger)
                DataRow("NIAN") = xFormat(DataMgrp.Rows(ni)(6), clsComm.iDataFormat.iInteger)
                DataRow("YUE") = xFormat(DataMgrp.Rows(ni)(7), clsComm.iDataFormat.iInteger)
                OnLoadAcctFile.Rows.Add(DataRow)
            End If
        Next
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim rDataTable As DataTable = Nothing
        ' A missing file leaves the result as Nothing, which OnLoadTree reports through its error
        ' handler.
        If Not IO.File.Exists(sFile) Then Exit Function
        OnLoadDataFile = New DataTable
        OnLoadDataFile.TableName = "AcctData"
        OnLoadDataFile.Columns.Add("ZtBh")
        OnLoadDataFile.Columns.Add("ZtName")
        OnLoadDataFile.Columns.Add("Database")
        OnLoadDataFile.Columns.Add("ServerName")
        OnLoadDataFile.Columns.Add("DBType")
        OnLoadDataFile.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        OnLoadDataFile.Columns.Add("DispName")
        OnLoadDataFile.Columns.Add("Use_Month")
        OnLoadDataFile.Columns.Add("Use_Year")
        OnLoadDataFile.Columns.Add("NIAN")
        OnLoadDataFile.Columns.Add("YUE")
        If IO.File.Exists(sFile) Then
            Dim DataRow As DataRow
            DataRow = OnLoadDataFile.NewRow
            ' A data file always gives exactly one set, numbered 1 and named after the file
            ' without its extension.
            DataRow("ZtBh") = 1
            DataRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            DataRow("Database") = sFile
            DataRow("ServerName") = Me.cobServer.Text
            DataRow("DBType") = m_DataBaseType
            DataRow("DispName") = 1 & "|" & clsComm.xGetFileNameWOExt(sFile)
            ' The zero years and periods make OnLoadYear query SYS000 of the file for the real
            ' values.
            DataRow("Use_Month") = 0
            DataRow("Use_Year") = 0
            DataRow("NIAN") = 0
            DataRow("YUE") = 0
            OnLoadDataFile.Rows.Add(DataRow)
        End If
        Return OnLoadDataFile
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is first called with 0, 0 and then called again with the resolved range at the
        ' end.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim iSQL As String = ""
        ' When either year is unknown, the first SYS000 row is read on m_sConn, so OnLoadTreeItem
        ' or iniTranPar must have set the connection first.
        If iUse_Year = 0 Or iCur_Year = 0 Then
            iSQL = "select ID"
            iSQL += ",Name"
            iSQL += ",'" & Replace(mDBName, "'", "''") & "'"
            iSQL += ",BWB"
            iSQL += ",Use_Month"
            iSQL += ",Use_Year"
            iSQL += ",NIAN"
            iSQL += ",YUE"
            iSQL += " from SYS000 "
            iSQL += " where ID > 0"
            iSQL += " order by ID"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = iSQL
            Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                MsgBox("小蜜蜂3x财务软件帐套信息丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If

            ' Query column 5 (Use_Year) gives the first year and column 6 (NIAN) the last year.
            ' Columns 4 (Use_Month) and 7 (YUE) give the periods.
            iStartYear = CInt(xFormat(dt.Rows(0).Item(5), clsComm.iDataFormat.iInteger))
            iEndYear = CInt(xFormat(dt.Rows(0).Item(6), clsComm.iDataFormat.iInteger))

            iUse_Year = xFormat(dt.Rows(0).Item(5), clsComm.iDataFormat.iInteger)
            iCur_Year = xFormat(dt.Rows(0).Item(6), clsComm.iDataFormat.iInteger)
            iBegPrd = xFormat(dt.Rows(0).Item(4), clsComm.iDataFormat.iInteger)
            iEndPrd = xFormat(dt.Rows(0).Item(7), clsComm.iDataFormat.iInteger)
        Else
            ' Years are already known from the tree row, so no query is made.
            iStartYear = iUse_Year
            iEndYear = iCur_Year
        End If
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim DataTable As DataTable = Nothing
        Dim arrPeriod1 As ArrayList = New ArrayList
        ' The periods depend on the year chosen on the form. Only the starting year begins at the
        ' starting month; every other year begins at period 1.
        CurYear = mFormInfo.iBegYear
        iEndPeriod = iEndPrd
        If CurYear = iUse_Year Then
            iBegPeriod = iBegPrd
        Else
            iBegPeriod = 1
        End If
        ' Example: Use_Month 4, YUE 9, year equal to Use_Year gives periods 4 to 9; a later year
        ' gives 1 to 9. If the start is above the end, the list is empty.
        For ni As Integer = iBegPeriod To iEndPeriod
            arrPeriod1.Add(ni)
        Next
        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim DataTable As DataTable = Nothing
        m_sFile = sFile
        ' The account-set style reads the INI named in mFormInfo, and any other style treats sFile
        ' as the data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            DataTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            DataTable = OnLoadDataFile(sFile)
        End If
        Dim vTreeNode As TreeNode
        Dim ni As Integer
        ' If the loader returned Nothing, reading Rows raises an error that the handler shows in a
        ' message box.
        For ni = 0 To DataTable.Rows.Count - 1
            ' Column 5 is DispName, so each node shows "ID|Name" and carries its whole row as Tag.
            vTreeNode = TVItems.Nodes.Add(DataTable.Rows(ni)(5))
            vTreeNode.Tag = DataTable.Rows(ni)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Indexes follow the table layout: 2 is Database, 7 and 8 are Use_Year and NIAN, and 6
            ' and 9 are Use_Month and YUE.
            sID = vAcct(0)
            mDBName = vAcct(2)
            iUse_Year = vAcct(7)
            iCur_Year = vAcct(8)
            iBegPrd = CInt(vAcct(6))
            iEndPrd = CInt(vAcct(9))
            Me.txtCustName.Text = e.Text
            ' The connection uses either the server details in mFormInfo or the IP, instance and
            ' port typed on the form.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The year and period lists are refreshed for the newly selected set, in this order,
            ' because OnLoadPeriod uses the fields OnLoadYear may fill.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth-first. Each checked leaf whose Tag is a DataRow is exported through
    ''' iniTranPar, and every other node is searched recursively.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vTreeNode As TreeNode
        For Each vTreeNode In e.Nodes
            If vTreeNode.Checked AndAlso vTreeNode.Nodes.Count = 0 AndAlso vTreeNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vTreeNode)
            Else
                ' The result of the recursive call is discarded; GetNode returns True only when a
                ' match is found directly among e.Nodes.
                GetNode(vTreeNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads one checked set into the shared fields and connection, then runs OnTranBatch for it;
    ''' sets are therefore handled one at a time in tree order.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        sID = vAcct(0)
        mDBName = vAcct(2)
        iUse_Year = vAcct(7)
        iCur_Year = vAcct(8)
        iBegPrd = CInt(vAcct(6))
        iEndPrd = CInt(vAcct(9))
        ' For a text like "3|Main" the company name is "Main"; text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput Then Exit Function
        ' A double progress bar is shared through mFormInfo.TranPgr, and its step count comes from
        ' clsProStep before the tree is walked.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim demo As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(demo.OnGetSetp, 0)
        ' Each checked set is exported inside this walk, and OnTranBatchOK runs once after all of
        ' them.
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        '正式开始
        CurYear = iCurYear
        ' The periods come from the shared values, not from the tree row, so the selections on the
        ' form decide the exported range.
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' Example: CurYear 2024 and sID "3" give m_Table "2024003", so the account table is
        ' 2024003K8.
        m_Table = Format(CurYear, "0000") & Format(CommLib.clsComm.xFormat(sID, CommLib.clsComm.iDataFormat.iInteger), "000")
        ''创建文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            ' If the define file, written with the period count EndPeriod - BegPeriod + 1 (6 for
            ' periods 4 to 9), cannot be created, nothing else is exported.
            Exit Function
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file type is enabled. The first step that fails or is
            ' stopped ends the export before OnExportOK.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim Sql As String = ""
        OnTranPeriod = False
        ' 期间
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim Sql As String = ""
        OnTranProjectType = False
        ' Later exports pass iMaxProjectCount. OnMyTranProc also sets it to 1, so they get 1 even
        ' when the ProjectType export is switched off.
        iMaxProjectCount = 1
        ' DISTINCT over constant columns collapses all SYS000 rows into one type 'W' for customer
        ' accounting; an empty SYS000 gives none.
        Sql = "SELECT distinct 'W'"
        Sql += ",'往来核算' from sys000"
        Sql += " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, Sql, pAvi, False, 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim Sql As String = ""
        OnTranProject = False
        ' Each customer of table K4 becomes a project of type 'W', with code, name, a blank parent
        ' and two constant 1 flags.
        Sql = "select 'W',KHBH"
        Sql += ",KHName,'',1,1"
        Sql += " from " & m_Table & "K4"
        Sql += " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, Sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim Sql As String = ""
        Dim sKMArr As String = ""
        OnTranAccount = False
        Sql = "SELECT a.kmbm"
        Sql += ",a.kmmc"
        Sql += ",b.ID"
        ' A balance direction of J gives 1 and any other value gives -1. Accounts with USE_KH =
        ' 'Y' are linked to project type 'W'.
        Sql += ",iif(YEFX= 'J',1,-1)"
        Sql += ",iif(USE_KH= 'Y',1,0)"
        Sql += ",iif(USE_KH= 'Y','W','')"
        Sql += " FROM " & m_Table & "K8 as a"
        ' The left join adds the account category ID from K0, matched on KMLB, and leaves it null
        ' when no category matches.
        Sql += " Left Join " & m_Table & "K0 as b"
        Sql += " On a.KMLB = b.dm"
        Sql += " Order By a.kmbm"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, Sql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim Sql As String = ""
        Dim iPeriod As Integer
        OnTranGLBal = False
        ' One branch writes balances and movements per period; the other writes only opening
        ' balances, at both account and customer level.
        If OnIsZZGLBal(mFormInfo) Then
            For iPeriod = BegPeriod To EndPeriod
                Sql = "SELECT y.KMBM, "
                Sql += CStr(iPeriod)
                ' The opening balance of period p is taken from column ZYE(p-1), signed by YEFX;
                ' for example, period 4 reads ZYE3, ZYJ4 and ZYD4.
                Sql += ",iif(b.YEFX='J',1,-1) * y.ZYE" & iPeriod - 1 & " as Bal"
                Sql += ",iif(b.YEFX='J',1,-1) * s.SYE" & iPeriod - 1 & " as Qty"
                Sql += ",y.ZYJ" & iPeriod
                Sql += ",y.ZYD" & iPeriod
                Sql += ",s.SYJ" & iPeriod
                Sql += ",s.SYD" & iPeriod
                Sql += " FROM (" & m_Table & "KB as y "
                Sql += " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
                Sql += " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
                ' Only rows whose currency-like column equals the literal '$$$' are exported.
                Sql += " where y.ZWBZL = '$$$'"
                Sql += " order by 1,2"
                ' The boolean argument is False only for the first period, so the first call
                ' differs from the later ones that add to the same export file.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, iPeriod > BegPeriod, 1) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' The account-level rows (KB and KA, blank customer) and the customer-level rows (KE
            ' and KD, keyed by KHBM) are joined by UNION ALL, all at BegPeriod - 1. For period 1
            ' this reads ZYE0 and KZYE0.
            Sql = "SELECT y.KMBM "
            Sql += ",'' as fCustID"
            Sql += ",iif(b.YEFX='J',1,-1) * y.ZYE" & BegPeriod - 1 & " as Bal"
            Sql += ",iif(b.YEFX='J',1,-1) * s.SYE" & BegPeriod - 1 & " as Qty"
            Sql += " FROM (" & m_Table & "KB as y "
            Sql += " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
            Sql += " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
            Sql += " where y.ZWBZL = '$$$'"
            Sql += " Union All"
            Sql += " SELECT y.KMBM "
            Sql += ",y.KHBM as fCustID"
            Sql += ",iif(b.YEFX='J',1,-1) * y.KZYE" & BegPeriod - 1 & " as Bal"
            Sql += ",iif(b.YEFX='J',1,-1) * s.KSYE" & BegPeriod - 1 & " as Qty"
            Sql += " FROM (" & m_Table & "KE as y"
            Sql += " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
            Sql += " LEFT JOIN " & m_Table & "KD as s on y.KMBM=s.KMBM and y.KHBM=s.KHBM"
            Sql += " where y.KZWBZL = '$$$'"
            Sql += " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim Sql As String = ""
        OnTranGLVoucher = False
        ' The first column is always NULL, and iif is used so that Access still gives it a type.
        Sql = "SELECT iif(1=1,NULL,0)"
        ' The date text is built as year-month-day with two-digit month and day, for example
        ' CurYear 2024, yue 3 and ri 7 give 2024-03-07.
        Sql += ",'" & CurYear & "-' + Format(m.yue,'00') + '-' + Format(m.ri,'00')"
        Sql += ",m.Yue"
        Sql += ",p.mc"
        Sql += ",m.pdh"
        Sql += ",b.fjzs"
        Sql += ",m.kmh"
        Sql += ",m.khbm"
        Sql += ",m.zy"
        ' The J debit flag routes the amount and quantity into the debit columns with 0 in the
        ' credit columns; any other flag does the reverse.
        Sql += ",iif(m.jd = 'J',m.je,0)"
        Sql += ",iif(m.jd = 'J',0,m.je)"
        Sql += ",iif(m.jd = 'J',m.sl,0)"
        Sql += ",iif(m.jd = 'J',0,m.sl)"
        Sql += ",b.jzr"
        Sql += " from (" & m_Table & "P2 AS b "
        ' Lines (P1) are joined to headers (P2) on voucher number, category and month, and to P0
        ' for the category name.
        Sql += " INNER JOIN " & m_Table & "P1 AS m ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue)"
        Sql += " INNER JOIN " & m_Table & "P0 AS p ON p.dm = m.lb"
        ' Only vouchers whose month falls in BegPeriod to EndPeriod, ends included, are exported.
        Sql += " where m.yue between " & BegPeriod & " and " & EndPeriod
        Sql += " order by m.yue,m.pdh,m.lb,m.bh"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, Sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' The export file type is converted with Val and looked up in the list of enabled file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
