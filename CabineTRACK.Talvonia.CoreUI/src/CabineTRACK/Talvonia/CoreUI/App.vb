Namespace CabineTRACK.Talvonia.CoreUI

''' <summary>
''' The admin UI's settings, kept like the Core's (its App.vb): a settings file in the current
''' user's local data folder, written with the defaults on the first start.
''' </summary>
Public Class AppConfig
    Inherits Westwind.Utilities.Configuration.AppConfiguration

    ''' <summary>
    ''' This also names the settings file.
    ''' </summary>
    Friend Const DefaultLogSource As String = "CabineTRACK.Talvonia.CoreUI"

    Public Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Name of the app.config client endpoint the UI talks to the Core through.
    ''' </summary>
    Private Const cDefaultCoreUIClientSettings As String = "CoreUIClientEndpoint"
    Public Property CoreUIClientSettings As String

    ''' <summary>
    ''' Comma-separated station names: the grid shows these first, in this order.
    ''' </summary>
    Private Const cDefaultStationDisplayOrder As String = ""
    Public Property StationDisplayOrder As String

    ''' <summary>
    ''' The program that opens a station's web page (its address is passed as http://IP/): xdg-open
    ''' on Linux, e.g. iexplore on Windows. Mono's Process.Start does not open a bare address.
    ''' </summary>
    Private Const cDefaultStationPageProgram As String = "xdg-open"
    Public Property StationPageProgram As String

    ' The saved window. The settings file holds values that convert from text, so the bounds are
    ' kept as "X, Y, Width, Height" (empty: none saved) and the window state as its number.
    Private Const cDefaultWindowBounds As String = ""
    Public Property WindowBounds As String

    Private Const cDefaultYourWindowState As Integer = FormWindowState.Normal
    Public Property YourWindowState As Integer

    Private Const cDefaultOptionsKeepWindowOnTop As Boolean = False
    Public Property OptionsKeepWindowOnTop As Boolean

    Private Const cDefaultMinimizeToSysTray As Boolean = False
    Public Property MinimizeToSysTray As Boolean

    Private Const cDefaultWindowStateOptimization As Boolean = False
    Public Property WindowStateOptimization As Boolean

    Friend Property YourBounds As Rectangle
        Get
            If String.IsNullOrEmpty(WindowBounds) Then Return Rectangle.Empty
            Return CType(New RectangleConverter().ConvertFromInvariantString(WindowBounds), Rectangle)
        End Get
        Set(value As Rectangle)
            WindowBounds = New RectangleConverter().ConvertToInvariantString(value)
        End Set
    End Property

    ''' <summary>
    ''' The endpoint name DBManager's per-call clients use: the same as the connection's.
    ''' </summary>
    Public Function GetEndpointName() As String
        Return CoreUIClientSettings
    End Function

    Public Sub SetDefaults()
        CoreUIClientSettings = cDefaultCoreUIClientSettings
        StationDisplayOrder = cDefaultStationDisplayOrder
        StationPageProgram = cDefaultStationPageProgram
        WindowBounds = cDefaultWindowBounds
        YourWindowState = cDefaultYourWindowState
        OptionsKeepWindowOnTop = cDefaultOptionsKeepWindowOnTop
        MinimizeToSysTray = cDefaultMinimizeToSysTray
        WindowStateOptimization = cDefaultWindowStateOptimization
    End Sub

    ''' <summary>
    ''' Saves the settings to the settings file.
    ''' </summary>
    Public Function Write() As Boolean
        Return Provider.Write(Me)
    End Function

    Protected Overrides Function OnCreateDefaultProvider(
    sectionName As String,
    configData As Object) As Westwind.Utilities.Configuration.IConfigurationProvider

        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If

        Return New Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)() With
        {
            .ConfigurationSection = sectionName,
            .ConfigurationFile = $"{IO.Path.Combine(folder, DefaultLogSource)}.json"
        }
    End Function

End Class

Public Class App
    Public Shared Configuration As AppConfig = New AppConfig

    ''' <summary>
    ''' This runs once, on the first use of App; a missing or unreadable file is written with the
    ''' defaults.
    ''' </summary>
    Shared Sub New()
        Configuration.Initialize()
    End Sub

    ''' <summary>
    ''' Logs an exception under a header that says where it was caught.
    ''' </summary>
    Public Shared Sub SmartLogLog(Level As RenleTro.Logger.LogLevel, Header As String, ex As Exception)
        RenleTro.Logger.AppLogger.LogMsg(Level, "{0} {1}", Header, ex)
    End Sub
End Class

End Namespace
