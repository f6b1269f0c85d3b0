Imports System.IO
Imports Microsoft.SqlServer.Dts.Pipeline
Imports Microsoft.SqlServer.Dts.Pipeline.Wrapper
Imports Microsoft.SqlServer.Dts.Runtime.Wrapper
Imports Microsoft.VisualStudio.Data
Imports Sybase.Data.AseClient
Imports Xunit

''' <summary>
''' The C# parts, each run as its host runs it: SybaseAdoNet2AseDestination by the SSIS stand-in's steps,
''' SybaseVSIntegrationASE by Visual Studio's (stand-in) data connection, AseGacUtility as a program. The ASE server is the
''' database stand-in: bin/StandInTestData/&lt;server&gt;/&lt;database&gt;.db (bin/Tests.dll.config).
''' </summary>
Public Class CSharpPartsTests
    Implements IDisposable

    Private mServer As String = "ase" & Guid.NewGuid.ToString("N")
    Private mConn As String = "Data Source=" & mServer & ";Port=5000;Database=acct;UID=sa;PWD="

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sFolder = Path.Combine(DbStandIn.StandInSource.xDataFolder(), mServer)
        If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>The ASE database acct of the server, with the tables of sSql; returns rows of sQuery.</summary>
    Private Function Ase(sSql As String, Optional sQuery As String = "") As String
        Dim sFile = Path.Combine(DbStandIn.StandInSource.xDataFolder(), mServer, "acct.db")
        If Not File.Exists(sFile) Then
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            File.WriteAllBytes(sFile, New Byte() {})
        End If
        Using cn As New AseConnection With {.ConnectionString = mConn}
            cn.Open()
            Dim cmd = cn.CreateCommand()
            If sSql <> "" Then cmd.CommandText = sSql : cmd.ExecuteNonQuery()
            If sQuery = "" Then Return ""
            cmd.CommandText = sQuery
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        End Using
    End Function

    ''' <summary>The destination as the host sets it up: component properties, the table and the ADO.NET
    ''' connection manager, the input columns (lineage IDs 1, 2 ...) and a buffer of those lineage IDs.</summary>
    Private Function Destination(sTable As String, cols As (String, DataType)(), iBufferLineageIds As Integer()) As Sybase.AdoNet2.AseDestination.BatchDestination
        Dim c As New Sybase.AdoNet2.AseDestination.BatchDestination With {.ComponentMetaData = New IDTSComponentMetaData100 With {.Name = "AseDestination"}}
        c.ProvideComponentProperties()
        c.ComponentMetaData.CustomPropertyCollection(0).Value = sTable
        c.ComponentMetaData.RuntimeConnectionCollection(0).ConnectionManager = New IDTSConnectionManager100 With {
            .Name = "ase", .InnerObject = New ConnectionManagerAdoNet With {.ProviderInvariantName = "Sybase.Data.AseClient", .ConnectionString = mConn}}
        Dim input = c.ComponentMetaData.InputCollection(0)
        For i = 0 To cols.Length - 1
            Dim ic = input.InputColumnCollection.New()
            ic.Name = cols(i).Item1 : ic.DataType = cols(i).Item2 : ic.LineageID = i + 1
        Next
        c.BufferManager = New IDTSBufferManager100
        input.Buffer = c.BufferManager.RegisterBufferType(iBufferLineageIds)
        Return c
    End Function

    <Fact>
    Public Sub DestinationWritesTheInputRows()
        DbStandIn.StandInHost.xRegister()
        Ase("create table km(kmdm varchar(20), kmmc varchar(60), je numeric(18,2))")

        ' A buffer whose columns come in another order (je, kmdm, kmmc)
        Dim c = Destination("km", {("kmdm", DataType.DT_WSTR), ("kmmc", DataType.DT_WSTR), ("je", DataType.DT_NUMERIC)}, {3, 1, 2})
        Dim input = c.ComponentMetaData.InputCollection(0)
        c.AcquireConnections(Nothing)
        Assert.Equal(DTSValidationStatus.VS_ISVALID, c.Validate())
        c.PreExecute()
        c.ProcessInput(input.ID, New PipelineBuffer({New Object() {1234.5D, "1001", "现金"}, New Object() {DBNull.Value, "2001", "短期借款"}}))
        c.PostExecute()
        c.ReleaseConnections()

        ' A missing decimal is written as 0
        Assert.Equal("1001|现金|1234.5;2001|短期借款|0", Ase("", "select kmdm, kmmc, je from km order by kmdm"))
    End Sub

    <Fact>
    Public Sub DestinationWritesTextAndTimeColumnsAndFailsWhenTheServerRefusesTheRows()
        DbStandIn.StandInHost.xRegister()
        Ase("create table memo(bz text, nbz text, sj datetime)")

        Dim c = Destination("memo", {("bz", DataType.DT_TEXT), ("nbz", DataType.DT_NTEXT), ("sj", DataType.DT_DBTIME)}, {1, 2, 3})
        Dim input = c.ComponentMetaData.InputCollection(0)
        c.AcquireConnections(Nothing)
        c.PreExecute()

        ' Text columns arrive as blobs: text in the system code page, ntext in UTF-16; a time as a time span
        c.ProcessInput(input.ID, New PipelineBuffer({New Object() {Text.Encoding.Default.GetBytes("memo text"), Text.Encoding.Unicode.GetBytes("凭证摘要"), New TimeSpan(9, 30, 0)}}))
        Assert.Equal("memo text|凭证摘要|" & New DateTime(1, 1, 1, 9, 30, 0).ToString(), Ase("", "select bz, nbz, sj from memo"))

        ' A table the server lacks: the rows are not written, and the run fails
        c.ComponentMetaData.CustomPropertyCollection(0).Value = "nosuch"
        Assert.ThrowsAny(Of Exception)(Sub() c.ProcessInput(input.ID, New PipelineBuffer({New Object() {Text.Encoding.Default.GetBytes("x"), Text.Encoding.Unicode.GetBytes("y"), New TimeSpan(0)}})))
        c.ReleaseConnections()
    End Sub

    <Fact>
    Public Sub EnumeratorListsTheTables()
        Ase("create table km(kmdm varchar(20), je numeric(18,2)); create table pz(pzh text); create view v_km as select * from km")

        ' The host: the plug-in's enumerator on a data connection to the database acct
        Dim en As DataObjectEnumerator = Activator.CreateInstance(Type.GetType("Sybase.VSIntegration.ASE.AseDataObjectEnumerator, SybaseVSIntegrationASE", True))
        Dim cn As New AseConnection With {.ConnectionString = mConn}
        en.Site = New DataConnection(cn)
        Dim arrNames As New List(Of String)
        Using r = en.EnumerateObjects("Table", Nothing, New Object() {"acct", Nothing, Nothing}, Nothing, Nothing)
            While r.Read()
                arrNames.Add(r.GetItem("Catalog") & "." & r.GetItem("Schema") & "." & r.GetItem("Name"))
            End While
        End Using
        ' and a table's columns
        Dim arrCols As New List(Of String)
        Using r = en.EnumerateObjects("Column", Nothing, New Object() {"acct", "dbo", "km"}, Nothing, Nothing)
            While r.Read()
                arrCols.Add(r.GetItem("Name") & " " & r.GetItem("SystemType") & " " & r.GetItem("Ordinal"))
            End While
        End Using
        cn.Close()

        Assert.Equal({"acct.dbo.km", "acct.dbo.pz"}, arrNames.OrderBy(Function(s) s))
        Assert.Equal({"je numeric 2", "kmdm varchar 1"}, arrCols.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub GacUtilityRefusesAnAssemblyWithoutAStrongName()
        Dim sw As New StringWriter, old = Console.Out
        Console.SetOut(sw)
        Try
            Reflection.Assembly.Load("AseGacUtility").EntryPoint.Invoke(Nothing, New Object() {New String() {"/i", GetType(CSharpPartsTests).Assembly.Location}})
        Finally
            Console.SetOut(old)
        End Try
        Assert.Equal("Error installing " & GetType(CSharpPartsTests).Assembly.Location & " to gac: Attempt to install an assembly without a strong name.", sw.ToString().Trim())
    End Sub
End Class
