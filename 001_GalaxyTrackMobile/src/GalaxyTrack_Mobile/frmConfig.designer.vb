Namespace GalaxyTrack_Mobile
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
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
    Private mnuMain As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MainMenu()
        Me.Ant1CheckBox = New System.Windows.Forms.CheckBox()
        Me.Ant2CheckBox = New System.Windows.Forms.CheckBox()
        Me.InventoryPowerBox = New System.Windows.Forms.TextBox()
        Me.InventoryPowerLabel = New System.Windows.Forms.Label()
        Me.InitPowerLabel = New System.Windows.Forms.Label()
        Me.InitPowerBox = New System.Windows.Forms.TextBox()
        Me.HostIpLabel = New System.Windows.Forms.Label()
        Me.HostIpBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Ant1CheckBox
        '
        Me.Ant1CheckBox.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Ant1CheckBox.Location = New System.Drawing.Point(20, 20)
        Me.Ant1CheckBox.Name = "cbAnt1"
        Me.Ant1CheckBox.Size = New System.Drawing.Size(200, 20)
        Me.Ant1CheckBox.TabIndex = 0
        Me.Ant1CheckBox.Text = "Antenna 1 Enabled"
        Me.Ant1CheckBox.Visible = False
        '
        'Ant2CheckBox
        '
        Me.Ant2CheckBox.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Ant2CheckBox.Location = New System.Drawing.Point(20, 60)
        Me.Ant2CheckBox.Name = "cbAnt2"
        Me.Ant2CheckBox.Size = New System.Drawing.Size(200, 20)
        Me.Ant2CheckBox.TabIndex = 1
        Me.Ant2CheckBox.Text = "Antenna 2 Enabled"
        Me.Ant2CheckBox.Visible = False
        '
        'InventoryPowerBox
        '
        Me.InventoryPowerBox.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.InventoryPowerBox.Location = New System.Drawing.Point(221, 100)
        Me.InventoryPowerBox.Name = "txtInventoryPower"
        Me.InventoryPowerBox.Size = New System.Drawing.Size(56, 23)
        Me.InventoryPowerBox.TabIndex = 2
        Me.InventoryPowerBox.Text = "300"
        '
        'InventoryPowerLabel
        '
        Me.InventoryPowerLabel.Location = New System.Drawing.Point(19, 100)
        Me.InventoryPowerLabel.Name = "Label1"
        Me.InventoryPowerLabel.Size = New System.Drawing.Size(174, 20)
        Me.InventoryPowerLabel.Text = "RF Power (Inventory, dBm):"
        '
        'InitPowerLabel
        '
        Me.InitPowerLabel.Location = New System.Drawing.Point(19, 140)
        Me.InitPowerLabel.Name = "Label2"
        Me.InitPowerLabel.Size = New System.Drawing.Size(190, 20)
        Me.InitPowerLabel.Text = "RF Power (Initialize, dBm):"
        '
        'InitPowerBox
        '
        Me.InitPowerBox.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.InitPowerBox.Location = New System.Drawing.Point(239, 137)
        Me.InitPowerBox.Name = "txtInitPower"
        Me.InitPowerBox.Size = New System.Drawing.Size(38, 23)
        Me.InitPowerBox.TabIndex = 5
        Me.InitPowerBox.Text = "300"
        '
        'HostIpLabel
        '
        Me.HostIpLabel.Location = New System.Drawing.Point(20, 178)
        Me.HostIpLabel.Name = "Label3"
        Me.HostIpLabel.Size = New System.Drawing.Size(214, 20)
        Me.HostIpLabel.Text = "GalaxyTrack Server IP Address:"
        '
        'HostIpBox
        '
        Me.HostIpBox.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.HostIpBox.Location = New System.Drawing.Point(20, 201)
        Me.HostIpBox.Name = "txtHostIP"
        Me.HostIpBox.Size = New System.Drawing.Size(200, 23)
        Me.HostIpBox.TabIndex = 7
        Me.HostIpBox.Text = "203.0.113.10"
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = False
        Me.ClientSize = New System.Drawing.Size(628, 192)
        Me.Controls.Add(Me.HostIpBox)
        Me.Controls.Add(Me.HostIpLabel)
        Me.Controls.Add(Me.InitPowerLabel)
        Me.Controls.Add(Me.InitPowerBox)
        Me.Controls.Add(Me.InventoryPowerLabel)
        Me.Controls.Add(Me.InventoryPowerBox)
        Me.Controls.Add(Me.Ant2CheckBox)
        Me.Controls.Add(Me.Ant1CheckBox)
        Me.Menu = Me.mnuMain
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.Text = "Config"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Ant1CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Ant2CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents InventoryPowerBox As System.Windows.Forms.TextBox
    Friend WithEvents InventoryPowerLabel As System.Windows.Forms.Label
    Friend WithEvents InitPowerLabel As System.Windows.Forms.Label
    Friend WithEvents InitPowerBox As System.Windows.Forms.TextBox
    Friend WithEvents HostIpLabel As System.Windows.Forms.Label
    Friend WithEvents HostIpBox As System.Windows.Forms.TextBox

End Class
End Namespace
