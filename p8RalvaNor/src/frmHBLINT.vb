' Reads bookkeeping data from one local *.gdb InterBase file and exports it through the shared
' export class. Choosing a file builds a one-row account table, and its row becomes a tree node.
' Selecting that node builds the connection string and fills the year and period lists from HSQJ.
' A transfer walks the checked leaf nodes, points the shared client at each account in turn and
' calls OnTranBatch for it. OnMyTranProc then writes the define file and the finance files in a
' fixed order, and the project codes read by the project step set the column lists of the account,
' balance and voucher queries.
Imports CommLib.clsComm
Imports CommLib
Imports System.IO

Partial Public Class frmHBLINT
    Inherits p8Form.frmP8Form

#Region "全局变量"
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = "" '当前文件夹
    Private vAcct As DataRow  '当前帐套信息
    ''' <summary>
    ''' Created anew by OnTranProc for each transfer and shared by every export step, each of which
    ''' checks xStoped and adds one step.
    ''' </summary>
    Private pAvi As CommLib.clsProgress '进度条
    Private lPeriodCount As Integer
    Private lDays As Integer '总记录数

    ''' <summary>
    ''' These three are set from the globals once, when the form is constructed, and OnMyTranProc
    ''' copies the current global values again at the start of every run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Replaced by mFormInfo.eDataBaseType each time OnLoadTree runs.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_InterBase
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Set by OnTranProject to the number of fxbm codes in vItem; the account, balance and voucher
    ''' queries add one column per code, up to this count.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Built per account in OnLoadTreeItem or iniTranPar and assigned to the shared client before
    ''' that account is queried.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Filled by OnTranProject; code reads vItem(0, i), so index 0 of the first dimension is the
    ''' code and the second dimension indexes rows.
    ''' </summary>
    Private vItem As String(,)

#End Region

#Region "初始化公司列表"
    ''' <summary>
    ''' 初始化Form事物
    ''' </summary>
    ''' <param name="vClsForm" >窗体基础数据，
    ''' 默认值为Nothing，你可以传一个定义好的clsFrom过来，决定是否跟随设置框定出你需要的数据
    ''' 仅当传入为Nothing时，新的定义才会起作用</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing, then called again at the end with the filled-in
        ' mFormInfo.
        MyBase.OnP8Start(Nothing)

        ' Limits the form to local files, the finance export and InterBase, with a *.gdb filter in
        ' the file dialog.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_InterBase}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.gdb"
        mFormInfo.DataFileCaption = "宏宝莱数据文件 (*.gdb)" '设置选择文件对话框标题

        MyBase.OnP8Start(mFormInfo) '需要根据实际情况进行设置
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim vArr As New ArrayList

        Return vArr

    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo HError

        Return False

HError:
        Return False
    End Function

#End Region

#Region "初始化帐套列表"


    ''' <summary>
    ''' 获取到服务器的位置
    ''' </summary>
    ''' <param name="sFile">配置文件的位置（）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo HError
        Dim vDt As DataTable = Nothing

        Return vDt
HError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Returns Nothing when the file does not exist, so OnLoadTree adds no nodes.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vDt As DataTable = Nothing

        If File.Exists(sFile) = False Then
            Exit Function

        End If

        '生成账套列表
        Dim vDataTable = New DataTable("AcctData")
        ' One row describes the file: ZtBh is 1, ZtName comes from xGetFileNameWOExt and ZtFile is
        ' the full path. OnLoadTree shows column 1, and OnLoadTreeItem uses column 2 as the
        ' database name.
        With vDataTable
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("ZtFile")
            If File.Exists(sFile) Then
                Dim vNewRow As DataRow

                vNewRow = vDataTable.NewRow
                vNewRow("ZtBh") = 1
                vNewRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
                vNewRow("ZtFile") = sFile

                vDataTable.Rows.Add(vNewRow)
            End If

            vDt = vDataTable
        End With

        Return vDt
    End Function

#End Region

#Region "初始化账套时间"

    ''' <summary>
    ''' 加载帐套的起止年度信息(这个是设置时间控件的)
    ''' </summary>
    ''' <param name="iStartYear">帐套启始年</param>
    ''' <param name="iEndYear">帐套结束年</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim vEndYear As Integer
        Dim vStartYear As Integer

        ' The base is reset with (0, 0) before the query. When no data is found, vStartYear and
        ' vEndYear stay 0 and the same (0, 0) is passed on again below.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo HError
        Dim vSql As String
        Dim vDt As DataTable
        ' Takes the lowest and highest pfn_substr(PERIODBH,1,4) over all HSQJ rows, through the
        ' connection of the selected account.
        vSql = "Select Distinct min(pfn_substr(PERIODBH,1,4)),max(pfn_substr(PERIODBH,1,4)) "
        vSql += " from HSQJ"
        vSql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSql
        vDt = mFormInfo.MyP8Client.GetDataTable
        ' An aggregate query without GROUP BY returns one row even on an empty table, with NULL
        ' values. The DBNull test on the first column is therefore what detects missing data; a
        ' row count of zero alone would not.
        If IsNothing(vDt) = False AndAlso vDt.Rows.Count <> 0 AndAlso Not IsDBNull(vDt.Rows(0)(0)) Then
            vStartYear = vDt.Rows(0)(0)
            vEndYear = vDt.Rows(0)(1)
        Else
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        MyBase.OnLoadYear(vStartYear, vEndYear)
        Exit Function
