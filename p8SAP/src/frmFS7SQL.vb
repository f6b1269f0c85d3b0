' Exports one SQL Server ledger's periods, organisation units, accounts, balances and vouchers
' into export files, driven by a tree of databases, companies and account nodes. OnLoadTree
' connects to master, lists the databases that hold FIN_GACTORG and fills the tree, and selecting
' an account node through OnLoadTreeItem loads that database's fiscal years and periods.
' OnTranProc walks the checked leaves; for each one iniTranPar rebuilds the connection, reads the
' account mask into vMask and calls OnTranBatch, while OnMyTranProc writes the define file and
' then runs the period, project type, project, account, balance and voucher steps in turn. All of
' these share form-level state (mDBName, m_PK_Corp, m_sConn, vMask, CurYear, BegPeriod,
' EndPeriod), so the tree code or iniTranPar must set it before any query string is built. The
' project, balance and voucher queries select rows whose codes start with m_PK_Corp.
Imports SysProg
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports CommLib.P8Client


Public Class frmFS7SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the shared query client,
    ''' and most methods overwrite its ConnectionString and CommandText before each query, so a
    ''' query runs against whatever connection was set last.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Row of the account node last selected in the tree or picked for export, taken from that
    ''' node's Tag.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String
    ''' <summary>
    ''' Created anew by OnTranProc for each export run; every OnTran* step checks xStoped and calls
    ''' xAddStep on it, so those steps need OnTranProc to have run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared globals and are reloaded from them in
    ''' OnMyTranProc; OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String   'Conntion String for Get Organization,Account ,year ,currency 
    Private iMaxProjectCount As Integer = 1
    '拆分核算项目的连接符号
    Const m_SplitKey As String = "-"
    Const m_BegLevel As Integer = 2 '起始级次
    Private sTempAcct As String 'Account info from user selected flag is 1
    ''' <summary>
    ''' Last period table read by OnLoadPeriod; it is Nothing or empty when that year has no periods
    ''' above zero.
    ''' </summary>
    Private vPeriodTab As DataTable
    ''' <summary>
    ''' sBegDate and sEndDate are set only inside OnTranGLBal: sBegDate is the first transaction
    ''' date of a period, sEndDate the ledger's LastGLPostedDate, and the two are compared as
    ''' strings to pick the query shape.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    ''' <summary>
    ''' mDBName is the database chosen in the tree; m_PK_Corp is the organisation code that the
    ''' export queries use as a LIKE prefix on account and organisation numbers.
    ''' </summary>
    Private mDBName As String
    Private m_PK_Corp As String
    ''' <summary>
    ''' Parsed account mask, refilled by each fn_OnGetAccountMask call; the balance and voucher
    ''' queries read iBeg, iLen and iEnd from it to cut account numbers into segments.
    ''' </summary>
    Private vMask As New T_Mask
    ''' <summary>
    ''' One entry per run of the same letter in the mask: sCate is the letter, iBeg and iEnd are
    ''' 1-based character positions, iLen the run length, iCount the number of runs and iAcc the
    ''' index of the run for letter A.
    ''' </summary>
    Private Structure T_Mask
        Dim sMask As String
        Dim iCount As Long
        Dim sCate() As String
        Dim iBeg() As Long
        Dim iEnd() As Long
        Dim iLen() As Long
        Dim iAcc As Long
    End Structure

    ''' <summary>
    ''' Start Form
    ''' </summary>
    ''' <param name="vClsForm"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start routine is called twice: first with Nothing, then again once mFormInfo
        ' has its collect type, export info and database type filled in.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}

        '======================================================================================
        m_DataBaseType = eDataBaseType.eDB_SQLServer

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search work is done; the function returns Nothing whether or not an error is raised.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHand

        Exit Function
