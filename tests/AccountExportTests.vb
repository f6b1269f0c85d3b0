Imports System.IO
Imports Xunit

''' <summary>
''' AccountExport's job: its wage collector, opened as App opens it, loads a data folder chosen on
''' the data tab: the folder is the account set, its gzYYYYPP.dbf files give the years and periods.
''' </summary>
Public Class AccountExportTests
    Private Shared Function Find(f As Form, sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub DataFolder_ListsTheYearAndPeriodsOfItsWageFiles()
        Dim sDir = Path.Combine(Path.GetTempPath, "AccountExportTests" & Guid.NewGuid.ToString("N"), "ZT001")
        Directory.CreateDirectory(sDir)
        For Each s In {"g_cz.DBF", "gz202001.dbf", "gz202002.dbf", "gz202003.dbf"}
            File.WriteAllBytes(Path.Combine(sDir, s), New Byte() {})
        Next
        Dim f As Form = p8FormTests.Start(GetType(AccountExport.AccountExportForm), "Year", Path.Combine(sDir, "out"))
        Using d As New p8FormTests.Dialogs
            ' The data tab, as a click on it raises tsTab.ItemClicked (Mono's PerformClick raises Click only).
            Dim ts As ToolStrip = Find(f, "tsTab")
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemhand"))})
            Find(f, "cobServer").Text = sDir
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Equal("ZT001", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
            Assert.Equal("2020", Find(f, "cobYear").Text)
            ' Listed in the order Dir returns the files (directory order).
            Assert.Equal({"1", "2", "3"}, CType(Find(f, "cobBegPeriod"), ComboBox).Items.Cast(Of String)().OrderBy(Function(x) x))
            Assert.Empty(d.Texts)
        End Using
        f.Dispose()
        Directory.Delete(Path.GetDirectoryName(sDir), True)
    End Sub
End Class
