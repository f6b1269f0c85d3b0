' Exports general-ledger data from Oracle accounting schemas into export files, one schema per
' checked tree node. OnLoadTree lists the schemas and OnLoadTreeItem reconnects to the chosen one
' to fill its year and period lists. OnTranProc then loops over the checked nodes, pointing the
' shared client at each node's schema before running a batch. OnMyTranProc writes the define file
' and then runs the selected export steps in a fixed order. The project-type step fills vProj and
' iMaxProjectCount, which the account and balance queries read later. fn_TBName qualifies every
' table with sDBName, so sDBName must be set before any query runs.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Public Class frmTDOra
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the settings handed to the base form and the MyP8Client that every query here uses;
    ''' its connection string is overwritten whenever a schema is selected or exported.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from the selected node's Tag; column 3 is ZT_YHM, the schema user, in both tables
    ''' built by OnLoadAcct and OnLoadAcctMore.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim m_DataBaseType As eDataBaseType
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project categories found by OnTranProjectType, and the number of extra category
    ''' columns the account and balance queries add; only that step assigns it, and it is 0 when no
    ''' categories exist.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vPeriodTab As DataTable
    ''' <summary>
    ''' Category rows from XT_XMZD; column 0 (code) is used as the category ID in later subqueries.
    ''' </summary>
    Dim vProj As DataTable
    Dim m_sConn As String
    ''' <summary>
    ''' Schema name that fn_TBName puts in front of every table name.
    ''' </summary>
    Dim sDBName As String
    ''' <summary>
    ''' Copies the year, period range and export choices from the shared values before the controls
    ''' are built; OnMyTranProc reads them again at export time.
    ''' </summary>
    Public Sub New()
        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.iExportInfo = mArrExportInfo
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Calls the base once with Nothing, then fills mFormInfo so that only Oracle and the financial
    ''' export are offered, and passes it to the base again.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list; the error path returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err_

        Dim ga As New ArrayList

        Return ga

err_:
    End Function
    ''' <summary>
    ''' No path assigns the result, so this always returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_

        Exit Function
err_:
    End Function
    ''' <summary>
    ''' Ignores the incoming dbname list and passes the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim a As New ArrayList
        a.Add(m_sFile)
        MyBase.OnTranTableProc(a, v)
    End Sub

    ''' <summary>
    ''' Stops before any export when input checks fail. The result is never assigned, so the
    ''' function returns False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then Exit Function

        Dim pStep As p8Form.clsProStep
        Dim i As Integer

        ' One progress object serves the whole run; every export step checks its xStoped flag and
        ' calls xAddStep on success.
        Me.pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        '启动进度
        pStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        ' Each checked node is exported in turn with its own schema. The connection string is
        ' rebuilt from the node's schema user (ZT_YHM) before the batch runs.
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                ' The Tag holds the DataRow that OnLoadTree attached to this node.
                Me.vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                sDBName = CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString)

                ' bolConWithServer decides whether the server name from cobServer is used or the
                ' IP, instance and port fields are used.
                If Me.bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If

                mFormInfo.MyP8Client.ConnectionString = m_sConn

                ' Node text is "DWDM|DWMC" when it comes from OnLoadAcct, so "001|Head Office"
                ' gives company "Head Office"; text without a bar, as from OnLoadAcctMore, is used
                ' whole after trimming.
                If InStr(Me.TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(Me.TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(Me.TVItems.Nodes(i).Text)
                End If
                Me.OnTranBatch()
            End If
        Next
        ' Runs once after all checked nodes have been processed.
        Me.OnTranBatchOK()
    End Function


    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_

        Dim vData2 As New DataTable

        ' Clears the old nodes before the base rebuilds them from vData2.
        Me.TVItems.Nodes.Clear()
        ' m_DataBaseType is what OnLoadAcctMore passes to xSQL_FindDB and what fn_Check uses to
        ' build its own client.
        m_DataBaseType = mFormInfo.eDataBaseType

        vData2 = Nothing
        ' The collect style picks the source: the SYSCW account register, or a scan for schemas
        ' that contain XT_KMZD.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            vData2 = Me.OnLoadAcct
        Else
            vData2 = Me.OnLoadAcctMore
        End If

        MyBase.OnLoadTree(vData2)
        '只有一个单位的数据库则默认选择第一个
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
err_:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Runs when a node is chosen. It reconnects to that node's schema, then loads years before
    ''' periods; the period query uses mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo err_

        MyBase.OnLoadTreeItem(Nothing)

        Me.vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        ' Drops the node's children before the base is called again.
        e.Nodes.Clear()
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        sDBName = CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString)
        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '年度 期间
        Call Me.OnLoadYear(0, 0)
        Call Me.OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
err_:
        MsgBox(Err.Description, vbCritical, "")
    End Sub
    ''' <summary>
    ''' Connects with no schema name and reads the account register SYSCW.ST_YHZT. The columns are
    ''' code, display text "code|name", name and schema user, sorted by schema user, and DISTINCT
    ''' removes repeated rows. A missing or empty result shows a message and returns an empty table,
    ''' and so does any error.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo err_

        Dim ga As New ArrayList
        Dim vData As New DataTable
        Dim vAcct As DataTable

        Dim row As DataRow
        Dim strSql As String
        Dim param As New ArrayList

        ' vAcct keeps a reference to the new empty table, so it stays an empty fallback after
        ' vData is replaced by the query result.
        vAcct = vData

        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        strSql = " select distinct DWDM"
        strSql &= ",DWDM || '|' || DWMC "
        strSql &= ",DWMC"
        strSql &= ",ZT_YHM"

        strSql &= " from SYSCW.ST_YHZT"
        strSql &= " ORDER BY ZT_YHM"

        mFormInfo.MyP8Client.CommandText = strSql
        vData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
            Return vAcct
        Else
            Return vData
        End If

err_:
        MsgBox(Err.Description, vbCritical, "")
        Return vAcct
    End Function
    ''' <summary>
    ''' Builds an AcctData table with the same four-column shape as OnLoadAcct. It fills the table
    ''' from the first table returned by xSQL_FindDB for XT_KMZD, copying each found name into all
    ''' four columns. The display text therefore has no bar, and the company name equals the schema
    ''' name.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo err_

        Dim ga As New ArrayList
        Dim dr As DataRow
        Dim vData As New DataTable
        Dim vAcct As DataTable

        Dim strSql As String = ""


        vAcct = vData
        vData.TableName = "AcctData"
        vData.Columns.Add("DWDM")
        vData.Columns.Add("DispName")
        vData.Columns.Add("DWMC")
        vData.Columns.Add("ZT_YHM")

        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ga = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "XT_KMZD")
        ' ga(0) is treated as a DataTable; no rows gives a message and the empty table.
        If DirectCast(ga(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Return vAcct
        End If

        For i = 0 To DirectCast(ga(0), DataTable).Rows.Count - 1
            dr = vData.NewRow
            dr("DWDM") = DirectCast(ga(0), DataTable).Rows(i)(0)
            dr("DispName") = DirectCast(ga(0), DataTable).Rows(i)(0)
            dr("DWMC") = DirectCast(ga(0), DataTable).Rows(i)(0)
            dr("ZT_YHM") = DirectCast(ga(0), DataTable).Rows(i)(0)
            vData.Rows.Add(dr)
        Next

        ' vData was created above and is never Nothing here; an empty table returns the equally
        ' empty fallback.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            Return vAcct
        End If
        Return vData
err_:
        MsgBox(Err.Description, vbCritical, "")
        Return vAcct
    End Function
    ''' <summary>
    ''' Ignores its arguments. It calls the base with 0,0 first, then asks the current schema's
    ''' XT_KMZD for the lowest and highest NF and passes that range to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo err_

        MyBase.OnLoadYear(0, 0)
        Dim s As String
        Dim mRs As New DataTable
        Dim iLocalList As Integer
        Dim iLocalMin As Integer
        Dim iLocalMax As Integer
        '期初余额区间,但是提取的年份数 以凭证或者总账表为准
        s = "select min(NF),max(NF)"
        s = s & " from " & fn_TBName("XT_KMZD", "")
        s = s & " order by 1"

        mFormInfo.MyP8Client.CommandText = s
        ' m_sConn is the schema-specific string that OnLoadTreeItem built just before this call.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mRs = mFormInfo.MyP8Client.GetDataTable
        If mRs Is Nothing OrElse mRs.Rows.Count = 0 Then
        Else
            iLocalMin = CommLib.clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
            iLocalMax = CommLib.clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger)
        End If
        ' A missing or non-positive year falls back to today's year: in 2024 the range becomes
        ' 2004 to 2029.
        If iLocalMin <= 0 Then iLocalMin = Year(Today) - 20
        If iLocalMax <= 0 Then iLocalMax = Year(Today) + 5
        MyBase.OnLoadYear(iLocalMin, iLocalMax)

        Exit Function
err_:
        MsgBox(Err.Description, vbCritical, "")
    End Function
    ''' <summary>
    ''' Lists the distinct months YF in XT_KMYE for mFormInfo.iBegYear, compared as a quoted string.
    ''' When none exist it shows a message and returns without a second base call, so the list stays
    ''' as the first base call left it.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_

        MyBase.OnLoadPeriod(Nothing)

        Dim s As String
        Dim rs As Object

        Dim iLocalList As Integer
        Dim arrReturn As New ArrayList
        Dim lYear As Integer
        lYear = mFormInfo.iBegYear

        '期间
        s = "select distinct YF"
        s = s & " from " & fn_TBName("XT_KMYE", "")
        s = s & " where NF = '" & lYear & "'"
        s = s & " order by 1"

        mFormInfo.MyP8Client.CommandText = s

        rs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", vbCritical, "")
            Exit Function
        End If
        For iLocalList = 0 To rs.Rows.Count - 1
            arrReturn.Add(rs.Rows(iLocalList).Item(0))
        Next
        MyBase.OnLoadPeriod(arrReturn)

        Exit Function
err_:
        MsgBox(Err.Description, vbCritical, "")
    End Function
    ''' <summary>
    ''' Same pattern as the other OnTran steps: delegate to the export class, return False on
    ''' failure or when the user stopped the run, and otherwise add one progress step and return
    ''' True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim s As String = ""

        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' fn_Check first probes whether XT_XMZD has a name column. If the probe fails, the category
    ''' count is 0 and an empty query is handed to the export.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim s As String = ""

        OnTranProjectType = False

        If fn_Check("XT_XMZD", "name") = True Then
            s = "select code "
            s = s & ",name "
            s = s & " from " & fn_TBName("XT_XMZD")
            ' Rows whose ID is '*' are categories; OnTranProject exports the remaining rows as
            ' items.
            s = s & " where ID ='*'"
            s = s & " order by XMNO"
            mFormInfo.MyP8Client.CommandText = s
            vProj = mFormInfo.MyP8Client.GetDataTable
            ' A null or empty result means no project columns.
            If vProj Is Nothing OrElse vProj.Rows.Count = 0 Then
                iMaxProjectCount = 0
            Else
                iMaxProjectCount = vProj.Rows.Count
            End If

        Else
            iMaxProjectCount = 0
            s = ""
        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, s, pAvi, 0, 1) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' For each item the first subquery counts rows in the same category whose LEVELID is a prefix
    ''' of this row's LEVELID followed by "-", plus one: for "01-02" with a row "01", the level is
    ''' 2. The second subquery gives 1 when at most one row lies beneath the item, else 0.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim s As String = ""
        OnTranProject = False
        '固定表结构
        s = "select id "
        s = s & ",code "
        s = s & ",name "
        s = s & ",PID "
        s = s & ",(select count(*) +1"
        s = s & " from " & fn_TBName("XT_XMZD")
        s = s & " where ID = o.ID"
        s = s & " and o.LEVELID like LEVELID || '-%')"
        s = s & ",(select case when count(*) >1 then 0 else 1 end "
        s = s & " from " & fn_TBName("XT_XMZD")
        s = s & " where ID = o.ID"
        s = s & " and LEVELID like o.LEVELID||'-%')"
        ' The alias is passed inside the table name, giving "schema.XT_XMZD o".
        s = s & " from " & fn_TBName("XT_XMZD o")
        s = s & " where ID <>'*'"
        s = s & " order by 1,LEVELID"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, s, pAvi, 0, 1) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    ''' <summary>
    ''' Exports the chart of accounts for CurYear. Class is the first KMNO character, direction is 1
    ''' for KMFX 'j' and -1 otherwise, and the count is the number of auxiliary assignments. Each
    ''' category adds a column holding the category ID if the account uses it and NULL if not; with
    ''' two categories the query returns seven columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim s As String = ""
        Dim i As Integer
        OnTranAccount = False
        '固定表结构
        s = "SELECT KMNO"
        s = s & ",KMMC"
        s = s & ",substr(KMNO,1,1)"
        s = s & ",case when KMFX='j' then 1 else -1 end"
        s = s & ",(select count(*) from " & fn_TBName("ZW_FZHS_KM") & " where NF=k.NF and KMNO=k.KMNO)"

        For i = 0 To iMaxProjectCount - 1
            s = s & ",(select ID from " & fn_TBName("ZW_FZHS_KM") & " where NF=k.NF and KMNO=k.KMNO and ID ='" & vProj.Rows(i).Item(0) & "')"
        Next i
        s = s & " from " & fn_TBName("XT_KMZD k")
        s = s & " where NF = '" & CurYear & "'"
        s = s & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, s, pAvi, 0, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    ''' <summary>
    ''' OnIsZZGLBal picks the layout. One layout gives per-month rows over BegPeriod..EndPeriod with
    ''' opening balance and debit and credit amounts. The other gives opening balances for BegPeriod
    ''' only, split by category.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim s As String = ""
        Dim i As Integer
        OnTranGLBal = False

        '固定表结构
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then '可以到专项科目
            s = "select KMNO "
            s = s & " ,YF "
            s = s & " ,QCYE "
            s = s & " ,0"
            s = s & " ,JFFS"
            s = s & " ,DFFS"
            s = s & " ,0"
            s = s & " ,0"
            s = s & " FROM " & fn_TBName("XT_KMYE")
            ' Year and months are zero-padded text, so year 2023 with periods 1 to 3 compares YF
            ' between '01' and '03'.
            s = s & " Where NF='" & Format(CurYear, "0000") & "'"
            s = s & " and YF between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
            s = s & " order by 2,1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, s, pAvi, 0, 1) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()

        Else
            ' The account-level block puts NULL in every category column so its column count
            ' matches the per-category blocks.
            s = "select KMNO"
            For i = 0 To iMaxProjectCount - 1
                s = s & ",NULL"
            Next i
            s = s & ",QCYE"
            s = s & ",0"

            s = s & " FROM " & fn_TBName("XT_KMYE")
            s = s & " Where NF='" & Format(CurYear, "0000") & "'"
            s = s & " and YF='" & Format(BegPeriod, "00") & "'"
            s = s & " and QCYE<>0"
            ' Each category adds a UNION ALL block from ZW_FZHS_TZ. It puts CODE in the first
            ' category column and NULL in the remaining ones, and keeps only nonzero balances.
            For i = 0 To iMaxProjectCount - 1
                s = s & vbCrLf & " Union All" & vbCrLf
                s = s & " Select KMNO"
                s = s & ",CODE "
                For j = 1 To iMaxProjectCount - 1
                    s = s & ",NULL"
                Next j
                s = s & ",QCYE"
                s = s & ",0"
                s = s & " FROM " & fn_TBName("ZW_FZHS_TZ")
                ' RQ is year plus two-digit period, e.g. '202301' for 2023 period 1.
                s = s & " Where RQ='" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
                s = s & " and ID='" & vProj.Rows(i).Item(0) & "'"
                s = s & " and QCYE<>0"
            Next
            s = s & " ORDER BY 1"
            ' Sorts by account and then every category column: with two categories this appends
            ' ",2,3".
            For i = 1 To iMaxProjectCount
                s = s & "," & i + 1
            Next

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, s, pAvi, 0, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Joins voucher headers ZW_PZML to lines ZW_PZMX on year, month, voucher type and number. The
    ''' date is built as NF-YF-DD and the type name is looked up in ZW_PZLB. Each line's amount goes
    ''' to the debit column for JDBZ 'j' and the credit column for 'd'. Three auxiliary code columns
    ''' are exported, hence the 3 passed to the export. Sorting by line number SH keeps each
    ''' voucher's lines together and in order.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim s As String = ""

        OnTranGLVoucher = False

        '固定表结构
        s = "SELECT NULL"
        s = s & ",v.NF|| '-' || v.YF || '-'|| v.DD"
        s = s & ",v.YF"
        s = s & ",(select PZZLMC from " & fn_TBName("ZW_PZLB") & " where NF=v.NF and PZZLNO = v.PZZLNO)"
        s = s & ",v.PZNO"
        s = s & ",v.FJ"
        s = s & ",b.KMNO"
        s = s & ",b.FZZCODE1"
        s = s & ",b.FZZCODE2"
        s = s & ",b.FZZCODE3"
        s = s & ",b.ZY"
        s = s & ",case when b.JDBZ='j' then b.JE else 0 end "
        s = s & ",case when b.JDBZ='d' then b.JE else 0 end"
        s = s & ",0"
        s = s & ",0"
        s = s & ",v.ZZR"
        s = s & " from " & fn_TBName("ZW_PZML v")
        s = s & " ," & fn_TBName("ZW_PZMX b")
        s = s & " Where v.NF=b.NF"
        s = s & " And v.YF=b.YF"
        s = s & " And v.PZZLNO = b.PZZLNO"
        s = s & " And v.PZNO = b.PZNO"
        s = s & " And v.NF='" & Format(CurYear, "0000") & "'"
        s = s & " And v.YF between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        s = s & " order by v.YF,v.PZZLNO,v.PZNO,b.SH"

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, s, Me.pAvi, 0, 3) = False Then Exit Function
        If Me.pAvi.xStoped = True Then Exit Function
        Me.pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Reloads year, period and export choices, and writes into the temporary export path. It
    ''' writes the define file with period count EndPeriod-BegPeriod+1 (1 to 12 gives 12), then runs
    ''' each selected step. Project types run before accounts and balances because those read vProj
    ''' and iMaxProjectCount. A failing step returns False without OnExportOK; errors are logged to
    ''' the export path and also return False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err_

        Dim bResult As Boolean = False

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod

        Me.sExportPath = Me.sTmpExportPath

        Me.iExportInfo = mArrExportInfo

        '定义文件
        Me.pAvi.xSetTipText("正在创建主文件...")
        If Me.mExportClass.xExportDefineFile(Me.m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, Me.iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, Me.CurYear, Me.BegPeriod, Me.EndPeriod) = False Then Exit Function
        Me.pAvi.xAddStep()

        '生成数据文件
        If Me.iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then

            '总帐
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not Me.OnTranProjectType() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not Me.OnTranProject() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not Me.OnTranAccount() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        Call Me.mExportClass.OnExportOK()

        Return True
err_:
        Call CommLib.clsFile.xWriteLogs(Me.sExportPath, "导出数据失败:" & Err.Description, True)
        Return bResult
    End Function


    ''' <summary>
    ''' True when the enum's numeric value is in the list of file types chosen for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' For Oracle, sDBName "ACC01" and table "XT_KMZD" with alias "k" give "ACC01.XT_KMZD k"; other
    ''' database types leave the name unqualified.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = sDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Runs "select field from table" on a separate client with m_sConn. It returns True only when
    ''' Exec returns an empty string, and False for empty arguments or any error.
    ''' </summary>
    Private Function fn_Check(sTables As String, sField As String) As Boolean
        On Error GoTo err_

        fn_Check = False

        Dim vClient As New P8Client(m_DataBaseType)
        Dim s As String

        If sField = "" Or sTables = "" Then Exit Function
        s = "select " & sField & " from " & fn_TBName(sTables)

        vClient.ConnectionString = m_sConn
        vClient.CommandText = s

        If vClient.Exec = "" Then
            fn_Check = True
        End If

        Exit Function
err_:
    End Function

End Class
