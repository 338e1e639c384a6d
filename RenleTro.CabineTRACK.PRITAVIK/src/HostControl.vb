' Runs a background worker thread that keeps a link to the host through HostComm, sends heartbeats
' with the station status, and forwards run verifications and tag observations. Other threads only
' call SetStationStatus, LogTagObservation and LogRunVerification, which hand data to the worker
' through a ManualResetEvent and two bounded queues. ThreadMain drains these in bounded batches on
' each pass. When the host is unreachable, or a backlog already exists, observations are moved
' into the on-disk TagObservationStore, and that backlog is always sent before newer observations.
' The worker opens the store when it starts and closes it when it exits.
Option Strict On

Imports System.IO
Imports System.Threading
Imports System.Security.Permissions

Imports RenleTro.NAAP
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Threading
Imports RenleTro.CabineTRACK.PRITAVIK.Comm


Partial Public Class HostControl
    Inherits ThreadManager

    '----------------------------------------------------------------------------------------------------------------------------------------

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
    ''' <summary>
    ''' Raised from the worker thread, and only when the connected state differs from the previous
    ''' pass.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
    ''' <summary>
    ''' TagObsCount is the number of observations still in the local store after the send, not the
    ''' number just sent.
    ''' </summary>
    Public Event TagObservationSent As TagObservationSentDelegate

    Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
    Public Event TagObservationStored As TagObservationStoredDelegate

    ''' <summary>
    ''' Hand-off between caller threads and the worker; each queue is created with a capacity of
    ''' 1000.
    ''' </summary>
    Private m_TagObsQueue As BlockingQueue(Of TagObservation)
    Private m_RunVerQueue As BlockingQueue(Of RunVerification)

    Private m_HostComm As HostComm
    Private m_StartTime As DateTime
    Private m_LastHeartbeatTime As DateTime

    ''' <summary>
    ''' Serves both as the signal that a heartbeat is due and as the lock object that guards the
    ''' three status fields below.
    ''' </summary>
    Private m_StatusChanged As ManualResetEvent
    Private m_StationEnabled As Boolean
    Private m_StationRunning As Boolean
    Private m_ReaderOnLine As Boolean

    Private m_TagObsStore As TagObservationStore
    Private m_RFIDRecordLookup As CWSRFIDRecordLookup
    ''' <summary>
    ''' Milliseconds between connection attempts while disconnected.
    ''' </summary>
    Private m_ReconnectInterval As Integer

    Private m_WorkingPath As String

    Public Shared Function GetCommonAppDataPath() As String
        ' Static local, so the path is built once and then reused for every later call.
        Static S_myCompanyAppDataCommon As String = Nothing ' The path to the common ApplicationData folder, plus the company and the application name folders.
        If S_myCompanyAppDataCommon Is Nothing Then
            S_myCompanyAppDataCommon = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            S_myCompanyAppDataCommon = Path.Combine(S_myCompanyAppDataCommon, Misc.RemoveIllegalCharsInFileName(My.Application.Info.CompanyName, ""))
            S_myCompanyAppDataCommon = Path.Combine(S_myCompanyAppDataCommon, Misc.RemoveIllegalCharsInFileName(My.Application.Info.ProductName, ""))
        End If
        Return S_myCompanyAppDataCommon
    End Function
    Public Sub New(Host As String, Port As Integer)
        Me.New(Host, Port, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Uplink to the Core's NAAP listener at Host:Port. Without HostDbConnectionString (the host SQL
    ''' Server) there are no record lookups; the local store is kept in WorkingPath, by default the
    ''' PRITAVIK_Comm folder of GetCommonAppDataPath.
    ''' </summary>
    Public Sub New(Host As String, Port As Integer, HostDbConnectionString As String, WorkingPath As String)
        m_HostComm = New HostComm(Host, Port)
        m_TagObsQueue = New BlockingQueue(Of TagObservation)(1000)
        m_RunVerQueue = New BlockingQueue(Of RunVerification)(1000)
        m_StatusChanged = New ManualResetEvent(False)
        m_ReconnectInterval = 5000
        ' A WorkingPath of Nothing falls back to the default folder; CreateDirectory does nothing
        ' if the folder already exists.
        m_WorkingPath = If(WorkingPath, Path.Combine(GetCommonAppDataPath(), "PRITAVIK_Comm"))
        Directory.CreateDirectory(m_WorkingPath)
        m_TagObsStore = New TagObservationStore(m_WorkingPath)
        If HostDbConnectionString IsNot Nothing Then
            m_RFIDRecordLookup = New CWSRFIDRecordLookup(HostDbConnectionString, m_WorkingPath, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' The worker reads m_HostComm afresh on every pass, so it picks up the new instance there. The
    ''' connection string is applied only if lookups were set up in the constructor, so Restart
    ''' cannot enable lookups that were never created.
    ''' </summary>
    Public Sub Restart(Host As String, Port As Integer, HostDbConnectionString As String)
        m_HostComm.Disconnect()
        m_HostComm = New HostComm(Host, Port)
        If m_RFIDRecordLookup IsNot Nothing Then m_RFIDRecordLookup.HostSqlConnectString = HostDbConnectionString
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return (m_HostComm IsNot Nothing) AndAlso (m_HostComm.IsConnected)
        End Get
    End Property
    Public ReadOnly Property TagObservationCount() As Integer
        Get
            Return m_TagObsStore.TagObservationCount
        End Get
    End Property
    ''' <summary>
    ''' Measured from the start of ThreadMain; before the worker runs, m_StartTime still holds its
    ''' default value.
    ''' </summary>
    Public ReadOnly Property UpTime() As TimeSpan
        Get
            Return DateTime.Now - m_StartTime
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "HostControl"
        End Get
    End Property

    ''' <summary>
    ''' Returns False and leaves the ByRef arguments untouched when no host connection string was
    ''' given.
    ''' </summary>
    Public Function LookupRFIDRecord(RunNumber As String, ByRef PRITAVIKRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        If m_RFIDRecordLookup IsNot Nothing Then
            Return m_RFIDRecordLookup.LookupCWSRFIDRecord(RunNumber, PRITAVIKRecord, RetrievedFromHost, LocalCopyTimestamp)
        End If
        Return False
    End Function
    Public Function LookupRFIDRecordByMasterRunNumber(MasterRunNumber As String, ByRef PRITAVIKRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        If m_RFIDRecordLookup IsNot Nothing Then
            Return m_RFIDRecordLookup.LookupCWSRFIDRecordByMasterRunNumber(MasterRunNumber, PRITAVIKRecord, RetrievedFromHost, LocalCopyTimestamp)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The lock lets the worker read a consistent set of three values. Set wakes the worker's wait
    ''' so that a heartbeat goes out on its next pass.
    ''' </summary>
    Public Sub SetStationStatus(IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean)
        SyncLock m_StatusChanged
            m_StationEnabled = IsEnabled
            m_StationRunning = IsRunning
            m_ReaderOnLine = ReaderOnLine
            m_StatusChanged.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues a clone, so later changes by the caller do not alter what is sent. When the queue is
    ''' full, the observation is not kept and False is returned.
    ''' </summary>
    Public Function LogTagObservation(TagObs As TagObservation) As Boolean
        If Not m_TagObsQueue.IsFull Then
            m_TagObsQueue.Enqueue(TagObs.Clone)
            Return True
        End If
        Return False
    End Function
    Public Function LogRunVerification(RunVer As RunVerification) As Boolean
        If Not m_RunVerQueue.IsFull Then
            m_RunVerQueue.Enqueue(RunVer)
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub ThreadMain()
        Dim WaitHandles() As WaitHandle
        Dim ShutdownNow As Boolean
        Dim i, WaitTime As Integer
        Dim IsConnected, WasConnected As Boolean
        Dim RetryTimer As Stopwatch
        Dim RetryNow As Boolean
        Dim HostTableLastCopy As DateTime

        i = 0
        m_StartTime = DateTime.Now
        m_LastHeartbeatTime = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))

        m_TagObsStore.Open()

        ' Any of these handles ends WaitAny before its timeout: a status change, either queue's
        ' WaitDequeue handle, or shutdown.
        WaitHandles = New WaitHandle() {m_StatusChanged, m_TagObsQueue.WaitDequeue, m_RunVerQueue.WaitDequeue, MyBase.ShutdownEvent}
        ShutdownNow = False
        WasConnected = False

        RetryTimer = New Stopwatch
        ' Starts True so the first pass tries to connect at once instead of waiting a full
        ' interval.
        RetryNow = True

        ' Set to now, so the first bulk copy runs on an early pass.
        HostTableLastCopy = DateTime.Now

        Do
            Try
                IsConnected = m_HostComm.IsConnected

                If Not IsConnected Then
                    ' Example: after a failed attempt the timer restarts. Passes at 1200 ms or
                    ' 4800 ms skip connecting, and the first pass after 5000 ms sets RetryNow.
                    If RetryTimer.ElapsedMilliseconds > m_ReconnectInterval Then
                        RetryTimer.Reset()
                        RetryNow = True
                    End If
                    If RetryNow Then
                        m_HostComm.Connect()
                        IsConnected = m_HostComm.IsConnected

                        If Not IsConnected Then
                            RetryTimer.Reset()
                            RetryTimer.Start()
                        End If
                        RetryNow = False
                    End If
                End If

                ' A new connection sets the status event so a heartbeat is sent right away. A lost
                ' connection restarts the timer, so the next attempt waits a full interval.
                If IsConnected <> WasConnected Then
                    If IsConnected Then
                        m_StatusChanged.Set()
                    Else
                        RetryTimer.Reset()
                        RetryTimer.Start()
                    End If
                    RaiseEvent ConnectionStatusChanged(Me, IsConnected)
                    WasConnected = IsConnected
                End If

                ' Heartbeat and Reset run under the lock, so a SetStationStatus call made
                ' meanwhile blocks until after the Reset and its Set is not lost. When
                ' disconnected, the signal is only cleared; the next connect sets it again.
                If m_StatusChanged.WaitOne(0, False) Then
                    If m_HostComm.IsConnected Then
                        SyncLock m_StatusChanged
                            m_HostComm.Heartbeat(UpTime, m_StationEnabled, m_StationRunning, m_ReaderOnLine)
                            m_StatusChanged.Reset()
                        End SyncLock
                    Else
                        m_StatusChanged.Reset()
                    End If
                End If

                If IsConnected Then
                    i = 0
                    ' Peek then Dequeue only on success, so a rejected verification stays at the
                    ' head and is retried. Failed attempts also count toward the limit of 10 per
                    ' pass.
                    Do While Not m_RunVerQueue.IsEmpty AndAlso i < 10
                        i += 1
                        If m_HostComm.SendVerification(m_RunVerQueue.Peek) Then
                            m_RunVerQueue.Dequeue()
                        End If
                    Loop
                End If

                If m_HostComm.IsConnected Then
                    i = 0
                    ' The stored backlog is sent first. Each entry is deleted only after the host
                    ' accepts it, so a failed send leaves it as the oldest entry for the next try.
                    Do While Not m_TagObsStore.IsEmpty AndAlso i < 10
                        i += 1
                        Dim TObID As Integer = 0
                        Dim TagObs As TagObservation = Nothing
                        If m_TagObsStore.GetOldest(TObID, TagObs) Then
                            If m_HostComm.SendObservation(TagObs) Then
                                m_TagObsStore.DeleteTagObservation(TObID)
                                RaiseEvent TagObservationSent(Me, m_TagObsStore.TagObservationCount)
                            End If
                        End If
                    Loop
                End If

                ' New observations go straight to the host only when the store is empty; otherwise
                ' they are appended behind the backlog, which keeps the order. Example: connected,
                ' with 3 stored and 2 queued — the block above sends the 3, the store is then
                ' empty, and the 2 are sent on this same pass.
                If m_HostComm.IsConnected AndAlso m_TagObsStore.IsEmpty Then
                    i = 0
                    Do While Not m_TagObsQueue.IsEmpty AndAlso i < 10
                        i += 1
                        If m_HostComm.SendObservation(m_TagObsQueue.Peek) Then
                            m_TagObsQueue.Dequeue()
                            ' The store is empty in this branch and live sends don't change it, so
                            ' the count reported is the store's current count.
                            RaiseEvent TagObservationSent(Me, m_TagObsStore.TagObservationCount)
                        End If
                    Loop
                Else
                    i = 0
                    Do While Not m_TagObsQueue.IsEmpty AndAlso i < 10
                        i += 1
                        ' This also runs while disconnected, so observations move from the bounded
                        ' memory queue into the store in batches of up to 10.
                        m_TagObsStore.Append(m_TagObsQueue.Dequeue)
                        RaiseEvent TagObservationStored(Me, m_TagObsStore.TagObservationCount)
                    Loop
                End If

                ' After a successful bulk copy the next one is due in one hour; after a failure,
                ' it is retried in five minutes.
                If m_RFIDRecordLookup IsNot Nothing And DateTime.Compare(DateTime.Now, HostTableLastCopy) > 0 Then
                    If m_RFIDRecordLookup.CopyHostTableBulk Then
                        HostTableLastCopy = DateTime.Now.AddHours(1)
                    Else
                        HostTableLastCopy = DateTime.Now.AddMinutes(5)
                    End If
                End If

                If MyBase.ShutdownEvent.WaitOne(0, False) Then
                    ShutdownNow = True
                Else
                    ' With a backlog, the 10 ms wait keeps the store draining quickly. Idle and
                    ' connected, the worker sleeps up to 30 s unless a handle wakes it.
                    ' Disconnected, it waits out the rest of the retry interval, e.g. 5000 − 3200
                    ' = 1800 ms, with a floor of 10 ms.
                    If m_HostComm.IsConnected Then
                        If m_TagObsStore.IsEmpty Then
                            WaitTime = 30000
                        Else
                            WaitTime = 10
                        End If
                    Else
                        WaitTime = CInt(m_ReconnectInterval - RetryTimer.ElapsedMilliseconds)
                        If WaitTime <= 0 Then
                            WaitTime = 10
                        End If
                    End If

                    ' A timeout with nothing signalled means the link was idle, so a heartbeat is
                    ' sent to keep it alive.
                    If WaitHandle.WaitAny(WaitHandles, WaitTime, False) = WaitHandle.WaitTimeout Then
                        If IsConnected AndAlso Not m_HostComm.Heartbeat(UpTime, m_StationEnabled, m_StationRunning, m_ReaderOnLine) Then
                            IsConnected = False
                        End If
                    End If
                End If

            Catch Ex As Exception
                ' The exception is logged and the loop goes on to its next pass; only the shutdown
                ' event ends it.
                AppLogger.LogMsg(LogLevel.NoError, "Exception in HostControl thread {0}.", Ex)
            End Try
        Loop While Not ShutdownNow

        ' Runs after shutdown is seen: the link is dropped if still open, then the store is
        ' closed.
        If m_HostComm.IsConnected Then
            m_HostComm.Disconnect()
        End If

        m_TagObsStore.Close()
    End Sub

End Class
