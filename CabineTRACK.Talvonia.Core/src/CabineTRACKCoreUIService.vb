' Serves UI clients over WCF duplex channels: each client registers its callback channel, and
' SystemManager's station and database-connection changes are pushed to every registered callback.
' The registration list is shared by all service instances and guarded by locking on the list
' itself. Each broadcast walks the list under the lock and collects the callbacks that throw, then
' removes them after the walk through the same Unsubscribe that clients use. Initialize must be
' called before events are expected, because calling it runs the shared constructor that attaches
' the handlers. Station queries and edits are passed straight to SystemManager or
' CabineTRACKCoreService.
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI

Namespace CabineTRACK.Talvonia.Core
Public Class CabineTRACKCoreUIService
    Implements ICoreUIService

    ''' <summary>
    ''' Every read or change of this list takes SyncLock on it, and a callback stays in it until it
    ''' unsubscribes or throws during a broadcast.
    ''' </summary>
    Shared _clients As New List(Of ICoreUIServiceEvents)
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        Subscribe(OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents))
    End Sub
    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        Unsubscribe(OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents))
    End Sub
    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Calling it runs the shared constructor below, so the events are hooked before any call.
    ''' </summary>
    Public Shared Sub Initialize()
    End Sub

    ''' <summary>
    ''' Runs once per AppDomain, so each handler is attached once however many service instances WCF
    ''' creates.
    ''' </summary>
    Shared Sub New()
        AddHandler SystemManager.StationChanged, AddressOf OnStationChanged
        AddHandler SystemManager.DatabaseConnectionStateChanged, AddressOf OnServiceStateChanged
    End Sub

    ''' <summary>
    ''' Failing callbacks are logged, communication errors as Error and others as Warn, and only
    ''' collected here, because removing them would change the list while For Each is enumerating it
    ''' and throw.
    ''' </summary>
    Private Shared Sub OnStationChanged(StationEvent As StationEventType, Station As StationInfo)
        Dim FaultedClients As New List(Of ICoreUIServiceEvents)
        SyncLock _clients
            For Each client In _clients
                Try
                    client.StationChanged(StationEvent, Station)
                Catch ce As CommunicationException
                    FaultedClients.Add(client)
                    Logger.Log(ce, LogLevel.Error)
                Catch ex As Exception
                    FaultedClients.Add(client)
                    Logger.Log(ex, LogLevel.Warn)
                End Try
            Next
        End SyncLock
        ' Runs after the lock is released, and Unsubscribe takes the lock again for each faulted
        ' client.
        RejectInvalidClients(FaultedClients)
    End Sub
    Private Shared Sub OnServiceStateChanged(ServiceStatus As ServiceStatus)
        Dim FaultedClients As New List(Of ICoreUIServiceEvents)
        SyncLock _clients
            For Each client In _clients
                Try
                    client.ServiceStateChanged(ServiceStatus)
                Catch ce As CommunicationException
                    FaultedClients.Add(client)
                    Logger.Log(ce, LogLevel.Error)
                Catch ex As Exception
                    FaultedClients.Add(client)
                    Logger.Log(ex, LogLevel.Warn)
                End Try
            Next
        End SyncLock
        RejectInvalidClients(FaultedClients)
    End Sub
    ''' <summary>
    ''' Unsubscribe errors are swallowed so that one bad entry does not stop the removal of the
    ''' rest.
    ''' </summary>
    Private Shared Sub RejectInvalidClients(FaultedClients As List(Of ICoreUIServiceEvents))
        If FaultedClients.Count > 0 Then
            For Each client In FaultedClients
                Try
                    Unsubscribe(client)
                Catch ex As Exception
                End Try
            Next
            FaultedClients.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Duplicates are not checked, so a client that subscribes twice is added twice and gets each
    ''' event twice until both entries are removed.
    ''' </summary>
    Private Sub Subscribe(callback As ICoreUIServiceEvents)
        SyncLock _clients
            If callback IsNot Nothing Then
                _clients.Add(callback)
            End If
        End SyncLock
    End Sub
    Private Shared Sub Unsubscribe(callback As ICoreUIServiceEvents)
        SyncLock _clients
            Try
                ' Under Mono each GetCallbackChannel call gives a new proxy for the same session, so
                ' the entry is found by its session.
                Dim i As Integer = _clients.FindIndex(Function(c) c Is callback OrElse CType(c, IContextChannel).SessionId = CType(callback, IContextChannel).SessionId)
                ' FindIndex gives only the first match, so one call removes one entry; if a cast
                ' to IContextChannel fails before a match is found, the exception is logged as
                ' Warn and nothing is removed.
                If i >= 0 Then _clients.RemoveAt(i)
            Catch ex As Exception
                Logger.Log(ex, LogLevel.Warn)
            End Try
        End SyncLock
    End Sub


    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return SystemManager.GetAllStations()
    End Function


    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return SystemManager.UpdateStationList()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return SystemManager.GetDatabaseStatus()
    End Function

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        ' When LoadStationMasters returns False the result is Nothing, so callers never get a
        ' partly filled list.
        Dim l As List(Of StationMaster) = Nothing
        If CabineTRACKCoreService.LoadStationMasters(l) = False Then
            l = Nothing
        End If
        Return l
    End Function

    Public Function UpdateStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return CabineTRACKCoreService.UpdateStationMaster(StnMaster)
    End Function

    Public Function InsertStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return CabineTRACKCoreService.SaveStationMaster(StnMaster)
    End Function

    Public Function DeleteStation(LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Return CabineTRACKCoreService.DeleteStation(LineNumber)
    End Function


End Class
End Namespace
