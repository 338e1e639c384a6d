' Wraps a one-shot Threading.Timer: Start arms it to run the callback once after the period, Stop
' disposes it, and Reset does both to restart the countdown.
Namespace CabineTRACK.Talvonia.Core
Public Class StartStopTimer
    Implements IDisposable

    Sub New(Callback As Threading.TimerCallback, Period As TimeSpan)
        mCallback = Callback
        mPeriod = Period
    End Sub

    Protected mCallback As System.Threading.TimerCallback
    Protected mPeriod As TimeSpan
    Protected mTimer As Threading.Timer

    Public Sub Reset()
        Me.Stop()
        Me.Start()
    End Sub
    Public Sub [Stop]()
        If mTimer IsNot Nothing Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
    End Sub

    Public Sub Start()
        ' Calling Start while the timer is armed does nothing, so only Reset restarts the delay.
        If mTimer Is Nothing Then
            ' The period is cut to whole milliseconds as an Integer, so a period beyond
            ' Int32.MaxValue milliseconds overflows here.
            mTimer = New System.Threading.Timer(mCallback, Nothing, CInt(mPeriod.TotalMilliseconds), Threading.Timeout.Infinite)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mTimer IsNot Nothing Then
            mTimer.Dispose()
        End If
    End Sub
End Class
End Namespace
