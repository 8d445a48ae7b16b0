Imports GalaxyTrack_Mobile
Imports RenleTro.Cfg
Imports RenleTro.RFID.EPCglobal.TDS
Imports BRIREZO96 = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96
Imports BRIREZO96Factory = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96Factory

' LLRPControl driven as frmInventory and frmInitSpaTag drive it, against the LLRP stand-in's
' simulated reader reading a tag field file of the test's own.
Public Class ReaderTests
    Implements IDisposable

    ''' <summary>
    ''' The simulated reader reads this file, because the constructor puts its path in
    ''' GALAXYTRACK_TAGFIELD.
    ''' </summary>
    Private ReadOnly m_Field As String = IO.Path.GetTempFileName()
    Private m_Ctrl As LLRPControl
    Private ReadOnly m_Read As New List(Of LLRPControl.TagActivity)
    ''' <summary>
    ''' Stays Nothing until WriteDataResponse fires; the write tests wait on that. The items are
    ''' success, the tag data and the message.
    ''' </summary>
    Private m_Response As Tuple(Of Boolean, EPCEncoding, String)
    Private m_State As LLRPControl.CtrlState

    Shared Sub New()
        ' Runs once for the class. Without it, read tags would not decode as BRIREZO96, and the
        ' DirectCasts in the tests would fail.
        BRIREZO96Factory.Register()
    End Sub

    Public Sub New()
        Environment.SetEnvironmentVariable("GALAXYTRACK_TAGFIELD", m_Field)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The 2000 ms bounds the wait; m_Ctrl is Nothing if no test helper ran.
        If m_Ctrl IsNot Nothing Then m_Ctrl.ShutdownWithWait(2000)
        IO.File.Delete(m_Field)
    End Sub

    Private Shared Function Serial(ByVal n As Integer) As BRIREZO96
        ' The serial is "A" plus six digits: Serial(1) gives "A000001" and Serial(424242) gives
        ' "A424242".
        Return New BRIREZO96(BRIREZO96.FilterValues.Taggant, New Date(2024, 5, 1), "A" & n.ToString("000000"))
    End Function

    Private Shared Function FieldLine(ByVal tag As EPCEncoding, ByVal antenna As Integer) As String
        Dim words = DirectCast(tag, EPCMemory).GetFullData()
        ' A field line: the PC and EPC words as hex, then a TID of "E2003412" plus word 6 (the
        ' last EPC word, which keeps TIDs apart), then the antenna, RSSI -52 and distance 40. For
        ' seven words the first field is 28 hex digits.
        Return String.Concat(words.Select(Function(w) w.ToString("X4"))) & " E2003412" & words(6).ToString("X4") & " " & antenna & " -52 40"
    End Function

    ' frmInventory: antennas from the mask, then a trigger press.
    Private Sub PressTrigger(ByVal ParamArray antennas As Integer())
        ' Start comes before the antennas are set. Clear and Set are called for each antenna in
        ' the list, and StartReadTag(0) then begins the read.
        m_Ctrl = New LLRPControl(gsSage96)
        AddHandler m_Ctrl.RFIDTagsRead, Sub(s, list) m_Read.AddRange(list)
        AddHandler m_Ctrl.StatusChange, Sub(s, state) m_State = state
        m_Ctrl.Start()
        m_Ctrl.ClearAntennaConfiguration()
        For Each antenna In antennas
            m_Ctrl.SetAntennaConfiguration(antenna, 30.0, 30)
        Next
        m_Ctrl.StartReadTag(0)
    End Sub

    ' frmInitSpaTag: antenna 1, then the write button.
    Private Sub WriteTag(ByVal tag As BRIREZO96)
        ' Antenna 1 is configured both before and after Start, in the order the helper drives the
        ' form's steps.
        m_Ctrl = New LLRPControl("SpaTag")
        m_Ctrl.ClearAntennaConfiguration()
        m_Ctrl.SetAntennaConfiguration(1, 27.0, 33)
        AddHandler m_Ctrl.WriteDataResponse, Sub(c, ok, data, msg) m_Response = Tuple.Create(ok, data, msg)
        AddHandler m_Ctrl.StatusChange, Sub(s, state) m_State = state
        m_Ctrl.Start()
        m_Ctrl.ClearAntennaConfiguration()
        m_Ctrl.SetAntennaConfiguration(1, 27.0, 33)
        ' 2000 is the write timer; the 64-bit tag tests wait on it.
        m_Ctrl.StartWriteTag(1, 2000, tag)
    End Sub

    <Fact>
    Public Sub TriggerPressReadsTheTagsOnTheEnabledAntennasAsBRIREZO96()
        ' Three tags sit on antennas 1 to 3, but only antennas 1 and 2 are enabled, so A000003
        ' must not be read.
        IO.File.WriteAllLines(m_Field, {"# tags", FieldLine(Serial(1), 1), FieldLine(Serial(2), 2), FieldLine(Serial(3), 3)})
        PressTrigger(1, 2)
        Assert.True(WaitFor(Function() m_Read.Count >= 2, 10000), "no tags read")
        ' The wait gives a late read from antenna 3, or a repeated read, time to arrive before the
        ' exact two-item comparison.
        Threading.Thread.Sleep(500)
        Dim serials = m_Read.Select(Function(t) DirectCast(t.EPCTag, BRIREZO96).SerialNumber).OrderBy(Function(s) s)
        Assert.Equal({"A000001", "A000002"}, serials)
        Assert.Equal({1, 2}, m_Read.Select(Function(t) t.Antenna).OrderBy(Function(a) a))
    End Sub

    <Fact>
    Public Sub TriggerReleaseStopsTheRead()
        IO.File.WriteAllLines(m_Field, {FieldLine(Serial(1), 1)})
        PressTrigger(1)
        Assert.True(WaitFor(Function() m_Read.Count >= 1, 10000), "no tags read")
        ' StopReadTagWithWait returns True, and the last StatusChange must have reported Stopped.
        Assert.True(m_Ctrl.StopReadTagWithWait())
        Assert.Equal(LLRPControl.CtrlState.Stopped, m_State)
    End Sub

    <Fact>
    Public Sub WriteTagWritesTheNewTagIntoTheField()
        IO.File.WriteAllLines(m_Field, {FieldLine(Serial(1), 1)})
        Dim newTag = Serial(424242)
        WriteTag(newTag)
        Assert.True(WaitFor(Function() m_Response IsNot Nothing, 10000), "no write response")
        Assert.True(m_Response.Item1, m_Response.Item3)
        Assert.Equal(newTag.SerialNumber, DirectCast(m_Response.Item2, BRIREZO96).SerialNumber)
        ' The field file's first line now begins with the new tag's PC and EPC hex, so the write
        ' replaced the EPC in the field.
        Assert.StartsWith(FieldLine(newTag, 1).Split(" "c)(0) & " ", IO.File.ReadAllLines(m_Field)(0))
    End Sub

    ' A 64-bit tag: the 7-word write overruns its EPC memory, and the write timer answers.
    <Fact>
    Public Sub WriteTagThatTheTagCannotHoldFailsWithNoTagFound()
        ' The first field is a PC word and four EPC words, which is 64 bits, while the write needs
        ' seven words.
        IO.File.WriteAllLines(m_Field, {"20001111222233334444 E2003412B0000001 1 -52 40"})
        WriteTag(Serial(7))
        Assert.True(WaitFor(Function() m_Response IsNot Nothing, 10000), "no write response")
        Assert.False(m_Response.Item1)
        Assert.Equal("No Tag Found", m_Response.Item3)
        ' The failed write leaves the tag's memory in the field as it was.
        Assert.StartsWith("20001111222233334444 ", IO.File.ReadAllLines(m_Field)(0))
    End Sub

    <Fact>
    Public Sub WriteTagWithTwoTagsInTheFieldFailsAndWritesNothing()
        Dim lines = {FieldLine(Serial(1), 1), FieldLine(Serial(2), 1)}
        IO.File.WriteAllLines(m_Field, lines)
        WriteTag(Serial(9))
        Assert.True(WaitFor(Function() m_Response IsNot Nothing, 10000), "no write response")
        Assert.False(m_Response.Item1)
        Assert.Equal("TOO MANY TAGS DETECTED", m_Response.Item3)
        ' With two tags on antenna 1 the write is refused, and the file stays line for line the
        ' same.
        Assert.Equal(lines, IO.File.ReadAllLines(m_Field))
    End Sub

    ' The write is aimed at the tag's TID; a tag whose TID reads back empty fails the write.
    <Fact>
    Public Sub WriteTagOnATagWithoutATIDFails()
        ' The tag's EPC is kept, but its TID is replaced by "00".
        IO.File.WriteAllLines(m_Field, {FieldLine(Serial(1), 1).Split(" "c)(0) & " 00 1 -52 40"})
        WriteTag(Serial(5))
        Assert.True(WaitFor(Function() m_Response IsNot Nothing, 10000), "no write response")
        Assert.False(m_Response.Item1)
        Assert.Equal("TAG TID NOT READ", m_Response.Item3)
    End Sub

    ' The 64-bit tag's write fails and waits on its 2000 ms timer; a stop ends it without an answer.
    <Fact>
    Public Sub StoppedWriteAnswersNothingMore()
        IO.File.WriteAllLines(m_Field, {"20001111222233334444 E2003412B0000001 1 -52 40"})
        WriteTag(Serial(7))
        ' Waiting for WritingTag, then 300 ms more, puts the stop inside the 2000 ms write timer.
        Assert.True(WaitFor(Function() m_State = LLRPControl.CtrlState.WritingTag, 10000))
        Threading.Thread.Sleep(300)
        Assert.True(m_Ctrl.StopWriteTagWithWait())
        ' The 3 s wait outlasts the timer, so a late "No Tag Found" answer would be caught.
        ' WaitFor giving False is what passes.
        Assert.False(WaitFor(Function() m_Response IsNot Nothing, 3000))
    End Sub

End Class
