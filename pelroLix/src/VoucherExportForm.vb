''' <summary>
''' Exports the general ledger of a Sybase accounting database to export files through mExportClass:
''' accounting periods, counterparty units, accounts, opening balances and vouchers. OnLoadTree
''' connects to master and fills the tree with the databases returned for the table PZITEM.
''' Selecting a node sets mDBName and m_sConn, then loads that database's years and periods.
''' OnTranProc creates the progress object pAvi and walks the checked leaves through GetNode; each
''' one goes to iniTranPar, which rebuilds the connection before the base batch runs. OnMyTranProc
''' then writes each selected file, and every query takes its table prefix from mDBName through
''' fn_TableName.
''' </summary>
Public Class VoucherExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings object handed to the base form; its MyP8Client holds the connection string and
    ''' command text that every query in this class reuses.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    '目标文件所在的路径
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    '当前年度
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Never reassigned in this class, so fn_TableName always takes its Sybase branch and yields
    ''' names of the form db..table.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase
    '要输出的表数组
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    '主表(JZBZ表)结构
    Private vItem As DataTable
    Private sItemValue As String
    '数据库连接字符串
    Private m_sConn As String
    Private m_DataConn As String
    Private sVersion As String
    '最后一年的第一个月(期初数)
    Private BegDate As String
    '最后一年的第一个月(期初数)
    Private EndDate As String
    Private m_Curdbname As String


    Private GetZTDB As String
    ''' <summary>
    ''' Database of the account set being worked on; every table name built by fn_TableName is
    ''' prefixed with it, so it must be set before any query runs.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' The base start runs first with Nothing and then again with mFormInfo, once collection type,
    ''' the single export kind (finance) and the single database type (Sybase) are filled in.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Sybase}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList()
    End Function
    ''' <summary>
    ''' A non-empty parameter is written into the server box and True is returned; an empty one, or
    ''' any error, falls through to the end and returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_

        If StartPara <> "" Then
            Me.cobServer.Text = StartPara

            Return True

        End If
Err_:

    End Function




    Private Function OnLoadAcctMore() As DataTable

        On Error GoTo Err_

        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)

    End Function

    ''' <summary>
    ''' Distinct NIAN values are read in ascending order, so the first row is the earliest year B
    ''' and the last row is the latest year E. If no row comes back, the message is shown and B and
    ''' E stay 0 when passed to the base. Uses m_sConn, so the connection for mDBName must already
    ''' be built.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim mTable As DataTable
        Dim E As Integer, B As Integer
        '加载年度

        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err_
        Dim sSql As String = ""
        sSql = "Select distinct NIAN "
        sSql = sSql + " from " + fn_TableName("JZBZ")
        sSql = sSql + " where not KSRQ is null"
        sSql = sSql + " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(mTable) OrElse mTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", vbCritical)
        Else
            '确定帐套的年度
            B = mTable.Rows(0)(0)
            E = mTable.Rows(mTable.Rows.Count - 1)(0)
        End If

        sSql = "select * "
        sSql = sSql + " from " + fn_TableName("KM")
        sSql = sSql + " where KMDM like '1%'"
        sSql = sSql & " and NIAN=" & B

        mFormInfo.MyP8Client.CommandText = sSql
        mTable = mFormInfo.MyP8Client.GetDataTable()

        MyBase.OnLoadYear(B, E)
        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
        Exit Function
    End Function


    ''' <summary>
    ''' arrPeriod is not read. The year comes from mFormInfo.iBegYear, and each distinct month (YUE)
    ''' with a start date is collected in ascending order. If no row comes back, a message is shown
    ''' and an empty list still goes to the base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim sSql As String
        Dim vDataTable As DataTable = Nothing
        Dim arrResult As New ArrayList()
        Dim i As Integer

        '加载期间数
        On Error GoTo Err_
        MyBase.OnLoadPeriod(Nothing)

        CurYear = mFormInfo.iBegYear

        sSql = "Select distinct YUE "
        sSql = sSql + " from " + fn_TableName("JZBZ")

        sSql = sSql & " WHERE NIAN=" & CurYear
        sSql = sSql + " and not KSRQ is null"
        sSql = sSql + " order by 1 "

        mFormInfo.MyP8Client.CommandText = sSql
        vDataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", vbCritical)
        Else
            For i = 0 To vDataTable.Rows.Count - 1
                arrResult.Add(vDataTable.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrResult)
        Exit Function
