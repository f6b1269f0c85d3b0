''' <summary>
''' Finds a pharmacy inventory system's SQL Server on this machine, lists its account databases in a
''' tree, and exports finance and inventory data for each checked account. OnP8Start registers the
''' interface settings, and OnP8Search proposes a server name from the registry and an ini file.
''' OnLoadTree fills TVItems through OnLoadAcct or OnLoadAcctMore, and OnLoadTreeItem points the
''' shared client at the picked database and loads years and periods. OnTranProc walks the checked
''' leaves: iniTranPar sets m_sConn, mDBName and sCompanyName, then calls OnTranBatch. OnMyTranProc
''' writes the define file and then the OnTran* steps in a fixed order, each through mExportClass
''' with the shared pAvi progress object.
''' </summary>
Public Class frmHYSSQL

    ''' <summary>
    ''' Interface settings handed to the base form. Its MyP8Client runs every query in this form, so
    ''' each use first sets ConnectionString and CommandText and then calls GetDataTable.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""

    Public Sub New()
        MyBase.New()

        '该调用是 Windows Form 设计器所必需的。
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing and again at the end with the filled settings. The
        ' vClsForm argument is not used; this form's own mFormInfo is registered instead.
        MyBase.OnP8Start(Nothing)
        '设置接口信息
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        ' Both the finance and the inventory flags are declared. OnMyTranProc tests iExportInfo
        ' for these two values to decide which group of export steps runs.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        '导出信息包含库存信息
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a list with at most one Hashtable holding sName (product name plus "V" plus a
    ''' version subkey) and sPara (server name). Any failed check along the way leaves the list
    ''' empty. Example: DisplayName "Foo" and first subkey "2" give the section "FooV2", whose
    ''' ServerName entry in c:\DB_ConnSet.ini becomes sPara.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim RegName As String
        Dim Path As String, DataBase As String
        Dim mHas As Hashtable = New Hashtable
        Dim arrSearchInfo As ArrayList = New ArrayList

        Path = ""
        RegName = ""
        DataBase = ""
        ' A wildcard lookup over installed programs. An empty result means not installed, and the
        ' empty list is returned.
        RegName = CommLib.clsComm.xGetUninstall("*黄药师*")
        If RegName <> "" Then
            ' RegName first holds the uninstall subkey name and is replaced here by that key's
            ' DisplayName. The later ini section is built from the display name.
            RegName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & RegName, "DisplayName", ""))
            Path = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\XSDRJ\InstallPath", "path", ""))
            '获取数据库版本-没有的话，不管了
            If System.IO.Directory.Exists(Path) Then
                Dim Reg() As String
                Reg = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\新生代软件\《黄药师》药业", "")
                ' Only the first enumerated subkey is used. With no subkeys nothing is added, even
                ' when the install folder exists.
                If Reg.Length > 0 Then
                    RegName = RegName & "V" & Reg(0)
                    DataBase = CommLib.DBExpand.xReadProFile("c:\DB_ConnSet.ini", RegName, "ServerName")
                    ' Side effect: the server combo is filled here, before the caller sees the
                    ' returned list.
                    Me.cobServer.Text = DataBase

                    mHas.Add("sName", RegName)
                    mHas.Add("sPara", DataBase)
                    arrSearchInfo.Add(mHas)
                End If
            End If
        End If

        Return arrSearchInfo
    End Function
    '自动搜索获取的AcctServer（路径或者服务器名称）
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Returns False for an empty StartPara or on any error, because the result is set to False
        ' before any work. For a local server name the stored credentials are cleared.
        On Error GoTo Err_Line
        Dim ComputerName As String = ""

        OnAutoSearch = False
        If StartPara <> "" Then
            ComputerName = UCase(System.Net.Dns.GetHostName)
            mFormInfo.AcctServer = StartPara

            ' A match on the uppercased host name, ".", or "(LOCAL)" counts as the local machine.
            ' Uid and password are then blanked, so the saved settings carry no credentials for
            ' it.
            If mFormInfo.AcctServer = ComputerName Or mFormInfo.AcctServer = "." Or mFormInfo.AcctServer = "(LOCAL)" Then
                mFormInfo.AcctUid = ""
                mFormInfo.AcctPwd = ""
            End If
            OnAutoSearch = True
        End If
        Exit Function
