' A Windows form that reads company, account, balance and voucher data from a JDE ledger database
' on SQL Server or DB2 and writes it out through the shared export classes. OnLoadTree lists
' candidate databases through OnLoadDB. For each database it sets mDBName and calls OnLoadAcct, so
' the tree holds database nodes with company rows from F0010 as children. Selecting a company
' (OnLoadTreeItem) builds the connection and loads years and periods. OnTranProc walks the checked
' company leaves through GetNode and iniTranPar, which set ZTID, vAcct, mDBName and m_sConn before
' calling OnTranBatch. OnMyTranProc runs the file steps in a fixed order, each reading those
' shared fields.
Imports p8Form
Imports CommLib
Public Class frmJDESQL
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' The selected company row built by OnLoadAcct. Column 0 is the company code (ZtBh) used in
    ''' the WHERE clauses, and its Database column feeds mDBName.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These start from the module-wide year and period values when the form is built, and
    ''' OnMyTranProc copies them again before each export, so the SQL uses the latest selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Chooses the SQL dialect ('+' and convert versus '||', substr and to_date) and the table-name
    ''' form in fn_TBName. OnLoadTree refreshes it from mFormInfo.eDataBaseType.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the account, balance and voucher exports; OnTranProjectType resets it to 1.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 1
    ''' <summary>
    ''' Database or schema currently in use. It is part of every connection string and, on DB2, the
    ''' prefix of every table name, so it must be set before any SQL is built.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the company being exported. It is built in OnLoadTreeItem and
    ''' iniTranPar, and OnLoadYear reuses it.
    ''' </summary>
    Dim m_sConn As String
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Company code of the current company. It is taken from column 0 of vAcct and filters the year
    ''' query and the balance query by period.
    ''' </summary>
    Dim ZTID As String
    ''' <summary>
    ''' Calls the base with Nothing first, then fills mFormInfo and calls the base again. The form
    ''' allows only database collection, only the finance export, and only SQL Server or DB2, with
    ''' SQL Server as the default.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_DB2}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' No search is offered; the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim lst As New ArrayList
        Return lst
    End Function
    ''' <summary>
    ''' Automatic search is not supported and returns False on every path, including the error path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Return False
