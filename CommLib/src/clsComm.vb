Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' 通用函数: 字段值转换(xFormat)、会计期间日期、代码结构SQL、文件/进程/注册表辅助。
''' 全部为 Shared 成员; New clsComm 只为后期绑定的调用者保留。
''' </summary>
Public Class clsComm

    '数据格式(xFormat 的第二参数; 调用处的数字 1=文本 2=整数 6=日期)
    Public Enum iDataFormat
        iString = 1
        iInteger = 2
        iDouble = 3
        iBit = 4
        iDate = 6
    End Enum

    '导出信息类别(ExportInfo 标志顺序: 财务#进销存#工资#固定资产)
    Public Enum eExportInfo
        iExportInfo_Fin = 1
        iExportInfo_Inv = 2
        iExportInfo_Wag = 3
        iExportInfo_FA = 4
    End Enum

    '期间类型(xExportPeriod): 自然月、按日、会计期间(截止日 lDays)
    Public Enum ePeriodType
        iPeriodMonth = 0
        iPeriodDay = 1
        iPeriodAcct = 2
    End Enum

    '采集方式
    Public Enum eCollectType
        eFNClass = 0
        AccountFormat_Year
        AccountFormat_Quarters
        AccountFormat_YearPeriod
        AccountFormat_Month
        AccountFormat_MultiYearPeriod
        DataBase
        LocalFile
        eIntoServer
        eFileCollect
        eGetValueByFactory
        eFileCollectByTB
        eSpibule
        WebSite
        ApplicationLog
        Syslog
        ACCT_TYPE
        DATA_TYPE
        GL_TYPE
        BD_TYPE
        BDTEMP_TYPE
    End Enum

    '采集风格
    Public Enum eCollectStyle
        ePeriod = 0
        eAcct
        p8001
        eStandardAndDesignInOneDb
        eNotDesignOnlySysDb
        ACCT_STYLE
        DATA_STYLE
    End Enum

    Public Enum eSpecialFolder
        CommonPrograms = &H17     'CSIDL_COMMON_PROGRAMS
    End Enum

    Public Enum eShortcutInfo
        LinkStratPath = 0         '快捷方式的起始位置(工作目录)
    End Enum

    ''' <summary>P8Client 检测到的字符集名称; "" 表示不转换。</summary>
    Public Shared mEncoding As String = ""

    Public Sub New()
    End Sub

#Region "值转换"
    ''' <summary>
    ''' 转换并清理字段值。空值(Nothing/DBNull/"")返回 vDefault(未给时文本为 ""、数值为 0、日期为 "")。
    ''' 文本去掉首尾空白及 Tab/回车/换行(导出文件以 Tab 分列), iLen>0 时截到 iLen 个字符;
    ''' 数值按 iLen 位小数四舍五入(0=不处理); 日期返回 yyyy-MM-dd; 位返回 0/1; 非数值返回缺省值。
    ''' </summary>
    Public Shared Function xFormat(ByVal vValue As Object, Optional ByVal iFormat As iDataFormat = iDataFormat.iString, Optional ByVal vDefault As Object = Nothing, Optional ByVal iLen As Integer = 0) As Object
        Dim bEmpty As Boolean = IsNothing(vValue) OrElse IsDBNull(vValue) OrElse Trim(CStr(vValue)) = ""
        Select Case iFormat
            Case iDataFormat.iInteger, iDataFormat.iDouble, iDataFormat.iBit
                Dim dDefault As Object = IIf(IsNothing(vDefault) OrElse IsDBNull(vDefault), 0, vDefault)
                If bEmpty Then Return dDefault
                Dim sNum As String = Trim(CStr(vValue))
                If TypeOf vValue Is Boolean Then sNum = IIf(CBool(vValue), "1", "0")
                If Not IsNumeric(sNum) Then Return dDefault
                Dim d As Double = CDbl(sNum)
                If iFormat = iDataFormat.iInteger Then Return CLng(Math.Round(d, MidpointRounding.AwayFromZero))
                If iFormat = iDataFormat.iBit Then Return IIf(d <> 0, 1, 0)
                If iLen > 0 Then d = Math.Round(d, iLen, MidpointRounding.AwayFromZero)
                Return d
            Case iDataFormat.iDate
                Dim sDefault As Object = IIf(IsNothing(vDefault) OrElse IsDBNull(vDefault), "", vDefault)
                If bEmpty Then Return sDefault
                If TypeOf vValue Is Date Then Return Format(CDate(vValue), "yyyy-MM-dd")
                Dim sDate As String = Trim(CStr(vValue))
                If sDate.Length = 8 AndAlso IsNumeric(sDate) Then sDate = sDate.Substring(0, 4) & "-" & sDate.Substring(4, 2) & "-" & sDate.Substring(6, 2)
                If Not IsDate(sDate) Then Return sDefault
                Return Format(CDate(sDate), "yyyy-MM-dd")
            Case Else
                If bEmpty Then Return IIf(IsNothing(vDefault) OrElse IsDBNull(vDefault), "", vDefault)
                Dim s As String = Trim(Replace(Replace(Replace(CStr(vValue), vbTab, " "), vbCr, ""), vbLf, ""))
                If iLen > 0 AndAlso s.Length > iLen Then s = s.Substring(0, iLen)
                Return s
        End Select
    End Function

    ''' <summary>注册表值等可能带 null 结尾的文本: 返回第一个 null 之前的文字, Nothing/DBNull 返回 ""。</summary>
    Public Shared Function OnlyText(ByVal vValue As Object) As String
        If IsNothing(vValue) OrElse IsDBNull(vValue) Then Return ""
        Dim s As String = CStr(vValue)
        If InStr(s, vbNullChar) > 0 Then s = Left(s, InStr(s, vbNullChar) - 1)
        Return Trim(s)
    End Function

    ''' <summary>"C:\data\acct.mdb" 返回 "acct"; "master" 返回 "master"。</summary>
    Public Shared Function xGetFileNameWOExt(ByVal sPath As String) As String
        Dim sName As String = Mid(sPath, InStrRev(sPath, "\") + 1)
        sName = Mid(sName, InStrRev(sName, "/") + 1)
        If InStrRev(sName, ".") > 0 Then sName = Left(sName, InStrRev(sName, ".") - 1)
        Return sName
    End Function
#End Region

#Region "会计期间"
    ''' <summary>
    ''' 期间的第一天(yyyy-MM-dd)。lDays=0 为自然月; lDays 非 0 时, 1 月以外的期间从上月 lDays 日的次日开始
    ''' (上月没有该日时从本月 1 日开始), 如 3 月、lDays 25 从 2 月 26 日开始。
    ''' </summary>
    Public Shared Function xOnGetBegDate(ByVal iYear As Integer, ByVal iPeriod As Integer, Optional ByVal lDays As Integer = 0) As String
        If lDays = 0 OrElse iPeriod <= 1 Then Return Format(DateSerial(iYear, iPeriod, 1), "yyyy-MM-dd")
        Return Format(CDate(xOnGetEndDate(iYear, iPeriod - 1, lDays)).AddDays(1), "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' 期间的最后一天(yyyy-MM-dd)。lDays=0 为月末(闰年 2 月为 29 日); lDays 非 0 为本月 lDays 日,
    ''' 超过月末(如 4 月 31 日)时取月末; 12 月总是 31 日结束。
    ''' </summary>
    Public Shared Function xOnGetEndDate(ByVal iYear As Integer, ByVal iPeriod As Integer, Optional ByVal lDays As Integer = 0) As String
        Dim dMonthEnd As Date = DateSerial(iYear, iPeriod + 1, 0)
        If lDays = 0 OrElse iPeriod >= 12 OrElse lDays >= dMonthEnd.Day Then Return Format(dMonthEnd, "yyyy-MM-dd")
        Return Format(DateSerial(iYear, iPeriod, lDays), "yyyy-MM-dd")
    End Function
#End Region

#Region "代码结构"
    '代码结构 "334"(每位一级长度) 或 "3,3,4"(sSeparator 分隔) 转为各级累计长度
    Private Shared Function xGetCodeLens(ByVal sCodeStructure As String, ByVal sSeparator As String) As List(Of Integer)
        Dim lstLen As New List(Of Integer), iSum As Integer = 0
        Dim arrPart() As String
        If sSeparator = "" Then
            arrPart = Trim(sCodeStructure).ToCharArray().Select(Function(c) c.ToString()).ToArray()
        Else
            arrPart = Split(Trim(sCodeStructure), sSeparator)
        End If
        For Each sPart As String In arrPart
            If Val(sPart) > 0 Then iSum += CInt(Val(sPart)) : lstLen.Add(iSum)
        Next
        Return lstLen
    End Function

    ''' <summary>上级代码的 SQL 表达式: 一级代码为 '', 其余取上一级累计长度的前缀。</summary>
    Public Shared Function xGetParentCode(ByVal iDBType As DBExpand.eDataBaseType, ByVal sField As String, ByVal sCodeStructure As String, Optional ByVal sSeparator As String = "") As String
        Dim lstLen As List(Of Integer) = xGetCodeLens(sCodeStructure, sSeparator)
        If lstLen.Count < 2 Then Return "''"
        Dim vArgs As New List(Of Object)
        For i As Integer = 0 To lstLen.Count - 2
            vArgs.Add(DBExpand.xSQL_Len(iDBType, sField) & "<=" & lstLen(i))
            vArgs.Add(If(i = 0, "''", DBExpand.xSQL_SubString(iDBType, sField, 1, lstLen(i - 1))))
        Next
        vArgs.Add(DBExpand.xSQL_SubString(iDBType, sField, 1, lstLen(lstLen.Count - 2)))
        Return DBExpand.xSQL_Case(iDBType, vArgs.ToArray())
    End Function

    ''' <summary>级次的 SQL 表达式(1 起)。</summary>
    Public Shared Function xGetCodeLevel(ByVal iDBType As DBExpand.eDataBaseType, ByVal sField As String, ByVal sCodeStructure As String, Optional ByVal sSeparator As String = "") As String
        Dim lstLen As List(Of Integer) = xGetCodeLens(sCodeStructure, sSeparator)
        If lstLen.Count < 2 Then Return "1"
        Dim vArgs As New List(Of Object)
        For i As Integer = 0 To lstLen.Count - 2
            vArgs.Add(DBExpand.xSQL_Len(iDBType, sField) & "<=" & lstLen(i))
            vArgs.Add(i + 1)
        Next
        vArgs.Add(lstLen.Count)
        Return DBExpand.xSQL_Case(iDBType, vArgs.ToArray())
    End Function

    ''' <summary>是否末级的 SQL 表达式: 代码长度达到全长为 1, 否则 0。</summary>
    Public Shared Function xIsDetailCode(ByVal iDBType As DBExpand.eDataBaseType, ByVal sField As String, ByVal sCodeStructure As String, Optional ByVal sSeparator As String = "") As String
        Dim lstLen As List(Of Integer) = xGetCodeLens(sCodeStructure, sSeparator)
        If lstLen.Count = 0 Then Return "1"
        Return DBExpand.xSQL_Case(iDBType, DBExpand.xSQL_Len(iDBType, sField) & ">=" & lstLen(lstLen.Count - 1), 1, 0)
    End Function
#End Region

#Region "文件"
    ''' <summary>
    ''' 导出文件格式的交换步骤: 就地把文件每个字节的高低四位互换。再做一次即得原文件。
    ''' 成功返回 True, 文件不存在或读写出错返回 False。
    ''' </summary>
    Public Shared Function DoExchange(ByVal sFile As String) As Boolean
        Try
            If Not File.Exists(sFile) Then Return False
            Dim bytData() As Byte = File.ReadAllBytes(sFile)
            For i As Integer = 0 To bytData.Length - 1
                bytData(i) = CByte(((bytData(i) And &HF) << 4) Or (bytData(i) >> 4))
            Next
            File.WriteAllBytes(sFile, bytData)
            Return True
        Catch ex As Exception
            Debug.Print(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>打开文件对话框; 取消返回 ""。</summary>
    Public Shared Function xGetOpenFileName(ByVal sDefaultName As String, ByVal sFilter As String, ByVal sTitle As String) As String
        Using dlg As New OpenFileDialog
            dlg.FileName = sDefaultName
            If sFilter <> "" Then dlg.Filter = sFilter
            dlg.Title = sTitle
            If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName
        End Using
        Return ""
    End Function

    ''' <summary>选择文件夹; 取消返回 ""。</summary>
    Public Shared Function xGetFolder(ByVal sCaption As String) As String
        Using dlg As New FolderBrowserDialog
            dlg.Description = sCaption
            If dlg.ShowDialog() = DialogResult.OK Then Return dlg.SelectedPath
        End Using
        Return ""
    End Function

    Public Shared Function xGetDriverType(ByVal sPath As String) As System.IO.DriveType
        Try
            Return New DriveInfo(Path.GetPathRoot(Path.GetFullPath(sPath))).DriveType
        Catch ex As Exception
            Return DriveType.Unknown
        End Try
    End Function

    ''' <summary>文件版本; bProduct 为 True 时取程序集版本(无则取文件版本)。</summary>
    Public Shared Function xGetFileVersion(ByVal sFile As String, Optional ByVal bProduct As Boolean = False) As String
        Try
            If bProduct Then
                Try
                    Return Reflection.AssemblyName.GetAssemblyName(sFile).Version.ToString()
                Catch ex As Exception
                End Try
            End If
            Return FileVersionInfo.GetVersionInfo(sFile).FileVersion & ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function xGetWindowsDirectory() As String
        Return Environment.GetEnvironmentVariable("windir") & ""
    End Function

    Public Shared Function xGetSpecialPath(ByVal hWnd As Integer, ByVal iFolder As eSpecialFolder) As String
        Select Case iFolder
            Case eSpecialFolder.CommonPrograms
                Return Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
        End Select
        Return ""
    End Function

    ''' <summary>开始菜单(公共或当前用户)中 sFolder\sItem 快捷方式的完整路径; 不存在返回 ""。</summary>
    Public Shared Function xOnGet_ProgramMenuItemPath(ByVal sFolder As String, ByVal sItem As String) As String
        For Each sRoot As String In New String() {Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms), Environment.GetFolderPath(Environment.SpecialFolder.Programs)}
            Dim sLnk As String = Path.Combine(Path.Combine(sRoot, sFolder), sItem)
            If Not sLnk.ToLower().EndsWith(".lnk") Then sLnk &= ".lnk"
            If sRoot <> "" AndAlso File.Exists(sLnk) Then Return sLnk
        Next
        Return ""
    End Function

    ''' <summary>读快捷方式(.lnk)的信息; LinkStratPath 为起始位置(无则为目标的文件夹)。</summary>
    Public Shared Function xGetShortcutInfo(ByVal hWnd As Integer, ByVal sLnkPath As String, ByVal iInfo As eShortcutInfo) As String
        Try
            Dim oShell As Object = CreateObject("WScript.Shell")
            Dim oLink As Object = oShell.CreateShortcut(sLnkPath)
            If oLink.WorkingDirectory & "" <> "" Then Return oLink.WorkingDirectory
            Return Path.GetDirectoryName(oLink.TargetPath & "")
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "注册表 / 卸载信息"
    Private Const sUninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

    ''' <summary>DisplayName 符合 Like 模式的第一个卸载子键名(不是显示名); 没有返回 ""。</summary>
    Public Shared Function xGetUninstall(ByVal sDisplayNamePattern As String) As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstallKey)
                If key Is Nothing Then Return ""
                For Each sSub As String In key.GetSubKeyNames()
                    Using subKey As RegistryKey = key.OpenSubKey(sSub)
                        Dim sName As String = OnlyText(subKey.GetValue("DisplayName"))
                        If sName <> "" AndAlso sName Like sDisplayNamePattern Then Return sSub
                    End Using
                Next
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' 卸载子键的安装文件夹: InstallLocation, 没有时取 UninstallString 中的程序所在文件夹。
    ''' sOption "-f" 表示返回文件夹(不带结尾 "\")。
    ''' </summary>
    Public Shared Function xGetUninstallPath(ByVal sUninstall As String, ByVal sOption As String) As String
        Try
            If sUninstall = "" Then Return ""
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstallKey & "\" & sUninstall)
                If key Is Nothing Then Return ""
                Dim sPath As String = OnlyText(key.GetValue("InstallLocation"))
                If sPath = "" Then
                    sPath = OnlyText(key.GetValue("UninstallString"))
                    If sPath.StartsWith("""") Then sPath = Split(sPath, """")(1) Else sPath = Split(sPath, " ")(0)
                    sPath = Path.GetDirectoryName(sPath)
                End If
                Return sPath.TrimEnd("\"c)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>本机已配置的 ODBC 数据源, 每项 "名称,驱动,服务器"; 返回个数。</summary>
    Public Shared Function xGetDSNs(ByRef sDSNs() As String) As Integer
        Dim lst As New List(Of String)
        For Each root As RegistryKey In New RegistryKey() {Registry.CurrentUser, Registry.LocalMachine}
            Try
                Using key As RegistryKey = root.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
                    If key Is Nothing Then Continue For
                    For Each sName As String In key.GetValueNames()
                        Dim sServer As String = ""
                        Using dsn As RegistryKey = root.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\" & sName)
                            If dsn IsNot Nothing Then sServer = OnlyText(dsn.GetValue("Server"))
                        End Using
                        lst.Add(sName & "," & OnlyText(key.GetValue(sName)) & "," & sServer)
                    Next
                End Using
            Catch ex As Exception
            End Try
        Next
        sDSNs = lst.ToArray()
        Return lst.Count
    End Function

    Public Shared Sub OnAddEnvironmentPath(ByVal sPath As String)
        Dim sOld As String = Environment.GetEnvironmentVariable("PATH") & ""
        If InStr(";" & UCase(sOld) & ";", ";" & UCase(sPath) & ";") = 0 Then
            Environment.SetEnvironmentVariable("PATH", sPath & Path.PathSeparator & sOld)
        End If
    End Sub
#End Region

#Region "进程 / 组件"
    ''' <summary>本机名、localhost、"."、"(local)"、127.0.0.1 (可带 \实例) 为本机。</summary>
    Public Shared Function xCheckIsLocal(ByVal sServer As String) As Boolean
        Dim sHost As String = UCase(Trim(Split(Split(sServer & "", "\")(0), ",")(0)))
        Return sHost = "" OrElse sHost = "." OrElse sHost = "(LOCAL)" OrElse sHost = "LOCALHOST" OrElse sHost = "127.0.0.1" OrElse sHost = UCase(Environment.MachineName)
    End Function

    Public Shared Sub xShellProc(ByVal sExe As String, ByVal bWait As Boolean, ByVal sArgs As String)
        Dim p As Process = Process.Start(sExe, sArgs)
        If bWait Then p.WaitForExit()
    End Sub

    ''' <summary>从 sDllPath 目录(或文件)装载程序集 sAssemblyName, 返回其中名为 sTypeName 的类型。</summary>
    Public Shared Function xCreateObject(ByVal sDllPath As String, ByVal sAssemblyName As String, ByVal sTypeName As String) As Type
        Dim sFile As String = sDllPath
        If Directory.Exists(sDllPath) Then sFile = Path.Combine(sDllPath, sAssemblyName & IIf(sAssemblyName.ToLower().EndsWith(".dll"), "", ".dll"))
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(sFile)
        For Each t As Type In asm.GetTypes()
            If t.Name = sTypeName OrElse t.FullName = sTypeName Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>结束名称符合任一模式(逗号分隔, 可带 *)的进程(bWait 等其退出, bIgnoreCase 不区分大小写); 模式为空时不结束任何进程。</summary>
    Public Shared Sub KillProcess(ByVal sNamePatterns As String, ByVal bWait As Boolean, ByVal bIgnoreCase As Boolean)
        If Trim(sNamePatterns) = "" Then Exit Sub
        For Each p As Process In Process.GetProcesses()
            ' A process that has ended since the list was taken has no name to read.
            Dim sName As String
            Try
                sName = p.ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            For Each sPattern As String In Split(sNamePatterns, ",")
                If Trim(sPattern) = "" Then Continue For
                If IIf(bIgnoreCase, LCase(sName) Like LCase(Trim(sPattern)), sName Like Trim(sPattern)) Then
                    Try
                        p.Kill()
                        If bWait Then p.WaitForExit(5000)
                    Catch ex As Exception
                    End Try
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Shared Sub RegSvr(ByVal sDllPath As String)
        If File.Exists(sDllPath) Then Process.Start("regsvr32", "/s """ & sDllPath & """").WaitForExit()
    End Sub

    Public Shared Sub UnRegSvr(ByVal sDllPath As String)
        If File.Exists(sDllPath) Then Process.Start("regsvr32", "/u /s """ & sDllPath & """").WaitForExit()
    End Sub

    ''' <summary>注册 ODBC 驱动(ODBCINST.INI 下的驱动键及驱动列表)。</summary>
    Public Shared Sub InstallP6ODBC(ByVal sDriverName As String, ByVal sDriverDll As String)
        If Not File.Exists(sDriverDll) Then Exit Sub
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ODBC\ODBCINST.INI\" & sDriverName)
            key.SetValue("Driver", sDriverDll)
            key.SetValue("Setup", sDriverDll)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers")
            key.SetValue(sDriverName, "Installed")
        End Using
    End Sub

    Public Shared Sub RemoveP6ODBC(ByVal sSupportParentPath As String, ByVal sDriverName As String)
        Try
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ODBC\ODBCINST.INI\" & sDriverName, False)
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers", True)
                If key IsNot Nothing Then key.DeleteValue(sDriverName, False)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 注册随程序附带的 Sybase ODBC 驱动(Support\Sybase 下的 sy*od*.dll)为 "P6ODBC For Sybase System 12.5"
    ''' (App 退出时以同名 RemoveP6ODBC 卸载)。
    ''' </summary>
    Public Shared Sub InstallSybaseODBC()
        Dim sDir As String = clsFile.GetSupportParentPath() & "\Support\Sybase"
        If Not Directory.Exists(sDir) Then Exit Sub
        For Each sDll As String In Directory.GetFiles(sDir, "*.dll", SearchOption.AllDirectories)
            If LCase(Path.GetFileName(sDll)) Like "sy*od*.dll" Then InstallP6ODBC("P6ODBC For Sybase System 12.5", sDll) : Exit For
        Next
    End Sub
#End Region

End Class
