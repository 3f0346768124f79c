' Downloads US weather warnings, fire weather alerts and convective watches from three GeoJSON
' feeds, turns them into WeatherWarning records, and draws them on a GMapControl as filled,
' clickable polygons with pill-shaped labels. Enable attaches the overlay and the paint and click
' handlers, then starts a background refresh that a periodic timer repeats. Each refresh downloads
' the feeds on parallel threads, parses them, swaps the shared _warnings list under _lock, and
' marshals the polygon rebuild to the UI thread. Style setters rebuild the polygons, while label,
' highlight and alert-border changes only arm a debounced repaint that the Paint handler draws. A
' process-wide zone polygon cache, kept in memory and in a JSON file, supplies shapes for fire
' weather alerts that arrive without geometry.
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.WindowsForms

Namespace WeatherWarnings

    ''' <summary>
    ''' Manages all GMapControl integration for US severe weather warning polygons:
    ''' Enable/Disable toggle, thread-safe refresh, periodic auto-refresh,
    ''' opacity and visibility control.
    ''' </summary>
    Partial Public Class WeatherWarningOverlayManager
        Implements IDisposable

#Region " Events "

        ''' <summary>
        ''' Raised on the background refresh thread after the polygon rebuild has run on the UI
        ''' thread, so handlers that touch controls must marshal to the UI thread themselves.
        ''' </summary>
        Public Event RefreshCompleted(sender As Object, e As WarningRefreshEventArgs)
        ''' <summary>
        ''' Raised from the refresh thread when the IEM download fails or the worker hits an
        ''' unhandled exception; NWS and SPC download failures are only logged and never raise it.
        ''' </summary>
        Public Event RefreshFailed(sender As Object, e As WarningErrorEventArgs)
        ''' <summary>
        ''' Raised by SetStatus from whichever thread changes the status, which includes the refresh
        ''' worker and the IEM parser, so UI handlers cannot assume they run on the UI thread.
        ''' </summary>
        Public Event StatusChanged(sender As Object, e As WarningStatusEventArgs)
        ''' <summary>Fired when the user clicks a warning polygon or label on the map.</summary>
        Public Event WarningClicked(sender As Object, e As WarningClickedEventArgs)

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Nothing is attached to the map here: the overlay is only created under the given id, and
        ''' Enable adds it. Field initializers such as the 80 ms _repaintTimer have already run when
        ''' this body executes.
        ''' </summary>
        Public Sub New(mapControl As GMapControl, Optional overlayId As String = "weather_warnings")
            If mapControl Is Nothing Then Throw New ArgumentNullException(NameOf(mapControl))

            _map = mapControl
            _overlay = New GMapOverlay(overlayId)

            ' The interval is left unset here because Enable assigns it from _intervalMinutes just
            ' before the first Start.
            _timer = New Timers.Timer()
            _timer.AutoReset = True
            AddHandler _timer.Elapsed, AddressOf OnTimerElapsed

            ' With AutoReset off the repaint timer fires once per arming, which is what lets
            ' ScheduleRepaint act as a debounce.
            _repaintTimer.AutoReset = False
            AddHandler _repaintTimer.Elapsed, AddressOf OnRepaintTimerElapsed
        End Sub

#End Region

#Region " Enable / Disable "

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return _isEnabled
            End Get
        End Property

        ''' <summary>Attaches the overlay to the map and begins fetching warnings.</summary>
        Public Sub Enable()
            ' The disposed check comes first because the timers and label font are gone after
            ' Dispose. The second guard makes repeated Enable calls harmless and keeps the
            ' handlers below from being attached twice.
            If _isDisposed Then Throw New ObjectDisposedException(NameOf(WeatherWarningOverlayManager))
            If _isEnabled Then Return

            ' Enabling always makes the overlay visible again, undoing any earlier Hide.
            _isEnabled = True
            _isVisible = True

            ' Disable only hides the overlay and leaves it in the Overlays collection, so the
            ' Contains test keeps a later Enable from adding it a second time.
            If Not _map.Overlays.Contains(_overlay) Then
                _map.Overlays.Add(_overlay)
            End If
            _overlay.IsVisibile = True

            ' These three handlers are attached only here and detached in Disable or Dispose. The
            ' _isEnabled guard keeps attach and detach paired.
            AddHandler _map.Paint, AddressOf OnMapPaint
            AddHandler _map.MouseClick, AddressOf OnMapMouseClick
            AddHandler _map.OnPolygonClick, AddressOf OnMapPolygonClick

            SetStatus("Enabled — fetching warnings…")

            ' The first fetch starts at once instead of after a full interval. If a refresh is
            ' already running, the call does nothing.
            StartRefreshWorker()

            ' The minutes setting is converted to milliseconds on each Enable. For example, the
            ' default 5 minutes gives 300000 ms. AutoReset then repeats the tick until Disable or
            ' Dispose stops it.
            _timer.Interval = TimeSpan.FromMinutes(_intervalMinutes).TotalMilliseconds
            _timer.Start()
        End Sub

        ''' <summary>Hides and detaches the overlay. No further refreshes until Enable().</summary>
        Public Sub Disable()
            If Not _isEnabled Then Return

            ' The timer is stopped before the flag is cleared so no new tick starts a refresh. A
            ' refresh already in flight still finishes, but its rebuild sees _isEnabled False and
            ' clears the polygons instead of drawing them.
            _timer.Stop()
            _isEnabled = False

            RemoveHandler _map.Paint, AddressOf OnMapPaint
            RemoveHandler _map.MouseClick, AddressOf OnMapMouseClick
            RemoveHandler _map.OnPolygonClick, AddressOf OnMapPolygonClick

            ' The overlay stays in the map's collection with its polygons. Hiding it and forcing a
            ' repaint is what removes the shapes from view.
            _overlay.IsVisibile = False
            SafeRefresh()
            SetStatus("Disabled")
        End Sub

        Public Sub ForceRefresh()
            If _isDisposed Then Return
            ' Clearing test mode first means the next refresh replaces injected test rectangles
            ' even when no live warnings come back. The flag is cleared even when
            ' StartRefreshWorker returns early because a refresh is already running.
            _testMode = False
            StartRefreshWorker()
        End Sub

        ''' <summary>
        ''' Clears the persisted zone polygon cache from memory and disk, then
        ''' triggers an immediate refresh so zones are re-fetched fresh.
        ''' Useful if cached zone geometry becomes stale after an NWS boundary update.
        ''' </summary>
        Public Sub RefreshZoneCache()
            ' _zoneCache is Shared, so clearing it affects every manager in the process. Resetting
            ' _zoneCacheLoaded makes the next EnsureZoneCacheLoaded re-read the disk file; since
            ' that file is deleted here, zones are then fetched from the network again. The delete
            ' runs inside the same lock so a concurrent load or save cannot interleave.
            SyncLock _zoneLock
                _zoneCache.Clear()
                _zoneCacheLoaded = False   ' force re-load on next EnsureZoneCacheLoaded()
                Try
                    If IO.File.Exists(_zoneCachePath) Then IO.File.Delete(_zoneCachePath)
                Catch ex As Exception
                    ' Silently ignore — partial failure is acceptable
                End Try
            End SyncLock
            ' While disabled, only the caches are cleared; the zones are re-fetched at the next
            ' refresh after Enable.
            If _isEnabled Then StartRefreshWorker()
        End Sub

#End Region

#Region " Show / Hide / Opacity "

        Public ReadOnly Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
        End Property

        Public Sub Show()
            If _isDisposed Then Return
            ' Show reverses Hide: it sets both the flag and the overlay's own visibility, because
            ' RebuildOverlayPolygons and OnMapPaint check the flag.
            _isVisible = True
            _overlay.IsVisibile = True
            ' While enabled, a rebuild is needed because rebuilds made while hidden cleared the
            ' polygons. While disabled, only a repaint happens.
            If _isEnabled Then UIInvoke(AddressOf RebuildOverlayPolygons) Else SafeRefresh()
        End Sub

        Public Sub Hide()
            ' Hide leaves the polygon objects in place and does not check for disposal. OnMapPaint
            ' and the click handlers stop acting because _isVisible is False.
            _isVisible = False
            _overlay.IsVisibile = False
            SafeRefresh()
        End Sub

        ''' <summary>Sets fill AND border opacity together. Use FillOpacity/BorderOpacity for independent control.</summary>
        Public Sub SetOpacity(opacity As Single)
            ' Each property setter can trigger its own rebuild, so changing both values may
            ' rebuild twice. The repaint is debounced, so it still happens only once.
            FillOpacity = opacity
            BorderOpacity = opacity
        End Sub

#End Region

#Region " Style Properties "

        Private _fillOpacity As Single = 0.7F
        Public Property FillOpacity As Single
            Get
                Return _fillOpacity
            End Get
            Set(value As Single)
                ' Values are clamped to 0..1. For example, 1.4 becomes 1.0 and -0.2 becomes 0.0.
                Dim clamped As Single = Math.Max(0.0F, Math.Min(1.0F, value))
                ' Changes smaller than 0.001 are ignored to avoid needless rebuilds. For example,
                ' moving from 0.7 to 0.7004 changes nothing.
                If Math.Abs(clamped - _fillOpacity) > 0.001F Then
                    _fillOpacity = clamped
                    ' While disabled the value is only stored, and the next rebuild after Enable
                    ' picks it up.
                    If _isEnabled Then UIInvoke(AddressOf RebuildOverlayPolygons)
                End If
            End Set
        End Property

        Private _borderOpacity As Single = 1.0F
        Public Property BorderOpacity As Single
            Get
                Return _borderOpacity
            End Get
            Set(value As Single)
                ' Same clamp and 0.001 threshold as FillOpacity. The border opacity also scales
                ' the alpha of the label background, rim and text in DrawLabel.
                Dim clamped As Single = Math.Max(0.0F, Math.Min(1.0F, value))
                If Math.Abs(clamped - _borderOpacity) > 0.001F Then
                    _borderOpacity = clamped
                    If _isEnabled Then UIInvoke(AddressOf RebuildOverlayPolygons)
                End If
            End Set
        End Property

        ''' <summary>Convenience alias -- sets both FillOpacity and BorderOpacity together.</summary>
        Public Property Opacity As Single
            Get
                ' The getter reports only the fill opacity; after BorderOpacity is set on its own,
                ' this can differ from the border value.
                Return _fillOpacity
            End Get
            Set(value As Single)
                FillOpacity = value
                BorderOpacity = value
            End Set
        End Property

        Private _lineWidth As Single = 4.0F
        Public Property LineWidth As Single
            Get
                Return _lineWidth
            End Get
            Set(value As Single)
                ' Widths below 1 are raised to 1. The width is used for polygon strokes, and the
                ' highlight ring adds 4 to it.
                _lineWidth = Math.Max(1.0F, value)
                If _isEnabled Then UIInvoke(AddressOf RebuildOverlayPolygons)
            End Set
        End Property

        Private _showLabels As Boolean = True
        Public Property ShowLabels As Boolean
            Get
                Return _showLabels
            End Get
            Set(value As Boolean)
                _showLabels = value
                ' Labels are drawn in OnMapPaint rather than stored as map objects, so a debounced
                ' repaint is enough and no polygon rebuild is needed.
                ScheduleRepaint()
            End Set
        End Property

        ''' <summary>Font used for the warning labels drawn on the map.</summary>
        Private _labelFont As New Font("Arial", 7.5F, FontStyle.Bold)

        ''' <summary>
        ''' Controls which warning types are included when polygons are built.
        ''' Changes take effect immediately while the overlay is enabled.
        ''' Default is <see cref="WarningTypeFilter.All"/>.
        ''' </summary>
        Private _visibleTypes As WarningTypeFilter = WarningTypeFilter.All
        Public Property VisibleTypes As WarningTypeFilter
            Get
                Return _visibleTypes
            End Get
            Set(value As WarningTypeFilter)
                ' The filter is combined with each warning's category by bitwise And in
                ' RebuildOverlayPolygonsCore and OnMapPaint. An equal value causes no rebuild.
                If value <> _visibleTypes Then
                    _visibleTypes = value
                    If _isEnabled Then UIInvoke(AddressOf RebuildOverlayPolygons)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns <c>True</c> when <paramref name="w"/>'s warning category passes the
        ''' current <see cref="VisibleTypes"/> filter.
        ''' </summary>
        Public Function IsWarningTypeVisible(w As WeatherWarning) As Boolean
            ' Bit test against the current filter. For example, a significance "Y" warning maps to
            ' Advisories and is visible only when the Advisories bit is set in VisibleTypes.
            Return (_visibleTypes And WarningToFilter(w)) <> 0
        End Function

#End Region

