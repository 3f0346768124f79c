' Writes the waypoints, routes and polygons of one GMap.NET overlay to a GPX 1.1 or KML 2.2 file
' and returns a short text summary of what was written. ExportGpx and ExportKml each stream XML
' straight to the file through an XmlWriter. Each walks markers, then routes, then polygons in
' overlay order and counts every element it finishes. Both share helpers that choose waypoint
' markers by tag prefix, supply fallback names, format numbers in the invariant culture and turn
' the three counts into the returned message. Both formats skip polygons with fewer than three
' points, and the class keeps no state between calls.
Imports System.Text
Imports System.Globalization
Imports System.Xml
Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
'''   Exports the document overlay content to a standard GIS file format
'''   (GPX or KML).
''' </summary>
Public NotInheritable Class GisExporter

    ' ─────────────────────────────────────────────────────────────────────────
    ' GPX export
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>
    '''   Writes the waypoint markers, route lines, and polygon areas currently
    '''   on <paramref name="overlay"/> to a GPX 1.1 file at <paramref name="filePath"/>.
    ''' </summary>
    ''' <remarks>
    '''   GPX has no native "polygon" element, so GMapPolygon areas are exported as
    '''   closed <c>&lt;trk&gt;</c> segments (first point repeated at the end).  The
    '''   fill colour cannot be preserved; the stroke colour and width are carried
    '''   in an <c>&lt;extensions&gt;</c> node of each track.
    ''' </remarks>
    Public Shared Function ExportGpx(overlay As GMapOverlay, filePath As String) As String
        ' Counters go up only after an element is fully written, and they feed BuildSummary, so
        ' skipped markers and polygons are never counted.
        Dim wptCount As Integer = 0
        Dim lineCount As Integer = 0
        Dim polyCount As Integer = 0

        ' UTF8Encoding(False) writes UTF-8 without a byte-order mark.
        Dim settings As New XmlWriterSettings() With {
            .Indent = True,
            .IndentChars = "  ",
            .Encoding = New UTF8Encoding(False)
        }

        ' Any exception from opening the path or writing an element goes to the caller, and the
        ' Using block still disposes the writer.
        Using writer As XmlWriter = XmlWriter.Create(filePath, settings)
            writer.WriteStartDocument()
            ' The root sits in the GPX namespace, and child elements written without a namespace
            ' inherit it as the default.
            writer.WriteStartElement("gpx", "http://www.topografix.com/GPX/1/1")
            writer.WriteAttributeString("version", "1.1")
            writer.WriteAttributeString("creator", "PinPoint APRS")
            ' Declares the xsi prefix on the root so the schemaLocation attribute on the next line
            ' can use it.
            writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteAttributeString("xsi", "schemaLocation", Nothing, "http://www.topografix.com/GPX/1/1 http://www.topografix.com/GPX/1/1/gpx.xsd")

            ' Markers that fail IsWaypointMarker are skipped. Each remaining marker becomes a wpt
            ' element with lat and lon attributes and a name, and a blank tooltip becomes
            ' "Waypoint".
            For Each marker As GMapMarker In overlay.Markers
                If Not IsWaypointMarker(marker) Then Continue For
                Dim pos = marker.Position
                Dim name = SafeName(marker.ToolTipText, "Waypoint")

                writer.WriteStartElement("wpt")
                writer.WriteAttributeString("lat", FormatCoord(pos.Lat))
                writer.WriteAttributeString("lon", FormatCoord(pos.Lng))
                writer.WriteElementString("name", name)
                ' Only MapIcon markers carry a symbol, so other waypoint markers get no sym
                ' element.
                Dim mapIcon As MapIcon = TryCast(marker, MapIcon)
                If mapIcon IsNot Nothing Then
                    ' <sym> carries the APRS station character so user-generated
                    ' MapIcon markers survive an export/re-import round trip.
                    writer.WriteElementString("sym", mapIcon.SymbolTable & mapIcon.SymbolCode)
                End If
                writer.WriteEndElement()
                wptCount += 1
            Next

            For Each route As GMapRoute In overlay.Routes
                ' A route without a Stroke falls back to blue at width 2 in its extensions.
                Dim strokeColor = If(route.Stroke IsNot Nothing, route.Stroke.Color, Color.Blue)
                Dim strokeWidth = If(route.Stroke IsNot Nothing, route.Stroke.Width, 2.0F)

                writer.WriteStartElement("trk")
                writer.WriteElementString("name", SafeName(route.Name, "Track"))
                writer.WriteStartElement("extensions")
                ' The colour is six hex digits in RGB order with alpha dropped. For example,
                ' R=255, G=128, B=0 gives "FF8000".
                writer.WriteElementString("color", String.Format("{0:X2}{1:X2}{2:X2}",
                    strokeColor.R, strokeColor.G, strokeColor.B))
                ' G4 in the invariant culture keeps at most four significant digits with a dot
                ' separator, so 3.14159 is written as "3.142".
                writer.WriteElementString("width", strokeWidth.ToString("G4", CultureInfo.InvariantCulture))
                writer.WriteEndElement()

                ' Each route becomes one track with a single segment, with points in route order.
                ' An empty route still produces an empty trkseg and is counted.
                writer.WriteStartElement("trkseg")
                For Each pt In route.Points
                    writer.WriteStartElement("trkpt")
                    writer.WriteAttributeString("lat", FormatCoord(pt.Lat))
                    writer.WriteAttributeString("lon", FormatCoord(pt.Lng))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement() ' trkseg
                writer.WriteEndElement() ' trk
                lineCount += 1
            Next

            For Each poly As GMapPolygon In overlay.Polygons
                ' Fewer than three points cannot enclose an area, so such polygons are skipped and
                ' not counted.
                If poly.Points.Count < 3 Then Continue For
                ' Polygons without a Stroke fall back to black, not the blue used for routes.
                Dim strokeColor = If(poly.Stroke IsNot Nothing, poly.Stroke.Color, Color.Black)
                Dim strokeWidth = If(poly.Stroke IsNot Nothing, poly.Stroke.Width, 2.0F)

                writer.WriteStartElement("trk")
                writer.WriteElementString("name", SafeName(poly.Name, "Area"))
                writer.WriteElementString("desc", "Exported as closed track (GPX has no polygon element)")
                writer.WriteStartElement("extensions")
                writer.WriteElementString("color", String.Format("{0:X2}{1:X2}{2:X2}",
                    strokeColor.R, strokeColor.G, strokeColor.B))
                writer.WriteElementString("width", strokeWidth.ToString("G4", CultureInfo.InvariantCulture))
                writer.WriteEndElement()

                writer.WriteStartElement("trkseg")
                For Each pt In poly.Points
                    writer.WriteStartElement("trkpt")
                    writer.WriteAttributeString("lat", FormatCoord(pt.Lat))
                    writer.WriteAttributeString("lon", FormatCoord(pt.Lng))
                    writer.WriteEndElement()
                Next
                ' Repeats the first vertex without checking. A polygon whose last point already
                ' equals its first therefore ends with that point twice.
                Dim firstPt = poly.Points(0)
                writer.WriteStartElement("trkpt")
                writer.WriteAttributeString("lat", FormatCoord(firstPt.Lat))
                writer.WriteAttributeString("lon", FormatCoord(firstPt.Lng))
                writer.WriteEndElement()
                writer.WriteEndElement() ' trkseg
                writer.WriteEndElement() ' trk
                polyCount += 1
            Next

            writer.WriteEndElement() ' gpx
            writer.WriteEndDocument()
        End Using

        ' Passing False makes the summary label polygons as closed tracks.
        Return BuildSummary("GPX", wptCount, lineCount, polyCount, False)
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    ' KML export
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>
    '''   Writes the waypoint markers, route lines, and polygon areas currently
    '''   on <paramref name="overlay"/> to a KML 2.2 file at <paramref name="filePath"/>.
    ''' </summary>
    Public Shared Function ExportKml(overlay As GMapOverlay, filePath As String) As String
        Dim wptCount As Integer = 0
        Dim lineCount As Integer = 0
        Dim polyCount As Integer = 0

        Dim settings As New XmlWriterSettings() With {
            .Indent = True,
            .IndentChars = "  ",
            .Encoding = New UTF8Encoding(False)
        }

        ' The writer setup is the same as in ExportGpx. Every placemark and style sits inside one
        ' Document element under the kml root.
        Using writer As XmlWriter = XmlWriter.Create(filePath, settings)
            writer.WriteStartDocument()
            writer.WriteStartElement("kml", "http://www.opengis.net/kml/2.2")
            writer.WriteStartElement("Document")
            writer.WriteElementString("name", "PinPoint Export")

            ' Waypoints
            For Each marker As GMapMarker In overlay.Markers
                ' Uses the same filter and fallback name as the GPX export, so both formats pick
                ' the same markers.
                If Not IsWaypointMarker(marker) Then Continue For
                Dim pos = marker.Position
                Dim name = SafeName(marker.ToolTipText, "Waypoint")

                writer.WriteStartElement("Placemark")
                writer.WriteElementString("name", name)
                ' APRS symbol round-trip for user-generated MapIcons.
                Dim mapIcon As MapIcon = TryCast(marker, MapIcon)
                ' The symbol table and symbol code are stored as two separate named Data values,
                ' not joined as in GPX's sym element.
                If mapIcon IsNot Nothing Then
                    writer.WriteStartElement("ExtendedData")
                    writer.WriteStartElement("Data")
                    writer.WriteAttributeString("name", "aprs-symbol-table")
                    writer.WriteElementString("value", mapIcon.SymbolTable)
                    writer.WriteEndElement()
                    writer.WriteStartElement("Data")
                    writer.WriteAttributeString("name", "aprs-symbol-code")
                    writer.WriteElementString("value", mapIcon.SymbolCode)
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                End If
                writer.WriteStartElement("Point")
                ' KML puts longitude first, then latitude, with altitude fixed at 0.
                writer.WriteElementString("coordinates", KmlCoord(pos.Lng, pos.Lat))
                writer.WriteEndElement()
                writer.WriteEndElement()
                wptCount += 1
            Next

            ' Routes → LineString placemarks
            For Each route As GMapRoute In overlay.Routes
                Dim strokeColor = If(route.Stroke IsNot Nothing, route.Stroke.Color, Color.Blue)
                Dim strokeWidth = If(route.Stroke IsNot Nothing, route.Stroke.Width, 2.0F)
                ' The id uses the count before it is incremented, so routes get line_0, line_1 and
                ' so on, unique in the document. The style is written just before the placemark
                ' that references it as "#line_0".
                Dim styleId = "line_" & lineCount.ToString()

                WriteKmlLineStyle(writer, styleId, strokeColor, strokeWidth)

                writer.WriteStartElement("Placemark")
                writer.WriteElementString("name", SafeName(route.Name, "Track"))
                writer.WriteElementString("styleUrl", "#" & styleId)
                writer.WriteStartElement("LineString")
                ' A tessellate value of 1 asks viewers to drape the line along the ground.
                writer.WriteElementString("tessellate", "1")
                writer.WriteElementString("coordinates", PointsToKmlCoords(route.Points))
                writer.WriteEndElement()
                writer.WriteEndElement()
                lineCount += 1
            Next

            ' Polygons → Polygon placemarks
            For Each poly As GMapPolygon In overlay.Polygons
                If poly.Points.Count < 3 Then Continue For
                Dim strokeColor = If(poly.Stroke IsNot Nothing, poly.Stroke.Color, Color.Black)
                Dim strokeWidth = If(poly.Stroke IsNot Nothing, poly.Stroke.Width, 2.0F)
                ' Only a SolidBrush fill yields a colour. Any other brush, or no fill, leaves
                ' Transparent, which ToKmlColor writes with alpha 00.
                Dim fillColor As Color = System.Drawing.Color.Transparent
                If TypeOf poly.Fill Is SolidBrush Then
                    fillColor = DirectCast(poly.Fill, SolidBrush).Color
                End If
                ' Polygon ids keep their own count with the poly_ prefix, so they never clash with
                ' line_ ids.
                Dim styleId = "poly_" & polyCount.ToString()

                WriteKmlPolygonStyle(writer, styleId, strokeColor, strokeWidth, fillColor)

                ' KML requires the outer ring to be explicitly closed; GMap doesn't
                ' duplicate the first point, so close it ourselves.
                Dim coords As New List(Of PointLatLng)(poly.Points)
                ' Closes the ring only when needed: points A,B,C become A,B,C,A, while A,B,C,A
                ' stays unchanged. The copy leaves the overlay's polygon untouched.
                If coords(coords.Count - 1) <> coords(0) Then coords.Add(coords(0))

                writer.WriteStartElement("Placemark")
                writer.WriteElementString("name", SafeName(poly.Name, "Area"))
                writer.WriteElementString("styleUrl", "#" & styleId)
                writer.WriteStartElement("Polygon")
                writer.WriteElementString("tessellate", "1")
                writer.WriteStartElement("outerBoundaryIs")
                writer.WriteStartElement("LinearRing")
                writer.WriteElementString("coordinates", PointsToKmlCoords(coords))
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndElement()
                polyCount += 1
            Next

            writer.WriteEndElement() ' Document
            writer.WriteEndElement() ' kml
            writer.WriteEndDocument()
        End Using

        ' Passing True labels polygons plainly in the summary.
        Return BuildSummary("KML", wptCount, lineCount, polyCount, True)
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    ' Helpers
    ' ─────────────────────────────────────────────────────────────────────────

    ' Only markers whose tags start with one of these prefixes are exported
    ' as waypoints.
    Private Const GpxWptPrefix As String = "gpxwpt"
    Private Const KmzWptPrefix As String = "kmzwpt"
    Private Const GeoJsonWptPrefix As String = "geojsonwpt"

    ''' <summary>
    ''' A marker with no Tag is never a waypoint. Otherwise the Tag's string form must start with
    ''' one of the three prefixes, ignoring case, so "GPXWPT_12" matches.
    ''' </summary>
    Private Shared Function IsWaypointMarker(m As GMapMarker) As Boolean
        If m.Tag Is Nothing Then Return False
        Dim t = m.Tag.ToString()
        Return t.StartsWith(GpxWptPrefix, StringComparison.OrdinalIgnoreCase) OrElse
               t.StartsWith(KmzWptPrefix, StringComparison.OrdinalIgnoreCase) OrElse
               t.StartsWith(GeoJsonWptPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only names become the fallback, and other names are trimmed, so "
    ''' Camp " is written as "Camp".
    ''' </summary>
    Private Shared Function SafeName(value As String, fallback As String) As String
        Return If(String.IsNullOrWhiteSpace(value), fallback, value.Trim())
    End Function

    ''' <summary>
    ''' G10 in the invariant culture keeps up to ten significant digits with a dot separator. For
    ''' example, -122.12345678912 becomes "-122.1234568".
    ''' </summary>
    Private Shared Function FormatCoord(value As Double) As String
        Return value.ToString("G10", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Puts the arguments in longitude, latitude order with a zero altitude, e.g. lon 8.5, lat
    ''' 47.25 gives "8.5,47.25,0".
    ''' </summary>
    Private Shared Function KmlCoord(lon As Double, lat As Double) As String
        Return FormatCoord(lon) & "," & FormatCoord(lat) & ",0"
    End Function

    ''' <summary>
    ''' For example, opaque red (A=255, R=255, G=0, B=0) becomes "FF0000FF".
    ''' </summary>
    Private Shared Function ToKmlColor(c As Color) As String
        ' KML colors are aabbggrr (alpha, blue, green, red)
        Return String.Format("{0:X2}{1:X2}{2:X2}{3:X2}", c.A, c.B, c.G, c.R)
    End Function

    ''' <summary>
    ''' The space is added only once the builder already holds text, so there is no leading or
    ''' trailing separator. No points gives an empty string.
    ''' </summary>
    Private Shared Function PointsToKmlCoords(points As IEnumerable(Of PointLatLng)) As String
        Dim sb As New StringBuilder()
        For Each pt In points
            If sb.Length > 0 Then sb.Append(" ")
            sb.Append(KmlCoord(pt.Lng, pt.Lat))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes a Style with an id, which the route's Placemark, written right after it, references
    ''' through styleUrl.
    ''' </summary>
    Private Shared Sub WriteKmlLineStyle(writer As XmlWriter,
                                          styleId As String,
                                          color As Color,
                                          width As Single)
        writer.WriteStartElement("Style")
        writer.WriteAttributeString("id", styleId)
        writer.WriteStartElement("LineStyle")
        writer.WriteElementString("color", ToKmlColor(color))
        writer.WriteElementString("width", width.ToString("G4", CultureInfo.InvariantCulture))
        writer.WriteEndElement() ' LineStyle
        writer.WriteEndElement() ' Style
    End Sub

    ''' <summary>
    ''' Like WriteKmlLineStyle, but it adds a PolyStyle with the fill colour, so the outline and the
    ''' fill are styled separately.
    ''' </summary>
    Private Shared Sub WriteKmlPolygonStyle(writer As XmlWriter,
                                             styleId As String,
                                             strokeColor As Color,
                                             strokeWidth As Single,
                                             fillColor As Color)
        writer.WriteStartElement("Style")
        writer.WriteAttributeString("id", styleId)
        writer.WriteStartElement("LineStyle")
        writer.WriteElementString("color", ToKmlColor(strokeColor))
        writer.WriteElementString("width", strokeWidth.ToString("G4", CultureInfo.InvariantCulture))
        writer.WriteEndElement() ' LineStyle
        writer.WriteStartElement("PolyStyle")
        writer.WriteElementString("color", ToKmlColor(fillColor))
        writer.WriteEndElement() ' PolyStyle
        writer.WriteEndElement() ' Style
    End Sub

    Private Shared Function BuildSummary(format As String,
                                          wptCount As Integer,
                                          lineCount As Integer,
                                          polyCount As Integer,
                                          isKml As Boolean) As String
        ' When all three counts are zero, a fixed two-line message replaces the per-kind list.
        If wptCount = 0 AndAlso lineCount = 0 AndAlso polyCount = 0 Then
            Return format & " export complete:" & ControlChars.CrLf &
                   "  Nothing to export — the overlay is empty."
        End If
        Dim sb As New StringBuilder()
        sb.AppendLine(format & " export complete:")
        ' Kinds with a zero count are left out. For example, 3 waypoints and 1 polygon in GPX give
        ' a header line, a waypoint line and a closed-tracks line.
        If wptCount > 0 Then sb.AppendLine("  Waypoints: " & wptCount.ToString())
        If lineCount > 0 Then sb.AppendLine("  Tracks/routes: " & lineCount.ToString())
        If polyCount > 0 Then
            If isKml Then
                sb.AppendLine("  Polygons: " & polyCount.ToString())
            Else
                sb.AppendLine("  Polygons (exported as closed tracks): " & polyCount.ToString())
            End If
        End If
        ' TrimEnd drops the line break left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

End Class
