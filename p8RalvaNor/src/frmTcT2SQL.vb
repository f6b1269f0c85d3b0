' Reads general-ledger data from SQL Server databases that contain a Pu_AccountSet table and
' writes it into export files through the base form's export class. OnLoadTree fills the tree with
' account sets, taken either from the list that xSQL_FindDB returns or from a scan of
' sysdatabases. Selecting a node rebuilds m_sConn for that database and reloads its years and
' periods. OnTranProc walks the checked leaf nodes, and iniTranPar points the shared client at
' each one before handing off to the base OnTranBatch. OnMyTranProc writes the definition file
' first, then runs each selected export step in a fixed order and stops at the first failure or
' when the progress window is stopped.
Option Strict Off
Option Explicit On
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsDirFile
Public Class frmTcT2SQL

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "属性"
    ''' <summary>
    ''' Settings handed to the base form at start-up; its MyP8Client is the one query client used
    ''' everywhere here, and its connection string is reassigned before each use.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
#End Region
#Region "变量"
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the account-set database currently selected or being exported, built
    ''' by OnLoadTreeItem and iniTranPar; OnLoadYear and OnLoadPeriod read it, so one of those must
    ''' have run first.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Row of the AcctData table stored in a tree node's Tag; column 2 holds the database name.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private pAvi As clsProgress

    Dim m_dbArr() As ArrayList = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base values at the start of each export
    ''' and spliced into the export queries.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    Dim iExportInfo As ArrayList '导出信息
    ''' <summary>
    ''' Result of xSQL_FindDB; element 0 is read as a DataTable whose first column is a database
    ''' name.
    ''' </summary>
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Within this class it is only ever set to 0, in OnTranProjectType; it is then passed to the
    ''' account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter that the period loop in OnTranGLBal uses; other methods declare their
    ''' own local i.
    ''' </summary>
    Dim i As Integer
#End Region

#Region "开始和初始化"
    ''' <summary>
    ''' The base is first called with Nothing and then called again once mFormInfo is set for
    ''' database collection from SQL Server with the financial export only. m_DataBaseType keeps a
    ''' copy for the DBType column of the account tables.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Does nothing and returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Exit Function
Err:
    End Function


    ''' <summary>
    ''' Connects to master, asks xSQL_FindDB for the databases holding Pu_AccountSet, then runs one
    ''' UNION ALL query over all of them to pair each database with its account-set name. Returns
    ''' Nothing when nothing is found or an error occurs, otherwise the filled AcctData table.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim i As Integer
        Dim sConnStr As String
        Dim sSQL As String
        Dim sSQL1 As String

        Dim objTb As DataTable = Nothing
        Dim tableName As String
        Dim iRow As Integer
        Dim j As Integer
        Dim DT As DataTable
        Dim dr As DataRow
        OnLoadAcct = objTb
        ' bolConWithServer chooses between the server name from the combo box and the IP, instance
        ' and port fields.
        If bolConWithServer = True Then
            sConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString() = sConnStr
        SvAcct = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, tableName:="Pu_AccountSet")
        iRow = DirectCast(SvAcct(0), DataTable).Rows.Count

        DT = New DataTable
        With DT
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(eDataBaseType)
            .Columns.Add("DispName")
        End With

        If iRow > 0 Then
            sSQL1 = ""
            For i = 0 To iRow - 1
                If i <> 0 Then
                    sSQL1 = sSQL1 & vbCrLf & " Union All " & vbCrLf
                End If
                ' Quotes are doubled for the string literal and ] is doubled for the bracketed
                ' name, so a database named a'b]c becomes 'a''b]c' and [a'b]]c]. Each branch
                ' returns the database name and cASName joined to cYear.
                sSQL1 = sSQL1 & " select distinct '" & Replace(DirectCast(SvAcct(0), DataTable).Rows(i).Item(0).ToString, "'", "''") & "',cASName +cYear "
                sSQL1 = sSQL1 & " from [" & Replace(DirectCast(SvAcct(0), DataTable).Rows(i).Item(0).ToString, "]", "]]") & "].dbo.Pu_AccountSet"
            Next
            ' ORDER BY applies to the whole union, so the rows are sorted by database name.
            sSQL1 = sSQL1 & " order by 1"
            mFormInfo.MyP8Client.ConnectionString() = sConnStr
            mFormInfo.MyP8Client.CommandText = sSQL1
            objTb = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(objTb) = True OrElse objTb.Rows.Count = 0 Then
                Call MsgBox("无天畅财务帐套!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            ' ZtBh is the row index plus one, zero-padded: index 4 gives "005". Rows with an empty
            ' name are skipped but still use up a number, so numbers can have gaps. ZtName and
            ' Database both hold the database name, while DispName shows the account-set name.
            For i = 0 To objTb.Rows.Count - 1
                If clsComm.xFormat(objTb.Rows(i).Item(0)) <> "" Then
                    dr = DT.NewRow()
                    dr("ZtBh") = Format(i + 1, "000")
                    dr("ZtName") = clsComm.xFormat(objTb.Rows(i).Item(0))
                    dr("Database") = clsComm.xFormat(objTb.Rows(i).Item(0))
                    dr("ServerName") = Me.cobServer.Text
                    dr("DBType") = m_DataBaseType
                    dr("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(objTb.Rows(i).Item(1))
                    DT.Rows.Add(dr)
                End If
            Next
            OnLoadAcct = DT
        Else
            Call MsgBox("无天畅财务帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
' Reached both when the code falls through normally and after an error; Err.Number is non-zero
' only in the second case.
Err:
        If Err.Number Then
            Call MsgBox(Err.Description, MsgBoxStyle.Critical)
        End If
    End Function


    ''' <summary>
    ''' Lists every database except the system and sample ones, then builds one union query that
    ''' returns a row only for those databases that have a user table named PU_ACCOUNTSET.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim i As Integer
        Dim sConnStr As String
        Dim sSQL As String

        Dim objTb As DataTable = Nothing
        Dim objTb1 As DataTable = Nothing
        Dim tableName As String
        Dim iRow As Integer
        Dim j As Integer
        Dim DT As DataTable
        Dim dr As DataRow
        OnLoadAcctMore = objTb
        If bolConWithServer = True Then
            sConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' upper() makes the exclusion work whatever the case of the stored names.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConnStr
        mFormInfo.MyP8Client.CommandText = sSQL
        objTb1 = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(objTb1) = True OrElse objTb1.Rows.Count = 0 Then
            Call MsgBox("无天畅财务帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To objTb1.Rows.Count - 1
            If sSQL <> "" Then
                sSQL = sSQL & vbCrLf & "union all" & vbCrLf
            End If
            ' Each branch yields the database name twice, once per row of that database's
            ' sysobjects that matches; databases without the table add no rows.
            sSQL = sSQL & " select '" & Replace(clsComm.xFormat(objTb1.Rows(i).Item(0)), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(objTb1.Rows(i).Item(0)), "'", "''") & "' n2"
            sSQL = sSQL & " from [" & Replace(clsComm.xFormat(objTb1.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
            sSQL = sSQL & " where upper(name) like 'PU_ACCOUNTSET' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL = sSQL & " order by 1"
        End If
        If sSQL = "" Then
            Call MsgBox("无天畅财务帐套！", MsgBoxStyle.Information)
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString() = sConnStr
        mFormInfo.MyP8Client.CommandText() = sSQL
        objTb = mFormInfo.MyP8Client.GetDataTable
        DT = New DataTable
        With DT
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(eDataBaseType)
            .Columns.Add("DispName")
        End With

        If IsNothing(objTb) = True OrElse objTb.Rows.Count = 0 Then
            Call MsgBox("无天畅财务帐套!", MsgBoxStyle.Information)
            Exit Function
        End If
        For i = 0 To objTb.Rows.Count - 1
            If clsComm.xFormat(objTb.Rows(i).Item(0)) <> "" Then
                dr = DT.NewRow()
                dr("ZtBh") = Format(i + 1, "000")
                dr("ZtName") = clsComm.xFormat(objTb.Rows(i).Item(0))
                dr("Database") = clsComm.xFormat(objTb.Rows(i).Item(0))
                dr("ServerName") = Me.cobServer.Text
                dr("DBType") = m_DataBaseType
                ' Unlike OnLoadAcct, DispName here shows the database name, because no account-set
                ' name is read.
                dr("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(objTb.Rows(i).Item(0))
                DT.Rows.Add(dr)
            End If
        Next
        OnLoadAcctMore = DT
Err:
        If Err.Number Then
            Call MsgBox(Err.Description, MsgBoxStyle.Critical)
        End If
    End Function

    ''' <summary>
    ''' Both arguments are ignored. The base range is cleared with (0,0), the distinct cYear values
    ''' are read over m_sConn, and the first and last rows of the ascending list become the range.
    ''' When no rows come back, iStart and iEnd stay 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iStart As Integer
        Dim iEnd As Integer

        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim sSql As String
        sSql = ""
        sSql = "Select distinct cYear "
        sSql = sSql & " from Gl_AccPeriod order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim DT As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(DT) = True OrElse DT.Rows.Count = 0 Then
            Call MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iStart = DT.Rows(0).Item(0)
            iEnd = DT.Rows(DT.Rows.Count - 1).Item(0)
        End If

        ' Skipped when an earlier statement raises an error, because control then jumps straight
        ' to Err.
        MyBase.OnLoadYear(iStart, iEnd)
Err:
        If Err.Number Then
            Call MsgBox(Err.Description, MsgBoxStyle.Critical)
        End If
    End Function

    ''' <summary>
    ''' arrPeriod is ignored. The year comes from mFormInfo.iBegYear and is also stored in CurYear.
    ''' The cMonth values of that year, in ascending order, are handed to the base; when none are
    ''' found an empty list is passed.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim comTmp As New ArrayList
        Dim sSql As String = ""
        Dim DT As DataTable
        Dim i As Long
        Dim CurDate As Long = 0

        MyBase.OnLoadPeriod(Nothing)

        CurYear = mFormInfo.iBegYear
        sSql = "Select cMonth "
        sSql = sSql & " from Gl_AccPeriod "
        ' The year is concatenated as a number, without quotes.
        sSql = sSql & " Where cYear = " & CurYear
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        mFormInfo.MyP8Client.CommandText() = sSql
        DT = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(DT) = True OrElse DT.Rows.Count = 0 Then
            Call MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To DT.Rows.Count - 1
                comTmp.Add(DT.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(comTmp)
    End Function

    ''' <summary>
    ''' Clears the tree and picks the loader that matches m_eLoadType. Any other load type leaves
    ''' DT_Acct as Nothing and the method exits. Item(5) is the DispName column, and the whole row
    ''' goes into Tag for OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        Dim Nds As TreeNode
        Dim i As Integer
        Dim DR_Acct As DataRow
        Dim DT_Acct As DataTable

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)

        DT_Acct = Nothing
        If Me.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            DT_Acct = OnLoadAcct()
        ElseIf Me.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            DT_Acct = OnLoadAcctMore()
        End If
        If IsNothing(DT_Acct) Then Exit Sub
        For i = 0 To DT_Acct.Rows.Count - 1
            Nds = TVItems.Nodes.Add(DT_Acct.Rows(i).Item(5))
            Nds.Tag = DT_Acct.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
Err:
        If Err.Number Then
            Call MsgBox(Err.Description, MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are loaded. The method sets the shared vAcct, mDBName and
    ''' m_sConn, then loads years before periods, and both queries use the connection string just
    ''' built.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sAcct As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString() = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive depth-first walk. Every checked childless node tagged with a DataRow is exported
    ''' through iniTranPar, and every other node is descended into. The result is True only when
    ''' such a node is found at this level, because the results of the recursive calls are
    ''' discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Nds As TreeNode

        For Each Nds In e.Nodes
            If Nds.Checked AndAlso Nds.Nodes.Count = 0 AndAlso Nds.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Nds)
            Else
                GetNode(Nds)
            End If

        Next Nds

    End Function

    ''' <summary>
    ''' Sets the shared vAcct, mDBName, sCompanyName and m_sConn for one node before the base batch
    ''' runs. Text "003|Name" gives the company name "Name", and anything after a second "|" is
    ''' dropped.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If


        mFormInfo.MyP8Client.ConnectionString() = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' The progress object must exist before GetNode runs, because every export step reports to
    ''' pAvi and checks its stop flag. The step count is set once for the whole batch, and
    ''' OnTranBatchOK runs after all checked account sets have been processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim ClsProSetp As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(ClsProSetp.OnGetSetp, 0)
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Returns True only after the definition file and every selected export step have succeeded.
    ''' Any failure or stop leaves it False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False

        m_dbArr = Nothing

        '赋给新变量是为了可以改变
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")


        'Step 1 系统信息处理f_des文件=======================
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            ' A failed definition file aborts the run before any data file is written.
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        ' Runs only when the financial export is selected. Each step runs only if its file type is
        ' chosen, in the order period, project type, project, account, balance, voucher.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If


        mExportClass.OnExportOK()
        OnMyTranProc = True

        Exit Function

    End Function

    ''' <summary>
    ''' Writes monthly periods, 12 per year, for CurYear. The progress step is added only on success
    ''' and only when the user has not stopped the run.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL_Per As String = ""

        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty query text and a count of 1, and resets iMaxProjectCount to 0 for the later
    ''' steps.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        iMaxProjectCount = 0

        OnTranProjectType = False
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Maps iDC to a direction column: 0 gives 1 and any other value gives -1. A constant 0
    ''' follows, and rows are ordered by account id.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sSQL As String = ""

        OnTranAccount = False
        sSQL = " select cAccId,cAccName,cATId,case when iDC=0 then 1 else -1 end,0 "
        sSQL = sSQL & " from Pu_Account order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function


    ''' <summary>
    ''' Exports balances in one of two shapes, depending on OnIsZZGLBal: one query per month from
    ''' BegPeriod to EndPeriod, or only the opening balances of BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then   '零月，n月，累计月
            For i = BegPeriod To EndPeriod
                sSQL = ""
                sSQL = "SELECT Gl_AccSum.cAccId , "
                ' The period number is emitted as a literal column, so period 3 yields 3 in every
                ' row of that query.
                sSQL = sSQL & i
                ' The opening balance is multiplied by two signs. With cBeginDC=1 and iDC=0 that
                ' is -1 times 1, so the balance is exported as negative.
                sSQL = sSQL & ", nBegin*case when cBeginDC=0 then 1 else -1 end*case when iDC=0 then 1 else -1 end "
                sSQL = sSQL & ", 0 "
                sSQL = sSQL & ", Gl_AccSum.nDr "
                sSQL = sSQL & ", Gl_AccSum.nCr "
                sSQL = sSQL & ", 0"
                sSQL = sSQL & ", 0"
                sSQL = sSQL & " FROM Gl_AccSum "
                ' With the left join, balance rows are kept even without a matching account. In
                ' that case iDC is NULL, the CASE falls to its else branch, and the result is -1.
                sSQL = sSQL & " left join Pu_Account "
                sSQL = sSQL & "on Gl_AccSum.cAccId=Pu_Account.cAccId "
                ' cYear and cMonth are compared as strings, and the month is padded to two digits,
                ' so period 3 becomes '03'.
                sSQL = sSQL & "WHERE (cYear = '" & CStr(CurYear) & "' ) AND (cMonth = '" & Format(i, "00") & "') order by 1"
                ' The sixth argument is False only for the first month and True for each later
                ' one.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
        Else
            sSQL = "SELECT Gl_AccSum.cAccId, nBegin*case when cBeginDC=0 then 1 else -1 end*case when iDC=0 then 1 else -1 end, 0 AS EXPR1 "
            sSQL = sSQL & " FROM Gl_AccSum"
            sSQL = sSQL & " left join Pu_Account "
            sSQL = sSQL & "on Gl_AccSum.cAccId=Pu_Account.cAccId "
            sSQL = sSQL & "WHERE (cYear = '" & CStr(CurYear) & "' ) AND (cMonth = '" & Format(BegPeriod, "00") & "') order by 1"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
        End If
        ' Adds one progress step for the whole balance export, however many months were written.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Columns in order: an empty first value, the bill date formatted with style 23 (yyyy-mm-dd),
    ''' its month, voucher type name, number, attachments, account, digest, debit, credit, two zeros
    ''' and cBill.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = ""

        sSQL = "SELECT ''"
        sSQL = sSQL & ",convert(varchar(10),dBillDate,23)"

        sSQL = sSQL & ",MONTH(dBillDate)"

        sSQL = sSQL & ",cVTName"
        sSQL = sSQL & ",iNumber"


        sSQL = sSQL & ",iAttach"
        sSQL = sSQL & ",cAccId"
        sSQL = sSQL & ",cDigest"
        sSQL = sSQL & ",nDr "
        sSQL = sSQL & ",nCr"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0 "
        sSQL = sSQL & ",cBill"
        ' Filters by the year and month of dBillDate rather than by the period table, so BegPeriod
        ' 3 and EndPeriod 5 take months 3, 4 and 5 of CurYear.
        sSQL = sSQL & " FROM Gl_AccVoucher where Year(dBillDate)=" & CurYear & " and "
        sSQL = sSQL & " month(dBillDate) between " & BegPeriod & " and " & EndPeriod _
                  & " ORDER BY MONTH(dBillDate),cVTName, iNumber, iEntryId "

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' True when the numeric value of the file type is in the list of chosen export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region
End Class
