' Serves station clients over WCF and stores their data in SQL Server. Each client call takes the
' caller's remote address as its station name, opens a new connection with the configured
' connection string, looks the station up, does its work and raises a Shared event for listeners
' in the same process. Database failures come back as error codes in the response, not as
' exceptions. Shared Friend helpers do the storage work: they insert and load tag observations and
' run verifications, mark records processed, and maintain station rows, each helper on its own
' connection. Every open in this file goes through TryOpenConnection, which keeps one shared
' database status and raises DBConnectionStateChange when that status flips between Open and
' Closed.
Imports Westwind.Utilities
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports RenleTro.Logger
Imports Singletons


Namespace CabineTRACK.Talvonia.Core
''' <summary>
''' Instances handle WCF calls, but the events, the database status and every storage helper are
''' Shared, so all instances and the hosting code see one set of them. Handlers attached to the
''' Shared events run on the thread of the call that raises them, before that call's response is
''' returned, and an exception from a handler leaves the calling method.
''' </summary>
Public Class CabineTRACKCoreService
    Implements ICoreService


    ''' <summary>
    ''' Shared by every service instance. It starts Closed, so the first successful open against
    ''' the configured connection string raises DBConnectionStateChange with Open.
    ''' </summary>
    Private Shared CoreServiceStatus As ServiceStatus = New ServiceStatus(CoreUICallbackHandler.SVC_CABINETRACK_DB, ServiceStatus.ServiceState.Closed, Nothing)


    ''' <summary>
    ''' Indicates that the Status of the Station has been updated, and the
    ''' Client needs to be updated with the current information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate


    ''' <summary>
    ''' Indicates that a tag has come in from a client, and the client needs to be
    ''' updated with the information. If this is a TagObservation, the TagObs will
    ''' not be null. If this is a RunVerification, the TagObs will be null
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event ClientTagObsReceived As ClientTagObsReceivedDelegate


    ''' <summary>
    ''' Indicates that a Client has logged on or logged off
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate


    ''' <summary>
    ''' Indicates that the database connection state has changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate

    ''' <summary>
    ''' Calling it runs the shared initialisers, so the shared status exists before any call.
    ''' </summary>
    Public Shared Sub Initialize()
    End Sub

    ''' <summary>
    ''' Returns the version of the service
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVersion() As String Implements ICoreService.GetVersion
        ' Reads the version of the assembly that holds this code, not the client's version, in
        ' four-part major.minor.build.revision form such as 1.0.0.0.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    ''' <summary>
    ''' Allows a Client to update the status of their station.
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetStationStatus(ByVal Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus

        Dim Timer As Stopwatch = Stopwatch.StartNew()

        ' GetStationMaster looks the station up by this address, so a station registered under any
        ' other value is not found and the call ends with StationNotRegistered.
        Dim StationName As String = GetRemoteEndpoint()
        ' The response starts as ServiceNotFunctional, so any path that leaves the Select without
        ' setting a code returns that one.
        Dim Response As CoreResponse = New CoreResponse(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)

        Dim Station As StationMaster

        ' A new connection per call keeps concurrent calls apart, and Using closes it even when a
        ' handler of the event raised inside throws.
        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())
            ' Check to see if db is connected
            Select Case True
                ' Select Case True evaluates TryOpenConnection once and takes this branch only
                ' when it returns True; a failed open has already been logged there.
                Case TryOpenConnection(Conn)

                    Station = GetStationMaster(Conn, StationName)

                    If Station Is Nothing Then
                        Exit Select
                    End If
                    If Station.IsError Then
                        Response.SetError(Station.ErrCode, Station.ErrMsg)
                        Exit Select
                    End If

                    ' The status is not written to the database by this method; it reaches only
                    ' handlers of ClientStatusUpdate, which run before the response is returned.
                    Response.ClearError()
                    RaiseEvent ClientStatusUpdate(Station, Status)

                Case Else
                    ' Reached only when the connection could not be opened. For the configured
                    ' connection string, that has also set the shared database status to Closed.
                    Response.SetError(ErrorCode.WebServiceError, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
            End Select
        End Using

        Timer.Stop()

        ' Stamped with the server's local time after the connection is closed, on every path
        ' including failures.
        Response.CurrentTime = Date.Now

        Return Response

    End Function

    ''' <summary>
    ''' Allows a Client to send a TagObservation, which is a Magellan RFID Tag
    ''' and information associated with it to the TagSuite. This is not for
    ''' Tags that contain data, that is sent through the SendRunVerificaton method.
    ''' </summary>
    ''' <param name="TagObs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As CoreResponse Implements ICoreService.LogTagObservation

        Dim Timer As Stopwatch = Stopwatch.StartNew()

        Dim StationName As String = GetRemoteEndpoint()
        Dim Response As CoreResponse = New CoreResponse(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)

        Dim Station As StationMaster = Nothing

        ' This connection serves only the station lookup. SaveTagObservation opens a second
        ' connection of its own while this one is still open, so each call briefly holds two.
        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            ' Check to see if db is connected
            Select Case True
                Case TryOpenConnection(Conn)

                    Station = GetStationMaster(Conn, StationName)

                    If Station Is Nothing Then
                        Exit Select
                    End If
                    If Station.IsError Then
                        ' The lookup's own code: StationNotRegistered, or InvalidSqlOperation
                        ' when the query failed.
                        Response.SetError(Station.ErrCode, Station.ErrMsg)
                        Exit Select
                    End If

                    ' A blank or whitespace warehouse is replaced by the configured default before
                    ' saving, and the change stays on the TagObs object that the event handlers
                    ' receive.
                    If String.IsNullOrWhiteSpace(TagObs.Warehouse) Then
                        TagObs.Warehouse = App.Configuration.DefaultWareHouse
                    End If

                    ' The alias wins when it has any non-blank text. For example, alias A1 on
                    ' station S gives StationName A1, while an empty or whitespace alias gives S.
                    ' Any StationName the client sent is overwritten either way.
                    If Not String.IsNullOrWhiteSpace(Station.StationAlias) Then
                        TagObs.StationName = Station.StationAlias
                    Else
                        TagObs.StationName = Station.Name
                    End If
                    ' Success needs the insert procedure to return 0. A failed open, an exception
                    ' or any other return value gives StorageError.
                    If SaveTagObservation(TagObs) Then
                        Response.ErrCode = ErrorCode.Success
                        Response.ErrMsg = Nothing
                    Else
                        Response.ErrCode = ErrorCode.StorageError
                        Response.ErrMsg = My.Resources.CoreMessages.TAG_STORE_ERROR
                    End If

                    ' Raised whether or not the save succeeded, with the observation as changed
                    ' above, so handlers also see observations that were not stored.
                    RaiseEvent ClientTagObsReceived(Station, TagObs)

                Case Else
                    Response.SetError(ErrorCode.WebServiceError, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
            End Select
        End Using

        Timer.Stop()

        Response.CurrentTime = Date.Now

        Return Response

    End Function

    ''' <summary>
    ''' Allows a Client to initiate a RunVerification step. This sends the
    ''' RunUnit to the TagSuite as if it were being entered into the system
    ''' though a keypad.
    ''' </summary>
    ''' <param name="RunVer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendRunVerification(ByVal RunVer As RunVerification) As CoreResponse Implements ICoreService.SendRunVerification

        Dim Timer As Stopwatch = Stopwatch.StartNew()

        Dim StationName As String = GetRemoteEndpoint()
        Dim Response As CoreResponse = New CoreResponse(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)

        Dim Station As StationMaster = Nothing


        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            ' Check to see if db is connected
            Select Case True
                Case TryOpenConnection(Conn)

                    Station = GetStationMaster(Conn, StationName)

                    If Station Is Nothing Then
                        Exit Select
                    End If
                    If Station.IsError Then
                        Response.SetError(Station.ErrCode, Station.ErrMsg)
                        Exit Select
                    End If

                    ' Unlike LogTagObservation, the run verification is saved exactly as the
                    ' client sent it; the station lookup serves only to turn away callers it
                    ' cannot find.
                    If SaveRunVerification(RunVer) Then
                        Response.ErrCode = ErrorCode.Success
                        Response.ErrMsg = Nothing
                    Else
                        Response.ErrCode = ErrorCode.StorageError
                        Response.ErrMsg = My.Resources.CoreMessages.TAG_STORE_ERROR
                    End If

                    ' TagObs is Nothing here, which is how handlers tell a run verification from a
                    ' tag observation under the event's contract.
                    RaiseEvent ClientTagObsReceived(Station, Nothing)

                Case Else
                    Response.SetError(ErrorCode.WebServiceError, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
            End Select
        End Using

        Timer.Stop()

        Response.CurrentTime = Date.Now

        Return Response

    End Function

    ''' <summary>
    ''' Allows a Client to "logon" to the webservice. Once logged in, the
    ''' ClientConnectionChanged event will fire, and an AuthToken
    ''' will be returned if successful.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StationLogOn() As CoreAuthResponse Implements ICoreService.StationLogOn

        Dim Timer As Stopwatch = Stopwatch.StartNew()

        Dim StationName As String = GetRemoteEndpoint()
        Dim Response As CoreAuthResponse = New CoreAuthResponse(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)

        Dim Station As StationMaster

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())
            ' Check to see if db is connected
            Select Case True
                Case TryOpenConnection(Conn)

                    ' GetStationMaster returns an object on every path, carrying an error code
                    ' when the lookup fails. The event below therefore passes IsLoggedOn as True
                    ' only when no error was set, and an unregistered station still raises
                    ' ClientConnectionChanged with False.
                    Station = GetStationMaster(Conn, StationName)

                    If Station.IsError Then
                        ' Both branches return the lookup's error to the client; the
                        ' StationAlreadyConnected code only adds an Info log line naming the
                        ' station.
                        If Station.ErrCode = ErrorCode.StationAlreadyConnected Then
                            Response.SetError(Station.ErrCode, Station.ErrMsg)
                            Log(LogLevel.Info, My.Resources.CoreMessages.LOGON_FAIL_ALREADY_CONNECTED, StationName)
                        Else
                            Response.SetError(Station.ErrCode, Station.ErrMsg)
                        End If
                    Else

                        Response.ClearError()

                        ' Auth Token is basically just a GUID. In the future, we may need to
                        ' do something with license codes, and we may want a way for the client
                        ' to query this service to determine if they have rights to access, but in
                        ' the current model, it's as simple as this.
                        Response.AuthToken = Guid.NewGuid.ToString
                        ' The station row's fields are echoed back so the client learns its
                        ' registered name, description, address, alias and id along with the
                        ' token.
                        Response.Name = Station.Name
                        Response.Description = Station.Description
                        Response.IPAddress = Station.IPAddress
                        Response.StationAlias = Station.StationAlias
                        Response.StationId = Station.StationId

                    End If
                    ' Raise Connection Status Event
                    RaiseEvent ClientConnectionChanged(Station, Station.IsError = False)

                Case Else
                    Response.SetError(ErrorCode.WebServiceError, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
            End Select
        End Using

        Timer.Stop()
        ' Logged at Debug on every outcome, including a failed open, with the milliseconds
        ' measured from before the address lookup.
        Log(LogLevel.Debug, My.Resources.CoreMessages.STATION_LOGON, StationName, Timer.ElapsedMilliseconds)

        Response.CurrentTime = Date.Now

        Return Response

    End Function


    ''' <summary>
    ''' Allows a Client to "logoff" of the webservice.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StationLogOff() As CoreResponse Implements ICoreService.StationLogOff

        Dim StationName As String = GetRemoteEndpoint()
        Dim Response As CoreResponse = New CoreResponse(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)

        Dim Station As StationMaster = Nothing

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())
            ' Check to see if db is connected
            Select Case True
                Case TryOpenConnection(Conn)

                    ' Once assigned, Station is never Nothing, so the event below fires with False
                    ' for a found station and for a failed lookup alike. It fires only after the
                    ' connection has been closed.
                    Station = GetStationMaster(Conn, StationName)

                    If Station Is Nothing Then
                        Exit Select
                    End If
                    ' The not-registered message is logged whatever the code is, including
                    ' InvalidSqlOperation from a failed query.
                    If Station.IsError Then
                        Log(LogLevel.Error, My.Resources.CoreMessages.LOGOFF_FAIL_STATION_NOT_REGISTERED)
                        Response.SetError(Station.ErrCode, Station.ErrMsg)
                        Exit Select
                    End If

                    ' No database change is made on logoff; success only confirms that the station
                    ' lookup found a row.
                    Response.ClearError()

                Case Else
                    Response.SetError(ErrorCode.WebServiceError, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
            End Select
        End Using

        ' Raise Connection Status Event (there is no station to tell of when the database is down)
        If Station IsNot Nothing Then RaiseEvent ClientConnectionChanged(Station, False)

        Response.CurrentTime = Date.Now

        Return Response

    End Function

    ''' <summary>
    ''' Looks up the station row for StationName on an already open connection and returns an object
    ''' on every path. The result starts as ServiceNotFunctional, is cleared on a found row, becomes
    ''' StationNotRegistered when no row comes back, and becomes InvalidSqlOperation with the
    ''' exception text when the command throws.
    ''' </summary>
    Private Function GetStationMaster(ByVal Con As SqlConnection, ByVal StationName As String) As StationMaster

        Dim Result As StationMaster = New StationMaster(ErrorCode.ServiceNotFunctional, My.Resources.CoreMessages.SERVICE_NOT_FUNCTIONAL)
        Try
            Using Cmd As SqlCommand = Con.CreateCommand
                Cmd.CommandText = My.Resources.SQL.UI_PKG_GETSTATIONINFO
                Dim Param As SqlParameter = Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_STATION_NAME, StationName)
                Using Reader As SqlDataReader = Cmd.ExecuteReader
                    ' Only the first row is read; any further rows for the same name are ignored.
                    If Reader.Read Then
                        Result.ClearError()
                        Result.Name = Reader.GetAsString(My.Resources.SQL.COL_STNUI_NAME)
                        Result.Description = Reader.GetAsString(My.Resources.SQL.COL_STNUI_DESCRIPTION)
                        Result.IPAddress = Reader.GetAsString(My.Resources.SQL.COL_STNUI_IPADDRESS)
                        Result.StationAlias = Reader.GetAsString(My.Resources.SQL.COL_STNUI_ALIAS)
                        Result.StationId = Reader.GetAsInteger(My.Resources.SQL.COL_STNUI_ID)
                    Else
                        ' The message is formatted with the looked-up address and the system name
                        ' as its two placeholders.
                        Result.SetError(ErrorCode.StationNotRegistered, String.Format(My.Resources.CoreMessages.STATION_NOT_REGISTERED, StationName, My.Resources.General.SYSTEM_NAME))
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_GET_STATION_MASTER, ex)
            Result.SetError(ErrorCode.InvalidSqlOperation, ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Inserts one observation on its own connection and returns True only when the procedure's
    ''' return value is 0. A failed open returns False with nothing inserted, and exceptions inside
    ''' are logged and also give False, including one from a Nothing TagObs.
    ''' </summary>
    Friend Shared Function SaveTagObservation(ByVal TagObs As TagObservation) As Boolean

        Dim bResult As Boolean = False

        Try

            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_INSERTTAG, Conn)

                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_RECORD_TIME, SqlDbType.DateTime).Value = TagObs.Timestamp
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_CATEGORY_ID, SqlDbType.Int).Value = CInt(TagObs.ObsType)
                        ' If(CObj(...), DBNull.Value) sends SQL NULL for a Nothing string. A
                        ' parameter whose Value is Nothing is left out of the call entirely.
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_DATA, SqlDbType.VarChar).Value = If(CObj(TagObs.EPCData), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_STATION_NAME, SqlDbType.VarChar).Value = TagObs.StationName
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_READER_ID, SqlDbType.Int).Value = TagObs.ReaderId
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_ANTENNA, SqlDbType.Int).Value = TagObs.Antenna
                        ' The reason code is stored as its UTF-16 character code, so RsnCode 'A'
                        ' is sent as 65.
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_LOCATION_CATEGORY_ID, SqlDbType.Int).Value = AscW(TagObs.RsnCode)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_RUN_NUMBER, SqlDbType.VarChar).Value = If(CObj(TagObs.RunNumber), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_WAREHOUSE, SqlDbType.VarChar).Value = TagObs.Warehouse
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_USER_ID, SqlDbType.VarChar).Value = If(CObj(TagObs.UserId), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_TS_TAG_POSTCODE, SqlDbType.Int).Value = TagObs.PostCode
                        ' After ExecuteNonQuery, the procedure's RETURN value lands in this
                        ' parameter, which is read back by name below.
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        ' Execute the SQL Stored Procedure
                        Cmd.ExecuteNonQuery()
                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                End If

            End Using

        Catch ex As Exception

            ' Log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_LOG_TAG, ex)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills TagObsRet with the rows the load procedure returns, ordered by RecordId ascending, and
    ''' returns True only when at least one row came back. TagObsRet is replaced with a new empty
    ''' list first, so a failed open or an exception leaves it empty rather than Nothing.
    ''' </summary>
    Friend Shared Function LoadTagObservations(ByVal MaxRows As Integer, ByRef TagObsRet As List(Of TagObservation)) As Boolean

        TagObsRet = New List(Of TagObservation)()

        Dim bResult As Boolean

        Dim Sorted As New SortedList(Of Long, TagObservation)

        Try

            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_GETTAG, Conn)

                        ' MaxRows is the procedure's only argument, passed under PARAM_TIMEOUT_MS;
                        ' TryLoadFirstTagObservation passes 1.
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_TIMEOUT_MS, MaxRows)

                        Using Reader As SqlDataReader = Cmd.ExecuteReader()

                            While Reader.Read

                                Dim TagObs As TagObservation = New TagObservation

                                ' Each column is matched by name against the known ones, so
                                ' columns may come in any order. An unmatched column is skipped,
                                ' and one that is absent leaves its property at the TagObservation
                                ' default.
                                For intPos As Integer = 0 To (Reader.FieldCount - 1)

                                    Dim ColName As String = Reader.GetName(intPos)

                                    Select Case ColName

                                        Case My.Resources.SQL.COL_TS_TAG_RECORD_ID
                                            TagObs.RecordId = Reader.GetAsLong(My.Resources.SQL.COL_TS_TAG_RECORD_ID)

                                        Case My.Resources.SQL.COL_TS_TAG_RECORD_TIME
                                            TagObs.Timestamp = Reader.GetAsDate(My.Resources.SQL.COL_TS_TAG_RECORD_TIME)

                                        Case My.Resources.SQL.COL_TS_TAG_CATEGORY_DESC
                                            TagObs.ObsType = Reader.GetAsInteger(My.Resources.SQL.COL_TS_TAG_CATEGORY_DESC)

                                        Case My.Resources.SQL.COL_TS_TAG_DATA
                                            TagObs.EPCData = Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_DATA)

                                        Case My.Resources.SQL.COL_TS_TAG_STATION_NAME
                                            TagObs.StationName = Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_STATION_NAME)

                                        Case My.Resources.SQL.COL_TS_TAG_READER_ID
                                            TagObs.ReaderId = Reader.GetAsInteger(My.Resources.SQL.COL_TS_TAG_READER_ID)

                                        Case My.Resources.SQL.COL_TS_TAG_ANTENNA
                                            TagObs.Antenna = Reader.GetAsInteger(My.Resources.SQL.COL_TS_TAG_ANTENNA)

                                        Case My.Resources.SQL.COL_TS_TAG_LOCATION_CATEGORY_DESC
                                            ' CChar keeps only the first character of the returned
                                            ' text, so a value of BX gives RsnCode 'B'.
                                            TagObs.RsnCode = CChar(Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_LOCATION_CATEGORY_DESC))

                                        Case My.Resources.SQL.COL_TS_TAG_RUN_NUMBER
                                            TagObs.RunNumber = Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_RUN_NUMBER)

                                        Case My.Resources.SQL.COL_TS_TAG_WAREHOUSE
                                            TagObs.Warehouse = Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_WAREHOUSE)

                                        Case My.Resources.SQL.COL_TS_TAG_USER_ID
                                            TagObs.UserId = Reader.GetAsString(My.Resources.SQL.COL_TS_TAG_USER_ID)

                                        Case My.Resources.SQL.COL_TS_TAG_POSTCODE
                                            TagObs.PostCode = Reader.GetAsInteger(My.Resources.SQL.COL_TS_TAG_POSTCODE)

                                    End Select

                                Next

                                ' The SortedList keys on RecordId, so a repeated id makes Add
                                ' throw. Two rows whose RecordId is NULL both read as 0 and
                                ' collide this way. The Catch turns that into False, with
                                ' TagObsRet still empty.
                                Sorted.Add(TagObs.RecordId, TagObs)

                            End While
                        End Using

                    End Using

                End If

            End Using

            ' Rows are copied out only after every row has been read, so callers get either all of
            ' them or none.
            Call TagObsRet.AddRange(Sorted.Values)

            ' Zero rows gives False just as a failure does, so False alone does not tell an empty
            ' result from an error.
            bResult = TagObsRet IsNot Nothing And TagObsRet.Count > 0


        Catch ex As Exception

            ' Log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_GETTING_TAGOBS, ex)
            bResult = False

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Loads with MaxRows 1 and hands back the observation with the lowest RecordId, or Nothing
    ''' with False when the load failed or found no rows. Should the procedure return more than one
    ''' row, sorting decides: rows 42, 17 and 30 give 17.
    ''' </summary>
    Friend Shared Function TryLoadFirstTagObservation(ByRef TagObs As TagObservation) As Boolean

        Dim Tags As List(Of TagObservation) = Nothing
        TagObs = Nothing

        If LoadTagObservations(1, Tags) Then
            TagObs = Tags(0)
        End If

        Return TagObs IsNot Nothing

    End Function


    ''' <summary>
    ''' Marks a tag record processed, taking the processed time from this server's clock, not the
    ''' database's. Success means the procedure returned ErrorCode.Success.
    ''' </summary>
    Friend Shared Function UpdateRecordFlag(ByVal RecordId As Long, ByVal PostCode As Integer) As Boolean

        Dim bResult As Boolean = False

        Try
            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_MARKTAGPROCESSED, Conn)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_PROCESSED_TIME, Date.Now)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_POSTCODE, PostCode)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_RECORD_ID, RecordId)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                        Cmd.ExecuteNonQuery()

                        ' The procedure's return is compared with ErrorCode.Success as a number.
                        ' Any other return, a failed open or a logged exception leaves the result
                        ' False.
                        bResult = Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = ErrorCode.Success

                    End Using

                End If

            End Using

        Catch ex As Exception
            ' log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_MARKING_TAGOBS_PROCESSED, ex)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Sends only the post code and record id, with no processed time, to the post-code procedure.
    ''' It returns True only when the procedure returns ErrorCode.Success; a failed open or a logged
    ''' exception gives False.
    ''' </summary>
    Friend Shared Function ConfirmRecordUpdate(ByVal RecordId As Long, ByVal PostCode As Integer) As Boolean

        Dim bResult As Boolean = False

        Try
            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_UPDATETAGPOSTCODE, Conn)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_POSTCODE, PostCode)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_RECORD_ID, RecordId)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                        Cmd.ExecuteNonQuery()

                        bResult = Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = ErrorCode.Success

                    End Using

                End If

            End Using

        Catch ex As Exception
            ' log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_MARKING_TAGOBS_PROCESSED, ex)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Inserts one run verification on its own connection and returns True only when the procedure
    ''' returns 0. A Nothing Warehouse or RunNumber goes as SQL NULL, and a failed open or a logged
    ''' exception gives False.
    ''' </summary>
    Friend Shared Function SaveRunVerification(ByVal RunVer As RunVerification) As Boolean

        Dim bResult As Boolean = False

        Try

            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_INSERTRUNVERIFY, Conn)

                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_CRE_TIME, SqlDbType.DateTime).Value = RunVer.CreateDate
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_WAREHOUSE, SqlDbType.VarChar).Value = If(CObj(RunVer.Warehouse), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_RUN_NUMBER, SqlDbType.VarChar).Value = If(CObj(RunVer.RunNumber), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_RUN_QTY, SqlDbType.Int).Value = RunVer.RunQty
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_NUMBER_GOOD, SqlDbType.Int).Value = RunVer.NumberGood
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_NUMBER_BAD, SqlDbType.Int).Value = RunVer.NumberBad
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RUN_VERIFY_USER_ID, SqlDbType.Int).Value = RunVer.CreateUser
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        ' Execute the SQL Stored Procedure
                        Cmd.ExecuteNonQuery()

                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                End If

            End Using

        Catch ex As Exception

            ' Log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_LOG_RUN_VERIFY, ex)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Works like LoadTagObservations. The list is replaced first, rows are matched to properties
    ''' by column name, sorted by RecordId and copied out only when all have been read, and True
    ''' means at least one row came back. A duplicate RecordId or any other exception gives False
    ''' with an empty list.
    ''' </summary>
    Friend Shared Function LoadRunVerifications(ByVal MaxRows As Integer, ByRef RVerRet As List(Of RunVerification)) As Boolean

        RVerRet = New List(Of RunVerification)

        Dim bResult As Boolean

        Dim Sorted As New SortedList(Of Long, RunVerification)

        Try

            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_GETRUNVERIFY, Conn)

                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_TIMEOUT_MS, MaxRows)

                        Using Reader As SqlDataReader = Cmd.ExecuteReader()

                            While Reader.Read

                                Dim RunVer As RunVerification = New RunVerification

                                For intPos As Integer = 0 To (Reader.FieldCount - 1)

                                    Dim ColName As String = Reader.GetName(intPos)

                                    Select Case ColName

                                        Case My.Resources.SQL.COL_RUN_VER_RECORD_ID
                                            RunVer.RecordId = Reader.GetAsLong(My.Resources.SQL.COL_RUN_VER_RECORD_ID)

                                        Case My.Resources.SQL.COL_RUN_VER_CREATED
                                            RunVer.CreateDate = Reader.GetAsDate(My.Resources.SQL.COL_RUN_VER_CREATED)

                                        Case My.Resources.SQL.COL_RUN_VER_WAREHOUSE
                                            RunVer.Warehouse = Reader.GetAsString(My.Resources.SQL.COL_RUN_VER_WAREHOUSE)

                                        Case My.Resources.SQL.COL_RUN_VER_RUN_NUMBER
                                            RunVer.RunNumber = Reader.GetAsString(My.Resources.SQL.COL_RUN_VER_RUN_NUMBER)

                                        Case My.Resources.SQL.COL_RUN_VER_RUN_QTY
                                            RunVer.RunQty = Reader.GetAsInteger(My.Resources.SQL.COL_RUN_VER_RUN_QTY)

                                        Case My.Resources.SQL.COL_RUN_VER_NUMBER_GOOD
                                            RunVer.NumberGood = Reader.GetAsInteger(My.Resources.SQL.COL_RUN_VER_NUMBER_GOOD)

                                        Case My.Resources.SQL.COL_RUN_VER_NUMBER_BAD
                                            RunVer.NumberBad = Reader.GetAsInteger(My.Resources.SQL.COL_RUN_VER_NUMBER_BAD)

                                        Case My.Resources.SQL.COL_RUN_VER_CREATE_USER
                                            RunVer.CreateUser = Reader.GetAsInteger(My.Resources.SQL.COL_RUN_VER_CREATE_USER)

                                    End Select

                                Next

                                Sorted.Add(RunVer.RecordId, RunVer)

                            End While
                        End Using

                    End Using

                End If

            End Using

            Call RVerRet.AddRange(Sorted.Values)

            bResult = RVerRet IsNot Nothing And RVerRet.Count > 0


        Catch ex As Exception

            ' Log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_GETTING_TAGOBS, ex)
            bResult = False

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Hands back the run verification with the lowest RecordId from a load of at most one row, or
    ''' Nothing with False when the load failed or returned no rows.
    ''' </summary>
    Friend Shared Function TryLoadFirstRunVerification(ByRef RunVer As RunVerification) As Boolean

        Dim RunVers As List(Of RunVerification) = Nothing
        RunVer = Nothing

        If LoadRunVerifications(1, RunVers) Then
            RunVer = RunVers(0)
        End If

        Return RunVer IsNot Nothing

    End Function

    ''' <summary>
    ''' Calls the run-verification processed procedure with this server's current time and the
    ''' record id. It returns True only when that procedure returns ErrorCode.Success; a failed open
    ''' or a logged exception gives False.
    ''' </summary>
    Friend Shared Function ClearRecordFlag(ByVal RecordId As Long) As Boolean

        Dim bResult As Boolean = False

        Try
            Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

                If TryOpenConnection(Conn) Then

                    Using Cmd As New SqlCommand(My.Resources.SQL.CORE_PKG_MARKRUNVERPROC, Conn)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_PROCESSED_TIME, Date.Now)
                        Cmd.Parameters.AddWithValue(My.Resources.SQL.PARAM_RECORD_ID, RecordId)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                        Cmd.ExecuteNonQuery()

                        bResult = Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = ErrorCode.Success

                    End Using

                End If

            End Using

        Catch ex As Exception
            ' log an error message
            Log(LogLevel.Error, My.Resources.CoreMessages.ERR_MARKING_RUNVER_PROCESSED, ex)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Reads every station row into Stations. The list is replaced first, so a failed open returns
    ''' False with an empty list. An exception during reading returns False but keeps the stations
    ''' added before it, because rows go straight into the caller's list.
    ''' </summary>
    Friend Shared Function LoadStationMasters(ByRef Stations As List(Of StationMaster)) As Boolean

        Dim bResult As Boolean = False

        Stations = New List(Of StationMaster)

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            ' Check to see if db is connected
            Select Case True

                Case TryOpenConnection(Conn)
                    Try
                        ' CONN IS OPEN. DB is connected here 

                        ' Create a command with the Stored Procedure name 
                        Using Cmd As New SqlCommand(My.Resources.SQL.UI_PKG_GETSTATIONS, Conn)

                            ' Create the Reader.
                            Using Reader As SqlDataReader = Cmd.ExecuteReader()

                                ' Loop through rows (stations) retrieved
                                While Reader.Read

                                    ' Create a new StationMaster object
                                    Dim Station As StationMaster = New StationMaster()

                                    ' Set properties 
                                    With Station
                                        .Name = Reader.GetAsString(My.Resources.SQL.COL_STNUI_NAME)
                                        .Description = Reader.GetAsString(My.Resources.SQL.COL_STNUI_DESCRIPTION)
                                        .IPAddress = Reader.GetAsString(My.Resources.SQL.COL_STNUI_IPADDRESS)
                                        .StationAlias = Reader.GetAsString(My.Resources.SQL.COL_STNUI_ALIAS)
                                        .StationId = Reader.GetAsInteger(My.Resources.SQL.COL_STNUI_ID)
                                    End With

                                    'Add to list 
                                    Stations.Add(Station)

                                End While

                                ' Set after the loop, so a table with no stations still returns
                                ' True with an empty list, unlike the tag and run-verification
                                ' loaders.
                                bResult = True

                            End Using

                        End Using

                    Catch ex As Exception

                        bResult = False
                        Log(LogLevel.Error, My.Resources.CoreMessages.ERR_GETTING_STATIONS, ex.Message)

                    End Try

            End Select
        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Sends all five station fields to the update procedure and returns True only when it returns
    ''' 0. A failed open returns False without logging here, and an exception logs its message and
    ''' returns False.
    ''' </summary>
    Friend Shared Function UpdateStationMaster(ByVal StnMaster As StationMaster) As Boolean

        Dim bResult As Boolean = False

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            If TryOpenConnection(Conn) Then
                Try
                    Using Cmd As SqlCommand = Conn.CreateCommand
                        Cmd.CommandText = My.Resources.SQL.UI_PKG_UPDATESTATION
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_DESCRIPTION, SqlDbType.VarChar).Value = If(CObj(StnMaster.Description), DBNull.Value)
                        ' The station-name parameter carries IPAddress, the value GetStationMaster
                        ' matches against a caller's remote address, while Name goes under its own
                        ' parameter below.
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STATION_NAME, SqlDbType.VarChar).Value = StnMaster.IPAddress
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_ALIAS, SqlDbType.VarChar).Value = If(CObj(StnMaster.StationAlias), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_ID, SqlDbType.Int).Value = StnMaster.StationId
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_NAME, SqlDbType.VarChar).Value = StnMaster.Name
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        ' Execute the SQL Stored Procedure
                        Cmd.ExecuteNonQuery()

                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                Catch ex As Exception

                    bResult = False
                    Log(LogLevel.Error, My.Resources.CoreMessages.ERR_UPDATING_STATION, ex.Message)

                End Try
            End If

        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Inserts a station row with the same parameter mapping as UpdateStationMaster, so IPAddress
    ''' again fills the station-name parameter. It returns True only on a 0 return; a failed open or
    ''' a logged exception gives False.
    ''' </summary>
    Friend Shared Function SaveStationMaster(ByVal StnMaster As StationMaster) As Boolean

        Dim bResult As Boolean = False

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            If TryOpenConnection(Conn) Then
                Try
                    Using Cmd As New SqlCommand(My.Resources.SQL.UI_PKG_INSERTSTATION, Conn)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_NAME, SqlDbType.VarChar).Value = StnMaster.Name
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_DESCRIPTION, SqlDbType.VarChar).Value = If(CObj(StnMaster.Description), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STATION_NAME, SqlDbType.VarChar).Value = StnMaster.IPAddress
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_ALIAS, SqlDbType.VarChar).Value = If(CObj(StnMaster.StationAlias), DBNull.Value)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_ID, SqlDbType.Int).Value = StnMaster.StationId
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        ' Execute the SQL Stored Procedure
                        Cmd.ExecuteNonQuery()

                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                Catch ex As Exception

                    bResult = False
                    Log(LogLevel.Error, My.Resources.CoreMessages.ERR_SAVING_STATION, ex.Message)

                End Try
            End If

        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Deletes the station of that name; True only when the procedure returns 0 (a row was deleted).
    ''' </summary>
    Friend Shared Function DeleteStation(ByVal Name As String) As Boolean

        Dim bResult As Boolean = False

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            If TryOpenConnection(Conn) Then
                Try
                    Using Cmd As New SqlCommand(My.Resources.SQL.UI_PKG_DELETESTATION, Conn)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_NAME, SqlDbType.VarChar).Value = Name
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        Cmd.ExecuteNonQuery()

                        ' A failed open or an exception also gives False, so False does not tell a
                        ' non-zero answer from the procedure apart from a failed database call.
                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                Catch ex As Exception

                    bResult = False
                    Log(LogLevel.Error, My.Resources.CoreMessages.ERR_DELETING_STATION, ex.Message)

                End Try
            End If

        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Returns True only when the procedure returns 0. Since a failed open or an exception also
    ''' gives False, False can mean either the procedure's non-zero answer or that the check could
    ''' not run.
    ''' </summary>
    Friend Shared Function StationNameExists(ByVal Name As String) As Boolean

        Dim bResult As Boolean = False

        Using Conn As New SqlConnection(StoragePaths.GetSqlConnectionString())

            If TryOpenConnection(Conn) Then
                Try
                    Using Cmd As New SqlCommand(My.Resources.SQL.UI_PKG_STATIONNAMEEXISTS, Conn)
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_STNUI_NAME, SqlDbType.VarChar).Value = Name
                        Cmd.Parameters.Add(My.Resources.SQL.PARAM_RETURN_VALUE, SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                        ' Execute the SQL Stored Procedure
                        Cmd.ExecuteNonQuery()

                        bResult = (Cmd.Parameters(My.Resources.SQL.PARAM_RETURN_VALUE).Value = 0)
                    End Using

                Catch ex As Exception

                    bResult = False
                    Log(LogLevel.Error, My.Resources.CoreMessages.ERR_CHECKING_STATION_NAME, ex.Message)

                End Try
            End If

        End Using

        Return bResult

    End Function

    ''' <summary>
    ''' Opens and disposes a connection to ConnStr only to see whether it opens, and returns the
    ''' Boolean boxed as Object. The shared database status changes only if ConnStr equals the
    ''' configured string exactly, and a failure is logged by TryOpenConnection either way.
    ''' </summary>
    Friend Shared Function TestConnection(ByVal ConnStr As String) As Object

        Dim result As Boolean = False

        Using newCon As New SqlConnection(ConnStr)
            result = TryOpenConnection(newCon)
        End Using

        Return result

    End Function

    ''' <summary>
    ''' Maps Connected to Open or Closed and records it, together with Message, on the given status
    ''' object, which is CoreServiceStatus for the only caller shown.
    ''' </summary>
    Private Shared Sub SetServiceStatus(ByVal S As ServiceStatus, ByVal Connected As Boolean, ByVal Message As String)
        Dim ss As ServiceStatus.ServiceState = ServiceStatus.ServiceState.Closed
        If Connected Then
            ss = ServiceStatus.ServiceState.Open
        Else
            ss = ServiceStatus.ServiceState.Closed
        End If

        ' The event fires only when the state flips between Open and Closed, so repeated
        ' failures raise it once. ErrMsg is still overwritten on every call, and with the shown
        ' callers it becomes empty after a success. Concurrent calls set the message and the
        ' state and raise the event in turn, so one flip raises the event once, with its own
        ' message.
        Dim Changed As Boolean
        ' Handlers of DBConnectionStateChange run while S is held. Any other thread that opens the
        ' configured connection therefore waits at this lock until they return, while a nested
        ' call on the same thread re-enters the lock.
        SyncLock S
            S.ErrMsg = Message
            Changed = (S.State <> ss)
            S.State = ss
            If Changed Then RaiseEvent DBConnectionStateChange(S)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Opens Conn and reports whether it reached the Open state, catching any exception from Open.
    ''' On failure, the exception text goes both to ErrMsg and to the log. On success, ErrMsg keeps
    ''' the caller's value, which is the empty default for callers that omit it.
    ''' </summary>
    Friend Shared Function TryOpenConnection(ByVal Conn As SqlConnection, Optional ByRef ErrMsg As String = "") As Boolean

        Dim Result As Boolean = False

        ' Only a connection with exactly the configured connection string updates the shared
        ' database status. A test against any other string leaves the status alone and raises no
        ' DBConnectionStateChange. It is compared before Open: an open connection's string leaves
        ' the password out.
        Dim Configured As Boolean = (Conn.ConnectionString = StoragePaths.GetSqlConnectionString())

        Try
            ' Open the connection
            Conn.Open()
            ' The state is read back after Open instead of being assumed from the absence of an
            ' exception.
            Result = (Conn.State = ConnectionState.Open)

        Catch ex As Exception
            Result = False
            ErrMsg = ex.Message
            Log(LogLevel.Error, My.Resources.CoreMessages.DB_CONNECTION_FAILURE_LOG, ex.Message)

        End Try

        If Configured Then
            ' Called on success and on failure alike, so the first success after a run of failures
            ' brings the status back to Open and raises the event once.
            SetServiceStatus(CoreServiceStatus, Result, ErrMsg)
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Returns the IP address text of the client making the current WCF call, read from the
    ''' incoming message properties. It works only while a WCF operation runs on this thread, since
    ''' OperationContext.Current is Nothing elsewhere. Two stations behind the same address are
    ''' therefore one station to this service.
    ''' </summary>
    Friend Shared Function GetRemoteEndpoint() As String

        Return TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address

    End Function

    ''' <summary>
    ''' Indicates that a Client is logging on or off.
    ''' </summary>
    ''' <param name="StnMaster"></param>
    ''' <param name="IsLoggedOn"></param>
    ''' <remarks></remarks>
    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)


    ''' <summary>
    ''' Indicates that the Status of the Station has been updated, and the
    ''' Client needs to be updated with the current information.
    ''' </summary>
    ''' <param name="StnMaster"></param>
    ''' <param name="StnStatus"></param>
    ''' <remarks></remarks>
    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)


    ''' <summary>
    ''' Indicates that a TagObservation has come in from a Client, and the client needs to be
    ''' updated with the information.
    ''' </summary>
    ''' <param name="StnMaster"></param>
    ''' <param name="TagObs"></param>
    ''' <remarks></remarks>
    Public Delegate Sub ClientTagObsReceivedDelegate(ByVal StnMaster As StationMaster, ByVal TagObs As TagObservation)

