Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

    ' Most recent weather reading for each station, keyed by callsign. Drawn
    ' (read-only) onto the Station Text context menu.

    ' Menu items (weather, comment links) added to the Station Text context
    ' menu the last time it was opened. They hold native resources, so they are
    ' disposed again when the menu closes.

    ' Longest link text shown whole in the Station Text menu; anything longer is
    ' shortened and only readable from the tooltip.

    ' Cached default color of the station info line. It is captured once so an
    ' emergency station's info line can be restored afterwards.

#Region "Parameters"
#End Region   'declare parameters


    Private Sub updatePosition(callsign As String, unprotoPath As String, latitude As Double, longitude As Double, altitude As Integer,
                               ByVal text As String, status As String, group As String, symbolTable As String, symbolCode As String,
                               debugMessage As String,
                               power As Integer, height As Integer, gain As Double, directivity As String,
                               course As Integer, speed As Integer, rate As Integer, range As Double,
                               directTransmission As Boolean, source As dataSource,
                               Optional ByVal suppressMap As Boolean = False, Optional ByVal deviceText As String = "", Optional ByVal telemetryText As String = "", Optional ByVal isEmergency As Boolean = False)
        Dim relativeRange As Double
        Dim relativeCourse As Double
        Dim stationNode As New TreeNode()
        Dim stationListNode As New TreeNode
        Dim courseColorPath As String = ""
        Dim courseColorDirectivity As String = ""
        Dim colorRelDist As String = ""

#Region "FixEncoding"
        ' APRS-IS frames are UTF-8 on the wire. A radio TNC, in contrast, encodes
        ' each text byte as the matching Unicode code point U+0000..U+00FF,
        ' leaving a latin1-coded string here. Where the string holds valid UTF-8
        ' multi-byte sequences, decode it back so a UTF-8 sender renders the same
        ' whether the frame arrived over the air (RF) or from an APRS-IS stream.
        ' Strings with no multi-byte sequences (plain ASCII or true single-byte
        ' Latin-1) are not valid UTF-8 and are left untouched.
        If source = dataSource.RF Then
            ' Only RF text and status are re-decoded. APRS-IS strings arrive already decoded and
            ' pass through as received.
            text = DecodeUtf8IfValid(text)
            status = DecodeUtf8IfValid(status)
        End If
#End Region  'decode UTF8 text received from RF

#Region "Validate incoming values"
        ' Reject any report that names a place that cannot exist on the Earth:
        ' latitude must be within -90..90 degrees and longitude within -180..180
        ' degrees. An out-of-range value marks a corrupt or hostile packet, not an
        ' actual location. Refuse it before it can reach the last-known-position
        ' table, the station list or the map. NaN fails both comparisons, so it is
        ' rejected too.
        If Not (Math.Abs(latitude) <= 90) OrElse Not (Math.Abs(longitude) <= 180) Then
            ' Invariant culture keeps the logged coordinates in one decimal format whatever the
            ' user's locale.
            Log("Ignored position from " & callsign & " (latitude " & latitude.ToString(CultureInfo.InvariantCulture) & ", longitude " & longitude.ToString(CultureInfo.InvariantCulture) & " is not a place on Earth): " & debugMessage)
            Exit Sub
        End If
#End Region  ' reject out-of-range coordinates

#Region "Filter duplicate position reports"
        ' Several TNCs can hear the same station simultaneously, so identical
        ' copies of the same APRS report may arrive twice and beacons retransmitted
        ' by digipeaters can arrive again a moment later. Drop any position report
        ' that carries no genuinely new information (see PositionDuplicateFilter
        ' for the complete set of duplicate rules).
        Dim isNewPosition As Boolean = False
        ' An unknown callsign leaves isNewPosition False, so the duplicate filter sees a first
        ' report as no change of position.
        If stations.Contains(callsign) Then
            Dim existingReport As Report = CType(stations(callsign), Report)
            ' A move of more than 0.001 km (1 metre) from the stored position counts as new. For
            ' example, a beacon repeated from the identical coordinates gives 0 km and stays
            ' False.
            isNewPosition = ComputeGreatCircleDistanceKm(existingReport.latitude, existingReport.longitude, latitude, longitude) > 0.001
        End If
        ' The filter runs before any UI or alert work, so a dropped duplicate sounds no alarm and
        ' touches neither the tree nor the map.
        Dim duplicateReason As String = _positionDuplicateFilter.GetRejectionReason(callsign, debugMessage, isNewPosition, DateTime.UtcNow)
        If duplicateReason <> String.Empty Then
            Log("Ignored position from " & callsign & " (" & duplicateReason & "): " & debugMessage)
            Exit Sub
        End If
