Imports RenleTro.Logger
Imports Symbol.ResourceCoordination

Imports RenleTro.GalaxyTrack.IxreLia
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports RenleTro.Cfg
Imports App.Persistence

Namespace GalaxyTrack_Mobile
Partial Public Class frmInventory
    Inherits System.Windows.Forms.Form

    ' Reader Stuff.
    Private rfidReader As LLRPControl

    ' Reference to CoreControl
    Private HostControl As CoreControl

    Private InvObsMonitor As InventoryObsMonitor

    ' Reader Stuff.
    Private TriggerConfig As Trigger

    Private isReading As Boolean = False

    Dim AvailableLocations As List(Of String)

    Private CurrentLocationInventory As LocationInventory

    ''' <summary>
    ''' Sixteen flags, one per antenna, indexed 0 to 15. OnLoad replaces this array, and both
    ''' antenna loops read all 16 entries, so the replacement must have at least 16 elements.
    ''' </summary>
    Private InventoryAntennas(15) As Boolean

    Public Sub New(ByVal HostCtrl As CoreControl)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Store reference.
        HostControl = HostCtrl

    End Sub

#Region "    Form Handlers"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Get Available Inventory locations.
        AvailableLocations = PersistenceHelpers.LoadItems()
        SetAvailableLocations(AvailableLocations)

        ' Reader Stuff.
        ' Get trigger for reader #1.
        ' Open digital interfaces, if any.
        TriggerConfig = New Trigger(TriggerDevice.AvailableTriggers(0))

        ' Returning here skips everything below, so the reader is never started and the monitor is
        ' never created.
        If TriggerConfig.IsExclusive Then
            ' Inventory is the exclusive owner of the digital trigger.
            ' Abort.
            AppLogger.LogMsg(LogLevel.Error, "Abort startup. Inventory is exclusive user of scanner #1.")
            Return
        ElseIf TriggerConfig.IsStage2Supported Then
            If TriggerConfig.IsStage2InUse Then
                AppLogger.LogMsg(LogLevel.Info, "Resources currently owned by '{0}'")
            Else
                ' Normal case.
                AppLogger.LogMsg(LogLevel.Info, "Register for stage 2 notifications.")
                ' The trigger handler is only attached in this branch. On any other path, pressing
                ' the trigger starts no reads.
                AddHandler TriggerConfig.Stage2Notify, AddressOf TriggerConfig_Stage2Notify
            End If
        Else
            ' Shared resource, but not enabled.
            ' This probably isn't possible in inventory.
            AppLogger.LogMsg(LogLevel.Info, "Reader shared, stage 2 not enabled. Enable, then restart app.")
        End If

        'Client DLL. Add observation so user can connect if disconnected.
        InvObsMonitor = New InventoryObsMonitor(HostControl)
        InvObsMonitor.Start()

        InventoryAntennas = PersistenceHelpers.StringToBits(SettingsModule.Settings.InventoryAntennaMask)

        ' This must exist before the user can pick a location, because selecting an index above 0
        ' writes CurrentLocation into it.
        CurrentLocationInventory = New LocationInventory()

        CountLabel.Text = "Scan Location."

        ' Index 0 counts as "no location" in the SelectedIndexChanged handler. Setting it here
        ' raises that handler, which shows the warning label and blocks the trigger until the user
        ' picks a real location. This needs at least one loaded location.
        Me.LocationComboBox.SelectedIndex = 0

        'Begin the reader.
        SetReaderSettings()
    End Sub

    ' Any clean-up
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' Reader Stuff.
        If TriggerConfig IsNot Nothing Then
            ' The trigger is released first so no further press can start reads on a reader that
            ' is shutting down.
            TriggerConfig.Dispose()
        End If
        ' Close LLRP reader.
        StopReader()
        If InvObsMonitor IsNot Nothing Then
            InvObsMonitor.Shutdown()
        End If

        isReading = False
    End Sub

    ' This is helper function that creates a new reader and sets the parameters.
    ' This also starts the state model.
    Private Sub SetReaderSettings()
        If Me.rfidReader Is Nothing Then
            Me.rfidReader = New LLRPControl(gsSage96)
        End If
        rfidReader.ClearAntennaConfiguration()

        'Only need to set these as we collapse from 0-15 down to 0-3.
        For I = 0 To 15
            If InventoryAntennas(I) Then
                rfidReader.SetAntennaConfiguration(I + 1, SettingsModule.Settings.InventoryTxPwr, 30)
            End If
        Next
        ' Registration for the connection events.
        AddHandler rfidReader.ConnectionStatusChanged, AddressOf ConnectionStatusChanged

        AddHandler rfidReader.RFIDTagsRead, AddressOf RFIDTagsRead
        AddHandler rfidReader.StatusChange, AddressOf ReaderStatusChange

        ' Force a start (this will also start the state model).
        rfidReader.Start()

    End Sub

    Private Sub StopReader()
        If Me.rfidReader IsNot Nothing Then
            ' This waits up to 2000 ms for the reader to shut down before the event handlers are
            ' removed.
            Me.rfidReader.ShutdownWithWait(2000)
            ' De-registration of Event Handler.
            RemoveHandler rfidReader.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
            RemoveHandler rfidReader.RFIDTagsRead, AddressOf RFIDTagsRead
            RemoveHandler rfidReader.StatusChange, AddressOf ReaderStatusChange
        End If
    End Sub

