Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' 数据库扩展: 数据库类型、配置(ConfigData 的 tSys 表: fCate=节, fKey=键, fValue=值, fComment=注释)、
''' INI 文件、连接字符串、各数据库的 SQL 方言及通过 P8Client 的查询。
''' </summary>
Public Module DBExpand

    '数据库类型(调用处的数字: 0 Access, 1 SQL Server, 2 Sybase, 3 Oracle, 4 dBase III, 5 AnyWhere,
    '6 InterBase, 9 DB2, 13 FoxPro, 9999 ODBC 数据源)
    Public Enum eDataBaseType
        eDB_Access = 0
        eDB_SQLServer = 1
        eDB_Sybase = 2
        eDB_Oracle = 3
        eDB_DBaseIII = 4
        eDB_AnyWhere = 5
        eDB_InterBase = 6
        eDB_TextCVS = 7
        eDB_DM = 8
        eDB_DB2 = 9
        eDB_ODBC_Drv = 10          '未知(ODBC 驱动)
        eDB_Excel = 11
        eDB_Paradox = 12
        eDB_FoxProv = 13
        eDB_MySQL = 14
        eDB_SQLLite = 15
        eDB_Informix = 16
        eDB_FireBird = 17
        eDB_ODBC_Dns = 9999       'ODBC 数据源
    End Enum

    'Oracle 连接方式: None 为配置中的方式, ODP 为 ODP.NET(客户端 NLS_LANG 为 WE8DEC 时改用)
    Public Enum eOracleLinkType
        None = 0
        ODP = 1
    End Enum

    Private mOracleLinkType As eOracleLinkType = eOracleLinkType.None

    Private Const sLinkSection As String = "数据链接"
    Private Const sImageSection As String = "Image"