#End Region  ' ignore duplicate position reports

        ' An incoming position carrying the Mic-E emergency status is an alarm.
        ' It sounds the configured emergency sound on every occurrence, logs one
        ' warning per occurrence, and marks the report so the warning stays
        ' highlighted on the map marker and in the station lists.
        Dim stationIsEmergency As Boolean = isEmergency AndAlso My.Settings.alertOnMicEEmergency AndAlso callsign <> My.Settings.aprsMyCallsign.Replace("0", "Ø").ToUpper()
        ' This is called on every accepted report, passing False when the report is no emergency,
        ' so the station's flag follows the latest report.
        PacketFilterService.SetStationEmergency(callsign, stationIsEmergency)
        If stationIsEmergency Then
            RaiseEmergencyAlert(callsign, source)
        End If

        '
        ' Build the Last Heard key of this station
        '
        Dim KeyLH As String
        ' Anything that is not APRS-IS, including RF, shares the "REP:POS" prefix, so those
        ' sources overwrite one another's Last Heard entry.
        If source = dataSource.RF Then
            KeyLH = "REP:POS"
        ElseIf source = dataSource.APRSIS Then
            KeyLH = "TCP:POS"
        Else
            KeyLH = "REP:POS"
        End If

        '
        ' Compute the course and the amount of miles between this station and my position
        '
        If (_myLatitude <> 0) And (_myLongitude <> 0) And (latitude <> 0) And (longitude <> 0) Then
            Dim tempAltitude As Double
            ' A reported altitude of 0 counts as unknown, and my own altitude is used instead.
            If altitude = 0 Then
                tempAltitude = _myAltitude
            Else
                tempAltitude = altitude
            End If
            ' Fills relativeCourse (degrees) and relativeRange (miles) through its trailing
            ' arguments.
            Call getCourseAndDistance(_myLatitude, _myLongitude, _myAltitude, latitude, longitude, tempAltitude, relativeCourse, relativeRange)
            ' Separate compass designations to allow separate color selection on the map
            Select Case relativeCourse
                Case Is >= 337.5
                    colorRelDist = "7C22"       ' 12 o'clock
                Case Is < 22.5
                    colorRelDist = "7C22"       ' 12 o'clock
                Case Is < 67.5
                    colorRelDist = "7C26"       ' 1:30 o'clock
                Case Is < 112.5
                    colorRelDist = "7C21"       ' 3 o'clock
                Case Is < 157.5
                    colorRelDist = "7C25"       ' 4:30 o'clock
                Case Is < 202.5
                    colorRelDist = "7C23"       ' 6 o'clock
                Case Is < 247.5
                    colorRelDist = "7C27"       ' 7:30 o'clock
                Case Is < 292.5
                    colorRelDist = "7C24"       ' 9 o'clock
                Case Else
                    colorRelDist = "7C28"       ' 10:30 o'clock
            End Select
        End If
        Dim keyToList As String = KeyLH & ":" & callsign
        ' Now, update the treeview
        Dim existingEntry As TreeNode = Nothing
        Dim isExpanded As Boolean
        ' Suspends redrawing while the node is removed and rebuilt. The Finally block ends the
        ' update even if building the node throws.
        LastHeard.TreeView1.BeginUpdate()
        Try
            ' An existing entry is removed and rebuilt rather than edited. Only its expanded state
            ' is carried over to the new node.
            If _treeNodeCache.TryGetValue(keyToList, existingEntry) Then
                isExpanded = existingEntry.IsExpanded
                _treeNodeCache.Remove(keyToList)
                existingEntry.Remove()
            Else
                isExpanded = False
            End If
            stationNode.Name = KeyLH & ":" & callsign
            stationNode.Text = callsign
            Try
                Dim symbol As String
                ' Builds the image key from the hex character codes of the table and code
                ' characters, uppercased, to match the keys stored in symbolList.
                symbol = Convert.ToString(Microsoft.VisualBasic.Asc(symbolTable), 16) & Convert.ToString(Microsoft.VisualBasic.Asc(symbolCode), 16)
                symbol = symbol.ToUpper
                If symbolList.Images.IndexOfKey(symbol) = -1 Then
                    ' Symbol doesn't exist, create it.
                    symbolList.Images.Add(Microsoft.VisualBasic.Asc(symbolTable).ToString("X2") & Microsoft.VisualBasic.Asc(symbolCode).ToString("X2"), CType(getIcon(symbolTable, symbolCode, 90), Image))
                End If
                stationNode.ImageKey = symbol
                stationNode.SelectedImageKey = symbol
