Imports System.Net.Sockets
Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' Runs from the map context menu. _contextMenuCallsign names the station the menu was opened
    ''' on. The station may have been dropped by cleanupReports since the menu opened, so the
    ''' callsign is checked against stations before it is looked up, and an empty callsign is
    ''' treated the same way.
    ''' </summary>
    Private Sub CenterMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CenterMapToolStripMenuItem.Click
        Log("CenterMapToolStripMenuItem_Click: Centering map on " & _contextMenuCallsign)
        If _contextMenuCallsign = "" OrElse Not stations.Contains(_contextMenuCallsign) Then
            Log("!!CenterMapToolStripMenuItem_Click: Station " & _contextMenuCallsign & " is no longer in the stations collection")
            Exit Sub
        End If
        ' Only the map position changes here. Zoom stays as it is, and the station keeps its last
        ' reported latitude and longitude.
        Dim report As Report = CType(stations(_contextMenuCallsign), Report)
        MapControl1.Position = New PointLatLng(report.latitude, report.longitude)
    End Sub

    Private Sub QRZCallSignLookupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QRZCallSignLookupToolStripMenuItem.Click

        Dim sInfo As New ProcessStartInfo()
        Dim call_sign As String = ""
        Try
            'lookup callsign on QRZ.COM
            If InStr(ContextMenuStrip1.Items.Item(0).Text.ToUpper, " FROM ") <> 0 Then
                call_sign = Mid(ContextMenuStrip1.Items.Item(0).Text, InStr(ContextMenuStrip1.Items.Item(0).Text.ToUpper, " FROM ") + 6)
            Else
                call_sign = ContextMenuStrip1.Items.Item(0).Text
            End If
            ' The SSID suffix is cut at the first hyphen, because the lookup site takes the base
            ' callsign. "N0CALL-9" becomes "N0CALL", and a callsign with no hyphen is left whole.
            If call_sign.IndexOf("-") <> -1 Then
                call_sign = call_sign.Substring(0, call_sign.IndexOf("-"))
            End If
            sInfo.UseShellExecute = True
            ' A slashed zero Ø, as often written in callsigns, is turned into the digit 0 so the
            ' URL matches the site's records. UseShellExecute makes the default browser open the
            ' address.
            sInfo.FileName = "http://www.qrz.com/db/" & call_sign.Replace("Ø", "0")
            Process.Start(sInfo)
        Catch ex As Exception
            Log("!!Error in LookUpCallSignOnQRZ: Could not look up callsign: " & call_sign & ", " & ex.Message)
        End Try
        ' This log line is written after the Try block, so it appears whether or not the browser
        ' could be started.
        Log("LookUpCallSignOnQRZ: Look up callsign: " & call_sign)

    End Sub

    Private Sub APRSFiToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles APRSFiToolStripMenuItem.Click
        Dim call_sign As String = ""
        Try
            'lookup callsign on APRS.fi
            If InStr(ContextMenuStrip1.Items.Item(0).Text.ToUpper, " FROM ") <> 0 Then
                call_sign = Mid(ContextMenuStrip1.Items.Item(0).Text, InStr(ContextMenuStrip1.Items.Item(0).Text.ToUpper, " FROM ") + 6)
            Else
                call_sign = ContextMenuStrip1.Items.Item(0).Text
            End If
            Dim sInfo As New ProcessStartInfo()
            sInfo.UseShellExecute = True
            sInfo.FileName = "https://aprs.fi/info/?call=" & call_sign.Replace("Ø", "0")
            Process.Start(sInfo)
        Catch ex As Exception
            Log("!!Error in APRSFiToolStripMenuItem_Click: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Divides the circle into eight 45-degree sectors centred on each point, and Mod 8 folds 360
    ''' back onto N. For example, 350/45 = 7.78 rounds to 8, and 8 Mod 8 = 0 gives "N". Math.Round
    ''' rounds halves to even, so 22.5 gives 0.5, which rounds to 0 ("N"), while 67.5 gives 1.5,
    ''' which rounds to 2 ("E").
    ''' </summary>
    Private Shared Function CourseToCardinal(ByVal bearing As Double) As String
        Dim cardinals() As String = {"N", "NE", "E", "SE", "S", "SW", "W", "NW"}
        Dim index As Integer = CInt(Math.Round(bearing / 45)) Mod 8
        CourseToCardinal = cardinals(index)
    End Function

    Private Sub EventsWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EventsWindowToolStripMenuItem.Click
        ' Toggles the events window: a visible window is hidden, and a hidden one is shown and
        ' raised above other windows.
        If EventsList.Visible Then
            EventsList.Hide()
        Else
            EventsList.Show()
            EventsList.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Periodic housekeeping that runs on every tick. It expires stale stations, beacons any user
    ''' object that is due, and tracks entry into and exit from weather warning areas. Each part is
    ''' independent, so an error in object beaconing is logged and does not stop the warning check.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        If My.Settings.aprsCleanupEnabled Then
            cleanupReports()
        End If

        'Check to see if it is time to beacon one of our objects

        Try
            For Each obj In objects
                ' An object is due once lastBeacon plus its interval has been reached. Truncate
                ' turns a gap of less than a second either way into 0, so an object 0.6 s short of
                ' being due still beacons on this tick instead of waiting a whole extra tick.
                Dim nextBeaconTime As DateTime = obj.lastBeacon.AddMinutes(obj.intervalMinutes)
                If Math.Truncate((Date.Now() - nextBeaconTime).TotalSeconds) >= 0 Then
                    SendObjectBeacon(obj)
                    ' lastBeacon is reset to the actual send time, not to the scheduled time, so
                    ' any lateness from the tick period carries into the next interval rather than
                    ' being made up.
                    obj.lastBeacon = Date.Now
                End If
            Next
        Catch ex As Exception
            Log("!!Error in Timer2_Tick: Object beaconing: " & ex.Message)
        End Try

        'Alarm if we are inside a warning area if the warning layer is on
        If Not _warnings Is Nothing And My.Settings.wxWarningAlertInsideWarning Then
            ' _alertedInsideWarningArea latches the alert. The border and alarm fire once when the
            ' position first falls inside a warning, and not again on every tick while it stays
            ' inside. They re-arm only after the position leaves all warnings and the border is
            ' cleared.
            Dim hitResult = _warnings.PointInWarning(_myLatitude, _myLongitude, False)
            If hitResult.IsInWarning And Not _alertedInsideWarningArea Then
                '1. You just entered a warning area
                _warnings.ShowAlertBorder()
                If My.Settings.soundAlarmEnabled Then
                    play(My.Settings.soundAlarm, False)
                End If
                _alertedInsideWarningArea = True
            End If
            If Not hitResult.IsInWarning And _alertedInsideWarningArea Then
                '2. You just left a warning area
                _warnings.ClearAlertBorder()
                _alertedInsideWarningArea = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Works in two passes. It first gathers the callsigns whose last report is at least
    ''' aprsCleanupInMinutes old, then removes each one. This keeps the stations collection
    ''' unchanged while it is being enumerated.
    ''' </summary>
    Private Sub cleanupReports()
        'Tidy up any old reports that have expired
        Dim remove_these As New List(Of String)
        For Each o In stations
            Dim report As Report = CType(o, Report)
            ' With aprsCleanupInMinutes = 60, a station last heard 60 or more minutes ago is
            ' listed for removal, and one heard 59 minutes ago stays.
            If DateDiff("n", report.lastHeard, Date.Now()) >= My.Settings.aprsCleanupInMinutes Then remove_these.Add(report.callsign)
        Next
        For Each call_sign In remove_these
            Log("cleanupReports: Removing " & call_sign)
            Try
                Dim report As Report = CType(stations(call_sign), Report)
                ' Each station gets its own Try block, so one broken entry does not stop the
                ' others from being removed. The marker step has its own empty Catch, so a missing
                ' overlay or symbol still lets the polygon and collection removal go ahead.
                Dim iconOverlay As GMapOverlay = Nothing
                Try
                    'Remove from map
                    iconOverlay = MapControl1.Overlays.FirstOrDefault(Function(o) o.Id = "MapMarkers")
                    iconOverlay.Markers.Remove(report.symbol)
                    ' The symbol is taken off the overlay before it is disposed, so the map never
                    ' holds a disposed marker.
                    If report.symbol IsNot Nothing Then report.symbol.Dispose()
                Catch

                End Try
                ' Tracking polygons are the station's track on the map. The pen of each polygon is
                ' disposed and the polygon is removed from the same overlay as the marker.
                If Not report.trackingPolygons Is Nothing Then
                    For Each trackingPolygon In report.trackingPolygons
                        If Not trackingPolygon Is Nothing Then
                            If Not trackingPolygon.Stroke Is Nothing Then
                                trackingPolygon.Stroke.Dispose()
                            End If
                            iconOverlay.Polygons.Remove(trackingPolygon)
                        End If
                    Next
                End If
            Catch ex As Exception
                Log("!!Error in cleanupReports removing marker/polygons for " & call_sign & ": " & ex.Message)
            End Try
            Try
                'Remove from stations collection
                stations.Remove(call_sign)
            Catch ex As Exception
                Log("!!Error in cleanupReports removing station " & call_sign & " from collection: " & ex.Message)
            End Try
        Next
        Try
            'Remove from Last Heard list
            _lastHeardFilter.ExpireOlderThan(DateTime.Now.AddMinutes(0 - My.Settings.aprsCleanupInMinutes))
        Catch ex As Exception
            Log("!!Error in cleanupReports expiring Last Heard entries: " & ex.Message)
        End Try
    End Sub

    Private Sub AboutCreditsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutCreditsToolStripMenuItem.Click
        ' Shown modally, so the main window waits until the About box is closed.
        About.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs periodically to keep the feeds alive. It first expires old bulletins and refreshes the
    ''' Bulletins folder only when something was removed, then runs each TNC connection's own
    ''' watchdog, then checks APRS-IS.
    ''' </summary>
    Private Sub WatchdogTimer_Tick(sender As Object, e As EventArgs)

        If MessageStore.ExpireStaleBulletins() Then
            MessagingForm.OnStoreChanged(MessageFolder.Bulletins)
        End If

        ' TNC watchdog: a silent, alive process must not pass as healthy.
        For Each connection As TncConnection In Tncs
            connection.WatchdogTick()
        Next

        ' The APRS-IS checks run only while _APRSISintentConnected is set. A deliberate disconnect
        ' is therefore never followed by an automatic reconnect.
        If _APRSISintentConnected Then
            ' Detect a connection that the remote end has closed.
            If _APRSISConnected Then
                Try
                    If APRSISclient IsNot Nothing AndAlso APRSISclient.Client IsNot Nothing Then
                        ' Poll returns True when the socket is readable. With no data
                        ' waiting, that means the remote end closed the connection.
                        Dim isClosed As Boolean = APRSISclient.Client.Poll(0, SelectMode.SelectRead) AndAlso
                                                  APRSISclient.Available = 0
                        If isClosed Then
                            Log("WatchdogTimer: APRS-IS socket closed by remote end.")
                            EventsList.Write("APRS-IS connection lost. Reconnecting automatically...", EventSeverity.Warning)
                            DisconnectAPRSIS()
                        End If
                    End If
                Catch ex As Exception
                    Log("WatchdogTimer: APRS-IS liveness check failed: " & ex.Message)
                    ' Any exception while probing the socket is treated as a dead connection and
                    ' leads to the same disconnect as a detected close.
                    DisconnectAPRSIS()
                End Try
            End If

            ' Force a reconnect if the connection is still up but nothing has
            ' been received for 90 seconds.
            If _APRSISConnected Then
                ' _aprsisLastReceived is compared with the current time. A connection that has
                ' received nothing for more than 90 seconds is torn down even though the socket
                ' still reports open.
                Dim secondsSinceLastRecv As Double = (Now - _aprsisLastReceived).TotalSeconds
                If secondsSinceLastRecv > 90 Then
                    Log("WatchdogTimer: APRS-IS stale — no data in 90s. Forcing reconnect.")
                    EventsList.Write("APRS-IS connection stale (no data for 90s). Reconnecting...", EventSeverity.Warning)
                    DisconnectAPRSIS()
                End If
            End If

            ' Runs after both checks above, so a connection dropped on this tick is reopened on
            ' the same tick. _isAPRSISConnecting keeps a slow connect attempt from being started a
            ' second time.
            If Not _APRSISConnected AndAlso Not _isAPRSISConnecting Then ConnectAPRSIS(True)
        End If

    End Sub

    Private Sub SendBulletinToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendBulletinToolStripMenuItem.Click
        'Send a bulletin

        EditMessage(My.Settings.aprsMyCallsign, "BLN1", "", _messageNumber.ToString, "WRITEBULLETIN", Nothing, Nothing)
    End Sub

    Private Sub SendSMSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendSMSToolStripMenuItem.Click
        'Send an SMS message

        EditMessage(My.Settings.aprsMyCallsign, "SMS", "@number", _messageNumber.ToString, "WRITE", Nothing, Nothing)
    End Sub

    Private Sub SendEmailViaGatewayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendEmailViaGatewayToolStripMenuItem.Click
        'Send an email via gateway
        EditMessage(My.Settings.aprsMyCallsign, "EMAIL-2", "email@domain", _messageNumber.ToString, "WRITE", Nothing, Nothing)
    End Sub

    Private Sub UpdateStatusLabel_Click(sender As Object, e As EventArgs) Handles UpdateStatusLabel.Click
        'An update is available. Download it from the website.
        Try
            ' Any failure to open the download page is ignored silently.
            Process.Start("https://update-site.example/download.html")
        Catch ex As Exception
        End Try
    End Sub


    Private Sub SendMessageF6ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendMessageF6ToolStripMenuItem.Click
        'F6 = Send a new message
        OpenNewMessage()
    End Sub

    Private Sub OpenNewMessage()
        ' A new message has no recipient filled in, so an empty callsign is passed.
        OpenMessageTo(String.Empty, Nothing)
    End Sub

    Private Sub ShowMessagingFormToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowMessagingFormToolStripMenuItem.Click
        OpenMessagingForm()
    End Sub

    Private Sub AnsrvrGroupsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnsrvrGroupsToolStripMenuItem.Click
        OpenAnsrvrGroupsForm()
    End Sub

    ''' <summary>
    ''' Called when the ANSRVR setting changes. Closing the window here disposes it, so the next
    ''' OpenAnsrvrGroupsForm call builds a fresh one.
    ''' </summary>
    Friend Sub ApplyAnsrvrEnabledSetting()
        ' Shows or hides the "ANSRVR Groups" menu item and closes the window
        ' when the feature is switched off.
        Try
            AnsrvrGroupsToolStripMenuItem.Visible = AnsrvrService.IsEnabled
            If Not AnsrvrService.IsEnabled AndAlso
               _ansrvrGroupsForm IsNot Nothing AndAlso Not _ansrvrGroupsForm.IsDisposed Then
                _ansrvrGroupsForm.Close()
            End If
            ' Forget the last toasted group.
            _lastToastGroup = Nothing
        Catch ex As Exception
            Log("!!ApplyAnsrvrEnabledSetting: " & ex.Message)
        End Try
    End Sub

    Friend Sub OpenAnsrvrGroupsForm(Optional ByVal groupName As String = "",
                                    Optional ByVal isGroupsTabShown As Boolean = False)
        ' Opens (or shows) the modeless ANSRVR Groups window, optionally on a
        ' given group. Does nothing while the feature is disabled.
        Try
            If Not AnsrvrService.IsEnabled Then Return
            ' One Groups window is reused while it is alive. A new window is built only when none
            ' exists or the last one was closed and disposed.
            If _ansrvrGroupsForm Is Nothing OrElse _ansrvrGroupsForm.IsDisposed Then
                _ansrvrGroupsForm = New AnsrvrGroupsForm
            End If
            _ansrvrGroupsForm.ShowGroup(groupName, isGroupsTabShown)
        Catch ex As Exception
            Log("!!OpenAnsrvrGroupsForm: " & ex.Message)
            EventsList.Write("The ANSRVR groups window could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Checks are made in a fixed order: mute first, then the open window, then auto pop-up, and a
    ''' toast last. Each handled case returns, so a message gets at most one kind of notice. An
    ''' empty groupName skips the mute check and the auto pop-up and goes to the toast.
    ''' </summary>
    Private Sub NotifyAnsrvrGroupMessage(ByVal fromCallsign As String, ByVal groupName As String, ByVal message As String)
        ' A group message arrived. Decide how to tell the user about it.
        Try
            ' Muted group: drop the notification.
            If groupName <> String.Empty AndAlso AnsrvrService.IsMuted(groupName) Then Return

            ' Messages from the server itself stay quiet: no flash, no toast, no pop-up.
            Dim isServerMessage As Boolean = AnsrvrProtocol.IsServerCallsign(fromCallsign)

            If _ansrvrGroupsForm IsNot Nothing AndAlso Not _ansrvrGroupsForm.IsDisposed AndAlso _ansrvrGroupsForm.Visible Then
                ' The Groups window is open: flash it if it is not active.
                If Not isServerMessage Then _ansrvrGroupsForm.FlashIfInactive()
                Return
            End If

            If Not isServerMessage AndAlso groupName <> String.Empty AndAlso
               My.Settings.ansrvrGroupAutoPopUp Then
                ' Open the group instead of toasting. BeginInvoke so this thread
                ' does not wait while the window is open.
                BeginInvoke(New Action(Sub() OpenAnsrvrGroupsForm(groupName, True)))
                Return
            End If

            If isServerMessage Then Return

            ' The group name is put in front of the text, so group "NET" with message "hello"
            ' toasts as "NET: hello". The group is also passed on with the toast.
            ShowMessageToast(fromCallsign, If(groupName <> String.Empty, groupName & ": ", "") & message,
                             groupName)
        Catch ex As Exception
            Log("!!NotifyAnsrvrGroupMessage: " & ex.Message)
        End Try
    End Sub

    Private Sub SendWinLinkMessageF7ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendWinLinkMessageF7ToolStripMenuItem.Click
        'F7 = Send a WinLink message
        OpenMessageTo("WLNK", Nothing)
    End Sub

    ''' <summary>
    ''' Each overlay is started in its own Try block, so a failure in one does not stop the others.
    ''' An overlay is switched on only when its flag is not already set, so the startup call does
    ''' not act on an overlay that is already on.
    ''' </summary>
    Private Sub StartWeatherOverlaysAtStartup()
        'Starts the radar and weather alerts if enabled
        If My.Settings.wxNexRadStartAtStartup OrElse My.Settings.wxWarningsStartAtStartup OrElse My.Settings.fireStartAtStartup Then
            ' The location check runs once, before any overlay, and all three are skipped together
            ' when the position is outside the area they cover.
            If Not UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) Then
                EventsList.Write("Weather and wildfire overlays weren't turned on at startup because they are only available in or near the USA.", EventSeverity.Info)
                Exit Sub
            End If
            Try
                If My.Settings.wxNexRadStartAtStartup AndAlso Not _nexradEnabled Then ShowWeatherRadarToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                Log("!!StartWeatherOverlaysAtStartup: could not turn on NexRad radar: " & ex.Message)
                EventsList.Write("NexRad radar could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
            Try
                If My.Settings.wxWarningsStartAtStartup AndAlso Not _weatherwarningsEnabled Then ShowWeatherWarningsToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                Log("!!StartWeatherOverlaysAtStartup: could not turn on Weather Alerts: " & ex.Message)
                EventsList.Write("Weather Alerts could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
            Try
                If My.Settings.fireStartAtStartup AndAlso Not _wildfireoverlayEnabled Then ShowWildfireOverlayToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                Log("!!StartWeatherOverlaysAtStartup: could not turn on the Wildfire Overlay: " & ex.Message)
                EventsList.Write("The Wildfire Overlay could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reuses the menu handler. The _adsb Is Nothing guard matters because that handler disconnects
    ''' when _adsb is set. The notice check comes first so that startup never shows a modal dialog.
    ''' </summary>
    Private Sub StartAdsbAtStartup()
        ' Connects ADS-B at startup when enabled, but only once its notice
        ' has been accepted.
        If My.Settings.adsbStartAtStartup AndAlso _adsb Is Nothing Then
            Try
                If Not My.Settings.adsbNoticeAccepted Then
                    EventsList.Write("ADS-B was not connected at startup because its notice has not been accepted yet. Use Tools > Connect ADSB once and click OK on the notice.", EventSeverity.Info)
                    Exit Sub
                End If
                ShowAircraftToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                Log("!!StartAdsbAtStartup: could not connect ADS-B: " & ex.Message)
                EventsList.Write("ADS-B could not be connected at startup: " & ex.Message, EventSeverity.Warning)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Toggles ADS-B according to whether _adsb is set. Connecting requires the notice to have been
    ''' accepted and saved, prepares region data, builds the overlay and the APRS-sharing relay,
    ''' attaches their events and then calls Enable. Disconnecting reverses this in the opposite
    ''' order. The status label is updated after either path, and after a failure too.
    ''' </summary>
    Private Sub ShowAircraftToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowAircraftToolStripMenuItem.Click

        Try
            If _adsb Is Nothing Then

                'Connecting ADS-B. Show the notice as long as it hasn't been accepted.
                If Not My.Settings.adsbNoticeAccepted Then
                    If MessageBox.Show(Me, AircraftNoticeText, "ADS-B",
                                       MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then
                        'Notice dismissed: stay off.
                        Exit Sub
                    End If
                    ' The acceptance is saved at once, so the notice is not shown again on later
                    ' connects or at startup.
                    My.Settings.adsbNoticeAccepted = True
                    My.Settings.Save()
                End If

                Log("Connected ADS-B (aircraft overlay)")

                'Prepare the offline region data first.
                Dim regionStatus As String = AdsbRegionPack.EnsureRegionInitialized()

                ' The overlay gets the map control together with _adsbLists and _adsbAreas.
                ' nextTrackingColor supplies the colours for aircraft tracks.
                _adsb = New AdsbOverlayManager(MapControl1, _adsbLists, _adsbAreas)
                _adsb.TrackColorProvider = AddressOf nextTrackingColor
                AddHandler _adsb.StatusMessage, AddressOf OnAdsbStatusMessage
                AddHandler _adsb.SnapshotApplied, AddressOf OnAdsbSnapshotApplied
                AddHandler _adsb.EmergencyDetected, AddressOf OnAdsbEmergencyDetected

                'The APRS-sharing relay
                _adsbAprs = New AdsbAprsRelayService()
                _adsbAprs.ApplySettings(AdsbAprsRelaySettings.FromMySettings())
                AddHandler _adsbAprs.ObjectReady, AddressOf OnAdsbAprsObjectReady
                AddHandler _adsbAprs.StatusMessage, AddressOf OnAdsbAprsStatusMessage
                AddHandler _adsbAprs.SelectionChanged, AddressOf OnAdsbAprsSelectionChanged

                ' Enable is called only after every handler on both the overlay and the relay is
                ' attached, so the first status messages and snapshots reach the form.
                _adsb.Enable()
                ShowAircraftToolStripMenuItem.Text = "Disconnect ADSB"
                If regionStatus IsNot Nothing Then
                    EventsList.Write(regionStatus, EventSeverity.Info)
                End If

            Else

                ' Switching ADS-B off: remove the aircraft the relay shared,
                ' then stop the relay and the overlay
                Log("Disconnected ADS-B (aircraft overlay)")
                If _adsbAprs IsNot Nothing Then
                    ' RemoveAll runs before the relay is disposed, so the aircraft it shared are
                    ' withdrawn while it can still send. The handlers are then detached to match
                    ' each AddHandler above.
                    _adsbAprs.RemoveAll("ADS-B was disconnected")
                    RemoveHandler _adsbAprs.ObjectReady, AddressOf OnAdsbAprsObjectReady
                    RemoveHandler _adsbAprs.StatusMessage, AddressOf OnAdsbAprsStatusMessage
                    RemoveHandler _adsbAprs.SelectionChanged, AddressOf OnAdsbAprsSelectionChanged
                    _adsbAprs.Dispose()
                    _adsbAprs = Nothing
                End If
                RemoveHandler _adsb.StatusMessage, AddressOf OnAdsbStatusMessage
                RemoveHandler _adsb.SnapshotApplied, AddressOf OnAdsbSnapshotApplied
                RemoveHandler _adsb.EmergencyDetected, AddressOf OnAdsbEmergencyDetected
                _adsb.Dispose()
                _adsb = Nothing
                ' The cached snapshot is cleared with the overlay, so nothing later reads aircraft
                ' data from a disconnected session.
                _lastAdsbSnapshot = Nothing
                If _adsbList IsNot Nothing Then _adsbList.SetDisconnected()
                ShowAircraftToolStripMenuItem.Text = "Connect ADSB"
            End If
        Catch ex As Exception
            Log("!!ShowAircraftToolStripMenuItem_Click: " & ex.Message)
            EventsList.Write("ADS-B could not be switched: " & ex.Message, EventSeverity.Warning)
            'Keep the menu text in step with whether ADS-B is still connected
            ShowAircraftToolStripMenuItem.Text = If(_adsb IsNot Nothing, "Disconnect ADSB", "Connect ADSB")
        End Try
        UpdateAdsbStatusLabel(Nothing)

    End Sub

    Private Sub AdsbStatusLabel_Click(sender As Object, e As EventArgs) Handles AdsbStatusLabel.Click
        ' Clicking the status label toggles ADS-B
        ShowAircraftToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Called after the ADS-B settings are saved. Each service is updated only if it is running,
    ''' and the relay reads its settings again from My.Settings.
    ''' </summary>
    Public Sub ApplyAdsbSettings()
        ' Called after the ADS-B settings are saved so data source, filters and the
        ' APRS-sharing relay take effect immediately
        If _adsb IsNot Nothing Then _adsb.ApplySettings()
        If _adsbAprs IsNot Nothing Then
            Dim aprsSettings As AdsbAprsRelaySettings = AdsbAprsRelaySettings.FromMySettings()
            _adsbAprs.ApplySettings(aprsSettings)
            ' _reportedAdsbAprsBlocks is emptied every time the relay settings are reapplied,
            ' whether or not sharing stays allowed.
            _reportedAdsbAprsBlocks.Clear()
            If Not aprsSettings.IsAllowed Then
                ' Switching sharing off mid-run: take the aircraft shared so
                ' far out of APRS-IS
                _adsbAprs.RemoveAll("sending aircraft to APRS was switched off")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when emergency alerting is off or when the aircraft has no EmergencyName.
    ''' Otherwise it sounds soundAlarm and builds a detail string that adds the type and altitude
    ''' only when known. For example, a DisplayName with type "B738" at 35000 ft reads "… (B738) at
    ''' 35,000 ft". Coordinates are given to two decimals.
    ''' </summary>
    Private Sub OnAdsbEmergencyDetected(aircraft As AdsbAircraft)
        ' An aircraft squawks an emergency code: sound the configured alarm
        ' and log the event when ADS-B alerting is enabled.
        Try
            If Not My.Settings.adsbAlertOnEmergency Then Return
            Dim emergencyName As String = aircraft.EmergencyName
            If emergencyName Is Nothing Then Return
            play(My.Settings.soundAlarm, False)
            Dim detail As String = aircraft.DisplayName
            If aircraft.AircraftType.Length > 0 Then detail &= " (" & aircraft.AircraftType & ")"
            If aircraft.AltitudeFeet.HasValue Then detail &= " at " & aircraft.AltitudeFeet.Value.ToString("N0") & " ft"
            EventsList.Write("ADS-B ALERT (" & emergencyName & "): " & detail &
                             " is squawking " & aircraft.Squawk & " near " &
                             aircraft.Latitude.ToString("0.00") & ", " &
                             aircraft.Longitude.ToString("0.00") &
                             ". Click the aircraft on the map for details.", EventSeverity.Warning)
        Catch ex As Exception
            Log("!!Error in OnAdsbEmergencyDetected: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each time new aircraft data is applied. The snapshot is kept before the relay and the
    ''' label use it, so _lastAdsbSnapshot always matches what is shown.
    ''' </summary>
    Private Sub OnAdsbSnapshotApplied(snapshot As AdsbSnapshot)
        ' New aircraft data reached the map. Keep the latest snapshot, feed it
        ' to the APRS-sharing relay, then refresh the status label and list.
        _lastAdsbSnapshot = snapshot
        If _adsbAprs IsNot Nothing Then _adsbAprs.UpdateAircraft(snapshot)
        UpdateAdsbStatusLabel(snapshot)
        RefreshAdsbList()
    End Sub

    ''' <summary>
    ''' Nothing for _adsb means ADS-B is off. Nothing for snapshot while connected means no data
    ''' yet. Otherwise snapshot.Status chooses the colour and tooltip.
    ''' </summary>
    Private Sub UpdateAdsbStatusLabel(snapshot As AdsbSnapshot)
        ' Updates the ADS-B status bar label and its tooltip.
        If _adsb Is Nothing Then
            AdsbStatusLabel.Text = "ADS-B: Off"
            AdsbStatusLabel.ForeColor = System.Drawing.SystemColors.ControlText
            AdsbStatusLabel.ToolTipText = "ADS-B shows aircraft on the map, using positions from volunteer receivers, free internet services or your own PiAware receiver. It is off. Click to connect. Choose the data source and filters in Tools > Options > ADS-B."
            Return
        End If

        Dim sources As String = GetAdsbSourceNames()
        AdsbStatusLabel.Text = "ADS-B: On (" & sources & ")"
        ' Reset any warning colour from a previous snapshot
        AdsbStatusLabel.ForeColor = System.Drawing.SystemColors.ControlText

        Dim disconnectText As String = " Click to disconnect."
        If snapshot Is Nothing Then
            ' Connected, but no data has reached the map yet
            AdsbStatusLabel.ToolTipText = "ADS-B is connecting to " & sources & " and waiting for the first aircraft data." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."
            Return
        End If

        ' How many aircraft the filters allow versus the heard pool
        Dim counts As String = snapshot.ShownAircraft.Count & " shown, " &
                               snapshot.HeardCount & " heard in the map view."

        Select Case snapshot.Status

            Case AdsbStatusKind.Normal
                AdsbStatusLabel.ToolTipText = "ADS-B is connected to " & sources & ". " & counts & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

            ' MatchCount and Limit come from the snapshot. When the matches go over the limit, the
            ' tooltip says that no aircraft are drawn at all, rather than some of them.
            Case AdsbStatusKind.OverLimit
                ' More aircraft match the filters than the limit allows
                AdsbStatusLabel.ForeColor = Color.DarkOrange
                AdsbStatusLabel.ToolTipText = "ADS-B is connected, but " & snapshot.MatchCount & " aircraft match your filters (the limit is " & snapshot.Limit & "), so none are drawn. Narrow your filters." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

            Case AdsbStatusKind.ViewTooWide
                ' The map view is too wide for the internet services
                AdsbStatusLabel.ForeColor = Color.DarkOrange
                AdsbStatusLabel.ToolTipText = "ADS-B is connected, but the map view is too wide for the internet services. Zoom in, use a squawk filter, or use your own receiver." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

            Case AdsbStatusKind.SourcesFailing
                ' The data sources cannot be reached
                AdsbStatusLabel.ForeColor = Color.Firebrick
                AdsbStatusLabel.ToolTipText = "ADS-B cannot reach " & sources & " right now. PinPoint keeps trying automatically." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

            Case AdsbStatusKind.NoSource
                AdsbStatusLabel.ForeColor = Color.DarkOrange
                AdsbStatusLabel.ToolTipText = "ADS-B is connected, but no data source is selected." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

            ' Any status not listed, including ones added later, gets the neutral colour and the
            ' same waiting text as a session with no snapshot yet.
            Case Else
                AdsbStatusLabel.ToolTipText = "ADS-B is connected to " & sources & " and waiting for the first aircraft data." & disconnectText & " Choose the data source and filters in Tools > Options > ADS-B."

        End Select

    End Sub


End Class
