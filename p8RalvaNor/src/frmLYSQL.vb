' Lists the account sets on a SQL Server instance, shows them as a checkable tree, and exports
' financial data for each checked set. Account sets come either from the HDSystem_DataBases
' catalog in the TySystem database or from a scan of every user database for a Cwzz_AccCode table.
' The chosen loader sets m_CollectType, which later decides how OnLoadYear and OnMyTranProc pick
' their database. Each tree node carries a DataRow laid out as number, name, database; that row
' becomes vAcct, the account every later query uses. All queries share mFormInfo.MyP8Client, so
' its ConnectionString is set again right before each query that needs a different database.
Imports p8Form
Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Public Class frmLYSQL
    Inherits p8Form.frmP8Form

    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start and passed to every connection-string build, so it is
    ''' always SQL Server here.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Set by OnLoadAcct or OnLoadAcctMore. It decides whether year lookups go through TySystem's
    ''' AccountYear table (multi-year) or read the account's own voucher table.
    ''' </summary>
    Private m_CollectType As CommLib.clsComm.eCollectType
    ''' <summary>
    ''' Chooses the loader in OnLoadTree: Acct reads the TySystem catalog and AcctMore scans the
    ''' server. Any other value leaves the tree empty.
    ''' </summary>
    Public m_LoadType As p8Form.frmP8Form.eLoadType = eLoadType.Acct
    ''' <summary>
    ''' The current account row: column 0 is the number, column 1 the display name, and column 2 the
    ''' database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base form at the start of OnMyTranProc,
    ''' so the export steps all see one consistent year and period range.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 in OnTranPeriod and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private m_sConn As String

    ''' <summary>
    ''' The base is started once with Nothing and then again with the filled form info. The database
    ''' type is copied to m_DataBaseType only after mFormInfo holds it.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Runs no search: it exits straight away and returns Nothing. The error label only shows a
    ''' message.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err
        Exit Function
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err
        Exit Function
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Clicking an account node makes its row current, reloads the year range for it and shows its
    ''' name. Tags that are not DataRows are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        If vTreeNode.Tag.GetType Is GetType(DataRow) Then
            Dim vData As DataRow = vTreeNode.Tag
            vAcct = vData
            OnLoadYear(0, 0)
            txtCustName.Text = vData(1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from the chosen loader. Node text is the name column and the tag is the
    ''' whole row. The first node is checked and made current, so a year range is loaded without any
    ''' click.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim iData As DataTable
        If m_LoadType = eLoadType.Acct Then
            iData = OnLoadAcct()
        ElseIf m_LoadType = eLoadType.AcctMore Then
            iData = OnLoadAcctMore()
        Else
            iData = Nothing
        End If
        TVItems.Nodes.Clear()
        If iData Is Nothing Then Exit Sub
        Dim iNode As TreeNode
        Dim i As Integer
        For i = 0 To iData.Rows.Count - 1
            iNode = TVItems.Nodes.Add(iData.Rows(i)(1))
            iNode.Tag = iData.Rows(i)
        Next
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True

            vAcct = iData.Rows(0)
            OnLoadYear(0, 0)
            MyBase.txtCustName.Text = vAcct(1)
        End If
        TVItems.ExpandAll()
    End Sub


    ''' <summary>
    ''' On any error the message is shown and the function ends through the label, returning
    ''' Nothing, so OnLoadTree leaves the tree empty.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo err
        m_CollectType = eCollectType.AccountFormat_MultiYearPeriod
        Dim iData As DataTable = New DataTable
        iData.TableName = "AcctData"
        iData.Columns.Add("AcctNum")
        iData.Columns.Add("AcctName")
        iData.Columns.Add("DataBase")

        Dim strSQL As String
        Dim vData = Nothing

        ' The connection targets the TySystem database with the server and login typed on the
        ' form. It is also kept in m_sConn.
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "TySystem", MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        strSQL = "SELECT Number,"
        strSQL += "CountingRoomName,"
        strSQL += "DataBasesName "
        strSQL += "From HDSystem_DataBases "
        strSQL += "ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        vData = mFormInfo.MyP8Client.GetDataTable

        Dim mRow As DataRow
        Dim i As Integer
        ' Copies the three catalog columns by position into the fixed AcctNum/AcctName/DataBase
        ' layout, which the tree and vAcct index by position.
        For i = 0 To vData.Rows.Count - 1
            mRow = iData.NewRow
            mRow("AcctNum") = vData.Rows(i).Item(0)
            mRow("AcctName") = vData.Rows(i).Item(1)
            mRow("DataBase") = vData.Rows(i).Item(2)
            iData.Rows.Add(mRow)
        Next

        Return iData
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Scanning mode: every user database that holds a Cwzz_AccCode table becomes an account, and
    ''' year data is then read from that database itself.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo err
        m_CollectType = eCollectType.DataBase
        Return GetAcctTable("Cwzz_AccCode")

err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The base is first reset with (0, 0). It is called again with the real range only when both
    ''' MAX and MIN are non-null. The function returns False on every path.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim strSQL As String
        Dim strConn As String
        Dim vData As New DataTable
        If m_CollectType = eCollectType.AccountFormat_MultiYearPeriod Then
            ' Multi-year accounts look up their years in TySystem by account number, with single
            ' quotes doubled inside the literal.
            strSQL = "SELECT MAX(KjYear),MIN(KjYear) FROM AccountYear WHERE Number='" & vAcct(0).ToString().Replace("'", "''") & "'"
            strConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "TySystem", MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            ' Otherwise the range comes from the account's own database. For example, vouchers in
            ' 2019 and 2021 give MAX 2021 and MIN 2019, so the base gets OnLoadYear(2019, 2021).
            strSQL = "SELECT MAX([Year]),MIN([Year]) FROM Cwzz_AccVouchMain ORDER BY 1"
            strConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct(2).ToString(), MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = strSQL
        vData = mFormInfo.MyP8Client.GetDataTable

        Dim iEnd As Integer
        Dim iBeg As Integer

        If IsDBNull(vData.Rows(0).Item(0)) OrElse IsDBNull(vData.Rows(0).Item(1)) Then Return False
        iEnd = vData.Rows(0).Item(0)
        iBeg = vData.Rows(0).Item(1)
        MyBase.OnLoadYear(iBeg, iEnd)

        Return False
    End Function
    ''' <summary>
    ''' Always offers the twelve monthly periods 1 to 12, whatever the year. It records the form's
    ''' starting year as CurYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim iArrPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear
        For i = 1 To 12
            iArrPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(iArrPeriod)
        Return False
    End Function
    ''' <summary>
    ''' Stops early if the base input check fails. For each checked node it sets vAcct, points the
    ''' client at that account's database and its company name, then runs one base batch.
    ''' OnTranBatchOK is called after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim iProc As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(iProc.OnGetSetp, 0)

        Dim i As Integer
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' A node without a tag would give vAcct an empty string, so every checked node is
                ' expected to hold a DataRow from OnLoadTree.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct(2).ToString(), MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                sCompanyName = vAcct(1)
                MyBase.OnTranBatch()
            End If
        Next

        MyBase.OnTranBatchOK()

    End Function


    ''' <summary>
    ''' Returns True only when the define file and every selected export step succeed. The first
    ''' failing step leaves it False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        Dim strConn As String
        Dim strSQL As String
        Dim vData As DataTable
        ' In multi-year mode each year lives in its own database. AccountYear maps account number
        ' plus KjYear to that database name. When no row matches, the connection set in OnTranProc
        ' stays in use.
        If m_CollectType = eCollectType.AccountFormat_MultiYearPeriod Then
            strSQL = "SELECT databasesname "
            strSQL += "FROM AccountYear "
            strSQL = strSQL & " WHERE Number='" & vAcct(0).ToString().Replace("'", "''") & "' AND KjYear=" & xFormat(CurYear, iDataFormat.iString, Nothing, 0)
            strConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "TySystem", MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            mFormInfo.MyP8Client.ConnectionString = strConn
            mFormInfo.MyP8Client.CommandText = strSQL
            vData = mFormInfo.MyP8Client.GetDataTable
            If vData.Rows.Count > 0 Then
                mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, xFormat(vData.Rows(0).Item(0), iDataFormat.iString, Nothing, 0), MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

            End If
        End If

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                m_DataBaseType, iExportInfo, _
                EndPeriod - BegPeriod + 1, CurYear, _
                BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        ' Steps run in a fixed order: periods, project types, projects, accounts, balances,
        ' vouchers. Each step runs only if its file type is among the selected export files.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Tests whether the numeric value of the file type is in the base form's list of selected
    ''' export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear with the current client. It returns False if the
    ''' export fails or the user stops the progress.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        iMaxProjectCount = 0

        Return True
    End Function

    ''' <summary>
    ''' Writes the project-type file through xExportZeroFile, so no source query runs for it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function

    ''' <summary>
    ''' Same as OnTranProjectType, but for the project file.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the export fails or is stopped, and True after advancing the progress.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSQL As String

        sSQL = "SELECT Ccode,"
        ' Keeps only the text after the last '/'. For 'A/B/C': LEN 5, REVERSE gives 'C/B/A' with
        ' '/' at 2, and 5-2+2=5, so SUBSTRING from 5 yields 'C'.
        sSQL += "CASE WHEN CHARINDEX('/',Cname)>0 THEN SUBSTRING(Cname, LEN(Cname)-CHARINDEX('/',REVERSE(RTrim(Ltrim(Cname))))+2,LEN(Cname)) ELSE Cname END,"
        ' The account class is the first code digit capped at 6. So '1001' gives 1 and '7101'
        ' gives 6.
        sSQL += "CASE WHEN CONVERT(int, LEFT(Ccode,1))>6 THEN 6 ELSE LEFT(Ccode,1) END,"
        ' The balance direction is 1 when BalanceOri is '借' and -1 otherwise. A missing parent
        ' code becomes an empty string.
        sSQL += "CASE WHEN BalanceOri='借' THEN 1 ELSE -1 END,0,ISNULL(ParentCode,''),"
        sSQL += "CodeLevel,"
        sSQL += "EndFlag "
        sSQL += "FROM Cwzz_AccCode "
        sSQL += "ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Two layouts, chosen by OnIsZZGLBal. One layout exports a single set of signed year-opening
    ''' balances. The other exports period summaries for each period in the chosen range.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSQL As String
        If Not CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "SELECT a.Ccode,"
            ' Ycye from period 1 is multiplied by the account's direction sign, so a balance of
            ' 100 on a -1 account is written as -100.
            sSQL = sSQL + "a.Ycye*(CASE WHEN b.BalanceOri='借' THEN 1 ELSE -1 END),"
            sSQL = sSQL + "0 "
            sSQL = sSQL + "FROM Cwzz_AccSum a "
            sSQL = sSQL + "LEFT JOIN Cwzz_AccCode b ON a.Ccode=b.Ccode "
            sSQL = sSQL & "WHERE a.Period=1 AND a.Year=" & xFormat(CurYear, iDataFormat.iString, Nothing, 0) & " "
            sSQL = sSQL & "ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            End If
        Else
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                sSQL = "SELECT Ccode,"
                sSQL = sSQL & "Period,"
                sSQL = sSQL & "Qcye,"
                sSQL = sSQL & "Qcsl,"
                sSQL = sSQL & "Mjje,"
                sSQL = sSQL & "Mdje,"
                sSQL = sSQL & "Mjsl,"
                sSQL = sSQL & "Mdsl "
                sSQL = sSQL & "FROM Cwzz_AccSum "
                sSQL = sSQL & "WHERE [Year]=" & xFormat(CurYear, iDataFormat.iString, Nothing, 0) & " AND Period=" & xFormat(i, iDataFormat.iString, Nothing, 0)
                sSQL = sSQL & "ORDER BY 1"

                ' The append flag is False only for the first period. Periods 3 to 5 write 3
                ' fresh, then append 4 and 5. The progress advances once, after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next i
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Exports voucher lines joined to their headers for CurYear and the chosen periods. Each line
    ''' carries a fixed voucher-type text and a null first column.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String
        sSQL = "SELECT NULL,"
        sSQL = sSQL + "b.Ddate,"
        sSQL = sSQL + "b.Period,"
        sSQL = sSQL + "'记账凭证',"
        sSQL = sSQL + "b.VouchNo,"
        sSQL = sSQL + "b.Doc,"
        sSQL = sSQL + "a.Ccode,"
        sSQL = sSQL + "a.Digest,"
        sSQL = sSQL + "a.Jfje,"
        sSQL = sSQL + "a.Dfje,"
        sSQL = sSQL + "a.Jfsl,"
        sSQL = sSQL + "a.Dfsl,"
        sSQL = sSQL + "'' "
        sSQL = sSQL + "FROM Cwzz_AccVouchSub a "
        sSQL = sSQL + "LEFT JOIN Cwzz_AccVouchMain b ON a.VouchId=b.VouchId "
        sSQL = sSQL & "WHERE b.Year=" & xFormat(CurYear, iDataFormat.iString, Nothing, 0) & " AND Period BETWEEN " & xFormat(BegPeriod, iDataFormat.iString, Nothing, 0) & " AND " & xFormat(EndPeriod, iDataFormat.iString, Nothing, 0) & " "
        ' Column 4 is a constant, so the rows are in effect ordered by period and then voucher
        ' number.
        sSQL = sSQL & "ORDER BY 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function


    ''' <summary>
    ''' Finds, on the master database, all databases except the listed system and sample ones. It
    ''' then builds one UNION ALL query that counts, for each database, user tables matching
    ''' tableName.
    ''' </summary>
    Private Function GetAcctTable(ByVal tableName As String) As DataTable

        Dim vData As DataTable = Nothing
        Dim AccData As DataTable = New DataTable
        Dim strSQL As String

        strSQL = "SELECT name "
        strSQL += "FROM sysdatabases "
        strSQL += "WHERE UPPER(name) NOT IN ('MASTER','MODEL','MSDB','TEMPDB','PUBS','NORTHWIND')"

        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", MyBase.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.CommandText = strSQL
        vData = mFormInfo.MyP8Client.GetDataTable

        strSQL = ""
        Dim i As Integer
        Dim strName As String
        Dim strQuoted As String
        For i = 0 To vData.Rows.Count - 1
            strName = vData.Rows(i).Item(0)
            ' Brackets around the name, with ']' doubled, keep odd database names usable as
            ' identifiers. The plain name has single quotes doubled for use inside literals.
            strQuoted = "[" & strName.Replace("]", "]]") & "]"
            If Not strSQL = "" Then strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & "SELECT '" & strName.Replace("'", "''") & "',COUNT(*) "
            strSQL = strSQL & "FROM " & strQuoted & ".dbo.sysobjects "
            strSQL = strSQL & "WHERE xtype='U' AND id=OBJECT_ID('" & strQuoted.Replace("'", "''") & ".dbo." & tableName & "')"

        Next

        mFormInfo.MyP8Client.CommandText = strSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        AccData.TableName = "AcctData"
        AccData.Columns.Add("AcctNum")
        AccData.Columns.Add("AcctName")
        AccData.Columns.Add("DataBase")
        For i = 0 To vData.Rows.Count - 1
            ' Databases whose count is 0 lack the table and are skipped. For each kept database,
            ' its name fills all three columns.
            Dim strNum As Integer = xFormat(vData.Rows(i).Item(1), iDataFormat.iInteger, Nothing, 0)
            If strNum > 0 Then
                Dim mRow As DataRow = AccData.NewRow
                mRow("AcctNum") = vData.Rows(i).Item(0)
                mRow("AcctName") = vData.Rows(i).Item(0)
                mRow("DataBase") = vData.Rows(i).Item(0)
                AccData.Rows.Add(mRow)
            End If
        Next

        Return AccData
    End Function


End Class
