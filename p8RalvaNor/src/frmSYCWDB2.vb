' Lists finance account sets found on the chosen server in a tree, loads year and period choices
' for the selected set, and exports the checked sets on a background worker. OnLoadTree picks one
' of two account loaders by load mode. Each row carries a code, display text and connection
' string, and is kept as the node's Tag and copied into vAcct, which later queries read for the
' zhtbm filter and the connection. OnTranProc starts the worker: WorkProc walks the checked nodes
' and calls the base batch for each, and CompleteProc reports the outcome. OnMyTranProc writes the
' define file, then each selected file type in a fixed order.
Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports System.ComponentModel
Public Class frmSYCWDB2
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Current account row: column 0 is the code used as the zhtbm filter, column 1 the display
    ''' text, column 2 the connection string.
    ''' </summary>
    Dim vAcct As DataRow
    Dim TranPgr As AsyncHelper
    Dim lPeriodCount As Integer, lDays As Integer
    ''' <summary>
    ''' Year and period defaults come from the base values and are refreshed at the start of each
    ''' OnMyTranProc run.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the account, opening balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Only read by fn_TBName under Oracle, where it prefixes table names.
    ''' </summary>
    Dim mDBName As String = ""
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        ' Marks the collection as database based and limits it to the finance export and SQL
        ' Server, before the base class gets the settings.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        OnP8Search = New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_
