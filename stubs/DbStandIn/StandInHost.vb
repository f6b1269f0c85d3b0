' Stand-in for the machine-wide registration of the OLE DB .NET provider (System.Data.OleDb) that
' Windows has and Mono lacks, and of the ODBC drivers (System.Data.Odbc) that can't be had here.
' Mono's DbProviderFactories always puts its own System.Data.OleDb row
' (a factory without an Instance field) before the configuration's rows, so a configuration entry
' for that invariant name is dropped. xRegister applies the running configuration's
' DbProviderFactories entries over such built-in rows. DbStandIn.exe App.exe runs App in an
' application domain of its own (App.exe.config, bin/) after xRegister.
Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Reflection

Public Module StandInHost

    ''' <summary>
    ''' 把当前配置 (system.data/DbProviderFactories) 中的提供程序登记到 DbProviderFactories,
    ''' 覆盖 Mono 内置的同名条目 (System.Data.OleDb, System.Data.Odbc)。
    ''' </summary>
    Public Sub xRegister()
        Dim ds As DataSet = TryCast(ConfigurationManager.GetSection("system.data"), DataSet)
        If ds Is Nothing OrElse Not ds.Tables.Contains("DbProviderFactories") Then Exit Sub
        DbProviderFactories.GetFactoryClasses()
        Dim dt As DataTable = CType(GetType(DbProviderFactories).GetField("_providerTable", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), DataTable)
        For Each r As DataRow In ds.Tables("DbProviderFactories").Rows
            Dim row As DataRow = dt.Rows.Find(r("InvariantName"))
            If Not row Is Nothing Then dt.Rows.Remove(row)
            dt.Rows.Add(r.ItemArray)
        Next
    End Sub

    ''' <summary>DbStandIn.exe 程序.exe [参数...]: 在程序自己的应用程序域中登记后运行它。</summary>
    <STAThread>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("用法: mono DbStandIn.exe App.exe [参数...]")
            Return 2
        End If
        Dim sExe As String = Path.GetFullPath(args(0))
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = Path.GetDirectoryName(sExe)
        setup.ConfigurationFile = sExe & ".config"
        Dim domain As AppDomain = AppDomain.CreateDomain(Path.GetFileName(sExe), Nothing, setup)
        domain.DoCallBack(AddressOf xRegister)
        Return domain.ExecuteAssembly(sExe, args.Skip(1).ToArray())
    End Function
End Module
