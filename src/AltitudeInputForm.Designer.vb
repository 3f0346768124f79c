<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AltitudeInputForm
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
        Me.AltitudeUpDown = New System.Windows.Forms.NumericUpDown()
        Me.UnitLabel = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        CType(Me.AltitudeUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Altitude at this position"
        '
        'AltitudeUpDown
        '
        Me.AltitudeUpDown.Location = New System.Drawing.Point(170, 14)
        Me.AltitudeUpDown.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.AltitudeUpDown.Minimum = New Decimal(New Integer() {1500, 0, 0, -2147483648})
        Me.AltitudeUpDown.Name = "AltitudeUpDown"
        Me.AltitudeUpDown.Size = New System.Drawing.Size(90, 22)
        Me.AltitudeUpDown.TabIndex = 0
        '
        'UnitLabel
        '
        Me.UnitLabel.AutoSize = True
        Me.UnitLabel.Location = New System.Drawing.Point(266, 17)
        Me.UnitLabel.Name = "UnitLabel"
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(124, 52)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(82, 30)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Location = New System.Drawing.Point(212, 52)
        Me.CancelDialogButton.Name = "CancelDialogButton"
        Me.CancelDialogButton.Size = New System.Drawing.Size(82, 30)
        Me.CancelDialogButton.TabIndex = 2
        Me.CancelDialogButton.Text = "Cancel"
        Me.CancelDialogButton.UseVisualStyleBackColor = True
        '
        'AltitudeInputForm
        '
        Me.AcceptButton = Me.OKButton
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(306, 94)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.AltitudeUpDown)
        Me.Controls.Add(Me.UnitLabel)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CancelDialogButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AltitudeInputForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Altitude"
        CType(Me.AltitudeUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents AltitudeUpDown As NumericUpDown
    Friend WithEvents UnitLabel As Label
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelDialogButton As Button
End Class
