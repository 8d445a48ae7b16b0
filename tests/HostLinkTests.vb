Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel
Imports BRIREZO96 = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96

' The host link (CoreControl, started as frmMain starts it) against the GalaxyTrack server stand-in
' running in-process on a free port of 127.0.0.1.
Public Class HostLinkTests
    Implements IDisposable

    Private Const Station As String = "HANDHELD-01"
    ''' <summary>
    ''' A fresh temp file for each test instance: the station is registered with it, each server
    ''' started here uses it, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly m_DataFile As String = IO.Path.GetTempFileName()
    ''' <summary>
    ''' Picked once per instance, so a server started again after Stop listens at the URI that the
    ''' running core already holds.
    ''' </summary>
    Private ReadOnly m_Port As Integer = FreePort()
    Private m_Server As GalaxyTrackServer
    Private m_Core As CoreControl
    Private m_Auth As CoreAuthResponse
    ''' <summary>
    ''' Written by the core's event handlers on its own threads and read by the test thread; the
    ''' counters are raised with Interlocked.Increment.
    ''' </summary>
    Private m_Online As Boolean
    Private m_OfflineEvents As Integer
    Private m_Sent As Integer
    Private m_Stored As Integer

    Public Sub New()
        ' The station is registered before any server starts; HANDHELD-99, used by the refusal
        ' test, is never registered.
        GalaxyTrackServer.Register(Station, m_DataFile)
        m_Server = StartServer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' m_Core stays Nothing in tests that never start a core. When there is one, it is shut
        ' down before the server stops, then the data file is deleted.
        If m_Core IsNot Nothing Then m_Core.ShutdownWithWait()
        m_Server.Stop()
        IO.File.Delete(m_DataFile)
    End Sub

    Private Function StartServer() As GalaxyTrackServer
        ' Used by the constructor and again after m_Server.Stop(); both uses reuse the same port
        ' and data file.
        Dim server As New GalaxyTrackServer(m_Port, m_DataFile)
        server.Start()
        Return server
    End Function

    Private Function ServiceUri() As Uri
        Return New Uri(String.Format("http://127.0.0.1:{0}/GalaxyTrack.svc", m_Port))
    End Function

    Private Sub StartCore(ByVal serial As String)
        ' The handlers are added before Start so that events from the first sign-in are caught.
        m_Core = New CoreControl(ServiceUri(), serial)
        AddHandler m_Core.ConnectionStatusChanged, Sub(s, online)
                                                        m_Online = online
                                                        If Not online Then Threading.Interlocked.Increment(m_OfflineEvents)
                                                    End Sub
        AddHandler m_Core.AuthenticationChanged, Sub(s, ar) m_Auth = ar
        AddHandler m_Core.TagObservationSent, Sub(s, n) Threading.Interlocked.Increment(m_Sent)
        AddHandler m_Core.TagObservationStored, Sub(s, n) Threading.Interlocked.Increment(m_Stored)
        ' The status set here is the one RegisteredStationSignsInAndSendsItsStatus looks for on
        ' the server: running and not enabled.
        m_Core.SetStationStatus(False, True, False)
        m_Core.Start()
    End Sub

    Private Sub StartConnected()
        StartCore(Station)
        ' Both conditions are needed: ConnectionStatusChanged(True) must have fired and the core
        ' must report itself authorized.
        Assert.True(WaitFor(Function() m_Online AndAlso m_Core.IsAuthorized()), "core did not sign in")
    End Sub

    ' Polls under the server's lock (the server updates its lists under it).
    Private Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' m_Server is read at each poll, so after the spool test replaces the server, the lock is
        ' taken on the new one. The timeout is 30000 ms.
        Return TestSupport.WaitFor(Function()
                                       SyncLock m_Server
                                           Return condition()
                                       End SyncLock
                                   End Function, 30000)
    End Function

    Private Shared Function NewObservation(ByVal serial As String) As TagObservation
        Dim tag As New BRIREZO96(BRIREZO96.FilterValues.SingleItem, Date.Today, serial)
        ' Tests find this on the server by its EPCData; the spool tests, for example, find it on
        ' the restarted server, and LoggedTagObservationReachesTheServer also matches the station
        ' name "Init".
        Return New TagObservation(Date.Now, tag, "Init", 0, 1, TagObservation.ObservationType.Initialize)
    End Function

    <Fact>
    Public Sub RegisteredStationSignsInAndSendsItsStatus()
        StartConnected()
        Assert.False(m_Auth.IsError)
        Assert.False(String.IsNullOrEmpty(m_Auth.AuthToken))
        ' The sign-in is shown by a non-error reply with a token; the status is shown by the
        ' server's StationStatuses.
        Assert.True(WaitFor(Function() m_Server.StationStatuses.Values.Any(Function(st) st.IsRunning AndAlso Not st.IsEnabled)))
    End Sub

    <Fact>
    Public Sub UnregisteredStationIsRefusedAndSignsInOnlyAsOftenAsTheBackOffAllows()
        StartCore("HANDHELD-99")
        Assert.True(WaitFor(Function() m_Auth IsNot Nothing))
        ' Counting only starts once a refused reply has arrived. After 3 s more, at least one
        ' retry must have happened, giving at least 2 sign-ins, and there must be no tight retry
        ' loop, giving at most 5.
        Threading.Thread.Sleep(3000)
        ' The starting reconnect period is about 1 s.
        Assert.InRange(m_Server.SignIns, 2, 5)
        Assert.Equal(GalaxyTrackData.ErrorCode.InvalidActivationKey, m_Auth.ErrCode)
        Assert.False(m_Core.IsAuthorized())
    End Sub

    <Fact>
    Public Sub LoggedTagObservationReachesTheServer()
        StartConnected()
        Dim obs As TagObservation = NewObservation("H123456")
        ' The True only means the core took the observation. Reaching the server and firing
        ' TagObservationSent are waited for separately.
        Assert.True(m_Core.LogTagObservation(obs))
        Assert.True(WaitFor(Function() m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData AndAlso o.StationName = "Init")))
        Assert.True(WaitFor(Function() m_Sent > 0))
    End Sub

    <Fact>
    Public Sub LookupAnswersTheTagLoggedForASerialAndRefusesAnUnknownOne()
        StartConnected()
        Dim obs As TagObservation = NewObservation("H123458")
        m_Core.LogTagObservation(obs)
        Assert.True(WaitFor(Function() m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData)))
        Dim reply As TagLookupReply = Nothing
        ' The reply's EPC hex must decode back to the same serial, as Locate decodes it.
        Assert.True(m_Core.LookupEPCDataBySerialNumber("H123458", reply))
        Assert.Equal(obs.EPCData, reply.EPCData)
        Assert.Equal("H123458", BRIREZO96.TryConvertTagHexToBRIREZO96(reply.EPCData).SerialNumber)
        ' An unknown serial gives False, and the reply still carries the server's NotFound code.
        Assert.False(m_Core.LookupEPCDataBySerialNumber("R000001", reply))
        Assert.Equal(GalaxyTrackData.ErrorCode.NotFound, reply.ErrCode)
    End Sub

    <Fact>
    Public Sub LookupsFromAnotherThreadLeaveTheLinkOnline()
        StartConnected()
        Dim reply As TagLookupReply = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Lookups run on the test thread for 4 s while the core runs on its own threads. No
        ' ConnectionStatusChanged(False) may fire in that time.
        While sw.ElapsedMilliseconds < 4000
            m_Core.LookupEPCDataBySerialNumber("R000001", reply)
        End While
        Assert.Equal(0, m_OfflineEvents)
        Assert.True(m_Online AndAlso m_Core.IsConnected)
    End Sub

    <Fact>
    Public Sub InventoryObservationReachesTheServer()
        StartConnected()
        Dim reply As CoreResponse = Nothing
        Assert.True(m_Core.SendInventoryObservation(New InventoryObservation("INV-7", "H123456", "Bay 3", Date.Now, 2), reply))
        ' No WaitFor is used here, because the send has returned with its reply. Single() also
        ' checks that exactly one inventory observation was stored.
        Dim stored As InventoryObservation = m_Server.InventoryObservations.Single()
        Assert.Equal("INV-7", stored.InventoryId)
        Assert.Equal("Bay 3", stored.Location)
        Assert.Equal(2, stored.Quantity)
    End Sub

    ' The oldest spooled observation is one the server refuses; it does not hold up the next.
    <Fact>
    Public Sub ObservationsAreSpooledWhileTheServerIsDownAndSentWhenItIsBack()
        StartConnected()
        m_Server.Stop()
        ' This is logged after the server stops, with an empty EPC and a timestamp a minute old,
        ' so it is the oldest entry in the spool.
        m_Core.LogTagObservation(New TagObservation(Date.Now.AddMinutes(-1), "", "Init", 0, 1, TagObservation.ObservationType.Initialize))
        Dim obs As TagObservation = NewObservation("H123457")
        m_Core.LogTagObservation(obs)
        ' Both observations are stored locally (TagObservationStored fires twice) and are still
        ' queued, not sent.
        Assert.True(WaitFor(Function() m_Stored >= 2 AndAlso m_Core.TagObservationCount > 0))
        ' The new server answers at the old address, so the core's queued sends resume against it.
        m_Server = StartServer()
        Assert.True(WaitFor(Function() m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData)))
        Assert.True(WaitFor(Function() m_Core.TagObservationCount = 0))
    End Sub

    <Fact>
    Public Sub ObservationTheServerRefusesDoesNotHoldUpTheQueue()
        StartConnected()
        ' The same empty-EPC observation as in the spool test, sent this time with the server up,
        ' ahead of obs.
        m_Core.LogTagObservation(New TagObservation(Date.Now, "", "Init", 0, 1, TagObservation.ObservationType.Initialize))
        Dim obs As TagObservation = NewObservation("H123461")
        m_Core.LogTagObservation(obs)
        Assert.True(WaitFor(Function() m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData)))
    End Sub

    <Fact>
    Public Sub ObservationQueuedAtShutdownIsSentAfterTheNextStart()
        Dim obs As TagObservation = NewObservation("H123463")
        ' This core is logged to before Start and shut down right after it. The test passes only
        ' if obs reaches the server, either from this core or from the core StartConnected starts
        ' next.
        Dim core As New CoreControl(ServiceUri(), Station)
        core.LogTagObservation(obs)
        core.Start()
        core.ShutdownWithWait()
        StartConnected()
        Assert.True(WaitFor(Function() m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData)))
    End Sub

    <Fact>
    Public Sub CoreClientCallsTheAddressItIsGivenAndReportsNoErrorOnSuccess()
        ' This calls the client directly, without a CoreControl or a sign-in.
        Dim client As New CoreClient(ServiceUri())
        Dim version As String = Nothing
        Assert.True(client.GetVersion(version))
        Assert.False(client.HasError)
    End Sub

    <Fact>
    Public Sub ServerFaultBecomesCFFaultException()
        ' A client with the default binding calls StationLogOn directly, without arguments. The
        ' fault the server sends back must reach the test as a CFFaultException whose message
        ' names the operation.
        Dim client As New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding(), _
            New ServiceModel.EndpointAddress(ServiceUri()))
        Dim ex As CFFaultException = Assert.Throws(Of CFFaultException)(Function() client.StationLogOn())
        Assert.Contains("StationLogOn", ex.FaultMessage)
    End Sub

End Class
