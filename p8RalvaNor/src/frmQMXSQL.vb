' Exports accounting data from SQL Server account databases through the p8Form base form.
' OnLoadTree finds account sets in one of two ways and shows each one as a tree node. The node's
' Tag holds its AcctData row. When a node is picked, OnLoadTreeItem points the shared client at
' that database and reloads its years and then its periods from KJSNDA. OnTranProc visits every
' checked node. For each node, iniTranPar resets the shared fields (vAcct, mDBName, m_sConn and
' the client connection) before the base batch runs. OnMyTranProc then runs the selected OnTran*
' steps in a fixed order, using CurYear, BegPeriod, EndPeriod and pAvi as shared state.
Imports CommLib

Public Class frmQMXSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form. Its MyP8Client is the single database client used by every
    ''' query here. Its ConnectionString is switched between master and the selected account
    ''' database, so each query runs against whatever was assigned last.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the selected account database. It is set in OnLoadTreeItem and
    ''' iniTranPar, and OnLoadYear and OnLoadPeriod read it.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' AcctData row behind the current node. Column 2 holds the database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Copy of the form's database type, stored in the DBType column of each AcctData row.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress object created in OnTranProc and shared by every OnTran* step. When its xStoped
    ''' flag is set, a step returns False before adding its progress step.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr() As ArrayList = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String


    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form at the start of OnMyTranProc.
    ''' They filter the balance and voucher queries.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer


    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Result of xSQL_FindDB. Element 0 is read as a DataTable whose first column names the
    ''' databases that hold TPABAA.
    ''' </summary>
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports. If
    ''' the project-type step is not selected, it keeps its earlier value, which starts at 0.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim i As Integer

    ''' <summary>
    ''' Calls the base with Nothing first. It then sets SQL Server as the only database type and
    ''' financial data as the only export info, and calls the base again with the filled settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin _
                                                     }

        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Always returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Both the normal path and the error path end at ProcError, so this returns False for any
    ''' StartPara.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ProcError
