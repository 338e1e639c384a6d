' Keeps a local SQL Server Compact copy of two host SQL Server tables and answers run-record and
' user lookups, asking the host first and falling back to that copy. The constructor fixes the
' cache and version-file paths, registers both table definitions in mTableList, and calls
' CopyDatabaseFile, which archives and deletes the cache when the version file does not hold the
' expected text. CopyHostTable or CopyHostTableBulk later creates the .sdf and any missing tables,
' then refills each registered table from the host, stamping mSqlCeTimestamp on each success. Each
' public Lookup method queries the host through a private Get...Sql helper and, only when that
' helper returns False, repeats the same query on the cache. The helpers accept any IDbConnection,
' open and close it only when it arrives closed, and choose SqlClient or SqlCe parameter types
' from the connection's type.
Imports System.Data.SqlServerCe
Imports RenleTro
Imports RenleTro.Data
Imports RenleTro.Logger

Public Class CWSRFIDRecordLookup
    ''' <summary>
    ''' The SELECT in mSqlSelectTableRFIDP1L1 names these same 27 columns in the same order, and
    ''' the lookups read them by name (R1XRN only in the cross-reference lookup's WHERE). Adding,
    ''' removing or renaming a column means changing this statement, that SELECT, the lookup
    ''' queries and the five mapping blocks together.
    ''' </summary>
    Private Const mSqlCreateTableRFIDP1L1 = "CREATE TABLE [RFIDP1L1] ( [R1WH] [nchar](2) NOT NULL, [R1RN11] [nchar](11) NOT NULL, [R1MR11] [nchar](11) NULL, [R1SEQ#] [numeric](3,0) NULL, [R1RES#] [nchar](4) NULL, [R1ONLL] [numeric](9,3) NULL, [R1ONHL] [numeric](9,3) NULL, [R1CUST] [nchar](6) NULL, [R1COMP] [nchar](15) NULL, [R1MODL] [nchar](15) NULL, [R1BTPN] [nchar](15) NOT NULL, [R1QTY] [numeric](7,0) NOT NULL, [R1PNWD] [numeric](8,5) NOT NULL, [R1PNLN] [numeric](8,5) NOT NULL, [R1PNWA] [nchar](12) NULL, [R1PNLA] [nchar](12) NULL, [R1DRWD] [numeric](8,5) NULL, [R1DRLN] [numeric](8,5) NULL, [R1JOB] [numeric](6,0) NULL, [R1CRDT] [numeric](8,0) NULL, [R1CRTM] [numeric](6,0) NULL, [R1PRCD] [nvarchar](50) NULL, [R1PRDP] [numeric](5,3) NULL, [R1UCDP] [numeric](5,3) NULL, [R1UCEL] [numeric](5,3) NULL, [LoadTimestamp] [datetime] NULL, [R1XRN] [nchar](11) NULL )"
    ''' <summary>
    ''' The {0} placeholder is filled once in the constructor with mHostTableName, which equals
    ''' TableNameSqlCe, so the host table read and the cache table written share one name. This
    ''' SELECT lists 27 columns including R1XRN, while the lookup queries list 26 and leave R1XRN
    ''' out.
    ''' </summary>
    Private Const mSqlSelectTableRFIDP1L1 = "SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp],[R1XRN] FROM {0}"
    ''' <summary>
    ''' mSqlSelectTableRFIDP4L01 lists these seven columns in the same order, and
    ''' GetPRITAVIKUserSql reads five of them by name.
    ''' </summary>
    Private Const mSqlCreateTableRFIDP4L01 = "CREATE TABLE [RFIDP4L01] ( [R4EMP#] [numeric](6,0) NOT NULL, [R4NAME] [nvarchar](30) NULL, [R4STS] [nchar](1) NULL, [R4SHFT] [nchar](1) NULL, [R4KRCD] [nvarchar](4) NULL, [R4DATE] [numeric](8,0) NULL, [R4TIME] [numeric](6,0) NULL )"
    ''' <summary>
    ''' Unlike the RFIDP1L1 SELECT this one has no placeholder, so the host table name for users is
    ''' fixed here.
    ''' </summary>
    Private Const mSqlSelectTableRFIDP4L01 = "SELECT [R4EMP#],[R4NAME],[R4STS],[R4SHFT],[R4KRCD],[R4DATE],[R4TIME] FROM [RFIDP4L01]"

    ''' <summary>
    ''' Joined to StoragePath in the constructor; both the File.Exists checks and the SqlCe
    ''' connection string are derived from the resulting path.
    ''' </summary>
    Private Const mHostCacheFilename = "HostCachePRITAVIK.sdf"

    'Table definition
    Public Class SQLTableInfo
        Public TableName As String
        Public CreateStatement As String
        Public SelectStatement As String

        ''' <summary>
        ''' Leaves all three fields Nothing; the constructor of the outer class uses only the
        ''' three-argument form.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal TableName As String, ByVal SQLCreate As String, ByVal SQLSelect As String)
            Me.TableName = TableName
            Me.CreateStatement = SQLCreate
            Me.SelectStatement = SQLSelect
        End Sub
    End Class

    ''' <summary>
    ''' Shared by every instance, yet each constructor replaces it with a new list, so the copy and
    ''' setup loops of every instance see the list built by the most recent constructor. SortedList
    ''' orders by key, so iteration visits RFIDP1L1 before RFIDP4L01, and Add would throw on a
    ''' repeated key, which the fresh list per constructor avoids.
    ''' </summary>
    Private Shared mTableList As SortedList(Of String, SQLTableInfo)


    ''' <summary>
    ''' Name of the version file kept next to the cache; CopyDatabaseFile compares its first line
    ''' with mDBVersionHostCache_VAL.
    ''' </summary>
    Private Const mDBVersionHostCache_NAME = "DBVersionHostCache"
    ''' <summary>
    ''' Any other first line, or no version file at all, makes CopyDatabaseFile archive and delete
    ''' the cache, so changing this text rebuilds every existing cache the next time the class is
    ''' constructed.
    ''' </summary>
    Private Const mDBVersionHostCache_VAL = "1.4"
    Private Const mDBVersionHostCache As Integer = 1

    ''' <summary>
    ''' Written only through the HostSqlConnectString property, so it always holds the string
    ''' returned by SetSqlConnectTimeout rather than the one assigned.
    ''' </summary>
    Private mHostSqlConnectString As String
    Private mHostTableName As String

    Private mHostCacheConnectString As String
    Private mDBVersionFilename As String

    Private mLocalCacheFilePath As String
    ''' <summary>
    ''' Per instance and False at construction; while False, each copy call runs SetupSqlCeTables
    ''' before copying. CreateSqlCeDatabase sets it True, and SetupSqlCeTables resets it to False
    ''' when a CREATE fails so the next copy call tries again.
    ''' </summary>
    Private mSqlCeTablesCreated As Boolean
    ''' <summary>
    ''' Time of this instance's last successful table copy, reported as LocalCopyTimestamp for cache
    ''' hits. It is not stored with the cache, so a new instance serving rows from an existing .sdf
    ''' reports DateTime.MinValue until it copies a table itself.
    ''' </summary>
    Private mSqlCeTimestamp As DateTime

    ''' <summary>
    ''' HostSqlConnectString is the host SQL Server; the cache and its version file are kept in folder
    ''' StoragePath (an outdated cache is archived there first). ProviderName is not used.
    ''' </summary>
    Public Sub New(ByVal HostSqlConnectString As String, ByVal StoragePath As String, ByVal ProviderName As String)
        ' Assigns through the property, not the field, so the timeout adjustment in the setter
        ' also applies to the constructor's value.
        Me.HostSqlConnectString = HostSqlConnectString
        ' Must come before the mTableList entries, because the RFIDP1L1 SELECT is formatted with
        ' mHostTableName.
        mHostTableName = TableNameSqlCe
        mLocalCacheFilePath = IO.Path.Combine(StoragePath, mHostCacheFilename)
        mHostCacheConnectString = "Data Source=" & mLocalCacheFilePath
        mDBVersionFilename = IO.Path.Combine(StoragePath, mDBVersionHostCache_NAME)
        mTableList = New SortedList(Of String, SQLTableInfo)
        mTableList.Add("RFIDP1L1", New SQLTableInfo("RFIDP1L1", mSqlCreateTableRFIDP1L1, String.Format(mSqlSelectTableRFIDP1L1, mHostTableName)))
        mTableList.Add("RFIDP4L01", New SQLTableInfo("RFIDP4L01", mSqlCreateTableRFIDP4L01, mSqlSelectTableRFIDP4L01))
        ' Runs last because it reads mLocalCacheFilePath and mDBVersionFilename. It only archives
        ' and deletes an outdated cache; the new database is created later by the first copy call.
        ' Its file exceptions are not caught and reach the constructor's caller.
        CopyDatabaseFile()
    End Sub

    Private Sub CopyDatabaseFile()
        Dim bNewFile As Boolean = False
        Dim sDBVer As String = ""
        ' mLocalCacheFilePath is used as a file path throughout this class, with
        ' GetDirectoryName, File.Exists, File.Copy and File.Delete.
        Dim sDir As String = System.IO.Path.GetDirectoryName(mLocalCacheFilePath)
        ' Creating the folder first lets the version file be written at the end of this method
        ' even when StoragePath does not yet exist.
        If System.IO.Directory.Exists(sDir) = False Then
            System.IO.Directory.CreateDirectory(sDir)
        End If

        ' Only the first line counts, so a file holding "1.4" followed by a line break matches. An
        ' empty file yields no line, which differs from "1.4" and is treated as outdated.
        If IO.File.Exists(mDBVersionFilename) Then
            Using swr As New IO.StreamReader(mDBVersionFilename)
                sDBVer = swr.ReadLine()

                If sDBVer <> mDBVersionHostCache_VAL Then bNewFile = True
            End Using
        Else
            ' "None" appears in both log lines and, when an old .sdf exists without a version
            ' file, names its archive None.old.
            sDBVer = "None"
            bNewFile = True

        End If

        If bNewFile Then
            AppLogger.LogMsgUncond(LogLevel.Info, "Replacing obsolete HostCache version ""{0}"" with version ""{1}""", sDBVer, mDBVersionHostCache_VAL)

            ' The archive is named after the old version text, e.g. a file holding "1.3" archives
            ' the cache as 1.3.old in the same folder; overwrite True replaces an earlier archive
            ' of that version.
            Dim sDestFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(mDBVersionFilename), String.Format("{0}.old", sDBVer))
            If System.IO.File.Exists(mLocalCacheFilePath) Then
                System.IO.File.Copy(mLocalCacheFilePath, sDestFileName, True)
            End If

            ' The cache is removed before the new version is recorded. If the delete throws, the
            ' version file still holds the old text, and the next construction repeats the
            ' archive-and-delete.
            System.IO.File.Delete(mLocalCacheFilePath)

            ' False overwrites the file, leaving exactly one line with the current version.
            Using swr As New IO.StreamWriter(mDBVersionFilename, False, System.Text.Encoding.UTF8)
                swr.WriteLine(mDBVersionHostCache_VAL)
            End Using

            AppLogger.LogMsgUncond(LogLevel.Info, "HostCache version ""{0}"" replaced with version ""{1}""", sDBVer, mDBVersionHostCache_VAL)
        End If

    End Sub

    Public Property HostSqlConnectString() As String
        Get
            Return mHostSqlConnectString
        End Get
        Set(ByVal value As String)
            ' Every assignment passes the string through Data.Misc.SetSqlConnectTimeout with 1,
            ' and the getter returns that result.
            mHostSqlConnectString = Data.Misc.SetSqlConnectTimeout(value, 1)
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when every registered table was copied. A table whose copy fails sets bAll
    ''' False but the loop goes on to the next table; an exception ends the loop, is logged, and the
    ''' method returns False, leaving the remaining tables uncopied.
    ''' </summary>
    Public Function CopyHostTable() As Boolean
        Dim bRet As Boolean = True

        Dim bAll As Boolean = True

        ' The existence check uses mLocalCacheFilePath as a path, while creation and
        ' every later open use mHostCacheConnectString. Both have to name the same .sdf file
        ' for this check to guard the database that is actually opened.
        If IO.File.Exists(mLocalCacheFilePath) = False Then
            ' A newly created database gets every table and sets mSqlCeTablesCreated, so the
            ' SetupSqlCeTables call below is skipped on that path.
            CreateSqlCeDatabase(mLocalCacheFilePath, mHostCacheConnectString)
        End If

        Try
            ' Neither connection is opened here; both are handed to Data.Misc.CopyTable with each
            ' table's SELECT and cache table name.
            Dim con As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            ' Also covers a cache file that already existed but lacks one of the registered
            ' tables.
            If mSqlCeTablesCreated = False Then
                SetupSqlCeTables()
            End If

            For Each cur As SQLTableInfo In mTableList.Values
                If Data.Misc.CopyTable(con, cur.SelectStatement, LocalConnectionSqlCe, cur.TableName) Then
                    ' Stamped after any single table succeeds, so the timestamp can be recent even
                    ' when another table failed in the same call.
                    mSqlCeTimestamp = DateTime.Now
                    bAll = bAll And bRet
                Else
                    bAll = False
                End If
            Next

            Return bAll

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempttin to copy the RFID Lookup host table to the local cache.", ex)
        End Try

        ' Reached only after the catch block; a completed loop returns bAll above.
        Return False
    End Function

    ''' <summary>
    ''' Same preparation and result rule as CopyHostTable, but each table goes through
    ''' RenleTro.Data.Misc.BulkCopyTable with the arguments 60 and 1000, and the method logs each
    ''' table's outcome and elapsed time and then the total time of the loop.
    ''' </summary>
    Public Function CopyHostTableBulk() As Boolean
        Dim bRet As Boolean = True
        Dim bAll As Boolean = True

        If System.IO.File.Exists(mLocalCacheFilePath) = False Then
            CreateSqlCeDatabase(mLocalCacheFilePath, mHostCacheConnectString)
        End If

        Try
            Dim SqlConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If mSqlCeTablesCreated = False Then
                SetupSqlCeTables()
            End If

            ' Start of the whole loop; tsEnd below is measured from it and logged once after every
            ' table has been tried.
            Dim tsStart As DateTime = DateTime.Now
            For Each cur As SQLTableInfo In mTableList.Values
                Dim tsStartTable As DateTime = DateTime.Now

                bRet = RenleTro.Data.Misc.BulkCopyTable(SqlConnection, cur.SelectStatement, _
                    LocalConnectionSqlCe, cur.TableName, 60, 1000)
                ' Elapsed time for this table alone, logged as a TimeSpan next to Success or
                ' Failure.
                Dim tsEndTable As TimeSpan = DateTime.Now - tsStartTable

                AppLogger.LogMsg(LogLevel.Info, "{0}: {1} ({2})", cur.TableName, If( _
                    bRet, "Success", "Failure"), tsEndTable)

                If bRet = False Then
                    AppLogger.LogMsg(LogLevel.Warning, "Table copy failed for table ""{0}""", cur.TableName)
                    bAll = False
                Else
                    mSqlCeTimestamp = DateTime.Now
                    ' bRet is True on this branch, so bAll keeps its value: it stays True only
                    ' while no earlier table failed.
                    bAll = bAll And bRet
                End If
            Next

            Dim tsEnd As TimeSpan = DateTime.Now - tsStart
            AppLogger.LogMsg(LogLevel.Info, "Table copy: {0}", tsEnd)

            Return bAll

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempttin to copy the RFID Lookup host table to the local cache.", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Used both as the cache table name in the lookups and, through mHostTableName, as the host
    ''' table name.
    ''' </summary>
    Const TableNameSqlCe As String = "RFIDP1L1"

    ''' <summary>
    ''' The value of the queries' CONVERT([bigint], ...) parameters: Text as a whole number, or
    ''' DBNull (matching no row) when it is none. The multi-run query's @runnumberreal, @composite1
    ''' and @composite2 all take the run number's value.
    ''' </summary>
    Private Shared Function AsBigInt(ByVal Text As String) As Object
        Dim Value As Long
        ' Long.TryParse uses integer style in the current culture: surrounding spaces and a
        ' leading sign are accepted, while decimal points and group separators are not. For
        ' example "00012345678" gives 12345678, " 42 " gives 42, and "12.5" or a value beyond the
        ' Int64 range gives DBNull.
        If Long.TryParse(Text, Value) Then Return Value
        Return DBNull.Value
    End Function
    ''' <summary>
    ''' On a host hit, RetrievedFromHost is True and the timestamp is the current time. On a cache
    ''' hit, it is False and the timestamp is mSqlCeTimestamp. When neither source finds a row, the
    ''' method returns False with DateTime.MinValue and leaves RetrievedFromHost as the caller
    ''' passed it. A helper that throws internally just returns False, so a host error also falls
    ''' through to the cache.
    ''' </summary>
    Public Function LookupCWSRFIDRecord(ByVal RunNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, _
        ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            ' The helper sets RFIDRecord to Nothing before querying, so after a host miss the
            ' cache query starts from an empty result.
            If GetCWSRFIDRecordSql(HostConnection, RunNumber, mHostTableName, RFIDRecord) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            ' A fresh SqlCe connection is built for each call and is opened and closed by the
            ' helper.
            If GetCWSRFIDRecordSql(LocalConnectionSqlCe, RunNumber, TableNameSqlCe, RFIDRecord) Then
                RetrievedFromHost = False
                ' DateTime.MinValue when this instance has never completed a table copy.
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex)
        End Try

        ' Also reached when the catch block runs, for example when a connection cannot be
        ' constructed from its string.
        LocalCopyTimestamp = DateTime.MinValue
        Return False

    End Function

    ''' <summary>
    ''' Same host-then-cache pattern as LookupCWSRFIDRecord, but returns every matching row. Each
    ''' helper call replaces Items with a new list, so the list from a host miss is discarded before
    ''' the cache is queried.
    ''' </summary>
    Public Function LookupMultiCWSRFIDRecord(ByVal RunNumber As String, ByRef Items As List(Of CWSRFIDRecord), ByRef RetrievedFromHost As Boolean, _
        ByRef LocalCopyTimestamp As DateTime) As Boolean

        Try
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            If GetMultipleCWSRFIDRecordSql(HostConnection, RunNumber, mHostTableName, Items) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If GetMultipleCWSRFIDRecordSql(LocalConnectionSqlCe, RunNumber, TableNameSqlCe, Items) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If
        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex)
        End Try

        LocalCopyTimestamp = DateTime.MinValue
        Return False
    End Function

    ''' <summary>
    ''' Same host-then-cache pattern and timestamp rules as LookupCWSRFIDRecord, matching on the
    ''' R1MR11 column instead of R1RN11.
    ''' </summary>
    Public Function LookupCWSRFIDRecordByMasterRunNumber(ByVal MasterRunNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            If GetCWSRFIDRecordByMasterRunNumberSql(HostConnection, MasterRunNumber, mHostTableName, RFIDRecord) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If GetCWSRFIDRecordByMasterRunNumberSql(LocalConnectionSqlCe, MasterRunNumber, TableNameSqlCe, RFIDRecord) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If
        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex)
        End Try

        LocalCopyTimestamp = DateTime.MinValue
        Return False
    End Function

    ''' <summary>
    ''' Same host-then-cache pattern as LookupCWSRFIDRecord, matching R1BTPN by exact text only.
    ''' </summary>
    Public Function LookupCWSRFIDRecordByManufacturingNumber(ByVal ManufacturingNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            If GetCWSRFIDRecordByManufacturingNumberSql(HostConnection, ManufacturingNumber, mHostTableName, RFIDRecord) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If GetCWSRFIDRecordByManufacturingNumberSql(LocalConnectionSqlCe, ManufacturingNumber, TableNameSqlCe, RFIDRecord) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If
        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, String.Format("An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex))
        End Try

        LocalCopyTimestamp = DateTime.MinValue
        Return False
    End Function

    ''' <summary>
    ''' Same host-then-cache pattern as LookupCWSRFIDRecord, matching on the R1XRN column.
    ''' </summary>
    Public Function LookupCWSRFIDRecordByXRefNumber(ByVal XRefNumber As String, ByRef RFIDRecord As CWSRFIDRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            If GetCWSRFIDRecordByXRefNumberSql(HostConnection, XRefNumber, mHostTableName, RFIDRecord) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If GetCWSRFIDRecordByXRefNumberSql(LocalConnectionSqlCe, XRefNumber, TableNameSqlCe, RFIDRecord) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If
        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, String.Format("An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex))
        End Try

        LocalCopyTimestamp = DateTime.MinValue
        Return False
    End Function

    ''' <summary>
    ''' The employee number is parsed as a Long and written into the SQL text with invariant
    ''' formatting, so only a parsed integer reaches the statement. For example "001234" becomes
    ''' WHERE [R4EMP#] = 1234. Text that does not parse returns False before the connection is
    ''' touched, so LookupUser then fails on both host and cache. Unlike the record helpers, User is
    ''' not cleared first, so on False it keeps whatever the caller passed in.
    ''' </summary>
    Private Function GetPRITAVIKUserSql(ByVal con As IDbConnection, ByVal EmployeeNumber As String, ByRef User As PRITAVIKUser) As Boolean
        Dim lEmployeeNumber As Long
        If Long.TryParse(EmployeeNumber, lEmployeeNumber) = False Then
            Return False
        End If

        Dim sql = String.Format("SELECT [R4EMP#],[R4NAME],[R4STS],[R4SHFT],[R4KRCD],[R4DATE],[R4TIME] FROM [RFIDP4L01] WHERE [R4EMP#] = {0};", lEmployeeNumber.ToString(Globalization.CultureInfo.InvariantCulture))

        Dim CloseConnection As Boolean = False

        Try
            ' The connection is opened here only if it arrived closed, and the Finally block
            ' closes it only in that case.
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Dim cmd As IDbCommand = con.CreateCommand
            cmd.CommandText = sql
            Dim sdr As IDataReader = (cmd.ExecuteReader)

            ' Only the first row is used; R4DATE and R4TIME are selected but not copied into User.
            If sdr.Read Then
                User = New PRITAVIKUser
                ' R4EMP# is read as text and converted with CType; the column is numeric(6,0), so
                ' any stored value fits an Integer.
                User.EmployeeNumber = CType(RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R4EMP#"), "", True), Integer)
                User.EmployeeName = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R4NAME"), "", True)
                User.Status = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R4STS"), "", True)
                ' Shift and KRCD fall back to Nothing for NULL, while the other text fields fall
                ' back to an empty string.
                User.Shift = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R4SHFT"), Nothing, True)
                User.KRCD = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R4KRCD"), Nothing, True)

                Return True
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred in GetPRITAVIKUserSql", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Host first, then cache, with the same RetrievedFromHost and timestamp rules as
    ''' LookupCWSRFIDRecord; both attempts go through GetPRITAVIKUserSql against table RFIDP4L01.
    ''' </summary>
    Public Function LookupUser(ByVal EmployeeNumber As String, ByRef User As PRITAVIKUser, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            'get RFID record from host
            'create SQL connection
            Dim HostConnection As New System.Data.SqlClient.SqlConnection(mHostSqlConnectString)
            If GetPRITAVIKUserSql(HostConnection, EmployeeNumber, User) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            'can't get from host, so get from local SqlCe copy
            'create SQL connection for SQLCE
            Dim LocalConnectionSqlCe As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
            If GetPRITAVIKUserSql(LocalConnectionSqlCe, EmployeeNumber, User) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = mSqlCeTimestamp
                Return True
            End If

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to retrieve the RFID record for run ""{0}"".", ex)
        End Try

        LocalCopyTimestamp = DateTime.MinValue
        Return False
    End Function

    Private Function GetCWSRFIDRecordSql(ByVal con As IDbConnection, ByVal RunNumber As String, ByVal TableName As String, ByRef RFIDRecord As CWSRFIDRecord) As Boolean
        RFIDRecord = Nothing
        Dim sql As String

        ' With no ORDER BY, when several rows match, which one is read first depends on the
        ' engine, and only that row is returned.
        sql = String.Format("SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp] FROM {0} WHERE [R1RN11] = @r1rn11 OR (CONVERT([bigint], [R1RN11]) = CONVERT([bigint], @r1rn11r2));", TableName)

        Dim CloseConnection As Boolean = False

        Try
            ' CloseConnection is set only when this method opened the connection. Finally therefore
            ' closes only in that case and leaves a connection the caller opened still open.
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Using cmd As IDbCommand = con.CreateCommand
                cmd.CommandText = sql

                ' Parameters are added only for these two connection types; the SqlClient and
                ' SqlCe helpers build the provider's own parameter kind, and length 11 matches the
                ' nchar(11) column.
                If TypeOf con Is SqlClient.SqlConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlConnectionManager.AsSqlParameter("@r1rn11", RunNumber, 11, False))
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@r1rn11r2", AsBigInt(RunNumber)))
                ElseIf TypeOf con Is SqlCeConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlCeConnectionManager.AsSqlParameter("@r1rn11", RunNumber, 11, False))
                    cmd.Parameters.Add(New SqlCeParameter("@r1rn11r2", AsBigInt(RunNumber)))
                End If

                Using sdr As IDataReader = (cmd.ExecuteReader)

                    ' NULL handling comes from the getter defaults: text falls back to "" (Nothing
                    ' for Model), the order-number columns to -1.0, quantity, job, date and time
                    ' to -1, sequence and process code to 0, measurements to 0.0, and
                    ' LoadTimestamp to DateTime.MinValue. A NULL measurement therefore reads the
                    ' same as a stored zero.
                    If sdr.Read Then
                        RFIDRecord = New CWSRFIDRecord

                        ' The SqlConnectionManager getters take the column value as an object, so
                        ' they serve the SqlCe reader as well as the SqlClient one.
                        RFIDRecord.WareHouse = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1WH"), "", True)
                        RFIDRecord.RunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RN11"), "", True)
                        RFIDRecord.MasterRunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MR11"), "", True)
                        RFIDRecord.SequenceNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1SEQ#"), 0)
                        RFIDRecord.ResourceNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RES#"), "", True)
                        RFIDRecord.OrderNumberLow = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONLL"), -1.0)
                        RFIDRecord.OrderNumberHigh = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONHL"), -1.0)
                        RFIDRecord.Customer = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1CUST"), "", True)
                        RFIDRecord.Component = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1COMP"), "", True)
                        RFIDRecord.Model = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MODL"), Nothing, True)
                        RFIDRecord.ItemNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1BTPN"), "", True)
                        RFIDRecord.Quantity = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1QTY"), -1)
                        RFIDRecord.PanelWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNWD"), 0.0)
                        RFIDRecord.PanelLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNLN"), 0.0)
                        RFIDRecord.PanelWidthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNWA"), "", True)
                        RFIDRecord.PanelLengthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNLA"), "", True)
                        RFIDRecord.DoorWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRWD"), 0.0)
                        RFIDRecord.DoorLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRLN"), 0.0)
                        RFIDRecord.JobNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1JOB"), -1)
                        RFIDRecord.CreateDate = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRDT"), -1)
                        RFIDRecord.CreateTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRTM"), -1)
                        RFIDRecord.ProcessCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1PRCD"), 0)
                        RFIDRecord.PanelRaiseCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PRDP"), 0.0)
                        RFIDRecord.UnderCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCDP"), 0.0)
                        RFIDRecord.UnderCutElevation = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCEL"), 0.0)
                        RFIDRecord.LoadTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(sdr("LoadTimestamp"), DateTime.MinValue)

                        ' Returning inside both Using blocks disposes the reader and command
                        ' first, and Finally then closes the connection if this method opened it.
                        Return True

                    End If
                End Using
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to look up RFID record for run number ""{0}"".", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        ' Reached when no row matched or an exception was logged; RFIDRecord is still Nothing in
        ' both cases.
        Return False
    End Function

    Private Function GetMultipleCWSRFIDRecordSql(ByVal con As IDbConnection, ByVal RunNumber As String, ByVal TableName As String, ByRef Items As List(Of CWSRFIDRecord)) As Boolean
        Dim bRet As Boolean = False
        ' Replaced before anything can fail, so the caller receives an empty list rather than
        ' Nothing even when the query throws.
        Items = New List(Of CWSRFIDRecord)

        Dim sql As String

        sql = String.Format("SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp] FROM {0} WHERE (R1RN11 LIKE (@runnumber + '%' ))  OR (CONVERT([bigint], [R1RN11]) LIKE CONVERT([bigint], @runnumberreal)) OR (CONVERT([bigint], [R1RN11]) = CONVERT([bigint], @composite1)) OR (CONVERT([bigint], [R1RN11]) = CONVERT([bigint], @composite2));", TableName)

        Dim CloseConnection As Boolean = False

        Try
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Using cmd As IDbCommand = con.CreateCommand
                cmd.CommandText = sql

                If TypeOf con Is SqlClient.SqlConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlConnectionManager.AsSqlParameter("@runnumber", RunNumber, 11, False))
                    ' One loop adds the three bigint parameters that AsBigInt fills from the same
                    ' run number.
                    For Each Name As String In {"@runnumberreal", "@composite1", "@composite2"}
                        cmd.Parameters.Add(New SqlClient.SqlParameter(Name, AsBigInt(RunNumber)))
                    Next
                ElseIf TypeOf con Is SqlCeConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlCeConnectionManager.AsSqlParameter("@runnumber", RunNumber, 11, False))
                    For Each Name As String In {"@runnumberreal", "@composite1", "@composite2"}
                        cmd.Parameters.Add(New SqlCeParameter(Name, AsBigInt(RunNumber)))
                    Next
                End If

                Using sdr As IDataReader = cmd.ExecuteReader()
                    ' Rows are added in the order the reader returns them; the query has no ORDER
                    ' BY.
                    While sdr.Read()
                        Dim rfidrecord = New CWSRFIDRecord()

                        rfidrecord.WareHouse = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1WH"), "", True)
                        rfidrecord.RunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RN11"), "", True)
                        rfidrecord.MasterRunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MR11"), "", True)
                        rfidrecord.SequenceNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1SEQ#"), 0)
                        rfidrecord.ResourceNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RES#"), "", True)
                        rfidrecord.OrderNumberLow = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONLL"), -1.0)
                        rfidrecord.OrderNumberHigh = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONHL"), -1.0)
                        rfidrecord.Customer = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1CUST"), "", True)
                        rfidrecord.Component = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1COMP"), "", True)
                        rfidrecord.Model = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MODL"), Nothing, True)
                        rfidrecord.ItemNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1BTPN"), "", True)
                        rfidrecord.Quantity = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1QTY"), -1)
                        rfidrecord.PanelWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNWD"), 0.0)
                        rfidrecord.PanelLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNLN"), 0.0)
                        rfidrecord.PanelWidthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNWA"), "", True)
                        rfidrecord.PanelLengthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNLA"), "", True)
                        rfidrecord.DoorWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRWD"), 0.0)
                        rfidrecord.DoorLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRLN"), 0.0)
                        rfidrecord.JobNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1JOB"), -1)
                        rfidrecord.CreateDate = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRDT"), -1)
                        rfidrecord.CreateTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRTM"), -1)
                        rfidrecord.ProcessCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1PRCD"), 0)
                        rfidrecord.PanelRaiseCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PRDP"), 0.0)
                        rfidrecord.UnderCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCDP"), 0.0)
                        rfidrecord.UnderCutElevation = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCEL"), 0.0)
                        rfidrecord.LoadTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(sdr("LoadTimestamp"), DateTime.MinValue)

                        Items.Add(rfidrecord)

                    End While

                    ' A query that succeeds but matches nothing returns False, which makes
                    ' LookupMultiCWSRFIDRecord try the cache.
                    bRet = Items.Count > 0
                End Using
            End Using

            Return bRet
        Catch ex As Exception
            ' Items may already hold the rows read before the exception, but the method still
            ' returns False.
            bRet = False

            AppLogger.LogMsg(LogLevel.Exception, "An error occurred in GetMultipleCWSRFIDRecordSql: {0} ", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Despite its name, RunNumber here is compared with R1MR11, by exact text or by bigint value
    ''' as in GetCWSRFIDRecordSql. If several rows share that master run number, only the first
    ''' returned is mapped.
    ''' </summary>
    Private Function GetCWSRFIDRecordByMasterRunNumberSql(ByVal con As IDbConnection, ByVal RunNumber As String, ByVal TableName As String, ByRef RFIDRecord As CWSRFIDRecord) As Boolean
        RFIDRecord = Nothing
        Dim sql As String

        sql = String.Format("SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp] FROM {0} WHERE [R1MR11] = @r1mr11 OR (CONVERT([bigint], [R1MR11]) = CONVERT([bigint], @r1mr11r2));", TableName)

        Dim CloseConnection As Boolean = False

        Try
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Using cmd As IDbCommand = con.CreateCommand
                cmd.CommandText = sql

                If TypeOf con Is SqlClient.SqlConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlConnectionManager.AsSqlParameter("@r1mr11", RunNumber, 11, False))
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@r1mr11r2", AsBigInt(RunNumber)))
                ElseIf TypeOf con Is SqlCeConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlCeConnectionManager.AsSqlParameter("@r1mr11", RunNumber, 11, False))
                    cmd.Parameters.Add(New SqlCeParameter("@r1mr11r2", AsBigInt(RunNumber)))
                End If

                Using sdr As IDataReader = (cmd.ExecuteReader)

                    If sdr.Read Then
                        RFIDRecord = New CWSRFIDRecord

                        RFIDRecord.WareHouse = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1WH"), "", True)
                        RFIDRecord.RunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RN11"), "", True)
                        RFIDRecord.MasterRunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MR11"), "", True)
                        RFIDRecord.SequenceNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1SEQ#"), 0)
                        RFIDRecord.ResourceNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RES#"), "", True)
                        RFIDRecord.OrderNumberLow = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONLL"), -1.0)
                        RFIDRecord.OrderNumberHigh = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONHL"), -1.0)
                        RFIDRecord.Customer = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1CUST"), "", True)
                        RFIDRecord.Component = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1COMP"), "", True)
                        RFIDRecord.Model = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MODL"), Nothing, True)
                        RFIDRecord.ItemNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1BTPN"), "", True)
                        RFIDRecord.Quantity = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1QTY"), -1)
                        RFIDRecord.PanelWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNWD"), 0.0)
                        RFIDRecord.PanelLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNLN"), 0.0)
                        RFIDRecord.PanelWidthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNWA"), "", True)
                        RFIDRecord.PanelLengthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNLA"), "", True)
                        RFIDRecord.DoorWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRWD"), 0.0)
                        RFIDRecord.DoorLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRLN"), 0.0)
                        RFIDRecord.JobNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1JOB"), -1)
                        RFIDRecord.CreateDate = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRDT"), -1)
                        RFIDRecord.CreateTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRTM"), -1)
                        RFIDRecord.ProcessCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1PRCD"), 0)
                        RFIDRecord.PanelRaiseCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PRDP"), 0.0)
                        RFIDRecord.UnderCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCDP"), 0.0)
                        RFIDRecord.UnderCutElevation = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCEL"), 0.0)
                        RFIDRecord.LoadTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(sdr("LoadTimestamp"), DateTime.MinValue)

                        Return True

                    End If
                End Using
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to look up RFID record for master run number ""{0}"".", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        Return False
    End Function

    Private Function GetCWSRFIDRecordByManufacturingNumberSql(ByVal con As IDbConnection, ByVal ManufacturingNumber As String, ByVal TableName As String, ByRef RFIDRecord As CWSRFIDRecord) As Boolean
        RFIDRecord = Nothing
        Dim sql As String

        ' Only exact equality on R1BTPN, with no numeric alternative, so leading zeros or other
        ' formatting must match the stored value.
        sql = String.Format("SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp] FROM {0} WHERE [R1BTPN] = @r1btpn" _
         , TableName)
        Dim CloseConnection As Boolean = False

        Try
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Using cmd As IDbCommand = con.CreateCommand
                cmd.CommandText = sql

                If TypeOf con Is SqlClient.SqlConnection Then
                    ' Length 15 matches the nchar(15) R1BTPN column.
                    cmd.Parameters.Add(RenleTro.Data.SqlConnectionManager.AsSqlParameter("@r1btpn", ManufacturingNumber, 15, False))
                ElseIf TypeOf con Is SqlCeConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlCeConnectionManager.AsSqlParameter("@r1btpn", ManufacturingNumber, 15, False))
                End If

                Using sdr As IDataReader = (cmd.ExecuteReader)

                    If sdr.Read Then
                        RFIDRecord = New CWSRFIDRecord
                        RFIDRecord.WareHouse = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1WH"), "", True)
                        RFIDRecord.RunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RN11"), "", True)
                        RFIDRecord.MasterRunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MR11"), "", True)
                        RFIDRecord.SequenceNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1SEQ#"), 0)
                        RFIDRecord.ResourceNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RES#"), "", True)
                        RFIDRecord.OrderNumberLow = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONLL"), -1.0)
                        RFIDRecord.OrderNumberHigh = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONHL"), -1.0)
                        RFIDRecord.Customer = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1CUST"), "", True)
                        RFIDRecord.Component = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1COMP"), "", True)
                        RFIDRecord.Model = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MODL"), Nothing, True)
                        RFIDRecord.ItemNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1BTPN"), "", True)
                        RFIDRecord.Quantity = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1QTY"), -1)
                        RFIDRecord.PanelWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNWD"), 0.0)
                        RFIDRecord.PanelLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNLN"), 0.0)
                        RFIDRecord.PanelWidthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNWA"), "", True)
                        RFIDRecord.PanelLengthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNLA"), "", True)
                        RFIDRecord.DoorWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRWD"), 0.0)
                        RFIDRecord.DoorLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRLN"), 0.0)
                        RFIDRecord.JobNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1JOB"), -1)
                        RFIDRecord.CreateDate = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRDT"), -1)
                        RFIDRecord.CreateTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRTM"), -1)
                        RFIDRecord.ProcessCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1PRCD"), 0)
                        RFIDRecord.PanelRaiseCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PRDP"), 0.0)
                        RFIDRecord.UnderCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCDP"), 0.0)
                        RFIDRecord.UnderCutElevation = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCEL"), 0.0)
                        RFIDRecord.LoadTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(sdr("LoadTimestamp"), DateTime.MinValue)

                        ' The record mapping repeats GetCWSRFIDRecordSql's field by field, so a
                        ' column change must be applied to all four single-record helpers and the
                        ' multi-row helper.
                        Return True

                    End If
                End Using
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to look up RFID record for manufacturing number ""{0}"".", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        Return False
    End Function

    Private Function GetCWSRFIDRecordByXRefNumberSql(ByVal con As IDbConnection, ByVal XRefNumber As String, ByVal TableName As String, ByRef RFIDRecord As CWSRFIDRecord) As Boolean
        RFIDRecord = Nothing
        Dim sql As String

        ' R1XRN is used only in the WHERE clause and is not selected, so the returned record
        ' carries no cross-reference value from this query. A non-numeric XRefNumber leaves only
        ' the text comparison able to match.
        sql = String.Format("SELECT [R1WH],[R1RN11],[R1MR11],[R1SEQ#],[R1RES#],[R1ONLL],[R1ONHL],[R1CUST],[R1COMP],[R1MODL],[R1BTPN],[R1QTY],[R1PNWD],[R1PNLN],[R1PNWA],[R1PNLA],[R1DRWD],[R1DRLN],[R1JOB],[R1CRDT],[R1CRTM],[R1PRCD],[R1PRDP],[R1UCDP],[R1UCEL],[LoadTimestamp] FROM {0} WHERE [R1XRN] = @r1xrn OR (CONVERT([bigint], [R1XRN]) = CONVERT([bigint], @r1xrnr2))" _
            , TableName)

        Dim CloseConnection As Boolean = False

        Try
            If con.State = ConnectionState.Closed Then
                con.Open()
                CloseConnection = True
            End If

            Using cmd As IDbCommand = con.CreateCommand
                cmd.CommandText = sql

                If TypeOf con Is SqlClient.SqlConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlConnectionManager.AsSqlParameter("@r1xrn", XRefNumber, 11, False))
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@r1xrnr2", AsBigInt(XRefNumber)))
                ElseIf TypeOf con Is SqlCeConnection Then
                    cmd.Parameters.Add(RenleTro.Data.SqlCeConnectionManager.AsSqlParameter("@r1xrn", XRefNumber, 11, False))
                    cmd.Parameters.Add(New SqlCeParameter("@r1xrnr2", AsBigInt(XRefNumber)))
                End If

                Using sdr As IDataReader = (cmd.ExecuteReader)

                    If sdr.Read Then
                        RFIDRecord = New CWSRFIDRecord
                        RFIDRecord.WareHouse = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1WH"), "", True)
                        RFIDRecord.RunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RN11"), "", True)
                        RFIDRecord.MasterRunNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MR11"), "", True)
                        RFIDRecord.SequenceNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1SEQ#"), 0)
                        RFIDRecord.ResourceNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1RES#"), "", True)
                        RFIDRecord.OrderNumberLow = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONLL"), -1.0)
                        RFIDRecord.OrderNumberHigh = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1ONHL"), -1.0)
                        RFIDRecord.Customer = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1CUST"), "", True)
                        RFIDRecord.Component = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1COMP"), "", True)
                        RFIDRecord.Model = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1MODL"), Nothing, True)
                        RFIDRecord.ItemNumber = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1BTPN"), "", True)
                        RFIDRecord.Quantity = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1QTY"), -1)
                        RFIDRecord.PanelWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNWD"), 0.0)
                        RFIDRecord.PanelLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PNLN"), 0.0)
                        RFIDRecord.PanelWidthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNWA"), "", True)
                        RFIDRecord.PanelLengthASCII = RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("R1PNLA"), "", True)
                        RFIDRecord.DoorWidth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRWD"), 0.0)
                        RFIDRecord.DoorLength = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1DRLN"), 0.0)
                        RFIDRecord.JobNumber = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1JOB"), -1)
                        RFIDRecord.CreateDate = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRDT"), -1)
                        RFIDRecord.CreateTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1CRTM"), -1)
                        RFIDRecord.ProcessCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sdr("R1PRCD"), 0)
                        RFIDRecord.PanelRaiseCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1PRDP"), 0.0)
                        RFIDRecord.UnderCutDepth = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCDP"), 0.0)
                        RFIDRecord.UnderCutElevation = RenleTro.Data.SqlConnectionManager.GetDoubleValue(sdr("R1UCEL"), 0.0)
                        RFIDRecord.LoadTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(sdr("LoadTimestamp"), DateTime.MinValue)

                        Return True

                    End If
                End Using

            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to look up RFID record for crossreference number ""{0}"".", ex)
        Finally
            If CloseConnection Then
                con.Close()
            End If
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Reads every name in the connection's INFORMATION_SCHEMA.TABLES. SetupSqlCeTables passes an
    ''' already open SqlCe connection, so CloseConnection stays False here and the connection
    ''' remains open for the CREATE statements that follow. On False, TableNames is Nothing when the
    ''' failure came before the list was created, or a partial list when it came while reading.
    ''' </summary>
    Public Function GetTableNames(ByVal Connection As IDbConnection, ByRef TableNames As List(Of String)) As Boolean
        TableNames = Nothing
        Dim CloseConnection As Boolean = False

        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                CloseConnection = True
            End If

            ' Created only after the connection opens, so an open failure leaves TableNames as
            ' Nothing.
            TableNames = New List(Of String)

            Dim cmd As IDbCommand = Connection.CreateCommand()
            cmd.CommandText = "SELECT [table_name] FROM INFORMATION_SCHEMA.TABLES;"
            Dim sdr As IDataReader = cmd.ExecuteReader()

            While sdr.Read()
                TableNames.Add(RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("table_name"), "", True))
            End While

            Return True

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to get the current table names.", ex)
        Finally
            If CloseConnection Then
                Connection.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same open and close rule as GetTableNames. The table name is embedded in the SQL text as a
    ''' value string built with a 128-character limit instead of being passed as a parameter.
    ''' </summary>
    Public Function GetColumnNames(ByVal Connection As IDbConnection, ByVal TableName As String, ByRef ColumNames As List(Of String)) As Boolean
        ColumNames = Nothing
        Dim CloseConnection As Boolean = False

        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                CloseConnection = True
            End If

            ColumNames = New List(Of String)

            Dim cmd As IDbCommand = Connection.CreateCommand()

            cmd.CommandText = String.Format("SELECT column_name FROM information_schema.columns WHERE table_name = {0};", RenleTro.Data.SqlConnectionManager.AsValueString(TableName, 128, False))
            Dim sdr As IDataReader = cmd.ExecuteReader()

            While sdr.Read()
                ColumNames.Add(RenleTro.Data.SqlConnectionManager.GetStringValue(sdr("column_name"), "", True))
            End While

            Return True

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to get the current column names.", ex)
        Finally
            If CloseConnection Then
                Connection.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Adds to an existing cache any registered table that it does not yet contain; existing tables
    ''' are left untouched, even if their columns differ from the CREATE statement. The flag is set
    ''' True first and reset only by a failed CREATE, so a later copy call runs this check again
    ''' only after such a failure.
    ''' </summary>
    Private Function SetupSqlCeTables() As Boolean
        mSqlCeTablesCreated = True

        Dim CachedTableNames As List(Of String) = Nothing

        Dim SqlCeConnection As New System.Data.SqlServerCe.SqlCeConnection(mHostCacheConnectString)
        ' Opened here and passed open to GetTableNames, which therefore leaves it open for the
        ' CREATE commands below.
        SqlCeConnection.Open()
        If GetTableNames(SqlCeConnection, CachedTableNames) Then

            Dim cmd As System.Data.SqlServerCe.SqlCeCommand

            For Each lu As KeyValuePair(Of String, SQLTableInfo) In mTableList
                ' List.Contains uses exact string equality, so a cache table name that differs
                ' from the key only in letter case is treated as missing.
                If CachedTableNames.Contains(lu.Key) = False Then
                    AppLogger.LogMsg(LogLevel.Info, "Creating local table {0} in cache.", lu.Key)

                    Try
                        cmd = SqlCeConnection.CreateCommand
                        cmd.CommandText = lu.Value.CreateStatement
                        cmd.ExecuteNonQuery()

                        AppLogger.LogMsg(LogLevel.Info, "Local table {0} created in cache.", lu.Key)
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Warning, "Local table creation unsuccessful: {0}.", ex)
                        ' Leaving the flag False makes the next CopyHostTable or CopyHostTableBulk
                        ' call run this method again.
                        mSqlCeTablesCreated = False
                    End Try
                End If
            Next
        End If

        Return mSqlCeTablesCreated
    End Function
    ''' <summary>
    ''' sDataSource is used only to ensure its folder exists; the engine and connection use
    ''' sConnString. The copy methods call this only when the .sdf file is absent, and on success
    ''' the new database already holds every registered table.
    ''' </summary>
    Private Function CreateSqlCeDatabase(ByVal sDataSource As String, ByVal sConnString As String) As Boolean

        Try

            Dim sDir As String = System.IO.Path.GetDirectoryName(sDataSource)
            If System.IO.Directory.Exists(sDir) = False Then
                System.IO.Directory.CreateDirectory(sDir)
            End If

            Dim ceEngine As New System.Data.SqlServerCe.SqlCeEngine(sConnString)
            ' Creates the empty .sdf named by the connection string's Data Source; the tables are
            ' added through a separate open connection below.
            ceEngine.CreateDatabase()

            Dim cn As New System.Data.SqlServerCe.SqlCeConnection(sConnString)
            cn.Open()

            CreateSqlCeTables(cn)

            cn.Close()

            ' Tells this instance's copy methods that SetupSqlCeTables need not run.
            mSqlCeTablesCreated = True
            Return True

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to create the local cache database: {0}", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs every registered CREATE statement in key order on the caller's open connection. Each
    ''' table has its own Try, so one failing CREATE is logged and the rest still run, and the
    ''' method returns True once the loop completes.
    ''' </summary>
    Private Function CreateSqlCeTables(ByVal cn As SqlCeConnection) As Boolean
        Try
            Dim cmd As System.Data.SqlServerCe.SqlCeCommand

            For Each lu As SQLTableInfo In mTableList.Values
                Try
                    cmd = cn.CreateCommand
                    cmd.CommandText = lu.CreateStatement
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Exception, "Table creation failed: {0}.", ex)
                End Try
            Next
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "An error occurred attempting to create the local cache tables: {0}", ex)
        End Try

        Return False
    End Function
End Class
