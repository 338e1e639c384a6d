Imports System.Collections.Concurrent
Imports System.IO
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' One Core for the UI contract's tests, and one CoreUIClientControl connected to it as the admin UI
''' connects (endpoint CoreUIClientEndpoint in this project's App.config); the callbacks and the
''' connection changes it reports are queued for the tests.
''' </summary>
Public Class CoreUIFixture
    Implements IDisposable

    Public ReadOnly Folder As String = ServiceTests.NewFolder()
    Public Svc As Process
    Public ReadOnly Control As New CoreUIClientControl("CoreUIClientEndpoint")
    Public ReadOnly Connected As New BlockingCollection(Of Boolean)
    Public ReadOnly StationEvents As New BlockingCollection(Of Tuple(Of StationEventType, StationInfo))
    Public ReadOnly States As New BlockingCollection(Of ServiceStatus)

    Public Sub New()
        Svc = ServiceTests.StartService(Folder)
        ServiceTests.WaitForStationVersion()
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
            Dim left As Integer = CInt(Math.Max(0, (until - Date.Now).TotalMilliseconds))
            Assert.True(q.TryTake(item, left), "nothing matching came within " & seconds & " s")
        Loop Until match(item)
        Return item
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Control.Shutdown()
        ServiceTests.StopService(Svc)
        Directory.Delete(Folder, True)
    End Sub
End Class

<CollectionDefinition("Core")>
Public Class CoreCollection
    Implements ICollectionFixture(Of CoreUIFixture)
End Class

<Collection("Core")>
Public Class UIContractTests
    Private ReadOnly fx As CoreUIFixture

    Public Sub New(fx As CoreUIFixture)
        Me.fx = fx
    End Sub

    <Fact>
    Public Sub ServiceStatusesNameBothDatabases()
        Dim statuses As List(Of ServiceStatus) = fx.Control.GetServiceStatuses()
        Assert.Equal({CoreUICallbackHandler.SVC_CABINETRACK_DB, CoreUICallbackHandler.SVC_PRITAVIK_DB}, statuses.Select(Function(s) s.ServiceName))
    End Sub

    <Fact>
    Public Sub CoreDownAndBackReconnects()
        ServiceTests.StopService(fx.Svc)
        CoreUIFixture.WaitFor(fx.Connected, Function(c) Not c, 90)
        fx.Svc = ServiceTests.StartService(fx.Folder)
        CoreUIFixture.WaitFor(fx.Connected, Function(c) c, 60)
        Assert.NotNull(fx.Control.GetServiceStatuses())
    End Sub

End Class
