' Keeps the server's list of known stations in step with the configured station list, and routes
' what stations report into logging, export notification and StationChanged events. One manager
' thread runs ThreadMain. It retries InitManager until stations load, then serves a data queue and
' two signal events, in that order, until the base class signals a stop. Connections arrive on a
' NAAP listener and on a plain TCP listener at the next port. Each accepted link is matched to its
' station by remote IP address, and the StationControl made for it feeds packets into the shared
' data queue. The idle timer and UpdateStationList only set events, while the service's client
' events update the matching StationInfo on their own thread and fall back to a list refresh for
' unknown addresses.
Imports System.Threading
Imports System.Timers
Imports Timer = System.Timers.Timer

Imports System.Net
Imports System.ServiceModel
Imports System.Net.Sockets

Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI


Namespace CabineTRACK.Talvonia.Core

''' <summary>
''' ThreadMain overrides the base thread body, and the inherited WaitHandle is the handle that
''' ManagerShutdownPending and ManagerShutdownWaitMs test for a stop.
''' </summary>
Public Class StationManager
    Inherits ThreadManager
#Region " StationManager Static Constructor/Destructor "
    ''' <summary>
    ''' Created when the type is first used. GetInstance returns this one object, although the
    ''' public constructor still allows other instances.
    ''' </summary>
    Protected Shared mStnMgr As StationManager = New StationManager()
#End Region

#Region " StationManager Constructor/Destructor "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " StationManager Properties "

#End Region

#Region " StationManager Events "

#End Region

#Region " StationManager Delegates "
    Public Delegate Sub StationConnectionStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationUpdateDelegate(ByVal StnInfo As StationInfo)

#End Region

#Region " StationManager Constants "
    ''' <summary>
    ''' Capacity of the BlockingQueue that InitManager creates on each attempt. Every StationControl
    ''' made in NewStationControl writes into that one queue.
    ''' </summary>
    Private Const MaxDataQueueSize As Integer = 50000
    Private Const MaxHistQueueSize As Integer = 45000
#End Region

#Region " StationManager Member Variables "
    ''' <summary>
    ''' Becomes True at the start of ShutdownManager. The accept callbacks test it first, so no new
    ''' station links are wired up or re-armed once shutdown begins.
    ''' </summary>
    Protected mShutdownInProgress As Boolean

    Protected mRFIDExportDBMgr As RFIDExportDBManager

    ''' <summary>
    ''' Entries are matched by StnMaster.IPAddress text in lookup, reset and the accept path. If two
    ''' entries shared an address, LookupStationByIPAddress would return the first one in the list.
    ''' </summary>
    Protected mStnInfoList As New List(Of StationInfo)
    Protected mTcpListener As TcpListener
    Protected mNAAPListener As NAAP.Listener

    ''' <summary>
    ''' Manual-reset, so several Sets before the manager thread reaches it collapse into one
    ''' ResetAllStations pass.
    ''' </summary>
    Protected mUpdateStationList As New ManualResetEvent(False)
    ''' <summary>
    ''' Set only from the timer callback, so the idle check itself runs on the manager thread and
    ''' not on the timer's thread.
    ''' </summary>
    Protected mCheckForIdleStationsEvent As New ManualResetEvent(False)
    Protected mCheckForIdleStationsTimer As Timer
    Protected mDataQueue As Utility.BlockingQueue(Of Object)

#End Region


#Region " Public Function Definitions "
    Public Shared Function GetInstance() As StationManager
        Return mStnMgr
    End Function

    ''' <summary>
    ''' Returns a new list, so callers can iterate it while stations are added or removed. The
    ''' StationInfo objects themselves are shared. The copy is made under the list's lock, which
    ''' ResetAllStations holds while it changes the list.
    ''' </summary>
    Public Function GetStationList() As List(Of StationInfo)
        Dim l As List(Of StationInfo) = New List(Of StationInfo)

        SyncLock (mStnInfoList)
            l.AddRange(mStnInfoList)
        End SyncLock

        Return l
    End Function

    ''' <summary>
    ''' Only signals the manager thread, so the list can still be unchanged when this returns.
    ''' </summary>
    Public Sub UpdateStationList()
        mUpdateStationList.Set()
    End Sub

#End Region

#Region " Public Properties "

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Raised on the thread that detected the change: the manager thread for packets and list
    ''' rebuilds, or the service's thread for client events.
    ''' </summary>
    Public Event StationChanged As StationChangedDelegate

