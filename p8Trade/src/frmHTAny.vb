' Collects financial data from an accounting package kept in a database of the AnyWhere type and
' writes it to export files through the base form's export machinery. OnP8Start registers the file
' kinds. OnLoadTree lists account sets, read either from an ini file or from a single database
' file. Selecting a node builds m_sConn, then loads years and periods from the package's option
' and period tables. OnTranProc walks the checked leaf nodes, and each one points the shared
' client at its database before handing off to the base batch routine. OnMyTranProc copies the
' base year and period into fields, writes the define file, then runs each selected export in a
' fixed order and stops at the first failure.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub

Partial Public Class frmHTAny
    Inherits p8Form.frmP8Form 'MyBase类 Tool包的窗体类

#Region "登记窗体参数"
    ''' <summary>
    ''' Holds the settings filled in OnP8Start; its MyP8Client carries the connection string that
    ''' every export query runs on.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm 'CustomData(Self-Define)

    Private m_vBegDate() As Date

    ''' <summary>
    ''' Connection string shared across the form: set by OnLoadDataFile, OnLoadTreeItem and
    ''' iniTranPar, and read by OnGetOption and OnLoadPeriod, so it must be set before any option or
    ''' period query.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""

    Private vAcct As DataRow

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing

    ''' <summary>
    ''' Filled from the base form's values at the start of OnMyTranProc; every export query filters
    ''' on CurYear and the BegPeriod..EndPeriod range.
    ''' </summary>
    Private sBegDate, sEndDate, strDate As String
    Private CurYear, BegPeriod, EndPeriod As Integer

    '增加导出文件信息
    Private iExportInfo As ArrayList

    '目前除数据库导出方式，若采用文件服务器传输,导出科目数不能超过MaxProjectCount,若超过
    '会内存溢出，因此按组导出
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Column 0 of the selected row: a full file path in data-file mode or an account-set code in
    ''' ini mode, which decides the connection target.
    ''' </summary>
    Private m_AcctNo As String
#End Region

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器要求的调用。
        InitializeComponent()
    End Sub

    '模块启动程序
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start routine runs here with Nothing before any setting is filled, and again at
        ' the end with the completed mFormInfo.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        ' Only one database type and one export category are offered; OnMyTranProc exports nothing
        ' unless the chosen export info contains this financial category.
        mFormInfo.IntArrDataBaseType = New Integer() {CInt(CommLib.DBExpand.eDataBaseType.eDB_AnyWhere)}
        mFormInfo.IntArrExportInfo = New Integer() {CInt(CommLib.clsComm.eExportInfo.iExportInfo_Fin)}


        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Tycw.ini"
        mFormInfo.AcctFileCaption = "浩天帐套文件(Tycw.ini)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.DB"
        mFormInfo.DataFileCaption = "浩天数据文件 (*.DB)"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    '模块窗体查找帐套目录
    Public Overrides Function OnP8Search() As ArrayList
        ' Any error jumps to the handler, which shows the message.
        On Error GoTo ErrHandler
        Dim keyCollect As New Hashtable
        Dim arr As New ArrayList
        Dim searchpath, ckey As String
        searchpath = ""
        ckey = ""
        Dim TempArr() As String
        ' Enumerates subkeys under the vendor's registry key. Each subkey whose name contains both
        ' required words and whose inifile value names an existing file becomes one entry, with
        ' sName holding the key name and sPara the ini path.
        TempArr = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司", "") '虚拟化
        If TempArr.Length <> 0 Then
            For i As Long = 0 To TempArr.Length - 1
                ckey = TempArr(i)
                If ckey Like "*浩天*" And ckey Like "*财务*" Then
                    searchpath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司\" & ckey, "inifile", "")
                    If System.IO.File.Exists(searchpath) Then
                        keyCollect = New Hashtable
                        keyCollect.Add("sName", ckey)
                        keyCollect.Add("sPara", searchpath)
                        arr.Add(keyCollect)
                    End If
                End If
            Next
        End If
        Return arr
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    '自动采集浩天帐套文件
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHandler
        Dim bFlag As Boolean = False
        '通过用户传入参数打开
        Select Case StartPara
            Case ""
                bFlag = False
            Case Else
                mFormInfo.AcctFile = StartPara
                bFlag = True
                Me.cobServer.Text = StartPara
        End Select
' The normal path also falls through this label, so both the normal and the error path return
' bFlag.
ErrHandler:
        Return bFlag

    End Function

    '读取帐套文件
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim sCount, strSectionValue As String
        Dim retDt, companyDt, dt As New DataTable
        companyDt.TableName = "AcctData"
        companyDt.Columns.Add("ZtBh")
        companyDt.Columns.Add("ZtShow")
        companyDt.Columns.Add("Ztmc")

        dt = Nothing

        Dim bFilter As Boolean = False
        ' With no file given, the configured AcctFile is used instead.
        If mFormInfo.AcctFile <> "" AndAlso sFile = "" Then
            bFilter = True
        End If

        If bFilter Then '过滤
            sFile = mFormInfo.AcctFile
        End If

        If sFile = "" Then
        Else
            If Not System.IO.File.Exists(sFile) Then
                CommLib.ModPub.MsgBox("配置文件丢失!", MsgBoxStyle.Critical, "")
                Return dt
            End If
            ' Reads the count from section zt, then entries zt1..ztN, each in the form code;name.
            ' For example, "001;Main" gives ZtBh "001", ZtShow "001|Main" and Ztmc "Main". Empty
            ' entries are skipped.
            sCount = xReadProFile(sFile, "zt", "count")
            Dim rowRet As DataRow
            For j As Integer = 0 To CInt(xFormat(sCount, iDataFormat.iInteger, Nothing, 0)) - 1
                strSectionValue = xReadProFile(sFile, "zt", "zt" & j + 1)
                If strSectionValue <> "" Then
                    rowRet = companyDt.NewRow
                    rowRet.Item("ZtBh") = Strings.Left(strSectionValue, InStr(1, strSectionValue, ";") - 1)
                    rowRet.Item("ZtShow") = Strings.Left(strSectionValue, InStr(1, strSectionValue, ";") - 1) & "|" & Strings.Right(strSectionValue, Len(strSectionValue) - InStr(1, strSectionValue, ";"))
                    rowRet.Item("Ztmc") = Strings.Right(strSectionValue, Len(strSectionValue) - InStr(1, strSectionValue, ";"))
                    companyDt.Rows.Add(rowRet)
                End If
            Next
            dt = companyDt
        End If
        Return dt
    End Function

    '读取数据文件
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHandler
        Dim retDt, companyDt As New DataTable
        Dim dt As DataTable = Nothing
        Dim rowRet As DataRow

        If Not System.IO.File.Exists(sFile) Then
            Return dt
        End If

        ' The connection points straight at the chosen file with user dba, so that year and period
        ' queries can run before any node is selected.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "dba", "DB_PASSWORD", "", "", "")

        companyDt = New DataTable
        companyDt.TableName = "AcctData"
        companyDt.Columns.Add("ZtBh")
        companyDt.Columns.Add("ZtShow")
        companyDt.Columns.Add("Ztmc")

        ' Data-file mode yields exactly one row, whose ZtBh is the full path; OnLoadTreeItem and
        ' iniTranPar tell the two modes apart by testing that path with File.Exists.
        rowRet = companyDt.NewRow
        rowRet.Item("ZtBh") = sFile
        rowRet.Item("ZtShow") = xGetFileNameWOExt(sFile)
        rowRet.Item("Ztmc") = xGetFileNameWOExt(sFile)
        companyDt.Rows.Add(rowRet)

        retDt = companyDt

        Return retDt
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
        Return dt
    End Function

    '装载时期信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base routine runs first with 0,0 and then again with the real range.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandler

        ' The start year is the first four characters of option ZW_QYNDQJ and the last year is
        ' ZW_KJND. A missing or non-positive value falls back to the current year minus 20 or plus
        ' 5.
        Dim iBegYear As Integer = xFormat(Strings.Left(OnGetOption("ZW_QYNDQJ"), 4), iDataFormat.iInteger, Nothing, 0)
        Dim iLastYear As Integer = xFormat(OnGetOption("ZW_KJND"), iDataFormat.iInteger, Nothing, 0)

        If iBegYear <= 0 Then
            iBegYear = Year(Now) - 20
        End If
        If iLastYear <= 0 Then
            iLastYear = Year(Now) + 5
        End If


        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function

ErrHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '装载期间信息
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim iMin, iMax As String
        Dim i As Integer
        Dim arrRet As New ArrayList
        Dim p8client As New CommLib.P8Client(m_DataBaseType)
        Dim dt As New DataTable

        ' Uses the year chosen on the form as the current year for the period query.
        CurYear = mFormInfo.iBegYear
        Dim sSql As String = "select min(qjbh),max(qjbh) from zwkjqj"

        ' When the chosen year is the enabling year, periods before the enabling period are
        ' dropped. That period is the last two characters of ZW_QYNDQJ; a value ending in 03 adds
        ' qjbh >= '03'.
        If CurYear = xFormat(Strings.Left(OnGetOption("ZW_QYNDQJ"), 4), iDataFormat.iInteger, Nothing, 0) Then
            sSql &= " where qjbh >= '" + Strings.Right(OnGetOption("ZW_QYNDQJ"), 2) + "'"
        End If
        p8client.CommandText = sSql
        p8client.ConnectionString = m_sConn
        dt = p8client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMin = dt.Rows(0).Item(0)
            iMax = dt.Rows(0).Item(1)
            ' Non-positive bounds become 1 and 12. The list then runs consecutively, so min 3 and
            ' max 12 give 3..12, ten entries.
            If iMin <= 0 Then
                iMin = 1
            End If
            If iMax <= 0 Then
                iMax = 12
            End If

            For i = 0 To iMax - iMin
                arrRet.Add(iMin + i)
            Next
            MyBase.OnLoadPeriod(arrRet)
        End If

    End Function

    '加载数据结构
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo ErrHandler
        m_DataBaseType = mFormInfo.eDataBaseType

        '如果是打开新的帐套数据或数据文件,将树先清空
        Me.TVItems.Nodes.Clear()

        Dim dtt As DataTable = Nothing
        ' The collect style picks the source of the tree: the ini file's account-set list or the
        ' single database file.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dtt = OnLoadAcctFile(sFile)
        Else
            dtt = OnLoadDataFile(sFile)
        End If
        If IsNothing(dtt) Then Exit Sub

        Dim nodeTemp As System.Windows.Forms.TreeNode
        For i As Integer = 0 To dtt.Rows.Count - 1
            ' Each node shows column 1 (ZtShow) and keeps the whole row in Tag; OnLoadTreeItem and
            ' GetNode act only on DataRow tags.
            nodeTemp = Me.TVItems.Nodes.Add(dtt.Rows(i).Item(1))
            nodeTemp.Tag = dtt.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Sub
    '选择账套文件
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '采集部分账套
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Text in the form "code|name" gives the part after the bar as the company name;
            ' data-file nodes have no bar, so the whole text is used.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            m_AcctNo = CStr(vAcct.Item(0))
            ' If the code is an existing path, the connection targets that file; otherwise the
            ' code with the prefix "htkj_" is used as the database name.
            If System.IO.File.Exists(m_AcctNo) Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_AcctNo, "", "", "", "", "", "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "htkj_" & m_AcctNo, "", "", "", "", "", "", "", "")
            End If

            ' The client and m_sConn are set before reloading years and periods, because
            ' OnGetOption and OnLoadPeriod query through m_sConn.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If

    End Sub

    '自定义检查所选点
    Private Function GetNode(ByVal e) As Boolean
        Dim bFlag As Boolean
        ' Recursively visits the tree. Each checked leaf tagged with a DataRow triggers a full
        ' export through iniTranPar, and every other node is searched below. Only matches among
        ' direct children set the returned flag.
        For Each nd As Windows.Forms.TreeNode In e.Nodes
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 _
                AndAlso nd.Tag.GetType Is GetType(DataRow) Then
                bFlag = True
                iniTranPar(nd)
            Else '如果不是末级账套节点
                GetNode(nd)
            End If
        Next
        Return bFlag
    End Function

    '初始化传输条件参数
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        '采集部分账套
        vAcct = e.Tag

        ' Repeats the connection setup of OnLoadTreeItem without reloading years and periods, then
        ' runs the base batch. Account sets are therefore processed one after another in tree
        ' order, each overwriting m_sConn and the client's connection.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        m_AcctNo = CStr(vAcct.Item(0))
        If System.IO.File.Exists(m_AcctNo) Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_AcctNo, "", "", "", "", "", "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "htkj_" & m_AcctNo, "", "", "", "", "", "", "", "")
        End If


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    '传输主程序
    Public Overrides Function OnTranProc() As Boolean

        ' Input is validated first. The progress object is created before the tree walk because
        ' every OnTran routine reports through pAvi.
        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        ' The total step count comes from clsProStep; each successful export stage adds one step.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        '导出数据！
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    '检查选中的友好类型
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number that is looked up in the list of export file types the
        ' user chose.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    '下面为传输过程代码
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bFlag As Boolean = False

        '将覆盖方法中没有的参数信息赋值
        m_dbArr = Nothing
        ' Copies the base form's year, periods, export path and export info into the fields used
        ' by the query builders.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' A group size of 8 goes to the account, detailed balance and voucher exports; the smaller
        ' exports pass 1.
        iMaxProjectCount = 8
        bFlag = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12. If the define
        ' file fails, nothing else is exported.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                            Me.mFormInfo.eDataBaseType, _
                                            iExportInfo, _
                                            EndPeriod - BegPeriod + 1, _
                                            CurYear, _
                                            BegPeriod, _
                                            EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Runs the stages in the order period, project type, project, account, balance, voucher. A
        ' failure ends the run before OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function '期间
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function '记帐凭证单据
            End If
        End If

        mExportClass.OnExportOK()

        bFlag = True

        Return bFlag
    End Function

    '期间信息
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        sSql = "SELECT qjbh"
        ' qsrq and jsrq hold month and day as four characters; for year Y, a qsrq of "0301"
        ' becomes "Y-03-01".
        sSql &= ",'" + CStr(CurYear) + "-' + substr(qsrq,1,2) + '-' + substr(qsrq,3,2)"
        sSql &= ",'" + CStr(CurYear) + "-' + substr(jsrq,1,2) + '-' + substr(jsrq,3,2)"

        sSql &= " FROM zwkjqj"
        sSql &= " order by 1"
        ' A failed export leaves bolRet False. After a success, a stopped progress also returns
        ' False, before the step is added.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            bolRet = True
        End If
        Return bolRet
    End Function

    '传输项目类型
    Private Function OnTranProjectType() As Boolean
        Dim bolRet As Boolean = False
        Dim sSql As String
        ' Exports each project category code and name, ordered by code.
        sSql = "Select lbbh,lbmc from zw_xmlb "
        sSql &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            bolRet = True
        End If
        Return bolRet
    End Function


    '传输项目
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False

        ' Each project row holds its category, code and name, then an empty column and two
        ' constant 1 columns, ordered by category and then code.
        sSql = " select lbbh"
        sSql &= ",xmdm"
        sSql &= ",xmmc"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from zw_xmdm"
        sSql &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            bolRet = True
        End If
        Return bolRet
    End Function

    '传输科目
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False

        sSql = "SELECT kmbh"
        sSql &= ",kmmc"
        sSql &= ",kmsx"
        ' A balance direction of '1' maps to 1; any other value maps to -1.
        sSql &= ",case when yefx = '1' then 1 else -1 end"

        ' Counts the non-empty auxiliary slots kmhs1..kmhs8; an account with only kmhs1 and kmhs3
        ' set yields 2. The eight columns that follow turn empty slots into NULL.
        sSql &= ",case when kmhs1='' then 0 else 1 end "
        sSql &= "+case when kmhs2='' then 0 else 1 end "
        sSql &= "+case when kmhs3='' then 0 else 1 end "
        sSql &= "+case when kmhs4='' then 0 else 1 end "
        sSql &= "+case when kmhs5='' then 0 else 1 end "
        sSql &= "+case when kmhs6='' then 0 else 1 end "
        sSql &= "+case when kmhs7='' then 0 else 1 end "
        sSql &= "+case when kmhs8='' then 0 else 1 end "
        sSql &= ",case when kmhs1='' then Null else kmhs1 end "
        sSql &= ",case when kmhs2='' then Null else kmhs2 end "
        sSql &= ",case when kmhs3='' then Null else kmhs3 end "
        sSql &= ",case when kmhs4='' then Null else kmhs4 end "
        sSql &= ",case when kmhs5='' then Null else kmhs5 end "
        sSql &= ",case when kmhs6='' then Null else kmhs6 end "
        sSql &= ",case when kmhs7='' then Null else kmhs7 end "
        sSql &= ",case when kmhs8='' then Null else kmhs8 end "

        sSql &= " FROM zwkmzd"
        sSql &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            bolRet = True
        End If
        Return bolRet
    End Function


    '传输总帐余额
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False

        'OnIsZZGLBal = True 只进行账表汇总(只汇总总账表)
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                sSql = " select a.kmbh"
                sSql &= " ," & CStr(i)
                ' Computes dqye - (jffs - dffs) * direction; for example, 500 - (200 - 50) * 1 =
                ' 350.
                sSql &= " ,sum(a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end))" '期末余额
                sSql &= " ,sum(isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end))" '数量期末余额
                sSql &= " ,a.jffs" '借方发生额
                sSql &= " ,a.dffs" '贷方发生额
                sSql &= " ,q.sljffs" '借方数量发生额
                sSql &= " ,q.sldffs" '贷方数量发生额
                sSql &= " FROM zwkmzd k"
                sSql &= " ,zwkmje a"
                sSql &= " ,zwkmsl q"
                sSql &= " where a.kjnd='" & CStr(CurYear) & "'"
                sSql &= " and a.kjqj='" & Format(i, "00") & "'"
                sSql &= " and a.kmbh=k.kmbh"
                ' The *= joins keep every amount row even when no quantity row matches, and isnull
                ' turns the missing quantities into 0.
                sSql &= " and a.kjnd*=q.kjnd"
                sSql &= " and a.kjqj*=q.kjqj"
                sSql &= " and a.kmbh*=q.kmbh"
                sSql &= " and a.km1*=q.km1"
                sSql &= " and a.km2*=q.km2"
                sSql &= " and a.km3*=q.km3"
                sSql &= " and a.km4*=q.km4"
                sSql &= " and a.km5*=q.km5"
                sSql &= " and a.km6*=q.km6"
                sSql &= " and a.km7*=q.km7"
                sSql &= " and a.km8*=q.km8"
                sSql &= " group by a.kmbh"
                sSql &= " ORDER BY 1"
                ' The Boolean argument is False for the first period and True for each later one;
                ' any failure or stop ends the whole stage.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, Not i = BegPeriod, 1, "") Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next
        Else
            ' Detail mode reads only BegPeriod, giving one row per amount record with its
            ' auxiliary codes.
            sSql = "select a.kmbh"
            For i As Integer = 1 To 8
                ' For each auxiliary slot, the value is NULL when the account does not use the
                ' slot, '无' when the slot is used but the row's code is empty, and the code
                ' otherwise.
                sSql &= ",case when k.kmhs" & CStr(i) & "=''then Null else case when a.km" & CStr(i) & "='' then '无' else a.km" & CStr(i) & " end end"
            Next
            sSql &= " ,a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end)"
            sSql &= " ,isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end)" '数量期末余额

            sSql &= " FROM zwkmzd k"
            sSql &= " ,zwkmje a"
            sSql &= " ,zwkmsl q"
            sSql &= " where a.kjnd='" & CStr(CurYear) & "'"
            sSql &= " and a.kjqj='" & Format(BegPeriod, "00") & "'"
            sSql &= " and a.kmbh=k.kmbh"
            sSql &= " and a.kjnd*=q.kjnd"
            sSql &= " and a.kjqj*=q.kjqj"
            sSql &= " and a.kmbh*=q.kmbh"
            sSql &= " and a.km1*=q.km1"
            sSql &= " and a.km2*=q.km2"
            sSql &= " and a.km3*=q.km3"
            sSql &= " and a.km4*=q.km4"
            sSql &= " and a.km5*=q.km5"
            sSql &= " and a.km6*=q.km6"
            sSql &= " and a.km7*=q.km7"
            sSql &= " and a.km8*=q.km8"
            ' This first part keeps only accounts with at least one auxiliary slot. The Union All
            ' part adds, for every account, one summed row whose eight auxiliary columns are empty
            ' strings.
            sSql &= " and (k.kmhs1<>''or k.kmhs2<>''or k.kmhs3<>''or k.kmhs4<>''or k.kmhs5<>''or k.kmhs6<>''or k.kmhs7<>''or k.kmhs8<>'')"
            '合库处理
            sSql &= " Union All "
            sSql &= " select a.kmbh"
            For i As Integer = 1 To 8
                sSql &= " ,''"
            Next
            sSql &= " ,sum(a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end))"
            sSql &= " ,sum(isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end))" '数量期末余额
            sSql &= " FROM zwkmzd k"
            sSql &= " ,zwkmje a"
            sSql &= " ,zwkmsl q"
            sSql &= " where a.kjnd='" & CStr(CurYear) & "'"
            sSql &= " and a.kjqj='" & Format(BegPeriod, "00") & "'"
            sSql &= " and a.kmbh=k.kmbh"
            sSql &= " and a.kjnd*=q.kjnd"
            sSql &= " and a.kjqj*=q.kjqj"
            sSql &= " and a.kmbh*=q.kmbh"
            sSql &= " and a.km1*=q.km1"
            sSql &= " and a.km2*=q.km2"
            sSql &= " and a.km3*=q.km3"
            sSql &= " and a.km4*=q.km4"
            sSql &= " and a.km5*=q.km5"
            sSql &= " and a.km6*=q.km6"
            sSql &= " and a.km7*=q.km7"
            sSql &= " and a.km8*=q.km8"
            sSql &= " group by a.kmbh"
            sSql &= " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
            End If
        End If
        pAvi.xAddStep()
        bolRet = True

        Return bolRet
    End Function

    '财务凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bolRet As Boolean = False
        Dim i As Integer
        sSql = ""
        ' The first column is always NULL. pzrq is eight characters of year, month and day,
        ' reformatted with dashes.
        sSql = "SELECT NULL"
        sSql &= ",substr(m.pzrq,1,4)+'-'+substr(m.pzrq,5,2)+'-'+substr(m.pzrq,7,2)"
        sSql &= ",m.kjqj"
        sSql &= ",t.lxmc"
        sSql &= ",m.pzbh"
        sSql &= ",m.fjzs"
        sSql &= ",b.kmbh"
        For i = 1 To 8
            sSql &= ",case when k.kmhs" & CStr(i) & "=''then Null else case when b.km" & CStr(i) & "='' then '无' else b.km" & CStr(i) & " end end"
        Next
        sSql &= ",b.zy"
        sSql &= ",jje"
        sSql &= ",dje"
        sSql &= ",jsl"
        sSql &= ",dsl"
        sSql &= ",m.Zdr"
        sSql &= ",b.flbh"

        sSql &= " FROM zwpzb m"
        sSql &= " ,zwpzfl b"
        sSql &= " ,zwpzlx t"
        sSql &= " ,zwkmzd k"
        sSql &= " where m.pznm =b.pznm"
        sSql &= " and m.lxbh =t.lxbh"
        sSql &= " and b.kmbh =k.kmbh"
        sSql &= " and m.kjnd ='" + CStr(CurYear) + "'"
        ' Both bounds are formatted to two digits, so periods 1 to 3 compare as '01' to '03',
        ' matching the stored text.
        sSql &= " and m.kjqj between '" + Format(BegPeriod, "00") + "' and '" + Format(EndPeriod, "00") + "'"
        ' Sorts by column 3 (period), column 4 (voucher type name), column 5 (voucher number) and
        ' column 22 (flbh), counting the NULL column as 1.
        sSql &= " order by 3,4,5,22"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        bolRet = True

        Return bolRet
    End Function

    '根据条件取一个值
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        ' Any error jumps to the end, leaving the default empty result.
        On Error GoTo ErrHandler
        Dim p8Client As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        p8Client.ConnectionString = sConn
        p8Client.CommandText = sSQL
        ' Returns the query's first value formatted as text, or an empty string when that value is
        ' empty.
        Dim strValue As String = xFormat(p8Client.GetValue().ToString(), iDataFormat.iString, Nothing, 0)
        If strValue <> "" Then
            Return strValue
        Else
            Return GetSQLValues
        End If
ErrHandler:
    End Function


    '获取帐套中特定项目内容
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSql As String

        sSql = "select val from cm_xtcs "
        sSql &= " where mkdm='ZWGL'"
        ' Looks up an option under module ZWGL, with single quotes in the key doubled; the result
        ' is the val column or an empty string.
        sSql &= " and csmc ='" & Replace(sKey, "'", "''") & "'"

        OnGetOption = GetSQLValues(m_sConn, sSql)

    End Function

End Class
