' Root written by OnBuildGLXML; each XmlBody becomes a FinanceData element.
Imports System.Xml.Serialization

Public Class XmlFina
    <XmlElement("FinanceData")> Public Finance As New List(Of XmlBody)
End Class
