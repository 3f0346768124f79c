Imports System.Text
Imports System.Xml
Imports GMap.NET.WindowsForms

''' <summary>
''' Writes GMapOverlay contents (waypoint markers, route tracks, area polygons)
''' as GPX 1.1 or KML 2.2. Uses System.Xml.XmlWriter for correct escaping and
''' encoding so user-editable Tooltip/Name fields with weird characters don't
''' produce invalid XML.
'''
''' Both exporters accept an optional <c>isItemSkipped</c> predicate so callers
''' that need a per-item filter can exclude rows from the export. Pass
''' Nothing / omit to export every supported item.
''' </summary>
Public NotInheritable Class GisExporter

    ''' <summary>
    ''' A marker is exported as a waypoint only if its Tag text starts with one of these prefixes,
    ''' compared case-insensitively; all other markers are left out of both formats.
    ''' </summary>
    Private Const GpxWptPrefix As String = "gpxwpt"
    Private Const KmzWptPrefix As String = "kmzwpt"
    Private Const GeoJsonWptPrefix As String = "geojsonwpt"

    ''' <summary>
    ''' Export the overlay markers / routes / polygons to a GPX 1.1 file.
    ''' <paramref name="isItemSkipped"/>, when supplied, returns True for any
    ''' GMapMarker/GMapRoute/GMapPolygon that should be excluded from the file.
    ''' </summary>
    Public Shared Function ExportGpx(overlay As GMapOverlay, filePath As String,
                                     Optional isItemSkipped As Func(Of Object, Boolean) = Nothing) As String
        ' These counts feed BuildSummary; skipped, non-waypoint and too-small items are not
        ' counted.
        Dim wptCount = 0
        Dim lineCount = 0
        Dim polyCount = 0

        ' Indented output with a UTF-8 encoding that writes no byte-order mark.
        Dim xmlSettings As New XmlWriterSettings() With {
                .Indent = True,
                .IndentChars = "  ",
                .Encoding = New UTF8Encoding(False)
            }

        ' XmlWriter.Create replaces any existing file at filePath; the Using block closes and
        ' flushes the writer even if writing throws.
        Using writer As XmlWriter = XmlWriter.Create(filePath, xmlSettings)
            writer.WriteStartDocument()
            ' Child elements written later without a namespace inherit this default GPX namespace.
            writer.WriteStartElement("gpx", "http://www.topografix.com/GPX/1/1")
            writer.WriteAttributeString("version", "1.1")
            writer.WriteAttributeString("creator", "PinPoint APRS")
            ' Declares the xsi prefix so the next attribute can be written with a Nothing
            ' namespace and resolved through that prefix.
            writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteAttributeString("xsi", "schemaLocation", Nothing, "http://www.topografix.com/GPX/1/1 http://www.topografix.com/GPX/1/1/gpx.xsd")

            ' Waypoints
            For Each marker As GMapMarker In overlay.Markers
                ' The predicate is only asked about markers that already qualify as waypoints.
                If IsWaypointMarker(marker) AndAlso Not IsSkipped(isItemSkipped, marker) Then
                    Dim pt = marker.Position
                    Dim name = SafeName(marker.ToolTipText, "Waypoint")
                    writer.WriteStartElement("wpt")
                    writer.WriteAttributeString("lat", FormatCoord(pt.Lat))
                    writer.WriteAttributeString("lon", FormatCoord(pt.Lng))
                    writer.WriteElementString("name", name)

                    Dim iconMarker = TryCast(marker, MapIcon)
                    If iconMarker IsNot Nothing Then
                        ' Symbol table and code are concatenated with no separator into a single
                        ' sym value.
                        writer.WriteElementString("sym", iconMarker.SymbolTable & iconMarker.SymbolCode)
                    End If

                    writer.WriteEndElement()
                    wptCount += 1
                End If
            Next

            ' Tracks (from GMapRoute overlay)
            For Each route As GMapRoute In overlay.Routes.Where(Function(candidate) Not IsSkipped(isItemSkipped, candidate))
                ' Routes without a Stroke fall back to blue with width 2.
                Dim lineColor As Color = If(route.Stroke IsNot Nothing, route.Stroke.Color, Color.Blue)
                Dim lineWidth As Single = If(route.Stroke IsNot Nothing, route.Stroke.Width, 2.0F)

                writer.WriteStartElement("trk")
                writer.WriteElementString("name", SafeName(route.Name, "Track"))
                writer.WriteStartElement("extensions")
                ' Six hex digits in RRGGBB order with alpha dropped, e.g. R=255, G=0, B=128 gives
                ' FF0080; alpha goes to the opacity element instead.
                writer.WriteElementString("color", String.Format("{0:X2}{1:X2}{2:X2}", lineColor.R, lineColor.G, lineColor.B))
                ' G4 with invariant culture writes a period as decimal separator on every locale
                ' and keeps at most four significant digits, e.g. 2.5 stays 2.5.
                writer.WriteElementString("width", lineWidth.ToString("G4", System.Globalization.CultureInfo.InvariantCulture))
                writer.WriteElementString("opacity", OpacityPercent(lineColor))
                writer.WriteEndElement()

                ' Each route becomes one trk with a single trkseg; a route with no points still
                ' writes an empty segment.
                writer.WriteStartElement("trkseg")
                For Each pt In route.Points
                    writer.WriteStartElement("trkpt")
                    writer.WriteAttributeString("lat", FormatCoord(pt.Lat))
                    writer.WriteAttributeString("lon", FormatCoord(pt.Lng))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()
                lineCount += 1
            Next

            ' Polygons (GPX has no polygon element; write as closed <trk>)
            For Each polygon As GMapPolygon In overlay.Polygons
                ' Polygons with fewer than three vertices cannot enclose an area and are left out
                ' before the predicate is asked.
                If polygon.Points.Count >= 3 AndAlso Not IsSkipped(isItemSkipped, polygon) Then
                    ' The default stroke for areas is black, unlike blue for routes.
                    Dim lineColor As Color = If(polygon.Stroke IsNot Nothing, polygon.Stroke.Color, Color.Black)
                    Dim lineWidth As Single = If(polygon.Stroke IsNot Nothing, polygon.Stroke.Width, 2.0F)

                    writer.WriteStartElement("trk")
                    writer.WriteElementString("name", SafeName(polygon.Name, "Area"))
                    writer.WriteElementString("desc", "Exported as closed track (GPX has no polygon element)")

                    writer.WriteStartElement("extensions")
                    writer.WriteElementString("color", String.Format("{0:X2}{1:X2}{2:X2}", lineColor.R, lineColor.G, lineColor.B))
                    writer.WriteElementString("width", lineWidth.ToString("G4", System.Globalization.CultureInfo.InvariantCulture))
                    writer.WriteElementString("opacity", OpacityPercent(lineColor))
                    writer.WriteEndElement()

                    writer.WriteStartElement("trkseg")
                    For Each pt In polygon.Points
                        writer.WriteStartElement("trkpt")
                        writer.WriteAttributeString("lat", FormatCoord(pt.Lat))
                        writer.WriteAttributeString("lon", FormatCoord(pt.Lng))
                        writer.WriteEndElement()
                    Next
                    ' The first vertex is written again after the loop so the track closes; this
                    ' happens even if the last vertex already equals the first, so a 4-vertex
                    ' square gives 5 trkpt elements.
                    Dim first = polygon.Points(0)
                    writer.WriteStartElement("trkpt")
                    writer.WriteAttributeString("lat", FormatCoord(first.Lat))
                    writer.WriteAttributeString("lon", FormatCoord(first.Lng))
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    writer.WriteEndElement()
                    polyCount += 1
                End If
            Next

            writer.WriteEndElement() ' </gpx>
            writer.WriteEndDocument()
        End Using

        ' isKml False makes the summary say polygons were written as closed tracks.
        Return BuildSummary("GPX", wptCount, lineCount, polyCount, False)
    End Function

    Private Shared Function OpacityPercent(lineColor As Color) As String
        ' Alpha 0–255 is scaled to a percentage and CInt rounds to nearest, ties to even: A=128
        ' gives 50.196, written as 50, and A=255 gives 100.
        Return CInt(lineColor.A * 100.0 / 255.0).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsSkipped(isItemSkipped As Func(Of Object, Boolean), item As Object) As Boolean
        ' A missing predicate means nothing is skipped, so every supported item is exported.
        Return (isItemSkipped IsNot Nothing AndAlso isItemSkipped(item))
    End Function

    Private Shared Function IsWaypointMarker(m As GMapMarker) As Boolean
        ' Markers without a Tag are never waypoints; any other Tag is tested through its ToString
        ' text.
        If m.Tag Is Nothing Then Return False
        Dim tagStr = m.Tag.ToString()
        Return tagStr.StartsWith(GpxWptPrefix, StringComparison.OrdinalIgnoreCase) OrElse
               tagStr.StartsWith(KmzWptPrefix, StringComparison.OrdinalIgnoreCase) OrElse
               tagStr.StartsWith(GeoJsonWptPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function SafeName(value As String, fallback As String) As String
        ' Null, empty or whitespace-only names take the fallback; other names are trimmed, e.g. "
        ' Camp " becomes "Camp".
        If String.IsNullOrWhiteSpace(value) Then Return fallback
        Return value.Trim()
    End Function

    Private Shared Function FormatCoord(value As Double) As String
        ' G10 keeps up to ten significant digits with a period as decimal separator on every
        ' locale, e.g. 51.123456789012 becomes 51.12345679.
        Return value.ToString("G10", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function KmlCoord(lon As Double, lat As Double) As String
        ' KML tuples put longitude first and end with an altitude, which is always 0 here; lat
        ' 48.5, lon 9.25 gives 9.25,48.5,0.
        Return FormatCoord(lon) & "," & FormatCoord(lat) & ",0"
    End Function

    Private Shared Function ToKmlColor(c As Color) As String
        ' KML colors are written aabbggrr, so after alpha the channels come in reverse order:
        ' opaque red (A=255, R=255, G=0, B=0) gives FF0000FF.
        Return String.Format("{0:X2}{1:X2}{2:X2}{3:X2}", c.A, c.B, c.G, c.R)
    End Function

    Private Shared Function PointsToKmlCoords(points As IEnumerable(Of GMap.NET.PointLatLng)) As String
        Dim sb As New StringBuilder()
        For Each pt In points
            ' Tuples are separated by single spaces; an empty sequence yields an empty string.
            If sb.Length > 0 Then sb.Append(" ")
            sb.Append(KmlCoord(pt.Lng, pt.Lat))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes a Style holding only a LineStyle; styleId must match the styleUrl that the following
    ''' Placemark refers to.
    ''' </summary>
    Private Shared Sub WriteKmlLineStyle(writer As XmlWriter, styleId As String, color As Color, width As Single)
        writer.WriteStartElement("Style")
        writer.WriteAttributeString("id", styleId)
        writer.WriteStartElement("LineStyle")
        writer.WriteElementString("color", ToKmlColor(color))
        writer.WriteElementString("width", width.ToString("G4", System.Globalization.CultureInfo.InvariantCulture))
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Same layout as WriteKmlLineStyle plus a PolyStyle for the fill; stroke and fill colors are
    ''' converted separately through ToKmlColor.
    ''' </summary>
    Private Shared Sub WriteKmlPolygonStyle(writer As XmlWriter, styleId As String,
                                             strokeColor As Color, strokeWidth As Single,
                                             fillColor As Color)
        writer.WriteStartElement("Style")
        writer.WriteAttributeString("id", styleId)
        writer.WriteStartElement("LineStyle")
        writer.WriteElementString("color", ToKmlColor(strokeColor))
        writer.WriteElementString("width", strokeWidth.ToString("G4", System.Globalization.CultureInfo.InvariantCulture))
        writer.WriteEndElement()
        writer.WriteStartElement("PolyStyle")
        writer.WriteElementString("color", ToKmlColor(fillColor))
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    Private Shared Function BuildSummary(format As String, wptCount As Integer, lineCount As Integer, polyCount As Integer, isKml As Boolean) As String
        ' This text is returned whenever all three counts are zero, which also happens when every
        ' item was skipped or no marker qualified as a waypoint.
        If wptCount = 0 AndAlso lineCount = 0 AndAlso polyCount = 0 Then
            Return format & " export complete:" & vbCrLf & "  Nothing to export — the overlay is empty."
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine(format & " export complete:")
        ' Lines for zero counts are omitted.
        If wptCount > 0 Then sb.AppendLine("  Waypoints: " & wptCount.ToString())
        If lineCount > 0 Then sb.AppendLine("  Tracks/routes: " & lineCount.ToString())
        If polyCount > 0 Then
            If isKml Then
                sb.AppendLine("  Polygons: " & polyCount.ToString())
            Else
                sb.AppendLine("  Polygons (exported as closed tracks): " & polyCount.ToString())
            End If
        End If
        ' TrimEnd removes the line break added by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Export the overlay to KML 2.2. See <see cref="ExportGpx"/> for the
    ''' meaning of the optional <c>isItemSkipped</c> predicate.
    ''' </summary>
    Public Shared Function ExportKml(overlay As GMapOverlay, filePath As String,
                                     Optional isItemSkipped As Func(Of Object, Boolean) = Nothing) As String
        Dim wptCount = 0
        Dim lineCount = 0
        Dim polyCount = 0

        Dim xmlSettings As New XmlWriterSettings() With {
                .Indent = True,
                .IndentChars = "  ",
                .Encoding = New UTF8Encoding(False)
            }

        Using writer As XmlWriter = XmlWriter.Create(filePath, xmlSettings)
            writer.WriteStartDocument()
            ' As in GPX, child elements written without a namespace share this default KML
            ' namespace.
            writer.WriteStartElement("kml", "http://www.opengis.net/kml/2.2")
            writer.WriteStartElement("Document")
            writer.WriteElementString("name", "PinPoint Export")

            ' Waypoints — <Placemark><name/><Point><coordinates/></Point></Placemark>
            For Each marker As GMapMarker In overlay.Markers
                If IsWaypointMarker(marker) AndAlso Not IsSkipped(isItemSkipped, marker) Then
                    Dim pt = marker.Position
                    Dim name = SafeName(marker.ToolTipText, "Waypoint")

                    writer.WriteStartElement("Placemark")
                    writer.WriteElementString("name", name)

                    Dim iconMarker = TryCast(marker, MapIcon)
                    If iconMarker IsNot Nothing Then
                        ' Symbol table and code go into two separate Data entries here, rather
                        ' than the single joined sym value used for GPX.
                        writer.WriteStartElement("ExtendedData")
                        writer.WriteStartElement("Data")
                        writer.WriteAttributeString("name", "aprs-symbol-table")
                        writer.WriteElementString("value", iconMarker.SymbolTable)
                        writer.WriteEndElement()
                        writer.WriteStartElement("Data")
                        writer.WriteAttributeString("name", "aprs-symbol-code")
                        writer.WriteElementString("value", iconMarker.SymbolCode)
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                    End If

                    writer.WriteStartElement("Point")
                    writer.WriteElementString("coordinates", KmlCoord(pt.Lng, pt.Lat))
                    writer.WriteEndElement()

                    writer.WriteEndElement()
                    wptCount += 1
                End If
            Next

            ' Tracks (GMapRoute) — <Style id><LineStyle/></Style> + <Placemark><LineString/></Placemark>
            For Each route As GMapRoute In overlay.Routes.Where(Function(candidate) Not IsSkipped(isItemSkipped, candidate))
                Dim lineColor As Color = If(route.Stroke IsNot Nothing, route.Stroke.Color, Color.Blue)
                Dim lineWidth As Single = If(route.Stroke IsNot Nothing, route.Stroke.Width, 2.0F)
                ' The id is taken from the running count before it is incremented, so the first
                ' route gets line_0 and the next line_1, which keeps ids unique within the file.
                Dim styleId = "line_" & lineCount.ToString()

                ' Each Style is written inside Document directly before the Placemark that refers
                ' to it.
                WriteKmlLineStyle(writer, styleId, lineColor, lineWidth)

                writer.WriteStartElement("Placemark")
                writer.WriteElementString("name", SafeName(route.Name, "Track"))
                writer.WriteElementString("styleUrl", "#" & styleId)
                writer.WriteStartElement("LineString")
                ' tessellate 1 asks viewers to draw the line along the ground surface.
                writer.WriteElementString("tessellate", "1")
                writer.WriteElementString("coordinates", PointsToKmlCoords(route.Points))
                writer.WriteEndElement()
                writer.WriteEndElement()

                lineCount += 1
            Next

            ' Areas (GMapPolygon) — <Style id><LineStyle/><PolyStyle/></Style> + <Placemark><Polygon/></Placemark>
            For Each polygon As GMapPolygon In overlay.Polygons
                If polygon.Points.Count >= 3 AndAlso Not IsSkipped(isItemSkipped, polygon) Then
                    Dim lineColor As Color = If(polygon.Stroke IsNot Nothing, polygon.Stroke.Color, Color.Black)
                    Dim lineWidth As Single = If(polygon.Stroke IsNot Nothing, polygon.Stroke.Width, 2.0F)
                    ' Fill defaults to transparent; only a SolidBrush exposes a single color, so
                    ' any other brush type also exports as transparent (00FFFFFF).
                    Dim fillColor As Color = Color.Transparent
                    If TypeOf polygon.Fill Is SolidBrush Then
                        fillColor = DirectCast(polygon.Fill, SolidBrush).Color
                    End If
                    Dim styleId = "poly_" & polyCount.ToString()

                    WriteKmlPolygonStyle(writer, styleId, lineColor, lineWidth, fillColor)

                    ' A copy is closed so polygon.Points stays unchanged; a KML LinearRing must
                    ' end on its first coordinate, so an open triangle gets a fourth tuple while
                    ' an already closed ring gets nothing added.
                    Dim ringPoints As New List(Of GMap.NET.PointLatLng)(polygon.Points)
                    If ringPoints(ringPoints.Count - 1) <> ringPoints(0) Then
                        ringPoints.Add(ringPoints(0))
                    End If

                    writer.WriteStartElement("Placemark")
                    writer.WriteElementString("name", SafeName(polygon.Name, "Area"))
                    writer.WriteElementString("styleUrl", "#" & styleId)
                    ' Only an outer boundary is written, so the exported area has no holes.
                    writer.WriteStartElement("Polygon")
                    writer.WriteElementString("tessellate", "1")
                    writer.WriteStartElement("outerBoundaryIs")
                    writer.WriteStartElement("LinearRing")
                    writer.WriteElementString("coordinates", PointsToKmlCoords(ringPoints))
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    polyCount += 1
                End If
            Next

            writer.WriteEndElement() ' </Document>
            writer.WriteEndElement() ' </kml>
            writer.WriteEndDocument()
        End Using

        ' isKml True labels polygons plainly in the summary.
        Return BuildSummary("KML", wptCount, lineCount, polyCount, True)
    End Function
End Class