ProcError:
        Return False
    End Function
    ''' <summary>
    ''' Finds account sets by querying every database that xSQL_FindDB reports as holding TPABAA.
    ''' Returns an AcctData table, or Nothing when none are found or an error occurs.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo ProcError
        Dim vData As DataTable = Nothing
        Dim rData As DataTable = Nothing
        Dim sConnMaster As String = ""
        Dim sCommand As String = ""
        Dim RecordCount As Integer
        Dim dt As DataTable
        Dim dr As DataRow

        Dim j As Integer

        ' bolConWithServer chooses the address: the server name from cobServer, or the IP,
        ' instance and port fields. Both connect to master.
        If bolConWithServer Then
            sConnMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConnMaster

        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "TPABAA", 0)

        RecordCount = CType(SvAcct(0), DataTable).Rows.Count
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If RecordCount > 0 Then
            sCommand = ""
            ' Builds one UNION ALL query with one branch per database. Each branch tags its rows
            ' with the database name as column 0. For databases A and B the query is: select
            ' distinct 'A',... FROM [A].dbo.TPABAA Union All select distinct 'B',... FROM
            ' [B].dbo.TPABAA order by 1.
            For i As Integer = 0 To RecordCount - 1
                If i <> 0 Then sCommand += vbNewLine + " Union All " + vbNewLine
                ' Single quotes are doubled so a database name stays a valid string literal.
                ' Closing brackets are doubled two lines down for the same reason inside the
                ' bracketed identifier.
                sCommand &= " select distinct '" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(i)(0)), "'", "''") & "',BAA001 AS 公司编号 "
                sCommand += ",BAA002 AS 公司全称"
                sCommand += ", BAA902 AS 录入时间"  '不需要 
                sCommand &= " FROM [" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(i)(0)), "]", "]]") & "].dbo.TPABAA "
            Next
            ' ORDER BY 1 applies to the whole union, so the rows are sorted by database name.
            sCommand += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = sConnMaster
            mFormInfo.MyP8Client.CommandText = sCommand
            vData = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无启明星财务软件帐套信息!", MsgBoxStyle.Information, "")
                ' rData is never assigned, so every failure path returns Nothing. OnLoadTree
                ' treats Nothing as nothing to show.
                Return rData
            End If
            ' Result column 0 becomes Database, column 1 becomes ZtBh and column 2 becomes ZtName.
            ' Rows with an empty database name are skipped. DispName is "ZtBh|ZtName", which
            ' iniTranPar later splits on "|".
            For j = 0 To vData.Rows.Count - 1
                If CommLib.clsComm.xFormat(vData.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    dr = dt.NewRow()
                    dr("ZtBh") = CommLib.clsComm.xFormat(vData.Rows(j)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dr("ZtName") = CommLib.clsComm.xFormat(vData.Rows(j)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dr("Database") = CommLib.clsComm.xFormat(vData.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    ' ServerName is taken from cobServer even when the connection was made by IP.
                    dr("ServerName") = cobServer.Text
                    dr("DBType") = m_DataBaseType
                    dr("DispName") = CommLib.clsComm.xFormat(vData.Rows(j)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(vData.Rows(j)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dt.Rows.Add(dr)
                End If
            Next

            Return dt
        Else
            CommLib.ModPub.MsgBox("无启明星财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Return rData
        End If


ProcError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return rData

    End Function


    ''' <summary>
    ''' Second discovery mode. It lists the user databases from sysdatabases, then keeps only the
    ''' ones that contain a user table named KJSNUA.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo ProcError
        Dim AllDBDT As DataTable = Nothing
        Dim AcctDT As DataTable = Nothing
        Dim rData As DataTable = Nothing
        Dim sConnMaster As String = ""
        Dim sCommand As String = ""
        Dim dr As DataRow

        Dim j As Integer
        '获取所有数据库名
        If bolConWithServer Then
            sConnMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If


        '获取所有帐套
        sCommand = " Select name "
        sCommand += " from sysdatabases "
        ' Leaves out the listed system and sample databases, compared by upper-case name.
        sCommand += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sCommand += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConnMaster
        mFormInfo.MyP8Client.CommandText = sCommand
        AllDBDT = mFormInfo.MyP8Client.GetDataTable()

        sCommand = ""
        If IsNothing(AllDBDT) OrElse AllDBDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无启明星财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return rData
        End If

        ' Each branch returns the database name twice (n1, n2), but only if that database's
        ' sysobjects has a user table whose upper-cased name matches KJSNUA. The pattern has no
        ' wildcard, so LIKE works as an equality test here. A database without the table adds no
        ' row.
        For j = 0 To AllDBDT.Rows.Count - 1
            If sCommand <> "" Then
                sCommand += vbNewLine & "union all"
                sCommand += vbNewLine
            End If
            sCommand &= " select '" & Replace(CommLib.clsComm.xFormat(AllDBDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sCommand &= ",'" & Replace(CommLib.clsComm.xFormat(AllDBDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sCommand &= " from [" & Replace(CommLib.clsComm.xFormat(AllDBDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sCommand += " where upper(name) like 'KJSNUA' and type ='U'"

        Next
        If sCommand <> "" Then
            sCommand += " order by 1"
        End If

        If sCommand = "" Then
            CommLib.ModPub.MsgBox("无启明星财务软件帐套信息！", MsgBoxStyle.Information, "")
            Return rData
        End If
        mFormInfo.MyP8Client.ConnectionString = sConnMaster
        mFormInfo.MyP8Client.CommandText = sCommand
        AcctDT = mFormInfo.MyP8Client.GetDataTable()

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        ' The empty table built above is discarded here, and Nothing is returned when no database
        ' matched.
        If IsNothing(AcctDT) OrElse AcctDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无天畅财务帐套!", MsgBoxStyle.Information, "")
            Return rData
        End If
        ' ZtBh is a three-digit number from the row's position in the sorted result. For example,
        ' j = 2 gives "003" and DispName "003|dbname". Adding or removing a database can change
        ' the numbers of the databases after it.
        For j = 0 To AcctDT.Rows.Count - 1
            If CommLib.clsComm.xFormat(AcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                dr = dt.NewRow()
                dr("ZtBh") = Format(j + 1, "000")
                dr("ZtName") = CommLib.clsComm.xFormat(AcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dr("Database") = CommLib.clsComm.xFormat(AcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dr("ServerName") = cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("DispName") = Format(j + 1, "000") & "|" & CommLib.clsComm.xFormat(AcctDT.Rows(j)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dt.Rows.Add(dr)
            End If
        Next
        Return dt
ProcError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return rData

    End Function
    ''' <summary>
    ''' Reads the distinct first four characters of NDA003 from the selected database, sorted
    ''' ascending. The first row becomes the start year and the last row the end year. For example,
    ''' 2019, 2020 and 2021 give OnLoadYear(2019, 2021).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sCommand As String
        Dim iDBYear, iCurYear As Integer

        ' The base is reset with (0, 0) before the query. If no rows come back, iDBYear and
        ' iCurYear stay 0 and the base receives (0, 0) again.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ProcError
        sCommand = ""

        'V2.00 2009.01.17
        sCommand = "Select DISTINCT LEFT(NDA003, 4)"
        sCommand += " from dbo.KJSNDA"
        sCommand += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sCommand
        Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The year text is converted to Integer implicitly. A non-numeric value raises an
            ' error that goes to ProcError.
            iDBYear = vData.Rows(0)(0)
            iCurYear = vData.Rows(vData.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iDBYear, iCurYear)
        ' Returning Nothing from a Boolean function gives False.
        Return Nothing
ProcError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses mFormInfo.iBegYear as the year. Reads the distinct characters 5–6 of NDA003 (the month)
    ''' for that year and passes them to the base. For example, NDA003 "20210315" counts as year
    ''' 2021, month "03".
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim vData As DataTable
        Dim sCommand As String
        Dim iBegPeriod, iEndPeriod As Long
        Dim varArray As New ArrayList

        sCommand = ""
        iBegPeriod = 0
        iEndPeriod = 0
        CurYear = mFormInfo.iBegYear
        'V2.00 2009.01.17
        sCommand = "select distinct substring(NDA003, 5, 2) "
        ' The year is appended as a number and compared with the LEFT text, so SQL Server converts
        ' the types implicitly.
        sCommand += " FROM dbo.KJSNDA where LEFT(NDA003, 4)=" & CurYear
        sCommand += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sCommand
        vData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For j As Integer = 0 To vData.Rows.Count - 1
                varArray.Add(vData.Rows(j)(0))
            Next

        End If


        MyBase.OnLoadPeriod(varArray)
        Return Nothing
    End Function
    ''' <summary>
    ''' m_eLoadType chooses the discovery method. Any other value leaves dt as Nothing, and the
    ''' method exits with an empty tree.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim Node As TreeNode
        On Error GoTo ProcError
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)

        Dim dt As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If dt Is Nothing Then Exit Sub
        For j As Integer = 0 To dt.Rows.Count - 1
            ' Column 5 is DispName. The whole row goes in Tag so later code can read the database
            ' name from column 2.
            Node = TVItems.Nodes.Add(dt.Rows(j)(5))
            Node.Tag = dt.Rows(j)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub

ProcError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. Years are loaded before periods because
    ''' OnLoadPeriod queries by mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim systemDate As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)


        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. A checked leaf tagged with a DataRow is exported at once through
    ''' iniTranPar. Every other node is searched for children, so checked accounts are exported in
    ''' tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each o As TreeNode In e.Nodes
            If o.Checked AndAlso o.Nodes.Count = 0 AndAlso o.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(o)
            Else
                GetNode(o)
            End If
        Next

    End Function

    ''' <summary>
    ''' Prepares and runs the export for one account node. sCompanyName is the text after "|", so
    ''' "001|Main" gives "Main". Without "|" the whole trimmed text is used.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' m_sConn and the shared client are overwritten for every node, so each OnTranBatch call
        ' queries its own account database.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops with False if OnCheckInput fails. Otherwise it creates a single-bar progress object
    ''' and shares it through mFormInfo.TranPgr. It sizes the bar from clsProStep, exports every
    ''' checked account and finally calls OnTranBatchOK once.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Exports one account. It writes the define file, then the selected export types in a fixed
    ''' order: period, project type, project, account, balance, voucher. On the first failure it
    ''' returns False and OnExportOK is skipped.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOK As Boolean = False

        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bOK = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1. For example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then Exit Function
        pAvi.xAddStep()
        '查询取数
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then '0.期间定义
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then '4.科目 
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then '5.余额
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then '6.凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        mExportClass.OnExportOK()
        bOK = True
        Return bOK

    End Function
    ''' <summary>
    ''' Exports 12 monthly periods for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSqlcmd As String = ""
        Dim bOK As Boolean = False


        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then GoTo Line999
        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function

    ''' <summary>
    ''' No query is built here. An empty command text and a limit of 1 are passed to xExport_ToFile.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSqlcmd As String = ""
        Dim bOK As Boolean = False
        Dim drNew As DataRow

        iMaxProjectCount = 0

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSqlcmd, pAvi, False, 1L, "") Then Exit Function
        If pAvi.xStoped Then GoTo Line999
        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSqlcmd As String = ""
        Dim bOK As Boolean = False
        Dim drNew As DataRow


        '-----ProjectNo 1-项目代码
        '-----ProjectDescr 2-项目名称
        '-----TypeNo 3-项目分类

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSqlcmd, pAvi, False, 1L, "") Then Exit Function
        If pAvi.xStoped Then GoTo Line999
        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function



    '导入科目 
    Private Function OnTranAccount() As Boolean
        Dim sSqlcmd As String = ""
        Dim bOK As Boolean = False
        Dim i, j As Long
        Dim iAcctLevel As Integer

        bOK = False
        '查询取数
        '        AcctNo      1-科目代码
        'AcctName    2-科目名称
        'OrderIndex    3-序号
        'Flag &H4     4-余额方向(0:借,1:贷)
        'Flag &H2       5-期末调汇(0:不调,1:调汇)
        'Flag &H10       6-单位
        'Flag &H10       7-币种
        'Flag &H20000    8-是否末级(0:是,1:否)
        'Flag &H4        9-科目类型(0:资产,1:负债,2:费用)
        '待定  10-合计标志

        sSqlcmd = "SELECT distinct a.NBA001"               ' AcctNo      1-科目代码
        sSqlcmd += ",a.NBA004"               'AcctName    2-科目名称
        sSqlcmd += ",a.NBA007"                  'OrderIndex    3-序号
        sSqlcmd += ",a.NBA008"                    'Flag &H4     4-余额方向(0:借,1:贷)
        sSqlcmd += ",0 AS Expr2"                 'Flag &H2       5-期末调汇(0:不调,1:调汇)
        ' Gives the one-level-up row's NBA001, or an empty string when that row has NBA003 = 0.
        sSqlcmd += ",case when b.NBA003=0 then '' else b.NBA001 end"                     'Flag &H10       6-单位
        sSqlcmd += ",a.NBA003"                            'Flag &H10       7-币种
        ' Gives 0 when any other row with NBA003 > 0 has an NBA002 starting with a.NBA002, and 1
        ' otherwise. For example, '1001' with a row '100101' present gives 0.
        sSqlcmd += ",(select case when count(*)>0 then 0 else 1 end from KJSNBA where KJSNBA.NBA002 like a.NBA002+'%' and a.NBA002<>KJSNBA.NBA002 and KJSNBA.NBA003>0)"                 'Flag &H20000    8-是否末级(0:是,1:否)
        sSqlcmd += " FROM KJSNBA a,KJSNBA b  "
        sSqlcmd += " WHERE a.NBA003>0 and a.NBA002 like b.NBA002+'%' and a.NBA003=b.NBA003+1"
        sSqlcmd += " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSqlcmd, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then GoTo Line999
        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function

    ''' <summary>
    ''' When OnIsZZGLBal is true, runs one query per period from BegPeriod to EndPeriod. Otherwise
    ''' it exports only the opening balances.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSqlcmd As String = ""
        Dim bOK As Boolean = False

        bOK = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '到该期间的发生额。
            For i = BegPeriod To EndPeriod
                '上期末余额= 年初余额-年初余额方向+上期末累计发生额
                '上期末累计数量=上期末累计数量-年初累计子弹+上期末数量发生额
                '期末金额=期末金额+上期末余额
                '期末数量=期末

                sSqlcmd = " SELECT V.KMDM , MAX(V.QJ), SUM(V.NCYE)+SUM(V.JFLJJE-V.DFLJJE)*MAX(V.FX) , SUM(V.NCSL)+SUM(V.JFLJSL-V.DFLJSL)*MAX(V.FX) , SUM(V.DYJFLJJE) , SUM(V.DYDFLJJE) , SUM(V.DYJFLJSL) , SUM(V.DYDFLJSL) "
                sSqlcmd += " FROM ( "
                sSqlcmd += " SELECT  A.NFA001 AS KMDM, "
                sSqlcmd += CStr(i) + " AS QJ "
                sSqlcmd += " ,(A.NFA011-A.NFA012)*B.NBA008 AS NCYE "
                sSqlcmd += " ,0 AS NCSL "
                sSqlcmd += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSqlcmd += " ,0 AS DYJFLJJE ,0 AS DYDFLJJE ,0 AS DYJFLJSL ,0 AS DYDFLJSL "
                sSqlcmd += " ,B.NBA008 AS FX"
                sSqlcmd += " FROM KJSNFA A,KJSNBA B "
                sSqlcmd += " WHERE A.NFA001=B.NBA001 AND  A.NFA003=00 AND A.NFA002=" + CStr(CurYear)

                sSqlcmd += " UNION ALL "
                sSqlcmd += " SELECT  A.NFA001 AS KMDM, "
                sSqlcmd += CStr(i) + " AS QJ "
                sSqlcmd += " ,0 AS NCYE "
                sSqlcmd += " ,0 AS NCSL "
                sSqlcmd += " ,SUM(A.NFA011) AS JFLJJE ,SUM(A.NFA012) AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSqlcmd += " ,0 AS DYJFLJJE ,0 AS DYDFLJJE ,0 AS DYJFLJSL ,0 AS DYDFLJSL "
                sSqlcmd += " ,-2 AS FX"
                sSqlcmd += " FROM KJSNFA A,KJSNBA B "
                sSqlcmd += " WHERE A.NFA001=B.NBA001  AND A.NFA002=" + CStr(CurYear)
                ' Format pads the month. For example, i = 3 gives "NFA003<03", which covers months
                ' 01 and 02.
                sSqlcmd += " AND  A.NFA003>00 AND  A.NFA003<" + Format(i, "00")
                sSqlcmd += " GROUP BY A.NFA001"
                sSqlcmd += " UNION ALL "
                sSqlcmd += " SELECT  A.NFA001 AS KMDM, "
                sSqlcmd += CStr(i) + " AS QJ "
                sSqlcmd += " ,0 AS NCYE "
                sSqlcmd += " ,0 AS NCSL "
                sSqlcmd += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSqlcmd += " ,SUM(A.NFA011) AS DYJFLJJE ,SUM(A.NFA012) AS DYDFLJJE ,0 AS DYJFLJSL ,0 AS DYDFLJSL "
                sSqlcmd += " ,-2 AS FX"
                sSqlcmd += " FROM KJSNFA A,KJSNBA B "
                sSqlcmd += " WHERE A.NFA001=B.NBA001  AND A.NFA002=" + CStr(CurYear)
                sSqlcmd += " AND A.NFA003=" + Format(i, "00")
                sSqlcmd += " GROUP BY A.NFA001"
                sSqlcmd += " )V "
                sSqlcmd += " GROUP BY V.KMDM"
                sSqlcmd += " order by 1,2"


                ' The sixth argument is False only for the first period and True for each later
                ' one. The progress step is added once, after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSqlcmd, pAvi, i > BegPeriod, 1L, "") Then Exit Function
                If pAvi.xStoped Then GoTo Line999
            Next

        Else
            ' Per account, gives the code and the opening amount (NFA011 - NFA012) × NBA008 for
            ' CurYear, with a constant 0 in the third column.
            sSqlcmd = "SELECT A.NFA001"
            sSqlcmd += ",(A.NFA011-A.NFA012)*B.NBA008  "
            sSqlcmd += ",0"

            sSqlcmd += " FROM KJSNFA A,KJSNBA B "
            sSqlcmd += " WHERE A.NFA001=B.NBA001 AND  A.NFA003=00 AND A.NFA002=" + CStr(CurYear)
            sSqlcmd += " ORDER  BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSqlcmd, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then GoTo Line999

        End If

        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function

    ''' <summary>
    ''' Joins voucher detail KJSNDB to KJSNUA on NDB001 and to header KJSNDA on the NDB001/NDB002
    ''' pair. Column 2 rebuilds a yyyy-mm-dd date from the NDA003 characters.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim bOK As Boolean = False
        Dim sSqlcmd As String = ""


        bOK = False

        sSqlcmd = ""

        sSqlcmd = "SELECT NULL"
        sSqlcmd += ",LEFT(C.NDA003, 4) + '-' + SUBSTRING(C.NDA003, 5, 2) + '-' + RIGHT(C.NDA003, 2) AS EXPR2"
        sSqlcmd += ",MONTH(C.NDA003)"
        sSqlcmd += ",A.NUA002"
        sSqlcmd += ",B.NDB002"
        sSqlcmd += ",C.NDA004"
        sSqlcmd += ",B.NDB005"
        sSqlcmd += ",B.NDB004"
        ' NDB006 picks the amount column. With 1, NDB010 goes in the first amount column and the
        ' second gets 0. With -1 they swap, so NDB006 = -1 and NDB010 = 250 give 0 and 250. NDB014
        ' is split the same way.
        sSqlcmd += ",CASE WHEN B.NDB006=1 THEN ISNULL(B.NDB010,0) ELSE 0 END"
        sSqlcmd += ",CASE WHEN B.NDB006=-1 THEN ISNULL(B.NDB010,0) ELSE 0 END"
        sSqlcmd += ",CASE WHEN B.NDB006=1 THEN ISNULL(B.NDB014,0) ELSE 0 END"
        sSqlcmd += ",CASE WHEN B.NDB006=-1 THEN ISNULL(B.NDB014,0) ELSE 0 END"
        sSqlcmd += ",C.NDA009 " 'V4.0 增加
        sSqlcmd += " FROM KJSNUA A,KJSNDB B,KJSNDA C  "
        ' Limited to the months BegPeriod to EndPeriod of CurYear, and sorted by month, NUA002 and
        ' NDB002, so vouchers come out in period order.
        sSqlcmd += " WHERE A.NUA001=B.NDB001 AND B.NDB002=C.NDA002 AND B.NDB001=C.NDA001 AND YEAR(C.NDA003)=" + CStr(CurYear) + " AND MONTH(C.NDA003) BETWEEN " + CStr(BegPeriod) + " AND " + CStr(EndPeriod) + "    ORDER BY 3,4,5  "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSqlcmd, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then GoTo Line999
        pAvi.xAddStep()
        bOK = True

Line999:
        Return bOK
    End Function
    ''' <summary>
    ''' True when the given type, converted by Val, is contained in
    ''' mclsExportFileType.mArrExportFileType, the list of selected export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean


        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
