''' <summary>
''' The read-only detail dialog for one ADS-B target. It has a themed header with the aircraft's name,
''' one label/value row for each reported field, and a footer. The footer holds the three tracking-flag
''' action buttons, the send-to-APRS button, a button that opens the aircraft on ADS-B Exchange in the
''' default browser, and Close.
''' Every action button records its answer in <see cref="RequestedAction"/> and closes the dialog.
''' </summary>
Partial Friend Class AdsbDetailForm

    ''' <summary>The action requested through a footer button, or None when the form was closed with Close,
    ''' Esc or Enter. The caller reads this after ShowDialog returns.</summary>
    Public ReadOnly Property RequestedAction As AdsbAircraftAction
        Get
            ' The header × button also leaves this at None, because its handler calls Close
            ' without touching the field.
            Return _requestedAction
        End Get
    End Property

    ' Metrics
    Private Const FormWidth As Integer = 480
    ''' <summary>
    ''' The form height is HeaderHeight, a 1-pixel divider, the body, another 1-pixel divider and
    ''' FooterHeight. Changing any of these constants moves every control placed after it.
    ''' </summary>
    Private Const HeaderHeight As Integer = 52
    Private Const RowHeight As Integer = 19
    Private Const BodyPadV As Integer = 9
    Private Const BodyPadH As Integer = 14
    Private Const LabelColWidth As Integer = 100
    Private Const FooterHeight As Integer = 78
    Private Const FooterButtonHeight As Integer = 28

    ' Colour
    Private Shared ReadOnly AccentColor As Color = Color.FromArgb(38, 84, 130)
    ''' <summary>
    ''' An instance copy of the shared accent colour. It is used for the header background, the
    ''' accented action buttons and the border painted in OnPaint.
    ''' </summary>
    Private ReadOnly _accent As Color = AccentColor

    ' Unit conversions
    Private Const FeetPerMeter As Double = 3.28084
    Private Const KilometersPerHourPerKnot As Double = 1.852
    Private Const FeetPerMinutePerMeterPerSecond As Double = 196.85

    ' Identity and tracking state captured at construction.
    Private ReadOnly _hex As String
    ''' <summary>
    ''' Holds the aircraft's tracked, pinned, muted and APRS-sending bits. This form only reads
    ''' them, to choose each toggle button's wording, and never changes them.
    ''' </summary>
    Private ReadOnly _flags As AdsbAircraftFlags
    ' Non-Nothing when the aircraft cannot be relayed to APRS; the Send-to-APRS button is then replaced
    ' by a disabled note.
    Private ReadOnly _aprsNotSendableReason As String
    ' True when there is a live, enabled emergency: the squawk row is highlighted as an alert.
    Private _isEmergency As Boolean

    ' The footer button's answer, exposed through RequestedAction.
    Private _requestedAction As AdsbAircraftAction = AdsbAircraftAction.None

    ' Fonts (created in the constructor, disposed in Dispose)
    Private ReadOnly _fntTitle As Font
    Private ReadOnly _fntSubtitle As Font
    Private ReadOnly _fntIcon As Font
    Private ReadOnly _fntClose As Font
    Private ReadOnly _fntRowLabel As Font
    Private ReadOnly _fntRowValue As Font
    Private ReadOnly _fntButton As Font

    ''' <summary>
    ''' The whole layout is built in code. The constructor formats the rows, sizes the form to fit
    ''' them, then builds the header, body and footer in that order.
    ''' </summary>
    Public Sub New(aircraft As AdsbAircraft, isMetric As Boolean, flags As AdsbAircraftFlags)
        If aircraft Is Nothing Then Throw New ArgumentNullException(NameOf(aircraft))

        ' One clock read for every derived value.
        Dim now As Date = Date.UtcNow

        ' These fonts are shared by every label and button. A modal form is not disposed by
        ' closing it, so they live until the caller disposes the dialog.
        _fntTitle = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        _fntSubtitle = New Font("Segoe UI", 7.5F, FontStyle.Regular)
        _fntIcon = New Font("Segoe UI Emoji", 20.0F, FontStyle.Regular)
        _fntClose = New Font("Segoe UI", 13.0F, FontStyle.Regular)
        _fntRowLabel = New Font("Segoe UI", 8.5F, FontStyle.Regular)
        _fntRowValue = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        _fntButton = New Font("Segoe UI", 8.5F, FontStyle.Regular)

        _hex = aircraft.Hex
        _flags = flags
        ' A non-Nothing reason makes BuildFooter show a disabled note in place of the Send to APRS
        ' button.
        _aprsNotSendableReason = AdsbAprsRelayService.GetNotSendableReason(aircraft)

        ' Build the field list first: the rows depend on the configured unit system and the live
        ' emergency flag, and the body grows to fit however many rows the aircraft produces.
        Dim labels As New List(Of String)()
        Dim values As New List(Of String)()
        AddRow(labels, values, "Registration", aircraft.Registration)
        ' Aircraft type is the only field given an explicit placeholder. Every other empty value
        ' is dropped by AddRow.
        AddRow(labels, values, "Aircraft type", If(aircraft.AircraftType.Length > 0, aircraft.AircraftType, "not reported"))
        AddRow(labels, values, "Category", AdsbIconLibrary.DescribeCategory(aircraft.Category))
        Dim iconPaletteKey As String = Nothing
        ' The palette key shown in parentheses in the Map icon row comes back from Classify
        ' through its second argument.
        Dim iconClass As AdsbIconClass = AdsbIconLibrary.Classify(aircraft, iconPaletteKey)
        AddRow(labels, values, "Map icon", AdsbIconLibrary.GetIconName(iconClass) & " (" & iconPaletteKey & ")")
        AddRow(labels, values, "Operator", aircraft.OperatorName)
        Dim squawkValue As String = aircraft.Squawk
        ' This must be set before BuildBodyRows runs, because that method reads it to colour the
        ' Squawk value. The alert needs both the setting and a reported emergency name.
        _isEmergency = My.Settings.adsbAlertOnEmergency AndAlso aircraft.EmergencyName IsNot Nothing
        If _isEmergency Then squawkValue = aircraft.Squawk & "  -  " & aircraft.EmergencyName
        AddRow(labels, values, "Squawk", squawkValue)
        AddRow(labels, values, "Altitude", FormatAltitude(aircraft, isMetric))
        AddRow(labels, values, "Ground speed", FormatSpeed(aircraft, isMetric))
        ' The track is rounded by CInt and zero-padded to three digits, so 45.6 becomes "046°".
        AddRow(labels, values, "Track", If(aircraft.TrackDegrees.HasValue, CInt(aircraft.TrackDegrees.Value).ToString("000") & "°", String.Empty))
        AddRow(labels, values, "Vertical rate", FormatVerticalRate(aircraft, isMetric))
        ' Invariant culture keeps a dot as the decimal mark, so the comma between latitude and
        ' longitude stays unambiguous on systems that use a comma for decimals.
        AddRow(labels, values, "Position",
               aircraft.Latitude.ToString("0.0000", Globalization.CultureInfo.InvariantCulture) & ", " &
               aircraft.Longitude.ToString("0.0000", Globalization.CultureInfo.InvariantCulture))
        ' The age uses the single now read at the start, so it agrees with the other derived
        ' values.
        AddRow(labels, values, "Last heard", CInt(aircraft.GetPositionAgeSeconds(now)).ToString() & " s ago")
        ' The band and the MLAT note are appended only when present. The row reads as the source
        ' name, then the band in parentheses, then ", MLAT position".
        AddRow(labels, values, "Source",
               aircraft.SourceName & If(aircraft.Band.Length > 0, " (" & aircraft.Band & " MHz)", String.Empty) &
               If(aircraft.IsMlat, ", MLAT position", String.Empty))
        AddRow(labels, values, "ICAO address", aircraft.Hex.ToUpperInvariant() &
               If(aircraft.IsMilitary, "  (flagged military)", String.Empty))

        ' The body grows with the row count. With 12 rows it is 9*2 + 12*19 = 246, giving a form
        ' height of 52 + 1 + 246 + 1 + 78 = 378. Math.Max keeps one row's height even when no
        ' field was reported.
        Dim bodyHeight As Integer = BodyPadV * 2 + Math.Max(1, labels.Count) * RowHeight
        Dim totalHeight As Integer = HeaderHeight + 1 + bodyHeight + 1 + FooterHeight

        ' With no system border, the header × button, the Esc/Enter handling and the border
        ' painted in OnPaint stand in for the window chrome.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(FormWidth, totalHeight)
        BackColor = Color.FromArgb(28, 28, 33)
        ShowInTaskbar = False
        ' KeyPreview lets OnKeyDown see Esc and Enter even when a child control has focus.
        KeyPreview = True

        Dim subParts As String = aircraft.AircraftType
        ' Type and operator are joined with a spaced dash only when both exist, giving "type  -
        ' operator". An empty type leaves just the operator, and an empty operator leaves just the
        ' type.
        If aircraft.OperatorName.Length > 0 Then subParts = If(subParts.Length > 0, subParts & "  -  ", String.Empty) & aircraft.OperatorName
        BuildHeader(aircraft.DisplayName, subParts)
        ' The body starts one pixel below the header, after the divider line that BuildHeader
        ' adds.
        BuildBodyRows(labels, values, HeaderHeight + 1)
        ' BuildFooter places its controls upward from totalHeight, so it must get the same height
        ' the form was sized to.
        BuildFooter(totalHeight)
    End Sub

#Region "Field pre-formatting"

    ''' <summary>Appends a row only when the aircraft reports the field -- unreported fields are omitted
    ''' rather than shown as placeholders.</summary>
    Private Shared Sub AddRow(labels As List(Of String), values As List(Of String), label As String, value As String)
        ' Because a label and its value are skipped together, both lists always stay the same
        ' length and index-aligned, which BuildBodyRows relies on.
        If String.IsNullOrEmpty(value) Then Return
        labels.Add(label)
        values.Add(value)
    End Sub

    Private Shared Function FormatAltitude(aircraft As AdsbAircraft, isMetric As Boolean) As String
        ' The on-ground state takes precedence over any reported altitude.
        If aircraft.IsOnGround Then Return "On the ground"
        If Not aircraft.AltitudeFeet.HasValue Then Return String.Empty
        ' In metric, 35,000 ft / 3.28084 is about 10,668, shown as "10,668 m". The N0 format uses
        ' the current culture's group separator.
        If isMetric Then Return CInt(aircraft.AltitudeFeet.Value / FeetPerMeter).ToString("N0") & " m"
        Return aircraft.AltitudeFeet.Value.ToString("N0") & " ft"
    End Function

    Private Shared Function FormatSpeed(aircraft As AdsbAircraft, isMetric As Boolean) As String
        If Not aircraft.GroundSpeedKnots.HasValue Then Return String.Empty
        ' For example, 450 kt * 1.852 = 833.4, which CInt rounds to "833 km/h".
        If isMetric Then Return CInt(aircraft.GroundSpeedKnots.Value * KilometersPerHourPerKnot).ToString("N0") & " km/h"
        Return CInt(aircraft.GroundSpeedKnots.Value).ToString("N0") & " kt"
    End Function

    Private Shared Function FormatVerticalRate(aircraft As AdsbAircraft, isMetric As Boolean) As String
        If Not aircraft.VerticalRateFpm.HasValue Then Return String.Empty
        Dim fpm As Integer = aircraft.VerticalRateFpm.Value
        ' The format gives an explicit sign to positive and negative values and a bare 0 for zero.
        ' So -1500 ft/min / 196.85 ≈ -7.62 shows as "-8 m/s", while 90 ft/min rounds to "0 m/s".
        If isMetric Then Return CInt(fpm / FeetPerMinutePerMeterPerSecond).ToString("+0;-0;0") & " m/s"
        ' The imperial value keeps both the sign and the group separators, so 1500 gives "+1,500
        ' ft/min".
        Return fpm.ToString("+#,0;-#,0;0") & " ft/min"
    End Function

#End Region

#Region "Layout"

    ''' <summary>The themed header: a plane glyph, the aircraft name over its type/operator, and a close
    ''' button.</summary>
    Private Sub BuildHeader(title As String, subtitle As String)
        ' The header controls are children of this panel, so their bounds are relative to the
        ' panel, not to the form.
        Dim header As New Panel() With {.Bounds = New Rectangle(0, 0, FormWidth, HeaderHeight), .BackColor = _accent}

        Dim icon As New Label() With {.Text = ChrW(&H2708), .Font = _fntIcon, .ForeColor = Color.White,
                                      .BackColor = Color.Transparent, .AutoSize = False,
                                      .Bounds = New Rectangle(6, 4, 42, 44), .TextAlign = ContentAlignment.MiddleCenter}

        ' The title and subtitle run from x=54 and are 394 pixels wide, stopping 32 pixels short
        ' of the right edge to leave room for the × button at x=450. AutoEllipsis trims long
        ' names.
        Dim titleLabel As New Label() With {.Text = title, .Font = _fntTitle, .ForeColor = Color.White,
                                            .BackColor = Color.Transparent, .AutoSize = False,
                                            .Bounds = New Rectangle(54, 6, FormWidth - 54 - 32, 24),
                                            .TextAlign = ContentAlignment.BottomLeft, .AutoEllipsis = True}
        Dim subtitleLabel As New Label() With {.Text = subtitle, .Font = _fntSubtitle, .ForeColor = Color.FromArgb(230, 255, 255, 255),
                                               .BackColor = Color.Transparent, .AutoSize = False,
                                               .Bounds = New Rectangle(54, 31, FormWidth - 54 - 32, 17),
                                               .TextAlign = ContentAlignment.TopLeft, .AutoEllipsis = True}

        ' × close button.
        Dim closeBtn As New Button() With {
            .Text = ChrW(&HD7), .Font = _fntClose, .ForeColor = Color.White, .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(FormWidth - 30, 3, 26, 26), .TabStop = False
        }
        closeBtn.FlatAppearance.BorderSize = 0
        closeBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 0, 0, 0)
        AddHandler closeBtn.Click, Sub(s, ev) Me.Close()

        header.Controls.AddRange(New Control() {icon, titleLabel, subtitleLabel, closeBtn})
        Controls.Add(header)

        ' This 1-pixel divider fills the row between header and body. It is counted by the first
        ' +1 in the constructor's height sum.
        Controls.Add(New Panel() With {.Bounds = New Rectangle(0, HeaderHeight, FormWidth, 1),
                                       .BackColor = Color.FromArgb(70, 70, 80)})
    End Sub

    ''' <summary>One label/value row for each reported field.</summary>
    Private Sub BuildBodyRows(labels As List(Of String), values As List(Of String), startY As Integer)
        Dim y As Integer = startY + BodyPadV
        Dim valueX As Integer = BodyPadH + LabelColWidth + 4   ' 118: four pixels right of the label column
        ' 480 - 118 - 14 gives a 348-pixel value column, whose right margin matches the left
        ' padding.
        Dim valueWidth As Integer = FormWidth - valueX - BodyPadH
        For i As Integer = 0 To labels.Count - 1
            Controls.Add(New Label() With {.Text = labels(i), .Font = _fntRowLabel, .ForeColor = Color.FromArgb(155, 155, 168),
                                           .BackColor = Color.Transparent, .AutoSize = False,
                                           .Bounds = New Rectangle(BodyPadH, y, LabelColWidth, RowHeight),
                                           .TextAlign = ContentAlignment.MiddleLeft})
            ' An enabled emergency highlights the Squawk value as an alert.
            Dim valueColor As Color = If(_isEmergency AndAlso labels(i) = "Squawk", Color.FromArgb(255, 90, 90), Color.White)
            Controls.Add(New Label() With {.Text = values(i), .Font = _fntRowValue, .ForeColor = valueColor,
                                           .BackColor = Color.Transparent, .AutoSize = False,
                                           .Bounds = New Rectangle(valueX, y, valueWidth, RowHeight),
                                           .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True})
            y += RowHeight
        Next
    End Sub

    ''' <summary>The footer: the three tracking-flag action buttons, the open-on-ADS-B-Exchange web button,
    ''' the send-to-APRS button (or the disabled military note) and Close.</summary>
    Private Sub BuildFooter(totalHeight As Integer)
        ' The footer starts FooterHeight above the bottom edge, and its 1-pixel divider sits on
        ' the footer's first row.
        Dim footerTop As Integer = totalHeight - FooterHeight
        Controls.Add(New Panel() With {.Bounds = New Rectangle(0, footerTop, FormWidth, 1),
                                       .BackColor = Color.FromArgb(70, 70, 80)})

        Dim actionsY As Integer = footerTop + 6
        ' The second button row sits 6 pixels below the first and ends at footerTop + 68, leaving
        ' 10 pixels before the bottom edge.
        Dim webY As Integer = actionsY + FooterButtonHeight + 6

        ' The three tracking-flag actions across the top of the footer.
        Dim actionBtnW As Integer = 145
        ' Each label reflects the current flag bit, but the recorded action is a toggle either
        ' way. Buttons are 145 wide with 8-pixel gaps, so the third ends at 14 + 3*145 + 2*8 =
        ' 465, leaving the 14-pixel right margin.
        AddActionButton(If((_flags And AdsbAircraftFlags.Tracked) <> 0, "Stop tracking", "Track (breadcrumbs)"),
                        AdsbAircraftAction.ToggleTrack, New Rectangle(BodyPadH, actionsY, actionBtnW, FooterButtonHeight), isAccented:=True)
        AddActionButton(If((_flags And AdsbAircraftFlags.Pinned) <> 0, "Unpin", "Pin (always show)"),
                        AdsbAircraftAction.TogglePin, New Rectangle(BodyPadH + actionBtnW + 8, actionsY, actionBtnW, FooterButtonHeight), isAccented:=True)
        AddActionButton(If((_flags And AdsbAircraftFlags.Muted) <> 0, "Unmute", "Mute (hide)"),
                        AdsbAircraftAction.ToggleMute, New Rectangle(BodyPadH + 2 * (actionBtnW + 8), actionsY, actionBtnW, FooterButtonHeight), isAccented:=True)

        ' The open-on-ADS-B-Exchange button.
        Dim webBtn As New Button() With {
            .Text = "View on ADS-B Exchange",
            .Font = _fntButton, .ForeColor = Color.White, .BackColor = Color.FromArgb(55, 55, 65),
            .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(BodyPadH, webY, 170, FooterButtonHeight), .TabStop = False
        }
        webBtn.FlatAppearance.BorderSize = 0
        ' Opening the web page leaves the dialog open and RequestedAction unchanged.
        AddHandler webBtn.Click, AddressOf OnWebButtonClick
        Controls.Add(webBtn)

        ' The send-to-APRS toggle beside the web button, or the disabled military note when the aircraft
        ' cannot be relayed.
        Dim sendX As Integer = BodyPadH + webBtn.Width + 8
        ' sendX is 14 + 170 + 8 = 192, so the APRS control is 188 wide and ends at x=380. That is
        ' eight pixels before the Close button at 480 - 92 = 388.
        Dim sendW As Integer = 380 - sendX
        If _aprsNotSendableReason Is Nothing Then
            AddActionButton(If((_flags And AdsbAircraftFlags.SendingToAprs) <> 0, "Stop sending to APRS", "Send to APRS"),
                            AdsbAircraftAction.ToggleSendToAprs, New Rectangle(sendX, webY, sendW, FooterButtonHeight), isAccented:=False)
        Else
            ' The note is a disabled button, so it matches the other footer controls in size and
            ' style but cannot be clicked.
            Dim advisory As New Button() With {
                .Text = "Not sent to APRS (military)",
                .Font = _fntButton, .ForeColor = Color.FromArgb(150, 150, 160), .BackColor = Color.FromArgb(40, 40, 46),
                .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(sendX, webY, sendW, FooterButtonHeight),
                .Enabled = False, .TabStop = False
            }
            advisory.FlatAppearance.BorderSize = 0
            Controls.Add(advisory)
        End If

        ' Close has no click handler; its DialogResult alone ends ShowDialog with OK, and
        ' RequestedAction stays None.
        Dim closeBtn As New Button() With {
            .Text = "Close", .Font = _fntButton, .ForeColor = Color.White, .BackColor = Color.FromArgb(55, 55, 65),
            .FlatStyle = FlatStyle.Flat, .Bounds = New Rectangle(FormWidth - 92, webY, 78, FooterButtonHeight),
            .DialogResult = DialogResult.OK, .TabStop = False
        }
        closeBtn.FlatAppearance.BorderSize = 0
        closeBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 82)
        Controls.Add(closeBtn)
    End Sub

    ''' <summary>Adds one themed footer action button: it records the action and closes the dialog.
    ''' <paramref name="isAccented"/> picks the solid accent colour (the tracking-flag actions) against
    ''' the plain dark surface (the send-to-APRS toggle).</summary>
    Private Sub AddActionButton(text As String, action As AdsbAircraftAction, bounds As Rectangle, isAccented As Boolean)
        Dim btn As New Button() With {
            .Text = text, .Font = _fntButton, .ForeColor = Color.White,
            .BackColor = If(isAccented, _accent, Color.FromArgb(55, 55, 65)),
            .FlatStyle = FlatStyle.Flat, .Bounds = bounds, .TabStop = False
        }
        btn.FlatAppearance.BorderSize = 0
        ' The action is stored before Close so it is already set when ShowDialog returns.
        AddHandler btn.Click, Sub()
                                  _requestedAction = action
                                  DialogResult = DialogResult.OK
                                  Close()
                              End Sub
        Controls.Add(btn)
    End Sub

    Private Sub OnWebButtonClick(sender As Object, e As EventArgs)
        Try
            ' The hex address is URL-escaped into the query string. On .NET Framework,
            ' Process.Start hands a URL to the shell, which opens it in the default browser.
            Process.Start("https://globe.adsbexchange.com/?icao=" & Uri.EscapeDataString(_hex))
        Catch ex As Exception
            ' A failure is logged and shown to the user, but the dialog stays open.
            functions.Log("AdsbDetailForm: could not open the browser: " & ex.Message)
            MessageBox.Show(Me, "The web page could not be opened: " & ex.Message,
                            "Aircraft", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Form events"

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(_accent, 1)
            ' The rectangle is one pixel smaller than the form because DrawRectangle with a
            ' 1-pixel pen covers width + 1 and height + 1 pixels. Without the -1, the right and
            ' bottom lines would fall off the form.
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        End Using
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Esc and Enter both just close the dialog, so neither key ever triggers an action.
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Enter Then
            Me.Close()
        End If
        MyBase.OnKeyDown(e)
    End Sub

#End Region

End Class
