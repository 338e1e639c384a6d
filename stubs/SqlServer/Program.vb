' Stand-in for SQL Server, which can't be had here. It listens on a loopback port and accepts the
' connections that System.Data.SqlClient makes (Mono's managed client: TDS over TCP, SQL login, MARS),
' and runs their batches and sp_executesql calls on one SQLite file per database (the connection's
' Initial Catalog) through Mono.Data.Sqlite. Settings: appSettings of SqlServerStandIn.exe.config
' (Port, DataFolder, User, Password). Start: mono SqlServerStandIn.exe

''' <summary>The stand-in's settings, from its app.config.</summary>
Friend Class StandInSettings
    Public Port As Integer
    Public DataFolder As String
    Public User As String
    Public Password As String

    Public Shared Function Load() As StandInSettings
        Dim a = ConfigurationManager.AppSettings
        Dim folder = If(a("DataFolder"), "Data")
        Return New StandInSettings With {
            .Port = Integer.Parse(If(a("Port"), "14330"), CultureInfo.InvariantCulture),
            .DataFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)),
            .User = If(a("User"), ""),
            .Password = If(a("Password"), "")}
    End Function
End Class

Module Program

    Sub Main()
        Dim settings = StandInSettings.Load()
        Dim listener As New TcpListener(IPAddress.Loopback, settings.Port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}; databases in {1}", settings.Port, settings.DataFolder)
        Dim spid = 50
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            spid += 1
            Dim connection As New TdsConnection(client, settings, spid)
            Dim worker As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module
