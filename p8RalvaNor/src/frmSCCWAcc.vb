' Reads a desktop accounting package's Access .MDB file and exports its periods, project types,
' projects, chart of accounts, balances and vouchers through the shared export class. OnP8Start
' configures the base form. OnLoadTree lists the accounts stored in the chosen file, and selecting
' one runs OnLoadTreeItem, which points the client connection at that file and fills the years and
' voucher periods. OnTranProc starts a background worker whose WorkProc calls OnTranBatch once per
' checked account, and CompleteProc reports the outcome on the form. OnMyTranProc writes the
' define file and then runs the OnTran* steps in a fixed order, all sharing TranPgr for progress
' and cancellation.
Imports CommLib

Public Class frmSCCWAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Configured once in OnP8Start and handed to the base form; its MyP8Client connection is
    ''' repointed to each account's file, and it carries TranPgr to the export layer.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Row of the account table taken from a tree node's Tag; column 4 holds the .MDB path that
    ''' OnLoadTree's query appends as a literal column.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Path of the .MDB being read; set in OnLoadTree, overwritten per account in OnLoadTreeItem
    ''' and WorkProc, and the only entry OnTranTableProc passes on.
    ''' </summary>
    Private m_sFile As String
    Private TranPgr As SysProg.AsyncHelper
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These copy the shared globals when the form is built; OnMyTranProc copies them again before
    ''' each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the count argument of the balance and voucher
    ''' exports; no shown code sets it to another value.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start routine runs first with no settings, and again at the end with mFormInfo
        ' filled in.
        MyBase.OnP8Start(Nothing)
        '需要设置的"导出选项"有（eCollectType，eDataBaseType, DataUsePath, DataFile, DataFileCaption, AcctUid, AcctPwd, AcctServer, IntArrExportInfo）  
        With mFormInfo
            .eCollectType = CommLib.clsComm.eCollectType.LocalFile
            .IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_FA, CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Wag, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
            .IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Access}
            .DataUsePath = False
            .DataFile = "*.MDB"
            .DataFileCaption = "速成数据文件 (*.MDB)"
            .AcctUid = "administrator"
            .AcctPwd = "<ACCESS_DB_PASSWORD>"
            ' AcctServer here is the Access workgroup file, passed as the server argument of
            ' xGetConntionString.
            .AcctServer = CommLib.clsFile.SupportPath & "Access\Va.mdw"
        End With
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo L0

        Return New ArrayList '默认客户端浏览方式没有考虑插件自定义的"账套格式",返回空集合可以根据"账套格式"搜索

