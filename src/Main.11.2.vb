Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports System.Net.Sockets
Imports System.Math
Imports System.Threading
Imports System.IO.Ports
Imports System.IO
Imports System.Text
Imports System.Drawing.Drawing2D

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

#Region "Controls"

#End Region

#Region "Weather Warnings and Watches"

#End Region

#Region "Global variables"

    ' Callsign of the station that was right clicked
    ' Show distances in metric units

    ' Collection of received station reports
    ' Objects that we beacon

    ' Own position

#End Region

#Region "APRS interface TNC and APRS-IS connections"

    ' Thread for APRS-IS connection
    ' Client connection used by APRS-IS 
    ' Network stream for APRS-IS port

    ' APRS-IS connection state

    ' Encoding that maps every byte to exactly one character

    ' Shared list of markers used on the map for tracks and waypoints

    ' Right-clicked route

    ' Right-clicked polygon on the map

    ' Set momentarily by OnMouseClick before each MapDragged fires.
    ' When a right-click drag causes the map to pan and then land back "on"
    ' a shape, OnPolygonClick would otherwise fire with the left button and
    ' show the polygon context menu even though the user just finished
    ' dragging the map, not interrogating the shape.

    ' Mouse position

    ' Upper bound on any physically reasonable speed in km/h
    Private Const MaximumPlausibleSpeedKmh As Double = 500.0

    ' Maximum number of bytes accepted for a single APRS-IS line

    ' Height of the title bar that must be visible on a screen

