' Lets the user pick accounting data held in Access-format .dat files and exports its financial
' ledger data through the shared export class. OnP8Start sets up the form; OnLoadTree fills the
' tree from either the account-set table or a single data file, and selecting a node loads that
' set's years and periods. OnTranProc walks the checked leaf nodes, and each one gets its own
' connection and a base batch run. OnMyTranProc writes the define file and then runs the period,
' project type, project, account, balance and voucher exports in that order, stopping at the first
' failure. State shared across these calls includes m_sConn, CurYear, BegPeriod, EndPeriod,
' iMaxProjectCount and the progress object pAvi.
Imports System.IO
Imports CommLib
Imports p8Form
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports System.Data
Imports CommLib.clsExportTran
Imports p8Form.clsProStep
Imports p8Form.clsFormExpand
Imports CommLib.clsFormExpand
Public Class frmXDKJAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings shared with the base form; its MyP8Client carries the connection used by most
    ''' queries here.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected account set; column 3 holds the path of its data file.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    ''' <summary>
    ''' Separate client used only by OnLoadYear to list tables.
    ''' </summary>
    Dim m_P8Client As P8Client
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    Dim CurYear As Integer
    ''' <summary>
    ''' Period range copied from the globals at construction and again in OnMyTranProc; it bounds
    ''' the balance and voucher queries.
    ''' </summary>
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim m_DataBaseType As eDataBaseType
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last argument to the project, account and
    ''' voucher exports and to the opening-balance export.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String
    ''' <summary>
    ''' Rebuilt whenever a file is loaded or a node is chosen; OnLoadYear and OnLoadPeriod read it,
    ''' so it must be set before they run.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Snapshots the global year, period range and export selection before the designer controls
    ''' are created.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        mDBName = ""
        InitializeComponent()
    End Sub

    
    ''' <summary>
    ''' The base is called once with Nothing and then again with the filled settings. Account mode
    ''' expects the fixed file xdacsys.dat, data mode accepts any .dat file, and only the financial
    ''' export set and the Access database type are offered.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}
        m_DataBaseType = eDataBaseType.eDB_Access

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "xdacsys.dat"
        mFormInfo.AcctFileCaption = "新迪会计帐套文件 (xdacsys.dat)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.dat"
        mFormInfo.DataFileCaption = "新迪会计数据文件 (xdac*.dat)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Always returns an empty list, so the search yields nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim i As Hashtable = New Hashtable()
        Return New ArrayList()
    End Function
    ''' <summary>
    ''' Returns 0, which converts to False, on both the normal and the error path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo PROC_ERR

PROC_EXIT:
        Return 0
PROC_ERR:
        GoTo PROC_EXIT
    End Function
    ''' <summary>
    ''' Returns rows of id, "id | name", name and the derived data-file path, one per row of table
    ''' zt. The return value is set to an empty table first, so a missing file, an empty result or
    ''' an error all hand back that empty table.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo PROC_ERR
        Dim sSQL As String
        Dim vTab As DataTable = New DataTable
        OnLoadAcctFile = vTab
        If File.Exists(sFile) = False Then
            Exit Function
        End If
        ' With a server connection the form-info server and credentials are used; otherwise the
        ' IP, instance and port text boxes are used.
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If
        sSQL = "select zt_id"
        sSQL = sSQL & " ,zt_id + ' | ' + zt_name"
        sSQL = sSQL & " ,zt_name"
        ' The data path is two directory levels above the chosen file plus \data\xdac<id>.dat. For
        ' example, C:\X\sys\xdacsys.dat with id 001 gives C:\X\data\xdac001.dat. Single quotes are
        ' doubled so the path stays inside the SQL literal.
        sSQL = sSQL & " ,'" & Replace(xGetParentDirectory(xGetParentDirectory(sFile)), "'", "''") & "\data\xdac'+zt_id+'.dat'"
        sSQL = sSQL & " from zt"
        sSQL = sSQL & " order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTab = mFormInfo.MyP8Client.GetDataTable()
        ' Exit Function here returns the empty table assigned at the start, not vTab.
        If vTab Is Nothing OrElse vTab.Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        Return vTab
PROC_EXIT:
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo PROC_EXIT
    End Function


    ''' <summary>
    ''' Returns Nothing when the file is missing. Otherwise it returns a single row in the same
    ''' four-column layout as OnLoadAcctFile, with fixed id "001" and the file name without
    ''' extension as both display text and name, so later code treats both modes alike.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vTab As DataTable
        Dim vRow As DataRow
        If File.Exists(sFile) = False Then Exit Function
        vTab = New DataTable
        vTab.TableName = "AcctData"
        vTab.Columns.Add("ZtBh")
        vTab.Columns.Add("ZtShow")
        vTab.Columns.Add("ZtName")
        vTab.Columns.Add("Database")
        If File.Exists(sFile) Then
            vRow = vTab.NewRow
            vRow("ZtBh") = "001"
            vRow("ZtShow") = xGetFileNameWOExt(sFile)
            vRow("ZtName") = xGetFileNameWOExt(sFile)
            vRow("Database") = sFile
            vTab.Rows.Add(vRow)
        End If
        Return vTab
    End Function
   
    ''' <summary>
    ''' Column 1 (the display text) becomes the node text and the whole row becomes the Tag. If the
    ''' loader returned Nothing, setting TableName raises an error that is reported in a message
    ''' box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo PROC_ERR

        Dim iTab As New DataTable
        Dim tmpNode As Windows.Forms.TreeNode
        Dim i As Integer

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        iTab = Nothing

        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            iTab = OnLoadAcctFile(m_sFile)
        Else
            iTab = OnLoadDataFile(m_sFile)
        End If
        iTab.TableName = "AcctData"
        For i = 0 To iTab.Rows.Count - 1
            tmpNode = Me.TVItems.Nodes.Add(iTab.Rows(i).Item(1))
            tmpNode.Tag = iTab.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
PROC_EXIT:
        Exit Sub
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo PROC_EXIT
    End Sub

    ''' <summary>
    ''' Reacts only to nodes tagged with a DataRow. The company name is the text after "|", so "001
    ''' | Demo" gives "Demo"; data-file nodes have no "|", so their whole text is used. Years are
    ''' loaded before periods because OnLoadPeriod builds its table name from mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(3)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Recursive walk: a checked node with no children and a DataRow tag starts a batch through
    ''' iniTranPar, and every other node is searched through its children. The True result is set
    ''' only for matches at the current level; results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Node As Windows.Forms.TreeNode

        For Each Node In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Does the same connection setup as OnLoadTreeItem, but takes the server and credentials from
    ''' the cobServer, txtUID and txtPWD controls, then runs one base batch for that account set.
    ''' The return value is never set, so it is False.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' The arguments are ignored. Tables whose name (column 2 of the table list) is 7 characters
    ''' long and starts with PZ1, in any case, supply a year from their last four characters, and
    ''' the smallest and largest of these become the year range passed to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim i As Integer
        Dim sTmp As String
        Dim iYear As Integer
        On Error GoTo PROC_ERR
        Dim iTab As New DataTable
        m_P8Client = New P8Client(mFormInfo.eDataBaseType)
        m_P8Client.CommandText = ""
        m_P8Client.ConnectionString = m_sConn
        iTab = xSQL_GetTables(m_P8Client)


        If IsNothing(iTab) = True OrElse iTab.Rows.Count = 0 Then
            MsgBox("无新迪会计年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        Dim iLastYear As Integer = 0
        Dim iBegYear As Integer = 0
        For i = 0 To iTab.Rows.Count - 1
            sTmp = IIf(IsDBNull(iTab.Rows(i).Item(2)), "", iTab.Rows(i).Item(2))
            If UCase(Microsoft.VisualBasic.Left(sTmp, 3)) = UCase("PZ1") And Len(sTmp) = 7 Then
                iYear = xFormat(Microsoft.VisualBasic.Right(sTmp, 4), clsComm.iDataFormat.iInteger)
                If iBegYear = 0 Then
                    iBegYear = iYear
                End If
                If iLastYear = 0 Then
                    iLastYear = iYear
                End If
                ' The iYear > 0 guards keep a zero year from widening the range after the first
                ' match.
                If iYear > 0 And iBegYear > iYear Then
                    iBegYear = iYear
                End If
                If iYear > 0 And iLastYear < iYear Then
                    iLastYear = iYear
                End If
            End If
        Next
        MyBase.OnLoadYear(iBegYear, iLastYear)
PROC_EXIT:
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo PROC_EXIT
    End Function
    ''' <summary>
    ''' The base is cleared with Nothing and then given the distinct kjy1 periods found in the
    ''' voucher header table for the start year, for example pz1 plus a four-digit year. If none are
    ''' found, a message is shown and the base receives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo PROC_ERR
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim vTab As DataTable = Nothing
        Dim iArrPeriod As ArrayList = New ArrayList
        Dim i As Integer
        CurYear = mFormInfo.iBegYear

        sSQL = "select distinct kjy1 "
        sSQL = sSQL & " from pz1" & Format(CurYear, "0000")
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        vTab = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTab) = True OrElse vTab.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To vTab.Rows.Count - 1
                iArrPeriod.Add(vTab.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(iArrPeriod)
PROC_EXIT:
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        GoTo PROC_EXIT
    End Function
    ''' <summary>
    ''' Validates the input, then creates the progress object with the step count from clsProStep.
    ''' pAvi must exist before the batches run because OnMyTranProc and every export step use it.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim iProData As clsProStep
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iNoBar, Me)
        mFormInfo.TranPgr = pAvi
        iProData = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(iProData.OnGetSetp())

        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' The define file gets a period count of EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
    ''' Project types run before projects because OnTranProjectType resets iMaxProjectCount, which
    ''' OnTranProject passes on.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim retval As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        retval = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0) = False Then
            GoTo PROC_EXIT
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then GoTo PROC_EXIT
            If CheckExportFile(eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then GoTo PROC_EXIT
            If CheckExportFile(eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then GoTo PROC_EXIT

            If CheckExportFile(eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then GoTo PROC_EXIT
            If CheckExportFile(eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then GoTo PROC_EXIT
            If CheckExportFile(eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then GoTo PROC_EXIT

        End If
        mExportClass.OnExportOK()
        retval = True
PROC_EXIT:
        Return retval
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. A user stop returns False without adding a progress
    ''' step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = ""
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then GoTo PROC_EXIT
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
PROC_EXIT:
        Exit Function
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        sSQL = ""
        ' An empty SQL string is passed, so the query text comes from the export class.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) = False Then GoTo PROC_EXIT
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
PROC_EXIT:
        Exit Function
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo PROC_EXIT
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
PROC_EXIT:
        Exit Function
    End Function
    ''' <summary>
    ''' Columns are code, name, category, balance sign (1 when ye_flag is '0', else -1) and 0, read
    ''' from the account table of CurYear.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        OnTranAccount = False
        sSQL = "select km_code"
        sSQL = sSQL & " ,km_name"
        sSQL = sSQL & " ,km_lb"
        sSQL = sSQL & " ,iif(ye_flag='0',1,-1)"
        sSQL = sSQL & " ,0 "
        sSQL = sSQL & " from kjkm" & Format(CurYear, "0000")
        sSQL = sSQL & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo PROC_EXIT
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
PROC_EXIT:
        Exit Function
    End Function

    
    ''' <summary>
    ''' In per-period mode, each period i in the range gets one query. Opening balance is the signed
    ''' sum of debits minus credits from earlier periods, and the debit and credit columns come from
    ''' period i only. For period 3, rows from periods 1 and 2 feed the opening balance, period-3
    ''' rows feed debit and credit, and later rows are excluded by the where clause.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim iBegPD As Integer
        Dim iEndPD As Integer
        If OnIsZZGLBal(mFormInfo) = True Then
            iBegPD = BegPeriod : iEndPD = EndPeriod
            For i As Integer = iBegPD To iEndPD
                sSQL = "select zz_kmcode "
                sSQL = sSQL & " ," & i
                sSQL = sSQL & " ,sum((iif(a.zz_kjy<" & i & ",a.jfje,0)-iif(a.zz_kjy<" & i & ",a.dfje,0))*iif(b.ye_flag='0',1,-1))"
                sSQL = sSQL & " ,0.00  "
                sSQL = sSQL & " ,sum(iif(a.zz_kjy=" & i & ",a.jfje,0))"
                sSQL = sSQL & " ,sum(iif(a.zz_kjy=" & i & ",a.dfje,0))"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & " ,0"
                sSQL = sSQL & " from kjzz" & CurYear & " a left join kjkm" & CurYear & " b on a.zz_kmcode=b.km_code"
                sSQL = sSQL & " where a.zz_kjy <= " & i & " group by zz_kmcode"
                sSQL = sSQL & " order by 1"
                ' The append-style flag is False only for the first period of the range and True
                ' for every later one.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1) = False Then GoTo PROC_EXIT
                If pAvi.xStoped() = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = "select zz_kmcode"
            sSQL = sSQL & " ,sum((a.jfje-a.dfje)*iif(b.ye_flag='0',1,-1))"
            sSQL = sSQL & " ,0.00 "
            sSQL = sSQL & " from kjzz" & Format(CurYear, "0000")
            sSQL = sSQL & " a left join kjkm" & Format(CurYear, "0000")
            sSQL = sSQL & " b on a.zz_kmcode=b.km_code "
            sSQL = sSQL & " where a.zz_kjy < " & BegPeriod
            sSQL = sSQL & " group by zz_kmcode "
            sSQL = sSQL & " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo PROC_EXIT
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' Joins voucher lines (pz2) to headers (pz1) on number, period and type. The date text is
    ''' year-period-day without padding, so period 3, day 7 gives "&lt;year&gt;-3-7". Because the
    ''' where clause tests the header, lines without a matching header are dropped. Rows are ordered
    ''' by period, type, number, then date.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "select ''"
        sSQL = sSQL & " ,'" & Format(CurYear, "0000") & "-'+ltrim(str(b.kjy1))+'-'+ltrim(str(b.kjr1)) "
        sSQL = sSQL & " ,b.kjy1 "
        sSQL = sSQL & " ,b.pzlx1 "
        sSQL = sSQL & " ,b.pzh1 "
        sSQL = sSQL & " ,b.pzfjzs "
        sSQL = sSQL & " ,a.pz_kmcode "
        sSQL = sSQL & " ,a.zy "
        sSQL = sSQL & " ,a.jfje "
        sSQL = sSQL & " ,a.dfje "
        sSQL = sSQL & " ,0 "
        sSQL = sSQL & " ,0 "
        sSQL = sSQL & " ,b.zzr "
        sSQL = sSQL & " from pz2" & Format(CurYear, "0000")
        sSQL = sSQL & " a left join pz1" & Format(CurYear, "0000")
        sSQL = sSQL & " b on a.pzh2=b.pzh1 and a.kjy2=b.kjy1 and a.pzlx2=b.pzlx1 "
        sSQL = sSQL & " where b.kjy1 between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL & " order by 3,4,5,2 "
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo PROC_EXIT
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' True when this export type's numeric value is in the list of selected file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Drops one trailing backslash and then cuts at the last backslash, so "C:\a\b\" gives "C:\a"
    ''' and "C:\a" gives "C:". A path without a backslash gives "", and any error leaves "" as the
    ''' result.
    ''' </summary>
    Public Function xGetParentDirectory(ByVal sPath As String) As String
        On Error Resume Next
        xGetParentDirectory = ""
        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
        If InStr(1, sPath, "\") = 0 Then
            xGetParentDirectory = ""
        Else
            xGetParentDirectory = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If
    End Function
End Class
