' Runs a background worker that links a station to a remote data service: callers queue tag
' observations and report station status, and the worker thread forwards both to the server.
' Observations are cloned into a bounded in-memory queue; while the connection is down the worker
' moves them one at a time into a disk-backed persister, and once connected it sends persisted
' rows, archiving each only after a successful send, or sends straight from the queue. Status
' flags are written under a lock on a reset event that wakes the worker to send a control message.
' Connection attempts are throttled by a stopwatch, and on shutdown queued observations are saved
' to the persister before its database is closed.
Imports System.IO
Imports System.Data.SqlServerCe

Imports System.Threading

Imports RenleTro.RFID.EPCglobal
Imports RenleTro.GalaxyTrack.IxreLia
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility

Imports OpenNETCF


Namespace RenleTro.GalaxyTrack.IxreLia.Core
<CLSCompliant(False)> _
Public Class HostControl
    Inherits ThreadManager

    ''' <summary>
    ''' Wait used between passes while connected and no persister load is in progress; when it runs
    ''' out, the inner loop also sends a control message.
    ''' </summary>
    Private Const DEFAULT_WAIT_BATCH_MSEC As Integer = 1000

    Private _hostUri As Uri
    Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, IsConnected As Boolean)
    Public Delegate Sub TagObservationSentDelegate(sender As Object, TagObsCount As Integer)
    Public Delegate Sub TagObservationStoredDelegate(sender As Object, TagObsCount As Integer)
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event TagObservationSent As TagObservationSentDelegate
    Public Event TagObservationStored As TagObservationStoredDelegate

    ''' <summary>
    ''' Minimum interval in milliseconds between CreateStation attempts while disconnected; it also
    ''' caps how long the worker waits before the next attempt.
    ''' </summary>
    Private _waitmsec As Integer = 1000
    Private _dataBasePath As String
    ''' <summary>
    ''' Holds at most 10000 observations (see the constructor); filled by LogTagObservation and
    ''' emptied by the worker thread and by the drain at shutdown.
    ''' </summary>
    Private _tagObsBuffer As BlockingQueue(Of TagObservation)
    'Handles communication with the server
    Private _GalaxyTrackClient As GalaxyTrackDataClientWrapper
    Private _lastMessageSentTime As DateTime
    Private _nextObsWatchDog As DateTime
    ''' <summary>
    ''' Signalled whenever the status flags change or a connection comes up, telling the worker to
    ''' send a control message; it is also the lock guarding the three status flags and each
    ''' control-message send.
    ''' </summary>
    Private _wakeupMonitorHandle As ManualResetEvent = New ManualResetEvent(False)
    Private _stationIsEnabled As Boolean = False
    Private _readerIsRunning As Boolean = False
    Private _readerIsOnline As Boolean = False

    'Buffer and save Tag Observations
    Private _tagObsPersister As TagObservationPersister

    Public Sub New(HostUri As Uri)
        Me.New(HostUri, Nothing)
    End Sub
    Public Sub New(HostUri As Uri, HostDbConnectionString As String)
        _hostUri = HostUri

        ' Assigned through the type name rather than the wrapper, so the address is not held by
        ' _GalaxyTrackClient; Restart assigns it again alongside a new wrapper.
        GalaxyTrackDataClient.EndpointAddress = New System.ServiceModel.EndpointAddress(_hostUri)

        _tagObsBuffer = New BlockingQueue(Of TagObservation)(10000)

        _GalaxyTrackClient = New GalaxyTrackDataClientWrapper(HostUri)

        ' The persister's files live in a fixed subdirectory of the persistent application data
        ' directory, created if it does not yet exist.
        _dataBasePath = Path.GetFullPath( _
                                Path.Combine(GetCommonAppDataPath(), My.Resources.TAG_OBSERVATION_BUF_DIRECTORY))
        If Not Directory.Exists(_dataBasePath) Then
            Dim newDirectoryInfo As DirectoryInfo = Directory.CreateDirectory(_dataBasePath)
        End If

        _tagObsPersister = New TagObservationPersister(_dataBasePath)

        If Not String.IsNullOrEmpty(HostDbConnectionString) Then

        End If

    End Sub

    ''' <summary>
    ''' Caches the directory in a Static local after the first non-Nothing lookup, so later calls
    ''' reuse that value.
    ''' </summary>
    Public Shared Function GetCommonAppDataPath() As String
        Static tmpPath As String = Nothing
        If tmpPath Is Nothing Then
            tmpPath = ApplicationData.Instance.PersistentAppDataDirectory
        End If
        Return tmpPath
    End Function

    ''' <summary>
    ''' Any open client is closed first, then a fresh, unopened wrapper replaces it; the worker sees
    ''' it is not open and reconnects through CreateStation on a later pass.
    ''' </summary>
    Public Sub Restart(HostUri As Uri, HostDBConnectionString As String)
        If _GalaxyTrackClient IsNot Nothing AndAlso _GalaxyTrackClient.IsOpen Then _GalaxyTrackClient.Close()
        _GalaxyTrackClient = Nothing
        _GalaxyTrackClient = New GalaxyTrackDataClientWrapper(HostUri)
        _hostUri = HostUri
        GalaxyTrackDataClient.EndpointAddress = New System.ServiceModel.EndpointAddress(_hostUri)
    End Sub
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return (Not _GalaxyTrackClient Is Nothing) AndAlso _GalaxyTrackClient.IsOpen
        End Get
    End Property

    Public ReadOnly Property TagObservationCount As Integer
        Get
            Return _tagObsPersister.Count
        End Get
    End Property

    Public ReadOnly Property UpTime As TimeSpan
        Get
            ' TickCount is a signed 32-bit count that goes negative after about 24.8 days; masking
            ' with &HFFFFFFFFL reads it as unsigned, so -1 becomes 4294967295 ms, about 49.7 days,
            ' before it wraps to zero.
            Return TimeSpan.FromMilliseconds(OpenNETCF.Environment2.TickCount And &HFFFFFFFFL)
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return RENLETRO_INVENTORY_AGENT
        End Get
    End Property

    ''' <summary>
    ''' Looks up the EPC data for a particular tag by serial number and returns
    ''' it via the provided parameter.  Returns True if successful.
    ''' </summary>
    ''' <param name="SerialNumber">The tag serial number to be looked up.</param>
    ''' <param name="Reply">A TagLookupReply object containing the EPC data (if 
    ''' found) or an Error Code and Description.</param>
    ''' <returns>Returns True if successful.</returns>
    Public Function LookupEPCDataBySerialNumber(SerialNumber As String, ByRef Reply As TagLookupReply) As Boolean
        Reply = Nothing
        Dim Success As Boolean = _GalaxyTrackClient.LookupEPCDataBySerialNumber(SerialNumber, Reply)

        ' The result comes from Reply.IsError; if the client leaves Reply as Nothing, a
        ' SoftwareError reply is put in its place so callers always receive an object.
        If Reply Is Nothing Then
            Reply = New TagLookupReply(GalaxyTrackData.ErrorCode.SoftwareError, NOT_INITIALIZED)
        End If
        Return Reply.IsError = False
    End Function

    Public Sub SetStationStatus(IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean)
        ' Holding the lock the worker uses while it sends and resets means a status change cannot
        ' land between a send and its Reset and be lost; the next send carries all three flags
        ' together.
        SyncLock _wakeupMonitorHandle
            _stationIsEnabled = IsEnabled
            _readerIsRunning = IsRunning
            _readerIsOnline = ReaderOnLine
            _wakeupMonitorHandle.Set()
        End SyncLock
    End Sub

    Public Function LogTagObservation(TagObs As TagObservation) As Boolean
        If Not _tagObsBuffer.IsFull Then
            ' A clone is queued so the caller may reuse or change its object afterwards. When
            ' 10000 entries are waiting, the observation is dropped, logged with the current
            ' count, and False is returned.
            _tagObsBuffer.Enqueue(TagObs.Clone())
            Return True
        Else
            AppLogger.LogMsgUncond(LogLevel.Debug, My.Resources.TAG_OBSERVATION_BUF_OVERFLOW & _tagObsBuffer.Count.ToString)
            Return False
        End If
    End Function

    Protected Overrides Sub ThreadMain()
        _lastMessageSentTime = DateTime.Now
        _nextObsWatchDog = DateTime.Now.Subtract(New TimeSpan(0, 1, 30))
        ' Observations persisted by an earlier run are reloaded before the loop starts sending.
        _tagObsPersister.ReloadFromPersistedState()
        ' The inner wait loop polls these three handles: a status change, the queue having items,
        ' and shutdown.
        Dim waitHandles() As System.Threading.WaitHandle = {_wakeupMonitorHandle, _tagObsBuffer.WaitDequeue, ThreadManager.ShutdownEvent}
        Dim shutdownWaitHandleIndex As Integer = 2
        Dim Shutdown As Boolean = False

        Dim WasConnected As Boolean = False
        Dim StayConnected As Boolean
        Dim waitIsConnectedSw As New Stopwatch()

        Dim CheckConnectionStatus As Boolean = True

        Dim NextMessage As DateTime = DateTime.Now
        Dim InitReply As StationReply = Nothing
        Dim NextWatchDog As DateTime = Now
        Dim ForceWatchDog As Boolean = True

        Do
            Try
                StayConnected = _GalaxyTrackClient.IsOpen
                If Not StayConnected Then
                    ' While disconnected, CreateStation is retried only once the stopwatch passes
                    ' _waitmsec; with 1000 ms, a failed attempt at t=0 blocks retries until more
                    ' than 1000 ms have elapsed.
                    If waitIsConnectedSw.ElapsedMilliseconds > Me._waitmsec Then
                        'reset the stopwatch to avoid overflow
                        waitIsConnectedSw.Reset()
                        CheckConnectionStatus = True
                    End If
                    If CheckConnectionStatus Then
                        InitReply = _GalaxyTrackClient.CreateStation()

                        StayConnected = _GalaxyTrackClient.IsOpen

                        'start the stopwatch
                        If Not StayConnected Then
                            waitIsConnectedSw.Reset()
                            waitIsConnectedSw.Start()
                        End If
                        CheckConnectionStatus = False
                    End If
                End If

                ' On a change to connected, the wakeup event is set so this pass sends a control
                ' message; on a change to disconnected, the stopwatch restarts so the next attempt
                ' waits a full interval.
                If StayConnected <> WasConnected Then
                    If StayConnected Then
                        _wakeupMonitorHandle.Set()
                    Else
                        waitIsConnectedSw.Reset()
                        waitIsConnectedSw.Start()
                    End If
                    RaiseEvent ConnectionStatusChanged(Me, StayConnected)
                    WasConnected = StayConnected
                End If
                If StayConnected Then
                    If _wakeupMonitorHandle.WaitOne(0, False) Then
                        SyncLock _wakeupMonitorHandle
                            _GalaxyTrackClient.SendStationControlMessage(Me.UpTime, _stationIsEnabled, _readerIsRunning, _readerIsOnline)
                            _wakeupMonitorHandle.Reset()
                        End SyncLock
                    End If

                    ' A persisted row is archived only after the server accepts it, so a failed
                    ' send leaves the row to be retried on a later pass.
                    If Not _tagObsPersister.LoadInProgress Then
                        Dim RowId As Integer = 0
                        Dim TagObs As TagObservation = Nothing
                        If _tagObsPersister.LoadNext(RowId, TagObs) Then
                            'TagObs has been set to a value.
                            If _GalaxyTrackClient.LogTagObservation(TagObs) Then

                                _tagObsPersister.ArchiveObservationReadFromDB(RowId)
                                RaiseEvent TagObservationSent(Me, _tagObsPersister.Count)


                            End If
                        End If
                    End If
                    If _tagObsPersister.LoadInProgress Then
                        If Not _tagObsBuffer.IsEmpty Then
                            ' Peek before Dequeue keeps the observation in the queue if the send
                            ' fails, so it is retried rather than lost.
                            If _GalaxyTrackClient.LogTagObservation(_tagObsBuffer.Peek()) Then
                                Dim TagObs As TagObservation = _tagObsBuffer.Dequeue()
                                RaiseEvent TagObservationSent(Me, _tagObsPersister.Count)
                            End If
                        End If
                    End If
                Else
                    'The connection must be (re)established before we can send Netcast data.
                    If Not _tagObsBuffer.IsEmpty Then
                        ' Only one observation is moved to disk per pass of the outer loop.
                        _tagObsPersister.StoreTagObservation(_tagObsBuffer.Dequeue())
                        RaiseEvent TagObservationStored(Me, _tagObsPersister.Count)
                    End If
                End If

                'If we've been requested to shutdown then exit the thread loop
                If ThreadManager.ShutdownEvent.WaitOne(0, False) Then
                    Shutdown = True
                    ' Continue Do jumps to the Loop Until test, which now ends the loop.
                    Continue Do
                End If

                ' Determine how long to wait for the next tag observation in the 
                ' buffer.
                Dim WaitBatchMsec As Integer

                If _GalaxyTrackClient.IsOpen Then
                    ' A zero wait puts the deadline at the current moment, so the inner loop ends
                    ' as soon as the clock passes it and sending goes on at full pace.
                    If _tagObsPersister.LoadInProgress Then
                        WaitBatchMsec = 0
                    Else
                        WaitBatchMsec = DEFAULT_WAIT_BATCH_MSEC
                    End If
                Else
                    'we're not connected so we probably had to wait the maximum amount of time.
                    WaitBatchMsec = CInt(Me._waitmsec - waitIsConnectedSw.ElapsedMilliseconds)
                    ' The wait is what is left of the retry interval: with _waitmsec 1000 and 300
                    ' ms elapsed it is 700; at 1200 ms elapsed it would be -200, so 100 ms is used
                    ' instead.
                    If WaitBatchMsec <= 0 Then
                        WaitBatchMsec = 100
                    End If
                End If

                Dim LoopExit As Boolean = False

                Dim LookNextDateTime As DateTime = DateAndTime.Now.AddMilliseconds(WaitBatchMsec)

                Do
                    ' Once any handle is found signalled, LoopExit stays True for the rest of the
                    ' pass; because WaitOne(0) never blocks, the thread keeps polling until a
                    ' handle fires or the deadline passes.
                    For idx As Integer = 0 To waitHandles.Count - 1
                        If Not LoopExit AndAlso Not waitHandles(idx).WaitOne(0, False) Then
                            LoopExit = False
                        Else
                            LoopExit = True
                        End If
                    Next
                    Dim lookDateTime As DateTime = DateAndTime.Now

                    ' When the deadline passes, a control message is sent as a periodic status
                    ' report if the connection is open.
                    If lookDateTime.CompareTo(LookNextDateTime) > 0 Then
                        LoopExit = True
                        If _GalaxyTrackClient.IsOpen Then
                            SyncLock _wakeupMonitorHandle
                                If Not _GalaxyTrackClient.SendStationControlMessage(Me.UpTime, _stationIsEnabled, _readerIsRunning, _readerIsOnline) Then
                                    StayConnected = False
                                End If
                            End SyncLock
                        End If
                    End If
                Loop Until LoopExit

            Catch ex As Exception
                ' Any exception is logged and the outer loop carries on, so one failed pass does
                ' not stop the worker.
                AppLogger.LogMsg(LogLevel.Debug, ex.ToString, ex)
            End Try
        Loop Until Shutdown

        ' The connection is closed before the persister's database. Observations still buffered
        ' are stored in it before it closes, to be sent after the next start.
        If _GalaxyTrackClient.IsOpen Then _GalaxyTrackClient.Close()
        While Not _tagObsBuffer.IsEmpty
            _tagObsPersister.StoreTagObservation(_tagObsBuffer.Dequeue())
        End While
        _tagObsPersister.CloseDB()

    End Sub

End Class
End Namespace
