Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

    ' our own position

    ' set when the map has been dragged, so the mouse-up is not taken as a click

#Region "Handle map clicks and right-click menu choices"

    ' what is the current callsign selected on the context menu?
    ' show distances in kilometres instead of miles

    ' mouse coordinates on map

#End Region

#Region "wpMap"

    Private Sub MapControl1_OnMarkerClick(item As GMapMarker, e As MouseEventArgs) Handles MapControl1.OnMarkerClick
        Dim r As Report
        Dim trackmenu As ToolStripMenuItem
        Dim dsp As Integer
        Dim course, distance As Double
        ' if we are in track drawing, marker moving or measuring mode, ignore the marker click
        If _isDrawingTrack OrElse _isMovingMarker OrElse _isMeasuringDistance Then Exit Sub

        ' after ending a distance measurement or a marker move, the marker under the final click point fires an
        ' OnMarkerClick event in addition to the map Click event; suppress the popup in that case
        If _suppressNextMarkerClick Then
            _suppressNextMarkerClick = False
            Exit Sub
        End If

        ' Address markers never open a menu.
        If TypeOf item Is AddressMarker Then
            Return
        End If

        contextMenuMarker = item

        ' Empty when the marker has no tag.
        _contextMenuCallsign = If(item.Tag?.ToString(), "")

        functions.Log("Clicked on marker " + contextMenuMarker.Tag)
        If contextMenuMarker.Tag = "mypos" Then
            Exit Sub
        End If

        ' InStr returns 0 when the text is absent, so any nonzero position sends the marker to the
        ' waypoint menu.
        If InStr(contextMenuMarker.Tag, "gpxwpt") Or
            InStr(contextMenuMarker.Tag, "kmzwpt") Or
            InStr(contextMenuMarker.Tag, "geojsonwpt") Then
            GoTo waypoint
        End If

        If If(contextMenuMarker.Tag?.ToString(), "").StartsWith("tracklabel:", StringComparison.Ordinal) Then
            GoTo waypoint  ' treat track labels the same as waypoint markers
        End If

        ' check for object waypoint
        If InStr(contextMenuMarker.Tag, "objwpt") Then
            ' The object is found by marker identity, not by tag, so it must be the same marker
            ' instance stored as its symbol.
            Dim obj = objects.Find(Function(o) o.symbol Is item)
            If Not obj Is Nothing Then
                ContextMenuStrip4.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
                ' An unset Date is 1 January of year 1, so year 1 means the object has not yet
                ' been beaconed.
                If obj.lastBeacon.Year <> 1 Then
                    LastBeaconToolStripMenuItem.Text = "Last Beacon: " & obj.lastBeacon.ToShortTimeString
                Else
                    LastBeaconToolStripMenuItem.Text = "Last Beacon: Pending"
                End If
            End If
            Exit Sub
        End If

        If contextMenuMarker.Tag = "" Or
            InStr(contextMenuMarker.Tag, "gpxwpt") Or
            InStr(contextMenuMarker.Tag, "kmzwpt") Or
            InStr(contextMenuMarker.Tag, "geojsonwpt") Then Exit Sub

        ' open the correct context menu
        If My.Settings.expandTreenodeOnStationClick Then
            ' Nodes are keyed "REP:POS:" or "TCP:POS:" followed by the marker tag and are searched
            ' in all child levels; each click toggles their expansion.
            Dim nodes() As TreeNode = My.Forms.LastHeard.TreeView1.Nodes.Find("REP:POS:" & contextMenuMarker.Tag, True)
            If nodes.Length > 0 Then
                If nodes(0).IsExpanded Then
                    nodes(0).Collapse()
                Else
                    nodes(0).Expand()
                End If
            End If
            nodes = My.Forms.LastHeard.TreeView1.Nodes.Find("TCP:POS:" & contextMenuMarker.Tag, True)
            If nodes.Length > 0 Then
                If nodes(0).IsExpanded Then
                    nodes(0).Collapse()
                Else
                    nodes(0).Expand()
                End If
            End If
        End If

        ContextMenuStrip1.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
        ' Line feeds are removed so the header fits on one line; the same text is the source of
        ' the filter key.
        ContextMenuStrip1.Items(0).Text = item.Tag.ToString().Replace(Chr(10), "")
        If PacketFilterService.IsInCallsignFilter(ExtractFilterKey(ContextMenuStrip1.Items(0).Text)) Then
            ShowTooltipToolStripMenuItem1.Text = "⊘  Remove from Filter"
        Else
            ShowTooltipToolStripMenuItem1.Text = "⊘  Add to Filter"
        End If
        ' Hidden by default so a previous station's comment does not carry over; it is shown again
        ' only for a non-blank comment.
        CommentToolStripMenuItem.Visible = False

        Try
            Dim exstring As String

            ' A key missing from the Collection throws; the Catch below logs it, and the menu
            ' stays open with only the header and filter items updated.
            r = stations(item.Tag.ToString())

            ' Minutes since last heard. For example, 135 gives "2 hr. 15 min. ago", and 0 gives "<
            ' 1 min. ago".
            dsp = DateDiff("n", r.lastHeard, Date.Now)
            exstring = Convert.ToString(dsp)
            If dsp > 59 Then
                exstring = Fix(dsp / 60).ToString & " hr. " & (dsp Mod 60).ToString
            ElseIf dsp = 0 Then
                exstring = "< 1"
            End If
            functions.getCourseAndDistance(_myLatitude, _myLongitude, _myAltitude, r.latitude, r.longitude, r.altitude, course, distance)
            exstring = exstring & " min. ago"
            ' A distance of exactly 0 leaves out both distance and bearing.
            If distance <> 0 Then
                If _metric = False Then
                    ' Distances come back in miles and are shown with two decimals, for example
                    ' 0.5 → "0.50 mi".
                    exstring = exstring & "  ·  " & distance.ToString("#0.00") + " mi"
                Else
                    exstring = exstring & "  ·  " & functions.convertMilesToKilometers(distance).ToString("#0.00") + " km"
                End If
                ' A negative course is treated as having no bearing to show.
                If course >= 0 Then
                    ' CInt rounds and "000" pads the result, so 7.6 shows as "008°".
                    exstring = exstring & "  @  " & CInt(course).ToString("000") & "°  " & CourseToCardinal(course)
                End If
            End If
            ' append how the station was heard
            Dim viaStr As String
            ' Any source other than LocalRF is labelled APRS-IS.
            viaStr = If(r.source = SourceType.LocalRF, If(r.direct = True, "RF direct", "RF"), "APRS-IS")
            ' The TNC name is added only for RF reports with a TNC number above 0 while two TNCs
            ' are in use.
            If r.source = SourceType.LocalRF AndAlso r.tncNumber > 0 AndAlso TncSettings.IsDualTncInUse Then
                viaStr &= ", " & TncSettings.Load(r.tncNumber).ShortName
            End If
            exstring = exstring & "   [" & viaStr & "]"
            If r.isEmergency Then
                ' The emergency prefix is added last so it leads the line.
                exstring = "⚠ EMERGENCY  ·  " & exstring
            End If

            ShowEmergencyInMenuInfoLine(ContextMenuStrip1.Items(1), r.isEmergency)
            ContextMenuStrip1.Items(1).Text = exstring

            If Not String.IsNullOrWhiteSpace(r.comment) Then
                Dim ct As String = r.comment.Trim()
                ' Long comments are cut to 50 characters plus "…", so an 80-character comment
                ' shows as its first 50.
                If ct.Length > 50 Then ct = ct.Substring(0, 50) & "…"
                CommentToolStripMenuItem.Text = ct
                CommentToolStripMenuItem.Visible = True
            End If

            ' Items is reached by index: 0 is the header, 1 the info line, 4 the track toggle.
            ' Reordering ContextMenuStrip1 breaks these lookups.
            trackmenu = ContextMenuStrip1.Items(4)
            If r.trackEnabled Then
                trackmenu.Checked = True
            Else
                trackmenu.Checked = False
            End If
        Catch ex As Exception
            functions.Log("!!Error updating station context menu: " & ex.Message)
        End Try

        Exit Sub


