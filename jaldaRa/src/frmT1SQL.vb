' Lists the account sets of an installed accounting client's SQL Server and exports inventory data
' files for the sets the user checks, running the export on a background worker. OnP8Search finds
' the install folder in the registry, and OnAutoSearch reads the server name from that folder's
' system.ini. OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore, then the year and
' period lists follow the current account. OnTranProc starts TranPgr, whose WorkProc points the
' shared MyP8Client at each checked set's database and calls OnTranBatch; CompleteProc reports the
' outcome. vAcct, the shared client's ConnectionString and TranPgr are reassigned by several
' methods, so each method sets the connection itself before it queries.
Imports System.Windows.Forms
Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsFile
Imports SysProg.SysProgress
Imports p8Form

Public Class frmT1SQL
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query in this form,
    ''' and its TranPgr is set when an export starts.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Current account row from the AcctData table: index 1 is the display name and index 2 is the
    ''' database name. OnLoadTree, OnLoadTreeItem and WorkProc set it, and OnLoadYear reads it.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created anew by each OnTranProc call; the export steps read Stoped and call AddStep on it.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' These start from the module-level values and are copied again at the start of OnMyTranProc,
    ''' so the queries use the values current at export time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Connection string for the current account's database, rebuilt by OnLoadYear.
    ''' </summary>
    Private m_sConn As String




    ''' <summary>
    ''' The base is called first with Nothing, and then again once mFormInfo limits the form to
    ''' database collection, SQL Server and inventory export.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Inv}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Returns a one-entry list with the display name in sName and the install folder in sPara only
    ''' when the registry Path value names an existing folder; otherwise it returns an empty list.
    ''' On a raised error the function ends with no return value and yields Nothing.
    ''' </summary>
    Public Overloads Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrLine
        Dim vInfo As New Collections.Hashtable
        Dim arrInfo As New ArrayList
        Dim i As Long = 0
        Dim ProgramPath As String = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\用友T1-商贸宝连锁加盟版", "Path", "")
        If Directory.Exists(ProgramPath) And ProgramPath <> "" Then

            vInfo.Add("sName", "用友T1-商贸宝连锁加盟版")
            vInfo.Add("sPara", ProgramPath)
            arrInfo.Add(vInfo)
        End If
        Return arrInfo

ErrLine:
    End Function

    ''' <summary>
    ''' StartPara is an install folder such as the sPara from OnP8Search. Returns True and fills
    ''' cobServer only when the Name key in the Server section of the client's system.ini is
    ''' non-empty; a raised error leaves the False set above.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrLine
        OnAutoSearch = False
        If StartPara <> "" Then

            Dim sServer As String = CommLib.DBExpand.xReadProFile(StartPara & "\客户端程序\system.ini", "Server", "Name")
            If sServer <> "" Then
                Me.cobServer.Text = sServer
                Return True
            End If
        End If
        Return False
