' Stand-in for the database servers and file databases that can't be had here: says which SQLite
' file a provider's connection string names.
'  - a file data source (.mdb, .db, .gdb, .xls ...: Data Source / DBQ / DBF / DatabaseFile /
'    Database naming a file) is itself the SQLite file;
'  - a folder data source (DBF, Paradox, text) holds one: the first SQLite file in it by name;
'  - a server and database map to <StandInDataFolder>\<server>\<database>.db, a server alone (an
'    Oracle TNS name) to <StandInDataFolder>\<server>.db. StandInDataFolder is an appSettings key
'    (relative to the program's folder).
Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions

Public Module StandInSource

    Private ReadOnly arrFileKeys() As String = {"DBQ", "DBF", "DatabaseFile", "Data Source", "Database"}

    Private Function xValue(ByVal b As DbConnectionStringBuilder, ByVal ParamArray arrKeys() As String) As String
        For Each sKey As String In arrKeys
            If b.ContainsKey(sKey) AndAlso Trim(CStr(b(sKey))) <> "" Then Return Trim(CStr(b(sKey)))
        Next
        Return ""
    End Function

    Private Function xBuilder(ByVal sConn As String) As DbConnectionStringBuilder
        Dim b As New DbConnectionStringBuilder()
        b.ConnectionString = sConn
        Return b
    End Function

    ' 文件/文件夹: 已存在, 或写成绝对路径
    Private Function xIsPath(ByVal s As String) As Boolean
        Return File.Exists(s) OrElse Directory.Exists(s) OrElse s.StartsWith("/") OrElse s.StartsWith("\\") OrElse Regex.IsMatch(s, "^[A-Za-z]:[\\/]")
    End Function

    ''' <summary>True when the connection string names a server (not a file or folder).</summary>
    Public Function xIsServerForm(ByVal sConn As String) As Boolean
        Dim b As DbConnectionStringBuilder = xBuilder(sConn)
        For Each sKey As String In arrFileKeys
            If xIsPath(xValue(b, sKey)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' 连接串 -> SQLite 文件的完整路径; sUser 返回登录用户 (User ID / UID)。
    ''' </summary>
    Public Function xGetSqliteFile(ByVal sConn As String, ByRef sUser As String) As String
        Dim b As DbConnectionStringBuilder = xBuilder(sConn)
        sUser = xValue(b, "User ID", "UID", "User")

        For Each sKey As String In arrFileKeys
            Dim sPath As String = xValue(b, sKey)
            If xIsPath(sPath) Then
                If Directory.Exists(sPath) Then Return xFolderFile(sPath)
                Return sPath
            End If
        Next

        Dim sServer As String = xValue(b, "Data Source", "Server", "Host", "DataSource")
        Dim sDataBase As String = xValue(b, "Initial Catalog", "Database", "DBN")
        ' Oracle: Data Source=(DESCRIPTION=...(HOST=h)...(SERVICE_NAME=s))
        If sServer.StartsWith("(") Then
            sDataBase = Regex.Match(sServer, "\((SERVICE_NAME|SID)\s*=\s*([^)\s]+)", RegexOptions.IgnoreCase).Groups(2).Value
            sServer = Regex.Match(sServer, "\(HOST\s*=\s*([^)\s]+)", RegexOptions.IgnoreCase).Groups(1).Value
        End If
        If sServer = "" And sDataBase = "" Then Throw New ArgumentException("连接串未指明数据源: " & sConn)

        Dim sFolder As String = xDataFolder()
        If sFolder = "" Then Throw New ConfigurationErrorsException("未设置 appSettings StandInDataFolder (服务器数据库所在的文件夹)")
        If sServer = "" Then Return Path.Combine(sFolder, xName(sDataBase) & ".db")
        If sDataBase = "" Then Return Path.Combine(sFolder, xName(sServer) & ".db")
        Return Path.Combine(sFolder, xName(sServer), xName(sDataBase) & ".db")
    End Function

    ''' <summary>appSettings StandInDataFolder 的完整路径 (相对于程序文件夹); 未设置时为空。</summary>
    Public Function xDataFolder() As String
        Dim sFolder As String = ConfigurationManager.AppSettings("StandInDataFolder")
        If sFolder = "" Then Return ""
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFolder))
    End Function

    ' 服务器名 (host\instance,port) 中不能做文件名的字符换成 _
    Private Function xName(ByVal s As String) As String
        For Each c As Char In Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, ","c})
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

    ' 文件夹数据源: 其中第一个 SQLite 文件 (按文件名)
    Private Function xFolderFile(ByVal sFolder As String) As String
        Dim arrFiles() As String = Directory.GetFiles(sFolder)
        Array.Sort(arrFiles, StringComparer.Ordinal)
        For Each sFile As String In arrFiles
            If xIsSqlite(sFile) Then Return sFile
        Next
        Throw New FileNotFoundException("文件夹中没有 SQLite 数据库文件: " & sFolder)
    End Function

    Private Function xIsSqlite(ByVal sFile As String) As Boolean
        Dim bHead(15) As Byte
        Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If fs.Read(bHead, 0, 16) < 16 Then Return False
        End Using
        Return Text.Encoding.ASCII.GetString(bHead) = "SQLite format 3" & vbNullChar
    End Function
End Module
