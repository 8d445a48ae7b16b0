Namespace Threading

    ''' <summary>A thread-safe queue; WaitDequeue is set while items wait.</summary>
    Public Class BlockingQueue(Of T)
        ''' <summary>
        ''' Every read and write of the queue happens under SyncLock on this object.
        ''' </summary>
        Private ReadOnly mQueue As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        ''' <summary>
        ''' Set on each enqueue and reset when a dequeue empties the queue. Being a manual-reset
        ''' event, it stays signalled while any item remains, so waiters on WaitDequeue wake for
        ''' every item.
        ''' </summary>
        Private ReadOnly mWaitDequeue As New System.Threading.ManualResetEvent(False)

        ''' <summary>
        ''' A capacity of zero or less refuses every item, since Count &gt;= capacity is always
        ''' true.
        ''' </summary>
        Public Sub New(ByVal capacity As Integer)
            mCapacity = capacity
        End Sub

        ''' <summary>Without a capacity the queue never refuses an item.</summary>
        Public Sub New(ByVal bounded As Boolean)
            Me.New(Integer.MaxValue)
        End Sub

        Public ReadOnly Property WaitDequeue() As System.Threading.WaitHandle
            Get
                Return mWaitDequeue
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock mQueue
                    Return mQueue.Count
                End SyncLock
            End Get
        End Property

        Public Function IsEmpty() As Boolean
            ' Takes the lock separately, so the answer can be stale by the time the caller acts on
            ' it.
            Return Count = 0
        End Function

        Public Function TryEnqueue(ByVal item As T) As Boolean
            SyncLock mQueue
                ' The full check and the enqueue share one lock, so two producers cannot both pass
                ' at capacity - 1.
                If mQueue.Count >= mCapacity Then Return False
                mQueue.Enqueue(item)
                mWaitDequeue.Set()
            End SyncLock
            Return True
        End Function

        ''' <summary>Throws InvalidOperationException when the queue is full.</summary>
        Public Sub Enqueue(ByVal item As T)
            If Not TryEnqueue(item) Then Throw New InvalidOperationException("Queue is full")
        End Sub

        Public Sub Enqueue(ByVal item As T, ByVal wait As Boolean)
            Enqueue(item)
        End Sub

        Public Function Peek() As T
            SyncLock mQueue
                ' Peek on an empty queue throws InvalidOperationException from Queue(Of T).
                Return mQueue.Peek()
            End SyncLock
        End Function

        Public Function Dequeue() As T
            SyncLock mQueue
                Dequeue = mQueue.Dequeue()
                ' The reset happens inside the same lock as the dequeue, so an enqueue can never
                ' slip in between the count check and the reset and leave the event cleared while
                ' an item waits. Dequeue on an empty queue throws InvalidOperationException.
                If mQueue.Count = 0 Then mWaitDequeue.Reset()
            End SyncLock
        End Function
    End Class

End Namespace