ErrLine:
    End Function

    ''' <summary>
    ''' Connects to master with the server and credentials typed on the form and copies each
    ''' Sub_List row into AcctData by position: id, display name, database name. An empty result
    ''' shows a message and returns an empty table. A raised error returns Nothing, and OnLoadTree's
    ''' handler then reports the failure.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrLine
        Dim MyTable As New DataTable
        MyTable.TableName = "AcctData"
        MyTable.Columns.Add("AcctNum")
        MyTable.Columns.Add("AcctName")
        MyTable.Columns.Add("DbName")
        Dim iRow As DataRow
        Dim SID As String

        '打开连接
        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)


        Dim sFilter As String = "select id"
        ' isnull turns each missing part into an empty string, so a set with ZTName 'A' and a NULL
        ' ZTRemark is shown as 'A' and not as NULL.
        sFilter &= ",isnull(ZTName,'')+isnull(ZTRemark,'')"
        sFilter &= ",DBNAME"
        sFilter &= " from Sub_List "
        sFilter &= " order by 1"


        mFormInfo.MyP8Client.CommandText = sFilter
        mFormInfo.MyP8Client.ConnectionString = sConn
        Dim MyResult As DataTable = mFormInfo.MyP8Client.GetDataTable

        If MyResult.Rows.Count > 0 Then
            For i As Integer = 0 To MyResult.Rows.Count - 1
                Dim iAcctRow As DataRow
                iAcctRow = MyTable.NewRow
                iAcctRow("AcctNum") = MyResult.Rows(i)(0)
                iAcctRow("AcctName") = MyResult.Rows(i)(1)
                iAcctRow("DbName") = MyResult.Rows(i)(2)
                MyTable.Rows.Add(iAcctRow)
            Next
        Else
            MsgBox("无帐套信息")
        End If

        Return MyTable
ErrLine:
        Exit Function

    End Function

    ''' <summary>
    ''' Gets its rows from xSQL_FindDB, called with "SystemInfo" and the shared client, and not from
    ''' a query written here. Only the first DataTable in the returned list is read, and its first
    ''' three columns map to AcctNum, AcctName and DbName.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrLine
        Dim MyTable As New DataTable
        MyTable.TableName = "AcctData"
        MyTable.Columns.Add("AcctNum")
        MyTable.Columns.Add("AcctName")
        MyTable.Columns.Add("DbName")
        Dim iRow As DataRow
        Dim SID As String

        '打开连接
        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Dim AL_Result As ArrayList = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SystemInfo")
        If AL_Result.Count > 0 Then
            Dim MyResult As DataTable = AL_Result(0)
            For i As Integer = 0 To MyResult.Rows.Count - 1
                Dim iAcctRow As DataRow
                iAcctRow = MyTable.NewRow
                iAcctRow("AcctNum") = MyResult.Rows(i)(0)
                iAcctRow("AcctName") = MyResult.Rows(i)(1)
                iAcctRow("DbName") = MyResult.Rows(i)(2)
                MyTable.Rows.Add(iAcctRow)
            Next
        Else
            MsgBox("无账套")
        End If

        Return MyTable
ErrLine:
        Exit Function

    End Function

    ''' <summary>
    ''' Ignores the dbname argument and gives the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overloads Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim vDBName As New ArrayList
        vDBName.Add(m_sFile)
        MyBase.OnTranTableProc(vDBName, v)

    End Sub

    ''' <summary>
    ''' Returns at once when OnCheckInput fails. Controls are disabled before the worker starts, and
    ''' CompleteProc enables them again. Both handlers are attached before RunWorkerAsync, so the
    ''' completion event cannot fire before it is handled.
    ''' </summary>
    Public Overloads Overrides Function OnTranProc() As Boolean
        '检查数据完整性
        If Not OnCheckInput() Then Exit Function
        Me.EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        ' Stored on mFormInfo so that code given mFormInfo can reach the same progress object.
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Worker body. For each checked top-level node it takes the node's DataRow, points the client
    ''' at that row's database (index 2), sets sCompanyName from index 1 and runs OnTranBatch. The
    ''' sets are handled one after another, in tree order.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                    sCompanyName = vAcct(1)
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' The first exception ends the loop, so later checked sets are skipped; its message
            ' becomes the Result that CompleteProc shows.
            e.Result = ex.Message
        Finally
            ' Runs on success and on error, so the progress display is always released.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' OnTranBatchOK runs after the worker ends, unless it stored an error, which is shown instead.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Controls are enabled again before the result is checked, so the form is usable on both
        ' the error path and the success path.
        Me.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrLine
        Dim MyTable As DataTable
        ' Any load type other than the two listed leaves MyTable as Nothing; the Rows access below
        ' then raises, and ErrLine shows the error.
        Select Case m_eLoadType
            Case eLoadType.Acct
                MyTable = OnLoadAcct()
            Case eLoadType.AcctMore
                MyTable = OnLoadAcctMore()
            Case Else
                MyTable = Nothing
        End Select


        TVItems.Nodes.Clear()
        Dim TmpNode As TreeNode
        Dim i As Integer
        ' Builds a flat list with one node per account; the node shows AcctName, and its Tag holds
        ' the whole DataRow that WorkProc and OnLoadTreeItem read later.
        For i = 0 To MyTable.Rows.Count - 1
            TmpNode = New TreeNode()
            TmpNode.Text = MyTable.Rows(i)(1)
            TmpNode.Tag = MyTable.Rows(i)
            TVItems.Nodes.Add(TmpNode)
        Next
        ' The first account is checked and made current so that the year list is filled at once
        ' without waiting for a click.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            vAcct = MyTable.Rows(0)
            OnLoadYear(0, 0)
            txtCustName.Text = vAcct(1)
        End If
        TVItems.ExpandAll()
        Exit Sub
ErrLine:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Makes the node's row the current account, clears its child nodes, and then reloads years
    ''' before periods, because OnLoadPeriod takes CurYear from mFormInfo.iBegYear. The base is
    ''' called both before and after the reload.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrLine
        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