#Region " Alert Border "

        ''' <summary>
        ''' When False, nothing is drawn by DrawAlertBorder and the three property setters below
        ''' skip their repaint.
        ''' </summary>
        Private _alertBorderVisible As Boolean = False
        Private _alertBorderColor As Color = Color.Red
        Public Property AlertBorderColor As Color
            Get
                Return _alertBorderColor
            End Get
            Set(value As Color)
                _alertBorderColor = value
                ' The color's own alpha is ignored; DrawAlertBorder rebuilds the color with alpha
                ' taken from AlertBorderOpacity.
                If _alertBorderVisible Then ScheduleRepaint()
            End Set
        End Property

        Private _alertBorderWidth As Integer = 8
        Public Property AlertBorderWidth As Integer
            Get
                Return _alertBorderWidth
            End Get
            Set(value As Integer)
                ' Widths below 1 pixel are raised to 1. The width is also used to inset the
                ' rectangle, so the stroke stays inside the control.
                _alertBorderWidth = Math.Max(1, value)
                If _alertBorderVisible Then ScheduleRepaint()
            End Set
        End Property

        Private _alertBorderOpacity As Single = 1.0F
        Public Property AlertBorderOpacity As Single
            Get
                Return _alertBorderOpacity
            End Get
            Set(value As Single)
                ' Clamped to 0..1 and turned into an alpha of 0..255 when drawn. For example, 0.5
                ' becomes CInt(127.5), which VB rounds to 128.
                _alertBorderOpacity = Math.Max(0.0F, Math.Min(1.0F, value))
                If _alertBorderVisible Then ScheduleRepaint()
            End Set
        End Property

        Public Sub ShowAlertBorder()
            ' Setting the flag and arming the debounced repaint is all that happens here; the
            ' border is actually drawn on the next Paint.
            _alertBorderVisible = True
            ScheduleRepaint()
        End Sub

        Public Sub ClearAlertBorder()
            ' Clearing the flag and repainting removes the border, because OnMapPaint only draws
            ' it while the flag is set.
            _alertBorderVisible = False
            ScheduleRepaint()
        End Sub

#End Region

#Region " Refresh Settings "

        Private _intervalMinutes As Double = 5.0
        Public Property RefreshIntervalMinutes As Double
            Get
                Return _intervalMinutes
            End Get
            Set(value As Double)
                ' Intervals below one minute are raised to one. For example, 0.5 becomes 1.0,
                ' which is 60000 ms. The timer's interval is updated right away, whether or not it
                ' is running.
                _intervalMinutes = Math.Max(1.0, value)
                _timer.Interval = TimeSpan.FromMinutes(_intervalMinutes).TotalMilliseconds
            End Set
        End Property

        Private _requestTimeoutMs As Integer = 10000
        Public Property RequestTimeoutMs As Integer
            Get
                Return _requestTimeoutMs
            End Get
            Set(value As Integer)
                ' Per-attempt request timeout, with a floor of 2000 ms. It is multiplied by
                ' MaxRetries in the worker's join budget.
                _requestTimeoutMs = Math.Max(2000, value)
            End Set
        End Property

        Private _maxRetries As Integer = 3
        Public Property MaxRetries As Integer
            Get
                Return _maxRetries
            End Get
            Set(value As Integer)
                ' At least one attempt is always made. This floor also ensures DownloadJsonFromUrl
                ' has a recorded exception to throw when all attempts fail.
                _maxRetries = Math.Max(1, value)
            End Set
        End Property

        Private _retryDelayMs As Integer = 1000
        Public Property RetryDelayMs As Integer
            Get
                Return _retryDelayMs
            End Get
            Set(value As Integer)
                ' The delay grows linearly with each attempt number, so this value is the first
                ' back-off. The floor is 100 ms.
                _retryDelayMs = Math.Max(100, value)
            End Set
        End Property

        ''' <summary>Primary GeoJSON refresh API URL (defaults to IEM mesonet).</summary>
        Private _apiUrl As String = "https://mesonet.agron.iastate.edu/geojson/sbw.py"
        Public Property ApiUrl As String
            Get
                Return _apiUrl
            End Get
            Set(value As String)
                ' No validation is done. The new URL takes effect at the next refresh, where a
                ' cache-busting parameter is appended to it.
                _apiUrl = value
            End Set
        End Property

#End Region

#Region " Read-only State "

        Public ReadOnly Property LastRefresh As DateTime
            Get
                ' Holds UTC; DateTime.MinValue means no refresh has succeeded yet, which
                ' GetDiagnostics and the IEM failure status both test for.
                Return _lastRefresh
            End Get
        End Property

        Public ReadOnly Property Status As String
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property IsRefreshing As Boolean
            Get
                ' The flag is an Integer so Interlocked can flip it atomically; 1 means a worker
                ' thread currently owns the refresh.
                Return _isRefreshing = 1
            End Get
        End Property

        Public ReadOnly Property WarningCount As Integer
            Get
                ' Locked because the refresh worker replaces _warnings from another thread.
                SyncLock _lock
                    Return _warnings.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property ActiveWarnings As List(Of WeatherWarning)
            Get
                SyncLock _lock
                    ' Returns a new list so callers can enumerate while a refresh swaps _warnings.
                    ' The WeatherWarning objects inside are the same instances the overlay uses.
                    Return New List(Of WeatherWarning)(_warnings)
                End SyncLock
            End Get
        End Property

#End Region

#Region " Point-in-Polygon Query "

        ''' <summary>
        ''' Tests whether a geographic point falls inside any active warning polygon.
        ''' Watches (.A significance) are never included.
        ''' </summary>
        ''' <param name="includeFireWeather">
        ''' When False (default) Red Flag Warning / Fire Weather Watch polygons are skipped.
        ''' </param>
        Public Function PointInWarning(lat As Double, lng As Double,
                                       Optional includeFireWeather As Boolean = False) As WarningHitResult
            ' Works on a snapshot from ActiveWarnings and ignores the VisibleTypes filter. Every
            ' matching polygon is added, so overlapping warnings all appear in the result.
            Dim result As New WarningHitResult()
            For Each w In ActiveWarnings
                If w.Polygon.Count < 3 Then Continue For
                ' Only the category from WarningToFilter is tested here. Because the watch check
                ' below also drops "FW.A", passing includeFireWeather adds only Red Flag Warnings
                ' ("FW.W").
                If Not includeFireWeather AndAlso WarningToFilter(w) = WarningTypeFilter.FireWeather Then Continue For
                ' Skip watches (.A significance)
                If w.VtecCode.EndsWith(".A", StringComparison.OrdinalIgnoreCase) Then Continue For
                ' Any VTEC code ending in ".A" has been skipped just above, including SPC watches
                ' and Fire Weather Watches. The remaining polygons go through ray casting with lat
                ' as Y and lng as X.
                If PointInPolygon(lat, lng, w.Polygon) Then result.Warnings.Add(w)
            Next
            Return result
        End Function

        Public Function PointInWarning(point As PointLatLng,
                                       Optional includeFireWeather As Boolean = False) As WarningHitResult
            ' Convenience overload that unpacks a GMap point into latitude and longitude and
            ' applies the same filtering.
            Return PointInWarning(point.Lat, point.Lng, includeFireWeather)
        End Function

#End Region

#Region " Diagnostics "

        Public Function GetDiagnostics() As String
            ' The opacities use the P0 format, so 0.7 renders as 70 percent in the current
            ' culture. The last refresh time is shown in local time, or "never" while _lastRefresh
            ' is still MinValue.
            Return String.Format("Status: {0} | Warnings: {1} | FillOpacity: {2:P0} | BorderOpacity: {3:P0} | LineWidth: {4}px | Interval: {5}min | Last: {6}",
                                 _status, WarningCount, _fillOpacity, _borderOpacity, _lineWidth, _intervalMinutes,
                                 If(_lastRefresh = Date.MinValue, "never",
                                    _lastRefresh.ToLocalTime().ToString("HH:mm:ss")))
        End Function

        ''' <summary>
        ''' Diagnostic inspector: reports every API that was fetched and parsed,
        ''' the expected vs actual values, and any guards or gates that caused
        ''' content to be suppressed.
        ''' Returns an empty string when no refresh has completed yet.
        ''' </summary>
        Public Function GetParseDebug() As String
            ' Holds the log of the most recent worker run, including failed runs, and is empty
            ' until a worker has stored one.
            Return _parseDebugLog
        End Function

        ''' <summary>
        ''' Returns the first 2 000 characters of the last raw IEM GeoJSON
        ''' response so the actual JSON structure (e.g. features[0] keys) can
        ''' be read directly from the diagnostic form without a debugger.
        ''' </summary>
        Public Function GetRawJsonSample() As String
            ' Set only after a successful IEM download and capped at 2000 characters plus a
            ' truncation marker.
            Return _rawJsonSample
        End Function

        ''' <summary>
        ''' Live inspection of the overlay state right now -- no network fetch.
        ''' Shows whether the overlay is attached to the map, which polygon
        ''' objects exist, their point counts, and whether the parsed warning
        ''' data is present and valid. Use this to answer "Is the polygon
        ''' drawing the right geometry?" without triggering a new fetch.
        ''' </summary>
        Public Function GetOverlayDiagnostics() As String
            ' Reads state only and makes no network call. It reads control properties such as
            ' Position and Zoom directly, so it is meant to be called on the UI thread.
            Dim sb As New Text.StringBuilder
            sb.AppendLine("=== Overlay Diagnostics ===")
            sb.AppendLine("_isEnabled       : " & _isEnabled)
            sb.AppendLine("_isVisible       : " & _isVisible)
            sb.AppendLine("_testMode        : " & _testMode)
            sb.AppendLine("_overlay.IsVisibile: " & _overlay.IsVisibile)
            sb.AppendLine("Overlay in map   : " & _map.Overlays.Contains(_overlay))
            sb.AppendLine("Map overlay count: " & _map.Overlays.Count)
            sb.AppendLine("Polygon count    : " & _overlay.Polygons.Count)

            Dim warnings As List(Of WeatherWarning)
            SyncLock _lock
                ' The list is copied under the lock so the per-warning lines below are written
                ' without holding it.
                warnings = New List(Of WeatherWarning)(_warnings)
            End SyncLock

            sb.AppendLine("Warning records  : " & warnings.Count)
            For Each w In warnings
                sb.AppendLine("  " & w.EventId & " " & w.VtecCode &
                  "  pts=" & w.Polygon.Count & "  exp=" & w.ExpireUtc.ToString("HH:mm"))
            Next

            sb.AppendLine("Map position     : " & _map.Position.Lat & ", " & _map.Position.Lng)
            sb.AppendLine("Map zoom         : " & _map.Zoom)
            Return sb.ToString()
        End Function

#End Region

#Region " Test Mode "

        ''' <summary>
        ''' Set by InjectTestWarnings and cleared by ForceRefresh, or by a refresh that finds live
        ''' warnings. While set, a refresh that finds no warnings keeps the test polygons.
        ''' </summary>
        Private _testMode As Boolean = False

        Public Sub InjectTestWarnings()
            ' Test polygons are built directly on the overlay, so the manager must be enabled and
            ' the call must come from the UI thread; otherwise an exception is thrown.
            If Not _isEnabled Then Throw New InvalidOperationException(
            "Call Enable() before InjectTestWarnings().")
            If _map.InvokeRequired Then Throw New InvalidOperationException(
            "InjectTestWarnings() must be called on the UI thread.")

            _testMode = True

            ' The rectangles are placed relative to the current map center so they are visible at
            ' once.
            Dim cLat As Double = _map.Position.Lat
            Dim cLon As Double = _map.Position.Lng

            ' Each call is MakeRect(id, phenomena, significance, center lat, center lon,
            ' half-height, half-width, hours to expiry). The five offsets lay the shapes out in a
            ' loose grid around the map center. For example, T1 is centered 1 degree north and 1.5
            ' degrees west, with its expiry set 1 hour ahead.
            Dim testList As New List(Of WeatherWarning) From {
                MakeRect("T1", "TO", "W", cLat + 1.0, cLon - 1.5, 0.35, 0.7, 1),
                MakeRect("T2", "SV", "W", cLat + 1.0, cLon + 0.5, 0.35, 0.7, 2),
                MakeRect("T3", "FF", "W", cLat - 0.5, cLon - 1.5, 0.35, 0.7, 3),
                MakeRect("T4", "WS", "W", cLat - 0.5, cLon + 0.5, 0.35, 0.7, 6),
                MakeRect("T5", "HW", "W", cLat - 2.0, cLon - 0.5, 0.35, 0.7, 4)
            }

            ' Replacing _warnings means labels, clicks and PointInWarning all see the test data
            ' until a refresh replaces it.
            SyncLock _lock
                _warnings = testList
            End SyncLock

            Try
                ' Builds the polygons the same way as RebuildOverlayPolygonsCore, but without the
                ' VisibleTypes filter, so every test rectangle appears.
                DisposePolygons()

                For Each w In testList
                    Dim style As WarningStyle = WarningStyle.ForVtec(w.VtecCode)
                    ' The style's fill alpha is scaled by fill opacity. For example, an alpha of
                    ' 128 at 0.7 gives CInt(89.6) = 90, capped at 255.
                    Dim fillColor As Color = Color.FromArgb(
                    Math.Min(255, CInt(style.FillColor.A * _fillOpacity)),
                    style.FillColor.R, style.FillColor.G, style.FillColor.B)
                    Dim poly As New GMapPolygon(w.Polygon, w.EventId)
                    poly.Fill = New SolidBrush(fillColor)
                    ' The border alpha comes from opacity alone and ignores the style color's
                    ' alpha. For example, 1.0 gives 255 and 0.5 gives 128 after VB's half-to-even
                    ' rounding.
                    poly.Stroke = New Pen(Color.FromArgb(CInt(255 * _borderOpacity),
                                     style.BorderColor.R, style.BorderColor.G, style.BorderColor.B),
                                     _lineWidth)
                    poly.IsHitTestVisible = True
                    ' The click handler reads the WeatherWarning back from Tag to raise
                    ' WarningClicked.
                    poly.Tag = w
                    _overlay.Polygons.Add(poly)
                Next

                _overlay.IsVisibile = True
                ' Repaints immediately instead of through the debounced timer, so the test shapes
                ' show before this method returns.
                _map.Invalidate()
                _map.Update()
            Catch ex As Exception
                Throw
            End Try

            ' Only the status text is set here; no RefreshCompleted event is raised for injected
            ' data.
            SetStatus("TEST MODE — 5 warning(s) injected  |  call ForceRefresh() to restore live data")
        End Sub

        Private Shared Function MakeRect(id As String, phen As String, sig As String,
                                          clat As Double, cLon As Double,
                                          hh As Double, hw As Double,
                                          hrs As Integer) As WeatherWarning
            ' The VTEC code is built as "phenomena.significance", for example "TO.W", and the
            ' expiry is the given number of hours after now.
            Dim w As New WeatherWarning() With {
                .EventId = id, .Phenomena = phen, .Significance = sig,
                .VtecCode = phen & "." & sig, .Wfo = "TEST", .Status = "NEW",
                .IssueUtc = DateTime.UtcNow, .ExpireUtc = DateTime.UtcNow.AddHours(hrs)
            }
            ' The corners run from the north-west clockwise. With half-height 0.35 and half-width
            ' 0.7 around (40, -95), the first corner is (40.35, -95.7).
            w.Polygon.Add(New PointLatLng(clat + hh, cLon - hw))
            w.Polygon.Add(New PointLatLng(clat + hh, cLon + hw))
            w.Polygon.Add(New PointLatLng(clat - hh, cLon + hw))
            w.Polygon.Add(New PointLatLng(clat - hh, cLon - hw))
            ' The first corner is repeated to close the ring, so each rectangle has 5 points, as
            ' GeoJSON rings do.
            w.Polygon.Add(New PointLatLng(clat + hh, cLon - hw))
            Return w
        End Function

