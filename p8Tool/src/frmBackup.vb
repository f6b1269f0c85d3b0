' Backs up, restores, copies, attaches or drops a database on SQL Server, Sybase or Oracle from a
' single form. The tsTab strip picks the database type into m_edb, and the tsOp strip picks the
' operation into m_Option; setControlTxt then enables and relabels the file and directory inputs
' to suit that pair. btnBackUp_Click checks the inputs and hands over to OnOperateDatabase, which
' calls one routine for the type and operation. That routine builds SQL and runs it through the
' P8Client from GetP8Client, or runs exp.exe/imp.exe for Oracle. Each routine returns an empty
' string on success or the error text, and "##" means the message is skipped.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand

Public Class frmBackup
    ''' <summary>
    ''' Operation picked on tsOp and stored in m_Option. It selects the validation branch in
    ''' btnBackUp_Click and the routine in OnOperateDatabase.
    ''' </summary>
    Enum eOption
        iOption_Backup
        iOption_Restore
        iOption_Del
        iOption_Copy
        iOption_Attach
    End Enum
    ''' <summary>
    ''' Set True while OnOperateDatabase runs and reset to False when it finishes.
    ''' </summary>
    Private mWork As Boolean = False
    Private mComputersDialog As ComputersDialog
    ''' <summary>
    ''' Reset to False at the start of each operation and set True by the restore and attach
    ''' branches of OnOperateDatabase.
    ''' </summary>
    Private IsRestore As Boolean
    Private m_Option As eOption
    Public m_ConfigData As DataSet
    ''' <summary>
    ''' Database type chosen on tsTab. It decides server discovery in OnLoadServer, the connection
    ''' string in GetP8Client, and the SQL dialect of every operation.
    ''' </summary>
    Private m_edb As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' True builds the connection from cobServer; False builds it from the IP, instance and port
    ''' boxes. cmbDisplayCheck_Click toggles it.
    ''' </summary>
    Dim bolConWithServer As Boolean = True
    '查找窗口 (btnQSQL_Click)
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    '改变按钮状态函数,以下二函数一起使用
    Private Sub setControlChecked(ByVal mToolStip As ToolStrip, ByVal strTxt As String)
        ' Checks the button whose Tag equals strTxt, unchecks all others, and runs setControlTxt
        ' for the match. Every item is cast to ToolStripButton, so each item on the strip must be
        ' one. Choosing a database tag calls back into this method for tsOp with "backup", so
        ' changing the database type also resets the operation to backup.
        Dim i As Integer
        For i = 0 To mToolStip.Items.Count - 1
            If mToolStip.Items(i).Tag = strTxt Then
                CType(mToolStip.Items(i), ToolStripButton).Checked = True
                setControlTxt(mToolStip.Items(i).Tag)
            Else
                CType(mToolStip.Items(i), ToolStripButton).Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shares the configuration DataSet with ModPub in both directions: the module copy wins when
    ''' it exists, otherwise this form's copy is published to it.
    ''' </summary>
    Private Sub iniform()
        If Not IsNothing(CommLib.ModPub.ConfigData) Then
            m_ConfigData = CommLib.ModPub.ConfigData
        Else
            CommLib.ModPub.ConfigData = m_ConfigData
        End If
        CommLib.clsFormExpand.setFormBackgroundImage(pnRight)
        CommLib.clsFormExpand.setNavigateImage(picTop)
        CommLib.clsFormExpand.setNavigateImage(picTop.Parent)

        cmbDisplayCheck.BackgroundImage = CType(CommLib.clsFormExpand.ResourceManager.GetObject("press"), Icon).ToBitmap()
        ' Checking "sqlserver" sets m_edb, runs OnLoadServer and already selects "backup". The
        ' next line re-applies the backup layout explicitly.
        setControlChecked(tsTab, "sqlserver")
        setControlChecked(tsOp, "backup")
    End Sub

    Private Sub frmBackup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        iniform()
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Handles both strips' tags in one Select. Database tags set m_edb and reload servers;
    ''' operation tags set m_Option and arrange txtFile/txtDir for that operation.
    ''' </summary>
    Private Sub setControlTxt(ByVal strTag As String)
        Select Case strTag
            Case "sqlserver"
                tsItemBackup.Visible = True
                tsItemRestore.Visible = True
                tsItemBackUpData.Visible = True
                tsItemRestoreData.Visible = True
                chkFllBackup.Visible = False
                btnQSQL.Visible = True
                setControlChecked(tsOp, "backup")
                ' m_edb must be set before OnLoadServer, because OnLoadServer uses it to choose
                ' which servers to enumerate and which default credentials to fill in.
                m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
                OnLoadServer()
                cobDB.Items.Clear()
            Case "sybase"
                tsItemBackup.Visible = True
                tsItemRestore.Visible = True
                tsItemBackUpData.Visible = False
                tsItemRestoreData.Visible = False
                chkFllBackup.Visible = False
                btnQSQL.Visible = False
                setControlChecked(tsOp, "backup")
                m_edb = CommLib.DBExpand.eDataBaseType.eDB_Sybase
                OnLoadServer()
                cobDB.Items.Clear()
            Case "oracle"
                tsItemBackup.Visible = True
                tsItemRestore.Visible = True
                tsItemBackUpData.Visible = False
                tsItemRestoreData.Visible = False
                chkFllBackup.Visible = True
                btnQSQL.Visible = False
                setControlChecked(tsOp, "backup")
                m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle
                OnLoadServer()
                cobDB.Items.Clear()
            ' For a backup only the target directory is entered, because OnGetBackupFileName
            ' generates the file name.
            Case "backup"

                lblFile.Enabled = False
                txtFile.Enabled = False
                btnBack.Enabled = False
                lblDir.Enabled = True
                txtDir.Enabled = True
                btnDes.Enabled = True
                btnBackUp.Text = "开始备份"
                lblFile.Text = "备份文件:"
                lblDir.Text = "备份目录:"
                m_Option = eOption.iOption_Backup

            Case "restore"
                ' This depends on m_edb from the last database tab. A SQL Server restore needs
                ' both the backup file and a target directory for its Move clauses, while Sybase
                ' and Oracle restore from the file alone.
                If m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                    lblFile.Enabled = True
                    txtFile.Enabled = True
                    btnBack.Enabled = True
                    lblDir.Enabled = True
                    txtDir.Enabled = True
                    btnDes.Enabled = True
                ElseIf m_edb = CommLib.DBExpand.eDataBaseType.eDB_Sybase OrElse m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    lblFile.Enabled = True
                    txtFile.Enabled = True
                    btnBack.Enabled = True
                    lblDir.Enabled = False
                    txtDir.Enabled = False
                    btnDes.Enabled = False
                End If

                btnBackUp.Text = "开始恢复"
                lblFile.Text = "备份文件:"
                lblDir.Text = "恢复目录:"
                m_Option = eOption.iOption_Restore
            ' Maps to iOption_Copy, which copies the raw data and log files into the chosen
            ' directory.
            Case "backupdata"

                lblFile.Enabled = False
                txtFile.Enabled = False
                btnBack.Enabled = False
                lblDir.Enabled = True
                txtDir.Enabled = True
                btnDes.Enabled = True
                btnBackUp.Text = "开始备份"
                lblFile.Text = "备份文件:"
                lblDir.Text = "备份目录:"

                m_Option = eOption.iOption_Copy
            ' Attach reuses txtFile for the MDF path and txtDir for the LDF path, so btnBack and
            ' btnDes open file pickers with matching filters.
            Case "restoredata"
                lblFile.Enabled = True
                txtFile.Enabled = True
                btnBack.Enabled = True
                lblDir.Enabled = True
                txtDir.Enabled = True
                btnDes.Enabled = True
                btnBackUp.Text = "开始恢复"
                lblFile.Text = "MDF文件:"
                lblDir.Text = "LDF文件:"
                m_Option = eOption.iOption_Attach
            ' Tags not listed here change nothing.
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Shared by both strips; sender is the strip that was clicked, so only that strip's check
    ''' marks change.
    ''' </summary>
    Private Sub tsTab_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTab.ItemClicked, tsOp.ItemClicked
        Dim strTxt As String = e.ClickedItem.Tag
        setControlChecked(sender, strTxt)
        setControlTxt(strTxt)
    End Sub


    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Dim sNote, sFile, sFilter As String
        sNote = "请选择" & lblFile.Text
        ' The attach check comes first so that SQL Server attach offers *.mdf instead of the *.bak
        ' filter further down.
        If m_Option = eOption.iOption_Attach And m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sFilter = "SQL Server 数据库文件(*.mdf)|*.mdf|所有文件(*.*)|*.*"
        ElseIf m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sFilter = "Oracle数据库备份文件(*.dmp)|*.dmp|所有文件(*.*)|*.*"
        ElseIf m_edb = CommLib.DBExpand.eDataBaseType.eDB_Sybase Then
            sFilter = "Sybase数据库备份文件(*.dat)|*.dat|所有文件(*.*)|*.*"
        ElseIf m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sFilter = "SQL Server数据库备份文件(*.bak)|*.bak|所有文件(*.*)|*.*"
        Else
            sFilter = "所有文件(*.*)|*.*"
        End If
        sFile = xGetOpenFileName("", sFilter, sNote)
        ' An empty result from the picker leaves txtFile unchanged.
        If sFile <> "" Then
            txtFile.Text = Trim(sFile)
        End If
    End Sub

    Private Sub btnDes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDes.Click
        Dim sNote, sDirFile, sFilter As String
        ' In SQL Server attach mode txtDir holds the LDF file path, so a file picker is used here;
        ' in every other case a folder is chosen.
        If m_Option = eOption.iOption_Attach And m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sNote = "请选择" & lblDir.Text
            sFilter = "SQL Server 数据库日志文件(*.ldf)|*.ldf|所有文件(*.*)|*.*"
            sDirFile = xGetOpenFileName("", sFilter, sNote)
            If sDirFile <> "" Then
                txtDir.Text = Trim(sDirFile)
            End If
        Else
            If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtDir.Text = fbd.SelectedPath
            End If
        End If

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub cmdFindDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFindDB.Click
        ' Any failure jumps to the end silently, leaving cobDB with whatever was added before the
        ' error.
        On Error GoTo l
        Dim dt As DataTable, tmpC As P8Client, xC As clsDBset
        Dim rtn As ArrayList, i, j As Int32
        cobDB.Items.Clear()
        tmpC = GetP8Client()
        ' For Oracle the listed names are user accounts, which the Oracle routines treat as the
        ' database name (export owner, import touser, drop user).
        If m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            tmpC.CommandText = "select USERNAME from ALL_USERS order by 1"
            rtn = tmpC.GetValues()
        Else
            rtn = CommLib.DBExpand.xSQL_FindDB(m_edb, tmpC)
        End If
        If Not IsNothing(rtn) AndAlso rtn.Count <> 0 Then
            For i = 0 To rtn.Count - 1
                ' Items may be clsDBset objects, DataTables with a DBname column, or plain values.
                ' Each kind is turned into text through xFormat.
                If rtn(i).GetType Is GetType(CommLib.clsDBset) Then
                    xC = rtn(i)
                    cobDB.Items.Add(xFormat(xC.db))
                Else
                    If rtn(i).GetType Is GetType(DataTable) Then
                        dt = rtn(i)
                        If Not (dt Is Nothing) AndAlso dt.Rows.Count <> 0 Then
                            For j = 0 To dt.Rows.Count - 1
                                cobDB.Items.Add(xFormat(dt.Rows(j)("DBname")))
                            Next j
                        End If
                    Else
                        cobDB.Items.Add(xFormat(rtn(i)))
                    End If
                End If
            Next
        End If
        ' Pre-selects the first name so that an operation can start without picking one.
        If cobDB.Items.Count > 0 Then
            cobDB.SelectedIndex = 0
        End If
l:
    End Sub

    Private Sub cmbDisplayCheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDisplayCheck.Click
        ' The visibility of pnCtrlServerSet2 follows the flag, so it is shown only while the
        ' connection comes from the server list.
        If bolConWithServer Then
            bolConWithServer = False

            pnCtrlServerSet2.Visible = False
        Else
            bolConWithServer = True
            pnCtrlServerSet2.Visible = True
        End If
    End Sub

    Private Sub btnQSQL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQSQL.Click
        ' Errors are ignored. The tool is started only when no window with that title is open and
        ' the executable exists under the support path.
        On Error Resume Next
        Dim rtn As Integer, fl As String
        fl = clsFile.SupportPath() & "GSQL\GSql.exe"
        rtn = FindWindow(Nothing, "SQL Server 绿色版")
        If rtn = 0 Then
            If System.IO.File.Exists(fl) Then
                System.Diagnostics.Process.Start(fl)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears all file, database and server inputs, then fills cobServer with the servers found for
    ''' m_edb and sets default credentials. Errors dispose the progress window and show the error
    ''' text.
    ''' </summary>
    Private Sub OnLoadServer()
        On Error GoTo L2
        Dim rtn As ArrayList = Nothing
        Dim i As Int32, sServerName As String = ""
        Dim sInstance As String = "", sFullName As String = ""
        Dim objProgress As SysProg.SysProgress
        Dim FullName As String
        objProgress = New SysProg.SysProgress(Me)
        objProgress.SetTipText("正在搜索服务器...")
        txtFile.Text = "" : txtDir.Text = "" : cobDB.Text = "" : cobDB.Items.Clear()
        cobServer.Text = "" : cobServer.Items.Clear()
        FullName = UCase(System.Net.Dns.GetHostName)
        ' Subtracting 1 on both sides leaves each comparison equal to matching m_edb against the
        ' enum value directly.
        Select Case m_edb - 1
            Case CommLib.DBExpand.eDataBaseType.eDB_SQLServer - 1
                rtn = CommLib.DBExpand.xGetSQLServer()
            Case CommLib.DBExpand.eDataBaseType.eDB_Sybase - 1
                rtn = CommLib.DBExpand.xGetSybaseServer()
            Case CommLib.DBExpand.eDataBaseType.eDB_Oracle - 1
                rtn = CommLib.DBExpand.xGetOracleServer()
        End Select
        If Not IsNothing(rtn) Then
            For i = 0 To rtn.Count - 1
                sServerName = CType(rtn(i), CommLib.ServerInfo).ServerName
                ' A DBNull instance becomes "", so server HOST with instance SQLEXPRESS is listed
                ' as "HOST\SQLEXPRESS", and HOST without an instance as "HOST".
                sInstance = CType(IIf(IsDBNull(CType(rtn(i), CommLib.ServerInfo).Instance), "", CType(rtn(i), CommLib.ServerInfo).Instance), String)
                sFullName = CType(IIf(sInstance = "", sServerName, sServerName & "\" & sInstance), String)
                cobServer.Items.Add(sFullName)
            Next
        End If
        Select Case m_edb - 1
            Case CommLib.DBExpand.eDataBaseType.eDB_SQLServer - 1
                ' The local host name in upper case is the SQL Server default, but the
                ' SelectedIndex assignment below replaces it whenever any server was found.
                cobServer.Text = FullName
                txtUID.Text = "" : txtPWD.Text = ""
            Case CommLib.DBExpand.eDataBaseType.eDB_Sybase - 1
                txtUID.Text = "sa" : txtPWD.Text = ""
            Case CommLib.DBExpand.eDataBaseType.eDB_Oracle - 1
                txtUID.Text = "system" : txtPWD.Text = "manager"

        End Select
        If cobServer.Items.Count > 0 Then cobServer.SelectedIndex = 0
        objProgress.Dispose()
        Exit Sub
' The error path disposes the progress window here, because the normal Dispose call above is
' skipped.
L2:
        If Not IsNothing(objProgress) Then objProgress.Dispose()
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    Private Sub btnBackUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackUp.Click
        ' sNote is the verb that OnOperateDatabase shows in its progress and result messages.
        Dim sNote As String = ""
        Select Case m_Option
            Case eOption.iOption_Backup, eOption.iOption_Copy
                ' Backup and copy both need a database name and a target directory, and blanks
                ' count as empty here.
                If Trim(cobDB.Text) = "" Then
                    ModPub.MsgBox("请输入需要备份的数据库名称!", MsgBoxStyle.Information)
                    cobDB.Focus()
                    Exit Sub
                End If
                If Trim(txtDir.Text) = "" Then
                    ModPub.MsgBox("请输入备份目录!", MsgBoxStyle.Information)
                    txtDir.Focus()
                    Exit Sub
                End If
                sNote = "备份"
            Case eOption.iOption_Restore, eOption.iOption_Attach
                If cobDB.Text = "" Then
                    ModPub.MsgBox("请输入需要恢复的数据库名称!", MsgBoxStyle.Information)
                    cobDB.Focus()
                    Exit Sub
                End If

                If txtFile.Text = "" Then
                    ModPub.MsgBox("请输入备份文件名称!", MsgBoxStyle.Information)
                    txtFile.Focus()
                    Exit Sub
                End If
                ' Only a SQL Server restore needs a target directory. In attach mode txtDir is the
                ' LDF path, and OnAttSQLServer leaves it out when that file does not exist.
                If m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer And txtDir.Text = "" And m_Option = eOption.iOption_Restore Then
                    ModPub.MsgBox("请输入数据库恢复目录!", MsgBoxStyle.Information)
                    txtDir.Focus()
                    Exit Sub
                End If
                ' The default button is No, so pressing Enter cancels the restore.
                If ModPub.MsgBox("是否确认恢复数据库<" & cobDB.Text & ">?", MsgBoxStyle.Question + vbYesNo + vbDefaultButton2) = vbNo Then Exit Sub
                sNote = "恢复"
            Case eOption.iOption_Del
                ' The default button is No here as well.
                If ModPub.MsgBox("请不要在企业的电脑上执行该操作，是否确认删除数据库<" & cobDB.Text & ">?", MsgBoxStyle.Question + vbYesNo + vbDefaultButton2) = vbNo Then Exit Sub
                sNote = "删除"
        End Select
        Call OnOperateDatabase(sNote)
    End Sub

    ''' <summary>
    ''' Dispatches on m_edb and then on m_Option; operations with no branch for the current type
    ''' leave sError empty. An empty sError is reported as success. "##" comes from a cancelled
    ''' backup-set choice and suppresses the message.
    ''' </summary>
    Private Sub OnOperateDatabase(ByVal sCaption As String)
        Dim objProgress As New SysProg.SysProgress(Me)
        Dim sBackupFile As String = "", sDatabase As String = ""
        Dim sPath As String = "", sError As String = ""
        mWork = True
        objProgress.SetTipText("正在" & sCaption & "数据库<" & cobDB.Text & "> ...")
        sDatabase = Trim(cobDB.Text)
        sPath = Trim(txtDir.Text)

        IsRestore = False
        Select Case m_edb - 1
            Case CommLib.DBExpand.eDataBaseType.eDB_SQLServer - 1
                Select Case m_Option
                    Case eOption.iOption_Backup
                        ' For SQL Server the file name gets a timestamp and read-only is cleared
                        ' on any existing file of that name, because With Init overwrites it.
                        sBackupFile = OnGetBackupFileName(sDatabase, sPath, "bak")
                        sError = Me.OnBackupSQLServer(sDatabase, sBackupFile)
                    Case eOption.iOption_Restore
                        sBackupFile = Trim(txtFile.Text)
                        sError = Me.OnRestoreSQLServerProc(sDatabase, sPath, sBackupFile)
                        IsRestore = True
                    Case eOption.iOption_Copy
                        sError = OnCopySQLServer(sDatabase, sPath)
                    Case eOption.iOption_Attach
                        sBackupFile = Trim(txtFile.Text)
                        sError = OnAttSQLServer(sDatabase, sBackupFile, Trim(txtDir.Text))
                        IsRestore = True
                    Case eOption.iOption_Del
                        sError = OnDelDatabase(sDatabase)
                End Select
            Case CommLib.DBExpand.eDataBaseType.eDB_Sybase - 1
                Select Case m_Option
                    Case eOption.iOption_Backup
                        ' For Sybase read-only is not cleared on an existing file; the name still
                        ' carries a timestamp.
                        sBackupFile = OnGetBackupFileName(sDatabase, sPath, "dat", False)
                        sError = OnBackupSybase(sDatabase, sBackupFile)
                    Case eOption.iOption_Restore
                        sBackupFile = Trim(txtFile.Text)
                        sError = OnRestoreSybase(sDatabase, sBackupFile)
                        IsRestore = True
                    Case eOption.iOption_Del
                        sError = OnDelDatabase(sDatabase)
                End Select
            Case CommLib.DBExpand.eDataBaseType.eDB_Oracle - 1
                Select Case m_Option
                    Case eOption.iOption_Backup
                        If chkFllBackup.Checked Then '全库备份
                            ' Oracle names carry no timestamp: database SCOTT in D:\Bak gives
                            ' D:\Bak\SCOTTFull.dmp or D:\Bak\SCOTT.dmp, and a repeat run reuses
                            ' the same name. OnRestoreOracle later reads fromuser from the file
                            ' name without its extension.
                            sBackupFile = OnGetBackupFileName(sDatabase + "Full", sPath, "dmp", True, False)
                        Else
                            sBackupFile = OnGetBackupFileName(sDatabase, sPath, "dmp", True, False)
                        End If

                        sError = Me.OnBackupOracle(sDatabase, sBackupFile, chkFllBackup.Checked)
                    Case eOption.iOption_Restore
                        sBackupFile = Trim(txtFile.Text)
                        sError = Me.OnRestoreOracle(sDatabase, sBackupFile)
                        IsRestore = True
                    Case eOption.iOption_Del
                        sError = OnDelDatabase(sDatabase)
                End Select
        End Select
        ' The progress window is closed before any message box so that it does not cover the
        ' result.
        objProgress.Dispose()
        If sError = "" Then
            sError = "数据库<" & sDatabase & ">" & sCaption & "完成!"
            ' Only a real backup reports the generated file name, because copy and restore create
            ' no new backup file.
            If m_Option = eOption.iOption_Backup Then sError = sError + vbLf + vbLf + "备份文件名称: " & IO.Path.GetFileName(sBackupFile)
        End If
        If sError = "##" Then sError = ""
        If sError <> "" Then ModPub.MsgBox(sError, MsgBoxStyle.Information)
        mWork = False
    End Sub

    ''' <summary>
    ''' Builds a new client for each call. Oracle connects with no database name; the others connect
    ''' to master so that user databases can be backed up, restored or dropped. bolConWithServer
    ''' picks the server list or the IP/instance/port fields.
    ''' </summary>
    Private Function GetP8Client() As P8Client
        Dim tmpC As P8Client
        tmpC = New P8Client(m_edb)
        If m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            If bolConWithServer Then
                tmpC.ConnectionString = CommLib.DBExpand.xGetConntionString(m_ConfigData, m_edb, "", cobServer.Text, , , txtUID.Text, txtPWD.Text, , , )
            Else
                tmpC.ConnectionString = CommLib.DBExpand.xGetConntionString(m_ConfigData, m_edb, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , )
            End If

        Else
            If bolConWithServer Then
                tmpC.ConnectionString = CommLib.DBExpand.xGetConntionString(m_ConfigData, m_edb, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text, , , )
            Else
                tmpC.ConnectionString = CommLib.DBExpand.xGetConntionString(m_ConfigData, m_edb, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, , , )
            End If
        End If

        Return tmpC
    End Function

    Public Function OnBackupSQLServer(ByVal sDatabaseName As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim tmpC As P8Client, sBak As String = ""
        Dim sSQL As String
        tmpC = GetP8Client()
        ' Closing brackets are doubled, so database a]b becomes [a]]b], and single quotes in the
        ' path are doubled. With Init replaces any backup sets already in the file.
        sSQL = "Backup Database [" & Replace(sDatabaseName, "]", "]]") & "]"
        sSQL = sSQL & " To Disk= '" & Replace(sBackupFile, "'", "''") & "' With Init"
        tmpC.CommandText = sSQL
        ' The Exec result is passed back as-is; OnOperateDatabase treats any non-empty value as
        ' the message to show.
        sBak = tmpC.Exec()
        Return sBak
L:
        sBak = Err.Description
        On Error Resume Next
        Return sBak
    End Function
    ''' <summary>
    ''' HeaderOnly returns one row per backup set in the file. With exactly one set it restores set
    ''' 1 directly. With zero or several it shows the sets in frmSQL and restores each chosen set.
    ''' </summary>
    Private Function OnRestoreSQLServerProc(ByVal sDatabaseName As String, sPath As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim xSet As Object, i As Int32, sBak As String = ""
        Dim fModel As New frmSQL, iCount As Int32
        Dim tmpC As P8Client, dbR As Data.Common.DbDataReader, sSQL As String
        tmpC = GetP8Client()
        sBak = ""
        sSQL = "Restore HeaderOnly from Disk='" & Replace(sBackupFile, "'", "''") & "'"
        tmpC.CommandText = sSQL
        dbR = tmpC.GetDataReader

        Do While dbR.Read

            ' The reader is only used to count rows; no row content is read.
            iCount = iCount + 1
        Loop
        dbR.Close()
        If iCount = 1 Then
            sBak = OnRestoreSQLServer(1, sDatabaseName, sPath, sBackupFile)
        Else
            ' The reader was consumed by counting, so the query runs again to feed frmSQL.
            dbR = tmpC.GetDataReader

            fModel.OnLoadData(dbR)
            fModel.ShowDialog()
            Dim xRet As Object = fModel.mRet
            ' A non-array mRet means nothing was chosen, and "##" suppresses the result message.
            If Not IsArray(xRet) Then
                sBak = "##"
            Else
                ' xRet is two-dimensional: row 0 holds the set position and row 1 the database
                ' name. Only the last restore's result is returned.
                For i = 0 To UBound(xRet, 2)
                    sBak = OnRestoreSQLServer(xRet(0, i), xRet(1, i), sPath, sBackupFile)
                Next
            End If

            dbR.Close()
        End If
        Return sBak
L:
        sBak = Err.Description
        On Error Resume Next
        If Not (xSet Is Nothing) Then
            If xSet.State = 1 Then xSet.Close()
        End If
        Return sBak
    End Function
    ''' <summary>
    ''' Reads the logical file names of backup set iPos, then restores that set with its data and
    ''' log files moved into sPath. For sPath D:\Data and database Sales the files become
    ''' D:\Data\Sales_Data.mdf and D:\Data\Sales_Log.ldf.
    ''' </summary>
    Public Function OnRestoreSQLServer(ByVal iPos As Int32, ByVal sDatabaseName As String, ByVal sPath As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim sBak As String
        Dim sDataFileName As String = ""
        Dim sLogFileName As String = ""
        Dim tmpC As P8Client
        Dim dbR As Data.Common.DbDataReader, sSQL As String
        tmpC = GetP8Client()
        sBak = ""
        sSQL = "Restore FileListOnly from Disk='" & Replace(sBackupFile, "'", "''") & "' With File=" & iPos
        tmpC.CommandText = sSQL
        dbR = tmpC.GetDataReader

        Do While dbR.Read
            ' Type D marks a data file and L a log file. When there are several of one kind, the
            ' last name read is kept.
            If dbR("Type") = "D" Then
                sDataFileName = dbR("LogicalName")
            ElseIf dbR("Type") = "L" Then
                sLogFileName = dbR("LogicalName")
            End If
        Loop
        dbR.Close()

        sSQL = "Restore Database [" & Replace(sDatabaseName, "]", "]]") & "]"
        sSQL = sSQL & " From Disk='" & Replace(sBackupFile, "'", "''") & "'"
        ' With Recovery brings the database online right after the restore.
        sSQL = sSQL & " With Recovery,"
        sSQL = sSQL & " File=" & iPos & ","
        sSQL = sSQL & " Move '" & Replace(sDataFileName, "'", "''") & "' To '" & Replace(sPath & "\" & sDatabaseName, "'", "''") & "_Data.mdf', "
        sSQL = sSQL & " Move '" & Replace(sLogFileName, "'", "''") & "' To '" & Replace(sPath & "\" & sDatabaseName, "'", "''") & "_Log.ldf' "
        tmpC.CommandText = sSQL

        Return tmpC.Exec
L:
        Return Err.Description
    End Function

    ''' <summary>
    ''' Copies the database's physical data and log files into sPath while the server is stopped,
    ''' using SQLDMO through late binding.
    ''' </summary>
    Public Function OnCopySQLServer(ByVal sDatabaseName As String, ByVal sPath As String) As String
        On Error GoTo L
        Dim sBak As String = ""
        Dim sSvr As Object 'SQLDMO.SQLServer
        Dim tmpC As P8Client
        Dim dbR As Data.Common.DbDataReader, sSQL As String
        Dim lngGroupId As Int32, sFileName As String
        Dim sOldLog As String = "", sOldDat As String = ""
        tmpC = GetP8Client()
        sSvr = CreateObject("SQLDMO.SQLServer")

        If sSvr Is Nothing Then
            sBak = "该客户端不能备份数据库原始文件,请使用备份功能!"
            Return sBak
        End If
        ' The left join to sysaltfiles lists each physical file of the named database. The name is
        ' compared in upper case, so matching ignores case.
        sSQL = "Select s.groupid,s.filename "
        sSQL = sSQL & " from sysdatabases m left join sysaltfiles s on m.dbid=s.dbid"
        sSQL = sSQL & " Where upper(m.name)='" & Replace(UCase(sDatabaseName), "'", "''") & "'"
        tmpC.CommandText = sSQL
        dbR = tmpC.GetDataReader
        Do While dbR.Read
            lngGroupId = xFormat(dbR(0), iDataFormat.iInteger)
            ' groupid 1 is taken as the data file and any other group as the log file; the last
            ' path of each kind wins.
            If lngGroupId = 1 Then
                sOldDat = xFormat(dbR(1))
            Else
                sOldLog = xFormat(dbR(1))
            End If
        Loop
        dbR.Close()

        sSvr.Name = Trim(cobServer.Text)
        sSvr.login = Trim(txtUID.Text)
        sSvr.Password = Trim(txtPWD.Text)
        ' The server is stopped only when Status is 1, then the code waits 6 seconds so the files
        ' can be copied.
        If sSvr.Status = 1 Then
            sSvr.Stop()
            System.Threading.Thread.Sleep(6000)
        End If
        ''cp mdf ldf
        sFileName = IO.Path.GetFileName(sOldDat)
        ' Clearing attributes on an existing target lets the overwriting copy replace a read-only
        ' file.
        If IO.File.Exists(sPath & "\" & sFileName) Then
            IO.File.SetAttributes(sPath & "\" & sFileName, IO.FileAttributes.Normal)
        End If
        IO.File.Copy(sOldDat, sPath & "\" & sFileName, True)

        sFileName = IO.Path.GetFileName(sOldLog)
        If IO.File.Exists(sPath & "\" & sFileName) Then
            IO.File.SetAttributes(sPath & "\" & sFileName, IO.FileAttributes.Normal)
        End If
        IO.File.Copy(sOldLog, sPath & "\" & sFileName, True)
        ' Restarts the service and waits another 6 seconds before returning.
        sSvr.Start(False)
        System.Threading.Thread.Sleep(6000)

        sSvr = Nothing
        Return sBak
L:
        sBak = Err.Description
        On Error Resume Next
        Return sBak
    End Function

    Public Function OnAttSQLServer(ByVal sDatabaseName As String, ByVal sMdfFile As String, ByVal sLdfFile As String) As String
        On Error GoTo L
        Dim sBak As String = ""
        Dim tmpC As P8Client
        tmpC = GetP8Client()
        ' Attributes are set to Normal so that read-only copies of the files can be attached.
        If IO.File.Exists(sMdfFile) Then
            IO.File.SetAttributes(sMdfFile, IO.FileAttributes.Normal)
        End If
        If IO.File.Exists(sLdfFile) Then
            IO.File.SetAttributes(sLdfFile, IO.FileAttributes.Normal)
        End If

        Dim sSQL As String
        sSQL = "EXEC sp_attach_db @dbname= N'" & Replace(sDatabaseName, "'", "''") & "',"
        sSQL = sSQL & " @filename1 = N'" & Replace(sMdfFile, "'", "''") & "'"
        ' The log file is passed only when it exists; otherwise only the MDF is given to
        ' sp_attach_db.
        If IO.File.Exists(sLdfFile) Then
            sSQL = sSQL & ",@filename2 = N'" & Replace(sLdfFile, "'", "''") & "'"
        End If

        tmpC.CommandText = sSQL
        sBak = tmpC.Exec()
        Return sBak
L:
        sBak = Err.Description
        On Error Resume Next
        Return sBak
    End Function


    Public Function OnBackupSybase(ByVal sDatabaseName As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim sBak As String = "", sSQL As String
        Dim tmpC As P8Client
        tmpC = GetP8Client()
        ' Unlike the SQL Server path, the database name goes in unbracketed.
        sSQL = "dump  Database " & sDatabaseName
        sSQL = sSQL & " To '" & Replace(sBackupFile, "'", "''") & "' "
        tmpC.CommandText = sSQL
        sBak = tmpC.Exec()
        Return sBak
L:
        ' A raised message that contains "complete" while the dump file exists is treated as
        ' success, so sBak stays empty.
        If Not System.IO.File.Exists(sBackupFile) Or _
            InStr(1, Err.Description, "complete") = 0 Then
            sBak = Err.Description
        End If
        On Error Resume Next
        Return sBak

    End Function

    ''' <summary>
    ''' Loads the dump and then brings the database online on the same client. The online step runs
    ''' only when the load returned no error.
    ''' </summary>
    Public Function OnRestoreSybase(ByVal sDatabaseName As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim sBak As String = "", sError As String, tmpC As P8Client
        tmpC = GetP8Client()

        sError = OnRestoreSybData(tmpC, sDatabaseName, sBackupFile)
        If sError = "" Then
            sBak = OnOnlineDatabase(tmpC, sDatabaseName)
        Else
            sBak = sError
        End If
        Return sBak
L:
        sBak = Err.Description
        On Error Resume Next
        Return sBak
    End Function
    Private Function OnRestoreSybData(ByVal mP8Client As P8Client, ByVal sDatabaseName As String, ByVal sBackupFile As String) As String
        On Error GoTo l
        Dim sBak As String = "", sSQL As String
        sSQL = "Load Database " & sDatabaseName
        sSQL = sSQL & " From '" & Replace(sBackupFile, "'", "''") & "'"
        mP8Client.CommandText = sSQL
        Return mP8Client.Exec
l:
        ' A raised message that mentions ONLINE DATABASE counts as a finished load, and an empty
        ' string is returned.
        If InStr(1, Err.Description, "ONLINE DATABASE") = 0 Then
            sBak = Err.Description
        End If
        Return sBak
    End Function
    Private Function OnOnlineDatabase(ByVal mP8Client As P8Client, ByVal sDatabaseName As String) As String
        On Error GoTo l
        Dim sBak As String = ""
        mP8Client.CommandText = "OnLine Database " & sDatabaseName
        Return mP8Client.Exec
l:
        ' A raised message containing "now online" counts as success.
        If InStr(1, Err.Description, "now online") = 0 Then
            sBak = Err.Description
        End If
        Return sBak
    End Function


    ''' <summary>
    ''' Runs exp.exe with user/password@server. full=y exports the whole database; otherwise owner=
    ''' limits the export to the given schema. Only an exception from xShellProc produces an error
    ''' string.
    ''' </summary>
    Public Function OnBackupOracle(ByVal sDatabaseName As String, ByVal sBackupFile As String, _
                                   ByVal IsFull As Boolean) As String
        On Error GoTo L
        Dim sBak As String = ""

        If IsFull Then '全库备份
            CommLib.clsComm.xShellProc("exp.exe", True, Trim(txtUID.Text) & "/" & Trim(txtPWD.Text) & "@" & Trim(cobServer.Text) & " full=y file=""" & sBackupFile & """")
        Else
            CommLib.clsComm.xShellProc("exp.exe", True, Trim(txtUID.Text) & "/" & Trim(txtPWD.Text) & "@" & Trim(cobServer.Text) & " file=""" & sBackupFile & """ owner=(" & sDatabaseName & ")")
        End If
        Return sBak
L:
        Return Err.Description
    End Function

    Public Function OnRestoreOracle(ByVal sDatabaseName As String, ByVal sBackupFile As String) As String
        On Error GoTo L
        Dim sBak As String = ""

        ' fromuser is the backup file name without its extension, so D:\Bak\SCOTT.dmp imports
        ' SCOTT's objects into sDatabaseName. ignore=y keeps the import going when objects already
        ' exist.
        CommLib.clsComm.xShellProc("imp.exe", True, Trim(txtUID.Text) & "/" & Trim(txtPWD.Text) & "@" & Trim(cobServer.Text) & " file=""" & sBackupFile & """ fromuser=" & CommLib.clsComm.xGetFileNameWOExt(sBackupFile) & " touser=" & sDatabaseName & " ignore=y")
        Return sBak
L:
        Return Err.Description
    End Function

    ''' <summary>
    ''' Builds sPath\sDataBase, adds _yyMMddHHmmss when bNeedDate is set, then adds the extension.
    ''' For example, Sales in D:\Bak with bak gives D:\Bak\Sales_yyMMddHHmmss.bak. Read-only is
    ''' cleared on an existing file only when bAlterReadOnly is set.
    ''' </summary>
    Private Function OnGetBackupFileName(ByVal sDataBase As String, ByVal sPath As String, _
                                         Optional ByVal sExtName As String = "bak", _
                                         Optional ByVal bAlterReadOnly As Boolean = True, _
                                         Optional ByVal bNeedDate As Boolean = True) As String
        Dim sFileName As String
        If bNeedDate Then
            sFileName = sPath & "\" & sDataBase & "_" & Date.Now.ToString("yyMMddHHmmss")
        Else
            sFileName = sPath & "\" & sDataBase
        End If
        ' An empty sExtName gives a name with no dot.
        If sExtName <> "" Then sFileName = sFileName & "." & sExtName
        If bAlterReadOnly And System.IO.File.Exists(sFileName) Then
            IO.File.SetAttributes(sFileName, IO.FileAttributes.Normal)
        End If
        Return sFileName
    End Function
    ''' <summary>
    ''' Oracle drops the user and all its objects with CASCADE. SQL Server drops the database with
    ''' bracket-escaped names, and Sybase drops it by its plain name.
    ''' </summary>
    Private Function OnDelDatabase(ByVal sDatabaseName As String) As String
        On Error GoTo L
        Dim tmpC As P8Client, sStr As String
        tmpC = GetP8Client()
        If m_edb = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sStr = "Drop User " & sDatabaseName & " CASCADE"
        ElseIf m_edb = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sStr = "Drop Database [" & Replace(sDatabaseName, "]", "]]") & "]"
        Else
            sStr = "Drop Database " & sDatabaseName
        End If

        tmpC.CommandText = sStr
        Return tmpC.Exec
L:
        Return Err.Description
    End Function

    ''' <summary>
    ''' Only builds the designer controls; the real setup runs in iniform on Load.
    ''' </summary>
    Public Sub New()

        Me.InitializeComponent()
    End Sub
End Class
