' Exports the data of one desktop accounting system, kept in an Access data file (*.GDB), into the
' program's exchange files. OnP8Start declares what the form can export, and OnP8Search finds an
' installed data file through the registry. OnLoadTree, OnLoadTreeItem, OnLoadYear and
' OnLoadPeriod then fill the selection tree with the file, its year range and its periods.
' OnLoadTree must run first, because it sets m_sFile and m_sConn, which the later loaders read.
' OnTranProc starts a background worker whose WorkProc connects to each checked node and runs the
' base batch. OnMyTranProc writes the definition file and then calls the per-table exporters in a
' fixed order, sharing TranPgr and the CurYear/BegPeriod/EndPeriod fields.
Imports System.IO
Imports SysProg
Imports p8Form
Imports CommLib
Imports System.ComponentModel

Imports p8Form.clsGlobal

Public Class frmAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client is the single database client that
    ''' every query in this form goes through.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Full path of the data file in use. OnLoadTree sets it from the chosen file, and WorkProc
    ''' sets it again for each checked account; OnLoadYear and OnTranTableProc read it.
    ''' </summary>
    Dim m_sFile As String = ""                  '当前数据库文件
    ''' <summary>
    ''' Tag of the node currently being loaded or exported; WorkProc reads item 4 of it as the data
    ''' file path.
    ''' </summary>
    Dim vAcct As DataRow                       '帐套信息
    ''' <summary>
    ''' Progress helper created anew for each run in OnTranProc. Every exporter checks its Stoped
    ''' flag and advances it with AddStep, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper         '进度条

    ''' <summary>
    ''' Number of periods in the export range, e.g. periods 3 to 12 give 10; passed to the
    ''' definition file.
    ''' </summary>
    Dim lPeriodCount As Integer                '期间个数
    Dim lDays As Integer                       '天数
    ''' <summary>
    ''' Year and period range used by every export query; set from the shared globals here and
    ''' refreshed at the start of OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer = iCurYear          '当前年度
    Dim BegPeriod As Integer = iBegPeriod      '当前开始期间
    Dim EndPeriod As Integer = iEndPeriod      '当前结束期间

    ''' <summary>
    ''' Dialect passed to DBExpand.xSQL_Case so that the generated conditional expressions suit an
    ''' Access database.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    ''' <summary>
    ''' Export categories chosen by the user; OnMyTranProc reloads it so that it reflects the
    ''' current selection.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of auxiliary-item columns (customer, department, employee, class 1, class 2) in the
    ''' account, balance and voucher exports; OnMyTranProc sets it to 5.
    ''' </summary>
    Dim iMaxProjectCount As Integer            '最多的核算项目
    Dim iItemCount As Integer                  '最多的存货编码个数
    Dim vItem As DataTable                     '存货信息
    Dim sItemValue As String                  '存货的具体值


    '数据库服务器连接
    Dim m_sConn As String
    Dim m_DataConn As String

    Dim sVersion As String             '数据库版本
    Dim BegDate As String              '开始日期
    Dim EndDate As String              '结束日期

    Dim m_Curdbname As String
    ''' <summary>
    ''' Calls the base with Nothing first, fills mFormInfo, then calls the base again with it. Only
    ''' the Access type and the *.GDB file pattern are allowed, and DataUsePath is False, so the
    ''' user picks a single file rather than a folder.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DATA_TYPE

        ' All four categories are offered at start-up; OnLoadYear later drops inventory when the
        ' chosen file has no inventory data.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA _
                                                   , clsComm.eExportInfo.iExportInfo_Fin _
                                                   , clsComm.eExportInfo.iExportInfo_Wag _
                                                   , clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.GDB"
        mFormInfo.DataFileCaption = "金算盘数据文件 (*.GDB)"

        Call MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Looks for an installed data file under the program's key in HKEY_LOCAL_MACHINE. It returns
    ''' one entry only when NAME is non-empty and DATABASE is exactly "ACCESS"; otherwise the list
    ''' is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim hashPara As New Hashtable
        Dim ret As New ArrayList
        Dim dbname, sdb, Server As String
        dbname = ""
        sdb = ""
        Server = ""
        dbname = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\gasoft\STD", "NAME", "")
        sdb = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\gasoft\STD", "PATH", "")
        Server = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\gasoft\STD", "DATABASE", "")
        If dbname <> "" Then
            ' The display name is prefixed so the user can tell the source program; sPara carries
            ' the PATH value, which is later used as the file to open.
            dbname = "金算盘软件@" & dbname
            If Server = "ACCESS" Then
                hashPara = New Hashtable
                hashPara.Add("sName", dbname)
                hashPara.Add("sPara", sdb)
                ret.Add(hashPara)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Automatic search does nothing here and returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err
        Exit Function
err:
    End Function
    ''' <summary>
    ''' Ignores the list passed in and hands the base a one-item list holding the current data file,
    ''' so table processing always targets m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim a As New ArrayList
        a.Add(m_sFile)
        MyBase.OnTranTableProc(a, v)
    End Sub
    ''键入该帐套中需要导出的报表类型的个数
    Private Function xGetStepValues() As Integer

        ' Counts the export steps for the chosen categories: the file types of each chosen
        ' category, minus any type that is not in the configured export list. Example: finance (6
        ' types) plus wage (1) gives 7; if the wage type is not configured, the result is 6.
        Dim iCount As Integer = 0
        Dim iArr As New ArrayList
        Dim iArrSelected As ArrayList            '已经选中的报表类型
        iArrSelected = mArrExportInfo
        If iArrSelected.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '报表添加
            iArr.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportProject))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportAccount))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
        End If
        If iArrSelected.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICCate))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICType))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICItem))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICStock))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICBussType))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICBal))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportICList))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportIC_Buy))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportIC_Sale))
        End If
        If iArrSelected.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            '报表添加
            iArr.Add(Val(clsExportTran.eExportFileType.iExportWage))
        End If
        If iArrSelected.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            '报表添加
            iArr.Add(Val(clsExportTran.eExportFileType.iExportFA_Cate))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportFA_Card))
            iArr.Add(Val(clsExportTran.eExportFileType.iExportFA_Depreciation))
        End If
        iCount = iArr.Count
        '计算除去不需要导出的，不需要导出的即在已经选择的导出文件类型中，但并不存在于具体类型的集合中
        Dim i As Integer
        ' Each candidate type missing from mclsExportFileType.mArrExportFileType is subtracted,
        ' matching the CheckExportFile test that OnMyTranProc uses to skip that exporter.
        For i = 0 To iArr.Count - 1
            If Not mclsExportFileType.mArrExportFileType.Contains(Val(iArr(i))) Then
                iCount = iCount - 1
            End If
        Next
        xGetStepValues = iCount
    End Function

    ''' <summary>
    ''' Returns one column or expression from the Business table, e.g. "year(strStartDate)". sKey is
    ''' pasted into the SQL unchanged. Because of On Error Resume Next, a failing query leaves the
    ''' result at its default of Nothing, which callers then pass through clsComm.xFormat.
    ''' </summary>
    Private Function OnGetGasOption(ByVal sKey As String)
        On Error Resume Next
        mFormInfo.MyP8Client.CommandText = "Select " + sKey + " from Business"
        OnGetGasOption = mFormInfo.MyP8Client.GetValue
    End Function

    ''' <summary>
    ''' Estimates total progress steps: (export types + 1 for the definition file) multiplied by the
    ''' number of time units for the collect format, then by the number of checked accounts.
    ''' Example: 6 types gives 7; Month format over two years of 12 periods gives 7 × 24 = 168; two
    ''' checked accounts give 336.
    ''' </summary>
    Private Function OnGetSetp() As Integer
        '进度条步长
        Dim iStep As Integer = 0
        Dim iAstep As Integer = 0
        Dim iDyear As Integer = 0
        Dim iMstep As Integer = 0
        Dim iMMstep As Integer = 0
        Dim iPeriod As ArrayList

        iStep = xGetStepValues() + 1

        '循环选择的帐套
        Dim i As Integer
        ' Counts checked top-level nodes only; a count of zero leaves the product unchanged
        ' instead of zeroing it.
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                iAstep = iAstep + 1
            End If
        Next i

        '循环年度
        Dim j As Integer
        ' Sums, over every year in the global range, the period count and quarter count that
        ' OnGetPeriodCount returns at indexes 0 and 1.
        For j = iBegYear To iEndYear
            iDyear = iDyear + 1
            iPeriod = OnGetPeriodCount(j)
            iMstep = iMstep + iPeriod(0)
            iMMstep = iMMstep + iPeriod(1)
        Next

        ' Picks the multiplier for the collect format: period total for Month, quarter total for
        ' Quarter, number of years for Year, and 1 for Period.
        If m_CurCollectFormat = clsMenu.eCollectFormat.Month Then '导出格式为帐套--年度
            iStep = iStep * iMstep
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then '导出格式为帐套--年度--季度
            iStep = iStep * iMMstep
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Year Then '导出格式为帐套--全部
            If iDyear <> 0 Then
                iStep = iStep * iDyear
            End If
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            iStep = iStep * 1
        End If
        If iAstep <> 0 Then
            iStep = iStep * iAstep
        End If

        OnGetSetp = iStep
    End Function

    ''' <summary>
    ''' Validates the input, disables the form's controls, then runs WorkProc on a background worker
    ''' with progress and step display. It returns at once; CompleteProc re-enables the controls
    ''' when the worker ends.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then
            Exit Function
        End If

        MyBase.EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iShowProg + _
                                          SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from ProgStepManage for this form and must be set before the worker
        ' starts, because the exporters call AddStep against it.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr
        ' mFormInfo receives the helper first so that base-class code running on the worker uses
        ' the same progress object.
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread. For each checked node it points m_sFile and the connection at
    ''' that node's data file, reads the company name, and runs the base batch. Any exception stops
    ''' the loop, and its message is placed in e.Result for CompleteProc.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            '循环选择的帐套
            Dim i As Integer
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    ' Item 4 of the node's Tag is the full file path; OnLoadTree builds that row
                    ' with FFullPath as its fifth column, so the column order must stay as it is.
                    m_sFile = TVItems.Nodes(i).Tag.item(4)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                                                        mFormInfo.eDataBaseType, vAcct(4), _
                                                                                        mFormInfo.AcctServer, "", "", _
                                                                                        mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    sCompanyName = clsComm.xFormat(OnGetGasOption("strUserName"), clsComm.iDataFormat.iString)
                    ' The connection and sCompanyName must be set before the batch starts, since
                    ' the exporters query through this connection and may write the name.
                    Call MyBase.OnTranBatch()

                End If
            Next


        Catch ex As Exception
            e.Result = ex.Message
        Finally
            ' The progress window is closed whether the loop ends normally or with an error.
            TranPgr.DisposeProgress()

        End Try

    End Sub
    ''' <summary>
    ''' Runs when the worker finishes. It always re-enables the controls; a non-empty Result means
    ''' WorkProc caught an error, which is shown, and the success step is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub
    '从文件中读取帐套信息....加载帐套信息TREE
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Builds the tree from one chosen data file. The tree holds a single account node whose
        ' name is the file name without extension. A null or empty argument, or a missing file,
        ' returns after the base reset without adding a node.
        Call MyBase.OnLoadTree(Nothing)

        Dim dsTmp As DataTable
        Dim r As DataRow
        Dim ServerName As String = ""

        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub
        m_sFile = sFile
        '创建数据库连接
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        ' The connection string is built and stored before the existence check, so m_sConn is set
        ' even when the file is missing.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        If Not File.Exists(sFile) Then
            Exit Sub
        End If

        ' One row describes the whole file, since each data file is one account; Fcode and
        ' FAisYear stay empty.
        dsTmp = New DataTable
        '设置表结构
        dsTmp.Columns.Add("Fcode")
        dsTmp.Columns.Add("Fname")
        dsTmp.Columns.Add("FAisYear")
        dsTmp.Columns.Add("FAisName")
        dsTmp.Columns.Add("FFullPath")

        r = dsTmp.NewRow
        r("Fcode") = ""
        r("Fname") = clsComm.xGetFileNameWOExt(sFile)
        r("FAisYear") = ""
        r("FAisName") = clsComm.xGetFileNameWOExt(sFile)
        r("FFullPath") = sFile

        dsTmp.Rows.Add(r)

        MyBase.OnLoadTree(dsTmp)

        ' Selects the first account node so that its years and periods load straight away.
        OnSelectFristAcct(Me.TVItems)

    End Sub

    '加载单个帐套目录
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Reloads one account node: it restores the tree connection, records the node's Tag in
        ' vAcct, clears the child nodes, and reloads the year range and then the periods. The
        ' periods depend on the year that OnLoadYear sets up.
        Call MyBase.OnLoadTreeItem(Nothing)

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '取得当前节点选择的帐套数据
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()
        Call OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        Call MyBase.OnLoadTreeItem(Nothing)
    End Sub
    ''' <summary>
    ''' Reports whether the file has usable inventory data by test-running a one-row query on
    ''' ItemActivity. Any error, such as a missing table, gives False.
    ''' </summary>
    Private Function OnExistIC() As Boolean
        On Error GoTo err
        Dim bRet As Boolean = False
        mFormInfo.MyP8Client.CommandText = "Select top 1 lngActivityID from ItemActivity"
        bRet = mFormInfo.MyP8Client.CheckSQL
        Return bRet
