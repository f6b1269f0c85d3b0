' Reads accounting sets (帐套) from a SQL Server instance and exports their financial data through
' the shared export class. Connecting lists candidate databases in one of two ways, depending on
' the load type, and builds one tree node per set; each node's Tag holds its DataRow. Selecting a
' node points the shared client at that database and reloads its years and periods. A transfer
' walks the checked leaf nodes, and for each one sets the connection and starts the base batch.
' Within a batch the export steps run in a fixed order, and the class fields copied at the start
' of OnMyTranProc carry the year and period range through them.
Imports CommLib

Public Class frmQY3eSQL

    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Declared here but never read or written in this class.
    ''' </summary>
    Private m_vBegDate() As Date '各帐套启用日期
    ''' <summary>
    ''' Connection string for the currently selected or processed account database; OnLoadYear and
    ''' OnLoadPeriod depend on it, so it must be set before they run.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' DataRow of the current account, taken from a tree node's Tag; its column 2 holds the
    ''' database name.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' List returned by xSQL_FindDB; element 0 is a DataTable whose first column holds database
    ''' names.
    ''' </summary>
    Private SvAcct As New ArrayList
    ''' <summary>
    ''' Never assigned anything but 0 in this class, so every export that passes it receives 0.
    ''' </summary>
    Private iMaxProjectCount As Integer

    #Region "=================基本方法==============================="
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing, then again below with the configured form info
        ' once SQL Server and the financial export have been set as the only choices.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = (New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer})
        mFormInfo.IntArrExportInfo = (New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin})
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        '默认数据库类型
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' No search items are offered; the list is always empty.
        Dim sTmp As New ArrayList
        Return sTmp
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Does nothing and returns the default False.
        On Error GoTo Err

        Exit Function
