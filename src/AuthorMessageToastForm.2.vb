''' <summary>
''' Lightweight popup that announces a new note from the app author.
''' The form and its controls are built in code.
''' </summary>
Partial Friend Class AuthorMessageToastForm
    Inherits Form

    ''' <summary>
    ''' Auto-hide delay for non-sticky toasts, in milliseconds: the toast hides 15 seconds after the
    ''' latest ShowToast call that started the timer.
    ''' </summary>
    Private Const DismissAfterMs As Integer = 15000
    Private Const ToastWidth As Integer = 360
    Private Const ToastHeight As Integer = 76
    ''' <summary>
    ''' Longer titles are cut to MaxTitleLength - 1 characters plus an ellipsis, so an 85-character
    ''' title shows as 79 characters and "…", 80 in all.
    ''' </summary>
    Private Const MaxTitleLength As Integer = 80

    ''' <summary>
    ''' One timer is reused across calls; ShowToast stops and restarts it, so each new batch gets a
    ''' full interval rather than what was left of the old one.
    ''' </summary>
    Private ReadOnly _dismissTimer As New Timer() With {
        .Interval = DismissAfterMs
    }
    ''' <summary>
    ''' True when the current toast must not auto-hide; it also picks the header and border colour,
    ''' and it carries over between ShowToast calls while the toast stays visible.
    ''' </summary>
    Private _isSticky As Boolean

    Private ReadOnly _headerFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _bodyFont As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _dismissFont As New Font("Segoe UI", 10.0F, FontStyle.Regular)

    ' ─────────────────────────────────────────────────────────────────────────
    ' Events
    ' ─────────────────────────────────────────────────────────────────────────

    Public Event ToastClicked(sender As Object, e As EventArgs)

    Private Shared ReadOnly AccentColor As Color = Color.FromArgb(190, 145, 15)
    Private Shared ReadOnly ImportantColor As Color = Color.FromArgb(240, 90, 80)

    ''' <summary>
    ''' Builds a borderless form with manual start position, because ShowToast sets Location itself
    ''' relative to the owner on every call.
    ''' </summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Size = New Size(ToastWidth, ToastHeight)
        BackColor = System.Drawing.Color.FromArgb(28, 28, 33)
        TopMost = False
        ShowInTaskbar = False

        _lblHeader = New Label() With {
            .Text = "New note from Dorian",
            .Font = _headerFont,
            .ForeColor = AccentColor,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(10, 8, 315, 18),
            .Cursor = Cursors.Hand
        }

        _lblBody = New Label() With {
            .Text = "",
            .Font = _bodyFont,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(10, 30, 335, 38),
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }

        ' The close button's left edge comes from ToastWidth: 360 - 32 = 328, which leaves 6
        ' pixels to the right edge after its 26-pixel width.
        _btnDismiss = New Button() With {
            .Text = "×",
            .Font = _dismissFont,
            .ForeColor = Color.Silver,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(ToastWidth - 32, 4, 26, 22),
            .TabStop = False,
            .Cursor = Cursors.Default
        }
        _btnDismiss.FlatAppearance.BorderSize = 0
        _btnDismiss.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 60, 68)

        Controls.Add(_lblHeader)
        Controls.Add(_lblBody)
        Controls.Add(_btnDismiss)

        ' The header, the body and the bare form background all share one path: hide, then raise
        ' ToastClicked. The dismiss button hides without raising it.
        AddHandler _lblHeader.Click, AddressOf Body_Click
        AddHandler _lblBody.Click, AddressOf Body_Click
        AddHandler Click, AddressOf Body_Click

        AddHandler _btnDismiss.Click, AddressOf Dismiss_Click
        AddHandler _dismissTimer.Tick, AddressOf DismissTimer_Tick
    End Sub

    ''' <summary>
    ''' Returning True lets Show display the toast without taking focus from the window the user is
    ''' working in.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Update the toast with the given message list and make it visible.
    ''' The owner (passed in) must be the form whose lower-right corner the
    ''' toast should anchor to.
    ''' </summary>
    Public Sub ShowToast(newMessages As IList(Of AuthorMessageView), ownerForm As Form)
        ' Empty or missing input returns at once and leaves the toast's text, visibility and timer
        ' as they were.
        If newMessages Is Nothing OrElse newMessages.Count = 0 Then Return
        If ownerForm Is Nothing Then Return

        Dim first = newMessages(0)
        Dim title = first.Title
        If title.Length > MaxTitleLength Then title = title.Substring(0, MaxTitleLength - 1) & "…"

        ' Used only in the multi-message body. Preview wins over important when both flags are
        ' set, the same order as the header choice in the single-message branch.
        Dim roundLabel = If(first.IsPreview, "Preview", If(first.IsImportant, "Important", "Newest"))

        If newMessages.Count = 1 Then
            If first.IsPreview Then
                _lblHeader.Text = "Preview note from Dorian"
            ElseIf first.IsImportant Then
                _lblHeader.Text = "Important note from Dorian"
            Else
                _lblHeader.Text = "New note from Dorian"
            End If
            _lblBody.Text = title
        Else
            _lblHeader.Text = $"{newMessages.Count} new notes from Dorian"
            _lblBody.Text = $"{roundLabel}: {title}"
        End If

        ' Stickiness accumulates. If a visible toast is already sticky, a later batch with no
        ' important message keeps it sticky. A hidden toast takes only the new batch's value.
        _isSticky = newMessages.Any(Function(v) v.IsImportant) OrElse (Visible AndAlso _isSticky)
        _lblHeader.ForeColor = If(_isSticky, ImportantColor, AccentColor)

        ' Anchors the toast 20 pixels in from the owner's right edge and 55 up from its bottom.
        ' For example, an owner with Right 1000 and Bottom 800 gives Location (620, 669).
        Dim x = ownerForm.Right - Width - 20
        Dim y = ownerForm.Bottom - Height - 55
        Location = New Point(x, y)

        ' Important-priority messages stay until the user explicitly dismisses.
        _dismissTimer.Stop()
        If Not _isSticky Then _dismissTimer.Start()

        ' A toast that is already visible is repainted in place so the border picks up the new
        ' colour. Otherwise it is shown as owned by ownerForm.
        If Visible Then
            Refresh()
        Else
            Show(ownerForm)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' One-pixel border. Subtracting one from the width and height keeps the right and bottom
        ' edges inside the drawable area.
        Using pen As New Pen(If(_isSticky, ImportantColor, AccentColor), 1.0F)
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    Private Sub Body_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        Hide()
        RaiseEvent ToastClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub Dismiss_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        Hide()
    End Sub

    ''' <summary>
    ''' The timer stops on its first tick, so it fires once per start. If a click already hid the
    ''' toast, the tick does nothing more.
    ''' </summary>
    Private Sub DismissTimer_Tick(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        If Not Visible Then Return
        Hide()
    End Sub

End Class
