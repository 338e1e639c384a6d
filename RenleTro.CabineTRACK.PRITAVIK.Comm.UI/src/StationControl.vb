Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports System.Xml

''' <summary>
''' The StationControl object manages all aspects of communication between the local (host) station controller
''' connection which is the Central Command Station (CCS) and a remote station controller. The remote station
''' controller can be the Master Station (MS) and/or an Auxiliary Station (AS)
''' </summary>
Public Class StationControl
    Inherits ThreadManager

    Private Const DEFAULT_TIMEOUT_MS As Integer = 10000
    ''' <summary>
    ''' ThreadMain waits this long for data or shutdown. Three timeouts in a row while
    ''' connected, with no message processed, shut the channel down: 3 × 30000 ms = 90 s of
    ''' silence.
    ''' </summary>
    Protected Const WAKEUP_INTERVAL_MS As Integer = 30000

    Protected mName As String                           ' name of this station control instance
    Protected mStnMaster As StationMaster               ' remote station configuration info
    Protected mStnStatus As StationStatus               ' current remote station status info
    Protected mStnComm As StationComm                   ' communication channel to remote station
    Protected mRxDataQueue As BlockingQueue(Of String)  ' queue for incoming data from remote station
    Protected mDataQueue As BlockingQueue(Of Object)    ' queue for outgoing data to main application

    ''' <summary>
    ''' Creates the control for one station link. The comm's events are hooked here; ThreadMain
    ''' starts the comm. Messages found in the station's data go to DataQueue.
    ''' </summary>
    Public Sub New(StnComm As StationComm, StnMaster As StationMaster, DataQueue As BlockingQueue(Of Object))
        MyBase.New()
        mStnMaster = StnMaster
        mName = StnMaster.Name
        mStnStatus = New StationStatus
        mRxDataQueue = New BlockingQueue(Of String)(RX_QUEUE_SIZE)
        mDataQueue = DataQueue
        mStnComm = StnComm
        If mStnComm IsNot Nothing Then
            AddHandler mStnComm.ConnectionClosed, AddressOf mStnComm_ConnectionClosed
            AddHandler mStnComm.DataReceived, AddressOf mStnComm_DataReceived
        End If
    End Sub

    ''' <summary>Capacity of the queue of messages received from the station.</summary>
    Protected Const RX_QUEUE_SIZE As Integer = 1000

    ''' <summary>
    ''' This property retrieves the station name from the station configuration.
    ''' </summary>
    Public ReadOnly Property StationName As String
        Get
            Return mStnMaster.Name
        End Get
    End Property

    ''' <summary>
    ''' This property retrieves the station master information.
    ''' </summary>
    Public ReadOnly Property StnMaster As StationMaster
        Get
            Return mStnMaster
        End Get
    End Property

    ''' <summary>
    ''' This property retrieves the current station status.
    ''' </summary>
    Public ReadOnly Property Status As StationStatus
        Get
            Return mStnStatus
        End Get
    End Property

    ''' <summary>
    ''' This property returns the configured name for this station control instance.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' This method is the only way to trigger a station status change.
    ''' </summary>
    ''' <param name="NewStatus">The current station status.</param>
    Public Sub SetStationStatus(NewStatus As StationStatus)
        OnStationStatusUpdate(NewStatus)
    End Sub

    ''' <summary>
    ''' This method is the only way to trigger a communication state change.
    ''' </summary>
    ''' <param name="StnComm">The station communication object. Specifying
    ''' Nothing will close the communication channel.</param>
    Public Sub SetStationComm(StnComm As StationComm)

        ' only update if the communication channel has changed
        If Not Equals(mStnComm, StnComm) Then
            ' Stop using the old station communication channel
            If mStnComm IsNot Nothing Then
                ' disconnect from the communication channel events
                RemoveHandler mStnComm.ConnectionClosed, AddressOf mStnComm_ConnectionClosed
                RemoveHandler mStnComm.DataReceived, AddressOf mStnComm_DataReceived
                ' shutdown the communication channel
                mStnComm.Shutdown()
            End If
            ' Start using the new communication channel, if specified
            mStnComm = StnComm
            ' make sure the communication channel is present
            If mStnComm IsNot Nothing Then
                ' connect to the incoming communication channel events
                AddHandler mStnComm.ConnectionClosed, AddressOf mStnComm_ConnectionClosed
                AddHandler mStnComm.DataReceived, AddressOf mStnComm_DataReceived
                ' start the new communication channel
                mStnComm.Start()
            End If
        End If

    End Sub

    ''' <summary>
    ''' This method is the only way to update the station master configuration.
    ''' </summary>
    ''' <param name="StnMaster">The station master configuration.</param>
    Public Sub UpdateStationMaster(StnMaster As StationMaster)
        mStnMaster = StnMaster
    End Sub

    ''' <summary>
    ''' Worker loop. It drains the inbound queue, then checks for shutdown, then waits. The
    ''' remote station is reported offline when the channel is missing, disconnected or silent
    ''' for too long.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        ' WaitAny's result is checked only for a timeout. Either handle being signaled just
        ' starts another pass, and that pass drains the queue and rechecks shutdown.
        Dim WaitHandles(1) As System.Threading.WaitHandle  ' array of local wait handles
        WaitHandles(0) = ShutdownEvent
        WaitHandles(1) = mRxDataQueue.WaitDequeue
        Dim Shutdown As Boolean = False
        ' Counts consecutive wake-up timeouts while the channel reports connected. Any
        ' processed message resets it to 0.
        Dim NoDataCtr As Integer = 0

        ' start the communications channel
        If mStnComm IsNot Nothing Then
            mStnComm.Start()
        End If

        Do
            ' The Try sits inside the loop, so one failing message or status update is logged
            ' and the thread keeps running.
            Try

                ' process any messages received from the remote station
                Do While Not mRxDataQueue.IsEmpty
                    ' send the received message to the transaction handler
                    ProcessStationMessage(mRxDataQueue.Dequeue)
                    ' assume we have communications if we get a message
                    NoDataCtr = 0
                Loop

                ' check for thread shutdown event
                If ShutdownEvent.WaitOne(0, False) Then
                    ' The queue has already been drained on this pass, so messages queued
                    ' before this check are processed before the loop ends.
                    Shutdown = True
                Else
                    ' wait for a message to be enqueued for processing or a shutdown event or a timeout
                    Select Case System.Threading.WaitHandle.WaitAny(WaitHandles, WAKEUP_INTERVAL_MS, False)
                        Case System.Threading.WaitHandle.WaitTimeout
                            If mStnComm IsNot Nothing Then
                                If Not mStnComm.IsConnected Then
                                    ' Repeated each wake-up while disconnected.
                                    ' OnStationStatusUpdate queues an event only when a state
                                    ' actually changes, so the host gets one offline notice,
                                    ' not one every 30 s.
                                    mStnComm_ConnectionClosed(Nothing)
                                Else
                                    NoDataCtr += 1
                                    ' The channel says it is connected but has delivered
                                    ' nothing for three intervals, so close it and report the
                                    ' station offline.
                                    If NoDataCtr >= 3 Then
                                        mStnComm.Shutdown()
                                        mStnComm_ConnectionClosed(Nothing)
                                    End If
                                End If
                            Else
                                mStnComm_ConnectionClosed(Nothing)
                            End If
                    End Select
                End If

            Catch ex As Exception
                ' Exceptions are logged and the loop continues. Only the shutdown event ends
                ' this thread.
                AppLogger.LogMsg(LogLevel.Error, "Exception: {0}", ex)
            End Try
        Loop While Not Shutdown

        ' shutdown the communications channel
        If mStnComm IsNot Nothing Then
            mStnComm.Shutdown()
        End If

    End Sub

    ''' <summary>
    ''' This subroutine receives notifications of closed connection events from the communications object
    ''' to the remote station computer. It sends a station status change notice of communication LOSS to the Command Station.
    ''' </summary>
    ''' <param name="sender">The StationComm object sending the notification.</param>
    Protected Sub mStnComm_ConnectionClosed(sender As StationComm)

        ' build a simulated station offline status
        Dim StnStatus As New StationStatus
        ' The current status is copied so that only IsOnLine differs. The resulting event then
        ' reports the loss of communication and not spurious changes to the other flags. The
        ' copy and the update hold the status's lock as one step, so a status the worker thread
        ' applies meanwhile is not overwritten with the older flags.
        SyncLock mStnStatus
            StnStatus.Copy(mStnStatus)
            StnStatus.IsOnLine = False
            OnStationStatusUpdate(StnStatus)
        End SyncLock

    End Sub

    ''' <summary>
    ''' This subroutine handles incoming data received from the communications object
    ''' to the remote station computer.
    ''' </summary>
    ''' <param name="sender">The StationComm object sending the notification.</param>
    ''' <param name="Data">The data received.</param>
    Protected Sub mStnComm_DataReceived(sender As StationComm, Data As String)
        ' Only queues the raw text. Parsing and status handling happen in ThreadMain, which
        ' keeps them on one thread.
        If mRxDataQueue IsNot Nothing Then
            If Not mRxDataQueue.TryEnqueue(Data) Then
                ' log that the enqueue failed
                AppLogger.LogMsg(LogLevel.Error, "Fail to enqueue inbound data.")
            End If
        Else
            ' log queue object
            AppLogger.LogMsg(LogLevel.Error, "Inbound data queue missing.")
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the root element name, which is CoreMessage.TagName followed by the
    ''' message type's tag. Any parse or deserialize failure is logged and the message is
    ''' dropped.
    ''' </summary>
    Protected Sub ProcessStationMessage(XmlMsg As String)

        ' Captured before parsing and used as the arrival time for disarm observations built
        ' from tag data.
        Dim MsgTime As DateTime = DateTime.Now

        If Not XmlMsg Is Nothing Then
            Try
                ' Create the XML document containing the message.
                Dim XmlDoc As New XmlDocument
                ' load the message into an XML document
                XmlDoc.LoadXml(XmlMsg)
                ' extract message name
                Select Case XmlDoc.DocumentElement.Name
                    ' An explicit offline message is handled the same way as a closed
                    ' connection.
                    Case CoreMessage.TagName & StationStatus.TagOffline

                        mStnComm_ConnectionClosed(Nothing)

                    Case CoreMessage.TagName & StationStatus.TagName

                        ' build a station status object from the message
                        Dim StnStatus As StationStatus = BuildStationStatus(XmlDoc)
                        ' BuildStationStatus returns Nothing on a parse failure, and
                        ' OnStationStatusUpdate ignores Nothing, so a bad status message
                        ' changes nothing.
                        OnStationStatusUpdate(StnStatus)

                    Case CoreMessage.TagName & TagObservation.TagName

                        Dim TagObs As TagObservation = TagObservation.Deserialize(XmlMsg)
                        ' A blank reason code defaults to "1". Disarm observations below
                        ' always get "9" instead.
                        If Char.IsWhiteSpace(TagObs.RsnCode) Then TagObs.RsnCode = "1"c
                        ' The locally configured alias, or else the configured name, replaces
                        ' any station name in the message.
                        If Not String.IsNullOrEmpty(mStnMaster.StationAlias) Then
                            TagObs.StationName = mStnMaster.StationAlias
                        Else
                            TagObs.StationName = mStnMaster.Name
                        End If
                        OnTagObservation(TagObs)

                    Case CoreMessage.TagName & RunVerification.TagName

                        Dim RunVer As RunVerification = RunVerification.Deserialize(XmlMsg)
                        OnRunVerification(RunVer)

                    Case CoreMessage.TagName & TagObservation.TagDisarmName

                        ' The station name read from the message inside the builder is always
                        ' overwritten below by the local alias or name.
                        Dim TagObs As TagObservation = BuildTagObservationFromTagData(MsgTime, XmlDoc)
                        TagObs.RsnCode = "9"c
                        If Not String.IsNullOrEmpty(mStnMaster.StationAlias) Then
                            TagObs.StationName = mStnMaster.StationAlias
                        Else
                            TagObs.StationName = mStnMaster.Name
                        End If
                        OnTagObservation(TagObs)

                    Case Else
                        ' received unknown message
                        AppLogger.LogMsg(LogLevel.Warning, "Received an unknown message [{0}].", XmlDoc.DocumentElement.Name)
                End Select

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Exception parsing station message: {0}", ex)
            End Try
        Else
            ' log queue object
            AppLogger.LogMsg(LogLevel.Warning, "Empty message received.")
        End If
    End Sub

    ''' <summary>
    ''' This method receives new/updated station status information and examines it for
    ''' any changes from the current configuration settings. Any status changes from the
    ''' current status are bundled into a status change message and sent to a message
    ''' queue for consumption by higher level code.
    ''' </summary>
    Protected Sub OnStationStatusUpdate(NewStnStatus As StationStatus)
        If NewStnStatus IsNot Nothing Then

            ' The event is constructed before the copy below, while mStnStatus still holds the
            ' previous status. Copying first would leave nothing to compare against.
            Dim StnStatusEvent As StationStatusEvent
            SyncLock mStnStatus
                StnStatusEvent = New StationStatusEvent(mStnMaster, mStnStatus, NewStnStatus)
                ' update the current status
                mStnStatus.Copy(NewStnStatus)      ' done here to ensure the thread sees this new status
            End SyncLock
            ' stations status changed?
            If StnStatusEvent.AnyStateChanges Then OnStationStatusChanged(StnStatusEvent)

        End If
    End Sub

    ''' <summary>
    ''' This method is the new enqueuing of station status change events so they can be
    ''' processed by higher level code.
    ''' </summary>
    Protected Sub OnStationStatusChanged(StnStatusEvent As StationStatusEvent)

        If StnStatusEvent IsNot Nothing Then
            ' A failed or missing queue drops the event after logging. There is no retry.
            If mDataQueue IsNot Nothing Then
                ' enqueue the station status event for processing
                If Not mDataQueue.TryEnqueue(StnStatusEvent) Then
                    ' log that the enqueue failed
                    AppLogger.LogMsg(LogLevel.Warning, "Fail to enqueue station status event.")
                End If
            Else
                ' log queue object
                AppLogger.LogMsg(LogLevel.Warning, "Station status event dropped.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' This method is the new passing of new tag data observations to higher level code.
    ''' </summary>
    Protected Sub OnTagObservation(TagObs As TagObservation)
        If TagObs IsNot Nothing Then
            If mDataQueue IsNot Nothing Then
                ' enqueue the tag observations for processing
                If Not mDataQueue.TryEnqueue(TagObs) Then
                    ' log that the enqueue failed, dropping the current observation list
                    AppLogger.LogMsg(LogLevel.Warning, "Failed to enqueue tag observation event: {0}", TagObs)
                End If
            Else
                ' no host event queue present, dropping the current tag observation
                AppLogger.LogMsg(LogLevel.Warning, "Tag observation message queue missing, dropping event: {0}", TagObs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This method is the new passing of new run verification message to higher level code.
    ''' </summary>
    Protected Sub OnRunVerification(RunVer As RunVerification)
        If RunVer IsNot Nothing Then
            If mDataQueue IsNot Nothing Then
                ' enqueue the run verification message for processing
                If Not mDataQueue.TryEnqueue(RunVer) Then
                    ' log that the enqueue failed, dropping the current message
                    AppLogger.LogMsg(LogLevel.Warning, "Failed to enqueue run verification message: {0}", RunVer)
                End If
            Else
                ' no host event queue present, dropping the current message
                AppLogger.LogMsg(LogLevel.Warning, "Run verification message queue missing, dropping event: {0}", RunVer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This method takes station status XML data and builds a StationStatus collection object.
    ''' </summary>
    ''' <param name="XmlDoc">The XML document containing the status message data.</param>
    Protected Function BuildStationStatus(XmlDoc As XmlDocument) As StationStatus

        If XmlDoc Is Nothing Then Return Nothing

        ' Any conversion failure discards the whole status and returns Nothing, not a partial
        ' result.
        Try

            ' create an uninitialized station status object
            Dim StnStatus As New StationStatus
            ' note that to be processed at all, the station must still be on line since
            ' the sending station didn't generate a disconnect notice
            StnStatus.IsOnLine = mStnComm.IsConnected

            ' get a reference to a status element node
            Dim ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagStnUpTime)
            ' An element missing from the message leaves the StationStatus constructor's
            ' default in place, not the previous value. That default is then copied over the
            ' current status.
            If ElementNode IsNot Nothing Then
                ' parse the up-time value from the node's contents
                Try
                    ' Uses the d.hh:mm:ss form, e.g. "1.02:03:04" is 1 day 2 h 3 min 4 s.
                    ' Unparsable text yields one day rather than failing the status.
                    StnStatus.UpTime = TimeSpan.Parse(ElementNode.InnerText)
                Catch exTimeSpan As Exception
                    ' time-span error; can't get up-time
                    StnStatus.UpTime = TimeSpan.FromDays(1)
                End Try
            End If

            ' get a reference to a status element node
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagStnIsEnabled)
            ' CBool accepts "True"/"False" in any case and numeric text ("0" is False, other
            ' numbers True). Any other text throws, and the status is discarded.
            If ElementNode IsNot Nothing Then
                ' parse the enabled state value from the node's contents
                StnStatus.IsEnabled = CBool(ElementNode.InnerText)
            End If

            ' get a reference to a status element node
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagStnIsRunning)
            If ElementNode IsNot Nothing Then
                ' parse the running state value from the node's contents
                StnStatus.IsRunning = CBool(ElementNode.InnerText)
            End If

            ' get a reference to a status element node
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagReaderIsOnLine)
            If ElementNode IsNot Nothing Then
                ' parse the reader on-line state value from the node's contents
                StnStatus.ReaderIsOnLine = CBool(ElementNode.InnerText)
            End If

            Return StnStatus

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception parsing station status: {0}", ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' This method takes the XML representation of a tag observed message and converts it into
    ''' a TagObservation object for processing. Additional data is automatically added as appropriate.
    ''' </summary>
    ''' <param name="Timestamp">The date/time of the tag observation message.</param>
    ''' <param name="XmlDoc">The XML document containing the tag observation message.</param>
    ''' <returns>Returns a TagObservation object.</returns>
    Protected Function BuildTagObservationFromTagData(Timestamp As Date, XmlDoc As XmlDocument) As TagObservation

        If XmlDoc Is Nothing Then Return Nothing

        Try

            ' create a new tag observation object
            Dim TagObs As New TagObservation

            ' try to find the time delta between the current control station and the 
            ' remote station's message
            Dim ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagObsTimeDelta)
            ' The delta is in seconds, written with a decimal point whatever the culture. Example:
            ' arrival 10:00:05.0 with delta 2.5 gives 10:00:02.5. A negative delta moves the
            ' time forward.
            If ElementNode IsNot Nothing Then
                ' get the time delta
                Dim dtime As Double = Double.Parse(ElementNode.InnerText, Globalization.CultureInfo.InvariantCulture)
                ' push back the transmission time off the message time 
                TagObs.Timestamp = Timestamp.AddSeconds(-dtime)
            Else
                ' set the timestamp to the arrival time of the message
                TagObs.Timestamp = Timestamp
            End If

            ' try to retrieve the EPC of the tag that was observed
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagObsEpc)
            If ElementNode IsNot Nothing Then
                TagObs.EPCData = ElementNode.InnerText
            End If

            ' retrieve the station name as configured on the remote station 
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagStnName)
            If ElementNode IsNot Nothing Then
                TagObs.StationName = ElementNode.InnerText
            Else
                TagObs.StationName = Common.DefaultStationName
            End If

            ' retrieve the reader id
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagReaderId)
            ' Non-numeric text makes CInt throw, and the observation becomes Nothing. A
            ' missing element or 0 is treated as reader 1, and the same applies to the antenna
            ' below.
            If ElementNode IsNot Nothing Then
                TagObs.ReaderId = CInt(ElementNode.InnerText)
            End If
            ' default the reader id as necessary
            If TagObs.ReaderId = 0 Then TagObs.ReaderId = 1

            ' retrieve the antenna id
            ElementNode = XmlDoc.SelectSingleNode(CoreMessage.TagReaderAntenna)
            If ElementNode IsNot Nothing Then
                TagObs.Antenna = CInt(ElementNode.InnerText)
            End If
            ' default the antenna id as necessary
            If TagObs.Antenna = 0 Then TagObs.Antenna = 1

            ' mark this observation as an arm/disarm observation
            TagObs.ObsType = TagObservation.ObservationType.ArmDisarm
            ' Arm/disarm observations carry no run number.
            TagObs.RunNumber = ""
            TagObs.Warehouse = Common.DefaultWarehouse

            Return TagObs

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception parsing tag observation in BuildObservationListFromTagData: {0}", ex)
        End Try

        Return Nothing

    End Function

End Class
