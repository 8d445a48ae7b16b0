Namespace Threading

    ''' <summary>Runs ThreadMain on a background thread until ShutdownEvent is set.</summary>
    Public MustInherit Class ThreadManager
        ''' <summary>
        ''' Stays Nothing until Start runs.
        ''' </summary>
        Private mThread As System.Threading.Thread
        Private ReadOnly mShutdownEvent As New System.Threading.ManualResetEvent(False)

        Public Overridable ReadOnly Property Name() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Public ReadOnly Property ShutdownEvent() As System.Threading.WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            ' The reset lets a manager start again after Shutdown. ThreadMain is expected to watch
            ' ShutdownEvent to know when to stop.
            mShutdownEvent.Reset()
            mThread = New System.Threading.Thread(AddressOf ThreadMain)
            ' A background thread does not keep the process alive after the foreground threads
            ' end.
            mThread.IsBackground = True
            mThread.Name = Name
            mThread.Start()
        End Sub

        Public Sub Shutdown()
            ' Only signals the event and does not wait for or stop the thread itself.
            mShutdownEvent.Set()
        End Sub

        ''' <summary>Signals shutdown; True when the thread has ended within the timeout.</summary>
        Public Function ShutdownWithWait(Optional ByVal timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
            Shutdown()
            ' A manager that was never started returns True at once. With the default Infinite
            ' timeout, Join waits until ThreadMain returns.
            Return mThread Is Nothing OrElse mThread.Join(timeout)
        End Function
    End Class

End Namespace
