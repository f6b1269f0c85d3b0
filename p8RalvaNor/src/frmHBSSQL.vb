' Lists the source account sets on a SQL Server instance and exports the financial data of each
' set the user checks. OnLoadTree fills TVItems with one node per account row, with the DataRow as
' the node's Tag. Selecting a node stores that row in vAcct and reloads the year and period lists
' from pzk. OnTranProc goes through the checked nodes, points MyP8Client at the database named in
' column 3 of each row, and runs the base batch transfer. OnMyTranProc writes the define file and
' then runs the period, project type, project, account, opening balance and voucher exports in
' that order, each gated by CheckExportFile and ending the run at the first failure. All steps
' share sExportPath, CurYear, BegPeriod, EndPeriod, iMaxProjectCount and pAvi.
Imports CommLib
Imports p8Form
Imports System.IO
Imports CommLib.clsExportTran

Public Class frmHBSSQL
    ''' <summary>
    ''' Its MyP8Client runs every query in this form, so whichever method last set ConnectionString
    ''' decides which database the next query reads.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm

    Private m_sFile As String
    ''' <summary>
    ''' Row of the selected or currently exported account: index 0 is its number, 1 its name, 2 its
    ''' display text and 3 the database used to build the connection string.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew in each OnTranProc and shared by all export steps, which check xStoped after
    ''' their work so a stopped bar ends the run.
    ''' </summary>
    Private pAvi As clsProgress
    ''' <summary>
    ''' Filled from the globals when the form is created; OnMyTranProc copies the globals in again
    ''' before each export because the voucher and balance SQL read these fields.
    ''' </summary>
    Private CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    Private iMaxProjectCount As Integer
    Private dict As Dictionary(Of String, Object)
    Private mZTNO As String
    ''' <summary>
    ''' Base setup runs first with Nothing and then again once mFormInfo declares database
    ''' collection, the financial export info and SQL Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' An empty path returns Nothing; on an error the message is shown and the function ends
    ''' without a value, so callers also get Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorHandle

        If sFile = "" Then Return Nothing

        Return OnLoadDataFile(sFile)
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Connects with sFile as the database, reads P_ZXTQY_ZT and returns a SQLData table with one
    ''' row for each source row whose first column is not empty. ZtBh comes from the source row
    ''' index, so rows 0 "A", 1 "" and 2 "B" give 001 and 003.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtAcct As DataTable = Nothing
        If (Not File.Exists(sFile)) Then
            Return Nothing
        End If
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Dim sTreeSQL As String
        sTreeSQL = "select zcmc,qyrq,zxtmc,zcm,zcrq from P_ZXTQY_ZT"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTreeSQL
        Dim dt As DataTable = New DataTable
        dt = mFormInfo.MyP8Client.GetDataTable
        Dim dtRet As New DataTable
        dtRet.TableName = "SQLData"
        dtRet.Columns.Add("ZtBh")
        dtRet.Columns.Add("ZtName")
        dtRet.Columns.Add("DispName")
        dtRet.Columns.Add("Database")

        ' Exit Function here returns Nothing, so OnLoadTree adds no nodes.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("无新兴财务帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If


        Dim drow As DataRow
        For x As Integer = 0 To dt.Rows.Count - 1
            If clsComm.xFormat(dt.Rows(x).Item(0), clsComm.iDataFormat.iString) <> "" Then
                drow = dtRet.NewRow
                drow.Item("ZtBh") = Format(x + 1, "000")
                drow.Item("ZtName") = clsComm.xFormat(dt.Rows(x).Item(0), clsComm.iDataFormat.iString)
                drow.Item("DispName") = clsComm.xFormat(dt.Rows(x).Item(0), clsComm.iDataFormat.iString)
                drow.Item("Database") = sFile
                dtRet.Rows.Add(drow)
            End If

        Next
        dtAcct = dtRet


        Return dtAcct
    End Function

    ''' <summary>
    ''' Scans the server for databases holding KMB and reads the dw_name rows from each one's dwk
    ''' table, so every row becomes one account with its own connection string. Returns Nothing when
    ''' no database is found.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorHandle
        Dim dtAcct As DataTable = Nothing
        Dim dtAcctRet As New DataTable
        Dim dtDB As DataTable

        Dim sTreeSQL As String
        Dim arrSearchCriteria As New ArrayList
        Dim x As Integer, y As Integer, drow As DataRow

        Dim sConn As String
        sConn = DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        dtDB = DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "KMB")(0)
        If dtDB Is Nothing OrElse dtDB.Rows.Count = 0 Then
            MsgBox("无好帮手财务帐套！", MsgBoxStyle.Information)
            Return dtAcct
        End If


        dtAcctRet.TableName = "AcctData"

        dtAcctRet.Columns.Add("AcctNum")
        dtAcctRet.Columns.Add("AcctName")
        dtAcctRet.Columns.Add("DispName")
        dtAcctRet.Columns.Add("DBName")
        dtAcctRet.Columns.Add("sConn")

        Dim vSQLRet

        For x = 0 To dtDB.Rows.Count - 1

            ' The database name is bracket quoted with ] doubled, so a name like a]b becomes
            ' [a]]b] and still forms one identifier.
            sTreeSQL = "select dw_name from [" & Replace(dtDB.Rows(x).Item(0).ToString(), "]", "]]") & "].dbo.dwk  order by 1"

            mFormInfo.MyP8Client.CommandText = sTreeSQL
            vSQLRet = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client)

            ' vSQLRet is indexed field first and row second, so the upper bound of dimension 2 is
            ' the last row index.
            For y = 0 To UBound(vSQLRet, 2)

                drow = dtAcctRet.NewRow()
                ' Numbering restarts for each database, so two databases with two units each give
                ' 1, 2, 1, 2.
                drow.Item("AcctNum") = y + 1
                drow.Item("AcctName") = Trim(vSQLRet(0, y) & "")
                drow.Item("DispName") = Trim(vSQLRet(0, y) & "")
                drow.Item("DBName") = dtDB.Rows(x).Item(0)
                drow.Item("sConn") = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, dtDB.Rows(x).Item(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                dtAcctRet.Rows.Add(drow)

            Next
        Next
        dtAcct = dtAcctRet


        ' Catches the case where databases were found but none of their dwk tables had rows.
        If dtAcct Is Nothing Or dtAcct.Rows.Count = 0 Then
            MsgBox("无好帮手财务帐套！", MsgBoxStyle.Information)
            Return dtAcct
        End If

        Return dtAcct
' The error path returns dtAcct, which is still Nothing unless the loop had already finished.
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dtAcct
    End Function

    ''' <summary>
    ''' Ignores its arguments: it clears the base range with 0, 0, connects to vAcct(3) and uses the
    ''' first and last distinct years of vouchers with pzh &gt; 0 as the range. It needs vAcct set
    ''' first and leaves MyP8Client on that account's database.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrorHandle
        MyBase.OnLoadYear(0, 0)

        Dim sTreeSQL As String = ""

        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        sTreeSQL = "select distinct year(fsrq)  from pzk where pzh > 0  "
        sTreeSQL = sTreeSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sTreeSQL
        Dim dt1 As DataTable = mFormInfo.MyP8Client.GetDataTable()
        Dim CurBegYear As Integer
        Dim CurEndYear As Integer

        ' With no years found, the base keeps the 0, 0 range set at the top.
        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        Else
            CurBegYear = dt1.Rows(0).Item(0)
            CurEndYear = dt1.Rows(dt1.Rows.Count - 1).Item(0)

        End If

        MyBase.OnLoadYear(CurBegYear, CurEndYear)
        Exit Function
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists only the months of mFormInfo.iBegYear that have vouchers, using the connection
    ''' OnLoadYear left on MyP8Client. It also resets the global iBegPeriod and iEndPeriod to 1 and
    ''' 12 before the list is built.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrorHandle

        MyBase.OnLoadPeriod(Nothing)

        Dim sTreeSQL As String
        Dim dtPeriod As DataTable = Nothing
        Dim x As Integer
        Dim arryPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear

        sTreeSQL = "select distinct month(fsrq)  from pzk where pzh > 0 and year(fsrq)=" & CurYear & "  "
        sTreeSQL = sTreeSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sTreeSQL
        dtPeriod = mFormInfo.MyP8Client.GetDataTable()

        iBegPeriod = 1
        iEndPeriod = 12

        ' If the query returned Nothing, the row count raises an error that the handler reports.
        For x = 0 To dtPeriod.Rows.Count - 1
            arryPeriod.Add(dtPeriod.Rows(x).Item(0))
        Next
        MyBase.OnLoadPeriod(arryPeriod)

        Exit Function
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Chooses the loader: eAcct style reads the file, SQL Server scans the server, and any other
    ''' type reads sFile as a database. Each row becomes a root node showing column 2, with the row
    ''' kept in the node's Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorHandle

        m_DataBaseType = mFormInfo.eDataBaseType '基于通用参数导入类型
        TVItems.Nodes.Clear()
        Dim dtAcct As DataTable = Nothing
        m_sFile = sFile

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dtAcct = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                dtAcct = OnLoadAcctMore()
            Else
                dtAcct = OnLoadDataFile(sFile)
            End If
        End If

        If dtAcct Is Nothing Then Exit Sub

        Dim drow As TreeNode
        For x As Integer = 0 To dtAcct.Rows.Count - 1
            drow = TVItems.Nodes.Add(dtAcct.Rows(x).Item(2))
            drow.Tag = dtAcct.Rows(x)
        Next

        TVItems.ExpandAll()


        Call OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrorHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' vAcct must be set before OnLoadYear, which connects through vAcct(3), and OnLoadYear must
    ''' run before OnLoadPeriod, which reuses that connection.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If (e.Tag.GetType Is GetType(DataRow)) Then
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = Me.vAcct(1)
        End If
    End Sub

    ''' <summary>
    ''' Nothing runs unless OnCheckInput passes; the bar's step count comes from clsProStep before
    ''' any account is processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim oStep As New clsProStep(Me)
        Call pAvi.xSetProgressStep(oStep.OnGetSetp) '设置进度条
        For x As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(x).Checked Then

                '写入账套信息
                vAcct = IIf(IsNothing(TVItems.Nodes(x).Tag), "", TVItems.Nodes(x).Tag)
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' Rebuilt for every checked node so each batch reads its own account's database
                ' instead of the last one selected in the tree.
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                MyBase.OnTranBatch()
            End If
        Next
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Returns True only when the define file and every selected export step succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '写入主文件
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then Exit Function

        pAvi.xAddStep()
        ' Every data step is skipped unless the financial export info is selected.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' A step that returns False ends the export before the later ones.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' Reset for each account because the field outlives a single run and every later
            ' xExport_ToFile receives it.
            iMaxProjectCount = 0
            '项目大类
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '项目辅助账
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '写科目
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '导出期初数
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '导出凭证数据
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' True when the numeric value of i, taken with Val, is in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear, then fails if the bar was stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim x As Integer

        OnTranPeriod = False

        '换算期间
        If Not (mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client)) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty query string and iMaxProjectCount to xExport_ToFile, then checks for a stop.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim x As Integer
        Dim sSQL As String

        OnTranProjectType = False

        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()


        OnTranProjectType = True


    End Function

    ''' <summary>
    ''' Same pattern as OnTranProjectType, with the project file type.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim x As Integer
        Dim sSQL As String

        OnTranProject = False

        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()


        OnTranProject = True


    End Function
    Private Function OnTranAccount() As Boolean
        Dim x As Integer
        '写入科目
        Dim sSQL As String
        OnTranAccount = False

        sSQL = ""

        ' The first part takes kmb accounts: the first character of km_bh is the kind, km_jd '借'
        ' gives direction 1 and any other value -1, and km_spxm = 1 marks a non-detail account.
        ' The second part adds mxb codes named from xmb as sub-accounts. For these, codes starting
        ' with 1 or 4 get direction 1, the level is js + 1 and hjzd = 1 marks a non-detail row.
        ' The parent is the code of the parent xmb item, or else the leading characters as long as
        ' the shortest km_bh. For example, shortest length 4 and mx_bh 1002001 give 1002.
        sSQL = "select km_bh,km_name,left(km_bh,1),case when rtrim(km_jd)='借' then 1 else -1 end ,0,'',1,case when km_spxm=1 then 0 else 1 end from kmb union select  t2.mx_bh as kmdm,t1.xm_name as kmmc,left(t2.mx_bh,1) as kmxz, "
        sSQL = sSQL & " case  when left(t2.mx_bh,1)='1' or left(t2.mx_bh,1)='4' then 1   else -1 end as kmfx ,0 as hsxms ,case when t5.mx_bh is null then left(t2.mx_bh,(select min(len(km_bh)) from kmb)) else t5.mx_bh end as sjdm ,t1.[js]+1 as jc ,"
        sSQL = sSQL & " case when t1.hjzd=1 then 0  else 1 end as sfmx from xmb t1 "
        sSQL = sSQL & " inner join mxb t2 on t1.xm_id=t2.xm_id "
        sSQL = sSQL & " inner join kmb t3 on t2.km_id = t3.km_id left join xmb t4 on t1.[parent]=t4.[key] left join mxb t5 on t4.xm_id=t5.xm_id order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim sSQL As String

        OnTranGLBal = False
        sSQL = ""
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            ' Monthly rows for CurYear: the year is the first four characters of timebz and the
            ' month its last two. Opening balance is yeje - (jfje - dfje) times the sign, so sign
            ' 1, yeje 500, jfje 200 and dfje 50 give 350. The fb part sums the same values for
            ' each mx_bh and month, with the sign taken from the code's first character.
            sSQL = " select t2.km_bh as kmdm,right(rtrim(t1.timebz),2)"
            sSQL = sSQL & " ,t1.yeje-(t1.jfje-t1.dfje)*(case when rtrim(t2.km_jd)='借' then 1 else -1 end) as qcye,0  "
            sSQL = sSQL & " ,t1.jfje*(case when rtrim(t2.km_jd)='借' then 1 else -1 end) as dye  "
            sSQL = sSQL & " ,t1.dfje*(case when rtrim(t2.km_jd)='借' then 1 else -1 end) as jye "
            sSQL = sSQL & " ,0  "
            sSQL = sSQL & " ,0  "
            sSQL = sSQL & " from zb t1 left join kmb t2 on t1.km_id=t2.km_id "
            sSQL = sSQL & " where left(t1.timebz,4)=" & CurYear & " "
            sSQL = sSQL & " union all select t2.mx_bh,right(rtrim(t1.timebz),2),sum(t1.yeje-(t1.jfje-t1.dfje)*(case when left(t2.mx_bh,1)='1' or left(t2.mx_bh,1)='4' then 1 else -1 end)),0 "
            sSQL = sSQL & ",sum(t1.jfje*(case when left(t2.mx_bh,1)='1' or left(t2.mx_bh,1)='4' then 1 else -1 end)) "
            sSQL = sSQL & ",sum(t1.dfje*(case when left(t2.mx_bh,1)='1' or left(t2.mx_bh,1)='4' then 1 else -1 end)) "
            sSQL = sSQL & ",0 "
            sSQL = sSQL & ",0 "
            sSQL = sSQL & "from fb t1 "
            sSQL = sSQL & " inner join mxb t2 on t1.mx_id=t2.mx_ID where  left(t1.timebz,4)=" & CurYear & "  "
            sSQL = sSQL & " group by t2.mx_bh,right(rtrim(t1.timebz),2) "
            sSQL = sSQL & " order by 1,2"
        Else
            ' Only rows whose timebz ends in 01 are read, so just one opening balance per code for
            ' CurYear is exported.
            sSQL = " select t2.km_bh as kmdm,"
            sSQL = sSQL & " yeje-(jfje-dfje)*(case when rtrim(t2.km_jd)='借' then 1 else -1 end) as qcye,0  "
            sSQL = sSQL & " from zb t1 left join kmb t2 on t1.km_id=t2.km_id "
            sSQL = sSQL & " where left(timebz,4)=" & CurYear & " and right(rtrim(timebz),2)='01' "
            sSQL = sSQL & " union all select t2.mx_bh,sum(yeje-(jfje-dfje)*(case when left(t2.mx_bh,1)='1' or left(t2.mx_bh,1)='4' then 1 else -1 end)),0 from fb t1 "
            sSQL = sSQL & " inner join mxb t2 on t1.mx_id=t2.mx_ID where  left(timebz,4)=" & CurYear & " and right(rtrim(timebz),2)='01' "
            sSQL = sSQL & " group by t2.mx_bh "
            sSQL = sSQL & " order by 1"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer
        Dim sSQL As String

        OnTranGLVoucher = False

        sSQL = ""
        ' One row per pzkmxb line, joined to its pzk header. The code is mx_bh when a detail
        ' exists, else km_bh. Rows with km_id 0 are dropped, and the filter keeps months BegPeriod
        ' to EndPeriod of CurYear. Sorting by month, pzlx, pzh and date keeps each voucher's lines
        ' together.
        sSQL = " select null,convert(varchar(10),fsrq,23),month(fsrq),t1.pzlx,t1.pzh,t1.fj ,"
        sSQL = sSQL & " case when t4.mx_bh is null then t3.km_bh else t4.mx_bh end as kmdm ,t2.zy,jfje,dfje ,0,0,'' "
        sSQL = sSQL & " from pzkmxb t2 left join pzk t1 on t1.lr_id=t2.lr_id left join kmb t3 on t2.km_id=t3.km_id "
        sSQL = sSQL & " left join mxb t4 on t2.mx_id=t4.mx_id "
        sSQL = sSQL & " where month(fsrq) between " & BegPeriod & " and " & EndPeriod & " and year(fsrq)=" & CurYear & " and t2.km_id<>0 "
        sSQL = sSQL & " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        ' A stop request after the last step still returns False, so OnExportOK is not reached.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True


    End Function

End Class
