' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: the map control.
' It paints tiles (loaded off the UI thread), then each overlay's routes, polygons, markers and
' tooltips, then raises Paint; it pans with the drag button, zooms with the wheel and raises the
' marker, route and polygon events.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports GMap.NET.MapProviders
Imports GMap.NET.ObjectModel
Imports GMap.NET.Projections

Namespace Global.GMap.NET.WindowsForms

    ''' <summary>
    ''' Shows a slippy-map picture of tiles and overlay shapes and turns mouse input into pans,
    ''' wheel zooms and item events. Every paint rebuilds the view from Position and the whole Zoom
    ''' level. The pixel origin from GetOrigin projects routes, polygons and markers each time, and
    ''' markers and tooltips are drawn in separate passes. Missing tiles go into a dictionary and a
    ''' queue shared under one lock with a single background loader thread, which fills each slot in
    ''' and posts a repaint. Dispose sets the closing flag so that thread exits. Drag state spans
    ''' mouse-down, move, up and click, so that a click ending a drag raises no item events.
    ''' </summary>
    Public Class GMapControl
        Inherits UserControl

        ''' <summary>Shapes are clipped to the view plus this margin before drawing (GDI+ fails on huge coordinates).</summary>
        Private Const ClipMargin As Integer = 1000
        ' One tile thread: under Mono, End (Environment.Exit) hangs while two threads wait on the same lock.
        Private Const TileThreads As Integer = 1

        Public Event OnMarkerClick As MarkerClickHandler
        Public Event OnMarkerEnter As MarkerHoverHandler
        Public Event OnMarkerLeave As MarkerHoverHandler
        Public Event OnRouteClick As RouteClickHandler
        Public Event OnPolygonClick As PolygonClickHandler
        Public Event OnMapDrag As MapChangedHandler
        Public Event OnMapZoomChanged As MapChangedHandler
        Public Event OnPositionChanged As PositionChangedHandler

        Private _position As PointLatLng
        Private _zoom As Integer
        Private _provider As GMapProvider = GMapProviders.EmptyProvider
        Private ReadOnly _overMarkers As New HashSet(Of GMapMarker)
        Private _dragArmed, _dragging, _dragged As Boolean
        Private _dragStart As Point
        Private _dragCenterX, _dragCenterY As Double
        Private _repaintPosted As Integer

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            Overlays = New GMapItemCollection(Of GMapOverlay)(AddressOf AttachOverlay, AddressOf RequestRepaint)
        End Sub