L0:  '如果当前目录下找不到dbf文件则报错
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports success; the error branch is reached only if a runtime error is raised before
    ''' the Return.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        '可以直接从.txt文件中取到账套信息   
        Return True

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False
    End Function

    ''' <summary>
    ''' Ignores dbname and gives the base only the current .MDB path, so exactly one file is
    ''' processed per call.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim AcctSet As New ArrayList
        AcctSet.Add(m_sFile)
        MyBase.OnTranTableProc(AcctSet, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' If OnCheckInput fails, the function leaves with its default False and the controls stay
        ' enabled.
        If Not MyBase.OnCheckInput() Then Exit Function
        Me.EnableTranStatus(False) '造数状态，Button、选择框等控件不可用
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        ' WorkProc runs on the worker thread and CompleteProc after it ends; both are attached
        ' before RunWorkerAsync so neither event is missed.
        AddHandler Me.TranPgr.DoWork, AddressOf WorkProc
        AddHandler Me.TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The define file and each successful OnTran* step add one step to this total.
        Me.TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr '将 TranPgr 传递到了底层实现类（在那里取其要保持线程一致的"是否中断造数"的属性 Stoped）
        ' Returns at once with the default False; the real outcome is reported later by
        ' CompleteProc.
        TranPgr.RunWorkerAsync()
    End Function
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            '-----根据账套设置MyP8Client.Connectionstring（造数用）---------------
            For i = 0 To TVItems.Nodes.Count - 1
                ' Each checked top-level node is one account; m_sFile, the connection and the
                ' company name are reset per node before OnTranBatch, so accounts export one after
                ' another.
                If TVItems.Nodes(i).Checked Then
                    Me.m_sFile = TVItems.Nodes(i).Tag.item(4)
                    '如果节点不是商贸版，账套信息tag为空，否则tag是包含商贸版账套信息的datarow的集合
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' vAcct(4) is the file path column added in OnLoadTree, so the connection
                    ' opens that account's own .MDB with the workgroup file, user and password set
                    ' in OnP8Start.
                    mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, _
                     mFormInfo.eDataBaseType, vAcct(4), mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    sCompanyName = TVItems.Nodes(i).Text
                    OnTranBatch() '第一个循环，导出文件    
                End If
            Next i
        Catch ex As Exception
            ' An exception stops the loop for the remaining accounts; its message becomes
            ' e.Result, which CompleteProc treats as failure.
            e.Result = ex.Message
        Finally
            ' The progress window is disposed in every case, including after an exception.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        ' A non-null Result means WorkProc caught an error, so OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)
        '账套信息节点是dataset，账套信息tag是datatable(以下过程会为tag重新赋值)
        Dim tAcct As Object = Nothing
        Dim tStr As String = ""

        ' A null or empty file leaves the tree as the base call above cleared it.
        If IsNothing(sFile) OrElse sFile = "" Then
            Exit Sub
        Else
            m_sFile = sFile '速成管家的帐套参数
            tStr = "SELECT cAcctCode"
            tStr = tStr + ",cCompName"
            ' The path is returned as a fifth constant column so each row carries it; single
            ' quotes are doubled, e.g. C:\x'y.mdb becomes 'C:\x''y.mdb'.
            tStr = tStr + ",cAcctStartYear,cAcctYear,'" & Replace(CStr(sFile), "'", "''") & "'"
            tStr = tStr + " From t_account  "
            tStr = tStr + " Order By cAcctCode "
            ' A failing query is swallowed and leaves tAcct as Nothing, which the check below
            ' handles.
            Try
                Me.mFormInfo.MyP8Client.CommandText = tStr
                tAcct = Me.mFormInfo.MyP8Client.GetDataTable
            Catch ex As Exception
                '不需要报错，此处表示客户端浏览要读取的帐套信息表可能是不支持的客户端，实现类那里需要根据定义的帐套格式取信息
            End Try
            ' On no table or no rows a message is shown and cobServer is cleared, but the base
            ' still receives tAcct and the first account is still selected.
            If IsNothing(tAcct) OrElse tAcct.Rows.Count = 0 Then
                MsgBox("自动采集失败,速成财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                cobServer.Text = ""
            End If
            MyBase.OnLoadTree(tAcct)
            OnSelectFristAcct(TVItems)
        End If
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        MyBase.OnLoadTreeItem(Nothing)
        ' The tag row built in OnLoadTree holds 0 code, 1 company name, 2 start year, 3 account
        ' year, 4 file path.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        '--取帐套对应的年份--
        m_sFile = vAcct.Item(4)
        ' The connection must point at this file before OnLoadYear copies it into m_GetTableConn
        ' and OnLoadPeriod queries t_vouchpro.
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, _
            mFormInfo.eDataBaseType, m_sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        sCompanyName = vAcct.Item(1)
        OnLoadYear(vAcct.Item(2), vAcct.Item(3)) '取账套的所有会计期间（速成管家从账套中得到，允许用户选择导出部分期间，但是不检查期间是否存在）
        ' OnLoadPeriod ignores its argument and builds the period list itself.
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
    End Sub

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '需要调用Mybase.OnLoadYear，否则年份cob选择变更事件不起作用
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0) '默认客户端浏览方式不获取，由实现类获取(注意，如果返回DataTable类型必须有值)
        ' m_GetTableConn gets the account's connection so later table reads use the same .MDB.
        m_GetTableConn = Me.mFormInfo.MyP8Client.ConnectionString
        '客户端只返回导出信息,插件需要自己完成在指定年份账套中获取导出公共信息(科目体系，部门体系，客户信息,地区信息)
        If iStartYear <= 0 Then
            MsgBox("速成财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If
        Me.initChkExportInfo(Me.mFormInfo.IntArrExportInfo) '指定可以导出的信息
        MyBase.OnLoadYear(iStartYear, iEndYear)
        ' The normal path returns False, and the error branch also leaves the default False.
        Return False
L0:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        ' arrPeriod is not used; periods come from vouchers of mFormInfo.iBegYear, so only periods
        ' that have vouchers are offered.
        MyBase.OnLoadPeriod(Nothing)
        Dim year As Integer
        Dim tSrcTale As DataTable
        Dim tStr As String
        Dim arrTmpPeriod As New ArrayList
        tSrcTale = New DataTable
        year = Me.mFormInfo.iBegYear
        tStr = "SELECT distinct cPeriod From t_vouchpro "
        tStr = tStr + " where cAcctYear=" & year
        tStr = tStr + " Order By cPeriod"
        Me.mFormInfo.MyP8Client.CommandText = tStr
        tSrcTale = Me.mFormInfo.MyP8Client.GetDataTable
        For i = 0 To tSrcTale.Rows.Count - 1
            ' Each period is passed to the base as text, in the ascending order of the query.
            arrTmpPeriod.Add(tSrcTale.Rows(i)(0).ToString)
        Next
        MyBase.OnLoadPeriod(arrTmpPeriod)
        Return False
L0:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Writes monthly periods for CurYear with the fixed arguments 12 and 0. Like every OnTran*
    ''' step, it returns False if the export fails or the user stopped, and adds a progress step
    ''' only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.TranPgr, Me.mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        ' Reset before the balance and voucher exports read it.
        iMaxProjectCount = 0
        ' An empty SQL string is passed, so this form supplies no query for this file.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, strSql, Me.TranPgr, False, 1, "") Then
            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, strSql, Me.TranPgr, False, 1, "") Then
            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False
        strSql = "SELECT cSubCode"
        strSql = strSql + ",cSubName"
        ' Columns: code, name, first character of the code, direction sign (1 when cJdorien is
        ' '借', the debit side, otherwise -1), constant 0, parent code, level and detail flag.
        strSql = strSql + ",left(cSubCode,1)"
        strSql = strSql + ",iif(cJdorien='借',1 ,-1 )"
        strSql = strSql + ",0"
        strSql = strSql + ",cParentSub"
        strSql = strSql + ",cSubLevel"
        strSql = strSql + ",IsDetailSub"
        strSql = strSql + " FROM tc_SubCode "
        strSql = strSql + " Order By 1 "
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount2, Me.mFormInfo.MyP8Client, strSql, Me.TranPgr, False, 1, "") Then
            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim strSql As String = ""
        OnTranGLBal = False
        ' OnIsZZGLBal chooses between per-period balances for the whole range and only the opening
        ' balance of BegPeriod.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            strSql = "SELECT b.cSubCode"
            strSql = strSql + ",b.cPeriod"
            ' Opening balance is signed by direction: debit opening 500 and credit opening 200
            ' give 300 for a '借' account and -300 otherwise; occurrences and closing balances stay
            ' as separate debit and credit columns.
            strSql = strSql + ",(b.msbegbalj-b.msbegbald)*iif(s.cjdorien='借',1 ,-1 )"
            strSql = strSql + ",0"
            strSql = strSql + ",b.mSCurOccJ"
            strSql = strSql + ",b.mSCurOccD"
            strSql = strSql + ",b.msEndBalJ"
            strSql = strSql + ",b.msEndBalD"
            strSql = strSql + " from T_Balance b "
            strSql = strSql + " left join tc_SubCode s on b.cSubCode=s.cSubCode"
            strSql = strSql + " Where b.cAcctYear= " & CurYear
            ' BETWEEN is inclusive, so periods 3 to 5 export rows for 3, 4 and 5.
            strSql = strSql + " and b.cPeriod BETWEEN " & BegPeriod & " AND " & EndPeriod
            strSql = strSql + " ORDER by 1,2"
        Else
            strSql = "SELECT b.cSubCode"
            ' Only code, signed opening balance and constant 0; ORDER BY 1,2 sorts by code, then
            ' by that balance.
            strSql = strSql + ",(b.msbegbalj-b.msbegbald)*iif(s.cjdorien='借',1 ,-1 )"
            strSql = strSql + ",0"
            strSql = strSql + " from T_Balance b "
            strSql = strSql + " left join tc_SubCode s on b.cSubCode=s.cSubCode"
            strSql = strSql + " Where b.cAcctYear= " & CurYear
            strSql = strSql + " and b.cPeriod=" & BegPeriod
            strSql = strSql + " ORDER by 1,2"
        End If
        ' iMaxProjectCount is passed where the other exports pass 1.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, strSql, Me.TranPgr, False, iMaxProjectCount, "") Then

            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False
        ' Columns: empty text, date, period, voucher word, voucher number, 0, account code,
        ' summary, debit, credit, 0, 0, maker.
        strSql = "SELECT ''"
        strSql = strSql + ",p.dVoucherDate"
        strSql = strSql + ",p.cPeriod"
        strSql = strSql + ",p.cVouchword"
        strSql = strSql + ",p.iVoucherno"
        strSql = strSql + ",0"
        strSql = strSql + ",r.cSubCode"
        strSql = strSql + ",r.cDigest"
        strSql = strSql + ",r.mMoneyj"
        strSql = strSql + ",r.mMoneyd"
        strSql = strSql + ",0"
        strSql = strSql + ",0"
        strSql = strSql + ",p.cFormMaker "
        strSql = strSql + " from T_VouchRec r"
        ' Despite the left join, the WHERE on p drops entry lines with no matching voucher header.
        strSql = strSql + " left join t_Vouchpro p on r.nVoucherid=p.nVoucherid"
        strSql = strSql + " Where p.cPeriod Between " & BegPeriod & " and " & EndPeriod
        strSql = strSql + " and p.cAcctYear=  " & CurYear
        ' Sorted by date, period, voucher word, number, then account code.
        strSql = strSql + " Order by 2,3,4,5,7"
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, strSql, Me.TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If Me.TranPgr.Stoped Then Exit Function
        Me.TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function
    '导出老版本数据：只导lImportInfo=1 的信息
    '默认的文本导出格式：根据导出信息定制生成目的端的建表格式，不管目的端有多少个导出文件都必须按照数字顺序给出信息
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        OnMyTranProc = False
        '-----导出默认没有修改
        CurYear = iCurYear
        ' Together with CurYear above, copied again each run so the SQL uses the current selection
        ' rather than the one at form creation.
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = Me.sTmpExportPath   '根据导出信息由(过程)传来(只要非空就表示有下级目录)
        iExportInfo = mArrExportInfo
        ' Inclusive count: periods 3 to 5 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1
        Me.TranPgr.SetTipText("正在创建主文件...")
        '（速成管家的默认导出检查文件是否存在，生成文件时覆盖同名文件，如果管理器的文件存在必须由实现类自己判定，返回false阻止默认导出）
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        Me.TranPgr.AddStep()
        ' Only the financial export info writes data files; without it the run still succeeds and
        ' OnExportOK is called.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                ' A failed or cancelled step jumps to L0. The remaining steps are skipped, and
                ' OnExportOK is not run and False is returned.
                If Not OnTranPeriod() Then GoTo L0
            End If

            ' Each file type is written only if CheckExportFile lists it, in the order shown here.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then GoTo L0
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo L0
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo L0
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo L0
                '需要注意的是，后台管理器将跳过既有期间又有期初值的情况
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo L0
            End If

        End If
        OnMyTranProc = True
L0:
        ' Reached by the jumps above or by falling through; only a True result goes on to
        ' OnExportOK.
        If Not OnMyTranProc Then Exit Function
        '如果iExportInfo=33为文件号，需要调用Me.mExportClass.OnExportOK()非显示导出成功信息，如果是文件夹则显示导出成功信息
        mExportClass.OnExportOK()
        Return True
L1:
        ' A runtime error here or in any step called above lands at L1, logs the message in the
        ' export path and returns False.
        clsFile.xWriteLogs(Me.sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    '判断是否是速成管家支持的导出文件号  
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the file type into a number, which is looked up in the shared
        ' mArrExportFileType list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function
End Class
