Imports System.Globalization
Imports System.IO
Imports System.Xml

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter


    Private Sub ImportGpxFile(gpxFilePath As String, isSilent As Boolean, savedStyle As TrackImportStyle)
        Dim waypointsImported As Integer = 0
        Dim tracksImported As Integer = 0
        Dim routesImported As Integer = 0

        Dim import As GisImport = Nothing
        ' BeginGisImport hands back pretracked and fills import; when pretracked is Nothing the
        ' whole import is skipped without any message, and EndGisImport is not called either.
        Dim pretracked = BeginGisImport(gpxFilePath, GisImportFormat.Gpx, isSilent, import)
        If pretracked IsNot Nothing Then
        Try
            Dim gpxContent As String = File.ReadAllText(gpxFilePath)
            ' A file holding only whitespace counts as empty; the Return still passes through the
            ' Finally block, so EndGisImport runs on this path and on every later early Return.
            If String.IsNullOrWhiteSpace(gpxContent) Then
                ShowImportMessage(isSilent, "The selected GPX file is empty.", MsgBoxStyle.Exclamation, "Empty File")
                Return
            End If

            'GPX is XML and may contain invalid or out-of-range data that would
            'fail strict parsing and block the whole import. Sanitize it first;
            '"itemsSkipped" comes back with the count of invalid points/waypoints
            'dropped so an otherwise valid file still imports.
            Dim itemsSkipped As Integer = 0
            gpxContent = SanitizeGpxForImport(gpxContent, itemsSkipped)

            ' The deserializer reads the sanitized text, so points with bad coordinates and
            ' elements with bad values are already gone by this point.
            Dim gpx As GMap.NET.gpxType = MapControl1.Manager.DeserializeGPX(gpxContent)
            If gpx Is Nothing Then
                ShowImportMessage(isSilent, "The GPX file could not be parsed. It may be corrupt or in an unsupported format.", MsgBoxStyle.Critical, "Parse Error")
                Return
            End If

            'Pre-read track <name>, <extensions><color/><width/><opacity/></extensions>
            'so the track color/width/opacity from a previous session is reproduced. GPX 1.1 custom
            'elements aren't in the GMap.NET deserialization schema — the deserializer silently
            'skips them — so we read them with a second XDocument pass.
            Dim trackColorMap As New Dictionary(Of String, System.Drawing.Color)(StringComparer.Ordinal)
            Dim trackWidthMap As New Dictionary(Of String, Single)(StringComparer.Ordinal)
            Dim trackOpacityMap As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            Try
                ' Only the GPX 1.1 namespace is searched, which also covers GPX 1.0 and
                ' namespace-less files because SanitizeGpxForImport has already moved their
                ' elements into the 1.1 namespace.
                Dim prNs As XNamespace = Gpx11Namespace
                Dim prDoc = XDocument.Parse(gpxContent)
                ' Tracks and routes share one set of maps keyed by trimmed, case-sensitive name;
                ' tracks are read first, so a route with the same name as a track overwrites that
                ' track's entries.
                For Each trkEl In prDoc.Descendants(prNs + "trk").Concat(prDoc.Descendants(prNs + "rte"))
                    Dim trackEl = trkEl
                    Dim nameEl = trackEl.Element(prNs + "name")
                    If nameEl Is Nothing Then Continue For
                    Dim trkName = nameEl.Value.Trim()
                    If String.IsNullOrEmpty(trkName) Then Continue For
                    Dim extensions = trackEl.Element(prNs + "extensions")
                    If extensions Is Nothing Then Continue For
                    Dim colorHex = extensions.Element(prNs + "color")?.Value.Trim()
                    Dim rV, gV, bV As Integer
                    ' Exactly six hex digits with no leading '#' are accepted, e.g. "FF8000" gives
                    ' R 255, G 128, B 0; "#FF8000" is seven characters long and is ignored. The
                    ' alpha of this colour is replaced later by the opacity.
                    If Not String.IsNullOrEmpty(colorHex) AndAlso colorHex.Length = 6 _
                        AndAlso Integer.TryParse(colorHex.Substring(0, 2), NumberStyles.HexNumber, Nothing, rV) _
                        AndAlso Integer.TryParse(colorHex.Substring(2, 2), NumberStyles.HexNumber, Nothing, gV) _
                        AndAlso Integer.TryParse(colorHex.Substring(4, 2), NumberStyles.HexNumber, Nothing, bV) Then
                        trackColorMap(trkName) = System.Drawing.Color.FromArgb(rV, gV, bV)
                    End If
                    Dim widthTxt = extensions.Element(prNs + "width")?.Value.Trim()
                    Dim widthVal As Single
                    ' Invariant culture with NumberStyles.Float means "2.5" is accepted, while
                    ' "2,5" fails because thousands separators aren't allowed. Zero and negative
                    ' widths are dropped.
                    If Not String.IsNullOrEmpty(widthTxt) _
                        AndAlso Single.TryParse(widthTxt, NumberStyles.Float, CultureInfo.InvariantCulture, widthVal) _
                        AndAlso widthVal > 0 Then
                        trackWidthMap(trkName) = widthVal
                    End If
                    Dim opacityTxt = extensions.Element(prNs + "opacity")?.Value.Trim()
                    Dim opacityVal As Integer
                    ' Opacity is a whole percentage from 0 to 100; "50.5" or "120" are ignored and
                    ' the track falls back to the chosen style.
                    If Not String.IsNullOrEmpty(opacityTxt) _
                        AndAlso Integer.TryParse(opacityTxt, NumberStyles.Integer, CultureInfo.InvariantCulture, opacityVal) _
                        AndAlso opacityVal >= 0 AndAlso opacityVal <= 100 Then
                        trackOpacityMap(trkName) = opacityVal
                    End If
                Next
            Catch
                'style maps keep whatever was read before the error
            End Try

            ' --- Determine if any tracks/routes are missing extension values ---
            Dim needsStyleDialog As Boolean = False
            ' A style has to be chosen only when some drawable track or route lacks a colour or
            ' width of its own; a missing opacity alone never triggers it. Unnamed items map to
            ' "", which the maps never contain because the pre-read skips empty names, so any
            ' unnamed track or route forces the choice.
            If gpx.trk IsNot Nothing Then
                For Each trkCheck In gpx.trk
                    If trkCheck Is Nothing OrElse trkCheck.trkseg Is Nothing OrElse trkCheck.trkseg.Length = 0 Then Continue For
                    Dim nm As String = If(Not String.IsNullOrWhiteSpace(trkCheck.name), trkCheck.name.Trim(), "")
                    If Not trackColorMap.ContainsKey(nm) OrElse Not trackWidthMap.ContainsKey(nm) Then
                        needsStyleDialog = True
                        Exit For
                    End If
                Next
            End If
            If Not needsStyleDialog AndAlso gpx.rte IsNot Nothing Then
                For Each rteCheck In gpx.rte
                    If rteCheck Is Nothing OrElse rteCheck.rtept Is Nothing OrElse rteCheck.rtept.Length = 0 Then Continue For
                    Dim nm As String = If(Not String.IsNullOrWhiteSpace(rteCheck.name), rteCheck.name.Trim(), "")
                    If Not trackColorMap.ContainsKey(nm) OrElse Not trackWidthMap.ContainsKey(nm) Then
                        needsStyleDialog = True
                        Exit For
                    End If
                Next
            End If

            ' Settings defaults apply when every track carries its own colour and width, and also
            ' in silent mode when no savedStyle was passed in.
            Dim chosenStyle As TrackImportStyle = New TrackImportStyle() With {
                .Color = My.Settings.mapGPXTrackColor,
                .Width = My.Settings.mapGPXTrackWidth,
                .Opacity = My.Settings.mapGPXTrackOpacity
            }
            If needsStyleDialog Then
                ' A style passed in by the caller is reused without showing the dialog, even when
                ' the import isn't silent.
                If savedStyle IsNot Nothing Then
                    'Reuse the style chosen earlier
                    chosenStyle = savedStyle
                ElseIf Not isSilent Then
                    Using dlg As New TrackStyleDialog()
                        If dlg.ShowDialog(Me) = DialogResult.OK Then
                            chosenStyle.Color = dlg.ChosenColor
                            chosenStyle.Width = dlg.ChosenWidth
                            chosenStyle.Opacity = dlg.ChosenOpacity
                            If dlg.SaveAsDefault Then
                                My.Settings.mapGPXTrackColor = dlg.ChosenColor
                                ' CInt rounds the width half to even before it is stored, e.g. 2.5
                                ' becomes 2 and 3.5 becomes 4.
                                My.Settings.mapGPXTrackWidth = CInt(dlg.ChosenWidth)
                                My.Settings.mapGPXTrackOpacity = dlg.ChosenOpacity
                                My.Settings.Save()
                            End If
                        Else
                            ' Nothing has been added to the map yet, so a cancel leaves the map
                            ' unchanged; the Finally block still runs.
                            Return  'user cancelled — abort import
                        End If
                    End Using
                End If
                ' Reached whenever a style had to be chosen, whether it came from savedStyle, from
                ' the dialog or from the settings defaults, but not after a cancel.
                RememberImportStyle(pretracked, chosenStyle)
            End If

            If gpx.wpt IsNot Nothing Then
                For Each wpt In gpx.wpt
                    If wpt IsNot Nothing Then
                        ' The GPX sym text is used as a two-character APRS symbol: the first
                        ' character is the table and the second is the code, e.g. "\k" gives table
                        ' "\" and code "k". Any other length keeps "/" for both.
                        Dim gpxSym As String = If(wpt.sym, "")
                        Dim aprsSymbolTable As String = "/"
                        Dim aprsSymbolCode As String = "/"
                        If gpxSym.Length = 2 Then
                            aprsSymbolTable = gpxSym.Substring(0, 1)
                            aprsSymbolCode = gpxSym.Substring(1, 1)
                        End If
                        Dim wptName As String = If(Not String.IsNullOrWhiteSpace(wpt.name), wpt.name, "WPT")
                        ' The shared counter makes tags unique across imports, because it is never
                        ' reset in this code: the first waypoint gets "gpxwpt0", the next
                        ' "gpxwpt1", and so on.
                        Dim m As MapIcon = New MapIcon(New GMap.NET.PointLatLng(wpt.lat, wpt.lon), aprsSymbolTable, aprsSymbolCode, wptName, 0, False) With {
                            .ToolTipMode = My.Settings.mapGPXWaypointText,
                            .Tag = "gpxwpt" & _GPXwaypointCounter.ToString
                        }
                        _GPXwaypointCounter += 1
                        m.TooltipStyle = TooltipStyle.Rounded
                        m.TooltipCornerRadius = 0.0
                        m.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
                        ' VB's / does floating division, so a setting of 80 gives an opacity of
                        ' 0.8.
                        m.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100
                        m.TooltipBorderColor = My.Settings.mapTooltipBorderColor
                        m.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100
                        m.TooltipBorderWidth = 1.0
                        m.TooltipTextColor = My.Settings.mapTooltipFontColor
                        m.TooltipLeaderLine = True
                        m.TooltipLeaderLineWidth = 1.0
                        ' The leader line is anchored at the icon's centre: with a 32-pixel icon
                        ' the offset is (16, 16).
                        m.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2))
                        m.ToolTip.Format.LineAlignment = StringAlignment.Center
                        m.ToolTip.Format.Alignment = StringAlignment.Center
                        ' Each marker gets its own Font copy, so disposing one marker's font can't
                        ' affect the shared tooltip font or other markers.
                        m.TooltipFont = CType(GetTooltipFont().Clone(), Font)
                        m.TooltipMaxWidth = 0
                        m.TooltipPaddingH = 3
                        m.TooltipPaddingV = 3

                        GisImportRegistry.AddWaypoint(m)
                        waypointsImported += 1
                    End If
                Next
            End If

            If gpx.trk IsNot Nothing Then
                For Each trk In gpx.trk
                    Dim trkObj = trk
                    ' All segments of a track are joined into one coordinate list, so the line
                    ' runs straight from the end of one segment to the start of the next.
                    If trkObj IsNot Nothing AndAlso trkObj.trkseg IsNot Nothing AndAlso trkObj.trkseg.Length > 0 Then
                        Dim coords As List(Of GMap.NET.PointLatLng) = New List(Of GMap.NET.PointLatLng)()
                        For Each seg In trkObj.trkseg
                            If seg IsNot Nothing AndAlso seg.trkpt IsNot Nothing Then
                                For Each p In seg.trkpt
                                    If p IsNot Nothing Then
                                        coords.Add(New GMap.NET.PointLatLng(p.lat, p.lon))
                                    End If
                                Next
                            End If
                        Next
                        ' At least two points are needed to draw a line; a track with fewer is
                        ' dropped silently and isn't counted as imported or skipped.
                        If coords.Count >= 2 Then
                            ' The fallback number comes from the tracks imported so far, e.g. an
                            ' unnamed track that is the third one drawn becomes "Track 3"; tracks
                            ' dropped for having too few points don't advance it.
                            Dim bestTrackName As String = If(String.IsNullOrWhiteSpace(trkObj.name), "Track " & (tracksImported + 1).ToString, trkObj.name.Trim())
                            Dim trkOpacityPct As Integer
                            ' Each style value is looked up on its own, so a track with a colour
                            ' in the file but no width takes the file colour and the chosen width.
                            If Not trackOpacityMap.TryGetValue(bestTrackName, trkOpacityPct) Then trkOpacityPct = chosenStyle.Opacity
                            ' Percent is scaled to 0–255 and clamped: 100 gives 255, while 50
                            ' gives 127.5, which CInt rounds half to even to 128.
                            Dim trkStrokeAlpha As Integer = Math.Min(255, Math.Max(0, CInt(trkOpacityPct * 2.55)))
                            Dim trkColor As System.Drawing.Color
                            If Not trackColorMap.TryGetValue(bestTrackName, trkColor) Then trkColor = chosenStyle.Color
                            Dim trkWidth As Single
                            If Not trackWidthMap.TryGetValue(bestTrackName, trkWidth) Then trkWidth = chosenStyle.Width
                            Dim trkPen As Pen = New Pen(System.Drawing.Color.FromArgb(trkStrokeAlpha, trkColor)) With {
                                .Width = trkWidth
                            }
                            Dim route As GMap.NET.WindowsForms.GMapRoute = New GMap.NET.WindowsForms.GMapRoute(coords, bestTrackName) With {
                                .Stroke = trkPen,
                                .IsHitTestVisible = True
                            }
                            GisImportRegistry.AddRoute(route)
                            ' The label marker gets the same name as the line, so both are
                            ' identified by bestTrackName.
                            AddTrackLabelMarker(coords, bestTrackName)
                            tracksImported += 1
                        End If
                    End If
                Next
            End If

            If gpx.rte IsNot Nothing Then
                For Each rte In gpx.rte
                    Dim rteObj = rte
                    ' Routes have no segments; their rtept list is the whole line and follows the
                    ' same two-point rule as tracks.
                    If rteObj IsNot Nothing AndAlso rteObj.rtept IsNot Nothing AndAlso rteObj.rtept.Length > 0 Then
                        Dim coords As List(Of GMap.NET.PointLatLng) = New List(Of GMap.NET.PointLatLng)()
                        For Each p In rteObj.rtept
                            If p IsNot Nothing Then
                                coords.Add(New GMap.NET.PointLatLng(p.lat, p.lon))
                            End If
                        Next
                        If coords.Count >= 2 Then
                            ' Route numbering is separate from track numbering, so an unnamed
                            ' first route is "Route 1" even after several tracks.
                            Dim bestRouteName As String = If(Not String.IsNullOrWhiteSpace(rteObj.name), rteObj.name.Trim(), "Route " & (routesImported + 1).ToString)
                            Dim rteOpacityPct As Integer
                            If Not trackOpacityMap.TryGetValue(bestRouteName, rteOpacityPct) Then rteOpacityPct = chosenStyle.Opacity
                            ' Same opacity scaling as for tracks, e.g. 30 percent gives 76.5,
                            ' which rounds to 76.
                            Dim rteStrokeAlpha As Integer = Math.Min(255, Math.Max(0, CInt(rteOpacityPct * 2.55)))
                            Dim rteColor As System.Drawing.Color
                            If Not trackColorMap.TryGetValue(bestRouteName, rteColor) Then rteColor = chosenStyle.Color
                            Dim rteWidth As Single
                            If Not trackWidthMap.TryGetValue(bestRouteName, rteWidth) Then rteWidth = chosenStyle.Width
                            Dim rtePen As Pen = New Pen(System.Drawing.Color.FromArgb(rteStrokeAlpha, rteColor)) With {
                                .Width = rteWidth
                            }
                            Dim route As GMap.NET.WindowsForms.GMapRoute = New GMap.NET.WindowsForms.GMapRoute(coords, bestRouteName) With {
                                .Stroke = rtePen,
                                .IsHitTestVisible = True
                            }
                            GisImportRegistry.AddRoute(route)
                            AddTrackLabelMarker(coords, bestRouteName)
                            routesImported += 1
                        End If
                    End If
                Next
            End If

            ' Lines take precedence when zooming; waypoints decide the view only when no track or
            ' route was drawn. Silent imports never move the view.
            If Not isSilent Then
                If tracksImported > 0 OrElse routesImported > 0 Then
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf waypointsImported > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If
            End If
            ' The map is redrawn even in silent mode, so the new items appear without a zoom.
            MapControl1.Invalidate()

            If waypointsImported = 0 AndAlso tracksImported = 0 AndAlso routesImported = 0 Then
                ' This message is passed on whatever isSilent is, and it mentions skipped items so
                ' the user can tell that sanitizing may have removed everything.
                ShowImportMessage(isSilent, "The GPX file was parsed successfully but contained no mappable data." & If(itemsSkipped > 0, vbCrLf & itemsSkipped & " invalid item(s) were skipped — see the Events log.", ""), MsgBoxStyle.Information, "Nothing to Display")
            ElseIf Not isSilent Then
                ' The summary is built only for interactive imports that added something; lines
                ' with a zero count are left out.
                Dim summaryBuilder As New System.Text.StringBuilder("GPX import complete:" & vbCrLf)
                If waypointsImported > 0 Then summaryBuilder.AppendLine("  Waypoints: " & waypointsImported)
                If tracksImported > 0 Then summaryBuilder.AppendLine("  Tracks:    " & tracksImported)
                If routesImported > 0 Then summaryBuilder.AppendLine("  Routes:    " & routesImported)
                If itemsSkipped > 0 Then summaryBuilder.AppendLine("  Skipped:   " & itemsSkipped & " invalid item(s) — see the Events log")
                CenteredMessageBox.Show(Me, summaryBuilder.ToString(), "GPX Imported", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch exImportGPX As Exception
            ' The inner exception's message is appended because deserialization failures often
            ' carry the useful detail there.
            Dim ImportExtraMsg As String = If(exImportGPX.InnerException IsNot Nothing, vbCrLf & exImportGPX.InnerException.Message, String.Empty)
            Log("!!Error in ImportGPX: " & exImportGPX.Message & ImportExtraMsg)
            ShowImportMessage(isSilent, "Error loading GPX file:" & vbCrLf & exImportGPX.Message & ImportExtraMsg, MsgBoxStyle.Critical, "GPX Import Error")
        Finally
            EndGisImport(pretracked, import)
        End Try
        End If
    End Sub

    'Namespaces of GPX 1.0 and GPX 1.1 files

    'Elements whose text in a GPX file must be a decimal number. Used by SanitizeGpxForImport.
    'Allowed values of a GPX "fix" element
    'Root elements of GPX fragments that get wrapped in a <gpx> root

    ''' <summary>
    ''' Repairs what commonly makes a strict GPX deserializer fail: invalid XML characters,
    ''' undeclared namespace prefixes, a GPX fragment without a &lt;gpx&gt; root, GPX 1.0 or
    ''' namespace-less files (moved to the GPX 1.1 namespace) and coordinates written with a
    ''' decimal comma. Points with missing or out-of-range coordinates and elements with invalid
    ''' values are removed; itemsSkipped returns how many. Returns the original text if nothing
    ''' was changed, and also on error.
    ''' </summary>
    Private Function SanitizeGpxForImport(gpxText As String, ByRef itemsSkipped As Integer) As String
        ' Reset first so the caller sees 0 on every early return.
        itemsSkipped = 0
        Try
            Dim isChanged As Boolean = False
            ' isChanged starts False and LoadXmlLeniently only ever sets it to True; an
            ' XmlException it throws lands in the Catch below, which returns the original text.
            Dim doc = LoadXmlLeniently(gpxText, isChanged)
            If doc.Root Is Nothing Then Return gpxText
            'A file whose root is a GPX element other than <gpx> (a fragment) gets wrapped
            'in a <gpx> root with version and creator
            If Not doc.Root.Name.LocalName = "gpx" AndAlso GpxFragmentRootNames.Contains(doc.Root.Name.LocalName) Then
                Dim origRoot = doc.Root
                Dim wrappedRoot = New XElement(origRoot.Name.Namespace + "gpx",
                    New XAttribute("version", "1.1"),
                    New XAttribute("creator", applicationName))
                ' A document may have only one root element, so the old root is detached before
                ' the wrapper that contains it is added.
                origRoot.Remove()
                wrappedRoot.Add(origRoot)
                doc.Add(wrappedRoot)
                Log("ImportGPX: the file has a <" & origRoot.Name.LocalName & "> but no <gpx> around it; wrapped it in <gpx>")
                isChanged = True
            End If

            'GPX 1.0 files and files without a namespace are moved into the GPX 1.1 namespace;
            'elements of other namespaces are left as they are
            Dim gpxNamespace11 As XNamespace = Gpx11Namespace
            Dim rootNamespace = doc.Root.Name.NamespaceName
            ' Only elements in the root's namespace are renamed; default xmlns declarations are
            ' removed so the serialized text doesn't keep a declaration that contradicts the new
            ' element names.
            If rootNamespace = Gpx10Namespace OrElse rootNamespace = String.Empty Then
                For Each el In doc.Root.DescendantsAndSelf()
                    If el.Name.NamespaceName = rootNamespace Then el.Name = gpxNamespace11 + el.Name.LocalName
                    el.Attributes().Where(Function(a) a.IsNamespaceDeclaration AndAlso a.Name.LocalName = "xmlns").Remove()
                Next
                doc.Root.SetAttributeValue("version", "1.1")
                Log("ImportGPX: converted GPX " & If(rootNamespace = String.Empty, "(no namespace)", "1.0") & " file to GPX 1.1 namespace")
                isChanged = True
            End If

            ' A second pass on the parsed tree: with CheckCharacters off, characters written as
            ' character references can reach the tree without passing the text-level strip in
            ' LoadXmlLeniently.
            Dim charactersRemoved As Integer = RemoveInvalidXmlCharacters(doc)
            If charactersRemoved > 0 Then
                Log("ImportGPX: removed " & charactersRemoved & " character(s) that are not allowed in XML")
                isChanged = True
            End If

            'Invalid items are removed and counted by reason
            Dim skippedByReason As New SortedDictionary(Of String, Integer)(StringComparer.Ordinal)

            ' The matches are copied into a list first, because removing elements while
            ' enumerating the live Descendants query would disturb the enumeration. Names are
            ' matched by local name, so the namespace doesn't matter.
            Dim invalidCoordElements As List(Of XElement) = doc.Descendants().Where(Function(n) n.Name.LocalName = "wpt" OrElse n.Name.LocalName = "trkpt" OrElse n.Name.LocalName = "rtept").ToList()
            For Each coordEl As XElement In invalidCoordElements
                ' Both attributes are checked before the test, so either one may be rewritten even
                ' when the other fails, e.g. lat "91" fails while lon "8,61891" is still
                ' rewritten; the point is then removed anyway.
                Dim latOk As Boolean = TryNormalizeGpxCoordinate(coordEl.Attribute("lat"), 90D, isChanged)
                Dim lonOk As Boolean = TryNormalizeGpxCoordinate(coordEl.Attribute("lon"), 180D, isChanged)
                If Not latOk OrElse Not lonOk Then
                    ' Removing the point also removes its children, such as its elevation and
                    ' time.
                    coordEl.Remove()
                    CountImportSkip(skippedByReason, coordEl.Name.LocalName & " with missing/invalid lat or lon")
                End If
            Next

            ' This list is taken after the coordinate pass, so children of points that were
            ' already removed are not checked or counted again.
            Dim numericElements As List(Of XElement) = doc.Descendants().Where(Function(n) GpxDecimalElementNames.Contains(n.Name.LocalName) OrElse n.Name.LocalName = "time" OrElse n.Name.LocalName = "fix" OrElse n.Name.LocalName = "bounds").ToList()
            For Each el As XElement In numericElements
                Dim elementName As String = el.Name.LocalName
                Dim valid As Boolean = True
                If GpxDecimalElementNames.Contains(elementName) Then
                    valid = IsXmlDecimal(el.Value)
                ElseIf elementName = "time" Then
                    valid = IsXmlDateTime(el.Value)
                ElseIf elementName = "fix" Then
                    Dim fixVal = el.Value.Trim()
                    ' A value that is allowed only in lower case is rewritten to lower case before
                    ' the check, so a fix in the wrong case is kept rather than dropped.
                    If Not GpxFixValues.Contains(fixVal) AndAlso GpxFixValues.Contains(fixVal.ToLowerInvariant()) Then
                        el.Value = fixVal.ToLowerInvariant()
                        isChanged = True
                    End If
                    valid = GpxFixValues.Contains(el.Value.Trim())
                ElseIf elementName = "bounds" Then
                    ' A missing attribute converts to Nothing, which Decimal.TryParse rejects, so
                    ' bounds without all four attributes are removed.
                    valid = {"minlat", "minlon", "maxlat", "maxlon"}.All(Function(attrName) IsXmlDecimal(CStr(el.Attribute(attrName))))
                End If
                If Not valid Then
                    ' Only the bad element goes; its parent point stays, e.g.
                    ' <time>yesterday</time> is dropped under the reason "<time> value" while its
                    ' trkpt is imported.
                    el.Remove()
                    CountImportSkip(skippedByReason, "<" & elementName & "> value")
                End If
            Next

            If skippedByReason.Count > 0 Then
                ' The total across all reasons is returned; the log reads like "2× trkpt with
                ' missing/invalid lat or lon, 1× <time> value".
                itemsSkipped = skippedByReason.Values.Sum()
                Log("ImportGPX: skipped invalid data — " & String.Join(", ", skippedByReason.Select(Function(kv) kv.Value & "× " & kv.Key)))
                isChanged = True
            End If

            ' The tree is serialized only when something changed; XDocument.ToString leaves out
            ' the XML declaration.
            Return If(isChanged, doc.ToString(), gpxText)
        Catch ex As Exception
            Log("!!Error in SanitizeGpxForImport: " & ex.Message)
            ' Repairs made before the error are discarded together with their count, because the
            ' original text is returned.
            itemsSkipped = 0
            Return gpxText
        End Try
    End Function

    Private Sub CountImportSkip(skippedByReason As IDictionary(Of String, Integer), reason As String)
        Dim tally As Integer
        ' TryGetValue leaves tally at 0 for a new reason, so the first occurrence stores 1.
        skippedByReason.TryGetValue(reason, tally)
        skippedByReason(reason) = tally + 1
    End Sub

    ''' <summary>
    ''' Checks a lat or lon attribute's value: True is returned if it parses as a number whose
    ''' magnitude is at most maxMagnitude; a value written with a decimal comma is rewritten
    ''' in invariant-culture form (e.g. "8,61891" -> "8.61891"). False is returned if the
    ''' attribute is missing, unparseable or out of range (the caller then removes the element).
    ''' Sets isChanged to True if the value was rewritten.
    ''' </summary>
    Private Function TryNormalizeGpxCoordinate(coordinateAttr As XAttribute, maxMagnitude As Decimal, ByRef isChanged As Boolean) As Boolean
        ' A missing attribute counts as invalid, so its point is removed.
        If coordinateAttr Is Nothing Then Return False
        Dim text As String = coordinateAttr.Value.Trim()

        Dim value As Decimal
        ' A plain invariant number such as "8.61891" or "-33.5" passes without being rewritten;
        ' thousands separators and exponents fail here and go to the repair below.
        If Decimal.TryParse(text, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, value) Then
            ' The range check is inclusive, e.g. lat "90" is kept and "90.1" is removed.
            If Math.Abs(value) > maxMagnitude Then Return False
            Return True
        End If

        'Try to repair "8,61891" -> "8.61891"
        If Not Decimal.TryParse(If(text.Contains(",") AndAlso Not text.Contains("."), text.Replace(",", "."), text), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Math.Abs(value) > maxMagnitude Then Return False
        ' The repaired text is Decimal's invariant form, e.g. "8,61891" becomes "8.61891".
        coordinateAttr.Value = value.ToString(CultureInfo.InvariantCulture)
        isChanged = True
        Return True
    End Function

    'True if the text is a valid XML decimal number (the kind that may appear in GPX number elements)
    Private Function IsXmlDecimal(text As String) As Boolean
        Dim number As Decimal
        ' Accepts surrounding whitespace, a sign and a decimal point only: " 12.5 " passes, while
        ' "1e3", "1,5" and "" fail.
        Return Decimal.TryParse(text, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, number)
    End Function

    'True if the text is a valid ISO 8601 date/time (the kind allowed in GPX time elements and attributes)
    Private Function IsXmlDateTime(text As String) As Boolean
        Try
            ' Only FormatException is caught; the converted value is discarded because only the
            ' check matters.
            XmlConvert.ToDateTime(text, XmlDateTimeSerializationMode.RoundtripKind)
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads XML text into an XDocument: invalid XML characters and undeclared namespace prefixes
    ''' (if any) are repaired beforehand so that these don't break parsing. Sets wasRepaired to True when
    ''' a repair was made; if the file can't be parsed even after the repair, the original parsing
    ''' error is thrown.
    ''' </summary>
    Private Function LoadXmlLeniently(xmlText As String, ByRef wasRepaired As Boolean) As XDocument
        Dim charactersRemoved As Integer = 0
        ' Invalid characters are removed from the raw text before any parse is attempted, so they
        ' can't cause the first parse to fail.
        xmlText = StripInvalidXmlCharacters(xmlText, charactersRemoved)
        If charactersRemoved > 0 Then
            Log("GIS import: removed " & charactersRemoved & " character(s) that are not allowed in XML")
            ' Only ever set to True, so the caller's earlier value is kept when nothing was
            ' repaired.
            wasRepaired = True
        End If
        Try
            Return ParseXmlLeniently(xmlText)
        Catch ex As XmlException
            Dim repairedXml = DeclareMissingXmlPrefixes(xmlText)
            ' Throw without an argument rethrows the original parse error with its stack trace
            ' when no prefix repair is possible.
            If repairedXml Is Nothing Then Throw
            Dim repairedDoc = ParseXmlLeniently(repairedXml)
            ' Logged only after the repaired text has parsed, so the message appears only when the
            ' repair worked.
            Log("GIS import: added declaration(s) for undeclared XML namespace prefix(es) (" & ex.Message & ")")
            wasRepaired = True
            Return repairedDoc
        End Try
    End Function

    'Parses XML text while tolerating an absent or legacy DOCTYPE declaration; DTDs are ignored
    'completely and entities declared in them are not resolved
    Private Function ParseXmlLeniently(xmlText As String) As XDocument
        ' Ignoring DTD processing lets a DOCTYPE pass instead of raising an error, and without an
        ' XmlResolver no external resources are fetched.
        Dim xmlSettings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Ignore,
            .XmlResolver = Nothing,
            .CheckCharacters = False
        }
        Using reader As New StringReader(xmlText)
            Using xmlReader = System.Xml.XmlReader.Create(reader, xmlSettings)
                ' XDocument.Load reads the whole document before returning, so disposing both
                ' readers afterwards doesn't affect the result.
                Return XDocument.Load(xmlReader)
            End Using
        End Using
    End Function

End Class
