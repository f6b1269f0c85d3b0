' Builds a tree of SQL Server databases and their account rows, then exports the checked accounts'
' periods, account codes, balances and voucher lines to files through mExportClass. OnLoadTree
' fills the tree from OnLoadDB and OnLoadAcct, and selecting an account node loads that database's
' year range and month list from PZ_NO. OnTranProc creates the progress object, and GetNode walks
' the tree so that each checked account leaf goes through iniTranPar, which points the shared
' client at that database and calls OnTranBatch. OnMyTranProc writes the define file first and
' then runs the enabled export steps in a fixed order, adding one progress step per success. Many
' methods share m_Curdbname, m_sConn and mFormInfo.MyP8Client, so each one rebuilds or reuses the
' connection string before it sets its query.
Option Explicit On
Imports p8Form.clsProStep
Imports CommLib.clsComm
Imports System.Windows.Forms
Imports SysProg.Common
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports p8Form.clsProStepExpand

Public Class LedgerExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Configuration handed to the base form in OnP8Start; its MyP8Client runs every query in this
    ''' class, and TranPgr holds the progress object.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    
    Private m_sFile As String = ""
    ''' <summary>
    ''' Account row taken from a tree node; column 1 is the database name that OnLoadAcct selects as
    ''' a literal, and OnMyTranProc falls back to it.
    ''' </summary>
    Private vAcct As System.Data.DataRow
    ''' <summary>
    ''' Created in OnTranProc; the export steps call it without a null check, so it must exist
    ''' before they run.
    ''' </summary>
    Private pAvi As clsProgress
    ''' <summary>
    ''' Number of periods passed to the define file, computed in OnMyTranProc.
    ''' </summary>
    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod   '起始期间
    Private EndPeriod As Integer = iEndPeriod   '截至期间

    Private m_DataBaseType As DBExpand.eDataBaseType = eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Refreshed from mArrExportInfo at the start of each OnMyTranProc run, so the value set here
    ''' only matters before the first export.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc and passed to the account, opening-balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Last connection string built; OnLoadPeriod reuses it without rebuilding, so OnLoadYear must
    ''' have set it first.
    ''' </summary>
    Private m_sConn As String
    Private sVersion As String

    Private BegDate As String
    Private EndDate As String

    ''' <summary>
    ''' Current database name, shared by OnLoadAcct, OnLoadYear, iniTranPar and OnMyTranProc;
    ''' OnLoadTree and iniTranPar assign it before those calls read it.
    ''' </summary>
    Private m_Curdbname As String
    Private GetZTDB As String

    ''' <summary>
    ''' The base is called once with Nothing and again after mFormInfo is set up: data comes from a
    ''' database, only the finance export info is offered, and SQL Server is the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''''' <summary>
    ''''' 要返回的结构：ArrayList，返回元素的个数等于IntArrDataBaseType.length,
    ''''' 每个元素的结构为DataTable，第一个DataTable 存储数据库名称，其他DataTable 存储从第二行开始存储每个库中的结构;
    ''''' </summary>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Overrides Function OnP8Search() As ArrayList
        ' No search is done here; the list comes back empty whatever server is chosen.
        Return New ArrayList
    End Function


    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_
        ' Returns False on every call, so automatic search never starts from this form.
        Return False
