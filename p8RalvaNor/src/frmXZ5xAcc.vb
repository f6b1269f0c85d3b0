' Reads local Access data files with the .xzl extension and exports their finance data through the
' frmP8Form export pipeline. OnP8Start sets up the collection settings and Access workgroup login,
' and OnP8Search and OnAutoSearch locate the data folder and a data file. OnLoadTree turns the
' accounts into tree nodes that carry their DataRow in Tag, and selecting a node builds m_sConn
' and reloads years and periods from the file's option table. OnTranProc walks the checked leaf
' nodes and runs a base batch for each one. OnMyTranProc writes the define file, then runs each
' selected export in a fixed order and stops at the first failure or stop request.
Imports System.IO
Imports p8Form
Imports CommLib

Partial Public Class frmXZ5xAcc
    Inherits frmP8Form

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器要求此调用。
        InitializeComponent()
    End Sub

#Region " P8集成定义"
    ''' <summary>
    ''' Settings handed to the base form; its connection client (MyP8Client) runs every query in
    ''' this form.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the base values and are read again at the start
    ''' of each OnMyTranProc run; OnLoadPeriod also rewrites BegPeriod and EndPeriod.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Replaced by mFormInfo.eDataBaseType each time OnLoadTree runs, before any rows are built.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the account, balance and voucher exports; OnTranProjectType resets it to 1.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1
    Private mDBName As String = ""
    ''' <summary>
    ''' Built whenever a node is selected or a checked node is exported; OnGetOption, fn_Check and
    ''' OnTranProject all read it, so it must be set before they run.
    ''' </summary>
    Private m_sConn As String

    ' Start The Form
    ' 传入参数 ：vClsForm包含了系统已有的表名称、服务器名称、帐号、密码
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base start runs twice: first with Nothing, and again at the end with the filled-in
        ' mFormInfo.
        MyBase.OnP8Start(Nothing)
        '指明客户ERP取数类型
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        '指明要导出哪些对象
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        '指明备份的数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False

        '指明数据库文件如下特征 
        mFormInfo.DataFile = "*.xzl"
        '指明数据库文件的说明
        mFormInfo.DataFileCaption = "学者数据文件 (*.xzl)"
        'Access数据库登入用户名
        mFormInfo.AcctUid = "BookMan"
        'Access数据库登入密码
        mFormInfo.AcctPwd = "YOUR_ACCESS_PASSWORD"
        'Access工作组文件
        mFormInfo.AcctServer = clsFile.SupportPath() & "Access\xz.mdw"
        'Finnally;调用父类的OnP8Start完成其他任务
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a list with at most one Hashtable holding the uninstall entry's display name (sName)
    ''' and the install path from the Settings key (sPara), or an empty list when no matching entry
    ''' is found.
    ''' </summary>
    Public Overloads Overrides Function OnP8Search() As ArrayList
        Dim arrzyDataFiles As New ArrayList
        Dim arrTmp As New Collections.Hashtable
        Dim sRegPath As String
        sRegPath = ""
        sName = clsComm.xGetUninstall("*学者财务*")
        If sName <> "" Then
            sName = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))
            ' UCase lets the pattern match "ERP" in any letter case; such entries are left out of
            ' the result.
            If UCase(sName) Like "*ERP*" Then
            Else
                sRegPath = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\学者软件\学者财务软件\Settings", "Path", ""))
                arrTmp.Add("sName", sName)
                arrTmp.Add("sPara", sRegPath)
                arrzyDataFiles.Add(arrTmp)
            End If
        End If

        Return arrzyDataFiles
    End Function

    ''' <summary>
    ''' Returns True only after it stores an existing .xzl file in mFormInfo.mAcctFile. It returns
    ''' False for an empty StartPara, when the first name Dir returns is not the sample file, when
    ''' no later file exists, or on any error, because HE only ends the function.
    ''' </summary>
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo HE
        Dim sFile As String
        OnAutoSearch = False
        If Not StartPara = "" Then
            sFile = Dir(StartPara & "\*.xzl")
            If sFile = "学者例子.xzl" Then
                Do While sFile <> ""
                    ' Dir() with no argument continues the listing started above, so the sample
                    ' file itself is never chosen.
                    sFile = Dir()
                    If sFile = "" Then Exit Do
                    sFile = StartPara & "\" & sFile
                    If File.Exists(sFile) Then
                        mFormInfo.mAcctFile = sFile
                        Return True
                    End If
                Loop
            End If

        End If
