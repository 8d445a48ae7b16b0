' Runs a worker thread that keeps a station signed in to a remote service, forwards tag
' observations to it and reports station status. Callers hand observations to an in-memory queue.
' While the service is unreachable the thread moves them to a disk spool, and once signed in it
' sends from the spool before sending from the queue. Sign-in state is one shared reply guarded by
' a lock, and each service call retries once after a fresh sign-in when the token is refused.
' SetStationStatus signals the thread to send the status, and the thread runs until the shutdown
' event, then logs off and spools what is left.
Imports System.ServiceModel
Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports OpenNETCF

Namespace RenleTro.GalaxyTrack.IxreLia.Core

    ''' <summary>
    ''' Events raised from ThreadMain run on the thread that runs ThreadMain, so slow handlers delay
    ''' sending. TagObservationSent and TagObservationStored carry the spool size after the change,
    ''' not a count of items moved.
    ''' </summary>
    <System.CLSCompliant(False)> _
    Public Class CoreControl
        Inherits ThreadManager

        ''' <summary>
        ''' Milliseconds: the timeout of each wait in ThreadMain and the length of its closing poll
        ''' window.
        ''' </summary>
        Private Const TagObservationStorePeriod As Integer = 100
        ''' <summary>
        ''' Retry delay in milliseconds after a sign-in that failed with a database or timeout
        ''' error.
        ''' </summary>
        Private Const ReconnectPeriod As Integer = 15000
        Private Const CoreTestPeriod As Integer = 10000
        Private Const UploadCheckPeriod As Integer = 60000
        Private Const DeleteCheckPeriod As Integer = 300000

        ''' <summary>
        ''' Delay in milliseconds before the next sign-in attempt. 1044 is only the first delay:
        ''' ThreadMain replaces it after some failed sign-ins and never sets it back.
        ''' </summary>
        Private m_ReconnectPeriod As Integer = 1044
        Private m_CoreUri As Uri
        Private m_SerialNumber As String
        ''' <summary>
        ''' Starts as an error reply so IsAuthorized is False until the first successful sign-in. It
        ''' is Nothing after a sign-in call that threw.
        ''' </summary>
        Private m_AuthReply As CoreAuthResponse = New CoreAuthResponse(GalaxyTrackData.ErrorCode.ObjectNotFound, "")
        ''' <summary>
        ''' Serialises sign-ins and the IsAuthorized read between the worker thread and callers of
        ''' the public send methods.
        ''' </summary>
        Private ReadOnly m_AuthLock As New Object
        ''' <summary>
        ''' Used by the public send methods, while the worker thread's calls read the token from
        ''' m_AuthReply instead.
        ''' </summary>
        Private m_AuthToken As String
        Private m_LastErrorCode As GalaxyTrackData.ErrorCode = GalaxyTrackData.ErrorCode.None
        Private m_LastErrorMessage As String = ""
        Private ReadOnly m_PathName As String
        ''' <summary>
        ''' Filled by LogTagObservation from any thread and drained only by ThreadMain, either to
        ''' the server or to the spool.
        ''' </summary>
        Private ReadOnly m_Observations As BlockingQueue(Of TagObservation)
        Private m_CoreClient As CoreClient
        Private m_LastConnectTime As DateTime
        Private m_LastDisconnectTime As DateTime
        ''' <summary>
        ''' Written by SetStationStatus under a lock on m_StationStatusChanged; UpdateStationStatus
        ''' sends it as it stands.
        ''' </summary>
        Private ReadOnly m_StationStatus As StationStatus = New StationStatus(UpTime, False, False, False)
        ''' <summary>
        ''' Set when the status needs sending; ThreadMain resets it just before sending.
        ''' </summary>
        Private ReadOnly m_StationStatusChanged As ManualResetEvent = New ManualResetEvent(False)

        ''' <summary>
        ''' Set only by Disconnect; ThreadMain resets it after handling it.
        ''' </summary>
        Private ReadOnly m_DoDisconnect As New ManualResetEvent(False)

        ''' <summary>
        ''' Disk store under the observations folder for observations that could not go straight to
        ''' the server.
        ''' </summary>
        Private m_SpoolManager As TagObservationStore

        ''' <summary>
        ''' The serial number is kept Base64 encoded, the form the sign-in call takes. The spool
        ''' folder is created if missing, but the spool itself is opened only when ThreadMain
        ''' starts.
        ''' </summary>
        Public Sub New(ByVal CoreUri As Uri, ByVal SerialNumber As String)

            m_CoreUri = CoreUri
            GalaxyTrackDataClient.EndpointAddress = New EndpointAddress(m_CoreUri)
            m_SerialNumber = Base64Encode(SerialNumber)
            m_Observations = New BlockingQueue(Of TagObservation)(1000)
            m_CoreClient = New CoreClient(CoreUri)
            m_PathName = IO.Path.GetFullPath(IO.Path.Combine(CoreControl.GetCommonAppDataPath(), "observations"))

            If Not IO.Directory.Exists(m_PathName) Then
                IO.Directory.CreateDirectory(m_PathName)
            End If

            m_SpoolManager = New TagObservationStore(m_PathName)

        End Sub

