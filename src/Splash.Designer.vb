<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Splash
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.StepLabel = New System.Windows.Forms.Label()
        Me.StartupProgressBar = New PinPoint.NewProgressBar()
        Me.SuspendLayout()
        '
        'TitleLabel
        '
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.Location = New System.Drawing.Point(20, 20)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(440, 50)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "PinPoint APRS"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'StepLabel
        '
        Me.StepLabel.Location = New System.Drawing.Point(20, 85)
        Me.StepLabel.Name = "StepLabel"
        Me.StepLabel.Size = New System.Drawing.Size(440, 25)
        Me.StepLabel.TabIndex = 1
        Me.StepLabel.Text = "Starting..."
        '
        'StartupProgressBar
        '
        Me.StartupProgressBar.Location = New System.Drawing.Point(20, 115)
        Me.StartupProgressBar.Maximum = 10
        Me.StartupProgressBar.Name = "StartupProgressBar"
        Me.StartupProgressBar.Size = New System.Drawing.Size(440, 20)
        Me.StartupProgressBar.TabIndex = 2
        '
        'Splash
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(480, 155)
        Me.Controls.Add(Me.StartupProgressBar)
        Me.Controls.Add(Me.StepLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Splash"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PinPoint APRS"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TitleLabel As Label
    Friend WithEvents StepLabel As Label
    Friend WithEvents StartupProgressBar As NewProgressBar
End Class
