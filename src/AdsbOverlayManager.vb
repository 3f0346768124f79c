Imports System.Drawing.Drawing2D
Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Owns the ADS-B feature's presence on the map: the overlays, the markers,
''' the legend and status pill drawn over the map, and the service that
''' feeds it all.
''' 
''' It also keeps two things that are set from outside the feature:
''' whether an aircraft is tracked and which aircraft were sent by APRS,
''' so that each marker can show them.
''' </summary>
Public NotInheritable Class AdsbOverlayManager
    Implements IDisposable

    Public Event StatusMessage(message As String, severity As EventSeverity)

    Public Event EmergencyDetected(aircraft As AdsbAircraft)
    Public Event SnapshotApplied(snapshot As AdsbSnapshot)

    Private Const OverlayId As String = "AdsbAircraft"
    ''' <summary>
    ''' Mean earth radius in nautical miles, used by the haversine distance, so every distance
    ''' in this class comes out in nautical miles.
    ''' </summary>
    Private Const EarthRadiusNauticalMiles As Double = 3440.065
    ''' <summary>
    ''' Every view change restarts this delay. A continuous pan therefore produces one forced
    ''' refresh, 1500 ms after the last move, instead of one refresh per move.
    ''' </summary>
    Private Const ViewDebounceMilliseconds As Integer = 1500

    ' Geometry shared by the paint-time status pill and legend.
    Private Const PillTopMargin As Integer = 10
    Private Const PillPaddingX As Integer = 12
    Private Const PillPaddingY As Integer = 5
    Private Const LegendLeftMargin As Integer = 10
    Private Const LegendBarWidth As Integer = 12
    Private Const LegendBarHeight As Integer = 220
    Private Const LegendLabelGap As Integer = 3
    Private Const LegendPadding As Integer = 6
    Private Const LegendTickLength As Integer = 5

    ''' <summary>
    ''' The legend bar runs from LegendHighFeet at its top row to LegendLowFeet at its bottom
    ''' row. Altitudes outside this range have no place on the bar.
    ''' </summary>
    Private Const LegendLowFeet As Integer = 2000
    Private Const LegendHighFeet As Integer = 40000

    ' Feet per metre, for the metric legend labels.
    Private Const FeetPerMeter As Double = 3.28084

    ''' <summary>
    ''' Each tick value must lie between LegendLowFeet and LegendHighFeet, or its tick is drawn
    ''' off the bar.
    ''' </summary>
    Private Shared ReadOnly LegendTickFeet As Integer() = {2000, 10000, 20000, 30000, 40000}

    ' Aircraft tracks: a coloured route drawn along the path an aircraft
    ' has flown since it was tracked. The route set is rebuilt when points
    ' are added or taken off, or when width or opacity change; marker
    ' repositioning never touches it.
    Private Const TrackOverlayId As String = "AdsbAircraftTracks"
    ''' <summary>
    ''' This overlay draws beneath the tracks and markers because Enable adds it to the map
    ''' first.
    ''' </summary>
    Private Const AreaOverlayId As String = "AdsbAreas"
    ''' <summary>
    ''' 72 vertices place one vertex every 5 degrees of bearing, since 360 / 72 = 5.
    ''' </summary>
    Private Const AreaCirclePoints As Integer = 72
    ''' <summary>
    ''' 0.0135 nautical miles is about 25 m. A new position closer than this to the last
    ''' committed point is not added to the track.
    ''' </summary>
    Private Const TrackMinSpacingNauticalMiles As Double = 0.0135
    Private Const TrackRouteName As String = "adsbtrack"
    ''' <summary>
    ''' A tracked aircraft that is absent from every snapshot for this many minutes loses its
    ''' track entirely.
    ''' </summary>
    Private Const TrackForgetAfterMinutes As Double = 30.0

    ' Optional colour source set by the host, used to give each tracked
    ' aircraft a distinct colour. When none is set, tracks are red.
    Public Property TrackColorProvider As Func(Of Color)

    Private ReadOnly _map As GMapControl
    Private ReadOnly _lists As AdsbAircraftLists
    Private ReadOnly _areas As AdsbAreaStore
    Private ReadOnly _areaOverlay As GMapOverlay
    Private ReadOnly _overlay As GMapOverlay
    Private ReadOnly _trackOverlay As GMapOverlay
    ''' <summary>
    ''' Keyed by hex with ordinal comparison, like _markers. Having an entry here is what makes
    ''' an aircraft count as tracked for GetFlags, IsTracking and the service.
    ''' </summary>
    Private ReadOnly _tracks As New Dictionary(Of String, AircraftTrack)(StringComparer.Ordinal)

    Private ReadOnly _library As New AdsbIconLibrary()
    Private ReadOnly _service As New AdsbService()
    ''' <summary>
    ''' Holds one marker per shown hex. ApplySnapshot keeps this dictionary and _overlay.Markers
    ''' in step, adding and removing entries in both.
    ''' </summary>
    Private ReadOnly _markers As New Dictionary(Of String, AircraftMarker)(StringComparer.Ordinal)

    ' Hexes of aircraft sent by APRS, so their markers can be decorated.
    Private ReadOnly _aprsSentHexes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _pillFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)
    Private ReadOnly _legendFont As New Font("Segoe UI", 7.5F, FontStyle.Regular)
    ''' <summary>
    ''' A Windows Forms timer, so its Tick runs on the UI thread together with the map and
    ''' snapshot handlers.
    ''' </summary>
    Private ReadOnly _viewDebounceTimer As New Timer()

    Private _snapshot As AdsbSnapshot
    Private _isEnabled As Boolean
    ''' <summary>
    ''' These stay NaN until the first successful PublishViewport. That makes
    ''' RepublishViewportIfChanged treat the view as changed on the first paint.
    ''' </summary>
    Private _publishedViewLatitude As Double = Double.NaN
    Private _publishedViewLongitude As Double = Double.NaN
    Private _publishedViewHeight As Double = Double.NaN
    Private _publishedViewWidth As Double = Double.NaN
    ''' <summary>
    ''' Re-read from settings by Enable and ApplySettings, and true until then.
    ''' </summary>
    Private _isLegendShown As Boolean = True
    Private _isDisposed As Boolean

    ''' <summary>
    ''' The constructor only wires the debounce timer and the service events. Nothing is added
    ''' to the map and no polling starts until Enable.
    ''' </summary>
    Public Sub New(map As GMapControl, lists As AdsbAircraftLists, areas As AdsbAreaStore)
        If map Is Nothing Then Throw New ArgumentNullException(NameOf(map))
        If lists Is Nothing Then Throw New ArgumentNullException(NameOf(lists))
        If areas Is Nothing Then Throw New ArgumentNullException(NameOf(areas))

        _map = map
        _lists = lists
        _areas = areas
        _areaOverlay = New GMapOverlay(AreaOverlayId)
        _overlay = New GMapOverlay(OverlayId)
        _trackOverlay = New GMapOverlay(TrackOverlayId)

        _viewDebounceTimer.Interval = ViewDebounceMilliseconds
        AddHandler _viewDebounceTimer.Tick, AddressOf OnViewDebounceTick
        AddHandler _service.SnapshotReady, AddressOf OnSnapshotReady
        AddHandler _service.StatusMessage, AddressOf OnServiceStatusMessage
    End Sub

    ''' <summary>
    ''' Passes through the service's time of its last successful fetch, which the service names
    ''' as UTC.
    ''' </summary>
    Public ReadOnly Property LastRefresh As DateTime
        Get
            Return _service.LastSuccessUtc
        End Get
    End Property

    '======================================================================
    ' LIFECYCLE

    Public Sub Enable()
        ' A second call to Enable does nothing, so overlays and handlers are never attached
        ' twice.
        If _isDisposed OrElse _isEnabled Then Return

        _isEnabled = True

        ' Overlays draw in the order they were added. Areas therefore sit under tracks, and
        ' tracks sit under aircraft markers.
        _map.Overlays.Add(_areaOverlay)
        _map.Overlays.Add(_trackOverlay)
        _map.Overlays.Add(_overlay)

        ' The map fill covers the whole control, and the status pill and
        ' legend must render on top of it. Keeping them in a Paint handler
        ' attached at the end of the handler chain guarantees that.
        AddHandler _map.Paint, AddressOf OnMapPaint
        AddHandler _map.OnPositionChanged, AddressOf OnMapPositionChanged
        AddHandler _map.OnMapZoomChanged, AddressOf OnMapZoomChanged
        AddHandler _map.SizeChanged, AddressOf OnMapSizeChanged
        ' The lists are loaded before the Changed handler is attached and before their
        ' contents are pushed. The service thus starts with the stored pinned and muted hexes.
        _lists.EnsureLoaded()
        AddHandler _lists.Changed, AddressOf OnListsChanged
        PushListsToService()
        _areas.EnsureLoaded()
        AddHandler _areas.Changed, AddressOf OnAreasChanged
        _isLegendShown = My.Settings.adsbShowLegend

        ' Settings reach the service before the areas and the viewport, because the area
        ' profiles are built from the current settings. Polling starts only after settings,
        ' areas and viewport are all in place.
        _service.ApplySettings(AdsbSettings.FromMySettings())
        PushAreasToService()
        PublishViewport()
        _service.StartPolling()
        ScheduleRepaint()
    End Sub

    ''' <summary>
    ''' Re-adds the status pill and legend paint handler so they are last
    ''' in the map's Paint handler chain.
    ''' </summary>
    Public Sub BringScreenItemsToFront()
        ' Handlers run in the order they were added. Removing and re-adding OnMapPaint moves
        ' it to the end of that order, so a handler attached later by other code no longer
        ' paints over the pill and legend.
        If _isDisposed OrElse Not _isEnabled Then Return

        RemoveHandler _map.Paint, AddressOf OnMapPaint
        AddHandler _map.Paint, AddressOf OnMapPaint
        _map.Invalidate()
    End Sub

    Public Sub Disable()
        ' Unlike Enable, this method does not check _isDisposed. Dispose relies on that to
        ' tear down through it.
        If Not _isEnabled Then Return

        _isEnabled = False
        ' The timer and polling stop first, so no refresh starts while handlers and shapes are
        ' being removed. A snapshot already posted to the UI thread is later dropped by
        ' ApplySnapshot's _isEnabled check.
        _viewDebounceTimer.Stop()
        _service.StopPolling()
        RemoveHandler _lists.Changed, AddressOf OnListsChanged
        RemoveHandler _areas.Changed, AddressOf OnAreasChanged
        RemoveHandler _map.Paint, AddressOf OnMapPaint
        RemoveHandler _map.OnPositionChanged, AddressOf OnMapPositionChanged
        RemoveHandler _map.OnMapZoomChanged, AddressOf OnMapZoomChanged
        RemoveHandler _map.SizeChanged, AddressOf OnMapSizeChanged

        DisposeMarkers()
        DisposeTracks()
        DisposeAreaShapes()

        _map.Overlays.Remove(_overlay)
        _map.Overlays.Remove(_trackOverlay)
        _map.Overlays.Remove(_areaOverlay)
        ' Clearing the snapshot makes the pill show its starting text after a later Enable. It
        ' also lets the next snapshot be applied without the stale-time comparison.
        _snapshot = Nothing
        ScheduleRepaint()
    End Sub

    ''' <summary>
    ''' Repeats the settings part of Enable in the same order. It does nothing while disabled,
    ''' because Enable reads all of these fresh.
    ''' </summary>
    Public Sub ApplySettings()
        If Not _isEnabled Then Return

        _service.ApplySettings(AdsbSettings.FromMySettings())
        PushAreasToService()
        PublishViewport()
        _isLegendShown = My.Settings.adsbShowLegend
        ScheduleRepaint()
    End Sub

    Public Sub ScheduleRepaint()
        ' Invalidate only queues a paint. The pill and legend are actually drawn later in
        ' OnMapPaint on the UI thread.
        If _isDisposed OrElse _map.IsDisposed Then Return

        _map.Invalidate()
    End Sub

    Private Sub OnMapPositionChanged(point As PointLatLng)
        OnViewChanged()
    End Sub

    Private Sub OnMapZoomChanged()
        OnViewChanged()
    End Sub

    Private Sub OnMapSizeChanged(sender As Object, e As EventArgs)
        OnViewChanged()
    End Sub

    ''' <summary>
    ''' The service gets the new bounds at once, but the forced refresh waits for the debounce
    ''' timer.
    ''' </summary>
    Private Sub OnViewChanged()
        If Not _isEnabled Then Return

        PublishViewport()
        ' Stop then Start restarts the interval from zero. For example, moves every 200 ms
        ' keep pushing the tick back, and RefreshNow runs once, 1500 ms after the last move.
        _viewDebounceTimer.Stop()
        _viewDebounceTimer.Start()
    End Sub

    Private Sub OnViewDebounceTick(sender As Object, e As EventArgs)
        ' The timer is stopped on its first tick, so each burst of view changes forces exactly
        ' one RefreshNow rather than one every 1500 ms.
        _viewDebounceTimer.Stop()

        If Not _isEnabled Then Return

        _service.RefreshNow()
    End Sub

    ' GMap.NET does not reliably raise its view-change events for every map
    ' move, so the paint handler doubles as a cheap backstop.
    Private Sub RepublishViewportIfChanged()
        Try
            Dim viewArea As RectLatLng = _map.ViewArea

            ' An empty view area means the control has no usable extent yet, so nothing is
            ' compared or published.
            If viewArea.IsEmpty Then Return

            ' Any edge or size change beyond 1e-9 degrees counts as a move. Such a move takes
            ' the same publish-and-debounce path as the map's own view events.
            If Double.IsNaN(_publishedViewLatitude) OrElse
                    Math.Abs(viewArea.Lat - _publishedViewLatitude) > 0.000000001 OrElse
                    Math.Abs(viewArea.Lng - _publishedViewLongitude) > 0.000000001 OrElse
                    Math.Abs(viewArea.HeightLat - _publishedViewHeight) > 0.000000001 OrElse
                    Math.Abs(viewArea.WidthLng - _publishedViewWidth) > 0.000000001 Then
                OnViewChanged()
            End If
        Catch ex As Exception
            ' Failures are only logged, because this runs inside the paint handler.
            Log("AdsbOverlayManager.RepublishViewportIfChanged failed: " & ex.Message)
        End Try
    End Sub

    Private Sub PublishViewport()
        Try
            Dim viewArea As RectLatLng = _map.ViewArea

            If viewArea.IsEmpty Then Return

            ' The radius sent to the service is the great-circle distance from the map centre
            ' to the north-east corner of the view.
            Dim centre As PointLatLng = _map.Position
            ' These stored values are what RepublishViewportIfChanged compares the current
            ' view against.
            _publishedViewLatitude = viewArea.Lat
            _publishedViewLongitude = viewArea.Lng
            _publishedViewHeight = viewArea.HeightLat
            _publishedViewWidth = viewArea.WidthLng

            Dim viewport As New AdsbViewport() With {
                .North = viewArea.Top,
                .South = viewArea.Bottom,
                .West = viewArea.Left,
                .East = viewArea.Right,
                .CenterLatitude = centre.Lat,
                .CenterLongitude = centre.Lng,
                .RadiusNauticalMiles = DistanceNauticalMiles(centre.Lat, centre.Lng, viewArea.Top, viewArea.Right)
            }

            _service.SetViewport(viewport)
        Catch ex As Exception
            Log("AdsbOverlayManager.PublishViewport failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: from (0, 0) to (1, 0), dLat is 0.017453 rad and a is about 7.615e-5. Then c is
    ''' 0.017453, and the result is about 60.04 nautical miles, one degree of latitude.
    ''' </summary>
    Private Shared Function DistanceNauticalMiles(latitude1 As Double, longitude1 As Double, latitude2 As Double, longitude2 As Double) As Double
        ' Haversine distance over a sphere.
        Const degreesToRadians As Double = Math.PI / 180.0
        Dim dLat As Double = (latitude2 - latitude1) * degreesToRadians
        Dim dLon As Double = (longitude2 - longitude1) * degreesToRadians
        Dim a As Double = (Math.Sin(dLat / 2.0) ^ 2) +
                          (Math.Cos(latitude1 * degreesToRadians) *
                           Math.Cos(latitude2 * degreesToRadians) *
                           (Math.Sin(dLon / 2.0) ^ 2))
        ' Math.Min holds the Asin argument at 1 or below when rounding pushes sqrt(a) just
        ' above 1, as can happen for nearly opposite points.
        Dim c As Double = 2.0 * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
        Return EarthRadiusNauticalMiles * c
    End Function

    Private Sub OnServiceStatusMessage(message As String, severity As EventSeverity)
        RaiseEvent StatusMessage(message, severity)
    End Sub

    '======================================================================
    ' SNAPSHOT APPLICATION

    Private Sub OnSnapshotReady(snapshot As AdsbSnapshot)
        ' OnSnapshotReady is raised from the service, not the form's thread.
        Try
            ' BeginInvoke needs a live window handle. These checks skip snapshots that arrive
            ' after disposal or before the map's handle exists, rather than letting them
            ' throw.
            If _isDisposed OrElse _map.IsDisposed OrElse Not _map.IsHandleCreated Then Return

            ' The snapshot is posted asynchronously, so the service thread never waits for the
            ' UI. ApplySnapshot later runs on the form's thread and checks the enabled and
            ' disposed state again.
            _map.BeginInvoke(CType(Sub() ApplySnapshot(snapshot), MethodInvoker))
        Catch ex As Exception
            Log("AdsbOverlayManager.OnSnapshotReady: could not marshal to UI thread: " & ex.Message)
        End Try
    End Sub

    Private Sub ApplySnapshot(snapshot As AdsbSnapshot)
        Try
            If _isDisposed OrElse Not _isEnabled Then Return

            For Each emergency As AdsbAircraft In snapshot.NewEmergencies
                RaiseEvent EmergencyDetected(emergency)
            Next

            ' A snapshot generated earlier than the one already applied is discarded, so the
            ' map never steps back to older positions. A snapshot with an equal time is still
            ' applied.
            If _snapshot IsNot Nothing AndAlso snapshot.GeneratedUtc < _snapshot.GeneratedUtc Then
                Return
            End If

            Dim emergencyAlert As Boolean = My.Settings.adsbAlertOnEmergency
            Dim updatedUtc As DateTime = DateTime.UtcNow
            ' The unit setting is read once per snapshot, so every marker updated from it uses
            ' the same units.
            Dim isMetric As Boolean = Main._metric
            ' Collects every hex in this snapshot. Markers whose hex is not in this set are
            ' removed below.
            Dim shownHexes As New HashSet(Of String)(StringComparer.Ordinal)

            For Each aircraft As AdsbAircraft In snapshot.ShownAircraft
                shownHexes.Add(aircraft.Hex)

                Dim marker As AircraftMarker = Nothing

                If _markers.TryGetValue(aircraft.Hex, marker) Then
                    marker.UpdateFrom(aircraft, updatedUtc, isMetric)
                Else
                    marker = New AircraftMarker(aircraft, _library, updatedUtc, isMetric)
                    _overlay.Markers.Add(marker)
                    _markers(aircraft.Hex) = marker
                End If

                Dim track As AircraftTrack = Nothing
                ' The track colour, pin, APRS and emergency flags are reapplied to every shown
                ' marker on every snapshot. Markers created this time therefore show their
                ' state straight away.
                marker.TrackColor = If(_tracks.TryGetValue(aircraft.Hex, track), track.Color, Color.Empty)
                marker.IsPinned = _lists.IsPinned(aircraft.Hex)
                marker.IsSentToAprs = _aprsSentHexes.Contains(aircraft.Hex)
                ' The emergency decoration needs both the alert setting switched on and a
                ' non-null EmergencyName.
                marker.IsEmergency = emergencyAlert AndAlso aircraft.EmergencyName IsNot Nothing
            Next

            ' Hexes are collected first because removing entries from _markers while
            ' enumerating its Keys would throw.
            Dim removedHexes As New List(Of String)()

            For Each hex As String In _markers.Keys
                If Not shownHexes.Contains(hex) Then removedHexes.Add(hex)
            Next

            For Each hex As String In removedHexes
                Dim marker As AircraftMarker = _markers(hex)
                _overlay.Markers.Remove(marker)
                ' Each marker is taken off the overlay before it is disposed, so the map never
                ' draws a disposed marker.
                marker.Dispose()
                _markers.Remove(hex)
            Next

            UpdateTracks(snapshot)

            ' The snapshot is stored only once markers and tracks are updated. From then on
            ' the pill and the stale check use it. If an earlier step throws, the previous
            ' snapshot is kept.
            _snapshot = snapshot
            ScheduleRepaint()
            RaiseEvent SnapshotApplied(snapshot)
        Catch ex As Exception
            Log("AdsbOverlayManager.ApplySnapshot failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Used by Disable. Afterwards the overlay holds none of these markers and _markers is
    ''' empty.
    ''' </summary>
    Private Sub DisposeMarkers()
        For Each marker As AircraftMarker In _markers.Values
            _overlay.Markers.Remove(marker)
            marker.Dispose()
        Next

        _markers.Clear()
    End Sub

    '======================================================================
    ' AREA SCOPES

    Private Sub OnAreasChanged()
        ' Area edits made while disabled are ignored here, because Enable pushes the full set
        ' anyway.
        If _isEnabled Then PushAreasToService()
    End Sub

    ' Flattens the enabled areas into server scopes, applying each area's
    ' optional preset or altitude ceiling over the global filters.
    Private Sub PushAreasToService()
        Try
            ' The global profile and the region pack are read fresh on each call. This is how
            ' a settings change reaches the areas through ApplySettings.
            Dim [global] As AdsbFilterProfile = AdsbSettings.FromMySettings().GlobalProfile
            Dim pack As AdsbRegionPack = AdsbRegionPack.Find(My.Settings.adsbRegion)
            ' Only the first five enabled areas, in the order the store returns them, are sent
            ' and drawn.
            Dim areas As List(Of AdsbArea) = _areas.GetEnabledAreas().Take(5).ToList()
            Dim scopes As New List(Of AdsbAreaScope)()

            For Each area As AdsbArea In areas
                ' If the region pack has no preset of that name, the area uses the global
                ' profile with only its altitude ceiling applied.
                Dim preset As AdsbPreset = pack.FindPreset(area.PresetName)
                Dim profile As AdsbFilterProfile = If(preset IsNot Nothing,
                                                      AdsbFilterProfile.FromPreset(preset, [global], area.MaxAltitudeFeet),
                                                      AdsbFilterProfile.WithAltitude([global], area.MaxAltitudeFeet))

                scopes.Add(New AdsbAreaScope() With {
                    .Id = area.Id,
                    .Name = area.Name,
                    .Latitude = area.Latitude,
                    .Longitude = area.Longitude,
                    .RadiusNauticalMiles = area.ClampedRadiusNauticalMiles,
                    .Profile = profile
                })
            Next

            ' Scopes are sent before the shapes are redrawn. If sending throws, the outlines
            ' are not rebuilt and the error is logged.
            _service.SetAreaScopes(scopes)
            RebuildAreaShapes(areas)
        Catch ex As Exception
            Log("AdsbOverlayManager.PushAreasToService failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds from scratch: every existing polygon and label is disposed before the new ones
    ''' are made.
    ''' </summary>
    Private Sub RebuildAreaShapes(areas As List(Of AdsbArea))
        DisposeAreaShapes()

        For Each area As AdsbArea In areas
            Dim points As New List(Of PointLatLng)(AreaCirclePoints)

            ' Vertex i lies at bearing i × 5 degrees (0, 5, … 355), at the area's radius from
            ' its centre.
            For i As Integer = 0 To AreaCirclePoints - 1
                Dim latitude As Double
                Dim longitude As Double
                AdsbGeo.OffsetPoint(area.Latitude, area.Longitude, area.ClampedRadiusNauticalMiles,
                                    i * 360.0 / AreaCirclePoints, latitude, longitude)
                points.Add(New PointLatLng(latitude, longitude))
            Next

            Dim polygon As New GMapPolygon(points, "adsbarea:" & area.Id)
            polygon.Stroke = New Pen(AdsbAreaAppearance.GetLineColor(), 2.0F) With {.DashStyle = DashStyle.Dash}
            polygon.Fill = New SolidBrush(AdsbAreaAppearance.GetFillColor())
            ' Hit testing is turned off so the outline does not take mouse clicks.
            polygon.IsHitTestVisible = False
            _areaOverlay.Polygons.Add(polygon)

            Dim labelLatitude As Double
            Dim labelLongitude As Double
            ' The label sits at bearing 0, on the northern edge of the circle.
            AdsbGeo.OffsetPoint(area.Latitude, area.Longitude, area.ClampedRadiusNauticalMiles, 0.0, labelLatitude, labelLongitude)
            _areaOverlay.Markers.Add(New AdsbAreaLabelMarker(New PointLatLng(labelLatitude, labelLongitude), area.Name, area.Id))
        Next

        ScheduleRepaint()
    End Sub

    Private Sub DisposeAreaShapes()
        ' ToList copies the collection, so polygons can be removed from the overlay while
        ' iterating.
        For Each polygon As GMapPolygon In _areaOverlay.Polygons.ToList()
            ' The pen and brush are captured before the polygon is disposed and then disposed
            ' here. RebuildAreaShapes created them for this polygon alone.
            Dim stroke As Pen = polygon.Stroke
            Dim fill As Brush = polygon.Fill
            _areaOverlay.Polygons.Remove(polygon)
            polygon.Dispose()
            stroke?.Dispose()
            fill?.Dispose()
        Next

        For Each marker As GMapMarker In _areaOverlay.Markers.ToList()
            _areaOverlay.Markers.Remove(marker)
            marker.Dispose()
        Next
    End Sub

    '======================================================================
    ' MARKER ACTIONS

    ' Reads the current state of an aircraft's marker actions. Called just
    ' before the right-click menu is built, so the form never has to
    ' remember anything.
    Public Function GetFlags(hex As String) As AdsbAircraftFlags
        ' Flags combine. For example, a tracked and pinned aircraft gives Tracked Or Pinned,
        ' and an aircraft with no state gives None.
        Dim flags As AdsbAircraftFlags = AdsbAircraftFlags.None

        If _tracks.ContainsKey(hex) Then flags = flags Or AdsbAircraftFlags.Tracked
        If _lists.IsPinned(hex) Then flags = flags Or AdsbAircraftFlags.Pinned
        If _lists.IsMuted(hex) Then flags = flags Or AdsbAircraftFlags.Muted

        Return flags
    End Function

    ' The lists are global, so a change made from the row menu is also
    ' reflected in any marker already on the map. The marker is not
    ' touched directly: its menu is built fresh from the flags above.
    Public Sub SetPinned(aircraft As AdsbAircraft, isPinned As Boolean)
        ' Only the lists change here. Their Changed event then runs OnListsChanged, which
        ' updates the service and the pin shown on markers.
        _lists.SetPinned(aircraft.Hex, DescribeAircraft(aircraft), isPinned)
    End Sub

    ' Muting also stops the aircraft's track - a muted aircraft is not
    ' shown, so leaving its track running would be pointless.
    Public Sub SetMuted(aircraft As AdsbAircraft, isMuted As Boolean)
        ' The track is stopped before the list changes. That way it is already gone when the
        ' list's Changed event reaches OnListsChanged.
        If isMuted AndAlso _tracks.ContainsKey(aircraft.Hex) Then
            SetTracking(aircraft.Hex, False)
        End If

        _lists.SetMuted(aircraft.Hex, DescribeAircraft(aircraft), isMuted)
    End Sub

    Public Function GetSourceSummaries() As List(Of String)
        Return _service.GetSourceSummaries()
    End Function

    ' A short, readable list entry: "Name (B738) ABC123", always ending
    ' in the hex so the identity is explicit even when a registration is
    ' shown.
    Private Shared Function DescribeAircraft(aircraft As AdsbAircraft) As String
        Dim summary As String = aircraft.DisplayName

        ' AircraftType is read without a null check. An empty type leaves the entry as the
        ' name, a space and the upper-cased hex.
        If aircraft.AircraftType.Length > 0 Then
            summary &= " (" & aircraft.AircraftType & ")"
        End If

        Return summary & " " & aircraft.Hex.ToUpperInvariant()
    End Function

    ' The caller passes the aircraft that have been sent; the set is
    ' rebuilt from scratch on each call rather than diffed.
    Public Sub SetAprsSentHexes(hexes As IEnumerable(Of String))
        If _isDisposed Then Return

        ' Passing Nothing clears every APRS decoration.
        _aprsSentHexes.Clear()

        If hexes IsNot Nothing Then
            For Each hex As String In hexes
                ' The set ignores case, so a hex supplied in either case matches the ordinal
                ' marker key.
                _aprsSentHexes.Add(hex)
            Next
        End If

        ' Markers already on the map are updated at once. Markers created later get the flag
        ' in ApplySnapshot.
        For Each item As KeyValuePair(Of String, AircraftMarker) In _markers
            item.Value.IsSentToAprs = _aprsSentHexes.Contains(item.Key)
        Next

        ScheduleRepaint()
    End Sub

    Private Sub OnListsChanged()
        If Not _isEnabled Then Return

        ' Both lists go to the service. Only the pin state is set on markers here; mute state
        ' is not.
        PushListsToService()

        For Each item As KeyValuePair(Of String, AircraftMarker) In _markers
            item.Value.IsPinned = _lists.IsPinned(item.Key)
        Next

        ScheduleRepaint()
    End Sub

    Private Sub PushListsToService()
        _service.SetPinnedHexes(_lists.GetPinnedHexes())
        _service.SetMutedHexes(_lists.GetMutedHexes())
    End Sub

    Public Function IsTracking(hex As String) As Boolean
        Return _tracks.ContainsKey(hex)
    End Function

    ''' <summary>
    ''' Starts or stops drawing the track for an aircraft. Starting
    ''' commits the aircraft's current position as the first point;
    ''' later points arrive from the poll data.
    ''' </summary>
    Public Sub SetTracking(hex As String, isTracking As Boolean)
        ' Calls are ignored while disabled, so no track is started before Enable or after
        ' Disable has cleared all tracks.
        If _isDisposed OrElse Not _isEnabled OrElse String.IsNullOrEmpty(hex) Then Return

        Dim marker As AircraftMarker = Nothing
        ' The marker may be missing. In that case the new track starts empty and gets its
        ' first point from the next snapshot that shows the aircraft.
        _markers.TryGetValue(hex, marker)

        If isTracking Then
            ' Asking to track an aircraft that is already tracked keeps its colour and points
            ' rather than restarting the track.
            If _tracks.ContainsKey(hex) Then Return

            Dim track As New AircraftTrack() With {.Color = NextTrackColor()}

            If marker IsNot Nothing Then
                track.Points.Add(marker.Position)
                marker.TrackColor = track.Color
            End If

            _tracks(hex) = track
        Else
            Dim track As AircraftTrack = Nothing

            If Not _tracks.TryGetValue(hex, track) Then Return

            ' The route is removed from the overlay and disposed before the dictionary entry
            ' goes, so no route stays drawn without a track.
            RemoveTrackRoute(track)
            _tracks.Remove(hex)

            If marker IsNot Nothing Then marker.TrackColor = Color.Empty
        End If

        ' The service is sent the complete tracked set after every start or stop.
        _service.SetTrackedHexes(_tracks.Keys)
        ScheduleRepaint()
    End Sub

    Private Function NextTrackColor() As Color
        ' The delegate is copied to a local before the check, so the value that is tested is
        ' the one that is invoked.
        Dim provider As Func(Of Color) = TrackColorProvider

        If provider Is Nothing Then Return Color.Red

        ' The provider is invoked once per new track. Any repeated colours are exactly what
        ' the provider returns.
        Return provider.Invoke()
    End Function

    '======================================================================
    ' TRACKS

    Private Sub UpdateTracks(snapshot As AdsbSnapshot)
        ' With no tracks, no settings are read and nothing is rebuilt.
        If _tracks.Count = 0 Then Return

        ' Settings are clamped to at least 2 points, width at least 1 and opacity 0 to 255.
        ' For example, an opacity of 300 becomes 255 and -5 becomes 0.
        Dim maxPoints As Integer = Math.Max(2, My.Settings.mapTrackPointsMax)
        Dim lineWidth As Integer = Math.Max(1, My.Settings.mapTrackWidth)
        Dim opacity As Integer = Math.Min(255, Math.Max(0, My.Settings.mapTrackOpacity))
        ' If a hex appears twice in the snapshot, the later entry wins.
        Dim byHex As New Dictionary(Of String, AdsbAircraft)(StringComparer.Ordinal)

        For Each aircraft As AdsbAircraft In snapshot.ShownAircraft
            byHex(aircraft.Hex) = aircraft
        Next

        Dim nowUtc As DateTime = DateTime.UtcNow
        Dim forgotten As New List(Of String)()

        For Each item As KeyValuePair(Of String, AircraftTrack) In _tracks
            Dim track As AircraftTrack = item.Value
            Dim aircraft As AdsbAircraft = Nothing

            If byHex.TryGetValue(item.Key, aircraft) Then
                Dim position As New PointLatLng(aircraft.Latitude, aircraft.Longitude)

                ' Only commit the position once the aircraft has moved a
                ' minimum distance, filtering jitter without discarding real
                ' movement.
                If track.Points.Count = 0 OrElse
                        DistanceNauticalMiles(track.Points(track.Points.Count - 1).Lat,
                                              track.Points(track.Points.Count - 1).Lng,
                                              position.Lat, position.Lng) >= TrackMinSpacingNauticalMiles Then
                    ' Setting IsDirty makes the route rebuild after trimming below.
                    track.Points.Add(position)
                    track.IsDirty = True
                End If

                ' Seeing the aircraft again resets the absence clock.
                track.GoneSinceUtc = Nothing
            Else
                ' Not in this snapshot - gone for good, or briefly dropped
                ' from the data without being gone.
                If track.GoneSinceUtc = Nothing Then track.GoneSinceUtc = nowUtc

                ' Points are cleared as soon as the aircraft is missing. A reappearing
                ' aircraft therefore starts a fresh line instead of one joined across the gap.
                ' The old route disappears when the rebuild finds fewer than 2 points.
                If track.Points.Count > 0 Then
                    track.Points.Clear()
                    track.IsDirty = True
                End If

                ' The clock starts at the first snapshot that lacks the aircraft. If that is
                ' time T, the track is forgotten at the first snapshot at or after T plus 30
                ' minutes, unless the aircraft appears again before then.
                If (nowUtc - track.GoneSinceUtc).TotalMinutes >= TrackForgetAfterMinutes Then
                    forgotten.Add(item.Key)
                    ' Forgotten tracks skip trimming and rebuilding. Their routes are removed
                    ' after the loop.
                    Continue For
                End If
            End If

            ' Keep at most maxPoints points, dropping the oldest first.
            While track.Points.Count > maxPoints
                ' For example, with maxPoints 500 and 501 points, the oldest point is dropped.
                track.Points.RemoveAt(0)
                track.IsDirty = True
            End While

            ' A changed width or opacity setting also forces a rebuild. AppliedWidth and
            ' AppliedOpacity start at -1, so a new track's first pass always rebuilds.
            If track.IsDirty OrElse track.AppliedWidth <> lineWidth OrElse track.AppliedOpacity <> opacity Then
                RebuildTrackRoute(track, lineWidth, opacity)
            End If
        Next

        ' Removal waits until after the loop because _tracks cannot change while it is
        ' enumerated. The service gets the reduced set only when something was forgotten.
        If forgotten.Count > 0 Then
            For Each hex As String In forgotten
                Dim track As AircraftTrack = _tracks(hex)
                RemoveTrackRoute(track)
                _tracks.Remove(hex)
            Next

            _service.SetTrackedHexes(_tracks.Keys)
        End If
    End Sub

    ' The track is painted as a single route in the track's colour, with
    ' the width and opacity settings applied.
    Private Sub RebuildTrackRoute(track As AircraftTrack, lineWidth As Integer, opacity As Integer)
        ' The previous route and its pen are removed first, so each track has at most one
        ' route on the overlay.
        RemoveTrackRoute(track)

        ' Applied width and opacity are recorded even when no route is drawn. A one-point
        ' track is therefore not rebuilt on every snapshot.
        track.IsDirty = False
        track.AppliedWidth = lineWidth
        track.AppliedOpacity = opacity

        ' A line needs two points. With fewer, the track has no route until more points
        ' arrive.
        If track.Points.Count < 2 Then Return

        ' The route gets a copy of the points, so later changes to track.Points do not alter
        ' the drawn line until the next rebuild.
        Dim route As New GMapRoute(New List(Of PointLatLng)(track.Points), TrackRouteName)
        ' For example, opacity 128 draws the track colour at about half strength.
        route.Stroke = New Pen(Color.FromArgb(opacity, track.Color), lineWidth)
        route.IsHitTestVisible = False
        _trackOverlay.Routes.Add(route)
        track.Route = route
    End Sub

    Private Sub RemoveTrackRoute(track As AircraftTrack)
        If track.Route Is Nothing Then Return

        Dim route As GMapRoute = track.Route
        ' Route is cleared before disposal, so the track never refers to a disposed route and
        ' a second call returns at once.
        track.Route = Nothing
        Dim stroke As Pen = route.Stroke
        _trackOverlay.Routes.Remove(route)
        route.Dispose()
        stroke?.Dispose()
    End Sub

    ''' <summary>
    ''' Used by Disable. It removes every route and empties the tracked set.
    ''' </summary>
    Private Sub DisposeTracks()
        For Each track As AircraftTrack In _tracks.Values
            RemoveTrackRoute(track)
        Next

        _tracks.Clear()
    End Sub

    Private Sub OnMapPaint(sender As Object, e As PaintEventArgs)
        If Not _isEnabled OrElse _isDisposed Then Return

        ' This runs on every paint before anything is drawn.
        RepublishViewportIfChanged()

        Dim g As Graphics = e.Graphics
        ' The right and bottom edges are taken from the control's client area.
        ' The pill is centred against the right edge and the legend against the bottom edge.
        Dim paintRight As Integer = _map.ClientSize.Width
        Dim paintBottom As Integer = _map.ClientSize.Height

        ' Restore the transform and clip afterwards - this runs last in
        ' the map control's paint chain.
        Dim transform As Matrix = g.Transform
        ' Graphics.Transform and Graphics.Clip return copies, which is why they can be
        ' restored afterwards and then disposed.
        Dim clip As Region = g.Clip

        Try
            ' Transform and clip are reset so the pill and legend are drawn in plain control
            ' pixels, whatever the map's own drawing left in place.
            g.ResetTransform()
            g.ResetClip()

            DrawStatusPill(g, paintRight)

            If _isLegendShown Then DrawLegend(g, paintBottom)
        Catch ex As Exception
            Log("AdsbOverlayManager.OnMapPaint failed: " & ex.Message)
        Finally
            g.Clip = clip
            clip.Dispose()
            g.Transform = transform
            transform.Dispose()
        End Try
    End Sub

    Private Sub DrawStatusPill(g As Graphics, paintRight As Integer)
        Dim snapshot As AdsbSnapshot = _snapshot
        ' Until the first snapshot is applied, the pill shows a starting message.
        Dim text As String = If(snapshot Is Nothing, "Aircraft: starting...", snapshot.StatusText)
        ' Any status other than Normal draws the pill amber with dark text instead of dark with
        ' white text.
        Dim isProblem As Boolean = snapshot IsNot Nothing AndAlso snapshot.Status <> AdsbStatusKind.Normal

        Dim textSize As SizeF = g.MeasureString(text, _pillFont)
        ' For example, text measuring 100.3 by 15.2 px gives a pill 125 by 26 px with corner
        ' radius 13. With paintRight at 800, its left edge is at 337.
        Dim pillWidth As Integer = CInt(Math.Ceiling(textSize.Width)) + PillPaddingX * 2
        Dim pillHeight As Integer = CInt(Math.Ceiling(textSize.Height)) + PillPaddingY * 2
        Dim pillLeft As Integer = (paintRight - pillWidth) \ 2
        ' A radius of half the height makes fully rounded ends.
        Dim radius As Integer = pillHeight \ 2

        Dim previousSmoothingMode As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using path As New GraphicsPath()
            ' Four quarter arcs, clockwise from the top-left corner, are joined into one
            ' closed outline.
            path.AddArc(pillLeft, PillTopMargin, radius * 2, radius * 2, 180.0F, 90.0F)
            path.AddArc(pillLeft + pillWidth - radius * 2, PillTopMargin, radius * 2, radius * 2, 270.0F, 90.0F)
            path.AddArc(pillLeft + pillWidth - radius * 2, PillTopMargin + pillHeight - radius * 2, radius * 2, radius * 2, 0.0F, 90.0F)
            path.AddArc(pillLeft, PillTopMargin + pillHeight - radius * 2, radius * 2, radius * 2, 90.0F, 90.0F)
            path.CloseFigure()

            Using background As New SolidBrush(If(isProblem,
                       Color.FromArgb(235, 255, 193, 7),
                       Color.FromArgb(200, 20, 20, 20)))
                g.FillPath(background, path)
            End Using

            Using border As New Pen(Color.FromArgb(220, 200, 200, 200), 1.0F)
                g.DrawPath(border, path)
            End Using
        End Using

        Using textBrush As New SolidBrush(If(isProblem,
                   Color.FromArgb(255, 30, 30, 30),
                   Color.White))
            g.DrawString(text, _pillFont, textBrush, pillLeft + PillPaddingX, PillTopMargin + PillPaddingY)
        End Using

        g.SmoothingMode = previousSmoothingMode
    End Sub

    Private Sub DrawLegend(g As Graphics, paintBottom As Integer)
        Dim isMetric As Boolean = Main._metric
        Dim labelHeight As Integer = _legendFont.Height
        Dim legendBlockHeight As Integer = labelHeight + LegendLabelGap + LegendBarHeight + LegendLabelGap + labelHeight
        ' The legend is centred vertically but kept at least LegendPadding from the top. For
        ' example, a paintBottom of 600 with 12 px labels gives a 250 px block starting at
        ' 175.
        Dim legendTop As Integer = Math.Max(LegendPadding, (paintBottom - legendBlockHeight) \ 2)

        ' Formatted in the settings' units, so the legend always matches
        ' the altitudes a marker actually shows.
        Dim ceilingLabel As String = FormatAltitude(LegendHighFeet, isMetric)
        Dim floorLabel As String = FormatAltitude(LegendLowFeet, isMetric)

        Dim ceilingSize As SizeF = g.MeasureString(ceilingLabel, _legendFont)
        Dim floorSize As SizeF = g.MeasureString(floorLabel, _legendFont)

        Dim barWidth As Integer = 17
        ' The panel is as wide as the wider of the two labels, or the bar if that is wider,
        ' plus padding on each side.
        Dim panelWidth As Integer = Math.Max(barWidth, CInt(Math.Ceiling(Math.Max(ceilingSize.Width, floorSize.Width)))) + LegendPadding * 2
        Dim barCenterX As Single = LegendLeftMargin + panelWidth / 2.0F

        Using panelBrush As New SolidBrush(Color.FromArgb(170, 20, 20, 20))
            g.FillRectangle(panelBrush, LegendLeftMargin, legendTop - LegendPadding, panelWidth, legendBlockHeight + LegendPadding * 2)
        End Using

        Dim barTop As Integer = legendTop + labelHeight + LegendLabelGap
        Dim barLeft As Integer = CInt(barCenterX - barWidth / 2.0F)

        ' One 1-pixel row is drawn per step, with the top row at LegendHighFeet. For example,
        ' row 110 maps to 40000 - CInt(38000 × 110 / 219) = 40000 - 19087 = 20913 ft.
        For row As Integer = 0 To LegendBarHeight - 1
            Dim ratio As Double = row / (LegendBarHeight - 1)
            Dim altitudeFeet As Integer = LegendHighFeet - CInt((LegendHighFeet - LegendLowFeet) * ratio)

            ' The brushes come from the icon library and are not disposed here.
            g.FillRectangle(_library.GetBrush(AdsbIconLibrary.GetAltitudeColor(altitudeFeet)), barLeft, barTop + row, 12, 1)
        Next

        Using tickPen As New Pen(Color.White, 1.0F)
            For Each tickFeet As Integer In LegendTickFeet
                ' This is the row mapping in reverse. For example, 20000 ft gives a ratio of
                ' 20000 / 38000 and a tick 115 rows below the bar top.
                Dim tickRatio As Double = (LegendHighFeet - tickFeet) / CDbl(LegendHighFeet - LegendLowFeet)
                Dim tickY As Integer = barTop + CInt(tickRatio * (LegendBarHeight - 1))
                g.DrawLine(tickPen, barLeft + LegendBarWidth, tickY, barLeft + LegendBarWidth + LegendTickLength - 1, tickY)
            Next
        End Using

        Using labelBrush As New SolidBrush(Color.White)
            ' The ceiling label goes above the bar and the floor label below it, both centred
            ' on the bar.
            g.DrawString(ceilingLabel, _legendFont, labelBrush, barCenterX - ceilingSize.Width / 2.0F, legendTop)
            g.DrawString(floorLabel, _legendFont, labelBrush, barCenterX - floorSize.Width / 2.0F, barTop + LegendBarHeight + LegendLabelGap)
        End Using
    End Sub

    ' A metric legend shows whole metres, matching the altitudes a marker
    ' shows in metric.
    Private Shared Function FormatAltitude(feet As Integer, isMetric As Boolean) As String
        If isMetric Then
            ' For example, 40000 ft becomes 12,192 m, and 2000 ft becomes 610 m (609.6
            ' rounded). Digit grouping follows the current culture.
            Return CInt(feet / FeetPerMeter).ToString("N0") & " m"
        End If

        Return feet.ToString("N0") & " ft"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return

        ' Disable runs before _isDisposed is set, because ScheduleRepaint returns early once
        ' disposed. The final repaint then still draws the map without the pill and legend.
        Disable()
        _isDisposed = True

        RemoveHandler _service.SnapshotReady, AddressOf OnSnapshotReady
        RemoveHandler _service.StatusMessage, AddressOf OnServiceStatusMessage
        RemoveHandler _viewDebounceTimer.Tick, AddressOf OnViewDebounceTick

        ' The service and resources are disposed only after their handlers are detached, so no
        ' late event reaches this instance.
        _service.Dispose()
        _viewDebounceTimer.Dispose()
        _overlay.Dispose()
        _trackOverlay.Dispose()
        _areaOverlay.Dispose()
        _library.Dispose()
        _pillFont.Dispose()
        _legendFont.Dispose()
    End Sub

    ''' <summary>
    ''' Per-aircraft track state, kept in _tracks and changed only by this class's methods.
    ''' </summary>
    Private NotInheritable Class AircraftTrack

        Public Color As Color
        Public ReadOnly Points As New List(Of PointLatLng)()
        ''' <summary>
        ''' The route currently on _trackOverlay for this track, or Nothing when none is drawn.
        ''' </summary>
        Public Route As GMapRoute
        ''' <summary>
        ''' Set when points change; cleared by RebuildTrackRoute.
        ''' </summary>
        Public IsDirty As Boolean
        Public AppliedWidth As Integer = -1
        Public AppliedOpacity As Integer = -1

        ' When the aircraft first dropped out of the data, for the
        ' forget-after timeout. Nothing while it is being flown.
        Public GoneSinceUtc As DateTime = Nothing

    End Class

End Class