HE:
    End Function

    'Load Data
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Builds the AcctData table from the .xzl files in the folder of sFile and numbers them
        ' 01, 02 and so on. For example, if Dir returns the sample, then a.xzl, then b.xzl, the
        ' rows are "01|a" and "02|b". If the first file is not the sample, it returns arrAcct, an
        ' empty table with no columns. On an error it shows the message and also returns arrAcct,
        ' which was assigned earlier.
        On Error GoTo HE
        Dim sAcctFile As String
        Dim arrAcct As New DataTable
        Dim arrYearAcct As DataTable
        Dim rowItem As DataRow
        Dim R As Integer, SubPath As String
        OnLoadAcctFile = arrAcct
        'Create Acct DataTable
        arrYearAcct = New DataTable

        arrYearAcct.TableName = "AcctData"

        arrYearAcct.Columns.Add("ZtBh")
        arrYearAcct.Columns.Add("ZtName")
        arrYearAcct.Columns.Add("Database")
        arrYearAcct.Columns.Add("ServerName")
        arrYearAcct.Columns.Add("DBType")
        ' The column was just added without data, so its type can still be changed to the enum.
        arrYearAcct.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        arrYearAcct.Columns.Add("DispName")

        '得到目录
        SubPath = clsFile.GetParentPath(sFile)

        '1. 每个账套放在单独目录中
        sAcctFile = Dir(SubPath & "\*.xzl")
        R = 1
        If sAcctFile = "学者例子.xzl" Then
            Do While sAcctFile <> ""

                sAcctFile = Dir()
                If sAcctFile = "" Then Exit Do
                sAcctFile = SubPath & "\" & sAcctFile
                If File.Exists(sAcctFile) Then
                    rowItem = arrYearAcct.NewRow
                    ' Format(R, "00") pads to two digits: 1 gives "01", while 100 gives "100".
                    rowItem("ZtBh") = Format(R, "00")
                    rowItem("ZtName") = clsComm.xGetFileNameWOExt(sAcctFile)
                    rowItem("Database") = sAcctFile
                    rowItem("ServerName") = cobServer.Text
                    rowItem("DBType") = m_DataBaseType
                    ' Column 5 (DispName) becomes the node text in OnLoadTree; column 2 (Database)
                    ' is the file path used for the connection.
                    rowItem("DispName") = Format(R, "00") & "|" & clsComm.xGetFileNameWOExt(sAcctFile)
                    arrYearAcct.Rows.Add(rowItem)
                    R = R + 1
                End If
            Loop
            Return arrYearAcct
        End If
        Return arrAcct
        Exit Function
