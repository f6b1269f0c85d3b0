' Lists SQL Server databases that hold a t_qbkm user table and exports their ledger data through
' the shared export class. OnLoadTree fills the tree with one node per database, and each node's
' Tag holds the account DataRow. Selecting a node sets vAcct, which OnLoadYear and OnLoadPeriod
' then read. OnTranProc walks the checked nodes, points the shared client at each database and
' runs a base batch. OnMyTranProc writes the define file and then runs the period, project,
' account, balance and voucher exports in that fixed order. All of these steps share the mFormInfo
' client, CurYear, pAvi and iMaxProjectCount.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports p8Form
Imports System.IO
Imports SysProg
Imports SysProg.clsDirOper
Imports SysProg.clsFileOper

Public Class frmTMSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Configured in OnP8Start and handed to the base form. Its MyP8Client is the single database
    ''' client: OnLoadAcctMore, OnLoadYear and OnTranProc each reassign its ConnectionString, so
    ''' whichever ran last decides which database later queries hit.
    ''' </summary>
    Private mFormInfo As New clsForm        '窗体属性 
    Private m_sFile As String
    ''' <summary>
    ''' Account row of the selected or currently processed node. Column 0 is ZtBh, column 1 is
    ''' ZtName (the database name) and column 2 is Database.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' These three start from the globals at construction; OnMyTranProc copies the globals again
    ''' before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    ''' <summary>
    ''' Set to 5 in OnMyTranProc and passed to every xExport_ToFile call; five matches the dimension
    ''' columns cwkno, cdpno, cempno, cgcno and cspno.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private dict As Dictionary(Of String, Object)
    Private mZTNO As String
    ''' <summary>
    ''' Limits the form to database collection, financial export and SQL Server. The base is called
    ''' once with Nothing and then with the configured info.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' An empty list means the search yields no entries.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    ''' <summary>
    ''' An empty path returns Nothing, which makes OnLoadTree exit without adding nodes. Any error
    ''' shows a message and also returns Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_line

        If sFile = "" Then
            Return Nothing
        End If

        Return OnLoadDataFile(sFile)

        Exit Function
