' Runs a worker thread that keeps a WCF client of the Core's station service, logs the station on,
' and forwards tag observations and run verifications that callers queue through LogTagObservation
' and LogRunVerification. While the station is not logged on, the worker moves queued items into
' two stores in the PRITAVIK_Comm folder. Once logged on, it sends stored items before queued
' ones, at most 26 of each kind per pass. Restart and failed calls signal a reset event that makes
' the worker close the client and build a new one, and SetStationStatus signals a wake event that
' makes it push the station status. When a record lookup manager exists, the worker also runs a
' bulk copy of the host table on a timed schedule, and events report connection changes and store
' counts.
Imports System.IO
Imports System.ServiceModel
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Logger


''' <summary>WCF client of the Core's station service: each operation goes to the channel.</summary>
Public Class CoreClient
  Inherits ClientBase(Of ICoreService)
  Implements ICoreService

  Public Sub New(ByVal EndpointConfigurationName As String)
    MyBase.New(EndpointConfigurationName)
  End Sub

  ''' <summary>
  ''' RemoteAddress replaces the address given in the endpoint's configuration.
  ''' </summary>
  Public Sub New(ByVal EndpointConfigurationName As String, ByVal RemoteAddress As EndpointAddress)
    MyBase.New(EndpointConfigurationName, RemoteAddress)
  End Sub

  Public Function GetVersion() As String Implements ICoreService.GetVersion
    Return Channel.GetVersion()
  End Function

  Public Function SetStationStatus(ByVal Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
    Return Channel.SetStationStatus(Status)
  End Function

  Public Function LogTagObservation(ByVal TagObs As TagObservation) As CoreResponse Implements ICoreService.LogTagObservation
    Return Channel.LogTagObservation(TagObs)
  End Function

  Public Function SendRunVerification(ByVal RunVer As RunVerification) As CoreResponse Implements ICoreService.SendRunVerification
    Return Channel.SendRunVerification(RunVer)
  End Function

  Public Function StationLogOn() As CoreAuthResponse Implements ICoreService.StationLogOn
    Return Channel.StationLogOn()
  End Function

  Public Function StationLogOff() As CoreResponse Implements ICoreService.StationLogOff
    Return Channel.StationLogOff()
  End Function
End Class

''' <summary>
''' Work runs on the ThreadManager thread in ThreadMain. The public methods only feed the queues,
''' the status object and the two reset events, or forward lookups.
''' </summary>
Public Class CoreClientControl
  Inherits ThreadManager

  Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)
  Public Delegate Sub TagObservationSentDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)
  Public Delegate Sub TagObservationStoredDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)

  ''' <summary>
  ''' Raised with False on every client rebuild and when a connection is lost, and with True after
  ''' the Core accepts a log-on.
  ''' </summary>
  Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
  ''' <summary>
  ''' The count passed is the number of items still in the store, not the number just sent.
  ''' </summary>
  Public Event TagObservationSent As TagObservationSentDelegate
  ''' <summary>
  ''' The count passed is the store's count after the append.
  ''' </summary>
  Public Event TagObservationStored As TagObservationStoredDelegate
  Public Event RunVerifyObservationSent As TagObservationSentDelegate
  Public Event RunVerifyObservationStored As TagObservationStoredDelegate

  ''' <summary>
  ''' Bounds each in-memory queue; once a queue holds this many items, the Log methods drop the item
  ''' and return False.
  ''' </summary>
  Private Const QUEUE_CAPACITY = 1000
  ''' <summary>
  ''' Idle wait between connected passes; when it runs out, the station status is sent again.
  ''' </summary>
  Private Const MAXWAIT_SEND_OBSERVATION = 15000      'In milliseconds
  ''' <summary>
  ''' Starting idle wait, and the log-on retry delay after a database or server fault.
  ''' </summary>
  Private Const MAXWAIT_COREDOWN = 5000
  ''' <summary>
  ''' After a refused credential or an unregistered station, the next log-on waits one minute.
  ''' </summary>
  Private Const MAXWAIT_INVALID_CREDENTIALS = 60000
  ''' <summary>
  ''' 60000 * 24 = 1,440,000 ms, so the next log-on waits 24 minutes.
  ''' </summary>
  Private Const MAXWAIT_INVALID_ACTIVATIONKEY = 60000 * 24

  ''' <summary>
  ''' Milliseconds the connection stopwatch must pass before the next log-on try. It starts at 1 in
  ''' ThreadMain and is changed only by log-on error codes.
  ''' </summary>
  Private mMaxWaitAfterConnectionError As Integer
  ''' <summary>
  ''' Limits consecutive failed bulk copies: once the count exceeds 4, that is on the fifth failure,
  ''' the next try is put off an hour.
  ''' </summary>
  Private Const mMaxConnectionAttempts As Integer = 4
  Private mConnectionAttempts As Integer

  ''' <summary>
  ''' Worked out once and cached in the Static local. The company and product names are trimmed and
  ''' cleared of file-name-illegal characters, giving CommonApplicationData\Company\Product.
  ''' </summary>
  Public Shared Function GetCommonAppDataPath() As String
    Static AppDataPath As String = Nothing
    If AppDataPath Is Nothing Then
      AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
      AppDataPath = System.IO.Path.Combine(AppDataPath, Misc.RemoveIllegalCharsInFileName(My.Application.Info.CompanyName.Trim))
      AppDataPath = System.IO.Path.Combine(AppDataPath, Misc.RemoveIllegalCharsInFileName(My.Application.Info.ProductName.Trim))
    End If
    Return AppDataPath
  End Function

  ''' <summary>
  ''' Full path of PRITAVIK_Comm; both stores and the lookup manager work in it.
  ''' </summary>
  Private mStoragePath As String

  Private Const DEFAULT_ENDPOINT_NAME As String = "netTcp_Core"
  Private Const CORE_ADDRESS_FORMAT As String = "net.tcp://{0}:{1}/CabineTRACK/Core"

  ''' <summary>
  ''' Configuration name used each time the worker builds a client; Restart replaces it.
  ''' </summary>
  Private RegisteredEndPointName As String

  Private EndPointAddress As EndpointAddress

  ''' <summary>
  ''' Built and torn down only inside ThreadMain; it is Nothing after Terminate_mCoreClient until
  ''' the next rebuild.
  ''' </summary>
  Private mCoreClient As CoreClient
  Private CoreConnectionID As String
  ''' <summary>
  ''' Replaced by every log-on answer. It starts as a NoResponse error, so the station reads as not
  ''' logged on until the Core accepts.
  ''' </summary>
  Private AuthResponse As CoreAuthResponse
  Private LastStationID As String
  Private mLastErrorCode As ErrorCode
  Private mLastErrorMessage As String
  Private LastStatusMessage As String

  ''' <summary>
  ''' Hand-off from callers to the worker; its WaitDequeue handle is one of the worker's wake-up
  ''' handles.
  ''' </summary>
  Private TagObservationsIn As BlockingQueue(Of TagObservation)
  Private RunVerOut As BlockingQueue(Of RunVerification)

  ''' <summary>
  ''' Each store keeps items while the Core is unreachable, and an item is deleted only after the
  ''' Core answers its send without an error.
  ''' </summary>
  Private mTagObservationStore As TagObservationStore
  Private mRunVerifyObservationStore As RunVerifyObservationStore
  Private mPRITAVIKRfidRecordLookupManager As CWSRFIDRecordLookup

  ''' <summary>
  ''' Consecutive failed bulk copies; it is reset after a success or after giving up for an hour.
  ''' </summary>
  Protected mConsecutiveFailedAttempts As Integer

  Private FirstUseDateTime As DateTime
  Private LastUseDateTime As DateTime

  Private mStationStatus As StationStatus

  ''' <summary>
  ''' When signaled, the next pass rebuilds the client. It is set by Restart, by a log-on or status
  ''' call that throws, and by communication or timeout errors in the loop.
  ''' </summary>
  Private manual_RestartTracker As System.Threading.ManualResetEvent
  ''' <summary>
  ''' When signaled, the next connected pass sends the station status.
  ''' </summary>
  Private manual_WakeThreadEvent As System.Threading.ManualResetEvent

  ''' <summary>
  ''' EndPointName names the client endpoint in the program's configuration; without OrmDBConnectString
  ''' (the host SQL Server) there are no record lookups. The worker builds the client on its first pass.
  ''' </summary>
  Public Sub New(Optional ByVal EndPointName As String = DEFAULT_ENDPOINT_NAME, Optional ByVal OrmDBConnectString As String = Nothing, Optional ByVal OrmProviderName As String = Nothing)
    RegisteredEndPointName = EndPointName
    mStationStatus = New StationStatus
    AuthResponse = New CoreAuthResponse(ErrorCode.NoResponse, "Not logged on")
    ' Starting signaled is what triggers the first client build in ThreadMain.
    manual_RestartTracker = New System.Threading.ManualResetEvent(True)
    manual_WakeThreadEvent = New System.Threading.ManualResetEvent(False)
    InitComponents(OrmDBConnectString, OrmProviderName)
  End Sub

  ''' <summary>
  ''' The stores are only constructed here; ThreadMain opens them on the worker thread.
  ''' </summary>
  Private Sub InitComponents(ByVal OrmDBConnectString As String,
                             ByVal OrmProviderName As String)
    'Create BlockingQueues
    TagObservationsIn = New BlockingQueue(Of TagObservation)(QUEUE_CAPACITY)
    RunVerOut = New BlockingQueue(Of RunVerification)(QUEUE_CAPACITY)

    'Create TagObservationStore database working dir
    mStoragePath = Path.GetFullPath(Path.Combine(GetCommonAppDataPath(), "PRITAVIK_Comm"))
    If Not Directory.Exists(mStoragePath) Then
      Directory.CreateDirectory(mStoragePath)
    End If

    ' Both stores share the PRITAVIK_Comm folder, so the directory must exist before they are created.
    mTagObservationStore = New TagObservationStore(mStoragePath)
    mRunVerifyObservationStore = New RunVerifyObservationStore(mStoragePath)

    'Create the PRITAVIK RFID Record Lookup Manager
    If OrmDBConnectString IsNot Nothing Then
      mPRITAVIKRfidRecordLookupManager = New CWSRFIDRecordLookup(OrmDBConnectString, mStoragePath, OrmProviderName)
    Else
      mPRITAVIKRfidRecordLookupManager = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Only records the name and signals; the worker logs off if logged on, closes the old client and
  ''' builds the new one on its next pass.
  ''' </summary>
  Public Sub Restart(ByVal EndPointName As String)
    RegisteredEndPointName = EndPointName
    manual_RestartTracker.Set()
  End Sub

  ''' <summary>
  ''' Also creates the lookup manager with no provider name if there is none, or else points the
  ''' existing one at the new host connection string.
  ''' </summary>
  Public Sub Restart(ByVal EndPointName As String,
                     ByVal CoreDBConnectionString As String)
    RegisteredEndPointName = EndPointName
    If mPRITAVIKRfidRecordLookupManager Is Nothing Then
      mPRITAVIKRfidRecordLookupManager = New CWSRFIDRecordLookup(CoreDBConnectionString, mStoragePath, Nothing)
    Else
      mPRITAVIKRfidRecordLookupManager.HostSqlConnectString = CoreDBConnectionString
    End If
    manual_RestartTracker.Set()
  End Sub

  ''' <summary>
  ''' Only the Opened state with a log-on the Core accepted counts. A client that is Created,
  ''' Closing or Faulted, or whose log-on was refused, reads as disconnected.
  ''' </summary>
  Public ReadOnly Property IsConnected() As Boolean
    Get
      Return ((mCoreClient IsNot Nothing) AndAlso (mCoreClient.State = CommunicationState.Opened) AndAlso LoggedInToCore())
    End Get
  End Property

  Public ReadOnly Property TagObservationCount() As Integer
    Get
      ' Counts only items already persisted; items still in the in-memory queue are not included.
      Return mTagObservationStore.TagObservationCount
    End Get
  End Property

  Public ReadOnly Property RunVerifyObservationCount() As Integer
    Get
      Return mRunVerifyObservationStore.ObservationCount
    End Get
  End Property

  Public ReadOnly Property UpTime() As TimeSpan
    Get
      ' FirstUseDateTime is set when ThreadMain starts and holds DateTime.MinValue before then.
      Return DateTime.Now - FirstUseDateTime
    End Get
  End Property

  Public ReadOnly Property LastErrorCode() As ErrorCode
    Get
      Return mLastErrorCode
    End Get
  End Property

  Public ReadOnly Property LastErrorMessage() As String
    Get
      Return mLastErrorMessage
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "PRITAVIK Client Control"
    End Get
  End Property

  ''' <summary>
  ''' Queues a clone, so the caller may reuse its object; the log line reports the queue count when
  ''' an item is dropped.
  ''' </summary>
  Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
    If Not Me.TagObservationsIn.IsFull Then
      Me.TagObservationsIn.Enqueue(TagObs.Clone)
      Return True
    Else
      AppLogger.LogMsgUncond(LogLevel.High, "TagObservation Queue is full - Observation dropped. Queue Count: " & TagObservationsIn.Count.ToString)
      Return False
    End If
  End Function

  ''' <summary>
  ''' Unlike LogTagObservation, the item is queued without Clone.
  ''' </summary>
  Public Function LogRunVerification(ByVal RunVer As RunVerification) As Boolean
    If Not Me.RunVerOut.IsFull Then
      Me.RunVerOut.Enqueue(RunVer)
      Return True
    Else
      AppLogger.LogMsgUncond(LogLevel.High, "RunVersIn Queue is full - Observation dropped. Queue Count: " & Me.RunVerOut.Count.ToString)
      Return False
    End If
  End Function

  ''' <summary>
  ''' Only updates the shared status and signals the worker, which sends it on its next connected
  ''' pass.
  ''' </summary>
  Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderIsOnline As Boolean)
    mStationStatus.IsEnabled = IsEnabled
    mStationStatus.IsRunning = IsRunning
    mStationStatus.ReaderIsOnLine = ReaderIsOnline
    manual_WakeThreadEvent.Set()
  End Sub

  ''' <summary>
  ''' Each lookup forwards to the lookup manager. Without one it returns False and leaves the ByRef
  ''' arguments as they were.
  ''' </summary>
  Public Function LookupRFIDRecord(ByVal RunNumber As String, ByRef PRITAVIKRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupCWSRFIDRecord(RunNumber, PRITAVIKRecord, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Same as LookupRFIDRecord, but fills a list for one run number.
  ''' </summary>
  Public Function LookupMultiRFIDRecord(ByVal RunNumber As String, ByRef items As List(Of CWSRFIDRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupMultiCWSRFIDRecord(RunNumber, items, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function

  Public Function LookupRFIDRecordByMasterRunNumber(ByVal MasterRunNumber As String, ByRef PRITAVIKRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupCWSRFIDRecordByMasterRunNumber(MasterRunNumber, PRITAVIKRecord, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function

  Public Function LookupCWSRFIDRecordByManufacturingNumber(ByVal ManufacturingNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupCWSRFIDRecordByManufacturingNumber(ManufacturingNumber, RFIDRecord, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function

  Public Function LookupCWSRFIDRecordByXRefNumber(ByVal XRefNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupCWSRFIDRecordByXRefNumber(XRefNumber, RFIDRecord, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function

  Public Function LookupUser(ByVal EmployeeNumber As String, ByRef User As PRITAVIKUser, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
    If mPRITAVIKRfidRecordLookupManager IsNot Nothing Then
      Return mPRITAVIKRfidRecordLookupManager.LookupUser(EmployeeNumber, User, RetrievedFromHost, LocalCopyTimestamp)
    Else
      Return False
    End If
  End Function


  ''' <summary>
  ''' Each pass waits up to 10 ms for shutdown, rebuilds the client if asked, then either stores
  ''' queued items and tries a log-on or sends items and runs the bulk copy, then blocks on WaitAny.
  ''' </summary>
  Protected Overrides Sub ThreadMain()
    Dim ObservationCountSent As Integer
    Dim WaitHandles As System.Threading.WaitHandle()
    Dim TimeOutPeriod As Integer
    Dim ShutDownNow As Boolean
    Dim IsConnectedBefore As Boolean
    Dim ConnectionStopWatch As Stopwatch
    Dim NextBulkCopyDateTime As DateTime

    FirstUseDateTime = DateTime.Now
    LastUseDateTime = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))
    'Init and open the store
    mTagObservationStore.Open()
    mRunVerifyObservationStore.Open()

    'Create an array of WaitHandles
    ObservationCountSent = 0
    ' WaitAny's index is not used; any of these handles, including a non-empty queue, simply
    ' starts the next pass early.
    WaitHandles = New System.Threading.WaitHandle() {manual_WakeThreadEvent,
                                                     Me.TagObservationsIn.WaitDequeue,
                                                     Me.RunVerOut.WaitDequeue,
                                                     manual_RestartTracker,
                                                     Me.ShutdownEvent}
    ShutDownNow = False
    IsConnectedBefore = False

    'Create stopwatch to track connection attempts frequency
    ConnectionStopWatch = New Stopwatch
    ' Set to 15 s after the first connected pass and not set back, even after the connection is
    ' lost.
    TimeOutPeriod = MAXWAIT_COREDOWN

    ' The first bulk copy waits at least 30 s after the thread starts.
    NextBulkCopyDateTime = DateTime.Now.AddSeconds(30)

    ' One millisecond, so the first log-on is tried almost as soon as the client exists.
    mMaxWaitAfterConnectionError = 1

    ConnectionStopWatch.Start()

    'Thread's main loop
    Do
      Try
        'Check if the thread needs to be shutdown...
        If Me.ShutdownEvent.WaitOne(10, False) Then
          'Shutdown received
          ShutDownNow = True
        Else
          'Check if a restart is requested
          If manual_RestartTracker.WaitOne(0, False) Then
            'Terminate the current client and recreate a new connection
            Terminate_mCoreClient()
            manual_RestartTracker.Reset()
            ' Listeners hear False on every rebuild, including the first one, before any
            ' connection existed.
            RaiseEvent ConnectionStatusChanged(Me, False)

            If EndPointAddress Is Nothing Then
              mCoreClient = New CoreClient(RegisteredEndPointName)
            Else
              mCoreClient = New CoreClient(RegisteredEndPointName, EndPointAddress)
            End If

            ' Restarts the delay count; with the 1 ms starting delay, the log-on follows on the
            ' next pass.
            ConnectionStopWatch = Stopwatch.StartNew
          End If

          ' Not logged on: up to 26 items of each queue go into the stores, so callers' queues do
          ' not fill while the Core is down.
          If Not IsConnected Then
            'Check stopwatch to avoid to connect too frequently to the Core
            Me.Dequeue_TagobservationsIn(25)
            Me.Dequeue_RunVerOut(25)
            ' Runs once per lost connection; restarting the stopwatch makes the next log-on wait
            ' out the current delay.
            If IsConnectedBefore Then
              ConnectionStopWatch = Stopwatch.StartNew
              RaiseEvent ConnectionStatusChanged(Me, False)
              IsConnectedBefore = False
            End If

            ' For example, after NotAuthorized the delay is 60000, so no log-on is tried until the
            ' stopwatch passes 60 s.
            If ConnectionStopWatch.ElapsedMilliseconds > mMaxWaitAfterConnectionError Then
              ConnectionStopWatch.Reset()
              ' False means the call threw; Login has already signaled a rebuild, so the next pass
              ' builds a fresh client.
              If Not Login() Then
                ConnectionStopWatch = Stopwatch.StartNew
              Else
                If AuthResponse.IsError Then
                  'Wake up after a delay
                  Select Case AuthResponse.ErrCode
                    Case ErrorCode.NotAuthorized, ErrorCode.StationNotRegistered
                      mMaxWaitAfterConnectionError = MAXWAIT_INVALID_CREDENTIALS
                    Case ErrorCode.InvalidActivationKey
                      mMaxWaitAfterConnectionError = MAXWAIT_INVALID_ACTIVATIONKEY
                    Case ErrorCode.DatabaseError
                      mMaxWaitAfterConnectionError = MAXWAIT_COREDOWN
                    Case ErrorCode.ServerFault
                      mMaxWaitAfterConnectionError = MAXWAIT_COREDOWN
                  End Select
                  ConnectionStopWatch = Stopwatch.StartNew
                Else
                  IsConnectedBefore = True
                  ' Setting the wake event makes the first connected pass send the station status.
                  Me.manual_WakeThreadEvent.Set()
                  'Connected now
                  RaiseEvent ConnectionStatusChanged(Me, True)
                End If
              End If
            End If
          Else
            'Check is Core credential are valid and if Station is running
            If Me.manual_WakeThreadEvent.WaitOne(0, False) Then
              Me.manual_WakeThreadEvent.Reset()
              SetNewStationStatus()
            End If

            'First the old observation logged but not sent
            If Not (mTagObservationStore.IsEmpty) Then
              Me.Dequeue_TagobservationsIn(25)
              Dim ObsIndex As Integer = 0
              Dim ObsRecord As TagObservation = Nothing
              Dim i = 0
              While Not mTagObservationStore.IsEmpty AndAlso i <= 25
                i += 1
                If mTagObservationStore.GetOldest(ObsIndex, ObsRecord) Then
                  ' An error answer leaves the record in the store, and the same oldest record is
                  ' tried again within the 26-try limit. A thrown call goes to the Catch below.
                  If Not mCoreClient.LogTagObservation(ObsRecord).IsError Then
                    mTagObservationStore.DeleteTagObservation(ObsIndex)
                    RaiseEvent TagObservationSent(Me, mTagObservationStore.TagObservationCount)
                  End If
                End If
              End While
            Else
              Dim i = 0
              ' Peek, then Dequeue only after the Core accepts, so a refused item stays at the
              ' head and is retried.
              While Not TagObservationsIn.IsEmpty AndAlso i <= 25
                i += 1
                If Not mCoreClient.LogTagObservation(TagObservationsIn.Peek).IsError Then
                  TagObservationsIn.Dequeue()
                  RaiseEvent TagObservationSent(Me, mTagObservationStore.TagObservationCount)
                End If
              End While
            End If

            ' Same order for run verifications: stored records first, then the queue.
            If Not (mRunVerifyObservationStore.IsEmpty) Then
              'Send the old runverification record
              Me.Dequeue_RunVerOut(25)
              Dim ObsIndex As Integer = 0
              Dim ObsRecord As RunVerification = Nothing
              Dim i = 0
              While Not mRunVerifyObservationStore.IsEmpty AndAlso i <= 25
                i += 1
                If mRunVerifyObservationStore.GetOldest(ObsIndex, ObsRecord) Then
                  If Not mCoreClient.SendRunVerification(ObsRecord).IsError Then
                    mRunVerifyObservationStore.DeleteObservation(ObsIndex)
                    RaiseEvent RunVerifyObservationSent(Me, mRunVerifyObservationStore.ObservationCount)
                  End If
                End If
              End While
            Else
              Dim i = 0
              While Not RunVerOut.IsEmpty AndAlso i <= 25
                i += 1
                If Not mCoreClient.SendRunVerification(RunVerOut.Peek).IsError Then
                  RunVerOut.Dequeue()
                  RaiseEvent RunVerifyObservationSent(Me, mRunVerifyObservationStore.ObservationCount)
                End If
              End While
            End If

            ' Runs only while logged on. A success waits 1 h; a failure retries after 10 min, and
            ' the fifth failure in a row waits 1 h. For example, failures at 0, 10, 20, 30 and 40
            ' min set the next try at 1 h 40 min.
            If (Not (mPRITAVIKRfidRecordLookupManager Is Nothing)) And (DateTime.Compare(DateTime.Now, NextBulkCopyDateTime) >= 0) Then
              If mPRITAVIKRfidRecordLookupManager.CopyHostTableBulk() Then
                NextBulkCopyDateTime = DateTime.Now.AddHours(1)
                AppLogger.LogMsg(LogLevel.High, "CopyHostTableBulk Executed after {0} attempts. NextTime will be at {1}.", mConsecutiveFailedAttempts.ToString, NextBulkCopyDateTime.ToString)
                mConsecutiveFailedAttempts = 0
              Else
                mConsecutiveFailedAttempts += 1
                If mConsecutiveFailedAttempts > mMaxConnectionAttempts Then
                  NextBulkCopyDateTime = DateTime.Now.AddHours(1)
                  AppLogger.LogMsg(LogLevel.Medium, "CopyHostTableBulk Failed after {0} attempts. NextTime will be at {1}.", mConsecutiveFailedAttempts.ToString, NextBulkCopyDateTime.ToString)
                  mConsecutiveFailedAttempts = 0
                Else
                  NextBulkCopyDateTime = DateTime.Now.AddMinutes(10)
                End If
              End If
            End If

            ' After the first connected pass, the idle wait grows from 5 s to 15 s.
            TimeOutPeriod = MAXWAIT_SEND_OBSERVATION
          End If

          ' A timeout while logged on re-sends the status, so an idle station still reports at
          ' least every 15 s.
          Select Case System.Threading.WaitHandle.WaitAny(WaitHandles, TimeOutPeriod, False)
            Case System.Threading.WaitHandle.WaitTimeout
              If IsConnected Then
                SetNewStationStatus()
              End If
            Case Else
              'Event signaled - Doing nothing
          End Select
        End If
      Catch ex As Exception
        ' Exceptions never end the loop; only the shutdown event does.
        AppLogger.LogMsg(LogLevel.Error, "Error in client thread: {0}", ex)
        ' A call that failed for want of the Core rebuilds the client: until it logs on again the
        ' items go to the stores.
        If TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException Then manual_RestartTracker.Set()
      End Try
    Loop While Not ShutDownNow

    ' On shutdown, logs off if still logged on, then closes the client.
    Terminate_mCoreClient()
  End Sub

  ''' <summary>
  ''' True only when the last log-on answer carries no error.
  ''' </summary>
  Private Function LoggedInToCore() As Boolean
    Dim Result As Boolean 'SyncLock is used to avoid problem related to the status change of the client connection
    SyncLock AuthResponse
      Result = ((AuthResponse IsNot Nothing) AndAlso (Not AuthResponse.IsError))
    End SyncLock
    Return Result
  End Function

  ''' <summary>
  ''' Takes the code and message from any Core answer, including one without an error.
  ''' </summary>
  Private Sub Set_LastErrorCode(ByVal message As CoreMessage)
    mLastErrorCode = message.ErrCode
    mLastErrorMessage = message.ErrMsg
  End Sub

  ''' <summary>
  ''' A Faulted client is aborted, because Close would throw on it; otherwise it logs off if logged
  ''' on, then closes, and any exception leads to Abort. mCoreClient always ends as Nothing, so
  ''' IsConnected reads False afterwards.
  ''' </summary>
  Private Sub Terminate_mCoreClient()
    Try
      If (mCoreClient IsNot Nothing) Then
        Select Case mCoreClient.State
          Case CommunicationState.Faulted
            mCoreClient.Abort()
          Case Else
            If IsConnected Then
              Call mCoreClient.StationLogOff()
            End If
            mCoreClient.Close()
        End Select
      End If
    Catch ex As Exception
      mCoreClient.Abort()
    Finally
      mCoreClient = Nothing
    End Try
    LastStationID = Nothing
  End Sub

  ''' <summary>
  ''' The count is checked before it is incremented, so MaxItem 25 moves up to 26 items; returns the
  ''' number moved.
  ''' </summary>
  Private Function Dequeue_TagobservationsIn(ByVal MaxItem As Integer) As Integer
    Dim counter = 0
    While (Not Me.TagObservationsIn.IsEmpty) AndAlso (counter <= MaxItem)
      counter += 1
      mTagObservationStore.Append(Me.TagObservationsIn.Dequeue)
      RaiseEvent TagObservationStored(Me, mTagObservationStore.TagObservationCount)
    End While
    Return counter
  End Function

  ''' <summary>
  ''' Same as Dequeue_TagobservationsIn, for run verifications.
  ''' </summary>
  Private Function Dequeue_RunVerOut(ByVal MaxItem As Integer) As Integer
    Dim counter = 0
    While (Not Me.RunVerOut.IsEmpty) AndAlso (counter <= MaxItem)
      counter += 1
      mRunVerifyObservationStore.Append(Me.RunVerOut.Dequeue)
      RaiseEvent RunVerifyObservationStored(Me, mRunVerifyObservationStore.ObservationCount)
    End While
    Return counter
  End Function

  ''' <summary>
  ''' Returns True when the Core answered, also with an error (AuthResponse holds it), and False
  ''' when the call throws. The last error code and message are updated either way.
  ''' </summary>
  Private Function Login() As Boolean
    Dim Result As Boolean
    Dim PreviousErrorCode As ErrorCode

    Result = False

    Try
      PreviousErrorCode = AuthResponse.ErrCode
      SyncLock AuthResponse
        AuthResponse = Me.mCoreClient.StationLogOn()
        Result = True
        Set_LastErrorCode(AuthResponse)
      End SyncLock
    Catch ex As Exception
      mLastErrorCode = ErrorCode.NoResponse
      mLastErrorMessage = ex.Message
      ' A log-on that throws signals a rebuild, so the next pass builds a new client.
      manual_RestartTracker.Set()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' The uptime is refreshed before each send and the Core's answer is ignored; an exception
  ''' signals a rebuild instead of reaching ThreadMain.
  ''' </summary>
  Private Sub SetNewStationStatus()
    Try
      Me.mStationStatus.UpTime = UpTime
      Me.mCoreClient.SetStationStatus(Me.mStationStatus)
    Catch ex As Exception
      manual_RestartTracker.Set()
    End Try
  End Sub

End Class