ErrLine:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Ignores its arguments. It first clears the year range through the base, and then sets it
    ''' from the earliest and latest billDate year in the current account's MasterBill table.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrLine
        MyBase.OnLoadYear(0, 0)

        Dim sqlRecCount As Integer = 0

        '打开连接
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)

        Dim MaxYear, MinYear As Integer

        ' An aggregate with no GROUP BY yields one row even for an empty table. In that case both
        ' values are NULL, and assigning them to Integer raises, so ErrLine shows the error.
        Dim sFilter As String = "SELECT max(year(billDate)),min(year(billDate))"
        sFilter &= " FROM MasterBill"
        sFilter &= " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sFilter
        Dim myres As DataTable

        myres = mFormInfo.MyP8Client.GetDataTable
        sqlRecCount = myres.Rows.Count

        If sqlRecCount > 0 Then
            MaxYear = myres.Rows(0)(0)
            MinYear = myres.Rows(0)(1)
            ' The base takes the start year first: bills dated from 2019 through 2021 give
            ' OnLoadYear(2019, 2021).
            MyBase.OnLoadYear(MinYear, MaxYear)

        Else
            MsgBox("账套信息丢失")
        End If


        Exit Function
ErrLine:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Ignores its argument and always offers months 1 to 12. The local BegPeriod and EndPeriod
    ''' hide the fields of the same name, so this leaves the class's period fields unchanged.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrLine
        MyBase.OnLoadPeriod(Nothing)
        Dim BegPeriod, EndPeriod As Long
        Dim arrMonth As New ArrayList
        CurYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12

        For iLoop As Integer = BegPeriod To EndPeriod
            arrMonth.Add(iLoop)
        Next
        MyBase.OnLoadPeriod(arrMonth)

        Exit Function
ErrLine:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Refreshes the year, periods, export path and export selection from module-level values,
    ''' writes the main definition file, and then runs each selected inventory step.
    ''' </summary>
    Public Overloads Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrLine
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        TranPgr.SetTipText("正在创建主文件...")
        '创建主文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        '设置步骤+1
        TranPgr.AddStep()

        ' Each step runs only if its file type was selected. The first step that fails or is
        ' stopped skips all later ones and OnExportOK, and the result is False. A raised error
        ' logs and returns False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then

            If CheckExportFile(eExportFileType.iExportICCate) Then If Not OnTranICCate() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICType) Then If Not OnTranICType() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICItem) Then If Not OnTranICItem() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICStock) Then If Not OnTranICStock() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICBussType) Then If Not OnTranICBussType() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICBal) Then If Not OnTranICBal() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportICList) Then If Not OnTranICList() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportIC_Buy) Then If Not OnTranIC_Buy() Then GoTo ExitLine
            If CheckExportFile(eExportFileType.iExportIC_Sale) Then If Not OnTranIC_Sale() Then GoTo ExitLine


        End If
        mExportClass.OnExportOK()

        Return True
ExitLine:
        Exit Function
