' Reads accounting data from SQL Server ledgers and writes it into export files through the shared
' export form base. The user connects either by server name or by IP, instance and port. Accounts
' come from a system database or from a scan of the master database, and picking a tree node
' points the shared client at that ledger and reloads its years and periods. A transfer walks the
' tree and, for each checked leaf, resets the connection and company name before calling the base
' batch routine. The export routine writes a definition file first, then periods, project types,
' projects, accounts, balances and vouchers, each only when selected, resolving table names per
' year with a fallback to the unsuffixed name.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsReg
Imports CommLib.clsFormExpand
Imports p8Form.clsForm
Imports SysProg.clsCommand

Imports System.Windows.Forms.TreeNode
Imports System.Data
Imports CommLib.clsExportTran
Imports System.Collections

Public Class frmJQCWSQL

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base in OnP8Start; its MyP8Client is the shared client whose
    ''' connection string each load and export step resets before running SQL.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm()

    '数据库
    Dim m_vBegDate() As Date, m_sConn As String = "", mDBName As String = ""
    ''' <summary>
    ''' Row from the selected or transferred tree node's Tag; column 0 is used as the ledger
    ''' database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Used to create the private clients in GetSQLValues and fn_Check.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Created in OnTranProc and used by every export step for tip text, step counting and stop
    ''' checks, so the export steps rely on OnTranProc having run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    '2010-3-25导出多个流水号[]
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String, sEndDate As String, strDate As String
    Private CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer, iExportInfo As ArrayList
    ''' <summary>
    ''' Passed as the last argument to the account, balance and voucher exports, and sets how many
    ''' blank project columns the opening-balance union pads.
    ''' </summary>
    Private iMaxProjectCount As Integer = 4
    ''' <summary>
    ''' Class-level counter reused by the loops in OnTranGLBal.
    ''' </summary>
    Private i As Integer, s As String, sBegPeriod As String
#Region " Windows 窗体设计器生成的代码 "

    Public Sub New()
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        '在 InitializeComponent() 调用之后添加任何初始化
    End Sub

#End Region

    ''' <summary>
    ''' Restricts the form to SQL Server, database collection and financial export info, then gives
    ''' the filled settings to the base; the base is first called with Nothing before they are
    ''' filled.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Looks up a server name under HKEY_LOCAL_MACHINE; only when one is found does it read the
    ''' database user and return one entry whose sPara is "server|user", the format OnAutoSearch
    ''' splits. With no server the list comes back empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err_
        Dim sServer As String, htResult As New Hashtable(), arrList As New ArrayList()
        Dim sUid As String
        '查找本地是否有ProAccount系列帐套,如果有,则获得[服务器名及登录ID]信息
        sServer = RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                               "SOFTWARE\JoinCheer\ProAccount", _
                               "ServerName", "")
        If sServer <> "" Then
            sUid = RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                             "SOFTWARE\JoinCheer\ProAccount\MSSQL", _
                             "DatabaseUser", "")
            htResult = New Hashtable()
            htResult.Add("sName", "久其财务管理系统v4@(SQL Server)")
            htResult.Add("sPara", sServer + "|" + sUid)
            arrList.Add(htResult)
        End If
        Return arrList
' On error a message is shown and the function returns Nothing instead of a list.
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Fills the server and user boxes from "server|user"; for example "SRV|sa" gives server SRV
    ''' and user sa and returns True. Empty input returns False; input without '|' fails at index 1
    ''' and jumps to err_, returning False with only the server box set.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_

        Dim bolResult As Boolean = False, sPara As String
        sPara = StartPara

        bolResult = False
        If sPara <> "" Then '例如:OnAutoSearch("Server|Uid")----->移动帐套
            cobServer.Text = Split(sPara, "|")(0)
            txtUID.Text = Split(sPara, "|")(1)
            bolResult = True
        End If

