Imports System.Security.Cryptography.X509Certificates
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.FileIOClass
Imports CommLib.ModPub
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports p8Form
Imports SysProg
Imports System.Data.SqlClient

''' <summary>
''' Form that lists, on one database server, every database holding account books as a tree, lets
''' the user pick books, and exports each checked book's periods, dimension types, dimension items,
''' accounts, balances and vouchers through the shared export class.
''' </summary>
Public Class frmK3CloudSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Form settings handed to the base form; its MyP8Client is the shared query client, and many
    ''' methods reassign its ConnectionString, so the last assignment decides which database later
    ''' queries reach.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm
    Private m_sFile As String = "" '源帐套
    ''' <summary>
    ''' Selected row of the AcctData table built by OnLoadAcct, read by position: 0 is the book ID,
    ''' 2 the database name, 6 the period ID.
    ''' </summary>
    Private vAcct As DataRow                    '帐套数据行
    Private pAvi As CommLib.clsProgress     '进度条对像
    Private lPeriodCount As Integer  '期间数
    Private lDays As Integer    '天数
    ''' <summary>
    ''' The year and period fields start from the globals and are refreshed by OnMyTranProc before
    ''' each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of dimension types found by OnTranProjectType; passed to the exporter as the
    ''' dimension column count for accounts, balances and vouchers.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Database name used both in connection strings and as the table prefix in fn_TBName;
    ''' OnLoadTree changes it for each database it loops over.
    ''' </summary>
    Private mDBName As String = ""
    Private m_sConn As String
    Private SvAcct As ArrayList = New ArrayList
    ''' <summary>
    ''' Book ID of the selected book, spliced into the WHERE clauses of the year, balance and
    ''' voucher queries.
    ''' </summary>
    Private m_PK_Corp As String
    Private bVer3 As Boolean
    ''' <summary>
    ''' Dimension type rows filled by OnTranProjectType. Column 0 is the flex field name used to
    ''' build per-dimension columns, so OnTranProjectType must run before OnTranAccount, OnTranGLBal
    ''' and OnTranGLVoucher.
    ''' </summary>
    Private TmpData As DataTable
    ''' <summary>
    ''' The book's period ID (FPERIODID), used as the FID filter on the period table in
    ''' OnTranPeriod.
    ''' </summary>
    Private DataID As Integer

    ''' <summary>
    ''' The base form is first started with Nothing. It is then started again with settings for
    ''' database collection, the finance export only, and SQL Server as the single database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search list is offered; an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Automatic search is not supported: the normal path and the error path both return False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean

        On Error GoTo ErrH

        Return False

ErrH:
        Exit Function

    End Function

    ''' <summary>
    ''' Connects to master with the server and credential controls and asks DBExpand for databases
    ''' that contain T_BD_ACCOUNTBOOK. It returns the first element of that result as a table of
    ''' database names; if none is found, it shows a message and returns the empty table set at the
    ''' start.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        On Error GoTo ErrH
        Dim sSQL As String = ""
        Dim Where As String = ""
        Dim arr2 As ArrayList
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        OnLoadDB = dt
        ' An empty server box becomes " ." (the local server) before the connection string is
        ' built.
        If cobServer.Text = "" Then cobServer.Text = " ."

        arr2 = New ArrayList
        ' bolConWithServer picks the server-name form or the IP/instance/port form; OnLoadAcct,
        ' OnLoadTreeItem and iniTranPar repeat the same choice.
        If (bolConWithServer) Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The shared client now points at master; OnLoadAcct and OnLoadTreeItem later repoint it
        ' at a book database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        arr2 = CommLib.DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "T_BD_ACCOUNTBOOK", 0)
        If arr2.Count = 0 Then CommLib.ModPub.MsgBox("帐套数据库不存在!", vbCritical, "") : Exit Function
        dt = arr2(0)
        Return dt
