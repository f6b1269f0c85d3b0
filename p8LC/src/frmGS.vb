' Lists the databases on a server that hold an LSDWCN table, shows each database's LSBZDW rows as
' account nodes in a tree, and exports the selected account's ledger data (periods, dimension
' types, dimension items, subjects, balances and vouchers) to files. OnLoadTree calls OnLoadDB and
' then OnLoadAcct for each database; OnLoadAcct also sets m_sOwner, which every table name from
' fn_TBName depends on. Selecting an account runs OnLoadYear and then OnLoadPeriod, which fill
' m_AcctNO, m_KJRL and m_KMTX for the queries that follow. A transfer runs on a background worker:
' GetNode walks the tree and, for each checked account, iniTranPar resets the connection and calls
' the base batch routine. OnMyTranProc writes the export files in a fixed order that later steps
' rely on.
Imports System.Windows.Forms
Imports SysProg
Imports CommLib.DBExpand
Imports CommLib
Imports p8Form
Imports CommLib.clsExportTran
Imports CommLib.clsComm

Public Class frmGS
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the shared query client
    ''' whose ConnectionString most methods set or rely on.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the database of the current account; OnLoadAcct, OnLoadTreeItem and
    ''' iniTranPar rebuild it from the same UI fields.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private sCorp As String = ""
    Private m_PK_Corp As String = ""
    Private m_AcctNO As String = ""
    ''' <summary>
    ''' DataRow taken from an account node's Tag; column 0 (LSBZDW_DWBH) becomes m_AcctNO in
    ''' OnLoadYear.
    ''' </summary>
    Private vAcct As DataRow
    Private TranPgr As AsyncHelper
    Private m_dbArr() As ArrayList = Nothing
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As eDataBaseType
    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter; the "For i =" loops in OnTranAccount and OnTranGLBal use this field,
    ''' while loops written "For i As Integer" declare their own.
    ''' </summary>
    Private i As Integer
    Private sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    ''' <summary>
    ''' Schema prefix for fn_TBName: on SQL Server the owner of the LSDWCN user table, on Oracle the
    ''' database name itself.
    ''' </summary>
    Private m_sOwner As String
    ''' <summary>
    ''' m_KJRL and m_KMTX come from the LSDWCN row for the account and CurYear in OnLoadPeriod and
    ''' filter the period, subject and balance queries.
    ''' </summary>
    Private m_KJRL As String
    Private m_KMTX As String
    ''' <summary>
    ''' Category codes (LSXMLB_LBBH) filled by OnGetProjectCount; OnTranAccount builds one column
    ''' per entry.
    ''' </summary>
    Private vProj As ArrayList
    Private iProjLen As Long
    ''' <summary>
    ''' Largest number of '-'-separated segments in ZWFZYE_XMBH, computed in OnMyTranProc; it sets
    ''' how many project-segment columns the balance and voucher files get.
    ''' </summary>
    Private iMaxCount As Integer
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base method runs once with Nothing and again after mFormInfo is configured, so only the
    ''' second call sees the Oracle/SQL Server support list, the database collect type, the
    ''' financial export option and Oracle as the default type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        '进行相应设置
        '支持的数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle, eDataBaseType.eDB_SQLServer}
        '设置支持单位编号和年度编号
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Has no body, so it returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function


    ''' <summary>
    ''' Builds one root node per database name returned by OnLoadDB, then one child per LSBZDW row;
    ''' each child's Tag is a DataRow, the type that OnLoadTreeItem, GetTranTable and GetNode test
    ''' for. A database with no rows keeps a childless, unexpanded root. On an error the message box
    ''' shows and nodes added so far stay.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        '加载该公司的所有帐套，然后放到树节点下面(一般在总账下面)
        On Error GoTo ErrorHandler
        ' Copied first because OnLoadAcct branches on m_DataBaseType.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim TmpData As DataTable
        Dim RtnInfo As ArrayList = OnLoadDB()
        ' OnLoadDB returns an empty list when no server or IP is entered, when nothing is found,
        ' or on error.
        If RtnInfo.Count = 0 Then Exit Sub
        Dim dbt As DataTable = RtnInfo(0)
        For i As Integer = 0 To dbt.Rows.Count - 1
            Dim sdb As TreeNode = Me.TVItems.Nodes.Add(dbt.Rows(i)(0))
            sdb.Tag = dbt.Rows(i)(0)
            ' OnLoadAcct reads mDBName to build its connection string, so it must be set before
            ' that call.
            mDBName = dbt.Rows(i)(0)
            TmpData = OnLoadAcct()
            If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
                Continue For
            End If
            TmpData.TableName = "AcctData"
            For j As Integer = 0 To TmpData.Rows.Count - 1
                ' Column 1 is the "code|name" string from OnLoadAcct, so the node text carries
                ' both parts.
                Dim Node As TreeNode = sdb.Nodes.Add(TmpData.Rows(j)(1))
                Node.Tag = TmpData.Rows(j)
            Next
            sdb.Expand()
        Next
        '打开第一个节点
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are acted on; the parent node's text is the database name.
    ''' The company name is the part after '|', so "0101|Sales" gives "Sales", and text without '|'
    ''' is used whole.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            '获取数据库名称
            mDBName = e.Parent.Text
            If Me.bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            ' OnLoadYear sets m_AcctNO and must run first, because OnLoadPeriod's queries filter
            ' on it.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    '加载数据库
    Private Function OnLoadDB() As ArrayList
        ' Connects to the "master" database to search for databases that contain LSDWCN;
        ' OnLoadTree reads column 0 of the first returned table as the database names.
        On Error GoTo Err_Ex
        Dim RtnInfo As New ArrayList
        ' The function result is bound to this empty list here, so if an error jumps to Err_Ex the
        ' caller still receives an empty list rather than Nothing.
        OnLoadDB = RtnInfo
        If Me.cobServer.Text = "" And Me.txtIP.Text = "" Then
            Return RtnInfo
        End If
        Dim sConn As String
        If Me.bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        RtnInfo = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "LSDWCN", 0)
        If RtnInfo.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
            Return RtnInfo
        End If
        Return RtnInfo
Err_Ex:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
#Region "对于不同的数据库，获取数据库的全名"
    ''' <summary>
    ''' Builds an owner-qualified table name with an optional four-digit year suffix and alias. With
    ''' m_sOwner "fin", fn_TBName(" LSCP ") gives "fin.LSCP"; a nonzero iYear adds the year padded
    ''' to four digits, and an alias is appended after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal iYear As Long = 0, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        Dim RtnName As String = m_sOwner & "." & sTableName
        If iYear <> 0 Then
            RtnName &= Format(iYear, "0000")
        End If
        If sAliasName <> "" Then
            RtnName &= " " & sAliasName
        End If
        Return RtnName
    End Function
#End Region
    ''' <summary>
    ''' Returns Nothing when the table is empty or on error, since Exit Function leaves the result
    ''' unassigned. It also points MyP8Client at this database, and later queries run through that
    ''' client.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        '加载所有帐套
        On Error GoTo Err_Ex
        Dim sSQL As String
        Dim TmpData As DataTable = Nothing
        ' A separate client is used only for the owner lookup, so MyP8Client is not touched until
        ' the account query.
        Dim p8Cli As New P8Client(m_DataBaseType)
        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' On SQL Server the owner is found by joining sysusers to the user table (type 'U') named
        ' LSDWCN; the scalar result becomes m_sOwner.
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            sSQL = "select u.name "

            sSQL &= " from sysusers u "
            sSQL &= " inner join sysobjects o on u.uid=o.uid"
            sSQL &= " where upper(o.name) = 'LSDWCN' "
            sSQL &= " and o.type ='U'"
            p8Cli.ConnectionString = m_sConn
            p8Cli.CommandText = sSQL
            m_sOwner = p8Cli.GetValue()
        Else
            m_sOwner = mDBName
        End If

        ' Returns the code, "code|name" and name; SQL Server joins strings with + and Oracle with
        ' ||. The sort is by code.
        sSQL = "Select LSBZDW_DWBH"
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            sSQL &= " ,LSBZDW_DWBH + '|' + LSBZDW_DWMC"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sSQL &= " ,LSBZDW_DWBH || '|' ||  LSBZDW_DWMC"
        End If
        sSQL &= " ,LSBZDW_DWMC "
        sSQL &= " from " & fn_TBName("LSBZDW")
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        TmpData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            Exit Function
        End If
        Return TmpData
        Exit Function
Err_Ex:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing
    End Function

    ''' <summary>
    ''' m_AcctNO comes from vAcct column 0, and the account's minimum and maximum LSDWCN_YEAR become
    ''' the year range given to the base form. MIN/MAX without GROUP BY return one row even when no
    ''' year matches, so a null result fails the Integer conversion and goes to Err_Ex instead of
    ''' reaching the second base call.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMaxYear As Integer, iMinYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Ex
        m_AcctNO = vAcct.Item(0)
        sql = "Select min(LSDWCN_YEAR) "
        sql &= ",max(LSDWCN_YEAR)"
        sql &= " From " & fn_TBName("LSDWCN")
        sql &= " Where LSDWCN_DWBH='" & m_AcctNO & "'"
        ' OnLoadPeriod and the export methods run on this connection without setting it again.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim DataTable1 As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(DataTable1) OrElse DataTable1.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iMinYear = DataTable1.Rows(0)(0)
            iMaxYear = DataTable1.Rows(0)(1)
        End If
        Call MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
Err_Ex:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Reads the calendar code and subject-system code for the account and mFormInfo.iBegYear, then
    ''' lists the periods from the start period on. The start period is LS_DWQYQJ when CurYear
    ''' equals the LS_DWQYND option, raised to 1 if it is 0 or less, and otherwise 1. For example, a
    ''' matching year with LS_DWQYQJ 3 filters on LSKJQJ_QJXH &gt;= '03'.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Ex
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim TmpData As DataTable = Nothing
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        sSQL = "Select  "
        sSQL &= " LSDWCN_KJRL"
        sSQL &= ",LSDWCN_KMTX"
        sSQL &= " From " & fn_TBName("LSDWCN")
        sSQL &= " Where LSDWCN_DWBH='" & m_AcctNO & "' and LSDWCN_YEAR = " & CurYear
        mFormInfo.MyP8Client.CommandText = sSQL
        TmpData = mFormInfo.MyP8Client.GetDataTable
        ' If no LSDWCN row exists, m_KJRL and m_KMTX keep whatever values they had before.
        If Not IsNothing(TmpData) AndAlso TmpData.Rows.Count > 0 Then
            m_KJRL = TmpData.Rows(0)(0)
            m_KMTX = TmpData.Rows(0)(1)
        End If
        If CurYear = xFormat(LC_Option("LS_DWQYND"), clsComm.iDataFormat.iInteger) Then
            iBegPeriod = xFormat(LC_Option("LS_DWQYQJ"), clsComm.iDataFormat.iInteger)
            If iBegPeriod <= 0 Then
                iBegPeriod = 1
            End If
        Else
            iBegPeriod = 1
        End If
        sSQL = "Select LSKJQJ_QJXH"
        sSQL &= " From " & fn_TBName("LSKJQJ", CurYear)
        sSQL &= " Where LSKJQJ_RLDM='" & m_KJRL & "'"
        ' Both sides are two-character strings, so the text comparison keeps numeric order for
        ' periods 01 to 99.
        sSQL &= " and LSKJQJ_QJXH >='" & Format(iBegPeriod, "00") & "'"
        mFormInfo.MyP8Client.CommandText = sSQL
        TmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To TmpData.Rows.Count - 1
                arr.Add(TmpData.Rows(i)(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(arr)
        Exit Function
Err_Ex:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    '递归遍历节点
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim subnode As TreeNode
        For Each subnode In e.Nodes
            If subnode.Checked AndAlso subnode.Nodes.Count = 0 AndAlso subnode.Tag.GetType Is GetType(DataRow) Then
                Dim dbname As String = subnode.Parent.Text
                TmpdbArr.Add(dbname)
            Else
                GetTranTable(subnode, TmpdbArr)
            End If
        Next
    End Function
    ''' <summary>
    ''' The incoming dbname list is not used; the list passed on is rebuilt from the checked tree
    ''' nodes.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        '事先确定需要传输的数据库
        Dim TmpdbArr As New ArrayList
        GetTranTable(Me.TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub
    '递归遍历节点，逐个传输选中的帐套
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim subnode As TreeNode
        For Each subnode In e.Nodes
            If subnode.Checked AndAlso subnode.Nodes.Count = 0 AndAlso subnode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(subnode)
            Else
                GetNode(subnode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Changes only vAcct, mDBName, sCompanyName and m_sConn before starting the base batch. The
    ''' export queries read m_AcctNO, m_KJRL and m_KMTX, which only OnLoadYear and OnLoadPeriod set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Text
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        Call MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops at once if input checks fail. Otherwise it disables the controls, builds the progress
    ''' helper, wires WorkProc and CompleteProc, sets the step count and shares the helper through
    ''' mFormInfo before starting the worker.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        Me.EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler Me.TranPgr.DoWork, AddressOf Me.WorkProc '开始传输
        AddHandler Me.TranPgr.RunWorkerCompleted, AddressOf Me.CompleteProc '传输结束
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr
        Me.TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' Runs on the worker. An exception's message is stored in e.Result, which CompleteProc treats
    ''' as failure, and the progress display is disposed whether or not the walk succeeds.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Call GetNode(Me.TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Controls are re-enabled first; a non-null Result holds an error message, and OnTranBatchOK
    ''' is skipped in that case.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' Tells whether the given file type is in the enabled export list; each export step in
    ''' OnMyTranProc is gated on it.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the base form's year, period range, path and export options into fields, measures
    ''' project-code depth, writes the definition file, and then runs the enabled exports in order.
    ''' Any step that returns False, on failure or stop, ends the sequence before OnExportOK.
    ''' OnTranProjectType must run before OnTranAccount because it fills vProj, iMaxProjectCount and
    ''' iProjLen.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim Tmpbool As Boolean = False
        m_dbArr = Nothing
        CurYear = iCurYear '年度
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            ' Counts hyphens and adds 1, so "01-002-3" has 2 hyphens and gives 3 segments; the
            ' maximum is taken over the account's start-period ZWFZYE rows for the subject system.
            sql = "select max(len(a.ZWFZYE_XMBH)-len(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        Else
            sql = "select max(length(a.ZWFZYE_XMBH)-length(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        End If
        sql &= " FROM  " & fn_TBName("ZWFZYE", CurYear, "a")

        sql &= ", " & fn_TBName("ZWKMZD", CurYear, "b")
        sql &= " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
        sql &= " and (a.ZWFZYE_DWBH='" & m_AcctNO & "')"
        sql &= " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & m_AcctNO & "' or b.ZWKMZD_DWBH like '%," & m_AcctNO & ",%')) or b.ZWKMZD_KMLX=1)"
        sql &= " and a.ZWFZYE_KJND='" & Format(CurYear, "0000") & "'"
        sql &= " and a.ZWFZYE_KJQJ='" & Format(BegPeriod, "00") & "' "
        sql &= " and b.ZWKMZD_TX='" & m_KMTX & "'"
        sql &= " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        iMaxCount = xFormat(mFormInfo.MyP8Client.GetValue(), clsComm.iDataFormat.iInteger)
        Tmpbool = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        TranPgr.AddStep()
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' If the project-type export is disabled, vProj stays Nothing and iMaxProjectCount
            ' stays 0, so the category loops in OnTranAccount run from 0 to -5 and add nothing.
            If Me.CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
    End Function
    '区间信息表
    Private Function OnTranPeriod() As Boolean
        Dim Sql As String = ""
        OnTranPeriod = False
        Sql = "SELECT LSKJQJ_QJXH"
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            Sql &= ",'" & CurYear & "' + '-' + left(LSKJQJ_QSRQ,2) + '-' + right(LSKJQJ_QSRQ,2)"
            Sql &= ",'" & CurYear & "' + '-' + left(LSKJQJ_ZZRQ,2) + '-' + right(LSKJQJ_ZZRQ,2)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            Sql &= ",'" & CurYear & "' || '-' || substr(LSKJQJ_QSRQ,1,2) || '-' || substr(LSKJQJ_QSRQ,3,2)"
            Sql &= ",'" & CurYear & "' || '-' || substr(LSKJQJ_ZZRQ,1,2) || '-' || substr(LSKJQJ_ZZRQ,3,2)"
        End If
        Sql &= " From " & fn_TBName("LSKJQJ", CurYear)
        Sql &= " Where LSKJQJ_RLDM='" & m_KJRL & "'"
        Sql &= " Order by LSKJQJ_QJXH "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, Sql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    '项目大类
    Private Function OnTranProjectType() As Boolean
        Dim Sql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 4 + OnGetProjectCount(vProj)
        iProjLen = LC_Option("LS_XMBHLEN", True)
        Sql = "SELECT distinct 'C'"
        Sql &= ",'往来单位'"
        Sql &= " FROM " & fn_TBName("LSWLDW")
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT distinct 'D'"
        Sql &= ",'部门核算'"
        Sql &= " FROM " & fn_TBName("LSBMZD")
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT distinct 'E'"
        Sql &= ",'个人核算'"
        Sql &= " FROM " & fn_TBName("LSZGZD")
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT distinct 'P'"
        Sql &= ",'产品核算'"
        Sql &= " FROM " & fn_TBName("LSCP", CurYear)
        Sql &= vbCrLf & " union all " & vbCrLf
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            Sql &= " SELECT '" & "X" & "'||LSXMLB_LBBH"
        Else
            Sql &= " SELECT '" & "X" & "'+LSXMLB_LBBH"
        End If
        Sql &= ",LSXMLB_LBMC"
        Sql &= " FROM " & fn_TBName("LSXMLB", CurYear)
        Sql &= " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, Sql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    '项目主表
    Private Function OnTranProject() As Boolean
        Dim Sql As String = ""
        OnTranProject = False
        Sql = " SELECT 'C'"
        Sql &= ",LSWLDW_WLDWBH"
        Sql &= ",LSWLDW_DWMC"
        Sql &= ",''"
        Sql &= ",1"
        Sql &= ",1"
        Sql &= " FROM  " & fn_TBName("LSWLDW")
        ' For this table the blank test uses LSWLDW_CJDW while the equality test uses LSWLDW_DWBH.
        Sql &= " Where (LSWLDW_DWBH='" & m_AcctNO & "' or " & xSQL_IsNull(m_DataBaseType, "LSWLDW_CJDW", "' '") & " = ' ')"
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT 'D'"
        Sql &= ",LSBMZD_BMBH"
        Sql &= ",LSBMZD_BMMC"
        Sql &= "," & xGetParentCode(m_DataBaseType, "LSBMZD_BMBH", LC_Option("ZW_BMSTRU", True))
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            ' Oracle wraps the level and leaf columns in to_number so the union returns numbers
            ' for these columns in every branch.
            Sql &= ",to_number(LSBMZD_JS)"
            Sql &= ",to_number(LSBMZD_MX)"
        Else
            Sql &= ",LSBMZD_JS"
            Sql &= ",LSBMZD_MX"
        End If
        Sql &= " FROM " & fn_TBName("LSBMZD")
        Sql &= " Where (LSBMZD_DWBH='" & m_AcctNO & "' or " & xSQL_IsNull(m_DataBaseType, "LSBMZD_DWBH", "' '") & " = ' ')"
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT 'E'"
        Sql &= ",LSZGZD_ZGBH"
        Sql &= ",LSZGZD_ZGXM"
        Sql &= ",''"
        Sql &= ",1"
        Sql &= ",1"
        Sql &= " FROM " & fn_TBName("LSZGZD")
        Sql &= " Where (LSZGZD_DWBH='" & m_AcctNO & "' or " & xSQL_IsNull(m_DataBaseType, "LSZGZD_DWBH", "' '") & " = ' ')"
        Sql &= vbCrLf & " union all " & vbCrLf
        Sql &= " SELECT 'P'"
        Sql &= ",LSCP_CPBH"
        Sql &= ",LSCP_CPMC"
        Sql &= ",''"
        Sql &= ",1"
        Sql &= ",1"
        Sql &= " FROM " & fn_TBName("LSCP", CurYear)
        Sql &= " Where (LSCP_DWBH='" & m_AcctNO & "' or " & xSQL_IsNull(m_DataBaseType, "LSCP_DWBH", "' '") & " = ' ')"
        Sql &= vbCrLf & " union all " & vbCrLf
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            Sql &= " SELECT 'X'||x.LSHSXM_LBBH"
        Else
            Sql &= " SELECT 'X'+x.LSHSXM_LBBH"
        End If
        Sql &= ",x.LSHSXM_XMBH"
        Sql &= ",x.LSHSXM_XMMC"
        Sql &= ",p.LSHSXM_XMBH"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            Sql &= ",to_number(x.LSHSXM_JS)"
            Sql &= ",to_number(x.LSHSXM_MX)"
        Else
            Sql &= ",x.LSHSXM_JS"
            Sql &= ",x.LSHSXM_MX"
        End If
        Sql &= " FROM " & fn_TBName("LSHSXM", CurYear, "x")
        ' Self-join that finds the parent by the internal code xGetParentCode derives under the
        ' LS_XMSTRU layout; the left join keeps top-level items with a null parent.
        Sql &= " left join " & fn_TBName("LSHSXM", CurYear, "p")
        Sql &= " on  p.LSHSXM_LBBH=x.LSHSXM_LBBH"
        Sql &= " and p.LSHSXM_XMNM= " & xGetParentCode(m_DataBaseType, "x.LSHSXM_XMNM", LC_Option("LS_XMSTRU", True))
        Sql &= " where (x.LSHSXM_DWBH='" & m_AcctNO & "' or " & xSQL_IsNull(m_DataBaseType, "x.LSHSXM_DWBH", "' '") & " = ' ')"
        Sql &= " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, Sql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    '会计科目表
    Private Function OnTranAccount() As Boolean
        Dim Sql As String = ""
        OnTranAccount = False

        Sql = "SELECT k.ZWKMZD_KMBH"
        Sql &= ",k.ZWKMZD_KMMC"
        Sql &= ",k.ZWKMZD_SX"
        Sql &= ",case when k.ZWKMZD_YEFX='1' then 1 else -1 end"
        Sql &= ",case when g.ZWHSGX_DWHS='1' then 1 else 0 end "
        Sql &= "+case when g.ZWHSGX_BMHS='1' then 1 else 0 end "
        Sql &= "+case when g.ZWHSGX_GRHS='1' then 1 else 0 end "
        Sql &= "+case when g.ZWHSGX_CPHS='1' then 1 else 0 end "
        ' Runs once per vProj entry, since iMaxProjectCount - 4 equals vProj.Count. The four tests
        ' match a code alone, first, last or in the middle of the comma list, so for ZXHS "01,03"
        ' category "03" matches '%,03' and adds 1.
        For i = 0 To iMaxProjectCount - 5
            Sql &= vbCrLf
            Sql &= "+case when g.ZWHSGX_ZXHS='" & vProj(i) & "' "
            Sql &= " or g.ZWHSGX_ZXHS like '" & vProj(i) & ",%'"
            Sql &= " or g.ZWHSGX_ZXHS like '%," & vProj(i) & "'"
            Sql &= " or g.ZWHSGX_ZXHS like '%," & vProj(i) & ",%'"
            Sql &= " then 1 else 0 end "

        Next
        Sql &= vbCrLf
        Sql &= ",case when g.ZWHSGX_DWHS='1' then '" & "C" & "' else NULL end "
        Sql &= ",case when g.ZWHSGX_BMHS='1' then '" & "D" & "' else NULL end "
        Sql &= ",case when g.ZWHSGX_GRHS='1' then '" & "E" & "' else NULL end "
        Sql &= ",case when g.ZWHSGX_CPHS='1' then '" & "P" & "' else NULL end "
        For i = 0 To iMaxProjectCount - 5
            Sql &= vbCrLf
            Sql &= ",case when g.ZWHSGX_ZXHS='" & vProj(i) & "' "
            Sql &= " or g.ZWHSGX_ZXHS like   '" & vProj(i) & ",%'"
            Sql &= " or g.ZWHSGX_ZXHS like '%," & vProj(i) & "'"
            Sql &= " or g.ZWHSGX_ZXHS like '%," & vProj(i) & ",%'"
            Sql &= " then '" & "X" & vProj(i) & "'"
            Sql &= " else NULL end "

        Next
        Sql &= vbCrLf
        Sql &= " FROM  " & fn_TBName("ZWKMZD", CurYear, "k")
        Sql &= " ," & fn_TBName("ZWHSGX", CurYear, "g")
        Sql &= " Where (k.ZWKMZD_KMBH=g.ZWHSGX_KMBH) "
        Sql &= " and (g.ZWHSGX_DWBH='" & m_AcctNO & "')"
        ' Subjects of type 1 are kept for every account; type 2 only when ZWKMZD_DWBH equals the
        ' account or contains it wrapped in commas.
        Sql &= " and ((k.ZWKMZD_KMLX=2 and ( k.ZWKMZD_DWBH = '" & m_AcctNO & "' or k.ZWKMZD_DWBH like '%," & m_AcctNO & ",%')) or k.ZWKMZD_KMLX=1)"
        ' This is '=' rather than LIKE, so it matches rows whose ZWHSGX_ZJBH is literally '%'.
        Sql &= " and g.ZWHSGX_ZJBH='%'"
        Sql &= " and k.ZWKMZD_TX='" & m_KMTX & "' "
        Sql &= " Order by k.ZWKMZD_KMBH"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, Sql, TranPgr, , iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    '期初余额表
    Private Function OnTranGLBal() As Boolean
        Dim Sql As String = ""
        OnTranGLBal = False
        ' When this returns True, one row per subject and period is written along with the raw
        ' debit and credit figures; otherwise only BegPeriod is exported, in the dimension layout.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Sql = "SELECT  a.ZWKMYE_KMBH"
            Sql &= ",a.ZWKMYE_KJQJ "
            Sql &= ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            Sql &= ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            Sql &= ",a.ZWKMYE_JFFS"
            Sql &= ",a.ZWKMYE_DFFS"
            Sql &= ",a.ZWKMYE_SLJFFS"
            Sql &= ",a.ZWKMYE_SLDFFS"
            Sql &= " FROM  " & fn_TBName("ZWKMYE", CurYear, "a")
            Sql &= " , " & fn_TBName("ZWKMZD", CurYear, "b")
            Sql &= " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
            Sql &= " and (a.ZWKMYE_DWBH='" & m_AcctNO & "') "
            Sql &= " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & m_AcctNO & "' or b.ZWKMZD_DWBH like '%," & m_AcctNO & ",%')) or b.ZWKMZD_KMLX=1)"
            Sql &= " and a.ZWKMYE_KJND='" & Format(CurYear, "0000") & "'"
            Sql &= " and b.ZWKMZD_TX='" & m_KMTX & "'"
            Sql &= " Group By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ,a.ZWKMYE_JFFS,a.ZWKMYE_DFFS,a.ZWKMYE_SLJFFS,a.ZWKMYE_SLDFFS"
            Sql &= " order By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, TranPgr) Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            Sql = "SELECT  a.ZWKMYE_KMBH"
            ' Subject-level rows get iMaxCount + 4 blank columns so they line up with the
            ' dimension rows below: 4 fixed dimensions plus iMaxCount project segments.
            For i = 1 To iMaxCount + 4
                Sql &= ",' '"
            Next
            Sql &= ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            Sql &= ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            ' paixu is 1 for subject totals and 2 for dimension rows, so within equal keys a
            ' subject total sorts before its dimension rows.
            Sql &= ",1 as paixu"
            Sql &= " FROM  " & fn_TBName("ZWKMYE", CurYear, "a")
            Sql &= " , " & fn_TBName("ZWKMZD", CurYear, "b")
            Sql &= " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
            Sql &= " and (a.ZWKMYE_DWBH='" & m_AcctNO & "') "
            Sql &= " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & m_AcctNO & "' or b.ZWKMZD_DWBH like '%," & m_AcctNO & ",%')) or b.ZWKMZD_KMLX=1)"
            Sql &= " and a.ZWKMYE_KJND='" & Format(CurYear, "0000") & "'"
            Sql &= " and a.ZWKMYE_KJQJ='" & Format(BegPeriod, "00") & "'"
            Sql &= " and b.ZWKMZD_TX='" & m_KMTX & "'"
            Sql &= " Group By a.ZWKMYE_KMBH"
            Sql &= vbCrLf & " UNION ALL " & vbCrLf
            Sql &= " SELECT  a.ZWFZYE_KMBH"
            Sql &= ",a.ZWFZYE_WLDWBH"
            Sql &= ",a.ZWFZYE_BMBH"
            Sql &= ",a.ZWFZYE_ZGBH"
            Sql &= ",a.ZWFZYE_CPBH"
            ' Each project segment gets its own column, cut from ZWFZYE_XMBH by LC_XMBH with the
            ' segment length iProjLen.
            For i = 0 To iMaxCount - 1
                Sql &= "," & LC_XMBH("a.ZWFZYE_XMBH", i + 1, iProjLen)
            Next
            Sql &= ",sum((a.ZWFZYE_DQYE - a.ZWFZYE_JFFS + a.ZWFZYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            Sql &= ",sum((a.ZWFZYE_SLDQYE - a.ZWFZYE_SLJFFS + a.ZWFZYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
            Sql &= ",2 as paixu"
            Sql &= " FROM  " & fn_TBName("ZWFZYE", CurYear, "a")
            Sql &= ", " & fn_TBName("ZWKMZD", CurYear, "b")
            Sql &= " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
            Sql &= " and (a.ZWFZYE_DWBH='" & m_AcctNO & "')"
            Sql &= " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & m_AcctNO & "' or b.ZWKMZD_DWBH like '%," & m_AcctNO & ",%')) or b.ZWKMZD_KMLX=1)"
            Sql &= " and a.ZWFZYE_KJND='" & Format(CurYear, "0000") & "'"
            Sql &= " and a.ZWFZYE_KJQJ='" & Format(BegPeriod, "00") & "' "
            Sql &= " and b.ZWKMZD_TX='" & m_KMTX & "'"
            Sql &= " group by a.ZWFZYE_KMBH,a.ZWFZYE_WLDWBH,a.ZWFZYE_BMBH,a.ZWFZYE_ZGBH,a.ZWFZYE_CPBH,a.ZWFZYE_XMBH"
            Sql &= " Order By 1"
            ' Extends ORDER BY to every output column before paixu; with iMaxCount 2 the loop adds
            ' ",2,...,7".
            For i = 1 To iMaxCount + 4
                Sql &= "," & (i + 1)
            Next
            If Sql <> "" Then
                Sql &= ",paixu"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, TranPgr, , iMaxCount + 4) Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        Return True
    End Function
    '记账凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim Sql As String = ""
        OnTranGLVoucher = False

        Sql = "SELECT p.ZWPZK_PZNM"
        Sql &= "," & LC_Date("p.ZWPZK_PZRQ")
        Sql &= ",p.ZWPZK_KJQJ"
        Sql &= ",t.ZWPZLX_LXMC"
        Sql &= ",p.ZWPZK_PZBH"
        Sql &= ",p.ZWPZK_FJZS"
        Sql &= ",f.ZWPZFL_KMBH"
        Sql &= ",y.ZWFZYS_WLDWBH"
        Sql &= ",y.ZWFZYS_BMBH"
        Sql &= ",y.ZWFZYS_ZGBH"
        Sql &= ",y.ZWFZYS_CPBH"
        For i = 0 To iMaxCount - 1
            Sql &= "," & LC_XMBH("y.ZWFZYS_XMBH", i + 1, iProjLen)
        Next
        ' Uses the line summary unless it is null or empty, and then falls back to the dimension
        ' row's YT text.
        Sql &= ",case when f.ZWPZFL_ZY is not null then case when f.ZWPZFL_ZY='' then y.ZWFZYS_YT else f.ZWPZFL_ZY end else y.ZWFZYS_YT end  "
        ' Direction '1' fills the debit column and '2' the credit column, each with 0 otherwise;
        ' the xSQL_IsNull expression picks between the dimension-row value and the line value.
        Sql &= ",case when f.ZWPZFL_JZFX= '1' then " & xSQL_IsNull(m_DataBaseType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end"
        Sql &= ",case when f.ZWPZFL_JZFX= '2' then " & xSQL_IsNull(m_DataBaseType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end"
        Sql &= ",case when f.ZWPZFL_JZFX= '1' then " & xSQL_IsNull(m_DataBaseType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end"
        Sql &= ",case when f.ZWPZFL_JZFX= '2' then " & xSQL_IsNull(m_DataBaseType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end"
        Sql &= ",p.ZWPZK_ZDR "
        Sql &= ",f.ZWPZFL_PZNM"
        Sql &= ",f.ZWPZFL_FLNM"
        Sql &= ",y.ZWFZYS_YSBH"
        Sql &= " from " & fn_TBName("ZWPZK", CurYear, "p")
        Sql &= " inner join " & fn_TBName("ZWPZLX", CurYear, "t")
        Sql &= " on p.ZWPZK_DWBH=t.ZWPZLX_DWBH and p.ZWPZK_LXBH=t.ZWPZLX_LXBH"
        Sql &= " inner join " & fn_TBName("ZWPZFL", CurYear, "f")
        Sql &= " on p.ZWPZK_DWBH=f.ZWPZFL_DWBH and p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        Sql &= " left  join " & fn_TBName("ZWFZYS", CurYear, "y")
        Sql &= " on f.ZWPZFL_DWBH=y.ZWFZYS_DWBH and f.ZWPZFL_PZNM=y.ZWFZYS_PZNM and f.ZWPZFL_FLNM=y.ZWFZYS_FLNM"
        Sql &= " where p.ZWPZK_DWBH='" & m_AcctNO & "' "
        Sql &= " and p.ZWPZK_KJND='" & Format(CurYear, "0000") & "'"
        ' Both bounds are two-digit strings, so BETWEEN compares them as text in period order.
        Sql &= " and p.ZWPZK_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "' "
        Sql &= " and p.ZWPZK_ZFF='0' "
        Sql &= " Order by p.ZWPZK_KJND,p.ZWPZK_KJQJ,p.ZWPZK_PZBH,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, Sql, TranPgr, , iMaxCount + 4) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True

    End Function
    'sKey参数一般由前两位表名和三位字段名组成,调用时大小写均可
    Private Function LC_Option(ByVal sKey As String, Optional ByVal bSystem As Boolean = False) As String
        On Error GoTo ErrorHandler
        LC_Option = ""
        Dim sMKID As String = IIf(bSystem, "LS", "ZW")
        Dim lYear As Long = iCurYear
        Dim sSQL As String
        sSQL = "Select LSGSCS_VALUE "
        sSQL &= " From " & fn_TBName("LSGSCS", lYear)
        sSQL &= " where LSGSCS_KEY='" & sKey & "'"
        sSQL &= " and LSGSCS_MKID='" & sMKID & "' "
        If Not bSystem Then sSQL &= " and LSGSCS_HSDW='" & m_AcctNO & "'"
        mFormInfo.MyP8Client.CommandText = sSQL
        Return mFormInfo.MyP8Client.GetValue.ToString
ErrorHandler:
        Exit Function
    End Function
    ''' <summary>
    ''' Fills vProject by reference with every category code for CurYear and returns how many there
    ''' are; on error it returns 0 and vProject keeps whatever it held before.
    ''' </summary>
    Private Function OnGetProjectCount(ByRef vProject As ArrayList) As Long
        On Error GoTo ErrorHandler
        OnGetProjectCount = 0
        Dim sSQL As String = "Select LSXMLB_LBBH"
        sSQL &= " from " & fn_TBName("LSXMLB", CurYear)
        mFormInfo.MyP8Client.CommandText = sSQL
        vProject = mFormInfo.MyP8Client.GetValues()
        Return vProject.Count
ErrorHandler:
        Exit Function
    End Function
    ''' <summary>
    ''' Builds an SQL expression for segment iIndex of a code made of iLen-character segments with
    ''' one separator between them, starting at (iLen + 1) * (iIndex - 1) + 1. With iLen 3, segment
    ''' 2 starts at 5. A segment made only of zeros is replaced with an empty string.
    ''' </summary>
    Private Function LC_XMBH(ByVal sField As String _
                             , ByVal iIndex As Long _
                             , ByVal iLen As Long) As Object
        Return "Replace(" _
        & xSQL_SubString(m_DataBaseType _
                        , sField _
                        , (iLen + 1) * (iIndex - 1) + 1 _
                        , iLen) _
        & ",'" & Replace(Space(iLen), " ", "0") & "','')"
    End Function
    '重写日期函数
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case m_DataBaseType
            Case eDataBaseType.eDB_Oracle
                Return xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " || '-' || " & xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " || '-' || " & xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                Return xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " + '-' + " & xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " + '-' + " & xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
        End Select
    End Function
End Class
