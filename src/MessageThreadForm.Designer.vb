<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MessageThreadForm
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
        components = New System.ComponentModel.Container()
        ThreadView = New MessageThreadView()
        BottomPanel = New TableLayoutPanel()
        SendVia = New AnsrvrSendViaPanel()
        ErrorLabel = New Label()
        MessageTextBox = New TextBox()
        SendButton = New Button()
        CountLabel = New Label()
        DestinationTimer = New Timer(components)
        BlockMenu = New ContextMenuStrip(components)
        BlockMenuItem = New ToolStripMenuItem()
        BottomPanel.SuspendLayout()
        BlockMenu.SuspendLayout()
        SuspendLayout()
        '
        ' ThreadView
        '
        ThreadView.Dock = DockStyle.Fill
        ThreadView.Name = "ThreadView"
        '
        ' BottomPanel
        '
        BottomPanel.AutoSize = True
        BottomPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BottomPanel.BackColor = Color.FromArgb(248, 249, 251)
        BottomPanel.ColumnCount = 2
        BottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        BottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84.0!))
        BottomPanel.Controls.Add(SendVia, 0, 0)
        BottomPanel.Controls.Add(ErrorLabel, 0, 1)
        BottomPanel.Controls.Add(MessageTextBox, 0, 2)
        BottomPanel.Controls.Add(SendButton, 1, 2)
        BottomPanel.Controls.Add(CountLabel, 0, 3)
        BottomPanel.Dock = DockStyle.Bottom
        BottomPanel.Name = "BottomPanel"
        BottomPanel.Padding = New Padding(10, 5, 10, 5)
        BottomPanel.RowCount = 4
        BottomPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        BottomPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        BottomPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0!))
        BottomPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        BottomPanel.SetColumnSpan(SendVia, 2)
        BottomPanel.SetColumnSpan(ErrorLabel, 2)
        BottomPanel.SetColumnSpan(CountLabel, 2)
        '
        ' ErrorLabel
        '
        ErrorLabel.AutoSize = True
        ErrorLabel.ForeColor = Color.Firebrick
        ErrorLabel.Name = "ErrorLabel"
        ErrorLabel.Visible = False
        '
        ' MessageTextBox
        '
        MessageTextBox.Dock = DockStyle.Fill
        MessageTextBox.Font = New Font("Segoe UI", 10.5!)
        MessageTextBox.Name = "MessageTextBox"
        '
        ' SendButton
        '
        SendButton.BackColor = Color.FromArgb(0, 122, 204)
        SendButton.Dock = DockStyle.Fill
        SendButton.FlatAppearance.BorderSize = 0
        SendButton.FlatStyle = FlatStyle.Flat
        SendButton.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        SendButton.ForeColor = Color.White
        SendButton.Name = "SendButton"
        SendButton.Text = "&Send"
        SendButton.UseVisualStyleBackColor = False
        '
        ' CountLabel
        '
        CountLabel.Anchor = AnchorStyles.Right
        CountLabel.AutoSize = True
        CountLabel.ForeColor = Color.DimGray
        CountLabel.Name = "CountLabel"
        '
        ' DestinationTimer
        '
        DestinationTimer.Interval = 2000
        '
        ' BlockMenu
        '
        BlockMenu.Items.AddRange(New ToolStripItem() {BlockMenuItem})
        BlockMenu.Name = "BlockMenu"
        BlockMenuItem.Name = "BlockMenuItem"
        '
        ' MessageThreadForm
        '
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(460, 560)
        Controls.Add(ThreadView)
        Controls.Add(BottomPanel)
        MinimumSize = New Size(340, 320)
        Name = "MessageThreadForm"
        StartPosition = FormStartPosition.WindowsDefaultLocation
        BottomPanel.ResumeLayout(False)
        BottomPanel.PerformLayout()
        BlockMenu.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ThreadView As MessageThreadView
    Friend WithEvents BottomPanel As TableLayoutPanel
    Friend WithEvents SendVia As AnsrvrSendViaPanel
    Friend WithEvents ErrorLabel As Label
    Friend WithEvents MessageTextBox As TextBox
    Friend WithEvents SendButton As Button
    Friend WithEvents CountLabel As Label
    Friend WithEvents DestinationTimer As Timer
    Friend WithEvents BlockMenu As ContextMenuStrip
    Friend WithEvents BlockMenuItem As ToolStripMenuItem
End Class
