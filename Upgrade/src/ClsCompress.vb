' Packs files and folders into password-optional ZIP archives and unpacks update archives into a
' target folder, reporting progress through the FileChanged event. The shared Zip and Zip2
' functions gather paths with GetDirectoryFiles and write one entry per gathered path. unZip
' writes every entry. unZip_Diff first calls InitServerConfig, which pulls ServerConfig.Xml out of
' the same archive and points the two ClsConfig objects at it and at Config.Xml; it then writes
' only the files whose server version differs from the recorded client version. Both unpacking
' paths use IsInsideFolder to drop entries that would land outside the target folder, and they
' compare the first entry's name with sProductName.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Public Class ClsCompress

    ''' <summary>
    ''' 文件压缩等级
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum iZipLevel

        ''' <summary>
        ''' 不压缩(保存模式)：占用空间最大，速度最快
        ''' </summary>
        ''' <remarks></remarks>
        eStore = 1

        ''' <summary>
        ''' 压缩速度快，压缩率一般
        ''' </summary>
        ''' <remarks></remarks>
        eFast = 2

        ''' <summary>
        ''' 压缩速度更快，但是压缩率非常一般
        ''' </summary>
        ''' <remarks></remarks>
        eFaster = 3

        ''' <summary>
        ''' 折中情况，速度和压缩率中等
        ''' </summary>
        ''' <remarks></remarks>
        eStandard = 4

        ''' <summary>
        ''' 压缩速度慢，但是压缩率比较高
        ''' </summary>
        ''' <remarks></remarks>
        eBetter = 5

        ''' <summary>
        ''' 压缩速度最慢，但是压缩率最高
        ''' </summary>
        ''' <remarks></remarks>
        eBest = 6
    End Enum

    ''' <summary>
    ''' Full path of the ServerConfig.Xml that InitServerConfig wrote. It stays empty until then,
    ''' and while it is empty xDelServerConfig does nothing.
    ''' </summary>
    Private mServerConfigFile As String = ""

    Private mDict_Cur As Dictionary(Of String, String)
    Private mDict_Diff As Dictionary(Of String, String)

    ''' <summary>
    ''' 将一组文件或文件夹压缩成一个ZIP文件
    ''' </summary>
    ''' <param name="filesOrDirectoriesPaths">文件或文件夹列表，绝对路径</param>
    ''' <param name="strMainZipTopDirectoryPath">顶级文件目录，用于在压缩包中生成文件目录结构</param>
    ''' <param name="strZipPath">压缩文件路径，绝对路径</param>
    ''' <param name="strPassword">压缩密码，如果为空则不设密码</param>
    ''' <param name="intZipLevel">压缩等级</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Zip(ByVal filesOrDirectoriesPaths() As String, ByVal strMainZipTopDirectoryPath As String, ByVal strZipPath As String, ByVal strPassword As String,
                        Optional ByVal intZipLevel As Integer = 4) As Boolean
        ' Returns True only when at least one path was gathered and every entry was written. Any
        ' failure at any stage returns False.
        Try
            Dim allFilesPath As New Generic.List(Of String)
            ' An input that is neither an existing file nor an existing folder is dropped without
            ' notice.
            If filesOrDirectoriesPaths.Length > 0 Then
                '找到一个目录中所有文件，但不包括文件夹 
                For i As Integer = 0 To filesOrDirectoriesPaths.Length - 1
                    If IO.File.Exists(filesOrDirectoriesPaths(i)) = True Then
                        allFilesPath.Add(filesOrDirectoriesPaths(i))
                    Else
                        If IO.Directory.Exists(filesOrDirectoriesPaths(i)) = True Then
                            GetDirectoryFiles(filesOrDirectoriesPaths(i), allFilesPath)
                        End If
                    End If
                Next
            End If

            ' When nothing was gathered, no archive file is created and the result is False.
            If allFilesPath.Count > 0 Then

                Dim strFileStream As FileStream
                Dim strFile As String
                Dim strFileEntStream As IO.Stream

                ' 初始化一个zip/cab/gzip文件输出流
                Dim objZipOutPutStream As ZipOutputStream
                ' 初始化一个具有指定流及缓冲的objZipOutPutStream
                strFileEntStream = File.Create(strZipPath)
                ' SetLevel takes deflate levels 0 to 9. The iZipLevel values 1 to 6 fall in that
                ' range, and the default of 4 matches eStandard.
                objZipOutPutStream = New ZipOutputStream(strFileEntStream)
                ' 设置压缩等级
                objZipOutPutStream.SetLevel(intZipLevel)

                objZipOutPutStream.UseZip64 = UseZip64.Off

                ' 设置压缩包密码
                If strPassword <> "" Then
                    ' Entries put after this point are encrypted with the password. An empty
                    ' string leaves the archive unencrypted.
                    objZipOutPutStream.Password = strPassword
                End If

                For iFileCount As Integer = 0 To allFilesPath.Count - 1

                    strFile = allFilesPath(iFileCount).ToString
                    ' A failure on any single entry returns False at once. Later entries are
                    ' skipped and Finish is never called.
                    Try

                        ' Only GetDirectoryFiles produces a path ending in a backslash, and it
                        ' does so for an empty folder.
                        If strFile.Substring(strFile.Length - 1) = "\" Then
                            '创建文件夹
                            Dim strTempDirectoryInZip As String = strFile.Replace(strMainZipTopDirectoryPath, "")

                            If strTempDirectoryInZip.StartsWith("\") Then
                                strTempDirectoryInZip = strTempDirectoryInZip.Substring(1)
                            End If

                            Dim objZipEntryDir As ZipEntry
                            objZipEntryDir = New ZipEntry(strTempDirectoryInZip)
                            ' The entry is stamped with the time of zipping, not the file's own
                            ' modification time.
                            objZipEntryDir.DateTime = DateTime.Now
                            objZipOutPutStream.PutNextEntry(objZipEntryDir)

                        Else
                            '新建文件
                            ' 初始化一个fs
                            strFileStream = File.OpenRead(strFile)
                            ' 初始化一个缓冲区
                            Dim strFileBuffer(strFileStream.Length - 1) As Byte
                            ' 读取文件到缓冲区
                            strFileStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                            ' Every occurrence of the top folder is removed, then one leading
                            ' backslash. For example, top "C:\Pack" and file "C:\Pack\bin\a.dll"
                            ' give "\bin\a.dll", which becomes "bin\a.dll".
                            Dim strTempFileInZip As String = strFile.Replace(strMainZipTopDirectoryPath, "")

                            If strTempFileInZip.StartsWith("\") Then
                                strTempFileInZip = strTempFileInZip.Substring(1)
                            End If

                            ' 初始化一个zip实体，并初始化文件路径，
                            ' 由于读取文件按相对路径，所以只取文件名
                            Dim objZipEntry As New ZipEntry(strTempFileInZip)

                            ' 设置文件的详细信息
                            objZipEntry.DateTime = DateTime.Now

                            ' 设置文件的日期等详细信息
                            ' 将zip实体添加到objZipOutPutStream
                            objZipOutPutStream.PutNextEntry(objZipEntry)
                            ' 写入objZipOutPutStream
                            objZipOutPutStream.Write(strFileBuffer, 0, strFileBuffer.Length)

                            strFileStream.Close()
                            strFileStream.Dispose()
                        End If
                    Catch ex As Exception
                        Return False
                    End Try

                Next

                ' 结束objZipOutPutStream
                objZipOutPutStream.Finish()
                ' Finish writes the archive's central directory, and Close also closes the file
                ' stream under it.
                objZipOutPutStream.Close()
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将一组文件或文件夹压缩成一个ZIP文件
    ''' </summary>
    ''' <param name="filesOrDirectoriesPaths">文件或文件夹列表，绝对路径</param>
    ''' <param name="strMainZipTopDirectoryPath">顶级文件目录，用于在压缩包中生成文件目录结构</param>
    ''' <param name="strZipPath">压缩文件路径，绝对路径</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Zip(ByVal filesOrDirectoriesPaths() As String,
                                ByVal strZipPath As String,
                                ByVal strMainZipTopDirectoryPath As String) As Boolean
        ' The archive path comes second here but third in the full overload, so the two path
        ' arguments are swapped on the way through.
        Return Zip(filesOrDirectoriesPaths, strMainZipTopDirectoryPath, strZipPath, "", 4)
    End Function

    ''' <summary>
    ''' 遍历获取目录下所有文件 
    ''' </summary>
    ''' <param name="strParentDirectoryPath">目标目录</param>
    ''' <param name="AllFilesPath">所有文件列表</param>
    ''' <remarks></remarks>
    Private Shared Sub GetDirectoryFiles(ByVal strParentDirectoryPath As String, ByVal AllFilesPath As Generic.List(Of String))
        ' Walks the tree depth-first. A folder's files are appended before its subfolders are
        ' visited, all into the one list the caller passed in.
        Dim filesPath() As String
        filesPath = Directory.GetFiles(strParentDirectoryPath)
        For i As Integer = 0 To filesPath.Length - 1
            AllFilesPath.Add(filesPath(i))
        Next

        Dim directories() As String
        directories = Directory.GetDirectories(strParentDirectoryPath)
        For j As Integer = 0 To directories.Length - 1
            GetDirectoryFiles(directories(j), AllFilesPath)
        Next

        ' An empty folder is added as its own path, ending in a backslash so that Zip writes it
        ' as a directory entry, so it is not lost from the list.
        If filesPath.Length = 0 AndAlso directories.Length = 0 Then
            AllFilesPath.Add(strParentDirectoryPath & "\")
        End If
    End Sub

    ''' <summary>
    ''' Clears read-only and other attributes so File.Create can replace the file. Every error is
    ''' ignored, and the function always returns False because no result is assigned.
    ''' </summary>
    Private Function OnSetPropertyNormal(ByVal sFile As String) As Boolean
        On Error Resume Next

        If System.IO.File.Exists(sFile) = True Then
            System.IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
        End If
    End Function

    ''' <summary>
    ''' Writes each archive entry under extractLocation. It returns "" on success, or a message on a
    ''' product-name mismatch or on any exception; the same message is also raised through
    ''' FileChanged.
    ''' </summary>
    Public Function unZip(ByVal zipFileName As String, ByVal extractLocation As String, ByVal password As String, ByVal overWrite As Boolean, ByVal bOnLoad As Boolean) As String
        Dim sErr As String = ""
        Try
            Dim strNewFileName As String = ""
            Dim strTopDirectoryName As String = extractLocation

            ' An empty extractLocation means the current working directory.
            If strTopDirectoryName = "" Then
                strTopDirectoryName = Directory.GetCurrentDirectory
            End If

            ' The trailing separator (a root "/" under Mono has its own) lets the folder and entry
            ' names below be joined by plain concatenation.
            If strTopDirectoryName.EndsWith(Path.DirectorySeparatorChar) = False Then
                strTopDirectoryName += "\"
            End If

            ' ZipInputStream reads entries one after another, so the password must be set before
            ' the first GetNextEntry call.
            Dim objZipInputStream As New ZipInputStream(File.OpenRead(zipFileName))
            objZipInputStream.Password = password

            Dim objZipEntry As ZipEntry = Nothing
            Dim strDirectoryName As String = ""
            Dim strFileName As String
            Dim strEntry As String
            Dim strFileBuffer() As Byte
            Dim iBufferSize As Integer
            Dim iSize As Integer
            Dim iAllCount As Integer

            ' Reset so that the first entry of this archive sets the product name.
            sNewProductName = ""
            ' InlineAssignHelper lets the loop condition fetch the next entry and test it for
            ' Nothing in one expression.
            While (InlineAssignHelper(objZipEntry, objZipInputStream.GetNextEntry())) IsNot Nothing
                strDirectoryName = ""
                strEntry = ""

                strEntry = objZipEntry.Name
                ' Taken only from the first entry, with every "/" removed. For example, a top
                ' folder entry "MyApp/" gives "MyApp".
                If sNewProductName = "" Then
                    sNewProductName = strEntry.Replace("/", "")
                End If
                ' The comparison ignores case. A mismatch with bOnLoad False returns on the first
                ' entry, before anything is written. With bOnLoad True the loop carries on.
                If sNewProductName.ToLower <> sProductName.ToLower Then
                    If bOnLoad = False Then
                        RaiseEvent FileChanged("准备升级的产品名称 [" & sNewProductName & "] 与当前产品名称不同,请使用完全升级")

                        Return "准备升级的产品名称 [" & sNewProductName & "] 与当前产品名称不同,请使用完全升级"

                    End If
                End If

                If strEntry <> "" Then
                    ' "MyApp/bin/a.dll" gives folder "MyApp\bin\" and file "a.dll". For a
                    ' top-level entry GetDirectoryName returns an empty string, so the folder part
                    ' is just a backslash.
                    strDirectoryName = Path.GetDirectoryName(strEntry) & "\"
                End If
                strFileName = Path.GetFileName(strEntry)

                ' An entry whose resolved path leaves the target folder, for example through "..",
                ' is skipped.
                If IsInsideFolder(strTopDirectoryName, strTopDirectoryName & strDirectoryName & strFileName) = False Then
                    Continue While
                End If

                ' The folder is created for file entries too; creating a folder that already
                ' exists has no effect.
                Directory.CreateDirectory(strTopDirectoryName & strDirectoryName)
                RaiseEvent FileChanged("正在创建文件夹 " & strTopDirectoryName & strDirectoryName)
                strNewFileName = strTopDirectoryName & strDirectoryName & strFileName

                If strFileName <> "" Then
                    ' The empty Then branch lets an existing file be overwritten when overWrite is
                    ' True. An existing file with overWrite False is skipped, and a new file is
                    ' always written.
                    If File.Exists(strTopDirectoryName & strDirectoryName & strFileName) AndAlso overWrite Then
                    ElseIf File.Exists(strTopDirectoryName & strDirectoryName & strFileName) Then
                        Continue While
                    End If
                    Dim sr As FileStream
                    ' This branch is reached only when bOnLoad is True, and it writes every file.
                    ' The matching-name branch below skips some paths.
                    If sNewProductName.ToLower <> sProductName.ToLower Then
                        OnSetPropertyNormal(strTopDirectoryName & strDirectoryName & strFileName)
                        sr = File.Create(strTopDirectoryName & strDirectoryName & strFileName)
                        iSize = 2048
                        strFileBuffer = New Byte(2047) {}
                        iBufferSize = CInt(objZipInputStream.Length)
                        While True
                            ' The loop copies 2048 bytes at a time until Read returns 0 at the end
                            ' of the current entry.
                            iSize = objZipInputStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                            If iSize <= 0 Then
                                Exit While
                            End If

                            ' iAllCount keeps growing across all entries; it is not reset for each
                            ' file.
                            iAllCount += iSize
                            RaiseEvent FileChanged("正在解压文件 " & strFileName & "," & Format(iAllCount, "#,##0") & " K/" & Format(iBufferSize, "#,##0") & " K")
                            sr.Write(strFileBuffer, 0, iSize)
                        End While
                        sr.Close()
                    Else
                        ' This is a case-sensitive substring test on the whole path. With a
                        ' process named "Upgrade", both "C:\App\Upgrade.exe" and
                        ' "C:\App\Upgrade\x.dll" are left unwritten.
                        If strNewFileName.IndexOf(Diagnostics.Process.GetCurrentProcess.ProcessName) = -1 Then
                            OnSetPropertyNormal(strTopDirectoryName & strDirectoryName & strFileName)
                            Dim sr1 As FileStream
                            sr1 = File.Create(strTopDirectoryName & strDirectoryName & strFileName)
                            iSize = 2048
                            strFileBuffer = New Byte(2047) {}
                            iBufferSize = CInt(objZipInputStream.Length)
                            While True
                                iSize = objZipInputStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                                If iSize <= 0 Then
                                    Exit While
                                End If

                                iAllCount += iSize
                                RaiseEvent FileChanged("正在解压文件 " & strFileName & "," & Format(iAllCount, "#,##0") & " K/" & Format(iBufferSize, "#,##0") & " K")
                                sr1.Write(strFileBuffer, 0, iSize)
                            End While
                            sr1.Close()
                        End If
                    End If
                End If
            End While

            objZipInputStream.Close()

            Return ""
        Catch ex As Exception
            RaiseEvent FileChanged("解压文件出错," & ex.Message)
            Return "解压文件出错," & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Carries every progress and error message. VB events run their handlers on the calling thread
    ''' before RaiseEvent returns.
    ''' </summary>
    Public Event FileChanged(ByVal sMsg As String)

    ''' <summary>
    ''' Both objects start with no file name; OnInit gives them their XML paths.
    ''' </summary>
    Dim mClientConfig As New ClsConfig
    Dim mServerConfig As New ClsConfig

    ''' <summary>
    ''' Both objects use the "FileVer" section, so keys are file names under Config/FileVer in each
    ''' XML file.
    ''' </summary>
    Private Sub OnInit()
        mClientConfig = New ClsConfig
        mClientConfig.XmlFileName = System.Windows.Forms.Application.StartupPath & "\Config.Xml"
        mClientConfig.WindowName = "FileVer"

        mServerConfig = New ClsConfig
        mServerConfig.XmlFileName = System.Windows.Forms.Application.StartupPath & "\ServerConfig.Xml"
        mServerConfig.WindowName = "FileVer"
    End Sub

    ''' <summary>
    ''' Records the version now installed for a file name, in Config.Xml.
    ''' </summary>
    Private Function OnSetClientVer(ByVal sName As String, ByVal sVer As String) As Boolean
        mClientConfig.WriteData(sName, sVer)
    End Function

    Private Function OnGetClientVer(ByVal sName As String) As String
        Return mClientConfig.ReadData(sName)
    End Function

    ''' <summary>
    ''' Reads from ServerConfig.Xml, which holds the versions shipped in the archive.
    ''' </summary>
    Private Function OnGetServerVer(ByVal sName As String) As String
        Return mServerConfig.ReadData(sName)
    End Function

    ''' <summary>
    ''' Runs a separate pass over the whole archive, on its own stream, to extract ServerConfig.Xml.
    ''' Any exception is swallowed, and OnInit is then not reached.
    ''' </summary>
    Private Function InitServerConfig(ByVal zipFileName As String, ByVal extractLocation As String, ByVal password As String, ByVal overWrite As Boolean) As Boolean
        Try
            Dim strTopDirectoryName As String = extractLocation

            If strTopDirectoryName = "" Then
                strTopDirectoryName = Directory.GetCurrentDirectory
            End If

            If strTopDirectoryName.EndsWith("\") = False Then
                strTopDirectoryName += "\"
            End If

            Dim objZipInputStream As New ZipInputStream(File.OpenRead(zipFileName))
            objZipInputStream.Password = password

            Dim objZipEntry As ZipEntry = Nothing
            Dim strDirectoryName As String = ""
            Dim strFileName As String
            Dim strEntry As String

            Dim strFileBuffer() As Byte
            Dim iBufferSize As Integer
            Dim iSize As Integer
            Dim iAllCount As Integer

            While (InlineAssignHelper(objZipEntry, objZipInputStream.GetNextEntry())) IsNot Nothing
                strDirectoryName = ""
                strEntry = ""

                strEntry = objZipEntry.Name
                If strEntry <> "" Then
                    strDirectoryName = Path.GetDirectoryName(strEntry) & "\"
                End If
                strFileName = Path.GetFileName(strEntry)

                RaiseEvent FileChanged("正在初始化更新文件 " & strTopDirectoryName & strDirectoryName)
                ' Matching is exact and case-sensitive. A matching entry at any folder depth is
                ' written to the startup folder, not under extractLocation, and the last match
                ' wins.
                If strFileName = "ServerConfig.Xml" Then
                    OnSetPropertyNormal(System.Windows.Forms.Application.StartupPath & "\" & strFileName)
                    Dim sr As FileStream
                    sr = File.Create(System.Windows.Forms.Application.StartupPath & "\" & strFileName)
                    iSize = 2048
                    strFileBuffer = New Byte(2047) {}
                    iBufferSize = CInt(objZipInputStream.Length)
                    While True
                        iSize = objZipInputStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                        If iSize <= 0 Then
                            Exit While
                        End If

                        iAllCount += iSize
                        sr.Write(strFileBuffer, 0, iSize)
                    End While
                    sr.Close()

                    mServerConfigFile = System.Windows.Forms.Application.StartupPath & "\" & strFileName
                End If
            End While

            objZipInputStream.Close()

            ' OnInit runs after the file is written, so later reads through mServerConfig use the
            ' new ServerConfig.Xml.
            Call OnInit()
        Catch ex As Exception

        End Try
    End Function

    Public Sub xDelServerConfig()
        '删除服务端临时配置文件

        On Error Resume Next

        ' Nothing has been extracted yet, so there is nothing to delete.
        If mServerConfigFile = "" Then Exit Sub

        If System.IO.File.Exists(mServerConfigFile) = True Then
            System.IO.File.Delete(mServerConfigFile)
        End If
    End Sub

    ''' <summary>
    ''' Like unZip, but each file is written only when its server version is set and differs from
    ''' the client version, which is then updated. A product mismatch always returns the message;
    ''' there is no bOnLoad exception.
    ''' </summary>
    Public Function unZip_Diff(ByVal zipFileName As String, ByVal extractLocation As String, ByVal password As String, ByVal overWrite As Boolean) As String
        Dim sErr As String = ""
        Try
            Dim strNewFileName As String = ""
            Dim strTopDirectoryName As String = extractLocation

            If strTopDirectoryName = "" Then
                strTopDirectoryName = Directory.GetCurrentDirectory
            End If

            If strTopDirectoryName.EndsWith(Path.DirectorySeparatorChar) = False Then
                strTopDirectoryName += "\"
            End If

            Dim objZipInputStream As New ZipInputStream(File.OpenRead(zipFileName))
            objZipInputStream.Password = password

            Dim objZipEntry As ZipEntry = Nothing
            Dim strDirectoryName As String = ""
            Dim strFileName As String
            Dim strEntry As String
            Dim strFileBuffer() As Byte
            Dim iBufferSize As Integer
            Dim iSize As Integer
            Dim iAllCount As Integer

            ' This must run before the loop so the server versions are loaded when files are
            ' compared.
            Call InitServerConfig(zipFileName, extractLocation, password, overWrite)

            sNewProductName = ""
            While (InlineAssignHelper(objZipEntry, objZipInputStream.GetNextEntry())) IsNot Nothing
                strDirectoryName = ""
                strEntry = ""

                strEntry = objZipEntry.Name
                If strEntry <> "" Then
                    strDirectoryName = Path.GetDirectoryName(strEntry) & "\"
                End If
                If sNewProductName = "" Then
                    sNewProductName = strEntry.Replace("/", "")
                End If
                If sNewProductName.ToLower <> sProductName.ToLower Then
                    RaiseEvent FileChanged("准备升级的产品名称 [" & sNewProductName & "] 与当前产品名称不同,请使用完全升级")

                    Return "准备升级的产品名称 [" & sNewProductName & "] 与当前产品名称不同,请使用完全升级"
                End If

                strFileName = Path.GetFileName(strEntry)

                If IsInsideFolder(strTopDirectoryName, strTopDirectoryName & strDirectoryName & strFileName) = False Then
                    Continue While
                End If

                Directory.CreateDirectory(strTopDirectoryName & strDirectoryName)
                RaiseEvent FileChanged("正在创建文件夹 " & strTopDirectoryName & strDirectoryName)

                If strFileName <> "" Then
                    If File.Exists(strTopDirectoryName & strDirectoryName & strFileName) AndAlso overWrite Then
                    ElseIf File.Exists(strTopDirectoryName & strDirectoryName & strFileName) Then
                        Continue While
                    End If
                    strNewFileName = strTopDirectoryName & strDirectoryName & strFileName

                    ' Versions are keyed by the bare file name, so files with the same name in
                    ' different folders share one entry. A file with no server version is never
                    ' written.
                    If OnGetServerVer(strFileName) <> "" Then
                        ' Versions are compared as plain strings; any difference, even an older
                        ' server version, causes a rewrite.
                        If OnGetServerVer(strFileName) <> OnGetClientVer(strFileName) Then

                            If strNewFileName.IndexOf(Diagnostics.Process.GetCurrentProcess.ProcessName) = -1 Then

                                OnSetPropertyNormal(strTopDirectoryName & strDirectoryName & strFileName)
                                Dim sr As FileStream
                                sr = File.Create(strTopDirectoryName & strDirectoryName & strFileName)
                                iSize = 2048
                                strFileBuffer = New Byte(2047) {}
                                iBufferSize = CInt(objZipInputStream.Length)
                                While True
                                    iSize = objZipInputStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                                    If iSize <= 0 Then
                                        Exit While
                                    End If

                                    iAllCount += iSize
                                    RaiseEvent FileChanged("正在解压文件 " & strFileName & "," & Format(iAllCount, "#,##0") & " K/" & Format(iBufferSize, "#,##0") & " K")
                                    sr.Write(strFileBuffer, 0, iSize)
                                End While
                                sr.Close()

                                ' The client version is recorded only after a successful write, so
                                ' the next run skips this file.
                                OnSetClientVer(strFileName, OnGetServerVer(strFileName))
                            End If
                        End If
                    End If
                End If
            End While

            objZipInputStream.Close()

            Return ""
        Catch ex As Exception

            RaiseEvent FileChanged("解压文件出错," & ex.Message)
            Return "解压文件出错," & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Assigns value to target and also returns it.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Resolves both paths and checks that the target lies under the base. For example, base
    ''' "C:\App\" and target "C:\App\..\Win\x.dll" resolve to "C:\Win\x.dll", so the result is
    ''' False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sBase As String, ByVal sTarget As String) As Boolean
        Try
            Dim sFullBase As String = Path.GetFullPath(sBase)
            If sFullBase.EndsWith(Path.DirectorySeparatorChar) = False Then
                sFullBase &= "\"
            End If
            Dim sFullTarget As String = Path.GetFullPath(sTarget)
            ' A target that is the base folder itself, written without a trailing separator,
            ' counts as inside.
            If sFullTarget.EndsWith("\") = False AndAlso String.Equals(sFullTarget & "\", sFullBase, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return sFullTarget.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that GetFullPath rejects counts as outside, so its entry is skipped.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将一组文件或文件夹压缩成一个ZIP文件
    ''' </summary>
    ''' <param name="filesOrDirectoriesPaths">文件或文件夹列表，绝对路径</param>
    ''' <param name="strMainZipTopDirectoryPath">顶级文件目录，用于在压缩包中生成文件目录结构</param>
    ''' <param name="strZipPath">压缩文件路径，绝对路径</param>
    ''' <param name="strPassword">压缩密码，如果为空则不设密码</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Zip2(ByVal filesOrDirectoriesPaths() As String, ByVal strMainZipTopDirectoryPath As String, ByVal strZipPath As String, ByVal strPassword As String, ByVal bOverWrite As Boolean) As Boolean
        ' Level is fixed at 4. Every gathered path but an empty folder's is read as a file.
        Try
            ' Paths are gathered exactly as in Zip.
            Dim allFilesPath As New Generic.List(Of String)
            If filesOrDirectoriesPaths.Length > 0 Then
                '找到一个目录中所有文件，但不包括文件夹 
                For i As Integer = 0 To filesOrDirectoriesPaths.Length - 1
                    If IO.File.Exists(filesOrDirectoriesPaths(i)) = True Then
                        allFilesPath.Add(filesOrDirectoriesPaths(i))
                    Else
                        If IO.Directory.Exists(filesOrDirectoriesPaths(i)) = True Then
                            GetDirectoryFiles(filesOrDirectoriesPaths(i), allFilesPath)
                        End If
                    End If
                Next
            End If

            If allFilesPath.Count > 0 Then

                Dim strFileStream As FileStream
                Dim strFile As String
                Dim strFileEntStream As IO.Stream

                ' 初始化一个zip/cab/gzip文件输出流
                Dim objZipOutPutStream As ZipOutputStream
                ' 初始化一个具有指定流及缓冲的objZipOutPutStream
                If File.Exists(strZipPath) = True Then
                    ' The old archive is emptied, so no tail of a longer one is left behind the new.
                    strFileEntStream = File.Create(strZipPath)
                    objZipOutPutStream = New ZipOutputStream(strFileEntStream)
                Else
                    strFileEntStream = File.Create(strZipPath)
                    objZipOutPutStream = New ZipOutputStream(strFileEntStream)
                End If

                ' 设置压缩等级
                objZipOutPutStream.SetLevel(4)

                objZipOutPutStream.UseZip64 = UseZip64.Off

                ' 设置压缩包密码
                If strPassword <> "" Then
                    objZipOutPutStream.Password = strPassword
                End If

                For iFileCount As Integer = 0 To allFilesPath.Count - 1

                    strFile = allFilesPath(iFileCount).ToString

                    Try
                        ' A path ending in a backslash (an empty folder) becomes a directory entry with no data.
                        If strFile.EndsWith("\") Then
                            ' The entry name is the path minus its first three characters, for
                            ' example "C:\Pack\Empty\" becomes "Pack\Empty\".
                            objZipOutPutStream.PutNextEntry(New ZipEntry(strFile.Substring(3)))
                            Continue For
                        End If
                        ' 初始化一个fs
                        strFileStream = File.OpenRead(strFile)
                        ' 初始化一个缓冲区
                        Dim strFileBuffer(strFileStream.Length - 1) As Byte
                        ' 读取文件到缓冲区
                        strFileStream.Read(strFileBuffer, 0, strFileBuffer.Length)

                        ' Names drop only the first three characters, normally a drive prefix:
                        ' "D:\Data\bin\a.dll" is stored as "Data\bin\a.dll".
                        Dim strTempFileInZip As String = strFile.Substring(3)

                        If strTempFileInZip.StartsWith("\") Then
                            strTempFileInZip = strTempFileInZip.Substring(1)
                        End If

                        ' 初始化一个zip实体，并初始化文件路径，
                        ' 由于读取文件按相对路径，所以只取文件名
                        Dim objZipEntry As New ZipEntry(strTempFileInZip)

                        ' 设置文件的详细信息
                        objZipEntry.DateTime = DateTime.Now

                        ' 设置文件的日期等详细信息
                        ' 将zip实体添加到objZipOutPutStream
                        objZipOutPutStream.PutNextEntry(objZipEntry)
                        ' 写入objZipOutPutStream
                        objZipOutPutStream.Write(strFileBuffer, 0, strFileBuffer.Length)

                        strFileStream.Close()
                        strFileStream.Dispose()
                    Catch ex As Exception
                        ' As in Zip, the first failing entry stops the archive and returns False.
                        Return False
                    End Try

                Next

                ' 结束objZipOutPutStream
                objZipOutPutStream.Finish()
                objZipOutPutStream.Close()
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