ErrH:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Reads the books of database mDBName and copies them into an AcctData table. Callers read
    ''' columns by position, so the column order here must stay as is: 0 ZtBh, 2 Database, 5
    ''' DispName, 6 DataID.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrH

        Dim mDBase As DataTable = New DataTable
        Dim sConnect, sSQL As String
        Dim sd As DataTable

        OnLoadAcct = mDBase

        If bolConWithServer Then
            sConnect = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnect = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = " select A.fbookid ,B.FNAME,A.FPERIODID "
        sSQL = sSQL & " FROM T_BD_ACCOUNTBOOK A LEFT JOIN T_BD_ACCOUNTBOOK_L B "
        sSQL = sSQL & "  ON A.FBOOKID=B.FBOOKID"
        ' Only books whose current year is nonzero are listed.
        sSQL = sSQL & "  WHERE A.FCURRENTYEAR<>0"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConnect
        mFormInfo.MyP8Client.CommandText = sSQL
        mDBase = mFormInfo.MyP8Client.GetDataTable

        sd = New DataTable
        sd.TableName = "AcctData"
        sd.Columns.Add("ZtBh")
        sd.Columns.Add("ZtName")
        sd.Columns.Add("Database")
        sd.Columns.Add("ServerName")
        sd.Columns.Add("DBType")
        sd.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        sd.Columns.Add("DispName")
        sd.Columns.Add("DataID")

        Dim dr As DataRow
        Dim I As Integer

        ' On an empty result, Exit Function returns the empty table assigned to the function name
        ' at the start, not the query result.
        If IsNothing(mDBase) OrElse mDBase.Rows.Count = 0 Then CommLib.ModPub.MsgBox("金蝶K3Cloud帐套信息丢失!", vbInformation, "") : Exit Function
        For I = 0 To mDBase.Rows.Count - 1
            ' Rows with an empty book ID are skipped.
            If CommLib.clsComm.xFormat(mDBase.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) <> "" Then
                dr = sd.NewRow
                dr.Item("ZtBh") = CommLib.clsComm.xFormat(mDBase.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString)
                dr.Item("ZtName") = CommLib.clsComm.xFormat(mDBase.Rows(I).Item(1), CommLib.clsComm.iDataFormat.iString)
                dr.Item("Database") = mDBName
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = m_DataBaseType
                ' Display text is ID and name joined by "|". For example, ID 100001 and name Main
                ' give "100001|Main"; iniTranPar later splits on "|" to recover "Main".
                dr.Item("DispName") = CommLib.clsComm.xFormat(mDBase.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "|" & CommLib.clsComm.xFormat(mDBase.Rows(I).Item(1), CommLib.clsComm.iDataFormat.iString)
                ' Holds FPERIODID, which OnTranPeriod later uses to filter the period table.
                dr.Item("DataID") = CommLib.clsComm.xFormat(mDBase.Rows(I).Item(2), CommLib.clsComm.iDataFormat.iString)

                sd.Rows.Add(dr)
            End If
        Next

        Return sd
ErrH:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Clears the base year list, then reads the selected book's start year and current year and
    ''' hands them to the base as the year range. It queries through m_sConn, so OnLoadTreeItem or
    ''' iniTranPar must have set the book's connection first.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear2 As Integer, iEndYear2 As Integer
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ErrH

        Dim sSQL As String = ""

        sSQL = "SELECT FSTARTYEAR,FCURRENTYEAR  "
        sSQL = sSQL & " from " & fn_TBName("T_BD_ACCOUNTBOOK")
        sSQL = sSQL & " where FBOOKID='" & m_PK_Corp & "' "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim sd As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' If the book is not found, the year list stays empty from the earlier base call.
        If IsNothing(sd) OrElse sd.Rows.Count = 0 Then CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", vbCritical, "") : Exit Function
        iBegYear2 = sd.Rows(0).Item(0)
        iEndYear2 = sd.Rows(0).Item(1)
        MyBase.OnLoadYear(iBegYear2, iEndYear2)

        Exit Function
ErrH:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Clears the period list, then offers periods 1 to 12 once OnLoadYear has stored a start year.
    ''' The count is fixed at twelve whatever the book's calendar.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrH
        Dim vResult As Boolean
        Dim I As Integer
        MyBase.OnLoadPeriod(Nothing)

        Dim arr As ArrayList = New ArrayList, imaxYear As Integer

        imaxYear = mFormInfo.iBegYear
        ' A zero start year means OnLoadYear found no book, so the list stays empty and False is
        ' returned.
        If imaxYear = 0 Then Return vResult

        For I = 1 To 12
            arr.Add(I)
        Next

        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrH:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Builds one root node per database from OnLoadDB and one child per book under it. Book nodes
    ''' carry their DataRow in Tag, while root nodes carry the database name; OnLoadTreeItem and
    ''' GetNode rely on this to tell them apart.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim tvData As TreeNode, tvItem As TreeNode
        Dim dt As DataTable
        Dim I As Integer, j As Integer

        On Error GoTo ErrH
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        dt = OnLoadDB() '获取数据服务器帐套信息

        For I = 0 To dt.Rows.Count - 1
            '自己建立TreeView的根节点
            tvData = TVItems.Nodes.Add(dt.Rows(I)(0))
            tvData.Tag = dt.Rows(I)(0)
            ' mDBName must be set before OnLoadAcct, which builds its connection string from it.
            mDBName = dt.Rows(I)(0) '帐套数据库名

            Dim Acct As DataTable
            Acct = OnLoadAcct()

            ' Databases without listed books keep an empty root node.
            If IsNothing(Acct) OrElse Acct.Rows.Count = 0 Then Continue For

            Acct.TableName = "AcctData"
            For j = 0 To Acct.Rows.Count - 1
                ' Child text is DispName (column 5), for example "100001|Main".
                tvItem = tvData.Nodes.Add(Acct.Rows(j)(5))
                tvItem.Tag = Acct.Rows(j)
            Next

            tvData.Expand()
        Next

        OnSelectFristAcct(TVItems)
        Exit Sub

ErrH:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' When a book node is chosen, copies its row into the form state, points the shared client at
    ''' the book's database, and reloads years and then periods. The order matters: OnLoadYear needs
    ''' the connection, and OnLoadPeriod reads the start year that OnLoadYear stores.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(e As TreeNode)
        Dim bIsAcct As Boolean

        ' Database nodes carry a string Tag, so they take the empty branch and change nothing.
        bIsAcct = e.Tag.GetType Is GetType(DataRow)
        If bIsAcct Then '帐套
            vAcct = e.Tag
            m_PK_Corp = vAcct(0)
            mDBName = vAcct(2)
            DataID = vAcct(6)
            txtCustName.Text = e.Text '可以选择的就是帐套结点
            '设置帐套的连接字符串
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else  '公司

        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf whose Tag is a DataRow is handed to
    ''' iniTranPar, and every other node is searched deeper, so a checked database node does not by
    ''' itself select its books.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tvItem As TreeNode

        For Each tvItem In e.Nodes
            If tvItem.Checked AndAlso tvItem.Nodes.Count = 0 AndAlso tvItem.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tvItem)
            Else
                GetNode(tvItem)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads one book's ID, database, period ID and company name into the shared fields, rebuilds
    ''' its connection, then calls the base OnTranBatch. Each checked book overwrites the same
    ''' fields in turn.
    ''' </summary>
    Private Function iniTranPar(e As TreeNode) As Boolean
        vAcct = e.Tag
        m_PK_Corp = vAcct.Item(0)
        mDBName = vAcct(2)
        DataID = vAcct(6)
        ' The company name is the part after "|"; for example, "100001|Main" gives "Main".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        '设置帐套的连接字符串
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call MyBase.OnTranBatch() '调用此过程 
    End Function

    ''' <summary>
    ''' Builds a one-bar progress object with the step count from clsProStep, exports every checked
    ''' book through GetNode, then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then Exit Function '这个过程不能少
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)

        GetNode(TVItems) '获取TreeView内的所有帐套信息

        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Refreshes year, periods, export path and export selection from the globals, writes the main
    ''' definition file, then runs each selected export step in a fixed order. OnTranProjectType
    ''' comes before the account, balance and voucher steps because it fills TmpData and
    ''' iMaxProjectCount. Returns True only when every step succeeds.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        '获取参数
        Dim bolOk As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath '赋值导出目录名
        iExportInfo = mArrExportInfo
        '开始导出数据 
        bolOk = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod,
                                           EndPeriod, ".", 0, 0, "", "") Then
            GoTo ErrH '创建主文件失败，返回
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then '会计信息
            ' Each step runs only if its file type was selected. A failed or stopped step ends the
            ' export with False and skips OnExportOK.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        mExportClass.OnExportOK()

        bolOk = True
