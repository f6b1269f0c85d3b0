''' <summary>
''' Imports an accounting ledger held in a single Access .mde file and exports its periods, project
''' types, projects, accounts, account balances and vouchers through the shared export class.
''' Loading a file puts one row into the tree. Selecting that node builds the connection string,
''' reads the available years and months from 凭证表 and fills the customer name from 用户表. On transfer,
''' OnTranProc creates the progress window and walks the tree for checked leaf rows; for each one it
''' rebuilds the connection and calls OnTranBatch. OnMyTranProc runs the export steps in a fixed
''' order, sharing the connection string, progress object, period range and project count held in
''' fields, so the progress object must exist before any step runs.
''' </summary>
Public Class frmZW300Acc

    ''' <summary>
    ''' Form settings shared with the base form; its MyP8Client runs every query here, and its
    ''' connection string is replaced whenever m_sConn is rebuilt.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the ledger being loaded or transferred; column 2 holds the .mde path and column 5 the
    ''' "001|name" display text.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Progress window created in OnTranProc; every export step checks its stop flag and advances
    ''' it, so it must be set before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' Copied from the shared year and period values when the form is built, and copied again at
    ''' the start of OnMyTranProc so the export uses the values current at transfer time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Starts as Access and is overwritten from mFormInfo in OnLoadTree before OnLoadDataFile
    ''' stores it in the row.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access

    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as a count argument to the later project,
    ''' account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Built in OnLoadTreeItem or iniTranPar; OnLoadPeriod and GJP_Option reapply it before
    ''' querying.
    ''' </summary>
    Private m_sConn As String

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start-up runs once with Nothing and again after mFormInfo is filled with the
        ' local-file, Access and *.mde settings.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mde"
        mFormInfo.DataFileCaption = "数据文件(*.mde)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Overrides Function OnP8Search() As ArrayList
        Dim hDrives As Hashtable = New Hashtable
        OnP8Search = New ArrayList
    End Function

    Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err

        Dim iPos As Integer
        Dim lstDrive As System.IO.DriveInfo
        Dim sTmpFile As String = ""
        Dim sDriveInfo As String = ""

        Dim FileFound As Boolean = False

        Exit Function
Err:
    End Function

    ''' <summary>
    ''' Describes the file as ledger "001": ZtName is the file name without extension, Database the
    ''' full path, DispName both joined by "|", e.g. D:\x\abc.mde gives "001|abc". Returns Nothing
    ''' when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        Dim acctTable As DataTable = Nothing
        If Not System.IO.File.Exists(sFile) Then Exit Function
        acctTable = New DataTable
        acctTable.TableName = "AcctData"

        acctTable.Columns.Add("ZtBh")
        acctTable.Columns.Add("ZtName")
        acctTable.Columns.Add("Database")
        acctTable.Columns.Add("ServerName")
        acctTable.Columns.Add("DBType")
        acctTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        acctTable.Columns.Add("DispName")

        If System.IO.File.Exists(sFile) Then
            Dim NewRow As DataRow
            NewRow = acctTable.NewRow
            NewRow("ZtBh") = "001"
            NewRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            NewRow("Database") = sFile
            NewRow("ServerName") = cobServer.Text
            NewRow("DBType") = m_DataBaseType
            NewRow("DispName") = "001" & "|" & CommLib.clsComm.xGetFileNameWOExt(sFile)

            acctTable.Rows.Add(NewRow)
        End If

        Return acctTable
    End Function

    Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err

        Dim mData As DataTable
        ' Distinct voucher years in ascending order; the first row becomes the start year and the
        ' last the end year, so rows for three years give the first as start and the third as end.
        Dim sSQl As String = ("select distinct year(日期) from 凭证表 order by 1")

        mFormInfo.MyP8Client.CommandText = sSQl
        mData = mFormInfo.MyP8Client.GetDataTable()

        ' With no vouchers no year can be derived, so the message is shown and the method returns
        ' before the base receives a range.
        If IsNothing(mData) OrElse mData.Rows.Count <= 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
            Return Nothing
        End If
        iStartYear = CInt(mData.Rows(0).Item(0)) '开始年度
        iEndYear = CInt(mData.Rows(mData.Rows.Count - 1).Item(0)) '结束年度

        Call MyBase.OnLoadYear(iStartYear, iEndYear)
        ' Every path returns Nothing, which the caller sees as False; errors from the query or the
        ' CInt conversions go to the handler, which only shows the message.
        Return Nothing
