Namespace GalaxyTrack_Mobile

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class frmLocate
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Private m_MainMenu As System.Windows.Forms.MainMenu
        Friend WithEvents LocateButton As System.Windows.Forms.Button
        Friend WithEvents SerialTextBox As System.Windows.Forms.TextBox
        Friend WithEvents CaptionLabel As System.Windows.Forms.Label
        Friend WithEvents TagProximityBar As VerticalProgressbar
        Friend WithEvents TagTimeoutTimer As System.Windows.Forms.Timer
        Friend WithEvents TagStatusLabel As System.Windows.Forms.Label

        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overloads Overrides Sub Dispose( _
            ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.m_MainMenu = New System.Windows.Forms.MainMenu
            Me.LocateButton = New System.Windows.Forms.Button
            Me.SerialTextBox = New System.Windows.Forms.TextBox
            Me.CaptionLabel = New System.Windows.Forms.Label
            Me.TagProximityBar = New VerticalProgressbar
            Me.TagTimeoutTimer = New System.Windows.Forms.Timer
            Me.TagStatusLabel = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'LocateButton
            '
            Me.LocateButton.Location = New System.Drawing.Point(216, 112)
            Me.LocateButton.Name = "btnLocate"
            Me.LocateButton.Size = New System.Drawing.Size(24, 20)
            Me.LocateButton.TabIndex = 2
            Me.LocateButton.Text = "Locate"
            '
            'SerialTextBox
            '
            Me.SerialTextBox.Location = New System.Drawing.Point(24, 112)
            Me.SerialTextBox.MaxLength = 25
            Me.SerialTextBox.Name = "txtSpaSerialNumber"
            Me.SerialTextBox.Size = New System.Drawing.Size(184, 21)
            Me.SerialTextBox.TabIndex = 1
            '
            'CaptionLabel
            '
            Me.CaptionLabel.Location = New System.Drawing.Point(24, 96)
            Me.CaptionLabel.Name = "Label1"
            Me.CaptionLabel.Size = New System.Drawing.Size(152, 16)
            Me.CaptionLabel.Text = "Serial Number or Model"
            '
            'TagProximityBar
            '
            Me.TagProximityBar.Location = New System.Drawing.Point(80, 16)
            Me.TagProximityBar.Name = "VerticalProgressbar1"
            Me.TagProximityBar.Size = New System.Drawing.Size(80, 72)
            Me.TagProximityBar.TabIndex = 4
            '
            'TagTimeoutTimer
            '
            Me.TagTimeoutTimer.Interval = 1000
            '
            'TagStatusLabel
            '
            Me.TagStatusLabel.Location = New System.Drawing.Point(24, 144)
            Me.TagStatusLabel.Name = "lblSpaTagStatus"
            Me.TagStatusLabel.Size = New System.Drawing.Size(192, 40)
            Me.TagStatusLabel.Text = "Locating Spa..."
            '
            'frmLocate
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.AutoScroll = True
            Me.ClientSize = New System.Drawing.Size(240, 268)
            Me.Controls.Add(Me.TagStatusLabel)
            Me.Controls.Add(Me.TagProximityBar)
            Me.Controls.Add(Me.CaptionLabel)
            Me.Controls.Add(Me.SerialTextBox)
            Me.Controls.Add(Me.LocateButton)
            Me.Menu = Me.m_MainMenu
            Me.MinimizeBox = False
            Me.Name = "frmLocate"
            Me.Text = "Spa Locate"
            Me.ResumeLayout(False)

        End Sub

    End Class

End Namespace