#Region "Store Metadata in Tag"
                ' The Tag carries the entry's key, callsign, source, group, path, text and
                ' receiving TNC number, for code that later reads the node back.
                stationNode.Tag = New LastHeardEntryInfo(KeyLH, callsign, source, group, unprotoPath, text, GetRxTncNumber(source))
#End Region  ' store Metadata in Tag
                ' The node is cached and placed before its child nodes are added. If an exception
                ' occurs later, the entry stays in the tree with only the children added so far.
                _treeNodeCache(keyToList) = stationNode
                ' The filter receives this report's inputs before the node is placed and the
                ' station is re-evaluated.
                _lastHeardFilter.RememberPositionInputs(source, callsign, group, unprotoPath, text, symbolTable, symbolCode)
                _lastHeardFilter.PlaceNewNode(stationNode)
                _lastHeardFilter.ReevaluateStation(source, callsign)
                ' This entry follows the packet's isEmergency flag alone. The alert setting and
                ' own-callsign test that gate the alarm are not applied here.
                If isEmergency Then
                    AddEmergencyNode(stationNode)
                End If
                AddReceivedViaNode(stationNode, source)
                ' Non-short-circuit And. Both conditions are cheap and free of side effects, so
                ' the result is the same.
                If directTransmission And source = dataSource.RF Then
                    stationNode.Nodes.Add("DirectPath", "Direct path available", My.Settings.defaultNodeSymbol)
                End If
                '
                '   Check metric vs. imperial for the next two (altitude, height) nodes added.
                '
                If Not _metric Then
                    ' Imperial
                    If (altitude = -1) Or (altitude = 0) Then

                    Else
                        stationNode.Nodes.Add("Alt", "Altitude: " & altitude.ToString("####0.0") & " ft", My.Settings.defaultNodeSymbol)
                    End If
                Else
                    ' Metric
                    If (altitude = -1) Or (altitude = 0) Then

                    Else
                        stationNode.Nodes.Add("Alt", "Altitude: " & convertFeetToMeters(altitude).ToString("####0.0") & " m", My.Settings.defaultNodeSymbol)
                    End If
                End If
                ' Latitude or longitude of exactly 0 is treated as missing. A station on the
                ' equator or prime meridian shows no Lat, Lon or Grid node.
                If latitude = 0 Then

                Else
                    stationNode.Nodes.Add("Lat", "Latitude: " & formatDisplayDegrees(latitude, 0), My.Settings.defaultNodeSymbol)
                End If
                If longitude = 0 Then

                Else
                    stationNode.Nodes.Add("Lon", "Longitude: " & formatDisplayDegrees(longitude, 1), My.Settings.defaultNodeSymbol)
                End If
                '
                ' Grid Square Node display
                '
                If ((latitude = 0) Or (longitude = 0)) Then
                Else
                    stationNode.Nodes.Add("Grid", "Grid square: " & ConvertLatLonToGrid(latitude, longitude), My.Settings.defaultNodeSymbol)
                End If
                ' When the caller passes no device text, it is derived from the group value. If
                ' that also yields "", no Device node is added.
                If deviceText = "" Then
                    deviceText = DescribeDevice(group)
                End If
                If deviceText <> "" Then
                    stationNode.Nodes.Add("Device", "Device: " & deviceText, My.Settings.defaultNodeSymbol)
                End If
                If unprotoPath = "" Then

                Else
                    stationNode.Nodes.Add("Path", "Path: " & unprotoPath, My.Settings.defaultNodeSymbol)
                End If
                If power = -1 Then

                Else
                    If power = 0 Then

                    Else
                        stationNode.Nodes.Add("Power", "Power: " & power.ToString & " w", My.Settings.defaultNodeSymbol)
                    End If
                End If
                If Not _metric Then
                    ' Imperial
                    If (height = -1) Or (height = 0) Then
                    Else
                        stationNode.Nodes.Add("Height", "Height: " & height.ToString("####0.0") & " ft", My.Settings.defaultNodeSymbol)
                    End If
                Else
                    ' Metric
                    If (height = -1) Or (height = 0) Then
                    Else
                        stationNode.Nodes.Add("Height", "Height: " & convertFeetToMeters(height).ToString("####0.0") & " m", My.Settings.defaultNodeSymbol)
                    End If
                End If
                If rate = -1 Then

                Else
                    If rate = 0 Then

                    Else
                        stationNode.Nodes.Add("Rate", "Rate: " & rate.ToString & " packets/hr", My.Settings.defaultNodeSymbol)
                    End If
                End If
                If gain = -1 Then

                Else
                    If gain = 0 Then

                    Else
                        stationNode.Nodes.Add("Gain", "Gain: " & gain.ToString("#0.00") & " dBi", My.Settings.defaultNodeSymbol)
                    End If
                End If
                If Not _metric Then
                    ' Imperial
                    If (range = -1) Or (range = 0) Then
                    Else
                        stationNode.Nodes.Add("Range", "Range: " & range.ToString("##0.0") & " mi", My.Settings.defaultNodeSymbol)
                    End If
                Else
                    ' Metric
                    If (range = -1) Or (range = 0) Then
                    Else
                        stationNode.Nodes.Add("Range", "Range: " & convertMilesToKilometers(range).ToString("##0.0") & " km", My.Settings.defaultNodeSymbol)
                    End If
                End If
                ' Maps a directivity name to the image key of its compass direction. An
                ' unrecognized name leaves the key empty, but the Dir node is still added with the
                ' name.
                Select Case directivity
                    Case "Omni"
                        courseColorDirectivity = "7C2C"
                    Case "North"
                        courseColorDirectivity = "7C22"       ' 12 o'clock
                    Case "North-West"
                        courseColorDirectivity = "7C28"       ' 10:30 o'clock
                    Case "West"
                        courseColorDirectivity = "7C24"       ' 9 o'clock
                    Case "South-West"
                        courseColorDirectivity = "7C27"       '7:30 o'clock
                    Case "South"
                        courseColorDirectivity = "7C23"       ' 6 o'clock
                    Case "South-East"
                        courseColorDirectivity = "7C25"       '4:30 o'clock
                    Case "East"
                        courseColorDirectivity = "7C21"       '3 o'clock
                    Case "North-East"
                        courseColorDirectivity = "7C26"       ' 1:30 o'clock
                End Select
                If directivity = "" Then

                Else
                    stationNode.Nodes.Add("Dir", "Directivity: " & directivity, courseColorDirectivity)
                End If
                '
                ' If the station did not report a course (white-dot PHG without
                ' DFS) but we have heard it before at a different position, use
                ' the bearing computed here so the map shows the station's
                ' direction of travel.
                '
                Dim courseIsEstimated As Boolean = course <= 0 AndAlso TryEstimateCourse(callsign, latitude, longitude, course)
                ' Same eight-sector split as the relative bearing, applied to the station's own
                ' course. -1 matches no case, and 0 falls in 0 To 22 but is not displayed.
                Select Case course
                    Case 338 To 360
                        courseColorPath = "7C22"       ' 12 o'clock
                    Case 0 To 22
                        courseColorPath = "7C22"       ' 12 o'clock
                    Case 23 To 67
                        courseColorPath = "7C26"       ' 1:30 o'clock
                    Case 68 To 112
                        courseColorPath = "7C21"       ' 3 o'clock
                    Case 113 To 157
                        courseColorPath = "7C25"       ' 4:30 o'clock
                    Case 158 To 202
                        courseColorPath = "7C23"       ' 6 o'clock
                    Case 203 To 247
                        courseColorPath = "7C27"       ' 7:30 o'clock
                    Case 248 To 292
                        courseColorPath = "7C24"       ' 9 o'clock
                    Case 293 To 337
                        courseColorPath = "7C28"       ' 10:30 o'clock
                End Select
                If course = -1 Then

                Else
                    If course = 0 Then

                    Else
                        stationNode.Nodes.Add("Course", "Course: " & course.ToString & "°" & If(courseIsEstimated, " (estimated)", ""), courseColorPath)
                    End If
                End If
                ' Speed is treated as mph and converted with the miles-to-kilometres factor for
                ' km/h.
                If Not _metric Then
                    ' Imperial
                    If (relativeRange = -1) Or (relativeRange = 0) Then
                    Else
                        stationNode.Nodes.Add("RelPos", "Relative pos: " & relativeRange.ToString("###0.00") & " miles at " & relativeCourse.ToString & "°", colorRelDist)
                    End If
                    If speed = -1 Then
                    Else
                        If speed = 0 Then
                        Else
                            stationNode.Nodes.Add("Speed", "Speed: " & speed.ToString("##0") & " mph", My.Settings.defaultNodeSymbol)
                        End If
                    End If
                Else
                    ' Metric
                    If (relativeRange = -1) Or (relativeRange = 0) Then
                    Else
                        stationNode.Nodes.Add("RelPos", "Relative pos: " & convertMilesToKilometers(relativeRange).ToString("###0.00") & " km at " & relativeCourse.ToString & "°", colorRelDist)
                    End If
                    If speed = -1 Then
                    Else
                        If speed = 0 Then
                        Else
                            stationNode.Nodes.Add("Speed", "Speed: " & convertMilesToKilometers(speed).ToString("##0") & " km/h", My.Settings.defaultNodeSymbol)
                        End If
                    End If
                End If
                If text = "" Then

                Else
                    stationNode.Nodes.Add("Text", "Text: " & text, My.Settings.defaultNodeSymbol)
                End If
                ' Looks for a voice frequency in the comment text. An empty result adds no node.
                Dim frequencyDescription As String = AprsFrequencyInfo.TryDescribe(text)
                If frequencyDescription <> "" Then
                    stationNode.Nodes.Add("Frequency", "Voice frequency: " & frequencyDescription, My.Settings.defaultNodeSymbol)
                End If
                If telemetryText <> "" Then
                    stationNode.Nodes.Add("Telemetry", "Telemetry: " & telemetryText, My.Settings.defaultNodeSymbol)
                End If
                If status = "" Then

                Else
                    stationNode.Nodes.Add("Status", "Status: " & status, My.Settings.defaultNodeSymbol)
                End If
                ' Local time formatted by the current culture, taken when the node is built rather
                ' than when the packet was received.
                stationNode.Nodes.Add("Timestamp", "Timestamp: " & DateTime.Now, My.Settings.defaultNodeSymbol)
                ' Restores the expansion the user had on the replaced entry, so a repeating beacon
                ' does not collapse an open node.
                If isExpanded Then
                    stationNode.Expand()
                End If

                ' If Mapping only last hosts heard directly, is selected
                ' then Map only directly heard station
                If (suppressMap = False AndAlso ((My.Settings.mapOnlyShowDirectStations = False) Or ((My.Settings.mapOnlyShowDirectStations = True) And (directTransmission = True)) Or stationIsEmergency)) And (callsign <> My.Settings.aprsMyCallsign.Replace("0", "Ø").ToUpper()) Then
                    Call mapStation(callsign, latitude, longitude, symbolCode, symbolTable, course, group, unprotoPath, text, source, isEmergency)
                End If
            Catch ex As Exception
                ' Any failure while building the entry or mapping is logged with the callsign
                ' instead of being raised to the packet handler.
                Log("!!Error in updatePosition. Possible invalid packet : " & ex.Message & ". Callsign= " & callsign)
            End Try
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
    End Sub

    ' Tooltip font depends only on My.Settings.mapTooltipFontSize. It is rarely
    ' changed, so cache the font instead of allocating a new one on every
    ' distance label.
    Private Function GetTooltipFont() As Font
        ' Compares against the setting on every call, so a changed font size takes effect on the
        ' next label without a restart.
        If _tooltipFont Is Nothing OrElse _tooltipFont.Size <> My.Settings.mapTooltipFontSize Then
            If _tooltipFont IsNot Nothing Then _tooltipFont.Dispose()
            _tooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
        End If
        Return _tooltipFont
    End Function

    ' Announce a Mic-E emergency warning. Sounds the configured emergency sound and
    ' logs a warning entry - called for every emergency report that is actually
    ' displayed, so a station repeating the warning keeps re-sounding it.
    Private Sub RaiseEmergencyAlert(ByVal callsign As String, ByVal source As dataSource)
        ' Any failure while playing the sound or writing the event is logged and swallowed, so a
        ' broken sound setting never stops the report from being shown.
        Try
            play(My.Settings.soundAlarm, False)
            Dim sourceLabel As String
            If source = dataSource.APRSIS Then sourceLabel = "APRS-IS" Else sourceLabel = "RF"
            EventsList.Write("Mic-E EMERGENCY status received from " & callsign & " (" & sourceLabel & ").", EventSeverity.Warning)
        Catch ex As Exception
            Log("!!Error in RaiseEmergencyAlert for " & callsign & ": " & ex.Message)
        End Try
    End Sub

    ' Add an "⚠ EMERGENCY" entry to a Last Heard station node.
    Private Sub AddEmergencyNode(ByVal stationNode As TreeNode)
        ' Nodes.Add returns the new child, so its color is set in the same statement.
        stationNode.Nodes.Add("Emergency", "⚠ EMERGENCY", My.Settings.defaultNodeSymbol).ForeColor = EmergencyTextColor
    End Sub

    ' Keep emergency alerts in sync with the current setting. When the setting is
    ' turned off, stations already flagged as emergencies are unflagged; in every
    ' case the map markers of emergency stations follow the setting. Correcting
    ' the list display is the responsibility of the sweep.
    Friend Sub ApplyEmergencyAlertSetting()
        ' Only stations whose stored report carries the emergency flag are touched, and their
        ' marker and filter flag are set to match the setting.
        Try
            Dim alertsEnabled As Boolean = My.Settings.alertOnMicEEmergency
            If Not alertsEnabled Then
                PacketFilterService.ClearStationEmergencies()
            End If
            For Each obj As Object In stations
                Dim stationReport As Report
                stationReport = CType(obj, Report)
                If stationReport.isEmergency Then
                    ' A report may have no map symbol, for example when it was never mapped, so
                    ' the marker update is skipped then.
                    If stationReport.symbol IsNot Nothing Then stationReport.symbol.IsEmergency = alertsEnabled
                    PacketFilterService.SetStationEmergency(stationReport.callsign, alertsEnabled)
                End If
            Next
            SweepStationsForFilter()
        Catch ex As Exception
            Log("!!Error in ApplyEmergencyAlertSetting: " & ex.Message)
        End Try
    End Sub

    ' Color the info line of a station-menu item. The emergency color while the
    ' station is flagged as an emergency, the default color otherwise.
    Private Sub ShowEmergencyInMenuInfoLine(ByVal infoItem As ToolStripItem, ByVal isEmergency As Boolean)
        ' An unset Color is empty, so the item's color seen on the first call becomes the default.
        ' This happens before any emergency color is applied.
        If _stationInfoDefaultColor.IsEmpty Then
            _stationInfoDefaultColor = infoItem.ForeColor
        End If
        infoItem.ForeColor = If(isEmergency, EmergencyTextColor, _stationInfoDefaultColor)
    End Sub

