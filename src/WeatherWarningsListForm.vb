Imports PinPoint.WeatherWarnings

Partial Friend Class WeatherWarningsListForm

#Region "Layout constants"

    ''' <summary>Logical width of the popup form in pixels.</summary>
    Private Const FormW As Integer = 450

    ''' <summary>Height of a single warning row in pixels.</summary>
    Private Const RowH As Integer = 58

    ''' <summary>Width of the left severity accent panel.</summary>
    Private Const AccentW As Integer = 5

    ''' <summary>Horizontal start of the weather-type icon label.</summary>
    Private Const IconX As Integer = 11

    ''' <summary>Width reserved for the weather-type icon label.</summary>
    Private Const IconW As Integer = 30

    ''' <summary>Horizontal start of the main content area (event name + detail).</summary>
    Private Const ContentX As Integer = 47

    ''' <summary>Maximum panel height before a vertical scrollbar appears.</summary>
    Private Const MaxListH As Integer = 520

#End Region

#Region "Color palette"

    Private Shared ReadOnly ColBack As Color = Color.FromArgb(250, 250, 252)
    Private Shared ReadOnly ColRowNormal As Color = Color.White
    Private Shared ReadOnly ColRowHover As Color = Color.FromArgb(232, 244, 255)
    Private Shared ReadOnly ColDivider As Color = Color.FromArgb(215, 215, 228)
    Private Shared ReadOnly ColText As Color = Color.FromArgb(20, 20, 30)
    Private Shared ReadOnly ColMuted As Color = Color.FromArgb(108, 108, 128)
    Private Shared ReadOnly ColAmber As Color = Color.FromArgb(182, 80, 0)
    Private Shared ReadOnly ColLink As Color = Color.FromArgb(0, 102, 204)
    Private Shared ReadOnly ColError As Color = Color.FromArgb(170, 50, 50)

#End Region

#Region "Fonts — disposed in Dispose"

    ''' <summary>
    ''' An emoji-capable font is needed for the weather-type glyphs. All four fonts are freed in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly _fntIcon As New Font("Segoe UI Emoji", 14, FontStyle.Regular)
    Private ReadOnly _fntName As New Font("Segoe UI", 9, FontStyle.Bold)
    Private ReadOnly _fntDetail As New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly _fntEmpty As New Font("Segoe UI", 8.5F, FontStyle.Regular)

#End Region

#Region "VTEC ordering"

    ''' <summary>
    ''' Display priority per VTEC phenomenon/significance code; lower values sort first.
    ''' </summary>
    Private Shared ReadOnly VtecPriority As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"TO.W", 1},   ' Tornado Warning
        {"EW.W", 2},   ' Extreme Wind Warning
        {"SV.W", 3},   ' Severe Thunderstorm Warning
        {"HU.W", 4},   ' Hurricane Warning
        {"SS.W", 5},   ' Storm Surge Warning
        {"TR.W", 6},   ' Tropical Storm Warning
        {"FF.W", 7},   ' Flash Flood Warning
        {"FA.W", 8},   ' Areal Flood Warning
        {"FL.W", 9},   ' Flood Warning
        {"BZ.W", 10},  ' Blizzard Warning
        {"IS.W", 11},  ' Ice Storm Warning
        {"WS.W", 12},  ' Winter Storm Warning
        {"EH.W", 13},  ' Excessive Heat Warning
        {"FW.W", 14},  ' Red Flag Warning
        {"DS.W", 15},  ' Dust Storm Warning
        {"HW.W", 16},  ' High Wind Warning
        {"TO.A", 17},  ' Tornado Watch
        {"SV.A", 18},  ' Severe Thunderstorm Watch
        {"FF.A", 19},  ' Flash Flood Watch
        {"FL.A", 20},  ' Flood Watch
        {"HU.A", 21},  ' Hurricane Watch
        {"FW.A", 22},  ' Fire Weather Watch
        {"WW.Y", 23},  ' Winter Weather Advisory
        {"SN.Y", 24},  ' Snow Advisory
        {"FG.Y", 25}   ' Fog Advisory
    }