#Region "Properties"
        ' Stored for the designer and start-up code; the stand-in draws without them.
        Public Property Bearing As Single
        Public Property DisableAltForSelection As Boolean
        Public Property DisableFocusOnMouseEnter As Boolean
        Public Property GrayScaleMode As Boolean
        Public Property HelperLineOption As HelperLineOptions
        Public Property LevelsKeepInMemory As Integer
        Public Property MapScaleInfoEnabled As Boolean
        Public Property RetryLoadTile As Integer
        Public Property ScaleMode As ScaleModes
        Public Property SelectedAreaFillColor As Color
        Public Property ShowTileGridLines As Boolean
        Public Property MouseWheelZoomType As MouseWheelZoomType
        ''' <summary>Night mode as the program records it; the tiles change only through ColorMatrix.</summary>
        Public Property NegativeMode As Boolean

        Public Property CanDragMap As Boolean = True
        Public Property DragButton As MouseButtons = MouseButtons.Left
        Public Property MouseWheelZoomEnabled As Boolean = True
        ''' <summary>Where no tile is loaded, the map shows this colour.</summary>
        Public Property EmptyTileColor As Color = Color.Navy
        ''' <summary>Applied to the tile pictures (Nothing = as loaded).</summary>
        Public Property ColorMatrix As ColorMatrix
        Public Property MarkersEnabled As Boolean = True
        Public Property PolygonsEnabled As Boolean = True
        Public Property RoutesEnabled As Boolean = True
        ''' <summary>Draws a small cross at the centre of the map.</summary>
        Public Property ShowCenter As Boolean
        Public Property MinZoom As Integer
        Public Property MaxZoom As Integer = 22

        Public ReadOnly Property Overlays As GMapItemCollection(Of GMapOverlay)

        Public ReadOnly Property Manager As GMaps
            Get
                Return GMaps.Instance
            End Get
        End Property

        ''' <summary>The tile cache folder (shared by every map); reading it creates it.</summary>
        Public Property CacheLocation As String
            Get
                Return GMaps.Instance.CacheLocation
            End Get
            Set(value As String)
                GMaps.Instance.CacheLocation = value
                ReloadMap()
            End Set
        End Property

        ''' <summary>The map centre. Setting it repaints and raises OnPositionChanged.</summary>
        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                Dim p As New PointLatLng(Math.Max(-MercatorProjection.MaxLatitude, Math.Min(MercatorProjection.MaxLatitude, value.Lat)),
                                         Math.Max(-180, Math.Min(180, value.Lng)))
                If p = _position Then Return
                _position = p
                RequestRepaint()
                RaiseEvent OnPositionChanged(p)
            End Set
        End Property

        ''' <summary>The zoom level: whole, kept within MinZoom..MaxZoom. A change repaints and raises OnMapZoomChanged.</summary>
        Public Property Zoom As Double
            Get
                Return _zoom
            End Get
            Set(value As Double)
                ' Rounding to a whole level here differs from GMap.NET, whose Zoom takes
                ' fractional values and scales the rendered map between levels. In this stub, 3.4
                ' becomes 3 and 3.6 becomes 4.
                Dim z = CInt(Math.Round(Math.Max(MinZoom, Math.Min(MaxZoom, value))))
                z = Math.Max(0, Math.Min(30, z))
                If z = _zoom Then Return
                _zoom = z
                RequestRepaint()
                RaiseEvent OnMapZoomChanged()
            End Set
        End Property

        ''' <summary>The tile source; Nothing means the empty provider. Setting it retries failed tiles.</summary>
        Public Property MapProvider As GMapProvider
            Get
                Return _provider
            End Get
            Set(value As GMapProvider)
                _provider = If(value, GMapProviders.EmptyProvider)
                SyncLock _tileLock
                    For Each key In _slots.Where(Function(kv) kv.Value.Failed).Select(Function(kv) kv.Key).ToList()
                        _slots.Remove(key)
                    Next
                End SyncLock
                RequestRepaint()
            End Set
        End Property

        ''' <summary>The lat/lng box of the client area; empty while the control has no size.</summary>
        Public ReadOnly Property ViewArea As RectLatLng
            Get
                If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return New RectLatLng()
                Dim nw = FromLocalToLatLng(0, 0)
                Dim se = FromLocalToLatLng(ClientSize.Width, ClientSize.Height)
                Return New RectLatLng(nw.Lat, nw.Lng, se.Lng - nw.Lng, nw.Lat - se.Lat)
            End Get
        End Property

        ''' <summary>True while the mouse is over a visible, hit-testable marker.</summary>
        Public ReadOnly Property IsMouseOverMarker As Boolean
            Get
                Return _overMarkers.Count > 0
            End Get
        End Property
#End Region

