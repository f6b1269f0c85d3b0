' Exports the financial data of one Access ledger file into the p8 export format. Loading a file
' builds a one-row account-set table that fills the tree. Selecting a node sets the connection
' string on mFormInfo.MyP8Client and reloads years and periods through the base form. A transfer
' goes OnTranProc, then GetNode, iniTranPar and the base batch for each checked account.
' OnMyTranProc writes the define file first and then each selected data file in a fixed order. The
' steps share m_sConn, mDBName, vAcct, pAvi and the year and period fields, which OnMyTranProc
' reloads from module-level values before exporting.
Option Explicit On

Imports System.IO
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports p8Form

Public Class AccountExportForm6
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the one connection that
    ''' year, period and every export step run on.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    Private vAcct As DataRow

    Private pAvi As CommLib.clsProgress

    Private lPeriodCount As Integer

    Private lDays As Integer

    ''' <summary>
    ''' These start from the module-level values when the form is built. OnLoadPeriod overwrites
    ''' CurYear with mFormInfo.iBegYear, and OnMyTranProc reloads all three before exporting.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As System.Collections.ArrayList = mArrExportInfo

    ''' <summary>
    ''' OnTranProjectType resets this to 0 before project types are exported; the later steps pass
    ''' its current value as the last argument to xExport_ToFile.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private mDBName As String = ""
    ''' <summary>
    ''' Connection string for the selected account set, rebuilt by OnLoadTree, OnLoadTreeItem and
    ''' iniTranPar.
    ''' </summary>
    Private m_sConn As String
    Private SvAcct As New System.Collections.ArrayList

    ''' <summary>
    ''' Server and credentials fed to xGetConntionString; mServer is used only when bolConWithServer
    ''' is set, otherwise the server comes from the txtIP, txtInstance and txtPort boxes.
    ''' </summary>
    Private mServer As String
    Private mUID As String
    Private mPWD As String
    Public Sub New()
        MyBase.New()

        ' 此调用是创建窗体设计器所必需的。
        InitializeComponent()

    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing, and then again with the filled mFormInfo after
        ' the settings below are set.
        MyBase.OnP8Start(Nothing)
        '****************************
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        ' Limits the form to financial data and the Access database type, so OnLoadTree always
        ' takes the Access branch.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        ' With DataUsePath off, the user picks this single file rather than a folder.
        mFormInfo.DataFile = "账务数据.MDB"
        mFormInfo.DataFileCaption = "数据文件(账务数据.MDB)"
        '****************************
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search results are offered; the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vTmp As New System.Collections.ArrayList
        Return vTmp
    End Function

    ''' <summary>
    ''' Automatic search is not supported and always reports False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    ''' <summary>
    ''' Returns Nothing for every input; OnLoadTree calls it only for the Oracle and SQL Server
    ''' types.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo L0
        Return Nothing
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Builds the account-set table from one Access file. Column 1 becomes the tree node text and
    ''' column 2, the file path, becomes mDBName. It returns Nothing when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable
        Dim vTable As DataTable
        Dim NRow As DataRow
        Dim sCompany As String
        Dim sConn As String
        Dim vSQL As String
        If File.Exists(sFile) = False Then
            Return Nothing
        End If
        vTable = New DataTable
        vTable.TableName = "AcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("ZtFile")

        If File.Exists(sFile) Then
            sCompany = ""
            sConn = ""
            vSQL = ""
            ' The company name is read from the first row of 单位资料 through a separate client; on
            ' any error xGetSQLValues gives "".
            vSQL = "SELECT 单位名称 from 单位资料"
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile)
            sCompany = xGetSQLValues(vSQL, sConn)
            NRow = vTable.NewRow
            NRow("ZtBh") = 1
            ' Example: file D:\data\账务数据.MDB with company ABC gives "账务数据|ABC"; with no company it
            ' is just "账务数据". OnLoadTreeItem later splits on "|" to recover the company.
            NRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile) & IIf(sCompany <> "", "|" & sCompany, "")
            NRow("ZtFile") = sFile
            vTable.Rows.Add(NRow)
        End If
        Return vTable
    End Function

    ''' <summary>
    ''' Both arguments are ignored. The base is cleared with (0,0), then the earliest and latest
    ''' voucher years are read and passed to it.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSQL As String
        Dim vTable As DataTable
        Dim iBeg As Integer
        Dim iEnd As Integer

        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        sSQL = ""
        sSQL = "SELECT min(year(日期)), "
        sSQL = sSQL & " max(year(日期))"
        sSQL = sSQL & " from 凭证 "
        sSQL = sSQL & " order by 1"

        ' Uses the connection built when the tree was loaded or a node was selected.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("无可用年度信息!", MsgBoxStyle.Critical)
        Else
            ' Column 0 is the earliest year and column 1 the latest; if no row comes back, both
            ' stay 0 and the base gets (0,0) again.
            iBeg = vTable.Rows(0).Item(0)
            iEnd = vTable.Rows(0).Item(1)
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Return False
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Ignores arrPeriod. It builds the period list from the months that actually have vouchers in
    ''' mFormInfo.iBegYear, so a year with vouchers only in months 1, 2 and 5 yields [1, 2, 5], not
    ''' 1 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim vTable As DataTable = Nothing
        Dim arrTmp As System.Collections.ArrayList
        Dim sSQL As String
        Dim i As Integer

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        arrTmp = New System.Collections.ArrayList
        Me.CurYear = mFormInfo.iBegYear
        '创建该年度的期间数组
        sSQL = "SELECT distinct month(日期) from 凭证 "
        sSQL = sSQL & " where year(日期)= " & Me.CurYear
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To vTable.Rows.Count - 1
                arrTmp.Add(vTable.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrTmp)
        Return False
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the chosen file. For each account-set row it also sets mDBName and
    ''' m_sConn, so with one Access file the connection ends up on that file.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim i As Integer
        Dim NewNode As System.Windows.Forms.TreeNode

        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        Dim tacct As DataTable = Nothing
        m_sFile = sFile
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            ' An empty file name leaves the tree cleared and stops here.
            If sFile = "" Then Exit Sub
            tacct = OnLoadDataFile(sFile)
        End If
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Or _
            m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            tacct = OnLoadAcctFile(sFile)
        End If
        For i = 0 To tacct.Rows.Count - 1
            mDBName = tacct.Rows(i)(2)
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName)
            NewNode = Me.TVItems.Nodes.Add(tacct.Rows(i)(1))
            ' The DataRow is kept in Tag; OnLoadTreeItem and GetNode act only on nodes whose Tag
            ' is a DataRow.
            NewNode.Tag = tacct.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' The year and period lists need the new connection, so it is set on MyP8Client before either
    ''' is reloaded.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '会计帐套树选择时,设定各种参数
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            If InStr(e.Text, "|") > 0 Then
                ' Node text "账务数据|ABC" gives company "ABC"; text with no "|" is used whole.
                Me.sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                Me.sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mServer, , , mUID, mPWD)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mUID, mPWD)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years go first because OnLoadPeriod takes its year from mFormInfo.iBegYear.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree depth-first and runs iniTranPar for each checked leaf whose Tag is a DataRow.
    ''' It returns True only when such a node sits directly under e; matches found deeper still run,
    ''' but their result is not passed up.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Temp As System.Windows.Forms.TreeNode
        Dim TmpNode
        For Each TmpNode In e.Nodes
            Temp = TmpNode
            If Temp.Checked AndAlso Temp.Nodes.Count = 0 AndAlso Temp.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(Temp)
            Else
                GetNode(Temp)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats the connection setup of OnLoadTreeItem for one checked account without reloading
    ''' years, then runs the base batch on it. The function's own result is never set, so it returns
    ''' False.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mServer, , , mUID, mPWD)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mUID, mPWD)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function


    ''' <summary>
    ''' Stops before any export if OnCheckInput fails. It creates the one-bar progress shared by
    ''' every step, sizes it from clsProStep, runs each checked account through GetNode, then tells
    ''' the base the batch is done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pcs As clsProStep
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        pcs = New clsProStep(Me)
        pAvi.xSetProgressStep(pcs.OnGetSetp)
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bol As Boolean = False
        ' The period fields are refreshed from module-level values so every account in a batch
        ' exports the same range.
        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo

        bol = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first. Its period count is EndPeriod - BegPeriod + 1, so
        ' periods 3 to 5 give 3; a failure here aborts before any data file.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod) = False Then Exit Function
        pAvi.xAddStep()

        ' Each step runs only if its file type is selected, and the first failing or cancelled
        ' step ends the run without OnExportOK. Project types come before projects because
        ' OnTranProjectType resets iMaxProjectCount.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '会计期间
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '基础设置-核算类别
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '数据录入-项目-项目档案

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '余额数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证数据
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim vSQL As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever range was chosen.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim vSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0

        vSQL = ""
        ' The SQL passed is empty, and 1 is given as the last argument in place of
        ' iMaxProjectCount.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vSQL, pAvi, , 1) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim vSQL As String = ""
        OnTranProject = False

        vSQL = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim vSQL As String = ""
        Dim glType As String = ""
        OnTranAccount = False


        ' Columns are code, name, the first character of the code (for "1002" that is "1"),
        ' direction as 1 for 借 and -1 otherwise, and a constant 0.
        vSQL = "Select 科目编码,"
        vSQL = vSQL & " 科目名称,"
        vSQL = vSQL & " left(科目编码,1),"
        vSQL = vSQL & " iif(余额方向='借',1,-1),"
        vSQL = vSQL & " 0 "
        vSQL = vSQL & " from 科目 "
        vSQL = vSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim vSQL As String = ""
        Dim iModel As Integer = 0
        Dim mRet As Boolean = False
        ' OnIsZZGLBal picks between per-period balances for BegPeriod to EndPeriod and a single
        ' opening balance for BegPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            vSQL = "select a.科目编码,"
            vSQL = vSQL & " int(right(c.年月,2)),"
            ' Opening balance is closing balance minus net movement, signed by direction. Example:
            ' balance 500, debit 200, credit 50 gives 500 - 150 = 350; an account not marked 借
            ' exports -350.
            vSQL = vSQL & " (sum(c.余额)-(sum(c.借方金额)-sum(c.贷方金额)))*iif(a.余额方向='借',1,-1),"
            vSQL = vSQL & " (sum(c.数量余额)-(sum(c.借方数量)-sum(c.贷方数量)))*iif(a.余额方向='借',1,-1),"
            vSQL = vSQL & " sum(c.借方金额),"
            vSQL = vSQL & " sum(c.贷方金额),"
            vSQL = vSQL & " sum(c.借方数量),"
            vSQL = vSQL & " sum(c.贷方数量) "
            ' The prefix self-join rolls each account's sub-accounts into it: "1002" collects rows
            ' of both "1002" and "100201".
            vSQL = vSQL & " from (科目 a left join 科目 b on b.科目编码 like a.科目编码 + '%' ) "
            vSQL = vSQL & " left join 金额账册 c on b.id=c.科目 "
            ' 年月 holds the year in its first four characters and the month in its last two; the
            ' month is converted to a number for the range test.
            vSQL = vSQL & " where left(c.年月,4)='" & CurYear & "' and int(right(c.年月,2)) between " & Me.BegPeriod & " and " & Me.EndPeriod
            vSQL = vSQL & " group by a.科目编码,a.余额方向,int(right(c.年月,2))"
            vSQL = vSQL & " order by 2,1"

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, , 1) = False Then Exit Function
            If pAvi.xStoped() Then Exit Function
        Else
            vSQL = "select a.科目编码,"
            vSQL = vSQL & " (sum(c.余额)-(sum(c.借方金额)-sum(c.贷方金额)))*iif(a.余额方向='借',1,-1),"
            vSQL = vSQL & " (sum(c.数量余额)-(sum(c.借方数量)-sum(c.贷方数量)))*iif(a.余额方向='借',1,-1) "
            vSQL = vSQL & " from (科目 a left join 科目 b on b.科目编码 like a.科目编码 + '%' ) "
            vSQL = vSQL & " left join 金额账册 c on b.id=c.科目 "
            ' This branch keeps only BegPeriod, so one row per account comes back.
            vSQL = vSQL & " where left(c.年月,4)='" & CurYear & "' and int(right(c.年月,2))=" & Me.BegPeriod
            vSQL = vSQL & " group by a.科目编码,a.余额方向 "
            vSQL = vSQL & " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped() Then Exit Function


        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim vSQL As String = ""
        OnTranGLVoucher = False

        ' Column order is fixed for the voucher file: an empty first column, then date, month,
        ' type, number, attachments, account code, summary, amounts, quantities and preparer.
        vSQL = "Select null,"
        vSQL = vSQL & " b.日期,"
        vSQL = vSQL & " right(b.凭证年月,2),"
        vSQL = vSQL & " b.凭证类别,"
        vSQL = vSQL & " b.凭证月编号,"
        vSQL = vSQL & " b.附件,"
        vSQL = vSQL & " c.科目编码,"
        vSQL = vSQL & " a.摘要,"

        vSQL = vSQL & " a.借方金额,"
        vSQL = vSQL & " a.贷方金额,"
        vSQL = vSQL & " a.借方数量,"
        vSQL = vSQL & " a.贷方数量,"

        vSQL = vSQL & " b.制单人 "
        vSQL = vSQL & " from (凭证分录 a left join 凭证 b on a.单据id=b.id ) "
        vSQL = vSQL & " left join 科目 c on a.科目=c.id "
        ' Format pads the month to two digits so the text range compares correctly: CurYear&"03"
        ' to CurYear&"11" works, whereas unpadded "3" would sort after "11".
        vSQL = vSQL & " where b.凭证年月 between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        vSQL = vSQL & " order by 2,3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' Tells whether the given file type is among those selected for export in mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs a scalar query on its own client for the current database type and returns it as text;
    ''' an error or an empty value both return "".
    ''' </summary>
    Private Function xGetSQLValues(ByVal sSQL As String, ByVal sConn As String) As String
        On Error GoTo L0
        Dim sRet As String = ""
        Dim mRet As String
        Dim vClient As New CommLib.P8Client(m_DataBaseType)
        vClient.ConnectionString = sConn
        vClient.CommandText = sSQL
        mRet = CommLib.clsComm.xFormat(vClient.GetValue, CommLib.clsComm.iDataFormat.iString)
        If mRet <> "" Then
            Return mRet
        Else
            Return sRet
        End If
L0:
        Return sRet
    End Function

End Class