Err:
    End Function
    ''' <summary>
    ''' Returns the companies in database mDBName as a table named AcctData, with one row per F0010
    ''' record whose code is not blank. On an empty result or any error it shows a message and
    ''' returns an empty table with no columns.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim R As New DataTable
        ' RtnDB keeps the first empty table because R is replaced by the query result below, so
        ' the error path still returns an empty table.
        Dim RtnDB As DataTable = R
        Dim sConn As String
        ' With bolConWithServer set, the connection uses the server name from cobServer with no
        ' instance or port. Otherwise it uses IP, instance and port. The same choice recurs in
        ' OnLoadDB, OnLoadTreeItem and iniTranPar.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                        mFormInfo.eDataBaseType, _
                        mDBName, _
                        cobServer.Text, , , _
                        txtUID.Text, _
                        txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                       mFormInfo.eDataBaseType, _
                       mDBName, _
                       txtIP.Text, _
                       txtInstance.Text, _
                       txtPort.Text, _
                       txtUID.Text, _
                       txtPWD.Text)
        End If
        Dim sSQL As String
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = " select CCCO,CCCO + '|'+ CCNAME,CCNAME"
            ' Turns the JDE date CCDFYJ into yyyy-mm-dd. The integer part of CCDFYJ/1000 plus 1900
            ' gives the year, and CCDFYJ%1000 is the day of the year. For 123045 that is 2023, and
            ' 20230101 plus 44 days gives 2023-02-14.
            sSQL &= " ,convert(varchar(10),convert(datetime,convert(varchar(4),1900+floor(CCDFYJ/1000)) +'0101')+CCDFYJ%1000-1,23)"
        Else
            sSQL = " select CCCO,CCCO || '|' || CCNAME,CCNAME"
            sSQL &= " ,to_date(to_char(to_number(substr(to_char(CCDFYJ / 1000),1,4)) + 1900) || '-01-01','yyyy-mm-dd') + mod(CCDFYJ,1000) -1 "
        End If
        ' fn_TBName depends on mDBName, which OnLoadTree sets just before calling this method.
        sSQL &= " from " & fn_TBName("F0010")
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        R = mFormInfo.MyP8Client.GetDataTable
        Dim Dt As New DataTable
        Dt.TableName = "AcctData"
        Dt.Columns.Add("ZtBh")
        Dt.Columns.Add("ZtName")
        Dt.Columns.Add("Database")
        Dt.Columns.Add("ServerName")
        Dt.Columns.Add("DBType")
        Dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        Dt.Columns.Add("DispName")

        ' A missing or empty company table is reported and the empty table is returned, so
        ' OnLoadTree skips this database.
        If IsNothing(R) OrElse R.Rows.Count = 0 Then
            ModPub.MsgBox("JDE财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return RtnDB
        End If
        For i As Integer = 0 To R.Rows.Count - 1
            '去掉没有版本号的账套
            If clsComm.xFormat(R.Rows(i)(0)) <> "" Then
                Dim drData As DataRow = Dt.NewRow
                drData("ZtBh") = clsComm.xFormat(R.Rows(i)(0))
                drData("ZtName") = clsComm.xFormat(R.Rows(i)(2))
                ' Each row carries its own database, server and type, so iniTranPar can later
                ' rebuild the connection for this company alone.
                drData("Database") = mDBName
                drData("ServerName") = cobServer.Text
                drData("DBType") = m_DataBaseType
                ' DispName is "code|name", for example "00001|Head Office". It becomes the tree
                ' text, and iniTranPar splits the name back out of it.
                drData("DispName") = clsComm.xFormat(R.Rows(i)(1))
                Dt.Rows.Add(drData)
            End If
        Next
        Return Dt
Err:
        ' Any runtime error in this method jumps here, and the caller gets the empty table instead
        ' of an exception.
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return RtnDB
    End Function
    ''' <summary>
    ''' Connects to the master database and asks DBExpand.xSQL_FindDB, with table name F0901, for a
    ''' list whose first element OnLoadTree reads as a table of database names. It returns an empty
    ''' list after a message when nothing is found or on error.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err
        Dim A As New ArrayList
        Dim RtnDB As ArrayList = A
        ' A blank server name falls back to "." (the local default instance) only for SQL Server.
        ' DB2 requires a name and stops here with an empty list.
        If cobServer.Text = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                cobServer.Text = "."
            Else
                ModPub.MsgBox("未输入服务器名！", MsgBoxStyle.Information)
                Return RtnDB
            End If
        End If
        Dim sConn As String
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                        mFormInfo.eDataBaseType, _
                        "master", _
                        cobServer.Text, , , _
                        txtUID.Text, _
                        txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                      mFormInfo.eDataBaseType, _
                       "master", _
                       txtIP.Text, _
                       txtInstance.Text, _
                       txtPort.Text, _
                       txtUID.Text, _
                       txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        ' The found list replaces A, but RtnDB still points at the first empty list for the error
        ' path.
        A = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "F0901")
        If A.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return A
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return RtnDB
    End Function
    ''' <summary>
    ''' Reads the distinct fiscal years in F0902 for company ZTID on ledger AA and passes the first
    ''' and last ones to the base as the year range. It uses m_sConn, so OnLoadTreeItem must build
    ''' that connection first.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim sSQL As String = ""
        ' '2000' is added to the two-digit GBFY, so the results match CurYear Mod 1000 used in the
        ' later filters: fiscal year 23 pairs with 2023.
        sSQL = "select distinct '2000'+GBFY from   "
        sSQL &= " " & fn_TBName("F0902")
        sSQL &= " where GBCO='" & Replace(ZTID, "'", "''") & "'and gblt='AA'"
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim R As DataTable = mFormInfo.MyP8Client.GetDataTable
        Dim hi As Integer
        Dim lo As Integer
        ' With no rows, lo and hi stay 0 and the base receives the range 0 to 0 after the message.
        If IsNothing(R) OrElse R.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' Rows are ordered by the year, so the first row is the earliest year and the last row
            ' is the latest.
            lo = R.Rows(0)(0)
            hi = R.Rows(R.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(lo, hi)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Always offers periods 1 through 14, whatever arrPeriod holds. It writes the module-wide
    ''' iBegPeriod and iEndPeriod and sets CurYear to the form's starting year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)
        Dim dt As DataTable = Nothing
        Dim ArrP As New ArrayList
        CurYear = Me.mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 14
        For i As Integer = iBegPeriod To iEndPeriod
            ArrP.Add(i)
        Next
        MyBase.OnLoadPeriod(ArrP)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Rebuilds the tree from scratch. There is one top node per database from OnLoadDB, and under
    ''' it one child per company, tagged with that company's AcctData row. It then selects the first
    ''' company.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        ' Refreshed first so the dialect and table prefix used by OnLoadAcct match the database
        ' type chosen on the form.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim Drs As ArrayList = OnLoadDB()
        If Drs.Count = 0 Then Exit Sub
        ' Only the first element of the list is read, and its column 0 holds the database name.
        Dim D As DataTable = Drs(0)
        For i As Integer = 0 To D.Rows.Count - 1
            Dim ACCTNODE As TreeNode
            ACCTNODE = TVItems.Nodes.Add(D.Rows(i)(0))
            ACCTNODE.Tag = D.Rows(i)(0)
            ' mDBName is set before OnLoadAcct because that call builds its connection string and
            ' table names from it. OnLoadTreeItem and iniTranPar set it again from the selected
            ' row's Database column before building their connection strings.
            mDBName = D.Rows(i)(0)
            Dim Dt As DataTable = OnLoadAcct()
            If IsNothing(Dt) OrElse Dt.Rows.Count = 0 Then Continue For
            Dt.TableName = "AcctData"
            For j As Integer = 0 To Dt.Rows.Count - 1
                Dim DbNode As TreeNode
                ' Column 5 is DispName, the "code|name" text. Using the DataRow as the tag is what
                ' lets OnLoadTreeItem and GetNode tell company nodes from database nodes.
                DbNode = ACCTNODE.Nodes.Add(Dt.Rows(j)(5))
                DbNode.Tag = Dt.Rows(j)
            Next j
            ACCTNODE.Expand()
        Next i
        ' Runs only after every database has been added, so the first company in the finished tree
        ' is selected.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    '选中帐套
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim vClass As String = ""
        ' Only company nodes carry a DataRow tag, so clicks on database nodes do nothing.
        If (e.Tag.GetType() Is GetType(DataRow)) Then
            vAcct = e.Tag
            ' Sets ZTID, mDBName and the connection before OnLoadYear, which reads ZTID and
            ' m_sConn to query the year list.
            ZTID = vAcct(0)
            mDBName = vAcct("Database")
            Me.txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                         mFormInfo.eDataBaseType, _
                                         mDBName, _
                                         cobServer.Text, , , _
                                         txtUID.Text, _
                                         txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                            mFormInfo.eDataBaseType, _
                            mDBName, _
                            txtIP.Text, _
                            txtInstance.Text, _
                            txtPort.Text, _
                            txtUID.Text, _
                            txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Year and period lists are reloaded for each selected company; OnLoadYear queries the
            ' years, and OnLoadPeriod always offers periods 1 to 14.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Recursively visits every node under e and calls iniTranPar once for each checked leaf tagged
    ''' with a company row, so companies export one after another in tree order. Unchecked or
    ''' non-leaf nodes are searched deeper. The value from the recursive calls is not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each t As TreeNode In e.Nodes
            If t.Checked AndAlso t.Nodes.Count = 0 AndAlso (t.Tag.GetType() Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(t)
            Else
                GetNode(t)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads the shared fields from a company node (row, code, database, company name) and points
    ''' the client at that company's database before starting the batch. Later steps read these
    ''' fields, so they must be set before OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ZTID = vAcct(0)
        mDBName = vAcct("Database")
        ' Takes the text after the first bar as the company name, so "00001|Head Office" gives
        ' "Head Office". Text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                     mFormInfo.eDataBaseType, _
                                     mDBName, _
                                     cobServer.Text, , , _
                                     txtUID.Text, _
                                     txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                        mFormInfo.eDataBaseType, _
                        mDBName, _
                        txtIP.Text, _
                        txtInstance.Text, _
                        txtPort.Text, _
                        txtUID.Text, _
                        txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops at once if OnCheckInput fails. Otherwise it creates the two-bar progress window, sizes
    ''' its steps from clsProStep, exports every checked company, and then reports completion
    ''' through OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not Me.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()

    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        ' Copies the current selection into the form fields, writes the define file, and then runs
        ' each chosen export in order. It returns True only when every chosen step succeeds. Any
        ' failed step returns False and skips OnExportOK.
        Dim bolTran As Boolean = False
        '定义主文件
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolTran = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12. A False
        ' result aborts before any data file is written.
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, _
                                           sExportPath, _
                                           mFormInfo.eDataBaseType, _
                                           iExportInfo, _
                                           EndPeriod - BegPeriod + 1, _
                                           CurYear, _
                                           BegPeriod, EndPeriod, _
                                           ".", _
                                           0, 0, "")) Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Steps whose file type is not selected are skipped through CheckExportFile. A chosen step
        ' that returns False ends the whole export.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期间文件

            ' iMaxProjectCount is set in OnTranProjectType and also starts at 1. Account, balance
            ' and voucher export pass it on, so when JC_BU is not selected they receive 1.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '科目段分文件

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '账套信息

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '会计科目

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '总帐期初期末余额表

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证主数据
        End If
        mExportClass.OnExportOK()
        bolTran = True
        Return bolTran
    End Function
    '1带期间文件
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bolOK As Boolean = False
        ' Always writes a 12-month period file for CurYear, whatever the selected period range is.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth,
                     12, _
                    0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        ' Each step checks for a user stop before adding its progress step. A stop makes the step
        ' return False, which ends OnMyTranProc.
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '分析维度
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        ' Only one analysis dimension, business unit, is exported, so the count is reset to 1.
        iMaxProjectCount = 1
        Dim bolOK As Boolean = False
        ' The select uses no table. The other dialect gets a FROM clause so that the statement can
        ' run there.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select 'BU','Bussiness Unit'"
        Else
            sSQL = "select 'BU','Bussiness Unit' from dual"
        End If

        If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                            mFormInfo.MyP8Client, sSQL, pAvi, False, _
                                            1)) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    '帐套信息
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bolOK As Boolean = False
        ' Writes one row per distinct business unit of the company in F0006: type 'BU', trimmed
        ' code, MCDC, an empty text and two 1s, ordered by type and code.
        sSQL = "select distinct 'BU'"
        sSQL &= ",rtrim(MCMCU)"
        sSQL &= ",MCDC"
        sSQL &= ",N'',1,1"
        sSQL &= " from " & fn_TBName("F0006")
        sSQL &= " where MCCO='" & Replace(vAcct(0).ToString, "'", "''") & "' "
        sSQL &= " order by 1,2"
        If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                            mFormInfo.MyP8Client, sSQL, pAvi, False, _
                                            1)) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '科目表
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bolOK As Boolean = False
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            ' The account code is GMOBJ alone, or GMOBJ.GMSUB when a subsidiary exists, so '1001'
            ' with sub '01' becomes '1001.01'. The third column is the object's first character.
            sSQL = "select  distinct case when gmsub is null or ltrim(rtrim(gmsub))='' then ltrim(rtrim(GMOBJ)) else ltrim(rtrim(GMOBJ)) + N'.'+ ltrim(rtrim(gmsub)) end" '科目代码
            sSQL &= ",GMDL01" '科目名称
            ' The first character of the object code fills the third column.
            sSQL &= ",left(GMOBJ,1)"
            sSQL &= ",1"
            sSQL &= ",1"
            sSQL &= ",'BU'"
            sSQL &= " from " & fn_TBName("F0901")
        Else
            sSQL = "select  distinct case when trim(gmsub) is not null then trim(GMOBJ) || N'.'|| trim(gmsub) else trim(GMOBJ) end" '科目代码
            sSQL &= ",GMDL01" '科目名称
            sSQL &= ",substr(GMOBJ,1,1)"
            sSQL &= ",1"
            sSQL &= ",1"
            sSQL &= ",'BU'"
            sSQL &= " from " & fn_TBName("F0901")
        End If
        sSQL &= " where GMCO='" & Replace(vAcct(0).ToString, "'", "''") & "' "
        sSQL &= " and GMOBJ is not null and rtrim(GMOBJ)<>''" '必须有导出一级科目，顺便测试表是否存在，偷懒，少建些变量
        sSQL &= " order by 1 "
        ' Blank object codes are filtered out, and DISTINCT removes duplicate codes that repeat
        ' across business units.
        If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                                 mFormInfo.MyP8Client, sSQL, pAvi, False, _
                                                 iMaxProjectCount)) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '期初/期末余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim bolOK As Boolean = False
        Dim y As Integer
        ' String concatenation operator for the current dialect. It is spliced into the detailed
        ' key expression in the first mode below.
        Dim sAdd As String = "+"
        If m_DataBaseType <> DBExpand.eDataBaseType.eDB_SQLServer Then sAdd = "||"
        ' There are two modes. Detailed mode writes one result per period with keys that include
        ' the business unit. The other mode writes only opening balances, at object, object.sub
        ' and per-unit levels, in a single file.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For y = BegPeriod To EndPeriod
                ' The key is unit '.', object '.', then sub. For unit BU1, object 1001 and sub 01
                ' this gives 'BU1.1001.01'. With a blank sub it gives 'BU1.1001', because the
                ' second CASE then yields the bare object and the sub adds nothing.
                sSQL = "select case when rtrim(a.GMMCU) <>'' then rtrim(a.GMMCU) " & sAdd & " '.' else '' end " & _
                       " " & sAdd & " case when rtrim(a.gmsub) <>'' then rtrim(a.GMOBJ) " & sAdd & " '.' else rtrim(a.GMOBJ) end " & _
                       " " & sAdd & " rtrim(a.gmsub),"

                sSQL &= y
                '合计发生额方式比较特殊需要分别累加
                sSQL &= " , sum(b.gbapyc/100 "
                ' The opening balance for period y is the prior-year carry-forward GBAPYC plus the
                ' net amounts GBAN01 to GBAN(y-1), each in hundredths. For y=3 the sum is
                ' gbapyc/100 + GBAN01/100 + GBAN02/100.
                For iBalLong As Integer = 1 To y - 1
                    sSQL &= " + b.GBAN" & Format(iBalLong, "00") & "/100 "
                Next
                sSQL &= ") "
                sSQL &= " ,0 "
                ' The period amount is the single column for period y, so y=3 reads GBAN03/100.
                sSQL &= " ,SUM(b.GBAN" & Format(y, "00") & "/100) " '合计发生额是当期
                sSQL &= " ,0,0,0 "
                sSQL &= " from " & fn_TBName("F0901") & " a  "
                sSQL &= " left join  " & fn_TBName("F0902") & " b on b.GBAID =a.GMAID and b.GBCO=a.GMCO "
                sSQL &= " left join " & fn_TBName("F0006") & " c on a.GMMCU=c.MCMCU "
                sSQL &= " where b.GBCO='" & Replace(ZTID, "'", "''") & "'" & _
                        " and c.MCCO='" & Replace(ZTID, "'", "''") & "' "
                ' Only business units with style BS are included, and the inner join condition on
                ' c.MCCO filters to this company's units.
                sSQL &= " and c.MCSTYL ='BS' "
                ' Fiscal years are stored as two digits, so 2023 Mod 1000 = 23 matches GBFY.
                sSQL &= "  and b.GBFY=" & Me.CurYear Mod 1000
                sSQL &= "  and b.gblt='AA' "
                sSQL &= " group by case when rtrim(a.GMMCU) <>'' then rtrim(a.GMMCU) " & sAdd & " '.' else '' end " & _
                            " " & sAdd & " case when rtrim(a.gmsub) <>'' then rtrim(a.GMOBJ) " & sAdd & " '.' else rtrim(a.GMOBJ) end " & _
                                " " & sAdd & " rtrim(a.gmsub)"
                sSQL &= " order by 1,2"
                ' The boolean argument is False only for the first period of the range and True
                ' for every later one, so each period's query is written in order to the same
                ' balance file type.
                If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                    mFormInfo.MyP8Client, sSQL, pAvi, y > BegPeriod, _
                                                     1)) Then Exit Function
                ' This mode checks for a stop after each period and calls xAddStep after the loop.
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Three SELECTs are combined: object-level totals with an empty unit, object.sub
            ' totals for rows that have a sub, and object.sub totals per business unit. The first
            ' SELECT's aliases name the derived table's columns for the outer filter.
            sSQL = "select * from ("
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= "select rtrim(GMOBJ) as kmdm"
            Else
                sSQL &= "select rtrim(GMOBJ) as kmdm"
            End If
            sSQL &= " ,N'' as xmdm1"
            sSQL &= " ,sum(b.gbapyc/100"
            ' The opening balance before BegPeriod is GBAPYC plus GBAN01 to GBAN(BegPeriod-1).
            ' When BegPeriod is 1 the loop adds nothing and only GBAPYC is summed.
            For i As Integer = 1 To BegPeriod - 1
                sSQL &= " + b.GBAN" & Format(i, "00") & "/100"
            Next
            sSQL &= " ) as qcye"
            sSQL &= ",0 as qcsl"
            sSQL &= " from " & fn_TBName("F0902") & " b  "
            sSQL &= " left join " & fn_TBName("F0901") & " a on b.GBAID =a.GMAID and b.GBCO=a.GMCO "
            sSQL &= " where b.GBCO='" & Replace(vAcct(0).ToString, "'", "''") & "' and a.GMCO='" & Replace(vAcct(0).ToString, "'", "''") & "'"
            sSQL &= "  and b.GBFY=" & Me.CurYear Mod 1000
            sSQL &= "  and b.gblt='AA' "
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= " group by rtrim(GMOBJ)"
            Else
                sSQL &= " group by rtrim(GMOBJ)"
            End If
            ' UNION ALL keeps every row, so the same amount appears at the object, object.sub and
            ' unit levels.
            sSQL &= " union all "
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= "select case when gmsub is null or ltrim(rtrim(gmsub))='' then ltrim(rtrim(GMOBJ)) else ltrim(rtrim(GMOBJ)) + N'.'+ ltrim(rtrim(gmsub)) end"
            Else
                sSQL &= "select case when trim(gmsub) is not null then trim(GMOBJ) || N'.'|| trim(gmsub) else trim(GMOBJ) end "
            End If
            sSQL &= " ,N''"
            sSQL &= " , sum(b.gbapyc/100"
            For i As Integer = 1 To BegPeriod - 1
                sSQL &= " + b.GBAN" & Format(i, "00") & "/100"
            Next
            sSQL &= " ) "
            sSQL &= ",0 "
            sSQL &= " from " & fn_TBName("F0902") & " b  "
            sSQL &= " left join " & fn_TBName("F0901") & " a on b.GBAID =a.GMAID and b.GBCO=a.GMCO "
            sSQL &= " where b.GBCO='" & Replace(vAcct(0).ToString, "'", "''") & "' and a.GMCO='" & Replace(vAcct(0).ToString, "'", "''") & "'"
            sSQL &= "  and b.GBFY=" & Me.CurYear Mod 1000
            sSQL &= "  and b.gblt='AA' "

            ' Rows without a sub are left out here because the first SELECT already covers them at
            ' object level.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= " and gmsub is not null and rtrim(gmsub)<>''"
                sSQL &= " group by case when gmsub is null or ltrim(rtrim(gmsub))='' then ltrim(rtrim(GMOBJ)) else ltrim(rtrim(GMOBJ)) + N'.'+ ltrim(rtrim(gmsub)) end"
            Else
                sSQL &= " and trim(gmsub) is not null"
                sSQL &= " group by case when trim(gmsub) is not null then trim(GMOBJ) || N'.'|| trim(gmsub) else trim(GMOBJ) end "
            End If

            '带部门单位
            sSQL &= " union all "
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= "select case when gmsub is null or ltrim(rtrim(gmsub))='' then ltrim(rtrim(GMOBJ)) else ltrim(rtrim(GMOBJ)) + N'.'+ ltrim(rtrim(gmsub)) end"
            Else
                sSQL &= "select case when trim(gmsub) is not null then trim(GMOBJ) || N'.'|| trim(gmsub) else trim(GMOBJ) end "
            End If
            ' The business unit code goes in the second column, so this level repeats the balances
            ' split by unit.
            sSQL &= " ,a.GMMCU"
            sSQL &= " ,sum(b.gbapyc/100"
            For i As Integer = 1 To BegPeriod - 1
                sSQL &= " + b.GBAN" & Format(i, "00") & "/100"
            Next
            sSQL &= " )"
            sSQL &= ",0 "
            sSQL &= " from " & fn_TBName("F0902") & " b  "
            sSQL &= " left join " & fn_TBName("F0901") & " a on b.GBAID =a.GMAID and b.GBCO=a.GMCO "
            sSQL &= " where b.GBCO='" & Replace(vAcct(0).ToString, "'", "''") & "' and a.GMCO='" & Replace(vAcct(0).ToString, "'", "''") & "'"
            sSQL &= "  and b.GBFY=" & Me.CurYear Mod 1000
            sSQL &= "  and b.gblt='AA' "
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= " group by case when gmsub is null or ltrim(rtrim(gmsub))='' then ltrim(rtrim(GMOBJ)) else ltrim(rtrim(GMOBJ)) + N'.'+ ltrim(rtrim(gmsub)) end,a.GMMCU"
            Else
                sSQL &= " group by case when trim(gmsub) is not null then trim(GMOBJ) || N'.'|| trim(gmsub) else trim(GMOBJ) end,a.GMMCU"
            End If
            ' The inner queries are wrapped so the outer WHERE can drop rows whose opening amount
            ' and quantity are both zero. Quantity is always 0 here, so every zero-balance row is
            ' removed.
            sSQL &= " ) tb"
            sSQL &= " where not (tb.qcye=0 and tb.qcsl=0)"
            sSQL &= " order by 1,2"
            ' Unlike detailed mode, this mode writes one file in a single call and passes
            ' iMaxProjectCount.
            If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                    mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount)) Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If

        Return True
    End Function
    '凭证主数据
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim bolTran As Boolean = False
        bolTran = False
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            ' The date GLDGJ is converted the same way as CCDFYJ in OnLoadAcct. The month is
            ' characters 6 and 7 of the yyyy-mm-dd text, so 2023-02-14 gives '02'.
            sSQL = " select N''" & _
                       " ,convert(varchar(10),convert(datetime,convert(varchar(4),1900+floor(gldgj/1000)) +'0101')+gldgj%1000-1,23)" & _
                       " ,substring(convert(varchar(10),convert(datetime,convert(varchar(4),1900+floor(gldgj/1000)) +'0101')+gldgj%1000-1,23),6,2)"

        Else
            sSQL = " select N''" & _
                   " ,to_date(to_char(to_number(substr(to_char(gldgj / 1000),1,4)) + 1900) || '-01-01','yyyy-mm-dd') + mod(gldgj,1000) -1" & _
                   " ,to_char(to_date(to_char(to_number(substr(to_char(gldgj / 1000),1,4)) + 1900) || '-01-01','yyyy-mm-dd') + mod(gldgj,1000) -1,'mm')"


        End If
        sSQL &= " , ''" '摘要在第二步插入
        sSQL &= " , GLDOC" '凭证号
        sSQL &= " ,0" '行号，暂时不分析
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL &= " ,case when GLsub is null or ltrim(rtrim(GLsub))='' then ltrim(rtrim(GLOBJ)) else ltrim(rtrim(GLOBJ)) + N'.'+ ltrim(rtrim(GLsub)) end" '科目代码
            sSQL &= ",rtrim(GLMCU)" '单位
            sSQL &= " ,rtrim(GLEXA)+N' '+rtrim(GLEXR)" '业务单号
        Else
            sSQL &= ",case when trim(GLsub) is not null then trim(GLOBJ) || N'.'|| trim(GLsub) else trim(GLOBJ) end" '科目代码
            sSQL &= ",rtrim(GLMCU)"
            sSQL &= " ,rtrim(GLEXA)||N' '||rtrim(GLEXR)" '业务单号
        End If
        ' GLAA is in hundredths and its sign picks the side. GLAA 12345 gives a debit of 123.45,
        ' and GLAA -12345 gives a credit of 123.45 with the other side 0.
        sSQL &= " ,case when GLAA>0 then GLAA/100 else 0 end as jfje" '借方金额
        sSQL &= " ,case when GLAA<0 then abs(GLAA/100) else 0 end as dffe" '贷方金额
        ' Quantity GLU is split by sign in the same way but is not scaled.
        sSQL &= " ,case when GLU>0 then GLU else 0 end as jfsl" '借方数量
        sSQL &= " ,case when GLU<0 then abs(GLU) else 0 end as dfsl" '贷方数量
        sSQL &= " ,GLUSER from " & fn_TBName("F0911")
        ' The filter keeps this company's lines for fiscal year CurYear Mod 1000 and, below,
        ' periods BegPeriod to EndPeriod on ledger AA. Lines with a zero amount are excluded.
        sSQL &= " where GLCO = '" & Replace(vAcct(0).ToString, "'", "''") & "' And glfy = " & (Me.CurYear Mod 1000)
        sSQL &= " and GLCTRY=20" '分录类型，只处理一般凭证,
        sSQL &= " and GLPN Between " & BegPeriod & " and " & EndPeriod
        sSQL &= " and gllt='AA'  AND glaa <> 0 "
        ' Lines are ordered by date, month, summary and document number, then by journal line
        ' number GLJELN, so each voucher's lines come out together and in sequence.
        sSQL &= " order by 2,3,4,5,GLJELN"
        If Not (mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                            mFormInfo.MyP8Client, sSQL, pAvi, False, _
                                            iMaxProjectCount)) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        bolTran = True
        Return bolTran
    End Function
    ''' <summary>
    ''' True when file type i is among the export file types the user selected. OnMyTranProc skips
    ''' every step whose type is absent.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        '判断是否有此类型
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '获取表名
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Returns a table name in the current dialect. DB2 prefixes mDBName as the schema, so
        ' mDBName LIB1 gives LIB1.F0902. The other supported types use the bare name, and an
        ' alias, if given, follows after a space.
        sTableName = Trim(sTableName)
        Dim sDBTBName As String = ""
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sDBTBName = sTableName
        ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sDBTBName = sTableName
        ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            ' mDBName is whatever was set last, in OnLoadTree for the company list or in
            ' OnLoadTreeItem and iniTranPar for a chosen company.
            sDBTBName = mDBName & "." & sTableName
        ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_MySQL Then
            sDBTBName = sTableName
        End If
        If sAliasName <> "" Then
            sDBTBName = sDBTBName & " " & sAliasName
        End If
        Return sDBTBName
    End Function
End Class
