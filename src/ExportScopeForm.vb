''' <summary>
''' Modal dialog whose DialogResult carries the choice. Yes means export only the user's additions,
''' No means export everything, and Cancel means abort. The buttons' DialogResult values close the
''' form by themselves, so no click handlers are needed.
''' </summary>
Public Class ExportScopeForm
    Inherits Form

    Private Const FormWidth As Integer = 520
    Private Const OuterPadding As Integer = 16

    Public Sub New()

        MyBase.New()

        Text = "Export Tracks and Waypoints"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont

        ' The layout is built after Font is set, so the autosized labels measure their text with
        ' the message-box font.
        BuildLayout()

    End Sub

    ''' <summary>
    ''' Converts a size designed at 96 DPI to the form's current DPI, and falls back to 96 when
    ''' DeviceDpi reports zero. At 144 DPI, for example, 488 becomes 488 * 144 / 96 = 732.
    ''' </summary>
    Private Function ScaleForDpi(value As Integer) As Integer

        Dim currentDpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)

        Return CInt(value * currentDpi / 96.0)

    End Function

    Private Sub BuildLayout()

        ' The text width is the form width minus padding on both sides, 520 - 32 = 488 before
        ' scaling. Each label wraps at this width.
        Dim messageWidth As Integer = ScaleForDpi(FormWidth - (2 * OuterPadding))

        ' A MaximumSize height of 0 leaves the height unlimited, so AutoSize wraps the text at
        ' messageWidth and grows downward.
        Dim mainText As New Label() With {
            .Text = "Some of what is on the map came from imported files. What would you like to export?",
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(messageWidth, 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(10))}

        Dim additionsText As New Label() With {
            .Text =
                "Export My Additions: export only the tracks and waypoints you added. PinPoint APRS will also load this file again at startup when enabled, together with any other imported files.",
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(messageWidth, 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(6))}

        Dim everythingText As New Label() With {
            .Text =
                "Export Everything: export all the tracks, areas and waypoints on the map into one file, previously imported files included, with your edits and deletions. When enabled, PinPoint APRS will auto load only this file at startup (plus anything you import later) to prevent duplication.",
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(messageWidth, 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(14))}

        Dim additionsButton As New Button() With {
            .Text = "Export My Additions",
            .AutoSize = True,
            .DialogResult = DialogResult.Yes}

        Dim everythingButton As New Button() With {
            .Text = "Export Everything",
            .AutoSize = True,
            .DialogResult = DialogResult.No}

        Dim dialogCancelButton As New Button() With {
            .Text = "Cancel",
            .AutoSize = True,
            .DialogResult = DialogResult.Cancel}

        Dim buttonPanel As New FlowLayoutPanel() With {
            .AutoSize = True,
            .WrapContents = False,
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Bottom}
        ' With RightToLeft flow the first control added sits rightmost, so the buttons read
        ' Additions, Everything, Cancel from left to right.
        buttonPanel.Controls.AddRange(New Control() {dialogCancelButton, everythingButton, additionsButton})

        Dim layoutPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(ScaleForDpi(OuterPadding))}

        ' Every row autosizes, so the dialog's height follows however many lines the wrapped text
        ' needs.
        For rowIndex As Integer = 0 To 3

            layoutPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Next

        layoutPanel.Controls.Add(mainText, 0, 0)
        layoutPanel.Controls.Add(additionsText, 0, 1)
        layoutPanel.Controls.Add(everythingText, 0, 2)
        layoutPanel.Controls.Add(buttonPanel, 0, 3)

        AutoSize = True
        ' GrowAndShrink fits the form tightly around the layout and stops the user from resizing
        ' it.
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Controls.Add(layoutPanel)
        ' Enter chooses My Additions and Esc cancels.
        AcceptButton = additionsButton
        CancelButton = dialogCancelButton

    End Sub

End Class