#End Region

#Region " Refresh Worker "

        Private Sub StartRefreshWorker()
            ' Atomically changes the flag from 0 to 1. If it was already 1, a refresh is running
            ' and the call returns, so at most one worker runs at a time. Each return path of
            ' RefreshWorker and its Catch block set the flag back to 0.
            If Interlocked.CompareExchange(_isRefreshing, 1, 0) <> 0 Then Return
            ' A background thread does not keep the process alive at exit. The name identifies it
            ' in debuggers.
            Dim t As New Threading.Thread(AddressOf RefreshWorker) With {
            .IsBackground = True, .Name = "WeatherWarnings-Refresh"
        }
            t.Start()
        End Sub

        ''' <summary>
        ''' Background worker -- downloads sources in parallel, parses them into
        ''' WeatherWarning objects, then marshals the overlay rebuild to the UI thread.
        ''' </summary>
        Private Sub RefreshWorker()
            ' The log builder collects messages from this run only and is published to
            ' _parseDebugLog on every exit path.
            Dim log As New Text.StringBuilder
            log.AppendLine("=== RefreshWorker started " & DateTime.Now.ToString("HH:mm:ss") & " ===")
            Try
                SetStatus("Fetching warnings…")

                ' Build the final URLs. IEM and SPC requests get a cache-buster so
                ' intermediate caches cannot serve a stale response; the NWS alerts
                ' URL is used as is.
                Dim iemUrl As String = AppendCacheBuster(_apiUrl)
                ' The NWS URL already has a query string and is requested unchanged.
                Dim nwsUrl As String = NwsFireWeatherUrl
                Dim spcUrl As String = AppendCacheBuster(SpcWatchUrl)

                ' Download all three sources in parallel.
                ' IEM failure aborts the refresh; NWS/SPC failures are non-fatal.
                ' Each thread has an explicit name so it appears identifiably
                ' in debugger Threads windows and crash reports.
                Dim iemJson As String = ""
                Dim nwsJson As String = ""
                Dim spcJson As String = ""
                Dim iemEx As Exception = Nothing
                Dim nwsEx As Exception = Nothing
                Dim spcEx As Exception = Nothing

                ' The lambdas write the captured locals; the main worker reads them only after
                ' Join, or after treating a thread as timed out.
                Dim tIem As New Threading.Thread(Sub()
                                                     Try
                                                         iemJson = DownloadJsonFromUrl(iemUrl, Nothing)
                                                     Catch ex As Exception
                                                         iemEx = ex
                                                     End Try
                                                 End Sub)
                tIem.IsBackground = True : tIem.Name = "WeatherWarnings-IEM"

                Dim tNws As New Threading.Thread(Sub()
                                                     Try
                                                         nwsJson = DownloadJsonFromUrl(nwsUrl, "application/geo+json")
                                                     Catch ex As Exception
                                                         nwsEx = ex
                                                     End Try
                                                 End Sub)
                tNws.IsBackground = True : tNws.Name = "WeatherWarnings-NWS"

                Dim tSpc As New Threading.Thread(Sub()
                                                     Try
                                                         spcJson = DownloadJsonFromUrl(spcUrl, Nothing)
                                                     Catch ex As Exception
                                                         spcEx = ex
                                                     End Try
                                                 End Sub)
                tSpc.IsBackground = True : tSpc.Name = "WeatherWarnings-SPC"

                ' Start all three simultaneously
                tIem.Start() : tNws.Start() : tSpc.Start()

                ' Compute a total worst-case timeout before joining.
                ' With retries the worst case is MaxRetries * timeout plus the
                ' sleeps between retries, bounded by:
                '   retryDelayMs * (1 + 2 + ... + MaxRetries)
                '     = retryDelayMs * MaxRetries*(MaxRetries+1)/2
                ' We add a 5-second absolute floor to account for TLS handshake
                ' overhead and OS scheduler jitter.  thread.Join(timeout) returns
                ' False when the thread is still alive after the given milliseconds;
                ' we then Interrupt() it.
                Dim retrySleepMs As Integer = _retryDelayMs * (_maxRetries * (_maxRetries + 1) \ 2)
                ' With the defaults (10000 ms timeout, 3 retries, 1000 ms delay), the retry sleep
                ' term is 1000*(3*4\2) = 6000 ms. The budget is then 30000 + 6000 + 5000 = 41000
                ' ms. DownloadJsonFromUrl actually sleeps 1000 + 2000 = 3000 ms in that case, so
                ' the budget covers it.
                Dim joinTimeoutMs As Integer = (_requestTimeoutMs * _maxRetries) + retrySleepMs + 5000
                ' The three Joins run one after another, and each waits up to the full budget from
                ' the moment it is called. Because all threads started together, a later Join
                ' usually returns as soon as its thread is done.
                Dim iemFinished As Boolean = tIem.Join(joinTimeoutMs)
                Dim nwsFinished As Boolean = tNws.Join(joinTimeoutMs)
                Dim spcFinished As Boolean = tSpc.Join(joinTimeoutMs)

                ' A thread still alive after its Join is recorded as a timeout and interrupted.
                ' Interrupt only takes effect when that thread next blocks in a sleep or wait;
                ' DownloadJsonFromUrl rethrows ThreadInterruptedException instead of retrying.
                If Not iemFinished Then
                    iemEx = New TimeoutException("IEM download thread exceeded " & joinTimeoutMs & " ms — connection may be hung")
                    tIem.Interrupt()
                End If
                If Not nwsFinished Then
                    nwsEx = New TimeoutException("NWS download thread exceeded " & joinTimeoutMs & " ms")
                    tNws.Interrupt()
                End If
                If Not spcFinished Then
                    spcEx = New TimeoutException("SPC watch download thread exceeded " & joinTimeoutMs & " ms")
                    tSpc.Interrupt()
                End If

                ' An IEM failure leaves _warnings, the polygons and _lastRefresh untouched, so the
                ' map keeps showing the previous data. The status says how old that data is.
                If iemEx IsNot Nothing Then
                    log.AppendLine("IEM DOWNLOAD FAILED: " & iemEx.Message)
                    log.AppendLine(iemEx.StackTrace)
                    _parseDebugLog = log.ToString()
                    ' The flag is cleared before the status and event are raised, so a handler can
                    ' call ForceRefresh and start a new worker at once.
                    Interlocked.Exchange(_isRefreshing, 0)
                    Dim cacheAge As String = If(_lastRefresh = Date.MinValue, "no cached data available",
                               "showing cached data from " & _lastRefresh.ToLocalTime().ToString("HH:mm:ss"))
                    SetStatus("IEM unavailable — " & cacheAge & " (" & iemEx.Message & ")")
                    RaiseEvent RefreshFailed(Me, New WarningErrorEventArgs(iemEx))
                    Return
                End If

                ' A missing NWS or SPC feed only leaves a log line; the refresh continues with the
                ' remaining sources.
                If nwsEx IsNot Nothing Then
                    log.AppendLine("NWS fire weather download failed (non-fatal): " & nwsEx.Message)
                End If
                If spcEx IsNot Nothing Then
                    log.AppendLine("SPC watch download failed (non-fatal): " & spcEx.Message)
                End If

                ' Store a capped sample of the raw IEM response for the diagnostic form.
                _rawJsonSample = If(iemJson.Length > 2000,
                                    iemJson.Substring(0, 2000) & " …[truncated]",
                                    iemJson)

                ' Parse IEM first (primary source), then merge NWS/SPC items.
                Dim warnings As List(Of WeatherWarning) = ParseGeoJson(iemJson, log)

                ' Bodies of 10 characters or fewer, including the empty string left by a failed
                ' download, are not parsed.
                If nwsJson.Length > 10 Then
                    Dim nwsItems As List(Of WeatherWarning) = ParseNwsFireWeather(nwsJson, log)
                    log.AppendLine("NWS fire weather: " & nwsItems.Count & " item(s)")
                    warnings.AddRange(nwsItems)
                End If

                If spcJson.Length > 10 Then
                    Dim spcItems As List(Of WeatherWarning) = ParseSpcWatches(spcJson, log)
                    log.AppendLine("SPC watches: " & spcItems.Count & " item(s)")
                    warnings.AddRange(spcItems)
                End If

                ' When test mode is on and no live warnings came back, the test list stays in
                ' _warnings and nothing is rebuilt. Any live warning ends test mode and the live
                ' data replaces the test rectangles.
                If _testMode Then
                    If warnings.Count = 0 Then
                        _parseDebugLog = log.ToString()
                        Interlocked.Exchange(_isRefreshing, 0)
                        SetStatus("TEST MODE — no live warnings, test polygons retained")
                        Return
                    Else
                        _testMode = False
                        log.AppendLine("Test mode cleared — real warnings found")
                    End If
                End If

                ' Store merged results under lock.
                SyncLock _lock
                    ' The merged list is published by replacing the reference and is never
                    ' modified after this. Readers copy it under the same lock.
                    _warnings = warnings
                End SyncLock

                ' Stored as UTC and converted to local time only for display.
                _lastRefresh = DateTime.UtcNow
                _parseDebugLog = log.ToString()
                ' The flag is cleared before the UI rebuild and the events, so a new refresh can
                ' begin while those still run.
                Interlocked.Exchange(_isRefreshing, 0)

                ' Rebuild overlay polygons on the UI thread (synchronous Invoke)
                ' before firing Completed.
                UIInvoke(AddressOf RebuildOverlayPolygons)

                ' The count here covers every record, including each zone or ring split out of one
                ' alert, and ignores the VisibleTypes filter.
                SetStatus(warnings.Count & " active warning(s) — " &
                          _lastRefresh.ToLocalTime().ToString("HH:mm:ss"))
                ' The list passed to handlers is the same instance now held in _warnings, which is
                ' never modified after being published.
                RaiseEvent RefreshCompleted(Me, New WarningRefreshEventArgs(_lastRefresh, warnings))

            Catch ex As Exception
                ' Any unexpected failure is logged with its stack trace. The flag is cleared and
                ' RefreshFailed is raised. The previously shown warnings stay in place.
                log.AppendLine("UNHANDLED EXCEPTION: " & ex.GetType().Name & " — " & ex.Message)
                log.AppendLine(ex.StackTrace)
                _parseDebugLog = log.ToString()
                Interlocked.Exchange(_isRefreshing, 0)
                SetStatus("Refresh failed: " & ex.Message)
                RaiseEvent RefreshFailed(Me, New WarningErrorEventArgs(ex))
            End Try
        End Sub

        ''' <summary>
        ''' Downloads a URL to a string, using the overlay's retry/timeout settings.
        ''' Thread-safe, no UI interaction.  Throws on final failure.
        ''' </summary>
        Private Function DownloadJsonFromUrl(url As String, acceptHeader As String) As String
            ' Each attempt builds a new request; the method returns the body of the first
            ' successful attempt.
            Dim lastEx As Exception = Nothing
            For attempt As Integer = 1 To _maxRetries
                Try
                    Dim req As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
                    ' HttpWebRequest.Timeout bounds each attempt separately, not the whole retry
                    ' sequence.
                    req.Timeout = _requestTimeoutMs
                    req.UserAgent = Main.HttpUserAgent
                    req.KeepAlive = True   ' allow HTTP client to reuse TCP connection across requests
                    req.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
                    ' NoCacheNoStore bypasses the local HTTP cache; together with the _t parameter
                    ' this keeps every refresh from reusing an earlier response.
                    req.CachePolicy = New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
                    If Not String.IsNullOrEmpty(acceptHeader) Then req.Accept = acceptHeader
                    Using resp As Net.HttpWebResponse = CType(req.GetResponse(), Net.HttpWebResponse)
                        ' GetResponse already throws for error statuses. This check also turns any
                        ' other non-200 success code into a failed attempt that is retried.
                        If resp.StatusCode <> Net.HttpStatusCode.OK Then
                            Throw New Exception("HTTP " & CInt(resp.StatusCode) & " " & resp.StatusDescription)
                        End If
                        Using ms As New IO.MemoryStream()
                            ' The body is always decoded as UTF-8, whatever charset the response
                            ' declares.
                            resp.GetResponseStream().CopyTo(ms)
                            Return Text.Encoding.UTF8.GetString(ms.ToArray())
                        End Using
                    End Using
                Catch ex As Threading.ThreadInterruptedException
                    ' Thread.Interrupt() was called by the join-with-watchdog timer
                    ' because the thread exceeded its worst-case wall-clock bound.
                    ' Re-throw immediately — do not retry a thread that was forcibly
                    ' interrupted; the caller treats this as a definitive failure.
                    Throw
                Catch ex As Exception
                    ' Back-off grows with the attempt number: with a 1000 ms delay and 3 retries,
                    ' the method sleeps 1000 ms after the first failure and 2000 ms after the
                    ' second, and not at all after the last.
                    lastEx = ex
                    If attempt < _maxRetries Then Threading.Thread.Sleep(_retryDelayMs * attempt)
                End Try
            Next
            ' Reached only after every attempt has failed, so lastEx holds the last attempt's
            ' exception.
            Throw lastEx
        End Function

        ''' <summary>Convenience wrapper -- downloads the IEM GeoJSON endpoint.</summary>
        Private Function DownloadJson() As String
            Return DownloadJsonFromUrl(_apiUrl, Nothing)
        End Function

        ''' <summary>
        ''' The query asks only for Red Flag Warnings and Fire Weather Watches with actual status;
        ''' ParseNwsFireWeather still checks event, status and message type itself.
        ''' </summary>
        Private Const NwsFireWeatherUrl As String = "https://api.weather.gov/alerts/active?event=Red%20Flag%20Warning%2CFire%20Weather%20Watch&status=actual"

        ''' <summary>
        ''' SPC watch URL from IEM mesonet.
        ''' Returns GeoJSON with the watch type, expiry and polygon coords.
        ''' Independent of the sbw.py feed so always includes unexpired watches.
        ''' </summary>
        Private Const SpcWatchUrl As String = "https://mesonet.agron.iastate.edu/json/spcwatch.py"

        ''' <summary>
        ''' Adds a single-second cache-busting timestamp parameter to a URL so that
        ''' intermediate proxies and CDNs cannot serve a cached response.
        ''' </summary>
        Private Shared Function AppendCacheBuster(url As String) As String
            ' Whole seconds since the Unix epoch, so requests made within the same second get the
            ' same URL.
            Dim ts As String = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds).ToString()
            ' Picks "&" when the URL already has a query string and "?" otherwise. For example,
            ' "x.py" becomes "x.py?_t=" followed by the seconds, and "x.py?a=1" becomes
            ' "x.py?a=1&_t=" followed by the seconds.
            Return url & If(url.Contains("?"), "&", "?") & "_t=" & ts
        End Function

