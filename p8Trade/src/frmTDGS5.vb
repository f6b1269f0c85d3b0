''' <summary>
''' Shows a tree of databases that contain an A0Orgn table, each with its organisations that have
''' vouchers, and exports financial data for every checked organisation to files through
''' mExportClass. OnLoadTree builds the tree. Each database root is tagged with its name, and each
''' organisation child is tagged with its DataRow. OnTranProc walks the checked leaves with GetNode,
''' and for each one iniTranPar sets the shared fields (vAcct, m_AcctNO, sDBName, m_sConn, m_Owner,
''' sCompanyName) before calling the base batch. OnMyTranProc and the OnTran* steps read those
''' fields, use fn_TBName for owner-qualified table names, and report to pAvi, which must already be
''' built by OnTranProc.
''' </summary>
Public Class frmTDGS5
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one shared client, and
    ''' every loader resets its ConnectionString before querying, so the last call decides which
    ''' database later queries hit.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' Organisation row taken from a tree node tag. From the OnLoadAcct query, column 0 is OrgnNO,
    ''' column 1 is "OrgnNO|OrgnName" and column 2 is OrgnName.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Built in OnTranProc. Every export step adds one step to it and most also check xStoped, so
    ''' it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the shared values in the constructor and
    ''' copied again at the start of OnMyTranProc, so exports use the values current at export time.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Set only in OnLoadTree from mFormInfo.eDataBaseType. It picks the SQL dialect and the owner
    ''' lookup in OnLoadTreeItem, iniTranPar and the export queries, so those rely on OnLoadTree
    ''' having run.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 on each export run and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Last connection string built. Each loader overwrites it, and fn_Check reads it as it stands.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Name of the current database. OnLoadTree sets it before calling OnLoadAcct, which builds its
    ''' connection from it.
    ''' </summary>
    Dim sDBName As String

    ''' <summary>
    ''' Takes the year, periods and export info before InitializeComponent, so the fields hold
    ''' values even if no export has run.
    ''' </summary>
    Public Sub New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    ''' <summary>
    ''' Schema prefix used by fn_TBName. On SQL Server it is the owner of the A0ORGN user table.
    ''' Otherwise it is the database name.
    ''' </summary>
    Private m_Owner As String

    ''' <summary>
    ''' OrgnNO of the organisation being handled. Every export query filters on it.
    ''' </summary>
    Private m_AcctNO As String
    ''' <summary>
    ''' Calls the base once with Nothing, then fills mFormInfo and calls it again. The form uses the
    ''' multi-year-period collect type, offers SQL Server and Oracle with SQL Server as default, and
    ''' allows only the financial export info.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_MultiYearPeriod
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo errHandle
        Dim arrRes As New ArrayList
        Return arrRes
errHandle:
    End Function
    ''' <summary>
    ''' Leaves the return value at its default of False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean


        On Error GoTo errHandle
        Exit Function
errHandle:

    End Function
    ''' <summary>
    ''' Ignores the dbname list it is given and passes the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim listname As New ArrayList
        listname.Add(m_sFile)
        MyBase.OnTranTableProc(listname, v)

    End Sub
    ''' <summary>
    ''' Exits before any export if the base input check fails. The order matters: the progress
    ''' object must exist and be given to mFormInfo before GetNode starts the batches that use it.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim vProgress As p8Form.clsProStep

        If MyBase.OnCheckInput = False Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        vProgress = New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep and is set before any step is added.
        pAvi.xSetProgressStep(vProgress.OnGetSetp, 0)
        ' Starts one batch per checked organisation leaf, then OnTranBatchOK is called once after
        ' the whole tree is walked.
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Builds one root per database found by OnLoadDB and one child per organisation from
    ''' OnLoadAcct. Any error shows its message and stops the rest of the loop, so the tree may be
    ''' left partly built.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo errHandle

        Dim vAcctData As New DataTable
        Dim arrdb As ArrayList
        Dim vDB As New DataTable
        TVItems.Nodes.Clear()


        Dim sSQL As String
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim i As Integer
        Dim j As Integer

        arrdb = OnLoadDB()
        ' The first item of the list is a DataTable whose column 0 holds the database names.
        vDB = arrdb(0)
        For i = 0 To vDB.Rows.Count - 1
            Dim rootNode As TreeNode = TVItems.Nodes.Add(vDB.Rows(i)(0))
            rootNode.Tag = vDB.Rows(i)(0)
            sDBName = vDB.Rows(i)(0)
            ' bolConWithServer picks the server-name form of the connection string. Otherwise the
            ' IP, instance and port fields are used. The same choice is repeated in each loader.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Finds who owns the table: sysusers is joined to sysobjects for a user table named
            ' A0ORGN in any letter case.
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL = "select u.name "
                sSQL = sSQL + " from sysusers u "

                sSQL = sSQL + " inner join sysobjects o on u.uid=o.uid"

                sSQL = sSQL + " where upper(o.name) = 'A0ORGN' "
                sSQL = sSQL + " and o.type ='U'"
                ' GetSQLValues returns "" on no row or any error. fn_TBName then writes the
                ' table without an owner.
                m_Owner = GetSQLValues(m_sConn, sSQL)
            Else
                ' For Oracle the database name itself is used as the schema owner.
                m_Owner = sDBName
            End If

            ' OnLoadAcct connects using the sDBName set just above, so these steps must stay in
            ' this order.
            vAcctData = OnLoadAcct()

            ' A database with no organisations keeps its root node, but it has no children and is
            ' not expanded.
            If IsNothing(vAcctData) OrElse vAcctData.Rows.Count = 0 Then
                Continue For
            End If
            vAcctData.TableName = "AcctData"
            For j = 0 To vAcctData.Rows.Count - 1
                ' The node text is the "OrgnNO|OrgnName" column. The DataRow tag is how later code
                ' tells organisation nodes apart from root nodes, which carry a String tag.
                Dim pNode As TreeNode = rootNode.Nodes.Add(vAcctData.Rows(j)(1))
                pNode.Tag = vAcctData.Rows(j)
            Next
            rootNode.Expand()
        Next
        ' Runs after every database is added, then selects the first organisation.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Acts only on organisation nodes, and a root node does nothing. It rebuilds the connection
    ''' and owner for the parent database, sets the company name, and reloads the year and period
    ''' lists.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo errHandle
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            m_AcctNO = CommLib.clsComm.xFormat(vAcct(0))
            sDBName = e.Parent.Tag
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                Dim sSQL As String
                sSQL = "select u.name "
                sSQL = sSQL + " from sysusers u "

                sSQL = sSQL + " inner join sysobjects o on u.uid=o.uid"

                sSQL = sSQL + " where upper(o.name) = 'A0ORGN' "
                sSQL = sSQL + " and o.type ='U'"
                m_Owner = GetSQLValues(m_sConn, sSQL)
            Else
                m_Owner = sDBName
            End If
            ' A node text such as "001|Head Office" gives "Head Office". Text without a bar is
            ' used whole after trimming.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Connects to the "master" database and asks xSQL_FindDB for databases holding an A0Orgn
    ''' table. Because the empty list is assigned to the return value first, an error returns that
    ''' empty list after showing its message.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo errHandle
        Dim arr As New ArrayList
        OnLoadDB = arr

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), "master", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        arr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "A0Orgn", 0)
        ' An empty result shows a message but is still returned, so OnLoadTree adds no roots.
        If arr(0).Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")

        End If
        Return arr
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")


    End Function

    ''' <summary>
    ''' Loads the organisations of sDBName that have at least one voucher in A2Vch, ordered by
    ''' OrgnNO. On error it returns the empty table assigned first.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo errHandle
        Dim arr As New ArrayList
        Dim sSQL As String
        Dim dt As New DataTable
        Dim arrParam As New ArrayList

        OnLoadAcct = dt
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        sSQL = "Select a.OrgnNO "
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            ' Builds the display column in each dialect: OrgnNO 001 with name X gives "001|X".
            sSQL += " ,a.OrgnNO + '|' + a.OrgnName"
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL += " ,a.OrgnNO || '|' ||  a.OrgnName"
        End If
        sSQL += " ,OrgnName "
        sSQL = sSQL + " from " & fn_TBName("A0Orgn", , "a")
        ' Keeps only organisations whose OrgnID appears in A2Vch.
        sSQL = sSQL + " where a.OrgnID in (select distinct OrgnID from " & fn_TBName("A2Vch") & ") "
        sSQL = sSQL + " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable

        ' Shows a message but still returns the table. OnLoadTree then skips that database.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then CommLib.ModPub.MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")

        Return dt
errHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function


    ''' <summary>
    ''' Walks the tree depth-first. A checked node that has no children and carries a DataRow tag is
    ''' exported. Any other node is searched through its children, so checking a database root does
    ''' not by itself export its organisations.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim ee As TreeNode
        For Each ee In e.Nodes
            If ee.Checked AndAlso ee.Nodes.Count = 0 AndAlso ee.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(ee)
            Else
                GetNode(ee)
            End If
        Next
    End Function
    ''' <summary>
    ''' Repeats the connection and owner setup of OnLoadTreeItem for this node without reloading the
    ''' year and period lists. The export steps read the fields set here, so they must be set before
    ''' OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Dim sSQL As String
        vAcct = e.Tag
        m_AcctNO = CommLib.clsComm.xFormat(vAcct(0))
        sDBName = e.Parent.Tag
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, (mFormInfo.eDataBaseType), sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select u.name "
            sSQL = sSQL + " from sysusers u "
            sSQL = sSQL + " inner join sysobjects o on u.uid=o.uid"
            sSQL = sSQL + " where upper(o.name) = 'A0ORGN' "
            sSQL = sSQL + " and o.type ='U'"
            m_Owner = GetSQLValues(m_sConn, sSQL)
        Else
            m_Owner = sDBName
        End If
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Ignores its arguments. It clears the base list with (0,0), then offers a span of years: for
    ''' current year Y, the span runs from Y-20 to Y+5.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo errHandle
        Dim arrYear As ArrayList
        Dim iYearA As Integer
        Dim iYearB As Integer

        MyBase.OnLoadYear(0, 0)
        iYearA = Year(Today()) - 20
        iYearB = Year(Today()) + 5

        MyBase.OnLoadYear(iYearA, iYearB)

        Exit Function

errHandle:

        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Clears the base period list, then offers months 1 to 12 whatever is passed in.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo errHandle
        Dim i As Integer
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList

        For i = 1 To 12
            arr.Add(i)
        Next

        MyBase.OnLoadPeriod(arr)

        Exit Function

errHandle:

        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. It returns False if the export fails or the user has
    ''' stopped the progress. Otherwise it adds one progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        sSQL = ""
        bSucc = False

        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bSucc = True


        OnTranPeriod = bSucc

    End Function

    ''' <summary>
    ''' Passes an empty query string to the project type export. The same pattern of a failure or
    ''' stop returning False applies to the project and later steps.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        sSQL = ""
        bSucc = False

        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bSucc = True

        OnTranProjectType = bSucc

    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        sSQL = ""
        bSucc = False


        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bSucc = True

        OnTranProject = bSucc

    End Function


    ''' <summary>
    ''' Exports the accounts of the current organisation for CurYear. The direction sign is 1 for
    ''' the '借' value and -1 otherwise. The parent account number comes from a left join, so it is
    ''' '' for top-level accounts. Parents are matched within the same fiscal year.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        sSQL = ""
        bSucc = False
        sSQL = "SELECT A.AcctNO"
        sSQL = sSQL + ",A.AcctName"
        sSQL = sSQL + ",LEFT(A.AcctNO, 1) AS Expr3"
        sSQL = sSQL + ",CASE WHEN A.Direction = '借' THEN 1 ELSE - 1 END AS fx, 0 AS Expr1"
        sSQL = sSQL + ",ISNULL(A2.AcctNO, '')"
        sSQL = sSQL + ",A.NOLevel"
        sSQL = sSQL + ", AA.IsLowest"
        sSQL = sSQL & " from " & fn_TBName("A2AcctAttr", , "AA") & " INNER JOIN "
        sSQL = sSQL + fn_TBName("A2Acct", , "A")
        sSQL = sSQL + " ON A.AcctID = AA.AcctID AND A.FiscalYearID = AA.FiscalYearID LEFT OUTER JOIN "
        sSQL = sSQL + fn_TBName("A2Acct", , "A2")
        sSQL = sSQL + " ON A2.AcctID = A.PID AND A2.FiscalYearID = AA.FiscalYearID INNER JOIN "

        sSQL = sSQL + fn_TBName("A2FiscalYear", , "FY")
        sSQL = sSQL + " ON AA.FiscalYearID = FY.FiscalYearID INNER JOIN "
        sSQL = sSQL + fn_TBName("A0Orgn", , "O")
        sSQL = sSQL + " ON AA.OrgnID = O.OrgnID "
        ' Single quotes in the organisation number are doubled so it stays inside the SQL string
        ' literal. The other queries do the same.
        sSQL = sSQL + " where FY.FiscalYear=" & CurYear & "and O.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "'"
        sSQL = sSQL + " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bSucc = True


        OnTranAccount = bSucc

    End Function
    ''' <summary>
    ''' OnIsZZGLBal chooses between two modes. In the first, each account in each period from
    ''' BegPeriod to EndPeriod gets signed opening values and debit and credit columns. In the
    ''' second, only opening values are exported.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        sSQL = ""
        bSucc = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "SELECT A.ZWKMYE_KMBH"
            sSQL = sSQL + " ,A.ZWKMYE_KJQJ"
            ' Each balance is multiplied by the account's direction sign. MAX picks one value per
            ' account and period group after the join with A2Acct.
            sSQL = sSQL + " ,MAX(A.ZWKMYE_NCYE*(CASE WHEN B.Direction = '借' THEN 1 ELSE - 1 END))"
            sSQL = sSQL + " ,MAX(A.ZWKMYE_SLNCYE*(CASE WHEN B.Direction = '借' THEN 1 ELSE - 1 END)) "
            sSQL = sSQL + " ,MAX(ZWKMYE_JFFS)"
            sSQL = sSQL + " ,MAX(ZWKMYE_DFFS)"
            sSQL = sSQL + " ,MAX(ZWKMYE_SLJFFS)"
            sSQL = sSQL + " ,MAX(ZWKMYE_SLDFFS)"
            sSQL = sSQL + " from " & fn_TBName("A2SYJTKMYE", , "A") & "," & fn_TBName("A2Acct", , "B")
            sSQL = sSQL + " where A.ZWKMYE_KJND=" & CurYear & " and A.ZWKMYE_DWBH='" & Replace(m_AcctNO, "'", "''") & "'"
            sSQL = sSQL + " and A.ZWKMYE_KMBH=B.AcctNo "
            ' Periods are stored as two-digit text, so BegPeriod 3 and EndPeriod 5 give between
            ' '03' and '05'.
            sSQL = sSQL + " and A.ZWKMYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
            sSQL = sSQL + " group by A.ZWKMYE_KMBH,A.ZWKMYE_KJQJ"
            sSQL = sSQL + " order by 2,1"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, True) Then Exit Function
            pAvi.xAddStep()
        Else
            ' When the export starts at period 1, the opening columns of period '01' are used.
            If BegPeriod = 1 Then
                sSQL = "SELECT A.ZWKMYE_KMBH, MAX(A.ZWKMYE_NCYE*(CASE WHEN B.Direction = '借' THEN 1 ELSE - 1 END)), MAX(A.ZWKMYE_SLNCYE*(CASE WHEN B.Direction = '借' THEN 1 ELSE - 1 END)) "
                sSQL = sSQL + " from " & fn_TBName("A2SYJTKMYE", , "A") & "," & fn_TBName("A2Acct", , "B")
                sSQL = sSQL + " where A.ZWKMYE_KJND=" & CurYear & " and A.ZWKMYE_DWBH='" & Replace(m_AcctNO, "'", "''") & "'"
                sSQL = sSQL + " and A.ZWKMYE_KMBH=B.AcctNo "
                sSQL = sSQL + " and A.ZWKMYE_KJQJ='" & Format(BegPeriod, "00") & "'"
                sSQL = sSQL + " group by A.ZWKMYE_KMBH"

            ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = "SELECT ZWKMYE_KMBH, ZWKMYE_DQYE, ZWKMYE_SLDQYE"
                sSQL = sSQL + " from " & fn_TBName("A2SYJTKMYE")
                sSQL = sSQL + "  where ZWKMYE_KJND=" & CurYear & " and ZWKMYE_DWBH='" & Replace(m_AcctNO, "'", "''") & "'"
                sSQL = sSQL + " and ZWKMYE_KJQJ='" & Format(BegPeriod - 1, "00") & "'"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        bSucc = True
        OnTranGLBal = bSucc

    End Function
    ''' <summary>
    ''' Exports one row per voucher entry of the current organisation, with an empty first column,
    ''' the date as yyyy-mm-dd text on SQL Server, and rows ordered by month, voucher sort name and
    ''' voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String
        Dim bSucc As Boolean = False
        bSucc = False
        sSQL = ""

        sSQL = "SELECT ''"

        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = sSQL + ",CONVERT(varchar(10), V.VchDate, 23)"
        ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL + ",to_date(V.VchDate,'YYYY-MM-DD')"
        End If
        sSQL = sSQL + ",MONTH(V.VchDate) AS VchMonth"
        sSQL = sSQL + ",VS.VchSortSName"
        sSQL = sSQL + ",V.VchNO"
        sSQL = sSQL + ",V.Attachments"
        sSQL = sSQL + ",A.AcctNO"
        sSQL = sSQL + ",VE.Summary"
        ' For IsSpecial 1 the amounts swap sides and are negated. An entry with RDMoney 0 and
        ' RCMoney 100 gives debit -100 and credit 0.
        sSQL = sSQL + ",CASE VE.IsSpecial WHEN 1 THEN - VE.RCMoney ELSE VE.RDMoney END AS VERDMoney"
        sSQL = sSQL + ",CASE VE.IsSpecial WHEN 1 THEN - VE.RDMoney ELSE VE.RCMoney END AS VERCMoney"
        sSQL = sSQL + ",VE.DQuantity"
        sSQL = sSQL + ",VE.CQuantity"
        sSQL = sSQL + ",V.Preparer "
        sSQL = sSQL + " from " & fn_TBName("A2VchEntry", , "VE") & " INNER JOIN "
        sSQL = sSQL + fn_TBName("A2Vch", , "V")
        sSQL = sSQL + " ON V.VchID = VE.VchID INNER JOIN "
        sSQL = sSQL + fn_TBName("A2VchSort", , "VS")
        sSQL = sSQL + " ON VS.VchSortID = V.VchSortID INNER JOIN "
        sSQL = sSQL + fn_TBName("A0Orgn", , "O")
        sSQL = sSQL + " ON O.OrgnID = VE.OrgnID INNER JOIN "
        sSQL = sSQL + fn_TBName("A2Acct", , "A")
        sSQL = sSQL + " ON A.AcctID = VE.AcctID "
        sSQL = sSQL + " where O.OrgnNO='" & Replace(m_AcctNO, "'", "''") & "' "
        sSQL = sSQL + " and YEAR(V.VchDate)='" & CurYear & "'"
        ' Months are compared against BegPeriod and EndPeriod: 1 and 3 take January to March.
        sSQL = sSQL + " and MONTH(V.VchDate) between '" & BegPeriod & "' and '" & EndPeriod & "' "
        sSQL = sSQL + " Order by 3,4,5"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bSucc = True


        OnTranGLVoucher = bSucc
    End Function

    ''' <summary>
    ''' Reloads year, periods, path and export info, writes the define file, then runs the selected
    ''' steps in a fixed order. OnExportOK and a True result come only after every selected step
    ''' succeeds. An error is logged under sExportPath and the method returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo errHandle
        Dim bSucc As Boolean = False
        Dim pErrInfo As String
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        iMaxProjectCount = 0
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' Each export runs only if its file type was selected. A failing step returns False and
        ' stops the steps after it.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            ' Selection is checked against iExportAccount, while OnTranAccount writes the
            ' iExportAccount2 file type.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then

                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()

        OnMyTranProc = True
        Exit Function
errHandle:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)


    End Function

    ''' <summary>
    ''' Compares the numeric value of the enum against the selected file type list.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = (mclsExportFileType.mArrExportFileType.Contains(Val(i)))

    End Function


    ''' <summary>
    ''' Builds "owner.table[year] [alias]". For example, owner dbo, table A2Acct, year 2023 and
    ''' alias A gives "dbo.A2Acct2023 A". With m_Owner empty the table is written without an owner.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal iYear As Long = 0, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)


        Dim sReturn As String = sTableName
        If m_Owner <> "" Then sReturn = m_Owner & "." & sTableName

        If iYear <> 0 Then sReturn = sReturn & Format(iYear, "0000")

        If sAliasName <> "" Then sReturn = sReturn & " " & sAliasName


        Return sReturn

    End Function
    ''' <summary>
    ''' Runs "select field from table" on a new client using m_sConn. It is True only when Exec
    ''' returns "". Empty arguments or an error give False.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo errHandle
        Dim sSQL As String
        Dim bSucc As Boolean = False
        Dim pClient As New CommLib.P8Client(m_DataBaseType)


        If sField = "" Or sTables = "" Then Exit Function
        sSQL = "select " & sField
        sSQL = sSQL + " from " & fn_TBName(sTables)


        pClient.ConnectionString = m_sConn
        pClient.CommandText = sSQL

        fn_Check = (pClient.Exec = "")

        Exit Function
errHandle:


    End Function

    ''' <summary>
    ''' Uses its own client built for m_DataBaseType instead of MyP8Client, so the shared client's
    ''' command text is left untouched. It returns the first value of the query as formatted text.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo errHandle
        Dim pClient As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""

        pClient.ConnectionString = sConn
        pClient.CommandText = sSQL


        Dim strResult As String = CommLib.clsComm.xFormat(pClient.GetValue().ToString(), CommLib.clsComm.iDataFormat.iString)
        If strResult <> "" Then Return strResult

        Return GetSQLValues
errHandle:

        Return GetSQLValues

    End Function


End Class
