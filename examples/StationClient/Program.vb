Imports System.Configuration
Imports System.IO
Imports System.Threading

''' <summary>
''' StationClient TAGHEX...   does a reader station program's part with 006's CoreClientControl: logs on
''' to the Core (endpoint CoreClientEndpoint of the .exe.config), sends the station's status, one tag
''' observation per tag hex text and one run verification (kept in the local stores while the Core
''' can't be reached, forwarded once it can), then looks up a run and the first tag's item number in
''' the host tables (HostDatabase) and stops. Exit code 1: not all were sent or stored in time.
''' </summary>
Module Program

    Private Const RunNumber As String = "12345"
    Private ObsSent, RunVerSent As Integer

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: StationClient TAGHEX...")
            Return 2
        End If
        CALVENEX96Factory.Register()
        CALVENEX128Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()

        Dim client As New CoreClientControl("CoreClientEndpoint", ConfigurationManager.AppSettings("HostDatabase"))
        Console.WriteLine("local stores and cache: " & Path.Combine(CoreClientControl.GetCommonAppDataPath(), "PRITAVIK_Comm"))
        Dim connected As New ManualResetEvent(False)
        AddHandler client.ConnectionStatusChanged,
            Sub(sender, isConnected)
                If isConnected = connected.WaitOne(0) Then Return
                Console.WriteLine(If(isConnected, "connected to the Core", "not connected to the Core"))
                If isConnected Then connected.Set() Else connected.Reset()
            End Sub
        AddHandler client.TagObservationSent, Sub(sender, stored) Console.WriteLine("tag observation sent ({0} stored), {1} sent", stored, Interlocked.Increment(ObsSent))
        AddHandler client.TagObservationStored, Sub(sender, stored) Console.WriteLine("tag observation stored ({0} stored)", stored)
        AddHandler client.RunVerifyObservationSent, Sub(sender, stored) Console.WriteLine("run verification sent ({0} stored), {1} sent", stored, Interlocked.Increment(RunVerSent))
        AddHandler client.RunVerifyObservationStored, Sub(sender, stored) Console.WriteLine("run verification stored ({0} stored)", stored)
        client.Start()

        Dim until As Date = Date.Now.AddSeconds(60)
        If connected.WaitOne(15000) Then
            ' What an earlier run stored is forwarded first.
            WaitUntil(Function() client.TagObservationCount = 0 AndAlso client.RunVerifyObservationCount = 0, until)
        Else
            Console.WriteLine("the Core can't be reached: the observations go to the local stores")
        End If

        ' Each item leaves the client's memory as sent or as stored: done when the sent ones and the
        ' stored ones together have grown by what is sent below.
        Dim obsBase As Integer = client.TagObservationCount + ObsSent
        Dim runVerBase As Integer = client.RunVerifyObservationCount + RunVerSent
        client.SetStationStatus(True, True, True)
        Dim first As TagObservation = Nothing
        For Each tagHex In args
            Dim obs As New TagObservation(Date.Now, tagHex, "StationClient", 1, 1, TagObservation.ObservationType.Visibility) With {.RunNumber = RunNumber}
            Console.WriteLine("tag observation: " & obs.ToString())
            If first Is Nothing Then first = obs
            client.LogTagObservation(obs)
        Next
        client.LogRunVerification(New RunVerification("P1", RunNumber, Date.Now, args.Length, args.Length, 0, 42))
        Dim done As Boolean = WaitUntil(Function() client.TagObservationCount + ObsSent >= obsBase + args.Length AndAlso
                                                    client.RunVerifyObservationCount + RunVerSent >= runVerBase + 1, until)
        Console.WriteLine("{0}: {1} tag observations and {2} run verifications sent; {3} and {4} in the local stores",
                          If(done, "done", "time limit reached"), ObsSent, RunVerSent, client.TagObservationCount, client.RunVerifyObservationCount)

        Dim record As CWSRFIDRecord = Nothing, fromHost As Boolean, copyTime As Date
        If client.LookupRFIDRecord(RunNumber, record, fromHost, copyTime) Then
            Console.WriteLine("run {0}: {1} ({2})", RunNumber, record, If(fromHost, "host", "local cache of " & copyTime.ToString()))
        Else
            Console.WriteLine("run {0}: not found", RunNumber)
        End If
        If first.CALVENEXTag Is Nothing Then
            Console.WriteLine("the first tag is no CALVENEX-96/128 tag: no item number to look up")
        ElseIf client.LookupCWSRFIDRecordByManufacturingNumber(first.CALVENEXTag.ItemNumber, record, fromHost, copyTime) Then
            Console.WriteLine("item {0}: {1} ({2})", first.CALVENEXTag.ItemNumber, record, If(fromHost, "host", "local cache of " & copyTime.ToString()))
        Else
            Console.WriteLine("item {0}: not found", first.CALVENEXTag.ItemNumber)
        End If

        client.ShutdownWithWait(30000)
        Return If(done, 0, 1)
    End Function

    ''' <summary>True once condition holds, False when the time is up first.</summary>
    Private Function WaitUntil(condition As Func(Of Boolean), until As Date) As Boolean
        Do Until condition()
            If Date.Now > until Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

End Module
