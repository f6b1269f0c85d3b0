Imports System.IO
Imports System.Text

''' <summary>
''' 程序的文件夹与导出日志。AppPath 为程序启动文件夹(以 "\" 结尾), 它的上级文件夹含 Support 文件夹。
''' </summary>
Public Class clsFile

    ''' <summary>程序启动文件夹, 以 "\" 结尾。</summary>
    Public Shared Function AppPath() As String
        Return Application.StartupPath.TrimEnd("\"c, "/"c) & "\"
    End Function

    ''' <summary>上级文件夹, 不带结尾 "\"(如 "D:\P8\App\" 与 "D:\P8\App" 都返回 "D:\P8")。</summary>
    Public Shared Function GetParentPath(ByVal sPath As String) As String
        Dim s As String = (sPath & "").TrimEnd("\"c, "/"c)
        Dim iPos As Integer = Math.Max(s.LastIndexOf("\"c), s.LastIndexOf("/"c))
        If iPos < 0 Then Return ""
        If iPos = 0 Then Return s.Substring(0, 1)
        Return s.Substring(0, iPos)
    End Function

    ''' <summary>含 Support 文件夹的文件夹(程序文件夹的上级), 不带结尾 "\"。</summary>
    Public Shared Function GetSupportParentPath() As String
        Return GetParentPath(AppPath())
    End Function

    ''' <summary>Support 文件夹, 以 "\" 结尾。</summary>
    Public Shared Function SupportPath() As String
        Return GetSupportParentPath() & "\Support\"
    End Function

    ''' <summary>程序装载的配置文件(clsEncrypt 加密)。</summary>
    Public Shared Function ConfigPath() As String
        Return AppPath() & "pApp\Support.xml"
    End Function

    Private Shared Function xGetLogFile(ByVal sExportPath As String) As String
        Return (sExportPath & "").TrimEnd("\"c, "/"c) & "\Export.log"
    End Function

    ''' <summary>在导出文件夹的 Export.log 中写一行(bAppend 为 False 时重写该文件)。</summary>
    Public Shared Sub xWriteLogs(ByVal sExportPath As String, ByVal sText As String, Optional ByVal bAppend As Boolean = True)
        Try
            Using w As New StreamWriter(xGetLogFile(sExportPath), bAppend, Encoding.Default)
                w.WriteLine(sText)
            End Using
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>导出文件夹中 Export.log 的内容; 没有返回 ""。</summary>
    Public Shared Function xReadLogs(ByVal sExportPath As String) As String
        Dim sFile As String = xGetLogFile(sExportPath)
        If Not File.Exists(sFile) Then Return ""
        Return File.ReadAllText(sFile, Encoding.Default)
    End Function

    ''' <summary>复制文件(覆盖已有文件)。</summary>
    Public Shared Sub xCopy(ByVal sSource As String, ByVal sDest As String)
        File.Copy(sSource, sDest, True)
    End Sub

    ''' <summary>建立文件夹(含各级上级); sDir 返回时以 "\" 结尾。成功返回 True。</summary>
    Public Shared Function xCreateDir(ByRef sDir As String) As Boolean
        Try
            Directory.CreateDirectory(sDir)
            If Not sDir.EndsWith("\") Then sDir &= "\"
            Return True
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
    End Function

End Class
