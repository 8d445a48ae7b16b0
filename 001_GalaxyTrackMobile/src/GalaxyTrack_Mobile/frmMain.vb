' The main window starts the application and keeps a status label in step with a single
' CoreControl. The shared constructor registers BRIREZO96Factory before the form is first used,
' and Main runs the default form instance. OnLoad sets up logging and checks the license, then
' starts coreCtl and subscribes to four of its events. Every event is marshalled to the UI thread
' and ends in ManageDisplay. The buttons open modal dialogs that share the same coreCtl, and
' closing the form shuts coreCtl down and detaches the handlers.
Imports RenleTro
Imports RenleTro.GalaxyTrack.IxreLia
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports App.Persistence

Namespace GalaxyTrack_Mobile
Public Class frmMain

    Private coreCtl As CoreControl

    ''' <summary>
    ''' Runs once, before Main or any instance touches frmMain, so the registration is in place
    ''' before CoreControl is created.
    ''' </summary>
    Shared Sub New()
        BRIREZO96Factory.Register()
    End Sub

    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.frmMain)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Clear runs before any Add, so only the loggers registered below receive output.
        SettingsModule.Settings.EnableWlan()
        Logger.AppLogger.Clear()

        If Debugger.IsAttached Then
            Logger.AppLogger.Add(New Logger.DebugLogger(Logger.LogLevel.Info))
        End If

        ' The file logger is always added; the debug logger above is added only when a debugger is
        ' attached.
        Logger.AppLogger.Add(New Logger.FileLogger(Logger.LogLevel.Info, PathHolder.AppPaths.PersistentAppDataDirectory, "GalaxyTrack.log"))

        ' If the first check fails, the license file is saved and checked once more. A second
        ' failure closes the form before StartCoreControl, so coreCtl stays Nothing and
        ' StopCoreControl skips the shutdown.
        If Not Licensing.CheckLicense() Then
            Licensing.SaveLicenseFile()
            If Not Licensing.CheckLicense() Then
                Dim msgResult As DialogResult = MessageBox.Show("No valid license was found.  The software will now exit.", "Missing License", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Me.Close()
                Exit Sub
            End If
        End If

        StartCoreControl()

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        StopCoreControl()

    End Sub

    Private Sub StartCoreControl()

        ' An existing instance is reused, but each call adds the handlers again, so every call
        ' must be paired with StopCoreControl.
        If coreCtl Is Nothing Then
            coreCtl = New CoreControl(SettingsModule.Settings.HostAppId, Licensing.GetDeviceSerial())
        End If

        '* Wire in the UI logic here
        AddHandler coreCtl.ConnectionStatusChanged, AddressOf TRAN_OnOnlineStatusChanged
        AddHandler coreCtl.AuthenticationChanged, AddressOf TRAN_OnAuthChanged
        AddHandler coreCtl.TagObservationSent, AddressOf TRAN_OnTagSent
        AddHandler coreCtl.TagObservationStored, AddressOf TRAN_OnTagCountChanged

        coreCtl.SetStationStatus(False, True, False)
        coreCtl.Start()

    End Sub

    Private Sub StopCoreControl()

        If coreCtl IsNot Nothing Then

            ' The handlers are detached only after the shutdown wait returns.
            coreCtl.ShutdownWithWait()

            '* Remove UI logic event handlers, such that the UI components can be reclaimed
            RemoveHandler coreCtl.ConnectionStatusChanged, AddressOf TRAN_OnOnlineStatusChanged
            RemoveHandler coreCtl.AuthenticationChanged, AddressOf TRAN_OnAuthChanged
            RemoveHandler coreCtl.TagObservationSent, AddressOf TRAN_OnTagSent
            RemoveHandler coreCtl.TagObservationStored, AddressOf TRAN_OnTagCountChanged

        End If

        ' Dialogs opened after this point receive Nothing.
        coreCtl = Nothing

    End Sub

    ''' <summary>
    ''' Each dialog shares coreCtl, and Using disposes the dialog once its modal loop ends.
    ''' </summary>
    Private Sub btnCreateSpaTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CreateSpaTagButton.Click
        Using dlg As New frmInitSpaTag(coreCtl)
            dlg.ShowDialog()
        End Using
    End Sub

    Private Sub btnInventory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InventoryButton.Click
        Using dlg As New frmInventory(coreCtl)
            dlg.ShowDialog()
        End Using
    End Sub

    Private Sub btnLocateSpa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LocateSpaButton.Click
        Using dlg As New frmLocate(coreCtl)
            dlg.ShowDialog()
        End Using
    End Sub

    Private Sub mnuConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfigMenuItem.Click
        ' Unlike the other dialogs, this one is not given coreCtl.
        Using dlg As New frmConfig()
            dlg.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Events may arrive off the UI thread. BeginInvoke re-posts this same handler with its
    ''' arguments without blocking the raising thread. Since the arguments are ignored,
    ''' ManageDisplay reads the current state from coreCtl instead.
    ''' </summary>
    Private Sub TRAN_OnOnlineStatusChanged(ByVal sender As Object, ByVal isOnline As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New CoreControl.ConnectionStatusChangedDelegate(AddressOf TRAN_OnOnlineStatusChanged), New Object() {sender, isOnline})
        Else
            ManageDisplay()
        End If
    End Sub

    Private Sub TRAN_OnAuthChanged(ByVal sender As Object, ByVal ar As CoreAuthResponse)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New CoreControl.AuthenticationChangedDelegate(AddressOf TRAN_OnAuthChanged), New Object() {sender, ar})
        Else
            ManageDisplay()
        End If
    End Sub

    Private Sub TRAN_OnTagSent(ByVal sender As Object, ByVal tagCount As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New CoreControl.TagObservationSentDelegate(AddressOf TRAN_OnTagSent), New Object() {sender, tagCount})
        Else
            ManageDisplay()
        End If
    End Sub

    Private Sub TRAN_OnTagCountChanged(ByVal sender As Object, ByVal tagCount As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New CoreControl.TagObservationStoredDelegate(AddressOf TRAN_OnTagCountChanged), New Object() {sender, tagCount})
        Else
            ManageDisplay()
        End If
    End Sub

    Private Sub ManageDisplay()

        '* Check whether the core is authorized
        Dim isOnline As Boolean = True
        Dim statusText As String
        Dim tagCount As Integer = 0

        ' Without coreCtl, the initial values above are used: isOnline True and tagCount 0.
        If coreCtl IsNot Nothing Then
            isOnline = coreCtl.IsAuthorized()
            tagCount = coreCtl.TagObservationCount
        End If

        ' For example, if the core is authorized with 3 stored observations, the label reads "Core
        ' Authorized - 3 buffered". With 0 observations, the suffix is omitted.
        statusText = String.Format("Core {0}", If(isOnline, "Authorized", "Unauthorized"))

        If tagCount > 0 Then
            statusText = statusText & String.Format(" - {0} buffered", tagCount)
        End If

        '* Update the UI
        HostStatusLabel.Text = statusText
        HostStatusLabel.ForeColor = If(isOnline, Color.Black, Color.White)
        HostStatusLabel.BackColor = If(isOnline, Color.LimeGreen, Color.Red)
        ' Only Locate depends on authorization; the other buttons stay enabled.
        LocateSpaButton.Enabled = isOnline

    End Sub

End Class
End Namespace
