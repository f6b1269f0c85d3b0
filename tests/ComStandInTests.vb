Imports System.IO
Imports System.Reflection
Imports CommLib
Imports CommLib.DBExpand
Imports Xunit

''' <summary>
''' The jobs that reach outside code through CreateObject, run through the callers' own code with the
''' stand-ins of stubs/ComStandIn (found by ProgId in the program's folder): App's exit cleanup
''' (Scripting.FileSystemObject), the years that two collectors read from their data files' table
''' names (ADODB OpenSchema), and the tree an SAP RFC collector loads from a stand-in SAP system.
''' </summary>
Public Class ComStandInTests
    Implements IDisposable
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    Private mFolder As String = Path.Combine(Path.GetTempPath, "ComStandInTests" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
    End Sub

    Private Shared Function Find(f As Form, sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    ''' <summary>A SQLite file (the database stand-in's form of a data file) with the tables of sSql.</summary>
    Private Shared Sub NewDb(sFile As String, sSql As String)
        DbStandIn.StandInHost.xRegister()
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, New Byte() {})
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sFile)
        db.CommandText = sSql
        db.Exec()
    End Sub

    ''' <summary>Opens the collector as App does, loads the data file and returns the years offered.</summary>
    Private Shared Function LoadedYears(t As Type, sFile As String) As String
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(Path.GetDirectoryName(sFile), "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sFile
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim s = String.Join(",", CType(Find(f, "cobYear"), ComboBox).Items.Cast(Of Object))
            f.Dispose()
            Return s & String.Join("", d.Texts.Select(Function(x) " [" & x & "]"))
        End Using
    End Function

    <Fact>
    Public Sub AppExitCleanup_DeletesTheTemporaryFolder()
        ' App names C:\tempsyb. Mono looks it up under that literal name in the working folder but
        ' walks it with "\" as a folder separator (MONO_IOMAP), so the folder lies in C:/tempsyb and
        ' the name links to it.
        Directory.CreateDirectory("C:/tempsyb/sub")
        File.WriteAllText("C:/tempsyb/sub/a.tmp", "x")
        File.SetAttributes("C:/tempsyb/sub/a.tmp", FileAttributes.ReadOnly)
        Process.Start("ln", "-s C:/tempsyb C:\\tempsyb").WaitForExit()
        Try
            GetType(App.frmMain).Assembly.GetType("App.ModMain").GetMethod("AppDispose", NP).Invoke(Nothing, Nothing)
            Assert.False(Directory.Exists("C:/tempsyb"))
        Finally
            Process.Start("rm", "-rf C:/tempsyb C:\\tempsyb").WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub AnTeAcc_YearsFromTheVoucherTablesOfTheAccessFile()
        ' Voucher tables 凭证分录<year>; a view of that name is no table and is left out.
        Dim sMdb = Path.Combine(mFolder, "ante.mdb")
        NewDb(sMdb, "create table 凭证分录2022(月 int); create table 凭证分录2023(月 int); create table 凭证分录0000(月 int);" &
            "create table kmb(kmdm text); create view 凭证分录2030 as select 1 as 月; insert into 凭证分录2022 values(11),(12); insert into 凭证分录2023 values(1)")
        Assert.Equal("2022,2023", LoadedYears(GetType(p8RalvaNor.frmAnTeAcc), sMdb))
    End Sub

    <Fact>
    Public Sub HongJiDBF_YearsFromTheLedgerTablesOfTheFoxProFile()
        ' Ledger tables <yyyymm>P1 in the FoxPro data file.
        Dim sDbf = Path.Combine(mFolder, "hj_p1.dbf")
        NewDb(sDbf, "create table ""201911P1""(kmdm text); create table ""202002P1""(kmdm text); create table ""ABCP1""(kmdm text)")
        Assert.Equal("2019,2020", LoadedYears(GetType(p8RalvaNor.frmHongJiDBF), sDbf))
    End Sub

    <Fact>
    Public Sub SapRfc_LoadsClientsCompaniesAndChartsFromTheSapSystem()
        ' The SAP system "sapsys": StandInTestData/sapsys.db (bin/Tests.dll.config), with the SAP
        ' tables that the collector reads through RFC_READ_TABLE.
        Dim sDb = Path.Combine(DbStandIn.StandInSource.xDataFolder(), "sapsys.db")
        NewDb(sDb, "create table T000(MANDT text, MTEXT text, LOGSYS text); insert into T000 values('800','生产','P'),('100','测试','T');" &
            "create table T001(MANDT text, BUKRS text, BUTXT text, KTOPL text, SPRAS text, WAERS text);" &
            "insert into T001 values('800','1000','演示公司','CN01','1','CNY'),('100','2000','测试公司','CN02','1','CNY');" &
            "create table T004(MANDT text, KTOPL text, SAKLN text); insert into T004 values('800','CN01','10'),('100','CN02','8');" &
            "create table T002(SPRAS text, LAISO text); insert into T002 values('1','ZH'),('E','EN')")
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim f As Form = p8FormTests.Start(GetType(p8SAP.frmSAPRFC), "Year", Path.Combine(mFolder, "out"))
        Try
            Using d As New SapLogon("sapsys")
                CType(Find(f, "btnloadAcct"), Button).PerformClick()
                Assert.Equal({}, d.Texts)
            End Using
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal({"800(生产)", "100(测试)"}, tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("1000(演示公司)/CN01", tv.Nodes(0).Nodes(0).Text & "/" & tv.Nodes(0).Nodes(0).Nodes(0).Text)
            Assert.Equal("sapsys", Find(f, "cobServer").Text)
        Finally
            f.Dispose()
            File.Delete(sDb)
        End Try
    End Sub

    ''' <summary>Answers the SAP logon dialog with the system name; closes message boxes (texts kept).</summary>
    Private Class SapLogon
        Implements IDisposable
        Public Texts As New List(Of String)
        Private mSystem As String
        Private WithEvents mTimer As New Timer With {.Interval = 50, .Enabled = True}

        Public Sub New(sSystem As String)
            mSystem = sSystem
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Modal OrElse Not f.Visible Then Continue For
                Dim fText = f.GetType.GetField("msgbox_text", NP)
                If fText IsNot Nothing Then Texts.Add(fText.GetValue(f))
                Dim c = f.Controls.Find("cobApplicationServer", True)
                If c.Length > 0 Then c(0).Text = mSystem
                f.DialogResult = DialogResult.OK
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mTimer.Dispose()
        End Sub
    End Class
End Class