Err_:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)

    End Function
    '迭代获取节点
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked = True AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                '执行方法
                Me.iniTranPar(vNode)
            Else
                '递归
                Call GetNode(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Column index 2 of the node's DataRow is the database name. The company name is the trimmed
    ''' text after the first "|", so "a | b | c" gives "b"; text with no bar is used whole. Server
    ''' mode passes the server box with blank instance and port; otherwise IP, instance and port are
    ''' used.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '初始化新一个帐号的执行条件
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If
        If Me.bolConWithServer = True Then
            Me.m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            Me.m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' The client must point at the selected database before the base batch starts, because
        ' every export query runs on this connection.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function


    ''' <summary>
    ''' The check fails before anything is exported, and the function then returns False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '开始进行数据转换
        If Not MyBase.OnCheckInput() Then Exit Function
        '实例化一个进度类
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        '指定进度指针
        mFormInfo.TranPgr = pAvi

        '实例化一个进度步骤类
        Dim pStep As New p8Form.clsProStep(Me)
        ' The progress object is created and attached to mFormInfo before the tree walk, because
        ' OnMyTranProc and every export step call methods on pAvi.
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        '根据选择的帐套信息进行转换
        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' The connection goes to the master database, because the tree lists databases rather than
    ''' tables of one account set. After the tree is filled, the first account is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim sSql As String
        On Error GoTo Err_

        MyBase.OnLoadTree(Nothing)
        '取所有被管理的帐套
        sSql = ""
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim mData As Object = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_Sybase, mFormInfo.MyP8Client, "PZITEM")
        MyBase.OnLoadTree(mData)
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical)
    End Sub

    '加载别一级的树(第二层次的用户帐号)
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '指定加载标识

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If InStr(e.Text, "|") > 0 Then
                Me.sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                Me.sCompanyName = Trim(e.Text)
            End If
            If Me.bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                Me.m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            '加载年度
            OnLoadYear(0, 0)
            '加载期间
            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub


    ''' <summary>
    ''' Year, periods, path and export list are refreshed from shared values. The definition file
    ''' gets the period count EndPeriod-BegPeriod+1, so periods 4 to 6 give 3. The steps then run in
    ''' a fixed order, each only when CheckExportFile selects its type. The first selected step that
    ''' returns False ends the export with False, so OnExportOK is skipped.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolResult As Boolean = False '转换是否成功的标识
        '总的导出/转换步骤数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolResult = False
        Me.iMaxProjectCount = 1

        pAvi.xSetTipText("正在创建主文件...")
        ' When the definition file cannot be written, nothing else is exported and the function
        ' returns False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '总帐
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not Me.OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not Me.OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not Me.OnTranProject() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not Me.OnTranAccount() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not Me.OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not Me.OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True

    End Function
    '=========================传出总帐========================================

    '导出期间
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim mArrData As ArrayList
        Dim bolResult As Boolean = False
        sSql = "select YUE"
        sSql = sSql & ",KSRQ"
        sSql = sSql & ",JSRQ"
        ' Unlike the other steps, this query ignores BegPeriod and EndPeriod and always exports
        ' every month of the year.
        sSql = sSql & " from " & fn_TableName("JZBZ", "")
        sSql = sSql & " where NIAN = " & CurYear
        sSql = sSql + " and not KSRQ is null"
        sSql = sSql & " order by 1"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Over
        pAvi.xAddStep()
        bolResult = True
Over:
        Return bolResult
    End Function

    '导出往来单位类型
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim mArrData As ArrayList
        Dim bolResult As Boolean = False

        'DM WL  
        'MC 往来单位 

        sSql = "select distinct 'WL'"
        sSql = sSql & ",'往来单位'"
        sSql = sSql & " from " & fn_TableName("WLDW", "")
        sSql = sSql & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Over
        pAvi.xAddStep()
        bolResult = True
Over:
        Return bolResult
    End Function
    '导出往来单位
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim mArrData As ArrayList
        Dim bolResult As Boolean = False
        ' WL  
        '单位代码\单位名称\联系人\联系电话\联系地址\银行帐号\开户银行\联系方式

        sSql = "select 'WL' "
        sSql = sSql & ",CODE"
        sSql = sSql & ",NAME"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " from " & fn_TableName("WLDW", "")
        sSql = sSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Over
        pAvi.xAddStep()
        bolResult = True
Over:
        Return bolResult
    End Function

    '传出科目
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bolResult As Boolean = False

        sSql = "SELECT KMDM"
        sSql = sSql & ",convert(char,MC)"
        sSql = sSql & ",FL"
        sSql = sSql & ",case when FL=1 or FL=4 then 1 else -1 end"
        sSql = sSql & ",(select case when count(*)>0 then 1 else 0 end from " & Fn_TableName("DWWLZZ", "") & " where KMID=KM.KMID)"
        sSql = sSql & ",(select case when count(*)>0 then 'WL' else '' end from " & Fn_TableName("DWWLZZ", "") & " where KMID=KM.KMID)"
        sSql = sSql & " FROM " & Fn_TableName("KM", "KM")
        sSql = sSql & " where NIAN=" & CurYear
        sSql = sSql & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Over
        pAvi.xAddStep()
        bolResult = True
Over:
        Return bolResult
    End Function


    ''' <summary>
    ''' OnIsZZGLBal picks the mode. The first mode writes one block per period from BegPeriod to
    ''' EndPeriod with the opening balance before that month and the month's debit and credit sums.
    ''' The second mode writes a single opening balance before BegPeriod, per account and per
    ''' account plus counterparty.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bolResult As Boolean = False
        Dim i As Integer 'As Integer
        Dim j As Integer 'As Integer


        '生成期初余额
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                sSql = "SELECT p.KMDM "
                sSql = sSql & "," & i
                sSql = sSql & ",convert(decimal(20,2),SUM((z.JFJE-z.DFJE) * (case when p.FL=1 or p.FL=4 then 1 else -1 end))) "
                sSql = sSql & ",0"
                sSql = sSql & ",sum(zz.JFJE)"
                sSql = sSql & ",sum(zz.DFJE)"
                sSql = sSql & ",0"
                sSql = sSql & ",0"
                sSql = sSql & " from KM p"
                sSql = sSql & ",KM a"
                sSql = sSql & ",ZZ z"
                sSql = sSql & ",ZZ zz"
                sSql = sSql & " where p.NIAN=" & CurYear
                sSql = sSql & " and a.NIAN=" & CurYear
                sSql = sSql & " and z.YUE < " & i
                sSql = sSql & " and z.KMID=a.KMID"
                ' rtrim drops trailing spaces from the parent code so that it works as a prefix.
                ' Parent p therefore sums itself and every descendant account a, so 1001 covers
                ' 100101.
                sSql = sSql & " and a.KMDM like rtrim(p.KMDM)+'%'"
                sSql = sSql & " and zz.KMID=a.KMID"
                sSql = sSql & " and zz.YUE=" & i
                sSql = sSql & " group by p.KMDM"
                sSql = sSql & " order by 1"

                ' The flag passed here is False only for the first period and True for each later
                ' one, so each later period's rows go to the same file type as the first.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1) Then
                    Exit Function
                End If
                ' If progress is stopped partway through the loop, the function returns False and
                ' the step is not counted.
                If pAvi.xStoped() Then GoTo Over
            Next
            pAvi.xAddStep()
        Else
            '不打通
            sSql = "SELECT p.KMDM "
            sSql = sSql & ",NULL"
            sSql = sSql & ",convert(decimal(20,2),SUM((z.JFJE-z.DFJE) * (case when p.FL=1 or p.FL=4 then 1 else -1 end))) "
            sSql = sSql & ",0"
            sSql = sSql & " from " & Fn_TableName("KM", "p")
            sSql = sSql & "," & Fn_TableName("KM", "a")
            sSql = sSql & "," & Fn_TableName("ZZ", "z")
            sSql = sSql & " where p.NIAN=" & CurYear
            sSql = sSql & " and a.NIAN=" & CurYear
            sSql = sSql & " and z.YUE < " & BegPeriod
            sSql = sSql & " and z.KMID=a.KMID"
            sSql = sSql & " and a.KMDM like rtrim(p.KMDM)+'%'"
            sSql = sSql & " group by p.KMDM "
            sSql = sSql & " having convert(decimal(20,2),SUM((z.JFJE-z.DFJE) * (case when p.FL=1 or p.FL=4 then 1 else -1 end)))<>0 "
            ' The second half repeats the balance per account and counterparty from DWWLZZ, with
            ' no prefix roll-up. Ordering by 1,2 places these rows next to the account row.
            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT a.KMDM "
            sSql = sSql & ",z.WLDW"
            sSql = sSql & ",convert(decimal(20,2),SUM((z.JFJE-z.DFJE) * (case when a.FL=1 or a.FL=4 then 1 else -1 end))) "
            sSql = sSql & ",0"
            sSql = sSql & " from " & Fn_TableName("KM", "a")
            sSql = sSql & "," & Fn_TableName("DWWLZZ", "z")
            sSql = sSql & " where a.NIAN=" & CurYear
            sSql = sSql & " and z.YUE < " & BegPeriod
            sSql = sSql & " and z.KMID=a.KMID"

            sSql = sSql & " group by a.KMDM,z.WLDW"
            sSql = sSql & " having convert(decimal(20,2),SUM((z.JFJE-z.DFJE) * (case when a.FL=1 or a.FL=4 then 1 else -1 end)))<>0 "
            sSql = sSql & " order by 1,2"


            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped() Then GoTo Over
            pAvi.xAddStep()

        End If


        bolResult = True