err_:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' The dbname argument is ignored; the base receives a one-element list holding m_sFile
        ' instead.
        Dim arrFile As New ArrayList
        arrFile.Add(m_sFile)
        MyBase.OnTranTableProc(arrFile, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' When input checking fails the function ends with its default result, False, before any
        ' progress object is made.
        If OnCheckInput = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As clsProStep
        vProStep = New clsProStep(Me)
        ' The progress bar's step count comes from clsProStep.OnGetSetp, which should match the
        ' steps that later call xAddStep.
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        ' Runs the export for each checked account leaf before OnTranBatchOK finishes the batch.
        GetNode(TVItems)

        OnTranBatchOK()
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_
        Dim iRow As Integer
        Dim iBegRow As Integer, iEndRow As Integer
        TVItems.Nodes.Clear()
        ' OnLoadDB returns a table with no rows on an empty server box, a failed lookup or an
        ' error, so the tree stays empty.
        Dim dt As DataTable = OnLoadDB()
        Dim acct As DataTable
        If dt.Rows.Count = 0 Then Exit Sub
        Dim iColIndex As Integer
        iBegRow = 0 : iEndRow = dt.Rows.Count - 1
        For iRow = iBegRow To iEndRow
            Dim n2, n3 As TreeNode
            n2 = TVItems.Nodes.Add(dt.Rows(iRow)(0))

            n2.Tag = dt.Rows(iRow).Item(0)
            ' Must be set before OnLoadAcct, which builds its connection and query from this name.
            m_Curdbname = CStr(dt.Rows(iRow).Item(0))

            acct = OnLoadAcct()
            ' Databases without account rows keep their top-level node but get no children.
            If IsNothing(acct) OrElse acct.Rows.Count = 0 Then Continue For
            acct.TableName = "AcctData"
            Dim iAcctRow As Integer

            For iAcctRow = 0 To acct.Rows.Count - 1
                n3 = n2.Nodes.Add(acct.Rows(iAcctRow)(0))
                ' The DataRow tag marks an account node; OnLoadTreeItem and GetNode test for it,
                ' while database nodes carry the name instead.
                n3.Tag = acct.Rows(iAcctRow)
            Next

            n2.Expand()

        Next

        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo err_
        MyBase.OnLoadTreeItem(Nothing)
        ' Only account nodes are handled; clicking a database node does nothing beyond the first
        ' base call.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(IIf(IsNothing(e.Tag), "", e.Tag), DataRow)

            ' Text such as "A|B" gives the company name "B"; text without a bar is used whole
            ' after trimming.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            e.Nodes.Clear()

            ' OnLoadYear runs first because OnLoadPeriod reuses the connection string it builds.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            MyBase.OnLoadTreeItem(Nothing)
        End If

        Exit Sub
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Private Function OnLoadDB() As DataTable
        On Error GoTo err_
        Dim dt As New DataTable
        Dim arrDB As New ArrayList

        OnLoadDB = dt
        ' With no server entered, the empty table assigned above is the result.
        If Me.cobServer.Text = "" Then Exit Function

        ' bolConWithServer chooses between connecting by server name and by IP, instance and port;
        ' either way the connection targets master so the databases can be listed.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The first element of the returned list is read as the table of database names.
        arrDB = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "T_SYSTEM", 0)
        dt = CType(arrDB(0), DataTable)
        ' When no database is found, a message is shown and the empty table assigned at the start
        ' is returned, not the lookup result.
        If dt.Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        Else
            Return dt
        End If

        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Function OnLoadAcct() As DataTable
        On Error GoTo err_
        Dim dt As DataTable = Nothing
        ' Nothing is returned for an empty database name, a query with no rows, or an error, which
        ' is why OnLoadTree tests IsNothing.
        OnLoadAcct = dt

        If m_Curdbname = "" Then Exit Function
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim slist As String
        slist = "select FVALUE"
        ' The database name goes into the query as a string literal with single quotes doubled, so
        ' ab'c becomes 'ab''c'; that literal becomes column 1 of the account row.
        slist = slist & ",'" & Replace(m_Curdbname, "'", "''") & "'"
        slist &= " from T_SYSTEM where FKEY='ZTNAME'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = slist

        dt = mFormInfo.MyP8Client.GetDataTable()

        ' Only the ZTNAME row of T_SYSTEM is read, so each database yields as many account nodes
        ' as it has such rows.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该数据库帐套信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Return dt
        End If

        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function GetNode(ByVal e) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            ' A checked leaf with a DataRow tag is exported; any other node is searched
            ' recursively, so checked accounts under unchecked databases are still found.
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        ' The parent node's text is the database name added by OnLoadTree.
        m_Curdbname = e.Parent.Text
        If m_Curdbname = "" Then Exit Function

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The shared client now points at this account's database before the batch export starts.
        OnTranBatch()
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo err_
        MyBase.OnLoadYear(0, 0)
        Dim sql As String
        Dim iBegYear As Integer
        Dim iEndYear2 As Integer

        If m_Curdbname = "" Then Exit Function
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' Reads the first and last voucher years in PZ_NO; one row is expected, giving the year
        ' range for the base form.
        sql = "select distinct Year(min(rq)),Year(max(rq)) "
        sql &= " from PZ_NO"
        sql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = CInt(xFormat(dt.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0))
            iEndYear2 = CInt(xFormat(dt.Rows(0).Item(1), iDataFormat.iInteger, Nothing, 0))
        End If
        ' When no row comes back, both years stay 0 and the base receives 0 and 0.
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo err_
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim iRowCount As Integer, iColCount As Integer
        Dim iBegPeriod As Integer, iEndPeriod As Integer
        Dim iBegRow As Integer, iEndRow As Integer
        Dim iBegCol As Integer, iEndCol As Integer
        Dim arr As New ArrayList
        Dim sql As String
        Dim vValue As Object
        ' The period list is built for the first year of the range chosen in the form.
        CurYear = mFormInfo.iBegYear

        sql = "select min(month(rq)),"
        sql &= " max(month(rq)) "
        sql &= " from PZ_NO "
        sql &= " where year(rq) = " & CurYear
        sql &= " order by 1"

        ' Uses the connection string left by OnLoadYear for the same database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql

        vValue = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(vValue) OrElse vValue.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iBegPeriod = CInt(xFormat(vValue.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0))
            iEndPeriod = CInt(xFormat(vValue.Rows(0).Item(1), iDataFormat.iInteger, Nothing, 0))
        End If
        ' If vouchers span months 3 to 12, the list becomes "03", "04" up to "12"; with no row
        ' both bounds stay 0 and only "00" is added.
        For i = iBegPeriod To iEndPeriod
            arr.Add(Format(i, "00"))
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False

        ' A failed export and a stop both return False; xAddStep is only reached when the export
        ' succeeds and was not stopped.
        If mExportClass.xExportPeriod(Me.sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False

        ' The query text is empty, so what is exported depends entirely on the file type passed to
        ' xExport_ToFile.
        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        sql = "select DM,"
        sql &= "Name,"
        sql &= "IDKMFL,"
        ' Rows whose YEFX is '贷' export -1 and every other row exports 1; the fifth column is
        ' always 0.
        sql &= "case when YEFX='贷' then -1 else 1 end,"
        sql &= " 0"
        sql &= " from DM"
        sql &= " order by 1"
        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            Return True
        End If
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim iProjectCount As Integer
        Dim sql As String = ""
        OnTranGLBal = False

        ' OnIsZZGLBal chooses between exporting opening amounts with period movements and amounts
        ' and exporting opening amounts only.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sql = "SELECT B.DM"
            ' iProjectCount is not assigned in this method, so this column is the literal 0.
            sql &= ", " & iProjectCount
            sql &= ",A.QCJE "
            sql &= ",0"
            sql &= " ,byjfje"
            sql &= " ,bydfje"
            sql &= " ,byjfsl"
            sql &= " ,bydfsl"
            sql &= " from cw_balance A "
            sql &= " left join DM B on A.IDDM=B.IDDM "
            sql &= " where A.nf=" & CurYear
            ' With BegPeriod 1 and EndPeriod 3 this becomes "KJQJDM between 1 and 3", one balance
            ' row per code and period.
            sql &= " and KJQJDM between " & BegPeriod & " and " & EndPeriod
            ' The left join followed by "B.DM is not null" drops balance rows whose IDDM has no DM
            ' code.
            sql &= " and B.DM is not null and IDXMMX=0  order by 1,2"
            If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            sql = "select B.DM,"
            sql &= "A.QCJE,"
            sql &= "0 "
            sql &= " from cw_balance A "
            sql &= " left join DM B on A.IDDM=B.IDDM "
            sql &= " where A.nf="
            sql &= CurYear
            ' Only the start period is read here, so the file carries opening amounts for that
            ' period alone.
            sql &= " and KJQJDM=" & BegPeriod
            sql &= " and B.DM is not null and IDXMMX=0  order by 1"
            If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        Return True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = "select null,"
        sql &= "B.RQ,"
        sql &= "B.KJQJDM,"
        sql &= "'',"
        sql &= "[NO],"
        sql &= "'',"
        sql &= "C.DM,"
        sql &= "A.ZY,"
        sql &= "A.JFJE,"
        sql &= "A.DFJE,"
        sql &= "0,0,0 "
        ' Each voucher line is joined to its voucher header for date and period and to DM for its
        ' code; lines without a code are dropped by the filter below.
        sql &= " from pz A left join PZ_NO B on A.IDPZ_NO =B.IDPZ_NO "
        sql &= " left join DM C on A.IDDM =C.IDDM "
        sql &= " where YEAR(B.RQ)="
        sql &= CurYear
        sql &= " and B.KJQJDM between "
        sql &= BegPeriod
        sql &= " and "
        sql &= EndPeriod
        ' Ordered by date, then period, then the empty literal column, then voucher number, so
        ' lines of one voucher stay together.
        sql &= " AND C.DM is not null order by 2,3,4,5 "
        If mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err_
        OnMyTranProc = False
        ' Year, periods, path and export info are copied again from the shared values on every
        ' run, so changes made since the last run are picked up.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        Dim sSearch As String
        iMaxProjectCount = 0
        ' Periods 1 to 12 give 12; a start after the end gives zero or a negative count.
        lPeriodCount = EndPeriod - BegPeriod + 1

        ' When no database name was set, the one stored in the account row is used.
        If m_Curdbname = "" Then m_Curdbname = CStr(vAcct(1))

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file must succeed before any data file is written; a failure returns False
        ' with no other file created.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        ' A failed or stopped step stops the files after it, and False is returned.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only when its file type is listed in
            ' mclsExportFileType.mArrExportFileType.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached only after every enabled step succeeded, or when the finance export info is not
        ' selected.
        mExportClass.OnExportOK()
        Return True
err_:
        ' Any runtime error is written to the log under the export path, and the function returns
        ' False.
        clsFile.xWriteLogs(Me.sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Val turns the enum into a number before the membership test on the list of selected file
        ' types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
