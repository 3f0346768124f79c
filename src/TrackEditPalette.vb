Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Borderless floating strip that lets the owner preview and commit a track style. It never applies
''' changes or closes on its own: every action is reported through events. The owner reads
''' CurrentColor, CurrentWidth, CurrentOpacity and IsAllTracksChosen when those events fire.
''' </summary>
Friend Class TrackEditPalette
    Inherits Form

    'Spinner widths and heights are fixed logical pixels; control padding and
    'margins scale with the device DPI.
    Private Const SwatchWidth As Integer = 30
    Private Const SpinnerWidth As Integer = 58
    Private Const ControlHeight As Integer = 24
    ''' <summary>
    ''' Width range in the track's own units, used both as the spinner limits and to clamp the
    ''' initial width passed to the constructor.
    ''' </summary>
    Private Const MinimumWidth As Decimal = 0.5D
    Private Const MaximumWidth As Decimal = 20D

    Private ReadOnly _swatch As New Panel()
    Private ReadOnly _widthSpinner As New NumericUpDown()
    Private ReadOnly _opacitySpinner As New NumericUpDown()
    Private ReadOnly _allTracksCheckBox As New CheckBox()
    Private ReadOnly _colorDialog As New ColorDialog()
    Private ReadOnly _regularFont As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _boldFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    ''' <summary>
    ''' Set only by CloseByOwner, so OnFormClosing can tell an owner-driven close from a user-driven
    ''' one.
    ''' </summary>
    Private _isClosingByOwner As Boolean

    ''' <summary>
    ''' StyleChanged fires on every spinner edit, checkbox toggle or accepted colour pick, so the
    ''' owner can preview the style live. The other three events only ask the owner to act.
    ''' </summary>
    Friend Event StyleChanged As EventHandler
    Friend Event ApplyRequested As EventHandler
    Friend Event CancelRequested As EventHandler
    Friend Event SaveImportRequested As EventHandler

    Friend ReadOnly Property CurrentColor As Color
        Get
            ' The swatch background is the only store of the chosen colour. It is always opaque,
            ' because the alpha is stripped wherever it is set; opacity travels separately through
            ' CurrentOpacity.
            Return _swatch.BackColor
        End Get
    End Property

    Friend ReadOnly Property CurrentWidth As Single
        Get
            ' Converted from the spinner's Decimal, so it ranges from 0.5 to 20 in steps of 0.5
            ' when changed by the arrows.
            Return CSng(_widthSpinner.Value)
        End Get
    End Property

    Friend ReadOnly Property CurrentOpacity As Integer
        Get
            Return CInt(_opacitySpinner.Value)
        End Get
    End Property

    Friend ReadOnly Property IsAllTracksChosen As Boolean
        Get
            ' Testing Visible as well means the box never reports True when it was hidden because
            ' the owner passed canChooseAllTracks as False.
            Return _allTracksCheckBox.Visible AndAlso _allTracksCheckBox.Checked
        End Get
    End Property

    Friend Sub New(initialColor As Color, initialWidth As Single, initialOpacity As Integer,
                   canChooseAllTracks As Boolean, canSaveImport As Boolean)
        Text = "Edit Track"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' KeyPreview sends Enter and Escape to OnKeyDown even while a spinner has the focus.
        KeyPreview = True
        Font = _regularFont

        BuildControls(initialColor, initialWidth, initialOpacity, canChooseAllTracks, canSaveImport)
    End Sub

    Private Function ScaleForDpi(value As Integer) As Integer
        ' A DeviceDpi of 0 falls back to 96, giving a factor of 1. For example, at 144 DPI a
        ' logical 30 becomes 30 * 144 / 96 = 45 pixels.
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    Private Function NewLabel(text As String, isBold As Boolean) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .UseMnemonic = False,
            .Font = If(isBold, _boldFont, Me.Font),
            .Margin = New Padding(ScaleForDpi(4), ScaleForDpi(6), ScaleForDpi(2), 0)}
    End Function

    Private Function NewButton(text As String, onClick As EventHandler) As Button
        Dim button As New Button() With {
            .Text = text,
            .AutoSize = True,
            .FlatStyle = FlatStyle.System,
            .TabStop = False,
            .Margin = New Padding(ScaleForDpi(2), ScaleForDpi(2), ScaleForDpi(2), ScaleForDpi(2))}
        AddHandler button.Click, onClick
        Return button
    End Function

    Private Sub BuildControls(initialColor As Color, initialWidth As Single, initialOpacity As Integer,
                              canChooseAllTracks As Boolean, canSaveImport As Boolean)
        Dim strip As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(ScaleForDpi(6), ScaleForDpi(4), ScaleForDpi(6), ScaleForDpi(4))}

        strip.Controls.Add(NewLabel("Edit Track", True))

        _swatch.Size = New Size(ScaleForDpi(SwatchWidth), ScaleForDpi(22))
        ' Only R, G and B are copied, so a translucent initial colour shows as fully opaque here.
        _swatch.BackColor = Color.FromArgb(initialColor.R, initialColor.G, initialColor.B)
        _swatch.BorderStyle = BorderStyle.FixedSingle
        _swatch.Cursor = Cursors.Hand
        _swatch.Margin = New Padding(ScaleForDpi(8), ScaleForDpi(5), ScaleForDpi(2), 0)
        AddHandler _swatch.Click, AddressOf OnPickColor
        strip.Controls.Add(_swatch)

        ' A second entry point to the same colour picker as clicking the swatch.
        Dim moreButton As Button = NewButton("…", AddressOf OnPickColor)
        moreButton.AutoSize = False
        moreButton.Size = New Size(ScaleForDpi(28), ScaleForDpi(ControlHeight))
        strip.Controls.Add(moreButton)

        strip.Controls.Add(NewLabel("Width", False))
        _widthSpinner.Minimum = MinimumWidth
        _widthSpinner.Maximum = MaximumWidth
        _widthSpinner.DecimalPlaces = 1
        _widthSpinner.Increment = 0.5D
        ' Clamps the initial width to the spinner range before assigning it, since NumericUpDown
        ' rejects a Value outside Minimum and Maximum. For example, 25 becomes 20 and 0.2 becomes
        ' 0.5.
        _widthSpinner.Value = CDec(Math.Max(CSng(MinimumWidth),
                                  Math.Min(CSng(MaximumWidth), initialWidth)))
        _widthSpinner.Width = ScaleForDpi(SpinnerWidth)
        _widthSpinner.TabStop = False
        _widthSpinner.Margin = New Padding(ScaleForDpi(2), ScaleForDpi(3), ScaleForDpi(6), 0)
        ' The handler is attached after Value is set, so building the form raises no StyleChanged.
        AddHandler _widthSpinner.ValueChanged, AddressOf OnStyleValueChanged
        strip.Controls.Add(_widthSpinner)

        strip.Controls.Add(NewLabel("Opacity", False))
        _opacitySpinner.Minimum = 0D
        _opacitySpinner.Maximum = 100D
        _opacitySpinner.Increment = 5D
        ' The same clamping for opacity: 130 becomes 100 and -5 becomes 0.
        _opacitySpinner.Value = CDec(Math.Max(0, Math.Min(100, initialOpacity)))
        _opacitySpinner.Width = ScaleForDpi(SpinnerWidth)
        _opacitySpinner.TabStop = False
        _opacitySpinner.Margin = New Padding(ScaleForDpi(2), ScaleForDpi(3), ScaleForDpi(6), 0)
        AddHandler _opacitySpinner.ValueChanged, AddressOf OnStyleValueChanged
        strip.Controls.Add(_opacitySpinner)

        If canChooseAllTracks Then
            _allTracksCheckBox.Text = "All tracks of this import"
            _allTracksCheckBox.AutoSize = True
            _allTracksCheckBox.TabStop = False
            _allTracksCheckBox.Margin = New Padding(ScaleForDpi(4), ScaleForDpi(5), ScaleForDpi(6), 0)
            AddHandler _allTracksCheckBox.CheckedChanged, AddressOf OnStyleValueChanged
            strip.Controls.Add(_allTracksCheckBox)
        Else
            ' The box is never added to the strip in this case, and hiding it keeps
            ' IsAllTracksChosen False.
            _allTracksCheckBox.Visible = False
        End If

        ' The buttons only raise events; the owner decides whether to close, through CloseByOwner.
        strip.Controls.Add(NewButton("✓ Apply", Sub(sender As Object, e As EventArgs) RaiseEvent ApplyRequested(Me, EventArgs.Empty)))
        strip.Controls.Add(NewButton("✕ Cancel", Sub(sender As Object, e As EventArgs) RaiseEvent CancelRequested(Me, EventArgs.Empty)))
        If canSaveImport Then
            strip.Controls.Add(NewButton("Save Changes",
                Sub(sender As Object, e As EventArgs) RaiseEvent SaveImportRequested(Me, EventArgs.Empty)))
        End If

        ' The form shrinks to the strip, so its width depends on which optional controls were
        ' added.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' A one-pixel padding keeps the strip inside the frame drawn in OnPaint.
        Padding = New Padding(1)
        strip.Dock = DockStyle.Fill
        Controls.Add(strip)
    End Sub

    Private Sub OnStyleValueChanged(sender As Object, e As EventArgs)
        RaiseEvent StyleChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnPickColor(sender As Object, e As EventArgs)
        ' The dialog opens on the current colour. Cancelling it leaves the swatch unchanged and
        ' raises nothing.
        _colorDialog.Color = _swatch.BackColor
        _colorDialog.FullOpen = True
        If _colorDialog.ShowDialog(Me) = DialogResult.OK Then
            _swatch.BackColor = Color.FromArgb(_colorDialog.Color.R, _colorDialog.Color.G, _colorDialog.Color.B)
            RaiseEvent StyleChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Friend Sub CloseByOwner()
        ' The flag must be set before Close, so that OnFormClosing lets this close through. It is
        ' never cleared.
        _isClosingByOwner = True
        Close()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using borderPen As New Pen(SystemColors.WindowFrame)
            ' With no border style the palette draws its own one-pixel frame. The -1 keeps the
            ' right and bottom lines inside the client area.
            e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1))
        End Using
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Marking the key handled stops further processing. The palette stays open until the
            ' owner closes it.
            e.Handled = True
            RaiseEvent ApplyRequested(Me, EventArgs.Empty)
        ElseIf e.KeyCode = Keys.Escape Then
            e.Handled = True
            RaiseEvent CancelRequested(Me, EventArgs.Empty)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        'The form only closes when the owner allows it (after its own confirmation);
        'a user-initiated close (Alt+F4 and similar) is treated as a Cancel.
        If Not _isClosingByOwner AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            RaiseEvent CancelRequested(Me, EventArgs.Empty)
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The fonts and the dialog are not in the Controls collection, so they are released
            ' here explicitly.
            _colorDialog.Dispose()
            _regularFont.Dispose()
            _boldFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
