' Finds an accounting-set catalogue file (ZWSET.MDB) on the local machine, lists its account sets
' in the tree, fills the year and period choices, and exports the chosen sets' ledgers to files in
' the background. OnLoadTree, OnLoadTreeItem, OnLoadYear and OnLoadPeriod fill the selection,
' reading the catalogue through m_sConn. OnTranProc starts WorkProc on a worker, and WorkProc
' points m_sFile and m_DataConn at each checked set's data file (zw.mdb) before calling
' OnTranBatch. OnMyTranProc writes the define file first, then runs the period, project type,
' project, account, balance and voucher steps in that order. vItem and iItemCount are filled by
' the project type step and read by the later steps; mFormInfo.MyP8Client is the one connection
' every query shares.
Option Strict Off
Option Explicit On

Imports CommLib
Imports p8Form
Imports SysProg
Public Class frm7xACC
    Inherits frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is re-pointed between the
    ''' catalogue and the data file as the form moves between browsing and exporting.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm   '调用窗体的属性集合
    ''' <summary>
    ''' Holds the catalogue path after OnLoadTree, but WorkProc overwrites it with each checked
    ''' set's data file path, so it depends on which phase ran last.
    ''' </summary>
    Private m_sFile As String = "" '财务数据库名称

    ''' <summary>
    ''' Tag row of the current tree node; column 3 is the file path and column 4 the set id, which
    ''' is read only in the eAcct branches.
    ''' </summary>
    Private vAcct As DataRow                '存储所选的帐套
    ''' <summary>
    ''' Created anew by each OnTranProc; the step functions poll its Stoped flag and call AddStep
    ''' only after a step succeeds.
    ''' </summary>
    Private TranPgr As AsyncHelper          '定义帐套转换模块的对象

    '************************导出数据需要 START************************************
    Private lPeriodCount As Integer
    ''' <summary>
    ''' Seeded from module-wide values when the form is built; OnMyTranProc reloads them before
    ''' every export, so the seeds matter only until then.
    ''' </summary>
    Private lDays As Integer
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of auxiliary columns (unit, department, person, item) in the balance and voucher
    ''' exports; OnMyTranProc and GetItem both set it to 4.
    ''' </summary>
    Private iMaxProjectCount As Integer '最大项目数
    ''' <summary>
    ''' Number of item classes in g_item, dropped to 0 by xCheckItem when every class table is
    ''' empty, so that the queries leave out the item join.
    ''' </summary>
    Private iItemCount As Integer       '实际项目数
    Private vItem As DataTable
    ''' <summary>
    ''' Connection to the catalogue file, used by OnLoadTree and OnLoadPeriod.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Connection to a set's data file, built by OnLoadTreeItem or WorkProc and used by
    ''' OnMyTranProc and xCheckItem.
    ''' </summary>
    Private m_DataConn As String
    '************************导出数据需要 END***************************************

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is called once with Nothing and then again with the filled settings, so its setup
    ''' runs with this form's file names: local-file collection, financial export only, Access, and
    ''' bare file names instead of full paths.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ZWSET.MDB"
        mFormInfo.AcctFileCaption = "用友帐套文件 (ZWSET.MDB)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "zw.mdb"
        mFormInfo.DataFileCaption = "用友数据文件 (zw.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns zero, one or two candidates, each a Hashtable with a display name under "sName" and
    ''' a catalogue path under "sPara".
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim m_OneAccList As Hashtable = New Hashtable
        Dim m_AccList As ArrayList = New ArrayList
        Dim sPath As String = ""
        Dim sFile As String
        Dim sRegPath As String
        Dim sName As String

        ' First candidate: a catalogue at a fixed subfolder of the Windows system folder, listed
        ' under a fixed name.
        sFile = Environment.GetFolderPath(System.Environment.SpecialFolder.System) _
                & "\UFSystem\ZWSET.MDB"
        If System.IO.File.Exists(sFile) Then
            m_OneAccList = New Hashtable
            m_OneAccList.Add("sName", "用友财务7x")
            m_OneAccList.Add("sPara", sFile)
            m_AccList.Add(m_OneAccList)
        End If

        ' Second candidate: the uninstall entry matching the pattern gives AppRegisterKey, whose
        ' CurrentInstPath default value is the install folder; an empty match skips this part.
        sName = clsComm.xGetUninstallPath("用友财务*7.*", "-f")
        If sName <> "" Then
            sRegPath = clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, _
                            "AppRegisterKey", "")
            sRegPath = clsComm.xFormat(sRegPath, clsComm.iDataFormat.iString, Nothing, 0)

            sFile = clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                sRegPath + "\CurrentInstPath", "", "")

            ' A trailing backslash is stripped so that appending "\ZWSET.MDB" never gives a
            ' doubled separator; e.g. "C:\App\" becomes "C:\App\ZWSET.MDB".
            If Strings.Right(sFile, 1) = "\" Then
                sFile = Strings.Left(sFile, Len(sFile) - 1)
            End If
            sFile = sFile & "\ZWSET.MDB"

            If System.IO.File.Exists(sFile) Then
                m_OneAccList = New Hashtable
                ' This entry takes its display name from the uninstall entry's DisplayName, not
                ' the fixed name used for the first candidate.
                m_OneAccList.Add("sName", clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, _
                            "DisplayName", ""))
                m_OneAccList.Add("sPara", sFile)
                m_AccList.Add(m_OneAccList)
            End If
        End If

        Return m_AccList
    End Function

    ''' <summary>
    ''' Takes the start parameter as the catalogue path without checking that the file exists; any
    ''' error while setting the fields returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim sFile As String = StartPara

        mFormInfo.mAcctFile = sFile
        cobServer.Text = sFile

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Ignores the list it is given and passes only the current m_sFile to the base.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim tmparr As ArrayList = New ArrayList
        tmparr.Add(m_sFile)
        MyBase.OnTranTableProc(tmparr, v)
    End Sub

    ''' <summary>
    ''' Returns as soon as the worker is started; enabling the form again and reporting happen later
    ''' in CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '检查输入错误
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If

        '设置，使得转换时，不可进行其他操作
        EnableTranStatus(False)
        ' The progress window is owned by this AsyncHelper; WorkProc's Finally disposes it whether
        ' the loop ends normally or with an error.
        Me.TranPgr = New AsyncHelper(Me, _
                                    SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop + _
                                    SysProg.SysProgress.FormStyle.iShowStep, _
                                    SysProg.SysProgress.AviType.iCopy _
                                    )
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The total step count comes from ProgStepManage, and each step function adds one step
        ' when it finishes.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread and exports every checked node in tree order, one set at a time
    ''' through OnTranBatch, reusing the same fields for each set.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    '12.0.4.0	20081106	附件的路径从账套文件中获取(一个目录)为从文件夹中获取(一个目录下有多个账套文件夹)，所以需要增加对文件夹路径的判断
                    If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                        m_sFile = GetZTDB(CommLib.clsComm.xFormat(TVItems.Nodes(i).Tag.item(3), clsComm.iDataFormat.iString, Nothing, 0), CommLib.clsComm.xFormat(TVItems.Nodes(i).Tag.item(0), clsComm.iDataFormat.iString, Nothing, 0), mFormInfo.iBegYear)
                    Else
                        m_sFile = CommLib.clsComm.xFormat(TVItems.Nodes(i).Tag.item(3), clsComm.iDataFormat.iString, Nothing, 0)
                    End If

                    ' Only a DataRow tag can be stored here; the "" fallback is not a DataRow.
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)

                    ' Node text "001|Alpha" gives the company name "Alpha"; text with no bar is
                    ' used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If

                    m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
                    ' OnMyTranProc sets this connection again from m_DataConn, so setting it here
                    ' matters only for whatever OnTranBatch runs before that.
                    mFormInfo.MyP8Client.ConnectionString = m_DataConn
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' The first exception stops the loop over the remaining nodes, and its message becomes
            ' the worker result that CompleteProc shows.
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Enables the form again before anything else, so the form is usable even after a failure;
    ''' OnTranBatchOK runs only when the result is empty.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Fills the tree from either the catalogue table or a single row built for a lone data file;
    ''' an empty path leaves the tree as the first base call left it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim sSQL As String = ""

        If IsNothing(sFile) OrElse sFile = "" Then
            Exit Sub
        End If

        m_sFile = sFile
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim rsAcct As Object
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' Column order puts cacc_path at index 3 and iacc_id at index 4, and the rest of the
            ' form reads those indexes from node tags.
            sSQL = "SELECT cacc_id"         '--账套编号
            sSQL = sSQL & ",cacc_id+'|'+cacc_name"    '--账套名称
            sSQL = sSQL & ",cacc_name "    '--账套名称
            sSQL = sSQL & ",cacc_path "    '--账套路径
            sSQL = sSQL & ",iacc_id"        '--账套年份
            sSQL = sSQL & " FROM g_account "
            ' Rows with a null set id are left out, and ORDER BY 1 sorts the tree by set id.
            sSQL = sSQL & " WHERE not cacc_id is null"
            sSQL = sSQL & " ORDER BY 1"

            mFormInfo.MyP8Client.CommandText = sSQL
            rsAcct = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(rsAcct) = False Then
                ' An empty account table counts as a damaged catalogue: the path box is cleared
                ' and the expected file name is set back.
                If rsAcct.Rows.Count = 0 Then
                    MsgBox("财务软件帐套信息丢失!", vbCritical, "")
                    cobServer.Text = ""
                    mFormInfo.AcctFile = "ZWSET.MDB"
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Else
            ' For a plain data file a one-row table is built instead; its columns are in a
            ' different order, but the path still lands at index 3, as WorkProc expects.
            If System.IO.File.Exists(sFile) = False Then
                Exit Sub
            End If

            Dim dtAcct As DataTable = New DataTable
            dtAcct.Columns.Add("cacc_id")
            dtAcct.Columns.Add("cacc_name")
            dtAcct.Columns.Add("iacc_id")
            dtAcct.Columns.Add("cacc_path")

            Dim dtRow As DataRow
            dtRow = dtAcct.NewRow
            dtRow.Item("cacc_id") = ""
            ' The file name without its extension serves as both the name and the year column,
            ' since a lone data file carries no set list.
            dtRow.Item("cacc_name") = clsComm.xGetFileNameWOExt(sFile)
            dtRow.Item("iacc_id") = clsComm.xGetFileNameWOExt(sFile)
            dtRow.Item("cacc_path") = sFile
            dtAcct.Rows.Add(dtRow)

            rsAcct = dtAcct
        End If

        MyBase.OnLoadTree(rsAcct)

        ' Selects the first set so that its years and periods load at once.
        OnSelectFristAcct(Me.TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, vbExclamation, "")
    End Sub

    ''' <summary>
    ''' Called when a set node is chosen; it clears the node's children, points m_DataConn at the
    ''' set's file and reloads the year and period lists for it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()

        ' Column 3 of the tag is the set's path in both tree layouts built by OnLoadTree.
        m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, CStr(vAcct.Item(3)), "", "", "", "", "", "", "", "")

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
L0:
        MsgBox(Err.Description, vbExclamation, "")
    End Sub

    ''' <summary>
    ''' Finds the year range to offer and passes it to the base; the arguments are ignored, and
    ''' m_sFile must name an existing file.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Dim sSQL As String
        MyBase.OnLoadYear(0, 0)

        If System.IO.File.Exists(m_sFile) = False Then
            MsgBox("该帐套信息已经丢失!", vbCritical, "")
            Exit Function
        End If

        Dim iBegYear As Integer
        Dim iLastYear As Integer

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' Minimum and maximum iYear in g_period for the selected set (tag column 4) come back
            ' in a single row.
            sSQL = "select distinct min(iYear),max(iYear) "
            sSQL = sSQL & " from g_period "
            sSQL = sSQL & " where iacc_id=" & clsComm.xFormat(vAcct.Item(4), clsComm.iDataFormat.iString, Nothing, 0)

            mFormInfo.MyP8Client.CommandText = sSQL
            Dim rsPeriod As DataTable = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(rsPeriod) = False Then
                If rsPeriod.Rows.Count = 0 Then
                    MsgBox("财务软件年度信息丢失!", vbCritical, "")
                    cobServer.Text = ""
                    mFormInfo.AcctFile = "ZWSET.MDB"
                    Exit Function
                Else
                    iBegYear = clsComm.xFormat(rsPeriod.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
                    iLastYear = clsComm.xFormat(rsPeriod.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
                End If
            Else
                Exit Function
            End If
        Else
            ' Without a catalogue, the last ten years plus the current one are offered; for
            ' example, a current year of Y gives Y-10 through Y, eleven years.
            iBegYear = Year(Now) - 10
            iLastYear = Year(Now)
        End If

        ' A start year of 0 or less also catches a period table that holds no years for this set.
        If iBegYear <= 0 Then
            MsgBox("财务软件当前年度信息丢失!", vbCritical, "")
            Exit Function
        End If

        '-- 此处对起始年份并未进行控制,也没有记录单位中存在的年度
        '-- 只提供10年的数据
        MyBase.sCompanyName = sCompanyName
        MyBase.OnLoadYear(iBegYear, iLastYear)

        Exit Function
L0:
        MsgBox(Err.Description, vbExclamation, "")
    End Function

    ''' <summary>
    ''' Builds the period list for the start year chosen in mFormInfo and passes it to the base; the
    ''' argument is ignored.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim iBegYear As Integer '当前年度
        Dim iEndYear As Integer '当前年度
        Dim sSQL As String
        Dim rsPeriod As Object
        Dim arr As ArrayList = New ArrayList
        Dim i As Integer

        iBegYear = mFormInfo.iBegYear
        '----------从帐套数据库中获取帐套信息
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            sSQL = "Select iID "
            sSQL = sSQL & " From g_Period "
            sSQL = sSQL & " Where iacc_id=" & clsComm.xFormat(vAcct.Item(4), clsComm.iDataFormat.iString, Nothing, 0)
            sSQL = sSQL & " and iYear=" & iBegYear

            ' The connection is set back to the catalogue here because WorkProc and OnMyTranProc
            ' may have left it on a data file.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            rsPeriod = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(rsPeriod) = False Then
                If rsPeriod.Rows.Count = 0 Then
                    ' When no periods are found, the base gets Nothing rather than an empty list.
                    arr = Nothing
                Else
                    For i = 0 To rsPeriod.Rows.Count - 1
                        arr.Add(rsPeriod.Rows(i).Item(0))
                    Next i
                End If
            End If
        Else
            ' iEndYear stays at its default of 0, so this branch always lists 1 through 12.
            For i = 1 To 12
                arr.Add(iEndYear + i)
            Next
        End If

        MyBase.OnLoadPeriod(arr)

        Exit Function
