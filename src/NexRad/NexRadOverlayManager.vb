Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.WindowsForms

Namespace NexRad

''' <summary>
''' NEXRAD weather radar on the map: one radar site (the nearest to a point, or a chosen one) or the
''' national mosaic, as reflectivity or velocity images. Images come as 256 px web-Mercator tiles,
''' from the Iowa Environmental Mesonet tile cache (RIDGE site images and the USCOMP composite) or
''' from the NWS GeoServer WMS. Each scan the scan list reports becomes a frame of the
''' NexRadFrameSet, so the last AnimationFrameCount scans can be played as a loop. The radar sits
''' in its own overlay beneath the other overlays; the legend and the site picker are drawn on top.
''' A refresh runs on a background thread; the events are raised on it, except SiteSelected and
''' SiteSelectionCancelled, which come from the map click on the UI thread.
''' </summary>
Public Class NexRadOverlayManager
    Implements IDisposable

#Region " Events "

    Public Event ScanRateChanged(sender As Object, e As NexRadScanRateEventArgs)
    Public Event RadarOffline(sender As Object, e As NexRadOfflineEventArgs)
    Public Event RefreshFailed(sender As Object, e As NexRadErrorEventArgs)
    Public Event DataUnavailable(sender As Object, e As NexRadDataUnavailableEventArgs)
    Public Event DataRestored(sender As Object, e As EventArgs)
    Public Event RefreshCompleted(sender As Object, e As NexRadRefreshEventArgs)
    Public Event SiteSelected(sender As Object, e As NexRadSiteSelectedEventArgs)
    Public Event SiteSelectionCancelled(sender As Object, e As EventArgs)
    Public Event CanAnimateChanged(sender As Object, e As EventArgs)

#End Region

