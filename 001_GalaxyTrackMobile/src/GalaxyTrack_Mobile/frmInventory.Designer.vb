Namespace GalaxyTrack_Mobile
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInventory
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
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
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.ConfigMenuItem = New System.Windows.Forms.MenuItem
        Me.FinishMenuItem = New System.Windows.Forms.MenuItem
        Me.ReaderStatusLabel = New System.Windows.Forms.Label
        Me.CountLabel = New System.Windows.Forms.Label
        Me.TagListView = New System.Windows.Forms.ListView
        Me.SpaTagColumn = New System.Windows.Forms.ColumnHeader
        Me.LocationColumn = New System.Windows.Forms.ColumnHeader
        Me.LocationLabel = New System.Windows.Forms.Label
        Me.LocationComboBox = New System.Windows.Forms.ComboBox
        Me.LocationWarningLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.ConfigMenuItem)
        Me.MainMenu1.MenuItems.Add(Me.FinishMenuItem)
        '
        'ConfigMenuItem
        '
        Me.ConfigMenuItem.Text = "Config"
        '
        'FinishMenuItem
        '
        Me.FinishMenuItem.Enabled = False
        Me.FinishMenuItem.Text = "Finish"
        '
        'ReaderStatusLabel
        '
        Me.ReaderStatusLabel.BackColor = System.Drawing.Color.Red
        Me.ReaderStatusLabel.Location = New System.Drawing.Point(3, 12)
        Me.ReaderStatusLabel.Name = "lblReaderStatus"
        Me.ReaderStatusLabel.Size = New System.Drawing.Size(16, 16)
        '
        'CountLabel
        '
        Me.CountLabel.Location = New System.Drawing.Point(19, 12)
        Me.CountLabel.Name = "lblCount"
        Me.CountLabel.Size = New System.Drawing.Size(209, 20)
        Me.CountLabel.Text = "0"
        Me.CountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TagListView
        '
        Me.TagListView.Columns.Add(Me.SpaTagColumn)
        Me.TagListView.Columns.Add(Me.LocationColumn)
        Me.TagListView.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular)
        Me.TagListView.FullRowSelect = True
        Me.TagListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.TagListView.Location = New System.Drawing.Point(0, 43)
        Me.TagListView.Name = "lsvTagList"
        Me.TagListView.Size = New System.Drawing.Size(240, 200)
        Me.TagListView.TabIndex = 4
        Me.TagListView.View = System.Windows.Forms.View.Details
        '
        'SpaTagColumn
        '
        Me.SpaTagColumn.Text = "Spa Tag"
        Me.SpaTagColumn.Width = 185
        '
        'LocationColumn
        '
        Me.LocationColumn.Text = "Loc"
        Me.LocationColumn.Width = 70
        '
        'LocationLabel
        '
        Me.LocationLabel.Location = New System.Drawing.Point(3, 248)
        Me.LocationLabel.Name = "Label1"
        Me.LocationLabel.Size = New System.Drawing.Size(58, 20)
        Me.LocationLabel.Text = "Location"
        '
        'LocationComboBox
        '
        Me.LocationComboBox.Location = New System.Drawing.Point(69, 244)
        Me.LocationComboBox.Name = "cboLocation"
        Me.LocationComboBox.Size = New System.Drawing.Size(121, 22)
        Me.LocationComboBox.TabIndex = 6
        '
        'LocationWarningLabel
        '
        Me.LocationWarningLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.LocationWarningLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular)
        Me.LocationWarningLabel.ForeColor = System.Drawing.Color.Black
        Me.LocationWarningLabel.Location = New System.Drawing.Point(2, 73)
        Me.LocationWarningLabel.Name = "lblSelectLocationWarning"
        Me.LocationWarningLabel.Size = New System.Drawing.Size(236, 61)
        Me.LocationWarningLabel.Text = "Select location on lower left to begin inventory."
        Me.LocationWarningLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmInventory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.LocationWarningLabel)
        Me.Controls.Add(Me.LocationComboBox)
        Me.Controls.Add(Me.LocationLabel)
        Me.Controls.Add(Me.TagListView)
        Me.Controls.Add(Me.CountLabel)
        Me.Controls.Add(Me.ReaderStatusLabel)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmInventory"
        Me.Text = "Inventory"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReaderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents CountLabel As System.Windows.Forms.Label
    Friend WithEvents FinishMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents TagListView As System.Windows.Forms.ListView
    Friend WithEvents SpaTagColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ConfigMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents LocationColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents LocationLabel As System.Windows.Forms.Label
    Friend WithEvents LocationComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LocationWarningLabel As System.Windows.Forms.Label
End Class
End Namespace
