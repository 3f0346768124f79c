Imports System.Drawing
Imports System.Windows.Forms

Friend Class MessageToastForm

    ' ── Fonts ─────────────────────────────────────────────────────────────────
    ' Stored so they are disposed exactly once when the form is closed.
    Private ReadOnly _headerFont As Font
    Private ReadOnly _bodyFont As Font
    Private ReadOnly _dismissFont As Font

    ' ── Events ────────────────────────────────────────────────────────────────

    ''' <summary>Fires when the user clicks the toast body or message text.</summary>
    Public Event ToastClicked(sender As Object, e As EventArgs)

    ' ── Constructor ───────────────────────────────────────────────────────────

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Size = New Size(340, 72)
        BackColor = Color.FromArgb(28, 28, 33)
        ' The toast is not topmost. It stays above the main window because ShowToast shows it as
        ' an owned form.
        TopMost = False
        ShowInTaskbar = False

        _headerFont = New Font("Segoe UI", 8.0F, FontStyle.Bold)
        _bodyFont = New Font("Segoe UI", 8.5F, FontStyle.Regular)
        _dismissFont = New Font("Segoe UI", 10.0F, FontStyle.Regular)

        ' ── "APRS Message" header ─────────────────────────────────────────────
        _lblHeader = New Label() With {
            .Text = "APRS Message",
            .Font = _headerFont,
            .ForeColor = Color.DodgerBlue,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(10, 8, 295, 18),
            .Cursor = Cursors.Hand
        }

        ' ── Message body ──────────────────────────────────────────────────────
        ' Two lines of about 17 px each = 34 px.
        ' Positioned with ~8 px of bottom padding above the form edge.
        _lblBody = New Label() With {
            .Text = "",
            .Font = _bodyFont,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(10, 30, 315, 34),
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }

        ' ── Dismiss button (×) ────────────────────────────────────────────────
        _btnDismiss = New Button() With {
            .Text = "×",
            .Font = _dismissFont,
            .ForeColor = Color.Silver,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(308, 4, 26, 22),
            .TabStop = False,
            .Cursor = Cursors.Default
        }
        _btnDismiss.FlatAppearance.BorderSize = 0
        _btnDismiss.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 60, 68)

        Controls.Add(_lblHeader)
        Controls.Add(_lblBody)
        Controls.Add(_btnDismiss)

        ' Both labels cover almost the entire form and would otherwise swallow
        ' clicks.  Wire them explicitly so a single click anywhere on the body
        ' (or the message text) raises ToastClicked.
        AddHandler _lblHeader.Click, AddressOf Body_Click
        AddHandler _lblBody.Click, AddressOf Body_Click
        AddHandler Me.Click, AddressOf Body_Click

        AddHandler _btnDismiss.Click, AddressOf Dismiss_Click
        AddHandler _dismissTimer.Tick, AddressOf DismissTimer_Tick
    End Sub

    ' ── Public API ────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Populates the toast with the message details and positions it in the
    ''' lower-right corner of <paramref name="ownerForm"/>.
    ''' </summary>
    Public Sub ShowToast(fromCallsign As String, messageText As String, ownerForm As Form)
        ' Truncate overly long message bodies for display
        Dim display As String = If(messageText.Length > 68,
                                   messageText.Substring(0, 65) & "…",
                                   messageText)
        _lblBody.Text = $"From {fromCallsign}: {display}"

        ' Bottom-right corner: 20 px from right, 55 px from bottom
        ' (leaves room above the status/taskbar area at the window bottom)
        Dim x As Integer = ownerForm.Right - Me.Width - 20
        Dim y As Integer = ownerForm.Bottom - Me.Height - 55
        Me.Location = New Point(x, y)

        ' Stopping first restarts the full 6-second countdown when a new message arrives while the
        ' toast is still up.
        _dismissTimer.Stop()
        _dismissTimer.Start()

        ' An already-visible toast is only repainted with its new text and position.
        If Me.Visible Then
            Me.Refresh()
        Else
            Me.Show(ownerForm)
        End If
    End Sub

    ' ── Painting ──────────────────────────────────────────────────────────────

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Subtle 1 px DodgerBlue border around the entire form for visibility
        ' against the dark main-form background.
        Using borderPen As New Pen(Color.DodgerBlue, 1.0F)
            ' Width - 1 and Height - 1 keep the right and bottom lines of a 1 px pen inside the
            ' client area.
            e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        End Using
    End Sub

    ' ── Private handlers ──────────────────────────────────────────────────────

    Private Sub Body_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        ' Hide, not Close, keeps this form and its fonts alive for the next ShowToast. The toast
        ' is hidden before handlers run, so it never covers whatever they open.
        Me.Hide()
        RaiseEvent ToastClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub Dismiss_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        Me.Hide()
    End Sub

    ''' <summary>Auto-dismisses the toast after 6 seconds if the user does nothing.</summary>
    Private Sub DismissTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping makes the timer fire once per ShowToast. The Visible check skips a toast
        ' already hidden.
        _dismissTimer.Stop()
        If Me.Visible Then Me.Hide()
    End Sub

End Class
