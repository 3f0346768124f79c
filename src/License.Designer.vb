<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class License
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
        Me.AgreementTextBox = New System.Windows.Forms.TextBox()
        Me.AcceptLicenseButton = New System.Windows.Forms.Button()
        Me.DeclineLicenseButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'AgreementTextBox
        '
        Me.AgreementTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AgreementTextBox.Location = New System.Drawing.Point(12, 12)
        Me.AgreementTextBox.Multiline = True
        Me.AgreementTextBox.Name = "AgreementTextBox"
        Me.AgreementTextBox.ReadOnly = True
        Me.AgreementTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.AgreementTextBox.Size = New System.Drawing.Size(596, 380)
        Me.AgreementTextBox.TabIndex = 2
        '
        'AcceptLicenseButton
        '
        Me.AcceptLicenseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AcceptLicenseButton.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.AcceptLicenseButton.Location = New System.Drawing.Point(362, 404)
        Me.AcceptLicenseButton.Name = "AcceptLicenseButton"
        Me.AcceptLicenseButton.Size = New System.Drawing.Size(120, 32)
        Me.AcceptLicenseButton.TabIndex = 0
        Me.AcceptLicenseButton.Text = "I Accept"
        Me.AcceptLicenseButton.UseVisualStyleBackColor = True
        '
        'DeclineLicenseButton
        '
        Me.DeclineLicenseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeclineLicenseButton.DialogResult = System.Windows.Forms.DialogResult.No
        Me.DeclineLicenseButton.Location = New System.Drawing.Point(488, 404)
        Me.DeclineLicenseButton.Name = "DeclineLicenseButton"
        Me.DeclineLicenseButton.Size = New System.Drawing.Size(120, 32)
        Me.DeclineLicenseButton.TabIndex = 1
        Me.DeclineLicenseButton.Text = "I Decline"
        Me.DeclineLicenseButton.UseVisualStyleBackColor = True
        '
        'License
        '
        Me.CancelButton = Me.DeclineLicenseButton
        Me.ClientSize = New System.Drawing.Size(620, 448)
        Me.Controls.Add(Me.DeclineLicenseButton)
        Me.Controls.Add(Me.AcceptLicenseButton)
        Me.Controls.Add(Me.AgreementTextBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "License"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PinPoint APRS License Agreement"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents AgreementTextBox As TextBox
    Friend WithEvents AcceptLicenseButton As Button
    Friend WithEvents DeclineLicenseButton As Button
End Class
