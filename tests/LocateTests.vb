Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports BRIREZO96 = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96
Imports frmLocate = GalaxyTrack_Mobile.frmLocate

' Locate Spa: frmLocate opened with a CoreControl that the server stand-in authorized, the handheld
' reader stand-in reading the tag field. Form tests: run under Xvfb.
Public Class LocateTests
    Implements IDisposable

    Private Const Station As String = "HANDHELD-LOCATE"
    Private ReadOnly m_DataFile As String = IO.Path.GetTempFileName()
    Private ReadOnly m_TagField As String = IO.Path.GetTempFileName()
    Private ReadOnly m_Server As GalaxyTrackServer
    Private ReadOnly m_Core As CoreControl
    Private m_Form As frmLocate
    Private ReadOnly m_Tag As New BRIREZO96(BRIREZO96.FilterValues.SingleItem, Date.Today, "H223344")

    Public Sub New()
        Environment.SetEnvironmentVariable("GALAXYTRACK_TAGFIELD", m_TagField)
        GalaxyTrackServer.Register(Station, m_DataFile)
        Dim port As Integer = FreePort()
        m_Server = New GalaxyTrackServer(port, m_DataFile)
        m_Server.Start()
        m_Core = New CoreControl(New Uri(String.Format("http://127.0.0.1:{0}/GalaxyTrack.svc", port)), Station)
        m_Core.Start()
        Assert.True(WaitFor(Function() m_Core.IsAuthorized(), 30000), "core did not sign in")
        Dim shown As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 m_Form = New frmLocate(m_Core)
                                 AddHandler m_Form.Shown, Sub() shown.Set()
                                 Application.Run(m_Form)
                             End Sub)
        ui.IsBackground = True
        ui.Start()
        Assert.True(shown.Wait(10000), "frmLocate did not open")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Form IsNot Nothing Then m_Form.Invoke(New Action(AddressOf m_Form.Close))
        m_Core.ShutdownWithWait()
        m_Server.Stop()
        IO.File.Delete(m_DataFile) : IO.File.Delete(m_TagField)
    End Sub

    Private Function Text(ByVal name As String) As String
        Return CStr(m_Form.Invoke(Function() m_Form.Controls(name).Text))
    End Function

    Private Function Bar() As Integer
        Return DirectCast(m_Form.Controls("VerticalProgressbar1"), GalaxyTrack_Mobile.VerticalProgressbar).Value
    End Function

    Private Sub ClickLocate(Optional ByVal serial As String = Nothing)
        m_Form.Invoke(Sub()
                          If serial IsNot Nothing Then m_Form.Controls("txtSpaSerialNumber").Text = serial
                          DirectCast(m_Form.Controls("btnLocate"), Button).PerformClick()
                      End Sub)
    End Sub

    ' Beeps asked for in the given time (the controller is frmLocate's own).
    Private Function BeepsIn(ByVal ms As Integer) As Integer
        Dim audio = DirectCast(GetType(frmLocate).GetField("m_AudioController", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_Form), Symbol.Audio.Controller)
        Dim n As Integer = audio.PlayCount
        Thread.Sleep(ms)
        Return audio.PlayCount - n
    End Function

    ' The tag in the tag field at a relative distance; the bar shows it once read.
    Private Sub PlaceTag(ByVal distance As Integer)
        IO.File.WriteAllText(m_TagField, "# PC+EPC TID antenna RSSI distance" & vbLf &
                             m_Tag.GetHexStringFull().Replace(".", "") & " E2801105 1 -45 " & distance & vbLf)
        Assert.True(WaitFor(Function() Bar() = distance, 30000), "proximity bar did not move")
    End Sub

    ' H223344 logged with the server, Locate pressed, its tag placed at the distance.
    Private Sub LocateAt(ByVal distance As Integer)
        Dim obs As New TagObservation(Date.Now, m_Tag, "Init", 0, 1, TagObservation.ObservationType.Initialize)
        Assert.True(m_Core.LogTagObservation(obs))
        Assert.True(WaitFor(Function()
                                SyncLock m_Server ' the server updates its lists under this lock
                                    Return m_Server.TagObservations.Any(Function(o) o.EPCData = obs.EPCData)
                                End SyncLock
                            End Function, 30000))
        ClickLocate("H223344")
        PlaceTag(distance)
    End Sub

    <Fact>
    Public Sub LoggedSerialIsLocatedAtTheTagFieldsDistance()
        LocateAt(42)
        Assert.Equal("Locating Spa: " & m_Tag.GetDisplayString() & "...", Text("lblSpaTagStatus"))
        ' Idle beeps every 4 s; a distance of 42 gives the shortest period, 1 s.
        Assert.InRange(BeepsIn(2500), 2, 3)
        ClickLocate() ' Stop: no more reads, so the bar stays idle
        Thread.Sleep(1000)
        Assert.Equal(100, Bar())
    End Sub

    <Fact>
    Public Sub LocatingAgainAfterStopBeepsAtTheDistancesPeriod()
        LocateAt(42)
        ClickLocate() ' Stop: back to the idle 4 s beep
        ClickLocate() ' Locate again
        PlaceTag(42)
        Assert.InRange(BeepsIn(2500), 2, 3)
    End Sub

    ' A distance of 0 beeps every 6 s, whatever the reads; a closer tag then gets its own period.
    <Fact>
    Public Sub ZeroDistanceBeepsEverySixSecondsThenACloserTagGetsItsPeriod()
        LocateAt(42)
        PlaceTag(0)
        Assert.InRange(BeepsIn(1000), 0, 1)
        PlaceTag(42)
        Assert.InRange(BeepsIn(2500), 2, 3)
    End Sub

    <Fact>
    Public Sub StatusLabelIsWideEnoughAndClearOfTheOtherControls()
        Dim label = m_Form.Controls("lblSpaTagStatus")
        Assert.Empty(m_Form.Controls.Cast(Of Control)().Where(Function(c) c IsNot label AndAlso c.Bounds.IntersectsWith(label.Bounds)))
        Assert.True(label.Width >= TextRenderer.MeasureText("Locating Spa...", label.Font).Width)
    End Sub

    <Fact>
    Public Sub UnknownSerialShowsTheServersErrorText()
        Dim reply As TagLookupReply = Nothing
        Assert.False(m_Core.LookupEPCDataBySerialNumber("R000001", reply))
        ClickLocate("R000001")
        Assert.False(String.IsNullOrEmpty(reply.ErrMsg))
        Assert.Equal(reply.ErrMsg, Text("lblSpaTagStatus"))
        Assert.Equal("Locate", Text("btnLocate"))
    End Sub

End Class
