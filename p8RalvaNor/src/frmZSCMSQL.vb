' Lists account sets held in SQL Server databases and exports each selected set's financial data
' through the shared export framework. OnLoadTree builds one tree node per account set, with the
' node's DataRow in Tag. Selecting a node puts that row in vAcct, then loads the year range and
' periods. OnTranProc walks the checked nodes, points the shared client at each set's database and
' runs the base batch, which drives OnMyTranProc. OnMyTranProc writes the define file and then
' periods, project types, projects, accounts, balances and vouchers in that order, all reading the
' shared fields CurYear, BegPeriod, EndPeriod, pAvi, sExportPath and iMaxProjectCount.
Imports CommLib
Imports p8Form
Public Class frmZSCMSQL
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' These three start from the module-level year and period values when the form is built.
    ''' OnMyTranProc copies them again before each export, because every export query reads these
    ''' fields.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server. OnLoadTree replaces it with mFormInfo.eDataBaseType before choosing a
    ''' loader.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    ''' <summary>
    ''' Passed as the column-count argument of xExport_ToFile for every file after periods. It is
    ''' set to 5, one per category B, C, P, C2 and I.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private dict As Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds column 0 of the checked row currently being exported by OnTranProc.
    ''' </summary>
    Private mZTNO As String
    ''' <summary>
    ''' The base start runs twice: first with Nothing, then again after mFormInfo declares database
    ''' collection, the financial export only, and SQL Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' The body is empty, so it returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    ''' <summary>
    ''' An empty path gives Nothing without touching a database. Any runtime error is shown in a
    ''' message box, and the method returns Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        If sFile = "" Then Return Nothing
        Return OnLoadDataFile(sFile)
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses sFile as the database name, together with the server, user and password typed on the
    ''' form. It reads the company-name option rows and reshapes them into a four-column table.
    ''' OnLoadTree shows column 2, and OnLoadYear and OnTranProc read column 3 as the database, so
    ''' the column order must stay.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim sSQL As String

        ' A missing file returns Nothing, and OnLoadTree then stops with an empty tree.
        If Not IO.File.Exists(sFile) Then Exit Function
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        sSQL = "select subno,SUBVALUE from AccSystemOption WHERE SUBNAME='CO_LongName'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim DestDt As New DataTable
        DestDt = mFormInfo.MyP8Client.GetDataTable
        Dim destnionDate As New DataTable
        destnionDate.TableName = "SQLData"
        destnionDate.Columns.Add("ZtBh")
        destnionDate.Columns.Add("ZtName")
        destnionDate.Columns.Add("DispName")
        destnionDate.Columns.Add("Database")

        ' When there are no option rows, a message is shown and Nothing is returned, so no nodes
        ' are added.
        If IsNothing(DestDt) OrElse DestDt.Rows.Count = 0 Then
            ModPub.MsgBox("无至商财贸软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To DestDt.Rows.Count - 1
            If clsComm.xFormat(DestDt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim DestRow As DataRow
                DestRow = destnionDate.NewRow()
                ' The code is the 1-based row position padded to three digits. For example, i = 2
                ' gives "003". Rows skipped by the empty-subno check still use up their number.
                DestRow("ZtBh") = Format(i + 1, "000")
                DestRow("ZtName") = clsComm.xFormat(DestDt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                DestRow("DispName") = clsComm.xFormat(DestDt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                DestRow("Database") = sFile
                destnionDate.Rows.Add(DestRow)

            End If
        Next

        Return destnionDate
    End Function

    ''' <summary>
    ''' Scans the server for every database that xSQL_FindDB reports for the table AccVoucherMaster.
    ''' Column 0 of its first result table is taken as a database name. For each database, the
    ''' company-name option rows are read, and each becomes one tree row. DBName sits at column 3,
    ''' the same place other loaders put the database.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim oTable As DataTable = Nothing
        Dim destnionDate As New DataTable
        Dim arr As New ArrayList
        Dim i, j As Integer
        Dim dt As DataTable = Nothing
        Dim sConn, sSQL As String
        Dim pRow As DataRow
        Dim vRows As Object
        sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        oTable = CType(DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "AccVoucherMaster", 0)(0), DataTable)
        If oTable Is Nothing OrElse oTable.Rows.Count = 0 Then
            ModPub.MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Return dt
        End If
        destnionDate.TableName = "AcctData"
        destnionDate.Columns.Add("AcctNum")
        destnionDate.Columns.Add("AcctName")
        destnionDate.Columns.Add("DispName")
        destnionDate.Columns.Add("DBName")
        destnionDate.Columns.Add("sConn")
        For i = 0 To oTable.Rows.Count - 1
            ' The database name is bracket-quoted with any ] doubled, so a]b becomes [a]]b]. The
            ' query runs on the client's current connection through a three-part name.
            sSQL = "select subno,SUBVALUE from [" & Replace(oTable.Rows(i)(0).ToString(), "]", "]]") & "].dbo.AccSystemOption WHERE SUBNAME='CO_LongName' order by 1"
            mFormInfo.MyP8Client.CommandText = sSQL
            vRows = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
            ' xSQL_GetRows returns a two-dimensional array indexed (column, row), so the second
            ' bound is the last row index. Column 0 is subno and column 1 is the company name.
            For j = 0 To UBound(vRows, 2)
                pRow = destnionDate.NewRow()
                pRow("AcctNum") = vRows(0, j)
                pRow("AcctName") = vRows(1, j)
                pRow("DispName") = vRows(1, j)
                pRow("DBName") = oTable.Rows(i)(0)
                ' Each row also carries a connection string aimed at its own database. Later steps
                ' rebuild the connection from column 3 instead.
                pRow("sConn") = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, CStr(oTable.Rows(i)(0)), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                destnionDate.Rows.Add(pRow)
            Next
        Next
        If destnionDate Is Nothing Or destnionDate.Rows.Count = 0 Then
            ModPub.MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Return dt
        End If
        Return destnionDate
