Imports System.Data.Odbc
Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' The RFID export's jobs through the Core: what a station sends over WCF reaches the export
''' database (PostgreSQL as .ci/postgres starts it, through the DSN file the Core ships), read here
''' through the same DSN with the user and password of the Core's settings file.
''' </summary>
Public Class ExportTests
    Implements IClassFixture(Of CoreUIFixture)

    ''' <summary>
    ''' IClassFixture hands every test here the same CoreUIFixture, so the Core it runs is shared by
    ''' all of them.
    ''' </summary>
    Private ReadOnly fx As CoreUIFixture
    ''' <summary>
    ''' This is an ODBC connection string built once from the Core's own settings, so the tests
    ''' reach the same database the Core writes to.
    ''' </summary>
    Private ReadOnly ExportDb As String
    ''' <summary>A run number (and user) of this test only: the export database keeps its rows.</summary>
    Private ReadOnly Run As String = "E" & (Date.Now.Ticks \ 10000 Mod 1000000000).ToString("D9")

    Public Sub New(fixture As CoreUIFixture)
        fx = fixture
        ' This points this test process's ODBC at the DSN file beside the binaries, the same file
        ' StartService gives the service.
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "odbc.ini"))
        ' The settings file is read as XML, and the key and value of each "add" element go into a
        ' dictionary. A repeated key would make ToDictionary throw.
        Dim s = XDocument.Load(ServiceTests.SettingsFile(fx.Folder)).Descendants("add").ToDictionary(Function(e) e.@key, Function(e) e.@value)
        ExportDb = $"DSN={s("ODBCRFIDExportDSN")};UID={s("ODBCRFIDExportUser")};PWD={s("ODBCRFIDExportPassword")}"
    End Sub

    Private Shared Function Station() As ICoreService
        ' A new channel is made per call, over BasicHttpBinding, to the address written in the
        ' exe's config.
        Return New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
    End Function

    ''' <summary>The README's CALVENEX-96 tag (item X012345678) seen by reader 2, antenna 3.</summary>
    Private Function Send(type As TagObservation.ObservationType) As ErrorCode
        ' Run goes in as the run number and comes back in the export's location column. Run
        ' without its "E" is the user id, matched against SOURCEID in the pallet test.
        Dim obs As New TagObservation(#3/1/2015 10:30:00 AM#, "3109-2801B30A527105189E3C44D2", "sent name", 2, 3, type) With {
            .RsnCode = "D"c, .RunNumber = Run, .Warehouse = "P1", .UserId = Run.Substring(1)}
        Return Station().LogTagObservation(obs).ErrCode
    End Function

    ''' <summary>The rows of a query on the export database, as text by lower-case column name.</summary>
    Private Function Rows(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, String))
        ' ODBC uses positional ? markers and ignores parameter names, so values must be given in
        ' the order their ? appear in the SQL.
        Using conn As New OdbcConnection(ExportDb), cmd As New OdbcCommand(sql, conn)
            For Each v In values : cmd.Parameters.Add(New OdbcParameter("", v)) : Next
            conn.Open()
            Dim list As New List(Of Dictionary(Of String, String))
            Using r = cmd.ExecuteReader()
                While r.Read()
                    ' Column names are lower-cased so lookups do not depend on the server's case.
                    ' Dates are formatted invariantly so expected strings can be written
                    ' literally. A NULL column becomes an empty string.
                    list.Add(Enumerable.Range(0, r.FieldCount).ToDictionary(Function(i) r.GetName(i).ToLower(),
                        Function(i) If(TypeOf r(i) Is Date, CDate(r(i)).ToString("yyyy-MM-dd HH:mm:ss"), r(i).ToString())))
                End While
            End Using
            Return list
        End Using
    End Function

    Private Function PostCode() As String
        ' This reads the Core's own TagObservations table through the fixture. Single throws
        ' unless the run has exactly one row. The tests expect "0" before the first try, "1" after
        ' one failed try and "-1" once posted.
        Return fx.Sql($"SELECT PostCode FROM TagObservations WHERE RunNumber = '{Run}'").Single()("PostCode").ToString()
    End Function

    <Fact>
    Public Sub CalvenexObservationBecomesAnExportRowAndIsMarkedPosted()
        Assert.Equal(ErrorCode.Success, Send(TagObservation.ObservationType.Visibility))
        ' The export is written after the WCF call returns, so this polls until a row appears, and
        ' Single then asserts there is exactly one.
        Dim row = ServiceTests.Poll(Function() Rows("SELECT * FROM RFIDEXPORT WHERE Location = ?", Run), Function(r) r.Count > 0, "no RFIDEXPORT row").Single()
        Assert.Equal({"X012345678", "3109-2801B30A527105189E3C44D2", "2015-03-01 10:30:00", "V", "D", Run, "P1"},
                     {"itemnumber", "rfidsn", "transactiondatetime", "statustype", "rfidmaskcode", "location", "warehouse"}.Select(Function(c) row(c)))
        ServiceTests.Poll(AddressOf PostCode, Function(p) p = "-1", "the observation was not marked posted")
    End Sub

    <Fact>
    Public Sub PalletItemScanBecomesAPalletItemRow()
        Assert.Equal(ErrorCode.Success, Send(TagObservation.ObservationType.PalletItemAdd))
        Dim row = ServiceTests.Poll(Function() Rows("SELECT * FROM RFIDPT_PALLETITEM WHERE SOURCEID = ?", Run.Substring(1)), Function(r) r.Count > 0, "no RFIDPT_PALLETITEM row").Single()
        Assert.Equal({"P1", "X012345678", "3109-2801B30A527105189E3C44D2", "2015-03-01 10:30:00", "L7", "P"},
                     {"warehouse", "itemnumber", "rfidsn", "transactiondatetime", "sourcetype", "statustype"}.Select(Function(c) row(c)))
        ' A pallet item scan must not also produce a visibility export row.
        Assert.Empty(Rows("SELECT * FROM RFIDEXPORT WHERE Location = ?", Run))
    End Sub

    <Fact>
    Public Sub RunVerificationBecomesARowThatASecondOneUpdates()
        ' This is a lambda so each poll runs the query again.
        Dim rows As Func(Of List(Of Dictionary(Of String, String))) = Function() Me.Rows("SELECT * FROM ORDTRACK_DB.ORDTRACK_RUNVERIFICATIONS WHERE RUNNUMBER = ?", Run)
        Assert.Equal(ErrorCode.Success, Station().SendRunVerification(New RunVerification("P1", Run, #3/1/2015 11:00:00 AM#, 10, 9, 1, 42)).ErrCode)
        Dim row = ServiceTests.Poll(rows, Function(r) r.Count > 0, "no run verification row").Single()
        Assert.Equal({"P1", "2015-03-01 11:00:00", "10", "9", "1", "42"}, {"warehouse", "createdate", "qty", "qtygood", "qtybad", "createuser"}.Select(Function(c) row(c)))
        Assert.Equal(ErrorCode.Success, Station().SendRunVerification(New RunVerification("P1", Run, #3/1/2015 12:00:00 PM#, 12, 12, 0, 43)).ErrCode)
        ' If the second send had added a row instead of updating the first, r.Single() would throw
        ' and end the poll.
        row = ServiceTests.Poll(rows, Function(r) r.Single()("qty") = "12", "the run verification row was not updated").Single()
        Assert.Equal({"2015-03-01 12:00:00", "12", "0", "43"}, {"createdate", "qtygood", "qtybad", "createuser"}.Select(Function(c) row(c)))
    End Sub

    <Fact>
    Public Sub ExportDatabaseDownKeepsTheRowsCountsTheTryAndPostsThemWhenBack()
        Dim failedWrites As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "RenleTro, LLC", "RenleTro.CabineTRACK.TalvoniaCoreService", "RFIDExportArchiveDBStkTrace", $"RFIDExportArchiveDBFailedWrites_{Date.Now:yyyyMMdd}.log")
        ' The cluster is stopped before the send, so the Core's first export write hits a lost
        ' connection.
        Postgres("stop")
        Try
            Assert.Equal(ErrorCode.Success, Send(TagObservation.ObservationType.Visibility))
            ' The first try fails on the lost connection and counts 1; no more tries while it is closed.
            ServiceTests.Poll(AddressOf PostCode, Function(p) p = "1", "the failed try was not counted")
            Assert.Contains($"Run: {Run}", File.ReadAllText(failedWrites))
            ' Once the service reports the export connection closed, the count must still be 1,
            ' showing no further tries are made while it stays closed.
            CoreUIFixture.WaitFor(fx.States, Function(s) s.ServiceName = CoreUICallbackHandler.SVC_PRITAVIK_DB AndAlso s.State = ServiceStatus.ServiceState.Closed, 30)
            Assert.Equal("1", PostCode())
        Finally
            ' This runs in Finally so the database is back up for the other tests even when an
            ' assertion above fails.
            Postgres("start")
        End Try
        CoreUIFixture.WaitFor(fx.States, Function(s) s.ServiceName = CoreUICallbackHandler.SVC_PRITAVIK_DB AndAlso s.State = ServiceStatus.ServiceState.Open, 30)
        ServiceTests.Poll(AddressOf PostCode, Function(p) p = "-1", "the observation was not posted once the database was back")
        ' Exactly one row after recovery means the write that failed was not also written twice.
        Assert.Single(Rows("SELECT * FROM RFIDEXPORT WHERE Location = ?", Run))
    End Sub

    <Fact>
    Public Sub AWriteThatFailsWithTheDatabaseUpIsTriedAgainAfterAWaitAndPostedOnceItGoes()
        ' Renaming the table makes writes fail while the server stays up. Rows is used for DDL
        ' here, and its reader returns no rows.
        Rows("ALTER TABLE rfidexport RENAME TO rfidexport_away")
        Try
            Assert.Equal(ErrorCode.Success, Send(TagObservation.ObservationType.Visibility))
            ServiceTests.Poll(AddressOf PostCode, Function(p) p <> "0", "the failed try was not counted")
            ' If the count is still 1 after three seconds, no second try came within that time.
            Threading.Thread.Sleep(3000)
            Assert.Equal("1", PostCode())
        Finally
            Rows("ALTER TABLE rfidexport_away RENAME TO rfidexport")
        End Try
        ServiceTests.Poll(AddressOf PostCode, Function(p) p = "-1", "the observation was not posted once the table was back")
    End Sub

    ''' <summary>Stops or starts the export database's cluster as .ci/run starts it.</summary>
    Friend Shared Sub Postgres(action As String)
        ' Five levels up from the test binaries is where the .ci folder is looked for.
        Dim script As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", ".ci", "postgres")
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", $"""{script}"" {action}") With {.UseShellExecute = False})
        p.WaitForExit()
        ' A nonzero exit from the script fails the test, so a test never goes on with the database
        ' in an unknown state.
        Assert.Equal(0, p.ExitCode)
    End Sub

End Class
