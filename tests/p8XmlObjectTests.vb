Imports System.IO
Imports System.Xml.Linq
Imports p8XmlObject
Imports Xunit

''' <summary>
''' p8XmlObject's balance XML: OnBuildGLXML writes one XmlFina/FinanceData/Record per entry, with
''' the row's KMMC…QMYE fields as attributes, in key order 1..Count. Its folder manifest: OnBuildFile
''' writes FileData.xml with each file's MD5 (MD5.dll: the stand-in stubs/NativeStandIn/MD5.c).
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

    <Fact>
    Public Sub BuildFileWritesEachFilesMD5()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "清单")
        Directory.CreateDirectory(sDir)
        File.WriteAllText(Path.Combine(sDir, "甲.txt"), "abc")
        File.WriteAllBytes(Path.Combine(sDir, "b.bin"), Enumerable.Range(0, 100000).Select(Function(i) CByte(i Mod 251)).ToArray)
        File.WriteAllBytes(Path.Combine(sDir, "empty"), New Byte() {})
        Try
            XmlHelper.OnBuildFile(sDir)

            ' The values md5sum gives for these files.
            Dim recs = XDocument.Load(Path.Combine(sDir, "FileData.xml")).Root.Element("FileData").Elements("Record")
            Assert.Equal({"b.bin 28cb595c158e9b74e34ae9e8da710fff", "empty d41d8cd98f00b204e9800998ecf8427e", "甲.txt 900150983cd24fb0d6963f7d28e17f72"},
                         recs.Select(Function(r) r.@File_Name & " " & r.@File_MD5).OrderBy(Function(x) x, StringComparer.Ordinal))
        Finally
            Directory.Delete(Path.GetDirectoryName(sDir), True)
        End Try
    End Sub
End Class
