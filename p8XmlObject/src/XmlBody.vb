' Holds one group of XmlProperty entries, each serialized as a Record element.
Imports System.Xml.Serialization

Public Class XmlBody
    <XmlElement("Record")> Public Record As New List(Of XmlProperty)
End Class
