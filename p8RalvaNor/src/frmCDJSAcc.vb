' A Windows form that reads account data from Access (.mdb) files and exports it to files.
' OnP8Start sets the file patterns, and OnLoadTree fills TVItems with one node per account. Each
' node's Tag is a row with five columns: ZtBh, ZtName, DispName, Database and ConnStr. Picking a
' node stores its row in vAcct and reloads years and periods from that account. OnTranProc runs
' OnTranBatch once for each checked node, and OnMyTranProc writes the define file and then the
' selected finance files in a fixed order.
Imports CommLib
Imports SysProg

Public Class frmCDJSAcc
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    ''' <summary>
    ''' OnLoadYear reads column 4 (ConnStr) of this row, and txtCustName shows column 2, so it must
    ''' be set before either runs.
    ''' </summary>
    Private vAcct As DataRow '当前选择的账套
    Private pAvi As clsProgress

    ''' <summary>
    ''' These start from the shared values when the form is built, and OnMyTranProc reads them again
    ''' before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo

    Private m_sConn As String

    Private m_iPosAcct_Database As Object = 3
    Private m_iPosAcct_ConnStr As Object = 4

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base is called twice: first with Nothing, before mFormInfo is filled, and then with
        ' the finished settings.
        Mybase.OnP8Start(Nothing)
        Me.mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        Me.mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}

        Me.mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}

        Me.mFormInfo.DataUsePath = False
        Me.mFormInfo.DataFile = "*.mdb"
        Me.mFormInfo.DataFileCaption = "精算数据文件 (*.mdb)"

        Me.mFormInfo.AcctUsePath = False
        ' In account mode the file name is fixed, while data mode accepts any .mdb file.
        Me.mFormInfo.AcctFile = "ZT.MDB"
        Me.mFormInfo.AcctFileCaption = "精算帐套文件 (ZT.MDB)"

        Mybase.OnP8Start(Me.mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Reads the 账套 table from sFile and builds one AcctData row per account. Each account's
    ''' database is found by its position, not by a stored path: row 0 maps to JSDATA.mdb, and row i
    ''' maps to JSDATA(i+1).mdb in the parent directory. For example, the third row (i = 2) gives
    ''' JSDATA3.mdb. Returns Nothing after a message when the table is empty or any step fails.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        On Error GoTo L0
        Dim vRetData As DataTable = Nothing

        Dim vConnStr, vExistSQL, vParentDir As String

        Dim vGlAttTable As DataTable


        Dim vTable As DataTable, vNewRow As DataRow
        Dim i As Integer

        vConnStr = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        vExistSQL = "select 账套编号 ,账套名称 from 账套 order by 1"

        ' GetParentDirectory keeps the text up to and including the last backslash, so vParentDir
        ' can be joined straight to the file name.
        vParentDir = Me.GetParentDirectory(clsFile.GetParentPath(sFile))


        Me.mFormInfo.MyP8Client.ConnectionString = vConnStr
        Me.mFormInfo.MyP8Client.CommandText = vExistSQL
        vGlAttTable = Me.mFormInfo.MyP8Client.GetDataTable

        vTable = New DataTable

        vTable.TableName = "AcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("DispName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ConnStr")

        If IsNothing(vGlAttTable) = True OrElse vGlAttTable.Rows.Count = 0 Then
            ModPub.MsgBox("没有精算财务账套信息!", MsgBoxStyle.Information)
            ' Returning Nothing makes OnLoadTree stop without adding nodes.
            Return vRetData
        End If
        For i = 0 To vGlAttTable.Rows.Count - 1
            vNewRow = vTable.NewRow
            vNewRow("ZtBh") = clsComm.xFormat(vGlAttTable.Rows(i).Item(0), clsComm.iDataFormat.iString)
            vNewRow("ZtName") = clsComm.xFormat(vGlAttTable.Rows(i).Item(1), clsComm.iDataFormat.iString)
            ' DispName joins code and name with "|", for example "001|Name", and becomes the tree
            ' node text.
            vNewRow("DispName") = clsComm.xFormat(vGlAttTable.Rows(i).Item(0), clsComm.iDataFormat.iString) & "|" & clsComm.xFormat(vGlAttTable.Rows(i).Item(1), clsComm.iDataFormat.iString)
            Dim JSDataFile As String
            If (i = 0) Then
                JSDataFile = vParentDir & "JSDATA" & ".mdb"
            Else
                JSDataFile = vParentDir & "JSDATA" & (i + 1) & ".mdb"
            End If
            vNewRow("Database") = JSDataFile
            Dim vUser, vPwd As String
            vUser = Nothing
            vPwd = Nothing
            ' Empty text boxes are passed as Nothing rather than as empty strings.
            If Me.txtUID.Text <> "" Then vUser = Me.txtUID.Text
            If Me.txtPWD.Text <> "" Then vPwd = Me.txtPWD.Text
            vConnStr = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, JSDataFile, "", "", vUser, vPwd)
            vNewRow("ConnStr") = vConnStr
            vTable.Rows.Add(vNewRow)
        Next
        Return vTable
