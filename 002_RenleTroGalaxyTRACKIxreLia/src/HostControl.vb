' Runs a worker thread that keeps a link to the host open and forwards tag observations to it.
' Callers hand observations to LogTagObservation, which clones them into a bounded in-memory
' queue. While connected, ThreadMain sends them to the host; while disconnected, it moves them one
' per pass into a staged store built over the cache folder. Staged observations are sent before
' queued ones, and at shutdown the queue is drained into the staged store. SetStationStatus and
' the worker share the station flags and a manual-reset event. Both are guarded by locking that
' event, so a status change leads to a health report once the host is connected.
Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Threading

<CLSCompliant(False)> Public Class HostControl
    Inherits ThreadManager
    ''' <summary>
    ''' Milliseconds; also the default reconnect interval and how long each connected pass waits for
    ''' a status change before moving on to observations.
    ''' </summary>
    Private Const mcnConnectionChangedThreadTimeout As Integer = 1000

#Region "Events"
    ''' <summary>
    ''' The events below are raised from the worker thread in ThreadMain, so handlers run there, not
    ''' on the caller's thread.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)
    Public Delegate Sub TagObservationSentDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)
    Public Delegate Sub TagObservationStoredDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event TagObservationSent As TagObservationSentDelegate
    Public Event TagObservationStored As TagObservationStoredDelegate
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Minimum gap in milliseconds between failed connect attempts; ThreadMain compares it with
    ''' ConnectionTimer and also derives its sleep from it.
    ''' </summary>
    Private mnReconnectInterval As Integer = mcnConnectionChangedThreadTimeout
    Private mstrCacheFolder As String
    ''' <summary>
    ''' Hand-off between LogTagObservation callers and the worker thread; items leave it only
    ''' through ThreadMain.
    ''' </summary>
    Private mTagObsQueue As BlockingQueue(Of TagObservation)
    Private mProviderLink As CoreProviderLink
    Private mStartTime As Date
    Private mUpTimeBase As Date
    ''' <summary>
    ''' Set by SetStationStatus or when the host connects, and cleared after a health report is
    ''' sent; the same object is the lock that guards the three station flags below.
    ''' </summary>
    Private mevtConnectionChanged As ManualResetEvent
    Private mbStationIsEnabled As Boolean
    Private mbStationIsRunning As Boolean
    Private mbReaderIsOnline As Boolean
    ''' <summary>
    ''' Holds observations taken out of the in-memory queue while disconnected; ThreadMain
    ''' initializes it on start and restarts it on exit.
    ''' </summary>
    Private mStagedTagObservations As HostControlTagObservationMgr
#End Region

#Region "Public Methods"
    Public Sub New(ByVal HostUri As Uri)
        Me.New(HostUri, Nothing)
    End Sub

    Public Sub New(ByVal HostUri As Uri, ByVal HostDbConnectionString As String)
        mevtConnectionChanged = New ManualResetEvent(False)
        mbStationIsEnabled = False
        mbStationIsRunning = False
        mbReaderIsOnline = False
        mTagObsQueue = New BlockingQueue(Of TagObservation)(1000)

        mProviderLink = New CoreProviderLink(HostUri)

        ' The cache folder sits under the shared application data path and is created if missing,
        ' before the staged store is built on it.
        mstrCacheFolder = IO.Path.GetFullPath(IO.Path.Combine(GetCommonAppDataPath(), "Cache"))
        If Not IO.Directory.Exists(mstrCacheFolder) Then
            Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(mstrCacheFolder)
        End If
        mStagedTagObservations = New HostControlTagObservationMgr(mstrCacheFolder)

        If Not String.IsNullOrEmpty(HostDbConnectionString) Then
        End If
    End Sub

    ''' <summary>
    ''' The Static local keeps the first non-Nothing result, so later calls return that same path
    ''' without reading PersistentAppDataDirectory again.
    ''' </summary>
    Public Shared Function GetCommonAppDataPath() As String
        Static strCommonAppDataPath As String = Nothing
        If strCommonAppDataPath Is Nothing Then
            strCommonAppDataPath = PersistentAppDataDirectory
        End If
        Return strCommonAppDataPath
    End Function

    ''' <summary>
    ''' ThreadMain reads mProviderLink on every pass, so after the swap its next connect attempt
    ''' goes through the new link.
    ''' </summary>
    Public Sub Restart(ByVal HostUri As Uri, ByVal HostDBConnectionString As String)
        ' The old link ends its host session before it is replaced.
        If mProviderLink.IsRunning Then
            Dim station As StationReply = mProviderLink.Disconnect
        End If
        mProviderLink = Nothing
        mProviderLink = New CoreProviderLink(HostUri)
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return ((Not mProviderLink Is Nothing) AndAlso mProviderLink.IsRunning)
        End Get
    End Property

    Public ReadOnly Property TagObservationCount() As Integer
        Get
            Return mStagedTagObservations.Count
        End Get
    End Property

    Public ReadOnly Property UpTime() As TimeSpan
        Get
            ' This is the system tick count, not the time since ThreadMain started. It is read as
            ' unsigned, so it keeps counting past Int32.MaxValue (about 24.8 days).
            Return TimeSpan.FromMilliseconds(OpenNETCF.Environment2.TickCount And &HFFFFFFFFL)
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Galaxy TRACK Mobile Host"
        End Get
    End Property

    ''' <summary>
    ''' Holding the event's lock keeps the worker from reading a half-updated set of flags during a
    ''' health report, and a Set made here cannot be lost to the worker's Reset, which runs inside
    ''' the same lock.
    ''' </summary>
    Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        SyncLock mevtConnectionChanged
            mbStationIsEnabled = IsEnabled
            mbStationIsRunning = IsRunning
            mbReaderIsOnline = ReaderOnLine
            Dim fSignal As Boolean = mevtConnectionChanged.Set()
        End SyncLock
    End Sub

    ' Returns True if the observation was enqueued
    ' Will return False in the event that the buffer is full
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
        ' The observation is cloned so the caller can reuse or change its object after this
        ' returns; a full queue drops it with an error log instead of enqueuing.
        If Not mTagObsQueue.IsFull Then
            mTagObsQueue.Enqueue(TagObs.Clone())
            Return True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "Tag observation drop due to queue full condition! queue count: " & mTagObsQueue.Count.ToString)
            Return False
        End If
    End Function

    Protected Overrides Sub ThreadMain()
        mStartTime = Date.Now

        mUpTimeBase = Date.Now.Subtract(New TimeSpan(0, 0, 0))

        mStagedTagObservations.Initialize()

        ' Holds three handles, the status event, the queue's WaitDequeue handle and the shutdown
        ' event; the wait loop below polls all of them.
        Dim WaitArray(2) As WaitHandle

        WaitArray(0) = mevtConnectionChanged
        WaitArray(1) = mTagObsQueue.WaitDequeue
        WaitArray(2) = ShutdownEvent

        Dim nWaitTime As Integer
        Dim fShutdown As Boolean = False
        Dim fPriorHostConnected As Boolean = False

        Dim ConnectionTimer As New Stopwatch

        ' True lets the next disconnected pass try to connect at once; it is cleared after each
        ' attempt and set again only once ConnectionTimer passes mnReconnectInterval.
        Dim fReconnectTimerAvailable As Boolean = True

        Dim CommandResult As StationReply = Nothing

        Dim tdWakeupTime As Date = DateAndTime.Now
        Dim fThreadNotified As Boolean = False
        Dim fHostConnected As Boolean
        Do
            Try
                fHostConnected = mProviderLink.IsRunning
                If Not fHostConnected Then  ' Reconnect to the host
                    ' Example: a connect fails and the timer restarts; passes before 1000 ms skip
                    ' connecting, and the first pass after 1000 ms resets the timer and tries
                    ' again.
                    If ConnectionTimer.ElapsedMilliseconds > mnReconnectInterval Then
                        ConnectionTimer.Reset()
                        fReconnectTimerAvailable = True
                    End If

                    If fReconnectTimerAvailable Then
                        CommandResult = mProviderLink.Connect()
                        fHostConnected = mProviderLink.IsRunning
                        If Not fHostConnected Then
                            ConnectionTimer.Reset()
                            ConnectionTimer.Start()
                        End If
                        fReconnectTimerAvailable = False
                    End If
                End If

                ' On a change to connected the event is set, so a health report goes out on this
                ' same pass; on a change to disconnected the timer restarts, so the next attempt
                ' waits a full interval.
                If fHostConnected <> fPriorHostConnected Then
                    If fHostConnected Then
                        Dim change As Boolean = mevtConnectionChanged.Set
                    Else
                        ConnectionTimer.Reset()
                        ConnectionTimer.Start()
                    End If
                    RaiseEvent ConnectionStatusChanged(Me, fHostConnected)
                    fPriorHostConnected = fHostConnected
                End If

                If fHostConnected Then
                    ' Blocks up to 1000 ms; only when the event is set does it send a health
                    ' report, under the lock so the flags are consistent, then clear the event.
                    If mevtConnectionChanged.WaitOne(mcnConnectionChangedThreadTimeout, False) Then
                        SyncLock mevtConnectionChanged
                            mProviderLink.SendStationHealthReport(UpTime, mbStationIsEnabled, mbStationIsRunning, mbReaderIsOnline)
                            Dim fOk As Boolean = mevtConnectionChanged.Reset()
                        End SyncLock
                    End If

                    ' Staged observations go first, one per pass, and the in-memory queue is
                    ' touched only once the staged store is empty, so older reads reach the host
                    ' before newer ones.
                    If Not mStagedTagObservations.IsEmpty Then ' send any cached observations
                        Dim nStagedTagObservationIdentKey As Integer = TagObservation.InvalidId
                        Dim observation As TagObservation = Nothing
                        If mStagedTagObservations.TryPeek(nStagedTagObservationIdentKey, observation) Then
                            If mProviderLink.TagObservationReport(observation) Then
                                mStagedTagObservations.RemoveAt(nStagedTagObservationIdentKey)
                                RaiseEvent TagObservationSent(Me, mStagedTagObservations.Count)
                            Else
                                'do not remove the cache, the next time around we'll
                                'try again, this avoids a tight loop
                            End If
                        End If
                    End If

                    If mStagedTagObservations.IsEmpty Then
                        If Not mTagObsQueue.IsEmpty Then  'send any in-memory observations
                            ' Peek then Dequeue keeps the observation in the queue until the host
                            ' has accepted it.
                            If mProviderLink.TagObservationReport(mTagObsQueue.Peek()) Then
                                Dim obs As TagObservation = mTagObsQueue.Dequeue()
                                RaiseEvent TagObservationSent(Me, mStagedTagObservations.Count)
                            Else
                                'do not remove the cache, the next time around we'll
                                'try again, this avoids a tight loop
                            End If
                        End If
                    End If
                Else
                    ' While disconnected, one queued observation per pass moves to the staged
                    ' store, which frees room in the bounded queue for new reads.
                    If Not mTagObsQueue.IsEmpty Then  'empty out the in-memory
                        mStagedTagObservations.Enqueue(mTagObsQueue.Dequeue())
                        RaiseEvent TagObservationStored(Me, mStagedTagObservations.Count)
                    End If
                End If

                ' Determine wait time in milliseconds for next execution
                If ShutdownEvent.WaitOne(0, False) Then
                    fShutdown = True
                Else
                    ' If connected with staged work, there is no wait; if connected and idle, it
                    ' waits 1000 ms; if disconnected, it waits for the rest of the reconnect
                    ' interval, never less than 100 ms.
                    If mProviderLink.IsRunning() Then
                        If mStagedTagObservations.IsEmpty Then
                            nWaitTime = 1000
                        Else
                            nWaitTime = 0
                        End If
                    Else
                        ' Example: 300 ms since the last failed attempt gives 1000 - 300 = 700 ms;
                        ' 950 ms gives 50, raised to 100; a timer past 1000 ms gives a negative
                        ' value, also raised to 100.
                        nWaitTime = CInt(mnReconnectInterval - ConnectionTimer.ElapsedMilliseconds)
                        If nWaitTime <= 100 Then
                            nWaitTime = 100  'tight loop protection
                        End If
                    End If

                    fThreadNotified = False
                    tdWakeupTime = DateAndTime.Now.AddMilliseconds(nWaitTime)
                    ' Polls each handle with a zero timeout instead of blocking, and leaves as
                    ' soon as any handle is signaled or the wake time has passed; once
                    ' fThreadNotified is True the For loop keeps it True.
                    Do
                        For nIndex As Integer = 0 To WaitArray.Count - 1
                            If fThreadNotified = False AndAlso WaitArray(nIndex).WaitOne(0, False) = False Then
                                fThreadNotified = False
                            Else
                                fThreadNotified = True
                            End If
                        Next

                        ' Reaching the wake time with no signal sends a periodic health report if
                        ' the link is up; a failed report clears the local fHostConnected flag.
                        If DateAndTime.Now.CompareTo(tdWakeupTime) > 0 Then
                            fThreadNotified = True
                            If mProviderLink.IsRunning Then
                                SyncLock mevtConnectionChanged
                                    If Not mProviderLink.SendStationHealthReport(UpTime, mbStationIsEnabled, mbStationIsRunning, mbReaderIsOnline) Then
                                        fHostConnected = False
                                    End If
                                End SyncLock
                            End If
                        End If
                    Loop While fThreadNotified = False
                End If
            Catch e As Exception
                ' Exceptions are logged and the loop goes on; only the shutdown event ends it.
                AppLogger.LogMsg(LogLevel.Error, "RenleTro.GalaxyTRACK.CoreLib.HostControl.ThreadMain: Unhandled exception, details: {0}", e)
            End Try
        Loop While fShutdown = False

        ' The host session is ended before the queue is drained into the staged store.
        If mProviderLink.IsRunning Then  'If the provider link is active then request shutdown
            Dim station As StationReply = mProviderLink.Disconnect
        End If

        ' Reads still in memory are staged, to be sent after the next start.
        While Not mTagObsQueue.IsEmpty
            mStagedTagObservations.Enqueue(mTagObsQueue.Dequeue())
        End While
        mStagedTagObservations.Restart()
    End Sub
#End Region
End Class