#Region "配置 tSys"
    Private Function xGetSysRows(ByVal ConfigData As DataSet, ByVal sSection As String, ByVal sKey As String) As DataRow()
        If IsNothing(ConfigData) OrElse Not ConfigData.Tables.Contains("tSys") Then Return New DataRow() {}
        Return ConfigData.Tables("tSys").Select("fCate = '" & Replace(sSection, "'", "''") & "' and fKey = '" & Replace(sKey, "'", "''") & "'")
    End Function

    ''' <summary>tSys 中(节, 键)的值; 没有该行、没有 tSys 或 ConfigData 为 Nothing 时返回 ""。</summary>
    Public Function xReadSystemProFile(ByVal ConfigData As DataSet, ByVal sSection As String, ByVal sKey As String) As String
        Dim rows() As DataRow = xGetSysRows(ConfigData, sSection, sKey)
        If rows.Length = 0 Then Return ""
        Return rows(0)("fValue") & ""
    End Function

    ''' <summary>同 xReadSystemProFile, 另以 sComment 返回 fComment(如 数据链接 的驱动 "ADO"/"ADO.NET")。</summary>
    Public Sub xReadSystemProFileWithComment(ByVal ConfigData As DataSet, ByVal sSection As String, ByVal sKey As String, ByRef sValue As String, ByRef sComment As String)
        Dim rows() As DataRow = xGetSysRows(ConfigData, sSection, sKey)
        sValue = "" : sComment = ""
        If rows.Length = 0 Then Exit Sub
        sValue = rows(0)("fValue") & ""
        If rows(0).Table.Columns.Contains("fComment") Then sComment = rows(0)("fComment") & ""
    End Sub

    ''' <summary>
    ''' 窗体配置 {名称:值},{名称:值}... (xSetSystemProFile(ConfigData, "FormFormat", fID, ...) 写入)
    ''' 中名称为 sKey 的值(名称不区分大小写); 没有返回 ""。
    ''' </summary>
    Public Function xReadFormProFile(ByVal ConfigData As DataSet, ByVal sSection As String, ByVal sFormID As String, ByVal sKey As String) As String
        Dim sValue As String = xReadSystemProFile(ConfigData, sSection, sFormID)
        For Each sItem As String In Split(sValue, "},")
            sItem = Trim(sItem).TrimStart("{"c).TrimEnd("}"c)
            Dim iPos As Integer = InStr(sItem, ":")
            If iPos > 0 AndAlso LCase(Left(sItem, iPos - 1)) = LCase(sKey) Then Return Mid(sItem, iPos + 1)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' 写 tSys 中(节, 键)的值(及注释): 没有则新增, 有则改所有匹配行; 接受更改并保存到配置文件。
    ''' 保存完成才返回 True。
    ''' </summary>
    Public Function xSetSystemProFile(ByVal ConfigData As DataSet, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal sComment As String = Nothing) As Boolean
        Try
            If Not ConfigData.Tables.Contains("tSys") Then
                Dim t As DataTable = ConfigData.Tables.Add("tSys")
                For Each sCol As String In New String() {"fCate", "fKey", "fValue", "fComment"}
                    t.Columns.Add(sCol)
                Next
            End If
            Dim rows() As DataRow = xGetSysRows(ConfigData, sSection, sKey)
            If rows.Length = 0 Then
                ConfigData.Tables("tSys").Rows.Add(sSection, sKey, sValue, IIf(IsNothing(sComment), "", sComment))
            Else
                For Each row As DataRow In rows
                    row("fValue") = sValue
                    If Not IsNothing(sComment) Then row("fComment") = sComment
                Next
            End If
            ConfigData.AcceptChanges()
            Return clsEncrypt.EncrptData(ConfigData, clsFile.ConfigPath())
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "图片"
    ''' <summary>
    ''' 图片名称对应的图片: tSys 节 "Image" 中该名称的 Base64 数据, 没有时为程序目录下的同名文件。
    ''' 都没有返回 Nothing。
    ''' </summary>
    Public Function xGetImage(ByVal ConfigData As DataSet, ByVal sName As String) As Image
        Dim bytData() As Byte = xGetImageData(ConfigData, sName)
        If IsNothing(bytData) Then Return Nothing
        Try
            Return Image.FromStream(New MemoryStream(bytData))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function xGetIcon(ByVal ConfigData As DataSet, ByVal sName As String) As Icon
        Dim bytData() As Byte = xGetImageData(ConfigData, sName)
        If IsNothing(bytData) Then Return Nothing
        Try
            Return New Icon(New MemoryStream(bytData))
        Catch ex As Exception
            Dim img As Image = xGetImage(ConfigData, sName)
            If IsNothing(img) Then Return Nothing
            Return Icon.FromHandle(New Bitmap(img).GetHicon())
        End Try
    End Function

    ''' <summary>把图片以 fmt 格式存为 sFile; 没有该图片或保存出错返回 False。</summary>
    Public Function xSaveImage(ByVal ConfigData As DataSet, ByVal sName As String, ByVal sFile As String, ByVal fmt As System.Drawing.Imaging.ImageFormat) As Boolean
        Try
            Dim img As Image = xGetImage(ConfigData, sName)
            If IsNothing(img) Then Return False
            img.Save(sFile, fmt)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function xGetImageData(ByVal ConfigData As DataSet, ByVal sName As String) As Byte()
        If Trim(sName & "") = "" Then Return Nothing
        Dim sData As String = xReadSystemProFile(ConfigData, sImageSection, sName)
        Try
            If sData <> "" Then Return Convert.FromBase64String(sData)
            Dim sFile As String = IIf(Path.IsPathRooted(sName), sName, clsFile.AppPath() & sName)
            If File.Exists(sFile) Then Return File.ReadAllBytes(sFile)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "INI 文件"
    '读 INI 文件(系统 ANSI 编码)的全部节: 节名 -> (键, 值) 列表, 节名与键不区分大小写
    Private Function xLoadIni(ByVal sIniFile As String) As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
        Dim lstSection As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
        If Not File.Exists(sIniFile) Then Return lstSection
        Dim lstCur As List(Of KeyValuePair(Of String, String)) = Nothing
        For Each sLine As String In File.ReadAllLines(sIniFile, Encoding.Default)
            Dim s As String = Trim(sLine)
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                lstCur = New List(Of KeyValuePair(Of String, String))
                lstSection.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(Trim(s.Substring(1, s.Length - 2)), lstCur))
            ElseIf Not IsNothing(lstCur) AndAlso s <> "" AndAlso Not s.StartsWith(";") Then
                Dim iPos As Integer = InStr(s, "=")
                If iPos > 0 Then
                    lstCur.Add(New KeyValuePair(Of String, String)(Trim(Left(s, iPos - 1)), Trim(Mid(s, iPos + 1))))
                Else
                    lstCur.Add(New KeyValuePair(Of String, String)(s, ""))
                End If
            End If
        Next
        Return lstSection
    End Function

    Private Function xFindIniSection(ByVal sIniFile As String, ByVal sSection As String) As List(Of KeyValuePair(Of String, String))
        For Each kv In xLoadIni(sIniFile)
            If String.Compare(kv.Key, sSection, True) = 0 Then Return kv.Value
        Next
        Return Nothing
    End Function

    ''' <summary>INI 文件中(节, 键)的值; 没有返回 ""。</summary>
    Public Function xReadProFile(ByVal sIniFile As String, ByVal sSection As String, ByVal sKey As String) As String
        Dim lst As List(Of KeyValuePair(Of String, String)) = xFindIniSection(sIniFile, sSection)
        If IsNothing(lst) Then Return ""
        For Each kv In lst
            If String.Compare(kv.Key, sKey, True) = 0 Then Return kv.Value
        Next
        Return ""
    End Function

    ''' <summary>写 INI 文件中(节, 键)的值, 其他内容保持不变; 没有节或键则添加。</summary>
    Public Sub xWriteProFile(ByVal sIniFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim lstLine As New List(Of String)
        If File.Exists(sIniFile) Then lstLine.AddRange(File.ReadAllLines(sIniFile, Encoding.Default))
        Dim iSection As Integer = -1, iEnd As Integer = lstLine.Count
        For i As Integer = 0 To lstLine.Count - 1
            Dim s As String = Trim(lstLine(i))
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                If iSection >= 0 Then iEnd = i : Exit For
                If String.Compare(Trim(s.Substring(1, s.Length - 2)), sSection, True) = 0 Then iSection = i
            ElseIf iSection >= 0 AndAlso InStr(s, "=") > 0 AndAlso String.Compare(Trim(Left(s, InStr(s, "=") - 1)), sKey, True) = 0 Then
                lstLine(i) = sKey & "=" & sValue
                File.WriteAllLines(sIniFile, lstLine.ToArray(), Encoding.Default)
                Exit Sub
            End If
        Next
        If iSection < 0 Then
            lstLine.Add("[" & sSection & "]")
            iEnd = lstLine.Count
        End If
        '新键放在该节最后一个非空行之后
        Do While iEnd > iSection + 1 AndAlso Trim(lstLine(iEnd - 1)) = ""
            iEnd -= 1
        Loop
        lstLine.Insert(iEnd, sKey & "=" & sValue)
        File.WriteAllLines(sIniFile, lstLine.ToArray(), Encoding.Default)
    End Sub

    ''' <summary>
    ''' 节中的各项, 以 "键=值" 形式放入 vKeys(字符串数组), 返回项数。sFilter 非空时只取键以 sFilter
    ''' 开头的项, 返回的键去掉该前缀(如 字段01=科目代码,0 返回 01=科目代码,0)。
    ''' </summary>
    Public Function xReadProFileSection(ByVal sIniFile As String, ByVal sSection As String, ByRef vKeys As Object, ByVal sFilter As String) As Integer
        Dim lstItem As New List(Of String)
        Dim lst As List(Of KeyValuePair(Of String, String)) = xFindIniSection(sIniFile, sSection)
        If Not IsNothing(lst) Then
            For Each kv In lst
                If sFilter = "" Then
                    lstItem.Add(kv.Key & "=" & kv.Value)
                ElseIf kv.Key.StartsWith(sFilter, StringComparison.OrdinalIgnoreCase) Then
                    lstItem.Add(kv.Key.Substring(sFilter.Length) & "=" & kv.Value)
                End If
            Next
        End If
        vKeys = lstItem.ToArray()
        Return lstItem.Count
    End Function

    ''' <summary>INI 文件中的全部节名放入 vNames(字符串数组), 返回个数。</summary>
    Public Function xReadProFileSectionNames(ByVal sIniFile As String, ByRef vNames As Object) As Integer
        Dim arr() As String = xLoadIni(sIniFile).Select(Function(kv) kv.Key).ToArray()
        vNames = arr
        Return arr.Length
    End Function
