' Imports a GPX file chosen by the user onto the map. The text is read, repaired by
' SanitizeGpxForImport and deserialised by the map manager; waypoints then become MapIcon markers
' and tracks and routes become GMapRoute polylines on routesOverlay. The sanitiser works in a
' fixed order. LoadXmlLeniently strips bad characters and parses through ParseXmlLeniently,
' falling back to DeclareMissingXmlPrefixes when a prefix is undeclared; coordinates and typed
' leaf values are then checked and invalid items pruned. Colour and width are read by name from
' each track's or route's extensions before drawing, and a style dialog supplies defaults for any
' that lack them. Skip counts come back through a ByRef argument into the final summary message.
Imports System.IO
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Text.RegularExpressions
Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Any failure after the dialog closes is caught at the end of this method, logged and shown in
    ''' a message box; nothing is rethrown.
    ''' </summary>
    Private Sub ImportGPXToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportGPXToolStripMenuItem.Click
        Using ofd As New OpenFileDialog With {.CheckPathExists = True,
       .CheckFileExists = True,
       .AddExtension = True,
       .DefaultExt = "gpx",
       .ValidateNames = True,
       .Filter = "GPX Files (*.gpx)|*.gpx",
       .Title = "Open GPX File",
       .FilterIndex = 1,
       .RestoreDirectory = True}

            ' Cancelling the dialog leaves the map untouched.
            If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub

            Dim filePath As String = ofd.FileName
            Dim waypointCount As Integer = 0
            Dim trackCount As Integer = 0
            Dim routeCount As Integer = 0

            Try
                ' Read the source GPX document text so it can be repaired if needed.
                Dim gpxString As String = File.ReadAllText(filePath)

                ' Whitespace-only content counts as empty, so the sanitiser never sees it.
                If String.IsNullOrWhiteSpace(gpxString) Then
                    MsgBox("The selected GPX file is empty.", vbExclamation, "Empty File")
                    Exit Sub
                End If

                ' Repair invalid coordinate/time/fix values and drop elements that fall
                ' outside the GPX schema, so otherwise recoverable files can still import.
                Dim itemsSkipped As Integer = 0
                ' itemsSkipped is passed ByRef. If its own repair fails, the sanitiser resets the
                ' count to 0 and returns the original text, so deserialisation always receives a
                ' string.
                gpxString = SanitizeGpxForImport(gpxString, itemsSkipped)

                Dim gpx As gpxType = MapControl1.Manager.DeserializeGPX(gpxString)

                ' A Nothing result is treated as a parse failure; an exception thrown by
                ' DeserializeGPX goes to the outer Catch instead.
                If gpx Is Nothing Then
                    MsgBox("The GPX file could not be parsed. It may be corrupt or in an unsupported format.", vbCritical, "Parse Error")
                    Exit Sub
                End If

                ' ── Read <extensions> from the original XML before it is discarded ──────────
                ' The deserialised GPX types carry no <extensions> data, so track colour
                ' and width are read here from the XML itself.
                Dim importedRouteColours As New Dictionary(Of String, Color)(StringComparer.Ordinal)
                Dim importedRouteWidths As New Dictionary(Of String, Single)(StringComparer.Ordinal)

                Try
                    Dim gpx11Ns As XNamespace = Gpx11Namespace
                    ' This parses the sanitised text, so repaired namespaces and added prefix
                    ' declarations apply here too. Only elements in the GPX 1.1 namespace match,
                    ' so colour or width elements in any other namespace are not picked up.
                    Dim xDoc As XDocument = XDocument.Parse(gpxString)

                    ' Tracks are visited before routes, so when a track and a route share a
                    ' trimmed name, the route's colour and width overwrite the track's in the
                    ' shared dictionaries.
                    For Each trkEl As XElement In xDoc.Descendants(gpx11Ns + "trk").Concat(xDoc.Descendants(gpx11Ns + "rte"))
                        Dim nameEl As XElement = trkEl.Element(gpx11Ns + "name")
                        Dim trackName As String = If(nameEl?.Value.Trim, String.Empty)
                        ' Unnamed entries are skipped because styles are matched to drawn lines by
                        ' name alone.
                        If String.IsNullOrEmpty(trackName) Then Continue For

                        Dim extEl As XElement = trkEl.Element(gpx11Ns + "extensions")
                        If extEl Is Nothing Then Continue For

                        ' #RRGGBB → Color
                        Dim colorStr As String = extEl.Element(gpx11Ns + "color")?.Value.Trim
                        ' Only exactly six hex digits are accepted: "FF8000" splits into FF, 80
                        ' and 00 and gives (255, 128, 0). Any other length leaves the entry out,
                        ' so the dialog or default colour applies.
                        If Not String.IsNullOrEmpty(colorStr) AndAlso colorStr.Length = 6 Then
                            Dim ri, gi, bi As Integer
                            If Integer.TryParse(colorStr.Substring(0, 2), NumberStyles.HexNumber, Nothing, ri) AndAlso
                       Integer.TryParse(colorStr.Substring(2, 2), NumberStyles.HexNumber, Nothing, gi) AndAlso
                       Integer.TryParse(colorStr.Substring(4, 2), NumberStyles.HexNumber, Nothing, bi) Then
                                importedRouteColours(trackName) = Color.FromArgb(ri, gi, bi)
                            End If
                        End If

                        ' <width> → Single
                        Dim widthStr As String = extEl.Element(gpx11Ns + "width")?.Value.Trim
                        Dim parsedWidth As Single
                        ' Width must parse with invariant culture and be positive: "2.5" is kept,
                        ' while "0" or "-1" are ignored.
                        If Not String.IsNullOrEmpty(widthStr) AndAlso
                   Single.TryParse(widthStr, NumberStyles.Float, CultureInfo.InvariantCulture, parsedWidth) AndAlso
                   parsedWidth > 0 Then
                            importedRouteWidths(trackName) = parsedWidth
                        End If
                    Next
                Catch

                End Try

                ' ── Check whether default style appearance values are needed ─────────────────
                ' Show the style dialog when the file has tracks/routes without saved
                ' colour/width. Files where every track has saved appearance values
                ' are imported silently.
                Dim needsStyleDialog As Boolean = False
                ' A track counts only if it has at least one segment, matching the drawing loop
                ' below. An unnamed track maps to "", which is never a dictionary key, so it
                ' always triggers the dialog.
                If gpx.trk IsNot Nothing Then
                    For Each t In gpx.trk
                        If t IsNot Nothing AndAlso t.trkseg IsNot Nothing AndAlso t.trkseg.Length > 0 Then
                            Dim tName As String = If(Not String.IsNullOrWhiteSpace(t.name), t.name.Trim, "")
                            If Not importedRouteColours.ContainsKey(tName) OrElse Not importedRouteWidths.ContainsKey(tName) Then
                                needsStyleDialog = True : Exit For
                            End If
                        End If
                    Next
                End If
                ' Routes are checked only when no track has already required the dialog.
                If Not needsStyleDialog AndAlso gpx.rte IsNot Nothing Then
                    For Each rt In gpx.rte
                        If rt IsNot Nothing AndAlso rt.rtept IsNot Nothing AndAlso rt.rtept.Length > 0 Then
                            Dim rName As String = If(Not String.IsNullOrWhiteSpace(rt.name), rt.name.Trim, "")
                            If Not importedRouteColours.ContainsKey(rName) OrElse Not importedRouteWidths.ContainsKey(rName) Then
                                needsStyleDialog = True : Exit For
                            End If
                        End If
                    Next
                End If

                ' Initialise the import style with the user's last-used settings.
                Dim importedTrackStyle As New TrackImportStyle With {.Color = My.Settings.mapGPXTrackColor, .Width = My.Settings.mapGPXTrackWidth, .Opacity = My.Settings.mapGPXTrackOpacity}

                ' Show the style dialog only when needed, seeded with the user's last settings.
                If needsStyleDialog Then
                    Using sd As New TrackStyleDialog()
                        ' Cancelling here exits before any marker or line is added, so the map
                        ' stays as it was.
                        If sd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                        importedTrackStyle.Color = sd.ChosenColor
                        importedTrackStyle.Width = sd.ChosenWidth
                        importedTrackStyle.Opacity = sd.ChosenOpacity
                        ' The saved width is converted with CInt, while the current import keeps
                        ' the exact Single that was chosen.
                        If sd.SaveAsDefault Then
                            My.Settings.mapGPXTrackColor = sd.ChosenColor
                            My.Settings.mapGPXTrackWidth = CInt(sd.ChosenWidth)
                            My.Settings.mapGPXTrackOpacity = sd.ChosenOpacity
                            My.Settings.Save()
                        End If
                    End Using
                End If

                ' Import Waypoints as markers
                If gpx.wpt IsNot Nothing Then
                    For Each wp In gpx.wpt
                        If wp Is Nothing Then Continue For

                        ' Parse <sym> (e.g. "MD", "PP") into the left and right icon parts.
                        Dim leftIcon As String = "/"
                        Dim rightIcon As String = "/"
                        Dim symStr As String = If(wp.sym, "")
                        ' A symbol of exactly two characters, such as "MD", gives left "M" and
                        ' right "D"; any other length keeps "/" for both.
                        If symStr.Length = 2 Then
                            leftIcon = symStr.Substring(0, 1)
                            rightIcon = symStr.Substring(1, 1)
                        End If

                        Dim waypointName As String = If(Not String.IsNullOrWhiteSpace(wp.name), wp.name, "WPT")
                        ' The deserialised lat and lon are converted to Double because PointLatLng
                        ' takes Double coordinates.
                        Dim importedMarker As New MapIcon(New PointLatLng(Convert.ToDouble(wp.lat), Convert.ToDouble(wp.lon)), leftIcon, rightIcon, waypointName, 0, False)

                        importedMarker.ToolTipMode = CType(My.Settings.mapGPXWaypointText, MarkerTooltipMode)

                        '//Make sure that this marker cannot be confused with others
                        importedMarker.Tag = "gpxwpt" & _GPXwaypointCounter.ToString
                        ' This class field is not reset in this method, so tags stay distinct
                        ' across repeated imports: gpxwpt0 and gpxwpt1 from one file, then gpxwpt2
                        ' onward from the next.
                        _GPXwaypointCounter += 1
                        importedMarker.TooltipStyle = TooltipStyle.Rounded
                        importedMarker.TooltipCornerRadius = 0
                        importedMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
                        ' Settings hold opacity as a percentage; dividing by 100 turns 75 into
                        ' 0.75.
                        importedMarker.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100
                        importedMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
                        importedMarker.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100
                        importedMarker.TooltipBorderWidth = 1
                        importedMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
                        importedMarker.ToolTipMode = CType(My.Settings.mapGPXWaypointText, MarkerTooltipMode)
                        importedMarker.TooltipLeaderLine = True
                        importedMarker.TooltipLeaderLineWidth = 1
                        ' Moves the leader line's anchor to the icon's centre, using half the
                        ' configured icon size in both directions.
                        importedMarker.TooltipLeaderLineAnchorOffset = New System.Drawing.Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
                        importedMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
                        importedMarker.ToolTip.Format.Alignment = StringAlignment.Center
                        ' Each marker gets its own cloned Font rather than the instance returned
                        ' by GetTooltipFont.
                        importedMarker.TooltipFont = DirectCast(GetTooltipFont().Clone(), Font)
                        importedMarker.TooltipMaxWidth = 0
                        importedMarker.TooltipPaddingH = 3
                        importedMarker.TooltipPaddingV = 3
                        routesOverlay.Markers.Add(importedMarker)
                        waypointCount += 1
                    Next
                End If

                ' Import Tracks as GMapRoute polylines
                If gpx.trk IsNot Nothing Then
                    For Each trk In gpx.trk
                        If trk Is Nothing OrElse trk.trkseg Is Nothing OrElse trk.trkseg.Length = 0 Then Continue For

                        ' All segments of a track are joined into one point list, so a
                        ' multi-segment track is drawn as a single continuous line.
                        Dim trackPoints As New List(Of PointLatLng)
                        For Each seg In trk.trkseg
                            If seg Is Nothing OrElse seg.trkpt Is Nothing Then Continue For
                            For Each pt In seg.trkpt
                                If pt Is Nothing Then Continue For
                                trackPoints.Add(New PointLatLng(Convert.ToDouble(pt.lat), Convert.ToDouble(pt.lon)))
                            Next
                        Next

                        ' Fewer than two points cannot form a line, so such tracks are dropped
                        ' without being counted as skipped.
                        If trackPoints.Count < 2 Then Continue For

                        ' Default names count only tracks actually drawn: if two were drawn
                        ' before, an unnamed one becomes "Track 3".
                        Dim trackName As String = If(String.IsNullOrWhiteSpace(trk.name), "Track " & (trackCount + 1).ToString, trk.name)
                        ' Opacity is a percentage mapped onto alpha 0–255: 80 gives 204 and 100
                        ' gives 255. The clamp keeps out-of-range settings valid.
                        Dim trackAlpha As Integer = Math.Min(255, Math.Max(0, CInt(importedTrackStyle.Opacity * 2.55)))
                        ' The lookup uses the trimmed name to match the keys stored from the
                        ' extensions. TryGetValue only tests for the key; the stored colour is
                        ' then read by the indexer.
                        Dim trackColor As Color = If(Not importedRouteColours.TryGetValue(trackName.Trim, CType(Nothing, Color)),
                       importedTrackStyle.Color, importedRouteColours(trackName.Trim))

                        ' Same pattern for width: the Single from the dialog or settings is used
                        ' when no positive width was saved for this name.
                        Dim trackWidth As Single = If(Not importedRouteWidths.TryGetValue(trackName.Trim, 0.0F),
                        importedTrackStyle.Width, importedRouteWidths(trackName.Trim))

                        ' IsHitTestVisible lets the map raise mouse events for this line.
                        Dim importedRoute As New GMapRoute(trackPoints, trackName) With {.Stroke = New Pen(Color.FromArgb(trackAlpha, trackColor)) With {.Width = trackWidth}, .IsHitTestVisible = True}

                        routesOverlay.Routes.Add(importedRoute)
                        AddTrackLabelMarker(trackPoints, trackName)
                        trackCount += 1
                    Next
                End If

                ' Import Routes as GMapRoute polylines
                If gpx.rte IsNot Nothing Then
                    For Each rte In gpx.rte
                        ' Routes without points are skipped, the same way trackless entries are
                        ' skipped above.
                        If rte Is Nothing OrElse rte.rtept Is Nothing OrElse rte.rtept.Length = 0 Then Continue For

                        Dim routePoints As New List(Of PointLatLng)
                        For Each pt In rte.rtept
                            If pt Is Nothing Then Continue For
                            routePoints.Add(New PointLatLng(Convert.ToDouble(pt.lat), Convert.ToDouble(pt.lon)))
                        Next

                        ' As with tracks, a route needs at least two points to be drawn.
                        If routePoints.Count < 2 Then Continue For

                        ' The default name uses the count of routes drawn so far, independent of
                        ' the track count.
                        Dim routeName As String = If(Not String.IsNullOrWhiteSpace(rte.name), rte.name, "Route " & (routeCount + 1).ToString)
                        Dim routeAlpha As Integer = Math.Min(255, Math.Max(0, CInt(importedTrackStyle.Opacity * 2.55)))
                        Dim routeColor As Color = If(Not importedRouteColours.TryGetValue(routeName.Trim, CType(Nothing, Color)),
                       importedTrackStyle.Color, importedRouteColours(routeName.Trim))

                        Dim routeWidth As Single = If(Not importedRouteWidths.TryGetValue(routeName.Trim, 0.0F),
                        importedTrackStyle.Width, importedRouteWidths(routeName.Trim))

                        Dim importedRoute As New GMapRoute(routePoints, routeName) With {.Stroke = New Pen(Color.FromArgb(routeAlpha, routeColor)) With {.Width = routeWidth}, .IsHitTestVisible = True}

                        routesOverlay.Routes.Add(importedRoute)
                        AddTrackLabelMarker(routePoints, routeName)
                        routeCount += 1
                    Next
                End If

                ' Show everything that was imported.
                ' Zoom to the routes when there are any; fall back to the markers
                ' when there are only waypoints.
                If trackCount > 0 OrElse routeCount > 0 Then
                    ' "routesOverlay" is the overlay id. Lines take priority for framing, so the
                    ' view fits the drawn routes rather than only the waypoints.
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf waypointCount > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If

                ' Forces a repaint so the new overlay items appear at once.
                MapControl1.Invalidate()

                ' Nothing was imported (e.g. file had invalid namespace or no recognisable data)
                If waypointCount = 0 AndAlso trackCount = 0 AndAlso routeCount = 0 Then
                    MsgBox("The GPX file was parsed successfully but contained no mappable data." &
               If(itemsSkipped > 0, vbCrLf & CStr(itemsSkipped) & " invalid item(s) were skipped — see the Events log.", ""),
               vbInformation, "Nothing to Display")
                Else
                    ' Only categories with a non-zero count are listed.
                    Dim summary As New StringBuilder("GPX import complete:" & vbCrLf)
                    If waypointCount > 0 Then summary.AppendLine("  Waypoints: " & waypointCount)
                    If trackCount > 0 Then summary.AppendLine("  Tracks:    " & trackCount)
                    If routeCount > 0 Then summary.AppendLine("  Routes:    " & routeCount)
                    If itemsSkipped > 0 Then summary.AppendLine("  Skipped:   " & itemsSkipped & " invalid item(s) — see the Events log")
                    MsgBox(summary.ToString, vbInformation, "GPX Imported")
                End If

            Catch ex As Exception
                ' Appends the inner exception's message, if any, so the log and the message box
                ' show the underlying cause as well as the outer one.
                Dim innerMsg As String = If(ex.InnerException IsNot Nothing, vbCrLf & ex.InnerException.Message, String.Empty)
                functions.Log("!!Error in ImportGPX: " & ex.Message & innerMsg)
                MsgBox("Error loading GPX file:" & vbCrLf & ex.Message & innerMsg, vbCritical, "GPX Import Error")
            End Try

        End Using

    End Sub

    ' XML element local-names whose values are expected to be decimal numbers.

    ' Permitted values of the <fix> element.

    ' Lenient pre-processing steps applied to a GPX document before it is
    ' deserialised by GMap.NET's strict gpxTypes deserialiser.

    Private Function SanitizeGpxForImport(gpxText As String, ByRef itemsSkipped As Integer) As String
        ' Reset first so callers see 0 whenever nothing was pruned.
        itemsSkipped = 0
        Try
            Dim gpxWasChanged As Boolean = False
            ' gpxWasChanged decides at the end whether to reserialise. LoadXmlLeniently only ever
            ' sets it to True.
            Dim gpxDoc As XDocument = LoadXmlLeniently(gpxText, gpxWasChanged)

            ' A document without a root cannot be repaired, so the text goes through unchanged.
            If gpxDoc.Root Is Nothing Then Return gpxText

            ' Use the GPX 1.1 namespace when repairing lenient GPX 1.0/no-namespace input.
            Dim gpx11Ns As XNamespace = Gpx11Namespace

            ' Repair a GPX 1.0 / no-namespace document so GMap.NET reads it as GPX 1.1.
            Dim rootNs As String = gpxDoc.Root.Name.NamespaceName
            ' Only a root in the GPX 1.0 namespace or in no namespace is converted; a GPX 1.1 file
            ' skips this block.
            If rootNs = Gpx10Namespace OrElse rootNs = String.Empty Then
                For Each el In gpxDoc.Root.DescendantsAndSelf()
                    ' Only elements in the root's namespace are renamed, so extension elements in
                    ' their own namespaces keep their names.
                    If el.Name.NamespaceName = rootNs Then
                        el.Name = gpx11Ns + el.Name.LocalName
                    End If
                    ' Drop any leftover default xmlns="" so unprefixed elements inherit
                    ' the GPX 1.1 default namespace established by the renamed root.
                    el.Attributes().Where(Function(a) a.IsNamespaceDeclaration AndAlso a.Name.LocalName = "xmlns").Remove()
                Next
                ' The version attribute is forced to "1.1" to match the new namespace.
                gpxDoc.Root.SetAttributeValue(XName.Get("version"), "1.1")
                functions.Log("ImportGPX: converted GPX " & If(rootNs = String.Empty, "(no namespace)", "1.0") & " file to GPX 1.1 namespace")
                gpxWasChanged = True
            End If

            ' Remove characters that are not allowed anywhere in an XML document.
            Dim removedControlChars As Integer = RemoveInvalidXmlCharacters(gpxDoc)
            ' A non-zero count marks the document changed, so the cleaned tree is the one
            ' serialised.
            If removedControlChars > 0 Then
                functions.Log("ImportGPX: removed " & removedControlChars & " character(s) that are not allowed in XML")
                gpxWasChanged = True
            End If

            ' Items pruned by each rule below, keyed by a short human-readable reason.
            Dim skippedByReason As New SortedDictionary(Of String, Integer)(StringComparer.Ordinal)

            ' Remove waypoint, route-point and track-point elements that lack a
            ' usable lat/lon attribute. Out of range coordinates are rejected.
            Dim coordinateElements As List(Of XElement) = gpxDoc.Descendants().Where(Function(el) el.Name.LocalName = "wpt" OrElse el.Name.LocalName = "rtept" OrElse el.Name.LocalName = "trkpt").ToList
            For Each coordElement As XElement In coordinateElements
                ' Both attributes are always evaluated, so a comma-decimal lon is still rewritten
                ' even when lat fails.
                Dim latNormalized As Boolean = TryNormalizeGpxCoordinate(coordElement.Attribute("lat"), 90D, gpxWasChanged)
                Dim lonNormalized As Boolean = TryNormalizeGpxCoordinate(coordElement.Attribute("lon"), 180D, gpxWasChanged)
                If Not latNormalized OrElse Not lonNormalized Then
                    ' Removing a point also removes its children, such as its ele and time. It is
                    ' tallied under a reason like "trkpt with missing/invalid lat or lon".
                    coordElement.Remove()
                    CountImportSkip(skippedByReason, coordElement.Name.LocalName & " with missing/invalid lat or lon")
                End If
            Next

            ' Repair or remove typed elements with invalid text content,
            ' e.g. <ele>1oo</ele>, <time>not-a-date</time> or an unknown <fix> value.
            Dim valueElements As List(Of XElement) = gpxDoc.Descendants().Where(Function(el) el.HasElements = False).ToList
            For Each valueElement As XElement In valueElements
                Dim elementName As String = valueElement.Name.LocalName
                Dim valueIsValid As Boolean = True

                ' Decimal-typed names use strict invariant parsing, so "1oo", "12,5" and exponent
                ' forms such as "1E3" are rejected.
                If GpxDecimalElementNames.Contains(elementName) Then

                    valueIsValid = IsXmlDecimal(valueElement.Value)
                ElseIf elementName = "time" Then
                    valueIsValid = IsXmlDateTime(valueElement.Value)
                ElseIf elementName = "fix" Then
                    Dim fixText As String = valueElement.Value.Trim
                    ' A fix value that matches GpxFixValues only after lower-casing is rewritten
                    ' in lower case rather than dropped.
                    If Not GpxFixValues.Contains(fixText) AndAlso GpxFixValues.Contains(fixText.ToLowerInvariant) Then
                        valueElement.Value = fixText.ToLowerInvariant
                        gpxWasChanged = True
                    End If
                    valueIsValid = GpxFixValues.Contains(valueElement.Value.Trim)
                ElseIf elementName = "bounds" Then
                    ' bounds is validated through its attributes. A missing attribute gives
                    ' Nothing, which fails the decimal parse, so all four must be present and
                    ' numeric.
                    valueIsValid = {"minlat", "minlon", "maxlat", "maxlon"}.All(Function(attributeName) IsXmlDecimal(valueElement.Attribute(attributeName)?.Value))
                End If

                If Not valueIsValid Then
                    ' Invalid leaves are removed, not repaired: a trkpt keeps its position but
                    ' loses a bad ele.
                    valueElement.Remove()
                    CountImportSkip(skippedByReason, "<" & elementName & "> value")
                End If
            Next

            If skippedByReason.Count > 0 Then
                ' The total across all reasons: 2 removed ele values plus 1 removed trkpt gives 3.
                itemsSkipped = skippedByReason.Values.Sum()
                functions.Log("ImportGPX: skipped invalid data — " & String.Join(", ", skippedByReason.Select(Function(kv) kv.Value & "× " & kv.Key)))
                gpxWasChanged = True
            End If
            ' When nothing changed, the original text is returned, so untouched files reach the
            ' deserialiser exactly as read.
            Return If(gpxWasChanged, gpxDoc.ToString, gpxText)

        Catch ex As Exception
            ' Any failure falls back to the untouched input with a zero skip count, leaving the
            ' deserialiser to accept or reject it.
            functions.Log("!!Error in SanitizeGpxForImport: " & ex.Message)
            itemsSkipped = 0
            Return gpxText
        End Try
    End Function

    ' Adds one occurrence of <reason> to the per-reason tally of skipped items.
    Private Sub CountImportSkip(skippedByReason As IDictionary(Of String, Integer), reason As String)
        Dim count As Integer
        ' When the reason is new, TryGetValue leaves count at 0, so the first occurrence stores 1.
        skippedByReason.TryGetValue(reason, count)
        skippedByReason(reason) = count + 1
    End Sub

    ' Normalises a decimal coordinate attribute such as
    ' 37,7749 into a culture-independent decimal value accepted by the GPX schema.
    ' Coordinates exceeding maxMagnitude are rejected so otherwise-valid imports
    ' can continue while the corrupt point/wpt (etc.) item is skipped.
    Private Function TryNormalizeGpxCoordinate(coordinateAttr As XAttribute, maxMagnitude As Decimal, ByRef isChanged As Boolean) As Boolean
        ' A missing attribute counts as invalid, which removes the whole point.
        If coordinateAttr Is Nothing Then Return False

        Dim coordinateText As String = coordinateAttr.Value.Trim
        Dim coordinateValue As Decimal
        ' The strict parse accepts values that are already schema decimals, such as " -122.4194 ".
        ' These are only range-checked and left as written, so no change is flagged.
        If Decimal.TryParse(coordinateText, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, coordinateValue) Then
            Return Math.Abs(coordinateValue) <= maxMagnitude
        End If

        ' A comma becomes a point only when no point is present: "37,7749" becomes "37.7749",
        ' while "1,234.5" keeps its comma and then fails to parse.
        Dim neutralText As String = If(coordinateText.Contains(",") AndAlso Not coordinateText.Contains("."), coordinateText.Replace(",", "."), coordinateText)
        ' NumberStyles.Float also allows exponents, so "3.7E1" parses as 37 here even though the
        ' strict parse rejected it.
        If Not Decimal.TryParse(neutralText, NumberStyles.Float, CultureInfo.InvariantCulture, coordinateValue) Then Return False
        ' The bound is inclusive: 90 and -180 pass, while 90.0001 fails for latitude.
        If Math.Abs(coordinateValue) > maxMagnitude Then Return False

        ' The value is rewritten in invariant form so the deserialiser sees a plain decimal, and
        ' the document is flagged as changed.
        coordinateAttr.Value = coordinateValue.ToString(CultureInfo.InvariantCulture)
        isChanged = True
        Return True
    End Function

    ' Returns True when the text denotes a valid decimal number.
    Private Function IsXmlDecimal(text As String) As Boolean
        Dim decimalValue As Decimal
        ' Nothing or empty text returns False; thousands separators and exponents are not allowed.
        Return Decimal.TryParse(text, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, decimalValue)
    End Function

    ' Returns True when the text denotes a valid dateTime, as permitted in GPX 1.1.
    Private Function IsXmlDateTime(text As String) As Boolean
        Try
            ' RoundtripKind keeps the meaning of any offset or Z suffix. Only FormatException
            ' counts as invalid; other exceptions propagate to the sanitiser's handler.
            XmlConvert.ToDateTime(text, XmlDateTimeSerializationMode.RoundtripKind)
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ' Searches for missing definitions of namespaces prefixes and tries
    ' to make some common corrections from other map exports.
    Private Function LoadXmlLeniently(xmlText As String, ByRef wasRepaired As Boolean) As XDocument
        Dim invalidCharsRemoved As Integer = 0
        ' Stripping works on the raw text before any parse; a non-zero count sets wasRepaired.
        xmlText = StripInvalidXmlCharacters(xmlText, invalidCharsRemoved)
        If invalidCharsRemoved > 0 Then
            functions.Log("GIS import: removed " & invalidCharsRemoved & " character(s) that are not allowed in XML")
            wasRepaired = True
        End If

        Try
            ' The first parse uses the text as is. Only an XmlException triggers the prefix
            ' repair; other exceptions go straight to the caller.
            Return ParseXmlLeniently(xmlText)
        Catch ex As XmlException
            Dim repaired As String = DeclareMissingXmlPrefixes(xmlText)
            ' When no undeclared prefix is found, the original parse error is rethrown unchanged.
            If repaired Is Nothing Then Throw

            ' If the repaired text still fails, that XmlException propagates; the log line below
            ' is written only after a successful reparse.
            Dim gpxDoc As XDocument = ParseXmlLeniently(repaired)
            functions.Log("GIS import: added declaration(s) for undeclared XML namespace prefix(es) (" & ex.Message & ")")
            wasRepaired = True
            Return gpxDoc
        End Try
    End Function

    ' Parses GPX XML while ignoring any DTD processing instruction.
    Private Function ParseXmlLeniently(xmlText As String) As XDocument
        ' DtdProcessing.Ignore skips a DOCTYPE instead of failing, a Nothing resolver stops
        ' external entities from being resolved, and CheckCharacters False lets out-of-range
        ' characters through to the later character pass.
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing, .CheckCharacters = False}
        Using textReader As New StringReader(xmlText)
            Using reader As XmlReader = XmlReader.Create(textReader, settings)
                Return XDocument.Load(reader)
            End Using
        End Using
    End Function

    ' Looks for element or attribute prefixes that appear in the document
    ' without a matching declaration and will add namespace declarations to the root
    ' element for these missing prefixes.
    Private Function DeclareMissingXmlPrefixes(xmlText As String) As String
        Dim undeclaredPrefixes As New HashSet(Of String)(StringComparer.Ordinal)
        ' Collects prefixes used on start and end tags, such as "gpxx" from "<gpxx:Color>".
        For Each elementMatch As Match In Regex.Matches(xmlText, "</?([A-Za-z_][\w.\-]*):[A-Za-z_][\w.\-]*")
            undeclaredPrefixes.Add(elementMatch.Groups(1).Value)
        Next
        ' Attribute prefixes need whitespace before them and "=" after, as in "
        ' xsi:schemaLocation=". This pattern also matches "xmlns:foo=", yielding "xmlns", which is
        ' removed below.
        For Each attributeMatch As Match In Regex.Matches(xmlText, "\s([A-Za-z_][\w.\-]*):[A-Za-z_][\w.\-]*\s*=")
            undeclaredPrefixes.Add(attributeMatch.Groups(1).Value)
        Next
        ' A declaration anywhere in the text counts, whichever element it sits on.
        For Each declarationMatch As Match In Regex.Matches(xmlText, "xmlns:([A-Za-z_][\w.\-]*)\s*=")
            undeclaredPrefixes.Remove(declarationMatch.Groups(1).Value)
        Next
        ' "xml" is predefined and "xmlns" only comes from declarations themselves, so neither
        ' needs declaring.
        undeclaredPrefixes.Remove("xml")
        undeclaredPrefixes.Remove("xmlns")
        If undeclaredPrefixes.Count = 0 Then Return Nothing

        ' The first tag that is not a processing instruction, comment, DOCTYPE or end tag is taken
        ' as the root start tag.
        Dim rootMatch As Match = Regex.Match(xmlText, "<(?![?!/])[A-Za-z_][\w.\-:]*")
        If Not rootMatch.Success Then Return Nothing

        Dim declarations As New StringBuilder
        For Each prefix As String In undeclaredPrefixes
            ' Each prefix gets its own namespace built from UndeclaredPrefixNamespaceBase plus the
            ' prefix, so distinct prefixes stay distinct.
            declarations.Append(" xmlns:").Append(prefix).Append("=""").Append(UndeclaredPrefixNamespaceBase).Append(prefix).Append("""")
        Next
        ' Declarations go right after the root's name, ahead of its existing attributes, so every
        ' descendant is in their scope.
        Return xmlText.Insert(rootMatch.Index + rootMatch.Length, declarations.ToString)

    End Function

End Class