' Reached only through On Error, because the loop path returns at the line before.
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return vRetData
    End Function

    ''' <summary>
    ''' Builds a one-row AcctData table for a single data file. The file name without its extension
    ''' serves as code, name and display text. Returns Nothing when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim vData As DataTable = Nothing
        Dim vTable As DataTable, vNewRow As DataRow
        Dim vUID, vPWD As String

        If IO.File.Exists(sFile) = False Then Return vData

        vTable = New DataTable

        vTable.TableName = "AcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("DispName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ConnStr")

        If IO.File.Exists(sFile) = True Then
            vNewRow = vTable.NewRow
            vNewRow("ZtBh") = clsComm.xGetFileNameWOExt(sFile)
            vNewRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vNewRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            vNewRow("Database") = sFile

            vUID = Nothing
            vPWD = Nothing
            If Me.txtUID.Text <> "" Then vUID = Me.txtUID.Text
            If Me.txtPWD.Text <> "" Then vPWD = Me.txtPWD.Text
            ' Server and the next argument are omitted, so the connection is built from the file
            ' path and optional credentials only.
            vNewRow("ConnStr") = DBExpand.xGetConntionString(ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sFile, , , vUID, vPWD)
            vTable.Rows.Add(vNewRow)
        End If
        vData = vTable
        Return vData

    End Function

    ''' <summary>
    ''' Clears the base year list, then takes the max and min of 年份 in C余额表 through the selected
    ''' account's connection string and passes them as (min, max). If the table has no rows, the
    ''' aggregates come back as DBNull. Converting them to Integer raises an error, which shows a
    ''' message through L0. Returns Nothing, which converts to False.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(Nothing, Nothing)
        Dim vMaxYear, vMinYear As Integer
        Dim vSql As String
        Dim vData As DataTable = Nothing
        vSql = "select max(年份),min(年份) from C余额表"
        Me.mFormInfo.MyP8Client.ConnectionString = Me.vAcct.Item(4)
        Me.mFormInfo.MyP8Client.CommandText = vSql
        vData = Me.mFormInfo.MyP8Client.GetDataTable
        vMaxYear = vData.Rows(0).Item(0)
        vMinYear = vData.Rows(0).Item(1)
        Mybase.OnLoadYear(vMinYear, vMaxYear)

        Return Nothing
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Periods are always months 1 to 12, whatever the account holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim vPeriod As New ArrayList
        Dim i As Integer
        For i = 1 To 12
            vPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(vPeriod)
        Return Nothing
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Picks the loader by eCollectStyle, then adds each row as a top-level node with DispName as
    ''' its text and the row as its Tag. m_sFile and m_DataBaseType keep the last loaded source.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vData As DataTable = Nothing
        m_sFile = sFile

        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vData = Me.OnLoadAcctFile(sFile)
        Else
            vData = Me.OnLoadDataFile(sFile)
        End If

        Dim i As Integer, vNode As TreeNode
        If IsNothing(vData) Then Exit Sub
        For i = 0 To vData.Rows.Count - 1
            vNode = Me.TVItems.Nodes.Add(vData.Rows(i).Item(2))
            vNode.Tag = vData.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)

        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' The order matters: vAcct is assigned before OnLoadYear, because OnLoadYear connects through
    ''' vAcct.Item(4).
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '根据不同的账套加载不同的年度
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            Me.OnLoadYear(Nothing, Nothing)
            Me.OnLoadPeriod(Nothing)
            Me.txtCustName.Text = vAcct.Item(2)
        End If
    End Sub
    ''' <summary>
    ''' Validates the input, then creates one progress bar and shares it through mFormInfo.TranPgr
    ''' so the export calls can report on it. For each checked node, it sets vAcct, sCompanyName
    ''' from ZtName (column 1) and the client connection, then calls OnTranBatch. OnTranBatchOK runs
    ''' once after all accounts.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then Exit Function
        Dim pStep As p8Form.clsProStep

        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = Me.pAvi

        Dim i As Integer
        pStep = New p8Form.clsProStep(Me)
        Me.pAvi.xSetProgressStep(pStep.OnGetSetp)
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                sCompanyName = vAcct.Item(1)
                Me.mFormInfo.MyP8Client.ConnectionString = vAcct.Item(4)
                Me.OnTranBatch()
            End If
        Next
        Me.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Reloads year, periods, export path and export info from the shared values before each batch.
    ''' The define file receives the period count EndPeriod - BegPeriod + 1; for example, periods 3
    ''' to 5 give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        '----------变量赋值  开始------------------
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath
        iExportInfo = Me.mArrExportInfo
        '----------变量赋值  结束------------------

        '生成主文件
        Me.pAvi.xSetTipText("正在创建主文件...")

        If Me.mExportClass.xExportDefineFile(Me.m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, Me.iExportInfo, (Me.EndPeriod - Me.BegPeriod + 1), Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", 0, 0, , "") = False Then Exit Function

        Me.pAvi.xAddStep() '完成主文件

        '生成财务文件
        If Me.iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not Me.OnTranPeriod() Then Exit Function   '期间
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not Me.OnTranProjectType() Then Exit Function '核算项目类别
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not Me.OnTranProject() Then Exit Function '核算项目
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not Me.OnTranAccount() Then Exit Function  '会计科目
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not Me.OnTranGLBal() Then Exit Function    '科目余额
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not Me.OnTranGLVoucher() Then Exit Function   '会计凭证
        End If

        Me.mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Val turns the enum into a number so it can match the values stored in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes 12 monthly periods for CurYear. A stop on the progress bar returns False, which ends
    ''' OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vFieldName As String = ""

        OnTranPeriod = False

        '生成期间数据
        If Me.mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) = False Then Exit Function
        If Me.pAvi.xStoped = True Then Exit Function
        Me.pAvi.xAddStep()    '完成期间
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean

        OnTranProjectType = False
        Dim vProjectType As String
        ' A constant one-row query, so the file holds a single project type with code WL.
        vProjectType = "select 'WL','往来核算'"
        '生成往来核算项目类型文件
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, vProjectType, Me.pAvi, , 1) = False Then Exit Function
        If Me.pAvi.xStoped = True Then Exit Function
        Me.pAvi.xAddStep()    '完成往来核算项目类型

        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim vSql As String
        OnTranAccount = False

        ' Exports the chart of accounts ordered by code, with 0 as a fixed fifth column.
        vSql = "select 科目代码,科目名称,科目类别,余额方向,0 from 科目 order by 1"
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, vSql, Me.pAvi, , 1) = False Then Exit Function
        If Me.pAvi.xStoped = True Then Exit Function
        Me.pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Writes the opening balance of each account for CurYear from its month-1 row: accumulated
    ''' balance, minus that month's debits, plus its credits, with nulls read as 0, times the
    ''' account's 余额方向. Example: 500 - 100 + 30 = 430; with direction -1 the result is -430. The
    ''' left join means an account missing from 科目 yields a null product.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim vSql As String
        OnTranGLBal = False
        vSql = ""
        ' When OnIsZZGLBal is true, no balance file is written; the progress step is still added.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) = False Then
            vSql = "select a.科目代码,'',(iif(isnull(a.历年累计余额),0,a.历年累计余额)-iif(isnull(a.本月借方合计),0,a.本月借方合计)+iif(isnull(a.本月贷方合计),0,a.本月贷方合计))*b.余额方向,0 from C余额表 a left outer join 科目 b on a.科目代码=b.科目代码 where a.年份=" & Me.CurYear & " and a.月份=1 order by 1"
            If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, vSql, Me.pAvi, , 1) = False Then Exit Function
            If Me.pAvi.xStoped = True Then Exit Function
            Me.pAvi.xAddStep()
        Else
            Dim i As Integer
            For i = Me.BegPeriod To Me.EndPeriod
            Next
            Me.pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    '导出财务凭证数据

    Private Function OnTranGLVoucher() As Boolean
        Dim vSql As String
        OnTranGLVoucher = False
        ' Joins voucher lines to their headers and keeps the year and the BegPeriod to EndPeriod
        ' month range. Because the WHERE clause tests header columns, lines without a header drop
        ' out. Rows are ordered by month, voucher word and number, and the first column is
        ' exported as null.
        vSql = "select null,b.日期,b.月份,b.凭证字,b.凭证编号,b.附件,a.科目代码,'',a.摘要,a.借方金额,a.贷方金额,0,0,b.填制人 from C主 a left outer join C头 b on a.c头ID=b.C头ID where b.年份=" & Me.CurYear & " and b.月份 between " & Me.BegPeriod & " and " & Me.EndPeriod & " order by 3,4,5"
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, vSql, Me.pAvi, , 1) = False Then Exit Function
        If Me.pAvi.xStoped = True Then Exit Function
        Me.pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Returns the text up to and including the last backslash, for example "C:\Data\Acc" gives
    ''' "C:\Data\". With no backslash, InStrRev gives 0 and the result is an empty string.
    ''' </summary>
    Private Function GetParentDirectory(ByVal str As String) As String
        Dim count As Long = InStrRev(str, "\")
        Return Microsoft.VisualBasic.Mid(str, 1, count)
    End Function
End Class
