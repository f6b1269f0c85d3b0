Imports System.IO
Imports p8Tool
Imports Xunit

''' <summary>
''' p8Tool's jobs: the backup-set picker (frmSQL), the collectors' file search (frmFileSearch) and
''' the database backup tool (frmBackup) on the database stand-in's SQL Server.
''' </summary>
Public Class p8ToolTests

    Private Const NP As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        Return f.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Pumps messages until done() holds, closing the message boxes shown meanwhile.</summary>
    Private Shared Function Pump(done As Func(Of Boolean)) As List(Of String)
        Dim texts As New List(Of String)
        Dim t0 = Date.Now
        Using tm As New Timer With {.Interval = 50}
            AddHandler tm.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                        If f.Modal AndAlso f.Visible Then texts.Add(f.GetType.GetField("msgbox_text", NP)?.GetValue(f)) : f.DialogResult = DialogResult.OK
                                    Next
                                End Sub
            tm.Start()
            Do Until done() OrElse (Date.Now - t0).TotalSeconds > 60
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        End Using
        Return texts
    End Function

    <Fact>
    Public Sub BackupSetPickerReturnsCheckedSets()
        Dim t As New DataTable
        t.Columns.Add("DatabaseName")
        t.Columns.Add("Position", GetType(Integer))
        t.Rows.Add("Sales", 1)
        t.Rows.Add("Sales", 2)
        t.Rows.Add("Hr", 3)
        Using f As New frmSQL
            f.OnLoadData(t.CreateDataReader)
            f.Show()
            Dim lv = Find(Of ListView)(f, "lvwData")
            Assert.Equal({"Sales", "Sales", "Hr"}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            lv.Items(1).Checked = True
            lv.Items(2).Checked = True
            Find(Of Button)(f, "btnBackUp").PerformClick()

            Assert.False(f.Visible)
            Dim r As Object = f.mRet
            Assert.Equal(2, UBound(r, 2) + 1)
            Assert.Equal({2, 3}, {CInt(r(0, 0)), CInt(r(0, 1))})
            Assert.Equal({"Sales", "Hr"}, {r(1, 0), r(1, 1)})
        End Using
    End Sub

    <Fact>
    Public Sub FileSearchListsMatchesUnderPathAndReturnsPick()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "fs" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(sRoot, "a", "b"))
        File.WriteAllText(Path.Combine(sRoot, "a", "g_dwdm.DBF"), "")
        File.WriteAllText(Path.Combine(sRoot, "a", "b", "g_dwdm.DBF"), "")
        File.WriteAllText(Path.Combine(sRoot, "a", "b", "x.txt"), "")
        Try
            Using f As New frmFileSearch With {.File = "g_dwdm.DBF;*.mdb", .FileCaption = "数据文件"}
                f.Show()
                Find(Of ComboBox)(f, "cobSearchRange").SelectedIndex = 0
                Find(Of TextBox)(f, "txtSearchPath").Text = sRoot
                Dim lv = Find(Of ListView)(f, "LVFile")
                Find(Of Button)(f, "btnsearch").PerformClick()
                Dim texts = Pump(Function() Find(Of Panel)(f, "pnBack").Enabled)

                Assert.Equal({"搜索完成 ! "}, texts)
                Dim found = lv.Items.Cast(Of ListViewItem).Select(Function(i) CStr(i.Tag)).OrderBy(Function(s) s).ToList
                Assert.Equal({Path.Combine(sRoot, "a", "b", "g_dwdm.DBF"), Path.Combine(sRoot, "a", "g_dwdm.DBF")}, found)
                Assert.Equal("g_dwdm.DBF", lv.Items(0).Text)
                lv.Items(1).Selected = True
                Find(Of Button)(f, "btnselect").PerformClick()
                Assert.Equal(CStr(lv.Items(1).Tag), f.File)
                Assert.Equal(DialogResult.OK, f.DialogResult)
            End Using
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub BackupThenRestoreBringsTheRowsBack()
        DbStandIn.StandInHost.xRegister()
        Dim sServer = "bk" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim sFolder = Path.Combine(DbStandIn.StandInSource.xDataFolder(), sServer)
        Dim sWork = Path.Combine(Path.GetTempPath(), sServer)
        Directory.CreateDirectory(sWork)
        Dim sDb = ExportTests.MakeDb(Path.Combine(sFolder, "acct.db"), "create table km(code text, name text); insert into km values('1001','现金'),('2202','应付账款');")
        Dim db As New CommLib.P8Client(CommLib.DBExpand.eDataBaseType.eDB_Access)
        db.ConnectionString = CommLib.DBExpand.xGetConntionString(Nothing, CommLib.DBExpand.eDataBaseType.eDB_Access, sDb)
        Try
            ' Created as App's tool label 数据备份 creates it (frmMain.picBorder_Click).
            Dim t = Reflection.Assembly.LoadFrom(Path.Combine(Application.StartupPath, "p8Tool.dll")).GetType("p8Tool.frmBackup")
            Dim f As Form = Activator.CreateInstance(t)
            f.ShowInTaskbar = False
            CObj(f).m_ConfigData = New DataSet
            Using d As New p8FormTests.Dialogs With {.Answer = DialogResult.Yes}
                f.Show()
                Find(Of ComboBox)(f, "cobServer").Text = sServer
                Find(Of Button)(f, "cmdFindDB").PerformClick()
                Assert.Equal({"acct"}, Find(Of ComboBox)(f, "cobDB").Items.Cast(Of String))
                Find(Of TextBox)(f, "txtDir").Text = sWork
                Find(Of Button)(f, "btnBackUp").PerformClick()
                Dim sBak = Directory.GetFiles(sWork, "acct_*.bak").Single

                db.CommandText = "delete from km"
                Assert.Equal("", db.Exec())
                Dim ts = Find(Of ToolStrip)(f, "tsOp")
                t.GetMethod("tsTab_ItemClicked", NP).Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemRestore"))})
                Find(Of TextBox)(f, "txtFile").Text = sBak
                Find(Of TextBox)(f, "txtDir").Text = sWork
                Find(Of Button)(f, "btnBackUp").PerformClick()
                f.Close()
                Assert.Equal({"数据库<acct>备份完成!", "是否确认恢复数据库<acct>?", "数据库<acct>恢复完成!"}, d.Texts.Select(Function(s) s.Split(vbLf)(0)))
            End Using
            db.CommandText = "select code, name from km order by code"
            Assert.Equal({"1001|现金", "2202|应付账款"}, db.GetDataTable.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        Finally
            db.DisposeCon()
            Directory.Delete(sFolder, True)
            Directory.Delete(sWork, True)
        End Try
    End Sub
End Class
