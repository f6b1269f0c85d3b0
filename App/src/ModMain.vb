' Runs the single-instance startup of the application and tears it down when it ends. main takes a
' named mutex, then shows the welcome form, which runs AppInit in the background to register
' database drivers, load the shared fConfigData DataSet and check the USB key. OnloadApp then
' opens either the default main form or a form loaded by reflection from a DLL named in the tMenu
' config table. After that form closes, AppDispose unregisters the drivers, deletes temp files and
' kills processes.
Imports SysProg.SysProgress
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports System.Windows.Forms.Form
Imports System.reflection


Module ModMain
    '禁止同时运行多个实例
    Private mx As System.Threading.Mutex
    Private bRun As Boolean = True
    Private mNoticeTitile As String = ""
    ''' <summary>
    ''' Filled by AppInit. It must be loaded before SetNoticeTitle, CheckUSB, GetclsMenu or
    ''' GetRunform read from it.
    ''' </summary>
    Public fConfigData As New DataSet   '全局配置

    '简化调用,设置统一的提示信息标题
    Private Sub SetNoticeTitle()
        ' Must run after the config has loaded, so OnloadApp calls it rather than AppInit. An
        ' empty value falls back to the built-in title.
        mNoticeTitile = DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "NoticeTitle")
        If mNoticeTitile = "" Then mNoticeTitile = "数据采集软件"
    End Sub
    '简化调用,统一的消息框
    Public Function MsgBox(ByVal vPrompt As String, Optional ByVal vMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal vTitle As String = "") As MsgBoxResult
        If vTitle = "" Then vTitle = mNoticeTitile
        ' Activating the first open form brings the app to the front so the box is not hidden
        ' behind other windows.
        If Application.OpenForms.Count > 0 Then Application.OpenForms.Item(0).Activate()
        Return Interaction.MsgBox(vPrompt, vMsgBoxStyle, vTitle)
    End Function
    
    '软件初始化启动
    <System.STAThread()> _
    Public Sub main()
        Application.EnableVisualStyles()
        ' bRun receives whether this process created the mutex. If another instance named after
        ' ProductName already holds it, bRun is False and startup stops.
        mx = New System.Threading.Mutex(True, Application.ProductName, bRun)
        If Not bRun Then
            Exit Sub
        End If

        '第一步：欢迎界面
        OnLoadWelCome()

        '第二步：启动程序
        OnloadApp()

        '最终销毁
        AppDispose()
    End Sub
    ''' <summary>
    ''' Returns "" on success or a message text; frmStart shows a non-empty result and ends the
    ''' process. Because of Resume Next, a failing driver install, copy or config read is skipped
    ''' silently.
    ''' </summary>
    Private Function AppInit() As String
        On Error Resume Next
        AppInit = ""

        '注册ODBC
        InstallP6ODBC("P6ODBC For Anywhere 5.0", clsFile.GetSupportParentPath + "\Support\Anywhere\V5\Wod50t.dll")
        InstallP6ODBC("P6ODBC For Anywhere 8.0", clsFile.GetSupportParentPath + "\Support\Anywhere\V8\dbodbc8.dll")
        InstallP6ODBC("P6ODBC For Anywhere 9.0", clsFile.GetSupportParentPath + "\Support\Anywhere\dbodbc9.dll")
        '拷贝 gds32.dll 和 cc3250mt.dll 文件
        clsFile.xCopy(clsFile.GetSupportParentPath + "\Support\InterBase\gds32.dll", System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) & "\gds32.dll")
        clsFile.xCopy(clsFile.GetSupportParentPath + "\Support\InterBase\cc3250mt.dll", System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) & "\cc3250mt.dll")
        '注册 _IBProviderFree.dll 
        clsComm.RegSvr(clsFile.GetSupportParentPath + "\Support\InterBase\_IBProviderFree.dll")
        '安装sybaseodbc
        clsComm.InstallSybaseODBC()
        '增加对vfp数据库的支持
        clsComm.RegSvr(clsFile.GetSupportParentPath + "\Support\Other\vfpoledb.dll")

        '加载程序配置,直接使用dataset读xml文件

        '判断项目是否需要加密
        If clsEncrypt.bEncrypt Then
            '项目打开方式正确才能使用
            clsEncrypt.DecryptData(fConfigData, clsFile.ConfigPath)
        Else
            ' The config must be read before CheckUSB, because CheckUSB reads KeyControl from
            ' fConfigData.
            fConfigData.ReadXml(clsFile.ConfigPath)
        End If


        '保密性加强(禁止软件下载,限制只能在U盘上运行）
        If Not CheckUSB() Then AppInit = "请在专用U盘上运行数据采集软件！如有疑问请拨打全国统一服务热线：400-123-4567" : Exit Function

    End Function

    ''' <summary>
    ''' Runs after the startup form closes, or after OnloadApp gives up.
    ''' </summary>
    Private Sub AppDispose()
        '卸载数据库驱动程序
        RemoveP6ODBC(clsFile.GetSupportParentPath, "P6ODBC For Anywhere 5.0")
        RemoveP6ODBC(clsFile.GetSupportParentPath, "P6ODBC For Anywhere 8.0")
        RemoveP6ODBC(clsFile.GetSupportParentPath, "P6ODBC For Anywhere 9.0")
        RemoveP6ODBC(clsFile.GetSupportParentPath, "P6ODBC For Sybase System 12.5")

        '在销毁进程前,删除系统产生的临时文件
        Dim fsobj As Object
        Dim PubTmpPath As String = "C:\tempsyb"

        fsobj = CreateObject("Scripting.FileSystemObject")
        ' DeleteFolder with True forces removal of read-only files as well.
        If IO.Directory.Exists(PubTmpPath) Then
            fsobj.DeleteFolder(PubTmpPath, True)
        End If


        fsobj = Nothing


        '卸载 _IBProviderFree.dll 
        clsComm.UnRegSvr(clsFile.GetSupportParentPath & "\Support\InterBase\_IBProviderFree.dll")

        'app销毁.关闭所有进程
        clsComm.KillProcess("", False, False)
    End Sub

    '打开欢迎界面
    Private Sub OnLoadWelCome()
        '打开窗体
        Dim frm As New frmStart '启动窗口
        frm.InitWoker = AddressOf AppInit '初始化函数
        ' Blocks until AppInit finishes and frmStart sets its DialogResult.
        frm.ShowDialog()

    End Sub
    '启动程序
    Private Sub OnloadApp()
        Dim sMsg As String
        SetNoticeTitle()
        Dim frm As System.Windows.Forms.Form
        ' An empty RunForm means the built-in frmMain is used.
        Dim sRunFormID = DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "RunForm")
        If sRunFormID = "" Then
            '主窗体不存在,则创建默认的主窗体
            frm = New frmMain() ''2009-07-29增加此对象
            frm.WindowState = FormWindowState.Maximized
        Else
            frm = GetRunform(GetclsMenu(sRunFormID))
            If IsNothing(frm) Then
                sMsg = "无法启动程序,未找到指定启动模块 !"
                ' After this return, main still goes on to AppDispose.
                MsgBox(sMsg, MsgBoxStyle.Exclamation, "obvatia")
                Exit Sub
            End If
            frm.WindowState = FormWindowState.Normal
        End If
        frm.Activate()
        ' Blocks until the user closes the form; main then runs AppDispose.
        frm.ShowDialog()
    End Sub
    ''' <summary>
    ''' Returns the first detail row (fIsDetail = 1) of tMenu whose fID matches, or Nothing. Quotes
    ''' are doubled so the ID cannot break the filter expression.
    ''' </summary>
    Private Function GetclsMenu(ByVal fid As String) As clsMenu
        Dim dt As DataTable
        Dim dv As New DataView(fConfigData.Tables("tMenu"), "fID = '" & fid.Replace("'", "''") & "' and fIsDetail = 1 ", "fID", DataViewRowState.CurrentRows)
        dt = dv.ToTable
        Dim indexRow As Integer = 0
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return Nothing
        '初始化菜单结构
        Dim TmpMenu As New clsMenu
        TmpMenu.fID = IIf(IsDBNull(dt.Rows(indexRow)("fID")), "", dt.Rows(indexRow)("fID"))
        ' fClass, fIsDetail, fLevel, fName and fParent have no DBNull check, so these columns must
        ' be filled.
        TmpMenu.fClass = dt.Rows(indexRow)("fClass")
        TmpMenu.fID1 = IIf(IsDBNull(dt.Rows(indexRow)("fID1")), 0, dt.Rows(indexRow)("fID1"))
        TmpMenu.fID2 = IIf(IsDBNull(dt.Rows(indexRow)("fID2")), 0, dt.Rows(indexRow)("fID2"))
        TmpMenu.fID3 = IIf(IsDBNull(dt.Rows(indexRow)("fID3")), 0, dt.Rows(indexRow)("fID3"))
        TmpMenu.fIsDetail = dt.Rows(indexRow)("fIsDetail")
        TmpMenu.fLevel = dt.Rows(indexRow)("fLevel")
        TmpMenu.fName = dt.Rows(indexRow)("fName")
        TmpMenu.fParent = dt.Rows(indexRow)("fParent")
        Return TmpMenu
    End Function
    ''' <summary>
    ''' Any runtime error jumps to L3 and returns Nothing, which OnloadApp reports as a missing
    ''' startup module.
    ''' </summary>
    Private Function GetRunform(ByVal TmpMenu As clsMenu) As Form
        On Error GoTo L3
        If IsNothing(TmpMenu) Then Exit Function

        Dim FormName As String
        Dim DllName As String = ""
        Dim TmpObj As Object
        Dim dllAssembly As System.Reflection.Assembly
        Dim formType As System.Type
        Dim sf As SysProg.SysProgress         '进度条
        FormName = TmpMenu.fClass
        Dim sCaption As String = TmpMenu.fName.Replace("@", "")
        Dim Comm As New clsComm
        Dim sDataOutPath As String = ""

        '窗体名称特殊处理，特殊标记内容不解析(#，|)
        If FormName.IndexOf("#") > -1 Then
            FormName = FormName.Substring(0, FormName.IndexOf("#"))
        End If
        If FormName.IndexOf("|") > -1 Then
            FormName = FormName.Substring(0, FormName.IndexOf("|"))
        End If

        '从其它DLL中启动窗体

        DllName = System.Windows.Forms.Application.StartupPath & "\" & Split(FormName, ".")(0) & ".dll"
        If Not System.IO.File.Exists(DllName) Then Exit Function
        dllAssembly = Assembly.LoadFrom(DllName)
        formType = dllAssembly.GetType(FormName)
        If IsNothing(formType) Then Exit Function
        sf = New SysProg.SysProgress(Nothing, Nothing, Nothing)
        TmpObj = Activator.CreateInstance(formType)
        ' The form is late-bound, so the type must expose Text, OnStart with four arguments, and
        ' StartPosition.
        TmpObj.Text = sCaption.Replace(vbCrLf, "")
        sf.SetTipText("正在启动帐套搜索引擎...")

        Select Case Comm.xGetDriverType(Application.StartupPath)
            Case IO.DriveType.Removable, IO.DriveType.Fixed   '从U盘和硬盘启动
                ' Started from a USB or fixed drive, the output goes to the drive root, e.g.
                ' "E:\数据导出". Other drive types fall back to the desktop.
                sDataOutPath = System.IO.Path.GetPathRoot(Application.StartupPath) & "数据导出"
            Case Else
                sDataOutPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\数据导出"
        End Select

        TmpMenu.fCollectFormat = DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "CollectFormat")
        TmpMenu.fConfigData = fConfigData '传递 Configdata数据

        TmpObj.OnStart(sCaption.Replace(vbCrLf, ""), sDataOutPath, "", TmpMenu) '参数，标记内容一律不解析
        ' The progress window stays up while OnStart runs and closes once it returns.
        sf.Dispose()

        TmpObj.StartPosition = FormStartPosition.CenterScreen

        Return TmpObj

L3:
        If Not IsNothing(sf) Then sf.Dispose()
        Exit Function
    End Function

    ''' <summary>
    ''' Returns True when KeyControl is "N" or when SysAccredit's WriterMgr.GetWriter returns an
    ''' object. A Nothing result or any error leaves the False set at the start.
    ''' </summary>
    Private Function CheckUSB() As Boolean
        '增加项目保密功能
        Dim accreditAssembly As System.Reflection.Assembly
        Dim Writer As Object
        CheckUSB = False

        On Error GoTo L1
        Dim bFlag As Object
        Dim filePath As String = ""

        Dim sKeyControl As String

        sKeyControl = DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "KeyControl")
        If sKeyControl = "N" Then Return True

        accreditAssembly = Assembly.LoadFrom(Application.StartupPath & "\SysAccredit.dll")
        Writer = Activator.CreateInstance(accreditAssembly.GetType("WriterBase.WriterMgr"))
        bFlag = Writer.GetWriter

        If bFlag Is Nothing Then
            Exit Function
        Else
            Return True
        End If
L0:
        Exit Function   '出错了直接退出
L1:
        ' Error path: jumps to L0 and exits with the default False.
        GoTo L0
    End Function

End Module
