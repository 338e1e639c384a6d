Imports System
Imports System.ServiceModel
Imports Westwind.Utilities
Imports NA = RenleTro
Imports RenleTro
Imports CT = RenleTro.CabineTRACK

Namespace CabineTRACK.Talvonia.Core
Public Class SvcMain

    Public Const EVENTLOGGER_SOURCE As String = "Talvonia.Core"

    Public Const EVENTLOGGER_LOGNAME As String = "CabineTRACK"

    Protected mSysMgr As SystemManager
    Protected mCoreHost As ServiceHost
    Protected mCoreUIHost As ServiceHost


    Public Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        EventLog.Log = EVENTLOGGER_LOGNAME
        ' Source and log are set on the component before the source check, so entries from it go
        ' to the CabineTRACK log.
        EventLog.Source = EVENTLOGGER_SOURCE

        If Not EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
            EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
        End If

        ' The cap is 10240 KB; it is only assigned when it differs, so an unchanged setting is
        ' left alone. Mono keeps no size policy and refuses it, which leaves the log as it is.
        Try
            If EventLog.MaximumKilobytes <> 10240 Then
                EventLog.MaximumKilobytes = 10240
            End If
        Catch ex As NotSupportedException
        End Try

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        NA.Logger.InitializeLogging()

        ' VerboseLogging decides whether Debug entries reach the event log; otherwise Info is the
        ' lowest level written.
        If App.Configuration.VerboseLogging Then
            NA.Logger.AddLogger(New NA.EventLogLogger(NA.Logger.LogLevel.Debug, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))
        Else
            NA.Logger.AddLogger(New NA.EventLogLogger(NA.Logger.LogLevel.Info, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))
        End If
        NA.Logger.Log(NA.Logger.LogLevel.Info, "Service starting on {0} ({1})", My.Computer.Name, My.Computer.Info.OSFullName)

        ' Both services are initialized before the system manager thread hooks their events and
        ' before the hosts accept calls.
        CabineTRACKCoreService.Initialize()
        CabineTRACKCoreUIService.Initialize()

        ' Station EPC strings parse to CALVENEX tags only once their factories are registered.
        CT.CALVENEX.CALVENEX96Factory.Register()
        CT.CALVENEX.CALVENEX128Factory.Register()
        CT.CALVENEX.CALVENEXBayTagFactory.Register()
        CT.CALVENEX.CALVENEXEmployeeFactory.Register()
        CT.CALVENEX.CALVENEXPlacardFactory.Register()

        mSysMgr = New SystemManager()
        mSysMgr.StartThread()

        ' No base addresses are given, so the endpoints must come from configuration.
        mCoreHost = New ServiceHost(GetType(CabineTRACKCoreService), New Uri() {})
        mCoreUIHost = New ServiceHost(GetType(CabineTRACKCoreUIService), New Uri() {})

        mCoreHost.Open()
        mCoreUIHost.Open()

    End Sub

    Protected Overrides Sub OnStop()
        NA.Logger.Log(NA.Logger.LogLevel.Info, "Service stopping on {0} ({1})", My.Computer.Name, My.Computer.Info.OSFullName)

        ' Hosts close before the threads stop, so no new calls arrive while the managers shut
        ' down.
        ' A start that failed part way leaves a host Nothing.
        If mCoreHost IsNot Nothing Then mCoreHost.Close()
        If mCoreUIHost IsNot Nothing Then mCoreUIHost.Close()

        NA.Threading.ThreadManager.StopThreads(20, mSysMgr)

    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub
End Class
End Namespace
