Namespace GalaxyTrack_Mobile
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmInitSpaTag
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private MainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInitSpaTag))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.ConfigMenuItem = New System.Windows.Forms.MenuItem
        Me.ScanHintLabel = New System.Windows.Forms.Label
        Me.ScanBarcodePicture = New System.Windows.Forms.PictureBox
        Me.StatusImages = New System.Windows.Forms.ImageList
        Me.WriteTagPicture = New System.Windows.Forms.PictureBox
        Me.HeaderLabel = New System.Windows.Forms.Label
        Me.BarcodeTextBox = New System.Windows.Forms.TextBox
        Me.WriteStatusTextBox = New System.Windows.Forms.TextBox
        Me.ReaderStatusLabel = New System.Windows.Forms.Label
        Me.RescanPicture = New System.Windows.Forms.PictureBox
        Me.LabelClearTimer = New System.Windows.Forms.Timer
        Me.WriteTagButton = New System.Windows.Forms.Button
        Me.HostStatusLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.ConfigMenuItem)
        '
        'ConfigMenuItem
        '
        Me.ConfigMenuItem.Text = "&Configurer"
        '
        'ScanHintLabel
        '
        Me.ScanHintLabel.Location = New System.Drawing.Point(1, 1)
        Me.ScanHintLabel.Name = "ScanHintLabel"
        Me.ScanHintLabel.Size = New System.Drawing.Size(150, 40)
        Me.ScanHintLabel.Text = "Initialiser Étiquette SPA8"
        '
        'ScanBarcodePicture
        '
        Me.ScanBarcodePicture.Location = New System.Drawing.Point(155, 1)
        Me.ScanBarcodePicture.Name = "ScanBarcodePicture"
        Me.ScanBarcodePicture.Size = New System.Drawing.Size(35, 35)
        '
        'StatusImages
        '
        Me.StatusImages.ImageSize = New System.Drawing.Size(32, 32)
        Me.StatusImages.Images.Clear()
        Me.StatusImages.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.StatusImages.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.StatusImages.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        '
        'WriteTagPicture
        '
        Me.WriteTagPicture.Location = New System.Drawing.Point(155, 40)
        Me.WriteTagPicture.Name = "WriteTagPicture"
        Me.WriteTagPicture.Size = New System.Drawing.Size(35, 35)
        '
        'HeaderLabel
        '
        Me.HeaderLabel.Location = New System.Drawing.Point(1, 80)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(150, 40)
        Me.HeaderLabel.Text = "No Civique"
        '
        'BarcodeTextBox
        '
        Me.BarcodeTextBox.Location = New System.Drawing.Point(1, 40)
        Me.BarcodeTextBox.MaxLength = 25
        Me.BarcodeTextBox.Name = "BarcodeTextBox"
        Me.BarcodeTextBox.Size = New System.Drawing.Size(150, 30)
        Me.BarcodeTextBox.TabIndex = 4
        '
        'WriteStatusTextBox
        '
        Me.WriteStatusTextBox.Location = New System.Drawing.Point(1, 120)
        Me.WriteStatusTextBox.Name = "WriteStatusTextBox"
        Me.WriteStatusTextBox.ReadOnly = True
        Me.WriteStatusTextBox.Size = New System.Drawing.Size(150, 30)
        Me.WriteStatusTextBox.TabIndex = 5
        '
        'ReaderStatusLabel
        '
        Me.ReaderStatusLabel.Location = New System.Drawing.Point(1, 149)
        Me.ReaderStatusLabel.Name = "ReaderStatusLabel"
        Me.ReaderStatusLabel.Size = New System.Drawing.Size(150, 40)
        Me.ReaderStatusLabel.Text = "Lecteur"
        Me.ReaderStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RescanPicture
        '
        Me.RescanPicture.Location = New System.Drawing.Point(156, 80)
        Me.RescanPicture.Name = "RescanPicture"
        Me.RescanPicture.Size = New System.Drawing.Size(35, 35)
        '
        'LabelClearTimer
        '
        Me.LabelClearTimer.Interval = 3000
        '
        'WriteTagButton
        '
        Me.WriteTagButton.Enabled = False
        Me.WriteTagButton.Location = New System.Drawing.Point(1, 195)
        Me.WriteTagButton.Name = "WriteTagButton"
        Me.WriteTagButton.Size = New System.Drawing.Size(190, 40)
        Me.WriteTagButton.TabIndex = 7
        Me.WriteTagButton.Text = "Écrire Éti&quette"
        '
        'HostStatusLabel
        '
        Me.HostStatusLabel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.HostStatusLabel.BackColor = System.Drawing.Color.LightPink
        Me.HostStatusLabel.Location = New System.Drawing.Point(1, 241)
        Me.HostStatusLabel.Name = "HostStatusLabel"
        Me.HostStatusLabel.Size = New System.Drawing.Size(238, 20)
        Me.HostStatusLabel.Text = "État de la connexion"
        Me.HostStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmInitSpaTag
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.HostStatusLabel)
        Me.Controls.Add(Me.WriteTagButton)
        Me.Controls.Add(Me.RescanPicture)
        Me.Controls.Add(Me.ReaderStatusLabel)
        Me.Controls.Add(Me.WriteStatusTextBox)
        Me.Controls.Add(Me.BarcodeTextBox)
        Me.Controls.Add(Me.WriteTagPicture)
        Me.Controls.Add(Me.HeaderLabel)
        Me.Controls.Add(Me.ScanBarcodePicture)
        Me.Controls.Add(Me.ScanHintLabel)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmInitSpaTag"
        Me.Text = "frmInitSpaTag"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ScanHintLabel As System.Windows.Forms.Label
    Friend WithEvents ScanBarcodePicture As System.Windows.Forms.PictureBox
    Friend WithEvents StatusImages As System.Windows.Forms.ImageList
    Friend WithEvents WriteTagPicture As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents BarcodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents WriteStatusTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReaderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents RescanPicture As System.Windows.Forms.PictureBox
    Friend WithEvents LabelClearTimer As System.Windows.Forms.Timer
    Friend WithEvents WriteTagButton As System.Windows.Forms.Button
    Friend WithEvents ConfigMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents HostStatusLabel As System.Windows.Forms.Label
End Class
End Namespace
