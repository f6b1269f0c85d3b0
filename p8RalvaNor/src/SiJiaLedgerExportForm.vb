' Lists ledger accounts found on a SQL Server, lets the user pick a year, a month range and
' accounts, and exports the periods, project types, projects, subjects, opening balances and
' vouchers of each checked account through the shared export class. OnLoadAcct or OnLoadAcctMore,
' chosen by m_eLoadType, builds a DataTable of accounts, and each row becomes a tree node that
' carries the row in its Tag. Selecting a node builds m_sConn for that database and reloads the
' year range and month list from cw_Warrant. OnTranProc walks the checked leaves, and iniTranPar
' points the shared client at each account database before the base batch step. OnMyTranProc
' copies the run settings from the base and runs the export steps in a fixed order, all sharing
' the progress bar pAvi and the year and period fields.
Imports CommLib
Imports p8Form
Public Class SiJiaLedgerExportForm

    ''' <summary>
    ''' Shared settings object that OnP8Start fills. Every query and export step reuses its
    ''' MyP8Client, whose ConnectionString is switched between master and the account database as
    ''' needed.
    ''' </summary>
    Dim mFormInfo As New clsForm
    '包含数据库ID,DataBase,CoType
    Dim m_vBegDate() As Date

    ''' <summary>
    ''' Connection string to the current account database. OnLoadTreeItem and iniTranPar set it, and
    ''' OnLoadYear and OnLoadPeriod read it, so it stays empty until an account node has been
    ''' selected or exported.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' Account table row for the account being viewed or exported. Its columns are ZtBh, ZtName,
    ''' Database, ServerName, DBType and DispName, and column 2 holds the database name.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress bar created in OnTranProc. Every export step adds a step to it and polls xStoped,
    ''' so a cancel ends the run after the current file.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim m_dbArr As ArrayList() = Nothing

    Dim sBegDate, sEndDate, strDate As String
    ''' <summary>
    ''' Year and inclusive month range for the export, copied from the base at the start of
    ''' OnMyTranProc and read by the balance and voucher steps.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer

    Dim iExportInfo As ArrayList   '数组
    ''' <summary>
    ''' Result of DBExpand.xSQL_FindDB. OnLoadAcct reads its first item as a DataTable whose first
    ''' column holds database names.
    ''' </summary>
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Level count passed to the subject, balance and voucher exports. The only assignment in this
    ''' class sets it to 0, in OnTranProjectType.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    '记录系统所包括的表结构信息及ID
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base is started with Nothing first. The collect type, allowed database types and
        ' export info are then set, and only after that is the base started again with the filled
        ' object, so it sees the finished settings.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        '设置数据包含的表
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        '数据库类型SQLServer

        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' No search results are offered, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Automatic search does nothing and returns False, and its argument is ignored.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHandler

        Exit Function
ErrHandler:

    End Function

    ''' <summary>
    ''' Finds, through master, the databases that hold cw_Warrant, then reads each one's company
    ''' name to build the account table for the tree.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHandler
        Dim db As Integer '指示含有已建的数据库个数;

        '获取包含数据库信息的连接字符串
        Dim StrConn As String
        ' Connects by server name when bolConWithServer is set, and otherwise by IP, instance and
        ' port. Both branches connect to master, so other databases can be listed and queried by
        ' three-part names.
        If bolConWithServer Then
            StrConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", _
              Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            StrConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, _
              Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = StrConn

        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "cw_Warrant", 0)
        ' The row count of the first returned table is the number of candidate account databases.
        db = CType(SvAcct(0), DataTable).Rows.Count

        Dim tb As New DataTable
        tb.TableName = "AcctData"
        tb.Columns.Add("ZtBh")
        tb.Columns.Add("ZtName")
        tb.Columns.Add("Database")
        tb.Columns.Add("ServerName")
        tb.Columns.Add("DBType")
        tb.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tb.Columns.Add("DispName")

        If db > 0 Then
            Dim strSQL As String = ""
            For i As Integer = 0 To db - 1
                If i <> 0 Then strSQL += vbCrLf & " Union All " & vbCrLf
                ' Builds one SELECT per database, joined by UNION ALL, each returning the database
                ' name as a literal plus CompanyName from that database's sh_ParameterSet. Single
                ' quotes are doubled inside the literal and closing brackets are doubled inside
                ' the bracketed identifier, so unusual database names still form valid SQL.
                strSQL += " select distinct '" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(i)(0)), "'", "''") & "',CompanyName "
                strSQL &= " from [" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(i)(0)), "]", "]]") & "].dbo.sh_ParameterSet"

            Next
            ' Sorts the combined result by database name. A database with several distinct
            ' CompanyName values yields several rows, and so several tree entries that share one
            ' database.
            strSQL += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = StrConn
            mFormInfo.MyP8Client.CommandText = strSQL
            Dim DTtmp As DataTable = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(DTtmp) OrElse DTtmp.Rows.Count = 0 Then
                ModPub.MsgBox("无四佳帐套!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            Dim drow As DataRow
            For i As Integer = 0 To DTtmp.Rows.Count - 1
                ' Rows with an empty name are skipped, but the code is still taken from the row
                ' index, so numbering can have gaps. For example, if the second of three rows is
                ' skipped, the codes are 001 and 003.
                If clsComm.xFormat(DTtmp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    drow = tb.NewRow
                    drow("ZtBh") = Format(i + 1, "000")   '返回帐套编码,传入程源需要去掉001,
                    drow("ZtName") = clsComm.xFormat(DTtmp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    drow("Database") = clsComm.xFormat(DTtmp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    drow("ServerName") = Me.cobServer.Text ' 服务器名称
                    drow("DBType") = m_DataBaseType
                    ' DispName becomes the node text, for example 002|CompanyName. iniTranPar
                    ' later splits it on the bar.
                    drow("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(DTtmp.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    tb.Rows.Add(drow)
                End If
            Next
            Return tb
        Else
            ' When no database has cw_Warrant, a message is shown and Nothing is returned, which
            ' makes OnLoadTree stop without filling the tree.
            ModPub.MsgBox("无四佳财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Exit Function
ErrHandler:
        ' Any error is shown in a message box, and the function returns Nothing.
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Lists every non-system database and keeps those that have a user table named
    ''' sh_ParameterSet, without requiring cw_Warrant. Display names use the database name instead
    ''' of a company name.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable

        On Error GoTo ErrHandler
        Dim dt As DataTable = Nothing
        Dim tmpDT As DataTable = Nothing

        Dim StrConnMaster As String
        If bolConWithServer Then
            StrConnMaster = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", _
             Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            StrConnMaster = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, _
             Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim strSQL As String
        strSQL = " Select name "
        strSQL = strSQL & " from sysdatabases "
        ' Built-in and sample databases are excluded by their upper-cased name, so the match
        ' ignores case.
        strSQL = strSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        strSQL = strSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = StrConnMaster
        mFormInfo.MyP8Client.CommandText = strSQL

        tmpDT = mFormInfo.MyP8Client.GetDataTable
        strSQL = ""
        If IsNothing(tmpDT) OrElse tmpDT.Rows.Count = 0 Then
            ModPub.MsgBox("无四佳帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To tmpDT.Rows.Count - 1
            If strSQL <> "" Then
                strSQL += vbCrLf & "union all" & vbCrLf
            End If
            ' Each branch selects the database name twice from that database's own sysobjects. It
            ' returns a row only when a user table (type U) named sh_ParameterSet exists there, so
            ' databases without that table drop out of the union.
            strSQL = strSQL & " select '" & Replace(Convert.ToString(clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)), "'", "''") & "' n1"
            strSQL = strSQL & ",'" & Replace(Convert.ToString(clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)), "'", "''") & "' n2"
            strSQL = strSQL & " from [" & Replace(Convert.ToString(clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)), "]", "]]") & "].dbo.sysobjects "
            strSQL += " where upper(name) like 'SH_PARAMETERSET' and type ='U'"
        Next


        If strSQL <> "" Then
            strSQL += " order by 1"
        End If
        If strSQL = "" Then
            ModPub.MsgBox("无四佳帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = StrConnMaster
        mFormInfo.MyP8Client.CommandText = strSQL
        tmpDT = mFormInfo.MyP8Client.GetDataTable
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        ' If no database has the table, a message is shown and Nothing is returned.
        If IsNothing(tmpDT) OrElse tmpDT.Rows.Count = 0 Then
            ModPub.MsgBox("无四佳帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i As Integer = 0 To tmpDT.Rows.Count - 1
            If clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim drow As DataRow = dt.NewRow
                drow("ZtBh") = Format(i + 1, "000")
                drow("ZtName") = clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                drow("Database") = clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                drow("ServerName") = Me.cobServer.Text
                drow("DBType") = m_DataBaseType
                drow("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(tmpDT.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                dt.Rows.Add(drow)
            End If
        Next
        Return dt
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The arguments are ignored. The base is cleared with 0, 0, and the range is then taken from
    ''' the first and last distinct voucher years in cw_Warrant, so years with no vouchers that lie
    ''' between them still fall inside the range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandler
        Dim SQLstr As String = ""
        Dim iBeg As Integer
        Dim iEnd As Integer

        SQLstr = "Select distinct year(warrantDate)"
        SQLstr = SQLstr & " from cw_Warrant order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQLstr
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' With no vouchers, the message is shown and 0, 0 is still passed to the base.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBeg = dt.Rows(0)(0)
            iEnd = dt.Rows(dt.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists, in order, the distinct months that have vouchers in the base's start year, and
    ''' ignores its argument. Only months that are present are offered, so vouchers in months 1, 2
    ''' and 5 give the list 1, 2, 5.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim tmpArr As New ArrayList
        Dim SQLstr As String = ""


        Dim db, sr As Long
        db = 0 : sr = 0
        CurYear = mFormInfo.iBegYear
        SQLstr = "Select distinct month(warrantDate)"
        SQLstr = SQLstr & " from cw_Warrant "
        SQLstr += " Where year(warrantDate) = " & CurYear
        SQLstr = SQLstr & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQLstr
        Dim DT As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else

            For i As Integer = 0 To DT.Rows.Count - 1
                tmpArr.Add(DT.Rows(i)(0))
            Next

        End If
        MyBase.OnLoadPeriod(tmpArr)
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHandler

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)
        Dim dt As DataTable = Nothing
        ' m_eLoadType picks the discovery query. For any other value dt stays Nothing and the tree
        ' is left empty.
        If m_eLoadType = frmP8Form.eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If IsNothing(dt) Then Exit Sub

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Column 5 is DispName, for example 001|CompanyName.
            Dim tmpTreeNode As TreeNode = Me.TVItems.Nodes.Add(dt.Rows(i).Item(5)) '// 2.加入一个节点对象到帐套列表中
            tmpTreeNode.Tag = dt.Rows(i)        '// 3.保存帐套信息到帐套树的节点Tag当中
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim tmpName As String = ""
        ' Only nodes tagged with an account DataRow are handled, and any other tag does nothing.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            ' Column 2 is Database. The connection is rebuilt for that database using the same
            ' server and login fields that were used for master.
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", _
                     Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, _
                      Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years are loaded before periods, because OnLoadPeriod reads its year from
            ' mFormInfo.iBegYear.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk of the tree. A checked leaf tagged with a DataRow is exported through
    ''' iniTranPar, and any other node is searched in turn, so accounts are handled one at a time in
    ''' tree order. The result is True only when such a leaf is a direct child of e, and OnTranProc
    ''' ignores it.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNode As TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(vNode)
            Else '//**带判断部件选择的树
                GetNode(vNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Makes one account current by setting vAcct, mDBName and sCompanyName, then points the shared
    ''' client at that database, so the base batch step that follows works on this account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the trimmed text after the first bar, up to any next bar, so
        ' 002|CompanyName gives CompanyName. Text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                         cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                      txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean

        ' When the base's input check fails, nothing is exported and no progress bar is created.
        If Not MyBase.OnCheckInput Then
            Exit Function
        End If

        ' The progress bar must exist before GetNode runs, because every export step adds steps to
        ' pAvi and polls it for a cancel. Its total comes from clsProStep.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pcStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pcStep.OnGetSetp(), 0)
        Call GetNode(TVItems)
        ' OnTranBatchOK is called once, after all checked accounts have been walked.
        MyBase.OnTranBatchOK()

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolReturn As Boolean = False
        m_dbArr = Nothing
        ' The run settings are copied from the base into fields so that the step functions below
        ' can read them without parameters.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '###########################################################################################################
        '//  2. 创建主文件，并推进进度步
        '// 一般来说一个表作为一个进度即可
        '###########################################################################################################
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The main definition file is written first. Its period count is the size of the inclusive
        ' range, so months 3 to 5 give 5 - 3 + 1 = 3. A failure here returns False before any data
        ' file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                    EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        '****************************************************************************************************
        ' 以下开始选择性的导出........
        '****************************************************************************************************

        '*************************************导出凭证信息*******************************************************
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '1 - 期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            '2 - 项目分类 109
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            '3 - 项目 108
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '4 - 会计科目 104
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            '5 - 科目余额 105
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            '6 - 凭证 106
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Reached only when every selected step returned True. The steps run in the order period,
        ' project type, project, subject, balance, voucher, and each is skipped when
        ' CheckExportFile excludes its file type. The first failure or cancel returns False.
        mExportClass.OnExportOK()
        bolReturn = True


        Return bolReturn
    End Function
    '****************************************************************************************************
    ' 以上是导出的主要进程....
    '****************************************************************************************************

    '1 - 期间 101
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods for CurYear, whatever month range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, _
                CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        '   撤消导出
        If pAvi.xStoped() Then Exit Function
        ' Reached only after a successful export with no cancel. A cancel returns False, which
        ' stops OnMyTranProc before the next file.
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '2 - 项目分类 109
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        ' Resets the level count that the subject, balance and voucher steps pass on.
        iMaxProjectCount = 0

        OnTranProjectType = False
        ' No query is built here. An empty string is passed, with a level of 1 and the Boolean
        ' argument set to False.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
             mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        '   撤消导出,,这是外面的进度条
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    '3 - 项目 108
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        OnTranProject = False
        ' Same call shape as the project type step, but with the project file type.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
             mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        '   撤消导出,,这是外面的进度条
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    '4 - 会计科目 104
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False
        ' Subject columns, in export order: code, name, first character of the code, direction (1
        ' when BalanceDirection is 借方, -1 for any other value including NULL), a constant 0,
        ' parent code, imageindex plus 1, and EndFlag. A parent code of 0 becomes an empty string,
        ' so code 1001 with parent 0 gives first character 1 and an empty parent.
        sSql = " SELECT  SubjectCode , SubjectName ,"
        sSql = sSql & " left(SubjectCode,1),case when BalanceDirection='借方' then 1 else -1 end  , 0,"
        sSql = sSql & " case when ParentCode='0' then '' else ParentCode end , imageindex+1 , EndFlag "
        sSql = sSql & " FROM cw_Subject order by 1"

        ' Written under the iExportAccount2 file type, while OnMyTranProc selects this step by
        ' iExportAccount.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, _
             mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        '   撤消导出,,这是外面的进度条
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Class-level loop counter, used only by the monthly loop in OnTranGLBal.
    ''' </summary>
    Dim i As Integer
    '5 - 科目余额 105
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False
        ' Monthly mode exports one balance set per month in the range, each with an empty query.
        ' The Boolean argument is False for the first month and True after it, so months 3 to 5
        ' give False, True, True.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then  '是逐月
            For i = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                '   撤消导出,,这是外面的进度条
                If pAvi.xStoped() Then Exit Function
            Next
        Else
            ' Otherwise only opening balances are exported: BeginValue from the month-1 rows of
            ' cw_SubjectMoth, with 0 as the third column.
            sSql = "SELECT SubjectCode, BeginValue,0 FROM cw_SubjectMoth WHERE (MonthName = 1) order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
         mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            '   撤消导出,,这是外面的进度条
            If pAvi.xStoped() Then Exit Function
        End If

        ' One progress step is added for the whole balance export, in either mode.
        pAvi.xAddStep()


        OnTranGLBal = True
    End Function

    '6 - 凭证 106
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False
        sSql = ""
        ' Columns, in order: an empty first value, line date, line month, voucher type name,
        ' voucher code, attachment count, subject, summary text, debit amount, credit amount, two
        ' zeros, and zhizheng.
        sSql = "SELECT ''"
        sSql = sSql & ",cw_WarrantSub.warrantDate"
        sSql = sSql & ",cw_WarrantSub.WarrantMonth"
        sSql = sSql & ",cw_Warrant.WarrantTName"
        sSql = sSql & ",cw_Warrant.WarrantCode"
        sSql = sSql & ",cw_Warrant.AffixNumber"
        sSql = sSql & ",cw_WarrantSub.SubjectCode"
        sSql = sSql & ", cw_WarrantSub.Resume"
        sSql = sSql & ",cw_WarrantSub.BorrowValue "
        sSql = sSql & ",cw_WarrantSub.LendValue"
        sSql = sSql & ",0"
        sSql = sSql & ",0 "
        sSql = sSql & ",cw_Warrant.zhizheng"
        sSql = sSql & " FROM cw_Warrant INNER JOIN cw_WarrantSub "
        ' A header matches its lines only when code, type, month and year all agree (the ledger
        ' keeps every year's vouchers), so none of the four keys can be dropped.
        sSql = sSql & "  ON cw_Warrant.WarrantCode = cw_WarrantSub.WarrantCode AND  cw_Warrant.TypeId = cw_WarrantSub.Typeid AND  cw_Warrant.WarrantMonth = cw_WarrantSub.WarrantMonth AND year(cw_Warrant.warrantDate) = year(cw_WarrantSub.warrantDate)  "
        ' The year and month filters are on the line date, not the header date.
        sSql += " where year(cw_WarrantSub.warrantDate)=" & CurYear
        ' The year and period integers are concatenated into the SQL text. BETWEEN includes both
        ' ends, so 3 to 5 takes months 3, 4 and 5.
        sSql += " and month(cw_WarrantSub.warrantDate) between " & BegPeriod & " and " & EndPeriod
        ' Sorting by month, type name and voucher code keeps the lines of each voucher together in
        ' the output.
        sSql = sSql & " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
         mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        '   撤消导出,,这是外面的进度条
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()


        OnTranGLVoucher = True
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in
        ' mclsExportFileType.mArrExportFileType. The parameter i shadows the class field of the
        ' same name.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
