' Lists a finance package's accounting sets and exports the chosen sets' periods, accounts,
' balances and vouchers through the shared export class. Sets come from Windows uninstall registry
' entries, an INI file, a standalone database file or a server database list, and each becomes a
' tree node tagged with a DataRow whose third column names the database. OnLoadTreeItem and
' OnTranProc turn that row into m_sConn, which every export query runs on through
' mFormInfo.MyP8Client, and OnTranProc creates the progress object pAvi that every export step
' reads. m_DataBaseType, set in OnLoadTree, picks the Anywhere or SQL step set; both run the same
' steps in the same order. The project-type step sets iMaxProjectCount, which later steps read, so
' that step must come first.
Imports CommLib.clsComm
Imports SysProg
Imports CommLib.clsExportTran
Imports CommLib
Imports p8Form

Public Class frmNysCW
    Inherits p8Form.frmP8Form

    Dim mFormInfo As New clsForm
    ''' <summary>
    ''' Row from the acct tables built below, with columns sName, sDBType, sDBName, sIP and sMM in
    ''' that order, so index 2 is the database name used for connections.
    ''' </summary>
    Dim vAcct As DataRow            'frmFindAcct返回值
    Dim pAvi As clsProgress         '进度条窗体
    Dim lPeriodCount As Integer     '帐期数
    Dim lDays As Integer            '总天数

    Dim CurYear As Integer
    Dim BegPeriod As Integer        '导出起始账期
    Dim EndPeriod As Integer        '导出截至账期

    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree; it chooses between the Anywhere and SQL branches of
    ''' loading and exporting.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType

    '扩展导出使用
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Set only by the project-type steps (0 for Anywhere, 3 for SQL) and passed to the account,
    ''' balance and voucher exports; if that step is not selected, the previous value (initially 0)
    ''' is used.
    ''' </summary>
    Dim iMaxProjectCount As Integer     '多核算数量
    ''' <summary>
    ''' Connection string built from the selected node's sDBName; it must be set before OnLoadYear
    ''' or any export step runs.
    ''' </summary>
    Dim m_sConn As String
    Dim m_Curdbname As String
    Dim vProj As Object
    ''' <summary>
    ''' Takes the base form's year, period range and export info before the controls exist;
    ''' OnMyTranProcAnywhere and OnMyTranProcSQL read them again at export time, so these values
    ''' only cover the time before the first export.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.CurYear = Me.iCurYear
        Me.BegPeriod = Me.iBegPeriod
        Me.EndPeriod = Me.iEndPeriod
        Me.iExportInfo = Me.mArrExportInfo
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Calls the base once with Nothing and again with the filled mFormInfo, so the settings made
    ''' between the two calls reach the base only through the second call. Anywhere and SQL Server
    ''' are both allowed, Anywhere is the default, and only financial export info is offered.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        With mFormInfo
            .eCollectType = eCollectType.DataBase
            .IntArrDataBaseType = New Integer() {eDataBaseType.eDB_AnyWhere, eDataBaseType.eDB_SQLServer}
            .IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}

            .eDataBaseType = eDataBaseType.eDB_AnyWhere
            .AcctUsePath = False
            .AcctFile = "nbuilder.ini"
            .AcctFileCaption = "卓帐财务软件帐套文件(nbuilder.ini)"
            .DataUsePath = False
            .DataFile = "*.db"
            .DataFileCaption = "卓帐财务Anywhere数据文件(*.db)"
        End With
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns one Hashtable per matching installed program, holding its display name under sName
    ''' and its install folder under sPara.
    ''' </summary>
    Public Overloads Overrides Function OnP8Search() As ArrayList
        Dim hashTab As New Hashtable
        Dim arrAcctRtn As ArrayList = New ArrayList
        Dim sPath As String = ""
        ' Enumerates the subkey names under the machine-wide Uninstall key; each name is both
        ' matched against the pattern and used to read that entry's values.
        Dim arrSoftWare() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i As Long = 0 To arrSoftWare.Length - 1
            sName = xFormat(arrSoftWare(i))
            If sName Like "*卓帐*财务软件*" Then
                sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "UninstallString", "")
                ' Cuts the install folder out of the uninstall command line; if the command line
                ' lacks the expected markers, the folder comes back empty but the entry is still
                ' added.
                sPath = xGetSoftWarePath(sPath)

                ' sName is reused here: from now on it holds the DisplayName value rather than the
                ' key name that was matched.
                sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
                hashTab = New Hashtable
                hashTab.Add("sName", sName)
                hashTab.Add("sPara", sPath)
                arrAcctRtn.Add(hashTab)
            End If
        Next
        Return arrAcctRtn
    End Function
    ''' <summary>
    ''' Treats StartPara as a folder and succeeds only when it holds nbuilder.ini; an empty
    ''' StartPara or a missing file returns False without changing mAcctFile.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err
        Dim bol As Boolean = False
        If StartPara = "" Then Return bol
        Dim sFile As String = StartPara & "\nbuilder.ini"
        If System.IO.File.Exists(sFile) Then
            mFormInfo.mAcctFile = sFile
            bol = True
            cobServer.Text = sFile
        End If
        Return bol
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return bol
    End Function
    ''' <summary>
    ''' The incoming list is ignored and the base always receives an empty list.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim Temp As ArrayList = New ArrayList
        MyBase.OnTranTableProc(Temp, v)

    End Sub
    ''' <summary>
    ''' Builds the account table from an INI file whose system section gives a count N and whose
    ''' sections data1..dataN give each set's keys.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim lNum As Integer
        Dim i As Integer
        Dim dRow As DataRow

        Dim strDwmc, strZb, strDbName, strDbIp, strMm As String

        If sFile = "" Then Exit Function
        If Not IO.File.Exists(sFile) Then
            MsgBox("卓帐财务配置文件丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' The count read here bounds the loop, so sections past dataN are never read.
        lNum = DBExpand.xReadProFile(sFile, "system", "datacount")

        ' On an empty path, a missing file or a zero count this returns Nothing, and OnLoadTree
        ' leaves the tree empty.
        If lNum = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("sName")
        dt.Columns.Add("sDBType")
        dt.Columns.Item("sDBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("sDBName")
        dt.Columns.Add("sIP")
        dt.Columns.Add("sMM")

        For i = 0 To lNum - 1
            strDbName = DBExpand.xReadProFile(sFile, "data" & (i + 1), "datams")
            strZb = xFormat(DBExpand.xReadProFile(sFile, "data" & (i + 1), "datalx"))
            strDwmc = DBExpand.xReadProFile(sFile, "data" & (i + 1), "datamc")
            strDbIp = DBExpand.xReadProFile(sFile, "data" & (i + 1), "dataip")
            strMm = DBExpand.xReadProFile(sFile, "data" & (i + 1), "datamm")

            ' A section is skipped when either datams or datamc is empty, so the table can have
            ' fewer rows than the count.
            If Not strDbName = "" And Not strDwmc = "" Then
                dRow = dt.NewRow
                dRow("sName") = strDbName
                ' Only the one datalx literal in the Case makes a standalone file set; any other
                ' value, including an empty one, is treated as SQL Server.
                Select Case strZb
                    Case "单机版数据库"
                        dRow("sDBType") = eDataBaseType.eDB_AnyWhere
                        ' Standalone files are taken to sit beside the INI; for example, an INI at
                        ' C:\A\nbuilder.ini and datamc x.db give C:\A\x.db.
                        dRow("sDBName") = xGetPathName(sFile) & "\" & strDwmc
                    Case Else
                        dRow("sDBType") = eDataBaseType.eDB_SQLServer
                        dRow("sDBName") = strDwmc
                End Select

                dRow("sIP") = strDbIp
                dRow("sMM") = strMm
                dt.Rows.Add(dRow)
            End If

        Next
        Return dt
    End Function
    ''' <summary>
    ''' Builds the account table from the server's database list; unlike OnLoadAcctFile it always
    ''' returns a table, and that table is empty when nothing is found.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim rtnVal As DataTable = Nothing
        Dim arrAcct As New ArrayList

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("sName")
        dt.Columns.Add("sDBType")
        dt.Columns.Item("sDBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("sDBName")
        dt.Columns.Add("sIP")
        dt.Columns.Add("sMM")

        rtnVal = dt

        ' Asks the base helper for databases that contain sys_dwzl; only the first DataTable of
        ' the returned list is used.
        arrAcct = DBExpand.xSQL_FindDB(Me.m_DataBaseType, mFormInfo.MyP8Client, "sys_dwzl", 0)

        If CType(arrAcct(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
        Else
            For iAcct As Integer = 0 To CType(arrAcct(0), DataTable).Rows.Count - 1
                Dim dRow As DataRow = dt.NewRow
                ' The first column of each found row serves as both the displayed name and the
                ' database name, and the server and password come from the form's text boxes.
                dRow("sName") = CType(arrAcct(0), DataTable).Rows(iAcct).Item(0)
                dRow("sDBType") = Me.m_DataBaseType
                dRow("sDBName") = CType(arrAcct(0), DataTable).Rows(iAcct).Item(0)
                dRow("sIP") = Me.cobServer.Text
                dRow("sMM") = Me.txtPWD.Text
                dt.Rows.Add(dRow)
            Next
            rtnVal = dt
        End If

        Return rtnVal
    End Function
    ''' <summary>
    ''' Makes a one-row table for a single Anywhere database file; for any other database type the
    ''' table comes back with no rows, so the tree stays empty.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable    '临时使用


        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("sName")
        dt.Columns.Add("sDBType")
        dt.Columns.Item("sDBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("sDBName")
        dt.Columns.Add("sIP")
        dt.Columns.Add("sMM")

        If Me.m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            Dim R As DataRow = dt.NewRow
            Dim strConn As String = "", sAcctName As String = ""

            strConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            ' Reads the set name from the file itself; GetSQLValues gives an empty string on any
            ' error or empty result.
            sAcctName = GetSQLValues(strConn, "select dwmc from sys_dwzl where ztbh='admin'")
            ' Falls back to the file name without extension when the lookup gives nothing.
            R("sName") = IIf(sAcctName <> "", sAcctName, clsComm.xGetFileNameWOExt(sFile))
            R("sDBType") = Me.m_DataBaseType
            R("sDBName") = sFile
            R("sIP") = Me.cobServer.Text
            R("sMM") = Me.txtPWD.Text
            dt.Rows.Add(R)

        End If

        Return dt
    End Function
    ''' <summary>
    ''' Both load types reach the same database-list loader.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Return OnLoadAcctMore()
    End Function
    ''' <summary>
    ''' Runs the export once per checked tree node and finishes with OnTranBatchOK. The progress
    ''' object and step plan must exist before any export step, because each step calls pAvi.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = Me.pAvi

        Dim ProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)

        ' Nodes are visited in tree order; unchecked nodes are skipped, and each checked node
        ' rebuilds m_sConn and sCompanyName before the base batch runs for it.
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            '修正数据有效性
            If TVItems.Nodes.Item(i).Checked = True Then
                '取帐套信息
                Me.vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)

                ' With bolConWithServer, the credentials stored in mFormInfo are used and the IP,
                ' instance and port are left empty; otherwise all five values come from the form's
                ' text boxes.
                If Me.bolConWithServer Then
                    Me.m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.vAcct(2), "", "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                Else
                    Me.m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.vAcct(2), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                ' A node text with a bar yields its second bar-separated piece, trimmed; for
                ' example, "01 | Firm | x" gives "Firm".
                If InStr(TVItems.Nodes.Item(i).Text, "|") > 0 Then
                    Me.sCompanyName = Trim(Split(TVItems.Nodes.Item(i).Text, "|")(1))
                Else
                    Me.sCompanyName = Trim(TVItems.Nodes.Item(i).Text)
                End If

                MyBase.OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Rebuilds the tree from scratch. The source depends on the collect style, then on the
    ''' database type, then on the load type, and any path that yields Nothing leaves the tree
    ''' cleared.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err
        MyBase.OnLoadTree(Nothing)
        Dim dt As DataTable
        Dim sAcctFile As String = ""
        '取数据库类型
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        dt = Nothing
        ' In account-file mode vData replaces the stored INI path only when it names an existing
        ' file; otherwise the last stored path is loaded again.
        If Me.mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            If System.IO.File.Exists(vData) Then
                mFormInfo.mAcctFile = vData
            End If
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            If Me.m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
                dt = OnLoadDataFile(vData)
            Else
                ' A load type other than Acct or AcctMore leaves dt as Nothing, and the sub exits
                ' with an empty tree.
                If Me.m_eLoadType = eLoadType.Acct Then
                    dt = OnLoadAcct()
                ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
                    dt = OnLoadAcctMore()
                End If
            End If
        End If
        If dt Is Nothing Then Exit Sub

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Node text is column 0 (sName), and the whole DataRow rides in Tag for OnLoadTreeItem
            ' and OnTranProc.
            Dim TNode As TreeNode = TVItems.Nodes.Add(dt.Rows(i)(0))
            TNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()

        ' Runs only when at least the table existed; the helper is handed the freshly filled tree.
        Call OnSelectFristAcct(TVItems)
        Exit Sub
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Prepares the selected node: it builds the connection, sets the company name and then fills
    ''' the year and period lists. The base handler is called both at the start and at the end.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo err
        MyBase.OnLoadTreeItem(Nothing)

        Me.vAcct = CType(e.Tag, DataRow)
        ' Column 2 is sDBName, which is a full file path for standalone sets and a database name
        ' on a server.
        Me.m_Curdbname = Me.vAcct(2)

        ' An empty database name stops before any connection, year or period work, so those lists
        ' keep their earlier contents.
        If Me.m_Curdbname = "" Then Exit Sub
        If Me.bolConWithServer Then
            Me.m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.m_Curdbname, "", "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            Me.m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If

        ' Order matters: OnLoadYear needs m_sConn, which is set just above.
        Call OnLoadYear(0, 0)
        Call OnLoadPeriod(Nothing)

        Call MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Ignores its arguments and derives the year range from kjnd in zwpzzl, then passes that range
    ''' to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo err
        '最终加载
        Dim dtbl As DataTable
        Dim sSQL As String
        Dim iBeg As Integer
        Dim iEnd As Integer

        sSQL = ""
        sSQL = "select kjnd "
        sSQL = sSQL & " from zwpzzl "
        sSQL = sSQL & " order by 1"

        ' This changes the shared client's connection, so later users of MyP8Client also run
        ' against this set.
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        dtbl = Me.mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtbl) OrElse dtbl.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The query is sorted ascending, so the first row is the smallest kjnd and the last
            ' row is the largest; repeated years do not matter. For example, 2,2,3 gives 2 and 3.
            iBeg = dtbl.Rows(0)(0)
            iEnd = dtbl.Rows(dtbl.Rows.Count - 1)(0)
        End If
        ' When zwpzzl has no rows, the message is shown and the base still receives 0 and 0.
        Call MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Always offers periods 1 through 12 whatever the year, and overwrites BegPeriod and EndPeriod
    ''' with 1 and 12 until an export reloads them.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err
        Dim iNum As Integer

        Dim arrRtn As New ArrayList
        iNum = mFormInfo.iBegYear

        '判断期间选择
        BegPeriod = 1
        EndPeriod = 12

        For j As Integer = BegPeriod To EndPeriod
            arrRtn.Add(j)
        Next

        Call MyBase.OnLoadPeriod(arrRtn)
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Chooses the query set by the type stored in OnLoadTree, not by the current mFormInfo value.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err

        If Me.m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            Return OnMyTranProcAnywhere()
        Else
            Return OnMyTranProcSQL()
        End If
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Runs the selected export steps for a standalone set. Each step must return True to reach the
    ''' next one, and any False leaves the function with its default False, which skips OnExportOK.
    ''' </summary>
    Function OnMyTranProcAnywhere() As Boolean
        On Error GoTo err

        Dim bolRtn As Boolean = False

        ' Reloads the year, period range, export path and export info from the base just before
        ' exporting, because OnLoadPeriod may have changed the period fields.
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        Me.sExportPath = Me.sTmpExportPath
        Me.iExportInfo = Me.mArrExportInfo

        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        '生成主文件信息
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written before any data file; if it fails, nothing else is exported.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.m_DataBaseType, Me.iExportInfo, Me.lPeriodCount, _
                                       Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", _
                                        1, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        ' Steps run only when financial export info is chosen, and each one also has to be among
        ' the selected file types.
        If Me.iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '账期
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriodAnywhere() Then Exit Function
            End If
            '多核算种类
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectTypeAnywhere() Then Exit Function
            End If
            '多核算
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProjectAnywhere() Then Exit Function
            End If
            '科目管理
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccountAnywhere() Then Exit Function
            End If
            '科目余额
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBalAnywhere() Then Exit Function
            End If
            '记账凭证
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucherAnywhere() Then Exit Function
            End If

        End If
        Me.mExportClass.OnExportOK()


        Return True
' Runtime errors are written to the log in the export path, and the function returns False.
err:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Same sequence as the Anywhere version, but with the SQL queries, which add employee,
    ''' department and unit columns.
    ''' </summary>
    Function OnMyTranProcSQL() As Boolean
        On Error GoTo err
        Dim bolRtn As Boolean = False

        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        Me.sExportPath = Me.sTmpExportPath
        Me.iExportInfo = Me.mArrExportInfo

        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        '生成主文件信息
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.m_DataBaseType, Me.iExportInfo, Me.lPeriodCount, _
                                       Me.CurYear, Me.BegPeriod, Me.EndPeriod, "", _
                                        1, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        If Me.iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '账期
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriodSQL() Then Exit Function
            End If
            '多核算种类
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectTypeSQL() Then Exit Function
            End If
            '多核算
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProjectSQL() Then Exit Function
            End If
            '科目管理
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccountSQL() Then Exit Function
            End If
            '科目余额
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBalSQL() Then Exit Function
            End If
            '记账凭证
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucherSQL() Then Exit Function
            End If

        End If
        Me.mExportClass.OnExportOK()


        Return True
err:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    Private Function OnTranPeriodAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        ' Always writes twelve monthly periods for CurYear, whatever period range was chosen.
        vOK = mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, pAvi, Me.mFormInfo.MyP8Client)
        If Not vOK Then Exit Function
        ' Each step checks for a user stop after its own work and returns False, which ends the
        ' whole sequence.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectTypeAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        ' Anywhere sets carry no multi-project data, so the count is zeroed and an empty
        ' project-type file is written.
        Me.iMaxProjectCount = 0

        vOK = mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProjectType, pAvi)


        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Writes an empty project file for standalone sets.
    ''' </summary>
    Private Function OnTranProjectAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        vOK = mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProject, pAvi)
        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports one row per account, with a parent code, a level and a leaf flag derived only from
    ''' prefix relations among the kmbh codes.
    ''' </summary>
    Private Function OnTranAccountAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        sSQL = "select kmbh,"
        sSQL = sSQL & "kmmc,"
        sSQL = sSQL & "left(kmbh,1),"
        ' kmfx of 1 gives 1 and any other value gives -1, followed by a constant 0.
        sSQL = sSQL & "case when kmfx=1 then 1 else -1 end ,0 ,"
        ' The parent is the greatest proper prefix present; for codes 1002 and 100201, 100201 gets
        ' 1002, and 1002 gets an empty string.
        sSQL = sSQL & "(SELECT isnull(MAX(kmbh),'') FROM zwkmzl WHERE b.kmbh LIKE kmbh + '%' and b.kmbh > kmbh),"
        ' Both branches equal the prefix count plus one, so 1002 is level 1 and 100201 is level 2.
        sSQL = sSQL & "(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM zwkmzl WHERE b.kmbh LIKE kmbh + '%' and b.kmbh>kmbh),"
        ' The flag is 1 only when no longer code starts with this one; in the example, 1002 gets 0
        ' and 100201 gets 1.
        sSQL = sSQL & "(SELECT case when count(*)=0 then 1 else 0 end FROM zwkmzl WHERE kmbh LIKE b.kmbh  + '%' and kmbh>b.kmbh) "
        sSQL = sSQL & "from zwkmzl b "
        sSQL = sSQL & "order by 1"
        vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Chooses between a per-period balance export and an opening-balance-only export, depending on
    ''' OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBalAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "select a.kmbh,"
            sSQL = sSQL & " b.kjqj,"
            ' Because the join matches every zwkmye code that starts with a.kmbh, a parent's sums
            ' include all of its descendants; the kmfx factor is applied both inside and outside
            ' each SUM.
            sSQL = sSQL & " sum(isnull(b.qcje,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & " sum(isnull(b.qcsl,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & " sum(b.jffsje),"
            sSQL = sSQL & " sum(b.dffsje),"
            sSQL = sSQL & " sum(b.jffssl),"
            sSQL = sSQL & " sum(b.dffssl) "
            sSQL = sSQL & " from zwkmzl a "
            sSQL = sSQL & " left join zwkmye b on b.kmbh like a.kmbh+'%' "
            ' The filter on b's columns drops accounts with no zwkmye row in CurYear, even though
            ' the join is a left join.
            sSQL = sSQL & " where b.kjnd= " & Me.CurYear
            sSQL = sSQL & " group by a.kmbh,a.kmfx,b.kjqj "
            sSQL = sSQL & " order by 2,1"
            ' This branch passes 1 instead of iMaxProjectCount.
            vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "")

            If Not vOK Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' Only the BegPeriod balances are exported here, one row per account, with no movement
            ' columns.
            sSQL = "select a.kmbh,"
            sSQL = sSQL & "sum(isnull(b.qcje,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & "sum(isnull(b.qcsl,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end) "
            sSQL = sSQL & "from zwkmzl a "
            sSQL = sSQL & "left join zwkmye b on b.kmbh like a.kmbh+'%' "
            sSQL = sSQL & "where b.kjnd= " & Me.CurYear
            sSQL = sSQL & " and b.kjqj = " & Me.BegPeriod
            sSQL = sSQL & " group by a.kmbh,a.kmfx "
            sSQL = sSQL & " order by 1 "
            vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

            If Not vOK Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Exports voucher lines for CurYear between BegPeriod and EndPeriod, sorted by date, period,
    ''' type column and pzbh.
    ''' </summary>
    Private Function OnTranGLVoucherAnywhere() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        sSQL = "select null,"
        ' Rebuilds the date by slicing pzrq into characters 1-4, 5-6 and the last two, joined by
        ' hyphens; for example, abcdefgh becomes abcd-ef-gh.
        sSQL = sSQL & "left(pzrq,4)+'-'+substring(pzrq,5,2)+'-'+right(pzrq,2),"
        sSQL = sSQL & "b.kjqj,"
        ' Standalone sets give an empty type column where the SQL version joins zwpzlx for lxmc.
        sSQL = sSQL & "'',"
        sSQL = sSQL & "pzbh,"
        sSQL = sSQL & "hjzs,"
        sSQL = sSQL & "a.kmbh,"
        sSQL = sSQL & "kmzy,"
        sSQL = sSQL & "jfje,"
        sSQL = sSQL & "dfje,"
        sSQL = sSQL & "0,"
        sSQL = sSQL & "0,"
        sSQL = sSQL & "b.czyh "
        sSQL = sSQL & "from zwpzfl a "
        sSQL = sSQL & "left join zwpzzl b on a.pznm=b.pznm "
        sSQL = sSQL & "where b.kjnd = " & Me.CurYear
        sSQL = sSQL & " and b.kjqj between " & Me.BegPeriod & " and " & Me.EndPeriod
        sSQL = sSQL & " order by 2,3,4,5 "
        vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Same twelve-month period file as the Anywhere step.
    ''' </summary>
    Private Function OnTranPeriodSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        vOK = mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, pAvi, Me.mFormInfo.MyP8Client)
        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectTypeSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        ' Fixes three project dimensions (the P, D and C groups that the later queries label),
        ' while the file itself is written as an empty file.
        Me.iMaxProjectCount = 3
        sSQL = "select distinct 'P','个人' "
        sSQL = sSQL & "from sys_ygzl "
        sSQL = sSQL & "union all select distinct 'D','部门' "
        sSQL = sSQL & "from sys_bmzl "
        sSQL = sSQL & "union all select distinct 'C','客户' "
        sSQL = sSQL & "from sys_dwzl "
        sSQL = sSQL & "order by 1"
        vOK = mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProjectType, pAvi)
        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Writes an empty project file; the union text groups employees, departments and units under
    ''' P, D and C.
    ''' </summary>
    Private Function OnTranProjectSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        sSQL = "select 'P',"
        sSQL = sSQL & " ygbh,"
        sSQL = sSQL & " ygmc,"
        sSQL = sSQL & " '',"
        sSQL = sSQL & " 1,"
        sSQL = sSQL & " 1 "
        sSQL = sSQL & " from sys_ygzl "
        sSQL = sSQL & " union all select 'D',"
        sSQL = sSQL & " bmbh,"
        sSQL = sSQL & " bmmc,"
        sSQL = sSQL & " '',"
        sSQL = sSQL & " 1,"
        sSQL = sSQL & " 1 "
        sSQL = sSQL & " from sys_bmzl "
        sSQL = sSQL & " union all select 'C',"
        sSQL = sSQL & " dwbh,"
        sSQL = sSQL & " dwmc,"
        sSQL = sSQL & " '',"
        sSQL = sSQL & " 1,"
        sSQL = sSQL & " 1 "
        sSQL = sSQL & " from sys_dwzl "
        sSQL = sSQL & " order by 1,2"
        vOK = mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProject, pAvi)
        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Same account query and derived columns as OnTranAccountAnywhere.
    ''' </summary>
    Private Function OnTranAccountSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        sSQL = "select kmbh,"
        sSQL = sSQL & "kmmc,"
        sSQL = sSQL & "left(kmbh,1),"
        sSQL = sSQL & "case when kmfx=1 then 1 else -1 end ,0 ,"
        sSQL = sSQL & "(SELECT isnull(MAX(kmbh),'') FROM zwkmzl WHERE b.kmbh LIKE kmbh + '%' and b.kmbh > kmbh),"
        sSQL = sSQL & "(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM zwkmzl WHERE b.kmbh LIKE kmbh + '%' and b.kmbh>kmbh),"
        sSQL = sSQL & "(SELECT case when count(*)=0 then 1 else 0 end FROM zwkmzl WHERE kmbh LIKE b.kmbh  + '%' and kmbh>b.kmbh) "
        sSQL = sSQL & "from zwkmzl b "
        sSQL = sSQL & "order by 1"
        vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' The per-period branch matches the Anywhere query; the other branch adds auxiliary opening
    ''' balances from zwfzye.
    ''' </summary>
    Private Function OnTranGLBalSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "select a.kmbh,"
            sSQL = sSQL & " b.kjqj,"
            sSQL = sSQL & " sum(isnull(b.qcje,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & " sum(isnull(b.qcsl,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & " sum(b.jffsje),"
            sSQL = sSQL & " sum(b.dffsje),"
            sSQL = sSQL & " sum(b.jffssl),"
            sSQL = sSQL & " sum(b.dffssl) "
            sSQL = sSQL & " from zwkmzl a "
            sSQL = sSQL & " left join zwkmye b on b.kmbh like a.kmbh+'%' "
            sSQL = sSQL & " where b.kjnd= " & Me.CurYear
            sSQL = sSQL & " group by a.kmbh,a.kmfx,b.kjqj "
            sSQL = sSQL & " order by 2,1"
            vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "")

            If Not vOK Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' The three nulls pad the account rows so that they line up with the ygbh, bmbh and
            ' dwbh columns of the union's second part, which UNION ALL requires.
            sSQL = "select a.kmbh,"
            sSQL = sSQL & "null,"
            sSQL = sSQL & "null,"
            sSQL = sSQL & "null,"
            sSQL = sSQL & "sum(isnull(b.qcje,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end),"
            sSQL = sSQL & "sum(isnull(b.qcsl,0)"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end))"
            sSQL = sSQL & "*(case when kmfx=1 then 1 else -1 end) "
            sSQL = sSQL & "from zwkmzl a "
            sSQL = sSQL & "left join zwkmye b on b.kmbh like a.kmbh+'%' "
            sSQL = sSQL & "where b.kjnd= " & Me.CurYear
            sSQL = sSQL & " and b.kjqj = " & Me.BegPeriod
            sSQL = sSQL & " group by a.kmbh,a.kmfx " & vbCrLf
            ' The trailing ORDER BY sorts the combined rows, so each account's auxiliary rows
            ' follow its total row by kmbh.
            sSQL = sSQL & "union all " & vbCrLf
            sSQL = sSQL & "select kmbh,"
            sSQL = sSQL & "ygbh,"
            sSQL = sSQL & "bmbh,"
            sSQL = sSQL & "dwbh,"
            sSQL = sSQL & "isnull(ncje,0),"
            sSQL = sSQL & "isnull(ncsl,0) "
            sSQL = sSQL & "From zwfzye "
            ' Here kjnd is compared as a quoted string, while the first part compares it as a
            ' number.
            sSQL = sSQL & "where kjnd = '" & Me.CurYear
            sSQL = sSQL & "' and kjqj = " & Me.BegPeriod
            sSQL = sSQL & " order by 1 "
            vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

            If Not vOK Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Voucher export that adds the voucher type name and, for each line, its zwpzfz auxiliary
    ''' employee, department and unit codes.
    ''' </summary>
    Private Function OnTranGLVoucherSQL() As Boolean
        Dim sSQL As String = ""
        Dim vOK As Boolean = False
        sSQL = "select null,"
        sSQL = sSQL & "left(pzrq,4)+'-'+substring(pzrq,5,2)+'-'+right(pzrq,2),"
        sSQL = sSQL & "b.kjqj,"
        sSQL = sSQL & "c.lxmc,"
        sSQL = sSQL & "pzbh,"
        sSQL = sSQL & "hjzs,"
        sSQL = sSQL & "a.kmbh,"
        sSQL = sSQL & "d.ygbh,"
        sSQL = sSQL & "d.bmbh,"
        sSQL = sSQL & "d.dwbh,"
        sSQL = sSQL & "kmzy,"
        '根据反审得数取消内蒙式取数bug修正
        '取消-'内蒙式负数金额控制，即对于非正向有核算的借(贷)方金额为负的判断，在历史数据
        sSQL = sSQL & "case when isnull(d.fzje,0)=0 "
        sSQL = sSQL & "then isnull(jfje,0) "
        sSQL = sSQL & "else case when d.jzfx=1 "
        sSQL = sSQL & "then isnull(d.fzje,0) "
        sSQL = sSQL & "else 0 end "
        sSQL = sSQL & "end,"
        sSQL = sSQL & "case when isnull(d.fzje,0)=0 "
        sSQL = sSQL & "then isnull(dfje,0) "
        sSQL = sSQL & "else case when d.jzfx=1 "
        sSQL = sSQL & "then 0 "
        sSQL = sSQL & "else isnull(d.fzje,0) end "
        sSQL = sSQL & "end,"
        sSQL = sSQL & "0,"
        sSQL = sSQL & "0,"
        sSQL = sSQL & "b.czyh "
        sSQL = sSQL & "from zwpzfl a "
        sSQL = sSQL & "left join zwpzzl b on a.pznm=b.pznm "
        sSQL = sSQL & "left join zwpzlx c on b.pzlx=c.lxbh "
        ' Matching on pznm, flmx and kmbh can return several auxiliary rows for one line, and each
        ' one becomes its own output row.
        sSQL = sSQL & "left join zwpzfz d on a.pznm=d.pznm and a.flmx=d.flmx and a.kmbh=d.kmbh "
        sSQL = sSQL & "where b.kjnd = " & Me.CurYear
        sSQL = sSQL & " and b.kjqj between " & Me.BegPeriod & " and " & Me.EndPeriod
        sSQL = sSQL & " order by 2,3,4,5 "
        vOK = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, pAvi, False, Me.iMaxProjectCount, "")

        If Not vOK Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' True when the type, turned into a number with Val, is in the base's list of selected file
    ''' types.
    ''' </summary>
    Function CheckExportFile(i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Runs a select of sField from sTable on the current connection; True only when Exec returns
    ''' an empty string, and False on any error.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo err
        Dim myP8Client As New P8Client(Me.m_DataBaseType)
        fn_Check = False
        Dim sSQL As String
        sSQL = " select " & sField & " from " & sTable
        myP8Client.ConnectionString = Me.m_sConn
        myP8Client.CommandText = sSQL
        If myP8Client.Exec = "" Then Return True
        Exit Function
err:

    End Function
    Private Function xGetSoftWarePath(ByVal sRegPath As String) As String
        Dim Pos As Integer
        Dim S As String = ""
        If sRegPath = "" Then Return S
        Pos = InStr(sRegPath, "/U:")
        If Pos = 0 Then GoTo errExit
        sRegPath = Microsoft.VisualBasic.Right(sRegPath, Len(sRegPath) - Pos - 2)
        Pos = InStr(sRegPath, "\Uninstall\uninstall.xml")
        If Pos = 0 Then GoTo errExit
        ' Keeps the text before the marker, giving C:\A in the same example.
        sRegPath = Microsoft.VisualBasic.Left(sRegPath, Pos - 1)
        If Not sRegPath = "" Then
            S = sRegPath
        End If

errExit:
        Return S
    End Function
    ''' <summary>
    ''' Returns the text before the last backslash after removing one trailing backslash; a path
    ''' without any backslash gives an empty string.
    ''' </summary>
    Private Function xGetParentDirectory(ByVal sPath As String) As String
        On Error Resume Next
        Dim S As String = ""
        Dim S1 As String = ""
        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
        If InStr(1, sPath, "\") = 0 Then
            S = ""
            Return S
        End If
        ' Reversing the string finds the last backslash; for C:\data\acct.ini (16 characters), it
        ' is 9th from the end, so the left 7 characters, C:\data, remain.
        S1 = StrReverse(sPath)
        S = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(1, S1, "\"))
        Return S
    End Function
    ''' <summary>
    ''' Returns the folder part of sFile.
    ''' </summary>
    Private Function xGetPathName(ByVal sFile As String) As Object
        On Error Resume Next
        Return xGetParentDirectory(sFile)
    End Function
    ''' <summary>
    ''' Returns the first value of the query, passed through xFormat; an error, a null value or an
    ''' empty result all give an empty string.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo p_Error
        Dim myP8Client As New P8Client(Me.m_DataBaseType)
        Dim fn_str As String = ""
        myP8Client.ConnectionString = sConn
        myP8Client.CommandText = sSQL
        fn_str = xFormat(myP8Client.GetValue.ToString)
        If Not fn_str = "" Then Return fn_str
p_Error:
        Return fn_str
    End Function
End Class