#Region "Projection"
        ''' <summary>Global pixel (at the current zoom) of the control's top-left client pixel.</summary>
        Private Sub GetOrigin(ByRef ox As Long, ByRef oy As Long)
            Dim cx, cy As Double
            MercatorProjection.ToPixel(_position, _zoom, cx, cy)
            ox = CLng(Math.Floor(cx)) - ClientSize.Width \ 2
            oy = CLng(Math.Floor(cy)) - ClientSize.Height \ 2
        End Sub

        Private Function ToLocal(point As PointLatLng, ox As Long, oy As Long) As GPoint
            Dim x, y As Double
            MercatorProjection.ToPixel(point, _zoom, x, y)
            Return New GPoint(CLng(Math.Floor(x)) - ox, CLng(Math.Floor(y)) - oy)
        End Function

        Public Function FromLatLngToLocal(point As PointLatLng) As GPoint
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            Return ToLocal(point, ox, oy)
        End Function

        ''' <summary>The point at the centre of a control pixel (the exact inverse of FromLatLngToLocal).</summary>
        Public Function FromLocalToLatLng(x As Integer, y As Integer) As PointLatLng
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            Return MercatorProjection.FromPixel(ox + x + 0.5, oy + y + 0.5, _zoom)
        End Function

        ''' <summary>Routes and polygons are projected on every paint, so this only repaints.</summary>
        Public Sub UpdateRouteLocalPosition(route As GMapRoute)
            RequestRepaint()
        End Sub

        ''' <summary>Fits and centres the view on the route points of the overlay with this Id.</summary>
        Public Function ZoomAndCenterRoutes(overlayId As String) As Boolean
            ' Only the one overlay whose Id matches is fitted. GMap.NET treats a Nothing overlayId
            ' as "all overlays", but here Nothing matches only an overlay whose Id compares equal
            ' to it, an empty one under VB string rules. Otherwise the call returns False.
            Dim overlay = Overlays.FirstOrDefault(Function(o) o.Id = overlayId)
            Return overlay IsNot Nothing AndAlso FitTo(overlay.Routes.SelectMany(Function(r) r.Points).ToList())
        End Function

        ''' <summary>Fits and centres the view on the visible markers of the overlay with this Id.</summary>
        Public Function ZoomAndCenterMarkers(overlayId As String) As Boolean
            ' As with routes, one matching overlay is used; a Nothing overlayId does not widen
            ' this to every overlay as it does in GMap.NET.
            Dim overlay = Overlays.FirstOrDefault(Function(o) o.Id = overlayId)
            Return overlay IsNot Nothing AndAlso FitTo(overlay.Markers.Where(Function(m) m.IsVisible).Select(Function(m) m.Position).ToList())
        End Function

        ''' <summary>Centres on the points' box at the largest zoom (at most MaxZoom) that shows it whole.</summary>
        Private Function FitTo(points As List(Of PointLatLng)) As Boolean
            If points.Count = 0 Then Return False
            Dim nw As New PointLatLng(points.Max(Function(p) p.Lat), points.Min(Function(p) p.Lng))
            Dim se As New PointLatLng(points.Min(Function(p) p.Lat), points.Max(Function(p) p.Lng))
            Dim z = MaxZoom
            Dim x1, y1, x2, y2 As Double
            Do
                MercatorProjection.ToPixel(nw, z, x1, y1)
                MercatorProjection.ToPixel(se, z, x2, y2)
                If z <= MinZoom OrElse (x2 - x1 <= ClientSize.Width AndAlso y2 - y1 <= ClientSize.Height) Then Exit Do
                z -= 1
            Loop
            Position = MercatorProjection.FromPixel((x1 + x2) / 2, (y1 + y2) / 2, z)
            Zoom = z
            Return True
        End Function
#End Region

