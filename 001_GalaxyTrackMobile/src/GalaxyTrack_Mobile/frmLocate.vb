' Lets the user look up an RFID tag by serial number and find it by sound, running the handheld
' reader's tag-locationing mode. OnLoad connects the reader, sets up the serial validator and
' starts a thread-pool timer that plays a beep wave file. The Locate button converts the looked-up
' EPC data to a hex string and starts or stops locationing. Each location report sets the
' proximity bar and changes the beep timer's period, and a form timer restarts on each report, so
' a quiet spell of 1.5 seconds puts the bar, the beep period and the cached period back to idle.
Imports GalaxyTrack_Mobile.CTS
Imports Symbol.RFID3

Namespace GalaxyTrack_Mobile

Public Class frmLocate

    Private m_AudioDevice As Symbol.Audio.Device
    Private m_AudioController As Symbol.Audio.Controller
    Private m_reader As RFIDReader
    Private m_CoreController As RenleTro.GalaxyTrack.IxreLia.Core.CoreControl
    Private m_IsLocating As Boolean = False
    Private m_LastSerialNumber As String = Nothing
    Private m_FormValidator As RenleTro.Windows.Forms.FormValidator
    ''' <summary>
    ''' Drives the beep: each tick plays the wave file, so the period given to Change is how the
    ''' user hears proximity.
    ''' </summary>
    Private m_TagTimeoutTimer As System.Threading.Timer
    ''' <summary>
    ''' Beep period in seconds last given to m_TagTimeoutTimer. -1 marks the 4 second idle period
    ''' and 0 the 6 second period used for a distance of 0.
    ''' </summary>
    Private m_LastBeepPeriod As Integer = -1

    Public Sub New(ByVal HostCtrl As RenleTro.GalaxyTrack.IxreLia.Core.CoreControl)
        InitializeComponent()
        m_CoreController = HostCtrl

    End Sub

Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    MyBase.OnLoad(e)
    TagStatusLabel.Text = Nothing
    m_FormValidator = New RenleTro.Windows.Forms.FormValidator
    m_FormValidator.AddCustomRegEx(SerialTextBox, "", Strings.Validation.SerialNumber, False)
    AddHandler m_FormValidator.ControlValidated, AddressOf AppControlValidated

    Dim bConnected = ConnectToReader()
    ' Without a connected reader Locate stays off, since TagLocationing.Perform would throw.
    If Not bConnected Then TagStatusLabel.Text = "Reader not connected"
    LocateButton.Enabled = bConnected AndAlso m_FormValidator.AllControlsAreValid()
    CreateAudioController()

    ' A due time of 0 beeps at once, and the 4 second idle beep then runs from load, before any
    ' locating starts.
    m_TagTimeoutTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf CallBackTagTimeout), Nothing, 0, 4000)
    TagProximityBar.Value = 100
    ' This form timer is the tag-lost timeout. ReadNotify disables and re-enables it on every
    ' location report, which restarts the 1500 ms count, so it ticks only after 1.5 seconds
    ' without one.
    TagTimeoutTimer.Interval = 1500
End Sub

Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
    MyBase.OnClosing(e)
    ' Shutdown order is reader, then beep timer, then audio controller.
    DisconnectReader()
    If m_TagTimeoutTimer IsNot Nothing Then
        m_TagTimeoutTimer.Dispose()
    End If
    DestroyAudioController()
End Sub


#Region " Tag Tracking Audio Methods "

Private Function CreateAudioController() As Boolean
    Dim bRet As Boolean = False
    Try
        ' The audio device is made once and reused, but each call makes a new controller from it.
        If (m_AudioDevice Is Nothing) Then
            m_AudioDevice = New Symbol.Audio.Device("OEM", "SND_CLASS_OEM", Symbol.Audio.AudioType.Wave)
        End If
        If (m_AudioDevice IsNot Nothing) Then
            m_AudioController = New Symbol.Audio.Controller(m_AudioDevice)
            bRet = True
        End If
    Catch ex As Exception
        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "CreateAudioController()", ex.Message)
    End Try
    Return bRet
End Function

Private Sub DestroyAudioController()
    If (m_AudioController IsNot Nothing) Then
        m_AudioController.Dispose()
    End If

End Sub

