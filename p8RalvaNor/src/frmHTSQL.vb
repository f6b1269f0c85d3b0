' Exports financial data from SQL Server accounting databases into export files. The account list
' comes from the "master" database and fills the tree. Each row becomes a node's Tag. Selecting a
' node loads that account's year range and period list. OnTranProc then points the shared
' MyP8Client at each checked account's database in turn. OnMyTranProc writes the define file, then
' one file per selected export type, in a fixed order. The connection string held in m_sConn must
' be built before OnGetOption, OnLoadPeriod or any export query runs, because they all reuse the
' same client.
Imports CommLib
Imports p8Form

Public Class frmHTSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Shared settings object given to the base form. Its MyP8Client is reused by every query here,
    ''' so each caller sets ConnectionString and CommandText first.
    ''' </summary>
    Private mFormInfo As New clsForm
#Region " Windows 窗体设计器生成的代码 "

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化
    End Sub

#End Region
    Private m_sFile As String
    'Declare variables
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' These three start from the global selection when the form is built. OnMyTranProc reads the
    ''' globals again so that each export uses the current selection.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server, but OnLoadTree overwrites it with mFormInfo.eDataBaseType before any
    ''' connection is built.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    ''' <summary>
    ''' Passed as the count argument for the account, balance and GL voucher files. It is set to 8,
    ''' matching the eight kmhs/km columns those queries emit.
    ''' </summary>
    Private iMaxProjectCount As Integer


    ''' <summary>
    ''' The base start is called twice: once with Nothing, then again after mFormInfo has been
    ''' limited to database collection, the Fin export info and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        Me.mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        Me.mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrorExit

ErrorExit:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorExit

ErrorExit:
    End Function

    ''' <summary>
    ''' Wraps OnLoadAcctMore so that an error shows a message box and returns Nothing instead of
    ''' propagating. OnLoadTree then stops on the Nothing.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrorExit
        OnLoadAcct = OnLoadAcctMore()
        Exit Function