End Class
End Namespace

Namespace CabineTRACK.Talvonia.Core
''' <summary>
''' Reads a column by name; a NULL gives the type's default (Nothing for a String).
''' </summary>
Public Module DataReaderColumns
    ''' <summary>
    ''' Reader(Name) throws when no column has that name. CStr converts other column types by Visual
    ''' Basic rules, so an int column holding 5 gives "5".
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetAsString(ByVal Reader As IDataRecord, ByVal Name As String) As String
        Dim Value As Object = Reader(Name)
        Return If(IsDBNull(Value), Nothing, CStr(Value))
    End Function

    ''' <summary>
    ''' CInt rounds fractional values to the nearest even integer, so 2.5 gives 2, and it throws
    ''' OverflowException for values outside Int32 range, such as a large bigint.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetAsInteger(ByVal Reader As IDataRecord, ByVal Name As String) As Integer
        Dim Value As Object = Reader(Name)
        Return If(IsDBNull(Value), 0, CInt(Value))
    End Function

    ''' <summary>
    ''' NULL reads as 0, which the loaders use as a RecordId key, so two NULL ids collide in their
    ''' sorted lists.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetAsLong(ByVal Reader As IDataRecord, ByVal Name As String) As Long
        Dim Value As Object = Reader(Name)
        Return If(IsDBNull(Value), 0L, CLng(Value))
    End Function

    ''' <summary>
    ''' CDate returns a DateTime column value as it is and parses a string column by the current
    ''' culture's date rules.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetAsDate(ByVal Reader As IDataRecord, ByVal Name As String) As Date
        Dim Value As Object = Reader(Name)
        Return If(IsDBNull(Value), Date.MinValue, CDate(Value))
    End Function
End Module
End Namespace
