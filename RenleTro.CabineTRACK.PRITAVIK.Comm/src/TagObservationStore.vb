Imports RenleTro.Logger
Imports RenleTro.Data
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Text

Public Class TagObservationStore

#Region "DBVersion-maint"
    ' can be used to recognize old databases which will have to be dropped and re-created
    ' 1.0 => V1.0.3
    ' 1.1 => V1.0.4 RTLS

    Private Const DB_FILENAME As String = "TagObservationStorePRITAVIK.sdf"
    ''' <summary>
    ''' Changing this value makes the next Open back up and replace any existing database. The
    ''' check is a plain string match against the first line of the version file, so write it
    ''' exactly as it should appear there.
    ''' </summary>
    Private Const PRITAVIK_DB_VERS As String = "1.1"  ' contained in app
    Private Const PRITAVIK_DB_VERS_KEYNAME As String = "DBVersion" ' name of the file holding the DB version

#End Region

#Region "Table Maintenance"


#Region "TagObsLog-maint"

    ' This table is used to hold tagged observations.
    ' The PK is the IdentKey and is populated automatically by enabling the IDENTITY attribute.
    ' Columns
    '   Timestamp - time of read
    '   TagId - epc read
    '   StationName - name of the station handling the read
    '   ReaderId - ip address (last octet) of the reader handling the read
    '   Antenna - antenna number read the tagid
    '   ObsType - type of observation: maps to RenleTro.CabineTRACK.ExtTagObsType enumeration: 'L', 'M', 'C', or 'U'
    '   RunNumber - run number of the read

    Private Const TagObsLog As String = _
    "CREATE TABLE TagObservationLog ( Timestamp datetime NOT NULL, " & _
    "TagId nvarchar(60) NOT NULL, StationName nvarchar(20) NOT NULL, ReaderId int NOT NULL, " & _
    "Antenna int NOT NULL, ObsType nchar(1) NOT NULL, RunNumber nvarchar(11), " & _
    "Warehouse nvarchar(2), UserId nvarchar(10), " & _
    "IdentKey int IDENTITY(1,1) PRIMARY KEY )"

    ' Column names and data types

    Private Const _TS As String = "Timestamp"
    Private Const _TID As String = "TagId"
    Private Const _SN As String = "StationName"
    Private Const _RID As String = "ReaderId"
    Private Const _ANT As String = "Antenna"
    Private Const _OT As String = "ObsType"
    Private Const _RN As String = "RunNumber"
    Private Const _WH As String = "Warehouse"
    Private Const _UID As String = "UserId"
    Private Const _IK As String = "IdentKey"

    Private Const _TS_TYPE As String = "datetime"

    Private Const _LogTableName As String = "TagObservationLog"
    ' The SQL CE connection string is the database file between these two.
    Private Const _ceProviderPrefix As String = "Data Source="
    Private Const _ceProviderSuffix As String = ";"
    ' Version recorded for a database found without a version file, and the backup file of an
    ' outdated database ({0} = its version), beside the version file.
    Private Const DbVersMin As String = "1.0"
    Private Const _CurrentRunStoreFile As String = "CurrentRunStore.{0}.sdf"
    ' Name column of the INFORMATION_SCHEMA.TABLES listing; column list of one table ({0} = its name as a literal).
    Private Const _NameCol As String = "TABLE_NAME"
    Private Const _SQL_ColName_Fmt As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = {0}"
    Private Const _ColumnCol As String = "COLUMN_NAME"
    ' {0}..{8}: the values of the columns listed, as SQL literals.
    Private Const _logInsert_fmt As String = "INSERT INTO TagObservationLog (Timestamp, TagId, StationName, ReaderId, Antenna, ObsType, RunNumber, Warehouse, UserId) VALUES ({0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8})"
    ' The oldest row is the first one stored.
    Private Const _selectOldest As String = "SELECT TOP 1 * FROM TagObservationLog ORDER BY IdentKey"
    Private Const _logDeleteKeyParmFMT As String = "DELETE FROM TagObservationLog WHERE IdentKey = {0}"

    ''' <summary>
    ''' The column names are listed in the same order as the columns in TagObsLog.
    ''' </summary>
    Private Shared _Cols() As String = {_TS, _TID, _SN, _RID, _ANT, _OT, _RN, _WH, _UID, _IK}

