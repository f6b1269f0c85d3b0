Imports System.Data.Common
Imports Xunit

''' <summary>
''' The rule the collect jobs rest on: P8Client's DbProviderFactories.GetFactory(invariant) gives the
''' database stand-in under the names that can't be had here, and a file data source is the SQLite
''' file that its SQL runs on, as given.
''' </summary>
Public Class StubDbTests
    <Fact>
    Public Sub InvariantNamesGiveTheStandInAndSqlRunsOnTheFile()
        DbStandIn.StandInHost.xRegister()
        For Each sName As String In {"System.Data.OleDb", "Oracle.DataAccess.Client", "Sybase.Data.AseClient", "Dm"}
            Assert.StartsWith("DbStandIn.", DbProviderFactories.GetFactory(sName).GetType().FullName)
        Next

        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "StubDb" & Guid.NewGuid().ToString("N") & ".mdb")
        IO.File.WriteAllBytes(sFile, New Byte() {})
        Try
            Dim f As DbProviderFactory = DbProviderFactories.GetFactory("System.Data.OleDb")
            Using cn As DbConnection = f.CreateConnection()
                cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile
                cn.Open()
                Dim cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "create table km(kmdm text, kmmc text, yefx text); insert into km values('1001','现金','借'), ('2001','短期借款','贷')"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "select kmdm, kmmc, iif(yefx='借',1,-1), len(kmmc) from km order by 1"
                Dim dt As New DataTable
                Dim da As DbDataAdapter = f.CreateDataAdapter()
                da.SelectCommand = cmd
                da.FillSchema(dt, SchemaType.Source)
                da.Fill(dt)
                Assert.Equal("1001|现金|1|2;2001|短期借款|-1|4", String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
            End Using
        Finally
            IO.File.Delete(sFile)
        End Try
    End Sub
End Class
