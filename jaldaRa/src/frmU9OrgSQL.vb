' Exports financial data from a SQL Server database into export files through mExportClass:
' accounting periods, project segment types and their values, accounts, opening balances and
' vouchers. OnLoadTree builds a four-level tree with databases at level 0, languages at level 1,
' organization and set-of-books rows at level 2, and set-of-books names at level 3. OnTranProc
' starts a background worker that walks the checked level-3 leaves. For each leaf, iniTranPar
' points the m_PK_* fields and m_sConn at it and hands off to the base class's OnTranBatch.
' OnMyTranProc writes the define file and runs the export steps in a fixed order; the account,
' balance and voucher steps read the segment list that OnTranProject leaves in vObjects and
' iMaxProjectCount. Every query goes through the single mFormInfo.MyP8Client, whose connection
' string and command text are overwritten before each use, so the fields act as the current
' selection shared between methods.
Imports CommLib.clsComm

Public Class frmU9OrgSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings passed to the base form; its MyP8Client is the one database client that every
    ''' method in this form reuses.
    ''' </summary>
    Dim mFormInfo As p8Form.clsForm = New p8Form.clsForm

    ''' <summary>
    ''' Only read by OnTranTableProc, and nothing in this form assigns it after initialization.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' DataRow tag of the last level-3 node chosen, set by iniTranPar and OnLoadTreeItem.
    ''' </summary>
    Dim vAcct As System.Data.DataRow
    ''' <summary>
    ''' Created anew on each OnTranProc; every export step calls AddStep after a successful file and
    ''' checks Stoped, so a user stop ends that step with False.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' These start from the shared iCurYear/iBegPeriod/iEndPeriod and are copied again at the start
    ''' of OnMyTranProc, so each export uses the values current at that moment.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Refreshed from mArrExportInfo in OnMyTranProc; the export steps run only when it contains
    ''' the financial item.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of project segments found by OnTranProject; the account, balance and voucher queries
    ''' emit one column per segment, so 0 means no segment columns.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Rebuilt by several methods; OnLoadAcct, xGetobjects, fn_Check and OnMyTranProc reuse
    ''' whatever value was built last, so the call order decides which database they reach.
    ''' </summary>
    Dim m_sConn As String
    Dim m_DataConn As String
    Dim BegDate, EndDate As String
    Dim m_Curdbname As String
    ''' <summary>
    ''' Holds column 5 (c.Accountstructure) of the organization row, not an account code; it is
    ''' matched against keyflexfieldstru in the segment queries.
    ''' </summary>
    Dim m_PK_AccountCode As String = ""
    ''' <summary>
    ''' Set-of-books ID from column 0 of the organization row; OnLoadAcct treats an empty value as
    ''' "nothing to load".
    ''' </summary>
    Dim m_PK_SOB As String = ""
    ''' <summary>
    ''' Language code from column 0 of the language query, compared with the SysMLFlag columns to
    ''' pick translated names.
    ''' </summary>
    Dim m_PK_Lang As String = ""
    ''' <summary>
    ''' Organization ID from column 6 of the organization row, used only when a master-data table
    ''' has an Org column.
    ''' </summary>
    Dim m_PK_Org As String = ""
    ''' <summary>
    ''' Natural-account set of the current set of books, read in OnMyTranProc before the account and
    ''' balance steps use it.
    ''' </summary>
    Dim sNaSet As String = ""
    ''' <summary>
    ''' Two-dimensional array from ADO GetRows: vObjects(0, i) is segment NUMBER, (1, i) value-set
    ''' CODE, (2, i) value-set name.
    ''' </summary>
    Dim vObjects As Object
    Dim vProj As Object

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        ' Restricts the form to database collection from SQL Server and to the financial
        ' export-info item only.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}  '只有业务更新
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' 执行查询
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sSkipSQLList As New Hashtable
        Dim arr1 As New ArrayList
        Dim sSQL As String = ""


        Return arr1
    End Function
    ''' <summary>
    ''' 自动更新
    ''' </summary>
    ''' <remarks>如果自己的窗体要自动更新，需要重载这个函数，初始化接口上的查询条件，自动完成查询</remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo OnErr
Exit Function
OnErr:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrDBname As New ArrayList
        ' Replaces the incoming database list with a one-element list holding m_sFile before
        ' calling the base.
        arrDBname.Add(m_sFile)

        MyBase.OnTranTableProc(arrDBname, v)
    End Sub

    ''' <summary>
    ''' 执行更新
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        ' Input is validated and the transfer controls are disabled before any work starts;
        ' CompleteProc enables them again.
        If OnCheckInput() = False Then Return False
        EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' Sets the step count from the base class's ProgStepManage before the worker starts, so
        ' AddStep calls in the export steps advance a known total.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

        ' Always returns False at once, because the real outcome arrives later in CompleteProc.
        Return False

    End Function

    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Runs on the worker and visits every checked set-of-books leaf; each one triggers a
            ' full export through iniTranPar.
            GetNode(TVItems)

        Catch ex As System.Exception
            ' The message string becomes e.Result, which CompleteProc treats as failure; a clean
            ' run leaves Result as Nothing.
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A non-Nothing result means WorkProc caught an exception; OnTranBatchOK is called only
        ' when no error was recorded.
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()

    End Sub

    ''' <summary>
    ''' Recursive depth-first walk; e is typed Object so late binding can read Nodes from both the
    ''' TreeView and a TreeNode.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim fTran As Boolean = False
        For Each tn As TreeNode In e.Nodes
            ' Because AndAlso short-circuits, the Tag type is examined only for checked leaves at
            ' level 3, whose tags are DataRows; any other node is descended into.
            If tn.Checked AndAlso tn.Nodes.Count = 0 AndAlso tn.Level = 3 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                fTran = True
                iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next
        Return fTran
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ' The parent level-2 tag is an organization row from OnLoadCorp: column 0 set-of-books ID,
        ' column 5 account structure, column 6 organization ID.
        m_PK_SOB = e.Parent.Tag.Item(0)
        m_PK_AccountCode = e.Parent.Tag.Item(5)
        m_PK_Org = e.Parent.Tag.Item(6)
        sCompanyName = e.Parent.Text
        ' The level-0 tag is a database row whose column 2 is the database name, the same column
        ' OnLoadTree uses.
        m_Curdbname = e.Parent.Parent.Parent.Tag.Item(2)

        ' The connection comes from the server combo, or from IP, instance and port when
        ' bolConWithServer is False; OnLoadTree and the other loaders use the same rule.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.sCompanyName = sCompanyName
        ' Each checked leaf overwrites the shared fields just before its own OnTranBatch call, so
        ' every export sees only its own set of books.
        OnTranBatch()

    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' The tree starts from master to discover databases; the connection is switched to each
        ' database inside the loop.
        MyBase.OnLoadTree(Nothing)
        On Error GoTo OnErr
        Dim vItem As TreeNode, vLang As TreeNode, vCorp As TreeNode, vacct As TreeNode
        Dim i As Integer, j As Integer, k As Integer, m As Integer
        Dim sCorpID As String = ""
        Dim arr As System.Data.DataTable, arrCorp As System.Data.DataTable, arrLang As System.Data.DataTable, arr3 As System.Data.DataTable

        TVItems.Nodes.Clear()

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Only the first table of the result is used; for each database row, column 1 is the
        ' display text and column 2 the database name.
        arr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "Base_Organization", 1)(0)

        For i = 0 To arr.Rows.Count - 1  '帐套
            vItem = New TreeNode
            vItem.Text = arr.Rows(i)(1)
            vItem.Tag = arr.Rows(i)
            TVItems.Nodes.Add(vItem)
            ' Must be set before OnLoadLang and OnLoadCorp, which build m_sConn from it.
            m_Curdbname = arr.Rows(i)(2)
            arrLang = OnLoadLang()

            ' If OnLoadLang or OnLoadCorp returns Nothing, reading Rows raises an error and On
            ' Error jumps to OnErr, so loading stops with a message and the tree keeps only the
            ' nodes added so far.
            For j = 0 To arrLang.Rows.Count - 1 '语言
                vLang = New TreeNode
                vLang.Text = arrLang.Rows(j)(1)
                ' A language node's tag is only the code, while the other levels keep whole
                ' DataRows.
                vLang.Tag = arrLang.Rows(j)(0)
                vItem.Nodes.Add(vLang)
                m_PK_Lang = arrLang.Rows(j)(0)
                arrCorp = OnLoadCorp()


                For k = 0 To arrCorp.Rows.Count - 1
                    vCorp = New TreeNode
                    vCorp.Text = arrCorp.Rows(k)(2)
                    vCorp.Tag = arrCorp.Rows(k)
                    vLang.Nodes.Add(vCorp)
                    ' These must be set before OnLoadAcct, which filters by m_PK_SOB and
                    ' m_PK_Lang.
                    m_PK_SOB = arrCorp.Rows(k)(0)
                    m_PK_AccountCode = arrCorp.Rows(k)(5)
                    m_PK_Org = arrCorp.Rows(k)(6)
                    arr3 = OnLoadAcct()

                    ' An organization row with no name rows gets no level-3 child, so GetNode
                    ' cannot select it for transfer.
                    If IsNothing(arr3) OrElse arr3.Rows.Count = 0 Then
                    Else
                        arr3.TableName = "AcctData"
                        For m = 0 To arr3.Rows.Count - 1
                            vacct = New TreeNode
                            vacct.Text = arr3.Rows(m)(1)
                            vacct.Tag = arr3.Rows(m)
                            vCorp.Nodes.Add(vacct)

                        Next
                    End If
                Next
            Next
        Next

        OnSelectFristAcct(TVItems)