#End Region

#Region " GeoJSON Parser "

        ''' <summary>
        ''' Top-level parser for the IEM sbw.py GeoJSON document. Returns the
        ''' warnings that have a usable polygon; expired features are skipped.
        ''' </summary>
        Private Function ParseGeoJson(json As String, log As System.Text.StringBuilder) As List(Of WeatherWarning)
            ' Returns only features that ParseFeature accepts with at least 3 polygon points. Each
            ' step records its outcome in the shared log for GetParseDebug.
            Dim results As New List(Of WeatherWarning)
            log.AppendLine("--- ParseGeoJson ---")
            log.AppendLine("JSON bytes: " & json.Length)
            Try
                ' Raising MaxJsonLength keeps large feature collections from being rejected by the
                ' serializer's default size limit.
                Dim ser As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                Dim root As Dictionary(Of String, Object) = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
                If root Is Nothing Then
                    log.AppendLine("FAIL: deserialise returned null or unexpected type")
                    Return results
                End If
                log.AppendLine("Root keys: " & String.Join(", ", root.Keys))

                Dim featList As Object = Nothing
                If Not root.TryGetValue("features", featList) OrElse featList Is Nothing Then
                    log.AppendLine("FAIL: 'features' missing/null")
                    Return results
                End If
                ' JavaScriptSerializer can give JSON arrays as Object() or ArrayList; both are
                ' accepted, and anything else ends the parse with an empty list.
                Dim colFeaturesEnum As System.Collections.IEnumerable =
                TryCast(featList, System.Collections.ArrayList)
                If colFeaturesEnum Is Nothing AndAlso TypeOf featList Is Object() Then
                    colFeaturesEnum = CType(featList, Object())
                End If
                If colFeaturesEnum Is Nothing Then
                    log.AppendLine("FAIL: 'features' is " & featList.GetType().Name & " — expected ArrayList or Object() — cannot iterate")
                    Return results
                End If

                ' Total count.
                Dim total As Integer = 0
                ' A separate counting pass is made so the log can report how many features were
                ' accepted out of the total.
                For Each i In colFeaturesEnum
                    total += 1
                Next
                log.AppendLine("Features in response: " & total & "  (type=" & featList.GetType().Name & ")")

                ' Main loop.
                Dim n As Integer = 0
                For Each f In colFeaturesEnum
                    Dim feat = f
                    n += 1
                    ' Entries that are not JSON objects are skipped without a log line.
                    Dim featD As Dictionary(Of String, Object) = TryCast(feat, Dictionary(Of String, Object))
                    If featD Is Nothing Then Continue For
                    Dim reason As String = ""
                    Dim w As WeatherWarning = ParseFeature(featD, log, n, reason)
                    ' Accepted features need at least 3 points. Skip reasons are logged only for
                    ' the first 10 features to keep the log short.
                    If w IsNot Nothing AndAlso w.Polygon.Count >= 3 Then
                        results.Add(w)
                    ElseIf n <= 10 Then
                        log.AppendLine("  [" & n & "] SKIP: " & reason)
                    End If
                Next

                log.AppendLine("Accepted " & results.Count & " of " & total)

            Catch ex As Exception
                ' An exception ends the parse. Features accepted before it are still returned, and
                ' the error is shown in the status.
                log.AppendLine("EXCEPTION: " & ex.Message)
                log.AppendLine(ex.StackTrace)
                SetStatus("Parse error: " & ex.Message)
            End Try
            Return results
        End Function

        ''' <summary>
        ''' Convert one IEM GeoJSON Feature into a WeatherWarning.
        ''' Reads fields from the properties object. Returns Nothing for expired
        ''' features, missing data, or geometry with fewer than 3 points.
        ''' Sets reason to a user-visible string on skip.
        ''' </summary>
        Private Function ParseFeature(
        feat As Dictionary(Of String, Object),
        log As System.Text.StringBuilder,
        num As Integer,
        ByRef reason As String) As WeatherWarning

            ' Returns Nothing with a reason whenever a required part is missing. The caller
            ' applies the 3-point check again.
            Dim w = New WeatherWarning

            Dim props As Dictionary(Of String, Object) =
                TryCast(JGet(feat, "properties"), Dictionary(Of String, Object))
            If props Is Nothing Then
                reason = "properties null/wrong-type"
                Return Nothing
            End If
            ' Log property names on the FIRST feature only -- this is the
            ' record of what actual keys exist in the IEM sbw.py GeoJSON.
            If num = 1 Then
                ' The property keys are logged only for the first feature, which is enough to
                ' record the feed's field names.
                log.AppendLine("  [1] property keys: " & String.Join(", ", props.Keys))
            End If

            w.Phenomena = JStr(props, "phenomena")
            w.Significance = JStr(props, "significance")
            ' Both codes are required because the VTEC code, the style lookup and the type filter
            ' are all derived from them.
            If String.IsNullOrEmpty(w.Phenomena) OrElse String.IsNullOrEmpty(w.Significance) Then
                reason = "phenomena/significance blank — keys: " & String.Join(", ", props.Keys)
                Return Nothing
            End If
            ' For example, phenomena "SV" and significance "W" give "SV.W".
            w.VtecCode = w.Phenomena & "." & w.Significance
            w.Wfo = JStr(props, "wfo")
            w.Status = JStr(props, "status")
            w.WindTag = JStr(props, "windtag")
            w.HailTag = JStr(props, "hailtag")
            w.TornadoTag = JStr(props, "tornadotag")
            w.DamageTag = JStr(props, "damagetag")
            w.WaterspoutTag = JStr(props, "waterspouttag")
            w.WindThreat = JStr(props, "windthreat")
            w.HailThreat = JStr(props, "hailthreat")
            w.Href = JStr(props, "href")
            ' 'eventid' arrives as a JSON number (e.g. 34) -- ToString() handles it.
            Dim rawEid As Object = JGet(props, "eventid")
            ' Any JSON type is accepted through ToString; a missing id becomes an empty string.
            w.EventId = If(rawEid IsNot Nothing, rawEid.ToString(), "")

            Dim issueStr As String = JStr(props, "issue")
            Dim expireStr As String = JStr(props, "expire")
            Dim dt As DateTime
            ' With RoundtripKind, a string ending in Z or carrying an offset keeps its instant. A
            ' string with no offset is left unspecified, and ToUniversalTime treats it as local
            ' time. A time that cannot be parsed leaves the field at its default.
            If Not String.IsNullOrEmpty(issueStr) AndAlso
               DateTime.TryParse(issueStr, CultureInfo.InvariantCulture,
                                 DateTimeStyles.RoundtripKind, dt) Then
                w.IssueUtc = dt.ToUniversalTime()
            End If
            If Not String.IsNullOrEmpty(expireStr) AndAlso
               DateTime.TryParse(expireStr, CultureInfo.InvariantCulture,
                                 DateTimeStyles.RoundtripKind, dt) Then
                w.ExpireUtc = dt.ToUniversalTime()
            End If

            ' Already-expired warnings are skipped.
            If w.ExpireUtc <> DateTime.MinValue AndAlso w.ExpireUtc < DateTime.UtcNow Then
                ' A missing or unparseable expiry stays at DateTime.MinValue, and such features
                ' are kept rather than treated as expired.
                reason = w.VtecCode & " expired " & w.ExpireUtc.ToString("HH:mm") & "Z"
                Return Nothing
            End If

            Dim geom As Dictionary(Of String, Object) =
            TryCast(JGet(feat, "geometry"), Dictionary(Of String, Object))
            ' Geometry is required here; unlike the NWS parser, there is no zone fallback for IEM
            ' features.
            If geom Is Nothing Then
                reason = w.VtecCode & " — geometry null (unexpected for IEM SBW)"
                Return Nothing
            End If
            Dim geomType As String = JStr(geom, "type")
            ' Only one ring is kept (see ExtractRing), so the polygon has no holes and other parts
            ' of a MultiPolygon are dropped.
            w.Polygon = ExtractRing(geom, geomType)
            If w.Polygon.Count < 3 Then
                reason = w.VtecCode & " — " & geomType & " yielded only " & w.Polygon.Count & " pts"
                Return Nothing
            End If

            reason = "OK"
            Return w
        End Function

        ''' <summary>
        ''' Extract an exterior ring from a GeoJSON geometry dictionary into a
        ''' List(Of PointLatLng).  Handles both Polygon and MultiPolygon geometry
        ''' types, coordinate converted from GeoJSON [lon, lat] order to
        ''' PointLatLng(lat, lng) order.
        ''' 
        ''' GeoJSON coordinate nesting:
        '''   Polygon      -> coords(ringIdx)(vertexIdx)   -> [lon, lat]
        '''   MultiPolygon -> coords(polyIdx)(ringIdx)(vtx) -> [lon, lat]
        ''' 
        ''' Note: JavaScriptSerializer may return arrays-of-arrays as either Object()
        ''' or System.Collections.ArrayList; AsObjectArray bridges both representations.
        ''' </summary>
        Private Shared Function ExtractRing(geom As Dictionary(Of String, Object), geomType As String) As List(Of PointLatLng)

            ' Never throws: each failure path returns the points gathered so far, which may be
            ' empty.
            Dim pts As New List(Of PointLatLng)
            Try
                ' "coordinates" arrives as either Object() or ArrayList.
                Dim coordsAL As Object() = AsObjectArray(JGet(geom, "coordinates"))
                ' Missing or empty coordinates give an empty list, which callers reject through
                ' their 3-point check.
                If coordsAL Is Nothing OrElse coordsAL.Length = 0 Then Return pts

                Dim ringAL As Object() = Nothing
                ' Only Polygon and MultiPolygon are handled; any other geometry type leaves ringAL
                ' empty and yields no points.
                Select Case geomType
                    Case "Polygon"
                        ' coords(0) = exterior ring; AsObjectArray drills one level:
                        ' coordsAL(0) -> ringAL[point1, point2, ...], each pointAL = [lon, lat]
                        ringAL = AsObjectArray(coordsAL(0))
                    Case "MultiPolygon"
                        ' coords(0) = first sub-polygon's ring array
                        ' ringAL(0) = exterior ring of that sub-polygon
                        Dim poly0AL As Object() = AsObjectArray(coordsAL(0))
                        If poly0AL IsNot Nothing AndAlso poly0AL.Length > 0 Then
                            ringAL = AsObjectArray(poly0AL(0))
                        End If
                End Select

                If ringAL Is Nothing Then Return pts

                For Each pt As Object In ringAL
                    Dim pointAL As Object() = AsObjectArray(pt)
                    If pointAL IsNot Nothing AndAlso pointAL.Length >= 2 Then
                        ' GeoJSON puts longitude first, so [-93.6, 41.6] becomes PointLatLng(41.6,
                        ' -93.6). Points with fewer than two values are skipped.
                        Dim lng As Double = Convert.ToDouble(pointAL(0))
                        Dim lat As Double = Convert.ToDouble(pointAL(1))
                        pts.Add(New PointLatLng(lat, lng))
                    End If
                Next
            Catch
            End Try
            ' An exception from a malformed coordinate is swallowed, and the points read before it
            ' are returned.
            Return pts
        End Function

        ''' <summary>
        ''' Converts a deserialised JSON array value to Object() regardless of whether
        ''' the deserialiser returned an Object() or an ArrayList.
        ''' </summary>
        Private Shared Function AsObjectArray(value As Object) As Object()
            ' Returns Nothing for null and for any value that is not an array, such as a number or
            ' a string.
            If value Is Nothing Then
                Return Nothing
            ElseIf TypeOf value Is Object() Then
                Return CType(value, Object())
            ElseIf TypeOf value Is System.Collections.ArrayList Then
                ' ArrayList.ToArray builds a new Object() with the same elements.
                Return CType(value, System.Collections.ArrayList).ToArray()
            End If
            Return Nothing
        End Function

        Private Shared Function JGet(d As Dictionary(Of String, Object), k As String) As Object
            Dim v As Object = Nothing
            ' A missing key leaves v as Nothing instead of throwing.
            d.TryGetValue(k, v)
            Return v
        End Function

        Private Shared Function JStr(d As Dictionary(Of String, Object), k As String) As String
            Dim v As Object = JGet(d, k)
            ' Missing keys and JSON nulls both become an empty string. Other values are converted
            ' with ToString, so numbers also come back as text.
            Return If(v Is Nothing, "", v.ToString())
        End Function

#End Region

#Region " Warning Type Filter "

        ''' <summary>
        ''' Maps a warning's VTEC phenomena + significance to its
        ''' <see cref="WarningTypeFilter"/> category.
        '''   FireWeather -- VTEC code "FW.W" or "FW.A" (Red Flag Warning / Fire Weather Watch)
        '''   Warnings    -- significance "W"
        '''   Watches     -- significance "A"
        '''   Advisories  -- significance "Y"
        '''   Other       -- any other significance
        ''' </summary>
        Private Shared Function WarningToFilter(w As WeatherWarning) As WarningTypeFilter
            ' The fire weather codes are checked first, so "FW.A" counts as FireWeather and not as
            ' Watches. The comparison ignores case.
            Select Case If(w.VtecCode, "").ToUpperInvariant()
                Case "FW.W", "FW.A"
                    Return WarningTypeFilter.FireWeather
            End Select
            ' For example, "TO.A" gives Watches and "SV.W" gives Warnings. Any unknown or missing
            ' significance falls to Other.
            Select Case If(w.Significance, "").ToUpperInvariant()
                Case "W" : Return WarningTypeFilter.Warnings
                Case "A" : Return WarningTypeFilter.Watches
                Case "Y" : Return WarningTypeFilter.Advisories
                Case Else : Return WarningTypeFilter.Other
            End Select
        End Function

