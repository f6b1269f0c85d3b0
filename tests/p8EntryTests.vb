Imports System.IO
Imports CommLib
Imports p8Entry
Imports Xunit

''' <summary>
''' A collector plug-in as clsEntry loads it (Tests.dll copied next to the config's pApp folder):
''' OnP8Search finds two account sets; the members clsEntry sets late bound are recorded, and
''' ShowDialog hands the opened object to the test.
''' </summary>
Public Class EntryFake
    Public Owner As Object, Text As String, m_CurPath As String, m_CureExportClass As Object
    Public ShowInTaskbar As Boolean = True, Menu As clsMenu
    Public Function OnP8Search() As ArrayList
        AppDomain.CurrentDomain.SetData("p8EntrySearched", True)
        Return New ArrayList From {New Hashtable From {{"sName", "账套A"}, {"sPara", "p1"}},
                                   New Hashtable From {{"sName", "账套B"}, {"sPara", "p2"}}}
    End Function
    Public Sub OnStart(caption As String, sPath As String, sPara As String, m As clsMenu)
        Menu = m
    End Sub
    Public Function ShowDialog() As DialogResult
        AppDomain.CurrentDomain.SetData("p8EntryOpened", Me)
        Return DialogResult.OK
    End Function
End Class

''' <summary>
''' p8Entry's rules: the collector named by FormFormat/RunForm is opened without a search; else the
''' plug-ins' own search runs and the first account set found is opened.
''' </summary>
Public Class p8EntryTests
    Private ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "p8e" & Guid.NewGuid.ToString("N"))

    ''' <summary>Writes the encrypted config root/pApp/Support.xml with one collector 0101.</summary>
    Private Function WriteConfig() As String
        Directory.CreateDirectory(Path.Combine(sRoot, "pApp"))
        File.Copy(GetType(EntryFake).Assembly.Location, Path.Combine(sRoot, "Tests.dll"))
        Dim ds As New DataSet
        Dim m = ds.Tables.Add("tMenu")
        For Each c In {"fID", "fName", "fParent", "fLevel", "fIsDetail", "fClass", "fID1", "fID2", "fID3"}
            m.Columns.Add(c)
        Next
        m.Rows.Add("00", "智能搜索结果", "", 1, 0, "")
        m.Rows.Add("01", "通用工具", "", 1, 0, "")
        m.Rows.Add("0101", "甲软件", "01", 2, 1, "Tests.EntryFake")
        Dim s = ds.Tables.Add("tSys")
        For Each c In {"fCate", "fKey", "fValue", "fComment"}
            s.Columns.Add(c)
        Next
        Dim sFile As String = Path.Combine(sRoot, "pApp", "Support.xml")
        clsEncrypt.EncrptData(ds, sFile)
        AppDomain.CurrentDomain.SetData("p8EntrySearched", False)
        AppDomain.CurrentDomain.SetData("p8EntryOpened", Nothing)
        Return sFile
    End Function

    <Fact>
    Public Sub AutoOpensFirstAccountSetFound()
        Try
            Dim sFile = WriteConfig()
            Dim e As New clsEntry(sFile)
            e.OnLoadDllAuto()

            Dim f = AppDomain.CurrentDomain.GetData("p8EntryOpened")
            Assert.Equal("账套A", f.Text)
            Assert.Equal("0001", f.Menu.fID)
            Assert.Equal("Tests.EntryFake|p1", f.Menu.fClass)
            Assert.False(f.ShowInTaskbar)
            ' Each account set found keeps its own parameter.
            Dim found As DataRow() = f.Menu.fConfigData.Tables("tMenu").Select("fParent = '00'", "fID")
            Assert.Equal({"Tests.EntryFake|p1", "Tests.EntryFake|p2"}, found.Select(Function(r) CStr(r("fClass"))))
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub ChosenDefaultIsSavedAndOpenedWithoutSearch()
        Try
            Dim sFile = WriteConfig()
            Dim ds As New DataSet
            clsEncrypt.DecryptData(ds, sFile)
            Dim fc As New frmConfig With {.m_ConfigData = ds, .sConfigFile = sFile}
            Assert.True(fc.xSetSystemProFile(ds, "FormFormat", "RunForm", "0101"))

            Dim e As New clsEntry(sFile)
            e.OnLoadDllAuto()

            Dim f = AppDomain.CurrentDomain.GetData("p8EntryOpened")
            Assert.Equal("甲软件", f.Text)
            Assert.Equal("0101", f.Menu.fID)
            Assert.False(AppDomain.CurrentDomain.GetData("p8EntrySearched"))
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub ClassWithoutADotIsReportedOnce()
        ' A class setting without a dot ("TestsEntryFake"), opened with an owner window.
        Try
            Dim sFile = WriteConfig()
            Dim ds As New DataSet
            clsEncrypt.DecryptData(ds, sFile)
            ds.Tables("tMenu").Rows(2)("fClass") = "TestsEntryFake"
            clsEncrypt.EncrptData(ds, sFile)
            Using owner As New Form, d As New p8FormTests.Dialogs
                Assert.False(New clsEntry(sFile).OnLoadDllManual("0101", owner))
                Assert.Equal(1, d.Texts.Count)
            End Using
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub
End Class
