''' <summary>
''' Exports financial data from SQL Server accounting databases into export files, through the base
''' form p8Form.frmP8Form and the shared export object mExportClass. OnLoadTree reads the database
''' list that CommLib.DBExpand.xSQL_FindDB returns for the table name zw_pzti, adds one node per
''' database, and adds one child per account row that OnLoadAcct reads from that database. Selecting
''' an account node in OnLoadTreeItem rebuilds the connection and reloads the year and period lists.
''' OnTranProc walks the checked account nodes; iniTranPar points the client at each one and starts
''' a base batch. OnMyTranProc runs the selected export steps in a fixed order. Fields such as
''' m_sConn, sDBName, CurYear, BegPeriod, EndPeriod, sBWB and iMaxProjectCount are state that these
''' steps set and read in turn, so the order of calls matters.
''' </summary>
Public Class frmBS6xSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings shared with the base form. Every query here overwrites its MyP8Client's
    ''' ConnectionString and CommandText before running, so no query can rely on an earlier value.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Row behind the account node being loaded or processed; its column 0 becomes mAcct.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_sFile As String
    ''' <summary>
    ''' Progress bar created in OnTranProc. Each export step calls xAddStep after a success and
    ''' checks xStoped to end early.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod feed the WHERE clauses of the exports. They are copied from
    ''' the shared values in the constructor and again in OnMyTranProc, and OnLoadPeriod overwrites
    ''' CurYear.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Connection string for the current account database. It is rebuilt for each tree node and
    ''' read by OnLoadAcct, OnLoadYear and OnGetOption.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Passed as the last argument to the account, balance and voucher exports; the code only ever
    ''' sets it to 3.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Database name of the node being handled. OnLoadAcct returns Nothing while it is empty.
    ''' </summary>
    Dim sDBName As String
    Dim mAcct As String
    Dim colParent As String
    Dim strCATEGORY As String
    Dim dictData
    ''' <summary>
    ''' Currency code read from the zw_xtzt option 'bwbdm', or "RMB" when that is empty. It filters
    ''' the zw_zhye balance rows.
    ''' </summary>
    Dim sBWB As String
    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    ''' <summary>
    ''' Calls the base start twice: first with Nothing, then after filling mFormInfo with DataBase
    ''' collection, the Fin export info and SQL Server as the only database type. m_DataBaseType
    ''' mirrors that choice.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Offers no search result; the error handler only falls through to the end.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo errProc
        Return Nothing
