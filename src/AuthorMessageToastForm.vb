''' <summary>
''' Owner-drawn toast notification shown at the bottom-right corner of the
''' owner form when new author messages arrive. Clicking the toast raises
''' ToastClicked. Important messages make the toast "sticky": it stays until
''' dismissed instead of closing after a timeout.
''' </summary>
Friend Class AuthorMessageToastForm

    ''' <summary>
    ''' Non-sticky toasts hide this many milliseconds after the latest ShowToast call, because each
    ''' call restarts the timer.
    ''' </summary>
    Private Const DismissAfterMs As Integer = 15000
    Private Const ToastWidth As Integer = 360
    Private Const ToastHeight As Integer = 76
    Private Const MaxTitleLength As Integer = 80

    ''' <summary>
    ''' Started only for non-sticky toasts, and stopped on every path that hides the form.
    ''' </summary>
    Private ReadOnly _dismissTimer As New Timer() With {.Interval = DismissAfterMs}
    ''' <summary>
    ''' Selects the header and border color and decides whether the timer runs; its old value
    ''' carries over only while the toast stays visible.
    ''' </summary>
    Private _isSticky As Boolean

    Private ReadOnly _headerFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _bodyFont As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _dismissFont As New Font("Segoe UI", 10.0F, FontStyle.Regular)

    Private Shared ReadOnly AccentColor As Color = Color.FromArgb(190, 145, 15)
    Private Shared ReadOnly ImportantColor As Color = Color.FromArgb(240, 90, 80)

    ''' <summary>Raised when the toast body (everything except dismiss button) is clicked.</summary>
    Public Event ToastClicked(sender As Object, e As EventArgs)

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Size = New Size(ToastWidth, ToastHeight)
        BackColor = Color.FromArgb(28, 28, 33)
        TopMost = False
        ShowInTaskbar = False

        ' Header bar in the accent color.
        _lblHeader = New Label() With {
            .Text = "New note from Morgan",
            .Font = _headerFont,
            .ForeColor = AccentColor,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(10, 8, 315, 18),
            .Cursor = Cursors.Hand
        }
        ' Body — title of the newest message.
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
        ' Dismiss button (×) in the top-right corner. Kept as a Button so it
        ' has its own hit region — clicks here close the toast without firing
        ' ToastClicked.
        _btnDismiss = New Button() With {
            .Text = "×",
            .Font = _dismissFont,
            .ForeColor = Color.Silver,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(328, 4, 26, 22),
            .TabStop = False,
            .Cursor = Cursors.Default
        }
        _btnDismiss.FlatAppearance.BorderSize = 0
        _btnDismiss.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 60, 68)

        Controls.Add(_lblHeader)
        Controls.Add(_lblBody)
        Controls.Add(_btnDismiss)

        ' Header, body and form background share one handler, so any click outside the × button
        ' counts as a toast click; the button has its own handler and never raises ToastClicked.
        AddHandler _lblHeader.Click, AddressOf Body_Click
        AddHandler _lblBody.Click, AddressOf Body_Click
        AddHandler Me.Click, AddressOf Body_Click
        AddHandler _btnDismiss.Click, AddressOf Dismiss_Click
        AddHandler _dismissTimer.Tick, AddressOf DismissTimer_Tick
    End Sub

    ' Keep the toast from stealing focus when it is shown.
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            ' True makes Show display the form without activating it, so focus stays in the owner
            ' window.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Show or refresh the toast for the supplied set of newly arrived
    ''' messages. <paramref name="ownerForm"/> is used to position the toast
    ''' at the bottom-right of the owner form.
    ''' </summary>
    Public Sub ShowToast(newMessages As IList(Of AuthorMessageView), ownerForm As Form)
        ' Nothing, an empty list or no owner leaves the toast, its visibility and its timer
        ' unchanged.
        If newMessages Is Nothing OrElse newMessages.Count = 0 OrElse ownerForm Is Nothing Then
            Return
        End If

        ' Only the first item is described, so callers choose which message is shown by putting it
        ' at index 0.
        Dim newest = newMessages(0)
        Dim titleText = newest.Title
        ' A 100-character title becomes its first 79 characters plus an ellipsis, 80 characters in
        ' total.
        If titleText.Length > MaxTitleLength Then
            titleText = titleText.Substring(0, MaxTitleLength - 1) & "…"
        End If
        ' Used only in the multi-message body; preview outranks important, which outranks
        ' ordinary.
        Dim kindLabel = If(newest.IsPreview, "Preview", If(newest.IsImportant, "Important", "Newest"))
        If newMessages.Count = 1 Then
            _lblHeader.Text = If(newest.IsPreview, "Preview note from Morgan", If(newest.IsImportant, "Important note from Morgan", "New note from Morgan"))
            _lblBody.Text = titleText
        Else
            _lblHeader.Text = $"{newMessages.Count} new notes from Morgan"
            _lblBody.Text = $"{kindLabel}: {titleText}"
        End If

        ' Sticky if any message we just saw is important, OR if a previous
        ' important toast is already on screen (so a non-important poll
        ' doesn't immediately dismiss an unacknowledged important note).
        _isSticky = newMessages.Any(Function(v) v.IsImportant) OrElse (Visible AndAlso _isSticky)
        _lblHeader.ForeColor = If(_isSticky, ImportantColor, AccentColor)

        ' Reposition every show so a moved main window doesn't leave the toast
        ' in a weird corner. Bottom-right of the owner form, with a small
        ' margin. Add ~55 px so the toast sits clear of the status strip.
        Dim toastX = ownerForm.Right - Me.Width - 20
        Dim toastY = ownerForm.Bottom - Me.Height - 55
        Location = New Point(toastX, toastY)

        ' Stopping first restarts the countdown on every refresh; a sticky toast has no running
        ' timer, so only a click hides it.
        _dismissTimer.Stop()
        If Not _isSticky Then
            _dismissTimer.Start()
        End If

        ' Show with an owner makes the toast an owned window; when it is already visible it is
        ' only repainted to pick up the new text and colors.
        If Not Visible Then
            Show(ownerForm)
        Else
            Refresh()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Drawing to Width - 1 and Height - 1 keeps the right and bottom edges of the 1-pixel
        ' outline inside the form.
        Using pen As New Pen(If(_isSticky, ImportantColor, AccentColor), 1.0F)
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        End Using
    End Sub

    Private Sub Body_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        ' Hiding before raising the event means a handler that calls ShowToast again starts from a
        ' hidden form and recomputes stickiness.
        Me.Hide()
        RaiseEvent ToastClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub Dismiss_Click(sender As Object, e As EventArgs)
        _dismissTimer.Stop()
        ' Closes without raising ToastClicked; the sticky flag stays set but is ignored on the
        ' next show because the form is then hidden.
        Me.Hide()
    End Sub

    Private Sub DismissTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping prevents further ticks; the Visible check covers a toast that a click has
        ' already hidden.
        _dismissTimer.Stop()
        If Visible Then Me.Hide()
    End Sub
End Class