HE:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Same table layout as OnLoadAcctFile, but with a single row "01" for sFile. Returns Nothing
    ''' when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim arrAcct As DataTable = Nothing
        Dim arrYearAcct As DataTable
        Dim rowItem As DataRow
        OnLoadDataFile = arrAcct
        If Not File.Exists(sFile) Then Exit Function

        'Create Acct DataTable
        arrYearAcct = New DataTable

        arrYearAcct.TableName = "AcctData"

        arrYearAcct.Columns.Add("ZtBh")
        arrYearAcct.Columns.Add("ZtName")
        arrYearAcct.Columns.Add("Database")
        arrYearAcct.Columns.Add("ServerName")
        arrYearAcct.Columns.Add("DBType")
        arrYearAcct.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        arrYearAcct.Columns.Add("DispName")

        If File.Exists(sFile) Then
            rowItem = arrYearAcct.NewRow
            rowItem("ZtBh") = "01"
            rowItem("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            rowItem("Database") = sFile
            rowItem("ServerName") = cobServer.Text
            rowItem("DBType") = m_DataBaseType
            rowItem("DispName") = "01" & "|" & clsComm.xGetFileNameWOExt(sFile)
            arrYearAcct.Rows.Add(rowItem)
        End If
        Return arrYearAcct
    End Function

    'Load Year
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sBeg As Integer
        Dim sEnd As Integer
        ' The base is called with 0, 0 before the real range is read and passed in.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo HE
        sBeg = 2000
        sEnd = 2020

        ' OnGetOption returns text; an empty or non-numeric result fails the Integer conversion
        ' and jumps to HE, which shows the error.
        sBeg = OnGetOption("ij")
        sEnd = OnGetOption("ij")

        ' The warning appears only when both values equal the starting 2000 and 2020; the range is
        ' passed to the base either way.
        If sBeg = 2000 And sEnd = 2020 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(sBeg, sEnd)
        Exit Function
HE:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '装载期间
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' The first period is the stored start month only in the account's start year; other years
        ' start at 1, and the last period is always 12. Example: start year 2015, start month 4
        ' and iBegYear 2015 give periods 4 to 12, which is nine entries.
        On Error GoTo HE
        Dim iYear As Integer, iPeriod As Integer
        MyBase.OnLoadPeriod(Nothing)
        iYear = mFormInfo.iBegYear
        If iYear = OnGetOption("ztbeginYear") Then
            BegPeriod = OnGetOption("ztbeginMonth")
        Else
            BegPeriod = 1
        End If
        EndPeriod = 12
        Dim newarrPeriod As New ArrayList
        For iPeriod = BegPeriod To EndPeriod
            newarrPeriod.Add(iPeriod)
        Next
        MyBase.OnLoadPeriod(newarrPeriod)
        Exit Function
HE:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#Region "LoadTree"
    ''' <summary>
    ''' Clears the tree and picks the account source from the collect style. It adds one root node
    ''' per row, with the DispName as its text and the DataRow in Tag for OnLoadTreeItem and
    ''' GetNode, then selects the first account.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo HE
        Dim arrAccts As DataTable
        Dim R As Integer
        Dim pNd As TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType


        TVItems.Nodes.Clear()
        arrAccts = Nothing

        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            arrAccts = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            arrAccts = OnLoadDataFile(sFile)
        End If
        For R = 0 To arrAccts.Rows.Count - 1
            pNd = TVItems.Nodes.Add(arrAccts.Rows(R)(5))
            pNd.Tag = arrAccts.Rows(R)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
HE:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. m_sConn must be set before OnGetOption,
    ''' OnLoadYear and OnLoadPeriod, because they all query the selected file through it.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            ' With bolConWithServer set, the workgroup file path is passed in the server slot;
            ' otherwise the address, instance and port text boxes are used.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The customer name comes from the gc option when it is not empty, otherwise from the
            ' node text; each OnGetOption call runs two queries.
            If Not OnGetOption("gc") = "" Then
                txtCustName.Text = OnGetOption("gc")
            Else
                txtCustName.Text = e.Text
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively, calling iniTranPar for each checked leaf whose Tag is a DataRow.
    ''' e is late-bound, so it accepts the TreeView at the top and TreeNodes in the recursive calls,
    ''' because both have Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim node As TreeNode
        GetNode = False
        For Each node In e.Nodes
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the connection and company name at one account, then runs a base batch for it.
    ''' Accounts are therefore exported one after another in tree order, each with its own
    ''' connection.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        If Not OnGetOption("gc") = "" Then
            sCompanyName = OnGetOption("gc")
            txtCustName.Text = sCompanyName
        Else
            sCompanyName = e.Text
            txtCustName.Text = sCompanyName
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()

    End Function
