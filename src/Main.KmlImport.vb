Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports PinPoint.NexRad

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

#Region "Events"

    ''' <summary>
    ''' Only acts when the saved product is Velocity, so clicking the already active Reflectivity
    ''' button does nothing. The product code sent to the overlay manager depends on the saved radar
    ''' source: NWS gets one code set and every other source gets the other. The new choice is saved
    ''' at once, and the button colours show which product is active.
    ''' </summary>
    Private Sub ReflectivityButton_Click(sender As Object, e As EventArgs) Handles ReflectivityButton.Click

        If My.Settings.wxNexRadProduct = "Velocity" Then
            If My.Settings.wxNexRadSource = "NWS" Then
                _nexrad.SetProduct("sr_bref")
            Else
                _nexrad.SetProduct("N0B")
            End If

            My.Settings.wxNexRadProduct = "Reflectivity"
            My.Settings.Save()
            ReflectivityButton.BackColor = Color.LightSkyBlue
            VelocityButton.BackColor = SystemColors.Control
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the Reflectivity handler: it only acts when the saved product is Reflectivity. It
    ''' picks the velocity code for the saved source, saves the setting and swaps the button
    ''' highlight.
    ''' </summary>
    Private Sub VelocityButton_Click(sender As Object, e As EventArgs) Handles VelocityButton.Click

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


    ''' <summary>
    ''' Stores the chosen site's ICAO identifier in the settings and saves it immediately, so the
    ''' choice is persisted as soon as it is made.
    ''' </summary>
    Private Sub OnRadarSiteSelected(sender As Object, e As NexRadSiteSelectedEventArgs)
        Dim site As RadarSiteInfo = e.Site
        My.Settings.wxNexRadSite = site.Icao
        My.Settings.Save()
    End Sub

    Private Sub OnRadarSiteSelectionCancelled(sender As Object, e As EventArgs)
        Log("Weather Radar site selection cancelled.")
    End Sub

    ''' <summary>
    ''' The dialog only returns an existing file with a valid name. The first filter accepts both
    ''' extensions. The import runs interactively, with no saved style, so a fallback style dialog
    ''' may still appear.
    ''' </summary>
    Private Sub ImportKMZToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportKMZFileToolStripMenuItem.Click
        Using openFileDialog As New OpenFileDialog
            openFileDialog.CheckPathExists = True
            openFileDialog.CheckFileExists = True
            openFileDialog.AddExtension = True
            openFileDialog.DefaultExt = "kmz"
            openFileDialog.ValidateNames = True
            openFileDialog.Filter = "KMZ/KML Files (*.kmz;*.kml)|*.kmz;*.kml|KMZ Files (*.kmz)|*.kmz|KML Files (*.kml)|*.kml"
            openFileDialog.Title = "Open KMZ/KML File"
            openFileDialog.FilterIndex = 1
            openFileDialog.RestoreDirectory = True

            If openFileDialog.ShowDialog() = DialogResult.OK Then
                ImportKmlFile(openFileDialog.FileName, False, Nothing)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads a KMZ or KML file into an XDocument and builds a style index. It decides once whether
    ''' any line or area placemark lacks a style, and if so resolves a single fallback style. It
    ''' then walks every Placemark, adding points, lines, tracks and polygons while counting them.
    ''' Every early Exit Sub is inside the Try, so the Finally always runs and EndGisImport always
    ''' closes the import started here.
    ''' </summary>
    Private Sub ImportKmlFile(filePath As String, isSilent As Boolean, savedStyle As TrackImportStyle)
        Dim pointsAdded As Integer = 0
        Dim linesAdded As Integer = 0
        Dim polygonsAdded As Integer = 0

        ' Begin tracking the import; Nothing means the import does not proceed.
        Dim previousImport As GisImport = Nothing
        ' previousImport is filled in by BeginGisImport. Together with import it is passed to
        ' EndGisImport in the Finally, so both must stay in scope for the whole method.
        Dim import As GisImport = BeginGisImport(filePath, GisImportFormat.Kml, isSilent, previousImport)
        If import Is Nothing Then Return

        Try
            ' Extract KML content (handles KMZ zip or raw KML)
            Dim kmlContent As String = Nothing

            ' Only a .kmz extension, in any letter case, is treated as a zip archive. Any other
            ' extension is read as plain KML text.
            If Path.GetExtension(filePath).Equals(".kmz", StringComparison.OrdinalIgnoreCase) Then
                kmlContent = ExtractKmlFromKmz(filePath)
                If kmlContent Is Nothing Then
                    ShowImportMessage(isSilent, "No KML document was found inside the KMZ archive.", MsgBoxStyle.Critical, "KMZ Import Error")
                    Exit Sub
                End If
            Else
                kmlContent = File.ReadAllText(filePath)
            End If

            ' Also rejects whitespace-only files, before any XML parsing is tried.
            If String.IsNullOrWhiteSpace(kmlContent) Then
                ShowImportMessage(isSilent, "The KML content is empty or could not be read.", MsgBoxStyle.Exclamation, "Empty File")
                Exit Sub
            End If

            ' Parse XML
            Dim kmlDoc As XDocument
            ' Parsing is wrapped on its own so XML errors get a specific message and log line,
            ' instead of the generic handler at the bottom.
            Try
                Dim xmlRepaired As Boolean = False
                kmlDoc = LoadXmlLeniently(kmlContent, xmlRepaired)
            Catch ex As Exception
                Dim xmlErrMsg As String = "The KML file contains invalid XML:" & vbCrLf & ex.Message
                Log("!!KMZ import XML parse error: " & ex.Message)
                ShowImportMessage(isSilent, xmlErrMsg, MsgBoxStyle.Critical, "KMZ Import Error")
                Exit Sub
            End Try

            ' Build a Style lookup by id so placemarks that use styleUrl can find
            ' the right LineStyle/PolyStyle even when it is defined elsewhere in
            ' the file. StyleMap entries use their 'normal' pair's styleUrl to
            ' follow to the target Style.
            Dim styleLookup As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
            ' Index is keyed case-insensitively by id. When two Style elements share an id, the
            ' first in document order wins. Styles without an id can't be referenced and are
            ' skipped.
            For Each sEl As XElement In kmlDoc.Descendants().Where(Function(el) el.Name.LocalName = "Style")
                Dim styleId As String = If(sEl.Attribute("id")?.Value, String.Empty)
                If Not String.IsNullOrEmpty(styleId) AndAlso Not styleLookup.ContainsKey(styleId) Then
                    styleLookup(styleId) = sEl
                End If
            Next
            ' A StyleMap is resolved only through its Pair whose key is exactly "normal". Its
            ' target must already be in the index: either a Style, or a StyleMap handled earlier
            ' in document order. A StyleMap whose id clashes with an existing entry is ignored.
            For Each smEl As XElement In kmlDoc.Descendants().Where(Function(el) el.Name.LocalName = "StyleMap")
                Dim smId As String = If(smEl.Attribute("id")?.Value, String.Empty)
                If Not String.IsNullOrEmpty(smId) Then
                    Dim pairs = smEl.Elements().Where(Function(el) el.Name.LocalName = "Pair")
                    Dim normalPair = pairs.FirstOrDefault(Function(p) GetKmlChildValue(p, "key") = "normal")
                    If normalPair IsNot Nothing Then
                        ' Only a leading '#' is stripped, so only local references such as
                        ' "#lineStyle" can match. A reference into another file keeps its file
                        ' part and finds nothing.
                        Dim styleUrl As String = GetKmlChildValue(normalPair, "styleUrl").TrimStart("#"c).Trim()
                        If Not String.IsNullOrEmpty(styleUrl) AndAlso styleLookup.ContainsKey(styleUrl) AndAlso Not styleLookup.ContainsKey(smId) Then
                            styleLookup(smId) = styleLookup(styleUrl)
                        End If
                    End If
                End If
            Next

            ' Determine whether any LineString/Polygon lacks an explicit style.
            ' Placemarks whose styleUrl resolves to a lookup entry count as styled
            ' so they do not trigger the fallback dialog unnecessarily.
            Dim needsFallback As Boolean = False
            ' Only direct geometry children of a Placemark are checked, and point-only placemarks
            ' never count. The first line or area placemark with no style, or with a style lacking
            ' both LineStyle and PolyStyle, is enough to ask for a fallback, so the dialog appears
            ' at most once per file.
            For Each pm As XElement In kmlDoc.Descendants().Where(Function(el) el.Name.LocalName = "Placemark")
                If GetKmlChild(pm, "LineString") IsNot Nothing _
                    OrElse GetKmlChild(pm, "Polygon") IsNot Nothing _
                    OrElse GetKmlChild(pm, "MultiGeometry") IsNot Nothing _
                    OrElse GetKmlChild(pm, "Track") IsNot Nothing _
                    OrElse GetKmlChild(pm, "MultiTrack") IsNot Nothing Then
                    Dim pmStyle As XElement = Nothing
                    Dim pmStyleUrl As XElement = GetKmlChild(pm, "styleUrl")
                    If pmStyleUrl IsNot Nothing Then
                        ' A styleUrl that is not in the index leaves pmStyle as Nothing, so the
                        ' inline Style below is tried next.
                        styleLookup.TryGetValue(pmStyleUrl.Value.TrimStart("#"c).Trim(), pmStyle)
                    End If
                    If pmStyle Is Nothing Then pmStyle = GetKmlChild(pm, "Style")
                    If pmStyle Is Nothing OrElse (GetKmlChild(pmStyle, "LineStyle") Is Nothing AndAlso GetKmlChild(pmStyle, "PolyStyle") Is Nothing) Then
                        needsFallback = True
                        Exit For
                    End If
                End If
            Next

            ' Resolve the fallback style, if needed
            ' - Replay path: use savedStyle as-is, skip the dialog.
            ' - Silent path: use the track settings loaded below, no dialog.
            ' - Interactive path: ask with the style dialog.
            Dim fallbackStyle As TrackImportStyle = New TrackImportStyle() With {
                .Color = My.Settings.mapGPXTrackColor,
                .Width = My.Settings.mapGPXTrackWidth,
                .Opacity = My.Settings.mapGPXTrackOpacity
            }
            ' The fallback was seeded from the saved track settings above, so the silent branch
            ' needs no code. A replayed style replaces it entirely.
            If needsFallback Then
                If savedStyle IsNot Nothing Then
                    fallbackStyle = savedStyle
                ElseIf isSilent Then
                    ' The track settings loaded above are used as-is
                Else
                    Using styleDialog As New TrackStyleDialog()
                        ' Cancelling the style dialog abandons the whole import before anything is
                        ' added. The Finally still ends the import.
                        If styleDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                        fallbackStyle.Color = styleDialog.ChosenColor
                        fallbackStyle.Width = styleDialog.ChosenWidth
                        fallbackStyle.Opacity = styleDialog.ChosenOpacity

                        If styleDialog.SaveAsDefault Then
                            My.Settings.mapGPXTrackColor = styleDialog.ChosenColor
                            ' CInt rounds to the nearest whole number, with halves going to the
                            ' even number, so a chosen width of 2.5 is saved as 2. The width used
                            ' for this import stays unrounded.
                            My.Settings.mapGPXTrackWidth = CInt(styleDialog.ChosenWidth)
                            My.Settings.mapGPXTrackOpacity = styleDialog.ChosenOpacity
                            My.Settings.Save()
                        End If
                    End Using
                End If

                ' Remember the resolved fallback style with the import.
                RememberImportStyle(import, fallbackStyle)
            End If

            ' Process each Placemark
            For Each placemark In kmlDoc.Descendants().Where(Function(el) el.Name.LocalName = "Placemark")
                ' Unnamed placemarks share the label "KML Item", so their track labels and tags
                ' can repeat.
                Dim placemarkName As String = GetKmlChildValue(placemark, "name")
                If String.IsNullOrWhiteSpace(placemarkName) Then placemarkName = "KML Item"

                ' Resolve styleUrl to avoid repeated child lookups
                Dim placeStyle As XElement = Nothing
                ' Same resolution order as the fallback check: a referenced style first, then the
                ' placemark's inline Style.
                Dim placeStyleUrl As XElement = GetKmlChild(placemark, "styleUrl")
                If placeStyleUrl IsNot Nothing Then
                    Dim sRef As String = placeStyleUrl.Value.TrimStart("#"c).Trim()
                    styleLookup.TryGetValue(sRef, placeStyle)
                End If
                If placeStyle Is Nothing Then
                    placeStyle = GetKmlChild(placemark, "Style")
                End If

                ' Extract style attributes from the Style element (inline or referenced)
                Dim trackColor As Color = fallbackStyle.Color
                Dim trackWidth As Single = fallbackStyle.Width
                ' Converts a 0–100 percentage to a 0–255 alpha and clamps it. For example, 80
                ' gives 204, and 120 would give 306, which is clamped to 255.
                Dim trackOpacity As Integer = Math.Min(255, Math.Max(0, CInt(fallbackStyle.Opacity * 2.55)))
                ' The fill colour starts as the fallback line colour, not the file's line colour.
                ' Only a PolyStyle changes it.
                Dim polyColor As Color = fallbackStyle.Color
                Dim polyAlpha As Integer = Math.Min(255, Math.Max(0, CInt(CDbl(My.Settings.mapFillInOpacity) * 2.55)))

                If placeStyle IsNot Nothing Then
                    ' LineStyle overrides
                    Dim lineStyleEl As XElement = GetKmlChild(placeStyle, "LineStyle")
                    If lineStyleEl IsNot Nothing Then
                        Dim lineColorStr As String = GetKmlChildValue(lineStyleEl, "color")
                        ' trackOpacity is passed ByRef. A parsable colour replaces it with the
                        ' file's alpha byte. For example, "80FF0000" gives alpha 128 and pure
                        ' blue. An unparsable colour leaves both the colour and the opacity at
                        ' their fallback values.
                        Dim lineParsedColor As Color = ParseKmlColor(lineColorStr, trackOpacity)
                        If Not lineParsedColor.IsEmpty Then trackColor = lineParsedColor

                        Dim lineWidthStr As String = GetKmlChildValue(lineStyleEl, "width")
                        Dim lineWidth As Single
                        ' Width is parsed with the invariant culture, so "2.5" works under any
                        ' locale. Zero, negative or unreadable widths keep the fallback width.
                        If Single.TryParse(lineWidthStr, NumberStyles.Float, CultureInfo.InvariantCulture, lineWidth) AndAlso lineWidth > 0 Then
                            trackWidth = lineWidth
                        End If
                    End If

                    ' PolyStyle overrides
                    Dim polyStyleEl As XElement = GetKmlChild(placeStyle, "PolyStyle")
                    If polyStyleEl IsNot Nothing Then
                        Dim polyColorStr As String = GetKmlChildValue(polyStyleEl, "color")
                        ' Like the line colour, a valid fill colour also overwrites polyAlpha with
                        ' the file's alpha byte.
                        Dim polyParsedColor As Color = ParseKmlColor(polyColorStr, polyAlpha)
                        If Not polyParsedColor.IsEmpty Then
                            polyColor = polyParsedColor
                        ElseIf GetKmlChildValue(polyStyleEl, "colorMode").Equals("random", StringComparison.OrdinalIgnoreCase) Then
                            ' colorMode random: generate a color from the placemark name hash.
                            polyColor = DeriveKmlRandomColor(placemarkName)
                        End If
                    End If
                End If

                ' Extract APRS symbol data from ExtendedData if present.
                Dim aprsTable As String = "/"
                ' Both symbol parts default to "/". A value from ExtendedData is only accepted
                ' when it is exactly one character. Each matching entry overwrites the earlier
                ' one, so the last entry wins.
                Dim aprsCode As String = "/"
                Dim extDataEl As XElement = GetKmlChild(placemark, "ExtendedData")
                If extDataEl IsNot Nothing Then
                    ' Any child element with a matching name attribute is used, whatever its
                    ' element name. The value is read from its "value" child.
                    For Each dataEl As XElement In extDataEl.Elements()
                        Dim dataName As String = If(dataEl.Attribute("name")?.Value, "")
                        Dim dataVal As String = GetKmlChildValue(dataEl, "value")
                        If dataName = "aprs-symbol-table" AndAlso dataVal.Length = 1 Then aprsTable = dataVal
                        If dataName = "aprs-symbol-code" AndAlso dataVal.Length = 1 Then aprsCode = dataVal
                    Next
                End If

                ' Point
                Dim pointEl As XElement = GetKmlChild(placemark, "Point")
                If pointEl IsNot Nothing Then
                    Dim coordStr As String = GetKmlChildValue(pointEl, "coordinates")
                    ' Only the first valid coordinate is used. A Point with no valid coordinate
                    ' adds nothing and isn't counted.
                    Dim firstPt As PointLatLng? = ParseKmlFirstPoint(coordStr)
                    If firstPt.HasValue Then
                        AddKmlMarker(firstPt.Value, placemarkName, aprsTable, aprsCode)
                        pointsAdded += 1
                    End If
                End If

                ' LineString
                Dim lineEl As XElement = GetKmlChild(placemark, "LineString")
                If lineEl IsNot Nothing Then
                    Dim lineCoordStr As String = GetKmlChildValue(lineEl, "coordinates")
                    ' Only counted when the helper reports that it added a line.
                    If AddKmlPolyline(lineCoordStr, placemarkName, trackColor, trackOpacity, trackWidth) Then
                        linesAdded += 1
                    End If
                End If

                ' Track (gx:Track)
                Dim trackEl As XElement = GetKmlChild(placemark, "Track")
                If trackEl IsNot Nothing Then
                    ' gx:Track matches here because child lookups compare local names only,
                    ' ignoring the namespace.
                    If AddKmlTrack(trackEl, placemarkName, trackColor, trackOpacity, trackWidth) Then
                        linesAdded += 1
                    End If
                End If

                ' MultiTrack (gx:MultiTrack)
                Dim multiTrackEl As XElement = GetKmlChild(placemark, "MultiTrack")
                If multiTrackEl IsNot Nothing Then
                    ' The name counter restarts at zero for each container, so numbering of the
                    ' parts inside starts again for every placemark.
                    Dim mtfKmlNameCounter As Integer = 0
                    ProcessKmlGeometries(multiTrackEl, placemarkName, trackColor, trackOpacity, trackWidth,
                                  polyColor, polyAlpha, aprsTable, aprsCode,
                                  pointsAdded, linesAdded, polygonsAdded, mtfKmlNameCounter)
                End If

                ' Polygon
                Dim polyEl As XElement = GetKmlChild(placemark, "Polygon")
                If polyEl IsNot Nothing Then
                    ' A polygon receives both the line settings for its outline and the fill
                    ' colour and alpha.
                    If AddKmlPolygon(polyEl, placemarkName, trackColor, trackOpacity, trackWidth, polyColor, polyAlpha) Then
                        polygonsAdded += 1
                    End If
                End If

                ' MultiGeometry
                Dim multiGeoEl As XElement = GetKmlChild(placemark, "MultiGeometry")
                ' The geometry checks are independent rather than exclusive. A placemark holding
                ' several direct geometry types adds each of them.
                If multiGeoEl IsNot Nothing Then
                    Dim mgfKmlNameCounter As Integer = 0
                    ProcessKmlGeometries(multiGeoEl, placemarkName, trackColor, trackOpacity, trackWidth,
                                  polyColor, polyAlpha, aprsTable, aprsCode,
                                  pointsAdded, linesAdded, polygonsAdded, mgfKmlNameCounter)
                End If
            Next

            ' Zoom to show the imported content
            If Not isSilent Then
                ' Lines and polygons take precedence: when any were added, the view fits the
                ' routes overlay, even if points were added too. Points alone fit the markers
                ' instead. Silent imports keep the current view, but the map is still redrawn.
                If linesAdded > 0 OrElse polygonsAdded > 0 Then
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf pointsAdded > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If
            End If
            MapControl1.Invalidate()

            ' Show results
            If pointsAdded = 0 AndAlso linesAdded = 0 AndAlso polygonsAdded = 0 Then
                ' The empty result goes through ShowImportMessage with the silent flag. The
                ' success summary, by contrast, is skipped entirely when silent.
                ShowImportMessage(isSilent, "The file was parsed successfully but contained no mappable data.", MsgBoxStyle.Information, "Nothing to Display")
            ElseIf Not isSilent Then
                Dim kmlResultMsg As New StringBuilder("KMZ/KML import complete:" & vbCrLf)
                ' Only nonzero counts are listed. The all-zero case was handled above.
                If pointsAdded > 0 Then kmlResultMsg.AppendLine("  Points:   " & pointsAdded)
                If linesAdded > 0 Then kmlResultMsg.AppendLine("  Lines:    " & linesAdded)
                If polygonsAdded > 0 Then kmlResultMsg.AppendLine("  Polygons: " & polygonsAdded)
                CenteredMessageBox.Show(Me, kmlResultMsg.ToString(), "KMZ/KML Imported", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' The inner exception's message, when there is one, is added to both the log and the
            ' user message on a new line.
            Dim innerMsg As String = If(ex.InnerException IsNot Nothing, vbCrLf & ex.InnerException.Message, String.Empty)
            Log("!!Error in ImportKMZ: " & ex.Message & innerMsg)
            ShowImportMessage(isSilent, "Error loading KMZ/KML file:" & vbCrLf & ex.Message & innerMsg, MsgBoxStyle.Critical, "KMZ Import Error")
        Finally
            EndGisImport(import, previousImport)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the primary KML document from a KMZ (ZIP) archive.
    ''' Prefers doc.kml at the zip root; falls back to the first .kml at the
    ''' archive root; then any .kml anywhere inside the archive.
    ''' </summary>
    ''' <param name="kmzPath">The full path to the .kmz file.</param>
    ''' <returns>The KML content as a string, or Nothing if no KML document was found.</returns>
    Private Function ExtractKmlFromKmz(kmzPath As String) As String
        ' The reader is fully drained inside the nested Using blocks, so the text is complete
        ' before the archive and file stream are closed.
        Using fs As New FileStream(kmzPath, FileMode.Open, FileAccess.Read)
            Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                ' 1. Prefer the canonical doc.kml at the archive root
                Dim entry As ZipArchiveEntry = zip.GetEntry("doc.kml")

                ' 2. Fall back to the first .kml at the archive root
                If entry Is Nothing Then
                    ' An entry counts as being at the root when its full name has no "/". Among
                    ' several root .kml files, the first in the archive's entry order wins.
                    entry = zip.Entries.FirstOrDefault(Function(e)
                                                           Return e.FullName.EndsWith(".kml", StringComparison.OrdinalIgnoreCase) _
                                                               AndAlso Not e.FullName.Contains("/")
                                                       End Function)
                End If

                ' 3. Fall back to any .kml anywhere in the archive
                If entry Is Nothing Then
                    entry = zip.Entries.FirstOrDefault(Function(e) e.FullName.EndsWith(".kml", StringComparison.OrdinalIgnoreCase))
                End If

                If entry Is Nothing Then Return Nothing

                ' StreamReader decodes as UTF-8 unless the entry starts with a byte order mark for
                ' another encoding.
                Using reader As New StreamReader(entry.Open())
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the first child element with a matching local name from a KML element.
    ''' </summary>
    ''' <param name="parent">The parent XElement to search within.</param>
    ''' <param name="localName">The local name of the child element to find.</param>
    ''' <returns>The matching child XElement, or Nothing if not found.</returns>
    Private Function GetKmlChild(parent As XElement, localName As String) As XElement
        ' Matching on LocalName ignores namespaces, so both kml: and gx: elements are found. Only
        ' direct children are searched, never deeper descendants.
        Return parent.Elements().FirstOrDefault(Function(el) el.Name.LocalName = localName)
    End Function

    ''' <summary>
    ''' Returns the trimmed text content of the first child element with a matching local name.
    ''' </summary>
    ''' <param name="parent">The parent XElement to search within.</param>
    ''' <param name="localName">The local name of the child element whose value is needed.</param>
    ''' <returns>The trimmed text, or an empty string if not found.</returns>
    Private Function GetKmlChildValue(parent As XElement, localName As String) As String
        Dim child As XElement = GetKmlChild(parent, localName)
        ' A missing child yields an empty string rather than Nothing, so callers can call string
        ' methods such as Equals on the result without a null check.
        If child Is Nothing Then Return String.Empty
        Return child.Value.Trim()
    End Function

    ''' <summary>
    ''' Parses a KML coordinate string into a list of GMap.NET PointLatLng.
    ''' KML format: "lon,lat[,alt] lon,lat[,alt] ..." separated by whitespace.
    ''' </summary>
    ''' <param name="coordStr">The raw coordinate text from a KML "coordinates" element.</param>
    ''' <returns>A list of PointLatLng values. Invalid pairs are skipped.</returns>
    Private Function ParseKmlCoordinates(coordStr As String) As List(Of PointLatLng)
        Dim points As New List(Of PointLatLng)
        ' Returns an empty list, never Nothing, so callers can test Count directly.
        If String.IsNullOrWhiteSpace(coordStr) Then Return points

        ' Normalize spaces around commas so "lon , lat , alt" tokenizes cleanly
        coordStr = Regex.Replace(coordStr, "\s*,\s*", ",")

        ' Tuples are split on any whitespace, and empty pieces are dropped. For example,
        ' "-122.08,37.42,0   -122.09 , 37.43" becomes two tokens after normalising the spaces
        ' around commas.
        Dim tokens As String() = coordStr.Trim().Split(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        For Each token As String In tokens
            ' The first two fields are longitude then latitude. Altitude and any further fields
            ' are ignored. A token with only one field is skipped.
            Dim parts As String() = token.Split(","c)
            If parts.Length >= 2 Then
                Dim lonVal, latVal As Double
                If Double.TryParse(parts(0).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, lonVal) _
                    AndAlso Double.TryParse(parts(1).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, latVal) Then
                    ' Validate geographic range
                    If Math.Abs(latVal) <= 90 AndAlso Math.Abs(lonVal) <= 180 Then
                        ' PointLatLng takes latitude first, so the order is swapped from KML's
                        ' lon,lat. Pairs outside ±90 latitude or ±180 longitude are dropped
                        ' silently.
                        points.Add(New PointLatLng(latVal, lonVal))
                    End If
                End If
            End If
        Next

        Return points
    End Function

    ''' <summary>
    ''' Extracts the first point from a KML coordinate string.
    ''' </summary>
    ''' <param name="coordStr">The raw coordinate text from a KML "coordinates" element.</param>
    ''' <returns>The first PointLatLng parsed, or Nothing if no valid point was found.</returns>
    Private Function ParseKmlFirstPoint(coordStr As String) As PointLatLng?
        ' Parses the whole string and keeps only the first valid point, so invalid leading tuples
        ' are skipped rather than failing.
        Dim pts As List(Of PointLatLng) = ParseKmlCoordinates(coordStr)
        If pts.Count > 0 Then Return pts(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses a KML color string (8-digit hex "aabbggrr") to a WinForms Color.
    ''' KML color format is alpha-blue-green-red.
    ''' </summary>
    ''' <param name="kmlColor">The KML color string (e.g. "FF0000FF" for opaque red).</param>
    ''' <param name="outAlpha">Returns the alpha channel value (0-255).</param>
    ''' <returns>The parsed Color, or Color.Empty if parsing failed.</returns>
    Private Function ParseKmlColor(kmlColor As String, ByRef outAlpha As Integer) As Color
        ' Strings shorter than 8 characters are rejected. Anything after the first eight is
        ' ignored.
        If Not String.IsNullOrEmpty(kmlColor) AndAlso kmlColor.Length >= 8 Then
            Try
                ' All four channels are converted before outAlpha is assigned, so a non-hex digit
                ' throws and leaves the caller's alpha unchanged.
                Dim a As Integer = Convert.ToInt32(kmlColor.Substring(0, 2), 16)
                Dim b As Integer = Convert.ToInt32(kmlColor.Substring(2, 2), 16)
                Dim g As Integer = Convert.ToInt32(kmlColor.Substring(4, 2), 16)
                Dim r As Integer = Convert.ToInt32(kmlColor.Substring(6, 2), 16)
                outAlpha = a
                ' The returned colour is always fully opaque. The file's alpha is passed back only
                ' through outAlpha.
                Return Color.FromArgb(r, g, b)
            Catch
            End Try
        End If
        Return Color.Empty
    End Function

    ''' <summary>
    ''' Derives a deterministic color from a name string by hashing it and
    ''' mapping the result to a hue sector with fixed saturation and lightness.
    ''' </summary>
    ''' <param name="name">The placemark name to hash.</param>
    ''' <returns>A deterministic Color derived from the name.</returns>
    Private Function DeriveKmlRandomColor(name As String) As Color
        ' Cheap djb2-style hash so the same name always produces the same color.
        Dim hash As ULong = 5381UL
        ' Characters are upper-cased first, so names that differ only in case get the same colour.
        ' Masking to 32 bits each round keeps the hash small enough that the next shift by 5 plus
        ' add stays within a ULong.
        For Each ch As Char In If(name, String.Empty)
            hash = ((hash << 5) + hash) Xor CULng(AscW(Char.ToUpperInvariant(ch)))
            hash = hash And &HFFFFFFFFUL
        Next

        ' Maps the hash to 0–359 degrees, then to a sector position between 0 and just under 6.
        ' For example, "A" hashes to 177636, and 177636 mod 360 is 156, which gives 2.6: sector 2,
        ' fraction 0.6.
        Dim hue As Single = (hash Mod 360UL) / 60.0F
        Dim sector As Integer = CInt(Math.Floor(hue)) Mod 6
        Dim fraction As Single = hue - CSng(Math.Floor(hue))
        Dim sat As Single = 0.85F
        ' This value acts as the lowest channel level in every sector, so no generated colour has
        ' a channel near zero.
        Dim light As Single = 0.2975F

        Dim s1 As Single = sat * (1.0F - 0.65F * fraction)
        Dim s2 As Single = sat * (1.0F - 0.65F * (1.0F - fraction))

        ' In each sector one channel is at the full level of 0.85, one sits at the low level, and
        ' one ramps between them. Continuing the "A" example, sector 2 gives red 0.2975, green
        ' 0.85 and blue s2 of about 0.629, which is RGB 76, 217, 160.
        Dim r1, g1, b1 As Single
        Select Case sector
            Case 0 : r1 = sat : g1 = s2 : b1 = light
            Case 1 : r1 = s1 : g1 = sat : b1 = light
            Case 2 : r1 = light : g1 = sat : b1 = s2
            Case 3 : r1 = light : g1 = s1 : b1 = sat
            Case 4 : r1 = s2 : g1 = light : b1 = sat
            Case Else : r1 = sat : g1 = light : b1 = s1
        End Select

        Return Color.FromArgb(CInt(r1 * 255), CInt(g1 * 255), CInt(b1 * 255))
    End Function

    ''' <summary>
    ''' Creates and adds a single point marker from a KML placemark.
    ''' </summary>
    ''' <param name="location">The geographic coordinate for the marker.</param>
    ''' <param name="name">The display name (tooltip label) for the marker.</param>
    Private Sub AddKmlMarker(location As PointLatLng, name As String, Optional symbolTable As String = "/", Optional symbolCode As String = "/")
        ' A zero course and false are passed to every imported marker.
        Dim marker = New MapIcon(location, symbolTable, symbolCode, name, 0.0, False)
        ' The temporary font is cloned before disposal, so the tooltip keeps a live font of its
        ' own.
        Using fDefault As Font = New Font("Arial", 10, FontStyle.Regular)
            marker.ToolTip.Font = CType(fDefault.Clone(), Font)
        End Using
        marker.ToolTipMode = CType(My.Settings.mapGPXWaypointText, MarkerTooltipMode)
        ' The counter is Shared and only ever increases, so tags such as "kmzwpt0" and "kmzwpt1"
        ' stay distinct across all imports in the session.
        marker.Tag = "kmzwpt" & _GPXwaypointCounter.ToString
        _GPXwaypointCounter += 1
        marker.TooltipStyle = TooltipStyle.Rounded
        marker.TooltipCornerRadius = 0.0F
        marker.TooltipBackColor = CType(My.Settings.mapTooltipBackgroundColor, Color)
        ' The opacity setting is a percentage, converted here to a 0–1 fraction. The same value is
        ' used for the border.
        marker.TooltipBackOpacity = CType(My.Settings.mapTooltipOpacity / 100, Single)
        marker.TooltipBorderColor = CType(My.Settings.mapTooltipBorderColor, Color)
        marker.TooltipBorderOpacity = CType(My.Settings.mapTooltipOpacity / 100, Single)
        marker.TooltipBorderWidth = 1.0F
        marker.TooltipTextColor = CType(My.Settings.mapTooltipFontColor, Color)
        marker.TooltipLeaderLine = True
        marker.TooltipLeaderLineWidth = 1.0F
        ' Anchors the leader line at the centre of the icon, half the configured icon size on each
        ' axis.
        marker.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2))
        marker.ToolTip.Format.LineAlignment = StringAlignment.Center
        marker.ToolTip.Format.Alignment = StringAlignment.Center
        marker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
        marker.TooltipMaxWidth = 0
        marker.TooltipPaddingH = 3
        marker.TooltipPaddingV = 3

        GisImportRegistry.AddWaypoint(marker)
    End Sub

    ''' <summary>
    ''' Adds a visible label marker at the midpoint of a track, displaying the track name as a tooltip.
    ''' </summary>
    ''' <param name="points">The track points used to determine the label placement.</param>
    ''' <param name="trackName">The name to display on the label (derived from the KML placemark name).</param>
    Private Sub AddTrackLabelMarker(points As List(Of PointLatLng), trackName As String)
        ' An empty point list adds no label.
        If points.Count = 0 Then Exit Sub
        ' Integer division picks the middle index: 5 points give index 2. With an even count it
        ' takes the upper of the two middle points, so 4 points also give index 2.
        Dim midPoint As PointLatLng = points(points.Count \ 2)

        Dim labelMarker = New MapIcon(midPoint, "/", "/", trackName, 0.0, False)
        ' The tag is built from the name alone, so tracks with the same name get identical label
        ' tags.
        labelMarker.Tag = "tracklabel:" & trackName
        labelMarker.TooltipStyle = TooltipStyle.Rounded
        labelMarker.TooltipCornerRadius = 0.0F
        labelMarker.TooltipBackColor = CType(My.Settings.mapTooltipBackgroundColor, Color)
        labelMarker.TooltipBackOpacity = CType(My.Settings.mapTooltipOpacity / 100, Single)
        labelMarker.TooltipBorderColor = CType(My.Settings.mapTooltipBorderColor, Color)
        labelMarker.TooltipBorderOpacity = CType(My.Settings.mapTooltipOpacity / 100, Single)
        labelMarker.TooltipBorderWidth = 1.0F
        labelMarker.TooltipTextColor = CType(My.Settings.mapTooltipFontColor, Color)
        labelMarker.TooltipLeaderLine = True
        labelMarker.TooltipLeaderLineWidth = 1.0F
        labelMarker.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2))
        labelMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
        labelMarker.ToolTip.Format.Alignment = StringAlignment.Center
        labelMarker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
        labelMarker.TooltipMaxWidth = 0
        labelMarker.TooltipPaddingH = 3
        labelMarker.TooltipPaddingV = 3

        ' Labels are registered through their own registry call, separate from the waypoints added
        ' by AddKmlMarker.
        GisImportRegistry.AddTrackLabel(labelMarker)
    End Sub


#End Region
End Class
