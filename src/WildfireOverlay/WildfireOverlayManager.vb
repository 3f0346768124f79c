Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Newtonsoft.Json.Linq

Namespace WildfireOverlay

''' <summary>
''' US wildland fires on the map, from the NIFC WFIGS feature services: the current perimeters as
''' polygons and the current incidents that have no perimeter as dots, coloured by
''' FireStyle.ForFire, with name labels. Refreshes every 10 minutes on a background thread. A click
''' on a perimeter, a dot or a label raises FireLabelClicked. Same shape as
''' WeatherWarningOverlayManager: construct, set the style, Enable.
''' </summary>
Public Class WildfireOverlayManager
    Implements IDisposable

#Region " Events "

    Public Event RefreshCompleted(sender As Object, e As FireRefreshEventArgs)
    Public Event RefreshFailed(sender As Object, e As FireErrorEventArgs)
    ''' <summary>Fired when the user clicks a fire's polygon, dot or label.</summary>
    Public Event FireLabelClicked(sender As Object, e As FireLabelClickEventArgs)

#End Region

#Region " Sources "

    ''' <summary>
    ''' ArcGIS feature-service query, answered in Esri JSON in WGS84: {0} the layer, {1} the number
    ''' of features to skip (a reply holds at most the service's record limit).
    ''' </summary>
    Private Const WfigsQueryUrl As String = "https://services3.arcgis.com/T4QMspbfLg3qTGWY/arcgis/rest/services/{0}/FeatureServer/0/query?where=1%3D1&outFields=*&outSR=4326&geometryPrecision=5&f=json&resultOffset={1}"
    Private Const IncidentLayer As String = "WFIGS_Incident_Locations_Current"
    Private Const PerimeterLayer As String = "WFIGS_Interagency_Perimeters_Current"
    Private Const RefreshMinutes As Double = 10.0
    Private Const RequestTimeoutMs As Integer = 60000
    Private Const MaxPages As Integer = 25

#End Region

