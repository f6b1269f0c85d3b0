' Exports one or more accounting sets from a SQL Server-based finance package into the form's
' export files. Sets are found either from the package's own Access list file (ztset.mdb) or by
' scanning a server for databases that hold a km_da table, and each set becomes a tree node whose
' Tag is its DataRow. Picking a node builds m_sConn and reloads the years and periods. OnTranProc
' then walks the checked nodes, and for each one the base batch runs OnMyTranProc. That method
' writes the define file first and then the period, project-type, project, account, balance and
' voucher files in a fixed order, all through the shared pAvi progress object.
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsProgress
Imports CommLib.clsFileArray
Imports CommLib.DBExpand
Imports CommLib.clsDESEx
Imports CommLib.clsFormExpand
Imports p8Form.frmP8Form
Imports SysProg

Public Class AccountExportForm3
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Set up in OnP8Start; its MyP8Client runs every query after the list file has been read.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_vBegDate() As Date '起始日期数组
    ''' <summary>
    ''' Connection string for the selected set's database. It is set by OnLoadTreeItem and
    ''' iniTranPar, and the year, period and option queries need it to be set first.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name, taken from column 2 ("Database") of the node's DataRow.
    ''' </summary>
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Progress object created in OnTranProc; every export step reports to it and checks xStoped
    ''' through it.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private m_dbArr As ArrayList() = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String       '' 生成(日期标记)文件数据
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Passed as the project count to the account, opening-balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1
    ''' <summary>
    ''' Class-level counter, used as the loop variable of the per-period loop in OnTranGLBal.
    ''' </summary>
    Private i As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing and again with the filled form info, so the
        ' settings below are in place for the second call.
        MyBase.OnP8Start(Nothing)

        Me.mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        Me.mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        Me.mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        ' With no path, only the file name is known here; OnAutoSearch swaps in the full path once
        ' it finds the file.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ztset.mdb"
        mFormInfo.AcctFileCaption = "科智帐套文件(ztset.mdb)"

        MyBase.OnP8Start(Me.mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList

        On Error GoTo error_handle
        Dim row As Hashtable
        Dim re As New ArrayList
        Dim T1, t2 As String
        row = New Hashtable
        T1 = ""
        t2 = ""
        ' Looks up an uninstall entry matching the pattern, then reads its UninstallString and
        ' DisplayName under HKLM. This yields at most one result row, holding the display name and
        ' the install folder.
        T1 = clsComm.xGetUninstall("*科智财务*")
        If T1 <> "" Then
            t2 = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & T1, "UninstallString", ""))
            T1 = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & T1, "DisplayName", ""))
            t2 = OnGetSYPath(t2)
            row = New Hashtable
            row.Add("sName", T1)
            row.Add("sPara", t2)
            re.Add(row)
        End If
        ' The normal path returns here. On error the handler shows the message and the function
        ' returns Nothing.
        Return re
error_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo error_handle
        Dim t1 As String '帐套参数
        Dim re As Boolean = False
        t1 = StartPara
        re = False
        ' Builds StartPara\data\ztset.mdb. It succeeds only if that file exists, and then stores
        ' the path in the form info and the server box.
        If StartPara <> "" Then
            t1 = StartPara & "\data\ztset.mdb"
            If IO.File.Exists(t1) Then
                mFormInfo.AcctFile = t1
                Me.cobServer.Text = t1
                re = True
            End If
        End If
