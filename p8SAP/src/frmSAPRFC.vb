' Collects general-ledger data for one MANDT/BUKRS pair and one year into CSV text files, then
' turns those files into the standard export files with SQL run over them. OnLoadTree builds an
' organization → company → account tree, either through RFC with the SAP GUI COM objects (tables
' T000, T001, T004, T002) or, for other collect styles, from the same tables as .txt files in the
' folder typed into cobServer. Clicking or checking an account leaf fills the shared selection
' fields (m_MANDT, m_BUKRS, m_KTOPL, vAcct, sCompanyName), and every later query reads them.
' OnTranProc runs WorkProc on a background helper, and WorkProc walks the checked leaves through
' GetNode and iniTranPar. OnMyTranProc first downloads the raw RFC tables into a temp folder, then
' exports periods, project categories, projects, accounts, balances and vouchers, in that order.
Imports p8Form
Imports CommLib
Imports SysProg
Public Class frmSAPRFC
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' 表单控件信息
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' 数据表所在的数据库名称
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Jet OLEDB text-driver connection string. After OnLoadOrg it points at the cobServer folder;
    ''' during OnMyTranProc it points at the temp folder that holds the RFC downloads. Each loader
    ''' copies it into MyP8Client before it runs a query.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' The MANDT, BUKRS, KTOPL and SPRAS values of the current selection. Every SQL filter string
    ''' is built from them, so they must be set (by OnLoadTreeItem or iniTranPar) before any OnTran*
    ''' export runs.
    ''' </summary>
    Private m_MANDT As String
    Private m_BUKRS As String
    Private m_KTOPL As String
    Private m_SPRAS As String
    ''' <summary>
    ''' Number of rightmost characters kept from every account number (SAKNR, RACCT, hkont, akont)
    ''' in the exports. OnLoadYear reads it from the account row and raises it to at least 10.
    ''' </summary>
    Private m_SAKLN As Long
    ''' <summary>
    ''' The account row of the last clicked or converted leaf. OnLoadYear reads its third column, so
    ''' it must be assigned before that call.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress helper for the running conversion. OnTranProc creates it, it is shared with
    ''' mFormInfo, and it is passed to every export; its Stoped flag ends the run early.
    ''' </summary>
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' Project-count argument passed to the account, balance and voucher exports. OnMyTranProc and
    ''' OnTranProjectType both set it to 1.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''全局变量
    Private i As Integer
    ''保存多数据库的临时节点位置（为了当多数据库的时候，DBNode.Tag 是个Arraylist）
    Private m_dbArr() As ArrayList = Nothing
    ''' <summary>
    ''' Year and period range copied from the base form's selection at the start of OnMyTranProc.
    ''' The balance and voucher queries loop over BegPeriod..EndPeriod and filter on CurYear.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Database type handed to xSQL_IsNull so that it builds the null-fallback expression for the
    ''' text driver.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Export kinds chosen on the base form. Only when it holds iExportInfo_Fin do the table
    ''' exports in OnMyTranProc run.
    ''' </summary>
    Private iExportInfo As ArrayList
    Private TmpData As DataTable
    ''' <summary>
    ''' Combo boxes created in OnInitCotrl. They stay Nothing until OnP8Start has finished, and the
    ''' loaders and iniTranPar read them.
    ''' </summary>
    Private DDLVersion As ComboBox
    Private DDLType As ComboBox
    Private DDLLevel As ComboBox
    Private DDLLang As ComboBox
    ''' <summary>
    ''' Late-bound COM objects: the SAP connection, the SAP.Functions collection it comes from, and
    ''' the RFC_READ_TABLE function handle that OnLoadOrg adds and every RFC download in
    ''' OnMyTranProc reuses.
    ''' </summary>
    Private sSapConn, sSapFun, RFC_READ_TABLE As Object
    ''' <summary>
    ''' Separator between fields inside each xGetRfcVar result row, and between names in the list
    ''' from xGetFolderName.
    ''' </summary>
    Public Const strSeperator = "|"
    ''' <summary>
    ''' Temp folder that receives the raw RFC tables as .txt files. It is emptied before each
    ''' download and again in CompleteProc.
    ''' </summary>
    Private mExportPath As String
    ''' <summary>
    ''' Helper that reads SAP tables over RFC and writes them to text files.
    ''' </summary>
    Private mSap As clsSAPInfo = New clsSAPInfo
    ''' <summary>
    ''' 9, 99, 999 or 9999, chosen from DDLLevel in iniTranPar. It is passed to xExportFile, and
    ''' from 99 up it makes OnTranGLVoucher query one day at a time.
    ''' </summary>
    Private iType As Integer
    ''' <summary>
    ''' Index of the language entry to preselect. It keeps its value between loads, so a reload that
    ''' finds no match keeps the earlier index.
    ''' </summary>
    Private izh As Integer
    ''' <summary>
    ''' True when DDLVersion shows R3. It selects GLT0 rather than FAGLFLEXT for balances and is
    ''' passed to xCreateTableObject.
    ''' </summary>
    Private mbIsR3 As Boolean

#Region "重载的p80Search中的方法和函数"
    ''' <summary>
    ''' 重载初始化函数
    ''' </summary>
    ''' <param name="vClsForm"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs twice: here with no form info, and at the end with the settings
        ' filled in below.
        MyBase.OnP8Start(Nothing)
        ' Only the CSV text database type is offered, because every later query uses the Jet text
        ' driver.
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_TextCVS}
        ''txt数据
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        ''导出类型
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        ''数据库类型 
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_TextCVS
        ''使用数据文件和路径
        mFormInfo.DataUsePath = True
        ''数据文件和路径属性
        mFormInfo.DataFile = "*.txt"
        mFormInfo.DataFileCaption = "SAP数据文件 (*.txt)"
        MyBase.OnP8Start(mFormInfo)
        ' The custom combo boxes are created only here. OnLoadTree, OnLoadOrg and iniTranPar
        ' dereference DDLType, DDLLang, DDLLevel and DDLVersion, so those must run after this
        ' call.
        OnInitCotrl()
    End Sub
    ''' <summary>
    ''' 自动采集函数
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Automatic collection is not supported; the function always returns False.
        Return False
    End Function
    ''' <summary>
    '''  重载采集函数
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' Returns an empty list; the tree is filled by OnLoadTree instead.
        Return New System.Collections.ArrayList
    End Function
    ''' <summary>
    ''' 重载函数加载树节点
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any runtime error in the loaders or in the nesting loop jumps to L0 and shows its text.
        ' The tree may then be left partly built.
        On Error GoTo L0
        Me.TVItems.Nodes.Clear()
        ' Clears the old language binding before a new load rebinds it in OnLoadLang.
        DDLLang.DataSource = Nothing
        ''加载组织
        Dim vOrgTable = OnLoadOrg()
        ' Each loader returns Nothing when the connection or its table read fails, and the tree is
        ' then left empty. Organization, company and account data must all load before any node is
        ' built.
        If vOrgTable Is Nothing Then Exit Sub
        ''加载公司
        Dim vCompTable = CType(OnLoadComp(), DataTable)
        If vCompTable Is Nothing Then Exit Sub
        ''加载科目
        Dim vAcctTable = CType(OnLoadAcct(), DataTable)
        If vAcctTable Is Nothing Then Exit Sub
        '加载语言
        OnLoadLang()

        ' Nested scan: each organization row receives every company row with the same MANDT, and
        ' each such company receives every account row with that MANDT and the company's KTOPL.
        ' Example: companies 1000 (KTOPL K1) and 2000 (KTOPL K2) under MANDT 100 get,
        ' respectively, the K1 and K2 account rows of MANDT 100.
        Dim iNode_level1, iNode_level2, iNode_level3 As TreeNode
        Dim i, j, k As Integer
        For i = 0 To vOrgTable.Rows.Count - 1
            ''第一级机构信息
            iNode_level1 = New TreeNode
            ' Every level stores its source DataRow in Tag. OnLoadTreeItem and iniTranPar later
            ' read the account row and the parent company row back from there.
            iNode_level1.Text = vOrgTable.Rows(i)("Display")
            iNode_level1.Tag = vOrgTable.Rows(i)
            ''第二级公司信息
            For j = 0 To vCompTable.Rows.Count - 1
                ' Values are compared as the column objects. Both loaders build the tables from
                ' the same source, so the MANDT text matches exactly.
                If vOrgTable.Rows(i)("MANDT") = vCompTable.Rows(j)("MANDT") Then
                    iNode_level2 = New TreeNode
                    iNode_level2.Text = vCompTable.Rows(j)("Display")
                    iNode_level2.Tag = vCompTable.Rows(j)
                    ''加载科目信息
                    For k = 0 To vAcctTable.Rows.Count - 1
                        ' The account must match both the organization's MANDT and the company's
                        ' KTOPL. The same account row is therefore copied under every company that
                        ' shares its chart.
                        If vOrgTable.Rows(i)("MANDT") = vAcctTable.Rows(k)("MANDT") And vCompTable.Rows(j)("KTOPL") = vAcctTable.Rows(k)("KTOPL") Then
                            iNode_level3 = New TreeNode()
                            iNode_level3.Text = vAcctTable.Rows(k)("Display")
                            iNode_level3.Tag = vAcctTable.Rows(k)
                            iNode_level2.Nodes.Add(iNode_level3)
                        End If
                    Next
                    ' A company node is added even when no account matched it, so it can appear
                    ' without children.
                    iNode_level1.Nodes.Add(iNode_level2)
                End If
            Next
            Me.TVItems.Nodes.Add(iNode_level1)
        Next
        ' Hands the filled tree to the base form to preselect an account.
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, vbInformation, "")
    End Sub

#End Region
    ''' <summary>
    ''' 单击节点加载树节点信息
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        ' Only nodes whose Tag is a DataRow of the AcctData table (the third level) change the
        ' selection; clicks on organization or company nodes do nothing. A node with no Tag makes
        ' GetType fail and goes to L0.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                ' vAcct must be set before OnLoadYear, which reads its SAKLN column.
                vAcct = CType(e.Tag, DataRow)
                m_MANDT = CType(e.Tag, DataRow)("MANDT")
                m_KTOPL = CType(e.Tag, DataRow)("KTOPL")
                ' The company comes from the parent node's row; the account row itself carries
                ' only MANDT, KTOPL and SAKLN.
                m_BUKRS = CType(e.Parent.Tag, DataRow)("BUKRS")
                sCompanyName = e.Parent.Text
                ' Rebuilds the year list for this account (SAKLN sets m_SAKLN) and the period list
                ' 1..16.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        Else

            Exit Sub
        End If
        Exit Sub
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Sub
    ''' <summary>
    ''' 加载组织信息
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnLoadOrg() As DataTable
        ' Errors jump to L0. Error 429 gets its own message; every error returns Nothing, which
        ' stops OnLoadTree.
        On Error GoTo L0
        ''加载组织信息
        Dim strSQL As String
        Dim OrgData As DataTable = New DataTable
        Dim i As Integer
        Dim ORG As Object = Nothing, FIELDPARAM As Object = Nothing, QUERYCONDITION As Object = Nothing
        ' The eAcct style reads SAP over RFC; any other style reads T000.txt and the other tables
        ' from the folder in cobServer.
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ' An earlier connection is logged off first, so every tree load creates a fresh
            ' functions object using the encoding chosen in DDLType.
            If TypeName(sSapConn) = "Nothing" Or TypeName(sSapConn) = "Empty" Then
                sSapConn = Nothing
            Else
                sSapConn.logoff()
                sSapConn = Nothing
            End If
            ' Index 0 creates the default SAP.Functions object and index 1 the Unicode one. The
            ' same index is passed to every xGetRfcVar call.
            If DDLType.SelectedIndex = 0 Then
                sSapFun = CreateObject("SAP.Functions")
            Else
                sSapFun = CreateObject("SAP.Functions.unicode")
            End If
            sSapConn = sSapFun.Connection
            ' A failed logon shows a message and returns Nothing, so the tree stays empty.
            If Not sSapConn.logon(0, False) Then
                MsgBox("连接失败")
                Return Nothing
            End If
            ' Shows the connected server and user in the form; the password box gets only a fixed
            ' mask.
            Me.cobServer.Text = sSapConn.ApplicationServer
            Me.txtUID.Text = sSapConn.User
            Me.txtPWD.Text = "******"
            Me.DDLLang.Text = sSapConn.Language
            ' An empty language falls back to ZH. OnLoadLang matches this text against LAISO to
            ' pick the default list entry.
            If sSapConn.Language = "" Then Me.DDLLang.Text = "ZH"
            ' The handle is kept in the form field and reused for every table download in
            ' OnMyTranProc.
            RFC_READ_TABLE = sSapFun.Add("RFC_READ_TABLE")
            ' QUERYCONDITION lists the fields to read. xGetRfcVar fills ORG with rows whose column
            ' 1 holds those fields joined by "|", in the same order.
            ReDim QUERYCONDITION(1)
            QUERYCONDITION(0) = "MANDT"
            QUERYCONDITION(1) = "MTEXT"
            Call mSap.xGetRfcVar(ORG, sSapConn, "T000", "", Me.DDLType.SelectedIndex, Nothing, QUERYCONDITION)
            If TypeName(ORG) = "Nothing" Or TypeName(ORG) = "Empty" Then
                MsgBox("集团公司不存在")
                Return Nothing
            End If
            OrgData.TableName = "OrgData"
            OrgData.Columns.Add("MANDT")
            OrgData.Columns.Add("MTEXT")
            OrgData.Columns.Add("Display")
            Dim dr As DataRow
            ' Result rows start at index 1. Example: row text "100|Test" gives MANDT 100, MTEXT
            ' Test and Display "100(Test)".
            For i = 1 To UBound(ORG)
                dr = OrgData.NewRow
                dr("MANDT") = Split(ORG(i, 1), strSeperator)(0)
                dr("MTEXT") = Split(ORG(i, 1), strSeperator)(1)
                dr("Display") = Split(ORG(i, 1), strSeperator)(0) & "(" & Split(ORG(i, 1), strSeperator)(1) & ")"
                OrgData.Rows.Add(dr)
            Next
        Else
            ' A missing or empty folder exits with Nothing; Or evaluates both sides before the
            ' test.
            If Not System.IO.Directory.Exists(Me.cobServer.Text) Or Me.cobServer.Text = "" Then Exit Function
            ' Jet text ISAM: each .txt file in the folder is read as a table with a header row and
            ' comma-separated fields.
            m_sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.cobServer.Text & ";" & "Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited(,)"""
            ' Builds the same Display form as the RFC branch, "MANDT(MTEXT)", so both branches
            ' feed OnLoadTree identically.
            strSQL = "Select MANDT,MTEXT,MANDT+'('+MTEXT+')' as Display from " & fn_TBName("T000")
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            OrgData = mFormInfo.MyP8Client.GetDataTable
        End If
        Return OrgData
L0:
        ' 429 is the VB error raised when a COM class cannot be created. Here it means the SAP GUI
        ' functions object is not registered on the machine.
        If Err.Number = 429 Then
            MsgBox("该机器未安装SAP GUI客户端，请安装后采集!", vbInformation)
        Else
            MsgBox(Err.Description, vbInformation, "")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' 加载公司数据
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnLoadComp()
        ' No error handler of its own: a failure propagates to OnLoadTree's handler.
        Dim strSQL As String
        Dim CompData As DataTable = New DataTable
        Dim ORG As Object = Nothing, FIELDPARAM As Object = Nothing, QUERYCONDITION As Object = Nothing
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ReDim QUERYCONDITION(4)
            QUERYCONDITION(0) = "MANDT"
            QUERYCONDITION(1) = "BUKRS"
            QUERYCONDITION(2) = "BUTXT"
            QUERYCONDITION(3) = "KTOPL"
            QUERYCONDITION(4) = "SPRAS"
            Call mSap.xGetRfcVar(ORG, sSapConn, "T001", "", Me.DDLType.SelectedIndex, FIELDPARAM, QUERYCONDITION)
            ' Exit Function returns Nothing, which stops OnLoadTree.
            If TypeName(ORG) = "Nothing" Or TypeName(ORG) = "Empty" Then Exit Function
            CompData.TableName = "CompData"
            CompData.Columns.Add("MANDT")
            CompData.Columns.Add("BUKRS")
            CompData.Columns.Add("BUTXT")
            CompData.Columns.Add("KTOPL")
            CompData.Columns.Add("SPRAS")
            CompData.Columns.Add("Display")
            Dim dr As DataRow, Count As Integer
            For Count = 1 To UBound(ORG)
                dr = CompData.NewRow
                ' Field order follows QUERYCONDITION: MANDT|BUKRS|BUTXT|KTOPL|SPRAS. Display
                ' becomes "BUKRS(BUTXT)".
                dr("MANDT") = Split(ORG(Count, 1), strSeperator)(0)
                dr("BUKRS") = Split(ORG(Count, 1), strSeperator)(1)
                dr("BUTXT") = Split(ORG(Count, 1), strSeperator)(2)
                dr("KTOPL") = Split(ORG(Count, 1), strSeperator)(3)
                dr("SPRAS") = Split(ORG(Count, 1), strSeperator)(4)
                dr("Display") = Split(ORG(Count, 1), strSeperator)(1) & "(" & Split(ORG(Count, 1), strSeperator)(2) & ")"
                CompData.Rows.Add(dr)
            Next
        Else
            strSQL = "Select MANDT,BUKRS,BUTXT,KTOPL,SPRAS,BUKRS+'('+BUTXT+')' as Display  from " & fn_TBName("T001")
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            CompData = mFormInfo.MyP8Client.GetDataTable
        End If
        Return CompData
    End Function
    ''' <summary>
    ''' 加载科目数据
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnLoadAcct()
        Dim strSQL As String
        Dim AcctData As DataTable = New DataTable
        Dim Count As Object, Count1 As Integer
        Dim ORG As Object = Nothing, FIELDPARAM As Object = Nothing, QUERYCONDITION As Object = Nothing
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ReDim QUERYCONDITION(2)
            QUERYCONDITION(0) = "MANDT"
            QUERYCONDITION(1) = "KTOPL"
            QUERYCONDITION(2) = "SAKLN"
            Call mSap.xGetRfcVar(ORG, sSapConn, "T004", "", Me.DDLType.SelectedIndex, FIELDPARAM, QUERYCONDITION)

            If TypeName(ORG) = "Nothing" Or TypeName(ORG) = "Empty" Then Exit Function
            ' OnLoadTreeItem recognises account leaves by the table name AcctData. The text-file
            ' branch therefore sets it again after loading.
            AcctData.TableName = "AcctData"
            AcctData.Columns.Add("MANDT")
            AcctData.Columns.Add("KTOPL")
            AcctData.Columns.Add("SAKLN")
            AcctData.Columns.Add("Display")
            Dim dr As DataRow
            ' Count1 runs from 0 to UBound-1 and reads row Count1+1, which covers the same rows
            ' 1..UBound as the other loaders.
            For Count1 = 0 To UBound(ORG) - 1
                dr = AcctData.NewRow
                dr("MANDT") = Split(ORG(Count1 + 1, 1), strSeperator)(0)
                dr("KTOPL") = Split(ORG(Count1 + 1, 1), strSeperator)(1)
                ' SAKLN sits in the third column (index 2), where OnLoadYear reads it through
                ' vAcct(2).
                dr("SAKLN") = Split(ORG(Count1 + 1, 1), strSeperator)(2)
                ' An account node shows only its KTOPL.
                dr("Display") = Split(ORG(Count1 + 1, 1), strSeperator)(1)
                AcctData.Rows.Add(dr)
            Next
        Else
            strSQL = "Select MANDT,KTOPL,SAKLN,KTOPL as Display  from " & fn_TBName("T004")
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            AcctData = mFormInfo.MyP8Client.GetDataTable
            AcctData.TableName = "AcctData"
        End If
        Return AcctData
    End Function
    ''' <summary>
    ''' 加载语言
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnLoadLang()
        Dim strSQL As String
        Dim LangData = Nothing
        Dim LangTable As ArrayList
        Dim ORG As Object = Nothing, FIELDPARAM As Object = Nothing, QUERYCONDITION As Object = Nothing
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ReDim QUERYCONDITION(1)
            QUERYCONDITION(0) = "SPRAS"
            QUERYCONDITION(1) = "LAISO"
            FIELDPARAM = Nothing
            Call mSap.xGetRfcVar(ORG, sSapConn, "T002", "", Me.DDLType.SelectedIndex, FIELDPARAM, QUERYCONDITION)
            If TypeName(ORG) = "Nothing" Or TypeName(ORG) = "Empty" Then
                MsgBox("语言信息不存在")
                Exit Sub
            End If
            LangTable = New ArrayList
            Dim Count As Integer
            Dim ilistItem As ListItem
            For Count = 1 To UBound(ORG)
                ilistItem = New ListItem
                ' Text is LAISO and value is SPRAS. iniTranPar reads SelectedValue as m_SPRAS for
                ' the account-text filter.
                ilistItem.Text = Split(ORG(Count, 1), strSeperator)(1)
                ilistItem.Value = Split(ORG(Count, 1), strSeperator)(0)
                LangTable.Add(ilistItem)
                ' izh becomes the zero-based list index of the entry whose LAISO equals
                ' DDLLang.Text, ignoring case. With several matches the last one wins; with none
                ' the earlier value stays.
                If UCase(Split(ORG(Count, 1), strSeperator)(1)) = UCase(DDLLang.Text) Then izh = Count - 1
            Next
            ' DDLLang.Text was compared in the loop above before this binding replaced the list.
            DDLLang.DataSource = LangTable
            DDLLang.DisplayMember = "Text"
            DDLLang.ValueMember = "Value"
            ' Selects the matched language. In the text-file branch no index is set, so the
            ' binding's default entry is used.
            DDLLang.SelectedIndex = izh
        Else
            strSQL = "Select SPRAS ,LAISO   from " & fn_TBName("T002")
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            LangData = mFormInfo.MyP8Client.GetDataTable
            ' Only a Nothing result is rejected; an empty table is still bound.
            If TypeName(LangData) = "Nothing" Or TypeName(LangData) = "Empty" Then
                MsgBox("语言信息不存在")
                Exit Sub
            End If
            Me.DDLLang.DataSource = LangData
            Me.DDLLang.DisplayMember = "LAISO"
            Me.DDLLang.ValueMember = "SPRAS"
        End If
    End Sub
    ''' <summary>
    ''' 初始化控件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnInitCotrl()
        ' Builds two rows of controls: encoding and level, then version and language. Each panel
        ' docks to the top of pnCtrlKind, and each combo is placed right of its label using the
        ' label's current width.
        Dim purposePanel, DllTypePanel As New Panel
        Dim DLLTypeNameLabel, VersionTypeNameLabel As New Label
        Dim DllVersionNameLabel As New Label, LangLabel As New Label
        ''编码类型
        DLLTypeNameLabel.Text = "编码方式:"
        DLLTypeNameLabel.AutoSize = True
        DllTypePanel.Controls.Add(DLLTypeNameLabel)
        DDLType = New ComboBox
        ' Index 0 creates SAP.Functions and index 1 SAP.Functions.unicode. It is read only when
        ' OnLoadOrg logs on, so a change takes effect only after reloading the tree.
        DDLType.Items.Add("默认(改变后需重新登录方能生效)")
        DDLType.Items.Add("UniCode")
        DDLType.Width = 158
        DDLType.SelectedIndex = 0
        DDLType.Location = New System.Drawing.Point(DLLTypeNameLabel.Location.X + DLLTypeNameLabel.Width - 1, DLLTypeNameLabel.Location.Y)
        DllTypePanel.Controls.Add(DDLType)
        ''量级
        VersionTypeNameLabel.Text = "量级:"
        VersionTypeNameLabel.AutoSize = True
        VersionTypeNameLabel.Location = New System.Drawing.Point(DDLType.Location.X + DDLType.Width + 6, DDLType.Location.Y)
        DllTypePanel.Controls.Add(VersionTypeNameLabel)
        DDLLevel = New ComboBox
        ' Level indexes 0 to 3 map to iType 9, 99, 999 and 9999 in iniTranPar. Any level except
        ' the first makes the voucher export query per day.
        DDLLevel.Items.Add("默认(十)")
        DDLLevel.Items.Add("百(百万)")
        DDLLevel.Items.Add("千(千万)")
        DDLLevel.Items.Add("万(亿)")
        DDLLevel.Width = 206
        DDLLevel.SelectedIndex = 0
        DDLLevel.Location = New System.Drawing.Point(VersionTypeNameLabel.Location.X + VersionTypeNameLabel.Width + 1, VersionTypeNameLabel.Location.Y)
        DllTypePanel.Controls.Add(DDLLevel)
        DllTypePanel.Dock = DockStyle.Top
        DllTypePanel.AutoSize = True
        Me.pnCtrlKind.Controls.Add(DllTypePanel)
        ''版本
        DllVersionNameLabel.Text = "版本信息:"
        DllVersionNameLabel.AutoSize = True
        purposePanel.Controls.Add(DllVersionNameLabel)
        DDLVersion = New ComboBox
        ' Index 0 (R3) sets mbIsR3, so balances come from GLT0; ECC reads FAGLFLEXT.
        DDLVersion.Items.Add("R3")
        DDLVersion.Items.Add("ECC")
        DDLVersion.Width = 158
        DDLVersion.SelectedIndex = 0
        DDLVersion.Location = New System.Drawing.Point(DllVersionNameLabel.Location.X + DllVersionNameLabel.Width - 1, DllVersionNameLabel.Location.Y)

        purposePanel.Controls.Add(DDLVersion)
        ''语言
        LangLabel.Text = "语言:"
        LangLabel.AutoSize = True
        LangLabel.Location = New System.Drawing.Point(DDLVersion.Location.X + DDLVersion.Width + 6, DDLVersion.Location.Y)
        purposePanel.Controls.Add(LangLabel)
        DDLLang = New ComboBox
        DDLLang.Width = 206
        DDLLang.Location = New System.Drawing.Point(LangLabel.Location.X + LangLabel.Width + 1, LangLabel.Location.Y)
        purposePanel.Controls.Add(DDLLang)
        purposePanel.Dock = DockStyle.Top
        purposePanel.AutoSize = True
        Me.pnCtrlKind.Controls.Add(purposePanel)
        ' Placeholder text only. In the text-file style OnLoadOrg treats it as a folder, finds
        ' none and loads nothing until a real path is entered.
        If Me.cobServer.Text = "" Then Me.cobServer.Text = "请点击密码后按钮，并输入远程RFC连接参数"
    End Sub

#Region "自定义调用函数"

    ''' <summary>
    ''' 加载年份
    ''' </summary>
    ''' <param name="iStartYear">起点年份</param>
    ''' <param name="iEndYear"> 终止年份</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is first called with 0 and 0, then again with the real range below.
        MyBase.OnLoadYear(0, 0)
        ' Column 2 of the account row is SAKLN. Val turns text that is not a number into 0, so the
        ' minimum applies. Example: SAKLN 8 gives 10; SAKLN 12 gives 12.
        m_SAKLN = Val(vAcct(2))
        If m_SAKLN < 10 Then m_SAKLN = 10
        ' The parameters are overwritten: years from 20 before to 5 after the current year are
        ' offered.
        iStartYear = Year(Today) - 20
        iEndYear = Year(Today) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    ''' <summary>
    ''' 加载起始期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim iArrPeriod As New ArrayList
        Dim i As Integer
        ' Offers periods 1 through 16; i + 1 turns the zero-based counter into period numbers.
        For i = 0 To 15
            iArrPeriod.Add(i + 1)
        Next
        MyBase.OnLoadPeriod(iArrPeriod)
    End Function
    ''' <summary>
    ''' 查找转换的数据表
    ''' </summary>
    ''' <param name="e">起始节点</param>
    ''' <param name="TmpdbArr">保存临时表的数组</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        ' Depth-first walk. A checked leaf with a DataRow tag adds its grandparent (organization)
        ' text; every other node is searched recursively.
        For Each x As TreeNode In e.Nodes
            If x.Checked = True AndAlso x.Nodes.Count = 0 AndAlso x.Tag.GetType Is GetType(DataRow) Then
                ' One entry is added per checked leaf, so an organization appears once for each
                ' checked account beneath it.
                TmpdbArr.Add(x.Parent.Parent.Text)
            Else
                GetTranTable(x, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' 当转换的时候，选择转换表的时候，发生的时间
    ''' </summary>
    ''' <param name="dbname">用户选择数据表所在的数据库</param>
    ''' <param name="v">节点集合</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        '存放采集科目的所在数据库名称
        Dim TmpdbArr As New ArrayList
        '取得临时的数据库名称
        Call GetTranTable(Me.TVItems, TmpdbArr)
        ' The base receives the organization names of the checked leaves as the database list.
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub
    '''''''''转换的话，需要添加的代码
    Private Function GetNode(ByVal e) As Boolean
        ' Runs on the worker thread. Each checked account leaf, in tree order, starts its own
        ' conversion through iniTranPar, one after another.
        For Each x As TreeNode In e.Nodes
            If x.Checked = True AndAlso x.Nodes.Count = 0 AndAlso x.Tag.GetType Is GetType(DataRow) Then
                ' The result is True only when a checked leaf was found at this level; the results
                ' of recursive calls are not combined.
                GetNode = True
                iniTranPar(x)
            Else
                GetNode(x)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Overwrites the shared selection fields with this leaf's values, as OnLoadTreeItem does
        ' on a click. Every query of the following conversion reads them.
        vAcct = CType(e.Tag, DataRow)
        m_MANDT = CType(e.Tag, DataRow)("MANDT")
        m_KTOPL = CType(e.Tag, DataRow)("KTOPL")
        m_BUKRS = CType(e.Parent.Tag, DataRow)("BUKRS")
        sCompanyName = e.Parent.Text

        ' Version index 0 (R3) gives True.
        mbIsR3 = IIf(Me.DDLVersion.SelectedIndex = 0, True, False)
        ' SelectedValue is the SPRAS of the chosen language entry.
        m_SPRAS = Me.DDLLang.SelectedValue

        ' Example: level index 2 gives iType 999. Anything above index 2 falls to 9999.
        If DDLLevel.SelectedIndex = 0 Then
            iType = 9
        ElseIf DDLLevel.SelectedIndex = 1 Then
            iType = 99
        ElseIf DDLLevel.SelectedIndex = 2 Then
            iType = 999
        Else
            iType = 9999
        End If

        ''启动转换函数
        Call OnTranBatch()
    End Function


    ''' <summary>
    ''' 重载转换函数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ''检查转换参数是否填写
        If Not OnCheckInput() Then
            ' When the input check fails the controls stay enabled and the function returns False.
            Exit Function
        Else
            ''正式开始转换
            EnableTranStatus(False)
            ' The controls disabled just before stay off until CompleteProc runs. Handlers are
            ' attached before RunWorkerAsync so that no event is missed.
            TranPgr = New AsyncHelper(Me)
            AddHandler TranPgr.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf WorkProc)
            AddHandler TranPgr.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf CompleteProc)
            ' The first progress step count comes from ProgStepManage for this form.
            TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
            ' mFormInfo receives the same helper, so base-form code reports to the same progress
            ' and stop flag.
            mFormInfo.TranPgr = TranPgr
            TranPgr.RunWorkerAsync()
        End If
    End Function
    ''' <summary>
    ''' 开始转换
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' An exception becomes the message string in e.Result, which CompleteProc shows. A
            ' normal run leaves Result as Nothing.
            GetNode(Me.TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            ' Progress is disposed whether the walk succeeded or failed.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' OnTranBatchOK runs only when no error text came back.
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
        Else
            OnTranBatchOK()
        End If
        ' Deletes the RFC download files after every run, successful or not. Nothing happens while
        ' mExportPath is still empty because no eAcct run took place. Names come from
        ' xGetFolderName split on "|", and the loop uses the form-level i.
        If xGetFolderName(mExportPath) <> "" Then
            Dim ztmp As Object = Split(xGetFolderName(mExportPath), strSeperator)
            Dim S As String
            For i = 0 To UBound(ztmp)
                S = mExportPath & "\" & ztmp(i)
                System.IO.File.Delete(S)
            Next
        End If
    End Sub
    ''' <summary>
    ''' 转换所有年度、期间的系统表
    ''' </summary>
    ''' <returns>成功返回True,失败返回FALSE</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Any runtime error jumps to L1, which logs to sTmpExportPath and returns False. An early
        ' Exit Function also returns False.
        On Error GoTo L1
        Dim iRes As Long, iCount As Long
        Dim i As Long
        Dim bReturn As Boolean = False
        m_dbArr = Nothing
        ' Copies the base form's current selection into fields, so the helper exports below use
        ' the same year, periods and path.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Reset on every run; OnTranProjectType sets it again.
        iMaxProjectCount = 1
        Dim strErr As String = ""
        bReturn = False
        ''采集主文件
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            TranPgr.SetTipText("正在创建主文件...")
            ' Path.GetTempPath ends with a separator. Example: company node "1000(Test)" gives
            ' <temp>\1000(Test)_RFC\<year>.
            mExportPath = System.IO.Path.GetTempPath & sCompanyName & "_RFC\" & CurYear
            ' From here on MyP8Client reads the downloaded files. Every later #TXT query therefore
            ' runs on this folder, not on cobServer.
            m_sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.mExportPath & ";" & "Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited(,)"""
            m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_TextCVS
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Removes files left by an earlier run before the new download, so tables missing this
            ' time are not read from old data.
            If xGetFolderName(mExportPath) <> "" Then
                Dim ztmp As Object = Split(xGetFolderName(mExportPath), strSeperator)
                Dim S As String
                For i = 0 To UBound(ztmp)
                    S = mExportPath & "\" & ztmp(i)
                    System.IO.File.Delete(S)
                Next
            End If
            If Not System.IO.Directory.Exists(mExportPath) Then CommLib.clsFile.xCreateDir(mExportPath)
            TranPgr.SetTipText("正在创建临时文件...")
            Dim str As Object
            Dim FIELD As Object, iCol As Integer
            ' One row per table to download: column 0 is the output file name, whose part before
            ' "_" is the table read; column 1 holds the field names separated by three spaces;
            ' column 2 is passed on unchanged. A row named KNC1_H reads KNC1 into KNC1_H.txt,
            ' which OnTranGLBal queries as knc1_H.
            str = mSap.xCreateTableObject(m_MANDT, m_BUKRS, m_SPRAS, CurYear, BegPeriod, EndPeriod, mbIsR3)
            ' Without a connection (no RFC tree load) the function returns False.
            If TypeName(sSapConn) = "Nothing" Or TypeName(sSapConn) = "Empty" Then Exit Function
            ' Logs on again when the connection reports it is not connected.
            If sSapConn.IsConnected <> "1" Then sSapConn.logon(0, True)
            ' Rows here start at 0, unlike the xGetRfcVar results read in the loaders.
            For i = 0 To UBound(str)
                ' FIELD is sized to the number of three-space-separated names. Example: "MANDT
                ' BUKRS   BELNR" gives a 3-element array.
                ReDim FIELD(UBound(Split(str(i, 1), "   ")))
                For iCol = 0 To UBound(Split(str(i, 1), "   "))
                    FIELD(iCol) = Split(str(i, 1), "   ")(iCol)
                Next
                TranPgr.SetTipText("正在导出" & str(i, 0) & "数据...")
                ' Each table reports its progress as a step of 25 against index i+1.
                TranPgr.SetProgressStep(25, i + 1)
                ' iType is passed through as the level chosen in DDLLevel.
                iRes = mSap.xExportFile(mExportPath & "\" & str(i, 0) & ".txt", RFC_READ_TABLE, Split(str(i, 0), "_")(0), strErr, TranPgr, str(i, 2), FIELD, iType)
                ' A stop request ends the run with False before the remaining tables download.
                If TranPgr.Stoped Then Exit Function
                TranPgr.AddStep()
                ' A non-empty strErr after a table is shown in a message box, and the download
                ' continues with the next table.
                If strErr <> "" Then
                    MsgBox(strErr)
                End If
            Next i
        End If


        ''导出文件数据定义文件
        If mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        ' One progress step is spent on the definition file.
        TranPgr.AddStep()


        ''判断是否选择导出数据表
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' The loop body runs once. The first failure skips the remaining exports and returns
            ' False without OnExportOK.
            Do
                ''期间表
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then
                    Exit Function
                End If
                ''项目分类
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then
                    Exit Function
                End If
                ''项目档案
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then
                    Exit Function
                End If
                ''科目表
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then
                    Exit Function
                End If
                ''科目余额表
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then
                    Exit Function
                End If
                ''序时账表
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then
                    Exit Function
                End If
            Loop While False
        End If
        ' Runs only after every selected export succeeded, or when no financial export was chosen.
        mExportClass.OnExportOK()
        Return True
L1:
        ' The error text goes to the log in sTmpExportPath, not to a message box.
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Return False
    End Function

#Region "转换系统表的具体实现"
    ''' <summary>
    ''' 转换期间表
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False
        ' Writes 12 monthly periods for CurYear through the shared client.
        If Not mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            OnTranPeriod = True
        End If
    End Function
    ''' <summary>
    ''' 转换项目分类
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        OnTranProjectType = False
        ' The account, balance and journal exports read iMaxProjectCount. OnMyTranProc also sets
        ' it, for runs without this step.
        iMaxProjectCount = 1
        ' DISTINCT over constants gives at most one 'C'/'KH' row, when KNB1 has rows for this
        ' MANDT and BUKRS, and one 'S'/'GYS' row likewise for LFB1. A table with no rows leaves
        ' its category out.
        strSQL = "SELECT distinct 'C'"
        strSQL = strSQL & ",'KH'  as kh"
        strSQL = strSQL & " FROM  " & fn_TBName("KNB1")
        strSQL = strSQL & " where MANDT = '" & m_MANDT & "'"
        strSQL = strSQL & " and BUKRS = '" & m_BUKRS & "'"
        strSQL = strSQL & " union all"
        strSQL = strSQL & " SELECT distinct 'S'"
        strSQL = strSQL & ",'GYS' as gys"
        strSQL = strSQL & " FROM  " & fn_TBName("LFB1")
        strSQL = strSQL & " where MANDT = '" & m_MANDT & "'"
        strSQL = strSQL & " and BUKRS = '" & m_BUKRS & "'"
        ' Written as a new file (append False) with project count 1.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, TranPgr, False, 1, "") Then
            Exit Function
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            OnTranProjectType = True
        End If
    End Function
    ''' <summary>
    ''' 转换项目信息
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False
        ' Customer projects: KNA1 names joined to KNB1 to keep only this MANDT/BUKRS, tagged 'C'
        ' to match the category above; vendors come from LFA1/LFB1 tagged 'S'. The columns are
        ' type, number, NAME1, empty text, 1 and 1.
        strSQL = "SELECT 'C'"
        strSQL = strSQL & ",a.KUNNR"
        strSQL = strSQL & ",a.NAME1"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " FROM  " & fn_TBName("KNA1", "a")
        strSQL = strSQL & " ," & fn_TBName("KNB1", "b")
        strSQL = strSQL & " where a.MANDT=b.MANDT"
        strSQL = strSQL & " and  a.KUNNR=b.KUNNR"
        strSQL = strSQL & " and b.MANDT = '" & m_MANDT & "'"
        strSQL = strSQL & " and b.BUKRS = '" & m_BUKRS & "'"
        strSQL = strSQL & " union all"
        strSQL = strSQL & " SELECT 'S'"
        strSQL = strSQL & ",a.LIFNR"
        strSQL = strSQL & ",a.NAME1"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " FROM  " & fn_TBName("LFA1", "a")
        strSQL = strSQL & " ," & fn_TBName("LFB1", "b")
        strSQL = strSQL & " where  a.MANDT=b.MANDT"
        strSQL = strSQL & " and  a.LIFNR=b.LIFNR"
        strSQL = strSQL & " and b.MANDT = '" & m_MANDT & "'"
        strSQL = strSQL & " and b.BUKRS = '" & m_BUKRS & "'"
        ' Sorted by type, then number, so all 'C' rows come before all 'S' rows.
        strSQL = strSQL & " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, TranPgr, False, 1, "") Then
            Exit Function
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            OnTranProject = True
        End If
    End Function
    ''' <summary>
    ''' 转换科目表
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False
        strSQL = ""
        ' The account code is the rightmost m_SAKLN characters of SAKNR. Example: m_SAKLN 10 and a
        ' 12-character SAKNR drop its first two characters.
        strSQL = "select Right(b.SAKNR," & m_SAKLN & ") "
        ' The name is max() of TXT50 over the grouped rows in language m_SPRAS. xSQL_IsNull falls
        ' back to the account code when that gives null.
        strSQL = strSQL & "," & xSQL_IsNull(m_DataBaseType, "max(iif(t.SPRAS ='" & m_SPRAS & "',t.TXT50,''))", "Right(b.SAKNR, " & m_SAKLN & ")")
        ' Type 1 when XBILK is X, else 5 when GVTYP is X, else 6.
        strSQL = strSQL & " ,iif(a.XBILK='X',1,iif(a.GVTYP='X',5,6))"
        strSQL = strSQL & ",1"
        ' MITKZ K or D marks the account as carrying projects (1). The next column tags K as 'S'
        ' and D as 'C', the categories written by OnTranProjectType; other accounts get 0 and ''.
        strSQL = strSQL & ",iif(b.MITKZ='K',1,iif(b.MITKZ='D',1,0))"
        strSQL = strSQL & ",iif(b.MITKZ='K','S',iif(b.MITKZ='D','C',''))"
        strSQL = strSQL & ",''"
        strSQL = strSQL & " from " & fn_TBName("SKB1", "b")
        strSQL = strSQL & " , " & fn_TBName("SKA1", "a")
        strSQL = strSQL & " , " & fn_TBName("SKAT", "t")
        ' SKB1, SKA1 and SKAT are inner-joined on SAKNR (and KTOPL for the text). Because of the
        ' SPRAS filter, an account with no text in m_SPRAS drops out of the export.
        strSQL = strSQL & " where b.MANDT='" & m_MANDT & "'"
        strSQL = strSQL & " and a.MANDT='" & m_MANDT & "'"
        strSQL = strSQL & " and t.MANDT='" & m_MANDT & "'"
        strSQL = strSQL & " and b.BUKRS='" & m_BUKRS & "'"
        strSQL = strSQL & " and a.KTOPL='" & Trim(m_KTOPL) & "'"
        strSQL = strSQL & " and t.SPRAS='" & Trim(m_SPRAS) & "'"
        strSQL = strSQL & " and b.SAKNR=a.SAKNR"
        strSQL = strSQL & " and a.SAKNR=t.SAKNR"
        strSQL = strSQL & " and a.KTOPL=t.KTOPL"
        ' Grouping by SAKNR with its flag columns gives one row per account, even when SKAT holds
        ' several text rows.
        strSQL = strSQL & " group by b.SAKNR,a.XBILK,a.GVTYP,b.MITKZ"
        strSQL = strSQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            OnTranAccount = True
        End If
    End Function
    ''' <summary>
    ''' 转换科目余额表
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String
        OnTranGLBal = False
        Dim iBegin As Integer, iEnd As Integer
        ' OnIsZZGLBal chooses between one query per period appended to one file, or a single query
        ' with opening balances only.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ''循环插入，按期间导出
            For i = BegPeriod To EndPeriod
                ' The period loop uses the form-level i; the R3 branch reads GLT0 with BUKRS.
                If mbIsR3 = True Then
                    ' Opening balance QCYE for period i is HSLVT plus HSL01..HSL(i-1). The
                    ' movement comes from HSLnn of period i, split by DRCRK: S to debit, H to
                    ' credit as an absolute value. Example: i = 3 gives
                    ' sum(HSLVT)+sum(HSL01)+sum(HSL02) as QCYE and HSL03 as the movement.
                    strSQL = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                    strSQL = strSQL & " from("
                    strSQL = strSQL & "select right(RACCT," & m_SAKLN & ")  KM"
                    strSQL = strSQL & " ," & i & " QJ"
                    strSQL = strSQL & " ,sum(HSLVT)"
                    For iBegin = 1 To i - 1
                        strSQL = strSQL & " + sum(HSL" & Format(iBegin, "00") & ")"
                    Next
                    strSQL = strSQL & " QCYE"
                    strSQL = strSQL & " ,0 QCSL"
                    strSQL = strSQL & " ,0 JFFS"
                    strSQL = strSQL & " ,0 DFFS"
                    strSQL = strSQL & " ,0 JFSL"
                    strSQL = strSQL & " ,0 DFSL"
                    strSQL = strSQL & " From " & fn_TBName("GLT0")
                    strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                    strSQL = strSQL & " and BUKRS='" & m_BUKRS & "'"
                    strSQL = strSQL & " and RRCTY='0'"
                    strSQL = strSQL & " and ryear='" & CurYear & "'"
                    ' Grouping also by position 2, the constant period column, keeps one opening
                    ' row per account.
                    strSQL = strSQL & " group by RACCT,2"
                    strSQL = strSQL & " Union all"
                    strSQL = strSQL & " select  right(RACCT," & m_SAKLN & ")  KM"
                    strSQL = strSQL & " ," & i & " QJ"
                    strSQL = strSQL & " ,0 QCYE"
                    strSQL = strSQL & " ,0 QCSL"
                    ' Movement rows are not grouped here; the outer select sums them with the
                    ' opening row by KM and QJ.
                    strSQL = strSQL & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                    strSQL = strSQL & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                    strSQL = strSQL & " ,0 JFSL"
                    strSQL = strSQL & " ,0 DFSL"
                    strSQL = strSQL & " From " & fn_TBName("GLT0")
                    strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                    strSQL = strSQL & " and BUKRS='" & m_BUKRS & "'"
                    strSQL = strSQL & " and RRCTY='0'"
                    strSQL = strSQL & " and ryear='" & CurYear & "'"
                    strSQL = strSQL & ") a"
                    strSQL = strSQL & " group by a.KM,a.QJ"
                    strSQL = strSQL & " Order By 1,2"
                Else
                    ' The same query on FAGLFLEXT, whose company column is RBUKRS instead of
                    ' BUKRS.
                    strSQL = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                    strSQL = strSQL & " from("
                    strSQL = strSQL & "select right(RACCT," & m_SAKLN & ")  KM"
                    strSQL = strSQL & " ," & i & " QJ"
                    strSQL = strSQL & " ,sum(HSLVT)"
                    For iBegin = 1 To i - 1
                        strSQL = strSQL & " + sum(HSL" & Format(iBegin, "00") & ")"
                    Next
                    strSQL = strSQL & " QCYE"
                    strSQL = strSQL & " ,0 QCSL"
                    strSQL = strSQL & " ,0 JFFS"
                    strSQL = strSQL & " ,0 DFFS"
                    strSQL = strSQL & " ,0 JFSL"
                    strSQL = strSQL & " ,0 DFSL"
                    ' Only the table and company column differ from the R3 branch; keep both
                    ' branches in step when changing the columns.
                    strSQL = strSQL & " From " & fn_TBName("FAGLFLEXT")
                    strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                    strSQL = strSQL & " and RBUKRS='" & m_BUKRS & "'"
                    strSQL = strSQL & " and RRCTY='0'"
                    strSQL = strSQL & " and ryear='" & CurYear & "'"
                    strSQL = strSQL & " group by RACCT,2"
                    strSQL = strSQL & " Union all"
                    strSQL = strSQL & " select right(RACCT," & m_SAKLN & ")  KM"
                    strSQL = strSQL & " ," & i & " QJ"
                    strSQL = strSQL & " ,0 QCYE"
                    strSQL = strSQL & " ,0 QCSL"
                    strSQL = strSQL & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                    strSQL = strSQL & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                    strSQL = strSQL & " ,0 JFSL"
                    strSQL = strSQL & " ,0 DFSL"
                    strSQL = strSQL & " From " & fn_TBName("FAGLFLEXT")
                    strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                    strSQL = strSQL & " and RBUKRS='" & m_BUKRS & "'"
                    strSQL = strSQL & " and RRCTY='0'"
                    strSQL = strSQL & " and ryear='" & CurYear & "'"
                    strSQL = strSQL & ") a"
                    strSQL = strSQL & " group by a.KM,a.QJ"
                    strSQL = strSQL & " Order By 1,2"
                End If
                ' The first period creates the file (append False) and later periods append to it,
                ' so a rerun starts a fresh file.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, TranPgr, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, TranPgr, True, 1, "") Then
                        Exit Function
                    End If
                End If
            Next i
            ''判断是否终止
            If TranPgr.Stoped Then Exit Function
            ' The stop check and the progress step come once, after all periods.
            TranPgr.AddStep()
        Else
            ''一次性查询所有期间
            strSQL = ""
            ' Opening balance at BegPeriod: HSLVT plus HSL01..HSL(BegPeriod-1), with '' as project
            ' and 0 as the last column. Example: BegPeriod 1 adds no HSL terms; BegPeriod 4 adds
            ' HSL01 to HSL03.
            If mbIsR3 = True Then
                strSQL = "select right(RACCT," & m_SAKLN & ")"
                strSQL = strSQL & " ,''"
                strSQL = strSQL & " ,sum(HSLVT)"
                For i = 1 To BegPeriod - 1
                    strSQL = strSQL & " + sum(HSL" & i.ToString("00") & ")"
                Next i
                strSQL = strSQL & " ," & 0 & ""
                strSQL = strSQL & " From " & fn_TBName("GLT0")
                strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                strSQL = strSQL & " and BUKRS='" & m_BUKRS & "'"
                strSQL = strSQL & " and RRCTY='0'"
                strSQL = strSQL & " and ryear='" & CurYear & "'"
                strSQL = strSQL & " group by RACCT"

            Else
                strSQL = "select right(RACCT," & m_SAKLN & ")"
                strSQL = strSQL & " ,''"
                strSQL = strSQL & " ,sum(HSLVT)"
                For i = 1 To BegPeriod - 1
                    strSQL = strSQL & " + sum(HSL" & i.ToString("00") & ")"
                Next i
                strSQL = strSQL & " ," & 0 & ""
                strSQL = strSQL & " From " & fn_TBName("FAGLFLEXT")
                strSQL = strSQL & " where RCLNT='" & m_MANDT & "'"
                strSQL = strSQL & " and RBUKRS='" & m_BUKRS & "'"
                strSQL = strSQL & " and RRCTY='0'"
                strSQL = strSQL & " and ryear='" & CurYear & "'"
                strSQL = strSQL & " group by RACCT"
            End If
            ' Adds customer rows per b.akont and kunnr. Balance is umsav from knc1_H plus UMnnS
            ' from knc1_S minus UMnnH from knc1_H, for each period before BegPeriod.
            strSQL = strSQL & " Union all"
            strSQL = strSQL & " select right(b.akont, " & m_SAKLN & ")"
            strSQL = strSQL & " , b.kunnr"
            strSQL = strSQL & " ,sum(a.umsav)"
            For i = 1 To BegPeriod - 1
                strSQL = strSQL & " + sum(c.UM" & i.ToString("00") & "S)"
                strSQL = strSQL & " - sum(a.UM" & i.ToString("00") & "H)"
            Next i
            strSQL = strSQL & " ," & 0 & ""
            ' knc1_H drives the query and KNB1 and knc1_S are left-joined, so rows without a match
            ' keep NULLs. The parentheses are needed for Jet's chained joins.
            strSQL = strSQL & " From (" & fn_TBName("knc1_H", "a")
            strSQL = strSQL & " left join " & fn_TBName("KNb1", "b")
            strSQL = strSQL & " on a.mandt=b.mandt and a.kunnr=b.kunnr and a.bukrs=b.bukrs)"
            strSQL = strSQL & " left join " & fn_TBName("knc1_S", "c")
            strSQL = strSQL & " on c.mandt=b.mandt and c.kunnr=b.kunnr and c.bukrs=b.bukrs"
            strSQL = strSQL & " where a.mandt='" & m_MANDT & "'"
            strSQL = strSQL & " and a.bukrs='" & m_BUKRS & "'"
            strSQL = strSQL & " and a.gjahr='" & CurYear & "'"
            strSQL = strSQL & " group by b.akont,b.kunnr"
            strSQL = strSQL & " Union all"
            ' The same balance for vendors from lfc1_H, LFB1 and lfc1_S, grouped by akont and
            ' lifnr.
            strSQL = strSQL & " select right(b.akont," & m_SAKLN & ")"
            strSQL = strSQL & " , b.lifnr"
            strSQL = strSQL & " ,sum(a.umsav)"
            For i = 1 To BegPeriod - 1
                strSQL = strSQL & " + sum(c.UM" & i.ToString("00") & "S)"
                strSQL = strSQL & " - sum(a.UM" & i.ToString("00") & "H)"
            Next i
            strSQL = strSQL & " ," & 0 & ""
            strSQL = strSQL & " From (" & fn_TBName("lfc1_H", "a")
            strSQL = strSQL & " left join " & fn_TBName("LFB1", "b")
            strSQL = strSQL & " on a.mandt=b.mandt and a.lifnr=b.lifnr and a.bukrs=b.bukrs)"
            strSQL = strSQL & " left join " & fn_TBName("lfc1_S", "c")
            strSQL = strSQL & " on c.mandt=b.mandt and c.lifnr=b.lifnr and c.bukrs=b.bukrs"
            strSQL = strSQL & " where a.mandt='" & m_MANDT & "'"
            strSQL = strSQL & " and a.bukrs='" & m_BUKRS & "'"
            strSQL = strSQL & " and a.gjahr='" & CurYear & "'"
            strSQL = strSQL & " group by b.akont,b.lifnr"
            strSQL = strSQL & " Order By 1,2"
            ' All accounts, customers and vendors go into one new file, sorted by account and then
            ' project.
            If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, TranPgr, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            ''判断是否终止
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' 转换序时账表
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False
        Dim iday As Integer
        ' Loops with the form-level i. Each period adds its own progress steps.
        For i = BegPeriod To EndPeriod
            ' From iType 99 up, each period is split into 31 queries filtered on the last two
            ' characters of BUDAT; the default level runs one query per period.
            If iType >= 99 Then
                For iday = 1 To 31
                    strSQL = "Select ''"
                    ' BUDAT, held as yyyymmdd text, is written as yyyy-mm-dd using characters 1-4,
                    ' 5-6 and 7-8.
                    strSQL = strSQL & " ," & "left(a.BUDAT,4) + '-' + mid(a.BUDAT,5,2) + '-' + right(a.BUDAT,2)"
                    strSQL = strSQL & " ," & "a.MONAT"
                    strSQL = strSQL & " ,a.BLART"
                    strSQL = strSQL & " ,a.BELNR"
                    strSQL = strSQL & " ,0"
                    ' The account is cut to m_SAKLN characters, like the account and balance
                    ' exports, so the codes match across files.
                    strSQL = strSQL & " ," & "right(b.hkont," & m_SAKLN & ")"
                    strSQL = strSQL & " ,KUNNR"
                    ' The description joins BKTXT and sgtxt with a space; a null part becomes
                    ' empty text.
                    strSQL = strSQL & " ,iif(isnull(a.BKTXT),'',a.BKTXT)+' '+iif(isnull(b.sgtxt),'',b.sgtxt)"
                    ' Amount dmbtr goes to debit when shkzg is S and to credit when it is H; the
                    ' other side gets '0'.
                    strSQL = strSQL & " ,iif(shkzg = 'S' ,dmbtr,'0')"
                    strSQL = strSQL & " ,iif(shkzg = 'H' ,dmbtr,'0')"
                    strSQL = strSQL & " ,0,0,'' "
                    ' Table names are written out in the form fn_TBName produces.
                    strSQL = strSQL & " From BKPF#txt a"
                    ' The left join keeps a header that has no line rows; such rows carry null
                    ' line fields.
                    strSQL = strSQL & " left join BSEG#txt b on a.MANDT=b.MANDT and a.BUKRS=b.BUKRS and a.GJAHR=b.GJAHR and a.BELNR=b.BELNR"
                    strSQL = strSQL & " where a.GJAHR='" & CurYear & "' "
                    strSQL = strSQL & " and a.MONAT = '" & i.ToString("00") & "'"
                    ' Days past the end of the month simply return no rows, but still append and
                    ' add a progress step.
                    strSQL = strSQL & " and right(a.BUDAT,2)='" & iday.ToString("00") & "'"
                    ' Sorted by date, period, BLART and BELNR, so the lines of one voucher stay
                    ' together.
                    strSQL = strSQL & " order by 2,3,4,5"
                    ' Only the very first query (BegPeriod, day 1) creates the file; every other
                    ' one appends. Example: periods 1 to 3 give 93 queries and 93 progress steps.
                    If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, TranPgr, IIf(i = BegPeriod And iday = 1, False, True), iMaxProjectCount, "") Then
                        Exit Function
                    Else
                        If TranPgr.Stoped Then Exit Function
                        TranPgr.AddStep()
                    End If
                Next

            Else
                ' The default level queries the whole period at once, with the same columns as the
                ' daily branch.
                strSQL = "Select ''"
                strSQL = strSQL & " ," & "left(a.BUDAT,4) + '-' + mid(a.BUDAT,5,2) + '-' + right(a.BUDAT,2)"
                strSQL = strSQL & " ," & "a.MONAT"
                strSQL = strSQL & " ,a.BLART"
                strSQL = strSQL & " ,a.BELNR"
                strSQL = strSQL & " ,0"
                strSQL = strSQL & " ," & "right(b.hkont," & m_SAKLN & ")"
                strSQL = strSQL & " ,KUNNR"
                strSQL = strSQL & " ,iif(isnull(a.BKTXT),'',a.BKTXT)+' '+iif(isnull(b.sgtxt),'',b.sgtxt)"
                strSQL = strSQL & " ,iif(shkzg = 'S' ,dmbtr,'0')"
                strSQL = strSQL & " ,iif(shkzg = 'H' ,dmbtr,'0')"
                strSQL = strSQL & " ,0,0,'' "
                strSQL = strSQL & " From BKPF#txt a"
                strSQL = strSQL & " left join BSEG#txt b on a.MANDT=b.MANDT and a.BUKRS=b.BUKRS and a.GJAHR=b.GJAHR and a.BELNR=b.BELNR"
                strSQL = strSQL & " where a.GJAHR='" & CurYear & "' "
                strSQL = strSQL & " and a.MONAT = '" & i.ToString("00") & "'"
                strSQL = strSQL & " order by 2,3,4,5"
                ' The first period creates the file and later periods append.
                If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, TranPgr, IIf(i = BegPeriod, False, True), iMaxProjectCount, "") Then
                    Exit Function
                Else
                    If TranPgr.Stoped Then Exit Function
                    TranPgr.AddStep()
                End If
            End If


        Next i
        OnTranGLVoucher = True
    End Function
#End Region

    ''' <summary>
    ''' 取得文本数据表名称
    ''' </summary>
    ''' <param name="sTableName">表名</param>
    ''' <param name="sAliasName">别名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' The Jet text driver names the table for file X.txt as X#TXT. Example: ("KNA1", "a")
        ' gives "KNA1#TXT a"; ("T000") gives "T000#TXT".
        sTableName = Trim(sTableName)
        Dim sName As String = sTableName & "#TXT"
        If sAliasName <> "" Then sName = sName & " " & sAliasName
        Return sName
    End Function
    ''' <summary>
    ''' 判断是否导出该类型的文件
    ''' </summary>
    ''' <param name="i">导出文件类型</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of file types chosen in
        ' mclsExportFileType. Each OnTran* step runs only then.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' 取得目录下的名称列表，以"|"分隔
    ''' </summary>
    ''' <param name="sPath">目录</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function xGetFolderName(ByVal sPath As String) As String
        Dim sName As String, sList As String
        Dim sResult As String = ""
        ' An empty path returns "" without touching the disk.
        If sPath <> "" Then
            sList = ""
            ' Adds a trailing backslash so that Dir lists the folder's contents rather than
            ' matching the folder itself.
            If Not sPath.Substring(sPath.Length - 1, 1) = "\" Then sPath = sPath & "\"
            ' Dir with the Directory attribute returns files as well as subfolders. Each later
            ' Dir() call returns the next name, and "" ends the loop.
            sName = Dir(sPath, FileAttribute.Directory)
            Do While sName <> ""
                ' The "." and ".." entries are skipped; other names are joined with "|". Example:
                ' a.txt and b.txt give "a.txt|b.txt".
                If sName <> "." And sName <> ".." Then
                    If sList = "" Then
                        sList = sName
                    Else
                        sList = sList & "|" & sName
                    End If
                End If
                sName = Dir()
            Loop
            If sList <> "" Then sResult = sList
        End If
        Return sResult
    End Function

#End Region


End Class
