Namespace GalaxyTrack_Mobile
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.ConfigMenuItem = New System.Windows.Forms.MenuItem
        Me.CreateSpaTagButton = New System.Windows.Forms.Button
        Me.InventoryButton = New System.Windows.Forms.Button
        Me.HostStatusLabel = New System.Windows.Forms.Label
        Me.LocateSpaButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.ConfigMenuItem)
        '
        'ConfigMenuItem
        '
        Me.ConfigMenuItem.Text = "Settings"
        '
        'CreateSpaTagButton
        '
        Me.CreateSpaTagButton.Location = New System.Drawing.Point(25, 40)
        Me.CreateSpaTagButton.Name = "btnCreateSpaTag"
        Me.CreateSpaTagButton.Size = New System.Drawing.Size(189, 35)
        Me.CreateSpaTagButton.TabIndex = 0
        Me.CreateSpaTagButton.Text = "Initialize Spa Tag"
        '
        'InventoryButton
        '
        Me.InventoryButton.Location = New System.Drawing.Point(25, 81)
        Me.InventoryButton.Name = "btnInventory"
        Me.InventoryButton.Size = New System.Drawing.Size(189, 35)
        Me.InventoryButton.TabIndex = 1
        Me.InventoryButton.Text = "Inventory"
        '
        'HostStatusLabel
        '
        Me.HostStatusLabel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.HostStatusLabel.BackColor = System.Drawing.Color.LightPink
        Me.HostStatusLabel.Location = New System.Drawing.Point(0, 279)
        Me.HostStatusLabel.Name = "lblHostStatus"
        Me.HostStatusLabel.Size = New System.Drawing.Size(240, 20)
        Me.HostStatusLabel.Text = "Host Status"
        Me.HostStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LocateSpaButton
        '
        Me.LocateSpaButton.Enabled = False
        Me.LocateSpaButton.Location = New System.Drawing.Point(25, 122)
        Me.LocateSpaButton.Name = "btnLocateSpa"
        Me.LocateSpaButton.Size = New System.Drawing.Size(189, 35)
        Me.LocateSpaButton.TabIndex = 3
        Me.LocateSpaButton.Text = "Locate Spa"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 300)
        Me.Controls.Add(Me.LocateSpaButton)
        Me.Controls.Add(Me.HostStatusLabel)
        Me.Controls.Add(Me.InventoryButton)
        Me.Controls.Add(Me.CreateSpaTagButton)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Galaxy Track Mobility"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CreateSpaTagButton As System.Windows.Forms.Button
    Private MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents InventoryButton As System.Windows.Forms.Button
    Friend WithEvents HostStatusLabel As System.Windows.Forms.Label
    Friend WithEvents ConfigMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents LocateSpaButton As System.Windows.Forms.Button

End Class
End Namespace