#Region "Painting"
        Private Sub AttachOverlay(overlay As GMapOverlay, added As Boolean)
            If added Then
                overlay.Control = Me
            ElseIf overlay.Control Is Me Then
                overlay.Control = Nothing
            End If
        End Sub

        ''' <summary>Repaints soon; callable from any thread.</summary>
        Friend Sub RequestRepaint()
            If IsDisposed OrElse Not IsHandleCreated Then Return
            If Not InvokeRequired Then
                Invalidate()
            ElseIf Interlocked.Exchange(_repaintPosted, 1) = 0 Then
                Try
                    BeginInvoke(New MethodInvoker(AddressOf PostedRepaint))
                Catch ex As InvalidOperationException
                End Try
            End If
        End Sub

        Private Sub PostedRepaint()
            Interlocked.Exchange(_repaintPosted, 0)
            Invalidate()
        End Sub

        ''' <summary>Forgets every loaded tile, so the view is fetched again (from the caches first).</summary>
        Public Sub ReloadMap()
            SyncLock _tileLock
                For Each slot In _slots.Values
                    slot.Image?.Dispose()
                Next
                _slots.Clear()
            End SyncLock
            RequestRepaint()
        End Sub

        ''' <summary>Tiles, then per overlay routes, polygons, markers and tooltips, the centre cross, then Paint.</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.SetClip(ClientRectangle)
            Using back As New SolidBrush(EmptyTileColor)
                g.FillRectangle(back, ClientRectangle)
            End Using
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            DrawTiles(g, ox, oy)
            For Each overlay In Overlays.ToArray()
                If overlay.IsVisibile Then DrawOverlay(g, overlay, ox, oy)
            Next
            If ShowCenter Then
                Dim cx = ClientSize.Width \ 2, cy = ClientSize.Height \ 2
                Using pen As New Pen(Color.Red, 1)
                    g.DrawLine(pen, cx - 6, cy, cx + 6, cy)
                    g.DrawLine(pen, cx, cy - 6, cx, cy + 6)
                End Using
            End If
            g.ResetTransform()
            MyBase.OnPaint(e)
        End Sub

        Private Sub DrawOverlay(g As Graphics, overlay As GMapOverlay, ox As Long, oy As Long)
            Dim view = ViewBox()
            If RoutesEnabled Then
                For Each route In overlay.Routes.ToArray()
                    Try
                        If route.Stroke Is Nothing Then Continue For
                        For Each run In ClipLine(LocalPoints(route.Points, ox, oy), view)
                            If run.Length >= 2 Then g.DrawLines(route.Stroke, run)
                        Next
                    Catch ex As Exception
                    End Try
                Next
            End If
            If PolygonsEnabled Then
                For Each polygon In overlay.Polygons.Where(Function(p) p.IsVisible).ToArray()
                    Try
                        Dim ring = ClipRing(LocalPoints(polygon.Points, ox, oy), view)
                        If ring.Length >= 3 AndAlso polygon.Fill IsNot Nothing Then g.FillPolygon(polygon.Fill, ring)
                        If polygon.Stroke Is Nothing Then Continue For
                        If ring.Length = 2 Then g.DrawLine(polygon.Stroke, ring(0), ring(1))
                        If ring.Length >= 3 Then g.DrawPolygon(polygon.Stroke, ring)
                    Catch ex As Exception
                    End Try
                Next
            End If
            If Not MarkersEnabled Then Return
            Dim markers = overlay.Markers.Where(Function(m) m.IsVisible).ToArray()
            For Each marker In markers
                Dim anchor = ToLocal(marker.Position, ox, oy)
                marker.ToolTipPosition = New Point(Pixel(anchor.X), Pixel(anchor.Y))
                marker.LocalPosition = New Point(marker.ToolTipPosition.X + marker.Offset.X, marker.ToolTipPosition.Y + marker.Offset.Y)
                Isolated(g, AddressOf marker.OnRender)
            Next
            For Each marker In markers
                If marker.ToolTip IsNot Nothing AndAlso Not String.IsNullOrEmpty(marker.ToolTipText) AndAlso
                   (marker.ToolTipMode = MarkerTooltipMode.Always OrElse
                    marker.ToolTipMode = MarkerTooltipMode.OnMouseOver AndAlso _overMarkers.Contains(marker)) Then
                    Isolated(g, AddressOf marker.ToolTip.OnRender)
                End If
            Next
        End Sub

        ''' <summary>Runs one item's drawing with its own graphics state; its faults stop only itself.</summary>
        Private Shared Sub Isolated(g As Graphics, draw As Action(Of Graphics))
            Dim state = g.Save()
            Try
                draw(g)
            Catch ex As Exception
            Finally
                g.Restore(state)
            End Try
        End Sub

        ''' <summary>Keeps far-off pixels within what GDI+ can draw; they stay off-screen.</summary>
        Private Shared Function Pixel(value As Long) As Integer
            Return CInt(Math.Max(-1000000L, Math.Min(1000000L, value)))
        End Function

        Private Function ViewBox() As RectangleF
            Return New RectangleF(-ClipMargin, -ClipMargin, ClientSize.Width + 2 * ClipMargin, ClientSize.Height + 2 * ClipMargin)
        End Function

        Private Function LocalPoints(points As List(Of PointLatLng), ox As Long, oy As Long) As PointD()
            Return points.ToArray().Select(Function(p)
                                               Dim x, y As Double
                                               MercatorProjection.ToPixel(p, _zoom, x, y)
                                               Return New PointD(Math.Floor(x) - ox, Math.Floor(y) - oy)
                                           End Function).ToArray()
        End Function
#End Region

#Region "Clipping and hit testing"
        Private Structure PointD
            Public X, Y As Double

            Public Sub New(x As Double, y As Double)
                Me.X = x
                Me.Y = y
            End Sub
        End Structure

        ''' <summary>The parts of a polyline inside the box (Liang-Barsky on each segment), as runs of points.</summary>
        Private Shared Function ClipLine(points As PointD(), box As RectangleF) As List(Of PointF())
            Dim runs As New List(Of PointF())
            Dim run As New List(Of PointF)
            For i = 0 To points.Length - 2
                Dim a = points(i), b = points(i + 1)
                Dim t0 = 0.0, t1 = 1.0
                Dim dx = b.X - a.X, dy = b.Y - a.Y
                Dim inside = ClipEdge(-dx, a.X - box.Left, t0, t1) AndAlso ClipEdge(dx, box.Right - a.X, t0, t1) AndAlso
                             ClipEdge(-dy, a.Y - box.Top, t0, t1) AndAlso ClipEdge(dy, box.Bottom - a.Y, t0, t1)
                If Not inside OrElse t0 > 0 Then
                    If run.Count >= 2 Then runs.Add(run.ToArray())
                    run.Clear()
                End If
                If inside Then
                    If run.Count = 0 Then run.Add(New PointF(CSng(a.X + t0 * dx), CSng(a.Y + t0 * dy)))
                    run.Add(New PointF(CSng(a.X + t1 * dx), CSng(a.Y + t1 * dy)))
                End If
            Next
            If run.Count >= 2 Then runs.Add(run.ToArray())
            Return runs
        End Function

        Private Shared Function ClipEdge(p As Double, q As Double, ByRef t0 As Double, ByRef t1 As Double) As Boolean
            If p = 0 Then Return q >= 0
            Dim r = q / p
            If p < 0 Then
                If r > t1 Then Return False
                If r > t0 Then t0 = r
            Else
                If r < t0 Then Return False
                If r < t1 Then t1 = r
            End If
            Return True
        End Function

        ''' <summary>A ring cut to the box (Sutherland-Hodgman); the cut edges lie outside the view.</summary>
        Private Shared Function ClipRing(points As PointD(), box As RectangleF) As PointF()
            Dim ring = points.ToList()
            ring = ClipSide(ring, Function(p) p.X >= box.Left, Function(a, b) Cross(a, b, box.Left, True))
            ring = ClipSide(ring, Function(p) p.X <= box.Right, Function(a, b) Cross(a, b, box.Right, True))
            ring = ClipSide(ring, Function(p) p.Y >= box.Top, Function(a, b) Cross(a, b, box.Top, False))
            ring = ClipSide(ring, Function(p) p.Y <= box.Bottom, Function(a, b) Cross(a, b, box.Bottom, False))
            Return ring.Select(Function(p) New PointF(CSng(p.X), CSng(p.Y))).ToArray()
        End Function

        Private Shared Function ClipSide(ring As List(Of PointD), keep As Func(Of PointD, Boolean), cross As Func(Of PointD, PointD, PointD)) As List(Of PointD)
            Dim result As New List(Of PointD)
            For i = 0 To ring.Count - 1
                Dim current = ring(i), previous = ring((i + ring.Count - 1) Mod ring.Count)
                If keep(current) Then
                    If Not keep(previous) Then result.Add(cross(previous, current))
                    result.Add(current)
                ElseIf keep(previous) Then
                    result.Add(cross(previous, current))
                End If
            Next
            Return result
        End Function

        Private Shared Function Cross(a As PointD, b As PointD, edge As Double, vertical As Boolean) As PointD
            If vertical Then Return New PointD(edge, a.Y + (b.Y - a.Y) * (edge - a.X) / (b.X - a.X))
            Return New PointD(a.X + (b.X - a.X) * (edge - a.Y) / (b.Y - a.Y), edge)
        End Function

        ''' <summary>Hit-testable markers under a pixel, top-most (drawn last) first.</summary>
        Private Function MarkersAt(pt As Point) As List(Of GMapMarker)
            Dim hits As New List(Of GMapMarker)
            If Not MarkersEnabled Then Return hits
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            For Each overlay In Overlays.Reverse().Where(Function(o) o.IsVisibile)
                For Each marker In overlay.Markers.Reverse()
                    If Not marker.IsVisible OrElse Not marker.IsHitTestVisible Then Continue For
                    Dim anchor = ToLocal(marker.Position, ox, oy)
                    If New Rectangle(Pixel(anchor.X) + marker.Offset.X, Pixel(anchor.Y) + marker.Offset.Y, marker.Size.Width, marker.Size.Height).Contains(pt) Then hits.Add(marker)
                Next
            Next
            Return hits
        End Function

        Private Function RouteAt(pt As Point) As GMapRoute
            If Not RoutesEnabled Then Return Nothing
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            For Each overlay In Overlays.Reverse().Where(Function(o) o.IsVisibile)
                For Each route In overlay.Routes.Reverse().Where(Function(r) r.IsHitTestVisible)
                    Try
                        Dim reach = If(route.Stroke Is Nothing, 0, route.Stroke.Width / 2) + 3
                        Dim pts = LocalPoints(route.Points, ox, oy)
                        For i = 0 To pts.Length - 2
                            If SegmentDistance(pt, pts(i), pts(i + 1)) <= reach Then Return route
                        Next
                    Catch ex As Exception
                    End Try
                Next
            Next
            Return Nothing
        End Function

        Private Function PolygonAt(pt As Point) As GMapPolygon
            If Not PolygonsEnabled Then Return Nothing
            Dim ox, oy As Long
            GetOrigin(ox, oy)
            For Each overlay In Overlays.Reverse().Where(Function(o) o.IsVisibile)
                For Each polygon In overlay.Polygons.Reverse().Where(Function(p) p.IsVisible AndAlso p.IsHitTestVisible)
                    Dim ring = LocalPoints(polygon.Points, ox, oy)
                    Dim inside = False
                    For i = 0 To ring.Length - 1
                        Dim a = ring(i), b = ring((i + 1) Mod ring.Length)
                        If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < a.X + (pt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
                    Next
                    If inside Then Return polygon
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function SegmentDistance(pt As Point, a As PointD, b As PointD) As Double
            Dim dx = b.X - a.X, dy = b.Y - a.Y
            Dim lengthSquared = dx * dx + dy * dy
            Dim t = If(lengthSquared = 0, 0, Math.Max(0, Math.Min(1, ((pt.X - a.X) * dx + (pt.Y - a.Y) * dy) / lengthSquared)))
            Return Math.Sqrt((pt.X - a.X - t * dx) ^ 2 + (pt.Y - a.Y - t * dy) ^ 2)
        End Function
#End Region

#Region "Mouse"
        ''' <summary>Raises OnMarkerEnter/OnMarkerLeave as markers come under the mouse or leave it.</summary>
        Private Sub UpdateMouseOver(pt As Point?)
            Dim hits = If(pt.HasValue, MarkersAt(pt.Value), New List(Of GMapMarker))
            Dim changed = False
            For Each marker In _overMarkers.Where(Function(m) Not hits.Contains(m)).ToList()
                _overMarkers.Remove(marker)
                changed = True
                RaiseEvent OnMarkerLeave(marker)
            Next
            For Each marker In hits
                If _overMarkers.Add(marker) Then
                    changed = True
                    RaiseEvent OnMarkerEnter(marker)
                End If
            Next
            If changed Then Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If Not Focused Then Focus()
            _dragged = False
            If CanDragMap AndAlso e.Button = DragButton Then
                _dragArmed = True
                _dragStart = e.Location
                MercatorProjection.ToPixel(_position, _zoom, _dragCenterX, _dragCenterY)
            End If
        End Sub

        ''' <summary>A drag starts once the mouse has moved DragSize with the button held, so clicks stay clicks.</summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If _dragArmed AndAlso (e.Button And DragButton) = DragButton Then
                Dim dx = e.X - _dragStart.X, dy = e.Y - _dragStart.Y
                If Not _dragging AndAlso (Math.Abs(dx) >= SystemInformation.DragSize.Width OrElse Math.Abs(dy) >= SystemInformation.DragSize.Height) Then
                    _dragging = True
                    _dragged = True
                End If
                If _dragging Then
                    Position = MercatorProjection.FromPixel(_dragCenterX - dx, _dragCenterY - dy, _zoom)
                    RaiseEvent OnMapDrag()
                End If
            Else
                UpdateMouseOver(e.Location)
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If e.Button = DragButton Then
                _dragArmed = False
                _dragging = False
            End If
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
            _dragArmed = False
            _dragging = False
            MyBase.OnMouseCaptureChanged(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            UpdateMouseOver(Nothing)
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>
        ''' The map's item events come after the control's own Click and MouseClick for the same
        ''' mouse-up, and not at all when the mouse-up ended a drag.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If _dragged OrElse IsDisposed Then Return
            UpdateMouseOver(e.Location)
            Dim marker = MarkersAt(e.Location).FirstOrDefault()
            Dim route = RouteAt(e.Location)
            Dim polygon = PolygonAt(e.Location)
            If marker IsNot Nothing Then RaiseEvent OnMarkerClick(marker, e)
            If route IsNot Nothing Then RaiseEvent OnRouteClick(route, e)
            If polygon IsNot Nothing Then RaiseEvent OnPolygonClick(polygon, e)
        End Sub

        ''' <summary>One zoom level per notch, centred on the point under the mouse.</summary>
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Not MouseWheelZoomEnabled OrElse e.Delta = 0 Then Return
            Dim steps = e.Delta \ 120
            If steps = 0 Then steps = Math.Sign(e.Delta)
            Dim target = Math.Max(MinZoom, Math.Min(MaxZoom, _zoom + steps))
            If target = _zoom Then Return
            ' The MouseWheelZoomType setting is never consulted: the view always recentres on the
            ' point under the mouse. In GMap.NET that property chooses how a wheel zoom treats the
            ' mouse position.
            Position = FromLocalToLatLng(e.X, e.Y)
            Zoom = target
        End Sub
#End Region

#Region "Tiles"
        ''' <summary>A tile of one provider layer: waiting, loaded (Image) or Failed.</summary>
        Private NotInheritable Class TileSlot
            Public Provider As GMapProvider
            Public Zoom As Integer
            Public X, Y As Long
            Public Key As String
            Public Image As Image
            Public Failed As Boolean
        End Class

        Private ReadOnly _tileLock As New Object()
        Private ReadOnly _slots As New Dictionary(Of String, TileSlot)
        Private ReadOnly _queue As New Queue(Of TileSlot)
        Private _workers As Integer
        Private _closing As Boolean

        ''' <summary>
        ''' Draws the loaded tiles of the view, asks the tile threads for the missing ones and forgets
        ''' tiles more than one tile outside the view.
        ''' </summary>
        Private Sub DrawTiles(g As Graphics, ox As Long, oy As Long)
            Dim layers = If(_provider.Overlays, New GMapProvider() {})
            Dim last = (1L << _zoom) - 1
            Dim size = MercatorProjection.TileSize
            Dim x0 = Math.Max(0, FloorDiv(ox, size)), x1 = Math.Min(last, FloorDiv(ox + ClientSize.Width - 1, size))
            Dim y0 = Math.Max(0, FloorDiv(oy, size)), y1 = Math.Min(last, FloorDiv(oy + ClientSize.Height - 1, size))
            Using attributes = If(ColorMatrix Is Nothing, Nothing, New ImageAttributes())
                attributes?.SetColorMatrix(ColorMatrix)
                SyncLock _tileLock
                    For Each stale In _slots.Values.Where(Function(s) s.Zoom <> _zoom OrElse s.X < x0 - 1 OrElse s.X > x1 + 1 OrElse s.Y < y0 - 1 OrElse s.Y > y1 + 1).ToList()
                        stale.Image?.Dispose()
                        _slots.Remove(stale.Key)
                    Next
                    For ty = y0 To y1
                        For tx = x0 To x1
                            Dim target As New Rectangle(CInt(tx * size - ox), CInt(ty * size - oy), size, size)
                            For Each layer In layers
                                If layer Is Nothing Then Continue For
                                Dim key = layer.Id.ToString("N") & "/" & _zoom & "/" & tx & "/" & ty
                                Dim slot As TileSlot = Nothing
                                If Not _slots.TryGetValue(key, slot) Then
                                    slot = New TileSlot With {.Provider = layer, .Zoom = _zoom, .X = tx, .Y = ty, .Key = key}
                                    _slots.Add(key, slot)
                                    _queue.Enqueue(slot)
                                    StartTileThreads()
                                ElseIf slot.Image IsNot Nothing Then
                                    If attributes Is Nothing Then
                                        g.DrawImage(slot.Image, target)
                                    Else
                                        g.DrawImage(slot.Image, target, 0, 0, slot.Image.Width, slot.Image.Height, GraphicsUnit.Pixel, attributes)
                                    End If
                                End If
                            Next
                        Next
                    Next
                End SyncLock
            End Using
        End Sub

        Private Shared Function FloorDiv(value As Long, divisor As Integer) As Long
            Return CLng(Math.Floor(value / divisor))
        End Function

        ''' <summary>Called holding _tileLock.</summary>
        Private Sub StartTileThreads()
            Monitor.PulseAll(_tileLock)
            Do While _workers < TileThreads
                _workers += 1
                Dim worker As New Thread(AddressOf LoadTiles) With {.IsBackground = True, .Name = "GMap tile loader"}
                worker.Start()
            Loop
        End Sub

        ''' <summary>A tile thread: takes waiting tiles that are still wanted and loads them (caches, then provider).</summary>
        Private Sub LoadTiles()
            Do
                Dim slot As TileSlot
                SyncLock _tileLock
                    Do While _queue.Count = 0 AndAlso Not _closing
                        Monitor.Wait(_tileLock)
                    Loop
                    If _closing Then Return
                    slot = _queue.Dequeue()
                    Dim current As TileSlot = Nothing
                    If Not _slots.TryGetValue(slot.Key, current) OrElse current IsNot slot Then Continue Do
                End SyncLock
                Dim picture As Image = Nothing
                Try
                    Dim data = GMaps.Instance.GetTile(slot.Provider, New GPoint(slot.X, slot.Y), slot.Zoom)
                    If data IsNot Nothing Then
                        Using stream As New MemoryStream(data), decoded = Image.FromStream(stream)
                            picture = New Bitmap(decoded)
                        End Using
                    End If
                Catch ex As Exception
                    picture = Nothing
                End Try
                SyncLock _tileLock
                    Dim current As TileSlot = Nothing
                    If _slots.TryGetValue(slot.Key, current) AndAlso current Is slot AndAlso Not _closing Then
                        slot.Image = picture
                        slot.Failed = picture Is Nothing
                    Else
                        picture?.Dispose()
                        picture = Nothing
                    End If
                End SyncLock
                If picture IsNot Nothing Then RequestRepaint()
            Loop
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                SyncLock _tileLock
                    _closing = True
                    Monitor.PulseAll(_tileLock)
                    For Each slot In _slots.Values
                        slot.Image?.Dispose()
                    Next
                    _slots.Clear()
                    _queue.Clear()
                End SyncLock
            End If
            MyBase.Dispose(disposing)
        End Sub
#End Region

    End Class

End Namespace