err_:
        Return bolResult
    End Function

    ''' <summary>
    ''' Lists accounts from the Accounts table of the JASYSTEM database. Column 0 appends '_jas' to
    ''' AccountFlag and is later taken as the ledger database name; flag A1 named Demo gives
    ''' 'A1_jas' and 'A1 | Demo'. Returns Nothing, after a message, when no rows come back or on
    ''' error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo err_
        Dim sSQL As String
        Dim dtAcct As DataTable = Nothing '账户信息表 
        OnLoadAcct = Nothing

        ' bolConWithServer chooses between the server name box and the IP, instance and port
        ' boxes; every connection string in this form is built with the same choice.
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "JASYSTEM", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "JASYSTEM", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select AccountFlag  + '_jas'"
        sSQL = sSQL & " ,AccountFlag + ' | ' + ACCOUNTNAME"
        sSQL = sSQL & " ,ZTUNITNAME "
        sSQL = sSQL & " from Accounts"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtAcct) = True OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("无久其财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Return dtAcct
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Asks xSQL_FindDB, over a master connection, for databases matching "GL_AccountSetting" and
    ''' uses the first table of its result. For each non-empty name it reads ZTUNITNAME from ZTinfo
    ''' in that database; database L1 with unit North shows as "L1|North", and a name alone when the
    ''' lookup yields an empty string. Returns Nothing when nothing is found.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo err_
        Dim dtZT As DataTable, drNew As DataRow
        Dim arrList As New ArrayList(), dtFindResult As DataTable = Nothing

        OnLoadAcctMore = Nothing

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        arrList = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GL_AccountSetting")
        If arrList(0).Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
            Exit Function
        End If
        dtFindResult = arrList(0)

        dtZT = New DataTable()
        dtZT.TableName = "AcctData"
        dtZT.Columns.Add("DBName")
        dtZT.Columns.Add("ZtShow")
        dtZT.Columns.Add("ZtName")
        If IsNothing(dtFindResult) = True OrElse dtFindResult.Rows.Count = 0 Then
            MsgBox("无久其财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer, sDBName As String, sTmp As String, strZt As String
        For i = 0 To dtFindResult.Rows.Count - 1
            If xFormat(dtFindResult.Rows(i).Item(0)) <> "" Then '帐套名判断
                sDBName = dtFindResult.Rows(i).Item(0)
                sTmp = "select ZTUNITNAME from ZTinfo"
                If bolConWithServer = True Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                ' GetSQLValues uses its own client, so the shared client stays on master through
                ' the loop while m_sConn changes per database.
                strZt = GetSQLValues(m_sConn, sTmp)

                drNew = dtZT.NewRow()
                drNew("DBName") = sDBName
                drNew("ZtShow") = sDBName & IIf(strZt = "", "", "|" & strZt)
                drNew("ZtName") = strZt
                dtZT.Rows.Add(drNew)

            End If
        Next

        Return dtZT
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' The parameters are ignored: the base is first called with zeros, then with the minimum and
    ''' maximum ZTYear of ZTPeriod in the ledger named by m_sConn. When no row comes back a message
    ''' is shown and the unset locals pass 0 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)

        On Error GoTo err_
        Dim sSQL As String, iBegYear As Integer, iEndYear1 As Integer
        sSQL = "select  min(ZTYear)"
        sSQL = sSQL & " ,max(ZTYear)"
        sSQL = sSQL & " from ZTPeriod"
        sSQL = sSQL & " order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim dtYear As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If Not IsNothing(dtYear) AndAlso dtYear.Rows.Count <> 0 Then
            iBegYear = dtYear.Rows(0).Item(0)
            iEndYear1 = dtYear.Rows(0).Item(1)
        Else
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        End If

        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function

