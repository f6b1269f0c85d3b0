' Lists the accounting sets found on a SQL Server instance, shows them in a tree and exports the
' checked ones to files through the inherited export class. OnLoadTree picks a loader by
' m_eLoadType; each loader returns AcctData rows (AcctNum, AcctName, sConn), and the node for each
' row keeps that row in its Tag. Selecting a node stores the row in vAcct and reloads the year
' range and periods 1 to 12. OnTranProc runs WorkProc on an AsyncHelper; for each checked node,
' WorkProc points mFormInfo.MyP8Client at that row's sConn and calls OnTranBatch. OnMyTranProc
' writes the define file and then runs the enabled export steps in a fixed order. The steps share
' the client's connection, the period fields and TranPgr, and each step stops early once the user
' stops the progress.
Imports SysProg
Imports p8Form
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm

''' <summary>
''' Form for SQL Server sources only. Every query below reads tables whose names end in the year,
''' such as KMDM2019, so CurYear must be a year that exists in the selected database.
''' </summary>
Public Class frmDszxSQL
    Inherits frmP8Form

    Private mFormInfo As New clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' The selected account row. Index 0 is AcctNum, 1 is AcctName and 2 is sConn, the connection
    ''' string that OnLoadYear and WorkProc use.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew in each OnTranProc run and shared with mFormInfo and every export step, which
    ''' report steps and check Stoped on it.
    ''' </summary>
    Private TranPgr As AsyncHelper

    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the globals and are read again from them at the start of
    ''' OnMyTranProc, so the export always uses the values current at that moment.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType

    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the count argument to the account,
    ''' opening-balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The first call runs the base start with no form info. The second call runs after
        ' mFormInfo has been set to a SQL Server database source with only the financial export.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Nothing runs after the jump target, so this returns the default False.
        On Error GoTo L0

L0:
    End Function

    Private Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim m_sConnection As String
        Dim vfind As String
        Dim m_SQL As String = ""

        Dim mAcct As New DataTable

        ' Connects to the master database with the server, user and password typed on the form in
        ' order to search for databases.
        m_sConnection = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Dim mRs As DataTable

        vfind = ""
        ' Until this line an error makes the function return Nothing. After it, the handler
        ' returns mAcct as it stands at the moment of the error.
        OnLoadAcct = mAcct

        mFormInfo.MyP8Client.ConnectionString = m_sConnection
        mFormInfo.MyP8Client.CommandText = m_SQL

        ' Takes the first table that xSQL_FindDB returns for a search on ZWTABLE. Its first cell
        ' is the database that holds the list of sets.
        mRs = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ZWTABLE", 0)(0)
        If mRs Is Nothing OrElse mRs.Rows.Count = 0 Then
            MsgBox("无电算之星帐套！", MsgBoxStyle.Information, "")
            Return OnLoadAcct
        End If

        vfind = xGetConntionString(ConfigData, m_DataBaseType, CStr(mRs.Rows(0)(0)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        m_SQL = "select ID,帐套名,'" & mRs.Rows(0)(0) & "_'+convert(varchar, ID) from ZWTABLE"

        mFormInfo.MyP8Client.ConnectionString = vfind
        mFormInfo.MyP8Client.CommandText = m_SQL

        mRs = mFormInfo.MyP8Client.GetDataTable

        mAcct.TableName = "AcctData"
        mAcct.Columns.Add("AcctNum")
        mAcct.Columns.Add("AcctName")
        mAcct.Columns.Add("sConn")
        Dim i As Integer
        Dim vNew As DataRow
        For i = 0 To mRs.Rows.Count - 1
            vNew = mAcct.NewRow
            vNew("AcctNum") = CStr(mRs.Rows(i)(0))
            vNew("AcctName") = CStr(mRs.Rows(i)(1))
            vNew("sConn") = xGetConntionString(ConfigData, m_DataBaseType, CStr(mRs.Rows(i)(2)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            mAcct.Rows.Add(vNew)
        Next
        Return mAcct

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Variant for servers where each set is a separate database found by a search on ZTB. Each
    ''' database name serves as the number, the name and the connection target.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim mAcct As New DataTable
        Dim varr As New ArrayList
        Dim m_sConnection As String
        Dim m_SQL As DataTable = Nothing
        ' m_SQL is still Nothing here, so the early returns below and the error handler return
        ' Nothing, not an empty table.
        OnLoadAcctMore = m_SQL


        m_sConnection = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConnection
        m_SQL = CType(xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ZTB", 0)(0), DataTable)


        If (m_SQL Is Nothing) OrElse (m_SQL.Rows.Count = 0) Then
            MsgBox("无电算之星帐套！", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If


        mAcct.TableName = "AcctData"
        mAcct.Columns.Add("AcctNum")
        mAcct.Columns.Add("AcctName")
        mAcct.Columns.Add("sConn")


        Dim vNew As DataRow
        For i As Integer = 0 To m_SQL.Rows.Count - 1
            vNew = mAcct.NewRow
            vNew("AcctNum") = m_SQL.Rows(i)(0)
            vNew("AcctName") = m_SQL.Rows(i)(0)
            vNew("sConn") = xGetConntionString(ConfigData, m_DataBaseType, CStr(m_SQL.Rows(i)(0)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            mAcct.Rows.Add(vNew)
        Next

        ' mAcct is never Nothing at this point, so only an empty result reaches this message.
        If (mAcct Is Nothing) Or (mAcct.Rows.Count = 0) Then
            MsgBox("无电算之星帐套！", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If

        Return mAcct

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMaxYear As Integer
        Dim iMinYear As Integer
        ' Resets the base year range before querying, so a failed query leaves the range empty
        ' rather than stale.
        MyBase.OnLoadYear(0, 0)

        Dim vfind As String = ""

        Dim mRs As New DataTable


        If m_eLoadType = eLoadType.Acct Then
            ' Year tables are named kmdm followed by four digits. substring(name,5,4) takes those
            ' digits, so kmdm2019 gives 2019, and names ending in $ are skipped. Both load types
            ' use the same query.
            vfind = "select max(substring(name,5,4)),min(substring(name,5,4)) "
            vfind &= " from sysobjects where name like 'kmdm%' and  name not like '%$'"

        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vfind = "select max(substring(name,5,4)),min(substring(name,5,4)) "
            vfind &= " from sysobjects where name like 'kmdm%' and  name not like '%$'"

        End If

        mFormInfo.MyP8Client.ConnectionString = vAcct(2)
        mFormInfo.MyP8Client.CommandText = vfind
        mRs = mFormInfo.MyP8Client.GetDataTable

        ' A NULL max or min, when the database has no kmdm tables, is formatted to 0.
        iMaxYear = xFormat(mRs.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
        iMinYear = xFormat(mRs.Rows(0)(1), iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iMinYear, iMaxYear)

    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing) '加载默认账套数据

        Dim iPeriodCount As Long
        Dim iEndCount As Long
        Dim lRet As New ArrayList
        Dim i As Integer

        ' Periods are always the months 1 to 12, whatever is in the database. CurYear follows the
        ' start year chosen on the form.
        CurYear = mFormInfo.iBegYear
        iPeriodCount = 1
        iEndCount = 12
        For i = iPeriodCount To iEndCount
            lRet.Add(i)
        Next
        MyBase.OnLoadPeriod(lRet)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim mRs As DataTable
        Dim vNewNode As TreeNode
        Dim i As Integer

        If m_eLoadType = eLoadType.Acct Then
            mRs = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            mRs = OnLoadAcctMore()
        Else
            mRs = Nothing
        End If

        ' The tree is cleared even when loading fails, so a failed reload leaves no stale sets to
        ' check.
        TVItems.Nodes.Clear()
        If mRs Is Nothing Then Exit Sub
        If mRs.Rows.Count = 0 Then Exit Sub

        For i = 0 To mRs.Rows.Count - 1
            vNewNode = New TreeNode
            vNewNode.Text = mRs.Rows(i)(1)
            vNewNode.Tag = mRs.Rows(i)
            TVItems.Nodes.Add(vNewNode)
        Next
        ' The first set is checked and selected by default, so its years and customer name are
        ' filled in without a click.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            vAcct = mRs.Rows(0)
            OnLoadYear(0, 0)
            txtCustName.Text = vAcct(1)
        End If
        TVItems.ExpandAll()
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo lerr
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = e.Tag

        ' Node text such as 001|Name yields the company name Name. Text without a bar is used
        ' whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
lerr:
        MsgBox(Err.Description, MsgBoxStyle.Information, "")
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' OnTranProc never sets its result, so it returns False even after the export starts, and
        ' the export itself continues in WorkProc.
        If Not OnCheckInput() Then Exit Function

        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from ProgStepManage for this form. Each export step below calls
        ' AddStep once.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Runs on the worker thread. The sets are exported one after another, and each one
            ' rewrites vAcct, the client's connection string and sCompanyName before OnTranBatch.
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = vAcct(2)
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the loop and leaves the remaining checked sets unexported. Its
            ' message becomes the result that CompleteProc shows.
            e.Result = ex.Message
        Finally
            ' Runs whether or not an exception occurred, so the progress window is removed before
            ' CompleteProc runs.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A non-empty result means WorkProc failed, and in that case OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bOK = False

        '创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod-BegPeriod+1, so periods 3 to 5 give 3. If this fails, the
        ' function returns False and nothing else is exported.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        ' The order of the steps is fixed. Each step runs only if its file type is enabled, and
        ' the first step that fails or is stopped ends the export without OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function


        End If

        mExportClass.OnExportOK()
        Return True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim m_SQL As String = ""
        OnTranPeriod = False

        ' Always writes 12 monthly periods for CurYear, matching OnLoadPeriod.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim m_SQL As String = ""
        iMaxProjectCount = 0
        OnTranProjectType = False

        ' An empty query is passed, so the project-type file contents come from the export class
        ' itself.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, m_SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranProject() As Boolean

        Dim m_SQL As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, m_SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim m_SQL As String = ""
        OnTranAccount = False

        '科目
        m_SQL = "SELECT substring(代码,3,len(代码)-2)"
        m_SQL &= ",名称"
        m_SQL &= ",left(substring(代码,3,len(代码)-2),1) "
        m_SQL &= ",case when  left(substring(代码,3,len(代码)-2),1)='1' or left(substring(代码,3,len(代码)-2),1)='4' then ' 1' else '-1' end "
        m_SQL &= ",0"
        m_SQL &= " FROM KMDM" & CurYear
        m_SQL &= " where  代码 is not null"
        m_SQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, m_SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function


    Private Function OnTranGLBal() As Boolean
        Dim m_SQL As String = ""
        Dim lPer As Integer

        OnTranGLBal = False

        ' With OnIsZZGLBal true, a balance row set is exported for every period from BegPeriod to
        ' EndPeriod, with debit, credit and quantity columns. Otherwise only BegPeriod is
        ' exported, as an opening balance.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For lPer = BegPeriod To EndPeriod

                m_SQL = "SELECT substring(代码,3,len(代码)-2)"
                m_SQL &= "," & lPer
                ' The balance is (结余+贷额-借额) times the sign. For code ab1001, with 结余 100, 贷额 30
                ' and 借额 50, this gives 1*(100+30-50)=80. A code starting 2 after the prefix gives
                ' -80.
                m_SQL &= ",(case when left(substring(代码,3,len(代码)-2),1)='1' or left(substring(代码,3,len(代码)-2),1)='4' then 1 else -1 end) * (结余+贷额-借额) "
                m_SQL &= ",0"

                m_SQL &= " ,借额 "
                m_SQL &= " ,贷额 "
                m_SQL &= " ,数借 "
                m_SQL &= " ,数贷 "

                m_SQL &= " FROM TJK" & CurYear
                m_SQL &= " where 月份=" & lPer
                m_SQL &= " and 代码 is not null"
                m_SQL &= " ORDER BY 1"

                ' The Boolean argument is False only for the first period, so the periods after it
                ' go to the same file type. TranPgr steps once for the whole loop.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, m_SQL, TranPgr, lPer > BegPeriod, 1, "") Then Exit Function
                If TranPgr.Stoped Then Exit Function

            Next
            TranPgr.AddStep()
        Else
            m_SQL = "SELECT substring(代码,3,len(代码)-2)"
            m_SQL &= ",(case when left(substring(代码,3,len(代码)-2),1)='1' or left(substring(代码,3,len(代码)-2),1)='4' then 1 else -1 end) * (结余+贷额-借额) "
            m_SQL &= ",0"

            m_SQL &= " FROM TJK" & CurYear
            m_SQL &= " where 月份=" & BegPeriod
            m_SQL &= " and 代码 is not null"
            m_SQL &= " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, m_SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If

        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim m_SQL As String = ""
        Dim mSqlCount As String = ""

        OnTranGLVoucher = False

        '凭证表
        m_SQL = " SELECT m.ID"
        m_SQL &= ",convert(varchar(100), 日期,23)"
        ' Style 101 (mm/dd/yyyy) begins with the month, the voucher's period.
        m_SQL &= ",convert(int, left(convert(varchar(100),日期,101),2)) as 期间"
        m_SQL &= ",种类"
        m_SQL &= ",号数"
        m_SQL &= ",附件"
        m_SQL &= ",substring(代码,3,len(代码)-2)"
        m_SQL &= ",摘要"
        m_SQL &= ",借额"
        m_SQL &= ",贷额"
        m_SQL &= ",数借"
        m_SQL &= ",数贷"
        m_SQL &= ",制证"
        m_SQL &= " From CP" & CurYear & " c"
        m_SQL &= " inner join CPMS" & CurYear & " m on c.ID=m.PZID "
        ' Only the months BegPeriod to EndPeriod of the year table are exported.
        m_SQL &= " where month(日期) between " & BegPeriod & " and " & EndPeriod
        ' The lines are ordered only by period, so the order of vouchers within a month is left to
        ' the server.
        m_SQL &= " order by 期间"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, m_SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the file type's numeric value is in the list of enabled export file types
        ' held by mclsExportFileType.
        Return mclsExportFileType.mArrExportFileType.contains(Val(i))
    End Function

End Class
