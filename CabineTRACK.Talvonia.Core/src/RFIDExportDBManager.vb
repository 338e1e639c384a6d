' Moves locally stored RFID tag observations and run verifications into ODBC database tables on a
' background thread. ThreadMain loops until the manager's shutdown signal is set. Each pass makes
' sure the shared connection in the nested DBManager2 is open, asks the local store for batches of
' 100 rows of each kind, writes them in order and flags each local row by its outcome. It then
' waits on the new-observations event or on shutdown, for a delay chosen by how the pass went.
' DBManager2 keeps all connection state in shared fields, raises DBConnectionStateChange when the
' connection opens or closes, and appends copied or failed records to daily log files.
Imports RenleTro.Threading
Imports System.Threading
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports RenleTro.Logger

Namespace CabineTRACK.Talvonia.Core

Public Class RFIDExportDBManager
    Inherits ThreadManager

    Public Overloads Overrides ReadOnly Property Name() As String
        Get
            Return "RFIDExportDBManager"
        End Get
    End Property

#Region "New observations Signal"
    ''' <summary>
    ''' Manual-reset event that starts set, and it stays set until ThreadMain resets it. Starting
    ''' set matters when the connection is closed on the first pass: if the reopen succeeds, nothing
    ''' resets the signal, so the wait returns at once and the next pass loads rows without sitting
    ''' out the 60 s delay.
    ''' </summary>
    Private mWaitForNewObservations As New ManualResetEvent(True)

    ''' <summary>
    ''' Can be called from any thread. If ThreadMain is waiting, the wait ends early; if it is in
    ''' the middle of a pass, the next wait returns at once.
    ''' </summary>
    Public Sub SetNewObservationsAvailable()
        mWaitForNewObservations.Set()
    End Sub
