' Reads financial data from an accounting system kept in SQL Server and writes it to export files
' through the shared export class. Startup registers SQL Server as the one database type and
' financial data as the one export kind. Search finds the client install from its Start-menu
' shortcut, and auto-search fills the server name from the client's ini file. Loading the tree
' lists accounts either from a registry table in master or from databases holding a sysconfig
' table. Selecting or transferring a node points the shared connection string at that account's
' database. OnMyTranProc writes the define file and then each selected table in a fixed order,
' stopping at the first failure.
Imports System.Windows.Forms
Imports p8Form.frmP8Form
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports System.Data
Public Class frmJSSCSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings passed to the base form; its MyP8Client is the shared query client whose
    ''' ConnectionString every loader and exporter resets before use.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As DateTime
    ''' <summary>
    ''' Points at master while accounts are being listed, and at the selected account database after
    ''' a node is chosen or transferred; xGetCompanyName also runs on it.
    ''' </summary>
    Dim m_sConn As String = "" '当前连接字符串
    Dim mDBName As String = ""
    ''' <summary>
    ''' DataRow taken from the current tree node's Tag; item 2 holds the account database name.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr As System.Collections.ArrayList() = Nothing
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' Year and period range read by every export query; OnMyTranProc copies them from the form,
    ''' and OnLoadPeriod also sets CurYear from the begin year.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' The base start is called first with Nothing and again after the collect type, database type
    ''' and export kind are filled in, so the base sees the finished settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase '必须实现基类的赋初值，赋当前采集的类型；
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns a list holding one hashtable with sName (a display label) and sPara (the install
    ''' folder) when the client shortcut is found, otherwise an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        '*****搜索客户端的程序路径
        Dim hsTmp As New Hashtable
        Dim CoList As New ArrayList
        '读快捷方式文件
        Dim sPath1 As String = ""
        Dim sPath2 As String = ""
        sPath2 = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs)
        If sPath2 <> "" Then
            ' Checks the current user's Programs menu first for the client's shortcut.
            sPath2 += "\精算·生产\标准版.lnk"
        End If
        If System.IO.File.Exists(sPath2) Then
            sPath2 = Lnkrder(sPath2)
            sPath2 = xGetPath(sPath2)
        Else
            ' Falls back to the All Users profile by swapping the user-name folder in the path,
            ' using a case-sensitive match.
            sPath2 = Replace(sPath2, "\" + System.Environment.UserName + "\", "\All Users\", , , CompareMethod.Binary)
            If System.IO.File.Exists(sPath2) Then
                ' The shortcut target is an executable, so xGetPath strips the file name to leave
                ' its folder.
                sPath2 = Lnkrder(sPath2)
                sPath2 = xGetPath(sPath2)
            Else
                Return CoList
            End If
        End If
        sPath1 = "精算标准版@(SQL Server)"
        hsTmp = New Hashtable
        hsTmp.Add("sName", sPath1)
        hsTmp.Add("sPara", sPath2)
        CoList.Add(hsTmp)
        Return CoList
    End Function

    ''' <summary>
    ''' StartPara is the install folder found by OnP8Search; the server box is filled only when
    ''' clicfg.ini exists in that folder.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim bolRet As Boolean = False

        If StartPara <> "" Then
            StartPara += "\clicfg.ini"
            If System.IO.File.Exists(StartPara) Then
                Dim vSer As String = Trim(xReadProFile(StartPara, "TCPUDP", "SearchList"))
                ' An empty SearchList entry falls back to "(local)", the default local SQL Server
                ' instance.
                vSer = IIf(vSer = "", "(local)", vSer)
                cobServer.Text = vSer
                bolRet = True
            End If
            Return True
        End If
        Return bolRet
        Exit Function
L0:

    End Function
    ''' <summary>
    ''' Lists accounts from the TsAccount table in master, ordered by aid; returns Nothing, after a
    ''' message, when the table is absent or empty or an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sSQL As String
        Dim m_rst As DataTable = Nothing
        OnLoadAcct = m_rst

        ' The server name alone is used when bolConWithServer is set; otherwise the connection is
        ' built from the IP, instance and port boxes.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        '判断精算的帐套信息文件
        sSQL = " select * from sysobjects"
        sSQL += " where name='TsAccount'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        m_rst = mFormInfo.MyP8Client.GetDataTable()
        ' Confirms TsAccount exists in master before reading it, so a server without it shows a
        ' message instead of a SQL error.
        If IsNothing(m_rst) = True OrElse m_rst.Rows.Count = 0 Then
            MsgBox("无精算财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' Column order matters: OnLoadTree shows column 1 as the node text, and OnLoadTreeItem
        ' reads column 2 as the database name.
        sSQL = "select aid"
        sSQL += " ,accountname"
        sSQL += " ,accountdb "
        sSQL += " from TsAccount "
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        m_rst = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(m_rst) = True OrElse m_rst.Rows.Count = 0 Then
            MsgBox("无精算财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Return m_rst
        Exit Function
L0:
        MsgBox(Err.Description, vbCritical)

    End Function
    ''' <summary>
    ''' Builds the same three-column shape as OnLoadAcct from the databases that xSQL_FindDB returns
    ''' for the table name sysconfig, so OnLoadTree can treat both sources alike.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim m_rst As DataTable = Nothing
        OnLoadAcctMore = m_rst

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '得到所有帐套,放到树中
        '得到数据库别的帐套
        m_rst = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "sysconfig", 0)(0)
        ' The first column of the first table returned is used as both the account code and the
        ' database name.
        If IsNothing(m_rst) = True OrElse m_rst.Rows.Count = 0 Then
            MsgBox("无精算财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        '组织帐套结构的DataTBL
        Dim dtAcct As New DataTable
        With dtAcct
            .TableName = "AcctData"
            .Columns.Add("AcctCode")
            .Columns.Add("AcctName")
            .Columns.Add("Database")
        End With
        Dim rowTmp As DataRow
        Dim i As Integer
        Dim sCompanyName As String
        ' The company name is read from each database in turn, with m_sConn still pointing at
        ' master; xGetCompanyName switches database with USE.
        For i = 0 To m_rst.Rows.Count - 1
            rowTmp = dtAcct.NewRow
            rowTmp("AcctCode") = m_rst.Rows(i).Item(0) '财务数据库，就是帐套代码
            sCompanyName = xGetCompanyName(m_rst.Rows(i).Item(0))
            ' Example: database cw01 with company name ABC gives node text "cw01|ABC"; an empty
            ' company name leaves just "cw01". OnLoadTreeItem later splits on the "|".
            rowTmp("AcctName") = m_rst.Rows(i).Item(0) & IIf(sCompanyName = "", "", "|" & sCompanyName)
            rowTmp("Database") = m_rst.Rows(i).Item(0)
            dtAcct.Rows.Add(rowTmp)
        Next

        Return dtAcct

        Exit Function
L0:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Finds the earliest and latest years that have closed periods (cwover=1) in the current
    ''' account database and passes them to the base form.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iEndYearLocal As Integer
        Dim iStartYearLocal As Integer
        Dim bolRet As Boolean
        ' Clears the base year range first, so a failed query leaves it empty rather than showing
        ' the previous account's years.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim sSQL As String = ""
        sSQL = "select distinct iYear from cw_period where cwover=1 order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim rst As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rst) = True OrElse rst.Rows.Count = 0 Then
            Call MsgBox("该帐套年度信息已经丢失!", vbCritical)
            MyBase.OnLoadYear(iStartYearLocal, iEndYearLocal)
            Return bolRet
        End If
        ' The query sorts ascending, so the first row is the start year and the last row the end
        ' year.
        iStartYearLocal = rst.Rows(0).Item(0)
        iEndYearLocal = rst.Rows(rst.Rows.Count - 1).Item(0)

        MyBase.OnLoadYear(iStartYearLocal, iEndYearLocal)
        Return bolRet
        Exit Function

L0:
        MsgBox(Err.Description, vbCritical)
    End Function
    ''' <summary>
    ''' Loads the closed periods of the begin year and passes their month numbers to the base form.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim bolRet As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String
        Dim rst As New DataTable
        Dim ArrPeriod_ As New ArrayList
        CurYear = mFormInfo.iBegYear
        ' Period_Id is stored as year times 100 plus month, the same yyyymm form the export
        ' queries build; for example, 202103 % 100 gives 3.
        sSQL = "select Period_Id % 100 "
        sSQL += " from cw_period "
        sSQL += " where cwover=1 "
        sSQL += " and iyear=" & CurYear
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rst = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(rst) = True OrElse rst.Rows.Count = 0 Then
            Call MsgBox("该年度期间信息已经丢失!", vbCritical)
            Return bolRet
        End If
        Dim iLoop As Integer
        For iLoop = 0 To rst.Rows.Count - 1
            ArrPeriod_.Add(rst.Rows(iLoop).Item(0))
        Next
        MyBase.OnLoadPeriod(ArrPeriod_)
        Return bolRet
        Exit Function

L0:
        MsgBox(Err.Description, vbCritical)
    End Function
    ''' <summary>
    ''' Rebuilds the account tree from scratch; each node holds its account DataRow in Tag, which
    ''' both OnLoadTreeItem and GetNode rely on.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        '注意，tv.nodes 是从0 开始
        Dim i As Integer
        Dim tvNode As TreeNode
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)

        Dim dtAcct As DataTable = Nothing
        ' The base load type picks the source: single mode reads the TsAccount registry, multi
        ' mode scans the server's databases.
        If m_eLoadType = [p8Form].frmP8Form.eLoadType.Acct Then
            dtAcct = OnLoadAcct() '单帐套
        ElseIf m_eLoadType = [p8Form].frmP8Form.eLoadType.AcctMore Then '多帐套
            dtAcct = OnLoadAcctMore()
        End If
        If dtAcct Is Nothing Then
            Exit Sub
        End If
        For i = 0 To dtAcct.Rows.Count - 1
            ' Item 1 is accountname in single mode or the "code|company" text in multi mode.
            tvNode = TVItems.Nodes.Add(dtAcct.Rows(i).Item(1))
            tvNode.Tag = dtAcct.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, vbCritical)
    End Sub
    ''' <summary>
    ''' Runs when a node is selected: repoints the connection at that account's database and reloads
    ''' its years and then its periods, because periods depend on the begin year.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sNodeText As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)  '数据库
            ' Node text "code|company" yields the part after the bar; text without a bar is used
            ' whole.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text) '公司
            End If

            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first; each checked leaf that holds a DataRow is transferred via
    ''' iniTranPar, and any other node has its children searched.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim bolRet As Boolean
        Dim ChildNode As TreeNode
        For Each ChildNode In e.Nodes
            ' A checked node that still has children is not transferred itself, but its checked
            ' leaves are.
            If ChildNode.Checked AndAlso ChildNode.Nodes.Count = 0 AndAlso ChildNode.Tag.GetType Is GetType(DataRow) Then
                bolRet = True
                iniTranPar(ChildNode) '设置参数
            Else
                GetNode(ChildNode)
            End If
        Next
        Return bolRet
    End Function
    ''' <summary>
    ''' Applies the same node-to-connection setup as OnLoadTreeItem for one checked account, then
    ''' runs the base batch transfer against it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        Dim bolRet As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)  '数据库
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text) '公司
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The connection must already point at this account's database before the batch starts,
        ' because every export query runs on the shared client.
        OnTranBatch()
        Return bolRet
    End Function
    ''' <summary>
    ''' Entry point for a transfer: validates input, sets up the progress bar, transfers each
    ''' checked account through GetNode, then calls the base completion step.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        ' pAvi is created only here; OnMyTranProc and every OnTran method use it for tips, steps
        ' and cancel checks.
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vTmpPro As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(vTmpPro.OnGetSetp)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Exports one account: copies the form's year, period, path and export-kind settings into
    ''' fields, writes the define file, then writes each selected table in dependency order.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolRet As Boolean = False
        m_dbArr = Nothing
        '将界面项目参数赋值到变量
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Four auxiliary dimensions (employee, department, client, supplier); the balance and
        ' voucher queries emit exactly this many auxiliary columns.
        iMaxProjectCount = 4
        '######################
        bolRet = False
        pAvi.xSetTipText("正在创建主文件...")
        ' Period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                         mFormInfo.eDataBaseType, _
                                         iExportInfo, (EndPeriod - BegPeriod) + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' Each step runs only if its file type was chosen; any step returning False ends the
        ' method without OnExportOK, so the method returns False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then '期间表
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then '辅助核算类型
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then '辅助核算
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then '会计科目
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then '科目余额
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then '原始凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        bolRet = True
        Return bolRet

    End Function

    ''' <summary>
    ''' Writes a 12-month period table for CurYear through the shared export class, then stops if
    ''' the user cancelled.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""

        bolRet = False
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    ''' <summary>
    ''' Emits the four auxiliary types as fixed rows: E employee, D department, C client, S
    ''' supplier. These letters tag the project, account and voucher rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""
        iMaxProjectCount = 4
        bolRet = False
        ' The union with "order by 1" sorts the rows by letter, giving C, D, E, S.
        sSQL = "select 'E','个  人'"
        sSQL += " union select 'D','部  门'"
        sSQL += " union select 'C','客  户'"
        sSQL += " union select 'S','供应商'"
        sSQL += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    ''' <summary>
    ''' Lists every non-deleted auxiliary item tagged with its type letter, with constant filler
    ''' values in the last three columns.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""
        bolRet = False
        sSQL = "select 'E'"
        sSQL += " ,class_id"
        sSQL += " ,name"
        sSQL += " ,''"
        sSQL += " ,1"
        sSQL += " ,1 "
        sSQL += " from employees "
        sSQL += " where deleted =0 "
        sSQL += " union "
        sSQL += " select 'D'"
        sSQL += " ,class_id"
        sSQL += " ,name"
        sSQL += " ,''"
        sSQL += " ,1"
        sSQL += " ,1 "
        sSQL += " from department "
        sSQL += " where deleted =0 "
        sSQL += " union "
        sSQL += " select 'C'"
        sSQL += " ,class_id"
        sSQL += " ,name"
        sSQL += " ,''"
        sSQL += " ,1"
        sSQL += " ,1 "
        sSQL += " from clients "
        ' Clients and suppliers share the clients table and are told apart by their parent:
        ' children of the node named 客户 are clients, children of 供应商 are suppliers.
        sSQL += " where parent_id = (select class_id from clients where name='客户') and deleted =0 "
        sSQL += " union  "
        sSQL += " select 'S'"
        sSQL += " ,class_id"
        sSQL += " ,name"
        sSQL += " ,''"
        sSQL += " ,1 "
        sSQL += " ,1 "
        sSQL += " from clients "
        sSQL += " where parent_id = (select class_id from clients where name='供应商') and deleted =0 "
        sSQL += " order by 1,2 "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function

    ''' <summary>
    ''' Exports the chart of accounts below the top level, with the number of auxiliary checks and a
    ''' type letter for each check enabled on the account.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""

        bolRet = False
        sSQL = "select ca.serial_number"
        sSQL += " ,ca.name"
        sSQL += " ,left(ca.serial_number,1)"
        sSQL += " ,ca.direction"
        ' Combines the four check flags; the CASE columns that follow give E, D, C or S for each
        ' flag equal to '1' and NULL otherwise.
        sSQL += " ,ca.checkemployee + ca.CheckDepartment + ca.CheckClient + ca.CheckSupply"
        sSQL += " ,CASE ca.checkemployee WHEN '1' THEN 'E' END"
        sSQL += " ,CASE ca.CheckDepartment WHEN '1' THEN 'D' END"
        sSQL += " ,CASE ca.CheckClient WHEN '1' THEN 'C' END"
        sSQL += " ,CASE ca.CheckSupply WHEN '1' THEN 'S' END "
        ' Stored level 2 is the first exported level, so its parent code is blank; deeper accounts
        ' take the parent's serial number through the self-join.
        sSQL += ",case when ca.leveal-1=1 then '' else t2.serial_number end" '上级科目
        sSQL += ",ca.leveal-1" '科目级次
        ' An account with no children is flagged 1 as a leaf.
        sSQL += ",case when ca.child_number=0 then 1 else 0 end"
        sSQL += " from CW_Account ca"
        sSQL += " left join CW_Account t2 on ca.parent_id=t2.class_id"
        sSQL += " where ca.leveal > 1 and ca.deleted=0 "
        sSQL += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet

    End Function
    ''' <summary>
    ''' Writes account balances in one of two layouts, chosen by OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""

        bolRet = False
        '按科目牌号的顺序对帐
        If OnIsZZGLBal(mFormInfo) Then  '指定一条辅助生成余额，但是末级科目实际上只有一个
            ' Per-period rows from the summary table: opening balance signed by account direction,
            ' then the debit and credit amounts.
            sSQL = "select b.serial_number"
            sSQL += " ,a.iPeriod % 100"
            sSQL += " ,a.mb * b.direction"
            sSQL += " ,0"
            sSQL += " ,md"
            sSQL += " ,mc"
            sSQL += " ,0"
            sSQL += " ,0 "
            sSQL += " from CW_GLsum a "
            sSQL += " left join CW_Account b on a.a_ID=b.CWAccount_ID "
            ' Example: CurYear 2021 with periods 1 to 3 gives "between 202101 and 202103".
            sSQL += " where iPeriod between " & Format(CurYear, "0000") & Format(BegPeriod, "00") & " and " & Format(CurYear, "0000") & Format(EndPeriod, "00")
            sSQL += " and b.leveal > 1 "  '不过滤零期初的
            sSQL += " order by 2,1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False) Then Exit Function
            If pAvi.xStoped Then Exit Function
        Else
            sSQL = "select b.serial_number"
            Dim i As Integer
            ' One NULL per auxiliary column, so this part has the same column count as the
            ' CW_GLass part below; the loop count and the four joins must stay equal.
            For i = 0 To iMaxProjectCount - 1
                sSQL += ",NULL"
            Next
            sSQL += " ,a.mb * b.direction"
            sSQL += " ,0 "
            sSQL += " from CW_GLsum a "
            sSQL += " left join CW_Account b on a.a_ID=b.CWAccount_ID "
            ' The opening balance is the balance of the period before BegPeriod; for example, 2021
            ' with BegPeriod 1 gives iPeriod=202100.
            sSQL += " where iPeriod=" & Format(CurYear, "0000") & Format(BegPeriod - 1, "00")
            sSQL += " and b.leveal > 1 "  '不过滤零期初的
            sSQL += " union "
            sSQL += " select b.serial_number"
            sSQL += " ,c.class_id"
            sSQL += " ,d.class_id"
            sSQL += " ,e.class_id"
            sSQL += " ,f.class_id"
            sSQL += " ,a.mb"
            sSQL += " ,0 "
            ' Auxiliary balances for the same period, with each dimension id turned into its
            ' class_id code through the matching table.
            sSQL += " from CW_GLass a  "
            sSQL += " left join CW_Account b on a.a_id=b.CWAccount_ID "
            sSQL += " left join employees c on a.E_id=emp_id "
            sSQL += " left join department d on a.D_id=departmentId "
            sSQL += " left join clients e on a.c_id = e.client_id "
            sSQL += " left join clients f on a.s_id = f.client_id "
            sSQL += " where a.iperiod=" & Format(CurYear, "0000") & Format(BegPeriod - 1, "00")
            sSQL += " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    ''' <summary>
    ''' Exports the voucher lines for the period range, with header fields, auxiliary codes,
    ''' amounts, quantities and the name of the employee who entered the voucher.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim bolRet As Boolean
        Dim sSQL As String = ""
        bolRet = False
        sSQL = "select NULL"
        sSQL += " ,c.vchDate"
        sSQL += " ,a.period % 100 as period"
        sSQL += " ,e.fullname"
        sSQL += " ,c.voucherNo"
        sSQL += " ,c.attach"
        sSQL += " ,b.serial_number"
        sSQL += " ,f.class_id"
        sSQL += " ,g.class_id"
        sSQL += " ,h.class_id"
        sSQL += " ,i.class_id"
        sSQL += " ,a.comment"
        sSQL += " ,a.Debit"
        sSQL += " ,a.CreDit"
        sSQL += " ,a.DebitQty"
        sSQL += " ,a.CreditQty"
        sSQL += " ,d.name "
        sSQL += " from CW_AccountDetail a "
        sSQL += " left join CW_Account b on a.a_id=b.CWAccount_ID "
        ' Lines are matched to their voucher header on both VoucherID and period.
        sSQL += " left join CW_Accountidx c on a.VoucherID = c.VoucherID and a.period=c.period "
        sSQL += " left join employees d on c.InputEid =d.emp_id "
        sSQL += " left join CW_CountType e on c.voucherword=e.CountType_ID "
        sSQL += " left join employees f on a.E_id=f.emp_id "
        sSQL += " left join department g on a.D_id=g.departmentId "
        ' The same client id fills the client column or the supplier column, depending on which
        ' parent node the client sits under.
        sSQL += " left join clients h on a.c_id = h.client_id and h.parent_id = (select class_id from clients where name='客户') "
        sSQL += " left join clients i on a.c_id = i.client_id and i.parent_id = (select class_id from clients where name='供应商') "
        sSQL += " where a.period between " & Format(CurYear, "0000") & Format(BegPeriod, "00") & " and " & Format(CurYear, "0000") & Format(EndPeriod, "00")
        ' Sorted by period, then voucher date, then voucher number.
        sSQL += " order by 3,2,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolRet = True
        Return bolRet
    End Function
    ''' <summary>
    ''' Tests whether the numeric value of the file type is in the list of file types the user
    ''' selected.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Returns the folder part of a path. Example: "C:\A\B\app.exe" reversed finds its last
    ''' backslash 8 characters from the end, so the left 14 - 8 = 6 characters "C:\A\B" are kept.
    ''' </summary>
    Private Function xGetPath(ByVal sPath As String) As String
        On Error Resume Next
        Dim TmpStr As String = ""
        ' A trailing backslash is dropped first, so "C:\A\B\" gives "C:\A".
        If Strings.Right(sPath, 1) = "\" Then sPath = Strings.Left(sPath, Len(sPath) - 1) '取消最后一个'\'

        If InStr(1, sPath, "\") = 0 Then
            ' A path without a backslash has no folder part and yields an empty string.
            TmpStr = ""
        Else
            TmpStr = Strings.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If

        xGetPath = TmpStr
    End Function
    ''' <summary>
    ''' Resolves a shortcut through the WScript.Shell COM object; returns an empty string when the
    ''' file is missing, lacks a lowercase .lnk ending, or cannot be read.
    ''' </summary>
    Private Function Lnkrder(ByVal LnkPath As String) As String
        Dim TargetPath As String = ""
        If System.IO.File.Exists(LnkPath) = False Or Strings.Right(LnkPath, 4) <> ".lnk" Then '不是文件或不是快捷方式文件
        Else
            Try
                Dim sc, thelnk
                sc = CreateObject("wscript.shell")
                thelnk = sc.CreateShortcut(LnkPath)
                TargetPath = thelnk.targetpath
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try
        End If
        Lnkrder = TargetPath
    End Function

    ''' <summary>
    ''' Reads the full company name from the account database's sysconfig row named companyname; any
    ''' error or empty database name gives an empty string.
    ''' </summary>
    Private Function xGetCompanyName(ByVal sDBName As String) As String
        On Error GoTo L0
        Dim sSQL As String
        xGetCompanyName = ""
        If sDBName = "" Then Exit Function
        ' A closing bracket inside the name is doubled so the bracketed database name stays one
        ' identifier.
        sSQL = "USE [" & Replace(sDBName, "]", "]]") & "]" & vbCrLf
        sSQL += " declare @str varchar(8000) "
        sSQL += " declare @str2 varchar(8000) "
        sSQL += " select @str=comment from sysconfig where sysname ='companyname' "
        ' The comment holds tagged values: the 公司全名 tag wrapped in Chr(1) marks spans 6
        ' characters, so +6 starts right after it.
        sSQL += " set @str2=substring(@str,charindex('" & Microsoft.VisualBasic.Chr(1) & "公司全名" & Microsoft.VisualBasic.Chr(1) & "',@str)+6,len(@str)-charindex('" & Microsoft.VisualBasic.Chr(1) & "公司全名" & Microsoft.VisualBasic.Chr(1) & "',@str)-6)"
        ' The value runs up to the next Chr(2), which closes it.
        sSQL += " select left(@str2,charindex('" & Microsoft.VisualBasic.Chr(2) & "',@str2)-1) as Name"

        Return GetSQLValues(m_sConn, sSQL)
L0: '出错
    End Function
    ''' <summary>
    ''' Runs a scalar query on a fresh client for the given connection and returns the formatted
    ''' text; an error returns an empty string.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0
        Dim mvarConn As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        mvarConn.ConnectionString = sConn
        mvarConn.CommandText = sSQL
        Dim m_tmpStr As String
        m_tmpStr = CommLib.clsComm.xFormat(mvarConn.GetValue.ToString())
        If m_tmpStr <> "" Then
            GetSQLValues = m_tmpStr
        Else
            GetSQLValues = ""
        End If
        Exit Function
L0:
        GetSQLValues = ""
    End Function
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Number of auxiliary dimension columns passed to the export class and used to pad the balance
    ''' query.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim i As Integer
End Class
