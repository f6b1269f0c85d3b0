Imports System.IO
Imports System.Xml.Linq
Imports p8XmlObject
Imports Xunit

''' <summary>
''' p8XmlObject's balance XML: OnBuildGLXML writes one XmlFina/FinanceData/Record per entry, with
''' the row's KMMC…QMYE fields as attributes, in key order 1..Count.
''' </summary>
Public Class p8XmlObjectTests
    <Fact>
    Public Sub BuildGLXmlWritesOneRecordPerRow()
        Dim t As New DataTable
        For Each c As String In {"KMMC", "KMFX", "QCYE", "JFYE", "DFYE", "QMYE"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("现金", "借", "100", "50", "30", "120")
        t.Rows.Add("银行存款", "借", "0", "10", "0", "10")
        Dim rows As New Dictionary(Of Integer, Object) From {{2, t.Rows(1)}, {1, t.Rows(0)}}
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(sFile, "old")
        Try
            XmlHelper.OnBuildGLXML(sFile, rows)

            Dim recs = XDocument.Load(sFile).Root.Elements("FinanceData").Single.Elements("Record").ToList
            Assert.Equal("XmlFina", XDocument.Load(sFile).Root.Name.LocalName)
            Assert.Equal(2, recs.Count)
            Assert.Equal({"现金", "借", "100", "50", "30", "120"}, {"KMMC", "KMFX", "QCYE", "JFYE", "DFYE", "QMYE"}.Select(Function(a) recs(0).Attribute(a).Value))
            Assert.Equal("银行存款", recs(1).Attribute("KMMC").Value)
            Assert.Null(recs(0).Attribute("File_Name"))
        Finally
            File.Delete(sFile)
        End Try
    End Sub
End Class