waypoint:

        ' Reached only through the GoTo jumps above; this condition repeats the checks that sent
        ' it here.
        If InStr(contextMenuMarker.Tag, "gpxwpt") Or
           InStr(contextMenuMarker.Tag, "kmzwpt") Or
           InStr(contextMenuMarker.Tag, "geojsonwpt") Or
           contextMenuMarker.Tag.ToString().StartsWith("tracklabel:", StringComparison.Ordinal) Then

            Dim isLabel As Boolean = contextMenuMarker.Tag.ToString().StartsWith("tracklabel:", StringComparison.Ordinal)
            ' Track labels cannot be moved, so their Move item is hidden.
            MoveWaypointToolStripMenuItem.Visible = Not isLabel


            ContextMenuStrip2.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
            If contextMenuMarker.ToolTipMode = MarkerTooltipMode.Always Then
                ShowTooltipToolStripMenuItem.Checked = True
            Else
                ShowTooltipToolStripMenuItem.Checked = False
            End If

            Return
        End If


    End Sub


    Private Sub MapControl1_Click(sender As Object, e As MouseEventArgs) Handles MapControl1.Click

        If _isDrawingTrack Then
            ' A point is placed only for a left click that did not end a drag; the drag flag is
            ' cleared either way so the next click counts.
            If e.Button = MouseButtons.Left AndAlso Not draggedMap Then
                AddTrackPoint(MapControl1.FromLocalToLatLng(e.X, e.Y))
            End If
            If draggedMap Then draggedMap = False
            Return
        End If

        If _isMovingMarker Then
            If e.Button = MouseButtons.Left AndAlso Not draggedMap Then
                CommitMarkerMove()
            End If
            If draggedMap Then draggedMap = False
            Return
        End If

        If _isMeasuringDistance Then
            ' Unlike the other two modes, any left click ends a measurement, even one that ends a
            ' drag.
            If e.Button = MouseButtons.Left Then
                FinishMeasureDistance()
            End If
            If draggedMap Then draggedMap = False
            Return
        End If

        ' The menu opens only when the Shift state matches the setting. With
        ' mapShiftRequiredForClickOnMap True, only Shift+left-click opens it; with False, only a
        ' plain left-click does.
        If ((Not My.Computer.Keyboard.ShiftKeyDown And My.Settings.mapShiftRequiredForClickOnMap = False) Or
            (My.Computer.Keyboard.ShiftKeyDown And My.Settings.mapShiftRequiredForClickOnMap = True)) And
            e.Button = MouseButtons.Left And draggedMap = False Then
            ContextMenuStrip3.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
        End If
        If draggedMap = True Then
            draggedMap = False
        End If
    End Sub

    Private Sub MapControl1_DoubleClick(sender As Object, e As MouseEventArgs) Handles MapControl1.DoubleClick
        ' while drawing a track, double-click commits it
        If _isDrawingTrack Then
            ' The double-click's own clicks have already added points; CommitDrawnTrack trims the
            ' repeats.
            CommitDrawnTrack()
            Return
        End If

        MapControl1.Position = MapControl1.FromLocalToLatLng(e.X, e.Y)
        If My.Settings.mapDoubleClickZooms = True Then
            ' Zoom stops at mapMaxZoom, but the map still re-centres on the double-clicked point.
            If MapControl1.Zoom < My.Settings.mapMaxZoom Then
                MapControl1.Zoom = MapControl1.Zoom + 1
            End If
        End If

    End Sub

