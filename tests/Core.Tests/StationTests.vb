Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

' Each Core test starts the Core on the ports its configuration names, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in (a copy in a test folder) with the CabineTRACK database made from the
''' schema the Core ships and 127.0.0.1 registered as a station, the PRITAVIK_DB database made from
''' its schema (the data snapshot's destination), and the Core started with the
''' settings it ships for the stand-in: started once for the station tests, stopped after them.
''' </summary>
Public Class StationFixture
    Implements IDisposable

    Public ReadOnly Folder As String = ServiceTests.NewFolder()
    Public ReadOnly ConnectionString As String
    Private StandIn As Process
    Friend Service As Process

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f In {"SqlServerStandIn.exe", "SqlServerStandIn.exe.config"}
            File.Copy(Path.Combine(bin, f), Path.Combine(Folder, f))
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(ServiceTests.SettingsFile(Folder)))
        File.Copy(Path.Combine(bin, "CabineTRACK.Talvonia.Core.json"), ServiceTests.SettingsFile(Folder))
        Dim s = XDocument.Load(ServiceTests.SettingsFile(Folder)).Descendants("add").ToDictionary(Function(e) e.@key, Function(e) e.@value)
        ' Not enlisted: the admin UI's clients leave on the test thread the ambient transaction that
        ' CoreUIFixture.Client tells of, and an enlisted connection would lock the stand-in's database.
        ConnectionString = New SqlConnectionStringBuilder With {.DataSource = s("SQLCabineTRACKDataSource"), .InitialCatalog = "CabineTRACK",
            .UserID = s("SQLCabineTRACKUser"), .Password = s("SQLCabineTRACKPassword"), .Pooling = False, .Enlist = False}.ToString()
        Try
            StartStandIn()
            Sql(File.ReadAllText(Path.Combine(bin, "CabineTRACK.sql")))
            Sql("INSERT INTO Stations (IPAddress, StationId, Name, Description, StationAlias) VALUES ('127.0.0.1', 7, 'Line_7', 'Test station', 'L7')")
            Sql(File.ReadAllText(Path.Combine(bin, "PRITAVIK_DB.sql")), "PRITAVIK_DB")
            Service = ServiceTests.StartService(Folder)
            ServiceTests.WaitForStationVersion()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Starts the stand-in as the README does and waits until it listens.</summary>
    Public Sub StartStandIn()
        StandIn = Process.Start(New ProcessStartInfo("mono", Path.Combine(Folder, "SqlServerStandIn.exe")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        StandIn.StandardOutput.ReadLine()
    End Sub

    Public Sub StopStandIn()
        If Not StandIn.HasExited Then StandIn.Kill()
        StandIn.WaitForExit()
        StandIn = Nothing
    End Sub

    ''' <summary>Runs T-SQL through SqlClient (on the CabineTRACK database or another) and gives the rows it returns.</summary>
    Public Function Sql(text As String, Optional database As String = "CabineTRACK") As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using conn As New SqlConnection(New SqlConnectionStringBuilder(ConnectionString) With {.InitialCatalog = database}.ToString()), cmd As New SqlCommand(text, conn)
            conn.Open()
            Using r = cmd.ExecuteReader()
                While r.Read()
                    rows.Add(Enumerable.Range(0, r.FieldCount).ToDictionary(Function(i) r.GetName(i), Function(i) r.GetValue(i)))
                End While
            End Using
        End Using
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Service IsNot Nothing Then ServiceTests.StopService(Service)
        If StandIn IsNot Nothing Then StopStandIn()
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>The station contract's jobs through the Core over WCF, called from 127.0.0.1.</summary>
Public Class StationTests
    Implements IClassFixture(Of StationFixture)

    Private ReadOnly Db As StationFixture

    Public Sub New(fixture As StationFixture)
        Db = fixture
    End Sub

    Private Shared Function Station() As ICoreService
        Return New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
    End Function

    Private Shared Function Observation(epc As String) As TagObservation
        Return New TagObservation(#3/1/2015 10:30:00 AM#, epc, "sent name", 2, 3, TagObservation.ObservationType.Visibility)
    End Function

    <Fact>
    Public Sub LogOnGivesTheStationsRecordAndLogOffAnswers()
        Dim r As CoreAuthResponse = Station().StationLogOn()
        Assert.Equal(ErrorCode.Success, r.ErrCode)
        Assert.Equal({"Line_7", "Test station", "127.0.0.1", "L7", "7"}, {r.Name, r.Description, r.IPAddress, r.StationAlias, CStr(r.StationId)})
        Assert.True(Guid.TryParse(r.AuthToken, Nothing))
        Assert.Equal(ErrorCode.Success, Station().StationLogOff().ErrCode)
    End Sub

    <Fact>
    Public Sub StatusReachesTheStationManager()
        Dim ui As CoreUIClient = CoreUIFixture.Client()
        Try
            Dim until As Date = Date.Now.AddSeconds(30)
            Do
                Assert.Equal(ErrorCode.Success, Station().SetStationStatus(New StationStatus(TimeSpan.FromMinutes(5), True, True, True)).ErrCode)
                Dim live = ui.GetAllStations().FirstOrDefault(Function(i) i.StnMaster.IPAddress = "127.0.0.1")
                If live IsNot Nothing AndAlso live.StnStatus.IsRunning Then
                    Assert.True(live.StnStatus.IsOnLine AndAlso live.StnStatus.IsEnabled AndAlso live.StnStatus.ReaderIsOnLine)
                    Exit Do
                End If
                Assert.True(Date.Now < until, "the status did not reach the station manager")
                Threading.Thread.Sleep(500)
            Loop
        Finally
            ui.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub CalvenexTagObservationIsStored()
        ' The README's CALVENEX-96 tag in another form that the tag library reads; no warehouse.
        Dim obs As TagObservation = Observation("3109:2801b30a527105189e3c44d2")
        obs.RsnCode = "D"c
        obs.RunNumber = "R0012345"
        Assert.Equal(ErrorCode.Success, Station().LogTagObservation(obs).ErrCode)
        Dim row = Db.Sql("SELECT * FROM TagObservations WHERE RunNumber = 'R0012345'").Single()
        Assert.Equal({"3109-2801B30A527105189E3C44D2", "L7", "2", "3", "3", "D", "RFIDP1L1", "", "2015-03-01 10:30"},
                     {"TagData", "StationName", "ReaderId", "Antenna", "ObsType", "RsnCode", "Warehouse", "UserId", "RecordTime"}.Select(
                     Function(c) If(TypeOf row(c) Is Date, CDate(row(c)).ToString("yyyy-MM-dd HH:mm"), row(c).ToString())))
    End Sub

    <Fact>
    Public Sub RunVerificationIsStored()
        Assert.Equal(ErrorCode.Success, Station().SendRunVerification(New RunVerification("P1", "R0054321", #3/1/2015 11:00:00 AM#, 10, 9, 1, 42)).ErrCode)
        Dim row = Db.Sql("SELECT * FROM RunVerifications WHERE RunNumber = 'R0054321'").Single()
        Assert.Equal(New Object() {"P1", #3/1/2015 11:00:00 AM#, 10, 9, 1, 42},
                     {row("Warehouse"), row("Created"), row("RunQty"), row("NumberGood"), row("NumberBad"), row("CreateUser")})
    End Sub

    <Fact>
    Public Sub UnregisteredCallerGetsStationNotRegistered()
        Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.9' WHERE IPAddress = '127.0.0.1'")
        Try
            For Each r As CoreMessage In {Station().StationLogOn(), Station().StationLogOff(), Station().LogTagObservation(Observation("3109-2801B30A527105189E3C44D2"))}
                Assert.Equal(ErrorCode.StationNotRegistered, r.ErrCode)
                Assert.Equal("Station 127.0.0.1 is not registered with CabineTRACK.", r.ErrMsg)
            Next
            Assert.Empty(Db.Sql("SELECT * FROM TagObservations WHERE StationName IS NULL OR StationName = 'sent name'"))
        Finally
            Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.1' WHERE IPAddress = '127.0.0.9'")
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseDownGivesTheDatabaseErrorAndTheServiceKeepsRunning()
        Db.StopStandIn()
        Try
            ' A pooled connection to the stopped server fails at its query (InvalidSqlOperation); a
            ' new one fails to open (WebServiceError, after SqlClient's connect timeout).
            Dim codes As New List(Of ErrorCode)
            Do Until codes.Contains(ErrorCode.WebServiceError) OrElse codes.Count = 5
                codes.Add(Station().LogTagObservation(Observation("3109-2801B30A527105189E3C44D2")).ErrCode)
            Loop
            Assert.All(codes, Sub(c) Assert.Contains(c, {ErrorCode.InvalidSqlOperation, ErrorCode.WebServiceError}))
            Assert.Equal(ErrorCode.WebServiceError, Station().StationLogOn().ErrCode)
            Assert.Contains("Database connection failure", ServiceTests.EventLogText(Db.Folder))
        Finally
            Db.StartStandIn()
        End Try
        ' SqlClient opens no connection for some seconds after one failed to open; then calls succeed.
        Dim until As Date = Date.Now.AddSeconds(60)
        Do Until Station().StationLogOn().ErrCode = ErrorCode.Success
            Assert.True(Date.Now < until, "calls did not succeed again")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

End Class
