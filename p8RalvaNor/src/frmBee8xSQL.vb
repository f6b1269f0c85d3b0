' Lists the installed copies of an accounting package and the account sets on a SQL Server, then
' exports one year of ledger data from each checked account set through the shared export
' framework. Discovery reads the Windows Installer registry. The tree of account sets is filled
' either from a settings table reached through master or by probing every user database for a
' GLAcct table. Selecting a node builds m_sConn, which OnLoadYear, OnLoadPeriod and XMF_Option
' then use through the one shared client. On transfer, each checked leaf re-points m_sConn before
' the batch runs, and OnMyTranProc writes the definition file and then each selected export in a
' fixed order.
Imports CommLib.clsFormExpand
Imports SysProg
Imports CommLib
Imports p8Form
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsCommExpand

Public Class frmBee8xSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form. Its MyP8Client is the single query client used throughout:
    ''' each method sets ConnectionString and CommandText just before GetDataTable, so a call always
    ''' runs against whatever connection was set last.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected account set; column 2 is the Database column of the table that
    ''' OnLoadAcct or OnLoadAcctMore builds.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' These three start from module-level values. OnLoadPeriod overwrites BegPeriod and EndPeriod
    ''' for display, and OnMyTranProc reloads all three from the module values before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Category-column count passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string to the chosen account database. OnLoadTreeItem or iniTranPar set it, and
    ''' XMF_Option, OnLoadYear and OnLoadPeriod need it set before they run.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String, EndDate As String
    Private mDBName As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base start runs twice: first with Nothing, then with mFormInfo once its collection
        ' type, export kind and database type are filled in.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Only the financial export and the SQL Server database type are offered.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Walks every product key under each Installer UserData subkey and returns one Hashtable per
    ''' match, holding sName (display name, "@" and version) and sPara (the logon server).
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList

        Dim i As Long, j As Long
        Dim sReg As String, sNodes() As String, sNodes2() As String

        Dim sAcct As String, sName As String, sVer As String, sPath As String, sPara As String
        Dim arrName As New ArrayList
        Dim colAcct As New Hashtable, colName As Hashtable

        sName = ""
        sAcct = ""
        sReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer"
        sNodes = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sReg & "\UserData", "")
        For i = 0 To sNodes.Length - 1
            sPath = sReg & "\UserData\" & sNodes(i)
            sNodes2 = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sPath & "\Products", "")
            For j = 0 To sNodes2.Length - 1
                sPara = sPath & "\Products\" & sNodes2(j)
                sAcct = OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sPara & "\InstallProperties", "DisplayName", ""))
                ' Like with * on both sides matches the pattern anywhere in the display name.
                If sAcct Like "*小蜜蜂*" Then
                    sVer = OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sPara & "\InstallProperties", "DisplayVersion", ""))
                    If sVer <> "" Then
                        sAcct = sAcct & "@" & sVer
                    End If
                    ' Only versions beginning with "8." are kept, so a matching name with another
                    ' version is dropped.
                    If sVer Like "8.*" Then
                        ' sPara is reused here: it now holds the logon server from a fixed vendor
                        ' key, which is the same for every match.
                        sPara = OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\ZYSoft\ZY2000", "LogonServer", ""))
                        ' A new Hashtable for each match keeps the list entries separate.
                        colAcct = New Hashtable
                        colAcct.Add("sName", sAcct)
                        colAcct.Add("sPara", sPara)
                        arrName.Add(colAcct)
                    End If
                End If
            Next
        Next

        Return arrName

    End Function

    ''' <summary>
    ''' A non-empty start parameter becomes the account server and the result is True. An empty
    ''' parameter or an error leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        On Error GoTo Err_
        If StartPara <> "" Then
            mFormInfo.AcctServer = StartPara
            OnAutoSearch = True
        End If
        Exit Function
Err_:
    End Function

    ''' <summary>
    ''' Single-set mode: reads the account-set list from ZYSetInfo over a connection to master.
    ''' Column 0 gives the set name and column 2 its database.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        '1.用于单帐套
        Dim ds As DataTable = New DataTable()
        Dim AcctTable As DataTable
        On Error GoTo ErrH

        ' The empty table is assigned first, so every Exit Function path, including the error
        ' handler, returns an empty table rather than Nothing.
        OnLoadAcct = ds
        Dim dataCnString As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Dim sSQl As String

        sSQl = "SELECT Name,Name,DatabaseName"
        sSQl = sSQl & " from ZYSetInfo "
        sSQl = sSQl & " ORDER BY Name"

        mFormInfo.MyP8Client.ConnectionString = dataCnString
        mFormInfo.MyP8Client.CommandText = sSQl
        Dim datatabRData As DataTable = mFormInfo.MyP8Client.GetDataTable()

        AcctTable = New DataTable()
        AcctTable.TableName = "AcctData"
        AcctTable.Columns.Add("ZtBh")
        AcctTable.Columns.Add("ZtName")
        AcctTable.Columns.Add("Database")
        AcctTable.Columns.Add("ServerName")
        AcctTable.Columns.Add("DBType")
        AcctTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        AcctTable.Columns.Add("DispName")
        ' When no rows come back, the empty ds is returned, not AcctTable with its columns.
        If IsNothing(datatabRData) OrElse datatabRData.Rows.Count = 0 Then
            MsgBox("小蜜蜂8X财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If


        For i As Integer = 0 To datatabRData.Rows.Count - 1
            If xFormat(datatabRData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim dr As DataRow = AcctTable.NewRow()
                ' Numbers come from the source row index, so skipped blank names leave gaps.
                ' Nonblank rows 0 and 2 give "001" and "003", and DispName becomes "003|Name".
                dr("ZtBh") = Format(i + 1, "000")
                dr("ZtName") = xFormat(datatabRData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr("Database") = xFormat(datatabRData.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                dr("ServerName") = mFormInfo.AcctServer
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format(i + 1, "000") & "|" & xFormat(datatabRData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                AcctTable.Rows.Add(dr)
            End If
        Next
        Return AcctTable

ErrH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Multi-set mode: lists the user databases other than the excluded names, then asks each one
    ''' in a single UNION ALL whether it holds a user table named GLAcct. Only those databases
    ''' become account sets.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        '1.用于多帐套
        Dim ds As DataTable = New DataTable()
        Dim rsName As DataTable = Nothing
        Dim DebTable As DataTable = Nothing
        Dim AcctTable As DataTable
        On Error GoTo ErrH

        OnLoadAcctMore = ds
        Dim dataCnString As String
        ' bolConWithServer chooses between the server text from the combo box and the separate IP,
        ' instance and port fields.
        If Me.bolConWithServer = True Then
            dataCnString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            dataCnString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim sSQl As String = ""

        sSQl = " Select name "
        sSQl = sSQl & " from sysdatabases "
        sSQl = sSQl & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQl = sSQl & " Order by name "

        mFormInfo.MyP8Client.ConnectionString = dataCnString
        mFormInfo.MyP8Client.CommandText = sSQl

        rsName = mFormInfo.MyP8Client.GetDataTable


        sSQl = ""
        If IsNothing(rsName) OrElse rsName.Rows.Count = 0 Then
            MsgBox("无小蜜蜂8X财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To rsName.Rows.Count - 1

            If sSQl <> "" Then sSQl = sSQl & " Union All "
            sSQl = sSQl & " select '" & Replace(xFormat(rsName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQl = sSQl & ",'" & Replace(xFormat(rsName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sSQl = sSQl & ",'" & Replace(xFormat(rsName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            sSQl = sSQl & ",'" & Replace(xFormat(rsName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            sSQl = sSQl & " from [" & Replace(xFormat(rsName.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQl = sSQl & " where name ='GLAcct' and type ='U'"

        Next
        ' Added once after the loop, so ORDER BY 1 sorts the whole union by name.
        If sSQl <> "" Then sSQl = sSQl & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = dataCnString
        mFormInfo.MyP8Client.CommandText = sSQl

        DebTable = mFormInfo.MyP8Client.GetDataTable


        AcctTable = New DataTable()
        AcctTable.TableName = "AcctData"
        AcctTable.Columns.Add("ZtBh")
        AcctTable.Columns.Add("ZtName")
        AcctTable.Columns.Add("Database")
        AcctTable.Columns.Add("ServerName")
        AcctTable.Columns.Add("DBType")
        AcctTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        AcctTable.Columns.Add("DispName")
        If IsNothing(DebTable) OrElse DebTable.Rows.Count = 0 Then
            MsgBox("无小蜜蜂8X财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If


        ' In this mode ZtName and Database both hold the database name.
        For i As Integer = 0 To DebTable.Rows.Count - 1
            If xFormat(DebTable.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim dr As DataRow = AcctTable.NewRow()
                dr("ZtBh") = Format(i + 1, "000")
                dr("ZtName") = xFormat(DebTable.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr("Database") = xFormat(DebTable.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                ' ServerName takes the combo-box text in both connection modes.
                dr("ServerName") = Me.cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format(i + 1, "000") & "|" & xFormat(DebTable.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                AcctTable.Rows.Add(dr)
            End If
        Next
        Return AcctTable
ErrH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores its arguments and reads the year range from GLTerm. Rows are grouped and ordered by
    ''' FYear, so the first row gives the earliest year and the last row the latest. The min and max
    ''' term columns are not read.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer, iEndYear2 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_
        Dim sSql As String = ""
        sSql = "Select FYear,min(FTerm),max(FTerm)"
        sSql = sSql & " from GLTerm "
        sSql = sSql & " group by FYear"
        sSql = sSql & " order by FYear"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim datatabRData As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(datatabRData) OrElse datatabRData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = datatabRData.Rows(0)(0)
            iEndYear2 = datatabRData.Rows(datatabRData.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)

        Exit Function
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Computes the periods offered for mFormInfo.iBegYear. The term range comes from GLTerm, and
    ''' the start and current year and term come from SysSet through XMF_Option.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer, j As Integer, iCurStartYear As Integer, iCurStartTerm As Integer, iCurEndYear As Integer, iCurEndTerm As Integer
        Dim sSql As String
        Dim datatabRData As DataTable
        Dim arrPeriod2 As New ArrayList

        sSql = ""
        iCurStartYear = xFormat(XMF_Option("FStartYear"), clsComm.iDataFormat.iInteger, Nothing, 0)
        iCurStartTerm = xFormat(XMF_Option("FStartTerm"), clsComm.iDataFormat.iInteger, Nothing, 0)
        iCurEndYear = xFormat(XMF_Option("FCurYear"), clsComm.iDataFormat.iInteger, Nothing, 0)
        iCurEndTerm = xFormat(XMF_Option("FCurTerm"), clsComm.iDataFormat.iInteger, Nothing, 0)

        i = mFormInfo.iBegYear
        ' MIN and MAX without GROUP BY return one row even for a year with no terms. The row then
        ' holds NULLs, and assigning those to Integer raises an error that the handler shows.
        sSql = "Select min(FTerm),max(FTerm)"
        sSql = sSql & " from GLTerm "
        sSql = sSql & " where FYear=" & i
        sSql = sSql & " order by 1,2"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        datatabRData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(datatabRData) OrElse datatabRData.Rows.Count = 0 Then
            MsgBox("该帐套月份信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' In the start year, periods run from the start term to the last term. In the current
            ' year, they run from the first term to the current term. Otherwise the full range is
            ' used. For example, a start term of 4 with a maximum of 12 gives 4..12. A year that
            ' is both start and current takes the first branch.
            If i = iCurStartYear Then
                BegPeriod = iCurStartTerm
                EndPeriod = datatabRData.Rows(0).Item(1)
            Else
                If i = iCurEndYear Then
                    BegPeriod = datatabRData.Rows(0).Item(0)
                    EndPeriod = iCurEndTerm
                Else
                    BegPeriod = datatabRData.Rows(0).Item(0)
                    EndPeriod = datatabRData.Rows(0).Item(1)
                End If
            End If

        End If
        ' When the query fails, BegPeriod and EndPeriod keep their earlier values and still fill
        ' the list. For example, 4..12 gives nine entries.
        For j = BegPeriod To EndPeriod
            arrPeriod2.Add(j)
        Next
        MyBase.OnLoadPeriod(arrPeriod2)

        Exit Function
Err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Picks the loader from m_eLoadType. Each returned row becomes a root node whose text is
    ''' DispName and whose Tag is the row itself, and then the first set is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrH
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim dtbl As DataTable = Nothing
        If Me.m_eLoadType = eLoadType.Acct Then
            dtbl = OnLoadAcct()
        ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
            dtbl = OnLoadAcctMore()
        End If

        Dim nd As TreeNode
        For i As Integer = 0 To dtbl.Rows.Count - 1
            ' Item(5) is DispName in the column order shared by both loaders.
            nd = Me.TVItems.Nodes.Add(dtbl.Rows(i).Item(5))
            nd.Tag = dtbl.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' m_sConn must be set before XMF_Option and the year and period loads, since all of them query
    ''' through it. Nodes without a DataRow tag are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim sPassword As String = ""
        If Not TypeOf e.Tag Is System.Data.DataRow Then
            Exit Sub
        End If

        vAcct = e.Tag
        mDBName = vAcct(2)

        If Me.bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The caption is "CompanyName-CompareName" from SysSet when a company name is stored, and
        ' the node text otherwise.
        If XMF_Option("FCompanyName") <> "" Then
            Me.txtCustName.Text = XMF_Option("FCompanyName") & "-" & XMF_Option("FCompareName")
        Else
            Me.txtCustName.Text = e.Text
        End If

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

    End Sub
    ''' <summary>
    ''' Depth-first walk of the tree. A checked leaf with a DataRow tag starts one export through
    ''' iniTranPar. Every other node is searched in turn, so checked leaves under unchecked parents
    ''' are still reached. Results of the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim nd As TreeNode
        For Each nd In e.Nodes
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account set for export: it takes the company name from the text after "|" (for
    ''' example "003|Name" gives "Name"), rebuilds m_sConn for that database and runs the inherited
    ''' batch routine.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops if input checks fail. Otherwise it creates the progress bar shared through
    ''' mFormInfo.TranPgr and sizes it from clsProStep. It then runs one batch per checked account
    ''' set and calls OnTranBatchOK once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim Pgrstp As New clsProStep(Me)
        pAvi.xSetProgressStep(Pgrstp.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean

        ' Reloading from the module values gives every account set in a batch the same year and
        ' periods.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, 1..12 gives 12. A failure
        ' here stops the run before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then

            Exit Function
        End If

        pAvi.xAddStep()
        ' AndAlso runs each export only when its file type is selected. The first export that
        ' returns False ends the run without OnExportOK and with a False result.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function
    ''' <summary>
    ''' Exports the term number and start and end dates for CurYear. Every export method follows the
    ''' same pattern: build the query, write the file, stop if the write fails or the user has
    ''' stopped the progress, then advance one step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        sSql = "select FTerm"
        sSql = sSql & ",FStartDate"
        sSql = sSql & ",FEndDate"
        sSql = sSql & " from GlTerm"
        sSql = sSql & " where FYear = " & CurYear
        sSql = sSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        ' A stop request makes this return False, which ends OnMyTranProc before the remaining
        ' exports.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' This count is passed to the account, balance and voucher exports. OnMyTranProc also sets
        ' it before any file is exported, so those exports get it even when the category file is
        ' not selected.
        iMaxProjectCount = 1
        ' DISTINCT over constants yields exactly one fixed category row when GLItemCs has any row
        ' for the year, and none otherwise.
        sSql = "SELECT  distinct 'XM' "
        sSql = sSql & ",'项目核算' from GLItemCs"
        sSql = sSql & " where fYear=" & CurYear
        sSql = sSql & " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = ""
        ' The code joins class id and item id with "-", so class 3 and item 15 give "3-15". The
        ' balance and voucher queries build the same code so their rows match these items. Only
        ' items with FItemSub=1 are exported.
        sSql = "select 'XM',convert(varchar(255),t.FItemClsId) + '-' + convert(varchar(255),c.FItemId)"
        sSql = sSql & ",t.FItemClsName + '-' + c.FItemName,'',1,1"
        sSql = sSql & " from GLItemCs t"
        sSql = sSql & " Inner Join GLItemOb c on c.FYear=t.FYear and c.FItemClsId=t.FItemClsId "
        sSql = sSql & " where  t.FYear='" & CurYear & "'"
        sSql = sSql & " And  c.FItemSub=1"
        sSql = sSql & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = "SELECT a.FAcctId"
        sSql = sSql & ",a.FAcctName"
        sSql = sSql & ",a.FAcctCls"
        sSql = sSql & ",a.FBalDC"
        sSql = sSql & ",case when ISNULL(c.FAcctId,0)=0 then 0 else 1 end"
        sSql = sSql & ",case when ISNULL(c.FAcctId,0)=0 then '' else 'XM' end"
        sSql = sSql & " from GLAcct a"
        ' Accounts that appear in GLAItem for the year get flag 1 and category 'XM'. All other
        ' accounts get 0 and an empty category.
        sSql = sSql & " Left Join ( Select distinct FAcctId from GLAItem where FYear=" & CurYear & ") c on c.FAcctId = a.FAcctId"
        sSql = sSql & " where a.FYear=" & CurYear
        sSql = sSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Two modes, chosen by OnIsZZGLBal. The per-period mode writes account-level totals for every
    ''' period. The other mode writes opening balances for BegPeriod only, split by category code.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod
                ' For each period, amount rows from GLBal (currency '*', no item class) and
                ' quantity rows from GLBalAmt are merged with UNION ALL. They are summed per
                ' account, with the period number as the second column.
                sSql = "select FAcctID,"
                sSql = sSql & i
                sSql = sSql & ",SUM(b.fBal),SUM(b.fQty)"
                sSql = sSql & ",SUM(b.jffsje),SUM(b.dffsje)"
                sSql = sSql & ",SUM(b.jffssl),SUM(b.dffssl)"
                sSql = sSql & " from ("
                sSql = sSql & " SELECT y.FAcctId "
                sSql = sSql & ",y.FBStartBal as fBal"
                sSql = sSql & ",0 as fQty"
                sSql = sSql & ",y.FDebit as jffsje"
                sSql = sSql & ",y.FCredit as dffsje"
                sSql = sSql & ",0 as jffssl ,0 as dffssl"
                sSql = sSql & " FROM GLBal y "
                sSql = sSql & " where y.FYear=" & CurYear
                sSql = sSql & " and y.FTerm=" & i
                sSql = sSql & " and y.FCyId='*'"
                sSql = sSql & " and y.FItemClsId = 0 "
                sSql = sSql & " union all"
                sSql = sSql & " SELECT y.FAcctId"
                sSql = sSql & ",0 as fBal"
                sSql = sSql & ",y.FStartBal as fQty"
                sSql = sSql & ",0 as jffsje"
                sSql = sSql & ",0 as dffsje"
                sSql = sSql & ",y.FDebit as jffssl "
                sSql = sSql & ",y.FCredit as dffssl"
                sSql = sSql & " FROM GLBalAmt y "
                sSql = sSql & " where y.FYear=" & CurYear
                sSql = sSql & " and y.FTerm=" & i
                sSql = sSql & " and y.FItemClsId = 0 "
                sSql = sSql & " ) b "
                sSql = sSql & " group by FAcctId"
                sSql = sSql & " order by 1,2"

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "select FAcctID,fCustCode,SUM(fBal),SUM(fQty)"
            sSql = sSql & " from ("
            sSql = sSql & " SELECT y.FAcctId "
            ' Rows with no item class get an empty code. The others get "class-item" in the same
            ' format as the category export.
            sSql = sSql & ",case when ISNULL(y.FItemClsId,0)=0 then '' else convert(varchar(255),y.FItemClsId) + '-' + convert(varchar(255),y.FItemId) end as fCustCode"
            sSql = sSql & ",y.FBStartBal as fBal"
            sSql = sSql & ",0 as fQty"
            sSql = sSql & " FROM GLBal y "
            sSql = sSql & " where y.FYear=" & CurYear
            sSql = sSql & " and y.FTerm=" & BegPeriod
            sSql = sSql & " and y.FCyId='*'"
            ' Keeps account-level rows with class 0 and rows for a specific item. Rows with a
            ' class but item '*' are left out.
            sSql = sSql & " and ((y.FItemClsId <> 0 and y.FItemId <>'*') or y.FItemClsId = 0) "
            sSql = sSql & " union all"
            sSql = sSql & " SELECT y.FAcctId"
            sSql = sSql & ",case when ISNULL(y.FItemClsId,0)=0 then '' else convert(varchar(255),y.FItemClsId) + '-' + convert(varchar(255),y.FItemId) end as fCustCode"
            sSql = sSql & ",0 as fBal"
            sSql = sSql & ",y.FStartBal as fQty"
            sSql = sSql & " FROM GLBalAmt y "
            sSql = sSql & " where y.FYear=" & CurYear
            sSql = sSql & " and y.FTerm=" & BegPeriod
            sSql = sSql & " and ((y.FItemClsId <> 0 and y.FItemId <>'*') or y.FItemClsId = 0) "
            sSql = sSql & " ) b "
            sSql = sSql & " group by fAcctId,fCustCode"
            sSql = sSql & " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines for CurYear between BegPeriod and EndPeriod. When a matching GLVchItm
    ''' row exists, its amounts replace the line's amounts. FDC=1 fills the debit columns and any
    ''' other value fills the credit columns. For example, FDC=1 with FBBal 100 and no item row
    ''' gives debit 100 and credit 0.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = "SELECT v.FUniqNum"
        sSql = sSql & ",v.Fdate"
        sSql = sSql & ",v.FTerm"
        sSql = sSql & ",t.FVchClsWd"
        sSql = sSql & ",v.FVchNum"
        sSql = sSql & ",v.FAppeNum"
        sSql = sSql & ",v.FAcctID"
        sSql = sSql & ",case when IsNull(i.FItemClsId,0)=0  then '' else convert(varchar(255),i.FItemClsId) + '-' + convert(varchar(255),i.FItemId) end"
        sSql = sSql & ",v.Fdigest"
        sSql = sSql & ",case when v.FDC=1 then (case when IsNull(i.FItemClsId,0)=0  then v.FBBal else i.FBBal end) else 0 end"
        sSql = sSql & ",case when v.FDC=1 then 0 else (case when IsNull(i.FItemClsId,0)=0  then v.FBBal else i.FBBal end) end"
        sSql = sSql & ",case when v.FDC=1 then (case when IsNull(i.FItemClsId,0)=0  then v.FAmount else i.FAmount end) else 0 end"
        sSql = sSql & ",case when v.FDC=1 then 0 else (case when IsNull(i.FItemClsId,0)=0  then v.FAmount else i.FAmount end) end"
        sSql = sSql & ",v.FPreparer"
        sSql = sSql & ",v.FEntryId"
        sSql = sSql & " From GLVch v"
        sSql = sSql & " Inner join GLVchCls t on v.FYear=t.FYear and v.FVchClsId=t.FVchClsId"
        sSql = sSql & " Left  join GLVchItm i on v.FYear=i.FYear and v.FUniqNum=i.FUniqNum and v.FEntryId=i.FEntryID"
        sSql = sSql & " where v.FYear=" & CurYear
        sSql = sSql & " and (v.FTerm between " & BegPeriod & " and " & EndPeriod & ")"
        ' Orders by date, voucher class word, voucher number and entry id: columns 2, 4, 5 and 15
        ' of the select list.
        sSql = sSql & " order by 2,4,5,15"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean

        ' Val turns the enum value into a number before it is looked up among the selected file
        ' types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads FParamData for one parameter id from SysSet in the current account database, and
    ''' returns "" when there is no row. The id's quotes are doubled so it stays one literal. The
    ''' call overwrites the shared client's connection and command text.
    ''' </summary>
    Private Function XMF_Option(ByVal sItem As String) As String

        Dim sSql As String = "", rs8 As System.Data.DataTable
        Dim vCur As String = ""
        Dim strField As String = "FParamData"
        sSql = "select " & strField & " from SysSet "
        sSql = sSql & " where FParamId = '" & Replace(sItem, "'", "''") & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        rs8 = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(rs8) OrElse rs8.Rows.Count = 0 Then
            XMF_Option = ""
        Else
            XMF_Option = rs8.Rows(0).Item(0)
        End If

    End Function


    ''' <summary>
    ''' Wraps a field in the null replacement for the current database type, with "0" as the default
    ''' replacement.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