Exit Sub
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Private Function OnLoadLang() As System.Data.DataTable
        On Error GoTo OnErr
        Dim sSQL As String
        Dim arr As System.Data.DataTable = Nothing
        ' The function returns Nothing both on an empty result and on error, because it is preset
        ' here and reassigned only after the row check.
        OnLoadLang = arr

        sSQL = "select distinct a.Code"
        sSQL = sSQL & " ,b.Name"
        ' OnLoadTree reads only columns 0 and 1; the third, combined column is unused there.
        sSQL = sSQL & " ,a.Code + ' | ' + b.Name "
        sSQL = sSQL & " from Base_Language a "
        sSQL = sSQL & " left join Base_Language_Trl b on a.ID =b.ID "
        sSQL = sSQL & " order by a.Code DESC"

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        arr = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(arr) OrElse arr.Rows.Count = 0 Then Exit Function
        OnLoadLang = arr

Exit Function
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadCorp() As System.Data.DataTable
        On Error GoTo OnErr
        Dim sSQL As String
        Dim arr As System.Data.DataTable = Nothing
        OnLoadCorp = arr

        ' Column positions matter to callers: 0 set-of-books ID, 2 organization name (node text),
        ' 5 account structure, 6 organization ID.
        sSQL = "select c.ID,a.Code,b.Name,c.Code,d.Name,c.Accountstructure "
        sSQL = sSQL & ",a.id"
        sSQL = sSQL & " from Base_Organization a,Base_Organization_Trl b " & _
            ",BASE_SETOFBOOKS c,Base_SetofBooks_Trl  d"
        sSQL = sSQL & " Where a.ID = b.ID"
        sSQL = sSQL & " and a.ID = c.Org"
        sSQL = sSQL & " and c.ID =d.ID"
        ' Only the organization translation is filtered by language; "order by 2" sorts by
        ' organization code.
        sSQL = sSQL & " and b.SysMLFlag ='" & m_PK_Lang & "'"
        sSQL = sSQL & " order by 2"

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        arr = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(arr) OrElse arr.Rows.Count = 0 Then Exit Function
        OnLoadCorp = arr