errProc:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Discards the table list it is given and hands the base a list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrTableName As New ArrayList
        arrTableName.Add(m_sFile)
        MyBase.OnTranTableProc(arrTableName, v)

    End Sub
    ''' <summary>
    ''' Returns without doing anything when the base input check fails. Otherwise it builds a
    ''' one-bar progress and attaches it to mFormInfo.TranPgr, so the base form and the export steps
    ''' share it. It sets the step count from clsProStep, walks the tree to start a batch per
    ''' checked account, and ends with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi
        Dim p8Step As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(p8Step.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Depth-first recursive walk. A node is processed only if it is checked, has no children and
    ''' has a DataRow Tag, which OnLoadTree gives only to account nodes; every other node is
    ''' descended into. Checking only a database node therefore processes nothing unless its account
    ''' children are checked too. The recursive result goes into i, so the return value reflects
    ''' direct children only.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim itm As TreeNode
        Dim i As Boolean
        For Each itm In e.Nodes
            If CBool(itm.Checked) = True AndAlso itm.Nodes.Count = 0 AndAlso itm.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                iniTranPar(itm)
            Else
                i = GetNode(itm)

            End If
        Next
    End Function
    ''' <summary>
    ''' Points MyP8Client at the account's database. The parent node's Tag holds the database name,
    ''' and column 0 of the row gives mAcct. The server is taken from the server combo box or from
    ''' IP, instance and port, depending on bolConWithServer, with the same user and password in
    ''' both cases. It then starts one base batch for this account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        sDBName = CStr(e.Parent.Tag)
        mAcct = CStr(vAcct(0))
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The label comes from query column 1, built as value|name. For a label "001|ABC" the
        ' company name is "ABC"; a label without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Clears the tree and returns when no database list or an empty first table comes back. For
    ''' each database it adds a node whose text and Tag are the name, builds m_sConn, and loads the
    ''' accounts. Any error jumps to errProc and ends quietly, leaving whatever part of the tree was
    ''' already built.
    ''' </summary>
    Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo errProc
        Me.TVItems.Nodes.Clear()

        Dim arrDb As ArrayList = OnLoadDB()
        If arrDb.Count = 0 Then
            Exit Sub
        End If
        Dim dt As DataTable = arrDb(0)
        Dim i, v As Integer

        If dt.Rows.Count = 0 Then
            Exit Sub
        End If
        For i = 0 To dt.Rows.Count - 1
            Dim tmpItem, tmpAcct As TreeNode
            tmpItem = Me.TVItems.Nodes.Add(dt.Rows(i)(0))
            tmpItem.Tag = dt.Rows(i)(0)
            ' OnLoadAcct reads sDBName and m_sConn, so both are set here first; after the loop
            ' they hold the last database's values.
            sDBName = dt.Rows(i)(0)
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            Dim dtAcct As DataTable
            dtAcct = OnLoadAcct()
            ' The database node stays in the tree even when it gets no account children.
            If IsNothing(dtAcct) = True OrElse dtAcct.Rows.Count = 0 Then Continue For
            ' Renaming the table marks these rows, so OnLoadTreeItem can tell account nodes by
            ' their Tag's table name.
            dtAcct.TableName = "AcctData"

            For v = 0 To dtAcct.Rows.Count - 1
                tmpAcct = tmpItem.Nodes.Add(dtAcct.Rows(v)(1))
                tmpAcct.Tag = dtAcct.Rows(v)
            Next
            tmpItem.Expand()
        Next
        iCompanyLevel = 1
        OnSelectFristAcct(Me.TVItems)