HError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        '发生日期 (这个是填充时间的)

        On Error GoTo HError

        ' Called with Nothing before the query, so when no rows come back the base never receives
        ' a list.
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        iYear = mFormInfo.iBegYear

        Dim vSql As String
        Dim vDt As DataTable

        Dim vArr As New ArrayList

        ' Reads distinct pfn_NVN(pfn_substr(PERIODBH,6,7)) values for rows whose year part equals
        ' mFormInfo.iBegYear. The year is concatenated as a bare number, not a quoted string.
        vSql = "Select Distinct  pfn_NVN(pfn_substr(PERIODBH,6,7))"
        vSql += " from HSQJ "
        vSql += " where pfn_substr(PERIODBH,1,4)=" & iYear
        vSql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSql
        vDt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vDt) = False AndAlso vDt.Rows.Count <> 0 Then
            Dim vDr As DataRow

            For Each vDr In vDt.Rows
                vArr.Add(vDr(0))
            Next
            MyBase.OnLoadPeriod(vArr)
        Else
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")

        End If
        Exit Function
HError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
#End Region

#Region " 加载公司列表  OnLoadTree  这个函数中调用  OnLoadTreeItem() "

    ''' <summary>
    ''' 加载到Tree上
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo HError

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vDt As DataTable = Nothing

        m_sFile = CType(sFile, String)
        ' The eAcct style reads its list through OnLoadAcctFile. Any other style builds the list
        ' from the chosen data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vDt = OnLoadAcctFile(mFormInfo.mAcctFile)

        Else
            vDt = OnLoadDataFile(CType(sFile, String))

        End If
        If vDt IsNot Nothing Then
            Dim i As Integer
            Dim vNode As TreeNode
            ' Adds one node per row, with column 1 as the text. The DataRow goes in Tag, which
            ' OnLoadTreeItem and GetNode test for.
            For i = 0 To vDt.Rows.Count - 1
                vNode = TVItems.Nodes.Add(vDt.Rows(i)(1))
                vNode.Tag = vDt.Rows(i)
            Next

            TVItems.ExpandAll()
            OnSelectFristAcct(TVItems)   '加载第一个帐套
        End If


        Exit Sub
HError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Acts only on nodes tagged with a DataRow; other nodes are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            ' The server argument is mFormInfo.AcctServer when bolConWithServer is set, otherwise
            ' the text of txtIP. All remaining arguments are empty.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", "", "", "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, "", "", "", "", "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The connection string is set first because both OnLoadYear and OnLoadPeriod query
            ' through m_sConn.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
