Imports System.Collections.Concurrent
Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports CabineTRACK.Talvonia.Core
Imports Xunit

''' <summary>
''' The data snapshot's jobs through the Core: the source's RFIDP1L1 and proctl (PostgreSQL as
''' .ci/postgres starts it, through the DSN the Core ships, with the user and password of the Core's
''' settings file) copied into PRITAVIK_DB on the fixture's stand-in. SystemManager.ForceSnapshot
''' is a call inside the Core's process, so the tests that make it run the Core's system manager in
''' this process instead of the fixture's service.
''' </summary>
Public Class SnapshotTests
    Implements IClassFixture(Of StationFixture)

    Private ReadOnly fx As StationFixture
    Private ReadOnly SourceDb As String
    Private Shared ReadOnly Log As New LogEntries()

    Public Sub New(fixture As StationFixture)
        fx = fixture
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "odbc.ini"))
        Dim s = XDocument.Load(ServiceTests.SettingsFile(fx.Folder)).Descendants("add").ToDictionary(Function(e) e.@key, Function(e) e.@value)
        SourceDb = $"DSN={s("ODBCSnapshotSrcDSN")};UID={s("ODBCSnapshotSrcUser")};PWD={s("ODBCSnapshotSrcPassword")}"
        Seed()
    End Sub

    ''' <summary>The log entries of the Core's parts that run in this process.</summary>
    Private Class LogEntries
        Inherits RenleTro.Logger.LogWriter
        Public ReadOnly Texts As New BlockingCollection(Of String)

        Public Sub New()
            MyBase.New(RenleTro.Logger.LogLevel.Info)
            RenleTro.Logger.AddLogger(Me)
        End Sub

        Public Overrides Sub Write(level As RenleTro.Logger.LogLevel, text As String)
            Texts.Add(text)
        End Sub
    End Class

    Private Sub Source(sql As String, ParamArray values() As Object)
        Using conn As New OdbcConnection(SourceDb), cmd As New OdbcCommand(sql, conn)
            For Each v In values : cmd.Parameters.Add(New OdbcParameter("", v)) : Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Host(sql As String) As List(Of Dictionary(Of String, Object))
        Return fx.Sql(sql, "PRITAVIK_DB")
    End Function

    ''' <summary>The date n days from today as the host tables write it (yyyyMMdd).</summary>
    Private Shared Function Day(n As Integer) As Decimal
        Return CDec(Date.Today.AddDays(n).ToString("yyyyMMdd"))
    End Function

    ''' <summary>Four runs in the source (one made 10 days ago, one 200) and three proctl rows (2 and 10 days old, and one of yesterday with NULLs).</summary>
    Private Sub Seed()
        Source("DELETE FROM rfidp1l1")
        Source("DELETE FROM proctl")
        Dim run = "INSERT INTO rfidp1l1 (r1wh, r1rn11, ""r1seq#"", r1btpn, r1qty, r1pnwd, r1pnln, r1crdt, loadtimestamp) VALUES ('P1', ?, 1, 'X012345678', 4, 23.5, 30, ?, ?)"
        Source(run, "00012345", Day(0), #12/31/1899#)
        Source(run, "00012346", Day(0), #3/1/2015 10:45:00 AM#)
        Source(run, "00012347", Day(-10), #3/1/2015 10:45:00 AM#)
        Source(run, "00012349", Day(-200), #3/1/2015 10:45:00 AM#)
        Dim ctl = "INSERT INTO proctl VALUES ('P1', ?, '00012300', 1, 'R001', 1, 2, 'C00042', 'DOOR', 'SHAKER', 'X012345678', 4, 23.5, 30, '23 1/2', '30', 23.25, 29.75, 4711, ?, 103000, 20150101, 0, 1, 'PROF', 0.25, 0.125, 0.5)"
        Source(ctl, "00012345", Day(-2))
        Source(ctl, "00012347", Day(-10))
        Source("INSERT INTO proctl (r1wh, r1rn11, r1crdt) VALUES ('P1', '00012348', ?)", Day(-1))
    End Sub

    Private Function Qty() As String
        Return Host("SELECT R1QTY FROM RFIDP1L1 WHERE RTRIM(R1RN11) = '00012346'").Single()("R1QTY").ToString()
    End Function

    Private Function Runs() As String
        Return String.Join(",", Host("SELECT R1RN11 FROM RFIDP1L1 ORDER BY R1RN11").Select(Function(r) r("R1RN11").ToString().Trim()))
    End Function

    ''' <summary>Restarts the fixture's Core with an empty event log, on a host table with a row of its own (00099999) and no proctl rows.</summary>
    Private Sub RestartCore()
        If fx.Service IsNot Nothing Then ServiceTests.StopService(fx.Service)
        Host("DELETE FROM proctl")
        Host("INSERT INTO RFIDP1L1 (R1WH, R1RN11, R1BTPN, R1QTY, R1PNWD, R1PNLN) VALUES ('P1', '00099999', 'X0', 1, 1, 1)")
        If Directory.Exists(Path.Combine(fx.Folder, "eventlog")) Then Directory.Delete(Path.Combine(fx.Folder, "eventlog"), True)
        fx.Service = ServiceTests.StartService(fx.Folder)
    End Sub

    ''' <summary>Runs test with the Core's system manager started in this process on the fixture's settings.</summary>
    Private Sub InThisProcess(test As Action)
        If fx.Service IsNot Nothing Then ServiceTests.StopService(fx.Service)
        fx.Service = Nothing
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(fx.Folder, "data"))
        While Log.Texts.TryTake(Nothing) : End While
        Dim sys As New SystemManager()
        sys.StartThread()
        Try
            test()
        Finally
            RenleTro.Threading.ThreadManager.StopThreads(20, sys)
        End Try
    End Sub

    ''' <summary>The time of the next copy that the next log entry of a pass names.</summary>
    Private Shared Function NextCopyTime() As Date
        Return NextCopyTimeIn(CoreUIFixture.WaitFor(Log.Texts, Function(t) t.StartsWith("Next copy host table time"), 60))
    End Function

    Private Shared Function NextCopyTimeIn(text As String) As Date
        Dim m = Regex.Matches(text, "Next copy host table time is (\d+-\w+-\d+ [\d:]+)")
        Return Date.ParseExact(m(m.Count - 1).Groups(1).Value, "dd-MMM-yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub AtStartTheSourceTableReplacesTheHostsAndRecentProctlRowsAreAppended()
        RestartCore()
        ServiceTests.Poll(AddressOf Runs, Function(r) r.StartsWith("00012345,00012346") AndAlso Not r.Contains("00099999"), "the source's rows did not replace the host table's")
        Assert.Equal(New Object() {DBNull.Value, #3/1/2015 10:45:00 AM#}, Host("SELECT LoadTimestamp FROM RFIDP1L1 WHERE R1RN11 < '00012347' ORDER BY R1RN11").Select(Function(r) r("LoadTimestamp")))
        Dim ctl = ServiceTests.Poll(Function() Host("SELECT * FROM proctl ORDER BY R1RN11"), Function(r) r.Count > 1, "no proctl rows were appended")
        Assert.Equal({"00012345", "00012348"}, ctl.Select(Function(r) r("R1RN11").ToString().Trim()))
        Assert.Equal({"00012345", Day(-2).ToString(), Day(0).ToString(), "DOOR"}, {"R1RN11", "R1CRDT", "R1LDDT", "R1COMP"}.Select(Function(c) ctl(0)(c).ToString().Trim()))
        ' The pass copied every table: the next copy is an interval (an hour) ahead, no retry.
        Dim log As String = ServiceTests.Poll(Function() ServiceTests.EventLogText(fx.Folder), Function(t) t.Contains("Next copy host table time"), "no pass logged")
        Assert.InRange(NextCopyTimeIn(log), Date.Now.AddMinutes(55), Date.Now.AddMinutes(61))
    End Sub

    <Fact>
    Public Sub ExpiredHostRowsAreRemoved()
        RestartCore()
        ' All are copied; 00012349, made 200 days ago (past HostRecordExpirationDays, 120), is removed
        ' as expired and 00012347, made 10 days ago, stays.
        ServiceTests.Poll(AddressOf Runs, Function(r) r = "00012345,00012346,00012347", "the expired row was not removed, or a recent one was")
    End Sub

    <Fact>
    Public Sub ForceSnapshotBringsChangedSourceRows()
        InThisProcess(
            Sub()
                NextCopyTime()
                Source("UPDATE rfidp1l1 SET r1qty = 9 WHERE r1rn11 = '00012346'")
                SystemManager.ForceSnapshot()
                ServiceTests.Poll(AddressOf Qty, Function(q) q = "9", "the changed row did not arrive")
                ' The second pass's proctl rows replace the first's.
                NextCopyTime()
                Assert.Equal(2, Host("SELECT * FROM proctl").Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub SourceOrDestinationDownFailsThePassWhichIsRetriedAndTheNextPassCopiesOnceItIsBack()
        InThisProcess(
            Sub()
                NextCopyTime()
                Source("UPDATE rfidp1l1 SET r1qty = 7 WHERE r1rn11 = '00012346'")
                ExportTests.Postgres("stop")
                Try
                    SystemManager.ForceSnapshot()
                    CoreUIFixture.WaitFor(Log.Texts, Function(t) t.StartsWith("Could not connect to the host database"), 30)
                    ' retried after the retry interval of 5 minutes
                    Assert.InRange(NextCopyTime(), Date.Now.AddMinutes(4), Date.Now.AddMinutes(5))
                Finally
                    ExportTests.Postgres("start")
                End Try
                SystemManager.ForceSnapshot()
                Assert.InRange(NextCopyTime(), Date.Now.AddMinutes(59), Date.Now.AddMinutes(60))
                Assert.Equal("7", Qty())
                Source("UPDATE rfidp1l1 SET r1qty = 8 WHERE r1rn11 = '00012346'")
                fx.StopStandIn()
                Try
                    SystemManager.ForceSnapshot()
                    Assert.InRange(NextCopyTime(), Date.Now.AddMinutes(4), Date.Now.AddMinutes(5))
                Finally
                    fx.StartStandIn()
                End Try
                ' SqlClient opens no new connection for some seconds after one failed to open, so ask until a pass copies.
                ServiceTests.Poll(Function()
                                     SystemManager.ForceSnapshot()
                                     NextCopyTime()
                                     Return Qty()
                                 End Function, Function(q) q = "8", "no pass copied once the destination was back")
            End Sub)
    End Sub

End Class
