' This code gives a UI process a duplex WCF link to the Core service. It holds the contract and
' its callback interface, a thin proxy that forwards each operation to the channel, a callback
' handler that re-raises notifications as shared events, and a control thread that subscribes,
' pings and reconnects. CoreUIClientControl owns the proxy and one InstanceContext wrapping one
' CoreUICallbackHandler, and every rebuilt proxy reuses that context. The thread loop and
' CloseConnection coordinate through m_DisconnectedEvent: closing sets it, and the next pass
' resets it and builds a fresh proxy. ServiceStatus and StationComm are data and base types shared
' with other parts of the program.
Imports System.Threading
Imports System.Runtime.Serialization
Imports System.ServiceModel

Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.Logger
Imports RenleTro.Threading

''' <summary>
''' The UI contract of the Core service. It is duplex: the service calls back through
''' ICoreUIServiceEvents, so its endpoints need a session-capable binding (netTcp).
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents))>
Public Interface ICoreUIService
    ''' <summary>
    ''' ConnectClient calls this, and only its success counts as being connected.
    ''' </summary>
    <OperationContract()>
    Sub Subscribe()
    <OperationContract()>
    Sub Unsubscribe()
    <OperationContract()>
    Function GetVersion() As String
    <OperationContract()>
    Function GetAllStations() As List(Of StationInfo)
    <OperationContract()>
    Function InsertStation(ByVal StnMaster As StationMaster) As Boolean
    <OperationContract()>
    Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean
    <OperationContract()>
    Function DeleteStation(ByVal LineNumber As String) As Boolean
    <OperationContract()>
    Function UpdateStationList() As Boolean
    <OperationContract()>
    Function GetServiceStatuses() As List(Of ServiceStatus)
    <OperationContract()>
    Function GetStationList() As List(Of StationMaster)
End Interface

''' <summary>
''' The callbacks the Core sends to every subscribed UI. One-way, so the service does not wait on
''' a UI while it notifies the others.
''' </summary>
Public Interface ICoreUIServiceEvents
    <OperationContract(IsOneWay:=True)>
    Sub ServiceStateChanged(ByVal DBStatus As ServiceStatus)
    <OperationContract(IsOneWay:=True)>
    Sub StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
End Interface