#Region "Draw Track"

    ' live route that follows the cursor while drawing
    ' marker overlay holding a dot at each clicked point
    ' running counter used to name freshly drawn tracks so each one is distinguishable
    ' floating style/control palette shown while drawing (colour, width, opacity, undo, finish, abandon)

    Private Sub StartDrawingTrack_Click(sender As Object, e As EventArgs)
        BeginTrackDrawing()
    End Sub

    ' start a new drawn track at the current mouse position.  Point 1 is placed when drawing begins
    Private Sub BeginTrackDrawing()
        _isDrawingTrack = True
        _trackPoints = New List(Of PointLatLng)
        ' Point 1 comes from the last tracked mouse position, so _mouseLatitude and
        ' _mouseLongitude must be current when drawing starts.
        _trackPoints.Add(New PointLatLng(_mouseLatitude, _mouseLongitude))

        ' create an overlay for the dots that mark each clicked point
        _trackDotsOverlay = New GMapOverlay("trackDrawingDots")
        MapControl1.Overlays.Add(_trackDotsOverlay)
        _trackDotsOverlay.Markers.Add(New TrackDotMarker(New PointLatLng(_mouseLatitude, _mouseLongitude)))

        ' the live route shows the line between placed points and the rubber band to the cursor
        Dim alpha As Integer = Math.Min(255, Math.Max(0, CInt(My.Settings.mapGPXTrackOpacity * 2.55)))
        ' The route gets its own copy of the point list, so later changes to _trackPoints reach
        ' the map only through the explicit refreshes.
        _trackLiveRoute = New GMapRoute(New List(Of PointLatLng)(_trackPoints), "drawing") With {
            .Stroke = New Pen(Color.FromArgb(alpha, My.Settings.mapGPXTrackColor)) With {
                .Width = My.Settings.mapGPXTrackWidth
            }
        }
        routesOverlay.Routes.Add(_trackLiveRoute)

        MapControl1.Cursor = Cursors.Cross
        MapControl1.Invalidate()

        ' show the floating style/control palette over the map
        _drawingPalette = New TrackDrawingPalette(My.Settings.mapGPXTrackColor,
                                                  My.Settings.mapGPXTrackWidth,
                                                  My.Settings.mapGPXTrackOpacity)
        AddHandler _drawingPalette.StyleChanged, AddressOf DrawingPalette_StyleChanged
        AddHandler _drawingPalette.UndoRequested, Sub() UndoLastTrackPoint()
        AddHandler _drawingPalette.FinishRequested, Sub() CommitDrawnTrack()
        AddHandler _drawingPalette.AbandonRequested, Sub() DiscardDrawnTrack()

        ' The palette is centred horizontally, 16 px below the top of the map, and converted to
        ' screen coordinates because it is a separate window.
        Dim loc As Point = MapControl1.PointToScreen(New Point((MapControl1.Width - _drawingPalette.Width) \ 2, 16))
        _drawingPalette.Location = loc
        _drawingPalette.Show(Me)

        functions.Log("BeginTrackDrawing: Started at " & _mouseLatitude.ToString("G8") & ", " & _mouseLongitude.ToString("G8"))
    End Sub

    ' apply a new colour / width / opacity to the drawing polyline and to every placed dot
    Private Sub UpdateDrawingStroke(strokeColor As Color, strokeWidth As Single, strokeOpacity As Integer)
        If _trackLiveRoute Is Nothing Then Exit Sub
        Dim alpha As Integer = Math.Min(255, Math.Max(0, CInt(strokeOpacity * 2.55)))
        ' The old pen is disposed only after the new one is in place, so the route never points at
        ' a disposed pen.
        Dim oldPen As Pen = _trackLiveRoute.Stroke
        _trackLiveRoute.Stroke = New Pen(Color.FromArgb(alpha, strokeColor)) With {.Width = strokeWidth}
        If oldPen IsNot Nothing Then oldPen.Dispose()

        ' Dots take only the colour; width and opacity apply to the line alone.
        If _trackDotsOverlay IsNot Nothing Then
            For Each mkr As GMapMarker In _trackDotsOverlay.Markers
                Dim dot As TrackDotMarker = TryCast(mkr, TrackDotMarker)
                If dot IsNot Nothing Then dot.DotColor = strokeColor
            Next
        End If
        MapControl1.Invalidate()
    End Sub

    Private Sub DrawingPalette_StyleChanged()
        If _drawingPalette Is Nothing Then Return
        UpdateDrawingStroke(_drawingPalette.CurrentColor, _drawingPalette.CurrentWidth, _drawingPalette.CurrentOpacity)
    End Sub

    ' place another point: add to the point list, add a dot marker at it,
    ' and refresh the live route to include the new point
    Private Sub AddTrackPoint(pt As PointLatLng)
        _trackPoints.Add(pt)

        If _trackDotsOverlay IsNot Nothing Then
            Dim dot As New TrackDotMarker(pt)
            If _drawingPalette IsNot Nothing Then dot.DotColor = _drawingPalette.CurrentColor
            _trackDotsOverlay.Markers.Add(dot)
        End If

        If _trackLiveRoute IsNot Nothing Then
            ' The route is rebuilt from the point list, which drops the rubber-band point until
            ' the next mouse move.
            _trackLiveRoute.Points.Clear()
            _trackLiveRoute.Points.AddRange(_trackPoints)
            ' Newly added points need screen positions before the invalidate repaints them.
            MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
        End If
        MapControl1.Invalidate()
    End Sub

    ' remove the most recently placed point (and its dot); if that leaves no points, abandon the drawing
    Private Sub UndoLastTrackPoint()
        ' With one point or fewer left, undo abandons the whole drawing instead of leaving an
        ' empty track.
        If _trackPoints.Count <= 1 Then
            DiscardDrawnTrack()
            Return
        End If

        _trackPoints.RemoveAt(_trackPoints.Count - 1)

        ' There is one dot per point, added in the same order, so removing the last dot matches
        ' removing the last point.
        If _trackDotsOverlay IsNot Nothing AndAlso _trackDotsOverlay.Markers.Count > 0 Then
            _trackDotsOverlay.Markers.RemoveAt(_trackDotsOverlay.Markers.Count - 1)
        End If

        If _trackLiveRoute IsNot Nothing Then
            _trackLiveRoute.Points.Clear()
            _trackLiveRoute.Points.AddRange(_trackPoints)
            MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
        End If
        MapControl1.Invalidate()
    End Sub

    ' rubber band: stretch the live route from the last point to the cursor position
    Private Sub UpdateTrackRubberBand()
        If _trackLiveRoute Is Nothing Then Return

        _trackLiveRoute.Points.Clear()
        _trackLiveRoute.Points.AddRange(_trackPoints)
        ' The cursor point is added only to the route, never to _trackPoints, so it is dropped on
        ' the next rebuild.
        _trackLiveRoute.Points.Add(New PointLatLng(_mouseLatitude, _mouseLongitude))
        MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
        MapControl1.Invalidate()
    End Sub

    ' commit the drawn shape as a real (editable) track, replacing the drawing route
    Private Sub CommitDrawnTrack()
        If Not _isDrawingTrack Then Exit Sub

        ' a double-click fires OnClick twice before DoubleClick, which can leave an accidental
        ' duplicate point at the end of the line; trim any repeated trailing points
        While _trackPoints.Count > 1 AndAlso
                _trackPoints(_trackPoints.Count - 1).Lat = _trackPoints(_trackPoints.Count - 2).Lat AndAlso
                _trackPoints(_trackPoints.Count - 1).Lng = _trackPoints(_trackPoints.Count - 2).Lng
            _trackPoints.RemoveAt(_trackPoints.Count - 1)
        End While

        ' A track needs at least two points after trailing duplicates are trimmed.
        If _trackPoints.Count >= 2 Then
            _drawnTrackCounter += 1
            ' The counter only grows, so names run "Drawn Track 1", "Drawn Track 2" and so on,
            ' even after discarded drawings.
            _trackLiveRoute.Name = "Drawn Track " & _drawnTrackCounter.ToString()
            _trackLiveRoute.Points.Clear()
            _trackLiveRoute.Points.AddRange(_trackPoints)
            MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
            ' Only committed tracks accept hit tests; the live drawing route does not.
            _trackLiveRoute.IsHitTestVisible = True
            functions.Log("CommitDrawnTrack: Committed '" & _trackLiveRoute.Name & "' with " & _trackPoints.Count.ToString() & " points")
            ' Clearing the field hands the committed route over to routesOverlay; it must happen
            ' before CleanupTrackDrawingState, which would otherwise remove and dispose the route
            ' just committed.
            _trackLiveRoute = Nothing
        Else
            ' not enough points for a track: discard the live drawing route
            If _trackLiveRoute IsNot Nothing Then
                routesOverlay.Routes.Remove(_trackLiveRoute)
                If _trackLiveRoute.Stroke IsNot Nothing Then _trackLiveRoute.Stroke.Dispose()
                _trackLiveRoute.Dispose()
                _trackLiveRoute = Nothing
            End If
            functions.Log("CommitDrawnTrack: Fewer than 2 points — track discarded")
        End If

        CleanupTrackDrawingState()
    End Sub

    ' abandon the in-progress track without committing it
    Private Sub DiscardDrawnTrack()
        If Not _isDrawingTrack Then Exit Sub
        functions.Log("DiscardDrawnTrack: Track drawing cancelled")
        CleanupTrackDrawingState()
    End Sub

    ' tear down all drawing-mode state: point list, live route, dots overlay, cursor, palette
    Private Sub CleanupTrackDrawingState()
        If _drawingPalette IsNot Nothing Then
            RemoveHandler _drawingPalette.StyleChanged, AddressOf DrawingPalette_StyleChanged
            _drawingPalette._suppressCloseEvent = True
            _drawingPalette.Close()
            _drawingPalette.Dispose()
            _drawingPalette = Nothing
        End If

        _isDrawingTrack = False
        _trackPoints.Clear()

        If _trackLiveRoute IsNot Nothing Then
            routesOverlay.Routes.Remove(_trackLiveRoute)
            If _trackLiveRoute.Stroke IsNot Nothing Then _trackLiveRoute.Stroke.Dispose()
            _trackLiveRoute.Dispose()
            _trackLiveRoute = Nothing
        End If

        If _trackDotsOverlay IsNot Nothing Then
            MapControl1.Overlays.Remove(_trackDotsOverlay)
            _trackDotsOverlay = Nothing
        End If

        MapControl1.Cursor = Cursors.Default
        MapControl1.Invalidate()
    End Sub

