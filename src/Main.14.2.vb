Imports System.IO
Imports System.Text.RegularExpressions
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits Form

#Region "GPX/KML/GeoJSON import helpers"

    ' ------------------------------------------------------------------------------------------
    ' AddTrackLabelMarker
    '
    ' Places a small, screen-stable label marker at the midpoint of a track so that the
    ' track name remains visible regardless of the current zoom level.  The marker is
    ' tagged "tracklabel:<name>".
    '
    ' The label text is drawn by the tooltip system, with a leader line pointing at
    ' the marker.
    ' ------------------------------------------------------------------------------------------
    Private Sub AddTrackLabelMarker(ByVal points As List(Of PointLatLng), ByVal trackName As String)
        ' Without this guard an empty list would fail the index lookup below.
        If points.Count = 0 Then Exit Sub
        ' The midpoint is chosen by index, not by distance. Integer division picks index 2 for
        ' both 4 and 5 points, so on unevenly spaced tracks the label can sit far from the visual
        ' centre.
        Dim midPt As PointLatLng = points(points.Count \ 2)
        Dim lbl As New PinPoint.MapIcon(midPt, "/", "/", trackName, 0.0, False)
        ' Tracks with the same name get identical tags.
        lbl.Tag = "tracklabel:" + trackName
        lbl.TooltipStyle = TooltipStyle.Rounded
        lbl.TooltipCornerRadius = 0.0!
        lbl.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
        ' The setting is a percentage, so 75 becomes 0.75. The border uses the same value.
        lbl.TooltipBackOpacity = CSng(My.Settings.mapTooltipOpacity / 100.0)
        lbl.TooltipBorderColor = My.Settings.mapTooltipBorderColor
        lbl.TooltipBorderOpacity = CSng(My.Settings.mapTooltipOpacity / 100.0)
        lbl.TooltipBorderWidth = 1.0!
        lbl.TooltipTextColor = My.Settings.mapTooltipFontColor
        lbl.TooltipLeaderLine = True
        lbl.TooltipLeaderLineWidth = 1.0!
        ' The offset is half the icon size on each axis; for example, 32 px gives (16, 16).
        lbl.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2.0), CInt(My.Settings.mapIconSizeInPixels / 2.0))
        lbl.ToolTip.Format.LineAlignment = StringAlignment.Center
        lbl.ToolTip.Format.Alignment = StringAlignment.Center
        ' Cloning gives this label its own Font instance instead of sharing the object
        ' GetTooltipFont returns.
        lbl.TooltipFont = CType(GetTooltipFont().Clone(), Font)
        lbl.TooltipMaxWidth = 0
        lbl.TooltipPaddingH = 3
        lbl.TooltipPaddingV = 3
        routesOverlay.Markers.Add(lbl)
    End Sub
    ' ----------------------------------------------------------------------
    ' Add a polyline to the map from a KML coordinate string.
    ' coordStr is a space-separated list of "lon,lat[,alt]" tuples.
    ' Returns True if the line was added, False if coordinate parsing failed.
    ' ----------------------------------------------------------------------

    Private Function AddKmlPolyline(ByVal coordStr As String, ByVal name As String, ByVal lineColor As Color, ByVal lineAlpha As Integer, ByVal lineWidth As Single) As Boolean
        Dim pts As List(Of PointLatLng) = ParseKmlCoordinates(coordStr)
        ' A line needs at least two points. With fewer, nothing is drawn, no label is placed, and
        ' the caller does not count it.
        If pts.Count < 2 Then Return False
        Dim route As New GMapRoute(pts, name)
        ' FromArgb replaces the colour's own alpha with lineAlpha, which must be 0-255 or the call
        ' throws.
        route.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth}
        route.IsHitTestVisible = True
        routesOverlay.Routes.Add(route)
        ' Place a label marker at the track midpoint
        AddTrackLabelMarker(pts, name)
        Return True
    End Function

    ' ----------------------------------------------------------------------
    ' Add a polyline to the map from a KML <gx:Track> element.
    ' gx:Track contains repeated <gx:coord>lon lat alt</gx:coord> child elements.
    ' ----------------------------------------------------------------------

    Private Function AddKmlTrack(ByVal trackEl As XElement, ByVal name As String, ByVal lineColor As Color, ByVal lineAlpha As Integer, ByVal lineWidth As Single) As Boolean
        ' gather all <gx:coord> child elements and join their values
        Dim coordStr As String = String.Join(" ",
            trackEl.Elements().Where(Function(el) el.Name.LocalName = "coord").
            Select(Function(el) Regex.Replace(el.Value.Trim(), "[\s,]+", ",")))
        ' Each gx:coord value such as "-122.1 37.4 150" was rewritten above to "-122.1,37.4,150",
        ' and the values were joined with spaces. This gives the same layout as a LineString
        ' coordinates string, so one parser handles both.
        Return AddKmlPolyline(coordStr, name, lineColor, lineAlpha, lineWidth)
    End Function

    ' ----------------------------------------------------------------------
    ' Add a polygon to the map from a KML <Polygon> element.
    ' Uses the outer boundary ring only; inner boundaries (holes) are ignored.
    ' Returns True if the polygon was added, False if coordinate parsing failed.
    ' ----------------------------------------------------------------------

    Private Function AddKmlPolygon(ByVal polyEl As XElement, ByVal name As String, ByVal lineColor As Color, ByVal lineAlpha As Integer, ByVal lineWidth As Single,
                                    ByVal fillColor As Color, ByVal fillAlpha As Integer) As Boolean
        ' coordinates live under outerBoundaryIs/LinearRing/coordinates per the KML schema
        Dim outerEl As XElement = GetKmlChild(polyEl, "outerBoundaryIs")
        Dim ringEl As XElement = If(outerEl IsNot Nothing,
            GetKmlChild(outerEl, "LinearRing"),
            GetKmlChild(polyEl, "LinearRing"))   ' some writers omit outerBoundaryIs

        ' With neither ring form present, the polygon is rejected and not counted.
        If ringEl Is Nothing Then Return False
        Dim pts As List(Of PointLatLng) = ParseKmlCoordinates(GetKmlChildValue(ringEl, "coordinates"))
        ' A ring needs at least three points to enclose an area.
        If pts.Count < 3 Then Return False

        ' Unlike polylines, polygons get no name label marker.
        Dim poly As New GMapPolygon(pts, name)
        poly.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth}
        ' The fill uses its own alpha, independent of the stroke's.
        poly.Fill = New SolidBrush(Color.FromArgb(fillAlpha, fillColor))
        poly.IsHitTestVisible = True
        routesOverlay.Polygons.Add(poly)
        Return True
    End Function

    ' ------------------------------------------------------------------
    ' Recursively processes KML geometry elements within a container
    ' (Placemark, MultiGeometry, MultiTrack).
    '
    '   Point      -> pin-drop marker using the given symbol
    '   LineString -> line using the given colour/width/opacity
    '   Track      -> gx:Track line using the given colour/width/opacity
    '   Polygon    -> fill polygon using the given stroke and fill
    '
    ' geomIdx is a running index across ALL geometries in the container,
    ' shared with nested calls.  A "(n)" suffix is appended to the name
    ' only when geomIdx <> 0, i.e. from the second item on.  Sub-calls share
    ' the same counter so MultiGeometry items are numbered sequentially.
    ' ------------------------------------------------------------------
    Private Sub ProcessKmlGeometries(ByVal containerEl As XElement, ByVal pmName As String, ByVal lineColor As Color, ByVal lineAlpha As Integer, ByVal lineWidth As Single, ByVal fillColor As Color, ByVal fillAlpha As Integer, ByVal symbolTable As String,
                                      ByVal symbolCode As String,
                                      ByRef markersAdded As Integer, ByRef linesAdded As Integer, ByRef polygonsAdded As Integer, ByRef geomIdx As Integer)
        For Each childEl In containerEl.Elements()
            ' Only the first geometry keeps the bare name. Later ones get a 1-based suffix, giving
            ' "Trail", "Trail (2)", "Trail (3)", so "(1)" never appears. Elements not matched
            ' below, such as name or description, get no name and do not move the counter.
            Dim pmNameI As String = If(geomIdx <> 0, pmName + " (" + (geomIdx + 1).ToString() + ")", pmName)
            Select Case childEl.Name.LocalName
                Case "Point"
                    Dim pos As PointLatLng? = ParseKmlFirstPoint(GetKmlChildValue(childEl, "coordinates"))
                    If pos.HasValue Then
                        AddKmlMarker(pos.Value, pmNameI, symbolTable, symbolCode)
                        markersAdded += 1
                    End If
                    ' The counter advances even when the point fails to parse, so suffixes follow
                    ' position in the file rather than the number of items actually drawn.
                    geomIdx += 1
                Case "LineString"
                    If AddKmlPolyline(GetKmlChildValue(childEl, "coordinates"), pmNameI, lineColor, lineAlpha, lineWidth) Then
                        linesAdded += 1
                    End If
                    geomIdx += 1
                Case "Polygon"
                    If AddKmlPolygon(childEl, pmNameI, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha) Then
                        polygonsAdded += 1
                    End If
                    geomIdx += 1
                Case "Track"
                    If AddKmlTrack(childEl, pmNameI, lineColor, lineAlpha, lineWidth) Then
                        linesAdded += 1
                    End If
                    geomIdx += 1
                ' Containers pass the parent name, not the suffixed one, and do not advance the
                ' counter themselves. Nested items therefore continue the same sequence instead of
                ' stacking suffixes.
                Case "MultiGeometry", "MultiTrack"
                    ' Recurse — sub-items share the same geomIdx counter and parent pmName
                    ProcessKmlGeometries(childEl, pmName, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha, symbolTable,
                        symbolCode, markersAdded, linesAdded, polygonsAdded, geomIdx)
            End Select
        Next
    End Sub