Err:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Return Nothing
    End Function

    Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim lAllPeriod As New ArrayList
        Dim sSQL As String = ""
        Dim mData As DataTable

        sSQL = ""
        CurYear = mFormInfo.iBegYear

        ' Months are read across every year in 凭证表, not only CurYear, so the list holds each month
        ' used in any year.
        sSQL = "select distinct month(日期)"
        sSQL &= " from 凭证表 "
        sSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mData) OrElse mData.Rows.Count <= 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Else
            For i As Integer = 0 To mData.Rows.Count - 1
                lAllPeriod.Add(mData.Rows(i).Item(0))
            Next
        End If

        ' The base receives an empty list when no months were found.
        Call MyBase.OnLoadPeriod(lAllPeriod)

    End Function

    Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err

        m_DataBaseType = mFormInfo.eDataBaseType '数据库类型

        TVItems.Nodes.Clear()
        Dim t As DataTable = Nothing
        m_sFile = CStr(sFile)
        ' OnLoadDataFile returns Nothing for a missing file; reading t.Rows then raises an error
        ' that the handler below reports.
        t = OnLoadDataFile(CStr(sFile))
        For i As Integer = 0 To t.Rows.Count - 1
            ' Column 5 is DispName, so the node shows "001|name"; the whole DataRow goes into Tag,
            ' which OnLoadTreeItem and GetNode test for.
            Dim nd As TreeNode = CType(TVItems.Nodes.Add(t.Rows(i).Item(5)), TreeNode)
            nd.Tag = t.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Sub

    Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow trigger loading; other nodes are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' Column 2 is the Database path, used as the database name when building the
            ' connection string.
            mDBName = vAcct.Item(2)

            '如果连接到服务器 取配置中的数据库信息 , 而不是 Access路径
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer _
                                                              , "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                ' Without a server connection, the address, instance and port come from the form's
                ' text boxes.
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text _
                                                             , txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            ' Set before OnLoadYear, which queries without assigning a connection string itself.
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Call OnLoadYear(0, 0)

            ' Runs after OnLoadYear; it reapplies m_sConn and reads the months.
            Call OnLoadPeriod(Nothing)

            ' GJP_Option returns the first user name in 用户表 and each call runs the query again;
            ' the node text is used when it returns an empty string.
            If GJP_Option("Name", True) <> "" Then
                txtCustName.Text = GJP_Option("Name", True)
            Else
                txtCustName.Text = e.Text
            End If
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the nodes depth first: a node that is checked, has no children and carries a DataRow
    ''' starts a transfer through iniTranPar, and every other node is searched recursively. Returns
    ''' True only when such a leaf sits directly in e.Nodes, since results from deeper calls are
    ''' discarded. e is late-bound, so both the TreeView and a TreeNode can be passed.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim node As System.Windows.Forms.TreeNode '// 获取树的子节点,循环递归判断选中的叶子节点
        Dim isRowNode As Boolean
        For Each node In e.Nodes
            ''正常后台传送流程
            isRowNode = (node.Checked) AndAlso (node.Nodes.Count = 0 AndAlso (node.Tag.GetType Is GetType(DataRow))) ''选中并没有子节点的分支
            If isRowNode Then ''选中并没有子节点的分支
                GetNode = True
                iniTranPar(node) ''开始备份
            Else : GetNode(node) ''递归
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the given leaf the current ledger: sets vAcct and mDBName, derives sCompanyName,
    ''' rebuilds m_sConn and the client connection, then calls OnTranBatch. The return value is
    ''' never assigned, so it is False.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct.Item(2)

        ' Display text "001|abc" yields "abc"; text without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer _
                                                          , "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text _
                                                         , txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    Overrides Function OnTranProc() As Boolean
        ' Nothing is transferred unless OnCheckInput passes, and the function then returns False.
        If Not OnCheckInput() Then Exit Function

        '创建滚动条窗体
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        ' Hands the same progress window to the form settings so the base form can drive it.
        mFormInfo.TranPgr = pAvi
        Dim clsAccPgrSetp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(clsAccPgrSetp.OnGetSetp(), 0)
        ' Each checked ledger is transferred in turn during the walk; OnTranBatchOK runs once
        ' after all of them.
        GetNode(TVItems)
        '上传完后 调用得出结果
        Call OnTranBatchOK()

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolTag As Boolean = False
        ' Re-reads the year, range, export path and export selection so the steps below work from
        ' the current settings.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolTag = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first with the period count EndPeriod - BegPeriod + 1, e.g.
        ' periods 3 to 5 give 3; if it fails, no data step runs.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
            CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Steps run in this order, and each is skipped when its file type is not selected. The
        ' first step that fails or is stopped leaves without OnExportOK, so OnMyTranProc returns
        ' False.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '子表期间

            ' OnTranProjectType resets iMaxProjectCount to 0 before the later steps pass it on.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目表

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '总帐余额表

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证表, 凭证分录表，科目表，总帐余额表都记录有科目信息
        End If
        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Writes 12 monthly periods for CurYear through the shared client.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' A stop request counts as failure so the caller aborts; the progress step advances only
        ' on success.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' No query text is built for project types and projects; an empty string is passed.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = "", sWhere As String = ""
        OnTranAccount = False
        sSQL = "select 科目代码"
        sSQL &= ",科目名称"
        sSQL &= ",left(科目代码,1)"   '科目类型
        sSQL &= ",1"  '下级科目数
        sSQL &= ",0"  '数量格式
        sSQL &= " from 科目表 "
        ' Accounts with an empty code are left out, and rows are sorted by code.
        sSQL &= " where 科目代码<>''"
        sSQL &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False


        ' When OnIsZZGLBal is True, one balance query runs per period; otherwise a single
        ' opening-balance query for BegPeriod runs.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then       '总帐余额表
            ' The literal predicates "i = 1" and "i <> 1" keep only one half of the UNION for each
            ' i.
            For i As Integer = BegPeriod To EndPeriod
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL &= " FROM ( "
                ' Period 1 half: the opening balance is each account's debit total in 转年表, and the
                ' movements are its debit and credit totals for month 1 in 凭证表.
                sSQL &= " SELECT  B.科目代码 AS KMDM, "
                sSQL &= i & " AS QJ "
                sSQL &= " ,sum(A.借方金额) AS QCYE "
                sSQL &= " ,0 AS QCSL "
                sSQL &= " ,(select sum(借方金额) from 凭证表 where 科目ID=A.科目ID and month(日期) =1 ) AS JFLJJE "
                sSQL &= " ,(select sum(贷方金额) from 凭证表 where 科目ID=A.科目ID and month(日期) =1) AS DFLJJE "
                sSQL &= " ,0 AS JFLJSL ,0 AS DFLJSL  "
                sSQL &= " from 转年表 A "
                sSQL &= " left join 科目表 B"
                sSQL &= " on A.科目ID=B.科目ID "
                sSQL &= " where " & i & " = 1 "
                sSQL &= " group by B.科目代码,A.科目ID "
                sSQL &= " UNION ALL "
                ' Later periods: the opening balance is the 转年表 debit plus debits minus credits
                ' for months 1 to i-1, and the movements are month i's totals. Accounts whose
                ' opening balance is 0 are dropped. E.g. i = 4 with carry 100, debits 50 and
                ' credits 20 in months 1–3 gives 130.
                sSQL &= " SELECT A.科目代码 AS KMDM, "
                sSQL &= i & " AS QJ "
                sSQL &= ",sum(B.借方金额)"
                ' iif turns a null sum into 0, so accounts with no earlier vouchers still get
                ' their 转年表 amount.
                sSQL &= "+(select iif(sum(借方金额) is null,0,sum(借方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & i - 1 & ")"
                sSQL &= "-(select iif(sum(贷方金额) is null,0,sum(贷方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & i - 1 & ") AS QCYE"
                sSQL &= " ,0 AS QCSL "
                sSQL &= " ,(select sum(借方金额) from 凭证表 where 科目ID=A.科目ID and month(日期) = " & i & ") AS JFLJJE "
                sSQL &= " ,(select sum(贷方金额) from 凭证表 where 科目ID=A.科目ID and month(日期) = " & i & ") AS DFLJJE "
                sSQL &= " ,0 AS JFLJSL "
                sSQL &= " ,0 AS DFLJSL "
                sSQL &= "from 科目表 A "
                sSQL &= "left join 转年表 B "
                sSQL &= "on A.科目ID=B.科目ID "
                sSQL &= " where " & i & " <> 1 "
                sSQL &= "group by A.科目代码,A.科目ID "
                sSQL &= "having "
                sSQL &= "sum(B.借方金额)"
                sSQL &= "+(select iif(sum(借方金额) is null,0,sum(借方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & i - 1 & ")"
                sSQL &= "-(select iif(sum(贷方金额) is null,0,sum(贷方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & i - 1 & ")"
                sSQL &= " <> 0 "
                sSQL &= " )V "
                ' Collapses rows to one per account code; MAX(V.QJ) is i because every row carries
                ' the same period.
                sSQL &= " GROUP BY V.KMDM"
                sSQL &= " order by 1,2"
                ' The flag passed is False only for the first period of the range and True for
                ' each later one.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' For BegPeriod 1 this takes the 转年表 debit totals; otherwise it uses the same
            ' opening-balance formula with months 1 to BegPeriod-1. Each amount is followed by a 0
            ' column, and rows are sorted by account code.
            sSQL = "select B.科目代码"
            sSQL &= ",sum(A.借方金额)"
            sSQL &= ",0 "
            sSQL &= " from 转年表 A "
            sSQL &= " left join 科目表 B"
            sSQL &= " on A.科目ID=B.科目ID "
            sSQL &= " where " & BegPeriod & " = 1 "
            sSQL &= " group by B.科目代码 "
            sSQL &= " UNION ALL "
            sSQL &= "select A.科目代码"
            sSQL &= ",sum(B.借方金额)"
            sSQL &= "+(select iif(sum(借方金额) is null,0,sum(借方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & BegPeriod - 1 & ")"
            sSQL &= "-(select iif(sum(贷方金额) is null,0,sum(贷方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & BegPeriod - 1 & ")"
            sSQL &= ",0 "

            sSQL &= "from 科目表 A "
            sSQL &= "left join 转年表 B "
            sSQL &= "on A.科目ID=B.科目ID "
            sSQL &= " where " & BegPeriod & " <> 1 "
            sSQL &= "group by A.科目代码,A.科目ID "
            sSQL &= "having "
            sSQL &= "sum(B.借方金额)"
            sSQL &= "+(select iif(sum(借方金额) is null,0,sum(借方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & BegPeriod - 1 & ")"
            sSQL &= "-(select iif(sum(贷方金额) is null,0,sum(贷方金额)) from 凭证表 where 科目ID=A.科目ID and month(日期) between " & 1 & " and " & BegPeriod - 1 & ")"
            sSQL &= " <> 0 "
            sSQL &= " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        ' Columns: empty, date, month, the literal '记账', voucher number, empty, account code,
        ' summary, debit, credit and three zeros; the account code comes from 科目表 through 科目ID.
        sSQL = "select ''"
        sSQL &= " ,A.日期"
        sSQL &= " ,month(A.日期)"
        sSQL &= ",'记账'"
        sSQL &= ",A.凭证号"
        sSQL &= ",''"
        sSQL &= ",B.科目代码"
        sSQL &= ",A.摘要"
        sSQL &= ",借方金额"
        sSQL &= ",A.贷方金额"
        sSQL &= ",0,0,0"
        sSQL &= " from 凭证表 A "
        sSQL &= " left join 科目表 B"
        sSQL &= " on A.科目ID=B.科目ID"
        ' Only the chosen year's months are exported, even when the file holds several years.
        sSQL &= " where year(日期)=" & CurYear & " and month(日期) between " & BegPeriod & " and " & EndPeriod
        ' Sorted by date, month, the constant column, then voucher number.
        sSQL &= " order by 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the file type is in the shared list of selected types; Val converts the enum
        ' to a number before the lookup.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the first 用户名称 in 用户表, formatted by xFormat, or "" when the table is empty; sKey and
    ''' bIS_CW_Option do not change the query.
    ''' </summary>
    Private Function GJP_Option(ByVal sKey As String, Optional ByVal bIS_CW_Option As Boolean = True) As String
        Dim mData As DataTable

        GJP_Option = ""

        ' Reapplies m_sConn, so it must already be built; OnLoadTreeItem does that before calling
        ' here.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = "select 用户名称 from 用户表"
        mData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mData) OrElse mData.Rows.Count <= 0 Then
            Return ""
        End If
        GJP_Option = CommLib.clsComm.xFormat(mData.Rows(0).Item(0))

    End Function

End Class
