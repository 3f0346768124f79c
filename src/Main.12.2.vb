' Holds the main form's periodic housekeeping, its map-overlay toggles and a few menu shortcuts.
' cleanupReports prunes stations not heard within the configured number of minutes: it takes their
' marker and tracking polygons off the map, removes them from the station collection, then expires
' the last-heard filter with the same cutoff. WatchdogTimer_Tick expires bulletins, ticks each
' TNC's watchdog, and keeps APRS-IS alive by probing the socket and the time since data last
' arrived, reconnecting while a connection is wanted. The NexRad, weather-warning and wildfire
' handlers share one pattern: a US location check, then on first click they build a manager,
' configure it from settings, call Enable and attach event handlers, and on the next click they
' detach, Disable, Dispose and clear it. StartWeatherOverlaysAtStartup calls those same click
' handlers, guarded by each overlay's enabled flag, so a toggle never switches an overlay off.
Imports System
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports System.Drawing.Imaging
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Web
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft
Imports Newtonsoft.Json
Imports DhtmlCrawler
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works in two passes: first it collects stale callsigns, then it removes them, because
    ''' removing from stations while a For Each is enumerating it would invalidate the enumerator.
    ''' stations is indexed by callsign string, and that string is used both to look up and to
    ''' remove each entry.
    ''' </summary>
    Private Sub cleanupReports()
        Dim thisStation As Main.Report
        Dim stationsToRemove As New List(Of String)
        For Each thisStation In stations

            'Remove station if they haven't been heard lately
            Dim timeSinceLastHeard As Integer = DateDiff("n", thisStation.lastHeard, Date.Now)

            ' Uses >=, so a station whose count equals the setting is removed. With a setting of
            ' 60, a station last heard at 10:00 goes on the first pass at 11:00 or later.
            If timeSinceLastHeard >= My.Settings.aprsCleanupInMinutes Then
                stationsToRemove.Add(thisStation.callsign)
            End If
        Next

        For Each stationToRemove In stationsToRemove
            functions.Log("cleanupReports: Removing " & stationToRemove)
            ' Map cleanup is wrapped separately from the collection removal further down, so a
            ' failure here is logged and the station is still dropped from stations.
            Try
                thisStation = stations(stationToRemove)
                ' The inner Try lets the polygon loop run even if removing or disposing the marker
                ' throws. Any exception there is discarded without logging.
                Try
                    iconOverlay.Markers.Remove(thisStation.symbol)
                    ' The marker is disposed only after it has been taken off the overlay. The ?.
                    ' skips Dispose when the station has no symbol.
                    thisStation.symbol?.Dispose()
                Catch ex As Exception

                End Try
                ' Nothing entries in trackingPolygons are skipped. Each polygon's Stroke is
                ' disposed before the polygon is removed from the overlay.
                For Each trackingPoly In thisStation.trackingPolygons
                    If trackingPoly IsNot Nothing Then
                        trackingPoly.Stroke?.Dispose()
                        iconOverlay.Polygons.Remove(trackingPoly)
                    End If
                Next
            Catch ex As Exception
                functions.Log("!!Error in cleanupReports removing marker/polygons for " & stationToRemove & ": " & ex.Message)
            End Try
            ' Kept in its own Try so a failure removing from the collection is logged with its own
            ' message and does not stop the remaining callsigns.
            Try
                stations.Remove(stationToRemove)
            Catch ex As Exception
                functions.Log("!!Error in cleanupReports removing station " & stationToRemove & " from collection: " & ex.Message)
            End Try
        Next
        Try
            ' Uses the same cleanup window as the station pass, so filter entries and stations
            ' expire on the same cutoff. With 60 minutes, anything older than now minus 60 minutes
            ' is dropped.
            _lastHeardFilter.ExpireOlderThan(Date.Now.AddMinutes(-My.Settings.aprsCleanupInMinutes))
        Catch ex As Exception
            functions.Log("!!Error in cleanupReports expiring Last Heard entries: " & ex.Message)
        End Try
    End Sub
    Private Sub AboutCreditsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutCreditsToolStripMenuItem.Click
        About.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs three independent checks per tick: bulletin expiry, each TNC's own watchdog, then
    ''' APRS-IS liveness and reconnection.
    ''' </summary>
    Private Sub WatchdogTimer_Tick(sender As Object, e As EventArgs)
        ' Expire stale bulletins/announcements; refresh the messaging form if folders changed
        If MessageStore.ExpireStaleBulletins() Then
            MessagingForm.OnStoreChanged(MessageFolder.Bulletins)
        End If
        ' Check for TNC watchdogs that should be fired
        For Each aTnc As TncConnection In Tncs
            aTnc.WatchdogTick()
        Next
        ' All APRS-IS supervision is gated on the wanted-connected flag. When it is False the tick
        ' neither probes nor reconnects.
        If _APRSISintentConnected Then
            ' Use a live socket check (Poll + Available) rather than Client.Connected, which
            ' is only a cached flag and can lag by minutes on Windows when a TCP keepalive is
            ' lost — the kernel socket closes but the .NET property isn't updated immediately.
            If _APRSISConnected Then
                Try
                    If APRSISclient IsNot Nothing AndAlso APRSISclient.Client IsNot Nothing Then
                        ' Poll(0, SelectRead) returns at once and is True when data is readable or
                        ' the connection has been closed or reset. Adding Available = 0 rules out
                        ' the readable case, so True here means the remote end closed.
                        Dim socketDead As Boolean = APRSISclient.Client.Poll(0, System.Net.Sockets.SelectMode.SelectRead) AndAlso APRSISclient.Available = 0
                        If socketDead Then
                            functions.Log("WatchdogTimer: APRS-IS socket closed by remote end.")
                            EventsList.Write("APRS-IS connection lost. Reconnecting automatically...", EventSeverity.Warning)
                            DisconnectAPRSIS()
                        End If
                    End If
                Catch ex As Exception
                    functions.Log("WatchdogTimer: APRS-IS liveness check failed: " & ex.Message)
                    DisconnectAPRSIS()
                End Try

                ' Re-tested because the probe above may already have called DisconnectAPRSIS in
                ' this tick.
                If _APRSISConnected Then
                    ' A strict greater-than on 90 seconds. If the last data arrived at 12:00:00, a
                    ' tick at 12:01:31 forces a disconnect, while exactly 90 seconds does not.
                    If (Now - _aprsisLastReceived).TotalSeconds > 90 Then
                        functions.Log("WatchdogTimer: APRS-IS stale — no data in 90s. Forcing reconnect.")
                        EventsList.Write("APRS-IS connection stale (no data for 90s). Reconnecting...", EventSeverity.Warning)
                        DisconnectAPRSIS()
                    End If
                End If
            End If

            ' Reconnects only when not connected and no attempt is in progress, so successive
            ' ticks don't start overlapping attempts. This also picks up a disconnect made earlier
            ' in the same tick.
            If Not _APRSISConnected AndAlso Not _isAPRSISConnecting Then
                ConnectAPRSIS(True)
            End If
        End If
    End Sub

    Private Sub SendBulletinToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendBulletinToolStripMenuItem.Click
        ' Opens the editor from the station's own callsign to "BLN1" in "WRITEBULLETIN" mode. The
        ' message number is read from _messageNumber at click time.
        EditMessage(My.Settings.aprsMyCallsign, "BLN1", "", _messageNumber.ToString, "WRITEBULLETIN", Nothing, Nothing)
    End Sub

    Private Sub SendSMSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendSMSToolStripMenuItem.Click
        ' Addresses the editor to "SMS" and pre-fills the third argument with "@number".
        EditMessage(My.Settings.aprsMyCallsign, "SMS", "@number", _messageNumber.ToString, "WRITE", Nothing, Nothing)
    End Sub

    Private Sub SendEmailViaGatewayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendEmailViaGatewayToolStripMenuItem.Click
        ' Addresses the editor to "EMAIL-2" and pre-fills the third argument with "email@domain".
        EditMessage(My.Settings.aprsMyCallsign, "EMAIL-2", "email@domain", _messageNumber.ToString, "WRITE", Nothing, Nothing)
    End Sub

    Private Sub UpdateStatusLabel_Click(sender As Object, e As EventArgs) Handles UpdateStatusLabel.Click
        ' Any failure to launch the browser is swallowed, so clicking the label never raises.
        Try
            Process.Start("https://app-updates.example/download.html")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SendMessageF6ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendMessageF6ToolStripMenuItem.Click
        ' Addresses the new message to whatever callsign _messageLastCallsign holds at the time of
        ' the click.
        OpenMessageTo(_messageLastCallsign, Nothing)
    End Sub

    Private Sub ShowMessagingFormToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowMessagingFormToolStripMenuItem.Click
        OpenMessagingForm()
    End Sub

    Private Sub SendWinLinkMessageF7ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendWinLinkMessageF7ToolStripMenuItem.Click
        ' Same call shape as the other menu shortcuts, with "WLNK-1" as the destination and an
        ' empty third argument.
        EditMessage(My.Settings.aprsMyCallsign, "WLNK-1", "", _messageNumber.ToString, "WRITE", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Does the location check once and reports it in the events list instead of letting each click
    ''' handler show its own MessageBox at startup.
    ''' </summary>
    Private Sub StartWeatherOverlaysAtStartup()
        If My.Settings.wxNexRadStartAtStartup OrElse My.Settings.wxWarningsStartAtStartup OrElse My.Settings.fireStartAtStartup Then
            If Not UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) Then
                EventsList.Write("Weather and wildfire overlays weren't turned on at startup because they are only available in or near the USA.", EventSeverity.Info)
                Return
            End If
            ' Each overlay is started in its own Try so one failure doesn't stop the others;
            ' failures go to both the log and the events list. The Not ...Enabled guards matter
            ' because the called handlers toggle.
            Try
                If My.Settings.wxNexRadStartAtStartup AndAlso Not _nexradEnabled Then ShowWeatherRadarToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                functions.Log("!!StartWeatherOverlaysAtStartup: could not turn on NexRad radar: " & ex.Message)
                EventsList.Write("NexRad radar could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
            Try
                If My.Settings.wxWarningsStartAtStartup AndAlso Not _weatherwarningsEnabled Then ShowWeatherWarningsToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                functions.Log("!!StartWeatherOverlaysAtStartup: could not turn on Weather Alerts: " & ex.Message)
                EventsList.Write("Weather Alerts could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
            Try
                If My.Settings.fireStartAtStartup AndAlso Not _wildfireoverlayEnabled Then ShowWildfireOverlayToolStripMenuItem_Click(Me, EventArgs.Empty)
            Catch ex As Exception
                functions.Log("!!StartWeatherOverlaysAtStartup: could not turn on the Wildfire Overlay: " & ex.Message)
                EventsList.Write("The Wildfire Overlay could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts as a toggle on _nexradEnabled. When off, it builds and configures a
    ''' NexRadOverlayManager; when on, it tears that manager down.
    ''' </summary>
    Private Sub ShowWeatherRadarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWeatherRadarToolStripMenuItem.Click
        Dim newProduct As String = ""

        ' Only allow this feature to be used in the USA for now
        If Not UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) Then
            MessageBox.Show("NexRad Weather Radar is currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        If Not _nexradEnabled Then

            functions.Log("Enabled " & "NexRad Weather Radar, source: " & My.Settings.wxNexRadSource & ", mode: " & My.Settings.wxNexRadMode & ", site: " & My.Settings.wxNexRadSite)

            ShowWeatherRadarToolStripMenuItem.Checked = True

            ' A new manager is created on every enable. Opacity and animation settings are applied
            ' before the mode-specific site call.
            _nexrad = New NexRad.NexRadOverlayManager(MapControl1)
            _nexrad.SetOpacity(CSng(My.Settings.wxNexRadOpacity))
            _nexrad.AnimationFrameCount = My.Settings.wxAnimationFrames
            _nexrad.AnimationFrameIntervalMs = My.Settings.wxAnimationInterval

            ' The product string depends on source, mode and product setting. For example, source
            ' "NWS", mode "SINGLE" and product "Reflectivity" give "sr_bref", which goes to
            ' SetWmsSingleSite with the Reflectivity button highlighted.
            If My.Settings.wxNexRadSource = "NWS" Then

                'Set node
                If My.Settings.wxNexRadMode <> "CONUS" Then
                    'SinglesSites Layer must be used
                    If My.Settings.wxNexRadProduct = "Reflectivity" Then
                        newProduct = "sr_bref"
                        Me.ReflectivityButton.BackColor = Color.LightSkyBlue
                        Me.VelocityButton.BackColor = SystemColors.Control
                    Else
                        newProduct = "sr_bvel"
                        Me.ReflectivityButton.BackColor = SystemColors.Control
                        Me.VelocityButton.BackColor = Color.LightSkyBlue
                    End If
                Else
                    'In the US NWS Web WMS one can use the Reflectivity when single radar isn't of interest
                    If My.Settings.wxNexRadProduct = "Reflectivity" Then
                        newProduct = "bref_qcd"
                        Me.ReflectivityButton.BackColor = Color.LightSkyBlue
                        Me.VelocityButton.BackColor = SystemColors.Control
                    Else
                        newProduct = "cref_qcd"
                        Me.ReflectivityButton.BackColor = SystemColors.Control
                        Me.VelocityButton.BackColor = Color.LightSkyBlue
                    End If
                End If

                Select Case My.Settings.wxNexRadMode
                    Case "CLOSEST"
                        ' The last Boolean is False on the NWS path and True on the other source,
                        ' matching what SelectWeatherRadarSiteToolStripMenuItem_Click passes to
                        ' EnableSiteSelection.
                        _nexrad.SetNearestSite(_myLatitude, _myLongitude, newProduct, False)
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.Enabled = True
                        Me.VelocityButton.Enabled = True
                    Case "SINGLE"
                        _nexrad.SetWmsSingleSite(My.Settings.wxNexRadSite, newProduct, Nothing, Nothing)
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.Enabled = True
                        Me.VelocityButton.Enabled = True
                    ' In CONUS mode the site menu and both product buttons are disabled.
                    ' Reflectivity is shown highlighted whatever the product setting, overriding
                    ' the colours set just above.
                    Case "CONUS"
                        _nexrad.SetWmsConus(newProduct)
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.BackColor = Color.LightSkyBlue
                        Me.VelocityButton.BackColor = SystemColors.Control
                        Me.ReflectivityButton.Enabled = False
                        Me.VelocityButton.Enabled = False
                        Me.Label6.Text = "CONUS Mosaic 5 min. Refresh"
                End Select
            Else
                ' Any product other than "Reflectivity" gives "N0S". Only this velocity branch
                ' enables the buttons before the mode switch.
                If My.Settings.wxNexRadProduct = "Reflectivity" Then
                    newProduct = "N0B"
                    Me.ReflectivityButton.BackColor = Color.LightSkyBlue
                    Me.VelocityButton.BackColor = SystemColors.Control
                Else
                    newProduct = "N0S"
                    Me.ReflectivityButton.Enabled = True
                    Me.VelocityButton.Enabled = True
                    Me.ReflectivityButton.BackColor = SystemColors.Control
                    Me.VelocityButton.BackColor = Color.LightSkyBlue
                End If

                Select Case My.Settings.wxNexRadMode
                    Case "CLOSEST"
                        _nexrad.SetNearestSite(_myLatitude, _myLongitude, newProduct, True)
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.Enabled = True
                        Me.VelocityButton.Enabled = True
                        Me.Label6.Text = "Fixed 5 min. Refresh"
                    Case "SINGLE"
                        _nexrad.SetSingleSite(My.Settings.wxNexRadSite, newProduct, 0, 0)
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.Enabled = True
                        Me.VelocityButton.Enabled = True
                        Me.Label6.Text = "Fixed 5 min. Refresh"
                    Case "CONUS"
                        ' Unlike the NWS CONUS call, SetConus takes no product, so newProduct is
                        ' unused in this case.
                        _nexrad.SetConus()
                        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
                        Me.Panel2.Visible = True
                        Me.ReflectivityButton.BackColor = Color.LightSkyBlue
                        Me.VelocityButton.BackColor = SystemColors.Control
                        Me.ReflectivityButton.Enabled = False
                        Me.VelocityButton.Enabled = False
                        Me.Label6.Text = "CONUS Mosaic 5 min. Refresh"
                End Select

            End If
            ' Legend and offline threshold are set before Enable so the first refresh sees them.
            _nexrad.ShowLegend = My.Settings.wxNexRadShowLegend
            _nexrad.OfflineThresholdMinutes = My.Settings.wxNexRadOfflineThresholdMinutes
            _nexrad.Enable()
            ' The status label is filled right after Enable from the manager's LastRefresh and
            ' NextRefreshDue values.
            ToolStripStatusLabel11.Text = FormatNexRadLabel(_nexrad.LastRefresh, _nexrad.NextRefreshDue)

            ' The reported flags are cleared on each enable so failure and outage reporting starts
            ' fresh for the new manager.
            _nexradEnabled = True
            _isNexRadRefreshFailureReported = False
            _isNexRadDataOutageReported = False
            ' Handlers are attached after Enable. This list must stay in step with the
            ' RemoveHandler list in the Else branch, or a handler is left attached to the manager
            ' being disposed.
            AddHandler _nexrad.ScanRateChanged, AddressOf NexRad_ScanRateChanged
            AddHandler _nexrad.RadarOffline, AddressOf OnRadarOffline
            AddHandler _nexrad.RefreshFailed, AddressOf OnNexRadRefreshFailed
            AddHandler _nexrad.DataUnavailable, AddressOf OnNexRadDataUnavailable
            AddHandler _nexrad.DataRestored, AddressOf OnNexRadDataRestored
            AddHandler _nexrad.RefreshCompleted, AddressOf OnNexRadRefreshed
            AddHandler _nexrad.SiteSelected, AddressOf OnRadarSiteSelected
            AddHandler _nexrad.SiteSelectionCancelled, AddressOf OnRadarSiteSelectionCancelled
            AddHandler _nexrad.CanAnimateChanged, AddressOf OnNexRadCanAnimateChanged
            ' The Animate button starts disabled and unhighlighted on every enable.
            Me.AnimateRadarButton.Enabled = False
            Me.AnimateRadarButton.BackColor = SystemColors.Control

        Else

            ' This branch relies on _nexrad being non-Nothing, which holds because _nexradEnabled
            ' becomes True only after the manager is built.
            functions.Log("Disabled " & "NexRad Weather Radar, source: " & My.Settings.wxNexRadSource & ", mode: " & My.Settings.wxNexRadMode & ", site: " & My.Settings.wxNexRadSite)

            RemoveHandler _nexrad.ScanRateChanged, AddressOf NexRad_ScanRateChanged
            RemoveHandler _nexrad.RadarOffline, AddressOf OnRadarOffline
            RemoveHandler _nexrad.RefreshFailed, AddressOf OnNexRadRefreshFailed
            RemoveHandler _nexrad.DataUnavailable, AddressOf OnNexRadDataUnavailable
            RemoveHandler _nexrad.DataRestored, AddressOf OnNexRadDataRestored
            RemoveHandler _nexrad.RefreshCompleted, AddressOf OnNexRadRefreshed
            RemoveHandler _nexrad.SiteSelected, AddressOf OnRadarSiteSelected
            RemoveHandler _nexrad.SiteSelectionCancelled, AddressOf OnRadarSiteSelectionCancelled
            RemoveHandler _nexrad.CanAnimateChanged, AddressOf OnNexRadCanAnimateChanged

            ShowWeatherRadarToolStripMenuItem.Checked = False
            SelectWeatherRadarSiteToolStripMenuItem.Enabled = False

            ' Order is detach, Disable, Dispose, then clear. Setting _nexradEnabled False means
            ' the next click builds a fresh manager.
            _nexrad.Disable()
            _nexrad.Dispose()
            _nexrad = Nothing
            _nexradEnabled = False

            ToolStripStatusLabel11.Text = "NexRad: Off"
            Me.Panel2.Visible = False
            ' Both product buttons are made visible again but keep whatever Enabled state the last
            ' mode left them in.
            Me.ReflectivityButton.Visible = True
            Me.VelocityButton.Visible = True
            Me.AnimateRadarButton.Enabled = False
            Me.AnimateRadarButton.BackColor = SystemColors.Control
            Me.Label6.Text = "-"
        End If
    End Sub


    ''' <summary>
    ''' Same toggle pattern as the radar, keyed on _weatherwarningsEnabled.
    ''' </summary>
    Private Sub ShowWeatherWarningsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWeatherWarningsToolStripMenuItem.Click
        If Not UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) Then
            MessageBox.Show("Weather warnings are currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        If Not _weatherwarningsEnabled Then

            functions.Log("Enabled " & "Weather Warnings Overlay")

            ShowWeatherWarningsToolStripMenuItem.Checked = True

            _warnings = New WeatherWarnings.WeatherWarningOverlayManager(MapControl1, "weather_warnings")
            _warnings.BorderOpacity = My.Settings.wxWarningOutlineOpacity
            _warnings.LineWidth = My.Settings.wxWarningOutlineWidth
            _warnings.FillOpacity = My.Settings.wxWarningFillInOpacity
            _warnings.ShowLabels = My.Settings.wxWarningShowLabels
            ' The visible types are built by OR-ing one flag per enabled setting. For example,
            ' only warnings and watches on gives Warnings Or Watches, and none on leaves None.
            Dim initWarnFilter As WarningTypeFilter = WarningTypeFilter.None
            If My.Settings.wxWarningShowWarnings Then initWarnFilter = initWarnFilter Or WarningTypeFilter.Warnings
            If My.Settings.wxWarningShowWatches Then initWarnFilter = initWarnFilter Or WarningTypeFilter.Watches
            If My.Settings.wxWarningShowAdvisories Then initWarnFilter = initWarnFilter Or WarningTypeFilter.Advisories
            If My.Settings.wxWarningShowRedFlag Then initWarnFilter = initWarnFilter Or WarningTypeFilter.FireWeather
            If My.Settings.wxWarningShowOther Then initWarnFilter = initWarnFilter Or WarningTypeFilter.Other
            _warnings.VisibleTypes = initWarnFilter

            _warnings.Enable()

            _weatherwarningsEnabled = True
            _isWarningsRefreshFailureReported = False
            AddHandler _warnings.RefreshFailed, AddressOf OnWarningsRefreshFailed
            AddHandler _warnings.RefreshCompleted, AddressOf OnWarningsRefreshed
            AddHandler _warnings.WarningClicked, AddressOf OnWarningClicked
            ' The list window is optional and is given both the manager and the map control.
            If My.Settings.wxWarningsShowList Then
                _warningListForm = New WeatherWarningsListForm(_warnings, MapControl1)
                _warningListForm.Show(Me)
            End If

        Else

            functions.Log("Disabled " & "Weather Warnings Overlay")

            RemoveHandler _warnings.RefreshFailed, AddressOf OnWarningsRefreshFailed
            RemoveHandler _warnings.RefreshCompleted, AddressOf OnWarningsRefreshed
            RemoveHandler _warnings.WarningClicked, AddressOf OnWarningClicked
            ' Closed only if it still exists and hasn't been disposed, since the user may already
            ' have closed it.
            If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
                _warningListForm.Close()
            End If
            _warningListForm = Nothing

            ShowWeatherWarningsToolStripMenuItem.Checked = False

            ' The alert border is cleared while _warnings is still alive, before Disable and
            ' Dispose, and its flag is reset with it.
            If _alertedInsideWarningArea Then
                _warnings.ClearAlertBorder()
                _alertedInsideWarningArea = False
            End If

            _warnings.Disable()
            _warnings.Dispose()
            _warnings = Nothing

            _weatherwarningsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Same toggle pattern again, keyed on _wildfireoverlayEnabled.
    ''' </summary>
    Private Sub ShowWildfireOverlayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWildfireOverlayToolStripMenuItem.Click
        If Not UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) Then
            MessageBox.Show("Wildfire Overlay is currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        If Not _wildfireoverlayEnabled Then

            functions.Log("Enabled " & "Wildfire Overlay")

            ShowWildfireOverlayToolStripMenuItem.Checked = True

            _wildfire = New WildfireOverlay.WildfireOverlayManager(MapControl1, "wildfire_perimeters")
            _wildfire.BorderOpacity = My.Settings.fireOutlineOpacity
            _wildfire.LineWidth = My.Settings.fireOutlineWidth
            _wildfire.FillOpacity = My.Settings.fireFillInOpacity
            Dim initCatFilter As FireCategoryFilter = FireCategoryFilter.None
            ' Each setting enables two categories. For example, only fireShowPrescribed on gives
            ' Prescribed Or Other, and only fireShowWildfires on gives Wildfires Or Complexes.
            If My.Settings.fireShowWildfires Then initCatFilter = initCatFilter Or FireCategoryFilter.Wildfires Or FireCategoryFilter.Complexes
            If My.Settings.fireShowPrescribed Then initCatFilter = initCatFilter Or FireCategoryFilter.Prescribed Or FireCategoryFilter.Other
            _wildfire.VisibleCategories = initCatFilter
            _wildfire.ShowActiveFiresOnly = My.Settings.fireShowActiveFiresOnly
            _wildfire.ShowLabels = My.Settings.fireShowLabels
            _wildfire.Enable()

            _wildfireoverlayEnabled = True
            _isWildfireRefreshFailureReported = False
            AddHandler _wildfire.RefreshFailed, AddressOf OnWildfireRefreshFailed
            AddHandler _wildfire.RefreshCompleted, AddressOf OnWildfireRefreshed
            AddHandler _wildfire.FireLabelClicked, AddressOf OnFireLabelClicked

        Else

            functions.Log("Disabled " & "Wildfire Overlay")
            ShowWildfireOverlayToolStripMenuItem.Checked = False

            ' Handlers are detached before Disable and Dispose, mirroring the three AddHandler
            ' calls in the enable branch.
            RemoveHandler _wildfire.RefreshFailed, AddressOf OnWildfireRefreshFailed
            RemoveHandler _wildfire.RefreshCompleted, AddressOf OnWildfireRefreshed
            RemoveHandler _wildfire.FireLabelClicked, AddressOf OnFireLabelClicked

            _wildfire.Disable()
            _wildfire.Dispose()
            _wildfire = Nothing

            _wildfireoverlayEnabled = False
        End If

    End Sub


    ''' <summary>
    ''' Does nothing when no radar manager exists. On the NWS source it always passes a per-site
    ''' product name, never a CONUS one.
    ''' </summary>
    Private Sub SelectWeatherRadarSiteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectWeatherRadarSiteToolStripMenuItem.Click
        Dim mode As String

        functions.Log("Selected " & "Weather Radar Site")

        If _nexrad IsNot Nothing Then

            If My.Settings.wxNexRadSource = "NWS" Then

                'Set node
                If My.Settings.wxNexRadProduct = "Reflectivity" Then
                    mode = "sr_bref"
                Else
                    mode = "sr_bvel"
                End If

                ' The False and True flags passed to EnableSiteSelection match the values used
                ' with SetNearestSite for the same source.
                _nexrad.EnableSiteSelection(mode, False)

            Else
                If My.Settings.wxNexRadProduct = "Reflectivity" Then
                    mode = "N0B"
                Else
                    mode = "N0S"
                End If
                _nexrad.EnableSiteSelection(mode, True)
            End If

        End If

    End Sub

    Private Sub MapControl1_Click(sender As Object, e As EventArgs) Handles MapControl1.Click

    End Sub

    Private Sub MapControl1_DoubleClick(sender As Object, e As EventArgs) Handles MapControl1.DoubleClick

    End Sub
End Class
