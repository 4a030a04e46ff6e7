Imports System.Threading

Namespace RenleTro.Threading
''' <summary>
''' A thread-safe queue of at most Capacity items. ReadSignal is set while items are queued.
''' Enqueue waits while the queue is full and Dequeue waits while it is empty.
''' </summary>
Public Class BlockingQueue(Of T)

    Protected mQueue As New Queue(Of T)
    Protected mCapacity As Integer
    Protected ReadOnly mReadSignal As New ManualResetEvent(False)

    Public Sub New(Capacity As Integer)
        mCapacity = Capacity
    End Sub

    Public ReadOnly Property ReadSignal As WaitHandle
        Get
            Return mReadSignal
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            SyncLock mQueue
                Return (mQueue.Count = 0)
            End SyncLock
        End Get
    End Property

    Public Sub Enqueue(Item As T)
        SyncLock mQueue
            Do While (mQueue.Count >= mCapacity)
                Monitor.Wait(mQueue)
            Loop
            mQueue.Enqueue(Item)
            mReadSignal.Set()
            Monitor.PulseAll(mQueue)
        End SyncLock
    End Sub

    Public Function Dequeue() As T
        SyncLock mQueue
            Do While (mQueue.Count = 0)
                Monitor.Wait(mQueue)
            Loop
            Dim Item As T = mQueue.Dequeue()
            If (mQueue.Count = 0) Then
                mReadSignal.Reset()
            End If
            Monitor.PulseAll(mQueue)
            Return Item
        End SyncLock
    End Function

End Class
End Namespace
