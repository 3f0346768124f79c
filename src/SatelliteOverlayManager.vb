Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Amateur satellites rendered on the GMap as TX satellite icons: for each, a marker at the
''' sub-satellite point, a footprint circle (projected horizon), and a ground track. Several
''' satellites can be shown at once (0..MaximumSatellites).
''' </summary>
''' <remarks>
''' <para>
''' Position, the cheap visuals (marker, tooltip) and the footprint circle update on every
''' one-second tick; the expensive ground track is rebuilt every
''' <see cref="SatelliteOverlayManager.TrackRebuildSeconds"/> only, since it doesn't change
''' perceptibly in 10 seconds. Each satellite may own several circle polygons and route pieces
''' because long segments that cross the +/-180 degree meridian are split (see
''' <see cref="IssGeometry.SplitAtAntimeridian"/>) to avoid a phantom wrap line.
''' </para>
''' <para>
''' The footprint and track are drawn in the satellite's own marker color so they are clearly
''' associated with their pin, with a translucent fill and a solid border for the footprint.
''' Orbit data is built lazily on <see cref="SatelliteOrbit"/> per satellite and rebuilt when
''' its TLE element set changes.
''' </para>
''' </remarks>
Public NotInheritable Class SatelliteOverlayManager
    Implements IDisposable

    ''' <summary>The maximum number of satellites tracked at once.</summary>
    Public Const MaximumSatellites As Integer = 10

    ''' <summary>Overlay id for the GMap overlay so it can be removed as a unit.</summary>
    Private Const OverlayId As String = "AmateurSatellites"

    ''' <summary>Refresh cadence for the marker position and tooltip, in milliseconds.</summary>
    Private Const TickIntervalMs As Integer = 1000

    ''' <summary>Number of points sampled around the horizon circle.</summary>
    Private Const FootprintPointCount As Integer = 72

    ''' <summary>Minimum seconds between rebuilds of the ground track.</summary>
    Private Const TrackRebuildSeconds As Double = 10.0

    ''' <summary>Alpha of the behind track line (the past, dimmer).</summary>
    Private Const TrackBehindAlpha As Integer = 90

    ''' <summary>Alpha of the ahead track line (the future, brighter).</summary>
    Private Const TrackAheadAlpha As Integer = 200

    ''' <summary>Grace period: a satellite turned on right away waits this long for TLE data before reporting it as unavailable.</summary>
    Private Const MissingDataNoteAfterMinutes As Double = 2.0

    ''' <summary>Kilometres per statute mile, for the tooltip distance and altitude lines.</summary>
    Private Const KilometersPerMile As Double = 1.609344

    ''' <summary>Shared palette used when a satellite has no preassigned color. Bright, distinct hues.</summary>
    Private Shared ReadOnly Palette As Color() = {
        Color.FromArgb(230, 80, 60),
        Color.FromArgb(60, 120, 230),
        Color.FromArgb(240, 170, 20),
        Color.FromArgb(150, 80, 200),
        Color.FromArgb(30, 170, 170),
        Color.FromArgb(230, 100, 170),
        Color.FromArgb(120, 170, 40),
        Color.FromArgb(150, 110, 70),
        Color.FromArgb(70, 90, 200),
        Color.FromArgb(200, 60, 100)}

    Public Event StatusMessage(message As String, severity As EventSeverity)

    Private ReadOnly _map As GMapControl
    Private ReadOnly _elements As SatelliteElementService
    Private ReadOnly _overlay As GMapOverlay
    Private ReadOnly _timer As New Timer
    ''' <summary>
    ''' Keyed by Norad id. ReconcileTracked keeps the keys equal to _selectedIds, and loops that
    ''' change visuals run over a ToList snapshot.
    ''' </summary>
    Private ReadOnly _tracked As New Dictionary(Of Integer, TrackedSatellite)

    ''' <summary>UTC time the overlay was enabled; drives the once-only missing-data grace period.</summary>
    Private _enabledUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Together with _isDisposed, gates every public entry point and OnTick, so calls made before
    ''' Enable or after Disable do nothing.
    ''' </summary>
    Private _isEnabled As Boolean
    Private _isDisposed As Boolean

    ' Settings (read when the overlay is enabled).
    Private _selectedIds As New List(Of Integer)
    ''' <summary>
    ''' These defaults apply only until ReadSettings runs on Enable, which overwrites every one of
    ''' them with clamped values from My.Settings.
    ''' </summary>
    Private _isFootprintShown As Boolean
    Private _isTrackShown As Boolean
    Private _fillOpacity As Single = 0.12F
    Private _borderOpacity As Single = 0.8F
    Private _lineWidth As Single = 2.0F
    Private _trackMinutesBehind As Integer = 45
    Private _trackMinutesAhead As Integer = 90

    ''' <summary>
    ''' Supplies the station location (the primary user's callsign position) used for the
    ''' per-satellite "Distance from you" tooltip line. Returns a nullable PointLatLng so the
    ''' "unknown position" case is explicit. Optional: when unset the distance line is simply omitted.
    ''' </summary>
    Public Property StationPositionProvider As Func(Of PointLatLng?)

    ''' <summary>
    ''' Parses "satSelectedIds" into a Norad ID list: numeric, deduplicated, the ISS excluded,
    ''' capped at MaximumSatellites, in order.
    ''' </summary>
    Public Shared Function ReadSelectedIds() As List(Of Integer)
        ' Checks run in order, so only the first occurrence of an id counts and the result keeps
        ' the settings order.
        Dim ids As New List(Of Integer)
        ' RemoveEmptyEntries drops blank tokens, so " 7530, 43017,,7530,abc,-5" yields [7530,
        ' 43017]: the repeat, the non-number and the negative are skipped.
        For Each token In My.Settings.satSelectedIds.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim id As Integer
            ' Id 25544 is never returned, whatever the setting holds.
            If Integer.TryParse(token.Trim, id) AndAlso id > 0 AndAlso id <> 25544 AndAlso Not ids.Contains(id) Then
                ids.Add(id)
            End If
            ' The cap is tested after each token, so once ten ids are collected, later tokens are
            ' not even parsed.
            If ids.Count >= MaximumSatellites Then Exit For
        Next
        Return ids
    End Function

    ''' <param name="map">The GMap control that hosts the markers and geometry.</param>
    ''' <param name="elements">Shared TLE element cache.</param>
    Public Sub New(ByVal map As GMapControl, ByVal elements As SatelliteElementService)
        If map Is Nothing Then Throw New ArgumentNullException("map")
        If elements Is Nothing Then Throw New ArgumentNullException("elements")

        _map = map
        _elements = elements
        ' Created once and reused. Enable and Disable only attach it to the map and detach it, so
        ' its collections outlive a disable cycle.
        _overlay = New GMapOverlay(OverlayId)
        _timer.Interval = TickIntervalMs
        ' This handler is detached in Dispose before the timer is disposed.
        AddHandler _timer.Tick, AddressOf OnTick
    End Sub

    ''' <summary>Shows the selected satellites and starts the refresh loop. Idempotent.</summary>
    Public Sub Enable()
        ' Returning early here keeps the overlay from being added to the map twice and leaves the
        ' original grace-period start in place.
        If _isDisposed OrElse _isEnabled Then Return
        _isEnabled = True
        ' ReportMissingOnce measures its two-minute grace from this moment, not from when a
        ' satellite was selected.
        _enabledUtc = DateTime.UtcNow
        ' Settings must be read before ReconcileTracked so it knows the selection. The immediate
        ' OnTick call below shows satellites now rather than one interval later.
        ReadSettings()
        _map.Overlays.Add(_overlay)
        ReconcileTracked()
        _timer.Start()
        OnTick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Hides all satellites, removes the overlay from the map and stops the loop. Idempotent.</summary>
    Public Sub Disable()
        If Not _isEnabled Then Return
        _isEnabled = False
        _timer.Stop()

        ' After Clear below, the next Enable builds fresh TrackedSatellite entries, so cached
        ' orbits, markers and missing-data flags do not carry over.
        For Each tracked In _tracked.Values.ToList()
            RemoveSatellite(tracked)
        Next
        _tracked.Clear()

        ' The overlay keeps its identity for the next Enable. Invalidate repaints the map without
        ' it.
        _map.Overlays.Remove(_overlay)
        _map.Invalidate()
    End Sub

    ''' <summary>
    ''' Re-reads the satellite settings and reconciles the tracked set. Does nothing when
    ''' disabled.
    ''' </summary>
    Public Sub ApplySettings()
        If Not _isEnabled Then Return
        ReadSettings()
        ReconcileTracked()
        For Each tracked In _tracked.Values
            ' MinValue makes the ten-second check in RebuildShapesIfDue pass on the next tick, so
            ' a changed track length or line width redraws at once.
            tracked.LastTrackUtc = Date.MinValue
        Next
        OnTick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Reads the selected Norad IDs (excluding the ISS) and the display settings.</summary>
    Private Sub ReadSettings()
        _selectedIds = ReadSelectedIds()
        _isFootprintShown = My.Settings.satShowFootprints
        _isTrackShown = My.Settings.satShowTracks
        ' Every value is clamped; for example, issTrackMinutesBehind = 500 becomes 180 and a
        ' negative value becomes 0. The widths and opacities come from the iss* settings.
        _fillOpacity = Math.Max(0.0F, Math.Min(1.0F, My.Settings.issFootprintFillOpacity))
        _borderOpacity = Math.Max(0.0F, Math.Min(1.0F, My.Settings.issFootprintBorderOpacity))
        _lineWidth = Math.Max(0.5F, Math.Min(10.0F, My.Settings.issFootprintLineWidth))
        _trackMinutesBehind = Math.Max(0, Math.Min(180, My.Settings.issTrackMinutesBehind))
        _trackMinutesAhead = Math.Max(0, Math.Min(300, My.Settings.issTrackMinutesAhead))
    End Sub

    ''' <summary>Removes tracked satellites no longer in the selection and adds newly selected ones.</summary>
    Private Sub ReconcileTracked()
        ' The ToList copy is required because _tracked is modified inside the loop, and changing a
        ' Dictionary while enumerating it throws.
        For Each tracked In _tracked.Values.Where(Function(t) Not _selectedIds.Contains(t.NoradId)).ToList()
            RemoveSatellite(tracked)
            _tracked.Remove(tracked.NoradId)
        Next

        For Each noradId In _selectedIds
            If Not _tracked.ContainsKey(noradId) Then
                ' The colour depends only on the id, so it stays the same across enable cycles.
                ' For example, 43017 Mod 10 = 7 picks Palette(7), and any id ending in 7 gets the
                ' same colour.
                _tracked(noradId) = New TrackedSatellite With {
                    .NoradId = noradId,
                    .Color = Palette(noradId Mod Palette.Length)}
            End If
        Next
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' A tick can still arrive after Disable or Dispose has begun, so this guard makes it a
            ' no-op.
            If Not _isEnabled OrElse _isDisposed Then Return

            ' One timestamp is shared by every satellite so their positions and tooltips describe
            ' the same instant.
            Dim nowUtc As DateTime = DateTime.UtcNow
            For Each tracked In _tracked.Values.ToList()
                UpdateSatellite(tracked, nowUtc)
            Next
            ' A single repaint covers all satellites rather than one per satellite.
            _map.Invalidate()
        Catch ex As Exception  'yea just swallow everything. we don't want this erroring and affecting other parts of the program.
            functions.Log("!!SatelliteOverlayManager.OnTick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Updates one satellite's marker, tooltip, footprint and track.</summary>
    Private Sub UpdateSatellite(ByVal satellite As TrackedSatellite, ByVal nowUtc As DateTime)
        Try
            Dim elements As TleElements = _elements.GetElements(satellite.NoradId)
            ' The entry stays in _tracked with its visuals hidden, so the satellite comes back by
            ' itself once the element service returns usable data.
            If elements Is Nothing OrElse Not elements.IsUsableAt(nowUtc) Then
                HideSatellite(satellite)
                ReportMissingOnce(satellite, elements, nowUtc)
                Return
            End If
            ' Resetting the flag lets a later outage be reported again.
            satellite.IsMissingReported = False

            ' This compares references, so any new TleElements instance from the service rebuilds
            ' the orbit, even one with identical contents.
            If satellite.Orbit Is Nothing OrElse Not Object.ReferenceEquals(satellite.Orbit.Elements, elements) Then
                satellite.Orbit = New SatelliteOrbit(elements)
            End If

            Dim point As New SatellitePoint()
            ' A failed propagation hides the satellite for this tick without reporting anything.
            If Not satellite.Orbit.TryGetPosition(nowUtc, point) Then
                HideSatellite(satellite)
                Return
            End If

            Dim position As New PointLatLng(point.Latitude, point.Longitude)
            ' The marker is created on the first good position and added to the overlay only once;
            ' after that it is just moved.
            If satellite.Marker Is Nothing Then
                satellite.Marker = New SatelliteMarker(satellite.NoradId, elements.Name, satellite.Color, position)
                _overlay.Markers.Add(satellite.Marker)
            Else
                satellite.Marker.Position = position
            End If
            ' Undoes HideSatellite, which only clears visibility and keeps the marker object.
            satellite.Marker.IsVisible = True
            satellite.Marker.ToolTipText = BuildTooltip(elements, point, nowUtc)

            RebuildShapesIfDue(satellite, point, nowUtc)
        Catch ex As Exception
            functions.Log("!!SatelliteOverlayManager.UpdateSatellite (" & satellite.NoradId & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>Posts the InfoBar note about missing TLE data at most once, and never right after Enable.</summary>
    Private Sub ReportMissingOnce(ByVal satellite As TrackedSatellite, ByVal elements As TleElements, ByVal nowUtc As DateTime)
        If satellite.IsMissingReported Then Return
        ' The grace counts from Enable only. A satellite tested 90 seconds after Enable is
        ' skipped, while one added later by ApplySettings more than two minutes after Enable is
        ' reported on its first failing tick.
        If (nowUtc - _enabledUtc).TotalMinutes < MissingDataNoteAfterMinutes Then Return

        satellite.IsMissingReported = True
        ' A null element set and a set that exists but fails IsUsableAt get different wording. The
        ' name is available only in the second case, so the first falls back to "#" and the id.
        Dim reason As String = If(elements Is Nothing, "PinPoint APRS has no orbit data for it", "its orbit data is too old")
        RaiseEvent StatusMessage("Satellite " & If(elements IsNot Nothing, elements.Name, "#" & satellite.NoradId) & " is not shown: " & reason & ". It appears by itself when new orbit data arrives.", EventSeverity.Info)
    End Sub

    ''' <summary>Hover text for one satellite, shown by the GMap control as a native tooltip.</summary>
    Private Function BuildTooltip(ByVal elements As TleElements, ByVal point As SatellitePoint, ByVal nowUtc As DateTime) As String
        ' The N0 format rounds and uses the current culture. For example, 420 km / 1.609344 =
        ' 260.97 gives "261 mi", and 27,600 km/h gives "17,150 mph".
        Dim lines As New List(Of String) From {
            elements.Name,
            "Altitude: " & point.AltitudeKm.ToString("N0") & " km (" & (point.AltitudeKm / KilometersPerMile).ToString("N0") & " mi)",
            "Speed: " & point.SpeedKmh.ToString("N0") & " km/h (" & (point.SpeedKmh / KilometersPerMile).ToString("N0") & " mph)"}

        ' Distance from the station (the primary user's callsign position), plus whether the
        ' station sits inside the satellite's horizon footprint.
        Dim stationProvider As Func(Of PointLatLng?) = StationPositionProvider
        ' The provider is copied to a local before the call. An exception from it is logged and
        ' leaves station empty, so the distance lines are simply left out.
        Dim station As PointLatLng? = Nothing
        If stationProvider IsNot Nothing Then
            Try
                station = stationProvider()
            Catch ex As Exception
                functions.Log("SatelliteOverlayManager station position: " & ex.Message)
            End Try
        End If
        If station.HasValue Then
            Dim distanceKm As Double = IssGeometry.DistanceKm(station.Value.Lat, station.Value.Lng, point.Latitude, point.Longitude)
            lines.Add("Distance from you: " & distanceKm.ToString("N0") & " km (" & (distanceKm / KilometersPerMile).ToString("N0") & " mi)")

            ' "In range" means the station lies within the footprint radius, measured along the
            ' surface from the sub-satellite point. A radius of zero or less omits the line.
            Dim horizonKm As Double = IssGeometry.HorizonRadiusKm(point.AltitudeKm)
            If horizonKm > 0 Then
                lines.Add(If(distanceKm <= horizonKm, "In range of your station", "Out of range of your station"))
            End If
        End If

        lines.Add("Orbit data " & elements.AgeDays(nowUtc).ToString("N1") & " days old (CelesTrak)")
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>Rebuilds the footprint circle every tick and the ground track on its cadence.</summary>
    Private Sub RebuildShapesIfDue(ByVal satellite As TrackedSatellite, ByVal point As SatellitePoint, ByVal nowUtc As DateTime)
        ' Drop the previous footprint.
        DisposePolygons(satellite)

        ' Footprint (circle of constant angular radius around the sub-satellite point).
        If _isFootprintShown Then
            ' The footprint is rebuilt on every tick because the sub-satellite point moves. Only
            ' the track below is throttled.
            Dim radiusKm As Double = IssGeometry.HorizonRadiusKm(point.AltitudeKm)
            If radiusKm > 0 Then
                ' With 72 samples, the circle points are 5 degrees of bearing apart.
                Dim circle As List(Of PointLatLng) = IssGeometry.BuildCircle(point.Latitude, point.Longitude, radiusKm, FootprintPointCount)
                ' A footprint that crosses the antimeridian comes back as several rings, so one
                ' satellite can own several polygons.
                For Each ring In IssGeometry.SplitAtAntimeridian(circle)
                    Dim pinMember = New GMapPolygon(ring, "satfootprint" & CStr(satellite.NoradId))
                    ' Opacity maps to alpha by truncation; for example, 0.12 × 255 = 30.6, and
                    ' CInt gives 31.
                    pinMember.Fill = New SolidBrush(Color.FromArgb(CInt(_fillOpacity * 255), satellite.Color))
                    pinMember.Stroke = New Pen(Color.FromArgb(CInt(_borderOpacity * 255), satellite.Color), _lineWidth)
                    ' Not hit-testable, so hovering over a footprint never reaches the polygon and
                    ' markers underneath stay hoverable.
                    pinMember.IsHitTestVisible = False
                    _overlay.Polygons.Add(pinMember)
                    ' Recorded so DisposePolygons can release the brush and pen created here for
                    ' this polygon alone.
                    satellite.Polygons.Add(pinMember)
                Next
            End If
        End If

        ' Ground track (behind + ahead centre pieces).
        If Not _isTrackShown Then
            ' With tracks switched off, any remaining routes are removed on each tick, and
            ' LastTrackUtc stays as it was.
            DisposeRoutes(satellite)
            Return
        End If
        ' If the track was rebuilt at t, ticks at t+1 through t+9 return here and the tick at t+10
        ' rebuilds. The footprint above has already been updated either way.
        If (nowUtc - satellite.LastTrackUtc).TotalSeconds < TrackRebuildSeconds Then Return
        satellite.LastTrackUtc = nowUtc

        DisposeRoutes(satellite)
        ' The old routes go first so the two legs never draw on top of a stale track.
        Dim track As SatelliteGroundTrack = satellite.Orbit.BuildGroundTrack(nowUtc, _trackMinutesBehind, _trackMinutesAhead, 60)
        AddRoutes(satellite, track.Behind, True)
        AddRoutes(satellite, track.Ahead, False)
    End Sub

    ''' <summary>Adds one ground-track leg (all segments) to the map and records the routes for disposal.</summary>
    Private Sub AddRoutes(ByVal satellite As TrackedSatellite, ByVal pieces As List(Of List(Of PointLatLng)), ByVal isBehind As Boolean)
        For Each segment In pieces
            Dim pinMember = New GMapRoute(segment, "sattrack" & CStr(satellite.NoradId))
            ' The past leg is dashed at alpha 90 and the future leg solid at alpha 200, both in
            ' the satellite colour and the configured width.
            Dim trackPen = New Pen(Color.FromArgb(If(isBehind, TrackBehindAlpha, TrackAheadAlpha), satellite.Color), _lineWidth)
            If isBehind Then trackPen.DashStyle = Drawing2D.DashStyle.Dash
            pinMember.Stroke = trackPen
            pinMember.IsHitTestVisible = False
            _overlay.Routes.Add(pinMember)
            satellite.Routes.Add(pinMember)
        Next
    End Sub

    ''' <summary>
    ''' Each polygon owns its own Fill and Stroke, so both are disposed here before the polygon
    ''' leaves the overlay. Clear then empties the list for the next build.
    ''' </summary>
    Private Sub DisposePolygons(ByVal satellite As TrackedSatellite)
        For Each pinMember In satellite.Polygons
            pinMember.Fill?.Dispose()
            pinMember.Stroke?.Dispose()
            _overlay.Polygons.Remove(pinMember)
        Next
        satellite.Polygons.Clear()
    End Sub

    ''' <summary>
    ''' Only Stroke is disposed, because AddRoutes gives routes a pen and no brush.
    ''' </summary>
    Private Sub DisposeRoutes(ByVal satellite As TrackedSatellite)
        For Each pinMember In satellite.Routes
            pinMember.Stroke?.Dispose()
            _overlay.Routes.Remove(pinMember)
        Next
        satellite.Routes.Clear()
    End Sub

    ''' <summary>Hides the satellite and its geometry while keeping their tracking state.</summary>
    Private Sub HideSatellite(ByVal satellite As TrackedSatellite)
        ' LastTrackUtc is not reset here, so once the satellite reappears its track can take up to
        ' ten seconds after the previous rebuild to return.
        DisposePolygons(satellite)
        DisposeRoutes(satellite)
        If satellite.Marker IsNot Nothing Then satellite.Marker.IsVisible = False
    End Sub

    ''' <summary>Removes the satellite and all its visuals from the overlay.</summary>
    Private Sub RemoveSatellite(ByVal satellite As TrackedSatellite)
        DisposePolygons(satellite)
        DisposeRoutes(satellite)
        ' Unlike HideSatellite, this disposes the marker and sets it to Nothing, so a later
        ' UpdateSatellite would create a new one.
        If satellite.Marker IsNot Nothing Then
            _overlay.Markers.Remove(satellite.Marker)
            satellite.Marker.Dispose()
            satellite.Marker = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        ' Disable runs first, while the timer still exists, so that the timer can be stopped and
        ' every visual removed. Setting _isDisposed afterwards then blocks any further Enable.
        Disable()
        _isDisposed = True
        RemoveHandler _timer.Tick, AddressOf OnTick
        _timer.Dispose()
    End Sub

    ''' <summary>Geometry and visuals for one tracked satellite.</summary>
    Private NotInheritable Class TrackedSatellite
        ''' <summary>
        ''' Mutable state owned by one dictionary entry: Marker and Orbit are built lazily, Polygons
        ''' and Routes list exactly what this satellite has added to the shared overlay, and
        ''' IsMissingReported limits the status note to one per outage.
        ''' </summary>
        Public NoradId As Integer
        Public Color As Color
        Public Marker As SatelliteMarker
        Public Orbit As SatelliteOrbit
        Public ReadOnly Polygons As New List(Of GMapPolygon)
        Public ReadOnly Routes As New List(Of GMapRoute)
        Public LastTrackUtc As DateTime = DateTime.MinValue
        Public IsMissingReported As Boolean
    End Class

End Class
