#Region "Imports"
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Media
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.AccessControl
Imports System.Web.Script.Serialization
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports PinPoint.WildfireOverlay
Imports PinPoint.WeatherWarnings
Imports PinPoint.Noaa
Imports PinPoint.NexRad

#End Region

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

#Region "ADS-B"

    ''' <summary>
    ''' Passes the aircraft and the requested action from the ADS-B list straight to
    ''' ApplyAircraftAction, so actions picked in the list and on the map go through the same code.
    ''' </summary>
    Private Sub OnAdsbListActionRequested(aircraft As AdsbAircraft, action As AdsbAircraftAction)
        ApplyAircraftAction(aircraft, action)
    End Sub

    ''' <summary>
    ''' Forgetting an aircraft clears both its pinned and its muted state for the given hex code, so
    ''' it goes back to being treated like any other aircraft.
    ''' </summary>
    Private Sub OnAdsbListForgetRequested(hex As String)
        _adsbLists.SetPinned(hex, String.Empty, False)
        _adsbLists.SetMuted(hex, String.Empty, False)
    End Sub

#End Region

#Region "NexRad Weather Radar"
    ''' <summary>
    ''' Toggles the NexRad overlay on the _nexradEnabled flag. Turning it on builds a fresh
    ''' NexRadOverlayManager, picks a product code from the source (NWS or Iowa Mesonet), mode and
    ''' product settings, starts the chosen site mode and subscribes to the manager's events.
    ''' Turning it off unsubscribes, disposes the manager and resets the radar panel. Outside the US
    ''' check, neither branch runs, so nothing is created or torn down.
    ''' </summary>
    Private Sub ShowWeatherRadarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWeatherRadarToolStripMenuItem.Click
        ' Starts empty and is always assigned by one of the source and product branches below
        ' before any site mode uses it.
        Dim product As String = ""

        ' Uses the stored home position. The same check guards the warnings and wildfire toggles.
        If UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) = True Then
            If _nexradEnabled = False Then
                functions.Log("Enabled NexRad Weather Radar, source: " & My.Settings.wxNexRadSource &
                              ", mode: " & My.Settings.wxNexRadMode & ", site: " & My.Settings.wxNexRadSite)

                ShowWeatherRadarToolStripMenuItem.Checked = True
                ' A new manager is created on every enable, because the disable branch disposes
                ' the old one and sets the field to Nothing.
                _nexrad = New NexRadOverlayManager(MapControl1)
                _nexrad.SetOpacity(My.Settings.wxNexRadOpacity)
                ' Animation frame settings
                _nexrad.AnimationFrameCount = My.Settings.wxAnimationFrames
                _nexrad.AnimationFrameIntervalMs = My.Settings.wxAnimationInterval

                ' Any source other than "NWS" takes the Iowa Mesonet branch, so an unexpected
                ' setting value falls through to that source.
                If My.Settings.wxNexRadSource = "NWS" Then

                    ' In the CONUS mode there are only two options with NEXRAD level 3 data across the USA.
                    If My.Settings.wxNexRadMode <> "CONUS" Then
                        ' Outside CONUS mode, "Reflectivity" maps to sr_bref and any other product
                        ' value maps to sr_bvel. The button colours mark whichever product is
                        ' active.
                        If My.Settings.wxNexRadProduct = "Reflectivity" Then
                            ' Reflectivity
                            product = "sr_bref"
                            ReflectivityButton.BackColor = Color.LightSkyBlue
                            VelocityButton.BackColor = SystemColors.Control
                        Else
                            ' 0.5 degree tilt velocity
                            product = "sr_bvel"
                            ReflectivityButton.BackColor = SystemColors.Control
                            VelocityButton.BackColor = Color.LightSkyBlue
                        End If
                    Else
                        ' In CONUS mode the choice is between bref_qcd and cref_qcd. The CONUS
                        ' case below then highlights the Reflectivity button and disables both
                        ' buttons whatever was chosen here.
                        If My.Settings.wxNexRadProduct = "Reflectivity" Then
                            ' CONUS Reflectivity
                            product = "bref_qcd"
                            ReflectivityButton.BackColor = Color.LightSkyBlue
                            VelocityButton.BackColor = SystemColors.Control
                        Else
                            ' CONUS cref_qcd
                            product = "cref_qcd"
                            ReflectivityButton.BackColor = SystemColors.Control
                            VelocityButton.BackColor = Color.LightSkyBlue
                        End If
                    End If

                    ' Each mode sets the radar layer and the UI that fits it. Only the site-based
                    ' modes enable the right-click site selector and the product buttons, because
                    ' a mosaic has no single site to change.
                    Select Case My.Settings.wxNexRadMode

                        Case "CLOSEST"
                            ' Automatic nearest site mode
                            _nexrad.SetNearestSite(_myLatitude, _myLongitude, product, False)
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                            Panel2.Visible = True
                            ReflectivityButton.Enabled = True
                            VelocityButton.Enabled = True

                        Case "SINGLE"
                            ' Single site mode
                            _nexrad.SetWmsSingleSite(My.Settings.wxNexRadSite, product, 0, 0)
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                            Panel2.Visible = True
                            ReflectivityButton.Enabled = True
                            VelocityButton.Enabled = True

                        Case "CONUS"
                            ' Fully connected continental USA mosaic mode
                            _nexrad.SetWmsConus(product)
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
                            Panel2.Visible = True
                            ReflectivityButton.BackColor = Color.LightSkyBlue
                            VelocityButton.BackColor = SystemColors.Control
                            ReflectivityButton.Enabled = False
                            VelocityButton.Enabled = False
                            Label6.Text = "CONUS Mosaic: every 2 min. scan"
                    End Select

                Else  ' Iowa_Mesonet 

                    ' Iowa Mesonet uses N0B for reflectivity and N0S for the velocity choice. With
                    ' source "Iowa_Mesonet" and product "Velocity", the code becomes N0S and the
                    ' Velocity button is highlighted.
                    If My.Settings.wxNexRadProduct = "Reflectivity" Then
                        ' Reflectivity
                        product = "N0B"
                        ReflectivityButton.BackColor = Color.LightSkyBlue
                        VelocityButton.BackColor = SystemColors.Control
                    Else
                        ' 0.5 degree tilt velocity
                        product = "N0S"
                        ReflectivityButton.Enabled = True
                        VelocityButton.Enabled = True
                        ReflectivityButton.BackColor = SystemColors.Control
                        VelocityButton.BackColor = Color.LightSkyBlue
                    End If

                    ' Same three modes as the NWS branch. Here the status label always reads a
                    ' fixed 5 minute refresh, and SetConus takes no product code.
                    Select Case My.Settings.wxNexRadMode

                        Case "CLOSEST"
                            ' Automatic nearest site mode
                            _nexrad.SetNearestSite(_myLatitude, _myLongitude, product, True)
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                            Panel2.Visible = True
                            ReflectivityButton.Enabled = True
                            VelocityButton.Enabled = True
                            Label6.Text = "Fixed 5 min. Refresh"

                        Case "SINGLE"
                            ' Single site mode
                            _nexrad.SetSingleSite(My.Settings.wxNexRadSite, product, 0, 0)
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = True
                            Panel2.Visible = True
                            ReflectivityButton.Enabled = True
                            VelocityButton.Enabled = True
                            Label6.Text = "Fixed 5 min. Refresh"

                        Case "CONUS"
                            ' Fully connected continental USA mosaic mode
                            _nexrad.SetConus()
                            SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
                            Panel2.Visible = True
                            ReflectivityButton.BackColor = Color.LightSkyBlue
                            VelocityButton.BackColor = SystemColors.Control
                            ReflectivityButton.Enabled = False
                            VelocityButton.Enabled = False
                            Label6.Text = "CONUS Mosaic 5 min. Refresh"
                    End Select
                End If

                ' Legend and offline threshold are set after the site mode and before Enable, so
                ' the manager has all its settings when it starts.
                _nexrad.ShowLegend = My.Settings.wxNexRadShowLegend
                _nexrad.OfflineThresholdMinutes = My.Settings.wxNexRadOfflineThresholdMinutes
                _nexrad.Enable()
                ' Ensure that ADS-B labels and markers are in front as enabing nexrad may hide them on top of radar tiles.
                If _adsb IsNot Nothing Then
                    _adsb.BringScreenItemsToFront()
                End If
                ' The status text is built from the manager's refresh times right after Enable.
                ToolStripStatusLabel11.Text = FormatNexRadLabel(_nexrad.LastRefresh, _nexrad.NextRefreshDue)
                _nexradEnabled = True
                ' Resets the once-only report flags, so the first failure or outage in this
                ' session is reported again.
                _isNexRadRefreshFailureReported = False
                _isNexRadDataOutageReported = False
                ' These nine handlers must match the RemoveHandler list in the disable branch one
                ' for one. A handler left attached would keep the form referenced from a disposed
                ' manager.
                AddHandler _nexrad.ScanRateChanged, AddressOf NexRad_ScanRateChanged
                AddHandler _nexrad.RadarOffline, AddressOf OnRadarOffline
                AddHandler _nexrad.RefreshFailed, AddressOf OnNexRadRefreshFailed
                AddHandler _nexrad.DataUnavailable, AddressOf OnNexRadDataUnavailable
                AddHandler _nexrad.DataRestored, AddressOf OnNexRadDataRestored
                AddHandler _nexrad.RefreshCompleted, AddressOf OnNexRadRefreshed
                AddHandler _nexrad.SiteSelected, AddressOf OnRadarSiteSelected
                AddHandler _nexrad.SiteSelectionCancelled, AddressOf OnRadarSiteSelectionCancelled
                AddHandler _nexrad.CanAnimateChanged, AddressOf OnNexRadCanAnimateChanged
                ' The animate button starts disabled. It is left to the CanAnimateChanged handler.
                AnimateRadarButton.Enabled = False
                AnimateRadarButton.BackColor = SystemColors.Control
            Else
                functions.Log("Disabled NexRad Weather Radar, source: " & My.Settings.wxNexRadSource &
              ", mode: " & My.Settings.wxNexRadMode & ", site: " & My.Settings.wxNexRadSite)
                ' Handlers are detached before Disable and Dispose, so any event raised during
                ' teardown does not reach the form after the manager is gone.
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
                SelectWeatherRadarSiteToolStripMenuItem.Enabled = False  ' Disable the radar site selection option in the right-click menu.
                ' Disable runs before Dispose, and the field is then cleared so the next click
                ' takes the enable path and builds a new manager.
                _nexrad.Disable()
                _nexrad.Dispose()
                _nexrad = Nothing
                _nexradEnabled = False
                ToolStripStatusLabel11.Text = "NexRad: Off"
                Panel2.Visible = False
                ' The product buttons are left visible for the next enable, while their containing
                ' panel is hidden.
                ReflectivityButton.Visible = True
                VelocityButton.Visible = True
                AnimateRadarButton.Enabled = False
                AnimateRadarButton.BackColor = SystemColors.Control
                Label6.Text = "-"
            End If
        Else
            ' Exit Sub leaves the radar state untouched, whether it was on or off.
            MessageBox.Show("NexRad Weather Radar is currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub

#End Region

#Region "Weather Warnings"

    ''' <summary>
    ''' Toggles the weather warnings overlay on _weatherwarningsEnabled. Turning it on creates a
    ''' WeatherWarningOverlayManager on the "weather_warnings" layer, applies the style and
    ''' type-filter settings, subscribes to its events and can open the warnings list window.
    ''' Turning it off closes the list, clears any alert border and disposes the manager.
    ''' </summary>
    Private Sub ShowWeatherWarningsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWeatherWarningsToolStripMenuItem.Click

        If UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) = True Then
            If _weatherwarningsEnabled = False Then
                functions.Log("Enabled Weather Warnings Overlay")
                ShowWeatherWarningsToolStripMenuItem.Checked = True

                _warnings = New WeatherWarningOverlayManager(MapControl1, "weather_warnings")
                _warnings.BorderOpacity = My.Settings.wxWarningOutlineOpacity
                _warnings.LineWidth = My.Settings.wxWarningOutlineWidth
                _warnings.FillOpacity = My.Settings.wxWarningFillInOpacity
                _warnings.ShowLabels = My.Settings.wxWarningShowLabels

                ' Build the type filter from the checked menu items (default: warnings only).
                Dim types As WarningTypeFilter = WarningTypeFilter.None
                ' Each ticked setting ORs one flag into the filter. With warnings and red-flag
                ' ticked, types becomes Warnings Or FireWeather. With nothing ticked it stays
                ' None.
                If My.Settings.wxWarningShowWarnings Then
                    types = types Or WarningTypeFilter.Warnings
                End If
                If My.Settings.wxWarningShowWatches Then
                    types = types Or WarningTypeFilter.Watches
                End If
                If My.Settings.wxWarningShowAdvisories Then
                    types = types Or WarningTypeFilter.Advisories
                End If
                If My.Settings.wxWarningShowRedFlag Then
                    types = types Or WarningTypeFilter.FireWeather
                End If
                If My.Settings.wxWarningShowOther Then
                    types = types Or WarningTypeFilter.Other
                End If
                ' The filter is assigned in a single step after all flags are combined, before
                ' Enable.
                _warnings.VisibleTypes = types

                _warnings.Enable()
                _weatherwarningsEnabled = True
                _isWarningsRefreshFailureReported = False
                AddHandler _warnings.RefreshFailed, AddressOf OnWarningsRefreshFailed
                AddHandler _warnings.RefreshCompleted, AddressOf OnWarningsRefreshed
                AddHandler _warnings.WarningClicked, AddressOf OnWarningClicked

                ' The list window gets the same manager and map, and Show(Me) makes it owned by
                ' the main form.
                If My.Settings.wxWarningsShowList Then
                    _warningListForm = New WeatherWarningsListForm(_warnings, MapControl1)
                    _warningListForm.Show(Me)
                End If
            Else
                functions.Log("Disabled Weather Warnings Overlay")
                ' Handlers are detached before the list form and the manager are torn down,
                ' mirroring the three AddHandler calls.
                RemoveHandler _warnings.RefreshFailed, AddressOf OnWarningsRefreshFailed
                RemoveHandler _warnings.RefreshCompleted, AddressOf OnWarningsRefreshed
                RemoveHandler _warnings.WarningClicked, AddressOf OnWarningClicked
                ' The user may already have closed the list window, so Close is only called on a
                ' form that is not disposed. The field is cleared either way.
                If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
                    _warningListForm.Close()
                End If
                _warningListForm = Nothing
                ShowWeatherWarningsToolStripMenuItem.Checked = False
                ' The border is cleared through the manager, so this must run before _warnings is
                ' disposed and set to Nothing below.
                If _alertedInsideWarningArea = True Then
                    ' Ensure the map border is not colored when the warnings overlay is disabled when inside active warning area.
                    _warnings.ClearAlertBorder()
                    _alertedInsideWarningArea = False
                End If
                _warnings.Disable()
                _warnings.Dispose()
                _warnings = Nothing
                _weatherwarningsEnabled = False
            End If
        Else
            MessageBox.Show("Weather warnings are currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub

#End Region

#Region "Wildfire Overlay"
    ''' <summary>
    ''' Toggles the wildfire perimeter overlay on _wildfireoverlayEnabled. It follows the same
    ''' create, configure, enable and subscribe sequence as the warnings overlay, using the
    ''' "wildfire_perimeters" layer, and runs the reverse order to turn it off.
    ''' </summary>
    Private Sub ShowWildfireOverlayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowWildfireOverlayToolStripMenuItem.Click

        If UsLocationHelper.IsInUnitedStates(_myLatitude, _myLongitude) = True Then
            If _wildfireoverlayEnabled = False Then
                functions.Log("Enabled Wildfire Overlay")
                ShowWildfireOverlayToolStripMenuItem.Checked = True

                _wildfire = New WildfireOverlayManager(MapControl1, "wildfire_perimeters")
                _wildfire.BorderOpacity = My.Settings.fireOutlineOpacity
                _wildfire.LineWidth = My.Settings.fireOutlineWidth
                _wildfire.FillOpacity = My.Settings.fireFillInOpacity

                ' Build the category filter from the boolean settings (default: wildfires only).
                Dim cats As FireCategoryFilter = FireCategoryFilter.None
                ' Each setting turns on two categories at once. fireShowWildfires adds Wildfires
                ' and Complexes, and fireShowPrescribed adds Prescribed and Other. With only
                ' prescribed ticked, cats is Prescribed Or Other.
                If My.Settings.fireShowWildfires Then
                    cats = cats Or FireCategoryFilter.Wildfires Or FireCategoryFilter.Complexes
                End If
                If My.Settings.fireShowPrescribed Then
                    cats = cats Or FireCategoryFilter.Prescribed Or FireCategoryFilter.Other
                End If
                _wildfire.VisibleCategories = cats

                ' Active-only and label options are set before Enable, like the category filter.
                _wildfire.ShowActiveFiresOnly = My.Settings.fireShowActiveFiresOnly
                _wildfire.ShowLabels = My.Settings.fireShowLabels
                _wildfire.Enable()
                _wildfireoverlayEnabled = True
                _isWildfireRefreshFailureReported = False
                AddHandler _wildfire.RefreshFailed, AddressOf OnWildfireRefreshFailed
                AddHandler _wildfire.RefreshCompleted, AddressOf OnWildfireRefreshed
                AddHandler _wildfire.FireLabelClicked, AddressOf OnFireLabelClicked
            Else
                functions.Log("Disabled Wildfire Overlay")
                ShowWildfireOverlayToolStripMenuItem.Checked = False
                ' Handlers are detached before Disable and Dispose so no fire event reaches the
                ' form after teardown.
                RemoveHandler _wildfire.RefreshFailed, AddressOf OnWildfireRefreshFailed
                RemoveHandler _wildfire.RefreshCompleted, AddressOf OnWildfireRefreshed
                RemoveHandler _wildfire.FireLabelClicked, AddressOf OnFireLabelClicked
                _wildfire.Disable()
                _wildfire.Dispose()
                _wildfire = Nothing
                _wildfireoverlayEnabled = False
            End If
        Else
            MessageBox.Show("Wildfire Overlay is currently only available in or near the USA.", "Location check", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub

#End Region

#Region "ISS & satellite pass times"

    ''' <summary>
    ''' Turns the ISS (and satellite) map display on or off.
    ''' </summary>
    Private Sub ShowIssToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowIssToolStripMenuItem.Click

        ' The element service is created and started first because both the ISS manager and the
        ' satellite overlay are built on it. Any exception during enable is logged, reported and
        ' followed by StopIss, which clears whatever was partly built.
        Try
            ' _iss being Nothing is the on/off state. Every other ISS method tests this same
            ' field.
            If _iss Is Nothing Then
                functions.Log("Enabled ISS overlay")

                _satElements = New SatelliteElementService()
                ' Only asks the element service for the amateur list when at least one satellite
                ' is selected in the options.
                _satElements.IsAmateurListWanted = SatelliteOverlayManager.ReadSelectedIds().Count > 0
                AddHandler _satElements.StatusMessage, AddressOf OnIssStatusMessage
                _satElements.Start()

                _iss = New IssOverlayManager(MapControl1, _satElements)
                ' The in-range test pulls the home position through this delegate each time, so it
                ' gets Nothing while the position is unknown.
                _iss.StationPositionProvider = AddressOf GetIssStationPosition
                AddHandler _iss.StatusMessage, AddressOf OnIssStatusMessage
                AddHandler _iss.RangeChanged, AddressOf OnIssRangeChanged
                _iss.Enable()

                ' Creates the satellite overlay only if satellites are selected. This must follow
                ' the creation of _satElements, because UpdateSatelliteOverlay does nothing
                ' without it.
                UpdateSatelliteOverlay()

                ShowIssToolStripMenuItem.Checked = True
                UpdateIssStatusLabel()
            Else
                functions.Log("Disabled ISS overlay")
                StopIss()
            End If
        Catch ex As Exception
            functions.Log("!!ShowIssToolStripMenuItem_Click: " & ex.Message)
            EventsList.Write("The International Space Station could not be switched: " & ex.Message, EventSeverity.Warning)
            StopIss()
        End Try

    End Sub

    ''' <summary>
    ''' Stops the ISS updater, detaches events, disposes everything and resets the ISS state.
    ''' </summary>
    Private Sub StopIss()

        ' Teardown goes in reverse order of dependency: the satellite overlay and the ISS manager
        ' are disposed before the element service they were built with. Each step is null-checked,
        ' so StopIss also works after a partly failed enable.
        Try
            If _satellites IsNot Nothing Then
                RemoveHandler _satellites.StatusMessage, AddressOf OnIssStatusMessage
                _satellites.Dispose()
                _satellites = Nothing
            End If

            If _iss IsNot Nothing Then
                RemoveHandler _iss.StatusMessage, AddressOf OnIssStatusMessage
                RemoveHandler _iss.RangeChanged, AddressOf OnIssRangeChanged
                _iss.Dispose()
                _iss = Nothing
            End If

            If _satElements IsNot Nothing Then
                RemoveHandler _satElements.StatusMessage, AddressOf OnIssStatusMessage
                _satElements.Dispose()
                _satElements = Nothing
            End If
        Catch ex As Exception
            ' If a Dispose throws, all three fields are still cleared, so the next click starts a
            ' clean enable.
            functions.Log("!!StopIss: " & ex.Message)
            _iss = Nothing
            _satellites = Nothing
            _satElements = Nothing
        End Try

        ' Runs whether or not teardown threw, so the menu tick and status label always show Off.
        ShowIssToolStripMenuItem.Checked = False
        UpdateIssStatusLabel()

    End Sub

    ''' <summary>
    ''' Clicking the status label toggles the ISS display (same as the menu).
    ''' </summary>
    Private Sub IssStatusLabel_Click(sender As Object, e As EventArgs) Handles IssStatusLabel.Click
        ' Reuses the menu handler, so the label and the menu always toggle through the same code.
        ShowIssToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Refreshes the "ISS &amp; satellites: On/Off" status label.
    ''' </summary>
    Private Sub UpdateIssStatusLabel()

        ' The checks run in order: off, then failing, then in range. A failing ISS shows the
        ' warning colour even when it is in range.
        If _iss Is Nothing Then
            ' A doubled ampersand shows a single "&" in tool strip text.
            IssStatusLabel.Text = "ISS && Satellites: Off"
            IssStatusLabel.ForeColor = SystemColors.ControlText
            IssStatusLabel.ToolTipText = "The International Space Station (and any satellites you ticked) are not shown on the map. Click to show them. Choose what is shown in Tools > Options > ISS & Satellites."
        ElseIf _iss.IsFailing Then
            IssStatusLabel.Text = "ISS && Satellites: On"
            IssStatusLabel.ForeColor = Color.Firebrick
            IssStatusLabel.ToolTipText = "The ISS is on, but its position cannot be fetched right now. PinPoint keeps trying automatically. Click to turn it off. Choose what is shown in Tools > Options > ISS & Satellites."
        ElseIf _iss.IsInRange = True Then
            IssStatusLabel.Text = "ISS && Satellites: On (ISS in range)"
            IssStatusLabel.ForeColor = Color.ForestGreen
            IssStatusLabel.ToolTipText = "The ISS is above your horizon, so you may be able to reach its APRS digipeater RS0ISS on 145.825 MHz. Click to turn the ISS off. Choose what is shown in Tools > Options > ISS & Satellites."
        Else
            IssStatusLabel.Text = "ISS && Satellites: On"
            IssStatusLabel.ForeColor = SystemColors.ControlText
            IssStatusLabel.ToolTipText = "The International Space Station (and any satellites you ticked) are shown on the map. Click to turn them off. Choose what is shown in Tools > Options > ISS & Satellites."
        End If

    End Sub

    ''' <summary>
    ''' Shows any corrupt/restored settings-file notes as warning events.
    ''' </summary>
    Private Sub ReportSavedDataProblems()

        Try
            ' Each notice becomes its own warning event. A failure here is only logged and does
            ' not stop startup.
            For Each notice As String In SafeFile.TakeNotices()
                EventsList.Write(notice, EventSeverity.Warning)
            Next
        Catch ex As Exception
            functions.Log("!!ReportSavedDataProblems: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Warns the operator (and seeds the confirmation clock) when the ISS digipeated one of
    ''' our own packets.
    ''' </summary>
    Private Sub CheckIssRepeatedMyPacket(senderCallsign As String, path As String, payload As String, rawPacket As String, source As dataSource)

        Try
            ' The decision is left to IssDigipeatDetector, which gets the sender, the operator's
            ' own callsign, the path, the payload and the current UTC time. When it says no,
            ' nothing is played or written.
            If Not IssDigipeatDetector.ShouldAlert(senderCallsign, My.Settings.aprsMyCallsign, path, payload, DateTime.UtcNow) Then
                Return
            End If

            play(My.Settings.soundNewRX, False)

            ' Only APRS-IS is named as such. Any other data source is reported as RF.
            Dim via As String = If(source = dataSource.APRSIS, "APRS-IS", "RF")
            ' Trim strips surrounding whitespace and line endings from the raw packet before it is
            ' shown.
            EventsList.Write("The ISS digipeated your packet (heard on " & via & "): " & rawPacket.Trim(), EventSeverity.Info)
        Catch ex As Exception
            functions.Log("!!CheckIssRepeatedMyPacket: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Switches the ISS on at startup when the operator asked for it.
    ''' </summary>
    Private Sub StartIssAtStartup()

        Try
            ' The _iss check matters because the click handler toggles: calling it while the ISS
            ' is already on would turn it off.
            If My.Settings.issStartAtStartup AndAlso _iss Is Nothing Then
                ShowIssToolStripMenuItem_Click(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            functions.Log("!!StartIssAtStartup: " & ex.Message)
            EventsList.Write("The International Space Station could not be turned on at startup: " & ex.Message, EventSeverity.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' Applies live-editable ISS options after the options dialog is closed.
    ''' </summary>
    Friend Sub ApplyIssSettings()
        ' The null-conditional call skips the ISS when it is off. UpdateSatelliteOverlay then
        ' makes its own check on _satElements.
        _iss?.ApplySettings()
        UpdateSatelliteOverlay()
    End Sub

    ''' <summary>
    ''' Keeps the satellite overlay in step with the selection in the options. The selector has
    ''' no live signal, so this is re-read when the options dialog is closed.
    ''' </summary>
    Private Sub UpdateSatelliteOverlay()

        Try
            ' With the ISS off there is no element service, so the satellite selection is ignored
            ' until the ISS is turned on.
            If _satElements Is Nothing Then
                Return
            End If

            ' Three outcomes follow. No selection disposes any existing overlay. A first selection
            ' creates and enables one. A changed selection on an existing overlay calls
            ' ApplySettings.
            Dim selectedIds As List(Of Integer) = SatelliteOverlayManager.ReadSelectedIds()
            ' Kept in step with the selection on every call, so the service stops or starts asking
            ' for the amateur list as satellites are unticked or ticked.
            _satElements.IsAmateurListWanted = selectedIds.Count > 0

            If selectedIds.Count = 0 Then
                If _satellites IsNot Nothing Then
                    RemoveHandler _satellites.StatusMessage, AddressOf OnIssStatusMessage
                    _satellites.Dispose()
                    _satellites = Nothing
                End If
            ElseIf _satellites Is Nothing Then
                ' Built on the same element service and home-position delegate as the ISS manager,
                ' and reports through the same status handler.
                _satellites = New SatelliteOverlayManager(MapControl1, _satElements)
                _satellites.StationPositionProvider = AddressOf GetIssStationPosition
                AddHandler _satellites.StatusMessage, AddressOf OnIssStatusMessage
                _satellites.Enable()
            Else
                ' The overlay re-reads the (newly ticked or unticked) selection on its next refresh.
                _satellites.ApplySettings()
            End If
        Catch ex As Exception
            functions.Log("!!UpdateSatelliteOverlay: " & ex.Message)
            EventsList.Write("The satellites could not be shown: " & ex.Message, EventSeverity.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' The home station position, or Nothing when it is unknown, for the in-range test.
    ''' </summary>
    Private Function GetIssStationPosition() As PointLatLng?

        ' Exactly 0,0 is treated as no position, so the in-range test is skipped rather than
        ' measured from that point.
        If _myLatitude = 0 AndAlso _myLongitude = 0 Then
            Return Nothing
        End If

        Return New PointLatLng(_myLatitude, _myLongitude)

    End Function

    ''' <summary>
    ''' Overlay status messages are already recorded in the overlay status log; this records
    ''' warnings (problems worth notifying about) in the operator events list too.
    ''' </summary>
    Private Sub OnIssStatusMessage(message As String, severity As EventSeverity)

        ' The label update and event write are queued through SafeBeginInvoke rather than run
        ' directly in the caller's context. Only Warning messages reach the events list, and every
        ' message refreshes the label.
        SafeBeginInvoke(Sub()
                            UpdateIssStatusLabel()
                            If severity = EventSeverity.Warning Then
                                EventsList.Write(message, EventSeverity.Warning)
                            End If
                        End Sub)

    End Sub

    ''' <summary>
    ''' Warns (and flags) when the ISS enters or leaves range of the home station.
    ''' </summary>
    Private Sub OnIssRangeChanged(isInRange As Boolean, distanceKm As Double)

        Try
            ' The label is refreshed before the notify setting is checked, so the in-range display
            ' stays correct even with notifications off.
            UpdateIssStatusLabel()
            If Not My.Settings.issNotifyInRange Then
                Return
            End If

            If isInRange Then
                ' Miles come from dividing kilometres by 1.609344, rounded to whole numbers by
                ' "N0". 800 km shows as "497 miles", and 1609.344 km as "1,000 miles" with the
                ' culture's group separator.
                Dim distanceText As String = If(_metric, distanceKm.ToString("N0") & " km", (distanceKm / 1.609344).ToString("N0") & " miles")
                EventsList.Write("The International Space Station is now in range of your station (" & distanceText & " from the point under it). Its APRS digipeater RS0ISS uses 145.825 MHz.", EventSeverity.Info)
            Else
                EventsList.Write("The International Space Station has moved out of range of your station.", EventSeverity.Info)
            End If
        Catch ex As Exception
            functions.Log("!!OnIssRangeChanged: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Radar site select"

    ''' <summary>
    ''' Re-enters site selection on the running radar with the same product mapping as the NWS and
    ''' Iowa site modes. The True flag marks Iowa Mesonet. It does nothing while the radar is off.
    ''' </summary>
    Private Sub SelectWeatherRadarSiteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectWeatherRadarSiteToolStripMenuItem.Click
        functions.Log("Selected Weather Radar Site")

        If _nexrad IsNot Nothing Then
            Dim product As String

            If My.Settings.wxNexRadSource = "NWS" Then
                ' Uses the site-level codes only. sr_bref or sr_bvel for NWS and N0B or N0S for
                ' Iowa Mesonet, never the CONUS codes.
                If My.Settings.wxNexRadProduct = "Reflectivity" Then
                    product = "sr_bref"
                Else
                    product = "sr_bvel"
                End If
                _nexrad.EnableSiteSelection(product, False)
            Else
                If My.Settings.wxNexRadProduct = "Reflectivity" Then
                    product = "N0B"
                Else
                    product = "N0S"
                End If
                _nexrad.EnableSiteSelection(product, True)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Wired to the map's Click event but takes no action. Overlay clicks reach the form through
    ''' the managers' own events.
    ''' </summary>
    Private Sub MapControl1_Click(sender As Object, e As EventArgs) Handles MapControl1.Click

    End Sub

    ''' <summary>
    ''' Wired to the map's DoubleClick event but takes no action.
    ''' </summary>
    Private Sub MapControl1_DoubleClick(sender As Object, e As EventArgs) Handles MapControl1.DoubleClick

    End Sub
End Class