Err_Line:
    End Function


    ''' <summary>
    ''' Builds the account table in three rounds on master. First it lists user databases. Then it
    ''' keeps the ones that have a user table named DINNER. Then it reads each kept database's
    ''' dinner table. Each dinner row becomes one account row. The function returns Nothing when
    ''' either of the first two rounds is empty, but an empty, fully shaped table when only the
    ''' third round is empty.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_Line
        Dim v_m0 As DataTable = Nothing
        Dim v_m1 As DataTable = Nothing
        Dim v_m2 As DataTable = Nothing
        Dim sConn As String, sql As String
        Dim i As Integer
        OnLoadAcct = v_m0

        ' bolConWithServer picks the server-name form of the connection. Otherwise the IP,
        ' instance and port fields are used. The same switch appears in every connection built
        ' here.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        sql = ""
        sql = " Select name "
        sql = sql & " from sysdatabases "
        ' System databases, sample databases and UFSYSTEM are left out by name. The comparison
        ' uses upper(name), so it works in any letter case.
        sql = sql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sql = sql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m1 = mFormInfo.MyP8Client.GetDataTable
        sql = ""
        If IsNothing(v_m1) OrElse v_m1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无黄药师药业管理软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To v_m1.Rows.Count - 1
            If sql <> "" Then
                sql = sql & " Union All "
            End If
            ' Each database name goes in twice, escaped two ways. Quotes are doubled inside the
            ' string literal: a'b becomes 'a''b'. Closing brackets are doubled inside the
            ' identifier: a]b becomes [a]]b]. One SELECT per database is joined with Union All.
            sql = sql & " select '" & Replace(CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0)), "'", "''") & "' n1"
            sql = sql & " from [" & Replace(CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
            sql = sql & " where upper(name) ='DINNER' and type ='U'"
        Next i
        ' The ORDER BY is appended once after the loop, so it sorts the whole union rather than
        ' its last branch.
        If sql <> "" Then
            sql = sql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m2 = mFormInfo.MyP8Client.GetDataTable
        sql = ""
        If IsNothing(v_m2) OrElse v_m2.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无黄药师药业管理软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To v_m2.Rows.Count - 1
            If sql <> "" Then
                sql = sql & " Union All "
            End If
            ' Yields three columns: the database name, "database|dinnername", and dinnername.
            ' Database D1 with dinner "Shop" gives "D1|Shop". That string becomes DispName and the
            ' tree text, and iniTranPar later takes the part after "|" as the company name.
            sql = sql & " select '" & Replace(CommLib.clsComm.xFormat(v_m2.Rows(i).Item(0)), "'", "''") & "', '" & Replace(CommLib.clsComm.xFormat(v_m2.Rows(i).Item(0)), "'", "''") & "|' + dinnername,dinnername"
            sql = sql & " from [" & Replace(CommLib.clsComm.xFormat(v_m2.Rows(i).Item(0)), "]", "]]") & "].dbo.dinner"
        Next i
        If sql <> "" Then
            sql = sql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m0 = mFormInfo.MyP8Client.GetDataTable
        ' The result table exists from here on. The empty check below therefore returns an empty
        ' table rather than Nothing, and an error after this point also returns the table built so
        ' far.
        OnLoadAcct = New DataTable
        OnLoadAcct.TableName = "AcctData"
        OnLoadAcct.Columns.Add("ZtBh")
        OnLoadAcct.Columns.Add("ZtName")
        OnLoadAcct.Columns.Add("Database")
        OnLoadAcct.Columns.Add("ServerName")
        OnLoadAcct.Columns.Add("DBType")
        ' DBType holds the enum itself, not text. Rows take m_DataBaseType, which OnLoadTree sets
        ' before calling this function.
        OnLoadAcct.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OnLoadAcct.Columns.Add("DispName")
        OnLoadAcct.Columns.Add("Dinnername")

        If IsNothing(v_m0) OrElse v_m0.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无黄药师药业管理软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To v_m0.Rows.Count - 1
            ' Blank names are skipped, but ZtBh still comes from the loop index. Rows 0 to 2 with
            ' row 1 blank therefore give codes "001" and "003".
            If CommLib.clsComm.xFormat(v_m0.Rows(i).Item(0)) <> "" Then
                Dim row As DataRow = OnLoadAcct.NewRow()
                row.Item("ZtBh") = Format(i + 1, "000")
                row.Item("ZtName") = CommLib.clsComm.xFormat(v_m0.Rows(i).Item(0))
                row.Item("Database") = CommLib.clsComm.xFormat(v_m0.Rows(i).Item(0))
                row.Item("ServerName") = Me.cobServer.Text
                row.Item("DBType") = m_DataBaseType
                row.Item("DispName") = CommLib.clsComm.xFormat(v_m0.Rows(i).Item(1))
                row.Item("Dinnername") = CommLib.clsComm.xFormat(v_m0.Rows(i).Item(2))
                OnLoadAcct.Rows.Add(row)
            End If
        Next i
        Exit Function
' The error message is shown, and the function returns Nothing or the partial table, depending on
' how far it got.
Err_Line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Treats every user database as an account without probing for a dinner table. UFSYSTEM is not
    ''' in the exclusion list here. The result is an empty table, not Nothing, when there are no
    ''' rows.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_Line
        Dim v_m0 As DataTable = Nothing
        Dim v_m1 As DataTable = Nothing
        Dim sConn As String, sql As String
        Dim i As Integer

        OnLoadAcctMore = v_m0

        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' All four name columns repeat the database name. Only column 0 is read below.
        sql = " Select name n1,name n2,name n3,name n4,'' n5 from sysdatabases "
        sql = sql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sql = sql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m1 = mFormInfo.MyP8Client.GetDataTable
        OnLoadAcctMore = New DataTable
        OnLoadAcctMore.TableName = "AcctData"
        OnLoadAcctMore.Columns.Add("ZtBh")
        OnLoadAcctMore.Columns.Add("ZtName")
        OnLoadAcctMore.Columns.Add("Database")
        OnLoadAcctMore.Columns.Add("ServerName")
        OnLoadAcctMore.Columns.Add("DBType")
        OnLoadAcctMore.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OnLoadAcctMore.Columns.Add("DispName")
        OnLoadAcctMore.Columns.Add("Dinnername")

        If IsNothing(v_m1) OrElse v_m1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无黄药师药业管理软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To v_m1.Rows.Count - 1
            If CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0)) <> "" Then
                Dim row As DataRow = OnLoadAcctMore.NewRow()
                row.Item("ZtBh") = Format(i + 1, "000")
                row.Item("ZtName") = CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0))
                row.Item("Database") = CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0))
                row.Item("ServerName") = Me.cobServer.Text
                row.Item("DBType") = m_DataBaseType
                ' For database "D1" at index 0 the display text is "001|D1". iniTranPar splits on
                ' "|", so it takes "D1" as the company name.
                row.Item("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0))
                row.Item("Dinnername") = CommLib.clsComm.xFormat(v_m1.Rows(i).Item(0))
                OnLoadAcctMore.Rows.Add(row)
            End If
        Next i
        Exit Function
Err_Line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is reset with 0, 0 first. The arguments are ignored as inputs; they are
        ' overwritten with the earliest and latest years found and passed back to the base.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Line
        Dim sql As String, v_m1 As DataTable
        sql = ""
        ' Years come only from inbound bill dates, read through m_sConn. OnLoadTreeItem must
        ' therefore have set the connection first.
        sql = "Select distinct year(str_in_date)"
        sql = sql & " from str_in_bill"
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m1 = mFormInfo.MyP8Client.GetDataTable
        ' When no years are found, the message is shown and the function exits with its default
        ' False.
        If IsNothing(v_m1) OrElse v_m1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        ' The query sorts ascending, so the first row holds the earliest year and the last row the
        ' latest. With a single year, start and end are equal.
        iStartYear = v_m1.Rows(0).Item(0)
        iEndYear = v_m1.Rows(v_m1.Rows.Count - 1).Item(0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
Err_Line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_Line
        ' Periods are always 1 to 12, whatever arrPeriod holds and whatever year is selected.
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        Dim arrRet As New ArrayList
        iYear = mFormInfo.iBegYear

        ' These fields are shared with the export steps. OnMyTranProc later replaces them with
        ' iBegPeriod and iEndPeriod.
        BegPeriod = 1
        EndPeriod = 12

        Dim i As Integer
        For i = BegPeriod To EndPeriod
            arrRet.Add(i)
        Next
        MyBase.OnLoadPeriod(arrRet)
        Exit Function
Err_Line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Line
        MyBase.OnLoadTree(Nothing)
        Dim i As Integer
        ' This must run before the loaders, because every account row copies m_DataBaseType into
        ' its DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        ' Nothing leaves the tree empty and skips selection. An empty table gives no nodes, but
        ' the tree is still expanded and OnSelectFristAcct is still called.
        If IsNothing(dt) Then Exit Sub
        For i = 0 To dt.Rows.Count - 1
            Dim mNode As TreeNode
            ' Column 5 is DispName, given the column order ZtBh, ZtName, Database, ServerName,
            ' DBType, DispName, Dinnername. Nodes are flat roots, each carrying its DataRow in
            ' Tag.
            mNode = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            mNode.Tag = dt.Rows(i)
        Next i
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Line:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Runs only for nodes tagged with a DataRow. It repoints the shared client at that account's
    ''' database and then reloads years and periods. m_sConn must be set before OnLoadYear, which
    ''' reads it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim mStr As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' Column 2 is Database. The connection for the account opens that database instead of
            ' master.
            mDBName = vAcct.Item(2)
            ' The full node text, including any "001|" prefix, is shown here. iniTranPar strips
            ' that prefix for sCompanyName.
            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Visits e's child nodes depth first; e is late-bound, so either the TreeView or a TreeNode
    ''' works. A checked leaf tagged with a DataRow triggers iniTranPar, which exports that account.
    ''' Every other node is descended into. It returns True only when a match is among e's direct
    ''' children, otherwise its default False.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each x As System.Windows.Forms.TreeNode In e.Nodes()
            ' AndAlso keeps Tag.GetType from being evaluated on unchecked nodes and on parent
            ' nodes.
            If x.Checked AndAlso x.Nodes.Count = 0 AndAlso x.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(x)
            Else
                GetNode(x)
            End If
        Next
    End Function


    ''' <summary>
    ''' Makes one checked node the current account and then runs its export batch. Accounts are
    ''' handled one after another, each overwriting vAcct, mDBName, sCompanyName and m_sConn.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct.Item(2)

        ' Takes the second segment after "|": "001|D1" gives "D1" and "D1|Shop" gives "Shop". Text
        ' without "|" is used whole, trimmed.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' An empty Then branch means nothing happens when OnCheckInput fails.
        If OnCheckInput() = False Then
        Else
            ' The progress object must exist before GetNode, because every OnTran* step reports
            ' through pAvi and checks pAvi.xStoped.
            pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
            '设置进度条

            mFormInfo.TranPgr = pAvi
            Dim mProStep As p8Form.clsProStep = New p8Form.clsProStep(Me)
            ' The progress bar's step total comes from clsProStep.OnGetSetp. Each export step
            ' below adds one step when it finishes.
            pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)

            GetNode(TVItems)
            Me.OnTranBatchOK()
        End If
    End Function

    ''' <summary>
    ''' Runs the export for the current account. The first step that returns False ends it with
    ''' False, and OnExportOK is then not called. Steps run only when CheckExportFile selects their
    ''' file type.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Year and period range are copied from the base values at run time. The field
        ' initialisers only captured them when the form was built.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1: 1 to 12 gives 12, and 3 to 5 gives 3.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, _
                           BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function


        pAvi.xAddStep()

        '是否包含账务信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Finance steps run in order: period, project type, project, account, GL balance,
            ' voucher. OnTranProjectType resets iMaxProjectCount, which the account, GL balance
            ' and voucher steps then pass on.
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not Me.OnTranPeriod() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not Me.OnTranProjectType() Then Exit Function
            End If

            '扩充1  需要导出项目设置
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not Me.OnTranProject() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not Me.OnTranAccount() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not Me.OnTranGLVoucher() Then Exit Function
            End If

        End If

        '是否包含库存信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Inv) Then
            ' Inventory steps run in order: category, type, item, stock, business type, balance,
            ' list, purchase, sale. The business type codes and the list's type column share the
            ' same I/O prefixes.
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICCate) Then
                If Not Me.OnTranICCate() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICType) Then
                If Not Me.OnTranICType() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICItem) Then
                If Not Me.OnTranICItem() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICStock) Then
                If Not Me.OnTranICStock() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBussType) Then
                If Not Me.OnTranICBussType() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBal) Then
                If Not Me.OnTranICBal() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICList) Then
                If Not Me.OnTranICList() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Buy) Then
                If Not Me.OnTranIC_Buy() Then Exit Function
            End If

            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Sale) Then
                If Not Me.OnTranIC_Sale() Then Exit Function
            End If

        End If
        ' Reached only when every selected step returned True.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