#End Region

#Region "连接字符串"
    ''' <summary>数据库类型的名称(数据链接 节中的键, 工具栏按钮名)。</summary>
    Public Function xGetDatabaseTypeName(ByVal iDBType As eDataBaseType) As String
        Select Case iDBType
            Case eDataBaseType.eDB_Access : Return "Access"
            Case eDataBaseType.eDB_SQLServer : Return "SQL Server"
            Case eDataBaseType.eDB_Sybase : Return "Sybase"
            Case eDataBaseType.eDB_Oracle : Return "Oracle"
            Case eDataBaseType.eDB_DBaseIII : Return "dBase III"
            Case eDataBaseType.eDB_AnyWhere : Return "AnyWhere"
            Case eDataBaseType.eDB_InterBase : Return "InterBase"
            Case eDataBaseType.eDB_ODBC_Drv : Return "ODBC驱动"
            Case eDataBaseType.eDB_DM : Return "达梦"
            Case eDataBaseType.eDB_DB2 : Return "DB2"
            Case eDataBaseType.eDB_TextCVS : Return "文本"
            Case eDataBaseType.eDB_Excel : Return "Excel"
            Case eDataBaseType.eDB_Paradox : Return "Paradox"
            Case eDataBaseType.eDB_FoxProv : Return "FoxPro"
            Case eDataBaseType.eDB_MySQL : Return "MySQL"
            Case eDataBaseType.eDB_SQLLite : Return "SQLite"
            Case eDataBaseType.eDB_Informix : Return "Informix"
            Case eDataBaseType.eDB_FireBird : Return "FireBird"
            Case eDataBaseType.eDB_ODBC_Dns : Return "ODBC"
        End Select
        Return "其它"
    End Function

    ''' <summary>
    ''' 各数据库类型的缺省连接模板, 按 P8Client 对该类型所用的提供程序书写。
    ''' 关键字: {SRV} 服务器, {DBQ} 数据库(或文件/文件夹), {UID}/{PWD} 用户/密码, {INSTANCE} 实例(Oracle 为 SID/服务名), {PORT} 端口。
    ''' </summary>
    Private Function xGetDefaultConnTemplate(ByVal iDBType As eDataBaseType) As String
        Select Case iDBType
            Case eDataBaseType.eDB_SQLServer
                Return "Provider=SQLOLEDB.1;Persist Security Info=True;Data Source={SRV};Initial Catalog={DBQ};User ID={UID};Password={PWD}"
            Case eDataBaseType.eDB_Oracle
                Return "Data Source=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST={SRV})(PORT={PORT}))(CONNECT_DATA=(SERVICE_NAME={INSTANCE})));User Id={UID};Password={PWD}"
            Case eDataBaseType.eDB_DM
                Return "Server={SRV};Port={PORT};User Id={UID};PWD={PWD}"
            Case eDataBaseType.eDB_Sybase
                Return "Data Source={SRV};Port={PORT};Database={DBQ};UID={UID};PWD={PWD}"
            Case eDataBaseType.eDB_DB2
                Return "Driver={IBM DB2 ODBC DRIVER};Hostname={SRV};Port={PORT};Protocol=TCPIP;Database={DBQ};Uid={UID};Pwd={PWD}"
            Case eDataBaseType.eDB_InterBase, eDataBaseType.eDB_FireBird
                Return "Provider=LCPI.IBProvider;Data Source={SRV}{DBQ};User ID={UID};Password={PWD}"
            Case eDataBaseType.eDB_AnyWhere
                Return "Driver={Adaptive Server Anywhere 9.0};ENG={SRV};DBF={DBQ};UID={UID};PWD={PWD}"
            Case eDataBaseType.eDB_DBaseIII
                Return "Driver={Microsoft dBase Driver (*.dbf)};DriverID=277;Dbq={DBQ}"
            Case eDataBaseType.eDB_ODBC_Drv
                Return "Provider=MSDASQL.1;Data Source={SRV};User ID={UID};Password={PWD}"
            Case eDataBaseType.eDB_Access
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={DBQ};User ID={UID};Password={PWD}"
            Case eDataBaseType.eDB_TextCVS
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={DBQ};Extended Properties='text;HDR=Yes;FMT=Delimited'"
            Case eDataBaseType.eDB_Excel
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={DBQ};Extended Properties='Excel 8.0;HDR=Yes;IMEX=1'"
            Case eDataBaseType.eDB_FoxProv
                Return "Provider=VFPOLEDB.1;Data Source={DBQ};Collating Sequence=MACHINE"
            Case eDataBaseType.eDB_MySQL
                Return "Provider=MySQLProv;Location={SRV};Data Source={DBQ};User ID={UID};Password={PWD}"
            Case eDataBaseType.eDB_Paradox
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={DBQ};Extended Properties=Paradox 5.x"
            Case eDataBaseType.eDB_SQLLite
                Return "Data Source={DBQ};Version=3"
            Case eDataBaseType.eDB_Informix
                Return "Driver={IBM INFORMIX ODBC DRIVER};Host={SRV};Server={INSTANCE};Service={PORT};Database={DBQ};Uid={UID};Pwd={PWD};Protocol=onsoctcp"
            Case Else
                Return "DSN={SRV};UID={UID};PWD={PWD}"
        End Select
    End Function

    ''' <summary>
    ''' 连接字符串: 取 数据链接 节中该类型的模板(没有时用缺省模板)填入关键字。
    ''' 模板不含 {INSTANCE}/{PORT} 时, 实例与端口按 SQL Server 的写法并入服务器(服务器\实例,端口)。
    ''' 缺省模板中没有值的可选部分(Access 工作组、文件库的服务器、数据源的数据库、端口)不写出;
    ''' sExtra1/sExtra2/sExtra 非空时以 ";" 接在后面, 其中的 Extended Properties 取代模板中的同名项。
    ''' </summary>
    Public Function xGetConntionString(ByVal ConfigData As DataSet, ByVal iDBType As eDataBaseType, Optional ByVal sDataBase As String = "", Optional ByVal sServer As String = "", Optional ByVal sInstance As String = "", Optional ByVal sPort As String = "", Optional ByVal sUID As String = "", Optional ByVal sPWD As String = "", Optional ByVal sExtra1 As String = "", Optional ByVal sExtra2 As String = "", Optional ByVal sExtra As String = "") As String
        Dim sTemplate As String = "", sComment As String = ""
        xReadSystemProFileWithComment(ConfigData, sLinkSection, xGetDatabaseTypeName(iDBType), sTemplate, sComment)
        Dim bDefault As Boolean = (Trim(sTemplate) = "")
        If bDefault Then sTemplate = xGetDefaultConnTemplate(iDBType)
        sDataBase = sDataBase & "" : sServer = sServer & "" : sInstance = sInstance & "" : sPort = sPort & ""

        If bDefault Then
            '文件库的服务器参数与数据库相同(同一文件传了两次)时不作服务器
            If sServer = sDataBase AndAlso File.Exists(sDataBase) Then sServer = ""
            Select Case iDBType
                Case eDataBaseType.eDB_Oracle
                    '只有服务名(TNS 名)时直接作为数据源
                    If sInstance = "" Then sTemplate = "Data Source={SRV};User Id={UID};Password={PWD}"
                    If sPort = "" And sInstance <> "" Then sPort = "1521"
                Case eDataBaseType.eDB_Access
                    If sServer <> "" Then sTemplate &= ";Jet OLEDB:System Database={SRV}"
                    If sUID = "" Then sUID = "Admin"
                Case eDataBaseType.eDB_InterBase, eDataBaseType.eDB_FireBird
                    If sServer <> "" Then sServer &= ":"
                Case eDataBaseType.eDB_AnyWhere
                    '引擎名为数据库文件名(不含扩展名), 与 p8Form 启动引擎时所用的名称相同
                    If sDataBase <> "" Then sServer = clsComm.xGetFileNameWOExt(sDataBase)
                Case eDataBaseType.eDB_ODBC_Dns, eDataBaseType.eDB_ODBC_Drv
                    If sDataBase <> "" Then sTemplate &= ";Database={DBQ}"
                Case eDataBaseType.eDB_SQLServer
                    If sUID = "" Then sTemplate = Replace(sTemplate, "User ID={UID};Password={PWD}", "Integrated Security=SSPI")
            End Select
            If sPort = "" Then sTemplate = Replace(Replace(sTemplate, ";Port={PORT}", ""), ";Service={PORT}", "")
        End If
        If InStr(sTemplate, "{INSTANCE}", CompareMethod.Text) = 0 AndAlso sInstance <> "" Then sServer &= "\" & sInstance
        If InStr(sTemplate, "{PORT}", CompareMethod.Text) = 0 AndAlso sPort <> "" Then sServer &= "," & sPort

        Dim sConn As String = sTemplate
        sConn = Replace(sConn, "{SRV}", sServer, , , CompareMethod.Text)
        sConn = Replace(sConn, "{DBQ}", sDataBase, , , CompareMethod.Text)
        sConn = Replace(sConn, "{UID}", sUID & "", , , CompareMethod.Text)
        sConn = Replace(sConn, "{PWD}", sPWD & "", , , CompareMethod.Text)
        sConn = Replace(sConn, "{INSTANCE}", sInstance, , , CompareMethod.Text)
        sConn = Replace(sConn, "{PORT}", sPort, , , CompareMethod.Text)

        For Each sMore As String In New String() {sExtra1 & "", sExtra2 & "", sExtra & ""}
            If Trim(sMore) = "" Then Continue For
            If InStr(sMore, "Extended Properties", CompareMethod.Text) > 0 AndAlso InStr(sConn, ";Extended Properties", CompareMethod.Text) > 0 Then
                sConn = Left(sConn, InStr(sConn, ";Extended Properties", CompareMethod.Text) - 1)
            End If
            sConn = sConn.TrimEnd(";"c) & ";" & Trim(sMore).TrimStart(";"c)
        Next
        Return sConn
    End Function

    ''' <summary>
    ''' OLE DB 连接字符串转为 ODBC 连接字符串: 去掉 Provider 等 OLE DB 项,
    ''' Data Source/Initial Catalog/User ID/Password 改为 Server/Database/UID/PWD。
    ''' </summary>
    Public Function xCnnStrToOdbc(ByVal sConn As String) As String
        Dim lst As New List(Of String)
        For Each sPart As String In Split(sConn, ";")
            Dim iPos As Integer = InStr(sPart, "=")
            If iPos = 0 Then Continue For
            Dim sKey As String = LCase(Trim(Left(sPart, iPos - 1))), sValue As String = Mid(sPart, iPos + 1)
            Select Case sKey
                Case "provider", "persist security info", "ole db services", "extended properties"
                Case "data source" : lst.Add("Server=" & sValue)
                Case "initial catalog" : lst.Add("Database=" & sValue)
                Case "user id" : lst.Add("UID=" & sValue)
                Case "password" : lst.Add("PWD=" & sValue)
                Case Else : lst.Add(Trim(sPart))
            End Select
        Next
        Return Join(lst.ToArray(), ";")
    End Function

    ''' <summary>
    ''' 设置 Oracle 连接方式(客户端字符集为 WE8DEC 时 ODP, 关闭时恢复 None)。调用处只在 数据链接 没有模板时设置,
    ''' 这时 P8Client 本已经由 ODP.NET(Oracle.DataAccess.Client)连接, 缺省模板也是 ODP.NET 的写法, 所以这里只记下该方式。
    ''' </summary>
    Public Sub xSetOracleLinkType(ByVal iType As eOracleLinkType)
        mOracleLinkType = iType
    End Sub

    ''' <summary>ORACLE_HOME: 环境变量, 没有时取注册表 HKLM\SOFTWARE\ORACLE 下第一个 ORACLE_HOME。</summary>
    Public Function xGetOraclePath() As String
        Dim sPath As String = Environment.GetEnvironmentVariable("ORACLE_HOME") & ""
        If sPath <> "" Then Return sPath
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ORACLE")
                If IsNothing(key) Then Return ""
                If key.GetValue("ORACLE_HOME") & "" <> "" Then Return key.GetValue("ORACLE_HOME")
                For Each sSub As String In key.GetSubKeyNames()
                    Using subKey As RegistryKey = key.OpenSubKey(sSub)
                        If subKey.GetValue("ORACLE_HOME") & "" <> "" Then Return subKey.GetValue("ORACLE_HOME")
                    End Using
                Next
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function
#End Region