#End Region

#Region "State"

    Private ReadOnly _overlay As WeatherWarningOverlayManager
    Private ReadOnly _map As GMap.NET.WindowsForms.GMapControl

    ' Debounce timer: prevents a LIST REBUILD on every single pixel of map scroll.
    Private ReadOnly _viewportDebounce As New Timer() With {.Interval = 350}

    Private _listPanel As Panel

#End Region

#Region "Constructor"

    Public Sub New(overlay As WeatherWarningOverlayManager,
                   mapControl As GMap.NET.WindowsForms.GMapControl)
        MyBase.New()
        _overlay = overlay
        _map = mapControl
        Me.InitializeComponent()

        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(10, 10)
        ' 10,10 is the fallback position when no saved placement is restored.
        WindowPlacementHelpers.TryRestoreWindowPlacement(
            Me, My.Settings.weatherAlertsListWindowLocation, Size.Empty)
        Me.Text = "Weather Alerts in View"
        Me.BackColor = ColBack
        Me.ShowInTaskbar = True
        ' KeyPreview lets OnKeyDown see Escape even when a child control has focus.
        Me.KeyPreview = True
        BuildListPanel()
        ' This message stays until the overlay raises its first RefreshCompleted or RefreshFailed.
        ShowStatusMessage("One moment please. Fetching the Weather Alert data.", ColMuted)

        ' Debounce tick → rebuild list rows
        AddHandler _viewportDebounce.Tick, AddressOf OnViewportDebounceElapsed

        ' Subscribe to data lifecycle; handlers marshal to the UI thread via BeginInvoke
        AddHandler _overlay.RefreshCompleted, AddressOf OnOverlayRefreshCompleted
        ' Both handlers are removed in Dispose. Otherwise the overlay would keep a reference to
        ' this form after it closes.
        AddHandler _overlay.RefreshFailed, AddressOf OnOverlayRefreshFailed
    End Sub

#End Region

#Region "Public API"

    ''' <summary>
    ''' Called whenever the map viewport changes.  Does NOT rebuild the list immediately,
    ''' it simply restarts the debounce timer so the list updates only once the map stops
    ''' moving, preventing continuous rebuilding during active panning.
    ''' </summary>
    Public Sub NotifyViewportChanged()
        If Me.IsDisposed Then Return
        ' Stop then Start restarts the 350 ms interval, so every viewport change pushes the
        ' rebuild back again. A continuous pan produces one rebuild, 350 ms after the last move.
        _viewportDebounce.Stop()
        _viewportDebounce.Start()
    End Sub

    ''' <summary>
    ''' Rebuilds the warning rows for the current viewport.  Must be called on the UI thread.
    ''' </summary>
    Public Sub RefreshList()
        If Me.IsDisposed Then Return

        Dim currentView = _map.ViewArea
        Dim allActive = _overlay.ActiveWarnings

        ' Filter to warnings that are both inside the viewport AND whose event-type
        ' toggle in the overlay manager is currently enabled.
        Dim inView As New List(Of WeatherWarning)()
        For Each w In allActive
            If IsInView(w, currentView) AndAlso _overlay.IsWarningTypeVisible(w) Then
                inView.Add(w)
            End If
        Next

        ' Sort: most severe first; if tied, latest expiry first.
        inView.Sort(Function(a, b)
                        Dim pA = PriorityFor(a.VtecCode)
                        Dim pB = PriorityFor(b.VtecCode)
                        ' Unknown codes get 99, so they sort after every listed code. Ties are
                        ' compared b-to-a, so the later expiry comes first. A Date.MinValue expiry
                        ' therefore sorts last within its tier.
                        If pA <> pB Then Return pA.CompareTo(pB)
                        Return b.ExpireUtc.CompareTo(a.ExpireUtc)
                    End Function)

        Dim cnt = inView.Count

        ' --- Update title ---------------------------------------------------------
        Me.Text = If(cnt = 0, "No Weather Alerts in View",
                     cnt.ToString() & " Weather Alert" & If(cnt = 1, "", "s") & " in View")

        ' --- Compute panel dimensions ---------------------------------------------
        Dim totalH = If(cnt > 0, cnt * RowH, 52)    ' 52 = empty-state placeholder height
        ' For example, 8 rows give 464 px with no scrollbar. 9 rows give 522, which exceeds 520,
        ' so the panel is capped at 520 and scrolls.
        Dim panelH = Math.Min(totalH, MaxListH)
        Dim hasScroll = totalH > MaxListH

        ' When a vertical scrollbar appears the client width shrinks by SystemInformation
        ' width; rows must be sized to the actual visible interior width.
        Dim rowW = FormW - If(hasScroll, SystemInformation.VerticalScrollBarWidth, 0)

        ' --- Rebuild rows ---------------------------------------------------------
        _listPanel.SuspendLayout()
        ' Old rows are disposed while layout is suspended, so the panel lays out once, after the
        ' new rows are in.
        DisposeRowControls()

        ' 52 px is below the 520 cap, so no scrollbar appears and the full FormW width is used.
        If cnt = 0 Then
            _listPanel.Controls.Add(New Label() With {
                .Text = "No Weather Alerts in Current View",
                .Font = _fntEmpty,
                .ForeColor = ColMuted,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(0, 0, FormW, 52),
                .TextAlign = ContentAlignment.MiddleCenter
            })
        Else
            Dim yPos = 0
            For Each w In inView
                _listPanel.Controls.Add(BuildRow(w, yPos, rowW))
                yPos += RowH
            Next
            ' Return the scroll position to the top so a new list is not shown part-scrolled.
            _listPanel.AutoScrollPosition = New Point(0, 0)
        End If

        _listPanel.Height = panelH
        _listPanel.ResumeLayout()
        ' The form height follows the panel, so the window grows and shrinks with the row count up
        ' to the 520 cap.
        Me.ClientSize = New Size(FormW, panelH)
    End Sub

