<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ObjectEdit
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
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.leftIconButton = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.rightIconButton = New System.Windows.Forms.Button()
        Me.Label80 = New System.Windows.Forms.Label()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.ShowNameCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Tnc1CheckBox = New System.Windows.Forms.CheckBox()
        Me.Tnc2CheckBox = New System.Windows.Forms.CheckBox()
        Me.AprsIsCheckBox = New System.Windows.Forms.CheckBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Object name"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(150, 12)
        Me.TextBox1.MaxLength = 9
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(120, 22)
        Me.TextBox1.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Comment"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(150, 42)
        Me.TextBox2.MaxLength = 43
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(260, 22)
        Me.TextBox2.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Beacon every (minutes)"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(190, 72)
        Me.TextBox3.MaxLength = 4
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(60, 22)
        Me.TextBox3.TabIndex = 2
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(12, 125)
        Me.Label25.Name = "Label25"
        Me.Label25.Text = "Object icon"
        '
        'leftIconButton
        '
        Me.leftIconButton.Location = New System.Drawing.Point(150, 108)
        Me.leftIconButton.Name = "leftIconButton"
        Me.leftIconButton.Size = New System.Drawing.Size(28, 50)
        Me.leftIconButton.TabIndex = 3
        Me.leftIconButton.Text = "<"
        Me.leftIconButton.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(184, 108)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 50)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabStop = False
        '
        'rightIconButton
        '
        Me.rightIconButton.Location = New System.Drawing.Point(238, 108)
        Me.rightIconButton.Name = "rightIconButton"
        Me.rightIconButton.Size = New System.Drawing.Size(28, 50)
        Me.rightIconButton.TabIndex = 4
        Me.rightIconButton.Text = ">"
        Me.rightIconButton.UseVisualStyleBackColor = True
        '
        'Label80
        '
        Me.Label80.Location = New System.Drawing.Point(12, 168)
        Me.Label80.Name = "Label80"
        Me.Label80.Size = New System.Drawing.Size(250, 36)
        Me.Label80.Text = "Overlay: Type table + symbol directly in box + Enter key >>"
        '
        'TextBox6
        '
        Me.TextBox6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.TextBox6.Location = New System.Drawing.Point(270, 170)
        Me.TextBox6.MaxLength = 2
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(44, 26)
        Me.TextBox6.TabIndex = 5
        '
        'ShowNameCheckBox
        '
        Me.ShowNameCheckBox.AutoSize = True
        Me.ShowNameCheckBox.Location = New System.Drawing.Point(15, 212)
        Me.ShowNameCheckBox.Name = "ShowNameCheckBox"
        Me.ShowNameCheckBox.TabIndex = 6
        Me.ShowNameCheckBox.Text = "Always show the name on the map"
        Me.ShowNameCheckBox.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 244)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Send on"
        '
        'Tnc1CheckBox
        '
        Me.Tnc1CheckBox.AutoSize = True
        Me.Tnc1CheckBox.Location = New System.Drawing.Point(90, 243)
        Me.Tnc1CheckBox.Name = "Tnc1CheckBox"
        Me.Tnc1CheckBox.TabIndex = 7
        Me.Tnc1CheckBox.Text = "TNC 1"
        Me.Tnc1CheckBox.UseVisualStyleBackColor = True
        '
        'Tnc2CheckBox
        '
        Me.Tnc2CheckBox.AutoSize = True
        Me.Tnc2CheckBox.Location = New System.Drawing.Point(170, 243)
        Me.Tnc2CheckBox.Name = "Tnc2CheckBox"
        Me.Tnc2CheckBox.TabIndex = 8
        Me.Tnc2CheckBox.Text = "TNC 2"
        Me.Tnc2CheckBox.UseVisualStyleBackColor = True
        '
        'AprsIsCheckBox
        '
        Me.AprsIsCheckBox.AutoSize = True
        Me.AprsIsCheckBox.Location = New System.Drawing.Point(250, 243)
        Me.AprsIsCheckBox.Name = "AprsIsCheckBox"
        Me.AprsIsCheckBox.TabIndex = 9
        Me.AprsIsCheckBox.Text = "APRS-IS"
        Me.AprsIsCheckBox.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(240, 280)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(82, 30)
        Me.Button1.TabIndex = 10
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(328, 280)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(82, 30)
        Me.Button2.TabIndex = 11
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ObjectEdit
        '
        Me.CancelButton = Me.Button2
        Me.ClientSize = New System.Drawing.Size(422, 322)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.leftIconButton)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.rightIconButton)
        Me.Controls.Add(Me.Label80)
        Me.Controls.Add(Me.TextBox6)
        Me.Controls.Add(Me.ShowNameCheckBox)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Tnc1CheckBox)
        Me.Controls.Add(Me.Tnc2CheckBox)
        Me.Controls.Add(Me.AprsIsCheckBox)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ObjectEdit"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "APRS Object"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents Label25 As Label
    Friend WithEvents leftIconButton As Button
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents rightIconButton As Button
    Friend WithEvents Label80 As Label
    Friend WithEvents TextBox6 As TextBox
    Friend WithEvents ShowNameCheckBox As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Tnc1CheckBox As CheckBox
    Friend WithEvents Tnc2CheckBox As CheckBox
    Friend WithEvents AprsIsCheckBox As CheckBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
End Class
