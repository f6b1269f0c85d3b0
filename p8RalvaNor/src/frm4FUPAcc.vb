' Exports one finance account set's periods, category types, category items, accounts, balances
' and vouchers from a SQL Server or Access database into export files through mExportClass. The
' chosen database type and load mode decide how account sets are listed into TVItems, where each
' node carries a DataRow with the columns ZtBh, ZtName, Database, ServerName, DBType and DispName.
' Selecting a node builds m_sConn and loads the set's years, periods and name. Running the export
' walks the checked leaf nodes and, for each one, sets the shared connection, database name and ID
' before the base batch step runs. OnMyTranProc writes the definition file and then each chosen
' file in a fixed order, and every step reads CurYear, BegPeriod, EndPeriod, iMaxProjectCount and
' the shared progress object pAvi.
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports SysProg
Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.ModPub
Imports p8Form.frmP8Form
Imports p8Form.clsFormExpand
Imports CommLib
Imports CommLib.DBExpand

Public Class frm4FUPAcc
    '迪方FUP财务软件Acc
    Private mFormInfo As clsForm = New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string to the selected set's own database, built in OnLoadTreeItem and
    ''' iniTranPar. OnLoadYear (for Access, or when AcctFl is 0) and OnGetOption query through it.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Taken from column 2 (Database) of the node's row. It holds accname for sets from OnLoadAcct,
    ''' the found database name for OnLoadAcctMore, and the full file path for Access.
    ''' </summary>
    Private mDBName As String = ""
    Private vAcct As DataRow
    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start and again in OnLoadTree, so the account queries choose
    ''' Access iif or SQL Server case syntax by the type that was current when the tree was loaded.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Created in OnTranProc and shared by every export step; each step checks xStoped after
    ''' writing and adds one step only on success.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate, sEndDate, strDate As String
    Private CurYear, BegPeriod, EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Category count passed to the account, balance and voucher exports; OnMyTranProc sets it to 6
    ''' before any export step runs.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Holds the list returned by xSQL_FindDB; only its first item is read.
    ''' </summary>
    Private SvAcct As New ArrayList
    ''' <summary>
    ''' ID from column 0 of the selected row. When AcctFl is 1, OnLoadYear matches database names
    ''' against it, with single quotes doubled so the SQL literal stays closed.
    ''' </summary>
    Private sID As String
    ''' <summary>
    ''' Set to 1 when the tree came from OnLoadAcct's accinfo list and to 0 after OnLoadAcctMore;
    ''' OnLoadYear and OnGetOption branch on it.
    ''' </summary>
    Private AcctFl As Integer = 0
    ''' <summary>
    ''' Fills mFormInfo before the second base call hands it over. It sets collection from a
    ''' database, SQL Server as the default type with Access also allowed, the finance export only,
    ''' and Access files picked by the *.LAPUTADB pattern.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Access}
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.LAPUTADB"
        mFormInfo.DataFileCaption = "数据文件(*.LAPUTADB)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list; on an error it shows the message and leaves the result Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo Err_tag
        Return New ArrayList
Err_tag:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Does no work and returns False on every path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_tag
        Exit Function
Err_tag:
        Exit Function
    End Function

    ''' <summary>
    ''' Lists the account sets recorded in the accinfo table of the SaaS4DB database on the chosen
    ''' server, one row per ID with a non-empty accname. Query column 1 joins ID and accname with a
    ''' pipe, so ID 7 and name Demo give "7|Demo"; this becomes the node text that iniTranPar later
    ''' splits. With no rows it shows a message and returns Nothing, so OnLoadTree leaves the tree
    ''' empty and AcctFl keeps its previous value.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_tag
        Dim dt, dtReturn As DataTable
        dtReturn = Nothing
        Dim sSQL As String, sconn As String = ""
        Dim rst As DataTable = Nothing
        Dim vRow As DataRow

        sconn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "SaaS4DB", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        sSQL = "SELECT distinct ID,"
        sSQL += " convert(varchar(10),ID)+'|'+accname,"
        sSQL += " accname "
        sSQL += " FROM accinfo "
        sSQL += " where ISNULL(accname,'')<>'' "
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sconn
        mFormInfo.MyP8Client.CommandText = sSQL
        rst = mFormInfo.MyP8Client.GetDataTable

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            MsgBox("无四方财务软件帐套信息!", vbInformation)
            Exit Function
        Else
            Dim i As Integer
            For i = 0 To rst.Rows.Count - 1
                ' Rows with an empty ID are skipped. ZtName and Database both take accname, so
                ' mDBName later holds accname.
                If CommLib.clsComm.xFormat(rst.Rows(i)(0)) <> "" Then
                    vRow = dt.NewRow
                    vRow("ZtBh") = CommLib.clsComm.xFormat(rst.Rows(i)(0))
                    vRow("ZtName") = CommLib.clsComm.xFormat(rst.Rows(i)(2))
                    vRow("Database") = CommLib.clsComm.xFormat(rst.Rows(i)(2))
                    vRow("ServerName") = cobServer.Text
                    vRow("DBType") = m_DataBaseType
                    vRow("DispName") = CommLib.clsComm.xFormat(rst.Rows(i)(1))
                    dt.Rows.Add(vRow)
                End If
            Next
        End If
        dtReturn = dt
        ' Marks the list as coming from accinfo, which sends OnLoadYear to the SaaS4DB
        ' database-name query instead of the voucher table.
        AcctFl = 1
        Return dtReturn

Err_tag:
        MsgBox(Err.Description, vbCritical)
        Return dtReturn
    End Function

    ''' <summary>
    ''' Lists the account sets that xSQL_FindDB finds on the server's master database for the table
    ''' name mysetting, using the first DataTable in the returned list. Each row's first column
    ''' fills the code, name, database and display columns alike, and ServerName comes from
    ''' mFormInfo.AcctServer rather than the server box. With no rows it shows a message but still
    ''' returns the empty table; an error returns Nothing.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_tag
        Dim sconn As String = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = sconn
        SvAcct = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "mysetting")
        Dim iRow As Integer = CType(SvAcct.Item(0), DataTable).Rows.Count

        Dim dt As DataTable
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        Dim vRow As DataRow
        If iRow > 0 Then
            Dim i4 As Integer
            For i4 = 0 To iRow - 1
                ' The raw cell is compared with an empty string, and rows that match it are left
                ' out of the tree.
                If CType(SvAcct.Item(0), DataTable).Rows(i4).Item(0) <> "" Then
                    vRow = dt.NewRow
                    vRow("ZtBh") = CType(SvAcct.Item(0), DataTable).Rows(i4).Item(0)
                    vRow("ZtName") = CType(SvAcct.Item(0), DataTable).Rows(i4).Item(0)
                    vRow("Database") = CType(SvAcct.Item(0), DataTable).Rows(i4).Item(0)
                    vRow("ServerName") = mFormInfo.AcctServer
                    vRow("DBType") = m_DataBaseType
                    vRow("DispName") = CType(SvAcct.Item(0), DataTable).Rows(i4).Item(0)
                    dt.Rows.Add(vRow)
                End If
            Next
        Else
            MsgBox("无四方财务软件帐套信息!", vbCritical)
        End If
        ' These sets are databases of their own, so OnLoadYear and OnGetOption read their tables.
        AcctFl = 0

        Return dt

Err_tag:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Builds a one-row set list for an Access file: code "001", name and display text from the
    ''' file name without its extension, and Database holding the full path. A missing file returns
    ''' Nothing, so OnLoadTree shows no nodes.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        If System.IO.File.Exists(sFile) = False Then

        Else
            dt = New DataTable
            dt.TableName = "AcctData"
            dt.Columns.Add("ZtBh")
            dt.Columns.Add("ZtName")
            dt.Columns.Add("Database")
            dt.Columns.Add("ServerName")
            dt.Columns.Add("DBType")
            dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            dt.Columns.Add("DispName")
            If System.IO.File.Exists(sFile) Then
                Dim vRow As DataRow

                vRow = dt.NewRow
                vRow("ZtBh") = "001"
                vRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
                vRow("Database") = sFile
                vRow("ServerName") = cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)

                dt.Rows.Add(vRow)
            End If
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Finds the first and last year of the selected set and passes them to the base class. For
    ''' Access sets, and for SQL Server sets from OnLoadAcctMore, it reads the distinct first four
    ''' characters of voucher periods through m_sConn. For OnLoadAcct sets it takes the last four
    ''' characters of each server database whose name starts with SaaS4DB_ followed by sID. With no
    ''' rows it shows a message and passes 0 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_tag
        Dim txt As String

        If m_DataBaseType = eDataBaseType.eDB_Access Then
            txt = "Select distinct left(period,4) from voucher where period<>'' order by 1"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
        Else
            If AcctFl = 1 Then
                txt = "select  RIGHT(name,4) from master..sysdatabases where name like 'SaaS4DB_" + Replace(sID, "'", "''") + "' +'%' order by 1"
                mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "SaaS4DB", Me.cobServer.Text, , , Me.txtUID.Text, Me.txtPWD.Text)
            Else
                txt = "Select distinct left(period,4) from voucher where period<>'' order by 1"
                mFormInfo.MyP8Client.ConnectionString = m_sConn
            End If
        End If
        mFormInfo.MyP8Client.CommandText = txt
        Dim rst As DataTable
        rst = mFormInfo.MyP8Client.GetDataTable

        Dim iMinYear, iMaxYear As Integer
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", vbCritical)
        Else
            ' Rows are sorted ascending, so the first row gives the minimum and the last gives the
            ' maximum. A value that cannot convert to Integer raises an error and jumps to the
            ' handler.
            iMinYear = rst.Rows(0).Item(0)
            iMaxYear = rst.Rows(rst.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
Err_tag:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Offers months 1 to 12 whatever year is chosen. BegPeriod and EndPeriod stay at 1 and 12
    ''' until OnMyTranProc replaces them with the user's range.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_tag

        MyBase.OnLoadPeriod(Nothing)

        Dim iYear As Integer
        Dim iPeriod As ArrayList = New ArrayList

        iYear = mFormInfo.iBegYear

        BegPeriod = 1
        EndPeriod = 12

        Dim i As Integer
        For i = BegPeriod To EndPeriod
            iPeriod.Add(i)
        Next

        MyBase.OnLoadPeriod(iPeriod)

        Exit Function
