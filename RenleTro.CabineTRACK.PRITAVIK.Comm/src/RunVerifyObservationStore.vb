Imports RenleTro.CabineTRACK.CALVENEX
Imports System.Data.SqlServerCe
Imports RenleTro.Logger
Imports RenleTro.Data
Imports System.Threading
Imports System.IO

''' <summary>
''' Implements a blocking queue for RunVerification messages.
''' This queue is thread-safe and supports a single reader thread and
''' multiple writer threads. The reader thread may block waiting on
''' an available item by polling the ObservationsAvailable wait handle.
''' </summary>
Public Class RunVerifyObservationStore

    Private Const OBSV_STORE_DB_NAME_PRITAVIK As String = "RunVerifyObservationStorePRITAVIK.sdf"

    Private Const DB_VERSION As String = "1.0"
    Private Const DB_VERSION_FILE_NAME As String = "DBRVOSCWSVersion"

    ''' <summary>
    ''' IdentKey is assigned by the database and is the key used to delete a record after
    ''' upload. Column sizes here bound the lengths used by InsertObservation.
    ''' </summary>
    Private Const CREATE_OBSERVATION_TABLE_SQL As String =
        "CREATE TABLE ObservationLog ( " +
            "Timestamp datetime NOT NULL, " +
            "Warehouse nvarchar(2) NOT NULL, " +
            "RunNumber nvarchar(11) NOT NULL, " +
            "RunQty int NULL, " +
            "NumberGood int NULL, " +
            "NumberBad int NULL, " +
            "UserId int NULL, " +
            "IdentKey int IDENTITY(1,1) PRIMARY KEY " +
        ")"

    Private Shared COLUMN_NAMES As String() = {
        "Timestamp", "Warehouse", "RunNumber", "RunQty",
        "NumberGood", "NumberBad", "UserId", "IdentKey"}

    Private Class TABLE_SCHEMA
        Public TableName As String
        Public Indexes As List(Of String)
        Public CreateTableSql As String
        Public PostCreateStatements As List(Of String)

        Public Sub New(TableName As String, CreateSql As String)
            Me.TableName = TableName
            Me.CreateTableSql = CreateSql
            Me.PostCreateStatements = New List(Of String)
        End Sub

        Public Sub New(TableName As String, CreateSql As String, PostCreateSql As List(Of String))
            Me.New(TableName, CreateSql)
            Me.PostCreateStatements = PostCreateSql
        End Sub

        Public Function ValidateColumns(columnList As List(Of String)) As Boolean
        End Function
    End Class

    Private Shared TABLE_LIST As SortedList(Of String, TABLE_SCHEMA)

    Private mFacilityId As String
    Private mDbPath As String
    Private mDbVersionFilePath As String
    Private mConnectionString As String
    Private mIsInitialized As Boolean
    Private mDBManager As DBManager

    ''' <summary>
    ''' Wait handle that can be used to block waiting for a RunVerification
    ''' observation to become available on the store. This handle is set
    ''' whenever there is at least one item avaialble. It is cleared when
    ''' the last observation is retrieved from the store.
    ''' </summary>
    Private mObservationsAvailable As ManualResetEvent

    Private mNumberOfObservations As Integer

    ''' <summary>The store keeps its database and version file in folder StoragePath.</summary>
    Public Sub New(ByVal StoragePath As String)
        mFacilityId = My.Resources.FACILITY_ID_DEFAULT
        mDbPath = Path.Combine(StoragePath, OBSV_STORE_DB_NAME_PRITAVIK)
        mDbVersionFilePath = Path.Combine(StoragePath, DB_VERSION_FILE_NAME)
        mConnectionString = "Data Source=" & mDbPath
        mDBManager = New DBManager
        mObservationsAvailable = New ManualResetEvent(False)
        TABLE_LIST = New SortedList(Of String, TABLE_SCHEMA)
        TABLE_LIST.Add("ObservationLog", New TABLE_SCHEMA("ObservationLog", CREATE_OBSERVATION_TABLE_SQL))
    End Sub

    ''' <summary>
    ''' Returns the number of runverification observations currently stored.
    ''' </summary>
    Public ReadOnly Property ObservationCount As Integer
        Get
            ' This is the cached count, not a fresh query of the table.
            Return NumberOfObservations
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the store is empty; otherwise returns false.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' This reads the cached count, so it can differ from the table until the next Open
            ' or failed operation re-reads it.
            Return (NumberOfObservations = 0)
        End Get
    End Property

    ''' <summary>
    ''' Returns a wait handle that can be used to block waiting for
    ''' a runverification observation to become available on the store.
    ''' </summary>
    Public ReadOnly Property ObservationsAvailable As WaitHandle
        Get
            Return mObservationsAvailable
        End Get
    End Property


    ''' <summary>
    ''' Open the store. This verifies that the underlying
    ''' database exists; if it does not exist, then the
    ''' database is created. 
    ''' </summary>
    Public Sub Open()
        ' This must run before the existence check below, because an upgrade deletes the
        ' database file so that the next step recreates it in the current format.
        CheckDatabaseVersion()
        ' This will create a blank database if it does not
        ' already exist
        If (Not mDBManager.DatabaseExists(mDbPath)) Then
            mDBManager.CreateDatabase(mDbPath, mConnectionString)
        End If
        mDBManager.OpenDatabase(mConnectionString)
        If mDBManager.IsOpen Then
            If (Not mIsInitialized) Then
                mIsInitialized = mDBManager.CreateMissingTables()
            End If
            ' The queue persists across restarts, so the cached count is rebuilt from the
            ' table on every open rather than kept from before.
            NumberOfObservations = mDBManager.QueryObservationCount()
        Else
            ' With the database not open, forcing zero resets the wait handle so a reader is
            ' not woken for records it cannot read.
            NumberOfObservations = 0
        End If
    End Sub

    Private Sub CheckDatabaseVersion()

        Dim upgradeNeeded As Boolean = False
        Dim dbVersion As String = ""
        Dim dbDirectory As String = Path.GetDirectoryName(mDbPath)
        ' The directory is created here because the version file and backup live beside the
        ' database, even before the database exists.
        If (Not Directory.Exists(dbDirectory)) Then
            Directory.CreateDirectory(dbDirectory)
        End If

        ' Only the first line of the version file is compared with DB_VERSION; any other
        ' content forces an upgrade.
        If (File.Exists(mDbVersionFilePath)) Then
            Using reader As System.IO.StreamReader = New System.IO.StreamReader(mDbVersionFilePath)
                dbVersion = reader.ReadLine()
                If dbVersion <> DB_VERSION Then
                    upgradeNeeded = True
                End If
            End Using
        Else
            ' If version file is missing, then this is the first
            ' time running with the new database format and we
            ' need to run the upgrades.
            dbVersion = "1.0"
            upgradeNeeded = True
        End If

        If upgradeNeeded Then
            AppLogger.LogMsgUncond(LogLevel.Info, My.Resources.MSG_DB_FORMAT_UPGRADE, My.Resources.FACILITY_ID_DEFAULT, dbVersion, DB_VERSION)

            ' The backup is named from the facility id and the old version, e.g. facility "07"
            ' upgrading from "1.0" gives "07.1.0.bak" beside the version file. An existing
            ' backup of the same name is overwritten.
            Dim bakFilePath As String = Path.Combine(Path.GetDirectoryName(mDbVersionFilePath), String.Format("{0}.{1}.bak", mFacilityId, dbVersion))
            If (File.Exists(mDbPath)) Then
                File.Copy(mDbPath, bakFilePath, True)
            End If
            ' Records still queued in the old file are not carried over; they survive only in
            ' the backup copy. File.Delete does not throw when the file is absent, so a first
            ' run with no database is fine.
            File.Delete(mDbPath)

            ' The version file is written only after the old database is removed. If the
            ' process stops before this point, the upgrade runs again on the next open.
            Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(mDbVersionFilePath, False, System.Text.Encoding.UTF8)
                writer.WriteLine(DB_VERSION)
            End Using

            AppLogger.LogMsgUncond(LogLevel.Info, My.Resources.MSG_DB_FORMAT_UPGRADE_COMPLETE, My.Resources.FACILITY_ID_DEFAULT, dbVersion, DB_VERSION)

        End If

    End Sub


    ''' <summary>
    ''' Close the store. Persistently stored items are retained
    ''' and reloaded on open.
    ''' </summary>
    Public Sub Close()
        mDBManager.CloseDatabase()
        ' Clearing this makes the next Open check for missing tables again. The cached count
        ' and wait handle are left as they were until that Open.
        mIsInitialized = False
    End Sub

    ''' <summary>
    ''' Append a runverification observation to the store.
    ''' </summary>
    Public Sub Append(RunVer As RunVerification)
        ' Writers and the reader take turns on the connection and the count.
        SyncLock mDBManager
            If (mDBManager.InsertObservation(RunVer)) Then
                ' Going from zero to one here sets the wait handle and wakes a blocked reader.
                NumberOfObservations = NumberOfObservations + 1
            Else
                ' If the append fails (e.g., DB full, DB problem, e.t.c.)
                ' then force a refresh of the actual number of observations
                ' in the store by querying the number of records in the DB.
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_RVOS_APPEND_FAILED,
                    mFacilityId, RunVer)
                ' After a failed insert the cached count may no longer match the table, so it is
                ' re-read from the database instead of being left unchanged.
                NumberOfObservations = mDBManager.QueryObservationCount()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the oldest observation from the store and returns it to the
    ''' caller. This method is non-blocking; if there are no items in the
    ''' store, then false is returned.
    ''' </summary>
    ''' <param name="Identity">Returns the identity key for the observation</param>
    ''' <param name="RunVer">Returns the runverification data for the observation</param>
    ''' <returns>Returns true if an observation is present and was returned; otherwise, false.</returns>
    Public Function GetOldest(ByRef Identity As Integer, ByRef RunVer As RunVerification) As Boolean
        ' The row is only read, not removed. The caller must pass the returned Identity to
        ' DeleteObservation after a successful upload, or the same record is returned again.
        SyncLock mDBManager
            Return mDBManager.ReadOldest(Identity, RunVer)
        End SyncLock
    End Function

    ''' <summary>
    ''' Delete the specified observation from the store. This is called
    ''' when an observation is successfully uploaded to the server.
    ''' </summary>
    ''' <param name="Identity"></param>
    Public Sub DeleteObservation(Identity As Integer)

        SyncLock mDBManager
            If mDBManager.DeleteObservationRow(Identity) Then
                ' Reaching zero here resets the wait handle, so the reader blocks until the next
                ' Append.
                NumberOfObservations = NumberOfObservations - 1
            Else
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_RVOS_DELETE_FAILED,
                    mFacilityId, Identity)
                ' Failure to delete may indicate some DB problem (e.g., full).
                ' As a precaution, and force an update of the cached number
                ' of observations.
                NumberOfObservations = mDBManager.QueryObservationCount()
            End If
        End SyncLock

    End Sub

    Private Property NumberOfObservations As Integer
        Get
            Return mNumberOfObservations
        End Get
        Set(value As Integer)
            ' This keeps the wait handle in step with the cached count: it is set exactly when
            ' the count is above zero and reset at zero. Every change to the count must go
            ' through this property, or a waiting reader could sleep while records are queued,
            ' or spin on an empty store.
            mNumberOfObservations = value
            If (mNumberOfObservations > 0) Then
                mObservationsAvailable.Set()
            Else
                mObservationsAvailable.Reset()
            End If
        End Set
    End Property

    Private Class DBManager

        Inherits SqlCeConnectionManager

        Public Function DatabaseExists(DatabasePath As String) As Boolean
            Return File.Exists(DatabasePath)
        End Function


        Public Function GetTableNames(ByRef TableList As List(Of String)) As Boolean
            TableList = Nothing
            Try
                TableList = New List(Of String)
                Using rdr As System.Data.IDataReader = ExecuteQuery(
                    "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES " +
                    "WHERE TABLE_NAME <> '__SysManLogTable__'")
                    Do While (rdr.Read)
                        TableList.Add(GetStringValue(rdr.Item("TABLE_NAME"), "", True))
                    Loop
                End Using
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_LIST_TABLES_FAILED,
                    My.Resources.FACILITY_ID_DEFAULT, ex)
            End Try
            Return False
        End Function


        Public Function GetColumnNames(TableName As String, ByRef ColumnList As List(Of String)) As Boolean
            ColumnList = Nothing
            Try
                ColumnList = New List(Of String)
                Dim rdr As System.Data.IDataReader = ExecuteQuery(String.Format(
                    "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS " +
                    "WHERE TABLE_NAME = {0}", AsValueString(TableName, 128, False)))
                Do While (rdr.Read)
                    ColumnList.Add(GetStringValue(rdr.Item("COLUMN_NAME"), "", True))
                Loop
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_LIST_COLUMNS_FAILED,
                                 My.Resources.FACILITY_ID_DEFAULT, ex)
            End Try
            Return False
        End Function

        Public Function ColumnExists(TableName As String, ColumnName As String, ByRef Exists As Boolean) As Boolean
            Exists = False
            Try
                Dim count As Integer = 0
                count = ExecuteCountQuery(String.Format(
                    "SELECT COUNT(COLUMN_NAME) FROM INFORMATION_SCHEMA.COLUMNS " +
                    "WHERE TABLE_NAME = {0} AND COLUMN_NAME = {1}", AsValueString(TableName, 128, False), AsValueString(ColumnName, 128, False)))
                ' The return value only reports whether the query ran. Exists is true only
                ' when exactly one matching column was counted.
                Exists = (count = 1)
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_CHECK_FOR_COLUMN_FAILED,
                             My.Resources.FACILITY_ID_DEFAULT, ex)
            End Try
            Return False
        End Function

        Public Function CreateMissingTables() As Boolean
            Dim result As Boolean = False
            If (Not IsOpen) Then
                Return False
            End If

            ' Create any table that is missing from the database.
            Dim tableList As List(Of String) = Nothing
            If (GetTableNames(tableList)) Then
                result = True
                ' Only tables absent from the database are created; an existing table is not
                ' checked against its schema.
                For Each item As KeyValuePair(Of String, TABLE_SCHEMA) In TABLE_LIST
                    If (Not (tableList.Contains(item.Key))) Then
                        AppLogger.LogMsg(LogLevel.Info, My.Resources.MSG_DB_INIT_TABLE_NOT_FOUND, My.Resources.FACILITY_ID_DEFAULT, item.Key)
                        Try
                            ExecuteNonQuery(item.Value.CreateTableSql)
                            ' Post-create statements run only right after their table is
                            ' created, never on a table that already existed.
                            For Each sql As String In item.Value.PostCreateStatements
                                ExecuteNonQuery(sql)
                            Next
                            AppLogger.LogMsg(LogLevel.Info, My.Resources.MSG_DB_INIT_TABLE_CREATED, My.Resources.FACILITY_ID_DEFAULT, item.Key)
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Warning, My.Resources.MSG_DB_INIT_FAILED, ex)
                            result = False
                        End Try
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Create a new database file given path and connection string.
        ''' </summary>
        ''' <param name="DatabasePath"></param>
        ''' <param name="ConnectionString"></param>
        ''' <returns></returns>
        Public Function CreateDatabase(DatabasePath As String, ConnectionString As String) As Boolean

            Try
                Dim dbDirectory As String = Path.GetDirectoryName(DatabasePath)
                If (Not Directory.Exists(dbDirectory)) Then
                    Directory.CreateDirectory(dbDirectory)
                End If

                ' Create empty database file
                Using SqlEng As New SqlCeEngine(ConnectionString)
                    ' This creates the file; the tables are added below through a separate
                    ' connection that is closed before the manager opens its own.
                    SqlEng.CreateDatabase()
                End Using

                ' Initialize the tables and indices used by the app
                Using connection As New SqlCeConnection(ConnectionString)
                    connection.Open()
                    CreateDatabaseTables(connection)
                    connection.Close()
                End Using

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_CREATE_FAILED,
                    My.Resources.FACILITY_ID_DEFAULT, ex)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Creates the database tables.
        ''' </summary>
        ''' <param name="con">The SqlCeConnection used to create the tables.</param>
        ''' <returns></returns>
        Private Function CreateDatabaseTables(con As SqlCeConnection) As Boolean

            Try
                ' TABLE_LIST is a SortedList, so tables are created in name order, not in the
                ' order they were added.
                For Each item As TABLE_SCHEMA In TABLE_LIST.Values
                    ' Each table has its own Try, so a failure on one table is logged and the
                    ' remaining tables are still created. The function still returns True in
                    ' that case.
                    Try
                        Dim cmd As SqlCeCommand = con.CreateCommand()
                        cmd.CommandText = item.CreateTableSql
                        cmd.ExecuteNonQuery()
                        For Each sql As String In item.PostCreateStatements
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        Next
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_CREATE_TABLES_FAILED,
                                                    My.Resources.FACILITY_ID_DEFAULT, ex)
                    End Try
                Next
                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_CREATE_TABLES_FAILED,
                    My.Resources.FACILITY_ID_DEFAULT, ex)
            End Try

            Return False

        End Function

        Public Function QueryObservationCount() As Integer
            Return ExecuteSingleIntegerQuery(
                "SELECT COUNT(IdentKey) FROM ObservationLog")
        End Function

        Public Function InsertObservation(RunVer As RunVerification) As Boolean

            Try
                Dim sql As String = String.Format(
                    "INSERT INTO [ObservationLog] " +
                        "([Timestamp], [Warehouse], [RunNumber], [RunQty], " +
                         "[NumberGood], [NumberBad], [UserId] ) " +
                    "VALUES ({0}, {1}, {2}, {3}, {4}, {5}, {6})",
                        AsValueString(RunVer.CreateDate, SqlDbType.DateTime, False),
                        AsValueString(RunVer.Warehouse, 2, False),
                        AsValueString(RunVer.RunNumber, 11, False),
                        AsValueString(RunVer.RunQty),
                        AsValueString(RunVer.NumberGood),
                        AsValueString(RunVer.NumberBad),
                        AsValueString(RunVer.CreateUser))
                ' The insert counts as successful only when exactly one row was written.
                Return (ExecuteNonQuery(sql) = 1)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_ADD_OBSV_FAILED, ex.Message)
            End Try

            Return False

        End Function

        Public Function ReadOldest(ByRef Identity As Integer, ByRef RunVer As RunVerification) As Boolean

            Dim success As Boolean = False

            Try
                Dim rdr As SqlCeDataReader = ExecuteQuery(
                    "SELECT TOP 1 * FROM ObservationLog ORDER BY Timestamp")
                If (rdr IsNot Nothing) Then
                    Try
                        If (rdr.Read()) Then
                            Identity = CInt(rdr.Item("IdentKey"))
                            RunVer = New RunVerification()
                            ' A null timestamp comes back as Date.MinValue.
                            RunVer.CreateDate = GetDateValue(rdr.Item("Timestamp"), Date.MinValue)
                            RunVer.Warehouse = GetStringValue(rdr.Item("Warehouse"), My.Resources.WAREHOUSE_UNKNOWN, True)
                            RunVer.RunNumber = GetStringValue(rdr.Item("RunNumber"), "", True)
                            ' Null counts come back as -1 and a null user as 0, so the caller
                            ' can tell a missing value from a real zero count.
                            RunVer.RunQty = GetIntegerValue(rdr.Item("RunQty"), -1)
                            RunVer.NumberGood = GetIntegerValue(rdr.Item("NumberGood"), -1)
                            RunVer.NumberBad = GetIntegerValue(rdr.Item("NumberBad"), -1)
                            RunVer.CreateUser = GetIntegerValue(rdr.Item("UserId"), 0)
                            success = True
                        End If
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_GET_OLDEST_ERROR, ex)
                        success = False
                    Finally
                        rdr.Close()
                    End Try
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_GET_OLDEST_ERROR, ex)
            End Try
            Return success
        End Function

        Public Function DeleteObservationRow(Identity As Integer) As Boolean
            Try
                Dim sql As String = String.Format(
                    "DELETE FROM ObservationLog WHERE IdentKey={0}",
                        AsValueString(Identity))
                ' Success means exactly one row was removed. Deleting an identity that is
                ' already gone returns false, and the caller then re-reads the count.
                Return (ExecuteNonQuery(sql) = 1)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.MSG_DB_DELETE_OBSV_ERROR, ex)
            End Try
            Return False
        End Function

    End Class

End Class
