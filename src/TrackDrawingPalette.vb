Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A compact horizontal menu-bar style palette shown while the track-drawing
''' tool is active.  Sits just below the map title bar and gives the user live
''' control over the drawn track's colour, width, and opacity, plus
''' Undo / Finish / Abandon action buttons.
'''
''' Design: all child controls are built programmatically in BuildControls.
''' The form has no title bar (FormBorderStyle.None) and is
''' positioned by the caller so it appears as a thin strip over the map.
''' </summary>
Friend Class TrackDrawingPalette

    ' ══════════════════════════════════════════════════════════════
    ' Layout constants
    ' ══════════════════════════════════════════════════════════════
    Private Const PaletteHeight As Integer = 38
    ''' <summary>
    ''' Controls are 24 px tall at y 7, leaving 7 px above and below inside the 38 px strip.
    ''' </summary>
    Private Const CtrlY As Integer = 7
    Private Const CtrlH As Integer = 24

    Private Const SwatchW As Integer = 30
    Private Const SpinnerW As Integer = 58
    Private Const BtnW As Integer = 68
    Private Const GroupGap As Integer = 10
    Private Const ItemGap As Integer = 4
    Private Const PadX As Integer = 8

    ' ══════════════════════════════════════════════════════════════
    ' Fonts — created once, disposed with the form
    ' ══════════════════════════════════════════════════════════════
    Private ReadOnly _fnt As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _fntTitle As New Font("Segoe UI", 8.5F, FontStyle.Bold)

    ' ══════════════════════════════════════════════════════════════
    ' Colour dialog
    ' ══════════════════════════════════════════════════════════════
    Private ReadOnly _colorDialog As New ColorDialog()

    ' ══════════════════════════════════════════════════════════════
    ' Public events
    ' ══════════════════════════════════════════════════════════════
    Public Event StyleChanged()
    Public Event UndoRequested()
    Public Event FinishRequested()
    Public Event AbandonRequested()

    ''' <summary>
    ''' Set to True immediately before the caller closes the palette after
    ''' handling a finish or abandon event, so that OnFormClosing does not
    ''' raise AbandonRequested a second time.
    ''' </summary>
    Friend _suppressCloseEvent As Boolean = False

    ' ══════════════════════════════════════════════════════════════
    ' Public read-only style values
    ' ══════════════════════════════════════════════════════════════
    Public ReadOnly Property CurrentColor As Color
        Get
            ' The swatch's BackColor is the only place the chosen colour is stored.
            Return _colorSwatch.BackColor
        End Get
    End Property

    Public ReadOnly Property CurrentWidth As Single
        Get
            ' Always within 0.5 to 20 in 0.5 steps, as the spinner limits allow.
            Return CSng(_widthSpinner.Value)
        End Get
    End Property

    ''' <summary>
    ''' Opacity value, 0–100 (integer %).  Caller converts: 0 = transparent,
    ''' 100 = fully opaque (255 alpha), anything between is scaled linearly.
    ''' </summary>
    Public ReadOnly Property CurrentOpacity As Integer
        Get
            ' Always 0 to 100, as the spinner limits allow.
            Return CInt(_opacitySpinner.Value)
        End Get
    End Property

    ' ══════════════════════════════════════════════════════════════
    ' Constructor
    ' ══════════════════════════════════════════════════════════════
    Public Sub New(initialColor As Color, initialWidth As Single, initialOpacity As Integer)
        Text = "Track Drawing"

        ' Borderless – no title bar, sits flush against map edge
        FormBorderStyle = FormBorderStyle.None
        ' The caller sets Location, and any other start position would override it.
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' Child controls inherit this font unless they set their own, as the bold title label
        ' does.
        Font = _fnt
        TopMost = False   ' activated manually so it does not raise the parent window
        ' With key preview, Backspace and Enter reach OnKeyDown before a focused spinner, and
        ' Handled keeps the spinner from also acting on them.
        KeyPreview = True
        BuildControls(initialColor, initialWidth, initialOpacity)
    End Sub

    ''' <summary>
    ''' Prevent the form from being activated when it is shown.
    ''' This stops the Windows focus-switching behavior that causes
    ''' the parent map window to restore from a maximized state.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ' ══════════════════════════════════════════════════════════════
    ' Builder
    ' ══════════════════════════════════════════════════════════════
    Private Sub BuildControls(initialColor As Color,
                               initialWidth As Single,
                               initialOpacity As Integer)
        ' Controls are laid out left to right. x is the next free column and ends up as the
        ' strip's width.
        Dim x As Integer = PadX

        ' ── Section label ────────────────────────────────────────────
        Controls.Add(New Label With {
            .Text = "Track Style",
            .Font = _fntTitle,
            .AutoSize = False,
            .Bounds = New Rectangle(x, CtrlY, 72, CtrlH),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        x += 72 + GroupGap

        ' ── Colour swatch ─────────────────────────────────────────────
        _colorSwatch = New Panel With {
            .Bounds = New Rectangle(x, CtrlY + 1, SwatchW, CtrlH - 2),
            .BackColor = initialColor,
            .Cursor = Cursors.Hand,
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' The swatch and the "…" button open the same colour dialog.
        AddHandler _colorSwatch.Click, AddressOf PickColor
        Controls.Add(_colorSwatch)
        x += SwatchW + ItemGap

        ' ── Colour Picker button ("…") ─────────────────────────────────
        Dim btnPick = New Button With {
            .Text = "…",
            .Bounds = New Rectangle(x, CtrlY, 26, CtrlH),
            .FlatStyle = FlatStyle.System,
            .TabStop = False
        }
        AddHandler btnPick.Click, AddressOf PickColor
        Controls.Add(btnPick)
        x += 26 + GroupGap

        ' ── Width label + spinner ─────────────────────────────────────
        Controls.Add(New Label With {
            .Text = "Width",
            .AutoSize = False,
            .Bounds = New Rectangle(x, CtrlY, 42, CtrlH),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        x += 42 + ItemGap

        _widthSpinner = New NumericUpDown With {
            .Bounds = New Rectangle(x, CtrlY, SpinnerW, CtrlH),
            .Minimum = 0.5D,
            .Maximum = 20.0D,
            .DecimalPlaces = 1,
            .Increment = 0.5D,
            .Value = CDec(Math.Max(0.5F, Math.Min(20.0F, initialWidth))),
            .TabStop = False
        }
        ' Attached after Value is set, so building the palette raises no StyleChanged.
        AddHandler _widthSpinner.ValueChanged, Sub(s, ev) RaiseEvent StyleChanged()
        Controls.Add(_widthSpinner)
        ' Advances by BtnW rather than SpinnerW: a 58 px spinner plus a 10 px gap.
        x += BtnW

        ' ── Opacity label + spinner ───────────────────────────────────
        Controls.Add(New Label With {
            .Text = "Opacity",
            .AutoSize = False,
            .Bounds = New Rectangle(x, CtrlY, 52, CtrlH),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        x += 52 + ItemGap
        _opacitySpinner = New NumericUpDown With {
            .Bounds = New Rectangle(x, CtrlY, SpinnerW, CtrlH),
            .Minimum = 0,
            .Maximum = 100,
            .Increment = 5,
            .Value = CDec(Math.Max(0, Math.Min(100, initialOpacity))),
            .TabStop = False
        }
        AddHandler _opacitySpinner.ValueChanged, Sub(s, ev) RaiseEvent StyleChanged()
        Controls.Add(_opacitySpinner)
        x += BtnW

        ' ── Undo ─────────────────────────────────────────────────────
        Dim btnUndo = New Button With {
            .Text = "↩ Undo",
            .Bounds = New Rectangle(x, CtrlY, BtnW, CtrlH),
            .FlatStyle = FlatStyle.System,
            .TabStop = False
        }
        AddHandler btnUndo.Click, Sub(s, ev) RaiseEvent UndoRequested()
        Controls.Add(btnUndo)
        x += BtnW + ItemGap

        ' ── Finish ────────────────────────────────────────────────────
        Dim btnFinish = New Button With {
            .Text = "✓ Finish",
            .Bounds = New Rectangle(x, CtrlY, BtnW, CtrlH),
            .FlatStyle = FlatStyle.System,
            .TabStop = False
        }
        AddHandler btnFinish.Click, Sub(s, ev) RaiseEvent FinishRequested()
        Controls.Add(btnFinish)
        x += BtnW + ItemGap

        ' ── Cancel (Abandon) ──────────────────────────────────────────
        Dim btnAbandon = New Button With {
            .Text = "✕ Cancel",
            .Bounds = New Rectangle(x, CtrlY, BtnW, CtrlH),
            .FlatStyle = FlatStyle.System,
            .TabStop = False
        }
        AddHandler btnAbandon.Click, Sub(s, ev) RaiseEvent AbandonRequested()
        Controls.Add(btnAbandon)
        x += BtnW + PadX

        ' With the current constants the strip is 618 x 38: title 82, colour 70, width 114,
        ' opacity 124, buttons 212, plus 8 px padding each side.
        ClientSize = New Size(x, PaletteHeight)
    End Sub

    ' ══════════════════════════════════════════════════════════════
    ' Paint – 1-px border on all sides
    ' ══════════════════════════════════════════════════════════════
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Drawn after the base paint so the border stays on top.
        MyBase.OnPaint(e)
        Using pen As New Pen(SystemColors.WindowFrame)
            ' DrawRectangle covers Width+1 by Height+1 pixels, so subtracting 1 keeps the right
            ' and bottom edges inside the client area.
            e.Graphics.DrawRectangle(pen,
                New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1))
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════════
    ' Colour dialog
    ' ══════════════════════════════════════════════════════════════
    Private Sub PickColor(sender As Object, e As EventArgs)
        ' Seeding the dialog with the current colour means a cancelled dialog changes nothing.
        ' StyleChanged is raised only on OK, even if the same colour is picked.
        _colorDialog.Color = _colorSwatch.BackColor
        If _colorDialog.ShowDialog(Me) = DialogResult.OK Then
            _colorSwatch.BackColor = _colorDialog.Color
            RaiseEvent StyleChanged()
        End If
    End Sub

    ' ══════════════════════════════════════════════════════════════
    ' Backspace undoes, Enter and Escape finish; these are consumed here.
    ' All other keys are left for Me.KeyPreview to forward to MainForm.
    ' ══════════════════════════════════════════════════════════════
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Back
                ' Delete an individual placed waypoint via palette undo
                e.Handled = True
                e.SuppressKeyPress = True
                RaiseEvent UndoRequested()
            ' Both keys finish the track. Neither abandons it.
            Case Keys.Enter, Keys.Escape
                e.Handled = True
                RaiseEvent FinishRequested()
        End Select
        ' The base call still raises KeyDown to any subscribers, who can read e.Handled.
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' A user close such as Alt+F4 is cancelled and reported as AbandonRequested, leaving the
    ''' caller to close the form. Other close reasons pass through with no event.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not _suppressCloseEvent AndAlso
            e.CloseReason = CloseReason.UserClosing Then
            ' Close() called from code also reports UserClosing, so without the flag the caller's
            ' own close would be blocked here.
            e.Cancel = True
            RaiseEvent AbandonRequested()
        End If
        MyBase.OnFormClosing(e)
    End Sub

End Class
