' Exports financial data from an Oracle accounting system to files through the p8Form base form.
' OnLoadTree lists each schema found by looking for cw_def, then adds that schema's accounts from
' its cw_def table as child nodes tagged with their DataRow. Selecting an account reloads the year
' list (from PZD#### object names) and the period list (from that year's pz table). On transfer,
' every checked account leaf sets the shared schema, company and connection fields and calls the
' base OnTranBatch, and OnMyTranProc runs the chosen exports in a fixed order. Every query builder
' reads sDBName through fn_TBName and reads the run fields CurYear, BegPeriod, EndPeriod and
' iMaxProjectCount, so these must be set before any SQL is built.
Imports CommLib.clsComm


Public Class frmFdtyOra
    Inherits p8Form.frmP8Form
    Dim mFormInfo As p8Form.clsForm = New p8Form.clsForm '窗体信息
    ''' <summary>
    ''' The only value OnTranTableProc hands to the base; no other assignment to it appears in this
    ''' class.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' DataRow of the account being shown or exported, set from the node's Tag by OnLoadTreeItem
    ''' and iniTranPar.
    ''' </summary>
    Dim vAcct As System.Data.DataRow
    Dim pAvi As CommLib.clsProgress '进度条

    Dim lPeriodCount As Integer  'DbPeriodSetType 期间数和数据库中登记的期间数
    Dim lDays As Integer ' 区间段数或Account中包含的期间数
    ''' <summary>
    ''' The three run fields below are seeded from the base values when the form is built, and
    ''' OnMyTranProc reads them again so each run uses the current selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear  'Thread Run Parameter,调用提供控件值
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 1 by OnMyTranProc; it sets how many project columns the GLBal query emits and is
    ''' passed to the account, GLBal and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer                                                 '带累计栏目的科目级次
    ''' <summary>
    ''' Keeps the last SMONTH table read by OnLoadPeriod, even when that table is empty.
    ''' </summary>
    Dim vPeriodTab As DataTable
    Dim vProj As DataTable
    ''' <summary>
    ''' Connection string with no database name, built from either the server combo or
    ''' IP/instance/port plus the credentials; OnLoadYear and fn_Check reuse it.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Oracle owner (schema) of the account being handled; fn_TBName puts it in front of every
    ''' table name, and OnLoadYear filters all_objects by it.
    ''' </summary>
    Dim sDBName As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again with the filled mFormInfo, which allows
        ' only database collection, the Oracle type and the financial export.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' No search is offered; an empty list is always returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err_Handle
        Dim tmpArr As New ArrayList
        Return tmpArr

Err_Handle:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle
        Return False
Err_Handle:
    End Function

    ''' <summary>
    ''' Whatever list is passed in is replaced by a one-item list holding m_sFile before the base
    ''' call.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim tmpArr As New ArrayList
        tmpArr.Add(m_sFile)
        MyBase.OnTranTableProc(tmpArr, v)
    End Sub


    Public Overloads Overrides Function OnTranProc() As Boolean

        ' If the base input check fails, the method exits before any progress bar or export is
        ' created.
        If Not MyBase.OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        ' The progress bar is attached to mFormInfo before GetNode so every batch started from the
        ' tree reports to the same bar, with the step count taken from clsProStep.
        mFormInfo.TranPgr = pAvi

        Dim pStep As p8Form.clsProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Handle

        Dim rowAcct As DataTable = New DataTable
        Dim tmpDBTable As DataTable = New DataTable
        TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType

        ' The first item is the DataTable of schema names. If OnLoadDB fails it returns an empty
        ' list, so tmpArr(0) raises and the handler shows the error.
        Dim tmpArr As ArrayList = OnLoadDB()
        tmpDBTable = tmpArr(0)

        Dim vNode As TreeNode
        Dim DBNode As TreeNode
        For i = 0 To tmpDBTable.Rows.Count - 1
            DBNode = TVItems.Nodes.Add(tmpDBTable.Rows(i)(0))
            DBNode.Tag = tmpDBTable.Rows(i)(0)
            ' sDBName must be set before OnLoadAcct, because fn_TBName prefixes cw_def with it.
            sDBName = tmpDBTable.Rows(i)(0)
            rowAcct = OnLoadAcct()

            ' A schema whose account query fails or returns no rows stays in the tree with no
            ' children and is not expanded.
            If IsNothing(rowAcct) OrElse rowAcct.Rows.Count = 0 Then Continue For
            rowAcct.TableName = "AcctData"
            For j = 0 To rowAcct.Rows.Count - 1
                ' Column 1 is "serial_no|unit_name". The whole row goes into the Tag, and GetNode
                ' and OnLoadTreeItem use that DataRow tag to tell account nodes from schema nodes.
                vNode = DBNode.Nodes.Add(rowAcct.Rows(j)(1))
                vNode.Tag = rowAcct.Rows(j)
            Next j
            DBNode.Expand()
        Next

        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)

        Exit Sub
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err_Handle

        ' Schema nodes carry a String tag and are ignored. For an account, the company name is the
        ' text after "|", so "001|Sales" gives "Sales"; text without a bar is used whole.
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            sDBName = e.Parent.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else

                sCompanyName = Trim(e.Text)
            End If

            ' m_sConn is not rebuilt here, so OnLoadYear runs on the string last built by
            ' OnLoadAcct or iniTranPar. The periods are then read for mFormInfo.iBegYear.
            OnLoadYear(0, 0)        '初始化年度信息
            OnLoadPeriod(Nothing)   '初始化期间信息

        End If
        Exit Sub

