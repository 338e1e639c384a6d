Imports System.Collections.Concurrent
Imports System.IO
Imports System.ServiceModel
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' The station fixture's stand-in and Core, and a CoreUIClientControl connected to the Core as the
''' admin UI connects (endpoint CoreUIClientEndpoint in this project's App.config); the callbacks and
''' connection changes it reports are queued for the tests.
''' </summary>
Public Class CoreUIFixture
    Inherits StationFixture
    Implements IDisposable

    Public ReadOnly Control As New CoreUIClientControl("CoreUIClientEndpoint")
    Public ReadOnly Connected As New BlockingCollection(Of Boolean)
    Public ReadOnly StationEvents As New BlockingCollection(Of Tuple(Of StationEventType, StationInfo))
    Public ReadOnly States As New BlockingCollection(Of ServiceStatus)

    Public Sub New()
        AddHandler CoreUICallbackHandler.StationEvent, Sub(t, i) StationEvents.Add(Tuple.Create(t, i))
        AddHandler CoreUICallbackHandler.ServiceStateStateChanged, Sub(s) States.Add(s)
        AddHandler Control.ConnectionStatusChanged, Sub(sender, c) Connected.Add(c)
        Control.Start()
        WaitFor(Connected, Function(c) c, 30)
    End Sub

    ''' <summary>Takes items until one matches; fails after the given seconds.</summary>
    Public Shared Function WaitFor(Of T)(q As BlockingCollection(Of T), match As Func(Of T, Boolean), seconds As Integer) As T
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Dim item As T
        Do
            Assert.True(q.TryTake(item, CInt(Math.Max(0, (until - Date.Now).TotalMilliseconds))), "nothing matching came within " & seconds & " s")
        Loop Until match(item)
        Return item
    End Function

    Public Function NextStationEvent(type As StationEventType, ip As String) As StationInfo
        Return WaitFor(StationEvents, Function(e) e.Item1 = type AndAlso e.Item2.IPAddress = ip, 20).Item2
    End Function

    ''' <summary>
    ''' A client made per call, as the admin UI's DBManager makes it (default timeouts), and opened. Mono's NetTcpBinding
    ''' opens the channel factory in a transaction scope it never ends: the opening thread (the tests')
    ''' would keep that ambient transaction, and later connections on it enlist and lock their database.
    ''' Mono's net.tcp listener can drop, unanswered, a connection that comes while it ends another
    ''' session, and that open waits for ever: one not done in 10 s is aborted and made again.
    ''' </summary>
    Public Shared Function Client(Optional callback As Object = Nothing) As CoreUIClient
        Do
            Dim c As New CoreUIClient(New InstanceContext(If(callback, New CoreUICallbackHandler())), New NetTcpBinding(SecurityMode.None), New EndpointAddress(ServiceTests.Address("ICoreUIService")))
            c.ChannelFactory.Open()
            Transactions.Transaction.Current = Nothing
            If Task.Run(Sub() c.Open()).Wait(10000) Then Return c
            c.Abort()
        Loop
    End Function

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        Control.Shutdown()
        MyBase.Dispose()
    End Sub
End Class

''' <summary>The UI contract's jobs through 001's client against the Core and the stand-in.</summary>
Public Class UIContractTests
    Implements IClassFixture(Of CoreUIFixture)

    Private ReadOnly fx As CoreUIFixture
    Private Shared Enabled As Boolean

    Public Sub New(fixture As CoreUIFixture)
        fx = fixture
        For Each q In {fx.StationEvents, fx.States}
            While q.TryTake(Nothing) : End While
        Next
    End Sub

    ''' <summary>Station 127.0.0.1 reports its status over the station contract, enabled or not by turns.</summary>
    Private Shared Function SendStatus() As StationStatus
        Enabled = Not Enabled
        Dim s As New StationStatus(TimeSpan.FromMinutes(1), Enabled, True, True)
        Dim station = New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
        Assert.Equal(ErrorCode.Success, station.SetStationStatus(s).ErrCode)
        Return s
    End Function

    ''' <summary>Records the callbacks of one client.</summary>
    <CallbackBehavior(UseSynchronizationContext:=False)>
    Private Class Recorder
        Implements ICoreUIServiceEvents
        Public ReadOnly Got As New BlockingCollection(Of StationEventType)
        Public Sub ServiceStateChanged(s As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        End Sub
        Public Sub StationChanged(t As StationEventType, i As StationInfo) Implements ICoreUIServiceEvents.StationChanged
            Got.Add(t)
        End Sub
    End Class

    <Fact>
    Public Sub SubscribersGetCallbacksUntilTheyUnsubscribeAndAFailedOneIsDropped()
        Dim rec As New Recorder
        Dim c As CoreUIClient = CoreUIFixture.Client(rec), dead As CoreUIClient = CoreUIFixture.Client()
        Try
            c.Subscribe()
            dead.Subscribe()
            dead.Abort()
            Dim failures = Function() Directory.GetFiles(Path.Combine(fx.Folder, "eventlog"), "*", SearchOption.AllDirectories).Count(Function(f) File.ReadAllText(f).Contains("Exception"))
            Dim before As Integer = failures()
            SendStatus()
            Assert.True(rec.Got.TryTake(Nothing, 20000))
            c.Unsubscribe()
            While rec.Got.TryTake(Nothing, 500) : End While
            SendStatus()
            fx.NextStationEvent(StationEventType.UPDATE_STATION_STATUS, "127.0.0.1")
            Assert.False(rec.Got.TryTake(Nothing, 1000))
            ' The aborted client failed on the first callback only: it was dropped.
            Assert.Equal(before + 1, failures())
        Finally
            c.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub StationStatusAndOnLineArriveAsStationChanged()
        Dim station = New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
        Assert.Equal(ErrorCode.Success, station.StationLogOn().ErrCode)
        Assert.True(fx.NextStationEvent(StationEventType.UPDATE_CONNECTION_STATUS, "127.0.0.1").IsOnLine)
        Dim sent As StationStatus = SendStatus()
        Assert.Equal(sent.IsEnabled, fx.NextStationEvent(StationEventType.UPDATE_STATION_STATUS, "127.0.0.1").StnStatus.IsEnabled)
        Assert.Equal(ErrorCode.Success, station.StationLogOff().ErrCode)
        Assert.False(fx.NextStationEvent(StationEventType.UPDATE_CONNECTION_STATUS, "127.0.0.1").IsOnLine)
    End Sub

    <Fact>
    Public Sub GetAllStationsListsTheLiveStationsWithTheirStatus()
        Dim sent As StationStatus = SendStatus()
        Dim live As StationInfo = fx.Control.GetAllStations().Single(Function(i) i.IPAddress = "127.0.0.1")
        Assert.Equal("Line_7", live.Name)
        Assert.Equal({True, sent.IsEnabled}, {live.StnStatus.IsRunning, live.StnStatus.IsEnabled})
    End Sub

    <Fact>
    Public Sub UpdateStationListPushesWhatChanged()
        fx.Sql("INSERT INTO Stations (IPAddress, StationId, Name) VALUES ('127.0.0.5', 5, 'Line 5')")
        fx.Control.UpdateStationList()
        Assert.Equal("Line 5", fx.NextStationEvent(StationEventType.ADD_STATION, "127.0.0.5").Name)
        fx.Sql("UPDATE Stations SET Name = 'Line 5b' WHERE IPAddress = '127.0.0.5'")
        fx.Control.UpdateStationList()
        Assert.Equal("Line 5b", fx.NextStationEvent(StationEventType.UPDATE_STATION, "127.0.0.5").Name)
        Assert.Contains(fx.Control.GetAllStations(), Function(i) i.Name = "Line 5b")
        fx.Sql("DELETE FROM Stations WHERE IPAddress = '127.0.0.5'")
        fx.Control.UpdateStationList()
        fx.NextStationEvent(StationEventType.REMOVE_STATION, "127.0.0.5")
        Assert.DoesNotContain(fx.Control.GetAllStations(), Function(i) i.IPAddress = "127.0.0.5")
    End Sub

    <Fact>
    Public Sub StationTableInsertUpdateListDelete()
        Dim c As CoreUIClient = CoreUIFixture.Client()
        Try
            Dim m As New StationMaster("Line 8", "Packing", "127.0.0.8") With {.StationId = 8, .StationAlias = "L8"}
            Assert.True(c.InsertStation(m))
            Assert.False(c.InsertStation(New StationMaster("Line 8", "Same name", "127.0.0.18")))
            Assert.False(c.InsertStation(New StationMaster("Line 9", "No address", "no address")))
            m.Description = "Packing 2"
            Assert.True(c.UpdateStation(m))
            Assert.Equal("127.0.0.8 Packing 2 L8 8", c.GetStationList().Where(Function(s) s.Name = "Line 8").Select(Function(s) $"{s.IPAddress} {s.Description} {s.StationAlias} {s.StationId}").Single())
            Assert.Equal("Packing 2", fx.Sql("SELECT Description FROM Stations WHERE IPAddress = '127.0.0.8'").Single()("Description"))
            Assert.True(c.DeleteStation("Line 8"))
            Assert.Equal({"127.0.0.1"}, fx.Sql("SELECT IPAddress FROM Stations").Select(Function(r) r("IPAddress")))
            Assert.False(c.DeleteStation("Line 8"))
        Finally
            c.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub StatusesNameBothDatabasesAndTheDatabaseGoingDownIsPushed()
        Dim statuses As List(Of ServiceStatus) = fx.Control.GetServiceStatuses()
        Assert.Equal({CoreUICallbackHandler.SVC_CABINETRACK_DB, CoreUICallbackHandler.SVC_PRITAVIK_DB}, statuses.Select(Function(s) s.ServiceName))
        Assert.Equal({"Open", "Open"}, statuses.Select(Function(s) s.State.ToString()))
        Dim c As CoreUIClient = CoreUIFixture.Client()
        fx.StopStandIn()
        Try
            ' Each connection the Core's pool holds fails at its query; once none is left, the next
            ' fails to open, and that sets the status.
            ServiceTests.Poll(Function()
                                  Assert.Null(c.GetStationList())
                                  Return fx.States.ToArray()
                              End Function, Function(states) states.Any(Function(s) s.ServiceName = CoreUICallbackHandler.SVC_CABINETRACK_DB AndAlso s.State = ServiceStatus.ServiceState.Closed),
                              "the closed database was not pushed", 20)
        Finally
            fx.StartStandIn()
        End Try
        ' SqlClient opens no connection for some seconds after one failed to open.
        Dim until As Date = Date.Now.AddSeconds(60)
        Do While c.GetStationList() Is Nothing
            Assert.True(Date.Now < until, "the database did not come back")
            Threading.Thread.Sleep(1000)
        Loop
        CoreUIFixture.WaitFor(fx.States, Function(s) s.ServiceName = CoreUICallbackHandler.SVC_CABINETRACK_DB AndAlso s.State = ServiceStatus.ServiceState.Open, 10)
        c.Abort()
    End Sub

    <Fact>
    Public Sub AReloadWithTheDatabaseDownKeepsTheLiveStations()
        Dim until As Date = Date.Now.AddSeconds(60)
        fx.StopStandIn()
        Try
            ' A reload on a pooled connection fails at its query; one that fails to open pushes Closed.
            Dim s As ServiceStatus = Nothing
            Do
                Assert.True(Date.Now < until, "no reload found the database closed")
                fx.Control.UpdateStationList()
            Loop Until fx.States.TryTake(s, 5000) AndAlso s.ServiceName = CoreUICallbackHandler.SVC_CABINETRACK_DB AndAlso s.State = ServiceStatus.ServiceState.Closed
            Dim e As Tuple(Of StationEventType, StationInfo) = Nothing
            While fx.StationEvents.TryTake(e, 1000)
                Assert.NotEqual(StationEventType.REMOVE_STATION, e.Item1)
            End While
            Assert.Contains(fx.Control.GetAllStations(), Function(i) i.IPAddress = "127.0.0.1")
        Finally
            fx.StartStandIn()
        End Try
        Enabled = Not Enabled
        Dim station = New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
        until = Date.Now.AddSeconds(60)
        Do Until station.SetStationStatus(New StationStatus(TimeSpan.FromMinutes(1), Enabled, True, True)).ErrCode = ErrorCode.Success
            Assert.True(Date.Now < until, "the database did not come back")
            Threading.Thread.Sleep(1000)
        Loop
        Assert.Equal(Enabled, fx.NextStationEvent(StationEventType.UPDATE_STATION_STATUS, "127.0.0.1").StnStatus.IsEnabled)
    End Sub

    <Fact>
    Public Sub CoreDownAndBackReconnects()
        ServiceTests.StopService(fx.Service)
        ' Until its ping fails the control counts itself connected: a call that fails gives
        ' Nothing, not the empty list of a Core with no stations. The call can wait out its send
        ' timeout while the control reports the drop; those reports are left out of the tries.
        If fx.Control.IsConnected Then Assert.Null(fx.Control.GetAllStations())
        While fx.Connected.TryTake(Nothing) : End While
        CoreUIFixture.WaitFor(fx.Connected, Function(c) Not c, 60)
        ' Each failed try reports the connection down again: after a drop the tries are the retry
        ' interval (5 s) apart, not the 15 s wait between pings.
        Dim tries As New List(Of Date)
        Do While tries.Count < 3
            CoreUIFixture.WaitFor(fx.Connected, Function(c) Not c, 30)
            tries.Add(Date.Now)
        Loop
        Assert.InRange((tries(2) - tries(1)).TotalSeconds, 4, 10)
        fx.Service = ServiceTests.StartService(fx.Folder)
        CoreUIFixture.WaitFor(fx.Connected, Function(c) c, 60)
        Assert.NotNull(fx.Control.GetServiceStatuses())
    End Sub

End Class