err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Takes the year from mFormInfo.iBegYear, lists the distinct ZTMonth values of that year in
    ''' ascending order and hands them to the base; after a message the list is empty when nothing
    ''' is found. It queries m_sConn, so the ledger connection must be set first.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_
        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String, dtPeriod As DataTable = Nothing, arrList As New ArrayList()

        '******************************界面变量************************************************

        CurYear = mFormInfo.iBegYear

        sSQL = "select distinct ZTMonth "
        sSQL = sSQL & " from ZTPeriod "
        ' CurYear is an Integer, so it is concatenated without quotes.
        sSQL = sSQL & " where ZTYear = " & CurYear
        sSQL = sSQL & " order by 1"


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtPeriod = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(dtPeriod) AndAlso dtPeriod.Rows.Count <> 0 Then
            Dim I As Integer

            For I = 0 To dtPeriod.Rows.Count - 1
                arrList.Add(dtPeriod.Rows(I).Item(0))
            Next

        Else
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        End If

        MyBase.OnLoadPeriod(arrList)

        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Chooses the account source by m_eLoadType; any other load type passes Nothing to the base.
    ''' Once the base has built the tree, the first account is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_
        Dim dtAcct As DataTable = New DataTable() 'modify on 2004-10-29

        '数据库类型判断
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        dtAcct = Nothing
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            dtAcct = OnLoadAcct() '获得账户
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            dtAcct = OnLoadAcctMore()
        End If

        MyBase.OnLoadTree(dtAcct)
        OnSelectFristAcct(TVItems)
        Exit Sub

err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Only nodes whose Tag is a DataRow are accounts. The connection is set before OnLoadYear and
    ''' OnLoadPeriod because both run against m_sConn. The company name is the trimmed text after
    ''' '|', so "A1 | Demo" gives "Demo"; without '|' the whole text is used.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(0)

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk in tree order: each checked leaf whose Tag is a DataRow is transferred
    ''' through iniTranPar, and every other node is descended into, so a checked node that has
    ''' children is not exported itself.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes

            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next

    End Function

    ''' <summary>
    ''' Repeats the connection and company-name setup of OnLoadTreeItem without reloading years,
    ''' then runs the base batch for that account; the fields are overwritten per node, so each
    ''' batch uses the connection of the node that started it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(0)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function


    ''' <summary>
    ''' Stops when the base input check fails. The progress bar, sized by clsProStep's step count,
    ''' is stored in both mFormInfo.TranPgr and pAvi before the tree walk because the export steps
    ''' call pAvi; OnTranBatchOK runs after all nodes.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If MyBase.OnCheckInput() = False Then Exit Function

        Dim m_clsProStep3 As p8Form.clsProStep
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        m_clsProStep3 = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(m_clsProStep3.OnGetSetp)

        GetNode(TVItems)

        MyBase.OnTranBatchOK() '2010-3-25
    End Function


#Region "导出函数"
    '2010-3-25 
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into the number form held in the selected file-type list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the base's year, period range and path into the fields the steps read. The definition
    ''' file gets the period count EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3. Steps run in
    ''' a fixed order, and any failing step exits with False without calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolResult As Boolean = False
        m_dbArr = Nothing '2010-3-25
        CurYear = iCurYear '年度

        BegPeriod = iBegPeriod '起始期间
        EndPeriod = iEndPeriod '结束期间

        sExportPath = sTmpExportPath '导出路径
        iExportInfo = mArrExportInfo

        bolResult = False


        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        ' The six detail files are written only when financial info is chosen, and each file only
        ' when its type is among the selected export file types.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then '基础数据  

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function            '导出期间信息
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then

                If Not OnTranProjectType() Then Exit Function      '导出核算类别信息
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then

                If Not OnTranProject() Then Exit Function               '导出核算项目信息
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function               '导出科目表(包含核算项目信息)
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function              '导出科目期初余额表
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function          '导出会计凭证信息


            End If


        End If

        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()
        bolResult = True

        Return bolResult

    End Function

    ''' <summary>
    ''' Returns False when the export fails or the user stopped the progress bar; a stop skips the
    ''' step count.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""

        OnTranPeriod = False
        sql = ""

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            GoTo L999
        Else
            pAvi.xAddStep()
            OnTranPeriod = True
        End If

