Imports System.ComponentModel
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTrack.IxreLia
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports RenleTro.Logger
Imports App.Persistence


Namespace GalaxyTrack_Mobile
''' <summary>
''' Address entry screen. Scan or type a 25-character value, write it to a tag through LLRP, then
''' log the write to the host.
''' </summary>
Public Class frmInitSpaTag
    Private m_BarcodeCtrl As BarcodeControl
    Private m_llrpCtrl As LLRPControl
    Private m_TagHostComs As RenleTro.GalaxyTrack.IxreLia.Core.CoreControl
    ''' <summary>
    ''' The form starts at Idle so that the first ChangeScanState(Scanning) in OnLoad is not skipped
    ''' as a no-op.
    ''' </summary>
    Private m_ScanState As ScanState = ScanState.Idle
    Private m_epcAddress As BRIREZO96 = Nothing
    Private m_sTagValue As String = Nothing
    ''' <summary>
    ''' True from the write click until the reader's write response is handled.
    ''' </summary>
    Private m_bWriting As Boolean = False
    ''' <summary>
    ''' Used to perform form validation affirming that a 25-digit address is typed in to the barcode field.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_FormValidator As RenleTro.Windows.Forms.FormValidator

    ''' <summary>
    ''' Used to keep track of our current scanning state, or how our GUI behaves.
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum ScanState
        Idle = 0
        Scanning = 1
        Stopped = 2
    End Enum

    ''' <summary>
    ''' The host controller is shared. This form only attaches and detaches handlers and never
    ''' disposes it.
    ''' </summary>
    Public Sub New(ByVal HostCtrl As RenleTro.GalaxyTrack.IxreLia.Core.CoreControl)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.m_TagHostComs = HostCtrl

    End Sub

#Region "Form Events"

    ''' <summary>
    ''' When our form loads, setup event handlers for form validator, init our barcode scanner, and create an
    ''' LLRP controller.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        Me.ScanBarcodePicture.Image = Me.StatusImages.Images(0)
        Me.RescanPicture.Image = Me.StatusImages.Images(1)

        'initialize and set up to use the form validator
        Me.m_FormValidator = New RenleTro.Windows.Forms.FormValidator
        Me.m_FormValidator.AddCustomRegEx(Me.BarcodeTextBox, PersistenceHelpers.CodePattern, "Must be 25-digit address value", True)
        AddHandler Me.m_FormValidator.ControlValidated, AddressOf m_FormValidator_ControlValidated

        'Add a hook into the core's connection status.
        FormSetup()

        Me.m_BarcodeCtrl = New BarcodeControl()

        If (Not Me.m_BarcodeCtrl.InitBarcode()) Then

            MessageBox.Show("Barcode components failed to initialize, and cannot be used. Active barcode components are not compatible with all devices, and will cause this error if your device is pre-Symbol 85 series. In order to use active barcode functions, press 'OK' to install the missing components. Press 'Cancel' to close this program.", _
                            "Barcode Init Failed", _
                            MessageBoxButtons.OKCancel, _
                            MessageBoxIcon.Exclamation, _
                            MessageBoxDefaultButton.Button2)

            ' Either dialog button leads here. Exit Sub skips the scanner handlers, the LLRP
            ' connection and the scan start.
            Me.Close()

            Exit Sub


        End If

        'set up barcode threads

        AddHandler Me.m_BarcodeCtrl.Barcode2.OnScan, AddressOf Me.m_BarcodeCtrl_OnScan
        ' The scanner is armed only after both handlers are attached and the LLRP link has
        ' started.
        AddHandler Me.m_BarcodeCtrl.Barcode2.OnStatus, AddressOf BarcodeState
        Me.ConnectLLRP()
        ChangeScanState(ScanState.Scanning)

    End Sub

    ''' <summary>
    ''' set all local scanning barcodes and write functionality to OFF.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)

        MyBase.OnClosing(e)

        ' Stopping the timer keeps Tick from writing to controls after closing has begun.
        Me.LabelClearTimer.Enabled = False

        ' m_BarcodeCtrl is only Nothing if OnLoad did not get far enough to create it.
        If Me.m_BarcodeCtrl IsNot Nothing Then
            RemoveHandler Me.m_BarcodeCtrl.Barcode2.OnScan, AddressOf Me.m_BarcodeCtrl_OnScan
            RemoveHandler Me.m_BarcodeCtrl.Barcode2.OnStatus, AddressOf BarcodeState
            Me.m_BarcodeCtrl.TermBarcode()
        End If

        Me.DisconnectLLRP()

        'cleanup host event subscriptions
        FormCleanup()

    End Sub

    ''' <summary>
    ''' Instantiates an LLRP controller and attaches event handlers
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConnectLLRP()


        ' The controller is reused if one exists. Its antenna setup is cleared and reapplied on
        ' every connect.
        If Me.m_llrpCtrl Is Nothing Then

            Me.m_llrpCtrl = New LLRPControl("SpaTag")

        End If
        Me.m_llrpCtrl.ClearAntennaConfiguration()
        Me.m_llrpCtrl.SetAntennaConfiguration(1, SettingsModule.Settings.InitAntennaPower, 33)

        AddHandler Me.m_llrpCtrl.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
        AddHandler Me.m_llrpCtrl.RFIDTagsRead, AddressOf RFIDTag_Reading
        AddHandler Me.m_llrpCtrl.WriteDataResponse, AddressOf WriteDataResponseHandler
        AddHandler Me.m_llrpCtrl.StatusChange, AddressOf ControlStatusChange
        Me.m_llrpCtrl.Start()

    End Sub

    ''' <summary>
    ''' Shuts down our LLRP control event sinks and controllers
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisconnectLLRP()

        'Shutdown any hardware/sockets, etc

        If Not Me.m_llrpCtrl Is Nothing Then

            ' Waits up to 2000 ms for the reader to shut down. The handlers stay attached during
            ' that wait.
            Me.m_llrpCtrl.ShutdownWithWait(2000)

            RemoveHandler Me.m_llrpCtrl.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
            RemoveHandler Me.m_llrpCtrl.RFIDTagsRead, AddressOf RFIDTag_Reading
            RemoveHandler Me.m_llrpCtrl.WriteDataResponse, AddressOf WriteDataResponseHandler
            RemoveHandler Me.m_llrpCtrl.StatusChange, AddressOf ControlStatusChange

        End If

    End Sub

    ''' <summary>
    ''' Refreshes the host status and subscribes to the host controller's events
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FormSetup()
        ' The label is filled before subscribing, so it shows the current host state right away.
        Me.UpdateHostStatus()

        AddHandler m_TagHostComs.ConnectionStatusChanged, AddressOf ConnectStatus_Update
        AddHandler m_TagHostComs.TagObservationSent, AddressOf TagObservationSent
        AddHandler m_TagHostComs.TagObservationStored, AddressOf TagObservationStored

    End Sub

    ''' <summary>
    ''' Unsubscribes form from events
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FormCleanup()

        RemoveHandler Me.m_TagHostComs.ConnectionStatusChanged, AddressOf Me.ConnectStatus_Update
        RemoveHandler Me.m_TagHostComs.TagObservationSent, AddressOf Me.TagObservationSent
        RemoveHandler Me.m_TagHostComs.TagObservationStored, AddressOf Me.TagObservationStored

    End Sub

    ''' <summary>
    ''' enable or disable our write button (called upon a success valuaiton going via the m_Formvalidator)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="bIsValid"></param>
    ''' <remarks></remarks>
    Private Sub m_FormValidator_ControlValidated(ByVal sender As System.Windows.Forms.Control, ByVal bIsValid As Boolean)

        ' Only a valid text replaces m_sTagValue. An invalid edit leaves the previous value.
        If Me.m_FormValidator.IsControlValid(Me.BarcodeTextBox) Then
            Me.m_sTagValue = Me.BarcodeTextBox.Text
        End If

        ' The write button follows overall validity, not just this control.
        Me.WriteTagButton.Enabled = Me.m_FormValidator.AllControlsAreValid()

    End Sub

#End Region 'Form Events

#Region "Scanning"

    ''' <summary>
    ''' Barcode control call back delegate
    ''' </summary>
    ''' <param name="scanDataCollection"></param>
    ''' <remarks></remarks>
    Private Sub m_BarcodeCtrl_OnScan(ByVal scanDataCollection As Symbol.Barcode2.ScanDataCollection)

        Dim scandata As Symbol.Barcode2.ScanData = scanDataCollection.GetFirst

        Dim LogText As String
        Select Case scandata.Result

            Case Symbol.Barcode2.Results.SUCCESS

                AppLogger.LogMsg(LogLevel.Debug, "Barcode scan: {0}", scandata.Text)

                Me.m_sTagValue = scandata.Text
                ' The value is cut to the 25 characters the text box allows. A 30-character scan
                ' keeps its first 25.
                If Me.m_sTagValue.Length > 25 Then
                    Me.m_sTagValue = Me.m_sTagValue.Substring(0, 25)
                End If

                Me.BarcodeTextBox.Text = Me.m_sTagValue

                If Me.m_FormValidator.IsControlValid(Me.BarcodeTextBox) Then

                    'a valid address was scanned: stop scanning and wait for the write
                    ChangeScanState(ScanState.Stopped)

                Else

                    ' An invalid value rearms the scanner, so the worker can scan again without
                    ' tapping Rescan.
                    Me.m_BarcodeCtrl.StartScan()

                End If

            Case Symbol.Barcode2.Results.E_CANCEL

                Me.m_BarcodeCtrl.StartScan()

            Case Symbol.Barcode2.Results.WAIT

                'stay here, it's pending an action

            Case Symbol.Barcode2.Results.E_TIMEOUT

                ' After a timeout the scan is stopped and restarted to rearm the trigger.
                Me.m_BarcodeCtrl.StopScan()

                Me.m_BarcodeCtrl.StartScan()

            Case Else
                LogText = "Barcode scan error:" & scandata.Result.ToString

                ' Only access denied closes the form. Other error results leave the scanner as it
                ' is.
                If scandata.Result = Symbol.Barcode2.Results.E_ACCESSDENIED Then

                    'access denied
                    MessageBox.Show("In the 'Settings->Honeywell' config panel, ensure '2: Active Barcode Reader Settings'->'DCB Data Collection'->'VirtualWedge'->'Data to Applications'->'Disabled' has 'Disabled' checked.", "Barcode Scan Access Denied")

                    Me.Close()

                End If

        End Select

    End Sub

    Private Sub BarcodeState(ByVal sd As Symbol.Barcode2.StatusData)

        Select Case sd.State

            Case Symbol.Barcode2.State.Stopped

            Case Symbol.Barcode2.State.Stopping

            Case Symbol.Barcode2.State.Ready

        End Select
    End Sub

