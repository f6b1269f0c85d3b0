' Exports inventory data from an Oracle database into the host framework's transfer files.
' OnP8Start fixes the form to Oracle only and to the inventory export category only. OnLoadTree
' logs in with the entered credentials and adds one tree node for the schema that owns LS_DRUG;
' the node's DataRow tag carries the connection string. OnLoadYear reads the year range of that
' schema's sales list. OnTranProc points the shared client at each checked schema and runs the
' base batch. OnMyTranProc writes the define file, then each selected category file in a fixed
' order, and stops at the first failure.
Imports CommLib
Imports P8Form
Imports SysProg

Public Class OracleDrugExportForm
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Shared client holder for every query. Its ConnectionString is overwritten by OnLoadAcctMore,
    ''' OnLoadYear and OnTranProc, so whichever of these ran last decides which database is queried.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm '定制信息

    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start and passed to the connection-string builder and to
    ''' xExportDefineFile.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Chooses the loader in OnLoadTree. Acct and AcctMore both end in OnLoadAcctMore, and any
    ''' other value leaves the tree empty.
    ''' </summary>
    Public m_LoadType As eLoadType = eLoadType.Acct '账套加载方式
    ''' <summary>
    ''' Current account row: column 0 is the schema name, column 1 the display name and column 2 the
    ''' connection string. OnLoadYear and OnTranProc read column 2.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. OnMyTranProc and every OnTran* step call it, so they depend on
    ''' OnTranProc having run first.
    ''' </summary>
    Private pAvi As clsProgress
    ''' <summary>
    ''' Set by OnLoadPeriod from mFormInfo.iBegYear and overwritten in OnMyTranProc. It feeds the
    ''' year filter of the list, purchase and sales queries.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Last connection string built from the login fields; it is copied into every account row.
    ''' </summary>
    Dim m_sConn As String
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' The base is called first with Nothing, then again after mFormInfo is filled in, so the
    ''' second call receives the Oracle-only, inventory-only settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As P8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' Exits at once, so the result is Nothing; the handler only shows a message if an error is
        ' raised.
        On Error GoTo err
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' 自动加载数据
    ''' </summary>
    ''' <param name="StartPara">需要自动加载的账套参数,为空表示交互输入账套参数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Returns the default False without loading anything.
        On Error GoTo err
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Makes the clicked schema current, reloads its year range and shows its name. Nodes whose tag
    ''' is not a DataRow are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        If vTreeNode.Tag.GetType Is GetType(DataRow) Then
            Dim vRow As DataRow = CType(vTreeNode.Tag, DataRow)
            vAcct = vRow
            Call OnLoadYear(0, 0)
            txtCustName.Text = CStr(vRow(1))
        End If
    End Sub
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim vAcct As DataTable
        If Me.m_LoadType = eLoadType.Acct Then
            vAcct = OnLoadAcct()
        ElseIf Me.m_LoadType = eLoadType.AcctMore Then
            vAcct = OnLoadAcctMore()
        Else
            vAcct = Nothing
        End If

        ' The tree is cleared before the Nothing check, so a failed account load leaves an empty
        ' tree.
        TVItems.Nodes.Clear()
        If IsNothing(vAcct) Then Exit Sub
        Dim i As Integer
        Dim vTreeNode As TreeNode
        For i = 0 To vAcct.Rows.Count - 1
            vTreeNode = TVItems.Nodes.Add(vAcct.Rows(i)(1))
            vTreeNode.Tag = vAcct.Rows(i)
        Next i
        ' The first schema is checked and made current by default, so a year range is loaded
        ' without further user action.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            Me.vAcct = vAcct.Rows(0)
            Call OnLoadYear(0, 0)
            Me.txtCustName.Text = CStr(Me.vAcct(1))
        End If
        TVItems.ExpandAll()
    End Sub
    ''' <summary>
    ''' Delegates to OnLoadAcctMore, so the Acct and AcctMore load types behave the same.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo err
        Return OnLoadAcctMore()
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo err
        Dim fd As DataTable = Nothing
        Dim vAcct As New DataTable
        Dim sSQL As String
        ' Matches only the schema named by the user ID, uppercased, and only if that schema owns
        ' LS_DRUG. An owner/table pair appears at most once in ALL_TABLES, so the result has zero
        ' or one row. Quotes in the ID are doubled so they stay inside the literal.
        sSQL = "SELECT owner FROM SYS.ALL_TABLES WHERE table_name='LS_DRUG' AND owner=UPPER('" & Replace(Me.txtUID.Text, "'", "''") & "') ORDER BY owner"
        ' With bolConWithServer set, the connection is built from the server name alone; otherwise
        ' it is built from IP, instance and port.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        fd = mFormInfo.MyP8Client.GetDataTable
        ' The column order matters: OnLoadTree and OnLoadTreeItem read index 1, and OnLoadYear and
        ' OnTranProc read index 2.
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("AcctNum")
        vAcct.Columns.Add("AcctName")
        vAcct.Columns.Add("sConn")
        Dim ii As Integer
        ' The owner fills both the number and the name, and each row stores the connection that
        ' found it.
        For ii = 0 To fd.Rows.Count - 1
            Dim nRow As DataRow = vAcct.NewRow
            nRow("AcctNum") = fd.Rows(ii).Item(0)
            nRow("AcctName") = fd.Rows(ii).Item(0)
            nRow("sConn") = m_sConn
            vAcct.Rows.Add(nRow)

        Next
        Return vAcct
' On error a message is shown and Nothing is returned, which OnLoadTree treats as no accounts.
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' The arguments are ignored. The base year list is reset with (0,0), then refilled from the
    ''' earliest and latest invoice year in LS_XSLIST of the current schema. MAX and MIN act on
    ''' four-digit year strings, which sort in the same order as the numbers. The result is the
    ''' default False.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim Max_year, Min_year As Integer
        Dim bReturn As Boolean
        Dim sSQL As String
        Dim dtYear As New DataTable

        sSQL = "SELECT MAX(TO_CHAR(kprq,'yyyy')),MIN(TO_CHAR(kprq,'yyyy')) FROM LS_XSLIST"

        ' Needs vAcct to be set first; OnLoadTree and OnLoadTreeItem assign it before calling
        ' here.
        mFormInfo.MyP8Client.ConnectionString = CStr(vAcct(2))
        mFormInfo.MyP8Client.CommandText = sSQL
        dtYear = mFormInfo.MyP8Client.GetDataTable

        Max_year = CInt(dtYear.Rows(0).Item(0))
        Min_year = CInt(dtYear.Rows(0).Item(1))


        MyBase.OnLoadYear(Min_year, Max_year)
        Return bReturn
    End Function

    ''' <summary>
    ''' The argument is ignored, and months 1 to 12 are offered whatever the year. CurYear is taken
    ''' from the base's starting year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim StartPeriod As Long
        Dim EndPeriod As Long
        Dim bReturn As Boolean

        Dim PeriodList As New ArrayList
        CurYear = mFormInfo.iBegYear
        StartPeriod = 1
        EndPeriod = 12
        For i As Integer = CInt(StartPeriod) To CInt(EndPeriod)
            PeriodList.Add(i)
        Next
        MyBase.OnLoadPeriod(PeriodList)
        Return bReturn

    End Function
    ''' <summary>
    ''' Stops before creating a progress bar if the input check fails. Otherwise it runs the base
    ''' batch once for each checked schema, with the client's connection and sCompanyName switched
    ''' to that schema first.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)  '定义进度条
        mFormInfo.TranPgr = pAvi

        Dim mProStep As New clsProStep(Me)
        ' The step total comes from clsProStep, and each OnTran* step that succeeds adds one to
        ' the bar.
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0) '设置进度条步长

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                vAcct = CType(IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag), DataRow)
                mFormInfo.MyP8Client.ConnectionString = CStr(vAcct(2))
                sCompanyName = CStr(vAcct(1))
                MyBase.OnTranBatch()
            End If

        Next
        ' Called once, after every checked schema has been processed.
        Call OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Copies the chosen year and period range into the fields the SQL builders read. The define
    ''' file gets the period count EndPeriod - BegPeriod + 1; for periods 3 to 5 that count is 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim OnTranProc As Boolean = False
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType _
                        , iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        Call pAvi.xAddStep()

        ' Each file type is written only if it was selected, in this order: categories, items,
        ' stocks, business types, list, purchases, sales. The first step that returns False ends
        ' the method without OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) = True Then
            '往来数据 
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) = True Then
                If Not OnTranICCate() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) = True Then
                If Not OnTranICItem() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) = True Then
                If Not OnTranICStock() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) = True Then
                If Not OnTranICBussType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) = True Then
                If Not OnTranICList() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) = True Then
                If Not OnTranICBuy() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) = True Then
                If Not OnTranICSale() Then Exit Function
            End If
        End If
        ' Reached only when every selected file was written and no step was stopped.
        Call mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the selected list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes one fixed category that every exported item refers to. COUNT(*) in the subquery
    ''' always yields exactly one row, so the constant select produces exactly one record.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        sSQL = "SELECT 'DRUG',"  '分类编号
        sSQL = sSQL & "'药品' "  '分类名称
        sSQL = sSQL & "FROM (SELECT COUNT(*) FROM SYS.ALL_TABLES)"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        ' If the user stopped the progress bar, the step is not counted and False is returned,
        ' which makes OnMyTranProc abort.
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function

    Private Function OnTranICItem() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        ' Each LS_SPZL row becomes an item in the fixed DRUG category. The auxiliary unit,
        ' conversion and minimum order are zero, the item property is the constant 2, and rows are
        ' sorted by code.
        sSQL = "SELECT CODE,"      '物料编码
        sSQL = sSQL & "SPMC,"      '物料全称
        sSQL = sSQL & "'DRUG',"    '分类编号
        sSQL = sSQL & "'',"    '短码
        sSQL = sSQL & "SPGG,"    '规格
        sSQL = sSQL & "UNIT,"    '单位编号
        sSQL = sSQL & "0,"    '辅单位
        sSQL = sSQL & "0,"    '换算关系
        sSQL = sSQL & "0,"    '起订量
        sSQL = sSQL & "2 "    '物料性质
        sSQL = sSQL & "FROM LS_SPZL "
        sSQL = sSQL & "ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function
    Private Function OnTranICStock() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        sSQL = "SELECT CODE,"         '仓库编号
        sSQL = sSQL & "NAME "         '仓库名称
        sSQL = sSQL & "FROM LS_CK"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        bReturn = True
repeat:
        Return bReturn
    End Function
    Private Function OnTranICBussType() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        ' NAME is selected twice, so the short name and the full name are the same.
        sSQL = "SELECT CODE,"         '业务类型编号
        sSQL = sSQL & "NAME,"         '业务类型名称
        sSQL = sSQL & "NAME "         '业务类型全称
        sSQL = sSQL & "FROM LS_YWLX"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function
    Private Function OnTranICList() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        ' The first two characters of the bill number choose the business type label. A prefix not
        ' listed gives NULL, because the CASE has no ELSE. DISTINCT drops duplicate rows.
        sSQL = "SELECT DISTINCT NULL," '日期
        sSQL = sSQL & "(CASE WHEN SUBSTR(a.KPBH,1,2)='QC' THEN '进货' " '业务类型
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='LS' THEN '售货' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='ZP' THEN '转仓' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='LT' THEN '销退' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='SP' THEN '损耗' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='JP' THEN '进货' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='YP' THEN '溢出' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='CL' THEN '拆零' "
        sSQL = sSQL & "WHEN SUBSTR(a.KPBH,1,2)='TP' THEN '供应商退出' END),"

        sSQL = sSQL & "a.KPBH,"  '单据编号
        sSQL = sSQL & "a.OCCURDATE,"     '日期
        sSQL = sSQL & "a.STOREHOUSE,"    '仓库编号
        sSQL = sSQL & "'',"        '仓库名称
        sSQL = sSQL & "'',"    '供应商
        sSQL = sSQL & "'',"    '往来单位名称--为空
        sSQL = sSQL & "b.SPMC,"    '物料全称
        sSQL = sSQL & "a.PRICE,"   '单价
        ' Inbound values are used unless they are zero; a row with INAMOUNT 0 and OUTAMOUNT 5
        ' exports quantity 5, and the amount column follows the same rule.
        sSQL = sSQL & "(CASE WHEN INAMOUNT=0 THEN OUTAMOUNT ELSE INAMOUNT END)," '数量
        sSQL = sSQL & "(CASE WHEN INSUM=0 THEN OUTSUM ELSE INSUM END)," '金额
        sSQL = sSQL & "0,"     '税率
        sSQL = sSQL & "0,"     '税额
        sSQL = sSQL & "a.BRIEF,"       ' 备注
        sSQL = sSQL & "'' "       '在客户ERP系统中的编号(用于导入后更新内部编码)
        sSQL = sSQL & "FROM LS_FLMXZ a "
        sSQL = sSQL & "LEFT JOIN LS_SPZL b ON b.CODE=a.CODE "
        ' Keeps rows whose year matches CurYear and whose month lies in BegPeriod..EndPeriod
        ' inclusive; with periods 1 and 3, months 1, 2 and 3 pass.
        sSQL = sSQL & "WHERE TO_CHAR(a.OCCURDATE,'yyyy')='" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "' "
        sSQL = sSQL & "AND TO_NUMBER(TO_CHAR(a.OCCURDATE,'MM')) BETWEEN " & clsComm.xFormat(BegPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " AND " & clsComm.xFormat(EndPeriod, clsComm.iDataFormat.iString, Nothing, 0)
        sSQL = sSQL & " ORDER BY a.KPBH,a.OCCURDATE"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function

    ''' <summary>
    ''' The header join accepts only bill numbers starting with JP. Detail rows without such a
    ''' header get a NULL KPRQ, and the year filter drops them, so only JP purchase bills are
    ''' exported.
    ''' </summary>
    Private Function OnTranICBuy() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        sSQL = "SELECT NULL,"          '外部单据编号
        sSQL = sSQL & "b.KPRQ,"    '日期
        sSQL = sSQL & "c.NAME,"        '业务类型
        sSQL = sSQL & "a.KPBH,"     ' 单据编号
        sSQL = sSQL & "NVL(a.PJHM,''),"      '备注
        sSQL = sSQL & "d.NAME,"    '供应商编号
        sSQL = sSQL & "'RMB',"     '币种
        sSQL = sSQL & "1,"  '汇率
        sSQL = sSQL & "a.CODE,"          '物料编号
        sSQL = sSQL & "a.AMOUNT,"        '数量
        sSQL = sSQL & "e.UNIT,"        '单位编号(必须以显示的单位编号为准)
        sSQL = sSQL & "a.PRICE,"    '单价
        sSQL = sSQL & "a.TOTALSUM,"        '金额
        sSQL = sSQL & "1,"    '折扣率--为空
        sSQL = sSQL & "a.TAXRATE,"   '税率
        sSQL = sSQL & "a.TAXSUM,"    '税额
        sSQL = sSQL & "'',"        '客户PO
        sSQL = sSQL & "a.MEMO,"   '备注
        sSQL = sSQL & "'' "       '来源内码
        sSQL = sSQL & "FROM LS_JHDETAIL a "
        ' The like test sits in the join, so details without a JP bill number stay in the join
        ' with NULL header columns until the WHERE clause removes them.
        sSQL = sSQL & "LEFT JOIN LS_JHLIST b ON b.KPBH=a.KPBH and a.KPBH like 'JP%' "
        sSQL = sSQL & "LEFT JOIN LS_YWLX c ON c.CODE=b.YWLX "
        sSQL = sSQL & "LEFT JOIN LS_GYS d ON d.CODE=b.PROVIDE "
        sSQL = sSQL & "LEFT JOIN LS_SPZL e ON e.CODE=a.CODE "
        sSQL = sSQL & "WHERE TO_CHAR(b.KPRQ,'yyyy')='" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "' "
        sSQL = sSQL & "AND TO_NUMBER(TO_CHAR(b.KPRQ,'MM')) BETWEEN " & clsComm.xFormat(BegPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " AND " & clsComm.xFormat(EndPeriod, clsComm.iDataFormat.iString, Nothing, 0)
        sSQL = sSQL & " ORDER BY b.KPRQ,b.KPBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function

    ''' <summary>
    ''' The RIGHT JOIN keeps every sales detail row, but the filter on the header date a.KPRQ drops
    ''' details that have no matching header. Item units and names come from LS_DRUG rather than
    ''' LS_SPZL.
    ''' </summary>
    Private Function OnTranICSale() As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        sSQL = "SELECT NULL,"    '外部单据编号
        sSQL = sSQL & "a.KPRQ,"          '日期
        sSQL = sSQL & "b.NAME,"        '业务类型
        sSQL = sSQL & "c.KPBH,"        ' 单据编号
        sSQL = sSQL & "c.PJHM,"    '备注
        sSQL = sSQL & "d.NAME,"    '客户编码
        sSQL = sSQL & "e.SPMC," '''''''''【！！！】不能用编号，必须用名称（系统内不唯一）！！！
        sSQL = sSQL & "'RMB',"   '币种
        sSQL = sSQL & "1,"  '汇率
        sSQL = sSQL & "c.AMOUNT,"        '数量
        sSQL = sSQL & "e.UNIT,"  '单位编号(必须以显示的单位编号为准)
        sSQL = sSQL & "c.PRICE,"      '单价
        sSQL = sSQL & "c.TOTALSUM,"       '金额
        sSQL = sSQL & "1,"  '折扣率--为空
        sSQL = sSQL & "c.TAXRATE,"      '税率
        sSQL = sSQL & "c.TAXSUM,"       '税额
        sSQL = sSQL & "'',"        '客户PO
        sSQL = sSQL & "WKPBH,"   '备注
        sSQL = sSQL & "'' "       '来源内码--为空

        sSQL = sSQL & "FROM LS_XSLIST a "
        sSQL = sSQL & "LEFT JOIN LS_YWLX b ON a.YWLX=b.CODE "
        sSQL = sSQL & "RIGHT JOIN LS_XSDETAIL c ON a.KPBH=c.KPBH "
        sSQL = sSQL & "LEFT JOIN LS_KH d ON d.CODE=a.CUSTOMER "
        sSQL = sSQL & "LEFT JOIN LS_DRUG e ON c.CODE = e.CODE "
        ' Uses the same year and inclusive month filter as the list and purchase exports, here
        ' applied to the sales header date.
        sSQL = sSQL & "WHERE TO_CHAR(a.KPRQ,'yyyy')='" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "' "
        sSQL = sSQL & "AND TO_NUMBER(TO_CHAR(a.KPRQ,'MM')) BETWEEN " & clsComm.xFormat(BegPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " AND " & clsComm.xFormat(EndPeriod, clsComm.iDataFormat.iString, Nothing, 0)
        sSQL = sSQL & "ORDER BY a.KPRQ,c.KPBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then GoTo repeat
        Call pAvi.xAddStep()
        bReturn = True
repeat:
        Return bReturn
    End Function


End Class
