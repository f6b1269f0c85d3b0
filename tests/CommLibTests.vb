Imports System.IO
Imports System.Text
Imports CommLib
Imports Xunit

''' <summary>
''' CommLib's jobs: connection strings from the 数据链接 templates, the tSys profile, xFormat,
''' period dates, the export file step DoExchange, INI files, and clsExportTran writing an
''' export file from a source through P8Client (on the database stand-in).
''' </summary>
Public Class CommLibTests
    Private Shared Function Config(ParamArray sRows() As String) As DataSet
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("tSys")
        For Each c In {"fCate", "fKey", "fValue", "fComment"}
            t.Columns.Add(c)
        Next
        For i As Integer = 0 To sRows.Length - 1 Step 4
            t.Rows.Add(sRows(i), sRows(i + 1), sRows(i + 2), sRows(i + 3))
        Next
        Return ds
    End Function

    <Fact>
    Public Sub ConnectionStringIsFilledFromTheConfiguredTemplate()
        Dim ds = Config("数据链接", "Oracle", "Provider=MSDAORA.1;User ID={UID};Password={PWD};Data Source=(DESCRIPTION=(ADDRESS=(HOST={SRV})(PORT={PORT}))(CONNECT_DATA=(SID={INSTANCE})))", "ADO")
        Assert.Equal("Provider=MSDAORA.1;User ID=system;Password=manager;Data Source=(DESCRIPTION=(ADDRESS=(HOST=10.0.0.5)(PORT=1522))(CONNECT_DATA=(SID=orcl)))",
                     xGetConntionString(ds, eDataBaseType.eDB_Oracle, "", "10.0.0.5", "orcl", "1522", "system", "manager", "", "", ""))
    End Sub

    <Fact>
    Public Sub ConnectionStringFallsBackToTheDefaultTemplate()
        ' No template (and no config at all): the type's default; instance and port join the server.
        Assert.Equal("Provider=SQLOLEDB.1;Persist Security Info=True;Data Source=srv\SQL2008,1433;Initial Catalog=master;User ID=sa;Password=pw",
                     xGetConntionString(Nothing, eDataBaseType.eDB_SQLServer, "master", "srv", "SQL2008", "1433", "sa", "pw", "", "", ""))
        ' A file database: only the file; the workgroup file is added when given, extra properties are appended.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=D:\a.mdb;User ID=Admin;Password=;Jet OLEDB:System Database=D:\xz.mdw;Mode=Read",
                     xGetConntionString(Config(), eDataBaseType.eDB_Access, "D:\a.mdb", "D:\xz.mdw", , , , , , , "Mode=Read"))
    End Sub

    <Fact>
    Public Sub ProfileValueIsWrittenAndReadBack()
        ' No config or no tSys reads as "".
        Assert.Equal("", xReadSystemProFile(Nothing, "FormFormat", "NoticeTitle"))
        Assert.Equal("", xReadSystemProFile(New DataSet, "FormFormat", "NoticeTitle"))
        ' xSetSystemProFile also saves the config file, so App's shipped one is put back afterwards.
        Dim sConfig As String = clsFile.ConfigPath(), sKeep As String = Path.GetTempFileName()
        Dim bHad As Boolean = File.Exists(sConfig)
        If bHad Then File.Copy(sConfig, sKeep, True) Else Directory.CreateDirectory(Path.GetDirectoryName(sConfig))
        Try
            Dim ds As New DataSet
            Assert.True(xSetSystemProFile(ds, "FormFormat", "01", "{server:srv},{ExportInfo:1#0#0#1},{period:1#12}"))
            Assert.True(xSetSystemProFile(ds, "数据链接", "Oracle", "Data Source={SRV}", "ADO.NET"))
            Dim sValue As String = "", sComment As String = ""
            xReadSystemProFileWithComment(ds, "数据链接", "Oracle", sValue, sComment)
            Assert.Equal("Data Source={SRV}|ADO.NET", sValue & "|" & sComment)
            Assert.Equal("1#0#0#1", xReadFormProFile(ds, "FormFormat", "01", "ExportInfo"))
            Assert.Equal("1#12", xReadFormProFile(ds, "FormFormat", "01", "Period"))
            ' The saved file reads back through the code's own decryption.
            Dim dsFile As New DataSet
            clsEncrypt.DecryptData(dsFile, sConfig)
            Assert.Equal("{server:srv},{ExportInfo:1#0#0#1},{period:1#12}", xReadSystemProFile(dsFile, "FormFormat", "01"))
        Finally
            If bHad Then File.Copy(sKeep, sConfig, True) Else File.Delete(sConfig)
            File.Delete(sKeep)
        End Try
    End Sub

    <Fact>
    Public Sub XFormatConvertsAndCleansValues()
        Assert.Equal("ab c", clsComm.xFormat(" ab" & vbTab & "c" & vbCrLf))
        Assert.Equal("abc", clsComm.xFormat("abcdef", clsComm.iDataFormat.iString, , 3))
        Assert.Equal("", clsComm.xFormat(DBNull.Value, clsComm.iDataFormat.iString))
        Assert.Equal(12L, clsComm.xFormat("12", clsComm.iDataFormat.iInteger, Nothing, 0))
        Assert.Equal(0, clsComm.xFormat("x12", clsComm.iDataFormat.iInteger, 0))
        Assert.Equal(3.46, clsComm.xFormat("3.456", clsComm.iDataFormat.iDouble, 0, 2))
        Assert.Equal(1, clsComm.xFormat(True, clsComm.iDataFormat.iBit, 0))
        Assert.Equal("2020-02-29", clsComm.xFormat("20200229", clsComm.iDataFormat.iDate))
        Assert.Equal("2021-03-01", clsComm.xFormat(#3/1/2021 10:30:00 AM#, clsComm.iDataFormat.iDate))
    End Sub

    <Fact>
    Public Sub PeriodBeginAndEndDatesFollowTheCutOffDay()
        Assert.Equal("2020-02-01|2020-02-29", clsComm.xOnGetBegDate(2020, 2) & "|" & clsComm.xOnGetEndDate(2020, 2))
        ' Cut-off day 25: March runs from 26 February to 25 March; January starts on the 1st.
        Assert.Equal("2021-02-26|2021-03-25", clsComm.xOnGetBegDate(2021, 3, 25) & "|" & clsComm.xOnGetEndDate(2021, 3, 25))
        Assert.Equal("2021-01-01", clsComm.xOnGetBegDate(2021, 1, 25))
        ' A day past month end gives the month end; December always ends on the 31st.
        Assert.Equal("2021-04-30|2021-05-01", clsComm.xOnGetEndDate(2021, 4, 31) & "|" & clsComm.xOnGetBegDate(2021, 5, 31))
        Assert.Equal("2021-12-31", clsComm.xOnGetEndDate(2021, 12, 25))
    End Sub

    <Fact>
    Public Sub DoExchangeTwiceGivesTheFileBack()
        Dim sFile As String = Path.GetTempFileName()
        Dim bytData() As Byte = Encoding.Default.GetBytes("[版本]" & vbCrLf & "采集时间=2021-1-1" & vbCrLf)
        File.WriteAllBytes(sFile, bytData)
        Try
            Assert.True(clsComm.DoExchange(sFile))
            Assert.NotEqual(bytData, File.ReadAllBytes(sFile))
            Assert.True(clsComm.DoExchange(sFile))
            Assert.Equal(bytData, File.ReadAllBytes(sFile))
            Assert.False(clsComm.DoExchange(sFile & ".none"))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub IniValuesAreWrittenAndSectionsRead()
        Dim sIni As String = Path.GetTempFileName()
        File.WriteAllText(sIni, "[表1]" & vbCrLf & "文件名=a.txt" & vbCrLf & "字段01=科目代码,0" & vbCrLf & "[表2]" & vbCrLf & "x=1" & vbCrLf, Encoding.Default)
        Try
            xWriteProFile(sIni, "表1", "字段02", "科目名称,1")
            xWriteProFile(sIni, "表3", "y", "2")
            Assert.Equal("科目名称,1", xReadProFile(sIni, "表1", "字段02"))
            Assert.Equal("1", xReadProFile(sIni, "表2", "x"))
            Dim vFields As Object = Nothing, vNames As Object = Nothing
            Assert.Equal(2, xReadProFileSection(sIni, "表1", vFields, "字段"))
            Assert.Equal("科目代码,0|科目名称,1", Mid(vFields(0), 4) & "|" & Mid(vFields(1), 4))
            Assert.Equal(3, xReadProFileSectionNames(sIni, vNames))
        Finally
            File.Delete(sIni)
        End Try
    End Sub

    ''' <summary>An empty Access file in a new temp folder (sDir), and a client on it through the database stand-in.</summary>
    Private Shared Function AccessSource(ByRef sDir As String) As P8Client
        DbStandIn.StandInHost.xRegister()
        sDir = Path.Combine(Path.GetTempPath(), "CommLibExport" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sMdb As String = Path.Combine(sDir, "acct.mdb")
        File.WriteAllBytes(sMdb, New Byte() {})
        Dim client As New P8Client(eDataBaseType.eDB_Access)
        client.ConnectionString = xGetConntionString(Nothing, eDataBaseType.eDB_Access, sMdb)
        Return client
    End Function

    <Fact>
    Public Sub ExportTranWritesAFileFromASourceThroughP8Client()
        Dim sDir As String = Nothing
        Dim client As P8Client = AccessSource(sDir)
        Try
            client.CommandText = "create table xmlb(lbdm text, lbmc text); insert into xmlb values('01','部门'), ('02',' 往来单位 ')"
            client.Exec()
            Dim tran As New clsExportTran(New p8Form.clsForm With {.sExportCaption = "测试"})
            Dim pgr As New clsProgress(clsProgress.iProgressBarType.iNoBar, Nothing)
            Assert.True(tran.xExport_ToFile(sDir, clsExportTran.eExportFileType.iExportProjectType, client, "select lbdm, lbmc from xmlb order by lbdm", pgr))
            pgr.Dispose()
            ' The file is left in its exchanged form; exchanging it back gives the tab-separated rows.
            Dim sFile As String = Path.Combine(sDir, "ProjectType.txt")
            clsComm.DoExchange(sFile)
            Assert.Equal(New String() {"01" & vbTab & "部门", "02" & vbTab & "往来单位"}, File.ReadAllLines(sFile, Encoding.Default))
            Assert.Contains("导出项目类别记录数", clsFile.xReadLogs(sDir))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExportTranReportsAFailedExportAsFalse()
        Dim sDir As String = Nothing
        Dim client As P8Client = AccessSource(sDir)
        Try
            Dim tran As New clsExportTran(New p8Form.clsForm With {.sExportCaption = "测试"})
            Dim pgr As New clsProgress(clsProgress.iProgressBarType.iNoBar, Nothing)
            ' A query on a table the source lacks: the error is logged and the export reports False.
            Assert.False(tran.xExport_ToFile(sDir, clsExportTran.eExportFileType.iExportProjectType, client, "select lbdm, lbmc from xmlb", pgr))
            Assert.Contains("导出项目类别出错", clsFile.xReadLogs(sDir))
            ' The rows of a collection into a folder that is gone: the file can't be made.
            Dim dict As New Dictionary(Of String, Object) From {{"rowCount", 0}}
            Assert.False(tran.xExport_ToFile2(Path.Combine(sDir, "gone"), clsExportTran.eExportFileType.iExportAccount, client, dict, pgr))
            pgr.Dispose()
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExportTranWritesAccountsAndLinesWithoutANameWhenTheSourceHasACharset()
        Dim sDir As String = Nothing
        Dim client As P8Client = AccessSource(sDir)
        Try
            ' A source whose text is read through a charset (mEncoding set on connecting), and an account with no name.
            clsComm.mEncoding = "iso-8859-1"
            Dim tran As New clsExportTran(New p8Form.clsForm With {.sExportCaption = "测试"})
            Dim pgr As New clsProgress(clsProgress.iProgressBarType.iNoBar, Nothing)
            Dim dict As New Dictionary(Of String, Object) From {{"rowCount", 1}, {"row1col1", "1001"}, {"row1col2", DBNull.Value},
                {"row1col3", 1}, {"row1col4", 1}, {"row1col5", 0}, {"row1col6", ""}}
            Assert.True(tran.xExport_ToFile2(sDir, clsExportTran.eExportFileType.iExportAccount, client, dict, pgr))
            ' A voucher line whose account has no name.
            dict = New Dictionary(Of String, Object) From {{"rowCount", 1}, {"row1col1", 1}, {"row1col2", "2020-01-15"}, {"row1col3", 1},
                {"row1col4", "张三"}, {"row1col5", "购货"}, {"row1col6", 1}, {"row1col7", "1001"}, {"row1col8", ""}, {"row1col9", DBNull.Value},
                {"row1col10", 200}, {"row1col11", 0}, {"row1col12", 0}, {"row1col13", 0}, {"row1col14", ""}}
            Assert.True(tran.xExport_ToFile2(sDir, clsExportTran.eExportFileType.iExportGLVoucher, client, dict, pgr))
            pgr.Dispose()
            Dim sFile As String = Path.Combine(sDir, "Account.txt")
            clsComm.DoExchange(sFile)
            Assert.Equal("1001||1|1|0", String.Join("|", File.ReadAllLines(sFile, Encoding.Default)(0).Split(vbTab).Take(5)))
            sFile = Path.Combine(sDir, "Voucher.txt")
            clsComm.DoExchange(sFile)
            Assert.Equal("1|1001||200", String.Join("|", {0, 6, 13, 14}.Select(Function(i) File.ReadAllLines(sFile, Encoding.Default)(0).Split(vbTab)(i))))
        Finally
            clsComm.mEncoding = ""
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExportTranWritesQuantityOnlyLinesAndNumbersTheFirstDocument()
        Dim sDir As String = Nothing
        Dim client As P8Client = AccessSource(sDir)
        Try
            client.CommandText = "create table pz(bz int, rq text, qj int, pzlx text, pzh int, fjs int, km text, xm text, zy text, jje real, dje real, jsl real, dsl real, zd text);" &
                "insert into pz values(null,'2020-01-15',1,'记',1,1,'1403','','盘盈',0,0,0.003,0,'张三');" &
                "create table dj(dh int, lx text, bh text, rq text, ck text, fck text, kh text, ch text, dj real, sl real, je real, jhj real, jhje real, zy text, zd text);" &
                "insert into dj values(null,'','','2020-01-15','01','','','A01',2,1,2,0,0,'','张三'),(null,'采购入库','R002','2020-01-16','01','','','A01',2,1,2,0,0,'','张三')"
            client.Exec()
            Dim tran As New clsExportTran(New p8Form.clsForm With {.sExportCaption = "测试"})
            Dim pgr As New clsProgress(clsProgress.iProgressBarType.iNoBar, Nothing)
            Assert.True(tran.xExport_ToFile(sDir, clsExportTran.eExportFileType.iExportGLVoucher, client, "select * from pz", pgr))
            Assert.True(tran.xExport_ToFile(sDir, clsExportTran.eExportFileType.iExportICList, client, "select * from dj order by rq", pgr))
            pgr.Dispose()
            ' A line whose only amount is a quantity below 0.005 (written with four decimals) is kept.
            Dim sFile As String = Path.Combine(sDir, "Voucher.txt")
            clsComm.DoExchange(sFile)
            Assert.Equal(New String() {"1403|0|0|0.003|0"}, File.ReadAllLines(sFile, Encoding.Default).Select(Function(l) String.Join("|", {6, 14, 15, 16, 17}.Select(Function(i) l.Split(vbTab)(i)))).ToArray())
            ' The first auto-numbered document, whose type and number are empty, gets number 1.
            sFile = Path.Combine(sDir, "ICList.txt")
            clsComm.DoExchange(sFile)
            Assert.Equal(New String() {"1", "2"}, File.ReadAllLines(sFile, Encoding.Default).Select(Function(l) l.Split(vbTab)(0)).ToArray())
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Function readlink(sPath As String, bytBuf() As Byte, iSize As IntPtr) As IntPtr
    End Function

    ''' <summary>How many files in sDir the process holds open (its /proc/self/fd links that point there).</summary>
    Private Shared Function OpenFiles(sDir As String) As Integer
        Dim bytBuf(4095) As Byte
        Return Directory.GetFileSystemEntries("/proc/self/fd").Count(Function(s) Encoding.UTF8.GetString(bytBuf, 0, Math.Max(0, CInt(readlink(s, bytBuf, New IntPtr(bytBuf.Length))))).StartsWith(sDir))
    End Function

    <Fact>
    Public Sub AdoConQueriesLeaveNoConnectionOpen()
        Dim sDir As String = Nothing
        Dim ado As New clsAdoCon With {.ConnectionString = AccessSource(sDir).ConnectionString}
        Try
            ado.CommandText = "create table xmlb(lbdm text); insert into xmlb values('01')"
            Assert.Equal("", ado.Exec())
            ado.CommandText = "select lbdm from xmlb"
            Assert.Equal("01", ado.GetDataTable().Rows(0)(0))
            Assert.Equal("01", ado.GetDataSet().Tables(0).Rows(0)(0))
            Assert.Equal("01", ado.GetValue())
            Assert.Equal("01", ado.GetValues()(0))
            ' Each query's recordset opened its own connection on the source; none is left open.
            Assert.Equal(0, OpenFiles(sDir))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub
End Class