Over:
        Return bolResult
    End Function

    '导出凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bolResult As Boolean = False
        '凭证ID 凭证日期 凭证期间 凭证字 凭证号 附单据数 科目代码 往来单位代码 摘要 金额外币 金额人民币 单据类型 金额数量 单位 

        '凭证ID0',,,,'字段数35,字段英文名PZID'
        '凭证日期1',,,,'字段数35,字段英文名PZRQ'
        '凭证期间2',,,,'字段数35,字段英文名YUE'
        '凭证字3',,,,'字段数35,字段英文名PZLX'
        '凭证号4',,,,'字段数35,字段英文名PZBH'
        '附单据数5',,,,'字段数35,字段英文名PZFJS'
        '科目代码6',,,,'字段数35,字段英文名KMID'
        '往来单位代码22',,,,'字段数35,字段英文名WLDWID'
        '摘要27',,,,'字段数35,字段英文名ZY'
        '金额外币9',,,,'字段数35,字段英文名FYJE'
        '金额人民币10',,,,'字段数35,字段英文名BYJE'
        '单据类型19',,,,'字段数35,字段英文名JSFS'
        '金额数量17',,,,'字段数35,字段英文名JE'
        '单位17',,,,'字段数35,字段英文名JLDW'
        'ID',,,,'字段数35,字段英文名ID'

        sSql = "SELECT b.ID"
        sSql = sSql & ",m.PZRQ"
        sSql = sSql & ",m.YUE"
        sSql = sSql & ",t.MC"
        sSql = sSql & ",m.PZBH"
        sSql = sSql & ",m.FJS"
        sSql = sSql & ",a.KMDM"
        sSql = sSql & ",b.WLDW"
        sSql = sSql & ",b.ZY"
        sSql = sSql & ",convert(decimal(20,2),b.JFJE)"
        sSql = sSql & ",convert(decimal(20,2),b.DFJE)"
        sSql = sSql & ",0"
        sSql = sSql & ",0"
        sSql = sSql & ",''"
        sSql = sSql & " FROM " & Fn_TableName("PZ", "m")
        sSql = sSql & " ," & Fn_TableName("PZITEM", "b")
        sSql = sSql & " ," & Fn_TableName("PZLB", "t")
        sSql = sSql & " ," & Fn_TableName("KM", "a")
        sSql = sSql & " where a.NIAN = " & CurYear
        sSql = sSql & " and m.NIAN = " & CurYear
        sSql = sSql & " and m.YUE between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " and m.ID=b.ID"
        sSql = sSql & " and m.PZLB=t.DM"
        sSql = sSql & " and b.KMID=a.KMID"
        ' Sorting by voucher ID and then INX keeps each voucher's lines together and in entry
        ' order.
        sSql = sSql & " order by b.ID,b.INX"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Over
        pAvi.xAddStep()
        bolResult = True
