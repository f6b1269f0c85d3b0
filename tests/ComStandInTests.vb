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

    ''' <summary>
    ''' A SQLite file (the database stand-in's form of a data file) with the tables of sCreate and
    ''' the rows given as {table, value, value ...}.
    ''' </summary>
    Private Shared Sub NewDb(sFile As String, sCreate As String, ParamArray arrRows As Object()())
        DbStandIn.StandInHost.xRegister()
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, New Byte() {})
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sFile)
        db.CommandText = sCreate
        db.Exec()
        db.P8Connection.Open()
        For Each arrRow In arrRows
            Using cmd = db.P8Connection.CreateCommand()
                cmd.CommandText = "insert into " & arrRow(0) & " values(" & String.Join(",", Enumerable.Range(1, arrRow.Length - 1).Select(Function(i) "@p" & i)) & ")"
                For i = 1 To arrRow.Length - 1
                    Dim prm = cmd.CreateParameter()
                    prm.ParameterName = "@p" & i : prm.Value = arrRow(i)
                    cmd.Parameters.Add(prm)
                Next
                cmd.ExecuteNonQuery()
            End Using
        Next
        db.P8Connection.Close()
    End Sub

    ''' <summary>Opens the collector as App does, loads the data file and returns the years offered.</summary>
    Private Shared Function LoadedYears(t As Type, sFile As String) As String
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Using d As New p8FormTests.Dialogs
            ' Opening already loads with the empty path (an error box, closed here).
            Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(Path.GetDirectoryName(sFile), "out"))
            d.Texts.Clear()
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
            If Not Directory.EnumerateFileSystemEntries("C:").Any() Then Directory.Delete("C:")
        End Try
    End Sub

    <Fact>
    Public Sub AnTeAcc_YearsFromTheVoucherTablesOfTheAccessFile()
        ' Voucher tables 凭证分录<year>; a view of that name is no table and is left out.
        Dim sMdb = Path.Combine(mFolder, "ante.mdb")
        NewDb(sMdb, "create table 凭证分录2022(月 int); create table 凭证分录2023(月 int); create table 凭证分录0000(月 int);" &
            "create table kmb(kmdm text); create view 凭证分录2030 as select 1 as 月", {"凭证分录2022", 11}, {"凭证分录2023", 1})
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
        NewDb(sDb, "create table T000(MANDT text, MTEXT text, LOGSYS text); create table T004(MANDT text, KTOPL text, SAKLN text);" &
            "create table T001(MANDT text, BUKRS text, BUTXT text, KTOPL text, SPRAS text, WAERS text); create table T002(SPRAS text, LAISO text)",
            {"T000", "800", "生产", "P"}, {"T000", "100", "测试", "T"},
            {"T001", "800", "1000", "演示公司", "CN01", "1", "CNY"}, {"T001", "100", "2000", "测试公司", "CN02", "1", "CNY"},
            {"T004", "800", "CN01", "10"}, {"T004", "100", "CN02", "8"}, {"T002", "1", "ZH"}, {"T002", "E", "EN"})
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim d As New SapLogon("sapsys")
        Dim f As Form = p8FormTests.Start(GetType(p8SAP.frmSAPRFC), "Year", Path.Combine(mFolder, "out"))
        Try
            d.Texts.Clear()
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Equal({}, d.Texts)
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal({"800(生产)", "100(测试)"}, tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("1000(演示公司)/CN01", tv.Nodes(0).Nodes(0).Text & "/" & tv.Nodes(0).Nodes(0).Nodes(0).Text)
            Assert.Equal("sapsys", Find(f, "cobServer").Text)
        Finally
            d.Dispose()
            f.Dispose()
            File.Delete(sDb)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a text-standard file in the collector opened as App opens it; returns the tree's first
    ''' node, the years and the start periods offered, and any message. The collectors take the
    ''' file's folder up to its last "\", so the path is written with one (MONO_IOMAP).
    ''' </summary>
    Private Function LoadedTextFile(t As Type, sName As String, sText As String) As String
        Directory.CreateDirectory(mFolder)
        File.WriteAllText(Path.Combine(mFolder, sName), sText, Text.Encoding.Default)
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Using d As New p8FormTests.Dialogs
            Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(mFolder, "out"))
            d.Texts.Clear()
            Find(f, "cobServer").Text = mFolder & "\" & sName
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim tv As TreeView = Find(f, "TVItems")
            Dim s = If(tv.Nodes.Count > 0, tv.Nodes(0).Text, "") & "|" & String.Join(",", CType(Find(f, "cobYear"), ComboBox).Items.Cast(Of Object)) &
                "|" & String.Join(",", CType(Find(f, "cobBegPeriod"), ComboBox).Items.Cast(Of Object))
            f.Dispose()
            Return s & String.Join("", d.Texts.Select(Function(x) " [" & x & "]"))
        End Using
    End Function

    <Fact>
    Public Sub ShczTxt_LoadsTheAccountSetOfTheStandardFile()
        Dim sText = "[帐套]" & vbCrLf & "帐套名称=001" & vbCrLf & "单位名称=演示单位" & vbCrLf & "会计年度=2021" & vbCrLf
        Assert.Equal("演示单位|2021|1,2,3,4,5,6,7,8,9,10,11,12", LoadedTextFile(GetType(p8Standard.ShczTxtForm), "shcz.txt", sText))
    End Sub

    <Fact>
    Public Sub ShczTxt_FileWithNoSectionHeaderIsNotTheStandardFile()
        Dim sText = "帐套名称=001" & vbCrLf & "单位名称=演示单位" & vbCrLf
        Assert.Equal("|| [未找到上海市财政标准txt配置文件]", LoadedTextFile(GetType(p8Standard.ShczTxtForm), "shcz.txt", sText))
    End Sub

    <Fact>
    Public Sub Standard98001_LoadsTheAccountSetAndThePeriodsFromItsCalendar()
        ' Periods flagged 1 from the first period on or after 启用会计期 are offered.
        Dim sText = "[账套]" & vbCrLf & "帐套名称=001" & vbCrLf & "单位名称=演示单位" & vbCrLf & "会计年度=2021" & vbCrLf & "启用会计期=202103" & vbCrLf &
            "[会计月历]" & vbCrLf & "期间数=5" & vbCrLf & "期间1=1,20210101,20210131,1" & vbCrLf & "期间2=2,20210201,20210228,1" & vbCrLf &
            "期间3=3,20210301,20210331,1" & vbCrLf & "期间4=4,20210401,20210430,1" & vbCrLf & "期间5=5,20210501,20210531,0" & vbCrLf
        Assert.Equal("演示单位|2021|3,4", LoadedTextFile(GetType(p8Standard.frmStandard98001), "format.ini", sText))
    End Sub

    <Fact>
    Public Sub GSSMtxt_LoadsTheAccountSetsFromTheTextFolder()
        ' The text driver reads DZZB.txt through the schema.ini that the collector writes from
        ' GSSM.TXT: tab-delimited, no header row, UTF-16 (Characterset=unicode).
        DbStandIn.StandInHost.xRegister()
        Directory.CreateDirectory(mFolder)
        File.WriteAllText(Path.Combine(mFolder, "DZZB.txt"), "002" & vbTab & "第二账簿" & vbTab & "二号单位" & vbTab & "2022" & vbCrLf &
            "001" & vbTab & "演示账簿" & vbTab & "演示单位" & vbTab & "2021" & vbCrLf, Text.Encoding.Unicode)
        Dim sText = "[电子账簿]" & vbCrLf & "DZZB.txt" & vbCrLf & "电子账簿编号,C,30" & vbCrLf & "电子账簿名称,C,60" & vbCrLf & "会计核算单位,C,60" & vbCrLf & "年度,C,4" & vbCrLf
        ' "order by 1" puts 001 first; its year gives the periods.
        Assert.Equal("演示账簿|2021|1,2,3,4,5,6,7,8,9,10,11,12", LoadedTextFile(GetType(p8Standard.frmGSSMtxt), "GSSM.TXT", sText))
        Assert.False(File.Exists(Path.Combine(mFolder, "schema.ini")))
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
