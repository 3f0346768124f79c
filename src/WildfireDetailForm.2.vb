' Builds a borderless, dark, fixed-width popup that describes one fire clicked on the map, using
' either its perimeter or its point incident. The constructor gathers parallel label and value
' lists, sizes the form from their count, and then calls BuildHeader, BuildBodyRows and
' BuildFooter in that order. Those builders place controls at absolute pixel positions worked out
' from the shared constants. The constructor sets _accent and _searchName before any builder runs,
' because the header, the Search button and OnPaint all read them. Escape or Return closes the
' popup, and so does either close button.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class WildfireDetailForm

    ''' <summary>
    ''' When both objects are present, the perimeter wins. fields and vals must stay the same
    ''' length, because BuildBodyRows reads values by the index of labels. For that reason, each
    ''' conditional row adds both entries on one single-line If.
    ''' </summary>
    Public Sub New(args As WildfireOverlay.FireLabelClickEventArgs, lastRefreshUtc As DateTime)
        Dim fields As New List(Of String)()
        Dim vals As New List(Of String)()
        Dim titleText As String = ""
        Dim subtitleText As String = ""

        If args.Perimeter IsNot Nothing Then
            Dim p = args.Perimeter
            Dim border = WildfireOverlay.FireStyle.ForCategory(p.IncidentTypeCategory).BorderColor
            ' The alpha is forced to 255 because the style border colours are partly transparent
            ' (alpha 200). For example, a WF border of 200,180,0,0 becomes a solid 180,0,0 header.
            _accent = Color.FromArgb(255, border.R, border.G, border.B)
            titleText = If(String.IsNullOrEmpty(p.IncidentName), "(Unnamed Fire)", p.IncidentName.ToUpperInvariant())
            subtitleText = p.TypeName
            ' The original casing is kept for the web search. An empty name leaves the footer
            ' without a Search button.
            _searchName = p.IncidentName
            ' Size and Status are always added because AcresDisplay and ContainmentDisplay fall
            ' back to "unknown" text, never to empty strings.
            fields.Add("Size") : vals.Add(p.AcresDisplay)
            fields.Add("Status") : vals.Add(p.ContainmentDisplay)
            If Not String.IsNullOrEmpty(p.ManagementOrg) Then fields.Add("Managed by") : vals.Add(p.ManagementOrg)
            If Not String.IsNullOrEmpty(p.MapMethod) Then fields.Add("Mapped") : vals.Add(p.MapMethod)
            If Not String.IsNullOrEmpty(p.UpdatedLocal) Then fields.Add("Data as of") : vals.Add(p.UpdatedLocal)

        ElseIf args.Incident IsNot Nothing Then
            Dim inc = args.Incident
            Dim border = WildfireOverlay.FireStyle.ForCategory(inc.IncidentTypeCategory).BorderColor
            ' This gives the same opaque accent as the perimeter branch.
            _accent = Color.FromArgb(255, border.R, border.G, border.B)
            titleText = If(String.IsNullOrEmpty(inc.IncidentName), "(Unnamed Fire)", inc.IncidentName.ToUpperInvariant())
            subtitleText = inc.TypeName
            _searchName = inc.IncidentName
            ' A zero size or the -1 containment sentinel drops its row rather than showing a
            ' placeholder.
            If inc.IncidentSize > 0 Then fields.Add("Size") : vals.Add(inc.IncidentSize.ToString("N0") & " acres")
            If inc.PercentContained >= 0 Then fields.Add("Contained") : vals.Add(inc.PercentContained.ToString("N0") & "%")
            ' A county without a state gives no location row at all.
            If Not String.IsNullOrEmpty(inc.POOCounty) AndAlso Not String.IsNullOrEmpty(inc.POOState) Then
                fields.Add("Location") : vals.Add(inc.POOCounty & ", " & inc.POOState)
            ElseIf Not String.IsNullOrEmpty(inc.POOState) Then
                fields.Add("State") : vals.Add(inc.POOState)
            End If
            If Not String.IsNullOrEmpty(inc.DispatchCenterID) Then fields.Add("Dispatch") : vals.Add(inc.DispatchCenterID)
            ' Discovered is always added, and DiscoveredLocal shows "unknown" when no discovery
            ' time was set.
            fields.Add("Discovered") : vals.Add(inc.DiscoveredLocal)

        Else
            ' With neither object supplied, _searchName stays Nothing, so no Search button is
            ' built.
            _accent = Color.DarkRed
            titleText = "(Unknown Fire)"
            subtitleText = ""
        End If

        ' Always append Last Checked as the final row
        fields.Add("Checked")
        ' DateTime.MinValue stands for "no refresh yet" and is shown as a dash.
        vals.Add(If(lastRefreshUtc = DateTime.MinValue, "—", functions.FormatLocalDateTime(lastRefreshUtc.ToLocalTime(), False)))

        ' Compute body height, then total form height
        Dim bodyRowCount = fields.Count
        ' Each row is 19px, with 9px of padding above and below. Six rows give 9 + 114 + 9 = 132,
        ' so the total is 52 + 1 + 132 + 1 + 38 = 224, where the two 1s are the separators under
        ' the header and above the footer. The Checked row keeps the count at one or more.
        Dim bodyHeight As Integer = 9 + Math.Max(1, bodyRowCount) * RowHeight + 9
        Dim totalHeight As Integer = HeaderHeight + 1 + bodyHeight + 1 + FooterHeight

        ' Form shell
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(FormWidth, totalHeight)
        Me.BackColor = Color.FromArgb(28, 28, 33)
        Me.ShowInTaskbar = False
        ' KeyPreview sends key presses to OnKeyDown even while a child control has focus.
        Me.KeyPreview = True

        ' The body starts just below the header and its 1px separator, at HeaderHeight + 1 = 53.
        BuildHeader(titleText, subtitleText)
        BuildBodyRows(fields, vals, HeaderHeight + 1)
        BuildFooter(totalHeight)
    End Sub

    '  HEADER — accent-filled strip with icon, bold name, subtitle, close ×
    '
    '  Layout (y coordinates within panel):
    '    icon    4..48   (44px)
    '    title   6..30   (24px, BottomLeft anchor)
    '    subtitle 31..48 (17px, TopLeft  anchor)
    '    close  3..29   (26px)
    Private Sub BuildHeader(title As String, subtitle As String)
        ' The header panel is filled with the accent, and its children use transparent backgrounds
        ' so the accent shows through. The close × at x 330 to 356 sits inside the 360px width.
        Dim header As New Panel() With {
            .Bounds = New Rectangle(0, 0, FormWidth, HeaderHeight),
            .BackColor = _accent
        }

        ' Icon
        Dim iconLbl As New Label() With {
            .Text = "🔥",
            .Font = _fntIcon,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(6, 4, 42, 44),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' Bold fire name — upper area, bottom-left anchored
        Dim titleLbl As New Label() With {
            .Text = title,
            .Font = _fntTitle,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(54, 6, 274, 24),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True
        }

        Dim subLbl As New Label() With {
            .Text = subtitle,
            .Font = _fntSubtitle,
            .ForeColor = Color.FromArgb(230, 255, 255, 255),
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(54, 31, 274, 17),
            .TextAlign = ContentAlignment.TopLeft
        }

        ' Close × — top-right, white on accent
        Dim closeBtn As New Button() With {
            .Text = "×",
            .Font = _fntClose,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(330, 3, 26, 26),
            .TabStop = False
        }
        closeBtn.FlatAppearance.BorderSize = 0
        closeBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 0, 0, 0)
        ' The header × closes the form directly rather than through a DialogResult as the footer
        ' Close does.
        AddHandler closeBtn.Click, Sub(s, ev) Me.Close()

        header.Controls.AddRange({iconLbl, titleLbl, subLbl, closeBtn})
        Me.Controls.Add(header)

        ' Thin separator below header
        Me.Controls.Add(New Panel() With {
            .Bounds = New Rectangle(0, HeaderHeight, FormWidth, 1),
            .BackColor = Color.FromArgb(70, 70, 80)
        })
    End Sub

    '  BODY ROWS — label + value pairs, directly on the form
    Private Sub BuildBodyRows(labels As List(Of String), values As List(Of String), startY As Integer)
        ' Rows start 9px below the header separator, for example at y 62.
        Dim y As Integer = startY + 9   ' 9px top padding
        ' The value column starts at 14 + 90 + 4 = 108 and is 360 - 108 - 14 = 238px wide, which
        ' leaves the same 14px margin on the right as on the left.
        Dim valueX As Integer = BodyPadH + LabelColWidth + 4
        Dim valueW As Integer = FormWidth - valueX - BodyPadH

        For i = 0 To labels.Count - 1
            Me.Controls.Add(New Label() With {
                .Text = labels(i),
                .Font = _fntRowLabel,
                .ForeColor = Color.FromArgb(155, 155, 168),
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(BodyPadH, y, LabelColWidth, RowHeight),
                .TextAlign = ContentAlignment.MiddleLeft
            })
            ' Values are cut off with an ellipsis instead of wrapping, since each row has a fixed
            ' 19px height.
            Me.Controls.Add(New Label() With {
                .Text = values(i),
                .Font = _fntRowValue,
                .ForeColor = Color.White,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(valueX, y, valueW, RowHeight),
                .TextAlign = ContentAlignment.MiddleLeft,
                .AutoEllipsis = True
            })
            y += RowHeight
        Next
    End Sub

    '  FOOTER — separator line + action buttons
    Private Sub BuildFooter(totalHeight As Integer)
        ' The footer takes the last 38px of the form. Its separator sits on the first of those
        ' pixel rows, and the buttons start 5px lower, for example at y 191 on a 224px form.
        Dim footerY As Integer = totalHeight - FooterHeight
        Dim btnY As Integer = footerY + 5

        ' Separator
        Me.Controls.Add(New Panel() With {
            .Bounds = New Rectangle(0, footerY, FormWidth, 1),
            .BackColor = Color.FromArgb(70, 70, 80)
        })

        ' Search Online (left)
        If Not String.IsNullOrEmpty(_searchName) Then
            Dim searchBtn As New Button() With {
                .Text = "Search Online",
                .Font = _fntButton,
                .ForeColor = Color.White,
                .BackColor = _accent,
                .FlatStyle = FlatStyle.Flat,
                .Bounds = New Rectangle(BodyPadH, btnY, 118, FooterButtonHeight),
                .TabStop = False
            }
            searchBtn.FlatAppearance.BorderSize = 0
            ' On hover, each channel is darkened by 30 and clamped at zero, so an accent of
            ' 180,0,0 hovers as 150,0,0.
            searchBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(
                Math.Max(0, _accent.R - 30),
                Math.Max(0, _accent.G - 30),
                Math.Max(0, _accent.B - 30))
            AddHandler searchBtn.Click, Sub(s, ev)
                                            ' Any exception from escaping the name or launching
                                            ' the browser is caught and discarded, so a click
                                            ' never raises from this handler.
                                            Try
                                                ' The query is the raw incident name plus "
                                                ' wildfire", URL-encoded. For example, "Oak Fire"
                                                ' becomes Oak%20Fire%20wildfire.
                                                Dim q = Uri.EscapeDataString(_searchName & " wildfire")
                                                Process.Start("https://www.google.com/search?q=" & q)
                                            Catch
                                            End Try
                                        End Sub
            Me.Controls.Add(searchBtn)
        End If

        ' Close (right)
        Dim closeBtn As New Button() With {
            .Text = "Close",
            .Font = _fntButton,
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(55, 55, 65),
            .FlatStyle = FlatStyle.Flat,
            .Bounds = New Rectangle(268, btnY, 78, FooterButtonHeight),
            .DialogResult = DialogResult.OK,
            .TabStop = False
        }
        ' The footer Close button ends at x 346, mirroring the 14px left margin. Its
        ' DialogResult.OK closes a modal showing without needing a click handler.
        closeBtn.FlatAppearance.BorderSize = 0
        closeBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 82)
        Me.Controls.Add(closeBtn)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Single accent-colored outer border
        Using pen As New Pen(_accent, 1)
            ' The rectangle uses Width - 1 and Height - 1 because a 1px pen draws one pixel past
            ' the right and bottom edges. Child controls such as the header panel paint over this
            ' border where they overlap it.
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        End Using
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Escape or Return closes the form, and the key is still passed on to the base handler
        ' afterwards.
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Return Then Me.Close()
        MyBase.OnKeyDown(e)
    End Sub

    '  State
    Private _accent As Color
    ''' <summary>
    ''' Holds the fire name for the search query. When it is Nothing or empty, the Search button is
    ''' not built.
    ''' </summary>
    Private _searchName As String

    '  Constants
    Private Const FormWidth As Integer = 360
    Private Const HeaderHeight As Integer = 52
    ''' <summary>
    ''' Both the height calculation in the constructor and the row placement in BuildBodyRows use
    ''' this value, so the two stay in step.
    ''' </summary>
    Private Const RowHeight As Integer = 19
    Private Const BodyPadV As Integer = 9  ' vertical padding at top/bottom of rows block
    Private Const BodyPadH As Integer = 14
    Private Const LabelColWidth As Integer = 90
    Private Const FooterHeight As Integer = 38
    Private Const FooterButtonHeight As Integer = 28

    '  Fonts
    Private ReadOnly _fntTitle As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    Private ReadOnly _fntSubtitle As New Font("Segoe UI", 7.5F, FontStyle.Regular)
    ''' <summary>
    ''' This font is used only by the header's flame icon label.
    ''' </summary>
    Private ReadOnly _fntIcon As New Font("Segoe UI Emoji", 22.0F, FontStyle.Regular)
    Private ReadOnly _fntClose As New Font("Segoe UI", 13.0F, FontStyle.Regular)
    Private ReadOnly _fntRowLabel As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _fntRowValue As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Private ReadOnly _fntButton As New Font("Segoe UI", 8.5F, FontStyle.Regular)

End Class
