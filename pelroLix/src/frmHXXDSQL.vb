' Exports the financial ledger of SQL Server account-set databases into export files through the
' shared exporter mExportClass. OnLoadTree connects to the server's master database and fills the
' tree from xSQL_FindDB, which is given the table name Cwzz_VoucherMain. Selecting a node runs
' OnLoadYear and then OnLoadPeriod for that database. OnTranProc loops over the checked top-level
' nodes and starts a batch for each. OnMyTranProc writes the define file and then each chosen file
' type in a fixed order. These steps share vAcct, m_Curdbname, m_DataConn, CurYear, BegPeriod,
' EndPeriod and the progress object pAvi through form fields, so each step depends on what the
' earlier one set.
Imports p8Form.clsP8Form
Imports p8Form.ModPub
Imports p8Form.TreeNodeBase
Imports SysProg.ModPub
Imports CommLib.ExportTran
Imports CommLib.clsExportTran


Public Class frmHXXDSQL
    Inherits p8Form.frmP8Form
#Region "模块变量"
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Account row taken from the selected or checked tree node's Tag; column 0 or 2 supplies the
    ''' database name, depending on the collect style.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; every OnTran* step polls it to stop and advances it
    ''' after a successful file.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    Dim CurYear As Integer
    Dim BegPeriod As Integer, EndPeriod As Integer
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As System.Collections.ArrayList
    ''' <summary>
    ''' iMaxProjectCount is reset to 0 for each batch and passed to some export calls as their count
    ''' argument.
    ''' </summary>
    Dim iMaxProjectCount As Integer, iItemCount As Integer
    Dim vItem As DataTable, sItemValue As String
    Dim m_sConn As String            ' svr 数据库连接字符串.
    Dim m_DataConn As String          '帐套信息的的数据库联接字符.
    Dim BegDate As String, EndDate As String
    Dim m_Curdbname As String
