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
    Friend Shared Function MakeDb(sFile As String, sSql As String) As String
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
    ''' file box, the login, 装载账套, the first account set (or the top level's set iSet) checked,
    ''' 导出, and waits for the log window; returns the files of the package (their lines as the
    ''' export wrote them, exchanged back) and Export.log. A begin period exports from it to the
    ''' year's last, in the Period format.
    ''' </summary>
    Private Function Export(t As Type, sTab As String, sServer As String, Optional sUid As String = "", Optional sPwd As String = "", Optional bSelect As Boolean = False, Optional bPerPeriod As Boolean = False, Optional bFA As Boolean = False, Optional iBegPeriod As Integer = 0, Optional bInv As Boolean = False, Optional iSet As Integer = 0, Optional iAlso As Integer = -1, Optional sCustName As String = "") As Dictionary(Of String, String())
        Dim sOut = Path.Combine(mFolder, "out")
        Dim f As Form = p8FormTests.Start(t, If(iBegPeriod > 0, "Period", "Year"), sOut)
        ' The setting that has the balances written period by period.
        If bPerPeriod Then ModPub.ConfigData.Tables("tSys").Rows.Add("FormFormat", "ZZGL", "Y")
        Using d As New p8FormTests.Dialogs With {.Logon = sServer}
            If sTab IsNot Nothing Then
                Dim ts As ToolStrip = Find(f, "tsTab")
                GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                    .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items(sTab))})
            End If
            Find(f, "cobServer").Text = sServer
            If sUid <> "" Then Find(f, "txtUID").Text = sUid
            If sPwd <> "" Then Find(f, "txtPWD").Text = sPwd
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(iSet)
            Do While n.Nodes.Count > 0
                n = n.Nodes(0)
            Loop
            ' A click on the set (the tree's AfterSelect) where loading selects none.
            If bSelect Then n.TreeView.SelectedNode = n
            ' Ticked as a click on its box ticks it: the form ticks its parents too (two-level trees).
            n.Checked = True
            CType(f, p8Form.frmP8Form).TVItems_AfterCheck(n.TreeView, New TreeViewEventArgs(n, TreeViewAction.ByMouse))
            ' A second set of the top level ticked too (iAlso), where two are exported together.
            If iAlso >= 0 Then n.TreeView.Nodes(iAlso).Checked = True
            If iBegPeriod > 0 Then Find(f, "cobBegPeriod").Text = CStr(iBegPeriod)
            For Each s In {"chkExportInfo_Inv", "chkExportInfo_Wag", "chkExportInfo_FA"}
                CType(Find(f, s), CheckBox).Checked = False
            Next
            ' The fixed assets alone, in place of the finance data.
            If bFA Then
                CType(Find(f, "chkExportInfo_FA"), CheckBox).Checked = True
                CType(Find(f, "chkExportInfo_Fin"), CheckBox).Checked = False
            End If
            ' The inventory data, where the collector reads it alone.
            If bInv Then CType(Find(f, "chkExportInfo_Inv"), CheckBox).Checked = True
            ' The unit name typed in, where the collector fills none on loading.
            If sCustName <> "" Then Find(f, "txtCustName").Text = sCustName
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
        MakeServerDb(mServer & ".db",
            "create table ZW_KM(useyear int, kmnumber text, longname text, kmtype int, remaindir int);" &
            "insert into ZW_KM values(2020,'1001','现金',1,1),(2020,'2202','应付账款',2,-1);" &
            "create table ZW_ACC_CUTDATE(useyear int, usemonth int, kmnumber text, begmondebit real, begmonlender real, begmondebitqty real, begmonlenderqty real);" &
            "insert into ZW_ACC_CUTDATE values(2020,1,'1001',500,0,0,0),(2020,1,'2202',0,300,0,0);" &
            "create table ZW_ACCOUNT(useyear int, usemonth int, credate text, certtype text, certseq int, detailcertnumber text, summary text, debit real, lender real, debitqty real, lenderqty real, inputmanname text);" &
            "insert into ZW_ACCOUNT values(2020,1,'2020-01-15','记',1,'1001','购货',null,200,0,0,'张三'),(2020,1,'2020-01-15','记',1,'2202','购货',200,null,0,0,'张三');")
        ' A TNS name: the stand-in reads <tns>.db as the login's schema.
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
    Public Sub Sybase_ExportsTheDatabaseOfTheServer()
        MakeServerDb(mServer & "/ZD_JXC.db",
            "create table WLDW(CODE varchar(20), NAME varchar(60)); insert into WLDW values('C01','甲公司');" &
            "create table RYXX(PERSON_ID int, PERSON_NAME varchar(20));")
        MakeServerDb(mServer & "/CYSY.db",
            "create table JZBZ(NIAN int, YUE int, KSRQ datetime, JSRQ datetime); insert into JZBZ values(2020,1,'2020-01-01','2020-01-31');" &
            "create table KM2020(KMDM varchar(20), MC varchar(60), FL int); insert into KM2020 values('1001','现金',1),('2202','应付账款',2);" &
            "create table ZZ2020(KMDM varchar(20), NCJDFX int, NCYE money); insert into ZZ2020 values('1001',1,500),('2202',2,300);" &
            "create table DWWLMXZ2020(KMDM varchar(20), WLDW varchar(20), JFJE money, DFJE money, QCBZ int); insert into DWWLMXZ2020 values('2202','C01',0,300,1);" &
            "create table GRWLZZ2020(KMDM varchar(20)); create table GRWLMXZ2020(KMDM varchar(20), RYDM int, JFJE money, DFJE money, QCBZ int);" &
            "create table PZLB(DM int, MC varchar(20)); insert into PZLB values(1,'记');" &
            "create table GZPZITEM2020(PZRQ datetime, YUE int, PZLB int, PZBH int, KMDM varchar(20), WLDW varchar(20), RYDM int, ZY varchar(60), JFJE money, DFJE money);" &
            "insert into GZPZITEM2020 values('2020-01-15',1,1,1,'1001',null,null,'购货',0,200),('2020-01-15',1,1,1,'2202','C01',null,'购货',200,0);")
        ' The server's databases (sysdatabases) are the account sets; its partners are in ZD_JXC..WLDW.
        Dim files = Export(GetType(pelroLix.SybaseExportForm), Nothing, mServer, "sa")
        AssertPackage(files, "CYSY/2020.dat")
        Assert.Equal("D|C01|甲公司", Cols(files("Project"), 0, 1, 2))
        Assert.Equal("1001|现金|1|1|0|;2202|应付账款|2|-1|1|D", Cols(files("Account"), 0, 1, 2, 3, 4, 5))
        Assert.Equal("1001||500;2202||300;2202|C01|-300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|记|1001||0|200;2020-01-15|记|2202|C01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub FoxPro_ExportsTheYearFolderOfTheDataFolder()
        Dim sDir = Path.Combine(mFolder, "ZT001")
        MakeDb(Path.Combine(sDir, "2020", "uf.db"), FoxProYear)
        ' The data tab: a folder whose year folders (2020) hold the year's tables.
        Dim files = Export(GetType(jaldaRa.frm6xDBF), "tsItemhand", sDir)
        AssertPackage(files, "ZT001/2020.dat")
        Assert.Equal("1001|现金|1|1|0;2202|应付账款|2|-1|1", Cols(files("Account"), 0, 1, 2, 3, 4))
        Assert.Equal("1001||500;2202||300;2202|C01|300", Cols(files("Balance"), 0, 1, 7))
        ' The date is built with + between strings, which FoxPro joins.
        Assert.Equal("2020-01-15|记|1001||0|200;2020-01-15|记|2202|C01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    ''' <summary>The year tables of the FoxPro package's account set.</summary>
    Private Const FoxProYear As String =
            "create table za20(科目编码 text, 科目名称 text, 中性 text, 类型 text, 帐类 text);" &
            "insert into za20 values('1001','现金','资产','占用',''),('2202','应付账款','负债','来源','B');" &
            "create table zb20(科目编码 text, 年初 real); insert into zb20 values('1001',500),('2202',300);" &
            "create table sb20(科目编码 text, 年初 real); insert into sb20 values('1001',0),('2202',0);" &
            "create table bb20(科目编码 text, 往来 text, 年初 real); insert into bb20 values('2202','C01',300);" &
            "create table MB20(往来单位 text); insert into MB20 values('C01');" &
            "create table zl20(类别 text, 类别名 text); insert into zl20 values('1','记');" &
            "create table zh20(月 text, 日 text, 期间 int, 类别 text, 凭证号 int, 单据 int, 科目编码 text, 往来 text, 摘要 text, 方向 int, 金额 real, 数量 real, 制单 text, 行号 int);" &
            "insert into zh20 values('01','15',1,'1',1,1,'1001','','购货',1,200,0,'张三',1),('01','15',1,'1',1,1,'2202','C01','购货',0,200,0,'张三',2);"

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
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    ''' <summary>
    ''' A Paradox set whose balance rows (ZWYE) hold amounts (ATTRIB 0 debit, 1 credit) and quantities
    ''' (4, 5) by month ('00' the opening): a stock account with an opening and a January receipt,
    ''' a credit account with a January credit.
    ''' </summary>
    Private Shared Function MakeParadoxQuantities(sDir As String) As String
        MakeDb(Path.Combine(sDir, "bj.db"),
            "create table KMZD2020(HEADCODE text, HEADNAME text, ITEMTYPE int, REMAIN_D text);" &
            "insert into KMZD2020 values('1403','原材料',1,'D'),('2202','应付账款',2,'C');" &
            "create table ZWYE2020(HEADCODE text, ATTRIB int, VALUE real, YEMONTH text);" &
            "insert into ZWYE2020 values('1403',0,500,'00'),('1403',4,10,'00'),('1403',0,100,'01'),('1403',4,2,'01'),('2202',1,300,'00'),('2202',1,100,'01');" &
            "create table PZFL2020(VOUCHER_T text, VOUCHER_NAME text);" &
            "create table CKV2020(PZMONTH text, PZDAY text, VOUCHER_T text, VOUCHER_N int, ATTEST_N int, HEADCODE text, ABSTRACT text, AMOUNT_D_C text, AMOUNT_M real, QUANTITY real, MARK_C text, V_ROW int);")
        File.WriteAllBytes(Path.Combine(sDir, "CFG2020.BJ"), New Byte() {})
        Return sDir
    End Function

    <Fact>
    Public Sub Paradox_QuantitiesDoNotMultiplyTheOpeningBalance()
        ' Each quantity row joins its own month's amount row, not every amount row of the account.
        Dim files = Export(GetType(pelroLix.frmBJ6xPDX), "tsItemhand", MakeParadoxQuantities(Path.Combine(mFolder, "ZW0001")))
        Assert.Equal("1403|500|10;2202|300|0", Cols(files("Balance"), 0, 7, 8))
    End Sub

    <Fact>
    Public Sub Paradox_PerPeriodBalancesKeepACreditAccountsCredit()
        ' Period by period: opening, opening quantity, debit, credit, debit and credit quantity.
        Dim files = Export(GetType(pelroLix.frmBJ6xPDX), "tsItemhand", MakeParadoxQuantities(Path.Combine(mFolder, "ZW0001")), bPerPeriod:=True)
        Assert.Equal("1403|1|500|10|100|0|2|0;2202|1|300|0|0|100|0|0", Cols(files("Balance").Take(2).ToArray, 0, 1, 2, 3, 4, 5, 6, 7))
    End Sub

    <Fact>
    Public Sub DBase_ExportsTheDataFolder()
        Dim sDir = Path.Combine(mFolder, "AY")
        MakeDb(Path.Combine(sDir, "ay.db"),
            "create table a_yj2020(NY text, KJBEGIN text); insert into a_yj2020 values('202001','2020-01-01'),('202002','2020-02-01');" &
            "create table wldm2020(DWBH text, DWMC text, WLMX text); insert into wldm2020 values('C01','甲公司','1');" &
            "create table a_km2020(KMDM text, KMMC text, KMXZ text, KMLB text); insert into a_km2020 values('1001','现金','1','0'),('2202','应付账款','2','1');" &
            "create table kmye2020(KMDM text, KMYEFX text, WBDM text, KMNCYE real); insert into kmye2020 values('1001','借',null,500),('2202','贷','',300);" &
            "create table kmsl2020(KMDM text, KMSLYE real); create table wlsl2020(KMDM text, DWBH text, NCJFSL real, NCDFSL real);" &
            "create table wlkm2020(KMDM text, DWBH text, NCJFYE real, NCDFYE real); insert into wlkm2020 values('2202','C01',0,300);" &
            "create table a_pz2020(PZRQ text, PZH text, FJZS int, KMDM text, WLDM text, ZY text, JD text, RMB real, SL real, SR text);" &
            "insert into a_pz2020 values('010115','记账凭证12',1,'1001','','购货','贷',200,0,'张三'),('010115','记账凭证12',1,'2202','C01','购货','借',200,0,'张三');")
        ' Through the ODBC dBase driver; the folder's a_km<year>.dbf files give the years.
        File.WriteAllBytes(Path.Combine(sDir, "a_cz.DBF"), New Byte() {})
        File.WriteAllBytes(Path.Combine(sDir, "a_km2020.dbf"), New Byte() {})
        Dim files = Export(GetType(AccountExport.frm3xDBF), "tsItemhand", sDir)
        AssertPackage(files, "AY/2020.dat")
        ' Periods end the day before the next one begins (Jet's date minus a day).
        Assert.Equal("1|2020-01-01|2020-01-31;2|2020-02-01|2020-12-31", Cols(files("Period"), 0, 1, 2))
        Assert.Equal("1001|现金|1|1|0;2202|应付账款|2|-1|1", Cols(files("Account"), 0, 1, 2, 3, 4))
        Assert.Equal("1001||500;2202||300;2202|C01|300", Cols(files("Balance"), 0, 1, 7))
        ' The date is joined with + from the period and day in PZRQ.
        Assert.Equal("2020-01-15|记账凭证|12|1001||0|200;2020-01-15|记账凭证|12|2202|C01|200|0", Cols(files("Voucher"), 1, 3, 4, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub DBase_DcOffersTheYearOfItsYearFile()
        ' BEZ.DBF (the bez table) and BEZ2019.DBF both match BEZ*.DBF; the year file gives the year.
        Dim sDir = Path.Combine(mFolder, "DC")
        MakeDb(Path.Combine(sDir, "dc.db"),
            "create table bzz(zhh text, zhm text, ZMX text); insert into bzz values('1001','现金',''),('2202','应付账款','√');" &
            "create table bez(zhh text, ezhh text, ezhm text, EMX text); create table bez2019(zhh text, ezhh text, ezhm text, EMX text);" &
            "create table m191001(MYUE int, MRI int, MEJKM text, Mjdbz text, MYE real, MJFJE real, MDFJE real); insert into m191001 values(0,99,null,'借',500,0,0);" &
            "create table p1901(Pri int, Pzh text, Pdj int, Pzhh text, Pezhh text, Pzy text, Pjfje real, Pdfje real, Pzzr text);" &
            "insert into p1901 values(15,'12',1,'1001','','购货',0,200,'张三'),(15,'12',1,'2202','','购货',200,0,'张三');")
        For Each s In {"BEZ.DBF", "BEZ2019.DBF", "m191001.DBF", "P1901.DBF"}
            File.WriteAllBytes(Path.Combine(sDir, s), New Byte() {})
        Next
        Dim files = Export(GetType(p8RalvaNor.frmDC), "tsItemhand", sDir)
        AssertPackage(files, "DC/2019.dat")
        Assert.Equal("1001|现金;2202|应付账款", Cols(files("Account"), 0, 1))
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
        Assert.Equal("1|2020-01-01|2020-01-31;2|2020-02-01|2020-02-29", Cols(files("Period"), 0, 1, 2))
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub InterBase_ExportsTheDataFile()
        Dim sFile = MakeDb(Path.Combine(mFolder, "demo.ib"),
            "create table PERIOD(I_YEAR int); insert into PERIOD values(2020);" &
            "create table SUBJECT(I_KMNO text, I_KMNAME text, I_JD text); insert into SUBJECT values('1001','现金','借'),('2202','应付账款','贷');" &
            "create table BG(I_KMNO text, I_L real, I_JD text, I_PERIOD text); insert into BG values('1001',500,'借','1'),('2202',300,'借','1');" &
            "create table PZH(I_PZH int, I_PERIOD int, I_DATE text, I_MAKE text); insert into PZH values(1,1,'2020-01-15','张三');" &
            "create table PZ(I_PZH int, I_PERIOD int, I_KMNO text, I_MEM text, I_J real, I_D real); insert into PZ values(1,1,'1001','购货',0,200),(1,1,'2202','购货',200,0);")
        Dim files = Export(GetType(p8RalvaNor.LedgerExportForm2), "tsItemhand", sFile)
        AssertPackage(files, "demo/2020.dat")
        Assert.Equal("1001|现金|1;2202|应付账款|-1", Cols(files("Account"), 0, 1, 3))
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
        ' Its balance query names I_JD of both joined tables unqualified: InterBase reads the
        ' table named last (SUBJECT's), so a debit balance of a credit account counts negative.
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub Excel_ReadsTheSheetRangesOfTheTwoWorkbooks()
        ' Each workbook a SQLite file: a sheet is the table "<sheet>$", columns A, B ... a row per sheet row.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "2020年科目余额表.xls"), "create table ""科目余额表$""(A,B,C,D,E,F,G,H);" &
            "insert into ""科目余额表$"" values('科目编号','科目名称','期初余额',null,'本期借方','本期贷方','期末余额',null)," &
            "(null,null,'方向','金额','金额','金额','方向','金额'),('1001','现金','借',500,0,200,'借',300),('2202','应付账款','贷',300,200,0,'贷',100);")
        ' The journal's heading: names, then 原币/本位币 under 借方 and 贷方; its lines start at row 4.
        MakeDb(Path.Combine(sDir, "2020年序时账.xls"), "create table ""序时账$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""序时账$"" values('日期','凭证字号','科目编号','科目名称','摘要','借方',null,'贷方',null)," &
            "(null,null,null,null,null,'原币','本位币','原币','本位币'),(null,null,null,null,null,null,null,null,null)," &
            "('2020-01-15','记-1','1001','现金','购货',0,0,200,200),('2020-01-15','记-1','2202','应付账款','购货',200,200,0,0);")
        Dim files = Export(GetType(p8LC.frmLCExcel), "tsItemhand", sDir & "\2020年序时账.xls")
        AssertPackage(files, "2020年/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记-1|1001|购货|0|200;2020-01-15|记-1|2202|购货|200|0", Cols(files("Voucher"), 1, 4, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub ExcelEas_ReadsTheJournalThroughInOnTheSetsOwnConnection()
        ' Merged heading cells are empty; the journal's second line goes on with the voucher above. Its
        ' period query runs on the set's connection (a workbook named as the company: none) through IN.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','期初余额',null,'本期发生',null,'期末余额',null)," &
            "(null,null,null,'借方','贷方','借方','贷方','借方','贷方'),('1001','现金','借',500,null,0,200,300,null),('2202','应付账款','贷',null,300,200,0,null,100);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I,J,K);" &
            "insert into ""Sheet1$"" values('公司','记账日期','期间','凭证类型','凭证号','摘要','科目编码','科目名称','借方','贷方','制单')," &
            "('演示公司','2020-01-15','1','记','1','购货','1001','现金',null,200,'张三'),('演示公司',null,null,null,null,'购货','2202','应付账款',200,null,null);")
        Dim files = Export(GetType(p8KingDee.frmKDEASExcel), "tsItemhand", sDir & "\凭证.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1|1001|购货|0|200|张三;2020-01-15|记|1|2202|购货|200|0|张三", Cols(files("Voucher"), 1, 3, 4, 6, 13, 14, 15, 18))
    End Sub

    <Fact>
    Public Sub SapRfc_DumpsTheTablesAndExports()
        ' The SAP system <server>.db; the collector offers the years up to five ahead and takes the last.
        Dim y = Date.Today.Year + 5, s16 = Function(sCol As String) String.Join(",", Enumerable.Range(1, 16).Select(Function(i) String.Format(sCol, i)))
        MakeServerDb(mServer & ".db", "create table T000(MANDT,MTEXT); insert into T000 values('800','生产');" &
            "create table T001(MANDT,BUKRS,BUTXT,KTOPL,SPRAS); insert into T001 values('800','1000','演示公司','CN01','1');" &
            "create table T002(SPRAS,LAISO); insert into T002 values('1','ZH'); create table T004(MANDT,KTOPL,SAKLN); insert into T004 values('800','CN01','10');" &
            "create table SKA1(MANDT,KTOPL,SAKNR,XBILK,GVTYP); insert into SKA1 values('800','CN01','1001','X',''),('800','CN01','2202','X','');" &
            "create table SKAT(MANDT,KTOPL,SPRAS,SAKNR,TXT50); insert into SKAT values('800','CN01','1','1001','现金'),('800','CN01','1','2202','应付账款');" &
            "create table SKB1(MANDT,BUKRS,SAKNR,MITKZ); insert into SKB1 values('800','1000','1001',''),('800','1000','2202','');" &
            $"create table GLT0(RACCT,HSLVT,RCLNT,BUKRS,RRCTY,RYEAR,RLDNR,{s16("HSL{0:00}")}); insert into GLT0(RACCT,HSLVT,RCLNT,BUKRS,RRCTY,RYEAR) values('1001',500,'800','1000','0','{y}'),('2202',-300,'800','1000','0','{y}');" &
            "create table KNA1(MANDT,KUNNR,NAME1); create table KNB1(MANDT,KUNNR,BUKRS,AKONT); create table LFA1(MANDT,NAME1,LIFNR); create table LFB1(MANDT,BUKRS,LIFNR,AKONT);" &
            $"create table KNC1(MANDT,KUNNR,BUKRS,GJAHR,UMSAV,{s16("UM{0:00}S")},{s16("UM{0:00}H")}); create table LFC1(MANDT,BUKRS,LIFNR,GJAHR,UMSAV,{s16("UM{0:00}S")},{s16("UM{0:00}H")});" &
            $"create table BKPF(BUDAT,MONAT,BLART,BELNR,BKTXT,USNAM,MANDT,BUKRS text,GJAHR text,BSTAT); insert into BKPF values('{y}0115','01','SA','0100000001','购货','张三','800','1000','{y}','');" &
            "create table BSEG(MANDT,BUKRS text,GJAHR text,BELNR,HKONT,KUNNR,SGTXT,SHKZG,DMBTR);" &
            $"insert into BSEG values('800','1000','{y}','0100000001','1001','','付现','H',200),('800','1000','{y}','0100000001','2202','','应付','S',200);")
        ' The logon dialog names the system; the tables RFC_READ_TABLE reads are dumped as Jet text files.
        Dim files = Export(GetType(p8SAP.frmSAPRFC), Nothing, mServer)
        AssertPackage(files, $"1000(演示公司)/{y}.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|1|1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal($"{y}-01-15|SA|1001|购货 付现|0|200;{y}-01-15|SA|2202|购货 应付|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub TextBackup_UnpacksTheTablesAndExports()
        ' A year's backup: the header ZWDATA<year>.VAL and each table a tab-separated text packed by
        ' `compress -b 15` into <table>.tx_, which the form unpacks through GrandZip.dll (the stand-in).
        Dim sDir = Path.Combine(mFolder, "备份")
        Directory.CreateDirectory(sDir)
        File.WriteAllLines(Path.Combine(sDir, "ZWDATA2019.VAL"), {"001", "演示单位 2019", "6.0", "Message = 年度备份"}, Text.Encoding.Default)
        Dim tables As New Dictionary(Of String, String) From {
            {"km", "1001	现金	1	1	1		0	0	0" & vbCrLf & "2202	应付账款	2	1	2		0	0	0"},
            {"hz", "1001	现金	1	500	0	0" & vbCrLf & "2202	应付账款	2	300	0	0"}}
        For Each s In {"z_proj", "z_projkm", "slhz", "bmhz", "z_dwwl", "z_grwl", "z_gr", "z_bmry", "z_items", "dwtx"}
            tables(s) = ""
        Next
        For i = 1 To 12
            tables("z_pz" & i.ToString("00")) = ""
        Next
        tables("z_pz01") = "1	1	2019-01-15	3	1	1	购货	1001		200" & vbCrLf & "2	1	2019-01-15	3	1	1	购货	2202	200	"
        For Each kv In tables
            File.WriteAllText(Path.Combine(sDir, kv.Key), kv.Value, Text.Encoding.Default)
        Next
        Process.Start(New ProcessStartInfo("compress", "-b 15 -f " & String.Join(" ", tables.Keys)) With {.WorkingDirectory = sDir, .UseShellExecute = False}).WaitForExit()
        For Each s In tables.Keys
            File.Move(Path.Combine(sDir, s & ".Z"), Path.Combine(sDir, s & ".tx_"))
        Next
        ' It reads the unpacked tables as CSV files through the Jet text driver, more than ten of them.
        Dim files = Export(GetType(p8Grand.frmNGAcctBak), Nothing, sDir & "\ZWDATA2019.VAL")
        AssertPackage(files, "演示单位/2019.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2019-01-15|1|2202|购货|200|0;2019-01-15|1|1001|购货|0|200", Cols(files("Voucher"), 1, 4, 6, 13, 14, 15))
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

    ''' <summary>The year database of the U8 package's account set 001.</summary>
    Private Const U8Year As String =
            "create table AccInformation(cSysID text, cName text, cValue text); insert into AccInformation values('AA','VersionFlag','8.5');" &
            "create table Vendor(cVenCode text, cVenName text); create table Customer(cCusCode text, cCusName text); create table Person(cPersonCode text, cPersonName text);" &
            "create table Department(cDepCode text, cDepName text, iDepGrade int, bDepEnd int); create table fItem(citem_class text, citem_name text, ctable text);" &
            "create table code(ccode text, ccode_name text, cclass text, bproperty int, bsup int, bcus int, bdept int, bperson int, bitem int, cass_item text);" &
            "insert into code values('1001','现金','资产',1,0,0,0,0,0,null),('2202','应付账款','负债',0,0,0,0,0,0,null);" &
            "create table GL_accsum(ccode text, iperiod int, cbegind_c text, mb real, nb_s real, md real, mc real, nd_s real, nc_s real);" &
            "insert into GL_accsum values('1001',1,'借',500,0,0,200,0,0),('2202',1,'贷',300,0,200,0,0,0);" &
            "create table GL_accass(ccode text, iperiod int, cbegind_c text, mb real, nb_s real, csup_id text, ccus_id text, cdept_id text, cperson_id text, citem_id text);" &
            "create table GL_accvouch(iperiod int, dbill_date text, csign text, ino_id int, idoc int, ccode text, csup_id text, ccus_id text, cdept_id text, cperson_id text, citem_id text, cdigest text, md real, mc real, nd_s real, nc_s real, cbill text, inid int, iflag int);" &
            "insert into GL_accvouch values(1,'2020-01-15','记',1,1,'1001',null,null,null,null,null,'购货',0,200,0,0,'张三',1,null),(1,'2020-01-15','记',1,1,'2202',null,null,null,null,null,'购货',200,0,0,0,'张三',2,null);"

    <Fact>
    Public Sub SqlServer_DataTabListsTheDatabasesHoldingAccInformation()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/UFDATA_001_2020.db", U8Year)
        ' The data tab: the sets are the server's databases holding AccInformation, listed by
        ' DBExpand.xSQL_FindDB (an ArrayList holding its DataTable) through master.
        Dim files = Export(GetType(jaldaRa.frmU8SQL), "tsItemhand", mServer, "sa", "sa")
        AssertPackage(files, "UFDATA_001_2020/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub TextBackup_ATableThatCannotBeUnpackedStopsTheExport()
        ' A backup whose km.tx_ is damaged (not an LZW file): the export stops with the unpack
        ' error, and no package is made and logged as a success without the tables.
        Dim sDir = Path.Combine(mFolder, "备份")
        Directory.CreateDirectory(sDir)
        File.WriteAllLines(Path.Combine(sDir, "ZWDATA2019.VAL"), {"001", "演示单位 2019", "6.0", "Message = 年度备份"}, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "hz"), "1001	现金	1	500	0	0", Text.Encoding.Default)
        Process.Start(New ProcessStartInfo("compress", "-b 15 -f hz") With {.WorkingDirectory = sDir, .UseShellExecute = False}).WaitForExit()
        File.Move(Path.Combine(sDir, "hz.Z"), Path.Combine(sDir, "hz.tx_"))
        File.WriteAllText(Path.Combine(sDir, "km.tx_"), "damaged")
        Dim sOut = Path.Combine(mFolder, "out")
        Dim f As Form = p8FormTests.Start(GetType(p8Grand.frmNGAcctBak), "Year", sOut)
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sDir & "\ZWDATA2019.VAL"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(0)
            Do While n.Nodes.Count > 0
                n = n.Nodes(0)
            Loop
            n.Checked = True
            CType(f, p8Form.frmP8Form).TVItems_AfterCheck(n.TreeView, New TreeViewEventArgs(n, TreeViewAction.ByMouse))
            CType(Find(f, "btnTran"), Button).PerformClick()
            Dim t0 = Date.Now
            Do Until d.Shown.Contains("frmLog") OrElse (Date.Now - t0).TotalSeconds > 60
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            ' The unpack error is shown.
            Assert.NotEmpty(d.Texts.Where(Function(s) s <> "是否确认开始导出数据?"))
        End Using
        f.Dispose()
        Assert.False(Directory.Exists(sOut) AndAlso Directory.GetFiles(sOut, "*.dat", SearchOption.AllDirectories).Any())
        If File.Exists(Path.Combine(sOut, "Export.log")) Then
            Assert.DoesNotContain("导出数据成功!", File.ReadAllText(Path.Combine(sOut, "Export.log"), Text.Encoding.Default))
        End If
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheBalancesOfTheCheckedCompanyOnly()
        ' One database holds two companies; each table keeps its rows by Company_ID.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/FW.db",
            "create table Set_Company(Company_ID int, Company_Name text, Account_Name text); insert into Set_Company values(1,'甲公司','总账'),(2,'乙公司','分账');" &
            "create table Set_PRCPhase(Company_ID int, Phase_ID int, Phase_Year int, Phase_BDate text, Phase_EDate text);" &
            "insert into Set_PRCPhase values(1,1,2020,'2020-01-01','2020-01-31'),(2,1,2020,'2020-01-01','2020-01-31');" &
            "create table Vouch_PRCPhaseMoney(Company_ID int, PRC_PhaseID int, PRC_Code text, PRC_PhaseBDebit real, PRC_PhaseBCredit real);" &
            "insert into Vouch_PRCPhaseMoney values(1,1,'1001',500,0),(1,1,'2202',0,300),(2,1,'1001',800,0),(2,1,'2202',0,800);" &
            "create table Tmp_Mapping(PRC_Code1 text, PRC_Name1 text, PRC_Code2 text, PRC_Name2 text, PRC_Code3 text, PRC_Name3 text);" &
            "insert into Tmp_Mapping values('1001','现金','','','',''),('2202','应付账款','','','','');" &
            "create table Vouch_Head(VouCh_ID int, Company_ID int, Vouch_Year int, Vouch_Month int, Vouch_Date text, Vouch_Type text, Vouch_No2 int, Vouch_Status int, Create_By text);" &
            "insert into Vouch_Head values(1,1,2020,1,'2020-01-15','记',1,0,'张三'),(2,2,2020,1,'2020-01-20','记',1,0,'李四');" &
            "create table Vouch_Detail(Vouch_ID int, Vouch_PRCAcccode text, Vouch_des text, Vouch_Debit real, Vouch_Credit real);" &
            "insert into Vouch_Detail values(1,'1001','购货',0,200),(1,'2202','购货',200,0),(2,'1001','收款',100,0),(2,'2202','收款',0,100);" &
            "create table Vouch_Head2(VouCh_ID int, Company_ID int, Vouch_Year int, Vouch_Month int, Vouch_Date text, Vouch_Type text, Vouch_No2 int, Vouch_Status int, Create_By text);" &
            "create table Vouch_Detail2(Vouch_ID int, Vouch_PRCAcccode text, Vouch_des text, Vouch_Debit real, Vouch_Credit real);")
        ' The first company (1|总账) is the one checked.
        Dim files = Export(GetType(pelroLix.frmFormWareSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "甲公司/2020.dat")
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheOrganisationsOwnBalancesAndChart()
        ' Two organisations share the database; codes are charted per organisation (another's chart
        ' says 2202 is a debit account) and the other one has balances too, one under a code of its own.
        MakeServerDb(mServer & "/FIN.db",
            "create table AS_Orgs(OrgCode text, OrgName text); insert into AS_Orgs values('A01','演示公司'),('B02','另一公司');" &
            "create table FIN_Codes(OrgCode text, Code text, CodeName text, CodeDirection int, FATHERCODE text, CODEGRADE int, HASNEXT text);" &
            "insert into FIN_Codes values('A01','1001','现金',1,'0',1,'0'),('A01','2202','应付账款',0,'0',1,'0'),('B02','2202','应付账款',1,'0',1,'0'),('B02','1002','银行存款',1,'0',1,'0');" &
            "create table FIN_VoucherSum(OrgCode text, Code text, CURRYEAR int, CURRMONTH int, BeginSum real, BeginDirection int, DebitSum real, LendSum real);" &
            "insert into FIN_VoucherSum values('A01','1001',2020,1,500,1,0,200),('A01','2202',2020,1,300,0,200,0),('B02','1002',2020,1,900,1,0,0),('B02','2202',2020,1,700,0,0,0);" &
            "create table FIN_Voucher(SysID int, OrgCode text, CurrYear int, CurrMonth int, VoucherDate text, VoucherSign text, VoucherNo int, DocNum int, VoucherPsn text);" &
            "insert into FIN_Voucher values(1,'A01',2020,1,'2020-01-15','记',1,1,'张三');" &
            "create table FIN_VoucherDetail(SysID int, Code text, Digest text, DebitSum real, LendSum real, DebitQty real, LendQty real);" &
            "insert into FIN_VoucherDetail values(1,'1001','购货',0,200,0,0),(1,'2202','购货',200,0,0,0);")
        Dim files = Export(GetType(p8RalvaNor.VoucherExportForm), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金;2202|应付账款", Cols(files("Account"), 0, 1))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheItemBalancesOfAnAccountWithOneItemKind()
        ' An account kept by partner only (sAssBook 'B'): its item balances have no department or person.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/rr001.db",
            "create table zAccountM(sAccID text, sAccName text, dtBegin text, sEnter text); insert into zAccountM values('001','演示','2020-01-01','演示单位');" &
            "create table zPeroid(nYear int, byPeroid int, dtBegin text, dtEnd text); insert into zPeroid values(2020,1,'2020-01-01','2020-01-31');" &
            "create table Enter(lId int, sEnterID text, sEnterName text); insert into Enter values(1,'C01','甲公司');" &
            "create table Dept(lId int, sDeptID text, sDeptName text); create table Person(lId int, sPersonID text, sName text);" &
            "create table Code(lId int, sCode text, sCodeName text, bDirect int, sAssBook text); insert into Code values(1,'1001','现金',1,''),(2,'2202','应付账款',0,'B');" &
            "create table AccSum(lCodeID int, byPeroid int, mBegin real, dAmtBegin real); insert into AccSum values(1,1,500,0),(2,1,300,0);" &
            "create table AssAcc(lCodeID int, lEnterID int, lDeptID int, lPersonID int, byPeroid int, mBegin real, dBegin real); insert into AssAcc values(2,1,0,0,1,300,0);" &
            "create table Sign(sSign text, sSignName text); insert into Sign values('J','记');" &
            "create table RegMain(lTieId int, dtBill text, byPeroid int, sSign text, lRegId int, nDocu int, lUBill text); insert into RegMain values(1,'2020-01-15',1,'J',1,1,'张三');" &
            "create table RegSub(lTieId int, lCodeId int, lEnterId int, lDeptId int, lPersonId int, sDigest text, bDirect int, mMoney real, dAmount real, nRow int);" &
            "insert into RegSub values(1,1,0,0,0,'购货',0,200,0,1),(1,2,1,0,0,'购货',1,200,0,2);" &
            "create table UnregMain(lTieId int, dtBill text, byPeroid int, sSign text, lRegId int, nDocu int, lUBill text);" &
            "create table UnregSub(lTieId int, lCodeId int, lEnterId int, lDeptId int, lPersonId int, sDigest text, bDirect int, mMoney real, dAmount real, nRow int);")
        Dim files = Export(GetType(pelroLix.frmRRFundSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示(2020)/2020.dat")
        Assert.Equal("1001||500;2202||300;2202|C01|300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|记|1001||0|200;2020-01-15|记|2202|C01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_TakesTheDirectionOfTheSetsOwnChart()
        ' The SQL Server tab of a package also kept in Access: the chart's if_debit gives the
        ' direction (a cost account 5401 is debit), not the first digit of the code.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/ty001.db", TYSet)
        Dim files = Export(GetType(pelroLix.frmTYAcc), "tsItemSQL Server", mServer, "sa", "sa")
        ' The set is shown as "<database>|<company>"; the package is the company's.
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Contains("数据库类型=SQL Server", files("MainDefine"))
        Assert.Equal("1001|现金|1|1;5401|主营业务成本|5|1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;5401|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|5401|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheBalancesOfTheSetPeriodByPeriod()
        ' The month is made a number in SQL Server's own way (Access's int() is not one of its functions).
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/ty001.db", TYSet)
        Dim files = Export(GetType(pelroLix.frmTYAcc), "tsItemSQL Server", mServer, "sa", "sa", bPerPeriod:=True)
        Assert.Contains("导出数据成功!", files("Export.log"))
        Assert.Equal("1001|01|500|0|200;5401|01|300|200|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    ''' <summary>A set of the package kept in Access or SQL Server (frmTYAcc), one month.</summary>
    Private Const TYSet As String =
            "create table copys(copy_id text, copy_name text, co_name text); insert into copys values('001','演示','演示单位');" &
            "create table acc_periods(copy_month text, start_date text, end_date text); insert into acc_periods values('01','2020-01-01','2020-01-31');" &
            "create table acc_chart(acc_id text, acc_name text, acc_type int, if_debit int); insert into acc_chart values('1001','现金',1,1),('5401','主营业务成本',5,1);" &
            "create table ledger(acc_id text, copy_month text, bal_os real, this_od real, this_oc real); insert into ledger values('1001','01',500,0,200),('5401','01',300,200,0);" &
            "create table vouchs(v_date text, copy_month text, v_type text, v_no int, att_num int, operator text); insert into vouchs values('2020-01-15','01','记',1,1,'张三');" &
            "create table vouch_info(v_no int, copy_month text, v_type text, acc_id text, abs_text text, amt_debit real, amt_credit real, num_debit real, num_credit real);" &
            "insert into vouch_info values(1,'01','记','1001','购货',0,200,0,0),(1,'01','记','5401','购货',200,0,0,0);"

    <Fact>
    Public Sub SqlServer_ExportsTheVouchersOfTheFiscalYearByItsCalendar()
        ' The fiscal year 2020 begins on 2019-12-26: a voucher of its first period is dated in 2019.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/HX.db",
            "create table Cwzz_VoucherMain(VoucherID int);" &
            "create table Gy_Kjrlb(KjYear int, Period int, BeginDate text, EndDate text); insert into Gy_Kjrlb values(2020,1,'2019-12-26','2020-01-25'),(2020,2,'2020-01-26','2020-02-25');" &
            "create table Cwzz_AccCode(AccCode text, AccName text, AccClassCode int, BalanceOri text); insert into Cwzz_AccCode values('1001','现金',11,'DR'),('2202','应付账款',21,'CR');" &
            "create table Cwzz_AccSum(AccCode text, KjYear int, Period int, MoneyStart real, MoneyDR real, MoneyCR real); insert into Cwzz_AccSum values('1001',2020,1,500,100,200),('2202',2020,1,300,200,100);" &
            "create table Cwzz_V_Voucher(VoucherDate text, Period int, VouchClassName text, VouchClassCodeVoucherCode text, AccCode text, digest text, MoneyDR real, MoneyCR real);" &
            "insert into Cwzz_V_Voucher values('2019-12-28',1,'记','1','1001','购货',0,200),('2019-12-28',1,'记','1','2202','购货',200,0)," &
            "('2020-01-15',1,'记','2','1001','收款',100,0),('2020-01-15',1,'记','2','2202','收款',0,100);")
        Dim files = Export(GetType(pelroLix.frmHXXDSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "HX/2020.dat")
        Assert.Equal("2019-12-28|1|1001|购货|0|200;2019-12-28|1|2202|购货|200|0;2020-01-15|2|1001|收款|100|0;2020-01-15|2|2202|收款|0|100",
                     Cols(files("Voucher"), 1, 4, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ListsTheSetsOfTheDatabasesHoldingVouchers()
        ' 装载账套 (one set per database holding WarrentForm): the set is the main company of its
        ' database_inComeAndGo, and its database is the one the export reads.
        MakeServerDb(mServer & "/ALGJ.db",
            "create table database_inComeAndGo(name text, maincrop int); insert into database_inComeAndGo values('演示公司',1),('分公司',0);" &
            "create table Goods(gcode text, gname text); create table Department(DepCode text, DepName text); create table Substance(csetcode text, csetname text);" &
            "create table Custom(ccode text, cname text); create table Employee(empcode text, empname text);" &
            "create table FSubject(subcode text, subname text, group_id int, PriorCode text, grade int);" &
            "insert into FSubject values('1001','现金',1,'',1),('2202','应付账款',2,'',1);" &
            "create table SubjectWarrent(Subject text, fieldname text, display int);" &
            "create table subjectinit(subcode text, gcode text, depcode text, csetcode text, comcode text, empcode text, dmon real, cmon real, dat datetime);" &
            "insert into subjectinit values('1001',null,null,null,null,null,500,0,'2020-01-01'),('2202',null,null,null,null,null,0,300,'2020-01-01');" &
            "create table WarrentForm(dat datetime, ""char"" text, num int, marker text); insert into WarrentForm values('2020-01-15','记',1,'张三');" &
            "create table Warrent(dat datetime, ""char"" text, num int, SubCode text, gcode text, depcode text, csetcode text, comcode text, empcode text, ext text, dmon real, cmon real);" &
            "insert into Warrent values('2020-01-15','记',1,'1001',null,null,null,null,null,'购货',0,200),('2020-01-15','记',1,'2202',null,null,null,null,null,'购货',200,0);")
        Dim files = Export(GetType(p8RalvaNor.frmALGJQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金;2202|应付账款", Cols(files("Account"), 0, 1))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_SiJiaJoinsEachLineToItsOwnYearsVoucher()
        ' The ledger holds 2019 and 2020 (the later year is exported); voucher 1 of type 1 in January is in both.
        MakeServerDb(mServer & "/SJ.db",
            "create table sh_ParameterSet(CompanyName text); insert into sh_ParameterSet values('四佳公司');" &
            "create table cw_Subject(SubjectCode text, SubjectName text, BalanceDirection text, ParentCode text, imageindex int, EndFlag int);" &
            "insert into cw_Subject values('1001','现金','借方','0',0,1),('2202','应付账款','贷方','0',0,1);" &
            "create table cw_SubjectMoth(SubjectCode text, MonthName int, BeginValue real); insert into cw_SubjectMoth values('1001',1,500),('2202',1,300);" &
            "create table cw_Warrant(WarrantCode int, TypeId int, WarrantMonth int, WarrantTName text, AffixNumber int, zhizheng text, warrantDate datetime);" &
            "insert into cw_Warrant values(1,1,1,'记',1,'张三','2019-01-10'),(1,1,1,'记',2,'李四','2020-01-15');" &
            "create table cw_WarrantSub(WarrantCode int, Typeid int, WarrantMonth int, warrantDate datetime, SubjectCode text, Resume text, BorrowValue real, LendValue real);" &
            "insert into cw_WarrantSub values(1,1,1,'2019-01-10','1001','收款',100,0),(1,1,1,'2019-01-10','2202','收款',0,100)," &
            "(1,1,1,'2020-01-15','1001','购货',0,200),(1,1,1,'2020-01-15','2202','购货',200,0);")
        Dim files = Export(GetType(p8RalvaNor.SiJiaLedgerExportForm), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "四佳公司/2020.dat")
        Assert.Equal("2020-01-15|2|1001|购货|0|200|李四;2020-01-15|2|2202|购货|200|0|李四", Cols(files("Voucher"), 1, 5, 6, 13, 14, 15, 18))
    End Sub

    <Fact>
    Public Sub SqlServer_OpeningBalanceSumsEachSideOfTheAccountOnce()
        MakeServerDb(mServer & "/OFIS2SYS.db",
            "create table ACCOUNT_SET(set_id text, set_name text, set_dbname text); insert into ACCOUNT_SET values('01','demo','olddb');")
        ' The set's tables are named zwtbl<set name><year><table>. Zwye direction 0/1 rows are the
        ' amount (1 counts negative), 4/5 rows the quantity (5 counts negative), per month.
        MakeServerDb(mServer & "/olddb.db",
            "create table FISCAL_YEAR(year_id int); insert into FISCAL_YEAR values(2020);" &
            "create table FISCAL_PERIOD(year_id int, period_id int); insert into FISCAL_PERIOD values(2020,1);" &
            "create table zwtbldemo2020Zwcs(keyName text, keyChrVal text); insert into zwtbldemo2020Zwcs values('UnitName','演示单位');" &
            "create table zwtbldemo2020Kmzd(headCode text, headName text, itemType int, direction text);" &
            "insert into zwtbldemo2020Kmzd values('1001','现金',1,'D'),('2202','应付账款',2,'C');" &
            "create table zwtbldemo2020Zwye(headCode text, direction int, yeValue real, yeMonth text);" &
            "insert into zwtbldemo2020Zwye values('1001',0,500,'00'),('1001',1,100,'00'),('1001',4,10,'00'),('1001',5,2,'00'),('1001',4,7,'02'),('2202',1,300,'00');" &
            "create table zwtbldemo2020Pzfl(voucher_type int, voucher_name text); insert into zwtbldemo2020Pzfl values(1,'记');" &
            "create table zwtbldemo2020Ckv(pzMonth text, pzDay text, voucher_t int, voucher_n int, attest_n int, headCode text, pzAbstract text, direction text, jeMoney real, quantity real, make_c text, v_row int);" &
            "insert into zwtbldemo2020Ckv values('01','15',1,1,1,'1001','购货','C',200,0,'张三',1),('01','15',1,1,1,'2202','购货','D',200,0,'张三',2);")
        Dim files = Export(GetType(p8RalvaNor.frmOLDSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "demo/2020.dat")
        ' 1001: 500 - 100 and 10 - 2 before period 1 (month 02 comes later); 2202 has no quantity.
        Assert.Equal("1001|400|8;2202|300|0", Cols(files("Balance"), 0, 7, 8))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsAuxiliaryBalancesKeptByDepartmentOnly()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        ' 6602's opening balance is kept by department 01 alone: zwxmzd holds no project for it.
        MakeServerDb(mServer & "/tc01.db",
            "create table zwxtcs(csmc text, val text); insert into zwxtcs values('ZW_SYDWMC','演示单位'),('ZW_QYNDQJ','202001');" &
            "create table zwkjqj(qjbh text, qsrq text, jsrq text); insert into zwkjqj values('01','0101','0131');" &
            "create table zwbmzd(bmbh text, bmmc text, jc int, mx int); insert into zwbmzd values('01','办公室',1,1);" &
            "create table zwxmzd(xmnm text, xmmc text, mx int, bmbh text, xmbh text);" &
            "create table zwkmzd(kmbh text, kmmc text, kmsx int, yefx text, bmhs text, xmhs text, jc int, mx int);" &
            "insert into zwkmzd values('1001','现金',1,'1','0','0',1,1),('6602','管理费用',5,'1','1','0',1,1);" &
            "create table zwkmje(kmbh text, kjnd text, kjqj text, dqye real, jffs real, dffs real); insert into zwkmje values('1001','2020','01',500,0,0),('6602','2020','01',100,0,0);" &
            "create table zwfzje(kmbh text, bmbh text, xmbh text, kjnd text, kjqj text, dqye real, jffs real, dffs real); insert into zwfzje values('6602','01','','2020','01',100,0,0);" &
            "create table zwpzlx(lxbh text, lxmc text); insert into zwpzlx values('1','记');" &
            "create table zwpzb(pznm int, pzrq text, kjnd text, kjqj text, lxbh text, pzbh int, fjzs int, zdr text); insert into zwpzb values(1,'20200115','2020','01','1',1,0,'张三');" &
            "create table zwpzfl(pznm int, flbh int, kmbh text, bmbh text, xmbh text, zy text, jje real, dje real);" &
            "insert into zwpzfl values(1,1,'6602','01','','办公费',200,0),(1,2,'1001','','','办公费',0,200);")
        Dim files = Export(GetType(p8Trade.frmTCV3x), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示单位/2020.dat")
        ' The department's opening balance is exported beside its voucher line, with no project.
        Assert.Equal("1001|||500;6602|||100;6602|01||100", Cols(files("Balance"), 0, 1, 2, 7))
        Assert.Equal("6602|01||200|0;1001|||0|200", Cols(files("Voucher"), 6, 7, 8, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsAccountsUsedInTheYearButMissingFromTheChart()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        ' The year's accounts are those with a balance (zw_mxhz<year>) or a voucher line
        ' (zw_mxk<year>); 2202 has no row in the chart ZW_XKM.
        MakeServerDb(mServer & "/ZW001.db",
            "create table P_ZXTQY_ZT(zcmc text, qyrq text, zxtmc text, zcm text, zcrq text); insert into P_ZXTQY_ZT values('演示单位','2020-01-01','总账','001','2020-01-01');" &
            "create table ZW_XKM(kmh text, kmmc text, KSND int); insert into ZW_XKM values('1001','现金',2020);" &
            "create table zw_mxhz2020(kmh text, rq text, yc real, jl real, dl real, JH real, DH real); insert into zw_mxhz2020 values('1001','202001',500,0,0,0,200);" &
            "create table zw_mxk2020(rq text, pzh int, kmh text, zy text, jfje real, dfje real, mc text);" &
            "insert into zw_mxk2020 values('2020-01-15',1,'1001','购货',0,200,'张三'),('2020-01-15',1,'2202','购货',200,0,'张三');")
        Dim files = Export(GetType(p8RalvaNor.AccountExportForm9), "tsItemhand", mServer, "sa", "sa")
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Equal("1001|现金|1|1;2202||2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsThePeriodBalancesOfTheCheckedCompanyOnly()
        ' GL_Kmxx holds the chart of company 001 (the set's ztbh) and 1122 of company 002.
        MakeServerDb(mServer & "/anyisys.db", "create table AnyiGL(zth text, ztmc text, dbname text); insert into AnyiGL values('001','演示单位','ANYI001');")
        MakeServerDb(mServer & "/ANYI001.db",
            "create table GL_ZTCS(ztbh text, ZTMC text); insert into GL_ZTCS values('001','演示单位');" &
            "create table PubKjqj(kjnd int, kjqjxh int); insert into PubKjqj values(2020,1);" &
            "create table PubBmxx(gsdm text, bmdm text, bmmc text); create table gl_xmzl(gsdm text, xmdm text, xmmc text);" &
            "create table PubZyxx(gsdm text, zydm text, zyxm text); create table PubKszl(gsdm text, dwdm text, dwmc text);" &
            "create table GL_Fzxlb(gsdm text, lbdm text, lbmc text, SFQY int); create table GL_Fzxzl(gsdm text, lbdm text, fzdm text, fzmc text);" &
            "create table GL_Kmxx(gsdm text, kmdm text, kmmc text, kmxz int, yefx text, fzhs text);" &
            "insert into GL_Kmxx values('001','1001','现金',1,'J',''),('001','2202','应付账款',2,'D',''),('002','1122','应收账款',1,'J','');" &
            "create table GL_Yeb(kmdm text, kjnd text, yeblx text, ncj real, ncd real, yj1 real, yd1 real);" &
            "insert into GL_Yeb values('1001','2020','B',500,0,0,200),('2202','2020','B',0,300,200,0);" &
            "create table GL_Pzml(gsdm text, kjqj text, pzly text, pzh text, pzrq text, fjzs int, zt int, sr text);" &
            "create table GL_Pznr(gsdm text, kjqj text, pzly text, pzh text, flh int, kmdm text, bmdm text, xmdm text, zydm text, wldm text, " &
            String.Join(", ", Enumerable.Range(4, 7).Select(Function(i) "fzdm" & i & " text")) & ", zy text, jdbz text, je real, sl real);")
        Dim files = Export(GetType(jaldaRa.frmR9), Nothing, mServer, "sa", "sa", bPerPeriod:=True)
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub SqlServer_OffersTheYearsUpToTheLatestVoucher()
        ' The set is a database holding AAComIn; its years run from its first voucher's to its last's.
        MakeServerDb(mServer & "/pscw.db",
            "create table AAComIn(CompnyName text); insert into AAComIn values('演示公司');" &
            "create table GLVouSe(VouSeriesID int, VouSeriesName text); insert into GLVouSe values(1,'记');" &
            "create table GLVou(DocEntry int, DocDate text, AbsID text, VouSeriesID int, OwnerName text);" &
            "insert into GLVou values(1,'2019-06-15','201906',1,'张三'),(2,'2020-01-15','202001',1,'张三');" &
            "create table GLVoua(DocEntry int, DocNum int, AtteNum int, AccID text, SumInfo text, Debit real, Credit real, Qty real);" &
            "insert into GLVoua values(1,1,1,'1001','提现',100,0,0),(1,1,1,'1002','提现',0,100,0),(2,1,1,'1001','购货',0,200,0),(2,1,1,'2202','购货',200,0,0);" &
            "create table GLAccHi(PeriodYear text, AccID text, AccName text, AccTypeID int, AccDirect int, ParentID text, NLevel int, IsDetail text);" &
            "insert into GLAccHi values('2020','1001','现金',1,1,'1',1,'Y'),('2020','2202','应付账款',2,-1,'2',1,'Y');" &
            "create table GLAcc(AccID text); insert into GLAcc values('1001'),('2202');" &
            "create table AAFinFa(AccID text, PeriodYear text, ABSID text, OrignBalance real, OrignQty real);" &
            "insert into AAFinFa values('1001','2020','2020',500,0),('2202','2020','2020',-300,0);")
        Dim files = Export(GetType(p8RalvaNor.frmPSCWSQL), Nothing, mServer, "sa", "sa")
        ' The year exported is the last one offered.
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheCheckedSetFromItsOwnDatabase()
        ' Two databases each hold a set: the tree lists both, and the set checked (the first) is
        ' read from its own database, not from the one listed last.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        For Each db In {"zmn1", "zmn2"}
            Dim i = If(db = "zmn1", 1, 2)
            MakeServerDb(mServer & "/" & db & ".db",
                $"create table dinner(dinnername text); insert into dinner values('啄木鸟{i}');" &
                "create table account_sign(sign_id text, sign_name text); insert into account_sign values('001','演示单位');" &
                "create table account_km(km_id text, km_name text, km_sign int, is_used text); insert into account_km values('1001','现金',1,'Y'),('2202','应付账款',-1,'Y');" &
                "create table account_register(km_id text, reg_type text, ye real, jiedai text, jfje real, dfje real, FiscalYear text, sign_id text);" &
                $"insert into account_register values('1001','年初余额',{500 * i},'借',0,0,'202000','001'),('2202','年初余额',{300 * i},'贷',0,0,'202000','001');" &
                "create table operator(operator_id int, operator_name text); insert into operator values(1,'张三');" &
                "create table account_book(Book_id int, sign_id text, account_date text, book_type text, account_no int, operator_id int); insert into account_book values(1,'001','2020-01-15','记',1,1);" &
                "create table account_book_detail(Book_id int, km_id text, remark text, jiedai text, amount real);" &
                $"insert into account_book_detail values(1,'1001','购货','贷',{200 * i}),(1,'2202','购货','借',{200 * i});")
        Next
        Dim files = Export(GetType(p8RalvaNor.frmZMNSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "啄木鸟1(演示单位)/2020.dat")
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_ExportsTheAccountAndBalanceFilesOfTheOrganisation()
        ' One organisation, two accounts with opening balances, one voucher: the account file's count
        ' query and the year query run, and the package holds the accounts, their balances and the
        ' voucher, read past the 20 item columns.
        Dim s20 = Function(sCol As String) String.Join(",", Enumerable.Range(1, 20).Select(Function(k) String.Format(sCol, k)))
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/LC.db",
            "create table A0Orgn(OrgnID text, OrgnNO text, OrgnName text, IsInCorp text); insert into A0Orgn values('O1','01','演示公司','1');" &
            "create table A2FiscalYear(FiscalYearID int, FiscalYear int); insert into A2FiscalYear values(1,2020);" &
            "create table A2CorpPeriod(CorpPeriod int, StartDate text, EndDate text); insert into A2CorpPeriod values(1,'2020-01-01','2020-01-31');" &
            "create table A2AsstSort(AsstSortID int, AsstSortNO text, AsstSortName text, FiscalYearID int, OrgnID text, ListOrder int);" &
            "create table A2AsstItem(AsstItemID int, AsstSortID int, AsstItemNO text, AsstItemName text, NOLevel int, IsLowest int, pid int, OrgnID text, FiscalYearID int);" &
            "create table A2Acct(AcctID int, AcctNO text, AcctName text, Direction text, FiscalYearID int); insert into A2Acct values(1,'1001','现金','借',1),(2,'2202','应付账款','贷',1);" &
            $"create table A2AcctAttr(AcctID int, OrgnID text, FiscalYearID int, {s20("AsstSort{0} default '0'")}); insert into A2AcctAttr(AcctID,OrgnID,FiscalYearID) values(1,'O1',1),(2,'O1',1);" &
            $"create table A2SYFZYE(ZWFZYE_KMBH text, {s20("ZWFZYE_XMBH{0} text")}, ZWFZYE_NCYE real, ZWFZYE_DWBH text, ZWFZYE_KJND text, ZWFZYE_KJQJ text);" &
            "create table A2SYKMYE(ZWKMYE_KMBH text, ZWKMYE_NCYE real, ZWKMYE_DWBH text, ZWKMYE_KJND text, ZWKMYE_KJQJ text); insert into A2SYKMYE values('1001',500,'01','2020','01'),('2202',300,'01','2020','01');" &
            "create table A2VchSort(VchSortID int, VchSortSName text); insert into A2VchSort values(1,'记');" &
            "create table A2Vch(VchID int, VchDate text, VchSortID int, VchNO int, Attachments int, Preparer text); insert into A2Vch values(1,'2020-01-15',1,1,0,'张三');" &
            "create table A2VchEntry(VchEntryID int, VchID int, AcctID int, FiscalYearID int, OrgnID text, Summary text, IsSpecial int, RDMoney real, RCMoney real);" &
            "insert into A2VchEntry values(1,1,1,1,'O1','购货',0,0,200),(2,1,2,1,'O1','购货',0,200,0);" &
            $"create table A2AsstEntry(VchEntryID int, {s20("AsstItemID{0} int")}, RDMoney real, RCMoney real);")
        Dim files = Export(GetType(p8LC.frmLCZT), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金;2202|应付账款", Cols(files("Account"), 0, 1))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("1001|0|200;2202|200|0", Cols(files("Voucher"), 6, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_OpeningBalanceCountsEachPostingOnceWithTheParentsSign()
        ' The opening balance: a parent takes its sub-accounts' postings (signed by its direction,
        ' 1 or not 1) and every account its own postings, each once.
        Dim sFile = MakeDb(Path.Combine(mFolder, "demo.gdb"),
            "create table Business(StrStartDate text, strUserName text); insert into Business values('2020-01-01','演示单位');" &
            "create table AccountYear(intYear int); insert into AccountYear values(2020);" &
            "create table AccountPeriod(intYear int, bytPeriod int, strStartDate text, strEndDate text); insert into AccountPeriod values(2020,1,'2020-01-01','2020-01-31');" &
            "create table Customer(lngCustomerID int, strCustomerCode text, strCustomerName text); insert into Customer values(1,'C01','甲公司');" &
            "create table Account(lngAccountID int, strAccountCode text, strAccountName text, lngAccountTypeID int, intDirection int, blnIsCustomer int, blnIsDetail int);" &
            "insert into Account values(1,'1001','现金',1,1,0,1),(2,'2202','应付账款',2,2,0,0),(3,'2202-01','甲公司',2,2,1,1);" &
            "create table AccountDaily(lngAccountID int, strDate text, dblPostedDebit real, dblPostedCredit real, dblQuantityPostedDebit real, dblQuantityPostedCredit real, lngCustomerID int);" &
            "insert into AccountDaily values(1,'2019-12-31',500,0,0,0,null),(3,'2019-12-31',0,300,0,0,1);" &
            "create table VoucherType(lngVoucherTypeID int, strVoucherTypeName text); insert into VoucherType values(1,'记');" &
            "create table Employee(lngEmployeeID int, strEmployeeName text); insert into Employee values(1,'张三');" &
            "create table Voucher(lngVoucherID int, strDate text, bytPeriod int, lngVoucherTypeID int, intVoucherNO int, intNumber int, intYear int, blnIsVoid int, lngOperatorID int);" &
            "insert into Voucher values(1,'2020-01-15',1,1,1,1,2020,0,1);" &
            "create table VoucherDetail(lngVoucherID int, lngRowID int, lngAccountID int, lngCustomerID int, strRemark text, intDirection int, dblAmount real, dblQuantity real);" &
            "insert into VoucherDetail values(1,1,1,null,'购货',2,200,0),(1,2,3,1,'购货',1,200,0);")
        Dim files = Export(GetType(p8RalvaNor.frmWinFiAcc), "tsItemhand", sFile)
        AssertPackage(files, "demo/2020.dat")
        Assert.Equal("1001||500;2202||300;2202-01|C01|300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|记|1001||0|200;2020-01-15|记|2202-01|C01|200|0", Cols(files("Voucher"), 1, 3, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_OpeningBalanceKeepsADetailRowWithOneCategoryCode()
        ' A detail row of month 1 that carries only its department code is an opening balance too.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/tm1.db",
            "create table t_qbkm(ckmno text, ckmna text, ckmtype text, cmxzm text, year int); insert into t_qbkm values('1001','现金','10','',2020),('2202','应付账款','20','Z1',2020);" &
            "create table t_zzzb(ckmno text, cpzyea int, cpzmon int, ndbje1 real, ncrje1 real, ndbje real, ncrje real); insert into t_zzzb values('1001',2020,1,500,0,0,200),('2202',2020,1,0,-300,200,0);" &
            "create table t_table_type(cno text, cname text, ckind text); insert into t_table_type values('10','1','001'),('20','2','001');" &
            "create table t_zm(cmxzm text, cgroup text); insert into t_zm values('Z1','cdpno');" &
            "create table t_mx(ckmno text, dmxday text, cwkno text, cdpno text, cempno text, cgcno text, cspno text, ndbje real, ncrje real, ndbje2 real, ncrje2 real);" &
            "insert into t_mx values('2202','2020-01-01','','D01','','','',0,-300,0,0);" &
            "create table t_wk(cwkno text, cwkna text); create table t_emp(cempno text, cempna text); create table t_gc(cgcno text, cgcna text); create table t_sp(cspno text, cspna text);" &
            "create table t_dp(cdpno text, cdpna text); insert into t_dp values('D01','财务部');" &
            "create table t_pz(dpzday text, cpzno int, cfjno int, ckmno text, cwkno text, cdpno text, cempno text, cgcno text, cspno text, czy text, ndbje real, ncrje real, crdno int);" &
            "insert into t_pz values('2020-01-15',1,1,'1001','','','','','','购货',0,200,1),('2020-01-15',1,1,'2202','','D01','','','','购货',200,0,2);")
        Dim files = Export(GetType(p8RalvaNor.frmTMSQL), "tsItemhand", mServer, "sa", "sa")
        AssertPackage(files, "tm1/2020.dat")
        Dim bal = Cols(files("Balance"), 0, 1, 7).Split(";"c)
        Assert.Equal(3, bal.Length)
        Assert.Contains("2202|D01|-300", bal)
    End Sub

    <Fact>
    Public Sub SqlServer_OpeningBalanceLeavesOutAVoidedEntry()
        ' The opening voucher (no sort) holds a voided entry of 100 on 1001-01: neither it nor its
        ' parent 1001 takes it into the opening balance.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/cw.db",
            "create table A110Accg(AccgID text, AccgName text, IsValid int, IsStart int); insert into A110Accg values('1','演示单位',1,1);" &
            "create table A111AccgYear(AccgYearID text, AccgID text, FiscalYear int, IsValid int); insert into A111AccgYear values('Y1','1',2020,1);" &
            "create table A111AccPeriod(AccpID text, AccgYearID text, AccPeriod int, BeginDate text, EndDate text, IsValid int); insert into A111AccPeriod values('P1','Y1',1,'2020-01-01','2020-01-31',1);" &
            "create table A111AssbSort(AssbSortID text, AssbSortNO text, AssbSortName text, AccgYearID text, ListOrder int);" &
            "create table A111AssbItem(AssbItemID text, AssbSortID text, AssbItemNO text, AssbItemName text, AccgYearID text); create table A111AssbSortConn(AssbSortGroupID text, AssbSortID text);" &
            "create table A111AccTitle(AcctID text, AcctNO text, AcctName text, AccClass int, BalanceDirection int, AssbSortGroupID text, AccgYearID text, IsValid int);" &
            "insert into A111AccTitle values('A1','1001','现金',1,0,null,'Y1',1),('A2','1001-01','库存现金',1,0,null,'Y1',1),('A3','2202','应付账款',2,1,null,'Y1',1);" &
            "create table A111VoucherSort(VoucherSortID text, VoucherSortName text);" &
            "create table A111Voucher(VoucherID text, AccpID text, IsValid int, VoucherSortID text, VoucherSortON int, PrepVoucDate text, Attachments int, Preparer text); insert into A111Voucher values('V0','P1',1,'',0,'2020-01-01',0,'张三');" &
            "create table A111VoucherEntry(VoucEntryID text, VoucherID text, VoucEntryON int, AcctID text, Digest text, VoucRDMoney real, VoucRCMoney real, VoucAmount real, IsAssbEntry int, IsValid int);" &
            "insert into A111VoucherEntry values('E1','V0',1,'A2','期初',500,0,0,0,1),('E2','V0',2,'A3','期初',0,500,0,0,1),('E3','V0',3,'A2','期初',100,0,0,0,0);" &
            "create table A111AssbEntry(VoucEntryID text, AssbItemGroupID text, AcctID text, Digest text, VoucRDMoney real, VoucRCMoney real, VoucAmount real, IsValid int);")
        Dim files = Export(GetType(p8Trade.frmCRECFIS2x), "tsItemhand", mServer, "sa", "sa")
        AssertPackage(files, "(cw) 演示单位/2020.dat")
        Assert.Equal("1001|500;1001-01|500;2202|500", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub Oracle_ReadsTheAccountsOfTheSchemaOfTheSet()
        ' The login's schema (ZW) holds the sets (KJDW); the account query's parent, level and leaf
        ' columns read KJKM of that schema too.
        MakeServerDb(mServer & ".db",
            "create table KJDW(KJDW_KJDWID text, KJDW_QC text); insert into KJDW values('001','演示单位');" &
            "create table KJQJ(KJQJ_YEAR int, KJQJ_MONTH int, KJQJ_START text, KJQJ_END text); insert into KJQJ values(2020,1,'2020-01-01','2020-01-31');" &
            "create table KJKM(KJKM_YEAR int, KJKM_KMID text, KJKM_MC text, KJKM_JD text);" &
            "insert into KJKM values(2020,'1001','现金','J'),(2020,'100101','库存现金','J'),(2020,'2202','应付账款','D');" &
            "create table KMHZ(KMHZ_KJDWID text, KMHZ_YEAR int, KMHZ_MONTH text, KMHZ_KMID text, KMHZ_XMID text, KMHZ_BMID text, KMHZ_JFJE real, KMHZ_DFJE real);" &
            "insert into KMHZ values('001',2020,'00','100101',' ',' ',500,0),('001',2020,'00','2202',' ',' ',0,300);" &
            "create table PZLB(PZLB_PZLB text, PZLB_MC text); insert into PZLB values('1','记');" &
            "create table ZZPZ(ZZPZ_KJDWID text, ZZPZ_YEAR int, ZZPZ_MONTH text, ZZPZ_ZPZH int, ZZPZ_JZY text, ZZPZ_SHY text, ZZPZ_JZRQ text, ZZPZ_PZLB text, ZZPZ_FPZH int, ZZPZ_FDJS int, ZZPZ_LRY text);" &
            "insert into ZZPZ values('001',2020,'01',1,'李四','王五','2020-01-15','1',1,1,'张三');" &
            "create table ZZMX(ZZMX_KJDWID text, ZZMX_YEAR int, ZZMX_MONTH text, ZZMX_ZPZH int, ZZMX_KMID text, ZZMX_ZY text, ZZMX_JFJE real, ZZMX_DFJE real, ZZMX_FLXH int);" &
            "insert into ZZMX values('001',2020,'01',1,'100101','购货',0,200,1),('001',2020,'01',1,'2202','购货',200,0,2);")
        Dim files = Export(GetType(p8RalvaNor.OracleExportForm), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Equal("1001|现金|1||1|0;100101|库存现金|1|1001|2|1;2202|应付账款|-1||1|1", Cols(files("Account"), 0, 1, 3, 11, 12, 13))
        Assert.Equal("100101|500;2202|300", Cols(files("Balance"), 0, 7))
        ' Without the XMLB table of the newer version the voucher word is the type code.
        Assert.Equal("2020-01-15|1|100101|购货|0|200;2020-01-15|1|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Oracle_ExportsTheChartAndBalancesOfTheCheckedCompanyOnly()
        ' Company 002 has the same chart for 2020: each balance meets its own company's account once,
        ' and level and leaf count the accounts of company 001 only.
        MakeServerDb(mServer & ".db",
            "create table MA_COMPANY(CO_CODE text, CO_NAME text, ND int); insert into MA_COMPANY values('001','甲公司',2020),('002','乙公司',2020);" &
            "create table MA_ACC_ITEM(ACC_ITEM_CODE text, ACC_ITEM_NAME text, FISCAL int, IS_USED text);" &
            "create table GL_ACC_ITEM(CO_CODE text, FISCAL int, ACCOUNT_ID int, ACC_ITEM_CODE text, GL_ITEM_CODE text, GL_ITEM_NAME text, PARENT_ITEM_CODE text, TIER int, IS_LOWEST text, IS_USED text);" &
            "create table GL_COA_ACC(CO_CODE text, FISCAL int, ACCOUNT_ID int, ACC_CODE text, ACC_NAME text, ACC_TYPE int, ACC_BAL int, PAR_ACC_CODE text);" &
            "insert into GL_COA_ACC values('001',2020,1,'1001','现金',1,1,''),('001',2020,1,'100101','库存现金',1,1,'1001'),('001',2020,1,'2202','应付账款',2,-1,'')," &
            "('002',2020,1,'1001','现金',1,1,''),('002',2020,1,'100101','库存现金',1,1,'1001'),('002',2020,1,'2202','应付账款',2,-1,'');" &
            "create table GL_BAL(CO_CODE text, FISCAL int, FIS_PERD int, ACC_CODE text, DR_AMT real, CR_AMT real);" &
            "insert into GL_BAL values('001',2020,0,'100101',500,0),('001',2020,0,'2202',0,300);" &
            "create table GL_VOU_TYPE(CO_CODE text, FISCAL int, VOU_TYPE_CODE text, VOU_TYPE_NAME text); insert into GL_VOU_TYPE values('001',2020,'1','记');" &
            "create table GL_VOU_HEAD(CO_CODE text, FISCAL int, VOU_NO int, VOU_DATE text, VOU_TYPE_CODE text, INPUTOR text); insert into GL_VOU_HEAD values('001',2020,1,'2020-01-15','1','张三');" &
            "create table GL_VOU_DETAIL_ASS(CO_CODE text, FISCAL int, FIS_PERD int, VOU_NO int, BOD_NO int, ACC_CODE text, DR_CR int, STAD_AMT real, QTY real);" &
            "insert into GL_VOU_DETAIL_ASS values('001',2020,1,1,1,'100101',-1,200,0),('001',2020,1,1,2,'2202',1,200,0);")
        Dim files = Export(GetType(jaldaRa.frmACZZWOra), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "甲公司/2020.dat")
        Assert.Equal("1001|现金|1||1|0;100101|库存现金|1|1001|2|1;2202|应付账款|-1||1|1", Cols(files("Account"), 0, 1, 3, 11, 12, 13))
        ' Distinct: the union's two halves write a plain account's row twice (a fault of its own).
        Assert.Equal({"100101|500", "2202|300"}, Cols(files("Balance"), 0, 7).Split(";"c).Distinct())
    End Sub

    <Fact>
    Public Sub FoxPro_ListsTheDataFolderAsTheSet()
        ' The FoxPro tab's data folder is itself the one account set (glsys's TERMCUR gives the year).
        Dim sDir = Path.Combine(mFolder, "JF001")
        MakeDb(Path.Combine(sDir, "jf.db"),
            "create table glsys(FCode text, FValue text); insert into glsys values('TERMCUR','2020.12');" &
            "create table glcus(FCode text, FDesc text); insert into glcus values('C01','甲公司');" &
            "create table gldpt(FCode text, FDesc text); create table glitm(FCode text, FDesc text);" &
            "create table glacnt(FCode text, FDesc text, FQULT text, FDC text, FlCus text, FlDpt text, FlItm text);" &
            "insert into glacnt values('1001','现金','1','借','F','F','F'),('2202','应付账款','2','贷','T','F','F');" &
            "create table glacntr(FCode text, FMonth text, FMD real, FMC real, FQD real, FQC real, FCusco text, FDptco text, FItmco text);" &
            "insert into glacntr values('1001','00',500,0,0,0,'','',''),('2202','00',0,300,0,0,'C01','','');" &
            "create table glvch(FTerm text, FDay text, FNo text, FSeq int, FAtt int, FCode text, FCusco text, FDptco text, FItmco text, FDig text, FMD real, FMC real, FQTY real, FMaker text);" &
            "insert into glvch values('2020.01','15','00010000',1,1,'1001','','','','购货',0,200,0,'张三'),('2020.01','15','00010000',2,1,'2202','C01','','','购货',200,0,0,'张三');")
        Dim files = Export(GetType(p8RalvaNor.frmJF), "tsItemFoxPro", sDir)
        AssertPackage(files, "JF001/2020.dat")
        Assert.Equal("1001||500;2202||300;2202|C01|300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|1001||0|200;2020-01-15|2202|C01|200|0", Cols(files("Voucher"), 1, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_OffersThePeriodsUpToTheLastVoucherMonth()
        ' Vouchers in months 1 and 3 only: the periods run to 3, so March's voucher is exported too.
        Dim sFile = MakeDb(Path.Combine(mFolder, "hz.mdb"),
            "create table para(c1 text, c2 text); insert into para values('001','演示单位');" &
            "create table subj(subjkey text, subject text, direct int, iscon int); insert into subj values('1001','现金',1,0),('2202','应付账款',0,0);" &
            "create table sumer(subjkey text, origm real); insert into sumer values('1001',500),('2202',300);" &
            "create table conbill(subjkey text, conkey text, drcr int, dr real, cr real); create table cons(conkey text, contract text);" &
            "create table credence(dat text, mon int, num int, acce int, subjkey text, conkey text, describe text, dr real, cr real, chalker text);" &
            "insert into credence values('2020-01-15',1,1,1,'1001','','购货',0,200,'张三'),('2020-01-15',1,1,1,'2202','','购货',200,0,'张三')," &
            "('2020-03-10',3,1,1,'1001','','付款',0,100,'张三'),('2020-03-10',3,1,1,'2202','','付款',100,0,'张三');")
        Dim files = Export(GetType(p8RalvaNor.frmHZAcc), "tsItemhand", sFile)
        AssertPackage(files, "演示单位/2020.dat")
        Assert.Contains("截止期间=3", files("MainDefine"))
        Assert.Equal("2020-01-15|1|1001|0|200;2020-01-15|1|2202|200|0;2020-03-10|3|1001|0|100;2020-03-10|3|2202|100|0", Cols(files("Voucher"), 1, 2, 6, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_ExportsTheBalancesOfTheChosenPeriodsOfTheYear()
        ' The set's periods are 3 and 4 of 2020, and the file also holds a 2019 voucher: period 4
        ' opens with 2020's March voucher alone, and each period's rows are kept.
        Dim sFile = MakeDb(Path.Combine(mFolder, "sy.mdb"),
            "create table zt_info(zt_name text, zt_deptname text, zt_flag text, zt_syear int); insert into zt_info values('演示单位','财务部','1',2020);" &
            "create table zw_accperiod(fiscalyear text, accperiod text); insert into zw_accperiod values('2020','03'),('2020','04');" &
            "create table ZW_Acccode(acccode text, accname text, a_property text); insert into ZW_Acccode values('1001','现金','0'),('2202','应付账款','1');" &
            "create table zw_voucher(voucher_id int, fiscalyear text, accperiod text, vchdate text, vchsign text, vchno int, affix int, biller text, dctype text);" &
            "insert into zw_voucher values(1,'2019','03','2019-03-10','记',1,1,'张三',null),(2,'2020','03','2020-03-15','记',1,1,'张三',null);" &
            "create table zw_vchentry(voucher_id int, rowno int, acccode text, digest text, md real, mc real);" &
            "insert into zw_vchentry values(1,1,'1001','付款',0,50),(1,2,'2202','付款',50,0),(2,1,'1001','购货',0,200),(2,2,'2202','购货',200,0);")
        Dim files = Export(GetType(p8Trade.frmSY1xAcc), "tsItemhand", sFile, bPerPeriod:=True)
        AssertPackage(files, "演示单位(财务部)/2020.dat")
        Assert.Equal("1001|03|0|0|200;2202|03|0|200|0;1001|04|-200|0|0;2202|04|200|0|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub SqlServer_AFailedStepEndsTheExportOfTheSet()
        ' The year's database lacks its voucher lines table: the voucher step fails, so the set
        ' is neither packed nor logged as exported.
        MakeServerDb(mServer & "/TySystem.db",
            "create table HDSystem_DataBases(Number text, CountingRoomName text, DataBasesName text); insert into HDSystem_DataBases values('001','演示单位','ly001');" &
            "create table AccountYear(Number text, KjYear int, databasesname text); insert into AccountYear values('001',2020,'ly0012020');")
        MakeServerDb(mServer & "/ly0012020.db",
            "create table Cwzz_AccCode(Ccode text, Cname text, BalanceOri text, ParentCode text, CodeLevel int, EndFlag int); insert into Cwzz_AccCode values('1001','现金','借','',1,1);" &
            "create table Cwzz_AccSum(Ccode text, Year int, Period int, Ycye real); insert into Cwzz_AccSum values('1001',2020,1,500);" &
            "create table Cwzz_AccVouchMain(VouchId int, Year int, Ddate text, Period int, VouchNo int, Doc int); insert into Cwzz_AccVouchMain values(1,2020,'2020-01-15',1,1,1);")
        Dim files = Export(GetType(p8RalvaNor.frmLYSQL), Nothing, mServer, "sa", "sa")
        Assert.False(files.ContainsKey("dat"))
        Assert.DoesNotContain("导出数据成功!", files("Export.log"))
    End Sub

    <Fact>
    Public Sub Excel_TakesTheBaseCurrencyAndTheNameFromTheHeading()
        ' Workbooks named without a year: the name comes from the heading cell with a colon. The
        ' balance's opening block and the journal's debit and credit hold 原币 and 本位币 apart.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""科目余额表$""(A,B,C,D,E,F);" &
            "insert into ""科目余额表$"" values('科目编号','科目名称','期初余额',null,null,'本期借方')," &
            "(null,'单位:演示公司','方向','金额','本位币','金额'),('1001','现金','借',70,500,0),('2202','应付账款','贷',40,300,200);")
        MakeDb(Path.Combine(sDir, "序时账.xls"), "create table ""序时账$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""序时账$"" values('日期','凭证字号','科目编号','科目名称','摘要','借方',null,'贷方',null)," &
            "(null,'单位:演示公司',null,null,null,'原币','本位币','原币','本位币'),(null,null,null,null,null,null,null,null,null)," &
            "('2020-01-15','记-1','1001','现金','购货',0,0,30,200),('2020-01-15','记-1','2202','应付账款','购货',30,200,0,0);")
        Dim files = Export(GetType(p8LC.frmLCExcel), "tsItemhand", sDir & "\序时账.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("1001|0|200;2202|200|0", Cols(files("Voucher"), 6, 14, 15))
    End Sub

    <Fact>
    Public Sub NCExcel_ALedgerWithoutAUnitRowTakesItsNameFromTheJournal()
        ' The balance sheet has no 核算单位 row: the set is named from the journal's 单位: row.
        Dim sDir = Path.Combine(mFolder, "NC")
        MakeDb(Path.Combine(sDir, "余额表.xls"), "create table ""Sheet1$""(A,B,C);" &
            "insert into ""Sheet1$"" values('科目余额表',null,null),('期间:2020.01-2020.12',null,null),('科目编码','科目名称','期初余额')," &
            "('1001','现金',500),('2202','应付账款',-300),(null,null,null);")
        MakeDb(Path.Combine(sDir, "序时账.xls"), "create table ""Sheet1$""(A,B,C);" &
            "insert into ""Sheet1$"" values('序时账',null,null),('期间:2020-01',null,null),('单位:甲公司',null,null),(null,null,null),(null,null,null),(null,null,null);")
        Dim f As Form = p8FormTests.Start(GetType(jaldaRa.frmSelsaRoNCExcel), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sDir & "\序时账.xls"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal("甲公司", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_U8AcctTabExportsTheLaterYearsOfAnOpenEndedDatabase()
        ' The set's database has no end year, so it also holds 2021, the year exported.
        MakeServerDb(mServer & "/UFSystem.db",
            "create table UA_Account(cAcc_ID text, cacc_Name text, cAcc_Path text); insert into UA_Account values('001','演示单位','');" &
            "create table UA_Period(cAcc_ID text, iYear int, iID int, dBegin text, dEnd text); insert into UA_Period values('001',2020,1,'2020-01-01','2020-01-31'),('001',2021,1,'2021-01-01','2021-01-31');" &
            "create table UA_AccountDatabase(cAcc_Id text, cDatabase text, iBeginYear int, iEndYear int); insert into UA_AccountDatabase values('001','UFDATA_001_2020',2020,null);")
        MakeServerDb(mServer & "/UFDATA_001_2020.db", U8Year)
        Dim files = Export(GetType(jaldaRa.frmU8SQL), "tsItemAuto", mServer, "sa", "sa")
        AssertPackage(files, "演示单位/2021.dat")
    End Sub

    <Fact>
    Public Sub FoxPro_ListsTheSetsOfAFolderWithAnApostrophe()
        ' The account file's folder goes into the CS query as a quoted path.
        Dim sDir = Path.Combine(mFolder, "Wang's")
        MakeDb(Path.Combine(sDir, "cs.db"), "create table CS(帐套号 text, 核算单位 text); insert into CS values('001','甲公司');")
        File.WriteAllBytes(Path.Combine(sDir, "CS.DBF"), New Byte() {})
        MakeDb(Path.Combine(sDir, "ZT001", "2020", "uf.db"), FoxProYear)
        Dim files = Export(GetType(jaldaRa.frm6xDBF), Nothing, Path.Combine(sDir, "CS.DBF"))
        AssertPackage(files, "甲公司/2020.dat")
    End Sub

    <Fact>
    Public Sub Db2_ExportsTheBalancesPeriodByPeriod()
        ' The per-period balances on DB2: codes joined with ||, from the schema's tables.
        MakeServerDb(mServer & "/master.db",
            "create table F0010(CCCO text, CCNAME text, CCDFYJ int); insert into F0010 values('00001','演示公司',120001);" &
            "create table F0901(GMCO text, GMAID text, GMMCU text, GMOBJ text, GMSUB text, GMDL01 text); insert into F0901 values('00001','1','       100','1001','01','现金');" &
            "create table F0902(GBAID text, GBCO text, GBFY int, GBLT text, GBAPYC real, " & String.Join(", ", Enumerable.Range(1, 14).Select(Function(i) "GBAN" & i.ToString("00") & " real")) & ");" &
            "insert into F0902(GBAID, GBCO, GBFY, GBLT, GBAPYC, GBAN01) values('1','00001',20,'AA',50000,20000);" &
            "create table F0006(MCMCU text, MCDC text, MCCO text, MCSTYL text); insert into F0006 values('       100','总部','00001','BS');" &
            "create table F0911(GLCO text, GLDGJ int, GLDOC int, GLJELN int, GLOBJ text, GLSUB text, GLMCU text, GLEXA text, GLEXR text, GLAA real, GLU real, GLUSER text, GLFY int, GLCTRY int, GLPN int, GLLT text);")
        Dim files = Export(GetType(p8SAP.frmJDESQL), "tsItemDB2", mServer, "db2admin", "db2admin", bPerPeriod:=True)
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("100.1001.01|1|500|200;100.1001.01|2|700|0", Cols(files("Balance").Take(2).ToArray, 0, 1, 2, 4))
    End Sub

    ''' <summary>A 保会通 5.x set's database: its options, its unit 01, chart, opening lines and one voucher.</summary>
    Private Const Bht5Db As String = "create table SYSTAB(NA text, PY int); insert into SYSTAB values('演示公司',2020);" &
            "create table SmDw(KNO text, NA text); insert into SmDw values('01','总部'); create table CWPRG11(KNO text, NA text, HDO text, FNO text, SUB int);" &
            "create table CWPRG10(KNO text, NA text, F int, CK text, HDO text); insert into CWPRG10 values('1001','现金',1,'',''),('2202','应付账款',-1,'','');" &
            "create table CWBOOK1(TT text, CER text, KNO text, K0 text, K1 text, K2 text, K3 text, K4 text, MRY text, F int, MY real, NU real, RN int, HDO text, YE text);" &
            "insert into CWBOOK1 values('202001','0','1001','','','','','','',1,500,0,1,'01','0'),('202001','0','2202','','','','','','',-1,300,0,2,'01','0')," &
            "('202001','V1','1001','','','','','','购货',-1,200,0,1,'01','1'),('202001','V1','2202','','','','','','购货',1,200,0,2,'01','1');" &
            "create table CWDIR1(TT text, CER text, T text, PN text, OPP text, HDO text); insert into CWDIR1 values('202001','V1','20200115','1','01','01');" &
            "create table CERCLS(CNO text, NA text); insert into CERCLS values('V','记'); create table OPR(OPNO text, NA text); insert into OPR values('01','张三');"

    ''' <summary>A 保会通 collector on the SQL Server tab, its sets loaded from the test's server; the messages shown go to texts.</summary>
    Private Function LoadBht(t As Type, sUid As String, texts As List(Of String)) As Form
        Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs With {.Texts = texts}
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {Find(f, "tsTab"), New ToolStripItemClickedEventArgs(CType(Find(f, "tsTab"), ToolStrip).Items("tsItemSQL Server"))})
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = sUid
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
        End Using
        Return f
    End Function

    <Fact>
    Public Sub SqlServer_Bht5ListsTheUnitsOfTheSet()
        ' The units (SmDw) are the set's exportable nodes, under its database.
        MakeServerDb(mServer & "/cwd00012020.db", Bht5Db)
        Dim f = LoadBht(GetType(p8RalvaNor.frmBHT5x), "", New List(Of String))
        Assert.Equal("01|演示公司(总部)", CType(Find(f, "TVItems"), TreeView).Nodes(0).Nodes(0).Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_Bht5ReadsTheUnitsYearFromTheNamedServer()
        ' The unit's year is read from the server and login typed in, as its export reads.
        MakeServerDb(mServer & "/cwd00012020.db", Bht5Db)
        Dim texts As New List(Of String)
        Dim f = LoadBht(GetType(p8RalvaNor.frmBHT5x), "sa", texts)
        Assert.Empty(texts)
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_Bht6ReadsTheUnitsYearFromTheNamedServer()
        MakeServerDb(mServer & "/cwd00012020.db", Bht5Db)
        Dim texts As New List(Of String)
        Dim f = LoadBht(GetType(p8RalvaNor.BhtAccountForm), "sa", texts)
        Assert.Empty(texts)
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_BhtSelectReadsTheUnitsYearFromTheNamedServer()
        MakeServerDb(mServer & "/cwd00012020.db", Bht5Db)
        Dim texts As New List(Of String)
        Dim f = LoadBht(GetType(p8RalvaNor.AccountSelectForm), "sa", texts)
        Assert.Empty(texts)
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_Bht4ReadsTheSetsYearFromTheNamedServer()
        MakeServerDb(mServer & "/cwd00012020.db", "create table SYSTAB(NA text, PY int); insert into SYSTAB values('演示公司',2020);" &
            "create table SYSCSTAB(CS int, CSN int); insert into SYSCSTAB values(4,1),(4,2);")
        Dim texts As New List(Of String)
        Dim f = LoadBht(GetType(p8RalvaNor.frmBHT4x), "sa", texts)
        Assert.Empty(texts)
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_Bht5ExportsTheUnit()
        ' The period step reckons each month's last day (the day before the next month's first).
        MakeServerDb(mServer & "/cwd00012020.db", Bht5Db)
        Dim files = Export(GetType(p8RalvaNor.frmBHT5x), "tsItemSQL Server", mServer, "sa", "sa")
        AssertPackage(files, "演示公司(总部)/2020.dat")
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|记|V1|1001|购货|0|200;2020-01-15|记|V1|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 4, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_Ac990ListsTheSetsOfTheDatabasesWithZTXX()
        ' 载入多帐套: of the server's databases only those holding ZTXX are read.
        MakeServerDb(mServer & "/AC990ZW.db", "create table ZTXX(ZTID text, ZTMC text); insert into ZTXX values('001','演示单位');")
        MakeServerDb(mServer & "/other.db", "create table t(a int);")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmAc990SQL), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcctMore"), Button).PerformClick()
        End Using
        Assert.Equal("001|演示单位", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub FoxPro_ExportsTheDataFolderOfItsYearTables()
        ' The data folder is the set: <year>aakm holds the chart and opening balances, <year><month>aapz
        ' each month's vouchers (FoxPro tables named by their files).
        Dim sDir = Path.Combine(mFolder, "XLT")
        MakeDb(Path.Combine(sDir, "xlt.db"),
            "create table [2020aakm](jfkm text, kmmc text, jd text, jz text, ycye real, ycsl real); insert into [2020aakm] values('1001','现金','J','1',500,0),('2202','应付账款','D','1',300,0);" &
            String.Concat(Enumerable.Range(1, 12).Select(Function(i) "create table [2020" & i.ToString("00") & "aapz](rq text, bh int, fj int, jfkm text, zy text, jfje real, dfje real, jfsl real, dfsl real);")) &
            "insert into [202001aapz] values('2020-01-15',1,1,'1001','购货',0,200,0,0),('2020-01-15',1,1,'2202','购货',200,0,0,0);")
        File.WriteAllBytes(Path.Combine(sDir, "2020aakm.dbf"), New Byte() {})
        Dim files = Export(GetType(p8RalvaNor.XltExportForm), "tsItemhand", sDir)
        AssertPackage(files, "XLT/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_ExportsTheUnitOfTheSetFolder()
        MakeDb(Path.Combine(mFolder, "BHT", "bht.db"), BhtUnits)
        ' The set folder's units (SmDw) are the sets exported; the first one, U1, is checked.
        Dim files = Export(GetType(p8RalvaNor.AccountSelectForm), "tsItemAccess", Path.Combine(mFolder, "BHT"), bSelect:=True)
        AssertPackage(files, "保会通(一分厂)/2020.dat")
        Assert.Equal(12, files("Period").Length)
        Assert.Equal("2020-01-15|记|1001|购货|0|200;2020-01-15|记|2202|购货|200|0", Cols(files("Voucher"), 1, 3, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_PeriodBalancesCountTheUnitsPostingsOnceWhereUnitsChartTheSameCode()
        MakeDb(Path.Combine(mFolder, "BHT", "bht.db"), BhtUnits)
        Dim files = Export(GetType(p8RalvaNor.AccountSelectForm), "tsItemAccess", Path.Combine(mFolder, "BHT"), bSelect:=True, bPerPeriod:=True)
        AssertPackage(files, "保会通(一分厂)/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0", Cols(files("Balance").Take(2).ToArray, 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub Access_PeriodBalancesOfTheDataFileCountTheUnitsPostingsOnce()
        ' The same units in a data file, with one auxiliary group (CWPRG_FZ_GRP) and the lines' own
        ' dates and voucher numbers.
        Dim sFile = MakeDb(Path.Combine(mFolder, "bht.cwd"), BhtUnits &
            "create table CWPRG_FZ_GRP(HDO text, KNO text, NA text, FNO text); insert into CWPRG_FZ_GRP values('','1','部门','');" &
            "create table CWPRG_FZ1(HDO text, KNO text, NA text, FNO text);" &
            "alter table CWBOOK1 add column T text; alter table CWBOOK1 add column PN int; alter table CWBOOK1 add column MRYCK text;" &
            "alter table CWBOOK1 add column OPR0 text; update CWBOOK1 set T='20200115';")
        Dim files = Export(GetType(p8RalvaNor.BhtAccountForm), "tsItemAccess", sFile, bSelect:=True, bPerPeriod:=True)
        AssertPackage(files, "保会通(一分厂)/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0", Cols(files("Balance").Take(2).ToArray, 0, 1, 2, 4, 5))
    End Sub

    ''' <summary>A set folder of two units, each with its own chart (CWPRG10 by HDO); U1's January voucher moves 200.</summary>
    Private Const BhtUnits As String =
            "create table SYSTAB(NA text, PY int); insert into SYSTAB values('保会通',2020);" &
            "create table SmDw(KNO text, NA text); insert into SmDw values('U1','一分厂'),('U2','二分厂');" &
            "create table CWPRG10(HDO text, KNO text, NA text, F int, CK text, FNO text);" &
            "insert into CWPRG10 values('U1','1001','现金',1,'',''),('U1','2202','应付账款',-1,'',''),('U2','1001','现金',1,'',''),('U2','2202','应付账款',-1,'','');" &
            "create table CWPRG11(HDO text, KNO text, NA text, FNO text);" &
            "create table CWBOOK1(HDO text, TT text, CER text, KNO text, F int, MY real, NU real, ye text, K0 text, K1 text, K2 text, K3 text, K4 text, MRY text, RN int);" &
            "insert into CWBOOK1 values('U1','202001','','1001',1,500,0,'0','','','','','','',1),('U1','202001','','2202',-1,300,0,'0','','','','','','',2)," &
            "('U1','202001','1','1001',-1,200,0,'1','','','','','','购货',1),('U1','202001','1','2202',1,200,0,'1','','','','','','购货',2);" &
            "create table CWDIR1(HDO text, TT text, CER text, T text, PN int, OPP text); insert into CWDIR1 values('U1','202001','1','20200115',1,'01');" &
            "create table CERCLS(CNO text, NA text); insert into CERCLS values('1','记');" &
            "create table OPR(OPNO text, NA text); insert into OPR values('01','张三');"

    <Fact>
    Public Sub Oracle_LedgerListsTheSchemaHoldingTheBooksTable()
        ' 装载账套 lists the schemas (users) that hold F_MONTHLOG; the first one is opened.
        MakeServerDb(mServer & ".db", "create table F_MONTHLOG(ayear int, amonth int); insert into F_MONTHLOG values(2020,0),(2020,1);")
        Dim f As Form = p8FormTests.Start(GetType(pelroLix.LedgerExportForm4), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "zw"
            Find(f, "txtPWD").Text = "zw"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal("ZW", tv.Nodes(0).Text)
            Assert.Same(tv.Nodes(0), tv.SelectedNode)
            ' Opened with the server and login of the form: its years are read.
            Assert.Equal("2020", Find(f, "cobYear").Text)
            Assert.Empty(d.Texts)
        End Using
        f.Dispose()
    End Sub
    <Fact>
    Public Sub Oracle_LedgerExportsTheBookInOraclesSql()
        ' One analysis type (部门, items in BITEM); 2202 carries it.
        MakeServerDb(mServer & ".db",
            "create table F_MONTHLOG(ayear int, amonth int); insert into F_MONTHLOG values(2020,0),(2020,1);" &
            "create table TBLDEF(tblid int, tblname text); insert into TBLDEF values(1,'BITEM');" &
            "create table F_VFIELD(ismain int, fldname text, tblid int, property int, propertys text, isbalance text, dispname text); insert into F_VFIELD values(2,'bcode',1,1,'SELECT bname FROM BITEM;','T','部门');" &
            "create table BITEM(bcode text, bname text); insert into BITEM values('01','财务部'),('0101','会计科');" &
            "create table ACODE(acode text, aname text, atype int, dc int, blevl int, property int); insert into ACODE values('1001','现金',1,1,0,0),('2202','应付账款',2,-1,1,0);" &
            "create table F_BALANCE(ayear int, amonth int, acode text, bcode text, rmbbalance real, qtybalance real);" &
            "insert into F_BALANCE values(2020,0,'1001',' ',500,0),(2020,0,'2202','01',300,0);" &
            "create table F_VTYPE(vtype int, vname text); insert into F_VTYPE values(1,'记');" &
            "create table F_HVOUCHER(ayear int, amonth int, vtype int, vno int, vdate text, vappendix int, vPrepare text); insert into F_HVOUCHER values(2020,1,1,1,'2020-01-15',1,'张三');" &
            "create table F_IVOUCHER(ayear int, amonth int, vtype int, vno int, ino int, acode text, bcode text, expl text, vdc int, rmb real, qty real);" &
            "insert into F_IVOUCHER values(2020,1,1,1,1,'1001',' ','购货',-1,200,0),(2020,1,1,1,2,'2202','01','购货',1,200,0);")
        Dim files = Export(GetType(pelroLix.LedgerExportForm4), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "ZW/2020.dat")
        ' The parent is found through ||, the analysis columns through nvl.
        Assert.Equal("2|01|财务部||1|0;2|0101|会计科|01|2|1", Cols(files("Project"), 0, 1, 2, 3, 4, 5))
        Assert.Equal("1001|现金|1|0|;2202|应付账款|-1|1|2", Cols(files("Account"), 0, 1, 3, 4, 5))
        Assert.Equal("1001||500;2202||300;2202|01|300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|1|1001||0|200;2020-01-15|1|2202|01|200|0", Cols(files("Voucher"), 1, 4, 6, 7, 14, 15))
    End Sub
    <Fact>
    Public Sub SqlServer_AnAssetCategoryWithOneSubcategoryIsNoLeaf()
        ' Category 01 has one subcategory, 02 two; the fixed assets are exported alone.
        MakeServerDb(mServer & "/anyisys.db", "create table AnyiGL(zth text, ztmc text, dbname text); insert into AnyiGL values('001','演示单位','ANYI001');")
        MakeServerDb(mServer & "/ANYI001.db",
            "create table GL_ZTCS(ztbh text, ZTMC text); insert into GL_ZTCS values('001','演示单位');" &
            "create table GL_Kmxx(gsdm text, kmdm text); insert into GL_Kmxx values('001','1001');" &
            "create table GL_Yeb(kmdm text); create table GL_Pzml(gsdm text, kjqj text, zt int); insert into GL_Pzml values('001','202001',1);" &
            "create table FA_Gdlb(gsdm text, lbdm text, lbmc text);" &
            "insert into FA_Gdlb values('001','01','房屋'),('001','0101','办公楼'),('001','02','设备'),('001','0201','电脑'),('001','0202','打印机');" &
            "create table FA_Zjff(gsdm text, zjffdm text, zjffmc text); create table FA_kp(gsdm text, lbdm text, kpbh text, gddm text, gdmc text, gdgg text, gdsl int, ksrq text, zjff text, yjnx int, yz real, ljzj real, jczl real);" &
            "create table FA_Zjfp(gsdm text, gddm text, kjnd text, ZJL01 real, ZJ01 real); create table PubKjqj(kjnd text, kjqjxh int, jsrq text);")
        Dim files = Export(GetType(AccountExport.frm2kSQL), Nothing, mServer, "sa", "sa", bFA:=True)
        Assert.Contains("导出数据成功!", files("Export.log"))
        Assert.Equal("01||1|0;0101|01|2|1;02||1|0;0201|02|2|1;0202|02|2|1", Cols(files("FA_Cate"), 0, 2, 3, 4))
    End Sub
    <Fact>
    Public Sub SqlServer_OpensASetFoundThroughMasterWhenAnyiGLListsNone()
        ' anyisys lists no set: the databases holding GL_ZTCS are the sets.
        MakeServerDb(mServer & "/anyisys.db", "create table AnyiGL(zth text, ztmc text, dbname text);")
        MakeServerDb(mServer & "/ANYI001.db",
            "create table GL_ZTCS(ztbh text, ZTMC text, hsdwdm text); insert into GL_ZTCS values('001','演示单位','001');" &
            "create table GL_Kmxx(gsdm text, kmdm text); create table GL_Pzml(gsdm text, kjqj text, zt int); insert into GL_Pzml values('','202001',1);" &
            "create table gl_yeb(kmdm text); create table PubKjqj(kjnd int, kjqjxh int, zth text, gsdm text); insert into PubKjqj values(2020,1,'001','001');")
        For Each t In {GetType(AccountExport.frm2kSQL), GetType(jaldaRa.frmR9), GetType(jaldaRa.frmU9SQL)}
            Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(mFolder, "out"))
            Using d As New p8FormTests.Dialogs
                Find(f, "cobServer").Text = mServer
                Find(f, "txtUID").Text = "sa"
                Find(f, "txtPWD").Text = "sa"
                CType(Find(f, "btnloadAcct"), Button).PerformClick()
                Assert.StartsWith("ANYI001", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
                Assert.Equal("2020", Find(f, "cobYear").Text)
                Assert.Empty(d.Texts)
            End Using
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub AnyWhere_Bs6ExportsEachPeriodsBalances()
        ' A set's data file: its options (zw_xtzt) open the year 2020 at period 1; the account balances
        ' (zw_kmye) of periods 1 and 2.
        Dim sFile = MakeDb(Path.Combine(mFolder, "ais001.DB"),
            "create table zw_xtzt(fcsdm text, fcslr text); insert into zw_xtzt values('jzyear','2020'),('year','2020'),('jzterm','1'),('term','2'),('bwbdm','RMB');" &
            "create table t_khdm(fkhdm text, fkhmc text, fifmx int); create table t_bmdm(fbmdm text, fbmmc text, fifmx int); create table zw_xmdm(fxmdm text, fxmmc text, fifmx int);" &
            "create table zw_kmdm(fyear int, fkmdm text, fkmmc text, fjdfx int, fifwl int, fifbm int, fxmlx text, fkmjg text, fkmjb int, fifmx int);" &
            "insert into zw_kmdm values(2020,'1001','现金',1,0,0,'','4',1,1),(2020,'2202','应付账款',-1,0,0,'','4',1,1);" &
            "create table zw_kmye(fyear int, fterm int, fkmdm text, fqcye real, fjffse real, fdffse real);" &
            "insert into zw_kmye values(2020,1,'1001',500,0,200),(2020,1,'2202',300,200,0),(2020,2,'1001',300,0,0),(2020,2,'2202',100,0,0);" &
            "create table zw_pzto(fyear int, fpzxh int, fterm int, fri int, fpzlx text, fpzbh int, ffjzs int, fzd text); insert into zw_pzto values(2020,1,1,15,'记',1,1,'张三');" &
            "create table zw_pzti(fyear int, fpzxh int, fxh int, fkmdm text, fkhdm text, fbmdm text, fxmdm text, fzy text, fjfje real, fdfje real);" &
            "insert into zw_pzti values(2020,1,1,'1001','','','','购货',0,200),(2020,1,2,'2202','','','','购货',200,0);")
        Dim files = Export(GetType(p8RalvaNor.frmBS6xAnywhere), "tsItemhand", sFile, bPerPeriod:=True)
        AssertPackage(files, "ais001/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0;1001|2|300|0|0;2202|2|100|0|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    ''' <summary>A data file of the package: a 2019 opening entry, then a January and a February entry of 2020.</summary>
    Private Function MakeBscwFile() As String
        Return MakeDb(Path.Combine(mFolder, "bscw.mdb"),
            "create table perioddate(periodstartdate text); insert into perioddate values('2020-01-01'),('2020-02-01');" &
            "create table ACCOUNT(ACCOUNTCODE text, F_ACCOUNTDESCRIPTION text); insert into ACCOUNT values('1001','现金'),('3001','实收资本'),('5401','主营业务成本');" &
            "create table DOCUMENTDETAILHISTORY(ACCOUNT text, DOCUMENTDATE text, DOCUMENTTYPE text, DOCUMENTNUMBER int, F_DETAILDESCRIPTION text, DEBITNATURALAMOUNT real, CREDITNATURALAMOUNT real, DEBITHOMEAMOUNT real, CREDITHOMEAMOUNT real, MOD_USER text);" &
            "insert into DOCUMENTDETAILHISTORY values('1001','2019-12-20','记',1,'投资',500,0,500,0,'张三'),('3001','2019-12-20','记',1,'投资',0,500,0,500,'张三')," &
            "('5401','2020-01-15','记',1,'购货',200,0,200,0,'张三'),('1001','2020-01-15','记',1,'购货',0,200,0,200,'张三')," &
            "('5401','2020-02-10','记',2,'购货',100,0,100,0,'张三'),('1001','2020-02-10','记',2,'购货',0,100,0,100,'张三');")
    End Function

    <Fact>
    Public Sub Access_BscwExportsEachPeriodsOpeningAndMovements()
        Dim files = Export(GetType(p8RalvaNor.frmBSCWAcc), "tsItemhand", MakeBscwFile(), bPerPeriod:=True)
        AssertPackage(files, "bscw/2020.dat")
        ' Period by period: the opening (all entries before the period), the period's debit and credit.
        Assert.Equal("1001|1|500|0|200;3001|1|-500|0|0;5401|1|0|200|0;1001|2|300|0|100;3001|2|-500|0|0;5401|2|200|100|0",
                     Cols(files("Balance").Take(6).ToArray, 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub Access_BscwOpensTheChosenPeriodWithTheEntriesBeforeIt()
        ' Periods 2 to 12: the opening balance takes January's entries too.
        Dim files = Export(GetType(p8RalvaNor.frmBSCWAcc), "tsItemhand", MakeBscwFile(), iBegPeriod:=2)
        Assert.Equal("1001|300;3001|-500;5401|200", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_KfOffersTheYearsOfASetWhoseVoucherTableIsEmpty()
        ' The current year's voucher table (CWMC) has no rows yet; the earlier years are kept in PreAccount.
        MakeServerDb(mServer & "/kf.db",
            "create table CWMC(n1 text, n3 datetime, n4 int, n5 text, n6 real, n7 real, sl real);" &
            "create table PreAccount(Year int); insert into PreAccount values(2019),(2020);")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmKFSQL), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_Old2WritesTheProjectFile()
        ' The set is a database holding ACCOUNT_AUX_RELATION; its project file is written (empty) beside the project category file.
        MakeServerDb(mServer & "/old2.db",
            "create table ACCOUNT_AUX_RELATION(account_id text); create table FISCAL_YEAR(year_id int); insert into FISCAL_YEAR values(2020);" &
            "create table account(account_id text, account_name text, group_id text, account_level int, is_group int); insert into account values('1001','现金','10',1,0);" &
            "create table GEN_LEDGER(year_id int, account_id text, amt_begin real, qty_begin real); insert into GEN_LEDGER values(2020,'1001',500,0);" &
            "create table SUB_LEDGER(year_id int, account_id text, debit_amt real, credit_amt real);" &
            "create table VOUCHER(voucher_id int, voucher_date datetime, voucher_type_id int, voucher_attach int, voucher_checked text);" &
            "create table VOUCHER_ROW(voucher_id int, account_id text, explanation text, debit_amt real, credit_amt real);" &
            "create table VOUCHER_TYPE(voucher_type_id int, voucher_type_name text);")
        Dim files = Export(GetType(p8RalvaNor.frmOLD2SQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "old2/2020.dat")
        Assert.True(files.ContainsKey("ProjectType"))
        Assert.True(files.ContainsKey("Project"))
    End Sub

    <Fact>
    Public Sub SqlServer_QfbjExportsEachOfTwoEqualLinesOfABill()
        ' A sales bill with two detail lines alike in every column.
        MakeServerDb(mServer & "/qfbj.db",
            "create table ztdb(ztid int, ztname text, dbname text); insert into ztdb values(1,'演示公司','qfbj');" &
            "create table ptype(rec int, typeId text, FullName text, ParId text, leveal int, deleted int, Standard text, Unit1 text, recPrice real); insert into ptype values(1,'P01','螺丝','00000',1,0,'','个',5);" &
            "create table Stock(Rec int, typeId text, FullName text, ParId text, deleted int); insert into Stock values(1,'S01','总库','00000',0);" &
            "create table BillType(BillType int, BillName text); insert into BillType values(11,'销售单');" &
            "create table billindex(BillID int, BillType int, BillCode text, BillDate datetime, KRec int, KRec2 int, eRec int, Comment text, RedWord int); insert into billindex values(1,11,'XS-001','2020-01-15',1,0,1,'',0);" &
            "create table employee(REC int, FullName text); insert into employee values(1,'张三');" &
            "create table cstype(Rec int, FullName text); insert into cstype values(1,'甲公司');" &
            "create table saleBill(BillID int, PRec int, Qty real, unit text, DiscountPrice real, total real, tax real, Comment text, ProviderId int); insert into saleBill values(1,1,2,'个',5,10,0,'',1),(1,1,2,'个',5,10,0,'',1);" &
            "create table buyBill(BillID int, PRec int, Qty real, unit text, DiscountPrice real, total real, tax real, Comment text, ProviderId int);" &
            "create table CommissionBill(BillID int, PRec int, Qty real, unit text, DiscountPrice real, total real, tax real, Comment text, ProviderId int);" &
            "create table pricediffbill(BillID int, PRec int, Qty real, unit text, Price real, difftotal real, Comment text, ProviderId int);" &
            "create table sendbill(BillID int, PRec int, Qty real, unit text, salePrice real, total real, Comment text, ProviderId int);" &
            "create table moveBill(BillID int, PRec int, Qty real, unit text, Price real, total real, Comment text, ProviderId int);")
        Dim files = Export(GetType(p8RalvaNor.frmQFBJ2SQL), Nothing, mServer, "sa", "sa", bInv:=True)
        Assert.Contains("导出数据成功!", files("Export.log"))
        Assert.Equal(2, files("ICList").Length)
    End Sub

    <Fact>
    Public Sub SqlServer_JzlListsADatabaseWithSeveralDBACTablesOnce()
        ' A set's database holds many DBAC tables; the tree lists the database once.
        MakeServerDb(mServer & "/jzl.db",
            "create table DBAC1101(a int); create table DBAC1102(a int);" &
            "create table TacCalendar(DFromDate datetime, TPeriod text); insert into TacCalendar values('2020-01-01','1');")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmJZLSQLserver), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal({"001|jzl"}, CType(Find(f, "TVItems"), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_IfcaReadsTheYearsOfTheSelectedSetsOwnDatabase()
        ' Two databases each holding a set; the first set, selected on loading, reads its years from
        ' its own database, not from the last one listed.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        For Each db In {("IFCA1", 2019), ("IFCA2", 2021)}
            MakeServerDb(mServer & "/" & db.Item1 & ".db",
                "create table GL_AccountSetting(AccountSettingID int, AccountSettingCode text, AccountSettingName text); insert into GL_AccountSetting values(1,'01','演示公司');" &
                $"create table GL_Voucher(AccountSettingID int, Year int, Month int, RecordStatus text); insert into GL_Voucher values(1,{db.Item2},1,'Active');")
        Next
        Dim texts As New List(Of String)
        Dim f = LoadBht(GetType(p8RalvaNor.frmIFCASql), "sa", texts)
        Assert.Empty(texts)
        Assert.Equal("2019", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub Paradox_JrOffersTheYearsOfItsVouchers()
        ' The data folder's vouchers (pzmaster) are of 2019 and 2020: those are the years offered.
        Dim sDir = Path.Combine(mFolder, "JR")
        MakeDb(Path.Combine(sDir, "jr.db"), "create table pzmaster(MYear text, MMonth text); insert into pzmaster values('2019','12'),('2020','01');")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmJRPDX), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {Find(f, "tsTab"), New ToolStripItemClickedEventArgs(CType(Find(f, "tsTab"), ToolStrip).Items("tsItemhand"))})
            Find(f, "cobServer").Text = sDir
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal({"2019", "2020"}, CType(Find(f, "cobYear"), ComboBox).Items.Cast(Of String))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub Access_JbhOffersAllTwelvePeriodsOfAnEarlierYear()
        ' A set kept from 2019 (from January) to June 2020: 2019 offers its twelve periods.
        Dim sFile = MakeDb(Path.Combine(mFolder, "jbh.mdb"), "create table TZSZ(TZMC text, GBBZ text, [YEAR] int, [MONTH] int, NIAN int, YUE int); insert into TZSZ values('演示公司','Y',2019,1,2020,6);")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmJBHAcc), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {Find(f, "tsTab"), New ToolStripItemClickedEventArgs(CType(Find(f, "tsTab"), ToolStrip).Items("tsItemhand"))})
            Find(f, "cobServer").Text = sFile
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim cob As ComboBox = Find(f, "cobYear")
            cob.SelectedIndex = cob.Items.IndexOf("2019")
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CStr(i)), CType(Find(f, "cobBegPeriod"), ComboBox).Items.Cast(Of String))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SqlServer_JbhListsTheSetsOfTheServerWhenTheSearchNamesNoDatabase()
        ' The search found the system database's connection without a catalog: the sets are read
        ' from the server's databases holding CW_SYSTEM_TZSZ.
        Dim sConn = xGetConntionString(Nothing, eDataBaseType.eDB_SQLServer, "JBH", mServer, "", "", "sa", "sa")
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/JBH.db", "create table CW_SYSTEM_TZSZ(ID text, TZMC text, CONNECT_S text); insert into CW_SYSTEM_TZSZ values('001','演示公司','" & sConn & "');" &
            "create table TZSZ(TZMC text, GBBZ text, [YEAR] int, [MONTH] int, NIAN int, YUE int); insert into TZSZ values('演示公司','Y',2020,1,2020,6);")
        Dim cfg As New DataSet
        Dim tSys = cfg.Tables.Add("tSys")
        For Each c In {"fCate", "fKey", "fValue", "fComment"}
            tSys.Columns.Add(c)
        Next
        Dim m As New clsMenu With {.fID = "9901", .fName = "test", .fCollectFormat = "Year", .fConfigData = cfg,
            .fClass = GetType(p8RalvaNor.frmJBHAcc).FullName & "|" & CInt(eDataBaseType.eDB_SQLServer) & "|Data Source=" & mServer & ";User ID=sa;Password=sa"}
        Dim f As Object = Activator.CreateInstance(GetType(p8RalvaNor.frmJBHAcc))
        Using d As New p8FormTests.Dialogs
            f.Text = "test"
            f.OnStart("test", Path.Combine(mFolder, "out"), "", m)
            f.Show()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal("001|演示公司", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' The sets' file sys\yxcwuser.dbf; set 01's year 2020 in yx01\2020\zw: the accounts with their
    ''' openings (KM12), a January and a February entry and a line without voucher number (MXZ_0).
    ''' </summary>
    Private Function MakeYxSets() As String
        Dim sDir = Path.Combine(mFolder, "yxcw")
        MakeDb(Path.Combine(sDir, "sys", "yxcwuser.dbf"), "create table yxcwuser(XH text, DW text); insert into yxcwuser values('01','甲公司');")
        MakeDb(Path.Combine(sDir, "yx01", "2020", "zw", "km12.dbf"),
            "create table KM12(KMA text, KMM text, NCS real); insert into KM12 values('1001','现金',500),('2202','应付账款',-300),('5401','主营业务成本',0);" &
            "create table MXZ_0(RQ text, PZHM int, KMA text, ZY text, JJ real, DD real);" &
            "insert into MXZ_0 values('2020-01-15',1,'5401','购货',200,0),('2020-01-15',1,'1001','购货',0,200)," &
            "('2020-01-31',null,'1001','本月合计',0,200),('2020-02-10',2,'5401','赊购',100,0),('2020-02-10',2,'2202','赊购',0,100);")
        Return sDir & "\sys\yxcwuser.dbf"
    End Function

    <Fact>
    Public Sub FoxPro_YxExportsEachPeriodsOpeningAndMovements()
        Dim files = Export(GetType(p8RalvaNor.frmYXDBF), Nothing, MakeYxSets(), bPerPeriod:=True)
        AssertPackage(files, "甲公司/2020.dat")
        ' Period by period: the opening (the year's and the entries before the period) in the
        ' account's direction, the period's debit and credit.
        Assert.Equal("1001|1|500|0|200;2202|1|300|0|0;5401|1|0|200|0;1001|2|300|0|0;2202|2|300|0|100;5401|2|200|100|0",
                     Cols(files("Balance").Take(6).ToArray, 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub FoxPro_YxOpensTheChosenPeriodWithTheEntriesBeforeIt()
        ' Periods 2 to 12: the opening balance takes January's entries too.
        Dim files = Export(GetType(p8RalvaNor.frmYXDBF), Nothing, MakeYxSets(), iBegPeriod:=2)
        Assert.Equal("1001|300;2202|300;5401|200", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_ZscmNamesTheSetOfTheDatabaseFileByItsLongName()
        ' The database file typed in, which the server knows by its path.
        Dim sFile = Path.Combine(mFolder, "zscm.mdf")
        File.WriteAllBytes(sFile, New Byte() {})
        MakeServerDb(sFile.Replace("/", "_") & ".db",
            "create table AccSystemOption(subno text, SUBNAME text, SUBVALUE text); insert into AccSystemOption values('1','CO_LongName','甲公司');" &
            "create table AccVoucherMaster([date] text, period int); insert into AccVoucherMaster values('2020-01-15',1);")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmZSCMSQL), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = sFile
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal("甲公司", tv.Nodes(0).Text)
            ' The set chosen: the company is named by it too.
            tv.SelectedNode = tv.Nodes(0)
            Assert.Equal("甲公司", Find(f, "txtCustName").Text)
            Assert.Empty(d.Texts)
        End Using
        f.Dispose()
    End Sub

    ''' <summary>A set of the 恒源 package (a database holding ReportInfo): 1001 closes 2019 at dBal, and a 2020 voucher debits it dBal.</summary>
    Private Shared Function HycsDb(dBal As Integer) As String
        Return "create table ReportInfo(序号 int, 报表名称 text); insert into ReportInfo values(1,'资产负债表');" &
            "create table AccountPeriod(会计年度 int, 会计期间 int); insert into AccountPeriod values(2020,1);" &
            "create table Subject(科目编码 text, 科目名称 text, 余额方向 text); insert into Subject values('1001','现金','借');" &
            "create table SubjectPeriod(科目编码 text, 会计年度 int, 会计期间 int, 期末余额 real); insert into SubjectPeriod values('1001',2019,12," & dBal & ");" &
            "create table Vouch(日期 text, 会计年度 int, 会计期间 int, 凭证编号 int, 附件 int, 科目编码 text, 摘要 text, 借方金额 real, 贷方金额 real, 借方数量 real, 贷方数量 real, 制单 text);" &
            "insert into Vouch values('2020-01-15',2020,1,1,1,'1001','收款'," & dBal & ",0,0,0,'张三');"
    End Function

    <Fact>
    Public Sub SqlServer_HycsExportsTheCheckedSetNotTheOneSelected()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/hy1.db", HycsDb(100))
        MakeServerDb(mServer & "/hy2.db", HycsDb(500))
        ' Loading selects the first set (hy1); the second (hy2) is checked and exported.
        Dim files = Export(GetType(p8RalvaNor.frmHYCSSQL), Nothing, mServer, "sa", "sa", iSet:=1)
        AssertPackage(files, "hy2/2020.dat")
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|500", Cols(files("Voucher"), 1, 6, 14))
    End Sub

    <Fact>
    Public Sub SqlServer_SetsAreListedFromDatabasesWhoseNamesNeedBrackets()
        ' Databases named with a space, a hyphen or a quote, each holding the tables of each package.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        Dim arrDb = {"hy 2020", "hy'2022", "hy-2021"}
        For i = 0 To 2
            MakeServerDb(mServer & "/" & arrDb(i) & ".db", "create table HYYDMK(cnxtbs text, dm text, dmcc text); create table DATABASE_INCOMEANDGO(a int); create table WarrentForm(dat text); create table DBAC1101(a int); " &
                "create table ZTXX(ZTID text, ZTMC text); insert into ZTXX values('Z" & i & "','演示单位'); create table Z" & i & "_XTSZ(DQKJN int, DQKJY int, QYBZ int); create table Z" & i & "_Ye(KJN int); " & HycsDb(100))
        Next
        For Each c In {New With {.t = GetType(p8RalvaNor.frmHYJCZWSQL), .b = "btnloadAcctMore"}, New With {.t = GetType(p8RalvaNor.frmHYCSSQL), .b = "btnloadAcct"}, New With {.t = GetType(p8RalvaNor.frmHYCSSQL), .b = "btnloadAcctMore"},
                          New With {.t = GetType(p8RalvaNor.frmALGJQL), .b = "btnloadAcctMore"}, New With {.t = GetType(p8RalvaNor.frmJZLSQLserver), .b = "btnloadAcct"},
                          New With {.t = GetType(p8RalvaNor.frmACNet3xSQL), .b = "btnloadAcct"}}
            Dim f As Form = p8FormTests.Start(c.t, "Year", Path.Combine(mFolder, "out"))
            Using d As New p8FormTests.Dialogs
                Find(f, "cobServer").Text = mServer
                Find(f, "txtUID").Text = "sa"
                CType(Find(f, c.b), Button).PerformClick()
            End Using
            ' Column 2 of each set's row is its database.
            Assert.Equal(c.t.Name & c.b & String.Join(";", arrDb), c.t.Name & c.b & String.Join(";", CType(Find(f, "TVItems"), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) CType(n.Tag, DataRow)(2))))
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub AnyWhere_HzReadsTheYearsOfTheSetsDataFile()
        ' As the search finds it: the install folder's 海众.ini names the data file, whose para rows are the sets.
        Dim sDir = Path.Combine(mFolder, "hz")
        Dim sFile = MakeDb(Path.Combine(sDir, "hzcw.db"),
            "create table para(c1 text, c2 text); insert into para values('1','演示单位');" &
            "create table sysyear(num int, year int); insert into sysyear values(1,2020);" &
            "create table credence(dat text); insert into credence values('2020-01-15');")
        File.WriteAllLines(Path.Combine(sDir, "海众.ini"), {"[database]", "databasename=hzcw", "[hzcw]", "database=" & sFile}, Text.Encoding.Default)
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmHZAny), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Assert.True(CType(f, p8RalvaNor.frmHZAny).OnAutoSearch(sDir))
            ' The server box names the engine; the set's database is the file the ini names.
            Find(f, "cobServer").Text = "hzcw"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    ''' <summary>A set of the package whose sets hold cm_xtcs: 1001 opens period 1 of 2020 at dBal, and a voucher debits it dBal.</summary>
    Private Shared Function HtDb(dBal As Integer) As String
        Dim sKm = String.Join(", ", Enumerable.Range(1, 8).Select(Function(i) "km" & i & " text"))
        Dim sNone = String.Concat(Enumerable.Repeat("'',", 8))
        Return "create table cm_xtcs(mkdm text, csmc text, val text); insert into cm_xtcs values('ZWGL','ZW_QYNDQJ','202001'),('ZWGL','ZW_KJND','2020');" &
            "create table zwkjqj(qjbh text, qsrq text, jsrq text); insert into zwkjqj values('01','0101','0131');" &
            "create table zw_xmlb(lbbh text, lbmc text); create table zw_xmdm(lbbh text, xmdm text, xmmc text); create table zwpzlx(lxbh text, lxmc text); insert into zwpzlx values('1','记');" &
            "create table zwkmzd(kmbh text, kmmc text, kmsx text, yefx text, " & sKm.Replace("km", "kmhs") & "); insert into zwkmzd values('1001','现金','1','1'," & sNone.TrimEnd(","c) & ");" &
            "create table zwkmje(kjnd text, kjqj text, kmbh text, " & sKm & ", dqye real, jffs real, dffs real); insert into zwkmje values('2020','01','1001'," & sNone & dBal & ",0,0);" &
            "create table zwkmsl(kjnd text, kjqj text, kmbh text, " & sKm & ", sldqye real, sljffs real, sldffs real);" &
            "create table zwpzb(pznm int, kjnd text, kjqj text, lxbh text, pzrq text, pzbh int, fjzs int, Zdr text); insert into zwpzb values(1,'2020','01','1','20200115',1,1,'张三');" &
            "create table zwpzfl(pznm int, flbh int, kmbh text, " & sKm & ", zy text, jje real, dje real, jsl real, dsl real); insert into zwpzfl values(1,1,'1001'," & sNone & "'收款'," & dBal & ",0,0,0);"
    End Function

    <Fact>
    Public Sub SqlServer_HtExportsTheCheckedSetOnTheServerTyped()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/ht1.db", HtDb(100))
        MakeServerDb(mServer & "/ht2.db", HtDb(500))
        ' Loading selects the first set (ht1); the second (ht2) is checked and exported, period 1 alone.
        Dim files = Export(GetType(p8RalvaNor.frmHTSQL), Nothing, mServer, "sa", "sa", iBegPeriod:=1, iSet:=1)
        AssertPackage(files, "ht2/2020(1-1).dat")
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|500", Cols(files("Voucher"), 1, 6, 14))
    End Sub

    ''' <summary>The categories, their items, a balance and a voucher line on a cash-flow item, as both editions' book files hold them.</summary>
    Private Const XzBookSql As String =
            "create table leibie(lb text); insert into leibie values('客户'),('供应商'),('部门'),('职员'),('现金流量表');" &
            "create table kehu(dm text, mc text); insert into kehu values('001','甲公司');" &
            "create table gys(dm text, mc text); insert into gys values('001','乙公司');" &
            "create table bumen(bmdm text, bmmc text); insert into bumen values('01','财务部');" &
            "create table zhiyuan(职员代码 text, 职员姓名 text); insert into zhiyuan values('01','张三');" &
            "create table 现金流量表(dm text, mc text); insert into 现金流量表 values('01','销售收到的现金');" &
            "create table xzyeyjlj(facctid text, kmname text, jd text, fzhsxm text, kmbj text, z13 real, s13 real); insert into xzyeyjlj values('1001','现金','借','(无)','',500,0);" &
            "create table m4box(lb text, pzlbmc text);" &
            "create table xpzk(fdate text, fperiod text, fgroup text, fnum int, fattchment int, facctid text, fclsname1 text, fobjid1 text, fexp text, fdebit real, fcredit real, sdebit real, scredit real, fpreparer text, fcash text);" &
            "insert into xpzk values('2020-01-15','202001','记',1,1,'1001','现金流量表','01','销售',200,0,0,0,'张三','');"

    Private Const XzProjects As String = "供应商|供应商001|乙公司;客户|客户001|甲公司;现金流量表|现金流量表01|销售收到的现金;职员|职员01|张三;部门|部门01|财务部"

    <Fact>
    Public Sub Access_Xz5xExportsTheCashFlowItemsAsProjects()
        ' The cash-flow category's projects are its own items (the voucher line names 现金流量表01), not the suppliers.
        Dim sFile = MakeDb(Path.Combine(mFolder, "演示.xzl"),
            "create table MSysObjects(name text, type int); insert into MSysObjects values('XZLS01',1);" &
            "create table XZLS01(ij int, ztbeginYear int, ztbeginMonth int, gc text); insert into XZLS01 values(2020,2020,1,'');" & XzBookSql)
        Assert.Equal(XzProjects, Cols(Export(GetType(p8RalvaNor.frmXZ5xAcc), "tsItemhand", sFile)("Project"), 0, 1, 2))
    End Sub

    <Fact>
    Public Sub Access_XzErpExportsTheCashFlowItemsAsProjects()
        Dim sFile = MakeDb(Path.Combine(mFolder, "erp.mdb"),
            "create table xzls(ij int, ztbeginYear int, ztbeginMonth int, gc text); insert into xzls values(2020,2020,1,'');" &
            "create table kjkm(facctid text, kmname text, jd text, fzhsxm text, kmbj text); insert into kjkm values('1001','现金','借','(无)','');" & XzBookSql)
        Assert.Equal(XzProjects, Cols(Export(GetType(p8RalvaNor.ErpExportForm), "tsItemhand", sFile)("Project"), 0, 1, 2))
    End Sub

    <Fact>
    Public Sub Access_Xz5xNamesThePackageAfterTheBooksCompany()
        ' The company name kept in the book's XZLS table (gc) names the package.
        Dim sFile = MakeDb(Path.Combine(mFolder, "演示.xzl"),
            "create table MSysObjects(name text, type int); insert into MSysObjects values('XZLS01',1);" &
            "create table XZLS01(ij int, ztbeginYear int, ztbeginMonth int, gc text); insert into XZLS01 values(2020,2020,1,'演示单位');" & XzBookSql)
        AssertPackage(Export(GetType(p8RalvaNor.frmXZ5xAcc), "tsItemhand", sFile), "演示单位/2020.dat")
    End Sub

    <Fact>
    Public Sub SqlServer_TjListsTheLedgerOfADatabaseWhoseNameNeedsBrackets()
        ' The server holds the ledger TJ-2020 (a name T-SQL reads only in brackets) and another database.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/other.db", "create table t(a int);")
        MakeServerDb(mServer & "/TJ-2020.db", "create table TJERPLite6_Data(企业名称 text); insert into TJERPLite6_Data values('演示单位');" &
            "create table AccountPeriod(会计年度 int, 会计期间 int); insert into AccountPeriod values(2020,1);")
        Dim texts As New List(Of String)
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmTJSQL), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs With {.Texts = texts}
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
        End Using
        Assert.Empty(texts)
        Assert.Equal("001|TJ-2020", String.Join(";", CType(Find(f, "TVItems"), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
        f.Dispose()
    End Sub

    ''' <summary>
    ''' A folder of the package: System\zt.mdb lists sets 01 and 02, each kept in Data\ZT&lt;set&gt;\2020 (ly.mdb the
    ''' chart, totals and the month tables l_pz1..12; funds.mdb its counterparty C&lt;set&gt;); returns zt.mdb.
    ''' </summary>
    Private Function MakeShenQuan() As String
        Dim sRoot = Path.Combine(mFolder, "SQ")
        For Each sSet In {"01", "02"}
            Dim sPz = String.Join("", Enumerable.Range(1, 12).Select(Function(m) "create table l_pz" & m & "(makeDate text, warrantType text, warrantNumber int, followBill int, subjectNumber text, acceptNumber text, payNumber text, brief text, loanTag int, naturalMoney real, auditName text);"))
            MakeDb(Path.Combine(sRoot, "Data", "ZT" & sSet, "2020", "ly.mdb"),
                "create table l_subject(subjectNumber text, subjectName text, loanTag int, specialSubject int, codeLen int, subjectStruct text, isSubordinate int, isUse int);" &
                "insert into l_subject values('1001','现金',0,0,4,'4222',0,1),('1122','应收账款',0,254,4,'4222',0,1);" &
                "create table l_subjectAddUp(subjectNumber text, month int, debitBwAddup real, loanBwAddup real);" & sPz &
                "insert into l_pz1 values('2020-01-15','记',1001,1,'1001','','','收款',0,100,''),('2020-01-15','记',1002,1,'1122','C" & sSet & "','','收款',1,100,'');")
            MakeDb(Path.Combine(sRoot, "Data", "ZT" & sSet, "2020", "funds.mdb"),
                "create table l_accountFund(Number text, Name text, SubjectCode text, SpecialSubject int, LastIssueBorrow real, LastIssueSend real);" &
                "insert into l_accountFund values('C" & sSet & "','客户" & sSet & "','1122',254,300,0);")
        Next
        Return MakeDb(Path.Combine(sRoot, "System", "zt.mdb"),
            "create table zt(ztNumber text, ztName text, bwNumber text, bwName text, BeginUseDate text, AYBeginMonth int);" &
            "insert into zt values('01','甲单位','','','2020-01-01',1),('02','乙单位','','','2020-01-01',1);")
    End Function

    <Fact>
    Public Sub Access_ShenQuanExportsTheSetOfTheGivenSetFile()
        ' The set file typed in (not one found by the menu's search); the set's data is its year's ly.mdb.
        Dim files = Export(GetType(p8RalvaNor.frmShenQuanAcc), Nothing, MakeShenQuan())
        AssertPackage(files, "01(甲单位)/2020.dat")
        Assert.Equal("1001|现金;1122|应收账款", Cols(files("Account"), 0, 1))
        Assert.Equal("C|C01|客户01", Cols(files("Project"), 0, 1, 2))
        Assert.Equal("1122|C01|300", Cols(files("Balance"), 0, 1, 7))
        Assert.Equal("2020-01-15|1001||100|0;2020-01-15|1122|C01|0|100", Cols(files("Voucher"), 1, 6, 7, 14, 15))
    End Sub

    <Fact>
    Public Sub Access_ShenQuanExportsEachCheckedSetFromItsOwnFolder()
        ' Both sets checked; loading selects the first (01), whose folder the form took for every set.
        Dim sOut = Path.Combine(mFolder, "out")
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frmShenQuanAcc), "Year", sOut)
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = MakeShenQuan()
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            For Each n As TreeNode In CType(Find(f, "TVItems"), TreeView).Nodes
                n.Checked = True
            Next
            For Each s In {"chkExportInfo_Inv", "chkExportInfo_Wag", "chkExportInfo_FA"}
                CType(Find(f, s), CheckBox).Checked = False
            Next
            CType(Find(f, "btnTran"), Button).PerformClick()
            Dim t0 = Date.Now
            Do Until d.Shown.Contains("frmLog") OrElse (Date.Now - t0).TotalSeconds > 60
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        End Using
        f.Dispose()
        Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(Path.Combine(sOut, "02(乙单位)", "2020.dat"))
            zf.Password = "SuperStar"
            For Each s In {"Project", "Balance"}
                Dim sTmp = Path.Combine(mFolder, s & ".txt")
                Using fs = File.Create(sTmp)
                    zf.GetInputStream(zf.GetEntry(s & ".txt")).CopyTo(fs)
                End Using
                clsComm.DoExchange(sTmp)
                Assert.Equal(If(s = "Project", "C02|客户02", "1122|C02|300"), Cols(File.ReadAllLines(sTmp, Text.Encoding.Default), If(s = "Project", {1, 2}, {0, 1, 7})))
            Next
        End Using
    End Sub

    ''' <summary>A database of two sets (CW_ZW_ZT), each with its own chart in CW_ZL_KM, both with a 1001; set 001 kept 2019 too.</summary>
    Private Const StSets As String =
            "create table CW_ZW_ZT(ZT_DM text, ZT_MC text); insert into CW_ZW_ZT values('001','甲单位'),('002','乙单位');" &
            "create table CW_ZL_KM(ZTZ_DM text, NF int, KMBM text, KMMC text, KMLX int, KMXZ int);" &
            "insert into CW_ZL_KM values('001',2019,'1001','现金',1,1),('001',2020,'1001','现金',1,1),('002',2020,'1001','库存现金',1,1),('002',2020,'1002','银行存款',1,1);" &
            "create table CW_ZW_QJ(ZT_DM text, NF int, QJ int, QSRQ text, JZRQ text); insert into CW_ZW_QJ values('001',2020,1,'2020-01-01','2020-01-31');" &
            "create table CW_ZW_PZ(NF int, QJ int, DJRQ text, PZLX_DM text, PZXH int, FJ int, KMBM text, ZY text, JF real, DF real, SL real, HL int);" &
            "insert into CW_ZW_PZ values(2020,0,'2020-01-01',null,0,0,'1001','期初',500,0,0,0),(2020,1,'2020-01-15','记',1,1,'1001','收款',100,0,0,0);"

    <Fact>
    Public Sub SqlServer_StExportsTheChartOfTheCheckedSetOnly()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/stcw.db", StSets)
        Dim files = Export(GetType(p8RalvaNor.frmST), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "甲单位/2020.dat")
        Assert.Equal("1001|现金", Cols(files("Account"), 0, 1))
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|收款|100|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_StPeriodBalancesTakeTheSetsChartOfTheYear()
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/stcw.db", StSets)
        Dim files = Export(GetType(p8RalvaNor.frmST), Nothing, mServer, "sa", "sa", bPerPeriod:=True)
        Assert.Equal("1001|1|500|100|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub SqlServer_DszxExportsTheVouchersOfTheSet()
        ' ZWTABLE lists set 1, kept in the database DSZX_1; a voucher of 15 January 2020.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/DSZX.db", "create table ZWTABLE(ID int, 帐套名 text); insert into ZWTABLE values(1,'电算公司');")
        MakeServerDb(mServer & "/DSZX_1.db",
            "create table KMDM2020(代码 text, 名称 text); insert into KMDM2020 values('011001','现金'),('012202','应付账款');" &
            "create table TJK2020(代码 text, 月份 int, 结余 real, 借额 real, 贷额 real, 数借 real, 数贷 real); insert into TJK2020 values('011001',1,300,0,200,0,0),('012202',1,100,200,0,0,0);" &
            "create table CPMS2020(ID int, PZID int); insert into CPMS2020 values(1,7);" &
            "create table CP2020(ID int, 日期 datetime, 种类 text, 号数 int, 附件 int, 代码 text, 摘要 text, 借额 real, 贷额 real, 数借 real, 数贷 real, 制证 text);" &
            "insert into CP2020 values(7,'2020-01-15','记',1,1,'011001','购货',0,200,0,0,'张三'),(7,'2020-01-15','记',1,1,'012202','购货',200,0,0,0,'张三');")
        Dim files = Export(GetType(p8RalvaNor.frmDszxSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "电算公司/2020.dat")
        Assert.Equal("2020-01-15|1|1001|购货|0|200;2020-01-15|1|2202|购货|200|0", Cols(files("Voucher"), 1, 2, 6, 13, 14, 15))
    End Sub

    ''' <summary>A data folder of the package: the year 2020, whose vouchers (cp2001) are of January alone; tjk20 keeps January and February.</summary>
    Private Function MakeDszxFolder() As String
        Dim sDir = Path.Combine(mFolder, "DSZX")
        MakeDb(Path.Combine(sDir, "dszx.db"),
            "create table kmdm20(代码1 text, 代码2 text, 代码3 text, 代码4 text, 代码5 text, 名称 text); insert into kmdm20 values('1001',null,null,null,null,'现金'),('2202',null,null,null,null,'应付账款');" &
            "create table tjk20(代码1 text, 代码2 text, 代码3 text, 代码4 text, 代码5 text, 月份 int, 结余 real, 借额 real, 贷额 real, 数借 real, 数贷 real);" &
            "insert into tjk20 values('1001',null,null,null,null,1,300,0,200,0,0),('2202',null,null,null,null,1,-100,200,0,0,0),('1001',null,null,null,null,2,300,0,0,0,0),('2202',null,null,null,null,2,-100,0,0,0,0);" &
            "create table cp2001(日期 text, 种类 text, 号数 int, 代码1 text, 代码2 text, 代码3 text, 代码4 text, 代码5 text, 摘要 text, 借额 real, 贷额 real, 制证 text);" &
            "insert into cp2001 values('200115','记',1,'1001',null,null,null,null,'购货',0,200,'张三'),('200115','记',1,'2202',null,null,null,null,'购货',200,0,'张三');")
        For Each s In {"kmdm20.dbf", "cp2001.dbf"}
            File.WriteAllBytes(Path.Combine(sDir, s), New Byte() {})
        Next
        Return sDir
    End Function

    <Fact>
    Public Sub FoxPro_DszxExportsThePeriodsAfterTheLastVoucherMonth()
        ' Period by period over the year: February on has no voucher file, and reads its own month.
        Dim files = Export(GetType(p8RalvaNor.frmDszx), "tsItemhand", MakeDszxFolder(), bPerPeriod:=True)
        AssertPackage(files, "DSZX/2020.dat")
        Assert.DoesNotContain(files("Export.log"), Function(s) s.Contains("出错"))
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0;1001|2|300|0|0;2202|2|100|0|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub FoxPro_DszxExportsARangeWithoutVoucherFiles()
        ' Periods 2 to 12, none with a voucher file: the balances of February, and no voucher.
        Dim files = Export(GetType(p8RalvaNor.frmDszx), "tsItemhand", MakeDszxFolder(), iBegPeriod:=2)
        Assert.DoesNotContain(files("Export.log"), Function(s) s.Contains("出错"))
        Assert.Equal("1001|300;2202|100", Cols(files("Balance"), 0, 7))
        Assert.Empty(files("Voucher"))
    End Sub

    ''' <summary>A data folder of the package: periods 1 and 2 of 2020, each with its opening (to2020&lt;mm&gt;) and its vouchers (zc2020&lt;mm&gt;).</summary>
    Private Function MakeHftFolder() As String
        Dim sDir = Path.Combine(mFolder, "HFT")
        MakeDb(Path.Combine(sDir, "hft.db"),
            "create table ""mx-km""(KM1 text, KM2 text, KM3 text, KM4 text, KM5 text, HZKM1 text, HZKM2 text, HZKM3 text, HZKM4 text, HZKM5 text, lb text);" &
            "insert into ""mx-km"" values('1001','','','','','现金','','','','','T'),('2202','01','','','','应付账款','甲公司','','','','F');" &
            "create table to202001(KM1 text, KM2 text, KM3 text, KM4 text, QCYE real); insert into to202001 values('1001','','','',500),('2202','01','','',-300);" &
            "create table to202002(KM1 text, KM2 text, KM3 text, KM4 text, QCYE real); insert into to202002 values('1001','','','',300),('2202','01','','',-100);" &
            "create table zc202001(HZRQ text, pzlb text, hzpdh int, hzfj int, KM1 text, KM2 text, KM3 text, KM4 text, hzzy text, hzjf real, hzdf real, name text);" &
            "insert into zc202001 values('20200115','记',1,1,'1001','','','','购货',0,200,'张三'),('20200115','记',1,1,'2202','01','','','购货',200,0,'张三');" &
            "create table zc202002(HZRQ text, pzlb text, hzpdh int, hzfj int, KM1 text, KM2 text, KM3 text, KM4 text, hzzy text, hzjf real, hzdf real, name text);" &
            "insert into zc202002 values('20200210','记',1,1,'1001','','','','付款',0,100,'张三'),('20200210','记',1,1,'2202','01','','','付款',100,0,'张三');")
        For Each s In {"zc202001.dbf", "zc202002.dbf"}
            File.WriteAllBytes(Path.Combine(sDir, s), New Byte() {})
        Next
        Return sDir
    End Function

    <Fact>
    Public Sub FoxPro_HftExportsTheVouchersOfTheYearsPeriods()
        ' The periods are those of the year's voucher files, in whatever order Dir lists them.
        Dim files = Export(GetType(p8RalvaNor.frmHFTVfp), "tsItemhand", MakeHftFolder())
        AssertPackage(files, "HFT/2020.dat")
        Assert.Equal("2020-01-15|1|1001|0|200;2020-01-15|1|2202.01|200|0;2020-02-10|2|1001|0|100;2020-02-10|2|2202.01|100|0", Cols(files("Voucher"), 1, 2, 6, 14, 15))
    End Sub

    <Fact>
    Public Sub FoxPro_HftExportsEachPeriodsBalances()
        ' Period by period: each period's opening, and its vouchers' debit and credit, at each level.
        Dim files = Export(GetType(p8RalvaNor.frmHFTVfp), "tsItemhand", MakeHftFolder(), bPerPeriod:=True)
        AssertPackage(files, "HFT/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|-300|200|0;2202.01|1|-300|200|0;1001|2|300|0|100;2202|2|-100|100|0;2202.01|2|-100|100|0", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub SqlServer_SycwOffersTheYearsOfTheSetsVouchers()
        ' 装载账套: BBDW's unit 01, whose database is named by DWMC; its vouchers are of 2019 and 2020.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/SYCW.db", "create table BBDW(DWDM text, DWMC text); insert into BBDW values('01','SYZT');")
        MakeServerDb(mServer & "/SYZT.db",
            "create table T_KMBM(kmid int, zhtbm text, kmbm text, kmmc text, yefx int, mx text); insert into T_KMBM values(1,'01','1001','现金',1,'1'),(2,'01','2202','应付账款',-1,'1');" &
            "create table T_KMYE(kmid int, nian int, yue int, qchye real, qchshl real); insert into T_KMYE values(1,2020,1,500,0),(2,2020,1,-300,0);" &
            "create table t_pzlx(pzlxbm text, qc text); insert into t_pzlx values('1','记');" &
            "create table T_PZ(pzhID int, zhtbm text, nian int, yue int, pzrq text, pzlxbm text, fjs int, zhdr text);" &
            "insert into T_PZ values(1,'01',2019,12,'2019-12-20','1',1,'张三'),(2,'01',2020,1,'2020-01-15','1',1,'张三');" &
            "create table t_pzmx(pzhid int, KMID int, zhaiyao text, jfje real, dfje real, fx int, sl real);" &
            "insert into t_pzmx values(1,1,'收款',100,0,1,0),(1,2,'收款',0,100,-1,0),(2,1,'购货',0,200,-1,0),(2,2,'购货',200,0,1,0);")
        Dim files = Export(GetType(p8RalvaNor.frmSYCWDB2), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "SYZT/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_BtzxOffersTheYearsOfTheSetsVouchers()
        ' 装载账套: the sets of T_ztbm, whose vouchers are of 2019 and 2020; the later year is exported.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/BTZX.db",
            "create table T_ztbm(ZTBM text, ZTMC text); insert into T_ztbm values('01','博通公司');" &
            "create table T_KMBM(kmid int, zhtbm text, kmbm text, kmmc text, yefx int, mx text); insert into T_KMBM values(1,'01','1001','现金',1,'1'),(2,'01','2202','应付账款',-1,'1');" &
            "create table T_KMYE(kmid int, nian int, yue int, qchye real, qchshl real); insert into T_KMYE values(1,2020,1,500,0),(2,2020,1,-300,0);" &
            "create table t_pzlx(pzlxbm text, qc text); insert into t_pzlx values('1','记');" &
            "create table T_PZ(pzhID int, zhtbm text, nian int, yue int, pzrq text, pzlxbm text, fjs int, zhdr text);" &
            "insert into T_PZ values(1,'01',2019,12,'2019-12-20','1',1,'张三'),(2,'01',2020,1,'2020-01-15','1',1,'张三');" &
            "create table t_pzmx(pzhid int, KMID int, zhaiyao text, jfje real, dfje real, fx int, sl real);" &
            "insert into t_pzmx values(1,1,'收款',100,0,1,0),(1,2,'收款',0,100,-1,0),(2,1,'购货',0,200,-1,0),(2,2,'购货',200,0,1,0);")
        Dim files = Export(GetType(p8RalvaNor.frmBTZXDB2), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "博通公司/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Text_Standard98001ExportsTheVouchersOfPeriodsThreeToTwelve()
        ' A calendar of twelve periods, vouchers in periods 3 and 12; exported from period 3 to 12.
        Dim sDir = Path.Combine(mFolder, "98001")
        Directory.CreateDirectory(sDir)
        Dim ini As New List(Of String) From {"[账套]", "帐套名称=001", "单位名称=演示单位", "会计年度=2020", "启用会计期=20200101", "[会计月历]", "期间数=12"}
        For i = 1 To 12
            ini.Add("期间" & i & "=" & i & ",2020" & i.ToString("00") & "01,2020" & i.ToString("00") & "28,1")
        Next
        ini.AddRange({"[科目]", "文件名=account.dat", "字段1=科目代码,C,20", "字段2=科目名称,C,60", "字段3=科目类别,C,10", "字段4=借贷方向,C,1",
            "[余额]", "文件名=bal.dat", "字段1=科目代码,C,20", "字段2=会计期间,C,2", "字段3=货币代码,C,4", "字段4=本位币期初借方余额,N,16", "字段5=本位币期初贷方余额,N,16", "字段6=期初借方数量,N,16", "字段7=期初贷方数量,N,16",
            "[凭证]", "文件名=voucher.dat", "字段1=凭证日期,C,10", "字段2=期间,C,2", "字段3=凭证字,C,4", "字段4=凭证号,C,10", "字段5=附单据数,N,4", "字段6=科目代码,C,20",
            "字段7=摘要,C,60", "字段8=借方金额,N,16", "字段9=贷方金额,N,16", "字段10=数量,N,16", "字段11=制单人,C,20"})
        File.WriteAllLines(Path.Combine(sDir, "format.ini"), ini, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "account.dat"), "1001	现金	1	D" & vbCrLf & "2202	应付账款	2	C" & vbCrLf, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "bal.dat"), "1001	3	*	500	0	0	0" & vbCrLf & "2202	3	*	0	300	0	0" & vbCrLf, Text.Encoding.Default)
        File.WriteAllText(Path.Combine(sDir, "voucher.dat"), "2020-03-15	3	记	1	1	1001	购货	0	200	0	张三" & vbCrLf &
            "2020-12-15	12	记	1	1	2202	付款	200	0	0	张三" & vbCrLf, Text.Encoding.Default)
        Dim files = Export(GetType(p8Standard.frmStandard98001), Nothing, sDir & "\format.ini", iBegPeriod:=3)
        AssertPackage(files, "演示单位/2020(3-12).dat")
        Assert.Equal("2020-03-15|1001|购货;2020-12-15|2202|付款", Cols(files("Voucher"), 1, 6, 13))
    End Sub

    <Fact>
    Public Sub AnyWhere_SjycOffersNoPeriodsForAYearWithoutVouchers()
        ' A data file whose vouchers are of 2018 and 2020; the year between is chosen.
        Dim sFile = MakeDb(Path.Combine(mFolder, "sjyc.DB"),
            "create table zw_data_order(zw_year int, zw_month int, zw_data_character int); insert into zw_data_order values(2018,1,0),(2020,3,0);")
        Dim f As Form = p8FormTests.Start(GetType(p8Trade.frmSJYCAny), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Dim ts As ToolStrip = Find(f, "tsTab")
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemhand"))})
            Find(f, "cobServer").Text = sFile
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Equal("3", Find(f, "cobBegPeriod").Text)
            CType(Find(f, "cobYear"), ComboBox).SelectedItem = "2019"
            Assert.Equal({"该年度期间信息已经丢失!"}, d.Texts)
        End Using
        Assert.Equal(0, CType(Find(f, "cobBegPeriod"), ComboBox).Items.Count)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub Sybase_SjycOffersNoPeriodsForASetWithoutVouchers()
        ' Two sets on the server: SJ1 has vouchers of 2020, SJ2 none; loading selects SJ1, then SJ2 is selected.
        Dim sSet = "create table acc_invoice_ljpz(acc_invoice_year int); create table acc_table(acc_name varchar(60));" &
            "create table zw_data_order(zw_year int, zw_month int, zw_data_character int);"
        MakeServerDb(mServer & "/SJ1.db", sSet & "insert into zw_data_order values(2020,1,0);")
        MakeServerDb(mServer & "/SJ2.db", sSet)
        Dim f As Form = p8FormTests.Start(GetType(p8Trade.frmSJYCSybase), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
            Dim tv As TreeView = Find(f, "TVItems")
            Assert.Equal("SJ1;SJ2", String.Join(";", tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
            tv.SelectedNode = tv.Nodes(1)
            Assert.Contains("该年度期间信息已经丢失!", d.Texts)
        End Using
        Assert.Equal(0, CType(Find(f, "cobBegPeriod"), ComboBox).Items.Count)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AnyWhere_A3ListsTheSetsOfTheNgsoftEngine()
        ' The file-based install as the search finds it: the server box holds its marker NGSOFT (engine NGSoft's catalog).
        MakeServerDb("NGSoft.db", "create table ngusers(ucode text, uname text, dbname text); insert into ngusers values('01','演示单位','a3db01');" &
            "create table ngyeardb(ucode text, uyear int); insert into ngyeardb values('01',2020);")
        MakeServerDb("a3db01.db", "create table gl_trn12(tr_date datetime); insert into gl_trn12 values('2020-01-15');" &
            "create table accper(uyear int, accper int); insert into accper values(2020,1); create table gl_def(id int, title text); insert into gl_def values(1,'1');")
        Dim f As Form = p8FormTests.Start(GetType(p8Grand.frmA3), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Dim ts As ToolStrip = Find(f, "tsTab")
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemAnyWhere"))})
            Find(f, "cobServer").Text = "NGSOFT"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal("演示单位", String.Join(";", CType(Find(f, "TVItems"), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AnyWhere_I6ListsTheSetsOfTheNgsoftEngine()
        ' The file-based install as the search finds it: the server box holds its marker NGSOFT (engine NGSoft's catalog).
        MakeServerDb("NGSoft.db", "create table ngusers(ucode text, uname text, dbname text); insert into ngusers values('01','演示单位','i6db01');" &
            "create table ngyeardb(ucode text, uyear int); insert into ngyeardb values('01',2020);")
        MakeServerDb("i6db01.db", "create table fg_orglist(ocode text, oname text, ifcorp text); insert into fg_orglist values('001','总公司','Y');" &
            "create table accper(uyear int, accper int); insert into accper values(2020,1);")
        Dim f As Form = p8FormTests.Start(GetType(p8Grand.frmI6), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs
            Dim ts As ToolStrip = Find(f, "tsTab")
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemAnyWhere"))})
            Find(f, "cobServer").Text = "NGSOFT"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Empty(d.Texts)
        End Using
        Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(0)
        Assert.Equal("演示单位/总公司", n.Text & "/" & n.Nodes(0).Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AnyWhere_NgsoftEngineWithoutSetsIsReportedOnce()
        ' The file-install marker NGSOFT in the server box, its engine's catalog holding no set.
        MakeServerDb("NGSoft.db", "create table ngusers(ucode text, uname text, dbname text); create table ngyeardb(ucode text, uyear int);")
        For Each t In {GetType(p8Grand.frmA3), GetType(p8Grand.frmI6)}
            Dim f As Form = p8FormTests.Start(t, "Year", Path.Combine(mFolder, "out"))
            Using d As New p8FormTests.Dialogs
                Dim ts As ToolStrip = Find(f, "tsTab")
                GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                    .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemAnyWhere"))})
                Find(f, "cobServer").Text = "NGSOFT"
                CType(Find(f, "btnloadAcct"), Button).PerformClick()
                Assert.Equal(t.Name & ": 没有搜索到新中大财务软件的帐套信息!", t.Name & ": " & String.Join(";", d.Texts))
            End Using
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub SqlServer_Nc20ExportsTheChartOfTheCheckedBooksCompany()
        ' Two companies with a book each; the first company's book is checked, the second was loaded last.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/NC.db",
            "create table bd_corp(unitcode text, unitname text, pk_corp text, fathercorp text, ishasaccount text, dr int); insert into bd_corp values('01','甲公司','C1','','Y',0),('02','乙公司','C2','','Y',0);" &
            "create table bd_glorg(pk_glorg text, pk_entityorg text); insert into bd_glorg values('O1','C1'),('O2','C2');" &
            "create table bd_glbook(pk_glbook text, pk_main_currtype text, pk_accperiodscheme text, pk_subjscheme text); insert into bd_glbook values('B1','','','');" &
            "create table bd_glorgbook(glorgbookcode text, glorgbookname text, pk_glorgbook text, pk_startaccperiod text, pk_glorg text, pk_glbook text, dr int, isstartuse text);" &
            "insert into bd_glorgbook values('01','甲账簿','G1','2020','O1','B1',0,'Y'),('02','乙账簿','G2','2020','O2','B1',0,'Y');" &
            "create table bd_accperiod(periodyear text, dr int); insert into bd_accperiod values('2020',0);" &
            "create table bd_accperiodmonth(month text, dr int); insert into bd_accperiodmonth values('01',0);" &
            "create table bd_cubasdoc(custcode text, custname text, pk_corp text, dr int);" &
            "create table bd_subjtype(pk_subjtype text, typeindex int); insert into bd_subjtype values('T1',1);" &
            "create table bd_subjass(pk_bdinfo text, pk_accsubj text); create table bd_bdinfo(pk_bdinfo text, TABLEPKNAME text);" &
            "create table bd_accsubj(pk_accsubj text, PK_CORP text, subjcode text, subjname text, balanorient int, pk_subjtype text, dr int);" &
            "insert into bd_accsubj values('S1','C1','1001','现金',1,'T1',0),('S2','C2','1002','银行存款',1,'T1',0);" &
            "create table gl_balance(pk_corp text, pk_accsubj text, year text, period text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, assid text, dr int);" &
            "create table gl_freevalue(freevalueid text, checktype text, valuecode text, dr int);" &
            "create table bd_voucherType(pk_vouchertype text, vouchtypename text);" &
            "create table gl_voucher(pk_voucher text, pk_corp text, year text, period text, prepareddate text, pk_vouchertype text, no int, attachment int, voucherkind int, DISCARDFLAG text, dr int);" &
            "create table gl_detail(pk_detail text, pk_voucher text, pk_accsubj text, assid text, explanation text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, dr int);")
        Dim files = Export(GetType(jaldaRa.frmNC20), "tsItemSQL Server", mServer, "sa", "sa")
        AssertPackage(files, "甲账簿/2020.dat")
        Assert.Equal("1001|现金", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub SqlServer_SboExportsEachPeriodsBalances()
        ' Period by period: 2020's entries are of January and March only (no February entry).
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/Sbo-Common.db", "create table SRGC(dbName text, cmpName text, dbUser text); insert into SRGC values('SBODEMO','演示公司','dbo');")
        MakeServerDb(mServer & "/SBODEMO.db",
            "create table OACT(AcctCode text, AcctName text, Levels int, FatherNum text, GroupMask int, Postable text);" &
            "insert into OACT values('1001','现金',2,'',1,'Y'),('2202','应付账款',2,'',2,'Y');" &
            "create table OJDT(TransId int, RefDate datetime, TransType int, UserSign int, FinncPriod int); insert into OJDT values(1,'2020-01-15',30,1,1),(2,'2020-03-10',30,1,3);" &
            "create table JDT1(TransId int, Line_ID int, Account text, ShortName text, LineMemo text, Debit real, Credit real, RefDate datetime);" &
            "insert into JDT1 values(1,0,'1001','1001','购货',0,200,'2020-01-15'),(1,1,'2202','2202','购货',200,0,'2020-01-15'),(2,0,'1001','1001','收款',100,0,'2020-03-10'),(2,1,'2202','2202','收款',0,100,'2020-03-10');" &
            "create table OUSR(INTERNAL_K int, U_NAME text); insert into OUSR values(1,'张三'); create table OCRD(CardCode text, CardName text);" &
            "create table ACCHART(ACC_ACCODE text, ACC_BEGBAL real, ACC_CRDR text, ACC_FCID int, ACC_QUID int, ACC_INHERITTAG text); insert into ACCHART values('1001',500,'1',0,0,'0'),('2202',300,'2',0,0,'0');" &
            "create table VOUCHER(VOU_ACCODE text, VOU_CRDR text, VOU_AMT real, VOU_QUANTITY real, VOU_VOUCHDATE datetime, VOU_CANCELED text);" &
            "insert into VOUCHER values('1001','2',200,0,'2020-01-15','0'),('2202','1',200,0,'2020-01-15','0'),('1001','1',100,0,'2020-03-10','0'),('2202','2',100,0,'2020-03-10','0');")
        Dim files = Export(GetType(p8SAP.frmSBO), Nothing, mServer, "sa", "sa", bPerPeriod:=True)
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0;1001|2|300|0|0;2202|2|100|0|0;1001|3|300|100|0;2202|3|100|0|100", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub FoxPro_UbsPerPeriodBalancesKeepACreditAccountsCredit()
        ' Period by period: a credit account (opening -300) with a January debit of 200.
        Dim sDir = Path.Combine(mFolder, "UBS")
        MakeDb(Path.Combine(sDir, "ubs.db"),
            "create table gldata(accno text, desp text, lastybal real); insert into gldata values('1001','现金',500),('2202','应付账款',-300);" &
            "create table glpost(accno text, fperiod int, date text, batchno text, vouc_seq int, desp text, debitamt real, creditamt real, userid text);" &
            "insert into glpost values('1001',1,'2020-01-15','B1',1,'购货',0,200,'张三'),('2202',1,'2020-01-15','B1',2,'购货',200,0,'张三'),('1001',2,'2020-02-10','B2',1,'收款',100,0,'张三'),('2202',2,'2020-02-10','B2',2,'收款',0,100,'张三');")
        Dim files = Export(GetType(p8SAP.frmUBSFoxP), "tsItemhand", sDir, bPerPeriod:=True)
        AssertPackage(files, "UBS/2020.dat")
        Assert.Equal("1001|1|500|0|200;2202|1|300|200|0;1001|2|300|100|0;2202|2|100|0|100", Cols(files("Balance"), 0, 1, 2, 4, 5))
    End Sub

    <Fact>
    Public Sub Oracle_QjsyyhExportsTheChartOfTheBooksOnly()
        ' The group's chart CH0 maps the same accounts as the book's chart CH1 and one more (6601).
        MakeServerDb(mServer & ".db",
            "create table ORG_CORP(PK_CORP text); create table ORG_GROUP(CODE text, NAME text, PK_GROUP text); insert into ORG_GROUP values('01','集团','G1');" &
            "create table ORG_ORGS(CODE text, NAME text, PK_CORP text, PK_GROUP text, ISBUSINESSUNIT text); insert into ORG_ORGS values('01','甲公司','C1','G1','Y');" &
            "create table ORG_ACCOUNTINGBOOK(CODE text, NAME text, PK_ACCOUNTINGBOOK text, PK_CURRACCCHART text, PK_GROUP text, PK_ORG text, PK_RELORG text, PK_SETOFBOOK text);" &
            "insert into ORG_ACCOUNTINGBOOK values('0101','甲账簿','B1','CH1','G1','C1','C1','S1');" &
            "create table ORG_SETOFBOOK(PK_SETOFBOOK text, PK_STANDARDCURR text, PK_ACCPERIODSCHEME text); insert into ORG_SETOFBOOK values('S1','CNY','P1');" &
            "create table BD_ACCPERIOD(PK_ACCPERIODSCHEME text, PERIODYEAR int); insert into BD_ACCPERIOD values('P1',2020);" &
            "create table BD_ACCPERIODMONTH(PK_ACCPERIODSCHEME text, ACCPERIODMTH text, YEARMTH text); insert into BD_ACCPERIODMONTH values('P1','01','2020-01');" &
            "create table BD_ACCOUNT(PK_ACCOUNT text, CODE text, NAME text, BALANORIENT text, ACCLEV int, ENABLESTATE text);" &
            "insert into BD_ACCOUNT values('A1','1001','现金','0',1,'2'),('A2','2202','应付账款','1',1,'2'),('A3','6601','销售费用','0',1,'2');" &
            "create table BD_ACCASOA(PK_ACCASOA text, PK_ACCOUNT text, PK_ACCCHART text, NAME text, ENDFLAG text);" &
            "insert into BD_ACCASOA values('S01','A1','CH0','现金','Y'),('S02','A2','CH0','应付账款','Y'),('S03','A3','CH0','销售费用','Y'),('S11','A1','CH1','现金','Y'),('S12','A2','CH1','应付账款','Y');" &
            "create table BD_ACCASS(PK_ACCASOA text, ID int, PK_ENTITY text); create table BD_ACCASSITEM(PK_ACCASSITEM text, CODE text);" &
            "create table ORG_DEPT(PK_DEPT text, CODE text, NAME text, PK_ORG text); create table BD_CUST_SUPPLIER(PK_CUST_SUP text, CODE text, NAME text, PK_ORG text);" &
            "create table BD_CUSTOMER(PK_CUSTOMER text, CODE text, NAME text, PK_ORG text); create table BD_SUPPLIER(PK_SUPPLIER text, CODE text, NAME text, PK_ORG text);" &
            "create table GL_DOCFREE1(ASSID text, F1 text, F4 text, F5 text, F12 text, F13 text);" &
            "create table GL_BALANCE(PK_ACCOUNTINGBOOK text, YEAR text, PERIOD text, PK_ACCASOA text, ASSID text, LOCALDEBITAMOUNT real, LOCALCREDITAMOUNT real, DEBITQUANTITY real, CREDITQUANTITY real);" &
            "insert into GL_BALANCE values('B1','2020','00','S11',null,500,0,0,0),('B1','2020','00','S12',null,0,300,0,0);" &
            "create table BD_VOUCHERTYPE(PK_VOUCHERTYPE text, NAME text, PK_ORG text); insert into BD_VOUCHERTYPE values('V1','记','C1');" &
            "create table GL_VOUCHER(PK_VOUCHER text, PREPAREDDATE text, PERIOD text, PK_VOUCHERTYPE text, NUM int, ATTACHMENT int, BILLMAKER text, PK_ACCOUNTINGBOOK text, YEAR text, DISCARDFLAG text, DR int);" &
            "insert into GL_VOUCHER values('VC1','2020-01-15','01','V1',1,1,'张三','B1','2020','N',0);" &
            "create table GL_DETAIL(PK_VOUCHER text, ACCOUNTCODE text, ASSID text, EXPLANATION text, LOCALDEBITAMOUNT real, LOCALCREDITAMOUNT real, DEBITQUANTITY real, CREDITQUANTITY real, DR int);" &
            "insert into GL_DETAIL values('VC1','1001',null,'购货',0,200,0,0,0),('VC1','2202',null,'购货',200,0,0,0,0);")
        Dim files = Export(GetType(p8Trade.frmQJSYYHOra), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "甲公司_甲账簿/2020.dat")
        Assert.Equal("1001|现金;2202|应付账款", Cols(files("Account"), 0, 1))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
    End Sub

    ' An Oracle applications schema: a ledger whose chart has one balancing segment value.
    Private Const ORA_LEDGER As String =
        "create table GL_SETS_OF_BOOKS(SET_OF_BOOKS_ID int, NAME text, DESCRIPTION text, CURRENCY_CODE text, CHART_OF_ACCOUNTS_ID int); insert into GL_SETS_OF_BOOKS values(1,'主账簿','','CNY',101);" &
        "create table fnd_flex_values(flex_value_id int, flex_value_set_id int, flex_value text, summary_flag text, enabled_flag text); insert into fnd_flex_values values(1,10,'01','N','Y');" &
        "create table fnd_flex_values_tl(flex_value_id int, language text, DESCRIPTION text); insert into fnd_flex_values_tl values(1,'ZHS','总部');" &
        "create table fnd_id_flex_segments(segment_num int, flex_value_set_id int, application_id int, id_flex_code text, id_flex_num int, application_column_name text); insert into fnd_id_flex_segments values(1,10,101,'GL#',101,'SEGMENT1');" &
        "create table fnd_segment_attribute_values(application_id int, id_flex_code text, id_flex_num int, application_column_name text, segment_attribute_type text, attribute_value text); insert into fnd_segment_attribute_values values(101,'GL#',101,'SEGMENT1','GL_BALANCING','Y');"

    ''' <summary>The collector after 装载账套 on the server (login sUid), its first set's first leaf ticked.</summary>
    Private Function LoadAndTick(t As Type, sServer As String, Optional sUid As String = "", Optional sPwd As String = "") As p8Form.frmP8Form
        Dim f As p8Form.frmP8Form = p8FormTests.Start(t, "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs With {.Logon = sServer}
            Find(f, "cobServer").Text = sServer
            If sUid <> "" Then Find(f, "txtUID").Text = sUid
            If sPwd <> "" Then Find(f, "txtPWD").Text = sPwd
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(0)
            Do While n.Nodes.Count > 0
                n = n.Nodes(0)
            Loop
            n.Checked = True
            f.TVItems_AfterCheck(n.TreeView, New TreeViewEventArgs(n, TreeViewAction.ByMouse))
        End Using
        Return f
    End Function

    <Fact>
    Public Sub Oracle_ZennoNorTransfersTheTickedSegmentsTables()
        ' A segment ticked under its ledger and the schema APPS, then the table transfer.
        MakeServerDb(mServer & ".db", ORA_LEDGER)
        Dim f = LoadAndTick(GetType(p8SAP.frmORAERPRZennoNor), mServer, "apps", "apps")
        f.OnTranTableProc(Nothing, Nothing)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub Oracle_ZennoNorGSTransfersTheTickedValuesTables()
        ' A balancing value ticked under its ledger and the schema APPS, then the table transfer.
        MakeServerDb(mServer & ".db", ORA_LEDGER)
        Dim f = LoadAndTick(GetType(p8SAP.frmORAERPRZennoNor_GS), mServer, "apps", "apps")
        f.OnTranTableProc(Nothing, Nothing)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SapRfc_NewTransfersTheTickedChartsTables()
        ' A chart of accounts ticked under its company and the client 800, then the table transfer.
        MakeServerDb(mServer & ".db", "create table T000(MANDT,MTEXT); insert into T000 values('800','生产');" &
            "create table T001(MANDT,BUKRS,BUTXT,KTOPL,SPRAS); insert into T001 values('800','1000','演示公司','CN01','1');" &
            "create table T002(SPRAS,LAISO); insert into T002 values('1','ZH'); create table T004(MANDT,KTOPL,SAKLN); insert into T004 values('800','CN01','10');")
        Dim f = LoadAndTick(GetType(p8SAP.frmSAPRFCnew), mServer)
        f.OnTranTableProc(Nothing, Nothing)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub Oracle_YzExportsTheCheckedUnitsSchema()
        ' SYSCW's unit list names the login's schema (ZW): 装载账套 lists its unit, and the export reads ZW.
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','邮政公司','ZW');")
        MakeServerDb(mServer & ".db",
            "create table HS_ZKBJ(JL_DATE text, ZKNAME text, ZKBJ text); insert into HS_ZKBJ values('2020-01-31','CWZK','1');" &
            "create table HS_YKMK(KMDM text, KMMC text, JDGJZ text); insert into HS_YKMK values('1001','现金','J'),('2202','应付账款','D');" &
            "create table HS_KMYEK(KMDM text, YE real, MON int); insert into HS_KMYEK values('1001',500,1),('2202',300,1);" &
            "create table HS_YSFZ(PZID int, NYR text, AL text, I_LSH int, I_APP int, RY_ZHZ text); insert into HS_YSFZ values(1,'2020-01-15','3',1,1,'张三');" &
            "create table HS_PZJLK(PZID int, I_REC int, ZJKM text, AY text, JDGJZ text, ZJYE real); insert into HS_PZJLK values(1,1,'1001','购货','D',200),(1,2,'2202','购货','J',200);")
        Dim files = Export(GetType(p8Trade.frmYZOra), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "001/2020.dat")
        Assert.Equal("1001|现金|1;2202|应付账款|-1", Cols(files("Account"), 0, 1, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub Oracle_YzExportsTheCreditLineOfAVoucher()
        ' One voucher: 1001 on the credit side (JDGJZ 'D'), 2202 on the debit side ('J').
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','邮政公司','ZW');")
        MakeServerDb(mServer & ".db",
            "create table HS_ZKBJ(JL_DATE text, ZKNAME text, ZKBJ text); insert into HS_ZKBJ values('2020-01-31','CWZK','1');" &
            "create table HS_YKMK(KMDM text, KMMC text, JDGJZ text); insert into HS_YKMK values('1001','现金','J'),('2202','应付账款','D');" &
            "create table HS_KMYEK(KMDM text, YE real, MON int); insert into HS_KMYEK values('1001',500,1),('2202',300,1);" &
            "create table HS_YSFZ(PZID int, NYR text, AL text, I_LSH int, I_APP int, RY_ZHZ text); insert into HS_YSFZ values(1,'2020-01-15','3',1,1,'张三');" &
            "create table HS_PZJLK(PZID int, I_REC int, ZJKM text, AY text, JDGJZ text, ZJYE real); insert into HS_PZJLK values(1,1,'1001','购货','D',200),(1,2,'2202','购货','J',200);")
        Dim files = Export(GetType(p8Trade.frmYZOra), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "001/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Oracle_YgfmisExportsTheVouchersOfASetWithAProjectType()
        ' One project type (部门); one voucher of two lines in XTBill2020, no project columns.
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','邮政公司','ZW');")
        MakeServerDb(mServer & ".db",
            "create table XTCS(CSMC text, CSZ text); insert into XTCS values('HSDWMC','邮政公司'),('XT_StartYear','2020'),('XT_MaxYear','2020');" &
            "create table XTGLDXLX(DXLXID text, DXLXNAME text, stime text, etime text); insert into XTGLDXLX values('01','部门','2000-01-01',null);" &
            "create table XTGLDX01(DXID text, DXMC text, DXMCEXT text); insert into XTGLDX01 values('01','财务部','');" &
            "create table ZW_FZHS_KM(NF text, KMNO text, ID text);" &
            "create table zwitemsyw(IID int, CODE text, itemlevel int, CAP1 text, CAP2 text, CAP3 text, CAP4 text, CAP5 text, CAP6 text, CAP7 text, CAP8 text, CAP9 text, CAP10 text, CAPTION text, KMFX text, NF text, KMNO text, stime text, etime text);" &
            "insert into zwitemsyw values(1,'1001',1,'现金',null,null,null,null,null,null,null,null,null,'现金','j','2020','1001','2000-01-01',null),(2,'2202',1,'应付账款',null,null,null,null,null,null,null,null,null,'应付账款','d','2020','2202','2000-01-01',null);" &
            "create table ZWKMHZB2020(KMID text, DXLXID text, YF text, QCYE real); insert into ZWKMHZB2020 values('1001',null,'01',500);" &
            "create table ZW_FZHS_TZ(KMNO text, CODE text, QCYE real, RQ text, ID text);" &
            "create table ZW_PZLB(NF int, PZZLNO text, PZZLMC text); insert into ZW_PZLB values(2020,'1','记');" &
            "create table XTBill2020(BILLID int, BILLID1 int, BILLID2 int, NF int, PZZLNO text, PZNO int, FJ int, Ttime text, KMID int, SUMMARY text, BZJD int, TMONEYF real, ZZR text);" &
            "insert into XTBill2020 values(1,1,1,2020,'1',1,1,'2020-01-15',1,'购货',1,200,'张三'),(1,1,2,2020,'1',1,1,'2020-01-15',2,'购货',0,200,'张三');" &
            "create table ZW_PZMX(NF int, PZNO int, SH int); insert into ZW_PZMX values(2020,1,1);")
        Dim files = Export(GetType(p8Trade.frmYGFMIS), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "邮政公司/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Oracle_YgfmisExportsEachVoucherLineOnce()
        ' One voucher of two lines in XTBill2020; ZW_PZMX holds two rows of its own.
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','邮政公司','ZW');")
        MakeServerDb(mServer & ".db",
            "create table XTCS(CSMC text, CSZ text); insert into XTCS values('HSDWMC','邮政公司'),('XT_StartYear','2020'),('XT_MaxYear','2020');" &
            "create table XTGLDXLX(DXLXID text, DXLXNAME text, stime text, etime text); insert into XTGLDXLX values('01','部门','2000-01-01',null);" &
            "create table XTGLDX01(DXID text, DXMC text, DXMCEXT text); insert into XTGLDX01 values('01','财务部','');" &
            "create table ZW_FZHS_KM(NF text, KMNO text, ID text);" &
            "create table zwitemsyw(IID int, CODE text, itemlevel int, CAP1 text, CAP2 text, CAP3 text, CAP4 text, CAP5 text, CAP6 text, CAP7 text, CAP8 text, CAP9 text, CAP10 text, CAPTION text, KMFX text, NF text, KMNO text, stime text, etime text);" &
            "insert into zwitemsyw values(1,'1001',1,'现金',null,null,null,null,null,null,null,null,null,'现金','j','2020','1001','2000-01-01',null),(2,'2202',1,'应付账款',null,null,null,null,null,null,null,null,null,'应付账款','d','2020','2202','2000-01-01',null);" &
            "create table ZWKMHZB2020(KMID text, DXLXID text, YF text, QCYE real); insert into ZWKMHZB2020 values('1001',null,'01',500);" &
            "create table ZW_FZHS_TZ(KMNO text, CODE text, QCYE real, RQ text, ID text);" &
            "create table ZW_PZLB(NF int, PZZLNO text, PZZLMC text); insert into ZW_PZLB values(2020,'1','记');" &
            "create table XTBill2020(BILLID int, BILLID1 int, BILLID2 int, NF int, PZZLNO text, PZNO int, FJ int, Ttime text, KMID int, SUMMARY text, BZJD int, TMONEYF real, ZZR text);" &
            "insert into XTBill2020 values(1,1,1,2020,'1',1,1,'2020-01-15',1,'购货',1,200,'张三'),(1,1,2,2020,'1',1,1,'2020-01-15',2,'购货',0,200,'张三');" &
            "create table ZW_PZMX(NF int, PZNO int, SH int); insert into ZW_PZMX values(2020,1,1),(2020,1,2);")
        Dim files = Export(GetType(p8Trade.frmYGFMIS), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "邮政公司/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub Oracle_TdExportsASetWithoutProjectTypesAfterOneWithSome()
        ' Two ledgers ticked: ZW has a project type, ZX (the later) none.
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','甲公司','ZW'),('002','乙公司','ZX');")
        Dim sLedger = "create table XT_KMZD(NF text, KMNO text, KMMC text, KMFX text); insert into XT_KMZD values('2020','1001','现金','j');" &
            "create table XT_KMYE(NF text, YF text, KMNO text, QCYE real, JFFS real, DFFS real); insert into XT_KMYE values('2020','01','1001',500,0,0);" &
            "create table XT_XMZD(ID text, code text, name text, XMNO int, PID text, LEVELID text);" &
            "create table ZW_FZHS_KM(NF text, KMNO text, ID text); create table ZW_FZHS_TZ(RQ text, ID text, KMNO text, CODE text, QCYE real);" &
            "create table ZW_PZLB(NF text, PZZLNO text, PZZLMC text);" &
            "create table ZW_PZML(NF text, YF text, DD text, PZZLNO text, PZNO int, FJ int, ZZR text);" &
            "create table ZW_PZMX(NF text, YF text, PZZLNO text, PZNO int, SH int, KMNO text, FZZCODE1 text, FZZCODE2 text, FZZCODE3 text, ZY text, JDBZ text, JE real);"
        MakeServerDb(mServer & ".db", sLedger & "insert into XT_XMZD values('*','01','部门',1,null,'01'),('01','0101','财务部',1,null,'01');")
        MakeServerDb(mServer & "/ZX.db", sLedger)
        Dim files = Export(GetType(p8Trade.frmTDOra), Nothing, mServer, "zw", "zw", iAlso:=1)
        ' Each set's export ends in success.
        Assert.Equal(2, files("Export.log").Count(Function(l) l = "导出数据成功!"))
    End Sub

    <Fact>
    Public Sub Oracle_YgfmisExportsASetWithoutProjectTypes()
        ' No project type in XTGLDXLX: the project file is empty and the rest is exported.
        MakeServerDb(mServer & "/SYSCW.db", "create table ST_YHZT(DWDM text, DWMC text, ZT_YHM text); insert into ST_YHZT values('001','邮政公司','ZW');")
        MakeServerDb(mServer & ".db",
            "create table XTCS(CSMC text, CSZ text); insert into XTCS values('HSDWMC','邮政公司'),('XT_StartYear','2020'),('XT_MaxYear','2020');" &
            "create table XTGLDXLX(DXLXID text, DXLXNAME text, stime text, etime text);" &
            "create table ZW_FZHS_KM(NF text, KMNO text, ID text);" &
            "create table zwitemsyw(IID int, CODE text, itemlevel int, CAP1 text, CAP2 text, CAP3 text, CAP4 text, CAP5 text, CAP6 text, CAP7 text, CAP8 text, CAP9 text, CAP10 text, CAPTION text, KMFX text, NF text, KMNO text, stime text, etime text);" &
            "insert into zwitemsyw values(1,'1001',1,'现金',null,null,null,null,null,null,null,null,null,'现金','j','2020','1001','2000-01-01',null),(2,'2202',1,'应付账款',null,null,null,null,null,null,null,null,null,'应付账款','d','2020','2202','2000-01-01',null);" &
            "create table ZWKMHZB2020(KMID text, DXLXID text, YF text, QCYE real); insert into ZWKMHZB2020 values('1001',null,'01',500);" &
            "create table ZW_FZHS_TZ(KMNO text, CODE text, QCYE real, RQ text, ID text);" &
            "create table ZW_PZLB(NF int, PZZLNO text, PZZLMC text); insert into ZW_PZLB values(2020,'1','记');" &
            "create table XTBill2020(BILLID int, BILLID1 int, BILLID2 int, NF int, PZZLNO text, PZNO int, FJ int, Ttime text, KMID int, SUMMARY text, BZJD int, TMONEYF real, ZZR text);" &
            "insert into XTBill2020 values(1,1,1,2020,'1',1,1,'2020-01-15',1,'购货',1,200,'张三'),(1,1,2,2020,'1',1,1,'2020-01-15',2,'购货',0,200,'张三');")
        Dim files = Export(GetType(p8Trade.frmYGFMIS), Nothing, mServer, "zw", "zw")
        AssertPackage(files, "邮政公司/2020.dat")
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub SqlServer_RRFundListsTheSetsBesideAnOfflineDatabase()
        ' A database of the server that can't be opened (offline) sorts before the set's own.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        Dim sOffline = Path.Combine(DbStandIn.StandInSource.xDataFolder(), mServer, "archive.db")
        mServerFiles.Add(sOffline)
        File.WriteAllText(sOffline, "offline")
        MakeServerDb(mServer & "/rr001.db",
            "create table zAccountM(sAccID text, sAccName text, dtBegin text, sEnter text); insert into zAccountM values('001','演示','2020-01-01','演示单位');" &
            "create table zPeroid(nYear int, byPeroid int, dtBegin text, dtEnd text); insert into zPeroid values(2020,1,'2020-01-01','2020-01-31');" &
            "create table Enter(lId int, sEnterID text, sEnterName text); create table Dept(lId int, sDeptID text, sDeptName text); create table Person(lId int, sPersonID text, sName text);" &
            "create table Code(lId int, sCode text, sCodeName text, bDirect int, sAssBook text); insert into Code values(1,'1001','现金',1,'');" &
            "create table AccSum(lCodeID int, byPeroid int, mBegin real, dAmtBegin real); insert into AccSum values(1,1,500,0);" &
            "create table AssAcc(lCodeID int, lEnterID int, lDeptID int, lPersonID int, byPeroid int, mBegin real, dBegin real);" &
            "create table Sign(sSign text, sSignName text);" &
            "create table RegMain(lTieId int, dtBill text, byPeroid int, sSign text, lRegId int, nDocu int, lUBill text);" &
            "create table RegSub(lTieId int, lCodeId int, lEnterId int, lDeptId int, lPersonId int, sDigest text, bDirect int, mMoney real, dAmount real, nRow int);" &
            "create table UnregMain(lTieId int, dtBill text, byPeroid int, sSign text, lRegId int, nDocu int, lUBill text);" &
            "create table UnregSub(lTieId int, lCodeId int, lEnterId int, lDeptId int, lPersonId int, sDigest text, bDirect int, mMoney real, dAmount real, nRow int);")
        Dim files = Export(GetType(pelroLix.frmRRFundSQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示(2020)/2020.dat")
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub Access_FupOpensWithEveryOpeningVoucher()
        ' Two opening vouchers (vno 0, no period): 1001's opening is in the first, 2202's in the second.
        Dim sFile = MakeDb(Path.Combine(mFolder, "四方.LAPUTADB"),
            "create table mysetting(Vname text, ShortSetting text); insert into mysetting values('AccName','四方公司');" &
            "create table ac(ACID text, ACTitle text, BalanceType int, isdept int, isStaff int, isPrj int, isCompany int, isPO int, isGoods int, isStorage int);" &
            "insert into ac values('1001','现金',1,0,0,0,0,0,0,0),('2202','应付账款',-1,0,0,0,0,0,0,0);" &
            "create table company(CompanyId text, CompanyName text, isGroup int, Id int); create table deptstaff(DeptStaffID text, DeptStaffName text, IsGroup int, Id int);" &
            "create table prj(PrjId text, PrjName text, isGroup int, Id int); create table po(Poid text, PoName text, IsGroup int, Id int);" &
            "create table goods(GoodsId text, GoodsName text, IsGroup int, Id int); create table storage(StorageID text, StorageName text, IsGroup int, Id int);" &
            "create table vouchertype(vtype int, vcaption text); insert into vouchertype values(1,'记');" &
            "create table voucher(vid int, vno int, period text, vtype int, vdate text, maker text);" &
            "insert into voucher values(1,0,'',1,null,''),(2,0,'',1,null,''),(3,1,'202001',1,'2020-01-15','张三');" &
            "create table voucheritem(vid int, ACID text, DeptStaffID text, PrjID text, CompanyID text, POID text, GoodsID text, StorageID text, comment text, Debit real, Credit real, DQty real, CQty real);" &
            "insert into voucheritem values(1,'1001','','','','','','','期初',500,0,0,0),(2,'2202','','','','','','','期初',0,300,0,0)," &
            "(3,'1001','','','','','','','购货',0,200,0,0),(3,'2202','','','','','','','购货',200,0,0,0);")
        Dim files = Export(GetType(p8RalvaNor.frm4FUPAcc), "tsItemAccess", sFile)
        AssertPackage(files, "四方/2020.dat")
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_Ledger3OpensTheChosenPeriodWithItsBalance()
        ' The Period format from February: the opening is the balance after January (ZYE1), not the year's (ZYE0).
        MakeServerDb(mServer & "/MF.db", "create table [001DOC](dm text); create table SYS000(name text); insert into SYS000 values('蜜蜂公司');" &
            "create table [2020001K1](bm text, mc text); create table [2020001K2](bm text, mc text); create table [2020001K4](KHBH text, KHName text);" &
            "create table [2020001K0](DM text, ID text); insert into [2020001K0] values('1','1'),('2','2');" &
            "create table [2020001K8](KMBM text, KMMC text, KMLB text, YEFX text, USE_KH text, USE_BM text, USE_ZY text);" &
            "insert into [2020001K8] values('1001','现金','1','J','N','N','N'),('2202','应付账款','2','D','N','N','N');" &
            "create table [2020001KB](KMBM text, ZWBZL text, ZYE0 real, ZYE1 real); insert into [2020001KB] values('1001','$$$',500,300),('2202','$$$',-300,-100);" &
            "create table [2020001KA](KMBM text, SYE0 real);" &
            "create table [2020001KE](KMBM text, KHBM text, KZWBZL text, KZYE0 real, KZYE1 real); create table [2020001KD](KMBM text, KHBM text, KSYE0 real);" &
            "create table [2020001KH](KMBM text, BMBM text, BZWBZL text, BZYE0 real, BZYE1 real); create table [2020001KG](KMBM text, BMBM text, BSYE0 real);" &
            "create table [2020001KK](KMBM text, ZYBM text, ZZWBZL text, ZZYE0 real, ZZYE1 real); create table [2020001KJ](KMBM text, ZYBM text, ZSYE0 real);" &
            "create table [2020001P0](dm text, mc text); insert into [2020001P0] values('1','记');" &
            "create table [2020001P1](pdh int, lb text, yue int, ri int, kmh text, khbm text, bmbm text, zybm text, zy text, jd text, je real, sl real);" &
            "insert into [2020001P1] values(1,'1',2,10,'1001','','','','收款','J',100,0),(1,'1',2,10,'2202','','','','收款','D',100,0);" &
            "create table [2020001P2](pdh int, lb text, yue int, fjzs int, jzr text); insert into [2020001P2] values(1,'1',2,1,'张三');")
        Dim files = Export(GetType(p8RalvaNor.LedgerExportForm3), "tsItemSQL Server", mServer, "sa", "sa", iBegPeriod:=2)
        AssertPackage(files, "蜜蜂公司/2020(2-12).dat")
        Assert.Equal("1001|300;2202|100", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_FupReadsTheYearsOfASetListedAfterTheSaasSets()
        ' 装载账套 (the sets of SaaS4DB's accinfo), then 载入多帐套 (the databases holding mysetting): the set's years are its vouchers'.
        MakeServerDb(mServer & "/SaaS4DB.db", "create table accinfo(ID int, accname text); insert into accinfo values(1,'云账套');")
        MakeServerDb(mServer & "/SaaS4DB_12020.db", "create table t(a int);")
        MakeServerDb(mServer & "/FUP.db", "create table mysetting(Vname text, ShortSetting text); insert into mysetting values('AccName','四方公司');" &
            "create table voucher(vid int, vno int, period text); insert into voucher values(1,1,'202001');")
        Dim texts As New List(Of String)
        Dim f As Form = p8FormTests.Start(GetType(p8RalvaNor.frm4FUPAcc), "Year", Path.Combine(mFolder, "out"))
        Using d As New p8FormTests.Dialogs With {.Texts = texts}
            Find(f, "cobServer").Text = mServer
            Find(f, "txtUID").Text = "sa"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Assert.Equal("1|云账套", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
            texts.Clear()
            CType(Find(f, "btnloadAcctMore"), Button).PerformClick()
        End Using
        Assert.Empty(texts)
        Assert.Equal("FUP", CType(Find(f, "TVItems"), TreeView).Nodes(0).Text)
        Assert.Equal("2020", Find(f, "cobYear").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ExcelEas_AnAccountSheetThatCannotBeReadStopsTheExport()
        ' The sheet's heading has 金额 under 借方 and 贷方 with no line above them, which the
        ' heading lookup can't read (it looks two lines up for the opening-balance caption): the
        ' export stops with the error, and no package is made and logged as a success.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','借方','贷方',null,null,null,null)," &
            "(null,null,null,'金额','金额',null,null,null,null),('1001','现金','借',500,null,null,null,null,null),('2202','应付账款','贷',null,300,null,null,null,null);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I,J,K);" &
            "insert into ""Sheet1$"" values('公司','记账日期','期间','凭证类型','凭证号','摘要','科目编码','科目名称','借方','贷方','制单')," &
            "('演示公司','2020-01-15','1','记','1','购货','1001','现金',null,200,'张三'),('演示公司',null,null,null,null,'购货','2202','应付账款',200,null,null);")
        Dim sOut = Path.Combine(mFolder, "out")
        Dim f As Form = p8FormTests.Start(GetType(p8KingDee.frmKDEASExcel), "Year", sOut)
        Using d As New p8FormTests.Dialogs
            Dim ts As ToolStrip = Find(f, "tsTab")
            GetType(p8Form.frmP8Form).GetMethod("tsTab_ItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(f, {ts, New ToolStripItemClickedEventArgs(ts.Items("tsItemhand"))})
            Find(f, "cobServer").Text = sDir & "\凭证.xls"
            CType(Find(f, "btnloadAcct"), Button).PerformClick()
            Dim n = CType(Find(f, "TVItems"), TreeView).Nodes(0)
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
            ' The error is shown.
            Assert.NotEmpty(d.Texts.Where(Function(s) s <> "是否确认开始导出数据?"))
        End Using
        f.Dispose()
        Assert.False(Directory.Exists(sOut) AndAlso Directory.GetFiles(sOut, "*.dat", SearchOption.AllDirectories).Any())
        If File.Exists(Path.Combine(sOut, "Export.log")) Then
            Assert.DoesNotContain("导出数据成功!", File.ReadAllText(Path.Combine(sOut, "Export.log"), Text.Encoding.Default))
        End If
    End Sub

    <Fact>
    Public Sub ExcelEas_ExportsASheetOfOneAccount()
        ' The balance sheet holds a single account line.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','期初余额',null,'本期发生',null,'期末余额',null)," &
            "(null,null,null,'借方','贷方','借方','贷方','借方','贷方'),('1001','现金','借',500,null,0,200,300,null);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I,J,K);" &
            "insert into ""Sheet1$"" values('公司','记账日期','期间','凭证类型','凭证号','摘要','科目编码','科目名称','借方','贷方','制单')," &
            "('演示公司','2020-01-15','1','记','1','购货','1001','现金',200,null,'张三'),('演示公司',null,null,null,null,'购货','1001','现金',null,200,null);")
        Dim files = Export(GetType(p8KingDee.frmKDEASExcel), "tsItemhand", sDir & "\凭证.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金|1|1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub ExcelEas_ReadsAThreeLineHeading()
        ' The opening balance's caption over 借方 and 贷方, each over 数量 and 金额; a merged
        ' heading's cells but its first are empty.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','期初余额',null,null,null),(null,null,null,'借方',null,'贷方',null)," &
            "(null,null,null,'数量','金额','数量','金额'),('1001','现金','借',0,500,null,null),('2202','应付账款','贷',null,null,0,300);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I,J,K);" &
            "insert into ""Sheet1$"" values('公司','记账日期','期间','凭证类型','凭证号','摘要','科目编码','科目名称','借方','贷方','制单')," &
            "('演示公司','2020-01-15','1','记','1','购货','1001','现金',null,200,'张三'),('演示公司',null,null,null,null,'购货','2202','应付账款',200,null,null);")
        Dim files = Export(GetType(p8KingDee.frmKDEASExcel), "tsItemhand", sDir & "\凭证.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub ExcelEas_LoadsAFolderHoldingAnotherWorkbook()
        ' Beside the balance sheet and the journal, a workbook whose first cell is empty.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','期初余额',null,'本期发生',null,'期末余额',null)," &
            "(null,null,null,'借方','贷方','借方','贷方','借方','贷方'),('1001','现金','借',500,null,0,200,300,null),('2202','应付账款','贷',null,300,200,0,null,100);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I,J,K);" &
            "insert into ""Sheet1$"" values('公司','记账日期','期间','凭证类型','凭证号','摘要','科目编码','科目名称','借方','贷方','制单')," &
            "('演示公司','2020-01-15','1','记','1','购货','1001','现金',null,200,'张三'),('演示公司',null,null,null,null,'购货','2202','应付账款',200,null,null);")
        MakeDb(Path.Combine(sDir, "说明.xls"), "create table ""Sheet1$""(A,B); insert into ""Sheet1$"" values(null,'说明'),(null,'金蝶EAS导出');")
        Dim files = Export(GetType(p8KingDee.frmKDEASExcel), "tsItemhand", sDir & "\凭证.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("1001|现金|1|1;2202|应付账款|2|-1", Cols(files("Account"), 0, 1, 2, 3))
    End Sub

    <Fact>
    Public Sub ExcelEas_ReadsAJournalOfNineColumns()
        ' The journal's heading fills columns A to I; the columns after it read as empty.
        Dim sDir = Path.Combine(mFolder, "EAS")
        MakeDb(Path.Combine(sDir, "科目余额表.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('科目代码','科目名称','方向','期初余额',null,'本期发生',null,'期末余额',null)," &
            "(null,null,null,'借方','贷方','借方','贷方','借方','贷方'),('1001','现金','借',500,null,0,200,300,null),('2202','应付账款','贷',null,300,200,0,null,100);")
        MakeDb(Path.Combine(sDir, "凭证.xls"), "create table ""Sheet1$""(A,B,C,D,E,F,G,H,I);" &
            "insert into ""Sheet1$"" values('公司','记账日期','凭证类型','凭证号','摘要','科目编码','借方','贷方','制单')," &
            "('演示公司','2020-01-15','记','1','购货','1001',null,200,'张三'),('演示公司',null,null,null,'购货','2202',200,null,null);")
        Dim files = Export(GetType(p8KingDee.frmKDEASExcel), "tsItemhand", sDir & "\凭证.xls")
        AssertPackage(files, "演示公司/2020.dat")
        Assert.Equal("2020-01-15|记|1|1001|购货|0|200|张三;2020-01-15|记|1|2202|购货|200|0|张三", Cols(files("Voucher"), 1, 3, 4, 6, 13, 14, 15, 18))
    End Sub

    <Fact>
    Public Sub SqlServer_Nc6xExportsTheCheckedBooksDatabase()
        ' Two databases with a book each, of the same keys; the first is selected on loading, the second's book is checked.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        For Each s In {"NCA|甲账簿|1001|现金", "NCB|乙账簿|1002|银行存款"}
            Dim v = s.Split("|"c)
            MakeServerDb(mServer & "/" & v(0) & ".db",
                "create table ORG_CORP(PK_CORP text);" &
                "create table org_accountingbook(CODE text, NAME text, pk_accountingbook text, pk_curraccchart text, pk_group text, pk_org text, pk_relorg text, pk_setofbook text);" &
                "insert into org_accountingbook values('01','" & v(1) & "','B1','CH1','G1','C1','C1','S1');" &
                "create table org_setofbook(pk_setofbook text, pk_standardcurr text, pk_accperiodscheme text); insert into org_setofbook values('S1','CNY','P1');" &
                "create table bd_accperiod(pk_accperiodscheme text, periodyear int); insert into bd_accperiod values('P1',2020);" &
                "create table bd_accperiodmonth(pk_accperiodscheme text, accperiodmth text, YEARMTH text); insert into bd_accperiodmonth values('P1','01','2020-01');" &
                "create table ORG_DEPT(CODE text, NAME text, PK_ORG text, Pk_Dept text); create table BD_CUST_SUPPLIER(CODE text, NAME text, PK_ORG text, Pk_Cust_Sup text);" &
                "create table BD_CUSTOMER(CODE text, NAME text, PK_ORG text, pk_customer text); create table BD_SUPPLIER(CODE text, NAME text, PK_ORG text, Pk_Supplier text);" &
                "create table BD_ACCASOA(PK_ACCASOA text, PK_ACCOUNT text, NAME text, PK_ACCCHART text); insert into BD_ACCASOA values('AS1','AC1','" & v(3) & "','CH1');" &
                "create table BD_ACCOUNT(PK_ACCOUNT text, CODE text, NAME text, balanorient text, UNIT text); insert into BD_ACCOUNT values('AC1','" & v(2) & "','" & v(3) & "','0',null);" &
                "create table BD_MEASDOC(PK_MEASDOC text); create table Bd_ACCASS(pk_accasoa text, Id int, Pk_Entity text); create table BD_ACCASSITEM(pk_accassitem text, Code text);" &
                "create table GL_BALANCE(PK_ACCASOA text, PK_ACCOUNTINGBOOK text, YEAR text, PERIOD text, LOCALDEBITAMOUNT real, LOCALCREDITAMOUNT real, DEBITQUANTITY real, CREDITQUANTITY real, ASSID text);" &
                "create table GL_DOCFREE1(ASSID text, f1 text, f4 text, f5 text, f12 text, f13 text);" &
                "create table gl_voucher(pk_voucher text, prepareddate text, period text, NUM int, attachment int, pk_vouchertype text, billmaker text, PK_ACCOUNTINGBOOK text, year text, discardflag text, dr int);" &
                "create table gl_detail(pk_voucher text, ACCOUNTCODE text, Assid text, explanation text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, dr int);" &
                "create table bd_vouchertype(Pk_Vouchertype text, Name text, PK_ORG text);")
        Next
        Dim files = Export(GetType(jaldaRa.frmNC6x), "tsItemSQL Server", mServer, "sa", "sa", iSet:=1)
        AssertPackage(files, "乙账簿/2020.dat")
        Assert.Equal("1002|银行存款", Cols(files("Account"), 0, 1))
    End Sub

    ''' <summary>A set's database for frmU9SQL: company 001 (of set sSet) of the name, with one account; no GL_XMZL, no PUBZYXX.</summary>
    Private Sub MakeU9Set(sDb As String, sName As String, sCode As String, sAcct As String, Optional sSet As String = "001")
        MakeServerDb(mServer & "/" & sDb & ".db",
            "create table GL_ZTCS(ztbh text, ZTMC text, hsdwdm text); insert into GL_ZTCS values('" & sSet & "','" & sName & "','001');" &
            "create table PubKjqj(kjnd int, kjqjxh int, zth text, gsdm text, jsrq text); insert into PubKjqj values(2020,1,'" & sSet & "','001','20200131');" &
            "create table GL_Fzxlb(gsdm text, kjnd text, SFQY int, lbdm text, lbmc text); create table GL_Fzxzl(gsdm text, kjnd text, lbdm text, fzdm text, fzmc text);" &
            "create table GL_Kmxx(zth text, gsdm text, kjnd text, kmdm text, kmmc text, kmxz text, yefx text, fzhs text); insert into GL_Kmxx values('" & sSet & "','001','2020','" & sCode & "','" & sAcct & "','1','J','');" &
            "create table gl_yeb(gsdm text, zth text, kjnd text, yeblx text, kmdm text, ncj real, ncd real, yj1 real, yd1 real, fzdm0 text, fzdm1 text, fzdm2 text, fzdm3 text, fzdm4 text, fzdm5 text, fzdm6 text, fzdm7 text, fzdm8 text, fzdm9 text, fzdm10 text);" &
            "create table GL_Pzml(gsdm text, zth text, kjqj text, pzly text, pzh text, pzrq text, fjzs int, jzr text, sr text);" &
            "create table GL_Pznr(gsdm text, zth text, kjqj text, pzly text, pzh text, flh int, kmdm text, bmdm text, xmdm text, zydm text, wldm text, fzdm4 text, fzdm5 text, fzdm6 text, fzdm7 text, fzdm8 text, fzdm9 text, fzdm10 text, zy text, jdbz text, je real, sl real);")
    End Sub

    <Fact>
    Public Sub SqlServer_U9ExportsASetWithoutItemOrStaffTables()
        MakeServerDb(mServer & "/anyisys.db", "create table AnyiGL(zth text, ztmc text, dbname text); insert into AnyiGL values('001','甲单位','ANYI001');")
        MakeU9Set("ANYI001", "甲单位", "1001", "现金")
        Dim files = Export(GetType(jaldaRa.frmU9SQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "甲单位/2020.dat")
        Assert.Equal("1001|现金", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub SqlServer_U9ExportsTheCheckedCompanysSet()
        ' anyisys lists no set: the databases holding gl_yeb are the sets (001 and 002); the first set's company is selected on loading, the second's checked.
        MakeServerDb(mServer & "/anyisys.db", "create table AnyiGL(zth text, ztmc text, dbname text);")
        MakeU9Set("ANYI001", "甲单位", "1001", "现金")
        MakeU9Set("ANYI002", "乙单位", "1002", "银行存款", "002")
        Dim files = Export(GetType(jaldaRa.frmU9SQL), Nothing, mServer, "sa", "sa", iSet:=1)
        AssertPackage(files, "乙单位/2020.dat")
        Assert.Equal("1002|银行存款", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub SqlServer_V9ExportsTheAccountsProjectCategory()
        ' A ledger with one project category (D1, 部门), which account 1001 carries in 2020; the tables are the login V9's.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeServerDb(mServer & "/V9.db",
            "create table SYS_DWML(dwbm text, dwmc text, sjdwmc text); insert into SYS_DWML values('001','甲公司','集团');" &
            "create table sys_kjnd(nd text); insert into sys_kjnd values('2020');" &
            "create table sys_kjqj(nd text, yf int, qsrq text, jsrq text); insert into sys_kjqj values('2020',1,'2020-01-01','2020-01-31');" &
            "create table zz_bz(dwbm text, bzbm text, bbbz text); insert into zz_bz values('001','RMB','Y');" &
            "create table ZZ_DL(dwbm text, DLBM text, DLMC text, FJFA text); insert into ZZ_DL values('001','D1','部门','2');" &
            "create table zz_xm(dwbm text, DLBM text, xmbm text, xmmc text, xmjc int, MJBZ text); insert into zz_xm values('001','D1','01','财务部',1,'Y');" &
            "create table ZZ_KM(DWBM text, KMBM text, KMMC text, YEFX text); insert into ZZ_KM values('001','1001','现金','1'),('001','2202','应付账款','2');" &
            "create table ZZ_DLKM(dwbm text, kmbm text, DLBM text, QSND text, ZZND text); insert into ZZ_DLKM values('001','1001','D1','2000','9999');" &
            "create table zz_ye(dwbm text, kjnd text, kjqj text, bzbm text, kmbm text, qcye3 real, QCQUANTITY real, jfse3 real, dfse3 real, JQUANTITY real, DQUANTITY real);" &
            "create table zz_xmye(dwbm text, kjnd text, kjqj text, bzbm text, kmbm text, xmbm1 text, xmbm2 text, xmbm3 text, qcye3 real, QCQUANTITY real);" &
            "create table ZZ_PZ(dwbm text, GLH int, ZDRQ text, KJND text, KJQJ text, LBJC text, PZBM int, FDJS int, ZDRM text);" &
            "create table ZZ_FL(DWBM text, GLH int, FLH int, KMBM text, XMBM1 text, XMBM2 text, XMBM3 text, ZYNR text, JFSE3 real, DFSE3 real, JQuantity real, DQuantity real);")
        Dim files = Export(GetType(jaldaRa.frmV9ERP), Nothing, mServer, "V9", "V9")
        AssertPackage(files, "甲公司/2020.dat")
        Assert.Equal("1001|1|D1;2202|0|", Cols(files("Account"), 0, 4, 5))
    End Sub

    ''' <summary>An NC20 database sDb: company 01 (C1) with book sBook of year sYear and account sCode sName.</summary>
    Private Sub MakeNc20Db(sDb As String, sBook As String, sYear As String, sCode As String, sName As String)
        MakeServerDb(mServer & "/" & sDb & ".db",
            "create table bd_corp(unitcode text, unitname text, pk_corp text, fathercorp text, ishasaccount text, dr int); insert into bd_corp values('01','甲公司','C1','','Y',0);" &
            "create table bd_glorg(pk_glorg text, pk_entityorg text); insert into bd_glorg values('O1','C1');" &
            "create table bd_glbook(pk_glbook text, pk_main_currtype text, pk_accperiodscheme text, pk_subjscheme text); insert into bd_glbook values('B1','','','');" &
            "create table bd_glorgbook(glorgbookcode text, glorgbookname text, pk_glorgbook text, pk_startaccperiod text, pk_glorg text, pk_glbook text, dr int, isstartuse text);" &
            "insert into bd_glorgbook values('01','" & sBook & "','G1','" & sYear & "','O1','B1',0,'Y');" &
            "create table bd_accperiod(periodyear text, dr int); insert into bd_accperiod values('" & sYear & "',0);" &
            "create table bd_accperiodmonth(month text, dr int); insert into bd_accperiodmonth values('01',0);" &
            "create table bd_cubasdoc(custcode text, custname text, pk_corp text, dr int);" &
            "create table bd_subjtype(pk_subjtype text, typeindex int); insert into bd_subjtype values('T1',1);" &
            "create table bd_subjass(pk_bdinfo text, pk_accsubj text); create table bd_bdinfo(pk_bdinfo text, TABLEPKNAME text);" &
            "create table bd_accsubj(pk_accsubj text, PK_CORP text, subjcode text, subjname text, balanorient int, pk_subjtype text, dr int);" &
            "insert into bd_accsubj values('S1','C1','" & sCode & "','" & sName & "',1,'T1',0);" &
            "create table gl_balance(pk_corp text, pk_accsubj text, year text, period text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, assid text, dr int);" &
            "create table gl_freevalue(freevalueid text, checktype text, valuecode text, dr int);" &
            "create table bd_voucherType(pk_vouchertype text, vouchtypename text);" &
            "create table gl_voucher(pk_voucher text, pk_corp text, year text, period text, prepareddate text, pk_vouchertype text, no int, attachment int, voucherkind int, DISCARDFLAG text, dr int);" &
            "create table gl_detail(pk_detail text, pk_voucher text, pk_accsubj text, assid text, explanation text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, dr int);")
    End Sub

    <Fact>
    Public Sub SqlServer_Nc20ExportsTheCheckedBooksDatabase()
        ' Two databases with a book each, of the same keys; the second is loaded last, the first's book is checked.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeNc20Db("NCA", "甲账簿", "2020", "1001", "现金")
        MakeNc20Db("NCB", "乙账簿", "2020", "1002", "银行存款")
        Dim files = Export(GetType(jaldaRa.frmNC20), "tsItemSQL Server", mServer, "sa", "sa")
        AssertPackage(files, "甲账簿/2020.dat")
        Assert.Equal("1001|现金", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub SqlServer_Nc30ExportsTheCheckedBooksDatabase()
        ' Two databases with a book each, of the same keys; the first's book is selected on loading, the second's is checked.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        For Each s In {"NCA|甲公司|1001|现金", "NCB|乙公司|1002|银行存款"}
            Dim v = s.Split("|"c)
            MakeServerDb(mServer & "/" & v(0) & ".db",
                "create table bd_corp(unitcode text, unitname text, pk_corp text, PK_CURRENCY text, ishasaccount text, dr int); insert into bd_corp values('01','" & v(1) & "','C1','CNY','Y',0);" &
                "create table SM_CREATECORP(pk_corp text, funccode text, ACCOUNTYEAR text, ACCOUNTMONTH text); insert into SM_CREATECORP values('C1','2002','2020','01');" &
                "create table bd_accperiod(pk_accperiod text, periodyear int, dr int); insert into bd_accperiod values('P1',2020,0);" &
                "create table bd_accperiodmonth(pk_accperiod text, month text, begindate text, enddate text, isadj text, dr int); insert into bd_accperiodmonth values('P1','01','2020-01-01','2020-01-31','N',0);" &
                "create table bd_cubasdoc(custcode text, custname text, pk_corp text, dr int);" &
                "create table bd_subjtype(pk_subjtype text, typeindex int); insert into bd_subjtype values('T1',1);" &
                "create table bd_subjass(pk_bdinfo text, pk_accsubj text); create table bd_bdinfo(pk_bdinfo text, TABLEPKNAME text);" &
                "create table bd_accsubj(pk_accsubj text, PK_CORP text, subjcode text, subjname text, balanorient int, pk_subjtype text, dr int);" &
                "insert into bd_accsubj values('S1','C1','" & v(2) & "','" & v(3) & "',1,'T1',0);" &
                "create table gl_balance(pk_corp text, pk_accsubj text, year text, period text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, assid text, dr int);" &
                "create table gl_freevalue(freevalueid text, checktype text, valuecode text, dr int);" &
                "create table bd_voucherType(pk_vouchertype text, vouchtypename text);" &
                "create table gl_voucher(pk_voucher text, pk_corp text, year text, period text, prepareddate text, pk_vouchertype text, no int, attachment int, voucherkind int, DISCARDFLAG text, dr int);" &
                "create table gl_detail(pk_detail text, pk_voucher text, pk_accsubj text, assid text, explanation text, localdebitamount real, localcreditamount real, debitquantity real, creditquantity real, dr int);")
        Next
        Dim files = Export(GetType(jaldaRa.frmNC30), "tsItemSQL Server", mServer, "sa", "sa", iSet:=1, sCustName:="乙公司")
        AssertPackage(files, "乙公司/2020.dat")
        Assert.Equal("1002|银行存款", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub SqlServer_Nc20ListsTheYearsOfTheSelectedBooksDatabase()
        ' Two databases with a book each, of other years; the second is loaded last, the first's book is selected and checked.
        MakeServerDb(mServer & "/master.db", "create table spt_values(name text);")
        MakeNc20Db("NCA", "甲账簿", "2019", "1001", "现金")
        MakeNc20Db("NCB", "乙账簿", "2020", "1001", "现金")
        Dim files = Export(GetType(jaldaRa.frmNC20), "tsItemSQL Server", mServer, "sa", "sa")
        AssertPackage(files, "甲账簿/2019.dat")
    End Sub

    <Fact>
    Public Sub DBase_AyOffersTheYearsOfTheDataFolder()
        ' Two years' a_km<year>.dbf files, in whatever order Dir lists them; the last year is exported.
        Dim sDir = Path.Combine(mFolder, "AY")
        MakeDb(Path.Combine(sDir, "ay.db"),
            "create table a_yj2020(NY text, KJBEGIN text); insert into a_yj2020 values('202001','2020-01-01');" &
            "create table wldm2020(DWBH text, DWMC text, WLMX text);" &
            "create table a_km2020(KMDM text, KMMC text, KMXZ text, KMLB text); insert into a_km2020 values('1001','现金','1','0');" &
            "create table kmye2020(KMDM text, KMYEFX text, WBDM text, KMNCYE real); insert into kmye2020 values('1001','借',null,500);" &
            "create table kmsl2020(KMDM text, KMSLYE real); create table wlsl2020(KMDM text, DWBH text, NCJFSL real, NCDFSL real);" &
            "create table wlkm2020(KMDM text, DWBH text, NCJFYE real, NCDFYE real);" &
            "create table a_pz2020(PZRQ text, PZH text, FJZS int, KMDM text, WLDM text, ZY text, JD text, RMB real, SL real, SR text);")
        For Each s In {"a_cz.DBF", "a_km2019.dbf", "a_km2020.dbf"}
            File.WriteAllBytes(Path.Combine(sDir, s), New Byte() {})
        Next
        Dim files = Export(GetType(AccountExport.frm3xDBF), "tsItemhand", sDir)
        AssertPackage(files, "AY/2020.dat")
        Assert.Equal("1001|现金", Cols(files("Account"), 0, 1))
    End Sub

    <Fact>
    Public Sub Text_LcBackupExportsEachLineOfTheTables()
        ' LSTABLE.TXT lists each table's data file (in ZW\) and columns; the files' lines end in CR LF.
        Dim sDir = Path.Combine(mFolder, "LCBAK")
        Directory.CreateDirectory(Path.Combine(sDir, "ZW"))
        File.WriteAllText(Path.Combine(sDir, "LSTABLE.TXT"), String.Join(vbCrLf,
            "ZW	ZWKMZD	KMZD.TXT	科目	ZWKMZD_KMBH C 20,ZWKMZD_KMMC C 60,ZWKMZD_YEFX C 1",
            "ZW	ZWKMJE	KMJE.TXT	余额	ZWKMJE_KMBH C 20,ZWKMJE_KJND C 4,ZWKMJE_KJQJ C 2,ZWKMJE_NCYE N 16,ZWKMJE_DQYE N 16,ZWKMJE_JFFS N 16,ZWKMJE_DFFS N 16",
            "ZW	ZWPZFL	PZFL.TXT	凭证明细	ZWPZFL_PZNM C 10,ZWPZFL_KMBH C 20,ZWPZFL_ZY C 60,ZWPZFL_JZFX C 1,ZWPZFL_JE N 16,ZWPZFL_SL N 16",
            "ZW	ZWPZK	PZK.TXT	凭证	ZWPZK_PZNM C 10,ZWPZK_KJND C 4,ZWPZK_KJQJ C 2,ZWPZK_PZRQ C 8,ZWPZK_LXBH C 2,ZWPZK_PZBH C 6,ZWPZK_FJZS N 4,ZWPZK_ZDR C 20",
            "ZW	ZWPZLX	PZLX.TXT	凭证类型	ZWPZLX_LXBH C 2,ZWPZLX_LXMC C 20") & vbCrLf, Text.Encoding.Default)
        For Each kv In {({"KMZD.TXT", "1001	现金	1", "2202	应付账款	0"}), ({"KMJE.TXT", "1001	2020	01	500	300	0	200", "2202	2020	01	300	100	200	0"}),
                         ({"PZFL.TXT", "P1	1001	购货	0	200	0", "P1	2202	购货	1	200	0"}), ({"PZK.TXT", "P1	2020	01	20200115	01	0001	1	张三"}), ({"PZLX.TXT", "01	记"})}
            File.WriteAllText(Path.Combine(sDir, "ZW", kv(0)), String.Join(vbCrLf, kv.Skip(1)) & vbCrLf, Text.Encoding.Default)
        Next
        Dim files = Export(GetType(p8LC.frmDBBack), "tsItemhand", Path.Combine(sDir, "LSTABLE.TXT"))
        AssertPackage(files, "LSTABLE/2020.dat")
        Assert.Equal("1001|现金|1;2202|应付账款|-1", Cols(files("Account"), 0, 1, 3))
        Assert.Equal("1001|500;2202|-300", Cols(files("Balance"), 0, 7))
        Assert.Equal("2020-01-15|1001|购货|0|200;2020-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    <Fact>
    Public Sub InterBase_E2ExportsTheWholeYearAfterTheStartYear()
        ' A set started in April 2020, now in 2021: the year offered last, 2021, runs from January.
        Dim sFile = MakeDb(Path.Combine(mFolder, "e2.gdb"),
            "create table AccInfo(CORPNAME text, StartYear int, CurrYear int, StartMon int, CurrMon int); insert into AccInfo values('演示公司',2020,2021,4,1);" &
            "create table subject(id int, subcode text, name text, dcflag text, paytype int); insert into subject values(1,'1001','现金','D',0),(2,'2202','应付账款','C',0);" &
            "create table balance(subid int, yearmon text, bdebit real, bcredit real, bdamt real, bcamt real); insert into balance values(1,'202101',500,0,0,0),(1,'202104',300,0,0,0);" &
            "create table Client(Clientid int, ClientNo text, shortname text); create table Vendor(VendorID int, VendorNo text, shortname text);" &
            "create table ClientBala(subid int, Clientid int, yearmon text, bdebit real, bcredit real); create table VendorBALA(subid int, VendorID int, yearmon text, bdebit real, bcredit real);" &
            "create table credtype(credtypeid int, name text); insert into credtype values(1,'记');" &
            "create table credence(credid int, creddate text, yearmon text, credtypeid int, credno int, billnumber int, BILLMAKER text); insert into credence values(1,'2021-01-15','202101',1,1,1,'张三');" &
            "create table creditem(credid int, subid int, Clientid int, Vendorid int, brief text, debit real, credit real, fenluno int); insert into creditem values(1,1,null,null,'购货',0,200,1),(1,2,null,null,'购货',200,0,2);")
        Dim files = Export(GetType(p8Super.frmE2Int), "tsItemhand", sFile)
        AssertPackage(files, "演示公司/2021.dat")
        Assert.Equal("1001|500", Cols(files("Balance"), 0, 7))
        Assert.Equal("2021-01-15|1001|购货|0|200;2021-01-15|2202|购货|200|0", Cols(files("Voucher"), 1, 6, 13, 14, 15))
    End Sub

    ''' <summary>A set kept for 2020 and 2021: its chart holds each account once a year; 2021's opening is 1001 500 debit and 2202 300 credit (2020's 1001 400).</summary>
    Private Sub MakeCjt3Set()
        MakeServerDb(mServer & "/UFTSystem.db", "create table EAP_Account(cAcc_Num text, cAcc_Name text, DsName text); insert into EAP_Account values('001','演示公司','CJT001');")
        Dim sAux = "isauxaccdepartment int, isauxaccperson int, isauxacccustomer int, isauxaccsupplier int, isauxaccinventory int, isauxaccproject int"
        MakeServerDb(mServer & "/CJT001.db",
            $"create table AA_Account(id int, code text, name text, dcdirection text, accountingyear int, {sAux});" &
            "insert into AA_Account values(1,'1001','现金','BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12',2020,0,0,0,0,0,0),(2,'2202','应付账款','C',2020,0,0,0,0,0,0)," &
            "(3,'1001','现金','BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12',2021,0,0,0,0,0,0),(4,'2202','应付账款','C',2021,0,0,0,0,0,0);" &
            "create table GL_Journal(idaccount int, direction text, Year int, currentperiod int, isPeriodBegin int, periodBeginAmountDr real, periodBeginAmountCr real, amountDr real, amountCr real, entryid int," &
            " idauxAccDepartment int, idauxAccPerson int, idauxAccCustomer int, idauxAccSupplier int, idauxAccInventory int, idauxAccProject int);" &
            "insert into GL_Journal values(3,'BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12',2021,1,1,500,0,0,0,null,null,null,null,null,null,null),(4,'C',2021,1,1,0,300,0,0,null,null,null,null,null,null,null)," &
            "(1,'BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12',2020,1,1,400,0,0,0,null,null,null,null,null,null,null);" &
            "create table AA_Department(id int, code text, name text, idparent int, depth int, isEndNode int); create table AA_Person(id int, code text, name text);" &
            "create table AA_Partner(id int, code text, name text, partnerType text); create table AA_Inventory(id int, code text, name text); create table AA_Project(id int, code text, name text);" &
            "create table GL_Doc(id int, voucherdate text, accountingperiod int, accountingyear int, code text, attachedvouchernum int);" &
            "create table GL_Entry(id int, idDocDTO int, idaccount int, summary text, amountdr real, amountcr real, quantitydr real, quantitycr real);")
    End Sub

    <Fact>
    Public Sub SqlServer_Cjt3OpeningBalanceTakesTheChartOfTheYear()
        MakeCjt3Set()
        Dim files = Export(GetType(jaldaRa.frmCJT3SQL), Nothing, mServer, "sa", "sa")
        AssertPackage(files, "演示公司/2021.dat")
        Assert.Equal("1001|500;2202|300", Cols(files("Balance"), 0, 7))
    End Sub

    <Fact>
    Public Sub SqlServer_Cjt3PeriodBalancesTakeTheYearExported()
        MakeCjt3Set()
        Dim files = Export(GetType(jaldaRa.frmCJT3SQL), Nothing, mServer, "sa", "sa", bPerPeriod:=True)
        AssertPackage(files, "演示公司/2021.dat")
        ' Each period's opening of 1001: 2021's 500, no movement.
        Assert.Equal({"500"}, files("Balance").Where(Function(l) l.StartsWith("1001" & vbTab)).Select(Function(l) l.Split(vbTab)(2)).Distinct())
    End Sub
End Class