err_:
    End Function
    ''' <summary>
    ''' Returns AcctData rows of code, "code|name" text and a per-unit connection string. On early
    ''' exit or error the returned table has no rows, so OnLoadTree shows nothing.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo err_
        Dim sConn As String
        ' Connects to the server's master database so the account databases can be located first.
        sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSql As String = ""
        Dim CurDataT As New DataTable, s As String = ""
        OnLoadAcct = CurDataT
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        ' Looks for databases that hold BBDW and takes the first result table. The first column of
        ' its first row becomes the database that is read next.
        Dim t1 As DataTable = xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_Sybase, mFormInfo.MyP8Client, "BBDW", 0)(0)
        If t1 Is Nothing OrElse t1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无苏源财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        s = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, t1.Rows(0)(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        ' Returns the code, the code joined to the name with "|" for display, and the name, sorted
        ' by code.
        sSql = "select DWDM,DWDM || '|' || DWMC,DWMC from " & fn_TBName("BBDW", "")
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = s
        mFormInfo.MyP8Client.CommandText = sSql
        t1 = mFormInfo.MyP8Client.GetDataTable()
        CurDataT.TableName = "AcctData"
        CurDataT.Columns.Add("AcctNum")
        CurDataT.Columns.Add("AcctName")
        CurDataT.Columns.Add("sConn")
        Dim i As Integer, r As DataRow
        For i = 0 To t1.Rows.Count - 1
            r = CurDataT.NewRow
            r("AcctNum") = CStr(t1.Rows(i)(0))
            r("AcctName") = CStr(t1.Rows(i)(1))
            ' The third column (the unit name) is used as the database name in each row's
            ' connection string.
            r("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, t1.Rows(i)(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            CurDataT.Rows.Add(r)
        Next
        OnLoadAcct = CurDataT
        Exit Function
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Lists every database found with BBDW as its own account set. It returns Nothing when none is
    ''' found or an error occurs.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo errLine
        Dim CurDataT As DataTable
        Dim CurDataT1 As New DataTable
        Dim AllList As New ArrayList
        CurDataT = Nothing
        OnLoadAcctMore = CurDataT
        Dim sConn As String
        sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = sConn
        CurDataT = xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_Sybase, mFormInfo.MyP8Client, "BBDW", 0)(0)
        If CurDataT Is Nothing OrElse CurDataT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无苏源财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        CurDataT1.TableName = "AcctData"
        CurDataT1.Columns.Add("AcctNum")
        CurDataT1.Columns.Add("AcctName")
        CurDataT1.Columns.Add("sConn")
        Dim i As Integer, r As DataRow
        For i = 0 To CurDataT.Rows.Count - 1
            r = CurDataT1.NewRow
            r("AcctNum") = CurDataT.Rows(i)(0)
            ' The database name fills both the number and the display text. With no "|" in it, the
            ' full text becomes sCompanyName.
            r("AcctName") = CurDataT.Rows(i)(0)
            r("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, CurDataT.Rows(i)(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            CurDataT1.Rows.Add(r)
        Next
        If CurDataT1 Is Nothing Or CurDataT1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无苏源财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' Returning here skips the error handler below.
        Return CurDataT1
errLine:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the year range first, so it stays empty when the query finds no vouchers.
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String = ""
        Dim CurDataT As New DataTable, s As String
        Dim iEYear, iSYear As Integer

        s = vAcct(0)
        ' Gets the month range of each voucher year for the current account code. Single quotes
        ' are doubled so the code stays a literal.
        sSql = "select nian,min(yue),max(yue) from T_PZ where zhtbm='" & Replace(s, "'", "''") & "' "
        sSql = sSql & " group by nian"
        sSql &= " order by 1"
        ' Queries run against the selected account's own connection string.
        mFormInfo.MyP8Client.ConnectionString = vAcct(2)
        mFormInfo.MyP8Client.CommandText = sSql
        Dim InDataT As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If InDataT Is Nothing OrElse InDataT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失！", MsgBoxStyle.Information, "")
        Else
            InDataT = mFormInfo.MyP8Client.GetDataTable
            ' One row per voucher year, in order: the first and last rows give the range.
            iEYear = CommLib.clsComm.xFormat(InDataT.Rows(InDataT.Rows.Count - 1)(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iSYear = CommLib.clsComm.xFormat(InDataT.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            MyBase.OnLoadYear(iSYear, iEYear)
        End If
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim r As Long, rE As Long
        Dim a As New ArrayList
        ' The period list is always months 1 to 12, whatever the year.
        CurYear = mFormInfo.iBegYear
        r = 1 : rE = 12
        For i As Integer = r To rE
            a.Add(i)
        Next
        MyBase.OnLoadPeriod(a)
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim CurDataT As DataTable
        ' The base class's load mode decides between the single-source list and the list of
        ' databases. Any other mode leaves the tree empty.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            CurDataT = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            CurDataT = OnLoadAcctMore()
        Else
            CurDataT = Nothing
        End If
        Me.TVItems.Nodes.Clear()
        Dim n As TreeNode
        If CurDataT Is Nothing Then Exit Sub
        If CurDataT.Rows.Count = 0 Then Exit Sub
        Dim i As Integer
        For i = 0 To CurDataT.Rows.Count - 1
            n = New TreeNode
            n.Text = CurDataT.Rows(i)(1)
            ' The DataRow is stored on the node so that selection and export can restore vAcct
            ' from it.
            n.Tag = CurDataT.Rows(i)
            Me.TVItems.Nodes.Add(n)
        Next
        If Me.TVItems.Nodes.Count > 0 Then
            ' The first set is checked and made current, so the year range and customer name are
            ' filled without a click.
            Me.TVItems.Nodes(0).Checked = True
            Me.vAcct = CurDataT.Rows(0)
            Me.OnLoadYear(0, 0)
            Me.txtCustName.Text = Me.vAcct(1)
        End If
        Me.TVItems.ExpandAll()
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo errLine
        MyBase.OnLoadTreeItem(Nothing)
        Me.vAcct = e.Tag
        ' The text after "|" becomes the company name, e.g. "001|Head Office" gives "Head Office".
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If
        Me.OnLoadYear(0, 0)
        Me.OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
errLine:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information, "")
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' The function never assigns its result, so it returns False whether or not the worker
        ' starts.
        If Not Me.OnCheckInput() Then Exit Function
        Me.EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' The number of progress steps comes from ProgStepManage for this form.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For i As Integer = 0 To Me.TVItems.Nodes.Count - 1
                If Not Me.TVItems.Nodes(i).Checked Then Continue For
                ' Each Tag is the DataRow set by OnLoadTree, so vAcct(2) is that account's
                ' connection string.
                Me.vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                mFormInfo.MyP8Client.ConnectionString = Me.vAcct(2)
                If InStr(Me.TVItems.Nodes(i).Text, "|") > 0 Then
                    Me.sCompanyName = Trim(Split(Me.TVItems.Nodes(i).Text, "|")(1))
                Else
                    Me.sCompanyName = Trim(Me.TVItems.Nodes(i).Text)
                End If
                ' Runs one base export batch per checked account, with vAcct, the connection and
                ' the company name already switched to that account.
                MyBase.OnTranBatch()
            Next
        Catch ex As Exception
            ' The first exception stops the loop. Its message goes to CompleteProc through
            ' e.Result.
            e.Result = ex.Message
        Finally
            ' The progress window is disposed on success and on failure alike.
            TranPgr.DisposeProgress()
        End Try
    End Sub
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A non-empty Result means a failure, so OnTranBatchOK only runs when WorkProc finished
        ' without an exception.
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOk As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        bOk = False

        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is the inclusive span, e.g. BegPeriod 3 and EndPeriod 5 give 3 periods.
        ' A False result ends the run before any data file is written.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        ' Steps run in this fixed order, each only when its file type was selected. A step
        ' returning False stops the later ones and OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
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
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports monthly periods at 12 per year for CurYear. A stop request on the progress
        ' window makes the step return False.
        If Not mExportClass.xExportPeriod(Me.sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.TranPgr, mFormInfo.MyP8Client) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        ' Resets the shared count before the project exports, which pass an empty query.
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "SELECT kmbm"
        sSql &= ",kmmc"
        ' The first character of the account code serves as the category, e.g. "1001" gives "1".
        sSql &= ",left(kmbm,1)"
        sSql &= ",yefx "
        sSql &= ",0 "
        sSql &= " FROM T_KMBM "
        ' Only accounts of the current account set are listed, in code order.
        sSql &= " where zhtbm='" & Replace(vAcct(0).ToString, "'", "''") & "'"
        sSql &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = "", j As Integer
        OnTranGLBal = False
        ' OnIsZZGLBal chooses between monthly rows from the year table TJK<year> and opening
        ' balances from T_KMYE.
        If OnIsZZGLBal(mFormInfo) Then
            For j = BegPeriod To EndPeriod
                ' Drops the first two characters of 代码, e.g. "AB1001" gives "1001".
                sSql = "SELECT substring(代码,3,len(代码)-2)"
                ' Codes starting with 1 or 4 keep the sign of 结余+贷额-借额 and the rest are negated.
                ' For example, 结余 100, 贷额 30 and 借额 20 give 110 for code "1001" and -110 for
                ' "2202".
                sSql &= ",(case when left(substring(代码,3,len(代码)-2),1)='1' or left(substring(代码,3,len(代码)-2),1)='4' then 1 else -1 end) * (结余+贷额-借额) "
                sSql &= ",0"
                sSql &= " ,借额 "
                sSql &= " ,贷额 "
                sSql &= " ,数借 "
                sSql &= " ,数贷 "
                sSql &= " FROM TJK" & CurYear
                sSql &= " where 月份=" & j
                sSql &= " and 代码 is not null"
                sSql &= " ORDER BY 1"
                ' The Boolean argument is False only for the first month. With periods 1 to 3 it
                ' is False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, (j > BegPeriod), 1, "") Then Exit Function
                If TranPgr.Stoped Then Exit Function
            Next
            ' The whole monthly loop counts as a single progress step.
            TranPgr.AddStep()
        Else
            sSql = "SELECT b.kmbm"
            sSql &= ",sum(a.qchye)"
            sSql &= ",sum(a.qchshl)"
            sSql &= " from T_KMYE a "
            sSql &= " left join T_KMBM b on a.kmid=b.kmid "
            sSql &= " WHERE a.nian=" & CurYear & " "
            ' Only the opening balance of the start period is read, summed per account code.
            sSql &= " and a.yue=" & BegPeriod & " "
            sSql &= " and b.zhtbm='" & Replace(vAcct(0).ToString, "'", "''") & "'"
            sSql &= " and (a.qchye<>0 or a.qchshl<>0)"
            ' Keeps only rows whose account has mx='1' and a nonzero amount or quantity.
            sSql &= " and b.mx='1'"
            sSql &= " group by b.kmbm"
            sSql &= " ORDER BY b.kmbm"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = "", sltID As String = ""
        OnTranGLVoucher = False
        ' The first output column is an empty literal.
        sSql = "SELECT ''"
        sSql &= ",b.pzrq"
        sSql &= ",b.yue"
        sSql &= ",d.qc"
        sSql &= ",b.pzhID"
        sSql &= ",b.fjs"
        sSql &= ",c.kmbm"
        sSql &= ",a.zhaiyao"
        sSql &= ",a.jfje"
        sSql &= ",a.dfje"
        ' The quantity goes to the first quantity column when fx is 1 and to the second when fx is
        ' -1. Any other fx gives 0 in both.
        sSql &= ",case when a.fx=1 then a.sl else 0 end"
        sSql &= ",case when a.fx=-1 then a.sl else 0 end"
        sSql &= ",b.zhdr"
        sSql &= " from t_pzmx a  "
        sSql &= " left join t_pz b on a.pzhid=b.pzhid"
        sSql &= " left join T_KMBM c on a.KMID=c.kmid"
        sSql &= " left join t_pzlx d on b.pzlxbm=d.pzlxbm"
        ' Limits the vouchers to the current account set, CurYear and the chosen month range,
        ' inclusive at both ends.
        sSql &= " where b.zhtbm='" & Replace(vAcct(0).ToString, "'", "''") & "' and b.nian=" & CurYear & ""
        sSql &= " and b.yue >= " & BegPeriod & " and b.yue <= " & EndPeriod & ""
        ' Sorts by month, voucher type and voucher id, so the lines of one voucher stay together.
        sSql &= " ORDER BY 3,4,5 "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Only under Oracle is the name prefixed with mDBName and a dot. OnP8Start sets SQL
        ' Server, so names such as "BBDW" pass through unchanged.
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If Not sAliasName = "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into its number, and that number is looked up in the list of selected
        ' export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