#End Region


    ''' <summary>
    ''' This describes one table so that ensureDbState can build it. The create statement runs
    ''' first, then ExtraStatements in list order.
    ''' </summary>
    Private Class TABLE_SCHEMA

        ' Every table should define its schema so changes in the schema can be detected
        ' and propagated during CabineTRACK-PC software updates

        Public TableName As String
        Public Columns As List(Of String)
        Public CreateStatement As String
        Public ExtraStatements As List(Of String)

        Public Sub New(ByVal Name As String, ByVal DDL As String)
            Me.TableName = Name
            Me.CreateStatement = DDL
            Me.ExtraStatements = New List(Of String)
        End Sub

        ''' <summary>
        ''' The given list replaces the empty default. It must not be Nothing, because
        ''' ensureDbState loops over it.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal DDL As String, ByVal Indeces As List(Of String))
            Me.New(Name, DDL)
            Me.ExtraStatements = Indeces
        End Sub

        Public Function MatchesColumns(ByVal CurrentSchema As List(Of String)) As Boolean
            MatchesColumns = False
        End Function

    End Class

#End Region


#Region "Member Data"

    Private m_DBFilename As String ' fully qualified pathname to database file
    Private m_DBVersFilename As String ' fully qualified pathname to the dbversion file
    Private m_CeConnStr As String  ' required by SQL Ce ADO
    Private m_TableChecked As Boolean = False
    Private m_DBManager As New DBManager
    ''' <summary>
    ''' Signalled whenever the cached count is above zero, so waiters stay released until the
    ''' queue is drained.
    ''' </summary>
    Private _TagsAvailable As New System.Threading.ManualResetEvent(False)
    Private m_TagObsCount As Integer = 0

    Private Shared _tableDefs As SortedList(Of String, TABLE_SCHEMA)

#End Region

#Region "Table Maintenance-public"



#End Region

#Region "Main Work"

    Public Sub New(LocalDbPath As String)

        ' _tableDefs is Shared, so every new store rebuilds it and all instances see the last
        ' one built.
        _tableDefs = New SortedList(Of String, TABLE_SCHEMA)
        _tableDefs.Add(_LogTableName, New TABLE_SCHEMA(_LogTableName, TagObsLog))

        ' Setup the DB Filename
        m_DBFilename = IO.Path.Combine(LocalDbPath, DB_FILENAME)
        m_DBVersFilename = IO.Path.Combine(LocalDbPath, PRITAVIK_DB_VERS_KEYNAME)

        ' Construct connection string
        m_CeConnStr = _ceProviderPrefix & m_DBFilename & _ceProviderSuffix

    End Sub

    Public ReadOnly Property TagObservationCount() As Integer
        Get
            ' This is the cached count, kept up to date by Append, DeleteTagObservation and
            ' Open, not a fresh database query.
            Return TagObsCount
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (TagObsCount = 0)
        End Get
    End Property

    ''' <summary>
    ''' Exposed as a WaitHandle so callers can wait on it but cannot set or reset it.
    ''' </summary>
    Public ReadOnly Property TagsAvailable() As System.Threading.WaitHandle
        Get
            Return _TagsAvailable
        End Get
    End Property

    Private Property TagObsCount() As Integer
        Get
            Return m_TagObsCount
        End Get
        Set(ByVal value As Integer)
            ' Every change to the count goes through here, so the event always follows the
            ' count. Zero or a negative count resets it.
            m_TagObsCount = value
            If m_TagObsCount > 0 Then
                _TagsAvailable.Set()
            Else
                _TagsAvailable.Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Open the database held in the m_DBFilename member variable. If the file 
    ''' does not exist create it using the correct DDL. If it does exist 
    ''' and its version does not match the current version stored in 
    ''' PRITAVIK_DB_VERS drop the database and re-create.
    ''' </summary>
    Public Sub Open()

        ' This must run before the existence check, because it may delete an outdated file
        ' that the next lines then recreate empty.
        ValidateDBVersion()

        If Not m_DBManager.DatabaseFileExists(m_DBFilename) Then
            m_DBManager.CreateDatabase(m_DBFilename, m_CeConnStr)
        End If

        m_DBManager.OpenDatabase(m_CeConnStr)

        If m_DBManager.IsOpen Then
            ' The table check is skipped once it has returned True. Close clears the flag, so
            ' the next Open checks again.
            If Not m_TableChecked Then
                m_TableChecked = m_DBManager.EnsureTableExists()
            End If
            TagObsCount = m_DBManager.GetObservationCount
        Else
            ' A database that did not open counts as empty, which also resets TagsAvailable.
            TagObsCount = 0
        End If

    End Sub


    Public Sub Close()

        m_DBManager.CloseDatabase()
        ' Clearing this makes the next Open repeat the table check.
        m_TableChecked = False

    End Sub

    Private Sub ValidateDBVersion()
        Dim bDirty As Boolean = False
        Dim oldver As String = ""

        ' Make sure the database directory exists
        Dim dbPath As String = Path.GetDirectoryName(m_DBFilename)
        If Not Directory.Exists(dbPath) Then
            Directory.CreateDirectory(dbPath)
        End If
        ' Verify DB version file exists. If not, there is a case that the DB itself is older.
        ' So set it to "oldver" which needs upgrading
        ' And set bDirty = True so that we upgrade to avoid unexpected failure.
        If File.Exists(m_DBVersFilename) Then
            ' Only the first line is compared. An empty version file also counts as outdated.
            Using sr As New StreamReader(m_DBVersFilename)
                oldver = sr.ReadLine
                If oldver <> PRITAVIK_DB_VERS Then bDirty = True
            End Using
        Else
            ' With no version file the database is treated as outdated, so it is backed up and
            ' replaced.
            oldver = DbVersMin
            bDirty = True
        End If


        ' Log how the db update is handled
        If bDirty Then
            AppLogger.LogMsgUncond(LogLevel.HIGH, _
                "TagObservationStore: detected an old db version({0}), db will be moved to {0}/ and used as CurrentRunStore store...", _
                oldver, PRITAVIK_DB_VERS)

            ' Backup the DB which can be used as CurrentRunStore db
            Dim destpath As String = IO.Path.Combine(IO.Path.GetDirectoryName(m_DBVersFilename), String.Format(_CurrentRunStoreFile, oldver))
            ' The backup is overwritten if it already exists. If the copy throws, the delete
            ' and the version write below are skipped, and the next Open tries the upgrade
            ' again.
            If File.Exists(m_DBFilename) Then
                ' If the backup already exists, overwrite it
                File.Copy(m_DBFilename, destpath, True)
            End If
            ' The directory was created above, and a missing file here does not throw.
            File.Delete(m_DBFilename) ' delete the existing db

            ' Write a DB version file to the disk
            Using sw As New StreamWriter(m_DBVersFilename, False, Text.Encoding.UTF8)
                ' The new version is written only after the old file is gone, so a failure
                ' before this point leaves the old version recorded.
                sw.WriteLine(PRITAVIK_DB_VERS)
            End Using

            AppLogger.LogMsgUncond(LogLevel.HIGH, "TagObservationStore: Upgraded db from({0}) to ({1}) successfully", oldver, PRITAVIK_DB_VERS)
        End If
    End Sub