Err_Handle:
    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err_Handle
        Dim tmpArrBack = New ArrayList
        Dim tmpArr As New ArrayList
        If bolConWithServer Then
            ' The server-combo form of the connection uses only the server name; the other form
            ' uses IP, instance and port. Both connect to "master" to look for databases that
            ' contain cw_def.
            mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        tmpArr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "cw_def")
        ' A missing database only triggers a warning; the empty result is still returned to
        ' OnLoadTree.
        If tmpArr(0).Rows.Count = 0 Then CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        Return tmpArr

Err_Handle:
    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    Return tmpArrBack
    End Function

    Private Function OnLoadAcct() As DataTable
        On Error GoTo Err_Handle
        Dim tmparr As New ArrayList
        Dim tmpDt As New DataTable
        Dim sSQL As String

        Dim mmp As New ArrayList
        ' tmpArrBack points to the empty table first created, which is what an error returns.
        Dim tmpArrBack = tmpDt
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' DISTINCT rows ordered by serial number: column 0 is the serial, column 1 the
        ' "serial|unit" text shown in the tree, column 2 the unit name.
        sSQL = "SELECT DISTINCT rtrim(serial_no)"
        sSQL = sSQL & ",rtrim(serial_no) || '|' || rtrim(unit_name)"
        sSQL = sSQL & ",rtrim(unit_name)"
        sSQL = sSQL & " from " & fn_TBName("cw_def")
        sSQL = sSQL & " ORDER BY 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpDt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
        End If
        Return tmpDt
