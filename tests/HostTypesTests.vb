Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports BRIREZO96 = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96

' 003's host types: which replies CoreControl counts as errors, and the tag observation spool.
' (A NoErr sign-in counting as authorized is HostLinkTests.RegisteredStationSignsInAndSendsItsStatus.)
Public Class HostTypesTests

    <Fact>
    Public Sub EveryCodeButNoErrIsAnError()
        ' Every enum value is checked, so any code added to ErrorCode is covered too. The message
        ' text plays no part in IsError.
        For Each code As GalaxyTrackData.ErrorCode In [Enum].GetValues(GetType(GalaxyTrackData.ErrorCode))
            Assert.Equal(code <> GalaxyTrackData.ErrorCode.NoErr, New CoreResponse(code, "").IsError)
        Next
    End Sub

    <Fact>
    Public Sub UnreachableServerLeavesTheCoreUnauthorized()
        ' A free port has nothing listening on it, so every sign-in attempt fails to connect.
        Dim core As New CoreControl(New Uri(String.Format("http://127.0.0.1:{0}/GalaxyTrack.svc", FreePort())), "HANDHELD-01")
        Dim auth As CoreAuthResponse = Nothing
        AddHandler core.AuthenticationChanged, Sub(s, ar) auth = ar

        ' Before any reply, the initial ObjectNotFound reply keeps the core unauthorized.
        Dim reply As TagLookupReply = Nothing
        Assert.False(core.IsAuthorized())
        ' Before Start there is no network call; the lookup fails with ProgramRequiresAuth.
        Assert.False(core.LookupEPCDataBySerialNumber("H123456", reply))
        Assert.Equal(GalaxyTrackData.ErrorCode.ProgramRequiresAuth, reply.ErrCode)

        core.Start()
        Try
            Assert.True(WaitFor(Function() auth IsNot Nothing, 30000))
            ' A failed connection is reported through AuthenticationChanged as a StationNotReady
            ' reply, not as an exception.
            Assert.Equal(GalaxyTrackData.ErrorCode.StationNotReady, auth.ErrCode)
            Assert.False(core.IsAuthorized())
            Assert.False(core.IsConnected)
        Finally
            ' In Finally, so the core's threads are stopped even when an assertion fails, with the
            ' wait bounded to 10 s.
            core.ShutdownWithWait(10000)
        End Try
    End Sub

    <Fact>
    Public Sub SpoolGivesObservationsBackOldestFirstAndRemovesThemOneByOne()
        ' A random folder under the temp path; it is removed with all its contents once the store
        ' is closed.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim store As New TagObservationStore(folder)
        store.Open()
        Try
            Dim tag As New BRIREZO96(BRIREZO96.FilterValues.SingleItem, Date.Today, "H123456")
            Dim older As New TagObservation(Date.Now.AddMinutes(-5), tag, "Init", 2, 3, TagObservation.ObservationType.sgtin396)
            older.ErrorCode = 7
            older.Code1 = "C1"
            older.DeviceSerialNumber = "HANDHELD-01"
            Dim newer As New TagObservation(Date.Now, tag, "Quality", 0, 1, TagObservation.ObservationType.FrameBuilding)
            store.Add(newer)
            ' The newer observation is added first, so getting the older one back first shows that
            ' the order follows the timestamps, not the order of adding.
            store.Add(older)
            Assert.Equal(2, store.Size)

            Dim back As TagObservation = Nothing
            Assert.True(store.Next(back))
            Assert.Equal(older.EPCData, back.EPCData)
            ' A tolerance of 1 s allows for the timestamp precision the store keeps.
            Assert.Equal(older.Timestamp, back.Timestamp, TimeSpan.FromSeconds(1))
            Assert.Equal(TagObservation.ObservationType.sgtin396, back.ObsType)
            ' All six other fields are compared in one array, so any field the store drops fails
            ' the test.
            Assert.Equal(New Object() {"Init", 2, 3, 7, "C1", "HANDHELD-01"}, _
                         New Object() {back.StationName, back.ReaderId, back.Antenna, back.ErrorCode, back.Code1, back.DeviceSerialNumber})
            store.Remove(back.IdentKey)
            Assert.Equal(1, store.Size)
            ' AllObsStored stays False while any entry remains, and becomes True only when Size
            ' reaches 0.
            Assert.False(store.AllObsStored)

            Assert.True(store.Next(back))
            Assert.Equal(TagObservation.ObservationType.FrameBuilding, back.ObsType)
            store.Remove(back.IdentKey)
            Assert.Equal(0, store.Size)
            Assert.True(store.AllObsStored)
            ' An empty store gives False from Next.
            Assert.False(store.Next(back))
        Finally
            store.Close()
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
