' Finds SQL Server databases that contain a TJERPLITE6_DATA table, shows them as account nodes,
' and writes their periods, accounts, balances and vouchers through mExportClass. OnLoadTree lists
' the databases from the master catalog, and each node carries an AcctData DataRow. Selecting a
' node points m_sConn at that database and reloads its years, periods and company name. On
' transfer, OnTranProc walks the checked nodes; for each one, iniTranPar re-targets the shared
' client and starts the base batch, and OnMyTranProc writes the define file and then each enabled
' export in a fixed order. Connection, year and period state live in fields that these calls
' share.
Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Imports p8Form
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand


Public Class frmTJSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the SQL Server-only setup and the shared MyP8Client; every query here overwrites its
    ''' ConnectionString and CommandText before running.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm()
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string of the selected account database, built by OnLoadTreeItem or iniTranPar
    ''' and read by OnLoadYear, OnLoadPeriod and OnGet_DWMC, so it must be set before those run.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' AcctData row of the current node; its column 2 is the Database name.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    Private pAvi As clsProgress
    Private m_dbArr() As Collections.ArrayList = Nothing
    Private sBegDate As String, sEndDate As String
    ''' <summary>
    ''' BegPeriod and EndPeriod are copied from the base form in OnMyTranProc, and CurYear is copied
    ''' there too and also set by OnLoadPeriod; together they bound every export query.
    ''' </summary>
    Private strDate As String, CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    ''' <summary>
    ''' Set to zero by OnTranProjectType and then passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Private iExportInfo As Collections.ArrayList, iMaxProjectCount As Integer
    ''' <summary>
    ''' The class-level i is the loop counter of OnTranGLBal's per-period loop, not a local.
    ''' </summary>
    Private i As Integer, sBegPeriod As String

    ''' <summary>
    ''' The base start runs first with Nothing, then again once mFormInfo is restricted to SQL
    ''' Server collection and financial export info; m_DataBaseType mirrors the chosen type for the
    ''' account rows.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New Collections.ArrayList
    End Function


    ''' <summary>
    ''' Automatic search is not supported here, so this returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Return False
L0:
    End Function

    ''' <summary>
    ''' Works in two passes on master: first it lists the user databases the login can open, then it
    ''' keeps those holding TJERPLITE6_DATA. Returns Nothing when either pass finds none or an error
    ''' occurs.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim dt As DataTable = Nothing, dt1 As DataTable = Nothing
        Dim dtReturn As DataTable
        dtReturn = dt
        Dim sConn As String
        ' bolConWithServer chooses between the named server box and the IP, instance and port
        ' boxes; the same choice is repeated wherever a connection string is built.
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim sSQL As String
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' System and sample databases, and those the login cannot open (an offline one), are
        ' excluded; UPPER makes the match case-insensitive.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') and has_dbaccess(name) = 1 "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt1 = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            MsgBox("无天健财务软件帐套信息!", MsgBoxStyle.Information)
            Return dtReturn
        End If


        Dim i As Integer
        For i = 0 To dt1.Rows.Count - 1
            If sSQL <> "" Then
                sSQL = sSQL & vbCrLf & " union all "
            End If
            ' Each name goes in once as a literal, with quotes doubled, and once as a bracketed
            ' identifier, with ] doubled. For databases A and B the query reads "select 'A' n1,...
            ' from [A].dbo.sysobjects where ... union all select 'B' ...", and a database yields a
            ' row only if it has that user table.
            sSQL = sSQL & " select '" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString), "'", "''") & "' n3"
            sSQL = sSQL & " from [" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            sSQL = sSQL & " where upper(name) ='TJERPLITE6_DATA' and type ='U'"
        Next
        If sSQL <> "" Then
            ' A single ORDER BY after the last union member sorts the whole combined result by
            ' database name.
            sSQL = sSQL & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        ' Builds the AcctData schema that OnLoadTree, OnLoadTreeItem and iniTranPar read; the
        ' database name fills ZtName, Database and DispName alike.
        OnLoadAcctMore = New DataTable
        OnLoadAcctMore.TableName = "AcctData"
        OnLoadAcctMore.Columns.Add("ZtBh")
        OnLoadAcctMore.Columns.Add("ZtName")
        OnLoadAcctMore.Columns.Add("Database")
        OnLoadAcctMore.Columns.Add("ServerName")
        OnLoadAcctMore.Columns.Add("DBType")
        OnLoadAcctMore.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        OnLoadAcctMore.Columns.Add("DispName")
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("无天健财务软件帐套信息!", MsgBoxStyle.Information)
            Return dtReturn
        End If
        Dim vRow As Data.DataRow
        For i = 0 To dt.Rows.Count - 1
            If CommLib.clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString) <> "" Then
                vRow = OnLoadAcctMore.NewRow
                ' The number comes from row position, so row 0 gives "001" and DispName
                ' "001|name"; iniTranPar later splits this text on "|".
                vRow("ZtBh") = Format(i + 1, "000")
                vRow("ZtName") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString)
                vRow("Database") = CommLib.clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString)
                vRow("ServerName") = Me.cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString)
                OnLoadAcctMore.Rows.Add(vRow)
            End If
        Next
        Exit Function
' Any runtime error shows its description and returns Nothing, which leaves the tree empty.
L0:
        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dtReturn
    End Function

    ''' <summary>
    ''' Resets the base year range with (0, 0), then sets it from AccountPeriod. Years are
    ''' ascending, so the first row is the earliest and the last row the latest: 2019, 2020, 2021
    ''' gives (2019, 2021).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim TmpYear As Integer, TmpEndYear As Integer
        Dim bolRet As Boolean

        Call MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim sSQL As String
        sSQL = "SELECT distinct 会计年度"
        sSQL = sSQL & " FROM AccountPeriod"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            GoTo L0
        End If
        TmpYear = dt.Rows(0).Item(0)
        TmpEndYear = dt.Rows(dt.Rows.Count - 1).Item(0)
        Call MyBase.OnLoadYear(TmpYear, TmpEndYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Loads the distinct periods of mFormInfo.iBegYear, ascending, into the list given to the base
    ''' form; CurYear is set here as a side effect.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String = ""
        Dim dtPeriod As DataTable = Nothing, dtBegPeriod As DataTable = Nothing
        Dim accPeriod As ArrayList = New ArrayList

        CurYear = mFormInfo.iBegYear
        sSQL = "SELECT distinct 会计期间"
        sSQL = sSQL & " FROM AccountPeriod"
        sSQL = sSQL & " where 会计年度 = " & CurYear
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtPeriod = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtPeriod) OrElse dtPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            GoTo L0
        Else
            Dim i As Integer
            For i = 0 To dtPeriod.Rows.Count - 1
                accPeriod.Add(dtPeriod.Rows(i).Item(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(accPeriod)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per account database, then selects the first node so that
    ''' its years and periods load.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        'load database
        Dim dt As DataTable = Nothing
        dt = OnLoadAcctMore()
        Dim i As Integer
        Dim rNode As TreeNode
        ' OnLoadAcctMore returns Nothing when no account is found or it fails.
        If IsNothing(dt) Then Exit Sub
        For i = 0 To dt.Rows.Count - 1
            rNode = Me.TVItems.Nodes.Add(dt.Rows(i).Item("DispName"))
            ' OnLoadTreeItem and GetNode both identify account nodes by their DataRow tag.
            rNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        CommLib.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' The connection string must be built first, because the year, period and company queries all
    ''' use m_sConn. Periods load after years because OnLoadPeriod reads mFormInfo.iBegYear; nodes
    ''' without a DataRow tag are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sSQL As String
        If TypeOf e.Tag Is DataRow Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)

            ' When the company query returns empty or fails, the node text, such as "001|dbname",
            ' becomes the customer name.
            If OnGet_DWMC() = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGet_DWMC()
            End If
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively and exports each checked leaf node whose tag is a DataRow; other
    ''' nodes are searched below. The return value is only True when a match is found at this level,
    ''' and the results of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vNode As TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked = True AndAlso vNode.Nodes.Count = 0 _
            AndAlso vNode.Tag.GetType Is GetType(Data.DataRow) Then
                GetNode = True
                Call iniTranPar(vNode)

            Else

                Call GetNode(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Re-targets the shared client at one account database and runs the base batch for it; it is
    ''' called once per checked node.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        ' The company name is the text after "|": "001|TJ2021" gives "TJ2021".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call Me.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if the base input check fails. Otherwise it creates a one-bar progress whose step
    ''' count comes from clsProStep, exports every checked account, and then finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim clsProSteps As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(clsProSteps.OnGetSetp)

        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the selected export file types contain this type's numeric value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the year, period range, path and export info chosen on the base form into fields,
    ''' then writes the define file.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Enabled exports run in a fixed order, and each one returns early on failure or a user
        ' stop, leaving the result False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only when no step has stopped or failed.
        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Exports 12 monthly periods for CurYear, passing 0 for the preceding argument, and uses
        ' the shared client for its data.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' Resets the count that the account, balance and voucher exports receive.
        iMaxProjectCount = 0
        sSQL = ""
        ' Passes an empty query and leaves the content of the project type and project files to
        ' xExport_ToFile.
        If Not mExportClass.xExport_ToFile(sExportPath, [clsExportTran].eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, [clsExportTran].eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT 科目编码"
        sSQL = sSQL & ",科目名称"
        ' Exports the columns code, name, first code character and direction sign, plus a constant
        ' 0. Code "1001" with direction '借' gives "1" and 1; any other direction gives -1.
        sSQL = sSQL & ",left(科目编码,1)"
        sSQL = sSQL & ",case when 余额方向='借' then 1 else -1 end"
        sSQL = sSQL & ",0 "
        sSQL = sSQL & " FROM Subject"
        sSQL = sSQL & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, [clsExportTran].eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        ' OnIsZZGLBal decides the layout: one opening-plus-movement block per period, or a single
        ' opening balance before BegPeriod.
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL = sSQL & " FROM ( "
                sSQL = sSQL & " SELECT s.科目编码 AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,sum((v.借方金额-v.贷方金额) * (case when s.余额方向='借' then 1 else -1 end)) AS QCYE "
                sSQL = sSQL & " ,sum((v.借方数量-v.贷方数量) * (case when s.余额方向='借' then 1 else -1 end)) AS QCSL "
                sSQL = sSQL & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL = sSQL & " FROM Subject s"
                ' The LIKE join rolls child accounts up into their parents: a voucher line on
                ' "100101" counts toward both "1001" and "100101".
                sSQL = sSQL & " inner join Vouch v on v.科目编码 like s.科目编码 + '%'"
                ' The opening half signs each net amount by direction. A debit-direction account
                ' with debit 100 and credit 30 before period i gets 70, and a credit-direction
                ' account gets -70.
                sSQL = sSQL & " Where 会计年度 < " & CurYear & " or ( 会计年度 = " & CurYear & " and 会计期间 < " & i & ")"
                sSQL = sSQL & " group by s.科目编码"

                sSQL = sSQL & " UNION ALL "
                sSQL = sSQL & " SELECT s.科目编码 AS KMDM, "
                sSQL = sSQL & i & " AS QJ "
                sSQL = sSQL & " ,0 AS QCYE "
                sSQL = sSQL & " ,0 AS QCSL "
                sSQL = sSQL & " ,sum(v.借方金额) AS JFLJJE "
                sSQL = sSQL & " ,sum(v.贷方金额) AS DFLJJE "
                sSQL = sSQL & " ,sum(v.借方数量) AS JFLJSL "
                sSQL = sSQL & " ,sum(v.贷方数量) AS DFLJSL "
                sSQL = sSQL & " FROM Subject s"
                sSQL = sSQL & " inner join Vouch v on v.科目编码 like s.科目编码 + '%'"
                ' The movement half holds only period i's own debit and credit totals. The outer
                ' GROUP BY merges both halves into one row per account, and MAX(QJ) is simply i.
                sSQL = sSQL & " Where  会计年度 = " & CurYear & " and 会计期间 = " & i
                sSQL = sSQL & " group by s.科目编码"
                sSQL = sSQL & " )V "
                sSQL = sSQL & " GROUP BY V.KMDM"
                sSQL = sSQL & " order by 1,2"

                ' The last argument is False only for BegPeriod; with periods 3 to 5 it is False
                ' for 3 and True for 4 and 5.
                If Not mExportClass.xExport_ToFile(sExportPath, _
                                                     [clsExportTran].eExportFileType.iExportGLBal, _
                                                     mFormInfo.MyP8Client, sSQL, pAvi, _
                                                     i > BegPeriod) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Uses the same signed roll-up as the per-period opening half, but only up to
            ' BegPeriod of CurYear.
            sSQL = "SELECT s.科目编码"
            sSQL = sSQL & ",sum((v.借方金额-v.贷方金额) * (case when s.余额方向='借' then 1 else -1 end))"
            sSQL = sSQL & ",sum((v.借方数量-v.贷方数量) * (case when s.余额方向='借' then 1 else -1 end))"
            sSQL = sSQL & " FROM Subject s"
            sSQL = sSQL & " inner join Vouch v on v.科目编码 like s.科目编码 + '%'"
            sSQL = sSQL & " Where 会计年度 < " & CurYear & " or ( 会计年度 = " & CurYear & " and 会计期间 < " & BegPeriod & ")"
            sSQL = sSQL & " group by s.科目编码"
            sSQL = sSQL & " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, _
                                                 [clsExportTran].eExportFileType.iExportGLBal, _
                                                 mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = ""
        ' NULL fills the two columns that have no source in Vouch. The range is inclusive of both
        ' ends, and ordering by voucher number and 序号 keeps each voucher's lines together and in
        ' order.
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",日期 "
        sSQL = sSQL & ",会计期间"
        sSQL = sSQL & ",NULL"
        sSQL = sSQL & ",凭证编号"
        sSQL = sSQL & ",附件"
        sSQL = sSQL & ",科目编码"
        sSQL = sSQL & ",摘要"
        sSQL = sSQL & ",借方金额"
        sSQL = sSQL & ",贷方金额"
        sSQL = sSQL & ",借方数量"
        sSQL = sSQL & ",贷方数量"
        sSQL = sSQL & ",制单"
        sSQL = sSQL & " FROM Vouch"
        sSQL = sSQL & " Where 会计年度= " & CurYear
        sSQL = sSQL & " and 会计期间 Between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL & " Order by 会计年度, 会计期间,凭证编号,序号"
        If Not mExportClass.xExport_ToFile(sExportPath, _
                                             [clsExportTran].eExportFileType.iExportGLVoucher, _
                                             mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' Reads the company name from TJERPLite6_Data through m_sConn and returns "" when it is empty
    ''' or the query fails.
    ''' </summary>
    Private Function OnGet_DWMC() As String
        On Error GoTo L0
        Dim strRet As String = ""
        Dim sConn As String = ""
        Dim sSQL As String = ""
        Dim VCompany As DataTable = Nothing
        OnGet_DWMC = ""
        sSQL = "select 企业名称 from TJERPLite6_Data"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        strRet = mFormInfo.MyP8Client.GetValue
        If strRet <> "" Then
            OnGet_DWMC = strRet
            Exit Function
        End If


        Exit Function
L0:
    End Function

End Class