ErrLine:
        ' The log is written into the export folder together with the error text; the result stays
        ' False.
        xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)

        Exit Function
    End Function

    '转换存货分类信息 
    Private Function OnTranICCate() As Boolean
        OnTranICCate = False
        Dim sFilter As String

        ' Selects only category nodes (s_SonCount > 0) and skips rows whose s_syb is -1. The LEFT
        ' JOIN keeps top-level categories, whose parent code is NULL. The fourth column is the
        ' level, s_Layer + 1. The last column is 1 when no child category exists below the node
        ' and 0 otherwise, so a category holding a subcategory gets 0.
        sFilter = "SELECT distinct a.u_Code, a.u_name,b.u_Code,a.s_Layer+1,(select case when count(*)>0 then 0 else 1 end from product where product.s_SonCount>0 and s_ParentID=a.s_FullID)"
        sFilter &= " from product a"
        sFilter &= " LEFT OUTER JOIN product b ON a.s_ParentID = b.s_FullID"
        sFilter &= " where (b.s_syb<>-1 or b.s_syb is null) and a.s_SonCount>0 and a.s_syb<>-1"
        ' Sorting by level and then by code puts every parent category before its children.
        sFilter &= " order by 4,1"

        ' Each step follows the same pattern: it returns False when the export call fails or the
        ' user has pressed stop, and otherwise it advances the progress step and returns True.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, sFilter, TranPgr, False) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转换存货类型信息 
    Private Function OnTranICType() As Boolean
        OnTranICType = False
        ' This step runs no query; it hands only the file type to xExportZeroFile.
        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    '转档存货资料
    Private Function OnTranICItem() As Boolean
        OnTranICItem = False

        Dim sFilter As String = "SELECT distinct a.u_Code, a.u_Name,"
        sFilter &= " b.u_Code, '' AS Expr1, isnull(a.ProdSpec,'') + isnull(a.ProdType,'') as ProdType,"
        ' The query text maps DeductType 0 to 2, 1 to 4, 2 to 5, and any other value, NULL
        ' included, to 6.
        sFilter &= " '', 0,0,0,CASE WHEN a.DeductType = 0 THEN 2 "
        sFilter &= " WHEN a.DeductType = 1 THEN 4 WHEN a.DeductType= 2 THEN 5 ELSE 6 END"
        sFilter &= " FROM product a"
        sFilter &= " LEFT OUTER JOIN product b ON a.s_ParentID = b.s_FullID"
        ' The query keeps only active leaf products with a non-empty code whose own s_syb and
        ' parent's s_syb are both 1.
        sFilter &= " where a.prodstop=0 and a.s_syb=1 and b.s_syb=1 and a.s_SonCount=0 and a.u_Code<>''"
        sFilter &= " Order by a.u_Code"

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICItem, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转档仓库资料
    Private Function OnTranICStock() As Boolean
        OnTranICStock = False

        Dim sFilter As String = "SELECT distinct u_Code, u_name"
        sFilter &= " from StorHouse "
        ' The query keeps only leaf warehouses with s_syb = 1.
        sFilter &= " WHERE  s_syb=1 and s_SonCount=0 order by 1"


        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICStock, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转档业务类型
    Private Function OnTranICBussType() As Boolean
        OnTranICBussType = False

        ' The query shifts InOutType down by one, so 1 becomes 0 and 2 becomes 1; bill types with
        ' a NULL InOutType are left out.
        Dim sFilter As String = "SELECT distinct BillType, billname,InOutType-1"
        sFilter &= " from BillType "
        sFilter &= " WHERE  s_SonCount=0 and InOutType is not null order by 1"

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICBussType, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转存库存结余表
    Private Function OnTranICBal() As Boolean
        OnTranICBal = False

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICBal, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转档销售单、进货单、其他业务单
    Private Function OnTranICList() As Boolean
        OnTranICList = False

        ' The query joins purchase, sale and other bill lines to their bill header, customer unit,
        ' product and employee with UNION ALL. Its three SELECTs list the same columns in the same
        ' order, which UNION ALL needs.
        Dim sFilter As String = "SELECT NULL AS Expr1, MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate," & vbCrLf
        sFilter &= " MasterBill.SIn_ID, MasterBill.SOut_ID, Units.u_Name, product.u_Code," & vbCrLf
        sFilter &= " ListBuy.DisPrice,ListBuy.Prod_Number, ListBuy.DisMoney, ListBuy.Prod_Price," & vbCrLf
        sFilter &= " ListBuy.Prod_Money, MasterBill.Remark, Employee.u_Name AS Expr2" & vbCrLf
        sFilter &= " FROM ListBuy INNER JOIN" & vbCrLf
        sFilter &= " MasterBill ON MasterBill.AutoID = ListBuy.Bill_ID INNER JOIN" & vbCrLf
        sFilter &= " Units ON MasterBill.Unit_ID = Units.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Product ON ListBuy.Prod_ID = Product.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Employee ON MasterBill.Emp_ID = Employee.s_ID" & vbCrLf
        sFilter &= " Union All" & vbCrLf
        sFilter &= " SELECT NULL AS Expr1, MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate," & vbCrLf
        sFilter &= " MasterBill.SIn_ID, MasterBill.SOut_ID, Units.u_Name, product.u_Code," & vbCrLf
        sFilter &= " ListSale.DisPrice,ListSale.Prod_Number,  ListSale.DisMoney, ListSale.Prod_Price," & vbCrLf
        sFilter &= " ListSale.Prod_Money, MasterBill.Remark, Employee.u_Name AS Expr2" & vbCrLf
        sFilter &= " FROM ListSale INNER JOIN" & vbCrLf
        sFilter &= " MasterBill ON MasterBill.AutoID = ListSale.Bill_ID INNER JOIN" & vbCrLf
        sFilter &= " Units ON MasterBill.Unit_ID = Units.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Product ON ListSale.Prod_ID = Product.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Employee ON MasterBill.Emp_ID = Employee.s_ID" & vbCrLf
        sFilter &= " Union All"
        sFilter &= " SELECT NULL AS Expr1, MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate," & vbCrLf
        sFilter &= " MasterBill.SIn_ID, MasterBill.SOut_ID, Units.u_Name, product.u_Code," & vbCrLf
        sFilter &= " ListOther.DisPrice,ListOther.Prod_Number, ListOther.DisMoney, ListOther.Prod_Price," & vbCrLf
        sFilter &= " ListOther.Prod_Money, MasterBill.Remark, Employee.u_Name AS Expr2" & vbCrLf
        sFilter &= " FROM ListOther INNER JOIN" & vbCrLf
        sFilter &= " MasterBill ON MasterBill.AutoID = ListOther.Bill_ID INNER JOIN" & vbCrLf
        sFilter &= " Units ON MasterBill.Unit_ID = Units.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Product ON ListOther.Prod_ID = Product.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Employee ON MasterBill.Emp_ID = Employee.s_ID" & vbCrLf

        ' Date bounds are built as text from the year and periods; CurYear 2021 with periods 3 to
        ' 5 gives between '2021-03-01' And '2021-05-31'.
        sFilter &= " where MasterBill.BillDate between '" & CurYear.ToString("0000") & "-" & BegPeriod.ToString("00") & "-01'" & vbCrLf
        sFilter &= " And '" & CurYear.ToString("0000") & "-" & EndPeriod.ToString("00") & "-31'" & vbCrLf
        sFilter &= " ORDER BY MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate" & vbCrLf


        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICList, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function



    '转换期初采购 
    Private Function OnTranIC_Buy() As Boolean
        OnTranIC_Buy = False

        ' The query text has fixed '' , 0 and 1 columns that only fill positions in the output
        ' layout; the rest come from purchase lines and their bill header.
        Dim sFilter As String = "SELECT NULL AS Expr1, MasterBill.BillDate, MasterBill.BillType, MasterBill.BillSN, " & vbCrLf

        sFilter &= " MasterBill.InvoiceTypeNO, Units.u_Name,'',0, product.u_Code," & vbCrLf
        sFilter &= " ListBuy.Prod_Number, '',ListBuy.DisPrice, ListBuy.DisMoney, 1," & vbCrLf
        sFilter &= " ListBuy.tax, ListBuy.taxmoney0,MasterBill.Remark, '',Employee.u_Name AS Expr2" & vbCrLf
        sFilter &= " FROM ListBuy INNER JOIN" & vbCrLf
        sFilter &= " MasterBill ON MasterBill.AutoID = ListBuy.Bill_ID INNER JOIN" & vbCrLf
        sFilter &= " Units ON MasterBill.Unit_ID = Units.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Product ON ListBuy.Prod_ID = Product.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Employee ON MasterBill.Emp_ID = Employee.s_ID" & vbCrLf

        sFilter &= " where MasterBill.BillDate between '" & CurYear.ToString("0000") & "-" & BegPeriod.ToString("00") & "-01'" & vbCrLf
        sFilter &= " And '" & CurYear.ToString("0000") & "-" & EndPeriod.ToString("00") & "-31'" & vbCrLf
        sFilter &= " ORDER BY MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate" & vbCrLf

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportIC_Buy, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True
    End Function

    '转换期初销售 
    Private Function OnTranIC_Sale() As Boolean
        OnTranIC_Sale = False

        ' The query is the same as in OnTranIC_Buy, but it reads sale lines from ListSale.
        Dim sFilter As String = "SELECT NULL AS Expr1, MasterBill.BillDate, MasterBill.BillType, MasterBill.BillSN, " & vbCrLf

        sFilter &= " MasterBill.InvoiceTypeNO, Units.u_Name,'',0, product.u_Code," & vbCrLf
        sFilter &= " ListSale.Prod_Number, '',ListSale.DisPrice, ListSale.DisMoney, 1," & vbCrLf
        sFilter &= " ListSale.tax, ListSale.taxmoney0,MasterBill.Remark, '',Employee.u_Name AS Expr2" & vbCrLf
        sFilter &= " FROM ListSale INNER JOIN" & vbCrLf
        sFilter &= " MasterBill ON MasterBill.AutoID = ListSale.Bill_ID INNER JOIN" & vbCrLf
        sFilter &= " Units ON MasterBill.Unit_ID = Units.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Product ON ListSale.Prod_ID = Product.s_ID INNER JOIN" & vbCrLf
        sFilter &= " Employee ON MasterBill.Emp_ID = Employee.s_ID" & vbCrLf

        sFilter &= " where MasterBill.BillDate between '" & CurYear.ToString("0000") & "-" & BegPeriod.ToString("00") & "-01'" & vbCrLf
        sFilter &= " And '" & CurYear.ToString("0000") & "-" & EndPeriod.ToString("00") & "-31'" & vbCrLf
        sFilter &= " ORDER BY MasterBill.BillType, MasterBill.BillSN, MasterBill.BillDate" & vbCrLf

        If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportIC_Sale, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Returns True when the numeric value of the file type is in the list of selected export file
    ''' types; OnMyTranProc skips each step for which this is False.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
