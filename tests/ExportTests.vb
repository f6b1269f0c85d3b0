Imports System.IO
Imports CommLib
Imports CommLib.DBExpand
Imports Xunit

''' <summary>
''' The collect jobs end to end: one collector of each database kind, created and started as App
''' starts it (behind the licence check), reads its package's data from a small SQLite file in that
''' package's own schema through the database stand-in and exports; the package in the export
''' folder (&lt;company&gt;\&lt;year&gt;.dat) holds the input's rows in its Account, Balance and
''' Voucher files, and Export.log tells of the export.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    Private mFolder As String = Path.Combine(Path.GetTempPath, "ExportTests" & Guid.NewGuid.ToString("N"))
    Private mServerFiles As New List(Of String)
    ' Server names of this test's own (bin/ and its stand-in data folder may be shared by other runs).
    Private mServer As String = "exp" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Public Sub New()
        DbStandIn.StandInHost.xRegister()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In mServerFiles
            File.Delete(s)
        Next
        If Directory.Exists(Path.Combine(DbStandIn.StandInSource.xDataFolder(), mServer)) Then Directory.Delete(Path.Combine(DbStandIn.StandInSource.xDataFolder(), mServer))
        Directory.Delete(mFolder, True)
    End Sub

    Private Shared Function Find(f As Form, sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    ''' <summary>A SQLite file made from the SQL (the input a test makes for its collector).</summary>
    Private Function MakeDb(sFile As String, sSql As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, New Byte() {})
        Dim db As New P8Client(eDataBaseType.eDB_Access)
        db.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sFile)
        db.CommandText = sSql
        db.Exec()
        db.DisposeCon()
        Return sFile
    End Function

    ''' <summary>A server's database file in the stand-in's data folder (bin/StandInTestData).</summary>
    Private Function MakeServerDb(sName As String, sSql As String) As String
        Dim sFile = Path.Combine(DbStandIn.StandInSource.xDataFolder(), sName)
        mServerFiles.Add(sFile)
        Return MakeDb(sFile, sSql)
    End Function

    ''' <summary>
    ''' Drives the collector as a user does: the tab (Nothing = the one it opens on), the server or
    ''' file box, the login, 装载账套, the first account set checked, 导出, and waits for the log
    ''' window; returns the files of the package (their lines as the export wrote them, exchanged
    ''' back) and Export.log.
    ''' </summary>
    Private Function Export(t As Type, sTab As String, sServer As String, Optional sUid As String = "", Optional sPwd As String = "", Optional bSelect As Boolean = False) As Dictionary(Of String, String())
        Dim sOut = Path.Combine(mFolder, "out")
        Dim f As Form = p8FormTests.Start(t, "Year", sOut)
        Using d As New p8FormTests.Dialogs
            If sTab IsNot Nothing Then
                Dim ts As ToolStrip = Find(f, "tsTab")
                GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                    .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items(sTab))})
            End If
            Find(f, "cobServer").Text = sServer
            If sUid <> "" Then Find(f, "txtUID").Text = sUid
            If sPwd <> "" Then Find(f, "txtPWD").Text = sPwd
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(0)
            Do While n.Nodes.Count > 0
                n = n.Nodes(0)
            Loop
            ' A click on the set (the tree's AfterSelect) where loading selects none.
            If bSelect Then n.TreeView.SelectedNode = n
            ' Ticked as a click on its box ticks it: the form ticks its parents too (two-level trees).
            n.Checked = True
            CType(f, p8Form.frmP8Form).TVItems_AfterCheck(n.TreeView, New TreeViewEventArgs(n, TreeViewAction.ByMouse))
            For Each s In {"chkExportInfo_Inv", "chkExportInfo_Wag", "chkExportInfo_FA"}
                CType(Find(f, s), CheckBox).Checked = False
            Next
            CType(Find(f, "btnTran"), Button).PerformClick()
            Dim t0 = Date.Now
            Do Until d.Shown.Contains("frmLog") OrElse (Date.Now - t0).TotalSeconds > 60
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.Empty(d.Texts.Where(Function(s) s <> "是否确认开始导出数据?"))
        End Using
        f.Dispose()
        Dim files As New Dictionary(Of String, String())
        files("Export.log") = File.ReadAllLines(Path.Combine(sOut, "Export.log"), Text.Encoding.Default)
        For Each sDat In Directory.GetFiles(sOut, "*.dat", SearchOption.AllDirectories)
            files("dat") = {sDat.Substring(sOut.Length + 1).Replace("\", "/")}
            Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(sDat)
                zf.Password = "SuperStar"
                For Each e As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                    Dim sTmp = Path.Combine(mFolder, e.Name)
                    Using fs = File.Create(sTmp)
                        zf.GetInputStream(e).CopyTo(fs)
                    End Using
                    If e.Name <> "Export.log" Then clsComm.DoExchange(sTmp)
                    files(Path.GetFileNameWithoutExtension(e.Name)) = File.ReadAllLines(sTmp, Text.Encoding.Default)
                Next
            End Using
        Next
        Return files
    End Function

    ''' <summary>The given columns of each line, "|" between columns and ";" between lines.</summary>
    Private Shared Function Cols(lines() As String, ParamArray idx() As Integer) As String
        Return String.Join(";", lines.Select(Function(l) String.Join("|", idx.Select(Function(i) l.Split(vbTab)(i)))))
    End Function

    ''' <summary>What every package holds, as the export writes it.</summary>
    Private Shared Sub AssertPackage(files As Dictionary(Of String, String()), sDat As String)
        Assert.Equal(sDat, files("dat")(0))
        For Each s In {"MainDefine", "FinDefine", "Period", "Account", "Balance", "Voucher"}
            Assert.True(files.ContainsKey(s), s)
        Next
        Assert.Contains("[版本]", files("MainDefine"))
        Assert.Contains("导出数据成功!", files("Export.log"))
    End Sub

    <Fact>
    Public Sub Oracle_ExportsTheLoginsSchema()
        MakeServerDb(mServer & "_1521.db",
            "create table ZW_KM(useyear int, kmnumber text, longname text, kmtype int, remaindir int);" &
            "insert into ZW_KM values(2020,'1001','现金',1,1),(2020,'2202','应付账款',2,-1);" &
            "create table ZW_ACC_CUTDATE(useyear int, usemonth int, kmnumber text, begmondebit real, begmonlender real, begmondebitqty real, begmonlenderqty real);" &
            "insert into ZW_ACC_CUTDATE values(2020,1,'1001',500,0,0,0),(2020,1,'2202',0,300,0,0);" &
            "create table ZW_ACCOUNT(useyear int, usemonth int, credate text, certtype text, certseq int, detailcertnumber text, summary text, debit real, lender real, debitqty real, lenderqty real, inputmanname text);" &
            "insert into ZW_ACCOUNT values(2020,1,'2020-01-15','记',1,'1001','购货',null,200,0,0,'张三'),(2020,1,'2020-01-15','记',1,'2202','购货',200,null,0,0,'张三');")
        ' A TNS name: CommLib adds the default port, the stand-in reads <tns>_1521.db as the login's schema.
        Dim files = Export(GetType(pelroLix.VelvevikOracleForm), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "ZW/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1|1001|购货|0|200;2020-01-15|1|2202|购货|200|0", Cols(files("Voucher"), 1, 4, 6, 13, 14, 15))
        Assert.Contains("导出会计凭证记录数: 2", files("Export.log"))
    End Sub

    <Fact>
    Public Sub Access_ExportsTheDataFile()
        Dim sFile = MakeDb(Path.Combine(mFolder, "demo.efd"),
            "create table aGlPeriod(dtmStartDate text); insert into aGlPeriod values('2020-01-01'),('2020-02-01');" &
            "create table aGLCode(strCode text, strCodeName text, intCodeClassID int, fProperty int, dblYearInitial real);" &
            "insert into aGLCode values('1001','现金',1,1,500),('2202','应付账款',2,0,300);" &
            "create table aGLSummary(strAccountID text, dblInitialBalance real, dtmperiodstartdate text);" &
            "insert into aGLSummary values('1001',500,'2020-01-01'),('2202',300,'2020-01-01');" &
            "create table aGLJournal(strJournalID text, dtmDate text, dtmRST text, intAttachVoucherNumber int, strDocMaker text);" &
            "insert into aGLJournal values('J001','2020-01-15','2020-01-15',1,'张三');" &
            "create table aGLJournalDetail(strJournalID text, strAccountID text, strDigest text, dblDebit real, dblCredit real);" &
            "insert into aGLJournalDetail values('J001','1001','购货',0,200),('J001','2202','购货',200,0);")
        ' The data tab (手工采集): the data file itself is the account set.
        Dim files = Export(GetType(p8RalvaNor.frmYZAcc), "tsItemhand", sFile)
        AssertPackage(files, "demo/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|J001|1001|购货|0|200;2020-01-15|J001|2202|购货|200|0", Cols(files("Voucher"), 1, 4, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub AnyWhere_StartsTheEngineAndExportsTheDataFile()
        Dim sFile = MakeDb(Path.Combine(mFolder, "quicc_1.DB"),
            "create table fzhsk(fzbz text, fzmc text); insert into fzhsk values('bm','部门');" &
            "create table fzdmk(fzbz text, fzdm text, fzmc text); insert into fzdmk values('bm','01','财务部');" &
            "create table kmk(kmdm text, kmmc text, km int, yefx text, fzbz text);" &
            "insert into kmk values('1001','现金',1,'0',''),('2202','应付账款',2,'1','*bm*');" &
            "create table yek(year int, month int, kmdm text, qcye real, qcysl real, jje real, dje real, ssl real, fsl real, fzbz text, fzdm text);" &
            "insert into yek values(2020,1,'1001',500,0,0,200,0,0,'',''),(2020,1,'2202',-300,0,200,0,0,0,'bm','01'),(2020,2,'1001',300,0,0,0,0,0,'','');" &
            "create table pzlk(pzlh int, pzlmc text); insert into pzlk values(1,'记');" &
            "create table pzk(kjyear int, kjmonth int, rq text, pzlh int, pzh int, fjs int, kmdm text, fzdm text, zy text, jje real, dje real, sl real, lry text, row_sort int);" &
            "insert into pzk values(2020,1,'2020-01-15',1,1,1,'1001','','购货',0,200,0,'张三',1),(2020,1,'2020-01-15',1,1,1,'2202','*bm-01*','购货',200,0,0,'张三',2);")
        ' Through ODBC: p8Form starts Support\Anywhere\dbeng9.exe on the file (the engine stand-in).
        Dim files = Export(GetType(p8RalvaNor.frmGXAny), "tsItemhand", sFile)
        AssertPackage(files, "quicc_1/2020.dat")
        Assert.Equal("1001|现金|0|;2202|应付账款|1|bm", Cols(files("Account"), 0, 1, 4, 5))
        Assert.Equal("1001||500;2202|01|-300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|记|1001||0|200;2020-01-15|记|2202|01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheYearDatabaseOfTheAccountSet()
        MakeServerDb(mServer & "/TySystem.db",
            "create table HDSystem_DataBases(Number text, CountingRoomName text, DataBasesName text); insert into HDSystem_DataBases values('001','演示单位','ly001');" &
            "create table AccountYear(Number text, KjYear int, databasesname text); insert into AccountYear values('001',2020,'ly0012020');")
        MakeServerDb(mServer & "/ly0012020.db",
            "create table Cwzz_AccCode(Ccode text, Cname text, BalanceOri text, ParentCode text, CodeLevel int, EndFlag int);" &
            "insert into Cwzz_AccCode values('1001','现金','借','',1,1),('2202','应付账款','贷','',1,1);" &
            "create table Cwzz_AccSum(Ccode text, Year int, Period int, Ycye real);" &
            "insert into Cwzz_AccSum values('1001',2020,1,500),('2202',2020,1,300);" &
            "create table Cwzz_AccVouchMain(VouchId int, Year int, Ddate text, Period int, VouchNo int, Doc int);" &
            "insert into Cwzz_AccVouchMain values(1,2020,'2020-01-15',1,1,1);" &
            "create table Cwzz_AccVouchSub(VouchId int, Ccode text, Digest text, Jfje real, Dfje real, Jfsl real, Dfsl real);" &
            "insert into Cwzz_AccVouchSub values(1,'1001','购货',0,200,0,0),(1,'2202','购货',200,0,0,0);")
        ' The catalogue TySystem names the year's database (<server>/ly0012020.db).
        Dim files = Export(GetType(p8RalvaNor.frmLYSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记账凭证|1001|购货|0|200;2020-01-15|记账凭证|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
        ' Its account query is SQL Server's own (CONVERT(int, LEFT(...)), ISNULL, CHARINDEX, REVERSE).
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
    End Sub

    <Fact>
    Public Sub FoxPro_ExportsTheYearFolderOfTheDataFolder()
        Dim sDir = Path.Combine(mFolder, "ZT001")
        MakeDb(Path.Combine(sDir, "2020", "uf.db"),
            "create table za20(科目编码 text, 科目名称 text, 中性 text, 类型 text, 帐类 text);" &
            "insert into za20 values('1001','现金','资产','占用',''),('2202','应付账款','负债','来源','B');" &
            "create table zb20(科目编码 text, 年初 real); insert into zb20 values('1001',500),('2202',300);" &
            "create table sb20(科目编码 text, 年初 real); insert into sb20 values('1001',0),('2202',0);" &
            "create table bb20(科目编码 text, 往来 text, 年初 real); insert into bb20 values('2202','C01',300);" &
            "create table MB20(往来单位 text); insert into MB20 values('C01');" &
            "create table zl20(类别 text, 类别名 text); insert into zl20 values('1','记');" &
            "create table zh20(月 text, 日 text, 期间 int, 类别 text, 凭证号 int, 单据 int, 科目编码 text, 往来 text, 摘要 text, 方向 int, 金额 real, 数量 real, 制单 text, 行号 int);" &
            "insert into zh20 values('01','15',1,'1',1,1,'1001','','购货',1,200,0,'张三',1),('01','15',1,'1',1,1,'2202','C01','购货',0,200,0,'张三',2);")
        ' The data tab: a folder whose year folders (2020) hold the year's tables.
        Dim files = Export(GetType(jaldaRa.frm6xDBF), "tsItemhand", sDir)
        AssertPackage(files, "ZT001/2020.dat")
        Assert.Equal("1001|现金|1|1|0;2202|应付账款|2|-1|1", Cols(files("Account"), 0, 1, 2, 3, 4))
        Assert.Equal("1001||500;2202||300;2202|C01|300", Cols(files("Balance"), 0, 1, 7))
        ' The date is built with + between strings, which SQLite adds as numbers: it stays empty.
        Assert.Equal("|记|1001||0|200;|记|2202|C01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub Paradox_ExportsTheDataFolder()
        Dim sDir = Path.Combine(mFolder, "ZW0001")
        MakeDb(Path.Combine(sDir, "bj.db"),
            "create table KMZD2020(HEADCODE text, HEADNAME text, ITEMTYPE int, REMAIN_D text);" &
            "insert into KMZD2020 values('1001','现金',1,'D'),('2202','应付账款',2,'C');" &
            "create table ZWYE2020(HEADCODE text, ATTRIB int, VALUE real, YEMONTH text);" &
            "insert into ZWYE2020 values('1001',0,500,'00'),('2202',1,300,'00');" &
            "create table PZFL2020(VOUCHER_T text, VOUCHER_NAME text); insert into PZFL2020 values('1','记');" &
            "create table CKV2020(PZMONTH text, PZDAY text, VOUCHER_T text, VOUCHER_N int, ATTEST_N int, HEADCODE text, ABSTRACT text, AMOUNT_D_C text, AMOUNT_M real, QUANTITY real, MARK_C text, V_ROW int);" &
            "insert into CKV2020 values('01','15','1',1,1,'1001','购货','C',200,0,'张三',1),('01','15','1',1,1,'2202','购货','D',200,0,'张三',2);")
        ' The folder's CFG<year>.BJ files give the years.
        File.WriteAllBytes(Path.Combine(sDir, "CFG2020.BJ"), New Byte() {})
        Dim files = Export(GetType(pelroLix.frmBJ6xPDX), "tsItemhand", sDir)
        AssertPackage(files, "ZW0001/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("|记|1001|购货|0|200;|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Text_ExportsTheFilesTheDescriptorNames()
        Dim sDir = Path.Combine(mFolder, "GB")
        Directory.CreateDirectory(sDir)
        File.WriteAllText(Path.Combine(sDir, "FORMAT.INI"), String.Join(vbCrLf,
            "[账套]", "帐套号=001", "单位名称=演示单位", "会计年度=2020", "启用会计期=2020-01-01",
            "[会计月历]", "期间数=2", "期间1=1,2020-01-01,2020-01-31,1", "期间2=2,2020-02-01,2020-02-29,1",
            "[科目]", "文件名=km.txt", "字段01=科目代码,0", "字段02=科目名称,1", "字段03=科目类别,2", "字段04=借贷方向,3",
            "[余额]", "文件名=ye.txt", "字段01=科目代码,0", "字段02=,1",
            "[凭证]", "文件名=pz.txt", "字段01=凭证日期,0", "字段02=期间,1", "字段03=凭证字,2", "字段04=凭证号,3", "字段05=附单据数,4",
            "字段06=科目代码,5", "字段07=摘要,6", "字段08=借方金额,7", "字段09=贷方金额,8", "字段10=制单人,9") & vbCrLf, Text.Encoding.Default)
        ' Tab-separated files, each with a heading line.
        File.WriteAllText(Path.Combine(sDir, "km.txt"), "代码	名称	类别	方向" & vbCrLf & "1001	现金	1	1" & vbCrLf & "2202	应付账款	2	-1" & vbCrLf, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "ye.txt"), "代码	余额" & vbCrLf & "1001	500" & vbCrLf & "2202	-300" & vbCrLf, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "pz.txt"), "日期	期间	字	号	附	科目	摘要	借	贷	人" & vbCrLf &
            "2020-01-15	1	记	1	1	1001	购货	0	200	张三" & vbCrLf & "2020-01-15	1	记	1	1	2202	购货	200	0	张三" & vbCrLf, Text.Encoding.Default)
        Dim files = Export(GetType(p8Standard.frmNational), Nothing, Path.Combine(sDir, "FORMAT.INI"), bSelect:=True)
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub InterBase_ExportsTheDataFile()
        Dim sFile = MakeDb(Path.Combine(mFolder, "demo.ib"),
            "create table PERIOD(I_YEAR int); insert into PERIOD values(2020);" &
            "create table SUBJECT(I_KMNO text, I_KMNAME text, I_JD text); insert into SUBJECT values('1001','现金','借'),('2202','应付账款','贷');" &
            "create table BG(I_KMNO text, I_L real, I_JD text, I_PERIOD text); insert into BG values('1001',500,'借','1'),('2202',300,'贷','1');" &
            "create table PZH(I_PZH int, I_PERIOD int, I_DATE text, I_MAKE text); insert into PZH values(1,1,'2020-01-15','张三');" &
            "create table PZ(I_PZH int, I_PERIOD int, I_KMNO text, I_MEM text, I_J real, I_D real); insert into PZ values(1,1,'1001','购货',0,200),(1,1,'2202','购货',200,0);")
        Dim files = Export(GetType(p8RalvaNor.LedgerExportForm2), "tsItemhand", sFile)
        AssertPackage(files, "demo/2020.dat")
        Assert.Equal("1001|现金|1;2202|应付账款|-1", Cols(files("Account"), 0, 1, 3))
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
        ' Its balance query names I_JD of both joined tables unqualified, which the old engine let
        ' pass and SQLite refuses.
        Assert.Empty(files("Balance"))
        Assert.Contains("ambiguous column name: I_JD", files("Export.log"))
    End Sub

    <Fact>
    Public Sub TextBackup_UnpacksTheTablesAndExports()
        ' A year's backup: the header ZWDATA<year>.VAL and each table a tab-separated text packed by
        ' `compress -b 15` into <table>.tx_, which the form unpacks through GrandZip.dll (the stand-in).
        Dim sDir = Path.Combine(mFolder, "备份")
        Directory.CreateDirectory(sDir)
        File.WriteAllLines(Path.Combine(sDir, "ZWDATA2019.VAL"), {"001", "演示单位 2019", "6.0", "Message = 年度备份"}, Text.Encoding.Default)
        Dim tables As New Dictionary(Of String, String) From {
            {"km", "1001	现金	1	1	1		0	0	0" & vbCrLf & "2202	应付账款	2	1	2		0	0	0"}, {"z_proj", ""}, {"z_projkm", ""}}
        For i = 1 To 12
            tables("z_pz" & i.ToString("00")) = ""
        Next
        For Each kv In tables
            File.WriteAllText(Path.Combine(sDir, kv.Key), kv.Value, Text.Encoding.Default)
        Next
        Process.Start(New ProcessStartInfo("compress", "-b 15 -f " & String.Join(" ", tables.Keys)) With {.WorkingDirectory = sDir, .UseShellExecute = False}).WaitForExit()
        For Each s In tables.Keys
            File.Move(Path.Combine(sDir, s & ".Z"), Path.Combine(sDir, s & ".tx_"))
        Next
        Dim files = Export(GetType(p8Grand.frmNGAcctBak), Nothing, sDir & "\ZWDATA2019.VAL")
        AssertPackage(files, "演示单位/2019.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        ' Its balance query's Jet IIF(ISNULL(x),0,x) is a syntax error to SQLite, and its voucher query
        ' names the twelve months' tables: the database stand-in attaches ten text files at most.
        Assert.Empty(files("Balance"))
        Assert.Contains("near ""ISNULL"": syntax error", files("Export.log"))
        Assert.Empty(files("Voucher"))
        Assert.Contains("no such table: Z_PZ12.CSV", files("Export.log"))
    End Sub

    <Fact>
    Public Sub Db2_ListsTheDatabaseAndExportsTheCompany()
        ' JDE's tables in the database the form connects to (master), read as that schema's tables.
        MakeServerDb(mServer & "/master.db",
            "create table F0010(CCCO text, CCNAME text, CCDFYJ int); insert into F0010 values('00001','演示公司',120001);" &
            "create table F0901(GMCO text, GMAID text, GMMCU text, GMOBJ text, GMSUB text, GMDL01 text);" &
            "insert into F0901 values('00001','1','       100','1001','01','现金'),('00001','2','       100','2202','01','应付账款');" &
            "create table F0902(GBAID text, GBCO text, GBFY int, GBLT text, GBAPYC real);" &
            "insert into F0902 values('1','00001',20,'AA',50000),('2','00001',20,'AA',-30000);" &
            "create table F0006(MCMCU text, MCDC text, MCCO text, MCSTYL text); insert into F0006 values('       100','总部','00001','BS');" &
            "create table F0911(GLCO text, GLDGJ int, GLDOC int, GLJELN int, GLOBJ text, GLSUB text, GLMCU text, GLEXA text, GLEXR text, GLAA real, GLU real, GLUSER text, GLFY int, GLCTRY int, GLPN int, GLLT text);" &
            "insert into F0911 values('00001',120015,1,1,'1001','01','       100','购货','',20000,0,'ZHANG',20,20,1,'AA'),('00001',120015,1,2,'2202','01','       100','购货','',-20000,0,'ZHANG',20,20,1,'AA');")
        ' The DB2 tab lists the databases through DBExpand.xSQL_FindDB; the company is the tree's leaf.
        Dim files = Export(GetType(p8SAP.frmJDESQL), "tsItemDB2", mServer, "db2admin", "db2admin")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001.01|现金;2202.01|应付账款", Cols(files("Account"), 0, 1))
        Assert.Equal("1001||500;1001.01||500;1001.01|100|500;2202||-300;2202.01||-300;2202.01|100|-300", Cols(files("Balance"), 0, 1, 7))
        ' The date is DB2's TO_DATE(...) + days of the Julian date 120015.
        Assert.Equal("2020-01-15|1001.01|100|购货|200|0;2020-01-15|2202.01|100|购货|0|200", Cols(files("Voucher"), 1, 6, 7, 13, 14, 15))
    End Sub
End Class