#End Region

    ' Was map dragged? Then don't process the click.

    ' Holds value of object's success 
    ' http://msdn.microsoft.com/en-us/library/windows/desktop/ms646360(v=vs.85).aspx

    ''' <summary>
    ''' Disconnect from the APRS-IS server
    ''' </summary>
    ''' <returns>boolean that is set to true when disconnected</returns>
    ''' <remarks>Change _APRSIScontinue to False to indicate we are disconnecting</remarks>
    Private Function DisconnectAPRSIS() As Boolean
        Dim t As New TimeSpan(0, 0, 2) ' wait 2 seconds for the APRS-IS connection to close before aborting it
        ' The flag must be cleared before the join so the read loop can leave its Do While.
        ' Otherwise the join always runs the full 2 seconds.
        _APRSIScontinue = False
        Try
            If _APRSISreadThread.IsAlive Then
                If Not _APRSISreadThread.Join(t) Then
                    _APRSISreadThread.Abort()
                End If
            End If
            ' The stream is closed before its client.
            APRSISstream.Close()
            APRSISclient.Close()
            CommMonitor.Write("[APRS-IS] # disconnected from APRS-IS server " & _APRSISserverName, CommMonitor.CommType.APRSread)
        Catch ex As Exception
            Log("!!Error in DisconnectAPRSIS: " & ex.Message)
        End Try
        ' This state reset sits outside the Try, so the UI shows "Off" even if the join or a close
        ' threw.
        _APRSISConnected = False
        _iGateLoggedIn = False
        APRSISStatusLabel.Text = "APRS-IS: Off"
        serverLinkLabel.Text = ""
        ConnectAPRSISToolStripMenuItem.Text = "Connect APRS-IS"
        Log("DisconnectAPRSIS: Disconnected")
        Return success
    End Function

    ''' <summary>
    ''' Subroutine that is started on a separate thread to read data from the APRS-IS port
    ''' </summary>
    ''' <remarks>Calling a process with BeginInvoke to let the program know it finished reading a line</remarks>
    Private Sub APRSISRead()
        ' Reading a line from the network stream may go slowly, especially over RF ;-)
        ' Therefore we read the stream block-wise and accumulate it in a buffer, and
        ' handle newlines in the accumulated content by sending the line
        ' up to but not including the CR/NL chars to the processing thread
        Dim buffer As New List(Of Byte)

        ' Fixed per-connection read buffer
        Dim tempdata As Byte() = New Byte(AprsIsMaxLineBytes - 1) {}
        Dim tempdatalength As Integer

        ' True while discarding the remainder of a line that exceeded
        ' AprsIsMaxLineBytes without a line ending
        Dim skipToNextNewline As Boolean = False

        Do While _APRSIScontinue
            Try
                If APRSISstream.DataAvailable Then
                    tempdatalength = APRSISstream.Read(tempdata, 0, tempdata.Length)
                    For index As Integer = 0 To tempdatalength - 1
                        Dim b As Byte = tempdata(index)

                        ' Only LF ends a line, and CR is removed after decoding. CRLF and bare LF
                        ' endings both work, and a line may span several Read calls because the
                        ' buffer persists between them.
                        If b = 10 Then ' newline
                            Dim lineBytes As Byte() = buffer.ToArray()
                            ' Decode the line as UTF-8 and byte for byte
                            Dim tnc2Frame As String = System.Text.Encoding.UTF8.GetString(lineBytes).Replace(vbCr, "")
                            Dim tnc2Source As String = ByteExactEncoding.GetString(lineBytes).Replace(vbCr, "")
                            buffer.Clear()

                            ' While skipping, nothing was stored, so this newline only ends the
                            ' discarded line. The bytes after it start a fresh line.
                            If skipToNextNewline Then
                                skipToNextNewline = False ' end of the line that was discarded; next line is good
                            ElseIf tnc2Frame <> "" Then
                                ' The line goes to the UI thread with BeginInvoke, which does not
                                ' wait. The reader keeps reading while earlier lines are still
                                ' being processed.
                                Dim statementCopy As String = tnc2Frame
                                Me.BeginInvoke(Sub()
                                                   Me.processAPRSISDataWorker(statementCopy) ' Packet from the APRS-IS server
                                               End Sub)
                            End If

                        Else
                            If skipToNextNewline Then
                                ' still discarding: do not store bytes until the next newline resynchronizes us
                            ElseIf buffer.Count < AprsIsMaxLineBytes Then
                                buffer.Add(b)
                            Else
                                ' Over the line-length cap before any newline showed up: discard the rest of this line
                                Log("!!Error in APRSISRead: line longer than " & AprsIsMaxLineBytes.ToString() & " bytes without a line end, discarded")
                                buffer.Clear()
                                skipToNextNewline = True
                            End If
                        End If
                    Next
                End If
            Catch ex As IOException
                ' APRS-IS server disconnected
                Dim errorMessage As String = ex.Message
                ' An IOException ends the read loop. It is reported only if DisconnectAPRSIS did
                ' not clear the flag, so an intended disconnect stays quiet.
                If _APRSIScontinue Then
                    Me.BeginInvoke(New Action(Sub()
                                                  Log("!!Error in APRSISRead: " & errorMessage & ". Attempting reconnect...")
                                              End Sub))
                End If
                Exit Do
            Catch ex As Exception
                ' Any other exception is logged from the reader thread and the loop carries on
                ' with the next pass.
                Log("!!Unexpected error in APRSISRead: " & ex.Message)
            End Try
            ' The stream is polled with DataAvailable, so new data can wait up to half a second.
            ' The flag is also seen at most once per pass.
            Thread.Sleep(TimeSpan.FromSeconds(0.5))
        Loop
    End Sub

    ''' <summary>
    ''' Write a message to the APRS-IS stream
    ''' </summary>
    ''' <param name="message">Message to be sent either via RF or the APRS-IS port</param>
    Private Sub APRSISWrite(message As String)
        If _APRSIScontinue And APRSISstream.CanWrite Then
            Try
                ' Each message is sent as UTF-8 with CRLF appended, so callers pass it without a
                ' line ending.
                Dim _data As Byte() = System.Text.Encoding.UTF8.GetBytes(message + vbCrLf)
                APRSISstream.Write(_data, 0, _data.Length)

                CommMonitor.Write("[APRS-IS] send>>  " & message, CommMonitor.CommType.APRSsend)
                Log("APRSISWrite: Sent " & message)
            Catch ex As Exception
                ' After a failed write the connection is torn down. DisconnectAPRSIS may block for
                ' up to 2 seconds while the reader thread finishes.
                Log("!!Error in APRSISWrite. Could not write to network stream: " & ex.Message & " Original message: " & message)
                eventsList.Write("APRS-IS connection was severed. Reconnecting automatically...", EventSeverity.Warning)
                ' disconnect code
                DisconnectAPRSIS()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send a relayed packet to APRS-IS by combining a rebuilt header with the raw RF info
    ''' field. The info field is written byte-for-byte exactly as received over the radio so
    ''' that its checksum is preserved; only the header is assembled from the corrected fields.
    ''' </summary>
    ''' <param name="header">The corrected "SOURCE>DEST,PATH*:" header</param>
    ''' <param name="rfInfoField">The raw RF info field, byte-for-byte as received</param>
    Private Sub APRSISWriteRelay(header As String, rfInfoField As String)
        If _APRSIScontinue And APRSISstream.CanWrite Then
            Try
                Dim headerBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(header)
                ' ISO-8859-1 turns each character U+0000 to U+00FF into exactly one byte. For
                ' example, U+00B0 becomes the single byte 0xB0, where UTF-8 would write two bytes,
                ' so the info field bytes keep their count and values.
                Dim infoBytes As Byte() = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(rfInfoField)
                Dim footerBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(vbCrLf)
                ' The buffer is the exact sum of the three parts. For example, a 20-byte header, a
                ' 30-byte info field and the 2-byte CRLF give 52 bytes.
                Dim data(headerBytes.Length + infoBytes.Length + footerBytes.Length - 1) As Byte
                headerBytes.CopyTo(data, 0)
                infoBytes.CopyTo(data, headerBytes.Length)
                footerBytes.CopyTo(data, headerBytes.Length + infoBytes.Length)
                APRSISstream.Write(data, 0, data.Length)

                CommMonitor.Write("[APRS-IS] send>>  " & header & rfInfoField, CommMonitor.CommType.APRSsend)
                Log("APRSISWriteRelay: Sent " & header & rfInfoField)
            Catch ex As Exception
                Log("!!Error in APRSISWriteRelay. Could not write to network stream: " & ex.Message & " Original message: " & header & rfInfoField)
                eventsList.Write("APRS-IS connection was severed. Reconnecting automatically...", EventSeverity.Warning)
                ' Disconnect
                DisconnectAPRSIS()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Process the received data from the APRS-IS server, on the UI thread
    ''' </summary>
    ''' <param name="message">The APRS message text from the server</param>
    Public Sub processAPRSISDataWorker(message As String)
        Try
            If message.Trim <> "" Then
                ' Keep a copy of everything we receive from the interface for later analysis
                CommMonitor.Write(AprsIsCommMonitorPrefix & message, CommMonitor.CommType.APRSread)

                ' The Trim check above guarantees at least one character, so Substring(0, 1)
                ' cannot fail here.
                If message.Substring(0, 1) <> "#" Then ' A "#" indicates a server response
                    processAPRSSentence(message, dataSource.APRSIS, 0) ' Process this message, see APRSprocessing
                Else
                    ' Server response line parser
                    processAPRSISserverResponse(message)
                End If
            End If
        Catch ex As Exception
            ' This runs on the UI thread through BeginInvoke, so a failure on one packet does not
            ' stop the reader thread.
            ReportPacketProcessingFailure("processAPRSISDataWorker", message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process a response that comes in from the APRS-IS server
    ''' </summary>
    ''' <param name="message"></param>
    Public Sub processAPRSISserverResponse(message As String)
        If InStr(message, "# logresp") <> 0 Then ' response is the answer to a login 
            ' A login reply looks like "# logresp CALL verified, server NAME". Splitting on the
            ' comma gives " server NAME", and splitting that on spaces gives "", "server" and
            ' "NAME", so index 2 is the server name.
            Dim response_str = Split(message, ",")
            If response_str.GetUpperBound(0) >= 1 Then
                Dim server_parts = Split(response_str(1), " ")
                If server_parts.GetUpperBound(0) >= 2 Then
                    _APRSISserverName = server_parts(2) ' the APRS-IS server name (last word of response)
                Else
                    _APRSISserverName = UnknownDeviceText
                End If
            Else
                _APRSISserverName = UnknownDeviceText
            End If

            ' If our passcode got accepted, then go ahead
            If InStr(message, " verified,") <> 0 Then
                _iGateLoggedIn = True
                Log("processAPRSISserverResponse: Passcode accepted by APRS-IS server " & _APRSISserverName)
            ElseIf InStr(message, " unverified,") <> 0 Then
                _iGateLoggedIn = False
                ' The failed passcode is only worth an error event when an iGate function needs
                ' the login.
                If TncSettings.IsAnyRxGateEnabled OrElse TncSettings.IsAnyTxIGateAllowed Then
                    eventsList.Write("Could not enable iGate function. Your passcode was not accepted by APRS-IS server " & _APRSISserverName & ". You can disable the iGate function in Tools > Options > APRS-IS or update your passcode and try to reconnect.", EventSeverity.Error)
                    Log("processAPRSISserverResponse: Could not enable iGate function. Passcode not accepted by APRS-IS server " & _APRSISserverName)
                End If
            End If

            ' Update status info
            APRSISStatusLabel.Text = "APRS-IS: On"
            serverLinkLabel.Text = _APRSISserverName
            serverLinkLabel.LinkBehavior = LinkBehavior.AlwaysUnderline
        End If
    End Sub

    ''' <summary>
    ''' Relocate our own station to a point on the map (using the mouse position)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MoveMyPositionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveMyPositionToolStripMenuItem.Click
        _myLatitude = _mouseLatitude
        _myLongitude = _mouseLongitude
        ' The heading is reset to 90 each time the station is moved.
        _myHeading = 90
        My.Settings.mapDefaultPositionLatitude = _mouseLatitude
        My.Settings.mapDefaultPositionLongitude = _mouseLongitude
        My.Settings.mapDefaultHeading = _myHeading
        My.Settings.Save()
        If My.Settings.mapShowMyPosition Then
            mapMyStation()
        End If

        ' Prompt for the altitude at the new position
        Try
            Using inputBox As New PinPoint.AltitudeInputForm(_myAltitude, _metric)
                If inputBox.ShowDialog(Me) = DialogResult.OK Then
                    _myAltitude = inputBox.AltitudeFeet
                    My.Settings.mapDefaultPositionAltitude = _myAltitude
                    My.Settings.Save()
                End If
            End Using
        Catch ex As Exception
            Log("MoveMyPositionToolStripMenuItem_Click: altitude prompt failed: " & ex.Message)
        End Try
    End Sub

    Private Sub AddWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddWaypointToolStripMenuItem.Click
        ' The shared mouse position is the point that was right-clicked to open this menu.
        waypointEdit.waypointLocation = New GMap.NET.PointLatLng(_mouseLatitude, _mouseLongitude)
        waypointEdit.Location = ContextMenuStrip3.Bounds.Location
        waypointEdit.ShowDialog()
        Log("AddWaypointToolStripMenuItem_Click: Added waypoint")
    End Sub

    Private Sub MapControl1_OnMapDrag() Handles MapControl1.OnMapDrag
        ' Note that MapDragged event also fires after centering to a marker, so it's not a reliable way to detect actual map drag
        draggedMap = True

        ' Continuously re-evaluate pinned warnings so relative bearing and
        ' coverage markers update in real time as the map pans and zooms.
        If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
            _warningListForm.NotifyViewportChanged()
        End If
    End Sub

    ''' <summary>
    ''' Builds the callsign filter key from the text of a marker's context menu
    ''' </summary>
    ''' <param name="markerText"></param>
    ''' <returns></returns>
    Private Function ExtractFilterKey(markerText As String) As String
        Dim key As String
        ' InStr and Mid are 1-based. Adding 6 skips " FROM " and starts at the callsign, so "OBJ
        ' from CALL-1" becomes "*CALL-1".
        If InStr(markerText.ToUpper, " FROM ") <> 0 Then
            key = "*" & Mid(markerText, InStr(markerText.ToUpper, " FROM ") + 6)
        Else
            key = markerText
        End If
        ' ChrW(216) is replaced by the digit zero and the key is uppercased, so filter keys
        ' compare the same however the menu text was written.
        Return key.Replace(ChrW(216), "0").ToUpper
    End Function

    Private Sub ShowTooltipToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ShowTooltipToolStripMenuItem1.Click
        Dim key = ExtractFilterKey(ContextMenuStrip1.Items(0).Text)
        Log("ShowTooltipToolStripMenuItem1_Click: " & ShowTooltipToolStripMenuItem1.Text & " for " & key)
        If PacketFilterService.IsInCallsignFilter(key) Then
            PacketFilterService.RemoveFromCallsignFilter(key)
        Else
            PacketFilterService.AddToCallsignFilter(key)
        End If

        ' Remove filtered stations from the stations collection right now
        SweepStationsForFilter()
        UpdateFilterStatusLabel()
    End Sub

    ' Marker mouseovers
    Private Sub MapControl1_OnMarkerEnter(item As GMapMarker) Handles MapControl1.OnMarkerEnter
    End Sub
    Private Sub MapControl1_OnMarkerLeave(item As GMapMarker) Handles MapControl1.OnMarkerLeave
    End Sub

    ' Route and polygon events
    Private Sub MapControl1_OnRouteClick(item As GMapRoute, e As MouseEventArgs) Handles MapControl1.OnRouteClick
        If e.Button = MouseButtons.Left Then ' only left-click 
            ' Clicks over a marker are left to the marker's own menu.
            If Not MapControl1.IsMouseOverMarker Then
                _rightClickedRoute = item
                ContextMenuStripRoute.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30) 'show context menu
            End If
        End If
    End Sub
    Private Sub MapControl1_OnPolygonClick(item As GMapPolygon, e As MouseEventArgs) Handles MapControl1.OnPolygonClick
        ' Swallow the click that immediately follows a right-click pan; otherwise
        ' releasing a right-click drag over a shape opens the polygon context menu
        ' with the left button even though the gesture was a map drag.
        If _suppressNextPolygonClick Then
            ' The flag is cleared so that only one click is swallowed per pan.
            _suppressNextPolygonClick = False
            Return
        End If

        If e.Button = MouseButtons.Left Then ' only left-click 
            If Not MapControl1.IsMouseOverMarker Then
                ' Only polygons in routesOverlay get this menu; polygons of other overlays are
                ' ignored.
                If routesOverlay.Polygons.Contains(item) Then
                    _rightClickedPolygon = item
                    ContextMenuStripPolygon.Show(Me.Location.X + e.Location.X + 30, Me.Location.Y + e.Location.Y + 30) 'show context menu
                End If
            End If
        End If
    End Sub

    ' Map scale toggle
    Private Sub MapScaleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MapScaleToolStripMenuItem.Click
        Dim showScale As Boolean = Not My.Settings.mapShowScale
        My.Settings.mapShowScale = showScale
        My.Settings.Save()
        MapScaleToolStripMenuItem.Checked = showScale
        MapControl1.Invalidate()
    End Sub

    ' Draw a map scale bar with its label in the lower left corner of the map using white lines
    Private Sub DrawMapScale(sender As Object, e As PaintEventArgs)
        If My.Settings.mapShowScale Then
            Try
                ' This measures the ground distance covered by the 150 pixels from x = 14 to x =
                ' 164 across the vertical middle of the map.
                Dim screenMiddlePixel As Integer = MapControl1.ClientSize.Height \ 2
                Dim leftCoord As PointLatLng = MapControl1.FromLocalToLatLng(14, screenMiddlePixel)
                Dim rightCoord As PointLatLng = MapControl1.FromLocalToLatLng(164, screenMiddlePixel)
                Dim courseInRadians As Double
                Dim milesAtZoom As Double
                getCourseAndDistance(leftCoord.Lat, leftCoord.Lng, 0, rightCoord.Lat, rightCoord.Lng, 0, courseInRadians, milesAtZoom)

                ' Don't draw if the screen was minimized
                If milesAtZoom <= 0 Then
                    Exit Sub
                End If

                Dim distanceUnitAtZoom As Double = If(_metric, convertMilesToKilometers(milesAtZoom), milesAtZoom)
                Dim unitDescription As String = If(_metric, "km", "mi")

                ' Find a nice round scale value not exceeding the current map width
                Dim scaleSteps() As Double = New Double() {0.1, 0.2, 0.5, 1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000}
                Dim scaleValue As Double = scaleSteps(0)
                For Each step2 As Double In scaleSteps
                    If step2 <= distanceUnitAtZoom Then scaleValue = step2
                Next

                ' Below 0.1 units the step stays at 0.1 and the bar grows longer than 150 px, for
                ' example 300 px at 0.05.
                Dim lineLength As Integer = CInt(150 * (scaleValue / distanceUnitAtZoom))

                ' Ignore the case of extreme zoom when the scale value is really tiny.
                If lineLength < 5 Then Exit Sub

                Dim g As Graphics = e.Graphics
                ' This is the bottom of the whole map control, whatever area is
                ' being repainted.
                Dim bottomEdge As Integer = MapControl1.ClientSize.Height

                ' Drop the current transform and clip while drawing the scale,
                ' then restore them afterwards.
                Dim savedTransform As Matrix = g.Transform
                Dim savedClip As Region = g.Clip
                Try
                    g.ResetTransform()
                    g.ResetClip()

                    Dim scaleBarX As Integer = 14
                    Dim scaleBarBottom As Integer = bottomEdge - 20
                    Dim scaleText As String = FormatScaleDistance(scaleValue) & " " & unitDescription
                    Using scaleFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                        Dim labelSize As SizeF = g.MeasureString(scaleText, scaleFont)
                        Dim labelX As Single = scaleBarX + (lineLength - labelSize.Width) / 2.0F
                        ' The label sits 2 px above the tick marks, which span scaleBarBottom - 6
                        ' to scaleBarBottom.
                        Dim labelY As Single = (scaleBarBottom - 6) - labelSize.Height - 2.0F

                        ' Translucent plate behind the label and the bar
                        Dim padding As Integer = 5
                        ' The plate height covers the label, the 6 px tick span, padding above and
                        ' below, and 4 px extra.
                        Dim plateRect As New Rectangle(scaleBarX - padding, CInt(labelY) - padding, lineLength + padding * 2, CInt(labelSize.Height) + 6 + padding * 2 + 4)
                        Using plateBrush As New SolidBrush(Color.FromArgb(130, 0, 0, 0))
                            g.FillRectangle(plateBrush, plateRect)
                        End Using

                        Using scalePen As New Pen(Color.White, 2.0F)
                            Using textBrush As New SolidBrush(Color.White)
                                g.DrawString(scaleText, scaleFont, textBrush, labelX, labelY)
                                g.DrawLine(scalePen, scaleBarX, scaleBarBottom - 3, scaleBarX + lineLength, scaleBarBottom - 3)
                                g.DrawLine(scalePen, scaleBarX, scaleBarBottom - 6, scaleBarX, scaleBarBottom)
                                g.DrawLine(scalePen, scaleBarX + lineLength, scaleBarBottom - 6, scaleBarX + lineLength, scaleBarBottom)
                            End Using
                        End Using
                    End Using
                Finally
                    g.Clip = savedClip
                    savedClip.Dispose()
                    g.Transform = savedTransform
                    savedTransform.Dispose()
                End Try
            Catch ex As Exception
                ' ignore rendering exceptions
                Log("!!Error in DrawMapScale: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Formats distance values to smartly fit in the limited space available
    ''' On the scale widget
    ''' </summary>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    Private Function FormatScaleDistance(distance As Double) As String
        ' For distances 10 and above, remove the decimal part
        ' Otherwise keep decimal places depending on the magnitude
        If distance >= 10 Then
            ' Every scale step is either whole or has one decimal. For example, 20 gives "20", 2
            ' gives "2" and 0.5 gives "0.5".
            Return CInt(distance).ToString
        ElseIf distance >= 1 Then
            Return distance.ToString("0.#")
        End If
        ' If we get this far, distance is less than 1
        Return distance.ToString("0.##")
    End Function


    ''' Open an offline map store (.gmdb file) and imports it into the current store
    Private Sub ImportMapCacheToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportMapCacheToolStripMenuItem.Click
        Dim dlg As New OpenFileDialog()
        dlg.CheckPathExists = True
        dlg.CheckFileExists = False
        dlg.AddExtension = True
        dlg.DefaultExt = "gmdb"
        dlg.ValidateNames = True
        dlg.Filter = "gmdb files (*.gmdb)|*.gmdb"
        dlg.Title = "Open GMDB File"
        dlg.FilterIndex = 1
        dlg.RestoreDirectory = True
        Log("ImportMapCacheToolStripMenuItem_Click: Import " & dlg.FileName)
        If dlg.ShowDialog() = DialogResult.OK Then
            Try
                Dim gmdbfile = dlg.FileName
                MapControl1.Manager.ImportFromGMDB(gmdbfile)
            Catch ex As Exception
                Log("!!Error in ImportMapCacheToolStripMenuItem_Click: " & ex.Message)
                MessageBox.Show("Could not import map cache: " & ex.Message, "Import map cache", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub EditWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditWaypointToolStripMenuItem.Click
        Log("EditWaypointToolStripMenuItem_Click: Edit wapypoint " & contextMenuMarker.ToolTipText)
        waypointEdit.TextBox1.Text = contextMenuMarker.ToolTipText
        waypointEdit.waypointLocation = contextMenuMarker.Position
        waypointEdit.Location = ContextMenuStrip3.Bounds.Location
        waypointEdit.ShowDialog()
        ' Cancelling leaves the existing marker on the map.
        If waypointEdit.DialogResult = DialogResult.OK Then ' Then answer from the dialog was OK 
            routesOverlay.Markers.Remove(contextMenuMarker) ' Remove the marker from the map
        End If

    End Sub

    ''' <summary>
    ''' Checks if the current form will be visible on any of the screens available
    ''' on this system.
    ''' </summary>
    ''' <param name="thisForm"></param>
    ''' <returns>True if the form is visible on some screen, False if outside all of the screens (or none)</returns>
    Private Function IsOnScreen(thisForm As Form) As Boolean
        ' If the form state is minimized then use the restore bounds for the check instead of the current (empty) bounds
        Dim bounds_ As Rectangle = If(thisForm.WindowState = FormWindowState.Minimized, thisForm.RestoreBounds, thisForm.Bounds)
        ' Check if any of the known monitors intersects the title bar of this form, which is what we need to be able to grab and move the form.
        Dim titleBarBounds_ As Rectangle = New Rectangle(bounds_.X, bounds_.Y, bounds_.Width, Math.Min(MinVisibleTitleBarHeight, bounds_.Height))
        ' Only a strip of at most 40 px at the top must touch a working area. A form at y = -35
        ' still counts, because its strip reaches y = 5.
        For Each thisScreen As Screen In Screen.AllScreens
            If thisScreen.WorkingArea.IntersectsWith(titleBarBounds_) Then
                Log("IsOnScreen: " & thisForm.Name & " is ON screen")
                Return True
            End If
        Next
        Log("IsOnScreen: " & thisForm.Name & " is OFF screen")
        Return False
    End Function

    Private Sub serverLinkLabel_Click(sender As Object, e As EventArgs) Handles serverLinkLabel.Click
        ' Opens server status link
        Log("serverLinkLabel_Click: Open server status link http://" & _APRSISserverIP & ":" & My.Settings.aprsISstatusPort)
        Try
            Process.Start(New ProcessStartInfo() With {
                .UseShellExecute = True,
                .FileName = "http://" & _APRSISserverIP & ":" & My.Settings.aprsISstatusPort
            })
        Catch ex As Exception
            Log("!!Error in serverLinkLabel_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub CenterMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CenterMapToolStripMenuItem.Click
        Dim tempReport As Report
        Log("CenterMapToolStripMenuItem_Click: Centering map on " & _contextMenuCallsign)
        ' The station may have been cleaned up since the menu opened, so it is checked before the
        ' collection lookup.
        If _contextMenuCallsign = "" OrElse Not stations.Contains(_contextMenuCallsign) Then
            Log("!!CenterMapToolStripMenuItem_Click: Station " & _contextMenuCallsign & " is no longer in the stations collection")
            Return
        End If
        tempReport = stations(_contextMenuCallsign)
        MapControl1.Position = New PointLatLng(tempReport.latitude, tempReport.longitude)
    End Sub

    Private Sub QRZCallSignLookupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QRZCallSignLookupToolStripMenuItem.Click
        ' Look up a call sign on QRZ.com
        Dim callSignQRZ As New ProcessStartInfo()
        Dim callSign As String = ""
        Try
            ' ContextMenuStrip1_ has changed from default behaviour to return correct text in Opening event 
            If InStr(ContextMenuStrip1.Items(0).Text.ToUpper, " FROM ") <> 0 Then
                callSign = Mid(ContextMenuStrip1.Items(0).Text, InStr(ContextMenuStrip1.Items(0).Text.ToUpper, " FROM ") + 6)
            Else
                callSign = ContextMenuStrip1.Items(0).Text
            End If
            ' Don't include SSID in lookup
            If callSign.IndexOf("-") <> -1 Then
                callSign = callSign.Substring(0, callSign.IndexOf("-"))
            End If
            callSignQRZ.UseShellExecute = True
            callSignQRZ.FileName = "http://www.qrz.com/db/" & callSign.Replace(ChrW(216), "0")
            Process.Start(callSignQRZ)
        Catch ex As Exception
            Log("!!Error in LookUpCallSignOnQRZ: Could not look up callsign: " & callSign & ", " & ex.Message)
        End Try
        Log("LookUpCallSignOnQRZ: Look up callsign: " & callSign)
    End Sub

    Private Sub APRSFiToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles APRSFiToolStripMenuItem.Click
        ' Look up a call sign on APRS.fi
        Dim callSign As String = ""
        Try
            ' ContextMenuStrip1_ has changed from default behavior to return correct text in Opening event 
            If InStr(ContextMenuStrip1.Items(0).Text.ToUpper, " FROM ") <> 0 Then
                callSign = Mid(ContextMenuStrip1.Items(0).Text, InStr(ContextMenuStrip1.Items(0).Text.ToUpper, " FROM ") + 6)
            Else
                callSign = ContextMenuStrip1.Items(0).Text
            End If
            Process.Start(New ProcessStartInfo() With {
                .UseShellExecute = True,
                .FileName = "https://aprs.fi/info/?call=" & callSign.Replace(ChrW(216), "0") ' replace "Ø" in callsigns by digit zero
            })
        Catch ex As Exception
            Log("!!Error in APRSFiToolStripMenuItem_Click: " & ex.Message)
        End Try
    End Sub

    Private Shared Function CourseToCardinal(bearing As Double) As String
        Dim directions As String() = New String() {"N", "NE", "E", "SE", "S", "SW", "W", "NW"}
        ' CInt rounds to the nearest integer, with halves going to even. For example, 350 gives
        ' 7.78, rounds to 8, and Mod 8 makes it 0, "N"; 67.5 gives 1.5, rounds to 2, "E". Bearings
        ' below -22.5 give a negative index.
        Return directions(CInt(bearing / 45) Mod 8)
    End Function

    Private Sub EventsWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EventsWindowToolStripMenuItem.Click
        ' Show or hide the EventsList window
        If EventsList.Visible = True Then
            EventsList.Hide()
        Else
            EventsList.Show()
            EventsList.BringToFront()
        End If
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' Cleanup old reports (once a minute)
        If My.Settings.aprsCleanupEnabled Then
            cleanupReports()
        End If

        ' Beacon an object if needed (once a minute)
        Dim lastBeaconDateTime As Date
        Try
            For Each obj As APRSObject In objects
                ' An object is due once lastBeacon plus its interval has passed. Truncate turns a
                ' gap of up to -0.99 s into 0, so a beacon can go out almost a second early.
                lastBeaconDateTime = obj.lastBeacon.AddMinutes(obj.intervalMinutes)
                If Truncate((DateTime.Now - lastBeaconDateTime).TotalSeconds) >= 0 Then
                    SendObjectBeacon(obj)
                    ' lastBeacon takes the actual send time, not the due time. With a 10-minute
                    ' interval and a tick 30 s late, the next beacon is due 10 minutes after that
                    ' late send.
                    obj.lastBeacon = DateTime.Now
                End If
            Next
        Catch ex As Exception
            ' An exception stops beaconing the remaining objects until the next tick.
            Log("!!Error in Timer2_Tick: Object beaconing: " & ex.Message)
        End Try

        ' Alert if in a warning area
        If _warnings IsNot Nothing And My.Settings.wxWarningAlertInsideWarning Then
            Dim result As WeatherWarnings.WarningHitResult = _warnings.PointInWarning(_myLatitude, _myLongitude, False)
            ' The alert fires once when the position enters a warning area. It is rearmed only
            ' after a tick finds the position outside all warnings.
            If result.IsInWarning And Not _alertedInsideWarningArea Then
                _warnings.ShowAlertBorder()
                If My.Settings.soundAlarmEnabled Then
                    play(My.Settings.soundAlarm, False)
                End If
                _alertedInsideWarningArea = True
            End If
            If Not result.IsInWarning And _alertedInsideWarningArea Then
                _warnings.ClearAlertBorder()
                _alertedInsideWarningArea = False
            End If
        End If

    End Sub

End Class