#Region "Station Text menu extras (weather, comment links)"
    '
    ' Shows a station's most recent weather report (if any) as menu items below
    ' the "Station Text..." item. The data is read only.
    '
    Private Sub ShowStationWeatherInMenu(ByVal callsign As String)
        Try
            Dim latestWeather As StationWeather
            ' A station with no stored weather adds nothing to the menu.
            If Not _latestWeather.TryGetValue(callsign, latestWeather) Then Exit Sub

            Dim minutesOld As Double = DateTime.Now.Subtract(latestWeather.ReceivedAt).TotalMinutes
            ' A weather report more the 24 hours old is no longer considered current
            If minutesOld > 1440 Then Exit Sub

            Dim weatherLines As List(Of String) = BuildWeatherMenuLines(latestWeather.Report)
            ' The header is added only when the report gave at least one line to show.
            If weatherLines.Count = 0 Then Exit Sub
            Dim timeAgo As String
            ' Customize time stating for Weather report displayed in Stations Text menu
            If minutesOld < 1 Then
                timeAgo = "< 1 min. ago"
            ElseIf minutesOld < 60 Then
                ' For example, 135.7 minutes is not under 60, so it takes the hour branch:
                ' Fix(135.7 / 60) = 2 and Floor(135.7 Mod 60) = 15, giving "2 hr. 15 min. ago".
                timeAgo = CInt(Math.Floor(minutesOld)).ToString() & " min. ago"
            Else
                timeAgo = Fix(minutesOld / 60).ToString & " hr. " &
                    CInt(Math.Floor(minutesOld Mod 60)).ToString & " min. ago"
            End If
            weatherLines.Insert(0, WeatherIconHeader & "  Weather " & timeAgo)

            ' Offsetting by the extras already inserted puts the weather lines after any link
            ' items added earlier in the same menu opening.
            Dim insertIndex As Integer = ContextMenuStrip1.Items.IndexOf(CommentToolStripMenuItem) + 1 + _stationMenuExtraItems.Count
            ' Read only weather data
            For Each weatherLine In weatherLines
                ' A single "&" in menu text marks a mnemonic, so it is doubled to show literally.
                Dim menuItem As New ToolStripMenuItem(weatherLine.Replace("&", "&&")) With {
                    .BackColor = LastheardToolStripMenuItem.BackColor,
                    .ForeColor = LastheardToolStripMenuItem.ForeColor,
                    .Font = LastheardToolStripMenuItem.Font
                    }
                ' Every inserted item is also recorded in _stationMenuExtraItems. That list is the
                ' only way RemoveStationMenuExtraItems finds and disposes the items when the menu
                ' closes.
                ContextMenuStrip1.Items.Insert(insertIndex, menuItem)
                _stationMenuExtraItems.Add(menuItem)
                insertIndex += 1
            Next
        Catch ex As Exception
            Log("!!Error adding weather to station context menu: " & ex.Message)
        End Try
    End Sub

    Private Sub ShowCommentLinksInMenu(ByVal comment As String)
        Try
            ' Links always start right after the comment item, so each one lands before any
            ' weather lines already inserted and keeps the order found in the comment.
            Dim insertIndex As Integer = ContextMenuStrip1.Items.IndexOf(CommentToolStripMenuItem) + 1
            For Each link As String In FindWebLinks(comment)
                ' For example, a 60-character link shows its first 48 characters plus "…". The
                ' full link stays in the tooltip and is what gets opened.
                Dim displayText As String = If(link.Length > MaximumLinkDisplayLength,
                    link.Substring(0, MaximumLinkDisplayLength) & "…", link)
                Dim menuItem As New ToolStripMenuItem(LinkIcon & "  " & displayText.Replace("&", "&&")) With {
                    .BackColor = LastheardToolStripMenuItem.BackColor,
                    .ForeColor = LinkMenuColor,
                    .Font = New Font(LastheardToolStripMenuItem.Font, FontStyle.Underline),
                    .ToolTipText = link
                }
                ' The link is validated again when clicked, inside OpenWebLink.
                AddHandler menuItem.Click, Sub() OpenWebLink(link)
                ContextMenuStrip1.Items.Insert(insertIndex, menuItem)
                _stationMenuExtraItems.Add(menuItem)
                insertIndex += 1
            Next
        Catch ex As Exception
            Log("!!Error adding comment links to station context menu: " & ex.Message)
        End Try
    End Sub

    '
    ' Returns the web links found in a comment text. Only the http and https
    ' schemes are recognized; a link that starts with "www." and has no scheme
    ' is opened as https. Duplicates are removed, trailing punctuation of a
    ' comment sentence is not part of the link, and an unparseable link never
    ' raises an exception - it is simply not returned. At most three links per
    ' comment are offered, to stop a spammed text line flooding the menu.
    '
    Private Shared Function FindWebLinks(ByVal text As String) As List(Of String)
        Dim links As New List(Of String)
        If String.IsNullOrWhiteSpace(text) Then Return links
        Try
            ' The 200 ms match timeout bounds the time spent on a crafted comment. A timeout ends
            ' the scan, and the links accepted before it are still returned.
            For Each linkMatch As Match In Regex.Matches(text, "(?:https?://|www\.)[^\s<>""']+",
                    RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(200))
                ' Trimming removes any run of sentence punctuation and closing brackets. For
                ' example, a match ending in ")." loses both characters.
                Dim candidate As String = linkMatch.Value.TrimEnd("."c, ","c, ";"c, ":"c,
                    "!"c, "?"c, ")"c, "]"c, "}"c)
                If candidate.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then
                    candidate = "https://" & candidate
                End If
                Dim parsedUri As Uri = Nothing
                If Uri.TryCreate(candidate, UriKind.Absolute, parsedUri) Then
                    ' Only real web addresses - a real web address has a host with a
                    ' dot, e.g. https://aprs.fi.
                    If (parsedUri.Scheme = Uri.UriSchemeHttp OrElse parsedUri.Scheme = Uri.UriSchemeHttps) AndAlso parsedUri.Host.IndexOf("."c) >= 0 Then
                        Dim toAdd As String = candidate
                        ' Duplicates are detected by exact, case-sensitive string comparison.
                        If Not links.Exists(Function(existing) existing = toAdd) Then links.Add(toAdd)
                        ' The cap counts distinct accepted links only, so rejected or repeated
                        ' matches do not use it up.
                        If links.Count >= 3 Then Exit For
                    End If
                End If
            Next
        Catch ex As RegexMatchTimeoutException
            Log("FindWebLinks timed out")
        End Try
        Return links
    End Function

    '
    ' Opens a link in the system default browser. The link is re-validated first,
    ' only http and https links are opened, anything else is silently ignored,
    ' nothing is launched for unsafe schemes.
    '
    Private Sub OpenWebLink(ByVal address As String)
        Try
            Dim parsedUri As Uri = Nothing
            ' Parsing again here means only an absolute http or https address ever reaches
            ' Process.Start, whatever string the menu item carries.
            If Not Uri.TryCreate(address, UriKind.Absolute, parsedUri) OrElse
                    (parsedUri.Scheme <> Uri.UriSchemeHttp AndAlso parsedUri.Scheme <> Uri.UriSchemeHttps) Then
                Exit Sub
            End If
            ' Passing the parsed AbsoluteUri with shell execution hands the address to the
            ' system's default handler for the scheme.
            Process.Start(New ProcessStartInfo(parsedUri.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
            Log("!!Error opening link " & address & ": " & ex.Message)
            ' Unlike the other handlers, this one shows the error to the user as well, because the
            ' failure follows a direct click.
            MessageBox.Show(Me, "The link could not be opened: " & ex.Message, "Open Link", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region  ' station text menu extras

    '
    ' Remove the items the Station Text menu was extended with. They are removed
    ' only after the menu has vanished, while it is open the user may still be
    ' using them.
    '
    Private Sub RemoveStationMenuExtraItems()
        ' Each item is removed from the menu before it is disposed, so the menu never holds a
        ' disposed item.
        For Each menuItem As ToolStripMenuItem In _stationMenuExtraItems
            Dim itemFont As Font = menuItem.Font
            ContextMenuStrip1.Items.Remove(menuItem)
            menuItem.Dispose()
            ' Link items own an underlined font of their own; the shared menu font is kept.
            If itemFont.Underline Then itemFont.Dispose()
        Next
        ' Clearing resets the count that ShowStationWeatherInMenu adds to its insert position on
        ' the next opening.
        _stationMenuExtraItems.Clear()
    End Sub

    ' Release the station-text-menu extras once the menu has closed.
    Private Sub ContextMenuStrip1_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles ContextMenuStrip1.Closed
        ' BeginInvoke queues the removal to run on the UI thread after the Closed event has
        ' finished, not inside it.
        BeginInvoke(New Action(AddressOf RemoveStationMenuExtraItems))
    End Sub

    Private Shared Function TryParseWeatherNumber(ByVal text As String, ByRef value As Double) As Boolean
        ' NumberStyles.Float with the invariant culture accepts a sign, decimal point and
        ' exponent, and always reads "." as the decimal separator. On failure it returns False and
        ' sets value to 0.
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function
End Class
