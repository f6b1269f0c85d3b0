' Reads a folder of accounting spreadsheets exported to .xls or .xlsx and passes their accounts,
' opening balances and vouchers to the base form and mExportClass. When the user picks one file,
' onExcelNumCheck and onEasDataCheck sort every file in that folder into balance and voucher
' files. OnLoadDataFile then turns the result into one account-set row for the tree, and selecting
' that node runs OnLoadYear and OnLoadPeriod, which query the voucher files for the years and
' months they contain. OnMyTranProc exports periods, accounts, balances and vouchers in that
' order. The file dictionaries, dictSet's provider version, m_P8Client and indexYear are shared
' state: the folder scan and the account step fill them and the later steps read them, so the scan
' must come before any load or export.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.DBExpand

Public Class frmKDEASExcel
    ''' <summary>
    ''' Form settings handed to the base form in OnP8Start; its MyP8Client carries the connection
    ''' used by OnLoadYear, OnLoadPeriod and the export calls, and its mAcctFile holds the chosen
    ''' file.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    'Form 基础数据
    Dim m_sFile As String = ""
    ''' <summary>
    ''' The DataRow behind the node being loaded or exported; its items 0, 2, 6, 7, 8 and 9 are
    ''' copied by position into sID, mDBName, iBegPrd, iUse_Year, iCur_Year and iEndPrd.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in OnTranProc; every export step writes its tip text and percentage
    ''' here and checks xStoped to end early, so it must exist before any export runs.
    ''' </summary>
    Dim pAvi As clsProgress

    'Form 取数定位数据
    Dim lPeriodCount As Integer   '本年度期间个数
    Dim lDays As Integer
    ''' <summary>
    ''' Working year and period range, taken from the global settings and reloaded from them at the
    ''' start of OnMyTranProc; OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree and written into the DBType column of the account row.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed as the last argument of the balance and voucher exports; OnTranProjectType sets it to
    ''' 0.
    ''' </summary>
    Dim iMaxProjectCount As Integer     '最大部门类型编码
    ''' <summary>
    ''' Item 2 of the account row, which OnLoadDataFile fills with the company name; it becomes the
    ''' data source when m_sConn is built for a selected node.
    ''' </summary>
    Dim mDBName As String = ""

    ''' <summary>
    ''' Connection string of the spreadsheet being read; it is rebuilt for each file, so each method
    ''' sets it just before it opens or queries that file.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' OnLoadDataFile writes 0 into the four row items these come from, so for rows built here
    ''' OnLoadYear takes its scanning branch.
    ''' </summary>
    Dim iUse_Year, iCur_Year, iBegPrd, iEndPrd As Int32
    ''' <summary>
    ''' sID is item 0 of the account row, '001' for the row OnLoadDataFile builds; m_Table is formed
    ''' from it and the year in OnMyTranProc.
    ''' </summary>
    Dim m_Table As String, sID As String = ""
    ''' <summary>
    ''' Client created in onEasDataCheck for each scanned file and reused afterwards; the export
    ''' steps point it at a file by setting ConnectionString before xSQL_GetTables or xSQL_GetRows.
    ''' </summary>
    Dim m_P8Client As CommLib.P8Client

    ''' <summary>
    ''' Filled by the folder scan: strAcctFile gets the account-list file, or the balance file when
    ''' none was found first, and strBalFile gets the first balance file.
    ''' </summary>
    Dim strAcctFile As String '科目表导出文件
    Dim strVchFile As String  '凭证表导出文件
    Dim strBalFile As String '科目余额表追溯原科目表导出文件
    ''' <summary>
    ''' Keyed file lists: 'TableCount' holds how many files there are, 't_bal1', 't_vch1' and so on
    ''' hold full paths, and 't_vchN_CompanyName' holds a company name; onEasDataCheck makes
    ''' dictAcctFile the same object as dictBalFile.
    ''' </summary>
    Dim dictAcctFile As Generic.Dictionary(Of String, Object) '科目表导出文件
    Dim dictBalFile As Generic.Dictionary(Of String, Object) '科目余额表导出文件
    Dim dictVchFile As Generic.Dictionary(Of String, Object) '凭证表导出文件
    ''' <summary>
    ''' Shared provider settings; 'xlsVersion' is '8.0' until xlsxEngineCheck succeeds and sets
    ''' '12.0', and every Extended Properties string built in this class reads it.
    ''' </summary>
    Dim dictSet As Object '单个excel文件操作
    Dim iTotalFileCount As Long
    ''' <summary>
    ''' Message that OnLoadDataFile shows when a check fails; xlsxEngineCheck and onExcelNumCheck
    ''' fill it only while it is empty, so the first reason they find is kept.
    ''' </summary>
    Dim strErrMsg As String
    ''' <summary>
    ''' N of the balance file 't_balN' used for CurYear; OnTranAccount sets it and OnTranGLBal reads
    ''' it.
    ''' </summary>
    Dim indexYear As Integer '当前年度所在文件索引号
    ''' <summary>
    ''' Each data query covers this many sheet rows, and the read loops move row forward by the same
    ''' amount.
    ''' </summary>
    Dim iReadRow As Integer = 8 '每次读取8行
    ''' <summary>
    ''' Header rows read, as A1:M15 or A1:Z15, when looking for column captions.
    ''' </summary>
    Dim iReadHeadRow As Integer = 15 '每次读取15行

    ''' <summary>
    ''' Sets up the base form for local spreadsheet files, with only the financial export and the
    ''' Excel database type on offer, then hands mFormInfo to the base. dictSet is created last, and
    ''' it must exist before any connection string is built because they all read
    ''' dictSet('xlsVersion').
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        '开启文件选择功能
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile

        '用户可选择帐务类型的输出项
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Excel}

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.xls;*.xlsx"
        mFormInfo.DataFileCaption = "金蝶EAS_Excel文件 (*.xls;*.xlsx)"

        MyBase.OnP8Start(mFormInfo)

        dictSet = New Generic.Dictionary(Of String, Object)
        ' Starts with the older Excel format; xlsxEngineCheck raises it to '12.0' when an .xlsx
        ' file opens.
        dictSet("xlsVersion") = "8.0"
    End Sub
    ''' <summary>
    ''' 选择帐套搜索
    '''</summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim strFilter As String
        Dim sB As Hashtable = New Hashtable()
        Dim tmpList As New ArrayList
        Dim strSQL As String = ""
        Dim sE As String = ""

        ' Search lists no account sets; sets come from the chosen file through OnLoadTree.
        Return tmpList
    End Function
    ''' <summary>
    ''' 自动搜索
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' A start parameter is accepted only when it names an existing file; that file is then
        ' stored as the account file and shown in cobServer. Any error jumps to L0 and leaves the
        ' result False.
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            If System.IO.File.Exists(StartPara) Then
                mFormInfo.mAcctFile = StartPara
                MyBase.cobServer.Text = StartPara
                OnAutoSearch = True
            End If
        End If
L0:
    End Function
    ''' <summary>查找第一个帐套信息文件
    '''</summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Hands the path to OnLoadDataFile; on an error it shows the message and returns Nothing.
        On Error GoTo L0

        Dim tb As New DataTable
        Return OnLoadDataFile(sFile)

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the one-row account table that the tree shows, and returns Nothing when the file is
    ''' missing or either folder check fails. onExcelNumCheck must run first because it may switch
    ''' dictSet('xlsVersion') to '12.0', which onEasDataCheck uses to open every file;
    ''' onEasDataCheck fills dictVchFile, which is read below for the company name.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tb As DataTable = Nothing
        Dim tR As DataRow

        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If

        'Excel 文件结构校验
        If Not onExcelNumCheck(sFile) Then
            MsgBox(strErrMsg, MsgBoxStyle.Information)
            Exit Function
        End If

        ' Fills the file dictionaries; a False result leaves them holding only what was found
        ' before the stop.
        If Not onEasDataCheck(sFile) Then
            MsgBox(strErrMsg, MsgBoxStyle.Information)
            Exit Function
        End If

        tb = New DataTable
        tb.TableName = "AcctData"
        ' Column order matters: OnLoadTree shows item 5 (DispName), and OnLoadTreeItem and
        ' iniTranPar read items 0, 2 and 6 to 9 by position.
        tb.Columns.Add("ZtBh")
        tb.Columns.Add("ZtName")
        tb.Columns.Add("Database")
        tb.Columns.Add("ServerName")
        tb.Columns.Add("DBType")
        ' Typed as the enum so the value stored from m_DataBaseType keeps its type in the row.
        tb.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        tb.Columns.Add("DispName")
        tb.Columns.Add("Use_Month")
        tb.Columns.Add("Use_Year")
        tb.Columns.Add("NIAN")
        tb.Columns.Add("YUE")
        '公司名称
        If Not dictVchFile.ContainsKey("t_vch" & 1 & "_CompanyName") Then
            ' The key is absent when the first voucher file's A1 is not 公司, so the literal caption
            ' stands in as the name and the reads below always find a value.
            dictVchFile("t_vch" & 1 & "_CompanyName") = "公司"
        End If
        ' Every name field takes the company name; Database becomes mDBName when the node is
        ' selected, and the four zeros make OnLoadYear read years from the files.
        tR = tb.NewRow
        tR("ZtBh") = "001"
        tR("ZtName") = dictVchFile("t_vch" & 1 & "_CompanyName")
        tR("Database") = dictVchFile("t_vch" & 1 & "_CompanyName")
        tR("ServerName") = dictVchFile("t_vch" & 1 & "_CompanyName")
        tR("DBType") = m_DataBaseType
        tR("DispName") = dictVchFile("t_vch" & 1 & "_CompanyName")
        tR("Use_Month") = 0
        tR("Use_Year") = 0
        tR("NIAN") = 0
        tR("YUE") = 0
        tb.Rows.Add(tR)
        OnLoadDataFile = tb
    End Function

    ''' <summary>加载帐套信息中的用户信息表
    '''</summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Finds the first and last voucher years. When either stored year is 0 it builds one UNION
        ' query that names each voucher file in an IN clause, so a single connection reads all of
        ' them. The locals iUse_Year and iCur_Year shadow the fields, which are only read here,
        ' and the result goes to the base as OnLoadYear(first, last).
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0

        Dim strSQL As String = ""
        Dim oRs As Object
        Dim vData As Object
        Dim iUse_Year As Integer
        Dim iCur_Year As Integer
        Dim iRow As Integer
        Dim iRowq As Integer
        Dim iFiles As Int64

        If Me.iUse_Year = 0 Or Me.iCur_Year = 0 Then

            '------获取启用年度-----
            For iFiles = 1 To dictVchFile("TableCount")
                ' m_sConn is rebuilt for each file and ends up on the last one, which then carries
                ' the whole union.
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iFiles) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                oRs = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
                ' Only the first sheet of each file is used, and the quotes the provider puts
                ' around sheet names are removed before the name goes into brackets.
                Dim tableName As String = Replace(oRs.Rows(0).Item("TABLE_NAME").ToString, "'", "")
                oRs = Nothing

                If iFiles = 1 Then
                    ' The connection uses HDR=NO, but the IN clause reopens each file with HDR=YES
                    ' so the date column can be named by its caption 记账日期; isdate leaves out rows
                    ' without a real date.
                    strSQL = "select distinct min(year([记账日期])),max(year([记账日期])) from [" & tableName & "]"
                    strSQL = strSQL & " in '" & dictVchFile("t_vch" & iFiles) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=YES;'"
                    strSQL = strSQL & " where isdate([记账日期])"
                Else
                    ' Later files are joined with UNION, which also drops duplicate rows, so two
                    ' files can give one row or two.
                    strSQL = strSQL + vbCr + " union "
                    strSQL = strSQL & vbCr & "select min(year([记账日期])),max(year([记账日期])) from [" & tableName & "]"
                    strSQL = strSQL & " in '" & dictVchFile("t_vch" & iFiles) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=YES;'"
                    strSQL = strSQL & " where isdate([记账日期])"
                End If
                Application.DoEvents()
            Next
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            oRs = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(oRs) OrElse oRs.Rows.Count = 0 Then
                MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical)
            Else
                ' Only the first result row is read: item 0 is the earliest year and item 1 the
                ' latest, both converted by xFormat.
                iUse_Year = xFormat(oRs.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
                iCur_Year = xFormat(oRs.Rows(0).Item(1), clsComm.iDataFormat.iInteger)
                oRs = Nothing
            End If
        Else
            iUse_Year = Me.iUse_Year
            iCur_Year = Me.iCur_Year
        End If
        ' Passes the found or stored range to the base; an empty result leaves both at 0.
        MyBase.OnLoadYear(iUse_Year, iCur_Year)
        '<----------
        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>加载期间信息
    '''</summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' Collects the distinct month numbers found in all voucher files, using the same
        ' UNION-over-IN query as OnLoadYear, and gives them to the base as an ArrayList. The query
        ' has no year filter, so the months of every year in the files are listed. It runs on
        ' mFormInfo.MyP8Client, whose connection OnLoadTreeItem and OnLoadYear set before this is
        ' called.
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim iFiles As Integer
        Dim strSQL As String = ""
        Dim tableName As String
        Dim tb1, vrows As Object
        Dim i As Integer
        Dim bolIsOpened As Boolean

        Dim b As New ArrayList

        ' CurYear follows the first year chosen in the form.
        CurYear = mFormInfo.iBegYear

        For iFiles = 1 To dictVchFile("TableCount")
            Me.m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iFiles) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            tb1 = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
            tableName = Replace(tb1.Rows(0).Item("TABLE_NAME").ToString, "'", "")
            tb1 = Nothing

            If iFiles = 1 Then
                strSQL = "select distinct(month([记账日期])) from [" & tableName & "]"
                strSQL = strSQL & " in '" & dictVchFile("t_vch" & iFiles) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=YES;'"
                strSQL = strSQL & " where isdate([记账日期])"
            Else
                strSQL = strSQL + vbCr + " union "
                strSQL = strSQL & vbCr & "select distinct(month([记账日期])) from [" & tableName & "]"
                strSQL = strSQL & " in '" & dictVchFile("t_vch" & iFiles) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=YES;'"
                strSQL = strSQL & " where isdate([记账日期])"
            End If

            Application.DoEvents()
        Next

        mFormInfo.MyP8Client.CommandText = strSQL
        tb1 = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tb1) OrElse tb1.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        ' Each row holds one month number; months 1, 2 and 3 give a list of three items.
        For i = 0 To tb1.Rows.Count - 1
            b.Add(tb1.Rows(i).Item(0))
        Next

        MyBase.OnLoadPeriod(b)
        '<----------
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    '''根据选定的帐套加载功能树
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Rebuilds the tree from the chosen file. Both collect styles end in OnLoadDataFile; each
        ' row becomes a node whose Tag is the DataRow, and the first set is then selected. When a
        ' check fails the table is Nothing, so the row loop throws and the error lands in L0,
        ' which shows the message.
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim tb As DataTable = Nothing

        m_sFile = sFile
        mFormInfo.mAcctFile = sFile

        ' A blank path leaves the tree empty and no file is scanned.
        If Trim(sFile) = "" Then Exit Sub

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            '帐套信息导入.20081109
            tb = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            tb = OnLoadDataFile(sFile)
        End If

        For i As Integer = 0 To tb.Rows.Count - 1
            Dim tn As TreeNode = TVItems.Nodes.Add(tb.Rows(i).Item(5))
            ' Tag must hold the DataRow, because OnLoadTreeItem and GetNode check for that type
            ' before they read it.
            tn.Tag = tb.Rows(i)
        Next

        '---------------------------------
        TVItems.ExpandAll()
        '---------------------------------
        OnSelectFristAcct(TVItems)
        Exit Sub

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Runs when a node is picked: it copies the row into the set fields, shows the node text as
    ''' the customer name and builds the connection string, either from the configured server or
    ''' from the form's IP, instance and port boxes, then loads years and periods. A node whose Tag
    ''' is not a DataRow is ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            '选择科目
            vAcct = e.Tag

            sID = vAcct(0)
            mDBName = vAcct(2)

            ' Items by position: 6 Use_Month, 7 Use_Year, 8 NIAN, 9 YUE.
            iUse_Year = vAcct(7)
            iCur_Year = vAcct(8)
            iBegPrd = vAcct(6)
            iEndPrd = vAcct(9)

            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    '遍历节点，取得所选选中要转帐套数据
    Private Function GetNode(ByVal e As Object) As Boolean
        ' Walks depth-first from the TreeView or from a node, both passed as Object; each checked
        ' leaf that carries a DataRow is exported through iniTranPar in tree order, and every
        ' other node is searched below. It returns True only when such a leaf sits directly under
        ' the node passed in, because the results of the recursive calls are not used.
        Dim tn As TreeNode
        For Each tn In e.Nodes
            '强化对非巡检的帐套过滤
            If tn.Checked = True AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next
    End Function

    '帐套信息初始化
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '帐套信息取得
        vAcct = e.Tag

        ' Same row copy as in OnLoadTreeItem, repeated so each exported set brings its own values
        ' and connection before OnTranBatch runs.
        sID = vAcct(0)
        mDBName = vAcct(2)
        iUse_Year = vAcct(7)
        iCur_Year = vAcct(8)
        iBegPrd = vAcct(6)
        iEndPrd = vAcct(9)

        ' The company name is the text after the first '|': '001 | North Branch' gives 'North
        ' Branch', and text without a bar is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If

        ' Set on the shared client before the batch, so export calls that take
        ' mFormInfo.MyP8Client see this set's source.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '执行批量帐务信息导入
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Starting point of an export: it stops when OnCheckInput fails, otherwise it creates the
    ''' progress bar with the step count from clsProStep, runs every checked set through GetNode,
    ''' then calls OnTranBatchOK. pAvi is created before GetNode because the export steps report
    ''' through it.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '账务信息导入.20081109
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mStep.OnGetSetp)

        GetNode(TVItems)
        '账务信息导入.20081109
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Exports one set. Settings are reloaded from the globals so each set uses the current year
    ''' and period range, and the define file is written first with EndPeriod - BegPeriod + 1
    ''' periods (periods 3 to 5 give 3). Then, for each type the user chose, periods, accounts,
    ''' balances and vouchers are exported in that order; a failing step returns False before
    ''' OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        '--------------------------------
        '取出参数设置
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '--------------------------------
        OnMyTranProc = False
        '生成数据文件定义
        pAvi.xSetTipText("正在创建主文件...")
        ' Four-digit year followed by sID as a three-digit number, so sID '7' gives the year
        ' followed by '007'.
        m_Table = Format(CurYear, "0000") & Format(xFormat(sID, iDataFormat.iInteger), "000")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function

        pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '帐务 ;认为此时所有数据已经完成
            Dim bolTemp As Boolean
            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If bolTemp Then
                If Not OnTranPeriod() Then Exit Function
            End If

            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If bolTemp Then
            End If

            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportProject)

            If bolTemp Then
            End If

            ' The account step comes before the balance step because it sets indexYear, which
            ' OnTranGLBal uses to pick its file.
            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If bolTemp Then
                If Not OnTranAccount() Then Exit Function
            End If

            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If bolTemp Then
                If Not OnTranGLBal() Then Exit Function
            End If

            bolTemp = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If bolTemp Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    '导出期间
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        ' Writes twelve monthly periods for CurYear; a False from the export, or a stop by the
        ' user, ends the step with False.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Return False
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '导出项目类型
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        OnTranProjectType = False

        ' Set to 0 before the project-type export; the same field is later passed to the balance
        ' and voucher exports.
        iMaxProjectCount = 0

        '插入金蝶w8辅助核算项目类型.20091030
        strSQL = ""
        '导出项目分组
        '-----<导入所有项目类型
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False) Then Exit Function
        '----->
        If pAvi.xStoped Then Return False
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    '导出项目
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False

        '-----<插入金蝶w8辅助核算项目.20091030
        strSQL = ""
        '导出项目
        '-----<导入所有项目类型
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        '----->
        '----->
        If pAvi.xStoped Then Return False
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '导出科目基本信息
    Private Function OnTranAccount() As Boolean
        ' Reads the account list from the balance file for CurYear in two steps. First it scans
        ' the top 15 sheet rows for captions and records in dictTable the 1-based column of the
        ' code, name, direction and opening-balance fields, plus the first data row. Then it reads
        ' the data in 8-row blocks through ADO, keeps account lines and stores them in rc as
        ' 'rowNcolM' entries for xExport_ToFile2.
        Dim iFiles, iDC As Integer
        Dim i, j, row, col, rowStart, colStart, colEnd, rowEnd, numcol, iReaded As Integer
        Dim sql As String = ""
        Dim colName As String = ""
        Dim rs As Object
        Dim rs1 As Object
        Dim cn As Object = Nothing
        Dim rc As Object = Nothing
        Dim vNames As Object
        Dim rowCount As Long
        Dim dictTable As New Generic.Dictionary(Of String, Object)
        '取表头信息
        iReaded = 0
        '触发函数OnTranAccount
        Dim bolSuccessed As Boolean = False
        Dim max_row As Long = 15

        Try
            '-----------<文件查找封装
            '取科目余额表的年度存于的excel表实际位置
            indexYear = 1
            For iFiles = 1 To dictAcctFile("TableCount")
                If dictAcctFile.ContainsKey("t_bal" & iFiles & "_BegYear") Then
                    If dictAcctFile("t_bal" & iFiles & "_BegYear") = CurYear Then
                        indexYear = iFiles
                        Exit For
                    End If
                End If
            Next
            '取得正确的科目信息

            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictAcctFile("t_bal" & indexYear) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            m_P8Client.ConnectionString = m_sConn

            rs = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
            Dim tableName As String = Replace(rs.Rows(0).Item("TABLE_NAME").ToString, "'", "")

            '解决金蝶EAS科目余额表Excel版本考虑科目表不能与科目余额表同时导出的情况
            sql = "select * from [" & Replace(tableName, "'", "") & "A" & 1 & ":" & "M" & max_row & "]"
            '-->

            m_P8Client.CommandText = sql
            ' xSQL_GetRows returns a two-dimensional array indexed (column, row), so UBound(rs, 2)
            ' + 1 is the number of rows read.
            rs = xSQL_GetRows(m_P8Client)
            rowCount = UBound(rs, 2) + 1

            ' With HDR=NO, array row r is sheet row r + 1 and column c is field F(c + 1), which is
            ' why every position is stored as col + 1.
            For row = 0 To IIf(rowCount < max_row, rowCount, max_row) - 1
                For col = 0 To UBound(rs, 1)
                    colName = Trim(rs(col, row) & "")
                    If colName = "科目代码" Then
                        '开始提取数据的位置
                        dictTable("colAcctNo") = col + 1
                        ' When the cell under the code caption is empty the header spans two lines
                        ' and the data starts one row later: a caption at array row 3 gives
                        ' rowStart 5, or 6 when the next row is blank.
                        If IsDBNull(rs(col, row + 1)) Then
                            dictTable("rowStart") = row + 3
                        Else
                            dictTable("rowStart") = row + 2
                        End If
                    ElseIf colName = "科目名称" Then
                        dictTable("colAcctName") = col + 1
                    ElseIf colName = "方向" Then
                        ' Only the first direction column found is kept.
                        If Not dictTable.ContainsKey("colDC") Then
                            dictTable("colDC") = col + 1
                        End If
                    ElseIf colName = "借方" Then
                        ' A debit column counts as an opening balance only when the cell above
                        ' reads 年初余额 or 期初余额; the Like class [年期] accepts either one.
                        If row >= 1 Then
                            '排除公司科目金蝶财务软件中设有的科目
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBalDebt") = col + 1
                            End If
                        End If
                    ElseIf colName = "贷方" Then
                        If row >= 1 Then
                            ' The merged caption above may sit one column to the left, so the cell
                            ' above and to the left is checked as well.
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBalCredit") = col + 1
                            End If
                        End If
                    ElseIf colName = "金额" Then
                        If row >= 1 Then
                            ' Three-line headers: an amount cell under a debit or credit caption,
                            ' which itself sits under an opening-balance caption, marks that
                            ' side's column; the extra left offsets allow for merged cells.
                            If Trim(rs(col, row - 1) & "") = "借方" Or Trim(rs(col - 1, row - 1) & "") = "借方" Then
                                If Trim(rs(col, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 2) & "") Like "[年期]初余额" Then
                                    dictTable("colBegBalDebt") = col + 1
                                End If
                            Else
                                If Trim(rs(col, row - 1) & "") = "贷方" Or Trim(rs(col - 1, row - 1) & "") = "贷方" Then
                                    If Trim(rs(col, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 2, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 3, row - 2) & "") Like "[年期]初余额" Then
                                        dictTable("colBegBalCredit") = col + 1
                                    End If
                                Else
                                    '无法判别正负
                                End If
                            End If
                        End If
                    ElseIf colName = "本位币" Then
                        ' A single signed opening-balance column (本位币) under an opening-balance
                        ' caption.
                        If row >= 1 Then
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBal") = col + 1
                            End If
                        End If
                    End If
                Next col
            Next row

            '-----------<文件查找封装
            iReadRow = 8
            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictAcctFile("t_bal" & indexYear) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            ' With HDR=NO the count also includes header rows, and the result is used as the last
            ' sheet row the loop reads.
            sql = "select count(*) from [" & Replace(tableName, "'", "") & "]"
            m_P8Client.CommandText = sql
            '<----------
            rs = xSQL_GetRows(m_P8Client)
            rowCount = rs(0, 0)
            cn = CreateObject("ADODB.Connection")
            ' Client-side cursor (3), so RecordCount and AbsolutePosition can be used in the block
            ' loop.
            cn.CursorLocation = 3
            cn.Open(m_sConn)

            rc = New Dictionary(Of String, Object)
            rc("rowCount") = 0
            ' Walks the sheet in blocks of iReadRow rows: with the step at the end plus the loop's
            ' own +1, row runs 5, 13, 21 and so on when rowStart is 5.
            For row = dictTable("rowStart") To rowCount
                sql = "select [F" & dictTable("colAcctNo") & "]"
                sql = sql & vbCr & ",[F" & dictTable("colAcctName") & "]"
                ' Third field: the first character of the code.
                sql = sql & vbCr & ",left(rtrim([F" & dictTable("colAcctNo") & "]),1)"

                If dictTable.ContainsKey("colDC") Then
                    ' Direction sign: 1 for 借 and -1 for 贷; otherwise 1 when the code starts with
                    ' 1 or 4 and -1 for any other start, so a blank direction on code 2202 gives
                    ' -1.
                    sql = sql & ",iif(rtrim([F" & dictTable("colDC") & "])='借', 1,iif(rtrim([F" & dictTable("colDC") & "])='贷',-1,iif(left([F" & dictTable("colAcctNo") & "],1)='1' or left([F" & dictTable("colAcctNo") & "],1)='4' ,1,-1)))"
                ElseIf dictTable.ContainsKey("colBegBalDebt") AndAlso dictTable.ContainsKey("colBegBalCredit") Then
                    ' Without a direction column, a filled debit opening balance gives 1 and a
                    ' filled credit one gives -1, with the same fallback on the code.
                    sql = sql & vbCr & ",iif(rtrim([F" & dictTable("colBegBalDebt") & "])<>'',1,iif(rtrim([F" & dictTable("colBegBalCredit") & "])<>'',-1,iif(left([F" & dictTable("colAcctNo") & "],1)='1' or left([F" & dictTable("colAcctNo") & "],1)='4',1,-1)))"
                Else
                    '最后才写
                    sql = sql & vbCr & ",iif(left([F" & dictTable("colAcctNo") & "],1)='1' or left([F" & dictTable("colAcctNo") & "],1)='4',1,-1)"
                End If

                sql = sql + vbCr + ",0"

                ' The range starts at column A, so field names F1, F2 and so on match the column
                ' numbers from the header scan; the end row is cut at rowCount, so row 29 with
                ' rowCount 30 reads A29:M30.
                sql = sql & vbCr & " from [" & tableName & "A" & row & ":" & "M" & IIf(row + iReadRow - 1 > rowCount, rowCount, row + iReadRow - 1) & "]"
                ' Keeps account lines only: blank or null codes, rows whose code text equals the
                ' name, and repeated caption rows are left out.
                sql = sql & vbCr & " where rtrim([F" & dictTable("colAcctNo") & "])<>''"
                sql = sql & vbCr & " and [F" & dictTable("colAcctName") & "]<>''"
                sql = sql & vbCr & " and cstr([F" & dictTable("colAcctNo") & "])<>[F" & dictTable("colAcctName") & "]"
                sql = sql & vbCr & " and rtrim([F" & dictTable("colAcctNo") & "])<>'科目代码'"
                sql = sql & vbCr & " and not isnull([F" & dictTable("colAcctNo") & "])"
                rs1 = cn.Execute(sql)
                If rs1.RecordCount > 0 Then
                    For j = 1 To rs1.RecordCount
                        rs1.AbsolutePosition = j
                        rc("rowCount") += 1

                        For iDC = 0 To rs1.Fields.Count - 1
                            If iDC = 1 Then
                                '科目名称取最后一级
                                vNames = Split(IIf(IsDBNull(rs1.Fields(iDC).Value), "", rs1.Fields(iDC).Value), "_")
                                If UBound(vNames, 1) > 0 Then
                                    rc("row" & rc("rowCount") & "col" & iDC + 1) = vNames(UBound(vNames, 1))
                                Else
                                    rc("row" & rc("rowCount") & "col" & iDC + 1) = vNames(0)
                                End If
                            Else
                                ' Other fields are stored as read, with nulls turned into empty
                                ' strings; keys use 1-based field numbers, so the code of the
                                ' third kept row is under 'row3col1'.
                                rc("row" & rc("rowCount") & "col" & iDC + 1) = IIf(IsDBNull(rs1.Fields(iDC).Value), "", rs1.Fields(iDC).Value)
                            End If
                        Next iDC

                    Next j
                End If

                pAvi.xSetTipText(Dir(dictAcctFile("t_bal" & indexYear)) & vbCrLf & "正在搜索" & "会计科目" & "..." & rc("rowCount"))
                ' Percentage of data rows handled. With rowStart 5 and rowCount 105, the block at
                ' row 13 returning 8 records gives (8 + 8) / 101 × 100, about 16.
                pAvi.xSetProgressValue((row - dictTable("rowStart") + rs1.RecordCount) / (rowCount - dictTable("rowStart") + 1) * 100)
                iReaded += 1
                If pAvi.xStoped Then Return False

                ' Moves row to the end of the block; Next adds one more, so the next block starts
                ' iReadRow rows later.
                row = row + iReadRow - 1
                Application.DoEvents()
            Next row
        Catch ex As Exception
            ' An exception while reading shows its text and ends the account export with False, as
            ' the voucher export does.
            rs1 = Nothing
            cn = Nothing
            MsgBox(ex.ToString)
            Return bolSuccessed
        Finally
            ' Runs on both paths, so the connection opened above is closed even when the Catch
            ' block returns.
            If cn IsNot Nothing AndAlso cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cn = Nothing
            rs1 = Nothing
        End Try

        ' When no account line was kept, Nothing is passed to the export instead of an empty
        ' dictionary.
        If rc("rowCount") = 0 Then rc = Nothing
        If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, rc, pAvi, False, 0) Then Exit Function
        If pAvi.xStoped Then Return False
        pAvi.xAddStep()

        rc = Nothing

        bolSuccessed = True
        Return bolSuccessed
    End Function
    '导出科目余额表
    Private Function OnTranGLBal() As Boolean
        ' Exports opening balances. When OnIsZZGLBal is True, each period from BegPeriod to
        ' EndPeriod goes through xExport_ToFile with an empty query, with False passed for the
        ' first period and True after it. Otherwise it reads the balance file chosen by indexYear,
        ' using the same caption scan and 8-row blocks as OnTranAccount, and sends the code, the
        ' balance and a 0 for each account to xExport_ToFile2.
        Dim iFiles As Integer
        Dim rowCountServer, rcTmp, iDC As Int64
        Dim sql As String = ""
        Dim colName As String
        Dim rs, Rows As Object
        Dim cn As Object = Nothing
        Dim rowCount As Integer
        Dim rc As Object
        Dim dictTable As Object = New Generic.Dictionary(Of String, Object)
        Dim rsAccount As Object '科目表数据集

        Dim row, col, i, j As Integer
        Dim rs1 As Object

        '触发函数OnTranGLBal
        '------<是否统计上年余额科目.20081209
        Dim bolSuccessed As Boolean = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            '后续期间
            For iFiles = BegPeriod To EndPeriod
                sql = ""

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, iFiles > BegPeriod) Then Return bolSuccessed

                '----------------------
                If pAvi.xStoped Then Return bolSuccessed
                '----------------------

            Next
            pAvi.xAddStep()
        Else
            Dim col_colCount As Integer
            Dim colCount As Integer
            Dim _col As Integer
            Dim strVars As String

            ' indexYear must already hold the value set by OnTranAccount.
            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictBalFile("t_bal" & indexYear) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            m_P8Client.ConnectionString = m_sConn
            rs = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
            Dim tableName As String = Replace(rs.Rows(0).Item("TABLE_NAME").ToString, "'", "")

            '取表头信息
            sql = "select * from [" & Replace(tableName, "'", "") & "A" & 1 & ":" & "M" & iReadHeadRow & "]"
            m_P8Client.CommandText = sql
            '<----------

            rs = xSQL_GetRows(m_P8Client)
            ' colCount here is the number of header rows read, UBound(rs, 2) + 1, at most
            ' iReadHeadRow.
            colCount = UBound(rs, 2) + 1

            For row = 0 To IIf(colCount < iReadHeadRow, colCount, iReadHeadRow) - 1
                For col = 0 To UBound(rs, 1)
                    colName = Trim(rs(col, row) & "")
                    If colName = "科目代码" Then
                        dictTable("colAcctNo") = col + 1
                        If IsDBNull(rs(col, row + 1)) Then
                            dictTable("rowStart") = row + 3
                        Else
                            dictTable("rowStart") = row + 2
                        End If
                    ElseIf colName = "科目名称" Then
                        dictTable("colAcctName") = col + 1
                    ElseIf colName = "借方" Then
                        If row >= 1 Then
                            '排除公司科目金蝶财务软件中设有的科目
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBalDebt") = col + 1
                            End If
                        End If
                    ElseIf colName = "贷方" Then
                        If row >= 1 Then
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBalCredit") = col + 1
                            End If
                        End If
                    ElseIf colName = "金额" Then
                        If row >= 1 Then
                            If Trim(rs(col, row - 1) & "") = "借方" Or Trim(rs(col - 1, row - 1) & "") = "借方" Then
                                If Trim(rs(col, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 2) & "") Like "[年期]初余额" Then
                                    dictTable("colBegBalDebt") = col + 1
                                End If
                            Else
                                If Trim(rs(col, row - 1) & "") = "贷方" Or Trim(rs(col - 1, row - 1) & "") = "贷方" Then
                                    If Trim(rs(col, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 2, row - 2) & "") Like "[年期]初余额" Or Trim(rs(col - 3, row - 2) & "") Like "[年期]初余额" Then
                                        dictTable("colBegBalCredit") = col + 1
                                    End If
                                Else
                                    '无法判别正负
                                End If
                            End If
                        End If
                    ElseIf colName = "本位币" Then
                        If row >= 1 Then
                            If Trim(rs(col, row - 1) & "") Like "[年期]初余额" Or Trim(rs(col - 1, row - 1) & "") Like "[年期]初余额" Then
                                dictTable("colBegBal") = col + 1
                            End If
                        End If
                    End If
                    Application.DoEvents()
                Next col
                Application.DoEvents()
            Next row

            '-----------<文件查找封装
            iReadRow = 8
            Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictBalFile("t_bal" & indexYear) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            sql = "select count(*) from [" & Replace(tableName, "'", "") & "]"
            m_P8Client.CommandText = sql
            '<----------
            rs = xSQL_GetRows(m_P8Client)
            rowCount = rs(0, 0)
            cn = CreateObject("ADODB.Connection")
            cn.CursorLocation = 3
            cn.Open(m_sConn)

            rc = New Dictionary(Of String, Object)
            rc("rowCount") = 0
            For row = dictTable("rowStart") To rowCount
                sql = "select [F" & dictTable("colAcctNo") & "]"
                ' With separate debit and credit opening columns, the debit cell is used when it
                ' is numeric and the credit cell otherwise; without them the single colBegBal
                ' column is read.
                If dictTable.ContainsKey("colBegBalDebt") = True AndAlso dictTable.ContainsKey("colBegBalCredit") = True Then

                    '借贷方式
                    sql = sql & vbCr & ",iif(isnumeric([F" & dictTable("colBegBalDebt") & "]),[F" & dictTable("colBegBalDebt") & "],[F" & dictTable("colBegBalCredit") & "])"
                Else
                    '金额
                    sql = sql & vbCr & ",iif(isnumeric([F" & dictTable("colBegBal") & "]),[F" & dictTable("colBegBal") & "],[F" & dictTable("colBegBal") & "])"
                End If

                sql = sql + vbCr + ",0"

                '期初数和期末数之间是同方向
                sql = sql & vbCr & "from [" & tableName & "A" & row & ":" & "M" & IIf(row + iReadRow - 1 > rowCount, rowCount, row + iReadRow - 1) & "]"

                sql = sql & vbCr & "where rtrim([F" & dictTable("colAcctNo") & "])<>''"
                sql = sql & vbCr & "and [F" & dictTable("colAcctName") & "]<>''"
                sql = sql & vbCr & "and cstr([F" & dictTable("colAcctNo") & "])<>cstr([F" & dictTable("colAcctName") & "])"
                sql = sql & vbCr & "and rtrim([F" & dictTable("colAcctNo") & "])<>'科目代码'"

                sql = sql & vbCr & " and not isnull([F" & dictTable("colAcctNo") & "])"

                rs1 = cn.Execute(sql)
                If rs1.RecordCount > 0 Then
                    For j = 1 To rs1.RecordCount
                        rs1.AbsolutePosition = j
                        rc("rowCount") += 1

                        For i = 0 To rs1.Fields.Count - 1
                            ' The second-to-last field is the balance, index 1 of the three
                            ' fields.
                            If i = rs1.Fields.Count - 2 Then
                                ' Bracketed amounts are negative: '(1,000.00)' loses its commas
                                ' and brackets to become '1000.00' and is then negated to -1000,
                                ' while '1,000.00' just becomes '1000.00'.
                                If Replace(IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value), ",", "") Like "(*)" Then
                                    '有些科目明细是处理成(1,000.00)的方式-----应在EXCEL中取反
                                    rc("row" & rc("rowCount") & "col" & i + 1) = -Replace(Replace(Replace(IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value), ",", ""), "(", ""), ")", "")
                                Else
                                    rc("row" & rc("rowCount") & "col" & i + 1) = Replace(IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value), ",", "")
                                End If
                            Else
                                rc("row" & rc("rowCount") & "col" & i + 1) = IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value)
                            End If
                        Next i
                    Next j
                End If

                ' The number shown counts sheet rows covered so far, not accounts kept.
                pAvi.xSetTipText(Dir(dictBalFile("t_bal" & indexYear)) & vbCrLf & "正在搜索" & "科目余额" & "..." & row - dictTable("rowStart") + rs1.RecordCount)
                pAvi.xSetProgressValue((row - dictTable("rowStart") + rs1.RecordCount) / (rowCount - dictTable("rowStart") + 1) * 100)
                If pAvi.xStoped Then Return bolSuccessed

                row = row + iReadRow - 1
                Application.DoEvents()
            Next

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cn = Nothing
            rs1 = Nothing

            ' Nothing is exported when no account line was kept.
            If rc("rowCount") > 0 Then
                If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, rc, pAvi, False, iMaxProjectCount) Then Return bolSuccessed
            End If

            If pAvi.xStoped Then Return bolSuccessed
            pAvi.xAddStep()

            rs1 = Nothing
            rc = Nothing
        End If

        bolSuccessed = True
        Return bolSuccessed
    End Function

    '获取会计凭证
    Private Function OnTranGLVoucher() As Boolean
        ' Exports vouchers from the voucher files. For each file it maps the captions in A1:Z15 to
        ' columns, reads 8-row blocks through ADO and builds rc with 13 fields per line: a null,
        ' date, month, type, number, 0, account code, summary, debit, credit, 0, 0 and preparer.
        ' Lines without a date continue the voucher above. rc goes to xExport_ToFile2 in batches,
        ' and bolExport keeps its value across blocks, so a voucher split between two blocks stays
        ' together.
        Dim iFiles, rowCountServer As Int64
        Dim sql As String = ""

        Dim rs, Rows As Object
        Dim cn As Object = Nothing
        Dim rowCount As Integer

        Dim rc As Object
        Dim dictTable As Generic.Dictionary(Of String, Object)
        Dim bolExport As Boolean = False
        Dim bolSuccessed As Boolean = False
        Dim rowStart, rowEnd, col, row, drow, i, j, rowNum As Integer
        Dim rsVoucher As Object  '凭证表数据集
        Dim rs1 As Object

        '触发函数OnTranGLVoucher
        Try
            pAvi.xSetTipText("正在搜索会计凭证...")
            pAvi.xSetProgressValue(0)

            For iFiles = 1 To dictVchFile("TableCount")
                If dictVchFile.ContainsKey("t_vch" & iFiles & "_BegYear") Then
                    ' A file is skipped only when it carries a non-blank year entry other than
                    ' CurYear; files without such an entry are all read.
                    If Trim(dictVchFile("t_vch" & iFiles & "_BegYear")) <> "" And Trim(dictVchFile("t_vch" & iFiles & "_BegYear")) <> CurYear Then
                        GoTo nextLoop
                    End If
                End If

                Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iFiles) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                m_P8Client.ConnectionString = m_sConn
                rs = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
                Dim tableName As String = Replace(rs.Rows(0).Item("TABLE_NAME").ToString, "'", "")

                '取表头信息
                sql = "select * from [" & tableName & "A" & 1 & ":" & "Z" & iReadHeadRow & "]"
                '<----------
                m_P8Client.CommandText = sql
                rs = CommLib.DBExpand.xSQL_GetRows(m_P8Client)
                ' Number of header rows read, at most iReadHeadRow.
                rowCount = UBound(rs, 2) + 1

                '-------<取表头信息
                dictTable = Nothing
                ' A new map for each file, because files can place their columns differently.
                dictTable = New Generic.Dictionary(Of String, Object)
                For row = 0 To IIf(rowCount < iReadHeadRow, rowCount, iReadHeadRow) - 1
                    For col = 0 To UBound(rs, 1)
                        Dim colName As String = Trim(rs(col, row) & "")
                        If colName = "公司" Then
                            dictTable("colCompanyName") = col + 1
                        ElseIf colName = "科目编码" OrElse colName = "科目代码" Then
                            dictTable("colAcctNo") = col + 1
                            ' Data starts on the sheet row after the caption: a caption at array
                            ' row 2 (sheet row 3) gives rowStart 4.
                            dictTable("rowStart") = row + 2
                        ElseIf colName = "科目名称" Then
                            dictTable("colAcctName") = col + 1
                        ElseIf colName = "记账日期" Then
                            dictTable("colDate") = col + 1
                        ElseIf colName = "凭证类型" Then
                            dictTable("colVchType") = col + 1
                        ElseIf colName = "凭证号" Then
                            dictTable("colVchNum") = col + 1
                        ElseIf colName = "摘要" Then
                            dictTable("colBZ") = col + 1
                        ElseIf colName = "借方" Then
                            dictTable("colAmtDebt") = col + 1
                        ElseIf colName = "贷方" Then
                            dictTable("colAmtCredit") = col + 1
                        ElseIf colName = "报告币借方" Then
                            dictTable("colRPTAmtDebt") = col + 1
                        ElseIf colName = "报告币贷方" Then
                            dictTable("colRPTAmtCredit") = col + 1
                        ElseIf colName = "制单" Then
                            dictTable("colInputer") = col + 1
                        End If
                    Next col
                Next row

                Me.m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iFiles) & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                sql = "select count(*) from [" & tableName & "]"
                m_P8Client.CommandText = sql

                '<----------
                rs = xSQL_GetRows(m_P8Client)
                rowCount = rs(0, 0)

                cn = CreateObject("ADODB.Connection")
                cn.CursorLocation = 3

                cn.Open(m_sConn)

                rc = New Dictionary(Of String, Object)
                rc("rowCount") = 0

                '-------->会计凭证数据
                For row = dictTable("rowStart") To rowCount
                    ' Field 0 is a null placeholder, so the date is field 1, the month field 2,
                    ' and so on.
                    sql = "SELECT null"

                    '凭证日期
                    If dictTable("colDate") <> 0 Then
                        sql = sql + ",[F" & dictTable("colDate") & "]"
                        sql = sql + ",month([F" & dictTable("colDate") & "])"
                    Else
                        sql = sql + ",'" & CurYear & "'+str([F" & dictTable("colMonth") & "])+str([F" & dictTable("colDay") & "]) "
                        sql = sql + ",str([F" & dictTable("colMonth") & "])"
                    End If

                    '凭证类型
                    sql = sql + ",[F" & dictTable("colVchType") & "]"

                    '凭证号
                    sql = sql + ",[F" & dictTable("colVchNum") & "]"

                    '凭证分录号
                    sql = sql + ",0"

                    '科目代码
                    sql = sql + ",[F" & dictTable("colAcctNo") & "]"
                    sql = sql + ",[F" & dictTable("colBZ") & "]"    '摘要

                    '金额
                    If dictTable.ContainsKey("colAmtDebt") Then
                        sql = sql + ",[F" & dictTable("colAmtDebt") & "]"
                        sql = sql + ",[F" & dictTable("colAmtCredit") & "]"
                    Else
                        sql = sql + ",[F" & dictTable("colRPTAmtDebt") & "]"
                        sql = sql + ",[F" & dictTable("colRPTAmtCredit") & "]"
                    End If

                    '分析分录号
                    sql = sql + ",0"
                    sql = sql + ",0"

                    sql = sql + ",[F" & dictTable("colInputer") & "]" + vbCr

                    ' Columns run to Z here because voucher sheets are wider than the balance
                    ' sheets read up to M.
                    sql = sql & " from [" & tableName & "A" & row & ":" & "Z" & IIf(row + iReadRow - 1 > rowCount, rowCount, row + iReadRow - 1) & "]" & vbCr

                    sql = sql & " where 1=1 "

                    ' Keeps only lines whose account code starts with a digit.
                    sql = sql & vbCr & " and isnumeric(left([F" & dictTable("colAcctNo") & "],1))"

                    rs1 = cn.Execute(sql)
                    If rs1.RecordCount > 0 Then
                        For j = 1 To rs1.RecordCount
                            rs1.AbsolutePosition = j

                            ' A blank date marks a continuation line of the voucher above; such a
                            ' line is kept only when that voucher was kept, as recorded in
                            ' bolExport.
                            If Trim(IIf(IsDBNull(rs1.Fields(1).Value), "", rs1.Fields(1).Value)) = "" Then

                                If bolExport Then

                                    rc("rowCount") = rc("rowCount") + 1

                                    For i = 0 To rs1.Fields.Count - 1
                                        Select Case i
                                            ' Date, month, type, number and preparer (fields 1 to
                                            ' 4 and 12) are copied from the previous stored row
                                            ' when blank, so row 8 with no date takes row 7's
                                            ' date, month, type and number.
                                            Case 1, 2, 3, 4, 12
                                                If Trim(IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value)) = "" Then
                                                    rc("row" & rc("rowCount") & "col" & i + 1) = rc("row" & (rc("rowCount") - 1) & "col" & i + 1)
                                                Else
                                                    rc("row" & rc("rowCount") & "col" & i + 1) = IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value)
                                                End If
                                            Case Else
                                                rc("row" & rc("rowCount") & "col" & i + 1) = IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value)
                                        End Select
                                    Next i
                                End If
                            Else
                                '解决每行有借贷方，每个凭证分录大于5000的情况
                                If rc("rowCount") >= 5000 Then
                                    '' 提交会计凭证数据
                                    If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, rc, pAvi, True, iMaxProjectCount) Then Return bolSuccessed
                                    ' rc restarts at 0 after a flush. A flush happens only before
                                    ' a dated line, so continuation lines, which copy from the row
                                    ' before, never begin a batch, and a batch can grow past 5000
                                    ' lines.
                                    rc = Nothing
                                    rc = New Dictionary(Of String, Object)
                                    rc("rowCount") = 0
                                End If
                                '只取选定年度及期间范围内的凭证
                                If Year(IIf(IsDBNull(rs1.Fields(1).Value), "", rs1.Fields(1).Value)) = CurYear And IIf(IsDBNull(rs1.Fields(2).Value), "", rs1.Fields(2).Value) >= BegPeriod And IIf(IsDBNull(rs1.Fields(2).Value), "", rs1.Fields(2).Value) <= EndPeriod Then
                                    ' The line is kept only when the date's year is CurYear and
                                    ' its month lies between BegPeriod and EndPeriod; with periods
                                    ' 3 to 5, a voucher dated in month 6 is dropped along with its
                                    ' undated lines.
                                    rc("rowCount") = rc("rowCount") + 1

                                    For i = 0 To rs1.Fields.Count - 1
                                        rc("row" & rc("rowCount") & "col" & i + 1) = IIf(IsDBNull(rs1.Fields(i).Value), "", rs1.Fields(i).Value)
                                    Next
                                    ' Remembered for the undated lines that follow, including
                                    ' those in the next block.
                                    bolExport = True
                                Else
                                    bolExport = False
                                End If
                            End If
                        Next j
                    End If

                    pAvi.xSetTipText(Dir(dictVchFile("t_vch" & iFiles)) & vbCrLf & "正在搜索" & "会计凭证" & "..." & row - dictTable("rowStart") + rs1.RecordCount)
                    pAvi.xSetProgressValue((row - dictTable("rowStart") + rs1.RecordCount) / (rowCount - dictTable("rowStart") + 1) * 100)
                    If pAvi.xStoped Then Return bolSuccessed

                    ' Same block step as in the account read.
                    row = row + iReadRow - 1
                Next

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                cn = Nothing
                rs1 = Nothing

                ' Lines left after the last flush are written once per file.
                If rc("rowCount") > 0 Then
                    '' 提交会计凭证数据
                    If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, rc, pAvi, True, iMaxProjectCount) Then Return bolSuccessed
                End If

                If pAvi.xStoped Then Return bolSuccessed

                rc = Nothing
                Application.DoEvents()
