Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports System.Drawing.Drawing2D
Imports System.Net.Sockets
Imports Application = System.Windows.Forms.Application
Imports PinPoint.bearing
Imports PinPoint.aprsString

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    '=========================================================================
    ' Start-up reload of previously imported GIS imports. Reads the
    ' catalogue of imported files persisted from the previous session and
    ' re-imports each one silently, restoring its chosen style and its
    ' show/hide state. A file that has since been deleted or moved is skipped
    ' and reported, so one dead entry never blocks the rest.
    '=========================================================================
 Private Sub ReloadPreviousImportsAtStartup()
        Try
            ' The setting gates the whole reload. When it is off, the catalogue is never read and
            ' the map is left as it is.
            If Not My.Settings.importReloadAtStart Then Exit Sub
            ' Each remembered entry supplies a path, a format name, an optional saved style and a
            ' hidden flag, which the loop below reads.
            Dim entries = GisImportStartupService.LoadRememberedImports()
            ' An empty catalogue returns before the problem list is cleared or the map is
            ' repainted, so nothing is logged either.
            If entries.Count = 0 Then Exit Sub

            ' Holds one readable reason per entry that did not come back. All of them are joined
            ' into a single warning after the loop.
            Dim skipped As New System.Collections.Generic.List(Of String)
            _silentImportProblems.Clear()

            ' Each entry runs inside its own Try. An exception from one file is logged and added
            ' to skipped, and the loop goes on with the next entry.
            For Each e In entries
                Try
                    ' A missing file is skipped before any import is attempted, so the import
                    ' methods never see a path that is gone.
                    If Not System.IO.File.Exists(e.FilePath) Then
                        skipped.Add("'" & e.FilePath & "' was not found")
                        Continue For
                    End If

                    ' The remembered style. Only a saved style is
                    ' honoured, so a re-import restores the user's last pick and
                    ' otherwise keeps the file's own look.
                    Dim style As TrackImportStyle = Nothing
                    ' FromArgb on the stored integer unpacks all four channels, so the alpha saved
                    ' with the color comes back too, alongside the separate opacity value.
                    If e.HasSavedStyle Then
                        style = New TrackImportStyle With {
                            .Color = System.Drawing.Color.FromArgb(e.StyleColorArgb),
                            .Width = e.StyleWidth,
                            .Opacity = e.StyleOpacity}
                    End If

                    ' Import silently (no per-file dialogs) and without logging the
                    ' successful load; problems are collected in _silentImportProblems.
                    _silentImportProblems.Clear()
                    ' The stored format is compared as text against the enum member names. Any
                    ' other text reaches Case Else and is reported as an unknown type.
                    Select Case e.Format
                        Case GisImportFormat.Gpx.ToString()
                            ' The True argument selects the silent mode. A Nothing style is passed
                            ' through unchanged.
                            ImportGpxFile(e.FilePath, True, style)
                        Case GisImportFormat.Kml.ToString()
                            ImportKmlFile(e.FilePath, True, style)
                        Case GisImportFormat.GeoJson.ToString()
                            ImportGeoJsonFile(e.FilePath, True, style)
                        Case Else
                            ' Continue For also skips the registry lookup and the hidden-state
                            ' restore, since nothing was imported for this entry.
                            skipped.Add("'" & e.FilePath & "' has an unknown file type")
                            Continue For
                    End Select

                    ' Success is judged by whether the registry now holds an import for this path,
                    ' not by a return value from the import call.
                    Dim imp = GisImportRegistry.FindByPath(e.FilePath)
                    If imp Is Nothing Then
                        ' Only the first collected problem is shown, in brackets. With none
                        ' collected, the message simply ends at "could not be loaded".
                        Dim reason = If(_silentImportProblems.Count > 0,
                            " (" & _silentImportProblems(0) & ")", String.Empty)
                        skipped.Add("'" & e.FilePath & "' could not be loaded" & reason)
                    ElseIf e.IsHidden Then
                        ' Restore the import to hidden.
                        GisImportRegistry.SetHidden(imp, True)
                    End If
                Catch ex As Exception
                    ' The "!!" prefix marks error lines in the log, as in the other handlers here.
                    Log("!!Error reloading import '" & e.FilePath & "': " & ex.Message)
                    skipped.Add("'" & e.FilePath & "' could not be loaded (" & ex.Message & ")")
                End Try
            Next

            ' The map is repainted once after all files are handled, not once per file.
            MapControl1.Invalidate()
            ' The first number is the registry's total count of imports, set against the number of
            ' catalogue entries tried. For example, three entries with one missing file log
            ' "Reloaded 2 of 3" when no other imports are registered.
            Log("ReloadPreviousImportsAtStartup: Reloaded " & GisImportRegistry.AllImports.Count.ToString() & " of " & entries.Count.ToString() & " imported file(s)")

            ' Surface any file that could not be reloaded, so it stays in the
            ' Event List even though the successful reloads remain silent.
            If skipped.Count > 0 Then
                ' All reasons go into one Warning line, for example: "...: 'a.gpx' was not found;
                ' 'b.kml' has an unknown file type."
                My.Forms.EventsList.Write("Some files imported last time could not be loaded again: " & String.Join("; ", skipped) & ".", EventSeverity.Warning)
            End If
        Catch ex As Exception
            ' Failures outside the per-file loop, such as reading the catalogue, end the reload
            ' here without reaching the caller.
            Log("!!Error in ReloadPreviousImportsAtStartup: " & ex.Message)
        End Try
    End Sub

    ' Applies a color, width and dash pattern to a route's stroke pen,
    ' replacing and disposing any previous pen.
    Private Shared Sub SetRouteStroke(ByVal route As GMapRoute, ByVal lineColor As System.Drawing.Color, ByVal lineWidth As Single, ByVal dash As System.Drawing.Drawing2D.DashStyle)
        ' The old pen is held so it can be disposed only after the route already points at its
        ' replacement. The route never refers to a disposed pen.
        Dim oldPen As System.Drawing.Pen = route.Stroke
        ' Every call allocates a new Pen that the route then owns. It is disposed by the next
        ' restyle or by DeleteRoute.
        route.Stroke = New System.Drawing.Pen(lineColor) With {
            .Width = lineWidth,
            .DashStyle = dash}
        ' The null check covers routes that had no stroke before this call.
        If oldPen IsNot Nothing Then oldPen.Dispose()
    End Sub

    ' Begins interactive style editing for the specified track or imported line.
    ' Caches the style of every line that may be changed (all of them when the
    ' line belongs to an import, otherwise just this one), and shows the
    ' floating color, width and opacity control above the map. Any edit already
    ' in progress is finished without committing before the new one begins.
    Friend Sub BeginTrackStyleEdit(ByVal route As GMapRoute)
        ' Restyling is refused while a track is being drawn, and a Nothing route is ignored.
        If route Is Nothing OrElse _isDrawingTrack Then Exit Sub
        Try
            'Drop any edit already in progress without committing it.
            CancelTrackStyleEdit()

            'The route must still be part of the map.
            If Not routesOverlay.Routes.Contains(route) Then Exit Sub

            ' FindOwner returns the import holding this route, or Nothing for a track that did not
            ' come from an import. That choice decides between editing one line and editing the
            ' whole import.
            Dim session As GisImport = GisImportRegistry.FindOwner(route)
            Dim stroke As System.Drawing.Pen = route.Stroke
            ' A route with no pen starts the palette at blue with width 2.
            Dim color As System.Drawing.Color = If(stroke IsNot Nothing, stroke.Color, System.Drawing.Color.Blue)
            Dim width As Single = If(stroke IsNot Nothing, stroke.Width, 2.0F)
            ' Converts alpha 0..255 to a percentage. For example, A=128 gives 128*100/255 = 50.2,
            ' which CInt turns into 50, and A=255 gives 100.
            Dim opacityPercent As Integer = CInt(color.A * 100 / 255)

            'Remember which track is being edited and which import it belongs to.
            _trackEditRoute = route
            ' These fields are shared with the palette handlers and FinishTrackStyleEdit. They are
            ' cleared only in that method's Finally block.
            _trackEditSession = session

            'Remember each line's original style, so a cancel can restore it.
            _trackEditOriginals.Clear()
            Dim targets As New System.Collections.Generic.List(Of GMapRoute)
            If session Is Nothing Then
                targets.Add(route)
            Else
                ' For an import, every one of its routes is captured, including the one that was
                ' clicked.
                targets.AddRange(session.Routes)
            End If
            For Each trg In targets
                Dim pen As System.Drawing.Pen = trg.Stroke
                ' A line without a pen gets no original entry, so neither the preview nor a cancel
                ' will ever change it.
                If pen Is Nothing Then Continue For
                ' Color is stored as a packed ARGB integer so the original alpha survives. The
                ' dash style is kept so previews and restores never alter the dash pattern.
                _trackEditOriginals.Add(New OriginalTrackStyle() With {
                    .Route = trg, .ColorArgb = pen.Color.ToArgb(), .Width = pen.Width, .Dash = pen.DashStyle})
            Next

            'Show the floating control, centred near the top of the map.
            _trackEditPalette = New TrackEditPalette(color, width, opacityPercent, session IsNot Nothing AndAlso session.Routes.Count > 1, session IsNot Nothing)
            ' The palette is created with the current color, width and opacity. Its first flag is
            ' set only for an import with more than one line, and its second whenever the route
            ' belongs to an import. Every handler added here must be removed with the same
            ' AddressOf target in FinishTrackStyleEdit.
            AddHandler _trackEditPalette.StyleChanged, AddressOf TrackEditPalette_StyleChanged
            AddHandler _trackEditPalette.ApplyRequested, AddressOf TrackEditPalette_ApplyRequested
            AddHandler _trackEditPalette.CancelRequested, AddressOf TrackEditPalette_CancelRequested
            AddHandler _trackEditPalette.SaveImportRequested, AddressOf TrackEditPalette_SaveImportRequested
            ' Show(Me) makes the main form the owner of this separate floating window.
            _trackEditPalette.Show(Me)
            ' X centres the palette over the map and is clamped at 0 when the palette is wider
            ' than the map. For example, a map 800 wide and a palette 300 wide give (800-300)\2 =
            ' 250. Y is 16 pixels below the map top, and both are converted to screen coordinates.
            _trackEditPalette.Location = MapControl1.PointToScreen(New System.Drawing.Point(
                Math.Max(0, (MapControl1.Width - _trackEditPalette.Width) \ 2), 16))

            Log("BeginTrackStyleEdit: Editing '" & route.Name & "'")
        Catch ex As Exception
            ' On any failure the cancel below tears down whatever was set up so far and restores
            ' any styles already captured.
            Log("!!Error in BeginTrackStyleEdit: " & ex.Message)
            CancelTrackStyleEdit()
        End Try
    End Sub

    ' Called while the control is being changed. The newly chosen color, width
    ' and opacity are applied as a live preview to the track being edited, or
    ' to every track of the import when "All tracks" is selected.
    Private Sub TrackEditPalette_StyleChanged(sender As Object, e As EventArgs)
        Try
            ' Events that arrive after editing ends find these fields cleared and return here.
            ' Below, opacity percent × 2.55 becomes alpha, clamped to 0..255: 40% gives 102, and
            ' 50% gives 127.5, which CInt rounds to 128.
            If _trackEditPalette Is Nothing OrElse _trackEditRoute Is Nothing Then Exit Sub

            'The chosen opacity feeds into the alpha channel, so preview shows it.
            Dim previewColor As System.Drawing.Color = System.Drawing.Color.FromArgb(
                Math.Min(255, Math.Max(0, CInt(_trackEditPalette.CurrentOpacity * 2.55))),
                _trackEditPalette.CurrentColor)

            'Preview the new style on either the whole import or just this track,
            'restoring the others to their original colors when only one is edited.
            Dim applyToAll As Boolean = _trackEditPalette.IsAllTracksChosen
            ' The loop walks the captured originals, not the import's current routes, so a line
            ' added to the import after editing began is never previewed.
            For Each o In _trackEditOriginals
                ' Lines deleted from both the map and the import since editing began are skipped.
                If Not IsTrackStillEditable(o.Route) Then Continue For
                If applyToAll OrElse o.Route Is _trackEditRoute Then
                    ' The original dash is passed on, so the preview changes only color, width and
                    ' alpha.
                    SetRouteStroke(o.Route, previewColor, _trackEditPalette.CurrentWidth, o.Dash)
                Else
                    ' Lines that are not selected are reset on every event. Switching from "All
                    ' tracks" back to one line therefore undoes the preview on the others.
                    SetRouteStroke(o.Route, System.Drawing.Color.FromArgb(o.ColorArgb), o.Width, o.Dash)
                End If
            Next
            ' One repaint per change shows the preview immediately.
            MapControl1.Invalidate()
        Catch ex As Exception
            Log("!!Error in TrackEditPalette_StyleChanged: " & ex.Message)
        End Try
    End Sub

    ' True when the route is still part of the map, or still belongs to the
    ' import session under edit.
    Private Function IsTrackStillEditable(ByVal route As GMapRoute) As Boolean
        ' Either condition is enough: a route taken off the map but still listed in the session
        ' under edit still counts as editable.
        Return routesOverlay.Routes.Contains(route) OrElse
            (_trackEditSession IsNot Nothing AndAlso _trackEditSession.Routes.Contains(route))
    End Function

    ' The Apply button commits the displayed color, width and opacity.
    Private Sub TrackEditPalette_ApplyRequested(sender As Object, e As EventArgs)
        ' isSavedToFile keeps its default of False, so an applied edit marks the map as changed.
        FinishTrackStyleEdit(True)
    End Sub

    ' Cancel restores the original color, width and opacity of the tracks.
    Private Sub TrackEditPalette_CancelRequested(sender As Object, e As EventArgs)
        ' The restore works only from the originals captured when editing began.
        FinishTrackStyleEdit(False)
    End Sub

    ' The Save As Import button exports the import to a brand-new GPX or KML
    ' file and rebinds the session to that new file. Only when the save
    ' succeeds is the edit committed.
    Private Sub TrackEditPalette_SaveImportRequested(sender As Object, e As EventArgs)
        Try
            ' A plain track has no session, so the save request does nothing for it.
            If _trackEditSession Is Nothing Then Exit Sub
            ' The palette is passed as the owner, so the save dialog and the message boxes appear
            ' over it.
            If SaveImportToNewFile(_trackEditSession, _trackEditPalette) Then
                ' The commit is flagged as saved, so the map is not marked changed. A False result
                ' leaves the palette open for further edits.
                FinishTrackStyleEdit(True, True)
            End If
        Catch ex As Exception
            ' Any exception is only logged, and edit mode stays open.
            Log("!!Error in TrackEditPalette_SaveImportRequested: " & ex.Message)
        End Try
    End Sub

    ' Leaves edit mode quietly, without committing, when an edit is open.
    Private Sub CancelTrackStyleEdit()
        ' The palette check makes this a no-op when no edit is open. BeginTrackStyleEdit relies on
        ' that to call it unconditionally.
        If _trackEditPalette IsNot Nothing Then FinishTrackStyleEdit(False)
    End Sub

    ' Ends edit mode and removes the floating control. When the edit is not
    ' committed, each line's original style is restored; a committed edit keeps
    ' the new color, width and opacity (and the map is marked changed unless
    ' the import has just been saved to a file). Safe to call more than once:
    ' the event handlers are removed before the control is disposed, and all
    ' edit state is cleared by the finally block.
    Private Sub FinishTrackStyleEdit(ByVal isCommitted As Boolean, Optional ByVal isSavedToFile As Boolean = False)
        Try
            ' The uncommitted path writes back every captured line from its stored values,
            ' including lines that were only previewed.
            If Not isCommitted Then
                'Restore every line's original style.
                For Each o In _trackEditOriginals
                    ' A line removed from both the map and the session is left alone.
                    If Not IsTrackStillEditable(o.Route) Then Continue For
                    SetRouteStroke(o.Route, System.Drawing.Color.FromArgb(o.ColorArgb), o.Width, o.Dash)
                Next
            ElseIf Not isSavedToFile Then
                'An applied change keeps the new color, width and opacity.
                NoteMapContentChanged()
            End If
        Catch ex As Exception
            ' Errors during the restore are only logged. The Finally block still tears down the
            ' palette and all edit state.
            Log("!!Error in FinishTrackStyleEdit: " & ex.Message)
        Finally
            'Reset all edit state before touching the control, so no style events
            'arrive once editing has finished.
            Dim palette As TrackEditPalette = _trackEditPalette
            ' The handlers read these fields, so once they are Nothing any late event stops at its
            ' first guard. A second call then finds no palette to close.
            _trackEditPalette = Nothing
            _trackEditRoute = Nothing
            _trackEditSession = Nothing
            ' Clearing the originals means a later cancel with no edit open has nothing to
            ' restore.
            _trackEditOriginals.Clear()
            If palette IsNot Nothing Then
                ' RemoveHandler needs the same method targets that were given to AddHandler,
                ' otherwise the palette would keep calling into this form.
                RemoveHandler palette.StyleChanged, AddressOf TrackEditPalette_StyleChanged
                RemoveHandler palette.ApplyRequested, AddressOf TrackEditPalette_ApplyRequested
                RemoveHandler palette.CancelRequested, AddressOf TrackEditPalette_CancelRequested
                RemoveHandler palette.SaveImportRequested, AddressOf TrackEditPalette_SaveImportRequested
                ' The local copy is closed and disposed after it has been detached from every
                ' handler.
                palette.CloseByOwner()
                palette.Dispose()
            End If
            ' The repaint runs even when no palette was open, so restored or committed strokes
            ' show at once.
            MapControl1.Invalidate()
        End Try
    End Sub

    ' Exports the imported file to a brand-new GPX or KML file chosen by the
    ' user and, on success, rebinds the session to that new file. Returns True
    ' on success; cancelling the dialog, or an export error, returns False and
    ' keeps edit mode open.
    Friend Function SaveImportToNewFile(ByVal session As GisImport, ByVal owner As IWin32Window) As Boolean
        ' Using disposes the dialog on every exit path, including the early Returns.
        Using dlg As New SaveFileDialog()
            dlg.Title = "Save Import As"
            dlg.Filter = "GPX Files (*.gpx)|*.gpx|KML Files (*.kml)|*.kml"
            ' FilterIndex is 1-based, with 1 for GPX and 2 for KML. Any format other than GPX,
            ' GeoJSON included, preselects KML.
            dlg.FilterIndex = If(session.Format = GisImportFormat.Gpx, 1, 2)
            dlg.DefaultExt = If(session.Format = GisImportFormat.Gpx, "gpx", "kml")
            dlg.AddExtension = True
            dlg.RestoreDirectory = True
            dlg.ValidateNames = True
            ' Suggests a new name, for example "walk.gpx" becomes "walk (edited)". The extension
            ' then comes from DefaultExt through AddExtension.
            dlg.FileName = System.IO.Path.GetFileNameWithoutExtension(session.FilePath) & " (edited)"

            ' Cancelling the first dialog returns False with nothing written.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then
                Return False
            End If

            'GPX cannot store areas as area shapes, so an import that contains
            'any is exported to GPX as plain lines. Ask before the areas lose
            'their fill color.
            Do While dlg.FilterIndex = 1 AndAlso session.Polygons.Count > 0
                ' The loop runs until the user accepts the loss, picks KML in a reopened dialog,
                ' or cancels. Declining the warning reopens the save dialog instead of giving up.
                If ConfirmGpxAreaLoss(session.Polygons.Count) Then Exit Do
                ' Cancelling the reopened dialog also leaves without writing.
                If dlg.ShowDialog(owner) <> DialogResult.OK Then
                    Return False
                End If
            Loop

            Try
                ' The chosen path and filter index are read only after the dialog has been
                ' accepted.
                Dim path As String = dlg.FileName
                ' The format follows the filter the user finally chose, not the session's original
                ' format.
                Dim format As GisImportFormat = If(dlg.FilterIndex = 1,
                                                   GisImportFormat.Gpx, GisImportFormat.Kml)
                ' The predicate picks from the whole overlay only the items that belong to this
                ' session, so other tracks on the map are not exported.
                Dim predicate As Func(Of Object, Boolean) = Function(item) Not session.Contains(item)
                If format = GisImportFormat.Gpx Then
                    GisExporter.ExportGpx(routesOverlay, path, predicate)
                Else
                    GisExporter.ExportKml(routesOverlay, path, predicate)
                End If
                ' The rebind happens only after the export returns. If the export throws, the
                ' session keeps its old path and format.
                GisImportRegistry.Rebind(session, path, format)
                Log("SaveImportToNewFile: Saved import to " & path)
                ' The confirmation names only the file, not its full path.
                CenteredMessageBox.Show(owner, "The imported file was saved as '" & System.IO.Path.GetFileName(path) & "'.",
                                        "Import Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            Catch ex As Exception
                Log("!!Error in SaveImportToNewFile: " & ex.Message)
                ' Export errors are both logged and shown, with the exception message after a line
                ' break.
                CenteredMessageBox.Show(owner, "The imported file could not be saved:" & vbCrLf & ex.Message,
                                        "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' A False result means the caller does not commit the edit.
                Return False
            End Try
        End Using
    End Function

    ' Asks the user to confirm saving to GPX despite the loss of the areas'
    ' fill. Returns True when the user agrees.
    Private Function ConfirmGpxAreaLoss(ByVal areaCount As Integer) As Boolean
        ' Only Yes counts as agreement. The text is pluralised, so 1 reads "1 area" and 3 reads "3
        ' areas".
        Return CenteredMessageBox.Show(Me,
                                       "GPX files have no shape for areas. The " & areaCount.ToString() & If(areaCount = 1, " area", " areas") & " would be saved as plain closed lines " &
                                       "and lose their fill color when this file is loaded again." & vbCrLf & vbCrLf &
                                       "KML keeps areas as they are. Save as GPX anyway?",
                                       "Save as GPX", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
    End Function

    Private Sub MapControl1_OnMapZoomChanged() Handles MapControl1.OnMapZoomChanged
        ' The label always shows the map's current zoom level.
        zoomLabel.Text = MapControl1.Zoom.ToString
        ' Keep an open APRS message warning window in step with the map.
        If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
            ' The form is only notified while it exists and has not been disposed.
            _warningListForm.NotifyViewportChanged()
        End If
    End Sub
    Private Sub SendBeaconToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendBeaconToolStripMenuItem.Click
        ' A beacon needs at least one live link, either APRS-IS or any connected TNC. With
        ' neither, a message is shown and nothing is sent.
        If _APRSISConnected = False And Tncs.Any(Function(tnc) tnc.IsConnected) = False Then
            MsgBox("No active connections. Please connect a TNC or APRS-IS first.", MsgBoxStyle.Critical, "No active connections")
            Exit Sub
        End If
        'Manually initiated transmission is handled by the same code as the timed beaconing.
        sendPositionBeacon(True)
        ' The log entry is written after the send call returns.
        Log("SendBeaconToolStripMenuItem_Click: Initiated manual send of position beacon")
    End Sub

    Private Sub MuteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MuteToolStripMenuItem.Click
        ' The mute flag is toggled, mirrored in the menu checkmark and stored in My.Settings so it
        ' is remembered.
        _mute = Not _mute
        MuteToolStripMenuItem.Checked = _mute
        My.Settings.soundMute = _mute
    End Sub


    Private Sub ClearStationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearStationsToolStripMenuItem.Click
        ' The menu item delegates to the public method so other code can clear stations the same
        ' way.
        ClearAllStations()
    End Sub
    ''' <summary>
    ''' Tracking polygon pens are disposed before anything is removed from the map.
    ''' </summary>
    Public Sub ClearAllStations()
        ' Dispose all track polygon pens before clearing.
        For Each s As Report In stations
            If s.trackingPolygons IsNot Nothing Then
                For Each p As GMapPolygon In s.trackingPolygons
                    If p IsNot Nothing Then p.Stroke?.Dispose()
                Next
            End If
        Next
        ' Clearing the overlay removes all of its markers and polygons at once, including the
        ' tracking polygons whose pens were just disposed.
        iconOverlay.Clear()
        ' A new empty Collection replaces the old one instead of emptying it.
        stations = New Microsoft.VisualBasic.Collection
        ' Clear LastHeard entries that were added from REP or TCP position packets (non-APRS).
        My.Forms.LastHeard.TreeView1.BeginUpdate()
        Try
            ' Only the REP and TCP position sections are cleared. Other Last Heard sections stay.
            For Each sec As String In {"REP:POS", "TCP:POS"}
                _lastHeardFilter.ClearSection(sec)
            Next
        Finally
            ' EndUpdate sits in Finally so the tree redraws again even if clearing throws.
            My.Forms.LastHeard.TreeView1.EndUpdate()
        End Try
        ' When the setting is on, the user's own station is mapped again after the clear.
        If My.Settings.mapShowMyPosition Then
            mapMyStation()
        End If
        Log("ClearAllStations: All stations removed from map, collection, and LastHeard")
    End Sub
    Private Sub RemoveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveToolStripMenuItem.Click
        Log("RemoveToolStripMenuItem_Click: Removing station " + _contextMenuCallsign)
        ' Acts on the callsign saved when the context menu opened.
        DeleteStation(_contextMenuCallsign)
    End Sub
    ''' <summary>
    ''' The lookup sits outside the Try, so a callsign that is not in stations raises from here to
    ''' the caller.
    ''' </summary>
    Public Function DeleteStation(callsign As String) As Boolean
        'Remove from overlay first, then dispose.
        Dim s As Report = stations(callsign)
        Try
            ' The marker leaves the overlay before it is disposed, so the map never draws a
            ' disposed marker.
            iconOverlay.Markers.Remove(s.symbol)
            s.symbol?.Dispose()
            If s.trackingPolygons IsNot Nothing Then
                For Each p As GMapPolygon In s.trackingPolygons
                    If p IsNot Nothing Then
                        p.Stroke?.Dispose()
                        ' Each tracking polygon's pen is disposed and the polygon taken off the
                        ' overlay.
                        iconOverlay.Polygons.Remove(p)
                    End If
                Next
            End If
            ' The Collection entry goes last, after every map object has been removed.
            stations.Remove(callsign)
        Catch ex As Exception
            Log("DeleteStation: Error removing station from map: " & ex.Message)
        End Try
        'Also remove from Last Heard tree (tag format: "REP:POS:callsign" or "TCP:POS:callsign")
        My.Forms.LastHeard.TreeView1.BeginUpdate()
        Try
            ' Both tag forms are removed because the station may have been heard over either path.
            _lastHeardFilter.RemoveEntry("REP:POS:" & callsign)
            _lastHeardFilter.RemoveEntry("TCP:POS:" & callsign)
        Catch ex As Exception
            Log("DeleteStation: Error removing Last Heard entries: " & ex.Message)
        Finally
            ' As in ClearAllStations, EndUpdate in Finally always resumes tree drawing.
            My.Forms.LastHeard.TreeView1.EndUpdate()
        End Try
        Return success
    End Function
    Private Sub EnableTrackingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnableTrackingToolStripMenuItem.Click
        ' Save the callsign before enabling/disabling tracking
        Dim callsign As String = _contextMenuCallsign
        Log("EnableTrackingToolStripMenuItem_Click: Enabling tracking for station " + callsign)

        ' Validate that the callsign is still valid and the station exists
        If callsign = "" OrElse Not stations.Contains(callsign) Then
            Log("!!EnableTrackingToolStripMenuItem_Click: Station " + callsign + " is no longer in the stations collection")
            Exit Sub
        End If

        ' Use the validated callsign for all operations
        Dim _report As Report = stations.Item(callsign)
        ' Turning tracking off also removes the drawn tracking polygons and disposes their pens.
        ' Turning it on only sets the flag.
        If _report.trackEnabled = False Then
            _report.trackEnabled = True
        Else
            _report.trackEnabled = False
            ' Errors while removing polygons are swallowed, and tracking stays disabled.
            Try
                If _report.trackingPolygons IsNot Nothing Then
                    For Each p As GMapPolygon In _report.trackingPolygons
                        If p IsNot Nothing Then
                            p.Stroke?.Dispose()
                            iconOverlay.Polygons.Remove(p)
                        End If
                    Next
                End If
            Catch
            End Try
        End If
        ' Update the station record in the Stations collection using the validated callsign
        stations.Remove(callsign)
        ' The record goes back under the same callsign key. Collection.Add places it at the end of
        ' the collection's order.
        stations.Add(_report, callsign)

    End Sub
    Private Sub TacticalCallToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TacticalCallToolStripMenuItem.Click
        ' The dialog opens modally at the context menu's position.
        My.Forms.tacticalcalledit.Location = ContextMenuStrip1.Bounds.Location
        My.Forms.tacticalcalledit.ShowDialog()
    End Sub


    Private Sub ResetWindowSizesPositionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetWindowSizesPositionsToolStripMenuItem.Click
        ' True is passed to resetWindows.
        resetWindows(True)
    End Sub


    Private Sub LastheardWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LastheardWindowToolStripMenuItem.Click
        ' The menu checkmark decides the action: a checked item hides the window, an unchecked one
        ' shows it, and the check is flipped to match.
        If LastheardWindowToolStripMenuItem.Checked Then
            My.Forms.LastHeard.Hide()
            LastheardWindowToolStripMenuItem.Checked = False
        Else
            My.Forms.LastHeard.Show()
            LastheardWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub GPSWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GPSWindowToolStripMenuItem.Click
        ' Same checkmark-driven toggle as the Last Heard window.
        If GPSWindowToolStripMenuItem.Checked Then
            My.Forms.GPSData.Hide()
            GPSWindowToolStripMenuItem.Checked = False
        Else
            My.Forms.GPSData.Show()
            GPSWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub CommMonitorWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CommMonitorWindowToolStripMenuItem.Click
        ' Same checkmark-driven toggle as the Last Heard window.
        If CommMonitorWindowToolStripMenuItem.Checked Then
            My.Forms.CommMonitor.Hide()
            CommMonitorWindowToolStripMenuItem.Checked = False
        Else
            My.Forms.CommMonitor.Show()
            CommMonitorWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub SaveCurrentWindowSizesPositionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCurrentWindowSizesPositionsToolStripMenuItem.Click
        ' Stores the current window layout via saveWindows.
        saveWindows()
    End Sub

    Private Sub MoveWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveWaypointToolStripMenuItem.Click
        ' Starts a move of the marker the context menu was opened on.
        BeginMarkerMove(contextMenuMarker)
    End Sub

    Private Sub MoveAPRSObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveAPRSObjectToolStripMenuItem.Click
        ' APRS objects use the same move as waypoints.
        BeginMarkerMove(contextMenuMarker)
    End Sub

    Private Sub RemoveWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveWaypointToolStripMenuItem.Click
        Log("RemoveWaypointToolStripMenuItem_Click: Remove waypoint " + contextMenuMarker.Tag.ToString())
        Try
            ' The marker leaves the routes overlay, is dropped from the import registry, and the
            ' map is then marked changed.
            routesOverlay.Markers.Remove(contextMenuMarker)
            GisImportRegistry.ForgetItem(contextMenuMarker)
            NoteMapContentChanged()
        Catch ex As Exception
            ' A failed removal is only logged and the waypoint stays.
            Log("Could not remove waypoint " + contextMenuMarker.Tag.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' The right-clicked route is cleared in Finally whether or not the delete succeeds, so the
    ''' same route cannot be deleted twice.
    ''' </summary>
    Private Sub DeleteTrackToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteTrackToolStripMenuItem.Click
        If _rightClickedRoute IsNot Nothing Then
            Log("DeleteTrackToolStripMenuItem_Click: Delete track '" & _rightClickedRoute.Name & "'")
            Try
                DeleteRoute(_rightClickedRoute)
            Catch ex As Exception
                Log("!!Error deleting track: " & ex.Message)
            Finally
                _rightClickedRoute = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the track delete, clearing the right-clicked polygon in Finally.
    ''' </summary>
    Private Sub DeletePolygonToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeletePolygonToolStripMenuItem.Click
        If _rightClickedPolygon IsNot Nothing Then
            Log("DeletePolygonToolStripMenuItem_Click: Delete polygon '" & _rightClickedPolygon.Name & "'")
            Try
                DeletePolygon(_rightClickedPolygon)
            Catch ex As Exception
                Log("!!Error deleting polygon: " & ex.Message)
            Finally
                _rightClickedPolygon = Nothing
            End Try
        End If
    End Sub

    ' Removes a single route (track or import line) from the map, along with
    ' its label marker and stroke pen. Any active track style edit for this
    ' route is cancelled first, because its stroke pen is about to be disposed.
    Private Sub DeleteRoute(ByVal route As GMapRoute)
        ' The comparison is by reference to the route under edit.
        If route Is _trackEditRoute Then CancelTrackStyleEdit()
        ' The route leaves the map and the registry before its label and pen are handled.
        routesOverlay.Routes.Remove(route)
        GisImportRegistry.ForgetItem(route)
        NoteMapContentChanged()
        'Also remove the label marker created with "tracklabel:" prefix
        Dim _routeLabel As String = "tracklabel:" & route.Name
        ' The loop walks backwards so RemoveAt never shifts unvisited items. Only the first
        ' matching label is removed.
        For i As Integer = routesOverlay.Markers.Count - 1 To 0 Step -1
            Dim _m As GMap.NET.WindowsForms.GMapMarker = routesOverlay.Markers(i)
            If _m.Tag IsNot Nothing AndAlso _m.Tag.ToString() = _routeLabel Then
                routesOverlay.Markers.RemoveAt(i)
                GisImportRegistry.ForgetItem(_m)
                Exit For
            End If
        Next
        ' The pen is disposed last, once the route is off the map and any edit has ended.
        If route.Stroke IsNot Nothing Then route.Stroke.Dispose()
    End Sub

    ' Removes a polygon from the map and disposes its stroke pen and fill brush.
    Private Sub DeletePolygon(ByVal poly As GMapPolygon)
        ' The polygon is removed from the overlay and the registry before its drawing objects are
        ' disposed.
        routesOverlay.Polygons.Remove(poly)
        GisImportRegistry.ForgetItem(poly)
        NoteMapContentChanged()
        ' Stroke and fill are each disposed only when present.
        If poly.Stroke IsNot Nothing Then poly.Stroke.Dispose()
        If poly.Fill IsNot Nothing Then poly.Fill.Dispose()
    End Sub

    Private Sub ShowTooltipToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowTooltipToolStripMenuItem.Click
        ' Toggles the context marker between tooltip on hover and tooltip always shown. The
        ' checkmark means always shown.
        If ShowTooltipToolStripMenuItem.Checked Then
            ShowTooltipToolStripMenuItem.Checked = False
            contextMenuMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver
        Else
            ShowTooltipToolStripMenuItem.Checked = True
            contextMenuMarker.ToolTipMode = MarkerTooltipMode.Always
        End If
    End Sub

    Private Sub CenterMapOnMyPositionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CenterMapOnMyPositionToolStripMenuItem.Click
        ' Centres on the stored own position and leaves the zoom unchanged.
        MapControl1.Position = New PointLatLng(_myLatitude, _myLongitude)
        Log("CenterMapOnMyPositionToolStripMenuItem_Click: Center map on my position")
    End Sub

    ''' <summary>
    ''' Returns True while setup is incomplete, which blocks the caller, and False when it is fine
    ''' to proceed. Each blocking case shows its own message.
    ''' </summary>
    Private Function checkForDefaults() As Boolean
        'does not let you proceed until you are sure
        If My.Settings.aprsMyCallsign = "N0CALL" Or My.Settings.aprsMyCallsign = "NOCALL" Or My.Settings.aprsMyCallsign = "NØCALL" Then
            MsgBox("Please enter your call sign under Tools > Options > APRS.", MsgBoxStyle.Critical, "Call Sign Required")
            Return True
        ElseIf _myLatitude = 39.37989 And _myLongitude = -104.856048 Then
            MsgBox("Please set your own location first using a GPS, or drag the map to your location and then hold the SHIFT key while clicking on the map on your location, and select 'Set As My Position'.", MsgBoxStyle.Critical, "Set Your Own Location First")
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub ConnectAPRSISToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConnectAPRSISToolStripMenuItem.Click
        ' Nothing happens until both checks pass. After that, the same menu item connects or
        ' disconnects depending on _APRSISConnected.
        If Not checkForDefaults() Then
            If Not _APRSISConnected Then
                ConnectAPRSIS(False)
            Else
                ' The disconnect path clears _APRSISintentConnected before DisconnectAPRSIS runs.
                _APRSISintentConnected = False
                DisconnectAPRSIS()
            End If

        End If
    End Sub

End Class
