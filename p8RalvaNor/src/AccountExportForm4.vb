' Exports one or more accounts from local Access data files through the shared export class.
' OnP8Start registers the form as a local-file, financial-info, Access-only collector. OnLoadTree
' fills the tree with the accounts read from the chosen file, and selecting a node builds a
' connection string and reloads the year and periods. OnTranProc runs OnTranBatch for each checked
' node after pointing the shared client at that account's file. OnMyTranProc writes the definition
' file and then runs each selected step (periods, project types, projects, accounts, balances,
' vouchers) in that fixed order, stopping at the first failure or stop request.
Imports System.IO
Imports CommLib
Imports p8Form


Public Class AccountExportForm4
    Inherits frmP8Form

    '声明窗体信息类实例
    Dim mFormInfo As New clsForm

    ''' <summary>
    ''' Path of the file last passed to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag, read by position: 0 is the account number, 1 is the name,
    ''' 2 is the database file path.
    ''' </summary>
    Dim vAcct As DataRow '当前账套信息
    ''' <summary>
    ''' Created anew in OnTranProc; every export step calls xStoped and xAddStep on it, so the steps
    ''' assume it has already been assigned.
    ''' </summary>
    Dim pAvi As clsProgress '进步条类


    Dim lPeriodCount, lDays As Integer


    ''' <summary>
    ''' These start from the shared values when the form is constructed, and OnMyTranProc copies the
    ''' shared values again at the start of each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Assigning Nothing to an enum gives its zero value; OnLoadTree replaces it with the form's
    ''' database type.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = Nothing
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the count argument to the account, balance and
    ''' voucher exports, so it stays 0 unless other code changes it.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Connection string built when a node is selected; OnLoadYear also rebuilds it from the
    ''' account path.
    ''' </summary>
    Dim m_sConn As String

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub


    'P8启动时所调用的函数一
    '基类函数已封装了标准的代码，用户不用再显示调用。如需添加特殊处理，则自己重写函数。
    '重写该函数时，必须用clsP8App.OnLoadFormClass调用基类函数来赋初值，不能为Nothing
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing before mFormInfo is filled, and once more with the
        ' filled mFormInfo at the end.
        MyBase.OnP8Start(Nothing)

        '定义窗体属性
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        ' The pattern matches any file whose extension starts with E.
        mFormInfo.DataFile = "*.E*"
        mFormInfo.DataFileCaption = "数据文件(*.E*)"

        MyBase.OnP8Start(mFormInfo)

    End Sub


    'Found: 视图上面查找时所调用的函数一
    '当Found事件发生时，先调用自己类的原型，如没有自定义函数，则调用相应窗体的原型。
    '返回值：    Nothing  -- 未找到处理该事件的函数
    '            ArrayList-- 查找到的结果集合
    '说明：    该函数在clsP8App中实现，是在所有加载窗体集合中遍历，逐个查找Found事件，
    '            再调用该窗体对应的查找处理函数
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return Nothing
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error jumps to the exit, which returns the False set below.
        On Error GoTo err_rtn

        OnAutoSearch = False

        '返回传入的打开文件路径
        If StartPara <> "" Then
            ' Any non-empty start parameter is stored as the account file and reported as handled;
            ' an empty one returns False.
            mFormInfo.mAcctFile = StartPara
            Return True
        End If


err_rtn:
        Exit Function
    End Function
    '账套功能时：
    '加载工作目录下所有账套信息，分别返回账套ID、账套名称、账套数据库名称(文件路径、...)。
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_rtn

        ' Account mode and data-file mode use the same loader, so both read BaseAccountManage from
        ' the given file.
        Return OnLoadDataFile(sFile)
        Exit Function
err_rtn:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '数据文件功能时：
    '加载工作目录下所有满足数据文件的文件名称集合(文件路径、...)。
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' The result stays Nothing when the file is missing or holds no accounts, and OnLoadTree
        ' then leaves the tree empty.
        OnLoadDataFile = Nothing

        If Not File.Exists(sFile) Then Exit Function

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("AcctNo")
        dt.Columns.Add("AcctName")
        dt.Columns.Add("DBName")

        Dim dr As DataRow
        Dim iCount As Integer
        Dim sSQL As String

        Dim sConn As String = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile, "", "", "", "", "", "", "", "")
        ' The file path is added as a literal third column with its single quotes doubled, so a
        ' path a'b.E01 becomes 'a''b.E01' and every row carries it as DBName.
        sSQL = "SELECT AccountID,AccountName,'" & Replace(sFile, "'", "''") & "' FROM BaseAccountManage ORDER BY 1"

        ' This sets the shared client's connection, which later queries reuse until it is set
        ' again.
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dtTmp As DataTable = mFormInfo.MyP8Client.GetDataTable

        iCount = dtTmp.Rows.Count
        If iCount = 0 Then
            MsgBox("账套信息丢失!", MsgBoxStyle.OkOnly, "")
            Exit Function
        End If

        ' Copies the positional result columns into the named columns used by the tree.
        For i As Integer = 0 To iCount - 1
            dr = dt.NewRow
            dr("AcctNo") = dtTmp.Rows(i)(0)
            dr("AcctName") = dtTmp.Rows(i)(1)
            dr("DBName") = dtTmp.Rows(i)(2)
            dt.Rows.Add(dr)
        Next

        Return dt
    End Function


    '默认时加载账套年份，一年一个集合，账套名称作为集合名称，年份作为集合内容，由用户选择账套及期初、期末年份
    '上面生成账套列表后，自动调用此函数加载所选账套的年度及会计期间信息
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is reset with 0,0 before the query; reading vAcct(2) requires that a node was
        ' selected first.
        MyBase.OnLoadYear(0, 0)

        Dim sAcctName As String = vAcct(2)

        '取数据库服务器名称&节点信息
        m_sConn = DBExpand.xGetConntionString(ConfigData, (m_DataBaseType), sAcctName, "", "", "", "", "", "", "", "")


        '客户名称
        txtCustName.Text = vAcct(1)

        Dim sSQL As String
        '年度信息
        sSQL = "SELECT distinct YEAR(tDate) FROM VOUCHER"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        Dim iCount As Integer = dt.Rows.Count
        If iCount = 0 Then
            MsgBox("年度信息丢失!", MsgBoxStyle.OkOnly, "")
        Else
            ' Only the first row's year is used, converted to an integer with 0 as the default,
            ' and it is passed as both the start and the end year.
            Dim iYear As Integer = clsComm.xFormat(dt.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)

            MyBase.OnLoadYear(iYear, iYear)
        End If

    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_rtn

        MyBase.OnLoadPeriod(Nothing)

        Dim arr_Period As New System.Collections.ArrayList
        '得到起止年份
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12


        For iPeriod As Integer = iBegPeriod To iEndPeriod
            arr_Period.Add(iPeriod)
        Next

        MyBase.OnLoadPeriod(arr_Period)

        Exit Function
err_rtn:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '视图中填入账套信息
    '区分不同的数据文件模式，填充数据
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_rtn
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        ' The collect style chooses the loader; both return Nothing on failure.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            '账套模式
            dt = OnLoadAcctFile(sFile)

        Else
            '数据文件模式
            dt = OnLoadDataFile(sFile)
        End If

        ' A loader that returned Nothing has already shown its message (or found no file), so the
        ' tree stays empty.
        If IsNothing(dt) Then Exit Sub
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Node text is the account name (column 1); the whole row goes into Tag for
            ' OnLoadTreeItem and OnTranProc.
            Dim tn As TreeNode = TVItems.Nodes.Add(dt.Rows(i)(1))
            tn.Tag = dt.Rows(i)
        Next

        TVItems.ExpandAll()

        '默认选择第一个账套
        OnSelectFristAcct(TVItems)

        Exit Sub
err_rtn:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub

    '根据选择的树节点，加载此节点下对应序时信息 SelectedNode.Tag
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Only account rows go on to load connection, year and periods; other tags do nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            txtCustName.Text = e.Text

            Dim sAcctFile As String
            sAcctFile = vAcct(2)

            ' A missing file stops here, before any connection string is built.
            If Not File.Exists(sAcctFile) Then
                MsgBox("无可用数据", MsgBoxStyle.Information, "")
                Exit Sub
            End If

            '取数据库服务器名称&节点信息
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, (mFormInfo.eDataBaseType), sAcctFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                '不连接SqlServer时的处理
                m_sConn = DBExpand.xGetConntionString(ConfigData, (mFormInfo.eDataBaseType), sAcctFile, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' The year and then the periods are reloaded for the newly selected account.
            OnLoadYear(0, 0)


            OnLoadPeriod(Nothing)

        Else
            '此时可是加载科目信息
        End If
    End Sub

    '验证是否可转换  
    '进行转换
    Public Overrides Function OnTranProc() As Boolean
        ' Failed validation leaves the default return value False and starts no progress bar.
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pStep As clsProStep = New clsProStep(Me)

        ' The total step count from clsProStep sets the progress range before any step adds to it.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Dim i As Integer

        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' Each checked account gets a connection string built from its file path alone,
                ' with no server or credentials.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vAcct(2), "", "", "", "", "", "", "", "")

                OnTranBatch()
            End If
        Next

        ' Called once, after every checked account has been processed.
        OnTranBatchOK()

    End Function

    '生成一个账套数据=================================================================================================
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolSuccess As Boolean = False
        ' Refreshes the period settings and paths from shared values so that each account export
        ' uses the current selection.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        bolSuccess = False


        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12; if the
        ' definition file fails, no data step runs.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1L, 0L, "", "") Then Exit Function


        ' Each completed part adds one progress step, matching the count set in OnTranProc.
        pAvi.xAddStep()


        '========================================================================================
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then       '基础信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                '会计期间
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                '辅助项类别
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                '辅助项
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                '科目信息
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                '科目余额
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                '会计凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If


        ' Reached only when every selected step returned True.
        mExportClass.OnExportOK()

        Return True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False

        ' Exports twelve monthly periods for CurYear through the shared client.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function
    '辅助项类别
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False


        ' Reset before the project exports, so the later exports receive 0 as their count.
        iMaxProjectCount = 0

        ' An empty query is passed with count 1.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, (mFormInfo.MyP8Client), sSQL, pAvi, False, 1L, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        Return True

    End Function

    '辅助项 
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False



        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, (mFormInfo.MyP8Client), sSQL, pAvi, False, 1L, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        Return True

    End Function
    '账号  
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False

        sSQL = "SELECT cSubjectCode,"
        '科目名称
        sSQL += "cSubjectName,"
        '科目类别
        sSQL += "cAcctClassID,"
        '余额方向 1、借方 -1、贷方
        sSQL += "iif(cDC='D',1,-1),"

        '数量核算时的计量单位
        sSQL += "0 "    '计量单位
        sSQL += "FROM AccSubject "
        sSQL += "ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function
    '科目余额 ---检查备份
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""


        OnTranGLBal = False

        ' One of two balance sources is chosen: per-period rows from z_yu joined to z_kemu, or a
        ' single query on SubjectBal.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '每月一个文件
            For i As Integer = BegPeriod To EndPeriod
                sSQL = "select y.code as KMDM,"
                sSQL &= i
                ' Sign is iif(k.jd=2,-1,1)*(1-y.jd*2); for example k.jd=2 and y.jd=0 give -1*1 =
                ' -1, while k.jd=2 and y.jd=1 give -1*-1 = 1.
                sSQL += ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.init as QCYE"
                sSQL += ",iif(k.jd=2,-1,1)*(1-y.jd*2)*y.numinit as QCSL"
                sSQL += ",J as JFLJJE"
                sSQL += ",D as DFLJJE"
                sSQL += ",Num_J as JFLJSL"
                sSQL += ",Num_D as DFLJSL"
                sSQL += " FROM z_yu y"
                sSQL += " inner join z_kemu k on y.code = k.code"
                sSQL += " where y.month = " & i & ""
                sSQL += " ORDER BY 1"

                ' The Boolean argument is False for the first period and True for every later one,
                ' and all periods use the same export file type.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1L, "") Then Exit Function
                If pAvi.xStoped Then Exit Function

            Next
            ' The whole monthly loop counts as one progress step.
            pAvi.xAddStep()
        Else
            '科目编码，期间，期初余额，数量期初余额 ，借方累计金额，贷方累计金额，借方累计数量，贷方累计数量
            sSQL = "SELECT a.cSubjectCode,a.mEndBal*IIf(b.cDC='D',1,-1),0 " & _
                "FROM SubjectBal a " & _
                "LEFT JOIN AccSubject b ON a.cSubjectCode=b.cSubjectCode " & _
                "WHERE AccountPeriod=" & BegPeriod & " AND cCyID='RMB' " & _
                "ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If


        Return True
    End Function
    '会计凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        ' The first column is null, and the entry sequence, the quantities and the auxiliary
        ' string are fixed values (0, 0, 0 and '').
        sSQL = "SELECT null,"
        '凭证业务发生日期
        sSQL += "tDate,"
        '会计期间
        sSQL += "AccountPeriod,"
        '凭证类别
        sSQL += "cV_Type,"
        '        凭证号
        sSQL += "iVoucherNo,"

        '会计期间内凭证内分录顺序号
        '        分录顺序号
        sSQL += "0,"

        '科目编码
        sSQL += "cSubjectCode,"
        '摘要
        sSQL += "cDigest,"
        '借方发生金额
        sSQL += "mDebit,"
        '贷方发生金额
        sSQL += "mCredit,"
        '借方数量
        sSQL += "0,"
        '贷方数量
        sSQL += "0,"
        '分录所带辅助项信息，定义格式见备注
        '        辅助项
        sSQL += "'' "
        sSQL += "FROM Voucher "
        ' BETWEEN is inclusive, so periods 1 and 3 select 1, 2 and 3.
        sSQL += "WHERE AccountPeriod BETWEEN " & BegPeriod & " AND " & EndPeriod & " "
        ' Rows are ordered by period, voucher type and voucher number.
        sSQL += "ORDER BY 3,4,5"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function
    ''' <summary>
    ''' Val turns the enum into a number before it is looked up in the user's selected file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        '找到用户在导出选择界面所选择需要导出的业务模块，如果所传入的模块编号在所选择的模块中存在，则返回True,否则返回False
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