ErrHand:

    End Function

    ''' <summary>
    ''' Automatic search is not handled here and the function returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        'Call Base
        Dim dbList As New ArrayList
        ' The caller's database list is ignored and the base routine receives a one-element list
        ' holding only m_sFile.
        dbList.Add(m_sFile)
        MyBase.OnTranTableProc(dbList, v)
    End Sub

    ''' <summary>
    ''' Tran Data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' The result is never assigned, so the function returns False on every path, including
        ' after a full export.
        If Not OnCheckInput() Then Exit Function

        ' The progress bar is shared with the base form through mFormInfo.TranPgr, and its step
        ' count comes from clsProStep.OnGetSetp.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        'GetNode
        GetNode(Me.TVItems)
        '======================================================================

        Call Me.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Depth-first walk over the tree; every checked leaf whose Tag is a DataRow starts its own
    ''' complete export batch through iniTranPar, so checking three account nodes runs three batches
    ''' before OnTranBatchOK.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each node As TreeNode In e.Nodes
            ' Database and company nodes carry string tags, so only account nodes, which are
            ' leaves because OnLoadTreeItem clears their children, pass this test; reading
            ' node.Tag.GetType requires every node to have a Tag.
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                '选中
                GetNode = True
                iniTranPar(node)

            Else
                ' The recursive call's result is dropped, so the function returns True only when a
                ' match is found directly among this node's children.
                GetNode(node)
            End If
        Next

    End Function

    ''' <summary>
    ''' Loads per-batch state from the checked account node and then starts the batch; everything
    ''' set here must be in place before OnTranBatch because the export queries read these fields.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '添加参数

        '账套信息
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        ' The grandparent node's Tag holds the database name and the parent's Tag holds the
        ' organisation code, as set in OnLoadTree.
        mDBName = e.Parent.Parent.Tag
        m_PK_Corp = e.Parent.Tag

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, _
                   "", "", txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, _
                   txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The mask must be read for the selected database before the export, since the balance and
        ' voucher queries take account segment positions from vMask.
        Call fn_OnGetAccountMask(vMask)

        ' Company node text has the form code, padding, '|', description, so the part after the
        ' bar is the name; for "10 ... | Sales" sCompanyName becomes "Sales", and text without a
        ' bar is used whole.
        If InStr(e.Parent.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Parent.Text)
        End If

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' 加载树的一些操作
    ''' </summary>
    ''' <remarks>
    ''' 加在数据库
    ''' </remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Any error jumps to ErrHand and ends the sub silently, leaving the tree filled only as
        ' far as it got.
        On Error GoTo ErrHand

        TVItems.Nodes.Clear()

        '1. Load DataBase
        '===================================================================================
        Dim arrDB As ArrayList = OnLoadDB()
        ' When no database holds the organisation table, OnLoadDB has already shown a message and
        ' the tree stays empty.
        If arrDB.Count = 0 Then Exit Sub
        Dim dtDB As DataTable
        dtDB = arrDB(0)
        If dtDB.Rows.Count = 0 Then Exit Sub

        Dim tCompany As System.Windows.Forms.TreeNode
        Dim tAcct As System.Windows.Forms.TreeNode
        Dim t As System.Windows.Forms.TreeNode

        Dim dtCorp As DataTable
        Dim dtAcct As DataTable

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        For i = 0 To dtDB.Rows.Count - 1
            ' Database nodes keep the name in both Text and Tag, which is why OnLoadTreeItem can
            ' read the Text and iniTranPar the Tag and get the same value.
            t = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            t.Tag = dtDB.Rows(i)(0)             'DB Name

            ' mDBName must be set before OnLoadCorp, which builds its connection string from it.
            mDBName = dtDB.Rows(i)(0)
            '1. Load Company
            dtCorp = OnLoadCorp()

            ' Skipping to SkipCorp also skips Expand, so a database without organisations stays
            ' collapsed.
            If IsNothing(dtCorp) OrElse dtCorp.Rows.Count = 0 Then
                GoTo SkipCorp
            End If

            For j = 0 To dtCorp.Rows.Count - 1
                ' Column 1 is the padded "code|description" text and column 0 the bare code, which
                ' becomes the Tag and the current m_PK_Corp for OnLoadAcct.
                tCompany = t.Nodes.Add(dtCorp.Rows(j)(1))
                tCompany.Tag = dtCorp.Rows(j)(0)           'CompanyCode
                m_PK_Corp = dtCorp.Rows(j)(0)
                '================================================================================
                dtAcct = OnLoadAcct()
                If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
                    Continue For
                End If

                ' This table name is the marker OnLoadTreeItem checks to recognise account nodes.
                dtAcct.TableName = "AcctData"
                For k = 0 To dtAcct.Rows.Count - 1
                    tAcct = tCompany.Nodes.Add(dtAcct.Rows(k)(1))
                    ' The whole row is stored, so account nodes are the only nodes whose Tag is a
                    ' DataRow.
                    tAcct.Tag = dtAcct.Rows(k)
                Next
            Next

            t.Expand()
SkipCorp:
        Next

        iCompanyLevel = 1

        Call OnSelectFristAcct(TVItems)

        Exit Sub
ErrHand:
    End Sub

    ''' <summary>
    ''' Load treeItem of treeView
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '判断taage是否为DataRow,根据table名判断属于Book/Cur/Year/Pe
        On Error GoTo ErrHand

        Call MyBase.OnLoadTreeItem(Nothing)

        ' Only account nodes reload years and periods; database and company nodes just get the two
        ' base calls.
        If e.Tag.GetType Is GetType(DataRow) AndAlso _
            CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
            vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

            '得到下属的核算项目
            e.Nodes.Clear()
            '=====================================================================================

            'Load Year and Period
            m_PK_Corp = e.Parent.Tag
            If InStr(e.Parent.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Parent.Text)
            End If
            ' Uses the database node's Text here, which OnLoadTree filled with the same value as
            ' its Tag.
            mDBName = e.Parent.Parent.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, _
                                   "", "", txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, _
                                       txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' OnLoadYear must run first: it points MyP8Client at this database, and OnLoadPeriod
            ' queries without setting a connection of its own.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

        End If

        Call MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
ErrHand:
        ' Errors from the connection or the year and period queries are shown in a message box
        ' rather than passed to the caller.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Returns the list from xSQL_FindDB whose first element is a DataTable of database names, or
    ''' an empty list on error.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrHand
        Dim arr As New ArrayList

        ' This local shadows the m_sConn field, so the field keeps its value; only MyP8Client is
        ' switched to the master connection.
        Dim m_sConn As String
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, _
                       "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, _
                       txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The search is limited to databases containing FIN_GACTORG, the organisation table the
        ' tree is built from.
        arr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "FIN_GACTORG", 0)
        If arr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return arr