#End Region 'Scanning

#Region "Control Callback"

    ''' <summary>
    ''' Called when the connection to the LLRP reader changes.
    ''' </summary>
    ''' <param name="bConnected"></param>
    ''' <remarks></remarks>
    Private Sub ConnectionStatusChanged(ByVal bConnected As Boolean)

        Try

            If Me.InvokeRequired Then

                Me.BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf ConnectionStatusChanged), bConnected)

                Exit Sub

            End If

            If bConnected Then

                Me.ReaderStatusLabel.Text = "Lecteur connecté"

            Else

                Me.ReaderStatusLabel.Text = "Lecteur n'est pas connecté"

            End If

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Error, "Error in Connection State Change Handler: {0}", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Called when the LLRP reader reports tags read.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RFIDTag_Reading(ByVal ctrl As LLRPControl, ByVal TagReadOb As System.Collections.Generic.List(Of LLRPControl.TagActivity))

        Try

            If InvokeRequired Then

                Me.BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf RFIDTag_Reading), ctrl, TagReadOb)

                Exit Sub

            End If

            ' An empty list throws here. The Catch below logs it.
            AppLogger.LogMsg(LogLevel.Debug, "Tag read: {0}", TagReadOb(0).ToString)

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Error, "Error in RFIDTag_Reading: {0}", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' call back for if the LLRP Control's state changes.
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <param name="state"></param>
    ''' <remarks></remarks>
    Private Sub ControlStatusChange(ByVal ctrl As LLRPControl, ByVal state As LLRPControl.CtrlState)

        Try

            If InvokeRequired Then

                Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf ControlStatusChange), ctrl, state)

                Exit Sub

            End If

            AppLogger.LogMsg(LogLevel.Info, "Control State Changed to " & state.ToString)


            Select Case state

                Case LLRPControl.CtrlState.Idle

                Case LLRPControl.CtrlState.Faulted

                Case LLRPControl.CtrlState.Stopped

            End Select

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Error, "Error in ControlStatus change: {0}", ex.Message)

        End Try

    End Sub