ErrH:
        Return bolOk
    End Function

    ''' <summary>
    ''' Exports period number, start date and end date for the current year from the period table
    ''' whose FID equals DataID. Returns False if the export fails or the user stops it.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False
        strSQL = "SELECT FPERIOD "
        strSQL = strSQL & ",FPERIODSTARTDATE"
        strSQL = strSQL & ",FPERIODENDDATE"

        strSQL = strSQL & " from " & fn_TBName("T_BD_ACCOUNTPERIOD")
        strSQL = strSQL & " WHERE FYEAR = " & CurYear
        strSQL = strSQL & " AND FID = " & DataID
        strSQL = strSQL & " order by 1"
        '将期间数据到处到csv文件
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQL, pAvi, False, 1,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        ' A user stop returns False, which makes OnMyTranProc end without finishing the export.
        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:
    End Function

    ''' <summary>
    ''' Reads the dimension types (flex field name and display name) into TmpData, then exports the
    ''' same query to the project type file.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False
        strSQL = "   SELECT  a.FFLEXNUMBER "
        strSQL = strSQL & "   ,b.FNAME "
        strSQL = strSQL & "   FROM " & fn_TBName("T_BD_FLEXITEMPROPERTY") & "  a "
        strSQL = strSQL & "   left join " & fn_TBName("T_BD_FLEXITEMPROPERTY_L") & "  b "
        strSQL = strSQL & "   on a.FID=b.FID "
        strSQL = strSQL & "   ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        TmpData = mFormInfo.MyP8Client.GetDataTable

        ' The number of dimension types becomes the dimension column count used by the later
        ' steps.
        If TmpData.Rows.Count > 0 Then
            iMaxProjectCount = TmpData.Rows.Count
        Else
            iMaxProjectCount = 0
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:
    End Function


    ''' <summary>
    ''' Builds a UNION of the name tables, one per dimension. Each row is tagged with its flex field
    ''' name as the type code, followed by ID, name, an empty string and two 1s. Only tables for
    ''' which fn_Check succeeds are included.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False

        If fn_Check(fn_TBName("T_BD_SUPPLIER_L"), "1") Then '供应商
            strSQL = strSQL & " UNION SELECT 'FFLEX4',FSUPPLIERID,FNAME,'',1,1 from " & fn_TBName("T_BD_SUPPLIER_L ")
        End If

        If fn_Check(fn_TBName("T_BD_DEPARTMENT_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX5',FDEPTID,FNAME,'',1,1 from " & fn_TBName("T_BD_DEPARTMENT_L")
        End If

        If fn_Check(fn_TBName("T_BD_CUSTOMER_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX6',FCUSTID,FNAME,'',1,1 from " & fn_TBName("T_BD_CUSTOMER_L")
        End If

        If fn_Check(fn_TBName("T_BD_Empinfo_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX7',FBD_EmpinfoID,FNAME,'',1,1 from " & fn_TBName("T_BD_Empinfo_L ")
        End If

        If fn_Check(fn_TBName("T_BD_MATERIAL_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX8',FMATERIALID,FNAME,'',1,1 from " & fn_TBName("T_BD_MATERIAL_L ")
        End If

        If fn_Check(fn_TBName("T_BD_Expense_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX9',FEXPID,FNAME,'',1,1 from " & fn_TBName("T_BD_Expense_L ")
        End If

        If fn_Check(fn_TBName("T_FA_ASSETTYPE_L"), "1") Then
            strSQL = strSQL & " UNION  SELECT 'FFLEX10',FID,FNAME,'',1,1 from " & fn_TBName("T_FA_ASSETTYPE_L ")
        End If

        If fn_Check(fn_TBName("T_FA_ASSETTYPE_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FFLEX11',FID,FNAME,'',1,1 from " & fn_TBName("T_FA_ASSETTYPE_L ")
        End If

        If fn_Check(fn_TBName("T_BD_BANK_l"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FF100002',FBANKID,FNAME,'',1,1 from " & fn_TBName("T_BD_BANK_l")
        End If

        If fn_Check(fn_TBName("T_CN_BANKACNT_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FF100003',FBANKACNTID,FNAME,'',1,1 from " & fn_TBName("T_CN_BANKACNT_L ")
        End If

        If fn_Check(fn_TBName("T_FIN_OTHERS_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FF100005',FID,FNAME,'',1,1 from " & fn_TBName("T_FIN_OTHERS_L ")
        End If

        If fn_Check(fn_TBName("T_BD_MATERIALCATEGORY_L"), "1") Then
            strSQL = strSQL & " UNION SELECT 'FF100006',FCATEGORYID,FNAME,'',1,1 from " & fn_TBName("T_BD_MATERIALCATEGORY_L ")
        End If

        ' Drops the leading " UNION" (six characters) of the first fragment so the query starts
        ' with SELECT; for example, " UNION SELECT 'FFLEX4',..." becomes " SELECT 'FFLEX4',...".
        If Not strSQL = "" Then
            strSQL = strSQL.Substring(6, strSQL.Length - 6)
        End If
        strSQL = strSQL & " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:

    End Function

    ''' <summary>
    ''' Exports accounts as number, name, first digit of the number, direction, how many dimension
    ''' types the account's detail group uses, and then one column per dimension type holding that
    ''' field name or ''.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False

        strSQL = "Select  b.FNUMBER"
        strSQL = strSQL & " ,a.FNAME"
        strSQL = strSQL & " ,LEFT(b.FNUMBER,1)"
        strSQL = strSQL & " ,b.FDC"
        strSQL = strSQL & " ,"

        Dim I As Integer
        ' The CASE terms are summed. For example, with types FFLEX4 and FFLEX5 and an account
        ' using only FFLEX5, the result is 0 + 1 = 1.
        For I = 0 To TmpData.Rows.Count - 1
            If Not I = 0 Then strSQL = strSQL & "+"
            strSQL = strSQL & " case when '" & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "' IN (select FDATAFIELDNAME from  " & fn_TBName("T_BD_FLEXITEMGRPENTRY") & " where FID=b.FITEMDETAILID)"
            strSQL = strSQL & "   then 1 else 0  end  "
        Next

        ' The per-dimension columns follow the TmpData row order, which matches the count the
        ' exporter receives through iMaxProjectCount.
        For I = 0 To TmpData.Rows.Count - 1
            strSQL = strSQL & " , case when '" & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "' IN (select FDATAFIELDNAME from  " & fn_TBName("T_BD_FLEXITEMGRPENTRY") & " where FID=b.FITEMDETAILID)"
            strSQL = strSQL & "   then '" & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "' else '' end  "
        Next

        strSQL = strSQL & " FROM " & fn_TBName("T_BD_ACCOUNT") & " b"
        strSQL = strSQL & " left join " & fn_TBName("T_BD_ACCOUNT_L") & " a"
        strSQL = strSQL & "  on  a.FACCTID = b.FACCTID "
        strSQL = strSQL & "  order  by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:

    End Function

    ''' <summary>
    ''' Two query shapes are chosen by OnIsZZGLBal. The first gives account-level rows per account
    ''' and period: signed opening balance, debit, credit and zero fillers. The second gives only
    ''' BegPeriod opening balances grouped by account and dimension values, followed through UNION
    ''' ALL by account-level totals with NULL dimension columns.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then '按组合考虑了
            strSQL = "select a.FNUMBER "
            strSQL = strSQL & ",b.FPERIOD"
            ' The opening balance is multiplied by the account direction FDC to give it a sign.
            strSQL = strSQL & ",b.FBEGINBALANCE * a.FDC"
            strSQL = strSQL & ",0"
            strSQL = strSQL & ",b.FDEBIT"
            strSQL = strSQL & ",b.FCREDIT"
            strSQL = strSQL & ",0"
            strSQL = strSQL & ",0"
            strSQL = strSQL & "  FROM " & fn_TBName("T_BD_ACCOUNT") & " a"
            strSQL = strSQL & "  LEFT JOIN " & fn_TBName("T_GL_BALANCE") & " b"
            strSQL = strSQL & "  on a.FACCTID=b.FACCOUNTID"
            strSQL = strSQL & "  WHERE b.FCURRENCYID <> 0 "
            strSQL = strSQL & "  AND b.FACCOUNTBOOKID = " & m_PK_Corp
            strSQL = strSQL & "  AND b.FYEAR = " & CurYear
            strSQL = strSQL & "  AND b.FPERIOD BETWEEN " & BegPeriod & " AND " & EndPeriod
            ' FDETAILID = 0 selects account-level rows, without dimension detail.
            strSQL = strSQL & "  AND b.FDETAILID=0"
            strSQL = strSQL & " order by 1,2"
        Else '按组合统计且不分组
            strSQL = " Select  a.FNUMBER"
            Dim I As Integer
            For I = 0 To TmpData.Rows.Count - 1
                ' A dimension value of '0' becomes NULL, so unused dimensions export as empty.
                strSQL = strSQL & "  , CASE WHEN c." & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "='0' THEN NULL ELSE c." & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & " END "
            Next

            strSQL = strSQL & "  ,sum(b.FBEGINBALANCE) * a.FDC "
            strSQL = strSQL & "  ,0"
            strSQL = strSQL & "  FROM " & fn_TBName("T_BD_ACCOUNT") & " a"
            strSQL = strSQL & "  LEFT JOIN " & fn_TBName("T_GL_BALANCE") & " b"
            strSQL = strSQL & "  on a.FACCTID=b.FACCOUNTID"
            strSQL = strSQL & "  LEFT JOIN " & fn_TBName("T_BD_FLEXITEMDETAILV") & " c"
            strSQL = strSQL & "  on c.FID=b.FDETAILID"
            strSQL = strSQL & "  WHERE b.FCURRENCYID <> 0 "
            strSQL = strSQL & "  AND b.FACCOUNTBOOKID = " & m_PK_Corp
            strSQL = strSQL & "  AND b.FYEAR = " & CurYear
            strSQL = strSQL & "  AND b.FPERIOD = " & BegPeriod
            ' The first half takes detail rows and the second half account-level rows. Both halves
            ' need the same column count, hence one NULL per TmpData row below.
            strSQL = strSQL & "  AND b.FDETAILID<>0"
            strSQL = strSQL & "  GROUP BY a.FNUMBER,a.FDC "

            For I = 0 To TmpData.Rows.Count - 1
                strSQL = strSQL & "  ,c." & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & " "
            Next

            strSQL = strSQL & "  UNION ALL "
            strSQL = strSQL & "  Select  a.FNUMBER"
            For I = 0 To TmpData.Rows.Count - 1
                strSQL = strSQL & "  ,NULL "
            Next
            strSQL = strSQL & "  ,sum(b.FBEGINBALANCE) * a.FDC "
            strSQL = strSQL & "  ,0"
            strSQL = strSQL & "  FROM " & fn_TBName("T_BD_ACCOUNT") & " a"
            strSQL = strSQL & "  LEFT JOIN " & fn_TBName("T_GL_BALANCE") & " b"
            strSQL = strSQL & "  on a.FACCTID=b.FACCOUNTID"
            strSQL = strSQL & "  WHERE b.FCURRENCYID <> 0 "
            strSQL = strSQL & "  AND b.FACCOUNTBOOKID = " & m_PK_Corp
            strSQL = strSQL & "  AND b.FYEAR = " & CurYear
            strSQL = strSQL & "  AND b.FPERIOD = " & BegPeriod
            strSQL = strSQL & "  AND b.FDETAILID=0"
            strSQL = strSQL & "  GROUP BY a.FNUMBER,a.FDC "
            strSQL = strSQL & "  ORDER BY 1"
            ' Adds sort positions 2 up to the number of dimension types; for example, three types
            ' give ORDER BY 1, 2, 3.
            For I = 2 To TmpData.Rows.Count
                strSQL = strSQL & "  ," & I
            Next
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:

    End Function


    ''' <summary>
    ''' Exports valid voucher lines of the book for the current year and period range. Each line
    ''' gives date, period, voucher group name, voucher number, account number, one column per
    ''' dimension type, explanation, debit, credit and fillers.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        Dim bResult As Boolean = False

        strSQL = " Select  NULL"
        strSQL = strSQL & " ,b.FDATE"
        strSQL = strSQL & " ,b.FPERIOD"
        strSQL = strSQL & " ,d.FNAME"
        strSQL = strSQL & " ,b.FVOUCHERGROUPNO"
        strSQL = strSQL & " ,0"
        strSQL = strSQL & " ,c.FNUMBER"

        Dim I As Integer
        For I = 0 To TmpData.Rows.Count - 1
            strSQL = strSQL & "  , CASE WHEN e." & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & "='0' THEN NULL ELSE e." & CommLib.clsComm.xFormat(TmpData.Rows(I).Item(0), CommLib.clsComm.iDataFormat.iString) & " END "
        Next

        strSQL = strSQL & " ,a.FEXPLANATION"
        strSQL = strSQL & " ,a.FDEBIT"
        strSQL = strSQL & " ,a.FCREDIT"
        strSQL = strSQL & " ,0"
        strSQL = strSQL & " ,0"
        strSQL = strSQL & " ,''"

        strSQL = strSQL & "  FROM " & fn_TBName("T_GL_VOUCHERENTRY") & "  a "
        strSQL = strSQL & "  left join " & fn_TBName("T_GL_VOUCHER") & "  b"
        strSQL = strSQL & "  on a.FVOUCHERID=b.FVOUCHERID"
        strSQL = strSQL & "  left join " & fn_TBName("T_BD_ACCOUNT") & "  c"
        strSQL = strSQL & "  on a.FACCOUNTID=c.FACCTID"
        strSQL = strSQL & "  left join " & fn_TBName("T_BD_VOUCHERGROUP_L") & "  d"
        strSQL = strSQL & "  on b.FVOUCHERGROUPID=d.FVCHGROUPID"
        strSQL = strSQL & "  LEFT JOIN " & fn_TBName("T_BD_FLEXITEMDETAILV") & " e"
        strSQL = strSQL & "  on e.FID=a.FDETAILID"
        strSQL = strSQL & "  where b.FACCOUNTBOOKID='" & m_PK_Corp & "' and b.FYEAR=" & CurYear
        ' Periods are compared as two-digit text; for example, 3 becomes '03'.
        strSQL = strSQL & "  and b.FPERIOD between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        strSQL = strSQL & "  and b.FINVALID=0 "
        ' Sorted by column position: period, group name, voucher number, then date.
        strSQL = strSQL & "  order by 3,4,5,2 "

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount,
                                    "") Then
            GoTo ErrH ' 将查询结果导出到csv文件
        End If

        If pAvi.xStoped Then Return bResult '用户终止
        pAvi.xAddStep()
        Return True

ErrH:

    End Function


    ''' <summary>
    ''' Tells whether the given file type is in the user's selected export list; the enum is
    ''' converted with Val before the Contains check.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    ''' <summary>
    ''' 查找金蝶K3cloud帐套库是否有数据
    ''' </summary>
    ''' <param name="sTable"></param>
    ''' <returns></returns>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Runs "select field from table" on the current book database through its own client, so
        ' the shared client's command is left untouched. It returns True when Exec gives an empty
        ' string and False when an error is raised.
        On Error GoTo ErrH

        Dim mDBase As CommLib.P8Client = New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim sSQL As String

        fn_Check = False
        sSQL = " select " & sField & " from " & sTable
        mDBase.ConnectionString = m_sConn
        mDBase.CommandText = sSQL

        Return mDBase.Exec = ""
ErrH:
    End Function

    ''' <summary>
    ''' 获取数据表名称
    ''' </summary>
    ''' <param name="sTableName">表文件名</param>
    ''' <param name="sAliasName">表别名</param>
    ''' <returns></returns>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Qualifies a table name for the current database type. Under SQL Server, database AIS01
        ' and T_GL_BALANCE give "AIS01.dbo.T_GL_BALANCE", and any unlisted type gives "". Trim
        ' removes the trailing spaces some callers pass, such as "T_BD_SUPPLIER_L ".
        Dim strSQL As String = ""
        sTableName = Trim(sTableName)
        fn_TBName = ""

        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then '判断帐套数据库是SQL SERVER 还是 ACCESS
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_MySql Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & ".dbo." & sTableName
        End If

        ' An alias, when given, is appended after a single space.
        If Not sAliasName = "" Then fn_TBName = fn_TBName & " " & sAliasName

        Return fn_TBName
    End Function

End Class
