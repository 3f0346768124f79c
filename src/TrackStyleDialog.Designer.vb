<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TrackStyleDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ColorButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.WidthUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OpacityUpDown = New System.Windows.Forms.NumericUpDown()
        Me.SaveDefaultCheckBox = New System.Windows.Forms.CheckBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        CType(Me.WidthUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.OpacityUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Track colour"
        '
        'ColorButton
        '
        Me.ColorButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ColorButton.Location = New System.Drawing.Point(140, 12)
        Me.ColorButton.Name = "ColorButton"
        Me.ColorButton.Size = New System.Drawing.Size(60, 26)
        Me.ColorButton.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Width (pixels)"
        '
        'WidthUpDown
        '
        Me.WidthUpDown.DecimalPlaces = 1
        Me.WidthUpDown.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.WidthUpDown.Location = New System.Drawing.Point(140, 48)
        Me.WidthUpDown.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.WidthUpDown.Minimum = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.WidthUpDown.Name = "WidthUpDown"
        Me.WidthUpDown.Size = New System.Drawing.Size(60, 22)
        Me.WidthUpDown.TabIndex = 1
        Me.WidthUpDown.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Opacity (%)"
        '
        'OpacityUpDown
        '
        Me.OpacityUpDown.Location = New System.Drawing.Point(140, 80)
        Me.OpacityUpDown.Name = "OpacityUpDown"
        Me.OpacityUpDown.Size = New System.Drawing.Size(60, 22)
        Me.OpacityUpDown.TabIndex = 2
        Me.OpacityUpDown.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'SaveDefaultCheckBox
        '
        Me.SaveDefaultCheckBox.AutoSize = True
        Me.SaveDefaultCheckBox.Location = New System.Drawing.Point(15, 114)
        Me.SaveDefaultCheckBox.Name = "SaveDefaultCheckBox"
        Me.SaveDefaultCheckBox.TabIndex = 3
        Me.SaveDefaultCheckBox.Text = "Use this style for future imports"
        Me.SaveDefaultCheckBox.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(92, 148)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(82, 30)
        Me.OKButton.TabIndex = 4
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Location = New System.Drawing.Point(180, 148)
        Me.CancelDialogButton.Name = "CancelDialogButton"
        Me.CancelDialogButton.Size = New System.Drawing.Size(82, 30)
        Me.CancelDialogButton.TabIndex = 5
        Me.CancelDialogButton.Text = "Cancel"
        Me.CancelDialogButton.UseVisualStyleBackColor = True
        '
        'TrackStyleDialog
        '
        Me.AcceptButton = Me.OKButton
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(274, 190)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ColorButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.WidthUpDown)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.OpacityUpDown)
        Me.Controls.Add(Me.SaveDefaultCheckBox)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CancelDialogButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TrackStyleDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Track Style"
        CType(Me.WidthUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.OpacityUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents ColorButton As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents WidthUpDown As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents OpacityUpDown As NumericUpDown
    Friend WithEvents SaveDefaultCheckBox As CheckBox
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelDialogButton As Button
End Class