#Region "Public Events"

        Public Delegate Sub AuthenticationChangedDelegate(ByVal sender As Object, ByVal AuthReply As CoreAuthResponse)
        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)
        Public Delegate Sub TagObservationSentDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)
        Public Delegate Sub TagObservationStoredDelegate(ByVal sender As Object, ByVal TagObsCount As Integer)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event AuthenticationChanged As AuthenticationChangedDelegate
        Public Event TagObservationSent As TagObservationSentDelegate
        Public Event TagObservationStored As TagObservationStoredDelegate

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Reads the device's persistent data folder once and returns the cached path on later
        ''' calls; a Nothing result is looked up again on the next call.
        ''' </summary>
        Public Shared Function GetCommonAppDataPath() As String
            Static strPath As String = Nothing
            If strPath Is Nothing Then
                strPath = PersistentDevice.PersistentAppDataDirectory
            End If
            Return strPath
        End Function

        ''' <summary>
        ''' Swaps in a new client, address and serial number without touching the sign-in reply or
        ''' token, so IsAuthorized keeps its last answer until the next sign-in.
        ''' </summary>
        Public Sub Restart(ByVal CoreUri As Uri, ByVal SerialNumber As String)
            m_SerialNumber = Base64Encode(SerialNumber)
            m_CoreClient = Nothing
            m_CoreClient = New CoreClient(CoreUri)
            m_CoreUri = CoreUri
            GalaxyTrackDataClient.EndpointAddress = New EndpointAddress(m_CoreUri)
        End Sub

        ''' <summary>
        ''' False after Disconnect, which clears the client, until a new client is created.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return If(m_CoreClient Is Nothing, _
                          False, _
                          m_CoreClient.IsConnected)
            End Get
        End Property

        ''' <summary>
        ''' Counts only spooled observations, not those still waiting in the in-memory queue.
        ''' </summary>
        Public ReadOnly Property TagObservationCount() As Integer
            Get
                Return m_SpoolManager.Size
            End Get
        End Property

        Public ReadOnly Property UpTime() As TimeSpan
            Get
                ' The tick count is read as unsigned, so it keeps counting past Int32.MaxValue (about
                ' 24.8 days) up to its wrap at about 49.7 days.
                Return TimeSpan.FromMilliseconds(Environment2.TickCount And &HFFFFFFFFL)
            End Get
        End Property

        Public ReadOnly Property LastErrorCode() As GalaxyTrackData.ErrorCode
            Get
                Return m_LastErrorCode
            End Get
        End Property

        Public ReadOnly Property LastErrorMessage() As String
            Get
                Return m_LastErrorMessage
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Main Thread"
            End Get
        End Property

        ''' <summary>
        ''' Returns True when the lookup succeeded; on False, reply and LastErrorCode say why.
        ''' SetError rewrites the preset Timeout reply when not signed in or when a call throws, and
        ''' a refused token gets one fresh sign-in and one retry.
        ''' </summary>
        Public Function LookupEPCDataBySerialNumber(ByVal SerialNumber As String, ByRef reply As TagLookupReply) As Boolean
            reply = New TagLookupReply(GalaxyTrackData.ErrorCode.TimeoutError, "Timeout")
            Try
                If IsAuthorized() Then
                    reply = m_CoreClient.LookupEPCDataBySerialNumber(m_AuthToken, SerialNumber)
                    If reply.ErrCode = GalaxyTrackData.ErrorCode.AuthTokenInvalid Then
                        If RefreshAuthorization() Then
                            reply = m_CoreClient.LookupEPCDataBySerialNumber(m_AuthToken, SerialNumber)
                        End If
                    End If
                Else
                    reply.SetError(GalaxyTrackData.ErrorCode.ProgramRequiresAuth, "Program requires authorization")
                End If
            Catch ex As Exception
                reply.SetError(GalaxyTrackData.ErrorCode.GeneralException, ex.Message)
            End Try
            ' Every outcome, success included, overwrites the last error, so after a success
            ' LastErrorCode holds the reply's own code.
            SaveLastCoreError(reply)
            Return Not reply.IsError
        End Function

        ''' <summary>
        ''' Callable from any thread. The worker thread sends the new status only on a connected
        ''' pass, so a status set while offline goes out after the next successful sign-in, which
        ''' sets the event again.
        ''' </summary>
        Public Sub SetStationStatus( _
            ByVal IsEnabled As Boolean, _
            ByVal IsRunning As Boolean, _
            ByVal ReaderOnLine As Boolean)
            SyncLock m_StationStatusChanged
                m_StationStatus.IsEnabled = IsEnabled
                m_StationStatus.IsRunning = IsRunning
                m_StationStatus.ReaderIsOnLine = ReaderOnLine
                m_StationStatus.SetUpTime(UpTime)
                m_StationStatusChanged.Set()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The clone lets callers reuse their object after the call. When TryEnqueue refuses the
        ''' item, it is logged and not kept anywhere.
        ''' </summary>
        Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
            If Not m_Observations.TryEnqueue(TagObs.Clone) Then
                AppLogger.LogMsgUncond(LogLevel.ErrorLevel, _
                                       "CoreControl: Unable to store tag obs. Q count = " & m_Observations.Count.ToString())
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same sign-in and retry steps as LookupEPCDataBySerialNumber, except that a Nothing reply
        ''' from the client is turned into a GeneralException reply.
        ''' </summary>
        Public Function SendInventoryObservation( _
            ByVal InventoryObs As InventoryObservation, _
            ByRef reply As CoreResponse) As Boolean

            reply = New CoreResponse(GalaxyTrackData.ErrorCode.TimeoutError, "Timeout")

            Try
                If IsAuthorized() Then
                    reply = m_CoreClient.SendInventoryObservation(m_AuthToken, InventoryObs)
                    If reply IsNot Nothing AndAlso reply.ErrCode = GalaxyTrackData.ErrorCode.AuthTokenInvalid Then
                        If RefreshAuthorization() Then
                            reply = m_CoreClient.SendInventoryObservation(m_AuthToken, InventoryObs)
                        End If
                    End If
                Else
                    reply.SetError(GalaxyTrackData.ErrorCode.ProgramRequiresAuth, "Program requires authorization")
                End If
            Catch ex As Exception
                reply.SetError(GalaxyTrackData.ErrorCode.GeneralException, ex.Message)
            End Try

            ' Covers a client call that returned Nothing, so SaveLastCoreError and the return
            ' value always have a reply to read.
            If reply Is Nothing Then
                reply = New CoreResponse(GalaxyTrackData.ErrorCode.GeneralException, "Failed to send InventoryObservation")
            End If

            SaveLastCoreError(reply)
            Return Not reply.IsError
        End Function
#End Region

#Region "Protected Methods"

        ''' <summary>
        ''' Each pass either exits on shutdown, handles a pending disconnect, tries to sign in while
        ''' offline, or sends status and observations while connected. It then polls the wait
        ''' handles briefly before the next pass, and exceptions in a pass are logged without ending
        ''' the loop.
        ''' </summary>
        Protected Overrides Sub ThreadMain()

            Dim NumTries As Integer = 0

            m_LastConnectTime = DateTime.Now
            m_LastDisconnectTime = DateTime.Now.Subtract(New TimeSpan(0, 5, 0))
            ' Opened here and closed at the end of this method, so the spool is in use only while
            ' the thread runs.
            m_SpoolManager.Open()

            ' Polled in this order by the wait loop at the end of each pass; any one being set
            ' ends that wait early.
            Dim WaitHandleList() As WaitHandle = New WaitHandle() { _
                m_StationStatusChanged _
               , m_Observations.WaitDequeue _
               , m_DoDisconnect _
               , ShutdownEvent _
            }

            Dim DoExit As Boolean = False
            Dim StoreMaxDuration As Integer = TagObservationStorePeriod
            ' True once signed in; it marks that a later loss of connection must be announced and
            ' the reconnect timer restarted.
            Dim StopConnecting As Boolean = False
            Dim ConnectStopWatch As Stopwatch = Stopwatch.StartNew
            Dim TagObsStoreAfter As DateTime = Now
            Dim CheckExit As Boolean = False

            Do

                Try
                    ' These waits also pace the loop. A connected, idle pass spends about 100 ms
                    ' each here, on the disconnect wait and on the status wait, plus 100 ms in the
                    ' poll, so the status goes out roughly every 400 ms.
                    If ShutdownEvent.WaitOne(TagObservationStorePeriod, False) Then
                        DoExit = True
                    Else
                        If m_DoDisconnect.WaitOne(TagObservationStorePeriod, False) Then
                            ' Disconnect sets m_DoDisconnect again, so the Reset must come after
                            ' it or the next pass would disconnect once more.
                            Disconnect()
                            m_DoDisconnect.Reset()
                            RaiseEvent ConnectionStatusChanged(Me, False)
                            ' Disconnect leaves no client, and IsConnected and the poll loop need
                            ' one again.
                            m_CoreClient = New CoreClient(m_CoreUri)
                            ConnectStopWatch = Stopwatch.StartNew()
                        End If

                        If Not IsConnected Then
                            ' While offline, up to 101 queued observations per pass move to disk,
                            ' so the queue keeps room for new ones.
                            StoreObservationsToSpool(100)

                            ' Runs once after a signed-in connection is lost: it restarts the
                            ' reconnect timer and announces the loss.
                            If StopConnecting Then
                                ConnectStopWatch = Stopwatch.StartNew()
                                RaiseEvent ConnectionStatusChanged(Me, False)
                                StopConnecting = False
                            End If

                            If ConnectStopWatch.ElapsedMilliseconds > m_ReconnectPeriod Then
                                ' Reset stops the timer. Each branch below restarts it except a
                                ' successful sign-in, which leaves it stopped until the connection
                                ' is lost.
                                ConnectStopWatch.Reset()

                                RefreshAuthorization()

                                ' Nothing means the sign-in call threw; the attempt repeats after
                                ' the current period.
                                If m_AuthReply Is Nothing Then
                                    ConnectStopWatch = Stopwatch.StartNew()
                                Else
                                    RaiseEvent AuthenticationChanged(Me, m_AuthReply)
                                    If m_AuthReply.IsError Then
                                        ' Example: after SerialNumberInvalid the next try comes 60
                                        ' s later, and after ImproperArgument 300 s later. Error
                                        ' codes not listed keep the current period.
                                        Select Case m_AuthReply.ErrCode
                                            Case GalaxyTrackData.ErrorCode.SerialNumberInvalid
                                                m_ReconnectPeriod = 60000

                                            Case GalaxyTrackData.ErrorCode.ImproperArgument
                                                m_ReconnectPeriod = 300000

                                            Case GalaxyTrackData.ErrorCode.DatabaseOperationFailed
                                                m_ReconnectPeriod = ReconnectPeriod

                                            Case GalaxyTrackData.ErrorCode.TimeoutError
                                                m_ReconnectPeriod = ReconnectPeriod
                                        End Select
                                        ConnectStopWatch = Stopwatch.StartNew()

                                    Else

                                        StopConnecting = True

                                        ' Makes the first connected pass send the station status.
                                        m_StationStatusChanged.Set()
                                        RaiseEvent ConnectionStatusChanged(Me, True)
                                    End If
                                End If
                            End If
                        Else
                            ' Waits up to 100 ms for a status change before handling observations.
                            If m_StationStatusChanged.WaitOne(TagObservationStorePeriod, False) Then
                                m_StationStatusChanged.Reset()
                                UpdateStationStatus()
                            End If

                            ' While the spool has items, new queued items are appended to it
                            ' first, so they go behind the older spooled ones instead of being
                            ' sent ahead of them.
                            If Not m_SpoolManager.AllObsStored Then

                                StoreObservationsToSpool(100)

                                Dim ObsToStore As TagObservation = Nothing
                                NumTries = 0

                                ' NumTries counts every attempt, successful or not, so a
                                ' pass sends at most 101 observations.
                                While Not m_SpoolManager.AllObsStored AndAlso NumTries <= 100
                                    If m_SpoolManager.Next(ObsToStore) Then
                                        NumTries += 1
                                        Dim reply As CoreResponse = Nothing
                                        ' StoreTagObservation always sets reply, so reading
                                        ' reply.IsTxError on failure is valid.
                                        If StoreTagObservation(ObsToStore, reply) Then
                                            ' An observation leaves the spool once the server
                                            ' accepted it; one that did not reach the server stays
                                            ' at the head for the next pass.
                                            m_SpoolManager.Remove(ObsToStore.IdentKey)
                                            RaiseEvent TagObservationSent(Me, m_SpoolManager.Size)
                                        ElseIf Not reply.IsTxError AndAlso IsAuthorized() Then
                                            ' The signed-in server answered and refused it: it
                                            ' would refuse it on every pass, so it is dropped.
                                            m_SpoolManager.Remove(ObsToStore.IdentKey)
                                        End If
                                    End If
                                End While
                            Else
                                ' The spool is empty here, so queued observations are sent
                                ' straight from memory, up to 101 per pass.
                                NumTries = 0
                                While Not m_Observations.IsEmpty AndAlso NumTries <= 100
                                    NumTries += 1
                                    Dim reply As CoreResponse = Nothing
                                    ' Peek before Dequeue keeps an observation that did not reach
                                    ' the server at the head of the queue.
                                    If StoreTagObservation(m_Observations.Peek(), reply) Then
                                        m_Observations.Dequeue()
                                        RaiseEvent TagObservationSent(Me, m_SpoolManager.Size)
                                    ElseIf Not reply.IsTxError AndAlso IsAuthorized() Then
                                        ' Refused by the signed-in server: dropped, as in the spool.
                                        m_Observations.Dequeue()
                                    End If
                                End While

                            End If

                            StoreMaxDuration = TagObservationStorePeriod

                        End If

                        CheckExit = False

                        ' The poll below ends when any handle is set or this 100 ms deadline
                        ' passes.
                        TagObsStoreAfter = Now().AddMilliseconds(StoreMaxDuration)

                        Do
                            ' WaitOne(0) only tests each handle and does not clear a
                            ' ManualResetEvent, so a handle left set ends every later poll at
                            ' once.
                            For WH As Integer = 0 To WaitHandleList.Count - 1 Step 1
                                CheckExit = CheckExit OrElse WaitHandleList(WH).WaitOne(0, False)
                            Next

                            ' When the deadline passes with nothing signalled, the status is sent
                            ' again; this is the periodic status report while idle.
                            If Now().CompareTo(TagObsStoreAfter) > 0 Then
                                CheckExit = True
                                If m_CoreClient.IsConnected Then
                                    UpdateStationStatus()
                                End If
                            End If
                        Loop Until CheckExit

                    End If

                Catch ex As Exception
                    ' A failing pass is only logged; the next pass starts after the usual waits.
                    AppLogger.LogMsg(LogLevel.ErrorLevel, "CoreControl: ThreadMain ex = {0}", ex)
                End Try

            Loop Until DoExit

            ' Disconnect runs before the spool is closed at shutdown. Observations still queued go
            ' to the spool, to be sent after the next start.
            Disconnect()

            ' Moves every remaining queued observation to the spool.
            StoreObservationsToSpool(m_Observations.Count)

            m_SpoolManager.Close()

        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Moves up to MaxCount + 1 observations because the check is t &lt;= MaxCount, so 100
        ''' moves 101. Raises TagObservationStored after each move and returns how many moved, 0
        ''' when the queue is empty.
        ''' </summary>
        Private Function StoreObservationsToSpool(ByVal MaxCount As Integer) As Integer
            Dim t As Integer = 0
            While Not m_Observations.IsEmpty AndAlso t <= MaxCount
                m_SpoolManager.Add(m_Observations.Dequeue())
                t += 1
                RaiseEvent TagObservationStored(Me, m_SpoolManager.Size)
            End While
            Return t
        End Function

        ''' <summary>
        ''' Sends one observation with the token from m_AuthReply, retrying once after a fresh
        ''' sign-in when the token is refused. Without sign-in it answers ProgramRequiresAuth
        ''' without calling the server, and a Nothing reply becomes InternalCoreFailure, so reply is
        ''' never Nothing on return.
        ''' </summary>
        Private Function StoreTagObservation(ByVal TagObs As TagObservation, ByRef reply As CoreResponse) As Boolean
            reply = Nothing
            If IsAuthorized() Then
                reply = m_CoreClient.StoreTagObservation(m_AuthReply.AuthToken, TagObs)
                If reply.ErrCode = GalaxyTrackData.ErrorCode.AuthTokenInvalid Then
                    If RefreshAuthorization() Then
                        reply = m_CoreClient.StoreTagObservation(m_AuthReply.AuthToken, TagObs)
                    End If
                End If
            Else
                reply = New CoreResponse(GalaxyTrackData.ErrorCode.ProgramRequiresAuth, "Program requires authorization")
            End If
            If reply Is Nothing Then
                reply = New CoreResponse(GalaxyTrackData.ErrorCode.InternalCoreFailure, "StoreTagObservation no reply")
            End If
            Return Not reply.IsError
        End Function

        ''' <summary>
        ''' Turns the text's UTF-8 bytes into Base64: "AB" gives bytes 65 and 66 and the text
        ''' "QUI=". A failure, such as a Nothing input, is logged and gives Nothing.
        ''' </summary>
        Private Function Base64Encode(ByVal StringToEncode As String) As String
            Dim sReturnValue As String = Nothing
            Try
                Dim byteSerialNumber() As Byte = _
                    Text.Encoding.UTF8.GetBytes(StringToEncode)
                sReturnValue = Convert.ToBase64String(byteSerialNumber)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ErrorLevel, "CORECTRL: Failed to encode {0}, ex = {1}", StringToEncode, ex.Message)
            End Try
            Return sReturnValue
        End Function

        ''' <summary>
        ''' Records the code and message of any reply, successful or not, for LastErrorCode and
        ''' LastErrorMessage.
        ''' </summary>
        Private Sub SaveLastCoreError(ByVal CoreMsg As CoreMessage)
            m_LastErrorCode = CoreMsg.ErrCode
            m_LastErrorMessage = CoreMsg.ErrMsg
        End Sub

        ''' <summary>
        ''' True only after a sign-in that answered without error. False before the first sign-in,
        ''' after one that threw, and after UpdateStationStatus failed.
        ''' </summary>
        Public Function IsAuthorized() As Boolean
            SyncLock m_AuthLock
                Return Not m_AuthReply Is Nothing AndAlso Not m_AuthReply.IsError
            End SyncLock

        End Function

        ''' <summary>
        ''' One sign-in call. Any exception is swallowed and gives False; the sign-in reply is then
        ''' Nothing (no reply), so IsAuthorized is False until a sign-in succeeds, while the token and
        ''' last error keep their earlier values.
        ''' </summary>
        Private Function RefreshAuthorization() As Boolean
            Dim bReconnected As Boolean = False
            Try
                SyncLock m_AuthLock
                    ' Both the worker thread and the public send methods reach this call; the lock
                    ' keeps their sign-ins from overlapping.
                    m_AuthReply = m_CoreClient.CoreReconnectByBase64SerialNumber(m_SerialNumber)
                    bReconnected = Not m_AuthReply.IsError
                    ' The token is copied even from a failed reply.
                    m_AuthToken = m_AuthReply.AuthToken
                    SaveLastCoreError(m_AuthReply)
                End SyncLock
            Catch ex As Exception
                m_AuthReply = Nothing
            End Try
            Return bReconnected
        End Function

        ''' <summary>
        ''' Sends the shared status with the current sign-in token, retrying once after a fresh
        ''' sign-in when the token is refused.
        ''' </summary>
        Private Sub UpdateStationStatus()
            Try
                Dim reply As CoreResponse = Nothing
                reply = m_CoreClient.UpdateStationStatus(m_AuthReply.AuthToken, m_StationStatus)
                If reply.ErrCode = GalaxyTrackData.ErrorCode.AuthTokenInvalid Then
                    If RefreshAuthorization() Then
                        reply = m_CoreClient.UpdateStationStatus(m_AuthReply.AuthToken, m_StationStatus)
                    End If
                End If
            Catch ex As Exception
                ' Any failure, including having no sign-in reply at all, replaces it with a
                ' TimeoutError reply. IsAuthorized then turns False, and observations stay queued
                ' or spooled until a sign-in succeeds.
                m_AuthReply = New CoreAuthResponse(GalaxyTrackData.ErrorCode.TimeoutError, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Logs off only when connected and ignores a failing log-off. The client is always
        ''' cleared, so IsConnected is False afterwards, and m_DoDisconnect is set for ThreadMain to
        ''' see.
        ''' </summary>
        Private Sub Disconnect()
            Try
                If IsConnected Then
                    m_CoreClient.StationLogOff(m_AuthReply.AuthToken)
                End If
            Catch ex As Exception
            Finally
                m_CoreClient = Nothing
            End Try

            m_DoDisconnect.Set()
        End Sub

#End Region

    End Class

End Namespace