#End Region

#Region "Measure Distance"

    ' live dashed route that follows the cursor while measuring
    ' formatted distance string (e.g., "12.34 mi") shown next to the route in the overlay paint

    ' start measure-distance mode from the context menu
    ' - the first point is the clicked map position; a dashed line follows the mouse cursor and
    '   the distance between the first point and the cursor is shown next to the line.
    ' - clicking again on the map ends the measurement and removes the line and the distance.
    Private Sub MeasureDistance_Click(sender As Object, e As EventArgs)
        BeginMeasureDistance()
    End Sub

    ' start measuring: first point at current mouse position; add a dashed route that follows the cursor.
    Private Sub BeginMeasureDistance()
        _isMeasuringDistance = True
        _measureStartPoint = New PointLatLng(_mouseLatitude, _mouseLongitude)
        _measureDistanceText = ""
        ' The route starts as two identical points, which gives DrawMeasureDistanceLabel the two
        ' points it needs. The line has zero length until the mouse moves.
        _measureLiveRoute = New GMapRoute(New List(Of PointLatLng) From {_measureStartPoint, _measureStartPoint}, "measuring") With {
            .Stroke = New Pen(Color.FromArgb(230, Color.DarkGray), 3) With {
                .DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
            }
        }
        ' Kept out of hit testing so the dashed line does not catch the clicks that end the
        ' measurement.
        _measureLiveRoute.IsHitTestVisible = False
        routesOverlay.Routes.Add(_measureLiveRoute)

        MapControl1.Invalidate()

        functions.Log("BeginMeasureDistance: Started at " & _measureStartPoint.Lat.ToString("G8") & ", " & _measureStartPoint.Lng.ToString("G8"))
    End Sub

    ' live measurement: stretch the line to the current mouse position.
    ' Distance updates based on the current mouse position.
    Private Sub UpdateMeasureDistance()
        If _measureLiveRoute Is Nothing Then Return

        Dim mousePoint As New PointLatLng(_mouseLatitude, _mouseLongitude)
        _measureLiveRoute.Points.Clear()
        _measureLiveRoute.Points.Add(_measureStartPoint)
        _measureLiveRoute.Points.Add(mousePoint)
        MapControl1.UpdateRouteLocalPosition(_measureLiveRoute)

        ' measure from start of dashed line to the mouse location using the current units
        Dim courseDeg As Double
        Dim distanceMiles As Double
        ' Altitudes are passed as 0, so the result ignores height. The value comes back in miles.
        functions.getCourseAndDistance(_measureStartPoint.Lat, _measureStartPoint.Lng, 0, mousePoint.Lat, mousePoint.Lng, 0,
                                       courseDeg, distanceMiles)
        If _metric = False Then
            _measureDistanceText = distanceMiles.ToString("###0.00") + " mi"
        Else
            _measureDistanceText = functions.convertMilesToKilometers(distanceMiles).ToString("###0.00") + " km"
        End If

        MapControl1.Invalidate()
    End Sub

    ' stop measuring: remove the dashed line, remove the distance text, put map in normal mode
    Private Sub FinishMeasureDistance()
        If Not _isMeasuringDistance Then Exit Sub

        functions.Log("FinishMeasureDistance: Measurement ended")

        _isMeasuringDistance = False
        _measureDistanceText = ""
        _suppressNextMarkerClick = True  ' prevent station popup when a marker is under the final click point

        If _measureLiveRoute IsNot Nothing Then
            routesOverlay.Routes.Remove(_measureLiveRoute)
            If _measureLiveRoute.Stroke IsNot Nothing Then _measureLiveRoute.Stroke.Dispose()
            _measureLiveRoute.Dispose()
            _measureLiveRoute = Nothing
        End If

        MapControl1.Invalidate()
    End Sub

    ' paint the measure distance label above the midpoint of the live dashed line.
    Private Sub DrawMeasureDistanceLabel(sender As Object, e As PaintEventArgs)
        If Not _isMeasuringDistance OrElse _measureLiveRoute Is Nothing OrElse
            _measureLiveRoute.Points.Count < 2 OrElse String.IsNullOrEmpty(_measureDistanceText) Then Exit Sub

        Try
            Dim p0 As GPoint = MapControl1.FromLatLngToLocal(_measureLiveRoute.Points(0))
            Dim p1 As GPoint = MapControl1.FromLatLngToLocal(_measureLiveRoute.Points(1))
            ' The midpoint uses integer division; GPoint coordinates are Int64, so CInt narrows
            ' the result.
            Dim centerX As Integer = CInt((p0.X + p1.X) \ 2)
            Dim centerY As Integer = CInt((p0.Y + p1.Y) \ 2)

            Dim g As Graphics = e.Graphics
            Dim oldTransform As System.Drawing.Drawing2D.Matrix = g.Transform
            Dim oldClip As Region = g.Clip
            Try
                ' Transform and clip are reset so the label is drawn in plain control pixels; both
                ' are put back in the Finally.
                g.ResetTransform()
                g.ResetClip()

                Using labelFont As New Font("Segoe UI", 9, FontStyle.Bold)
                    Dim textSize As SizeF = g.MeasureString(_measureDistanceText, labelFont)
                    Dim pad As Single = 4
                    Dim textX As Single = centerX - textSize.Width / 2
                    ' The label box ends pad pixels above the line's midpoint. Its top is textY −
                    ' pad and its height is text height + 2·pad, so with pad = 4 the bottom edge
                    ' sits 4 px above centerY.
                    Dim textY As Single = centerY - textSize.Height - pad * 2
                    Dim textRect As New RectangleF(textX - pad, textY - pad,
                                                   textSize.Width + pad * 2, textSize.Height + pad * 2)

                    Using backBrush As New SolidBrush(Color.FromArgb(180, 0, 0, 0))
                        g.FillRectangle(backBrush, textRect)
                    End Using

                    Using txtBrush As New SolidBrush(Color.White)
                        g.DrawString(_measureDistanceText, labelFont, txtBrush, textX, textY)
                    End Using
                End Using
            Finally
                g.Clip = oldClip
                ' The Graphics Clip and Transform getters return copies, so the saved ones are
                ' disposed once they have been restored.
                oldClip.Dispose()
                g.Transform = oldTransform
                oldTransform.Dispose()
            End Try
        Catch ex As Exception
            functions.Log("!!Error in DrawMeasureDistanceLabel: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Move Marker"

    ' set to True after a marker move or a measurement ends so the marker click that follows is ignored

    ' begin move-marker mode: snapshot the marker's starting position so we can restore it if canceled, set the crosshair cursor,
    ' install the message filter, then let the map catch a left-click to place the marker
    Private Sub BeginMarkerMove(marker As GMapMarker)
        If marker Is Nothing Then Exit Sub
        _isMovingMarker = True
        _movingMarker = marker
        ' This snapshot is what CancelMarkerMove restores.
        _movingMarkerOriginalPosition = marker.Position
        MapControl1.Cursor = Cursors.Cross
        ' The message filter stays registered only while a move is active; both commit and cancel
        ' remove it.
        Application.AddMessageFilter(Me)
        functions.Log("BeginMarkerMove: Moving marker " & If(marker.Tag?.ToString(), "(no tag)"))
    End Sub

    ' commit the move: update the object's stored coordinates, save them, then transmit the new position
    Private Sub CommitMarkerMove()
        If _movingMarker Is Nothing Then Exit Sub

        ' The marker's current Position is taken as the drop point, so it must already have been
        ' moved there while in move mode.
        Dim newPos As PointLatLng = _movingMarker.Position
        Dim markerTag As String = If(_movingMarker.Tag?.ToString(), "")

        ' persist and transmit if this is an APRS object waypoint
        If markerTag.StartsWith("objwpt") Then
            ' The object is found by reference to the marker being moved.
            Dim obj As APRSObject = objects.FirstOrDefault(Function(o) o.symbol Is _movingMarker)
            If obj IsNot Nothing Then
                obj.latitude = newPos.Lat
                obj.longitude = newPos.Lng
                ' The new position is saved before it is broadcast. lastBeacon is set afterwards,
                ' so the menu shows a time instead of "Pending".
                SaveAPRSObjects()
                SendObjectBeacon(obj)
                obj.lastBeacon = Date.Now
            End If
        End If

        functions.Log("CommitMarkerMove: Marker placed at " & newPos.Lat.ToString("F6") & ", " & newPos.Lng.ToString("F6"))
        _suppressNextMarkerClick = True
        _isMovingMarker = False
        _movingMarker = Nothing
        ' The click that ends the move is followed by a marker click, which the suppress flag
        ' above swallows.
        Application.RemoveMessageFilter(Me)
        MapControl1.Cursor = Cursors.Default
    End Sub

    ' cancel the move: restore the marker to its original position, put map back in normal mode
    Private Sub CancelMarkerMove()
        If _movingMarker IsNot Nothing Then
            _movingMarker.Position = _movingMarkerOriginalPosition
            MapControl1.Invalidate()
        End If
        functions.Log("CancelMarkerMove: Move cancelled")
        _isMovingMarker = False
        _movingMarker = Nothing
        Application.RemoveMessageFilter(Me)
        MapControl1.Cursor = Cursors.Default
    End Sub

#End Region

#End Region

End Class
