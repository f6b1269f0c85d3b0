' Stand-in for the Windows Script Host's COM class WScript.Shell and its WshShortcut, which can't be
' had here: CreateShortcut reads an existing shortcut (.lnk, the Shell Link Binary File Format)
' itself. Members: those the callers use (CommLib clsComm.xGetShortcutInfo and the collectors'
' Lnkrder helpers: CreateShortcut, TargetPath, WorkingDirectory).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("WScript.Shell")>
Public Class WshShell
    ''' <summary>打开快捷方式; 文件不存在时与 WScript 一样得到一个空的 (目标为空串)。</summary>
    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut(PathLink)
    End Function
End Class

Public Class WshShortcut
    Private mTargetPath As String = ""
    Private mWorkingDirectory As String = ""

    Private Const HasLinkTargetIDList As Integer = &H1, HasLinkInfo As Integer = &H2, HasName As Integer = &H4
    Private Const HasRelativePath As Integer = &H8, HasWorkingDir As Integer = &H10, IsUnicode As Integer = &H80

    Friend Sub New(ByVal sLnk As String)
        If Not File.Exists(sLnk) Then Exit Sub
        Dim b() As Byte = File.ReadAllBytes(sLnk)
        If b.Length < &H4C OrElse BitConverter.ToInt32(b, 0) <> &H4C Then Throw New InvalidDataException("不是快捷方式文件: " & sLnk)
        Dim iFlags As Integer = BitConverter.ToInt32(b, &H14)
        Dim iPos As Integer = &H4C
        If (iFlags And HasLinkTargetIDList) <> 0 Then iPos += 2 + BitConverter.ToUInt16(b, iPos)
        If (iFlags And HasLinkInfo) <> 0 Then
            mTargetPath = xLinkInfoPath(b, iPos)
            iPos += BitConverter.ToInt32(b, iPos)
        End If
        ' StringData: 名称、相对路径、工作目录 (之后的参数、图标不用)
        Dim sRelative As String = ""
        For Each iFlag As Integer In {HasName, HasRelativePath, HasWorkingDir}
            If (iFlags And iFlag) = 0 Then Continue For
            Dim iChars As Integer = BitConverter.ToUInt16(b, iPos)
            Dim s As String
            If (iFlags And IsUnicode) <> 0 Then
                s = Encoding.Unicode.GetString(b, iPos + 2, iChars * 2) : iPos += 2 + iChars * 2
            Else
                s = Encoding.Default.GetString(b, iPos + 2, iChars) : iPos += 2 + iChars
            End If
            If iFlag = HasRelativePath Then sRelative = s
            If iFlag = HasWorkingDir Then mWorkingDirectory = s
        Next
        ' 没有 LinkInfo 时, 目标取相对路径 (相对于快捷方式所在的文件夹)
        If mTargetPath = "" AndAlso sRelative <> "" Then mTargetPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(sLnk)), sRelative.Replace("\", "/")))
    End Sub

    ' LinkInfo: 本地路径 (LocalBasePath + CommonPathSuffix) 或网络路径 (NetName\CommonPathSuffix)
    Private Shared Function xLinkInfoPath(ByVal b() As Byte, ByVal iInfo As Integer) As String
        Dim iHeader As Integer = BitConverter.ToInt32(b, iInfo + 4)
        Dim iInfoFlags As Integer = BitConverter.ToInt32(b, iInfo + 8)
        Dim sSuffix As String = xAnsi(b, iInfo + BitConverter.ToInt32(b, iInfo + 24))
        If iHeader >= &H24 Then
            If (iInfoFlags And 1) <> 0 Then Return xUnicode(b, iInfo + BitConverter.ToInt32(b, iInfo + 28)) & xUnicode(b, iInfo + BitConverter.ToInt32(b, iInfo + 32))
        End If
        If (iInfoFlags And 1) <> 0 Then Return xAnsi(b, iInfo + BitConverter.ToInt32(b, iInfo + 16)) & sSuffix
        If (iInfoFlags And 2) <> 0 Then
            Dim iNet As Integer = iInfo + BitConverter.ToInt32(b, iInfo + 20)
            Dim sNet As String = xAnsi(b, iNet + BitConverter.ToInt32(b, iNet + 8))
            Return If(sSuffix = "", sNet, sNet & "\" & sSuffix)
        End If
        Return ""
    End Function

    Private Shared Function xAnsi(ByVal b() As Byte, ByVal i As Integer) As String
        Dim iEnd As Integer = Array.IndexOf(b, CByte(0), i)
        Return Encoding.Default.GetString(b, i, iEnd - i)
    End Function

    Private Shared Function xUnicode(ByVal b() As Byte, ByVal i As Integer) As String
        Dim iEnd As Integer = i
        While b(iEnd) <> 0 OrElse b(iEnd + 1) <> 0
            iEnd += 2
        End While
        Return Encoding.Unicode.GetString(b, i, iEnd - i)
    End Function

    Public ReadOnly Property TargetPath() As String
        Get
            Return mTargetPath
        End Get
    End Property

    Public ReadOnly Property WorkingDirectory() As String
        Get
            Return mWorkingDirectory
        End Get
    End Property
End Class
