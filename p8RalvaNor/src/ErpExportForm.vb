' Collects financial data from this accounting package's Access databases and writes it through
' the shared export class. Setup registers the account file and its workgroup file, and the
' registry search and auto search find the install folder. Loading the tree lists one node per
' account book, each tagged with its DataRow, and selecting a node points the shared client at
' that book's database and reloads the year and period lists from its settings table. A run walks
' the checked nodes, re-points the connection for each one, and exports the definition file,
' periods, project types, projects, accounts, balances and vouchers in that order.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsDBCommon
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Public Class ErpExportForm
    Inherits p8Form.frmP8Form


    ''' <summary>
    ''' Form settings passed to the base form in OnP8Start; its MyP8Client is the one connection
    ''' reused by every query below, so each method sets its ConnectionString before running SQL.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = "" ''数据文件
    ''' <summary>
    ''' DataRow of the account node being processed; column 2 holds the database file path.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the shared globals when the form is built and are read from them again at
    ''' the start of every OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear      '当前会计年度
    Private BegPeriod As Integer = iBegPeriod    '起始会计期间
    Private EndPeriod As Integer = iEndPeriod    '截止会计期间
    ''' <summary>
    ''' Overwritten from mFormInfo.eDataBaseType on every OnLoadTree and stored in each tree row's
    ''' DBType column.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Connection string of the selected or processed account; OnGetOption and OnTranProject
    ''' connect with it, so it must be set by OnLoadTreeItem or iniTranPar first.
    ''' </summary>
    Private m_sConn As String
    '''初始化界面配置（重载）
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called twice: first with Nothing, then with the filled settings once
        ' they are in place.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "(*.mdb)"
        mFormInfo.DataFileCaption = "学者数据文件 (*.mdb)"
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "xzSystem.mdb"
        mFormInfo.AcctFileCaption = "学者帐套文件 (xzSystem.mdb)"
        mFormInfo.AcctUid = "BookMan"
        mFormInfo.AcctPwd = "<ACCOUNT_DB_PASSWORD>"
        ' The server slot holds the path of the Access workgroup file in the support folder, which
        ' the account and data connection strings are built with.
        mFormInfo.AcctServer = clsFile.SupportPath & "Access\xzerp.mdw"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Dim arr As ArrayList
        Dim hTable As Hashtable
        hTable = New Hashtable
        arr = New ArrayList
        Dim sPath As String = ""
        ' sName is not local; it receives the matching uninstall key name and then its
        ' DisplayName.
        sName = xGetUninstall("*学者财务*")
        If sName <> "" Then
            sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
            ' UCase makes the match case-insensitive, so only installs whose display name contains
            ' ERP add an entry; otherwise the list comes back empty.
            If UCase(sName) Like "*ERP*" Then
                sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\学者软件\学者财务ERP\Settings", "SvrPath", "")
                hTable.Add("sName", sName)
                hTable.Add("sPara", sPath)
                arr.Add(hTable)
            End If
        End If
        Return arr

    End Function
    ''' <summary>
    ''' StartPara is an install folder; when it holds xzSystem.mdb, that file becomes the account
    ''' file and is shown in the server box, and any error leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            Dim sFile As String = StartPara & "\xzSystem.mdb"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                cobServer.Text = sFile
                OnAutoSearch = True
            End If
        End If
L0:

    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim tb As DataTable = New DataTable
        Dim tbAcctData As DataTable
        Dim sConn As String
        ' The result is set to an empty table up front, so the empty-data exit and the error
        ' handler both return a table with no rows.
        OnLoadAcctFile = tb
        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Dim sSql As String
        sSql = "SELECT b.cAccountID"
        sSql = sSql & ",b.cAccountName"
        sSql = sSql & ",b.cAccountID + '|'+ b.cAccountName"
        ' Builds each book's data file path as the system file's parent folder plus Data\ and the
        ' book's database name with .mdb; single quotes in the folder are doubled so the path
        ' stays a valid SQL literal.
        sSql = sSql & ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "\Data\'+ i.cDatabaseName + '.mdb'"
        sSql = sSql & " FROM xz_AccountBook b"
        sSql = sSql & " INNER JOIN xz_AccountBookInfo i ON b.cAccountID = i.cAccountID"
        sSql = sSql & " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tb = mFormInfo.MyP8Client.GetDataTable()
        tbAcctData = New DataTable
        With tbAcctData
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With
        ' Leaving here still returns the empty table set above, and OnLoadTree then adds no nodes.
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("学者财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        Dim NewRow As DataRow
        For i = 0 To tb.Rows.Count - 1
            ' Books with an empty account ID are skipped.
            If xFormat(tb.Rows(i)(0)) = "" Then Continue For
            NewRow = tbAcctData.NewRow
            NewRow("ZtBh") = xFormat(tb.Rows(i)(0))
            NewRow("ZtName") = xFormat(tb.Rows(i)(1))
            NewRow("Database") = xFormat(tb.Rows(i)(3))
            NewRow("ServerName") = mFormInfo.AcctServer
            NewRow("DBType") = m_DataBaseType
            NewRow("DispName") = xFormat(tb.Rows(i)(2))
            tbAcctData.Rows.Add(NewRow)
        Next
        OnLoadAcctFile = tbAcctData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Data-file mode shows the chosen .mdb as one book numbered 01 named after the file, with the
    ''' same columns as the account table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tbAcctData As DataTable = Nothing
        ' If the file is missing the function returns Nothing, and the row loop in OnLoadTree then
        ' raises into its error handler.
        If System.IO.File.Exists(sFile) = False Then Exit Function
        tbAcctData = New DataTable
        With tbAcctData
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With
        If System.IO.File.Exists(sFile) Then
            Dim NewRow As DataRow
            NewRow = tbAcctData.NewRow
            NewRow("ZtBh") = "01"
            NewRow("ZtName") = xGetFileNameWOExt(sFile)
            NewRow("Database") = sFile
            NewRow("ServerName") = cobServer.Text
            NewRow("DBType") = m_DataBaseType
            NewRow("DispName") = "01|" & xGetFileNameWOExt(sFile)
            tbAcctData.Rows.Add(NewRow)
        End If
        OnLoadDataFile = tbAcctData
    End Function
    '''初始化年度信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean


        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim iBegYear As Integer = 2000
        Dim iEndYear1 As Integer = 2020
        ' Both bounds are read from the same settings column "ij", so they always hold the same
        ' year; if that conversion fails, the handler shows the error instead.
        iBegYear = OnGetOption("ij")
        iEndYear1 = OnGetOption("ij")
        If iBegYear = 2000 And iEndYear1 = 2020 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '''初始化会计期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList()
        Dim i As Integer
        ' Periods start at the book's opening month only in its opening year and always run to 12;
        ' for example, an opening month of 4 gives periods 4 to 12, nine in all.
        If mFormInfo.iBegYear = OnGetOption("ztbeginYear") Then
            BegPeriod = OnGetOption("ztbeginMonth")
        Else
            BegPeriod = 1
        End If
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    '''加载帐套
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim tbAcct As DataTable = Nothing
        m_sFile = sFile
        ' Account mode lists every book from the account file; any other style lists just the
        ' chosen data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            tbAcct = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            tbAcct = OnLoadDataFile(sFile)
        End If
        Dim I As Integer
        For I = 0 To tbAcct.Rows.Count - 1
            Dim Node As TreeNode
            ' Column 5 is DispName ("ID|Name"), used as the node text, and the row is stored in
            ' Tag for OnLoadTreeItem and iniTranPar.
            Node = TVItems.Nodes.Add(tbAcct.Rows(I)(5))
            Node.Tag = tbAcct.Rows(I)
        Next I
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ' With the server option on, the workgroup path from OnP8Start is used; otherwise the
            ' IP, instance and port boxes are passed in.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The customer name comes from the book's "gc" setting, falling back to the node text
            ' when that is empty.
            If OnGetOption("gc") <> "" Then
                txtCustName.Text = OnGetOption("gc")
            Else
                txtCustName.Text = e.Text
            End If
            ' Year and periods are reloaded after the connection change because both read settings
            ' from the selected book.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' e is a TreeView at the top call and a TreeNode below, and is reached late-bound through
    ''' Nodes; the walk is depth-first, and every checked childless node tagged with a DataRow is
    ''' exported at once.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean

        For Each item As TreeNode In e.Nodes
            If item.Checked AndAlso item.Nodes.Count = 0 AndAlso item.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(item)
            Else
                GetNode(item)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            ' Text such as "01|Name" gives "Name" as the company name; text without a bar is used
            ' whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Runs the batch export for this book on the connection just set; OnMyTranProc later reads
        ' the globals and m_sConn.
        OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim clsStep As p8Form.clsProStep
        ' Nothing runs unless the input check passes; the one-bar progress object is shared
        ' through mFormInfo.TranPgr and pAvi by every export step.
        If Me.OnCheckInput = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        clsStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(clsStep.OnGetSetp, 0)
        GetNode(Me.TVItems)

        ' Called once after all checked books have been processed.
        OnTranBatchOK()

    End Function
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The definition file gets the period count EndPeriod - BegPeriod + 1, so periods 4 to 12
        ' give 9.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        ' iMaxProjectCount is set to 1 above as well as by the project-type export, so the
        ' account, balance and voucher exports receive 1 even if that file type is not selected.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Only selected file types run; the first step that fails or is stopped returns False,
            ' and OnExportOK is then never called.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports a 12-month period table for CurYear, whatever range was selected.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 1  '学者就是为 1
        '项目大类以此迭代
        sSql = "SELECT lb,lb"
        sSql = sSql & " FROM leibie"
        sSql = sSql & " Order By 1"
        ' Each category name in leibie serves as both the code and the name of a project type.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        Dim tb As DataTable = New DataTable
        OnTranProject = False
        ' Project codes are the category name joined to the item code, so a customer with dm 001
        ' becomes 客户001; the balance and voucher queries build their auxiliary codes the same way.
        sSql = "select '客户', '客户'+dm"
        sSql = sSql & ",mc,'',1,1"
        sSql = sSql & " from kehu"
        sSql = sSql & " union all"
        sSql = sSql & " select '供应商', '供应商'+dm"
        sSql = sSql & ",mc,'',1,1"
        sSql = sSql & " from gys"
        sSql = sSql & " union all"
        sSql = sSql & " select '部门', '部门'+bmdm"
        sSql = sSql & ",bmmc,'',1,1"
        sSql = sSql & " from bumen"
        sSql = sSql & " union all"
        sSql = sSql & " select '职员', '职员'+职员代码"
        sSql = sSql & ",职员姓名,'',1,1"
        sSql = sSql & " from zhiyuan"
        sSql = sSql & " union all"
        sSql = sSql & " select '现金流量表', '现金流量表'+dm"
        sSql = sSql & ",mc,'',1,1"
        sSql = sSql & " from 现金流量表"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Every other category is assumed to have a table of the same name with dm and mc columns;
        ' the five fixed ones are left out so they are not unioned twice.
        mFormInfo.MyP8Client.CommandText = "SELECT lb,lb FROM leibie where lb<>'客户' and lb<>'供应商' and lb<>'部门' and lb<>'职员' and lb<>'现金流量表' Order By 1"
        tb = mFormInfo.MyP8Client.GetDataTable()
        If Not IsNothing(tb) AndAlso tb.Rows.Count <> 0 Then
            For i = 0 To tb.Rows.Count - 1 '选择查询第一个数据源
                ' Quotes are doubled for the string literal, while the table name goes into
                ' brackets as it stands.
                Dim sType As String = Replace(tb.Rows(i)(0) & "", "'", "''")
                sSql = sSql & " union all"
                sSql = sSql & " select '" & sType & "', '" & sType & "'+dm"
                sSql = sSql & ",mc,'',1,1"
                sSql = sSql & " from [" & tb.Rows(i)(0) & "]"

            Next
        End If
        ' The final ORDER BY is added after all union parts so it sorts the whole result by
        ' category, then code.
        sSql = sSql & " ORDER BY 1, 2"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "SELECT facctid"
        sSql = sSql & ",kmname"
        ' The first character of the account code serves as the class; direction is 1 when the
        ' balance side is 借 and -1 otherwise, and an auxiliary item other than (无) sets the flag
        ' and gives the item name.
        sSql = sSql & ",left(facctid,1)"
        sSql = sSql & ",iif(jd='借',1,-1)"
        sSql = sSql & ",iif(fzhsxm<>'(无)',1,0)"
        sSql = sSql & ",iif(fzhsxm<>'(无)',fzhsxm,'')"
        sSql = sSql & " FROM kjkm"
        sSql = sSql & " where facctid<>''"
        ' Only rows with an empty or null kmbj are exported as accounts.
        sSql = sSql & " and (kmbj='' or kmbj is null)"
        sSql = sSql & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim yy As Integer
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then  ''利用 智者相关表
            For yy = BegPeriod To EndPeriod
                ' The account code is cut at its first hyphen, so 1002-01 becomes 1002; codes
                ' without one are kept whole.
                sSql = "select iif(instr(1,facctid,'-'), left(facctid,instr(1,facctid,'-')-1),facctid) , "
                sSql = sSql & yy
                ' Opening balances come from the previous month's z and s columns, and January
                ' uses the suffix 13 instead of 0.
                sSql = sSql & ",z" & IIf(yy = 1, 13, yy - 1)
                sSql = sSql & ",s" & IIf(yy = 1, 13, yy - 1)
                sSql = sSql & ",fdebit" & yy
                sSql = sSql & ",fcredit" & yy
                sSql = sSql & ",sdebit" & yy
                sSql = sSql & ",scredit" & yy
                sSql = sSql & " FROM xzyeyjlj"
                sSql = sSql & " where facctid<>''"
                sSql = sSql & " ORDER BY 1, 2"
                ' One query is run per month; the flag is False only for the first month and True
                ' for each later one.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, yy > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "select iif(instr(1,facctid,'-'), left(facctid,instr(1,facctid,'-')-1),facctid)"
            ' With kmbj set, the auxiliary code is kmbj plus the text after the hyphen; for
            ' example, 1122-003 with kmbj 客户 gives 客户003, which matches the project codes.
            sSql = sSql & ",iif(kmbj<>'',kmbj + right(facctid,len(facctid)-instr(1,facctid,'-')),'')"
            sSql = sSql & ",z" & IIf(BegPeriod = 1, 13, BegPeriod - 1)
            sSql = sSql & ",s" & IIf(BegPeriod = 1, 13, BegPeriod - 1)
            sSql = sSql & " FROM xzyeyjlj"
            sSql = sSql & " where facctid<>''"
            sSql = sSql & " ORDER BY 1, 2"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "SELECT NULL"
        sSql = sSql & ",m.fdate"
        ' The last two characters of fperiod give the month.
        sSql = sSql & ",right(m.fperiod,2)"
        ' The voucher type name from m4box is used when the join finds one, and the raw group
        ' otherwise.
        sSql = sSql & ",iif(isnull(t.pzlbmc),m.fgroup,t.pzlbmc)"
        sSql = sSql & ",m.fnum"
        sSql = sSql & ",m.fattchment"
        sSql = sSql & ",m.facctid"
        sSql = sSql & ",iif(m.fclsname1='(无)','',fclsname1+fobjid1)"
        sSql = sSql & ",m.fexp"
        sSql = sSql & ",m.fdebit"
        sSql = sSql & ",m.fcredit"
        sSql = sSql & ",m.sdebit"
        sSql = sSql & ",m.scredit"
        sSql = sSql & ",m.fpreparer"
        sSql = sSql & ",m.fcash"
        sSql = sSql & " FROM xpzk m"
        sSql = sSql & " left Join m4box as t on m.fgroup = t.lb"
        ' The bounds are CurYear followed by the period padded to two digits, so with periods 4 to
        ' 9 the range ends in 04 and 09, and the padding keeps string comparison in month order.
        sSql = sSql & " Where m.fperiod between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'" '指定期间
        ' Sorted by month, voucher type, voucher number and then the fifteenth column, fcash.
        sSql = sSql & " order by 3,4,5,15"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Val turns the enum into a number before checking it against the selected file types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Reads one settings column from xzls on the current book's connection; the key goes into the
    ''' SQL unquoted as a column name, and an empty table or no rows gives "".
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSql As String = ""
        Dim tb As DataTable
        OnGetOption = ""
        sSql = "select " & sKey & " from xzls"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        tb = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = xFormat(tb.Rows(0)(0))
        End If
    End Function

End Class
