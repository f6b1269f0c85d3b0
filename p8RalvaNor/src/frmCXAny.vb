''' <summary>
''' Exports accounting data from a local AnyWhere-type database into a set of export files, and lets
''' the user pick which accounts to export. OnP8Start sets up the form. OnP8Search and OnAutoSearch
''' find the account ini file. OnLoadTree fills the tree with one node per account, from either that
''' ini or a single data file. Selecting a node builds a connection string and reloads years and
''' months from the voucher table. OnTranProc walks the checked nodes, and iniTranPar points the
''' shared client at each account in turn. OnMyTranProc writes the definition file and then each
''' selected export in a fixed order. The methods share state through fields rather than arguments:
''' the connection string, the database name, the progress object and the period range.
''' </summary>
Public Class frmCXAny
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query and export in
    ''' this class.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the account being shown or exported; column 2 is the Database value (a file path or a
    ''' database name).
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. The export steps add steps to it and poll xStoped to
    ''' cancel, so OnTranProc must run before OnMyTranProc.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Seeded from the globals when the form is built and refreshed again at the start of
    ''' OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Written into each row's DBType column. OnLoadTree overwrites it from mFormInfo before any
    ''' rows are built.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and then passed as the count argument to the project,
    ''' account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current account, rebuilt in OnLoadTreeItem and iniTranPar and
    ''' reapplied to the client by OnLoadPeriod.
    ''' </summary>
    Dim m_sConn As String

    ''' <summary>
    ''' USERNAME from the ini's GLOBAL section. It prefixes every account name, and when non-empty
    ''' it replaces the node text as the customer name.
    ''' </summary>
    Private mName As String
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        MyBase.OnP8Start(Nothing)

        ' Collection comes from a local file, only financial data is offered for export, and only
        ' the AnyWhere database type is allowed.
        Me.mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        Me.mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_AnyWhere}

        ' In data-file mode the user picks a *.db file; in account mode the user picks the ini
        ' listing the accounts.
        Me.mFormInfo.DataUsePath = False
        Me.mFormInfo.DataFile = "*.db"
        Me.mFormInfo.DataFileCaption = "财星数据文件(*.db)"
        Me.mFormInfo.AcctUsePath = False
        Me.mFormInfo.AcctFile = "haisnet.ini"
        Me.mFormInfo.AcctFileCaption = "财星帐套文件(haisnet.ini)"

        ' The base is called again only after every setting above is assigned, so it sees the
        ' finished configuration.
        MyBase.OnP8Start(Me.mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim hSearchPar As New Hashtable
        Dim arrSearch As New ArrayList
        Dim sInis As String = ""
        Dim sFile As String = ""
        ' The display name is read from the uninstall registry entry. If the entry is missing, the
        ' empty default fails the Like test below and an empty list is returned.
        sFile = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\财星网络版", "DisplayName", ""))

        If sFile Like "*财星*" Then
            ' The install path comes from the registry and the ini name is appended to it. A
            ' candidate is added only if that file exists, so the list holds at most one entry,
            ' with keys sName and sPara.
            sInis = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Haisnet\PATH", "APPPATH", ""))
            sInis = sInis + "\haisnet.ini"
            If System.IO.File.Exists(sInis) Then
                hSearchPar.Add("sName", sFile)
                hSearchPar.Add("sPara", sInis)
                arrSearch.Add(hSearchPar)
            End If
        End If
        Return arrSearch
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to the label with the result still False.
        On Error GoTo ErrHandle
        OnAutoSearch = False

        ' An empty or missing path leaves the result False. On success, the path becomes both the
        ' account file and the server box text.
        If StartPara <> "" Then
            Dim sFile As String = StartPara
            If System.IO.File.Exists(sFile) Then
                Me.mFormInfo.mAcctFile = sFile
                Me.cobServer.Text = sFile
                OnAutoSearch = True
            End If
        End If


ErrHandle:

    End Function
    ''' <summary>
    ''' Reads keys DB1 to DB10 from the ini's DBpath section, each a value shaped like
    ''' "name$database". For mName "X" and value "Main$main.db", the row gets ZtName "XMain",
    ''' Database "main.db" and DispName "001|XMain".
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHandle
        Dim AcctTable As New DataTable
        Dim AcctCount As Integer = 10
        ' The empty table is what the function returns if an error reaches the handler.
        OnLoadAcctFile = AcctTable

        mName = CommLib.clsComm.xFormat(CommLib.DBExpand.xReadProFile(sFile, "GLOBAL", "USERNAME"))

        Dim reTable As DataTable
        reTable = New DataTable()
        reTable.TableName = "AcctData"
        reTable.Columns.Add("ZtBh")
        reTable.Columns.Add("ZtName")
        reTable.Columns.Add("Database")
        reTable.Columns.Add("ServerName")
        reTable.Columns.Add("DBType")
        ' The DBType column is typed to the enum so that rows hold the enum value rather than
        ' text.
        reTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        reTable.Columns.Add("DispName")
        Dim I As Integer
        Dim newRow As DataRow
        Dim sDBName As String
        For I = 0 To AcctCount - 1
            sDBName = CommLib.DBExpand.xReadProFile(sFile, "DBpath", "DB" & I + 1)
            ' Empty keys and the literal "none" are skipped, so unused slots among the ten produce
            ' no rows.
            If sDBName <> "" And sDBName <> "none" Then
                newRow = reTable.NewRow

                newRow("ZtBh") = "001"


                ' A value without "$" makes InStr return 0, so Left gets length -1 and throws. The
                ' handler then shows the message and the empty table is returned.
                newRow("ZtName") = mName & Strings.Left(sDBName, InStr(1, sDBName, "$") - 1)
                newRow("Database") = Strings.Right(sDBName, Len(sDBName) - InStr(1, sDBName, "$"))

                ' ServerName is the server box text, which OnAutoSearch set to the ini path.
                newRow("ServerName") = Me.cobServer.Text
                newRow("DBType") = m_DataBaseType
                newRow("DispName") = "001|" & mName & Strings.Left(sDBName, InStr(1, sDBName, "$") - 1)
                reTable.Rows.Add(newRow)
            End If
        Next
        Return reTable
' The normal path returns above, so this label is reached only on error.
ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Builds a one-row table for a single database file, using the file name without extension as
    ''' the account name. Returns Nothing when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable
        Dim newRow As DataRow

        '(sqlServer没有文件的概念)sFile(DataBase)是文件名，DataBase(sqlServer库名 Acct=无用)
        OnLoadDataFile = Nothing

        If Not (System.IO.File.Exists(sFile)) Then Exit Function

        dt = New DataTable()
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If System.IO.File.Exists(sFile) Then

            newRow = dt.NewRow
            newRow("ZtBh") = "001"

            newRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            ' The full path is stored as Database, and OnLoadTreeItem later passes it on as the
            ' database name.
            newRow("Database") = sFile

            newRow("ServerName") = Me.cobServer.Text
            newRow("DBType") = m_DataBaseType
            newRow("DispName") = "001|" & CommLib.clsComm.xGetFileNameWOExt(sFile)
            dt.Rows.Add(newRow)
        End If


        Return dt
    End Function
    ''' <summary>
    ''' The base is first called with (0,0), and the query then gets the distinct voucher years.
    ''' Because of "order by 1", the first row gives the lowest year and the last row the highest.
    ''' With no vouchers, a message is shown and the base receives (0,0) again.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle

        Dim sSql As String
        Dim dt As DataTable
        Dim iMin, iMax As Integer

        sSql = "select distinct Year(datedb) from voucher order by 1"

        Me.mFormInfo.MyP8Client.CommandText = sSql
        dt = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMin = dt.Rows(0).Item(0)
            iMax = dt.Rows(dt.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(iMin, iMax)
        Exit Function
ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Loads the distinct voucher months of mFormInfo.iBegYear in ascending order and hands them to
    ''' the base. A year of 0 (Nothing) exits before the second base call.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHandle
        'get year
        MyBase.OnLoadPeriod(Nothing)

        Dim iYear As Integer
        Dim sSql As String
        Dim oData
        Dim I As Integer
        Dim arr As New ArrayList


        iYear = Me.mFormInfo.iBegYear
        If iYear = Nothing Then Exit Function


        sSql = "select distinct Month(datedb) from voucher where Year(datedb)=" & iYear & " order by 1"

        Me.mFormInfo.MyP8Client.CommandText = sSql
        ' The client is pointed at m_sConn before querying, so a connection must already have been
        ' built by OnLoadTreeItem or iniTranPar.
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        oData = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(oData) OrElse oData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For I = 0 To oData.Rows.Count - 1
                arr.Add(oData.Rows(I).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Rebuilds the tree from the chosen file. In account mode the rows come from mAcctFile rather
    ''' than from sFile; otherwise the file itself becomes the single account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle
        m_DataBaseType = Me.mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        Dim oData As DataTable = Nothing
        m_sFile = CType(sFile, String)

        If Not System.IO.File.Exists(m_sFile) Then
            CommLib.ModPub.MsgBox("帐套管理文件丢失!", MsgBoxStyle.Critical, "")
        Else
            If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                oData = OnLoadAcctFile(Me.mFormInfo.mAcctFile)
            Else
                oData = OnLoadDataFile(sFile)
            End If
            Dim node As System.Windows.Forms.TreeNode
            For I As Integer = 0 To oData.Rows.Count - 1
                ' Item 5 is DispName, such as "001|XMain". The whole row is kept in Tag so that
                ' selection and export can read its Database column.
                node = Me.TVItems.Nodes.Add(oData.Rows(I).Item(5))
                node.Tag = oData.Rows(I)
            Next
            TVItems.ExpandAll()
            ' The first account is selected once the tree is filled.
            OnSelectFristAcct(Me.TVItems)
        End If
        Exit Sub
ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Runs when a node is selected, and only for nodes whose Tag is an account row. It sets the
    ''' customer name, builds the connection for that account, and reloads years and then months.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag

            If mName <> "" Then
                Me.txtCustName.Text = mName
            Else
                Me.txtCustName.Text = e.Text
            End If

            mDBName = vAcct(2)


            ' In server mode the host is mFormInfo.AcctServer; otherwise it is the IP, instance
            ' and port typed on the form.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                          Me.mFormInfo.eDataBaseType, _
                                          Me.mDBName, _
                                          Me.mFormInfo.AcctServer, _
                                          "", _
                                          "", _
                                          Me.mFormInfo.AcctUid, _
                                          Me.mFormInfo.AcctPwd, _
                                          "", _
                                          "", _
                                          "")

            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                         Me.mFormInfo.eDataBaseType, _
                                         Me.mDBName, _
                                         Me.txtIP.Text, _
                                         Me.txtInstance.Text, _
                                         Me.txtPort.Text, _
                                         Me.mFormInfo.AcctUid, _
                                         Me.mFormInfo.AcctPwd, _
                                         "", _
                                         "", _
                                         "")

            End If


            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years load before months because OnLoadPeriod reads iBegYear from mFormInfo.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. A checked leaf whose Tag is a DataRow is exported through
    ''' iniTranPar; any other node is descended into, so accounts are exported one at a time in tree
    ''' order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each Node As System.Windows.Forms.TreeNode In e.Nodes
            If Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares the shared fields for one account and then starts the base batch run.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Takes the text after "|" as the company name, so "001|XMain" gives "XMain". Text without
        ' "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' Uses the same server choice as OnLoadTreeItem, so selection and export connect the same
        ' way.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                          Me.mFormInfo.eDataBaseType, _
                                          Me.mDBName, _
                                          Me.mFormInfo.AcctServer, _
                                          "", _
                                          "", _
                                          Me.mFormInfo.AcctUid, _
                                          Me.mFormInfo.AcctPwd, _
                                          "", _
                                          "", _
                                          "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                         Me.mFormInfo.eDataBaseType, _
                                         Me.mDBName, _
                                         Me.txtIP.Text, _
                                         Me.txtInstance.Text, _
                                         Me.txtPort.Text, _
                                         Me.mFormInfo.AcctUid, _
                                         Me.mFormInfo.AcctPwd, _
                                         "", _
                                         "", _
                                         "")
        End If


        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Validates input, creates the progress bar, and sets its step count from clsProStep before
    ''' walking the checked accounts. OnTranBatchOK is called after every account has run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not Me.OnCheckInput() Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)


        Me.mFormInfo.TranPgr = pAvi

        Dim pCls As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pCls.OnGetSetp, 0)
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Refreshes the period range and export path from the globals. It then writes the definition
    ''' file and runs each selected export in order: periods, project types, projects, accounts,
    ''' balances and vouchers. Any failure exits with False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolret As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        bolret = False
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = True Then
            Exit Function
        End If
        pAvi.xAddStep()


        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            ' Project types run before projects because OnTranProjectType resets iMaxProjectCount,
            ' which the later exports receive.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        bolret = True
        Return bolret
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        ' Always writes 12 monthly periods for CurYear, whatever range was selected.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) = True Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                           Me.mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = True Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            CommLib.clsExportTran.eExportFileType.iExportProject, _
                                           Me.mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = True Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim cols As String = ""
        OnTranAccount = False

        ' Columns are: the code, the name, the first character of the code, the direction, 0, the
        ' parent code ('' when the parent code is 0), the level, and a leaf flag inverted from
        ' leaftag (0 gives 1).
        sSql = "select a.ud,a.sub_name,substr(a.ud,1,1),a.lending,0"
        sSql &= " ,case when b.ud=0 then '' else b.ud end ,a.levelno,"
        sSql &= " case when a.leaftag=0 then 1 else 0 end "
        sSql &= " from subject a "      '代码表
        sSql &= " left outer join "
        ' The left join keeps subjects that have no parent row.
        sSql &= " subject b on a.parent=b.id "  '上级
        ' Subjects whose code starts with '0' are excluded.
        sSql &= " where substr(a.ud,1,1) not like '0%' order by a.ud"

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            CommLib.clsExportTran.eExportFileType.iExportAccount, _
                                           Me.mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = True Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        ' In this mode one balance export runs per selected period, with an empty query. The flag
        ' is False for the first period and True after that, so periods 3 to 5 pass False, True,
        ' True. One progress step is added after the loop.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For I As Integer = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, _
                                                     CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                                    Me.mFormInfo.MyP8Client, sSql, pAvi, (I > BegPeriod), 1, "") = True Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise opening balances are exported once: initvalue multiplied by lending for
            ' each subject whose first code character is above 0.
            sSql = "select ud,initvalue*lending,0 from subject where left(ud,1)>0  order by ud "
            If Not mExportClass.xExport_ToFile(sExportPath, _
                                                    CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                                   Me.mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = True Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        ' Each row is one voucher line: the date as yyyy-mm-dd (style 23), the month, the number,
        ' the attachment count, the subject code and the summary. The amount goes to the debit
        ' column when lending is 1 and to the credit column otherwise.
        sSql = "select null,convert(varchar(10),v.datedb,23),month(v.datedb),'',"
        sSql &= " v.number,v.accessory,b.ud,s.abstract,"
        sSql &= " case when a.lending=1 then a.money else 0 end,"
        sSql &= " case when a.lending=1 then 0 else a.money end,0,0,'' "
        sSql &= " from account a ,voucher v ,abstract s,subject b "
        sSql &= " where a.voucher=v.id and a.abstract=s.id "
        sSql &= " and a.subject=b.id "
        ' Limited to CurYear and the inclusive month range, so BegPeriod 1 and EndPeriod 3 take
        ' months 1, 2 and 3.
        sSql &= " and year(v.datedb)=" & CurYear & " and month(v.datedb) between " & BegPeriod & " and " & EndPeriod

        ' Rows are sorted by month, then voucher number, then line number; column 4 is the
        ' constant ''.
        sSql &= " order by 3,4,5,a.line_no"
        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                                           Me.mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = True Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the numeric value of the given file type is in mclsExportFileType's list of
    ''' selected export files.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