Err:
    End Function

    '装载帐套信息
    Public Function OnLoadAcct() As DataTable
        ' Returns Nothing on every failure path: an empty Sys_Zt lookup, an empty union result, or
        ' a runtime error. OnLoadTree treats Nothing as having nothing to show.
        On Error GoTo Err
        Dim iCounts As Integer
        Dim PAcct As DataTable
        Dim dt As DataTable = Nothing
        OnLoadAcct = dt

        ' The connection goes to master, either by server name or by IP, instance and port, so
        ' that one query can reach every account database.
        Dim sConn As String
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "Sys_Zt", 0)
        ' The number of databases in which xSQL_FindDB found Sys_Zt; a query branch is built for
        ' each one.
        iCounts = DirectCast(SvAcct(0), DataTable).Rows.Count
        PAcct = New DataTable
        PAcct.TableName = "AcctData"
        PAcct.Columns.Add("ZtBh")
        PAcct.Columns.Add("ZtName")
        PAcct.Columns.Add("Database")
        PAcct.Columns.Add("ServerName")
        PAcct.Columns.Add("DBType")
        ' The column layout is shared with OnLoadAcctMore, and callers index it by position: 2 is
        ' Database, 5 is DispName (node text) and 6 is CustName.
        PAcct.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        PAcct.Columns.Add("DispName")
        PAcct.Columns.Add("CustName")
        If iCounts > 0 Then
            Dim SQL As String = ""
            For i As Integer = 0 To iCounts - 1
                If i <> 0 Then
                    SQL += vbCrLf + " Union All " + vbCrLf
                End If
                ' Each branch tags its rows with its database name as column 0 and qualifies the
                ' table as [db].dbo.Sys_Zt. For two databases the result is "select 'A', Ztdm,
                ' ZtMc, Dwmc FROM [A].dbo.Sys_Zt Union All select 'B', … FROM [B].dbo.Sys_Zt order
                ' by 1".
                SQL = SQL & "  select distinct '" & DirectCast(SvAcct(0), DataTable).Rows(i).Item(0) & "', Ztdm"
                SQL += ", ZtMc"
                SQL += ", Dwmc"
                SQL = SQL & " FROM [" & DirectCast(SvAcct(0), DataTable).Rows(i).Item(0) & "].dbo.Sys_Zt"
            Next
            SQL += " order by 1"

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = SQL
            dt = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                ModPub.MsgBox("无企友3e财税一体化管理软件帐套!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            Dim rowDB As DataRow
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Rows with an empty database name are skipped.
                If CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then

                    rowDB = PAcct.NewRow
                    rowDB.Item("ZtBh") = CommLib.clsComm.xFormat(dt.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    rowDB.Item("ZtName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    rowDB.Item("Database") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    rowDB.Item("ServerName") = cobServer.Text
                    rowDB.Item("DBType") = m_DataBaseType
                    ' The display text joins Ztdm and ZtMc with "|"; iniTranPar later splits the
                    ' node text on this character.
                    rowDB.Item("DispName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(dt.Rows(i).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    rowDB.Item("CustName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    PAcct.Rows.Add(rowDB)
                End If
            Next
            Return PAcct
        Else
            ModPub.MsgBox("无企友3e财税一体化管理软件帐套!", MsgBoxStyle.Critical, "")
        End If
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '装载帐套信息
    Public Function OnLoadAcctMore() As DataTable
        ' Finds account databases by structure rather than by a lookup table: a database counts
        ' only if it has a user table named PZ_MAIN.
        On Error GoTo Err
        Dim PAcct As DataTable
        Dim SQL As String
        Dim sConn As String
        Dim CurDb As DataTable
        Dim dt As DataTable = Nothing
        OnLoadAcctMore = dt

        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        SQL = " Select name "
        SQL += " from sysdatabases "
        ' System and sample databases are excluded by an upper-cased name comparison.
        SQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        SQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SQL
        CurDb = mFormInfo.MyP8Client.GetDataTable
        SQL = ""
        If IsNothing(CurDb) OrElse CurDb.Rows.Count = 0 Then
            ModPub.MsgBox("无企友3e财税一体化管理软件帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To CurDb.Rows.Count - 1
            If SQL <> "" Then
                SQL += vbCrLf + "union all" + vbCrLf
            End If
            ' Each database contributes its own name twice, and only when its sysobjects holds a
            ' user table PZ_MAIN; databases without that table add no row to the union.
            SQL = SQL & " select '" & CommLib.clsComm.xFormat(CurDb.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' n1"
            SQL = SQL & ",'" & CommLib.clsComm.xFormat(CurDb.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' n2"
            SQL = SQL & " from [" & CommLib.clsComm.xFormat(CurDb.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "].dbo.sysobjects "
            SQL += " where upper(name) like 'PZ_MAIN' and type ='U'"
        Next
        If SQL <> "" Then
            SQL += " order by 1"
        End If
        If SQL = "" Then
            ModPub.MsgBox("无企友3e财税一体化管理软件帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SQL
        dt = mFormInfo.MyP8Client.GetDataTable

        PAcct = New DataTable
        PAcct.TableName = "AcctData"
        PAcct.Columns.Add("ZtBh")
        PAcct.Columns.Add("ZtName")
        PAcct.Columns.Add("Database")
        PAcct.Columns.Add("ServerName")
        PAcct.Columns.Add("DBType")
        PAcct.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        PAcct.Columns.Add("DispName")
        PAcct.Columns.Add("CustName")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无企友3e财税一体化管理软件帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim rowDB As DataRow
        For i As Integer = 0 To dt.Rows.Count - 1
            If CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                rowDB = PAcct.NewRow
                ' The code is the row's position, zero-padded to three digits: the third row gets
                ' "003" and DispName "003|dbname". Skipped empty rows still use up a number.
                rowDB.Item("ZtBh") = Format(i + 1, "000")
                rowDB.Item("ZtName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                rowDB.Item("Database") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                rowDB.Item("ServerName") = cobServer.Text
                rowDB.Item("DBType") = m_DataBaseType
                rowDB.Item("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                rowDB.Item("CustName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                PAcct.Rows.Add(rowDB)
            End If
        Next
        Return PAcct
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The base is cleared first; the year range is then refilled from the selected database, which
    ''' means m_sConn must already point to it.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim dtYear As DataTable
        Dim sSql As String
        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err
        sSql = ""
        sSql = "SELECT distinct kjnd"
        sSql += " FROM dbo.pz_main"
        sSql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtYear = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The query is sorted ascending, so iEndYear takes the smallest kjnd and iStartYear
            ' the largest. For values A < B < C the base receives (A, C).
            iEndYear = dtYear.Rows(0).Item(0)
            iStartYear = dtYear.Rows(dtYear.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iEndYear, iStartYear)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Fills the period list with the distinct kjqj values of mFormInfo.iBegYear, in ascending
    ''' order. If none exist, an empty list is passed to the base after the message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim dtPeriod As DataTable
        Dim sSql As String
        Dim iStartPeriod As Long
        Dim iEndPeriod As Long
        Dim arrTmp As New ArrayList
        MyBase.OnLoadPeriod(Nothing)

        sSql = ""
        iStartPeriod = 0
        iEndPeriod = 0
        ' CurYear is overwritten here as well as in OnMyTranProc.
        CurYear = mFormInfo.iBegYear

        sSql = "SELECT distinct kjqj"
        sSql += " FROM dbo.pz_main where kjnd=" & CurYear
        sSql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtPeriod) OrElse dtPeriod.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To dtPeriod.Rows.Count - 1
                arrTmp.Add(dtPeriod.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrTmp)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim tmpNode As TreeNode
        Dim vPAcct As DataTable

        On Error GoTo Err
        ' The database type is refreshed from the form info before the tree is rebuilt.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)
        vPAcct = Nothing
        ' The load type picks the discovery method: Acct reads Sys_Zt tables, and AcctMore scans
        ' every database for PZ_MAIN.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vPAcct = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vPAcct = OnLoadAcctMore()
        End If
        If IsNothing(vPAcct) Then Exit Sub

        For i As Integer = 0 To vPAcct.Rows.Count - 1
            ' Column 5 (DispName) becomes the node text, and the whole DataRow is stored in Tag so
            ' the account details can be recovered later.
            tmpNode = TVItems.Nodes.Add(vPAcct.Rows(i)(5))
            '可以通过Tag取回行对象，即清楚了对象的所有信息
            tmpNode.Tag = vPAcct.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Only nodes tagged with a DataRow are accounts. For those, the per-account connection is
    ''' built first, because OnLoadYear and OnLoadPeriod both query through m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSql As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)

            ' Column 6 is CustName.
            txtCustName.Text = vAcct.Item(6)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. Each checked leaf carrying a DataRow is processed through
    ''' iniTranPar, and every other node is searched recursively. The returned flag reflects only
    ''' this level; recursive results are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each mNode As TreeNode In e.Nodes
            If mNode.Checked AndAlso mNode.Nodes.Count = 0 AndAlso mNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                '设置转换参数
                iniTranPar(mNode)
            Else
                GetNode(mNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account for export and then starts the base batch for it, so accounts are
    ''' exported one after another in tree order.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        If InStr(e.Text, "|") > 0 Then
            ' The company name is the part after the first "|": "001|Name" gives "Name". Text
            ' without "|" is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()


    End Function

    ''' <summary>
    ''' Stops before doing anything if the base input check fails. Otherwise it creates the progress
    ''' bar, sizes it from the step object, and runs every checked account before signalling the end
    ''' of the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim proStep As p8Form.clsProStep
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        ' The progress object is stored in the form info and in pAvi, and each export step below
        ' advances it.
        mFormInfo.TranPgr = pAvi
        proStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)

        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Copies the year, the period range and the export path from base state into fields, so that
    ''' every step in this run uses the same values.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        '导出信息
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1; for periods 3 to 5 that is 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "-", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        '财务信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function


    ''' <summary>
    ''' 导出期间信息
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '参数类型
    Private Function OnTranProjectType() As Boolean
        ' Passes an empty query to the export class and resets iMaxProjectCount to 0 before the
        ' later steps read it.
        Dim sSql As String = ""
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    '参数
    Private Function OnTranProject() As Boolean
        ' Passes an empty query, as the project type step does.
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function


    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        ' The fifth column is the constant 0.
        sSql = "select kmdm,kmmc,kmlb,yefx,0"
        sSql += " FROM dbo.zh_kjkm  "
        sSql += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function


    ''' <summary>
    ''' A class-level field, used below as the loop counter over periods.
    ''' </summary>
    Dim i As Integer
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        ' When OnIsZZGLBal is true, one export call is made per period with an empty query.
        ' Otherwise the balances come from a single query of ye_qc on zh_kjkm.
        If ClsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = ""

                ' The boolean argument is False only for the first period: for periods 3 to 5 it
                ' is False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            sSql = "Select kmdm,ye_qc,0"
            sSql += " From dbo.zh_kjkm "
            sSql += " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = ""
        ' Joins pz_main to its pz_mx lines on pzid. ISNULL turns missing debit or credit amounts
        ' into 0, and the padding columns fill the export's fixed layout.
        sSql = "SELECT '',a.pzrq,a.kjqj,a.pzlx,a.pzh,0,b.kmdm,b.zy,ISNULL(b.jfje,0),ISNULL(b.dfje,0),0,0,'' "
        sSql += " FROM dbo.pz_main a,dbo.pz_mx b "
        ' BETWEEN includes both ends: with BegPeriod 1 and EndPeriod 3, periods 1, 2 and 3 are
        ' exported.
        sSql += " WHERE a.pzid=b.pzid and a.kjnd=" & CurYear & " and  a.kjqj between " & BegPeriod & " and " & EndPeriod
        ' Sorted by kjqj, then pzlx, then pzh (columns 3, 4 and 5).
        sSql += " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number before the lookup in the list of selected file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region

End Class
