' Finds SQL Server databases that hold a vouch table, shows each one as an account, and exports
' its ledger data through the shared export class. Loading the tree first queries master for the
' user databases and keeps those that have a VOUCH table. Selecting a node rebuilds m_sConn for
' that database and reloads its years and periods from vouch. A transfer walks the tree; for each
' checked account it resets m_sConn and calls OnTranBatch. OnMyTranProc writes the definition
' file, then runs the period, project, account, balance and voucher steps in that fixed order,
' stopping at the first selected step that fails.
Imports CommLib
Imports p8Form

Public Class frmTJMSSQL
    Inherits frmP8Form
#Region "定义变量"
    ''' <summary>
    ''' Shared form settings. Every query here goes through its MyP8Client, so ConnectionString is
    ''' reassigned before each use.
    ''' </summary>
    Dim mFormInfo As New clsForm

    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the currently selected or exported account database. OnLoadTreeItem
    ''' and iniTranPar set it; OnLoadYear, OnLoadPeriod and fn_Check read it.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' AcctData row of the current node. Column 2 is Database, which becomes mDBName.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private pAvi As clsProgress

    ''要导出的分库信息()
    Dim m_dbArr() As ArrayList = Nothing

    '时间范围   必填   c30         时间范围 
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    '会计年度   必填   c30         会计期间(开始)/会计年度     
    Private CurYear As Integer
    '会计期间(开始)   必填   c30         会计期间(开始)
    Private BegPeriod As Integer
    '会计期间(截至)   必填   c30                
    Private EndPeriod As Integer

    ''' <summary>
    ''' Copied from mArrExportInfo at the start of OnMyTranProc.
    ''' </summary>
    Private iExportInfo As ArrayList

    Private SvAcct As New ArrayList '记录选择的科目应用户指定要求增加的下级科目的编码


    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, single-query balance and voucher
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Class-level counter used as the period loop variable in OnTranGLBal, so its value outlives
    ''' that loop.
    ''' </summary>
    Private i As Integer
