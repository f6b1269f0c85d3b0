' Lets the form pick an account set from an SQL Anywhere financial database and export its
' periods, project types, projects, accounts, balances and vouchers to files. OnLoadTree fills the
' tree from either the database's ztdw/ztinfo tables or a single data file. Selecting a node
' rebuilds the shared connection string in m_sConn, and OnLoadYear and OnLoadPeriod then use it to
' fill the year and period lists. For the export, OnTranProc walks the checked nodes; each node
' resets the connection before its batch runs. OnMyTranProc then runs the export steps in a fixed
' order and stops at the first failure.
Imports CommLib.clsComm
Imports CommLib.clsComm.eCollectStyle
Imports CommLib.clsComm.eCollectType
Imports CommLib.clsComm.eExportInfo
Imports CommLib.DBExpand
Imports CommLib.clsReg
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports P8Form.clsForm
Imports p8Form
Imports SysProg
Imports CommLib

''' <summary>
''' Form that supplies the source-specific queries; the inherited form drives when each override
''' runs.
''' </summary>
Public Class frmSJYCAny : Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the currently selected account set; rebuilt per node and read by
    ''' OnLoadYear, OnLoadPeriod and fn_CheckYear through their own clients.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name taken from column 3 (Dsn_bn) of the node's row; for a single data file this is
    ''' the file's full path.
    ''' </summary>
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 at the start of each export run and passed as the last numeric argument to the
    ''' account, opening-balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' Calls the base first with Nothing, then again at the end with the filled settings, so
        ' the base sees the finished mFormInfo.
        MyBase.OnP8Start(Nothing)
        '-------------------以下是参数设置-------------------

        mFormInfo.eCollectType = DataBase
        ' Only the SQL Anywhere database type and the financial export info are offered.
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "SJZT.DB"
        mFormInfo.AcctFileCaption = "安装路径"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.DB"
        mFormInfo.DataFileCaption = "数据文件"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrorHandler
        ' Each result entry is a Hashtable with sName (the installed program's display name) and
        ' sPara (a value read from the current user's DsnSetup key).
        Dim Acct As New Hashtable
        Dim arrAcct As New ArrayList
        Dim sPara As String = ""
        Dim sTmp As String = ""

        sTmp = xGetUninstall("*山经*财务*")
        If Not sTmp = "" Then
            ' The uninstall key name from xGetUninstall is turned into its DisplayName; if that is
            ' empty, nothing is added and an empty list is returned.
            sTmp = RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + sTmp, "DisplayName", "")
            sPara = RegGetValue(eHKEY_Area.HKEY_CURRENT_USER, "Software\ShanjingSoft\DsnSetup", "Sjgy", "")
        End If
        If Not sTmp = "" Then
            Acct.Add("sName", sTmp)
            Acct.Add("sPara", sPara)
            arrAcct.Add(Acct)
        End If
        Return arrAcct
' On an error the message box shows and the function falls through, returning Nothing instead of a
' list.
ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandler
        Dim iRet As Boolean = False

        ' An empty start parameter returns False; any other value is taken as the data file path
        ' and returns True.
        Select Case StartPara
            Case ""
                Return False
            Case Else

                mFormInfo.DataFile = StartPara
                iRet = True
        End Select

