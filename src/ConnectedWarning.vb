''' <summary>
''' Custom modal dialog shown when the user saves a sensitive setting
''' (Radio Call Sign, Serial Port, Baud Rate, Stop Bits, Parity, TNC Type)
''' while connected devices are still active.
'''
''' Features:
''' • Borderless, with an amber accent header bar and warning icon.
''' • Max 3 bullet points arranged in a list, auto-sized to fit.
''' • Footer with a "Don't remind me again" checkbox and an OK button.
''' • Dynamically sized to content.
'''
''' When the checkbox is ticked and OK is clicked, the warning is disabled
''' (sets My.Settings.remindConnectedDevices = False).
''' </summary>
Partial Friend Class ConnectedWarning
    Inherits Form

    ''' <summary>
    ''' The OK button uses this colour at rest and switches to HoverColor while the pointer is over
    ''' it; the header bar, bullet markers and window outline use it too.
    ''' </summary>
    Private Shared ReadOnly AccentColor As Color = Color.FromArgb(200, 110, 15)
    Private Shared ReadOnly HoverColor As Color = Color.FromArgb(165, 85, 5)

    ''' <summary>
    ''' Every horizontal position is derived from this width, so widening the form also moves the
    ''' close button and the OK button, which are anchored to the right edge.
    ''' </summary>
    Private Const FormWidth As Integer = 460
    Private Const HeaderHeight As Integer = 70
    Private Const FooterHeight As Integer = 70
    Private Const BodyPadH As Integer = 18
    Private Const BodyPadV As Integer = 16
    Private Const BulletIconW As Integer = 22
    ''' <summary>
    ''' Each bullet gets a fixed 36-pixel row with no measurement of its text, so a bullet that
    ''' wraps past two lines at 9-point Segoe UI would be clipped.
    ''' </summary>
    Private Const BulletRowH As Integer = 36

    ''' <summary>
    ''' The form height grows by BulletRowH for each entry here, so adding or removing a bullet
    ''' resizes the dialog automatically.
    ''' </summary>
    Private Shared ReadOnly Bullets As String() = {
        "TNC, GPS, and APRS-IS changes require disconnecting and reconnecting.",
        "To change your call sign, first disconnect the TNCs and APRS-IS.",
        "NexRad Weather Radar, Weather Alerts, and Wildfire changes require restarting each feature."
    }

    ''' <summary>
    ''' The fonts are built once in the constructor and shared by the controls that the Build
    ''' methods create.
    ''' </summary>
    Private ReadOnly _fntTitle As Font
    Private ReadOnly _fntSubtitle As Font
    Private ReadOnly _fntIcon As Font
    Private ReadOnly _fntClose As Font
    Private ReadOnly _fntIntro As Font
    Private ReadOnly _fntBulletIcon As Font
    Private ReadOnly _fntBulletText As Font
    Private ReadOnly _fntButton As Font
    Private ReadOnly _fntCheck As Font

    ''' <summary>
    ''' Kept as a field because OkClicked reads its Checked state after construction.
    ''' </summary>
    Private _dontRemindCheck As CheckBox

    Public Sub New()
        _fntTitle = New Font("Segoe UI", 11, FontStyle.Bold)
        _fntSubtitle = New Font("Segoe UI", 8.5F, FontStyle.Regular)
        _fntIcon = New Font("Segoe UI Emoji", 22, FontStyle.Regular)
        _fntClose = New Font("Segoe UI", 13, FontStyle.Regular)
        _fntIntro = New Font("Segoe UI", 9, FontStyle.Regular)
        _fntBulletIcon = New Font("Segoe UI", 10, FontStyle.Bold)
        _fntBulletText = New Font("Segoe UI", 9, FontStyle.Regular)
        _fntButton = New Font("Segoe UI", 10, FontStyle.Bold)
        _fntCheck = New Font("Segoe UI", 9, FontStyle.Regular)

        ' Dynamically calculate height
        Dim iconSize As Integer = 26
        ' The 26 + 12 here (38) must equal the "y += 38" step in BuildBody. For example, with
        ' three bullets: 16 + 26 + 12 + 108 + 16 = 178.
        Dim bodyHeight As Integer = BodyPadV + iconSize + 12 + (Bullets.Length * BulletRowH) + BodyPadV
        ' The two 1s are the header and footer divider lines. With three bullets: 70 + 1 + 178 + 1
        ' + 70 = 320.
        Dim formHeight As Integer = HeaderHeight + 1 + bodyHeight + 1 + FooterHeight

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(FormWidth, formHeight)
        BackColor = Color.FromArgb(248, 248, 250)
        ShowInTaskbar = False
        ' The form sees key presses before the focused control does, so OnKeyDown can catch Escape
        ' even while the checkbox has focus.
        KeyPreview = True

        ' Order matters only for layout inputs. BuildBody starts below the header's divider line,
        ' and BuildFooter needs the final height to place the footer at the bottom.
        BuildHeader()
        BuildBody(HeaderHeight + 1)
        BuildFooter(formHeight)
    End Sub

    Private Sub BuildHeader()
        Dim headerPanel As New Panel With {
            .Bounds = New Rectangle(0, 0, FormWidth, HeaderHeight),
            .BackColor = AccentColor
        }

        Dim iconLabel As New Label With {
            .Text = "⚠",
            .Font = _fntIcon,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(8, 4, 44, 62),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim titleLabel As New Label With {
            .Text = "You Have Active Connections",
            .Font = _fntTitle,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(58, 12, 368, 26),
            .TextAlign = ContentAlignment.BottomLeft
        }

        Dim subtitleLabel As New Label With {
            .Text = "Settings changes may require reconnecting or restarting features",
            .Font = _fntSubtitle,
            .ForeColor = Color.FromArgb(220, 255, 255, 255),
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(58, 40, 368, 20),
            .TextAlign = ContentAlignment.TopLeft
        }

        ' Close "×" button at the header's right edge.
        Dim closeButton As New Button With {
            .Text = "×",
            .Font = _fntClose,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(FormWidth - 30, 3, 26, 26),
            .TabStop = False,
            .DialogResult = DialogResult.Cancel
        }
        closeButton.FlatAppearance.BorderSize = 0
        ' The close button has a semi-transparent black hover over the accent colour. Its Cancel
        ' DialogResult closes a dialog opened with ShowDialog without any click handler.
        closeButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 0, 0, 0)

        headerPanel.Controls.AddRange(New Control() {iconLabel, titleLabel, subtitleLabel, closeButton})

        Controls.Add(headerPanel)

        Dim border As New Panel With {
            .Bounds = New Rectangle(0, HeaderHeight, FormWidth, 1),
            .BackColor = Color.FromArgb(215, 215, 225)
        }
        Controls.Add(border)
    End Sub

    ''' <summary>
    ''' Lays out the intro line and then one marker-and-text row per bullet, advancing y by hand
    ''' because no layout panel is used.
    ''' </summary>
    Private Sub BuildBody(startY As Integer)
        Dim y As Integer = startY + BodyPadV

        Dim introLabel As New Label With {
        .Text = "You have active connections or active weather/wildfire features.",
        .Font = _fntIntro,
        .ForeColor = Color.FromArgb(45, 45, 55),
        .BackColor = Color.Transparent,
        .AutoSize = False,
        .Bounds = New Rectangle(BodyPadH, y, FormWidth - (BodyPadH * 2), 26),
        .TextAlign = ContentAlignment.MiddleLeft
    }
        Controls.Add(introLabel)
        ' Skips the 26-pixel intro plus a 12-pixel gap. This must stay in step with the iconSize +
        ' 12 term in the constructor.
        y += 38

        ' The text column starts after the padding, marker width and a 4-pixel gap (18 + 22 + 4 =
        ' 44), giving a text width of 460 − 44 − 18 = 398.
        Dim textX As Integer = BodyPadH + BulletIconW + 4
        Dim textW As Integer = FormWidth - textX - BodyPadH

        For Each bullet In Bullets
            Dim iconLabel As New Label With {
            .Text = "›",
            .Font = _fntBulletIcon,
            .ForeColor = AccentColor,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(BodyPadH, y, BulletIconW, BulletRowH),
            .TextAlign = ContentAlignment.TopCenter
        }
            Controls.Add(iconLabel)

            Dim textLabel As New Label With {
            .Text = bullet,
            .Font = _fntBulletText,
            .ForeColor = Color.FromArgb(45, 45, 55),
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(textX, y, textW, BulletRowH),
            .TextAlign = ContentAlignment.TopLeft
        }
            Controls.Add(textLabel)

            y += BulletRowH
        Next
    End Sub

    Private Sub BuildFooter(totalHeight As Integer)
        ' With the default bullets this is 320 − 70 = 250. The footer divider sits on this line,
        ' and both footer controls are centred vertically in the 70 pixels below it.
        Dim footerTop As Integer = totalHeight - FooterHeight

        Dim border As New Panel With {
            .Bounds = New Rectangle(0, footerTop, FormWidth, 1),
            .BackColor = Color.FromArgb(215, 215, 225)
        }
        Controls.Add(border)

        ' The 19 is an assumed checkbox height, so the checkbox lands at 250 + (51 \ 2) = 275.
        ' Integer division drops the odd pixel.
        _dontRemindCheck = New CheckBox With {
            .Text = "Don't remind me again",
            .Font = _fntCheck,
            .ForeColor = Color.FromArgb(70, 70, 85),
            .BackColor = Color.Transparent,
            .AutoSize = True,
            .Location = New Point(BodyPadH, footerTop + ((FooterHeight - 19) \ 2))
        }
        Controls.Add(_dontRemindCheck)

        Dim btnW As Integer = 90
        Dim btnH As Integer = 32
        ' A coloured panel with a filling label replaces a Button, giving a flat hover colour. It
        ' sits at x = 460 − 18 − 90 = 352 and y = 250 + 19 = 269.
        Dim btnPanel As New Panel With {
            .BackColor = AccentColor,
            .Bounds = New Rectangle(FormWidth - 18 - btnW, footerTop + ((FooterHeight - btnH) \ 2), btnW, btnH),
            .Cursor = Cursors.Hand
        }

        Dim btnLabel As New Label With {
            .Text = "OK",
            .Font = _fntButton,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' The label fills the panel and takes nearly all mouse input, so both controls need the
        ' same click and hover handlers; otherwise clicks or hovers over the text would be
        ' ignored.
        AddHandler btnPanel.Click, AddressOf OkClicked
        AddHandler btnLabel.Click, AddressOf OkClicked
        AddHandler btnPanel.MouseEnter, Sub(s, ev) btnPanel.BackColor = HoverColor
        AddHandler btnPanel.MouseLeave, Sub(s, ev) btnPanel.BackColor = AccentColor
        AddHandler btnLabel.MouseEnter, Sub(s, ev) btnPanel.BackColor = HoverColor
        AddHandler btnLabel.MouseLeave, Sub(s, ev) btnPanel.BackColor = AccentColor

        btnPanel.Controls.Add(btnLabel)
        Controls.Add(btnPanel)
        ' Raised above the other form controls so that nothing overlaps the clickable area.
        btnPanel.BringToFront()
    End Sub

    ''' <summary>
    ''' The reminder setting is written and saved only when the box is ticked. Closing with × or
    ''' Escape leaves the setting unchanged, whatever the checkbox state.
    ''' </summary>
    Private Sub OkClicked(sender As Object, e As EventArgs)
        If _dontRemindCheck.Checked Then
            My.Settings.remindConnectedDevices = False
            My.Settings.Save()
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Draws a one-pixel accent outline around the borderless form. Width − 1 and Height − 1 keep
    ''' the right and bottom edges inside the client area.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(AccentColor, 1)
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Escape closes the form without reading the checkbox, so it behaves like the × button.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Close()
        End If
        MyBase.OnKeyDown(e)
    End Sub

End Class
