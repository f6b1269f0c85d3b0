' Defines one Record element whose fields all serialize as attributes. File-list records fill the
' File_ and Remark fields, and finance records fill the other six.
Imports System.Xml.Serialization


Public Class XmlProperty

    <XmlAttribute(AttributeName:="File_Type")> Public File_Type As String
    <XmlAttribute(AttributeName:="File_Name")> Public File_Name As String
    <XmlAttribute(AttributeName:="File_Size")> Public File_Size As String
    <XmlAttribute(AttributeName:="File_Property")> Public File_Property As String
    <XmlAttribute(AttributeName:="File_MD5")> Public File_MD5 As String
    <XmlAttribute(AttributeName:="Remark")> Public Remark As String

    ''' <summary>
    ''' XmlSerializer omits fields left as Nothing, so each Record shows only its own kind's
    ''' attributes.
    ''' </summary>
    <XmlAttribute(AttributeName:="KMMC")> Public KMMC As String
    <XmlAttribute(AttributeName:="KMFX")> Public KMFX As String
    <XmlAttribute(AttributeName:="QCYE")> Public QCYE As String
    <XmlAttribute(AttributeName:="JFYE")> Public JFYE As String
    <XmlAttribute(AttributeName:="DFYE")> Public DFYE As String
    <XmlAttribute(AttributeName:="QMYE")> Public QMYE As String

End Class
