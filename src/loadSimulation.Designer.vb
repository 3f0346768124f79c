<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class loadSimulation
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
        Me.FileTextBox = New System.Windows.Forms.TextBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LinesUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.DelayUpDown = New System.Windows.Forms.NumericUpDown()
        Me.MuteCheckBox = New System.Windows.Forms.CheckBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        CType(Me.LinesUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DelayUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Simulation file"
        '
        'FileTextBox
        '
        Me.FileTextBox.Location = New System.Drawing.Point(130, 12)
        Me.FileTextBox.Name = "FileTextBox"
        Me.FileTextBox.Size = New System.Drawing.Size(300, 22)
        Me.FileTextBox.TabIndex = 0
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(436, 10)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(36, 26)
        Me.BrowseButton.TabIndex = 1
        Me.BrowseButton.Text = "..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Lines to play (-1 = all)"
        '
        'LinesUpDown
        '
        Me.LinesUpDown.Location = New System.Drawing.Point(200, 46)
        Me.LinesUpDown.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.LinesUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.LinesUpDown.Name = "LinesUpDown"
        Me.LinesUpDown.Size = New System.Drawing.Size(90, 22)
        Me.LinesUpDown.TabIndex = 2
        Me.LinesUpDown.Value = New Decimal(New Integer() {1, 0, 0, -2147483648})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 81)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Delay between lines (ms)"
        '
        'DelayUpDown
        '
        Me.DelayUpDown.Location = New System.Drawing.Point(200, 78)
        Me.DelayUpDown.Maximum = New Decimal(New Integer() {60000, 0, 0, 0})
        Me.DelayUpDown.Name = "DelayUpDown"
        Me.DelayUpDown.Size = New System.Drawing.Size(90, 22)
        Me.DelayUpDown.TabIndex = 3
        '
        'MuteCheckBox
        '
        Me.MuteCheckBox.AutoSize = True
        Me.MuteCheckBox.Location = New System.Drawing.Point(15, 112)
        Me.MuteCheckBox.Name = "MuteCheckBox"
        Me.MuteCheckBox.TabIndex = 4
        Me.MuteCheckBox.Text = "Mute sounds during the simulation"
        Me.MuteCheckBox.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(302, 146)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(82, 30)
        Me.OKButton.TabIndex = 5
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Location = New System.Drawing.Point(390, 146)
        Me.CancelDialogButton.Name = "CancelDialogButton"
        Me.CancelDialogButton.Size = New System.Drawing.Size(82, 30)
        Me.CancelDialogButton.TabIndex = 6
        Me.CancelDialogButton.Text = "Cancel"
        Me.CancelDialogButton.UseVisualStyleBackColor = True
        '
        'loadSimulation
        '
        Me.AcceptButton = Me.OKButton
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(484, 188)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.FileTextBox)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LinesUpDown)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DelayUpDown)
        Me.Controls.Add(Me.MuteCheckBox)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CancelDialogButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "loadSimulation"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Load Simulation"
        CType(Me.LinesUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DelayUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents FileTextBox As TextBox
    Friend WithEvents BrowseButton As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents LinesUpDown As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents DelayUpDown As NumericUpDown
    Friend WithEvents MuteCheckBox As CheckBox
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelDialogButton As Button
End Class