#End Region 'Control Callback

#Region "Write RFID"


    Private Sub WriteDataResponseHandler(ByVal ctrl As LLRPControl, ByVal bIsSuccess As Boolean, ByVal dataWritten As EPCEncoding, ByVal failedMsg As String)

        ' Reader events can arrive off the UI thread. BeginInvoke queues the same call on the UI
        ' thread and returns without waiting.
        If InvokeRequired Then

            BeginInvoke(New LLRPControl.WriteDataResponseDelegate(AddressOf WriteDataResponseHandler), ctrl, bIsSuccess, dataWritten, failedMsg)

        Else


            ' Write responses that arrive when no write is pending are dropped. The flag is set
            ' only in WriteTagButton_Click and is cleared here before the button and menu are
            ' turned back on, so each click is answered once.
            If Not m_bWriting Then

                'No write command is pending: ignore received write data response
                Exit Sub
            Else
                m_bWriting = False

            End If

            ' The write is stopped whether it succeeded or failed.
            m_llrpCtrl.StopWriteTag()

            WriteTagButton.Enabled = True
            Me.ConfigMenuItem.Enabled = True

            If bIsSuccess Then

                ' The interval is 3000 ms. The Tick handler disables the timer, so the labels
                ' clear once, 3 s after success.
                Me.LabelClearTimer.Enabled = True


                Me.WriteStatusTextBox.Text = "Write Successful"

                ' m_epcAddress was built by InitializeEpcAddress when the button was clicked. The
                ' observation must be made before ChangeScanState(Scanning) below, because that
                ' sets m_epcAddress to Nothing.
                Dim observation As New TagObservation(DateTime.Now, m_epcAddress, "", 0, 0, TagObservation.ObservationType.sgtin396)


                observation.DeviceSerialNumber = Licensing.GetDeviceSerial()

                m_TagHostComs.LogTagObservation(observation)

                AppLogger.LogMsg(LogLevel.Info, "Écriture réussie", New Object() {})
                ChangeScanState(ScanState.Scanning)
            Else

                ' On failure the state stays Stopped, so the same address can be written again
                ' with the re-enabled button. The timer is not started, so this text stays until
                ' the next write clears it.
                Me.WriteStatusTextBox.Text = "Write Unsuccessful" & failedMsg

                AppLogger.LogMsg(LogLevel.Error, "Write Unsuccessful: {0}", failedMsg)

            End If

        End If

    End Sub


    Private Sub InitializeEpcAddress()
        ' The address comes from m_sTagValue, either scanned or typed and validated. Date.Now is
        ' taken at write time.
        m_epcAddress = New BRIREZO96(BRIREZO96.FilterValues.Taggant, Date.Now, m_sTagValue)
    End Sub

