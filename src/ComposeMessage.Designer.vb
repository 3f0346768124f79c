<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComposeMessage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ComposeMessage))
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.HeaderTitleLabel = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DestinationsPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.Tnc2RadioButton = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.CharacterCountLabel = New System.Windows.Forms.Label()
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.SendButton = New System.Windows.Forms.Button()
        Me.SaveDraftButton = New System.Windows.Forms.Button()
        Me.CancelMessageButton = New System.Windows.Forms.Button()
        Me.HeaderPanel.SuspendLayout()
        Me.DestinationsPanel.SuspendLayout()
        Me.BottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(28, Byte), Integer), CType(CType(33, Byte), Integer))
        Me.HeaderPanel.Controls.Add(Me.HeaderTitleLabel)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Padding = New System.Windows.Forms.Padding(21, 0, 21, 0)
        Me.HeaderPanel.Size = New System.Drawing.Size(600, 66)
        Me.HeaderPanel.TabIndex = 20
        '
        'HeaderTitleLabel
        '
        Me.HeaderTitleLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderTitleLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderTitleLabel.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderTitleLabel.ForeColor = System.Drawing.Color.White
        Me.HeaderTitleLabel.Location = New System.Drawing.Point(21, 0)
        Me.HeaderTitleLabel.Name = "HeaderTitleLabel"
        Me.HeaderTitleLabel.Size = New System.Drawing.Size(558, 66)
        Me.HeaderTitleLabel.TabIndex = 0
        Me.HeaderTitleLabel.Text = "New Message"
        Me.HeaderTitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label2.Location = New System.Drawing.Point(18, 89)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 28)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "From"
        '
        'TextBox2
        '
        Me.TextBox2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBox2.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.TextBox2.Location = New System.Drawing.Point(135, 86)
        Me.TextBox2.MaxLength = 9
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(190, 34)
        Me.TextBox2.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label3.Location = New System.Drawing.Point(357, 89)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(117, 28)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Message no."
        '
        'TextBox4
        '
        Me.TextBox4.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.TextBox4.Location = New System.Drawing.Point(489, 86)
        Me.TextBox4.MaxLength = 5
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(90, 34)
        Me.TextBox4.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label1.Location = New System.Drawing.Point(18, 137)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(30, 28)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "To"
        '
        'TextBox3
        '
        Me.TextBox3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBox3.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.TextBox3.Location = New System.Drawing.Point(135, 134)
        Me.TextBox3.MaxLength = 9
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(190, 34)
        Me.TextBox3.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label5.Location = New System.Drawing.Point(18, 187)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(83, 28)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Send via"
        '
        'DestinationsPanel
        '
        Me.DestinationsPanel.AutoSize = True
        Me.DestinationsPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.DestinationsPanel.Controls.Add(Me.RadioButton1)
        Me.DestinationsPanel.Controls.Add(Me.Tnc2RadioButton)
        Me.DestinationsPanel.Controls.Add(Me.RadioButton2)
        Me.DestinationsPanel.Location = New System.Drawing.Point(131, 181)
        Me.DestinationsPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.DestinationsPanel.MaximumSize = New System.Drawing.Size(452, 0)
        Me.DestinationsPanel.Name = "DestinationsPanel"
        Me.DestinationsPanel.Size = New System.Drawing.Size(300, 38)
        Me.DestinationsPanel.TabIndex = 3
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.RadioButton1.Location = New System.Drawing.Point(4, 5)
        Me.RadioButton1.Margin = New System.Windows.Forms.Padding(4, 5, 12, 5)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(78, 32)
        Me.RadioButton1.TabIndex = 0
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "TNC 1"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'Tnc2RadioButton
        '
        Me.Tnc2RadioButton.AutoSize = True
        Me.Tnc2RadioButton.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Tnc2RadioButton.Location = New System.Drawing.Point(98, 5)
        Me.Tnc2RadioButton.Margin = New System.Windows.Forms.Padding(4, 5, 12, 5)
        Me.Tnc2RadioButton.Name = "Tnc2RadioButton"
        Me.Tnc2RadioButton.Size = New System.Drawing.Size(78, 32)
        Me.Tnc2RadioButton.TabIndex = 1
        Me.Tnc2RadioButton.Text = "TNC 2"
        Me.Tnc2RadioButton.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.RadioButton2.Location = New System.Drawing.Point(192, 5)
        Me.RadioButton2.Margin = New System.Windows.Forms.Padding(4, 5, 12, 5)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(96, 32)
        Me.RadioButton2.TabIndex = 2
        Me.RadioButton2.Text = "APRS-IS"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'MessageLabel
        '
        Me.MessageLabel.AutoSize = True
        Me.MessageLabel.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.MessageLabel.Location = New System.Drawing.Point(18, 234)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(84, 28)
        Me.MessageLabel.TabIndex = 12
        Me.MessageLabel.Text = "Message"
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.TextBox1.Location = New System.Drawing.Point(21, 266)
        Me.TextBox1.MaxLength = 67
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(558, 105)
        Me.TextBox1.TabIndex = 4
        '
        'CharacterCountLabel
        '
        Me.CharacterCountLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.CharacterCountLabel.ForeColor = System.Drawing.Color.DimGray
        Me.CharacterCountLabel.Location = New System.Drawing.Point(279, 375)
        Me.CharacterCountLabel.Name = "CharacterCountLabel"
        Me.CharacterCountLabel.Size = New System.Drawing.Size(300, 27)
        Me.CharacterCountLabel.TabIndex = 13
        Me.CharacterCountLabel.Text = "67 characters left"
        Me.CharacterCountLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'BottomPanel
        '
        Me.BottomPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.BottomPanel.Controls.Add(Me.SendButton)
        Me.BottomPanel.Controls.Add(Me.SaveDraftButton)
        Me.BottomPanel.Controls.Add(Me.CancelMessageButton)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 414)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(600, 69)
        Me.BottomPanel.TabIndex = 21
        '
        'SendButton
        '
        Me.SendButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.SendButton.FlatAppearance.BorderSize = 0
        Me.SendButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(151, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.SendButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SendButton.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.SendButton.ForeColor = System.Drawing.Color.White
        Me.SendButton.Location = New System.Drawing.Point(21, 14)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(150, 42)
        Me.SendButton.TabIndex = 5
        Me.SendButton.Text = "&Send"
        Me.SendButton.UseVisualStyleBackColor = False
        '
        'SaveDraftButton
        '
        Me.SaveDraftButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.SaveDraftButton.FlatAppearance.BorderSize = 0
        Me.SaveDraftButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.SaveDraftButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SaveDraftButton.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.SaveDraftButton.ForeColor = System.Drawing.Color.White
        Me.SaveDraftButton.Location = New System.Drawing.Point(183, 14)
        Me.SaveDraftButton.Name = "SaveDraftButton"
        Me.SaveDraftButton.Size = New System.Drawing.Size(150, 42)
        Me.SaveDraftButton.TabIndex = 6
        Me.SaveDraftButton.Text = "Save &Draft"
        Me.SaveDraftButton.UseVisualStyleBackColor = False
        '
        'CancelMessageButton
        '
        Me.CancelMessageButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelMessageButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.CancelMessageButton.FlatAppearance.BorderSize = 0
        Me.CancelMessageButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.CancelMessageButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelMessageButton.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.CancelMessageButton.ForeColor = System.Drawing.Color.White
        Me.CancelMessageButton.Location = New System.Drawing.Point(429, 14)
        Me.CancelMessageButton.Name = "CancelMessageButton"
        Me.CancelMessageButton.Size = New System.Drawing.Size(150, 42)
        Me.CancelMessageButton.TabIndex = 7
        Me.CancelMessageButton.Text = "Cancel"
        Me.CancelMessageButton.UseVisualStyleBackColor = False
        '
        'ComposeMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(600, 483)
        Me.Controls.Add(Me.CharacterCountLabel)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.DestinationsPanel)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ComposeMessage"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Message"
        Me.HeaderPanel.ResumeLayout(False)
        Me.DestinationsPanel.ResumeLayout(False)
        Me.DestinationsPanel.PerformLayout()
        Me.BottomPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderPanel As Panel
    Friend WithEvents HeaderTitleLabel As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents DestinationsPanel As FlowLayoutPanel
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents Tnc2RadioButton As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents MessageLabel As Label
    Friend WithEvents CharacterCountLabel As Label
    Friend WithEvents BottomPanel As Panel
    Friend WithEvents SendButton As Button
    Friend WithEvents SaveDraftButton As Button
    Friend WithEvents CancelMessageButton As Button
End Class
