''' <summary>
''' A message box that opens centred over its owner window instead of wherever the system places
''' it. It is a small dialog laid out like MessageBox, with the same icons, buttons and results;
''' closing it with the title bar gives Cancel.
''' </summary>
Friend NotInheritable Class CenteredMessageBox
    ''' <summary>
    ''' The private constructor means the type is never instantiated; callers use only the shared
    ''' Show.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Show(owner As IWin32Window, text As String, caption As String,
                                buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        ' CenterParent is used only when the owner is a Control; any other owner, or Nothing, gets
        ' CenterScreen. The form is disposed by the Using block after ShowDialog returns.
        Using dialog As New Form With {
                .Text = caption, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False,
                .MaximizeBox = False, .ShowInTaskbar = False, .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12),
                .StartPosition = If(TypeOf owner Is Control, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)}
            ' Column 0 holds the icon and column 1 the text; row 1 holds the button row spanning
            ' both columns.
            Dim layout As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .RowCount = 2}
            Dim picture As Icon = IconFor(icon)
            If picture IsNot Nothing Then
                layout.Controls.Add(New PictureBox With {.Image = picture.ToBitmap(), .Size = picture.Size, .Margin = New Padding(0, 0, 12, 12)}, 0, 0)
            End If
            ' A MaximumSize of 480 by 0 wraps the text at 480 pixels and lets the height grow;
            ' UseMnemonic False shows an ampersand as itself.
            layout.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(480, 0),
                                                .UseMnemonic = False, .Margin = New Padding(0, 0, 0, 16)}, 1, 0)
            Dim buttonRow As New FlowLayoutPanel With {.AutoSize = True, .Anchor = AnchorStyles.Right, .WrapContents = False}
            For Each result As DialogResult In ResultsFor(buttons)
                ' The caption is the enum name, so the buttons read "OK", "Yes", "Retry" and so
                ' on.
                Dim button As New Button With {.Text = result.ToString(), .DialogResult = result}
                buttonRow.Controls.Add(button)
                ' The first button becomes the Enter button: OK for OKCancel, Yes for YesNo, Abort
                ' for AbortRetryIgnore.
                If dialog.AcceptButton Is Nothing Then dialog.AcceptButton = button
                ' Escape maps to the Cancel button, or to OK for an OK-only box; with YesNo or
                ' AbortRetryIgnore no button answers Escape.
                If result = DialogResult.Cancel OrElse buttons = MessageBoxButtons.OK Then dialog.CancelButton = button
            Next
            layout.Controls.Add(buttonRow, 0, 1)
            layout.SetColumnSpan(buttonRow, 2)
            dialog.Controls.Add(layout)
            Return dialog.ShowDialog(owner)
        End Using
    End Function

    Private Shared Function ResultsFor(buttons As MessageBoxButtons) As DialogResult()
        Select Case buttons
            Case MessageBoxButtons.OKCancel : Return {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore : Return {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case MessageBoxButtons.YesNoCancel : Return {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo : Return {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.RetryCancel : Return {DialogResult.Retry, DialogResult.Cancel}
            ' OK and any value not listed above get a single OK button.
            Case Else : Return {DialogResult.OK}
        End Select
    End Function

    ''' <summary>Hand, Stop and Error share one value, as do Exclamation and Warning, and Asterisk and Information.</summary>
    Private Shared Function IconFor(icon As MessageBoxIcon) As Icon
        ' MessageBoxIcon.None falls to Case Else and returns Nothing, so no picture is added and
        ' column 0 stays empty.
        Select Case icon
            Case MessageBoxIcon.Error : Return SystemIcons.Error
            Case MessageBoxIcon.Question : Return SystemIcons.Question
            Case MessageBoxIcon.Warning : Return SystemIcons.Warning
            Case MessageBoxIcon.Information : Return SystemIcons.Information
            Case Else : Return Nothing
        End Select
    End Function
End Class