#End Region 'Write RFID

#Region "Host Communication"

    ''' <summary>
    ''' Listening for connection status changes from the Host Comms controller
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <param name="bConnected"></param>
    ''' <remarks></remarks>
    Private Sub ConnectStatus_Update(ByVal ctrl As Object, ByVal bConnected As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New RenleTro.GalaxyTrack.IxreLia.Core.CoreControl.ConnectionStatusChangedDelegate(AddressOf ConnectStatus_Update), ctrl, bConnected)
        Else
            Me.UpdateHostStatus()
        End If
    End Sub

    ''' <summary>
    ''' Listening for Tag Observation Sent events from the Host Comms controller
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <param name="obCount"></param>
    ''' <remarks></remarks>
    Private Sub TagObservationSent(ByVal ctrl As Object, ByVal obCount As Integer)
        ' obCount is not used. The label reads the count from the controller.
        If Not Me.InvokeRequired Then
            Me.UpdateHostStatus()
        Else
            Me.BeginInvoke(New RenleTro.GalaxyTrack.IxreLia.Core.CoreControl.TagObservationSentDelegate(AddressOf TagObservationSent), ctrl, obCount)
        End If
    End Sub

    ''' <summary>
    ''' Listening for Tag Observation Stored events from the Host Comms controller
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <param name="obCount"></param>
    ''' <remarks></remarks>
    Private Sub TagObservationStored(ByVal ctrl As Object, ByVal obCount As Integer)
        If Not Me.InvokeRequired Then
            Me.UpdateHostStatus()
        Else
            Me.BeginInvoke(New RenleTro.GalaxyTrack.IxreLia.Core.CoreControl.TagObservationStoredDelegate(AddressOf TagObservationStored), ctrl, obCount)
        End If
    End Sub

#End Region 'Host Communication

#Region "Button Clicks"

#Region "Scan State"

    Private Sub ChangeScanState(ByVal newState As ScanState)
        ' Asking for the current state does nothing. A second Scanning request neither restarts
        ' the scanner nor clears the fields.
        If m_ScanState = newState Then
            Exit Sub
        End If

        m_ScanState = newState

        Select Case m_ScanState

            Case ScanState.Scanning
                ' m_BarcodeCtrl must already exist. OnLoad only reaches this after InitBarcode
                ' succeeded.
                m_BarcodeCtrl.StartScan()
                Me.BarcodeTextBox.Text = Nothing
                Me.ScanBarcodePicture.Image = Me.StatusImages.Images(0)
                Me.WriteTagPicture.Image = Nothing
                ' The rescan picture shows only while Stopped, waiting for a write.
                Me.RescanPicture.Visible = False
                m_epcAddress = Nothing
                m_sTagValue = Nothing
                Me.WriteTagButton.Enabled = False

            Case ScanState.Stopped
                m_BarcodeCtrl.StopScan()
                ' The scanner is off while an address waits to be written, so a new scan cannot
                ' replace it.
                Me.RescanPicture.Visible = True
                Me.ScanBarcodePicture.Image = Me.StatusImages.Images(1)
                Me.WriteTagPicture.Image = Me.StatusImages.Images(2)
                Me.WriteTagButton.Enabled = True

            Case ScanState.Idle

        End Select

    End Sub

#End Region

    Private Sub LabelClearTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelClearTimer.Tick
        Me.LabelClearTimer.Enabled = False
        Me.ReaderStatusLabel.Text = Nothing
        Me.WriteStatusTextBox.Text = Nothing

    End Sub

    Private Sub RescanPicture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RescanPicture.Click
        Me.ChangeScanState(ScanState.Scanning)
    End Sub
    Private Sub WriteTagButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteTagButton.Click
        ' The flag is raised before StartWriteTag so that a response arriving quickly is not
        ' dropped by WriteDataResponseHandler.
        m_bWriting = True

        Me.WriteTagButton.Enabled = False
        ' Configuration stays locked until a write response comes back.
        Me.ConfigMenuItem.Enabled = False

        'the code below will handle the writing of the address into the tag itself via the LLRP code.
        Me.WriteStatusTextBox.Text = Nothing
        Me.ReaderStatusLabel.Text = Nothing
        ' m_epcAddress must be built before StartWriteTag, which is passed that address.
        Me.InitializeEpcAddress()
        m_llrpCtrl.ClearAntennaConfiguration()
        ' The antenna is reconfigured before each write, so the current InitAntennaPower setting
        ' is used.
        m_llrpCtrl.SetAntennaConfiguration(1, SettingsModule.Settings.InitAntennaPower, 33)
        Me.m_llrpCtrl.StartWriteTag(1, 2000, m_epcAddress)
    End Sub

    Private Sub ConfigMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConfigMenuItem.Click

        Using frmCfg As New frmConfig

            Dim sOrigLocation As String = SettingsModule.Settings.LocationString

            frmCfg.ShowDialog()

            ' The host link is restarted only when the location string changed in the dialog.
            If SettingsModule.Settings.LocationString <> sOrigLocation Then

                m_TagHostComs.Restart(SettingsModule.Settings.CoreFacility, Licensing.GetDeviceSerial())

            End If

        End Using

    End Sub

#End Region 'Button Clicks

#Region "UI Refresh"

    ''' <summary>
    ''' Updated the host status from calls from the writes on the controller
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateHostStatus()

        Dim bIsConnected As Boolean = False
        Dim sStatus As String
        Dim nObsCount As Integer = 0

        ' With no host controller the label shows not connected and no count.
        If m_TagHostComs IsNot Nothing Then

            bIsConnected = Me.m_TagHostComs.IsConnected
            nObsCount = Me.m_TagHostComs.TagObservationCount

        End If

        sStatus = String.Format("Host Comms: {0}", If(bIsConnected, "Connecté", "Pas connecté"))
        ' The count appears only when above zero, e.g. "Host Comms: Connecté (3)".
        If nObsCount > 0 Then
            sStatus = sStatus & String.Format(" ({0})", nObsCount)
        End If

        Me.HostStatusLabel.Text = sStatus
        ' Black on lime green when connected, white on red otherwise.
        Me.HostStatusLabel.ForeColor = If(bIsConnected, Drawing.Color.Black, Drawing.Color.White)
        Me.HostStatusLabel.BackColor = If(bIsConnected, Drawing.Color.LimeGreen, Drawing.Color.Red)

    End Sub

#End Region 'UI Refresh

End Class
End Namespace