' The handler shows the error and returns the list as it stands, which can be empty.
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return arr
    End Function

    ''' <summary>
    ''' Load Company 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 使用组织机构作为公司
    ''' </remarks>
    Private Function OnLoadCorp() As DataTable
        ' Returns Nothing whenever no database is set, the mask cannot be read, the table is empty
        ' or an error occurs.
        On Error GoTo ErrHand
        OnLoadCorp = Nothing

        Dim sSQL As String
        Dim vTable As DataTable = Nothing

        '得到公司
        If mDBName = "" Then
            Exit Function
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, _
                   "", "", txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, _
                   txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        End If
        ' m_GetTableConn gets the connection string and database name joined by "||".
        m_GetTableConn = m_sConn & "||" & mDBName

        sSQL = "SELECT GOMSTORG"
        ' The second column pads the code with spaces to 20 characters before '|' and the
        ' description, so a code "10" gets 18 spaces; the tree shows this text and later code
        ' splits on the bar.
        sSQL = sSQL & ",GOMSTORG + SPACE(20-len(GOMSTORG)) + '|' + GORGDESC "
        sSQL = sSQL & ",GORGDESC"
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG")
        sSQL = sSQL & " order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable
        ' The mask is read here as a check: a database whose FS_GLConfig mask cannot be read
        ' yields no organisations, and vMask is left filled from this database.
        If Not fn_OnGetAccountMask(vMask) Then
            MsgBox("该数据库组织结构信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            If Not IsNothing(vTable) AndAlso vTable.Rows.Count > 0 Then
                Return vTable
            Else
                '没有账套信息
                MsgBox("无组织结构信息!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        End If


        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Load 科目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadAcct() As DataTable
        ' Depends on m_sConn having been set by OnLoadCorp for the same database, and on m_PK_Corp
        ' being the organisation whose node is being built.
        On Error GoTo ErrHand
        OnLoadAcct = Nothing

        Dim sSQL As String
        Dim vTable As DataTable

        '得到账号
        If m_PK_Corp = "" Then
            Exit Function
        End If

        sSQL = "SELECT GOMSTORG"
        sSQL = sSQL & ",GORGDESC "
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG")
        ' Exact match on the organisation code, so each company node gets the row or rows with its
        ' own code as its account nodes.
        sSQL = sSQL & " Where GOMSTORG = '" & fn_SQLValue(m_PK_Corp) & "'"
        sSQL = sSQL & " order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            Exit Function
        End If
        Return vTable
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Load This Year Time
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        'Call Base
        Call MyBase.OnLoadYear(0, 0)

        Dim sSQL As String
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, _
                   "", "", txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, _
                   txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "Auto Translate=False")
        End If

        ' The aggregates produce one row holding the earliest and latest fiscal year in
        ' FS_GLFiscalPeriod.
        sSQL = "SELECT distinct min(FiscalYear),max(FiscalYear)"
        sSQL = sSQL & " from " & fn_TBName("FS_GLFiscalPeriod")
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim vTable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' Both years go through xFormat as integers before being handed to the base range.
            iStartYear = CInt(xFormat(vTable.Rows(0)(0), iDataFormat.iInteger))
            iEndYear = CInt(xFormat(vTable.Rows(0)(1), iDataFormat.iInteger))
            'Call Base
            Call MyBase.OnLoadYear(iStartYear, iEndYear)
        End If
    End Function

    ''' <summary>
    '''     Search fiscalPeriod from FS_GLFiscalPeriod
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 得到期间信息
    ''' </remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        'Call Base
        Call MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String
        Dim vTable
        Dim i As Integer

        'Load Period 
        'Get  Period
        Dim arr As New ArrayList

        ' Takes the year the base form holds in iBegYear, so the period list always belongs to
        ' that year.
        CurYear = mFormInfo.iBegYear

        sSQL = "select FiscalPeriod"
        sSQL = sSQL & " From " & fn_TBName("FS_GLFiscalPeriod")
        sSQL = sSQL & " where FiscalYear ='" & CurYear & "'"
        sSQL = sSQL & " and FiscalPeriod >0"
        sSQL = sSQL & " order by 1"

        ' No connection string is set here; the query runs on whatever MyP8Client was last pointed
        ' at, which in OnLoadTreeItem is the one OnLoadYear set.
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable
        vPeriodTab = vTable
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To vTable.Rows.Count - 1
                arr.Add(vTable.Rows(i).Item(0))
            Next

            'Call Base function with param arr
            Call MyBase.OnLoadPeriod(arr)
        End If

    End Function

    ''' <summary>
    ''' Exports one row per period of CurYear with its number, begin date and end date, taken from
    ''' the fiscal calendar's per-period end dates.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""
        OnTranPeriod = False

        sSQL = "select FiscalPeriod"
        ' Period 1 always begins on the first of January of CurYear; any later period begins one
        ' day after the previous period's end date.
        sSQL = sSQL & ",case when FiscalPeriod =1 then convert(datetime,'" & CurYear & "-01-01')"
        sSQL = sSQL & " Else convert(datetime,right(BegDate,2) + left(BegDate,2)+substring(BegDate,3,2),12) + 1"
        sSQL = sSQL & " End"
        ' The six-character stored dates are read as MMDDYY and rearranged to YYMMDD, which
        ' convert style 12 parses.
        sSQL = sSQL & ",convert(datetime,right(EndDate,2) + left(EndDate,2)+substring(EndDate,3,2),12)"
        sSQL = sSQL & " From ("
        sSQL = sSQL & " select p.FiscalPeriod"
        sSQL = sSQL & ",case "
        ' Builds 13 WHEN branches so period n takes Period(n-1)EndDate as BegDate and
        ' PeriodnEndDate as EndDate; for period 3 these are Period2EndDate and Period3EndDate, and
        ' periods above 13 get NULL.
        For i = 1 To 13
            sSQL = sSQL & " when p.FiscalPeriod = " & i & " then c.Period" & (i - 1) & "EndDate"
        Next
        sSQL = sSQL & " else null end BegDate"
        sSQL = sSQL & ",case "
        For i = 1 To 13
            sSQL = sSQL & " when p.FiscalPeriod = " & i & " then c.Period" & (i) & "EndDate"
        Next
        sSQL = sSQL & " else null end EndDate"
        sSQL = sSQL & " from  " & fn_TBName("FS_FiscalCalendarConfig c")
        sSQL = sSQL & " inner join " & fn_TBName("FS_GLFiscalPeriod p") & " on p.FiscalYear=c.FiscalYear"
        sSQL = sSQL & " where p.FiscalYear ='" & CurYear & "'"
        sSQL = sSQL & " and p.FiscalPeriod > 0"
        sSQL = sSQL & " ) p"

        If Not mExportClass.xExport_ToFile _
                            (sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
                            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        ' A stop request ends the step with False, which makes OnMyTranProc stop before the
        ' remaining steps.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function


    ''' <summary>
    ''' 导入科目序列
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' A single constant row declares project type 'Z', the type code that OnTranProject gives
        ' to every organisation row.
        sSQL = "SELECT 'Z'"
        sSQL = sSQL & ",N'组织机构'"

        If Not mExportClass.xExport_ToFile _
          (sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
          mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    ''' <summary>
    ''' 导入核算项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    '''  导入组织结构信息
    ''' </remarks>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        ' Exports each organisation under m_PK_Corp with its nearest parent code, level and leaf
        ' flag, found by prefix matching on codes.
        sSQL = "select 'Z'"
        sSQL = sSQL & ",o.GOMSTORG"
        sSQL = sSQL & ",o.GORGDESC"
        ' Among the codes that are proper prefixes of this code, the longest sorts highest, so max
        ' gives the nearest parent; for codes 10, 1001 and 100101 the parent of 100101 is 1001,
        ' and 10 gets NULL.
        sSQL = sSQL & ",(select max(GOMSTORG) "
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG")
        sSQL = sSQL & " where GOMSTORG like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " and o.GOMSTORG like GOMSTORG+'%'"
        sSQL = sSQL & " and GOMSTORG <>o.GOMSTORG)"
        '判断是否末级
        sSQL = sSQL & ",(select count(*) "
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG")
        sSQL = sSQL & " where GOMSTORG like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " and o.GOMSTORG like GOMSTORG+'%')"
        ' A code that no other code starts with gets 1 (leaf), otherwise 0; in the same example
        ' only 100101 gets 1.
        sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG")
        sSQL = sSQL & " where GOMSTORG like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " and GOMSTORG like o.GOMSTORG+'%')"
        sSQL = sSQL & " from " & fn_TBName("Fin_GACTORG o")
        sSQL = sSQL & " where o.GOMSTORG like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile _
            (sExportPath, clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    ''' <summary>
    ''' Tran Account
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    '''  科目信息
    ''' </remarks>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        ' OnTranGLBal and OnTranGLVoucher read iMaxProjectCount, which is set here and also
        ' starts at 1, so they get 1 even when this step is not selected.
        iMaxProjectCount = 1

        sSQL = "SELECT GVLACTNO "
        sSQL = sSQL & ",GVACTDSC"
        sSQL = sSQL & ",case "
        sSQL = sSQL & " when GVACTYPE ='A' then 1"
        sSQL = sSQL & " when GVACTYPE ='L' then 2"
        sSQL = sSQL & " when GVACTYPE ='C' then 3"
        sSQL = sSQL & " when GVACTYPE ='E' then 5"
        sSQL = sSQL & " when GVACTYPE ='I' then 5"
        sSQL = sSQL & " else 6 end"
        '余额方向
        sSQL = sSQL & ",1"
        '是否末级 
        sSQL = sSQL & ",1"
        '币种
        sSQL = sSQL & ",'Z'"   'Z表示备忘账户
        '是否单账户
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"    '结转级次，如果非末级则设置汇总至父节点
        sSQL = sSQL & ",1"    '数量账核算
        sSQL = sSQL & " FROM " & fn_TBName("Fin_GACTVALD")
        sSQL = sSQL & " Order by 1"

        ' The file is written as iExportAccount2, while OnMyTranProc runs this step when
        ' iExportAccount is selected.
        If Not mExportClass.xExport_ToFile _
               (sExportPath, clsExportTran.eExportFileType.iExportAccount2, _
               mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    ''' <summary>
    ''' Tran GL Bal
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 设置月份的期间数
    ''' '本内容仅接受月度信息
    ''' </remarks>
    Private Function OnTranGLBal() As Boolean
        ' Exports balances: monthly mode gives one opening-plus-movement set per period, the other
        ' mode gives one opening balance per account and parent segment, both derived from the
        ' master balance rolled back or forward to the chosen period.
        OnTranGLBal = False
        Dim sSQL As String = ""

        Dim i As Integer
        Dim sPeriod As String   'Export SQL of Every Month

        ' This first value is used by the summary branch; monthly mode recomputes it for every
        ' period.
        sBegDate = fn_BegDate(CurYear, BegPeriod)
        sSQL = "select LastGLPostedDate"
        sSQL = sSQL & " FROM " & fn_TBName("FS_GLConfig")
        mFormInfo.MyP8Client.CommandText = sSQL
        sEndDate = mFormInfo.MyP8Client.GetValue
        ' LastGLPostedDate is read as MMDDYY text: the last two characters are the year, the first
        ' two the month and the middle two the day, then formatted as a date string.
        sEndDate = xFormat(DateSerial(CInt(Strings.Right(sEndDate, 2)), CInt(Strings.Left(sEndDate, 2)), CInt((Mid(sEndDate, 3, 2)))), iDataFormat.iDate)


        ' OnIsZZGLBal selects month-by-month output; each month's rows are appended to the same
        ' balance file.
        If OnIsZZGLBal(mFormInfo) Then
            '2 逐月导入 --导入期末余额表
            For i = BegPeriod To EndPeriod
                sBegDate = fn_BegDate(CurYear, i)
                sPeriod = fn_EndDate(CurYear, i)
                ' When the period's first transaction date equals the last posted date, the master
                ' balance is taken as is and only that month's posted journal lines are added as
                ' movements.
                If sBegDate = sEndDate Then
                    sSQL = " select km ,qj, sum(qcje),sum(qcsl),sum(jffs),sum(dffs),sum(jfsl),sum(dfsl) from ("
                    ' km is the account segment cut from the account number at vMask.iBeg and iLen
                    ' of the A segment, so all master accounts sharing that segment are summed
                    ' together.
                    sSQL = sSQL & " select " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.GDACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc)) & " km"
                    sSQL = sSQL & "," & i & " qj"
                    '添加期初数
                    sSQL = sSQL & ",sum(isnull(GMACTBAL,0)) qcje"
                    sSQL = sSQL & ",0 qcsl"
                    sSQL = sSQL & ",0 jffs"
                    sSQL = sSQL & ",0 dffs"
                    sSQL = sSQL & ",0 jfsl"
                    sSQL = sSQL & ",0 dfsl"
                    sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER m")
                    sSQL = sSQL & " full join ("
                    sSQL = sSQL & " select d.GDACTNO"

                    sSQL = sSQL & ",sum(case when d.GDCRDBI='D' then d.GDAMOUNT  else 0 end) jffs"
                    sSQL = sSQL & ",sum(case when d.GDCRDBI='D' then  0 else d.GDAMOUNT end) dffs"

                    sSQL = sSQL & " FROM " & fn_TBName("Fin_GLDTL d")
                    ' Only journal lines of batches with status 'P' are counted in this branch.
                    sSQL = sSQL & " inner join Fin_GLBATCH v on v.GBATCHNO=d.GDBTCHNO and v.GBSTATUS = 'P'"
                    ' The two dates are put in ascending order so the BETWEEN range is valid
                    ' whichever one is later.
                    If sEndDate > sBegDate Then
                        sSQL = sSQL & " WHERE d.GDTRNDTE between convert(datetime,'" & sBegDate & "')"
                        sSQL = sSQL & " and convert(datetime,'" & sEndDate & "')"
                    Else
                        sSQL = sSQL & " WHERE d.GDTRNDTE between convert(datetime,'" & sEndDate & "')"
                        sSQL = sSQL & " and convert(datetime,'" & sBegDate & "')"
                    End If
                    sSQL = sSQL & " and d.GDACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " group by GDACTNO"
                    sSQL = sSQL & " ) p on p.GDACTNO = convert(varchar(20),m.GMACTNO)"
                    sSQL = sSQL & " WHERE m.GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.GDACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))

                    '追加借贷发生数
                    sSQL = sSQL & " Union all "
                    ' The second half supplies debit and credit totals from the period's first
                    ' transaction date through its calendar end date.
                    sSQL = sSQL & " select " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.GDACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc)) & " km"
                    sSQL = sSQL & "," & i & " qj"
                    sSQL = sSQL & ",0 qcje"
                    sSQL = sSQL & ",0 qcsl"
                    sSQL = sSQL & ",sum(isnull(jffs,0)) jffs"
                    sSQL = sSQL & ",sum(isnull(dffs,0)) dffs"
                    sSQL = sSQL & ",0 jfsl"
                    sSQL = sSQL & ",0 dfsl"
                    sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER m")
                    sSQL = sSQL & " full join ("
                    sSQL = sSQL & " select d.GDACTNO"

                    sSQL = sSQL & ",sum(case when d.GDCRDBI='D' then d.GDAMOUNT  else 0 end) jffs"
                    sSQL = sSQL & ",sum(case when d.GDCRDBI='D' then  0 else d.GDAMOUNT end) dffs"

                    sSQL = sSQL & " FROM " & fn_TBName("Fin_GLDTL d")
                    sSQL = sSQL & " inner join Fin_GLBATCH v on v.GBATCHNO=d.GDBTCHNO and v.GBSTATUS = 'P'"
                    sSQL = sSQL & " WHERE d.GDTRNDTE between convert(datetime,'" & sBegDate & "')"
                    sSQL = sSQL & " and convert(datetime,'" & sPeriod & "')"
                    sSQL = sSQL & " and d.GDACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " group by GDACTNO"
                    sSQL = sSQL & " ) p on p.GDACTNO = convert(varchar(20),m.GMACTNO)"
                    sSQL = sSQL & " WHERE m.GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.GDACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc)) & "  ) vbook"
                    sSQL = sSQL & " group By km ,qj"
                    sSQL = sSQL & " Order By 1 ,2"
                Else
                    ' Otherwise the opening balance is derived from the master balance by undoing
                    ' or redoing the batch movements between period i and the posting month.
                    sSQL = " select km ,qj, sum(qcje),sum(qcsl),sum(jffs),sum(dffs),sum(jfsl),sum(dfsl) "
                    sSQL = sSQL & " from ( "
                    sSQL = sSQL & " select " & xSQL_SubString(m_DataBaseType, "isnull(p.MST_ACT_NO,m.GMACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc)) & " km "
                    sSQL = sSQL & "," & i & " qj"
                    ' If posting is later than the period start, net movements posted since are
                    ' subtracted; if it is earlier, the missing movements are added.
                    If sEndDate > sBegDate Then
                        sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)-isnull(jffs-dffs,0)) qcje"
                    Else
                        sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)+isnull(jffs-dffs,0)) qcje"
                    End If

                    sSQL = sSQL & " ,0 qcsl,0 jffs,0 dffs,0 jfsl,0 dfsl "
                    sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER m")

                    sSQL = sSQL & " full join ( "
                    sSQL = sSQL & " Select  MST_ACT_NO"

                    sSQL = sSQL & " ,sum(case when DBCR_IND='D' then TRANS_AMT else 0 end) jffs"
                    sSQL = sSQL & " ,sum(case when DBCR_IND='C' then TRANS_AMT else 0 end) dffs"

                    sSQL = sSQL & " FROM " & fn_TBName("GL_BATCHDETAILSEQN")
                    sSQL = sSQL & " WHERE MST_ACT_NO  like '" & fn_SQLValue(m_PK_Corp) & "%' And  BATCH_STAT <> 'D' "
                    ' Year and period windows stand in for the date range, taking the posting
                    ' month as a period number: for CurYear Y, period 3 and posting in month 7 of
                    ' Y, only periods 3 to 6 of Y are rolled back.
                    If sEndDate > sBegDate Then
                        sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                        sSQL = sSQL & " and PERIOD_NO <" & Month(CDate(sEndDate))
                        If Year(CDate(sEndDate)) = CurYear Then
                            sSQL = sSQL & " and PERIOD_NO> " & i - 1
                        End If
                        sSQL = sSQL & " ) "
                        sSQL = sSQL & " or (FISCAL_YR between " & CurYear + 1 & "  and " & Year(CDate(sEndDate)) - 1 & ")"
                        sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO >" & i - 1
                        If Year(CDate(sEndDate)) = CurYear Then
                            sSQL = sSQL & " and PERIOD_NO<" & Month(CDate(sEndDate))
                        End If
                        sSQL = sSQL & "))"
                    Else
                        ' Reverse case: with posting in month 2 of CurYear and period 5, periods 2
                        ' to 4 are added to the master balance.
                        sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                        sSQL = sSQL & " and PERIOD_NO >" & Month(CDate(sEndDate)) - 1
                        If Year(CDate(sEndDate)) = CurYear Then
                            sSQL = sSQL & " and PERIOD_NO< " & i
                        End If
                        sSQL = sSQL & " ) "
                        sSQL = sSQL & " or (FISCAL_YR between " & Year(CDate(sEndDate)) + 1 & "  and " & CurYear - 1 & ")"
                        sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO <" & i
                        If Year(CDate(sEndDate)) = CurYear Then
                            sSQL = sSQL & " and PERIOD_NO>" & Month(CDate(sEndDate)) - 1
                        End If
                        sSQL = sSQL & "))"
                    End If

                    sSQL = sSQL & " group by MST_ACT_NO"
                    sSQL = sSQL & " ) p "
                    sSQL = sSQL & " on p.MST_ACT_NO = convert(varchar(20),m.GMACTNO) "
                    sSQL = sSQL & " WHERE m.GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "isnull(p.MST_ACT_NO,m.GMACTNO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                    sSQL = sSQL & " Union all"

                    ' This half adds the period's own debit and credit totals per account segment
                    ' from batches not marked 'D'.
                    sSQL = sSQL & " select  km"
                    sSQL = sSQL & ", " & i & " qj"
                    '借贷方发生额
                    sSQL = sSQL & ",0 qcje,0 qcsl,jffs,"
                    sSQL = sSQL & " dffs,0 jfsl,0 dfsl "
                    sSQL = sSQL & " FROM"
                    sSQL = sSQL & " ( "
                    sSQL = sSQL & " SELECT " & xSQL_SubString(m_DataBaseType, "MST_ACT_NO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc)) & " km"
                    sSQL = sSQL & " ,sum(case when DBCR_IND='D' then TRANS_AMT else 0 end) jffs"
                    sSQL = sSQL & " ,sum(case when DBCR_IND='C' then TRANS_AMT else 0 end) dffs"
                    sSQL = sSQL & " FROM  " & fn_TBName("GL_BATCHDETAILSEQN")

                    sSQL = sSQL & " WHERE MST_ACT_NO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                    sSQL = sSQL & " And FISCAL_YR =  " & CurYear
                    sSQL = sSQL & " and BATCH_STAT <> 'D' "
                    sSQL = sSQL & " And PERIOD_NO= " & i
                    sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "MST_ACT_NO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                    sSQL = sSQL & " ) p "
                    sSQL = sSQL & " )vbook"
                    sSQL = sSQL & " group by km ,qj"
                    sSQL = sSQL & " order by 1,2"
                End If

                ' The BegPeriod export is made with the flag False and every later period with
                ' True, all into the same balance file type.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile _
                        (sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
                        GoTo ErrHand
                    End If
                Else

                    If Not mExportClass.xExport_ToFile _
                        (sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        mFormInfo.MyP8Client, sSQL, pAvi, True, 1, "") Then
                        GoTo ErrHand
                    End If
                End If

            Next

            ' The progress bar advances once after all months, not once per month.
            If pAvi.xStoped Then GoTo ErrHand
            pAvi.xAddStep()
        Else
            '期间汇总表
            If sBegDate = sEndDate Then
                ' Summary mode with no gap between period start and posting: master balances per
                ' account segment with NULL project columns, followed by per-account rows carrying
                ' their parent prefix.
                sSQL = "select " & xSQL_SubString(m_DataBaseType, "GMACTNO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",NULL TCODE" & i
                Next
                sSQL = sSQL & ",sum(GMACTBAL)"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER")
                sSQL = sSQL & " WHERE GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "GMACTNO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))

                sSQL = sSQL & " union all"
                sSQL = sSQL & " select " & xSQL_SubString(m_DataBaseType, "GMACTNO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                ' The parent prefix is the account number up to the end of the segment before A;
                ' mask BB-AAAA gives iAcc 1 and iEnd(0) 2, so left(GMACTNO,2). This needs iAcc to
                ' be at least 1.
                sSQL = sSQL & ",left(GMACTNO," & vMask.iEnd(vMask.iAcc - 1) & ")"
                sSQL = sSQL & ",GMACTBAL"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER")
                sSQL = sSQL & " WHERE GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
            Else
                ' Same two-part shape as above, but every balance is first adjusted by the batch
                ' movements between BegPeriod and the posting month.
                sSQL = "select " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.MST_ACT_NO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",NULL TCODE" & i
                Next
                If sEndDate > sBegDate Then
                    sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)-isnull(jffs-dffs,0))"
                Else
                    sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)+isnull(jffs-dffs,0))"
                End If
                sSQL = sSQL & ",0"
                sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER m")
                sSQL = sSQL & " full join ("
                sSQL = sSQL & " Select  MST_ACT_NO"

                sSQL = sSQL & " ,sum(case when DBCR_IND='D' then TRANS_AMT else 0 end) jffs"
                sSQL = sSQL & " ,sum(case when DBCR_IND='C' then TRANS_AMT else 0 end) dffs"

                sSQL = sSQL & " FROM " & fn_TBName("GL_BATCHDETAILSEQN")
                sSQL = sSQL & " WHERE MST_ACT_NO  like '" & fn_SQLValue(m_PK_Corp) & "%' And  BATCH_STAT <> 'D' "
                If sEndDate > sBegDate Then
                    sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                    sSQL = sSQL & " and PERIOD_NO <" & Month(CDate(sEndDate))
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO> " & BegPeriod - 1
                    End If
                    sSQL = sSQL & " ) "
                    sSQL = sSQL & " or (FISCAL_YR between " & CurYear + 1 & "  and " & Year(CDate(sEndDate)) - 1 & ")"
                    sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO >" & BegPeriod - 1
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO<" & Month(CDate(sEndDate))
                    End If
                    sSQL = sSQL & "))"
                Else
                    sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                    sSQL = sSQL & " and PERIOD_NO >" & Month(CDate(sEndDate)) - 1
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO< " & BegPeriod
                    End If
                    sSQL = sSQL & " ) "
                    sSQL = sSQL & " or (FISCAL_YR between " & Year(CDate(sEndDate)) + 1 & "  and " & CurYear - 1 & ")"
                    sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO <" & BegPeriod
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO>" & Month(CDate(sEndDate)) - 1
                    End If
                    sSQL = sSQL & "))"
                End If

                sSQL = sSQL & " group by MST_ACT_NO"
                sSQL = sSQL & " ) p "
                sSQL = sSQL & " on p.MST_ACT_NO = convert(varchar(20),m.GMACTNO) "
                sSQL = sSQL & " WHERE m.GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.MST_ACT_NO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))

                sSQL = sSQL & vbCrLf & " union all" & vbCrLf
                sSQL = sSQL & " select " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.MST_ACT_NO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                sSQL = sSQL & ",left(isnull(m.GMACTNO,p.MST_ACT_NO)," & vMask.iEnd(vMask.iAcc - 1) & ")"
                If sEndDate > sBegDate Then
                    sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)-isnull(jffs-dffs,0))"
                Else
                    sSQL = sSQL & ",sum(isnull(m.GMACTBAL,0)+isnull(jffs-dffs,0))"
                End If

                sSQL = sSQL & ",0"
                sSQL = sSQL & " FROM " & fn_TBName("Fin_GLMASTER m")
                sSQL = sSQL & " full join ("
                sSQL = sSQL & " Select  MST_ACT_NO"

                sSQL = sSQL & " ,sum(case when DBCR_IND='D' then TRANS_AMT else 0 end) jffs"
                sSQL = sSQL & " ,sum(case when DBCR_IND='C' then TRANS_AMT else 0 end) dffs"

                sSQL = sSQL & " FROM " & fn_TBName("GL_BATCHDETAILSEQN")
                sSQL = sSQL & " WHERE MST_ACT_NO  like '" & fn_SQLValue(m_PK_Corp) & "%' And  BATCH_STAT <> 'D' "
                If sEndDate > sBegDate Then
                    sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                    sSQL = sSQL & " and PERIOD_NO <" & Month(CDate(sEndDate))
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO> " & BegPeriod - 1
                    End If
                    sSQL = sSQL & " ) "
                    sSQL = sSQL & " or (FISCAL_YR between " & CurYear + 1 & "  and " & Year(CDate(sEndDate)) - 1 & ")"
                    sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO >" & BegPeriod - 1
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO<" & Month(CDate(sEndDate))
                    End If
                    sSQL = sSQL & "))"
                Else
                    sSQL = sSQL & " and ((FISCAL_YR=" & Year(CDate(sEndDate))
                    sSQL = sSQL & " and PERIOD_NO >" & Month(CDate(sEndDate)) - 1
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO< " & BegPeriod
                    End If
                    sSQL = sSQL & " ) "
                    sSQL = sSQL & " or (FISCAL_YR between " & Year(CDate(sEndDate)) + 1 & "  and " & CurYear - 1 & ")"
                    sSQL = sSQL & " or (FISCAL_YR=" & CurYear & " and PERIOD_NO <" & BegPeriod
                    If Year(CDate(sEndDate)) = CurYear Then
                        sSQL = sSQL & " and PERIOD_NO>" & Month(CDate(sEndDate)) - 1
                    End If
                    sSQL = sSQL & "))"
                End If

                sSQL = sSQL & " group by MST_ACT_NO"
                sSQL = sSQL & " ) p "
                sSQL = sSQL & " on p.MST_ACT_NO = convert(varchar(20),m.GMACTNO) "
                sSQL = sSQL & " WHERE m.GMACTNO like '" & fn_SQLValue(m_PK_Corp) & "%'"
                sSQL = sSQL & " group by " & xSQL_SubString(m_DataBaseType, "isnull(m.GMACTNO,p.MST_ACT_NO)", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
                sSQL = sSQL & " ,left(isnull(m.GMACTNO,p.MST_ACT_NO)," & vMask.iEnd(vMask.iAcc - 1) & ")"

            End If

            ' Sorts by account segment and then by each project column; with iMaxProjectCount 1
            ' this gives "Order By 1,2".
            sSQL = sSQL & " Order By 1"
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & "," & i + 1
            Next

            If Not mExportClass.xExport_ToFile _
                (sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                GoTo ErrHand
            End If

            If pAvi.xStoped Then GoTo ErrHand
            pAvi.xAddStep()

        End If

        Return True
ErrHand:
    End Function

    ''' <summary>
    ''' Tran Voucher
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 添加起止期间
    ''' </remarks>
    Private Function OnTranGLVoucher() As Boolean
        ' Exports one row per batch detail line of CurYear within BegPeriod to EndPeriod,
        ' excluding status 'D', with split account segments and separate debit and credit amounts.
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "SELECT BATCH_NO"
        sSQL = sSQL & ",TRANS_DATE"
        sSQL = sSQL & ",PERIOD_NO"
        sSQL = sSQL & ",BATCH_SRCE"
        sSQL = sSQL & ",BATCH_NO"
        '核算项目
        sSQL = sSQL & ",0"
        ' The account segment and its parent prefix come from vMask exactly as in the balance
        ' export, so both files use the same account keys.
        sSQL = sSQL & "," & xSQL_SubString(m_DataBaseType, "MST_ACT_NO", vMask.iBeg(vMask.iAcc), vMask.iLen(vMask.iAcc))
        sSQL = sSQL & ",left(MST_ACT_NO," & vMask.iEnd(vMask.iAcc - 1) & ")"
        sSQL = sSQL & ",isnull(BATCH_DESC,'') + isnull(TRANS_DESC,'')"
        sSQL = sSQL & ",case when DBCR_IND='D' then TRANS_AMT else 0 end "
        sSQL = sSQL & ",case when DBCR_IND='C' then TRANS_AMT else 0 end "
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        ' The user name is looked up per line from FS_UserAccess by the line's USER_ID.
        sSQL = sSQL & ",(select UserName from " & fn_TBName("FS_UserAccess") & " where UserID = USER_ID)"
        sSQL = sSQL & " FROM " & fn_TBName("GL_BATCHDETAILSEQN")
        sSQL = sSQL & " WHERE MST_ACT_NO like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " And FISCAL_YR = '" & CurYear & "'"
        sSQL = sSQL & " and BATCH_STAT <> 'D'"
        sSQL = sSQL & " And PERIOD_NO between " & BegPeriod & " And " & EndPeriod
        ' Lines are ordered by period, batch source, batch number and sequence, which keeps each
        ' batch's lines together.
        sSQL = sSQL & " order by PERIOD_NO,BATCH_SRCE"
        sSQL = sSQL & " ,1,BATCH_SEQN"


        If Not mExportClass.xExport_ToFile _
          (sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
          mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    ''' <summary>
    ''' Do AnyThing after tran some file data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrHand
        OnMyTranProc = False

        ' Year, periods, export path and export list are reloaded from the shared globals at the
        ' start of every batch.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first; its period count is EndPeriod - BegPeriod + 1, so
        ' periods 1 to 12 give 12.
        If Not mExportClass.xExportDefineFile _
            (m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
            iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' The steps run in this order, and a step that returns False ends the export there.
        ' OnTranGLBal and OnTranGLVoucher use iMaxProjectCount, which starts at 1.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not Me.OnTranPeriod() Then Exit Function  '期间信息
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not Me.OnTranProjectType() Then Exit Function '导入科目序列
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not Me.OnTranProject() Then Exit Function    '导入核算项目
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not Me.OnTranAccount() Then Exit Function  '导入科目信息
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not Me.OnTranGLBal() Then Exit Function    '导入试算平衡表
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not Me.OnTranGLVoucher() Then Exit Function '导入凭证
            End If
        End If

        mExportClass.OnExportOK()
        Return True
ErrHand:
        ' Errors raised inside the steps are written to the export log and the function returns
        ' False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Validate Info is Export
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the user's list of selected export file types contains type i.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#Region "  private function "
    ''' <summary>
    ''' Reads CompnyName from the CINF table of database DB on a separate client that uses the
    ''' current connection string; returns "" when the value is empty or the query fails.
    ''' </summary>
    Private Function GetCompanyName(ByVal DB As String) As String
        On Error GoTo ErrHand

        Dim m_GetCompanyDBClient As New CommLib.P8Client(m_DataBaseType)

        GetCompanyName = ""

        Dim sSQL As String = "SELECT CompnyName "
        ' Closing brackets in the name are doubled so it stays one bracketed identifier: a]b
        ' becomes [a]]b].
        sSQL = sSQL & " from [" & Replace(DB, "]", "]]") & "].dbo.CINF"

        m_GetCompanyDBClient.ConnectionString = mFormInfo.MyP8Client.ConnectionString
        m_GetCompanyDBClient.CommandText = sSQL
        Dim sCompany As String = xFormat(m_GetCompanyDBClient.GetValue.ToString, clsComm.iDataFormat.iDate)
        If sCompany <> "" Then
            Return sCompany
        Else
            Return GetCompanyName
        End If

ErrHand:
        Return GetCompanyName

    End Function

    ''' <summary>
    ''' 设置表名
    ''' </summary>
    ''' <param name="sTableName">表名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' On Oracle the name is prefixed with m_DBName; otherwise it is returned unchanged, so
        ' "Fin_GLMASTER m" keeps its alias because callers pass the alias inside the name.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = m_DBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' 转义SQL字符串中的单引号
    ''' </summary>
    ''' <param name="sValue">字符串值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_SQLValue(ByVal sValue As String) As String
        ' Doubles single quotes so a value can sit inside a quoted SQL literal: a'b becomes a''b.
        Return Replace(sValue, "'", "''")
    End Function


    ''' <summary>
    ''' 获取科目代码设置
    ''' </summary>
    ''' <param name="vMask"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_OnGetAccountMask(ByRef vMask As T_Mask) As Boolean
        ' Reads AccountMask from FS_GLConfig and splits it into letter runs; "AAAA-BB" gives run A
        ' at 1-4 and run B at 6-7, with iCount 2 and iAcc 0.
        On Error GoTo ErrHand
        fn_OnGetAccountMask = False
        Dim sCate As String = ""
        Dim i As Long
        Dim sSQL As String
        Dim mClient As New CommLib.P8Client(m_DataBaseType)
        mClient.ConnectionString = m_sConn
        sSQL = "select AccountMask from " & fn_TBName("FS_GLConfig")
        mClient.CommandText = sSQL

        ' The arrays are reset to a single slot before parsing, so an empty mask leaves iCount at
        ' 0 and returns True.
        vMask.iCount = 0
        ReDim vMask.iBeg(0)
        ReDim vMask.iEnd(0)
        ReDim vMask.iLen(0)
        ReDim vMask.sCate(0)
        vMask.sMask = CStr(mClient.GetValue)
        vMask.sMask = UCase(Trim(vMask.sMask))

        sCate = ""
        For i = 1 To Len(vMask.sMask)
            Select Case Mid(vMask.sMask, i, 1)
                Case "A" To "Z"
                    ' A new run starts only when the letter changes, so non-letters between equal
                    ' letters join one run: "AA-AA" yields a single A run from 1 to 5 with length
                    ' 5.
                    If sCate <> Mid(vMask.sMask, i, 1) Then
                        sCate = Mid(vMask.sMask, i, 1)
                        ReDim Preserve vMask.iBeg(vMask.iCount)
                        ReDim Preserve vMask.iEnd(vMask.iCount)
                        ReDim Preserve vMask.iLen(vMask.iCount)
                        ReDim Preserve vMask.sCate(vMask.iCount)
                        vMask.sCate(vMask.iCount) = sCate
                        vMask.iBeg(vMask.iCount) = i
                        ' iAcc is set only when an A run is found; with no A in the mask it keeps
                        ' its earlier value.
                        If sCate = "A" Then vMask.iAcc = vMask.iCount
                        vMask.iCount = vMask.iCount + 1
                    End If
                    vMask.iEnd(vMask.iCount - 1) = i
                    ' Length is recomputed at every letter, so it always spans from the run's
                    ' start to its last letter.
                    vMask.iLen(vMask.iCount - 1) = (i - vMask.iBeg(vMask.iCount - 1)) + 1
                Case Else
            End Select
        Next
        ' Errors skip this line and the function returns False, which OnLoadCorp reports as lost
        ' organisation information.
        Return True
ErrHand:
    End Function

    ''' <summary>
    ''' 返回起始日期
    ''' </summary>
    ''' <param name="iYear">年度</param>
    ''' <param name="iPeriod">期间</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_BegDate(ByVal iYear As Long, ByVal iPeriod As Long) As String

        'Get End Date
        Dim sSQL As String = ""
        ' Finds the earliest transaction date of one period among this organisation's batch lines
        ' not marked 'D'.
        sSQL = " select min(TRANS_DATE)"
        sSQL = sSQL & " FROM " & fn_TBName("GL_BATCHDETAILSEQN")
        sSQL = sSQL & " WHERE MST_ACT_NO like '" & fn_SQLValue(m_PK_Corp) & "%'"
        sSQL = sSQL & " And FISCAL_YR = '" & iYear & "'"
        sSQL = sSQL & " and BATCH_STAT <> 'D'"
        sSQL = sSQL & " And PERIOD_NO = " & iPeriod

        Dim m_enDDateDBClient As New CommLib.P8Client(m_DataBaseType)
        Dim sEndDate As String
        m_enDDateDBClient.ConnectionString = m_sConn
        m_enDDateDBClient.CommandText = sSQL
        sEndDate = xFormat(m_enDDateDBClient.GetValue, iDataFormat.iDate)
        ' A period with no transactions falls back to January 1 of iYear, written as the year
        ' followed by "-01-01".
        If sEndDate = "" Then
            sEndDate = iYear & "-01-01"
        End If

        Return sEndDate

    End Function

    ''' <summary>
    ''' 记录期末日期
    ''' </summary>
    ''' <param name="iYear">会计年度</param>
    ''' <param name="iPeriod">期间</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_EndDate(ByVal iYear As Long, ByVal iPeriod As Long) As String
        ' Returns the calendar end date of period iPeriod, using the same MMDDYY-to-YYMMDD
        ' conversion as OnTranPeriod; the year filter comes from CurYear.
        Dim i As Long
        'Get End Date
        Dim sSQL As String = "select convert(datetime,right(EndDate,2) + left(EndDate,2)+substring(EndDate,3,2),12)"
        sSQL = sSQL & " From ("
        sSQL = sSQL & " select p.FiscalPeriod"
        sSQL = sSQL & ",case "
        For i = 1 To 13
            sSQL = sSQL & " when p.FiscalPeriod = " & i & " then c.Period" & (i - 1) & "EndDate"
        Next
        sSQL = sSQL & " else null end BegDate"
        sSQL = sSQL & ",case "
        For i = 1 To 13
            sSQL = sSQL & " when p.FiscalPeriod = " & i & " then c.Period" & (i) & "EndDate"
        Next
        sSQL = sSQL & " else null end EndDate"
        sSQL = sSQL & " from  " & fn_TBName("FS_FiscalCalendarConfig c")
        sSQL = sSQL & " inner join " & fn_TBName("FS_GLFiscalPeriod p") & " on p.FiscalYear=c.FiscalYear"
        sSQL = sSQL & " where p.FiscalYear ='" & CurYear & "' and p.FiscalPeriod=" & iPeriod
        sSQL = sSQL & " and p.FiscalPeriod > 0"
        sSQL = sSQL & " ) p"

        Dim m_enDDateDBClient As New CommLib.P8Client(m_DataBaseType)

        m_enDDateDBClient.ConnectionString = m_sConn
        m_enDDateDBClient.CommandText = sSQL

        Return Trim(m_enDDateDBClient.GetValue)

    End Function

#End Region

End Class