Err_Handle:
    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    Return tmpArrBack
    End Function


    ''' <summary>
    ''' Recursive walk. A node is exported only if it is checked, has no children and carries a
    ''' DataRow tag; every other node has its children searched. So checking a schema node alone
    ''' exports nothing, and only its checked account leaves count.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next vNode
    End Function

    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Repeats the selection setup of OnLoadTreeItem for the batch run. Because these fields
        ' are shared, each account overwrites the state of the one before, so batches depend on
        ' running one after another.
        vAcct = e.Tag
        sDBName = e.Parent.Tag
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Hands the run to the base OnTranBatch with this account's schema and connection in
        ' place.
        OnTranBatch()
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Int32, ByVal iEndYear As Int32) As Boolean
        On Error GoTo Err_Handle
        Call MyBase.OnLoadYear(0, 0)     '清空年度列表
        Dim iMinYear As Integer, iMaxYear As Integer
        Dim sYearSQL As String

        ' Years come from tables named PZD plus four digits owned by the schema: substr from
        ' position 4 for 4 characters gives the year, so PZD2018 and PZD2021 give 2018 and 2021.
        ' The parameters are ignored.
        sYearSQL = "select distinct min(substr(object_name,4,4))"
        sYearSQL = sYearSQL & " ,max(substr(object_name,4,4))"
        ' Single quotes in the schema name are doubled so the owner literal stays valid.
        sYearSQL = sYearSQL & " from all_objects where owner='" & Replace(sDBName, "'", "''") & "'"
        sYearSQL = sYearSQL & " and object_name like 'PZD%' and Length(object_name)=7 order by 1"

        mFormInfo.MyP8Client.CommandText = sYearSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        iMinYear = xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(0), , , 0)
        iMaxYear = xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(1), , , 0)
        ' A bound that converts to 0 or less is replaced, so in year Y the list runs from Y-20 to
        ' Y+5.
        If iMinYear <= 0 Then iMinYear = Year(Today) - 20
        If iMaxYear <= 0 Then iMaxYear = Year(Today) + 5
        Call MyBase.OnLoadYear(iMinYear, iMaxYear)  '初始化本窗体年度列表
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_Handle

        ' Clearing first means a query error or a year without periods leaves the list empty
        ' rather than stale.
        Call MyBase.OnLoadPeriod(Nothing)    '清空期间列表

        Dim iYear As Integer
        Dim sSQL As String
        Dim vPeriod As Object
        Dim tmpArr As New ArrayList
        iYear = mFormInfo.iBegYear

        sSQL = "SELECT distinct SMONTH"
        ' Periods are the distinct SMONTH values of the header table pz<year> in the selected
        ' schema, listed in ascending order.
        sSQL = sSQL & " From " & fn_TBName("pz" & iYear)
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        vPeriod = Me.mFormInfo.MyP8Client.GetDataTable
        vPeriodTab = vPeriod
        If IsNothing(vPeriod) OrElse vPeriod.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For i As Integer = 0 To vPeriod.Rows.Count - 1
            tmpArr.Add(vPeriod.Rows(i).Item(0))
        Next i

        Call MyBase.OnLoadPeriod(tmpArr) '初始化本窗体期间信息
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnTranPeriod() As Boolean
        ' Writes a monthly calendar of 12 periods for CurYear. A failure or a user stop returns
        ' False without advancing the progress step.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    '项目类型
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        ' Gives the single type row ('Xm', 项目核算) when proj<year> has any rows, and no row when it
        ' is empty. 'Xm' is the code shared with the project list and the account query.
        sSQL = "SELECT distinct 'Xm','项目核算'"
        sSQL += " from " & fn_TBName("proj" & CurYear)
        sSQL += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    '项目目录
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        ' Every project in proj<year> is listed under type 'Xm', followed by an empty text column
        ' and two constant 1 columns, sorted by code.
        sSQL = "select 'Xm'"
        sSQL += ",CODE"
        sSQL += ",NAME"
        sSQL += ",'',1,1"
        sSQL += " from " & fn_TBName("proj" & CurYear)
        sSQL += " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    Private Function OnTranAccount() As Boolean

        Dim sSQL As String = ""

        ' The category is the first character of the account code. The direction comes from the
        ' opening row (smonth=0): a nonzero debit amount gives 1, and anything else gives -1,
        ' including accounts with no opening row because of the left join.
        sSQL = "SELECT t.CODE,t.NAME "
        sSQL += ",substr(t.CODE,1,1)"
        sSQL += ",case when y.j_amount<>0 then 1 else -1 end"
        ' Accounts with prjcheck 'T' are flagged 1 and linked to project type 'Xm'; all others get
        ' 0 and an empty type.
        sSQL += ",case when t.prjcheck='T' then 1 else 0 end"
        sSQL += ",case when t.prjcheck='T' then 'Xm' else '' end"
        sSQL += " from " & fn_TBName("subj" & CurYear & " t")
        sSQL += " left join " & fn_TBName("amt" & CurYear & " y")
        sSQL += " on t.CODE=y.CODE and t.syear=y.syear and y.smonth=0 "
        sSQL += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim iArr As Integer

        ' Chooses between a per-period balance export and a single opening-balance export with
        ' project rows.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iArr = BegPeriod To EndPeriod
                sSQL = "select a.Code"
                sSQL = sSQL & " ," & iArr
                ' Opening balance for period iArr = opening debit+credit plus (debits − credits of
                ' months before iArr) × direction. For example, a debit-side opening of 100 with
                ' debits 50 and credits 20 in months 1–2 gives 100+30×1 = 130 for period 3; on a
                ' credit-side account the same figures give 100−30 = 70.
                sSQL += " ,(b.J_AMOUNT+b.D_AMOUNT) + (sum(case when c.smonth=0 then 0 else c.J_AMOUNT end)-sum(case when c.smonth=0 then 0 else c.D_AMOUNT end))*(case when b.j_amount<>0 then 1 else -1 end)"
                sSQL += " ,(b.J_NUM+b.d_Num)+(sum(case when c.smonth=0 then 0 else c.J_NUM end)-sum(case when c.smonth=0 then 0 else c.D_NUM end))*(case when b.j_amount<>0 then 1 else -1 end)"
                ' Join d supplies the period's own debit, credit and quantity movements next to
                ' the opening figures.
                sSQL += " ,d.J_AMOUNT"
                sSQL += " ,d.D_AMOUNT"
                sSQL += " ,d.J_NUM"
                sSQL += " ,d.D_NUM"
                sSQL += " from " & fn_TBName("subj" & CurYear, "a")
                sSQL += " left join " + fn_TBName("amt" & CurYear, "b")
                sSQL += " on a.code=b.code and a.syear=b.syear and b.smonth=0"
                sSQL += " left join " + fn_TBName("amt" & CurYear, "c")
                sSQL += " on a.code=c.code and a.syear=c.syear and c.smonth<" & iArr
                sSQL += " left join " + fn_TBName("amt" & CurYear, "d")
                sSQL += " on a.code=d.code and a.syear=d.syear and d.smonth=" & iArr
                sSQL += " group by a.code,b.code,b.j_amount,c.code,b.J_AMOUNT,b.D_AMOUNT,b.J_NUM,b.d_Num,d.J_AMOUNT,d.D_AMOUNT,d.J_NUM,d.D_NUM"
                sSQL += " order by 2,1"
                ' One query and one export call per period. Only the first period's call omits the
                ' True argument; later periods pass it.
                If iArr = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, True) Then Exit Function
                End If
            Next iArr
            ' The step is added once for the whole loop, and this branch does not check the stop
            ' flag.
            pAvi.xAddStep()
        Else
            ' First half of the union: one row per account with its smonth-0 debit+credit total,
            ' with NULL in each project column.
            sSQL = "select code"

            For iArr = 1 To iMaxProjectCount
                sSQL = sSQL & ",NULL"
            Next

            sSQL += ",sum(j_AMOUNT+D_AMOUNT) ,0 "
            sSQL += " from " & fn_TBName("amt" & CurYear)
            sSQL += " Where SMONTH=0 and syear=" & CurYear & " group by code"

            sSQL += vbCrLf + " Union All " + vbCrLf
            ' Second half: project balances from prjamount2010 grouped by subject and project,
            ' using the absolute LASTYEAR value. Each project column repeats prjcode, so both
            ' halves have code, iMaxProjectCount project columns, amount and 0.
            sSQL += " select SUBJ"

            For iArr = 0 To iMaxProjectCount - 1

                sSQL += ",prjcode"
            Next iArr

            sSQL += ",sum(abs(LASTYEAR))"

            sSQL += ",0"
            sSQL += " from " & fn_TBName("prjamount2010 b")
            sSQL += " Where syear=" & CurYear & " group by SUBJ,prjcode"
            sSQL += " ORDER BY 1"
            ' Adds sort columns 2 to iMaxProjectCount+1, so with the value 1 the order becomes
            ' "ORDER BY 1,2".
            For iArr = 1 To iMaxProjectCount
                sSQL = sSQL & "," & iArr + 1
            Next


            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT ''"
        ' The date is joined without zero padding, so month 3 and day 5 give "<year>-3-5".
        sSQL += " ,t.syear||'-'||t.smonth||'-'||t.sday"
        sSQL += " ,t.smonth "
        sSQL += " ,t.stype"
        sSQL += " ,t.uni_no"
        sSQL += " ,0"
        sSQL += " ,d.subj"
        sSQL += " ,d.prj_order"
        sSQL += " ,d.sabstract"
        sSQL += " ,d.j_amount"
        sSQL += " ,d.d_amount"
        sSQL += " ,0"
        sSQL += " ,0"
        sSQL += " ,d.operator"
        sSQL += " from " & fn_TBName("pz" & CurYear & " t")
        ' The left join keeps a header with no detail lines, which then comes out as one row with
        ' empty detail columns.
        sSQL += " left join " & fn_TBName("pzd" & CurYear & " d")
        sSQL += " on t.uni_no=d.uni_no "
        sSQL += " and t.stype=d.stype and t.syear=d.syear and t.smonth=d.smonth "
        sSQL += " where "
        sSQL += " t.syear=" & CurYear
        sSQL += " and  t.smonth  between " & BegPeriod & " and " & EndPeriod
        ' Sorted by month, voucher type and number, then by the detail order d.ord, so lines keep
        ' their order within each voucher.
        sSQL += " order by 3,4,5,d.ord"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_Handle

        Dim bolBack As Boolean = False

        CurYear = iCurYear * 1
        BegPeriod = iBegPeriod * 1
        EndPeriod = iEndPeriod * 1
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1


        pAvi.xSetTipText("正在创建主文件...")
        ' The main define file is written first, with the period count EndPeriod−BegPeriod+1, e.g.
        ' 12 for periods 1 to 12. If it fails, nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Return bolBack
        pAvi.xAddStep()

        ' Each export runs only if its file type is selected. The order puts periods and projects
        ' before the accounts, balances and vouchers that use them.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' A failed export stops the later ones, and False is returned.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Also reached when the financial export is not selected; nothing is then written after
        ' the define file, and True is still returned.
        mExportClass.OnExportOK()
        Return True

Err_Handle:
        ' Any runtime error is written to the log in the export folder and the run returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
        Return bolBack
    End Function


    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Looks up the numeric value of the file type in the list of selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        ' For Oracle the schema is put in front: "cw_def" becomes "<schema>.cw_def", and with
        ' alias "a" it becomes "<schema>.cw_def a". Callers that put the alias inside the name,
        ' such as "subj<year> t", get the same result.
        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = sDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function


    ''' <summary>
    ''' Runs "select field from table" on a separate client using m_sConn. It returns True only when
    ''' Exec gives an empty string; empty arguments or any error leave it False.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean

        On Error GoTo Err_Handle
        fn_Check = False
        Dim sSQL As String
        Dim vValue As Object
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)

        If sField = "" Or sTables = "" Then Exit Function

        sSQL = "select " & sField & " from " & fn_TBName(sTables)
        mP8Client.ConnectionString = m_sConn
        mP8Client.CommandText = sSQL
        vValue = mP8Client.Exec()

        If vValue = "" Then fn_Check = True

Err_Handle:
    End Function


End Class