Exit Function
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadAcct() As System.Data.DataTable
        On Error GoTo OnErr
        Dim sSQL As String
        Dim arr As System.Data.DataTable = Nothing
        OnLoadAcct = arr

        ' No set-of-books ID means no query; the caller then sees Nothing and adds no children.
        If m_PK_SOB = "" Then Exit Function
        sSQL = "select ID , Name  from BASE_SETOFBOOKS_TRL "
        ' The ID is concatenated unquoted as a number.
        sSQL = sSQL & " Where ID = " & m_PK_SOB
        sSQL = sSQL & " and SysMLFlag ='" & m_PK_Lang & "'"
        sSQL = sSQL & " order by 1"
        ' Reuses the m_sConn that OnLoadCorp just built for m_Curdbname, so this must run after
        ' OnLoadCorp in the same pass.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        arr = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(arr) OrElse arr.Rows.Count = 0 Then Exit Function
        OnLoadAcct = arr

Exit Function
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        MyBase.OnLoadTreeItem(Nothing)

        On Error GoTo OnErr
        ' Only set-of-books nodes (level 3) load years and periods.
        If e.Nodes.Count <> 0 OrElse e.Level <> 3 Then
        Else
            ' These assignments mirror iniTranPar; both must read the same parent and root
            ' columns.
            vAcct = e.Tag

            m_PK_SOB = e.Parent.Tag.Item(0)
            m_PK_AccountCode = e.Parent.Tag.Item(5)
            m_PK_Org = e.Parent.Tag.Item(6)
            sCompanyName = e.Parent.Text
            m_Curdbname = e.Parent.Parent.Parent.Tag.Item(2)


            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Both overrides ignore their arguments; years are queried first, then periods for the
            ' loaded year.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        End If
        MyBase.OnLoadTreeItem(Nothing)
