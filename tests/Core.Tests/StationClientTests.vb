Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' The station fixture's stand-in and Core, with the host tables of PRITAVIK_DB holding two runs and
''' one employee.
''' </summary>
Public Class StationClientFixture
    Inherits StationFixture

    Public ReadOnly Host As String

    Public Sub New()
        Host = New SqlConnectionStringBuilder(ConnectionString) With {.InitialCatalog = "PRITAVIK_DB"}.ToString()
        Try
            ' The Core's data snapshot replaces RFIDP1L1 once at its start (with the source's rows that
            ' SnapshotTests seeds, if it ran before): the rows go in after that pass, in place of its rows.
            ServiceTests.Poll(Function() ServiceTests.EventLogText(Folder), Function(t) t.Contains("Next copy host table time"), "no snapshot pass logged")
            Using conn As New SqlConnection(Host), cmd As New SqlCommand("DELETE FROM RFIDP1L1;" &
                "INSERT INTO RFIDP1L1 (R1WH, R1RN11, R1MR11, R1BTPN, R1QTY, R1PNWD, R1PNLN, R1XRN) VALUES ('P1', '00012345', '00012300', 'X0123456789012', 4, 23.5, 30, '00098765');" &
                "INSERT INTO RFIDP1L1 (R1WH, R1RN11, R1MR11, R1BTPN, R1QTY, R1PNWD, R1PNLN, R1XRN) VALUES ('P1', '00012346', '00012300', 'X012345679', 2, 15.75, 6.5, '00098766');" &
                "INSERT INTO RFIDP4L01 ([R4EMP#], R4NAME, R4STS, R4SHFT) VALUES (42, 'Pat Example', 'A', '1');", conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        Catch
            Dispose()
            Throw
        End Try
    End Sub
End Class

''' <summary>
''' 006's station client as a station program joins it: a CoreClientControl on the endpoint
''' CoreClientEndpoint of this project's App.config, started, sending to the fixture's Core; its
''' record lookups on the host tables and their local cache.
''' </summary>
Public Class StationClientTests
    Implements IClassFixture(Of StationClientFixture)

    Private ReadOnly Db As StationClientFixture

    Public Sub New(fixture As StationClientFixture)
        Db = fixture
    End Sub

    ''' <summary>A started client; Connected follows its ConnectionStatusChanged.</summary>
    Private Class Station
        Implements IDisposable
        Public ReadOnly Client As New CoreClientControl("CoreClientEndpoint")
        Public Connected As Boolean

        Public Sub New()
            AddHandler Client.ConnectionStatusChanged, Sub(sender, c) Connected = c
            Client.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.ShutdownWithWait(30000)
        End Sub
    End Class

    Private Shared Function Observation(runNumber As String) As TagObservation
        Return New TagObservation(Date.Now, "3109-2801B30A527105189E3C44D2", "Station", 1, 2, TagObservation.ObservationType.Visibility) With {.RunNumber = runNumber, .RsnCode = "D"c}
    End Function

    Private Function Sent(runNumber As String) As Boolean
        Return Db.Sql($"SELECT * FROM TagObservations WHERE RunNumber = '{runNumber}'").Count = 1 AndAlso
               Db.Sql($"SELECT * FROM RunVerifications WHERE RunNumber = '{runNumber}'").Count = 1
    End Function

    <Fact>
    Public Sub SendsStatusObservationAndRunVerification()
        Using s As New Station()
            ServiceTests.Poll(Function() s.Connected, Function(done) done, "not connected", 30)
            s.Client.SetStationStatus(True, True, False)
            Assert.True(s.Client.LogTagObservation(Observation("C1")))
            Assert.True(s.Client.LogRunVerification(New RunVerification("P1", "C1", Date.Now, 3, 2, 1, 42)))
            ServiceTests.Poll(Function() Sent("C1"), Function(done) done, "not at the Core", 20)
            Assert.Equal("D", Db.Sql("SELECT RsnCode FROM TagObservations WHERE RunNumber = 'C1'").Single()("RsnCode").ToString())
            Dim ui As CoreUIClient = CoreUIFixture.Client()
            Try
                Dim status = ui.GetAllStations().Single(Function(i) i.StnMaster.IPAddress = "127.0.0.1").StnStatus
                Assert.True(status.IsEnabled AndAlso status.IsRunning AndAlso Not status.ReaderIsOnLine)
                Assert.True(status.UpTime > TimeSpan.Zero)
            Finally
                ui.Abort()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StoresWhileTheCoreIsAwayAndForwardsWhenItIsBack()
        Using s As New Station()
            ServiceTests.Poll(Function() s.Connected, Function(done) done, "not connected", 30)
            ServiceTests.StopService(Db.Service)
            Try
                s.Client.LogTagObservation(Observation("A1"))
                s.Client.LogRunVerification(New RunVerification("P1", "A1", Date.Now, 3, 2, 1, 42))
                ServiceTests.Poll(Function() s.Client.TagObservationCount >= 1 AndAlso s.Client.RunVerifyObservationCount >= 1, Function(done) done, "not stored", 20)
                Assert.False(s.Connected)
            Finally
                Db.Service = ServiceTests.StartService(Db.Folder)
            End Try
            ServiceTests.Poll(Function() Sent("A1"), Function(done) done, "not forwarded", 60)
            ServiceTests.Poll(Function() s.Client.TagObservationCount = 0 AndAlso s.Client.RunVerifyObservationCount = 0, Function(done) done, "the stores are not empty", 10)
            Assert.True(s.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLogOnBacksOffAndStores()
        Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.9' WHERE IPAddress = '127.0.0.1'")
        Try
            Using s As New Station()
                ServiceTests.Poll(Function() s.Client.LastErrorCode = ErrorCode.StationNotRegistered, Function(done) done, "no refused log-on", 30)
                s.Client.LogTagObservation(Observation("N1"))
                ServiceTests.Poll(Function() s.Client.TagObservationCount >= 1, Function(done) done, "not stored", 10)
                Assert.False(s.Connected)
                Assert.Empty(Db.Sql("SELECT * FROM TagObservations WHERE RunNumber = 'N1'"))
                ' The next log-on waits the back-off for a refused station (a minute).
                Assert.Equal(60000, GetType(CoreClientControl).GetField("mMaxWaitAfterConnectionError", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s.Client))
            End Using
        Finally
            Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.1' WHERE IPAddress = '127.0.0.9'")
        End Try
    End Sub

    ''' <summary>
    ''' A client made without a host database is given one by Restart; its six lookups answer from the
    ''' host, and once CopyHostTableBulk has filled the local cache, from the cache while the host
    ''' database can't be reached.
    ''' </summary>
    <Fact>
    Public Sub RestartGivesTheLookupsFromTheHostAndTheCache()
        Dim client As New CoreClientControl("CoreClientEndpoint")
        client.Restart("CoreClientEndpoint", Db.Host)
        Assert.Equal({True, True, True, True, True, True}, Lookups(client, True))
        Dim cache As String = Path.Combine(CoreClientControl.GetCommonAppDataPath(), "PRITAVIK_Comm")
        Assert.True(New CWSRFIDRecordLookup(Db.Host, cache, Nothing).CopyHostTableBulk())
        client.Restart("CoreClientEndpoint", New SqlConnectionStringBuilder(Db.Host) With {.DataSource = "127.0.0.1,1"}.ToString())
        Assert.Equal({True, True, True, True, True, True}, Lookups(client, False))
        ' A database without the host tables gives a copy that failed.
        Assert.False(New CWSRFIDRecordLookup(Db.ConnectionString, cache, Nothing).CopyHostTableBulk())
    End Sub

    ''' <summary>Each lookup's result, checking the record it gives and where it came from.</summary>
    Private Shared Function Lookups(client As CoreClientControl, fromHost As Boolean) As Boolean()
        Dim r As CWSRFIDRecord = Nothing, items As List(Of CWSRFIDRecord) = Nothing, user As PRITAVIKUser = Nothing
        Dim host As Boolean, time As Date
        Dim found As New List(Of Boolean)
        ' Run numbers match as text or as numbers (12345 is 00012345); the item number is 14 characters.
        found.Add(client.LookupRFIDRecord("12345", r, host, time) AndAlso r.ItemNumber = "X0123456789012" AndAlso host = fromHost)
        found.Add(client.LookupMultiRFIDRecord("000123", items, host, time) AndAlso items.Count = 2 AndAlso host = fromHost)
        found.Add(client.LookupRFIDRecordByMasterRunNumber("12300", r, host, time) AndAlso r.MasterRunNumber = "00012300" AndAlso host = fromHost)
        found.Add(client.LookupCWSRFIDRecordByManufacturingNumber("X0123456789012", r, host, time) AndAlso r.RunNumber = "00012345" AndAlso host = fromHost)
        found.Add(client.LookupCWSRFIDRecordByXRefNumber("98766", r, host, time) AndAlso r.RunNumber = "00012346" AndAlso r.PanelWidth = 15.75 AndAlso host = fromHost)
        found.Add(client.LookupUser("42", user, host, time) AndAlso user.EmployeeName = "Pat Example" AndAlso host = fromHost)
        Return found.ToArray()
    End Function

End Class