L999:
    End Function


    ''' <summary>
    ''' A SELECT distinct of constants from a table yields one row when the table has rows and none
    ''' when it is empty, so only kinds that have data appear. The letters D, B, Y and X match those
    ''' used in OnTranProject and OnTranAccount.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""

        OnTranProjectType = False
        ' Later exports read iMaxProjectCount for the accounts, balances and vouchers. It starts
        ' at 4 on a fresh form and is set again here.
        iMaxProjectCount = 4

        sql = "SELECT distinct 'D'"
        sql = sql & ",'单位核算'"
        sql = sql & " FROM " & fn_TBName("TWL_WLDW", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'B'"
        sql = sql & ",'部门核算'"
        sql = sql & " FROM " & fn_TBName("Gd_Sybm", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'Y'"
        sql = sql & ",'人员核算'"
        sql = sql & " FROM " & fn_TBName("ZW_MB", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'X'"
        sql = sql & ",'项目核算'"
        sql = sql & " FROM " & fn_TBName("HSXMData", CurYear)

        sql = sql & " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            GoTo L999
        Else
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
L999:

    End Function
    ''' <summary>
    ''' One row per item: kind letter, code, name, an empty string, 1 and 1, sorted by kind and then
    ''' code, with duplicates dropped by distinct.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""

        OnTranProject = False

        sql = "SELECT distinct 'D'"
        sql = sql & " ,WLDWDM"
        sql = sql & " ,WLDWMC"
        sql = sql & " ,''"
        sql = sql & " ,1"
        sql = sql & " ,1 "
        sql = sql & " FROM " & fn_TBName("TWL_WLDW", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'B'"
        sql = sql & " ,BMBM"
        sql = sql & " ,MC"
        sql = sql & " ,''"
        sql = sql & " ,1"
        sql = sql & " ,1"
        sql = sql & " FROM " & fn_TBName("Gd_Sybm", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'Y'"
        sql = sql & " ,GZ_ZYNo"
        sql = sql & " ,GZ_ZYName"
        sql = sql & " ,''"
        sql = sql & " ,1"
        sql = sql & " ,1"
        sql = sql & " FROM " & fn_TBName("ZW_MB", CurYear)
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'X'"
        sql = sql & " ,HX_ID"
        sql = sql & " ,HX_NAME"
        sql = sql & " ,''"
        sql = sql & " ,1"
        sql = sql & " ,1"
        sql = sql & " FROM " & fn_TBName("HSXMData", CurYear)
        sql = sql & " ORDER BY 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            GoTo L999
        Else
            pAvi.xAddStep()
            OnTranProject = True
        End If

L999:
    End Function

    ''' <summary>
    ''' Skips accounts whose KmUsed is -1, and maps direction 'C' to -1 and anything else to 1.
    ''' Column five counts projects as 1 for a non-empty HsType plus the number of 'T' in WLType,
    ''' and each position of WLType flags D, B or Y. For an empty HsType and WLType 'TT_': 0+3-1=2,
    ''' with D and B flagged (LIKE's underscore matches any character) and Y not.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""

        OnTranAccount = False
        sql = "select distinct KMCODE"
        sql = sql & " ,KMNAME"
        sql = sql & " ,left(KMCODE,1)"
        sql = sql & " ,case when KMYEORIENT='C' then -1 else 1 end "
        sql = sql & " ,case when HsType<>'' then 1 else 0 end+len(WLType)-len(replace(WLType,'T',''))"
        sql = sql & " ,case when HsType<>'' then 'X' else '' end"
        sql = sql & " ,case when WLType like 'T__' then 'D' else '' end"
        sql = sql & " ,case when WLType like '_T_' then 'B' else '' end"
        sql = sql & " ,case when WLType like '__T' then 'Y' else '' end"
        sql = sql & " from " & fn_TBName("KM", CurYear)
        sql = sql & " where KmUsed<>-1"
        sql = sql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            GoTo L999
        Else
            pAvi.xAddStep()
            OnTranAccount = True
        End If

L999:
    End Function

    ''' <summary>
    ''' Two layouts. When OnIsZZGLBal holds, it writes per-period KM_C, KM_JF and KM_DF rows for the
    ''' period range; otherwise it writes opening balances at BegPeriod only, from three sources.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""

        OnTranGLBal = False
        '过滤标志
        If (OnIsZZGLBal(mFormInfo)) Then
            sql = "select KMCODE"
            sql = sql & " ,PZPERIOD"
            sql = sql & " ,KM_C"
            sql = sql & " ,0.00 "
            sql = sql & " ,KM_JF"
            sql = sql & " ,KM_DF"
            sql = sql & " ,0"
            sql = sql & " ,0"
            sql = sql & " from " & fn_TBName("KMZD", CurYear)
            sql = sql & " where PZPERIOD between " & BegPeriod & " and " & EndPeriod
            sql = sql & " order by 2,1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi) Then
                Exit Function
            End If
            If pAvi.xStoped() Then
                GoTo L999
            End If
        Else
            ' The union needs equal column counts: the first select has 3+iMaxProjectCount, the
            ' middle a fixed 7 and the last 4+(iMaxProjectCount-1). With 4 they all have 7, so
            ' changing iMaxProjectCount alone breaks this query. The project columns run X, D, B,
            ' Y.
            sql = "select KMCODE"
            For i = 1 To iMaxProjectCount
                sql = sql & " ,''"
            Next
            sql = sql & " ,KM_C"
            sql = sql & " ,0.00 "
            sql = sql & " from " & fn_TBName("KMZD", CurYear)

            sql = sql & " where PZPERIOD = " & BegPeriod
            sql = sql & " Union All"
            sql = sql & " select a.KMCODE"
            ' A fixed placeholder fills the X column when the joined account has an HSTYPE; with
            ' no matching account the comparison is not true and the column stays empty.
            sql = sql & " ,case when b.HSTYPE<>'' then '无代码' else '' end"
            sql = sql & " ,WLDWDM"
            sql = sql & " ,BMDM"
            sql = sql & " ,RYDM"
            sql = sql & " ,QCYE"
            sql = sql & " ,0.00 "
            sql = sql & " from " & fn_TBName("TWL_HSXMZD", CurYear) & " a left join " & fn_TBName("km", CurYear) & " b on a.KMCODE=b.KMCODE "
            sql = sql & " where PZPERIOD = " & BegPeriod
            sql = sql & " Union All"
            sql = sql & " select KMCODE"
            sql = sql & " ,HSCODE"
            For i = 1 To iMaxProjectCount - 1
                sql = sql & " ,''"
            Next
            sql = sql & " ,HSXM_C"
            sql = sql & " ,0.00 "
            sql = sql & " from " & fn_TBName("HSXMZD", CurYear)
            sql = sql & " where PZPERIOD = " & BegPeriod
            ' Empty strings sort first, so each account's total row precedes its detail rows.
            sql = sql & " order by 1,2,3,4,5"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped() Then
                GoTo L999
            End If
        End If

        pAvi.xAddStep()
        OnTranGLBal = True

L999:
    End Function

    ''' <summary>
    ''' Takes one row per PZITEM line with header fields from PZMAIN. When a line matches several
    ''' TWL_HSXMFL rows, it yields one row each with that row's amounts; otherwise the line's own
    ''' amounts are used. The period filter on b keeps only lines whose header is in range. The
    ''' first column is always null, and rows are sorted by date, period, group and number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""

        OnTranGLVoucher = False
        '会计凭证处理
        sql = "select null"
        sql = sql & " ,b.PZDATE"
        sql = sql & " ,b.PZPERIOD"
        sql = sql & " ,b.PZGROUP"
        sql = sql & " ,b.PZNUM"
        sql = sql & " ,b.PZACCESSORY"
        sql = sql & " ,a.KMCODE"
        sql = sql & " ,a.HSCODE"
        sql = sql & " ,c.WLDWDM"
        sql = sql & " ,c.BMDM"
        sql = sql & " ,c.RYDM"
        sql = sql & " ,a.PZDIGEST"
        sql = sql & " ,case when c.KMCODE is not null then c.DEBITNUM else a.DEBITNUM end"
        sql = sql & " ,case when c.KMCODE is not null then c.CREDITNUM else a.CREDITNUM end"
        sql = sql & " ,0,0 ,b.PZPREPARER"
        sql = sql & " from " & fn_TBName("PZITEM", CurYear) & " a "
        sql = sql & " left join " & fn_TBName("PZMAIN", CurYear) & " b on a.PZSERIALNO=b.PZSERIALNO"
        sql = sql & " left join " & fn_TBName("TWL_HSXMFL", CurYear) & " c on a.PZSERIALNO=c.PZSERIALNO and a.PZENTRYID=c.PZENTRYID"
        sql = sql & " where b.PZPERIOD between " & BegPeriod & " and " & EndPeriod
        sql = sql & " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            GoTo L999
        Else
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
L999:

    End Function
#End Region

    ''' <summary>
    ''' Returns the first value of the query from a fresh client, or the empty string when that
    ''' value is empty or any error occurs.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo err_
        Dim vClient As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        vClient.ConnectionString = sConn
        vClient.CommandText = sSQL
        Dim sValue As String = xFormat(vClient.GetValue().ToString())
        If sValue <> "" Then
            Return sValue
        End If
        Exit Function
err_:
    End Function

    ''' <summary>
    ''' Uses the year-suffixed table when it answers a query, else the base name; ("KM", 7) tries
    ''' "KM0007" and falls back to "KM". Each call queries m_sConn, so that must name the current
    ''' ledger.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, ByVal iYear As Integer) As String
        sTableName = Trim(sTableName)
        Dim sName As String = sTableName & Format(iYear, "0000")
        If Not fn_Check(sName, "*") Then sName = sTableName
        Return sName
    End Function

    ''' <summary>
    ''' Runs "select field from table" on m_sConn and returns True only when Exec returns an empty
    ''' string; an error leaves False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo err_
        Dim vClient As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        Dim sSQL As String = " select " & sField & " from " & sTable
        vClient.ConnectionString = m_sConn
        vClient.CommandText = sSQL
        Return vClient.Exec() = ""
err_:
    End Function
End Class
