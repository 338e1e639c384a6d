' Stand-in for the maker's RenleTro.Utility library: BlockingQueue, the bounded thread-safe queue that
' the parts' workers use, written from its callers. Enqueue waits while the queue is full, Dequeue
' while it is empty; WaitDequeue is set exactly while items are queued.
Imports System.Threading

Namespace RenleTro.Utility

    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mNotEmpty As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property WaitDequeue As WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property

        ''' <summary>The name 002 uses for WaitDequeue.</summary>
        Public ReadOnly Property DataAvailWaitObject As WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock mItems
                    Return mItems.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public ReadOnly Property IsFull As Boolean
            Get
                Return Count >= mCapacity
            End Get
        End Property

        Public Sub Enqueue(Item As T)
            SyncLock mItems
                Do While mItems.Count >= mCapacity
                    Monitor.Wait(mItems)
                Loop
                Add(Item)
            End SyncLock
        End Sub

        ''' <summary>False, and nothing queued, when the queue is full.</summary>
        Public Function TryEnqueue(Item As T) As Boolean
            SyncLock mItems
                If mItems.Count >= mCapacity Then Return False
                Add(Item)
                Return True
            End SyncLock
        End Function

        Private Sub Add(Item As T)
            mItems.Enqueue(Item)
            mNotEmpty.Set()
            Monitor.PulseAll(mItems)
        End Sub

        Public Function Dequeue() As T
            SyncLock mItems
                Do While mItems.Count = 0
                    Monitor.Wait(mItems)
                Loop
                Dequeue = mItems.Dequeue()
                If mItems.Count = 0 Then mNotEmpty.Reset()
                Monitor.PulseAll(mItems)
            End SyncLock
        End Function

        ''' <summary>The head item, left in the queue; throws when the queue is empty.</summary>
        Public Function Peek() As T
            SyncLock mItems
                Return mItems.Peek()
            End SyncLock
        End Function
    End Class

End Namespace
