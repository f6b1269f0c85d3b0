' Root written by OnBuildFile; each XmlBody becomes a FileData element.
Imports System.Xml.Serialization

Public Class XmlFile
    <XmlElement("FileData")> Public File As New List(Of XmlBody)
End Class
