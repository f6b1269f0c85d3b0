''' <summary>
''' Upgrades the installed product in one of two ways: online, by downloading a remote XML config
''' that names a full-package URL, a differential URL and a main version, then downloading the
''' chosen package, or offline, from a zip the user picks. btnDownLoad_Click runs the sequence: it
''' refuses while a process named after the product is running, calls OnSetProtect(0), reads the
''' current version, fetches the config and package when online, unpacks through ClsCompress,
''' records the new version and calls OnSetProtect(1). The fields sUrl_All, sUrl_Diff, sNewMainVer
''' and sUpgradeFile carry results between these steps, so the config must be read before
''' rdoAuto_CheckedChanged picks sUrl. When a full package carries a different product name, the
''' process ends itself after xCopyToTmp, and a later launch with two extra command-line arguments
''' removes the old version from TimerDel.
''' </summary>
Public Class frmUpgrade
    ''' <summary>
    ''' Process names that block an upgrade; OnInitProc adds the product name only when it is
    ''' non-empty, so with an empty name no running process blocks.
    ''' </summary>
    Private mArrProc As ArrayList
    Private mConfig As New ClsConfig
    Private sName As String = ""
    Private sUrl As String = ""
    Private sUrl_Diff As String = ""
    Private sUrl_All As String = ""
    Private sMainVer As String = ""
    Private sNewMainVer As String = ""
    ''' <summary>
    ''' True while btnDownLoad_Click runs; btnExit_Click and FormClosing refuse to close while it is
    ''' set.
    ''' </summary>
    Private bUpgrade As Boolean = False
    Private mUpgrateType As UpgrateType = UpgrateType.Auto
    Public Enum UpgrateType
        Auto = 0
        Manual = 1
    End Enum
    ''' <summary>
    ''' Package to unpack: a temp file filled by OnDownLoadFile in Auto mode, which is deleted after
    ''' unpacking, or the user's chosen zip in Manual mode, which is kept.
    ''' </summary>
    Private sUpgradeFile As String
    ''' <summary>
    ''' WithEvents so FileChanged messages raised during unpacking reach the status label.
    ''' </summary>
    Private WithEvents mClsCompress As ClsCompress
    ''' <summary>
    ''' Set when a full package has a different product name; it skips restoring protection, changes
    ''' the success message and lets FormClosing pass.
    ''' </summary>
    Private bNeedDelOld As Boolean = False
    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click
        ' Unexpected errors go to EndSub, whose Resume clears the error and continues at
        ' ErrorHandle, which restores protection unless bNeedDelOld is set.
        On Error GoTo EndSub
        If OnCheckProc() = False Then Exit Sub
        bUpgrade = True
        bNeedDelOld = False
        Call OnSetEnable(False)
        Dim sErr As String = ""
        ' If protection cannot be changed nothing else runs, and TheEnd is reached without calling
        ' OnSetProtect(1).
        If ClsDiskOption.OnSetProtect(0, sErr) = False Then
            Call xMessage(sErr, MsgBoxStyle.Exclamation, 0)
            GoTo TheEnd
        End If

        ' Reads sMainVer before the remote config is fetched, because OnGetUpdateConfig compares
        ' it with the new version.
        Call OnGetCurVer()

        If mUpgrateType = UpgrateType.Auto Then
            If OnGetUpdateConfig() = False Then GoTo ErrorHandle
            ' Must follow OnGetUpdateConfig, which fills sUrl_All and sUrl_Diff; called earlier,
            ' sUrl would keep the previous or empty address.
            Call rdoAuto_CheckedChanged(Nothing, Nothing)
            If OnDownLoadFile(sUrl) = False Then GoTo ErrorHandle
        Else
            If Me.txtFile.Text = "" OrElse System.IO.File.Exists(Me.txtFile.Text) = False Then
                Call xMessage("请选择要升级的文件包 ！", MsgBoxStyle.Information, 0)
                GoTo ErrorHandle
            End If
            sUpgradeFile = Me.txtFile.Text

        End If

        If OnCopyFile() = False Then GoTo ErrorHandle

        If bNeedDelOld = False Then
            Threading.Thread.Sleep(1500)
            ClsDiskOption.OnSetProtect(1, sErr)
        End If

        If bNeedDelOld = True Then
            Call xMessage("文件升级成功,当前新版本为[" & sNewProductName & "],请手动删除老版本的文件夹 ! ", MsgBoxStyle.Information, 0)
        Else
            Call xMessage("升级成功 ！", MsgBoxStyle.Information, 0)
        End If

TheEnd:
        Call OnShowStatus("")
        Call OnSetEnable(True)
        ' OnSetEnable(True) enabled txtFile and btnFile in every mode; re-running the selection
        ' handler disables and clears them again when online mode is chosen.
        Call cobOption_SelectedIndexChanged(Nothing, Nothing)
        bUpgrade = False
        Exit Sub
ErrorHandle:
        ' Resume Next here keeps a failure in OnSetProtect from jumping back into this handler.
        On Error Resume Next
        If bNeedDelOld Then GoTo TheEnd
        Threading.Thread.Sleep(1500)
        ClsDiskOption.OnSetProtect(1, sErr)
        GoTo TheEnd
EndSub:
        Resume ErrorHandle
    End Sub
    ''' <summary>
    ''' Compares each running process name exactly against mArrProc; the first match warns and
    ''' leaves through Exit Function with the default False, and a failure while listing processes
    ''' also returns False.
    ''' </summary>
    Private Function OnCheckProc() As Boolean
        On Error GoTo ErrorHandle
        Dim OK As Boolean = False
        Dim list As Process() = System.Diagnostics.Process.GetProcesses()
        For Each tmp As Process In list
            If mArrProc.Contains(tmp.ProcessName) Then
                Call xMessage("检测到 [" & sProductName & "] 处于打开状态，请先关闭后再进行升级 ！", MsgBoxStyle.Exclamation, 0)
                Exit Function
            End If
        Next
        Return True