#Region "  生成文件处理子程序 .........."


#Region "  账套信息 .........."

    ''' <summary>
    ''' The current account's row, set by OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Dim vAcct As DataRow
    '////////////////////////////////////////////写每个帐套中的记录
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Field initialisers run when the form is built. CurYear, BegPeriod and EndPeriod are
    ''' reassigned by OnLoadPeriod and OnMyTranProc before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Defaults to SQL Server. OnLoadTree overwrites it from mFormInfo before any account rows are
    ''' built.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed as an argument by the account, GL balance and
    ''' voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Private vItem As DataTable
    Private sItemValue As String

    '月份信息
    Private Function OnTranPeriod() As Boolean
        Dim mStr As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.pAvi, mFormInfo.MyP8Client) Then Exit Function
        ' A stop requested through the progress object makes the step return False, which ends
        ' OnMyTranProc early. Every OnTran* step follows the same export, stop check, add-step
        ' pattern.
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    '需要导出项目设置
    Private Function OnTranProjectType() As Boolean
        Dim mStr As String = ""
        OnTranProjectType = False
        ' When this step is skipped, iMaxProjectCount keeps whatever value it already held.
        iMaxProjectCount = 0
        ' No query text is passed; mStr is empty. The export call is given only the file type and
        ' the shared client.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Connection string for the current account's database. OnLoadYear and HYS_ParentLen repoint
    ''' the shared client to it before querying.
    ''' </summary>
    Private m_sConn As String

    '需要导出项目设置
    Private Function OnTranProject() As Boolean
        Dim mStr As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim mStr As String = ""
        OnTranAccount = False
        ' Unlike the project-type and project exports, this passes iMaxProjectCount in place of 1.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, mStr, Me.pAvi, False, iMaxProjectCount, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim mStr As String = ""
        OnTranGLBal = False
        ' The GL balance is exported either once per period or in a single call with
        ' iMaxProjectCount. For periods 1 to 3 the per-period flags run False, True, True, and
        ' either branch adds exactly one progress step.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                mStr = ""
                ' When OnIsZZGLBal holds, there is one call per period, and the sixth argument is
                ' False only for the first period. xAddStep is called after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mStr, Me.pAvi, i > BegPeriod, 1, "") Then Exit Function
                If Me.pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            mStr = ""
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mStr, Me.pAvi, False, iMaxProjectCount, "") Then Exit Function
            If Me.pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim mStr As String = ""
        OnTranGLVoucher = False
        mStr = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mStr, Me.pAvi, False, iMaxProjectCount, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

#End Region

#Region " 进销存信息 .........."

    Private Function OnTranICCate() As Boolean
        Dim mStr As String = ""
        OnTranICCate = False
        ' Non-leaf goods rows (is_mx = 'N') serve as categories, giving id and name, deduplicated
        ' and sorted by id.
        mStr = "SELECT distinct goods_id"
        mStr = mStr & ",goods_name"
        mStr = mStr & " FROM goods "
        mStr = mStr & " where is_mx = 'N'"
        mStr = mStr & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranICType() As Boolean
        Dim mStr As String = ""
        OnTranICType = False
        mStr = "SELECT '01' , '国产药品'"
        mStr = mStr & vbCrLf & " union all SELECT '02' , '国产注射剂'"
        mStr = mStr & vbCrLf & " union all SELECT '03' , '进口药品'"
        mStr = mStr & vbCrLf & " union all SELECT '04' , '进口注射剂'"
        mStr = mStr & vbCrLf & " union all SELECT '05' , '医疗器械'"
        mStr = mStr & vbCrLf & " union all SELECT '06' , '中药引片'"
        mStr = mStr & vbCrLf & " union all SELECT '07' , '普通商品'"
        mStr = mStr & vbCrLf & " union all SELECT '08' , '中药'"
        mStr = mStr & vbCrLf & " union all SELECT '','无需验收' "
        mStr = mStr & " order by 1"
        ' This file type is written by xExportZeroFile, which takes only the path, the file type
        ' and the progress object.
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICType, Me.pAvi) Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranICItem() As Boolean
        Dim mStr As String = ""
        OnTranICItem = False
        '     不建档案直接导入
        ' goods_id 编码
        ' goods_name  名称
        '     goods_id 分类
        '     rkys 简拼
        '     spec 规格
        '     goods_unit 单位
        '     0  默认数量小数位          <----hys该列全是0
        '     0          <----hys该列全是0 或错的 1
        '0 默认金额小数位          <----hys该列全是0
        ' 管理方式 6        null=找不到导入不了

        mStr = "SELECT goods_id"
        mStr = mStr & ",goods_name"
        ' The category is the goods code's parent prefix. With parent length 5, "0102003" gives
        ' "01020". HYS_ParentLen runs its own queries on the shared client while this text is
        ' being built, before the export call. A result of 0 makes left() return an empty string.
        mStr = mStr & ",left(goods_id," & HYS_ParentLen("goods_id") & ")"
        mStr = mStr & ",rkys"
        mStr = mStr & ",spec"
        mStr = mStr & ",goods_unit"
        mStr = mStr & ",0"
        mStr = mStr & ",0"
        mStr = mStr & ",0"
        mStr = mStr & ",6"   '服务金征 2 或 总帐 6 未自动分配的要导入
        mStr = mStr & " FROM goods "
        ' Only leaf goods rows (is_mx = 'Y') are exported as items.
        mStr = mStr & " where is_mx='Y'"
        mStr = mStr & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranICStock() As Boolean
        Dim mStr As String = ""
        OnTranICStock = False
        mStr = "SELECT store_id"
        mStr = mStr & ",store_name"
        mStr = mStr & " FROM store"
        ' Only leaf stores are exported.
        mStr = mStr & " where is_mx='Y'"
        mStr = mStr & " Order by 1 "
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    '入库类型无
    Private Function OnTranICBussType() As Boolean
        Dim mStr As String = ""
        OnTranICBussType = False
        mStr = "SELECT 'I' + str_in_type_id"
        mStr = mStr & ",str_in_type_name"
        mStr = mStr & ",0"
        mStr = mStr & " FROM str_in_type "
        mStr = mStr & " union all"
        mStr = mStr & " SELECT 'O' + str_out_type_id"
        mStr = mStr & ",str_out_type_name"
        mStr = mStr & ",1"
        mStr = mStr & " FROM str_out_type "
        mStr = mStr & "  order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranICBal() As Boolean
        '[计量单位] CHAR(4),
        ' [期初结存数量]        float,
        ' [期初实存数量]        float,
        ' [期初含税结存金额]    money,
        ' [期初不含税结存金额]  money,
        ' [期初含税实存金额]    money,
        ' [期初不含税实存金额]  money,

        '    [期末结存数量]        float,
        '   [期末实存数量]        float,
        '   [期末含税结存金额]    money,
        '  [期末不含税结存金额]  money,
        '  [期末含税实存金额]    money,
        '  [期末不含税实存金额]  money
        '本期入库数量	float,
        '本期入库含税金额	money,
        '本期入库不含税金额	money,
        '本期出库数量	float,
        '本期出库含税金额	money,
        '本期出库不含税金额	money
        '成本单价不含税	money,
        '成本单价含税	money,
        '生产厂家	varchar(80)		,
        '批号	varchar(40)		,
        '批准文号	varchar(40)		,
        '生产日期	smalldatetime,
        '有效期至	smalldatetime


        Dim mStr As String = ""
        Dim i As Integer
        Dim sBegDate As Date, sEndDate As Date

        OnTranICBal = False
        '获取期初库存数量不含税金额，花费２分钟
        mStr = ""
        ' Builds one SELECT per period joined by UNION ALL, each giving one row per leaf goods
        ' item. Because the subqueries from HYS_IC_Bal refer to goods.goods_id, they are evaluated
        ' per goods row of each branch's FROM goods.
        For i = BegPeriod To EndPeriod
            sBegDate = CommLib.clsComm.xOnGetBegDate(CurYear, i, 0)
            sEndDate = CommLib.clsComm.xOnGetEndDate(CurYear, i, 0)
            '会计期初-期初结存数量 = 期初数量  - 上年结转数量 
            '会计期初-期初结存金额 = 期初金额  - 上年结转金额
            '会计期初-期初实存数量 = 期初数量  - 上年结转数量 
            '会计期初-期初实存金额 = 期初金额  - 上年结转金额

            '对不含税，分别计算；结存和实存       A=1期初结存金额不含税 - 2期初结存不含税(-出库)      =期初结存数量不含税
            '对不含税，分别计算；结存和实存       B=1期初结存数量不含税 - A                          =本期数量实防不含税
            '对含税  ，分别计算；结存和实存       C=结存金额含税 - A                              =期初金额
            '对含税  ，分别计算；结存和实存       D=实存金额含税 -B                               =本期金额

            '期末计算：总帐=期初
            '期末结存数量含税 = (结存，所有入库-出库) + 期初结存数量 
            '期末结存金额含税 = (结存，所有入库-出库) + 期初结存不含税(-出库)
            '期末结存数量不含税 = 结存金额含税 - A 
            '期末结存不含税金额 += -出库)
            '分别计算: 结存和实存

            If i = BegPeriod Then
                ' The first period's SELECT starts the text. Every later period is prefixed with
                ' UNION ALL.
                mStr = ""
            Else
                mStr = mStr & vbCrLf & " UNION ALL" & vbCrLf '即是结存数量信息，又是实存数量信息 
            End If
            ' The period number is a literal first column, so ORDER BY 1,2 groups rows by period
            ' and then by goods code.
            mStr = mStr & " SELECT " & CStr(i)
            mStr = mStr & ",goods_id"
            '总帐期初结存数量 = 期初 - 期初实存数量
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), True, False) & _
                " -" & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), False, False)

            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), True, True) & _
                " -" & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), False, True)
            mStr = mStr & vbCrLf & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"

            ' These four cover only the period itself, from sBegDate through the whole of
            ' sEndDate, as inbound quantity, inbound amount, outbound quantity and outbound
            ' amount.
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, sBegDate, sEndDate, True, False) ' <----期末结存数量'总帐
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, sBegDate, sEndDate, True, True)  ' <----期末含税结存金额'总帐
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, sBegDate, sEndDate, False, False) ' <----期末实存数量
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, sBegDate, sEndDate, False, True)  ' <----期末含税实存金额

            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) + 1), True, False) & _
                " - " & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), False, False)
            mStr = mStr & vbCrLf & "," & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) + 1), True, True) & _
                " - " & HYS_IC_Bal(i, CDate(CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0)), CDate(CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) - 1), False, True)

            mStr = mStr & vbCrLf & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"
            mStr = mStr & ",0"

            mStr = mStr & " FROM goods"
            mStr = mStr & " where is_mx='Y'"
        Next
        ' The ORDER BY is added once after all periods, so it sorts the whole union.
        mStr = mStr & " ORDER BY  1,2 "
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranICList() As Boolean
        '    收发单号	varchar(12)		,
        '商品编码	varchar(20),	<------
        '单据日期	smalldatetime,
        '业务类型编码	varchar(4)		,日期	occur_date, <--
        ' 存货编码	varchar(20)		,数量	occur_qty,
        ' 发票号	varchar(20)		,仓库编码	Store_id,
        '收发标志	int,
        '单价	money,   <--
        '金额	money,
        '摘要	varchar(40)	,
        '部门	varchar(30)	,
        '计划单号	varchar(20)		,
        '收发类别编码	varchar(5)	,
        '生产日期	smalldatetime,
        '有效期至	smalldatetime   <---行号从零开始
        ' 行号	int		
        Dim mStr As String = ""
        OnTranICList = False
        ' Lists inbound and outbound detail lines dated within the export range as one union. The
        ' party name falls back to the raw come_from or come_to code when no vendor or customer
        ' matches. Inbound lines use price and outbound lines use costprice, each with amount =
        ' price × qty.
        mStr = "SELECT NULL"
        mStr = mStr & ",'I'+m.str_in_type_id"
        mStr = mStr & ",m.str_in_bill_id"
        mStr = mStr & ",m.str_in_date"
        mStr = mStr & ",m.store_id"
        mStr = mStr & ",''"
        mStr = mStr & ",isnull(c.vendor_name,m.come_from)"
        mStr = mStr & ",b.goods_id"
        mStr = mStr & ",b.price"
        mStr = mStr & ",b.qty"
        mStr = mStr & ",b.price*b.qty"
        mStr = mStr & ",0"
        mStr = mStr & ",0"
        mStr = mStr & ",m.remark"
        mStr = mStr & ",'' "
        mStr = mStr & ",b.DSort "
        mStr = mStr & " FROM str_in_bill m "
        mStr = mStr & " INNER JOIN str_in_bill_detail b ON m.str_in_bill_id = b.str_in_bill_id"
        mStr = mStr & " left JOIN vendor c on m.come_from = c.vendor_id"
        ' The range runs from the start of BegPeriod to the end of EndPeriod plus one day, and
        ' BETWEEN includes both ends.
        mStr = mStr & " WHERE m.str_in_date BETWEEN convert(datetime,'" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "') AND convert(datetime,'" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "')+1"
        mStr = mStr & vbCrLf & " union all " & vbCrLf

        mStr = mStr & " SELECT NULL"
        mStr = mStr & ",'O'+m.str_out_type_id"
        mStr = mStr & ",m.str_out_bill_id"
        mStr = mStr & ",m.str_out_date"
        mStr = mStr & ",m.store_id"
        mStr = mStr & ",''"
        mStr = mStr & ",isnull(c.customer_name,m.come_to)"
        mStr = mStr & ",b.goods_id"
        mStr = mStr & ",b.costprice"
        mStr = mStr & ",b.qty"
        mStr = mStr & ",b.costprice*b.qty"
        mStr = mStr & ",0"
        mStr = mStr & ",0"
        mStr = mStr & ",m.remark"
        mStr = mStr & ",'' "
        mStr = mStr & ",b.DSort "
        mStr = mStr & " FROM str_out_bill m "
        mStr = mStr & " INNER JOIN str_out_bill_detail b ON m.str_out_bill_id = b.str_out_bill_id"
        mStr = mStr & " left JOIN customer c on m.come_to = c.customer_id"
        mStr = mStr & " WHERE m.str_out_date BETWEEN convert(datetime,'" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "') AND convert(datetime,'" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "')+1"
        ' Sorted by column 4 (date), column 2 (type code), column 3 (bill id) and column 16 (line
        ' order DSort).
        mStr = mStr & " ORDER BY 4,2,3,16"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranIC_Buy() As Boolean
        Dim mStr As String = ""
        OnTranIC_Buy = False
        ' Purchase lines come only from inbound types '5' and 'B'. The inner joins to batch and
        ' goods drop lines with no matching batch or goods row.
        mStr = "SELECT NULL"
        mStr = mStr & ",m.str_in_date"
        mStr = mStr & ",t.str_in_type_name"
        mStr = mStr & ",m.str_in_bill_id"
        mStr = mStr & ",''"
        mStr = mStr & ",isnull(c.vendor_name,m.come_from)"
        mStr = mStr & ",'人民币'"
        mStr = mStr & ",1"
        mStr = mStr & ",b.goods_id"
        mStr = mStr & ",b.qty"
        mStr = mStr & ",g.goods_unit"

        mStr = mStr & ",b.price"

        mStr = mStr & ",b.qty*b.price"
        mStr = mStr & ",1"
        ' The rate is exported as a fraction, and tax is taken out of a tax-inclusive amount. With
        ' qty 2, price 113 and rate 13, the amount is 226, the rate 0.13 and the tax 226 × 13 /
        ' 113 = 26. A missing rate counts as 0, giving 0 tax.
        mStr = mStr & ",isnull(p.tax_rate,0)/100"
        mStr = mStr & ",b.qty*b.price*isnull(p.tax_rate,0)/(100+isnull(p.tax_rate,0))"
        mStr = mStr & ",m.remark"
        mStr = mStr & ",''"
        mStr = mStr & ",''"
        mStr = mStr & " FROM str_in_bill m "
        mStr = mStr & " INNER JOIN str_in_bill_detail b ON m.str_in_bill_id = b.str_in_bill_id"
        mStr = mStr & " inner JOIN batch p on b.batch_id = p.batch_id"
        mStr = mStr & " inner JOIN goods g on b.goods_id = g.goods_id"
        mStr = mStr & " left JOIN vendor c on m.come_from = c.vendor_id"
        mStr = mStr & " left JOIN str_in_type t on m.str_in_type_id=t.str_in_type_id"
        mStr = mStr & " WHERE m.str_in_date BETWEEN convert(datetime,'" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "') AND convert(datetime,'" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "')+1"
        mStr = mStr & " and m.str_in_type_id in ( '5', 'B')"
        mStr = mStr & " Order by m.str_in_bill_id, b.DSort"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranIC_Sale() As Boolean
        Dim mStr As String = ""
        OnTranIC_Sale = False
        mStr = ""
        ' Sales lines come only from outbound types '3', '4', 'B' and 'F'. They use real_price and
        ' the detail row's own Tax_rate with the same tax-inclusive formula: qty 3, real_price 10
        ' and rate 0 give tax 0. There is no ORDER BY, so row order is left to the server.
        mStr = "SELECT NULL"
        mStr = mStr & ",m.str_out_date"
        mStr = mStr & ",t.str_out_type_name"
        mStr = mStr & ",m.str_out_bill_id"
        mStr = mStr & ",''"
        mStr = mStr & ",Isnull(c.customer_name,  m.come_to)"
        mStr = mStr & ",'人民币'"
        mStr = mStr & ",1"
        mStr = mStr & ",b.goods_id"
        mStr = mStr & ",b.qty"
        mStr = mStr & ",g.goods_unit"
        mStr = mStr & ",b.real_price"
        mStr = mStr & ",b.qty*b.real_price"
        mStr = mStr & ",1"
        mStr = mStr & ",isnull(b.Tax_rate,0)/100"
        mStr = mStr & ",b.qty*b.real_price*isnull(b.Tax_rate,0)/(100+isnull(b.Tax_rate,0))"
        mStr = mStr & ",m.remark"
        mStr = mStr & ",''"
        mStr = mStr & ",''"
        mStr = mStr & " FROM str_out_bill m "
        mStr = mStr & " INNER JOIN str_out_bill_detail b ON m.str_out_bill_id = b.str_out_bill_id"
        mStr = mStr & " inner JOIN goods g on b.goods_id = g.goods_id"
        mStr = mStr & " left JOIN customer c on m.come_to = c.customer_id"
        mStr = mStr & " left JOIN str_out_type t on m.str_out_type_id=t.str_out_type_id"
        mStr = mStr & " WHERE m.str_out_date BETWEEN convert(datetime,'" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "') AND convert(datetime,'" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "')+1"
        mStr = mStr & " and m.str_out_type_id in ( '3', '4', 'B', 'F') "
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, mStr, Me.pAvi, False, 1, "") Then Exit Function
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

#End Region

    Function CheckExportFile(i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the list of chosen export file types contains this type. It gates every
        ' OnTran* step in OnMyTranProc.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#Region " 获取上层科目长度信息 .........."

    ''' <summary>
    ''' Returns the length of a code's parent prefix for a classlevel row. It reads levelno, then
    ''' adds up level01 to level(n-1). With levelno 3, level01 = 2 and level02 = 3, the result is 5.
    ''' It returns 0 when levelno is 1, and 0 with a message when no row exists.
    ''' </summary>
    Private Function HYS_ParentLen(ByVal sItem As String) As Long
        On Error GoTo Err_Line
        Dim i As Long = 0, j As Long = 0
        Dim sql As String, v_m1 As DataTable
        HYS_ParentLen = 0 '没有找到为0则为末极
        sql = "Select levelno "
        sql = sql & " from classlevel"
        ' The id comparison is lowercased on both sides, so it ignores case. The only caller
        ' passes the literal "goods_id".
        sql = sql & " where lower(id) ='" & LCase(sItem) & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        v_m1 = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(v_m1) OrElse v_m1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套ParentLen信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        For i = 0 To v_m1.Rows.Count - 1
            ' Column names get a two-digit suffix, so j = 1 reads level01. When more than one row
            ' matches, the lengths of all rows are added together.
            For j = 1 To CommLib.clsComm.xFormat(v_m1.Rows(i)(0), CommLib.clsComm.iDataFormat.iInteger) - 1
                sql = "Select level" & Format(j, "00")
                sql = sql & " from classlevel"
                sql = sql & " where lower(id) ='" & LCase(sItem) & "'"
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                mFormInfo.MyP8Client.CommandText = sql
                Dim v_m2 As DataTable = mFormInfo.MyP8Client.GetDataTable
                HYS_ParentLen = HYS_ParentLen + CommLib.clsComm.xFormat(v_m2.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
            Next
        Next
        Exit Function
Err_Line:
        ' Errors are swallowed: the function returns whatever total had been reached.
        Exit Function
    End Function

#End Region


#Region " 进销存信息函数  .........."

    ''' <summary>
    ''' Returns SQL text, not a value: a scalar subquery summing inbound quantities (bIn) or
    ''' outbound ones, optionally multiplied by price or costprice (bAmt). It is tied to
    ''' goods.goods_id, so the calling query must select FROM goods unaliased. The result is wrapped
    ''' in isnull(...,0), so goods with no bills give 0 rather than NULL.
    ''' </summary>
    Private Function HYS_IC_Bal(ByVal iPeriod As Long, ByVal sBegDate As Date, ByVal sEndDate As Date, ByVal bIn As Boolean, ByVal bAmt As Boolean) As String
        If bIn = True Then
            HYS_IC_Bal = "select sum(b.qty" & IIf(bAmt, " * b.price", "") & ") "
            HYS_IC_Bal = HYS_IC_Bal & " from str_in_bill m"
            HYS_IC_Bal = HYS_IC_Bal & " inner join str_in_bill_detail b on m.str_in_bill_id=b.str_in_bill_id"
            HYS_IC_Bal = HYS_IC_Bal & " WHERE b.goods_id=goods.goods_id"
            ' A bound equal to the zero date is left out. Passing that date as sBegDate means
            ' "from the first bill on".
            If CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) <> CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) Then
                HYS_IC_Bal = HYS_IC_Bal & " and m.str_in_date >= convert(datetime,'" & CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) & "') "
            End If
            If CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) <> CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) Then
                ' "< end + 1" keeps the whole end day. An end of D covers bills dated on D, and an
                ' end of sBegDate - 1 stops just before sBegDate.
                HYS_IC_Bal = HYS_IC_Bal & " and m.str_in_date < convert(datetime,'" & CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) & "')+1"
            End If
        Else
            HYS_IC_Bal = "select sum(b.qty" & IIf(bAmt, " * b.costprice", "") & ") "
            HYS_IC_Bal = HYS_IC_Bal & " from str_out_bill m"
            HYS_IC_Bal = HYS_IC_Bal & " inner join str_out_bill_detail b on m.str_out_bill_id=b.str_out_bill_id"
            HYS_IC_Bal = HYS_IC_Bal & " WHERE b.goods_id=goods.goods_id"
            If CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) <> CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) Then
                HYS_IC_Bal = HYS_IC_Bal & " and m.str_out_date >= convert(datetime,'" & CommLib.clsComm.xFormat(sBegDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) & "') "
            End If
            If CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) <> CommLib.clsComm.xFormat(0, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) Then
                HYS_IC_Bal = HYS_IC_Bal & " and m.str_out_date < convert(datetime,'" & CommLib.clsComm.xFormat(sEndDate, CommLib.clsComm.iDataFormat.iDate, Nothing, 0) & "')+1"
            End If
        End If
        HYS_IC_Bal = "isnull((" & HYS_IC_Bal & "),0)"
    End Function


#End Region

#End Region
    Dim BegDate As String
    Dim EndDate As String
    ''' <summary>
    ''' Database name of the current account, taken from the row's Database column by OnLoadTreeItem
    ''' and iniTranPar. It is the database that m_sConn opens.
    ''' </summary>
    Dim mDBName As String = ""

End Class