ErrorHandler:
        Return iRet
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim dsResult As New DataTable
        Dim dsTmp As DataTable = Nothing
        Dim conn As String
        Dim sSql As String

        ' The data file is used in place of the argument only when the argument is empty and
        ' DataFile is set; if both are empty the function returns Nothing.
        If Not (mFormInfo.DataFile = "" OrElse sFile <> "") Then sFile = mFormInfo.DataFile
        If sFile = "" Then
            Return Nothing
        End If

        ' Connects as the dba user to the file named by sFile.
        conn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "dba", "<db-password>", "", "", "")

        sSql = "SELECT ztdw.bh"
        ' Builds the display text as number, then a pipe, then name and short name, e.g. bh 1 with
        ' mc "A" and jc "B" gives "1|A B". OnLoadTreeItem splits on the pipe to get "A B" as the
        ' company name.
        sSql += " ,Convert(varchar(4),ztdw.bh)+'|'+ ztdw.mc + ' ' + ztinfo.jc"
        sSql += " ,ztdw.mc+' '+ztinfo.jc"
        sSql += " ,ztinfo.Dsn_bn"
        sSql += " ,ztinfo.Dsn_wn"
        sSql += " FROM ztdw,ztinfo"
        ' Inner join: only account numbers present in both ztdw and ztinfo appear, ordered by
        ' number.
        sSql += " where ztdw.bh = ztinfo.bh "
        sSql += " ORDER BY ztdw.bh;"

        mFormInfo.MyP8Client.ConnectionString = conn
        mFormInfo.MyP8Client.CommandText = sSql
        dsTmp = mFormInfo.MyP8Client.GetDataTable

        dsResult = New DataTable : dsResult.TableName = "AcctData"
        With dsResult
            .Columns.Add("ZtBh")
            .Columns.Add("ZtShow")
            .Columns.Add("Ztmc")
            .Columns.Add("Dsn_bn")
            .Columns.Add("Dsn_wn")

            Dim Dr As DataRow
            ' An empty query result shows a message and returns Nothing, so OnLoadTree leaves the
            ' tree empty.
            If dsTmp.Rows.Count <= 0 Then
                MsgBox("无诚信财务软件帐套信息!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "")
                Return Nothing
            End If
            For i As Integer = 0 To dsTmp.Rows.Count - 1
                ' Rows whose number formats to an empty string are skipped.
                If xFormat(dsTmp.Rows(i)(0), iDataFormat.iString, Nothing, 0) <> "" Then
                    Dr = .NewRow
                    Dr("ZtBh") = xFormat(dsTmp.Rows(i)(0), iDataFormat.iString, Nothing, 0)
                    Dr("ZtShow") = xFormat(dsTmp.Rows(i)(1), iDataFormat.iString, Nothing, 0)
                    Dr("Ztmc") = xFormat(dsTmp.Rows(i)(2), iDataFormat.iString, Nothing, 0)
                    Dr("Dsn_bn") = xFormat(dsTmp.Rows(i)(3), iDataFormat.iString, Nothing, 0)
                    Dr("Dsn_wn") = xFormat(dsTmp.Rows(i)(4), iDataFormat.iString, Nothing, 0)
                    .Rows.Add(Dr)
                End If
            Next
        End With
        Return dsResult
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo errHandle
        Dim dsResult As DataTable = Nothing
        Dim dr As DataRow

        ' A missing file returns Nothing without a message.
        If Not System.IO.File.Exists(sFile) Then Return dsResult

        ' Also sets m_sConn here, so the file's connection exists before any node is selected.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "dba", "<db-password>", "", "", "")

        dsResult = New DataTable : dsResult.TableName = "AcctData"
        dsResult.Columns.Add("ZtBh")
        dsResult.Columns.Add("ZtShow")
        dsResult.Columns.Add("Ztmc")
        dsResult.Columns.Add("Dsn_bn")
        dsResult.Columns.Add("Dsn_wn")
        dr = dsResult.NewRow
        ' The single row uses the file name without extension as number, display text and name, so
        ' it has no pipe and the whole text becomes the company name.
        dr("ZtBh") = xGetFileNameWOExt(sFile)
        dr("ZtShow") = xGetFileNameWOExt(sFile)
        dr("Ztmc") = xGetFileNameWOExt(sFile)
        ' The full path goes into Dsn_bn, which OnLoadTreeItem reads as the database name.
        dr("Dsn_bn") = sFile
        dr("Dsn_wn") = ""
        dsResult.Rows.Add(dr)
        Return dsResult
errHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is cleared with 0, 0 first, so the list stays empty if the query fails or finds
        ' no years.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrorHandle
        Dim FirstYear As Integer, LastYear As Integer
        Dim dt As New DataTable
        Dim myClient As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String

        ' Years are read from zw_data_order on m_sConn, so a node must be selected (or a data file
        ' loaded) before this runs.
        sSql = "SELECT min(zw_year), max(zw_year)"
        sSql += " FROM zw_data_order "

        myClient.CommandText = sSql
        myClient.ConnectionString = m_sConn
        dt = myClient.GetDataTable

        If _
         IsNothing(dt) OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")

            ' Returning Nothing from a Boolean function yields False.
            Return Nothing
        End If

        FirstYear = dt.Rows.Item(0).Item(0)
        LastYear = dt.Rows.Item(0).Item(1)

        ' Non-positive bounds are replaced by a wide range, e.g. in 2024 a first year of 0 becomes
        ' 2004 and a last year of 0 becomes 2029.
        If FirstYear <= 0 Then
            FirstYear = Year(Now()) - 20
        End If
        If LastYear <= 0 Then
            LastYear = Year(Now()) + 5
        End If

        Call MyBase.OnLoadYear(FirstYear, LastYear)
        Exit Function
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")

    End Function
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Clears the base period list first, so a failed lookup leaves it empty.
        MyBase.OnLoadPeriod(Nothing)

        Dim iBegPeriod As String, iEndPeriod As String
        Dim arrPeriods As New ArrayList
        Dim myClient As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String
        Dim dt As New DataTable
        Dim i As Integer
        ' Periods are read only for the chosen start year, mFormInfo.iBegYear.
        CurYear = mFormInfo.iBegYear
        sSql = "select min(zw_month)"
        sSql += " ,max(zw_month)"
        sSql += " from zw_data_order"
        sSql += " where zw_year = " & CurYear
        sSql += " order by 1"

        myClient.CommandText = sSql
        myClient.ConnectionString = m_sConn
        dt = myClient.GetDataTable
        If _
         IsNothing(dt) OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")

            Exit Function
        End If

        iBegPeriod = dt.Rows.Item(0).Item(0)
        iEndPeriod = dt.Rows.Item(0).Item(1)

        ' A month bound of 0 or less falls back to 1 for the start and 12 for the end.
        If CDbl(iBegPeriod) <= 0 Then
            iBegPeriod = 1
        End If
        If CDbl(iEndPeriod) <= 0 Then
            iEndPeriod = 12
        End If

        ' Adds every month from the minimum to the maximum inclusive, e.g. min 3 and max 11 give 3
        ' through 11, nine entries.
        For i = 0 To CDbl(iEndPeriod) - CDbl(iBegPeriod)
            arrPeriods.Add(CDbl(iBegPeriod) + i)
        Next i

        MyBase.OnLoadPeriod(arrPeriods)
    End Function
    Public Overloads Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorHandler
        Dim TmpVar As DataTable = Nothing


        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        ' eAcct style reads the account table from the database; any other style treats the path
        ' as one data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            TmpVar = OnLoadAcctFile(CStr(sFile))
        Else
            TmpVar = OnLoadDataFile(CStr(sFile))
        End If
        If IsNothing(TmpVar) Then Exit Sub

        '插入父节点和子节点
        For i As Integer = 0 To TmpVar.Rows.Count - 1
            ' Node text is column 1 (ZtShow); the whole DataRow goes into Tag so selection and
            ' export can read the database name from it.
            With TVItems.Nodes.Add(TmpVar.Rows(i)(1))
                .Tag = TmpVar.Rows(i)
            End With
        Next
        TVItems.ExpandAll()

        ' The filled tree is passed to OnSelectFristAcct after expanding.
        OnSelectFristAcct(TVItems)

        Exit Sub
ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    Public Overloads Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Nodes whose Tag is not a DataRow are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(3)

            If InStr(e.Text, "|") > 0 Then

                sCompanyName = Trim(Split(e.Text, "|")(1)) '#p8论证功能#
            Else
                sCompanyName = Trim(e.Text) '#p8论证功能#
            End If
            ' The connection must be rebuilt before OnLoadYear and OnLoadPeriod, which read
            ' m_sConn; the order of these two calls matters because the period query depends on
            ' the chosen year.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", "dba", "<db-password>", "", "", "")
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Recursive walk: called with the TreeView itself at the top and with nodes below it, relying
    ''' on late binding for .Nodes. Each checked leaf with a DataRow tag runs its own export through
    ''' iniTranPar. Every other node is descended, so checked nodes that have children are not
    ''' exported themselves.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each child As TreeNode In e.Nodes
            If child.Checked AndAlso child.Nodes.Count = 0 _
            AndAlso child.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(child)


            Else
                GetNode(child)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        ' Same connection setup as OnLoadTreeItem, but without reloading years and periods; the
        ' export then uses the period values already set.
        vAcct = e.Tag
        mDBName = vAcct(3)

        If InStr(e.Text, "|") > 0 Then

            sCompanyName = Trim(Split(e.Text, "|")(1)) '#p8论证功能#
        Else
            sCompanyName = Trim(e.Text) '#p8论证功能#
        End If
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", "dba", "<db-password>", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Runs the batch for this account set with the connection just set; the batch work happens
        ' in OnMyTranProc.
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any progress bar is created if the input check fails.
        If OnCheckInput() = False Then Return False
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim pStep As New clsProStep(Me)

        ' The step count comes from clsProStep; each successful export step below advances the bar
        ' by one.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        GetNode(Me.TVItems)
        ' Called once after all checked nodes are walked, whatever each batch returned.
        OnTranBatchOK() '提示导出成功
    End Function

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Val turns the enum into a number so it can be compared with the stored export file
        ' types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overloads Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        m_dbArr = Nothing
        ' Copies the chosen year, period range, export path and export info into fields used by
        ' every OnTran* step.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        iMaxProjectCount = 0
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, e.g. periods 1 to 12 give 12. If
        ' the define file fails, nothing else is exported and the result stays False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - _
         BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()


        ' Steps run in a fixed order and each runs only if its file type is selected. The first
        ' failing or stopped step leaves OnMyTranProc False and skips the rest, including
        ' OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '记帐-02
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '2
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '3


        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True


    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        ' Always exports 12 monthly periods for CurYear, whatever period range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then 'eExportFileType.iExportPeriod 
            Exit Function
        End If
        ' A user stop counts as failure, so the step is not counted and the run ends.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True


    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""


        ' Empty SQL is passed for both project exports, so xExport_ToFile receives no query text.
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""


        OnTranAccount = False
        sSql = "SELECT acc_code"
        sSql += ",acc_name"
        sSql += ",acc_type"
        ' Balance direction: acc_dc_flag '1' maps to 1 and any other value, including null, maps
        ' to -1; the trailing 0 fills the last export column.
        sSql += ",case when acc_dc_flag='1' then 1 else -1 end "
        sSql += ",0"
        sSql += " FROM acc_table"
        sSql += " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False

        ' OnIsZZGLBal chooses between full monthly balances for the whole range and opening
        ' balances only.
        If OnIsZZGLBal(mFormInfo) Then

            sSql = "select acc_code"
            sSql += " ,acc_month"
            sSql += " ,Acc_QC_YE"
            sSql += " ,Acc_QC_Amount"
            sSql += " ,acc_debit"
            sSql += " ,acc_credit"
            sSql += " ,acc_debit_amount"
            sSql += " ,acc_credit_amount "
            sSql += " from DBA.acc_yeb "
            sSql += " where acc_year = " & CurYear
            ' Rows are ordered by month then account code, covering every month from BegPeriod to
            ' EndPeriod.
            sSql += " and acc_month between " & BegPeriod & " and " & EndPeriod
            sSql += " order by 2,1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function

        Else

            sSql = "select Acc_Code"
            sSql += ",Acc_QC_YE"
            sSql += ",Acc_QC_Amount"
            sSql += " FROM acc_yeb"
            sSql += " Where acc_year = " & CurYear
            ' Only the start period's opening balance and opening quantity are exported.
            sSql += " and acc_month= " & BegPeriod
            sSql += " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False

        sSql = ""

        ' The leading NULL fills the first export column. The two CASE columns split acc_amount by
        ' side: it goes to the first amount column when acc_debit is nonzero, otherwise to the
        ' second. For example, debit 0 and amount 5 gives 0 and 5.
        sSql = "SELECT NULL"
        sSql += ",m.acc_invoice_date"
        sSql += ",m.acc_invoice_month"
        sSql += ",m.acc_invoice_Type"
        sSql += ",m.acc_invoice_num"
        sSql += ",m.acc_invoice_fjs"
        sSql += ",b.acc_code"
        sSql += ",b.acc_profile"
        sSql += ",b.acc_debit"
        sSql += ",b.acc_credit"
        sSql += ",case when b.acc_debit<>0 then b.acc_amount else 0 end"
        sSql += ",case when b.acc_debit<>0 then 0 else b.acc_amount end"

        sSql += ",m.acc_invoice_zd"

        sSql += ",b.acc_xh"

        ' First part reads vouchers from acc_invoice_ljpz joined to its detail lines in acc_mxb on
        ' year, month and number.
        sSql += " FROM acc_invoice_ljpz m, acc_mxb b"
        sSql += " Where m.acc_invoice_year = b.acc_invoice_year"
        sSql += " and m.acc_invoice_month = b.acc_invoice_month"
        sSql += " and m.acc_invoice_num = b.acc_invoice_num"
        sSql += " and m.acc_invoice_year=" & CurYear
        sSql += " and m.acc_invoice_month between " & BegPeriod & " and " & EndPeriod

        ' When fn_CheckYear is True, rows from acc_invoice are appended with Union All; the column
        ' list matches the first part so both parts line up.
        If fn_CheckYear(CurYear) Then
            sSql += vbCrLf + " Union All" + vbCrLf
            sSql += " SELECT NULL"
            sSql += ",acc_invoice_date"
            sSql += ",acc_invoice_month "
            sSql += ",acc_invoice_type"
            sSql += ",acc_invoice_num"
            sSql += ",acc_invoice_fjs"
            sSql += ",acc_code"
            sSql += ",acc_profile"
            sSql += ",acc_debit"
            sSql += ",acc_credit"
            sSql += ",case when acc_debit<>0 then acc_amount else 0 end"
            sSql += ",case when acc_debit<>0 then 0 else acc_amount end"
            sSql += ",acc_invoice_zd "

            sSql += ",acc_xh"

            sSql += " FROM acc_invoice"
            sSql += " Where acc_invoice_year=" & CurYear & ""
            sSql += " and acc_invoice_month between " & BegPeriod & " and " & EndPeriod

        End If

        ' Orders the union by month, voucher type, voucher number and line number (acc_xh).
        sSql += " order by 3,4,5,14"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Private Function fn_CheckYear(ByVal iYear As Integer) As Boolean
        On Error GoTo Errh:
        Dim myClient As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String
        Dim value As String

        fn_CheckYear = False
        ' Uses its own client on m_sConn and reads the smallest zw_data_character for the year.
        sSql = "SELECT min(zw_data_character) FROM zw_data_order WHERE zw_year= " & iYear
        myClient.ConnectionString = m_sConn
        myClient.CommandText = sSql
        value = myClient.GetValue

        ' A value that formats to 0 returns True; any other value, or an error reaching Errh,
        ' leaves the result False.
        If xFormat(value, iDataFormat.iInteger, Nothing, 0) = 0 Then

            Return True
        End If
        Exit Function
Errh:

    End Function
End Class