#End Region

#Region " Polygon Rebuild "

        Private Sub DisposePolygons()
            ' Brushes and pens are GDI objects, so they are disposed before the polygons are
            ' dropped. Callers run this on the UI thread, which owns the overlay collection.
            For Each p As GMapPolygon In _overlay.Polygons
                If p.Fill IsNot Nothing Then p.Fill.Dispose()
                If p.Stroke IsNot Nothing Then p.Stroke.Dispose()
            Next
            _overlay.Polygons.Clear()
        End Sub

        ''' <summary>
        ''' Rebuilds overlay polygons from the current _warnings list.
        ''' Called on the UI thread via UIInvoke.
        ''' </summary>
        Private Sub RebuildOverlayPolygons()
            ' Existing polygons are always cleared first, so a hidden or disabled overlay keeps no
            ' stale shapes. Show or Enable rebuilds them later.
            DisposePolygons()
            If Not _isEnabled OrElse Not _isVisible Then
                SafeRefresh()
            Else
                RebuildOverlayPolygonsCore()
            End If
        End Sub

        Private Sub RebuildOverlayPolygonsCore()
            ' Clears again so the core can also be called on its own without leaking the previous
            ' brushes and pens.
            DisposePolygons()

            Dim warningsCopy As List(Of WeatherWarning)
            SyncLock _lock
                ' The list is copied under the lock so a refresh can swap _warnings while this
                ' loop builds polygons.
                warningsCopy = New List(Of WeatherWarning)(_warnings)
            End SyncLock

            For Each w In warningsCopy
                If w.Polygon.Count < 3 Then Continue For
                ' Skip warning types not enabled in the current filter.
                If (_visibleTypes And WarningToFilter(w)) = 0 Then Continue For
                ' Warnings with fewer than 3 points or whose category is filtered out get no
                ' polygon, so they can no longer be clicked either.
                Dim style As WarningStyle = WarningStyle.ForVtec(w.VtecCode)
                ' Fill and stroke alpha follow the same arithmetic as the test rectangles. For
                ' example, a style fill alpha of 200 at opacity 0.5 gives 100.
                Dim fillColor As Color = Color.FromArgb(
            Math.Min(255, CInt(style.FillColor.A * _fillOpacity)),
            style.FillColor.R, style.FillColor.G, style.FillColor.B)
                Dim poly As New GMapPolygon(w.Polygon, w.EventId)
                poly.Fill = New SolidBrush(fillColor)
                poly.Stroke = New Pen(Color.FromArgb(CInt(255 * _borderOpacity),
                                     style.BorderColor.R, style.BorderColor.G, style.BorderColor.B),
                                     _lineWidth)
                ' Hit testing must be on for the map to raise OnPolygonClick for this polygon.
                poly.IsHitTestVisible = True
                ' OnMapPolygonClick reads the warning back from Tag.
                poly.Tag = w   ' store the warning for click handling
                _overlay.Polygons.Add(poly)
            Next

            ' Labels depend on the new polygon set, so a debounced repaint follows; several
            ' rebuilds in a row collapse into one repaint.
            ScheduleRepaint()
        End Sub

#End Region

