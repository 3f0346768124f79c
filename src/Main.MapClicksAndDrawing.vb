Imports System.Drawing.Drawing2D
Imports System.Net
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

    ' ── Interactive GPX track drawing state ──────────────────────────────────

    ' ── Marker position editing state ────────────────────────────────────────

    ' ── Map distance-measurement state ───────────────────────────────────────

    ' ── ADS-B area drawing state ──────────────────────────────────────────────

    ''' <summary>
    ''' Mode checks run first, in a fixed order: track drawing, marker move, measurement, then ADS-B
    ''' area. Any active mode returns before a menu is shown. Only after that does the one-shot
    ''' suppress flag apply and the marker type pick the action.
    ''' </summary>
    Private Sub MapControl1_OnMarkerClick(item As GMapMarker, e As MouseEventArgs) Handles MapControl1.OnMarkerClick

        If _isDrawingTrack Then
            ' Don't pop up context menus while drawing; clicks add vertices (handled in Click).
            Return
        End If

        If _isMovingMarker Then
            ' Clicks on icons during an active move commit the move rather than showing menus.
            Return
        End If

        If _isMeasuringDistance Then
            ' Marker clicks during measurement pass through to the map Click handler.
            Return
        End If

        If _isDrawingAdsbArea Then
            ' Marker clicks during ADS-B area draw pass through to the map Click handler.
            Return
        End If

        ' ── Suppress spurious clicks right after an ESC-cancelled marker move ──
        If _suppressNextMarkerClick Then
            ' Clearing the flag on its first check means exactly one marker click is swallowed.
            ' FinishMeasureDistance also sets it.
            _suppressNextMarkerClick = False
            Return
        End If

        If TypeOf item Is AircraftMarker Then
            If e.Button = MouseButtons.Left Then
                Dim ai = DirectCast(item, AircraftMarker).Aircraft
                ' BeginInvoke delays the details window until the click event has returned, so it
                ' opens after GMap finishes handling the mouse.
                BeginInvoke(Sub() ShowAircraftDetails(ai))
            End If

        ElseIf TypeOf item Is AdsbAreaLabelMarker Then
            If e.Button = MouseButtons.Left Then
                Dim areaId = DirectCast(item, AdsbAreaLabelMarker).AreaId
                BeginInvoke(Sub() ShowAdsbAreaList(areaId))
            End If

        ElseIf TypeOf item Is AddressMarker Then

        ElseIf TypeOf item Is LocalWeatherMarker Then
            If e.Button = MouseButtons.Left Then
                BeginInvoke(New Action(AddressOf ShowLocalWeatherDetails))
            End If

        ElseIf TypeOf item Is IssMarker OrElse TypeOf item Is SatelliteMarker Then
            ' Read-only display icon — no click action

        Else
            ' Every other marker type reaches this branch, and the tag string then chooses between
            ' the station, track/waypoint and object menus.
            contextMenuMarker = item
            ' Store raw callsign for link lookup before blanking the tag
            _contextMenuCallsign = If(item.Tag Is Nothing, "", item.Tag.ToString())
            Log("Clicked on marker " + contextMenuMarker.Tag)
            ' The own-position marker, tagged "mypos", gets no menu at all.
            If (contextMenuMarker.Tag <> "mypos") Then

                ' A station marker is one whose tag is non-empty, contains none of the waypoint
                ' substrings and is not a track label. InStr is 1-based and returns 0 when the
                ' text is absent.
                If InStr(CType(contextMenuMarker.Tag, String), "gpxwpt") = 0 _
                        AndAlso InStr(CType(contextMenuMarker.Tag, String), "kmzwpt") = 0 _
                        AndAlso InStr(CType(contextMenuMarker.Tag, String), "geojsonwpt") = 0 _
                        AndAlso InStr(CType(contextMenuMarker.Tag, String), "objwpt") = 0 _
                        AndAlso contextMenuMarker.Tag <> "" _
                        AndAlso Not contextMenuMarker.Tag.ToString().StartsWith("tracklabel:", StringComparison.Ordinal) Then

                    ' Expand the matching last-heard treenode so the user can see which entry was clicked
                    If My.Settings.expandTreenodeOnStationClick Then
                        ' Find searches all descendants for the keys "REP:POS:<tag>" and
                        ' "TCP:POS:<tag>". Each match is toggled, so clicking the same station
                        ' twice collapses its node again.
                        Dim nodes() As TreeNode = LastHeard.TreeView1.Nodes.Find("REP:POS:" & contextMenuMarker.Tag, True)
                        If nodes.Length > 0 Then
                            If nodes(0).IsExpanded Then nodes(0).Collapse() Else nodes(0).Expand()
                        End If
                        nodes = LastHeard.TreeView1.Nodes.Find("TCP:POS:" & contextMenuMarker.Tag, True)
                        If nodes.Length > 0 Then
                            If nodes(0).IsExpanded Then nodes(0).Collapse() Else nodes(0).Expand()
                        End If
                    End If


                    ' It's a packet station (from position reports & APRS objects only)

                    ContextMenuStrip1.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)

                    ' The menu is already visible when its texts are filled in. Item 0 carries the
                    ' callsign with line feeds removed.
                    ContextMenuStrip1.Items(0).Text = item.Tag.ToString.Replace(vbLf, "")   ' callsign


                    ' The same menu item toggles between add and remove, depending on whether the
                    ' callsign's filter key is already in the filter.
                    If PacketFilterService.IsInCallsignFilter(ExtractFilterKey(ContextMenuStrip1.Items(0).Text)) Then
                        ShowTooltipToolStripMenuItem1.Text = "⊘  Remove from Filter"
                    Else
                        ShowTooltipToolStripMenuItem1.Text = "⊘  Add to Filter"
                    End If

                    ' Hide comment item until confirmed present for this station
                    CommentToolStripMenuItem.Visible = False

                    Try
                        ' Any failure while building the station lines, such as a tag missing from
                        ' the collection, goes to the Catch below. There it is logged, and the
                        ' menu stays open with whatever text was already set.
                        Dim target As Object = stations.Item(item.Tag.ToString)
                        Dim r As Report = If(target Is Nothing, Nothing, DirectCast(target, Report))
                        ' DateDiff with "n" counts minute boundaries crossed, so a report heard 30
                        ' seconds ago across a minute change reads 1.
                        Dim timeSinceLast As Integer = DateDiff("n", r.lastHeard, Now)
                        Dim lastHeardString As String = Convert.ToString(timeSinceLast)

                        ' Example: 135 minutes gives Fix(2.25) = 2 and 135 Mod 60 = 15, so the
                        ' line reads "2 hr. 15 min. ago". A value of 0 reads "< 1 min. ago".
                        If timeSinceLast > 59 Then
                            lastHeardString = Fix(timeSinceLast / 60).ToString() + " hr. " + (timeSinceLast Mod 60).ToString()
                        ElseIf timeSinceLast = 0 Then
                            lastHeardString = "< 1"
                        End If

                        Dim Dist As Double = 0
                        Dim Course As Double = Nothing
                        ' Course and Dist are read back after this call. Dist is in miles, since
                        ' the metric branch converts it to kilometres.
                        getCourseAndDistance(Main._myLatitude, Main._myLongitude, Main._myAltitude, r.latitude, r.longitude, r.altitude, Course, Dist)

                        Dim positionText As String = PositionIcon & "  Position " & lastHeardString & " min. ago"
                        ' A zero distance drops both the distance and the bearing from the line,
                        ' because the bearing test is nested inside this block.
                        If Dist <> 0 Then
                            If Not _metric Then
                                positionText &= "  ·  " & Dist.ToString("#0.00") & " mi"
                            Else
                                positionText &= "  ·  " & convertMilesToKilometers(Dist).ToString("#0.00") & " km"
                            End If

                            ' A negative course omits the bearing. CInt rounds before padding, so
                            ' 47.6 shows as "048°" followed by its cardinal direction.
                            If Course >= 0 Then
                                positionText &= "  @  " & CInt(Course).ToString("000") & "°  " & CourseToCardinal(Course)
                            End If
                        End If

                        ' Source 0 is radio: "RF direct" when the direct flag is set, otherwise
                        ' "RF". Any other source value reads "APRS-IS".
                        Dim sourceLabel As String = If(CInt(r.source) = 0, If(r.direct, "RF direct", "RF"), "APRS-IS")
                        ' The TNC short name is appended only for radio reports with a positive
                        ' TNC number, and only while dual TNCs are in use.
                        If CInt(r.source) = 0 AndAlso r.tncNumber > 0 AndAlso TncSettings.IsDualTncInUse Then
                            sourceLabel &= ", " & TncSettings.Load(r.tncNumber).ShortName
                        End If
                        positionText &= "   [" & sourceLabel & "]"
                        ' The emergency prefix is added last, so it leads the whole position line.
                        If r.isEmergency Then positionText = "⚠ EMERGENCY  ·  " & positionText
                        ShowEmergencyInMenuInfoLine(ContextMenuStrip1.Items(1), r.isEmergency)
                        ContextMenuStrip1.Items(1).Text = positionText

                        ' Runs before the comment, link and weather entries are added for this
                        ' station.
                        RemoveStationMenuExtraItems()

                        ' Show comment (truncate long ones), links, and weather actions if present
                        If Not String.IsNullOrWhiteSpace(r.comment) Then
                            Dim commentDisplay As String = r.comment.Trim()
                            ' Only the display text is cut, to 50 characters plus an ellipsis.
                            ' Ampersands are doubled because a ToolStrip item treats a single & as
                            ' a mnemonic marker. The full untrimmed comment goes to
                            ' ShowCommentLinksInMenu.
                            If commentDisplay.Length > 50 Then commentDisplay = commentDisplay.Substring(0, 50) & "…"
                            CommentToolStripMenuItem.Text = CommentIcon & "  " & commentDisplay.Replace("&", "&&")
                            CommentToolStripMenuItem.Visible = True
                            ShowCommentLinksInMenu(r.comment)
                        End If

                        ShowStationWeatherInMenu(item.Tag.ToString)

                        Dim tracksMenuItem As ToolStripMenuItem = EnableTrackingToolStripMenuItem
                        ' The tracking check mark mirrors the report's flag and is reset on every
                        ' open, since one menu item serves all stations.
                        If r.trackEnabled Then
                            tracksMenuItem.Checked = True
                        Else
                            tracksMenuItem.Checked = False
                        End If
                    Catch ex As Exception
                        Log("!!Error updating station context menu: " & ex.Message)
                    End Try

                ElseIf InStr(CType(contextMenuMarker.Tag, String), "gpxwpt") <> 0 _
                        OrElse InStr(CType(contextMenuMarker.Tag, String), "kmzwpt") <> 0 _
                        OrElse InStr(CType(contextMenuMarker.Tag, String), "geojsonwpt") <> 0 _
                        OrElse contextMenuMarker.Tag.ToString().StartsWith("tracklabel:", StringComparison.Ordinal) Then

                    ' It's a GPX/GeoJSON track-endpoint marker or a track name label
                    ' Move Marker is omitted for track labels
                    Dim isTrackLabel As Boolean = contextMenuMarker.Tag.ToString().StartsWith("tracklabel:", StringComparison.Ordinal)
                    ' The same menu item is reused, so its visibility must be restored for
                    ' waypoint markers after a track label has hidden it.
                    MoveWaypointToolStripMenuItem.Visible = Not isTrackLabel

                    PrepareImportMenuItems(contextMenuMarker)

                    ContextMenuStrip2.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)

                    ' The tooltip check mirrors the marker's current mode; only Always counts as
                    ' checked.
                    If contextMenuMarker.ToolTipMode = MarkerTooltipMode.Always Then
                        ShowTooltipToolStripMenuItem.Checked = True
                    Else
                        ShowTooltipToolStripMenuItem.Checked = False
                    End If

                ElseIf InStr(CType(contextMenuMarker.Tag, String), "objwpt") <> 0 Then
                    ' Finds the first APRS object for which the clicked marker's HasTagLike
                    ' returns True. No menu appears when none matches.
                    Dim objectMarker As APRSObject = objects.Find(AddressOf item.HasTagLike)
                    If objectMarker IsNot Nothing Then
                        ContextMenuStrip4.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
                        ' Year 1 is the default DateTime value, meaning the object has not
                        ' beaconed yet.
                        If objectMarker.lastBeacon.Year = 1 Then
                            LastBeaconToolStripMenuItem.Text = "Last Beacon: Pending"
                        Else
                            LastBeaconToolStripMenuItem.Text = "Last Beacon: " & objectMarker.lastBeacon.ToShortTimeString
                        End If
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Click modes are checked in a fixed order: drawing, moving, ADS-B area, measuring. Each one
    ''' consumes the click and clears draggedMap. Drawing and moving ignore a click that ended a
    ''' drag; the area and measure modes finish on any left click.
    ''' </summary>
    Private Sub MapControl1_Click(sender As Object, e As MouseEventArgs) Handles MapControl1.Click
        If _isDrawingTrack Then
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
            ' Don't fall through to station menus here.
            If draggedMap Then draggedMap = False
            Return
        End If
        If _isDrawingAdsbArea Then
            If e.Button = MouseButtons.Left Then
                EndAdsbAreaDraw(True)
            End If
            If draggedMap Then draggedMap = False
            Return
        End If
        If _isMeasuringDistance Then
            If e.Button = MouseButtons.Left Then
                FinishMeasureDistance()
            End If
            If draggedMap Then draggedMap = False
            Return
        End If
        ' VB's And binds tighter than Or, so the menu opens when the Shift state matches the
        ' setting: held when required, not held when not required. It also needs a left button and
        ' no drag.
        If (((Not My.Computer.Keyboard.ShiftKeyDown) And (Not My.Settings.mapShiftRequiredForClickOnMap)) Or My.Computer.Keyboard.ShiftKeyDown And My.Settings.mapShiftRequiredForClickOnMap) And e.Button = MouseButtons.Left And Not draggedMap Then
            ContextMenuStrip3.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30)
        End If
        If draggedMap Then
            draggedMap = False
        End If
    End Sub

    ''' <summary>
    ''' While drawing, a double-click finishes the track. Otherwise it recentres on the clicked
    ''' point and, if enabled, zooms in one level without passing the configured maximum.
    ''' </summary>
    Private Sub MapControl1_DoubleClick(sender As Object, e As MouseEventArgs) Handles MapControl1.DoubleClick
        If _isDrawingTrack Then
            CommitDrawnTrack()
            Return
        End If
        MapControl1.Position = MapControl1.FromLocalToLatLng(e.X, e.Y)
        If My.Settings.mapDoubleClickZooms AndAlso MapControl1.Zoom < My.Settings.mapMaxZoom Then
            MapControl1.Zoom += 1
        End If
    End Sub

    Private Sub StartDrawingTrack_Click(sender As Object, e As EventArgs)
        BeginTrackDrawing()
    End Sub

    ''' <summary>
    ''' Seeds the point list and the first dot with the current mouse position, then creates the
    ''' live route in the saved GPX track style and shows the style palette. The palette's events
    ''' drive undo, finish and abandon.
    ''' </summary>
    Private Sub BeginTrackDrawing()
        CancelTrackStyleEdit()
        _isDrawingTrack = True
        _trackPoints = New List(Of PointLatLng)
        _trackPoints.Add(New PointLatLng(_mouseLatitude, _mouseLongitude))

        ' Drop a dot marker at the start point
        _trackDotsOverlay = New GMapOverlay("trackDrawingDots")
        MapControl1.Overlays.Add(_trackDotsOverlay)
        _trackDotsOverlay.Markers.Add(New TrackDotMarker(New PointLatLng(_mouseLatitude, _mouseLongitude)))

        ' Start the live route
        Dim alpha As Integer = Math.Min(255, Math.Max(0, CInt(My.Settings.mapGPXTrackOpacity * 2.55)))
        ' The route gets a copy of the point list, not the list itself, so it can hold an extra
        ' cursor point without changing the committed vertices. Opacity is a 0–100 percentage
        ' scaled to alpha, e.g. 80 × 2.55 = 204.
        _trackLiveRoute = New GMapRoute(New List(Of PointLatLng)(_trackPoints), "drawing") With {.Stroke = New Pen(Color.FromArgb(alpha, My.Settings.mapGPXTrackColor)) With {.Width = My.Settings.mapGPXTrackWidth}}
        routesOverlay.Routes.Add(_trackLiveRoute)

        ' The cross cursor marks drawing mode; CleanupTrackDrawingState restores the default.
        MapControl1.Cursor = Cursors.Cross
        MapControl1.Invalidate()

        ' Show the floating style palette just below the map's top edge, centred
        _drawingPalette = New TrackDrawingPalette(My.Settings.mapGPXTrackColor, My.Settings.mapGPXTrackWidth, My.Settings.mapGPXTrackOpacity)
        AddHandler _drawingPalette.StyleChanged, AddressOf DrawingPalette_StyleChanged
        AddHandler _drawingPalette.UndoRequested, Sub() UndoLastTrackPoint()
        AddHandler _drawingPalette.FinishRequested, Sub() CommitDrawnTrack()
        AddHandler _drawingPalette.AbandonRequested, Sub() DiscardDrawnTrack()

        ' The palette is a separate owned window, so its centred position is converted to screen
        ' coordinates. Example: an 800 px map and a 300 px palette give x = 250, 16 px below the
        ' top edge.
        Dim screenPos As Point = MapControl1.PointToScreen(New Point((MapControl1.Width - _drawingPalette.Width) \ 2, 16))
        _drawingPalette.Location = screenPos
        _drawingPalette.Show(Me)

        Log("BeginTrackDrawing: Started at " & _mouseLatitude.ToString("G8") & ", " & _mouseLongitude.ToString("G8"))
    End Sub

    ''' <summary>Applies new color/width/opacity to the live route and dot markers while drawing.</summary>
    Private Sub UpdateDrawingStroke(color As Color, width As Single, opacity As Integer)
        ' Nothing happens once the live route is gone, for example after a commit.
        If _trackLiveRoute Is Nothing Then Return
        Dim alpha As Integer = Math.Min(255, Math.Max(0, CInt(opacity * 2.55)))
        ' The old pen is disposed only after the new one is assigned, so the route never holds a
        ' disposed pen.
        Dim oldPen As Pen = _trackLiveRoute.Stroke
        _trackLiveRoute.Stroke = New Pen(Color.FromArgb(alpha, color)) With {.Width = width}
        oldPen?.Dispose()
        ' Only colour reaches the dots; width and opacity affect the route alone.
        If _trackDotsOverlay IsNot Nothing Then
            For Each m As GMapMarker In _trackDotsOverlay.Markers
                Dim dot = TryCast(m, TrackDotMarker)
                If dot IsNot Nothing Then dot.DotColor = color
            Next
        End If
        MapControl1.Invalidate()
    End Sub

    Private Sub DrawingPalette_StyleChanged()
        If _drawingPalette IsNot Nothing Then
            UpdateDrawingStroke(_drawingPalette.CurrentColor, _drawingPalette.CurrentWidth, _drawingPalette.CurrentOpacity)
        End If
    End Sub

    ''' <summary>
    ''' Adds a vertex and its dot, then rebuilds the route from committed points only. This drops
    ''' the cursor point until UpdateTrackRubberBand runs again. UpdateRouteLocalPosition recomputes
    ''' screen positions so the new points are drawn.
    ''' </summary>
    Private Sub AddTrackPoint(pt As PointLatLng)
        _trackPoints.Add(pt)
        ' Drop a dot at the clicked vertex
        If _trackDotsOverlay IsNot Nothing Then
            Dim dot As New TrackDotMarker(pt)
            If _drawingPalette IsNot Nothing Then dot.DotColor = _drawingPalette.CurrentColor
            _trackDotsOverlay.Markers.Add(dot)
        End If
        ' Re-sync the live route to committed vertices only
        If _trackLiveRoute IsNot Nothing Then
            _trackLiveRoute.Points.Clear()
            _trackLiveRoute.Points.AddRange(_trackPoints)
            MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
        End If
        MapControl1.Invalidate()
    End Sub

    ''' <summary>Removes the last placed vertex and its dot marker.</summary>
    Private Sub UndoLastTrackPoint()
        ' Undoing when only the start point remains abandons the whole drawing.
        If _trackPoints.Count <= 1 Then
            DiscardDrawnTrack()
            Return
        End If
        _trackPoints.RemoveAt(_trackPoints.Count - 1)
        ' Each vertex has exactly one dot, the start dot plus one per AddTrackPoint, so removing
        ' the last of each keeps them paired.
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

    ''' <summary>Extends the live route's last point to the current mouse position (rubber band).</summary>
    Private Sub UpdateTrackRubberBand()
        ' Draws the committed vertices plus the current mouse position as a trailing segment.
        If _trackLiveRoute Is Nothing Then Return
        _trackLiveRoute.Points.Clear()
        _trackLiveRoute.Points.AddRange(_trackPoints)
        _trackLiveRoute.Points.Add(New PointLatLng(_mouseLatitude, _mouseLongitude))
        MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
        MapControl1.Invalidate()
    End Sub

    ''' <summary>Commits the drawn route, makes it hit-testable, and hands it over to the normal GPX context-menu workflow.</summary>
    Private Sub CommitDrawnTrack()
        ' The guard makes a second finish request, such as the palette's Finish followed by a
        ' double-click, do nothing.
        If Not _isDrawingTrack Then Return

        ' Remove trailing duplicate points
        Dim lastIndex As Integer = _trackPoints.Count - 1
        ' Trims consecutive identical points at the end only. For example, A, B, B, B becomes A,
        ' B; an interior repeat is kept.
        While lastIndex > 0 AndAlso
              _trackPoints(lastIndex).Lat = _trackPoints(lastIndex - 1).Lat AndAlso
              _trackPoints(lastIndex).Lng = _trackPoints(lastIndex - 1).Lng
            _trackPoints.RemoveAt(lastIndex)
            lastIndex -= 1
        End While

        ' At least two distinct points are needed to make a line. The counter rises only on
        ' success, so drawn track names stay consecutive.
        If _trackPoints.Count >= 2 Then
            _drawnTrackCounter += 1
            _trackLiveRoute.Name = "Drawn Track " & _drawnTrackCounter.ToString()
            _trackLiveRoute.Points.Clear()
            _trackLiveRoute.Points.AddRange(_trackPoints)
            MapControl1.UpdateRouteLocalPosition(_trackLiveRoute)
            ' Once hit-testable, the route responds to clicks like an imported track.
            _trackLiveRoute.IsHitTestVisible = True          ' make hit-testable → right-click menu
            Log("CommitDrawnTrack: Committed '" & _trackLiveRoute.Name & "' with " & _trackPoints.Count.ToString() & " points")
            ' _trackLiveRoute is now owned by routesOverlay; don't dispose it
            _trackLiveRoute = Nothing
            NoteMapContentChanged()
        Else
            ' Fewer than 2 points — discard
            If _trackLiveRoute IsNot Nothing Then
                ' A route with fewer than two points is removed and disposed here, so the cleanup
                ' below finds Nothing and skips it.
                routesOverlay.Routes.Remove(_trackLiveRoute)
                _trackLiveRoute.Stroke?.Dispose()
                _trackLiveRoute.Dispose()
                _trackLiveRoute = Nothing
            End If
            Log("CommitDrawnTrack: Fewer than 2 points — track discarded")
        End If

        ' Both outcomes end drawing mode through the same cleanup.
        CleanupTrackDrawingState()
    End Sub

    Private Sub DiscardDrawnTrack()
        If Not _isDrawingTrack Then Return
        Log("DiscardDrawnTrack: Track drawing cancelled")
        ' The uncommitted route is still set at this point, so the cleanup removes and disposes
        ' it.
        CleanupTrackDrawingState()
    End Sub

    ''' <summary>
    ''' Closes the palette, clears the mode and the points, disposes any uncommitted route, and
    ''' removes the dot overlay. The route check relies on CommitDrawnTrack having set the field to
    ''' Nothing.
    ''' </summary>
    Private Sub CleanupTrackDrawingState()
        ' Close the style palette first, with its close event suppressed.
        If _drawingPalette IsNot Nothing Then
            RemoveHandler _drawingPalette.StyleChanged, AddressOf DrawingPalette_StyleChanged
            _drawingPalette._suppressCloseEvent = True
            _drawingPalette.Close()
            _drawingPalette.Dispose()
            _drawingPalette = Nothing
        End If

        _isDrawingTrack = False
        ' The list is cleared, not replaced, and BeginTrackDrawing allocates a new one on the next
        ' start.
        _trackPoints.Clear()

        ' Only remove the live route if it wasn't already committed (set to Nothing by CommitDrawnTrack)
        If _trackLiveRoute IsNot Nothing Then
            routesOverlay.Routes.Remove(_trackLiveRoute)
            _trackLiveRoute.Stroke?.Dispose()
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

    ' -----------------------------------------------------------------------
    '  Map distance-measurement tool
    ' -----------------------------------------------------------------------

    Private Sub MeasureDistance_Click(sender As Object, e As EventArgs)
        BeginMeasureDistance()
    End Sub

    ''' <summary>
    ''' The route starts with two identical points so the label's two-point check holds at once. The
    ''' empty text keeps the label hidden until the first update.
    ''' </summary>
    Private Sub BeginMeasureDistance()
        _isMeasuringDistance = True
        _measureStartPoint = New PointLatLng(_mouseLatitude, _mouseLongitude)
        _measureDistanceText = ""

        ' Live dashed rubber-band route
        _measureLiveRoute = New GMapRoute(New List(Of PointLatLng) From {_measureStartPoint, _measureStartPoint}, "measuring") With {.Stroke = New Pen(Color.FromArgb(230, Color.DarkGray), 3) With {.DashStyle = DashStyle.Dash}}
        ' Not hit-testable, so the dashed line never intercepts clicks meant to finish the
        ' measurement.
        _measureLiveRoute.IsHitTestVisible = False

        ' Add to routesOverlay (not a separate overlay).
        routesOverlay.Routes.Add(_measureLiveRoute)
        MapControl1.Invalidate()
        Log("BeginMeasureDistance: Started at " & _measureStartPoint.Lat.ToString("G8") & ", " & _measureStartPoint.Lng.ToString("G8"))
    End Sub

    ''' <summary>
    ''' Rebuilds the two-point line to the mouse position and recomputes the text. Altitudes of 0
    ''' make the distance independent of height. Example: 3.456 mi formats as "3.46 mi"; "###0.00"
    ''' always keeps one integer digit, e.g. "0.40".
    ''' </summary>
    Private Sub UpdateMeasureDistance()
        If _measureLiveRoute Is Nothing Then Return
        Dim currentPoint As New PointLatLng(_mouseLatitude, _mouseLongitude)

        ' Update rubber-band route
        _measureLiveRoute.Points.Clear()
        _measureLiveRoute.Points.Add(_measureStartPoint)
        _measureLiveRoute.Points.Add(currentPoint)
        MapControl1.UpdateRouteLocalPosition(_measureLiveRoute)

        ' Compute distance
        Dim course As Double
        Dim dist As Double
        getCourseAndDistance(_measureStartPoint.Lat, _measureStartPoint.Lng, 0, currentPoint.Lat, currentPoint.Lng, 0, course, dist)

        If Not _metric Then
            _measureDistanceText = dist.ToString("###0.00") & " mi"
        Else
            _measureDistanceText = convertMilesToKilometers(dist).ToString("###0.00") & " km"
        End If

        MapControl1.Invalidate()
    End Sub

    Private Sub FinishMeasureDistance()
        If Not _isMeasuringDistance Then Return
        Log("FinishMeasureDistance: Measurement ended")
        _isMeasuringDistance = False
        _measureDistanceText = ""
        ' When measurement ends with a click on a marker, that marker click is ignored once.
        If MapControl1.IsMouseOverMarker Then _suppressNextMarkerClick = True
        If _measureLiveRoute IsNot Nothing Then
            routesOverlay.Routes.Remove(_measureLiveRoute)
            _measureLiveRoute.Stroke?.Dispose()
            _measureLiveRoute.Dispose()
            _measureLiveRoute = Nothing
        End If
        MapControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' Paints the distance label centred above the midpoint of the dashed line. Transform and clip
    ''' are reset so the label uses plain control pixels, then restored in the Finally block.
    ''' </summary>
    Private Sub DrawMeasureDistanceLabel(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        If Not _isMeasuringDistance OrElse _measureLiveRoute Is Nothing OrElse _measureLiveRoute.Points.Count < 2 OrElse String.IsNullOrEmpty(_measureDistanceText) Then Return

        Try
            Dim p1 As GPoint = MapControl1.FromLatLngToLocal(_measureLiveRoute.Points(0))
            Dim p2 As GPoint = MapControl1.FromLatLngToLocal(_measureLiveRoute.Points(1))
            ' Example: endpoints (100,200) and (300,100) give a midpoint of (200,150). The label
            ' sits 8 px above it on a box padded by 4 px.
            Dim midX As Integer = CInt((p1.X + p2.X) \ 2)
            Dim midY As Integer = CInt((p1.Y + p2.Y) \ 2)

            Dim g As System.Drawing.Graphics = e.Graphics
            ' Graphics.Transform and Graphics.Clip return copies, which is why the saved ones are
            ' disposed after they are put back.
            Dim savedTransform = g.Transform
            Dim savedClip = g.Clip
            Try
                g.ResetTransform()
                g.ResetClip()

                Using labelFont As New Font("Segoe UI", 9, FontStyle.Bold)
                    Dim measured As SizeF = g.MeasureString(_measureDistanceText, labelFont)
                    Dim labelX As Single = midX - measured.Width / 2
                    Dim labelY As Single = midY - measured.Height - 8

                    Dim bg As New RectangleF(labelX - 4, labelY - 4, measured.Width + 8, measured.Height + 8)
                    Using brush As New SolidBrush(Color.FromArgb(180, 0, 0, 0))
                        g.FillRectangle(brush, bg)
                    End Using
                    Using textBrush As New SolidBrush(Color.White)
                        g.DrawString(_measureDistanceText, labelFont, textBrush, labelX, labelY)
                    End Using
                End Using
            Finally
                g.Clip = savedClip
                savedClip.Dispose()
                g.Transform = savedTransform
                savedTransform.Dispose()
            End Try
        Catch ex As Exception
            Log("!!Error in DrawMeasureDistanceLabel: " & ex.Message)
        End Try
    End Sub

    ' -----------------------------------------------------------------------
    '  Marker move
    ' -----------------------------------------------------------------------

    Private Sub BeginMarkerMove(marker As GMapMarker)
        ' Stores the marker and its original position. It then registers the form as an
        ' application message filter, so its PreFilterMessage sees input messages for the duration
        ' of the move.
        If marker Is Nothing Then Return
        _isMovingMarker = True
        _movingMarker = marker
        _movingMarkerOriginalPosition = marker.Position
        MapControl1.Cursor = Cursors.Cross
        Application.AddMessageFilter(Me)
        Log("BeginMarkerMove: Moving marker " & If(marker.Tag?.ToString(), "(no tag)"))
    End Sub

End Class