#End Region

    ''' <summary>
    ''' Replaced with a new list by each Retrieve call at the start of a pass, then walked by
    ''' ThreadMain.
    ''' </summary>
    Protected mUnpostedTagObservations As List(Of TagObservation)
    Protected mUnpostedRunVerifyObservations As List(Of RunVerification)

    Protected Overrides Sub ThreadMain()
        ' The order matters only to WaitAny's return index, which is ignored; shutdown is detected
        ' by the poll at the top of the loop instead.
        Dim waitHandles() As WaitHandle = {mWaitForNewObservations, ManagerShutdownSignal}
        Dim shutDownRequested As Boolean = False
        ' Besides being the wait in milliseconds, the value 1 is set by the posting loops to mark
        ' a failed write, and step 5 turns that mark into the real delay.
        Dim NextDBFailedAttemptDelay As Integer = 60000

        Static retryTimer As Date = Date.MinValue
        Static dbRetryDelayHasExpired As Boolean = True

        ' Runs once before the loop; if this first open fails, the loop's closed-connection branch
        ' keeps retrying.
        InitManager()

        Do
            ' A zero timeout polls without blocking. A wait that was ended by the shutdown signal
            ' therefore exits here on the next pass, and ShutdownManager runs after the loop.
            If ManagerShutdownSignal.WaitOne(0, False) Then
                shutDownRequested = True
            Else
                ' While the connection is closed, a pass only tries to reopen it and then waits
                ' with the previous pass's delay, initially 60 s. No rows are loaded. A failed
                ' reopen clears the new-observations signal, else the wait would end at once.
                If (Not DBManager2.IsOpen) Then
                    DBManager2.Open(Singletons.StoragePaths.GetOdbcConnectionString())
                    If Not DBManager2.IsOpen Then mWaitForNewObservations.Reset()
                Else
                    '--------------------
                    ' 1. call  code that populates the two record queues
                    ' The new-observations signal is cleared before the rows are loaded, so a
                    ' signal that comes while they load is kept and ends the wait below.
                    mWaitForNewObservations.Reset()
                    Retrieve100UnpostedTagObservations()
                    Retrieve100UnpostedRunVerifyObservations()

                    '--------------------
                    ' 3. Attempt to send observations from the unposted tag and run ver observation queues to the rfidexportqv and ordtrack_runverifications tables
                    For Each tagObs As TagObservation In mUnpostedTagObservations
                        ' Pallet-item adds go to the pallet-item table, and every other
                        ' observation type goes to the export table; both branches share the same
                        ' flagging and retry rules.
                        If tagObs.ObsType = TagObservation.ObservationType.PalletItemAdd Then
                            ' need to add a palletidscan record
                            Dim tmpPltItmRec As RFIDPalletItemRecord = New RFIDPalletItemRecord(tagObs.Timestamp, tagObs.TagId, tagObs.StationName, tagObs.Warehouse, tagObs.UserId, 0, 0, "")
                            If LogRFIDPalletItem(tmpPltItmRec) Then
                                ' A flag of -1 marks the local row as posted.
                                CabineTRACKCoreService.UpdateRecordFlag(tagObs.RecordId, -1)
                            Else
                                ' PostCode counts failed tries per row and is capped at 10. For
                                ' example, a row at 9 that fails becomes 10 through
                                ' ConfirmRecordUpdate; when it fails again it takes this branch
                                ' and is written with UpdateRecordFlag(…, 10).
                                If tagObs.PostCode >= 10 Then
                                    tagObs.PostCode = 10
                                    CabineTRACKCoreService.UpdateRecordFlag(tagObs.RecordId, tagObs.PostCode)
                                Else
                                    ' IIf evaluates both arms, but inside this Else PostCode is
                                    ' below 10, so the result is always PostCode + 1; for example,
                                    ' 3 becomes 4.
                                    tagObs.PostCode = CInt(IIf(tagObs.PostCode < 10, tagObs.PostCode + 1, 10))
                                    CabineTRACKCoreService.ConfirmRecordUpdate(tagObs.RecordId, tagObs.PostCode)
                                End If
                                ' try again next time
                                NextDBFailedAttemptDelay = 1
                                ' Rows after the failing one are not tried on this pass.
                                Exit For
                            End If
                        Else
                            ' Returns Nothing if conversion fails; LogRFIDExportRecord then
                            ' returns False, so a row that cannot be converted takes the same
                            ' PostCode path as a failed insert.
                            Dim tmpRFIDExpRec As RFIDExportRecord = TryConvertTagObservationToRFIDExportRecord(tagObs)
                            If (LogRFIDExportRecord(tmpRFIDExpRec)) Then
                                CabineTRACKCoreService.UpdateRecordFlag(tagObs.RecordId, -1)
                            Else
                                If (tagObs.PostCode >= 10) Then
                                    tagObs.PostCode = 10 ' lock this unposted db record out of future processing
                                    CabineTRACKCoreService.UpdateRecordFlag(tagObs.RecordId, tagObs.PostCode)
                                Else
                                    ' Same counting as the pallet branch: below 10 it adds one, so
                                    ' 9 becomes 10.
                                    tagObs.PostCode = CInt(IIf(tagObs.PostCode < 10, tagObs.PostCode + 1, 10))
                                    CabineTRACKCoreService.ConfirmRecordUpdate(tagObs.RecordId, tagObs.PostCode)
                                End If
                                ' try again next time
                                NextDBFailedAttemptDelay = 1
                                Exit For
                            End If
                        End If
                    Next

                    '--------------------
                    ' 4. Attempt to process run verification observations
                    For Each RunVer As RunVerification In mUnpostedRunVerifyObservations
                        ' Inserts or updates depending on whether the warehouse and run number
                        ' already exist. Run verifications have no retry counter: a failure only
                        ' stops this loop.
                        If LogRunVerifyObservation(RunVer) Then
                            ' Run verifications are marked with ClearRecordFlag on success, unlike
                            ' tag rows, which get -1.
                            CabineTRACKCoreService.ClearRecordFlag(RunVer.RecordId)
                        Else
                            NextDBFailedAttemptDelay = 1
                            Exit For
                        End If
                    Next

                    '--------------------
                    ' 5. Set up timout
                    If (mUnpostedTagObservations.Count = 0) And (mUnpostedRunVerifyObservations.Count = 0) Then
                        ' The wait is decided here on every pass, after both loops. It is 60 s
                        ' when both batches came back empty, none when rows were loaded and all
                        ' of them went (more may wait), and 7 s after a failed write (the loops
                        ' set 1).
                        NextDBFailedAttemptDelay = 60000
                    ElseIf NextDBFailedAttemptDelay <> 1 Then
                        ' Zero makes the wait below only poll the two handles, so the next pass
                        ' starts at once.
                        NextDBFailedAttemptDelay = 0
                    Else
                        NextDBFailedAttemptDelay = 7000
                    End If
                End If

                '--------------------
                ' 6. Wait
                WaitHandle.WaitAny(waitHandles, NextDBFailedAttemptDelay)
            End If

        Loop Until shutDownRequested

        ' exited loop, shuting down the manager
        ShutdownManager()
    End Sub

    ''' <summary>
    ''' Opens the shared connection with the storage path's ODBC string; a failure is logged by
    ''' TryOpenConnection and shows up as IsOpen = False.
    ''' </summary>
    Protected Sub InitManager()
        DBManager2.Open(Singletons.StoragePaths.GetOdbcConnectionString())
        Log(LogLevel.Information, "RFDIExportDBManager thread manager has initialized")
    End Sub

    ''' <summary>
    ''' Only logs; the shared DBManager2 connection is left as it is.
    ''' </summary>
    Protected Sub ShutdownManager()
        Log(LogLevel.Information, "RFDIExportDBManager thread manager is shutting down")
    End Sub

    Protected Sub Retrieve100UnpostedTagObservations()
        Try
            ' Emptied first so a failed load cannot leave the previous batch in place to be posted
            ' again, nor leave no list for the loop to count.
            mUnpostedTagObservations = New List(Of TagObservation)
            CabineTRACKCoreService.LoadTagObservations(100, mUnpostedTagObservations)
        Catch ex As Exception
            Log(LogLevel.Error, "Issue retrieving unposted tag observations from local db", ex)
        End Try
    End Sub

    ' may not need this method
    ' may not be very useful as we need to pass this record to multiple FW postings
    Protected Function RetrieveNextUnpostedTagObservation() As TagObservation
        Try
            Dim tempObj As TagObservation = Nothing
            Dim Found As Boolean = CabineTRACKCoreService.TryLoadFirstTagObservation(tempObj)
            Return tempObj
        Catch ex As Exception
            Log(LogLevel.Error, "Issue retrieving next unposted tag observation from local db", ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies timestamp, tag id, run number, the type as text and warehouse into the constructor,
    ''' then RsnCode into R2RSN, which the insert writes to RFIDMASKCODE. A Nothing input or a
    ''' throwing constructor gives Nothing.
    ''' </summary>
    Protected Function TryConvertTagObservationToRFIDExportRecord(TagObs As TagObservation) As RFIDExportRecord
        If TagObs Is Nothing Then
            Return Nothing
        Else
            Try
                Dim tmpRec As New RFIDExportRecord(TagObs.Timestamp, TagObs.TagId, TagObs.RunNumber, TagObs.ObsTypeAsString, TagObs.Warehouse)
                tmpRec.R2RSN = TagObs.RsnCode
                Return tmpRec
            Catch ex As Exception
                Log(LogLevel.Error, "Issue trying to convert a tag observation into an RFIDExportRecord instance. | ", ex)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Turns every kind of failure (Nothing input, a False result or an exception) into False, so
    ''' ThreadMain needs only one test.
    ''' </summary>
    Protected Function LogRFIDExportRecord(RFIDExpRec As RFIDExportRecord) As Boolean
        If RFIDExpRec Is Nothing Then
            Return False
        Else
            Try
                Return DBManager2.InsertRFIDExportRecord(RFIDExpRec)
            Catch ex As Exception
                Log(LogLevel.Error, "Issue trying to insert an RFIDExportRecord instance. | ", ex)
                Return False
            End Try
        End If
    End Function


    ''' <summary>
    ''' Same contract as LogRFIDExportRecord, for pallet-item rows.
    ''' </summary>
    Protected Function LogRFIDPalletItem(RFIDRec As RFIDPalletItemRecord) As Boolean
        If RFIDRec Is Nothing Then
            Return False
        Else
            Try
                Return DBManager2.InsertRFIDPalletItemRecord(RFIDRec)
            Catch ex As Exception
                Log(LogLevel.Error, $"Issue trying to insert an RFIDPalletItem record instance. {ex} | ")
                Return False
            End Try
        End If
    End Function

    Protected Sub Retrieve100UnpostedRunVerifyObservations()
        Try
            ' Emptied first for the same reason as the tag batch.
            mUnpostedRunVerifyObservations = New List(Of RunVerification)
            ' The Boolean result is not consulted; ThreadMain uses whatever rows the call left in
            ' the list.
            Dim result As Boolean = CabineTRACKCoreService.LoadRunVerifications(100, mUnpostedRunVerifyObservations)
        Catch ex As Exception
            Log(LogLevel.Error, "Issue retrieving unposted run verif observations from local db", ex)
        End Try
    End Sub

    ' insert this run verification record
    Protected Function LogRunVerifyObservation(RunVer As RunVerification) As Boolean
        If RunVer Is Nothing Then
            Return False
        Else
            Try
                If DBManager2.RunVerificationRecordExists(RunVer) Then
                    Return DBManager2.UpdateRunVerificationRecord(RunVer)
                Else
                    Return DBManager2.InsertRunVerificationRecord(RunVer)
                End If
            Catch ex As Exception
                Log(LogLevel.Error, "Issue trying to insert a RunVerification instance. | ", ex)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Checks a connection and, if it is closed, tries to reopen it at most once per 10 s, timed
    ''' from LastErrorTimestamp. For example, a call 8 s after the last attempt only returns False,
    ''' while a call 11 s after it tries ReOpenConn. Warnings are logged only while WasConnected is
    ''' True, so after one failed reopen later calls stay quiet until a connection is seen again.
    ''' </summary>
    Private Function ConfirmConnStatusAndTryToReconnectIfItsClosed(DBType As String, DBConnMngr As RenleTro.Data.ODBCConnectionManager, ConnStr As String, ByRef WasConnected As Boolean, ByRef LastErrorTimestamp As Date) As Boolean
        If DBConnMngr.ISConnected() = False Then
            If WasConnected = True Then
                Log(LogLevel.Warning, "The database connection to {0} is not open!", DBType)
            End If

            Dim ElapsedTimeSinceLastAttempt As TimeSpan = Date.Now.Subtract(LastErrorTimestamp)
            If (ElapsedTimeSinceLastAttempt.TotalSeconds > 10) Then
                DBConnMngr.ReOpenConn(ConnStr)

                ' check for a successful connection t to the DB tyou tried to talk to
                Dim ConnectionStatus As Boolean = DBConnMngr.ISConnected()
                If (WasConnected = True) Then
                    If (ConnectionStatus = True) Then
                        Log(LogLevel.Information, "The database connection to {0} has been reestablished!", DBType)
                    Else
                        Log(LogLevel.Warning, "The database connection to {0} is still not open!", DBType)
                    End If
                End If
                WasConnected = ConnectionStatus
                ' Stamped after every reopen attempt, successful or not, which is what spaces the
                ' attempts 10 s apart.
                LastErrorTimestamp = Date.Now
            End If
        Else
            ' the current or latest attpmt to connect has been successfive
            WasConnected = True
        End If

        ' Asks the manager again rather than returning ConnectionStatus, so this also covers the
        ' branch where no reopen was attempted.
        Return DBConnMngr.ISConnected()
    End Function

#Region "DBManagerClassForRFIDExport"

    ''' <summary>
    ''' All state is shared, so the whole process uses one ODBC connection and one status object.
    ''' Callers open it with Open(ConnStr), and the insert, update and lookup methods try one reopen
    ''' each when they find it closed.
    ''' </summary>
    Public Class DBManager2
        Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate

        ''' <summary>
        ''' ErrMsg is overwritten by the first SetConnectionState call.
        ''' </summary>
        Private Shared mDBConnectionState As ServiceStatus = New ServiceStatus() With {.ServiceName = CoreUICallbackHandler.SVC_PRITAVIK_DB, .ErrMsg = "TEST LOG"}

        ''' <summary>
        ''' Starts True, so the first time the parameterless Open finds the connection closed it
        ''' logs a warning and reports the Closed state.
        ''' </summary>
        Private Shared mPreviouslyConnected As Boolean = True

        ''' <summary>
        ''' Created once, by the first Open(ConnStr); later calls reuse it and ignore the connection
        ''' string they are given.
        ''' </summary>
        Private Shared mLocalDBConn As Odbc.OdbcConnection

        ''' <summary>
        ''' Fixed when the class is first used: the storage path is read once, and failure files go
        ''' into this subfolder.
        ''' </summary>
        Private Shared ReadOnly mWorkingDirectory As String = IO.Path.Combine(Singletons.StoragePaths.GetStoragePath(), "RFIDExportArchiveDBStkTrace")

        Public Shared ReadOnly Property IsOpen() As Boolean
            Get
                ' A connection that was never created counts as not open.
                If mLocalDBConn IsNot Nothing Then
                    Return mLocalDBConn.State = ConnectionState.Open
                Else
                    Return False
                End If
            End Get
        End Property

        Public Shared Sub Open(ConnStr As String)
            If mLocalDBConn Is Nothing Then
                mLocalDBConn = New Odbc.OdbcConnection(ConnStr)
            End If

            If Not IsOpen Then
                ' The error message is discarded; the failure is already logged and recorded in
                ' the connection state by TryOpenConnection.
                TryOpenConnection(mLocalDBConn, "")
            End If
        End Sub

        Public Shared Function InsertRFIDExportRecord(RFIDExport As RFIDExportRecord) As Boolean
            If RFIDExport Is Nothing Then
                Return False
            Else
                ' Records are copied to the other-events file only until RFIDExportBackupLogStopTime;
                ' with the default (MinValue) nothing is copied. The copy is written before the
                ' insert, whether or not the insert succeeds.
                If Date.Now() < App.Configuration.RFIDExportBackupLogStopTime Then
                    LogOtherEvent(RFIDExport)
                End If

                Dim Success As Boolean = False
                Try
                    ' This parameterless Open does not open anything: it reports whether the
                    ' connection is open and tracks the change from open to closed.
                    ' TryOpenConnection does the actual reopen.
                    If Not Open() Then
                        TryOpenConnection(mLocalDBConn, "")
                    End If

                    Using InsertRFIDRecCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand("INSERT INTO RFIDEXPORT(ITEMNUMBER, RFIDSN, TRANSACTIONDATETIME, STATUSTYPE, RFIDMASKCODE, Location, WAREHOUSE) VALUES (?, ?, ?, ?, ?, ?, ?)", mLocalDBConn)

                        ' One value per ? marker, in the order of the columns (ODBC binds by position).
                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@ITEMNUMBER", RFIDExport.ItemNumber))

                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@RFIDSN", RFIDExport.TagId))

                        ' The 'u' pattern yields yyyy-MM-dd HH:mm:ss followed by Z. It formats the
                        ' value as it is and does not convert it to UTC first.
                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@TRANSACTIONDATETIME", RFIDExport.TimeStamp.ToString("u")))

                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@STATUSTYPE", RFIDExport.StatusType))

                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@RFIDMASKCODE", RFIDExport.R2RSN))

                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@Location", RFIDExport.RunNumber))

                        InsertRFIDRecCmd.Parameters.Add(New Odbc.OdbcParameter("@WAREHOUSE", RFIDExport.Warehouse))

                        ' Checked again after the reopen attempt, so ExecuteNonQuery runs only on
                        ' an open connection; otherwise Success stays False.
                        If Open() Then
                            ' Success means exactly one row was affected.
                            Success = (InsertRFIDRecCmd.ExecuteNonQuery() = 1)
                        End If
                    End Using
                Catch ex As Exception
                    Log(LogLevel.Error, "Issue trying to insert an RFIDExportRecord instance into localDB: {0}", ex)
                End Try
                If Not Success Then
                    ' Failed records are appended to that day's failed-writes file, each followed
                    ' by " --".
                    LogToFile(String.Format("{0} --", RFIDExport))
                End If
                Return Success
            End If
        End Function

        Public Shared Function InsertRFIDPalletItemRecord(RFIDRec As RFIDPalletItemRecord) As Boolean
            If RFIDRec Is Nothing Then
                Return False
            Else
                Dim Success As Boolean = False
                Try
                    If Not Open() Then
                        TryOpenConnection(mLocalDBConn, "")
                    End If

                    Using InsertRFIDPalltItmCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand("INSERT INTO RFIDPT_PALLETITEM(WAREHOUSE, ITEMNUMBER, RFIDSN, TRANSACTIONDATETIME, SOURCETYPE, SOURCEID, STATUSTYPE) VALUES (?, ?, ?, ?, ?, ?, ?)", mLocalDBConn)
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("@WAREHOUSE", RFIDRec.CurWarehouse))
                        ' ODBC binds by position, so CurrentLocation goes into the ITEMNUMBER
                        ' column and parameter names such as "SOURCETID" have no effect.
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("@ITEMNUMBER", RFIDRec.CurrentLocation))
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("@RFIDSN", RFIDRec.PalletId))

                        ' Unlike the export insert, this uses the default ToString, so the text
                        ' follows the current culture's date format.
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("@TRANSACTIONDATETIME", RFIDRec.TimeStamp.ToString()))

                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("SOURCETYPE", RFIDRec.SourceType))
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("SOURCETID", RFIDRec.SourceId))
                        InsertRFIDPalltItmCmd.Parameters.Add(New Odbc.OdbcParameter("@STATUSTYPE", RFIDRec.LocReadType))

                        If Open() Then
                            Success = (InsertRFIDPalltItmCmd.ExecuteNonQuery() = 1)
                        End If
                    End Using
                Catch ex As Exception
                    Log(LogLevel.Error, String.Format("Issue trying to insert an RFIDPalletItemRecord instance into localDB: {0}", ex))
                End Try

                If Not Success Then
                    LogToFile(String.Format("{0} --", RFIDRec))
                End If

                Return Success
            End If
        End Function

        Public Shared Function InsertRunVerificationRecord(RunVer As RunVerification) As Boolean
            If RunVer Is Nothing Then
                Return False
            Else
                ' Starts True so that an already open connection goes straight to the insert; when
                ' the connection is closed, it takes the reopen result instead.
                Dim Success As Boolean = True

                Try
                    If Not Open() Then
                        Success = TryOpenConnection(mLocalDBConn, "")
                    End If

                    If Success Then
                        Using cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand("INSERT INTO ORDTRACK_DB.ORDTRACK_RUNVERIFICATIONS (WAREHOUSE, RUNNUMBER, CREATEDATE, CREATEDATETIME, QTY, QTYGOOD, QTYBAD, CREATEUSER) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", mLocalDBConn)
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@WAREHOUSE", RunVer.Warehouse))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@RUNNUMBER", RunVer.RunNumber))
                            ' CreateDate is written twice: in the 'u' pattern for CREATEDATE and
                            ' in the culture's default format for CREATEDATETIME.
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEDATE", RunVer.CreateDate.ToString("u")))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEDATETIME", RunVer.CreateDate.ToString()))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTY", RunVer.RunQty))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTYGOOD", RunVer.NumberGood))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTYBAD", RunVer.NumberBad))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEUSER", RunVer.CreateUser))

                            Success = (cmd.ExecuteNonQuery() = 1)
                        End Using
                    End If

                Catch ex As Exception
                    Success = False
                    Log(LogLevel.Error, "Issue trying to insert a run number into records into RUNVERIFICATIONS table of the localDB CRDB: {0}", ex)
                End Try

                If Not Success Then
                    LogToFile("Insert run verif record failed " & RunVer.ToString() & " --")
                End If

                Return Success
            End If
        End Function

        Public Shared Function UpdateRunVerificationRecord(RunVer As RunVerification) As Boolean
            If RunVer Is Nothing Then
                Return False
            Else
                Dim Success As Boolean = True

                Try
                    If Not Open() Then
                        Success = TryOpenConnection(mLocalDBConn, "")
                    End If

                    If Success Then
                        ' The parameters below follow the markers in order: the six SET values
                        ' first, then warehouse and run number for the WHERE clause.
                        Using cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand("UPDATE ORDTRACK_DB.ORDTRACK_RUNVERIFICATIONS SET CREATEDATE = ?, CREATEDATETIME = ?, QTY = ?, QTYGOOD = ?, QTYBAD = ?, CREATEUSER = ? WHERE (WAREHOUSE = ? AND RUNNUMBER = ?)", mLocalDBConn)
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEDATE", RunVer.CreateDate.ToString("u")))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEDATETIME", RunVer.CreateDate.ToString()))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTY", RunVer.RunQty))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTYGOOD", RunVer.NumberGood))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@QTYBAD", RunVer.NumberBad))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@CREATEUSER", RunVer.CreateUser))

                            cmd.Parameters.Add(New Odbc.OdbcParameter("@WAREHOUSE", RunVer.Warehouse))
                            cmd.Parameters.Add(New Odbc.OdbcParameter("@RUNNUMBER", RunVer.RunNumber))

                            ' Requires exactly one matched row, so a warehouse and run number pair
                            ' held by more than one row returns False.
                            Success = (cmd.ExecuteNonQuery() = 1)
                        End Using
                    End If
                Catch ex As Exception
                    Success = False
                    Log(LogLevel.Error, "Issue trying to update a run number in the RUNVERIFICATIONS table of the localDB CRDB: {0}", ex)
                End Try

                If Not Success Then
                    LogToFile("Insert run verif record failed " & RunVer.ToString() & " --")
                End If
                Return Success
            End If
        End Function

        Public Shared Function RunVerificationRecordExists(RunVer As RunVerification) As Boolean
            If RunVer Is Nothing Then
                Return False
            Else
                ' Serves first as "the connection is usable" and then as the lookup result.
                Dim RunNumberAlreadyExists As Boolean = True

                Try
                    If Not Open() Then
                        RunNumberAlreadyExists = TryOpenConnection(mLocalDBConn, "")
                    End If

                    If RunNumberAlreadyExists Then
                        Using RecordExistsChkCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand("SELECT LineNumber FROM ORDTRACK_DB.ORDTRACK_RUNVERIFICATIONS WHERE (WAREHOUSE = ? AND RUNNUMBER = ?)", mLocalDBConn)
                            RecordExistsChkCmd.Parameters.Add(New Odbc.OdbcParameter("@WAREHOUSE", RunVer.Warehouse))
                            RecordExistsChkCmd.Parameters.Add(New Odbc.OdbcParameter("@RUNNUMBER", RunVer.RunNumber))

                            ' With no matching row, ExecuteScalar returns Nothing, which compares
                            ' equal to 0, so the result is False; a row whose LineNumber is 0 also
                            ' reads as not existing.
                            RunNumberAlreadyExists = (RecordExistsChkCmd.ExecuteScalar() <> 0)
                        End Using
                    End If

                Catch ex As Exception
                    ' A failed lookup reports "not found", so LogRunVerifyObservation falls
                    ' through to an insert.
                    RunNumberAlreadyExists = False
                    Log(LogLevel.Error, "Issue trying to look up a run number in the RUNVERIFICATIONS table of the localDB CRDB: {0}", ex)
                End Try

                Return RunNumberAlreadyExists
            End If
        End Function

        ''' <summary>
        ''' Logs and reports Closed only on the first call that finds the connection closed after it
        ''' was seen open. mPreviouslyConnected becomes True again only once the connection is found
        ''' open. The Open state itself is reported by TryOpenConnection.
        ''' </summary>
        Private Shared Function Open() As Boolean
            If Not IsOpen Then
                If mPreviouslyConnected Then
                    Log(LogLevel.Warning, "The database connection is being reestablished!")
                    SetConnectionState(mDBConnectionState, False, Nothing)
                End If
                mPreviouslyConnected = False
            Else
                mPreviouslyConnected = True
            End If
            Return mPreviouslyConnected
        End Function

        Private Shared Sub LogOtherEvent(RFIDExport As RFIDExportRecord)
            WriteToFile("RFIDExportArchiveDBOtherEvents", RFIDExport.ToString())
        End Sub

        Private Shared Sub LogToFile(ByVal Text As String)
            WriteToFile("RFIDExportArchiveDBFailedWrites", Text)
        End Sub

        ''' <summary>
        ''' Appends to one file per prefix per day (prefix_yyyyMMdd.log), creating the folder if
        ''' needed. Errors are logged with the message only and swallowed, so a failed file write
        ''' never changes an insert's result.
        ''' </summary>
        Private Shared Sub WriteToFile(FilePrefix As String, Text As String)
            Try
                If Not IO.Directory.Exists(mWorkingDirectory) Then
                    IO.Directory.CreateDirectory(mWorkingDirectory)
                End If
                Dim filePath As String
                filePath = IO.Path.Combine(mWorkingDirectory, FilePrefix & "_" & Date.Now.ToString("yyyyMMdd") & ".log")
                Using w As System.IO.StreamWriter = New System.IO.StreamWriter(filePath, True, System.Text.Encoding.UTF8)
                    w.WriteLine(Text)
                End Using
            Catch ex As Exception
                Log(LogLevel.Error, "Failed to write into the RFIDDATA records file in working dir. | " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Opens a separate connection, which Using disposes, and returns the Boolean boxed as
        ''' Object. TryOpenConnection still updates the shared status, so a test can raise
        ''' DBConnectionStateChange for the main connection.
        ''' </summary>
        Friend Shared Function TestConnection(ConnStr As String) As Object
            Dim Success As Boolean = False
            Using databaseConnection As Odbc.OdbcConnection = New Odbc.OdbcConnection(ConnStr)
                Success = TryOpenConnection(databaseConnection, "")
            End Using
            Return Success
        End Function

        ''' <summary>
        ''' ErrMsg is updated on every call, but the event is raised only when the state actually
        ''' changes: open to closed raises it, while closed to closed only replaces the message.
        ''' </summary>
        Private Shared Sub SetConnectionState(Status As ServiceStatus, ConnectionIsOpen As Boolean, ErrMsg As String)
            Dim NewState As ServiceStatus.ServiceState = ServiceStatus.ServiceState.Closed
            Status.ErrMsg = ErrMsg
            If ConnectionIsOpen Then
                NewState = ServiceStatus.ServiceState.Open
            Else
                NewState = ServiceStatus.ServiceState.Closed
            End If
            If Status.State <> NewState Then
                Status.State = NewState
                RaiseEvent DBConnectionStateChange(Status)
            End If
        End Sub

        ' precondition, databaseConnection is an initialized ODBCConnection
        Friend Shared Function TryOpenConnection(databaseConnection As System.Data.Odbc.OdbcConnection, Optional ByRef LastErrorMsg As String = "") As Boolean
            Dim TransStatus As Boolean = False
            Try
                databaseConnection.Open()
                TransStatus = databaseConnection.State = ConnectionState.Open
            Catch ex As Exception
                TransStatus = False
                LastErrorMsg = ex.Message
                Log(LogLevel.Error, "Couldn't reconnect to ODBC DB: {0}", ex.Message)
            End Try
            ' Runs on success as well, so a reopen that works moves the shared status to Open and
            ' raises the change event.
            SetConnectionState(mDBConnectionState, TransStatus, LastErrorMsg)
            Return TransStatus
        End Function

    End Class

#End Region

End Class

End Namespace
