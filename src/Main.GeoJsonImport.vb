Imports GMap.NET
Imports GMap.NET.CacheProviders
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Returns True only when a route was actually added, so callers count only drawn lines.
    ''' ParseKmlCoordinates turns the coordinate text into points, and fewer than two points returns
    ''' False with nothing added to the map. A successful route goes to GisImportRegistry and gets a
    ''' label marker placed from the same point list.
    ''' </summary>
    Private Function AddKmlPolyline(coordStr As String, name As String, lineColor As Color, lineAlpha As Integer, lineWidth As Single) As Boolean
        Dim pts = ParseKmlCoordinates(coordStr)
        If pts.Count < 2 Then Return False
        ' Color.FromArgb(alpha, color) keeps the RGB of lineColor and replaces only its alpha, so
        ' lineAlpha must already lie in 0..255 or FromArgb throws ArgumentException.
        Dim r As New GMapRoute(pts, name) With {.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth}, .IsHitTestVisible = True}
        GisImportRegistry.AddRoute(r)
        AddTrackLabelMarker(pts, name)
        Return True
    End Function

    Private Function AddKmlTrack(trackEl As XElement, name As String, lineColor As Color, lineAlpha As Integer, lineWidth As Single) As Boolean
        ' Each coord child holds one position as whitespace-separated numbers. The regex collapses
        ' every run of spaces or commas into one comma, so "  -122.1 37.4 12 " becomes
        ' "-122.1,37.4,12". The tuples are then joined with spaces to form an ordinary KML
        ' coordinates string. Children with other local names are not read.
        Dim coordStr = String.Join(" ", trackEl.Elements().Where(Function(el) el.Name.LocalName = "coord").[Select](Function(el) Regex.Replace(el.Value.Trim(), "[\s,]+", ",")))
        Return AddKmlPolyline(coordStr, name, lineColor, lineAlpha, lineWidth)
    End Function

    Private Function AddKmlPolygon(polyEl As XElement, name As String, lineColor As Color, lineAlpha As Integer, lineWidth As Single, fillColor As Color, fillAlpha As Integer) As Boolean
        ' Only the outer ring is read. When outerBoundaryIs is absent, a LinearRing placed
        ' directly under the Polygon is accepted instead. If outerBoundaryIs exists but holds no
        ' LinearRing, the polygon is rejected.
        Dim outerEl = GetKmlChild(polyEl, "outerBoundaryIs")
        Dim ringEl = If(outerEl IsNot Nothing, GetKmlChild(outerEl, "LinearRing"), GetKmlChild(polyEl, "LinearRing"))
        If ringEl Is Nothing Then Return False
        Dim outerPts = ParseKmlCoordinates(GetKmlChildValue(ringEl, "coordinates"))
        ' A ring needs at least three points to enclose an area. Shorter rings return False, so
        ' the caller does not count them.
        If outerPts.Count < 3 Then Return False
        Dim poly As New GMapPolygon(outerPts, name) With {.Stroke = New Pen(Color.FromArgb(lineAlpha, lineColor)) With {.Width = lineWidth}, .Fill = New SolidBrush(Color.FromArgb(fillAlpha, fillColor)), .IsHitTestVisible = True}
        GisImportRegistry.AddPolygon(poly)
        Return True
    End Function

    ''' <summary>
    ''' Walks only the direct children of containerEl and dispatches on the local name, so namespace
    ''' prefixes do not matter. Children with unlisted names, such as name or styleUrl, are ignored
    ''' and do not advance geomIdx. The counters and geomIdx are ByRef, so recursive calls for
    ''' MultiGeometry and MultiTrack add to the caller's totals and continue its numbering.
    ''' </summary>
    Private Sub ProcessKmlGeometries(containerEl As XElement, pmName As String, lineColor As Color, lineAlpha As Integer, lineWidth As Single, fillColor As Color, fillAlpha As Integer, symbolTable As String, symbolCode As String, ByRef markersAdded As Integer, ByRef linesAdded As Integer, ByRef polygonsAdded As Integer, ByRef geomIdx As Integer)
        For Each geomEl As XElement In containerEl.Elements()
            ' The first geometry of a placemark keeps the plain name, and later ones get a 1-based
            ' suffix. With geomIdx = 2, "Trail" becomes "Trail (3)".
            Dim label As String = If(geomIdx = 0, pmName, pmName & " (" & (geomIdx + 1).ToString() & ")")
            Select Case geomEl.Name.LocalName
                Case "Point"
                    Dim pt = ParseKmlFirstPoint(GetKmlChildValue(geomEl, "coordinates"))
                    If pt.HasValue Then
                        AddKmlMarker(pt.Value, label, symbolTable, symbolCode)
                        markersAdded += 1
                    End If
                    ' geomIdx advances even when the point fails to parse, so suffixes reflect
                    ' position within the placemark rather than the number of successful adds.
                    geomIdx += 1
                Case "LineString"
                    If AddKmlPolyline(GetKmlChildValue(geomEl, "coordinates"), label, lineColor, lineAlpha, lineWidth) Then linesAdded += 1
                    geomIdx += 1
                Case "Polygon"
                    If AddKmlPolygon(geomEl, label, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha) Then polygonsAdded += 1
                    geomIdx += 1
                Case "Track"
                    If AddKmlTrack(geomEl, label, lineColor, lineAlpha, lineWidth) Then linesAdded += 1
                    geomIdx += 1
                Case "MultiGeometry", "MultiTrack"
                    ' Recursion passes pmName, not label, and shares geomIdx. Geometries inside a
                    ' MultiGeometry are therefore numbered flat alongside their siblings instead
                    ' of getting nested suffixes.
                    ProcessKmlGeometries(geomEl, pmName, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha, symbolTable, symbolCode, markersAdded, linesAdded, polygonsAdded, geomIdx)
            End Select
        Next
    End Sub
    Private Sub ImportGeoJSONToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportGeoJSONFileToolStripMenuItem.Click

        Using dlg As New OpenFileDialog With {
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
            ' Cancelling the dialog leaves the map untouched. A confirmed file is imported
            ' non-silently with no saved style, so the style dialog may appear.
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            ImportGeoJsonFile(dlg.FileName, False, Nothing)
        End Using

    End Sub

    ''' <summary>
    ''' Pipeline: register the import, read and parse the JSON, scan for missing styling, settle one
    ''' style for the whole file, dispatch by root type, then zoom and report. The Finally block
    ''' calls EndGisImport on every exit after BeginGisImport, including each Exit Sub inside the
    ''' Try. isSilent suppresses dialogs and zooming. savedStyle replaces the style prompt.
    ''' </summary>
    Private Sub ImportGeoJsonFile(filePath As String, isSilent As Boolean, savedStyle As TrackImportStyle)
        Dim counters As New GeoJsonImportCounters
        Dim sourceData As GisImport = Nothing
        Dim data = BeginGisImport(filePath, GisImportFormat.GeoJson, isSilent, sourceData)
        ' When BeginGisImport yields Nothing, the method returns before the Try, so EndGisImport
        ' is not called for this attempt.
        If data Is Nothing Then Exit Sub
        Try
            ' ── Read whole file ──────────────────────────────────────────────
            Dim raw As String = File.ReadAllText(filePath)
            If String.IsNullOrWhiteSpace(raw) Then
                ShowImportMessage(isSilent, "The selected GeoJSON file is empty.", MsgBoxStyle.Exclamation, "Empty File")
                Exit Sub
            End If

            ' ── Parse with Newtonsoft ────────────────────────────────────────
            Dim root As Newtonsoft.Json.Linq.JObject
            Try
                ' JObject.Parse also throws when the root is valid JSON but not an object, such as
                ' a top-level array. That case is reported here as invalid JSON.
                root = Newtonsoft.Json.Linq.JObject.Parse(raw)
            Catch ex As Exception
                functions.Log("!!GeoJSON import JSON parse error: " & ex.Message)
                ShowImportMessage(isSilent, "The file does not contain valid JSON:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "GeoJSON Import Error")
                Exit Sub
            End Try

            ' ── Validate: must have "type" key ───────────────────────────────
            Dim geoType As String = GeoJsonTypeOf(root)
            If String.IsNullOrEmpty(geoType) Then
                ShowImportMessage(isSilent, "The JSON file does not appear to be a valid GeoJSON document." & vbCrLf & "(No 'type' property found at the root level.)", MsgBoxStyle.Critical, "GeoJSON Import Error")
                Exit Sub
            End If

            ' ── Detect whether the source has no stroke color ──────────────
            Dim sourceHasNoStrokeColor As Boolean = False
            Try
                Select Case geoType.ToLowerInvariant()
                    Case "featurecollection"
                        Dim features = TryCast(root("features"), Newtonsoft.Json.Linq.JArray)
                        If features IsNot Nothing Then
                            For Each ft In features
                                Dim feat = TryCast(ft, Newtonsoft.Json.Linq.JObject)
                                If feat Is Nothing Then Continue For
                                Dim g = feat("geometry")
                                If g Is Nothing OrElse g.Type <> Newtonsoft.Json.Linq.JTokenType.Object Then Continue For
                                Select Case GeoJsonTypeOf(CType(g, Newtonsoft.Json.Linq.JObject)).ToLowerInvariant()
                                    Case "point", "multipoint", "" : Continue For
                                End Select
                                Dim props = TryCast(feat("properties"), Newtonsoft.Json.Linq.JObject)
                                If props Is Nothing OrElse (String.IsNullOrEmpty(GeoJsonPropString(props, "stroke")) AndAlso GeoJsonPropDouble(props, "stroke-width", -1) <= 0 AndAlso String.IsNullOrEmpty(GeoJsonPropString(props, "fill"))) Then
                                    sourceHasNoStrokeColor = True
                                    Exit For
                                End If
                            Next
                        End If
                    Case "feature"
                        Dim geomToken = root("geometry")
                        If geomToken IsNot Nothing AndAlso geomToken.Type = Newtonsoft.Json.Linq.JTokenType.Object Then
                            Select Case GeoJsonTypeOf(CType(geomToken, Newtonsoft.Json.Linq.JObject)).ToLowerInvariant()
                                Case "point", "multipoint", "" : Exit Select
                                Case Else
                                    Dim props = TryCast(root("properties"), Newtonsoft.Json.Linq.JObject)
                                    If props Is Nothing OrElse (String.IsNullOrEmpty(GeoJsonPropString(props, "stroke")) AndAlso GeoJsonPropDouble(props, "stroke-width", -1) <= 0 AndAlso String.IsNullOrEmpty(GeoJsonPropString(props, "fill"))) Then
                                        sourceHasNoStrokeColor = True
                                    End If
                            End Select
                        End If
                    Case Else
                        ' A bare geometry has no properties object, so any type other than a point
                        ' or multipoint needs the shared style.
                        If geoType.ToLowerInvariant() <> "point" AndAlso geoType.ToLowerInvariant() <> "multipoint" Then sourceHasNoStrokeColor = True
                End Select
            Catch
                ' Any exception while scanning is treated as missing styling, so a malformed
                ' structure leads to prompting rather than aborting here.
                sourceHasNoStrokeColor = True
            End Try

            ' ── Prompt for import style if source has no valid stroke color ──────────────
            Dim importStyle As TrackImportStyle = Nothing
            If sourceHasNoStrokeColor Then
                ' Defaults come from the saved track settings. A savedStyle replaces them, and a
                ' silent import without one keeps them without showing the dialog.
                importStyle = New TrackImportStyle With {
            .Color = My.Settings.mapGPXTrackColor,
            .Width = My.Settings.mapGPXTrackWidth,
            .Opacity = My.Settings.mapGPXTrackOpacity
        }
                If savedStyle IsNot Nothing Then
                    ' Reimport path: reuse the style chosen earlier, suppress dialog
                    importStyle = savedStyle
                ElseIf Not isSilent Then
                    Using dlgStyle As New PinPoint.TrackStyleDialog()
                        Dim styleResult = dlgStyle.ShowDialog(Me)
                        ' Cancelling the style dialog abandons the whole import before anything is
                        ' drawn. The Finally block still runs.
                        If styleResult <> Windows.Forms.DialogResult.OK Then Exit Sub
                        importStyle.Color = dlgStyle.ChosenColor
                        importStyle.Width = dlgStyle.ChosenWidth
                        importStyle.Opacity = dlgStyle.ChosenOpacity
                        If dlgStyle.SaveAsDefault Then
                            My.Settings.mapGPXTrackColor = dlgStyle.ChosenColor
                            ' CInt uses banker's rounding, so a chosen width of 2.5 is saved as 2
                            ' and 3.5 as 4.
                            My.Settings.mapGPXTrackWidth = CInt(dlgStyle.ChosenWidth)
                            My.Settings.mapGPXTrackOpacity = dlgStyle.ChosenOpacity
                            My.Settings.Save()
                        End If
                    End Using
                End If
                ' The style is recorded against data whichever way it was chosen. This happens
                ' only when the scan found unstyled geometry.
                RememberImportStyle(data, importStyle)
            End If

            ' ── Dispatch on top-level type ───────────────────────────────────
            Select Case geoType.ToLowerInvariant()

                Case "featurecollection"
                    Dim features = root("features")
                    If features Is Nothing OrElse features.Type <> Newtonsoft.Json.Linq.JTokenType.Array Then
                        ShowImportMessage(isSilent, "FeatureCollection has no 'features' array.", MsgBoxStyle.Exclamation, "GeoJSON Import")
                        Exit Sub
                    End If
                    ' Entries that are not JSON objects are passed over without being counted as
                    ' skipped.
                    For Each ft As Newtonsoft.Json.Linq.JToken In DirectCast(features, Newtonsoft.Json.Linq.JArray)
                        If ft.Type = Newtonsoft.Json.Linq.JTokenType.Object Then
                            ProcessGeoJsonFeature(CType(ft, Newtonsoft.Json.Linq.JObject), counters, importStyle)
                        End If
                    Next

                Case "feature"
                    ProcessGeoJsonFeature(root, counters, importStyle)

                ' Bare geometry object (no wrapping Feature or FeatureCollection)
                Case Else
                    ' A bare geometry has no properties, so it is styled only from importStyle or
                    ' the settings and is always named "Item 1".
                    ProcessGeoJsonGeometry(root, "Item 1", Nothing, counters, importStyle)

            End Select

            ' ── Finalise ──────────────────────────────────────────────────────
            If Not isSilent Then
                ' Zooming happens only in interactive imports. Lines and polygons take precedence,
                ' and the view fits markers only when no line or polygon was added.
                If counters.Lines > 0 OrElse counters.Polygons > 0 Then
                    MapControl1.ZoomAndCenterRoutes("routesOverlay")
                ElseIf counters.Markers > 0 Then
                    MapControl1.ZoomAndCenterMarkers("routesOverlay")
                End If
            End If
            ' The map is redrawn even for silent imports, so added overlays appear without user
            ' interaction.
            MapControl1.Invalidate()

            ' The empty-result message goes through ShowImportMessage with the isSilent flag. The
            ' detailed summary is built only for interactive imports and lists only non-zero
            ' categories.
            If counters.Total = 0 Then
                Dim extra = If(counters.Skipped > 0, vbCrLf & "(" & counters.Skipped & " features were skipped due to invalid geometry.)", String.Empty)
                ShowImportMessage(isSilent, "The file was parsed successfully but contained no mappable data." & extra, MsgBoxStyle.Information, "Nothing to Display")
            ElseIf Not isSilent Then
                Dim summary As New System.Text.StringBuilder("GeoJSON import complete:" & vbCrLf)
                If counters.Markers > 0 Then summary.AppendLine("  Points:   " & counters.Markers)
                If counters.Lines > 0 Then summary.AppendLine("  Lines:    " & counters.Lines)
                If counters.Polygons > 0 Then summary.AppendLine("  Polygons: " & counters.Polygons)
                If counters.Skipped > 0 Then summary.AppendLine("  Skipped (bad geometry): " & counters.Skipped)
                CenteredMessageBox.Show(Me, summary.ToString(), "GeoJSON Imported", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            ' The inner exception's message is appended to both the log and the user message,
            ' because a wrapping exception's own message can hide the underlying cause.
            Dim inner As String = If(ex.InnerException IsNot Nothing, vbCrLf & ex.InnerException.Message, String.Empty)
            functions.Log("!!Error in ImportGeoJSON: " & ex.Message & inner)
            ShowImportMessage(isSilent, "Error loading GeoJSON file:" & vbCrLf & ex.Message & inner, MsgBoxStyle.Critical, "GeoJSON Import Error")
        Finally
            EndGisImport(data, sourceData)
        End Try
    End Sub

    Private Sub ProcessGeoJsonFeature(feature As Newtonsoft.Json.Linq.JObject, counters As GeoJsonImportCounters, Optional importStyle As TrackImportStyle = Nothing)
        ' A feature whose geometry is missing, null or not an object is counted as skipped. A
        ' properties value that is not an object is treated as absent rather than as an error.
        If feature Is Nothing Then Exit Sub

        Dim geomToken = feature("geometry")
        If geomToken Is Nothing OrElse geomToken.Type <> Newtonsoft.Json.Linq.JTokenType.Object Then
            counters.Skipped += 1
            Exit Sub
        End If
        Dim geom = CType(geomToken, Newtonsoft.Json.Linq.JObject)

        Dim props As Newtonsoft.Json.Linq.JObject = Nothing
        Dim propToken = feature("properties")
        If propToken IsNot Nothing AndAlso propToken.Type = Newtonsoft.Json.Linq.JTokenType.Object Then
            props = CType(propToken, Newtonsoft.Json.Linq.JObject)
        End If

        ' The number passed is one more than everything counted so far. After 3 added items and 1
        ' skip it passes 5. Multi-geometries add several counts, so this tracks items, not
        ' features.
        Dim name As String = ExtractGeoJsonName(props, counters.Total + counters.Skipped + 1)
        ProcessGeoJsonGeometry(geom, name, props, counters, importStyle)
    End Sub

    ''' <summary>
    ''' Style precedence for each value is the feature's simplestyle property, then importStyle,
    ''' then the saved settings. The fill colour defaults to the line colour. Fill alpha always
    ''' starts from the mapFillInOpacity setting, even when importStyle is given.
    ''' </summary>
    Private Sub ProcessGeoJsonGeometry(geometry As Newtonsoft.Json.Linq.JObject, name As String, props As Newtonsoft.Json.Linq.JObject, counters As GeoJsonImportCounters, Optional importStyle As TrackImportStyle = Nothing)
        If geometry Is Nothing Then counters.Skipped += 1 : Exit Sub

        Dim geomType As String = GeoJsonTypeOf(geometry)
        If String.IsNullOrEmpty(geomType) Then counters.Skipped += 1 : Exit Sub

        ' Read simplestyle properties (override saved defaults when present)
        Dim lineColor As Color = If(importStyle IsNot Nothing, importStyle.Color, My.Settings.mapGPXTrackColor)
        ' Opacity here is a percentage scaled by 2.55 and clamped to 0..255. For example, 40 gives
        ' 102 and 100 gives 255.
        Dim lineAlpha As Integer = Math.Min(255, Math.Max(0, CInt(If(importStyle IsNot Nothing, importStyle.Opacity, My.Settings.mapGPXTrackOpacity) * 2.55)))
        Dim lineWidth As Single = If(importStyle IsNot Nothing, importStyle.Width, My.Settings.mapGPXTrackWidth)
        Dim fillColor As Color = If(importStyle IsNot Nothing, importStyle.Color, My.Settings.mapGPXTrackColor)
        Dim fillAlpha As Integer = Math.Min(255, Math.Max(0, CInt(CDbl(My.Settings.mapFillInOpacity) * 2.55)))
        If props IsNot Nothing Then
            Dim sStroke = GeoJsonPropString(props, "stroke")
            If Not String.IsNullOrEmpty(sStroke) Then
                Dim c = ParseSimplestyleColor(sStroke)
                If Not c.IsEmpty Then lineColor = c
            End If
            ' A default of -1 marks a missing property, so an explicit 0 still applies and gives
            ' full transparency. Simplestyle opacity is 0..1 scaled by 255. For example, 0.5 gives
            ' CInt(127.5), which is 128 under banker's rounding.
            Dim sOpacity = GeoJsonPropDouble(props, "stroke-opacity", -1.0)
            If sOpacity >= 0 Then lineAlpha = Math.Min(255, Math.Max(0, CInt(sOpacity * 255)))
            Dim sWidth = GeoJsonPropDouble(props, "stroke-width", -1.0)
            ' A stroke-width of zero or less is ignored, so the width from the style or settings
            ' stays in effect.
            If sWidth > 0 Then lineWidth = CSng(sWidth)
            Dim sFill = GeoJsonPropString(props, "fill")
            If Not String.IsNullOrEmpty(sFill) Then
                Dim c = ParseSimplestyleColor(sFill)
                ' An empty Color from ParseSimplestyleColor means the text could not be read as a
                ' colour. The default is kept in that case.
                If Not c.IsEmpty Then fillColor = c
            End If
            Dim sFillOpacity = GeoJsonPropDouble(props, "fill-opacity", -1.0)
            If sFillOpacity >= 0 Then fillAlpha = Math.Min(255, Math.Max(0, CInt(sFillOpacity * 255)))
        End If

        Select Case geomType.ToLowerInvariant()

            Case "point"
                Dim coords = GeoJsonCoordsArray(geometry)
                Dim ll = ParseGeoJsonPoint(coords)
                ' In a single-line If, both statements joined by the colon run when the condition
                ' is true. The Else branch counts a skip.
                If ll.HasValue Then AddGeoJsonMarker(ll.Value, name) : counters.Markers += 1 Else counters.Skipped += 1

            Case "multipoint"
                Dim coords = GeoJsonCoordsArray(geometry)
                If coords IsNot Nothing Then
                    Dim i As Integer = 0
                    For Each ptToken As Newtonsoft.Json.Linq.JToken In coords
                        Dim ll = ParseGeoJsonPoint(TryCast(ptToken, Newtonsoft.Json.Linq.JArray))
                        If ll.HasValue Then
                            ' i advances for every position, valid or not, so the third entry is
                            ' named "Name (3)" even if the second was skipped.
                            Dim n As String = If(i = 0, name, name & " (" & (i + 1) & ")")
                            AddGeoJsonMarker(ll.Value, n) : counters.Markers += 1
                        Else
                            counters.Skipped += 1
                        End If
                        i += 1
                    Next
                Else
                    counters.Skipped += 1
                End If

            Case "linestring"
                Dim coords = GeoJsonCoordsArray(geometry)
                If AddGeoJsonPolyline(coords, name, lineColor, lineAlpha, lineWidth) Then counters.Lines += 1 Else counters.Skipped += 1

            Case "multilinestring"
                Dim coords = GeoJsonCoordsArray(geometry)
                If coords IsNot Nothing Then
                    Dim i As Integer = 0
                    For Each lineToken As Newtonsoft.Json.Linq.JToken In coords
                        Dim n As String = If(i = 0, name, name & " (" & (i + 1) & ")")
                        If AddGeoJsonPolyline(TryCast(lineToken, Newtonsoft.Json.Linq.JArray), n, lineColor, lineAlpha, lineWidth) Then
                            counters.Lines += 1
                        Else
                            counters.Skipped += 1
                        End If
                        i += 1
                    Next
                Else
                    counters.Skipped += 1
                End If

            Case "polygon"
                Dim coords = GeoJsonCoordsArray(geometry)
                If AddGeoJsonPolygon(coords, name, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha) Then counters.Polygons += 1 Else counters.Skipped += 1

            Case "multipolygon"
                Dim coords = GeoJsonCoordsArray(geometry)
                If coords IsNot Nothing Then
                    Dim i As Integer = 0
                    For Each polyToken As Newtonsoft.Json.Linq.JToken In coords
                        Dim n As String = If(i = 0, name, name & " (" & (i + 1) & ")")
                        If AddGeoJsonPolygon(TryCast(polyToken, Newtonsoft.Json.Linq.JArray), n, lineColor, lineAlpha, lineWidth, fillColor, fillAlpha) Then
                            counters.Polygons += 1
                        Else
                            counters.Skipped += 1
                        End If
                        i += 1
                    Next
                Else
                    counters.Skipped += 1
                End If

            ' Members share the parent's properties, so the whole collection takes the feature's
            ' style. Non-object members are skipped without advancing i. Names compound under
            ' nesting: the second point of a MultiPoint that is the collection's second member
            ' becomes "Name (2) (2)".
            Case "geometrycollection"
                Dim geomsToken = geometry("geometries")
                If geomsToken IsNot Nothing AndAlso geomsToken.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
                    Dim i As Integer = 0
                    For Each subToken As Newtonsoft.Json.Linq.JToken In DirectCast(geomsToken, Newtonsoft.Json.Linq.JArray)
                        If subToken.Type <> Newtonsoft.Json.Linq.JTokenType.Object Then
                            counters.Skipped += 1 : Continue For
                        End If
                        Dim n As String = If(i = 0, name, name & " (" & (i + 1) & ")")
                        ProcessGeoJsonGeometry(CType(subToken, Newtonsoft.Json.Linq.JObject), n, props, counters, importStyle)
                        i += 1
                    Next
                Else
                    counters.Skipped += 1
                End If

            Case Else
                ' Unknown types are logged and counted as skipped instead of stopping the import,
                ' so the remaining features still load.
                functions.Log("!!GeoJSON import: unrecognised geometry type '" & geomType & "' — skipped")
                counters.Skipped += 1

        End Select
    End Sub

End Class
