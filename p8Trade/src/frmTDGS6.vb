' Builds a tree of databases on a SQL Server or Oracle server that hold an A0Orgn table, listing
' under each one the organisations (account sets) that have vouchers, then exports finance data
' for each checked organisation. Choosing a tree node, through OnLoadTreeItem or iniTranPar, sets
' the shared connection string, table owner, organisation number and company name. Every later
' query depends on that state, because fn_TBName prefixes table names with m_Owner. OnTranProc
' walks the checked leaves with GetNode, so each account triggers OnTranBatch. OnMyTranProc then
' writes a definition file, followed by the period, project type, project, account, balance and
' voucher files in that order, with progress tracked in pAvi.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand

Public Class frmTDGS6
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Configuration handed to the base form in OnP8Start; its MyP8Client is shared by every query,
    ''' and its ConnectionString is reassigned whenever a database or account is chosen.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Passed by OnTranTableProc as the single entry of the list it gives the base class.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the chosen organisation as returned by OnLoadAcct; column 0 is OrgnNO.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. Every export step checks xStoped and calls xAddStep on it, so it must
    ''' exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer

    Private lDays As Integer
    ''' <summary>
    ''' Year and period range start from the global values and are copied again at the start of each
    ''' OnMyTranProc, so changes the user makes after construction are picked up.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Export categories; only iExportInfo_Fin enables the sections in OnMyTranProc.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 at the start of each export and passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Int32
    ''' <summary>
    ''' Rebuilt each time sDBName changes, from either the server-name fields or the IP, instance
    ''' and port fields.
    ''' </summary>
    Private m_sConn As String
    Private sDBName As String
    ''' <summary>
    ''' Schema prefix used by fn_TBName; resolved per database before any table query is built.
    ''' </summary>
    Private m_Owner As String
    ''' <summary>
    ''' OrgnNO of the current organisation, used in the WHERE clauses of the account, balance and
    ''' voucher queries.
    ''' </summary>
    Private m_AcctNO As String
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base is called first with Nothing, then again after mFormInfo is filled: database
    ''' collection, SQL Server and Oracle allowed, finance export only, SQL Server as the default.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' No search criteria are offered, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ExitHand
        Dim vArr As New ArrayList
        Return vArr
ExitHand:
    End Function

    ''' <summary>
    ''' Automatic search is not offered; the result is always False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ExitHand
        Return False
ExitHand:
        Exit Function
    End Function

    ''' <summary>
    ''' The incoming dbname list is ignored; the base receives a list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim vArr As New ArrayList
        vArr.Add(m_sFile)
        MyBase.OnTranTableProc(vArr, v)
    End Sub

    ''' <summary>
    ''' Returns without starting if OnCheckInput fails. Otherwise it sets up progress, exports every
    ''' checked account through GetNode and iniTranPar, and finishes with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput = False Then
            Exit Function
        End If
        '使用的函数所在的窗体，要把pAvi声明成变量，否则不能在函数中使用
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' Attached to mFormInfo so the base form works with the same progress object that the
        ' export steps advance.
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep and is set before any export, so that xAddStep
        ' calls fill the bar.
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        ' Each checked account leaf found here runs its own export, one after another, through
        ' iniTranPar.
        GetNode(TVItems)

        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Builds one node per database from OnLoadDB, whose Tag is the database name. Under it go one
    ''' node per organisation, with text "OrgnNO|OrgnName" and the DataRow as Tag. For each database
    ''' the connection and owner are set before OnLoadAcct, because its query uses both.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ReportErr
        Dim dtable As DataTable
        Dim vDataBase As ArrayList
        Dim db As New DataTable
        dtable = New DataTable
        TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType
        vDataBase = OnLoadDB()
        ' The first element of the list from xSQL_FindDB is the table of database names; column 0
        ' holds the name.
        db = vDataBase(0)
        Dim i As Integer
        Dim nodeDB As System.Windows.Forms.TreeNode
        Dim nodeAcct As System.Windows.Forms.TreeNode
        Dim j As Integer
        Dim Sql As String

        For i = 0 To db.Rows.Count - 1
            nodeDB = Me.TVItems.Nodes.Add(db.Rows(i)(0))
            nodeDB.Tag = db.Rows(i)(0)
            sDBName = db.Rows(i)(0)
            ' bolConWithServer chooses between the named server in cobServer and the IP, instance
            ' and port fields; the same choice is repeated wherever m_sConn is rebuilt.
            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' On SQL Server the owner is the user owning the user table named A0ORGN, compared
            ' case-insensitively. If dbo owns it, fn_TBName("A2Vch") gives "dbo.A2Vch". On Oracle
            ' the database name is used as the schema.
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                Sql = "select u.name "
                Sql = Sql & " from sysusers u "
                Sql = Sql & " inner join sysobjects o on u.uid=o.uid"
                Sql = Sql & " where upper(o.name) = 'A0ORGN' "
                Sql = Sql & " and o.type ='U'"
                m_Owner = GetSQLValues(m_sConn, Sql)
            Else
                m_Owner = sDBName
            End If
            dtable = OnLoadAcct()
            ' A database with no organisations keeps its node but gets no children, and Continue
            ' For also skips expanding it.
            If IsNothing(dtable) OrElse dtable.Rows.Count = 0 Then Continue For

            dtable.TableName = "AcctData"
            For j = 0 To dtable.Rows.Count - 1
                ' Column 1 is the "OrgnNO|OrgnName" text composed in OnLoadAcct.
                nodeAcct = nodeDB.Nodes.Add(dtable.Rows(j)(1))
                nodeAcct.Tag = dtable.Rows(j)
            Next
            nodeDB.Expand()
        Next

        iCompanyLevel = 1 '为了控制，如果只有一个单位，默认选择第一个单位
        OnSelectFristAcct(TVItems)
        Exit Sub