#End Region

#Region " Locations "
    Private Sub SetAvailableLocations(ByVal locationList As List(Of String))
        ' The list is cleared first so calling this again does not duplicate entries.
        LocationComboBox.Items.Clear()
        Dim Location As String
        For Each Location In locationList
            LocationComboBox.Items.Add(Location)
        Next
    End Sub

#End Region

#Region " Handle incoming trigger events (from TriggerConfig). "
    Private Sub TriggerConfig_Stage2Notify(ByVal sender As Object, ByVal e As TriggerEventArgs)
        'no double clicks
        If LocationWarningLabel.Visible Then
            Return
        End If

        Select Case e.NewState
            Case TriggerState.Pressed
                ' RFIDTagsRead drops every report while this flag is False, so only tags read
                ' while the trigger is held are counted.
                isReading = True
                ConfigMenuItem.Enabled = False
                ReaderStatusLabel.BackColor = System.Drawing.Color.LimeGreen

                ' The trigger state machine is a simple digital on/off switch.
                ' This makes it unsuitable for a toggle inventory mode, because it
                ' would begin in the 'full on' state.
                ' In other words, pushing the trigger would result in one inventory cycle,
                ' and the user would need to release the trigger and push
                ' it again to start the next one, which is unacceptable.
                rfidReader.ClearAntennaConfiguration()

                'Only need to set these as we collapse from 0-15 down to 0-3.
                For I = 0 To 15
                    ' The antenna configuration is rebuilt on every press, so each inventory cycle
                    ' uses the current mask and transmit power.
                    If InventoryAntennas(I) Then
                        rfidReader.SetAntennaConfiguration(I + 1, SettingsModule.Settings.InventoryTxPwr, 30)
                    End If
                Next
                Call rfidReader.StartReadTag(0)
            Case TriggerState.Released

                Call rfidReader.StopReadTag()

                ConfigMenuItem.Enabled = True
                ReaderStatusLabel.BackColor = System.Drawing.Color.DarkGreen
                isReading = False
        End Select
    End Sub
#End Region

#Region " Reader Handlers"
    ' Reader Connection & Status 
    Private Sub ConnectionStatusChanged(ByVal Connected As Boolean)
        Try
            ' Control updates should be do with Invoke.
            If Me.InvokeRequired Then
                Dim myDelegate As New LLRPControl.ConnectionStatusChangedDelegate(AddressOf ConnectionStatusChanged)
                ' The method re-enters itself on the UI thread. BeginInvoke does not wait, so the
                ' reader thread is not blocked by the UI.
                Me.BeginInvoke(myDelegate, Connected)
            Else
                If Connected Then
                    ReaderStatusLabel.BackColor = System.Drawing.Color.DarkGreen
                Else
                    ReaderStatusLabel.BackColor = System.Drawing.Color.Red
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "Exception in ConnectionStatusChanged: {0}", ex.Message)
        End Try
    End Sub

    ' Reader Log Tags
    Private Sub RFIDTagsRead(ByVal sender As Object, ByVal TagList As List(Of LLRPControl.TagActivity))
        Try
            ' Control updates should be do with Invoke.
            If Me.InvokeRequired Then
                Dim myDelegate1 As New LLRPControl.RFIDTagsReadDelegate(AddressOf RFIDTagsRead)
                Me.BeginInvoke(myDelegate1, sender, TagList)
                ' Without this exit, the reader thread would also touch the controls and each
                ' report would be logged twice.
                Exit Sub
            End If

            AppLogger.LogMsg(LogLevel.Debug, "Logging current Tag count {0}", TagList.Count.ToString)

            If TagList IsNot Nothing Then
                ' Reports that arrive after release or after Finish are discarded.
                If TagList.Count > 0 AndAlso isReading Then
                    LogTags(TagList)
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "Exception in RFIDTagsRead: {0}", ex.Message)
        End Try
    End Sub

    ' Status Change
    Private Sub ReaderStatusChange(ByVal Ctrl As LLRPControl, ByVal Status As LLRPControl.CtrlState)
        Try
            ' Control updates should be do with Invoke.
            If Me.InvokeRequired Then
                Dim myDelegate1 As New LLRPControl.StatusChangeDelegate(AddressOf ReaderStatusChange)
                Me.BeginInvoke(myDelegate1, Ctrl, Status)
            Else
                AppLogger.LogMsg(LogLevel.Debug, "Reader Status Changed " & Status.ToString)
                Select Case Status
                    Case LLRPControl.CtrlState.Idle
                        ' Idle will generate periodic tag reports.
                    Case LLRPControl.CtrlState.Faulted
                        ' Faulted state.
                    Case LLRPControl.CtrlState.Stopped
                End Select
            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "Exception occured in ReaderStatusChange: {0}", ex.Message)
        End Try
    End Sub
