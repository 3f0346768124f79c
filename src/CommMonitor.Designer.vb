<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CommMonitor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CommMonitor))
        Me.CommTextBox = New System.Windows.Forms.RichTextBox()
        Me.ShowGPSButton = New System.Windows.Forms.Button()
        Me.ClearDataButton = New System.Windows.Forms.Button()
        Me.SaveDataButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CommTextBox
        '
        Me.CommTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CommTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.CommTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CommTextBox.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommTextBox.HideSelection = False
        Me.CommTextBox.Location = New System.Drawing.Point(1, 62)
        Me.CommTextBox.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CommTextBox.Name = "CommTextBox"
        Me.CommTextBox.ReadOnly = True
        Me.CommTextBox.Size = New System.Drawing.Size(1018, 228)
        Me.CommTextBox.TabIndex = 0
        Me.CommTextBox.Text = ""
        '
        'ShowGPSButton
        '
        Me.ShowGPSButton.Location = New System.Drawing.Point(18, 16)
        Me.ShowGPSButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ShowGPSButton.Name = "ShowGPSButton"
        Me.ShowGPSButton.Size = New System.Drawing.Size(176, 35)
        Me.ShowGPSButton.TabIndex = 1
        Me.ShowGPSButton.Text = "◎  Show GPS Data"
        Me.ShowGPSButton.UseVisualStyleBackColor = True
        '
        'ClearDataButton
        '
        Me.ClearDataButton.Location = New System.Drawing.Point(203, 16)
        Me.ClearDataButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ClearDataButton.Name = "ClearDataButton"
        Me.ClearDataButton.Size = New System.Drawing.Size(145, 35)
        Me.ClearDataButton.TabIndex = 4
        Me.ClearDataButton.Text = "✕  Clear Data"
        Me.ClearDataButton.UseVisualStyleBackColor = True
        '
        'SaveDataButton
        '
        Me.SaveDataButton.Location = New System.Drawing.Point(357, 16)
        Me.SaveDataButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.SaveDataButton.Name = "SaveDataButton"
        Me.SaveDataButton.Size = New System.Drawing.Size(145, 35)
        Me.SaveDataButton.TabIndex = 5
        Me.SaveDataButton.Text = "✎  Save Data"
        Me.SaveDataButton.UseVisualStyleBackColor = True
        '
        'CommMonitor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1023, 292)
        Me.Controls.Add(Me.SaveDataButton)
        Me.Controls.Add(Me.ClearDataButton)
        Me.Controls.Add(Me.ShowGPSButton)
        Me.Controls.Add(Me.CommTextBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "CommMonitor"
        Me.Text = "Communications Monitor"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CommTextBox As RichTextBox
    Friend WithEvents ShowGPSButton As Button
    Friend WithEvents ClearDataButton As Button
    Friend WithEvents SaveDataButton As Button
End Class