Exit Sub
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' 载入年度明细
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo OnErr

        ' The base is first called with 0, 0 and then again with the queried range.
        MyBase.OnLoadYear(0, 0)

        MyBase.sCompanyName = sCompanyName
        ' An aggregate without GROUP BY yields exactly one row, with NULLs when nothing matches,
        ' so the Rows.Count branch fires only when GetDataTable returns Nothing.
        Dim sSQL As String = "select distinct min(year),max(year) from Base_SOBAccountingPeriod"
        sSQL = sSQL & " Where SetofBooks = '" & m_PK_SOB & "'"
        sSQL = sSQL & " and PeriodState <> 0 "
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim arr As DataTable = mFormInfo.MyP8Client.GetDataTable
        Dim iEYear As Integer
        Dim iBYear As Integer


        If IsNothing(arr) OrElse arr.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iBYear = xFormat(arr.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
            iEYear = xFormat(arr.Rows(0)(1), iDataFormat.iInteger, Nothing, 0)
        End If

        If iBYear <= 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        End If

        ' The base is called even after the warning, with whatever years were found (0 when none).
        MyBase.OnLoadYear(iBYear, iEYear)

Exit Function
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 会计期间
    ''' </summary>
    ''' <param name="arrPeriod">会计期</param>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo OnErr

        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String
        Dim arr1 As New ArrayList
        Dim vTemp As Object
        Dim i, iYear As Integer
        ' The year comes from mFormInfo.iBegYear rather than the argument; OnLoadTreeItem calls
        ' this right after OnLoadYear.
        iYear = mFormInfo.iBegYear
        sSQL = "select Code from Base_SOBAccountingPeriod"
        sSQL = sSQL & " where SetofBooks = '" & m_PK_SOB & "'"
        sSQL = sSQL & " and YEAR = '" & iYear & "'"
        sSQL = sSQL & " and PeriodState <> 0 "
        ' Drops period codes that SQL Server's ISNUMERIC rejects, keeping the same open-period
        ' rule (PeriodState <> 0) as OnLoadYear.
        sSQL = sSQL & " and isnumeric(Code)=1"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        vTemp = mFormInfo.MyP8Client.GetDataTable

        If Not IsNothing(vTemp) AndAlso vTemp.Rows.Count <> 0 Then

            For i = 0 To vTemp.Rows.Count - 1
                arr1.Add(vTemp.Rows(i).Item(0))
            Next
        Else
            ' An empty result is passed on as Nothing rather than an empty list.
            arr1 = Nothing
        End If
        MyBase.OnLoadPeriod(arr1)

Exit Function
OnErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        ' The stop check and AddStep run only after a successful export, so a failed export
        ' returns False without advancing progress.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then
        Else
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
            OnTranPeriod = True
        End If
    End Function
    ''' <summary>
    ''' 导出核算项目类型
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        sSQL = "Select distinct A.NUMBER,B1.NAME"
        sSQL = sSQL & " From dbo.Base_KeyFlexSegment A"
        sSQL = sSQL & " Left Join Base_ValueSetDef B On A.valuesetdef=B.ID"
        sSQL = sSQL & " Left Join Base_ValueSetDef_TRL B1 On (A.valuesetdef=B1.ID) AND (B1.SysMlFlag='" & m_PK_Lang & "')"
        ' Lists each segment of the set of books' account structure with its value-set name,
        ' leaving out value set 'NASet_1'; OnTranProject uses the same filter, so both files cover
        ' the same segments.
        sSQL = sSQL & " Where (A.keyflexfieldstru = " & m_PK_AccountCode & ")"
        sSQL = sSQL & " and B.CODE <> 'NASet_1'"
        sSQL = sSQL & " Order By A.NUMBER"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then
        Else
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
            OnTranProjectType = True
        End If
    End Function

    ''' <summary>
    ''' 导出核算项目
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = "Select distinct A.NUMBER,B.CODE,B1.NAME"
        sSQL = sSQL & " From dbo.Base_KeyFlexSegment A"
        sSQL = sSQL & " Left Join Base_ValueSetDef B On A.valuesetdef=B.ID"
        sSQL = sSQL & " Left Join Base_ValueSetDef_TRL B1 On (A.valuesetdef=B1.ID) AND (B1.SysMlFlag='" & m_PK_Lang & "')"
        sSQL = sSQL & " Where (A.keyflexfieldstru = " & m_PK_AccountCode & ")"
        sSQL = sSQL & " and B.CODE <> 'NASet_1'"
        sSQL = sSQL & " Order By A.NUMBER"
        ' Loads the segment list through ADO into vObjects and stores its row count; the later
        ' account, balance and voucher steps depend on both.
        iMaxProjectCount = xGetobjects(m_sConn, sSQL, vObjects)
        ' The exported SQL is the master-data union that sGetSQLString builds from the segment
        ' list, not the segment query itself.
        sSQL = sGetSQLString(iMaxProjectCount, vObjects)

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then
        Else
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranAccount = False

        sSQL = "Select distinct "
        sSQL = sSQL & " A.Code"
        sSQL = sSQL & " ,B.Name"
        ' Columns so far: code, name, first character of the code, and -1 for BalanceDirection 1
        ' or else 1.
        sSQL = sSQL & " ,LEFT(A.Code,1)"
        sSQL = sSQL & " ,case when A.BalanceDirection=1 then -1 else 1 end"

        ' Adds one column that counts the segments each account uses; with segments 2 and 3 it
        ' adds ",case when C.Segment2<>'0' then 1 else 0 end+case when C.Segment3<>'0' then 1 else
        ' 0 end".
        For i = 0 To iMaxProjectCount - 1
            If i = 0 Then
                sSQL = sSQL & ","
            Else
                sSQL = sSQL & "+"
            End If
            sSQL = sSQL & "case when C.Segment" & vObjects(0, i) & "<>'0' then 1 else 0 end"
        Next
        For i = 0 To iMaxProjectCount - 1
            ' Then one column per segment that holds the segment number as text when used, e.g.
            ' '2', else ''.
            sSQL = sSQL & ",case when C.Segment" & vObjects(0, i) & "<>'0' then '" & vObjects(0, i) & "' else '' end"
        Next
        sSQL = sSQL & " From dbo.CBO_NaturalAccount A"
        sSQL = sSQL & " Left Join dbo.CBO_NaturalAccount_Trl B"
        sSQL = sSQL & " On (A.id=B.id) And (B.SysMlFlag='" & m_PK_Lang & "')"
        sSQL = sSQL & " Left Join"
        ' Subquery C collapses this set of books' CBO_Account rows to one row per Segment1, taking
        ' the max of each segment so that any non-'0' value shows.
        sSQL = sSQL & " (Select"
        sSQL = sSQL & " A.Segment1 as Code"
        For i = 0 To iMaxProjectCount - 1
            sSQL = sSQL & ",max(A.Segment" & vObjects(0, i) & ") as Segment" & vObjects(0, i)
        Next
        sSQL = sSQL & " From CBO_Account A"
        sSQL = sSQL & " Where (A.SOB = " & m_PK_SOB & ")"
        sSQL = sSQL & " group by A.Segment1"
        sSQL = sSQL & " ) C On C.Code=A.Code"
        ' sNaSet is concatenated unquoted here, while OnTranGLBal quotes it.
        sSQL = sSQL & " Where (A.naturalaccountset = " & sNaSet & ") And (A.bemergered = 0)"
        sSQL = sSQL & " Order By Code"

        ' Passes iMaxProjectCount in the argument where the type and project steps pass 1.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then
        Else
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
            OnTranAccount = True
        End If
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False

        ' When OnIsZZGLBal holds, one export per period runs with empty SQL; the first call passes
        ' False and later ones True in the same argument.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = ""
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
                    If TranPgr.Stoped() Then Exit Function
                    TranPgr.AddStep()
                Else
                    If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") = False Then Exit Function
                    If TranPgr.Stoped() Then Exit Function
                    TranPgr.AddStep()
                End If
            Next

        Else
            ' First union part: one row per natural account with NULL in every segment column,
            ' followed by signed opening amount and quantity.
            sSQL = "select A.Code"
            For i = 0 To iMaxProjectCount - 1
                sSQL = sSQL & ",NULL"
            Next

            ' Inner sums are already multiplied by the leaf direction, and JDFX multiplies it
            ' again, cancelling it; the result is then signed by this account. A credit leaf
            ' (direction 1) with Cr 100 gives (0-100)*-1=100, times JDFX -1 gives -100, times this
            ' credit account's -1 gives 100.
            sSQL = sSQL & " ,SUM(isnull(QCJE,0)*isnull(JDFX,1))*(case when C.BalanceDirection = 1 then -1 else 1 end) "
            sSQL = sSQL & " ,SUM(isnull(QCSL,0)*isnull(JDFX,1))*(case when C.BalanceDirection = 1 then -1 else 1 end) "
            sSQL = sSQL & " from CBO_NaturalAccount as A left join [CBO_NaturalAccount_Trl] as A1 on (A1.SysMlFlag = '" & m_PK_Lang & "') and (A.[ID] = A1.[ID]) "
            sSQL = sSQL & " left join ("
            sSQL = sSQL & " Select B.Segment1 As Kmdm "
            sSQL = sSQL & " ,sum((A.BalanceValue_BeginBalanceDrBEQ - A.BalanceValue_BeginBalanceCrBEQ ) * (case when B.BalanceDirection = 1 then -1 else 1 end)) as QCJE"
            sSQL = sSQL & " ,sum((A.BalanceValue_BeginBalanceAmountDr - A.BalanceValue_BeginBalanceAmountCr) * (case when B.BalanceDirection = 1 then -1 else 1 end)) as QCSL"
            sSQL = sSQL & " ,(case when B.BalanceDirection = 1 then -1 else 1 end) as JDFX"
            sSQL = sSQL & " From GL_GeneralLedger A Left Join CBO_Account B On (A.accesskey_sob=B.SOB) And (A.accesskey_account=B.ID) "
            sSQL = sSQL & " Left Join Base_SOBAccountingPeriod C On (A.accesskey_soB=C.SetofBooks) And (A.accesskey_postperiod=C.ID) "
            ' Period codes are compared as two-digit text: BegPeriod 3 becomes '03'. Only the
            ' opening period is read.
            sSQL = sSQL & " Where (C.Code='" & BegPeriod.ToString("00") & "') And (C.YEAR=" & CurYear
            sSQL = sSQL & " ) AND (A.accesskey_soB='" & m_PK_SOB & "'"
            ' The LIKE on A.Code + '%' lets a parent account such as 1001 sum every leaf whose
            ' code starts with 1001; an account with no match gets NULL, which isnull turns into
            ' 0.
            sSQL = sSQL & " ) And (A.ACCESSKEY_ISSUMLOWLEVEL=0) group by B.Segment1,B.BalanceDirection ) v on v.Kmdm like A.Code + '%' "
            sSQL = sSQL & " left join CBO_NaturalAccount C on a.ID = c.ID "

            sSQL = sSQL & " where A.NaturalAccountSet = '" & sNaSet & "'"
            sSQL = sSQL & " and A.BeMergered = 0 "
            sSQL = sSQL & " group by A.Code ,c.BalanceDirection"

            ' Second union part: balances per account and segment combination, with '' in place of
            ' '0'; column count matches the first part (code, one per segment, two sums).
            sSQL = sSQL & " union all "
            sSQL = sSQL & " Select"
            sSQL = sSQL & " B.Segment1 As Kmdm"
            For i = 0 To iMaxProjectCount - 1
                sSQL = sSQL & " ,case when B.Segment" & vObjects(0, i) & "='0' then '' else B.Segment" & vObjects(0, i) & " end"
            Next
            ' BalanceDirection 0 keeps the sign and any other value flips it, the same rule as the
            ' -1/1 cases above.
            sSQL = sSQL & " ,sum((A.BalanceValue_BeginBalanceDrBEQ - A.BalanceValue_BeginBalanceCrBEQ ) * (case when b.BalanceDirection = 0 then 1 else -1 end))"
            sSQL = sSQL & " ,sum((A.BalanceValue_BeginBalanceAmountDr - A.BalanceValue_BeginBalanceAmountCr ) * (case when b.BalanceDirection = 0 then 1 else -1 end))"
            sSQL = sSQL & " From dbo.GL_GeneralLedger A"
            sSQL = sSQL & " Left Join CBO_Account B On (A.accesskey_sob=B.SOB) And (A.accesskey_account=B.ID)"
            sSQL = sSQL & " Left Join Base_SOBAccountingPeriod C On (A.accesskey_soB=C.SetofBooks) And (A.accesskey_postperiod=C.ID)"
            sSQL = sSQL & " Left join CBO_Account D On (A.accesskey_sob=D.SOB) And (A.accesskey_account=D.ID)"
            sSQL = sSQL & " Where (C.Code='" & BegPeriod.ToString("00") & "') And (C.YEAR=" & CurYear & ") AND (A.accesskey_soB=" & m_PK_SOB & ")"
            sSQL = sSQL & " And (A.ACCESSKEY_ISSUMLOWLEVEL=0)"
            sSQL = sSQL & " and "
            ' With no segments, "1=0" keeps the second part empty while the SQL stays valid after
            ' "and".
            If iMaxProjectCount <= 0 Then sSQL = sSQL & " 1=0 "
            For i = 0 To iMaxProjectCount - 1
                If i = 0 Then
                    sSQL = sSQL & " (B.Segment" & vObjects(0, i) & "<>'0'"
                Else
                    sSQL = sSQL & " or B.Segment" & vObjects(0, i) & "<>'0'"
                End If
                ' The parenthesis opened for segment 0 is closed after the last one.
                If i = iMaxProjectCount - 1 Then sSQL = sSQL & " ) "
            Next
            sSQL = sSQL & " group by B.Segment1"
            For i = 0 To iMaxProjectCount - 1
                sSQL = sSQL & " ,B.Segment" & vObjects(0, i)
            Next
            sSQL = sSQL & " order by 1"

            ' Extends the sort over every segment column; with 2 segments the tail reads "order by
            ' 1,2,3".
            For i = 2 To iMaxProjectCount + 1
                sSQL = sSQL & "," & i
            Next

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLVoucher = False

        ' Columns: an empty leading value, date, period, category, voucher number, attachments,
        ' account, one column per segment, summary, accounted Dr/Cr, quantity Dr/Cr, poster.
        sSQL = "Select '' "
        sSQL = sSQL & " ,A.CreateDate As Zd_Date "
        sSQL = sSQL & " ,D.Code As Kjqj "
        sSQL = sSQL & " ,G.Shortname As Pzlx_Name "
        sSQL = sSQL & " ,A.VoucherDisplayCode As Pzh_Disp "
        sSQL = sSQL & " ,A.AttachmentCount as Fjzs "
        sSQL = sSQL & " ,E.Segment1 As Kmdm "

        For i = 0 To iMaxProjectCount - 1
            sSQL = sSQL & " ,case when E.Segment" & vObjects(0, i) & "='0' then '' else E.Segment" & vObjects(0, i) & " end"
        Next

        sSQL = sSQL & " ,C.Abstracts As Zy "
        sSQL = sSQL & " ,B.AccountedDr AS JFJE "
        sSQL = sSQL & " ,B.AccountedCr AS DFJE "
        sSQL = sSQL & " ,b.AmountDr as Jfsl "
        sSQL = sSQL & " ,B.AmountCr As DFSL "
        sSQL = sSQL & " ,A.Poster As Jzr "
        sSQL = sSQL & " From GL_Voucher A Left Join dbo.GL_Entry B On A.id=B.Voucher "
        sSQL = sSQL & " Left Join GL_Entry_Trl C On (B.Id=C.id) And (C.SYSMLFLAG='" & m_PK_Lang & "') "
        sSQL = sSQL & " Left Join Base_SOBAccountingPeriod D On A.CreatedPeriod=D.id "
        sSQL = sSQL & " Left Join CBO_Account E On (A.sob=E.SOB) And (B.account=E.ID) "
        sSQL = sSQL & " Left Join Base_Currency F On B.CURRENCY=F.ID "
        sSQL = sSQL & " Left Join CBO_VoucherCategory G On (A.ORG=G.ORG) And (A.VoucherCategory=G.ID) "
        ' Periods are selected by text range on zero-padded codes, and cancelled vouchers are
        ' excluded.
        sSQL = sSQL & " Where (d.Year=" & CurYear & ") and (d.code between '" & xFormat(BegPeriod, iDataFormat.iString, "00", 0) & "' and '" & xFormat(EndPeriod, iDataFormat.iString, "00", 0) & "') And ( A.SOB='" & m_PK_SOB & "') And (A.Cancel_Canceled<>1) "
        ' Sorted by create date, period, category short name, then display code.
        sSQL = sSQL & " Order By 2,3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then
        Else
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
            OnTranGLVoucher = True
        End If
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo OnErr
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Inclusive count: periods 1 to 3 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1
        Dim sSQL As String = ""
        ' Runs on the m_sConn set by iniTranPar for this set of books; the natural-account set
        ' feeds the account and balance steps.
        sSQL = "select NASet from CBO_SOBSet where SOB='" & m_PK_SOB & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        sNaSet = CommLib.DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, "")
        TranPgr.SetTipText("正在创建主文件...")
        ' The define file is written first; if it fails, the function returns False before any
        ' data step runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        TranPgr.AddStep()
        ' Steps run in this fixed order. The first chosen step that fails jumps to OnOK, skipping
        ' the rest, and the export is not finished and False is returned.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '//导入会计期       
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso OnTranPeriod() = False Then GoTo OnOK
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso OnTranProjectType() = False Then GoTo OnOK
            ' Must stay before the account, balance and voucher steps, because it fills vObjects
            ' and iMaxProjectCount, which they read.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso OnTranProject() = False Then GoTo OnOK
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso OnTranAccount() = False Then GoTo OnOK
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso OnTranGLBal() = False Then GoTo OnOK
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso OnTranGLVoucher() = False Then GoTo OnOK
        End If

        ' Reached only when every chosen step succeeded.
        mExportClass.OnExportOK()
        Return True