#End Region


#Region "Tag Log Work"
    Public Sub Append(ByVal TagObs As TagObservation)

        If m_DBManager.InsertObservation(TagObs) Then
            ' The count goes up only after exactly one row was inserted.
            TagObsCount += 1
        Else
            AppLogger.LogMsg(LogLevel.LOW, "TagObservationStore.Log: error logging TagObservation: {0}, assuming database or connection is corrupted, attempting re-open...", TagObs)
            ' On failure the count is re-read from the database instead of guessed, which also
            ' corrects the event.
            TagObsCount = m_DBManager.GetObservationCount
        End If

    End Sub

    ''' <summary>
    ''' Returns False when no row is read or reading fails. Identity and TagObs are then left
    ''' unchanged. After sending, pass the same Identity to DeleteTagObservation.
    ''' </summary>
    Public Function GetOldest(ByRef Identity As Integer, ByRef TagObs As TagObservation) As Boolean
        Return m_DBManager.ReadOldestObservation(Identity, TagObs)
    End Function

    Public Sub DeleteTagObservation(ByVal Identity As Integer)

        If m_DBManager.DeleteObservation(Identity) Then
            ' The count drops only when exactly one row with this key was removed.
            TagObsCount -= 1
        Else
            AppLogger.LogMsg(LogLevel.LOW, "TagObservationStore.DeleteTagObservation: error deleting TagObservation having IdentKey: {0}, assuming database or connection is corrupted, attempting re-open...", Identity)
            TagObsCount = m_DBManager.GetObservationCount
        End If

    End Sub
#End Region