' Any runtime error shows its description and leaves the tree as far as it was built.
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Sub
    End Sub
    '选择帐套返回该帐套
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo ReportErr
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = DirectCast(e.Tag, DataRow)
            m_AcctNO = xFormat(vAcct(0), iDataFormat.iString)
            sDBName = CStr(e.Parent.Tag)
            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                Dim Sql As String
                Sql = "select u.name "
                Sql = Sql & " from sysusers u "
                Sql = Sql & " inner join sysobjects o on u.uid=o.uid"
                Sql = Sql & " where upper(o.name) = 'A0ORGN' "
                Sql = Sql & " and o.type ='U'"
                m_Owner = GetSQLValues(m_sConn, Sql)
            Else
                m_Owner = sDBName
            End If
            ' Text "001|Head office" gives "Head office"; text without a pipe is used whole after
            ' trimming. Only the segment after the first pipe is kept.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' Must follow the connection and owner setup, since OnLoadYear queries A2FiscalYear
            ' through m_sConn and fn_TBName.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Sub
    End Sub
    '加载数据库
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ReportErr
        Dim arr As New ArrayList

        OnLoadDB = arr
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        arr = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "A0Orgn")
        If arr(0).Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        End If
        Return arr
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function
    '加载帐套
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ReportErr
        Dim arr As New ArrayList
        Dim dtable As New DataTable
        Dim strSQL As String
        Dim arrFiscalYear As New ArrayList

        OnLoadAcct = dtable
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        strSQL = "Select a.OrgnNO "
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            strSQL = strSQL & " ,a.OrgnNO + '|' + a.OrgnName"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            strSQL = strSQL & " ,a.OrgnNO || '|' ||  a.OrgnName"

        End If
        strSQL = strSQL & " ,OrgnName "
        ' Relies on m_Owner having been resolved for sDBName by the caller.
        strSQL = strSQL & " from " & fn_TBName("A0Orgn") & " a"
        strSQL = strSQL & " where a.OrgnID in (select distinct OrgnID from " & fn_TBName("A2Vch") & ") "
        strSQL = strSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = strSQL
        dtable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtable) OrElse dtable.Rows.Count = 0 Then
            MsgBox("帐套不存在!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        End If
        Return dtable
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Depth-first walk. A node is exported only if it is checked, has no children and has a
    ''' DataRow Tag; every other node, including a checked database node, is searched further. With
    ''' DB1 holding checked 001 and unchecked 002, only 001 is exported. The result is True only
    ''' when a matching leaf sits directly under e, since recursive results are not kept.
    ''' </summary>
    Private Overloads Function GetNode(ByVal e) As Boolean
        For Each dm As TreeNode In e.Nodes
            If dm.Checked = True AndAlso dm.Nodes.Count = 0 AndAlso dm.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(dm)
            Else
                GetNode(dm)
            End If
        Next
        Exit Function
    End Function
    ''' <summary>
    ''' Sets the connection, owner, OrgnNO and company name for one account, exactly as
    ''' OnLoadTreeItem does, then runs OnTranBatch so the export reads that account's data.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = DirectCast(e.Tag, DataRow)
        m_AcctNO = xFormat(vAcct(0), iDataFormat.iString)
        sDBName = CStr(e.Parent.Tag)
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            Dim Sql As String
            Sql = "select u.name "
            Sql = Sql & " from sysusers u "
            Sql = Sql & " inner join sysobjects o on u.uid=o.uid"
            Sql = Sql & " where upper(o.name) = 'A0ORGN' "
            Sql = Sql & " and o.type ='U'"
            m_Owner = GetSQLValues(m_sConn, Sql)
        Else
            m_Owner = sDBName
        End If
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnTranBatch()
    End Function

    ''' <summary>
    ''' The passed years are ignored. The base is reset with (0, 0) and then given the minimum and
    ''' maximum FiscalYear from A2FiscalYear. An aggregate query returns one row even for an empty
    ''' table, so the warning shows only when no table comes back at all.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim strSQL As String
        Dim dtable As DataTable
        On Error GoTo ReportErr

        MyBase.OnLoadYear(0, 0)
        strSQL = "select MIN(FiscalYear),MAX(FiscalYear) from " & fn_TBName("A2FiscalYear")
        mFormInfo.MyP8Client.CommandText = strSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        dtable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtable) OrElse dtable.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Else
            iStartYear = xFormat(dtable.Rows(0)(0), iDataFormat.iInteger)
            iEndYear = xFormat(dtable.Rows(0)(1), iDataFormat.iInteger)
            MyBase.OnLoadYear(iStartYear, iEndYear)
        End If
        Exit Function
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function
    ''' <summary>
    ''' The argument is ignored: the list is cleared with Nothing and then always filled with
    ''' periods 1 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim iPeriodCount As Integer
        On Error GoTo ReportErr
        MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList
        For iPeriodCount = 1 To 12
            arr.Add(iPeriodCount)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
ReportErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function
    '生成周期信息文件
    Private Function OnTranPeriod() As Boolean

        Dim sExportTmpPath As String
        sExportTmpPath = ""
        OnTranPeriod = False


        ' The empty Then branch leaves the result False when the export fails.
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function
    ''导出项目类型文件
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String
        Dim sExportTmpPath As String
        sExportTmpPath = ""
        OnTranProjectType = False
        strSQL = ""


        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi) = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function
    ''导出项目文件
    Private Function OnTranProject() As Boolean
        Dim strSQL As String
        Dim sExportTmpPath As String
        sExportTmpPath = ""
        OnTranProject = False
        strSQL = ""


        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi) = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function
    '生成科目信息文件
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String
        Dim sExportTmpPath As String
        sExportTmpPath = ""
        OnTranAccount = False
        strSQL = "SELECT A.AcctNO"
        strSQL = strSQL & ",A.AcctName"
        strSQL = strSQL & ",LEFT(A.AcctNO, 1) AS Expr3"
        strSQL = strSQL & ",CASE WHEN A.Direction = '借' THEN 1 ELSE - 1 END AS fx, 0 AS Expr1"
        strSQL = strSQL & ",ISNULL(A2.AcctNO, '')"
        strSQL = strSQL & ",A.NOLevel"
        strSQL = strSQL & ", AA.IsLowest"
        strSQL = strSQL & " from " & fn_TBName("A2AcctAttr", , "AA") & " INNER JOIN "
        strSQL = strSQL & fn_TBName("A2Acct") & " A"
        strSQL = strSQL & " ON A.AcctID = AA.AcctID AND A.FiscalYearID = AA.FiscalYearID LEFT OUTER JOIN "
        strSQL = strSQL & fn_TBName("A2Acct") & " A2"
        ' The left join keeps top-level accounts; their missing parent becomes '' through ISNULL.
        strSQL = strSQL & " ON A2.AcctID = A.PID AND A2.FiscalYearID = AA.FiscalYearID INNER JOIN "
        strSQL = strSQL & fn_TBName("A2FiscalYear") & " FY"
        strSQL = strSQL & " ON AA.FiscalYearID = FY.FiscalYearID INNER JOIN "
        strSQL = strSQL & fn_TBName("A0Orgn") & " O"
        strSQL = strSQL & " ON AA.OrgnID = O.OrgnID "
        ' Single quotes in OrgnNO are doubled so the code stays inside the string literal.
        strSQL = strSQL & " where FY.FiscalYear=" & CurYear & "and O.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "'"
        strSQL = strSQL & " Order By 1"

        ' The section is enabled by iExportAccount in OnMyTranProc but written with the
        ' iExportAccount2 layout.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function
    '生成凭证余额文件
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String

        Dim sExportTmpPath As String
        Dim i, j As Integer
        sExportTmpPath = ""
        OnTranGLBal = False


        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                strSQL = "select c.ACCTNO"
                strSQL = strSQL & " ," & i

                ' For i = 3 this builds (a.BeginRDBln-a.BeginRCBln + a.RDMoney1 - a.RCMoney1 +
                ' a.RDMoney2 - a.RCMoney2). The direction factor, 1 for debit-side accounts and -1
                ' otherwise, turns a credit-side surplus positive.
                strSQL = strSQL & " ,(a.BeginRDBln-a.BeginRCBln"
                For j = 1 To i - 1
                    strSQL = strSQL & " + a.RDMoney" & j
                    strSQL = strSQL & " - a.RCMoney" & j
                Next
                strSQL = strSQL & " )*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"

                strSQL = strSQL & " ,(a.BeginDQuantity-a.BeginCQuantity"
                For j = 1 To i - 1
                    strSQL = strSQL & " + a.DQuantity" & j
                    strSQL = strSQL & " - a.CQuantity" & j
                Next
                strSQL = strSQL & " )*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"
                strSQL = strSQL & " ,a.RDMoney" & i
                strSQL = strSQL & " ,a.RCMoney" & i
                strSQL = strSQL & " ,a.DQuantity" & i
                strSQL = strSQL & " ,a.CQuantity" & i
                strSQL = strSQL & " from " & fn_TBName("A2OrgnAcctBln") & " a"
                strSQL = strSQL & " left join " & fn_TBName("A2FiscalYear") & " b on a.FiscalYearID =b.FiscalYearID"
                strSQL = strSQL & " left join " & fn_TBName("A2Acct") & " c on a.AcctID=c.AcctID"
                strSQL = strSQL & " left join " & fn_TBName("A0Orgn") & " d on a.OrgnID=d.OrgnID"
                strSQL = strSQL & " Where b.FiscalYear = " & CurYear
                strSQL = strSQL & " and d.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "'"
                strSQL = strSQL & " order by 1"
                ' The sixth argument is False only for the first period and True for every later
                ' one, which separates the first write of this file type from the following ones.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, i > BegPeriod) = False Then
                    ' A failing period ends the method with False; later periods are not exported.
                    Exit Function
                Else
                    If pAvi.xStoped = True Then Exit Function
                    pAvi.xAddStep()
                End If
            Next

        Else

            ' With BegPeriod = 4, months 1 to 3 are added to the begin balance. With BegPeriod = 1
            ' the loop form would add nothing, and the separate branch yields the same three
            ' columns.
            strSQL = ""
            If BegPeriod = 1 Then
                strSQL = "select c.ACCTNO"
                strSQL = strSQL & " ,(a.BeginRDBln-a.BeginRCBln)*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"
                strSQL = strSQL & " ,(a.BeginDQuantity-a.BeginCQuantity)*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"
                strSQL = strSQL & " from " & fn_TBName("A2OrgnAcctBln") & " a"
                strSQL = strSQL & " left join " & fn_TBName("A2FiscalYear") & " b on a.FiscalYearID =b.FiscalYearID"
                strSQL = strSQL & " left join " & fn_TBName("A2Acct") & " c on a.AcctID=c.AcctID"
                strSQL = strSQL & " left join " & fn_TBName("A0Orgn") & " d on a.OrgnID=d.OrgnID"
                strSQL = strSQL & " Where b.FiscalYear = " & CurYear
                strSQL = strSQL & " and d.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "'"
                strSQL = strSQL & " order by 1"
            Else
                strSQL = "select c.ACCTNO"
                strSQL = strSQL & " ,(a.BeginRDBln-a.BeginRCBln"
                For j = 1 To BegPeriod - 1
                    strSQL = strSQL & " + a.RDMoney" & j
                    strSQL = strSQL & " - a.RCMoney" & j
                Next
                strSQL = strSQL & " )*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"

                strSQL = strSQL & " ,(a.BeginDQuantity-a.BeginCQuantity"
                For j = 1 To BegPeriod - 1
                    strSQL = strSQL & " + a.DQuantity" & j
                    strSQL = strSQL & " - a.CQuantity" & j
                Next
                strSQL = strSQL & " )*(CASE WHEN c.Direction = '借' THEN 1 ELSE - 1 END)"

                strSQL = strSQL & " from " & fn_TBName("A2OrgnAcctBln") & " a"
                strSQL = strSQL & " left join " & fn_TBName("A2FiscalYear") & " b on a.FiscalYearID =b.FiscalYearID"
                strSQL = strSQL & " left join " & fn_TBName("A2Acct") & " c on a.AcctID=c.AcctID"
                strSQL = strSQL & " left join " & fn_TBName("A0Orgn") & " d on a.OrgnID=d.OrgnID"
                strSQL = strSQL & " Where b.FiscalYear = " & CurYear
                strSQL = strSQL & " and d.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "'"
                strSQL = strSQL & " order by 1"
            End If
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            Else
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
            End If
        End If


        ' Reached only when every export call succeeded and the user did not stop.
        OnTranGLBal = True
    End Function
    '生成凭证信息文件
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String

        Dim sExportTmpPath As String
        sExportTmpPath = ""
        OnTranGLVoucher = False


        ''凭证文件

        strSQL = "SELECT ''"

        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            ' Style 23 renders the date as yyyy-mm-dd text.
            strSQL = strSQL & ",CONVERT(varchar(10), V.VchDate, 23)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            strSQL = strSQL & ",to_date(V.VchDate,'YYYY-MM-DD')"

        End If

        strSQL = strSQL & ",MONTH(V.VchDate) AS VchMonth"
        strSQL = strSQL & ",VS.VchSortSName"


        strSQL = strSQL & ",V.VchNO"


        strSQL = strSQL & ",V.Attachments"

        strSQL = strSQL & ",A.AcctNO"
        strSQL = strSQL & ",VE.Summary"

        ' When IsSpecial is 1, the sides swap and are negated. An entry with RCMoney 100 and
        ' RDMoney 0 gives debit -100 and credit 0.
        strSQL = strSQL & ",CASE VE.IsSpecial WHEN 1 THEN - VE.RCMoney ELSE VE.RDMoney END AS VERDMoney"
        strSQL = strSQL & ",CASE VE.IsSpecial WHEN 1 THEN - VE.RDMoney ELSE VE.RCMoney END AS VERCMoney"

        strSQL = strSQL & ",VE.DQuantity"
        strSQL = strSQL & ",VE.CQuantity"
        strSQL = strSQL & ",V.Preparer "
        strSQL = strSQL & " from " & fn_TBName("A2VchEntry") & " VE INNER JOIN "
        strSQL = strSQL & fn_TBName("A2Vch") & " V"
        strSQL = strSQL & " ON V.VchID = VE.VchID INNER JOIN "
        strSQL = strSQL & fn_TBName("A2VchSort") & " VS"
        strSQL = strSQL & " ON VS.VchSortID = V.VchSortID INNER JOIN "
        strSQL = strSQL & fn_TBName("A0Orgn") & " O"
        strSQL = strSQL & " ON O.OrgnID = VE.OrgnID INNER JOIN "
        strSQL = strSQL & fn_TBName("A2Acct") & " A"
        strSQL = strSQL & " ON A.AcctID = VE.AcctID "
        strSQL = strSQL & " where O.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "' "
        strSQL = strSQL & " and YEAR(V.VchDate)='" & CurYear & "'"
        strSQL = strSQL & " and MONTH(V.VchDate) between '" & BegPeriod & "' and '" & EndPeriod & "' "
        strSQL = strSQL & " Order by 3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Refreshes the year, period range, export path and export info from the globals. It then
    ''' writes the definition file and runs the enabled finance sections in fixed order. On success
    ''' it calls OnExportOK and returns True; a runtime error is logged and False is returned.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ReportErr
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        ' Every section writes under sExportPath, so it must be set before the definition file is
        ' created.
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        ''导出主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is inclusive: periods 3 to 5 give 5 - 3 + 1 = 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()


        ' A failing section stops the sections after it, and False is returned.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            ''导出项目类型文件
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            ''导出项目文件
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        Return True
ReportErr:
        ' Unlike the loading methods, errors here go to a log file in the export path rather than
        ' to a message box.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
