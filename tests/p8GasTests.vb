Imports System.IO
Imports CommLib
Imports CommLib.DBExpand
Imports Xunit

''' <summary>
''' p8Gas's job: its collector, opened as App opens it, loads the account set of a data file, and the
''' export button writes the package and Export.log (the file is read through the database stand-in).
''' </summary>
Public Class p8GasTests
    Private Shared Function Find(f As Form, sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub Export_WritesThePackageOfTheLoadedAccountSet()
        DbStandIn.StandInHost.xRegister()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim sDir = Path.Combine(Path.GetTempPath, "p8GasTests" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sGdb = Path.Combine(sDir, "demo.GDB")
        File.WriteAllBytes(sGdb, New Byte() {})
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sGdb)
        db.CommandText = "create table Business(strUserName text, StrStartDate text); insert into Business values('演示单位','2020-01-01');" &
            "create table AccountYear(intYear int); insert into AccountYear values(2020);" &
            "create table AccountPeriod(intYear int, bytPeriod int, strStartDate text, strEndDate text);" &
            "insert into AccountPeriod values(2020,1,'2020-01-01','2020-01-31'),(2020,2,'2020-02-01','2020-02-29');" &
            "create table Account(strAccountCode text, strAccountName text, lngAccountTypeID int, intDirection int, blnIsCustomer int, blnIsDepartment int, blnIsEmployee int, blnIsClass1 int, blnIsClass2 int);" &
            "insert into Account values('1001','现金',1,1,0,0,0,0,0);"
        db.Exec()
        Dim sOut = Path.Combine(sDir, "out")
        Dim f As Form = p8FormTests.Start(GetType(p8Gas.frmAcc), "Year", sOut)
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sGdb
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal("demo", tv.Nodes(0).Text)
            Assert.Equal("演示单位", Find(f, "txtCustName").Text)
            Assert.Equal("2020", Find(f, "cobYear").Text)
            For Each s In {"chkExportInfo_Inv", "chkExportInfo_Wag", "chkExportInfo_FA"}
                CType(Find(f, s), CheckBox).Checked = False
            Next
            tv.Nodes(0).Checked = True
            CType(Find(f, "btnTran"), Button).PerformClick()
            Dim sDat = Path.Combine(sOut, "演示单位", "2020.dat")
            Dim t0 = Date.Now
            Do Until d.Shown.Contains("frmLog") OrElse (Date.Now - t0).TotalSeconds > 60
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(File.Exists(sDat))
            Dim sLog = File.ReadAllText(Path.Combine(sOut, "Export.log"), Text.Encoding.Default)
            Assert.Contains("导出会计期间记录数: 2", sLog)
            Assert.Contains("导出会计科目记录数: 1", sLog)
            Assert.Contains("导出数据成功!", sLog)
        End Using
        f.Dispose()
        Directory.Delete(sDir, True)
    End Sub

    <Fact>
    Public Sub Access_GasOffersNoInventoryWithoutItemActivity()
        ' A data file without the ItemActivity table (no inventory data).
        DbStandIn.StandInHost.xRegister()
        Dim sDir = Path.Combine(Path.GetTempPath, "p8GasTests" & Guid.NewGuid.ToString("N"))
        Dim sGdb = ExportTests.MakeDb(Path.Combine(sDir, "demo.GDB"),
            "create table Business(strUserName text, StrStartDate text); insert into Business values('演示单位','2020-01-01');" &
            "create table AccountYear(intYear int); insert into AccountYear values(2020);" &
            "create table AccountPeriod(intYear int, bytPeriod int, strStartDate text, strEndDate text); insert into AccountPeriod values(2020,1,'2020-01-01','2020-01-31');")
        Dim f As Form = p8FormTests.Start(GetType(p8Gas.frmAcc), "Year", Path.Combine(sDir, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sGdb
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Equal("2020", Find(f, "cobYear").Text)
            Assert.False(Find(f, "chkExportInfo_Inv").Enabled)
        End Using
        f.Dispose()
        Directory.Delete(sDir, True)
    End Sub
End Class