#End Region

    ''' <summary>
    ''' e is an Object, so e.Nodes is bound late, letting the same routine take the TreeView and
    ''' each TreeNode. A checked leaf tagged with a DataRow runs one batch through iniTranPar. Any
    ''' other node is searched recursively, so a checked node that has children exports nothing by
    ''' itself.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)

            End If
        Next
    End Function
    ''' <summary>
    ''' The company name is the trimmed text after the first "|", so "01 | Name" gives "Name";
    ''' without a "|" the whole text is used. It then builds the connection as OnLoadTreeItem does
    ''' and runs OnTranBatch once for this account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", "", "", "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, "", "", "", "", "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

#Region "转换"
    ''' <summary>
    ''' Returns before any progress is created when OnCheckInput fails. Otherwise it sets the step
    ''' count from clsProStep, runs one batch per checked account and calls OnTranBatchOK after all
    ''' of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRet As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        '确定导出路径
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        bolRet = False

        ' The count argument is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12. A failure
        ' here returns before any data file is written.
        pAvi.xSetTipText("正在创建主文件...")
        '确定导出内容 ,创建文件
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        ' Each step runs only when CheckExportFile selects it, and any failure or stop returns
        ' False without calling OnExportOK. The order matters: OnTranProjectType resets
        ' iMaxProjectCount, and OnTranProject sets vItem and the count that the account, balance
        ' and voucher steps loop over. If the project step is not selected, those steps use
        ' whatever count is left from earlier.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '1、导出会计期间文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            'GL_Project(项目类别档案)
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '生成GL_Proj文件(项目档案)
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '生成GL_Account文件(会计科目档案)
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            '生成GL_Balance文件(期初余额金额数量)
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function


            '生成 会计凭证文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        bolRet = True
        Return bolRet
    End Function
#Region "导出会计期间文件(GL_Period)"
    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        OnTranPeriod = False
        strSql = ""

        ' The period file is requested with an empty SQL string.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
#End Region
#Region "导出项目类别档案（GL_Project）	"
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        ' Reset here, so the later steps add no project columns unless OnTranProject runs
        ' afterwards.
        iMaxProjectCount = 0
        strSql = "select fxbm,fxmc from fxm"
        strSql += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
#End Region
#Region "导出项目档案	"
    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""

        OnTranProject = False


        '再导出项目档案
        strSql = "select fxbm from fxm"
        strSql += " order by 1"
        mFormInfo.MyP8Client.CommandText = strSql
        vItem = CommLib.DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")

        ' A Nothing result gives 0. Three codes give a UBound of 2 on the second dimension, which
        ' makes the count 3.
        iMaxProjectCount = If(IsNothing(vItem), 0, UBound(vItem, 2) + 1)

        strSql = ""
        Dim i As Integer
        ' Joins one SELECT per code into a UNION ALL, and the code itself names the table. For
        ' codes A and B this gives Select 'A',BM,MC,1,1,1 from A where BM<> '' Union All Select
        ' 'B',... from B, then a single order by 1.
        For i = 0 To iMaxProjectCount - 1
            If strSql <> "" Then strSql += " Union All"
            strSql += " Select '" & vItem(0, i) & "',BM,MC,1,1,1 from  " & xFormat(vItem(0, i), iDataFormat.iString, Nothing, 0)
            strSql += " where BM<> ''"

        Next
        strSql += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

#End Region

#Region "导出会计科目档案(GL_Account)"
    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False

        strSql = "SELECT a.BM"
        strSql += ",a.MC"
        strSql += ",pfn_substr(a.BM,1,1) "
        strSql += ",a.TAG"
        strSql += ",a.ZBGS"
        ' Adds one column per code. It holds the code when some fxyedef row for the same account
        ' has a selectitem containing that code, otherwise ''. For example, code A found in a
        ' selectitem yields 'A'.
        For i As Integer = 0 To iMaxProjectCount - 1
            strSql += ",Case when  (select max(b.bm) from fxyedef b where a.bm=b.bm and b.selectitem like '%" & xFormat(vItem(0, i), iDataFormat.iString, Nothing, 0) & "%') is null"
            strSql += " then  '' else '" & xFormat(vItem(0, i), iDataFormat.iString, Nothing, 0) & "' end "
        Next
        strSql += " FROM CWBM a"
        strSql += " Where a.BM<>''"
        strSql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True

    End Function
#End Region

#Region "导出期初余额(GL_Balance)"

    Private Function OnTranGLBal() As Boolean

        Dim strSql As String = ""
        Dim bolFirstRun As Boolean = False
        OnTranGLBal = False

        ' In the OnIsZZGLBal branch, the export is called once per period with a blank SQL string.
        ' The fifth argument is False for BegPeriod and True for every later period.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                strSql = " "
                bolFirstRun = i > BegPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, bolFirstRun, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Reads the FXYE balances with one column per project code. QJ must equal the
            ' four-digit year, a hyphen and the two-digit BegPeriod, so period 3 gives "-03". Only
            ' rows with a nonzero opening amount or quantity are kept, compared against the string
            ' '0'.
            strSql = "SELECT a.BM"
            For i As Integer = 0 To iMaxProjectCount - 1
                strSql += ",a." & vItem(0, i) & ""
            Next
            strSql += ",a.QCJE"
            strSql += ",a.QCSL"
            strSql += " FROM FXYE a  "
            strSql += " Where  a.QJ = '" & CurYear.ToString("0000") & "-" & BegPeriod.ToString("00") & "'"
            strSql += " and (a.QCJE<>'0' or a.QCSL<>'0')"
            strSql += " ORDER BY 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

            ' The YE rows pad one '' per code so that their column count matches the FXYE rows.
            ' This second write into the same balance file passes True as the fifth argument.
            strSql = " SELECT b.BM"
            For i As Integer = 0 To iMaxProjectCount - 1
                strSql += ",''"
            Next
            strSql += ",b.QCJE"
            strSql += ",b.QCSL"
            strSql += " FROM YE b  "
            strSql += " Where  b.QJ = '" & CurYear.ToString("0000") & "-" & BegPeriod.ToString("00") & "'"
            strSql += " and (b.QCJE<>'0' or b.QCSL<>'0')"
            strSql += " ORDER BY 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, True, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

#End Region
#Region "导出会计凭证(Voucher)"

    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False

        ' Columns 1 and 4 are constant empty strings.
        strSql = "SELECT ''"
        strSql += ",m.RQ"
        strSql += ",pfn_GetMonth(m.RQ)"
        strSql += ",''"
        strSql += ",m.PZH"
        strSql += ",m.DZ"
        strSql += ",n.km"
        For i As Integer = 0 To iMaxProjectCount - 1
            strSql += ",n." & vItem(0, i) & ""
        Next

        strSql += ",n.zy"
        ' When jd is 1, amount and quantity go to the first column of each pair; when jd is 0,
        ' they go to the second. The other side is '0'.
        strSql += ",case when n.jd=1 then n.je else '0' end"
        strSql += ",case when n.jd=0 then n.je else '0' end"
        strSql += ",case when n.jd=1 then n.sl else '0' end"
        strSql += ",case when n.jd=0 then n.sl else '0' end"
        strSql += ",m.LRR"
        ' Header and line rows are matched on both the voucher number and qj.
        strSql += " FROM PZ1  m inner join PZ2 n on m.PZH = n.PZH"
        strSql += " and m.qj=n.qj"
        ' The year is compared as a four-digit string, while the period part is converted by
        ' pfn_NVN and kept between BegPeriod and EndPeriod inclusive.
        strSql += " Where  pfn_substr(n.QJ,1,4)  = '" & CurYear.ToString("0000") & "'"
        strSql += " and pfn_NVN(pfn_substr(n.QJ,6,7)) Between " & BegPeriod & " and " & EndPeriod
        strSql += " and (n.je<>'0' or n.sl<>'0')"
        ' Column 4 is a constant, so rows are effectively ordered by column 2 and then by PZH.
        strSql += " order by  2,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()


        OnTranGLVoucher = True
    End Function



#End Region

#End Region

    ''' <summary>
    ''' Val turns the enum into a number, and that number is looked up in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