#Region " Sources "

    ''' <summary>
    ''' IEM tile cache: {0} the 3-letter site (or USCOMP), {1} the product (N0B, N0S, N0G, N0Q),
    ''' {2} the scan time yyyyMMddHHmm in UTC, then zoom, x and y.
    ''' </summary>
    Private Const IemTileUrl As String = "https://mesonet.agron.iastate.edu/cache/tile.py/1.0.0/ridge::{0}-{1}-{2}/{3}/{4}/{5}.png"
    ''' <summary>
    ''' NWS GeoServer WMS: {0} the workspace (the site, e.g. kftg, or conus), whose layers are named
    ''' workspace_product (kftg_sr_bref, conus_bref_qcd); {1} the product; {2} the EPSG:3857 box.
    ''' It serves the newest image, so only the newest frame is loaded from it.
    ''' </summary>
    Private Const NwsWmsUrl As String = "https://opengeo.ncep.noaa.gov/geoserver/{0}/ows?service=WMS&version=1.1.1&request=GetMap&layers={0}_{1}&styles=&format=image/png&transparent=true&srs=EPSG:3857&width=256&height=256&bbox={2}"
    Private Const TileTimeoutMs As Integer = 15000
    ''' <summary>
    ''' Radar resolution gives nothing beyond zoom 10; deeper map zooms stretch the zoom 10 tiles.
    ''' </summary>
    Private Const MinTileZoom As Integer = 2
    Private Const MaxTileZoom As Integer = 10
    ''' <summary>A tile that failed is not asked for again for a minute.</summary>
    Private Const TileRetrySeconds As Integer = 60
    ''' <summary>Tiles this many columns or rows outside the view are kept for a pan back.</summary>
    Private Const TileMargin As Integer = 2
    Private Const DownloadThreads As Integer = 4

    ''' <summary>The radar being shown. Replaced whole by ApplySource, never changed in place.</summary>
    Private NotInheritable Class RadarSource
        Public ReadOnly Mode As RadarMode
        Public ReadOnly Site As RadarSiteInfo
        Public ReadOnly Product As String
        Public ReadOnly NudgeX As Integer
        Public ReadOnly NudgeY As Integer

        Public Sub New(mode As RadarMode, site As RadarSiteInfo, product As String, nudgeX As Integer, nudgeY As Integer)
            Me.Mode = mode
            Me.Site = site
            Me.Product = product
            Me.NudgeX = nudgeX
            Me.NudgeY = nudgeY
        End Sub

        Public ReadOnly Property IsWms As Boolean
            Get
                Return Mode = RadarMode.WmsConus OrElse Mode = RadarMode.WmsSingleSite
            End Get
        End Property

        Public ReadOnly Property IsVelocity As Boolean
            Get
                ' sr_bvel (NWS), N0S storm-relative and N0G base velocity (IEM).
                Return Product.IndexOf("vel", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       Product.Equals("N0S", StringComparison.OrdinalIgnoreCase) OrElse Product.Equals("N0G", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

#End Region

#Region " Constructor "

    Public Sub New(map As GMapControl)
        If map Is Nothing Then Throw New ArgumentNullException(NameOf(map))
        _map = map
        _overlay = New GMapOverlay("nexrad_radar")
        _overlay.Markers.Add(New RadarImageMarker(Me))
        _source = New RadarSource(RadarMode.Conus, Nothing, IemScanTimeService.CompositeProduct, 0, 0)

        ' Both timers are one-shot: the refresh timer is re-armed after every scan check, and the
        ' view timer waits until a pan or zoom has stopped for half a second.
        _refreshTimer.AutoReset = False
        AddHandler _refreshTimer.Elapsed, Sub() If _isEnabled Then StartRefresh(True)
        _viewTimer.AutoReset = False
        AddHandler _viewTimer.Elapsed, Sub() If _isEnabled Then StartRefresh(False)
        ' The animation timer ticks on the UI thread, which also paints.
        AddHandler _animationTimer.Tick, AddressOf OnAnimationTick
    End Sub

#End Region

#Region " Enable / Disable "

    ''' <summary>Puts the radar overlay under the other overlays and starts the first refresh.</summary>
    Public Sub Enable()
        If _isDisposed Then Throw New ObjectDisposedException(NameOf(NexRadOverlayManager))
        If _isEnabled Then Return
        _isEnabled = True
        If Not _map.Overlays.Contains(_overlay) Then _map.Overlays.Insert(0, _overlay)
        _overlay.IsVisibile = True
        AddHandler _map.Paint, AddressOf OnMapPaint
        AddHandler _map.MouseClick, AddressOf OnMapMouseClick
        AddHandler _map.OnMapZoomChanged, AddressOf OnMapViewChanged
        AddHandler _map.OnPositionChanged, AddressOf OnMapPositionChanged
        StartRefresh(True)
    End Sub

    ''' <summary>Hides the radar and stops refreshing, animating and any site selection.</summary>
    Public Sub Disable()
        If Not _isEnabled Then Return
        _isEnabled = False
        _refreshTimer.Stop()
        _viewTimer.Stop()
        _animationTimer.Stop()
        If _isSelectingSite Then
            _isSelectingSite = False
            _map.Cursor = Cursors.Default
        End If
        RemoveHandler _map.Paint, AddressOf OnMapPaint
        RemoveHandler _map.MouseClick, AddressOf OnMapMouseClick
        RemoveHandler _map.OnMapZoomChanged, AddressOf OnMapViewChanged
        RemoveHandler _map.OnPositionChanged, AddressOf OnMapPositionChanged
        _overlay.IsVisibile = False
        _map.Invalidate()
    End Sub

#End Region

#Region " Radar choice "

    ''' <summary>The IEM national composite (USCOMP base reflectivity).</summary>
    Public Sub SetConus()
        ApplySource(New RadarSource(RadarMode.Conus, Nothing, IemScanTimeService.CompositeProduct, 0, 0))
    End Sub

    ''' <summary>The NWS national mosaic: bref_qcd or cref_qcd.</summary>
    Public Sub SetWmsConus(product As String)
        ApplySource(New RadarSource(RadarMode.WmsConus, Nothing, product, 0, 0))
    End Sub

    ''' <summary>One site from IEM (N0B, N0S); x and y shift the images by that many pixels.</summary>
    Public Sub SetSingleSite(icao As String, product As String, x As Integer, y As Integer)
        ApplySource(New RadarSource(RadarMode.SingleSite, FindSite(icao), product, x, y))
    End Sub

    ''' <summary>One site from the NWS WMS (sr_bref, sr_bvel); x and y shift the images, Nothing is 0.</summary>
    Public Sub SetWmsSingleSite(icao As String, product As String, x As Integer?, y As Integer?)
        ApplySource(New RadarSource(RadarMode.WmsSingleSite, FindSite(icao), product, x.GetValueOrDefault(), y.GetValueOrDefault()))
    End Sub

    ''' <summary>The site nearest to the point, from IEM when isIem is True, else from the NWS WMS.</summary>
    Public Sub SetNearestSite(latitude As Double, longitude As Double, product As String, isIem As Boolean)
        Dim site As RadarSiteInfo = RadarSites.Nearest(latitude, longitude)
        functions.Log("NexRad: nearest radar site to " & latitude.ToString("0.000", CultureInfo.InvariantCulture) & "," &
                      longitude.ToString("0.000", CultureInfo.InvariantCulture) & " is " & site.Icao & " (" & site.DistanceKm.ToString("0") & " km)")
        ApplySource(New RadarSource(If(isIem, RadarMode.SingleSite, RadarMode.WmsSingleSite), site, product, 0, 0))
    End Sub

    ''' <summary>Another product from the same radar.</summary>
    Public Sub SetProduct(product As String)
        Dim current As RadarSource = _source
        ApplySource(New RadarSource(current.Mode, current.Site, product, current.NudgeX, current.NudgeY))
    End Sub

    ''' <summary>
    ''' Shows every site on the map; the next left click picks the site nearest to it (shown from
    ''' IEM when isIem is True), any other click cancels.
    ''' </summary>
    Public Sub EnableSiteSelection(product As String, isIem As Boolean)
        _selectionProduct = product
        _isSelectionFromIem = isIem
        _isSelectingSite = True
        _map.Cursor = Cursors.Cross
        _map.Invalidate()
    End Sub

    ''' <summary>An unknown code is still shown; it only lacks a place for the site picker.</summary>
    Private Shared Function FindSite(icao As String) As RadarSiteInfo
        Dim code As String = If(icao, "").Trim().ToUpperInvariant()
        Return If(RadarSites.Find(code), New RadarSiteInfo(code, code, 0, 0))
    End Function

    ''' <summary>Drops the frames of the previous radar and refreshes at once when enabled.</summary>
    Private Sub ApplySource(source As RadarSource)
        functions.Log("NexRad: showing " & source.Mode.ToString() & " " & If(source.Site Is Nothing, "", source.Site.Icao & " ") & source.Product)
        Dim discarded As New List(Of Bitmap)
        SyncLock _lock
            _source = source
            _frames.Clear(discarded)
            _scanTimes.Clear()
            _scanInfo = NexRadScanInfo.Unknown
            _lastScanUtc = Date.MinValue
        End SyncLock
        DisposeBitmaps(discarded)
        UpdateCanAnimate()
        If _isEnabled Then
            StartRefresh(True)
            _map.Invalidate()
        End If
    End Sub

#End Region

#Region " Properties "

    Public Property ShowLegend As Boolean
        Get
            Return _showLegend
        End Get
        Set(value As Boolean)
            _showLegend = value
            If _isEnabled Then _map.Invalidate()
        End Set
    End Property

    ''' <summary>A site whose newest scan is older than this raises RadarOffline; 0 turns the check off.</summary>
    Public Property OfflineThresholdMinutes As Integer = 45
    ''' <summary>Scans kept and played; at least 2.</summary>
    Public Property AnimationFrameCount As Integer = 4
    Public Property AnimationFrameIntervalMs As Integer = 500

    ''' <summary>UTC time of the last refresh that left the newest scan fully drawn; MinValue before.</summary>
    Public ReadOnly Property LastRefresh As Date
        Get
            Return _lastRefresh
        End Get
    End Property

    ''' <summary>UTC time of the next scan check; MinValue before the first.</summary>
    Public ReadOnly Property NextRefreshDue As Date
        Get
            Return _nextRefreshDue
        End Get
    End Property

    ''' <summary>True while at least two scans are loaded for the whole view.</summary>
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _canAnimate
        End Get
    End Property

    ''' <summary>Plays the loaded scans in a loop. UI thread only; ignored while CanAnimate is False.</summary>
    Public Property IsAnimating As Boolean
        Get
            Return _animationTimer.Enabled
        End Get
        Set(value As Boolean)
            If value AndAlso Not (_canAnimate AndAlso _isEnabled) Then Return
            _animationStep = 0
            _animationTimer.Interval = Math.Max(50, AnimationFrameIntervalMs)
            _animationTimer.Enabled = value
            _map.Invalidate()
        End Set
    End Property

    ''' <summary>0 is transparent, 1 opaque.</summary>
    Public Sub SetOpacity(opacity As Single)
        _opacity = Math.Max(0.0F, Math.Min(1.0F, opacity))
        If _isEnabled Then _map.Invalidate()
    End Sub

    Private ReadOnly Property WindowSize As Integer
        Get
            Return Math.Max(2, AnimationFrameCount)
        End Get
    End Property

