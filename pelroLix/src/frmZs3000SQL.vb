' Imports the accounting-database to exchange-file export form for a SQL Server accounting
' package. The user names a server, and the form lists the company databases on it as tree nodes.
' Selecting a node loads its fiscal years and periods. Running the transfer visits each checked
' node, points the shared connection string `m_sConn` at that database and starts the base batch.
' The batch calls `OnMyTranProc`, which writes each enabled export file in a fixed order, sharing
' the year and period fields and the progress object `pAvi`.
Imports System.Environment
Imports System.IO
Imports p8Form.frmP8Form
Imports CommLib
Imports SysProg
Imports System.Data.OleDb

Partial Public Class frmZs3000SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class in OnP8Start; its MyP8Client is the one query client
    ''' that every method here reuses, by changing ConnectionString and CommandText before each
    ''' call.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Tree-node DataRow of the account set currently loaded or being exported; column 2 holds the
    ''' database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; every export step checks xStoped on it and advances
    ''' it with xAddStep.
    ''' </summary>
    Dim pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range start from the shared values and are reloaded from them at the start
    ''' of OnMyTranProc; OnLoadPeriod overwrites CurYear with the form's start year.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string of the selected company database, set by iniTranPar or OnLoadTreeItem;
    ''' SD_Option, OnLoadYear and OnLoadPeriod all depend on it being set first.
    ''' </summary>
    Dim m_sConn As String
    Private sVersion As String
    Private BegDate As String
    Private EndDate As String
    Dim mDBName As String = ""

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' The base start runs once with Nothing and then again with the filled settings: database
    ''' collection, the financial export set only, and SQL Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        With mFormInfo
            .eCollectType = CommLib.clsComm.eCollectType.DataBase
            .IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
            .IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        End With
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' 搜索系统中是否存在本软件
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As ArrayList
        '至商Win2000+V6

        Dim pHtable As New Hashtable
        Dim AplArray As New ArrayList
        Dim dbpath, mypara As String
        dbpath = "" : mypara = ""
        ' An empty result means no matching uninstall entry was found, and the method returns an
        ' empty list.
        sName = clsComm.xGetUninstall("*至商*")
        If sName <> "" Then
            dbpath = clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\winsale.exe", "Path", "")
            ' The entry key is replaced by its registry DisplayName, which becomes the single
            ' hashtable returned, with an empty sPara.
            sName = clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
            With pHtable
                .Add("sName", sName)
                .Add("sPara", mypara)
            End With
            AplArray.Add(pHtable)
        End If

        Return AplArray
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHandle
        Dim bAutoStart As Boolean = False
        Dim sDatabaseName As String
        ' With no start parameter the local machine name is offered as the server, but auto-start
        ' stays False; any given parameter becomes the server name and returns True.
        If StartPara = "" Then
            sDatabaseName = System.Net.Dns.GetHostName
            If sDatabaseName <> "" Then
                cobServer.Text = sDatabaseName
            End If
        Else
            sDatabaseName = StartPara
            cobServer.Text = sDatabaseName
        End If
        If StartPara <> "" Then Return True
        Return bAutoStart
ErrHandle:
        Return bAutoStart
    End Function
    ''' <summary>
    ''' Lists the company databases recorded in the STDataBase table of the server's master
    ''' database, returning one AcctData row per non-empty ID.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandle
        Dim sSqlConn As String, sSQL As String
        Dim I As Integer
        Dim TT_Acct As New DataTable
        Dim AcctData, aa As New DataTable
        Dim NewRow As DataRow

        ' When the server box is empty, the method exits with this empty, column-less table.
        OnLoadAcct = TT_Acct
        If cobServer.Text = "" Then
            ModPub.MsgBox("请输入服务器名称!", MsgBoxStyle.Information)
            Exit Function
        End If
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            If bolConWithServer = True Then
                ' With bolConWithServer set, the server box text alone addresses the server;
                ' otherwise IP, instance and port are used. The same choice recurs in iniTranPar
                ' and OnLoadTreeItem.
                sSqlConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                sSqlConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then

        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns Then

        End If
        sSQL = "select ID" & _
               ",DBName" & _
               " from STDataBase " & _
               " order by ID"
        With mFormInfo.MyP8Client
            .ConnectionString = sSqlConn
            .CommandText = sSQL
            TT_Acct = .GetDataTable
        End With

        ' The AcctData column order matters: OnLoadTree reads column 7 (DispName) as the node
        ' text, and the export code reads column 2 (Database) as the database name.
        OnLoadAcct = New DataTable
        With OnLoadAcct
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("UID")
            .Columns.Add("PWD")
            .Columns.Add("DispName")
        End With

        If IsNothing(TT_Acct) OrElse TT_Acct.Rows.Count = 0 Then
            ModPub.MsgBox("至商2000+财务软件帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        For I = 0 To TT_Acct.Rows.Count - 1
            ' Rows with an empty ID are skipped. The database name fills both ZtName and Database,
            ' and the display text is ID and name joined by a bar, e.g. "3|Sales".
            If clsComm.xFormat(TT_Acct.Rows(I).Item(0)) <> "" Then
                NewRow = OnLoadAcct.NewRow
                NewRow("ZtBh") = clsComm.xFormat(TT_Acct.Rows(I).Item(0))
                NewRow("ZtName") = clsComm.xFormat(TT_Acct.Rows(I).Item(1))
                NewRow("Database") = clsComm.xFormat(TT_Acct.Rows(I).Item(1))
                NewRow("ServerName") = cobServer.Text
                NewRow("DBType") = m_DataBaseType
                NewRow("UID") = txtUID.Text
                NewRow("PWD") = txtPWD.Text
                NewRow("DispName") = clsComm.xFormat(TT_Acct.Rows(I).Item(0)) & "|" & clsComm.xFormat(TT_Acct.Rows(I).Item(1))
                OnLoadAcct.Rows.Add(NewRow)
            End If
        Next
        Exit Function
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Alternative loader for the AcctMore load type: asks DBExpand for databases using the
    ''' "PeriodCustom" table name and numbers them in order.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHandle
        Dim I As Integer
        Dim vData As DataTable = New DataTable
        Dim Rst As ArrayList = New ArrayList
        Dim AcctData, aa As DataTable
        Dim NewRow As DataRow

        AcctData = New DataTable
        With AcctData
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("UID")
            .Columns.Add("PWD")
            .Columns.Add("DispName")
        End With
        OnLoadAcctMore = AcctData

        Rst = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "PeriodCustom")

        ' Only the first element of the returned list is read, as a DataTable of database names.
        If CType(Rst(0), DataTable).Rows.Count = 0 Then
            ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        For I = 0 To CType(Rst(0), DataTable).Rows.Count - 1
            NewRow = AcctData.NewRow
            ' Numbers are the one-based row index padded to three digits, so the first database
            ' becomes "001" and shows as "001|name".
            NewRow("ZtBh") = Format(I + 1, "000")
            NewRow("ZtName") = CType(Rst(0), DataTable).Rows(I).Item(0)
            NewRow("Database") = CType(Rst(0), DataTable).Rows(I).Item(0)
            NewRow("ServerName") = cobServer.Text
            NewRow("DBType") = m_DataBaseType
            NewRow("UID") = txtUID.Text
            NewRow("PWD") = txtPWD.Text
            NewRow("DispName") = Format(I + 1, "000") & "|" & CType(Rst(0), DataTable).Rows(I).Item(0)
            AcctData.Rows.Add(NewRow)
        Next
        Exit Function
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Fills the year range from the distinct FiscalYear values in PeriodCustom of the selected
    ''' database, so m_sConn must already point there.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrHandle
        Dim T_max, T_min As Integer

        MyBase.OnLoadYear(0, 0)
        Dim TT_Year As DataTable
        Dim mSQL As String = ""

        ' The SystemOption entry Iniover must be non-empty, meaning the account set has been
        ' opened; otherwise the years are left cleared.
        If SD_Option("Iniover") = "" Then
            ModPub.MsgBox("该帐套尚未开帐!", MsgBoxStyle.Critical)
            Exit Function
        End If
        mSQL = "Select distinct FiscalYear"
        mSQL = mSQL & " from PeriodCustom"
        mSQL = mSQL & " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_sConn
            .CommandText = mSQL
            TT_Year = .GetDataTable
        End With
        If IsNothing(TT_Year) OrElse TT_Year.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The query is sorted ascending, so the first row gives the minimum year and the last
            ' row the maximum. On no rows both stay 0 and the base receives 0 to 0.
            T_min = TT_Year.Rows(0).Item(0)
            T_max = TT_Year.Rows(TT_Year.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(T_min, T_max)
        Exit Function
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the distinct periods whose StartDate begins with the current start year, after
    ''' clearing the base period list.
    ''' </summary>
    Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrHandle
        Dim TT As ArrayList
        Dim I As Integer
        Dim TT_data As DataTable
        Dim mSQL As String = ""

        MyBase.OnLoadPeriod(Nothing)
        TT_data = New DataTable
        TT = New ArrayList

        CurYear = mFormInfo.iBegYear

        mSQL = "Select distinct period "
        mSQL = mSQL & " from PeriodCustom"
        ' Matches on the first four characters of StartDate, so StartDate is expected to start
        ' with the four-digit year.
        mSQL = mSQL + " where left(StartDate,4)=" & CurYear
        mSQL = mSQL & " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_sConn
            .CommandText = mSQL
            TT_data = .GetDataTable
        End With
        If IsNothing(TT_data) OrElse TT_data.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For I = 0 To TT_data.Rows.Count - 1
                TT.Add(TT_data.Rows(I).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(TT)
        Exit Function
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Walks the tree depth-first. Each checked node without children whose Tag is a DataRow is
    ''' exported through iniTranPar; every other node is searched recursively.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        '分布转换的一个实现
        Dim node As Windows.Forms.TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(node)

            Else
                GetNode(node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account-set transfer: takes the database from the node's row and the company
    ''' name from the node text after the bar, so "001|Sales" gives "Sales", then runs the base
    ''' batch against that database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        ' The client's connection is switched here so that the base batch, and the OnMyTranProc it
        ' drives, query this database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Validates input, creates the single-bar progress object with the base step count, exports
    ''' every checked account set, and then signals completion of the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Return False

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep((pStep.OnGetSetp))

        GetNode(TVItems)

        Call MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Rebuilds the tree with one top-level node per account set, choosing the loader by load type;
    ''' each node shows DispName and carries its full AcctData row as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandle
        Dim tNode As Windows.Forms.TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim TT_Acct As DataTable = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            TT_Acct = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            TT_Acct = OnLoadAcctMore()
        End If
        Dim K As Integer
        For K = 0 To TT_Acct.Rows.Count - 1
            tNode = TVItems.Nodes.Add(TT_Acct.Rows(K)(7))
            tNode.Tag = TT_Acct.Rows(K)
        Next
        TVItems.ExpandAll()
        ' Selects the first account set, presumably raising OnLoadTreeItem so years and periods
        ' load for it.
        OnSelectFristAcct(TVItems)

        Exit Sub
ErrHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' For an account-set node, sets m_sConn to that database, then reloads years and periods. It
    ''' uses the stored short company name as the customer name, or the node text when that is
    ''' empty.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSQL As String = "" '初始化SQL

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
            If SD_Option("CO_ShortName") = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = SD_Option("CO_ShortName")
            End If


        Else
        End If

    End Sub

    ''' <summary>
    ''' Runs the export for one account set. It writes the definition file with a period count of
    ''' EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12. It then runs each selected financial
    ''' file in a fixed order.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean


        Dim sFilePath As String

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' Each step runs only if its file type is selected. The first failing step returns
            ' False, which skips OnExportOK.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function '会计期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function '核算类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function '核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function    '余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function '凭证
        End If

        mExportClass.OnExportOK()
        Return True

    End Function

    ''' <summary>
    ''' Exports period number, start date and end date for the periods of the current year, matched
    ''' by the leading year characters of StartDate.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim mSQL As String
        mSQL = ""
        OnTranPeriod = False
        mSQL = "select period"
        mSQL = mSQL & ",StartDate"
        mSQL = mSQL & ",EndDate"
        mSQL = mSQL + " from PeriodCustom "
        mSQL = mSQL + " where left(StartDate,4)=" & CurYear
        mSQL = mSQL & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim mSQL As String
        mSQL = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim mSQL As String
        mSQL = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, mSQL, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Exports accounts with NodeIndex above 0 and codes longer than five characters. The fifth
    ''' code character serves as the class, and the direction is 1 when that character is 1 or 4 and
    ''' -1 otherwise.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim mSQL As String
        mSQL = ""
        OnTranAccount = False

        mSQL = "SELECT  SelfID"
        mSQL = mSQL & ",ShortName"
        mSQL = mSQL & ",substring(SelfID,5,1)"
        mSQL = mSQL & ",case when substring(SelfID,5,1)=1 or substring(SelfID,5,1)=4 then 1 else -1 end "
        mSQL = mSQL & ",0 "
        mSQL = mSQL & " FROM AccountInfo "
        mSQL = mSQL & " where NodeIndex>0 and len(SelfID)>5"
        mSQL = mSQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function


    Private Function OnTranGLBal() As Boolean
        Dim I As Integer
        Dim mSQL, mSQLStart As String
        mSQLStart = ""
        mSQL = ""
        OnTranGLBal = False
        ' In this mode one export is made per period, and the append flag is False only for the
        ' first period, so later periods add to the same file.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For I = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQLStart, pAvi, I > BegPeriod) Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            mSQL = "SELECT a.SelfID "
            ' The opening balance column name is SumTo plus the four-digit year and two-digit
            ' start period; BegPeriod 3 gives a name ending in "03".
            mSQL = mSQL & ",a.SumTo" & Format(CurYear, "0000") & Format(BegPeriod, "00")
            mSQL = mSQL & ",0"
            ' The first part takes the stored balance of leaf accounts, those that no account
            ' names as parent.
            mSQL = mSQL & " FROM AccountInfo a left join AccountInfo b on a.SelfID=b.ParentID"
            mSQL = mSQL & " where a.NodeIndex>0 and len(a.SelfID)>5 and b.selfid is null "
            mSQL = mSQL & " Union All"
            ' The second part gives each parent account the sum of its direct children's balances,
            ' joined through ParentID.
            mSQL = mSQL & " SELECT a.SelfID "
            mSQL = mSQL & ",sum(b.SumTo" & Format(CurYear, "0000") & Format(BegPeriod, "00") & ")"
            mSQL = mSQL & ",0"
            mSQL = mSQL & " from AccountInfo a ,AccountInfo b"
            mSQL = mSQL & " Where a.NodeIndex > 0 And Len(a.SelfID) > 5 And b.ParentID = a.SelfID"
            mSQL = mSQL & " group by a.SelfID"
            mSQL = mSQL & " Order by a.SelfID "
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Exports voucher lines for the chosen period range and year, joining each detail line to its
    ''' bill master on BillID and Date to get the summary text.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim mSQL As String
        mSQL = ""
        OnTranGLVoucher = False

        mSQL = "SELECT distinct m.BillDetailID"
        mSQL = mSQL & ",m.[Date]"
        mSQL = mSQL & ",m.period"
        mSQL = mSQL & ",''"
        mSQL = mSQL & ",m.BillID"
        mSQL = mSQL & ",0"
        mSQL = mSQL & ",m.AccountID"
        mSQL = mSQL & ",k.summary"
        ' SumTo is handled as text: a leading minus sign sends the value to the credit column, so
        ' "-12.5" gives debit 0 and credit 12.5000, while "30" gives debit 30 and credit 0.
        mSQL = mSQL & ",case when left(m.SumTo,1)='-' then 0 else cast(m.SumTo as decimal(18,4)) end "
        mSQL = mSQL & ",case when left(m.SumTo,1)='-' then cast(right(m.SumTo,len(m.SumTo)-1) as decimal(18,4)) else 0 end"
        mSQL = mSQL & ",0"
        mSQL = mSQL & ",0"
        mSQL = mSQL & ",''"
        mSQL = mSQL & " FROM BillDetailAccount m INNER JOIN"
        mSQL = mSQL & " BillMasterAll k ON m.BillID = k.BillID AND"
        mSQL = mSQL & " m.[Date] = k.[Date]"
        mSQL = mSQL & " WHERE m.period between " & BegPeriod & " and " & EndPeriod
        mSQL = mSQL & " and m.FiscalYear = " & CurYear
        ' Ordering by columns 3, 4 and 5 groups lines by period, then by the empty fourth column,
        ' then by bill ID.
        mSQL = mSQL & " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' True when the given export file type is in the list selected for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Reads one SystemOption SubValue by name, doubling quotes in the key, and returns "" when no
    ''' row exists. It also leaves the shared client pointed at m_sConn.
    ''' </summary>
    Private Function SD_Option(ByVal sKey As String) As String
        Dim sSQL As String

        sSQL = "Select SubValue from SystemOption where subname= '" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.GetDataTable()
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return ""
        Return dt.Rows(0).Item(0)

    End Function
    ''' <summary>
    ''' Wraps a field in the database-specific null-replacement expression, defaulting to "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