' The label is also reached on success, so every path returns re, and an error gives False.
error_handle:
        Return re
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo error_Handle
        Dim re As DataTable
        Dim oldAcct As New DataTable
        ' The function value is bound to this first empty table, and reassigning oldAcct later
        ' does not change it. An early exit or an error therefore returns an empty table, not
        ' Nothing.
        OnLoadAcctFile = oldAcct
        Dim sConn As String = xGetConntionString(CommLib.ModPub.ConfigData, eDataBaseType.eDB_Access, sFile, "", "", "", "", "", "", "", "")
        ' Column order matters, because the loop below reads by index: 0 bh, 1 "bh|mc", 2 mc, 3
        ' port, 4 server, 5 name, 6 Passkey, 7 dbName.
        Dim sSql As String = "select bh"
        sSql &= ",bh+'|'+mc"
        sSql &= ",mc"
        sSql &= ",port"
        sSql &= ",server"
        sSql &= ",name"
        sSql &= ",Passkey"
        sSql &= ",dbName"
        sSql &= " from linkset"
        sSql &= " order by bh"
        Dim MyP8Client As New CommLib.P8Client(eDataBaseType.eDB_Access)
        MyP8Client.ConnectionString = sConn
        MyP8Client.CommandText = sSql
        oldAcct = MyP8Client.GetDataTable
        '建立账套数据表结构
        re = New DataTable
        re.TableName = "AcctData"
        re.Columns.Add("ZtBh") '账套内码(编号)
        re.Columns.Add("ZtName") '账套名称
        re.Columns.Add("Database") '数据库名(对同版本有用)
        re.Columns.Add("ServerName") '数据库服务器名或文件名(全路径,同版本有用)
        re.Columns.Add("DBType")
        re.Columns("DBType").DataType = GetType(eDataBaseType)
        re.Columns.Add("DispName")
        re.Columns.Add("Port")
        re.Columns.Add("UserName")
        re.Columns.Add("Passkey")
        Dim iRow As DataRow
        If IsNothing(oldAcct) OrElse oldAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无科智财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To oldAcct.Rows.Count - 1
            ' Rows with an empty code are skipped. For example, a row with bh "01", mc "Main",
            ' dbName "D1" gives DispName "01|Main" and Database "D1".
            If xFormat(oldAcct.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                iRow = re.NewRow()
                iRow("ZtBh") = xFormat(oldAcct.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ZtName") = xFormat(oldAcct.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Database") = xFormat(oldAcct.Rows(i).Item(7), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ServerName") = xFormat(oldAcct.Rows(i).Item(4), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("DBType") = m_DataBaseType
                iRow("DispName") = xFormat(oldAcct.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Port") = xFormat(oldAcct.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("UserName") = xFormat(oldAcct.Rows(i).Item(5), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Passkey") = xFormat(oldAcct.Rows(i).Item(6), clsComm.iDataFormat.iString, Nothing, 0)
                re.Rows.Add(iRow)
            End If
        Next
        Return re
error_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo error_Handle
        Dim re As DataTable
        Dim oldAcct As DataTable = Nothing
        Dim dbAcct As DataTable = Nothing
        ' The function value starts as Nothing, so an early exit or an error returns Nothing and
        ' OnLoadTree stops.
        OnLoadAcctMore = oldAcct
        Dim sConn As String = xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
        Dim sSql As String = " Select name "
        sSql &= " from sysdatabases "
        ' Lists every database on the server except the named system and sample ones, using the
        ' master connection.
        sSql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSql &= " Order by name "
        Me.mFormInfo.MyP8Client.ConnectionString = sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        dbAcct = Me.mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If IsNothing(dbAcct) OrElse dbAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无科智财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        Dim sDbName As String
        ' Builds one UNION ALL query with a SELECT for each database. A SELECT yields a row only
        ' when that database has a user table named km_da. Quotes are doubled inside the literal
        ' and ] is doubled inside the bracketed name.
        For i = 0 To dbAcct.Rows.Count - 1
            If sSql <> "" Then sSql &= vbCrLf & " union all "
            sDbName = xFormat(dbAcct.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
            sSql &= " select '" & Replace(sDbName, "'", "''") & "' n1"
            sSql &= ",'" & Replace(sDbName, "'", "''") & "' n2"
            sSql &= " from [" & Replace(sDbName, "]", "]]") & "].dbo.sysobjects "
            sSql &= " where name ='km_da' and type ='U'"
        Next
        If sSql <> "" Then sSql &= " order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        oldAcct = Me.mFormInfo.MyP8Client.GetDataTable
        '建立账套数据表结构
        re = New DataTable
        re.TableName = "AcctData"
        re.Columns.Add("ZtBh") '账套内码(编号)
        re.Columns.Add("ZtName") '账套名称
        re.Columns.Add("Database") '数据库名(对同版本有用)
        re.Columns.Add("ServerName") '数据库服务器名或文件名(全路径,同版本有用)
        re.Columns.Add("DBType")
        re.Columns("DBType").DataType = GetType(eDataBaseType)
        re.Columns.Add("DispName")
        re.Columns.Add("Port")
        re.Columns.Add("UserName")
        re.Columns.Add("Passkey")
        Dim iRow As DataRow
        If IsNothing(oldAcct) OrElse oldAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无科智财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim j As Integer
        ' Codes are numbered by position in the result. For example, if only databases B and D
        ' match, they become "001|B" and "002|D", with the database name used as the name,
        ' database and server.
        For j = 0 To oldAcct.Rows.Count - 1
            If xFormat(oldAcct.Rows(j).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                iRow = re.NewRow()
                iRow("ZtBh") = Format(j + 1, "000")
                iRow("ZtName") = xFormat(oldAcct.Rows(j).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Database") = xFormat(oldAcct.Rows(j).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ServerName") = xFormat(oldAcct.Rows(j).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("DBType") = m_DataBaseType
                iRow("DispName") = Format(j + 1, "000") & "|" & xFormat(oldAcct.Rows(j).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Port") = ""
                iRow("UserName") = ""
                iRow("Passkey") = ""
                re.Rows.Add(iRow)
            End If
        Next
        Return re
error_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iFirstYear As Integer
        Dim iLastYear As Integer
        ' The base is called with zeros before the query, and again below with the range that was
        ' found.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo error_handle
        Dim sSql As String = ""
        '读取年度信息取第一个年度为当前年度
        sSql = "Select distinct kjnd"
        sSql &= " from zt_kj"
        sSql &= " Order By 1"
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Dim MdAcct As DataTable = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(MdAcct) OrElse MdAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The query is sorted, so the first and last rows give the earliest and latest year.
            ' If no rows come back, both stay 0 and the base receives 0, 0.
            iFirstYear = MdAcct.Rows(0)(0)
            iLastYear = MdAcct.Rows(MdAcct.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function
error_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo error_handle
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim oldAcct As DataTable = Nothing
        Dim rq_period As DataTable = Nothing
        Dim re As New ArrayList
        ' CurYear is taken from the base's begin year before the period query runs.
        CurYear = mFormInfo.iBegYear '读取年度信息
        sSql = "Select distinct kjyf"
        sSql &= " from kjset"
        ' Characters 6–7 of option 3 set the lowest month. For example, "2020-04-01" gives kjyf >=
        ' '04'. The comparison is between strings, so months must be zero-padded to two digits.
        sSql = sSql & " where kjyf >= '" & Replace(Mid(OnGetOption(3), 6, 2), "'", "''") & "'"
        sSql &= " Order By 1"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        oldAcct = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(oldAcct) OrElse oldAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To oldAcct.Rows.Count - 1
                re.Add(oldAcct.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(re)
        Exit Function
error_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo error_handle
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        '读取帐套信息，科智帐套全部都是用文件来描述，所以可以不采用其他方式采集帐套信息
        Dim re As DataTable = Nothing
        ' m_eLoadType chooses the source: the list file passed as vData, or a scan of the server.
        If m_eLoadType = eLoadType.Acct Then
            re = OnLoadAcctFile(vData)
        Else
            If m_eLoadType = eLoadType.AcctMore Then
                re = OnLoadAcctMore()
            End If
        End If
        If IsNothing(re) Then Exit Sub

        Dim iSubNode As TreeNode
        Dim i As Integer
        For i = 0 To re.Rows.Count - 1
            ' Node text is DispName (column 5), and the whole row goes into the Tag so later steps
            ' can read the database name.
            iSubNode = Me.TVItems.Nodes.Add(re.Rows(i).Item(5))
            iSubNode.Tag = re.Rows(i)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(TVItems)
        Exit Sub
error_handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow select a set.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag

            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            ' The connection either uses the form's server settings or is built from the IP,
            ' instance and port boxes. It has to be set before OnLoadYear and OnLoadPeriod, which
            ' query through m_sConn.
            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    ''' <summary>
    ''' e is late-bound. It is the TreeView on the first call and a TreeNode on each recursive call,
    ''' and both expose Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim re As Boolean
        Dim iNode As TreeNode
        For Each iNode In e.Nodes
            ' A checked leaf whose Tag is a DataRow is exported at once. Every other node is
            ' searched recursively for checked leaves.
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                re = True
                iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
        Return re
    End Function
    ''' <summary>
    ''' Makes the node's set current and runs the base batch for it, so each checked set is exported
    ''' in turn with its own connection.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the text after the first "|". For example, "003|ABC" gives "ABC";
        ' text without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not Me.OnCheckInput Then Exit Function
        ' pAvi must exist before the tree walk, because OnMyTranProc and every export step use it.
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim a As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(a.OnGetSetp, 0)
        GetNode(Me.TVItems)
        ' 本子程序范围 End
        MyBase.OnTranBatchOK()
        Return Nothing
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        ' Val(i) is the enum's numeric value, so a file type is exported only when its number is
        ' in the allowed list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolDo As Boolean = False
        m_dbArr = Nothing
        ' Copies the base's year, period range, temp path and export selection into fields that
        ' the OnTran* methods read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolDo = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first, and if it fails nothing else is exported. Its period
        ' count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile( _
            m_ClsMenu, _
            sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
            CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then

            Exit Function
        End If
        pAvi.xAddStep()

        ' The account, balance and voucher exports pass iMaxProjectCount on. It starts at 1 where
        ' it is declared and OnTranProjectType sets it to 1 again.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' The order is period, project type, project, account, balance, voucher. The first
            ' step that is enabled and fails stops the rest.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        ' A failed or stopped step above returns False before OnExportOK.
        mExportClass.OnExportOK()
        Return True
    End Function
    '会计期间
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        ' 本子程序范围 Begin
        bolExists = False
        sSql = "Select kjyf"
        ' The year is placed in front of rq_start. For example, CurYear 2020 and rq_start "01-01"
        ' give "2020-01-01", while rq_end is passed unchanged.
        sSql &= ",'" & CurYear & "-' + rq_start"
        sSql &= ",rq_end"
        sSql &= " from kjset"
        sSql &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
                            mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolExists = True

' The label is only a fall-through; the result is True only when the write succeeded and the
' export was not stopped.
error_handle:
        Return bolExists

    End Function
    '项目大类
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        ' 本子程序范围 Begin
        bolExists = False
        ' Resets the count used by the later account, balance and voucher exports.
        iMaxProjectCount = 1    '记主目录 2004-03-28
        ' A single fixed category row with code 'W' and no FROM. The project, account, balance and
        ' voucher exports all refer to this 'W' code.
        sSql = "SELECT distinct 'W'"   '类型
        sSql &= ",'往来核算'"    '大类名称
        sSql &= " ORDER BY 1"
        If Not mExportClass.xExport_ToFile( _
            sExportPath, _
            clsExportTran.eExportFileType.iExportProjectType, _
            mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolExists = True

error_handle:
        Return bolExists
    End Function
    '核算项目：结构与目录
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        bolExists = False
        '核算项目
        sSql = "select 'W'" '项目类型
        ' Codes from kh_da get a C prefix and codes from gs_da get an S prefix, so the same bh in
        ' both tables stays distinct (001 becomes C001 and S001). Balances and vouchers add the
        ' same prefixes, so they must stay in step.
        sSql &= ",'C'+bh"
        sSql &= ",mc"
        sSql &= ",''"   '科目编号
        sSql &= ",1"    '未用
        sSql &= ",1"    '级次
        sSql &= " from kh_da"
        sSql &= " Union All "
        sSql &= " select 'W'"
        sSql &= ",'S'+bh"
        sSql &= ",mc"
        sSql &= ",''"   '科目编号
        sSql &= ",1"    '未用
        sSql &= ",1"    '级次
        sSql &= " from gs_da"
        sSql &= " order by 1,2"

        If Not mExportClass.xExport_ToFile( _
            sExportPath, _
            clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolExists = True

error_handle:
        Return bolExists
    End Function
    '会计科目
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        ' 本子程序范围 Begin
        bolExists = False
        '获取基本数据
        '会计科目
        sSql = "SELECT bh"
        sSql &= ",mc"
        ' The level is the first character of the code. For example, "1002" gives "1".
        sSql &= ",left(bh,1)"    '新科目级次
        ' Direction is 1 when yefx equals the literal and -1 otherwise. When either gswl or khwl
        ' is set, the next two columns mark the account with 1 and the 'W' category.
        sSql &= ",case when yefx= '借方' then 1 else -1 end"
        sSql &= ",case when gswl='是' or khwl='是' then 1 else 0 end"
        sSql &= ",case when gswl='是' or khwl='是' then 'W' else '' end"
        sSql &= " from km_da"
        sSql &= " Order By 1"

        If Not mExportClass.xExport_ToFile( _
            sExportPath, _
            clsExportTran.eExportFileType.iExportAccount, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolExists = True

error_handle:
        Return bolExists

    End Function
    '余额表
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        bolExists = False

        '表之间没有任何关系，全部导出

        If OnIsZZGLBal(Me.mFormInfo) Then
            ' The period number goes in as a column and kjyf is matched zero-padded. For periods 1
            ' to 3, append is False, True, True, so the first period creates the file and the rest
            ' add to it.
            For i = BegPeriod To EndPeriod
                sSql = " select km_bh ,"
                sSql &= i
                sSql &= ",bq_qc_je"
                sSql &= ",bq_qc_sl"
                sSql &= ",bq_jf_je"
                sSql &= ",bq_df_je"
                sSql &= ",bq_jf_sl"
                sSql &= ",bq_df_sl"
                sSql &= " FROM km_tz"
                sSql = sSql & " WHERE kjnd='" & CurYear & "'"
                sSql = sSql & " and kjyf='" & Format(i, "00") & "'"
                sSql &= " order by 1"

                If Not mExportClass.xExport_ToFile( _
                    sExportPath, _
                    clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Combines the opening balances of the begin period at account level (blank project)
            ' with those from gs_tz (S prefix) and kh_tz (C prefix), written in one call.
            sSql = " select km_bh"
            sSql &= ",''"   '部门编号
            sSql &= ",bq_qc_je"
            sSql &= ",bq_qc_sl"
            sSql &= " FROM km_tz"
            sSql = sSql & " WHERE kjnd='" & CurYear & "'"
            sSql = sSql & " and kjyf='" & Format(BegPeriod, "00") & "'"

            sSql &= " union all"
            sSql &= " select km_bh"
            sSql &= ",'S'+dw_bh"
            sSql &= ",bq_qc_je"
            sSql &= ",bq_qc_sl"
            sSql &= " FROM gs_tz"
            sSql = sSql & " WHERE kjnd='" & CurYear & "'"
            sSql = sSql & " and kjyf='" & Format(BegPeriod, "00") & "'"

            sSql &= " union all"
            sSql &= " select km_bh"
            sSql &= ",'C'+dw_bh"
            sSql &= ",bq_qc_je"
            sSql &= ",bq_qc_sl"
            sSql &= " FROM kh_tz"
            sSql = sSql & " WHERE kjnd='" & CurYear & "'"
            sSql = sSql & " and kjyf='" & Format(BegPeriod, "00") & "'"
            sSql &= " order by 1,2"
            '记主科目的汇总去除 2004-03-28
            If Not mExportClass.xExport_ToFile( _
                sExportPath, _
                clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        ' Only one progress step is added for the balance export, whichever branch ran.
        pAvi.xAddStep()
        bolExists = True

error_handle:
        Return bolExists
    End Function
    '记帐凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bolExists As Boolean = False
        bolExists = False
        sSql = "SELECT m.bh"
        sSql &= ",m.rq_zd"
        sSql &= ",m.kjyf"
        sSql &= ",t.mc"
        sSql &= ",m.pzh"
        sSql &= ",m.fjzs"
        sSql &= ",b.km_bh"
        sSql &= ",case "
        ' The unit kind becomes the same C or S prefixed code as the projects, and other lines get
        ' a blank project.
        sSql &= " when b.dw_rb = '客户' then 'C'+b.dw_bh "
        sSql &= " when b.dw_rb = '供商' then 'S'+b.dw_bh "
        sSql &= " else '' end"
        sSql &= ",b.zy"
        sSql &= ",b.jf_je"
        sSql &= ",b.df_je"
        ' Quantity goes only on the side with a non-zero amount, so a debit line never carries a
        ' credit quantity.
        sSql &= ",case when b.jf_je = 0 then 0 else b.wz_sl end"
        sSql &= ",case when b.df_je = 0 then 0 else b.wz_sl end"
        sSql &= ",m.man_zd"
        sSql &= ",b.line_no"
        sSql &= " FROM pz_dg m"
        sSql &= " inner join pz_mx b on m.bh=b.bh"
        ' A left join keeps vouchers whose type has no entry in pz_lx; their type name comes back
        ' null.
        sSql &= " left Join pz_lx t on m.pzz=t.pzz"
        sSql &= " WHERE m.kjnd=" & CurYear
        sSql &= " and m.kjyf between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Sorts by period, type name, voucher number and then line number (the 3rd, 4th, 5th and
        ' 15th columns).
        sSql &= " order by 3,4,5,15"

        If Not mExportClass.xExport_ToFile( _
            sExportPath, _
            clsExportTran.eExportFileType.iExportGLVoucher, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolExists = True

error_handle:
        Return bolExists
    End Function
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Sybase Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Drops everything up to and including the first space, then hands the rest to
    ''' clsFile.GetParentPath. With no space, InStr gives 0 and the whole trimmed string is used.
    ''' </summary>
    Private Function OnGetSYPath(ByVal sPath As String) As String
        On Error Resume Next
        sPath = Trim(sPath)
        Dim i As Long
        i = InStr(1, sPath, " ")
        sPath = Mid(sPath, i + 1)
        Return clsFile.GetParentPath(sPath)
    End Function
    ''' <summary>
    ''' Reads f_value for the given bh from the set's ztset table through m_sConn, so the connection
    ''' must be set first. It returns "" when no row exists and takes only the first row.
    ''' </summary>
    Private Function OnGetOption(ByVal iKey As Long) As String
        Dim sSql As String
        Dim mdData As DataTable = Nothing
        Dim re As String = ""
        sSql = "select f_value from ztset"
        sSql &= " where bh = " & iKey
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        mdData = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mdData) OrElse mdData.Rows.Count = 0 Then
            Return re
        End If
        re = xFormat(mdData.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
        Return re
    End Function
End Class