#Region " Paint / Label / Border "

        ''' <summary>
        ''' Screen-space rectangles for each drawn label, built during each Paint.
        ''' Consulted by OnMapPolygonClick to suppress popups when the click lands on a label.
        ''' </summary>
        Private _labelHitRects As New Dictionary(Of Rectangle, WeatherWarning)()
        ''' <summary>
        ''' Guards the swap of _labelHitRects in Paint against the reads in both click handlers.
        ''' </summary>
        Private ReadOnly _hitLock As New Object()

        ''' <summary>The warning currently highlighted on the map.</summary>
        Private _highlightedWarning As WeatherWarning = Nothing

        ''' <summary>Draw a highlight ring for the given warning in the Paint handler.</summary>
        Public Sub HighlightWarning(w As WeatherWarning)
            ' Only the reference is stored; the ring is drawn on the next Paint from the warning's
            ' current polygon.
            _highlightedWarning = w
            ScheduleRepaint()
        End Sub

        ''' <summary>Remove any warning highlight ring.</summary>
        Public Sub ClearHighlight()
            ' Clearing the reference and repainting removes the ring, because OnMapPaint draws it
            ' only while a warning is set.
            _highlightedWarning = Nothing
            ScheduleRepaint()
        End Sub

        ''' <summary>
        ''' Draws warning polygon labels, stores their screen-space rectangles in
        ''' <see cref="_labelHitRects"/>, and draws the alert border if active.
        ''' </summary>
        Private Sub OnMapPaint(sender As Object, e As PaintEventArgs)
            ' When disabled or hidden, the handler returns before replacing _labelHitRects, so
            ' earlier rectangles remain; both click handlers make the same flag checks first and
            ' ignore them.
            If Not _isEnabled OrElse Not _isVisible Then Return

            ' Always rebuild the hit-rect cache (needed for click suppression).
            Dim freshRects As New Dictionary(Of Rectangle, WeatherWarning)()

            ' Draw highlight ring first (beneath labels and border)
            If _highlightedWarning IsNot Nothing AndAlso _highlightedWarning.Polygon.Count >= 3 Then
                ' The highlight is drawn before labels and the border so they sit on top. It
                ' ignores the VisibleTypes filter.
                DrawHighlight(e.Graphics, _highlightedWarning)
            End If

            ' With labels off, freshRects stays empty, so label clicks are no longer caught and
            ' every polygon click raises the event.
            If _showLabels Then
                Dim warningsCopy As List(Of WeatherWarning)
                SyncLock _lock
                    warningsCopy = New List(Of WeatherWarning)(_warnings)
                End SyncLock

                If warningsCopy.Count > 0 Then
                    ' Anti-aliasing is set on the shared Graphics and not restored, so the alert
                    ' border drawn afterwards also uses it.
                    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    e.Graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

                    For Each w In warningsCopy
                        If w.Polygon.Count < 3 Then Continue For
                        ' Skip warning types not enabled in the current filter.
                        If (_visibleTypes And WarningToFilter(w)) = 0 Then Continue For
                        Dim screenRect As Rectangle = DrawLabel(e.Graphics, w)
                        If screenRect <> Rectangle.Empty Then
                            ' Rectangles are dictionary keys, so two labels with exactly the same
                            ' box keep only the later warning.
                            freshRects(screenRect) = w
                        End If
                    Next
                End If
            End If

            SyncLock _hitLock
                ' The new dictionary replaces the old one whole, so a click never sees a
                ' half-built set.
                _labelHitRects = freshRects
            End SyncLock

            ' The border is drawn last so it frames the map above polygons, labels and highlight.
            If _alertBorderVisible Then DrawAlertBorder(e.Graphics)
        End Sub

        Private Sub DrawAlertBorder(g As Graphics)
            ' A pen is centered on the rectangle edge, so the inset of half the width keeps the
            ' stroke inside. For example, width 8 gives the rectangle (4, 4, Width-8, Height-8),
            ' and its stroke covers pixels 0 to 8 from each edge.
            Dim halfW As Integer = _alertBorderWidth \ 2
            Dim rect As New Rectangle(halfW, halfW,
                                      _map.Width - _alertBorderWidth,
                                      _map.Height - _alertBorderWidth)
            Dim c As Color = Color.FromArgb(
            CInt(255 * _alertBorderOpacity),
            _alertBorderColor.R, _alertBorderColor.G, _alertBorderColor.B)
            Using p As New Pen(c, _alertBorderWidth)
                g.DrawRectangle(p, rect)
            End Using
        End Sub

        Private Sub DrawHighlight(g As Graphics, w As WeatherWarning)
            Dim pts As New List(Of Point)
            For Each pt As PointLatLng In w.Polygon
                ' Converts each vertex to control-local pixels for the current position and zoom,
                ' so the ring follows panning and zooming on every paint.
                Dim lp As GPoint = _map.FromLatLngToLocal(pt)
                pts.Add(New Point(CInt(lp.X), CInt(lp.Y)))
            Next
            If pts.Count < 3 Then Return
            Dim arr As Point() = pts.ToArray()
            Dim phenColor As System.Drawing.Color = WarningStyle.ForVtec(w.VtecCode).BorderColor
            Dim origSmooth As Drawing2D.SmoothingMode = g.SmoothingMode
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Try
                ' The pen is 4 pixels wider than the polygon stroke, so the ring shows around the
                ' border. For example, the default 4 becomes 8.
                Using pen As New Pen(
                    Color.FromArgb(255, phenColor.R, phenColor.G, phenColor.B),
                    _lineWidth + 4.0F)
                    g.DrawPolygon(pen, arr)
                End Using
            Finally
                ' The caller's smoothing mode is restored even if drawing throws, so later drawing
                ' on this Graphics is unaffected.
                g.SmoothingMode = origSmooth
            End Try
        End Sub

        ''' <summary>
        ''' Draws a label near the centroid of the warning polygon.
        ''' Returns the screen-space rectangle of the drawn label, or an empty
        ''' rectangle if no label was drawn.
        ''' </summary>
        Private Function DrawLabel(g As Graphics, w As WeatherWarning) As Rectangle
            ' The position is recomputed from the map projection on every paint, so labels follow
            ' pan and zoom.
            Dim pts As New List(Of Point)
            For Each pt As PointLatLng In w.Polygon
                Dim lp As GPoint = _map.FromLatLngToLocal(pt)
                pts.Add(New Point(CInt(lp.X), CInt(lp.Y)))
            Next
            If pts.Count < 3 Then Return Rectangle.Empty

            Dim sumX As Long = 0, sumY As Long = 0
            For Each pnt As Point In pts : sumX += pnt.X : sumY += pnt.Y : Next
            ' The anchor is the plain average of the vertices, not the area centroid, using
            ' integer division. For a closed square (0,0),(10,0),(10,10),(0,10),(0,0), the sums
            ' are 20 and 20 over 5 points, giving (4,4). The repeated closing vertex pulls the
            ' anchor toward the first corner.
            Dim cx As Integer = CInt(sumX \ pts.Count)
            Dim cy As Integer = CInt(sumY \ pts.Count)

            Dim bounds As New Rectangle(0, 0, _map.Width, _map.Height)
            ' Labels whose anchor lies outside the visible control are not drawn and get no hit
            ' rectangle.
            If Not bounds.Contains(cx, cy) Then Return Rectangle.Empty

            Dim text As String = w.DisplayLabel
            If String.IsNullOrEmpty(text) Then Return Rectangle.Empty

            Dim textSz As SizeF = g.MeasureString(text, _labelFont)
            ' The box pads the text by 5 pixels on each side and 3 above and below. For a 40x12
            ' text size, the box is 50x18 and the radius is 9, so the arcs are 18 pixels wide and
            ' the ends are fully round.
            Dim boxW As Integer = CInt(textSz.Width) + 10
            Dim boxH As Integer = CInt(textSz.Height) + 6
            Dim boxX As Integer = cx - boxW \ 2
            Dim boxY As Integer = cy - boxH \ 2
            Dim radius As Integer = boxH \ 2

            Dim phenColor As Color = WarningStyle.ForVtec(w.VtecCode).BorderColor

            ' Draw pill background and coloured rim border.
            Using pill As New Drawing2D.GraphicsPath()
                ' Four quarter arcs in the corners, joined by CloseFigure, make a rounded
                ' rectangle; when the radius is half the height, this forms a pill.
                pill.AddArc(boxX, boxY, radius * 2, radius * 2, 180, 90)
                pill.AddArc(boxX + boxW - radius * 2, boxY, radius * 2, radius * 2, 270, 90)
                pill.AddArc(boxX + boxW - radius * 2, boxY + boxH - radius * 2, radius * 2, radius * 2, 0, 90)
                pill.AddArc(boxX, boxY + boxH - radius * 2, radius * 2, radius * 2, 90, 90)
                pill.CloseFigure()
                ' All label alphas scale with the border opacity. For example, at 0.5 the
                ' background alpha is 100, the rim 110 and the text 128.
                Using pillBrush As New SolidBrush(Color.FromArgb(CInt(200 * _borderOpacity), 20, 20, 20))
                    g.FillPath(pillBrush, pill)
                End Using
                Using pillPen As New Pen(Color.FromArgb(CInt(220 * _borderOpacity), phenColor.R, phenColor.G, phenColor.B), 1.0F)
                    g.DrawPath(pillPen, pill)
                End Using
            End Using

            ' Draw the warning name text.
            Using textBrush As New SolidBrush(Color.FromArgb(CInt(255 * _borderOpacity), 255, 255, 255))
                ' The text starts at the padding offset, so it sits centered in the box measured
                ' above.
                g.DrawString(text, _labelFont, textBrush, boxX + 5, boxY + 3)
            End Using

            ' Return the screen rectangle for click-suppression lookup.
            Return New Rectangle(boxX, boxY, boxW, boxH)
        End Function

#End Region

#Region " GMapControl Integration "

        ''' <summary>
        ''' Routes polygon clicks to <see cref="WarningClicked"/>.
        ''' Label clicks are suppressed via _labelHitRects.
        ''' Only left-clicks raise the event.
        ''' </summary>
        Private Sub OnMapPolygonClick(item As GMapPolygon, e As MouseEventArgs)
            ' Right clicks, and clicks while disabled or hidden, are ignored.
            If Not _isEnabled OrElse Not _isVisible OrElse e.Button <> MouseButtons.Left Then Return

            ' Check the hit-rect cache under lock (updated at end of each Paint).
            SyncLock _hitLock
                ' A click inside any label box is left to OnMapMouseClick, so a label over a
                ' polygon raises WarningClicked only from there.
                For Each lbl In _labelHitRects.Keys
                    If lbl.Contains(e.Location) Then Return
                Next
            End SyncLock

            ' Polygons without a WeatherWarning in Tag raise nothing.
            Dim w As WeatherWarning = TryCast(item.Tag, WeatherWarning)
            If w IsNot Nothing Then
                RaiseEvent WarningClicked(Me, New WarningClickedEventArgs(w))
            End If
        End Sub

        ''' <summary>
        ''' MouseClick handler for label clicks; raises WarningClicked.
        ''' Snapshots _labelHitRects under _hitLock (no nested locking).
        ''' </summary>
        Private Sub OnMapMouseClick(sender As Object, e As MouseEventArgs)
            ' Only left clicks while enabled and visible are matched against label boxes.
            If Not _isEnabled OrElse Not _isVisible Then Return
            If e.Button <> MouseButtons.Left Then Return

            Dim rectsCopy As Dictionary(Of Rectangle, WeatherWarning)
            SyncLock _hitLock
                ' The dictionary is copied under the lock so the event below is raised without
                ' holding _hitLock.
                rectsCopy = New Dictionary(Of Rectangle, WeatherWarning)(_labelHitRects)
            End SyncLock

            For Each pair In rectsCopy
                ' Only the first matching box raises the event; with overlapping labels, which one
                ' wins depends on dictionary order.
                If pair.Key.Contains(e.Location) Then
                    RaiseEvent WarningClicked(Me, New WarningClickedEventArgs(pair.Value))
                    Return
                End If
            Next
        End Sub

#End Region