Over:
        Return bolResult

    End Function


    ''' <summary>
    ''' Val turns the enum value into a Double before it is looked up in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))


    End Function
    ''' <summary>
    ''' For a DataTable, each value chosen by the check is encoded to bytes with the given charset,
    ''' where EUCGB and CP850 use iso-8859-1. Those bytes are then decoded as gb2312. AcceptChanges
    ''' clears the row states afterwards, and any other object is returned unchanged.
    ''' </summary>
    Private Function OnConvertEncode(ByVal o As Object, ByVal sCharset As String) As Object
        If o.GetType() Is GetType(DataTable) Then
            Dim i As Integer
            Dim j As Integer
            For i = 0 To o.Rows.Count - 1
                For j = 0 To o.Columns.Count - 1
                    Dim a As Object = o.Columns(j)
                    If a.GetType() Is GetType(System.String) And Not IsDBNull(o.Rows(i).Item(j)) Then
                        Select Case UCase(sCharset)
                            Case "EUCGB", "CP850"
                                '双字节
                                o.Rows(i).Item(j) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(o.Rows(i).Item(j)))
                            Case Else
                                o.Rows(i).Item(j) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sCharset).GetBytes(o.Rows(i).Item(j)))

                        End Select
                    End If
                Next
            Next
            o.AcceptChanges()

        End If
        Return o
    End Function

    ''' <summary>
    ''' Builds a qualified table name from mDBName: "db.table" for SQL Server, "db..table" for
    ''' Sybase, and the bare name for other types. A non-empty alias is appended after a space, so
    ''' ("KM","p") with mDBName acct1 gives "acct1..KM p". On Error Resume Next keeps whatever value
    ''' has been built so far.
    ''' </summary>
    Private Function fn_TableName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String

        On Error Resume Next
        'SqlServer
        fn_TableName = ""
        If Me.m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TableName = mDBName & "." & sTable
        ElseIf Me.m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase Then
            fn_TableName = mDBName & ".." & sTable
        Else
            fn_TableName = sTable
        End If
        If sAliasName <> "" Then
            fn_TableName = fn_TableName & " " & sAliasName
        End If
    End Function
End Class