#Region "公用方法"
    ''' <summary>
    ''' True when the numeric value of the file type is in mclsExportFileType.mArrExportFileType,
    ''' which decides whether each section runs.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' With m_Owner "dbo", fn_TBName("A2Acct", , "AA") gives "dbo.A2Acct AA", and iYear 5 would add
    ''' "0005". When m_Owner is empty the result holds no table name, only the suffix and alias, so
    ''' the owner must be resolved before any query is built.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal iYear As Long = 0, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""
        If m_Owner <> "" Then
            fn_TBName = m_Owner & "." & sTableName
        End If
        If iYear <> 0 Then fn_TBName = fn_TBName & Format(iYear, "0000")
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Runs "select field from table" on m_sConn and returns True when Exec reports an empty
    ''' string. It returns False for empty arguments or on a runtime error.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo ReportErr
        Dim RS As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        If sField = "" Or sTables = "" Then Exit Function
        Dim strSQL As String
        strSQL = "select " & sField & " from " & fn_TBName(sTables)
        RS.ConnectionString = m_sConn
        RS.CommandText = strSQL
        fn_Check = RS.Exec() = ""
        Exit Function
ReportErr:
    End Function

    ''' <summary>
    ''' Returns the first value of the query as text, or "" when the value is empty or a runtime
    ''' error occurs; an owner lookup that finds nothing therefore leaves m_Owner empty.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo ReportErr
        Dim RS As New CommLib.P8Client(m_DataBaseType)

        GetSQLValues = ""
        RS.ConnectionString = sConn
        RS.CommandText = sSQL
        Dim sValue As String = xFormat(RS.GetValue.ToString, iDataFormat.iString)
        If sValue <> "" Then GetSQLValues = sValue
        Exit Function
ReportErr:
    End Function

#End Region
End Class