#End Region

#Region " Refresh "

    ''' <summary>
    ''' Starts a refresh thread unless one runs; then that one runs once more. queryScan asks the
    ''' scan list for a new scan first; without it only the tiles of the view are loaded.
    ''' </summary>
    Private Sub StartRefresh(queryScan As Boolean)
        If queryScan Then Interlocked.Exchange(_isScanDue, 1)
        Interlocked.Exchange(_isRerunDue, 1)
        If Interlocked.CompareExchange(_isRefreshing, 1, 0) <> 0 Then Return
        Dim worker As New Thread(AddressOf RefreshWorker) With {.IsBackground = True, .Name = "NexRad-Refresh"}
        worker.Start()
    End Sub

    Private Sub RefreshWorker()
        Do While _isEnabled AndAlso Interlocked.Exchange(_isRerunDue, 0) = 1
            Dim queryScan As Boolean = Interlocked.Exchange(_isScanDue, 0) = 1
            Dim source As RadarSource = _source
            Try
                If Not queryScan OrElse CheckLatestScan(source) Then LoadTiles(source)
            Catch ex As Exception
                functions.Log("!!NexRad refresh: " & ex.Message)
                RaiseEvent RefreshFailed(Me, New NexRadErrorEventArgs(ex))
            Finally
                If queryScan Then ArmRefreshTimer()
            End Try
        Loop
        Interlocked.Exchange(_isRefreshing, 0)
        ' A request that came after the loop's last check starts its own thread.
        If _isEnabled AndAlso Interlocked.CompareExchange(_isRerunDue, 0, 0) = 1 Then StartRefresh(False)
    End Sub

    ''' <summary>
    ''' NWS mosaic every 2 minutes; an NWS site at its scan rate plus 15 s (5 minutes while the rate
    ''' is unknown); IEM images every 5 minutes.
    ''' </summary>
    Private Sub ArmRefreshTimer()
        Dim minutes As Double = 5.0
        If _source.Mode = RadarMode.WmsConus Then minutes = 2.0
        If _source.Mode = RadarMode.WmsSingleSite Then minutes = _scanInfo.AdaptedIntervalMinutes
        _nextRefreshDue = Date.UtcNow.AddMinutes(minutes)
        Try
            If _isEnabled Then
                _refreshTimer.Interval = minutes * 60000.0
                _refreshTimer.Start()
            End If
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Asks the scan list for the newest scan and makes it the newest frame. A site with no scan in
    ''' the list, or none newer than OfflineThresholdMinutes, is offline (RadarOffline); a composite
    ''' missing from the list is unavailable (DataUnavailable). Each outage is raised once, and
    ''' DataRestored follows when a fresh scan returns. False when the list gave no scan.
    ''' </summary>
    Private Function CheckLatestScan(source As RadarSource) As Boolean
        Dim nowUtc As Date = Date.UtcNow
        Dim scanUtc As Date
        Dim hasScan As Boolean = True
        Dim listId As String = IemScanTimeService.CompositeRadarId
        Dim listProduct As String = IemScanTimeService.CompositeProduct
        If source.Site IsNot Nothing Then
            listId = IemScanTimeService.ToListRadarId(source.Site.Icao)
            ' The NWS site products are listed under their IEM names.
            listProduct = If(source.Mode = RadarMode.WmsSingleSite, If(source.IsVelocity, "N0G", "N0B"), source.Product)
        End If

        If source.Mode = RadarMode.WmsConus Then
            ' The NWS mosaic is rebuilt every 2 minutes and is in no scan list: its frames are the
            ' 2-minute steps.
            scanUtc = New Date(nowUtc.Ticks - nowUtc.Ticks Mod (TimeSpan.TicksPerMinute * 2), DateTimeKind.Utc)
        Else
            hasScan = IemScanTimeService.TryGetLatestScan(listId, listProduct, nowUtc, scanUtc)
        End If

        ' The last images of a silent radar stay on the map.
        Dim lastScanUtc As Date = If(hasScan, scanUtc, _lastScanUtc)
        Dim isOut As Boolean = Not hasScan OrElse
                               (source.Site IsNot Nothing AndAlso OfflineThresholdMinutes > 0 AndAlso (nowUtc - scanUtc).TotalMinutes > OfflineThresholdMinutes)
        If isOut AndAlso Not _isDataOut Then
            _isDataOut = True
            If source.Site IsNot Nothing Then
                RaiseEvent RadarOffline(Me, New NexRadOfflineEventArgs(source.Site.Icao, lastScanUtc,
                                        If(hasScan, "newest scan " & CInt((nowUtc - scanUtc).TotalMinutes) & " minutes old", "no " & listProduct & " scan in the scan list")))
            Else
                RaiseEvent DataUnavailable(Me, New NexRadDataUnavailableEventArgs(lastScanUtc, "no " & listProduct & " composite in the scan list"))
            End If
        ElseIf Not isOut AndAlso _isDataOut Then
            _isDataOut = False
            RaiseEvent DataRestored(Me, EventArgs.Empty)
        End If
        If Not hasScan Then Return False
        _lastScanUtc = scanUtc

        ' The first scan of a radar: the newest scan the list gives for a time a few minutes before
        ' it is the scan before it. Those earlier scans fill the loop at once (the IEM images are
        ' named by scan time; the WMS has only the newest) and give the scan interval.
        Dim earlier As New List(Of Date)
        Dim probeUtc As Date = scanUtc
        Do While _scanTimes.Count = 0 AndAlso source.Mode <> RadarMode.WmsConus AndAlso earlier.Count < If(source.IsWms, 1, WindowSize - 1) AndAlso
                 IemScanTimeService.TryGetLatestScan(listId, listProduct, probeUtc.AddMinutes(-6), probeUtc)
            earlier.Add(probeUtc)
        Loop

        Dim isNewScan As Boolean = False
        Dim discarded As New List(Of Bitmap)
        SyncLock _lock
            If source IsNot _source Then Return False
            If Not _scanTimes.Contains(scanUtc) Then
                isNewScan = True
                ' The gap to the previous scan is the site's scan interval.
                Dim previousUtc As Date = If(_scanTimes.Count > 0, _scanTimes.Max(), If(earlier.Count > 0, earlier(0), Date.MinValue))
                _scanInfo = If(previousUtc = Date.MinValue, NexRadScanInfo.Unknown,
                               NexRadScanInfo.FromIntervalSeconds((scanUtc - previousUtc).TotalSeconds, scanUtc, source.Site?.Icao))
                _scanTimes.Add(scanUtc)
                If Not source.IsWms Then _scanTimes.AddRange(earlier)
                _scanTimes.Sort()
                If _scanTimes.Count > WindowSize Then _scanTimes.RemoveRange(0, _scanTimes.Count - WindowSize)
                _frames.ApplyScanTimes(_scanTimes, WindowSize, discarded)
            End If
        End SyncLock
        DisposeBitmaps(discarded)
        If isNewScan AndAlso source.Mode = RadarMode.WmsSingleSite Then RaiseEvent ScanRateChanged(Me, New NexRadScanRateEventArgs(_scanInfo))
        Return True
    End Function

    ''' <summary>
    ''' Loads the tiles of the view for the frames (newest first; only the newest from the WMS),
    ''' four at a time, then reports the pass: RefreshCompleted when the newest frame is whole,
    ''' RefreshFailed when a download failed and it is not.
    ''' </summary>
    Private Sub LoadTiles(source As RadarSource)
        Dim view As RectLatLng
        Dim mapZoom As Double
        UIInvoke(Sub()
                     view = _map.ViewArea
                     mapZoom = _map.Zoom
                 End Sub)
        If view.IsEmpty Then Return

        Dim zoom As Integer = Math.Max(MinTileZoom, Math.Min(MaxTileZoom, CInt(Math.Floor(mapZoom))))
        Dim xMin As Integer = TileX(view.Left, zoom), xMax As Integer = TileX(view.Right, zoom)
        Dim yMin As Integer = TileY(view.Top, zoom), yMax As Integer = TileY(view.Bottom, zoom)
        Dim keys As New List(Of String)
        For x As Integer = xMin To xMax
            For y As Integer = yMin To yMax
                keys.Add(zoom.ToString(CultureInfo.InvariantCulture) & "/" & x.ToString(CultureInfo.InvariantCulture) & "/" & y.ToString(CultureInfo.InvariantCulture))
            Next
        Next

        Dim nowUtc As Date = Date.UtcNow
        Dim jobs As New List(Of KeyValuePair(Of NexRadScanFrame, String))
        Dim discarded As New List(Of Bitmap)
        SyncLock _lock
            If source IsNot _source Then Return
            _frames.DropOtherZoomTiles(zoom, discarded)
            _frames.PruneOutside(zoom, xMin, xMax, yMin, yMax, TileMargin, discarded)
            _requiredKeys = keys
            Dim frames As New List(Of NexRadScanFrame)(_frames.Frames)
            frames.Reverse()
            If source.IsWms AndAlso frames.Count > 1 Then frames.RemoveRange(1, frames.Count - 1)
            For Each frame In frames
                For Each key In keys
                    If frame.CanQueue(key, nowUtc) Then
                        frame.Pending.Add(key)
                        jobs.Add(New KeyValuePair(Of NexRadScanFrame, String)(frame, key))
                    End If
                Next
            Next
        End SyncLock
        DisposeBitmaps(discarded)

        Dim failure As Exception = Nothing
        Parallel.ForEach(jobs, New ParallelOptions With {.MaxDegreeOfParallelism = DownloadThreads},
                         Sub(job)
                             Dim tile As Bitmap = Nothing
                             Try
                                 If _isEnabled AndAlso source Is _source Then tile = DownloadTile(TileUrl(source, job.Key.ScanTimeUtc, job.Value))
                             Catch ex As Exception
                                 failure = ex
                             End Try
                             SyncLock _lock
                                 job.Key.Pending.Remove(job.Value)
                                 If tile Is Nothing Then
                                     job.Key.RetryNotBeforeUtc(job.Value) = Date.UtcNow.AddSeconds(TileRetrySeconds)
                                 ElseIf source Is _source AndAlso _frames.Contains(job.Key) Then
                                     job.Key.Tiles(job.Value) = tile
                                     tile = Nothing
                                 End If
                             End SyncLock
                             ' A tile of a radar no longer shown is not kept.
                             tile?.Dispose()
                         End Sub)

        Dim isNewestWhole As Boolean
        SyncLock _lock
            isNewestWhole = source Is _source AndAlso _frames.Newest IsNot Nothing AndAlso _frames.Newest.HasAllTiles(keys)
        End SyncLock
        UpdateCanAnimate()
        UIInvoke(Sub() _map.Invalidate())
        If failure IsNot Nothing AndAlso Not isNewestWhole Then
            functions.Log("NexRad: tiles failed: " & failure.Message)
            RaiseEvent RefreshFailed(Me, New NexRadErrorEventArgs(failure))
        ElseIf isNewestWhole Then
            _lastRefresh = Date.UtcNow
            RaiseEvent RefreshCompleted(Me, New NexRadRefreshEventArgs(_lastRefresh))
        End If
    End Sub

    ''' <summary>Raises CanAnimateChanged when two whole scans come or go; the loop stops without them.</summary>
    Private Sub UpdateCanAnimate()
        Dim can As Boolean
        SyncLock _lock
            can = _frames.GetCompleteFrames(_requiredKeys, WindowSize).Count >= 2
        End SyncLock
        If can = _canAnimate Then Return
        _canAnimate = can
        If Not can Then UIInvoke(Sub() _animationTimer.Stop())
        RaiseEvent CanAnimateChanged(Me, EventArgs.Empty)
    End Sub

    Private Shared Function TileUrl(source As RadarSource, scanUtc As Date, key As String) As String
        Dim part = key.Split("/"c)
        Dim zoom As Integer = CInt(part(0)), x As Integer = CInt(part(1)), y As Integer = CInt(part(2))
        If source.IsWms Then
            Dim workspace As String = If(source.Mode = RadarMode.WmsConus, "conus", source.Site.Icao.ToLowerInvariant())
            Return String.Format(CultureInfo.InvariantCulture, NwsWmsUrl, workspace, source.Product, MercatorBox(zoom, x, y))
        End If
        Dim radarId As String = If(source.Site Is Nothing, IemScanTimeService.CompositeRadarId, IemScanTimeService.ToListRadarId(source.Site.Icao))
        Return String.Format(CultureInfo.InvariantCulture, IemTileUrl, radarId, source.Product.ToUpperInvariant(),
                             scanUtc.ToString("yyyyMMddHHmm", CultureInfo.InvariantCulture), zoom, x, y)
    End Function

    Private Shared Function DownloadTile(url As String) As Bitmap
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = TileTimeoutMs
        request.ReadWriteTimeout = TileTimeoutMs
        request.UserAgent = Main.HttpUserAgent
        Using response As WebResponse = request.GetResponse(), body As Stream = response.GetResponseStream(), buffer As New MemoryStream()
            body.CopyTo(buffer)
            buffer.Position = 0
            ' An error text in place of an image (a WMS exception) fails here.
            Using picture As Image = Image.FromStream(buffer)
                Return New Bitmap(picture)
            End Using
        End Using
    End Function

#End Region

#Region " Tile geometry (web Mercator, 256 px tiles) "

    Private Shared Function TileX(longitude As Double, zoom As Integer) As Integer
        Dim n As Integer = 1 << zoom
        Return Math.Max(0, Math.Min(n - 1, CInt(Math.Floor((longitude + 180.0) / 360.0 * n))))
    End Function

    Private Shared Function TileY(latitude As Double, zoom As Integer) As Integer
        Dim n As Integer = 1 << zoom
        Dim radians As Double = Math.Max(-85.0511, Math.Min(85.0511, latitude)) * Math.PI / 180.0
        Dim y As Double = (1.0 - Math.Log(Math.Tan(radians) + 1.0 / Math.Cos(radians)) / Math.PI) / 2.0 * n
        Return Math.Max(0, Math.Min(n - 1, CInt(Math.Floor(y))))
    End Function

    ''' <summary>North-west corner of tile x, y (x + 1, y + 1 gives its south-east corner).</summary>
    Private Shared Function TileCorner(zoom As Integer, x As Integer, y As Integer) As PointLatLng
        Dim n As Double = 1 << zoom
        Return New PointLatLng(Math.Atan(Math.Sinh(Math.PI * (1.0 - 2.0 * y / n))) * 180.0 / Math.PI, x / n * 360.0 - 180.0)
    End Function

    ''' <summary>The tile's EPSG:3857 box in metres: west, south, east, north.</summary>
    Private Shared Function MercatorBox(zoom As Integer, x As Integer, y As Integer) As String
        Const HalfWorld As Double = 20037508.342789244
        Dim size As Double = 2.0 * HalfWorld / (1 << zoom)
        Dim west As Double = -HalfWorld + x * size, north As Double = HalfWorld - y * size
        Return String.Format(CultureInfo.InvariantCulture, "{0:F2},{1:F2},{2:F2},{3:F2}", west, north - size, west + size, north)
    End Function

#End Region

#Region " Drawing "

    ''' <summary>
    ''' The frame to draw. While animating, the whole frames in turn; otherwise the newest whole
    ''' frame, so the scan before stays up while the newest one loads; with none whole, the newest.
    ''' </summary>
    Friend Shared Function ChooseDisplayFrame(frames As NexRadFrameSet, requiredKeys As IList(Of String),
                                              isAnimating As Boolean, animationStep As Integer, maxCount As Integer) As NexRadScanFrame
        If isAnimating Then
            Dim complete = frames.GetCompleteFrames(requiredKeys, maxCount)
            If complete.Count > 0 Then Return complete(animationStep Mod complete.Count)
        End If
        Dim frame As NexRadScanFrame = frames.Newest
        Do While frame IsNot Nothing AndAlso Not frame.HasAllTiles(requiredKeys)
            frame = frames.GetFrameBefore(frame)
        Loop
        Return If(frame, frames.Newest)
    End Function

    ''' <summary>Called by the radar marker while the map draws its overlays.</summary>
    Private Sub PaintRadar(g As Graphics)
        If Not _isEnabled Then Return
        Dim source As RadarSource = _source
        Using attributes As New ImageAttributes()
            attributes.SetColorMatrix(New ColorMatrix With {.Matrix33 = _opacity})
            SyncLock _lock
                Dim frame = ChooseDisplayFrame(_frames, _requiredKeys, _animationTimer.Enabled, _animationStep, WindowSize)
                If frame Is Nothing Then Return
                For Each tile In frame.Tiles
                    Dim part = tile.Key.Split("/"c)
                    Dim zoom As Integer = CInt(part(0)), x As Integer = CInt(part(1)), y As Integer = CInt(part(2))
                    Dim northWest As GPoint = _map.FromLatLngToLocal(TileCorner(zoom, x, y))
                    Dim southEast As GPoint = _map.FromLatLngToLocal(TileCorner(zoom, x + 1, y + 1))
                    Dim place As New Rectangle(CInt(northWest.X) + source.NudgeX, CInt(northWest.Y) + source.NudgeY,
                                               CInt(southEast.X - northWest.X), CInt(southEast.Y - northWest.Y))
                    If place.IntersectsWith(_map.ClientRectangle) Then
                        g.DrawImage(tile.Value, place, 0, 0, tile.Value.Width, tile.Value.Height, GraphicsUnit.Pixel, attributes)
                    End If
                Next
            End SyncLock
        End Using
    End Sub

    ''' <summary>NWS reflectivity colours, 5 to 75 dBZ in 5 dBZ steps.</summary>
    Private Shared ReadOnly ReflectivityColors As Color() = {
        Color.FromArgb(4, 233, 231), Color.FromArgb(1, 159, 244), Color.FromArgb(3, 0, 244), Color.FromArgb(2, 253, 2),
        Color.FromArgb(1, 197, 1), Color.FromArgb(0, 142, 0), Color.FromArgb(253, 248, 2), Color.FromArgb(229, 188, 0),
        Color.FromArgb(253, 149, 0), Color.FromArgb(253, 0, 0), Color.FromArgb(212, 0, 0), Color.FromArgb(188, 0, 0),
        Color.FromArgb(248, 0, 253), Color.FromArgb(152, 84, 198), Color.FromArgb(253, 253, 253)}

    ''' <summary>Velocity colours from strong inbound (green) through none (grey) to strong outbound (red).</summary>
    Private Shared ReadOnly VelocityColors As Color() = {
        Color.FromArgb(2, 252, 2), Color.FromArgb(1, 228, 1), Color.FromArgb(1, 197, 1), Color.FromArgb(7, 172, 4),
        Color.FromArgb(6, 143, 3), Color.FromArgb(4, 114, 2), Color.FromArgb(124, 151, 123), Color.FromArgb(152, 119, 119),
        Color.FromArgb(137, 0, 0), Color.FromArgb(162, 0, 0), Color.FromArgb(185, 0, 0), Color.FromArgb(216, 0, 0),
        Color.FromArgb(239, 0, 0), Color.FromArgb(254, 0, 0)}

    ''' <summary>The legend and the site picker, over everything else the map draws.</summary>
    Private Sub OnMapPaint(sender As Object, e As PaintEventArgs)
        If _isSelectingSite Then DrawSites(e.Graphics)
        If _showLegend Then DrawLegend(e.Graphics, _source.IsVelocity)
    End Sub

    ''' <summary>A strip of colour boxes in the bottom-right corner, with the scale under it.</summary>
    Private Sub DrawLegend(g As Graphics, isVelocity As Boolean)
        Dim colors As Color() = If(isVelocity, VelocityColors, ReflectivityColors)
        Dim caption As String = If(isVelocity, "Velocity  in  -64 … +64 kt  out", "Reflectivity  5 … 75 dBZ")
        Const Box As Integer = 12
        Dim left As Integer = _map.ClientSize.Width - colors.Length * Box - 16
        Dim top As Integer = _map.ClientSize.Height - 44
        Using back As New SolidBrush(Color.FromArgb(170, 20, 20, 20))
            g.FillRectangle(back, left - 6, top - 6, colors.Length * Box + 12, 38)
        End Using
        For i As Integer = 0 To colors.Length - 1
            Using fill As New SolidBrush(colors(i))
                g.FillRectangle(fill, left + i * Box, top, Box, Box)
            End Using
        Next
        g.DrawString(caption, _labelFont, Brushes.White, left, top + Box + 3)
    End Sub

    ''' <summary>Every site on the screen as a dot with its code; the one shown is ringed.</summary>
    Private Sub DrawSites(g As Graphics)
        Dim shown As RadarSiteInfo = _source.Site
        For Each site In RadarSites.AllSites
            Dim p As GPoint = _map.FromLatLngToLocal(New PointLatLng(site.Latitude, site.Longitude))
            If p.X < -20 OrElse p.Y < -20 OrElse p.X > _map.Width + 20 OrElse p.Y > _map.Height + 20 Then Continue For
            Dim x As Integer = CInt(p.X), y As Integer = CInt(p.Y)
            g.FillEllipse(Brushes.DarkBlue, x - 4, y - 4, 8, 8)
            If shown IsNot Nothing AndAlso shown.Icao = site.Icao Then g.DrawEllipse(Pens.Red, x - 7, y - 7, 14, 14)
            g.DrawString(site.Icao, _labelFont, Brushes.Black, x + 6, y - 6)
        Next
    End Sub

    Private Sub OnAnimationTick(sender As Object, e As EventArgs)
        _animationStep += 1
        _map.Invalidate()
    End Sub

    ''' <summary>The radar's place in the map's drawing order: beneath the overlays added after it.</summary>
    Private NotInheritable Class RadarImageMarker
        Inherits GMapMarker

        Private ReadOnly _owner As NexRadOverlayManager

        Public Sub New(owner As NexRadOverlayManager)
            MyBase.New(New PointLatLng(0, 0))
            _owner = owner
            IsHitTestVisible = False
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            _owner.PaintRadar(g)
        End Sub
    End Class

#End Region

#Region " Map events "

    ''' <summary>While picking a site: a left click takes the nearest site, any other click cancels.</summary>
    Private Sub OnMapMouseClick(sender As Object, e As MouseEventArgs)
        If Not _isSelectingSite Then Return
        _isSelectingSite = False
        _map.Cursor = Cursors.Default
        _map.Invalidate()
        If e.Button <> MouseButtons.Left Then
            RaiseEvent SiteSelectionCancelled(Me, EventArgs.Empty)
            Return
        End If
        Dim point As PointLatLng = _map.FromLocalToLatLng(e.X, e.Y)
        Dim site As RadarSiteInfo = RadarSites.Nearest(point.Lat, point.Lng)
        If _isSelectionFromIem Then
            SetSingleSite(site.Icao, _selectionProduct, 0, 0)
        Else
            SetWmsSingleSite(site.Icao, _selectionProduct, Nothing, Nothing)
        End If
        RaiseEvent SiteSelected(Me, New NexRadSiteSelectedEventArgs(site))
    End Sub

    Private Sub OnMapViewChanged()
        Try
            _viewTimer.Stop()
            _viewTimer.Start()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub OnMapPositionChanged(point As PointLatLng)
        OnMapViewChanged()
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>Runs the action on the map's UI thread and waits; failures on a closing map are ignored.</summary>
    Private Sub UIInvoke(action As Action)
        Try
            If _map.InvokeRequired Then
                _map.Invoke(action)
            Else
                action()
            End If
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>The bitmaps were taken out of the frames under the lock, so no paint can still use them.</summary>
    Private Shared Sub DisposeBitmaps(bitmaps As List(Of Bitmap))
        For Each bitmap In bitmaps
            bitmap.Dispose()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        Disable()
        _isDisposed = True
        _refreshTimer.Dispose()
        _viewTimer.Dispose()
        _animationTimer.Dispose()
        _map.Overlays.Remove(_overlay)
        Dim discarded As New List(Of Bitmap)
        SyncLock _lock
            _source = New RadarSource(RadarMode.Conus, Nothing, IemScanTimeService.CompositeProduct, 0, 0)
            _frames.Clear(discarded)
        End SyncLock
        DisposeBitmaps(discarded)
        _labelFont.Dispose()
    End Sub

#End Region

#Region " Private state "

    Private ReadOnly _map As GMapControl
    Private ReadOnly _overlay As GMapOverlay
    Private ReadOnly _refreshTimer As New System.Timers.Timer()
    Private ReadOnly _viewTimer As New System.Timers.Timer(500)
    Private ReadOnly _animationTimer As New System.Windows.Forms.Timer()
    Private ReadOnly _labelFont As New Font("Arial", 7.5F, FontStyle.Bold)

    ''' <summary>Guards the frames, their tiles and the scan times; painting holds it too.</summary>
    Private ReadOnly _lock As New Object()
    Private ReadOnly _frames As New NexRadFrameSet()
    Private ReadOnly _scanTimes As New List(Of Date)
    Private _requiredKeys As IList(Of String) = New List(Of String)
    Private _source As RadarSource
    Private _scanInfo As NexRadScanInfo = NexRadScanInfo.Unknown

    Private _isEnabled As Boolean
    Private _isDisposed As Boolean
    Private _isRefreshing As Integer
    Private _isRerunDue As Integer
    Private _isScanDue As Integer
    ''' <summary>An outage (a silent site or a missing composite) was raised and has not ended.</summary>
    Private _isDataOut As Boolean
    Private _lastScanUtc As Date = Date.MinValue
    Private _lastRefresh As Date = Date.MinValue
    Private _nextRefreshDue As Date = Date.MinValue
    Private _canAnimate As Boolean
    Private _animationStep As Integer
    Private _opacity As Single = 0.6F
    Private _showLegend As Boolean = True

    Private _isSelectingSite As Boolean
    Private _isSelectionFromIem As Boolean
    Private _selectionProduct As String = ""

#End Region

End Class

End Namespace
