' Stand-in for the SQL Anywhere database engine (dbeng9.exe) and its stop program (dbstop.exe), which
' can't be had here. p8Form's OnLoadANY starts the engine on the collector's database file and
' OnCloseANY stops it; here the ODBC stand-in (stubs/DbStandIn) opens that SQLite file itself,
' so there is no engine to keep running: both names end at once with exit code 0.
Module AnyEngineMain
    Function Main(ByVal args() As String) As Integer
        Return 0
    End Function
End Module
