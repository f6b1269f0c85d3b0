Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Upgrade
Imports Xunit

''' <summary>
''' Upgrade's differential unzip (差异升级): the package's ServerConfig.Xml names each file's
''' version; only files whose version differs from Config.Xml (in the startup folder) are written,
''' and their new version is recorded there.
''' </summary>
Public Class UpgradeTests

    Private Shared Sub AddEntry(zip As ZipOutputStream, name As String, sText As String)
        zip.PutNextEntry(New ZipEntry(name))
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(sText)
        zip.Write(b, 0, b.Length)
    End Sub

    <Fact>
    Public Sub DiffUnzipWritesOnlyChangedFilesAndRecordsThem()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "upg" & Guid.NewGuid.ToString("N"))
        Dim sApp As String = Path.Combine(sRoot, "P8", "App")
        Dim sCfg As String = Path.Combine(Application.StartupPath, "Config.Xml")
        Dim sOldCfg As String = If(File.Exists(sCfg), File.ReadAllText(sCfg), Nothing)
        Directory.CreateDirectory(sApp)
        Try
            File.WriteAllText(Path.Combine(sApp, "a.dll"), "old-a")
            File.WriteAllText(Path.Combine(sApp, "b.dll"), "old-b")
            File.WriteAllText(sCfg, "<Config><FileVer><a.dll>1</a.dll><b.dll>1</b.dll></FileVer></Config>")
            Dim sZip As String = Path.Combine(sRoot, "Diff.zip")
            Using zip As New ZipOutputStream(File.Create(sZip))
                zip.PutNextEntry(New ZipEntry("P8/"))
                AddEntry(zip, "P8/App/a.dll", "new-a")
                AddEntry(zip, "P8/App/b.dll", "new-b")
                AddEntry(zip, "P8/App/c.dll", "new-c")
                AddEntry(zip, "P8/App/ServerConfig.Xml", "<Config><FileVer><a.dll>2</a.dll><b.dll>1</b.dll></FileVer></Config>")
            End Using
            ' The product is the folder named by the package's first entry.
            GetType(ClsCompress).Assembly.GetType("Upgrade.ModPub").GetField("sProductName").SetValue(Nothing, "P8")

            Dim c As New ClsCompress
            Assert.Equal("", c.unZip_Diff(sZip, sRoot, "", True))
            c.xDelServerConfig()

            Assert.Equal("new-a", File.ReadAllText(Path.Combine(sApp, "a.dll")))
            Assert.Equal("old-b", File.ReadAllText(Path.Combine(sApp, "b.dll")))
            Assert.False(File.Exists(Path.Combine(sApp, "c.dll")))
            Dim ver As New ClsConfig With {.XmlFileName = sCfg, .WindowName = "FileVer"}
            Assert.Equal("2", ver.ReadData("a.dll"))
            Assert.Equal("1", ver.ReadData("b.dll"))
            Assert.False(File.Exists(Path.Combine(Application.StartupPath, "ServerConfig.Xml")))
        Finally
            If sOldCfg Is Nothing Then File.Delete(sCfg) Else File.WriteAllText(sCfg, sOldCfg)
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub DiffUnzipRefusesAnotherProduct()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "upg" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sRoot)
        Try
            Dim sZip As String = Path.Combine(sRoot, "Diff.zip")
            Using zip As New ZipOutputStream(File.Create(sZip))
                zip.PutNextEntry(New ZipEntry("Other/"))
                AddEntry(zip, "Other/App/a.dll", "x")
            End Using
            GetType(ClsCompress).Assembly.GetType("Upgrade.ModPub").GetField("sProductName").SetValue(Nothing, "P8")

            Dim c As New ClsCompress
            Assert.Contains("[Other]", c.unZip_Diff(sZip, sRoot, "", True))
            c.xDelServerConfig()
            Assert.False(Directory.Exists(Path.Combine(sRoot, "Other")))
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub ZipKeepsAnEmptySubfolder()
        ' A folder tree holding a file and an empty subfolder: the archive holds both.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "upg" & Guid.NewGuid.ToString("N"))
        Dim sTree As String = Path.Combine(sRoot, "P8")
        Directory.CreateDirectory(Path.Combine(sTree, "Empty"))
        Try
            File.WriteAllText(Path.Combine(sTree, "a.dll"), "a")
            Dim sZip As String = Path.Combine(sRoot, "P8.zip")
            Assert.True(ClsCompress.Zip({sTree}, sZip, sRoot))
            Using zf As New ZipFile(sZip)
                Dim names = zf.Cast(Of ZipEntry).Select(Function(e) e.Name.Replace("\", "/").TrimStart("/"c)).ToList()
                Assert.Contains("P8/a.dll", names)
                Assert.Contains("P8/Empty/", names)
            End Using
            ' Zip2 names its entries by the path past the drive root ("C:\").
            Dim sZip2 As String = Path.Combine(sRoot, "P8-2.zip")
            Assert.True(ClsCompress.Zip2({sTree}, sRoot, sZip2, "", True))
            Using zf As New ZipFile(sZip2)
                Assert.Contains(zf.Cast(Of ZipEntry), Function(e) e.IsDirectory AndAlso e.Name.Replace("\", "/").EndsWith("P8/Empty/"))
            End Using
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub Zip2ReplacesTheArchiveItZippedBefore()
        ' The tree is zipped again to the same path after a file is taken out of it: the archive
        ' holds what the tree holds now.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "upg" & Guid.NewGuid.ToString("N"))
        Dim sTree As String = Path.Combine(sRoot, "P8")
        Directory.CreateDirectory(sTree)
        Try
            File.WriteAllText(Path.Combine(sTree, "a.dll"), "a")
            File.WriteAllText(Path.Combine(sTree, "b.dll"), New String("b"c, 1000))
            Dim sZip As String = Path.Combine(sRoot, "P8.zip")
            Assert.True(ClsCompress.Zip2({sTree}, sRoot, sZip, "", True))
            File.Delete(Path.Combine(sTree, "b.dll"))
            Assert.True(ClsCompress.Zip2({sTree}, sRoot, sZip, "", True))
            Using zf As New ZipFile(sZip)
                Assert.Equal(1L, zf.Count)
                Assert.True(zf.TestArchive(True))
            End Using
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub
End Class
