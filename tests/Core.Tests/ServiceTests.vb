Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

''' <summary>
''' Runs the Core as mono-service runs it: the built exe with the configuration it ships with, its
''' event log as files in a test folder and its settings in the test folder's local data. Each test
''' stops the service it started.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' The tests run the built exe next to the test binaries, and the same path gives the config
    ''' that Address reads.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CabineTRACK.Talvonia.Core.exe")
    Private Const SettingsName As String = "CabineTRACK.Talvonia.Core"

    <Fact>
    Public Sub StartOpensBothContractsAndStopLogsAndEnds()
        Dim folder As String = NewFolder()
        Dim svc As Process = StartService(folder)
        Try
            ' The station contract must answer before anything else is checked. The UI contract is
            ' then expected to report the same version, the exe's assembly version.
            Dim version As String = WaitForStationVersion()
            Assert.Equal(GetType(CabineTRACK.Talvonia.Core.SvcMain).Assembly.GetName().Version.ToString(), version)
            Assert.Equal(version, UIVersion())
            Assert.True(File.Exists(SettingsFile(folder)), "settings file written")
        Finally
            StopService(svc)
        End Try
        ' The log is read only after the stop, because "Service stopping" is written while the
        ' service stops.
        Dim log As String = EventLogText(folder)
        Assert.Contains("Service starting", log)
        Assert.Contains("Service stopping", log)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub SettingsThatFailToLoadAreSetAside()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile(folder)))
        File.WriteAllText(SettingsFile(folder), "not a settings file")
        Dim svc As Process = StartService(folder)
        Try
            WaitForStationVersion()
        Finally
            StopService(svc)
        End Try
        ' A settings file that fails to load is renamed to the settings name plus a suffix, and a
        ' new file containing ListenPort is written in its place.
        Dim aside() As String = Directory.GetFiles(Path.GetDirectoryName(SettingsFile(folder)), SettingsName & "-*")
        Assert.Single(aside)
        Assert.Equal("not a settings file", File.ReadAllText(aside(0)))
        Assert.Contains("ListenPort", File.ReadAllText(SettingsFile(folder)))
        Directory.Delete(folder, True)
    End Sub

    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "CoreTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Shared Function SettingsFile(folder As String) As String
        ' StartService sets XDG_DATA_HOME to folder/data, and this builds the path the service
        ' writes its settings to under it.
        Return Path.Combine(folder, "data", SettingsName & ".json")
    End Function

    Friend Shared Function EventLogText(folder As String) As String
        ' Every file under the eventlog folder is read and joined with LF, so a test can search
        ' all entries at once.
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(folder, "eventlog"), "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    Friend Shared Function StartService(folder As String) As Process
        ' --no-daemon keeps the service in this Process so it can be signalled and awaited. The
        ' lock file lies in the test's own folder, so two test folders never share one.
        Dim psi As New ProcessStartInfo("mono-service", $"--no-daemon -l:{Path.Combine(folder, "svc.lock")} -d:{Path.GetDirectoryName(Exe)} {Exe}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(folder, "eventlog")
        psi.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(folder, "data")
        psi.EnvironmentVariables("ODBCINI") = Path.Combine(Path.GetDirectoryName(Exe), "odbc.ini")
        Dim p As Process = Process.Start(psi)
        ' Redirected output is read asynchronously so the child never blocks on a full pipe.
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>mono-service runs OnStop on SIGTERM and then ends.</summary>
    Friend Shared Sub StopService(p As Process)
        ' SIGTERM makes mono-service run OnStop. Kill is only the fallback after 60 s.
        Process.Start("kill", "-TERM " & p.Id).WaitForExit()
        If Not p.WaitForExit(60000) Then
            p.Kill()
            Assert.Fail("the service did not end within 60 s of its stop")
        End If
    End Sub

    Friend Shared Function Address(contract As String) As String
        ' This takes the first endpoint whose contract ends in "." plus the given name, and
        ' returns its address from the exe's config.
        Return XDocument.Load(Exe & ".config").Descendants("endpoint").First(Function(e) e.Attribute("contract").Value.EndsWith("." & contract)).Attribute("address").Value
    End Function

    ''' <summary>Asks until the answer fits (30 s at most, or the seconds given) and gives it.</summary>
    Friend Shared Function Poll(Of T)(ask As Func(Of T), fits As Func(Of T, Boolean), what As String, Optional seconds As Integer = 30) As T
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            Dim answer As T = ask()
            If fits(answer) Then Return answer
            ' When the deadline passes without a fitting answer, the assertion fails with the
            ' message in what, so a timeout is reported as that message.
            Assert.True(Date.Now < until, what)
            Threading.Thread.Sleep(500)
        Loop
    End Function

    ''' <summary>Asks the station contract for the version until the service answers (60 s at most).</summary>
    Friend Shared Function WaitForStationVersion() As String
        Dim factory As New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(Address("ICoreService")))
        Dim until As Date = Date.Now.AddSeconds(60)
        Do
            Try
                Return factory.CreateChannel().GetVersion()
            Catch ex As CommunicationException When Date.Now < until
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Function

    Private Shared Function UIVersion() As String
        Dim client As CoreUIClient = CoreUIFixture.Client()
        Try
            Return client.GetVersion()
        Finally
            ' Abort closes the client without the closing exchange that Close would need.
            client.Abort()
        End Try
    End Function

End Class
