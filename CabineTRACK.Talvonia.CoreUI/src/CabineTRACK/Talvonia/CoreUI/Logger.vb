Namespace CabineTRACK.Talvonia.CoreUI

''' <summary>
''' The admin UI's log: its entries go through RenleTro.Logger's AppLogger to one console logger,
''' whose level is the one set here (My.Settings.LogLevel at start).
''' </summary>
Public Class Logger

    Private Shared ReadOnly mWriter As New RenleTro.Logger.ConsoleLogger(RenleTro.Logger.LogLevel.Info)

    ''' <summary>
    ''' Makes this class's logger the only one; calling it again changes nothing.
    ''' </summary>
    Public Shared Sub Init()
        RenleTro.Logger.Logging.InitializeLogging()
        RenleTro.Logger.Logging.AddLogger(mWriter)
    End Sub

    Public Shared Property LogLevel As RenleTro.Logger.LogLevel
        Get
            Return mWriter.Level
        End Get
        Set(value As RenleTro.Logger.LogLevel)
            mWriter.Level = value
        End Set
    End Property

    ''' <summary>
    ''' A level's name, in any case; Info for a text that names none.
    ''' </summary>
    Public Shared Function Parse(Text As String) As RenleTro.Logger.LogLevel
        Dim Level As RenleTro.Logger.LogLevel
        If [Enum].TryParse(Text, True, Level) Then Return Level
        Return RenleTro.Logger.LogLevel.Info
    End Function

    Public Shared Sub LogDebugMessage(Message As String)
        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Debug, "{0}", Message)
    End Sub

    ''' <summary>
    ''' An Info entry: Source, Summary and Message, then Version (the callers pass 2 for Count).
    ''' </summary>
    Public Shared Sub LogInfoMessage(Message As String, Count As Integer, Summary As String, Source As String, Version As String)
        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Info, "{0}: {1}; {2} ({3})", Source, Summary, Message, Version)
    End Sub

End Class

''' <summary>
''' Headers of log entries.
''' </summary>
Public Class Logging

    ''' <summary>
    ''' The calling class and method, e.g. "DBManager.GetStationList:".
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Function LogHeaderFormat() As String
        Dim Caller As Reflection.MethodBase = New StackFrame(1).GetMethod()
        Return String.Format("{0}.{1}:", Caller.DeclaringType.Name, Caller.Name)
    End Function

End Class

End Namespace
