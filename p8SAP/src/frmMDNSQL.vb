' Lists the company databases on a SQL Server instance and exports their financial data to files
' through the shared export class. Company tables are reached through a "Company$Table" prefix
' that fn_TBName builds. OnLoadTree fills the tree with one node per company database and tags
' each node with its row. Selecting a node (OnLoadTreeItem) or processing a checked node
' (iniTranPar) sets m_sConn, mDBName and m_CompanyName, and every later query depends on these
' three. OnMyTranProc runs the export steps in a fixed order and stops at the first one that fails
' or is stopped.
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports p8Form.frmP8Form
Public Class frmMDNSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base form. Its MyP8Client is one shared client whose
    ''' ConnectionString is switched between master and the chosen company database by the loading
    ''' and export methods.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account currently being viewed or exported. Column 1 holds the display name and
    ''' column 2 the database name.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. OnMyTranProc and every export step call it, so it
    ''' must exist before they run.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' These three start from the globals and are read again from them in OnMyTranProc.
    ''' OnLoadPeriod sets BegPeriod to 1 and EndPeriod to 12.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Selected export groups. OnMyTranProc exports financial files only when this contains the
    ''' financial entry.
    ''' </summary>
    Private iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed to the account, balance and voucher exports. If
    ''' the project type step is not selected, it keeps its previous value.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string to the current company database. fn_CompanyName, fn_Check and OnLoadYear
    ''' open it.
    ''' </summary>
    Private m_sConn As String

    Private BegDate As String
    Private EndDate As String
    ''' <summary>
    ''' Database name of the current account, taken from column 2 of its tree row.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Result of the database search. Element 0 is a DataTable whose first column holds the
    ''' matching database names.
    ''' </summary>
    Private SvAcct As New ArrayList
    Private m_Flag As Boolean
    ''' <summary>
    ''' Table-name prefix of the current company, used by fn_TBName. When it is empty, tables are
    ''' named without a prefix.
    ''' </summary>
    Private m_CompanyName As String


    ''' <summary>
    ''' Limits the form to database collection, the financial export group and SQL Server. The
    ''' settings are applied by the second base call.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' No search is offered, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Dim arr As New ArrayList

        Return arr


    End Function
    ''' <summary>
    ''' Automatic search is not supported, so the result is always False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Renamed
        Return False
Exit Function
Err_Renamed:

    End Function
    ''' <summary>
    ''' Builds the account table from every database that xSQL_FindDB matches on "%Company
    ''' Information". The company names are read with one UNION ALL query run from master. Returns
    ''' Nothing after showing a message when nothing is found or an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_Renamed
        Dim iMaxCount As Integer
        Dim vData As DataTable
        Dim DataTable As DataTable
        Dim sDBName As String
        Dim dr As DataRow
        Dim DataTable1 As DataTable = Nothing
        ' The result is preset to Nothing, so the Exit Function on the empty path returns Nothing.
        OnLoadAcct = DataTable1
        ' A server name from the combo box is used when bolConWithServer is set. Otherwise the IP,
        ' instance and port boxes are used.
        If bolConWithServer Then
            sDBName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        Else
            sDBName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        End If
        mFormInfo.MyP8Client.ConnectionString = sDBName
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "%Company Information", 0)
        iMaxCount = CType(SvAcct(0), DataTable).Rows.Count
        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")
        ' With no matching databases, the code falls through to the message at the end and returns
        ' Nothing.
        If iMaxCount > 0 Then
            Dim CompanySQL As String
            CompanySQL = ""
            Dim num3 As Integer = iMaxCount - 1
            Dim x As Integer = 0
            Do While (x <= num3)
                ' m_sConn must point at this database before fn_CompanyName runs, because that
                ' function opens its own client on m_sConn. OnLoadTreeItem and iniTranPar set both
                ' again for the chosen database.
                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CType(CType(SvAcct(0), DataTable).Rows(x).Item(0), String), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CType(CType(SvAcct(0), DataTable).Rows(x).Item(0), String), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
                End If
                m_CompanyName = fn_CompanyName(CType(CType(SvAcct(0), DataTable).Rows(x).Item(0), String))
                If (x <> 0) Then CompanySQL = CompanySQL & ControlChars.CrLf & " Union All " & ControlChars.CrLf
                ' Doubling quotes keeps a database name valid as a literal, for example O'Hara
                ' becomes 'O''Hara'.
                CompanySQL = CompanySQL & "  select distinct '" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(x).Item(0)), "'", "''") & "'"
                CompanySQL = CompanySQL & ",name"
                ' The closing bracket is doubled so the name stays one identifier. With company
                ' Acme this reads [db].dbo.[Acme$Company Information].
                CompanySQL = CompanySQL & " FROM [" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(x).Item(0)), "]", "]]") & "].dbo." & fn_TBName("Company Information", m_CompanyName)
                x += 1
            Loop
            CompanySQL += " order by 1"
            ' The union uses three-part names, so it runs from the master connection rather than
            ' from any one company database.
            mFormInfo.MyP8Client.ConnectionString = sDBName
            mFormInfo.MyP8Client.CommandText = CompanySQL
            DataTable = mFormInfo.MyP8Client.GetDataTable
            If (IsNothing(DataTable) OrElse (DataTable.Rows.Count = 0)) Then
                CommLib.ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
                Return DataTable1
            End If
            Dim num4 As Integer = (DataTable.Rows.Count - 1)
            Dim i As Integer = 0
            Do While (i <= num4)
                ' Rows with an empty database name are skipped. Numbering comes from the result
                ' index, so a skipped row leaves a gap in ZtBh.
                If (CommLib.clsComm.xFormat(DataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "") Then
                    dr = vData.NewRow
                    ' The row index plus one is padded to three digits, so index 6 gives "007" and
                    ' DispName "007|name".
                    dr("ZtBh") = (i + 1).ToString("000")
                    dr("ZtName") = CommLib.clsComm.xFormat(DataTable.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dr("Database") = CommLib.clsComm.xFormat(DataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    ' ServerName is always the combo box text, even when the IP fields were used
                    ' to connect.
                    dr("ServerName") = Me.cobServer.Text
                    dr("DBType") = m_DataBaseType
                    dr("DispName") = (i + 1).ToString("000") & "|" & CommLib.clsComm.xFormat(DataTable.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vData.Rows.Add(dr)
                End If
                i += 1
            Loop
            Return vData
        End If
        CommLib.ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical, "")
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return DataTable1
    End Function
    ''' <summary>
    ''' Lists every non-system database that has a user table whose name contains "COMPANY
    ''' INFORMATION". The database name is used as both the account name and the database. Queries
    ''' are run from master, as in OnLoadAcct.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_Renamed
        Dim vData As DataTable
        Dim sSQL As String
        Dim sDBName As String
        Dim dr As DataRow
        Dim DataTable As DataTable = Nothing
        Dim CompanyDataTable As DataTable = Nothing
        OnLoadAcctMore = DataTable
        If bolConWithServer Then
            sDBName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        Else
            sDBName = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        End If
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' The names are upper-cased first, so system and sample databases are excluded regardless
        ' of case.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sDBName
        mFormInfo.MyP8Client.CommandText = sSQL
        CompanyDataTable = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If (IsNothing(CompanyDataTable) OrElse (CompanyDataTable.Rows.Count = 0)) Then
            CommLib.ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return DataTable
        End If
        Dim num2 As Integer = (CompanyDataTable.Rows.Count - 1)
        Dim x As Integer = 0
        Do While (x <= num2)
            If (sSQL <> "") Then sSQL = sSQL & ControlChars.CrLf & " union all "
            ' All three columns carry the database name. Only column 0 is read later.
            sSQL = sSQL & " select '" & CommLib.clsComm.xFormat(CompanyDataTable.Rows(x).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' n1"
            sSQL = sSQL & ",'" & CommLib.clsComm.xFormat(CompanyDataTable.Rows(x).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' n2"
            sSQL = sSQL & ",'" & CommLib.clsComm.xFormat(CompanyDataTable.Rows(x).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' n3"
            sSQL = sSQL & " from [" & CommLib.clsComm.xFormat(CompanyDataTable.Rows(x).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "].dbo.sysobjects "
            ' Each database yields one row for each matching table, so a database with several
            ' companies appears several times.
            sSQL = sSQL & " where upper(name) like '%COMPANY INFORMATION%' and type ='U'"
            x += 1
        Loop
        If (sSQL <> "") Then sSQL = sSQL & " order by 1"
        If (sSQL = "") Then
            CommLib.ModPub.MsgBox("无财务软件帐套信息！", MsgBoxStyle.Information, "")
            Return DataTable
        End If
        mFormInfo.MyP8Client.ConnectionString = sDBName
        mFormInfo.MyP8Client.CommandText = sSQL
        CompanyDataTable = mFormInfo.MyP8Client.GetDataTable
        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")
        If (IsNothing(CompanyDataTable) OrElse (CompanyDataTable.Rows.Count = 0)) Then
            CommLib.ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return DataTable
        End If
        Dim num3 As Integer = (CompanyDataTable.Rows.Count - 1)
        Dim i As Integer = 0
        Do While (i <= num3)
            If (CommLib.clsComm.xFormat(CompanyDataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "") Then
                dr = vData.NewRow
                ' Format pads to three digits in the same way as OnLoadAcct, so 12 gives "012".
                dr("ZtBh") = Format((i + 1), "000")
                dr("ZtName") = CommLib.clsComm.xFormat(CompanyDataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dr("Database") = CommLib.clsComm.xFormat(CompanyDataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dr("ServerName") = Me.cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format((i + 1), "000") & "|" & CommLib.clsComm.xFormat(CompanyDataTable.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(dr)
            End If
            i += 1
        Loop
        Return vData
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return DataTable
    End Function

    ''' <summary>
    ''' The arguments are ignored. The year range comes from the distinct starting years in the
    ''' company's Accounting Period table.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iEndYear1 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Renamed
        Dim sSQL As String = ""
        ' The years are sorted, so the first and last rows give the range. When the table is
        ' empty, both years stay 0.
        sSQL = "select  distinct year([Starting Date]) from " & fn_TBName("Accounting Period", m_CompanyName) & " order by 1"
        ' This needs m_sConn and m_CompanyName to be set first, as OnLoadTreeItem does before
        ' calling it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim mTp As DataTable = mFormInfo.MyP8Client.GetDataTable
        If (Not IsNothing(mTp) AndAlso (mTp.Rows.Count <> 0)) Then
            iBegYear = CType(mTp.Rows(0).Item(0), Integer)
            iEndYear1 = CType(mTp.Rows(mTp.Rows.Count - 1).Item(0), Integer)
        Else
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        ' On an empty or missing result both years are still 0 when passed to the base.
        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The argument is ignored. Periods 1 to 12 are always offered, and BegPeriod and EndPeriod are
    ''' reset to that range.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_Renamed
        MyBase.OnLoadPeriod(Nothing)
        Dim iBegYear As Integer

        Dim aryPeriod As New ArrayList
        Dim i As Integer

        iBegYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            aryPeriod.Add(i)
        Next i
        MyBase.OnLoadPeriod(aryPeriod)
        Exit Function
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Clears the tree and adds one node per account row. The loader is chosen by m_eLoadType.
    ''' Afterwards the tree is expanded and the first account is handed to OnSelectFristAcct.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Renamed
        Dim vAcct As DataTable
        MyBase.OnLoadTree(Nothing)

        ' Stored here so that clients created later and the DBType column use the form's database
        ' type.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        vAcct = Nothing
        ' If neither load type matches, or loading returns Nothing after its own message, the tree
        ' stays empty.
        If m_eLoadType = eLoadType.Acct Then
            vAcct = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vAcct = OnLoadAcctMore()
        End If
        If IsNothing(vAcct) Then Exit Sub
        Dim i As Integer
        Dim nodX As TreeNode
        For i = 0 To vAcct.Rows.Count - 1
            ' Column 5 is DispName, for example "003|name". The whole row is kept in Tag for
            ' OnLoadTreeItem and iniTranPar.
            nodX = TVItems.Nodes.Add(vAcct.Rows(i).Item(5))
            nodX.Tag = vAcct.Rows(i)
        Next i
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Makes the clicked account current. It sets the database, display name and connection, then
    ''' reads the company prefix before loading years and periods. Nodes without a DataRow tag are
    ''' ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sZTName As String = ""

        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = CType(vAcct.Item(2), String)
            sCompanyName = CType(vAcct.Item(1), String)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
            End If
            ' The shared client is pointed at the company database so the queries that follow run
            ' there.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' m_CompanyName must be read before OnLoadYear, because the Accounting Period table
            ' name depends on it.
            m_CompanyName = fn_CompanyName(mDBName)
            Me.txtCustName.Text = sCompanyName
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively, because e is late-bound and can be the TreeView or a TreeNode.
    ''' Each checked leaf with a DataRow tag is exported through iniTranPar. Other nodes are
    ''' searched further. The result is True only when a direct child matched.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Node As TreeNode
        For Each Node In e.Nodes
            If Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next Node
    End Function
    ''' <summary>
    ''' Makes a checked account current and starts the base batch for it. The settings are the same
    ''' as in OnLoadTreeItem, but the display name is taken from the node text.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = CType(vAcct.Item(2), String)
        If (InStr(e.Text, "|") > 0) Then
            ' The part after the bar is used, so "003|Acme Ltd" gives "Acme Ltd". Only the second
            ' piece is kept when the text has more bars.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "auto translate=false")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        m_CompanyName = fn_CompanyName(mDBName)
        ' The connection and company prefix are already set, so the batch works on this account.
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns early when the base input check fails. Otherwise it sets up the progress bar,
    ''' exports each checked account, then finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not (MyBase.OnCheckInput) Then
            Exit Function
        End If
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStep As New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep, so each xAddStep in the export steps advances one
        ' of these steps.
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Exports the definition file, then each selected financial file in order. It returns True
    ''' only when every selected step succeeded and OnExportOK has been called.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        ' The year and period range are reread from the globals so the export uses the latest
        ' selection, not the OnLoadPeriod defaults.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod


        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")) Then
            Exit Function
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            ' Project types run before accounts, balances and vouchers because this step resets
            ' iMaxProjectCount, which those steps pass on.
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
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. It returns False on failure or when the user
    ''' stops the progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False
        If Not (mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client)) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False
        ' Reset before the export so later steps do not reuse a count left from the previous
        ' account.
        iMaxProjectCount = 0
        ' An empty SQL string is passed, so the export class supplies the data for this file type.
        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "")) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False
        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "")) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts from the company's G_L Account table. The columns are number,
    ''' name, first digit as a class, a direction flag and 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "select no_"
        sSQL = sSQL & ",name"
        sSQL = sSQL & ",left(no_,1)"
        ' The direction is 1 for accounts starting with 1 or 4 and -1 otherwise. For example, 1001
        ' gives class 1 and direction 1, while 2202 gives class 2 and direction -1.
        sSQL = sSQL & ",case when left(no_,1)=1 OR LEFT(no_,1)=4 then 1 else -1 end "
        sSQL = sSQL & ",0 "
        sSQL = sSQL & " from " & fn_TBName("G_L Account", m_CompanyName)
        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "")) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Exports opening balances. Either the export class builds them period by period, or they are
    ''' summed here from G_L Entry up to the start of BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String
        Dim b As Integer
        sSQL = ""
        OnTranGLBal = False
        ' In this branch the balance file is exported once per period. The boolean argument is
        ' False only for the first period. One progress step is added after the last period.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            b = BegPeriod
            Dim num2 As Integer = EndPeriod
            Do While (b <= num2)
                sSQL = ""
                If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (b > BegPeriod), 1, "")) Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    Exit Function
                End If
                b += 1
            Loop
            pAvi.xAddStep()
        Else
            sSQL = ""
            ' Starting at period 1 means the opening balance holds only entries from years before
            ' CurYear.
            If (BegPeriod = 1) Then
                sSQL = "select [g_l account no_]"
                ' Net debit is multiplied by the direction flag. A 2xxx account with debit 500 and
                ' credit 200 gives 300 * -1 = -300.
                sSQL = sSQL & " ,(sum([Debit Amount])-sum([Credit Amount]))*(case when left([g_l account no_],1)=1 or left([g_l account no_],1)=4 then 1 else -1 end)"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & "  from " & fn_TBName("G_L Entry", m_CompanyName)
                sSQL = sSQL & "  where year([posting date])<" & CurYear
                sSQL = sSQL & "  group by [g_l account no_]"
            Else
                sSQL = "select [g_l account no_]"
                sSQL = sSQL & " ,(sum([Debit Amount])-sum([Credit Amount]))*(case when left([g_l account no_],1)=1 or left([g_l account no_],1)=4 then 1 else -1 end)"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & "  from " & fn_TBName("G_L Entry", m_CompanyName)
                sSQL = sSQL & "  where year([posting date])<" & CurYear
                ' For BegPeriod 4, entries from January to March of CurYear are added to all
                ' earlier years.
                sSQL = sSQL & "  or (month([posting date])<" & BegPeriod & " and year([posting date])=" & CurYear & ")"
                sSQL = sSQL & "  group by [g_l account no_]"
            End If
            sSQL = sSQL & ControlChars.CrLf & "order by 1"
            If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "")) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports one voucher line per G_L Entry row of CurYear whose month lies between BegPeriod and
    ''' EndPeriod. Unused columns are filled with empty strings or zeros in the layout the export
    ''' class expects.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String
        sSQL = ""
        OnTranGLVoucher = False
        sSQL = ""
        sSQL = sSQL & " select ''"
        sSQL = sSQL & ",[posting date] "
        sSQL = sSQL & ",MONTH([posting date]) "
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",[Voucher No_] "
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",[G_L Account No_]"
        sSQL = sSQL & ",[Description]"
        sSQL = sSQL & ",[Debit Amount]"
        sSQL = sSQL & ",[Credit Amount]"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",[User ID]"
        sSQL = sSQL & " from " & fn_TBName("G_L Entry", m_CompanyName)
        sSQL = sSQL & " where year([posting date])=" & CurYear
        sSQL = sSQL & " and month([posting date]) between " & BegPeriod & " and " & EndPeriod
        ' The rows are sorted by month, then voucher number, account and posting date, so each
        ' voucher's lines stay together.
        sSQL = sSQL & " order by 3,4,5,7,2"
        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "")) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the given file type is in the selected export file list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns True when selecting the field from the table on m_sConn gives an empty Exec result.
    ''' Any error leaves it False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_Renamed
        Dim lClient As New CommLib.P8Client(m_DataBaseType)
        Dim sSQL As String

        fn_Check = False
        sSQL = " select " & sField & " from " & sTable
        lClient.ConnectionString = m_sConn
        lClient.CommandText = sSQL
        Return (lClient.Exec = "")
        Exit Function
Err_Renamed:
    End Function
    ''' <summary>
    ''' Reads the name from the database's company table using m_sConn, so m_sConn must already
    ''' point at a reachable database.
    ''' </summary>
    Private Function fn_CompanyName(ByVal sDBName As String) As String
        Dim lClient As New CommLib.P8Client(m_DataBaseType)
        Dim sSQL As String
        sSQL = " select name from [" & sDBName & "].dbo.company"
        lClient.ConnectionString = m_sConn
        lClient.CommandText = sSQL
        Return CStr(lClient.GetValue())
    End Function
    ''' <summary>
    ''' Builds a bracketed table name. Company "Acme" and "G_L Entry" give [Acme$G_L Entry], and an
    ''' empty company gives [G_L Entry].
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sCompanyName As String = "") As String
        Dim a As String = ""
        If (sCompanyName <> "") Then
            a = "[" & sCompanyName & "$" & sTableName & "]"
        Else
            a = "[" & sTableName & "]"
        End If
        Return a
    End Function
End Class