err_line:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim RtnTable As DataTable = Nothing
        Dim vTable As DataTable = Nothing
        If Not File.Exists(sFile) Then
            Exit Function
        End If
        ' This local m_sConn hides the field, so the field keeps its earlier value.
        Dim m_sConn As String = xGetConntionString(ConfigData, m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        ' Takes the first table that xSQL_FindDB returns for the table name t_qbkm. A missing or
        ' empty result shows a message and leaves the function.
        vTable = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "t_qbkm", 0)(0)
        If vTable Is Nothing OrElse vTable.Rows.Count = 0 Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information)
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Runs two queries against master. The first lists user databases from sysdatabases. The
    ''' second probes each of those databases for a user table named T_QBKM. Only databases that
    ''' pass the probe become rows of the returned AcctData table.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo err_line
        Dim vAcct As DataTable = Nothing
        Dim RtnTable As DataTable = Nothing
        Dim vConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Dim sSQL As String = ""

        sSQL = " Select name "
        sSQL &= " from sysdatabases "
        ' The comparison uses upper case, so the case of the stored names does not affect which
        ' system and sample databases are excluded.
        sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vAcct = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        If IsNothing(vAcct) OrElse vAcct.Rows.Count = 0 Then
            MsgBox("无创智天马帐套信息!", MsgBoxStyle.Information)
            Return RtnTable
        End If
        ' Builds one probe per database joined by union all. For databases A and B the result is:
        ' select 'A' n1 from [A].dbo.sysobjects where … union all select 'B' n1 from
        ' [B].dbo.sysobjects where … order by 1.
        For i As Integer = 0 To vAcct.Rows.Count - 1

            If sSQL <> "" Then
                sSQL &= vbCrLf & " union all "
            End If
            ' The name appears twice: here as a string literal with single quotes doubled, and on
            ' the next line as a bracketed identifier with ] doubled. For example, x]y becomes
            ' [x]]y].
            sSQL &= " select '" & Replace(xFormat(vAcct.Rows(i)(0), iDataFormat.iString), "'", "''") & "' n1"
            sSQL &= " from [" & Replace(xFormat(vAcct.Rows(i)(0), iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            ' The pattern has no wildcards, so like works as an exact, case-insensitive match on
            ' the table name.
            sSQL &= " where upper(name) like 'T_QBKM' and type ='U'"
        Next
        ' The trailing order by applies to the whole union, which sorts the databases by name.
        If sSQL <> "" Then
            sSQL &= " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vAcct = mFormInfo.MyP8Client.GetDataTable

        RtnTable = New DataTable
        RtnTable.TableName = "AcctData"
        RtnTable.Columns.Add("ZtBh")
        RtnTable.Columns.Add("ZtName")
        RtnTable.Columns.Add("Database")
        RtnTable.Columns.Add("ServerName")
        RtnTable.Columns.Add("DBType")
        ' DBType holds the enum type; every other column is a plain string.
        RtnTable.Columns("DBType").DataType = GetType(eDataBaseType)
        RtnTable.Columns.Add("DispName")

        ' When no database holds the table, this returns an empty table rather than Nothing, so
        ' OnLoadTree continues with zero nodes.
        If IsNothing(vAcct) OrElse vAcct.Rows.Count = 0 Then
            MsgBox("无创智天马帐套信息!", MsgBoxStyle.Information)
            Return RtnTable
        End If
        Dim row As DataRow
        For i As Integer = 0 To vAcct.Rows.Count - 1
            ' Blank names are skipped, but numbering still follows i. If row 0 is blank and row 1
            ' is X, then X gets ZtBh 002, which leaves a gap.
            If xFormat(vAcct.Rows(i)(0), iDataFormat.iString) = "" Then
                Continue For
            End If

            row = RtnTable.NewRow
            ' Format pads to three digits (1 becomes 001); from 1000 upward it simply shows more
            ' digits.
            row.Item("ZtBh") = Format(i + 1, "000")
            row.Item("ZtName") = xFormat(vAcct.Rows(i)(0), iDataFormat.iString)
            row.Item("Database") = xFormat(vAcct.Rows(i)(0), iDataFormat.iString)
            row.Item("ServerName") = Me.cobServer.Text
            row.Item("DBType") = Me.m_DataBaseType
            ' The tree text comes from column 2 (Database), not from this DispName value.
            row.Item("DispName") = Format(i + 1, "000") & "|" & xFormat(vAcct.Rows(i)(0), iDataFormat.iString)

            RtnTable.Rows.Add(row)
        Next
        Return RtnTable

        Exit Function
' If the failure happens before the table is created, this returns Nothing; otherwise it returns
' the rows added so far.
err_line:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return RtnTable
    End Function

    ''' <summary>
    ''' Requires vAcct to be set already, because the connection uses vAcct(1). The year range is
    ''' the distinct years of dpzday in t_pz, sorted ascending, so the first row is the start and
    ''' the last row is the end. For rows Y1, Y2, Y3 the range is Y1 to Y3.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo err_line

        MyBase.OnLoadYear(0, 0)

        Dim sSQL As String = ""

        ' Column 1 (ZtName) holds the database name, so it selects the database. The connection
        ' string kept here is the one used to read the years.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(1), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        sSQL = "select  distinct year(dpzday) from t_pz ORDER BY year(dpzday) "
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim m_Tab As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' When t_pz has no rows, the start and end keep the values passed in (0 and 0 from
        ' OnLoadTreeItem), and those go to the base.
        If IsNothing(m_Tab) OrElse m_Tab.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iStartYear = CType(m_Tab.Rows(0)(0), Integer)
            iEndYear = CType(m_Tab.Rows(m_Tab.Rows.Count - 1)(0), Integer)
        End If

        Call MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
err_line:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' The argument is ignored. The period list is always 1 to 12: the loop runs y from 0 to 11 and
    ''' adds 1+y. The globals iBegPeriod and iEndPeriod are overwritten, and OnMyTranProc later
    ''' copies them.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_line

        MyBase.OnLoadPeriod(Nothing)

        Dim m_Table As DataTable = Nothing
        Dim RetArr As New ArrayList
        Dim y As Integer

        '满足新的时间选择
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12
        For y = 0 To iEndPeriod - iBegPeriod
            RetArr.Add(iBegPeriod + y)
        Next

        MyBase.OnLoadPeriod(RetArr)

        Exit Function
err_line:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    Public Sub New()
        '此调用是设计器所必需的。
        InitializeComponent()
        '在 InitializeComponent() 调用之后添加任何初始化。
    End Sub
    ''' <summary>
    ''' The source is chosen by collect style and database type. In the SQL Server branch the path
    ''' is stored but not read. Each node shows column 2 and carries its whole DataRow in Tag, which
    ''' OnLoadTreeItem and OnTranProc read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_line
        ' Refreshed first, because OnLoadAcctMore writes this value into each row's DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vTable As DataTable = Nothing
        m_sFile = CType(sFile, String)
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            vTable = OnLoadAcctFile(CType(sFile, String))
        Else
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                vTable = OnLoadAcctMore()
            Else
                vTable = OnLoadDataFile(CType(sFile, String))
            End If
        End If
        If vTable Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 0 To vTable.Rows.Count - 1
            Dim objNode As TreeNode = TVItems.Nodes.Add(vTable.Rows(i).Item(2))
            objNode.Tag = vTable.Rows(i)

        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
err_line:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Sub
    End Sub

    ''' <summary>
    ''' vAcct must be assigned before OnLoadYear runs, because OnLoadYear builds its connection from
    ''' vAcct(1). Tags of any other type are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            Call OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

            ' The company name shown by the base form is the database name.
            sCompanyName = vAcct(1)
        End If
    End Sub

    ''' <summary>
    ''' The progress object is created once and shared by every checked account. For each checked
    ''' node, vAcct, sCompanyName, mZTNO and the client connection are set to that database before
    ''' the base batch runs. OnTranBatchOK runs once after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New clsProStep(Me)
        Call pAvi.xSetProgressStep(vProStep.OnGetSetp)
        For i As Integer = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                vAcct = CType(IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag), DataRow)

                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' Rebuilding the connection from vAcct(1) for each node makes each batch read only
                ' its own database.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(1), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                Call MyBase.OnTranBatch()

            End If
        Next
        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Starts out False. Any failed or stopped step exits with False, which skips OnExportOK. The
    ''' define file receives the period count EndPeriod − BegPeriod + 1; for periods 1 to 12 that
    ''' count is 12.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
         iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) _
         Then
            Exit Function
        End If

        ' Advances the progress bar once for the define file; each later step adds its own step.
        pAvi.xAddStep()


        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            iMaxProjectCount = 5
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Val turns the enum into a Double, and ArrayList.Contains compares with Equals, so a match
    ''' needs a Double with the same value in the list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function



#Region "期间"
    ''' <summary>
    ''' Exports 12 accounting periods for CurYear through xExportPeriod.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' Each step checks the stop flag before advancing progress. A stop returns False, which
        ' ends OnMyTranProc.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
#End Region
#Region "项目类型"
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' Each branch of the union gives a type tag, a code, a name, two empty columns and a
        ' detail flag of 1. The tags are the same five codes that OnTranProject lists.
        sSQL = "select 'cwkno' as fType,cwkno,cwkna,'','',1 as fIsDetail from t_wk "
        sSQL &= " union all select 'cdpno' as fType,cdpno,cdpna,'','',1 as fIsDetail from t_dp"
        sSQL &= " union all select 'cempno' as fType,cempno,cempna,'','',1 as fIsDetail from t_emp"
        sSQL &= " union all select 'cgcno' as fType,cgcno,cgcna,'','',1 as fIsDetail from t_gc"
        sSQL &= " union all select 'cspno' as fType,cspno,cspna,'','',1 as fIsDetail from t_sp"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, _
         mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
#End Region
#Region "项目大类"
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        ' Five constant rows with no source table, one label per dimension code.
        sSQL = "select 'cwkno' as fCode,'往来单位' as fName    "
        sSQL &= " union all select 'cdpno' as fCode,'部门' as fName"
        sSQL &= " union all select 'cempno' as fCode,'职员' as fName"
        sSQL &= " union all select 'cgcno' as fCode,'合同' as fName"
        sSQL &= " union all select 'cspno' as fCode,'费用' as fName"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, _
         mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProject = True
    End Function
#End Region
#Region "会计科目"
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        '创智系统中，会计科目包括外币科目

        sSQL &= "select k.ckmno,k.ckmna,t.cname,case when b.ncrje1<>0 then -1	 "
        sSQL &= " when b.ndbje1<>0 then 1	 "
        sSQL &= " when c.ncrje1<>0 then -1	 "
        sSQL &= " when c.ndbje1<>0 then 1      "
        sSQL &= " when k.ckmtype='10' then 1 "
        sSQL &= " else -1 end as fDC,"
        ' Each dimension code found in x.cgroup adds 1. A cgroup containing cwkno and cdpno gives
        ' fProjCount 2, and the next five columns become 'cwkno','cdpno','','',''.
        sSQL &= "case when charindex('cwkno',x.cgroup,0)>0 then 1 else 0 end "
        sSQL &= " + case when charindex('cdpno',x.cgroup,0)>0 then 1 else 0 end "
        sSQL &= " + case when charindex('cempno',x.cgroup,0)>0 then 1 else 0 end "
        sSQL &= " + case when charindex('cgcno',x.cgroup,0)>0 then 1 else 0 end "
        sSQL &= " + case when charindex('cspno',x.cgroup,0)>0 then 1 else 0 end "
        sSQL &= " as fProjCount, "
        sSQL &= "case when charindex('cwkno',x.cgroup,0)>0 then 'cwkno' else '' end,"
        sSQL &= "case when charindex('cdpno',x.cgroup,0)>0 then 'cdpno' else '' end,"
        sSQL &= "case when charindex('cempno',x.cgroup,0)>0 then 'cempno' else '' end,"
        sSQL &= "case when charindex('cgcno',x.cgroup,0)>0 then 'cgcno' else '' end,"
        sSQL &= "case when charindex('cspno',x.cgroup,0)>0 then 'cspno' else '' end "

        sSQL &= "from t_qbkm k left join t_zzzb b on k.ckmno=b.ckmno and b.cpzmon=1 and b.cpzyea=" & CurYear
        sSQL &= " left join t_zzzb c on k.ckmno=c.ckmno and c.cpzmon=12 and c.cpzyea=" & CurYear

        sSQL &= " left join t_table_type t on k.ckmtype=t.cno and t.ckind='001'"
        sSQL &= " left join t_zm x on k.cmxzm=x.cmxzm "

        ' Accounts come from CurYear's chart, plus accounts that appear only in the next year's
        ' chart.
        sSQL &= " where k.year=" & CurYear
        sSQL &= " or (k.year=" & CurYear + 1 & " and k.ckmno not in (select ckmno from t_qbkm where year=" & CurYear & " ))"

        sSQL &= "order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, _
         mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True
    End Function
#End Region
#Region "科目余额"
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False

        ' Which of the two row shapes is exported depends on OnIsZZGLBal.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '期初，默认期初结转到1月，未处理期初科目已结转至第1期
            sSQL = "select s.ckmno,s.qj,sum(s.qc),0,sum(jf),sum(df),0,0 from ("
            ' t_zzzb gives the per-month opening as ndbje1+ncrje1 with debit ndbje and credit
            ' ncrje. In the t_mx branch the opening is ndbje+ncrje and the amounts are
            ' ndbje2/ncrje2, restricted to rows that carry at least one dimension code. Grouping
            ' then adds both sources together per account and period.
            sSQL &= " select ckmno,cpzmon as qj,(ndbje1+ncrje1)as qc ,ndbje as jf,ncrje as df from t_zzzb  "
            sSQL &= " where cpzyea=" & CurYear
            sSQL &= " union All select ckmno,month(dmxday) as qj,(ndbje+ncrje)qc,ndbje2 as jf,ncrje2 as df"
            sSQL &= "  from t_mx"
            sSQL &= " where year(dmxday)=" & CurYear & "  and (cwkno<>'' or cdpno<>'' or cempno<>'' or cgcno<>'' or cspno<>''))"
            sSQL &= " as s"
            sSQL &= " group  by s.ckmno,s.qj"
            sSQL &= " Order by 1,2"
        Else
            ' Exports only month 1: the account opening from t_zzzb with empty dimension columns,
            ' plus the month-1 t_mx rows that carry dimension codes. The quantity is always 0.
            sSQL = "select ckmno,'' as f1,'' as f2,'' as f3,'' as f4,'' as f5,ndbje1+ncrje1,0 as fQty from t_zzzb "
            sSQL &= "where cpzyea=" & CurYear & "  and cpzmon=1 "
            sSQL &= "union All select ckmno,cwkno as f1,cdpno as f2,cempno as f3,cgcno as f4,cspno as f5,ndbje+ncrje,0 as fQty "
            sSQL &= "from t_mx"
            sSQL &= " where year(dmxday)=" & CurYear & "  and month(dmxday) =1 and (cwkno<>'' or cdpno<>'' or cempno<>'' or cgcno<>'' or cspno<>'') Order by 1"
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
         mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLBal = True
    End Function
#End Region
#Region "科目凭证"
    ''' <summary>
    ''' Exports one row per t_pz line in CurYear, with month(dpzday) as the period and the constant
    ''' '记' as the voucher type. Sorting by date, cpzno and crdno keeps each voucher's lines
    ''' together and in order.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        '凭证
        sSQL &= "select null, "
        sSQL &= "dpzday,month(dpzday),'记',cpzno,cfjno,ckmno,"
        sSQL &= "cwkno as f1,cdpno as f2,cempno as f3,cgcno as f4,cspno as f5,"
        sSQL &= "czy,"
        sSQL &= "ndbje,ncrje,0,0,''"
        sSQL &= " from t_pz"
        sSQL &= " where Year(dpzday)=" & CurYear
        sSQL &= " order by dpzday,cpzno,crdno"


        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, _
        mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region


End Class
