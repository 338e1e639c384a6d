' Stand-in for SQL Server, which can't be had here. It listens on a loopback port and accepts the
' connections that System.Data.SqlClient makes (Mono's managed client: TDS over TCP, SQL login, MARS),
' and runs their batches and sp_executesql calls on one SQLite file per database (the connection's
' Initial Catalog) through Mono.Data.Sqlite. Settings: appSettings of SqlServerStandIn.exe.config
' (Port, DataFolder, User, Password). Start: mono SqlServerStandIn.exe
' Like SQL Server's sqlcmd, "-d <database> -i <file>" or "-d <database> -Q <T-SQL>" instead runs that
' batch on the database, prints the rows it returns and ends (exit code 1 after an error).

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

    Function Main(args As String()) As Integer
        Dim settings = StandInSettings.Load()
        If args.Length > 0 Then Return RunBatch(settings, args)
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
    End Function

    Private Function RunBatch(settings As StandInSettings, args As String()) As Integer
        Dim opt = Function(name As String) If(Array.IndexOf(args, name) >= 0 AndAlso Array.IndexOf(args, name) + 1 < args.Length, args(Array.IndexOf(args, name) + 1), Nothing)
        Dim sql = If(opt("-Q"), File.ReadAllText(opt("-i")))
        Directory.CreateDirectory(settings.DataFolder)
        Using session As New SqlSession(Path.Combine(settings.DataFolder, If(opt("-d"), "master") & ".sqlite"))
            Dim o = session.Run(sql, New Dictionary(Of String, Object))
            For Each rs In o.Items.OfType(Of ResultSet)()
                Console.WriteLine(String.Join(vbTab, rs.Columns.Select(Function(c) c.Name)))
                For Each row In rs.Rows
                    Console.WriteLine(String.Join(vbTab, row.Select(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture))))
                Next
            Next
            If o.Error Is Nothing Then Return 0
            Console.Error.WriteLine("Msg {0}: {1}", o.Error.Number, o.Error.Message)
            Return 1
        End Using
    End Function

End Module
