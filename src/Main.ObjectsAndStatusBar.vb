Imports System.Globalization
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    'Required by the Windows Form Designer

    ''' <summary>
    ''' Puts one imported GeoJSON point on the map as a MapIcon, styles its tooltip from the user's
    ''' settings, and hands it to GisImportRegistry.
    ''' </summary>
    Private Sub AddGeoJsonMarker(location As PointLatLng, name As String)
        Dim newMarker = New MapIcon(location, "*", "*", name, 0, False)
        ' The Using block disposes markerFont on exit, so the tooltip gets a clone that lives on
        ' after the original is gone.
        Using markerFont As New Font("Arial", 10, FontStyle.Regular)
            newMarker.ToolTip.Font = DirectCast(markerFont.Clone(), Font)
        End Using
        newMarker.ToolTipMode = CType(My.Settings.mapGPXWaypointText, MarkerTooltipMode)
        ' Tag is "geojsonwpt" plus the counter, so the first waypoint gets "geojsonwpt0" and the
        ' counter then moves to 1.
        newMarker.Tag = "geojsonwpt" & _GPXwaypointCounter.ToString()
        _GPXwaypointCounter += 1
        newMarker.TooltipStyle = TooltipStyle.Rounded
        newMarker.TooltipCornerRadius = 0
        newMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
        ' The setting is a percentage, scaled to 0 to 1 here; for example 80 becomes 0.8.
        newMarker.TooltipBackOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
        newMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
        newMarker.TooltipBorderOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
        newMarker.TooltipBorderWidth = 1
        newMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
        newMarker.ToolTipMode = CType(My.Settings.mapToolTipMode, MarkerTooltipMode)
        newMarker.TooltipLeaderLine = True
        newMarker.TooltipLeaderLineWidth = 1
        ' Anchors the leader line at the icon's centre; an icon size of 32 gives an offset of (16,
        ' 16).
        newMarker.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2))
        newMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
        newMarker.ToolTip.Format.Alignment = StringAlignment.Center
        ' Clone gives the marker its own Font object rather than the one GetTooltipFont returns.
        newMarker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
        newMarker.TooltipMaxWidth = 0
        newMarker.TooltipPaddingH = 3
        newMarker.TooltipPaddingV = 3
        ' Track for GIS-manager visibility toggling.
        GisImportRegistry.AddWaypoint(newMarker)
    End Sub

    ''' <summary>
    ''' Add a polyline (GeoJSON LineString) to the map. Registers with the GIS manager.
    ''' Returns False if coordsArray has fewer than 2 valid points.
    ''' </summary>
    Private Function AddGeoJsonPolyline(coordsArray As JArray, name As String,
                                        lineColor As Color, lineAlpha As Integer, lineWidth As Single) As Boolean
        ' Invalid positions are dropped while parsing, so the two-point check counts only the
        ' survivors; three positions with one out of range still leave two and the line is drawn.
        Dim coords As List(Of PointLatLng) = ParseGeoJsonRing(coordsArray)
        If coords.Count < 2 Then Return False
        ' Color.FromArgb(lineAlpha, lineColor) swaps in the given alpha, which must be 0 to 255 or
        ' FromArgb throws; IsHitTestVisible lets the route take mouse hits.
        GisImportRegistry.AddRoute(New GMapRoute(coords, name) With {
            .Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth},
            .IsHitTestVisible = True
        })
        Return True
    End Function

    ''' <summary>
    ''' Add a polygon (GeoJSON Polygon — uses only the first ring) to the map. Registers with the GIS manager.
    ''' Returns False if the outer ring has fewer than 3 valid points.
    ''' </summary>
    Private Function AddGeoJsonPolygon(ringsArray As JArray, name As String,
                                       lineColor As Color, lineAlpha As Integer, lineWidth As Single,
                                       fillColor As Color, fillAlpha As Integer) As Boolean
        ' Only ring 0, the outer boundary, is used; any hole rings after it are ignored.
        If ringsArray Is Nothing OrElse ringsArray.Count = 0 Then Return False
        ' TryCast gives Nothing when ring 0 is not an array, and ParseGeoJsonRing then returns an
        ' empty list, so the polygon is rejected.
        Dim outerArray As JArray = TryCast(ringsArray(0), JArray)
        Dim coords As List(Of PointLatLng) = ParseGeoJsonRing(outerArray)
        ' Fewer than three valid points cannot enclose an area, so nothing is added and the caller
        ' sees False.
        If coords.Count < 3 Then Return False
        GisImportRegistry.AddPolygon(New GMapPolygon(coords, name) With {
            .Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth},
            .Fill = New SolidBrush(Color.FromArgb(fillAlpha, fillColor)),
            .IsHitTestVisible = True
        })
        Return True
    End Function

    ''' <summary>
    ''' Parse one GeoJSON [lon, lat] position array into a PointLatLng.
    ''' Returns Nothing if the array is null, too short, or produces coordinates outside valid range.
    ''' </summary>
    Private Function ParseGeoJsonPoint(posArray As JArray) As PointLatLng?
        ' GeoJSON positions are [longitude, latitude, optional altitude]; elements after the
        ' second are ignored.
        If posArray Is Nothing OrElse posArray.Count < 2 Then Return Nothing
        ' CDbl on a token that is not numeric throws, and the Catch turns that into Nothing, so
        ' one bad position never ends the whole import.
        Try
            Dim lon As Double = CDbl(posArray(0))
            Dim lat As Double = CDbl(posArray(1))
            ' For example [181, 10] fails the longitude check, is logged and skipped.
            If lat < -90 OrElse lat > 90 OrElse lon < -180 OrElse lon > 180 Then
                functions.Log("!!GeoJSON import: coordinate out of range — lat=" & CStr(lat) & " lon=" & CStr(lon) & " skipped")
                Return Nothing
            End If
            ' The order is swapped here because PointLatLng takes latitude first.
            Return New PointLatLng(lat, lon)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parse a GeoJSON coordinates array (list of [lon, lat] pairs) into a List(Of PointLatLng).
    ''' </summary>
    Private Function ParseGeoJsonRing(coordsArray As JArray) As List(Of PointLatLng)
        ' Always returns a list, empty when the input is Nothing, and never Nothing itself.
        Dim points As New List(Of PointLatLng)
        If coordsArray Is Nothing Then Return points
        For Each posToken As JToken In coordsArray
            ' A token that is not an array becomes Nothing through TryCast and is skipped like any
            ' other invalid position.
            Dim pt As PointLatLng? = ParseGeoJsonPoint(TryCast(posToken, JArray))
            If pt.HasValue Then points.Add(pt.Value)
        Next
        Return points
    End Function

    ''' <summary>Returns the "type" string of a GeoJSON object (Feature, FeatureCollection, Point, etc.).</summary>
    Private Function GeoJsonTypeOf(obj As JObject) As String
        If obj Is Nothing Then Return String.Empty
        Dim t As JToken = obj("type")
        ' A missing or non-string "type" gives String.Empty, so callers can compare the result
        ' without a null check.
        If t Is Nothing OrElse t.Type <> JTokenType.String Then Return String.Empty
        Return CStr(t.Value(Of String)()).Trim()
    End Function

    ''' <summary>Returns the coordinates array from a GeoJSON geometry object.</summary>
    Private Function GeoJsonCoordsArray(geometry As JObject) As JArray
        ' geometry must not be Nothing, since indexing it has no guard here; a missing or
        ' non-array "coordinates" gives Nothing.
        Dim coordsToken As JToken = geometry("coordinates")
        If coordsToken Is Nothing OrElse coordsToken.Type <> JTokenType.Array Then Return Nothing
        Return DirectCast(coordsToken, JArray)
    End Function

    ''' <summary>
    ''' Extracts the best display name from a GeoJSON properties object.
    ''' Tries common key names before falling back to "Feature N".
    ''' </summary>
    Private Function ExtractGeoJsonName(props As JObject, featureIndex As Integer) As String
        ' Keys are tried in this fixed order and the first non-blank value wins; with "NAME"
        ' holding only spaces and "title" holding "Park", the result is "Park".
        If props IsNot Nothing Then
            Dim keys() As String = {"name", "NAME", "title", "label", "description",
                                    "Name", "Title", "LABEL", "id", "ID", "fid"}
            For Each k In keys
                Dim v As String = GeoJsonPropString(props, k)
                If Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
            Next
        End If
        ' With no usable key, index 4 gives "Feature 4".
        Return "Feature " & featureIndex.ToString()
    End Function

    ''' <summary>Returns the string value of a GeoJSON properties key, or String.Empty if absent.</summary>
    Private Function GeoJsonPropString(props As JObject, key As String) As String
        If props Is Nothing Then Return String.Empty
        Dim t As JToken = props(key)
        If t Is Nothing Then Return String.Empty
        ' A numeric value comes back as its text; an object or array value makes the conversion
        ' throw, which gives String.Empty.
        Try
            Return CStr(t.Value(Of String)())
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>Returns the double value of a GeoJSON properties key, or defaultValue if absent/invalid.</summary>
    Private Function GeoJsonPropDouble(props As JObject, key As String, defaultValue As Double) As Double
        If props Is Nothing Then Return defaultValue
        Dim t As JToken = props(key)
        If t Is Nothing Then Return defaultValue
        ' A token Json.NET cannot turn into a Double directly is retried below as text.
        Try
            Return t.Value(Of Double)()
        Catch
            Dim d As Double
            ' Parsing with the invariant culture reads "2.5" as 2.5 whatever the system's decimal
            ' separator.
            If Double.TryParse(t.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a CSS hex color string ("#rrggbb" or "#rgb") to a System.Drawing.Color.
    ''' Returns Color.Empty when the string is absent or malformed.
    ''' </summary>
    Private Function ParseSimplestyleColor(colorStr As String) As Color
        If String.IsNullOrWhiteSpace(colorStr) Then Return Color.Empty
        ' TrimStart removes every leading "#", so "##ff0000" is still read as six digits.
        Dim s As String = colorStr.Trim().TrimStart("#"c)
        Try
            ' Each pair of hex digits is one channel; "ff8000" gives (255, 128, 0).
            If s.Length = 6 Then   ' rrggbb
                Dim r As Integer = Convert.ToInt32(s.Substring(0, 2), 16)
                Dim g As Integer = Convert.ToInt32(s.Substring(2, 2), 16)
                Dim b As Integer = Convert.ToInt32(s.Substring(4, 2), 16)
                Return Color.FromArgb(r, g, b)
            ElseIf s.Length = 3 Then   ' rgb
                Dim rs As Integer = Convert.ToInt32(CStr(s(0)) & CStr(s(0)), 16)
                Dim gs As Integer = Convert.ToInt32(CStr(s(1)) & CStr(s(1)), 16)
                Dim bs As Integer = Convert.ToInt32(CStr(s(2)) & CStr(s(2)), 16)
                Return Color.FromArgb(rs, gs, bs)
            End If
        Catch
        End Try
        ' Any other length also ends here; a parsed color always has full alpha, which callers
        ' replace through Color.FromArgb.
        Return Color.Empty
    End Function

    Private Sub AddAPRSObjectToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AddAPRSObjectToolStripMenuItem.Click

        ' ObjectEdit is the form's default instance, so the fields are cleared to keep the last
        ' object's values from showing in a new one.
        With ObjectEdit
            .TextBox1.Text = ""
            .TextBox2.Text = ""
            .TextBox3.Text = ""
            .TextBox6.Text = ""
        End With

        ' The new object starts at the map point under the mouse, and the dialog opens where the
        ' context menu was.
        ObjectEdit.objectLocation = New PointLatLng(_mouseLatitude, _mouseLongitude)
        ObjectEdit.Location = ContextMenuStrip3.Bounds.Location
        ' ShowDialog blocks until the edit form closes, so the log line below runs only after the
        ' dialog is gone.
        ObjectEdit.ShowDialog()

        Log("AddAPRSObjectToolStripMenuItem_Clic: Added object")

    End Sub

    Private Sub AddressSearchToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AddressSearchToolStripMenuItem.Click
        ' Using disposes the search form once its modal dialog closes; Me is its owner.
        Using addressSearchForm As New AddressSearchForm(MapControl1)
            addressSearchForm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Assigning the empty provider and then the saved one makes the map control take up the
    ''' provider again; any exception is swallowed so the timer keeps ticking.
    ''' </summary>
    Private Sub Timer4_Tick(sender As System.Object, e As System.EventArgs) Handles Timer4.Tick
        Dim provider = MapControl1.MapProvider
        Try
            MapControl1.MapProvider = GMapProviders.EmptyProvider
            MapControl1.MapProvider = provider
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the object editor on the right-clicked marker, passing the marker's tooltip text as
    ''' the name and its position as the location; the other text boxes keep whatever ObjectEdit
    ''' already holds.
    ''' </summary>
    Private Sub EditAPRSObjectToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EditAPRSObjectToolStripMenuItem.Click

        Log("EditAPRSObjectToolStripMenuItem_Click: Edit APRS object " & contextMenuMarker.ToolTipText)
        ObjectEdit.TextBox1.Text = contextMenuMarker.ToolTipText
        ObjectEdit.objectLocation = contextMenuMarker.Position
        ObjectEdit.Location = ContextMenuStrip4.Bounds.Location
        ObjectEdit.ShowDialog()

    End Sub

    ''' <summary>
    ''' Builds and sends an APRS object position report for one
    ''' object, to every place the object is currently enabled to
    ''' go: each configured TNC (that has the "Send objects"
    ''' switch on) and/or APRS-IS (when the "Send objects"
    ''' switch is on).
    ''' </summary>
    ''' <param name="obj">The object to send a position report for.</param>
    Public Sub SendObjectBeacon(obj As APRSObject)
        ' "*" is the live status, and the destinations come from the object's own flags.
        SendObjectReport(obj, "*", GetObjectDestinations(obj), NameOf(SendObjectBeacon))
    End Sub

    ''' <summary>
    ''' Builds and sends an APRS object "removal" report, the
    ''' "_" (killed) report, to every place the object currently
    ''' is being sent to. Stations w/ an object will remove it,
    ''' or let its timer run out
    ''' </summary>
    ''' <param name="obj">The object to send a removal report for.</param>
    Public Sub SendObjectRemoveBeacon(obj As APRSObject)
        ' Uses every destination the object is flagged for; the overload below lets a caller kill
        ' the object on a narrower set.
        SendObjectRemoveBeacon(obj, GetObjectDestinations(obj))
    End Sub

    ''' <summary>
    ''' Builds and sends an APRS object "removal" report, the
    ''' "_" (killed) report, to only the given destinations.
    ''' </summary>
    ''' <param name="obj">The object to send a removal report for.</param>
    ''' <param name="destinations">Which places to send it to.</param>
    Public Sub SendObjectRemoveBeacon(obj As APRSObject, destinations As IEnumerable(Of BeaconDestination))
        SendObjectReport(obj, "_", destinations, NameOf(SendObjectRemoveBeacon))
    End Sub

    ''' <summary>
    ''' Does the switch for whether APRS objects should be 
    ''' sent to the given destination
    ''' </summary>
    ''' <param name="destination">The beacon destination to check.</param>
    ''' <returns>True the "send objects" switch is on for the 
    ''' given destination, false if not</returns>
    Friend Shared Function IsObjectSendingSwitchedOn(destination As BeaconDestination) As Boolean
        ' APRS-IS has one shared switch; any other value is used as an integer index into
        ' TncSettings.Load for that TNC's own switch.
        If destination = BeaconDestination.AprsIs Then Return TncSettings.AprsIsSendObjects
        Return TncSettings.Load(CInt(destination)).SendObjectsEnabled
    End Function

    ''' <summary>
    ''' Works out which places to send to, based on the flags
    ''' from the object itself (isSentOnTnc1, isSentOnTnc2,
    ''' and isSentToAprsIs)
    ''' </summary>
    ''' <param name="obj">The object to work the destinations for.</param>
    ''' <returns>The list of places to send to; empty if the object is null
    ''' or set to go nowhere.</returns>
    Friend Shared Function GetObjectDestinations(obj As APRSObject) As List(Of BeaconDestination)
        ' Destinations come out in the order Tnc1, Tnc2, AprsIs, and the result is never Nothing.
        Dim destinations As New List(Of BeaconDestination)
        If obj Is Nothing Then Return destinations
        If obj.isSentOnTnc1 Then destinations.Add(BeaconDestination.Tnc1)
        If obj.isSentOnTnc2 Then destinations.Add(BeaconDestination.Tnc2)
        If obj.isSentToAprsIs Then destinations.Add(BeaconDestination.AprsIs)
        Return destinations
    End Function

    ''' <summary>
    ''' Builds an APRS object position report from one
    ''' saved object, with the given status character ("*"
    ''' for a position report, "_" for killed), and sends it
    ''' to the given set of places.
    ''' </summary>
    ''' <param name="obj">The object to send.</param>
    ''' <param name="status">The status frame, "*" / "_".</param>
    ''' <param name="destinations">The places to send it to.</param>
    ''' <param name="caller">The name of the calling routine, used in the log.</param>
    Private Sub SendObjectReport(obj As APRSObject, status As String,
                                 destinations As IEnumerable(Of BeaconDestination), caller As String)
        Try
            ' The checks run in order: missing input, then own position and callsign, then the
            ' per-destination switches; only the last case is logged.
            If obj Is Nothing OrElse destinations Is Nothing Then Return

            'no own position or no callsign set: nothing is sent
            If _myLatitude = 0 OrElse _myLongitude = 0 OrElse My.Settings.aprsMyCallsign = "NØCALL" Then Return
            ' Destinations whose "send objects" switch is off are dropped here, so the object's
            ' flags alone are not enough to send.
            Dim targets As List(Of BeaconDestination) = destinations.Where(Function(destination) IsObjectSendingSwitchedOn(destination)).ToList()
            If targets.Count = 0 Then
                Log(caller & ": object " & obj.objectName & " has no destinations (or objects are switched off for them), nothing sent")
                Return
            End If

            ' The info field is built once and the same packet goes to every target.
            Dim objectInfo As String = BuildObjectInfoField(obj, status)

            Log(caller & ": packet " & objectInfo & " to " & String.Join(", ", targets.Select(Function(destination) BeaconDestinationName(destination))))

            ' The EncodedPosition is made from the info field alone, with Nothing for its first
            ' argument.
            Dim pos As New EncodedPosition(Nothing, objectInfo)
            ' An exception from one destination ends the loop, so later targets are not sent to;
            ' the Catch only logs it.
            For Each destination As BeaconDestination In targets
                SendBeaconToDestination(destination, pos, Nothing)
            Next

        Catch ex As Exception
            Log("!!Error in " & caller & ": " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the APRS "object info field" for a report - 
    ''' a ";" followed by the 9-char padded object name, the status
    ''' character ("*" / "_"), a DDHHMMz day/time stamp, an uncompressed
    ''' latitude, the table symbol, an uncompressed longitude,
    ''' the icon/symbol ID, and the comment.
    ''' </summary>
    Private Function BuildObjectInfoField(obj As APRSObject, status As String) As String
        ' Any comma in the converted text is replaced with a period, so a decimal comma never
        ' reaches the packet.
        Dim strLatitude As String = ConvertDegreesToLORAN(obj.latitude, 0).Replace(",", ".")
        Dim strLongitude As String = ConvertDegreesToLORAN(obj.longitude, 1).Replace(",", ".")

        'object timestamp
        Dim dateTime As DateTime = DateTime.UtcNow
        ' Day, hour and minute in UTC with a "z" suffix; 14:07 UTC on the 5th gives "051407z".
        Dim aprsTimestamp As String = dateTime.Day.ToString("00") & dateTime.Hour.ToString("00") & dateTime.Minute.ToString("00") & "z"

        ' PadRight fills a short name with spaces up to nine characters but leaves a longer name
        ' whole; "TOWER" becomes "TOWER" plus four spaces.
        Return ";" & obj.objectName.PadRight(9) & status & aprsTimestamp & strLatitude & obj.symboltable & strLongitude & obj.symbolID & obj.comment
    End Function

    Private Sub RemoveAPRSObjectToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RemoveAPRSObjectToolStripMenuItem.Click
        ' Find returns Nothing when no object's tag matches the marker's Tag, and then nothing
        ' happens.
        Dim APRSObject As APRSObject = objects.Find(Function(obj) obj.tag = contextMenuMarker.Tag.ToString)
        Try
            If APRSObject IsNot Nothing Then
                Log("RemoveAPRSObjectToolStripMenuItem_Click: Removing APRS Object " & APRSObject.objectName)
                ' The kill report goes out first, while the object still holds the name and
                ' position it needs, and only then are its marker and list entry removed and the
                ' list saved.
                SendObjectRemoveBeacon(APRSObject)
                objectOverlay.Markers.Remove(APRSObject.symbol)
                objects.Remove(APRSObject)
                SaveAPRSObjects()
            End If
        Catch ex As Exception
            Log("!!Error in RemoveAPRSObjectToolStripMenuItem_Click: Removing APRS Object: " & ex.Message)
        End Try

    End Sub

    ' Remove All my APRS Objects
    Private Sub RemoveMyAPRSObjectsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RemoveMyAPRSObjectsToolStripMenuItem.Click
        Log("RemoveMyAPRSObjectsToolStripMenuItem_Click: Removing all APRS Objects:")

        Try
            ' ToList walks a copy, since removing from objects while looping over the list itself
            ' would throw.
            For Each APRSObject As APRSObject In objects.ToList()
                If APRSObject IsNot Nothing Then
                    Log("Removing APRS Object: " & APRSObject.objectName)
                    SendObjectRemoveBeacon(APRSObject)
                    objectOverlay.Markers.Remove(APRSObject.symbol)
                    objects.Remove(APRSObject)
                End If
            Next
        Catch ex As Exception
            Log("!!Error in RemoveMyAPRSObjectsToolStripMenuItem_Click: Removing all APRS Objects: " & ex.Message)
        End Try

        ' Saving sits outside the Try, so objects removed before an exception stopped the loop are
        ' still saved as gone.
        SaveAPRSObjects()
    End Sub

    Private Sub BeaconAllMyAPRSObjectsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles BeaconAllMyAPRSObjectsToolStripMenuItem.Click

        ' At least one link is needed, either APRS-IS or any connected TNC; otherwise the user is
        ' warned and nothing is sent.
        If Not _APRSISConnected And Not Tncs.Any(Function(tnc) tnc.IsConnected) Then
            MsgBox("No active connections. Please connect a TNC or APRS-IS first.", vbCritical, "No active connections")
            Exit Sub
        End If

        Log("BeaconAllMyAPRSObjectsToolStripMenuItem_Click: Beaconing all APRS Objects:")

        Try
            For Each APRSObject As APRSObject In objects
                If APRSObject IsNot Nothing Then
                    Log("Beaconing APRS Object: " & APRSObject.objectName)
                    SendObjectBeacon(APRSObject)
                    ' lastBeacon is local time, while the packet's own timestamp is UTC.
                    APRSObject.lastBeacon = DateTime.Now
                End If
            Next
        Catch ex As Exception
            Log("!!Error in BeaconAllMyAPRSObjectsToolStripMenuItem_Click: Beaconing all APRS Objects: " & ex.Message)
        End Try

    End Sub

    Private Sub BeaconNowToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles BeaconNowToolStripMenuItem.Click
        ' Unlike the beacon-all item, this path has no connection check; with nowhere to send,
        ' SendObjectReport filters the targets and returns.
        Dim APRSObject As APRSObject = objects.Find(Function(obj) obj.tag = contextMenuMarker.Tag.ToString)
        Try
            If APRSObject IsNot Nothing Then
                Log("BeaconNowToolStripMenuItem_Click: Beaconing APRS Object " & APRSObject.objectName)
                SendObjectBeacon(APRSObject)
                APRSObject.lastBeacon = System.DateTime.Now
                ' The context menu's last-beacon item shows the new stamp as a short local time.
                LastBeaconToolStripMenuItem.Text = "Last Beacon: " & APRSObject.lastBeacon.ToShortTimeString
            End If
        Catch ex As Exception
            Log("!!Error in BeaconNowToolStripMenuItem_Click: Beaconing APRS Object: " & ex.Message)
        End Try
    End Sub

    Private Sub CopyLocationToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CopyLocationToolStripMenuItem.Click
        ' Both copy items refresh _mouseGrid as a side effect before using the mouse position.
        _mouseGrid = ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)
        ' Index 0 formats the value as latitude and 1 as longitude, matching how
        ' BuildObjectInfoField calls the converter.
        Dim locationInfo = "Latitude: " & formatDisplayDegrees(_mouseLatitude, 0) & ", Longitude: " & formatDisplayDegrees(_mouseLongitude, 1)
        My.Computer.Clipboard.SetText(locationInfo)
    End Sub

    Private Sub CopyGridToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CopyGridToolStripMenuItem.Click
        _mouseGrid = ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)
        Dim gridInfo = "Grid Square: " & _mouseGrid
        My.Computer.Clipboard.SetText(gridInfo)
    End Sub

    Private Sub TNCStatusLabel_Click(sender As System.Object, e As System.EventArgs) Handles TNCStatusLabel.Click
        ' This label always acts on the first TNC only.
        ToggleTncConnection(_tnc1)
    End Sub

    Private Sub GPSStatusLabel_Click(sender As System.Object, e As System.EventArgs) Handles GPSStatusLabel.Click
        ' PerformClick runs the menu item's own handler, so the label and the menu behave the
        ' same.
        ConnectGPSToolStripMenuItem.PerformClick()
    End Sub

    Private Sub APRSISStatusLabel_Click(sender As System.Object, e As System.EventArgs) Handles APRSISStatusLabel.Click
        ConnectAPRSISToolStripMenuItem.PerformClick()
    End Sub

    Private Sub BeaconStatusLabel_Click(sender As System.Object, e As System.EventArgs) Handles BeaconStatusLabel.Click
        ' Each click flips beaconing between on and off.
        If Not _beaconingEnabled Then
            EnableBeaconing()
        Else
            DisableBeaconing()
        End If
    End Sub

    Private Sub ToolStripStatusLabel11_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripStatusLabel11.Click
        ShowWeatherRadarToolStripMenuItem.PerformClick()
    End Sub

    ' ========================
    ' STATUS BAR TOOLTIPS
    ' ========================
    Private Sub InitializeStatusBarToolTips()
        ' ToolStrip items show their ToolTipText only when the strip's ShowItemToolTips is on, so
        ' this must come before the texts matter.
        StatusStrip1.ShowItemToolTips = True
        ' The TNC labels get their texts from UpdateTncStatusLabels; the fixed texts below cover
        ' the other labels.
        UpdateTncStatusLabels()

        GPSStatusLabel.ToolTipText = "GPS receiver connection status - click to connect or disconnect"
        APRSISStatusLabel.ToolTipText = "APRS-IS connection status - click to connect or disconnect"
        serverLinkLabel.ToolTipText = "APRS-IS server in use - click to open the server status page"
        ToolStripStatusLabel11.ToolTipText = "NexRad Weather Radar status - click to show or hide"
        UpdateStatusLabel.ToolTipText = "PinPoint APRS version check - click to open the download page"

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base form's Dispose runs even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
