Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>导出包的压缩(SharpZipLib)。</summary>
Public Class clsCompress

    ''' <summary>
    ''' 把 arrFiles 中的文件与文件夹(含其下全部内容)压缩为 sZipFile, 包内路径相对于 sBaseDir;
    ''' sPassword 非空时加密。bDeleteSource 为 True 时压缩后删除这些文件与文件夹。成功返回 True。
    ''' </summary>
    Public Shared Function CompressZip(ByVal sZipFile As String, ByVal arrFiles() As String, ByVal sBaseDir As String, Optional ByVal sPassword As String = "", Optional ByVal bDeleteSource As Boolean = False) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sBaseDir).TrimEnd(Path.DirectorySeparatorChar, "\"c) & Path.DirectorySeparatorChar
            Using zip As New ZipOutputStream(File.Create(sZipFile))
                zip.SetLevel(9)
                If sPassword <> "" Then zip.Password = sPassword
                For Each sItem As String In arrFiles
                    Dim lstFile As New List(Of String)
                    If Directory.Exists(sItem) Then
                        lstFile.AddRange(Directory.GetFiles(sItem, "*", SearchOption.AllDirectories))
                    ElseIf File.Exists(sItem) Then
                        lstFile.Add(sItem)
                    End If
                    For Each sFile As String In lstFile
                        Dim sFull As String = Path.GetFullPath(sFile)
                        Dim sName As String = IIf(sFull.StartsWith(sBase), sFull.Substring(sBase.Length), Path.GetFileName(sFull))
                        Dim entry As New ZipEntry(ZipEntry.CleanName(sName))
                        entry.DateTime = File.GetLastWriteTime(sFull)
                        zip.PutNextEntry(entry)
                        Using fs As FileStream = File.OpenRead(sFull)
                            fs.CopyTo(zip)
                        End Using
                        zip.CloseEntry()
                    Next
                Next
            End Using
            If bDeleteSource Then
                For Each sItem As String In arrFiles
                    If Directory.Exists(sItem) Then Directory.Delete(sItem, True) Else If File.Exists(sItem) Then File.Delete(sItem)
                Next
            End If
            Return True
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
    End Function

End Class
