Imports System.Drawing.Drawing2D
Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Shows the International Space Station on the map along with an up-to-date footprint
''' circle of the size (and color, fill, and line width) your settings specify, and its
''' ground track.
''' </summary>
Public NotInheritable Class IssOverlayManager
    Implements IDisposable

    ''' <summary>
    ''' Id of the single overlay that holds the marker, the footprint polygons and the
    ''' ground-track routes. Enable adds this overlay to the map and Disable removes it.
    ''' </summary>
    Private Const OverlayId As String = "InternationalSpaceStation"

    ''' <summary>
    ''' Name given to every footprint polygon. The circle can be split into several polygons,
    ''' and each piece gets this same name.
    ''' </summary>
    Private Const FootprintName As String = "issfootprint"

    ''' <summary>
    ''' Name given to every ground-track route piece, whether behind or ahead.
    ''' </summary>
    Private Const TrackName As String = "isstrack"

    ''' <summary>
    ''' Number of points used to build the footprint circle before it is split at the
    ''' antimeridian.
    ''' </summary>
    Private Const FootprintPointCount As Integer = 90

    ' if no update arrives for 15 seconds, the marker is marked stale and the tooltip notes
    ' the last-known age
    Private Const StaleAfterSeconds As Double = 15

    ''' <summary>
    ''' Once the last position is older than this, the age timer hides the marker and removes
    ''' the footprint and track. The marker stays hidden until ApplyPosition gets a new
    ''' position.
    ''' </summary>
    Private Const HideAfterSeconds As Double = 180

    ''' <summary>
    ''' The age timer checks staleness once a second, so the "No update for N seconds" line in
    ''' the tooltip advances in one-second steps.
    ''' </summary>
    Private Const AgeCheckIntervalMs As Integer = 1000

    ''' <summary>
    ''' The orbit timer drives UpdatePositionSource, so a position calculated from orbit data
    ''' moves the marker once a second.
    ''' </summary>
    Private Const OrbitIntervalMs As Integer = 1000

    ' how often the ground track overlay is rebuilt
    Private Const TrackRebuildSeconds As Double = 5

    ' the ground track is drawn dimmer and dashed for the part of the orbit already flown,
    ' brighter and solid for the part still ahead
    Private Const TrackBehindAlpha As Integer = 110

    ''' <summary>
    ''' The alpha for the part still ahead is higher than TrackBehindAlpha, so the coming path
    ''' draws more strongly than the path already flown.
    ''' </summary>
    Private Const TrackAheadAlpha As Integer = 230

    ' the footprint trips "in range" at its geometric edge, and holds until the range grows
    ' past the edge by this margin, so a jittery distance does not flicker the in-range
    ' announcement
    Private Const RangeLeaveMargin As Double = 1.02

    ''' <summary>
    ''' Divisor that turns km into statute miles, and km/h into mph, for the tooltip.
    ''' </summary>
    Private Const KilometersPerMile As Double = 1.609344

    ''' <summary>
    ''' Passes on the position service's status messages unchanged, through
    ''' OnServiceStatusMessage.
    ''' </summary>
    Public Event StatusMessage(message As String, severity As EventSeverity)

    ' raised when the user's station enters (or leaves) the ISS footprint
    Public Event RangeChanged(isInRange As Boolean, distanceKm As Double)

    ''' <summary>
    ''' Reports failure only while live polling is active. While the orbit model supplies the
    ''' position, this is False whatever the service's own state.
    ''' </summary>
    Public ReadOnly Property IsFailing As Boolean
        Get
            Return _isApiPolling AndAlso _service.IsFailing
        End Get
    End Property

    ' Nothing when unknown (no position yet, or the station position could not be read)
    Public ReadOnly Property IsInRange As Boolean?
        Get
            ' Once measured, this keeps its last value when a later measurement is not
            ' possible. Only Disable clears it back to Nothing.
            Return _isInRange
        End Get
    End Property

    ' the user's station position
    Public Property StationPositionProvider As Func(Of PointLatLng?)

    ''' <summary>
    ''' The map that owns the overlay. It is also used to marshal service callbacks onto its UI
    ''' thread and to repaint after each change.
    ''' </summary>
    Private ReadOnly _map As GMapControl

    ''' <summary>
    ''' May be Nothing. In that case RefreshOrbitModel always clears the orbit, and the position
    ''' always comes from live polling.
    ''' </summary>
    Private ReadOnly _elements As SatelliteElementService

    ''' <summary>
    ''' Created once in the constructor and reused across Enable and Disable cycles.
    ''' </summary>
    Private ReadOnly _overlay As GMapOverlay

    ' the live position service, polled only while there is no usable orbit data
    Private ReadOnly _service As New IssPositionService()

    ''' <summary>
    ''' Drives OnAgeTimerTick, which marks the marker stale or hides it.
    ''' </summary>
    Private ReadOnly _ageTimer As New Timer()

    ''' <summary>
    ''' Drives OnOrbitTick. It runs even while polling, so that fresh orbit data is picked up
    ''' within a second.
    ''' </summary>
    Private ReadOnly _orbitTimer As New Timer()

    ''' <summary>
    ''' Created lazily by the first ApplyPosition and released only by DisposeMarker.
    ''' </summary>
    Private _marker As IssMarker

    ''' <summary>
    ''' The position most recently applied, from either source. The footprint, tooltip, range
    ''' check and age timer all read it.
    ''' </summary>
    Private _lastPosition As IssPosition

    ''' <summary>
    ''' The tooltip's "Position from" text. It is set together with _lastPosition in
    ''' ApplyPosition.
    ''' </summary>
    Private _sourceText As String = String.Empty

    ' the current fresh orbit model and whether the marker position comes from it right now
    Private _orbit As SatelliteOrbit

    ''' <summary>
    ''' Read inside the BeginInvoke callback in OnPositionReady, so a live reply that arrives
    ''' after the orbit has taken over is dropped.
    ''' </summary>
    Private _isUsingOrbit As Boolean

    ''' <summary>
    ''' Mirrors whether StartPolling has been called, so SetApiPolling only calls the service on
    ''' an actual change.
    ''' </summary>
    Private _isApiPolling As Boolean

    ''' <summary>
    ''' Starts at MinValue, so the first non-forced track build always passes the time check.
    ''' </summary>
    Private _lastTrackBuildUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Three states: Nothing before the first measurement, then True or False. EvaluateRange
    ''' uses Nothing to suppress a departure announcement on the first reading.
    ''' </summary>
    Private _isInRange As Boolean?

    ''' <summary>
    ''' Guards Enable against running twice, which would add the overlay and the event handlers
    ''' a second time.
    ''' </summary>
    Private _isEnabled As Boolean

    ''' <summary>
    ''' Set only by Dispose. After that, Enable and OnPositionReady do nothing.
    ''' </summary>
    Private _isDisposed As Boolean

    ' footprint appearance, loaded from the saved settings at Enable and on ApplySettings
    Private _isFootprintShown As Boolean = True

    ''' <summary>
    ''' Default footprint color with full alpha. The real alpha is applied per brush and pen
    ''' from the opacity fields.
    ''' </summary>
    Private _footprintColor As Color = Color.FromArgb(32, 190, 70)

    ''' <summary>
    ''' Opacity fractions run from 0 to 1 and are scaled to 0–255 when the brush or pen is made.
    ''' </summary>
    Private _fillOpacity As Single = 0.12F

    Private _borderOpacity As Single = 0.8F

    Private _lineWidth As Single = 2.0F

    ' whether the marker label shows the craft's name; loaded at Enable and on ApplySettings
    Private _isLabelShown As Boolean = True

    ' ground track settings, loaded the same way
    Private _isTrackShown As Boolean = True

    ''' <summary>
    ''' Defaults for the track and poll interval. ReadSettings replaces them, clamping
    ''' track-behind to 0–180 minutes, track-ahead to 0–300 minutes and refresh to 2–60 seconds.
    ''' </summary>
    Private _trackMinutesBehind As Integer = 45

    Private _trackMinutesAhead As Integer = 90

    Private _refreshSeconds As Integer = 2

    ''' <summary>
    ''' Only wires up the timers and makes the overlay. Nothing is shown and nothing polls until
    ''' Enable is called.
    ''' </summary>
    Public Sub New(map As GMapControl, elements As SatelliteElementService)
        If map Is Nothing Then Throw New ArgumentNullException(NameOf(map))
        _map = map
        ' the element service feeds the orbit-model position source
        _elements = elements
        _overlay = New GMapOverlay(OverlayId)
        _ageTimer.Interval = AgeCheckIntervalMs
        AddHandler _ageTimer.Tick, AddressOf OnAgeTimerTick
        _orbitTimer.Interval = OrbitIntervalMs
        AddHandler _orbitTimer.Tick, AddressOf OnOrbitTick
    End Sub

    ''' <summary>
    ''' The order matters: settings are read before the overlay and timers start. The direct
    ''' UpdatePositionSource call places the marker at once instead of after the first
    ''' one-second tick.
    ''' </summary>
    Public Sub Enable()
        If _isDisposed OrElse _isEnabled Then Exit Sub
        _isEnabled = True
        ' load the saved settings before anything draws
        ReadSettings()
        _map.Overlays.Add(_overlay)
        AddHandler _service.PositionReady, AddressOf OnPositionReady
        AddHandler _service.StatusMessage, AddressOf OnServiceStatusMessage
        _ageTimer.Start()
        _orbitTimer.Start()
        UpdatePositionSource()
    End Sub

    ''' <summary>
    ''' Undoes Enable and drops all position state. Clearing _isInRange means the next Enable
    ''' announces arrival only, never a departure.
    ''' </summary>
    Public Sub Disable()
        If Not _isEnabled Then Exit Sub
        _isEnabled = False
        _ageTimer.Stop()
        _orbitTimer.Stop()
        SetApiPolling(False)
        RemoveHandler _service.PositionReady, AddressOf OnPositionReady
        RemoveHandler _service.StatusMessage, AddressOf OnServiceStatusMessage
        ' GDI brushes and pens are released before the overlay leaves the map. The overlay
        ' itself is kept for a later Enable.
        DisposeFootprint()
        DisposeTrack()
        DisposeMarker()
        _map.Overlays.Remove(_overlay)
        _lastPosition = Nothing
        _orbit = Nothing
        _isUsingOrbit = False
        _isInRange = Nothing
        _map.Invalidate()
    End Sub

    ' picks up changed footprint settings, live
    Public Sub ApplySettings()
        ' While disabled, nothing is done. The new values are still read on the next Enable,
        ' because Enable calls ReadSettings.
        If Not _isEnabled Then Exit Sub
        ' reload the settings and the poll interval
        ReadSettings()
        ' Polling that is already running picks up the new interval here. A later start uses
        ' _refreshSeconds through SetApiPolling.
        _service.SetRefreshSeconds(_refreshSeconds)
        ' Redrawing happens only while a visible marker exists. Otherwise the next
        ' ApplyPosition draws with the new fields anyway.
        If _lastPosition IsNot Nothing AndAlso _marker IsNot Nothing AndAlso
            _marker.IsVisible Then
            _marker.IsLabelShown = _isLabelShown
            UpdateTooltip()
            RebuildFootprint()
            ' the ground track follows the minute settings immediately
            RebuildTrackIfDue(force:=True)
            _map.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Every value is clamped, so a hand-edited or out-of-range setting cannot produce an
    ''' invisible or huge line, or a runaway poll rate.
    ''' </summary>
    Private Sub ReadSettings()
        _isFootprintShown = My.Settings.issShowFootprint
        Dim savedColor As Color = My.Settings.issFootprintColor
        ' The saved color's alpha is dropped. Transparency comes only from the fill and border
        ' opacity settings.
        _footprintColor = Color.FromArgb(savedColor.R, savedColor.G, savedColor.B)
        _fillOpacity = ClampOpacity(My.Settings.issFootprintFillOpacity)
        _borderOpacity = ClampOpacity(My.Settings.issFootprintBorderOpacity)
        ' Line width is kept between 0.5 and 10. For example, a saved 0 becomes 0.5 and a
        ' saved 25 becomes 10.
        _lineWidth = Math.Max(0.5F, Math.Min(10.0F, My.Settings.issFootprintLineWidth))
        _isLabelShown = My.Settings.issShowLabel
        _isTrackShown = My.Settings.issShowTrack
        _trackMinutesBehind = Math.Max(0, Math.Min(180, My.Settings.issTrackMinutesBehind))
        _trackMinutesAhead = Math.Max(0, Math.Min(300, My.Settings.issTrackMinutesAhead))
        _refreshSeconds = Math.Max(2, Math.Min(60, My.Settings.issRefreshSeconds))
    End Sub

    ''' <summary>
    ''' Keeps an opacity between 0 and 1, so that multiplying by 255 later stays inside the
    ''' valid alpha range.
    ''' </summary>
    Private Shared Function ClampOpacity(value As Single) As Single
        Return Math.Max(0.0F, Math.Min(1.0F, value))
    End Function

    ' once a second the manager re-evaluates where the station actually is; as long as a
    ' fresh TLE exists, the orbit model runs the show, and the live position service is
    ' polled as little as possible - only while there is no orbit data to fly on.
    Private Sub OnOrbitTick(sender As Object, e As EventArgs)
        UpdatePositionSource()
    End Sub

    ''' <summary>
    ''' Chooses the position source each second. The orbit is used when it exists, its elements
    ''' are usable now, and propagation succeeds. If any of these fails, live polling is
    ''' switched on instead.
    ''' </summary>
    Private Sub UpdatePositionSource()
        Try
            If Not _isEnabled OrElse _isDisposed Then Exit Sub
            RefreshOrbitModel()
            Dim utcNow As DateTime = DateTime.UtcNow
            Dim calculated As SatellitePoint
            ' TryGetPosition is evaluated last, so it runs only when an orbit exists and its
            ' data is usable at this moment.
            If _orbit IsNot Nothing AndAlso _orbit.Elements.IsUsableAt(utcNow) AndAlso
                _orbit.TryGetPosition(utcNow, calculated) Then
                _isUsingOrbit = True
                SetApiPolling(False)
                ' Fix time and received time are both set to now, so the age timer sees a
                ' fresh position every second while the orbit runs.
                Dim position = New IssPosition(calculated.Latitude, calculated.Longitude,
                    calculated.AltitudeKm, calculated.SpeedKmh, 0, utcNow, utcNow, String.Empty)
                ' Gives source text such as "orbit calculation (orbit data 1.3 days old)",
                ' with one decimal place.
                ApplyPosition(position,
                    "orbit calculation (orbit data " & _orbit.Elements.AgeDays(utcNow).ToString("N1") & " days old)")
            Else
                _isUsingOrbit = False
                SetApiPolling(True)
            End If
        Catch ex As Exception
            ' The exception is only logged. The timer keeps ticking, so the next second tries
            ' again.
            Log("!!IssOverlayManager.UpdatePositionSource: " & ex.Message)
        End Try
    End Sub

    ' rebuilds the orbit model only when the catalog revision actually changed
    Private Sub RefreshOrbitModel()
        ' If the element service returns the same object as before, the existing orbit is
        ' kept. A different instance, or the first one, builds a new SatelliteOrbit.
        Dim stored = If(_elements IsNot Nothing, _elements.GetElements(25544), Nothing)
        If stored Is Nothing Then
            _orbit = Nothing
        ElseIf _orbit Is Nothing OrElse Not Object.ReferenceEquals(_orbit.Elements, stored) Then
            Try
                _orbit = New SatelliteOrbit(stored)
            Catch ex As ArgumentException
                Log("IssOverlayManager: the ISS orbit data cannot be calculated: " & ex.Message)
                _orbit = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called every second with the same wish. Only a change of state starts or stops the
    ''' service, so polling is not restarted on every tick.
    ''' </summary>
    Private Sub SetApiPolling(isWanted As Boolean)
        If isWanted AndAlso Not _isApiPolling Then
            _isApiPolling = True
            _service.StartPolling(_refreshSeconds)
        ElseIf Not isWanted AndAlso _isApiPolling Then
            _isApiPolling = False
            _service.StopPolling()
        End If
    End Sub

    ' the live position service's news, delivered on the UI thread; as long as the orbit data
    ' is fresh it stands by and the calculated position is the one that shows
    Private Sub OnPositionReady(position As IssPosition)
        ' The BeginInvoke below is used only when the map has a handle and is not disposed.
        ' Otherwise the reply is dropped.
        If _isDisposed Then Exit Sub
        Try
            If _map.IsHandleCreated AndAlso Not _map.IsDisposed Then
                _map.BeginInvoke(
                    Sub()
                        ' The source is checked when the callback runs, not when the reply
                        ' arrives. This drops a live position that lost the race to the orbit
                        ' model.
                        If Not _isUsingOrbit Then ApplyPosition(position, "live position service")
                    End Sub)
            End If
        Catch ex As Exception
            Log("IssOverlayManager.OnPositionReady: " & ex.Message)
        End Try
    End Sub

    Private Sub OnServiceStatusMessage(message As String, severity As EventSeverity)
        RaiseEvent StatusMessage(message, severity)
    End Sub

    ''' <summary>
    ''' Both sources end here. This method shows and refreshes the marker, evaluates range
    ''' before the tooltip, rebuilds the footprint every time, and rebuilds the track only when
    ''' due.
    ''' </summary>
    Private Sub ApplyPosition(position As IssPosition, sourceText As String)
        Try
            If Not _isEnabled OrElse _isDisposed Then Exit Sub
            _lastPosition = position
            _sourceText = sourceText
            Dim point As New PointLatLng(position.Latitude, position.Longitude)
            If _marker Is Nothing Then
                _marker = New IssMarker(point)
                _overlay.Markers.Add(_marker)
            Else
                _marker.Position = point
            End If
            ' A new position clears the stale flag and shows the marker again after the age
            ' timer hid it.
            _marker.IsStale = False
            _marker.IsVisible = True
            _marker.IsLabelShown = _isLabelShown
            EvaluateRange()
            UpdateTooltip()
            RebuildFootprint()
            RebuildTrackIfDue(force:=False)
            _map.Invalidate()
        Catch ex As Exception
            Log("!!IssOverlayManager.ApplyPosition: " & ex.Message)
        End Try
    End Sub

    Private Sub DisposeFootprint()
        ' The list is copied so the brushes and pens can be disposed while iterating. The
        ' polygons are then removed together.
        For Each polygon As GMapPolygon In _overlay.Polygons.ToList()
            If polygon.Fill IsNot Nothing Then polygon.Fill.Dispose()
            If polygon.Stroke IsNot Nothing Then polygon.Stroke.Dispose()
        Next
        _overlay.Polygons.Clear()
    End Sub

    ''' <summary>
    ''' The footprint is rebuilt from scratch on every position. Old GDI objects are released
    ''' first, even when nothing new is drawn.
    ''' </summary>
    Private Sub RebuildFootprint()
        DisposeFootprint()
        If Not _isFootprintShown OrElse _lastPosition Is Nothing OrElse _marker Is Nothing OrElse
            Not _marker.IsVisible Then Exit Sub
        Dim radiusKm As Double = _lastPosition.FootprintRadiusKm
        ' A radius of zero or less means no footprint can be drawn, so the old one is left
        ' cleared.
        If radiusKm <= 0 Then Exit Sub
        ' A circle that crosses the antimeridian comes back as several pieces. Each piece
        ' becomes its own polygon with the same style, so the circle does not smear across the
        ' whole map.
        Dim pieces As List(Of List(Of PointLatLng)) = IssGeometry.SplitAtAntimeridian(
            IssGeometry.BuildCircle(_lastPosition.Latitude, _lastPosition.Longitude,
            radiusKm, FootprintPointCount))
        For Each piece In pieces
            Dim polygon As New GMapPolygon(piece, FootprintName)
            ' Fill
            polygon.Fill = New SolidBrush(Color.FromArgb(CInt(_fillOpacity * 255.0F), _footprintColor))
            ' stroke the outside with the saved opacity and thickness
            polygon.Stroke = New Pen(Color.FromArgb(CInt(_borderOpacity * 255.0F), _footprintColor), _lineWidth)
            ' the footprint sits on the map without reacting to the mouse
            polygon.IsHitTestVisible = False
            _overlay.Polygons.Add(polygon)
        Next
    End Sub

    ''' <summary>
    ''' Releases each route's pen before clearing the routes. Routes have no fill to dispose.
    ''' </summary>
    Private Sub DisposeTrack()
        For Each route As GMapRoute In _overlay.Routes.ToList()
            If route.Stroke IsNot Nothing Then route.Stroke.Dispose()
        Next
        _overlay.Routes.Clear()
    End Sub

    ' the ground track is only trustworthy on orbit data - when the live position service is
    ' supplying the marker somewhere between polls, the track would lag and be misleading. It
    ' is also not worth redrawing the track constantly, so the rebuild happens when the
    ' caller forces it (a settings change) or when enough time has passed.
    Private Sub RebuildTrackIfDue(force As Boolean)
        ' Any failed condition removes an existing track. This includes switching to live
        ' polling or the marker being hidden.
        If Not _isTrackShown OrElse Not _isUsingOrbit OrElse _orbit Is Nothing OrElse
            _marker Is Nothing OrElse Not _marker.IsVisible Then
            If _overlay.Routes.Count > 0 Then DisposeTrack()
            Exit Sub
        End If
        Dim utcNow = DateTime.UtcNow
        ' Position updates arrive about once a second, so without force a rebuild happens
        ' about every fifth update.
        If Not force AndAlso (utcNow - _lastTrackBuildUtc).TotalSeconds < TrackRebuildSeconds Then Exit Sub
        _lastTrackBuildUtc = utcNow
        DisposeTrack()
        Dim track As SatelliteGroundTrack = _orbit.BuildGroundTrack(
            utcNow, _trackMinutesBehind, _trackMinutesAhead, 30)
        AddTrackRoutes(track.Behind, isBehind:=True)
        AddTrackRoutes(track.Ahead, isBehind:=False)
    End Sub

    Private Sub AddTrackRoutes(pieces As List(Of List(Of PointLatLng)), isBehind As Boolean)
        For Each piece In pieces
            Dim route As New GMapRoute(piece, TrackName)
            ' The track uses the footprint color and line width, with alpha 110 behind and 230
            ' ahead.
            Dim stroke As New Pen(Color.FromArgb(If(isBehind, TrackBehindAlpha, TrackAheadAlpha),
                _footprintColor), _lineWidth)
            If isBehind Then stroke.DashStyle = DashStyle.Dash
            route.Stroke = stroke
            route.IsHitTestVisible = False
            _overlay.Routes.Add(route)
        Next
    End Sub

    ''' <summary>
    ''' A failing provider is logged and treated as no station. Range, distance and antenna
    ''' lines are then simply left out.
    ''' </summary>
    Private Function GetStationPosition() As PointLatLng?
        Dim provider = Me.StationPositionProvider
        If provider Is Nothing Then Return Nothing
        Try
            Return provider.Invoke()
        Catch ex As Exception
            Log("IssOverlayManager.GetStationPosition: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' "your antenna should point this way" - straightforward help for the ham who wants to
    ' work the ISS with a handheld or a rotor-less base antenna.
    Private Sub AddAntennaDirection(lines As List(Of String), position As IssPosition)
        Dim station = GetStationPosition()
        ' Without a station or a positive altitude, no look angles are calculated and no
        ' antenna lines are added.
        If Not station.HasValue OrElse position.AltitudeKm <= 0 Then Exit Sub
        Dim azimuth As Double
        Dim elevation As Double
        SatelliteGeodesy.LookAngles(station.Value.Lat, station.Value.Lng,
            position.Latitude, position.Longitude, position.AltitudeKm, azimuth, elevation)
        Dim points() As String = {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE",
            "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW"}
        ' Sixteen compass sectors of 22.5° each. For example, 350° gives 15.56 + 0.5, which
        ' floors to 16, and 16 Mod 16 = 0, which is "N".
        Dim point As String = points(CInt(Math.Floor(azimuth / 22.5 + 0.5)) Mod points.Length)
        ' CInt rounds, so 359.6° would become 360. Mod 360 turns that into 0.
        Dim degrees As Integer = CInt(azimuth) Mod 360
        lines.Add("Antenna azimuth: " & degrees & "° true (" & point & ")")
        ' Elevation is still shown when it is negative, with a note that the craft is below
        ' the horizon.
        lines.Add("Antenna elevation: " & Math.Round(elevation).ToString("0") & "°" &
            If(elevation < 0, " (below your horizon)", ""))
    End Sub

    Private Function GetDistanceToStationKm() As Double?
        Dim station = GetStationPosition()
        ' Returns Nothing when either end is unknown. The callers then leave out distance and
        ' range.
        If Not station.HasValue OrElse _lastPosition Is Nothing Then Return Nothing
        Return IssGeometry.DistanceKm(station.Value.Lat, station.Value.Lng,
            _lastPosition.Latitude, _lastPosition.Longitude)
    End Function

    ' compares the distance to the user's station with the footprint radius and raises
    ' RangeChanged when the station enters or leaves the footprint
    Private Sub EvaluateRange()
        Dim distanceKm = GetDistanceToStationKm()
        Dim radiusKm = If(_lastPosition IsNot Nothing, _lastPosition.FootprintRadiusKm, 0)
        ' When distance or radius is missing, _isInRange keeps its old value and no event is
        ' raised.
        If Not distanceKm.HasValue OrElse radiusKm <= 0 Then Exit Sub
        Dim threshold = If(_isInRange.HasValue AndAlso _isInRange.Value,
            radiusKm * RangeLeaveMargin, radiusKm)
        Dim nowInRange As Boolean = distanceKm.Value <= threshold
        If Not _isInRange.HasValue Then
            ' the first measurement - announce arriving, but never announce a departure
            _isInRange = nowInRange
            If nowInRange Then RaiseEvent RangeChanged(True, distanceKm.Value)
        ElseIf _isInRange.Value <> nowInRange Then
            _isInRange = nowInRange
            RaiseEvent RangeChanged(nowInRange, distanceKm.Value)
        End If
    End Sub

    ''' <summary>
    ''' The text is rebuilt entirely on each call. Line order: name, stale note, altitude,
    ''' speed, distance and range, antenna, radio, source, time.
    ''' </summary>
    Private Sub UpdateTooltip()
        If _marker Is Nothing OrElse _lastPosition Is Nothing Then Exit Sub
        Dim position As IssPosition = _lastPosition
        Dim lines As New List(Of String) From {
            "International Space Station"
        }
        If _marker.IsStale Then
            ' Age is counted from ReceivedUtc. For example, a position received 20 s ago shows
            ' "No update for 20 seconds".
            Dim seconds As Integer = CInt((DateTime.UtcNow - position.ReceivedUtc).TotalSeconds)
            lines.Add("No update for " & seconds & " seconds (last known position)")
        End If
        ' Altitude and speed lines appear only when positive. For example, 420 km shows as
        ' "(261 mi)".
        If position.AltitudeKm > 0 Then
            lines.Add("Altitude: " & position.AltitudeKm.ToString("N0") & " km (" &
                (position.AltitudeKm / KilometersPerMile).ToString("N0") & " mi)")
        End If
        If position.VelocityKmh > 0 Then
            lines.Add("Speed: " & position.VelocityKmh.ToString("N0") & " km/h (" &
                (position.VelocityKmh / KilometersPerMile).ToString("N0") & " mph)")
        End If
        Dim distanceKm = GetDistanceToStationKm()
        If distanceKm.HasValue Then
            lines.Add("Distance from you: " & distanceKm.Value.ToString("N0") & " km (" &
                (distanceKm.Value / KilometersPerMile).ToString("N0") & " mi)")
            If position.FootprintRadiusKm > 0 Then
                ' This line uses the plain radius without the leave margin, so it can differ
                ' from IsInRange near the edge.
                lines.Add(If(distanceKm.Value <= position.FootprintRadiusKm,
                    "In range of your station", "Out of range of your station"))
            End If
        End If
        AddAntennaDirection(lines, position)
        lines.Add("APRS digipeater RS0ISS, 145.825 MHz")
        If _sourceText.Length > 0 Then lines.Add("Position from: " & _sourceText)
        ' "T" is the long-time pattern, shown in the user's local time zone.
        lines.Add("Position as of " & position.FixTimeUtc.ToLocalTime().ToString("T"))
        _marker.ToolTipText = String.Join(Environment.NewLine, lines)
    End Sub

    ''' <summary>
    ''' With orbit positions renewed every second, age grows mainly while polling. For example,
    ''' at 20 s the marker is stale, and at 200 s it is hidden. Later ticks exit early because
    ''' the marker is invisible.
    ''' </summary>
    Private Sub OnAgeTimerTick(sender As Object, e As EventArgs)
        Try
            If Not _isEnabled OrElse _marker Is Nothing OrElse _lastPosition Is Nothing OrElse
                Not _marker.IsVisible Then Exit Sub
            Dim ageSeconds As Double = (DateTime.UtcNow - _lastPosition.ReceivedUtc).TotalSeconds
            If ageSeconds > HideAfterSeconds Then
                _marker.IsVisible = False
                DisposeFootprint()
                DisposeTrack()
                _map.Invalidate()
            ElseIf ageSeconds > StaleAfterSeconds Then
                ' The stale branch runs on every tick between 15 and 180 seconds, so the
                ' tooltip's seconds count keeps rising.
                _marker.IsStale = True
                UpdateTooltip()
                _map.Invalidate()
            End If
        Catch ex As Exception
            Log("IssOverlayManager.OnAgeTimerTick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the marker from the overlay before disposing it. The next ApplyPosition then
    ''' creates a fresh one.
    ''' </summary>
    Private Sub DisposeMarker()
        If _marker Is Nothing Then Exit Sub
        _overlay.Markers.Remove(_marker)
        _marker.Dispose()
        _marker = Nothing
    End Sub

    ''' <summary>
    ''' Disable runs first to release the drawing objects and stop polling. After that, the
    ''' timers and the service are released for good.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Exit Sub
        Disable()
        _isDisposed = True
        RemoveHandler _ageTimer.Tick, AddressOf OnAgeTimerTick
        RemoveHandler _orbitTimer.Tick, AddressOf OnOrbitTick
        _ageTimer.Dispose()
        _orbitTimer.Dispose()
        _service.Dispose()
    End Sub

End Class