#End Region

#Region " Public Constants "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Station List Manager"
        End Get
    End Property

#End Region

#Region "  Protected Function Definitions "

    ''' <summary>
    ''' The first loop repeats InitManager, pausing RestartWaitPeriodMs between tries, until it
    ''' succeeds or a stop arrives during a pause. A True result from ManagerShutdownWaitMs is
    ''' treated as that stop.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        Dim Shutdown As Boolean = False
        Dim AllStationsInitialized As Boolean = False
        While (AllStationsInitialized = False) And (Shutdown = False)
            AllStationsInitialized = InitManager()

            If AllStationsInitialized = False Then
                Shutdown = ManagerShutdownWaitMs(WaitHandle, CoreService.RestartWaitPeriodMs)
            End If
        End While
        ' Nothing was started when the stop came before the manager was up.
        If Shutdown Then Exit Sub

        ' Four handles at indexes 0 to 3: queued data, list refresh, idle check and the stop
        ' request.
        Dim WaitObjects(3) As WaitHandle
        WaitObjects(0) = mDataQueue.DataAvailWaitObject
        WaitObjects(1) = mUpdateStationList
        WaitObjects(2) = mCheckForIdleStationsEvent
        WaitObjects(3) = WaitHandle

        ' Each pass handles at most one item and then rechecks from the top, which gives the order
        ' queue, refresh, idle check, stop. For example, with five packets queued and a refresh
        ' pending, all five are dequeued before ResetAllStations runs. A stop is only acted on
        ' once the queue is empty and neither event is set.
        While Shutdown = False
            ' Count is an Integer, and any nonzero value reads as True.
            If mDataQueue.Count Then
                OnDataPacketReceived(mDataQueue.Dequeue)
            ElseIf mUpdateStationList.WaitOne(0) = True Then
                mUpdateStationList.Reset()
                ResetAllStations()
            ElseIf mCheckForIdleStationsEvent.WaitOne(0) = True Then
                mCheckForIdleStationsEvent.Reset()
                CheckForIdleStations()
            ElseIf ManagerShutdownPending(WaitHandle) Then
                Shutdown = True
                Exit While
            Else
                ' Blocks until any of the four handles is signalled. The returned index is not
                ' used, because the next pass re-tests every source in priority order.
                Dim EventOccurred As Integer = WaitHandle.WaitAny(WaitObjects)
            End If
        End While

        ' Controls are closed before ShutdownManager unhooks the listeners and empties the list,
        ' while the entries still hold their StnCtrl references.
        CloseAllStations()
        ShutdownManager()
    End Sub

    ''' <summary>
    ''' On failure, returns the implicit False and drops the queue. ThreadMain then waits and calls
    ''' this again, which builds a fresh queue.
    ''' </summary>
    Protected Function InitManager() As Boolean
        Dim Result As Boolean = True

        gApp.Log.Log(LogLevel.PROGRESS, "Entered")

        mDataQueue = New Utility.BlockingQueue(Of Object)(MaxDataQueueSize)


        ' Stations must load before the listeners open, because every accepted link is resolved
        ' against mStnInfoList.
        If InitializeAllStations() = False Then
            mDataQueue = Nothing
            Result = False
            Exit Function
        End If


        'Export DB Manager
        mRFIDExportDBMgr = New RFIDExportDBManager()
        gApp.AddExportDBManager(mRFIDExportDBMgr)

        ' NAAP sessions use ListenPort and the XML socket listener uses ListenPort + 1. For
        ' example, a port of 5000 puts XML stations on 5001.
        mNAAPListener = NAAP.Listener.GetListener(IPAddress.Any, App.Configuration.ListenPort)
        gApp.AddListener(mNAAPListener)

        ' Only one accept is outstanding per listener. Each completion callback starts the next
        ' one.
        Dim iasync As IAsyncResult = mNAAPListener.BeginAccept(AddressOf mNAAPListener_AsyncCallback, mNAAPListener)

        mTcpListener = New TcpListener(IPAddress.Any, App.Configuration.ListenPort + 1)
        gApp.AddListener(mTcpListener)

        Dim iasyncTcp As IAsyncResult = mTcpListener.BeginAcceptSocket(AddressOf mTcpListener_AsyncCallback, mTcpListener)

        AddHandler CabineTRACKCoreService.ClientStatusUpdate, AddressOf OnClientStatusUpdate
        AddHandler CabineTRACKCoreService.ClientTagObsReceived, AddressOf OnClientTagObsReceived
        AddHandler CabineTRACKCoreService.ClientConnectionChanged, AddressOf OnClientConnectionChange
        ' The period is three times MsPerSecs * SecsPerMinute, the same span CheckForIdleStations
        ' uses as its idle threshold. AutoReset makes it fire repeatedly.
        mCheckForIdleStationsTimer = New Timer(MsPerSecs * SecsPerMinute * 3)
        mCheckForIdleStationsTimer.AutoReset = True
        mCheckForIdleStationsTimer.Enabled = True
        AddHandler mCheckForIdleStationsTimer.Elapsed, New ElapsedEventHandler(AddressOf OnCheckForIdleStationsElapsed)

        gApp.Log.Log(LogLevel.PROGRESS, "Exiting")

        Return Result
    End Function

    ''' <summary>
    ''' Runs after ThreadMain leaves its loop. It undoes InitManager's registrations, and the
    ''' service events are unhooked first so no client callbacks arrive while the list is being
    ''' emptied.
    ''' </summary>
    Protected Sub ShutdownManager()
        gApp.Log.Log(LogLevel.PROGRESS, "Entered")

        mShutdownInProgress = True

        '
        'Remove all Request/Event Subscriptions
        RemoveHandler CabineTRACKCoreService.ClientStatusUpdate, AddressOf OnClientStatusUpdate
        RemoveHandler CabineTRACKCoreService.ClientTagObsReceived, AddressOf OnClientTagObsReceived
        RemoveHandler CabineTRACKCoreService.ClientConnectionChanged, AddressOf OnClientConnectionChange
        ' The idle check's timer ends with the manager; InitManager makes a new one.
        mCheckForIdleStationsTimer.Dispose()

        gApp.RemoveListener(mNAAPListener)
        gApp.RemoveListener(mTcpListener)

        ' Raises REMOVE_STATION for every entry before the export manager is unregistered.
        RemoveAllStations()
        gApp.RemoveExportDBManager(mRFIDExportDBMgr)

        gApp.Log.Log(LogLevel.PROGRESS, "Exiting")
    End Sub


    ''' <summary>
    ''' Runs on the socket's completion thread, not the manager thread. A failure to finish one
    ''' accept is logged, and listening is still re-armed so one bad connection does not stop later
    ''' ones.
    ''' </summary>
    Protected Sub mTcpListener_AsyncCallback(ByVal ar As IAsyncResult)
        Dim listener As TcpListener = TryCast(ar.AsyncState, TcpListener)

        If mShutdownInProgress Then
            Exit Sub
        End If

        ' A listener whose socket is gone or unbound is not re-armed, which ends the accept chain.
        If listener IsNot Nothing AndAlso listener.Server IsNot Nothing Then
            If listener.Server.IsBound Then
                Try
                    Dim socket As Socket = listener.EndAcceptSocket(ar)
                    NewStationControl(New StationCommXml(socket))
                Catch ex As Exception
                    gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
                End Try

                Try
                    listener.BeginAcceptSocket(AddressOf mTcpListener_AsyncCallback, mTcpListener)
                Catch ex As Exception
                    gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the TCP callback, but for NAAP sessions wrapped in StationCommNAAPv2.
    ''' </summary>
    Protected Sub mNAAPListener_AsyncCallback(ByVal ar As IAsyncResult)
        Dim listener As NAAP.Listener = TryCast(ar.AsyncState, NAAP.Listener)

        If mShutdownInProgress Then
            Exit Sub
        End If

        If listener IsNot Nothing AndAlso listener.Server IsNot Nothing Then
            If listener.Server.IsBound Then
                Try
                    Dim session As NAAP.Session = listener.EndAccept(ar)
                    NewStationControl(New StationCommNAAPv2(session))
                Catch ex As Exception
                    gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
                End Try
                Try
                    Dim iasync As IAsyncResult = listener.BeginAccept(AddressOf mNAAPListener_AsyncCallback, listener)
                Catch ex As Exception
                    gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds a new link to the station whose configured IP matches the remote end. If no station
    ''' matches, the link is shut down. A station that already has a control gets the new link
    ''' swapped in, and otherwise a control is created on the shared data queue and started.
    ''' </summary>
    Protected Sub NewStationControl(ByVal StnComm As StationComm)
        Try
            Dim IPAdrs As String = StnComm.RemoteIPAddress
            Dim StnInfo As StationInfo = LookupStationByIPAddress(IPAdrs)

            If StnInfo IsNot Nothing Then

                gApp.Log.Log(LogLevel.PROGRESS, "Adding Station {0} to {1}", StnInfo.StnMaster.Name, IPAdrs)

                If StnInfo.StnCtrl IsNot Nothing Then
                    ' Always takes this branch, because the outer If already checked that StnCtrl
                    ' is set.
                    Select Case True
                        Case StnInfo.StnCtrl IsNot Nothing
                            StnInfo.StnCtrl.SetStationComm(StnComm)
                            Exit Sub
                    End Select
                Else
                    StnInfo.StnCtrl = New StationControl(StnComm, StnInfo.StnMaster, mDataQueue)
                    StnInfo.StnCtrl.Start()
                End If

            Else
                StnComm.Shutdown()
            End If
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the configured list is empty, which makes ThreadMain retry later. Each
    ''' loaded station starts with a default StationStatus and no control, and an ADD_STATION event
    ''' is raised for it.
    ''' </summary>
    Protected Function InitializeAllStations() As Boolean
        Dim Result As Boolean = True

        Try
            Dim StnList As List(Of StationMaster) = CoreService.GetStationList()

            If StnList.Count <= 0 Then
                Result = False
                Exit Function
            End If


            ' A new list object replaces the old one instead of being filled in place.
            mStnInfoList = New List(Of StationInfo)

            For Each StnMaster As StationMaster In StnList
                Dim StnInfo As StationInfo = New StationInfo(StnMaster, New StationStatus, Nothing)
                mStnInfoList.Add(StnInfo)
                RaiseEvent StationChanged(StationEventType.ADD_STATION, StnInfo)
            Next
            Result = True
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs in three passes under the list lock. First, entries are matched to configured masters
    ''' by IP and updated. Second, entries with no match are removed. Third, masters with no entry
    ''' are added. For example, with entries A and B, and a configuration holding a renamed A and a
    ''' new C, A gets UPDATE_STATION, B gets REMOVE_STATION and C gets ADD_STATION.
    ''' </summary>
    Protected Sub ResetAllStations()
        Try

            SyncLock (mStnInfoList)
                Dim StnList As List(Of StationMaster) = CoreService.GetStationList()
                Dim StationsToRemove As List(Of StationInfo) = New List(Of StationInfo)
                Dim CurStnInfo As StationInfo
                Dim Found As Boolean


                For Each StnInfo As StationInfo In mStnInfoList
                    Found = False

                    For Each StnMaster As StationMaster In StnList

                        If StnMaster.IPAddress = StnInfo.StnMaster.IPAddress Then
                            Select Case True
                                ' Equal masters leave the entry untouched and raise nothing.
                                Case StnMaster = StnInfo.StnMaster
                                    'nothing has changed except last edited
                                Case Else
                                    If StnInfo.StnMaster <> StnMaster Then
                                        ' Only Name, Description and StationAlias are copied into
                                        ' the existing master object, so the IP address that keys
                                        ' the entry is kept.
                                        StnInfo.StnMaster.Name = StnMaster.Name
                                        StnInfo.StnMaster.Description = StnMaster.Description
                                        StnInfo.StnMaster.StationAlias = StnMaster.StationAlias

                                        If StnInfo.StnCtrl IsNot Nothing Then
                                            StnInfo.StnCtrl.UpdateStationMaster(StnInfo.StnMaster)
                                        End If

                                        RaiseEvent StationChanged(StationEventType.UPDATE_STATION, StnInfo)
                                    End If

                            End Select

                            Found = True
                            Exit For
                        End If
                    Next

                    If Not Found Then
                        StationsToRemove.Add(StnInfo)
                    End If
                Next

                ' Removal happens after the scan, because changing mStnInfoList inside its own For
                ' Each would make the enumerator throw.
                For Each StnInfo As StationInfo In StationsToRemove
                    If StnInfo.StnCtrl IsNot Nothing Then
                        ' The control is handed to gApp and cleared from the entry before the
                        ' entry leaves the list.
                        gApp.RemoveStationControl(StnInfo.StnCtrl)
                        StnInfo.StnCtrl = Nothing
                    End If
                    mStnInfoList.Remove(StnInfo)
                    RaiseEvent StationChanged(StationEventType.REMOVE_STATION, StnInfo)
                Next


                For Each StnMaster As StationMaster In StnList
                    Found = False
                    For Each StnInfo As StationInfo In mStnInfoList
                        If StnMaster.IPAddress = StnInfo.StnMaster.IPAddress Then
                            Found = True
                            Exit For
                        End If
                    Next

                    If Found = False Then
                        Dim NewStnInfo As StationInfo = New StationInfo(StnMaster, New StationStatus, Nothing)
                        mStnInfoList.Add(NewStnInfo)
                        RaiseEvent StationChanged(StationEventType.ADD_STATION, NewStnInfo)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes each existing control to CloseControl. Its Boolean result selects no further action,
    ''' and the entries keep their StnCtrl references.
    ''' </summary>
    Protected Sub CloseAllStations()
        Try
            SyncLock (mStnInfoList)
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnCtrl IsNot Nothing Then

                        Select Case True
                            Case CloseControl(StnInfo.StnCtrl)
                            Case Else
                        End Select

                    End If
                Next

            End SyncLock
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the list from the front. Each entry's REMOVE_STATION is raised while it is still in
    ''' the list.
    ''' </summary>
    Protected Sub RemoveAllStations()
        SyncLock (mStnInfoList)
            While mStnInfoList.Count > 0

                RaiseEvent StationChanged(StationEventType.REMOVE_STATION, mStnInfoList(0))
                mStnInfoList.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Normalizes the address text through IPAddress.Parse before comparing it. Text that fails to
    ''' parse, such as "abc", is replaced by IPAddress.None's text and logged, so it only matches a
    ''' station stored with that text. Returns Nothing when there is no match or on any error.
    ''' </summary>
    Protected Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
        Try
            Try
                IPAdrs = IPAddress.Parse(IPAdrs).ToString
            Catch ex As Exception
                IPAdrs = IPAddress.None.ToString
                gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
            End Try
            ' SyncLock can be re-entered on the same thread, so calls made while
            ' CheckForIdleStations holds this lock do not block here.
            SyncLock (mStnInfoList)
                For Each StnInfo As StationInfo In mStnInfoList

                    Select Case True
                        Case StnInfo.StnMaster.IPAddress = IPAdrs
                            Return StnInfo
                    End Select
                Next
            End SyncLock
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on the packet's runtime type, and the first matching case wins. Any other type is
    ''' only logged, and a null packet is ignored.
    ''' </summary>
    Protected Sub OnDataPacketReceived(ByVal DataPkt As Object)
        If DataPkt Is Nothing Then Exit Sub

        Try
            Select Case True
                Case TypeOf DataPkt Is TagObservation
                    OnTagObservation(DataPkt)
                Case TypeOf DataPkt Is RunVerification
                    OnRunVerification(DataPkt)
                Case TypeOf DataPkt Is StationStatusEvent
                    OnStationStatusEvent(DataPkt)
                Case Else
                    OnUnknownDataPacket(DataPkt)
            End Select
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' LogTagObservation catches its own errors, so the export manager is notified even when saving
    ''' failed.
    ''' </summary>
    Protected Sub OnTagObservation(ByVal TagObs As TagObservation)
        If TagObs Is Nothing Then Exit Sub

        Try
            LogTagObservation(TagObs)
            mRFIDExportDBMgr.SetNewObservationsAvailable()
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    Protected Sub OnRunVerification(ByVal RunVer As RunVerification)
        If RunVer Is Nothing Then Exit Sub

        Try
            LogRunVerification(RunVer)
            mRFIDExportDBMgr.SetNewObservationsAvailable()
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the new status on the matching entry, then raises events by kind of change. Enabled,
    ''' running or reader changes raise UPDATE_STATION_STATUS, and an online change raises
    ''' UPDATE_CONNECTION_STATUS, so one event can raise both. Status events from unknown addresses
    ''' are dropped.
    ''' </summary>
    Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
        If StnStatusEvent Is Nothing Then Exit Sub

        Dim StnInfo As StationInfo
        Try
            StnInfo = LookupStationByIPAddress(StnStatusEvent.StnMaster.IPAddress)

            If StnInfo IsNot Nothing Then


                ' Replaces the entry's status object with the event's NewStatus object.
                StnInfo.StnStatus = StnStatusEvent.NewStatus
                SendStatusChangedEmail(StnStatusEvent)
                If StnStatusEvent.IsEnabledChanged Or StnStatusEvent.IsRunningChanged Or StnStatusEvent.ReaderOnLineChanged Then
                    RaiseEvent StationChanged(StationEventType.UPDATE_STATION_STATUS, StnInfo)
                End If
                If StnStatusEvent.IsOnLineChanged Then
                    RaiseEvent StationChanged(StationEventType.UPDATE_CONNECTION_STATUS, StnInfo)
                End If
                LogStationStatusEvent(StnStatusEvent)
            End If
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    Protected Sub OnUnknownDataPacket(ByVal DataPkt As Object)

        If DataPkt Is Nothing Then Exit Sub

        Try
            ' Only the first 128 characters are logged. For example, a 300-character ToString
            ' result is cut to 128.
            Dim sPkt As String = DataPkt.ToString
            If sPkt.Length > 128 Then
                sPkt = sPkt.Substring(0, 128)
            End If

            gApp.Log.Log(LogLevel.PROGRESS, "Unknown Data Packet Received: {0}", sPkt)

        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only checks stations without a StationControl, which are the ones reported through the
    ''' service events. A LastTxTime of MinValue marks a station never heard from, and it is
    ''' skipped. A LastTxTime at or before now minus the threshold, including exactly equal because
    ''' CompareTo returns 0, is pushed offline with its IsEnabled kept.
    ''' </summary>
    Protected Sub CheckForIdleStations()
        Try
            Dim Current As DateTime = DateTime.Now
            Dim idleTime As DateTime = Current.AddMilliseconds(-3 * MsPerSecs * SecsPerMinute)

            SyncLock (mStnInfoList)
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnCtrl Is Nothing Then
                        If StnInfo.LastTxTime <> DateTime.MinValue Then
                            If StnInfo.LastTxTime.CompareTo(idleTime) <= 0 Then
                                ' A fresh status, so every field except IsEnabled and IsOnLine
                                ' takes StationStatus's defaults.
                                Dim s As New StationStatus
                                s.IsEnabled = StnInfo.StnStatus.IsEnabled
                                s.IsOnLine = False

                                OnStationStatusUpdate(StnInfo, s)

                            End If

                        End If

                    End If
                Next
            End SyncLock
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub


    Protected Sub LogTagObservation(ByVal TagObs As TagObservation)
        If TagObs Is Nothing Then Exit Sub


        Try
            ' A null or empty warehouse is filled from the configured default before saving, and
            ' this changes the caller's observation object.
            If String.IsNullOrEmpty(TagObs.Warehouse) Then
                TagObs.Warehouse = App.Configuration.DefaultWareHouse
            End If
            Dim log As Boolean = CabineTRACKCoreService.SaveTagObservation(TagObs)
        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    Protected Sub LogRunVerification(ByVal RunVer As RunVerification)

        If RunVer Is Nothing Then Exit Sub

        Try
            'We only log in one place..TagObsHist 

            Dim log As Boolean = CoreService.ExportRunVerification(RunVer)

        Catch ex As Exception
            gApp.Log.Log(LogLevel.ALARM, gApp.Log.GetDefaultExceptionAlarm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one progress line for each flag that changed. The online/offline, enabled/disabled,
    ''' running/not running and reader online/offline texts come from resources and are formatted
    ''' with the station name.
    ''' </summary>
    Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

        Dim msg As String
        If StnStatusEvent.IsOnLineChanged Then
            If StnStatusEvent.NewStatus.IsOnLine Then
                msg = String.Format(Global.Resources.Res.Manager_Station_came_online, StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format(Global.Resources.Res.Manager_Station_went_OFFLINE, StnStatusEvent.StnMaster.Name)
            End If
            gApp.Log.Log(LogLevel.PROGRESS, msg)
        End If
        If StnStatusEvent.IsEnabledChanged Then
            If StnStatusEvent.NewStatus.IsEnabled Then
                msg = String.Format(Global.Resources.Res.Manager_Station_enabled, StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format(Global.Resources.Res.Manager_Station_disabled, StnStatusEvent.StnMaster.Name)
            End If
            gApp.Log.Log(LogLevel.PROGRESS, msg)

        End If

        If StnStatusEvent.IsRunningChanged Then
            If StnStatusEvent.NewStatus.IsRunning Then
                msg = String.Format(Global.Resources.Res.Manager_Station_Running, StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format(Global.Resources.Res.Manager_Station_NOT_Running, StnStatusEvent.StnMaster.Name)
            End If
            gApp.Log.Log(LogLevel.PROGRESS, msg)
        End If
        If StnStatusEvent.ReaderOnLineChanged Then
            If StnStatusEvent.NewStatus.ReaderIsOnLine Then
                msg = String.Format(Global.Resources.Res.Manager_Station_Reader_online, StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format(Global.Resources.Res.Manager_Station_Reader_offline, StnStatusEvent.StnMaster.Name)
            End If
            gApp.Log.Log(LogLevel.PROGRESS, msg)

        End If

    End Sub

    ''' <summary>
    ''' The event is built from the entry's current status before Copy overwrites it, and it is only
    ''' forwarded when AnyStateChanges reports a difference.
    ''' </summary>
    Protected Sub OnStationStatusUpdate(ByVal StnInfo As StationInfo, ByVal NewStnStatus As StationStatus)
        If NewStnStatus Is Nothing Then Exit Sub

        Dim StnStatusEvent As StationStatusEvent = New StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)


        'HERE IS THE DANGER!!!!!!!
        StnInfo.StnStatus.Copy(NewStnStatus)

        If StnStatusEvent.AnyStateChanges Then
            OnStationStatusEvent(StnStatusEvent)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the service's thread. The caller's NewStatus is forced online before use, because
    ''' receiving the update means the station is reachable. An unknown address triggers a list
    ''' refresh instead.
    ''' </summary>
    Private Sub OnClientStatusUpdate(ByVal StnMaster As StationMaster, ByVal NewStatus As StationStatus)
        Dim StnInfo As StationInfo = LookupStationByIPAddress(StnMaster.IPAddress)

        If StnInfo IsNot Nothing Then
            StnInfo.LogTransaction("IN - SERVICE")
            ' When the master differs, the whole master is replaced and UPDATE_STATION is raised.
            ' The status flags come with NewStatus below.
            If StnInfo.StnMaster <> StnMaster Then
                StnInfo.StnMaster = StnMaster


                RaiseEvent StationChanged(StationEventType.UPDATE_STATION, StnInfo)
            End If
            NewStatus.IsOnLine = True
            OnStationStatusUpdate(StnInfo, NewStatus)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub OnClientTagObsReceived(ByVal StnMaster As StationMaster, ByVal TagObs As TagObservation)
        ' The export manager is told about new observations first, whether or not the station is
        ' known.
        mRFIDExportDBMgr.SetNewObservationsAvailable()
        Dim StnInfo As StationInfo = LookupStationByIPAddress(StnMaster.IPAddress)

        If StnInfo IsNot Nothing Then
            StnInfo.LogTransaction("IN - SERVICE")
            RaiseEvent StationChanged(StationEventType.UPDATE_TAG_OBSERVATION, StnInfo)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    ''' <summary>
    ''' Sets IsOnLine directly and registers or unregisters the station's reader with CoreService.
    ''' It does not go through OnStationStatusUpdate, so no status event is logged. An unknown
    ''' address triggers a list refresh.
    ''' </summary>
    Private Sub OnClientConnectionChange(ByVal CabineTRACKClient As StationMaster, ByVal Connected As Boolean)
        Dim StnInfo As StationInfo = LookupStationByIPAddress(CabineTRACKClient.IPAddress)

        If StnInfo IsNot Nothing Then
            If Connected Then
                CoreService.AddRFIDRdr(StnInfo)
                StnInfo.StnStatus.IsOnLine = True
                RaiseEvent StationChanged(StationEventType.UPDATE_CONNECTION_STATUS, StnInfo)
            Else
                CoreService.RemoveRFIDRdr(StnInfo)

                StnInfo.StnStatus.IsOnLine = False
                RaiseEvent StationChanged(StationEventType.UPDATE_CONNECTION_STATUS, StnInfo)
            End If
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the timer's thread and only signals, leaving the actual check to ThreadMain.
    ''' </summary>
    Private Sub OnCheckForIdleStationsElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        mCheckForIdleStationsEvent.Set()
    End Sub

#End Region

#Region " Protected Properties "

#End Region

#Region "Email"

    ''' <summary>
    ''' The body is empty, so the call in OnStationStatusEvent has no effect.
    ''' </summary>
    Protected Sub SendStatusChangedEmail(ByVal StnStatusEvent As StationStatusEvent)
        ' Disabled for now...in future customers can choose to receive notifications
    End Sub

#End Region
End Class

End Namespace
