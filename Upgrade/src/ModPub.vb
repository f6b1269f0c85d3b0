Option Strict Off
Option Explicit On 
Imports System.Xml
Imports ICSharpCode.SharpZipLib

Module ModPub
    
    Public sUpdateUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("UpdateUrl"), "http://203.0.113.10/UploadSoft/UpdateConfig.Xml") '更新配置文件地址 (配置文件 UpdateUrl 优先)
    Public sNewProductName As String = "" '当前更新程序
    Public sProductName As String = "" '当前更新程序

    Public Function xMessage(ByVal ErrDescription As String, Optional ByVal MsgStyle As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.Information, Optional ByVal iHander As Integer = 0) As MsgBoxResult
        xMessage = MsgBox("模块名称: 程序管理器" & vbLf & vbCr & "描述文字: " & ErrDescription, MsgStyle, "示例公司")
    End Function

    Public Function xOnGetProName() As String
        xOnGetProName = ""
        On Error Resume Next
        ' Returns "" if the lookup fails.
        xOnGetProName = New System.IO.DirectoryInfo(xGetParentPath(System.IO.Directory.GetCurrentDirectory())).Name
    End Function
    Public Function xGetParentPath(ByVal vPath As String) As String
        If vPath.EndsWith("\") Then vPath = vPath.Substring(0, vPath.Length - 1)
        ' The trailing backslash is dropped first, but the result keeps its own: "C:\A\B\" gives
        ' "C:\A\". A path with no "\" (nor the "/" of Mono's paths) gives "".
        Return vPath.Substring(0, vPath.LastIndexOfAny("\/".ToCharArray) + 1)
    End Function
    Public Function xGetParentName(ByVal vPath As String) As String
        If vPath.EndsWith("\") Then vPath = vPath.Substring(0, vPath.Length - 1)
        Return vPath.Substring(vPath.LastIndexOfAny("\/".ToCharArray) + 1)
    End Function

    Public Function xDelOldVersion(ByVal vPath As String) As Boolean
        On Error Resume Next
        System.IO.Directory.Delete(vPath, True)
        xDelOldVersion = (Err.Number = 0)
    End Function
    Public Function xCopyToTmp() As Boolean
        ' Any command-line argument exits here, so the copy started below with arguments does not
        ' copy and restart itself again. False: the copy or its start failed (the message is shown).
        If Environment.GetCommandLineArgs.Length > 1 Then Return True
        On Error Resume Next
        '获取当前目录名称
        Dim OldPorPath As String = System.Windows.Forms.Application.StartupPath
        Dim NewProPath As String = System.IO.Path.GetTempPath & xGetParentName(OldPorPath)
        My.Computer.FileSystem.CopyDirectory(OldPorPath, NewProPath, True)
        If Err.Number <> 0 Then
            xMessage(Err.Description, MsgBoxStyle.Critical)
            Exit Function
        End If
        Dim NewUpExe As String = NewProPath & "\升级程序.exe"
        ' Each argument is wrapped in braces, e.g. "{C:\A\B} {Name}".
        System.Diagnostics.Process.Start(NewUpExe, "{" & OldPorPath & "} {" & sNewProductName & "}")
        If Err.Number <> 0 Then
            xMessage(Err.Description, MsgBoxStyle.Critical)
            Exit Function
        End If
        xCopyToTmp = True
    End Function

End Module
