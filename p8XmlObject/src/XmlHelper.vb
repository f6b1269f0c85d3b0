''' <summary>
''' Builds XML files from XmlProperty records. OnBuildFile lists a directory's files with their
''' sizes and MD5 values, and OnBuildGLXML turns numbered dictionary rows into records. Both fill
''' one XmlBody, wrap it in XmlFile or XmlFina, and pass it to Serialization, which writes it with
''' XmlSerializer.
''' </summary>
Public Class XmlHelper
    ''' <summary>
    ''' The String parameter is a preallocated buffer, and OnBuildFile sizes it before each call.
    ''' </summary>
    Private Declare Function MD5Cal2 Lib "MD5.dll" Alias "MD5Cal2" (ByVal sFileName As String, ByVal sMD5Value As String) As Boolean
    Private Shared sMD5Value As String = ""

    ''' <summary>
    ''' 获取默认的xml头信息
    ''' </summary>
    Public Shared Function GetDefaultXml() As String
        ' Returns a fixed template whose Declare root holds only an empty TxType element.
        Dim sContent As New System.Text.StringBuilder
        sContent.AppendLine("<?xml version=""1.0""?>")
        sContent.AppendLine("<Declare xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://tempuri.org/XMLSchema.xsd"">")
        sContent.AppendLine("<TxType/> ")
        sContent.AppendLine("</Declare>")
        Return sContent.ToString
    End Function
    ''' <summary>
    ''' 序列化输出Xml文件
    ''' </summary>
    Public Shared Sub Serialization(Of T)(ByVal instance As T, ByVal path As String)
        Serialization(Of T)(instance, System.Text.Encoding.UTF8, path)
    End Sub

    ''' <summary>
    ''' 序列化输出Xml文件
    ''' </summary>
    Public Shared Sub Serialization(Of T)(ByVal instance As T, ByVal encode As System.Text.Encoding, ByVal path As String)
        Try
            ' The writer creates or overwrites the file, and Using disposes it even if
            ' serialization throws.
            Using XmlWriter As New System.Xml.XmlTextWriter(path, encode)
            XmlWriter.Formatting = System.Xml.Formatting.Indented
            XmlWriter.WriteStartDocument(False)
            Dim xre As New System.Xml.Serialization.XmlSerializer(GetType(T))
            xre.Serialize(XmlWriter, instance)
            XmlWriter.Close()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 生成文件名称属性列表
    ''' </summary>
    Public Shared Sub OnBuildFile(ByVal sPath As String)
        Dim xmlFile As New XmlFile
        Dim Files As String
        Dim xmlBody As New XmlBody
        Dim xmlProp As XmlProperty
        Dim xmlInfo As System.IO.FileInfo

        ' If the directory is missing, the method returns without writing anything.
        If System.IO.Directory.Exists(sPath) = False Then Exit Sub

        ' FileData.xml is written into this same directory, so a later run lists it too.
        For i As Integer = 0 To System.IO.Directory.GetFiles(sPath).Length - 1
            xmlProp = New XmlProperty
            Files = System.IO.Directory.GetFiles(sPath)(i)

            ' This resets the shared buffer to 32 spaces, and its content after the call is stored
            ' as File_MD5.
            sMD5Value = Space(32)
            Dim Result As String = MD5Cal2(System.IO.Directory.GetFiles(sPath)(i), sMD5Value)
            ' A False result aborts the whole build, so no FileData.xml is written.
            If Not CBool(Result) Then Throw New System.IO.IOException("MD5 could not be computed for " & Files)
            xmlInfo = New System.IO.FileInfo(Files)

            xmlProp.File_Type = "税软采集"
            xmlProp.File_Name = xmlInfo.Name
            ' For example, 12345 bytes becomes "12,345.00" and then "12,345", with grouping set by
            ' the current culture.
            xmlProp.File_Size = FormatNumber(xmlInfo.Length, 2).Replace(".00", "")
            xmlProp.File_Property = ""
            xmlProp.File_MD5 = sMD5Value
            xmlProp.Remark = ""

            xmlBody.Record.Add(xmlProp)
        Next
        xmlFile.File.Add(xmlBody)

        Serialization(xmlFile, sPath & "\FileData.xml")
    End Sub

    ''' <summary>
    ''' 生成科目明细 
    ''' </summary>
    Public Shared Sub OnBuildGLXML(ByVal sFile As String, ByVal dtBody As Dictionary(Of Integer, Object))
        Dim xmlFina As New XmlFina
        Dim xmlBody As New XmlBody
        Dim xmlProp As XmlProperty
        Dim i As Integer

        If System.IO.File.Exists(sFile) Then System.IO.File.Delete(sFile)

        ' Keys must run from 1 to Count without gaps, or a KeyNotFoundException is thrown. An
        ' empty dictionary still writes one empty FinanceData element.
        For i = 1 To dtBody.Count
            xmlProp = New XmlProperty

            ' Each row is an Object indexed late-bound by column name.
            xmlProp.KMMC = dtBody(i)("KMMC")
            xmlProp.KMFX = dtBody(i)("KMFX")
            xmlProp.QCYE = dtBody(i)("QCYE")
            xmlProp.JFYE = dtBody(i)("JFYE")
            xmlProp.DFYE = dtBody(i)("DFYE")
            xmlProp.QMYE = dtBody(i)("QMYE")

            xmlBody.Record.Add(xmlProp)
        Next

        xmlFina.Finance.Add(xmlBody)
        Serialization(xmlFina, sFile)
    End Sub

End Class
