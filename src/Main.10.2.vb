' Handles menu commands for the main map form, removes characters XML cannot hold from an
' XDocument, and runs the APRS-IS connect sequence. Station and track removal disposes Stroke and
' Fill objects before or after taking items out of the overlays. Last Heard changes are wrapped in
' BeginUpdate/EndUpdate so the tree redraws once. Connecting to APRS-IS happens in three steps.
' ConnectAPRSIS builds the login line on the UI thread and sets _isAPRSISConnecting.
' ConnectAPRSISWorker opens the socket and sends that line on a pool thread. CompleteAPRSISConnect
' is queued back through SafeBeginInvoke to store the client, start the read thread and update the
' APRS-IS state flags and status label.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports System.Xml
Imports System.Xml.Linq
Imports GMap.NET
Imports GMap.NET.ObjectModel
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports PinPoint.GeoPackageExporter
Imports PinPoint.MapTileManager
Imports PinPoint.My.Resources
Imports PinPoint.PositionBeacon
Imports PinPoint.PositionSource

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' Cleans text nodes, comments and attribute values in turn and returns the total number of
    ''' characters removed across all of them. Each node sequence is copied with ToList before any
    ''' Value is assigned. The same removedCount variable is passed ByRef to every call, so it
    ''' accumulates across the whole document.
    ''' </summary>
    Private Function RemoveInvalidXmlCharacters(ByVal doc As XDocument) As Integer
        Dim removedCount As Integer = 0

        For Each textNode As XText In doc.DescendantNodes.OfType(Of XText).ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(textNode.Value, removedCount)
            ' The strip function returns the very same string instance when nothing was removed,
            ' so this reference test writes back only values that actually changed.
            If cleaned IsNot textNode.Value Then
                textNode.Value = cleaned
            End If
        Next

        For Each commentNode As XComment In doc.DescendantNodes.OfType(Of XComment).ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(commentNode.Value, removedCount)
            If cleaned IsNot commentNode.Value Then
                commentNode.Value = cleaned
            End If
        Next

        For Each attributeNode As XAttribute In doc.Descendants().SelectMany(Function(el) el.Attributes()).ToList()
            Dim cleaned As String = StripInvalidXmlCharacters(attributeNode.Value, removedCount)
            If cleaned IsNot attributeNode.Value Then
                attributeNode.Value = cleaned
            End If
        Next

        Return removedCount
    End Function

    ''' <summary>
    ''' Scans the string once and builds a new string only when the first invalid character appears;
    ''' otherwise it returns the input instance unchanged. A valid surrogate pair counts as one unit
    ''' of two chars. A lone surrogate or other non-XML char is dropped and adds 1 to removedCount.
    ''' Example: "a", U+0001, "b" creates the builder at index 1 holding "a", counts 1, then appends
    ''' "b", giving "ab".
    ''' </summary>
    Private Function StripInvalidXmlCharacters(ByVal text As String, ByRef removedCount As Integer) As String
        Dim resultBuilder As StringBuilder = Nothing
        Dim index As Integer = 0

        While index < text.Length
            Dim currentChar As Char = text(index)
            Dim consumed As Integer = 1
            Dim isValid As Boolean

            ' IsXmlSurrogatePair takes the low char first, hence text(index + 1) before
            ' currentChar. The bounds test keeps a high surrogate at the very end from reading
            ' past the string; such a char falls to IsXmlChar and is removed.
            If Char.IsHighSurrogate(currentChar) AndAlso index + 1 < text.Length AndAlso XmlConvert.IsXmlSurrogatePair(text(index + 1), currentChar) Then
                isValid = True
                consumed = 2
            Else
                isValid = XmlConvert.IsXmlChar(currentChar)
            End If

            If isValid Then
                ' While no invalid char has been seen the builder is Nothing, so valid text is not
                ' copied at all.
                resultBuilder?.Append(text, index, consumed)
            Else
                If resultBuilder Is Nothing Then
                    ' Seeds the builder with everything before the first invalid char, since that
                    ' prefix was skipped above. The capacity is the input length because the
                    ' result can only be shorter.
                    resultBuilder = New StringBuilder(text, 0, index, text.Length)
                End If
                removedCount += 1
            End If

            index += consumed
        End While

        Return If(resultBuilder IsNot Nothing, resultBuilder.ToString(), text)
    End Function

    Private Sub ClearTracksWaypointsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearTracksWaypointsToolStripMenuItem.Click
        ' Dispose GDI+ resources before clearing the routes overlay
        For Each route In routesOverlay.Routes
            ' Stroke objects of every route and polygon are disposed while the overlay still holds
            ' them; Clear below then drops markers, routes and polygons together.
            route.Stroke?.Dispose()
        Next
        For Each poly In routesOverlay.Polygons
            poly.Stroke?.Dispose()
            poly.Fill?.Dispose()
        Next
        routesOverlay.Clear()
        functions.Log("ClearTracksWaypointsToolStripMenuItem_Click: Cleared routes overlay")
    End Sub

    ''' <summary>Export all user tracks and waypoints to a fresh GPX or KML file.</summary>
    Private Sub ExportTracksWaypointsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportTracksWaypointsToolStripMenuItem.Click
        ' Export proceeds when the overlay holds at least one marker, route or polygon.
        If routesOverlay.Markers.Count <= 0 AndAlso routesOverlay.Routes.Count <= 0 AndAlso routesOverlay.Polygons.Count <= 0 Then
            MsgBox("There are no waypoints, tracks, or routes to export.", MsgBoxStyle.Information, "Nothing to Export")
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "Export Tracks and Waypoints"
            sfd.Filter = "GPX Files (*.gpx)|*.gpx|KML Files (*.kml)|*.kml"
            sfd.FilterIndex = 1
            sfd.DefaultExt = "gpx"
            sfd.AddExtension = True
            sfd.RestoreDirectory = True
            sfd.ValidateNames = True
            If sfd.ShowDialog() <> DialogResult.OK Then Exit Sub

            Try
                Dim exportPath As String = sfd.FileName
                Dim result As String
                ' FilterIndex is 1-based and follows the Filter string order: 1 is GPX, and any
                ' other index, here 2, exports KML. The exporter's returned string is shown to the
                ' user as the result summary.
                If sfd.FilterIndex = 1 Then
                    result = GisExporter.ExportGpx(routesOverlay, exportPath)
                Else
                    result = GisExporter.ExportKml(routesOverlay, exportPath)
                End If
                functions.Log("ExportTracksWaypoints: Exported to " & exportPath)
                MsgBox(result, MsgBoxStyle.Information, "Export Complete")
            Catch ex As Exception
                functions.Log("!!Error in ExportTracksWaypoints: " & ex.Message)
                MsgBox("Export failed:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Export Error")
            End Try
        End Using
    End Sub

    Private Sub MapControl1_OnMapZoomChanged() Handles MapControl1.OnMapZoomChanged
        zoomLabel.Text = MapControl1.Zoom.ToString()
        ' The warning list form may never have been opened or may already be closed, so it is
        ' notified only when it exists and is not disposed.
        If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
            _warningListForm.NotifyViewportChanged()
        End If
    End Sub

    Private Sub SendBeaconToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendBeaconToolStripMenuItem.Click
        ' A manual beacon needs at least one outlet: either the APRS-IS link or any TNC reporting
        ' IsConnected.
        If _APRSISConnected = False And Not Tncs.Any(Function(tnc) tnc.IsConnected) Then
            MsgBox("No active connections. Please connect a TNC or APRS-IS first.", MsgBoxStyle.Critical, "No active connections")
            Exit Sub
        End If
        sendPositionBeacon(True)
        functions.Log("SendBeaconToolStripMenuItem_Click: Initiated manual send of position beacon")
    End Sub

    Private Sub MuteToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MuteToolStripMenuItem.Click
        ' Flips mute, mirrors it on the menu check mark and stores it in the soundMute setting.
        _mute = Not _mute
        MuteToolStripMenuItem.Checked = _mute
        My.Settings.soundMute = _mute
    End Sub

    Private Sub ClearStationsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearStationsToolStripMenuItem.Click
        ClearAllStations()
    End Sub

    ''' <summary>
    ''' Clears all stations from the map, stations collection, and Last Heard section.
    ''' Called when user explicitly requests clearing all stations.
    ''' </summary>
    Sub ClearAllStations()
        ' Dispose GDI+ resources for all stations being cleared
        For Each stationObj In stations
            ' Every item in stations is cast to Report, so the collection must hold only Report
            ' objects. Only polygon strokes are disposed here; iconOverlay.Clear below removes the
            ' markers and polygons themselves.
            Dim report As Report = DirectCast(stationObj, Report)
            If report.trackingPolygons IsNot Nothing Then
                For Each poly As GMapPolygon In report.trackingPolygons
                    If poly IsNot Nothing Then
                        poly.Stroke?.Dispose()
                    End If
                Next
            End If
        Next
        iconOverlay.Clear()
        ' A fresh Collection replaces the old one rather than removing items one by one.
        stations = New Collection()
        ' Remove only station entries from Last Heard
        LastHeard.TreeView1.BeginUpdate()
        Try
            ' Only the REP:POS and TCP:POS sections are cleared, so every other Last Heard section
            ' is kept.
            For Each logType As String In {"REP:POS", "TCP:POS"}
                _lastHeardFilter.ClearSection(logType)
            Next
        Finally
            ' EndUpdate sits in Finally so the tree resumes drawing even if clearing a section
            ' throws.
            LastHeard.TreeView1.EndUpdate()
        End Try
        ' Re-add my station to map if setting is enabled
        If My.Settings.mapShowMyPosition = True Then
            ' iconOverlay.Clear also removed our own station's marker, so it is put back when the
            ' setting asks for it.
            mapMyStation()
        End If
        functions.Log("ClearAllStations: All stations removed from map, collection, and LastHeard")
    End Sub

    Private Sub RemoveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveToolStripMenuItem.Click
        functions.Log("RemoveToolStripMenuItem_Click: Removing station " & _contextMenuCallsign)
        DeleteStation(_contextMenuCallsign)
    End Sub

    ''' <summary>
    ''' Returns True only when the map and collection removal finished. A callsign missing from
    ''' stations makes the Collection lookup throw, which is logged and leaves the result False. The
    ''' Last Heard cleanup runs in both cases.
    ''' </summary>
    Function DeleteStation(callsign As String) As Boolean
        Dim success As Boolean = False
        ' Remove the icon from the map
        Try
            Dim report As Report = stations(callsign)
            ' The marker is taken off the overlay before it is disposed, so the map never draws a
            ' disposed marker.
            iconOverlay.Markers.Remove(report.symbol)
            report.symbol?.Dispose()
            If report.trackingPolygons IsNot Nothing Then
                For Each _poly In report.trackingPolygons
                    If _poly IsNot Nothing Then
                        _poly.Stroke?.Dispose()
                        iconOverlay.Polygons.Remove(_poly)
                    End If
                Next
            End If
            ' The collection entry is removed last, so any earlier failure leaves the station
            ' still listed.
            stations.Remove(callsign)
            success = True
        Catch ex As Exception
            functions.Log("DeleteStation: Error removing station from map: " & ex.Message)
        End Try
        ' Remove entries from the Last Heard window
        LastHeard.TreeView1.BeginUpdate()
        Try
            ' Remove only this station's entries from REP and TCP sections
            _lastHeardFilter.RemoveEntry("REP:POS:" & callsign)
            _lastHeardFilter.RemoveEntry("TCP:POS:" & callsign)
        Catch ex As Exception
            functions.Log("DeleteStation: Error removing Last Heard entries: " & ex.Message)
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
        Return success
    End Function

    Private Sub EnableTrackingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EnableTrackingToolStripMenuItem.Click
        Dim callsign As String = _contextMenuCallsign
        functions.Log("EnableTrackingToolStripMenuItem_Click: Enabling tracking for station " & callsign)
        ' The context menu callsign can be empty or refer to a station removed since the menu
        ' opened; both cases only log and return.
        If callsign = "" OrElse Not stations.Contains(callsign) Then
            functions.Log("!!EnableTrackingToolStripMenuItem_Click: Station " & callsign & " is no longer in the stations collection")
            Exit Sub
        End If
        Dim report As Report = stations.Item(callsign)
        ' Toggles tracking. Turning it off also removes and disposes any tracking polygons.
        ' Failures in that cleanup are swallowed, and trackEnabled stays False.
        If report.trackEnabled = False Then
            report.trackEnabled = True
        Else
            report.trackEnabled = False
            ' Remove any existing tracking polygon
            Try
                If report.trackingPolygons IsNot Nothing Then
                    For Each _poly In report.trackingPolygons
                        If _poly IsNot Nothing Then
                            _poly.Stroke?.Dispose()
                            iconOverlay.Polygons.Remove(_poly)
                        End If
                    Next
                End If
            Catch
            End Try
        End If
        ' The modified report is stored again under the same key. Collection.Add appends it, so it
        ' moves to the end of the collection's order.
        stations.Remove(callsign)
        stations.Add(report, callsign)
    End Sub

    Private Sub TacticalCallToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TacticalCallToolStripMenuItem.Click
        ' The tactical call editor opens modally at the context menu's screen position.
        tacticalcalledit.Location = ContextMenuStrip1.Bounds.Location
        tacticalcalledit.ShowDialog()
    End Sub

    Private Sub ResetWindowSizesPositionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetWindowSizesPositionsToolStripMenuItem.Click
        resetWindows(True)
    End Sub

    Private Sub LastheardWindowToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastheardWindowToolStripMenuItem.Click
        ' The menu check mark serves as the visibility state: checked means shown, so a click
        ' hides the window and unchecks it, and vice versa.
        If LastheardWindowToolStripMenuItem.Checked = True Then
            LastHeard.Hide()
            LastheardWindowToolStripMenuItem.Checked = False
        Else
            LastHeard.Show()
            LastheardWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub GPSWindowToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GPSWindowToolStripMenuItem.Click
        ' Same check-mark toggle as the Last Heard item, applied to the GPS window.
        If GPSWindowToolStripMenuItem.Checked = True Then
            GPSData.Hide()
            GPSWindowToolStripMenuItem.Checked = False
        Else
            GPSData.Show()
            GPSWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub CommMonitorWindowToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CommMonitorWindowToolStripMenuItem.Click
        ' Same check-mark toggle, applied to the communications monitor window.
        If CommMonitorWindowToolStripMenuItem.Checked = True Then
            CommMonitor.Hide()
            CommMonitorWindowToolStripMenuItem.Checked = False
        Else
            CommMonitor.Show()
            CommMonitorWindowToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub SaveCurrentWindowSizesPositionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveCurrentWindowSizesPositionsToolStripMenuItem.Click
        saveWindows()
    End Sub

    Private Sub MoveWaypointToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MoveWaypointToolStripMenuItem.Click
        ' Waypoints and APRS objects share the same move routine, both acting on the marker under
        ' the context menu.
        BeginMarkerMove(contextMenuMarker)
    End Sub

    Private Sub MoveAPRSObjectToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MoveAPRSObjectToolStripMenuItem.Click
        BeginMarkerMove(contextMenuMarker)
    End Sub

    Private Sub RemoveWaypointToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveWaypointToolStripMenuItem.Click
        functions.Log("RemoveWaypointToolStripMenuItem_Click: Remove waypoint " & contextMenuMarker.Tag.ToString())
        Try
            ' Removal failures are only logged; the marker stays on the map.
            routesOverlay.Markers.Remove(contextMenuMarker)
        Catch ex As Exception
            functions.Log("Could not remove waypoint " & contextMenuMarker.Tag.ToString())
        End Try
    End Sub

    Private Sub DeleteTrackToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteTrackToolStripMenuItem.Click
        If _rightClickedRoute IsNot Nothing Then
            ' _rightClickedRoute is cast to MapRoute to read its Name, so it must hold a MapRoute.
            functions.Log("DeleteTrackToolStripMenuItem_Click: Delete track '" & DirectCast(_rightClickedRoute, MapRoute).Name & "'")
            Try
                DeleteRoute(_rightClickedRoute)
            Catch ex As Exception
                functions.Log("!!Error deleting track: " & ex.Message)
            Finally
                ' The stored route reference is cleared in Finally, so a later menu click cannot
                ' act on the same route again.
                _rightClickedRoute = Nothing
            End Try
        End If
    End Sub

    Private Sub DeletePolygonToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeletePolygonToolStripMenuItem.Click
        If _rightClickedPolygon IsNot Nothing Then
            functions.Log("DeletePolygonToolStripMenuItem_Click: Delete polygon '" & DirectCast(_rightClickedPolygon, MapRoute).Name & "'")
            Try
                DeletePolygon(_rightClickedPolygon)
            Catch ex As Exception
                functions.Log("!!Error deleting polygon: " & ex.Message)
            Finally
                ' As with tracks, the reference is dropped whether or not the delete succeeded.
                _rightClickedPolygon = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes the route, then its label marker tagged "tracklabel:" plus the route name, then
    ''' disposes the stroke once nothing draws it.
    ''' </summary>
    Private Sub DeleteRoute(route As GMapRoute)
        routesOverlay.Routes.Remove(route)
        ' Find and remove the associated label marker
        Dim labelTag As String = "tracklabel:" & DirectCast(route, MapRoute).Name
        ' The loop runs backwards so RemoveAt never shifts an unvisited index. It stops at the
        ' first match, so only one label is removed even if several tracks share the name.
        For i As Integer = routesOverlay.Markers.Count - 1 To 0 Step -1
            If routesOverlay.Markers(i).Tag IsNot Nothing AndAlso routesOverlay.Markers(i).Tag.ToString() = labelTag Then
                routesOverlay.Markers.RemoveAt(i)
                Exit For
            End If
        Next
        ' Dispose GDI+ resources
        If route.Stroke IsNot Nothing Then route.Stroke.Dispose()
    End Sub

    Private Sub DeletePolygon(poly As GMapPolygon)
        ' The polygon leaves the overlay before its Stroke and Fill are disposed.
        routesOverlay.Polygons.Remove(poly)
        If poly.Stroke IsNot Nothing Then poly.Stroke.Dispose()
        If poly.Fill IsNot Nothing Then poly.Fill.Dispose()
    End Sub

    Private Sub ShowTooltipToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShowTooltipToolStripMenuItem.Click
        ' Switches the right-clicked marker between an always-visible tooltip (checked) and one
        ' shown only on mouse-over.
        If ShowTooltipToolStripMenuItem.Checked = True Then
            ShowTooltipToolStripMenuItem.Checked = False
            contextMenuMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver
        Else
            ShowTooltipToolStripMenuItem.Checked = True
            contextMenuMarker.ToolTipMode = MarkerTooltipMode.Always
        End If
    End Sub

    Private Sub CenterMapOnMyPositionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CenterMapOnMyPositionToolStripMenuItem.Click
        ' Centers on the stored own position without changing the zoom level.
        MapControl1.Position = New PointLatLng(_myLatitude, _myLongitude)
        functions.Log("CenterMapOnMyPositionToolStripMenuItem_Click: Center map on my position")
    End Sub

    ''' <summary>
    ''' Returns True, after telling the user, when setup is incomplete: the callsign matches one of
    ''' three placeholder spellings, or the position equals one fixed coordinate pair exactly.
    ''' Callers must stop when it returns True.
    ''' </summary>
    Private Function checkForDefaults() As Boolean
        If My.Settings.aprsMyCallsign = "N0CALL" Or My.Settings.aprsMyCallsign = "NOCALL" Or My.Settings.aprsMyCallsign = "NØCALL" Then
            MsgBox("Please enter your call sign under Tools > Options > APRS.", MsgBoxStyle.Critical, "Call Sign Required")
            Return True
        End If

        ' This is an exact floating-point match, so any position differing in any digit passes.
        If _myLatitude = 39.37989 And _myLongitude = -104.856048 Then
            MsgBox("Please set your own location first using a GPS, or drag the map to your location and then hold the SHIFT key while clicking on the map on your location, and select 'Set As My Position'.", MsgBoxStyle.Critical, "Set Your Own Location First")
            Return True
        End If

        Return False
    End Function

    Private Sub ConnectAPRSISToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConnectAPRSISToolStripMenuItem.Click
        If checkForDefaults() Then Return

        If _APRSISConnected = False Then
            ConnectAPRSIS()
        Else
            ' Clearing the intent flag before disconnecting marks the link as not wanted.
            ' CompleteAPRSISConnect then reports failures as plain disconnects and shows "Off".
            _APRSISintentConnected = False
            DisconnectAPRSIS()

        End If
    End Sub

    ''' <summary>
    ''' Connect to APRS-IS
    ''' </summary>
    ''' <remarks>Valid server hostnames: northamerica.aprs2.net, noam.aprs2.net, southamerica.aprs2.net, soam.aprs2.net, Euro.aprs2.net, aunz.aprs2.net, asia.aprs2.net, rotate.aprs2.net
    ''' Filters: http://www.aprs-is.net/javaAPRSFilter.aspx</remarks>
    Private Sub ConnectAPRSIS(Optional ByVal isReconnect As Boolean = False)
        ' Prevents overlapping connect attempts. The flag is cleared in CompleteAPRSISConnect on
        ' both success and failure.
        If _isAPRSISConnecting Then Return

        ' The login callsign uses a plain zero in place of the slashed zero and is uppercased.
        Dim MyCallsign As String = My.Settings.aprsMyCallsign _
            .Replace("Ø", "0").ToUpper()
        Dim APRSISpassword As String = "-1"

        Dim serverName As String = My.Settings.aprsISdefaultServer
        Dim portNumber As Integer
        Dim connectString As String = ""

        Try
            ' The range setting is parsed with invariant culture, converted by
            ' functions.convertMilesToKilometers and truncated toward zero. A converted value of
            ' 80.47 becomes "80", used for both the r/ and m/ filter terms.
            Dim range As String = Math.Truncate(functions.convertMilesToKilometers(System.Convert.ToDouble(My.Settings.aprsISrange, CultureInfo.InvariantCulture))).ToString()
            ' A non-numeric port or range setting throws here and is handled by the Catch below,
            ' before any connect state is set.
            portNumber = Convert.ToInt32(My.Settings.aprsISUDPport)

            If My.Settings.aprsISiGatePassword <> "" Then
                APRSISpassword = My.Settings.aprsISiGatePassword
            End If

            If My.Settings.aprsISuseCustomFilter = False Then
                connectString = "user " & MyCallsign & " pass " & APRSISpassword & " vers PinPoint APRS " & Me.GetType().Assembly.GetName().Version.ToString().Substring(0, 3) & " filter r/" & _myLatitude.ToString.Replace(",", ".") & "/" & _myLongitude.ToString.Replace(",", ".") & "/" & range & " m/" & range
            Else
                connectString = "user " & MyCallsign & " pass " & APRSISpassword & " vers PinPoint APRS " & Me.GetType().Assembly.GetName().Version.ToString().Substring(0, 3) & " " & My.Settings.aprsIScustomFilter
            End If
        Catch ex As Exception
            EventsList.Write("A problem occurred while connecting to APRS-IS: " & ex.Message & ". Disconnected from APRS-IS", EventSeverity.Error)
            functions.Log("!!Error in ConnectAPRSIS while preparing the login: " & ex.Message)
            Return
        End Try

        ' The connecting flag is set only after the login line was built, so a preparation failure
        ' never leaves it stuck at True.
        _isAPRSISConnecting = True
        APRSISStatusLabel.Text = If(isReconnect, "APRS-IS: Reconnecting…", "APRS-IS: Connecting…")

        ' The socket work runs on the thread pool so the UI thread is not blocked while waiting
        ' for the server.
        Task.Run(Sub() ConnectAPRSISWorker(serverName, portNumber, connectString, isReconnect))
    End Sub

    Private Sub ConnectAPRSISWorker(ByVal serverName As String, ByVal portNumber As Integer, ByVal connectString As String, ByVal isReconnect As Boolean)
        Dim client As New TcpClient()
        Try
            ' Every attempt, first or reconnect, waits one second before opening the socket.
            Thread.Sleep(1000)
            Dim connectTask = client.ConnectAsync(serverName, portNumber)
            ' This continuation runs only on a faulted connect and reads its exception. A fault
            ' that arrives after the timeout below has given up waiting is therefore still
            ' observed.
            connectTask.ContinueWith(Sub(finished) ObserveTaskFailure(finished), TaskContinuationOptions.OnlyOnFaulted)
            ' Wait returns False when AprsIsConnectTimeoutMs passes first; this is turned into an
            ' exception and ends up on the same failure path as a refused connection.
            If Not connectTask.Wait(AprsIsConnectTimeoutMs) Then
                Throw New TimeoutException("No answer from " & serverName & " within " & (10).ToString(CultureInfo.InvariantCulture) & " seconds")
            End If
            Dim NetworkStream As NetworkStream = client.GetStream()
            If NetworkStream.CanWrite = True Then
                ' The login line is sent once, ASCII-encoded and terminated with CR LF.
                Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(connectString & vbCrLf)
                NetworkStream.Write(sendBytes, 0, sendBytes.Length)
            Else
                Throw New IOException("Could not write to APRS-IS network stream")
            End If

            ' Success is handed to the UI thread with the open client and stream. All shared state
            ' is set there, not on this pool thread.
            SafeBeginInvoke(Sub() CompleteAPRSISConnect(client, NetworkStream, connectString, isReconnect, Nothing))
        Catch ex As Exception
            ' Wait wraps connect errors in AggregateException, so the inner message is used when
            ' present to give the user the real cause.
            Dim innerError As String = If(TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            client.Close()
            ' A Nothing client tells CompleteAPRSISConnect the attempt failed and carries the
            ' error text.
            SafeBeginInvoke(Sub() CompleteAPRSISConnect(Nothing, Nothing, connectString, isReconnect, innerError))
        End Try
    End Sub

    ''' <summary>
    ''' Observe the exception of a faulted APRS-IS connect task
    ''' </summary>
    Private Shared Sub ObserveTaskFailure(ByVal finishedTask As Task)
        ' Reading Exception marks the faulted task's error as observed; the value itself is not
        ' used.
        Dim ignored As Exception = finishedTask.Exception
    End Sub

    ''' <summary>
    ''' Runs on the UI thread for both outcomes and clears the connecting flag first, so a new
    ''' attempt is allowed whatever happens next.
    ''' </summary>
    Private Sub CompleteAPRSISConnect(ByVal client As TcpClient, ByVal stream As NetworkStream, ByVal connectString As String, ByVal isReconnect As Boolean, ByVal errorMessage As String)
        _isAPRSISConnecting = False
        ' The password is masked for the log, e.g. "user X pass 12345 vers" becomes "user X pass
        ' **** vers".
        Dim loggedConnectString As String = Regex.Replace(If(connectString, ""), " pass \S+", " pass ****")

        If client Is Nothing Then
            functions.Log("!!Error in ConnectAPRSIS: " & errorMessage & " Tried to send: " & loggedConnectString)
            ' A failed reconnect is shown to the user only once until a success resets
            ' _isAPRSISConnectErrorReported. When the link is still wanted, the message promises
            ' automatic retries and sets that flag. Otherwise a plain disconnect message is shown
            ' each time.
            If Not (isReconnect AndAlso _isAPRSISConnectErrorReported) Then
                If _APRSISintentConnected Then
                    EventsList.Write("Could not connect to APRS-IS: " & errorMessage & ". PinPoint will keep trying automatically.", EventSeverity.Error)
                    _isAPRSISConnectErrorReported = True
                Else
                    EventsList.Write("A problem occurred while connecting to APRS-IS: " & errorMessage & ". Disconnected from APRS-IS", EventSeverity.Error)
                End If
            End If
            If isReconnect Then
                functions.Log("WatchdogTimer: APRS-IS reconnect attempt failed, will retry.")
            End If
            ' The status label shows "Reconnecting…" while the link is still wanted, and "Off"
            ' otherwise.
            APRSISStatusLabel.Text = If(_APRSISintentConnected, "APRS-IS: Reconnecting…", "APRS-IS: Off")
            Return
        End If

        APRSISclient = client
        APRSISstream = stream

        CommMonitor.Write(AprsIsCommMonitorPrefix & connectString, CommMonitor.CommType.APRSsend)

        Try
            ' _APRSIScontinue is set before Start, and the client and stream fields were assigned
            ' above, so the new thread finds them already in place.
            _APRSISreadThread = New Thread(AddressOf APRSISRead)
            _APRSIScontinue = True
            _APRSISreadThread.Start()
        Catch ex As Exception
            EventsList.Write("A problem occurred while connecting to APRS-IS: " & ex.Message & ". Disconnected from APRS-IS", EventSeverity.Error)
            functions.Log("!!Error in ConnectAPRSIS while creating the read thread: " & ex.Message)
            ' If the read thread cannot be created, the just-opened connection is torn down
            ' through DisconnectAPRSIS.
            DisconnectAPRSIS()
            Return
        End Try

        _APRSISserverIP = APRSISclient.Client.RemoteEndPoint.ToString()
        If _APRSISserverIP.Contains(":") Then _APRSISserverIP = _APRSISserverIP.Substring(0, InStr(_APRSISserverIP, ":") - 1)
        _APRSISConnected = True
        _APRSISintentConnected = True
        ' The last-received time starts at the moment of connection.
        _aprsisLastReceived = Now
        APRSISStatusLabel.Text = "APRS-IS: On"
        ConnectAPRSISToolStripMenuItem.Text = "Disconnect APRS-IS"
        functions.Log("ConnectAPRSIS: APRS-IS Connected. Sent: " & loggedConnectString)
        ' Cleared on success so the next failed reconnect is reported to the user again.
        _isAPRSISConnectErrorReported = False
        If isReconnect Then
            functions.Log("WatchdogTimer: APRS-IS reconnected.")
            EventsList.Write("APRS-IS reconnected successfully.", EventSeverity.Info)
        End If

        Try
            Dim NetworkNode As String = "TCP"
            ' Find returns an empty array when no "TCP" node exists, so (0) throws; the empty
            ' Catch lets the connection stand without expanding anything.
            LastHeard.TreeView1.Nodes.Find(NetworkNode, True)(0).Expand()
        Catch ex As Exception
        End Try
    End Sub

End Class