#End Region

#Region "Import Track / Route Data (GeoJSON / JSON-FC)"

    ' ==============================================================================================
    '  GeoJSON / JSON-FeatureCollection import
    '
    '  Supported JSON import formats: .geojson, .json
    ' ==============================================================================================

    ' ------------------------------------------------------------------
    ' Translate a Feature JObject into map objects.
    ' importStyle - track line style chosen by the user
    ' ------------------------------------------------------------------
    Private Sub ProcessGeoJsonFeature(ByVal feature As JObject, ByVal counters As GeoJsonImportCounters, Optional ByVal importStyle As TrackImportStyle = Nothing)
        If feature Is Nothing Then Exit Sub

        Dim geomToken As JToken = feature("geometry")
        If geomToken Is Nothing OrElse geomToken.Type <> JTokenType.Object Then
            ' A missing or non-object geometry is counted as skipped, and the summary reports
            ' these as bad geometry.
            counters.Skipped += 1 : Exit Sub
        End If

        Dim geom As JObject = CType(geomToken, JObject)
        Dim props As JObject = Nothing
        Dim propsToken As JToken = feature("properties")
        If propsToken IsNot Nothing AndAlso propsToken.Type = JTokenType.Object Then
            props = CType(propsToken, JObject)
        End If

        ' The fallback number is one more than the features counted so far; for example, 3 counted
        ' and 1 skipped gives 5. Array entries that are not objects are dropped earlier without
        ' being counted, so they do not advance this number.
        Dim baseName As String = ExtractGeoJsonName(props, counters.Total + counters.Skipped + 1)

        ProcessGeoJsonGeometry(geom, baseName, props, counters, importStyle)
    End Sub

    ' ------------------------------------------------------------------
    ' Import GeoJSON Menu Item
    ' Reads a GeoJSON or plain JSON-FeatureCollection file, decodes it, and adds the
    ' resulting map objects to routesOverlay.
    '
    ' If any line or polygon geometry lacks its own stroke/fill styling, the user
    ' is asked for a track style first.
    ' ------------------------------------------------------------------
    Private Sub ImportGeoJSONToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportGeoJSONFileToolStripMenuItem.Click
        Using od As New OpenFileDialog With {
            .CheckPathExists = True,
            .CheckFileExists = True,
            .AddExtension = True,
            .DefaultExt = "geojson",
            .ValidateNames = True,
            .Filter = "GeoJSON Files (*.geojson;*.json)|*.geojson;*.json|All Files (*.*)|*.*",
            .Title = "Open GeoJSON File",
            .FilterIndex = 1,
            .RestoreDirectory = True
        }

            If od.ShowDialog() <> DialogResult.OK Then Exit Sub

            Dim fileName As String = od.FileName
            Dim counters As New GeoJsonImportCounters()

            Try
                Dim jsonText As String = File.ReadAllText(fileName)
                ' Whitespace-only files are treated as empty.
                If String.IsNullOrWhiteSpace(jsonText) Then
                    MsgBox("The selected GeoJSON file is empty.", vbExclamation, "Empty File")
                    Exit Sub
                End If

                Dim root As JObject
                Try
                    ' A root that is a JSON array rather than an object also fails here and is
                    ' reported as invalid JSON.
                    root = JObject.Parse(jsonText)
                Catch jEx As Exception
                    functions.Log("!!GeoJSON import JSON parse error: " & jEx.Message)
                    MsgBox("The file does not contain valid JSON:" & vbCrLf & jEx.Message,
                           vbCritical, "GeoJSON Import Error")
                    Exit Sub
                End Try

                ' Validate: root must have a recognised GeoJSON "type" property.
                Dim rootType As String = GeoJsonTypeOf(root)
                If String.IsNullOrEmpty(rootType) Then
                    MsgBox("The JSON file does not appear to be a valid GeoJSON document." & vbCrLf &
                           "(No 'type' property found at the root level.)",
                           vbCritical, "GeoJSON Import Error")
                    Exit Sub
                End If

                ' Determine if track-style dialog is needed (any geometry that will be drawn as a route or polygon)
                Dim needsStyleDialog As Boolean = False
                Try
                    ' The type comparison is case-insensitive here and in the import switch below.
                    Select Case rootType.ToLowerInvariant()
                        Case "featurecollection"
                            Dim fc As JArray = TryCast(root("features"), JArray)
                            If fc IsNot Nothing Then
                                For Each ft In fc
                                    Dim ftObj As JObject = TryCast(ft, JObject)
                                    If ftObj Is Nothing Then Continue For
                                    Dim geomToken As JToken = ftObj("geometry")
                                    If geomToken Is Nothing OrElse geomToken.Type <> JTokenType.Object Then Continue For
                                    Dim geomType As String = GeoJsonTypeOf(CType(geomToken, JObject)).ToLowerInvariant()
                                    ' Only non-point geometries can use a track style. A feature
                                    ' counts as styled if it has a stroke, a stroke-width above
                                    ' zero, or a fill; the -1 default makes a missing width count
                                    ' as unstyled.
                                    If geomType <> "point" AndAlso geomType <> "multipoint" AndAlso Not String.IsNullOrEmpty(geomType) Then
                                        Dim fProps As JObject = TryCast(ftObj("properties"), JObject)
                                        If fProps Is Nothing OrElse (String.IsNullOrEmpty(GeoJsonPropString(fProps, "stroke")) AndAlso
                                                                      GeoJsonPropDouble(fProps, "stroke-width", -1) <= 0 AndAlso
                                                                      String.IsNullOrEmpty(GeoJsonPropString(fProps, "fill"))) Then
                                            ' One unstyled line or polygon is enough to ask for a
                                            ' style, so the scan stops here.
                                            needsStyleDialog = True : Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Case "feature"
                            Dim geomToken As JToken = root("geometry")
                            If geomToken IsNot Nothing AndAlso geomToken.Type = JTokenType.Object Then
                                Dim geomType As String = GeoJsonTypeOf(CType(geomToken, JObject)).ToLowerInvariant()
                                If geomType <> "point" AndAlso geomType <> "multipoint" AndAlso Not String.IsNullOrEmpty(geomType) Then
                                    Dim fProps As JObject = TryCast(root("properties"), JObject)
                                    If fProps Is Nothing OrElse (String.IsNullOrEmpty(GeoJsonPropString(fProps, "stroke")) AndAlso
                                                                  GeoJsonPropDouble(fProps, "stroke-width", -1) <= 0 AndAlso
                                                                  String.IsNullOrEmpty(GeoJsonPropString(fProps, "fill"))) Then
                                        needsStyleDialog = True
                                    End If
                                End If
                            End If
                        ' A bare geometry has no properties to carry styling, so every type other
                        ' than a point is treated as needing a style.
                        Case "point", "multipoint"
                            ' no style dialog needed
                        Case Else
                            ' linestring, multilinestring, polygon, multipolygon, geometrycollection - treat as may have lines/polygons
                            needsStyleDialog = True
                    End Select
                Catch
                    ' Any exception during this scan leads to asking for a style rather than
                    ' aborting the import.
                    needsStyleDialog = True
                End Try

                ' Show track style dialog if needed
                Dim importStyle As TrackImportStyle = Nothing
                ' When no dialog is needed, importStyle stays Nothing and is passed on as Nothing.
                If needsStyleDialog Then
                    importStyle = New TrackImportStyle With {
                        .Color = My.Settings.mapGPXTrackColor,
                        .Width = My.Settings.mapGPXTrackWidth,
                        .Opacity = My.Settings.mapGPXTrackOpacity
                    }
                    Using dlg As New TrackStyleDialog()
                        ' Cancelling the dialog ends the import before anything is added to the
                        ' map.
                        If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                        importStyle.Color = dlg.ChosenColor
                        importStyle.Width = dlg.ChosenWidth
                        importStyle.Opacity = dlg.ChosenOpacity
                        If dlg.SaveAsDefault Then
                            My.Settings.mapGPXTrackColor = dlg.ChosenColor
                            ' The setting holds a whole number. CInt rounds half to even, so a
                            ' chosen 2.5 is saved as 2 while this import still draws with 2.5.
                            My.Settings.mapGPXTrackWidth = CInt(dlg.ChosenWidth)
                            My.Settings.mapGPXTrackOpacity = dlg.ChosenOpacity
                            My.Settings.Save()
                        End If
                    End Using
                End If

                Select Case rootType.ToLowerInvariant()

                    Case "featurecollection"
                        Dim featuresToken As JToken = root("features")
                        ' A missing or non-array features member is only reported here; the scan
                        ' above passed over it without asking for a style.
                        If featuresToken Is Nothing OrElse featuresToken.Type <> JTokenType.Array Then
                            MsgBox("FeatureCollection has no 'features' array.", vbExclamation, "GeoJSON Import")
                            Exit Sub
                        End If
                        Dim featuresArr As JArray = CType(featuresToken, JArray)
                        For Each ft As JToken In featuresArr
                            ' Non-object entries are ignored silently and are not counted as
                            ' skipped.
                            If ft.Type <> JTokenType.Object Then Continue For
                            ProcessGeoJsonFeature(CType(ft, JObject), counters, importStyle)
                        Next

                    Case "feature"
                        ProcessGeoJsonFeature(root, counters, importStyle)

                    Case Else
                        ' A bare geometry object (not wrapped in a Feature or FeatureCollection).
                        ' Accept it anyway; use "Item 1" as its name.
                        ProcessGeoJsonGeometry(root, "Item 1", Nothing, counters, importStyle)

                End Select

                ' Zoom to fit after route loading
                If counters.Lines > 0 OrElse counters.Polygons > 0 Then
                    ' Lines and polygons take priority for the zoom; markers decide it only when
                    ' no line or polygon was added.
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf counters.Markers > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If
                ' The map is redrawn even when nothing was added.
                MapControl1.Invalidate()

                If counters.Total = 0 Then
                    Dim skipNote As String = If(counters.Skipped > 0,
                        vbCrLf & "(" & counters.Skipped & " features were skipped due to invalid geometry.)",
                        String.Empty)
                    MsgBox("The file was parsed successfully but contained no mappable data." & skipNote,
                           vbInformation, "Nothing to Display")
                Else
                    Dim msg As New System.Text.StringBuilder("GeoJSON import complete:" & vbCrLf)
                    If counters.Markers > 0 Then msg.AppendLine("  Points:   " & counters.Markers)
                    If counters.Lines > 0 Then msg.AppendLine("  Lines:    " & counters.Lines)
                    If counters.Polygons > 0 Then msg.AppendLine("  Polygons: " & counters.Polygons)
                    If counters.Skipped > 0 Then msg.AppendLine("  Skipped (bad geometry): " & counters.Skipped)
                    MsgBox(msg.ToString(), vbInformation, "GeoJSON Imported")
                End If

            Catch ex As Exception
                ' The inner exception message is appended so that wrapped failures show their
                ' cause.
                Dim innerMsg As String = If(ex.InnerException IsNot Nothing,
                    vbCrLf & ex.InnerException.Message, String.Empty)
                functions.Log("!!Error in ImportGeoJSON: " + ex.Message + innerMsg)
                MsgBox("Error loading GeoJSON file:" & vbCrLf & ex.Message & innerMsg,
                       vbCritical, "GeoJSON Import Error")
            End Try
        End Using
    End Sub

#End Region

End Class