''' <summary>
''' Returns whether the reader ended up connected. A failed Connect throws
''' OperationFailureException, which is swallowed, so the handlers and notify flags below are set
''' only after a successful connect.
''' </summary>
Private Function ConnectToReader() As Boolean
    If (m_reader Is Nothing) Then
        m_reader = New RFIDReader("", 5084, 0)
    End If
    Try
        m_reader.Connect()
        ' Tag data is attached to the read event, and ReadNotify still pulls the tags itself
        ' through GetReadTags.
        m_reader.Events.AttachTagDataWithReadEvent = True
        AddHandler m_reader.Events.ReadNotify, AddressOf m_reader_ReadNotify
        AddHandler m_reader.Events.StatusNotify, AddressOf Events_StatusNotify
        m_reader.Events.NotifyBufferFullWarningEvent = True
        m_reader.Events.NotifyBufferFullEvent = True
        m_reader.Events.NotifyReaderDisconnectEvent = True
        m_reader.Events.NotifyAccessStartEvent = True
        m_reader.Events.NotifyAccessStopEvent = True
        m_reader.Events.NotifyInventoryStartEvent = True
        m_reader.Events.NotifyInventoryStopEvent = True
        m_reader.Events.NotifyReaderExceptionEvent = True

    Catch ex As Symbol.RFID3.OperationFailureException
    End Try

    Return m_reader.IsConnected
End Function

''' <summary>
''' Any exception is swallowed, a null reader included, so closing the form always goes on.
''' </summary>
Private Sub DisconnectReader()
    Try
        If m_reader.IsConnected Then
            m_reader.Disconnect()
        End If
        m_reader.Dispose()
    Catch ex As Exception
    End Try
End Sub


#End Region


#Region " Form Validator Methods "

Private Sub AppControlValidated(ByVal c As System.Windows.Forms.Control, ByVal bValid As Boolean)
    ' Only a serial that passes the SerialNumber regex is stored, so m_LastSerialNumber keeps the
    ' last valid entry.
    If m_FormValidator.IsControlValid(SerialTextBox) Then
        m_LastSerialNumber = SerialTextBox.Text
    End If
    ' Locate is enabled only while every validated control passes and the reader is connected.
    LocateButton.Enabled = m_FormValidator.AllControlsAreValid() AndAlso m_reader IsNot Nothing AndAlso m_reader.IsConnected
End Sub

#End Region


#Region "GUI and Control Events"


Private Sub btnLocate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LocateButton.Click

    ' m_IsLocating is the toggle. False means the button starts locating and True means it stops.
    ' It is set only after Perform returns.
    If Not m_IsLocating Then
        ' ok, here we go, show the tag status
        TagStatusLabel.Text = "Locating Spa..."
        ' Forces a repaint before the lookup call, which runs on the UI thread and blocks painting
        ' until it returns.
        TagStatusLabel.Refresh()

        Dim lookupReply As RenleTro.GalaxyTrack.IxreLia.Core.TagLookupReply = Nothing

        ' Fills lookupReply by reference. The false branch reads ErrMsg from it.
        If m_CoreController.LookupEPCDataBySerialNumber(SerialTextBox.Text, lookupReply) Then


            Dim spaTag = RenleTro.GalaxyTrack.IxreLia.BRIREZO96.TryConvertTagHexToBRIREZO96(lookupReply.EPCData)

            Dim sHexString = spaTag.GetHexString()

            TagStatusLabel.Text = "Locating Spa: " & spaTag.GetDisplayString() & "..."
            LocateButton.Text = "Stop"

            ' Locationing uses antenna 1 alone, with the C1G2 operation qualifier.
            Dim iAnt() As UShort = {1}
            Dim oqs() As Symbol.RFID3.OPERATION_QUALIFER = {Symbol.RFID3.OPERATION_QUALIFER.C1G2_OPERATION}
            Dim antennaSettings = New Symbol.RFID3.AntennaInfo(iAnt, oqs)

            m_reader.Actions.TagLocationing.Perform(sHexString, antennaSettings)
            m_IsLocating = True
        Else
            TagStatusLabel.Text = lookupReply.ErrMsg
            SerialTextBox.SelectAll()
            SerialTextBox.Focus()
        End If
    Else
        TagStatusLabel.Text = Nothing
        ' Stopping puts everything back to the idle state: the bar at 100, the 4 second beep at
        ' once, and a period of -1, so the next location report always reprograms the timer.
        m_reader.Actions.TagLocationing.Stop()
        LocateButton.Text = "Locate"
        m_IsLocating = False
        TagProximityBar.Value = 100
        m_TagTimeoutTimer.Change(0, 4000)
        m_LastBeepPeriod = -1
        SerialTextBox.SelectAll()
        SerialTextBox.Focus()

    End If
End Sub

''' <summary>
''' Turns a scanned payload into a hex-prefixed string of its character bytes, sized to the reader's
''' serial layout.
''' </summary>
Private Function ParseScannerData(ByVal sPayload As String) As String
    ' Payloads of 23 characters or fewer are used whole. Longer ones drop their first two
    ' characters and keep at most the next 23.
    If sPayload.Length > 23 Then
        sPayload = sPayload.Substring(2, Math.Min(23, sPayload.Length - 2))
    End If

    Dim iTotalSize = sPayload.Length
    Const sectionSize = CtsConstants.Values.RFIDSerialSegmentLength
    Const serialSize = CtsConstants.Values.SerialDataLength
    ' Pads with zeros on the left to sectionSize * serialSize characters. The Substring then keeps
    ' the rightmost that many, which trims a payload that is still longer.
    Dim sTempData = sPayload.PadLeft(sectionSize * serialSize, "0"c)
    sTempData = sTempData.Substring(Math.Max(sTempData.Length, 0) - sectionSize * serialSize,
                                    sectionSize * serialSize)
    ' The first character becomes "1" whether it came from padding or from the payload.
    sTempData = "1" & sTempData.Substring(1)

    Dim byteValue() As Byte

    ' Encodes each character as UTF-8 bytes, so ASCII digits give one byte apiece for AsString to
    ' format.
    byteValue = System.Text.Encoding.UTF8.GetBytes(sTempData)
    Return RenleTro.Utility.ArrayEx.AsString(byteValue, "0x", "")

