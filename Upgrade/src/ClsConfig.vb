''' <summary>
''' Stores string values in an XML file laid out as Config/section/key, where the section is
''' WindowName, or WindowName-ParaMeter when ParaMeter is set. XmlFileName and WindowName must be
''' set before ReadData or WriteData. Each call loads the whole file, and WriteData saves it again.
''' </summary>
Public Class ClsConfig

    '将配置文件存入XML文件 

    Private mvarXmlFileName As String
    '配置文件名

    Private mvarWindowName As String
    '窗口标题

    Private mvarParaMeter As String
    '参数

    Private sErr As String = ""
    '错误信息

    Private Sub CheckXmlFile()
        ' Creates the file with an empty Config root if it is missing. An empty name only shows a
        ' message box, and any error silently ends the check.
        On Error GoTo L0

        If mvarXmlFileName = "" Then MsgBox("使用Config时未对XmlfileName属性进行赋值,请赋值后再使用!", vbExclamation)
        If mvarWindowName = "" Then MsgBox("使用Config时未对WindowName属性进行赋值,请赋值后再使用!", vbExclamation)

        If System.IO.File.Exists(mvarXmlFileName) = False Then
            Dim xtw As New Xml.XmlTextWriter(mvarXmlFileName, Nothing)
            xtw.WriteStartDocument()
            xtw.Formatting = Xml.Formatting.Indented
            xtw.WriteStartElement("Config")
            xtw.WriteEndElement()

            xtw.WriteEndDocument()
            xtw.Close()
        End If

        Exit Sub
L0:

    End Sub

    Public Property XmlFileName() As String
        '设置属性值
        Get
            Return mvarXmlFileName

        End Get
        Set(ByVal Value As String)
            mvarXmlFileName = Value

        End Set

    End Property

    Public Property WindowName() As String
        '设置属性值
        Get
            Return mvarWindowName

        End Get
        Set(ByVal sWindowName As String)
            mvarWindowName = sWindowName

        End Set

    End Property

    Public Property ParaMeter() As String
        '设置属性值
        Get

            Return mvarParaMeter

        End Get
        Set(ByVal sParaMeter As String)
            mvarParaMeter = sParaMeter

        End Set

    End Property

    Public Function ReadData(ByVal StrKey As String) As String


        '从XML文件中将相关信息读出来 

        On Error GoTo L0

        Dim sResult As String
        sResult = ""

        Dim StrValue As String
        CheckXmlFile()

        Dim xmlFile As System.Xml.XmlDocument = New Xml.XmlDocument
        xmlFile.Load(mvarXmlFileName)
        Dim xePath As System.Xml.XmlElement

        Dim sTempStr As String

        ' For example, WindowName "FileVer" with ParaMeter "A" gives the section "FileVer-A".
        If Len(mvarParaMeter) > 0 Then
            sTempStr = mvarWindowName & "-" & mvarParaMeter
        Else
            sTempStr = mvarWindowName
        End If

        StrKey = Replace(StrKey, " ", "")
        ' Only the section is encoded as an XML name. The key merely loses its spaces, so a key
        ' that is not a valid XML name makes the query fail and jumps to L0.
        sTempStr = System.Xml.XmlConvert.EncodeLocalName(sTempStr)

        xePath = xmlFile.SelectSingleNode("Config/" & sTempStr & "/" & StrKey)


        If Not (xePath Is Nothing) Then
            ' The text of the first matching node is returned; a missing node gives "".
            Return xePath.InnerText
        Else
            Return sResult
        End If

        Exit Function

' Any error, including an unreadable file, gives "".
L0:

        Return sResult

    End Function

    Public Function WriteData(ByVal StrKey As String, ByVal StrValue As String) As String


        '写入XML文件 

        On Error GoTo L0
        Dim sResult As String
        sResult = ""
        Dim sTempStr As String
        CheckXmlFile()
        Dim xmlFile As System.Xml.XmlDocument = New Xml.XmlDocument
        xmlFile.Load(mvarXmlFileName)


        If Len(mvarParaMeter) > 0 Then
            sTempStr = mvarWindowName & "-" & mvarParaMeter
        Else
            sTempStr = mvarWindowName
        End If

        StrKey = Replace(StrKey, " ", "")
        sTempStr = System.Xml.XmlConvert.EncodeLocalName(sTempStr)

        Dim xePath As System.Xml.XmlElement

        'ConFig下的节点值

        xePath = xmlFile.SelectSingleNode("Config/" & sTempStr)
        ' The section is created on first write, then the key inside it.
        If xePath Is Nothing Then
            Dim xnLeaf As System.Xml.XmlNode
            Dim xn As System.Xml.XmlNode
            xn = xmlFile.SelectSingleNode("Config")
            xnLeaf = xmlFile.CreateNode(Xml.XmlNodeType.Element, sTempStr, "")
            xn.AppendChild(xnLeaf)
        End If

        xePath = xmlFile.SelectSingleNode("Config/" & sTempStr & "/" & StrKey)
        If xePath Is Nothing Then
            Dim xnLeaf As System.Xml.XmlNode
            Dim xn As System.Xml.XmlNode
            xn = xmlFile.SelectSingleNode("Config/" & sTempStr)
            xnLeaf = xmlFile.CreateNode(Xml.XmlNodeType.Element, StrKey, "")
            xnLeaf.InnerText = StrValue
            xn.AppendChild(xnLeaf)
        Else
            xePath.InnerText = StrValue
        End If

        ' The whole document is saved; a concurrent writer's changes are replaced.
        xmlFile.Save(mvarXmlFileName)

        Return sResult
        Exit Function
L0:
        ' Success returns ""; failure returns the error text.
        Return Err.Description

    End Function
End Class