nextLoop:
            Next iFiles

            ' The progress step advances once, after all files.
            pAvi.xAddStep()

            bolSuccessed = True
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            rs = Nothing
            rc = Nothing
        End Try

        Return bolSuccessed
    End Function

    ''' <summary>
    ''' True when the export types the user chose include this one, compared by its numeric value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    ''' <summary>
    ''' Sorts every file matched by *.xls in the chosen file's folder by the first two rows of its
    ''' first sheet: an account-list marker, a balance header (科目代码 then 科目名称 in A1:B1), or a
    ''' voucher header recognised by VchCol_Check. Balance and voucher paths go into the
    ''' dictionaries, and True comes back only when at least one of each was found. A second balance
    ''' file, a sheet name containing # or ., or an error gives False.
    ''' </summary>
    Private Function onEasDataCheck(ByVal strFile As String) As Boolean

        On Error GoTo L0
        dictAcctFile = New Generic.Dictionary(Of String, Object)
        dictBalFile = New Generic.Dictionary(Of String, Object)
        dictVchFile = New Generic.Dictionary(Of String, Object)
        dictAcctFile("TableCount") = 0
        dictBalFile("TableCount") = 0
        dictVchFile("TableCount") = 0
        Dim iFiles, rowCountServer, rcTmp, iDC As Long
        Dim rs1 As Object
        Dim rowStart, col, row, rowCount1, colCount, rowCount2, colCount2 As Long
        Dim tb As DataTable
        Const max_row As Long = 2

        ' Folder part including the trailing backslash, so 'C:\data\a.xls' gives 'C:\data\'.
        Dim filePath As String = Mid(strFile, 1, InStrRev(strFile, "\"))        '从目前Excel 文件中取得所在目录路径
        Dim fileRaw As String = Dir(filePath & "*.xls", FileAttribute.Normal)     '获取所在目录下所有 *.xls 文件名

        Do While fileRaw <> ""
            Me.m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & filePath & fileRaw & "", , , , , , , , "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            ' A new client for each file, so after the scan m_P8Client points at the last file and
            ' later methods reuse it.
            m_P8Client = New P8Client(DBExpand.eDataBaseType.eDB_Excel)
            m_P8Client.ConnectionString = m_sConn
            tb = CommLib.DBExpand.xSQL_GetTables(m_P8Client)
            rowCountServer = tb.Rows.Count

            Dim bolHasDataFile As Boolean = False
            For iFiles = 0 To rowCountServer - 1
                ' Only the first sheet of each file is examined.
                If iFiles > 0 Then Exit For

                Dim tableName As String = (tb.Rows(0).Item("TABLE_NAME").ToString)
                ' The two InStr positions are joined with Or, so the result is non-zero when
                ' either character appears.
                If (InStr(1, tableName, "#") Or InStr(1, tableName, ".")) <> 0 Then
                    MsgBox("Excel的sheet名不是标准格式")
                    Exit Function
                End If

                tableName = Replace(tableName, "'", "")
                ' Two rows of 26 columns are enough, since the tests read A1, B1, A2 and B2 and
                ' the first ten captions.
                m_P8Client.CommandText = "select  * from [" & tableName & "A1:Z2]"
                rs1 = CommLib.DBExpand.xSQL_GetRows(m_P8Client)

                '-----------<文件查找封装
                row = 0
                ' The tests read fixed cells, not i or row, so every pass gives the same answer; a
                ' match sets bolHasDataFile and leaves both loops.
                Do
                    '-----------<文件查找封装
                    For i As Long = 0 To UBound(rs1, 1)
                        '判断EAS数据表的开始数据所在位置
                        If Trim(rs1(0, 0) & "") = "EAS" And Trim(rs1(0, 1) & "") = "accountview" And Trim(rs1(1, 1) & "") = "会计科目" Then
                            '取到了会计科目，暂停所有循环
                            strAcctFile = filePath & fileRaw
                            bolHasDataFile = True
                        End If

                        '取到科目代码，名称所在的行的位置
                        If Trim(rs1(0, 0) & "") = "科目代码" And Trim(rs1(1, 0) & "") = "科目名称" Then
                            ' A second balance file ends the scan with a message.
                            If dictBalFile("TableCount") > 0 Then
                                strErrMsg = "EAS导出Excel，同一文件夹下只能有一个余额表"
                                Return False
                            Else
                                dictBalFile("TableCount") = dictBalFile("TableCount") + 1
                                dictBalFile("t_bal" & dictBalFile("TableCount")) = filePath & fileRaw
                                bolHasDataFile = True
                                If strBalFile = "" Then
                                    strBalFile = filePath & fileRaw
                                    bolHasDataFile = True
                                End If
                                ' Without an account-list file, the account list is read from the
                                ' balance file.
                                If strAcctFile = "" Then
                                    strAcctFile = strBalFile
                                End If
                            End If
                        End If

                        If VchCol_Check(rs1) = True Then
                            dictVchFile("TableCount") = dictVchFile("TableCount") + 1
                            dictVchFile("t_vch" & dictVchFile("TableCount")) = filePath & fileRaw
                            If Trim(rs1(0, 0) & "") = "公司" Then
                                ' The company name is read from A2, under the 公司 caption.
                                dictVchFile("t_vch" & dictVchFile("TableCount") & "_CompanyName") = Trim(rs1(0, 1))
                            End If
                            bolHasDataFile = True
                        End If

                        If bolHasDataFile Then Exit For
                    Next i
                    If bolHasDataFile Then Exit Do
                    row = row + 1
                    '-----------<文件查找封装
                Loop While row <= max_row - 1
            Next

            fileRaw = Dir()     '查找下一个 *.xls 的文件名
        Loop
        ' dictAcctFile becomes the same object as dictBalFile, so OnTranAccount reads from the
        ' balance files.
        dictAcctFile = dictBalFile

        ' A balance file and a voucher file are both required.
        If dictBalFile("TableCount") > 0 And dictVchFile("TableCount") > 0 Then
            Return True
        Else
            onEasDataCheck = False
            strErrMsg = "无可用帐套信息，或账套信息不完整"
        End If

        Exit Function
' Errors show the message and return False.
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Counts the files matched by *.xls in the folder and tests each name containing .xlsx with
    ''' xlsxEngineCheck along the way; at least two files are needed. The first .xlsx that cannot be
    ''' opened ends the check at once with False.
    ''' </summary>
    Private Function onExcelNumCheck(ByVal strFile As String) As Boolean

        On Error GoTo L0
        onExcelNumCheck = False

        Dim filePath As String = Mid(strFile, 1, InStrRev(strFile, "\"))        '从目前Excel 文件中取得所在目录路径
        Dim fileRaw As String = Dir(filePath & "*.xls", FileAttribute.Normal)     '获取所在目录下所有 *.xls 文件名
        Dim tmpVar As Long = 0
        Do While fileRaw <> ""
            If InStr(1, LCase(fileRaw), ".xlsx") > 0 Then
                If Not xlsxEngineCheck(filePath & fileRaw) Then
                    Exit Function
                End If
            End If
            tmpVar = tmpVar + 1
            fileRaw = Dir()
        Loop

        ' Fewer than two files, such as the chosen file on its own, fail with a message unless an
        ' earlier one is already waiting.
        If tmpVar >= 2 Then
            Return True
        Else
            If strErrMsg = "" Then
                strErrMsg = "金蝶EAS导出的Excel文件，应为2个以上"
            End If
            Exit Function
        End If

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Tries to open and close the file through ADO with 'Excel 12.0' properties. On success it
    ''' sets dictSet('xlsVersion') to '12.0' for every later connection. On failure it resets it to
    ''' '8.0', names the file in strErrMsg when no message is waiting, and returns False.
    ''' </summary>
    Private Function xlsxEngineCheck(ByVal strFileName As String) As Boolean
        On Error GoTo L0
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & strFileName & "", , , , , , , , "Extended Properties='Excel 12.0;HDR=NO;IMEX=1'")
        cn.CursorLocation = 3
        cn.Open()
        cn.Close()

        xlsxEngineCheck = True
        dictSet("xlsVersion") = "12.0"
        Exit Function
L0:
        xlsxEngineCheck = False
        dictSet("xlsVersion") = "8.0"
        If strErrMsg = "" Then
            strErrMsg = "本机无法打开文件：" & strFileName
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Looks at the first ten cells of row 0 and counts those holding one of the listed voucher
    ''' captions; six or more matches mean a voucher sheet. 公司, 记账日期, 凭证类型, 凭证号, 摘要 and 科目编码 give 6
    ''' and True, while five matches give False. An error, such as an index past the end of the
    ''' array, returns False.
    ''' </summary>
    Private Function VchCol_Check(ByVal vRow As Object) As Boolean
        ' 检查是否有关键数据列（凭证表中）
        On Error GoTo L0
        Dim i As Integer
        Dim iSpecialColNumber As Integer = 0
        Dim Result As Boolean = False
        Dim j As Integer = 0
        For j = 0 To 9
            Select Case Trim(vRow(j, 0) & "")
                Case "公司", "记账日期"
                    ' 有就有吧，暂不做处理
                    '有些凭证公司字段不存在的，只要有期间就行
                Case "期间", "凭证类型"
                Case "凭证号", "状态"
                Case "制单", "审核"
                Case "摘要"
                Case "科目编码", "科目名称"
                    '这里是核心--解决凭证表和余额表必须要是一个表里面的东西的
                Case Else
                    ' Captions not in the list are not counted.
                    Continue For
            End Select

            iSpecialColNumber = iSpecialColNumber + 1
        Next

        If iSpecialColNumber > 5 Then
            '只要关键字段足够多，说明不是科目表，只要不是科目表，就继续
            Result = True
        End If
        Return Result

L0:
        Return False
    End Function

End Class