#End Region
    ''' <summary>
    ''' Seeds the year, period range and export-info list from the module-level globals;
    ''' OnMyTranProc reloads the same globals before each batch.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        iExportInfo = mArrExportInfo    '导出信息

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' The base start runs twice: first with Nothing, then with the configured form info. That info
    ''' limits this form to database collection, the finance export and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase '按凭证
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function
    ''' <summary>
    ''' Always returns False; the error label only leaves the function.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:

    End Function

    ''' <summary>
    ''' Ignores the incoming database list and passes the base a one-item list that holds m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim ip As New System.Collections.ArrayList
        ip.Add(m_sFile)
        MyBase.OnTranTableProc(ip, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any progress or export work if the base input check fails.
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim stepp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(stepp.OnGetSetp, 0)
        Dim i As Integer
        ' Walks only the root nodes; child nodes under a checked root are not visited here.
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ePeriod Then
                    m_Curdbname = vAcct(0)
                Else
                    m_Curdbname = vAcct(2)
                End If
                ' Online mode connects through the server chosen in the combo box; offline mode
                ' builds the connection from IP, instance and port.
                If bolConWithServer Then '是否联机
                    m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                ' Node text such as "001|Head Office" gives the company name "Head Office"; with
                ' more pipes only the second segment is kept.
                If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes(i).Text)
                End If
                OnTranBatch()
            End If
        Next i
        ' Called once after every checked node has run its batch.
        OnTranBatchOK()
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim sRemark As String = "" '配置方案的说明
        ' Connects to master so that databases can be listed before any account set is chosen.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim vDataBase As New Object
        vDataBase = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "Cwzz_VoucherMain", 0)
        '获取账套信息
        MyBase.OnLoadTree(vDataBase)
        ' After the tree is filled, the first account set is selected.
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        ' A node's Tag holds its account row; the year and period loaders read it through the
        ' vAcct field.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Child nodes are cleared so that reloading the years and periods does not add duplicates.
        e.Nodes.Clear()
        ' Must run before OnLoadPeriod: it sets m_DataConn and BegPeriod, and OnLoadPeriod reads
        ' both.
        Call OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim iMaxYear As Integer
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ePeriod Then
            m_Curdbname = vAcct(0)
        Else
            m_Curdbname = vAcct(2)
        End If
        If bolConWithServer Then '是否联机
            m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' Returns one row: the earliest year, the latest year, the first period of the earliest
        ' year and the last period of the latest year.
        Dim vSQL As String = "Select  MIN(kjyear)"
        vSQL += ",(select max(kjyear) from Gy_Kjrlb)"
        vSQL += ",(select min(period) from Gy_Kjrlb where kjyear=(select MIN(kjyear) from Gy_Kjrlb ))"
        vSQL += ",(select max(period) from Gy_Kjrlb where kjyear=(select max(kjyear) from Gy_Kjrlb ))"
        vSQL += " from Gy_Kjrlb"
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = vSQL
        Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable()
        ' An empty result exits with the return value still False, so m_DataConn stays switched
        ' but the year range is not loaded.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim iBegYear As Integer = CommLib.clsComm.xFormat(vData.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        iMaxYear = CommLib.clsComm.xFormat(vData.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        ' BegPeriod becomes the first calendar period of the earliest year. For example, a book
        ' that opens in period 4 gives BegPeriod = 4.
        BegPeriod = CommLib.clsComm.xFormat(vData.Rows(0)(2), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iBegYear, iMaxYear)
        OnLoadYear = True
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '装载期间信息
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim vPeriod As New ArrayList
        ' The period list follows the start year that the base holds in mFormInfo.iBegYear, not
        ' the year range read here.
        CurYear = mFormInfo.iBegYear
        Dim iBegYear As Integer, iMaxYear As Integer
        Dim vSQL As String = "Select  MIN(kjyear)"
        vSQL += ",max(kjyear)"
        vSQL += " from Gy_Kjrlb"
        Dim vData As Object
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vData = mFormInfo.MyP8Client.GetDataTable()
        ' If no row comes back, both bounds stay 0. Any real CurYear then fails the range test
        ' below and also shows the second message.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = CommLib.clsComm.xFormat(vData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iMaxYear = CommLib.clsComm.xFormat(vData.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        ' Only warns; the period list is still built for an out-of-range year.
        If CurYear < iBegYear Or CurYear > iMaxYear Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        End If
        Dim iPeriod As Integer
        ' Only the earliest year starts at BegPeriod. With BegPeriod = 4 that year offers periods
        ' 4 to 12, which is nine periods, while every other year offers 1 to 12.
        If CurYear = iBegYear Then
            For iPeriod = BegPeriod To 12
                vPeriod.Add(iPeriod)
            Next
        Else
            For iPeriod = 1 To 12
                vPeriod.Add(iPeriod)
            Next
        End If

        MyBase.OnLoadPeriod(vPeriod)
        OnLoadPeriod = True
        Exit Function