errProc:
    End Sub
    ''' <summary>
    ''' Acts only on account nodes (a DataRow Tag from the "AcctData" table); for any other node it
    ''' just calls the base. It rebuilds the same state that iniTranPar sets, without starting a
    ''' batch, and then reloads the year and period lists. Errors are shown in a message box.
    ''' </summary>
    Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo errProc
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) = True AndAlso CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
            vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
            e.Nodes.Clear()

            sDBName = CStr(e.Parent.Tag)
            mAcct = CStr(vAcct(0))
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The year range is loaded before the periods, and OnLoadPeriod then copies
            ' mFormInfo.iBegYear into CurYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)


        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
errProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' Connects to the master database using the same server choice as the other connections, and
    ''' asks xSQL_FindDB with the table name zw_pzti. An empty result shows an error message. On any
    ''' error it shows the message and returns the list as it stood.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo errproc
        Dim arrTable As New ArrayList
        Dim sSql As String
        If bolConWithServer = True Then
            sSql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sSql = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sSql
        arrTable = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "zw_pzti")
        If arrTable.Count = 0 Then CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        Return arrTable
errproc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return arrTable
    End Function
    ''' <summary>
    ''' Reads the zw_xtzt rows whose fcsdm is 'ztdm'. Column 0 is that row's fcslr, column 1 joins
    ''' it with '|' to the fcslr of the 'ztmc' row, and column 2 is the 'ztmc' value alone. It
    ''' returns Nothing when sDBName is empty, when the query fails, or when no rows come back.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo errproc
        Dim sSql As String = ""
        Dim tb As DataTable = Nothing
        ' Setting the return value to Nothing here means both the early exit and the error path
        ' return Nothing.
        OnLoadAcct = tb
        If sDBName = "" Then Exit Function
        sSql = "select fcslr"
        sSql = sSql & ",fcslr+'|'+(select fcslr from zw_xtzt where fcsdm='ztmc' ) "
        sSql = sSql & ",(select fcslr from zw_xtzt where fcsdm='ztmc' ) "
        sSql = sSql & " from zw_xtzt "
        sSql = sSql & "where fcsdm='ztdm' "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tb = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tb) = False AndAlso tb.Rows.Count <> 0 Then
            Return tb
        End If
        Exit Function
errproc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadAcct
    End Function
    ''' <summary>
    ''' Clears the base year range with (0, 0), then reads the minimum and maximum fyear from
    ''' zw_pzto and passes them to the base. When no row comes back it shows a message and leaves
    ''' the range cleared. The two parameters are ignored on entry and reused as locals.
    ''' </summary>
    Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String = ""
        sSql = "select distinct min(fyear),max(fyear) "
        sSql = sSql & " from zw_pzto"
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) = False AndAlso dt.Rows.Count <> 0 Then

        Else
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If
        iStartYear = CommLib.clsComm.xFormat(dt.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
        iEndYear = CommLib.clsComm.xFormat(dt.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    ''' <summary>
    ''' Clears the base list and then always offers periods 1 to 12, whatever list is passed in. It
    ''' also resets CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        CurYear = mFormInfo.iBegYear
        Dim arrt As New ArrayList
        For i = 1 To 12
            arrt.Add(i)
        Next
        MyBase.OnLoadPeriod(arrt)
    End Function
    ''' <summary>
    ''' Exports a 12-period monthly calendar for CurYear. Like the other steps, it returns False
    ''' when the export fails or the progress is stopped; only on success does it advance one step
    ''' and return True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        'Export Period
        sSql = ""
        If mExportClass.xExportPeriod(sExportPath, _
               CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) = False Then
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function
    ''' <summary>
    ''' Reads the currency option before anything else, because the balance step filters on it. It
    ''' then exports the list of the three categories.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        sBWB = OnGetOption("bwbdm")
        If sBWB = "" Then sBWB = "RMB"

        Dim sSql As String = ""
        OnTranProjectType = False
        ' This value is passed to the account, balance and voucher exports and is also set in
        ' OnMyTranProc.
        iMaxProjectCount = 3
        ' Each branch uses DISTINCT over constant columns, so it yields one row when its table has
        ' rows and none when it is empty. For example, with t_khdm empty and the other two tables
        ' filled, only D and X are exported.
        sSql = "SELECT distinct 'C'"
        sSql = sSql & ",'Customer'"
        sSql = sSql & " from t_khdm"
        sSql = sSql & vbCrLf & " Union All" & vbCrLf
        sSql = sSql & " SELECT distinct 'D'"
        sSql = sSql & ",'Department'"
        sSql = sSql & " from t_bmdm"
        sSql = sSql & vbCrLf & " Union All " & vbCrLf
        sSql = sSql & " SELECT distinct 'X'"
        sSql = sSql & ",'Item'"
        sSql = sSql & " from zw_xmdm"
        sSql = sSql & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                        Me.mFormInfo.MyP8Client, sSql, pAvi) = False Then
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    ''' <summary>
    ''' Exports the rows of the three code tables where fifmx is 0, each tagged C, D or X, with
    ''' code, name, an empty string and two 1s, ordered by tag and then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        '客户代码
        sSql = "select 'C'"
        sSql = sSql & ",fkhdm"
        sSql = sSql & ",fkhmc"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " from t_khdm"
        sSql = sSql & " where fifmx=0"
        sSql = sSql & vbCrLf & " Union All " & vbCrLf
        '部门代码
        sSql = sSql & " select 'D'"
        sSql = sSql & ",fbmdm"
        sSql = sSql & ",fbmmc"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " from t_bmdm"
        sSql = sSql & " where fifmx=0"
        sSql = sSql & vbCrLf & " Union All " & vbCrLf
        '项目代码
        sSql = sSql & " select 'X'"
        sSql = sSql & ",fxmdm"
        sSql = sSql & ",fxmmc"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " from zw_xmdm"
        sSql = sSql & " where fifmx=0"

        sSql = sSql & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                                        Me.mFormInfo.MyP8Client, sSql, pAvi) = False Then
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    ''' <summary>
    ''' Exports the zw_kmdm accounts for CurYear. A direction of 0 is exported as 1. The category
    ''' count adds fifwl, fifbm and 1 if fxmlx is non-empty. Each flag becomes C, D or X, or empty
    ''' when not set, and the fifmx value is inverted.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "SELECT fkmdm"
        sSql = sSql & ",fkmmc"
        sSql = sSql & ",substring(fkmdm,1,1)"
        sSql = sSql & ",case when fjdfx=0 then 1 else fjdfx end"
        sSql = sSql & ",fifwl+fifbm+(case when fxmlx='' then 0 else 1 end )"
        sSql = sSql & ",case when fifwl=1 then 'C' else '' end "
        sSql = sSql & ",case when fifbm=1 then 'D' else '' end "
        sSql = sSql & ",case when fxmlx<>'' then 'X' else '' end "
        ' Builds the parent code by dropping, from the trimmed code, the number of characters
        ' given by the digit at position fkmjb of fkmjg. For example, code '100201' with fkmjb 2
        ' and fkmjg '422' drops 2 characters and gives '1002'.
        sSql = sSql & ",substring(rtrim(fkmdm),1,datalength(rtrim(fkmdm))-convert(int,substring(fkmjg,fkmjb,1)))"
        sSql = sSql & ",fkmjb"
        sSql = sSql & ",case when fifmx=1 then 0 else 1 end"
        sSql = sSql & " FROM zw_kmdm"
        sSql = sSql & " where fyear=" & CurYear
        sSql = sSql & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
                                        Me.mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function
    ''' <summary>
    ''' Chooses between two modes with OnIsZZGLBal. In the first, it exports a row per account and
    ''' period from zw_kmye, with the opening balance and the debit and credit amounts. In the
    ''' second, it exports opening balances for BegPeriod only: account-level rows from zw_kmye with
    ''' empty category columns, plus detail rows from zw_zhye for currency sBWB.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            sSql = "select fkmdm,fterm,fqcye,0,fjffse,fdffse,0,0"
            sSql = sSql & " from zw_kmye"
            sSql = sSql & " where fyear=" & CurYear
            sSql = sSql & " order by 2,1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                            Me.mFormInfo.MyP8Client, sSql, pAvi) = False Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        Else
            sSql = "select z.fkmdm"
            sSql = sSql & ",''"
            sSql = sSql & ",''"
            sSql = sSql & ",''"
            ' The opening balance is multiplied by the account direction, with 0 treated as 1. For
            ' example, 500 with fjdfx -1 exports -500, and with fjdfx 0 it exports 500.
            sSql = sSql & " ,z.fqcye*(case when k.fjdfx=0 then 1 else k.fjdfx end )"
            sSql = sSql & " ,0"
            sSql = sSql & " FROM zw_kmye z ,zw_kmdm k"
            sSql = sSql & " where z.fyear=k.fyear and z.fkmdm=k.fkmdm"
            sSql = sSql & "       and z.fyear=" & CurYear & " and z.fterm=" & BegPeriod
            sSql = sSql & vbCrLf & " Union All " & vbCrLf
            sSql = sSql & " Select z.fkmdm"
            ' A stored '_' in a category code is exported as an empty string.
            sSql = sSql & ",case when z.fkhdm='_' then '' else z.fkhdm end "
            sSql = sSql & ",case when z.fbmdm='_' then '' else z.fbmdm end "
            sSql = sSql & ",case when z.fxmdm='_' then '' else z.fxmdm end "
            sSql = sSql & " ,z.fqcye*(case when k.fjdfx=0 then 1 else k.fjdfx end )"
            sSql = sSql & ",0"
            sSql = sSql & " from zw_zhye  z ,zw_kmdm k"
            sSql = sSql & " where z.fyear=k.fyear and z.fkmdm=k.fkmdm"
            ' Single quotes in sBWB are doubled so the value stays one string literal.
            sSql = sSql & "       and z.fyear=" & CurYear & " and z.fterm=" & BegPeriod & " and z.fbzdm='" & Replace(sBWB, "'", "''") & "'"
            sSql = sSql & " Order By 1,2"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                            Me.mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Joins voucher headers in zw_pzto to lines in zw_pzti on year and fpzxh, for CurYear and the
    ''' periods BegPeriod through EndPeriod. Rows are ordered by voucher number and then line. The
    ''' first column is always NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "SELECT NULL"
        ' Builds a date text: Format pads the year to four digits, and the period and day are
        ' padded to two. For example, fterm 3 and fri 15 add "-03-15" after the year.
        sSql = sSql & ",'" & Format(CurYear, "0000") & "-"
        sSql = sSql & "' + case when fterm<10 then '0' + convert(varchar(1),fterm) else convert(varchar(2),fterm) end "
        sSql = sSql & " +'-' + case when fri<10 then '0' + convert(varchar(1),fri) else convert(varchar(2),fri) end  "
        sSql = sSql & ",fterm"
        sSql = sSql & ",fpzlx"
        sSql = sSql & ",fpzbh"
        sSql = sSql & ",ffjzs"
        sSql = sSql & ",fkmdm"
        sSql = sSql & ",fkhdm"
        sSql = sSql & ",fbmdm"
        sSql = sSql & ",fxmdm"
        sSql = sSql & ",fzy"
        sSql = sSql & ",fjfje"
        sSql = sSql & ",fdfje"
        sSql = sSql & ",0"
        sSql = sSql & ",0"
        sSql = sSql & ",fzd"
        sSql = sSql & " FROM zw_pzto,zw_pzti "
        sSql = sSql & " where zw_pzto.fyear=zw_pzti.fyear and zw_pzto.fpzxh=zw_pzti.fpzxh"
        sSql = sSql & " and zw_pzto.fyear = " & CurYear
        sSql = sSql & " and zw_pzto.fterm between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " Order by zw_pzto.fpzxh,zw_pzti.fxh"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                                        mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function
    ''' <summary>
    ''' Reloads the year, periods, export path and export info from the shared values, then writes
    ''' the define file with a period count of EndPeriod - BegPeriod + 1 (periods 1 to 3 give 3). A
    ''' failed step returns False. Any error is logged under the export path and also returns False.
    ''' It returns True after OnExportOK even when the Fin export is not selected.
    ''' </summary>
    Overrides Function OnMyTranProc() As Boolean
        On Error GoTo errProc
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 3
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' The order of these steps matters. OnTranProjectType sets iMaxProjectCount and sBWB,
            ' which the account, balance and voucher exports read. If the category step is not
            ' selected, sBWB keeps its earlier value; iMaxProjectCount is set to 3 above.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True

errProc:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the numeric value of the export type is in mArrExportFileType; Val turns the enum
    ''' into that number.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Appends mAcct to the right-trimmed name, and the alias after a space when one is given. For
    ''' example, "abc " with mAcct "01" and alias "t" gives "abc01 t".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Reads fcslr of the first zw_xtzt row with the given fcsdm, through an ADODB recordset opened
    ''' on m_sConn rather than MyP8Client. The arguments 3 and 1 are ADO's static cursor and
    ''' read-only lock. It returns an empty string when there is no row.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSql As String = ""
        Dim oPrj As Object
        OnGetOption = ""
        oPrj = CreateObject("ADODB.Recordset")
        sSql = "select fcslr from zw_xtzt"
        ' Single quotes in the key are doubled so it stays one string literal.
        sSql = sSql & " where fcsdm ='" & Replace(sKey, "'", "''") & "'"
        oPrj.Open(sSql, m_sConn, 3, 1)
        If Not oPrj.EOF Then OnGetOption = CommLib.clsComm.xFormat(oPrj(0).Value)
        oPrj.Close()
    End Function
End Class