#End Region


    ''' <summary>
    ''' Calls the base twice: first with Nothing, then with mFormInfo once it is set to database
    ''' collection, SQL Server only and financial export info.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

        ' Copied into the DBType column of every AcctData row.
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Offers no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Does nothing and returns False, and its error handler is empty.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_

        Exit Function
err_:

    End Function

    ''' <summary>
    ''' Builds the AcctData table of candidate account databases. Returns Nothing, after a message,
    ''' when either query finds nothing or an error is raised.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo err_

        Dim tmpData As DataTable
        tmpData = Nothing

        Dim ds As DataTable
        Dim sConn As String
        Dim sSQL As String
        ds = Nothing
        OnLoadAcctMore = ds

        ' Server mode connects by server name alone; otherwise IP, instance and port are used.
        ' OnLoadTreeItem and iniTranPar repeat the same choice.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", _
                                                 Me.cobServer.Text, _
                                                 "", _
                                                 "", _
                                                 Me.txtUID.Text, _
                                                 Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", _
                                                 Me.txtIP.Text, _
                                                 Me.txtInstance.Text, _
                                                 Me.txtPort.Text, _
                                                 Me.txtUID.Text, _
                                                 Me.txtPWD.Text)
        End If

        sSQL = ""

        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' Excludes system and listed databases by uppercase name.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpData = mFormInfo.MyP8Client.GetDataTable


        sSQL = ""
        If IsNothing(tmpData) = True OrElse tmpData.Rows.Count = 0 Then
            Call ModPub.MsgBox("无天健明盛财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To tmpData.Rows.Count - 1
            If sSQL <> "" Then
                sSQL += vbCrLf + " union all "
            End If
            ' Adds one SELECT per database that returns the name four times only when that
            ' database's sysobjects holds a user table named VOUCH. Quotes are doubled so the name
            ' stays a literal. For databases A and B the result is "select 'A' n1,... from
            ' [A].dbo.sysobjects where ... union all select 'B' ...".
            sSQL = sSQL & " select '" & Replace(CStr(clsComm.xFormat(tmpData.Rows(i).Item(0))), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(CStr(clsComm.xFormat(tmpData.Rows(i).Item(0))), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(CStr(clsComm.xFormat(tmpData.Rows(i).Item(0))), "'", "''") & "' n3"
            sSQL = sSQL & ",'" & Replace(CStr(clsComm.xFormat(tmpData.Rows(i).Item(0))), "'", "''") & "' n4"

            ' Doubles any closing bracket so the name stays inside the [ ] delimiters.
            sSQL = sSQL & " from [" & Replace(CStr(clsComm.xFormat(tmpData.Rows(i).Item(0))), "]", "]]") & "].dbo.sysobjects "
            ' LIKE has no wildcard here, so it matches only the name VOUCH, with case ignored
            ' through upper.
            sSQL += " where upper(name) like 'VOUCH' and type ='U'"
        Next


        If sSQL <> "" Then
            ' Applies to the whole union and sorts the surviving databases by name.
            sSQL += " order by 1"
        End If

        '分析财务数据库
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        ds = mFormInfo.MyP8Client.GetDataTable

        ' OnLoadTree reads column 5 (DispName); OnLoadTreeItem and iniTranPar read column 2
        ' (Database).
        tmpData = New DataTable
        tmpData.TableName = "AcctData"
        tmpData.Columns.Add("ZtBh")
        tmpData.Columns.Add("ZtName")
        tmpData.Columns.Add("Database")
        tmpData.Columns.Add("ServerName")
        tmpData.Columns.Add("DBType")
        tmpData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tmpData.Columns.Add("DispName")

        If IsNothing(ds) = True OrElse ds.Rows.Count = 0 Then
            Call ModPub.MsgBox("无天健明盛财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim J As Integer
        Dim tmpRow As DataRow
        For J = 0 To ds.Rows.Count - 1
            ' Rows with an empty name are skipped, but numbering still uses J. The result can
            ' therefore go 001 then 003.
            If clsComm.xFormat(ds.Rows(J).Item(0)) <> "" Then
                tmpRow = tmpData.NewRow
                ' J+1 padded to three digits: the third row gives "003" and DispName "003|name".
                ' iniTranPar splits at the bar to recover the name.
                tmpRow("ZtBh") = Format(J + 1, "000")
                tmpRow("ZtName") = clsComm.xFormat(ds.Rows(J).Item(0))
                tmpRow("Database") = clsComm.xFormat(ds.Rows(J).Item(0))
                ' Always takes cobServer.Text, even when the connection was built from IP and
                ' port.
                tmpRow("ServerName") = Me.cobServer.Text
                tmpRow("DBType") = m_DataBaseType
                tmpRow("DispName") = Format(J + 1, "000") & "|" & clsComm.xFormat(ds.Rows(J).Item(0))

                tmpData.Rows.Add(tmpRow)
            End If
        Next

        OnLoadAcctMore = tmpData

        Exit Function
err_:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' The year range is the first and last distinct 会计年度 in vouch of m_sConn; the arguments are
    ''' ignored. The base is called with 0,0 first. When vouch is empty it is called again with 0,0
    ''' after a message. After an error the second call is skipped.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iCurBegYear As Integer
        Dim iCurEndYear As Integer
        MyBase.OnLoadYear(0, 0)

        On Error GoTo err_

        Dim sSql As String = ""
        sSql = "Select distinct 会计年度"
        sSql += " from dbo.vouch"
        sSql += " order by 1"

        '组织数据结构
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim tmpData As DataTable
        tmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpData) = True OrElse tmpData.Rows.Count = 0 Then
            Call ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            GoTo out_loadyear
        End If

        ' The query sorts ascending, so row 0 holds the earliest year and the last row the latest.
        iCurBegYear = tmpData.Rows(0)(0)
        iCurEndYear = tmpData.Rows(tmpData.Rows.Count - 1)(0)

out_loadyear:
        MyBase.OnLoadYear(iCurBegYear, iCurEndYear)

        Exit Function
err_:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Loads the distinct periods of the year in mFormInfo.iBegYear as raw values; the argument is
    ''' ignored. When none are found, the base receives an empty list after a message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList
        Dim sSQL As String = ""
        Dim lBeg, lEnd As Long
        lBeg = 0
        lEnd = 0

        CurYear = mFormInfo.iBegYear

        sSQL = "SELECT distinct 会计期间"
        sSQL += " FROM dbo.vouch where 会计年度=" & CurYear
        sSQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim ds As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(ds) = True OrElse ds.Rows.Count = 0 Then
            Call ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            GoTo out_LoadPeriod
        End If

        Dim K As Integer
        For K = 0 To ds.Rows.Count - 1
            arr.Add(ds.Rows(K).Item(0))
        Next
out_LoadPeriod:
        MyBase.OnLoadPeriod(arr)

    End Function

    ''' <summary>
    ''' Rebuilds the tree with one root node per AcctData row, labelled with DispName and tagged
    ''' with the row. The tree stays empty when OnLoadAcctMore returns Nothing.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        MyBase.OnLoadTree(Nothing)

        Dim tmpData As DataTable = Nothing

        tmpData = OnLoadAcctMore()
        If IsNothing(tmpData) = True Then Exit Sub

        Dim tmpRoot As TreeNode
        Dim i As Integer
        For i = 0 To tmpData.Rows.Count - 1

            tmpRoot = TVItems.Nodes.Add(tmpData.Rows(i).Item(5))
            tmpRoot.Tag = tmpData.Rows(i)
        Next

        TVItems.ExpandAll()
        '选中第一个帐套
        OnSelectFristAcct(TVItems)


        Exit Sub
err_:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It points m_sConn and the client at that database,
    ''' then loads years before periods. OnLoadPeriod takes its year from mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sInit As String = ""

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            Me.txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                             Me.cobServer.Text, _
                                             "", _
                                             "", _
                                             Me.txtUID.Text, _
                                             Me.txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                             Me.txtIP.Text, _
                                             Me.txtInstance.Text, _
                                             Me.txtPort.Text, _
                                             Me.txtUID.Text, _
                                             Me.txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)

            OnLoadPeriod(Nothing)
        Else
        End If


    End Sub


#Region "点"
    ''' <summary>
    ''' Recursive walk. e is the TreeView on the first call and a TreeNode below, reached through
    ''' late-bound Nodes. Each checked leaf tagged with a DataRow is exported at once through
    ''' iniTranPar, so accounts run one after another in tree order. Returns True only when a match
    ''' is found at this level; results of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim pDataNode As TreeNode
        For Each pDataNode In e.Nodes

            If pDataNode.Checked = True AndAlso pDataNode.Nodes.Count = 0 _
                AndAlso pDataNode.Tag.GetType Is GetType(DataRow) Then

                GetNode = True

                iniTranPar(pDataNode)

            Else
                '获取下层节点
                GetNode(pDataNode)
            End If
        Next
    End Function
#End Region


    'both for current company&uninitialied company (manual important company)
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Prepares one checked account and runs its export batch immediately.
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        ' "003|name" gives "name"; text without a bar is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                         Me.cobServer.Text, _
                                         "", _
                                         "", _
                                         Me.txtUID.Text, _
                                         Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                         Me.txtIP.Text, _
                                         Me.txtInstance.Text, _
                                         Me.txtPort.Text, _
                                         Me.txtUID.Text, _
                                         Me.txtPWD.Text)
        End If

        ' Must be set before OnTranBatch, since every export step queries through MyP8Client.
        mFormInfo.MyP8Client.ConnectionString = m_sConn


        OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops at once if OnCheckInput fails. The progress object is built before the tree walk
    ''' because every export step reports to pAvi. OnTranBatchOK follows only after all checked
    ''' accounts are processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vSetp As clsProStep
        vSetp = New clsProStep(Me)
        pAvi.xSetProgressStep(vSetp.OnGetSetp())

        GetNode(TVItems)
        OnTranBatchOK()
    End Function


    ''' <summary>
    ''' Copies the year, periods, export path and export info from the base into the fields the step
    ''' functions read. Returns True only when every selected step succeeds; any failure exits with
    ''' the default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolOK As Boolean = False
        m_dbArr = Nothing

        ''获取年度信息()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolOK = False

        '1、开始创建主文件

        pAvi.xSetTipText("正在创建主文件...")
        ' The definition file gets EndPeriod-BegPeriod+1 periods: periods 1 to 12 give 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, _
                                         sExportPath, _
                                         mFormInfo.eDataBaseType, _
                                         iExportInfo, _
                                         EndPeriod - BegPeriod + 1, _
                                         CurYear, _
                                         BegPeriod, _
                                         EndPeriod) = False Then
            Exit Function
        End If
        ' Each step counts as one progress step, the definition file included.
        pAvi.xAddStep()
        '2、开始处理

        '专管数据处理
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '开始转出账套数据
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            ' Like the period line above it, AndAlso skips any step whose file type was not
            ' chosen. A chosen step that fails ends the export before the later steps run.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Reached only after every selected step succeeded.
        mExportClass.OnExportOK()

        bolOK = True
        OnMyTranProc = bolOK

    End Function

    Private Function OnTranPeriod() As Boolean
        '期间设置
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Always exports 12 accounting periods of CurYear, whatever range was chosen. A stop
        ' request counts as failure.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then GoTo out_TranPeriod
        If pAvi.xStoped = True Then GoTo out_TranPeriod
        pAvi.xAddStep()

        OnTranPeriod = True
out_TranPeriod:
    End Function

    ''' <summary>
    ''' Passes an empty SQL string and resets iMaxProjectCount to 0 before the later steps use it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        '项目分类

        Dim sSQL As String = ""
        iMaxProjectCount = 0

        OnTranProjectType = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) = False Then GoTo out_TranProjectType
        If pAvi.xStoped = True Then GoTo out_TranProjectType
        pAvi.xAddStep()

        OnTranProjectType = True