#End Region

#Region " Utility worker methods "
    ''' <summary>
    ''' Each tag is listed and logged once per location session, keyed by UniqueId. Repeat reads of
    ''' the same tag change nothing. The observation itself records SerialNumber.
    ''' </summary>
    Private Sub LogTags(ByVal TagList As List(Of LLRPControl.TagActivity))
        Dim MSTag As RenleTro.GalaxyTrack.IxreLia.BRIREZO96
        Dim RowIndex As Int32


        For Each oTagReport As LLRPControl.TagActivity In TagList
            MSTag = TryCast(oTagReport.EPCTag, RenleTro.GalaxyTrack.IxreLia.BRIREZO96)
            If MSTag IsNot Nothing Then
                'If we don't have the tag, add to total tag count, log to DB, and add to listview
                If Not (CurrentLocationInventory.TagList.ContainsKey(CStr(MSTag.UniqueId))) Then
                    'Getting something to put in the Location Dictionary
                    Dim oTagLoc As New TagLocation(CurrentLocationInventory.CurrentLocation, MSTag.SerialNumber, oTagReport, 1)

                    'Getting observation ready for database
                    Dim oInvObs As New Core.InventoryObservation(CurrentLocationInventory.InventoryId, _
                                                                MSTag.SerialNumber, _
                                                                CurrentLocationInventory.CurrentLocation, _
                                                                DateTime.Now, 0)

                    ' The observation is sent before the tag is added to TagList. If this call
                    ' throws, the tag is not recorded, so a later read will try again.
                    InvObsMonitor.LogInventoryObservation(oInvObs)

                    'Add to Location Dictionary
                    CurrentLocationInventory.TagList.Add(CStr(MSTag.UniqueId), oTagLoc)

                    'Increment Tag's count in UI
                    CountLabel.Text = CurrentLocationInventory.TagList.Count.ToString

                    'Add to Listview and return the ListViewIndex
                    RowIndex = TagListView.Items.Insert(0, New ListViewItem(New String() {MSTag.GetDisplayString(), oTagLoc.Location})).Index

                    'Which needs to increment all the other ListIndexes by 1.
                    IncrementAllRows()

                    'Set the ListIndex to the current Tag
                    CurrentLocationInventory.TagList(CStr(MSTag.UniqueId)).ListIndex = RowIndex

                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' New rows go in at the top, so every stored row index shifts down by one. The new tag is
    ''' already in TagList when this runs, and its index is then overwritten with the real row. For
    ''' example, with A at row 0, inserting B moves A to 1, and B is set to 0.
    ''' </summary>
    Private Sub IncrementAllRows()
        For Each TagDetail As TagLocation In CurrentLocationInventory.TagList.Values
            TagDetail.ListIndex += 1
        Next
    End Sub


    ''' <summary>
    ''' Finish starts a fresh LocationInventory, so tags counted here can be counted again at the
    ''' next location.
    ''' </summary>
    Private Sub FinishMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FinishMenuItem.Click

        Call rfidReader.StopReadTag()
        ReaderStatusLabel.BackColor = System.Drawing.Color.DarkGreen
        isReading = False
        FinishMenuItem.Enabled = False
        'Loc tracking list resetting each time they finish
        CurrentLocationInventory = New LocationInventory()
        'Start the dropdown at none (0 index), forcing user to reselect correct location
        LocationComboBox.SelectedIndex = 0
        TagListView.Items.Clear()
        CountLabel.Text = "Scan Location."

    End Sub
#End Region

    Private Sub ConfigMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConfigMenuItem.Click

        ' Reader Stuff.
        Dim frm As New frmConfig
        Try
            Dim origContext As String = SettingsModule.Settings.Context
            frm.ShowDialog()
            ' Force a restart for successful login change.
            ' If login has changed, then these two strings will be different.
            If SettingsModule.Settings.Context <> origContext Then
                HostControl.Restart(SettingsModule.Settings.AppId, Licensing.GetDeviceSerial())
            End If
        Finally
            If frm IsNot Nothing Then
                frm.Dispose()
            End If
        End Try
    End Sub

    Private Sub LocationComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocationComboBox.SelectedIndexChanged
        If LocationComboBox.SelectedIndex > 0 Then
            LocationWarningLabel.Visible = False
            FinishMenuItem.Enabled = True
            ' Changing location keeps the current TagList, so tags already seen are not logged
            ' again under the new location until Finish is used.
            CurrentLocationInventory.CurrentLocation = CStr(LocationComboBox.SelectedItem)
        Else
            LocationWarningLabel.Visible = True
        End If
    End Sub
End Class
End Namespace
