' Reads accounting data from SQL Server databases and writes it out through the shared export
' classes. Loading the tree scans the server's master catalogue for databases that hold an
' ITEMINFO table. Each such database becomes a node tagged with a DataRow, and selecting a node
' builds m_sConn and fills the year and period lists from its account table. On transfer, each
' checked leaf node is handed to iniTranPar, which repoints m_sConn and the shared client before
' OnTranBatch. OnMyTranProc writes the define file, then the enabled period, project, account,
' balance and voucher files in that order, and stops at the first failure or cancel.
Option Strict Off
Option Explicit On

Imports p8Form
Imports CommLib
Imports SysProg
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class frmHYSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Form settings handed to the base in OnP8Start; its MyP8Client is the one query client every
    ''' method here repoints by setting ConnectionString before querying.
    ''' </summary>
    Private mFormInfo As New clsForm

    Dim m_vBegDate() As Date

    Dim m_sConn As String = "" '账套数据库连接字符串，原版可以指定帐套数据库所使用的连接，所以需要多连接的支持

    Dim mDBName As String = ""
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim pAvi As clsProgress

    Dim m_dbArr() As ArrayList = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList '待导出的信息
    Dim iMaxProjectCount As Integer  '最大项目个数
    ''' <summary>
    ''' Class-level counter; the per-period loop in OnTranGLBal uses this field rather than a local
    ''' variable.
    ''' </summary>
    Dim i As Integer
    Dim sBegPeriod As String

    ''' <summary>
    ''' Calls the base once with Nothing before filling mFormInfo, then again with the configured
    ''' object: database collection, SQL Server only, financial export only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        ' m_DataBaseType mirrors the chosen type so the rows built in OnLoadAcctMore can record it
        ' in their DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so this form supplies no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim rtnList As New ArrayList

        Return rtnList
    End Function

    ''' <summary>
    ''' Does no work and returns False, the function's default value.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Ope_err

        Exit Function
Ope_err:
    End Function



    ''' <summary>
    ''' Builds the table of account sets for the tree with two queries on the master database. The
    ''' first lists user databases, and the second asks each of them for a user table named
    ''' ITEMINFO, so only databases holding that table come back. Returns Nothing when either query
    ''' yields no rows or an error occurs.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo Ope_err

        Dim tmpDt As DataTable = Nothing '账套选出库
        Dim tmpDt1 As DataTable = Nothing
        Dim vOPAcct As DataTable = Nothing '作过期初的账套
        Dim tmpDtInner As DataTable = tmpDt
        Dim ResultDt As DataTable

        Dim conn As String
        ' bolConWithServer picks between a server named in the combo box and an IP, instance and
        ' port triple; OnLoadTreeItem and iniTranPar repeat the same choice.
        If bolConWithServer Then
            conn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, _
                                                "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            conn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, _
                                                Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        Dim sql As String
        sql = " Select name "
        sql += " from sysdatabases "
        ' System and sample databases are excluded by upper-cased name, so differences in letter
        ' case do not matter.
        sql += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sql += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = conn
        mFormInfo.MyP8Client.CommandText = sql
        tmpDt1 = mFormInfo.MyP8Client.GetDataTable


        sql = ""

        If IsNothing(tmpDt1) OrElse tmpDt1.Rows.Count = 0 Then
            ModPub.MsgBox("无惠友帐套!")
            ' tmpDtInner is still Nothing here, so the caller gets no table, and OnLoadTree
            ' leaves the tree empty.
            Return tmpDtInner
        End If

        For i As Integer = 0 To tmpDt1.Rows.Count - 1
            ' Each database adds one SELECT to a single UNION ALL batch, so the whole scan is one
            ' round trip, and a database without ITEMINFO contributes no row.
            If sql <> "" Then sql += vbCrLf + " union all "
            ' Quotes in the name are doubled for the string literal, and ']' is doubled inside the
            ' bracketed identifier below, so a name a]b becomes [a]]b].
            sql += " select '" & Replace(clsComm.xFormat(tmpDt1.Rows(i)(0)), "'", "''") & "' n1"
            sql += ",'" & Replace(clsComm.xFormat(tmpDt1.Rows(i)(0)), "'", "''") & "' n2"
            sql += ",'" & Replace(clsComm.xFormat(tmpDt1.Rows(i)(0)), "'", "''") & "' n3"
            sql += " from [" & Replace(clsComm.xFormat(tmpDt1.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            sql += " where upper(name) ='ITEMINFO' and type ='U'"
        Next

        ' ORDER BY after the last branch sorts the combined result by its first column, the
        ' database name.
        If sql <> "" Then sql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = conn
        mFormInfo.MyP8Client.CommandText = sql
        tmpDt = mFormInfo.MyP8Client.GetDataTable

        ResultDt = New DataTable
        ResultDt.TableName = "AcctData"
        ResultDt.Columns.Add("ZtBh")
        ResultDt.Columns.Add("ZtName")
        ResultDt.Columns.Add("Database")
        ResultDt.Columns.Add("ServerName")
        ResultDt.Columns.Add("DBType")
        ResultDt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ResultDt.Columns.Add("DispName")


        If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
            ModPub.MsgBox("无惠友帐套!")
            Return tmpDtInner
        End If



        ' ZtBh and DispName come from the row index, not from a count of added rows, so a skipped
        ' blank name leaves a gap. For example, the third row gives ZtBh 003 and DispName
        ' 003|name, which iniTranPar later splits at the bar.
        For i As Integer = 0 To tmpDt.Rows.Count - 1
            If clsComm.xFormat(tmpDt.Rows(i)(0)) <> "" Then
                Dim row As DataRow
                row = ResultDt.NewRow
                row("ZtBh") = Format(i + 1, "000")
                row("ZtName") = clsComm.xFormat(tmpDt.Rows(i)(0))
                row("Database") = clsComm.xFormat(tmpDt.Rows(i)(0))
                row("ServerName") = cobServer.Text
                row("DBType") = m_DataBaseType
                row("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(tmpDt.Rows(i)(0))
                ResultDt.Rows.Add(row)
            End If
        Next

        Return ResultDt

Ope_err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return tmpDtInner
    End Function

    ''' <summary>
    ''' Fills the year range from the distinct kjnf values in the account table of the current
    ''' account set. Rows are sorted ascending, so row 0, the earliest year, goes to the first
    ''' argument and the last row, the latest year, to the second. With no rows, both stay 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim tmpYear, tmpEndYear As Integer

        ' The base is called with zeros first and again at the end with the years found.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Ope_err

        Dim sql As String
        sql = "SELECT distinct kjnf"
        sql += " FROM account"

        sql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim tmpDt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            tmpEndYear = CInt(tmpDt.Rows(0)(0))
            tmpYear = CInt(tmpDt.Rows(tmpDt.Rows.Count - 1)(0))
        End If


        MyBase.OnLoadYear(tmpEndYear, tmpYear)
        Exit Function

Ope_err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the distinct kjyf months in the account table for mFormInfo.iBegYear and hands them to
    ''' the base. When none exist, it warns and returns without the second base call, so the list
    ''' stays as the first call with Nothing left it.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Ope_err

        MyBase.OnLoadPeriod(Nothing)

        Dim sql As String
        Dim tmpDt As DataTable = Nothing
        Dim tmpDt1 As DataTable = Nothing
        Dim ListPD As New ArrayList

        CurYear = mFormInfo.iBegYear
        sql = "SELECT distinct kjyf"
        sql += " FROM account"
        sql += " where kjnf = " & CurYear

        sql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tmpDt = mFormInfo.MyP8Client.GetDataTable


        If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        Else
            For i As Integer = 0 To tmpDt.Rows.Count - 1
                ListPD.Add(tmpDt.Rows(i)(0))
            Next

        End If

        MyBase.OnLoadPeriod(ListPD)
        Exit Function

Ope_err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Rebuilds the tree from OnLoadAcctMore as one top-level node per account set, labelled with
    ''' DispName (column 5) and tagged with its DataRow, the tag type that OnLoadTreeItem and
    ''' GetNode test for.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Ope_err

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        Dim acts As DataTable = Nothing
        Dim acts1 As DataTable = Nothing


        acts = OnLoadAcctMore()
        If IsNothing(acts) Then Exit Sub

        Dim tmpnd As TreeNode
        For i As Integer = 0 To acts.Rows.Count - 1
            tmpnd = Me.TVItems.Nodes.Add(acts.Rows(i)(5))
            tmpnd.Tag = acts.Rows(i)
        Next
        Me.TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub

Ope_err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' When a node tagged with a DataRow is selected, points m_sConn at that row's database (column
    ''' 2) and reloads years and then periods; periods are queried for the year held in mFormInfo
    ''' after the year load.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)

            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, _
                                                     "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, _
                                            Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively; e is a TreeView on the first call and a TreeNode below, which
    ''' works only through late binding under Option Strict Off. Each checked leaf tagged with a
    ''' DataRow starts one batch through iniTranPar, and other nodes are searched further. The
    ''' result is True only for such a leaf directly under e, because the results of recursive calls
    ''' are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function


    ''' <summary>
    ''' Prepares one batch from a node. It takes the database from column 2 and the company name
    ''' from the label text after the bar, or the whole label when there is none. It then sets
    ''' m_sConn on the shared client before OnTranBatch, so later export queries run against this
    ''' database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, _
                                                 "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, _
                                        Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function

    ''' <summary>
    '''  设计实现数据类型的转移,得到符合标准数据的源数据文件
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        ' When the input check fails, the method stops before any progress object is created.
        If OnCheckInput = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim oStep As New clsProStep(Me)


        ' The step count is set from clsProStep before the tree is walked, and OnTranBatchOK runs
        ' once after every checked account set has been batched.
        pAvi.xSetProgressStep(oStep.OnGetSetp)
        GetNode(TVItems)

        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the user's list of export file types holds the numeric value of the given enum
    ''' member.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the base's year, period range, path and export list into the fields the step methods
    ''' read, then writes the define file and runs each enabled step in a fixed order. A step
    ''' returning False, from a failed export or a cancel, ends the run with False and skips
    ''' OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        'Step1
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is the inclusive span of the range; for example, periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                              CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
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


    Private Function OnTranPeriod() As Boolean
        Dim i As Integer, sSql As String = ""
        OnTranPeriod = False


        ' Exports twelve monthly periods for CurYear, whatever range was chosen.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' iMaxProjectCount is reset here and later passed to the account, balance and voucher
        ' exports; when this step is disabled it keeps its earlier value.
        iMaxProjectCount = 0

        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function


        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        ' Account columns are code, name, zl, a balance sign of 1 when jhd is 1 and -1 otherwise,
        ' and a constant 0, sorted by code.
        sSql = "SELECT itembm"
        sSql += ",itemmc"
        sSql += ",zl"
        sSql += ",case when jhd=1 then 1 else -1 end "
        sSql += ",0 "
        sSql += " FROM iteminfo"

        sSql += " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function



        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function


    ''' <summary>
    ''' Writes balances from accountcount for CurYear. The opening balance of a period is ncye plus
    ''' the debits minus the credits of every earlier month, multiplied by the account's sign from
    ''' iteminfo.jhd.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim sFlag As String
        Dim j As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Per-period mode issues one query per period. For example, period 3 builds sFlag ' +
            ' b.jf1 - b.df1 + b.jf2 - b.df2' and selects jf3 and df3 as that month's movement. The
            ' flag argument is False only for BegPeriod and True for each later period.
            For i = BegPeriod To EndPeriod
                sFlag = ""
                For j = 1 To i - 1
                    sFlag = sFlag & " + b.jf" & j & " - b.df" & j
                Next
                sSql = "SELECT b.itembm,"
                sSql = sSql & i
                sSql = sSql + ",(b.ncye" + sFlag + ")*(case when a.jhd=1 then 1 else -1 end )"
                sSql = sSql + ",0"
                sSql = sSql + ",b.jf" & i
                sSql = sSql + ",b.df" & i
                sSql = sSql + ",0,0"
                sSql = sSql + " from iteminfo a,accountcount b"
                sSql = sSql + " Where a.itembm=b.itembm "
                sSql = sSql + " and b.kjnf=" & CurYear
                sSql = sSql + " order by 1,2"

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                    mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") = False Then Exit Function

                If pAvi.xStoped() = True Then Exit Function
            Next

        Else
            ' Otherwise a single query gives only the opening balance at BegPeriod; with BegPeriod
            ' 1 the loop adds nothing and the value is ncye alone.
            sFlag = ""
            For j = 1 To BegPeriod - 1
                sFlag = sFlag & " + b.jf" & j & " - b.df" & j
            Next
            sSql = "SELECT b.itembm"
            sSql = sSql + ",(b.ncye" + sFlag + ")*(case when a.jhd=1 then 1 else -1 end )"
            sSql = sSql + ",0"
            sSql = sSql + " from iteminfo a,accountcount b"
            sSql = sSql + " Where a.itembm=b.itembm "
            sSql = sSql + " and b.kjnf=" & CurYear
            sSql = sSql + " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                 mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

            If pAvi.xStoped() = True Then Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function


    ''' <summary>
    ''' Exports the voucher lines of CurYear whose month lies between BegPeriod and EndPeriod
    ''' inclusive. CONVERT style 23 formats the date as yyyy-mm-dd, the first column is NULL, and
    ''' two constant zeros come before zd.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False


        sSql = "SELECT NULL"
        sSql += ",CONVERT(VARCHAR(10),rq,23) "
        sSql += ",kjyf"
        sSql += ",pzfl"
        sSql += ",pzbh"
        sSql += ",fjs"
        sSql += ",itembm"
        sSql += ",pzzy"
        sSql += ",jfje"
        sSql += ",dfje"
        sSql += ",0"
        sSql += ",0"
        sSql += ",zd"
        sSql += " FROM account"

        sSql = sSql + " Where kjnf= " & CurYear
        sSql = sSql & " and kjyf Between " & BegPeriod & " and " & EndPeriod
        ' Sorting by month, then pzfl, then pzbh puts rows that share all three values next to
        ' each other.
        sSql = sSql & " Order by 3, 4,5"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                        mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

End Class