out_TranProjectType:
    End Function

    ''' <summary>
    ''' Passes an empty SQL string for the project list.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        '项目目录

        Dim sSQL As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) = False Then GoTo out_TranProject
        If pAvi.xStoped = True Then GoTo out_TranProject
        pAvi.xAddStep()

        OnTranProject = True
out_TranProject:
    End Function

    Private Function OnTranAccount() As Boolean
        '会计科目

        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT 科目编码"
        sSQL += ",科目名称"
        ' Takes the first character of the code, so '1001' gives '1'.
        sSQL += ",substring(科目编码,1,1) AS 科目性质"
        ' 借 maps to 1, 贷 to -1 and anything else to 0. The trailing constant 0 fills one more
        ' output column.
        sSQL += ",case when 余额方向='借' then 1  when 余额方向='贷'  then -1 else 0 end AS 借贷方向 "
        sSQL += ",0"
        sSQL += " FROM subject"
        sSQL += " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo out_TranAccount
        If pAvi.xStoped = True Then GoTo out_TranAccount
        pAvi.xAddStep()

        OnTranAccount = True
out_TranAccount:
    End Function

    ''' <summary>
    ''' Exports opening balances in one of two layouts, chosen by clsFormExpand.OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        '总账期初

        Dim sSQL As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                ' Builds one query per period. The first half of the union sums everything posted
                ' before the period; the second half sums the period's own debits and credits. The
                ' outer GROUP BY merges both halves into one row per subject, so a subject with
                ' only earlier or only current postings still appears.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL += " FROM ( "
                sSQL += " select a.科目编码 as KMDM," & i & " AS QJ "
                ' Net times the direction sign: debit 500, credit 200 and direction 贷 give
                ' (500-200)*-1 = -300. Any other direction gives 0.
                sSQL += ",(sum(convert(decimal(20,2),a.借方金额))-sum(convert(decimal(20,2),a.贷方金额)))*(case when max(b.余额方向)='借' then 1  when max(b.余额方向)='贷'  then -1 else 0 end ) AS QCYE "
                sSQL += ",(sum(convert(decimal(20,2),a.借方数量))-sum(convert(decimal(20,2),a.贷方数量)))*(case when max(b.余额方向)='借' then 1  when max(b.余额方向)='贷'  then -1 else 0 end ) AS QCSL "
                sSQL += ", 0  AS JFLJJE "
                sSQL += ", 0  AS DFLJJE "
                sSQL += ", 0 AS JFLJSL "
                sSQL += ", 0 AS DFLJSL "
                sSQL += " from dbo.vouch a, dbo.subject b"
                ' Compares year and period as text: the year followed by the period padded to two
                ' digits. For period 3 of year Y, a row from period 12 of year Y-1 yields a
                ' smaller key because the year part decides first. The padding keeps period 10
                ' after period 09.
                sSQL += " where a.科目编码=b.科目编码 and CONVERT(VARCHAR(10),a.会计年度)+right('00'+CONVERT(VARCHAR(10),a.会计期间),2)<  CONVERT(VARCHAR(10)," & CurYear & ")+right('00'+CONVERT(VARCHAR(10)," & i & "),2)"
                sSQL += " group by a.科目编码 "
                sSQL += " UNION ALL "
                sSQL += " select a.科目编码 as KMDM," & i & " AS QJ "
                sSQL += ",0 AS QCYE "
                sSQL += ",0 AS QCSL "
                sSQL += ",sum(convert(decimal(20,2),a.借方金额))  AS JFLJJE "
                sSQL += ",sum(convert(decimal(20,2),a.贷方金额))  AS DFLJJE "
                sSQL += ",sum(convert(decimal(20,2),a.借方数量))  AS JFLJSL "
                sSQL += ",sum(convert(decimal(20,2),a.贷方数量))  AS DFLJSL "
                sSQL += " from dbo.vouch a, dbo.subject b"
                sSQL += " where a.科目编码=b.科目编码 and CONVERT(VARCHAR(10),a.会计年度)+right('00'+CONVERT(VARCHAR(10),a.会计期间),2)=  CONVERT(VARCHAR(10)," & CurYear & ")+right('00'+CONVERT(VARCHAR(10)," & i & "),2)"
                sSQL += " group by a.科目编码 "
                sSQL += " )V "
                sSQL += " GROUP BY V.KMDM"
                sSQL += " order by 1,2"
                ' The flag in this position is False only for the first period and True for each
                ' later one; the last argument is fixed at 1.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1) = False Then GoTo out_TranGLBal
                If pAvi.xStoped = True Then GoTo out_TranGLBal
            Next
        Else
            ' A single query gives each subject's balance before BegPeriod, with the same sign
            ' rule and an unnamed quantity column.
            sSQL = "SELECT a.科目编码 AS 科目代码"
            sSQL += ",(sum(convert(decimal(20,2),a.借方金额))-sum(convert(decimal(20,2),a.贷方金额)))*(case when max(b.余额方向)='借' then 1  when max(b.余额方向)='贷'  then -1 else 0 end ) AS 期初余额 "
            sSQL += ",(sum(convert(decimal(20,2),a.借方数量))-sum(convert(decimal(20,2),a.贷方数量)))*(case when max(b.余额方向)='借' then 1  when max(b.余额方向)='贷'  then -1 else 0 end ) "
            sSQL += " from dbo.vouch a, dbo.subject b"
            sSQL += " where a.科目编码=b.科目编码 and CONVERT(VARCHAR(10),a.会计年度)+right('00'+CONVERT(VARCHAR(10),a.会计期间),2)<  CONVERT(VARCHAR(10)," & CurYear & ")+right('00'+CONVERT(VARCHAR(10)," & BegPeriod & "),2)"
            sSQL += " group by a.科目编码 order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo out_TranGLBal
            If pAvi.xStoped = True Then GoTo out_TranGLBal
        End If


        pAvi.xAddStep()

        OnTranGLBal = True