#End Region

#Region "Panel construction"

    Private Sub BuildListPanel()
        ' The starting height of 52 matches the status-message label added right after
        ' construction.
        _listPanel = New Panel() With {
            .Location = New Point(0, 0),
            .Width = FormW,
            .Height = 52,
            .AutoScroll = True,
            .BackColor = ColBack
        }
        Me.Controls.Add(_listPanel)
        Me.ClientSize = New Size(FormW, 52)
    End Sub

    ''' <summary>Replaces all rows with a single centred status message.</summary>
    Private Sub ShowStatusMessage(message As String, messageColor As Color)
        _listPanel.SuspendLayout()
        DisposeRowControls()
        _listPanel.Controls.Add(New Label() With {
            .Text = message,
            .Font = _fntEmpty,
            .ForeColor = messageColor,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(0, 0, FormW, 52),
            .TextAlign = ContentAlignment.MiddleCenter
        })
        _listPanel.Height = 52
        _listPanel.ResumeLayout()
        Me.ClientSize = New Size(FormW, 52)
    End Sub

#End Region

#Region "Row construction"

    ''' <summary>
    ''' Constructs a single warning row: left severity accent stripe, weather icon,
    ''' event name, issuing office, expiry/tags line, divider, click → detail form,
    ''' hover → map highlight.
    ''' </summary>
    Private Function BuildRow(w As WeatherWarning, y As Integer, rowW As Integer) As Panel
        Dim style = WarningStyle.ForVtec(w.VtecCode)

        ' ---- Row panel -------------------------------------------------------
        Dim row As New Panel() With {
            .Bounds = New Rectangle(0, y, rowW, RowH),
            .BackColor = ColRowNormal,
            .Tag = w
        }

        ' ---- Left severity accent stripe ------------------------------------
        row.Controls.Add(New Panel() With {
            .Bounds = New Rectangle(0, 0, AccentW, RowH),
            .BackColor = style.BorderColor
        })

        ' ---- Weather-type icon (large emoji) ---------------------------------
        row.Controls.Add(New Label() With {
            .Text = GetWeatherIcon(w.VtecCode),
            .Font = _fntIcon,
            .ForeColor = ColText,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(IconX, 0, IconW, RowH),
            .TextAlign = ContentAlignment.MiddleCenter
        })

        ' ---- Event name label (bold, top line) -------------------------------
        row.Controls.Add(New Label() With {
            .Text = style.EventName,
            .Font = _fntName,
            .ForeColor = ColText,
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(ContentX, 9, rowW - ContentX - 52, 20),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        })

        ' ---- Issuing office right-aligned on the same top line --------------
        If Not String.IsNullOrEmpty(w.Wfo) Then
            ' The office label sits at rowW - 50 (400 to 444 when rowW = 450). The event name
            ' above stops at rowW - 52 (398), so the two never overlap.
            row.Controls.Add(New Label() With {
                .Text = w.Wfo,
                .Font = _fntDetail,
                .ForeColor = ColMuted,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(rowW - 50, 9, 44, 20),
                .TextAlign = ContentAlignment.MiddleRight
            })
        End If

        ' ---- Expiry + measurement tags (bottom line) -------------------------
        ' Muted when expiry is known and within the next 15 min, amber otherwise.
        Dim expiresSoon = w.ExpireUtc <> Date.MinValue AndAlso
                          w.ExpireUtc <= Date.UtcNow.AddMinutes(15)
        Dim hasHref = Not String.IsNullOrEmpty(w.Href)
        ' With rowW = 450: the detail label spans 47 to 388 (341 wide) when the link is present,
        ' leaving 390 to 444 for the link. Without the link it spans 393.
        Dim detailW = If(hasHref, rowW - ContentX - 62, rowW - ContentX - 10)

        ' The bottom line starts at y = IconW (30), just below the top line that runs from 9 to
        ' 29.
        row.Controls.Add(New Label() With {
            .Text = BuildDetailLine(w),
            .Font = _fntDetail,
            .ForeColor = If(expiresSoon, ColMuted, ColAmber),
            .BackColor = Color.Transparent,
            .AutoSize = False,
            .Bounds = New Rectangle(ContentX, IconW, detailW, 18),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        })

        ' ---- Bottom divider (inset from left to avoid accent stripe) --------
        row.Controls.Add(New Panel() With {
            .Bounds = New Rectangle(9, RowH - 1, rowW - AccentW - 4, 1),
            .BackColor = ColDivider
        })

        ' ---- Click → warning detail form -----------------------------------
        WireRowInteraction(row, w)

        ' ---- NWS advisory link (right-aligned, only if Href available) ------
        If hasHref Then
            Dim lnk = New Label() With {
                .Text = "NWS ↗",
                .Font = _fntDetail,
                .ForeColor = ColLink,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .Bounds = New Rectangle(rowW - 60, IconW, 54, 18),
                .TextAlign = ContentAlignment.MiddleRight,
                .Cursor = Cursors.Hand
            }
            AddHandler lnk.Click,
                Sub(s, ev)
                    Try
                        Diagnostics.Process.Start(w.Href)
                    Catch
                        ' Suppress — no browser registered on this machine.
                    End Try
                End Sub
            ' The link is added after WireRowInteraction ran, so the child loop never saw it.
            ' Hover is wired here, and its click opens the link rather than the detail form.
            WireHover(lnk, row, w)
            row.Controls.Add(lnk)
        End If

        Return row
    End Function

    ''' <summary>
    ''' Wires click (→ open warning detail form) and hover (→ map highlight) onto
    ''' <paramref name="row"/> and every direct child control.
    ''' </summary>
    Private Sub WireRowInteraction(row As Panel, w As WeatherWarning)
        WireHover(row, row, w)
        AddHandler row.Click, Sub(s, ev) OpenDetailForm(w)
        ' Only direct children are wired. The accent stripe and divider panels get hover, but
        ' clicks on them do not open the detail form; only Label clicks are forwarded.
        For Each child As Control In row.Controls
            WireHover(child, row, w)
            ' Child labels may intercept row-level clicks; forward them explicitly.
            If TypeOf child Is Label Then AddHandler child.Click, Sub(s, ev) OpenDetailForm(w)
        Next
    End Sub

    ''' <summary>
    ''' Attaches <see cref="Control.MouseEnter"/> and <see cref="Control.MouseLeave"/>
    ''' events that drive the map highlight and row hover-color.
    ''' </summary>
    Private Sub WireHover(ctrl As Control, row As Panel, w As WeatherWarning)
        AddHandler ctrl.MouseEnter,
            Sub(s, ev)
                If row.IsDisposed Then Return
                row.BackColor = ColRowHover
                _overlay.HighlightWarning(w)
            End Sub
        AddHandler ctrl.MouseLeave,
            Sub(s, ev)
                If row.IsDisposed Then Return
                ' Moving from the row onto one of its own child controls raises MouseLeave on the
                ' row. Only clear the highlight once the cursor has really left the row's bounds,
                ' or it would flicker off on every child boundary.
                If Not row.ClientRectangle.Contains(
                       row.PointToClient(Cursor.Position)) Then
                    row.BackColor = ColRowNormal
                    _overlay.ClearHighlight()
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Opens <see cref="WarningDetailForm"/> as a modal dialog for the given warning.
    ''' </summary>
    Private Sub OpenDetailForm(w As WeatherWarning)
        ' A form shown with ShowDialog is not disposed when it closes, so Using releases it.
        Using det As New WarningDetailForm(w, _overlay.LastRefresh)
            det.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>Disposes every row control currently in the panel.</summary>
    Private Sub DisposeRowControls()
        ' Copy the controls first: disposing a child removes it from its parent's collection,
        ' which would change the collection while it is being enumerated. Controls.Clear alone
        ' does not dispose the controls, so each one is disposed here.
        Dim toDispose As New List(Of Control)()
        For Each ctrl As Control In _listPanel.Controls
            toDispose.Add(ctrl)
        Next
        _listPanel.Controls.Clear()
        For Each ctrl In toDispose
            ctrl.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Formats the secondary detail line: expiry time and any wind, hail and tornado tags.
    ''' Example: "until 10:30 PM  ·  wind 60 mph  ·  hail 1.00""
    ''' </summary>
    Private Shared Function BuildDetailLine(w As WeatherWarning) As String
        Dim sb As New System.Text.StringBuilder()

        ' Date.MinValue marks an unknown expiry; the "until" part is then omitted.
        If w.ExpireUtc <> Date.MinValue Then
            sb.Append("until " & functions.FormatLocalDateTime(w.ExpireUtc.ToLocalTime(), False))
        End If

        If Not String.IsNullOrEmpty(w.WindTag) Then
            ' Separators go only between parts that are present. With no expiry and no tags the
            ' line is empty.
            If sb.Length > 0 Then sb.Append("  ·  ")
            sb.Append("wind " & w.WindTagWithUnit)
        End If

        If Not String.IsNullOrEmpty(w.HailTag) Then
            If sb.Length > 0 Then sb.Append("  ·  ")
            sb.Append("hail " & w.HailTag & """")
        End If

        If Not String.IsNullOrEmpty(w.TornadoTag) Then
            If sb.Length > 0 Then sb.Append("  ·  ")
            ' Capitalise the first letter for display ("possible" → "Possible")
            sb.Append(CapFirst(w.TornadoTag) & " tornado")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns True when the warning polygon's bounding box intersects the current map view bounds.
    ''' </summary>
    Private Shared Function IsInView(w As WeatherWarning, view As GMap.NET.RectLatLng) As Boolean
        ' A warning with no polygon points can never be placed in view, so it is never listed.
        If w.Polygon.Count = 0 Then Return False
        ' The seeds ensure the first point always replaces them.
        Dim minLat = Double.MaxValue, maxLat = Double.MinValue
        Dim minLng = Double.MaxValue, maxLng = Double.MinValue
        For Each pt In w.Polygon
            If pt.Lat < minLat Then minLat = pt.Lat
            If pt.Lat > maxLat Then maxLat = pt.Lat
            If pt.Lng < minLng Then minLng = pt.Lng
            If pt.Lng > maxLng Then maxLng = pt.Lng
        Next
        ' This is a bounding-box overlap test, edges included. A polygon whose box touches the
        ' view is listed even if the shape itself lies outside it. In GMap's RectLatLng, Top is
        ' the north edge and Bottom the south.
        Return maxLat >= view.Bottom AndAlso minLat <= view.Top AndAlso
               maxLng >= view.Left AndAlso minLng <= view.Right
    End Function

    Private Shared Function PriorityFor(vtec As String) As Integer
        Dim p As Integer
        ' The lookup is case-insensitive because of the dictionary's comparer.
        If VtecPriority.TryGetValue(vtec, p) Then Return p
        Return 99
    End Function

    Private Shared Function CapFirst(s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' The rest is lowercased too: "POSSIBLE" becomes "Possible".
        Return Char.ToUpperInvariant(s(0)) & s.Substring(1).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Returns a representative weather emoji icon for the given 2-char VTEC code.
    ''' </summary>
    Private Shared Function GetWeatherIcon(vtec As String) As String
        If vtec.Length < 2 Then Return "⚠"
        ' Only the first two characters matter, compared in upper case. Codes shorter than two
        ' characters get the generic icon.
        Select Case vtec.ToUpperInvariant().Substring(0, 2)
            Case "TO" : Return "🌪"    ' Tornado
            Case "SV" : Return "⛈"    ' Severe Thunderstorm
            Case "FF", "FA", "FL" : Return "🌊"    ' Flood / Flash Flood
            Case "BZ", "WS", "IS", "WW", "SN" : Return "❄"    ' Blizzard / Winter Storm / Ice / Winter Weather / Snow
            Case "FW" : Return "🔥"    ' Red Flag Warning
            Case "HW", "EW" : Return "💨"    ' High Wind / Extreme Wind
            Case "EH" : Return "🌡"    ' Excessive Heat
            Case "DS", "FG" : Return "🌫"    ' Dust Storm / Fog
            Case "HU", "TR", "SS" : Return "🌀"    ' Hurricane / Tropical Storm / Storm Surge
            Case Else : Return "⚠"    ' Generic hazard
        End Select
    End Function

#End Region

#Region "Overlay event handlers"

    Private Sub OnOverlayRefreshCompleted(sender As Object, e As WarningRefreshEventArgs)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        ' The overlay events may be raised off the UI thread. Disposal is re-checked inside the
        ' lambda because the form can close between queueing and running. Before the window handle
        ' exists BeginInvoke cannot be used, so such a refresh is dropped.
        Me.BeginInvoke(Sub() If Not Me.IsDisposed Then RefreshList())
    End Sub

    Private Sub OnOverlayRefreshFailed(sender As Object, e As WarningErrorEventArgs)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Me.BeginInvoke(Sub()
                           If Not Me.IsDisposed Then
                               ' A failed fetch replaces whatever list was shown with the error
                               ' message. The next successful refresh rebuilds the rows.
                               ShowStatusMessage("Could not fetch the Weather Alert data.", ColError)
                           End If
                       End Sub)
    End Sub

    Private Sub OnViewportDebounceElapsed(sender As Object, e As EventArgs)
        ' Stop first so the timer fires once per burst instead of rebuilding every 350 ms forever.
        _viewportDebounce.Stop()
        RefreshList()
    End Sub

#End Region

#Region "Form close"

    ''' <summary>Close on Escape.</summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Friend Sub SaveWindowPlacement()
        Try
            ' Only the Normal state is saved, because a minimized or maximized Location is not the
            ' position to restore.
            If Me.WindowState = FormWindowState.Normal Then
                My.Settings.weatherAlertsListWindowLocation = Me.Location
            End If
        Catch ex As Exception
            functions.Log("WeatherWarningsListForm.SaveWindowPlacement: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Position is persisted early, while controls remain accessible.
        SaveWindowPlacement()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Disposes the form on close.</summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Dispose runs the Designer Dispose override, which unhooks the overlay events and frees
        ' the timer and fonts, however the form was shown.
        MyBase.Dispose()
    End Sub

#End Region

End Class