#Region "DBManager Subclass"

    Private Class DBManager
        Inherits SqlCeConnectionManager

        Public Function DatabaseFileExists(ByVal DBFilename As String) As Boolean
            Return File.Exists(DBFilename)
        End Function

        ''' <summary>
        ''' Retrieve the names of all tables currently in the database. If there are errors
        ''' reading the DB and/or any indication that the DB schema is in some invalid state, return False.
        ''' </summary>
        ''' <param name="TableList">On successful return contains list of tables in database</param>
        ''' <returns>True if table names successfully retrieved; False otherwise</returns>
        Public Function GetTableNames(ByRef TableList As List(Of String)) As Boolean

            ' On an exception TableList may still hold the names read so far, so callers must
            ' check the return value.
            TableList = Nothing

            Const entity_type As String = "TABLE"
            Dim sql As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE " & _
                "TABLE_TYPE = '" & entity_type & "' AND " & _
                "TABLE_NAME NOT LIKE '__sys%'"

            Try
                TableList = New List(Of String)

                Using rdr As IDataReader = ExecuteQuery(sql)
                    While rdr.Read
                        TableList.Add(SqlConnectionManager.GetStringValue(rdr(_NameCol), "", True))
                    End While
                End Using

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.GetTableNames: error retrieving DB schema: {0}", _
                    ex)
            End Try

            Return False

        End Function


        ''' <summary>
        ''' Retrieve the names of all columns of the given table.
        ''' </summary>
        ''' <param name="TABLE">String containing name of table to be scanned</param>
        ''' <param name="ColumnSpecs">On successful return contains the list of column names</param>
        ''' <returns>True if list computed; False otherwise</returns>
        Public Function GetColumnNames(ByVal TABLE As String, ByRef ColumnSpecs As List(Of String)) As Boolean

            ColumnSpecs = Nothing


            Try
                ColumnSpecs = New List(Of String)

                ' The table name is capped at 128 characters.
                Dim sql As String = String.Format(_SQL_ColName_Fmt, _
                    SqlConnectionManager.AsValueString(TABLE, 128, False))

                Dim rdr As IDataReader = ExecuteQuery(sql)
                While rdr.Read
                    ColumnSpecs.Add(SqlConnectionManager.GetStringValue(rdr(_ColumnCol), "", True))
                End While

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.GetColumnNames: error retrieving DB schema: {0}", _
                    ex)
            End Try

            Return False

        End Function


        ''' <summary>
        ''' Make sure the TagObservationLog table exists in the open database and create it if it is missing.
        ''' </summary>
        ''' <returns>False if the database is not open or the table could not be created; True otherwise</returns>
        Public Function EnsureTableExists() As Boolean

            Dim IsOk As Boolean = True
            Dim TableList As List(Of String) = Nothing

            If Not IsOpen Then
                Return False
            End If

            ' If the table listing fails, nothing is created and the function still returns
            ' True.
            If GetTableNames(TableList) AndAlso Not TableList.Contains(_LogTableName) Then

                AppLogger.LogMsg(LogLevel.HIGH, "TagObservationStore.CheckDatabase: Current table list must be repaired")

                Try
                    ExecuteNonQuery(TagObsLog)
                    AppLogger.LogMsg(LogLevel.HIGH, "TagObservationStore.CheckDatabase: TagObservationLog table created")

                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.CRITICAL, _
                        "TagObservationStore.CheckDatabase: exception caught creating Log table: {0}", _
                        ex)
                    IsOk = False
                End Try

            End If

            EnsureTableExists = IsOk

        End Function

        Public Function CreateDatabase(ByVal DBFilename As String, ByVal CeConnStr As String) As Boolean

            Try
                ' Make sure shell directory exists

                Dim shellDir As String = IO.Path.GetDirectoryName(DBFilename)
                If Not IO.Directory.Exists(shellDir) Then
                    IO.Directory.CreateDirectory(shellDir)
                End If

                ' Create/Re-create sdf file
                Dim ceEng As New SqlCeEngine(CeConnStr)
                ' Open calls this only when the file is missing, since
                ' SqlCeEngine.CreateDatabase throws if the file already exists.
                ceEng.CreateDatabase()

                ' Create tables in database
                Dim conn As New SqlCeConnection(CeConnStr)
                conn.Open()

                ' Its result is not checked. A failed table creation here is only logged, and
                ' EnsureTableExists on the next Open gets another chance.
                ensureDbState(conn)

                ' close the connection
                conn.Close()

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, "TagObservationStore.CreateDatabase: unable to create database: {0}", ex)
            End Try

            Return False


        End Function

        Private Function ensureDbState(ByVal ceConn As SqlCeConnection) As Boolean
            Try
                ' For each defined table run its create statement and any extra statements;
                ' errors are logged and the next table is processed

                For Each tds As TABLE_SCHEMA In _tableDefs.Values

                    ' Each table has its own Try, so one failing table does not stop the rest.
                    ' The function returns True even if every table failed.
                    Try
                        Dim ceCmd As SqlCeCommand = ceConn.CreateCommand()

                        ' The DDL should be robust against the table already existing and just issue an error instead of corrupting the db
                        ceCmd.CommandText = tds.CreateStatement
                        ceCmd.ExecuteNonQuery()

                        For Each cmd As String In tds.ExtraStatements
                            ceCmd.CommandText = cmd
                            ceCmd.ExecuteNonQuery()
                        Next cmd

                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.LOW, _
                            "TagObservationStore.CheckDatabase: exception caught creating table: {0}", _
                            ex)
                    End Try

                Next tds
                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.CheckDatabase: exception caught creating table: {0}", _
                    ex)
            End Try
            Return False

        End Function
        Public Function GetObservationCount() As Integer
            Return ExecuteSingleIntegerQuery("select count (*) from TagObservationLog")
        End Function
        Public Function InsertObservation(ByVal TagObs As TagObservation) As Boolean
            Try
                ' log the data
                Dim sql As String
                ' The lengths and the last flags line up with the column widths and NOT NULL
                ' rules in TagObsLog, for example 60 for TagId and True only for the nullable
                ' RunNumber, Warehouse and UserId. Keep them in step when the DDL changes.
                sql = String.Format(_logInsert_fmt, _
                    AsValueString(TagObs.Timestamp, _TS_TYPE, False), _
                    AsValueString(TagObs.EPCData, 60, False), _
                    AsValueString(TagObs.StationName, 20, False), _
                    AsValueString(TagObs.ReaderId), _
                    AsValueString(TagObs.Antenna), _
                    AsValueString(TagObs.ObsTypeAsString, 1, False), _
                    AsValueString(TagObs.RunNumber, 11, True), _
                    AsValueString(TagObs.Warehouse, 2, True), _
                    AsValueString(TagObs.UserId, 10, True) _
                )

                ' Success means exactly one row was affected.
                Return (ExecuteNonQuery(sql) = 1)

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.LogTagObservation: exception caught logging tag observation: {0}", _
                    ex.Message)
            End Try
            Return False
        End Function

        Public Function ReadOldestObservation(ByRef Identity As Integer, ByRef TagObs As TagObservation) As Boolean

            Try
                Dim ceDR As SqlCeDataReader = ExecuteQuery(_selectOldest)

                If ceDR IsNot Nothing Then
                    ' The inner Finally closes the reader on every path, including the early
                    ' Return True.
                    Try
                        If ceDR.Read Then
                            Identity = CInt(ceDR.Item(_IK))
                            TagObs = New TagObservation
                            TagObs.Timestamp = GetDateValue(ceDR.Item(_TS), Nothing)
                            TagObs.EPCData = GetStringValue(ceDR.Item(_TID), "")
                            TagObs.StationName = GetStringValue(ceDR.Item(_SN), "")
                            ' -1 is used when the value is NULL.
                            TagObs.ReaderId = GetIntegerValue(ceDR.Item(_RID), -1)
                            TagObs.Antenna = GetIntegerValue(ceDR.Item(_ANT), -1)
                            TagObs.SetObsType(CChar(GetStringValue(ceDR.Item(_OT), Nothing)))
                            TagObs.RunNumber = GetStringValue(ceDR.Item(_RN), Nothing)
                            TagObs.Warehouse = GetStringValue(ceDR.Item(_WH), Nothing)
                            TagObs.UserId = GetStringValue(ceDR.Item(_UID), Nothing)
                            Return True
                        End If

                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.LOW, _
                            "TagObservationStore.GetOldestTagObservation: error occurred reading TagObservation from log: {0}", _
                            ex)
                    Finally
                        ceDR.Close()
                    End Try
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.GetOldestTagObservation: error occurred reading TagObservation from log: {0}", _
                    ex)
            End Try

            Return False

        End Function

        Public Function DeleteObservation(ByVal Identity As Integer) As Boolean
            Try
                Dim sql As String = String.Format(_logDeleteKeyParmFMT, _
                    AsValueString(Identity) _
                )

                Return (ExecuteNonQuery(sql) = 1)

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.LOW, _
                    "TagObservationStore.DeleteTagObservation: exception caught deleting tag observation: {0}", _
                    ex)
            End Try
            Return False
        End Function
    End Class


#End Region
End Class