Err_tag:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Refreshes m_DataBaseType, then fills TVItems from the matching loader: the data file for
    ''' Access, or OnLoadAcct or OnLoadAcctMore for SQL Server depending on m_eLoadType. Each node
    ''' shows column 5 (DispName) and keeps the whole DataRow in Tag, which OnLoadTreeItem and
    ''' GetNode read back. Any other load type leaves dt Nothing and the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_tag
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing

        If m_DataBaseType = eDataBaseType.eDB_Access Then
            dt = OnLoadDataFile(sFile)
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then

            If m_eLoadType = eLoadType.Acct Then
                dt = OnLoadAcct()
            ElseIf m_eLoadType = eLoadType.AcctMore Then
                dt = OnLoadAcctMore()
            End If

        End If
        If IsNothing(dt) Then Exit Sub
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            Dim itmNode As TreeNode = TVItems.Nodes.Add(dt.Rows(i)(5))
            itmNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
Err_tag:
        MsgBox(Err.Description, vbCritical)
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow react. m_sConn has to be built before OnLoadYear and
    ''' OnGetOption run, because both query through it. The set name from mysetting replaces the
    ''' node text only when it is not empty.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            sID = vAcct(0)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, , , Me.txtUID.Text, Me.txtPWD.Text)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            ' When a name is found, OnGetOption runs its query twice: once for the test and once
            ' for the value.
            If OnGetOption() <> "" Then txtCustName.Text = OnGetOption()
        Else
        End If
    End Sub
    ''' <summary>
    ''' Walks a node collection recursively; e is the TreeView on the first call and a TreeNode
    ''' afterwards, and both are reached late-bound through Nodes. A checked node with no children
    ''' and a DataRow tag is exported at once through iniTranPar. Any other node is descended, so
    ''' checked leaves are exported in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the node's set into the shared fields and points the client at its database before
    ''' OnTranBatch runs, because the export queries use whatever connection the client holds. The
    ''' company name is the trimmed piece after the first pipe, so "7|Demo" gives "Demo"; text
    ''' without a pipe is used whole. Because one set of fields is reused, sets are handled strictly
    ''' one after another.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        sID = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, , , Me.txtUID.Text, Me.txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates the one-bar progress, registers it on
    ''' mFormInfo, sizes it from clsProStep, exports every checked set through GetNode, and then
    ''' calls OnTranBatchOK once for the whole run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim oStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(oStep.OnGetSetp)

        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' True when the chosen export file list holds the numeric value of the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the year, period range, export path and info list from the base class into the fields
    ''' the step methods read. The definition file gets the period count EndPeriod - BegPeriod + 1,
    ''' so periods 3 to 5 give 3. File steps run only when the finance export is chosen, and each
    ''' runs only when its file type is selected. The first step that fails or is stopped returns
    ''' False, which skips the later steps and OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bTran As Boolean = False
        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bTran = False

        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' The account, balance and voucher queries always carry the six category columns.
        iMaxProjectCount = 6
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear, independent of the chosen range. A stop request
    ''' after writing fails the step without adding progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        ' # 期间 #
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Emits one row per category code whose table holds at least one non-group record other than
    ''' Id 1. Distinct collapses each table to a single row, and a table with no such records drops
    ''' its code. The codes sort as C, D, DD, G, P, S.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' The count matches the six categories C, D, P, DD, G and S. OnMyTranProc also sets it, so
        ' the account, balance and voucher steps see 6 when this step is not selected.
        iMaxProjectCount = 6
        sSQL = "select distinct 'C','往来单位' from company where isGroup =0 and Id<>1 union all"
        sSQL += " select distinct 'D','部门员工' from deptstaff where IsGroup=0 and Id<>1 union all"
        sSQL += " select distinct 'P','项目核算' from prj where isGroup=0 and Id<>1 union all"
        sSQL += " select distinct 'DD','订单核算' from po where IsGroup=0 and Id<>1 union all"
        sSQL += " select distinct 'G','货品核算' from goods where IsGroup=0 and Id<>1 union all"
        sSQL += " select distinct 'S','仓库核算' from storage where IsGroup=0 and Id<>1 order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Emits each non-group record as category code, ID, name, an empty string and two constant 1s,
    ''' sorted by code and then ID. Unlike OnTranProjectType, records with Id 1 are kept.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = " select 'D',DeptStaffID,DeptStaffName,'',1,1 from deptstaff where IsGroup=0 union all "
        sSQL += " select 'C',CompanyId,CompanyName,'',1,1 from company where isGroup =0 union all "
        sSQL += " select 'P',PrjId,PrjName,'',1,1 from prj where isGroup=0 union all "
        sSQL += " select 'G',GoodsId,GoodsName,'',1,1 from goods where IsGroup=0 union all "
        sSQL += " select 'DD',Poid,PoName,'',1,1 from po where IsGroup=0 union all "
        sSQL += " select 'S',StorageID,StorageName,'',1,1 from storage where IsGroup=0 "
        sSQL += " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '科目
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "Select ACID,"
        sSQL += " ACTitle,"
        sSQL += " left(ACID,1),"
        sSQL += " BalanceType"
        If m_DataBaseType = eDataBaseType.eDB_Access Then
            sSQL += " ,iif(isdept=1 or isStaff=1,1,0)+isPrj+isCompany+isPO+isGoods+isStorage"
            sSQL += " ,iif(isdept=1 or isStaff=1,'D','')"
            sSQL += " ,iif(isPrj=1,'P','')"
            sSQL += " ,iif(isCompany=1,'C','')"
            sSQL += " ,iif(isPO=1,'DD','')"
            sSQL += " ,iif(isGoods=1,'G','')"
            sSQL += " ,iif(isStorage=1,'S','')"
        Else
            sSQL += " ,(case when isdept=1 or isStaff=1 then 1 else 0 end)+isPrj+isCompany+isPO+isGoods+isStorage"
            sSQL += " ,case when isdept=1 or isStaff=1 then 'D'else '' end "
            sSQL += " ,case when isPrj=1 then 'P' else '' end "
            sSQL += " ,case when isCompany=1 then 'C' else '' end "
            sSQL += " ,case when isPO=1 then 'DD' else '' end "
            sSQL += " ,case when isGoods=1 then 'G' else '' end "
            sSQL += " ,case when isStorage=1 then 'S' else '' end "
        End If
        sSQL += " from ac "
        sSQL += " where acid<>'' "
        sSQL += " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        Dim iPeriod, i As Integer
        If OnIsZZGLBal(mFormInfo) Then
            For iPeriod = BegPeriod To EndPeriod
                ' Starting balance = opening balance + (prior debit - prior credit) * direction.
                ' With direction 1, opening 100, prior debit 50 and prior credit 20, the result is
                ' 130; current-month sums pass through unsigned. MAX over FX and QJ returns the
                ' shared value, since every row of one account carries the same direction and
                ' period.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.NCYE)+(SUM(V.JFLJJE1)-SUM(V.DFLJJE1))*MAX(V.FX) , SUM(V.NCSL)+(SUM(V.JFLJSL1)-SUM(V.DFLJSL1))*MAX(V.FX) ,"
                sSQL += " SUM(V.JFLJJE) ,SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL += " FROM ( "
                ' 期初
                sSQL += " SELECT c.ACID AS KMDM, "
                sSQL += iPeriod & " AS QJ "
                sSQL += " ,(sum(a.Debit)-sum(a.Credit))*c.BalanceType AS NCYE "
                sSQL += " ,(sum(a.DQty) -sum(a.CQty))*c.BalanceType AS NCSL "
                sSQL += " , c.BalanceType as FX"
                sSQL += " ,0 AS JFLJJE1 ,0 AS DFLJJE1 ,0 AS JFLJSL1 ,0 AS DFLJSL1 "
                sSQL += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                ' The LIKE join rolls each entry up into every account whose code prefixes its
                ' own, so an entry on 100201 counts toward both 1002 and 100201.
                sSQL += " from (voucheritem a left join voucher b on a.vid=b.vid) left join ac c on a.ACID like c.acid+'%'"
                sSQL += " where b.vno<=0 and b.period=''"
                sSQL += " and c.acid<>''"
                sSQL += " group by c.ACID,c.BalanceType"

                sSQL += " UNION ALL "
                '一月到本月累计
                sSQL += " SELECT d.ACID AS KMDM, "
                sSQL += iPeriod & " AS QJ "
                sSQL += " ,0 AS NCYE "
                sSQL += " ,0 AS NCSL "
                sSQL += " ,d.BalanceType as FX"
                sSQL += " ,sum(a.Debit) AS JFLJJE1 "
                sSQL += " ,sum(a.Credit) AS DFLJJE1 "
                sSQL += " ,sum(a.DQty) AS JFLJSL1 "
                sSQL += " ,sum(a.CQty) AS DFLJSL1 "
                sSQL += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL += " from ((voucheritem a left join voucher b on a.vid=b.vid) "
                sSQL += " left join vouchertype c on b.vtype=c.vtype ) left join ac d on a.ACID like d.ACID + '%'"
                sSQL += " Where b.vno > 0"
                ' Periods are compared as text, so the two-digit padding keeps them in order. For
                ' period 1 the range runs from CurYear & "01" to CurYear & "00", which matches
                ' nothing, so prior movements are zero.
                sSQL += " and b.period between '" & CurYear & "01' and '" & CurYear & Strings.Format(iPeriod - 1, "00") & "'"
                sSQL += " and d.ACID<>''"
                sSQL += " group by d.ACID,d.BalanceType"

                sSQL += " UNION ALL "
                '本月
                sSQL += " SELECT  d.ACID AS KMDM, "
                sSQL += iPeriod & " AS QJ "
                sSQL += " ,0 AS NCYE "
                sSQL += " ,0 AS NCSL "
                sSQL += " ,d.BalanceType as FX"
                sSQL += " ,0 AS JFLJJE1 ,0 AS DFLJJE1 ,0 AS JFLJSL1 ,0 AS DFLJSL1 "
                sSQL += " ,sum(a.Debit) AS JFLJJE "
                sSQL += " ,sum(a.Credit) AS DFLJJE "
                sSQL += " ,sum(a.DQty) AS JFLJSL "
                sSQL += " ,sum(a.CQty) AS DFLJSL "
                sSQL += " from ((voucheritem a left join voucher b on a.vid=b.vid) "
                sSQL += " left join vouchertype c on b.vtype=c.vtype ) left join ac d on a.ACID like d.ACID + '%'"
                sSQL += " Where b.vno > 0"
                sSQL += " and b.period = '" & CurYear & "" & Strings.Format(iPeriod, "00") & "'"
                sSQL += " and d.ACID<>''"
                sSQL += " group by d.ACID,d.BalanceType"
                '最后
                sSQL += " )V "
                sSQL += " GROUP BY V.KMDM"
                sSQL += " order by 1,2"
                ' The flag passed here is False only for the first period and True for every later
                ' one.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, iPeriod > BegPeriod) = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' With BegPeriod 1 only opening entries matter. The query unions account rows, which
            ' have six empty category columns, with opening entries that carry at least one
            ' category ID.
            If BegPeriod = 1 Then
                '会计科目
                sSQL = "Select ACID,"
                For i = 0 To 5
                    sSQL += "'',"
                Next
                ' Every starting voucher counts; with none this column is NULL.
                sSQL += " (select sum(Debit-Credit) from voucheritem where vid in (Select vid from voucher where vno<=0 and period='') and acid like a.acid+'%')*BalanceType,"
                sSQL += " (select sum(DQty-CQty) from voucheritem where vid in (Select vid from voucher where vno<=0 and period='') and acid like a.acid+'%')*BalanceType"
                sSQL += " from ac a where acid<>'' "
                sSQL += " union all "
                '辅助
                sSQL += " select a.acid"
                sSQL += " ,DeptStaffID"
                sSQL += " ,PrjID"
                sSQL += " ,CompanyID"
                sSQL += " ,POID"
                sSQL += " ,GoodsID"
                sSQL += " ,StorageID"
                sSQL += " ,(a.Debit-a.Credit)*b.BalanceType"
                sSQL += " ,(a.DQty-a.CQty)*b.BalanceType"
                sSQL += " from voucheritem a left join ac b on a.acid=b.acid"
                sSQL += " where vid in (Select vid from voucher where vno<=0 and period='')"
                sSQL += " and (DeptStaffID<>'' or PrjID<>'' or CompanyID<>'' or POID<>'' or GoodsID<>'' or StorageID<>'')"
                sSQL += " order by 1"
            Else
                ' For a later start, adds movements from period 01 to BegPeriod - 1 to the opening
                ' balance, first per account and then per account and category combination;
                ' BegPeriod 4 takes periods 01 to 03. The inner sums are regrouped by account and
                ' joined to ac again to get the direction.
                sSQL = "select v.ACID,"
                For i = 0 To 5
                    sSQL += "'',"
                Next
                sSQL += " sum(ncje)+(sum(jffs)-sum(dffs))*a.BalanceType,"
                sSQL += " sum(ncsl)+(sum(jfsl)-sum(dfsl))*a.BalanceType"
                sSQL += " from ("
                '科目
                sSQL += " Select c.ACID,"
                For i = 0 To 5
                    sSQL += "'' as i" & Strings.Format(i, "00") & ","
                Next
                sSQL += " (sum(a.Debit)-sum(a.Credit))*c.BalanceType as ncje," ''期初借-贷
                sSQL += " (sum(a.DQty) -sum(a.CQty))*c.BalanceType as ncsl," ''期初借-贷
                sSQL += " 0 as jffs,"
                sSQL += " 0 as dffs,"
                sSQL += " 0 as jfsl,"
                sSQL += " 0 as dfsl"
                sSQL += " from (voucheritem a left join voucher b on a.vid=b.vid) left join ac c on a.ACID like c.acid+'%'"
                sSQL += " where b.vno<=0 and b.period=''"
                sSQL += " and c.acid<>''"
                sSQL += " group by c.ACID,c.BalanceType"
                sSQL += " union all "
                sSQL += " Select d.ACID ,"
                For i = 0 To 5
                    sSQL += "'',"
                Next
                sSQL += " 0,"
                sSQL += " 0,"
                sSQL += " sum(a.Debit) ,sum(a.Credit) ,sum(a.DQty) ,sum(a.CQty) from ((voucheritem a left join voucher b on a.vid=b.vid) "
                sSQL += " left join vouchertype c on b.vtype=c.vtype ) left join ac d on a.ACID like d.ACID + '%'"
                sSQL += " Where b.vno > 0"
                sSQL += " and b.period between '" & CurYear & "01' and '" & CurYear & Strings.Format(BegPeriod - 1, "00") & "'"
                sSQL += " and d.ACID<>''"
                sSQL += " group by d.ACID) v left join ac a on v.acid=a.acid"
                sSQL += " group by v.ACID,a.BalanceType"
                sSQL += " union all "
                sSQL += " select v.ACID,"
                sSQL += " DeptStaffID,"
                sSQL += " PrjID,"
                sSQL += " CompanyID,"
                sSQL += " POID,"
                sSQL += " GoodsID,"
                sSQL += " StorageID,"
                sSQL += " sum(ncje)+(sum(jffs)-sum(dffs))*a.BalanceType,"
                sSQL += " sum(ncsl)+(sum(jfsl)-sum(dfsl))*a.BalanceType"
                sSQL += " from ("

                sSQL += " Select c.ACID,"
                sSQL += " DeptStaffID,"
                sSQL += " PrjID,"
                sSQL += " CompanyID,"
                sSQL += " POID,"
                sSQL += " GoodsID,"
                sSQL += " StorageID,"
                sSQL += " (sum(a.Debit)-sum(a.Credit))*c.BalanceType as ncje," ''期初借-贷
                sSQL += " (sum(a.DQty) -sum(a.CQty))*c.BalanceType as ncsl," ''期初借-贷
                sSQL += " 0 as jffs,"
                sSQL += " 0 as dffs,"
                sSQL += " 0 as jfsl,"
                sSQL += " 0 as dfsl"
                sSQL += " from (voucheritem a left join voucher b on a.vid=b.vid) left join ac c on a.ACID like c.acid+'%'"
                sSQL += " where b.vno<=0 and b.period=''"
                sSQL += " and c.acid<>''"
                sSQL += " and (DeptStaffID<>'' or PrjID<>'' or CompanyID<>'' or POID<>'' or GoodsID<>'' or StorageID<>'') "
                sSQL += " group by c.ACID,c.BalanceType,DeptStaffID,PrjID,CompanyID,POID,GoodsID,StorageID"
                sSQL += " union all "
                sSQL += " Select d.ACID ,"
                sSQL += " DeptStaffID,"
                sSQL += " PrjID,"
                sSQL += " CompanyID,"
                sSQL += " POID,"
                sSQL += " GoodsID,"
                sSQL += " StorageID,"
                sSQL += " 0,"
                sSQL += " 0,"
                sSQL += " sum(a.Debit) ,sum(a.Credit) ,sum(a.DQty) ,sum(a.CQty) from ((voucheritem a left join voucher b on a.vid=b.vid) "
                sSQL += " left join vouchertype c on b.vtype=c.vtype ) left join ac d on a.ACID like d.ACID + '%'"
                sSQL += " Where b.vno > 0"
                sSQL += " and b.period between '" & CurYear & "01' and '" & CurYear & Strings.Format(BegPeriod - 1, "00") & "'"
                sSQL += " and d.ACID<>''"
                sSQL += " and (DeptStaffID<>'' or PrjID<>'' or CompanyID<>'' or POID<>'' or GoodsID<>'' or StorageID<>'')"
                sSQL += " group by d.ACID,DeptStaffID, PrjID, CompanyID, POID, GoodsID, StorageID) v left join ac a on v.acid=a.acid"
                sSQL += " group by v.ACID,a.BalanceType,DeptStaffID,PrjID,CompanyID,POID,GoodsID,StorageID"
            End If
            ' Either query of this layout is written in one call with the six category columns.
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If

        pAvi.xAddStep()
        Return True
    End Function
    '凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = ""
        sSQL = "Select null"
        sSQL += " ,b.vdate "
        sSQL += " ,Right(b.period, 2)"
        sSQL += " ,c.vcaption"
        sSQL += " ,b.vid"
        sSQL += " ,0"
        sSQL += " ,a.ACID"
        sSQL += " ,DeptStaffID"
        sSQL += " ,PrjID"
        sSQL += " ,CompanyID"
        sSQL += " ,POID"
        sSQL += " ,GoodsID"
        sSQL += " ,StorageID"
        sSQL += " ,a.comment"
        sSQL += " ,a.Debit"
        sSQL += " ,a.Credit"
        sSQL += " ,a.DQty"
        sSQL += " ,a.CQty"
        sSQL += " ,b.maker"
        sSQL += " from (voucheritem a left join voucher b on a.vid=b.vid) left join vouchertype c on b.vtype=c.vtype"
        sSQL += " Where b.vno > 0"
        sSQL += " and b.period between '" & CurYear & Strings.Format(BegPeriod, "00") & "' and '" & CurYear & Strings.Format(EndPeriod, "00") & "'"

        sSQL += " order by 2,3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function
    '表名增加前缀
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' The database name is prefixed only for eDB_SQLServer. For example, a database X
        ' with table ac and alias a gives "X.ac a".
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Reads the AccName setting from the mysetting table of the selected set through m_sConn. It
    ''' returns the first row's value, or an empty string when nothing is found.
    ''' </summary>
    Private Function OnGetOption() As String
        Dim sSQL As String = ""
        Dim sName As String = ""
        If m_DataBaseType = eDataBaseType.eDB_Access Then
            sSQL = "select ShortSetting from mysetting where Vname='AccName'"
        ElseIf AcctFl = 0 Then
            sSQL = "select ShortSetting from mysetting where Vname='AccName'"
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim rst As DataTable
        rst = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            sName = ""
        Else
            sName = xFormat(rst.Rows(0)(0))
        End If
        Return sName
    End Function

End Class