#Region "SQL 方言"
    Private Function xIsJet(ByVal iDBType As eDataBaseType) As Boolean
        Select Case iDBType
            Case eDataBaseType.eDB_Access, eDataBaseType.eDB_Excel, eDataBaseType.eDB_TextCVS, eDataBaseType.eDB_Paradox, eDataBaseType.eDB_DBaseIII, eDataBaseType.eDB_ODBC_Drv, eDataBaseType.eDB_FoxProv
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' 条件表达式的 SQL: (条件, 值, 条件, 值, ..., 否则值); 也可只给一个数组。
    ''' Jet/FoxPro 为嵌套 IIF, 其他为 CASE WHEN。
    ''' </summary>
    Public Function xSQL_Case(ByVal iDBType As eDataBaseType, ByVal ParamArray vArgs() As Object) As String
        If vArgs.Length = 1 AndAlso IsArray(vArgs(0)) Then vArgs = CType(vArgs(0), IEnumerable).Cast(Of Object)().ToArray()
        Dim iPairs As Integer = vArgs.Length \ 2
        Dim bElse As Boolean = (vArgs.Length Mod 2 = 1)
        Dim sSQL As String
        If xIsJet(iDBType) Then
            sSQL = IIf(bElse, CStr(vArgs(vArgs.Length - 1)), "NULL")
            For i As Integer = iPairs - 1 To 0 Step -1
                sSQL = "IIF(" & vArgs(2 * i) & "," & vArgs(2 * i + 1) & "," & sSQL & ")"
            Next
            Return sSQL
        End If
        sSQL = "CASE"
        For i As Integer = 0 To iPairs - 1
            sSQL &= " WHEN " & vArgs(2 * i) & " THEN " & vArgs(2 * i + 1)
        Next
        If bElse Then sSQL &= " ELSE " & vArgs(vArgs.Length - 1)
        Return sSQL & " END"
    End Function

    ''' <summary>从第 iStart 个字符起取 iLength 个字符的 SQL(如 SUBSTRING(F,3,4))。</summary>
    Public Function xSQL_SubString(ByVal iDBType As eDataBaseType, ByVal sExpr As String, ByVal iStart As Object, ByVal iLength As Object) As String
        Select Case iDBType
            Case eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Sybase, eDataBaseType.eDB_MySQL
                Return "SUBSTRING(" & sExpr & "," & iStart & "," & iLength & ")"
            Case eDataBaseType.eDB_InterBase, eDataBaseType.eDB_FireBird
                Return "SUBSTRING(" & sExpr & " FROM " & iStart & " FOR " & iLength & ")"
            Case eDataBaseType.eDB_FoxProv
                Return "SUBSTR(" & sExpr & "," & iStart & "," & iLength & ")"
            Case Else
                If xIsJet(iDBType) Then Return "MID(" & sExpr & "," & iStart & "," & iLength & ")"
                Return "SUBSTR(" & sExpr & "," & iStart & "," & iLength & ")"
        End Select
    End Function

    ''' <summary>空值替换的 SQL(字段为空时取 sDefault)。</summary>
    Public Function xSQL_IsNull(ByVal iDBType As eDataBaseType, ByVal sField As String, ByVal sDefault As String) As String
        Select Case iDBType
            Case eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Sybase, eDataBaseType.eDB_AnyWhere
                Return "ISNULL(" & sField & "," & sDefault & ")"
            Case eDataBaseType.eDB_Oracle, eDataBaseType.eDB_DM, eDataBaseType.eDB_Informix, eDataBaseType.eDB_FoxProv
                Return "NVL(" & sField & "," & sDefault & ")"
            Case eDataBaseType.eDB_MySQL, eDataBaseType.eDB_SQLLite
                Return "IFNULL(" & sField & "," & sDefault & ")"
            Case Else
                If xIsJet(iDBType) Then Return "IIF(ISNULL(" & sField & ")," & sDefault & "," & sField & ")"
                Return "COALESCE(" & sField & "," & sDefault & ")"
        End Select
    End Function

    ''' <summary>字符长度的 SQL。</summary>
    Public Function xSQL_Len(ByVal iDBType As eDataBaseType, ByVal sExpr As String) As String
        Select Case iDBType
            Case eDataBaseType.eDB_SQLServer
                Return "LEN(" & sExpr & ")"
            Case eDataBaseType.eDB_Sybase, eDataBaseType.eDB_InterBase, eDataBaseType.eDB_FireBird
                Return "CHAR_LENGTH(" & sExpr & ")"
            Case Else
                If xIsJet(iDBType) Then Return "LEN(" & sExpr & ")"
                Return "LENGTH(" & sExpr & ")"
        End Select
    End Function
#End Region

#Region "通过 P8Client 查询"
    '用 vClient 当前的连接执行 sSQL(为空则执行其当前 CommandText)
    Private Function xQuery(ByVal vClient As P8Client, ByVal sSQL As String) As DataTable
        If sSQL <> "" Then vClient.CommandText = sSQL
        Return vClient.GetDataTable()
    End Function

    ''' <summary>
    ''' 服务器上含有表 tableName 的数据库(用 vClient 当前的连接, 通常连到 master)。
    ''' 返回的 ArrayList 只有一个 DataTable, 列 DBname、Name、DataBase 都是数据库名; 没有时为空表。
    ''' tableName 为空时列出全部数据库。iMode 保留给调用者区分调用, 结果相同。
    ''' </summary>
    Public Function xSQL_FindDB(ByVal iDBType As eDataBaseType, ByVal vClient As P8Client, Optional ByVal tableName As String = "", Optional ByVal iMode As Integer = 0) As ArrayList
        Dim dtResult As New DataTable("DBList")
        dtResult.Columns.Add("DBname") : dtResult.Columns.Add("Name") : dtResult.Columns.Add("DataBase")
        Dim rtn As New ArrayList
        rtn.Add(dtResult)
        Dim lstDB As New List(Of String)
        Dim sConn As String = vClient.ConnectionString
        Try
            Select Case iDBType
                Case eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Sybase
                    For Each row As DataRow In xQuery(vClient, "select name from master..sysdatabases order by name").Rows
                        lstDB.Add(row(0) & "")
                    Next
                Case eDataBaseType.eDB_Oracle, eDataBaseType.eDB_DM
                    '用户即库: 有该表的属主
                    For Each row As DataRow In xQuery(vClient, "select owner, table_name from all_tables order by owner").Rows
                        If (tableName = "" OrElse String.Compare(row(1) & "", tableName, True) = 0) AndAlso Not lstDB.Contains(row(0) & "") Then lstDB.Add(row(0) & "")
                    Next
                    tableName = ""
                Case eDataBaseType.eDB_MySQL
                    For Each row As DataRow In xQuery(vClient, "show databases").Rows
                        lstDB.Add(row(0) & "")
                    Next
                Case Else
                    '文件库: 当前库本身
                    lstDB.Add(xGetConnValue(sConn, "Initial Catalog", "Database", "Data Source", "DBQ", "DBF"))
            End Select
            For Each sDB As String In lstDB
                If tableName <> "" AndAlso (iDBType = eDataBaseType.eDB_SQLServer OrElse iDBType = eDataBaseType.eDB_Sybase) Then
                    Dim bFound As Boolean = False
                    For Each row As DataRow In xQuery(vClient, "select name from [" & sDB & "]..sysobjects where type = 'U'").Rows
                        If String.Compare(row(0) & "", tableName, True) = 0 Then bFound = True : Exit For
                    Next
                    If Not bFound Then Continue For
                ElseIf tableName <> "" AndAlso Not CheckTableExist(vClient, tableName) Then
                    Continue For
                End If
                dtResult.Rows.Add(sDB, sDB, sDB)
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        Finally
            If vClient.ConnectionString <> sConn Then vClient.ConnectionString = sConn
        End Try
        Return rtn
    End Function

    '连接字符串中第一个出现的键的值
    Private Function xGetConnValue(ByVal sConn As String, ByVal ParamArray sKeys() As String) As String
        For Each sKey As String In sKeys
            For Each sPart As String In Split(sConn, ";")
                Dim iPos As Integer = InStr(sPart, "=")
                If iPos > 0 AndAlso String.Compare(Trim(Left(sPart, iPos - 1)), sKey, True) = 0 Then Return Trim(Mid(sPart, iPos + 1))
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' 当前连接中的用户表, 列同连接的 GetSchema("Tables"): TABLE_CATALOG、TABLE_SCHEMA(属主)、TABLE_NAME、
    ''' TABLE_TYPE。只取表(不含视图、系统表); sOwner 非空时只取该属主的表。
    ''' </summary>
    Public Function xSQL_GetTables(ByVal vClient As P8Client, Optional ByVal sOwner As String = "") As DataTable
        Dim dtResult As New DataTable("Tables")
        For Each sCol As String In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
            dtResult.Columns.Add(sCol)
        Next
        Dim con As System.Data.Common.DbConnection = vClient.P8Connection
        Dim bOpened As Boolean = False
        Try
            If con.State <> ConnectionState.Open Then con.ConnectionString = vClient.ConnectionString : con.Open() : bOpened = True
            Dim dt As DataTable = con.GetSchema("Tables")
            For Each row As DataRow In dt.Rows
                Dim sCatalog As String = "", sSchema As String = "", sName As String = "", sType As String = ""
                For Each col As DataColumn In dt.Columns
                    Select Case UCase(col.ColumnName)
                        Case "TABLE_CATALOG", "TABLE_CAT" : sCatalog = row(col) & ""
                        Case "TABLE_SCHEMA", "TABLE_SCHEM", "OWNER" : sSchema = row(col) & ""
                        Case "TABLE_NAME" : sName = row(col) & ""
                        Case "TABLE_TYPE", "TYPE" : sType = UCase(row(col) & "")
                    End Select
                Next
                If sType <> "" AndAlso sType <> "TABLE" AndAlso sType <> "BASE TABLE" AndAlso sType <> "USER" Then Continue For
                If sOwner <> "" AndAlso String.Compare(sSchema, sOwner, True) <> 0 Then Continue For
                dtResult.Rows.Add(sCatalog, sSchema, sName, sType)
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        Finally
            If bOpened Then con.Close()
        End Try
        Return dtResult
    End Function

    ''' <summary>表是否存在(在 xSQL_GetTables 的结果中, 名称不区分大小写; 可带 属主.表)。</summary>
    Public Function CheckTableExist(ByVal vClient As P8Client, ByVal sTable As String, Optional ByVal sOwner As String = "") As Boolean
        If InStr(sTable, ".") > 0 AndAlso sOwner = "" Then
            sOwner = Left(sTable, InStrRev(sTable, ".") - 1) : sTable = Mid(sTable, InStrRev(sTable, ".") + 1)
        End If
        For Each row As DataRow In xSQL_GetTables(vClient, sOwner).Rows
            If String.Compare(row("TABLE_NAME") & "", sTable, True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>查询结果以二维数组返回, 第一维为列、第二维为行(v(列, 行)); 没有行时返回 Nothing。</summary>
    Public Function xSQL_GetRows(ByVal vClient As P8Client, Optional ByVal sSQL As String = "") As Object
        Dim dt As DataTable = xQuery(vClient, sSQL)
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim v(dt.Columns.Count - 1, dt.Rows.Count - 1) As Object
        For iRow As Integer = 0 To dt.Rows.Count - 1
            For iCol As Integer = 0 To dt.Columns.Count - 1
                v(iCol, iRow) = dt.Rows(iRow)(iCol)
            Next
        Next
        Return v
    End Function

    ''' <summary>查询结果第一行第一列的值; 没有行时返回 Nothing。</summary>
    Public Function xSQL_GetValue(ByVal vClient As P8Client, Optional ByVal sSQL As String = "") As Object
        If sSQL <> "" Then vClient.CommandText = sSQL
        Return vClient.GetValue()
    End Function
