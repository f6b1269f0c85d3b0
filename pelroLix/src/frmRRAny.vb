' Exports one accounting ledger from a local database file into the standard financial export
' files. OnP8Start sets which files the form looks for, and OnP8Search and OnAutoSearch find or
' accept the account-set file. OnLoadTree lists account sets by year, or the years in one data
' file, as tree nodes whose tags are DataRows. Selecting a node builds m_sConn and loads its year,
' periods and company name. OnTranProc walks the checked nodes, and OnMyTranProc writes a define
' file and then up to six export files in a fixed order. The project, balance and voucher queries
' are built from RowsCountData, so OnGet_RowsCount must run before them.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsReg
Imports SysProg
Imports CommLib.clsProgress
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports p8Form
Imports p8Form.clsProStep

Public Class frmRRAny
    Inherits p8Form.frmP8Form

    Private mFormInfo As New p8Form.clsForm             'p8窗体信息

    Private m_sFile As String = ""                      'vFile可能是一个完整路径的文件名，也可能是一个瑞软财务软件的"账套编号|账套名(科目系统)"
    Private vAcct As DataRow                            '账套数据

    Private pAvi As clsProgress                         '进度条
    Private lPeriodCount As Integer                     '最大账期
    Private lDays As Integer                            '已输出的总天数基值
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of auxiliary column slots passed to the exporter for accounts, balances and vouchers;
    ''' it must match the four slots (E, C, D, P) that those queries emit.
    ''' </summary>
    Private iMaxProjectCount As Integer = 4
    Private sItemValue As String
    ''' <summary>
    ''' Row count of RowsCountData, set by OnGet_RowsCount; it sets how many projitems tables the
    ''' generated SQL joins or unions.
    ''' </summary>
    Private iItemCount As Integer
    Private mDBName As String = ""
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    ''' <summary>
    ''' One sItemID per project class; an id N stands for the table projitemsN, and alias PN in the
    ''' balance and voucher joins.
    ''' </summary>
    Private RowsCountData As New DataTable

    ''' <summary>
    ''' Takes the period settings and export selection as they are when the form is built;
    ''' OnMyTranProc reads them again before exporting, because they can change after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        m_DataBaseType = eDataBaseType.eDB_AnyWhere
        iExportInfo = mArrExportInfo
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled settings. Collection uses a
    ''' local file, only the financial export is offered, and the account-set and data files are
    ''' given by file name, not by full path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_AnyWhere}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_AnyWhere
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "RdZwSet.db"
        mFormInfo.AcctFileCaption = "帐套文件 (RdZwSet.db)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "Rdzw.db"
        mFormInfo.DataFileCaption = "数据文件(Rdzw.db)"
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Looks for an uninstall registry entry matching the pattern, reads its DisplayName and
    ''' install path, and appends the account-set file name. It returns a list with one item (sName
    ''' for display, sPara for the path) only when that file exists; otherwise the list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim hsItem As New Hashtable
        Dim mArr As New ArrayList
        Dim sFile As String = ""
        sName = xGetUninstall("*瑞软财务*")
        If sName <> "" Then
            sName = CType(RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""), String)
            sFile = xGetUninstallPath(sName, "-f")
            ' Ensures exactly one separator, so "C:\App" becomes "C:\App\" before the file name is
            ' appended.
            If Strings.Right(sFile, 1) <> "\" Then sFile = sFile & "\"
            sFile = sFile & "RdZwSet.DB"
            If IO.File.Exists(sFile) Then
                hsItem.Add("sName", sName)
                hsItem.Add("sPara", sFile)
                mArr.Add(hsItem)
            End If
        End If
        Return mArr
    End Function

    ''' <summary>
    ''' A start parameter is accepted only when it names an existing file; it then becomes the
    ''' account file and is shown in cobServer.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        'On Error GoTo L0
        Dim bResult As Boolean = False
        If StartPara <> "" Then
            If IO.File.Exists(StartPara) Then
                mFormInfo.mAcctFile = StartPara
                cobServer.Text = StartPara
                bResult = True
            End If
        End If
L0:
        Return bResult
    End Function

    ''' <summary>
    ''' Reads the account-set master table. For each set with a non-empty id, it lists the
    ''' subfolders of that set's sAccPath, and each subfolder holding a data file becomes one row.
    ''' Example: sets 001 with folders 2008 and 2009 give "001|Name(2008)" and "001|Name(2009)".
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        'On Error GoTo L0
        Dim oDataTable As New DataTable
        Dim oRet As New DataTable
        Dim sConn, sSql, sDataBasePath, sUID, sPWD, sYear As String
        ' A blank user or password falls back to fixed defaults; the other connection builders in
        ' this form use the same rule.
        If txtUID.Text = "" Then sUID = "DB_USER_PLACEHOLDER" Else sUID = txtUID.Text
        If txtPWD.Text = "" Then sPWD = "DB_PASSWORD_PLACEHOLDER" Else sPWD = txtPWD.Text
        sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", sUID, sPWD, "", "", "")
        sSql = "SELECT sAccId"
        sSql &= ",sAccName"
        sSql &= ",sAccPath"
        sSql &= " FROM zAccountM "
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        oDataTable = mFormInfo.MyP8Client.GetDataTable
        oRet = New DataTable
        oRet.TableName = "AcctData"
        ' Column order is relied on by index: OnLoadTree reads 7 (DispName), while OnLoadTreeItem
        ' and iniTranPar read 2 (Database) and 9 (SYear). OnLoadDataFile builds the same schema.
        oRet.Columns.Add("ZtBh")                                'ZtBh
        oRet.Columns.Add("ZtName")                              'ZtName
        oRet.Columns.Add("Database")                            'Database
        oRet.Columns.Add("ServerName")                          'ServerName
        oRet.Columns.Add("DBType")                              'DBType
        oRet.Columns("DBType").DataType = GetType(eDataBaseType)
        oRet.Columns.Add("UID")                                 'UID
        oRet.Columns.Add("PWD")                                 'PWD
        oRet.Columns.Add("DispName")                            'DispName
        oRet.Columns.Add("SAccPath")
        oRet.Columns.Add("SYear")
        ' An empty master table still returns the table with its columns, so the tree simply ends
        ' up with no nodes.
        If IsNothing(oDataTable) OrElse oDataTable.Rows.Count = 0 Then
            MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return oRet
        End If
        Dim i As Integer
        Dim drNew As DataRow
        For i = 0 To oDataTable.Rows.Count - 1
            If Not xFormat(oDataTable.Rows(i)(0)) = "" Then
                sDataBasePath = xFormat(oDataTable.Rows(i)(2))
                ' Dir with vbDirectory also returns "." and "..", and the Dir() at the end of the
                ' loop continues this same listing. Calling Dir anywhere else inside the loop
                ' would restart the enumeration.
                sYear = Dir(sDataBasePath & "\*", vbDirectory)
                Do While sYear <> ""
                    sFile = sDataBasePath & "\" & sYear & "\Rdzw.db"
                    ' A folder counts as a year only if it holds the data file and is not "." or
                    ' ".."; VB's And evaluates both sides every time.
                    If IO.File.Exists(sFile) And sYear <> "." And sYear <> ".." Then
                        drNew = oRet.NewRow
                        drNew.Item("ZtBh") = xFormat(oDataTable.Rows(i)(0))
                        drNew.Item("ZtName") = xFormat(oDataTable.Rows(i)(1))
                        drNew.Item("Database") = sFile
                        drNew.Item("ServerName") = cobServer.Text
                        drNew.Item("DBType") = m_DataBaseType
                        ' The row stores fixed credentials, not the text boxes; connections are
                        ' later rebuilt from the text boxes anyway.
                        drNew.Item("UID") = "DB_USER_PLACEHOLDER"
                        drNew.Item("PWD") = "DB_PASSWORD_PLACEHOLDER"
                        drNew.Item("DispName") = xFormat(oDataTable.Rows(i)(0)) & "|" & xFormat(oDataTable.Rows(i)(1)) & "(" & sYear & ")"
                        drNew.Item("SAccPath") = xFormat(oDataTable.Rows(i)(2))
                        drNew.Item("SYear") = sYear
                        oRet.Rows.Add(drNew)
                    End If
                    sYear = Dir()
                Loop
            End If
        Next
        Return oRet
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return oRet
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        'On Error GoTo L0
        Dim oDataTable As New DataTable
        Dim oRet As New DataTable
        Dim sConn, sSql, sUID, sPWD As String
        If txtUID.Text = "" Then sUID = "DB_USER_PLACEHOLDER" Else sUID = txtUID.Text
        If txtPWD.Text = "" Then sPWD = "DB_PASSWORD_PLACEHOLDER" Else sPWD = txtPWD.Text
        sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", sUID, sPWD, "", "", "")
        sSql = "SELECT distinct nyear "
        sSql &= " FROM zperoid"
        sSql &= " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        oDataTable = mFormInfo.MyP8Client.GetDataTable
        oRet = New DataTable
        oRet.TableName = "AcctData"
        oRet.Columns.Add("ZtBh")                                'ZtBh
        oRet.Columns.Add("ZtName")                              'ZtName
        oRet.Columns.Add("Database")                            'Database
        oRet.Columns.Add("ServerName")                          'ServerName
        oRet.Columns.Add("DBType")                              'DBType
        oRet.Columns("DBType").DataType = GetType(eDataBaseType)
        oRet.Columns.Add("UID")                                 'UID
        oRet.Columns.Add("PWD")                                 'PWD
        oRet.Columns.Add("DispName")                            'DispName
        oRet.Columns.Add("SAccPath")
        oRet.Columns.Add("SYear")
        If IsNothing(oDataTable) OrElse oDataTable.Rows.Count = 0 Then
            MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return oRet
        End If
        Dim i As Integer
        Dim drNew As DataRow
        For i = 0 To oDataTable.Rows.Count - 1
            If Not xFormat(oDataTable.Rows(i)(0)) = "" Then
                drNew = oRet.NewRow
                ' Format(i + 1, "000") gives 001, 002 and so on; because i also counts rows
                ' skipped for a blank year, the numbers can have gaps.
                drNew.Item("ZtBh") = Format((i + 1), "000")
                drNew.Item("ZtName") = xGetFileNameWOExt(sFile) & "(" & xFormat(oDataTable.Rows(i)(0)) & ")"
                drNew.Item("Database") = sFile
                drNew.Item("ServerName") = cobServer.Text
                drNew.Item("DBType") = m_DataBaseType
                drNew.Item("UID") = "DB_USER_PLACEHOLDER"
                drNew.Item("PWD") = "DB_PASSWORD_PLACEHOLDER"
                drNew.Item("DispName") = Format((i + 1), "000") & "|" & xGetFileNameWOExt(sFile) & "(" & xFormat(oDataTable.Rows(i)(0)) & ")"
                drNew.Item("SAccPath") = ""
                drNew.Item("SYear") = xFormat(oDataTable.Rows(i)(0))
                oRet.Rows.Add(drNew)
            End If
        Next
        Return oRet
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return oRet
    End Function

    ''' <summary>
    ''' Depth-first walk over e.Nodes (a TreeView or a TreeNode, through late binding). A checked
    ''' leaf tagged with a DataRow runs a full batch through iniTranPar. Any other node is descended
    ''' into, so checked parents only lead to their children, in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim rNode As TreeNode
        For Each rNode In e.Nodes
            If rNode.Checked AndAlso rNode.Nodes.Count = 0 AndAlso rNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(rNode)
            Else
                GetNode(rNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node's row the current account and sets mDBName from its Database column. The
    ''' company name is the display text after "|", so "001|Name(2008)" gives "Name(2008)".
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        Dim sUID, sPWD As String
        If txtUID.Text = "" Then sUID = "DB_USER_PLACEHOLDER" Else sUID = txtUID.Text
        If txtPWD.Text = "" Then sPWD = "DB_PASSWORD_PLACEHOLDER" Else sPWD = txtPWD.Text
        ' With bolConWithServer set, the connection uses only the database file. Otherwise it also
        ' takes the IP, instance and port from the text boxes.
        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", sUID, sPWD, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The client connection must be set before the base batch runs, because the export queries
        ' use mFormInfo.MyP8Client.
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' A failed input check returns False before any progress bar is created. Otherwise the step
    ''' count comes from clsProStep, every checked account is processed, and OnTranBatchOK runs once
    ''' at the end.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        Dim pPro As New clsProStep(Me)
        pAvi.xSetProgressStep(pPro.OnGetSetp, 0)

        GetNode(TVItems)

        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Fills TVItems with one root node per row. The node text is DispName and the tag is the whole
    ''' DataRow, which later handlers read. ACCT_STYLE lists account sets by year folder; any other
    ''' style lists the years of one data file.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        'On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim oDataTable As DataTable
        Dim sUID, sPWD As String
        If txtUID.Text = "" Then sUID = "DB_USER_PLACEHOLDER" Else sUID = txtUID.Text
        If txtPWD.Text = "" Then sPWD = "DB_PASSWORD_PLACEHOLDER" Else sPWD = txtPWD.Text

        ' Must run before the loaders, because they write m_DataBaseType into each row's DBType
        ' column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        oDataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = eCollectStyle.ACCT_STYLE Then
            oDataTable = OnLoadAcctFile(sFile)
        Else
            oDataTable = OnLoadDataFile(sFile)
        End If
        Dim i As Integer
        Dim tmpNoTN As TreeNode
        For i = 0 To oDataTable.Rows.Count - 1
            tmpNoTN = TVItems.Nodes.Add(oDataTable.Rows(i)(7))
            tmpNoTN.Tag = oDataTable.Rows(i)
        Next
        TVItems.ExpandAll()
        ' Leaves the first account selected after the tree is rebuilt.
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Handles only nodes tagged with a DataRow. Both the start and end year become the row's
    ''' SYear, replacing the 2001 to 2020 defaults, so exactly one year is offered.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim iStartYear As Integer = "2001"
        Dim iEndYear As Integer = "2020"
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            iStartYear = vAcct(9)
            iEndYear = vAcct(9)
            Dim sUID, sPWD As String
            If txtUID.Text = "" Then sUID = "DB_USER_PLACEHOLDER" Else sUID = txtUID.Text
            If txtPWD.Text = "" Then sPWD = "DB_PASSWORD_PLACEHOLDER" Else sPWD = txtPWD.Text
            If Me.bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", sUID, sPWD, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
            End If

            ' OnLoadPeriod queries through m_sConn, so the connection must be built first, as it
            ' is above.
            OnLoadYear(iStartYear, iEndYear)
            OnLoadPeriod(Nothing)
            ' The customer name comes from the account master's sEnter column. If that is empty,
            ' the node text is used instead.
            If OnGet_DWMC("sEnter", m_sConn) = "" Then
                Me.txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGet_DWMC("sEnter", m_sConn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the base year list with (0, 0), then loads the requested range; with equal bounds
    ''' this is a single year.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        'On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim i As Integer
        Dim j As Integer
        i = iStartYear
        j = iEndYear
        MyBase.OnLoadYear(i, j)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the period numbers of the form's begin year, in order, converted to integers. If none
    ''' are found, a message is shown and the base receives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        'On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String = ""
        Dim oDataTable As DataTable = Nothing
        Dim oDataTable1 As DataTable = Nothing
        Dim mArrPeriod As New ArrayList
        ' CurYear is overwritten here with the selected begin year; OnMyTranProc later resets it
        ' from iCurYear.
        CurYear = mFormInfo.iBegYear
        sSql = "select convert(int,byperoid) "
        sSql &= ",dtbegin"
        sSql &= ",dtend"
        sSql &= " from zperoid"
        sSql &= " where nyear = " & CurYear
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        oDataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(oDataTable) OrElse oDataTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To oDataTable.Rows.Count - 1
                mArrPeriod.Add(oDataTable.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(mArrPeriod)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Refreshes the settings, loads the project classes and writes the define file with a period
    ''' count of EndPeriod - BegPeriod + 1 (periods 3 to 5 give 3). It then runs each selected
    ''' export and returns True only if all of them succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' Must come before the project, balance and voucher builders, which read RowsCountData and
        ' iItemCount; it queries through the m_sConn that iniTranPar set for this account.
        iItemCount = OnGet_RowsCount()
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", Nothing, Nothing, "", "") Then Exit Function
        pAvi.xAddStep()

        ' A type not selected in CheckExportFile is skipped without failing. A selected type whose
        ' export returns False stops the chain, and OnExportOK is then not called.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function          '1.期别文件
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function  '2.项目类别文件
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function        '3.项目文件
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function        '4.科目文件
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function            '5.余额文件
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function    '6.帐头文件
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    '1.期别文件
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        sSql = "select byperoid "
        sSql &= ",dtbegin"
        sSql &= ",dtend"
        sSql &= " from zperoid"
        sSql &= " where nyear = " & CurYear
        sSql &= " order by 1"

        '导出 period表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        ' Checked after each export so a user cancel ends the chain through a False result.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '2.项目类别文件
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' iMaxProjectCount starts at 4 where it is declared and is set again here. It equals the
        ' four auxiliary column slots (E, C, D, P) that the account, balance and voucher queries
        ' emit.
        iMaxProjectCount = 4
        sSql = "SELECT distinct 'C'"
        sSql &= ",'Customer'"
        sSql &= " from Enter"

        sSql &= vbCrLf & " Union All" & vbCrLf
        sSql &= " SELECT distinct 'D'"
        sSql &= ",'Department'"
        sSql &= " from Dept"

        sSql &= vbCrLf & " Union All " & vbCrLf
        sSql &= " SELECT distinct 'E'"
        sSql &= ",'Employee'"
        sSql &= " from Person"

        sSql &= vbCrLf & " Union All " & vbCrLf
        sSql &= " SELECT 'P' + sItemID"
        sSql &= ",sItemName"
        sSql &= " from projclass"
        sSql &= " order by 1"

        '导出 项目类别表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '3.项目文件
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranProject = False

        sSql = "select 'C'"
        sSql &= ",sEnterID"
        sSql &= ",sEnterName"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from Enter"

        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " select 'D'"
        sSql &= ",sDeptID"
        sSql &= ",sDeptName"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from Dept"

        sSql &= vbCrLf & " union all " & vbCrLf
        sSql &= " select 'E'"
        sSql &= ",sPersonID"
        sSql &= ",sName"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from Person"
        For i = 0 To iItemCount - 1
            sSql &= vbCrLf & " union all " & vbCrLf
            sSql &= " select 'P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & "'"
            sSql &= ",field0"
            sSql &= ",field1"
            sSql &= ",''"
            sSql &= ",1"
            sSql &= ",1"
            sSql &= " from projitems" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger)
        Next

        ' ORDER BY applies to the whole union, so members come out grouped by category code.
        sSql &= " order by 1"

        '导出 Project表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '4.科目文件
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = "SELECT c.sCode"
        sSql &= ",c.sCodeName"
        sSql &= ",substr(c.sCode,1,1)"
        sSql &= ",case when c.bDirect=1 then 1 else -1 end"
        sSql &= ", case when c.sAssBook Like '%A%' then 1 else 0 end"
        sSql &= "+ case when c.sAssBook Like '%B%' then 1 else 0 end"
        sSql &= "+ case when c.sAssBook Like '%C%' then 1 else 0 end"
        sSql &= "+ case when c.sAssBook Like '%D%' then 1 else 0 end"
        sSql &= ",case when c.sAssBook Like '%A%' then 'E' else null end"
        sSql &= ",case when c.sAssBook Like '%B%' then 'C' else null end"
        sSql &= ",case when c.sAssBook Like '%C%' then 'D' else null end"
        ' The P slot appends the account's project class id, giving for example "P3"; an account
        ' with no projcodes row still yields "P" through isnull.
        sSql &= ",case when c.sAssBook Like '%D%' then 'P' + isnull(p.sItemID,'') else null end"
        sSql &= " FROM Code c,projcodes p"
        ' *= is the Transact-SQL left outer join, so accounts without a projcodes row are kept.
        sSql &= " where c.lID *= p.lCodeID"
        sSql &= " Order By 1"

        '导出 Account表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        Dim lIndex As Integer
        ' When OnIsZZGLBal is true, ledger-level balances and movements are exported for every
        ' period. Otherwise only opening balances of BegPeriod are exported, with auxiliary
        ' detail.
        If OnIsZZGLBal(mFormInfo) Then
            For lIndex = BegPeriod To EndPeriod
                sSql = "SELECT (select sCode from code where lID = b.lCodeID),"
                sSql &= lIndex
                sSql &= ",b.mBegin "
                sSql &= ",b.dAmtBegin"
                sSql &= ",b.mDebet "
                sSql &= ",b.mCredit "
                sSql &= ",b.dAmtDebet"
                sSql &= ",b.dAmtCredit"
                sSql &= " FROM  AccSum b"
                sSql &= " where b.byPeroid = " & lIndex
                sSql &= " ORDER BY 1"

                ' The append flag is False only for the first period, so periods 1 to 3 give a new
                ' file, then two appends into it.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (lIndex > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' One progress step covers all periods.
            pAvi.xAddStep()
        Else
            sSql = "SELECT (select sCode from code where lID = b.lCodeID)"
            ' The NULL padding gives the AccSum branch the same column count as the AssAcc branch,
            ' so the union lines up: code, four slots, amount, quantity.
            For lIndex = 1 To iMaxProjectCount
                sSql &= ",NULL"
            Next

            sSql &= ",b.mBegin "
            sSql &= ",b.dAmtBegin"
            sSql &= " FROM  AccSum b"
            sSql &= " where b.byPeroid = " & BegPeriod
            sSql &= vbCrLf & " union all" & vbCrLf

            sSql &= " SELECT (select sCode from code where lID = b.lCodeID)"
            sSql &= ",(select sPersonID from person where lID = b.lPersonID)"
            sSql &= ",(select sEnterID  from Enter  where lID = b.lEnterID)"
            sSql &= ",(select sDeptID   from dept   where lID = b.lDeptID)"
            ' The always-false first WHEN keeps the CASE valid when there are no project classes;
            ' the value is then ''.
            sSql &= ",case when 1=2 then ''"
            For lIndex = 0 To iItemCount - 1
                sSql &= " when b.sItemID = '" & xFormat(RowsCountData.Rows(lIndex), iDataFormat.iInteger) & "' then P" & xFormat(RowsCountData.Rows(lIndex), iDataFormat.iInteger) & ".field0 "
            Next
            sSql &= " else '' end"
            sSql &= ",b.mBegin"
            sSql &= ",b.dBegin"
            sSql &= " FROM  AssAcc b"
            ' Every project table is added to FROM and outer-joined on lItemID, so rows are kept
            ' whatever their class. The CASE takes field0 only from the table matching the row's
            ' sItemID.
            For lIndex = 0 To iItemCount - 1
                sSql &= ", projitems" & xFormat(RowsCountData.Rows(lIndex), iDataFormat.iInteger) & " P" & (xFormat(RowsCountData.Rows(lIndex), iDataFormat.iInteger))
            Next
            sSql &= " where b.byPeroid= " & BegPeriod
            For lIndex = 0 To iItemCount - 1
                sSql &= " and b.lItemID *= P" & xFormat(RowsCountData.Rows(lIndex), iDataFormat.iInteger) & ".lID"
            Next
            ' With iMaxProjectCount 4, this produces "ORDER BY 1,2,3,4,5": account code, then the
            ' four auxiliary slots.
            sSql &= " ORDER BY 1"
            For lIndex = 1 To iMaxProjectCount
                sSql &= "," & (lIndex + 1)
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    '6.帐头文件
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLVoucher = False
        sSql = "SELECT m.lTieId"
        sSql &= ",m.dtBill"
        sSql &= ",m.byPeroid"
        sSql &= ",(select sSignName from Sign where sSign = m.sSign)"
        sSql &= ",m.lRegId"
        sSql &= ",m.nDocu"
        sSql &= ",(select sCode from code where lID = b.lCodeID)"
        sSql &= ",(select sPersonID from person where lID = b.lPersonID)"
        sSql &= ",(select sEnterID  from Enter  where lID = b.lEnterID)"
        sSql &= ",(select sDeptID   from dept   where lID = b.lDeptID)"
        sSql &= ",case when 1=2 then ''"
        For i = 0 To iItemCount - 1
            sSql &= " when b.sItemID = '" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & "' then P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & ".field0 "
        Next
        sSql &= " else '' end"

        sSql &= ",b.sDigest"
        sSql &= ",case when b.bDirect=1 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=0 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=1 then b.dAmount else 0 end"
        sSql &= ",case when b.bDirect=0 then b.dAmount else 0 end"
        'с通用的分录为and m.lregid = b.lregid，先用lTieId代一下
        sSql &= ",(select sUserName from users where lID = m.luBill)"
        sSql &= ",b.nRow"
        sSql &= " FROM RegMain m,RegSub b"
        For i = 0 To iItemCount - 1
            sSql &= ", projitems" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & " P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger)
        Next
        sSql &= " where m.byPeroid between " & BegPeriod & " and " & EndPeriod
        ' Master and detail are joined on lTieId; project tables are outer-joined so lines without
        ' a project item remain.
        sSql &= " and m.lTieId = b.lTieId"
        For i = 0 To iItemCount - 1
            sSql &= " and b.lItemID *= P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & ".lID"
        Next

        sSql &= vbCrLf & " union all" & vbCrLf

        sSql &= " SELECT m.lTieId"
        sSql &= ",m.dtBill"
        sSql &= ",m.byPeroid"
        sSql &= ",(select sSignName from Sign where sSign = m.sSign)"
        sSql &= ",m.lRegId"
        sSql &= ",m.nDocu"
        sSql &= ",(select sCode from code where lID = b.lCodeID)"
        sSql &= ",(select sPersonID from person where lID = b.lPersonID)"
        sSql &= ",(select sEnterID  from Enter  where lID = b.lEnterID)"
        sSql &= ",(select sDeptID   from dept   where lID = b.lDeptID)"
        sSql &= ",case when 1=2 then ''"
        For i = 0 To iItemCount - 1
            sSql &= " when b.sItemID = '" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & "' then P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & ".field0 "
        Next
        sSql &= " else '' end"
        sSql &= ",b.sDigest"
        sSql &= ",case when b.bDirect=1 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=0 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=1 then b.dAmount else 0 end"
        sSql &= ",case when b.bDirect=0 then b.dAmount else 0 end"
        'с通用的分录为and m.lregid = b.lregid，先用lTieId代一下
        sSql &= ",(select sUserName from users where lID = m.luBill)"
        sSql &= ",b.nRow"
        sSql &= " FROM UnRegMain m"
        sSql &= " ,UnRegSub b"
        For i = 0 To iItemCount - 1
            sSql &= ", projitems" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & " P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger)
        Next
        sSql &= " where m.byPeroid between " & BegPeriod & " and " & EndPeriod
        sSql &= " and m.lTieId = b.lTieId"
        For i = 0 To iItemCount - 1
            sSql &= " and b.lItemID *= P" & xFormat(RowsCountData.Rows(i), iDataFormat.iInteger) & ".lID"
        Next
        ' The columns count to 18 per branch, so this orders by period, voucher type name, voucher
        ' number and then line number (nRow).
        sSql &= " order by 3,4,5,18"

        '导出 GLVoucher表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the numeric value of the export type is in the list of selected export files.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the column named by sKey from the account master through m_sConn and returns what
    ''' GetValue yields. Both branches return sRet, so an empty value comes back as "".
    ''' </summary>
    Private Function OnGet_DWMC(ByVal sKey As String, ByVal sConn As String) As String
        'On Error GoTo L0
        OnGet_DWMC = ""
        Dim sSql As String = ""
        Dim sRet As String = OnGet_DWMC
        sSql = "select " & sKey & " from zAccountM"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        sRet = mFormInfo.MyP8Client.GetValue
        If sRet <> "" Then
            OnGet_DWMC = sRet
            Exit Function
        Else
            OnGet_DWMC = sRet
        End If
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Loads the project class ids, in order, into RowsCountData and returns their count, or 0 when
    ''' there are none. With 0, the query loops never read RowsCountData.
    ''' </summary>
    Private Function OnGet_RowsCount() As Integer
        'On Error GoTo L0
        OnGet_RowsCount = 0
        Dim sSql As String = ""
        sSql = "SELECT sItemID from projclass order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        RowsCountData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(RowsCountData) OrElse RowsCountData.Rows.Count = 0 Then
            Exit Function
        End If
        Return RowsCountData.Rows.Count
L0:
    End Function

End Class
