Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net.Http
Imports System.Data.OleDb
Imports System.Management
Imports System.Runtime.InteropServices

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "ADS-B"

    ''' <summary>
    ''' Human readable names for the ADS-B sources currently switched on in options. Used just to
    ''' keep folk informed about where the aircraft data comes from.
    ''' </summary>
    Private Shared Function GetAdsbSourceNames() As String
        ' Only the first switched-on source is named, because the options are checked as an
        ' If/ElseIf chain.
        Dim sourceNames As New List(Of String)()
        ' When the local source is switched on but its URL is blank, nothing is added and the
        ' other sources are not checked, so the result is "no source".
        If My.Settings.adsbUseLocal Then
            If Not String.IsNullOrWhiteSpace(My.Settings.adsbLocalBaseUrl) Then sourceNames.Add("PiAware")
        ElseIf My.Settings.adsbUseAdsbLol Then
            sourceNames.Add("adsb.lol")
        ElseIf My.Settings.adsbUseAdsbFi Then
            sourceNames.Add("adsb.fi")
        End If
        If sourceNames.Count <= 0 Then Return "no source"
        Return String.Join(", ", sourceNames)
    End Function

    ''' <summary>
    ''' The aircraft manager reports status messages from a background task, so make sure to put
    ''' them into the Events list on the correct thread.
    ''' </summary>
    Private Sub OnAdsbStatusMessage(message As String, severity As EventSeverity)
        ' The write is queued rather than run directly, so the background task does not wait on
        ' the GUI thread.
        SafeBeginInvoke(Sub() My.Forms.EventsList.Write(message, severity))
    End Sub

    ''' <summary>
    ''' Opens the detail popup for one aircraft on the map and applies whatever action is chosen
    ''' inside it. All of the details come from the snapshot taken for this aircraft at this scan,
    ''' so it does not fetch anything extra.
    ''' </summary>
    Private Sub ShowAircraftDetails(aircraft As AdsbAircraft)
        Try
            ' Uses the combined flags so the popup also knows whether the aircraft is being sent
            ' to APRS, which the overlay manager alone does not track.
            Dim flags As AdsbAircraftFlags = GetAdsbFlags(aircraft.Hex)
            Dim action As AdsbAircraftAction
            Using form As AdsbDetailForm = New AdsbDetailForm(aircraft, _metric, flags)
                form.ShowDialog(Me)
                action = form.RequestedAction
            End Using
            ' Runs after the Using block, so the popup is already closed and disposed when the
            ' action changes the map.
            ApplyAircraftAction(aircraft, action)
        Catch ex As Exception
            functions.Log("!!ShowAircraftDetails: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Carries out the action chosen in the detail popup. Called after the popup closes, so the map
    ''' does not flicker open and closed.
    ''' </summary>
    Private Sub ApplyAircraftAction(aircraft As AdsbAircraft, action As AdsbAircraftAction)
        ' Nothing to apply when aircraft are switched off or the popup was closed without a
        ' choice; the list is not refreshed in that case either.
        If _adsb Is Nothing OrElse action = AdsbAircraftAction.None Then Exit Sub
        ' Flags are read again from the manager, because they may have changed while the popup was
        ' open.
        Dim flags As AdsbAircraftFlags = _adsb.GetFlags(aircraft.Hex)
        Select Case action
            Case AdsbAircraftAction.ToggleTrack
                ' Each toggle passes the opposite of the current bit: when Tracked is clear, the
                ' AND gives None and True is passed to start tracking.
                _adsb.SetTracking(aircraft.Hex, (flags And AdsbAircraftFlags.Tracked) = AdsbAircraftFlags.None)
            Case AdsbAircraftAction.TogglePin
                _adsb.SetPinned(aircraft, (flags And AdsbAircraftFlags.Pinned) = AdsbAircraftFlags.None)
            Case AdsbAircraftAction.ToggleMute
                ' True when the aircraft was not muted before, which means this click mutes it.
                Dim nowMuted As Boolean = (flags And AdsbAircraftFlags.Muted) = AdsbAircraftFlags.None
                _adsb.SetMuted(aircraft, nowMuted)
                ' A muted aircraft also stops being relayed, with a reason that the relay can
                ' carry into its kill report.
                If nowMuted AndAlso _adsbAprs IsNot Nothing Then _adsbAprs.Remove(aircraft.Hex, "the aircraft was muted")
            Case AdsbAircraftAction.ToggleSendToAprs
                ToggleAircraftSentToAprs(aircraft)
        End Select
        ' Always refreshes, so the ticks in the list follow whatever changed.
        RefreshAdsbList()
    End Sub

    ''' <summary>
    ''' All of the flags that are set on this aircraft, including the ones we only know about
    ''' here (sent to APRS).
    ''' </summary>
    Private Function GetAdsbFlags(hex As String) As AdsbAircraftFlags
        Dim flags As AdsbAircraftFlags = If(_adsb IsNot Nothing, _adsb.GetFlags(hex), AdsbAircraftFlags.None)
        ' The SendingToAprs bit comes only from the relay service, so it is ORed onto the
        ' manager's flags here.
        If _adsbAprs IsNot Nothing AndAlso _adsbAprs.Contains(hex) Then flags = flags Or AdsbAircraftFlags.SendingToAprs
        Return flags
    End Function

    ''' <summary>
    ''' Switches an aircraft on, or off, for being sent on to APRS. Switching it on uses the
    ''' current relay settings straight away, switching it off stops the sending straight away.
    ''' </summary>
    Private Sub ToggleAircraftSentToAprs(aircraft As AdsbAircraft)
        If _adsbAprs Is Nothing Then Exit Sub
        ' Already selected, so this call switches sending off with no questions asked.
        If _adsbAprs.Contains(aircraft.Hex) Then
            _adsbAprs.Remove(aircraft.Hex, String.Empty)
            Exit Sub
        End If
        Dim relaySettings As AdsbAprsRelaySettings = AdsbAprsRelaySettings.FromMySettings()
        ' The latest settings are applied to the relay before the checks, so an aircraft added
        ' below is sent with them.
        _adsbAprs.ApplySettings(relaySettings)
        If Not relaySettings.IsAllowed Then
            ' Sending is switched off in the settings; the user may open the settings, but the
            ' aircraft is not added even if they switch it on there.
            Dim answer As DialogResult = MessageBox.Show(Me, "Sending aircraft to APRS is switched off. Open the settings now?", "Send to APRS", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = DialogResult.Yes Then ShowAdsbAprsSettingsDialog(Me)
            Exit Sub
        End If
        Dim channelNames As String = GetAdsbAprsChannelNames(relaySettings)
        ' String.Join of an empty destination list gives an empty string, so a length of zero
        ' means no channel at all.
        If channelNames.Length = 0 Then
            MessageBox.Show(Me, "There is no channel to send on. Connect a TNC, or choose the channels in the settings.", "Send to APRS", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Asks again only when the channel text differs from the last confirmed one, e.g. after a
        ' second TNC connects and the text gains " and ..." .
        If channelNames <> _adsbAprsConfirmedChannels Then
            ' Example: 1 gives "every minute", 10 gives "every 10 minutes".
            Dim intervalText As String = If(relaySettings.IntervalMinutes = 1, "minute", CStr(relaySettings.IntervalMinutes) & " minutes")
            Dim confirm As DialogResult = MessageBox.Show(Me, "Send " & aircraft.DisplayName & " to APRS on " & channelNames & " every " & intervalText & "?" & vbCrLf & vbCrLf & "You will not be asked again for the next aircraft unless the channels change.", "Send to APRS", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If confirm <> DialogResult.OK Then Exit Sub
            _adsbAprsConfirmedChannels = channelNames
        End If
        Dim addResult As String = Nothing
        ' TryAdd can refuse, and in that case it fills addResult with the reason shown to the
        ' user.
        If Not _adsbAprs.TryAdd(aircraft, addResult) Then
            MessageBox.Show(Me, addResult, "Send to APRS", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Names of the radio channels the aircraft are sent to, e.g. "Packet on 144.800 60 and 144.950 20".
    ''' </summary>
    Private Function GetAdsbAprsChannelNames(relaySettings As AdsbAprsRelaySettings) As String
        ' Destinations depend on which of TNC ports 1 and 2 are connected right now, so the names
        ' can change between calls.
        Dim destinations As List(Of BeaconDestination) = relaySettings.GetDestinations(IsTncConnectedFor(1), IsTncConnectedFor(2))
        Dim names As List(Of String) = destinations.Select(Function(destination) BeaconDestinationName(destination)).ToList()
        Return String.Join(" and ", names)
    End Function

    ''' <summary>
    ''' Shows the aircraft to APRS settings and applies them if they are saved.
    ''' </summary>
    Public Sub ShowAdsbAprsSettingsDialog(owner As IWin32Window)
        Try
            ' The form gets the current port states so it can show which channels are usable.
            Using settingsForm As New AdsbAprsSettingsForm(IsTncConnectedFor(1), IsTncConnectedFor(2))
                If settingsForm.ShowDialog(owner) = DialogResult.OK Then
                    ' The form's values are written to My.Settings, saved to disk, and only then
                    ' applied, so ApplyAdsbSettings reads the new values.
                    settingsForm.SaveSettings()
                    My.Settings.Save()
                    ApplyAdsbSettings()
                End If
            End Using
        Catch ex As Exception
            functions.Log("!!ShowAdsbAprsSettingsDialog: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft to APRS settings could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The relay reports status messages; put them into the Events list.
    ''' </summary>
    Private Sub OnAdsbAprsStatusMessage(message As String, severity As EventSeverity)
        ' Unlike OnAdsbStatusMessage, this writes directly with no invoke.
        My.Forms.EventsList.Write(message, severity)
    End Sub

    ''' <summary>
    ''' Aircraft were sent on, or stopped being sent on, so the ticks in the list and on the map
    ''' must be brought up to date. Called on the GUI thread, see the wiring in ApplyAdsbSettings.
    ''' </summary>
    Private Sub OnAdsbAprsSelectionChanged()
        ' The list is refreshed first, then the map overlay is given the full set of selected
        ' hexes so its ticks match the relay's selection.
        RefreshAdsbList()
        If _adsb IsNot Nothing AndAlso _adsbAprs IsNot Nothing Then
            _adsb.SetAprsSentHexes(_adsbAprs.GetSelectedHexes())
        End If
    End Sub

    ''' <summary>
    ''' Sends out the APRS object report for one aircraft, or for one that has left the picture.
    ''' They are repeated for every channel there is in the relay settings. Called
    ''' on the GUI thread, see the wiring in ApplyAdsbSettings.
    ''' </summary>
    Private Sub OnAdsbAprsObjectReady(report As AdsbAprsObjectReport)
        Try
            ' Settings are read fresh for every report, so a change in Options takes effect on the
            ' next report without restarting the relay.
            Dim relaySettings As AdsbAprsRelaySettings = AdsbAprsRelaySettings.FromMySettings()
            ' a kill always goes out, so that things like a mute do not leave an object behind on
            ' the map.
            If Not report.IsKill AndAlso Not relaySettings.IsAllowed Then Exit Sub
            ' A blank call sign, or the placeholder exactly, stops the report here.
            If String.IsNullOrWhiteSpace(My.Settings.aprsMyCallsign) OrElse My.Settings.aprsMyCallsign = "NØCALL" Then
                ' no genuine call sign set, so nothing should go out.
                functions.Log("OnAdsbAprsObjectReady: not sent, the call sign is blank or still the placeholder")
                Exit Sub
            End If
            Dim destinations As List(Of BeaconDestination) = relaySettings.GetDestinations(IsTncConnectedFor(1), IsTncConnectedFor(2))
            ' With no destination, the reason is logged once under the key "none", and this and
            ' every later report are dropped.
            If destinations.Count = 0 Then
                ReportAdsbAprsBlockOnce("none", "Aircraft are not being sent to APRS: no channel is available. Connect a TNC or choose the channels in Tools > Options > ADS-B > Send aircraft to APRS settings.")
                Exit Sub
            End If
            ' The info field is wrapped once and the same encoded position is sent to every
            ' destination.
            Dim encoded As New EncodedPosition(Nothing, report.InfoField)
            Dim sentChannels As New List(Of String)()
            For Each destination As BeaconDestination In destinations
                Dim channelName As String = BeaconDestinationName(destination)
                ' A channel with object sending switched off is skipped, while the other channels
                ' still get the report.
                If Not IsObjectSendingSwitchedOn(destination) Then
                    ReportAdsbAprsBlockOnce(channelName & "|objects", "Aircraft are not sent on " & channelName & " because ""Send my APRS objects"" is switched off for it in Options.")
                    Continue For
                End If
                ' The APRS-IS gateway gets no via path; radio channels use the configured RF path,
                ' which may be empty.
                Dim viaPath As String = If(destination = BeaconDestination.AprsIs, Nothing, relaySettings.RfPath)
                ' SendBeaconToDestination returns False when the channel could not take the
                ' report, and this is reported once per channel under a "|down" key.
                If SendBeaconToDestination(destination, encoded, viaPath) Then
                    sentChannels.Add(channelName)
                Else
                    ReportAdsbAprsBlockOnce(channelName & "|down", "Aircraft could not be sent on " & channelName & ": it is not connected.")
                End If
            Next
            ' Example: a kill with reason "the aircraft was muted" is logged as "object-kill (the
            ' aircraft was muted)"; a kill with an empty reason is just "object-kill".
            Dim kind As String = If(report.IsKill, "object-kill" & If(report.Reason.Length > 0, " (" & report.Reason & ")", String.Empty), "object")
            ' An empty RF path is logged as "direct", and a report that reached nothing is logged
            ' as sent on "no channel".
            functions.Log("AdsbAprsRelay: " & kind & " for " & report.ObjectName & " sent on " & If(sentChannels.Count = 0, "no channel", String.Join(" and ", sentChannels)) & " (path " & If(relaySettings.RfPath.Length = 0, "direct", relaySettings.RfPath) & "): " & report.InfoField)
        Catch ex As Exception
            functions.Log("!!Error in OnAdsbAprsObjectReady: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The same thing is blocked every time an aircraft comes or goes, so only report it the
    ''' first time.
    ''' </summary>
    Private Sub ReportAdsbAprsBlockOnce(key As String, message As String)
        ' HashSet.Add returns False for a key already present, so each key, such as "none" or a
        ' channel name with "|objects", is written only the first time.
        If _reportedAdsbAprsBlocks.Add(key) Then
            My.Forms.EventsList.Write(message, EventSeverity.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Starts watching the area around the point that was right clicked on the map. Any aircraft
    ''' found inside the circle are brought on to the map.
    ''' </summary>
    Private Sub TrackAircraftHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TrackAircraftHereToolStripMenuItem.Click
        Try
            ' Areas are loaded first, so the suggested name counts them: with 3 stored areas the
            ' default is "Area 4".
            _adsbAreas.EnsureLoaded()
            Dim newArea As AdsbArea = AskForAdsbArea("Track Aircraft Here",
                                                     "Aircraft will be looked for inside a circle around the point you clicked. Choose how far from that point to look.",
                                                     "Area " & CStr(_adsbAreas.GetAreas().Count + 1),
                                                     25)
            ' Cancelling the name and radius form leaves the areas unchanged.
            If newArea Is Nothing Then Exit Sub
            ' The centre is the position last recorded under the mouse, i.e. where the menu was
            ' opened; an empty source id means the area is not tied to a fire.
            AddAdsbArea(newArea, _mouseLatitude, _mouseLongitude, String.Empty)
        Catch ex As Exception
            functions.Log("!!TrackAircraftHereToolStripMenuItem_Click: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft area could not be created: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the small form that asks for the name and the radius of a new aircraft area.
    ''' </summary>
    ''' <returns>The new area, or nothing if the action was cancelled.</returns>
    Private Function AskForAdsbArea(title As String, introText As String, defaultName As String, defaultRadiusNauticalMiles As Double) As AdsbArea
        Using form As New AdsbNewAreaForm(title, introText, defaultName, defaultRadiusNauticalMiles)
            ' Only the name and radius come from the form; AddAdsbArea fills in the position and
            ' the rest.
            If form.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            ' The area is built from the form's properties before the Using block disposes the
            ' form.
            Return New AdsbArea With {.Name = form.AreaName, .RadiusNauticalMiles = form.RadiusNauticalMiles}
        End Using
    End Function

    ''' <summary>
    ''' Saves a new aircraft area and makes sure that the aircraft are being looked for straight away.
    ''' The map switches on looking for aircraft on its own when showaircraft is off.
    ''' </summary>
    Private Sub AddAdsbArea(template As AdsbArea, latitude As Double, longitude As Double, sourceId As String)
        _adsbAreas.EnsureLoaded()
        ' a new area is switched on, unless there are already the maximum being looked for, in
        ' which case it is saved but left for the map options to be used.
        Dim isSwitchedOn As Boolean = _adsbAreas.GetEnabledAreas().Count < 5
        template.Latitude = latitude
        template.Longitude = longitude
        template.SourceId = sourceId
        template.IsEnabled = isSwitchedOn
        ' The area is stored before aircraft are switched on, so the start-up below finds it among
        ' the stored areas.
        _adsbAreas.Add(template)
        ' When aircraft are already being shown, nothing more is done here after storing the area.
        If _adsb Is Nothing Then
            If isSwitchedOn Then
                ' this will start looking for the aircraft; it looks at the stored areas, and
                ' there is a circle for the new area straight away. Nothing more stored here.
                ShowAircraftToolStripMenuItem_Click(Me, EventArgs.Empty)
                ' showaircraft can fail to start, so say that the area won't show yet.
                If _adsb Is Nothing Then My.Forms.EventsList.Write("Aircraft area """ & template.Name & """ was saved, but it won't show until aircraft are turned on (Connect ADSB).", EventSeverity.Warning)
            End If
        End If
        ' This warning is written whether or not aircraft are being shown.
        If Not isSwitchedOn Then My.Forms.EventsList.Write("Aircraft area """ & template.Name & """ was added but switched off, because " & 5 & " areas are already on. Untick another area in Tools > Options > ADS-B > Incident areas to use this one.", EventSeverity.Warning)
    End Sub

    ''' <summary>
    ''' A stable key for a fire, so that the same fire always ends up in the same aircraft area.
    ''' </summary>
    Private Shared Function GetFireAreaKey(fire As WildfireOverlay.FireLabelClickEventArgs) As String
        ' The key is chosen in order: the perimeter's IrwinId, then the incident's IrwinID, then
        ' the incident name.
        Dim irwinId As String = String.Empty
        If fire.Perimeter IsNot Nothing Then irwinId = fire.Perimeter.IrwinId
        If String.IsNullOrWhiteSpace(irwinId) AndAlso fire.Incident IsNot Nothing Then irwinId = fire.Incident.IrwinID
        ' Example: an id of " ABC " gives the key "fire:ABC"; with no id, the name "Creek Fire"
        ' gives "fire:creek fire".
        If Not String.IsNullOrWhiteSpace(irwinId) Then Return "fire:" & irwinId.Trim()
        Return "fire:" & fire.IncidentName.Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' True when an aircraft area is already in place for this fire.
    ''' </summary>
    Private Function IsAdsbAreaForFire(fire As WildfireOverlay.FireLabelClickEventArgs) As Boolean
        _adsbAreas.EnsureLoaded()
        Dim fireKey As String = GetFireAreaKey(fire)
        ' The comparison ignores case, matching the rule used when an area is removed in
        ' ToggleAdsbAreaForFire.
        Return _adsbAreas.GetAreas().Any(Function(existing) fireKey.Equals(existing.SourceId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Adds or removes the aircraft area for this fire. A fire's outline becomes the basis for
    ''' where the aircraft are looked, and if the fire has not got one then it is the point that
    ''' the fire is centred on.
    ''' </summary>
    Private Sub ToggleAdsbAreaForFire(fire As WildfireOverlay.FireLabelClickEventArgs)
        Try
            Dim fireKey As String = GetFireAreaKey(fire)
            Dim existingAreas As List(Of AdsbArea) = _adsbAreas.GetAreas()
            ' If any stored area carries this fire's key, the click removes all such areas instead
            ' of adding one.
            If existingAreas.Any(Function(existing) fireKey.Equals(existing.SourceId, StringComparison.OrdinalIgnoreCase)) Then
                ' The whole list is replaced with the areas that do not match, which removes every
                ' area with this key.
                _adsbAreas.ReplaceAll(existingAreas.Where(Function(existing) Not fireKey.Equals(existing.SourceId, StringComparison.OrdinalIgnoreCase)))
                My.Forms.EventsList.Write("Stopped looking for aircraft around " & If(String.IsNullOrWhiteSpace(fire.IncidentName), "the fire", fire.IncidentName.Trim()) & ".", EventSeverity.Info)
                Exit Sub
            End If
            Dim areaName As String = If(String.IsNullOrWhiteSpace(fire.IncidentName), "Fire", fire.IncidentName.Trim())
            Dim centerLatitude As Double
            Dim centerLongitude As Double
            Dim suggestedRadius As Double = 25
            ' A perimeter with at least one point is preferred over the incident's single
            ' location.
            If fire.Perimeter IsNot Nothing AndAlso fire.Perimeter.Polygon.Count > 0 Then
                Dim points As List(Of PointLatLng) = fire.Perimeter.Polygon
                ' The centre is the middle of the outline's bounding box: latitudes 34.0 to 34.4
                ' give 34.2.
                centerLatitude = (points.Min(Function(point) point.Lat) + points.Max(Function(point) point.Lat)) / 2
                centerLongitude = (points.Min(Function(point) point.Lng) + points.Max(Function(point) point.Lng)) / 2
                ' suggest an area around the fire big enough to cover the whole outline, plus a
                ' little bit, so that any aircraft reported from the edge of the perimeter are
                ' still caught.
                Dim antennaRadiusNauticalMiles As Double = points.Max(Function(point) AdsbGeo.DistanceNauticalMiles(centerLatitude, centerLongitude, point.Lat, point.Lng))
                ' Example: a farthest point 3.2 nm away gives Ceiling(13.2) = 14, raised to the
                ' minimum of 15; one 20.4 nm away gives 31; the result is never above 250.
                suggestedRadius = Math.Min(250, Math.Max(15, Math.Ceiling(antennaRadiusNauticalMiles + 10)))
            ElseIf fire.Incident IsNot Nothing Then
                centerLatitude = fire.Incident.Location.Lat
                centerLongitude = fire.Incident.Location.Lng
            Else
                ' With neither an outline nor an incident there is no centre, so nothing happens
                ' and no message is shown.
                Exit Sub
            End If
            Dim newArea As AdsbArea = AskForAdsbArea("Track Aircraft Near This Fire",
                                                     "Aircraft will be looked for inside a circle around this fire. The radius suggested covers the fire's outline plus a margin; change it if you want to look further out or closer in.",
                                                     areaName,
                                                     suggestedRadius)
            If newArea Is Nothing Then Exit Sub
            ' Storing the fire key as the source id lets IsAdsbAreaForFire and the next toggle
            ' find this area.
            AddAdsbArea(newArea, centerLatitude, centerLongitude, fireKey)
        Catch ex As Exception
            functions.Log("!!ToggleAdsbAreaForFire: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft area for this fire could not be changed: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    Private Sub DrawAircraftAreaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DrawAircraftAreaToolStripMenuItem.Click
        BeginAdsbAreaDraw()
    End Sub

    ''' <summary>
    ''' Fresh start of drawing an aircraft area. The circle is centred on the point that was
    ''' clicked and follows the mouse until the drawing is finished or cancelled.
    ''' </summary>
    Private Sub BeginAdsbAreaDraw()

        ' can't start drawing if any of the other GMap functions are going on. It gets messy.
        If _isDrawingTrack OrElse _isMovingMarker OrElse _isMeasuringDistance OrElse _isDrawingAdsbArea Then Exit Sub
        ' The flag is set before the overlay exists, so the guard above stops a second drawing
        ' from starting.
        _isDrawingAdsbArea = True

        ' The centre is fixed at the current mouse position; only the radius follows the mouse
        ' after this.
        _adsbDrawCenter = New PointLatLng(_mouseLatitude, _mouseLongitude)
        ' Starts at the 1 nm minimum that UpdateAdsbAreaDraw also keeps.
        _adsbDrawRadiusNm = 1.0
        ' A separate overlay holds the circle, so EndAdsbAreaDraw can take it off the map in one
        ' step.
        _adsbDrawOverlay = New GMapOverlay("adsbareadraw")
        MapControl1.Overlays.Add(_adsbDrawOverlay)
        ' Draws the first circle at once, so something shows before the mouse moves.
        UpdateAdsbAreaDraw()
        functions.Log("BeginAdsbAreaDraw: centre " & _adsbDrawCenter.Lat.ToString("G8") & ", " & _adsbDrawCenter.Lng.ToString("G8"))
    End Sub

    ''' <summary>
    ''' Resizes the drawing circle so that its edge is under the mouse, and updates the label
    ''' that goes with it.
    ''' </summary>
    Private Sub UpdateAdsbAreaDraw()
        If Not _isDrawingAdsbArea Then Exit Sub
        ' The radius is the distance from the fixed centre to the current mouse position.
        Dim radiusNauticalMiles As Double = AdsbGeo.DistanceNauticalMiles(_adsbDrawCenter.Lat, _adsbDrawCenter.Lng, _mouseLatitude, _mouseLongitude)
        ' a ridiculously large circle is no use to anyone, so squash it down to somewhere
        ' sensible before it starts causing problems.
        _adsbDrawRadiusNm = Math.Min(250, Math.Max(1, radiusNauticalMiles))
        ' Kilometres use 1.852 per nautical mile: 25 nm is shown as "25 nm / 46 km".
        _adsbDrawLabelText = _adsbDrawRadiusNm.ToString("0") & " nm  /  " & (_adsbDrawRadiusNm * 1.852).ToString("0") & " km     (click to finish, Esc to cancel)"
        RebuildAdsbDrawCircle()
        ' Repaints the map, so DrawAdsbAreaLabel draws the new label text.
        MapControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' Replaces the circle on the map with a freshly drawn one at the current drawing radius.
    ''' A new one is made each time the radius changes.
    ''' </summary>
    Private Sub RebuildAdsbDrawCircle()
        ' The previous polygon, pen and brush are freed first, since a new set is made on every
        ' mouse move.
        DisposeAdsbDrawCircle()
        ' 72 points place one every 5 degrees of bearing around the centre.
        Const pointCount As Integer = 72
        Dim points As New List(Of PointLatLng)(pointCount)
        Dim latitude As Double
        Dim longitude As Double
        For i As Integer = 0 To pointCount - 1
            ' Each point is offset by the radius at bearing i * 5 degrees, so i = 18 lands due
            ' east at 90 degrees.
            AdsbGeo.OffsetPoint(_adsbDrawCenter.Lat, _adsbDrawCenter.Lng, _adsbDrawRadiusNm, i * 360.0 / pointCount, latitude, longitude)
            points.Add(New PointLatLng(latitude, longitude))
        Next
        _adsbDrawCircle = New GMapPolygon(points, "adsbareadrawcircle")
        _adsbDrawCircle.Stroke = New Pen(AdsbAreaAppearance.GetLineColor(), 2.5F) With {.DashStyle = DashStyle.Dash}
        _adsbDrawCircle.Fill = New SolidBrush(AdsbAreaAppearance.GetFillColor())
        ' Not hit-testable, so clicks pass through the circle to the map, including the click that
        ' finishes drawing.
        _adsbDrawCircle.IsHitTestVisible = False
        _adsbDrawOverlay.Polygons.Add(_adsbDrawCircle)
    End Sub

    ''' <summary>
    ''' Takes the drawing circle away from the map.
    ''' </summary>
    Private Sub DisposeAdsbDrawCircle()
        If _adsbDrawCircle Is Nothing Then Exit Sub
        ' The pen and brush are taken before the polygon is disposed so they can be disposed too;
        ' they were made in RebuildAdsbDrawCircle.
        Dim stroke As Pen = _adsbDrawCircle.Stroke
        Dim fill As Brush = _adsbDrawCircle.Fill
        ' The overlay may already be gone, hence the null-conditional.
        _adsbDrawOverlay?.Polygons.Remove(_adsbDrawCircle)
        _adsbDrawCircle.Dispose()
        stroke?.Dispose()
        fill?.Dispose()
        _adsbDrawCircle = Nothing
    End Sub

    ''' <summary>
    ''' Ends a drawing attempt. If it is committed then the circle is turned into an aircraft
    ''' area, otherwise the whole thing is thrown away.
    ''' </summary>
    Private Sub EndAdsbAreaDraw(isCommitted As Boolean)
        If Not _isDrawingAdsbArea Then Exit Sub
        ' The centre and radius are copied before the state is cleared, because the deferred call
        ' below needs them after the fields are reset.
        Dim drawCenter As PointLatLng = _adsbDrawCenter
        Dim drawRadiusNm As Double = _adsbDrawRadiusNm
        ' The flag is cleared first, so a mouse move arriving during cleanup does not rebuild the
        ' circle.
        _isDrawingAdsbArea = False
        _adsbDrawLabelText = String.Empty
        _suppressNextMarkerClick = True

        DisposeAdsbDrawCircle()
        If _adsbDrawOverlay IsNot Nothing Then
            MapControl1.Overlays.Remove(_adsbDrawOverlay)
            _adsbDrawOverlay.Dispose()
            _adsbDrawOverlay = Nothing
        End If
        MapControl1.Invalidate()
        ' The naming dialog is opened later through BeginInvoke, so it does not open while the
        ' mouse click that ended the drawing is still being handled.
        If isCommitted Then Me.BeginInvoke(Sub() CreateAdsbAreaFromDrawing(drawCenter, drawRadiusNm))
    End Sub

    ''' <summary>
    ''' An area has been marked out on the map; open the form that asks for the name, and make
    ''' the area.
    ''' </summary>
    Private Sub CreateAdsbAreaFromDrawing(center As PointLatLng, radiusNauticalMiles As Double)
        Try
            _adsbAreas.EnsureLoaded()
            Dim newArea As AdsbArea = AskForAdsbArea("Draw Aircraft Area",
                                                     "Aircraft will be looked for inside the circle you drew. You can name it and fine-tune the radius here.",
                                                     "Area " & CStr(_adsbAreas.GetAreas().Count + 1),
                                                     radiusNauticalMiles)
            ' If the dialog is cancelled, the drawn circle is simply lost.
            If newArea Is Nothing Then Exit Sub
            AddAdsbArea(newArea, center.Lat, center.Lng, String.Empty)
        Catch ex As Exception
            functions.Log("!!CreateAdsbAreaFromDrawing: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft area could not be created: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the hint that goes with the circle which is being drawn (the radius and how to
    ''' finish and cancel), just above the centre of the circle.
    ''' </summary>
    Private Sub DrawAdsbAreaLabel(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Runs on every map paint, but draws only while an area is being drawn and a label exists.
        If Not _isDrawingAdsbArea OrElse String.IsNullOrEmpty(_adsbDrawLabelText) Then Exit Sub
        Try
            ' The centre is converted to control pixels on each paint, so the label follows
            ' panning and zooming.
            Dim centerPixel As GPoint = MapControl1.FromLatLngToLocal(_adsbDrawCenter)
            Dim g As Graphics = e.Graphics
            ' Graphics.Transform and Clip return copies, which are put back and disposed in the
            ' Finally block.
            Dim savedMatrix As Matrix = g.Transform
            Dim savedClip As Region = g.Clip

            Try
                ' Resetting the transform and clip draws the label in plain control pixels,
                ' whatever the map set on the Graphics.
                g.ResetTransform()
                g.ResetClip()

                Using font As New Font("Segoe UI", 9, FontStyle.Bold)
                    Dim size As SizeF = g.MeasureString(_adsbDrawLabelText, font)
                    Dim x As Single = centerPixel.X - (size.Width / 2)
                    ' The label sits 10 pixels above the centre and is centred horizontally on it.
                    Dim y As Single = centerPixel.Y - size.Height - 10.0!

                    Using background As New SolidBrush(Color.FromArgb(190, 0, 0, 0))
                        ' The background is semi-transparent black with 4 pixels of padding on
                        ' every side of the text.
                        g.FillRectangle(background, New RectangleF(x - 4, y - 4, size.Width + 8, size.Height + 8))
                    End Using
                    Using textBrush As New SolidBrush(Color.White)
                        g.DrawString(_adsbDrawLabelText, font, textBrush, x, y)
                    End Using
                End Using
            Finally
                g.Clip = savedClip
                savedClip.Dispose()
                g.Transform = savedMatrix
                savedMatrix.Dispose()
            End Try
        Catch ex As Exception
            functions.Log("!!Error in DrawAdsbAreaLabel: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the form that lists the incident areas; add, edit, remove and switch them on or
    ''' off from here. Nothing is stored unless the dialog is OK'd. The areas are looked for by
    ''' the ADS-B checking thread, so it is started up again with any changes made.
    ''' </summary>
    ''' <param name="selectedAreaId">An area to have highlighted when the form opens, if it is there (blank to ignore)</param>
    Public Sub ShowAdsbAreasDialog(owner As IWin32Window, Optional selectedAreaId As String = "")
        Try
            _adsbAreas.EnsureLoaded()
            ' The form gets a copy of the current areas, the map centre and the map-view option;
            ' the store is changed only after OK.
            Using areasForm As New AdsbAreasForm(_adsbAreas.GetAreas(), MapControl1.Position.Lat, MapControl1.Position.Lng, My.Settings.adsbAlsoShowMapView, selectedAreaId)
                If areasForm.ShowDialog(owner) = DialogResult.OK Then
                    My.Settings.adsbAlsoShowMapView = areasForm.IsAlsoShowingMapView
                    My.Settings.Save()
                    ' make sure that the checking thread gets going with this new list
                    _adsbAreas.ReplaceAll(areasForm.Areas)
                    ApplyAdsbSettings()
                End If
            End Using
        Catch ex As Exception
            functions.Log("!!ShowAdsbAreasDialog: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft areas window could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the single, non-modal aircraft list window next to the map screen.
    ''' </summary>
    Private Sub ShowAircraftListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowAircraftListToolStripMenuItem.Click
        Try
            ' Only one list window exists; a new one is made only when none exists yet or the last
            ' one was closed and disposed.
            If _adsbList Is Nothing OrElse _adsbList.IsDisposed Then
                _adsbLists.EnsureLoaded()
                _adsbList = New AdsbListForm()
                ' The list asks for flags through this method, so its ticks include the APRS
                ' sending flag as well.
                _adsbList.FlagsProvider = Function(hex As String) GetAdsbFlags(hex)
                AddHandler _adsbList.CenterRequested, AddressOf OnAdsbListCenterRequested
                AddHandler _adsbList.DetailsRequested, AddressOf OnAdsbListDetailsRequested
                AddHandler _adsbList.ActionRequested, AddressOf OnAdsbListActionRequested
                AddHandler _adsbList.ForgetRequested, AddressOf OnAdsbListForgetRequested
                ' Changes to the stored aircraft lists redraw the window through
                ' OnAdsbListsChanged.
                RemoveHandler _adsbLists.Changed, AddressOf OnAdsbListsChanged
                AddHandler _adsbLists.Changed, AddressOf OnAdsbListsChanged
            End If

            ' An open window is brought forward rather than shown again, before the
            ' refresh, which skips a hidden window.
            If Not _adsbList.Visible Then _adsbList.Show() Else _adsbList.BringToFront()

            ' Stored entries are shown even when aircraft are switched off, so the window is
            ' useful while disconnected.
            _adsbList.ShowStoredEntries(_adsbLists.GetEntries())
            If _adsb Is Nothing Then
                _adsbList.SetDisconnected()
            Else
                RefreshAdsbList()
            End If
        Catch ex As Exception
            functions.Log("!!ShowAircraftListToolStripMenuItem_Click: " & ex.Message)
            My.Forms.EventsList.Write("The aircraft list could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the aircraft list window with the last ADS-B snapshot.
    ''' </summary>
    Private Sub RefreshAdsbList()
        If _adsbList Is Nothing OrElse _adsbList.IsDisposed Then Exit Sub
        ' A hidden window is not updated; the refresh on the next opening fills it in.
        If Not _adsbList.Visible Then Exit Sub
        ' Until the first scan gives a snapshot there is nothing to show, so the list keeps what
        ' it has.
        If _adsb Is Nothing OrElse _lastAdsbSnapshot Is Nothing Then Exit Sub

        ' Only the aircraft the last snapshot marked as shown are passed, with the per-source
        ' summaries for the status text.
        _adsbList.UpdateAircraft(_lastAdsbSnapshot.ShownAircraft, _metric, _adsb.GetSourceSummaries())
    End Sub

    Private Sub OnAdsbListsChanged()
        ' Stored entries are redrawn first, then the live aircraft, so both views match the
        ' changed lists.
        If _adsbList IsNot Nothing AndAlso Not _adsbList.IsDisposed Then _adsbList.ShowStoredEntries(_adsbLists.GetEntries())
        RefreshAdsbList()
    End Sub

    Private Sub OnAdsbListCenterRequested(aircraft As AdsbAircraft)
        ' Only the map centre moves; the zoom level is left as it is.
        MapControl1.Position = New PointLatLng(aircraft.Latitude, aircraft.Longitude)
    End Sub

    Private Sub OnAdsbListDetailsRequested(aircraft As AdsbAircraft)
        ' Uses the aircraft object from the list, so the details are from the scan the list was
        ' last filled from.
        ShowAircraftDetails(aircraft)
    End Sub

#End Region 'ADS-B

End Class