ErrorHandle:
        Return OK
    End Function
    ''' <summary>
    ''' Downloads sUpdateUrl into a temp file, reads it as a ClsConfig under the section
    ''' sProductName and fills the URL, version and new product name fields; it returns True only
    ''' through the final Else branch.
    ''' </summary>
    Private Function OnGetUpdateConfig() As Boolean
        '创建FileStream，用于写入文件 
        Dim fs As IO.FileStream = Nothing
        '响应的内容流 
        Dim st As IO.Stream = Nothing
        '创建一个缓冲区 
        Dim buffer(2047) As Byte
        On Error GoTo ErrorHandle
        Dim OK As Boolean = False
        Dim nFileLength, iRead, nActualReceiveCount As Integer
        Dim sUpgradeFile As String = ""

        On Error GoTo ErrorHandle
        Dim sTmpFile As String = IO.Path.GetTempFileName()
        Call OnShowStatus("正在连接服务器...")
        Dim result As System.Net.WebRequest
        Dim response_up As System.Net.WebResponse = Nothing

        '创建一个远程连接 
        result = System.Net.WebRequest.Create(sUpdateUrl)
        '获取远程响应 
        response_up = result.GetResponse()
        '获取相应的内容长度 
        nFileLength = CType(response_up.ContentLength, Integer)
        '获取响应的内容流 
        st = response_up.GetResponseStream()

        Call OnShowStatus("正在检测升级配置...")
        '第一次读取流内容 
        iRead = st.Read(buffer, 0, buffer.Length)
        '将文件的内容写入到FileStream中 
        fs = New IO.FileStream(sTmpFile, IO.FileMode.Create)
        ' Each write uses the count from the previous read, so a 5000-byte body arriving as 2048,
        ' 2048 and 904 bytes is written as exactly 5000 bytes; after a short read, the next read
        ' requests only that shorter size.
        Do While iRead > 0
            '如果缓冲区剩余内容不为2048字节，以免缓冲区残留之前的内容，导 
            '致读入、写入的内容有误 
            If iRead < buffer.Length Then
                fs.Write(buffer, 0, iRead)
                iRead = st.Read(buffer, 0, iRead)
            Else
                fs.Write(buffer, 0, buffer.Length)
                iRead = st.Read(buffer, 0, buffer.Length)
            End If
            nActualReceiveCount += iRead
            ' DoEvents keeps the form painting during the transfer; the buttons were already
            ' disabled by OnSetEnable, so clicks cannot restart the upgrade.
            System.Windows.Forms.Application.DoEvents()

        Loop

        '将缓冲区的内容写入 
        fs.Flush()
        '关闭FileStream 
        fs.Close()
        fs = Nothing

        Dim tpmCf As New ClsConfig
        tpmCf.XmlFileName = sTmpFile
        tpmCf.WindowName = sProductName


        sUrl_All = Trim(tpmCf.ReadData("Url_All"))
        sUrl_Diff = Trim(tpmCf.ReadData("Url_Diff"))
        sNewMainVer = Trim(tpmCf.ReadData("MainVer"))
        Dim sNOProductName As String = Trim(tpmCf.ReadData("ProductName"))
        sNewProductName = sNOProductName

        ' All three of Url_All, Url_Diff and MainVer must be present; ProductName may be empty.
        If sUrl_All = "" OrElse _
           ((sUrl_Diff = "" OrElse sNewMainVer = "")) Then
            Call xMessage("检测升级地址失败,升级配置有误或当前升级产品错误", MsgBoxStyle.Exclamation, 0)
            GoTo TheEnd
        End If

        ' Names are compared case-insensitively. With differential selected, a different name is
        ' rejected. With full selected, matching name and version such as "a"/"1.0" against
        ' "A"/"1.0" reports up to date and returns False. Every other case, including full with a
        ' different name, proceeds.
        If sNOProductName.ToLower <> sProductName.ToLower AndAlso rdoAuto.Checked = False Then
            Call xMessage("产品名称 [" & sNOProductName & "] 与当前产品名称不同,请使用完全升级", MsgBoxStyle.Information, 0)
        ElseIf sNOProductName.ToLower = sProductName.ToLower AndAlso sMainVer.ToLower = sNewMainVer.ToLower AndAlso rdoAuto.Checked Then
            Call xMessage("当前版本为最新版本,无需升级", MsgBoxStyle.Information, 0)
            Call OnShowStatus("检测升级地址成功")
        Else
            Call OnShowStatus("检测升级地址成功")
            OnGetUpdateConfig = True
        End If

' fs is Nothing after a normal close, so it is closed here only when an error jumped in
' mid-transfer.
TheEnd:
        ' 清除资源，关闭连接
            On Error Resume Next
            If IsNothing(fs) = False Then
                fs.Flush()
                fs.Close()
            End If
            If IsNothing(response_up) = False Then
                response_up.Close()
            End If
        Exit Function

ErrorHandle:
        Call xMessage(Err.Description, MsgBoxStyle.Exclamation, 0)
        GoTo TheEnd
    End Function
    ''' <summary>
    ''' Streams _sUrl into a fresh temp file stored in sUpgradeFile, using the same read and write
    ''' loop as OnGetUpdateConfig, and returns True only after the loop ends.
    ''' </summary>
    Private Function OnDownLoadFile(ByVal _sUrl As String) As Boolean
        '创建FileStream，用于写入文件 
        Dim fs As IO.FileStream = Nothing
        '响应的内容流 
        Dim st As IO.Stream = Nothing
        '创建一个缓冲区 
        Dim buffer(2047) As Byte
        On Error GoTo ErrorHandle
        Dim OK As Boolean = False
        Dim nFileLength, iRead, nActualReceiveCount As Integer
        If OnGetFileName(_sUrl) = "" Then
            xMessage("升级地址 [" & _sUrl & "]有误 ！", MsgBoxStyle.Exclamation, 0)
            Exit Function
        End If

        On Error GoTo ErrorHandle
        sUpgradeFile = IO.Path.GetTempFileName()
        Call OnShowStatus("正在连接服务器...")
        Dim result As System.Net.WebRequest
        Dim response_up As System.Net.WebResponse = Nothing

        '创建一个远程连接 
        result = System.Net.WebRequest.Create(_sUrl)
        '获取远程响应 
        response_up = result.GetResponse()
        '获取相应的内容长度 
        nFileLength = CType(response_up.ContentLength, Integer)
        '获取响应的内容流 
        st = response_up.GetResponseStream()

        Call OnShowStatus("正在下载升级文件...")
        '第一次读取流内容 
        iRead = st.Read(buffer, 0, buffer.Length)
        '将文件的内容写入到FileStream中 
        fs = New IO.FileStream(sUpgradeFile, IO.FileMode.Create)
        Do While iRead > 0
            ' The received count shown is capped at the reported content length, so a late read
            ' cannot display more than the total.
            If nActualReceiveCount > nFileLength Then
                Call OnShowStatus("正在下载升级文件 " & Format(nFileLength, "#,##0") & " K/ " & Format(nFileLength, "#,##0") & "K")
            Else
                Call OnShowStatus("正在下载升级文件 " & Format(nActualReceiveCount, "#,##0") & " K/ " & Format(nFileLength, "#,##0") & "K")
            End If
            '如果缓冲区剩余内容不为2048字节，以免缓冲区残留之前的内容，导 
            '致读入、写入的内容有误 
            If iRead < buffer.Length Then
                fs.Write(buffer, 0, iRead)
                iRead = st.Read(buffer, 0, iRead)
            Else
                fs.Write(buffer, 0, buffer.Length)
                iRead = st.Read(buffer, 0, buffer.Length)
            End If
            nActualReceiveCount += iRead
            System.Windows.Forms.Application.DoEvents()

        Loop

        Call OnShowStatus("升级文件下载完毕")

        OnDownLoadFile = True
TheEnd:
        ' 清除资源，关闭连接
            On Error Resume Next
            If IsNothing(fs) = False Then
                fs.Flush()
                fs.Close()
            End If
            If IsNothing(response_up) = False Then
                response_up.Close()
            End If
        Exit Function

ErrorHandle:
        Call xMessage(Err.Description, MsgBoxStyle.Exclamation, 0)
        GoTo TheEnd
    End Function
    ''' <summary>
    ''' Unpacks to the root of the startup drive, for example "C:\" when the program runs from
    ''' "C:\Prog\Upd". Full online packages use unZip(..., True, True), differential ones use
    ''' unZip_Diff and then xDelServerConfig, and offline zips use unZip(..., True, False); a
    ''' non-empty return string means failure.
    ''' </summary>
    Private Function OnCopyFile() As Boolean
        Dim sErrMsg As String = ""
        OnCopyFile = False
        Call OnShowStatus("正在去写保护...")
        Call OnShowStatus("正在解压文件...")

        mClsCompress = New ClsCompress

        If mUpgrateType = UpgrateType.Auto Then
            If rdoAuto.Checked = True Then
                sErrMsg = mClsCompress.unZip(sUpgradeFile, IO.Path.GetPathRoot(Application.StartupPath), "", True, True)
                If sErrMsg <> "" Then
                    Call xMessage(sErrMsg, MsgBoxStyle.Exclamation, 0)
                    GoTo TheEnd
                End If
                ' Unlike OnGetUpdateConfig, this name comparison is case-sensitive. HandleErr lies
                ' on the normal path, so Err.Number decides whether an error jumped there. Outside
                ' this branch no handler is set, so errors rise to btnDownLoad_Click's EndSub.
                If sProductName <> sNewProductName Then
                    On Error GoTo HandleErr
                    bNeedDelOld = True
                    If xCopyToTmp() = False Then
                        bNeedDelOld = False
                        GoTo TheEnd
                    End If
                    Call OnClose()
HandleErr:
                    If Err.Number <> 0 Then
                        bNeedDelOld = False
                        Call xMessage(Err.Description, MsgBoxStyle.Exclamation, 0)
                        GoTo TheEnd
                    End If
                End If
            Else
                sErrMsg = mClsCompress.unZip_Diff(sUpgradeFile, IO.Path.GetPathRoot(Application.StartupPath), "", True)
                If sErrMsg <> "" Then
                    Call xMessage(sErrMsg, MsgBoxStyle.Exclamation, 0)
                    GoTo TheEnd
                End If
                '删除配置文件
                Call mClsCompress.xDelServerConfig()
            End If
        Else
            sErrMsg = mClsCompress.unZip(sUpgradeFile, IO.Path.GetPathRoot(Application.StartupPath), "", True, False)
            If sErrMsg <> "" Then
                Call xMessage(sErrMsg, MsgBoxStyle.Exclamation, 0)
                GoTo TheEnd
            End If
        End If

        ' Only the downloaded temp package is removed; a user's offline zip stays where it was.
        If mUpgrateType = UpgrateType.Auto Then IO.File.Delete(sUpgradeFile)

        ' Only OnGetUpdateConfig sets sNewMainVer, so an offline upgrade records a version only if
        ' an earlier online check in this session filled it.
        If sNewMainVer <> "" Then
            Call OnSetCurVer(sNewMainVer)
            Call OnGetCurVer()
        End If
        Call OnShowStatus("文件升级成功...")
        OnCopyFile = True
TheEnd:
        On Error Resume Next
        Exit Function
    End Function
    ''' <summary>
    ''' Kills the current process outright, so no code after the call runs and FormClosing is not
    ''' raised.
    ''' </summary>
    Private Sub OnClose()
        On Error Resume Next
        Dim xLastPro As Process
        xLastPro = Process.GetCurrentProcess()
        xLastPro.Kill()
    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        If bUpgrade Then
            Call xMessage("程序正在升级,请稍等...", MsgBoxStyle.Information, 0)
            Exit Sub
        End If
        Call OnClose()
    End Sub
    ''' <summary>
    ''' With bNeedDelOld set, closing goes ahead without killing the process; otherwise it is
    ''' cancelled mid-upgrade or ends the process.
    ''' </summary>
    Private Sub frmUpgrade_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bNeedDelOld Then Exit Sub
        If bUpgrade Then
            Call xMessage("程序正在升级,请稍等...", MsgBoxStyle.Information, 0)
            e.Cancel = True
        Else
            Call OnClose()
        End If
    End Sub
    Private Sub frmUpgrade_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cobOption.Items.Add("在线升级")
        cobOption.Items.Add("离线升级")
        cobOption.SelectedIndex = 0
        sProductName = xOnGetProName()
        Call OnInitProc()
        Call OnShowStatus("注意：升级前请先关闭当前产品" & IIf(sProductName = "", "", ",[" & sProductName & "]") & " ! ")
        ' Index 0 is the executable, so a launch such as "Upgrade.exe {a} {b}" has length 3 and
        ' starts the deletion timer.
        If Environment.GetCommandLineArgs().Length > 2 Then
            TimerDel.Enabled = True
        End If
    End Sub
    Private Sub OnInitProc()
        mArrProc = New ArrayList
        If sProductName <> "" Then mArrProc.Add(sProductName)
    End Sub
    ''' <summary>
    ''' Reads MainVer from Config.Xml in the startup folder under section "Update", then re-selects
    ''' sUrl from the current radio state.
    ''' </summary>
    Private Sub OnGetCurVer()
        Dim sErr As String = ""

        mConfig = New ClsConfig
        mConfig.XmlFileName = (Application.StartupPath & "\Config.Xml")
        mConfig.WindowName = "Update"
        sMainVer = mConfig.ReadData("MainVer")
        Call rdoAuto_CheckedChanged(Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Errors from WriteData or an exception are only shown in a message box; callers are not told
    ''' of a failure.
    ''' </summary>
    Private Sub OnSetCurVer(ByVal sVer As String)
        Dim sErr As String = ""
        Try
            mConfig = New ClsConfig
            mConfig.XmlFileName = (Application.StartupPath & "\Config.Xml")
            mConfig.WindowName = "Update"
            sErr = mConfig.WriteData("MainVer", Trim(sVer))
            If sErr <> "" Then MsgBox(sErr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    Private Sub btnFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFile.Click
        ofd.FileName = ""
        ofd.Filter = "*.zip|*.zip|*.*|*.*"
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtFile.Text = ofd.FileName
        End If
    End Sub
    Private Sub cobOption_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobOption.SelectedIndexChanged
        If cobOption.SelectedIndex = 0 Then
            mUpgrateType = UpgrateType.Auto
            txtFile.Text = ""
            txtFile.Enabled = False
            btnFile.Enabled = False
            pnAuto.Visible = True
        Else
            mUpgrateType = UpgrateType.Manual
            txtFile.Enabled = True
            btnFile.Enabled = True
            pnAuto.Visible = False
        End If
    End Sub
    Private Sub OnShowStatus(ByVal sMsg As String)
        Me.lblStatus.Text = sMsg
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' On Error Resume Next makes a Nothing URL return "" instead of raising.
    ''' </summary>
    Private Function OnGetFileName(ByVal _Url As String) As String
        On Error Resume Next
        OnGetFileName = ""
        If _Url.IndexOf("/") > -1 Then OnGetFileName = _Url.Substring(_Url.LastIndexOf("/") + 1)

    End Function
    Private Sub OnSetEnable(ByVal bEnable As Boolean)
        cobOption.Enabled = bEnable
        btnFile.Enabled = bEnable
        btnDownLoad.Enabled = bEnable
        btnExit.Enabled = bEnable
        txtFile.Enabled = bEnable
        rdoAuto.Enabled = bEnable
        rdoManual.Enabled = bEnable

    End Sub
    Private Sub mClsCompress_FileChanged(ByVal sMsg As String) Handles mClsCompress.FileChanged
        Call OnShowStatus(sMsg)
    End Sub
    ''' <summary>
    ''' Also fires when the user toggles the radios, so sUrl always follows the choice: full selects
    ''' sUrl_All, differential selects sUrl_Diff.
    ''' </summary>
    Private Sub rdoAuto_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoAuto.CheckedChanged
        If rdoAuto.Checked Then
            sUrl = sUrl_All
        Else
            sUrl = sUrl_Diff
        End If
    End Sub

    Private Sub TimerDel_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerDel.Tick
        ' Disabled first so the deletion runs once, even though the message box below blocks while
        ' open.
        TimerDel.Enabled = False
        Call OnShowStatus("正在删除老版本程序...")
        Call OnSetEnable(False)
        ' Argument 1, with braces removed ("{x}" becomes "x"), goes to xDelOldVersion; argument 2
        ' supplies the new product name shown in the message.
        Call xDelOldVersion(Environment.GetCommandLineArgs()(1).Replace("{", "").Replace("}", ""))
        Call xMessage("文件升级成功,当前新版本为[" & Environment.GetCommandLineArgs()(2).Replace("{", "").Replace("}", "") & "],请手动删除老版本的文件夹 ! ", MsgBoxStyle.Information, 0)
        Call OnClose()
    End Sub
End Class