OnOK:
Exit Function
OnErr:
        ' Runtime errors are written to the log in the export path, and the function returns
        ' False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        ' True when the user chose this file type, found by its numeric value.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function sGetSQLString(ByVal iCount As Integer, ByVal v As Object) As String
        ' No segments gives an empty string, and OnTranProject then exports with empty SQL.
        If iCount <= 0 Then Return ""
        sGetSQLString = ""
        For i As Integer = 0 To iCount - 1
            ' Segments whose type name has no table mapping are skipped.
            If xGetTypeTable(v(2, i)) = "" Then
            Else
                If sGetSQLString = "" Then
                    sGetSQLString = ""
                Else
                    ' UNION, not UNION ALL, so duplicate rows across segments are removed.
                    sGetSQLString = sGetSQLString & " UNION "
                End If

                If xGetTypeTable(v(2, i)) = "CBO_ItemMaster" Then
                    ' A segment 4 of type 项目 yields "select distinct
                    ' '4',A.[Code],max(A1.[Name]),'',1,1 from CBO_Project as A left join
                    ' CBO_Project_Trl as A1 on ...".
                    sGetSQLString = sGetSQLString & "select distinct '" & v(0, i) & "',A.[Code],max(A1.[NameCombineName]),'',1,1 "
                Else
                    sGetSQLString = sGetSQLString & "select distinct '" & v(0, i) & "',A.[Code],max(A1.[Name]),'',1,1 "
                End If
                sGetSQLString = sGetSQLString & " from " & xGetTypeTable(v(2, i)) & " as A left join " & xGetTypeTable(v(2, i)) & "_Trl as A1 on (A1.SysMlFlag = '" & m_PK_Lang & "') and (A.[ID] = A1.[ID])"
                ' The organization filter is added only when the table has an Org column.
                If fn_Check(xGetTypeTable(v(2, i)), "Org") Then
                    sGetSQLString = sGetSQLString & " where A.Org = " & m_PK_Org
                End If
                sGetSQLString = sGetSQLString & " group by A.Code "
            End If
        Next
        If sGetSQLString <> "" Then
            sGetSQLString = sGetSQLString & " order by 1,2"
        End If
    End Function
    ''' <summary>
    ''' 转换类型
    ''' </summary>
    Private Function xGetTypeTable(ByVal sTypeName As String) As String
        xGetTypeTable = ""
        Dim sTableName As String = ""
        If sTypeName = "" Then Exit Function

        ' Several type names share one table; any name not listed maps to "", which callers treat
        ' as "skip".
        Select Case sTypeName
            Case "部门", "财会部门"
                sTableName = "CBO_Department"
            Case "项目", "财会项目"
                sTableName = "CBO_Project"
            Case "收支项目"
                sTableName = "CBO_IncomeExpendItem"
            Case "客户", "财会客户"
                sTableName = "CBO_Customer"
            Case "供应商", "发货供应商"
                sTableName = "CBO_Supplier"
            Case "业务员", "财会个人"
                sTableName = "CBO_Operators"
            Case "银行账户", "银行账号"
                sTableName = "CBO_BankAccount"
            Case "客户位置"
                sTableName = "CBO_CustomerSite"
            Case "供应商位置"
                sTableName = "CBO_SupplierSite"
            Case "任务"
                sTableName = "CBO_Task"
            Case "银行"
                sTableName = "CBO_Bank"
            Case "财务分类"
                sTableName = "CBO_Category"
            Case "销售类型", "研发项目", "高新产品类型", "奥瑞斯长期待摊费用"
                sTableName = "Base_DefineValue"
            Case "料品"
                sTableName = "CBO_ItemMaster"
            Case Else
                sTableName = ""
        End Select


        If sTableName <> "" Then xGetTypeTable = sTableName
    End Function
    '''2010.06.17验证字段是否存在
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo ERRHD
        fn_Check = False

        Dim StrSQL As String
        Dim myrs As Object

        ' Probes whether the column exists by selecting it; any error jumps to ERRHD, leaving
        ' False.
        StrSQL = " select " & sField & " from " & sTable
        myrs = CreateObject("ADODB.Recordset")
        myrs.Open(StrSQL, m_sConn, 3, 1)
        myrs.Close()
        fn_Check = True
