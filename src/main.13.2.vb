' Handles the radar toolbar buttons, the radar site picker callbacks, and KMZ/KML import onto the
' map. Import runs in order: unpack or read the KML text, parse it with LoadXmlLeniently, index
' named styles, prompt for a fallback line style if any line or area placemark lacks one, then add
' each placemark's geometry to routesOverlay and zoom to it. The radar handlers and the import
' both read and persist My.Settings, so choices carry over to later sessions. Imported markers
' share the _GPXwaypointCounter field to build their tags.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports PinPoint.NexRad

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub ReflectivityButton_Click(sender As Object, e As EventArgs) Handles ReflectivityButton.Click
        ' Acts only when Velocity is the current product, so clicking the already active
        ' Reflectivity button does nothing. A source of "NWS" selects one product code and any
        ' other source selects the other.
        If My.Settings.wxNexRadProduct = "Velocity" Then
            If My.Settings.wxNexRadSource = "NWS" Then
                _nexrad.SetProduct("sr_bref")
            Else
                _nexrad.SetProduct("N0B")
            End If
            ' The setting is saved together with the product switch so the stored product, the
            ' _nexrad product and the button highlight all agree.
            My.Settings.wxNexRadProduct = "Reflectivity"
            My.Settings.Save()
            ReflectivityButton.BackColor = Color.LightSkyBlue
            VelocityButton.BackColor = SystemColors.Control
        End If
    End Sub

    Private Sub VelocityButton_Click(sender As Object, e As EventArgs) Handles VelocityButton.Click
        ' Mirrors ReflectivityButton_Click: acts only when Reflectivity is current and picks the
        ' velocity code by source.
        If My.Settings.wxNexRadProduct = "Reflectivity" Then
            If My.Settings.wxNexRadSource = "NWS" Then
                _nexrad.SetProduct("sr_bvel")
            Else
                _nexrad.SetProduct("N0S")
            End If
            My.Settings.wxNexRadProduct = "Velocity"
            My.Settings.Save()
            ReflectivityButton.BackColor = SystemColors.Control
            VelocityButton.BackColor = Color.LightSkyBlue
        End If
    End Sub

    Private Sub OnRadarSiteSelected(sender As Object, e As NexRadSiteSelectedEventArgs)
        Dim site = e.Site
        ' Only the site's Icao is persisted. The new site is picked up from this setting the next
        ' time it is read.
        My.Settings.wxNexRadSite = site.Icao
        My.Settings.Save()
    End Sub

    Private Sub OnRadarSiteSelectionCancelled(sender As Object, e As EventArgs)
        functions.Log("Weather Radar site selection cancelled.")
    End Sub

    Private Sub ImportKMZToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportKMZFileToolStripMenuItem.Click
        Using ofd As New OpenFileDialog()
            ofd.CheckPathExists = True
            ofd.CheckFileExists = True
            ofd.AddExtension = True
            ofd.DefaultExt = "kmz"
            ofd.ValidateNames = True
            ' FilterIndex 1 selects the first, combined pattern, so both extensions are listed at
            ' once.
            ofd.Filter = "KMZ/KML Files (*.kmz;*.kml)|*.kmz;*.kml|KMZ Files (*.kmz)|*.kmz|KML Files (*.kml)|*.kml"
            ofd.Title = "Open KMZ/KML File"
            ofd.FilterIndex = 1
            ofd.RestoreDirectory = True

            If ofd.ShowDialog() <> DialogResult.OK Then Return

            Dim filePath As String = ofd.FileName
            Dim pointsAdded As Integer = 0
            Dim linesAdded As Integer = 0
            Dim polygonsAdded As Integer = 0

            Try
                ' 1. Extract KML content (from KMZ or plain KML)
                Dim kmlContent As String = Nothing
                ' Only a .kmz extension is opened as a zip archive. Any other extension the user
                ' picks is read directly as KML text.
                If Path.GetExtension(filePath).Equals(".kmz", StringComparison.OrdinalIgnoreCase) Then
                    kmlContent = ExtractKmlFromKmz(filePath)
                    If kmlContent Is Nothing Then
                        MsgBox("No KML document was found inside the KMZ archive.",
                       MsgBoxStyle.Critical, "KMZ Import Error")
                        Return
                    End If
                Else
                    kmlContent = File.ReadAllText(filePath)
                End If

                ' Covers a KML file that is empty or contains only whitespace, as well as an
                ' archive entry that holds no text.
                If String.IsNullOrWhiteSpace(kmlContent) Then
                    MsgBox("The KML content is empty or could not be read.",
                       MsgBoxStyle.Exclamation, "Empty File")
                    Return
                End If

                ' 2. Parse XML
                Dim doc As XDocument
                ' This inner Try catches XML errors on their own so the user sees a parse-specific
                ' message. All other failures reach the outer Catch.
                Try
                    Dim xmlRepaired As Boolean = False
                    doc = LoadXmlLeniently(kmlContent, xmlRepaired)
                Catch xmlEx As Exception
                    Dim xmlMsg As String = "The KML file contains invalid XML:" & vbCrLf & xmlEx.Message
                    functions.Log("!!KMZ import XML parse error: " & xmlEx.Message)
                    MsgBox(xmlMsg, MsgBoxStyle.Critical, "KMZ Import Error")
                    Return
                End Try

                ' 3. Build Style and StyleMap lookup
                Dim styleMap As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)

                For Each styleEl In doc.Descendants().Where(Function(el) el.Name.LocalName = "Style")
                    Dim sid As String = If(styleEl.Attribute("id")?.Value, String.Empty)
                    ' When several Style elements share an id, the first in document order is
                    ' kept.
                    If Not String.IsNullOrEmpty(sid) AndAlso Not styleMap.ContainsKey(sid) Then
                        styleMap(sid) = styleEl
                    End If
                Next
                ' A StyleMap id is made an alias of the style named by its "normal" Pair. The
                ' alias is added only when that target is already indexed, and it never replaces a
                ' Style with the same id. Because StyleMaps are indexed in document order, a
                ' StyleMap can also point to an earlier StyleMap.
                For Each smEl In doc.Descendants().Where(Function(el) el.Name.LocalName = "StyleMap")
                    Dim sid As String = If(smEl.Attribute("id")?.Value, String.Empty)
                    If Not String.IsNullOrEmpty(sid) Then
                        Dim normalPair = smEl.Elements().
                            FirstOrDefault(Function(p) p.Name.LocalName = "Pair" AndAlso GetKmlChildValue(p, "key") = "normal")
                        If normalPair IsNot Nothing Then
                            ' For example, a styleUrl value of "#line1" becomes the key "line1".
                            Dim refId As String = GetKmlChildValue(normalPair, "styleUrl").TrimStart("#"c).Trim()
                            If Not String.IsNullOrEmpty(refId) AndAlso styleMap.ContainsKey(refId) AndAlso Not styleMap.ContainsKey(sid) Then
                                styleMap(sid) = styleMap(refId)
                            End If
                        End If
                    End If
                Next

                ' 4. Check if any Placemark geometry has no recognized style
                Dim anyStyleMissing As Boolean = False
                ' Point-only placemarks are skipped, because markers never use line or fill
                ' styles. Finding a single unstyled line or area geometry is enough to show the
                ' dialog, so the loop exits at the first one.
                For Each pm In doc.Descendants().Where(Function(el) el.Name.LocalName = "Placemark")
                    If GetKmlChild(pm, "LineString") IsNot Nothing OrElse
               GetKmlChild(pm, "Polygon") IsNot Nothing OrElse
               GetKmlChild(pm, "MultiGeometry") IsNot Nothing OrElse
               GetKmlChild(pm, "Track") IsNot Nothing OrElse
               GetKmlChild(pm, "MultiTrack") IsNot Nothing Then
                        Dim ps As XElement = Nothing
                        Dim su = GetKmlChild(pm, "styleUrl")
                        If su IsNot Nothing Then
                            styleMap.TryGetValue(su.Value.TrimStart("#"c).Trim(), ps)
                        End If
                        If ps Is Nothing Then ps = GetKmlChild(pm, "Style")
                        ' A style that resolves but has neither LineStyle nor PolyStyle gives no
                        ' usable colour, so it counts as missing.
                        If ps Is Nothing OrElse
                   (GetKmlChild(ps, "LineStyle") Is Nothing AndAlso
                    GetKmlChild(ps, "PolyStyle") Is Nothing) Then
                            anyStyleMissing = True
                            Exit For
                        End If
                    End If
                Next

                ' 5. Show TrackStyleDialog if needed
                Dim chosenStyle As New TrackImportStyle With {
            .Color = My.Settings.mapGPXTrackColor,
            .Width = My.Settings.mapGPXTrackWidth,
            .Opacity = My.Settings.mapGPXTrackOpacity
        }

                If anyStyleMissing Then
                    Using dlg As New TrackStyleDialog()
                        ' Cancelling the dialog ends the whole import before anything has been
                        ' added to the map.
                        If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                        chosenStyle.Color = dlg.ChosenColor
                        chosenStyle.Width = dlg.ChosenWidth
                        chosenStyle.Opacity = dlg.ChosenOpacity
                        If dlg.SaveAsDefault Then
                            My.Settings.mapGPXTrackColor = dlg.ChosenColor
                            ' CInt rounds to the nearest even integer, so a width of 2.5 is saved
                            ' as 2 while the current import keeps 2.5.
                            My.Settings.mapGPXTrackWidth = CInt(dlg.ChosenWidth)
                            My.Settings.mapGPXTrackOpacity = dlg.ChosenOpacity
                            My.Settings.Save()
                        End If
                    End Using
                End If

                ' 6. Iterate Placemarks
                For Each placemark In doc.Descendants().Where(Function(el) el.Name.LocalName = "Placemark")
                    ' Unnamed placemarks get a fixed label. As a result, DeriveKmlRandomColor
                    ' never receives an empty name from this loop.
                    Dim placeName As String = GetKmlChildValue(placemark, "name")
                    If String.IsNullOrWhiteSpace(placeName) Then placeName = "KML Item"

                    ' 6a. Resolve Style element from styleUrl
                    Dim placemarkStyle As XElement = Nothing
                    Dim styleUrlEl = GetKmlChild(placemark, "styleUrl")
                    If styleUrlEl IsNot Nothing Then
                        Dim styleId As String = styleUrlEl.Value.TrimStart("#"c).Trim()
                        styleMap.TryGetValue(styleId, placemarkStyle)
                    End If
                    ' A style given inline on the placemark is used only when styleUrl is absent
                    ' or does not resolve.
                    If placemarkStyle Is Nothing Then
                        placemarkStyle = GetKmlChild(placemark, "Style")
                    End If

                    ' 6b. Initialize colors from dialog values
                    Dim effectiveLineColor As Color = chosenStyle.Color
                    Dim effectiveLineWidth As Single = chosenStyle.Width
                    ' Opacity is a percentage and is converted to 0–255. For example, 100 becomes
                    ' 255, and 50 becomes CInt(127.5), which is 128. Out-of-range settings are
                    ' clamped.
                    Dim effectiveLineAlpha As Integer = Math.Min(255, Math.Max(0, CInt(chosenStyle.Opacity * 2.55)))
                    ' The fill starts with the line colour from the dialog but uses its own
                    ' opacity setting, mapFillInOpacity.
                    Dim effectiveFillColor As Color = chosenStyle.Color
                    Dim effectiveFillAlpha As Integer = Math.Min(255, Math.Max(0, CInt(My.Settings.mapFillInOpacity * 2.55)))

                    ' 6c. Override with KML Style color, alpha and width
                    If placemarkStyle IsNot Nothing Then
                        Dim lineStyle = GetKmlChild(placemarkStyle, "LineStyle")
                        If lineStyle IsNot Nothing Then
                            ' ParseKmlColor overwrites effectiveLineAlpha only when the colour
                            ' parses. An unparseable colour keeps both the dialog colour and the
                            ' dialog alpha.
                            Dim c = ParseKmlColor(GetKmlChildValue(lineStyle, "color"), effectiveLineAlpha)
                            If Not c.IsEmpty Then effectiveLineColor = c
                            Dim w As Single
                            ' A width that is missing, unparseable or not positive keeps the
                            ' dialog width. Invariant culture makes "2.5" parse the same under
                            ' every locale.
                            If Single.TryParse(GetKmlChildValue(lineStyle, "width"),
                           System.Globalization.NumberStyles.Float,
                           System.Globalization.CultureInfo.InvariantCulture, w) AndAlso w > 0 Then
                                effectiveLineWidth = w
                            End If
                        End If
                        Dim polyStyle = GetKmlChild(placemarkStyle, "PolyStyle")
                        If polyStyle IsNot Nothing Then
                            Dim c = ParseKmlColor(GetKmlChildValue(polyStyle, "color"), effectiveFillAlpha)
                            ' colorMode "random" is honoured only when no valid fill colour is
                            ' given. It gives a colour that depends on the placemark name, not a
                            ' random one.
                            If Not c.IsEmpty Then
                                effectiveFillColor = c
                            ElseIf GetKmlChildValue(polyStyle, "colorMode").Equals("random",
                        StringComparison.OrdinalIgnoreCase) Then
                                effectiveFillColor = DeriveKmlRandomColor(placeName)
                            End If
                        End If
                    End If

                    ' 6d. Read APRS symbol from ExtendedData
                    Dim symTable As String = "/"
                    Dim symCode As String = "/"
                    Dim extData = GetKmlChild(placemark, "ExtendedData")
                    If extData IsNot Nothing Then
                        For Each dataEl In extData.Elements()
                            Dim dName As String = If(dataEl.Attribute("name")?.Value, "")
                            Dim dValue As String = GetKmlChildValue(dataEl, "value")
                            ' Only single-character values are accepted. Anything longer or empty
                            ' keeps the "/" default for that part.
                            If dName = "aprs-symbol-table" AndAlso dValue.Length = 1 Then symTable = dValue
                            If dName = "aprs-symbol-code" AndAlso dValue.Length = 1 Then symCode = dValue
                        Next
                    End If

                    ' 6e. Process geometry elements
                    Dim pointEl = GetKmlChild(placemark, "Point")
                    ' A Point places one marker at its first valid coordinate. If no coordinate is
                    ' valid, nothing is added or counted.
                    If pointEl IsNot Nothing Then
                        Dim loc = ParseKmlFirstPoint(GetKmlChildValue(pointEl, "coordinates"))
                        If loc.HasValue Then
                            AddKmlMarker(loc.Value, placeName, symTable, symCode)
                            pointsAdded += 1
                        End If
                    End If
                    ' A placemark may hold several geometry kinds. Each one found below is
                    ' processed independently, and the returned Boolean decides whether it is
                    ' counted.
                    Dim lsEl = GetKmlChild(placemark, "LineString")
                    If lsEl IsNot Nothing AndAlso
               AddKmlPolyline(GetKmlChildValue(lsEl, "coordinates"), placeName, effectiveLineColor,
                              effectiveLineAlpha, effectiveLineWidth) Then linesAdded += 1
                    Dim trkEl = GetKmlChild(placemark, "Track")
                    If trkEl IsNot Nothing AndAlso
               AddKmlTrack(trkEl, placeName, effectiveLineColor, effectiveLineAlpha, effectiveLineWidth) Then linesAdded += 1
                    Dim mtrkEl = GetKmlChild(placemark, "MultiTrack")
                    ' MultiTrack and MultiGeometry receive the running counters, the resolved
                    ' style and the symbol, starting at depth 0.
                    If mtrkEl IsNot Nothing Then ProcessKmlGeometries(mtrkEl, placeName, effectiveLineColor, effectiveLineAlpha, effectiveLineWidth, effectiveFillColor, effectiveFillAlpha, symTable, symCode, pointsAdded, linesAdded, polygonsAdded, 0)
                    Dim polyEl = GetKmlChild(placemark, "Polygon")
                    If polyEl IsNot Nothing AndAlso
               AddKmlPolygon(polyEl, placeName, effectiveLineColor, effectiveLineAlpha, effectiveLineWidth,
                             effectiveFillColor, effectiveFillAlpha) Then polygonsAdded += 1
                    Dim mgEl = GetKmlChild(placemark, "MultiGeometry")
                    If mgEl IsNot Nothing Then ProcessKmlGeometries(mgEl, placeName, effectiveLineColor, effectiveLineAlpha, effectiveLineWidth, effectiveFillColor, effectiveFillAlpha, symTable, symCode, pointsAdded, linesAdded, polygonsAdded, 0)

                Next

                ' 7. Zoom to fit
                If linesAdded > 0 OrElse polygonsAdded > 0 Then
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf pointsAdded > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If
                ' Forces a repaint so the new items appear even when no zoom was applied.
                MapControl1.Invalidate()

                ' 8. Show result
                If pointsAdded = 0 AndAlso linesAdded = 0 AndAlso polygonsAdded = 0 Then
                    MsgBox("The file was parsed successfully but contained no mappable data.",
                   MsgBoxStyle.Information, "Nothing to Display")
                Else
                    Dim sb As New StringBuilder("KMZ/KML import complete:" & vbCrLf)
                    If pointsAdded > 0 Then sb.AppendLine("  Points:   " & pointsAdded)
                    If linesAdded > 0 Then sb.AppendLine("  Lines:    " & linesAdded)
                    If polygonsAdded > 0 Then sb.AppendLine("  Polygons: " & polygonsAdded)
                    MsgBox(sb.ToString(), MsgBoxStyle.Information, "KMZ/KML Imported")
                End If

            Catch ex As Exception
                ' The inner exception's message is appended when present, because it often carries
                ' the underlying reason.
                Dim innerMsg As String = If(ex.InnerException IsNot Nothing,
                                    vbCrLf & ex.InnerException.Message, String.Empty)
                functions.Log("!!Error in ImportKMZ: " & ex.Message & innerMsg)
                MsgBox("Error loading KMZ/KML file:" & vbCrLf & ex.Message & innerMsg,
                MsgBoxStyle.Critical, "KMZ Import Error")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns the text of a single KML entry, or Nothing when the archive holds none. A file that
    ''' is not a valid zip throws, and the caller's outer Catch reports the error.
    ''' </summary>
    Private Function ExtractKmlFromKmz(kmzPath As String) As String
        Using fs As New FileStream(kmzPath, FileMode.Open, FileAccess.Read)
            Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                ' Standard KMZ stores the KML as "doc.kml" at the archive root
                Dim entry = zip.GetEntry("doc.kml")

                ' Some KMZ files place the KML elsewhere; fall back to the first
                ' .kml entry found at the archive root or anywhere in the archive.
                If entry Is Nothing Then
                    ' The first fallback accepts only entries with no "/" in their path, which
                    ' means files at the archive root.
                    entry = zip.Entries.FirstOrDefault(
                    Function(e) e.FullName.EndsWith(".kml", StringComparison.OrdinalIgnoreCase) AndAlso
                                Not e.FullName.Contains("/"))
                End If
                If entry Is Nothing Then
                    ' The last fallback takes the first .kml entry at any depth, in the archive's
                    ' entry order.
                    entry = zip.Entries.FirstOrDefault(
                    Function(e) e.FullName.EndsWith(".kml", StringComparison.OrdinalIgnoreCase))
                End If

                If entry Is Nothing Then Return Nothing

                ' The entry is read as text, and the StreamReader detects the encoding from a
                ' byte-order mark if one is present.
                Using reader As New StreamReader(entry.Open())
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Matches on local name only, so namespaced elements such as gx:Track are found by "Track".
    ''' Only direct children are searched, and the first match wins.
    ''' </summary>
    Private Function GetKmlChild(parent As XElement, localName As String) As XElement
        Return parent.Elements().FirstOrDefault(Function(el) el.Name.LocalName = localName)
    End Function

    ''' <summary>
    ''' Never returns Nothing. A missing child gives an empty string, so callers can use string
    ''' methods on the result without a null check.
    ''' </summary>
    Private Function GetKmlChildValue(parent As XElement, localName As String) As String
        Dim child = GetKmlChild(parent, localName)
        Return If(child IsNot Nothing, child.Value.Trim(), String.Empty)
    End Function

    ''' <summary>
    ''' Returns an empty list for blank input. Invalid or out-of-range tuples are dropped silently
    ''' instead of failing the whole string.
    ''' </summary>
    Private Function ParseKmlCoordinates(coordStr As String) As List(Of PointLatLng)
        Dim points As New List(Of PointLatLng)
        If String.IsNullOrWhiteSpace(coordStr) Then Return points
        ' Removes spaces around commas so that "lon, lat, alt" stays a single token when the
        ' string is split on whitespace below.
        coordStr = Regex.Replace(coordStr, "\s*,\s*", ",")
        For Each triplet In coordStr.Trim().Split({" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr},
                               StringSplitOptions.RemoveEmptyEntries)
            Dim parts = triplet.Split(","c)
            Dim longitude As Double
            Dim latitude As Double
            ' KML gives longitude first. Any altitude or later fields are ignored. For example,
            ' "-122.08,37.42,0" gives latitude 37.42 and longitude -122.08.
            If parts.Length >= 2 AndAlso
               Double.TryParse(parts(0).Trim(),
                   NumberStyles.Float, CultureInfo.InvariantCulture, longitude) AndAlso
               Double.TryParse(parts(1).Trim(),
                   NumberStyles.Float, CultureInfo.InvariantCulture, latitude) AndAlso
               Math.Abs(latitude) <= 90 AndAlso Math.Abs(longitude) <= 180 Then
                ' PointLatLng takes latitude first, which is the reverse of the KML order.
                points.Add(New PointLatLng(latitude, longitude))
            End If
        Next
        Return points
    End Function

    Private Function ParseKmlFirstPoint(coordStr As String) As PointLatLng?
        Dim pts = ParseKmlCoordinates(coordStr)
        ' Returns a Nullable with no value when the string holds no valid coordinate, so the
        ' caller can skip the marker.
        Return If(pts.Count > 0, New PointLatLng?(pts(0)), New PointLatLng?())
    End Function

    ''' <summary>
    ''' The alpha travels separately through outAlpha, and the returned Color is always opaque. For
    ''' example, "7f0000ff" gives alpha 127 and pure red. Characters after the first eight are
    ''' ignored.
    ''' </summary>
    Private Function ParseKmlColor(kmlColor As String, ByRef outAlpha As Integer) As System.Drawing.Color
        ' KML color is aabbggrr hex: aa=alpha, bb=blue, gg=green, rr=red
        If Not String.IsNullOrEmpty(kmlColor) AndAlso kmlColor.Length >= 8 Then
            Try
                Dim aa As Integer = Convert.ToInt32(kmlColor.Substring(0, 2), 16)
                Dim bb As Integer = Convert.ToInt32(kmlColor.Substring(2, 2), 16)
                Dim gg As Integer = Convert.ToInt32(kmlColor.Substring(4, 2), 16)
                Dim rr As Integer = Convert.ToInt32(kmlColor.Substring(6, 2), 16)
                outAlpha = aa
                Return System.Drawing.Color.FromArgb(rr, gg, bb)
            Catch
            End Try
        End If
        Return System.Drawing.Color.Empty
    End Function

    Private Function DeriveKmlRandomColor(name As String) As System.Drawing.Color
        ' Build a stable color from the placemark name on the HLS spectrum.
        ' Fixed lightness and saturation are chosen so the colour is visually
        ' similar in weight to the base line colour while differing in hue.
        Dim fnvHash As ULong = 5381UL
        For Each ch As Char In If(name, String.Empty)
            ' Masking to 32 bits keeps the value small enough that the next shift-and-add cannot
            ' overflow ULong.
            fnvHash = (((fnvHash << 5) + fnvHash) Xor CULng(AscW(Char.ToUpperInvariant(ch)))) And 4294967295UL
        Next

        ' Map the hash to a hue sector and the position within it
        Dim hDeg As Single = CSng(fnvHash Mod 360UL) / 60.0F
        Dim sector As Integer = CInt(Math.Floor(hDeg)) Mod 6
        Dim frac As Single = hDeg - CSng(Math.Floor(hDeg))

        ' calculate brightness
        Dim sat As Single = 0.2975F
        ' b1 falls from 0.85 to 0.2975 across a sector, and b2 rises over the same range. Each
        ' sector therefore blends smoothly into the next, and every channel stays within about
        ' 76–217 out of 255.
        Dim b1 As Single = 0.85F * (1.0F - 0.65F * frac)          ' bright leg
        Dim b2 As Single = 0.85F * (1.0F - 0.65F * (1.0F - frac)) ' dark leg

        Dim rf, gf, bf As Single
        ' As a worked case, an empty name keeps the hash at 5381, which gives hue 341, sector 5
        ' and fraction 0.683. That yields RGB (217, 76, 120).
        Select Case sector
            Case 0 : rf = 0.85F : gf = b2 : bf = sat
            Case 1 : rf = b1 : gf = 0.85F : bf = sat
            Case 2 : rf = sat : gf = 0.85F : bf = b2
            Case 3 : rf = sat : gf = b1 : bf = 0.85F
            Case 4 : rf = b2 : gf = sat : bf = 0.85F
            Case Else : rf = 0.85F : gf = sat : bf = b1
        End Select

        Return System.Drawing.Color.FromArgb(
        CInt(rf * 255.0F),
        CInt(gf * 255.0F),
        CInt(bf * 255.0F))
    End Function

    Private Sub AddKmlMarker(location As PointLatLng, name As String,
                     Optional ByVal symbolTable As String = "/",
                     Optional ByVal symbolCode As String = "/")
        ' Markers use the APRS symbol table and code read from ExtendedData. Both default to "/".
        Dim wpItem As New MapIcon(location, symbolTable, symbolCode, name, 0, False)

        ' A clone is stored because the Using block disposes the original font.
        Using markerFont As New Font("Arial", 10, FontStyle.Regular)
            wpItem.ToolTip.Font = DirectCast(markerFont.Clone(), Font)
        End Using
        wpItem.ToolTipMode = CType(My.Settings.mapGPXWaypointText, MarkerTooltipMode)
        ' The shared counter gives each imported marker a distinct "kmzwpt" tag and advances once
        ' per marker.
        wpItem.Tag = "kmzwpt" & _GPXwaypointCounter.ToString()
        _GPXwaypointCounter += 1
        wpItem.TooltipStyle = TooltipStyle.Rounded
        wpItem.TooltipCornerRadius = 0
        wpItem.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
        ' The opacity setting is a percentage. For example, 80 becomes 0.8, and the same value is
        ' used for both background and border.
        wpItem.TooltipBackOpacity = CType((My.Settings.mapTooltipOpacity / 100), Single)
        wpItem.TooltipBorderColor = My.Settings.mapTooltipBorderColor
        wpItem.TooltipBorderOpacity = CType((My.Settings.mapTooltipOpacity / 100), Single)
        wpItem.TooltipBorderWidth = 1
        wpItem.TooltipTextColor = My.Settings.mapTooltipFontColor
        ' This later assignment from mapToolTipMode replaces the mode set from mapGPXWaypointText
        ' a few lines above.
        wpItem.ToolTipMode = CType(My.Settings.mapToolTipMode, MarkerTooltipMode)
        wpItem.TooltipLeaderLine = True
        wpItem.TooltipLeaderLineWidth = 1
        ' Anchors the leader line at the icon centre. For example, a 32-pixel icon gives an offset
        ' of (16, 16).
        wpItem.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2))
        wpItem.ToolTip.Format.LineAlignment = System.Drawing.StringAlignment.Center
        wpItem.ToolTip.Format.Alignment = System.Drawing.StringAlignment.Center
        ' Each marker gets its own clone of the tooltip font, so no two markers share one font
        ' instance.
        wpItem.TooltipFont = DirectCast(GetTooltipFont().Clone(), Font)
        wpItem.TooltipMaxWidth = 0
        wpItem.TooltipPaddingH = 3
        wpItem.TooltipPaddingV = 3
        ' The marker is added only after it is fully configured, into the same overlay the import
        ' later zooms to.
        routesOverlay.Markers.Add(wpItem)
    End Sub

End Class