err:
        Return bRet

    End Function
    ''' <summary>
    ''' Reads the company name and the year range (minimum and maximum intYear of AccountYear) from
    ''' the file and gives them to the base. It also decides whether inventory is offered. If the
    ''' file is missing, it shows a message and returns before any query.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        Dim endyear As Integer
        Dim begyear As Integer
        If Not File.Exists(m_sFile) Then
            CommLib.ModPub.MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim dtYear As New DataTable '取得帐套年度信息
        sCompanyName = clsComm.xFormat(OnGetGasOption("strUserName"), clsComm.iDataFormat.iString)


        Dim sSQL As String
        '取得年度信息
        sSQL = "select min(intYear),max(intYear) from AccountYear"
        '默认当前使用的连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtYear = mFormInfo.MyP8Client.GetDataTable
        ' When no year row comes back, a message is shown and both years stay 0, which is what the
        ' base receives.
        If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("金算盘财务软件当前年度信息丢失!", MsgBoxStyle.Critical)
        Else
            begyear = clsComm.xFormat(dtYear.Rows(0)(0), clsComm.iDataFormat.iInteger)
            endyear = clsComm.xFormat(dtYear.Rows(0)(1), clsComm.iDataFormat.iInteger)

        End If

        MyBase.sCompanyName = sCompanyName

        ' The export-category check boxes are rebuilt so that inventory appears only when
        ' OnExistIC finds activity data.
        If OnExistIC() Then
            mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA _
                                                   , clsComm.eExportInfo.iExportInfo_Fin _
                                                   , clsComm.eExportInfo.iExportInfo_Wag _
                                                   , clsComm.eExportInfo.iExportInfo_Inv}
        Else
            mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_FA _
                                                   , clsComm.eExportInfo.iExportInfo_Fin _
                                                   , clsComm.eExportInfo.iExportInfo_Wag}

        End If
        MyBase.initChkExportInfo(mFormInfo.IntArrExportInfo)
        Call MyBase.OnLoadYear(begyear, endyear)

    End Function
    '根据年度获取期间个数和季度个数
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        ' Returns a two-item list: the number of periods and the number of quarters for the chosen
        ' start year. The start period is the month of the account start date when the account
        ' starts in that year, and 1 otherwise.
        Dim strSQL As String
        Dim BegPeriod As Integer
        Dim EndPeriod As Integer  '记载当前帐龄的期间总数
        Dim iPeriodCount As Integer = 0
        Dim iQuarterCount As Integer = 0
        Dim iYear, iPeriod As Integer
        Dim iBegPeriod As Integer    '正式开始期间
        Dim ret As New ArrayList
        Dim iZZMonth As Integer    '是培训帐时，帐套的开始月


        iYear = mFormInfo.iBegYear
        iZZMonth = clsComm.xFormat(OnGetGasOption("year(strStartDate)"), clsComm.iDataFormat.iInteger)
        ' Compares the selected start year with the year of the account start date, e.g. start
        ' date in 2024 and year 2024 give the start month as the first period.
        If iYear = iZZMonth Then
            BegPeriod = clsComm.xFormat(OnGetGasOption("month(strStartDate)"), clsComm.iDataFormat.iInteger)
        Else
            BegPeriod = 1
        End If

        '考虑年结标记
        strSQL = "select p.bytPeriod"
        ' Same filter as OnLoadPeriod: periods that begin on or after the account start date, or
        ' that contain it.
        strSQL = strSQL & ",p.strStartDate"
        strSQL = strSQL & ",p.strEndDate"
        strSQL = strSQL & " From AccountPeriod as p, Business as b"
        strSQL = strSQL & " where (p.strStartDate >= b.StrStartDate"
        strSQL = strSQL & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        strSQL = strSQL & " and p.intYear=" & iYear
        mFormInfo.MyP8Client.CommandText = strSQL
        EndPeriod = clsComm.xFormat(mFormInfo.MyP8Client.GetValue, clsComm.iDataFormat.iInteger)


        ' A missing or zero result is treated as 12 periods.
        If EndPeriod <= 0 Then
            EndPeriod = 12  '没有结转
        End If


        ' The loop counts EndPeriod - BegPeriod + 1 periods, e.g. 4 to 12 gives 9. Quarters are
        ' the ceiling of (EndPeriod - BegPeriod) / 3 with floating division, e.g. 1 to 12 gives 11
        ' / 3 = 3.67, rounded up to 4.
        For iPeriod = 0 To EndPeriod - BegPeriod
            iPeriodCount = iPeriodCount + 1
        Next

        '根据期间得出季度...并返回
        iQuarterCount = Math.Ceiling((EndPeriod - BegPeriod) / 3)

        ' Index 0 holds the period count and index 1 the quarter count; OnGetSetp reads them in
        ' that order.
        ret.Add(iPeriodCount)
        ret.Add(iQuarterCount)

        Return ret

    End Function

    ''' <summary>
    ''' Lists the period numbers of the selected start year that the base shows for choice. Example:
    ''' with an account start date of 2024-04-10, period 4 (04-01 to 04-30) is included because it
    ''' contains that date, and period 3 is left out.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Call MyBase.OnLoadPeriod(Nothing)
        Dim iBegPeriod As Integer

        Dim ip1, ip2 As Integer
        Dim dtPeriod As DataTable
        Dim strSQL As String
        Dim iYear As Integer
        Dim retArray As New ArrayList
        Dim rowS() As DataRow
        '导入数据库的年份指向使用账龄设置时的开始日期
        '取得帐套期间信息
        iYear = mFormInfo.iBegYear

        '考虑年结标记
        strSQL = "select p.bytPeriod"
        strSQL = strSQL & ",p.strStartDate"
        strSQL = strSQL & ",p.strEndDate"
        strSQL = strSQL & " From AccountPeriod as p, Business as b"
        strSQL = strSQL & " where (p.strStartDate >= b.StrStartDate"
        strSQL = strSQL & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        strSQL = strSQL & " and p.intYear=" & iYear
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtPeriod = mFormInfo.MyP8Client.GetDataTable
        ' When the year has no period rows, a message is shown and periods 1 to 12 are offered;
        ' iBegPeriod is never assigned, so its default 0 gives 0 + 1 to 0 + 12.
        If IsNothing(dtPeriod) OrElse dtPeriod.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            For ip1 = 1 To 12
                retArray.Add(iBegPeriod + ip1)
            Next

        Else

            For ip2 = 0 To dtPeriod.Rows.Count - 1
                retArray.Add(dtPeriod.Rows(ip2).Item(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(retArray)

    End Function
    ''' <summary>
    ''' Exports the period calendar (number, start date, end date) of the current year in period
    ''' order. Like every exporter below, it returns False as soon as the export fails or the user
    ''' stops the run, and otherwise advances progress by one step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False
        strSQL = "Select bytPeriod"
        strSQL = strSQL & ",strStartDate"
        strSQL = strSQL & ",strEndDate"
        strSQL = strSQL & " from AccountPeriod"
        strSQL = strSQL & " where intYear = " & CurYear
        strSQL = strSQL & " order by bytPeriod"

        ' The final False asks for a new file rather than an append.
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
                mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Exports one row per auxiliary item type whose table has data. SELECT DISTINCT on a constant
    ''' yields one row for a non-empty table and none for an empty one, so, for example, an empty
    ''' Class2 omits type X2.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim m_dtFileType As DataTable

        Dim strSQL As String = ""
        OnTranProjectType = False

        strSQL = "SELECT distinct 'C'"
        strSQL = strSQL & ",'往来核算'"
        strSQL = strSQL & " from Customer"
        strSQL = strSQL & vbCr & vbLf & " Union All" & vbCr & vbLf
        strSQL = strSQL & " SELECT distinct 'D'"
        strSQL = strSQL & ",'部门核算'"
        strSQL = strSQL & " from Department"
        strSQL = strSQL & " order by 1"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " SELECT distinct 'E'"
        strSQL = strSQL & ",'人员核算'"
        strSQL = strSQL & " from Employee"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " SELECT distinct 'X1'"
        strSQL = strSQL & ",'核算项目1'"
        strSQL = strSQL & " from Class1"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " SELECT distinct 'X2'"
        strSQL = strSQL & ",'核算项目2'"
        strSQL = strSQL & " from Class2"
        strSQL = strSQL & " order by 1"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                       mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False

        ' Exports every auxiliary item as type code, item code, name, an empty column and two
        ' constant 1 columns. The type letters match those used by OnTranProjectType and
        ' OnTranAccount.
        strSQL = "select 'C'"
        strSQL = strSQL & ",strCustomerCode"
        strSQL = strSQL & ",strCustomerName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from Customer"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " select 'D'"
        strSQL = strSQL & ",strDepartmentCode"
        strSQL = strSQL & ",strFullName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from Department"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " select 'E'"
        strSQL = strSQL & ",strEmployeeCode"
        strSQL = strSQL & ",strEmployeeName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from Employee"

        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " select 'X1'"
        strSQL = strSQL & ",strClassCode"
        strSQL = strSQL & ",strFullName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from Class1"


        strSQL = strSQL & vbCr & vbLf & " Union All " & vbCr & vbLf
        strSQL = strSQL & " select 'X2'"
        strSQL = strSQL & ",strClassCode"
        strSQL = strSQL & ",strFullName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from Class2"

        ' Rows are ordered by type and then by code, so the items of each type come out together.
        strSQL = strSQL & " order by 1,2"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, _
                        mFormInfo.MyP8Client, strSQL, TranPgr) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False
        ' Exports the chart of accounts with, after code, name, type and direction, the number of
        ' auxiliary types set on the account, followed by one type-code-or-NULL column for each of
        ' the five types.
        strSQL = "SELECT strAccountCode"
        strSQL = strSQL & ",strAccountName"
        strSQL = strSQL & ",lngAccountTypeID"
        strSQL = strSQL & ",intDirection"
        ' Adding the five flags gives the count; e.g. an account tracked by customer and
        ' department gives 2, then 'C', 'D', NULL, NULL, NULL.
        strSQL = strSQL & ",iif(blnIsCustomer,1,0)"
        strSQL = strSQL & "+iif(blnIsDepartment,1,0)"
        strSQL = strSQL & "+iif(blnIsEmployee,1,0)"
        strSQL = strSQL & "+iif(blnIsClass1,1,0)"
        strSQL = strSQL & "+iif(blnIsClass2,1,0)"
        strSQL = strSQL & ",iif(blnIsCustomer,'C',NULL)"
        strSQL = strSQL & ",iif(blnIsDepartment,'D',NULL)"
        strSQL = strSQL & ",iif(blnIsEmployee,'E',NULL)"
        strSQL = strSQL & ",iif(blnIsClass1,'X1',NULL)"
        strSQL = strSQL & ",iif(blnIsClass2,'X2',NULL)"
        strSQL = strSQL & " FROM Account"
        strSQL = strSQL & " Order By strAccountCode"

        ' iMaxProjectCount tells the exporter how many auxiliary columns follow.
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                     mFormInfo.MyP8Client, strSQL, TranPgr, , iMaxProjectCount) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()


        '把标识改成true
        OnTranAccount = True
    End Function
    '期初 循环把每个月的期初数求和 
    Private Function OnTranGLBal() As Boolean
        ' Exports opening balances. One mode writes a row per account for every month in the
        ' range; the other writes a single opening balance before the first period, at account
        ' level and then per auxiliary item. clsFormExpand.OnIsZZGLBal chooses the mode.
        Dim strSQL As String = ""
        Dim curMonth, i, j As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query and one file write per month; progress advances only once, after the loop.
            For curMonth = BegPeriod To EndPeriod
                strSQL = "select strAccountCode"
                strSQL = strSQL & "," & curMonth
                strSQL = strSQL & ",Sum(fAmt)"
                strSQL = strSQL & ",Sum(fQty)"
                strSQL = strSQL & ",Sum(Debit)"
                strSQL = strSQL & ",Sum(Credit)"
                strSQL = strSQL & ",Sum(QDebit)"
                strSQL = strSQL & ",Sum(QCredit)"
                strSQL = strSQL & " FROM ( "

                ' An account p collects itself and every account whose code starts with p's code
                ' plus '-', e.g. 1001 gathers 1001, 1001-01 and 1001-01-02.
                strSQL = strSQL & "select p.strAccountCode as strAccountCode"
                ' Balance before the month, signed by the parent's direction: a child with the
                ' same direction adds direction × (debit − credit); a child with the opposite
                ' direction adds the negative. E.g. parent direction 1, child direction −1, debit
                ' − credit = 100 gives −100.
                strSQL = strSQL & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*p.intDirection * (b.dblPostedDebit - b.dblPostedCredit)) as fAmt"
                strSQL = strSQL & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*p.intDirection * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as fQty"
                strSQL = strSQL & ",0 as Debit ,0 as Credit,0 as QDebit,0 as QCredit"
                strSQL = strSQL & " FROM (AccountDaily b"
                strSQL = strSQL & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
                strSQL = strSQL & " ,Account as p"
                strSQL = strSQL & " Where b.strDate < '" & clsComm.xFormat(CurYear & "-" & curMonth & "-01", clsComm.iDataFormat.iDate) & "'"
                strSQL = strSQL & " and (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode)"

                strSQL = strSQL & " Group By p.strAccountCode"

                strSQL = strSQL & " UNION ALL "

                ' The second half gives the month's posted debit and credit amounts and quantities
                ' with zero balance; the outer query sums both halves per account into one row.
                strSQL = strSQL & "select p.strAccountCode as  strAccountCode"
                strSQL = strSQL & ",0 as fAmt"
                strSQL = strSQL & ",0 as fQty"
                strSQL = strSQL & ",Sum(b.dblPostedDebit) as Debit ,Sum(b.dblPostedCredit) as Credit,Sum(b.dblQuantityPostedDebit) as QDebit,Sum(b.dblQuantityPostedCredit) as QCredit"
                strSQL = strSQL & " FROM (AccountDaily b"
                strSQL = strSQL & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
                strSQL = strSQL & " ,Account as p"
                ' The upper bound always uses day 31 and a two-digit month, e.g. month 2 of 2024
                ' gives '2024-02-31'.
                strSQL = strSQL & " Where b.strDate BETWEEN'" & clsComm.xFormat(CurYear & "-" & curMonth & "-01", clsComm.iDataFormat.iDate) & "' AND '" & CurYear & "-" & Format(curMonth, "00") & "-" & "31" & "'"
                strSQL = strSQL & " and (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode)"

                strSQL = strSQL & " Group By p.strAccountCode"

                strSQL = strSQL & " ) "
                strSQL = strSQL & " Group By strAccountCode "
                strSQL = strSQL & " ORDER BY 1"
                ' The append flag is False for the first month and True after it, so the first
                ' month starts the file and later months add to it.
                If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                           mFormInfo.MyP8Client, strSQL, TranPgr, (curMonth > BegPeriod)) Then '最后一个参数表示是否追加文件
                    '记录错误ID
                    Exit Function
                End If


                If TranPgr.Stoped Then
                    Exit Function
                End If


            Next
            TranPgr.AddStep()

        Else
            ' Account-level opening balance before the first export period, padded with one NULL
            ' for each auxiliary column so that it lines up with the per-item rows below.
            strSQL = "select p.strAccountCode"
            For i = 1 To iMaxProjectCount
                strSQL = strSQL & "," & "NULL"
            Next
            ' Here the account's total is signed once by its own direction, grouped together with
            ' that direction.
            strSQL = strSQL & ",Sum(b.dblPostedDebit - b.dblPostedCredit) * p.intDirection as fAmt"
            strSQL = strSQL & ",Sum(b.dblQuantityPostedDebit - b.dblQuantityPostedCredit) * p.intDirection as fQty"
            strSQL = strSQL & " FROM (AccountDaily b"
            strSQL = strSQL & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            strSQL = strSQL & " ,Account as p"
            strSQL = strSQL & " Where b.strDate < '" & clsComm.xFormat(CurYear & "-" & BegPeriod & "-01", clsComm.iDataFormat.iDate) & "'"
            strSQL = strSQL & " and (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode)"
            strSQL = strSQL & " Group By p.strAccountCode,p.intDirection"

            strSQL = strSQL & vbCr & vbLf & " Union All" & vbCr & vbLf

            ' Per-item opening balances for detail accounts that use any auxiliary type. An item
            ' column is NULL when the account does not use that type, and '无' when it does but the
            ' entry has no item.
            strSQL = strSQL & " select a.strAccountCode"
            strSQL = strSQL & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"

            strSQL = strSQL & ",Sum(a.intDirection * (b.dblPostedDebit - b.dblPostedCredit)) as fAmt"
            strSQL = strSQL & ",Sum(a.intDirection * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as fQty"

            '-------关联科目的核算项目期初
            strSQL = strSQL & " FROM (((((AccountDaily b"
            ' Left joins keep entries with no item attached; those rows get the '无' code above.
            strSQL = strSQL & " Inner Join Account a on b.lngAccountID=a.lngAccountID)"
            strSQL = strSQL & " Left  Join Customer c on b.lngCustomerID=c.lngCustomerID)"
            strSQL = strSQL & " Left  Join Department d on b.lngDepartmentID = d.lngDepartmentID)"
            strSQL = strSQL & " Left  Join Employee e on b.lngEmployeeID = e.lngEmployeeID)"
            strSQL = strSQL & " Left  Join Class1 x1 on b.lngClassID1 = x1.lngClassID)"
            strSQL = strSQL & " Left  Join Class2 x2 on b.lngClassID2 = x2.lngClassID"

            strSQL = strSQL & " Where b.strDate < '" & clsComm.xFormat(CurYear & "-" & BegPeriod & "-01", clsComm.iDataFormat.iDate) & "'"
            strSQL = strSQL & " and a.blnIsDetail " '2005-10-19  条件中的Inner join 
            '部门，人员，核算项目1，2，客户
            strSQL = strSQL & " and (a.blnIsCustomer"
            strSQL = strSQL & " or a.blnIsDepartment"
            strSQL = strSQL & " or a.blnIsEmployee"
            strSQL = strSQL & " or a.blnIsClass1"
            strSQL = strSQL & " or a.blnIsClass2)"

            ' The group-by repeats the item expressions exactly, so each account/item combination
            ' forms one row.
            strSQL = strSQL & " group by a.strAccountCode"
            strSQL = strSQL & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            strSQL = strSQL & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
            strSQL = strSQL & " ORDER BY 1"

            ' Extends "ORDER BY 1" with the item columns; with 5 auxiliary columns it becomes
            ' "ORDER BY 1,2,3,4,5,6".
            For i = 1 To iMaxProjectCount
                strSQL = strSQL & "," & i + 1
            Next

            If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                       mFormInfo.MyP8Client, strSQL, TranPgr, False, iMaxProjectCount) Then
                Exit Function
            End If


            If TranPgr.Stoped Then
                Exit Function
            End If
            TranPgr.AddStep()

        End If

        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        ' Exports non-void voucher lines of the current year within the period range, with the
        ' voucher header, the account, the five auxiliary codes (same NULL/'无' rule as the
        ' balances), the line note, the amounts and quantities split into debit and credit, and
        ' the operator.
        strSQL = "SELECT v.lngVoucherID"
        strSQL = strSQL & ",v.strDate"
        strSQL = strSQL & ",v.bytPeriod"
        strSQL = strSQL & ",t.strVoucherTypeName"
        strSQL = strSQL & ",v.intVoucherNO"
        strSQL = strSQL & ",v.intNumber"
        strSQL = strSQL & ",a.strAccountCode"
        strSQL = strSQL & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
        strSQL = strSQL & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
        strSQL = strSQL & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
        strSQL = strSQL & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
        strSQL = strSQL & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
        strSQL = strSQL & ",b.strRemark"
        ' A line with direction 1 puts its amount in the debit column and 0 in the credit column;
        ' any other direction does the reverse. Quantities follow the same rule.
        strSQL = strSQL & ",iif(b.intDirection=1,b.dblAmount,0)"
        strSQL = strSQL & ",iif(b.intDirection=1,0,b.dblAmount)"
        strSQL = strSQL & ",iif(b.intDirection=1,b.dblQuantity,0)"
        strSQL = strSQL & ",iif(b.intDirection=1,0,b.dblQuantity)"
        strSQL = strSQL & ",o.strOperatorName"
        strSQL = strSQL & " FROM ((((((((Voucher v"
        strSQL = strSQL & " Inner Join VoucherDetail b on v.lngVoucherID=b.lngVoucherID)"
        strSQL = strSQL & " Inner Join VoucherType t on v.lngVoucherTypeID=t.lngVoucherTypeID)"
        strSQL = strSQL & " Left  Join Operator o on v.lngOperatorID=o.lngOperatorID)"
        strSQL = strSQL & " Inner Join Account a on b.lngAccountID=a.lngAccountID)"
        strSQL = strSQL & " Left  Join Customer c on b.lngCustomerID=c.lngCustomerID)"
        strSQL = strSQL & " Left  Join Department d on b.lngDepartmentID=d.lngDepartmentID)"
        strSQL = strSQL & " Left  Join Employee e on b.lngEmployeeID=e.lngEmployeeID)"
        strSQL = strSQL & " Left  Join Class1 x1 on b.lngClassID1=x1.lngClassID)"
        strSQL = strSQL & " Left  Join Class2 x2 on b.lngClassID2=x2.lngClassID"

        strSQL = strSQL & " Where v.intYear=" & CurYear

        strSQL = strSQL & " And v.bytPeriod between " & BegPeriod & " and " & EndPeriod
        strSQL = strSQL & " and Not v.blnIsVoid"


        ' The order keeps the lines of one voucher together and in row order within each period
        ' and voucher type.
        strSQL = strSQL & " order by v.bytPeriod,v.lngVoucherTypeID,v.intVoucherNO,b.lngRowID"
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                mFormInfo.MyP8Client, strSQL, TranPgr, , iMaxProjectCount) Then
            Exit Function
        End If


        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' Exports the detail inventory categories as code, full name, an empty column and two constant
    ''' 1 columns; parent categories are left out by the blnIsDetail filter.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim strSQL As String = ""
        OnTranICCate = False

        strSQL = "SELECT strItemTypeCode"
        strSQL = strSQL & ",strFullName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " From ItemType"
        strSQL = strSQL & " where blnIsDetail"
        strSQL = strSQL & " Order by strItemTypeCode"


        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICCate, _
                   mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICCate = True
    End Function
    ''' <summary>
    ''' Exports the item natures (id and name) in id order; OnTranICItem refers to them by the same
    ''' id.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim strSQL As String = ""
        OnTranICType = False

        strSQL = "SELECT lngItemNatureID"
        strSQL = strSQL & ",strItemNatureName"
        strSQL = strSQL & " From ItemNature"
        strSQL = strSQL & " Order by lngItemNatureID"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICType, _
                                      mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICType = True
    End Function

    ''' <summary>
    ''' Exports each item with its category code, nature id, specification, stock unit name,
    ''' plan/sale/purchase prices and a numeric cost-method code. The inner joins drop items lacking
    ''' a category, nature or stock unit.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim strSQL As String = ""
        OnTranICItem = False

        strSQL = "SELECT i.strItemCode"
        strSQL = strSQL & ",i.strItemName"
        strSQL = strSQL & ",t.strItemTypeCode"
        strSQL = strSQL & ",i.lngItemNatureID"
        strSQL = strSQL & ",i.strItemStyle"
        strSQL = strSQL & ",u.strUnitName"
        strSQL = strSQL & ",i.dblPlanPrice"
        strSQL = strSQL & ",i.dblSalePrice"
        strSQL = strSQL & ",i.dblPurchasePrice"
        ' Maps the stored cost method to the export code: '1' to '5' become 2 to 6, '6' becomes 1,
        ' and any other value becomes 2.
        strSQL = strSQL & "," & DBExpand.xSQL_Case(m_DataBaseType _
                    , "n.strCostMethod = '1'", "2" _
                    , "n.strCostMethod = '2'", "3" _
                    , "n.strCostMethod = '3'", "4" _
                    , "n.strCostMethod = '4'", "5" _
                    , "n.strCostMethod = '5'", "6" _
                    , "n.strCostMethod = '6'", "1" _
                    , "2")

        strSQL = strSQL & " FROM Item i"
        strSQL = strSQL & ",ItemType  t"
        strSQL = strSQL & ",ItemNature n"
        strSQL = strSQL & ",ItemUnit u"
        strSQL = strSQL & " where i.lngItemTypeID = t.lngItemTypeID"
        strSQL = strSQL & " and i.lngItemNatureID = n.lngItemNatureID"
        strSQL = strSQL & " and i.lngStockUnitID = u.lngUnitID"
        strSQL = strSQL & " Order by i.strItemCode"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICItem, _
                         mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICItem = True

    End Function
    ''' <summary>
    ''' Exports storage locations (code and full name); Position is bracketed in the SQL to keep it
    ''' a plain table name.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim strSQL As String = ""
        OnTranICStock = False
        strSQL = "SELECT strPositionCode"
        strSQL = strSQL & ",strFullName"
        strSQL = strSQL & " FROM [Position]"
        strSQL = strSQL & " Order by strPositionCode"


        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICStock, _
                           mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If


        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports the activity types of the listed receipt IDs, each with an in/out flag.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim strSQL As String = ""
        OnTranICBussType = False


        strSQL = "Select a.lngActivityTypeID"
        strSQL = strSQL & ",a.strActivityTypeName"
        ' The flag is 0 for receipt IDs 2 and 18 and 1 for ID 4; for the other IDs it comes from
        ' the name: containing 入 gives 0, containing 出 gives 1, otherwise 1.
        strSQL = strSQL & "," & DBExpand.xSQL_Case(m_DataBaseType _
            , "r.lngReceiptID=2", "0" _
            , "r.lngReceiptID=4", "1" _
            , "r.lngReceiptID=18", "0" _
            , "instr(1,a.strActivityTypeName,'入')<>0", "0" _
            , "instr(1,a.strActivityTypeName,'出')<>0", "1" _
            , "1")

        strSQL = strSQL & " from ActivityType a"
        strSQL = strSQL & " inner join ReceiptType r on a.lngReceiptTypeID=r.lngReceiptTypeID"


        strSQL = strSQL & " where r.lngReceiptID in (2,4,18,6,8,10)"
        strSQL = strSQL & " order by 1"


        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICBussType, _
                           mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If


        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICBussType = True
    End Function
    ''' <summary>
    ''' Builds, without running it, the inventory balance query: one SELECT per period of the year
    ''' in the range, joined by UNION ALL. Each SELECT gives per item the opening quantity/amount,
    ''' four zero columns, receipts and issues within the period, the closing figures, and the same
    ''' opening/in/out/closing set for the price-difference fields. The function returns "" only
    ''' when an error is raised.
    ''' </summary>
    Private Function Gas_ICBAL(ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long) As String
        On Error GoTo Err1
        Dim dt As DataTable
        Dim i As Integer
        Dim sPeriod As New ArrayList
        Dim begD As New ArrayList
        Dim endd As New ArrayList
        Dim iCount As Integer
        Dim retSql As String = ""

        '取期间开始日期
        Dim strSql As String = ""
        ' The period start and end dates read here bound each period's sums.
        strSql = "Select bytPeriod"
        strSql = strSql & ",strStartDate"
        strSql = strSql & ",strEndDate"
        strSql = strSql & " from AccountPeriod"
        strSql = strSql & " where intYear = " & CurYear
        strSql = strSql & " and bytPeriod between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " order by bytPeriod"
        mFormInfo.MyP8Client.CommandText = strSql
        dt = mFormInfo.MyP8Client.GetDataTable
        ' With no period rows, a message is shown and the loop below adds no SELECT.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            '记录错误ID
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
        Else
            For i = 0 To dt.Rows.Count - 1
                sPeriod.Add(clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iInteger))
                begD.Add(clsComm.xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iDate))
                endd.Add(clsComm.xFormat(dt.Rows(i)(2), clsComm.iDataFormat.iDate))
            Next
        End If
        ' Example: periods 1 to 3 give three SELECTs, each starting with its period number.
        For i = 0 To sPeriod.Count - 1
            If i <> 0 Then
                retSql = retSql & vbCr & vbLf & " union all " & vbCr & vbLf
            End If
            ' Every SELECT reads ItemDaily2 rows dated up to its period's end; rows before the
            ' period start count as opening, and the rest count as that period's movement.
            retSql = retSql & "SELECT " & sPeriod(i)
            retSql = retSql & ",i.strItemCode"
            ' Opening quantity = (purchase + entrust-in + count-up + other-in) − (sale + lend +
            ' stage + entrust-out + count-down + other-out) over rows before the period start.
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate < '" & begD(i) & "'" _
                                                , "(d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity) - (d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity)" _
                                                , "0") & ")"
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate < '" & begD(i) & "'" _
                                                , "(d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd) - (d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec)" _
                                                , "0") & ")"
            retSql = retSql & ",0"
            retSql = retSql & ",0"
            retSql = retSql & ",0"
            retSql = retSql & ",0"
            ' In-period receipts and issues use the same field groups as the opening figures,
            ' without netting them.
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'" _
                                                , "d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity" _
                                                , "0") & ")"
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'" _
                                                , "d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd" _
                                                , "0") & ")"
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'" _
                                                , "d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity" _
                                                , "0") & ")"
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'" _
                                                 , "d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec" _
                                                , "0") & ")"
            ' The closing quantity and amount net all rows up to the period end, so closing =
            ' opening + receipts − issues.
            retSql = retSql & ",SUM((d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity) - (d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity))"
            retSql = retSql & ",SUM((d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd) - (d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec))"

            ' Price-difference columns follow the same opening / zero / zero / in / out / closing
            ' pattern over the difference fields.
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate < '" & begD(i) & "'" _
                                                , "(d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax) - (d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax)" _
                                                , "0") & ")"

            retSql = retSql & ",0"
            retSql = retSql & ",0"
            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'" _
                                                , "d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax", "0") & ")"

            retSql = retSql & ",SUM(" & DBExpand.xSQL_Case(m_DataBaseType, "d.strDate >= '" & begD(i) & "'", "d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax", "0") & ")"
            retSql = retSql & ",SUM((d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax) - (d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax))"

            retSql = retSql & " FROM ItemDaily2 d"
            retSql = retSql & " inner join Item i on d.lngItemID=i.lngItemID"
            retSql = retSql & " where d.strDate<='" & endd(i) & "'"
            retSql = retSql & " Group by i.strItemCode"

        Next

        ' Rows are ordered by period and then by item code across all the unioned SELECTs.
        retSql = retSql & " ORDER BY 1,2"

        Return retSql