out_TranGLBal:
    End Function

    ''' <summary>
    ''' Exports vouchers of CurYear whose period lies in BegPeriod..EndPeriod. The NULL first column
    ''' and the empty voucher type fill output slots. Rows are ordered by period, then the constant
    ''' type, then voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        '总账凭证

        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = ""
        sSQL = "select NULL"
        sSQL += ",日期"
        sSQL += ",会计期间"
        sSQL += ",''AS 凭证类型"
        sSQL += ",凭证编号 "
        sSQL += ",附件"
        sSQL += ",科目编码"
        ' Uses 摘要2 only when fn_Check finds that column with at least one row.
        If fn_Check("vouch", "摘要2") Then
            sSQL += ",摘要2"
        Else
            sSQL += ",摘要"
        End If
        sSQL += ",借方金额"
        sSQL += ",贷方金额"
        sSQL += ",借方数量"
        sSQL += ",贷方数量"
        sSQL += ",制单"
        sSQL += " from dbo.vouch  "
        sSQL += " where  会计年度= " & CurYear & "  and 会计期间 between " & BegPeriod & " and " & EndPeriod
        sSQL += " order by 3,4,5  "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then GoTo out_TranGLVoucher
        If pAvi.xStoped = True Then GoTo out_TranGLVoucher
        pAvi.xAddStep()

        OnTranGLVoucher = True
out_TranGLVoucher:
    End Function
    ''' <summary>
    ''' True when the chosen file types contain the numeric value of i, converted through Val.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '检查库中是否有数据
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo err_

        Dim sSql As String = ""
        fn_Check = False
        sSql = " select " & sField & " from " & sTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim tmpData As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpData) = True OrElse tmpData.Rows.Count = 0 Then
            Return False
        End If
        Return True

err_:
    End Function

End Class