L0:

        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    Private Function OnTranPeriod() As Boolean
        '获取年度期间
        Dim vSQL As String = ""
        OnTranPeriod = False
        vSQL = "select Period,"
        vSQL += "BeginDate,"
        vSQL += "EndDate "
        vSQL += "from Gy_kjrlb "
        ' KjYear is compared with a quoted string, so CurYear is sent as text, for example '2020'.
        ' Rows come out sorted by period.
        vSQL += "where KjYear='" & CurYear
        vSQL += "' Order by 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, vSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim vSQL As String = ""
        OnTranProjectType = False
        ' The exporter receives an empty query string for this file type.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim vSQL As String = ""
        OnTranProject = False
        ' As with project types, the exporter receives an empty query string.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim vSQL As String = ""
        OnTranAccount = False
        vSQL = "SELECT AccCode as kmdm ,"
        vSQL += "AccName as kmmc, "
        ' If AccClassCode is an integer column, SQL Server integer division drops the last digit,
        ' so class code 23 is exported as 2.
        vSQL += "AccClassCode/10 as kmxz, "
        ' Debit-balance accounts get direction 1; every other value, including NULL, gets -1.
        vSQL += "case when BalanceOri='DR' then 1 else -1 end as jdfx ,"
        vSQL += "0 "
        vSQL += "FROM Cwzz_AccCode "
        vSQL += "ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    '8.年初余额表 GyZd_LjFs.txt
    Private Function OnTranGLBal() As Boolean
        Dim vSQL As String = ""
        OnTranGLBal = False
        ' One branch exports a row for each account and period across BegPeriod to EndPeriod, with
        ' the debit and credit amounts. The other exports only the opening balance at BegPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            vSQL = "select  A.AccCode"
            vSQL += " ,A.Period"
            ' Opening balances are signed by balance side: a credit account with MoneyStart 500 is
            ' written as -500. Because of the left join, an account missing from Cwzz_AccCode has
            ' a NULL BalanceOri and is also negated.
            vSQL += " ,case when B.BalanceOri='DR' then A.MoneyStart else 0-A.MoneyStart end"
            vSQL += " ,0 "
            vSQL += " ,A.MoneyDR"
            vSQL += " ,A.MoneyCR"
            vSQL += " ,0"
            vSQL += " ,0"
            vSQL += " from Cwzz_AccSum A"
            vSQL += " left join Cwzz_AccCode B"
            vSQL += " on A.AccCode=B.AccCode"
            vSQL += " where A.KjYear=" & CurYear
            vSQL += " and A.Period between " & BegPeriod & " and " & EndPeriod
            vSQL += " order by 1,2"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, False, 1, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            vSQL = "select A.AccCode as kmdm ,"
            vSQL += " case when B.BalanceOri='DR' then A.MoneyStart else 0-A.MoneyStart end as ncye,"
            vSQL += " 0 "
            vSQL += " from Cwzz_AccSum A"
            vSQL += " left join Cwzz_AccCode B"
            vSQL += " on A.AccCode=B.AccCode"
            vSQL += " where A.KjYear=" & CurYear
            vSQL += " and A.Period =" & BegPeriod
            vSQL += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    '7.会计期凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim vSQL As String = ""
        OnTranGLVoucher = False
        vSQL = "select null 标志号,"
        vSQL += "A.VoucherDate ,"
        vSQL += "Period ,"
        vSQL += "A.VouchClassName ,"
        vSQL += "A.VouchClassCodeVoucherCode ,"
        vSQL += "'',"
        vSQL += "A.AccCode ,"
        vSQL += "A.digest "
        vSQL += ",A.MoneyDR,"
        vSQL += "A.MoneyCR ,"
        vSQL += "0,0,0 "
        vSQL += " from Cwzz_V_Voucher A "
        ' Vouchers are filtered by the fiscal year's date range from the period calendar, while the
        ' period filter uses the voucher's Period column.
        vSQL += " where datediff(day,(select min(BeginDate) from Gy_Kjrlb where KjYear='" & CurYear & "'),A.VoucherDate)>=0"
        vSQL += " and datediff(day,A.VoucherDate,(select max(EndDate) from Gy_Kjrlb where KjYear='" & CurYear & "'))>=0"
        ' The date window comes from the whole fiscal year, so this period test is what limits
        ' rows to the selected range.
        vSQL += " and A.Period between " & BegPeriod & " and " & EndPeriod
        ' Sorts by the third, fourth and fifth selected columns: period, voucher class name and
        ' the voucher code column.
        vSQL += "order by 3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        OnMyTranProc = False
        ' Every batch reloads year, period range, path and export info from the globals, so values
        ' left by an earlier node do not carry over.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0 '最大的科目，部门，人员数
        ' Counts the periods inclusively; for example, periods 3 to 5 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1 '计算有多少期 

        ' The connection is rebuilt from vAcct for the node set by OnTranProc, and all later
        ' queries reuse mFormInfo.MyP8Client with it.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ePeriod Then
            m_Curdbname = vAcct(0)
        Else
            m_Curdbname = vAcct(2)
        End If
        If bolConWithServer Then '是否联机
            m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_DataConn


        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first and gets the year, period range and period count. If it
        ' fails, nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        ' A failed or stopped file type ends the export before the later ones are attempted.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each file type is exported only if it is in the selected file-type list. The order
            ' is fixed: periods, project types, projects, accounts, balances, then vouchers.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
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
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        '上面代码导出了基础，数据。
        Call mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
L0:
        ' Runtime errors are written to the log in the export path and the function returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Membership test against the shared list of file types the user selected; the enum is passed
    ''' through Val before the lookup.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns the first CompanyName in Gy_company from the current account database, or an empty
    ''' string when the table has no rows.
    ''' </summary>
    Private Function SD_Option() As String
        Dim vSQL As String = ""
        Dim vData As DataTable
        vSQL = "select CompanyName  from Gy_company"
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        vData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            Return ""
        End If
        SD_Option = vData.Rows(0)(0)
    End Function

End Class
