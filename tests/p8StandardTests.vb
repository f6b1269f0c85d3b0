Imports System.IO
Imports CommLib
Imports CommLib.DBExpand
Imports Xunit

''' <summary>
''' p8Standard's three data tools, created as App creates them (Activator + OnStart) and run on an
''' Access file read through the database stand-in: frmDBExport writes each checked table as XML with
''' its schema, frmOther writes the T_Other queries of its code, frmDataView pages a query's rows.
''' </summary>
Public Class p8StandardTests
    Implements IDisposable

    Private mFolder As String = Path.Combine(Path.GetTempPath, "p8StandardTests" & Guid.NewGuid.ToString("N"))

    Private Shared Function Find(f As Form, sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    ''' <summary>acct.mdb with table km of iRows rows (kmdm 1001, 1002 ...).</summary>
    Private Function NewMdb(iRows As Integer) As String
        DbStandIn.StandInHost.xRegister()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Directory.CreateDirectory(mFolder)
        Dim sMdb = Path.Combine(mFolder, "acct.mdb")
        File.WriteAllBytes(sMdb, New Byte() {})
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sMdb)
        db.CommandText = "create table km(kmdm text, kmmc text, jd int)"
        db.Exec()
        db.P8Connection.Open()
        Using cmd = db.P8Connection.CreateCommand()
            cmd.CommandText = "insert into km values(@dm, @mc, @jd)"
            For i = 1 To iRows
                cmd.Parameters.Clear()
                For Each p In {New Object() {"@dm", CStr(1000 + i)}, New Object() {"@mc", "科目" & i}, New Object() {"@jd", i}}
                    Dim prm = cmd.CreateParameter()
                    prm.ParameterName = p(0) : prm.Value = p(1)
                    cmd.Parameters.Add(prm)
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
        db.P8Connection.Close()
        Return sMdb
    End Function

    Private Shared Sub WaitForLog(d As p8FormTests.Dialogs)
        Dim t0 = Date.Now
        Do Until d.Shown.Contains("frmLog") OrElse (Date.Now - t0).TotalSeconds > 60
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub DBExport_WritesTheCheckedTableAsXmlWithItsSchema()
        Dim sMdb = NewMdb(2)
        Dim sOut = Path.Combine(mFolder, "out")
        Using f As New p8Standard.frmDBExport, d As New p8FormTests.Dialogs
            ' A config row's parameters: Access, the file as server and database.
            f.OnStart("test", sOut, "0|" & sMdb & "|" & sMdb & "|||||", Nothing)
            f.Show()
            Dim lv As ListView = Find(f, "TVItems")
            Dim it = lv.Items.Cast(Of ListViewItem).Single(Function(x) x.Text.EndsWith("km"))
            it.Checked = True
            Find(f, "txtCustName").Text = "acct"
            CType(Find(f, "btnTran"), Button).PerformClick()
            WaitForLog(d)
            Dim sPath = Path.Combine(sOut, "acct")
            Dim ds As New DataSet
            ds.ReadXml(Path.Combine(sPath, it.Text & ".xml"))
            Assert.Equal("1001|科目1|1;1002|科目2|2", String.Join(";", ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
            Assert.NotEqual(GetType(String), ds.Tables(0).Columns("jd").DataType)
            Assert.Contains("导出 " & it.Text & " 记录数: 2", clsFile.xReadLogs(sPath))
        End Using
    End Sub

    <Fact>
    Public Sub Other_WritesTheQueriesOfItsCodeAndSkipsAFailingOne()
        Dim sMdb = NewMdb(3)
        Dim sOut = Path.Combine(mFolder, "out")
        Dim cfg As New DataSet
        Dim t = cfg.Tables.Add("T_Other")
        For Each c In {"fID", "fTable", "fSQL"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("01", "kmlist", "select kmdm, kmmc from km where jd > 1 order by kmdm")
        t.Rows.Add("01", "bad", "select * from nosuchtable")
        t.Rows.Add("02", "other", "select * from km")
        Dim cfgOld = ModPub.ConfigData
        ModPub.ConfigData = cfg
        Try
            Using f As New p8Standard.frmOther, d As New p8FormTests.Dialogs
                f.OnStart("test", sOut, "0|01", Nothing)
                f.Show()
                Find(f, "cobServer").Text = sMdb
                CType(Find(f, "cmdAcct"), Button).PerformClick()
                Find(f, "txtCustName").Text = "acct"
                CType(Find(f, "btnTran"), Button).PerformClick()
                WaitForLog(d)
                Dim sPath = Path.Combine(sOut, "acct")
                Dim ds As New DataSet
                ds.ReadXml(Path.Combine(sPath, "kmlist.xml"))
                Assert.Equal("1002|科目2;1003|科目3", String.Join(";", ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
                Assert.False(File.Exists(Path.Combine(sPath, "other.xml")))
                Dim sLog = clsFile.xReadLogs(sPath)
                Assert.Contains("导出 bad 失败", sLog)
                Assert.Contains("共导出 1 个文件", sLog)
            End Using
        Finally
            ModPub.ConfigData = cfgOld
        End Try
    End Sub

    <Fact>
    Public Sub DataView_PagesTwentyRowsAtATime()
        Dim sMdb = NewMdb(45)
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sMdb)
        Using f As New p8Standard.frmDataView
            f.Show()
            f.OnStart(db, "km")
            Dim grid As DataGridView = Find(f, "GridTable")
            Dim tool As ToolStrip = Find(f, "tsTool")
            Dim iCount = Function() CType(grid.DataSource, DataTable).Rows.Count
            ' A click on a tool button as the mouse gives it (Mono's PerformClick raises no ItemClicked).
            Dim Click = Sub(sTag As String) tool.GetType.GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tool,
                            {New ToolStripItemClickedEventArgs(tool.Items.Cast(Of ToolStripItem).Single(Function(x) "" & x.Tag = sTag))})
            Assert.Equal(20, iCount())
            Click("morerecords")
            Assert.Equal(40, iCount())
            Click("allrecords")
            Assert.Equal(45, iCount())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
    End Sub
End Class