#Region " Fire Weather Parsers "

        ''' <summary>
        ''' NWS Fire Weather API parser.
        ''' Expected input: NwsFireWeatherUrl -- Features array, each with
        ''' properties.event (raw NWS name e.g. "Red Flag Warning"),
        ''' properties.parameters.VTEC (raw VTEC array), and geometry (GeoJSON).
        ''' Maps event names to VTEC codes (FW.W = Red Flag Warning,
        ''' FW.A = Fire Weather Watch). Only ACTUAL-status, non-CANCEL, non-ERROR
        ''' entries are included; alerts without geometry are resolved through
        ''' their affected zones.
        ''' </summary>
        Private Function ParseNwsFireWeather(json As String, log As System.Text.StringBuilder) As List(Of WeatherWarning)
            ' Every skipped or accepted alert is logged. Exceptions end the parse and return what
            ' was collected so far.
            Dim results As New List(Of WeatherWarning)
            log.AppendLine("--- ParseNwsFireWeather ---")
            Try
                Dim ser As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                Dim root As Dictionary(Of String, Object) = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
                If root Is Nothing Then
                    log.AppendLine("NWS: deserialise returned null")
                    Return results
                End If

                Dim featList As Object = Nothing
                If Not root.TryGetValue("features", featList) OrElse featList Is Nothing Then
                    log.AppendLine("NWS: 'features' missing")
                    Return results
                End If
                Dim featEnum As System.Collections.IEnumerable =
                    TryCast(featList, System.Collections.ArrayList)
                If featEnum Is Nothing AndAlso TypeOf featList Is Object() Then
                    featEnum = CType(featList, Object())
                End If
                If featEnum Is Nothing Then
                    Return results
                End If
                Dim n As Integer = 0

                For Each f In featEnum
                    n += 1
                    Dim featD As Dictionary(Of String, Object) = TryCast(f, Dictionary(Of String, Object))
                    If featD Is Nothing Then Continue For
                    Dim props As Dictionary(Of String, Object) =
                            TryCast(JGet(featD, "properties"), Dictionary(Of String, Object))
                    If props Is Nothing Then Continue For

                    ' Only these two event names are mapped, both to phenomena "FW"; any other
                    ' event is skipped without a log line.
                    Dim ev As String = JStr(props, "event").ToUpperInvariant()

                    Dim phen, sig As String
                    Select Case ev
                        Case "RED FLAG WARNING" : phen = "FW" : sig = "W"
                        Case "FIRE WEATHER WATCH" : phen = "FW" : sig = "A"
                        Case Else : Continue For
                    End Select

                    Dim alertStatus As String = JStr(props, "status").ToUpperInvariant()
                    Dim msgType As String = JStr(props, "messageType").ToUpperInvariant()
                    ' Only actual alerts are kept, and cancellations and error messages are
                    ' dropped even if the query returned them.
                    If alertStatus <> "ACTUAL" OrElse msgType = "CANCEL" OrElse msgType = "ERROR" Then Continue For

                    Dim w As New WeatherWarning()
                    w.Phenomena = phen
                    w.Significance = sig
                    w.VtecCode = phen & "." & sig
                    ' The sender name is used as the office label; the VTEC office code fills in
                    ' only when the sender name is empty.
                    w.Wfo = JStr(props, "senderName")

                    Dim params As Dictionary(Of String, Object) =
                            TryCast(JGet(props, "parameters"), Dictionary(Of String, Object))
                    If params IsNot Nothing Then
                        ' Only an array delivered as Object() is read. The first VTEC string
                        ' supplies the office and the event number.
                        Dim vtecArr As Object() = TryCast(JGet(params, "VTEC"), Object())
                        If vtecArr IsNot Nothing AndAlso vtecArr.Length > 0 Then
                            ' Slashes are trimmed and the string is split on dots. For example,
                            ' "/O.NEW.ABCD.FW.W.0012.x/" gives ABCD at index 2 and "0012" at index
                            ' 5.
                            Dim parts() As String = vtecArr(0).ToString().Trim("/"c).Split("."c)
                            If parts.Length >= 6 Then
                                If String.IsNullOrEmpty(w.Wfo) Then w.Wfo = parts(2)
                                w.EventId = parts(5)
                            End If
                        End If
                    End If

                    Dim area As String = JStr(props, "areaDesc")
                    ' Without a VTEC event number, the area description is used as the event id.
                    If String.IsNullOrEmpty(w.EventId) Then w.EventId = area

                    Dim sentStr As String = JStr(props, "sent")
                    Dim endsStr As String = JStr(props, "ends")
                    Dim expiresStr As String = JStr(props, "expires")
                    ' "ends" is preferred, and "expires" is used only when "ends" is empty.
                    Dim expStr As String = If(String.IsNullOrEmpty(endsStr), expiresStr, endsStr)

                    Dim dt As DateTime
                    If Not String.IsNullOrEmpty(sentStr) AndAlso
                           DateTime.TryParse(sentStr, CultureInfo.InvariantCulture,
                                             DateTimeStyles.RoundtripKind, dt) Then
                        w.IssueUtc = dt.ToUniversalTime()
                    End If
                    If Not String.IsNullOrEmpty(expStr) AndAlso
                           DateTime.TryParse(expStr, CultureInfo.InvariantCulture,
                                             DateTimeStyles.RoundtripKind, dt) Then
                        w.ExpireUtc = dt.ToUniversalTime()
                    End If
                    ' Already-ended alerts are dropped; a missing expiry keeps the alert.
                    If w.ExpireUtc <> DateTime.MinValue AndAlso w.ExpireUtc < DateTime.UtcNow Then Continue For

                    Dim geom As Dictionary(Of String, Object) =
                            TryCast(JGet(featD, "geometry"), Dictionary(Of String, Object))

                    ' An alert without its own geometry is drawn as the union of its affected
                    ' zones, one record per zone.
                    If geom Is Nothing Then
                        Dim zones As Object = JGet(props, "affectedZones")
                        Dim zoneArr As Object() = TryCast(zones, Object())
                        If zoneArr Is Nothing Then
                            Dim zAL As System.Collections.ArrayList =
                                TryCast(zones, System.Collections.ArrayList)
                            If zAL IsNot Nothing Then zoneArr = zAL.ToArray()
                        End If

                        If zoneArr Is Nothing OrElse zoneArr.Length = 0 Then
                            log.AppendLine("  NWS [" & n & "] " & w.VtecCode &
                                           " SKIPPED (no geometry, no affectedZones) | area: " & area)
                            Continue For
                        End If

                        ' The alert carries no geometry: resolve each affected zone
                        ' to its polygon instead.
                        EnsureZoneCacheLoaded()

                        ' The disk cache is loaded once per process before any lookup. anyDrawn
                        ' tracks whether this alert produced any record, and zoneCacheChanged
                        ' whether a save is needed.
                        Dim anyDrawn As Boolean = False
                        Dim zoneCacheChanged As Boolean = False
                        For Each zr As Object In zoneArr
                            Dim zoneUrl As String = zr.ToString().Trim()
                            If String.IsNullOrEmpty(zoneUrl) Then Continue For

                            ' The zone id is the last path segment of the zone URL, in upper case.
                            ' For example, ".../zones/fire/ABZ123" gives "ABZ123".
                            Dim zoneId As String = zoneUrl.Substring(zoneUrl.LastIndexOf("/"c) + 1).ToUpperInvariant()

                            ' Zone polygon: from persistent in-memory cache first,
                            ' then fetch from NWS once and persist to disk.
                            ' Eliminates per-refresh network traffic for Fire Weather zones.
                            Dim zonePtsNullable As List(Of PointLatLng) = Nothing
                            SyncLock _zoneLock
                                ' Only the lookup holds the lock; the network fetch below runs
                                ' without it, so other readers are not blocked during a download.
                                _zoneCache.TryGetValue(zoneId, zonePtsNullable)
                            End SyncLock

                            If zonePtsNullable Is Nothing Then
                                ' Cache miss -- fetch polygon from the NWS network API once.
                                Try
                                    ' On a miss, the zone is downloaded on the refresh thread with
                                    ' the normal retry settings. This time is not covered by the
                                    ' worker's join budget.
                                    zonePtsNullable = ExtractZonePolygon(
                                        DownloadJsonFromUrl(zoneUrl, "application/geo+json"))
                                    If zonePtsNullable IsNot Nothing AndAlso zonePtsNullable.Count >= 3 Then
                                        SyncLock _zoneLock
                                            ' Only shapes with at least 3 points are cached, so a
                                            ' failed or empty zone is requested again on the next
                                            ' refresh.
                                            _zoneCache(zoneId) = zonePtsNullable
                                        End SyncLock
                                        zoneCacheChanged = True
                                        log.AppendLine("  NWS zone " & zoneId & " fetched: " & zonePtsNullable.Count & " pts")
                                    Else
                                        log.AppendLine("  NWS zone " & zoneId & " fetch returned no polygon")
                                        zonePtsNullable = Nothing
                                    End If
                                Catch ex As Exception
                                    log.AppendLine("  NWS zone " & zoneId & " fetch failed: " & ex.Message)
                                    zonePtsNullable = Nothing
                                End Try
                            Else
                                log.AppendLine("  NWS zone " & zoneId & " from cache")
                            End If

                            ' Each resolved zone becomes its own record that shares the alert's
                            ' codes, office, event id and times.
                            If zonePtsNullable IsNot Nothing AndAlso zonePtsNullable.Count >= 3 Then
                                Dim zw As New WeatherWarning()
                                zw.Phenomena = w.Phenomena : zw.Significance = w.Significance
                                zw.VtecCode = w.VtecCode : zw.Wfo = w.Wfo : zw.EventId = w.EventId
                                zw.IssueUtc = w.IssueUtc : zw.ExpireUtc = w.ExpireUtc
                                zw.Status = "NEW"
                                zw.Polygon = zonePtsNullable
                                results.Add(zw)
                                anyDrawn = True
                                log.AppendLine("  NWS [" & n & "] " & zw.VtecCode & " ACCEPTED (zone polygon) | zone: " & zoneId & " | area: " & area & " | pts: " & zonePtsNullable.Count & " | issued: " &
                            If(zw.IssueUtc <> DateTime.MinValue, zw.IssueUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown") &
                            " | expires: " &
                            If(zw.ExpireUtc <> DateTime.MinValue, zw.ExpireUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown"))
                            End If
                        Next
                        If Not anyDrawn Then
                            log.AppendLine("  NWS [" & n & "] " & w.VtecCode &
                                               " SKIPPED (zone fetch yielded no polygon) | area: " & area)
                        End If
                        ' The file is written at most once per alert, and only when a new zone was
                        ' added.
                        If zoneCacheChanged Then SaveZoneCacheToDisk()
                        Continue For
                    End If

                    ' Alerts with their own geometry use the same single-ring extraction as the
                    ' IEM feed.
                    w.Polygon = ExtractRing(geom, JStr(geom, "type"))
                    If w.Polygon.Count < 3 Then
                        log.AppendLine("  NWS [" & n & "] " & w.VtecCode &
                                   " SKIPPED (<3 polygon points) | geomType: " & JStr(geom, "type") & " | area: " & area)
                        Continue For
                    End If

                    ' Status is set to "NEW" for every accepted fire weather record; the feed's
                    ' own status is not copied.
                    w.Status = "NEW"
                    results.Add(w)
                    log.AppendLine("  NWS [" & n & "] " & w.VtecCode & " ACCEPTED | area: " & area &
                               " | wfo: " & w.Wfo & " | eventId: " & w.EventId &
                               " | issued: " & If(w.IssueUtc <> DateTime.MinValue, w.IssueUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown") &
                               " | expires: " & If(w.ExpireUtc <> DateTime.MinValue, w.ExpireUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown") &
                               " | pts: " & w.Polygon.Count & " | geomType: " & JStr(geom, "type"))
                Next
            Catch ex As Exception
                ' Exceptions are only logged here, not shown in the status, and records accepted
                ' before the failure are still returned.
                log.AppendLine("NWS parse EXCEPTION: " & ex.Message)
            End Try
            Return results
        End Function

        ''' <summary>
        ''' SPC watch GeoJSON parser for IEM mesonet.
        ''' Expected input: SpcWatchUrl -- root contains features,
        ''' each feature with a Polygon/MultiPolygon geometry and properties.type (TOR/SVR),
        ''' properties.number, properties.spcurl, properties.issue / expire (ISO strings).
        ''' Every polygon ring in the geometry becomes its own WeatherWarning record;
        ''' all share the same eventId / spcurl.
        ''' </summary>
        Private Function ParseSpcWatches(json As String, log As System.Text.StringBuilder) As List(Of WeatherWarning)
            ' Watches expand to one record per ring. Exceptions end the parse with the records
            ' collected so far.
            Dim results As New List(Of WeatherWarning)
            log.AppendLine("--- ParseSpcWatches ---")
            Try
                Dim ser As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                Dim root As Dictionary(Of String, Object) = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
                If root Is Nothing Then
                    log.AppendLine("SPC: deserialise returned null")
                    Return results
                End If

                Dim featList As Object = Nothing
                If Not root.TryGetValue("features", featList) OrElse featList Is Nothing Then
                    log.AppendLine("SPC: 'features' missing")
                    Return results
                End If
                Dim featEnum As System.Collections.IEnumerable =
                    TryCast(featList, System.Collections.ArrayList)
                If featEnum Is Nothing AndAlso TypeOf featList Is Object() Then
                    featEnum = CType(featList, Object())
                End If
                If featEnum Is Nothing Then
                    Return results
                End If
                Dim n As Integer = 0

                For Each f In featEnum
                    n += 1
                    Dim featD As Dictionary(Of String, Object) = TryCast(f, Dictionary(Of String, Object))
                    If featD Is Nothing Then Continue For

                    Dim props As Dictionary(Of String, Object) =
                            TryCast(JGet(featD, "properties"), Dictionary(Of String, Object))
                    If props Is Nothing Then Continue For

                    ' TOR maps to "TO" and SVR to "SV"; other types are logged and skipped.
                    Dim spcType As String = JStr(props, "type").ToUpperInvariant()
                    Dim phen As String
                    Select Case spcType
                        Case "TOR" : phen = "TO"
                        Case "SVR" : phen = "SV"
                        Case Else
                            log.AppendLine("  SPC [" & n & "] unknown type '" & spcType & "' — skipped")
                            Continue For
                    End Select

                    Dim base As New WeatherWarning()
                    base.Phenomena = phen
                    base.Significance = "A"
                    ' Every record from this feed is a watch, so its code ends in ".A";
                    ' PointInWarning therefore never returns SPC watches.
                    base.VtecCode = phen & ".A"
                    base.EventId = JStr(props, "number")
                    base.Href = JStr(props, "spcurl")
                    base.Status = "NEW"

                    Dim issStr As String = JStr(props, "issue")
                    Dim expStr As String = JStr(props, "expire")
                    Dim dt As DateTime
                    If Not String.IsNullOrEmpty(issStr) AndAlso
                           DateTime.TryParse(issStr, CultureInfo.InvariantCulture,
                                             DateTimeStyles.RoundtripKind, dt) Then
                        base.IssueUtc = dt.ToUniversalTime()
                    End If
                    If Not String.IsNullOrEmpty(expStr) AndAlso
                           DateTime.TryParse(expStr, CultureInfo.InvariantCulture,
                                             DateTimeStyles.RoundtripKind, dt) Then
                        base.ExpireUtc = dt.ToUniversalTime()
                    End If

                    ' A watch whose expiry has passed is skipped; a missing expiry keeps it.
                    If base.ExpireUtc <> DateTime.MinValue AndAlso base.ExpireUtc < DateTime.UtcNow Then
                        log.AppendLine("  SPC [" & n & "] " & base.VtecCode & " #" & base.EventId & " expired — skipped")
                        Continue For
                    End If

                    Dim geom As Dictionary(Of String, Object) =
                            TryCast(JGet(featD, "geometry"), Dictionary(Of String, Object))
                    If geom Is Nothing Then
                        log.AppendLine("  SPC [" & n & "] " & base.VtecCode & " SKIPPED (no geometry)")
                        Continue For
                    End If

                    Dim geomType As String = JStr(geom, "type")
                    ' The coordinates are read here rather than through ExtractRing, because every
                    ' sub-polygon is needed, not only the first.
                    Dim coordsAL As Object() = AsObjectArray(JGet(geom, "coordinates"))
                    If coordsAL Is Nothing OrElse coordsAL.Length = 0 Then
                        log.AppendLine("  SPC [" & n & "] " & base.VtecCode & " SKIPPED (empty coordinates)")
                        Continue For
                    End If

                    Dim polyRings As New List(Of Object())
                    ' For a MultiPolygon, the exterior ring of each sub-polygon is kept and holes
                    ' are dropped; a Polygon gives only its exterior ring. Other geometry types
                    ' give no rings and no log line.
                    If geomType = "MultiPolygon" Then
                        For Each polyObj In coordsAL
                            Dim polyAL As Object() = AsObjectArray(polyObj)
                            If polyAL IsNot Nothing AndAlso polyAL.Length > 0 Then
                                Dim ringAL As Object() = AsObjectArray(polyAL(0))
                                If ringAL IsNot Nothing Then polyRings.Add(ringAL)
                            End If
                        Next
                    ElseIf geomType = "Polygon" Then
                        Dim ringAL As Object() = AsObjectArray(coordsAL(0))
                        If ringAL IsNot Nothing Then polyRings.Add(ringAL)
                    End If

                    ' Convert every ring to PointLatLng(lat, lng)
                    Dim polyIdx As Integer = 0
                    For Each ringAL In polyRings
                        polyIdx += 1
                        Dim pts As New List(Of PointLatLng)
                        For Each pt As Object In ringAL
                            Dim pointAL As Object() = AsObjectArray(pt)
                            If pointAL IsNot Nothing AndAlso pointAL.Length >= 2 Then
                                Try
                                    ' The index order is swapped from GeoJSON [lon, lat]. A point
                                    ' that fails to convert is dropped alone, without ending the
                                    ' ring.
                                    pts.Add(New PointLatLng(
                                    Convert.ToDouble(pointAL(1)),
                                    Convert.ToDouble(pointAL(0))))
                                Catch
                                End Try
                            End If
                        Next
                        ' A ring left with fewer than 3 valid points is skipped and logged, while
                        ' the watch's other rings are still kept.
                        If pts.Count < 3 Then
                            log.AppendLine("  SPC [" & n & "] poly " & polyIdx & " < 3 pts — skipped")
                            Continue For
                        End If
                        ' Each ring gets its own record copying the shared fields. For example, a
                        ' MultiPolygon with two parts gives two records with the same EventId and
                        ' Href.
                        Dim w As New WeatherWarning()
                        w.Phenomena = base.Phenomena : w.Significance = base.Significance
                        w.VtecCode = base.VtecCode : w.EventId = base.EventId
                        w.Href = base.Href : w.IssueUtc = base.IssueUtc
                        w.ExpireUtc = base.ExpireUtc : w.Status = base.Status
                        w.Polygon = pts
                        results.Add(w)
                        log.AppendLine("  SPC [" & n & "] " & w.VtecCode & " #" & w.EventId & " ACCEPTED poly " & polyIdx &
                                   " | pts: " & pts.Count & " | issued: " &
                                   If(w.IssueUtc <> DateTime.MinValue, w.IssueUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown") &
                                   " | expires: " &
                                   If(w.ExpireUtc <> DateTime.MinValue, w.ExpireUtc.ToLocalTime().ToString("MM/dd HH:mm"), "unknown"))
                    Next
                Next
            Catch ex As Exception
                ' Exceptions are logged only; the status is not changed.
                log.AppendLine("SPC parse EXCEPTION: " & ex.Message)
            End Try
            Return results
        End Function

#End Region

#Region " Zone Polygon Persistence "

        ''' <summary>
        ''' Persisted in-memory cache: NWS Forecast Zone ID -> polygon ring (ExtractZonePolygon output).
        ''' Populated on first EnsureZoneCacheLoaded() call (loads from disk) and on every successful
        ''' per-zone network fetch inside ParseNwsFireWeather.  Eliminates repeated network requests
        ''' for the same zones across consecutive RefreshWorker calls.
        ''' </summary>
        Private Shared ReadOnly _zoneCache As New Dictionary(Of String, List(Of PointLatLng))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The cache is Shared, with keys that ignore case, so every manager in the process shares
        ''' one zone table; the lock guards it and the loaded flag.
        ''' </summary>
        Private Shared ReadOnly _zoneLock As New Object()
        ''' <summary>
        ''' Set once the disk file has been read, or read has been attempted, and reset only by
        ''' RefreshZoneCache.
        ''' </summary>
        Private Shared _zoneCacheLoaded As Boolean = False

        ''' <summary>
        ''' Disk location for the persisted zone polygon cache.
        ''' NWS forecast zone geometry changes rarely, so it is kept until
        ''' RefreshZoneCache() clears it.
        ''' </summary>
        Private Shared ReadOnly _zoneCachePath As String =
            IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "WeatherWarningsOverlay", "ZoneCache.json")

        ''' <summary>Loads the zone polygon cache from disk into <see cref="_zoneCache"/> once per process.</summary>
        Private Shared Sub EnsureZoneCacheLoaded()
            ' The whole load runs under _zoneLock, so concurrent callers wait and then see the
            ' flag already set.
            SyncLock _zoneLock
                If _zoneCacheLoaded Then Return
                ' An unreadable or corrupt file therefore leaves the cache empty, and zones are
                ' fetched from the network instead.
                _zoneCacheLoaded = True  ' mark loaded even on error -- avoids repeated disk reads

                Try
                    If Not IO.File.Exists(_zoneCachePath) Then Return
                    Dim json As String = IO.File.ReadAllText(_zoneCachePath, Text.Encoding.UTF8)
                    If String.IsNullOrWhiteSpace(json) Then Return

                    Dim ser As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                    Dim root As Dictionary(Of String, Object) = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
                    If root Is Nothing Then Return

                    For Each kv As KeyValuePair(Of String, Object) In root
                        ' Keys are upper-cased to match the zone ids built in ParseNwsFireWeather.
                        Dim zoneId As String = kv.Key.ToUpperInvariant()
                        Dim pts As New List(Of PointLatLng)
                        Dim rawArr As Object() = AsObjectArray(kv.Value)
                        If rawArr IsNot Nothing Then
                            For Each pt As Object In rawArr
                                Dim p As Object() = AsObjectArray(pt)
                                If p IsNot Nothing AndAlso p.Length >= 2 Then
                                    ' Each stored pair is [lat, lng], the order
                                    ' SaveZoneCacheToDisk writes, so it goes directly into
                                    ' PointLatLng(lat, lng) without a swap.
                                    pts.Add(New PointLatLng(Convert.ToDouble(p(0)), Convert.ToDouble(p(1))))
                                End If
                            Next
                            ' Entries with fewer than 3 points are dropped instead of being
                            ' cached.
                            If pts.Count >= 3 Then _zoneCache(zoneId) = pts
                        End If
                    Next
                Catch
                End Try
            End SyncLock
        End Sub

        ''' <summary>Writes the current in-memory zone cache to disk as a JSON object.</summary>
        Private Shared Sub SaveZoneCacheToDisk()
            Try
                ' The entries are copied under the lock and the text is built outside it; the
                ' point lists are shared, not duplicated.
                Dim snapshot As New Dictionary(Of String, List(Of PointLatLng))
                SyncLock _zoneLock
                    For Each kv As KeyValuePair(Of String, List(Of PointLatLng)) In _zoneCache
                        snapshot(kv.Key) = kv.Value
                    Next
                End SyncLock

                ' The file format is one JSON object mapping zone id to a list of [lat, lng]
                ' pairs. For example, {"ABZ123":[[41.5,-93.2],...]}.
                Dim sb As New System.Text.StringBuilder("{")
                Dim first As Boolean = True
                For Each kv As KeyValuePair(Of String, List(Of PointLatLng)) In snapshot
                    If Not first Then sb.Append(",")
                    first = False
                    sb.Append("""")
                    sb.Append(kv.Key)
                    sb.Append(""":[")
                    Dim fp As Boolean = True
                    For Each pt As PointLatLng In kv.Value
                        If Not fp Then sb.Append(",")
                        fp = False
                        sb.Append("[")
                        ' Numbers are written with the invariant culture, so 41.5 stays "41.5" and
                        ' not "41,5", which the JSON reader would reject.
                        sb.Append(pt.Lat.ToString(CultureInfo.InvariantCulture))
                        sb.Append(",")
                        sb.Append(pt.Lng.ToString(CultureInfo.InvariantCulture))
                        sb.Append("]")
                    Next
                    sb.Append("]")
                Next
                sb.Append("}")

                Dim dir As String = IO.Path.GetDirectoryName(_zoneCachePath)
                ' The folder under ApplicationData is created on first save. Any I/O failure is
                ' ignored, and the in-memory cache still works.
                If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
                IO.File.WriteAllText(_zoneCachePath, sb.ToString(), Text.Encoding.UTF8)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Parses a NWS api.weather.gov zone GeoJSON response and returns
        ''' the first exterior ring as a List(Of PointLatLng), or Nothing on any failure.
        ''' Called whenever a fire weather alert has no geometry of its own.
        ''' </summary>
        Private Shared Function ExtractZonePolygon(json As String) As List(Of PointLatLng)
            ' Returns Nothing on any failure, so callers only need to test for Nothing or fewer
            ' than 3 points.
            Try
                Dim ser As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                Dim root As Dictionary(Of String, Object) = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
                If root Is Nothing Then Return Nothing

                Dim geom As Dictionary(Of String, Object) = Nothing
                ' A bare Feature uses its own geometry; a FeatureCollection uses the geometry of
                ' its first feature only.
                Select Case JStr(root, "type").ToUpperInvariant()
                    Case "FEATURE"
                        geom = TryCast(JGet(root, "geometry"), Dictionary(Of String, Object))
                    Case "FEATURECOLLECTION"
                        Dim featArr As Object() = AsObjectArray(JGet(root, "features"))
                        If featArr IsNot Nothing AndAlso featArr.Length > 0 Then
                            Dim f0 As Dictionary(Of String, Object) = TryCast(featArr(0), Dictionary(Of String, Object))
                            If f0 IsNot Nothing Then geom = TryCast(JGet(f0, "geometry"), Dictionary(Of String, Object))
                        End If
                End Select

                If geom Is Nothing Then Return Nothing
                Dim pts As List(Of PointLatLng) = ExtractRing(geom, JStr(geom, "type"))
                ' Fewer than 3 points is reported as Nothing, so a degenerate zone is never
                ' cached.
                Return If(pts IsNot Nothing AndAlso pts.Count >= 3, pts, Nothing)
            Catch
                Return Nothing
            End Try
        End Function

#End Region

#Region " Point-in-Polygon Ray Casting "

        ''' <summary>Ray-casting point-in-polygon. Lat=Y axis, Lng=X axis.</summary>
        Private Shared Function PointInPolygon(lat As Double, lng As Double, poly As List(Of PointLatLng)) As Boolean

            ' Even-odd ray casting: a ray cast from the point toward increasing longitude flips
            ' inside on each edge it crosses. For the square (0,0),(0,1),(1,1),(1,0), the point
            ' (0.5, 0.5) crosses one edge and is inside.
            Dim inside As Boolean = False
            Dim j As Integer = poly.Count - 1
            For i As Integer = 0 To poly.Count - 1
                Dim xi As Double = poly(i).Lng, yi As Double = poly(i).Lat
                Dim xj As Double = poly(j).Lng, yj As Double = poly(j).Lat
                ' The straddle test guarantees yi and yj differ, so the division never divides by
                ' zero. A repeated closing vertex forms a zero-length edge that never straddles
                ' and so changes nothing.
                If ((yi > lat) <> (yj > lat)) AndAlso
                       (lng < (xj - xi) * (lat - yi) / (yj - yi) + xi) Then
                    inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function

#End Region

#Region " Timer Handlers "

        Private Sub OnTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
            ' Runs on a thread-pool thread; StartRefreshWorker's Interlocked guard drops ticks
            ' that arrive while a refresh is still running.
            If _isEnabled Then StartRefreshWorker()
        End Sub

        ''' <summary>
        ''' The debounced repaint armed by ScheduleRepaint; a tick that arrives after Dispose is
        ''' ignored.
        ''' </summary>
        Private Sub OnRepaintTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
            ' Each ScheduleRepaint pushes this tick back, so a burst of changes gives one map
            ' refresh 80 ms after the last call.
            If Not _isDisposed Then SafeRefresh()
        End Sub

#End Region

#Region " UI Helpers "

        ''' <summary>
        ''' Marshals <paramref name="action"/> to the WinForms UI thread using Control.Invoke (synchronous).
        ''' Safe to call from any background thread.  All WinForms-touching rebuild calls go through this
        ''' so that DisposePolygons / _overlay.Polygons mutations always happen on the UI thread.
        ''' </summary>
        Private Sub UIInvoke(action As Action)
            ' Invoke blocks the caller until the UI thread has run the action. Exceptions thrown
            ' by the action, and disposal of the control, are swallowed, so a failed rebuild
            ' leaves no trace.
            Try
                If _map.InvokeRequired Then
                    _map.Invoke(CType(action, [Delegate]))
                Else
                    action()
                End If
            Catch ex As ObjectDisposedException
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ScheduleRepaint()
            If _isDisposed Then Return
            Try
                ' Stopping and starting restarts the 80 ms countdown; calls at 0, 50 and 100 ms
                ' lead to a single refresh at about 180 ms.
                _repaintTimer.Stop()
                _repaintTimer.Start()
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub SafeRefresh()
            UIInvoke(Sub()
                         Try
                             ' Refresh repaints at once, which runs OnMapPaint; a map disposed by
                             ' the time the UI thread runs this is skipped.
                             If Not _map.IsDisposed Then _map.Refresh()
                         Catch ex As ObjectDisposedException
                         End Try
                     End Sub)
        End Sub

        Private Sub SetStatus(msg As String)
            ' The field is written without a lock; the event runs on the caller's thread.
            _status = msg
            RaiseEvent StatusChanged(Me, New WarningStatusEventArgs(msg))
        End Sub

#End Region

#Region " IDisposable "

        ''' <summary>
        ''' Stops the work this class started and releases its font and polygons. The map control
        ''' itself is left alive.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _isDisposed Then Return
            ' The flag is set first so a repaint tick already queued, and later ScheduleRepaint
            ' calls, see it and return.
            _isDisposed = True
            _timer.Stop() : _timer.Dispose()
            _repaintTimer.Stop() : _repaintTimer.Dispose()
            ' Handlers were attached only by Enable, so they are removed only while enabled.
            If _isEnabled Then
                RemoveHandler _map.Paint, AddressOf OnMapPaint
                RemoveHandler _map.MouseClick, AddressOf OnMapMouseClick
                RemoveHandler _map.OnPolygonClick, AddressOf OnMapPolygonClick
            End If
            ' The label font is disposed here, after which OnMapPaint must not run again; that is
            ' why the Paint handler is removed first.
            _labelFont.Dispose()
            ' Polygon disposal and overlay removal touch the control, so they are marshaled to the
            ' UI thread.
            If _map.Overlays.Contains(_overlay) Then
                ' DisposePolygons and Refresh must run on the UI thread.
                UIInvoke(Sub()
                             Try
                                 DisposePolygons()
                                 _map.Overlays.Remove(_overlay)
                                 _map.Refresh()
                             Catch ex As Exception
                             End Try
                         End Sub)
            End If
        End Sub

#End Region

#Region " Private State "

        ''' <summary>
        ''' Set once in the constructor; every overlay and handler operation targets this control.
        ''' </summary>
        Private ReadOnly _map As GMapControl
        ''' <summary>
        ''' A single overlay instance per manager is reused for the manager's whole life; only its
        ''' polygon collection is rebuilt.
        ''' </summary>
        Private ReadOnly _overlay As GMapOverlay
        Private ReadOnly _timer As System.Timers.Timer
        ''' <summary>
        ''' The 80 ms delay is the debounce window used by ScheduleRepaint.
        ''' </summary>
        Private ReadOnly _repaintTimer As New Timers.Timer(80)

        ''' <summary>
        ''' Replaced as a whole under _lock and never modified after being published; readers copy
        ''' it under the same lock.
        ''' </summary>
        Private _warnings As New List(Of WeatherWarning)
        Private ReadOnly _lock As New Object()

        Private _isEnabled As Boolean = False
        Private _isVisible As Boolean = True
        ''' <summary>
        ''' 0 means idle and 1 means a refresh thread is running, changed only through Interlocked.
        ''' </summary>
        Private _isRefreshing As Integer = 0
        Private _isDisposed As Boolean = False

        Private _status As String = "Idle"
        ''' <summary>
        ''' DateTime.MinValue means no refresh has succeeded yet.
        ''' </summary>
        Private _lastRefresh As DateTime = DateTime.MinValue
        Private _rawJsonSample As String = ""
        ''' <summary>
        ''' Replaced at the end of every worker run, whether it failed or succeeded, so
        ''' GetParseDebug shows the most recent attempt.
        ''' </summary>
        Private _parseDebugLog As String = ""

#End Region

    End Class

End Namespace