#End Region

#Region "服务器列表"
    ''' <summary>网络上的 SQL Server 实例(列 ServerName、InstanceName; 默认实例的 InstanceName 为 DBNull)。</summary>
    Public Function xGetSQLInstance() As DataTable
        Try
            Return System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
        Catch ex As Exception
            Dim dt As New DataTable
            dt.Columns.Add("ServerName") : dt.Columns.Add("InstanceName")
            Return dt
        End Try
    End Function

    ''' <summary>SQL Server 实例列表(ServerInfo)。</summary>
    Public Function xGetSQLServer() As ArrayList
        Dim rtn As New ArrayList
        For Each row As DataRow In xGetSQLInstance().Rows
            Dim info As New ServerInfo
            info.ServerName = row("ServerName") & ""
            info.Host = info.ServerName
            info.Instance = row("InstanceName") & ""
            rtn.Add(info)
        Next
        Return rtn
    End Function

    ''' <summary>Sybase 服务器(sql.ini 中的各节: 服务器名、主机、端口)。</summary>
    Public Function xGetSybaseServer() As ArrayList
        Dim rtn As New ArrayList
        Dim sIni As String = Environment.GetEnvironmentVariable("SYBASE") & "\ini\sql.ini"
        Dim vNames As Object = Nothing
        For i As Integer = 0 To xReadProFileSectionNames(sIni, vNames) - 1
            Dim info As New ServerInfo
            info.ServerName = vNames(i)
            '例: query=NLWNSCK,myhost,5000
            Dim arr() As String = Split(xReadProFile(sIni, vNames(i), "query"), ",")
            If arr.Length > 1 Then info.Host = arr(1)
            If arr.Length > 2 Then info.Port = Val(arr(2))
            rtn.Add(info)
        Next
        Return rtn
    End Function

    ''' <summary>Oracle 服务名(ORACLE_HOME\network\admin\tnsnames.ora 中的各项)。</summary>
    Public Function xGetOracleServer() As ArrayList
        Dim rtn As New ArrayList
        Dim sFile As String = xGetOraclePath() & "\network\admin\tnsnames.ora"
        If Not File.Exists(sFile) Then Return rtn
        Dim sText As String = File.ReadAllText(sFile, Encoding.Default)
        Dim iDepth As Integer = 0, info As ServerInfo = Nothing
        For Each sLine As String In Split(sText, vbLf)
            Dim s As String = Trim(Replace(sLine, vbCr, ""))
            If s.StartsWith("#") OrElse s = "" Then Continue For
            If iDepth = 0 AndAlso InStr(s, "=") > 0 Then
                info = New ServerInfo
                info.ServerName = Trim(Left(s, InStr(s, "=") - 1))
                rtn.Add(info)
            End If
            If Not IsNothing(info) Then
                Dim sUpper As String = UCase(Replace(s, " ", ""))
                If InStr(sUpper, "(HOST=") > 0 Then info.Host = Split(Mid(sUpper, InStr(sUpper, "(HOST=") + 6), ")")(0)
                If InStr(sUpper, "(PORT=") > 0 Then info.Port = Val(Split(Mid(sUpper, InStr(sUpper, "(PORT=") + 6), ")")(0))
                If InStr(sUpper, "(SERVICE_NAME=") > 0 Then info.Instance = Split(Mid(sUpper, InStr(sUpper, "(SERVICE_NAME=") + 14), ")")(0)
                If InStr(sUpper, "(SID=") > 0 Then info.Instance = Split(Mid(sUpper, InStr(sUpper, "(SID=") + 5), ")")(0)
            End If
            iDepth += s.Count(Function(c) c = "("c) - s.Count(Function(c) c = ")"c)
        Next
        Return rtn
    End Function
#End Region

End Module
