Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Drawing2D

Partial Public Class Main
    Inherits Form

    Private Function DeclareMissingXmlPrefixes(ByVal xmlText As String) As String
        ' Some GPX files from other programs use namespace prefixes that are never
        ' declared, for example <gpxtpx:TrackPointExtension> appears in the file but
        ' no "gpxtpx" prefix is ever declared with xmlns. The XML parser (correctly,
        ' per the standard) rejects that outright.
        ' Collects every namespace prefix used on an element or attribute name, drops
        ' the ones the file declares, and declares each remaining one on the root
        ' element with a namespace URI made from UndeclaredPrefixNamespaceBase. The
        ' element names themselves are kept exactly as written.
        ' Returns the fixed XML, or Nothing when there is nothing to repair.
        Dim usedPrefixes As New HashSet(Of String)(StringComparer.Ordinal)

        ' Namespaced element names, starting or ending a tag
        For Each nameMatch As Match In Regex.Matches(xmlText, "</?([A-Za-z_][\w.\-]*):[A-Za-z_][\w.\-]*")
            ' The pattern matches both opening and closing tags. The HashSet keeps each prefix
            ' only once.
            usedPrefixes.Add(nameMatch.Groups(1).Value)
        Next
        ' Namespaced attribute names, such as xsi:schemaLocation
        For Each nameMatch As Match In Regex.Matches(xmlText, "\s([A-Za-z_][\w.\-]*):[A-Za-z_][\w.\-]*\s*=")
            ' A declaration such as xmlns:gpxtpx= also fits this pattern and records the prefix
            ' "xmlns". The removal further down discards it again.
            usedPrefixes.Add(nameMatch.Groups(1).Value)
        Next
        ' Any prefix the document declares is not missing after all
        For Each declMatch As Match In Regex.Matches(xmlText, "xmlns:([A-Za-z_][\w.\-]*)\s*=")
            ' A declaration anywhere in the text counts, not only one on the root element.
            usedPrefixes.Remove(declMatch.Groups(1).Value)
        Next
        ' These prefixes are predefined by the XML standard itself and always allowed
        usedPrefixes.Remove("xml")
        usedPrefixes.Remove("xmlns")

        ' Nothing tells the caller to keep the original text. The same happens when no root tag is
        ' found.
        If usedPrefixes.Count = 0 Then Return Nothing

        ' The lookahead skips the XML declaration, comments, DOCTYPE and closing tags, so the
        ' first match is the root start tag. The character class includes the colon, so the whole
        ' name of a prefixed root is matched.
        Dim rootMatch As Match = Regex.Match(xmlText, "<(?![?!/])[A-Za-z_][\w.\-:]*")
        If Not rootMatch.Success Then Return Nothing

        Dim declarations As New StringBuilder
        ' Declarations are written in the order the HashSet returns them. XML does not depend on
        ' attribute order.
        For Each prefix As String In usedPrefixes
            declarations.Append(" xmlns:").Append(prefix).Append("=""").Append(UndeclaredPrefixNamespaceBase).Append(prefix).Append("""")
        Next

        ' Insertion point is just after the root's name, ahead of its existing attributes. For
        ' example, "<gpx version=..." with gpxtpx missing becomes "<gpx
        ' xmlns:gpxtpx="<base>gpxtpx" version=...".
        Return xmlText.Insert(rootMatch.Index + rootMatch.Length, declarations.ToString)
    End Function
    Private Function RemoveInvalidXmlCharacters(ByVal doc As XDocument) As Integer
        ' Some GPX files, especially ones assembled by merging, joining or editing GPX
        ' files rather than exported directly by a GPS or receiver, end up containing
        ' control characters (for example a form feed or vertical tab, which show up as
        ' a stray symbol in a text editor). The XML standard does not permit these
        ' characters at all, not in element or attribute text and not even inside a
        ' comment or CDATA section. This removes such characters from every text node,
        ' comment and attribute value while leaving markup, tags and structure
        ' untouched. Line breaks and other ordinary whitespace are left alone because
        ' the standard allows those.
        ' Returns the number of characters removed (0 when nothing was changed).
        ' Text nodes, including CDATA sections and whitespace between markup
        Dim removedCount As Integer = 0
        ' The nodes are copied into a list first, so the document is not being enumerated while
        ' its values are reassigned. The same removedCount goes to every call by reference, so one
        ' total builds up across text, comments and attributes.
        For Each textNode As XText In doc.DescendantNodes().OfType(Of XText)().ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(textNode.Value, removedCount)
            ' Comparing references works because StripInvalidXmlCharacters returns the very string
            ' it was given when it removes nothing. A value is assigned only when something was
            ' actually stripped.
            If cleaned IsNot textNode.Value Then textNode.Value = cleaned
        Next

        ' Comments
        For Each comment As XComment In doc.DescendantNodes().OfType(Of XComment)().ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(comment.Value, removedCount)
            If cleaned IsNot comment.Value Then comment.Value = cleaned
        Next

        ' Attribute values
        For Each attr As XAttribute In doc.Descendants().SelectMany(Function(el) el.Attributes()).ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(attr.Value, removedCount)
            If cleaned IsNot attr.Value Then attr.Value = cleaned
        Next

        Return removedCount
    End Function
    ''' <summary>
    ''' removedCount is only added to and never reset, so the caller's running total carries on. A
    ''' removed surrogate pair would count as one. In practice an allowed pair is kept whole, and a
    ''' stray surrogate counts once.
    ''' </summary>
    Private Function StripInvalidXmlCharacters(ByVal text As String, ByRef removedCount As Integer) As String
        ' Removes any character from text that the XML standard does not allow (see the
        ' comment in RemoveInvalidXmlCharacters). Returns the original string unchanged
        ' when it contains only allowed characters, which is almost always the case; a
        ' new string is only built when something actually needs to be removed.
        Dim builder As StringBuilder = Nothing
        Dim pos As Integer = 0
        While pos < text.Length
            Dim c As Char = text(pos)
            Dim len As Integer = 1
            Dim allowed As Boolean
            ' XmlConvert.IsXmlSurrogatePair takes the low surrogate first, then the high one. A
            ' high surrogate with no valid partner after it falls to IsXmlChar and is removed. So
            ' is a lone low surrogate.
            If Char.IsHighSurrogate(c) AndAlso pos + 1 < text.Length AndAlso XmlConvert.IsXmlSurrogatePair(text(pos + 1), c) Then
                allowed = True ' a character from outside the Basic Multilingual Plane, such as an emoji
                len = 2
            Else
                allowed = XmlConvert.IsXmlChar(c)
            End If
            If allowed Then
                If builder IsNot Nothing Then builder.Append(text, pos, len)
            Else
                ' The builder starts out holding the characters before pos, which were all
                ' allowed. Its capacity is the full length. For example, with "a", form feed, "b",
                ' the builder starts as "a", the count rises by one, and "b" is then appended,
                ' giving "ab".
                If builder Is Nothing Then builder = New StringBuilder(text, 0, pos, text.Length)
                removedCount += 1
            End If
            ' Steps over both halves of an accepted surrogate pair.
            pos += len
        End While
        If builder IsNot Nothing Then Return builder.ToString()
        Return text
    End Function
    Private Sub ClearTracksWaypointsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearTracksWaypointsToolStripMenuItem.Click
        ' Remove all tracks from the routes overlay
        CancelTrackStyleEdit() ' A style edit in progress would change a track that is about to disappear
        ' Pens and brushes are disposed of before the overlay lets go of these objects. Once
        ' routesOverlay.Clear runs, nothing here can reach them any more.
        For Each track In routesOverlay.Routes
            ' Clear the color for this line
            If track.Stroke IsNot Nothing Then
                track.Stroke.Dispose()
            End If
        Next
        ' Also dispose the polygon pens and brushes
        For Each polygon In routesOverlay.Polygons
            If polygon.Stroke IsNot Nothing Then
                polygon.Stroke.Dispose()
            End If
            If polygon.Fill IsNot Nothing Then
                polygon.Fill.Dispose()
            End If
        Next
        routesOverlay.Clear()
        ' The registry reset hands back the imported markers. They are disposed of in the next
        ' message loop cycle rather than right away.
        DisposeMarkersLater(GisImportRegistry.Reset())
        _isMapContentChanged = False ' The map is now empty
        functions.Log("ClearTracksWaypointsToolStripMenuItem_Click: Cleared routes overlay")
    End Sub
    Private Sub ExportTracksWaypointsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportTracksWaypointsToolStripMenuItem.Click
        ' Ask lets the user choose between everything and My Additions when that choice matters.
        ExportTracksAndWaypoints(ExportScope.Ask)
    End Sub
    Private Function ExportTracksAndWaypoints(ByVal requestedScope As ExportScope) As Boolean
        ' Exports the current map content to a GPX or KML file with a save dialog.
        ' ExportScope.Ask first asks whether to export everything on the map or
        ' just the "My Additions" (the items the user drew or placed themselves,
        ' not the ones from imported files), when reload-at-start is on and at
        ' least one imported file is present; with nothing drawn of its own to
        ' save, it just exports everything without asking. ExportScope.Everything
        ' and ExportScope.Additions choose directly.
        ' Returns True when a file was written.
        Dim trackCount, waypointCount As Integer
        Dim reloadAlways As Boolean = My.Settings.importReloadAtStart
        ' The drawn-item count serves two purposes. It decides whether the scope question is worth
        ' asking, and it is the content test for a My Additions export.
        CountUnexportedDrawnItems(trackCount, waypointCount)
        Dim hasDrawnItems As Boolean = trackCount + waypointCount > 0

        Dim scope As ExportScope = requestedScope
        If scope = ExportScope.Ask Then
            If reloadAlways AndAlso GisImportRegistry.HasImports AndAlso hasDrawnItems Then
                Using scopeForm As New ExportScopeForm()
                    ' Yes means My Additions and No means everything. Any other result, such as
                    ' closing the window, ends the export without writing a file.
                    Select Case scopeForm.ShowDialog(Me)
                        Case DialogResult.Yes
                            scope = ExportScope.Additions
                        Case DialogResult.No
                            scope = ExportScope.Everything
                        Case Else
                            Return False
                    End Select
                End Using
            Else
                scope = ExportScope.Everything
            End If
        End If

        Dim isAdditions As Boolean = (scope = ExportScope.Additions)
        Dim hasContent As Boolean
        If isAdditions Then
            hasContent = hasDrawnItems
        Else
            ' Hidden imports count as content because they are shown before writing. This is why a
            ' map whose imports are all hidden can still be exported.
            hasContent = routesOverlay.Markers.Count > 0 OrElse routesOverlay.Routes.Count > 0 OrElse routesOverlay.Polygons.Count > 0 OrElse GisImportRegistry.HasHiddenImports
        End If
        If Not hasContent Then
            MsgBox("There are no waypoints, tracks, or routes to export.", vbOKOnly + MsgBoxStyle.Information, "Nothing to Export")
            Return False
        End If

        Dim exportDlg As New SaveFileDialog() With {
            .Title = If(isAdditions, "Export My Additions", "Export Tracks and Waypoints"),
            .Filter = "GPX Files (*.gpx)|*.gpx|KML Files (*.kml)|*.kml",
            .FilterIndex = 1,
            .DefaultExt = "gpx",
            .AddExtension = True,
            .RestoreDirectory = True,
            .ValidateNames = True
        }

        Using exportDlg
            ' With reload-at-start on, exporting everything to GPX loses the imported
            ' areas: ask for a file again until the user accepts that, picks KML, or
            ' there are no imported areas
            Dim areaCount As Integer
            ' The area count is taken again on every pass. For example, with reload on, an
            ' Everything export, the GPX filter and 3 imported areas, declining the warning
            ' reopens the save dialog. Switching to KML (filter 2) ends the loop.
            Do
                If exportDlg.ShowDialog() <> DialogResult.OK Then
                    Return False
                End If
                areaCount = GisImportRegistry.AllImports.Sum(Function(session) session.Polygons.Count)
            Loop While reloadAlways AndAlso Not isAdditions AndAlso exportDlg.FilterIndex = 1 AndAlso areaCount > 0 AndAlso Not ConfirmGpxAreaLoss(areaCount)

            Try
                Dim filePath As String = exportDlg.FileName
                Dim format As GisImportFormat = If(exportDlg.FilterIndex = 1, GisImportFormat.Gpx, GisImportFormat.Kml)
                ' Exporting "My Additions" leaves out everything the user did not
                ' draw or place; an ordinary export writes everything, showing any
                ' hidden import first so its contents are actually there to write
                Dim excludeItem As Func(Of Object, Boolean) = If(isAdditions, New Func(Of Object, Boolean)(Function(item) Not IsDrawnByUser(item)), Nothing)
                If Not isAdditions Then
                    GisImportRegistry.ShowAllHidden()
                End If
                Dim resultSummary As String
                If format = GisImportFormat.Gpx Then
                    resultSummary = GisExporter.ExportGpx(routesOverlay, filePath, excludeItem)
                Else
                    resultSummary = GisExporter.ExportKml(routesOverlay, filePath, excludeItem)
                End If
                ' Reached only after the exporter returned. An exception skips this line and
                ' leaves the unsaved flag set.
                _isMapContentChanged = False

                functions.Log("ExportTracksWaypoints: Exported " & scope.ToString & " to " & filePath)

                If reloadAlways Then
                    If isAdditions Then
                        ' Make sure this drawn content comes back in on each later
                        ' start, on top of the imported files
                        GisImportStartupService.RememberExportedFile(filePath, format)
                        resultSummary &= vbCrLf & vbCrLf & "PinPoint APRS will load this file at startup too."
                    Else
                        ' Exporting everything folds the imports and the drawn
                        ' additions together into this file: make it the only
                        ' startup file
                        GisImportRegistry.MergeAllInto(filePath, format, routesOverlay.Routes.Where(Function(route) IsDrawnByUser(route)).ToList(), routesOverlay.Markers.Where(Function(marker) IsDrawnByUser(marker)).ToList())
                        GisImportStartupService.ForgetExportedFiles()
                        resultSummary &= vbCrLf & vbCrLf & "This file now contains everything shown on the map. It is the only file PinPoint APRS will load at startup (plus anything added afterwards). The Files > Imported Files window lists it as one file."
                    End If
                End If

                MsgBox(resultSummary, vbOKOnly + MsgBoxStyle.Information, "Export Complete")
                Return True
            Catch ex As Exception
                functions.Log("!!Error in ExportTracksWaypoints: " & ex.Message)
                MsgBox("Export failed:" & vbCrLf & ex.Message, vbOKOnly + MsgBoxStyle.Critical, "Export Error")
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Other code calls this to mark the map as changed, so that closing the program prompts for an
    ''' export.
    ''' </summary>
    Friend Sub NoteMapContentChanged()
        _isMapContentChanged = True
    End Sub

    Private Function IsDrawnByUser(ByVal item As Object) As Boolean
        ' Whether an overlay item is one the user drew or placed themselves: not one an
        ' import put there, and not the live route of a drawing or measuring still in
        ' progress. A marker counts only when its tag starts with "gpxwpt"; any other
        ' item counts.
        If item Is Nothing OrElse GisImportRegistry.IsOwnedByImport(item) Then Return False
        ' Reference comparison: only these exact live route objects are excluded.
        If item Is _trackLiveRoute OrElse item Is _measureLiveRoute Then Return False
        Dim marker As GMapMarker = TryCast(item, GMapMarker)
        If marker IsNot Nothing Then
            ' A marker with no Tag counts as not drawn. For example, a Tag of "gpxwpt7" counts,
            ' while a Tag of Nothing or any other text does not.
            Dim tag As String = marker.Tag?.ToString()
            Return tag IsNot Nothing AndAlso tag.StartsWith("gpxwpt", StringComparison.Ordinal)
        End If
        ' Routes and polygons count whenever they do not belong to an import.
        Return True
    End Function

    ''' <summary>
    ''' Both counts go back to the caller through ByRef.
    ''' </summary>
    Private Sub CountUnexportedDrawnItems(ByRef trackCount As Integer, ByRef waypointCount As Integer)
        ' Count of the tracks in routesOverlay.Routes and waypoints in
        ' routesOverlay.Markers that IsDrawnByUser accepts
        trackCount = routesOverlay.Routes.Where(Function(route) IsDrawnByUser(route)).Count()
        waypointCount = routesOverlay.Markers.Where(Function(marker) IsDrawnByUser(marker)).Count()
    End Sub
    Private Function ConfirmExitWithUnexportedDrawings() As Boolean
        ' When the map content changed and there are drawn tracks or waypoints or
        ' imported files, asks whether to export them now, and asks again after an
        ' export that did not complete. Returns True when exit should proceed: nothing
        ' to save, the export completed, or the user chose "No, exit anyway"; False
        ' when the user cancelled.
        Try
            ' When nothing changed since the last clear or export, the program closes without
            ' asking.
            If Not _isMapContentChanged Then Return True
            ' Counts are taken again on each pass because an export that did not complete brings
            ' the question back.
            Do
                Dim trackCount, waypointCount As Integer
                CountUnexportedDrawnItems(trackCount, waypointCount)
                Dim hasImports As Boolean = GisImportRegistry.HasImports
                If trackCount + waypointCount = 0 AndAlso Not hasImports Then Return True

                Using dlg As New UnexportedDrawingsForm(trackCount, waypointCount, hasImports, My.Settings.importReloadAtStart)
                    ' No exits without saving. Yes exports everything. Retry exports only My
                    ' Additions. Any other result cancels the exit. Both export choices come back
                    ' to this question unless a file was written.
                    Select Case dlg.ShowDialog(Me)
                        Case DialogResult.No
                            Return True
                        Case DialogResult.Yes
                            If ExportTracksAndWaypoints(ExportScope.Everything) Then Return True
                        Case DialogResult.Retry
                            If ExportTracksAndWaypoints(ExportScope.Additions) Then Return True
                        Case Else
                            Return False
                    End Select
                End Using
            Loop
        Catch ex As Exception
            functions.Log("!!Error in ConfirmExitWithUnexportedDrawings: " & ex.Message)
            ' An error here lets the exit go ahead rather than blocking it.
            Return True
        End Try
    End Function
    Private Sub ShowImportMessage(ByVal isSilent As Boolean, ByVal message As String, ByVal icon As MsgBoxStyle, ByVal title As String)
        ' GIS import reports problems through this instead of plain message boxes:
        ' silent (reload-at-start) runs only write to the log and collect the
        ' problem rather than interrupting each start
        If Not isSilent Then
            ' Map MsgBoxStyle icons to MessageBoxIcon icons
            Dim mbIcon As MessageBoxIcon = MessageBoxIcon.Information
            ' Only the bits kept by the mask are compared, so other flags combined into icon do
            ' not affect the choice. Anything other than Critical or Exclamation is shown as
            ' Information.
            If (icon And &H70) = MsgBoxStyle.Critical Then
                mbIcon = MessageBoxIcon.Error
            ElseIf (icon And &H70) = MsgBoxStyle.Exclamation Then
                mbIcon = MessageBoxIcon.Warning
            End If
            CenteredMessageBox.Show(Me, message, title, MessageBoxButtons.OK, mbIcon)
        Else
            ' Only CR-LF pairs are joined. A bare line feed is left in place.
            Dim cleanMsg As String = message.Replace(vbCrLf, " ") ' Replace newlines with spaces for log readability
            functions.Log("GIS import (reloading at start): " & title & ": " & cleanMsg)
            _silentImportProblems.Add(cleanMsg)
        End If
    End Sub
    Private Function BeginGisImport(ByVal filePath As String, ByVal format As GisImportFormat, ByVal isSilent As Boolean, ByRef replacedImport As GisImport) As GisImport
        ' Starts importing filePath as a new import in the registry. When the file is
        ' already imported and the import is not silent, asks whether to replace it,
        ' keep both copies or cancel; returns Nothing on cancel. replacedImport
        ' receives the older import to replace, which EndGisImport removes after a
        ' successful load.
        replacedImport = Nothing

        ' If this file is already imported then ask
        Dim existing As GisImport = GisImportRegistry.FindByPath(filePath)
        ' A silent import never asks. A second copy of the same file then stays next to the first,
        ' because replacedImport remains Nothing.
        If existing IsNot Nothing AndAlso Not isSilent Then
            Dim reply As DialogResult = CenteredMessageBox.Show(Me, "'" & existing.DisplayName & "' is already on the map. Import again?" & vbCrLf & vbCrLf & "Yes: Replace it with the file's current contents" & vbCrLf & "No: Keep both copies" & vbCrLf, "Import Again", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If reply = DialogResult.Cancel Then Return Nothing
            ' The No answer means keep both copies, so replacedImport stays Nothing.
            If reply = DialogResult.Yes Then replacedImport = existing
        End If

        ' A new session starts even for a replacement. The older import stays on the map until
        ' EndGisImport, so a failed reload leaves it in place.
        Return GisImportRegistry.BeginImport(filePath, format)
    End Function
    Private Sub EndGisImport(ByVal session As GisImport, ByVal replacedImport As GisImport)
        ' An import attempt is done. When the registry keeps the session and an older
        ' import of the same file is being replaced, that older import is removed and
        ' its markers are disposed of.
        Try
            ' When FinishImport returns False, the older import is kept.
            If GisImportRegistry.FinishImport(session) Then
                If replacedImport IsNot Nothing Then
                    DisposeMarkersLater(GisImportRegistry.Remove(replacedImport))
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged. The caller is not told.
            functions.Log("!!Error in EndGisImport: " & ex.Message)
        End Try
    End Sub
    Private Shared Sub RememberImportStyle(ByVal session As GisImport, ByVal style As TrackImportStyle)
        ' Record a track's applied style on its import
        session.HasSavedStyle = True
        ' The color is stored as a packed ARGB integer so it can be rebuilt exactly later.
        session.SavedStyleColorArgb = style.Color.ToArgb
        session.SavedStyleWidth = style.Width
        session.SavedStyleOpacity = style.Opacity
    End Sub
    Private Sub DisposeMarkersLater(ByVal markers As List(Of GMapMarker))
        ' NOT OK TO DISPOSE THE MARKER HERE IF THIS CAUSED ITS MOUSE-OVER !! It would crash when rendering
        Dim pendingMarkers = markers
        ' A Nothing or empty list posts nothing. The posted lambda keeps its own reference to the
        ' list until it runs.
        If pendingMarkers IsNot Nothing AndAlso pendingMarkers.Count <> 0 Then
            ' BeginInvoke places the work on the form's message queue and returns at once.
            BeginInvoke(Sub()
                            ' This runs in the next message loop cycle
                            For Each marker In pendingMarkers
                                marker.Dispose()
                            Next
                        End Sub)
        End If
    End Sub
    Friend Sub RemoveGisImportWithConfirmation(ByVal session As GisImport, ByVal owner As IWin32Window)
        ' Asks whether to remove session's tracks and waypoints from the map, and then
        ' does so upon confirmation
        If session Is Nothing Then Return
        Try
            Dim itemCount As String = session.ItemCount.ToString()
            ' The wording follows the count, for example "1 item" or "12 items".
            Dim description As String = itemCount & If(session.ItemCount = 1, " item", " items")
            Dim reply As DialogResult = CenteredMessageBox.Show(owner, "Remove '" & session.DisplayName & "' and its " & description & " from the map?" & vbCrLf & vbCrLf & "Tracks, areas and waypoints you added yourself or other imported files are not affected.", "Remove Imported File", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If reply <> DialogResult.Yes Then Return
            ' The style edit is cancelled before removal, so it never acts on items that are gone.
            CancelTrackStyleEdit() ' A style edit in progress might change an item that is about to disappear
            DisposeMarkersLater(GisImportRegistry.Remove(session))
        Catch ex As Exception
            functions.Log("!!Error in RemoveGisImportWithConfirmation: " & ex.Message)
        End Try
    End Sub
    Friend Sub RemoveAllGisImportsWithConfirmation(ByVal owner As IWin32Window)
        ' Asks whether to remove every imported file's tracks and waypoints from the map,
        ' and then does so upon confirmation
        Try
            Dim [imports] As IList(Of GisImport) = GisImportRegistry.AllImports
            If [imports].Count = 0 Then Return
            ' The total item count covers all imports. It is only used in the question text.
            Dim itemCount As Integer = [imports].Sum(Function(session) session.ItemCount)
            Dim reply As DialogResult = CenteredMessageBox.Show(owner, "Remove all " & [imports].Count.ToString() & If([imports].Count = 1, " imported file", " imported files") & " (" & itemCount.ToString() & " items) from the map?" & vbCrLf & vbCrLf & "Tracks, areas and waypoints you drew or placed yourself are not affected.", "Remove All Imported Files", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If reply <> DialogResult.Yes Then Return
            CancelTrackStyleEdit() ' A style edit in progress might change an item that is about to disappear
            ' Each import is removed separately, and the markers of each are disposed of later.
            For Each session As GisImport In [imports]
                DisposeMarkersLater(GisImportRegistry.Remove(session))
            Next
        Catch ex As Exception
            functions.Log("!!Error in RemoveAllGisImportsWithConfirmation: " & ex.Message)
        End Try
    End Sub
    Private Sub BuildImportedFilesMenus()
        ' Builds the "Imported Files..." item on the File menu, plus the "Edit track
        ' style...", "Save import as..." and "Remove entire import..." items on the
        ' track, polygon and waypoint right-click menus
        Try
            Dim importedFilesItem As New ToolStripMenuItem("Imported Files...")
            AddHandler importedFilesItem.Click, Sub()
                                                    ShowImportedFilesForm()
                                                End Sub
            ' The item goes right below the export item. If that item were missing, IndexOf gives
            ' -1, and the new item would land at the top.
            FileToolStripMenuItem.DropDownItems.Insert(FileToolStripMenuItem.DropDownItems.IndexOf(ExportTracksWaypointsToolStripMenuItem) + 1, importedFilesItem)

            ' Track menu items, styled like its Delete item
            _editTrackStyleMenuItem = New ToolStripMenuItem("✎  Edit track style...") With {
                .BackColor = DeleteTrackToolStripMenuItem.BackColor,
                .ForeColor = DeleteTrackToolStripMenuItem.ForeColor,
                .Font = DeleteTrackToolStripMenuItem.Font
            }
            AddHandler _editTrackStyleMenuItem.Click, Sub()
                                                          ' The lambda reads _rightClickedRoute when it is
                                                          ' clicked, so it acts on the most recent
                                                          ' right-click.
                                                          BeginTrackStyleEdit(_rightClickedRoute)
                                                      End Sub
            _saveImportMenuItem = New ToolStripMenuItem(TrackMenuIconSave & "  Save import as...") With {
                .Visible = False,
                .BackColor = DeleteTrackToolStripMenuItem.BackColor,
                .ForeColor = DeleteTrackToolStripMenuItem.ForeColor,
                .Font = DeleteTrackToolStripMenuItem.Font
            }
            AddHandler _saveImportMenuItem.Click, Sub()
                                                      SaveImportFromMenu()
                                                  End Sub
            ' Both items are inserted at position 0. The later insert goes above, so the order is
            ' style edit, then save, then the original items.
            ContextMenuStripRoute.Items.Insert(0, _saveImportMenuItem)
            ContextMenuStripRoute.Items.Insert(0, _editTrackStyleMenuItem)
            ' The three menus are each given one item and one separator, in this order.
            ' PrepareImportMenuItems relies on the two lists lining up by index.
            AddRemoveImportMenuItem(ContextMenuStripRoute, DeleteTrackToolStripMenuItem, TrackMenuIconRemoveImport)
            AddRemoveImportMenuItem(ContextMenuStripPolygon, DeletePolygonToolStripMenuItem, TrackMenuIconRemoveImport)
            AddRemoveImportMenuItem(ContextMenuStrip2, RemoveWaypointToolStripMenuItem, TrackMenuIconRemoveImport)
        Catch ex As Exception
            functions.Log("!!Error in BuildImportedFilesMenus: " & ex.Message)
        End Try
    End Sub

    Private Sub SaveImportFromMenu()
        ' Runs "Save import as..." for the import the last right-click was over
        Dim session As GisImport = _menuImport
        ' Nothing happens when the right-click was not over an import.
        If session IsNot Nothing Then SaveImportToNewFile(session, Me)
    End Sub

    ' The import that the last right-clicked route, polygon or marker belongs to, used
    ' by "Remove entire import..." and "Save import as..."
    ' The "Remove entire import" items of all three menus, shown only when that menu
    ' opened over an import
    ' A separator above each of them, shown and hidden along with it

    Private Sub AddRemoveImportMenuItem(ByVal menu As ContextMenuStrip, ByVal styleSource As ToolStripMenuItem, ByVal iconPrefix As String)
        ' Appends "Remove entire import..." and the separator above it to a right-click
        ' menu, styled after styleSource: both hidden until the menu opens over an import
        Dim separator As New ToolStripSeparator() With {.Visible = False}
        Dim removeImportMenuItem As New ToolStripMenuItem("Remove entire import...") With {
            .Tag = iconPrefix,
            .Visible = False,
            .BackColor = styleSource.BackColor,
            .ForeColor = styleSource.ForeColor,
            .Font = styleSource.Font
        }
        AddHandler removeImportMenuItem.Click, Sub()
                                                   ' The import the right-click was over,
                                                   ' not the one the mouse is over now that
                                                   ' the menu is up
                                                   Dim session As GisImport = _menuImport
                                                   ' Cleared before the question is asked, so a later
                                                   ' click cannot reuse this import.
                                                   _menuImport = Nothing
                                                   RemoveGisImportWithConfirmation(session, Me)
                                               End Sub
        menu.Items.Add(separator)
        menu.Items.Add(removeImportMenuItem)
        ' The separator and the item are added together, so index i in both lists belongs to the
        ' same menu.
        _removeImportSeparators.Add(separator)
        _removeImportMenuItems.Add(removeImportMenuItem)
    End Sub

    Private Sub PrepareImportMenuItems(ByVal clickedItem As Object)
        ' clickedItem, a route, polygon or marker, is the one a right-click just landed
        ' on: names the import it belongs to, shows "Remove entire import...", and sets
        ' the import used by "Save import as...", or hides those items when clickedItem
        ' is not part of an import
        Try
            ' FindOwner gives Nothing for drawn items. That hides every import item and leaves
            ' _menuImport empty for the click handlers.
            _menuImport = GisImportRegistry.FindOwner(clickedItem)
            Dim isImport As Boolean = _menuImport IsNot Nothing

            Dim suffix As String = String.Empty
            If isImport Then
                Dim importName As String = _menuImport.DisplayName
                If importName.Length > RemoveImportMenuNameLength Then importName = importName.Substring(0, RemoveImportMenuNameLength) & "…"
                ' Ampersands are doubled so the menu shows them as written instead of treating
                ' them as access keys. For example, "A&B.gpx" with 3 items gives "Remove entire
                ' import 'A&&B.gpx' (3 items)...", which displays as A&B.gpx.
                suffix = "Remove entire import '" & importName.Replace("&", "&&") & "' (" & _menuImport.ItemCount.ToString() & If(_menuImport.ItemCount = 1, " item", " items") & ")..."
            End If

            For i As Integer = 0 To _removeImportMenuItems.Count - 1
                _removeImportMenuItems(i).Visible = isImport
                _removeImportSeparators(i).Visible = isImport
                If isImport Then
                    ' Keep the icon the item was built with
                    Dim iconPrefix As String = TryCast(_removeImportMenuItems(i).Tag, String)
                    ' An item built without an icon prefix shows only the suffix, with no leading
                    ' spaces.
                    _removeImportMenuItems(i).Text = (If(String.IsNullOrEmpty(iconPrefix), String.Empty, iconPrefix & "  ")) & suffix
                End If
            Next
            ' Checked for Nothing because BuildImportedFilesMenus may have stopped on an error
            ' before creating this item.
            If _saveImportMenuItem IsNot Nothing Then _saveImportMenuItem.Visible = isImport
        Catch ex As Exception
            functions.Log("!!Error in PrepareImportMenuItems: " & ex.Message)
        End Try
    End Sub
    Private Sub ShowImportedFilesForm()
        ' Shows the "Imported Files" window, brings it to the top if it is already open
        Try
            ' A closed window has been disposed, so a new one is made. Show(Me) opens it as an
            ' owned, non-modal window.
            If _importedFilesForm Is Nothing OrElse _importedFilesForm.IsDisposed Then
                _importedFilesForm = New ImportedFilesForm()
                _importedFilesForm.Show(Me)
            Else
                ' A minimized window is restored first, because Activate alone would leave it
                ' minimized.
                If _importedFilesForm.WindowState = FormWindowState.Minimized Then
                    _importedFilesForm.WindowState = FormWindowState.Normal
                End If
                _importedFilesForm.Activate()
            End If
        Catch ex As Exception
            functions.Log("!!Error in ShowImportedFilesForm: " & ex.Message)
        End Try
    End Sub

End Class