Err1:
        Return ""
    End Function


    ''' <summary>
    ''' Exports inventory balances with the query from Gas_ICBAL. When that returns "", an empty
    ''' balance file is written instead, so the export set stays complete.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sSql As String = ""
        Dim PeBegPeriod, PeEndPeriod As Integer
        Dim i As Integer
        Dim sPeriod As New ArrayList
        Dim begD As New ArrayList
        Dim endd As New ArrayList
        Dim iCount As Integer
        OnTranICBal = False

        '取期间开始日期
        sSql = Gas_ICBAL(CurYear, BegPeriod, EndPeriod)

        If sSql = "" Then
            If Not Me.mExportClass.xExportZeroFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICBal, _
                        TranPgr) Then
                '记录错误ID
                Exit Function
            End If
        Else
            If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICBal, _
                        mFormInfo.MyP8Client, sSql, TranPgr, False) Then
                '记录错误ID
                Exit Function
            End If

        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports the lines of non-void inventory activities in the current year and period range,
    ''' with location, customer name and item code looked up by subquery.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim strSQL As String = ""
        OnTranICList = False

        strSQL = "SELECT m.lngActivityID"
        strSQL = strSQL & ",m.lngActivityTypeID"
        ' The document number is the prefix followed by a four-digit number, e.g. prefix plus 7
        ' gives prefix plus '0007'.
        strSQL = strSQL & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')"
        strSQL = strSQL & ",m.strDate"

        strSQL = strSQL & ",(select strPositionCode from [Position] where lngPositionID=b.lngPositionID) "
        strSQL = strSQL & ",'' "
        strSQL = strSQL & ",(select strCustomerName from Customer where lngCustomerID=m.lngCustomerID)"

        strSQL = strSQL & ",(select strItemCode from Item where lngItemID= b.lngItemID)"
        ' Unit price is amount / quantity, and 0 when the quantity is 0, so there is no division
        ' by zero.
        strSQL = strSQL & ",iif(b.dblQuantity=0,0,b.dblAmount/b.dblQuantity)"

        strSQL = strSQL & ",b.dblQuantity"
        strSQL = strSQL & ",b.dblAmount"
        strSQL = strSQL & ",b.dblPlanPrice"
        strSQL = strSQL & ",b.dblQuantity * b.dblPlanPrice"

        strSQL = strSQL & ",m.strNote"
        strSQL = strSQL & ",(select strOperatorName from Operator where lngOperatorID = m.lngOperatorID)"
        strSQL = strSQL & " FROM ItemActivity m"
        strSQL = strSQL & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
        strSQL = strSQL & " Where m.intYear = " & CurYear
        strSQL = strSQL & " and m.bytPeriod between " & BegPeriod & " and " & EndPeriod

        strSQL = strSQL & " and m.blnIsVoid=0"
        ' Receipt types 8 and 20 are kept out of this list; OnTranIC_Buy and OnTranIC_Sale export
        ' them instead.
        strSQL = strSQL & " and m.lngReceiptTypeID <> 8"
        strSQL = strSQL & " and m.lngReceiptTypeID <> 20"
        strSQL = strSQL & " and m.lngReceiptTypeID in (select lngReceiptTypeID from ReceiptType where lngReceiptID in (2,4,18,6,8,10))"

        strSQL = strSQL & " Order By m.lngActivityID,b.lngRowID"


        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportICList, _
                     mFormInfo.MyP8Client, strSQL, TranPgr) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranICList = True

    End Function

    ''' <summary>
    ''' Exports purchase-side activity lines (receipt ID 2) of the current year and period range,
    ''' with invoice details, currency, item, quantity, tax-inclusive price and amount, tax rate,
    ''' tax amount, note, source document number and operator.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean


        Dim strSQL As String = ""
        OnTranIC_Buy = False


        '请购，采购，调货，暂估，组装，入库 

        strSQL = "SELECT m.lngActivityID"
        strSQL = strSQL & ",m.strDate"
        ' The type label is the activity type name, '-', and an invoice-type name for codes '1' to
        ' '7'; any other code gets the label for other invoices.
        strSQL = strSQL & ",a.strActivityTypeName + '-' + " & DBExpand.xSQL_Case(m_DataBaseType _
            , "m.strInvoiceType='1'", "'增殖税专用发票'" _
            , "m.strInvoiceType='2'", "'增殖税普通发票'" _
            , "m.strInvoiceType='3'", "'营业税发票'" _
            , "m.strInvoiceType='4'", "'运输发票'" _
            , "m.strInvoiceType='5'", "'免税农副产品收购凭证'" _
            , "m.strInvoiceType='6'", "'废旧物资收购凭证'" _
            , "m.strInvoiceType='7'", "'收据'" _
            , "'其它'")
        '   m.lngReceiptTypeID this Buy is not a lngActivityTypeID
        strSQL = strSQL & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')"
        strSQL = strSQL & ",m.strInvoiceNumber"
        strSQL = strSQL & ",c.strCustomerName"
        strSQL = strSQL & ",y.strCurrencyName"
        strSQL = strSQL & ",m.dblRate"
        strSQL = strSQL & ",i.strItemCode"
        strSQL = strSQL & ",b.dblQuantity"
        strSQL = strSQL & ",u.strUnitName"
        strSQL = strSQL & ",b.dblCurrPriceTax"
        strSQL = strSQL & ",b.dblCurrAmount+b.dblCurrTaxAmount"
        strSQL = strSQL & ",1"
        ' The tax rate is stored as a percentage and exported as a fraction, e.g. 17 becomes 0.17.
        strSQL = strSQL & ",t.dblPurchaseTaxRate/100"
        strSQL = strSQL & ",b.dblCurrTaxAmount"
        strSQL = strSQL & ",m.strNote"
        ' The self-join s supplies the document number of the source activity; it is NULL when
        ' there is no source.
        strSQL = strSQL & ",s.strReceiptNO + format(s.lngReceiptNO,'0000')"

        strSQL = strSQL & ",o.strOperatorName"
        strSQL = strSQL & " FROM (((((((((ItemActivity m"
        strSQL = strSQL & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
        strSQL = strSQL & ") inner join ActivityType a on m.lngActivityTypeID=a.lngActivityTypeID"
        strSQL = strSQL & ") inner join ReceiptType r on m.lngReceiptTypeID=r.lngReceiptTypeID"
        strSQL = strSQL & ") inner join Item i on b.lngItemID=i.lngItemID"
        strSQL = strSQL & ") left  join Customer c on m.lngCustomerID=c.lngCustomerID"
        strSQL = strSQL & ") left  join Operator o on m.lngOperatorID=o.lngOperatorID"
        strSQL = strSQL & ") left  join Tax t on b.lngTaxID=t.lngTaxID"
        strSQL = strSQL & ") left  join ItemUnit u on b.lngUnitID=u.lngUnitID"
        strSQL = strSQL & ") left  join Currencys y on m.lngCurrencyID = y.lngCurrencyID"
        strSQL = strSQL & ") left  join ItemActivity s on m.lngSourceActivityID=s.lngActivityID"
        strSQL = strSQL & " Where m.intYear = " & CurYear
        strSQL = strSQL & " and m.bytPeriod between " & BegPeriod & " and " & EndPeriod

        strSQL = strSQL & " and m.blnIsVoid=0"
        strSQL = strSQL & " and r.lngReceiptID = 2"
        ' Receipt type 8 is always kept; other types are kept only when an invoice type other than
        ' '0' is set.
        strSQL = strSQL & " and (m.lngReceiptTypeID=8 or m.strInvoiceType<>'0')"
        strSQL = strSQL & " Order By m.lngActivityID,b.lngRowID"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, _
        mFormInfo.MyP8Client, strSQL, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' Exports sales-side activity lines with the same columns as OnTranIC_Buy, limited to receipt
    ''' ID 4; receipt type 20 is always kept, and other types need an invoice type other than '0'.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean


        Dim strSQL As String = ""
        OnTranIC_Sale = False


        '请购，采购，调货，暂估，组装，入库
        strSQL = "SELECT m.lngActivityID"
        strSQL = strSQL & ",m.strDate"
        strSQL = strSQL & ",a.strActivityTypeName + '-' + " & DBExpand.xSQL_Case(m_DataBaseType _
            , "m.strInvoiceType='1'", "'增殖税专用发票'" _
            , "m.strInvoiceType='2'", "'增殖税普通发票'" _
            , "m.strInvoiceType='3'", "'营业税发票'" _
            , "m.strInvoiceType='4'", "'运输发票'" _
            , "m.strInvoiceType='5'", "'免税农副产品收购凭证'" _
            , "m.strInvoiceType='6'", "'废旧物资收购凭证'" _
            , "m.strInvoiceType='7'", "'收据'" _
            , "'其它'")
        '   m.lngReceiptTypeID this Buy is not a lngActivityTypeID

        strSQL = strSQL & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')"
        strSQL = strSQL & ",m.strInvoiceNumber"
        strSQL = strSQL & ",c.strCustomerName"
        strSQL = strSQL & ",y.strCurrencyName"
        strSQL = strSQL & ",m.dblRate"
        strSQL = strSQL & ",i.strItemCode"
        strSQL = strSQL & ",b.dblQuantity"
        strSQL = strSQL & ",u.strUnitName"
        strSQL = strSQL & ",b.dblCurrPriceTax"
        strSQL = strSQL & ",b.dblCurrAmount+b.dblCurrTaxAmount"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",t.dblPurchaseTaxRate/100"
        strSQL = strSQL & ",b.dblCurrTaxAmount"
        strSQL = strSQL & ",m.strNote"
        strSQL = strSQL & ",s.strReceiptNO + format(s.lngReceiptNO,'0000')"

        strSQL = strSQL & ",o.strOperatorName"
        strSQL = strSQL & " FROM (((((((((ItemActivity m"
        strSQL = strSQL & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
        strSQL = strSQL & ") inner join ActivityType a on m.lngActivityTypeID=a.lngActivityTypeID"
        strSQL = strSQL & ") inner join ReceiptType r on m.lngReceiptTypeID=r.lngReceiptTypeID"
        strSQL = strSQL & ") inner join Item i on b.lngItemID=i.lngItemID"
        strSQL = strSQL & ") left  join Customer c on m.lngCustomerID=c.lngCustomerID"
        strSQL = strSQL & ") left  join Operator o on m.lngOperatorID=o.lngOperatorID"
        strSQL = strSQL & ") left  join Tax t on b.lngTaxID=t.lngTaxID"
        strSQL = strSQL & ") left  join ItemUnit u on b.lngUnitID=u.lngUnitID"
        strSQL = strSQL & ") left  join Currencys y on m.lngCurrencyID = y.lngCurrencyID"
        strSQL = strSQL & ") left  join ItemActivity s on m.lngSourceActivityID=s.lngActivityID"
        strSQL = strSQL & " Where m.intYear = " & CurYear
        strSQL = strSQL & " and m.bytPeriod between " & BegPeriod & " and " & EndPeriod

        strSQL = strSQL & " and m.blnIsVoid=0"
        strSQL = strSQL & " and r.lngReceiptID = 4"
        strSQL = strSQL & " and (m.lngReceiptTypeID=20 or m.strInvoiceType<>'0')"
        strSQL = strSQL & " Order By m.lngActivityID,b.lngRowID"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, _
        mFormInfo.MyP8Client, strSQL, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Exports wages one salary field at a time. Each numeric field of the Salary view becomes its
    ''' own query, and the results are appended to one wage file. When no such field exists, an
    ''' empty wage file is written.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim strSQL As String = ""
        Dim lField As Long
        Dim sFieldName As String
        Dim sTableName As String

        OnTranWage = False

        ' Lists the numeric Salary fields defined for view 63, with id, caption and qualified
        ' column name.
        strSQL = " SELECT DISTINCT lngViewFieldID ,strViewFieldDesc, strFieldName"
        strSQL = strSQL & " From ViewField"
        strSQL = strSQL & " WHERE lngViewID =63 "
        strSQL = strSQL & " and UCase(strTableName)='SALARY'"
        strSQL = strSQL & " and UCase(strFieldType)='DOUBLE'"

        mFormInfo.MyP8Client.CommandText = strSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                lField = clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iInteger)
                sFieldName = clsComm.xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString)
                ' The qualified name is upper-cased and its table prefix replaced by the alias d,
                ' e.g. Salary.dblBase becomes d.DBLBASE, so it can be placed straight into the
                ' SELECT.
                sTableName = Replace(UCase(clsComm.xFormat(dt.Rows(i)(2), clsComm.iDataFormat.iString)), "SALARY.", "d.") '替换数据字典中的字段名

                '帐套、标识 实现数据的追加。
                strSQL = ""
                ' Characters 6 and 7 of the date give the month, e.g. '2024-03-15' yields '03'.
                strSQL = strSQL & " select mid(s.strDate,6,2)"
                strSQL = strSQL & ",e.strEmployeeCode"
                strSQL = strSQL & ",e.strEmployeeName"
                strSQL = strSQL & ",t.strEmployeeTypeName"
                strSQL = strSQL & ",d.blnIsPersonTax"
                ' The caption is written as a SQL literal, with any single quote doubled.
                strSQL = strSQL & ",'" & Replace(sFieldName, "'", "''") & "'"
                strSQL = strSQL & "," & sTableName
                strSQL = strSQL & ",f.lngSalaryFieldNO"
                strSQL = strSQL & " from Salary d"
                strSQL = strSQL & ",SalaryList s"
                strSQL = strSQL & ",SalaryField f"
                strSQL = strSQL & ",Employee e"
                strSQL = strSQL & ",EmployeeType t"
                ' The wage list's month must lie within the export periods and its year must equal
                ' the current year.
                strSQL = strSQL & " where month(s.strDate) between '" & BegPeriod & "' and '" & EndPeriod & "'"
                strSQL = strSQL & " and year(s.strDate) = " & CurYear
                strSQL = strSQL & " and d.lngSalaryListID = s.lngSalaryListID"
                strSQL = strSQL & " and d.lngSalaryListID = f.lngSalaryListID"
                strSQL = strSQL & " and d.lngEmployeeID = e.lngEmployeeID"
                strSQL = strSQL & " and d.lngEmployeeTypeID = t.lngEmployeeTypeID"
                strSQL = strSQL & " and f.lngViewFieldID = " & lField  ' 比如 金额

                ' 导出时，金额字段名用表字段，如果用了  ‘||’ 不好找到 金额字段

                strSQL = strSQL & " order by 1,2,3,4,5,6"

                ' The first field starts the file (append False when i = 0), and each later field
                ' appends to it.
                If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportWage, _
                    mFormInfo.MyP8Client, strSQL, TranPgr, i > 0) Then
                    '记录错误ID
                    Exit Function
                End If


                If TranPgr.Stoped Then
                    Exit Function
                End If

            Next
        Else
            If Not Me.mExportClass.xExportZeroFile(Me.sExportPath, clsExportTran.eExportFileType.iExportWage, _
                                                   TranPgr) Then
                '记录错误ID
                Exit Function
            End If
        End If


        If TranPgr.Stoped Then
            Exit Function
        End If
        ' Wages advance progress by a single step however many fields are exported.
        TranPgr.AddStep()
        '把标识改成true
        OnTranWage = True
    End Function

    ''' <summary>
    ''' Exports asset categories as code, name, an empty column and two constant 1 columns.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim strSQL As String = ""
        OnTranFA_Cate = False

        strSQL = "select strFixedTypeCode"
        strSQL = strSQL & ",strFixedTypeName"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",1"
        strSQL = strSQL & " from FIXEDTYPE"
        strSQL = strSQL & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, _
                    mFormInfo.MyP8Client, strSQL, TranPgr, False) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranFA_Cate = True
    End Function
    ''' <summary>
    ''' Exports each asset card with its category, codes, name and specification. The date comes
    ''' from the card's creation change record; the method, life, value, depreciation and net-value
    ''' ratio come from its most recent change record.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim strSQL As String = ""
        OnTranFA_Card = False

        strSQL = "select t.strFixedTypeCode"
        strSQL = strSQL & ",c.strFixedCardCode"
        strSQL = strSQL & ",c.strFixedCode"
        strSQL = strSQL & ",c.strFixedName"
        strSQL = strSQL & ",c.strFixedStyle"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",1"
        strSQL = strSQL & ",b.strDate"
        ' Depreciation method codes '1' to '6' are turned into their names; any other code makes
        ' Switch return NULL.
        strSQL = strSQL & ",Switch( "
        strSQL = strSQL & " e.strDepreciationMethod='1' ,'不计提折旧'"
        strSQL = strSQL & ",e.strDepreciationMethod='2' ,'平均年限法'"
        strSQL = strSQL & ",e.strDepreciationMethod='3' ,'工作量法'"
        strSQL = strSQL & ",e.strDepreciationMethod='4' ,'双倍余额递减法'"
        strSQL = strSQL & ",e.strDepreciationMethod='5' ,'年数总和法'"
        strSQL = strSQL & ",e.strDepreciationMethod='6' ,'分类折旧法')"
        ' The useful life is stored in years and exported in months, e.g. 5 becomes 60.
        strSQL = strSQL & ",e.intUseAge*12"
        strSQL = strSQL & ",e.dblAmount"
        strSQL = strSQL & ",e.dblDeprection"
        ' The ratio is net value / original value, and 0 when the original value is 0.
        strSQL = strSQL & ",iif(e.dblAmount=0 ,0 ,e.dblNetWorth/e.dblAmount )"
        strSQL = strSQL & " from FIXEDCARD c"
        strSQL = strSQL & ",FIXEDTYPE t"
        strSQL = strSQL & ",FIXEDALTER b"
        strSQL = strSQL & ",FIXEDALTER e"
        strSQL = strSQL & " Where c.lngFixedTypeID = t.lngFixedTypeID"
        ' FIXEDALTER is joined twice: b is the record that created the card and e is its latest
        ' change.
        strSQL = strSQL & " and c.lngCreateFixedAlterID = b.lngFixedAlterID"
        strSQL = strSQL & " and c.lngRecentFixedAlterID = e.lngFixedAlterID"

        strSQL = strSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, _
                mFormInfo.MyP8Client, strSQL, TranPgr) Then
            '记录错误ID
            Exit Function
        End If

        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranFA_Card = True
    End Function


    ''' <summary>
    ''' Exports per-card depreciation for each period in the range, with the period end date, the
    ''' base amount, the rate (depreciation / base) and the depreciation amount, ordered by period
    ''' and then card code.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim strSQL As String = ""
        OnTranFA_Depreciation = False


        strSQL = "select b.bytPeriod"
        strSQL = strSQL & ",p.strEndDate"
        strSQL = strSQL & ",c.strFixedCardCode"
        strSQL = strSQL & ",b.dblCalcAmount"
        strSQL = strSQL & ",b.dblDeprection/b.dblCalcAmount"
        strSQL = strSQL & ",b.dblDeprection"
        strSQL = strSQL & ",''"
        strSQL = strSQL & ",''"
        strSQL = strSQL & " from FixedBalance b"
        strSQL = strSQL & " ,FIXEDCARD c"
        strSQL = strSQL & " ,AccountPeriod p"
        strSQL = strSQL & " where c.lngFixedCardID = b.lngFixedCardID"
        strSQL = strSQL & " and p.intYear = b.intYear"
        strSQL = strSQL & " and p.bytPeriod = b.bytPeriod"
        strSQL = strSQL & " and b.intYear = " & CurYear
        strSQL = strSQL & " and b.bytPeriod between " & BegPeriod & " and " & EndPeriod
        strSQL = strSQL & " order by 1,3"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, _
                      mFormInfo.MyP8Client, strSQL, TranPgr) Then
            '记录错误ID
            Exit Function
        End If


        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()

        '把标识改成true
        OnTranFA_Depreciation = True
    End Function
    ''' <summary>
    ''' Runs one account's export: it refreshes the year, period range, export path and categories
    ''' from the shared globals, writes the definition file, then runs each configured exporter
    ''' category by category. The exporters' Boolean results are discarded, so one returning False
    ''' does not stop the rest. A raised error is logged to the export path, and the function
    ''' returns False without calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err
        Dim bRet As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        ' Five auxiliary columns, matching customer, department, employee, class 1 and class 2 in
        ' the account, balance and voucher queries.
        iMaxProjectCount = 5

        ' Inclusive count, e.g. periods 1 to 12 give 12.
        lPeriodCount = EndPeriod - BegPeriod + 1

        TranPgr.SetTipText("正在创建主文件...")

        ' The definition file is written first; if it fails, nothing else is exported.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType _
                        , Me.iExportInfo, Me.lPeriodCount, Me.CurYear _
                        , Me.BegPeriod, Me.EndPeriod) Then
            Exit Function
        End If

        ' This step covers the definition file, the "+1" that OnGetSetp adds to the type count.
        TranPgr.AddStep()

        ' Within finance, the order is periods, item types, items, accounts, balances, vouchers;
        ' each exporter runs only when its type is in the configured list.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                Call OnTranPeriod()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                Call OnTranProjectType()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                Call OnTranProject()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                Call OnTranAccount()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                Call OnTranGLBal()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                Call OnTranGLVoucher()
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then
                Call OnTranICCate()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then
                Call OnTranICType()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then
                Call OnTranICItem()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then
                Call OnTranICStock()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then
                Call OnTranICBussType()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then
                Call OnTranICBal()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then
                Call OnTranICList()
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then
                Call OnTranIC_Buy()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then
                Call OnTranIC_Sale()
            End If
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                Call OnTranWage()
            End If
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                Call OnTranFA_Cate()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                Call OnTranFA_Card()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                Call OnTranFA_Depreciation()
            End If
        End If
        ' Reached only when no error was raised; errors jump to the logging label below instead.
        mExportClass.OnExportOK()
        Return True

err:
        ' Err.Description is written to the log under the export path; the True flag is passed
        ' through as given.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    '检查该导出文件类型是否存在于总文件中，根据9.0 xml文件类型确定再继续判断完整
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' A type is exported only when it is in the configured export-type list; xGetStepValues
        ' uses the same list, so the progress total and the exporters that run stay in step.
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then
            Return True
        End If
        Return False
    End Function


End Class