End Function


#End Region



#Region "Call back methods"
''' <summary>
''' Raised on a reader thread. BeginInvoke reposts the call to the UI thread without blocking the
''' reader, and the second pass runs the Else branch, which touches the controls.
''' </summary>
Private Sub m_reader_ReadNotify(ByVal sender As Object, ByVal args As Symbol.RFID3.Events.ReadEventArgs)

    If Me.InvokeRequired Then
        Me.BeginInvoke(New Symbol.RFID3.Events.ReadNotifyHandler(AddressOf m_reader_ReadNotify), New Object() {sender, args})
    Else
        Dim tagData() As Symbol.RFID3.TagData
        ' Pulls at most 100 buffered tags per notification. Tags without location info are
        ' skipped.
        tagData = m_reader.Actions.GetReadTags(100)
        Dim i As Integer

        For i = 0 To tagData.Length - 1

            If (tagData(i).ContainsLocationInfo) Then


                ' Disabling it here and enabling it after the tag is handled restarts the tag-lost
                ' countdown.
                TagTimeoutTimer.Enabled = False

                Dim distance As Short = tagData(i).LocationInfo.RelativeDistance
                Dim beepPeriodSeconds As Integer = 0

                ' The bar shows the raw relative distance, which must lie in the bar's range or
                ' the assignment throws.
                TagProximityBar.Value = distance
                ' Integer division makes the beep period in seconds 8 for a distance of 0 to
                ' 6, e.g. 5 \ 7 = 0 gives 8. Any distance of 7 or more gives 0 or less, e.g. 50 \
                ' 7 = 7 gives -48, and the next check clamps that to 1.
                beepPeriodSeconds = 8 - (distance \ 7) * 8

                ' A relative distance of 0 slows the beep to every 6 seconds instead of using the
                ' computed period. It is cached as 0, which no computed period takes.
                If distance = 0 Then
                    ' Change(0, 6000) is called only on entering this state, so repeated zero
                    ' reports don't restart the beep.
                    If m_LastBeepPeriod <> 0 Then
                        m_LastBeepPeriod = 0
                        m_TagTimeoutTimer.Change(0, 6000)
                    End If
                Else

                    If beepPeriodSeconds < 1 Then
                        beepPeriodSeconds = 1
                    End If

                    ' Change with a due time of 0 beeps at once and restarts the period, so it is
                    ' called only when the period differs. Otherwise every read would restart the
                    ' beep. m_LastBeepPeriod is -1 while the idle period runs.
                    If m_LastBeepPeriod <> beepPeriodSeconds Then
                        m_LastBeepPeriod = beepPeriodSeconds
                        m_TagTimeoutTimer.Change(0, beepPeriodSeconds * 1000)
                    End If

                End If


                TagTimeoutTimer.Enabled = True
            End If
        Next
    End If

End Sub
    ''' <summary>
    ''' Also reposted to the UI thread. Each status type listed is matched, but no case takes any
    ''' action.
    ''' </summary>
    Public Sub Events_StatusNotify(ByVal sender As Object, ByVal args As Symbol.RFID3.Events.StatusEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Symbol.RFID3.Events.StatusNotifyHandler(AddressOf Events_StatusNotify), New Object() {sender, args})
        Else

            Select Case args.StatusEventData.StatusEventType

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ACCESS_START_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ACCESS_STOP_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.ANTENNA_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.BUFFER_FULL_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.BUFFER_FULL_WARNING_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.DISCONNECTION_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.GPI_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.HANDHELD_TRIGGER_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.INVENTORY_START_EVENT

                Case Symbol.RFID3.Events.STATUS_EVENT_TYPE.INVENTORY_STOP_EVENT

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, not the UI thread. It touches no controls, only the audio
    ''' controller.
    ''' </summary>
    Private Sub CallBackTagTimeout(ByVal stateInfo As Object)
        If m_AudioController IsNot Nothing Then
            m_AudioController.PlayWaveFile("Tag_Beep.wav")
        End If
    End Sub

    ''' <summary>
    ''' Fires only when no location report has come in for the 1500 ms interval. It then does the
    ''' same timer, period and bar reset as Stop, but leaves locationing running and the button as
    ''' it is.
    ''' </summary>
    Private Sub tmrTagTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TagTimeoutTimer.Tick
        TagTimeoutTimer.Enabled = False

        m_TagTimeoutTimer.Change(0, 4000)
        m_LastBeepPeriod = -1
        TagProximityBar.Value = 100
    End Sub

#End Region

End Class

End Namespace
