' Exports financial data from the account databases on one SQL Server instance into export files
' through the shared export class. OnLoadTree calls OnLoadAcctMore to list every database that
' holds a SYSTEM_REPORTS table and fills the tree with one row per account. Selecting a node
' points the shared client at that account's database and loads the year and period lists.
' OnTranProc walks the checked nodes, sets vAcct, m_sConn and the company name for each, and hands
' off to the base batch routine. OnMyTranProc relies on that state: GetSQLValues fills the
' table-name fields first, and the export steps then run in a fixed order.
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports SysProg

Partial Public Class frmLMS4SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form on start; its MyP8Client gets a new connection string each
    ''' time the tree is loaded or an account is selected or processed.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Account row taken from a tree node's Tag; column 4 gives the database name for connection
    ''' strings, and column 3 goes into m_AccgID and the settings filter in OnMyTranProc.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String

    Private pAvi As CommLib.clsProgress ' 进度条

    ''' <summary>
    ''' Copied from the global selections in the constructor and again at the start of OnMyTranProc,
    ''' so each export uses the year and periods chosen at that moment.
    ''' </summary>
    Private CurYear, BegPeriod, EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String

    ''' <summary>
    ''' Reset to 0 by the project-type and account steps and passed as the count argument to later
    ''' export calls.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private m_AccgID As String

    Private sDBName As String

    '凭证库所包含的所有表
    Private sPZTable As String()
    Private sZzTable As String()

    ''' <summary>
    ''' Late-bound 2-D array sized (1, n) by GetSQLValues; row 1 is written as a quoted literal into
    ''' each voucher query.
    ''' </summary>
    Private sPZType

    Private str As String

    ''' <summary>
    ''' sZzT names the year's table read by the account and balance steps; sPzT is rebuilt for every
    ''' period table probed.
    ''' </summary>
    Private sZzT As String
    Private sPzT As String

    Private IsAppend As Boolean

    Public Sub New()
        MyBase.New()
        ' The globals are copied before InitializeComponent, so the fields are already set when
        ' the designer code runs.
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub

    Public Overloads Overrides Sub OnP8Start(vClsForm As p8Form.clsForm)
        ' The base is called first with Nothing and then with mFormInfo once it allows only
        ' financial export info and SQL Server.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overloads Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim arr As ArrayList
        On Error GoTo err_
        arr = New ArrayList
        Return arr
err_:
    End Function

    Public Overloads Overrides Function OnAutoSearch(StartPara As String) As Boolean
        OnAutoSearch = False
        If StartPara = "" Then

        End If
    End Function

    ''' <summary>
    ''' Replaces the base's database list with a single-entry list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(dbname As System.Collections.ArrayList, v As Object)
        Dim tmpdb As New ArrayList
        tmpdb.Add(m_sFile)
        MyBase.OnTranTableProc(tmpdb, v)
    End Sub

    Public Overloads Overrides Function OnTranProc() As Boolean
        Dim i As Integer
        ' When the input check fails, the function exits and returns the default False.
        If Not Me.OnCheckInput Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                ' Tags are the DataRows produced by OnLoadAcctMore and loaded into the tree.
                vAcct = CType(IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag), DataRow)
                sDBName = xFormat(vAcct(4))
                m_AccgID = xFormat(vAcct(3))
                ' bolConWithServer picks between the server name in the combo box and the separate
                ' IP, instance and port fields.
                If bolConWithServer Then
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If

                ' Must be set before OnTranBatch because every export step queries through
                ' MyP8Client.
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' The company name is the second "|" segment, trimmed: "001 | Alpha" gives
                ' "Alpha", and "a|b|c" gives "b".
                If InStr(Me.TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(Me.TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(Me.TVItems.Nodes(i).Text)
                End If
                Call Me.OnTranBatch()
            End If
        Next
        ' Runs once after all checked nodes are processed, even if none were checked.
        Call Me.OnTranBatchOK()
    End Function

    ' 载入本数据库实例上的所有帐套信息
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err_Renamed

        Call MyBase.OnLoadTree(Nothing)
        ' The type must be captured before OnLoadAcctMore, because xSQL_FindDB takes
        ' m_DataBaseType.
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Dim dt As DataTable = Nothing
        dt = Me.OnLoadAcctMore()
        Call MyBase.OnLoadTree(dt)

        ' 选中第一结点
        Call OnSelectFristAcct(TVItems)

        Exit Sub

Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        On Error GoTo Err_Renamed

        Call MyBase.OnLoadTreeItem(Nothing)

        '记录选中的帐套信息
        vAcct = CType(IIf(IsNothing(e.Tag), "", e.Tag), DataRow)

        ' Existing child nodes are cleared so reselecting a node does not duplicate them.
        e.Nodes.Clear()

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' The same connection building as in OnTranProc, so a single selection also points the
        ' client at that account's database.
        sDBName = xFormat(vAcct(4))
        m_AccgID = xFormat(vAcct(3))
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' 载入年度、期间信息!
        Call Me.OnLoadYear(0, 0)
        Call Me.OnLoadPeriod(Nothing)

        Call MyBase.OnLoadTreeItem(Nothing)

        Exit Sub

Err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ' 载入帐套列表
    ' 用 union all 多次串接，拼成一个SQL语句
    ' 搜索本 数据库实例 上所有名叫 SYSTEM_REPORTS 的表
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo err_
        Dim arrInfo As New ArrayList
        Dim dbtRtn As New DataTable
        Dim sCmd As String = ""
        ' The return value is bound to this first empty table, so each early exit below returns an
        ' empty table.
        OnLoadAcctMore = dbtRtn

        If bolConWithServer Then
            ' An empty database name makes the query run at instance level, where three-part names
            ' reach every database.
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Column 0 of the first table in the returned list holds the database names.
        arrInfo = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "SYSTEM_REPORTS", 0)
        If CType(arrInfo(0), DataTable).Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' For databases D1 and D2 this builds "select a1,a14,B2,b3, '(D1)' from
        ' D1.dbo.SYSTEM_REPORTS where A9=10 union all select ... '(D2)' from D2.dbo.SYSTEM_REPORTS
        ' where A9=10 order by 1"; the fifth column is what nodes later read as vAcct(4).
        For i As Integer = 0 To CType(arrInfo(0), DataTable).Rows.Count - 1
            If i <> 0 Then sCmd &= vbNewLine & " union all " & vbNewLine
            sCmd &= " select a1,a14,B2,b3"
            sCmd &= ", '(" & CType(arrInfo(0), DataTable).Rows(i)(0) & ")'"
            sCmd &= " from " & CType(arrInfo(0), DataTable).Rows(i)(0) & ".dbo.SYSTEM_REPORTS"
            sCmd &= " where A9=10"
        Next

        If sCmd <> "" Then
            ' A single ORDER BY at the end sorts the whole union.
            sCmd &= " order by 1"
        End If

        mFormInfo.MyP8Client.CommandText = sCmd
        dbtRtn = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dbtRtn) OrElse dbtRtn.Rows.Count = 0 Then
            Exit Function
        End If

        Return dbtRtn

err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        ' If the current year is Y, the list spans Y-20 to Y+5.
        iStartYear = Year(Today) - 20
        iEndYear = Year(Today) + 5
        Call MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim arr As New ArrayList
        Call MyBase.OnLoadPeriod(Nothing)
        ' Periods are always the months 1 to 12.
        For i As Integer = 0 To 11
            arr.Add(i + 1)
        Next
        Call MyBase.OnLoadPeriod(arr)
    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sCmd As String = ""
        OnTranPeriod = False
        ' Monthly periods, 12 per year, for CurYear. Like every step below, a failed export or a
        ' stopped progress bar returns False and aborts the remaining steps. The progress step
        ' advances only on success.
        If Not Me.mExportClass.xExportPeriod(Me.sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        Me.pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sCmd As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 0


        ' The command text passed here is empty.
        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        OnTranProjectType = True

    End Function

    Private Function OnTranProject() As Boolean
        Dim sCmd As String = ""
        OnTranProject = False

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        OnTranProject = True

    End Function

    Private Function OnTranAccount() As Boolean
        Dim sCmd As String = ""
        OnTranAccount = False


        iMaxProjectCount = 0

        ' Distinct rows for CurYear, skipping single-character A1 values. The fourth column is 1
        ' or -1: when a47 is '平' the test falls back to A18, so a47='平' with A18='借' gives 1, and
        ' a47='贷' gives -1.
        sCmd = "SELECT distinct A1"
        sCmd &= ",A11"

        sCmd &= ",LEFT(A1,1)"
        sCmd &= ",case when case when a47='平' then A18 else A47 end= '借' then 1 else -1 end"
        sCmd &= ",0"

        sCmd &= " FROM " & sZzT
        sCmd &= " where A2=" & CurYear & " And Len(A1) > 1"

        sCmd &= " Order By 1"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, False, iMaxProjectCount, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function

        Me.pAvi.xAddStep()
        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim sCmd As String = ""
        OnTranGLBal = False

        ' OnIsZZGLBal picks the branch: one export call per period with empty command text, or one
        ' query on sZzT.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then

            For i = Me.BegPeriod To Me.EndPeriod

                sCmd = ""

                ' The append flag is False only for the first period: for periods 3 to 5 the calls
                ' pass False, True, True. The stop check and progress step happen once, after the
                ' loop.
                If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, (i > Me.BegPeriod), 1, "") Then Exit Function
            Next

            If Me.pAvi.xStoped Then Exit Function
            Me.pAvi.xAddStep()

        Else

            sCmd = "SELECT  A1"

            sCmd &= ",A43"
            sCmd &= ",A44"

            sCmd &= " FROM " & sZzT
            ' Only rows for BegPeriod of CurYear are read, whatever EndPeriod is.
            sCmd = sCmd & " where A2=" & CurYear & " And A3=" & BegPeriod & " And Len(A1) > 1"

            sCmd &= " Order By 1"

            If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, False, iMaxProjectCount, "") Then Exit Function
            If Me.pAvi.xStoped Then Exit Function
            Me.pAvi.xAddStep()

        End If

        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer, j As Integer, sCmd As String = ""
        OnTranGLVoucher = False

        For i = 0 To UBound(sPZTable)
            If sPZTable(i) <> "" Then
                sPzT = sPZTable(i) & "_" & CurYear
                For j = BegPeriod To EndPeriod

                    ' For entry "R_ab" and period 3 the table is "R_ab_<CurYear>_03".
                    sPzT = sPZTable(i) & "_" & CurYear & "_" & Format(j, "00")

                    ' Period tables that fail the probe are skipped without error.
                    If Not Me.OnIsExistTable(m_sConn, sPzT) Then
                        Continue For
                    End If

                    sCmd = "SELECT ''"
                    sCmd &= ",convert ( varchar(10),A2,23)"

                    sCmd &= ",MONTH (a2)"

                    sCmd &= ",'" & sPZType(1, i) & "'"                 '证字
                    sCmd &= ",A5"                 '分录号
                    sCmd &= ",A34"
                    sCmd &= ",A11"                 '科目ID
                    sCmd &= ",a29"                 '单据号码
                    sCmd &= ",A14"                 '借方金额
                    sCmd &= ",A15"                 '贷方金额
                    sCmd &= ",A24"                 '摘要
                    sCmd &= ",A25"                 '辅助号1
                    sCmd &= ",A38"                 '单位币原币金额
                    sCmd &= ",A1"
                    sCmd &= " FROM " & sPzT
                    ' The rows are sorted by month, then voucher type, A5 and A1. The append flag
                    ' is always True, so every period table adds to the same output, and each
                    ' table advances the progress once.
                    sCmd &= " order by 3,4,5,A1"

                    If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sCmd, Me.pAvi, True, iMaxProjectCount, "") Then Exit Function

                    If Me.pAvi.xStoped Then Exit Function
                    Me.pAvi.xAddStep()
                Next
            End If
        Next
        OnTranGLVoucher = True
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_Renamed

        OnMyTranProc = False

        Dim sCmd As String
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod

        '凭证库
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Joins the account rows to the settings row whose key is CurYear followed by "VOUCHER"
        ' and B2. It runs on m_sConn, which is the account database connection set by OnTranProc.
        sCmd = "select b.A2 from SYSTEM_REPORTS a "
        sCmd &= " left join  SYSTEM_SETTINGS b on  b.A1 =  '" & CurYear & "VOUCHER' + cast (a.b2 as nvarchar(50))"
        sCmd &= " where a.A9=10  and B3= '" & vAcct(3) & "'"
        ' Table names exist only after this succeeds. The year table must then answer a probe
        ' before anything is written.
        If Not Me.GetSQLValues(m_sConn, sCmd) Then Exit Function

        If Not Me.OnIsExistTable(m_sConn, sZzT) Then Exit Function

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12.
        If Not Me.mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, Me.iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        ' Steps run only for financial export info, each gated by CheckExportFile, in the order
        ' period, project type, project, account, balance, voucher.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            ' 导出期间信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not Me.OnTranPeriod() Then Exit Function
            End If
            ' 导出辅助核算类别信息 
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not Me.OnTranProjectType() Then Exit Function
            End If
            ' 导出辅助核算项目信息  
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not Me.OnTranProject() Then Exit Function
            End If
            ' 导出科目表信息 
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not Me.OnTranAccount() Then Exit Function
            End If
            ' 导出科目余额 
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If
            ' 导出凭证信息 
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not Me.OnTranGLVoucher() Then Exit Function
            End If
        End If

        ' Reached only when every enabled step returned True.
        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
Err_Renamed:
        ' Runtime errors are written to the log in the export path, and the function returns
        ' False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    Public Function CheckExportFile(i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Tests whether the given file type is among the types selected for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function GetSQLValues(sConn As String, sSQL As String) As Boolean
        On Error GoTo Err_Renamed
        ' Uses its own client on the given connection string, separate from the form's shared
        ' client.
        Dim p8Tmp As New CommLib.P8Client(m_DataBaseType)
        Dim rs As New DataTable
        Dim i As Integer
        GetSQLValues = False

        p8Tmp.ConnectionString = sConn
        p8Tmp.CommandText = sSQL
        rs = p8Tmp.GetDataTable()
        ' Only the first cell of the first row is used. A blank value shows a message and returns
        ' False. With no rows, sPZTable keeps whatever it held before.
        If rs.Rows.Count > 0 Then
            If IsDBNull(rs.Rows(0)(0)) OrElse rs.Rows(0)(0) = "" Then
                CommLib.ModPub.MsgBox("没有该年度数据,请选择正确的年度！", MsgBoxStyle.Information, "")
                Exit Function
            End If
            sPZTable = Split(rs.Rows(0)(0), "#$@")
        End If

        ' The last raw entry is captured before the loop rewrites the array, so sZzT comes from
        ' the unmodified string.
        sZzT = sPZTable(UBound(sPZTable))
        ReDim sPZType(1, UBound(sPZTable))

        For i = 0 To UBound(sPZTable)
            str = sPZTable(i)
            If sPZTable(i) <> "" Then
                ' For an entry "a.b-X-Y z" this gives the table "R_a_b", sPZType(0, i) = "X" and
                ' sPZType(1, i) = "Y".
                sPZTable(i) = "R_" & Replace(Split(str, "-")(0), ".", "_")
                sPZType(0, i) = Split(str, "-")(1)
                sPZType(1, i) = Split(Split(str, "-")(2), " ")(0)
            End If
        Next

        ' The year table name uses the text after the second delimiter, with the same prefix and
        ' dot rule plus "_" and CurYear.
        sZzT = Split(sZzT, "~!@")(1)
        sZzT = "R_" & Replace(Split(sZzT, "-")(0), ".", "_") & "_" & CurYear

        GetSQLValues = True

        Exit Function
' Any runtime error lands here and returns False.
Err_Renamed:

    End Function

    Public Function OnIsExistTable(sConn As String, sTable As String) As Boolean
        On Error GoTo Err_Renamed
        Dim p8Tmp As New CommLib.P8Client(m_DataBaseType), sSQl As String
        OnIsExistTable = False

        ' Existence is tested by querying the table. Any exception, including a connection
        ' failure, yields False.
        sSQl = "SELECT Top 1 *"
        sSQl &= " FROM " & sTable

        p8Tmp.ConnectionString = sConn
        p8Tmp.CommandText = sSQl
        p8Tmp.Exec()

        OnIsExistTable = True

        Exit Function

Err_Renamed:

    End Function


End Class
