' Places APRS station position reports on the map overlay and keeps the shared stations
' collection, course cache and tooltip font in step with them. mapStation is the main path: it
' looks up the earlier Report for a callsign, rejects updates that come too fast or imply an
' implausible speed, and removes the old marker and track segments. It then builds a new MapIcon,
' rebuilds the track from the old segments, applies the packet filter and stores a fresh Report
' under the same callsign. Emergency flags live both on each Report and in PacketFilterService,
' and ApplyEmergencyAlertSetting keeps the marker highlight and the filter state matched to the
' user setting. mapMyStation redraws the station's own marker in the same tooltip style.
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports GMap.NET
Imports GMap.NET.ObjectModel
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Upper speed limit used by mapStation's plausibility check, e.g. 10 km covered in 60 s works
    ''' out to 600 km/h and is rejected.
    ''' </summary>
    Private Const MaximumPlausibleSpeedKmh As Double = 500.0

    ''' <summary>
    ''' Keeps one cached font and rebuilds it only when the configured size differs from the cached
    ''' one. Callers take a Clone, so disposing the old cached font here does not touch fonts
    ''' already handed to markers.
    ''' </summary>
    Private Function GetTooltipFont() As Font
        If _tooltipFont Is Nothing OrElse _tooltipFont.Size <> My.Settings.mapTooltipFontSize Then
            If _tooltipFont IsNot Nothing Then
                _tooltipFont.Dispose()
            End If

            _tooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
        End If

        Return _tooltipFont
    End Function

    ''' <summary>
    ''' Sounds the alarm and writes a warning event; any failure is logged and not rethrown, so a
    ''' missing sound cannot break packet processing. Every source other than APRSIS is labelled RF.
    ''' </summary>
    Private Sub RaiseEmergencyAlert(callsign As String, source As dataSource)
        Try
            play(My.Settings.soundAlarm, False)
            Dim sourceName = If(source = dataSource.APRSIS, "APRS-IS", "RF")
            EventsList.Write($"Mic-E EMERGENCY status received from {callsign} ({sourceName}).", EventSeverity.Warning)
        Catch ex As Exception
            Log($"!!Error in RaiseEmergencyAlert for {callsign}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child node keyed "Emergency" under the station's tree node, coloured with
    ''' EmergencyTextColor.
    ''' </summary>
    Private Sub AddEmergencyNode(stationNode As TreeNode)
        Dim emergencyNode = stationNode.Nodes.Add("Emergency", "⚠ EMERGENCY", My.Settings.defaultNodeSymbol)
        emergencyNode.ForeColor = EmergencyTextColor
    End Sub

    ''' <summary>
    ''' Makes the visible emergency state follow the alert setting without changing any
    ''' Report.isEmergency, so turning the setting back on restores the highlights. When alerts are
    ''' off, the filter's emergency list is cleared first. The loop then sets both the marker
    ''' highlight and the filter flag only for stations whose report says they are in emergency. The
    ''' final sweep re-runs the filter so visibility matches the new flags.
    ''' </summary>
    Friend Sub ApplyEmergencyAlertSetting()
        Try
            Dim isEnabled = My.Settings.alertOnMicEEmergency

            If Not isEnabled Then
                PacketFilterService.ClearStationEmergencies()
            End If

            For Each station In stations
                Dim stationReport = CType(station, Report)

                ' Only toggle visual state for stations that know they are in emergency
                If stationReport.isEmergency Then
                    If stationReport.symbol IsNot Nothing Then
                        stationReport.symbol.IsEmergency = isEnabled
                    End If

                    PacketFilterService.SetStationEmergency(stationReport.callsign, isEnabled)
                End If
            Next

            SweepStationsForFilter()
        Catch ex As Exception
            Log($"!!Error in ApplyEmergencyAlertSetting: {ex.Message}")
        End Try
    End Sub

    Private Sub ShowEmergencyInMenuInfoLine(infoItem As ToolStripItem, isEmergency As Boolean)
        ' Remembers the item's original colour the first time, while the field is still empty, so
        ' a later non-emergency call restores that colour instead of leaving it red.
        If _stationInfoDefaultColor.IsEmpty Then
            _stationInfoDefaultColor = infoItem.ForeColor
        End If

        infoItem.ForeColor = If(isEmergency, EmergencyTextColor, _stationInfoDefaultColor)
    End Sub

    ''' <summary>
    ''' Reduces a callsign to its base call and compares it with SpaceStationCallsign, e.g.
    ''' "ab1cd-15" becomes "AB1CD". Null or empty input is never exempt.
    ''' </summary>
    Private Shared Function IsSpeedLimitExempt(callsign As String) As Boolean
        If String.IsNullOrEmpty(callsign) Then Return False

        ' ISS - it is just not fair otherwise

        ' Normalize: Ø → 0, strip SSID
        Dim baseCallsign = callsign.Replace("Ø"c, "0"c).ToUpperInvariant()

        ' The SSID starts at the first hyphen, e.g. "-15"
        Dim hyphenPos = baseCallsign.IndexOf("-"c)
        ' With no hyphen the whole uppercased callsign is kept as the base call.
        If hyphenPos >= 0 Then
            baseCallsign = baseCallsign.Substring(0, hyphenPos)
        End If

        Return baseCallsign = SpaceStationCallsign
    End Function

    ''' <summary>
    ''' Derives a course from the station's last stored position to the new one and returns False
    ''' when no reliable course can be had. The cache matters because a repeat of the same position,
    ''' within about 1 m and within 10 minutes, would otherwise fail the minimum-distance test once
    ''' the stored report already sits at that spot.
    ''' </summary>
    Private Function TryEstimateCourse(callsign As String, latitude As Double, longitude As Double, ByRef course As Integer) As Boolean
        Try
            ' A zero latitude or longitude is treated as no position, and unknown callsigns have
            ' no earlier point to measure from.
            If latitude = 0 OrElse longitude = 0 OrElse Not stations.Contains(callsign) Then Return False

            Dim cached As EstimatedCourse = Nothing
            If _estimatedCourses.TryGetValue(callsign, cached) Then
                Dim cachedDuration = DateTime.Now - cached.EstimatedAt
                If cachedDuration.TotalMinutes <= 10 AndAlso ComputeGreatCircleDistanceKm(cached.Latitude, cached.Longitude, latitude, longitude) < 0.001 Then
                    course = cached.Course
                    Return True
                End If
            End If

            Dim stationReport = CType(stations(callsign), Report)
            If stationReport.latitude = 0 OrElse stationReport.longitude = 0 Then Return False

            Dim duration = DateTime.Now - stationReport.lastHeard
            ' An earlier report older than 10 minutes is too stale to give a heading.
            If duration.TotalMinutes > 10 Then Return False

            ' Moves shorter than EstimatedCourseMinimumDistanceKm are ignored, because small
            ' position jitter would give random headings.
            If ComputeGreatCircleDistanceKm(stationReport.latitude, stationReport.longitude, latitude, longitude) < EstimatedCourseMinimumDistanceKm Then Return False

            Dim tempCourse As Double
            Dim tempDistance As Double
            getCourseAndDistance(stationReport.latitude, stationReport.longitude, 0, latitude, longitude, 0, tempCourse, tempDistance)
            course = CInt(Math.Round(tempCourse))
            ' A rounded course of 0 is reported as 360, so due north is never returned as 0.
            If course = 0 Then course = 360

            ' Pruning runs only once the cache reaches 2000 entries and removes only entries older
            ' than 10 minutes, so a cache full of fresh entries keeps growing. The ToList copy
            ' lets entries be removed without changing the dictionary while it is being
            ' enumerated.
            If _estimatedCourses.Count >= 2000 Then
                Dim cutoff = DateTime.Now.AddMinutes(-10)
                For Each staleEntry In (From entry In _estimatedCourses
                                        Where entry.Value.EstimatedAt < cutoff
                                        Select entry.Key).ToList()
                    _estimatedCourses.Remove(staleEntry)
                Next
            End If

            _estimatedCourses(callsign) = New EstimatedCourse With {
                .Course = course,
                .Latitude = latitude,
                .Longitude = longitude,
                .EstimatedAt = DateTime.Now
            }

            Return True
        Catch ex As Exception
            Log($"!!Error in TryEstimateCourse for {callsign}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces a station's marker and track with the new report. The earlier Report supplies the
    ''' previous position, track colour, tracking flag, tactical callsign and TNC number, and a
    ''' complete new Report is stored at the end.
    ''' </summary>
    Private Sub mapStation(callsign As String,
                           latitude As Double,
                           longitude As Double,
                           symbolCode As String,
                           symbolTable As String,
                           heading As Double,
                           stationGroup As String,
                           stationUnprotoPath As String,
                           stationComment As String,
                           stationSource As dataSource,
                           Optional isEmergency As Boolean = False)
        Dim myPosition As New PointLatLng(latitude, longitude)
        Dim trackEnabled = False
        ' Fixed arrays of 1001 slots hold the track segments. The first Nothing slot marks the end
        ' of the used part, and the new array becomes the report's trackingPolygons.
        Dim oldTrackingPolygons(1000) As GMapPolygon
        Dim newTrackingPolygons(1000) As GMapPolygon
        Dim oldTrackpolygon As GMapPolygon
        Dim firstSighting = True
        Dim tacticalcallsign = ""
        Dim trackingColor As Color = Color.Empty
        Dim lastPosition As PointLatLng
        Dim stationReport As Report
        ' Only AX25TNC packets carry a TNC number; for any other source it stays 0 and is
        ' inherited from the existing report below.
        Dim tncNumber As Integer = If(stationSource = dataSource.AX25TNC, _currentRxTncNumber, 0)
        Dim showThisStation As Boolean

        ' Get information for this station if it exists
        Try
            ' The lookup throws for an unknown callsign, and the catch turns that into a first
            ' sighting that gets the next track colour and tracking when trackAllStations is set.
            stationReport = stations(callsign)
            firstSighting = False
        Catch ex As Exception
            ' Not there, make a new station 

            firstSighting = True
            Log("New station: " & callsign)
            If My.Settings.trackAllStations = True Then
                trackEnabled = True
            End If

            ' Get a new tracking color for this station

            trackingColor = nextTrackingColor()
        End Try

        ' Plausibility checks need an earlier report, so a station's first position is always
        ' accepted.
        If Not firstSighting Then
            ' Check the history, if the data we are going to insert is too quick then blow it off 
            ' as probably garbage and log it
            Dim durationSeconds = (DateTime.Now - stationReport.lastHeard).TotalSeconds
            Dim distance = ComputeGreatCircleDistanceKm(stationReport.latitude, stationReport.longitude, latitude, longitude)
            Dim suspiciousPosition = False
            Dim suspicionReason = ""

            ' Any update under 5 s after the last one is rejected whatever the distance moved.
            If durationSeconds < 5 Then
                suspiciousPosition = True
                suspicionReason = $"another position within 5 s ({distance:F1} km in {durationSeconds:F1} s)"
            ElseIf durationSeconds >= 5 Then
                ' Speed is distance over elapsed hours, e.g. 12 km in 60 s gives 12 / (60 / 3600)
                ' = 720 km/h, which is rejected unless the callsign is exempt.
                Dim speedKmh = distance / (durationSeconds / 3600)
                If speedKmh > MaximumPlausibleSpeedKmh AndAlso Not IsSpeedLimitExempt(callsign) Then
                    suspiciousPosition = True
                    suspicionReason = $"{speedKmh:F0} km/h exceeds limit of {MaximumPlausibleSpeedKmh:F0} km/h"
                End If
            End If

            ' A rejected update keeps the old position, marker and track but still refreshes
            ' last-heard, comment, TNC number and emergency state.
            If suspiciousPosition Then
                Log("Rate limit: Rejected position update for " & callsign _
                    & " — " & suspicionReason _
                    & ". Old: " & stationReport.latitude.ToString("F5") & "," & stationReport.longitude.ToString("F5") _
                    & " Rejected: " & latitude.ToString("F5") & "," & longitude.ToString("F5"))

                ' Keep the old position, but refresh the last-heard timestamp and the other report data.
                stationReport.lastHeard = DateTime.Now
                stationReport.comment = stationComment
                If tncNumber > 0 Then stationReport.tncNumber = tncNumber

                Dim emergencyTransition = (stationReport.isEmergency <> isEmergency)
                stationReport.isEmergency = isEmergency
                If stationReport.symbol IsNot Nothing Then
                    stationReport.symbol.IsEmergency = isEmergency AndAlso My.Settings.alertOnMicEEmergency
                End If
                ' The stored entry is replaced with the updated report under the same key, so the
                ' collection holds the changed values.
                stations.Remove(callsign)
                stations.Add(stationReport, callsign)
                ApplyFilterToStation(stationReport)

                ' Only a change in emergency state needs a repaint, so the marker highlight
                ' appears without the marker moving.
                If Not emergencyTransition Then
                    Return
                End If

                MapControl1.Invalidate()
                Return
            End If
        End If

        ' The filter decision is made now and applied to the new marker and track segments after
        ' they are built.
        showThisStation = PacketFilterService.PassesFilter(callsign, stationGroup, stationUnprotoPath, stationComment, symbolTable, symbolCode, stationSource, GetRxTncNumber(stationSource))

        If Not firstSighting Then
            ' Then this is not the first time we have seen this one
            ' Save, then remove the existing map marker ( but use the old values in the new marker)
            If stationReport.symbol IsNot Nothing Then
                ' The marker's position is preferred as the previous point; the stored coordinates
                ' are used only when the report has no marker.
                lastPosition = stationReport.symbol.Position
            Else
                lastPosition = New PointLatLng(stationReport.latitude, stationReport.longitude)
            End If
            oldTrackingPolygons = stationReport.trackingPolygons


            trackingColor = stationReport.trackingColor
            iconOverlay.Markers.Remove(stationReport.symbol)
            If stationReport.symbol IsNot Nothing Then stationReport.symbol.Dispose()

            trackEnabled = stationReport.trackEnabled
            tacticalcallsign = stationReport.tacticalcallsign
            If tncNumber = 0 Then
                tncNumber = stationReport.tncNumber
            End If

            ' Old segments leave the overlay and their pens are disposed, but the polygon objects
            ' stay in oldTrackingPolygons so their points can be copied into the new track.
            If stationReport.trackingPolygons IsNot Nothing Then
                For Each oldTrackpolygon In stationReport.trackingPolygons
                    If oldTrackpolygon IsNot Nothing Then
                        oldTrackpolygon.Stroke?.Dispose()
                        iconOverlay.Polygons.Remove(oldTrackpolygon)
                    End If
                Next
            End If

            ' Remove this station report from the collection - its symbol is gone
            stations.Remove(callsign)

        End If

        ' Should we center the map on this position report?
        Try
            ' Centering happens only for stations that pass the filter, so hidden stations never
            ' move the map.
            If My.Settings.mapCenterOnReports Then
                If showThisStation Then
                    Try
                        ' Move the map to the most recent report (zoom will not be changed)
                        MapControl1.Position = myPosition
                    Catch ex As Exception
                        Log("!!Error in mapStation. Could not center map on position report: " & ex.Message & ". Callsign= " & callsign)
                    End Try
                End If
            End If
        Catch ex As Exception

        End Try


        ' Place a new marker on the map

        Dim tooltipText As String
        Dim stationMarker As MapIcon

        Try
            ' The tactical callsign, when one is stored, is shown above the real callsign.
            If tacticalcallsign <> "" Then
                tooltipText = tacticalcallsign & vbCrLf & callsign
            Else
                tooltipText = callsign
            End If
            stationMarker = New MapIcon(myPosition, symbolTable, symbolCode, callsign, heading, False)
            stationMarker.ToolTipText = tooltipText
            ' The highlight is shown only while the alert setting is on; the raw flag is stored on
            ' the report either way.
            stationMarker.IsEmergency = isEmergency AndAlso My.Settings.alertOnMicEEmergency

            stationMarker.TooltipStyle = TooltipStyle.Rounded
            stationMarker.TooltipCornerRadius = 0
            stationMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
            ' The opacity setting is a percentage, e.g. 80 becomes 0.8 for both background and
            ' border.
            stationMarker.TooltipBackOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
            stationMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
            stationMarker.TooltipBorderOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
            stationMarker.TooltipBorderWidth = 1
            stationMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
            stationMarker.ToolTipMode = CType(My.Settings.mapToolTipMode, MarkerTooltipMode)
            stationMarker.TooltipLeaderLine = True
            stationMarker.TooltipLeaderLineWidth = 1
            stationMarker.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2)) ' this gets the line to come to the center of the icon


            stationMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
            stationMarker.ToolTip.Format.Alignment = StringAlignment.Center
            ' Each marker gets its own clone, so GetTooltipFont can later dispose its cached font
            ' without breaking this tooltip.
            stationMarker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
            stationMarker.TooltipMaxWidth = 0
            stationMarker.TooltipPaddingH = 3
            stationMarker.TooltipPaddingV = 3

            stationMarker.Tag = callsign
            'tag is used to find the marker in the markers collection when it is time to delete it

            iconOverlay.Markers.Add(stationMarker)

        Catch ex As Exception
            Log("!!Error in mapStation. Could not create the new station icon : " & ex.Message & ". Callsign= " & callsign)
        End Try

        'Add a new polygon if this station has history, is wanted, or if we are set to track all stations

        Dim loopControl As Integer = 1
        Dim trackPolygonsCounter As Integer = 0
        Dim newTrackpointArrayList As New List(Of PointLatLng)

        Try
            ' The newest segment joins the new position to the last one and always takes index 0.
            ' Each older segment is copied into a new polygon one index higher, with a pen built
            ' from the current track opacity and width, so setting changes restyle the whole
            ' track. loopControl caps the total, e.g. with mapTrackPointsMax = 3 the track ends up
            ' with one new and two copied segments.
            If (trackEnabled Or My.Settings.trackAllStations) And Not firstSighting Then

                newTrackpointArrayList.Add(myPosition)
                newTrackpointArrayList.Add(lastPosition)

                newTrackingPolygons(trackPolygonsCounter) = New _
                    GMapPolygon(newTrackpointArrayList, callsign & trackPolygonsCounter.ToString)

                newTrackingPolygons(trackPolygonsCounter).Stroke = New Pen(Color.FromArgb(My.Settings.mapTrackOpacity, trackingColor), My.Settings.mapTrackWidth)
                iconOverlay.Polygons.Add(newTrackingPolygons(trackPolygonsCounter))
                trackPolygonsCounter = trackPolygonsCounter + 1
                newTrackpointArrayList.Clear()

                For Each oldTrackpolygon In oldTrackingPolygons
                    ' The first empty slot ends the old track.
                    If oldTrackpolygon Is Nothing Then Exit For
                    ' Stops copying once the fixed array is full, so older segments beyond its
                    ' capacity are dropped.
                    If trackPolygonsCounter >= newTrackingPolygons.Length Then Exit For

                    For Each point In oldTrackpolygon.Points
                        newTrackpointArrayList.Add(point)
                    Next

                    newTrackingPolygons(trackPolygonsCounter) = New _
                        GMapPolygon(newTrackpointArrayList, callsign & trackPolygonsCounter.ToString)

                    newTrackingPolygons(trackPolygonsCounter).Stroke = New Pen(Color.FromArgb(My.Settings.mapTrackOpacity, trackingColor), My.Settings.mapTrackWidth)
                    iconOverlay.Polygons.Add(newTrackingPolygons(trackPolygonsCounter))
                    trackPolygonsCounter = trackPolygonsCounter + 1
                    loopControl = loopControl + 1
                    If loopControl >= My.Settings.mapTrackPointsMax Then Exit For
                    newTrackpointArrayList.Clear()
                Next oldTrackpolygon
            End If
        Catch ex As Exception
            Log("!!Error in mapStation. Could not create the new tracking polygon: " & ex.Message & ". Callsign= " & callsign)
        End Try

        ' Applies the filter result to the new marker and every rebuilt segment together.
        SetStationMarkerVisibility(stationMarker, newTrackingPolygons, showThisStation)

        ' Save the report in a collection
        Try
            ' A fresh Report is built, so any field not set here does not survive a position
            ' update.
            stationReport = New Report
            stationReport.callsign = callsign
            stationReport.symbol = stationMarker
            stationReport.latitude = latitude
            stationReport.longitude = longitude
            stationReport.lastHeard = DateTime.Now
            stationReport.trackEnabled = trackEnabled
            stationReport.trackingColor = trackingColor
            stationReport.trackingPolygons = newTrackingPolygons
            stationReport.tacticalcallsign = tacticalcallsign
            stationReport.group = stationGroup
            stationReport.unprotoPath = stationUnprotoPath
            stationReport.comment = stationComment
            stationReport.source = stationSource
            stationReport.tncNumber = tncNumber
            stationReport.isEmergency = isEmergency

            stations.Add(stationReport, callsign)
        Catch ex As Exception
            Log("!!Error in mapStation. Could not add to the station collection: " & ex.Message & ". Callsign= " & callsign)
        End Try

    End Sub

    ''' <summary>
    ''' Cycles through 16 colours across all stations by means of a shared counter. After HotPink
    ''' the counter resets to 0, so the 17th new station gets Red again.
    ''' </summary>
    Public Function nextTrackingColor() As Color
        _colorCounter = _colorCounter + 1

        Select Case _colorCounter
            Case 1
                Return Color.Red
            Case 2
                Return Color.Blue
            Case 3
                Return Color.Green
            Case 4
                Return Color.Purple
            Case 5
                Return Color.Cyan
            Case 6
                Return Color.DeepPink
            Case 7
                Return Color.GreenYellow
            Case 8
                Return Color.DarkRed
            Case 9
                Return Color.DarkBlue
            Case 10
                Return Color.DarkGreen
            Case 11
                Return Color.DarkMagenta
            Case 12
                Return Color.BlueViolet
            Case 13
                Return Color.Crimson
            Case 14
                Return Color.DeepSkyBlue
            Case 15
                Return Color.IndianRed
            Case 16
                _colorCounter = 0
                Return Color.HotPink

        End Select
    End Function

    Private Sub LogMapCenteringDiagnostics(context As String)
        ' Runs only with debugging enabled. Each probe has its own Try, so one failing value is
        ' logged as an error and the rest of the line is still written.
        If Not My.Settings.debugOn Then Return

        Try
            Dim sb As New Text.StringBuilder()
            sb.Append("MapDiag [" & context & "]: ")
            sb.Append("MapControl1.Size=" & MapControl1.Width & "x" & MapControl1.Height & ", ")
            sb.Append("Form.Size=" & Me.Size.Width & "x" & Me.Size.Height & ", ")
            sb.Append("Form.ClientSize=" & Me.ClientSize.Width & "x" & Me.ClientSize.Height & ", ")
            sb.Append("Form.WindowState=" & Me.WindowState.ToString() & ", ")

            Try
                sb.Append("Control.DeviceDpi=" & Me.DeviceDpi & ", ")
            Catch ex As Exception
                sb.Append("Control.DeviceDpi=<error: " & ex.Message & ">, ")
            End Try

            Try
                Using g = Me.CreateGraphics()
                    sb.Append("GDI.DpiX=" & g.DpiX & ", GDI.DpiY=" & g.DpiY & ", ")
                End Using
            Catch ex As Exception
                sb.Append("GDI.Dpi=<error: " & ex.Message & ">, ")
            End Try

            Try
                Dim s = Screen.FromControl(Me)
                sb.Append("Screen.Bounds=" & s.Bounds.ToString() & ", Screen.WorkingArea=" & s.WorkingArea.ToString() & ", ")
            Catch ex As Exception
                sb.Append("Screen=<error: " & ex.Message & ">, ")
            End Try

            sb.Append("MapControl1.Position=" & MapControl1.Position.Lat.ToString("0.000000") & "," & MapControl1.Position.Lng.ToString("0.000000") & ", ")
            sb.Append("_myLatitude/_myLongitude=" & _myLatitude.ToString("0.000000") & "," & _myLongitude.ToString("0.000000") & ", ")
            sb.Append("Settings.mainWindowSize=" & My.Settings.mainWindowSize.ToString() & ", ")

            Try
                ' Reads non-public fields of GMapControl's Core through reflection; a field that
                ' cannot be found is printed as "?" instead of failing.
                Dim coreField = GetType(GMapControl).GetField("Core", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Dim core = coreField?.GetValue(MapControl1)
                If core IsNot Nothing Then
                    Dim coreType = core.GetType()
                    Dim widthField = coreType.GetField("Width", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim heightField = coreType.GetField("Height", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim renderOffsetField = coreType.GetField("RenderOffset", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim isStartedField = coreType.GetField("IsStarted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    sb.Append("Core.Width=" & If(widthField Is Nothing, "?", widthField.GetValue(core).ToString()) & ", ")
                    sb.Append("Core.Height=" & If(heightField Is Nothing, "?", heightField.GetValue(core).ToString()) & ", ")
                    sb.Append("Core.RenderOffset=" & If(renderOffsetField Is Nothing, "?", renderOffsetField.GetValue(core).ToString()) & ", ")
                    sb.Append("Core.IsStarted=" & If(isStartedField Is Nothing, "?", isStartedField.GetValue(core).ToString()))
                Else
                    sb.Append("Core=<reflection returned Nothing>")
                End If
            Catch ex As Exception
                sb.Append("Core=<reflection error: " & ex.Message & ">")
            End Try

            Log(sb.ToString())
        Catch ex As Exception
            Log("!!Error in LogMapCenteringDiagnostics: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the station's own marker from _myLatitude, _myLongitude and _myHeading. The old
    ''' marker is removed and disposed first, so only one own-position marker stays on the overlay.
    ''' Errors in either step are swallowed silently.
    ''' </summary>
    Public Sub mapMyStation()
        Try
            ' Remove my current position marker if I have one displayed on the map already.
            iconOverlay.Markers.Remove(myMarker)
            myMarker?.Dispose()
            myMarker = Nothing
        Catch
        End Try

        Try
            ' Mark my current position
            myMarker = New MapIcon(New PointLatLng(_myLatitude, _myLongitude), Mid(My.Settings.aprsMySymbol, 1, 1), Mid(My.Settings.aprsMySymbol, 2, 1), "My position", _myHeading, True)
            myMarker.Tag = "mypos"

            myMarker.TooltipStyle = TooltipStyle.Rounded
            myMarker.TooltipCornerRadius = 0
            myMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
            myMarker.TooltipBackOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
            myMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
            myMarker.TooltipBorderOpacity = CSng(My.Settings.mapTooltipOpacity / 100)
            myMarker.TooltipBorderWidth = 1
            myMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
            myMarker.TooltipLeaderLine = True
            myMarker.TooltipLeaderLineWidth = 1
            myMarker.TooltipLeaderLineAnchorOffset = New Point(CInt(My.Settings.mapIconSizeInPixels / 2), CInt(My.Settings.mapIconSizeInPixels / 2)) ' this gets the line to come to the center of the icon


            myMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
            myMarker.ToolTip.Format.Alignment = StringAlignment.Center
            myMarker.TooltipFont = CType(GetTooltipFont().Clone(), Font)
            myMarker.TooltipMaxWidth = 0
            myMarker.TooltipPaddingH = 3
            myMarker.TooltipPaddingV = 3

            iconOverlay.Markers.Add(myMarker)
            ' Zeros in the callsign are shown as Ø, the reverse of the mapping IsSpeedLimitExempt
            ' applies.
            myMarker.ToolTipText = "My Position" & vbCrLf & My.Settings.aprsMyCallsign.Replace("0", "Ø")
            ' Unlike station markers, which use the mapToolTipMode setting, the own marker always
            ' shows its tooltip only on mouse-over.
            myMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver

        Catch
        End Try

    End Sub

End Class
