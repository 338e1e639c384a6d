Imports System.Net.Sockets
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI

Namespace CabineTRACK.Talvonia.Core

''' <summary>
''' What the Core's managers share: the time constants and the application object that starts
''' and stops their parts.
''' </summary>
Public Module CoreGlobals

    Public Const MsPerSecs As Integer = 1000
    Public Const SecsPerMinute As Integer = 60

    ''' <summary>The application object of the Core service.</summary>
    Public ReadOnly gApp As New CoreApplication

    ''' <summary>Stops a station control and waits for its thread.</summary>
    Public Function CloseControl(ByVal StnCtrl As StationControl) As Boolean
        StnCtrl.ShutdownWithWait(-1)
        Return True
    End Function

End Module

''' <summary>
''' Logging and the date form of the host tables, for the files that import this class. A class,
''' not a module, so its Logger does not hide the RenleTro.Logger namespace elsewhere.
''' </summary>
Public NotInheritable Class TalvoniaCoreGlobals

    ''' <summary>Writes one log entry; an Exception argument is appended to the text.</summary>
    Public Shared Sub Logger(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
        gApp.Log.Log(Level, Format, Args)
    End Sub

    ''' <summary>
    ''' Dates of the host tables are integers yyyyMMdd (R1CRDT, R1LDDT).
    ''' </summary>
    Public Class NAAPDate
        ''' <summary>
        ''' The date as yyyyMMdd; with queryString it is quoted for use in an SQL text.
        ''' </summary>
        Public Shared Function FromDate(ByVal d As Date, Optional ByVal Format As String = "yyyyMMdd", Optional ByVal queryString As Boolean = False) As String
            Dim s As String = d.ToString(Format, Globalization.CultureInfo.InvariantCulture)
            Return If(queryString, "'" & s & "'", s)
        End Function
    End Class

End Class

''' <summary>
''' Starts and stops the parts the station manager owns, and logs for it.
''' </summary>
Public Class CoreApplication
    Public ReadOnly Log As New CoreLog

    Public Sub AddExportDBManager(ByVal Mgr As RFIDExportDBManager)
        Mgr.Start()
    End Sub

    Public Sub RemoveExportDBManager(ByVal Mgr As RFIDExportDBManager)
        If Mgr IsNot Nothing Then Mgr.ShutdownWithWait(-1)
    End Sub

    Public Sub AddListener(ByVal Listener As TcpListener)
        Listener.Start()
    End Sub

    Public Sub AddListener(ByVal Listener As RenleTro.NAAP.Listener)
        Listener.Start()
    End Sub

    Public Sub RemoveListener(ByVal Listener As TcpListener)
        If Listener IsNot Nothing Then Listener.Stop()
    End Sub

    Public Sub RemoveListener(ByVal Listener As RenleTro.NAAP.Listener)
        If Listener IsNot Nothing Then Listener.Stop()
    End Sub

    Public Sub RemoveStationControl(ByVal StnCtrl As StationControl)
        StnCtrl.Shutdown()
    End Sub
End Class

''' <summary>The Core's log: entries go to the loggers of RenleTro.Logger.</summary>
Public Class CoreLog
    ''' <summary>The text of an entry that reports an exception.</summary>
    Public ReadOnly Property GetDefaultExceptionAlarm As String
        Get
            Return "Exception: {0}"
        End Get
    End Property

    Public Sub Log(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
        AppLogger.LogMsg(Level, Format, Args)
    End Sub
End Class

''' <summary>
''' The station store as the station manager asks for it.
''' </summary>
Public Module CoreService
    ''' <summary>How long the station manager waits before it tries to start again.</summary>
    Public Const RestartWaitPeriodMs As Integer = 5000

    ''' <summary>The registered stations; throws when they could not be read, so a reload keeps the live list and a start tries again.</summary>
    Public Function GetStationList() As List(Of StationMaster)
        Dim Stations As List(Of StationMaster) = Nothing
        If Not CabineTRACKCoreService.LoadStationMasters(Stations) Then Throw New InvalidOperationException("The station list could not be read.")
        Return Stations
    End Function

    ''' <summary>Writes a run verification to the RFID export database, updating an existing one.</summary>
    Public Function ExportRunVerification(ByVal RunVer As RunVerification) As Boolean
        If RFIDExportDBManager.DBManager2.RunVerificationRecordExists(RunVer) Then
            Return RFIDExportDBManager.DBManager2.UpdateRunVerificationRecord(RunVer)
        End If
        Return RFIDExportDBManager.DBManager2.InsertRunVerificationRecord(RunVer)
    End Function

    Public Sub AddRFIDRdr(ByVal StnInfo As StationInfo)
        StnInfo.StationLoggedOn()
    End Sub

    Public Sub RemoveRFIDRdr(ByVal StnInfo As StationInfo)
        StnInfo.StationLoggedOff()
    End Sub
End Module

End Namespace
