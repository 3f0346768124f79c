<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NoticeForm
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
        Me.NoticeTextBox = New System.Windows.Forms.TextBox()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'NoticeTextBox
        '
        Me.NoticeTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NoticeTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.NoticeTextBox.Location = New System.Drawing.Point(12, 12)
        Me.NoticeTextBox.Multiline = True
        Me.NoticeTextBox.Name = "NoticeTextBox"
        Me.NoticeTextBox.ReadOnly = True
        Me.NoticeTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.NoticeTextBox.Size = New System.Drawing.Size(596, 392)
        Me.NoticeTextBox.TabIndex = 1
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Location = New System.Drawing.Point(508, 416)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(100, 32)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'NoticeForm
        '
        Me.AcceptButton = Me.OkButton
        Me.CancelButton = Me.OkButton
        Me.ClientSize = New System.Drawing.Size(620, 460)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.NoticeTextBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NoticeForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Notice"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents NoticeTextBox As TextBox
    Friend WithEvents OkButton As Button
End Class