ERRHD:
    End Function
    ''' <summary>
    ''' 获取核算项目
    ''' </summary>
    ''' <returns>
    ''' 0：没有返回纪录或出错；>0:返回纪录数，数据赋值于v
    ''' </returns>
    Private Function xGetobjects(ByVal sConn As String, ByVal sSQL As String, ByRef v As Object, Optional ByVal iType As Integer = 0) As Integer
        On Error GoTo OnErr
        Dim rsRt As Object
        xGetobjects = 0

        If sConn = "" Then Exit Function
        If sSQL = "" Then Exit Function

        rsRt = CreateObject("ADODB.Recordset")
        ' Opens with the m_sConn field; sConn is only checked for being empty. Cursor type 3 is
        ' ADO's static cursor and lock type 1 is read-only.
        rsRt.Open(sSQL, m_sConn, 3, 1)

        ' An empty result returns 0 and leaves v as it was.
        If rsRt.EOF Then
            rsRt.Close()
            Exit Function
        End If
        ' GetRows returns a field-by-row array, so v(0, i) is the first column of row i.
        v = rsRt.GetRows

        ' With a static cursor, RecordCount gives the real row count.
        xGetobjects = rsRt.recordCount

        rsRt.Close()

Exit Function
OnErr:
        ' On error the result stays 0 and an open recordset is closed.
        If Not IsNothing(rsRt) AndAlso rsRt.State <> 0 Then rsRt.Close()
    End Function
End Class
