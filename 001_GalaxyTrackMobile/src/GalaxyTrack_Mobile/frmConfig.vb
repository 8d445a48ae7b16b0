' Edits antenna, power-level and host IP settings: values are loaded into the controls when the
' form opens, checked when it closes, and written back only if every check passes. LoadLists
' registers the text boxes with a FormValidator that ValidateForm later queries, so the validator
' must exist before LoadLists runs. If validation fails, the close is cancelled and the settings
' stay unchanged.
Imports App.Persistence
Imports RenleTro.Windows.Forms
Imports System.ComponentModel

Namespace GalaxyTrack_Mobile
Public Class frmConfig

    ''' <summary>
    ''' LoadLists replaces this array with whatever StringToBits returns; only elements 0 and 1 are
    ''' edited, and all other elements go back to the settings unchanged.
    ''' </summary>
    Protected mEnabledAntennas(787) As Boolean
    Private validator As FormValidator

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Created before LoadLists because LoadLists registers controls with it.
        validator = New FormValidator()
        LoadLists()
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        ' A failed check cancels the close, so the user stays on the form with the bad field
        ' focused.
        If ValidateForm() = False Then
            e.Cancel = True
        Else
            SaveLists()
        End If
    End Sub


    Private Sub LoadLists()
        mEnabledAntennas = PersistenceHelpers.StringToBits(SettingsModule.Settings.EnabledAntennas)

        Ant1CheckBox.Checked = mEnabledAntennas(0)
        Ant2CheckBox.Checked = mEnabledAntennas(1)
        validator.AddDouble(InventoryPowerBox, SettingsModule.Settings.PowerLevelInventory, 1000, 0, 0, False, False)
        validator.AddDouble(InitPowerBox, SettingsModule.Settings.PowerLevelInitialize, 1000, 0, 0, False, False)
        validator.AddIPAddress(HostIpBox, SettingsModule.Settings.HostIPAddress)
    End Sub


    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, so only one message is shown and
    ''' only that field gets focus.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        If validator.IsControlValid(InventoryPowerBox) = False Then
            MessageBox.Show("The inventory power level is not valid.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            InventoryPowerBox.SelectAll()
            InventoryPowerBox.Focus()
            Return False
        End If

        If validator.IsControlValid(InitPowerBox) = False Then
            MessageBox.Show("The initialize power level is not valid.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            InitPowerBox.SelectAll()
            InitPowerBox.Focus()
            Return False
        End If

        If validator.IsControlValid(HostIpBox) = False Then
            MessageBox.Show("The server IP address is not valid.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            HostIpBox.SelectAll()
            HostIpBox.Focus()
            Return False
        End If

        ' Rejects the case where both antennas are unchecked.
        If Not (Ant1CheckBox.Checked Or Ant2CheckBox.Checked) Then
            MessageBox.Show("At least one antenna must be enabled.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If

        Return True

    End Function


    Private Sub SaveLists()
        mEnabledAntennas(0) = Ant1CheckBox.Checked
        mEnabledAntennas(1) = Ant2CheckBox.Checked

        'save the array to the config setting
        SettingsModule.Settings.EnabledAntennas = PersistenceHelpers.BitsToString(mEnabledAntennas)
        'save user parameters for reader
        SettingsModule.Settings.PowerLevelInventory = CDbl(InventoryPowerBox.Text)
        ' CDbl does not guard its input; it relies on ValidateForm having already accepted both
        ' power boxes.
        SettingsModule.Settings.PowerLevelInitialize = CDbl(InitPowerBox.Text)
        SettingsModule.Settings.HostIPAddress = HostIpBox.Text

        ' Settings are written to storage only here.
        SettingsModule.Settings.Save()
    End Sub

End Class
End Namespace
