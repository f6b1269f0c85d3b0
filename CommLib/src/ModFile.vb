''' <summary>CommLib 命名空间下的文件函数(调用写作 CommLib.FileExist)。</summary>
Public Module ModFile

    Public Function FileExist(ByVal sFile As String) As Boolean
        Return System.IO.File.Exists(sFile)
    End Function

End Module