L0:
        MsgBox(Err.Description, vbExclamation, "")
    End Function


    ''' <summary>
    ''' Writes the period file as twelve monthly periods for CurYear through the shared export
    ''' object, using the current connection.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        '会计期间KJQJ,kjnd
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        '-- 判断转换是否中断
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        sSQL = ""
        ' Each DISTINCT constant row gives one project-type row when its table has any records,
        ' and none when it is empty; item classes become types coded "I" plus the class id.
        sSQL = sSQL & " SELECT distinct 'E','单位'"
        sSQL = sSQL & " FROM g_enter"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'D','部门'"
        sSQL = sSQL & " FROM g_depart"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'P','人员'"
        sSQL = sSQL & " FROM g_person"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT 'I'+citem_id,citem_name"
        sSQL = sSQL & " FROM g_item"
        sSQL = sSQL & " ORDER BY 1"

        ' Loads and checks the item classes here, because OnTranProject, OnTranGLBal and
        ' OnTranGLVoucher read vItem and iItemCount; if this step is not selected they keep their
        ' earlier values, which start as Nothing and 0.
        GetItem()
        Call xCheckItem(vItem, iItemCount)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If

        '-- 判断转换是否中断
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Lists the members of every project type, coded to match OnTranProjectType: E, D, P, and "I"
    ''' plus the class id.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        Dim i As Integer

        sSQL = ""
        sSQL = sSQL & " SELECT 'E'"
        ' A member with no code gets "无代码" followed by its numeric id, so every row still has a
        ' code; the same rule recurs in the balance and voucher queries so that their codes match
        ' these rows.
        sSQL = sSQL & ",iif(isnull(center_id),'无代码' + cstr(ienter_id),center_id)"
        sSQL = sSQL & ",center_name"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM g_enter"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT 'D'"
        sSQL = sSQL & ",iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id)"
        sSQL = sSQL & ",cname"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM g_depart"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT 'P'"
        sSQL = sSQL & ",iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id)"
        sSQL = sSQL & ",cname"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM g_person"

        ' One UNION branch is added per item class table g_itemss plus the class id; with
        ' iItemCount 0 only the unit, department and person branches remain.
        For i = 0 To iItemCount - 1
            sSQL = sSQL & " union all"
            sSQL = sSQL & " SELECT 'I" & vItem.Rows(i)(0) & "'"
            sSQL = sSQL & ",iif(isnull(FIELD1) or FIELD1='', '无代码' + cstr(FIELD0),FIELD1)"
            sSQL = sSQL & ",FIELD2"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",1"
            sSQL = sSQL & ",1"
            sSQL = sSQL & " FROM g_itemss" & vItem.Rows(i)(0)
        Next
        sSQL = sSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If

        '-- 判断转换是否中断
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts, mapping each account's class and balance direction to numbers
    ''' and deriving its auxiliary dimensions from the cass_book letters.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT ccode"
        sSQL = sSQL & ",ccode_name"
        ' Class text maps to 1 for 资产, 2 for 负债, 3 for 权益, 4 for 成本, and 5 for anything else.
        sSQL = sSQL & ",iif(cclass='资产',1"
        sSQL = sSQL & "   ,iif(cclass='负债',2"
        sSQL = sSQL & "   ,iif(cclass='权益',3"
        sSQL = sSQL & "   ,iif(cclass='成本',4"
        sSQL = sSQL & "   ,5))))"
        sSQL = sSQL & ",iif(nproperty,1,-1)"
        ' Counts the auxiliary dimensions: B adds 1, A adds 2 (department and person), and C and D
        ' add 1 each; for example "AB" gives 3, with E, D and P set in the next three columns.
        sSQL = sSQL & ",iif(cass_book like '%B%',1,0)+iif(cass_book like '%A%',2,0)+iif(cass_book like '%C%',1,0) + iif(cass_book like '%D%',1,0)"
        sSQL = sSQL & ",iif(cass_book like '%B%','E',NULL) "
        sSQL = sSQL & ",iif(cass_book like '%C%' or cass_book like '%A%' ,'D',NULL) "
        sSQL = sSQL & ",iif(cass_book like '%A%','P',NULL) "
        ' The item type comes from g_items for this account; the subquery must return at most one
        ' row per ccode.
        sSQL = sSQL & ",(select 'I'+citem_id from g_items where ccode =g_code.ccode)"
        sSQL = sSQL & " FROM g_code "
        sSQL = sSQL & " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        '-- 判断转换是否中断
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports opening balances; the layout depends on OnIsZZGLBal, either summary rows per period
    ''' or rows broken down by unit, department, person and item.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim i As Integer

        Dim vIsZZStyle As Boolean = clsFormExpand.OnIsZZGLBal(mFormInfo)

        If vIsZZStyle Then
            ' Summary layout: one row per account and period in BegPeriod..EndPeriod, with
            ' opening, debit and credit amounts and quantities.
            sSQL = " SELECT ccode"
            sSQL = sSQL & ",iperiod"
            sSQL = sSQL & ",mb"
            sSQL = sSQL & ",nb_s"
            sSQL = sSQL & ",md"
            sSQL = sSQL & ",mc"
            sSQL = sSQL & ",nd_s"
            sSQL = sSQL & ",nc_s"
            sSQL = sSQL & " FROM G_accsum "
            sSQL = sSQL & " WHERE iperiod BETWEEN " & BegPeriod & " AND " & EndPeriod
            sSQL = sSQL & " ORDER BY 1,2"
        Else
            ' Detailed layout: auxiliary balances at BegPeriod, with each id turned into the same
            ' code OnTranProject writes.
            sSQL = " SELECT a.ccode"
            sSQL = sSQL & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=a.ienter_id)"
            sSQL = sSQL & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=a.idept_id)"
            sSQL = sSQL & ",(select iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=a.iperson_id)"

            If iItemCount <> 0 Then
                sSQL = sSQL & ",iif(isnull(a.iitem_id),'', iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(a.iitem_id),i.FIELD1))"
            Else
                sSQL = sSQL & ",''"
            End If

            sSQL = sSQL & ",a.mb"
            sSQL = sSQL & ",a.nb_s"
            sSQL = sSQL & " FROM G_Accass a"
            If iItemCount <> 0 Then
                ' The derived table i stacks every item class table, tagged with its class id, so
                ' one join serves all classes; with classes "01" and "02" it reads g_itemss01
                ' union all g_itemss02.
                sSQL = sSQL & " left join ("
                For i = 0 To iItemCount - 1
                    If i <> 0 Then
                        sSQL = sSQL & " union all"
                    End If
                    sSQL = sSQL & " SELECT '" & vItem.Rows(i)(0) & "' as ClassID"
                    sSQL = sSQL & ",FIELD0"
                    sSQL = sSQL & ",FIELD1"
                    sSQL = sSQL & ",FIELD2"
                    sSQL = sSQL & " FROM g_itemss" & vItem.Rows(i)(0)
                Next
                sSQL = sSQL & " ) i on a.citem_class = i.ClassID and a.iitem_id=i.FIELD0"
            End If
            sSQL = sSQL & " Where a.iperiod=" & BegPeriod

            ' Account-level rows from G_accsum are padded with one NULL per auxiliary column; with
            ' iMaxProjectCount 4 both branches have 7 columns, which UNION needs.
            sSQL = sSQL & " UNION ALL "
            sSQL = sSQL & " SELECT ccode"
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & ",NULL"
            Next

            sSQL = sSQL & ",mb"
            sSQL = sSQL & ",nb_s"
            sSQL = sSQL & " FROM G_accsum "
            sSQL = sSQL & " WHERE iperiod=" & BegPeriod
            sSQL = sSQL & " ORDER BY 1"
            ' With 4 auxiliary columns this gives ORDER BY 1,2,3,4,5: by account, then by each
            ' dimension code.
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & "," & (i + 1)
            Next

        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        '-- 判断转换是否中断
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for BegPeriod..EndPeriod from both voucher table pairs,
    ''' g_pvouch/g_pvouchs and g_vouch/g_vouchs, joined through a UNION ALL with identical columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        Dim i As Integer

        sSQL = "SELECT v.isid"
        sSQL = sSQL & ",v.dbill_date"
        sSQL = sSQL & ",v.iperiod"
        ' The voucher type text comes from g_Sign by csign, and the preparer name comes from
        ' g_user through ibill_id.
        sSQL = sSQL & ",(select ctext from g_Sign where csign=v.csign)"
        sSQL = sSQL & ",v.ino_id"
        sSQL = sSQL & ",v.idoc"
        sSQL = sSQL & ",s.ccode"
        sSQL = sSQL & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=s.ienter_id)"
        sSQL = sSQL & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=s.idept_id)"
        sSQL = sSQL & ",(select iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=s.iperson_id)"

        If iItemCount <> 0 Then
            sSQL = sSQL & ",iif(isnull(s.iitem_id),'',iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(s.iitem_id),i.FIELD1))"
        Else
            sSQL = sSQL & ",''"
        End If

        sSQL = sSQL & ",s.cdigest"
        ' cd_c selects the side: when true, the amount and quantity go in the debit columns and
        ' the credit columns get 0, and the other way round when false.
        sSQL = sSQL & ",iif(s.cd_c,s.mmoney,0)"
        sSQL = sSQL & ",iif(s.cd_c,0,s.mmoney)"
        sSQL = sSQL & ",iif(s.cd_c,s.namount,0)"
        sSQL = sSQL & ",iif(s.cd_c,0,s.namount)"
        sSQL = sSQL & ",(select cuser_name from g_user where iuser_id = v.ibill_id)"
        sSQL = sSQL & ",s.snid"
        sSQL = sSQL & " FROM (g_pvouch v "
        sSQL = sSQL & " INNER JOIN g_pvouchs s ON v.isid = s.isid)"
        If iItemCount <> 0 Then
            sSQL = sSQL & " left join ("
            For i = 0 To iItemCount - 1
                If i <> 0 Then
                    sSQL = sSQL & " union all"
                End If
                sSQL = sSQL & " SELECT '" & vItem.Rows(i)(0) & "' as ClassID"
                sSQL = sSQL & ",FIELD0"
                sSQL = sSQL & ",FIELD1"
                sSQL = sSQL & ",FIELD2"
                sSQL = sSQL & " FROM g_itemss" & vItem.Rows(i)(0)
            Next
            sSQL = sSQL & " ) i on s.citem_class = i.ClassID and s.iitem_id=i.FIELD0"
        End If
        sSQL = sSQL & " Where (v.iperiod between " & BegPeriod & " and " & EndPeriod & " ) "
        ' Only lines whose header iFlag is null are exported, in both halves of the union.
        sSQL = sSQL & " and (v.iFlag is null) "

        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT v.isid"
        sSQL = sSQL & ",v.dbill_date"
        sSQL = sSQL & ",v.iperiod"
        sSQL = sSQL & ",(select ctext from g_Sign where csign=v.csign)"
        sSQL = sSQL & ",v.ino_id"
        sSQL = sSQL & ",v.idoc"
        sSQL = sSQL & ",s.ccode"
        sSQL = sSQL & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=s.ienter_id)"
        sSQL = sSQL & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=s.idept_id)"
        sSQL = sSQL & ",(select iif(isnull(cperson_id) or cperson_id ='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=s.iperson_id)"

        If iItemCount <> 0 Then
            sSQL = sSQL & ",iif(isnull(s.iitem_id),'',iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(s.iitem_id),i.FIELD1))"
        Else
            sSQL = sSQL & ",''"
        End If

        sSQL = sSQL & ",s.cdigest"
        sSQL = sSQL & ",iif(s.cd_c,s.mmoney,0)"
        sSQL = sSQL & ",iif(s.cd_c,0,s.mmoney)"
        sSQL = sSQL & ",iif(s.cd_c,s.namount,0)"
        sSQL = sSQL & ",iif(s.cd_c,0,s.namount)"
        sSQL = sSQL & ",(select cuser_name from g_user where iuser_id = v.ibill_id)"
        sSQL = sSQL & ",s.snid"
        sSQL = sSQL & " FROM ( g_vouch v "
        sSQL = sSQL & " INNER JOIN g_vouchs s ON v.isid = s.isid)"
        If iItemCount <> 0 Then
            sSQL = sSQL & " left join ("
            For i = 0 To iItemCount - 1
                If i <> 0 Then
                    sSQL = sSQL & " union all"
                End If
                sSQL = sSQL & " SELECT '" & vItem.Rows(i)(0) & "' as ClassID"
                sSQL = sSQL & ",FIELD0"
                sSQL = sSQL & ",FIELD1"
                sSQL = sSQL & ",FIELD2"
                sSQL = sSQL & " FROM g_itemss" & vItem.Rows(i)(0)
            Next
            sSQL = sSQL & " ) i on s.citem_class = i.ClassID and s.iitem_id=i.FIELD0"
        End If
        sSQL = sSQL & " Where (v.iperiod between " & BegPeriod & " and " & EndPeriod & " ) "
        sSQL = sSQL & " and (v.iFlag is null) "
        ' Column 1 is the voucher id, so all lines of one voucher come out together.
        sSQL = sSQL & " Order by 1,15 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then '10.0.6.3	20080718	核算项目个数为实际的最大核算项目个数
            Exit Function
            '-- 判断转换是否中断
        ElseIf TranPgr.Stoped Then
            Exit Function
        End If

        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Runs once per set that WorkProc selects, using m_DataConn; any failing step returns False,
    ''' and a runtime error is logged to the export folder.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        OnMyTranProc = False

        '设置导出参数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' Fixed at 4 to match the four auxiliary columns (E, D, P, I) that the balance and voucher
        ' queries emit.
        iMaxProjectCount = 4

        ' Inclusive period count; for example, periods 1 to 12 give 12.
        lPeriodCount = EndPeriod - BegPeriod + 1

        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        TranPgr.SetTipText("正在创建主文件...")

        ' The define file is written before any data file and counts as the first progress step.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        TranPgr.AddStep()

        ' Each step runs only if financial data was requested and its file type is in the selected
        ' list; the order matters because the project type step loads the item classes the later
        ' steps use.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        Return True

