' Stand-in for the maker's RenleTro.Logger library: the log levels, the AppLogger class (001, 004, 006),
' the module members that 002 reaches as Logger.X / Log(...) and the event-log logger (RenleTro
' namespace), written from their callers. An entry goes to every logger whose level it reaches;
' until InitializeLogging clears the list, one console logger at Info is there.
Imports System.Diagnostics
Imports RenleTro.Logger

Namespace RenleTro.Logger

    ''' <summary>Severity, lowest first; names that callers use for the same severity share a value.</summary>
    Public Enum LogLevel
        Verbose = 0
        NoError = 0
        Debug = 1
        Low = 2
        Info = 3
        Information = 3
        PROGRESS = 3
        Medium = 4
        Warn = 5
        Warning = 5
        High = 6
        ALARM = 6
        [Error] = 7
        Exception = 8
        Critical = 9
    End Enum

    ''' <summary>Base of the loggers: writes the entries at and above its Level.</summary>
    Public MustInherit Class LogWriter
        Public Level As LogLevel

        Protected Sub New(Level As LogLevel)
            Me.Level = Level
        End Sub

        Public MustOverride Sub Write(Level As LogLevel, Text As String)
    End Class

    Public Class ConsoleLogger
        Inherits LogWriter

        Public Sub New(Level As LogLevel)
            MyBase.New(Level)
        End Sub

        Public Overrides Sub Write(Level As LogLevel, Text As String)
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, Level, Text)
        End Sub
    End Class

    Public Class AppLogger
        Friend Shared ReadOnly Writers As New List(Of LogWriter) From {New ConsoleLogger(LogLevel.Info)}

        ''' <summary>Writes the entry to each logger whose level it reaches.</summary>
        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Write(Level, False, Format, Args)
        End Sub

        ''' <summary>Writes the entry to every logger, whatever its level.</summary>
        Public Shared Sub LogMsgUncond(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Write(Level, True, Format, Args)
        End Sub

        ''' <summary>
        ''' Format is used as it is when no Args are given (it may hold braces from an exception text);
        ''' an Exception argument that Format does not place is appended.
        ''' </summary>
        Private Shared Sub Write(Level As LogLevel, Always As Boolean, Format As String, Args() As Object)
            Dim Text As String = Format
            If Args IsNot Nothing AndAlso Args.Length > 0 Then
                Try
                    Text = String.Format(Format, Args)
                Catch ex As FormatException
                    Text = Format & " " & String.Join(" ", Args)
                End Try
                For i As Integer = 0 To Args.Length - 1
                    If TypeOf Args(i) Is System.Exception AndAlso Not Format.Contains("{" & i) Then Text &= " " & Args(i).ToString()
                Next
            End If
            SyncLock Writers
                For Each Writer As LogWriter In Writers
                    If Always OrElse Level >= Writer.Level Then Writer.Write(Level, Text)
                Next
            End SyncLock
        End Sub
    End Class

    ''' <summary>The module-level form 002 calls (Logger.InitializeLogging, Logger.Log, Log).</summary>
    Public Module Logging
        ''' <summary>Empties the logger list.</summary>
        Public Sub InitializeLogging()
            SyncLock AppLogger.Writers
                AppLogger.Writers.Clear()
            End SyncLock
        End Sub

        Public Sub AddLogger(Writer As LogWriter)
            SyncLock AppLogger.Writers
                AppLogger.Writers.Add(Writer)
            End SyncLock
        End Sub

        Public Sub Log(Level As LogLevel, Format As String, ParamArray Args() As Object)
            AppLogger.LogMsg(Level, Format, Args)
        End Sub

        Public Sub Log(Ex As System.Exception, Level As LogLevel)
            AppLogger.LogMsg(Level, "{0}", Ex)
        End Sub
    End Module

End Namespace

Namespace RenleTro

    ''' <summary>Writes entries at and above its level to event log LogName under Source.</summary>
    Public Class EventLogLogger
        Inherits LogWriter

        Private ReadOnly mLog As EventLog

        Public Sub New(Level As LogLevel, Source As String, LogName As String)
            MyBase.New(Level)
            mLog = New EventLog(LogName, ".", Source)
        End Sub

        Public Overrides Sub Write(Level As LogLevel, Text As String)
            Dim EntryType As EventLogEntryType = If(Level >= LogLevel.Error, EventLogEntryType.Error, If(Level >= LogLevel.Warn, EventLogEntryType.Warning, EventLogEntryType.Information))
            Try
                mLog.WriteEntry(Text, EntryType)
            Catch ex As System.Exception
                Console.Error.WriteLine("{0} (event log: {1})", Text, ex.Message)
            End Try
        End Sub
    End Class

End Namespace
