''' <summary>
''' StationLink HOST PORT OBSTYPE RUNNUMBER WAREHOUSE [TAGHEX...]
''' A reader station's uplink to the Core's NAAP listener: sends a status, one tag observation per
''' tag hex text and one run verification, prints the events, waits until the observations are sent
''' (those left from an earlier run too) and stops. Exit code 0 when all went, 1 after the time limit
''' (what was not sent stays in the station's local store for the next run), 2 for bad arguments.
''' </summary>
Module Program

    Private Const Usage As String = "usage: StationLink HOST PORT OBSTYPE(I F V M S R L P) RUNNUMBER WAREHOUSE [TAGHEX...]"
    Private Const TimeLimitSeconds As Integer = 30

    Function Main(args As String()) As Integer
        If args.Length < 5 OrElse Not IsNumeric(args(1)) OrElse args(2).Length <> 1 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        CALVENEX96Factory.Register()
        CALVENEX128Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()

        Dim tags = args.Skip(5).ToArray()
        Dim link As New HostControl(args(0), CInt(args(1)))
        Dim sent, stored As Integer
        Dim backlog As Integer = -1 ' observations in the local store from earlier runs, known once connected
        AddHandler link.ConnectionStatusChanged,
            Sub(s, connected)
                If connected AndAlso backlog < 0 Then backlog = s.TagObservationCount - stored
                Console.WriteLine("connected: {0}", connected)
            End Sub
        AddHandler link.TagObservationSent,
            Sub(s, count)
                sent += 1
                Console.WriteLine("observation sent, {0} in the local store", count)
            End Sub
        AddHandler link.TagObservationStored,
            Sub(s, count)
                stored += 1
                Console.WriteLine("observation stored, {0} in the local store", count)
            End Sub

        ' Queued before the start, so the link's first pass finds them.
        link.SetStationStatus(True, True, True)
        For Each tagHex In tags
            Dim obs As New TagObservation(Date.Now, tagHex, Environment.MachineName, 1, 1, TagObservation.ObservationType.Unknown)
            obs.SetObsType(args(2)(0))
            obs.RunNumber = args(3)
            obs.Warehouse = args(4)
            obs.RsnCode = "1"c
            link.LogTagObservation(obs)
        Next
        link.LogRunVerification(New RunVerification(args(4), args(3), Date.Now, tags.Length, tags.Length, 0, 0))
        link.Start()

        Dim until As Date = Date.Now.AddSeconds(TimeLimitSeconds)
        Do Until (backlog >= 0 AndAlso sent >= backlog + tags.Length AndAlso link.TagObservationCount = 0) OrElse Date.Now > until
            Threading.Thread.Sleep(200)
        Loop
        Dim done As Boolean = Date.Now <= until
        Console.WriteLine("up {0:hh\:mm\:ss}, connected: {1}, sent: {2}, in the local store: {3}", link.UpTime, link.IsConnected, sent, link.TagObservationCount)
        If Not link.ShutdownWithWait(10000) Then Console.Error.WriteLine("the link did not stop within 10 s")
        Return If(done, 0, 1)
    End Function

End Module
