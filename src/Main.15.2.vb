Imports System.Deployment.Application
Imports System.Diagnostics.Eventing
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.ObjectModel
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub ProcessGeoJsonGeometry(geometry As JObject, name As String, props As JObject,
                                   counters As GeoJsonImportCounters,
                                   Optional importStyle As TrackImportStyle = Nothing)
        ' ---- null guard -----------------------------------------------
        If geometry Is Nothing Then
            ' A missing geometry counts as one skipped item.
            counters.Skipped += 1 : Exit Sub
        End If

        ' ---- resolve geometry type directly from JSON -----------------
        Dim geomType As String = GeoJsonTypeOf(geometry)
        If String.IsNullOrEmpty(geomType) Then
            counters.Skipped += 1 : Exit Sub
        End If

        ' ---- style: import-level defaults, overridden by properties --
        ' importStyle carries the per-file colour/width.  When it is Nothing
        ' the global Settings values are used.
        Dim gjColor As Color = If(importStyle IsNot Nothing _
                              , importStyle.Color _
                              , My.Settings.mapGPXTrackColor)
        ' Opacity settings are percentages, so 2.55 scales 0–100 to 0–255 (40 gives 102). The
        ' clamp keeps out-of-range settings from making Color.FromArgb throw.
        Dim gjAlpha As Integer = Math.Min(255, Math.Max(0,
                          CInt(If(importStyle IsNot Nothing _
                              , importStyle.Opacity _
                              , CDbl(My.Settings.mapGPXTrackOpacity)) * 2.55)))
        Dim gjWidth As Single = If(importStyle IsNot Nothing _
                               , importStyle.Width _
                               , CSng(My.Settings.mapGPXTrackWidth))
        ' Fill colour follows the same chain: import style > Settings.
        ' Fill opacity comes from Settings.
        Dim gjFillColor As Color = If(importStyle IsNot Nothing _
                                , importStyle.Color _
                                , My.Settings.mapGPXTrackColor)
        ' Fill opacity never comes from importStyle, only from Settings or a "fill-opacity"
        ' property.
        Dim gjFillAlpha As Integer = Math.Min(255, Math.Max(0,
                          CInt(CDbl(My.Settings.mapFillInOpacity) * 2.55)))

        ' ---- simplestyle-spec overrides from feature properties -------
        ' These take highest priority; markers (points) do not use them.
        If props IsNot Nothing Then
            Dim rawStroke As String = GeoJsonPropString(props, "stroke")
            If Not String.IsNullOrEmpty(rawStroke) Then
                Dim parsed As Color = ParseSimplestyleColor(rawStroke)
                ' Color.Empty signals a failed parse. A parsed black ("#000000") is not Empty, so
                ' it still overrides.
                If Not parsed.IsEmpty Then gjColor = parsed
            End If

            ' The -1 default means "property absent". It lets an explicit 0 still override the
            ' import style.
            Dim rawStrokeOp As Double = GeoJsonPropDouble(props, "stroke-opacity", -1)
            If rawStrokeOp >= 0 Then
                ' Simplestyle opacities run from 0 to 1, so the factor is 255 here (0.5 gives 128
                ' after CInt rounding). A value of 0 is valid and makes the line fully
                ' transparent.
                gjAlpha = Math.Min(255, Math.Max(0, CInt(rawStrokeOp * 255)))
            End If

            Dim rawStrokeWidth As Double = GeoJsonPropDouble(props, "stroke-width", -1)
            ' Zero or negative widths are ignored, and the import or Settings width stays in
            ' force.
            If rawStrokeWidth > 0 Then
                gjWidth = CSng(rawStrokeWidth)
            End If

            Dim rawFill As String = GeoJsonPropString(props, "fill")
            If Not String.IsNullOrEmpty(rawFill) Then
                Dim parsedFill As Color = ParseSimplestyleColor(rawFill)
                If Not parsedFill.IsEmpty Then gjFillColor = parsedFill
            End If

            Dim rawFillOp As Double = GeoJsonPropDouble(props, "fill-opacity", -1)
            If rawFillOp >= 0 Then
                gjFillAlpha = Math.Min(255, Math.Max(0, CInt(rawFillOp * 255)))
            End If
        End If

        ' ---- build and add the map items ------------------------------
        Select Case geomType.ToLowerInvariant()

            ' Type names are matched after lowercasing, so "Point" and "POINT" are treated alike.
            Case "point"
                Dim coords As JArray = GeoJsonCoordsArray(geometry)
                Dim loc As PointLatLng? = ParseGeoJsonPoint(coords)
                If loc.HasValue Then
                    AddGeoJsonMarker(loc.Value, name) : counters.Markers += 1
                Else : counters.Skipped += 1 : End If

            Case "multipoint"
                Dim coordsArray As JArray = GeoJsonCoordsArray(geometry)
                If coordsArray IsNot Nothing Then
                    Dim ptIdx As Integer = 0
                    For Each ptToken As JToken In coordsArray
                        Dim loc As PointLatLng? =
                        ParseGeoJsonPoint(TryCast(ptToken, JArray))
                        If loc.HasValue Then
                            ' The first part keeps the plain name and later parts get " (2)", "
                            ' (3)" and so on. The index also advances for invalid points, so
                            ' suffixes follow array position (a bad second point leaves "name" and
                            ' "name (3)").
                            Dim ptName As String = If(ptIdx = 0,
                                                  name,
                                                  name & " (" &
                                                  CStr(ptIdx + 1) & ")")
                            AddGeoJsonMarker(loc.Value, ptName) : counters.Markers += 1
                        Else : counters.Skipped += 1 : End If
                        ptIdx += 1
                    Next
                Else : counters.Skipped += 1 : End If

            Case "linestring"
                Dim lsCoordsArray As JArray = GeoJsonCoordsArray(geometry)
                If AddGeoJsonPolyline(lsCoordsArray, name,
                                  gjColor, gjAlpha, gjWidth) Then
                    counters.Lines += 1
                Else : counters.Skipped += 1 : End If

            Case "multilinestring"
                Dim mlsCoords As JArray = GeoJsonCoordsArray(geometry)
                If mlsCoords IsNot Nothing Then
                    Dim lsIdx As Integer = 0
                    For Each lineToken As JToken In mlsCoords
                        Dim lineName As String = If(lsIdx = 0,
                                                name,
                                                name & " (" &
                                                CStr(lsIdx + 1) & ")")
                        If AddGeoJsonPolyline(TryCast(lineToken, JArray),
                                          lineName, gjColor, gjAlpha, gjWidth) Then
                            counters.Lines += 1
                        Else : counters.Skipped += 1 : End If
                        lsIdx += 1
                    Next
                Else : counters.Skipped += 1 : End If

            Case "polygon"
                Dim polyCoords As JArray = GeoJsonCoordsArray(geometry)
                If AddGeoJsonPolygon(polyCoords, name,
                                 gjColor, gjAlpha, gjWidth,
                                 gjFillColor, gjFillAlpha) Then
                    counters.Polygons += 1
                Else : counters.Skipped += 1 : End If

            Case "multipolygon"
                Dim mpCoords As JArray = GeoJsonCoordsArray(geometry)
                If mpCoords IsNot Nothing Then
                    Dim mpIdx As Integer = 0
                    ' Each element is one polygon's ring array, and only its outer ring is drawn.
                    For Each ringToken As JToken In mpCoords
                        Dim ringName As String = If(mpIdx = 0,
                                                name,
                                                name & " (" &
                                                CStr(mpIdx + 1) & ")")
                        If AddGeoJsonPolygon(TryCast(ringToken, JArray),
                                         ringName,
                                         gjColor, gjAlpha, gjWidth,
                                         gjFillColor, gjFillAlpha) Then
                            counters.Polygons += 1
                        Else : counters.Skipped += 1 : End If
                        mpIdx += 1
                    Next
                Else : counters.Skipped += 1 : End If

            Case "geometrycollection"
                Dim subs As JToken = geometry("geometries")
                If subs IsNot Nothing AndAlso subs.Type = JTokenType.Array Then
                    Dim gcIdx As Integer = 0
                    For Each subToken As JToken In CType(subs, JArray)
                        ' Non-object entries are skipped before gcIdx advances, so they do not
                        ' take up a name suffix.
                        If subToken.Type <> JTokenType.Object Then
                            counters.Skipped += 1 : Continue For
                        End If
                        Dim subName As String = If(gcIdx = 0,
                                               name,
                                               name & " (" &
                                               CStr(gcIdx + 1) & ")")
                        ' The same props and counters are passed down. Nested collections
                        ' therefore inherit the style overrides, add to the same totals, and get
                        ' stacked suffixes such as "name (2) (3)".
                        ProcessGeoJsonGeometry(
                        CType(subToken, JObject), subName,
                        props, counters, importStyle)
                        gcIdx += 1
                    Next
                Else : counters.Skipped += 1 : End If

            Case Else
                Log("!!GeoJSON import: unrecognised geometry type '" &
                geomType & "' — skipped")
                counters.Skipped += 1

        End Select
    End Sub

    ''' <summary>
    ''' Adds a single GeoJSON point as a named map marker.
    ''' </summary>
    Private Sub AddGeoJsonMarker(location As PointLatLng, name As String)
        Dim marker As New MapIcon(location, "*", "*", name, 0.0, False)

        Using f8 As New Font("Arial", 10, FontStyle.Regular)
            ' The clone outlives the Using block, so the marker keeps a font that is not disposed
            ' here.
            marker.ToolTip.Font = CType(f8.Clone(), Font)
        End Using

        marker.ToolTipMode = My.Settings.mapGPXWaypointText
        ' The counter is Shared and not reset here, so tags stay distinct across imports in one
        ' session.
        marker.Tag = "geojsonwpt" & _GPXwaypointCounter.ToString
        _GPXwaypointCounter += 1

        marker.TooltipStyle = TooltipStyle.Rounded
        marker.TooltipCornerRadius = 0.0F
        marker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
        ' The opacity setting is a percentage, turned here into 0–1 (80 gives 0.8).
        marker.TooltipBackOpacity = CSng(My.Settings.mapTooltipOpacity / 100.0)
        marker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
        marker.TooltipBorderOpacity = CSng(My.Settings.mapTooltipOpacity / 100.0)
        marker.TooltipBorderWidth = 1.0F
        marker.TooltipTextColor = My.Settings.mapTooltipFontColor

        marker.ToolTipMode = My.Settings.mapGPXWaypointText
        marker.TooltipLeaderLine = True
        marker.TooltipLeaderLineWidth = 1.0F
        ' The offset is half the icon size, which puts the anchor at the icon centre (a 24-pixel
        ' icon gives (12, 12)).
        marker.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
        marker.ToolTip.Format.LineAlignment = StringAlignment.Center
        marker.ToolTip.Format.Alignment = StringAlignment.Center
        marker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
        marker.TooltipMaxWidth = 0
        marker.TooltipPaddingH = 3
        marker.TooltipPaddingV = 3

        routesOverlay.Markers.Add(marker)
    End Sub
    ''' <summary>
    ''' Adds a GeoJSON LineString to the routes overlay.
    ''' </summary>
    Private Function AddGeoJsonPolyline(coordsArray As JArray,
                                    name As String,
                                    lineColor As Color,
                                    lineAlpha As Integer,
                                    lineWidth As Single) As Boolean

        Dim locs As List(Of PointLatLng) = ParseGeoJsonRing(coordsArray)
        ' Invalid positions are dropped silently. A line still draws if at least two of its points
        ' parse.
        If locs.Count < 2 Then Return False

        Dim gr As New GMapRoute(locs, name)
        gr.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor), lineWidth)
        gr.IsHitTestVisible = True
        routesOverlay.Routes.Add(gr)
        Return True
    End Function

    ''' <summary>
    ''' Adds a GeoJSON Polygon to the routes overlay.
    ''' Only the outer ring (index 0) is rendered.
    ''' </summary>
    Private Function AddGeoJsonPolygon(ringsArray As JArray,
                                   name As String,
                                   lineColor As Color,
                                   lineAlpha As Integer,
                                   lineWidth As Single,
                                   fillColor As Color,
                                   fillAlpha As Integer) As Boolean

        If ringsArray Is Nothing OrElse ringsArray.Count = 0 Then Return False

        ' Outer ring is always coordinates[0]
        Dim outerToken As JToken = ringsArray(0)
        ' A non-array first ring becomes Nothing, which parses to an empty list and is rejected
        ' below.
        Dim outerRing As JArray = TryCast(outerToken, JArray)
        Dim locs As List(Of PointLatLng) = ParseGeoJsonRing(outerRing)
        ' A closed ring repeats its first point, so [a, b, a] passes this check with only two
        ' distinct points.
        If locs.Count < 3 Then Return False

        Dim gp As New GMapPolygon(locs, name)
        gp.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor), lineWidth)
        gp.Fill = New SolidBrush(Color.FromArgb(fillAlpha, fillColor))
        gp.IsHitTestVisible = True
        routesOverlay.Polygons.Add(gp)
        Return True
    End Function

    ''' <summary>
    ''' Parses a GeoJSON coordinate pair ([ lon, lat ]) into a PointLatLng.
    ''' WARNING: GeoJSON order is [longitude, latitude] — the opposite of
    ''' the usual latitude/longitude order.
    ''' Returns Nothing on any parse error or out-of-range value.
    ''' </summary>
    Private Function ParseGeoJsonPoint(posArray As JArray) As PointLatLng?
        ' Extra elements such as altitude are ignored; only the first two are read.
        If posArray Is Nothing OrElse posArray.Count < 2 Then Return Nothing
        Try
            Dim lon As Double = CDbl(posArray(0))
            Dim lat As Double = CDbl(posArray(1))

            ' The bounds are inclusive, so ±90 and ±180 are accepted.
            If lat < -90 OrElse lat > 90 OrElse
            lon < -180 OrElse lon > 180 Then
                Log("!!GeoJSON import: coordinate out of range — " &
                "lat=" & lat & " lon=" & lon & " skipped")
                Return Nothing
            End If

            Return New PointLatLng(lat, lon)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a GeoJSON coordinate ring (array of [lon,lat] pairs) into a
    ''' List(Of PointLatLng).  Used for LineString and Polygon outer rings.
    ''' </summary>
    Private Function ParseGeoJsonRing(coordsArray As JArray) As List(Of PointLatLng)
        Dim result As New List(Of PointLatLng)
        If coordsArray Is Nothing Then Return result
        For Each posToken As JToken In coordsArray
            Dim pt As PointLatLng? =
        ParseGeoJsonPoint(TryCast(posToken, JArray))
            If pt.HasValue Then result.Add(pt.Value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the geometry type string directly from the JSON object.
    ''' </summary>
    Private Function GeoJsonTypeOf(obj As JObject) As String
        If obj Is Nothing Then Return String.Empty
        Dim tToken As JToken = obj("type")
        If tToken Is Nothing OrElse tToken.Type <> JTokenType.String Then
            Return String.Empty
        End If
        ' Surrounding spaces are trimmed, and case is left for the caller to normalise.
        Return tToken.Value(Of String)().Trim()
    End Function

    ''' <summary>
    ''' Returns the "coordinates" JArray from a geometry object, or Nothing.
    ''' </summary>
    Private Function GeoJsonCoordsArray(geometry As JObject) As JArray
        Dim coordsToken As JToken = geometry("coordinates")
        If coordsToken Is Nothing OrElse
        coordsToken.Type <> JTokenType.Array Then Return Nothing
        Return CType(coordsToken, JArray)
    End Function

    ''' <summary>
    ''' Tries a priority list of common name fields and returns the first
    ''' non-empty string found.  Falls back to "Feature " & index.
    ''' </summary>
    Private Function ExtractGeoJsonName(props As JObject,
                                    featureIndex As Integer) As String
        If props IsNot Nothing Then
            ' priority order covers the most common GeoJSON name fields
            For Each key As String In {
            "name", "NAME", "title", "label", "description",
            "Name", "Title", "LABEL", "id", "ID", "fid"}
                Dim raw As String = GeoJsonPropString(props, key)
                ' Whitespace-only values are passed over, and the returned name is trimmed.
                If Not String.IsNullOrWhiteSpace(raw) Then Return raw.Trim()
            Next
        End If
        ' Without a usable property the name is e.g. "Feature 5".
        Return "Feature " & featureIndex.ToString()
    End Function

    ''' <summary>
    ''' Reads a string property from a JObject, returning String.Empty 
    ''' on any error or missing key.
    ''' </summary>
    Private Function GeoJsonPropString(props As JObject, key As String) As String
        If props Is Nothing Then Return String.Empty
        Dim tok As JToken = props(key)
        If tok Is Nothing Then Return String.Empty
        Try
            ' Scalar values come back as text. An object or array value ends in the Catch and
            ' yields an empty string.
            Return tok.Value(Of String)()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads a double property from a JObject, returning defaultValue on error.
    ''' </summary>
    Private Function GeoJsonPropDouble(props As JObject,
                                   key As String,
                                   defaultValue As Double) As Double
        If props Is Nothing Then Return defaultValue
        Dim tok As JToken = props(key)
        If tok Is Nothing Then Return defaultValue
        Try
            Return tok.Value(Of Double)()
        Catch
            ' some writers encode numbers as strings
            Dim d As Double
            ' InvariantCulture makes "0.5" parse the same on systems whose decimal separator is a
            ' comma.
            If Double.TryParse(tok.ToString(), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, d) Then
                Return d
            End If
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a CSS hex colour string as used by the simplestyle-spec:
    ''' "#RRGGBB" or shorthand "#RGB".
    ''' Returns Color.Empty on any parse failure so callers can detect it.
    ''' </summary>
    Private Function ParseSimplestyleColor(colorStr As String) As Color
        If String.IsNullOrWhiteSpace(colorStr) Then Return Color.Empty
        ' strip leading '#'
        Dim hex As String = colorStr.Trim().TrimStart("#"c)
        Try
            If hex.Length = 6 Then
                ' The colour is fully opaque; callers apply their own alpha through
                ' Color.FromArgb.
                Return Color.FromArgb(
                Convert.ToInt32(hex.Substring(0, 2), 16),
                Convert.ToInt32(hex.Substring(2, 2), 16),
                Convert.ToInt32(hex.Substring(4, 2), 16))
            ElseIf hex.Length = 3 Then
                ' e.g. "#f00" -> R=ff G=00 B=00
                Return Color.FromArgb(
                Convert.ToInt32(CStr(hex(0)) & CStr(hex(0)), 16),
                Convert.ToInt32(CStr(hex(1)) & CStr(hex(1)), 16),
                Convert.ToInt32(CStr(hex(2)) & CStr(hex(2)), 16))
            End If
        Catch
            ' fall through to return Color.Empty
        End Try
        Return Color.Empty
    End Function

    Private Sub AddAPRSObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddAPRSObjectToolStripMenuItem.Click

        ' The same dialog instance is shown each time, so fields from the previous object are
        ' cleared first.
        With ObjectEdit
            .TextBox1.Text = ""
            .TextBox2.Text = ""
            .TextBox3.Text = ""
            .TextBox6.Text = ""
        End With
        ' The new object is placed at the shared mouse coordinates, not at the menu's screen
        ' position.
        ObjectEdit.objectLocation = New PointLatLng(_mouseLatitude, _mouseLongitude)
        ObjectEdit.Location = ContextMenuStrip3.Bounds.Location
        ObjectEdit.ShowDialog()

        Log("AddAPRSObjectToolStripMenuItem_Clic: Added object")
    End Sub

    ' ---------------------------------------------------------------------------
    ' Address search — opens the modal AddressSearchForm.
    ' ---------------------------------------------------------------------------
    Private Sub AddressSearchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddressSearchToolStripMenuItem.Click
        ' Using disposes the form once the modal dialog closes.
        Using frm As New AddressSearchForm(MapControl1)
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Timer4_Tick(sender As Object, e As EventArgs) Handles Timer4.Tick
        Dim tmpProvider As GMapProvider = MapControl1.MapProvider
        Try
            ' Switching to the empty provider and back makes the control treat the provider as
            ' changed and redraw. Exceptions are swallowed so the timer keeps running.
            MapControl1.MapProvider = GMapProviders.EmptyProvider
            MapControl1.MapProvider = tmpProvider
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EditAPRSObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditAPRSObjectToolStripMenuItem.Click
        ' contextMenuMarker must already be set; a Nothing marker throws here.
        Log("EditAPRSObjectToolStripMenuItem_Click: Edit APRS object " & contextMenuMarker.ToolTipText)
        ' The marker's tooltip text is taken as the object name.
        ObjectEdit.TextBox1.Text = contextMenuMarker.ToolTipText
        ObjectEdit.objectLocation = contextMenuMarker.Position
        ObjectEdit.Location = ContextMenuStrip4.Bounds.Location
        ObjectEdit.ShowDialog()
    End Sub

    ''' <summary>
    ''' Sends an APRS object with a status of '*' (active) to the destinations
    ''' the object is established on, minus any switched off for object sending.
    ''' Does NOT check the object's send-at/send-to schedule: manual and
    ''' 'ad hoc' sends bypass the schedule.
    ''' </summary>
    Public Sub SendObjectBeacon(obj As APRSObject)
        SendObjectReport(obj, "*", GetObjectDestinations(obj), NameOf(SendObjectBeacon))
    End Sub

    ''' <summary>
    ''' Sends a 'kill' (remove) transmission for obj to the object's own
    ''' recorded send-at/send-to destinations, minus any switched off for
    ''' object sending.
    ''' </summary>
    Public Sub SendObjectRemoveBeacon(obj As APRSObject)
        SendObjectRemoveBeacon(obj, GetObjectDestinations(obj))
    End Sub

    ''' <summary>
    ''' As above, but takes an explicit destination list.  An object report
    ''' with a status of '_' (removal) goes to the supplied destinations,
    ''' minus any currently switched off.
    ''' </summary>
    Public Sub SendObjectRemoveBeacon(obj As APRSObject, destinations As IEnumerable(Of BeaconDestination))
        SendObjectReport(obj, "_", destinations, NameOf(SendObjectRemoveBeacon))
    End Sub

    ''' <summary>
    ''' Reports whether or not object sending is currently switched on
    ''' for the passed destination.
    ''' </summary>
    Friend Shared Function IsObjectSendingSwitchedOn(destination As BeaconDestination) As Boolean
        ' The APRS-IS switch is held directly. Radio destinations load their settings on every
        ' call.
        If destination = BeaconDestination.AprsIs Then
            Return TncSettings.AprsIsSendObjects
        Else
            Return TncSettings.Load(destination).SendObjectsEnabled
        End If
    End Function

    ''' <summary>
    ''' Returns the destinations an object is currently established on,
    ''' according to its send-at/send-to flags.
    ''' </summary>
    Friend Shared Function GetObjectDestinations(obj As APRSObject) As List(Of BeaconDestination)
        Dim destinations As New List(Of BeaconDestination)
        If obj Is Nothing Then Return destinations

        ' The order added here is the order in which destinations are transmitted.
        If obj.isSentOnTnc1 Then destinations.Add(BeaconDestination.Tnc1)
        If obj.isSentOnTnc2 Then destinations.Add(BeaconDestination.Tnc2)
        If obj.isSentToAprsIs Then destinations.Add(BeaconDestination.AprsIs)

        Return destinations
    End Function

    ''' <summary>
    ''' Builds an object report packet and transmits it to the supplied
    ''' destinations, once per destination, minus any currently switched off
    ''' from sending any objects.  status "*" is an active object, "_" a
    ''' removal/kill.  Does NOT check the object's send-at/send-to schedule:
    ''' manual / ad hoc sends bypass the schedule.
    ''' </summary>
    Private Sub SendObjectReport(obj As APRSObject, status As String, destinations As IEnumerable(Of BeaconDestination), caller As String)
        Try
            ' Nothing is logged when obj or destinations is Nothing.
            If obj Is Nothing OrElse destinations Is Nothing Then Exit Try
            ' No packet is sent while the own position or callsign is unset. A position exactly on
            ' the equator or prime meridian also counts as unset here. This exit writes no log
            ' entry.
            If _myLatitude = 0 OrElse _myLongitude = 0 OrElse My.Settings.aprsMyCallsign = "NØCALL" Then Exit Try

            ' Honour the object-sending switches: no object packet goes to a
            ' destination that is currently switched off.
            Dim enabledDestinations As List(Of BeaconDestination) =
                (From destination In destinations
                 Where IsObjectSendingSwitchedOn(destination)).ToList()

            If enabledDestinations.Count = 0 Then
                Log(caller & ": object " & obj.objectName & " has no destinations (or objects are switched off for them), nothing sent")
                Exit Try
            End If

            ' The field is built once, so every destination receives the same timestamp.
            Dim objectInfoField As String = BuildObjectInfoField(obj, status)

            Log(caller & ": packet " & objectInfoField & " to " & String.Join(", ", enabledDestinations.Select(Function(destination) BeaconDestinationName(destination))))

            Dim encodedPosition As New EncodedPosition(Nothing, objectInfoField)
            ' Any exception from one destination jumps to the Catch, so the remaining destinations
            ' in the list are not sent.
            For Each destination In enabledDestinations
                SendBeaconToDestination(destination, encodedPosition)
            Next
        Catch ex As Exception
            Log("!!Error in " & caller & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an APRS object information field, given the passed object and
    ''' status symbol.
    ''' </summary>
    Private Function BuildObjectInfoField(obj As APRSObject, status As String) As String
        ' Commas become dots so the packet uses a dot whatever the culture's decimal separator is.
        Dim lat As String = functions.convertDegreesToLORAN(obj.latitude, 0).Replace(",", ".")
        Dim lng As String = functions.convertDegreesToLORAN(obj.longitude, 1).Replace(",", ".")

        Dim currentDateTimeUTC As DateTime = DateTime.UtcNow
        ' The timestamp is day, hour and minute in UTC, e.g. day 5 at 09:07 gives "050907z".
        Dim timestamp As String = $"{currentDateTimeUTC.Day:00}{currentDateTimeUTC.Hour:00}{currentDateTimeUTC.Minute:00}z"

        ' The object name is padded to nine characters ("WX" becomes "WX" plus seven spaces).
        ' PadRight never shortens, so a longer name is kept whole and shifts every later field.
        Dim objectInfoField As String = ";" & obj.objectName.PadRight(9) & status & timestamp & lat & obj.symboltable & lng & obj.symbolID & obj.comment
        Return objectInfoField
    End Function

End Class