' Any runtime error is reported, and dt, still Nothing, is returned.
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dt
    End Function

    ''' <summary>
    ''' Finds the span of years covered by vouchers in the selected set. The base is first reset
    ''' with 0, 0. The method then connects to the database in vAcct(3), so vAcct must be set
    ''' beforehand. It groups vouchers by the first four characters of their date text. Rows come
    ''' back in ascending order, so with three distinct years the first row gives iMinYear and the
    ''' third gives iMaxYear.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMinYear, iMaxYear As Integer, bSuc As Boolean
        On Error GoTo L0

        MyBase.OnLoadYear(0, 0)

        Dim strSQL As String = ""
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        strSQL = "Select distinct left([date],4),min(period),max(period) "
        ' Period-0 vouchers add no year to the list.
        strSQL += " from AccVoucherMaster where period<>0 "
        strSQL += " Group by left([date],4)"
        strSQL += " order by 1,2"

        mFormInfo.MyP8Client.CommandText = strSQL
        Dim oTable As DataTable = mFormInfo.MyP8Client.GetDataTable()

        ' With no rows, both years stay 0, and the base receives 0, 0.
        If IsNothing(oTable) OrElse oTable.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMinYear = oTable.Rows(0).Item(0)
            iMaxYear = oTable.Rows(oTable.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Return bSuc
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return bSuc
    End Function
    ''' <summary>
    ''' Offers periods 1 to 12 for every account set. It sets the module-level iBegPeriod and
    ''' iEndPeriod, which OnMyTranProc later copies into this form's fields. CurYear comes from the
    ''' base year chosen in mFormInfo.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer, oTable As DataTable = Nothing

        Dim arr As New ArrayList

        CurYear = mFormInfo.iBegYear

        iBegPeriod = 1
        iEndPeriod = 12

        ' With begin 1 and end 12, i runs from 0 to 11, adding 1 through 12.
        For i = 0 To iEndPeriod - iBegPeriod
            arr.Add(iBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Picks a loader. The per-account collect style reads the single database named by sFile.
    ''' Otherwise SQL Server scans the whole server, and other types read sFile. Each row becomes a
    ''' node showing column 2, with the whole DataRow in Tag for later lookups by index.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        ' Must be refreshed before the branch below, because the loader choice depends on it.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim oTable As DataTable = Nothing
        m_sFile = sFile

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            oTable = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                oTable = OnLoadAcctMore()
            Else
                oTable = OnLoadDataFile(sFile)
            End If

        End If

        ' A Nothing result from any loader leaves the cleared tree empty.
        If oTable Is Nothing Then Exit Sub
        Dim Node As TreeNode

        For i As Integer = 0 To oTable.Rows.Count - 1
            Node = Me.TVItems.Nodes.Add(oTable.Rows(i)(2))
            Node.Tag = oTable.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled. vAcct is assigned before OnLoadYear because
    ''' that method connects through vAcct(3). The company name comes from column 1.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)
        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' Stops, returning False, when the base input check fails. One progress bar is created and
    ''' shared through mFormInfo.TranPgr and pAvi, and later steps advance it through pAvi. Each
    ''' checked node sets vAcct, the company name and mZTNO, then repoints the shared client before
    ''' its own batch run. OnTranBatchOK follows once, after all nodes.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim pStep As clsProStep = New clsProStep(Me)
        ' The step total comes from clsProStep. Each export step that succeeds adds one step.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        For i As Integer = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' Each checked node's database (column 3) gives the connection, as in OnLoadYear.
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                MyBase.OnTranBatch()
            End If
        Next
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Reloads the year and period fields and the export path from module-level values, then writes
    ''' the define file. Each file type chosen for export is produced in a fixed order. The first
    ''' chosen step that fails or is stopped returns False and skips the rest, and OnExportOK runs
    ''' only when every chosen step succeeds.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed here is EndPeriod - BegPeriod + 1. For example, periods 1 to 12
        ' give 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' Must be set here, before the project-type, project, account, balance and voucher
            ' steps, which all pass it.
            iMaxProjectCount = 5

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Compares the enum's numeric value against the list of file types chosen for export.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Exports the periods whose start date falls in CurYear. Unlike later steps, it passes 1 as
    ''' the column count. After a successful write, a user stop still returns False and ends the
    ''' chain.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        strSQL = "select period"
        strSQL += ",StartDate"
        strSQL += ",EndDate"
        strSQL += " from AccAccountPeriod "
        strSQL += " where year(StartDate)=" & CurYear
        strSQL += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    ''' <summary>
    ''' Each union branch selects a distinct constant row from its table. It therefore gives one row
    ''' when the table has any rows and none when it is empty. clientinfo feeds both C and C2, so
    ''' those two types appear or vanish together.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim strSQL As String = ""
        strSQL = " select distinct 'B','部门核算'"
        strSQL += " from branchinfo "
        strSQL += " union all"
        strSQL += " select distinct 'C','客户核算'"
        strSQL += " from clientinfo "
        strSQL += " union all"
        strSQL += " select distinct 'P','人员核算'"
        strSQL += " from personinfo "
        strSQL += " union all"
        strSQL += " select distinct 'C2','客户核算2'"
        strSQL += " from clientinfo "
        strSQL += " union all"
        strSQL += " select distinct 'I','项目核算'"
        strSQL += " from itemsinfo "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function
    ''' <summary>
    ''' Lists the members of every category with code, name, parent and level. The last column is 1
    ''' when nodesum is 0 and 0 otherwise. C2 repeats the clientinfo rows under its own code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim strSQL As String = ""

        strSQL = "select 'B',selfid,longname,parentid,nodeindex,case when nodesum=0 then 1 else 0 end from branchinfo"
        strSQL += " union all "
        strSQL += "select 'C',selfid,longname,parentid,nodeindex,case when nodesum=0 then 1 else 0 end from clientinfo"
        strSQL += " union all "
        strSQL += " select 'P',selfid,longname,parentid,nodeindex,case when nodesum=0 then 1 else 0 end from personinfo"
        strSQL += " union all "
        strSQL += "select 'C2',selfid,longname,parentid,nodeindex,case when nodesum=0 then 1 else 0 end from clientinfo"
        strSQL += " union all "
        strSQL += " select 'I',selfid,longname,parentid,nodeindex,case when nodesum=0 then 1 else 0 end from itemsinfo"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True

    End Function
    ''' <summary>
    ''' Exports accounts with NodeIndex above 1 that are not deleted. It adds the first character of
    ''' the code and a direction sign: 1 for 'd' and -1 otherwise. It also adds the count of
    ''' auxiliary categories in use and five slot columns naming them. Category flags come from the
    ''' derived table t2, built from voucher detail and opening assistant balances.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""

        OnTranAccount = False
        strSQL = "select t1.codename"
        strSQL += ",t1.longname"
        strSQL += ",substring(t1.codename,1,1)"
        strSQL += ",case when t1.direction='d' then 1 else -1 end"
        ' Accounts with no row in t2 get NULL flags, so this count is NULL and every slot below
        ' falls to ''.
        strSQL += ",B+C+P+C2+I"
        ' Slot n names the n-th set flag in the order B, C, P, C2, I. For example, with C=1 and
        ' I=1 the count is 2. Slot 1 gives 'C', and slot 2 fails the B+C, B+C+P and B+C+P+C2 tests
        ' and gives 'I'. Slot 3 gives '' because the count is below 3.
        strSQL += ",case when B+C+P+C2+I<1 then '' when B=1 then 'B' when C=1 then 'C' when P=1 then 'P' when C2=1 then 'C2' when I=1 then 'I' else '' end"
        strSQL += ",case when B+C+P+C2+I<2 then '' when B+C=2 then 'C' when B+C+P=2 then 'P' when B+C+P+C2=2 then 'C2' when I=1 then 'I' else '' end"
        strSQL += ",case when B+C+P+C2+I<3 then '' when B+C+P=3 then 'P' when B+C+P+C2=3 then 'C2' when I=1 then 'I' else '' end"
        strSQL += ",case when B+C+P+C2+I<4 then '' when B+C+P+C2=4 then 'C2' when I=1 then 'I' else '' end"
        strSQL += ",case when B+C+P+C2+I<5 then '' when I=1 then 'I' else '' end" & vbCr
        strSQL += " FROM accAccountInfo t1" & vbCr
        strSQL += " left join ("
        ' Summing and testing > 0 turns each flag into 0 or 1 per account across both union
        ' halves. In voucher detail, projectid counts as B and C2 is always 0.
        strSQL += " select accountid,case when sum(B)>0 then 1 else 0 end as B,case when sum(C)>0 then 1 else 0 end as C,case when sum(P)>0 then 1 else 0 end as P,case when sum(C2)>0 then 1 else 0 end as C2,case when sum(I)>0 then 1 else 0 end as I from "
        strSQL += " ("
        strSQL += " select distinct accountid"
        strSQL += ",case when rtrim(projectid)<>'' then 1 else 0 end as 'B'"
        strSQL += ",case when rtrim(clientid)<>'' then 1 else 0 end as 'C'"
        strSQL += ",case when rtrim(personid)<>'' then 1 else 0 end 'P'"
        strSQL += ",0 as 'C2'"
        strSQL += ",case when rtrim(itemsid)<>'' then 1 else 0 end 'I'" & vbCr
        strSQL += " from AccVoucherDetail"
        strSQL += " where not (rtrim(clientid)='' and rtrim(personid)='' and rtrim(itemsid)='' and rtrim(projectid)='')" & vbCr
        strSQL += " union " & vbCr
        strSQL += " select distinct accountid"
        strSQL += ",case when rtrim(branchid)<>'' then 1 else 0 end as 'B'"
        strSQL += ",case when rtrim(clientid)<>'' then 1 else 0 end as 'C'"
        strSQL += ",case when rtrim(personid)<>'' then 1 else 0 end 'P'"
        strSQL += ",case when rtrim(client2id)<>'' then 1 else 0 end as 'C'"
        strSQL += ",case when rtrim(itemsid)<>'' then 1 else 0 end 'I'" & vbCr
        strSQL += " From AccAssistantCheckInit ) b"
        strSQL += " group by accountid"
        strSQL += " ) "
        strSQL += " t2 on t1.selfid=t2.accountid" & vbCr
        strSQL += " where t1.NodeIndex>1 and t1.deleted = 0 "
        strSQL += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    ''' <summary>
    ''' Two shapes are chosen by clsFormExpand.OnIsZZGLBal. The first sums signed net, debit and
    ''' credit amounts from voucher detail per account code and period, with zero quantities. The
    ''' second builds opening balances: account-level rows from stored totals, plus auxiliary rows
    ''' combining opening assistant balances and vouchers before BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""

        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            strSQL += "select codename,period,sum(amt),sum(qty),sum(jf),sum(df),0,0 from "
            strSQL += "( "
            strSQL += " select t2.codename,t1.period,(t1.debittotal-t1.lendtotal)*(case when t2.direction='d' then 1 else -1 end) as amt ,0 as qty ,t1.debittotal*(case when t2.direction='d' then 1 else -1 end) as jf ,t1.lendtotal *(case when t2.direction='d' then 1 else -1 end) as df ,0 as js,0 as ds"
            strSQL += " from AccVoucherDetail t1"
            strSQL += " left join accAccountInfo t2 on t1.accountid=t2.selfid"
            strSQL += ")  W group by codename,period"
            strSQL += " Order by 1,2"

        Else
            strSQL = "SELECT codename"
            strSQL += ",''"
            strSQL += ",''"
            strSQL += ",''"
            strSQL += ",''"
            strSQL += ",''"
            ' The column suffix is BegPeriod - 1 as two digits. For example, BegPeriod 1 reads
            ' debitttl00 and lendttl00, and BegPeriod 4 reads debitttl03 and lendttl03. The
            ' difference is multiplied by 1 for 'd' accounts and by -1 otherwise.
            strSQL += ",(debitttl" & (BegPeriod - 1).ToString("00") & "-lendttl" & (BegPeriod - 1).ToString("00") & ")*(case when direction='d' then 1 else -1 end)"
            strSQL += ",0" & vbCr
            strSQL += " from accAccountInfo " & vbCr
            strSQL += " Where NodeIndex > 1"
            strSQL += " and deleted = 0" & vbCr
            strSQL += " union all " & vbCr

            strSQL += " select codename,branchid,clientid,personid,client2id,itemsid,sum(amt),sum(qty) from ("


            strSQL += " select t1.codename"
            strSQL += " ,t2.branchid"
            ' When the client is blank but the second client is set, the fixed marker '无' fills
            ' the client column.
            strSQL += " ,case when rtrim(t2.clientid)<>'' then t2.clientid else case when rtrim(t2.client2id)<>'' then '无' else '' end end as clientid"
            strSQL += " ,t2.personid"
            strSQL += " ,t2.client2id"
            strSQL += " ,t2.itemsid"
            strSQL += " ,(t2.debitttl00-t2.lendttl00)*(case when t1.direction='d' then 1 else -1 end) as amt"
            strSQL += " ,0 as qty" & vbCr
            strSQL += " from AccAssistantCheckInit t2" & vbCr
            strSQL += " left join accAccountInfo t1 on t2.accountid=t1.selfid" & vbCr
            strSQL += " union all" & vbCr
            strSQL += " select t2.codename,t1.projectid,clientid,personid"
            ' The second-client column is the marker '无' when the account has any opening row with
            ' client2id set. Otherwise the subquery returns no row, so the column is NULL.
            strSQL += " ,(select case when count(*)>0 then '无' else '' end from AccAssistantCheckInit where rtrim(client2id)<>'' and accountid=t1.accountid group by accountid)"
            strSQL += " ,itemsid,(t1.debittotal-t1.lendtotal)*(case when t2.direction='d' then 1 else -1 end),0" & vbCr
            strSQL += " from AccVoucherDetail t1" & vbCr
            strSQL += " left join accAccountInfo t2 on t1.accountid=t2.selfid" & vbCr
            strSQL += " where not (rtrim(clientid)='' and rtrim(personid)='' and rtrim(itemsid)='' and rtrim(projectid)='')"
            ' Only vouchers before the start period count toward the opening balance, so with
            ' BegPeriod 1 only period-0 rows qualify.
            strSQL += " and t1.period <" & BegPeriod & ") b"
            strSQL += " group by codename,branchid,clientid,personid,client2id,itemsid " & vbCr
            strSQL += " Order by 1,2"

        End If
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports one line per voucher detail, joined to its master by billid and date, to its voucher
    ''' type and to its account code. Rows are filtered to the period range and to CurYear, taken
    ''' from the first four date characters. They are ordered by period, type short name and voucher
    ''' number. The first column is null and the last is a fixed string.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        strSQL = "SELECT null"
        strSQL += ",t1.[Date]"
        strSQL += ",t1.period"
        strSQL += ",t3.shortname"
        strSQL += ",t1.voucherno"
        strSQL += ",t1.adjunctcount"
        strSQL += ",t4.codename"
        strSQL += ",t2.projectid"
        strSQL += ",t2.clientid"
        strSQL += ",t2.personid"
        strSQL += ",(select case when count(*)>0 then '无' else '' end from AccAssistantCheckInit where rtrim(client2id)<>'' and accountid=t2.accountid group by accountid)"
        strSQL += ",t2.itemsid"
        strSQL += ",t2.comment"
        strSQL += ",t2.debittotal"
        strSQL += ",t2.lendtotal"
        strSQL += ",t2.debitqty"
        strSQL += ",t2.lendqty"
        strSQL += ",'制单人'" & vbCr
        strSQL += " FROM AccVoucherDetail t2 " & vbCr
        ' The WHERE clause tests t1 columns, so detail rows without a matching master are dropped,
        ' as with an inner join.
        strSQL += " left join AccVoucherMaster t1 on t2.billid = t1.billid and t2.[Date] = t1.[Date] " & vbCr
        strSQL += " left join AccBillNumberType t3 on t2.vchtype=t3.vchtype " & vbCr
        strSQL += " left join AccAccountInfo t4 on t2.AccountID=t4.selfid " & vbCr
        strSQL += " WHERE t1.period between " & BegPeriod & " and " & EndPeriod & " " & vbCr
        strSQL += " and left(t1.[date],4) = " & CurYear
        strSQL += " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function

End Class
