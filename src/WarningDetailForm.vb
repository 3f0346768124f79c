Imports PinPoint.WeatherWarnings

''' <summary>
''' Popup with the details of one weather alert, opened by a click on its polygon or on its row
''' in the alerts list. Built in code like WildfireDetailForm: a header in the alert's colour, one
''' row per known value, and a footer with the NWS link and Close.
''' </summary>
Partial Friend Class WarningDetailForm

    ''' <summary>
    ''' Fixed layout in pixels; the form's height is derived from these and the row count in the
    ''' constructor.
    ''' </summary>
    Private Const FormWidth As Integer = 360
    Private Const HeaderHeight As Integer = 52
    Private Const RowHeight As Integer = 19
    Private Const BodyPadV As Integer = 9
    Private Const BodyPadH As Integer = 14
    Private Const ValueColX As Integer = 108
    Private Const FooterHeight As Integer = 38

    Private ReadOnly _accent As Color

    Public Sub New(warning As WeatherWarning, lastRefresh As Date)
        ' A missing VTEC code is replaced before the style lookup.
        Dim style As WarningStyle = WarningStyle.ForVtec(If(warning.VtecCode, ""))
        ' The border colour is drawn opaque for the header and outline.
        _accent = Color.FromArgb(255, style.BorderColor)

        ' Only values the alert carries get a row; Checked is always last.
        Dim rows As New List(Of KeyValuePair(Of String, String))
        ' Appends in call order and skips null or empty values, so the row order below is the
        ' display order and absent values leave no gap.
        Dim addRow = Sub(label As String, value As String)
                         If Not String.IsNullOrEmpty(value) Then rows.Add(New KeyValuePair(Of String, String)(label, value))
                     End Sub
        ' Date.MinValue marks an unknown time, which gets no row; known times are shown in local
        ' time.
        If warning.IssueUtc <> Date.MinValue Then addRow("Issued", FormatLocalDateTime(warning.IssueUtc.ToLocalTime(), False))
        If warning.ExpireUtc <> Date.MinValue Then addRow("Expires", FormatLocalDateTime(warning.ExpireUtc.ToLocalTime(), False))
        addRow("Office", warning.Wfo)
        addRow("Status", warning.Status)
        addRow("Wind", warning.WindTagWithUnit)
        ' The inch mark is appended only to a real value, so an empty tag still yields an empty
        ' string and no row.
        addRow("Hail", If(String.IsNullOrEmpty(warning.HailTag), "", warning.HailTag & """"))
        addRow("Tornado", warning.TornadoTag)
        addRow("Damage", warning.DamageTag)
        addRow("Waterspout", warning.WaterspoutTag)
        addRow("Wind threat", warning.WindThreat)
        addRow("Hail threat", warning.HailThreat)
        ' Added directly rather than through addRow, so it is present even before any refresh,
        ' showing a dash then.
        rows.Add(New KeyValuePair(Of String, String)("Checked", If(lastRefresh = Date.MinValue, "—", FormatLocalDateTime(lastRefresh.ToLocalTime(), False))))

        ' The two 1-pixel terms are the separator lines under the header and above the footer.
        ' With 4 rows: 52 + 1 + 18 + 76 + 1 + 38 = 186.
        Dim totalHeight As Integer = HeaderHeight + 1 + BodyPadV * 2 + rows.Count * RowHeight + 1 + FooterHeight
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(FormWidth, totalHeight)
        BackColor = Color.FromArgb(28, 28, 33)
        ShowInTaskbar = False
        ' Lets OnKeyDown see Escape and Enter even while a child control has focus.
        KeyPreview = True

        ' Header: event name and the short label with its expiry time.
        Dim header As New Panel With {.Bounds = New Rectangle(0, 0, FormWidth, HeaderHeight), .BackColor = _accent}
        header.Controls.Add(New Label With {.Text = "⚠", .Font = _fntIcon, .ForeColor = Color.White, .BackColor = Color.Transparent,
                            .Bounds = New Rectangle(6, 4, 42, 44), .TextAlign = ContentAlignment.MiddleCenter})
        header.Controls.Add(New Label With {.Text = style.EventName.ToUpperInvariant(), .Font = _fntTitle, .ForeColor = Color.White,
                            .BackColor = Color.Transparent, .Bounds = New Rectangle(54, 6, 274, 24),
                            .TextAlign = ContentAlignment.BottomLeft, .AutoEllipsis = True})
        ' White at alpha 230 sets the subtitle slightly apart from the title.
        header.Controls.Add(New Label With {.Text = warning.DisplayLabel, .Font = _fntSubtitle, .ForeColor = Color.FromArgb(230, 255, 255, 255),
                            .BackColor = Color.Transparent, .Bounds = New Rectangle(54, 31, 274, 17)})
        ' Placed at x 330 to 356, inside the 360-pixel width.
        Dim closeCross As New Button With {.Text = "×", .Font = _fntClose, .ForeColor = Color.White, .BackColor = Color.Transparent,
                                           .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(330, 3, 26, 26), .TabStop = False}
        closeCross.FlatAppearance.BorderSize = 0
        AddHandler closeCross.Click, Sub() Close()
        header.Controls.Add(closeCross)
        Controls.Add(header)
        ' This line fills the 1 pixel counted after HeaderHeight in totalHeight.
        Controls.Add(New Panel With {.Bounds = New Rectangle(0, HeaderHeight, FormWidth, 1), .BackColor = Color.FromArgb(70, 70, 80)})

        ' Rows start below the header, its separator and the top padding: 52 + 1 + 9 = 62.
        Dim y As Integer = HeaderHeight + 1 + BodyPadV
        For Each row In rows
            ' The label column spans x 14 to 108 (94 wide); the value column spans 108 to 346 (238
            ' wide) and shows an ellipsis when its text is longer.
            Controls.Add(New Label With {.Text = row.Key, .Font = _fntRowLabel, .ForeColor = Color.FromArgb(155, 155, 168),
                         .Bounds = New Rectangle(BodyPadH, y, ValueColX - BodyPadH, RowHeight), .TextAlign = ContentAlignment.MiddleLeft})
            Controls.Add(New Label With {.Text = row.Value, .Font = _fntRowValue, .ForeColor = Color.White,
                         .Bounds = New Rectangle(ValueColX, y, FormWidth - ValueColX - BodyPadH, RowHeight),
                         .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True})
            y += RowHeight
        Next

        ' Footer: the NWS page of the alert (when known) and Close.
        Dim footY As Integer = totalHeight - FooterHeight
        ' footY is the top of the footer band; this separator fills the 1 pixel counted before
        ' FooterHeight.
        Controls.Add(New Panel With {.Bounds = New Rectangle(0, footY, FormWidth, 1), .BackColor = Color.FromArgb(70, 70, 80)})
        ' Without a link the footer shows only Close.
        If Not String.IsNullOrEmpty(warning.Href) Then
            Dim nwsButton As New Button With {.Text = "NWS Details", .Font = _fntButton, .ForeColor = Color.White, .BackColor = _accent,
                                              .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(BodyPadH, footY + 5, 118, 28), .TabStop = False}
            nwsButton.FlatAppearance.BorderSize = 0
            AddHandler nwsButton.Click, Sub()
                                            Try
                                                ' An exception is swallowed, so a failed launch
                                                ' leaves the form open and shows nothing.
                                                Process.Start(warning.Href)
                                            Catch
                                                ' No browser registered on this machine.
                                            End Try
                                        End Sub
            Controls.Add(nwsButton)
        End If
        ' Its DialogResult closes a modally shown form, so it needs no Click handler; it spans
        ' footY + 5 to footY + 33, inside the 38-pixel footer.
        Dim closeButton As New Button With {.Text = "Close", .Font = _fntButton, .ForeColor = Color.White, .BackColor = Color.FromArgb(55, 55, 65),
                                            .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(268, footY + 5, 78, 28),
                                            .DialogResult = DialogResult.OK, .TabStop = False}
        closeButton.FlatAppearance.BorderSize = 0
        Controls.Add(closeButton)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Drawn at Width - 1 and Height - 1 so the 1-pixel outline stays inside the borderless
        ' form.
        Using pen As New Pen(_accent, 1.0F)
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Both keys close the form; the base handler still runs afterwards.
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Enter Then Close()
        MyBase.OnKeyDown(e)
    End Sub

End Class
