#Region " IMPORTS "

Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Threading

Imports RenleTro.Threading

Imports NA = RenleTro
Imports NAS = RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports CT = RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Singletons

#End Region ' IMPORTS

Namespace CabineTRACK.Talvonia.Core
''' <summary>
''' Background thread that owns the station and snapshot managers and relays their changes through
''' shared events for the services.
''' </summary>
Public Class SystemManager
    Inherits ThreadManager

#Region " PUBLIC FINAL "

    Public Shared Event DatabaseConnectionStateChanged As NAS.ServiceStateChangedDelegate
    Public Shared Event StationChanged As NAS.StationChangedDelegate

#End Region ' PUBLIC FINAL

#Region " SHARED "

    ''' <summary>
    ''' These stay Nothing until InitManager runs on the thread, so shared callers must check for
    ''' Nothing.
    ''' </summary>
    Protected Shared mStnMgr As StationManager
    Protected Shared mDataSnapshotMgr As DataSnapshotManager

    ''' <summary>
    ''' These names must match the ServiceName the services report, or their updates are ignored:
    ''' the CabineTRACK database (CabineTRACKCoreService) and the RFID export's ODBC database (DBManager2).
    ''' </summary>
    Private Shared mDbStat As New NAS.ServiceStatus(NAS.CoreUICallbackHandler.SVC_CABINETRACK_DB, NAS.ServiceStatus.ServiceState.Unknown, "")
    Private Shared mRFIDExportDbStat As New NAS.ServiceStatus(NAS.CoreUICallbackHandler.SVC_PRITAVIK_DB, NAS.ServiceStatus.ServiceState.Unknown, "")

#End Region ' SHARED

#Region " CONSTRUCTORS "

    Public Sub New()
    End Sub


#End Region ' CONSTRUCTORS

#Region " PROPERTIES "

    Public Overrides ReadOnly Property Name As String
        Get
            Return "System Manager"
        End Get
    End Property


#End Region ' PROPERTIES

#Region " METHODS "

    Protected Overrides Sub ThreadMain()

        InitManager()


        Dim aryThreadsToWaitFor() As WaitHandle = {ThreadManager.StopHandle(Me)}

        ' The stop handle is the only handle, so WaitAny returns only on stop and the check above
        ' then exits.
        Do While True
            If ThreadManager.StopHandle(Me).WaitOne(0, False) Then Exit Do

            Dim nWaitResp As Integer = WaitHandle.WaitAny(aryThreadsToWaitFor)
        Loop

        ShutdownManager()


    End Sub

    Protected Sub InitManager()
        NA.Logger.Log(NA.Logger.LogLevel.Debug, "Initializing System Manager")

        ' hook-in to the events from her sister service
        AddHandler CabineTRACKCoreService.DBConnectionStateChange, New NAS.ServiceStateChangedDelegate(AddressOf CoreService_ServiceStateChanged)
        ' Both database status sources share one handler, and each status is matched by name.
        AddHandler RFIDExportDBManager.DBManager2.DBConnectionStateChange, New NAS.ServiceStateChangedDelegate(AddressOf CoreService_ServiceStateChanged)

        Dim oTestResult As Object = CabineTRACKCoreService.TestConnection(StoragePaths.GetSqlConnectionString())

        mStnMgr = StationManager.GetInstance

        ' The handler is attached before the thread starts and the stations reset, so changes from
        ' that first reset are relayed.
        AddHandler mStnMgr.StationChanged, AddressOf Me.StnMgr_StationChanged
        mStnMgr.StartThread()
        mStnMgr.UpdateStationList()

        Dim odbcConnStr As String = StoragePaths.GetAlternateOdbcConnectionString()
        Dim sqlConnStr As String = StoragePaths.GetAlternateSqlConnectionString()
        mDataSnapshotMgr = New DataSnapshotManager(odbcConnStr, sqlConnStr, New List(Of String)({App.Configuration.SnapshotTableName}))

        mDataSnapshotMgr.StartThread()
    End Sub


    ''' <summary>
    ''' Every status is raised, even one whose name matches neither stored status.
    ''' </summary>
    Private Sub CoreService_ServiceStateChanged(ByVal stat As NAS.ServiceStatus)
        ' first, hook into the to services
        ' to see if their status ls is relevant..
        If stat.ServiceName = mDbStat.ServiceName Then
            mDbStat.SetState(stat.State, stat.ErrMsg)
        ElseIf stat.ServiceName = mRFIDExportDbStat.ServiceName Then
            mRFIDExportDbStat.SetState(stat.State, stat.ErrMsg)
        End If


        RaiseEvent DatabaseConnectionStateChanged(stat)

    End Sub

    Public Sub StnMgr_StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
        RaiseEvent StationChanged(EventType, StnInfo)
    End Sub


#Region " SHARED UI SVC INTERFACE "

    Public Shared Function GetAllStations() As List(Of StationInfo)

        If mStnMgr IsNot Nothing Then
            Return mStnMgr.GetStationList
        End If

        ' Before initialization, callers get an empty list, not Nothing.
        Return New List(Of StationInfo)
    End Function


    Public Shared Sub ForceSnapshot()
        If mDataSnapshotMgr IsNot Nothing Then
            mDataSnapshotMgr.PerformDataSnapshotNow()
        End If
    End Sub

    ''' <summary>
    ''' Future enhancement: If this gets called multiple times within seconds of each other - it will issue
    ''' LAG PREVENTING resets.  for this release, we just reset.
    ''' </summary>
    Public Shared Function UpdateStationList() As Boolean

        If mStnMgr IsNot Nothing Then

            mStnMgr.UpdateStationList()
            Return True

        End If

        ' False means the station manager has not been created yet.
        Return False
    End Function

    Public Shared Function GetDatabaseStatus() As Generic.List(Of NAS.ServiceStatus)
        ' Always two entries, the CabineTRACK database first, then the ODBC database.
        Return New Generic.List(Of NAS.ServiceStatus)({mDbStat, mRFIDExportDbStat})
    End Function

#End Region ' SHARED UI SVC INTERFACE


    Protected Sub ShutdownManager()
        NA.Logger.Log(NA.Logger.LogLevel.Debug, "Shutdown System Manager")

        ' Both managers are asked to stop before either is waited on, so they wind down together.
        mStnMgr.StopThread()
        mDataSnapshotMgr.StopThread()

        Dim bStopped As Boolean = mStnMgr.StopThreadSync(20)
        Dim bStoppedSnapshot As Boolean = mDataSnapshotMgr.StopThreadSync(20)

    End Sub

#End Region ' METHODS

End Class
End Namespace
