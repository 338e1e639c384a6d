' Holds the application's settings and loads them once, on first use of App, from a JSON file in
' the user's local application data folder. Each AppConfig setting pairs a constant default with a
' property, and SetDefaults copies every constant into its property. OnCreateDefaultProvider tells
' the base configuration class which file to use and which properties to encrypt. App's shared
' constructor initializes a shared instance. If that fails, it moves the bad file aside, starts
' again from defaults and logs a warning.
Option Explicit On

Imports System.IO
Imports Westwind.Utilities.Configuration
Imports RenleTro.Logger

Namespace CabineTRACK.Talvonia.Core
Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>
    ''' Also names the settings file: it is this value with ".json" appended, placed in the local
    ''' application data folder.
    ''' </summary>
    Friend Const DefaultLogSource As String = "CabineTRACK.Talvonia.Core"

    ''' <summary>
    ''' Defaults are in place before Initialize reads the file, so the fresh instance built in App's
    ''' recovery path also starts from defaults.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub

    Private Const cDefaultVerboseLogging As Boolean = False
    Public Property VerboseLogging As Boolean

    Private Const cDefaultSettingsUpgraded As Boolean = False
    Public Property SettingsUpgraded As Boolean

    Private Const cDefaultListenPort As Integer = 14220
    Public Property ListenPort As Integer

    ''' <summary>
    ''' A Double, so fractional periods are possible; for example, 0.5 is twelve hours.
    ''' </summary>
    Private Const cDefaultHostRecordExpirationDays As Double = 120.0
    Public Property HostRecordExpirationDays As Double

    Private Const cDefaultSQLCabineTRACKDataSource As String = ".\SQLExpress"
    Public Property SQLCabineTRACKDataSource As String                  ' db server name

    Private Const cDefaultSQLCabineTRACKInitialCatalog As String = "CabineTRACK"
    Public Property SQLCabineTRACKInitialCatalog As String              ' db name for the vendor DB

    Private Const cDefaultSQLCabineTRACKIntegratedSecurity As Boolean = True ' if FALSE then user and password are used
    Public Property SQLCabineTRACKIntegratedSecurity As Boolean

    Private Const cDefaultSQLCabineTRACKUser As String = ""
    Public Property SQLCabineTRACKUser As String                        ' db username

    Private Const cDefaultSQLCabineTRACKPassword As String = ""
    Public Property SQLCabineTRACKPassword As String                    ' db password

    Private Const cDefaultODBCRFIDExportDSN As String = "PRITAVIK_DB"
    Public Property ODBCRFIDExportDSN As String

#Region "only used if the DSN access method requires a username"
    Private Const cDefaultODBCRFIDExportUser As String = "bvrfid"
    Public Property ODBCRFIDExportUser As String
#End Region

#Region "only used if the DSN access method requires a password"
    Private Const cDefaultODBCRFIDExportPassword As String = "<password>"
    Public Property ODBCRFIDExportPassword As String
#End Region

    Private Const cDefaultSQLSnapshotDstDataSource As String = ".\SQLExpress"
    Public Property SQLSnapshotDstDataSource As String

    Private Const cDefaultSnapshotTableName As String = "PRITAVIKSnapshot"
    Public Property SnapshotTableName() As String

    Private Const cDefaultSQLSnapshotDstIntegratedSecurity As Boolean = True ' if FALSE then user and password are used
    Public Property SQLSnapshotDstIntegratedSecurity As Boolean

#Region "only used if integrated security is false"
    Private Const cDefaultSQLSnapshotDstUser As String = ""
    Public Property SQLSnapshotDstUser As String                        ' db username

    Private Const cDefaultSQLSnapshotDstPassword As String = ""
    Public Property SQLSnapshotDstPassword As String                    ' db password
#End Region

    Private Const cDefaultSQLSnapshotDstInitialCatalog As String = "PRITAVIK_DB"
    Public Property SQLSnapshotDstInitialCatalog As String              ' db name for the dst DB

    Private Const cDefaultODBCSnapshotSrcDSN As String = "bvrfid"
    Public Property ODBCSnapshotSrcDSN As String

#Region "only used if the DSN access method requires a username"
    Private Const cDefaultODBCSnapshotSrcUser As String = "<password>"
    Public Property ODBCSnapshotSrcUser As String
#End Region

#Region "only used if the DSN access method requires a password"
    Private Const cDefaultODBCSnapshotSrcPassword As String = "<password>"
    Public Property ODBCSnapshotSrcPassword As String
#End Region

    ''' <summary>
    ''' Time of day (For UTC. Use ToLocalTime to show in local time) to stop the log and roll to a new log file. Set to DateTime.MinValue for no log rolling)
    ''' </summary>
    Private Shared ReadOnly cDefaultRFIDExportBackupLogStopTime As New DateTime(1, 1, 1)
    ''' <summary>
    ''' The default, DateTime(1, 1, 1), equals DateTime.MinValue, so log rolling is off unless the
    ''' file sets a time.
    ''' </summary>
    Public Property RFIDExportBackupLogStopTime() As DateTime

    Private Const cDefaultDefaultWareHouse As String = "RFIDP1L1"
    Public Property DefaultWareHouse As String

    ''' <summary>
    ''' Any new setting needs its own constant, property and assignment here. Otherwise it starts at
    ''' its type's default: Nothing, False or 0.
    ''' </summary>
    Public Sub SetDefaults()
        VerboseLogging = cDefaultVerboseLogging
        SettingsUpgraded = cDefaultSettingsUpgraded
        ListenPort = cDefaultListenPort
        RFIDExportBackupLogStopTime = cDefaultRFIDExportBackupLogStopTime
        HostRecordExpirationDays = cDefaultHostRecordExpirationDays

        SQLCabineTRACKDataSource = cDefaultSQLCabineTRACKDataSource
        SQLCabineTRACKInitialCatalog = cDefaultSQLCabineTRACKInitialCatalog
        SQLCabineTRACKIntegratedSecurity = cDefaultSQLCabineTRACKIntegratedSecurity
        SQLCabineTRACKUser = cDefaultSQLCabineTRACKUser
        SQLCabineTRACKPassword = cDefaultSQLCabineTRACKPassword

        ODBCRFIDExportDSN = cDefaultODBCRFIDExportDSN
        ODBCRFIDExportUser = cDefaultODBCRFIDExportUser
        ODBCRFIDExportPassword = cDefaultODBCRFIDExportPassword

        SQLSnapshotDstDataSource = cDefaultSQLSnapshotDstDataSource
        SQLSnapshotDstInitialCatalog = cDefaultSQLSnapshotDstInitialCatalog
        SQLSnapshotDstIntegratedSecurity = cDefaultSQLSnapshotDstIntegratedSecurity
        SQLSnapshotDstUser = cDefaultSQLSnapshotDstUser
        SQLSnapshotDstPassword = cDefaultSQLSnapshotDstPassword
        SnapshotTableName = cDefaultSnapshotTableName
        ODBCSnapshotSrcDSN = cDefaultODBCSnapshotSrcDSN
        ODBCSnapshotSrcUser = cDefaultODBCSnapshotSrcUser
        ODBCSnapshotSrcPassword = cDefaultODBCSnapshotSrcPassword

        DefaultWareHouse = cDefaultDefaultWareHouse
    End Sub

    ''' <summary>
    ''' Called by the base class when it needs a provider. The provider returned here decides where
    ''' settings are read from and written to.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(
    sectionName As String,
    configData As Object) As IConfigurationProvider

        ' The folder is created if it is missing, so the provider has somewhere to write the file.
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If Not IO.Directory.Exists(folder) Then
            Dim dir As IO.DirectoryInfo = IO.Directory.CreateDirectory(folder)
        End If

        ' For a folder F, the file is Path.Combine(F, "CabineTRACK.Talvonia.Core") followed by
        ' ".json". The properties listed in PropertiesToEncrypt are stored using EncryptionKey.
        Return New ConfigurationFileConfigurationProvider(Of AppConfig)() With
        {
            .ConfigurationSection = sectionName,
            .ConfigurationFile = $"{System.IO.Path.Combine(folder, DefaultLogSource)}.json",
            .PropertiesToEncrypt = "<properties to encrypt>",
            .EncryptionKey = "<encryption key>"
        }
    End Function

End Class

Public Class App
    ''' <summary>
    ''' The field initializer runs before the shared constructor body, so Initialize always acts on
    ''' this instance the first time App is touched.
    ''' </summary>
    Public Shared Configuration As AppConfig = New AppConfig
    Shared Sub New()
        Try
            Configuration.Initialize()
        Catch ex As Exception
            ' The cast holds because OnCreateDefaultProvider returns this provider type, and the
            ' recovery needs its file path.
            Dim ProviderFilename As String = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
            Dim FileName As String = Path.GetFileNameWithoutExtension(ProviderFilename)
            ' The suffix is the UTC time down to milliseconds, so repeated failures produce
            ' distinct names. The file stays in its folder, without the .json extension.
            Dim RenamedFileName As String = $"{FileName}{DateTime.UtcNow:-yyyyMMdd-HHmmss.fff}"
            Rename(ProviderFilename, IO.Path.Combine(IO.Path.GetDirectoryName(ProviderFilename), RenamedFileName))
            ' A new instance drops any values the failed load left behind. With the old file
            ' renamed, the second Initialize no longer reads it.
            Configuration = New AppConfig
            Configuration.Initialize()
            ' The warning is logged only after the retry succeeds. If the second Initialize
            ' throws, the exception leaves the shared constructor and surfaces as a
            ' TypeInitializationException on access to App.
            AppLogger.LogMsg(LogLevel.WARNING, "Unable to load configuration file - corrupt? Re-initializing configuration.", ex)
        End Try
    End Sub
End Class

End Namespace
