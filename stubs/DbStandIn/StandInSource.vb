' Stand-in for the database servers and file databases that can't be had here: says which SQLite
' file a provider's connection string names.
'  - a file data source (.mdb, .db, .gdb, .xls ...: Data Source / DBQ / DBF / DatabaseFile /
'    Database naming a file) is itself the SQLite file;
'  - a folder data source (DBF, Paradox, text) holds one: the first SQLite file in it by name;
'    a Jet text folder without one is an in-memory database (its text files: StandInConnection);
'  - a server and database map to <StandInDataFolder>\<server>\<database>.db, a server alone (an
'    Oracle TNS name, a SQL Anywhere ENG without a database) to <StandInDataFolder>\<server>.db
'    (SQL Server and ASE: its master). The
'    ODBC drivers' keys count too (DBF, DBQ, Hostname, Host, UID). StandInDataFolder is an
'    appSettings key (relative to the program's folder).
Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions

Public Module StandInSource

    Private ReadOnly arrFileKeys() As String = {"DBQ", "DBF", "DatabaseFile", "DefaultDir", "Data Source", "Database"}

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
    Public Function xGetSqliteFile(ByVal sConn As String, ByRef sUser As String, Optional ByVal sDefaultDb As String = "") As String
        Dim b As DbConnectionStringBuilder = xBuilder(sConn)
        sUser = xValue(b, "User ID", "UID", "User")

        For Each sKey As String In arrFileKeys
            Dim sPath As String = xValue(b, sKey)
            If xIsPath(sPath) Then
                If Directory.Exists(sPath) Then Return xFolderFile(sPath, xTextFolder(sConn) <> "")
                Return sPath
            End If
        Next

        Dim sServer As String = xValue(b, "Data Source", "Hostname", "Host", "Server", "DataSource")
        Dim sDataBase As String = xValue(b, "Initial Catalog", "Database", "DBN")
        ' SQL Anywhere: an engine (ENG) named without a database or file runs its one database, <StandInDataFolder>\<engine>.db
        If sServer = "" AndAlso sDataBase = "" Then sDataBase = xValue(b, "ENG")
        If sDataBase = "" Then sDataBase = sDefaultDb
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

    ' 文件夹数据源: 其中第一个 SQLite 文件 (按文件名); Jet 文本文件夹没有时为内存库 (表即其中的文本文件)
    Private Function xFolderFile(ByVal sFolder As String, ByVal bText As Boolean) As String
        Dim arrFiles() As String = Directory.GetFiles(sFolder)
        Array.Sort(arrFiles, StringComparer.Ordinal)
        For Each sFile As String In arrFiles
            If xIsSqlite(sFile) Then Return sFile
        Next
        If bText Then Return ":memory:"
        Throw New FileNotFoundException("文件夹中没有 SQLite 数据库文件: " & sFolder)
    End Function

    ''' <summary>Jet 文本驱动的连接 (Extended Properties='text;...') 所指的文件夹; 其他连接为空。</summary>
    Public Function xTextFolder(ByVal sConn As String) As String
        Dim b As DbConnectionStringBuilder = xBuilder(sConn)
        Dim sPath As String = xValue(b, "Data Source", "DBQ", "DefaultDir")
        If Not Regex.IsMatch(xValue(b, "Extended Properties"), "^\s*text\s*(;|$)", RegexOptions.IgnoreCase) OrElse Not Directory.Exists(sPath) Then Return ""
        Return sPath
    End Function

    ''' <summary>
    ''' Jet 文本驱动读一个文本文件: 首项为列名, 其后为数据行 (空字段为 Nothing, 即 NULL)。
    ''' 文件夹的 schema.ini 中以文件名为节者优先 (Format、ColNameHeader、CharacterSet、ColN=名 类型),
    ''' 否则按 Extended Properties (HDR; FMT=Delimited 为逗号); 无列名时为 F1..Fn, 与 Jet 相同。
    ''' 编码: CharacterSet=Unicode 为 UTF-16, 数字为代码页, 其他为 Encoding.Default (GBK); 有 BOM 时依 BOM。
    ''' </summary>
    Public Function xReadTextFile(ByVal sConn As String, ByVal sFile As String) As List(Of Object())
        Dim sExt As String = xValue(xBuilder(sConn), "Extended Properties")
        Dim bHeader As Boolean = Not Regex.IsMatch(sExt, "HDR\s*=\s*No", RegexOptions.IgnoreCase)
        Dim cDelim As Char = ","c
        Dim fmt As Match = Regex.Match(sExt, "FMT\s*=\s*Delimited\((.)\)", RegexOptions.IgnoreCase)
        If fmt.Success Then cDelim = fmt.Groups(1).Value(0)
        Dim enc As Text.Encoding = Text.Encoding.Default
        Dim dictCol As New SortedDictionary(Of Integer, String)
        Dim sIni As String = Path.Combine(Path.GetDirectoryName(sFile), "schema.ini")
        If File.Exists(sIni) Then
            Dim bMine As Boolean = False
            For Each sLine As String In File.ReadAllLines(sIni, Text.Encoding.Default)
                Dim m As Match = Regex.Match(sLine.Trim(), "^\[(.*)\]$|^([^=]+?)\s*=\s*(.*)$")
                If m.Groups(1).Success Then bMine = String.Compare(m.Groups(1).Value.Trim(), Path.GetFileName(sFile), True) = 0 : Continue For
                If Not bMine OrElse Not m.Groups(2).Success Then Continue For
                Dim sKey As String = m.Groups(2).Value.ToLower(), sVal As String = m.Groups(3).Value.Trim()
                If sKey = "format" Then
                    cDelim = If(sVal.ToLower() = "tabdelimited", ControlChars.Tab, If(sVal.ToLower().StartsWith("delimited(") AndAlso sVal.Length > 10, sVal(10), ","c))
                ElseIf sKey = "colnameheader" Then
                    bHeader = (sVal.ToLower() = "true")
                ElseIf sKey = "characterset" Then
                    enc = If(sVal.ToLower() = "unicode", Text.Encoding.Unicode, If(IsNumeric(sVal), Text.Encoding.GetEncoding(CInt(sVal)), Text.Encoding.Default))
                ElseIf Regex.IsMatch(sKey, "^col\d+$") Then
                    dictCol(CInt(sKey.Substring(3))) = Regex.Match(sVal, "^""[^""]*""|^\S+").Value.Trim(""""c)
                End If
            Next
        End If

        Dim lstRows As New List(Of Object())
        For Each sLine As String In File.ReadAllLines(sFile, enc)
            If sLine.Trim() = "" Then Continue For
            lstRows.Add(sLine.Split(cDelim).Select(Function(x) If(x.Length > 1 AndAlso x.StartsWith("""") AndAlso x.EndsWith(""""), x.Substring(1, x.Length - 2).Replace("""""", """"), x)).
                        Select(Function(x) If(x = "", Nothing, CObj(x))).ToArray())
        Next
        Dim arrHead() As Object = If(bHeader AndAlso lstRows.Count > 0, lstRows(0), New Object() {})
        If bHeader AndAlso lstRows.Count > 0 Then lstRows.RemoveAt(0)
        Dim iCols As Integer = Math.Max(arrHead.Length, If(dictCol.Count = 0, 0, dictCol.Keys.Max()))
        If lstRows.Count > 0 Then iCols = Math.Max(iCols, lstRows.Max(Function(r) r.Length))
        ' 列名: schema.ini 的 ColN, 否则首行; 空的或重复的为 Fn
        Dim arrName(iCols - 1) As Object
        For i As Integer = 0 To iCols - 1
            Dim sName As String = If(dictCol.ContainsKey(i + 1), dictCol(i + 1), If(i < arrHead.Length, CStr(arrHead(i)), ""))
            If sName = "" OrElse arrName.Take(i).Any(Function(x) String.Compare(CStr(x), sName, True) = 0) Then sName = "F" & (i + 1)
            arrName(i) = sName
        Next
        lstRows.Insert(0, arrName)
        Return lstRows
    End Function

    Private Function xIsSqlite(ByVal sFile As String) As Boolean
        Dim bHead(15) As Byte
        Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If fs.Read(bHead, 0, 16) < 16 Then Return False
        End Using
        Return Text.Encoding.ASCII.GetString(bHead) = "SQLite format 3" & vbNullChar
    End Function
End Module
