Imports PinPoint.WildfireOverlay

Partial Friend Class WildfireDetailForm

    ' ── Geometry constants ───────────────────────────────────────────────────────
    Private Const FormWidth As Integer = 360
    ''' <summary>
    ''' The header band fills y 0 to 52 and its one-pixel divider sits at y 52, so the body rows are
    ''' laid out from y 53 (HeaderHeight + 1).
    ''' </summary>
    Private Const HeaderHeight As Integer = 52
    ''' <summary>
    ''' Every body row is 19 px tall, so each extra row adds exactly 19 px to the computed form
    ''' height and pushes only the footer down.
    ''' </summary>
    Private Const RowHeight As Integer = 19
    ''' <summary>
    ''' This padding is applied both above the first row and below the last row, so the body is
    ''' always 18 px plus the rows.
    ''' </summary>
    Private Const BodyPadV As Integer = 9
    ''' <summary>
    ''' This is the left inset for the row labels and the Search button. It is also the right margin
    ''' subtracted from the value column width: 360 - 108 - 14 = 238.
    ''' </summary>
    Private Const BodyPadH As Integer = 14
    ''' <summary>
    ''' Label cells span x 14 to 104, while the value cells start at the separate column offset of
    ''' 108 set in BuildBodyRows.
    ''' </summary>
    Private Const LabelColWidth As Integer = 90
    ''' <summary>
    ''' The footer takes the last 38 px of the form. BuildFooter puts its divider at totalHeight -
    ''' 38 and the buttons 5 px below that.
    ''' </summary>
    Private Const FooterHeight As Integer = 38
    ''' <summary>
    ''' A 28-px button placed 5 px into the 38-px footer leaves 5 px beneath it (5 + 28 + 5 = 38).
    ''' </summary>
    Private Const FooterButtonHeight As Integer = 28

    ' Accent color: fire-type color used for the header and border
    Private _accent As Color

    ' Wildfire name stored for the "Search Online" button
    Private _searchName As String

    ' Wildfire streams are unsupported, the form will 
    ' host a targeted aircraft tracking button
    Private _wantsAircraftArea As Boolean

    ' Is AircraftArea live or off
    Private _isAircraftAreaActive As Boolean

    ' Font cache — created once in constructor, disposed in Dispose()
    Private ReadOnly _fntTitle As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    ''' <summary>
    ''' These font instances are assigned to the labels and buttons built below, and the Dispose
    ''' override releases all of them together when the form is disposed.
    ''' </summary>
    Private ReadOnly _fntSubtitle As New Font("Segoe UI", 7.5F, FontStyle.Regular)
    Private ReadOnly _fntIcon As New Font("Segoe UI Emoji", 22.0F, FontStyle.Regular)
    Private ReadOnly _fntClose As New Font("Segoe UI", 13.0F, FontStyle.Regular)
    Private ReadOnly _fntRowLabel As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _fntRowValue As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Private ReadOnly _fntButton As New Font("Segoe UI", 8.5F, FontStyle.Regular)

    ' ─────────────────────────────────────────────────────────────────────────────
    ' _wantsAircraftArea is exposed for the dashboard via read only property
    Public ReadOnly Property WantsAircraftArea As Boolean
        Get
            ' This becomes True only when Track Aircraft is clicked, whatever its caption says.
            ' Escape, Enter and both close buttons leave it False. The caller must read this flag
            ' rather than DialogResult, because the footer Close button also returns OK.
            Return _wantsAircraftArea
        End Get
    End Property


    ' ── Constructor ──────────────────────────────────────────────────────────────
    Public Sub New(args As WildfireOverlay.FireLabelClickEventArgs,
                   lastRefreshUtc As DateTime, Optional isAircraftAreaActive As Boolean = False)
        ' This is stored before the footer is built because it decides whether the aircraft button
        ' reads Track Aircraft or Stop Tracking Aircraft.
        _isAircraftAreaActive = isAircraftAreaActive

        ' ── Build ordered row list ───────────────────────────────────────────────
        Dim rowLabels As New List(Of String)
        ' The two lists stay parallel because every branch adds to both in the same statement, and
        ' BuildBodyRows pairs them by index.
        Dim rowValues As New List(Of String)

        ' Both strings go straight into the header. In the unknown-fire branch the subtitle stays
        ' blank.
        Dim fireName As String = ""
        Dim fireType As String = ""

        ' A perimeter takes precedence when the click carries both a perimeter and an incident.
        ' When neither is present, the generic unknown-fire layout is used.
        If args.Perimeter IsNot Nothing Then

            ' ── WILDFIRE PERIMETER ───────────────────────────────────────────────
            Dim p As WildfirePerimeter = args.Perimeter  ' short alias
            ' The accent uses the category border colour from ForCategory, not ForFire, so it does
            ' not fade with containment. Its alpha is forced to 255 so the header, buttons and
            ' outline draw opaque; for example, the WF border (200,180,0,0) becomes (255,180,0,0).
            Dim zExtract As Color = FireStyle.ForCategory(p.IncidentTypeCategory).BorderColor
            _accent = Color.FromArgb(255, zExtract.R, zExtract.G, zExtract.B)
            ' The title is upper-cased for display, while _searchName keeps the original casing
            ' for the web search.
            fireName = If(String.IsNullOrEmpty(p.IncidentName), "(Unnamed Fire)", p.IncidentName.ToUpperInvariant())
            ' TypeName resolves the category through ForCategory, so a blank or unknown code shows
            ' as Wildland Fire in the subtitle.
            fireType = p.TypeName
            _searchName = p.IncidentName

            ' Size and Status always appear for a perimeter. Their display properties supply "size
            ' unknown" or "containment unknown" when acres are zero or less or containment is
            ' negative.
            rowLabels.Add("Size") : rowValues.Add(p.AcresDisplay)
            rowLabels.Add("Status") : rowValues.Add(p.ContainmentDisplay)

            ' Optional text fields add a row only when they are non-empty, so a sparse record
            ' gives a shorter form instead of blank rows.
            If Not String.IsNullOrEmpty(p.ManagementOrg) Then
                rowLabels.Add("Managed by") : rowValues.Add(p.ManagementOrg)
            End If

            If Not String.IsNullOrEmpty(p.MapMethod) Then
                rowLabels.Add("Mapped") : rowValues.Add(p.MapMethod)
            End If

            If Not String.IsNullOrEmpty(p.DiscoveredLocal) Then
                rowLabels.Add("Discovered") : rowValues.Add(p.DiscoveredLocal)
            End If

            ' Latest report is always shown, falling back to "none filed", unlike the optional
            ' rows around it.
            rowLabels.Add("Latest report") : rowValues.Add(If(String.IsNullOrEmpty(p.LatestReportLocal), "none filed", p.LatestReportLocal))

            ' UpdatedLocal is empty while DateCurrent still holds DateTime.MinValue, and then the
            ' Perimeter date row is dropped.
            If Not String.IsNullOrEmpty(p.UpdatedLocal) Then
                rowLabels.Add("Perimeter date") : rowValues.Add(p.UpdatedLocal)
            End If

        ElseIf args.Incident IsNot Nothing Then

            ' ── WILDFIRE INCIDENT ────────────────────────────────────────────────
            Dim z As WildfireIncident = args.Incident   ' short alias
            ' The same accent rule applies as in the perimeter branch: the category border colour
            ' at full opacity.
            Dim zExtract As Color = FireStyle.ForCategory(z.IncidentTypeCategory).BorderColor
            _accent = Color.FromArgb(255, zExtract.R, zExtract.G, zExtract.B)
            fireName = If(String.IsNullOrEmpty(z.IncidentName), "(Unnamed Fire)", z.IncidentName.ToUpperInvariant())
            fireType = z.TypeName
            _searchName = z.IncidentName

            ' A size of zero or less drops the row rather than printing "0 acres". N0 groups
            ' digits without decimals, so 1234.6 becomes 1,235.
            If z.IncidentSize > 0 Then
                rowLabels.Add("Size") : rowValues.Add(z.IncidentSize.ToString("N0") & " acres")
            End If

            ' Zero percent is still shown; only negative values count as absent.
            If z.PercentContained >= 0 Then
                rowLabels.Add("Contained") : rowValues.Add(z.PercentContained.ToString("N0") & "%")
            End If

            ' County and state are joined only when both exist. A state alone gets its own State
            ' row, and a county without a state is not shown.
            If Not String.IsNullOrEmpty(z.POOCounty) AndAlso Not String.IsNullOrEmpty(z.POOState) Then
                rowLabels.Add("Location") : rowValues.Add(z.POOCounty & ", " & z.POOState)
            ElseIf Not String.IsNullOrEmpty(z.POOState) Then
                rowLabels.Add("State") : rowValues.Add(z.POOState)  ' fallback
            End If

            If Not String.IsNullOrEmpty(z.DispatchCenterID) Then
                rowLabels.Add("Dispatch") : rowValues.Add(z.DispatchCenterID)
            End If

            ' Unlike the perimeter branch, Discovered is added unconditionally here, so its value
            ' may be an empty string.
            rowLabels.Add("Discovered") : rowValues.Add(z.DiscoveredLocal)
            rowLabels.Add("Latest report") : rowValues.Add(If(String.IsNullOrEmpty(z.LatestReportLocal), "none filed", z.LatestReportLocal))

        Else

            ' ── NO PERIMETER ────────────────────────────────────────────────────
            ' Edge case: no perimeter yet for a new fire area
            ' use "(Unknown Fire)" for the header and spawn a generic form

            _accent = Color.DarkRed
            ' _searchName stays unset here, so BuildFooter leaves out the Search Online button and
            ' the body holds only the Checked row.
            fireName = "(Unknown Fire)"
            fireType = ""
        End If

        ' ── Always-present last row ──────────────────────────────────────────────
        rowLabels.Add("Checked")
        ' A DateTime.MinValue refresh time shows as a dash instead of being converted to local
        ' time and formatted.
        rowValues.Add(If(lastRefreshUtc = DateTime.MinValue, "—",
                         functions.FormatLocalDateTime(lastRefreshUtc.ToLocalTime(), False)))

        ' ── Compute dynamic form height ──────────────────────────────────────────
        ' BodyPadV + (N rows × RowHeight) + BodyPadV
        Dim bodyHeight As Integer = BodyPadV + Math.Max(1, rowLabels.Count) * RowHeight + BodyPadV
        ' TotalHeight = header + header-rule(1) + body + 1 + footer
        Dim totalHeight As Integer = HeaderHeight + 1 + bodyHeight + 1 + FooterHeight
        '   HeaderHeight   = top of form → rule below header
        '   1              = 1 px rule below the header
        '   bodyHeight     = rows area
        '   1              = extra padding
        '   FooterHeight   = footer rule + button

        ' ── Form shell ───────────────────────────────────────────────────────────
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        ' Worked height: a perimeter with all eight rows gives a body of 9 + 8 × 19 + 9 = 170 and
        ' a total of 52 + 1 + 170 + 1 + 38 = 262. The unknown-fire case with one row gives 129.
        ' Math.Max never changes the count, because the Checked row is always added.
        Size = New Size(FormWidth, totalHeight)
        BackColor = Color.FromArgb(28, 28, 33)
        ShowInTaskbar = False
        ' KeyPreview lets OnKeyDown see Escape and Enter even while a child button has focus.
        KeyPreview = True

        ' ── Build sections top → bottom ───────────────────────────────────────────
        BuildHeader(fireName, fireType)
        ' The builders read _accent, _searchName and _isAircraftAreaActive, so they must run after
        ' the branches above have set them.
        BuildBodyRows(rowLabels, rowValues, HeaderHeight + 1)
        ' The footer is placed from the same totalHeight used for Size, so it always ends at the
        ' form's bottom edge.
        BuildFooter(totalHeight)

    End Sub

    ' ── Section builders ─────────────────────────────────────────────────────────

    Private Sub BuildHeader(title As String, subtitle As String)
        ' Header panel — colored background with fire emoji + name + type
        Dim pnlHeader As New Panel With {
            .Bounds = New Rectangle(0, 0, FormWidth, HeaderHeight),
            .BackColor = _accent
        }

        ' Fire emoji icon on the left
        Dim lblIcon As New Label With {
            .Text = "🔥",
            .Font = _fntIcon,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(6, 4, 42, 44),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' Fire name — bold, larger
        Dim lblTitle As New Label With {
            .Text = title,
            .Font = _fntTitle,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(54, 6, 274, 24),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True
        }

        ' Fire type subtitle — smaller, slightly transparent
        Dim lblSub As New Label With {
            .Text = subtitle,
            .Font = _fntSubtitle,
            .ForeColor = Color.FromArgb(230, 255, 255, 255),
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(54, 31, 274, 17),
            .TextAlign = ContentAlignment.TopLeft
        }

        ' Close button — top-right, clean × symbol
        Dim btnClose As New Button With {
            .Text = "×",
            .Font = _fntClose,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(330, 3, 26, 26),
            .TabStop = False
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' On hover, a translucent black overlay darkens whatever accent lies beneath the button.
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 0, 0, 0)
        ' This closes without setting _wantsAircraftArea, so the caller sees no tracking request.
        AddHandler btnClose.Click, Sub() Me.Close()

        ' The labels are children of the panel, so their transparent backgrounds show the accent
        ' fill.
        pnlHeader.Controls.AddRange({lblIcon, lblTitle, lblSub, btnClose})
        Controls.Add(pnlHeader)

        ' 1px divider below header
        Controls.Add(New Panel With {
            .Bounds = New Rectangle(0, HeaderHeight, FormWidth, 1),
            .BackColor = Color.FromArgb(70, 70, 80)
        })
    End Sub

    ''' <summary>
    ''' Lays out one label/value pair per row, advancing currentY by 19 px each time. The labels
    ''' list drives the loop, so values needs at least as many entries.
    ''' </summary>
    Private Sub BuildBodyRows(labels As List(Of String), values As List(Of String), startY As Integer)
        ' The first row begins padding below startY; for example, 53 + 9 puts it at y 62.
        Dim currentY As Integer = startY + BodyPadV
        Dim labelColW As Integer = 108
        ' Value cells span x 108 to 346, which keeps the 14-px right margin. Longer text is cut
        ' off with an ellipsis.
        Dim valueColW As Integer = FormWidth - labelColW - BodyPadH

        For i As Integer = 0 To labels.Count - 1
            ' Row label (muted — small, semi-transparent gray)
            Controls.Add(New Label With {
                .Text = labels(i),
                .Font = _fntRowLabel,
                .ForeColor = Color.FromArgb(155, 155, 168),
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(BodyPadH, currentY, LabelColWidth, RowHeight),
                .TextAlign = ContentAlignment.MiddleLeft
            })

            ' Row value (medium, white, auto-ellipsis for long strings)
            Controls.Add(New Label With {
                .Text = values(i),
                .Font = _fntRowValue,
                .ForeColor = Color.White,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(labelColW, currentY, valueColW, RowHeight),
                .TextAlign = ContentAlignment.MiddleLeft,
                .AutoEllipsis = True
            })

            currentY += RowHeight
        Next
    End Sub

    Private Sub BuildFooter(totalHeight As Integer)
        ' For example, a total of 262 puts the footer divider at 224 and the buttons at 229,
        ' ending at 257.
        Dim footY As Integer = totalHeight - FooterHeight
        Dim btnY As Integer = footY + 5

        ' 1px divider above footer
        Controls.Add(New Panel With {
            .Bounds = New Rectangle(0, footY, FormWidth, 1),
            .BackColor = Color.FromArgb(70, 70, 80)
        })

        ' ── "Search Online" button (only when a wildfire name is available) ──────
        If Not String.IsNullOrEmpty(_searchName) Then
            ' Footer buttons use fixed x ranges (14–132, 140–262 and 268–346), so the aircraft and
            ' Close buttons keep their places when this one is omitted.
            Dim btnSearch As New Button With {
                .Text = "Search Online",
                .Font = _fntButton,
                .ForeColor = Color.White,
                .BackColor = _accent,
                .FlatStyle = FlatStyle.Flat,
                .Bounds = New Rectangle(BodyPadH, btnY, 118, FooterButtonHeight),
                .TabStop = False
            }
            btnSearch.FlatAppearance.BorderSize = 0
            ' The hover colour darkens each channel by 30, clamped at 0; for example, (180,0,0)
            ' becomes (150,0,0).
            btnSearch.FlatAppearance.MouseOverBackColor = Color.FromArgb(Math.Max(0, _accent.R - 30), Math.Max(0, _accent.G - 30), Math.Max(0, _accent.B - 30))
            AddHandler btnSearch.Click, Sub()
                                            ' Uri.EscapeDataString encodes the spaces and
                                            ' punctuation in the name so it arrives as a single
                                            ' query value after q=.
                                            Try
                                                ' Open the browser and handle URL string
                                                Dim searchUrl As String = "https://www.google.com/search?q=" & Uri.EscapeDataString(_searchName & " wildfire")
                                                ' Any failure to launch the URL is swallowed, so the
                                                ' dialog simply stays open.
                                                System.Diagnostics.Process.Start(searchUrl)
                                            Catch
                                                ' Stay silent if the browser doesn't open
                                            End Try
                                        End Sub
            Controls.Add(btnSearch)
        End If

        ' ── "Track Aircraft" button ──────────────────────────────────────────────
        ' Sets _wantsAircraftArea = True and closes with DialogResult.OK.
        ' Dashboard checks WantsAircraftArea after ShowDialog returns.
        Dim btnTrafficArea As New Button With {
           .Text = If(_isAircraftAreaActive, "Stop Tracking Aircraft", "Track Aircraft"),
           .Font = _fntButton,
           .ForeColor = Color.White,
           .BackColor = Color.FromArgb(55, 55, 65),
           .FlatStyle = FlatStyle.Flat,
           .Bounds = New Rectangle(140, btnY, 122, FooterButtonHeight),
           .TabStop = False
       }
        btnTrafficArea.FlatAppearance.BorderSize = 0
        btnTrafficArea.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 82)
        AddHandler btnTrafficArea.Click, Sub()
                                             ' The same flag is set whichever caption is shown, so
                                             ' telling start from stop depends on the
                                             ' isAircraftAreaActive value the caller passed in.
                                             _wantsAircraftArea = True
                                             ' DialogResult is assigned before Close so the modal
                                             ' call returns OK.
                                             Me.DialogResult = DialogResult.OK
                                             Me.Close()
                                         End Sub
        Controls.Add(btnTrafficArea)

        ' ── "Close" button — right-most ──────────────────────────────────────────
        Dim btnClose As New Button With {
            .Text = "Close",
            .Font = _fntButton,
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(55, 55, 65),
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(268, btnY, 78, FooterButtonHeight),
            .DialogResult = DialogResult.OK,
            .TabStop = False
        }
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 82)
        ' Because the button's DialogResult is OK, clicking it closes a modally shown form without
        ' a click handler, and WantsAircraftArea stays False.
        Controls.Add(btnClose)

    End Sub

    ' ── Paint: accent-colored border ─────────────────────────────────────────────
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Base painting runs first, then the outline is drawn over the form background. Child
        ' controls such as the header panel cover it where they overlap.
        MyBase.OnPaint(e)
        Using pen As New Pen(_accent, 1.0F)
            ' Width - 1 and Height - 1 keep the one-pixel outline inside the client area on the
            ' right and bottom edges.
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    ' ── Escape or Enter closes the form ──────────────────────────────────────────
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Both keys close the form without setting _wantsAircraftArea, so neither counts as a
        ' tracking request.
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Enter Then Me.Close()
        MyBase.OnKeyDown(e)
    End Sub

End Class
