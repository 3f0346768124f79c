<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BeaconSettingsPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.HeaderLineLeft = New System.Windows.Forms.Label()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.HeaderLineRight = New System.Windows.Forms.Label()
        Me.EnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.UnavailableReasonLabel = New System.Windows.Forms.Label()
        Me.IntervalLabel = New System.Windows.Forms.Label()
        Me.IntervalMinutesTextBox = New System.Windows.Forms.TextBox()
        Me.MinutesLabel = New System.Windows.Forms.Label()
        Me.IntervalSecondsTextBox = New System.Windows.Forms.TextBox()
        Me.SecondsLabel = New System.Windows.Forms.Label()
        Me.SmartBeaconLabel = New System.Windows.Forms.Label()
        Me.DistanceTextBox = New System.Windows.Forms.TextBox()
        Me.DistanceUnitLabel = New System.Windows.Forms.Label()
        Me.HeadingLabel = New System.Windows.Forms.Label()
        Me.HeadingTextBox = New System.Windows.Forms.TextBox()
        Me.DegreesLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'HeaderLineLeft
        '
        Me.HeaderLineLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.HeaderLineLeft.Location = New System.Drawing.Point(0, 9)
        Me.HeaderLineLeft.Name = "HeaderLineLeft"
        Me.HeaderLineLeft.Size = New System.Drawing.Size(39, 3)
        Me.HeaderLineLeft.TabIndex = 0
        '
        'HeaderLabel
        '
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.HeaderLabel.Location = New System.Drawing.Point(48, 0)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(153, 20)
        Me.HeaderLabel.TabIndex = 1
        Me.HeaderLabel.Text = "Position Beaconing"
        '
        'HeaderLineRight
        '
        Me.HeaderLineRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.HeaderLineRight.Location = New System.Drawing.Point(210, 9)
        Me.HeaderLineRight.Name = "HeaderLineRight"
        Me.HeaderLineRight.Size = New System.Drawing.Size(390, 3)
        Me.HeaderLineRight.TabIndex = 2
        '
        'EnabledCheckBox
        '
        Me.EnabledCheckBox.AutoSize = True
        Me.EnabledCheckBox.Location = New System.Drawing.Point(18, 30)
        Me.EnabledCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.EnabledCheckBox.Name = "EnabledCheckBox"
        Me.EnabledCheckBox.Size = New System.Drawing.Size(283, 24)
        Me.EnabledCheckBox.TabIndex = 3
        Me.EnabledCheckBox.Text = "Send position beacons on this TNC"
        Me.EnabledCheckBox.UseVisualStyleBackColor = True
        '
        'UnavailableReasonLabel
        '
        Me.UnavailableReasonLabel.ForeColor = System.Drawing.Color.DimGray
        Me.UnavailableReasonLabel.Location = New System.Drawing.Point(320, 31)
        Me.UnavailableReasonLabel.Name = "UnavailableReasonLabel"
        Me.UnavailableReasonLabel.Size = New System.Drawing.Size(280, 20)
        Me.UnavailableReasonLabel.TabIndex = 4
        '
        'IntervalLabel
        '
        Me.IntervalLabel.AutoSize = True
        Me.IntervalLabel.Location = New System.Drawing.Point(42, 67)
        Me.IntervalLabel.Name = "IntervalLabel"
        Me.IntervalLabel.Size = New System.Drawing.Size(161, 20)
        Me.IntervalLabel.TabIndex = 5
        Me.IntervalLabel.Text = "Beacon at least every"
        '
        'IntervalMinutesTextBox
        '
        Me.IntervalMinutesTextBox.Location = New System.Drawing.Point(215, 64)
        Me.IntervalMinutesTextBox.Name = "IntervalMinutesTextBox"
        Me.IntervalMinutesTextBox.Size = New System.Drawing.Size(55, 26)
        Me.IntervalMinutesTextBox.TabIndex = 6
        '
        'MinutesLabel
        '
        Me.MinutesLabel.AutoSize = True
        Me.MinutesLabel.Location = New System.Drawing.Point(276, 67)
        Me.MinutesLabel.Name = "MinutesLabel"
        Me.MinutesLabel.Size = New System.Drawing.Size(65, 20)
        Me.MinutesLabel.TabIndex = 7
        Me.MinutesLabel.Text = "minutes"
        '
        'IntervalSecondsTextBox
        '
        Me.IntervalSecondsTextBox.Location = New System.Drawing.Point(350, 64)
        Me.IntervalSecondsTextBox.Name = "IntervalSecondsTextBox"
        Me.IntervalSecondsTextBox.Size = New System.Drawing.Size(55, 26)
        Me.IntervalSecondsTextBox.TabIndex = 8
        '
        'SecondsLabel
        '
        Me.SecondsLabel.AutoSize = True
        Me.SecondsLabel.Location = New System.Drawing.Point(411, 67)
        Me.SecondsLabel.Name = "SecondsLabel"
        Me.SecondsLabel.Size = New System.Drawing.Size(69, 20)
        Me.SecondsLabel.TabIndex = 9
        Me.SecondsLabel.Text = "seconds"
        '
        'SmartBeaconLabel
        '
        Me.SmartBeaconLabel.AutoSize = True
        Me.SmartBeaconLabel.Location = New System.Drawing.Point(42, 104)
        Me.SmartBeaconLabel.Name = "SmartBeaconLabel"
        Me.SmartBeaconLabel.Size = New System.Drawing.Size(134, 20)
        Me.SmartBeaconLabel.TabIndex = 10
        Me.SmartBeaconLabel.Text = "Also beacon after"
        '
        'DistanceTextBox
        '
        Me.DistanceTextBox.Location = New System.Drawing.Point(182, 101)
        Me.DistanceTextBox.Name = "DistanceTextBox"
        Me.DistanceTextBox.Size = New System.Drawing.Size(55, 26)
        Me.DistanceTextBox.TabIndex = 11
        '
        'DistanceUnitLabel
        '
        Me.DistanceUnitLabel.AutoSize = True
        Me.DistanceUnitLabel.Location = New System.Drawing.Point(243, 104)
        Me.DistanceUnitLabel.Name = "DistanceUnitLabel"
        Me.DistanceUnitLabel.Size = New System.Drawing.Size(45, 20)
        Me.DistanceUnitLabel.TabIndex = 12
        Me.DistanceUnitLabel.Text = "miles"
        '
        'HeadingLabel
        '
        Me.HeadingLabel.AutoSize = True
        Me.HeadingLabel.Location = New System.Drawing.Point(296, 104)
        Me.HeadingLabel.Name = "HeadingLabel"
        Me.HeadingLabel.Size = New System.Drawing.Size(152, 20)
        Me.HeadingLabel.TabIndex = 13
        Me.HeadingLabel.Text = "or turning more than"
        '
        'HeadingTextBox
        '
        Me.HeadingTextBox.Location = New System.Drawing.Point(463, 101)
        Me.HeadingTextBox.Name = "HeadingTextBox"
        Me.HeadingTextBox.Size = New System.Drawing.Size(55, 26)
        Me.HeadingTextBox.TabIndex = 14
        '
        'DegreesLabel
        '
        Me.DegreesLabel.AutoSize = True
        Me.DegreesLabel.Location = New System.Drawing.Point(524, 104)
        Me.DegreesLabel.Name = "DegreesLabel"
        Me.DegreesLabel.Size = New System.Drawing.Size(67, 20)
        Me.DegreesLabel.TabIndex = 15
        Me.DegreesLabel.Text = "degrees"
        '
        'BeaconSettingsPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.HeaderLineLeft)
        Me.Controls.Add(Me.HeaderLabel)
        Me.Controls.Add(Me.HeaderLineRight)
        Me.Controls.Add(Me.EnabledCheckBox)
        Me.Controls.Add(Me.UnavailableReasonLabel)
        Me.Controls.Add(Me.IntervalLabel)
        Me.Controls.Add(Me.IntervalMinutesTextBox)
        Me.Controls.Add(Me.MinutesLabel)
        Me.Controls.Add(Me.IntervalSecondsTextBox)
        Me.Controls.Add(Me.SecondsLabel)
        Me.Controls.Add(Me.SmartBeaconLabel)
        Me.Controls.Add(Me.DistanceTextBox)
        Me.Controls.Add(Me.DistanceUnitLabel)
        Me.Controls.Add(Me.HeadingLabel)
        Me.Controls.Add(Me.HeadingTextBox)
        Me.Controls.Add(Me.DegreesLabel)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "BeaconSettingsPanel"
        Me.Size = New System.Drawing.Size(600, 135)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents HeaderLineLeft As System.Windows.Forms.Label
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderLineRight As System.Windows.Forms.Label
    Friend WithEvents EnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents UnavailableReasonLabel As System.Windows.Forms.Label
    Friend WithEvents IntervalLabel As System.Windows.Forms.Label
    Friend WithEvents IntervalMinutesTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MinutesLabel As System.Windows.Forms.Label
    Friend WithEvents IntervalSecondsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SecondsLabel As System.Windows.Forms.Label
    Friend WithEvents SmartBeaconLabel As System.Windows.Forms.Label
    Friend WithEvents DistanceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DistanceUnitLabel As System.Windows.Forms.Label
    Friend WithEvents HeadingLabel As System.Windows.Forms.Label
    Friend WithEvents HeadingTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DegreesLabel As System.Windows.Forms.Label
End Class