''' <summary>
''' Signatures of CoreUICallbackHandler's shared events, matching the two callback operations.
''' </summary>
Public Delegate Sub ServiceStateChangedDelegate(ByVal sst As ServiceStatus)
Public Delegate Sub StationChangedDelegate(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)

''' <summary>
''' What changed about a station. Enum members cross WCF by name, so the Core and the UI share
''' this one set.
''' </summary>
Public Enum StationEventType
    ADD_STATION
    UPDATE_STATION
    REMOVE_STATION
    UPDATE_STATION_STATUS
    UPDATE_CONNECTION_STATUS
    UPDATE_TAG_OBSERVATION
End Enum

''' <summary>
''' Each member passes straight to Channel, so transport and service faults surface as exceptions to
''' the caller; CoreUIClientControl catches them.
''' </summary>
Public Class CoreUIClient
    Inherits DuplexClientBase(Of ICoreUIService)
    Implements ICoreUIService

    Public Sub New(ByVal callbackInstance As InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    ''' <summary>
    ''' CoreUIClientControl uses this overload, so the binding and address come from the named
    ''' endpoint in configuration.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        Channel.Unsubscribe()
    End Sub

    Public Overloads Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return Channel.GetVersion()
    End Function

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return Channel.GetAllStations()
    End Function

    Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return Channel.InsertStation(StnMaster)
    End Function

    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return Channel.UpdateStation(StnMaster)
    End Function

    Public Function DeleteStation(ByVal LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Return Channel.DeleteStation(LineNumber)
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return Channel.UpdateStationList()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return Channel.GetServiceStatuses()
    End Function

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return Channel.GetStationList()
    End Function

End Class

''' <summary>
''' The events are Shared, so listeners attach to the class rather than to the instance WCF calls,
''' and every instance raises the same events.
''' </summary>
Public Class CoreUICallbackHandler
    Implements ICoreUIServiceEvents

    Public Shared Event ServiceStateStateChanged As ServiceStateChangedDelegate
    Public Shared Event StationEvent As StationChangedDelegate

    ''' <summary>The ServiceName of the Core's CabineTRACK database status and of the RFID export's ODBC database status.</summary>
    Public Const SVC_CABINETRACK_DB As String = "CabineTRACK DB"
    Public Const SVC_PRITAVIK_DB As String = "PRITAVIK ODBC"

    Public Sub ServiceStateChanged(ByVal DBStatus As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        RaiseEvent ServiceStateStateChanged(DBStatus)
    End Sub

    Public Sub StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        RaiseEvent StationEvent(EventType, StnInfo)
    End Sub

End Class

''' <summary>
''' ThreadManager runs ThreadMain on its own thread, and its ShutdownEvent is what ends the loop;
''' the query methods run on the caller's thread against the current m_Client.
''' </summary>
Public Class CoreUIClientControl
    Inherits ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' The constructor always replaces this default with its argument.
    ''' </summary>
    Private m_EndpointName As String = "CoreUIClientEndpoint"

    ''' <summary>
    ''' While connected the loop waits CONN_WAIT_TO between pings; while disconnected it waits
    ''' CONN_RETRY_MS between reconnect passes.
    ''' </summary>
    Private Const CONN_WAIT_TO As Integer = 15000
    Private Const CONN_RETRY_MS = 5000
    Private Const HOUR_MS As Integer = 3600 * 1000
    Private Const DAY_MS As Integer = 3600 * 1000 * 24

    ''' <summary>
    ''' ThreadMain sets this to 1, so the timer check passes once just over a millisecond has
    ''' elapsed. The spacing of attempts therefore comes from the 100 ms shutdown wait and the
    ''' WaitAny timeout.
    ''' </summary>
    Private m_RetryWait As Integer = CONN_RETRY_MS
    ''' <summary>
    ''' Every CloseConnection sets this. ThreadMain both polls it and waits on it, and resets it
    ''' only after building a new client.
    ''' </summary>
    Private m_DisconnectedEvent As New ManualResetEvent(False)
    Private m_ConnectEvent As ManualResetEvent
    ''' <summary>
    ''' Being in WaitEvents, setting this ends a keep-alive wait early, and that pass sends no ping.
    ''' </summary>
    Private m_DisconnectEvent As ManualResetEvent

    Private m_InstanceContext As InstanceContext
    Private m_Endpoint As Uri

    Private m_Client As CoreUIClient

    Private m_LastError As String

    Private m_Station As StationMaster

    Private m_ErrCode As ErrorCode = ErrorCode.Success
    Private m_ErrMsg As String = ""

    Private m_LastAlive As DateTime
    Private m_LastPing As DateTime


    Public Sub New(ByVal EndPointName As String)
        MyBase.New()
        m_EndpointName = EndPointName

        m_ConnectEvent = New ManualResetEvent(False)
        m_DisconnectEvent = New ManualResetEvent(False)

        ' The client is created but not opened; ClientBase opens the channel on its first call, so
        ' IsConnected stays False until Subscribe succeeds.
        m_InstanceContext = New InstanceContext(New CoreUICallbackHandler)
        m_Client = New CoreUIClient(m_InstanceContext, m_EndpointName)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "TCPComm Client Control"
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' After CloseConnection m_Client is Nothing, and a Faulted or Closed client is not
            ' Opened, so either case reads as disconnected.
            Return ((Not (m_Client Is Nothing)) AndAlso (m_Client.State = ServiceModel.CommunicationState.Opened))
        End Get
    End Property

    Protected Sub Connect()

    End Sub

    Public Function GetAllStations() As List(Of StationInfo)
        Try
            If (IsConnected) Then
                Return m_Client.GetAllStations()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetAllStations: {0}", ex)
            ' A failed call (logged) gives Nothing, so callers can tell it from a Core with no
            ' stations; being disconnected gives an empty list.
            Return Nothing
        End Try
        Return New List(Of StationInfo)
    End Function

    ''' <summary>True when the Core took the request; False when not connected or the call failed (logged).</summary>
    Public Function UpdateStationList() As Boolean
        Try
            If (IsConnected) Then
                Return m_Client.UpdateStationList()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "UpdateStationList: {0}", ex)
        End Try
        Return False
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus)
        Try
            If (IsConnected) Then
                Return m_Client.GetServiceStatuses()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetServiceStatuses: {0}", ex)
        End Try
        ' This returns Nothing when not connected or when the call fails (GetAllStations only
        ' when the call fails), so callers must check for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each pass checks for shutdown for 100 ms, handles a close signal, reconnects if needed, then
    ''' waits. The loop ends only when ShutdownEvent fires, and the connection is then closed once
    ''' more.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        m_LastAlive = DateTime.Now
        m_LastPing = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))

        ' WaitAny returns as soon as any handle is set. ShutdownEvent is included so a 15 s wait
        ' does not delay shutdown.
        Dim WaitEvents() As WaitHandle = {m_DisconnectEvent, m_DisconnectedEvent, ShutdownEvent}
        Dim Disconnected As Boolean = False
        Dim WasConnected As Boolean = False
        Dim CurrentWaitTimeout As Integer = CONN_RETRY_MS
        Dim ConnectionWaitTimer As New System.Diagnostics.Stopwatch

        m_RetryWait = 1
        ConnectionWaitTimer.Start()

        Do

            Try
                ' Exit Try skips the rest of the pass. The loop condition then sees Disconnected
                ' and leaves.
                If (ShutdownEvent.WaitOne(100, False)) Then
                    Disconnected = True
                    Exit Try
                End If

                ' Check if the service receive thread has disconnected
                If (m_DisconnectedEvent.WaitOne(0, False)) Then

                    ' Here m_Client is usually already Nothing, so this call mostly sets the event
                    ' again. The Reset must come after it, or the event stays set and every
                    ' WaitAny returns at once.
                    CloseConnection()

                    m_DisconnectedEvent.Reset()

                    ' Notify Listeners
                    RaiseEvent ConnectionStatusChanged(Me, False)

                    ' A closed or aborted WCF client cannot be reopened, so a new one is built on
                    ' the same InstanceContext and callbacks keep reaching the same handler.
                    m_Client = New CoreUIClient(m_InstanceContext, m_EndpointName)
                    ConnectionWaitTimer = Stopwatch.StartNew
                End If

                ' Try and re-establish the connection if it has faulted
                If (Not IsConnected) Then

                    ' WasConnected is True only after a True notification, so this branch runs
                    ' once per lost connection and restores the 5000 ms wait used while
                    ' disconnected.
                    If (WasConnected) Then
                        ConnectionWaitTimer = Stopwatch.StartNew
                        CurrentWaitTimeout = CONN_RETRY_MS

                        ' Notify Listeners
                        RaiseEvent ConnectionStatusChanged(Me, False)

                        WasConnected = False
                    End If

                    If (ConnectionWaitTimer.ElapsedMilliseconds > m_RetryWait) Then

                        ConnectionWaitTimer.Reset()

                        ' On failure ConnectClient has already called CloseConnection, so
                        ' m_DisconnectedEvent is set. The next WaitAny returns at once, and the
                        ' following pass builds a new client.
                        If (ConnectClient()) Then
                            WasConnected = True

                            ' Notify Listeners
                            RaiseEvent ConnectionStatusChanged(Me, True)
                        Else
                            ConnectionWaitTimer = Stopwatch.StartNew
                        End If

                    End If
                Else
                    ' While connected, a quiet 15000 ms wait ends in one GetVersion call.
                    CurrentWaitTimeout = CONN_WAIT_TO
                End If

                ' The version call runs only when the whole wait ends with no event set, so it
                ' acts as the keep-alive; if it fails, the Catch below closes the client and a
                ' later pass reconnects.
                If (WaitHandle.WaitAny(WaitEvents, CurrentWaitTimeout, False) = WaitHandle.WaitTimeout) Then

                    If (IsConnected) Then
                        ' Send the PING
                        m_Client.GetVersion()
                    End If
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "{0}", ex)
                ' Under Mono a failed call leaves the channel Opened rather than Faulted, so the
                ' client is closed here, or IsConnected would stay True with the Core gone.
                CloseConnection()
            End Try

        Loop While Not Disconnected

        ' This unsubscribes first if the channel is still Opened, so the Core stops calling back
        ' before the thread exits.
        CloseConnection()

    End Sub

    ''' <summary>
    ''' Subscribe opens the channel and registers the callback in one call, so True means Opened and
    ''' subscribed. A failure closes or aborts the half-open client and sets m_DisconnectedEvent.
    ''' </summary>
    Private Function ConnectClient() As Boolean
        Try
            m_Client.Subscribe()
            Return True
        Catch ex As Exception
            CloseConnection()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Unsubscribe is tried only on an Opened client, and Close only when not Faulted, because
    ''' Close on a faulted channel throws; a Faulted client goes straight to Abort. The Finally
    ''' nulls m_Client on every path, so the client must be rebuilt before it is used again.
    ''' </summary>
    Private Sub CloseConnection()

        Try

            If (m_Client IsNot Nothing) Then

                If (m_Client.State <> CommunicationState.Faulted) Then

                    If (IsConnected) Then
                        m_Client.Unsubscribe()
                    End If

                    m_Client.Close()
                Else
                    m_Client.Abort()
                End If
            End If

        Catch ex As Exception
            ' Close can throw, for example on a timeout; Abort drops the channel without
            ' waiting. Under Mono Abort throws too when the Core is down; the event below must
            ' still be set, or no new client is ever built.
            Try
                m_Client.Abort()
            Catch
            End Try
        Finally
            m_Client = Nothing
        End Try

        m_DisconnectedEvent.Set()
    End Sub

End Class


''' <summary>
''' The three DataMembers cross WCF, and ServiceName carries values such as the handler's
''' SVC_CABINETRACK_DB.
''' </summary>
<Serializable()>
<DataContract()>
Public Class ServiceStatus

    <DataMember()>
    Public ServiceName As String
    <DataMember()>
    Public State As ServiceState
    <DataMember()>
    Public ErrMsg As String

    ''' <summary>
    ''' This leaves ServiceName and ErrMsg as Nothing and State at Unknown, the enum's zero value.
    ''' </summary>
    Public Sub New()


    End Sub

    Public Sub New(ByVal ServiceName As String, ByVal State As ServiceState, ByVal ErrMsg As String)
        Me.ServiceName = ServiceName
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' This keeps ServiceName, so one status object can be updated in place as the service opens or
    ''' closes.
    ''' </summary>
    Public Sub SetState(ByVal State As ServiceState, ByVal ErrMsg As String)
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub

    Public Enum ServiceState
        Unknown = 0
        Open = 1
        Closed = 2
    End Enum

End Class

''' <summary>
''' A subclass supplies connection state, the remote endpoint, Start and Shutdown. It reports
''' through OnConnectionClosed and OnDataReceived, because VB lets only the declaring class raise
''' these events.
''' </summary>
Public MustInherit Class StationComm
    Public MustOverride ReadOnly Property IsConnected() As Boolean
    Public MustOverride ReadOnly Property RemoteEndPoint() As Net.IPEndPoint
    Public MustOverride Sub Start()
    Public MustOverride Sub Shutdown()

    Public Delegate Sub ConnectionClosedDelegate(ByVal sender As StationComm)
    Public Delegate Sub DataReceivedDelegate(ByVal sender As StationComm, ByVal Data As String)

    Public Event ConnectionClosed As ConnectionClosedDelegate
    Public Event DataReceived As DataReceivedDelegate

    ''' <summary>
    ''' RemoteEndPoint is read once into a local, so the check and the use see the same object. With
    ''' no endpoint this returns IPAddress.None as text, 255.255.255.255.
    ''' </summary>
    ReadOnly Property RemoteIPAddress() As String
        Get
            Dim RemEndPoint As Net.IPEndPoint = RemoteEndPoint

            If (RemEndPoint IsNot Nothing) Then
                Return (RemEndPoint.Address).ToString
            End If

            Return (Net.IPAddress.None).ToString
        End Get
    End Property

    ''' <summary>
    ''' With no endpoint this gives port 0.
    ''' </summary>
    ReadOnly Property RemotePort() As Integer
        Get
            Dim RemEndPoint As Net.IPEndPoint = RemoteEndPoint

            If (RemEndPoint IsNot Nothing) Then
                Return RemEndPoint.Port
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The base reports healthy; subclasses override this to probe their link.
    ''' </summary>
    Public Overridable Function StatusPing() As Boolean
        Return True
    End Function

    Protected Overridable Sub OnConnectionClosed()
        RaiseEvent ConnectionClosed(Me)
    End Sub

    Protected Overridable Sub OnDataReceived(ByVal Data As String)
        RaiseEvent DataReceived(Me, Data)
    End Sub

End Class