#Region " Constructor / Enable / Disable "

    ''' <summary>The overlay is created here but attached only by Enable.</summary>
    Public Sub New(mapControl As GMapControl, overlayId As String)
        If mapControl Is Nothing Then Throw New ArgumentNullException(NameOf(mapControl))
        _map = mapControl
        _overlay = New GMapOverlay(overlayId)
        _timer.AutoReset = True
        AddHandler _timer.Elapsed, Sub() If _isEnabled Then StartRefreshWorker()
    End Sub

    ''' <summary>Attaches the overlay to the map and begins fetching fires.</summary>
    Public Sub Enable()
        If _isDisposed Then Throw New ObjectDisposedException(NameOf(WildfireOverlayManager))
        If _isEnabled Then Return
        _isEnabled = True
        If Not _map.Overlays.Contains(_overlay) Then _map.Overlays.Add(_overlay)
        _overlay.IsVisibile = True
        AddHandler _map.Paint, AddressOf OnMapPaint
        AddHandler _map.MouseClick, AddressOf OnMapMouseClick
        AddHandler _map.OnPolygonClick, AddressOf OnMapPolygonClick
        StartRefreshWorker()
        _timer.Interval = TimeSpan.FromMinutes(RefreshMinutes).TotalMilliseconds
        _timer.Start()
    End Sub

    ''' <summary>Hides the overlay; no further refreshes until Enable.</summary>
    Public Sub Disable()
        If Not _isEnabled Then Return
        _timer.Stop()
        _isEnabled = False
        RemoveHandler _map.Paint, AddressOf OnMapPaint
        RemoveHandler _map.MouseClick, AddressOf OnMapMouseClick
        RemoveHandler _map.OnPolygonClick, AddressOf OnMapPolygonClick
        _overlay.IsVisibile = False
        UIInvoke(AddressOf _map.Invalidate)
    End Sub

#End Region

#Region " Style Properties "

    Public Property FillOpacity As Single
        Get
            Return _fillOpacity
        End Get
        Set(value As Single)
            _fillOpacity = Math.Max(0.0F, Math.Min(1.0F, value))
            If _isEnabled Then UIInvoke(AddressOf RebuildPolygons)
        End Set
    End Property

    Public Property BorderOpacity As Single
        Get
            Return _borderOpacity
        End Get
        Set(value As Single)
            _borderOpacity = Math.Max(0.0F, Math.Min(1.0F, value))
            If _isEnabled Then UIInvoke(AddressOf RebuildPolygons)
        End Set
    End Property

    Public Property LineWidth As Single
        Get
            Return _lineWidth
        End Get
        Set(value As Single)
            _lineWidth = Math.Max(1.0F, value)
            If _isEnabled Then UIInvoke(AddressOf RebuildPolygons)
        End Set
    End Property

    ''' <summary>Labels are drawn in Paint, so a repaint is enough.</summary>
    Public Property ShowLabels As Boolean
        Get
            Return _showLabels
        End Get
        Set(value As Boolean)
            _showLabels = value
            If _isEnabled Then UIInvoke(AddressOf _map.Invalidate)
        End Set
    End Property

    Public Property VisibleCategories As FireCategoryFilter
        Get
            Return _visibleCategories
        End Get
        Set(value As FireCategoryFilter)
            _visibleCategories = value
            If _isEnabled Then UIInvoke(AddressOf RebuildPolygons)
        End Set
    End Property

    ''' <summary>Leaves out fires at 100% containment.</summary>
    Public Property ShowActiveFiresOnly As Boolean
        Get
            Return _showActiveFiresOnly
        End Get
        Set(value As Boolean)
            _showActiveFiresOnly = value
            If _isEnabled Then UIInvoke(AddressOf RebuildPolygons)
        End Set
    End Property

    ''' <summary>UTC time of the last successful refresh; MinValue before the first.</summary>
    Public ReadOnly Property LastRefresh As Date
        Get
            Return _lastRefresh
        End Get
    End Property

    Private Function IsShown(category As String, percentContained As Double) As Boolean
        Return (_visibleCategories And CategoryOf(category)) <> 0 AndAlso Not (_showActiveFiresOnly AndAlso percentContained >= 100.0)
    End Function

    ''' <summary>WF wildfire, RX prescribed burn, CX complex; any other code is Other.</summary>
    Friend Shared Function CategoryOf(category As String) As FireCategoryFilter
        Select Case If(category, "").Trim().ToUpperInvariant()
            Case "WF" : Return FireCategoryFilter.Wildfires
            Case "RX" : Return FireCategoryFilter.Prescribed
            Case "CX" : Return FireCategoryFilter.Complexes
            Case Else : Return FireCategoryFilter.Other
        End Select
    End Function

#End Region

#Region " Refresh "

    Private Sub StartRefreshWorker()
        ' One refresh at a time; a tick during a running refresh is dropped.
        If Interlocked.CompareExchange(_isRefreshing, 1, 0) <> 0 Then Return
        Dim worker As New Thread(AddressOf RefreshWorker) With {.IsBackground = True, .Name = "Wildfire-Refresh"}
        worker.Start()
    End Sub

    ''' <summary>
    ''' Downloads both layers. A failure keeps the fires already shown and raises RefreshFailed.
    ''' </summary>
    Private Sub RefreshWorker()
        Try
            Dim incidents As New List(Of WildfireIncident)
            Dim perimeters As New List(Of WildfirePerimeter)
            FetchLayer(IncidentLayer, incidents, perimeters)
            FetchLayer(PerimeterLayer, incidents, perimeters)
            ' An incident with a perimeter is drawn as that perimeter.
            Dim mapped As New HashSet(Of String)(perimeters.Select(Function(p) IrwinKey(p.IrwinId)))
            Dim lone As List(Of WildfireIncident) = incidents.Where(Function(i) IrwinKey(i.IrwinID) = "" OrElse Not mapped.Contains(IrwinKey(i.IrwinID))).ToList()
            SyncLock _lock
                _perimeters = perimeters
                _loneIncidents = lone
            End SyncLock
            _lastRefresh = Date.UtcNow
            functions.Log("Wildfire Overlay: " & perimeters.Count & " perimeter(s), " & incidents.Count & " incident(s)")
            UIInvoke(AddressOf RebuildPolygons)
            RaiseEvent RefreshCompleted(Me, New FireRefreshEventArgs(_lastRefresh, perimeters, incidents))
        Catch ex As Exception
            functions.Log("!!Wildfire Overlay refresh: " & ex.Message)
            RaiseEvent RefreshFailed(Me, New FireErrorEventArgs(ex))
        Finally
            Interlocked.Exchange(_isRefreshing, 0)
        End Try
    End Sub

    Private Shared Sub FetchLayer(layer As String, incidents As List(Of WildfireIncident), perimeters As List(Of WildfirePerimeter))
        Dim offset As Integer = 0
        For page As Integer = 1 To MaxPages
            Dim url As String = String.Format(CultureInfo.InvariantCulture, WfigsQueryUrl, layer, offset)
            Dim more As Integer = ParseReply(AdsbHttp.GetString(url, RequestTimeoutMs, Nothing), incidents, perimeters)
            If more = 0 Then Return
            offset += more
        Next
    End Sub

    ''' <summary>
    ''' Reads one Esri JSON query reply: a feature with a point is an incident, one with rings a
    ''' perimeter (its largest ring). Returns the number of features read when the service has
    ''' more pages, else 0. An error reply throws.
    ''' </summary>
    Friend Shared Function ParseReply(reply As String, incidents As List(Of WildfireIncident), perimeters As List(Of WildfirePerimeter)) As Integer
        Dim root As JObject = JObject.Parse(reply)
        If root("error") IsNot Nothing Then Throw New InvalidDataException("WFIGS: " & CStr(root("error")("message")))
        Dim features As JArray = TryCast(root("features"), JArray)
        If features Is Nothing Then Throw New InvalidDataException("WFIGS: the reply has no features")

        For Each feature As JObject In features.OfType(Of JObject)()
            Dim a As JObject = TryCast(feature("attributes"), JObject)
            Dim geometry As JObject = TryCast(feature("geometry"), JObject)
            If a Is Nothing OrElse geometry Is Nothing Then Continue For
            Dim rings As JArray = TryCast(geometry("rings"), JArray)
            If rings IsNot Nothing Then
                Dim ring As List(Of PointLatLng) = LargestRing(rings)
                If ring.Count < 3 Then Continue For
                perimeters.Add(New WildfirePerimeter With {
                    .IncidentName = Text(a, "IncidentName"),
                    .IncidentTypeCategory = Text(a, "IncidentTypeCategory"),
                    .GISAcres = Number(a, "GISAcres", 0.0),
                    .AutoCalcAcres = Number(a, "Acres_AutoCalc", 0.0),
                    .PercentContained = Number(a, "PercentContained", -1.0),
                    .MapMethod = Text(a, "MapMethod"),
                    .DateCurrent = UtcDate(a, "DateCurrent"),
                    .PolygonDateTime = UtcDate(a, "PolygonDateTime"),
                    .ICS209ReportDateTime = UtcDate(a, "ICS209ReportDateTime"),
                    .FireDiscoveryDateTime = UtcDate(a, "FireDiscoveryDateTime"),
                    .IrwinId = Text(a, "IrwinID"),
                    .ManagementOrg = Text(a, "IncidentManagementOrganization"),
                    .Polygon = ring})
            Else
                Dim x As Double = Number(geometry, "x", Double.NaN), y As Double = Number(geometry, "y", Double.NaN)
                If Double.IsNaN(x) OrElse Double.IsNaN(y) Then Continue For
                incidents.Add(New WildfireIncident With {
                    .IncidentName = Text(a, "IncidentName"),
                    .IncidentTypeCategory = Text(a, "IncidentTypeCategory"),
                    .IncidentSize = Number(a, "IncidentSize", 0.0),
                    .PercentContained = Number(a, "PercentContained", -1.0),
                    .FireDiscoveryDateTime = UtcDate(a, "FireDiscoveryDateTime"),
                    .ICS209ReportDateTime = UtcDate(a, "ICS209ReportDateTime"),
                    .IrwinID = Text(a, "IrwinID"),
                    .POOState = Text(a, "POOState").Replace("US-", ""),
                    .POOCounty = Text(a, "POOCounty"),
                    .DispatchCenterID = Text(a, "POODispatchCenterID"),
                    .ShortDescription = Text(a, "IncidentShortDescription"),
                    .Location = New PointLatLng(y, x)})
            End If
        Next
        Return If(root.Value(Of Boolean?)("exceededTransferLimit").GetValueOrDefault(), features.Count, 0)
    End Function

    ''' <summary>The ring of [lon, lat] pairs with the largest area: the main body of the fire.</summary>
    Private Shared Function LargestRing(rings As JArray) As List(Of PointLatLng)
        Dim best As New List(Of PointLatLng)
        Dim bestArea As Double = -1.0
        For Each ring As JArray In rings.OfType(Of JArray)()
            Dim points As List(Of PointLatLng) = ring.OfType(Of JArray)().Select(Function(p) New PointLatLng(CDbl(p(1)), CDbl(p(0)))).ToList()
            Dim area As Double = 0.0
            For i As Integer = 0 To points.Count - 1
                Dim j As Integer = (i + 1) Mod points.Count
                area += points(i).Lng * points(j).Lat - points(j).Lng * points(i).Lat
            Next
            If Math.Abs(area) > bestArea Then
                best = points
                bestArea = Math.Abs(area)
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' The perimeter layer prefixes its fields poly_ (the polygon's own) or attr_ (the incident's);
    ''' the incident layer has none. Names are matched without regard to case; null is absent.
    ''' </summary>
    Private Shared Function Field(a As JObject, name As String) As JToken
        For Each candidate As String In {name, "poly_" & name, "attr_" & name}
            Dim value As JToken = a.GetValue(candidate, StringComparison.OrdinalIgnoreCase)
            If value IsNot Nothing AndAlso value.Type <> JTokenType.Null Then Return value
        Next
        Return Nothing
    End Function

    Private Shared Function Text(a As JObject, name As String) As String
        Dim value As JToken = Field(a, name)
        Return If(value Is Nothing, "", CStr(value).Trim())
    End Function

    Private Shared Function Number(a As JObject, name As String, unknown As Double) As Double
        Dim value As JToken = Field(a, name)
        Dim result As Double
        If value IsNot Nothing AndAlso Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
        Return unknown
    End Function

    ''' <summary>The services give dates as milliseconds since 1970 UTC.</summary>
    Private Shared Function UtcDate(a As JObject, name As String) As Date
        Dim milliseconds As Double = Number(a, name, Double.NaN)
        If Double.IsNaN(milliseconds) Then Return Date.MinValue
        Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(milliseconds)
    End Function

    ''' <summary>IRWIN ids come with or without braces and in either case.</summary>
    Private Shared Function IrwinKey(irwinId As String) As String
        Return If(irwinId, "").Trim("{"c, "}"c, " "c).ToUpperInvariant()
    End Function

#End Region

#Region " Polygons and labels "

    ''' <summary>Rebuilds the perimeter polygons on the UI thread; each owns its brush and pen.</summary>
    Private Sub RebuildPolygons()
        For Each polygon As GMapPolygon In _overlay.Polygons
            polygon.Fill?.Dispose()
            polygon.Stroke?.Dispose()
        Next
        _overlay.Polygons.Clear()
        If Not _isEnabled Then Return
        Dim perimeters As List(Of WildfirePerimeter)
        SyncLock _lock
            perimeters = _perimeters
        End SyncLock
        For Each fire In perimeters.Where(Function(p) IsShown(p.IncidentTypeCategory, p.PercentContained))
            Dim style As FireStyle = FireStyle.ForFire(fire.IncidentTypeCategory, fire.PercentContained)
            _overlay.Polygons.Add(New GMapPolygon(fire.Polygon, fire.IncidentName) With {
                .Fill = New SolidBrush(Faded(style.FillColor, _fillOpacity)),
                .Stroke = New Pen(Faded(style.BorderColor, _borderOpacity), _lineWidth),
                .IsHitTestVisible = True,
                .Tag = fire})
        Next
        _map.Invalidate()
    End Sub

    ''' <summary>The style's own alpha scaled by the opacity setting.</summary>
    Private Shared Function Faded(color As Color, opacity As Single) As Color
        Return Color.FromArgb(CInt(color.A * opacity), color)
    End Function

    ''' <summary>
    ''' Draws the incident dots and the labels, and keeps their screen rectangles for clicks. A
    ''' label that would cover a dot or a label already drawn is left out.
    ''' </summary>
    Private Sub OnMapPaint(sender As Object, e As PaintEventArgs)
        If Not _isEnabled Then Return
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        Dim hits As New List(Of KeyValuePair(Of Rectangle, Object))
        Dim perimeters As List(Of WildfirePerimeter)
        Dim incidents As List(Of WildfireIncident)
        SyncLock _lock
            perimeters = _perimeters
            incidents = _loneIncidents
        End SyncLock

        For Each fire In incidents.Where(Function(i) IsShown(i.IncidentTypeCategory, i.PercentContained))
            Dim p As GPoint = _map.FromLatLngToLocal(fire.Location)
            If Not _map.ClientRectangle.Contains(CInt(p.X), CInt(p.Y)) Then Continue For
            Dim style As FireStyle = FireStyle.ForFire(fire.IncidentTypeCategory, fire.PercentContained)
            Dim dot As New Rectangle(CInt(p.X) - 5, CInt(p.Y) - 5, 10, 10)
            Using fill As New SolidBrush(Color.FromArgb(CInt(230 * _borderOpacity), style.FillColor)),
                  rim As New Pen(Color.FromArgb(CInt(255 * _borderOpacity), style.BorderColor), 1.5F)
                g.FillEllipse(fill, dot)
                g.DrawEllipse(rim, dot)
            End Using
            hits.Add(New KeyValuePair(Of Rectangle, Object)(dot, fire))
            If _showLabels Then DrawLabel(g, fire.DisplayLabel, CInt(p.X), CInt(p.Y) + 16, style.BorderColor, fire, hits)
        Next

        If _showLabels Then
            For Each fire In perimeters.Where(Function(f) IsShown(f.IncidentTypeCategory, f.PercentContained))
                ' The vertex mean stands in for the centre.
                Dim center As New PointLatLng(fire.Polygon.Average(Function(q) q.Lat), fire.Polygon.Average(Function(q) q.Lng))
                Dim p As GPoint = _map.FromLatLngToLocal(center)
                If Not _map.ClientRectangle.Contains(CInt(p.X), CInt(p.Y)) Then Continue For
                DrawLabel(g, fire.DisplayLabel, CInt(p.X), CInt(p.Y), FireStyle.ForFire(fire.IncidentTypeCategory, fire.PercentContained).BorderColor, fire, hits)
            Next
        End If

        SyncLock _hitLock
            _hitRects = hits
        End SyncLock
    End Sub

    ''' <summary>A dark box with a rim of the fire's colour, centred on x, y.</summary>
    Private Sub DrawLabel(g As Graphics, text As String, x As Integer, y As Integer, rimColor As Color, fire As Object,
                          hits As List(Of KeyValuePair(Of Rectangle, Object)))
        If String.IsNullOrEmpty(text) Then Return
        Dim size As SizeF = g.MeasureString(text, _labelFont)
        Dim box As New Rectangle(x - CInt(size.Width) \ 2 - 5, y - CInt(size.Height) \ 2 - 3, CInt(size.Width) + 10, CInt(size.Height) + 6)
        If hits.Any(Function(h) h.Key.IntersectsWith(box)) Then Return
        Using back As New SolidBrush(Color.FromArgb(CInt(200 * _borderOpacity), 20, 20, 20)),
              rim As New Pen(Color.FromArgb(CInt(220 * _borderOpacity), rimColor), 1.0F),
              ink As New SolidBrush(Color.FromArgb(CInt(255 * _borderOpacity), 255, 255, 255))
            g.FillRectangle(back, box)
            g.DrawRectangle(rim, box)
            g.DrawString(text, _labelFont, ink, box.X + 5, box.Y + 3)
        End Using
        hits.Add(New KeyValuePair(Of Rectangle, Object)(box, fire))
    End Sub

#End Region

#Region " GMapControl Integration "

    ''' <summary>The fire under a point of the last paint's dots and labels, or Nothing.</summary>
    Private Function HitAt(location As Point) As Object
        SyncLock _hitLock
            For i As Integer = _hitRects.Count - 1 To 0 Step -1
                If _hitRects(i).Key.Contains(location) Then Return _hitRects(i).Value
            Next
        End SyncLock
        Return Nothing
    End Function

    Private Sub OnMapMouseClick(sender As Object, e As MouseEventArgs)
        If Not _isEnabled OrElse e.Button <> MouseButtons.Left Then Return
        Dim fire As Object = HitAt(e.Location)
        If fire IsNot Nothing Then RaiseEvent FireLabelClicked(Me, New FireLabelClickEventArgs(fire))
    End Sub

    ''' <summary>A click on a label inside the polygon is left to OnMapMouseClick, so it raises one event.</summary>
    Private Sub OnMapPolygonClick(item As GMapPolygon, e As MouseEventArgs)
        If Not _isEnabled OrElse e.Button <> MouseButtons.Left OrElse HitAt(e.Location) IsNot Nothing Then Return
        Dim fire As WildfirePerimeter = TryCast(item.Tag, WildfirePerimeter)
        If fire IsNot Nothing Then RaiseEvent FireLabelClicked(Me, New FireLabelClickEventArgs(fire))
    End Sub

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

#End Region

#Region " IDisposable "

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        Disable()
        _isDisposed = True
        _timer.Dispose()
        UIInvoke(Sub()
                     RebuildPolygons()
                     _map.Overlays.Remove(_overlay)
                 End Sub)
        _labelFont.Dispose()
    End Sub

#End Region

#Region " Private State "

    Private ReadOnly _map As GMapControl
    Private ReadOnly _overlay As GMapOverlay
    Private ReadOnly _timer As New System.Timers.Timer()
    Private ReadOnly _labelFont As New Font("Arial", 7.5F, FontStyle.Bold)

    ''' <summary>The lists are replaced whole, never changed in place; readers take them under _lock.</summary>
    Private _perimeters As New List(Of WildfirePerimeter)
    Private _loneIncidents As New List(Of WildfireIncident)
    Private ReadOnly _lock As New Object()
    Private _hitRects As New List(Of KeyValuePair(Of Rectangle, Object))
    Private ReadOnly _hitLock As New Object()

    Private _fillOpacity As Single = 0.7F
    Private _borderOpacity As Single = 1.0F
    Private _lineWidth As Single = 2.0F
    Private _showLabels As Boolean = True
    Private _visibleCategories As FireCategoryFilter = FireCategoryFilter.All
    Private _showActiveFiresOnly As Boolean

    Private _isEnabled As Boolean
    Private _isDisposed As Boolean
    Private _isRefreshing As Integer
    Private _lastRefresh As Date = Date.MinValue

#End Region

End Class

End Namespace
