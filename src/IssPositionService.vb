''' <summary>
''' Geometry for the circle of the Earth the International Space Station
''' can see: the ground distance between two points, and the circle a
''' given distance around a point. Pure math with no rendering code.
''' </summary>
Friend NotInheritable Class IssGeometry

    ''' <summary>The radius of the Earth, in km.</summary>
    Friend Const EarthRadiusKm As Double = 6371.0088

    '''
    ''' The Mercator projection GMap.NET uses cannot draw the poles, so
    ''' circle points are kept within this latitude.
    '''
    Private Const MaximumMapLatitude As Double = 85.0

    ''' <summary>
    ''' Private, so the class is never instantiated; every member is Shared and is called
    ''' through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' How far, in km, a viewer at the given height can see over the
    ''' horizon, along the ground. Zero when the viewer is at or below
    ''' ground level.
    ''' </summary>
    Friend Shared Function HorizonRadiusKm(ByVal altitudeKm As Double) As Double
        ' Guards the Acos below: at zero altitude the angle would be 0 anyway, and below
        ' ground the ratio would exceed 1 and Acos would return NaN.
        If altitudeKm <= 0.0 Then Return 0.0
        ' Acos(R / (R + h)) is the angle at the Earth's center between the viewer and the
        ' horizon point, and multiplying by R turns it into a ground distance. For 420 km:
        ' 6371.0088 / 6791.0088 is about 0.9382, Acos gives about 0.3535 rad, and times R that
        ' is about 2250 km.
        Return EarthRadiusKm * Math.Acos(EarthRadiusKm / (EarthRadiusKm + altitudeKm))
    End Function

    ''' <summary>
    ''' The distance between two points on the surface of the Earth, in km,
    ''' by the haversine formula on a spherical Earth.
    ''' </summary>
    Friend Shared Function DistanceKm(ByVal latitude1 As Double, ByVal longitude1 As Double,
                                      ByVal latitude2 As Double, ByVal longitude2 As Double) As Double
        ' Only the latitudes are converted on their own, because their cosines are needed; the
        ' longitudes only enter as a difference.
        Dim lat1 As Double = ToRadians(latitude1)
        Dim lat2 As Double = ToRadians(latitude2)
        Dim deltaLatitude As Double = lat2 - lat1
        Dim deltaLongitude As Double = ToRadians(longitude2 - longitude1)
        ' a is the haversine of the central angle: the squared sine of half the latitude
        ' difference, plus both latitude cosines times the squared sine of half the longitude
        ' difference. A longitude difference of 360 gives a sine of about 0, so points on
        ' either side of the antimeridian still come out close.
        Dim a As Double = (Math.Pow(Math.Sin(deltaLatitude / 2.0), 2.0) +
            (Math.Cos(lat1) * Math.Cos(lat2) * Math.Pow(Math.Sin(deltaLongitude / 2.0), 2.0)))
        ' Rounding can push Sqrt(a) a hair above 1, and Asin would then return NaN, so Min
        ' clamps it. Two points on the equator one degree apart give 2R times Asin(Sin 0.5
        ' degrees), about 111.2 km.
        Return 2.0 * EarthRadiusKm * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
    End Function

    ''' <summary>
    ''' The circle of points, radiusKm around the center, as latitudes and
    ''' longitudes spaced evenly by bearing from the center, with at least
    ''' three points. Latitudes are clamped to what the map can draw.
    ''' </summary>
    Friend Shared Function BuildCircle(ByVal centerLatitude As Double, ByVal centerLongitude As Double,
                                       ByVal radiusKm As Double, ByVal pointCount As Integer) As List(Of GMap.NET.PointLatLng)
        ' A pointCount below three, including zero or negative, is raised to three here, in
        ' the loop and in the bearing step, because fewer points enclose no area; the list is
        ' pre-sized to that count.
        Dim points As New List(Of GMap.NET.PointLatLng)(Math.Max(3, pointCount))
        ' The radius as an angle at the Earth's center, in radians: 2250 km / 6371.0088 km is
        ' about 0.353 rad, or about 20.2 degrees.
        Dim angular As Double = radiusKm / EarthRadiusKm
        Dim centerLatitudeRadians As Double = ToRadians(centerLatitude)
        Dim centerLongitudeRadians As Double = ToRadians(centerLongitude)

        For indexStep As Integer = 0 To Math.Max(3, pointCount) - 1
            ' Bearings run clockwise from north in equal steps, starting at 0 and stopping one
            ' step short of 2π, so the first point is not repeated at the end.
            Dim bearing As Double = (2.0 * Math.PI * indexStep) / Math.Max(3, pointCount)
            ' The destination-point formula on a sphere gives the latitude reached by going
            ' the angular distance from the center along this bearing.
            Dim latitude As Double = Math.Asin(Math.Sin(centerLatitudeRadians) * Math.Cos(angular) +
                    (Math.Cos(centerLatitudeRadians) * Math.Sin(angular) * Math.Cos(bearing)))
            ' The longitude is the center's plus the Atan2 offset, with no wrapping, so a
            ' circle near the antimeridian can hold values beyond ±180. For center (0, 0) and
            ' 0.353 rad, bearing 0 gives (20.2, 0) and bearing π/2 gives (0, 20.2).
            Dim longitude As Double = centerLongitudeRadians + Math.Atan2(
                    Math.Sin(bearing) * Math.Sin(angular) * Math.Cos(centerLatitudeRadians),
                    Math.Cos(angular) - (Math.Sin(centerLatitudeRadians) * Math.Sin(latitude)))
            ' Only the latitude is clamped. A circle reaching past a pole is flattened onto
            ' the 85-degree line rather than dropped.
            points.Add(New GMap.NET.PointLatLng(Math.Max(-MaximumMapLatitude, Math.Min(MaximumMapLatitude, ToDegrees(latitude))),
                                                ToDegrees(longitude)))
        Next

        ' The ring is open, with no copy of the first point at the end; ClipLongitude closes
        ' it by pairing the first point with the last.
        Return points
    End Function

    ''' <summary>
    ''' The circle again, for drawing. A ring that crosses the antimeridian
    ''' must not be drawn as one long loop across the map, so the ring is
    ''' shifted by -360, 0 and +360 degrees and each copy is clipped to the
    ''' visible longitudes -180 to 180. Every clipped piece with at least
    ''' three points is returned.
    ''' </summary>
    Friend Shared Function SplitAtAntimeridian(ByVal points As List(Of GMap.NET.PointLatLng)) As List(Of List(Of GMap.NET.PointLatLng))
        Dim pieces As New List(Of List(Of GMap.NET.PointLatLng))
        ' A null list, or one with fewer than three points, gives an empty list rather than an
        ' exception.
        If points Is Nothing OrElse points.Count < 3 Then Return pieces

        ' A ring running past 180 shows in the 0 copy up to 180 and in the -360 copy from -180
        ' on; a ring past -180 needs the +360 copy in the same way. For a ring spanning 155 to
        ' 195, the 0 copy clips to 155 through 180, and the -360 copy (-205 to -165) clips to
        ' -180 through -165. The +360 copy lies wholly outside and is dropped.
        For Each offset As Double In {-360.0, 0.0, 360.0}
            Dim shifted As New List(Of GMap.NET.PointLatLng)(points.Count)
            For Each point As GMap.NET.PointLatLng In points
                shifted.Add(New GMap.NET.PointLatLng(point.Lat, point.Lng + offset))
            Next

            ' The clip works against one vertical line at a time: first it keeps everything at
            ' or east of -180, then everything in that result at or west of 180.
            Dim piece As List(Of GMap.NET.PointLatLng) = ClipLongitude(ClipLongitude(shifted, -180.0, keepGreater:=True),
                                                                       180.0, keepGreater:=False)
            ' A copy lying wholly outside comes back empty, and a sliver of fewer than three
            ' points cannot be filled, so only real areas are returned.
            If piece.Count >= 3 Then pieces.Add(piece)
        Next

        Return pieces
    End Function

    '''
    ''' The part of the ring on one side of a longitude, keeping the
    ''' points already on that side and adding a point where an edge
    ''' crosses the bound.
    '''
    Private Shared Function ClipLongitude(ByVal points As List(Of GMap.NET.PointLatLng), ByVal bound As Double,
                                          ByVal keepGreater As Boolean) As List(Of GMap.NET.PointLatLng)
        ' The closed ring is clipped against one vertical line by testing each edge, from the
        ' previous point to the current one; the output is again a closed ring in the same
        ' order.
        Dim clipped As New List(Of GMap.NET.PointLatLng)
        ' An empty ring stays empty; without this check the Mod below would divide by zero.
        If points.Count = 0 Then Return clipped

        For indexStep As Integer = 0 To points.Count - 1
            Dim current As GMap.NET.PointLatLng = points(indexStep)
            ' For the first point, the previous point is the last one, so the closing edge of
            ' the ring is clipped too.
            Dim previous As GMap.NET.PointLatLng = points((indexStep + points.Count - 1) Mod points.Count)
            ' A point exactly on the bound counts as inside for either side, so a point at 180
            ' survives both clips.
            Dim currentIsInside As Boolean = If(keepGreater, current.Lng >= bound, current.Lng <= bound)
            Dim previousIsInside As Boolean = If(keepGreater, previous.Lng >= bound, previous.Lng <= bound)

            ' There are four cases per edge. Inside to inside keeps the current point; outside
            ' to inside adds the crossing and then the current point; inside to outside adds
            ' only the crossing; outside to outside adds nothing.
            If currentIsInside Then
                If Not previousIsInside Then clipped.Add(CrossingPoint(previous, current, bound))
                clipped.Add(current)
            ElseIf previousIsInside Then
                clipped.Add(CrossingPoint(previous, current, bound))
            End If
        Next

        Return clipped
    End Function

    ''' <summary>
    ''' Where the edge from a to b crosses the given longitude, assuming
    ''' they sit on opposite sides of it.
    ''' </summary>
    Private Shared Function CrossingPoint(ByVal a As GMap.NET.PointLatLng, ByVal b As GMap.NET.PointLatLng,
                                          ByVal bound As Double) As GMap.NET.PointLatLng
        ' Linear interpolation in degrees finds the fraction of the way from a to b at which
        ' the longitude reaches the bound. From (10, 170) to (20, 190) at 180 the fraction is
        ' 0.5, so the point is (15, 180). One point is inside and the other outside, so their
        ' longitudes differ and the divisor is not zero.
        Dim fraction As Double = (bound - a.Lng) / (b.Lng - a.Lng)
        ' The longitude is set to the bound itself rather than computed, so the piece's edge
        ' lies exactly on the line.
        Return New GMap.NET.PointLatLng(a.Lat + fraction * (b.Lat - a.Lat), bound)
    End Function

    ''' <summary>
    ''' 180 degrees becomes π.
    ''' </summary>
    Private Shared Function ToRadians(ByVal degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' The inverse of ToRadians: π becomes 180.
    ''' </summary>
    Private Shared Function ToDegrees(ByVal radians As Double) As Double
        Return radians * 180.0 / Math.PI
    End Function

End Class

''' <summary>
''' Fetches the current International Space Station position from
''' wheretheiss.at on a background timer. The service is free and asks
''' for no key, but it limits how fast it is asked. A tick every half
''' second asks only when a new position is due and no request is still
''' out; the next request is due one refresh time after the last
''' successful one began. Failures are reported once and backed off, up
''' to a minute apart, until a reply is back again. Stopping discards any
''' reply still in the air. Results are in the kilometers and kilometers
''' per hour the service gives them in.
''' </summary>
Public NotInheritable Class IssPositionService
    Implements IDisposable

    Private Const SourceName As String = "wheretheiss.at"

    ''' <summary>The wheretheiss.at position endpoint for the ISS, by NORAD ID.</summary>
    Private Const PositionUrl As String = "https://api.wheretheiss.at/v1/satellites/25544"

    ''' <summary>The shortest refresh time, in seconds, the setting is kept to.</summary>
    Public Const MinimumRefreshSeconds As Integer = 2

    ''' <summary>The longest refresh time, in seconds, the setting is kept to.</summary>
    Public Const MaximumRefreshSeconds As Integer = 60

    ''' <summary>
    ''' How often the timer checks whether a request is due; a due time is acted on within half
    ''' a second of it.
    ''' </summary>
    Private Const TickIntervalMs As Integer = 500
    ''' <summary>
    ''' Passed with every request to AdsbHttp.GetString. The hung-request check at
    ''' StuckAfterSeconds is a separate and longer limit that this class keeps itself.
    ''' </summary>
    Private Const RequestTimeoutMs As Integer = 8000

    '''
    ''' A request still out after this many seconds is treated as hung.
    '''
    Private Const StuckAfterSeconds As Integer = 30

    '''
    ''' Each wait between tries doubles from the refresh time, up to a cap.
    '''
    Private Const MaximumBackoffSeconds As Integer = 60
    ''' <summary>
    ''' The least wait after a 429 reply, however short the doubled backoff would be.
    ''' </summary>
    Private Const RateLimitedBackoffSeconds As Integer = 30
    ''' <summary>
    ''' Caps the exponent, so Math.Pow is at most 64 times the refresh time before the 60-second
    ''' cap is applied.
    ''' </summary>
    Private Const MaximumBackoffDoublings As Integer = 6

    '''
    ''' The HTTP status a service gives when it is rate limiting.
    '''
    Private Const TooManyRequestsStatusCode As Integer = 429

    ''' <summary>The latest ISS position known.</summary>
    Public Event PositionReady(ByVal position As IssPosition)

    ''' <summary>Something the user should be told: the position is unavailable, or available again.</summary>
    Public Event StatusMessage(ByVal message As String, ByVal severity As EventSeverity)

    ''' <summary>
    ''' Guards every field below except _isBusy, which is changed through Interlocked. Timer
    ''' ticks arrive on thread-pool threads while the Public members may be called from any
    ''' other thread.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Private _timer As System.Threading.Timer
    ''' <summary>
    ''' Kept until StartPolling sets it; SetRefreshSeconds can also change it while polling is
    ''' stopped.
    ''' </summary>
    Private _refreshSeconds As Integer = MinimumRefreshSeconds

    '''
    ''' The moment the next request is due, or min value to mean now. It
    ''' is pushed forward after each reply or failure.
    '''
    Private _nextDueUtc As Date = Date.MinValue

    '''
    ''' The moment the current request was started, or min value, for
    ''' spotting one that is never going to come back.
    '''
    Private _busyStartUtc As Date = Date.MinValue

    '''
    ''' One request in the air at a time; a flag, not a lock, so that a
    ''' slow network never holds up the program.
    '''
    Private _isBusy As Integer

    '''
    ''' Bumped on start, stop and when a request is given up as hung, so
    ''' that a late reply from an earlier round is ignored.
    '''
    Private _generation As Integer

    ''' <summary>
    ''' The number of failures since the last success; it drives the backoff exponent and
    ''' IsFailing.
    ''' </summary>
    Private _consecutiveFailures As Integer
    ''' <summary>
    ''' Set once the outage warning has been raised. This keeps it to one warning per outage,
    ''' and the recovery message is raised only after a warning.
    ''' </summary>
    Private _isFailureReported As Boolean
    ''' <summary>
    ''' The start time of the first failed request of the current outage, used to state how long
    ''' the outage lasted.
    ''' </summary>
    Private _firstFailureUtc As Date = Date.MinValue
    Private _lastSuccessUtc As Date = Date.MinValue
    Private _isRunning As Boolean
    Private _isDisposed As Boolean

    ''' <summary>The time of the latest successful reply, or min value for never.</summary>
    Public ReadOnly Property LastSuccessUtc As Date
        Get
            ' Read under _lock because HandleSuccess writes it from a timer thread.
            SyncLock _lock
                Return _lastSuccessUtc
            End SyncLock
        End Get
    End Property

    ''' <summary>Whether the latest requests for the position are failing.</summary>
    Public ReadOnly Property IsFailing As Boolean
        Get
            ' True from the first failed request until the next success.
            SyncLock _lock
                Return _consecutiveFailures > 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Begin asking for the station's position with the given refresh
    ''' time. A call while polling is already running is ignored.
    ''' </summary>
    Public Sub StartPolling(ByVal refreshSeconds As Integer)
        SyncLock _lock
            ' After Dispose, or while polling is already running, the call returns without
            ' storing the new refresh time or changing any state.
            If _isDisposed OrElse _isRunning Then Return

            _isRunning = True
            _refreshSeconds = ClampRefreshSeconds(refreshSeconds)
            ' MinValue makes the first tick due at once.
            _nextDueUtc = Date.MinValue
            _consecutiveFailures = 0
            _isFailureReported = False
            _firstFailureUtc = Date.MinValue
            ' Outage and success state is cleared, so messages and LastSuccessUtc reflect only
            ' this run.
            _lastSuccessUtc = Date.MinValue
            ' A new generation means any reply still out from an earlier run arrives stale,
            ' and HandleSuccess and HandleFailure drop it.
            _generation += 1
            ' Cleared here because a request from an earlier run may have left the flag set;
            ' that request's own Finally no longer clears it once the generation differs.
            _isBusy = 0
            _busyStartUtc = Date.MinValue

            ' A due time of 0 fires the first tick at once, and then every TickIntervalMs on a
            ' thread-pool thread. A tick can start while an earlier one is still waiting on
            ' the network, and the _isBusy flag is what keeps them apart.
            _timer = New System.Threading.Timer(AddressOf OnTick, Nothing, 0, TickIntervalMs)
        End SyncLock
    End Sub

    ''' <summary>Stop asking for the station's position and ignore any reply still in the air.</summary>
    Public Sub StopPolling()
        Dim timerToDispose As System.Threading.Timer

        SyncLock _lock
            ' The flag is cleared and the generation bumped under the lock, so a tick already
            ' running sees the change: its reply fails the generation or _isRunning check and
            ' is discarded.
            _isRunning = False
            _generation += 1
            timerToDispose = _timer
            _timer = Nothing
        End SyncLock

        ' The timer is disposed outside the lock. A tick that has already started may still
        ' run to its end, but it changes nothing because the generation has moved on. A second
        ' StopPolling finds Nothing here and only bumps the generation.
        timerToDispose?.Dispose()
    End Sub

    ''' <summary>
    ''' Change the time between position requests; it applies from the
    ''' next successful reply. The value is kept between 2 and 60 seconds.
    ''' </summary>
    Public Sub SetRefreshSeconds(ByVal refreshSeconds As Integer)
        ' Only the stored value changes; the pending due time is not moved, so the new time
        ' first counts from the next success or failure.
        SyncLock _lock
            _refreshSeconds = ClampRefreshSeconds(refreshSeconds)
        End SyncLock
    End Sub

    ''' <summary>Stop asking and release the timer.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            ' A second call returns here, so StopPolling runs only once through Dispose.
            If _isDisposed Then Return
            _isDisposed = True
        End SyncLock

        ' With _isDisposed set, StartPolling and OnTick both return early from now on.
        StopPolling()
    End Sub

    Private Shared Function ClampRefreshSeconds(ByVal refreshSeconds As Integer) As Integer
        ' Zero or a negative value becomes 2, 600 becomes 60, and 15 stays 15.
        Return Math.Max(MinimumRefreshSeconds, Math.Min(MaximumRefreshSeconds, refreshSeconds))
    End Function

    '''
    ''' Ask for a position if one is due and no request is still out.
    ''' The time of the next request is set when the reply comes back,
    ''' so that a slow network never queues requests up behind it.
    '''
    Private Sub OnTick(ByVal state As Object)
        Dim generation As Integer

        SyncLock _lock
            If _isDisposed OrElse Not _isRunning Then Return
            ' Captured so that this tick's request can be told apart from one in a later run,
            ' or from a replacement started after a hang.
            generation = _generation
        End SyncLock

        ' Only one request is in the air at a time. While one is, check
        ' whether it has hung.
        If System.Threading.Interlocked.CompareExchange(_isBusy, 1, 0) <> 0 Then
            ' Another tick owns the flag, so this tick only checks whether that request has
            ' run past StuckAfterSeconds, and never starts a second one.
            CheckForHungRequest(generation)
            Return
        End If

        Try
            Dim startUtc As Date = Date.UtcNow

            SyncLock _lock
                ' Too early, or stopped or restarted since this tick began.
                If startUtc < _nextDueUtc OrElse generation <> _generation Then Return
                ' Recorded before the request so that CheckForHungRequest on later ticks can
                ' time it.
                _busyStartUtc = startUtc
            End SyncLock

            ' Blocks this thread-pool thread until the reply comes or the request fails.
            ' Success and failure are both handled inside, and each sets the next due time.
            FetchPosition(generation, startUtc)

        Catch exception As Exception
            ' Catches whatever escapes FetchPosition, so that no exception goes unhandled on
            ' the thread-pool thread, where it would end the process.
            Functions.Log("IssPositionService.OnTick: unexpected error: " & exception.Message)
        Finally
            SyncLock _lock
                ' Only the owner of the current generation clears the flag. If this request
                ' was given up as hung, CheckForHungRequest has already cleared it, and a
                ' newer request may now hold it.
                If generation = _generation Then
                    _busyStartUtc = Date.MinValue
                    System.Threading.Interlocked.Exchange(_isBusy, 0)
                End If
            End SyncLock
        End Try
    End Sub

    Private Sub CheckForHungRequest(ByVal generation As Integer)
        Dim newGeneration As Integer

        SyncLock _lock
            ' There is nothing to time when no request has started, or when the request
            ' belongs to an earlier generation.
            If _busyStartUtc = Date.MinValue OrElse generation <> _generation Then Return
            ' For example, a request started at time t is given up on the first tick at or
            ' after t plus 30 seconds.
            If (Date.UtcNow - _busyStartUtc).TotalSeconds < StuckAfterSeconds Then Return

            ' Bumping the generation orphans the hung request. When it finally returns, its
            ' result is dropped and its Finally leaves _isBusy alone.
            _generation += 1
            newGeneration = _generation
            _busyStartUtc = Date.MinValue
            ' Freed so that the next due tick can start a fresh request while the hung one is
            ' still blocked.
            System.Threading.Interlocked.Exchange(_isBusy, 0)
        End SyncLock

        ' Counted as an ordinary failure under the new generation, so it backs off and reports
        ' like any other; the backoff counts from now, not from when the hung request began.
        HandleFailure("the request did not finish in time", 0, newGeneration, Date.UtcNow)
    End Sub

    '''
    ''' Get and read the position. A failed request or an answer that
    ''' cannot be read as a valid position is a failure.
    '''
    Private Sub FetchPosition(ByVal generation As Integer, ByVal startUtc As Date)
        Try
            ' The receive time is taken after GetString returns, so it includes the network
            ' delay and is always later than startUtc.
            Dim position As IssPosition = ParsePosition(AdsbHttp.GetString(PositionUrl, RequestTimeoutMs, Nothing), Date.UtcNow)
            HandleSuccess(position, generation, startUtc)
        Catch exception As AdsbHttpException
            ' The status code is kept so that a 429 reply can lengthen the backoff.
            HandleFailure(exception.Message, exception.StatusCode, generation, startUtc)
        Catch exception As Exception
            ' Any other error counts with status 0. That includes a FormatException from
            ' ParsePosition, a JSON parse error, and an exception thrown by an event handler
            ' while HandleSuccess runs.
            HandleFailure(exception.Message, 0, generation, startUtc)
        End Try
    End Sub

    ''' <summary>
    ''' Read a position reply into an IssPosition. A reply without a valid
    ''' latitude and longitude is rejected with a FormatException.
    ''' </summary>
    Private Shared Function ParsePosition(ByVal json As String, ByVal receivedUtc As Date) As IssPosition
        ' Text that is not a JSON object makes Parse throw, and FetchPosition counts that as a
        ' failure.
        Dim response As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(json)

        ' Value(Of Double?) gives Nothing when the property is missing or null, and the check
        ' below turns that into a FormatException.
        Dim latitude As Double? = response.Value(Of Double?)("latitude")
        Dim longitudeNullable As Double? = response.Value(Of Double?)("longitude")
        If Not latitude.HasValue OrElse Not longitudeNullable.HasValue Then
            Throw New FormatException("the answer had no position")
        End If
        ' NaN passes the HasValue check, so it is tested separately; a latitude beyond ±90 is
        ' refused rather than clamped.
        If Double.IsNaN(latitude.Value) OrElse Double.IsNaN(longitudeNullable.Value) OrElse
                Math.Abs(latitude.Value) > 90.0 Then
            Throw New FormatException("the answer had an impossible position")
        End If

        Dim longitude As Double = longitudeNullable.Value
        ' One wrap handles a 0 to 360 style longitude, so 190 becomes -170. A value still
        ' outside ±180 after that, such as 600 (which becomes 240) or -200, is refused.
        If longitude > 180.0 Then longitude -= 360.0
        If longitude < -180.0 OrElse longitude > 180.0 Then
            Throw New FormatException("the answer had an impossible position")
        End If

        '''
        ''' When the fix was taken, if the reply gives it; otherwise when
        ''' the reply arrived.
        '''
        Dim whenUtc As Date = receivedUtc
        Dim timestamp As Long? = response.Value(Of Long?)("timestamp")
        ' A zero or negative timestamp is treated as absent.
        If timestamp.HasValue AndAlso timestamp.Value > 0 Then
            Try
                ' The timestamp is read as Unix seconds. A value too large for DateTimeOffset
                ' throws ArgumentOutOfRangeException and falls back to the receive time.
                whenUtc = DateTimeOffset.FromUnixTimeSeconds(timestamp.Value).UtcDateTime
            Catch exception As ArgumentOutOfRangeException
                whenUtc = receivedUtc
            End Try
        End If

        '''
        ''' Altitude, speed and footprint are only shown and used for
        ''' geometry: a missing or negative one is read as zero rather than
        ''' a reason to throw the position away.
        '''
        Return New IssPosition(latitude.Value, longitude,
                               Math.Max(0.0, response.Value(Of Double?)("altitude").GetValueOrDefault(0.0)),
                               Math.Max(0.0, response.Value(Of Double?)("velocity").GetValueOrDefault(0.0)),
                               Math.Max(0.0, response.Value(Of Double?)("footprint").GetValueOrDefault(0.0)),
                               whenUtc, receivedUtc,
                               response.Value(Of String)("visibility"))
    End Function

    Private Sub HandleSuccess(ByVal position As IssPosition, ByVal generation As Integer, ByVal startUtc As Date)
        ' The message is built under the lock and raised after the lock is released, so event
        ' handlers never run while _lock is held.
        Dim statusMessage As String = Nothing

        SyncLock _lock
            ' A reply from an earlier generation, or one arriving after StopPolling, is
            ' dropped without an event and without touching any state.
            If generation <> _generation OrElse Not _isRunning Then Return

            ' A recovery message is sent only if a warning was sent earlier. For an outage
            ' whose first failure began 200 seconds ago, it reads "(it was unavailable for 3
            ' minutes)".
            If _isFailureReported Then
                statusMessage = "The ISS position from wheretheiss.at is available again" &
                    If(_firstFailureUtc <> Date.MinValue,
                       " (it was unavailable for " & FormatDuration(Date.UtcNow - _firstFailureUtc) & ")", String.Empty) &
                    "."
            End If

            _consecutiveFailures = 0
            _isFailureReported = False
            _firstFailureUtc = Date.MinValue
            ' This records the current time, not the fix time carried in the position.
            _lastSuccessUtc = Date.UtcNow

            '''
            ''' The next request is due one full refresh time after this
            ''' one began.
            '''
            _nextDueUtc = startUtc.AddSeconds(_refreshSeconds)
        End SyncLock

        ' Both events are raised on the timer's thread-pool thread, with the status first so
        ' that a recovery notice comes before the fresh position. A handler that touches
        ' Windows Forms controls has to marshal to the UI thread itself.
        If statusMessage IsNot Nothing Then RaiseEvent StatusMessage(statusMessage, EventSeverity.Info)

        RaiseEvent PositionReady(position)
    End Sub

    Private Sub HandleFailure(ByVal reason As String, ByVal statusCode As Integer, ByVal generation As Integer, ByVal startUtc As Date)
        Dim statusMessage As String = Nothing
        Dim failureCount As Integer

        SyncLock _lock
            ' The same stale-generation guard as in HandleSuccess.
            If generation <> _generation OrElse Not _isRunning Then Return

            _consecutiveFailures += 1
            failureCount = _consecutiveFailures
            If _consecutiveFailures = 1 Then _firstFailureUtc = startUtc
            ' The wait doubles from the refresh time with each failure in a row. With a
            ' 5-second refresh, one failure waits 10 s, two wait 20 s, three wait 40 s, and
            ' from four on the 60-second cap holds. With the 2-second minimum, the waits are
            ' 4, 8, 16, 32 and then 60 seconds.
            Dim backoffSeconds As Double = Math.Min(MaximumBackoffSeconds,
                                                    _refreshSeconds * Math.Pow(2.0, Math.Min(_consecutiveFailures, MaximumBackoffDoublings)))
            '''
            ''' When the service reports rate limiting, wait at least the
            ''' rate-limited backoff time.
            '''
            If statusCode = TooManyRequestsStatusCode Then backoffSeconds = Math.Max(backoffSeconds, RateLimitedBackoffSeconds)
            ' The wait counts from when the failed request began, so a slow failure uses up
            ' part of it. If the due time is already past, the next tick asks at once.
            _nextDueUtc = startUtc.AddSeconds(backoffSeconds)

            ' Only the first failure of an outage raises a warning; later failures are only
            ' logged.
            If Not _isFailureReported Then
                _isFailureReported = True
                statusMessage = "The ISS position from wheretheiss.at could not be fetched: " & reason & ". PinPoint APRS will keep trying automatically."
                If statusCode = TooManyRequestsStatusCode Then statusMessage &= " (Too many requests: the service is limiting you. PinPoint is slowing down.)"
            End If
        End SyncLock

        ' Every failure is logged, outside the lock, with the running count.
        Functions.Log("IssPositionService: wheretheiss.at failed (" & CStr(failureCount) &
                      " in a row): " & reason)

        If statusMessage IsNot Nothing Then RaiseEvent StatusMessage(statusMessage, EventSeverity.Warning)
    End Sub

    '''
    ''' Plain words for the length of an outage, rounded to seconds,
    ''' minutes or hours and minutes.
    '''
    Private Shared Function FormatDuration(ByVal duration As TimeSpan) As String
        ' A negative duration becomes 0, and fractions round to the nearest second.
        Dim wholeSeconds As Integer = CInt(Math.Max(0.0, Math.Round(duration.TotalSeconds)))
        ' Up to 89 seconds the duration is shown in seconds, so 1 gives "1 second" and 45
        ' gives "45 seconds".
        If wholeSeconds < 90 Then
            Return CStr(wholeSeconds) & If(wholeSeconds = 1, " second", " seconds")
        End If

        ' From 90 seconds on, the duration is rounded to whole minutes. Math.Round rounds
        ' halves to even, so 150 s gives 2 minutes and 200 s gives 3. The smallest result here
        ' is 2, so "minutes" is always plural.
        Dim wholeMinutes As Integer = CInt(Math.Round(wholeSeconds / 60.0))
        If wholeMinutes < 60 Then
            Return CStr(wholeMinutes) & " minutes"
        End If

        ' From 60 minutes on, hours and minutes are shown. 3599 s rounds to 60 minutes and
        ' reads "1 hour", 5400 s reads "1 hour 30 minutes", and 7260 s reads "2 hours 1
        ' minute".
        Dim wholeHours As Integer = wholeMinutes \ 60
        Dim remainingMinutes As Integer = wholeMinutes Mod 60

        Return CStr(wholeHours) & If(wholeHours = 1, " hour", " hours") &
            If(remainingMinutes > 0,
               " " & CStr(remainingMinutes) & If(remainingMinutes = 1, " minute", " minutes"), String.Empty)
    End Function

End Class

''' <summary>
''' The map marker for the International Space Station at its latest
''' known position: a small drawing of the station (the truss, four solar
''' arrays, the modules and the central node) with an optional "ISS"
''' label beside it. The drawing is greyed when the position is stale.
''' </summary>
Public NotInheritable Class IssMarker
    Inherits GMap.NET.WindowsForms.GMapMarker

    ''' The width and height of the marker's hit area, in pixels.
    Private Const HitSize As Integer = 48

    '''
    ''' The Tag that identifies this marker among the map's markers.
    '''
    Public Const TagValue As String = "iss"

    '''
    ''' The text of the label drawn beside the station.
    '''
    Private Const LabelText As String = "ISS"

    '''
    ''' The station shapes are laid out in small units and drawn scaled up
    ''' by this factor around the marker's center.
    '''
    Private Const StationScale As Single = 1.3F

    '''
    ''' The gap, in pixels, between the station drawing and the label.
    '''
    Private Const LabelGap As Single = 4.0F

    '''
    ''' The truss: the long spine through the middle of the station.
    '''
    Private Const TrussHalfLength As Single = 15.0F
    Private Const TrussHalfThickness As Single = 1.5F

    '''
    ''' The solar arrays crossing the truss, two on each side.
    '''
    Private Const ArrayHalfWidth As Single = 2.0F
    Private Const ArrayHalfHeight As Single = 9.0F

    '''
    ''' The pressurized modules, drawn as one block across the middle.
    '''
    Private Const ModuleHalfWidth As Single = 2.0F
    Private Const ModuleHalfHeight As Single = 7.0F

    '''
    ''' The central node the truss passes through.
    '''
    Private Const NodeHalfWidth As Single = 5.0F
    Private Const NodeHalfHeight As Single = 1.5F

    ''' <summary>
    ''' The drawing objects are made once in the constructor and reused on every render. Each
    ''' normal one has a grey stale twin, which DrawStationShapes picks by IsStale, and all of
    ''' them are released in Dispose.
    ''' </summary>
    Private ReadOnly _outlinePen As System.Drawing.Pen
    Private ReadOnly _outlineStalePen As System.Drawing.Pen
    Private ReadOnly _panelBrush As System.Drawing.SolidBrush
    Private ReadOnly _panelStaleBrush As System.Drawing.SolidBrush
    Private ReadOnly _bodyBrush As System.Drawing.SolidBrush
    Private ReadOnly _bodyStaleBrush As System.Drawing.SolidBrush
    Private ReadOnly _labelFont As System.Drawing.Font
    Private ReadOnly _labelBrush As System.Drawing.SolidBrush
    Private ReadOnly _labelHaloBrush As System.Drawing.SolidBrush

    '''
    ''' The x of the center of each solar array, two on each side of the
    ''' middle, in the order they are drawn.
    '''
    Private Shared ReadOnly ArrayCentersX() As Single = {-13.5F, -8.5F, 8.5F, 13.5F}

    '''
    ''' Whether the position is out of date; the station is then drawn in
    ''' grey.
    '''
    Public Property IsStale As Boolean

    '''
    ''' Whether the "ISS" label is drawn beside the station.
    '''
    Public Property IsLabelShown As Boolean = True

    '''
    ''' Creates the marker at the station's position.
    '''
    Public Sub New(ByVal position As GMap.NET.PointLatLng)
        MyBase.New(position)
        ' Round joins soften the corners where outline segments meet. The pen width is scaled
        ' along with the drawing, so outlines come out 1.3 pixels wide.
        _outlinePen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(255, 25, 25, 30), 1.0F) With {.LineJoin = System.Drawing.Drawing2D.LineJoin.Round}
        _outlineStalePen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(255, 95, 95, 100), 1.0F) With {.LineJoin = System.Drawing.Drawing2D.LineJoin.Round}
        _panelBrush = New System.Drawing.SolidBrush(System.Drawing.Color.White)
        _panelStaleBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 205, 205, 208))
        _bodyBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 226, 228, 232))
        _bodyStaleBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 175, 175, 180))
        _labelFont = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Bold)
        _labelBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 25, 25, 30))
        _labelHaloBrush = New System.Drawing.SolidBrush(System.Drawing.Color.White)
        ' The hit area is a 48 by 48 pixel square. The drawn station reaches (13.5 + 2) × 1.3,
        ' about 20.2 pixels, left and right of the center and 9 × 1.3, about 11.7 pixels, up
        ' and down, so it fits inside.
        Size = New System.Drawing.Size(HitSize, HitSize)
        ' Center the hit area on the position.
        Offset = New System.Drawing.Point(-HitSize \ 2, -HitSize \ 2)
        ' Lets other code find this marker among the map's markers by its Tag.
        Tag = TagValue
        ToolTipMode = GMap.NET.WindowsForms.MarkerTooltipMode.OnMouseOver
    End Sub

    Public Overrides Sub OnRender(ByVal g As System.Drawing.Graphics)
        ' LocalPosition is the top left corner of the hit area; the
        ' station and the label are placed from its center.
        Const imageCenterOffset As Single = HitSize \ 2
        ' HitSize \ 2 is 24, so the center is 24 pixels right of and below LocalPosition,
        ' which the constructor's Offset places on the position itself.
        Dim centerX As Single = LocalPosition.X + imageCenterOffset
        Dim centerY As Single = LocalPosition.Y + imageCenterOffset

        ' Both are drawn with anti-aliasing.
        Dim smoothingMode As System.Drawing.Drawing2D.SmoothingMode = g.SmoothingMode
        ' The previous mode was saved first and is put back in Finally, so the setting does
        ' not carry over to whatever draws on g after this marker.
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Try
            ' The station at the center; the label to the right of the
            ' outer solar arrays.
            DrawStation(g, centerX, centerY)

            If IsLabelShown Then
                ' The label starts (15 + 2) × 1.3 + 4 = 26.1 pixels right of the center, just
                ' beyond the 24-pixel half width of the hit area.
                DrawLabel(g, centerX + (TrussHalfLength + ArrayHalfWidth) * StationScale + LabelGap, centerY)
            End If
        Finally
            g.SmoothingMode = smoothingMode
        End Try
    End Sub

    ''' <summary>
    ''' Draw the station scaled around the given center.
    ''' </summary>
    ''' <param name="g">The surface to draw on.</param>
    ''' <param name="centerX">The x of the station's center, in pixels.</param>
    ''' <param name="centerY">The y of the station's center, in pixels.</param>
    Private Sub DrawStation(ByVal g As System.Drawing.Graphics, ByVal centerX As Single, ByVal centerY As Single)
        ' Save and Restore undo the translate and scale afterwards, so the label is drawn in
        ' plain pixel coordinates.
        Dim state As System.Drawing.Drawing2D.GraphicsState = g.Save()
        Try
            ' With the translate followed by the scale, shape coordinates are first scaled by
            ' 1.3 and then moved to the center, so a point at (10, 0) lands 13 pixels right of
            ' the center.
            g.TranslateTransform(centerX, centerY)
            g.ScaleTransform(StationScale, StationScale)

            DrawStationShapes(g)
        Finally
            g.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' The station's shapes, in units around the origin, before scaling.
    ''' </summary>
    ''' <param name="g">The surface to draw on, already translated and scaled.</param>
    Private Sub DrawStationShapes(ByVal g As System.Drawing.Graphics)
        ' IsStale is read at render time, so a change shows on the next redraw of the map.
        Dim pen As System.Drawing.Pen = If(IsStale, _outlineStalePen, _outlinePen)
        Dim panelBrush As System.Drawing.SolidBrush = If(IsStale, _panelStaleBrush, _panelBrush)
        Dim bodyBrush As System.Drawing.SolidBrush = If(IsStale, _bodyStaleBrush, _bodyBrush)

        '''
        ''' Truss first, so that the arrays, modules and node drawn on top
        ''' hide it where they cross it.
        '''
        Dim truss As New System.Drawing.RectangleF(-TrussHalfLength, -TrussHalfThickness,
                         TrussHalfLength * 2, TrussHalfThickness * 2)
        g.FillRectangle(bodyBrush, truss)
        g.DrawRectangle(pen, truss.X, truss.Y, truss.Width, truss.Height)

        ' The arrays sit at ±8.5 and ±13.5 and are each 4 units wide. On each side the inner
        ' one spans 6.5 to 10.5 and the outer one 11.5 to 15.5, leaving a one-unit gap between
        ' them.
        For Each centerX As Single In ArrayCentersX
            Dim panel As New System.Drawing.RectangleF(centerX - ArrayHalfWidth, -ArrayHalfHeight,
                             ArrayHalfWidth * 2, ArrayHalfHeight * 2)
            g.FillRectangle(panelBrush, panel)
            g.DrawRectangle(pen, panel.X, panel.Y, panel.Width, panel.Height)

            '''
            ''' Three lines across each array, so that it reads as a
            ''' solar panel made of cells.
            '''
            Dim bladeSpacing As Single = panel.Height / 4.0F
            ' The array is 18 units tall, so the spacing is 4.5 and the lines fall at -4.5, 0
            ' and 4.5, splitting the array into four equal cells.
            For bladeNumber As Integer = 1 To 3
                Dim bladeY As Single = panel.Top + (bladeSpacing * bladeNumber)
                g.DrawLine(pen, panel.Left, bladeY, panel.Right, bladeY)
            Next
        Next

        '''
        ''' The pressurized modules, drawn as one block across the middle.
        '''
        Dim modules As New System.Drawing.RectangleF(-ModuleHalfWidth, -ModuleHalfHeight,
                                ModuleHalfWidth * 2, ModuleHalfHeight * 2)
        ' The module block is 4 by 14 units and lies between the inner arrays, which start at
        ' ±6.5, so it overlaps only the truss.
        g.FillRectangle(bodyBrush, modules)
        g.DrawRectangle(pen, modules.X, modules.Y, modules.Width, modules.Height)

        '''
        ''' The central node the truss passes through, drawn last so that
        ''' it sits on top of the modules.
        '''
        Dim node As New System.Drawing.RectangleF(-NodeHalfWidth, -NodeHalfHeight,
                         NodeHalfWidth * 2, NodeHalfHeight * 2)
        ' The node is 10 by 3 units, the same height as the truss, so across its width it
        ' covers the truss and crosses the middle of the module block.
        g.FillRectangle(bodyBrush, node)
        g.DrawRectangle(pen, node.X, node.Y, node.Width, node.Height)
    End Sub

    ''' <summary>
    ''' Draw the "ISS" label with anti-aliased text.
    ''' </summary>
    ''' <param name="g">The surface to draw on.</param>
    ''' <param name="left">The left edge of the label, in pixels.</param>
    ''' <param name="centerY">Where the label centers vertically, in pixels.</param>
    Private Sub DrawLabel(ByVal g As System.Drawing.Graphics, ByVal left As Single, ByVal centerY As Single)
        Dim hintingMode As System.Drawing.Text.TextRenderingHint = g.TextRenderingHint
        ' AntiAliasGridFit smooths glyph edges while fitting them to the pixel grid; the
        ' previous hint is restored in Finally for whatever draws next.
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        Try
            DrawLabelText(g, left, centerY)
        Finally
            g.TextRenderingHint = hintingMode
        End Try
    End Sub

    ''' <summary>
    ''' Draw the label text in the outline color over a thin white halo,
    ''' so that it stays readable on any map background.
    ''' </summary>
    ''' <param name="g">The surface to draw on.</param>
    ''' <param name="left">The left edge of the label, in pixels.</param>
    ''' <param name="centerY">Where the label centers vertically, in pixels.</param>
    Private Sub DrawLabelText(ByVal g As System.Drawing.Graphics, ByVal left As Single, ByVal centerY As Single)
        ' The label is a single line, centered vertically on centerY.
        Dim textY As Single = centerY - (_labelFont.GetHeight(g) / 2.0F)

        ' The halo: the text in white, offset one pixel in each of the
        ' eight directions.
        For Each haloX As Single In {-1.0F, 0.0F, 1.0F}
            ' One label takes nine DrawString calls: eight white copies around the spot, then
            ' the dark text.
            For Each haloY As Single In {-1.0F, 0.0F, 1.0F}
                If haloX <> 0 OrElse haloY <> 0 Then
                    g.DrawString(LabelText, _labelFont, _labelHaloBrush, left + haloX, textY + haloY)
                End If
            Next
        Next

        ' Drawn last so that the dark text sits on top of the white halo.
        g.DrawString(LabelText, _labelFont, _labelBrush, left, textY)
    End Sub

    Public Overrides Sub Dispose()
        ' Every pen, brush and font made in the constructor is released here, before the base
        ' class, because GDI+ objects hold native handles.
        _outlinePen.Dispose()
        _outlineStalePen.Dispose()
        _panelBrush.Dispose()
        _panelStaleBrush.Dispose()
        _bodyBrush.Dispose()
        _bodyStaleBrush.Dispose()
        _labelFont.Dispose()
        _labelBrush.Dispose()
        _labelHaloBrush.Dispose()
        MyBase.Dispose()
    End Sub

End Class
