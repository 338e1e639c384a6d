Imports RenleTro.Logger
Imports System.Threading
Imports CabineTRACK.Talvonia.Core
Imports System.Data.Common
Imports System.Data.SqlClient
Imports CabineTRACK.Talvonia.Core.TalvoniaCoreGlobals

Namespace CabineTRACK.Talvonia.Core

    ''' <summary>
    ''' Runs on its own thread, copying the configured ODBC tables into SQL Server on a fixed
    ''' interval with retries, and periodically deleting expired host rows.
    ''' </summary>
    Public Class DataSnapshotManager
        Inherits RenleTro.Threading.ThreadManager

#Region "Class Member Properties and Accessors"

        ''' <summary>
        ''' Guards the connection strings, the table list and all database work, so removals,
        ''' snapshots and configuration changes never overlap.
        ''' </summary>
        Protected mLockObject As Object = New Object
        ''' <summary>
        ''' A ManualResetEvent stays signalled until ThreadMain resets it, so several requests made
        ''' before the loop notices them collapse into one snapshot.
        ''' </summary>
        Protected mForceSnapshotEvent As ManualResetEvent

        Protected mSrcOdbcConnStr As String
        Protected mDstSqlConnStr As String

        Protected mTableNames As List(Of String)
        Protected mNextCopyHostTableTime As Date
        Protected mNextRemoveExpiredHostRecordsTime As Date

        ''' <summary>
        ''' Written only by GetTableSnapshots and read without the lock.
        ''' </summary>
        Protected mCopyingTables As Boolean = False
        Protected mConsecutiveFailedAttempts As Integer = 0

        ''' <summary>The snapshot schedule: every hour; after a failure again in 5 minutes, up to 4 times.</summary>
        Private Const IniCopyTableOnHostDatabaseInterval As Integer = 3600
        Private Const IniRetryInterval As Integer = 5
        Private Const IniRetryFailures As Integer = 4

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Data snapshot manager"
            End Get
        End Property

        Public ReadOnly Property NextCopyHostTableTime As Date
            Get
                Return mNextCopyHostTableTime
            End Get
        End Property

        Public ReadOnly Property CopyingTables As Boolean
            Get
                Return mCopyingTables
            End Get
        End Property

#End Region