#End Region
#Region "Tran DAta"
    ''' <summary>
    ''' pAvi must be created before the tree walk, because every export step reports to it and
    ''' checks it for a stop. The step count comes from clsProStep.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim e As p8Form.clsProStep
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        e = New clsProStep(Me)

        pAvi.xSetProgressStep(e.OnGetSetp(), 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()

    End Function

    Public Overloads Overrides Function OnMyTranProc() As Boolean
        Dim R As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        R = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1; periods 4 to 12 give 9. On failure the
        ' function returns its default False.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo _
        , EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        ' Each step runs only when its file type is selected, and the first failure ends the run.
        ' The project type step comes before the account, balance and voucher steps, because they
        ' pass iMaxProjectCount.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '期间分隔符
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '项目类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '总账余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '凭证
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String

        sSQL = ""
        OnTranPeriod = False
        ' Always writes twelve monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function

    '项目类型的定义
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String
        sSQL = ""
        OnTranProjectType = False
        ' Later steps pass iMaxProjectCount to the account, balance and voucher exports. If the
        ' project type file is not selected, it keeps its value, which also starts at 1.
        iMaxProjectCount = 1


        ' Each category name in leibie is used as both the code and the name.
        sSQL = "SELECT lb,lb"
        sSQL = sSQL & " FROM leibie"
        sSQL = sSQL & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function

    '项目的定义
    Private Function OnTranProject() As Boolean
        ' Builds one UNION ALL query with six columns for each auxiliary table: category, category
        ' plus code, name, '', 1, 1. For example, a customer with code 01 becomes a row whose code
        ' is the category text followed by "01". The department and staff column names depend on
        ' which columns fn_Check finds.
        Dim iCount As Integer
        Dim sSQL As String
        Dim sLb As String
        Dim adoTmp As New System.Data.DataTable
        Dim bolResult As Boolean


        sSQL = ""
        OnTranProject = False
        sSQL = "select '客户', '客户'+dm"
        sSQL = sSQL & ",mc,'',1,1"
        sSQL = sSQL & " from kehu"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " select '供应商', '供应商'+dm"
        sSQL = sSQL & ",mc,'',1,1"
        sSQL = sSQL & " from gys"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " select '部门', '部门'+" & IIf(fn_Check("bumen", "bmdm"), "bmdm", "dm")
        sSQL = sSQL & "," & IIf(fn_Check("bumen", "bmmc"), "bmmc", "mc") & ",'',1,1"
        sSQL = sSQL & " from bumen"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " select '职员', '职员'+" & IIf(fn_Check("zhiyuan", "职员代码"), "职员代码", "dm")
        sSQL = sSQL & "," & IIf(fn_Check("zhiyuan", "职员姓名"), "职员姓名", "mc") & ",'',1,1"
        sSQL = sSQL & " from zhiyuan"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " select '现金流量表', '现金流量表'+dm"
        sSQL = sSQL & ",mc,'',1,1"
        sSQL = sSQL & " from 现金流量表"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Skips the five categories already covered by the fixed branches above.
        mFormInfo.MyP8Client.CommandText = "SELECT lb,lb FROM leibie where lb<>'客户' and lb<>'供应商' and lb<>'部门' and lb<>'职员' and lb<>'现金流量表' Order By 1"
        adoTmp = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(adoTmp) OrElse adoTmp.Rows.Count = 0 Then
        Else
            For iCount = 0 To adoTmp.Rows.Count - 1
                sLb = "" & adoTmp.Rows(iCount)(0)
                ' Selecting the constant 1 succeeds only if the table exists. "]" is doubled
                ' inside bracketed names and "'" inside string literals.
                If fn_Check("[" & Replace(sLb, "]", "]]") & "]", "1") = True Then
                    sSQL = sSQL & " union all"
                    sSQL = sSQL & " select '" & Replace(sLb, "'", "''") & "', '" & Replace(sLb, "'", "''") & "'+dm"
                    sSQL = sSQL & ",mc,'',1,1"
                    sSQL = sSQL & " from [" & Replace(sLb, "]", "]]") & "]"
                End If
            Next
        End If

        ' Sorts by category, then by the prefixed code.
        sSQL = sSQL & " ORDER BY 1, 2"
        bolResult = mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "")
        If bolResult = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function

    '.检察表是否存在
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Opens an ADO recordset with a static cursor (3) and a read-only lock (1). Any error
        ' jumps to HE and leaves the result False, so a missing table or column gives False.
        On Error GoTo HE
        Dim sSQL As String
        Dim adoTmpSet
        fn_Check = False
        sSQL = " select " & sField & " from " & sTable
        adoTmpSet = CreateObject("ADODB.Recordset")
        adoTmpSet.Open(sSQL, m_sConn, 3, 1)
        adoTmpSet.Close()
        fn_Check = True
        Exit Function
HE:
    End Function

    ''' <summary>
    ''' Columns: code, name, first character of the code, balance direction (1 for 借, otherwise -1),
    ''' an auxiliary flag and the auxiliary item name, where '(无)' means none. Rows with a non-empty
    ''' kmbj are left out.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String
        OnTranAccount = False

        sSQL = "SELECT facctid"
        sSQL = sSQL & ",kmname"
        sSQL = sSQL & ",left(facctid,1)"
        sSQL = sSQL & ",iif(jd='借',1,-1)"
        sSQL = sSQL & ",iif(fzhsxm<>'(无)',1,0)"
        sSQL = sSQL & ",iif(fzhsxm<>'(无)',fzhsxm,'')"
        sSQL = sSQL & " FROM xzyeyjlj"
        sSQL = sSQL & " where facctid<>''"
        sSQL = sSQL & " and (kmbj='' or kmbj is null)"
        sSQL = sSQL & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim iPeriod As Integer
        Dim sSQL As String
        OnTranGLBal = False
        sSQL = ""
        ' In one mode it writes one query per period and appends every period after the first to
        ' the same file; otherwise it writes a single opening-balance query.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            '总账余额.txt
            For iPeriod = BegPeriod To EndPeriod
                ' The code is cut at the first '-': "1122-01" gives "1122". instr returns 0 when
                ' there is no dash, so the full code is kept.
                sSQL = "select iif(instr(1,facctid,'-'), left(facctid,instr(1,facctid,'-')-1),facctid) , " & iPeriod
                ' The opening balance comes from the previous period's z and s columns, and period
                ' 1 reads column 13. Period 1 gives z13 and s13, while period 5 gives z4, s4 and
                ' fdebit5.
                sSQL = sSQL & ",z" & IIf(iPeriod = 1, 13, iPeriod - 1)
                sSQL = sSQL & ",s" & IIf(iPeriod = 1, 13, iPeriod - 1)
                sSQL = sSQL & ",fdebit" & iPeriod
                sSQL = sSQL & ",fcredit" & iPeriod
                sSQL = sSQL & ",sdebit" & iPeriod
                sSQL = sSQL & ",scredit" & iPeriod
                sSQL = sSQL & " FROM xzyeyjlj"
                sSQL = sSQL & " where facctid<>''"
                sSQL = sSQL & " ORDER BY 1, 2"
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, iPeriod > BegPeriod, 1, "") = False Then Exit Function

                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = "select iif(instr(1,facctid,'-'), left(facctid,instr(1,facctid,'-')-1),facctid)"
            ' Joins kmbj with the text after the dash. For example, "1122-001" with kmbj 客户 gives
            ' 客户001, which matches the category-plus-code keys written by OnTranProject.
            sSQL = sSQL & ",iif(kmbj<>'',kmbj + right(facctid,len(facctid)-instr(1,facctid,'-')),'')"
            sSQL = sSQL & ",z" & IIf(BegPeriod = 1, 13, BegPeriod - 1)
            sSQL = sSQL & ",s" & IIf(BegPeriod = 1, 13, BegPeriod - 1)
            sSQL = sSQL & " FROM xzyeyjlj"
            sSQL = sSQL & " where facctid<>''"
            sSQL = sSQL & " ORDER BY 1, 2"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

            If pAvi.xStoped = True Then Exit Function

            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Selects voucher lines for the chosen periods. The voucher type name comes from m4box when
    ''' the join finds it, otherwise from fgroup. The auxiliary key is the category plus the object
    ''' id, in the same form as the project codes.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String


        OnTranGLVoucher = False
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.fdate"
        sSQL = sSQL & ",right(m.fperiod,2)"
        sSQL = sSQL & ",iif(isnull(t.pzlbmc),m.fgroup,t.pzlbmc)"
        sSQL = sSQL & ",m.fnum"
        sSQL = sSQL & ",m.fattchment"
        sSQL = sSQL & ",m.facctid"
        sSQL = sSQL & ",iif(m.fclsname1='(无)','',fclsname1+fobjid1)"
        sSQL = sSQL & ",m.fexp"
        sSQL = sSQL & ",m.fdebit"
        sSQL = sSQL & ",m.fcredit"
        sSQL = sSQL & ",m.sdebit"
        sSQL = sSQL & ",m.scredit"
        sSQL = sSQL & ",m.fpreparer"
        sSQL = sSQL & ",m.fcash"
        sSQL = sSQL & " FROM xpzk m"
        sSQL = sSQL & " left Join m4box as t on m.fgroup = t.lb"
        ' fperiod is compared as text: CurYear 2015 with periods 4 to 12 gives '201504' to
        ' '201512'.
        sSQL = sSQL & " Where m.fperiod between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        ' Orders by period, voucher type and number, then by date.
        sSQL = sSQL & " order by 3,4,5,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()

        Return True
    End Function
#End Region
#Region "Try point"

    ''' <summary>
    ''' True when this file type is among the export file types selected in mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region

    ''' <summary>
    ''' Reads one column from the first row of the first local table whose name starts with XZLS and
    ''' returns it as text. It returns "" when no such table exists or the table has no rows.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        ' sKey is inserted into the SQL as a column expression, so it must be a valid column name
        ' in that table.
        Dim sSQL As String
        OnGetOption = ""
        Dim sTable As String

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' In Access, MSysObjects type 1 marks local tables.
        mFormInfo.MyP8Client.CommandText = "select name from MSysObjects where ucase(name) like 'XZLS%' and type =1"
        Dim adoTmp As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(adoTmp) OrElse adoTmp.Rows.Count = 0 Then
            Exit Function
        End If
        ' When several tables match, the first row returned is used.
        sTable = adoTmp.Rows(0)(0)
        sSQL = "select " & sKey & " from [" & Replace(sTable, "]", "]]") & "]"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim adoTmp1 As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(adoTmp1) OrElse adoTmp1.Rows.Count = 0 Then
            OnGetOption = ""
            Exit Function
        Else
            OnGetOption = clsComm.xFormat(adoTmp1.Rows(0)(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If


    End Function

#End Region

End Class