L1:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Tests whether the file type's numeric value is in the export list chosen on the form.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the item classes into vItem and counts them; a null or empty result gives 0, and
    ''' iMaxProjectCount is reset to 4 on every call.
    ''' </summary>
    Private Sub GetItem()
        Dim sSQL As String

        sSQL = " SELECT citem_id,citem_name"
        sSQL = sSQL & " FROM g_item"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim rsItem As DataTable = mFormInfo.MyP8Client.GetDataTable

        vItem = rsItem
        '赋值项目个数
        If IsNothing(rsItem) = False AndAlso rsItem.Rows.Count <> 0 Then
            iItemCount = rsItem.Rows.Count
        Else
            iItemCount = 0
        End If
        iMaxProjectCount = 4
    End Sub

    ''' <summary>
    ''' Looks for the data file under a ZW-prefixed folder named by set id and then under a
    ''' ZT-prefixed one, each with a four-digit year folder; it returns "" when neither exists.
    ''' </summary>
    Private Function GetZTDB(ByVal sPath As String, ByVal sAccno As String, _
                                ByVal iYear As Long) As String
        Dim sFile As String

        If Strings.Right(sPath, 1) = "\" Then
            sPath = Strings.Left(sPath, Len(sPath) - 1)
        End If
        ' For example, path "D:\A\", set "001" and year 5 give "D:\A\ZW001\0005\zw.mdb".
        sFile = sPath & "\ZW" & sAccno & "\" & Format(iYear, "0000") & "\" & mFormInfo.DataFile

        If System.IO.File.Exists(sFile) = False Then
            sFile = sPath & "\ZT" & sAccno & "\" & Format(iYear, "0000") & "\" & mFormInfo.DataFile
            If System.IO.File.Exists(sFile) = False Then
                sFile = ""
            End If
        End If

        Return sFile
    End Function

    '############################################
    '### 检查用友的项目个数
    Private Sub xCheckItem(ByVal vItem As DataTable, ByRef iItemCount As Long)
        ' Adds up the row counts of every item class table through m_DataConn; if all of them are
        ' empty the count is set to 0, which removes the item joins and branches from later
        ' queries.
        Dim i As Integer
        Dim iRealItemNum As Integer

        On Error GoTo L1

        '如果最多项目个数不为0
        If iItemCount <> 0 Then
            '检查用友的真实项目个数
            For i = 0 To iItemCount - 1
                iRealItemNum = iRealItemNum + clsComm.xFormat(GetSQLValues(m_DataConn, "select count(1) from g_itemss" & vItem.Rows(i).Item(0)), clsComm.iDataFormat.iInteger, Nothing, 0)
            Next i
            If iRealItemNum = 0 Then
                iItemCount = 0
            End If
        End If

' Any error jumps here and leaves iItemCount as it was.
L1:
    End Sub

    ''' <summary>
    ''' Runs a scalar query on its own client, separate from the shared one, and returns the value
    ''' as text, or "" when it is empty or the query fails.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L1
        Dim myClient As P8Client = New P8Client(m_DataBaseType)
        GetSQLValues = ""

        myClient.ConnectionString = sConn
        myClient.CommandText = sSQL
        Dim vValue As String = clsComm.xFormat(myClient.GetValue.ToString, clsComm.iDataFormat.iString, Nothing, 0)
        If (vValue <> "") Then
            GetSQLValues = vValue
            Exit Function
        End If

L1:
        GetSQLValues = ""
    End Function

End Class