#Region "Class Member Functions"

        Public Sub New(ByVal SrcOdbcConnStr As String, ByVal DstSqlConnStr As String, Optional ByVal InitTableNames As List(Of String) = Nothing)
            mForceSnapshotEvent = New ManualResetEvent(False)
            SetSqlConnectionStrings(SrcOdbcConnStr, DstSqlConnStr)
            SetTableNames(InitTableNames)
        End Sub

        Public Sub SetSqlConnectionStrings(ByVal SrcOdbcConnStr As String, ByVal DstSqlConnStr As String)
            SyncLock mLockObject
                mSrcOdbcConnStr = SrcOdbcConnStr
                mDstSqlConnStr = DstSqlConnStr
            End SyncLock
        End Sub

        ''' <summary>
        ''' Replaces the list wholesale, storing names upper-cased and without duplicates. Nothing
        ''' yields an empty list, so the thread then copies and purges no tables.
        ''' </summary>
        Public Sub SetTableNames(ByVal TableNames As List(Of String))
            SyncLock mLockObject
                mTableNames = New List(Of String)
                If TableNames IsNot Nothing Then
                    For Each TableName As String In TableNames
                        TableName = TableName.ToUpper
                        If Not mTableNames.Contains(TableName) Then
                            mTableNames.Add(TableName)
                        End If
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' The name is stored as given, unlike SetTableNames, and the duplicate check is
        ''' case-sensitive, so "proctl" and "PROCTL" would both be kept.
        ''' </summary>
        Public Sub AddTable(ByVal TableName As String)
            SyncLock mLockObject
                If Not mTableNames.Contains(TableName) Then
                    mTableNames.Add(TableName)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' The result of Set is unused. A request made while a snapshot is running triggers another
        ''' snapshot on the following pass.
        ''' </summary>
        Public Sub PerformDataSnapshotNow()
            Dim QueueSuccess As Boolean = mForceSnapshotEvent.Set()
        End Sub

        ''' <summary>
        ''' Main entry point for the object's thread.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ThreadMain()

            Logger(LogLevel.Verbose, "Started data snapshot manager")

            ' Build the array of wait handles that this process will need to monitor
            Dim WaitHandles() As WaitHandle = {StopEvent,
                                               mForceSnapshotEvent}

            ' Set up the thread's past-event status
            Dim ThreadHasStopped As Boolean = False

            ' Set up the next update time for each interval
            mNextCopyHostTableTime = Now.AddSeconds(-IniCopyTableOnHostDatabaseInterval)
            ' Both schedule times start one interval in the past, so the first pass takes a
            ' snapshot immediately and the expiry removal is due as soon as no snapshot is
            ' pending. For example, an interval of 3600 sets both to an hour ago.
            mNextRemoveExpiredHostRecordsTime = Now.AddSeconds(-IniCopyTableOnHostDatabaseInterval)

            ' Remove the expired records from each table
            For Each TableName As String In mTableNames
                ' Startup removal uses a cutoff of HostRecordExpirationDays days before now; its
                ' results are not checked.
                Dim RecordsRemoved As Boolean = RemoveExpiredRecords(Now.AddDays(-App.Configuration.HostRecordExpirationDays), TableName)
            Next

            mConsecutiveFailedAttempts = 0

            ' Each pass checks the stop event first, then a due or requested snapshot, then expiry
            ' removal, and only otherwise waits. Removal never runs on a pass that takes a
            ' snapshot.
            Do Until ThreadHasStopped

                Try

                    ' A timeout of 0 polls the event without blocking.
                    If StopEvent.WaitOne(0, True) Then

                        ' The stop event has been set.
                        ThreadHasStopped = True

                    ElseIf mForceSnapshotEvent.WaitOne(0, True) OrElse (Now - mNextCopyHostTableTime).TotalSeconds >= 0 Then

                        ' A snapshot was requested or the DataSnapshot interval has elapsed
                        Dim bForceSnapshot As Boolean = mForceSnapshotEvent.Reset()
                        ' The event is reset before the copy starts, so a request made while
                        ' tables are being copied stays signalled and causes another snapshot on
                        ' the next pass instead of being lost.
                        If GetTableSnapshots() Then
                            mNextCopyHostTableTime = Now.AddSeconds(IniCopyTableOnHostDatabaseInterval)
                            mConsecutiveFailedAttempts = 0
                        Else
                            ' Only reset the copy host table time if the configured number of attempts fails in a row.
                            mConsecutiveFailedAttempts += 1
                            ' Failures retry after IniRetryInterval minutes until more than
                            ' IniRetryFailures failures in a row, then wait a full interval. For
                            ' example, with IniRetryFailures = 3 and IniRetryInterval = 5,
                            ' failures 1 to 3 retry five minutes later. Failure 4 schedules the
                            ' next attempt one full interval ahead and clears the counter. The
                            ' retry interval is in minutes, while the copy interval is in seconds.
                            If mConsecutiveFailedAttempts > IniRetryFailures Then
                                mNextCopyHostTableTime = Now.AddSeconds(IniCopyTableOnHostDatabaseInterval)
                                Logger(LogLevel.Warning, "Ignoring the last {0} failed attempts to copy tables; resetting next copy host table time to {1:dd-MMM-yyyy HH:mm:ss}...", mConsecutiveFailedAttempts, mNextCopyHostTableTime)
                                mConsecutiveFailedAttempts = 0
                            Else
                                mNextCopyHostTableTime = Now.AddMinutes(IniRetryInterval)
                            End If
                        End If
                        Logger(LogLevel.Information, "Next copy host table time is {0:dd-MMM-yyyy HH:mm:ss}", mNextCopyHostTableTime)

                    Else

                        ' If the next expired record remove time has elapsed then do it
                        If (Now - mNextRemoveExpiredHostRecordsTime).TotalSeconds >= 0 Then
                            For Each TableName As String In mTableNames
                                ' The next removal time moves forward when any table's delete
                                ' succeeds. If every delete fails, it stays in the past and
                                ' removal is attempted again after the retry interval (below).
                                If RemoveExpiredRecords(Now.AddDays(-App.Configuration.HostRecordExpirationDays), TableName) Then
                                    mNextRemoveExpiredHostRecordsTime = Now.AddSeconds(IniCopyTableOnHostDatabaseInterval)
                                End If

                            Next
                            If (Now - mNextRemoveExpiredHostRecordsTime).TotalSeconds >= 0 Then WaitHandle.WaitAny(WaitHandles, IniRetryInterval * 60000, True)

                        Else

                            ' Allow for additional events
                            Dim TempIndex As Integer = WaitHandle.WaitAny(WaitHandles, 1000, True)

                        End If

                    End If

                Catch ex As Exception
                    ' Any exception is logged and the loop continues, so only the stop event ends
                    ' the thread.
                    Logger(LogLevel.Exception, "Ignoring exception thrown processing timer event: {0}", ex)
                End Try

            Loop

            Logger(LogLevel.Verbose, "Stopping data snapshot manager")

        End Sub

        ''' <summary>
        ''' Deletes rows whose R1CRDT is before ExpirationDate, formatted as a query literal by
        ''' NAAPDate.FromDate. Returns True once the DELETE executes, including when no rows match.
        ''' It holds the shared lock, so it waits for any snapshot in progress.
        ''' </summary>
        Public Function RemoveExpiredRecords(ByVal ExpirationDate As Date, ByVal TableName As String) As Boolean

            ' Assume failure until the records have been removed
            Dim bSuccess As Boolean = False

            ' Enclose the function in the global lock as well
            Try

                ' Prevent other operations from happening
                SyncLock mLockObject

                    ' Attempt to connect to the database.
                    Dim RFIDDataHost As New SqlConnection(mDstSqlConnStr)

                    Try

                        ' Open the database connection
                        RFIDDataHost.Open()

                        ' Set up a read command for this connection
                        Dim SQLCmd As SqlCommand = RFIDDataHost.CreateCommand

                        ' Delete any records from the host that occured before the expiration 
                        ' date.  These records have already been snapshotted on to the host.
                        SQLCmd.CommandText =
                            $"DELETE FROM {TableName}
                        WHERE 
                            R1CRDT < {NAAPDate.FromDate(ExpirationDate, queryString:=True)}"

                        ' Attempt to execute the query on our current connection.  At this 
                        ' point there are two possible results:
                        ' 
                        ' 1. The server is not listening - Exception Condition 1
                        ' 2. The server doesn't handle this query - return -1
                        ' 
                        Dim RowsAffected As Integer = SQLCmd.ExecuteNonQuery

                        ' If we got here, then everything went OK...
                        bSuccess = True

                    Catch Exception As Exception

                        Logger(LogLevel.Exception, "Could not remove rows from table: {0}", Exception)

                    Finally

                        ' Make sure we close the database connection
                        RFIDDataHost.Close()

                    End Try

                End SyncLock

            Catch Exception As Exception

                Logger(LogLevel.Exception, "Could not remove expired records: {0}", Exception)

            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Both connections are opened under the lock, but CopyTable and AppendTable close them in
        ''' their Finally blocks. Each later call reopens them because both methods open any
        ''' connection they find closed. Each table therefore gets fresh connections, and a
        ''' connection string changed mid-pass can't take effect because SetSqlConnectionStrings
        ''' waits on the same lock.
        ''' </summary>
        Public Function GetTableSnapshots() As Boolean

            Dim bSuccess As Boolean

            ' The flag is set before waiting on the lock, so it also reads True while a removal or
            ' configuration change holds the lock.
            mCopyingTables = True

            Try

                Dim TablesCopied As Integer = 0

                SyncLock mLockObject

                    Dim SrcConn As New Odbc.OdbcConnection(mSrcOdbcConnStr)
                    Try
                        SrcConn.Open()
                    Catch Exception As Exception
                        Logger(LogLevel.Exception, "Could not connect to the host database: {0}", Exception)
                        ' Returning inside SyncLock releases the lock, and the Finally below still
                        ' clears mCopyingTables.
                        Return False
                    End Try

                    Dim DstConn As New SqlConnection(mDstSqlConnStr)
                    Try
                        DstConn.Open()
                    Catch Exception As Exception
                        Logger(LogLevel.Exception, "Could not connect to the host database: {0}", Exception)
                        SrcConn.Close()
                        Return False
                    End Try

                    For Each TableName As String In mTableNames
                        If CopyTable(SrcConn, DstConn, TableName) Then
                            ' The "proctl" append runs once after every table that copies
                            ' successfully, so with four tables it runs four times per pass; each
                            ' run replaces the rows of its window, so none is appended twice. Its
                            ' result is ignored; only CopyTable decides whether a table counts as
                            ' copied.
                            If AppendTable(SrcConn, DstConn, "proctl") Then

                            End If
                            TablesCopied += 1
                        Else
                            Logger(LogLevel.Warning, "Could not copy table on host: {0}", TableName)
                        End If
                    Next
                End SyncLock

                ' Success needs every table of the list copied in this pass. For example, with
                ' four names in mTableNames and three copied, this is False and the retry
                ' schedule in ThreadMain applies.
                bSuccess = (TablesCopied = mTableNames.Count)

            Catch Exception As Exception

                Logger(LogLevel.Exception, "Could not close the database: {0}", Exception)
                bSuccess = False

            Finally

                mCopyingTables = False

            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Reads every column of the source table and writes into a destination table of the same
        ''' name.
        ''' </summary>
        Public Function CopyTable(ByVal Source As IDbConnection,
                                  ByVal Destination As IDbConnection,
                                  ByVal TableName As String) As Boolean
            Return CopyTable(Source,
                             "SELECT * FROM " & TableName,
                             Destination,
                             TableName)
        End Function

        ''' <summary>
        ''' Replaces the whole contents of DstTableName with the rows returned by SourceSql. The
        ''' delete and every insert share one transaction, so any failure rolls back to the previous
        ''' contents. Column names come from the source reader's schema and must exist under the
        ''' same names in the destination table. Both connections are closed on exit, including ones
        ''' passed in already open.
        ''' </summary>
        Public Function CopyTable(ByVal Source As IDbConnection,
                                  ByVal SourceSql As String,
                                  ByVal Destination As IDbConnection,
                                  ByVal DstTableName As String) As Boolean

            Dim bSuccess As Boolean = False

            Try

                ' Open the connections if necessary
                If Source.State = ConnectionState.Closed Then
                    Source.Open()
                End If
                If Destination.State = ConnectionState.Closed Then
                    Destination.Open()
                End If

                ' Generate a data reader to be used for the update
                Dim rdrSrc As IDataReader
                Dim SrcCmd As IDbCommand = Source.CreateCommand
                SrcCmd.CommandText = SourceSql
                rdrSrc = SrcCmd.ExecuteReader

                ' Start building the destination command
                Dim DstCmd As IDbCommand = Destination.CreateCommand

                ' Lists in which to store field and parameter names
                Dim lstFields As New List(Of String)
                Dim lstParams As New List(Of String)

                ' Loop through all the fields in the data table generating fields and
                ' parameters for the append query
                For Each SrcColumn As DataRow In rdrSrc.GetSchemaTable.Rows

                    ' Get the current field name
                    Dim sDstFldName As String = CStr(SrcColumn(SchemaTableColumn.ColumnName))

                    ' Build the parameter name
                    Dim sParamName As String = "@" & sDstFldName

                    ' Set the source column and name of the parameter
                    Dim DstParam As IDbDataParameter = DstCmd.CreateParameter
                    ' SourceColumn is what the insert loop uses to fetch each row's value by name
                    ' from the reader.
                    DstParam.SourceColumn = sDstFldName
                    DstParam.ParameterName = sParamName

                    ' For String types, set as String
                    If CType(SrcColumn("DataType"), Type).ToString = "System.String" Then
                        DstParam.DbType = DbType.String
                    End If

                    ' For DateTime types, set as DateTime
                    If CType(SrcColumn("DataType"), Type).ToString = "System.DateTime" Then
                        DstParam.DbType = DbType.DateTime
                    End If

                    ' Add this parameter and field to the lists
                    DstCmd.Parameters.Add(DstParam)
                    lstFields.Add(sDstFldName)
                    lstParams.Add(sParamName)

                Next

                ' Start a transaction
                Dim DstTrans As IDbTransaction = Destination.BeginTransaction

                Try

                    ' Clear the destination table
                    Dim DstDeleteCmd As IDbCommand = Destination.CreateCommand
                    ' SqlClient rejects a command on a connection with a pending local transaction
                    ' unless the command's Transaction is set. The delete and the insert both need
                    ' it.
                    DstDeleteCmd.Connection = Destination
                    DstDeleteCmd.Transaction = DstTrans
                    DstDeleteCmd.CommandText = "DELETE FROM " & DstTableName
                    DstDeleteCmd.ExecuteNonQuery()

                    ' Set the connection, transaction and query text of the insert command
                    DstCmd.Connection = Destination
                    DstCmd.Transaction = DstTrans
                    ' The statement is built once. The same parameter objects are reused for every
                    ' row with new values, and their names come from the source column names with
                    ' "@" prepended.
                    DstCmd.CommandText = $"INSERT INTO {DstTableName} ({String.Join(",", lstFields)}) VALUES ({String.Join(",", lstParams)})"

                    ' Loop through the rows in the source table, inserting each into the destination table
                    Do While rdrSrc.Read

                        For Each InsertParam As IDbDataParameter In DstCmd.Parameters

                            Dim FieldValue As Object = rdrSrc(InsertParam.SourceColumn)

                            ' Dates before 1900 are stored as nulls
                            If InsertParam.DbType = DbType.DateTime Then
                                If Not IsDBNull(FieldValue) Then
                                    Dim FieldDate As Date = CDate(FieldValue)
                                    If FieldDate.Year < 1900 Then
                                        FieldValue = DBNull.Value
                                    End If
                                End If
                            End If

                            InsertParam.Value = FieldValue

                        Next

                        Dim RowsInserted As Integer = DstCmd.ExecuteNonQuery()

                    Loop

                    ' An empty source still commits, leaving the destination table empty.
                    DstTrans.Commit()

                    bSuccess = True

                Catch Exception As Exception

                    Logger(LogLevel.Exception, "Could not process table copy: {0}", Exception)

                    ' The rollback has its own handler so that a rollback failure is logged and
                    ' the method still returns False rather than throwing.
                    Try

                        DstTrans.Rollback()

                    Catch Exception2 As Exception

                        Logger(LogLevel.Exception, "Could not process table copy: {0}", Exception2)

                    End Try

                End Try

            Catch Exception As Exception

                Logger(LogLevel.Exception, "Could not process table copy: {0}", Exception)

            Finally

                ' Callers that reuse these connections rely on the next CopyTable or AppendTable
                ' call reopening them.
                Destination.Close()
                Source.Close()

            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Appends source rows whose R1CRDT is later than seven days before now into the
        ''' destination table of the same name, in place of the rows of those days that an earlier
        ''' call appended.
        ''' </summary>
        Public Function AppendTable(ByVal Source As IDbConnection,
                                  ByVal Destination As IDbConnection,
                                  ByVal TableName As String) As Boolean
            Dim Window As String = "R1CRDT > " & NAAPDate.FromDate(DateAdd(DateInterval.Day, -7, Now), queryString:=True)
            Return AppendTable(Source,
                             $"SELECT * FROM {TableName} WHERE {Window}",
                             Destination,
                             TableName,
                             Window)
        End Function

        ''' <summary>
        ''' All source rows are loaded into memory and the reader is closed before any insert runs;
        ''' a row that can't be loaded is logged and nothing is appended. Then the destination's
        ''' rows that DstReplaceWhere (if given) selects are deleted. The inserts are not wrapped in
        ''' a transaction, and an insert error stops the remaining rows. Rows already inserted stay
        ''' in the destination. bSuccess is set after the insert block whether or not it logged an
        ''' error; it is False only when opening the connections or loading the source rows fails.
        ''' </summary>
        Public Function AppendTable(ByVal Source As IDbConnection,
                                  ByVal SourceSql As String,
                                  ByVal Destination As IDbConnection,
                                  ByVal DstTableName As String,
                                  Optional ByVal DstReplaceWhere As String = Nothing) As Boolean

            Dim bSuccess As Boolean = False

            Try

                ' Open the connections if necessary
                If Source.State = ConnectionState.Closed Then
                    Source.Open()
                End If
                If Destination.State = ConnectionState.Closed Then
                    Destination.Open()
                End If

                ' Generate a data reader to be used for the update
                Dim SrcCmd As IDbCommand = Source.CreateCommand
                SrcCmd.CommandText = SourceSql
                Dim rdrSrc As IDataReader = SrcCmd.ExecuteReader

                ' Load the rows of the source table
                Dim RFIDP1Rows As New List(Of RFIDP1Row)

                Try

                    While rdrSrc.Read
                        Dim TempRow As New DataSnapshotManager.RFIDP1Row
                        ' Each value is taken as String (Nothing for a NULL, which a number
                        ' property takes as 0) and then converted implicitly to the property's
                        ' Integer or Double type. A non-numeric value throws here.
                        TempRow.R1WH = FieldText(rdrSrc!R1WH)
                        TempRow.R1RN11 = FieldText(rdrSrc!R1RN11)
                        TempRow.R1MR11 = FieldText(rdrSrc!R1MR11)
                        TempRow.R1SEQNum = FieldText(rdrSrc!R1SEQNum)
                        TempRow.R1RESNum = FieldText(rdrSrc!R1RESNum)
                        TempRow.R1ONLL = FieldText(rdrSrc!R1ONLL)
                        TempRow.R1ONHL = FieldText(rdrSrc!R1ONHL)
                        TempRow.R1CUST = FieldText(rdrSrc!R1CUST)
                        TempRow.R1COMP = FieldText(rdrSrc!R1COMP)
                        TempRow.R1MODL = FieldText(rdrSrc!R1MODL)
                        TempRow.R1BTPN = FieldText(rdrSrc!R1BTPN)
                        TempRow.R1QTY = FieldText(rdrSrc!R1QTY)
                        TempRow.R1PNWD = FieldText(rdrSrc!R1PNWD)
                        TempRow.R1PNLN = FieldText(rdrSrc!R1PNLN)
                        TempRow.R1PNWA = FieldText(rdrSrc!R1PNWA)
                        TempRow.R1PNLA = FieldText(rdrSrc!R1PNLA)
                        TempRow.R1DRWD = FieldText(rdrSrc!R1DRWD)
                        TempRow.R1DRLN = FieldText(rdrSrc!R1DRLN)
                        TempRow.R1JOB = FieldText(rdrSrc!R1JOB)
                        TempRow.R1CRDT = FieldText(rdrSrc!R1CRDT)
                        TempRow.R1CRTM = FieldText(rdrSrc!R1CRTM)
                        TempRow.R1LDDT = FieldText(rdrSrc!R1LDDT)
                        TempRow.R1LDTM = FieldText(rdrSrc!R1LDTM)
                        TempRow.R1PRCD = FieldText(rdrSrc!R1PRCD)
                        TempRow.R1PROF = FieldText(rdrSrc!R1PROF)
                        TempRow.R1PRDP = FieldText(rdrSrc!R1PRDP)
                        TempRow.R1UCDP = FieldText(rdrSrc!R1UCDP)
                        TempRow.R1UCEL = FieldText(rdrSrc!R1UCEL)

                        ' Add this record to the list of rows to append
                        RFIDP1Rows.Add(TempRow)
                    End While

                Catch ex As Exception

                    ' Stop at the first record that cannot be loaded: nothing is appended.
                    Logger(LogLevel.Exception, "Could not load a row of the source table: {0}", ex)
                    Return False

                Finally

                    rdrSrc.Close()

                End Try


                Dim DstCmd As IDbCommand = Destination.CreateCommand

                ' Start the insert statement
                Dim DstInsert As String = "Insert Into " + DstTableName + " (R1WH,R1RN11,R1MR11,R1SEQNum,R1RESNum,R1ONLL,R1ONHL,R1CUST,R1COMP,R1MODL,R1BTPN,R1QTY,R1PNWD,R1PNLN,R1PNWA,R1PNLA,R1DRWD,R1DRLN,R1JOB,R1CRDT,R1CRTM,R1LDDT,R1LDTM,R1PRCD,R1PROF,R1PRDP,R1UCDP,R1UCEL) "

                ' Start the values clause
                Dim DstValues As String = " VALUES "

                Try

                    DstCmd.Connection = Destination

                    If DstReplaceWhere IsNot Nothing Then
                        DstCmd.CommandText = $"DELETE FROM {DstTableName} WHERE {DstReplaceWhere}"
                        DstCmd.ExecuteNonQuery()
                    End If

                    ' The load date stamped on every appended record
                    Dim LoadDate As Date = Now

                    ' Loop through the complete data list to put the data into the host database
                    For Each TableRow As RFIDP1Row In RFIDP1Rows

                        DstCmd.Parameters.Clear()
                        ' The command text is rebuilt for every row with LoadDate written as a
                        ' literal in the R1LDDT position, so every row in one call gets the same
                        ' load date. The R1LDDT value read from the source is never sent.
                        DstCmd.CommandText = DstInsert _
                                    + DstValues + " ( @R1WH, @R1RN11, @R1MR11, @R1SEQNum, @R1RESNum, @R1ONLL, @R1ONHL, " _
                                      + "@R1CUST, @R1COMP, @R1MODL, @R1BTPN, @R1QTY, @R1PNWD, @R1PNLN, " _
                                      + "@R1PNWA, @R1PNLA, @R1DRWD, @R1DRLN, @R1JOB, @R1CRDT, @R1CRTM, " + NAAPDate.FromDate(LoadDate, , True) + ", @R1LDTM, @R1PRCD, " _
                                      + "@R1PROF, @R1PRDP, @R1UCDP, @R1UCEL" _
                                      + ")"

                        ' Values are boxed Integer, Double or String, so the provider infers each
                        ' parameter's type from the value.
                        AddParameter(DstCmd, "@R1WH", TableRow.R1WH)
                        AddParameter(DstCmd, "@R1RN11", TableRow.R1RN11)
                        AddParameter(DstCmd, "@R1MR11", TableRow.R1MR11)
                        AddParameter(DstCmd, "@R1SEQNum", TableRow.R1SEQNum)
                        AddParameter(DstCmd, "@R1RESNum", TableRow.R1RESNum)
                        AddParameter(DstCmd, "@R1ONLL", TableRow.R1ONLL)
                        AddParameter(DstCmd, "@R1ONHL", TableRow.R1ONHL)
                        AddParameter(DstCmd, "@R1CUST", TableRow.R1CUST)
                        AddParameter(DstCmd, "@R1COMP", TableRow.R1COMP)
                        AddParameter(DstCmd, "@R1MODL", TableRow.R1MODL)
                        AddParameter(DstCmd, "@R1BTPN", TableRow.R1BTPN)
                        AddParameter(DstCmd, "@R1QTY", TableRow.R1QTY)
                        AddParameter(DstCmd, "@R1PNWD", TableRow.R1PNWD)
                        AddParameter(DstCmd, "@R1PNLN", TableRow.R1PNLN)
                        AddParameter(DstCmd, "@R1PNWA", TableRow.R1PNWA)
                        AddParameter(DstCmd, "@R1PNLA", TableRow.R1PNLA)
                        AddParameter(DstCmd, "@R1DRWD", TableRow.R1DRWD)
                        AddParameter(DstCmd, "@R1DRLN", TableRow.R1DRLN)
                        AddParameter(DstCmd, "@R1JOB", TableRow.R1JOB)
                        AddParameter(DstCmd, "@R1CRDT", TableRow.R1CRDT)
                        AddParameter(DstCmd, "@R1CRTM", TableRow.R1CRTM)
                        AddParameter(DstCmd, "@R1LDTM", TableRow.R1LDTM)
                        AddParameter(DstCmd, "@R1PRCD", TableRow.R1PRCD)
                        AddParameter(DstCmd, "@R1PROF", TableRow.R1PROF)
                        AddParameter(DstCmd, "@R1PRDP", TableRow.R1PRDP)
                        AddParameter(DstCmd, "@R1UCDP", TableRow.R1UCDP)
                        AddParameter(DstCmd, "@R1UCEL", TableRow.R1UCEL)

                        ' Add the record into the host database
                        Dim RowsInserted As Integer = DstCmd.ExecuteNonQuery()
                    Next

                Catch Exception As Exception

                    Logger(LogLevel.Exception, "Could not copy table: {0}", Exception)

                End Try

                bSuccess = True

            Catch Exception As Exception

                Logger(LogLevel.Exception, "Could not process table copy: {0}", Exception)
                bSuccess = False

            Finally

                Destination.Close()
                Source.Close()

            End Try

            Return bSuccess
        End Function

        ''' <summary>A source value as the text that RFIDP1Row takes; Nothing for a NULL.</summary>
        Private Shared Function FieldText(ByVal Value As Object) As String
            If IsDBNull(Value) Then Return Nothing
            Return CStr(Value)
        End Function

        Private Shared Sub AddParameter(ByVal Command As IDbCommand, ByVal ParamName As String, ByVal ParamValue As Object)
            Dim Param As IDbDataParameter = Command.CreateParameter
            Param.ParameterName = ParamName
            ' A Nothing value is sent as an empty string, not DBNull. The boxed Integer and Double
            ' properties are never Nothing, so this affects only the String fields that were never
            ' assigned.
            Param.Value = If(ParamValue, String.Empty)
            Command.Parameters.Add(Param)
        End Sub

#End Region

#Region "Class Internal Structures"

        ''' <summary>
        ''' Holds one source row for AppendTable. Unassigned String fields are Nothing, and numeric
        ''' fields default to 0.
        ''' </summary>
        Public Class RFIDP1Row

            Dim _R1WH As String
            Dim _R1RN11 As String
            Dim _R1MR11 As String
            Dim _R1SEQNum As Integer
            Dim _R1RESNum As String
            Dim _R1ONLL As Double
            Dim _R1ONHL As Double
            Dim _R1CUST As String
            Dim _R1COMP As String
            Dim _R1MODL As String
            Dim _R1BTPN As String
            Dim _R1QTY As Integer
            Dim _R1PNWD As Double
            Dim _R1PNLN As Double
            Dim _R1PNWA As String
            Dim _R1PNLA As String
            Dim _R1DRWD As Double
            Dim _R1DRLN As Double
            Dim _R1JOB As Integer
            Dim _R1CRDT As Integer
            Dim _R1CRTM As Integer
            Dim _R1LDDT As Integer
            Dim _R1LDTM As Integer
            Dim _R1PRCD As Integer
            Dim _R1PROF As String
            Dim _R1PRDP As Double
            Dim _R1UCDP As Double
            Dim _R1UCEL As Double

            Public Property R1WH() As String
                Get
                    Return Me._R1WH
                End Get
                Set(ByVal value As String)
                    Me._R1WH = value
                End Set
            End Property

            Public Property R1RN11() As String
                Get
                    Return Me._R1RN11
                End Get
                Set(ByVal value As String)
                    Me._R1RN11 = value
                End Set
            End Property

            Public Property R1MR11() As String
                Get
                    Return Me._R1MR11
                End Get
                Set(ByVal value As String)
                    Me._R1MR11 = value
                End Set
            End Property

            Public Property R1SEQNum() As Integer
                Get
                    Return Me._R1SEQNum
                End Get
                Set(ByVal value As Integer)
                    Me._R1SEQNum = value
                End Set
            End Property

            Public Property R1RESNum() As String
                Get
                    Return Me._R1RESNum
                End Get
                Set(ByVal value As String)
                    Me._R1RESNum = value
                End Set
            End Property

            Public Property R1ONLL() As Double
                Get
                    Return Me._R1ONLL
                End Get
                Set(ByVal value As Double)
                    Me._R1ONLL = value
                End Set
            End Property

            Public Property R1ONHL() As Double
                Get
                    Return Me._R1ONHL
                End Get
                Set(ByVal value As Double)
                    Me._R1ONHL = value
                End Set
            End Property

            Public Property R1CUST() As String
                Get
                    Return Me._R1CUST
                End Get
                Set(ByVal value As String)
                    Me._R1CUST = value
                End Set
            End Property

            Public Property R1COMP() As String
                Get
                    Return Me._R1COMP
                End Get
                Set(ByVal value As String)
                    Me._R1COMP = value
                End Set
            End Property

            Public Property R1MODL() As String
                Get
                    Return Me._R1MODL
                End Get
                Set(ByVal value As String)
                    Me._R1MODL = value
                End Set
            End Property

            Public Property R1BTPN() As String
                Get
                    Return Me._R1BTPN
                End Get
                Set(ByVal value As String)
                    Me._R1BTPN = value
                End Set
            End Property

            Public Property R1QTY() As Integer
                Get
                    Return Me._R1QTY
                End Get
                Set(ByVal value As Integer)
                    Me._R1QTY = value
                End Set
            End Property

            Public Property R1PNWD() As Double
                Get
                    Return Me._R1PNWD
                End Get
                Set(ByVal value As Double)
                    Me._R1PNWD = value
                End Set
            End Property

            Public Property R1PNLN() As Double
                Get
                    Return Me._R1PNLN
                End Get
                Set(ByVal value As Double)
                    Me._R1PNLN = value
                End Set
            End Property

            Public Property R1PNWA() As String
                Get
                    Return Me._R1PNWA
                End Get
                Set(ByVal value As String)
                    Me._R1PNWA = value
                End Set
            End Property

            Public Property R1PNLA() As String
                Get
                    Return Me._R1PNLA
                End Get
                Set(ByVal value As String)
                    Me._R1PNLA = value
                End Set
            End Property

            Public Property R1DRWD() As Double
                Get
                    Return Me._R1DRWD
                End Get
                Set(ByVal value As Double)
                    Me._R1DRWD = value
                End Set
            End Property

            Public Property R1DRLN() As Double
                Get
                    Return Me._R1DRLN
                End Get
                Set(ByVal value As Double)
                    Me._R1DRLN = value
                End Set
            End Property

            Public Property R1JOB() As Integer
                Get
                    Return Me._R1JOB
                End Get
                Set(ByVal value As Integer)
                    Me._R1JOB = value
                End Set
            End Property

            Public Property R1CRDT() As Integer
                Get
                    Return Me._R1CRDT
                End Get
                Set(ByVal value As Integer)
                    Me._R1CRDT = value
                End Set
            End Property

            Public Property R1CRTM() As Integer
                Get
                    Return Me._R1CRTM
                End Get
                Set(ByVal value As Integer)
                    Me._R1CRTM = value
                End Set
            End Property

            Public Property R1LDDT() As Integer
                Get
                    Return Me._R1LDDT
                End Get
                Set(ByVal value As Integer)
                    Me._R1LDDT = value
                End Set
            End Property

            Public Property R1LDTM() As Integer
                Get
                    Return Me._R1LDTM
                End Get
                Set(ByVal value As Integer)
                    Me._R1LDTM = value
                End Set
            End Property

            Public Property R1PRCD() As Integer
                Get
                    Return Me._R1PRCD
                End Get
                Set(ByVal value As Integer)
                    Me._R1PRCD = value
                End Set
            End Property

            Public Property R1PROF() As String
                Get
                    Return Me._R1PROF
                End Get
                Set(ByVal value As String)
                    Me._R1PROF = value
                End Set
            End Property

            Public Property R1PRDP() As Double
                Get
                    Return Me._R1PRDP
                End Get
                Set(ByVal value As Double)
                    Me._R1PRDP = value
                End Set
            End Property

            Public Property R1UCDP() As Double
                Get
                    Return Me._R1UCDP
                End Get
                Set(ByVal value As Double)
                    Me._R1UCDP = value
                End Set
            End Property

            Public Property R1UCEL() As Double
                Get
                    Return Me._R1UCEL
                End Get
                Set(ByVal value As Double)
                    Me._R1UCEL = value
                End Set
            End Property

        End Class

#End Region

    End Class

End Namespace
