' Lists account sets held in DBF table files, lets the user pick one or more, and exports their
' periods, accounts, balances and vouchers through the shared export class. OnP8Start gives the
' base form its settings. OnLoadTree fills the tree from either a unit-list table or a chosen
' directory, tagging each node with a three-column DataRow whose third column is the data
' directory. Picking a node sets vAcct and reloads years and periods. OnTranProc runs WorkProc in
' the background; WorkProc points the shared client at each checked node's directory before
' calling the base batch. OnMyTranProc writes the define file, then runs each enabled export step
' in fixed order and stops at the first failure.
Imports System.IO
Imports CommLib

Public Class frmXJLDBF
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query here, and its
    ''' eDataBaseType and eCollectStyle steer loading and connections.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Current account-set row (AcctNum, AcctName, DataBase). Item(2) is the folder in which every
    ''' export step looks for yearly and monthly DBF files.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress and worker object created by OnTranProc; the export steps use it to advance steps
    ''' and to detect a user stop.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    Private m_sFile As String
    ''' <summary>
    ''' These take the global year and period values when the form is built, and OnMyTranProc
    ''' reloads them before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree so that OnLoadAcctFile builds its connection string for
    ''' the same database type.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the project count to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing, and called again with the filled settings once
        ' the With block has set them.
        Call MyBase.OnP8Start(Nothing)
        With mFormInfo
            ' Account sets come from a file matching *sydwmc.dbf; the data source is a path
            ' setting. OnLoadTree chooses between the two by eCollectStyle.
            .eCollectType = CommLib.clsComm.eCollectType.LocalFile
            .IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
            'xj数据源共用
            .eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
            '账套的指定信息
            .AcctUsePath = False
            .AcctFile = "*sydwmc.dbf"
            .AcctFileCaption = "请选择账套文件(*sydwmc.dbf)"
            '数据源的指定信息
            .DataUsePath = True
            .DataFile = "*.dbf"
            .DataFileCaption = "请选择数据文件(*.dbf)"
        End With
        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err0
        Dim iLoop As Integer, iCnt As Integer
        Dim sPath As String
        Dim PathList As New ArrayList
        Dim tmpHashTable As New Hashtable

        iCnt = 0
        ' The install folder is read from the uninstall entry in the 64-bit registry view, and
        ' then, if that is empty, from the Wow6432Node view.
        sPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                    "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\小精灵财务管理十二企业版", _
                                                    "UninstallString", _
                                                    ""))
        If sPath = "" Then
            sPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                    "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\小精灵财务管理十二企业版", _
                                                    "UninstallString", _
                                                    ""))
        End If
        If sPath <> "" Then
            ' Steps up two levels from the uninstall command's path; a result is kept only if that
            ' folder exists.
            sPath = clsFile.GetParentPath(clsFile.GetParentPath(sPath))
            If Directory.Exists(sPath) Then
                tmpHashTable = New Hashtable
                tmpHashTable.Add("sName", Me.sName)
                tmpHashTable.Add("sPara", sPath)
                PathList.Add(tmpHashTable)
                iCnt = iCnt + 1
            End If
        End If

        ' Fallback when no install folder was found: the first Start Menu order key whose first
        ' four characters match sName's first four becomes the single result.
        If iCnt = 0 Then
            Dim strKeys() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, _
                                                    "Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Start Menu2\Programs", _
                                                    "")
            If IsArray(strKeys) Then
                For iLoop = 0 To strKeys.Length - 1
                    If Strings.Left(strKeys(iLoop), 4) = Strings.Left(Me.sName, 4) Then
                        tmpHashTable = New Hashtable
                        tmpHashTable.Add("sName", strKeys(iLoop))
                        tmpHashTable.Add("sPara", sPath)
                        PathList.Add(tmpHashTable)
                        iCnt = iCnt + 1
                        Exit For
                    End If
                Next
            End If
        End If

        ' Each list entry is a Hashtable with "sName" (display name) and "sPara" (the folder
        ' handed on as the start parameter).
        Return PathList
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err0
        Dim bRet As Boolean = False
        Dim sFile As String = StartPara
        bRet = False

        If sFile <> "" Then
            '处理账套信息
            Me.mFormInfo.mAcctFile = sFile & "\aasydwmc.dbf"
            Me.cobServer.Text = sFile & "\aasydwmc.dbf"
            bRet = True
        End If
Err0:
        Return bRet
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err0
        Dim sTableName As String
        Dim sTableTitle As String
        Dim tmpTable As New DataTable
        Dim tmpRow As DataRow

        ' Same three-column shape as OnLoadDataFile, so OnLoadTree can show either result the same
        ' way.
        tmpTable.TableName = "AcctData"
        tmpTable.Columns.Add("AcctNum")
        tmpTable.Columns.Add("AcctName")
        tmpTable.Columns.Add("DataBase")

        ' A missing file gives an empty table after the message, so the tree stays empty.
        If Not File.Exists(sFile) Then
            MsgBox("账套文件不存在: " & sFile, MsgBoxStyle.Critical, "")
            Return tmpTable
        End If

        sTableName = sFile
        If Not File.Exists(sTableName) Then
            sTableTitle = CommLib.clsComm.xGetFileNameWOExt(sTableName)
        Else
            Dim iLoop As Integer
            Dim DiskDir As String         '指定数据库存放盘符或文件夹(实际文件目录)
            Dim rsAcct As DataTable
            Dim sConnString As String
            Dim iCount As Object
            Dim iTmp As Integer
            '获取磁盘选择的具体信息
            DiskDir = xGetParentDirectory(sTableName)
            '获取数据连接串
            sConnString = CommLib.DBExpand.xGetConntionString(ConfigData, Me.m_DataBaseType, DiskDir, "", "", "", "", "", "", "", "")
            '生成账套所需信息
            Dim sCommands As String
            ' DWMC is the name and XH the sequence number; the loop reads them as columns 0 and 1.
            sCommands = "SELECT DWMC,XH FROM " & CommLib.clsComm.xGetFileNameWOExt(sFile) & ""
            With mFormInfo.MyP8Client
                .CommandText = sCommands
                .ConnectionString = sConnString
                rsAcct = .GetDataTable()
            End With
            iCount = rsAcct.Rows.Count
            If iCount = 0 Then
                MsgBox("无账套信息!", MsgBoxStyle.OkOnly, "")
            Else
                For iLoop = 0 To iCount - 1
                    tmpRow = tmpTable.NewRow
                    ' The sequence number becomes the set number, e.g. XH 3 gives "DAT003" and
                    ' data folder "D:\x\DAT003".
                    iTmp = CommLib.clsComm.xFormat(rsAcct.Rows(iLoop).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                    tmpRow.Item(0) = "DAT" & iTmp.ToString("000")
                    tmpRow.Item(1) = CommLib.clsComm.xFormat(rsAcct.Rows(iLoop).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    tmpRow.Item(2) = xGetParentDirectory(sFile) & "\" & tmpRow.Item(0)
                    tmpTable.Rows.Add(tmpRow)
                Next
            End If
        End If

        Return tmpTable
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err0
        Dim tmpTable As New DataTable
        Dim tmpRow As DataRow


        tmpTable.TableName = "AcctData"
        tmpTable.Columns.Add("AcctNum")
        tmpTable.Columns.Add("AcctName")
        tmpTable.Columns.Add("DataBase")

        ' Directory mode yields exactly one row, or none if the folder is missing.
        If Not Directory.Exists(sFile) Then
            MsgBox("数据目录不存在: " & sFile, MsgBoxStyle.Critical, "")
            Return tmpTable
        End If

        tmpRow = tmpTable.NewRow
        ' The folder's last name serves as both number and name, e.g. "D:\x\DAT001" gives "DAT001"
        ' twice, with DataBase set to the full path.
        tmpRow.Item(0) = clsComm.xGetFileNameWOExt(sFile)
        tmpRow.Item(1) = clsComm.xGetFileNameWOExt(sFile)
        tmpRow.Item(2) = sFile
        tmpTable.Rows.Add(tmpRow)

        Return tmpTable
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo Err0
        Dim iLoop As Integer
        Dim tmp As Object
        Dim sFiles() As String
        Call MyBase.OnLoadYear(0, 0)
        Dim tmpArray As New ArrayList
        ' vAcct must be set before this runs; OnLoadTreeItem sets it just before the call.
        Dim sPath As String = vAcct.Item(2)

        '由于PAT格式不存储相关的年度信息,查找对应的目录下是否含有'小精灵特有的AAKM.DBF'文件,以此获取到相对应的年度信息.
        sFiles = Directory.GetFiles(sPath, "*AAKM.dbf")
        For iLoop = 0 To sFiles.Length - 1
            tmp = clsComm.xGetFileNameWOExt(sFiles(iLoop))
            If Len(tmp) > 4 Then
                tmpArray.Add(Int32.Parse(tmp.Substring(0, 4)))
            End If
        Next

        ' After sorting, the first and last items give the range, e.g. files for 2020, 2018 and
        ' 2019 give 2018 to 2020. With no matching file, Item(0) fails and the handler shows the
        ' error.
        tmpArray.Sort()
        Call MyBase.OnLoadYear(CInt(tmpArray.Item(0)), CInt(tmpArray.Item(tmpArray.Count - 1)))
        Exit Function
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err0
        Dim iLoop As Integer
        Call MyBase.OnLoadPeriod(Nothing)

        Dim tmpArray As New ArrayList
        'xj内置为12期,加载系统的信息
        For iLoop = 1 To 12
            tmpArray.Add(iLoop)
        Next
        Call MyBase.OnLoadPeriod(tmpArray)
        Exit Function
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err0
        Dim ValueNode As TreeNode
        Dim iLoop As Integer

        ' Must be set before OnLoadAcctFile, which builds its connection from this field.
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim tmpTable As DataTable
        ' In account mode the combo box text is the unit-list file; otherwise the sFile argument
        ' is treated as a data directory.
        Me.mFormInfo.mAcctFile = Me.cobServer.Text
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            tmpTable = Me.OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            tmpTable = Me.OnLoadDataFile(sFile)
        End If
        If IsNothing(tmpTable) Then Exit Sub

        For iLoop = 0 To tmpTable.Rows.Count - 1
            ' Node text is AcctName, and the whole row goes in Tag for OnLoadTreeItem and WorkProc
            ' to read.
            ValueNode = TVItems.Nodes.Add(tmpTable.Rows(iLoop)(1))
            ValueNode.Tag = tmpTable.Rows(iLoop)
        Next
        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)
        Exit Sub
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err0

        ' Only nodes tagged with a DataRow count as account sets; others are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            ' vAcct is set first because OnLoadYear reads the folder from vAcct.Item(2).
            vAcct = e.Tag
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(1)
        End If
        Exit Sub
Err0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is started if the base input check fails.
        If Not MyBase.OnCheckInput() Then Return False

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The total step count comes from the shared step manager; OnMyTranProc and the export
        ' steps then advance it with AddStep.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        ' WorkProc runs in the background, and CompleteProc runs when it ends.
        TranPgr.RunWorkerAsync()
    End Function
    Private Sub WorkProc(ByVal o As Object, _
                      ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer

            ' Each checked node is exported in turn into the same export run.
            For i = 0 To Me.TVItems.Nodes.Count - 1
                If Me.TVItems.Nodes(i).Checked Then
                    m_sFile = TVItems.Nodes(i).Tag.item(2)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' The shared client is repointed at this node's data folder, so every later
                    ' query in OnMyTranProc reads that set's tables.
                    Me.mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, CStr(vAcct.Item(2)), Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd, "", "", "")
                    ' Used as the company name for the batch being exported.
                    sCompanyName = Me.TVItems.Nodes(i).Text
                    Call MyBase.OnTranBatch()
                End If
            Next

        Catch ex As Exception
            ' A non-null Result is CompleteProc's only signal of failure; a normal finish leaves
            ' it Nothing.
            e.Result = ex.Message
        Finally
            ' The progress display is closed whether the loop finished or threw.
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, _
                    ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '如果需要记录到操作日志，请重载方法，不要直接修改这个
        MyBase.EnableTranStatus(True)
        If e.Result IsNot Nothing Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
        Else
            Call MyBase.OnTranBatchOK()
        End If
    End Sub


    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False

        ' Year and periods are reloaded from the global values chosen on the form, since the field
        ' values date from construction.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bRet = False

        '开始搜索导出
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count spans the chosen range, e.g. periods 3 to 5 give 5 - 3 + 1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
                                            sExportPath, _
                                            mFormInfo.eDataBaseType, _
                                            iExportInfo, _
                                            EndPeriod - BegPeriod + 1, _
                                            CurYear, _
                                            BegPeriod, _
                                            EndPeriod, _
                                            "", _
                                            0L, _
                                            0L, _
                                            "", _
                                            "") Then
            Exit Function
        End If
        TranPgr.AddStep()
        '导出 期初余额文件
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
        bRet = True
        Return bRet
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim bRet As Boolean = False

        ' Always 12 monthly periods for CurYear, whatever range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, _
                                            clsComm.ePeriodType.iPeriodMonth, _
                                            12, 0, CurYear, TranPgr, Me.mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bRet = True
        Return bRet
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim bRet As Boolean = False
        ' No project data is read from these files, so the project count is 0 and only empty
        ' project-type and project files are written.
        iMaxProjectCount = 0 '先设定项目数为0
        '按新方法,先建立一个空的类型文件
        If Not mExportClass.xExportZeroFile(sExportPath, _
                                                       clsExportTran.eExportFileType.iExportProjectType, _
                                                       TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bRet = True
        Return bRet
    End Function

    Private Function OnTranProject() As Boolean
        Dim bRet As Boolean = False
        '按新方法,先建立一个空的类型文件
        If Not mExportClass.xExportZeroFile(sExportPath, _
                                                       clsExportTran.eExportFileType.iExportProject, _
                                                       TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bRet = True
        Return bRet
    End Function

    Private Function OnTranAccount() As Boolean
        Dim bRet As Boolean = False
        Dim sSQL As String = ""

        ' The yearly account table sits in the set folder, e.g. year 2020 gives
        ' "<folder>\2020AAKM.dbf". If it is missing, the query stays empty and is still passed on.
        If File.Exists(clsComm.xFormat(vAcct.Item(2), clsComm.iDataFormat.iString, Nothing, 0) & "\" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM.dbf") Then
            sSQL = "SELECT JFKM,"
            sSQL = sSQL & "KMMC,"
            sSQL = sSQL & "LEFT(JFKM,1),"
            ' Direction becomes a sign: 'J' gives '1' and anything else gives '-1'. LEFT(JFKM,1)
            ' gives the account class from the first code character.
            sSQL = sSQL & "IIF(JD='J','1','-1'),"
            sSQL = sSQL & "0 "
            ' Codes ending in 9999 are left out of the account list.
            sSQL = sSQL & "FROM " & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM WHERE RIGHT(JFKM,4)<>'9999'"
            sSQL = sSQL & "ORDER BY 1"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportAccount, _
                                            Me.mFormInfo.MyP8Client, _
                                            sSQL, _
                                            TranPgr, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bRet = True
        Return bRet
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim bRet As Boolean = False
        Dim sSQL As String = ""

        ' When OnIsZZGLBal is false, only the opening balance NCYE is exported. Otherwise one
        ' balance export runs per period in the chosen range.
        If Not clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            If File.Exists(clsComm.xFormat(vAcct.Item(2), clsComm.iDataFormat.iString, Nothing, 0) & "\" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM.dbf") Then
                sSQL = "SELECT JFKM,"
                sSQL = sSQL & "NCYE,"
                sSQL = sSQL & "0 "
                sSQL = sSQL & "FROM " & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM "
                sSQL = sSQL & "ORDER BY 1"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, _
                                                clsExportTran.eExportFileType.iExportGLBal, _
                                                Me.mFormInfo.MyP8Client, _
                                                sSQL, _
                                                TranPgr, _
                                                False, _
                                                iMaxProjectCount, _
                                                "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            Dim iLoop As Integer
            ' Each month adds its own query, with the period number as a literal column and
            ' month-suffixed amount columns, e.g. period 3 reads JFJE03, DFJE03, JFSL03 and DFSL03
            ' next to YCYE and YCSL.
            For iLoop = BegPeriod To EndPeriod
                If File.Exists(clsComm.xFormat(vAcct.Item(2), clsComm.iDataFormat.iString, Nothing, 0) & "\" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM.dbf") Then
                    sSQL = "SELECT  JFKM"
                    sSQL = sSQL & "," & iLoop
                    sSQL = sSQL & ",YCYE"
                    sSQL = sSQL & ",YCSL"
                    sSQL = sSQL & ",JFJE" & iLoop.ToString("00")
                    sSQL = sSQL & ",DFJE" & iLoop.ToString("00")
                    sSQL = sSQL & ",JFSL" & iLoop.ToString("00")
                    sSQL = sSQL & ",DFSL" & iLoop.ToString("00")
                    sSQL = sSQL & " FROM " & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & "AAKM "
                    sSQL = sSQL & " ORDER BY 1"
                End If

                ' Per-period exports pass 1 instead of iMaxProjectCount, and the step is advanced
                ' only once, after all months.
                If Not mExportClass.xExport_ToFile(sExportPath, _
                    clsExportTran.eExportFileType.iExportGLBal, _
                    Me.mFormInfo.MyP8Client, _
                    sSQL, _
                    TranPgr, _
                    False, _
                    1, _
                    "") Then
                    Exit Function
                End If
                If TranPgr.Stoped Then Exit Function
            Next
            TranPgr.AddStep()
        End If

        bRet = True
        Return bRet
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim bRet As Boolean = False
        Dim i As Integer
        Dim sFile As String
        Dim sSQL As String = ""
        Dim sMonth As String

        ' Only the months BegPeriod to EndPeriod are read.
        For i = BegPeriod To EndPeriod
            ' Each month has its own voucher table, e.g. year 2020 month 4 gives "2020" & "04" &
            ' "AAPZ.dbf", that is 202004AAPZ.dbf.
            sMonth = i.ToString("00")
            sFile = clsComm.xFormat(vAcct.Item(2), clsComm.iDataFormat.iString, Nothing, 0) & "\" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & sMonth & "AAPZ.dbf"
            If File.Exists(sFile) Then
                ' Months whose file exists are joined with UNION ALL; missing months are skipped
                ' with no gap marker.
                If sSQL <> "" Then sSQL = sSQL & " UNION ALL "
                sSQL = sSQL & "SELECT '',"
                sSQL = sSQL & "RQ,"
                ' The loop's period number becomes the third column, so ORDER BY 3,4,5 sorts by
                ' period, then voucher type, then LSBH.
                sSQL = sSQL & clsComm.xFormat(i, clsComm.iDataFormat.iString, Nothing, 0) & ","
                sSQL = sSQL & "'记账凭证',"
                sSQL = sSQL & "LSBH,"
                sSQL = sSQL & "FJ,"
                sSQL = sSQL & "JFKM,"
                sSQL = sSQL & "ZY,"
                sSQL = sSQL & "JFJE,"
                sSQL = sSQL & "DFJE,"
                sSQL = sSQL & "JFSL,"
                sSQL = sSQL & "DFSL,"
                sSQL = sSQL & "'' "
                sSQL = sSQL & "FROM " & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & sMonth & "AAPZ "
            End If
        Next

        ' With no monthly file found, the query stays empty and no ORDER BY is added.
        If sSQL <> "" Then sSQL = sSQL & "ORDER BY 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportGLVoucher, _
                                            Me.mFormInfo.MyP8Client, _
                                            sSQL, _
                                            TranPgr, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        bRet = True
        Return bRet
    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when this file type's numeric value is in the shared list of chosen export types;
        ' OnMyTranProc uses it to skip steps.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function xGetParentDirectory(ByVal sFile As String) As String
        Dim i As String
        ' Returns the text before the last backslash, ignoring one trailing backslash, e.g.
        ' "D:\a\b.dbf" gives "D:\a" and "D:\a\b\" gives "D:\a".
        i = sFile.LastIndexOf("\")
        If sFile.EndsWith("\") Then
            i = sFile.Substring(0, sFile.Length - 1).LastIndexOf("\")
        End If
        xGetParentDirectory = sFile.Substring(0, i)
    End Function
End Class