ErrorExit:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds a "master" connection, from the server name when bolConWithServer is set or else from
    ''' IP, instance and port. It then copies the first three columns of the first table returned by
    ''' xSQL_FindDB into AcctData. If nothing is found, a message is shown and an empty table is
    ''' still returned.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorExit
        Dim sConn As String
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = sConn
        Dim vmTable As New DataTable
        With vmTable
            .TableName = "AcctData"
            .Columns.Add("AcctNum")
            .Columns.Add("AcctName")
            .Columns.Add("DBName")
        End With
        ' Only vex(0) is read, and its columns are taken by position: 0, 1 and 2 map to AcctNum,
        ' AcctName and DBName.
        Dim vex As ArrayList = DBExpand.xSQL_FindDB(Me.m_DataBaseType, Me.mFormInfo.MyP8Client, "cm_xtcs", 0)
        If vex.Count > 0 Then
            Dim vex1 As DataTable = vex(0)
            Dim myRow As DataRow
            If vex1.Rows.Count <> 0 Then
                Dim i As Integer
                For i = 0 To vex1.Rows.Count - 1
                    myRow = vmTable.NewRow()
                    myRow("AcctNum") = vex1.Rows(i).Item(0)
                    myRow("AcctName") = vex1.Rows(i).Item(1)
                    myRow("DBName") = vex1.Rows(i).Item(2)
                    vmTable.Rows.Add(myRow)
                Next i
            Else
                ModPub.MsgBox("无账套信息!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
            End If
        Else
            ModPub.MsgBox("无账套信息!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
        End If
        OnLoadAcctMore = vmTable
        Exit Function
ErrorExit:
        ' Rethrows the error so that the caller decides how to report it.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    ''' <summary>
    ''' The base is first given (0, 0) and then the real range. If an error occurs between the two
    ''' calls, the base has only received the zero call, and a message box is shown.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrorExit
        MyBase.OnLoadYear(0, 0)
        Dim vData As DataTable = Nothing
        Dim sAcctNum As String = vAcct(0)
        If bolConWithServer Then
            ' This must run before OnGetOption, which reads m_sConn. The account's AcctNum takes
            ' the place of "master" as the database.
            m_sConn = DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, sAcctNum, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, sAcctNum, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Dim xsYear As String = OnGetOption("ZW_QYNDQJ")
        '取账套数据中的起始年份
        Dim iBeg As Integer
        Dim iEnd As Integer
        ' A missing or shorter-than-four-character ZW_QYNDQJ falls back to the MIN and MAX of KJND
        ' in zwpzb. Otherwise its first four characters give the start year, and the ZW_KJND
        ' option gives the end year.
        If xsYear = "" Or Len(xsYear) < 4 Then
            ' xGetSQLValue returns a String, and VB converts it to Integer here. An empty result
            ' fails that conversion and ends in the error handler.
            iBeg = xGetSQLValue(m_sConn, "select MIN(KJND) from zwpzb")
            iEnd = xGetSQLValue(m_sConn, "select MAX(KJND) from zwpzb")
        Else
            iBeg = CInt(clsComm.xFormat(xsYear.Substring(0, 4), clsComm.iDataFormat.iString, Nothing, 0))
            iEnd = CInt(clsComm.xFormat(OnGetOption("ZW_KJND"), clsComm.iDataFormat.iString, Nothing, 0))
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
ErrorExit:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Fills the base period list with the distinct KJQJ values that zwpzb holds for
    ''' mFormInfo.iBegYear, sorted. It relies on m_sConn having been set by OnLoadYear, which
    ''' OnLoadTreeItem calls first.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrorExit
        MyBase.OnLoadPeriod(Nothing)
        With Me.mFormInfo
            Dim sSql As String
            Dim vPeriod As New ArrayList
            Dim vTable As DataTable
            Dim i As Integer
            Dim sYear As Long = .iBegYear
            sSql = "select distinct KJQJ from zwpzb"
            sSql &= " where kjnd = '" & sYear & "'"
            sSql &= " order by 1"
            Me.mFormInfo.MyP8Client.CommandText = sSql
            ' The connection is reset to the account database because earlier calls may have left
            ' the client on "master".
            Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
            vTable = Me.mFormInfo.MyP8Client.GetDataTable
            If vTable.Rows.Count > 0 Then
                For i = 0 To vTable.Rows.Count - 1
                    vPeriod.Add(vTable.Rows(i).Item(0))
                Next
            End If
            MyBase.OnLoadPeriod(vPeriod)
        End With
        Exit Function
ErrorExit:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Rebuilds the tree with one node per account row. Node text is the DBName column and the Tag
    ''' is the whole DataRow, which OnLoadTreeItem and OnTranProc later read.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrorExit
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vData As DataTable = Nothing
        m_sFile = sFile
        Dim vNote As TreeNode
        ' Both branches load the same table. The eAcct path reports its own errors and returns
        ' Nothing, which triggers the early exit below. The other path lets errors reach this
        ' method's handler.
        If Me.mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vData = OnLoadAcct()
        Else
            vData = OnLoadAcctMore()
        End If
        Dim i As Integer
        If IsNothing(vData) Then Exit Sub
        For i = 0 To vData.Rows.Count - 1
            vNote = Me.TVItems.Nodes.Add(vData.Rows(i).Item(2))
            vNote.Tag = vData.Rows(i)
        Next i
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrorExit:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Only DataRow tags are handled. The order matters: OnLoadYear sets m_sConn, and OnLoadPeriod
    ''' then uses it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag   '账套数据
            OnLoadYear(0, 0)    'ini year
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(1)
        End If
    End Sub
    ''' <summary>
    ''' Input is checked first, and the progress bar is created before any account runs, so each
    ''' batch adds steps to the same bar. OnTranBatchOK runs once after every checked node has been
    ''' handled.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = pAvi
        'Add Step
        Dim vStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp(), 0)
        'Tran Proc
        For I As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(I).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(I).Tag), "", TVItems.Nodes(I).Tag)
                sCompanyName = vAcct(1)
                ' The connection is rebuilt for each checked account on the server and login typed,
                ' as in OnLoadYear, so every OnTranBatch call reads that account's database.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, vAcct(0), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, vAcct(0), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Returns False on any failing or stopped step, which also skips the remaining files and
    ''' OnExportOK. True is returned only after every selected file has been written.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 8

        'Export Define File
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 through 5 give 3.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' The file types are exported in this fixed order, and each one runs only if
        ' CheckExportFile reports it as selected.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function   '会计期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
    End Function
    ''' <summary>
    ''' True when the export type's value is in mclsExportFileType.mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Each row is qjbh plus two strings built from qsrq and jsrq. Characters 1–2 and 3–4 are
    ''' joined behind CurYear with dashes, so qsrq "0131" becomes CurYear followed by "-01-31".
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        sSql = "SELECT qjbh"
        sSql &= ",'" & CurYear & "-' + substring(qsrq,1,2) + '-' + substring(qsrq,3,2)"
        sSql &= ",'" & CurYear & "-' + substring(jsrq,1,2) + '-' + substring(jsrq,3,2)"
        sSql &= " FROM zwkjqj"
        sSql &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, Me.mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then GoTo ErrorExit
        ' The result is still False here, so a user stop ends the whole chain in OnMyTranProc.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
