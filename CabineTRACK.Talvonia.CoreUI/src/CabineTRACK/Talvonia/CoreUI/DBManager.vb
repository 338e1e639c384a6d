Imports System.ServiceModel
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports RenleTro.Logger

Namespace CabineTRACK.Talvonia.CoreUI
Public Class DBManager

    ''' <summary>
    ''' All clients share this one InstanceContext, so duplex callbacks from the service reach the
    ''' same CoreUICallbackHandler instance.
    ''' </summary>
    Private Shared CallbackContext As InstanceContext = New InstanceContext(New CoreUICallbackHandler)
    Public Shared Function GetStationList() As List(Of StationMaster)
        Dim Stations As List(Of StationMaster) = New List(Of StationMaster)
        Dim _Client As CoreUIClient = Nothing
        Try
            ' A new client is opened per call and dropped once it returns.
            _Client = New CoreUIClient(CallbackContext, App.Configuration.GetEndpointName)
            Stations = _Client.GetStationList()
            AbortClient(_Client)
        Catch ex As Exception
            App.SmartLogLog(LogLevel.ERROR, Logging.LogHeaderFormat(), ex)
            AbortClient(_Client)
            ' On failure this returns Nothing rather than an empty list, so callers can tell a
            ' failed fetch from a list with no stations.
            Stations = Nothing
            AbortAndReinstantiate()
        End Try
        Return Stations
    End Function

    Public Shared Function UpdateStation(ByVal StnInfo As StationMaster) As Boolean
        Dim _client As CoreUIClient = Nothing
        ' Result stays False if the call throws, so False means either the service refused the
        ' update or the call failed.
        Dim Result As Boolean = False
        Try
            _client = New CoreUIClient(CallbackContext, App.Configuration.GetEndpointName)
            Result = _client.UpdateStation(StnInfo)
            AbortClient(_client)
        Catch ex As Exception
            AbortClient(_client)
            App.SmartLogLog(LogLevel.ERROR, Logging.LogHeaderFormat(), ex)
            AbortAndReinstantiate()
        End Try

        Return Result

    End Function
    ''' <summary>
    ''' Private; callers reach it through AddStation.
    ''' </summary>
    Private Shared Function InsertStation(ByVal StnInfo As StationMaster) As Boolean

        Dim _client As CoreUIClient = Nothing
        Dim Result As Boolean = False
        Try
            _client = New CoreUIClient(CallbackContext, App.Configuration.GetEndpointName)
            Result = _client.InsertStation(StnInfo)
            AbortClient(_client)
        Catch ex As Exception
            App.SmartLogLog(LogLevel.ERROR, Logging.LogHeaderFormat(), ex)
            AbortClient(_client)
            AbortAndReinstantiate()
        End Try

        Return Result

    End Function

    Public Shared Function DeleteStation(LineNumber As String) As Boolean
        Dim _client As CoreUIClient = Nothing
        Dim Result As Boolean = False
        Try
            _client = New CoreUIClient(CallbackContext, App.Configuration.GetEndpointName)
            Result = _client.DeleteStation(LineNumber)
            AbortClient(_client)
        Catch ex As Exception
            App.SmartLogLog(LogLevel.ERROR, Logging.LogHeaderFormat(), ex)
            AbortClient(_client)
            AbortAndReinstantiate()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' After a failed call the shared callback context is dropped and a new one made for the next
    ''' call.
    ''' </summary>
    Private Shared Sub AbortAndReinstantiate()
        CallbackContext.Abort()
        CallbackContext = New InstanceContext(New CoreUICallbackHandler)
    End Sub

    ''' <summary>
    ''' The client is aborted, not closed: under Mono, Close on a duplex client waits a minute for the
    ''' service's end of the session, which never comes, and then throws, after the call itself has
    ''' completed. Abort on a client whose channel could not be made tries to make it again and
    ''' throws; the client is dropped either way.
    ''' </summary>
    Private Shared Sub AbortClient(Client As CoreUIClient)
        Try
            Client?.Abort()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function AddStation(ByVal StnInfo As StationMaster, ByVal SeqNum As Integer) As Boolean

        Return InsertStation(StnInfo)

    End Function
End Class
End Namespace
