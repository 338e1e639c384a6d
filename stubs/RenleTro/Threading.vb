' Stand-in for the maker's RenleTro.Threading library: ThreadManager, the base of the parts' worker
' classes, written from its callers. Start runs ThreadMain on a background thread; Shutdown sets the
' shutdown event that ThreadMain watches. 002 calls the same members by other names (StartThread,
' StopThread, StopEvent ...): those are kept as one-line forms of the same members.
Imports System.Threading
Imports RenleTro.Logger

Namespace RenleTro.Threading

    Public MustInherit Class ThreadManager
        Private ReadOnly mShutdownEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String

        ''' <summary>The worker's body; it returns once ShutdownEvent is set.</summary>
        Protected MustOverride Sub ThreadMain()

        ''' <summary>Set by Shutdown and stays set until the next Start.</summary>
        Protected ReadOnly Property ShutdownEvent As WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public Sub Start()
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "{0}: thread ended by an exception: {1}", Name, ex)
            End Try
        End Sub

        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ''' <summary>True when the thread has ended (or never started) within TimeoutMs (-1: no limit).</summary>
        Public Function WaitForShutdown(TimeoutMs As Integer) As Boolean
            Return mThread Is Nothing OrElse mThread.Join(TimeoutMs)
        End Function

        Public Function ShutdownWithWait(TimeoutMs As Integer) As Boolean
            Shutdown()
            Return WaitForShutdown(TimeoutMs)
        End Function

        ''' <summary>Asks all Threads to stop, then waits for them, TimeoutMs in all.</summary>
        Public Shared Function ShutdownThreads(TimeoutMs As Integer, ParamArray Threads() As ThreadManager) As Boolean
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            Dim AllEnded As Boolean = True
            For Each T As ThreadManager In Threads
                If T IsNot Nothing Then T.Shutdown()
            Next
            For Each T As ThreadManager In Threads
                If T IsNot Nothing Then AllEnded = T.WaitForShutdown(CInt(Math.Max(0, TimeoutMs - Clock.ElapsedMilliseconds))) AndAlso AllEnded
            Next
            Return AllEnded
        End Function

        ' The names 002 uses for the members above (times in seconds where 002 passes seconds).
        Public Sub StartThread()
            Start()
        End Sub
        Public Sub StopThread()
            Shutdown()
        End Sub
        Public Function StopThreadSync(TimeoutSeconds As Integer) As Boolean
            Return ShutdownWithWait(TimeoutSeconds * 1000)
        End Function
        Public Shared Function StopThreads(TimeoutSeconds As Integer, ParamArray Threads() As ThreadManager) As Boolean
            Return ShutdownThreads(TimeoutSeconds * 1000, Threads)
        End Function
        Public Shared Function StopHandle(Manager As ThreadManager) As WaitHandle
            Return Manager.mShutdownEvent
        End Function
        Protected ReadOnly Property StopEvent As WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property
        Protected ReadOnly Property ManagerShutdownSignal As WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property
        Protected ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property
        ''' <summary>True when Handle is set within TimeoutMs.</summary>
        Protected Function ManagerShutdownWaitMs(Handle As WaitHandle, TimeoutMs As Integer) As Boolean
            Return Handle.WaitOne(TimeoutMs)
        End Function
        Protected Function ManagerShutdownPending(Handle As WaitHandle) As Boolean
            Return Handle.WaitOne(0)
        End Function
    End Class

End Namespace