ErrorExit:
    End Function
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        ' OnTranAccount, OnTranGLBal and OnTranGLVoucher pass this value to xExport_ToFile. It is
        ' also set in OnMyTranProc, so it is 8 when the project-category file is not selected.
        iMaxProjectCount = 8    '最多的记账形态数
        Dim sSql As String = "Select lbbh,lbmc from zw_xmlb "
        sSql &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then GoTo ErrorExit
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
ErrorExit:
    End Function
    ''' <summary>
    ''' Each project row is lbbh, xmdm and xmmc plus three constant columns ('', 1, 1). Rows are
    ''' sorted by lbbh, then xmdm.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSql As String
        sSql = " select lbbh"
        sSql &= ",xmdm"
        sSql &= ",xmmc"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from zw_xmdm"
        sSql &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then GoTo ErrorExit
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
ErrorExit:
    End Function
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSqlNM As String = ""
        sSqlNM = "SELECT kmbh"
        sSqlNM &= ",kmmc"
        sSqlNM &= ",kmsx"
        ' A yefx of '1' gives 1 and anything else gives -1.
        sSqlNM &= ",case when yefx = '1' then 1 else -1 end"
        ' Counts the non-empty kmhs columns, from 0 to 8; for example, only kmhs1 and kmhs3 filled
        ' gives 2. A NULL kmhs is not equal to '', so it also adds 1.
        sSqlNM &= ",case when kmhs1='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs2='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs3='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs4='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs5='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs6='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs7='' then 0 else 1 end "
        sSqlNM &= "+case when kmhs8='' then 0 else 1 end "
        ' Empty kmhs values are exported as NULL, and non-empty values are kept as they are.
        sSqlNM &= ",case when kmhs1='' then Null else kmhs1 end "
        sSqlNM &= ",case when kmhs2='' then Null else kmhs2 end "
        sSqlNM &= ",case when kmhs3='' then Null else kmhs3 end "
        sSqlNM &= ",case when kmhs4='' then Null else kmhs4 end "
        sSqlNM &= ",case when kmhs5='' then Null else kmhs5 end "
        sSqlNM &= ",case when kmhs6='' then Null else kmhs6 end "
        sSqlNM &= ",case when kmhs7='' then Null else kmhs7 end "
        sSqlNM &= ",case when kmhs8='' then Null else kmhs8 end "
        sSqlNM &= " FROM zwkmzd"
        sSqlNM &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSqlNM, pAvi, False, iMaxProjectCount, "") Then GoTo ErrorExit
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
ErrorExit:
    End Function
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSqlNM As String = ""
        'project科目
        If Not clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            sSqlNM = "select a.kmbh"
            For i As Integer = 1 To 8
                ' Per column: NULL when the subject has no kmhs in that slot, '无' when the balance
                ' row's km value is empty, otherwise the km value.
                sSqlNM &= ",case when k.kmhs" & i & "=''" & _
                    "then Null else case when a.km" & i & "='' then '无' else a.km" & i & " end end"
            Next
            ' Multiplication binds first, so this is dqye minus (jffs - dffs) times the sign. For
            ' example, dqye 100, jffs 30, dffs 10 gives 80 with yefx '1' and 120 otherwise.
            sSqlNM &= " ,a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end)"
            ' The same formula is applied to the zwkmsl columns. isnull turns a missing match into
            ' 0.
            sSqlNM &= " ,isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end)"
            sSqlNM &= " FROM zwkmzd k"
            sSqlNM &= " ,zwkmje a"
            sSqlNM &= " ,zwkmsl q"
            sSqlNM &= " where a.kjnd='" & CurYear & "'"
            ' Only the first selected period is read, zero-padded to match the stored text; period
            ' 3 becomes '03'.
            sSqlNM &= " and a.kjqj='" & BegPeriod.ToString("00") & "'"
            sSqlNM &= " and a.kmbh=k.kmbh"
            ' *= is SQL Server's older left-outer-join syntax, so zwkmje rows are kept even when
            ' zwkmsl has no row with the same keys.
            sSqlNM &= " and a.kjnd*=q.kjnd"
            sSqlNM &= " and a.kjqj*=q.kjqj"
            sSqlNM &= " and a.kmbh*=q.kmbh"
            sSqlNM &= " and a.km1*=q.km1"
            sSqlNM &= " and a.km2*=q.km2"
            sSqlNM &= " and a.km3*=q.km3"
            sSqlNM &= " and a.km4*=q.km4"
            sSqlNM &= " and a.km5*=q.km5"
            sSqlNM &= " and a.km6*=q.km6"
            sSqlNM &= " and a.km7*=q.km7"
            sSqlNM &= " and a.km8*=q.km8"
            ' This half returns only subjects that have at least one kmhs set.
            sSqlNM &= " and (k.kmhs1<>''or k.kmhs2<>''or k.kmhs3<>''or k.kmhs4<>''or k.kmhs5<>''or k.kmhs6<>''or k.kmhs7<>''or k.kmhs8<>'')"
            sSqlNM &= " Union All "
            ' The second half returns one summed row per kmbh for every subject, with eight ''
            ' columns. Both halves then have 11 columns, as UNION ALL needs, and a subject with
            ' kmhs appears both in detail and as a total.
            sSqlNM &= " select a.kmbh"
            'pad blank for gz
            For i As Integer = 1 To 8
                sSqlNM &= " ,''"
            Next
            sSqlNM &= " ,sum(a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end))"
            sSqlNM &= " ,sum(isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end))"
            sSqlNM &= " FROM zwkmzd k"
            sSqlNM &= " ,zwkmje a"
            sSqlNM &= " ,zwkmsl q"
            sSqlNM &= " where a.kjnd='" & CurYear & "'"
            sSqlNM &= " and a.kjqj='" & BegPeriod.ToString("00") & "'"
            sSqlNM &= " and a.kmbh=k.kmbh"
            sSqlNM &= " and a.kjnd*=q.kjnd"
            sSqlNM &= " and a.kjqj*=q.kjqj"
            sSqlNM &= " and a.kmbh*=q.kmbh"
            sSqlNM &= " and a.km1*=q.km1"
            sSqlNM &= " and a.km2*=q.km2"
            sSqlNM &= " and a.km3*=q.km3"
            sSqlNM &= " and a.km4*=q.km4"
            sSqlNM &= " and a.km5*=q.km5"
            sSqlNM &= " and a.km6*=q.km6"
            sSqlNM &= " and a.km7*=q.km7"
            sSqlNM &= " and a.km8*=q.km8"
            sSqlNM &= " group by a.kmbh"
            sSqlNM &= " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSqlNM, pAvi, False, iMaxProjectCount, "") Then GoTo ErrorExit
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else '直投
        End If
        Return True
ErrorExit:
    End Function
    ''' <summary>
    ''' Exports each zwpzfl line joined with its zwpzb header, zwpzlx type and zwkmzd subject, for
    ''' CurYear and the selected period range.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSql As String = ""
        'single-language, single-currency
        sSql = "SELECT NULL"
        ' pzrq is read as an eight-character string, so "abcdefgh" becomes "abcd-ef-gh".
        sSql += ",substring(m.pzrq,1,4)+'-'+substring(m.pzrq,5,2)+'-'+substring(m.pzrq,7,2)"
        sSql += ",m.kjqj"
        sSql += ",t.lxmc"
        sSql += ",m.pzbh"
        sSql += ",m.fjzs"
        sSql += ",b.kmbh"
        ' The eight km columns follow the same NULL/'无'/value rule as in the balance query.
        For i As Integer = 1 To 8
            sSql &= ",case when k.kmhs" & i & "=''" & _
                "then Null else case when b.km" & i & "='' then '无' else b.km" & i & " end end"
        Next
        sSql += ",b.zy"
        sSql += ",jje"
        sSql += ",dje"
        sSql += ",jsl"
        sSql += ",dsl"
        sSql += ",m.Zdr"
        sSql += ",b.flbh"
        sSql += " FROM zwpzb m"
        sSql += " ,zwpzfl b"
        sSql += " ,zwpzlx t"
        sSql += " ,zwkmzd k"
        sSql += " where m.pznm =b.pznm"
        sSql += " and m.lxbh =t.lxbh"
        sSql += " and b.kmbh =k.kmbh"
        sSql += " and m.kjnd ='" & CurYear & "'"
        ' Both bounds are zero-padded to two digits, so the text comparison keeps the numeric
        ' order; period 9 becomes '09' and sorts before '10'.
        sSql += " and m.kjqj between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "'"
        ' Rows are sorted by kjqj, then lxmc, then pzbh, then the formatted date.
        sSql += " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo ErrorExit
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
ErrorExit:
    End Function
    ''' <summary>
    ''' Reads the val of the ZWGL parameter with this name from cm_xtcs. It returns "" when no row
    ''' exists, and only the first row is used when there are several. Quotes in the key are doubled
    ''' before it goes into the SQL text.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        OnGetOption = ""
        Dim sSql As String = "select val from cm_xtcs "
        sSql &= " where mkdm='ZWGL'"
        sSql &= " and csmc ='" & Replace(sKey, "'", "''") & "'"

        ' This leaves the shared client on m_sConn, which must already hold the account's
        ' connection.
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        Dim vTable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If vTable.Rows.Count > 0 Then OnGetOption = clsComm.xFormat(vTable.Rows(0).Item(0))
    End Function
    ''' <summary>
    ''' Returns "" without querying when either argument is empty, or when the query returns no
    ''' rows. Otherwise it returns the first cell of the first row, formatted by clsComm.xFormat.
    ''' </summary>
    Private Function xGetSQLValue(ByVal sConn As String, ByVal sSQL As String) As String
        xGetSQLValue = ""
        Dim xTable As DataTable
        Dim xs As String = ""
        If sSQL = "" Or sConn = "" Then
            Exit Function
        Else
            Me.mFormInfo.MyP8Client.ConnectionString = sConn
            Me.mFormInfo.MyP8Client.CommandText = sSQL
            xTable = Me.mFormInfo.MyP8Client.GetDataTable
        End If
        If xTable.Rows.Count > 0 Then
            xGetSQLValue = CStr(clsComm.xFormat(xTable.Rows(0).Item(0)))
        End If
        xs = xGetSQLValue
        Exit Function
    End Function
End Class
