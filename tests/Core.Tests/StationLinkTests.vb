Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel
Imports RenleTro.CabineTRACK.PRITAVIK
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' The station links into the same Core: 004's HostControl over NAAP on the Core's listen port
''' (default 14220) and the raw-TCP XML link on the port above it; and the idle-station check of the
''' WCF stations.
''' </summary>
Partial Public Class StationTests

    ''' <summary>
    ''' The tests assume the fixture's Core listens on its default port, with the XML link one port
    ''' above it; a Core started on other ports would fail every test here.
    ''' </summary>
    Private Const NAAPPort As Integer = 14220, XmlPort As Integer = 14221

    ''' <summary>A HostControl to the Core with its local store in a new folder; its events go to the queue.</summary>
    Private Function Uplink(events As BlockingCollection(Of String)) As HostControl
        ' Each call gets a fresh store folder named by a 32-hex-digit GUID, so TagObservationCount
        ' starts at zero and no earlier test's stored observations are sent.
        Dim link As New HostControl("127.0.0.1", NAAPPort, Nothing, Path.Combine(Db.Folder, Guid.NewGuid().ToString("N")))
        ' The tests wait for these exact texts, such as "sent 0" and "stored 1", so their format
        ' must stay as the event name, a space and the event's value.
        AddHandler link.ConnectionStatusChanged, Sub(s, c) events.Add("connected " & c)
        AddHandler link.TagObservationSent, Sub(s, n) events.Add("sent " & n)
        AddHandler link.TagObservationStored, Sub(s, n) events.Add("stored " & n)
        Return link
    End Function

    ''' <summary>The live list's entry for 127.0.0.1, once it matches (20 s at most).</summary>
    Private Shared Function Live(match As Func(Of StationInfo, Boolean)) As StationInfo
        ' A new UI client is made on each try and aborted in Finally, so a failed or slow call
        ' leaves no channel open between tries.
        Return ServiceTests.Poll(
            Function()
                Dim ui As CoreUIClient = CoreUIFixture.Client()
                Try
                    ' This returns Nothing while the Core does not yet list the station; the
                    ' predicate below checks for that before it calls match.
                    Return ui.GetAllStations().FirstOrDefault(Function(i) i.StnMaster.IPAddress = "127.0.0.1")
                Finally
                    ui.Abort()
                End Try
            End Function, Function(found) found IsNot Nothing AndAlso match(found), "the live station list did not show it", 20)
    End Function

    Private Function StoredRow(runNumber As String) As Dictionary(Of String, Object)
        ' The poll waits for at least one row, then Single fails the test if a second row for the
        ' same run number appears.
        Return ServiceTests.Poll(Function() Db.Sql("SELECT * FROM TagObservations WHERE RunNumber = '" & runNumber & "'"), Function(rows) rows.Count > 0, "no row for " & runNumber, 20).Single()
    End Function

    Private Shared Function LinkObservation(epc As String, runNumber As String) As TagObservation
        ' A fixed timestamp and reason code D make the stored row's columns predictable.
        Return New TagObservation(#3/1/2015 10:30:00 AM#, epc, "sent name", 2, 3, TagObservation.ObservationType.Visibility) With {.RunNumber = runNumber, .RsnCode = "D"c}
    End Function

    <Fact>
    Public Sub NAAPStatusAndObservationReachTheLiveListAndTheTable()
        Dim events As New BlockingCollection(Of String)
        Dim link As HostControl = Uplink(events)
        link.Start()
        Try
            ' The arguments map to enabled, running and reader online: (False, True, False) shows
            ' in the live list as not enabled, running and reader off-line.
            link.SetStationStatus(False, True, False)
            ' The run verification goes ahead of the observation to the RFID export, which may not be
            ' set up: the Core goes on and stores the observation.
            Assert.True(link.LogRunVerification(New RunVerification("P1", "R0020001", #3/1/2015 11:00:00 AM#, 1, 1, 0, 42)))
            Assert.True(link.LogTagObservation(LinkObservation("3109-2801B30A527105189E3C44D2", "R0020001")))
            ' This waits for the sent event with 0, the same text the stopped-Core test waits for
            ' once its stored observation has gone out.
            CoreUIFixture.WaitFor(events, Function(e) e = "sent 0", 20)
            Assert.True(link.IsConnected)
            Live(Function(i) i.StnStatus.IsOnLine AndAlso i.StnStatus.IsRunning AndAlso Not i.StnStatus.IsEnabled AndAlso Not i.StnStatus.ReaderIsOnLine)
            Dim row = StoredRow("R0020001")
            ' Queued as a clone, the observation keeps its reason code.
            Assert.Equal({"3109-2801B30A527105189E3C44D2", "L7", "D", "RFIDP1L1"}, {"TagData", "StationName", "RsnCode", "Warehouse"}.Select(Function(c) row(c).ToString()))
        Finally
            ' The link is stopped even when an assertion fails, and it must stop within 10
            ' seconds.
            Assert.True(link.ShutdownWithWait(10000))
        End Try
    End Sub

    <Fact>
    Public Sub ObservationsMadeWhileTheCoreIsStoppedAreSentOnceItStarts()
        Dim events As New BlockingCollection(Of String)
        Dim link As HostControl = Uplink(events)
        ' The Core is stopped before the link starts, so the observation cannot be sent and goes
        ' to the link's local store.
        ServiceTests.StopService(Db.Service)
        Try
            link.Start()
            link.LogTagObservation(LinkObservation("3109-2801B30A527105189E3C44D3", "R0020002"))
            CoreUIFixture.WaitFor(events, Function(e) e = "stored 1", 20)
            Assert.Equal(1, link.TagObservationCount)
        Finally
            ' The Core is restarted in Finally, and Db.Service takes the new handle, so later
            ' tests have a Core even if the wait above failed.
            Db.Service = ServiceTests.StartService(Db.Folder)
        End Try
        Try
            ' The 60 seconds leave the link time to reconnect to the restarted Core and send its
            ' stored observation.
            CoreUIFixture.WaitFor(events, Function(e) e = "sent 0", 60)
            Assert.Equal("L7", StoredRow("R0020002")("StationName"))
        Finally
            Assert.True(link.ShutdownWithWait(10000))
        End Try
    End Sub

    <Fact>
    Public Sub ARefusedStationStoresItsObservationsAndStops()
        Dim ui As CoreUIClient = CoreUIFixture.Client()
        Dim link As HostControl = Nothing
        Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.9' WHERE IPAddress = '127.0.0.1'")
        Try
            ui.UpdateStationList()
            ServiceTests.Poll(Function() ui.GetAllStations().Any(Function(i) i.StnMaster.IPAddress = "127.0.0.1"), Function(kept) Not kept, "the Core kept the station", 20)
            Dim events As New BlockingCollection(Of String)
            link = Uplink(events)
            link.Start()
            link.LogTagObservation(LinkObservation("3109-2801B30A527105189E3C44D4", "R0020003"))
            CoreUIFixture.WaitFor(events, Function(e) e = "stored 1", 20)
            ' After the refused log-on, a restart followed by a shutdown must still stop the link,
            ' with the one stored observation kept.
            link.Restart("127.0.0.1", NAAPPort, Nothing)
            Assert.True(link.ShutdownWithWait(10000), "the link did not stop")
            Assert.Equal(1, link.TagObservationCount)
        Finally
            If link IsNot Nothing Then link.Shutdown()
            Db.Sql("UPDATE Stations SET IPAddress = '127.0.0.1' WHERE IPAddress = '127.0.0.9'")
            ui.UpdateStationList()
            ui.Abort()
            Live(Function(i) True)
        End Try
    End Sub

    ''' <summary>Speaks XmlConnection's framing: each message the text of a pkt element, answered by an ACK.</summary>
    <Fact>
    Public Sub XmlLinkAcknowledgesAndStoresStatusObservationAndDisarm()
        ' The three messages are a status, a serialized observation and a tag disarm, sent as
        ' packets with sequence numbers 1, 2 and 3.
        Dim messages() As String = {
            "<StationStatus><UpTime>0.00:01:00</UpTime><IsEnabled>True</IsEnabled><IsRunning>False</IsRunning><ReaderIsOnLine>False</ReaderIsOnLine></StationStatus>",
            LinkObservation("3109-2801B30A527105189E3C44D5", "R0020004").XmlSerialize(),
            "<TagDisarm><EPCData>3109-2801B30A527105189E3C44D6</EPCData><ReaderId>4</ReaderId></TagDisarm>"}
        Using client As New TcpClient("127.0.0.1", XmlPort), stream As NetworkStream = client.GetStream()
            stream.ReadTimeout = 10000
            Dim received As String = ""
            For seq As Integer = 1 To messages.Length
                ' The message is escaped because it travels as the text of the pkt element, not as
                ' child elements.
                Dim pkt() As Byte = Text.Encoding.UTF8.GetBytes($"<pkt seq=""{seq}"" type=""MSG"">{System.Security.SecurityElement.Escape(messages(seq - 1))}</pkt>")
                stream.Write(pkt, 0, pkt.Length)
                Dim ack As String = $"<pkt seq=""{seq}"" type=""ACK""/>"
                ' Bytes can arrive split across reads, so the text accumulates until this packet's
                ' ACK appears; a read of 0 bytes means the link closed, and a stalled read throws
                ' after the 10-second ReadTimeout.
                Do Until received.Contains(ack)
                    Dim buffer(255) As Byte
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    Assert.True(n > 0, "the link closed before " & ack)
                    received &= Text.Encoding.UTF8.GetString(buffer, 0, n)
                Loop
            Next
            ' The expected flags are those of the first message: enabled, not running, reader
            ' off-line.
            Live(Function(i) i.StnStatus.IsOnLine AndAlso i.StnStatus.IsEnabled AndAlso Not i.StnStatus.IsRunning AndAlso Not i.StnStatus.ReaderIsOnLine)
            Assert.Equal("L7", StoredRow("R0020004")("StationName"))
            Dim disarm = ServiceTests.Poll(Function() Db.Sql("SELECT * FROM TagObservations WHERE TagData = '3109-2801B30A527105189E3C44D6'"), Function(rows) rows.Count > 0, "no disarm row", 20)
            ' The disarm message carries only the EPC and the reader, yet the row holds antenna 1,
            ' reason code 9 and the ArmDisarm observation type.
            Assert.Equal({"L7", "4", "1", "9", CStr(TagObservation.ObservationType.ArmDisarm)}, {"StationName", "ReaderId", "Antenna", "RsnCode", "ObsType"}.Select(Function(c) disarm.Single()(c).ToString()))
        End Using
    End Sub

    ''' <summary>The idle check as the station manager runs it, on the stations given.</summary>
    Private Class IdleCheck
        Inherits CabineTRACK.Talvonia.Core.StationManager
        ''' <summary>
        ''' The protected station list is filled and the idle check runs once in the constructor, on
        ''' these stations only.
        ''' </summary>
        Public Sub New(ParamArray stations() As StationInfo)
            mStnInfoList.AddRange(stations)
            CheckForIdleStations()
        End Sub
    End Class

    <Fact>
    Public Sub AWCFStationThatKeepsSendingStaysOnLineAndAnIdleOneGoesOffLine()
        ' Each later message must move the station's LastTxTime past the one seen before it, which
        ' each Live call waits for.
        Assert.Equal(ErrorCode.Success, Station().StationLogOn().ErrCode)
        Dim loggedOn As Date = Live(Function(i) True).LastTxTime
        Station().SetStationStatus(New StationStatus(TimeSpan.FromMinutes(5), True, True, True))
        Dim sending As StationInfo = Live(Function(i) i.LastTxTime > loggedOn)
        Station().LogTagObservation(Observation("3109-2801B30A527105189E3C44D7"))
        Live(Function(i) i.LastTxTime > sending.LastTxTime)
        ' Past the check's 3 minutes a station counts as idle.
        Dim idle As New StationInfo(New StationMaster("Idle", "", "127.0.0.5"), New StationStatus(TimeSpan.Zero, True, True, True) With {.IsOnLine = True}, Nothing) With {.LastTxTime = Date.Now.AddMinutes(-4)}
        Dim check As New IdleCheck(sending, idle)
        Assert.True(sending.StnStatus.IsOnLine)
        Assert.False(idle.StnStatus.IsOnLine)
    End Sub

End Class
