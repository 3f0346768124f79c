Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports GMap.NET
Imports GMap.NET.ObjectModel
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.ToolTips
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports System.Globalization.CultureInfo
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter


    ' Stations that are permitted to travel faster than the plausibility speed
    ' limit (currently only the Space Station / ISS on APRS-IS).

    ' Two positions closer together than this are treated as GPS jitter; no
    ' course is derived for those tiny movements.

    ' Cache of the most recently estimated course per station.

    ''' <summary>
    ''' Builds up to five text lines (conditions, wind, rain, snow), each added only when at least
    ''' one of its readings parses, so a report with no usable numbers gives an empty list rather
    ''' than Nothing.
    ''' </summary>
    Private Function BuildWeatherMenuLines(report As Weather) As List(Of String)
        Dim lines As New List(Of String)()
        Dim value As Double

        ' Temperature, humidity and barometer all fit on one crammed line
        Dim conditionParts As New List(Of String)()
        ' Each reading is parsed on its own, so one missing or malformed field drops only that
        ' part of the line.
        If TryParseWeatherNumber(report.Temperature, value) Then
            Dim temperatureText As String
            If _metric Then
                ' Input is always Fahrenheit, so the imperial branch prints the parsed value as it
                ' stands and only the metric branch converts.
                temperatureText = convertFahrenheittoCelsius(value).ToString("0") & " °C"
            Else
                temperatureText = value.ToString("0") & " °F"
            End If
            conditionParts.Add(WeatherIconTemperature & " " & temperatureText)
        End If
        If TryParseWeatherNumber(report.Humidity, value) Then
            conditionParts.Add(WeatherIconHumidity & " " & value.ToString("0") & " %")
        End If
        If TryParseWeatherNumber(report.Pressure, value) Then
            ' The raw pressure is in tenths of a millibar, so a reading of 10132 is shown as
            ' 1013.2 mBar.
            conditionParts.Add(WeatherIconBarometer & " " & (value / 10).ToString("0.0") & " mBar")
        End If
        If conditionParts.Count > 0 Then
            lines.Add(String.Join("  ·  ", conditionParts))
        End If

        ' Wind: direction, speed and gusts share one line (direction + speed as
        ' in other weather apps, gusts appended when reported)
        Dim windParts As New List(Of String)()
        ' value is reused for several readings, so the direction is captured in hasDirection and
        ' windDirectionText before value is overwritten further down.
        Dim hasDirection As Boolean = TryParseWeatherNumber(report.WindDirection, value)
        Dim windDirectionText As String = ""
        If hasDirection Then
            ' Pads the direction to three digits, so 45 becomes "045°", and then appends the
            ' CourseToCardinal text for the same angle.
            windDirectionText = CInt(value).ToString("000") & "° " & CourseToCardinal(value)
        End If
        Dim speed As Double
        If TryParseWeatherNumber(report.WindSpeed, speed) Then
            ' With both readings the text is "<direction> at <speed>". With speed only it is just
            ' the speed. Direction alone is handled by the ElseIf below.
            windParts.Add((If(hasDirection, windDirectionText & " at ", "")) & FormatWindSpeed(speed))
        ElseIf hasDirection Then
            windParts.Add(windDirectionText)
        End If
        Dim gust As Double
        ' Gusts get their own comma-separated part, so a full line reads "<direction> at <speed>,
        ' gusts <speed>".
        If TryParseWeatherNumber(report.Gust, gust) Then
            windParts.Add("gusts " & FormatWindSpeed(gust))
        End If
        If windParts.Count > 0 Then
            lines.Add(WeatherIconWind & " " & String.Join(", ", windParts))
        End If

        ' Rainfall periods all fit on one crammed line, using the
        ' temperature-style " · " separator
        Dim rainParts As New List(Of String)()
        If TryParseWeatherNumber(report.RainfallHour, value) Then
            ' Rainfall counters are hundredths of an inch, so 25 becomes 0.25 in, or the metric
            ' equivalent, before formatting.
            rainParts.Add(FormatRainfall(value / 100) & " last hour")
        End If
        If TryParseWeatherNumber(report.Rainfall24Hours, value) Then
            rainParts.Add(FormatRainfall(value / 100) & " last 24 hours")
        End If
        If TryParseWeatherNumber(report.RainfallMidnight, value) Then
            rainParts.Add(FormatRainfall(value / 100) & " since midnight")
        End If
        If rainParts.Count > 0 Then
            lines.Add(WeatherIconRain & " " & String.Join("  ·  ", rainParts))
        End If

        ' Unlike rain, snowfall is passed to FormatRainfall without dividing by 100, so the raw
        ' number is treated as inches.
        If TryParseWeatherNumber(report.Snowfall, value) Then
            lines.Add(WeatherIconSnow & " " & FormatRainfall(value) & " snow")
        End If

        Return lines
    End Function

    ''' <summary>
    ''' Takes the wind speed in mph and rounds it to a whole number in either unit. The metric
    ''' branch goes through convertMilesToKilometers.
    ''' </summary>
    Private Shared Function FormatWindSpeed(milesPerHour As Double) As String
        If Not _metric Then
            Return milesPerHour.ToString("0") & " mph"
        End If
        Return convertMilesToKilometers(milesPerHour).ToString("0") & " km/h"
    End Function

    ''' <summary>
    ''' Takes inches. Imperial output keeps two decimals (0.25 in) and metric keeps one decimal of
    ''' centimetres from convertInchestoCm.
    ''' </summary>
    Private Shared Function FormatRainfall(inches As Double) As String
        If Not _metric Then
            Return inches.ToString("0.00") & " in"
        End If
        Return convertInchestoCm(inches).ToString("0.0") & " cm"
    End Function

    ''' <summary>
    ''' Decides whether a callsign may break the speed limit in mapStation. Null or empty callsigns
    ''' are never exempt.
    ''' </summary>
    Private Shared Function IsSpeedLimitExempt(callsign As String) As Boolean
        If String.IsNullOrEmpty(callsign) Then Return False
        ' Upper-cases and then replaces a slashed Ø with the digit 0, so "rsøiss" and "RS0ISS"
        ' compare equal.
        Dim normalized As String = callsign.ToUpperInvariant().Replace("Ø"c, "0"c)
        Dim dashIndex As Integer = normalized.IndexOf("-"c)
        ' Drops any SSID suffix, so "RS0ISS-4" is matched as "RS0ISS".
        If dashIndex >= 0 Then normalized = normalized.Substring(0, dashIndex)
        Return normalized = SpaceStationCallsign
    End Function

    ' Returns True and stores the computed course when the station's
    ' effective travel direction could be determined from the last known
    ' position of the same station. The direction reflects the station's
    ' actual travel direction, not the bearing from our location.
    Private Function TryEstimateCourse(callsign As String, latitude As Double, longitude As Double,
                                       ByRef course As Integer) As Boolean
        ' Any exception is logged and reported as False, so a caller never sees a throw from this
        ' method.
        Try
            ' A latitude or longitude of exactly 0 counts as "no position". An unknown station has
            ' no earlier fix to measure from.
            If latitude = 0.0 OrElse longitude = 0.0 OrElse Not stations.Contains(callsign) Then
                Return False
            End If

            ' If we already estimated a course for this station at effectively
            ' the same spot recently, reuse it instead of dropping the station.
            ' A tight position tolerance prevents an irrelevant sporadic
            ' position (seen on a repeater site or long waiting at a traffic
            ' light, for example) from reusing a stale estimated direction.
            Dim cachedCourse As EstimatedCourse = Nothing
            ' A cached course is reused only if it is at most 10 minutes old and the new fix lies
            ' within 0.001 km (1 m) of where that course was computed.
            If _estimatedCourses.TryGetValue(callsign, cachedCourse) Then
                Dim estimatedCourseAge As TimeSpan = DateTime.Now - cachedCourse.EstimatedAt
                If estimatedCourseAge.TotalMinutes <= 10.0 AndAlso
                   ComputeGreatCircleDistanceKm(cachedCourse.Latitude, cachedCourse.Longitude, latitude, longitude) < 0.001 Then
                    course = cachedCourse.Course
                    Return True
                End If
            End If

            ' The station's stored Report still holds its previous fix. This must run before
            ' mapStation stores the new position, or the distance below would be zero and no
            ' course would be found.
            Dim previousReport = DirectCast(
                If(stations.Item(callsign), New Report()), Report)

            If previousReport.latitude = 0.0 OrElse previousReport.longitude = 0.0 Then Return False

            ' Require the previous position to be recent enough
            Dim elapsed As TimeSpan = DateTime.Now - previousReport.lastHeard
            ' A previous fix more than 10 minutes old is too stale to derive a direction from.
            If elapsed.TotalMinutes > 10.0 Then Return False

            ' Require a minimum movement distance
            Dim movedKm As Double = ComputeGreatCircleDistanceKm(
                previousReport.latitude, previousReport.longitude, latitude, longitude)
            ' Movements under 0.05 km are ignored. For example, 30 m between fixes returns False
            ' and leaves the cache untouched.
            If movedKm < EstimatedCourseMinimumDistanceKm Then Return False

            Dim dx As Double
            Dim dy As Double
            ' The first output is taken as the course in degrees from the previous fix to the new
            ' one. The second output is not used here.
            getCourseAndDistance(
                previousReport.latitude, previousReport.longitude, 0.0,
                latitude, longitude, 0.0,
                dx, dy)
            ' CInt rounds to the nearest whole degree, so 0.4° becomes 0 and is then stored as 360
            ' by the check below.
            course = CInt(dx)
            ' 0 is reserved for "no heading reported", so
            ' map a computed heading of exactly 0 to the equivalent 360.
            If course = 0 Then course = 360

            ' Bound memory: once the cache grows large, drop entries older
            ' than 10 minutes.
            If _estimatedCourses.Count >= 2000 Then
                ' Pruning runs only when the cache has 2000 or more entries, and removes only
                ' entries older than 10 minutes. If every entry is recent, nothing is removed.
                Dim cutoff As DateTime = DateTime.Now.AddMinutes(-10)
                ' Keys are copied into a list first, so entries can be removed without changing
                ' the dictionary while it is being enumerated.
                For Each staleEntry In _estimatedCourses.Where(
                        Function(entry) entry.Value.EstimatedAt < cutoff).Select(
                        Function(entry) entry.Key).ToList()
                    _estimatedCourses.Remove(staleEntry)
                Next
            End If

            ' Stores the new course together with the position it belongs to, which the 1 m reuse
            ' check above compares against.
            _estimatedCourses(callsign) = New EstimatedCourse() With {
                .Course = course,
                .Latitude = latitude,
                .Longitude = longitude,
                .EstimatedAt = DateTime.Now}
            ' The course has been written to the ByRef parameter only on True paths; on False
            ' paths the caller's value is left as it was.
            Return True
        Catch ex As Exception
            log("!!Error in TryEstimateCourse for " & callsign & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a station or replaces its marker. An existing station keeps its colour, tracking flag,
    ''' tactical callsign and TNC number, and its Report is rebuilt and re-added under the callsign
    ''' key.
    ''' </summary>
    Private Sub mapStation(ByVal callsign As String, ByVal latitude As Double, ByVal longitude As Double, ByVal symbolCode As String, ByVal symbolTable As String, ByVal heading As Double, ByVal stationGroup As String, ByVal stationUnprotoPath As String, ByVal stationComment As String, ByVal stationSource As dataSource, Optional ByVal isEmergency As Boolean = False)
        'show a station on the map or update its position if it's already being displayed
        Dim thisPosition As New PointLatLng(latitude, longitude)
        Dim b_trackButtonPressed As Boolean = False
        ' Sized 0 to 1000, which is 1001 slots. For an existing station the first array is
        ' replaced by the station's stored polygons, and the second receives the rebuilt track.
        Dim trackingPolygonsStations(1000) As GMapPolygon
        Dim trackingPolygonsMyPosition(1000) As GMapPolygon
        Dim trackingPolygonStation As GMapPolygon
        Dim newStation As Boolean = True
        Dim tacticalcallsign As String = ""
        Dim currentStationr As Report
        Dim marker As MapIcon
        Dim previousPosition As PointLatLng
        Dim stationColor As Color = Color.Empty
        ' Only RF reports carry the current receiving TNC number. Any other source gives 0.
        Dim tncNumber As Integer = If(stationSource = dataSource.rf, _currentRxTncNumber, 0)

        ' A missing key makes Collection.Item throw, and that exception is how a new station is
        ' detected. A new station gets the next tracking colour and is tracked if trackAllStations
        ' is set.
        Try
            'previous position of this station to draw a tracking polygon, read from the collection
            currentStationr = DirectCast(stations.Item(callsign), Report)
            newStation = False
        Catch ex As Exception
            newStation = True
            log("New station: " & callsign)
            If My.Settings.trackAllStations = True Then
                b_trackButtonPressed = True
            End If
            stationColor = nextTrackingColor()
        End Try

        ' Reject garbage position updates whose implied travel speed is above the
        ' maximum plausible speed (with the Space Station exempt).
        If Not newStation Then
            ' Speed is measured from the last accepted report to the stored position, neither of
            ' which a rejection changes.
            Dim elapsedSeconds As Double = (DateTime.Now - currentStationr.lastHeard).TotalSeconds
            Dim movedKm As Double = ComputeGreatCircleDistanceKm(currentStationr.latitude, currentStationr.longitude, latitude, longitude)

            Dim shouldRejectPosition As Boolean = False
            Dim rejectionReason As String = ""
            ' Any second report within 5 s is rejected, even if the station did not move at all.
            If elapsedSeconds < 5.0 Then
                ' Guard against second or third positions within 5 seconds
                shouldRejectPosition = True
                rejectionReason = $"another position within 5 s ({movedKm:F1} km in {elapsedSeconds:F1} s)"
            ElseIf elapsedSeconds >= 5.0 Then
                ' For example, 3 km in 10 s gives 3 / (10 / 3600) = 1080 km/h, which is rejected.
                ' 1 km in 60 s gives 60 km/h, which is accepted.
                Dim impliedSpeedKmh As Double = movedKm / (elapsedSeconds / 3600.0)
                If impliedSpeedKmh > MaximumPlausibleSpeedKmh AndAlso Not IsSpeedLimitExempt(callsign) Then
                    shouldRejectPosition = True
                    rejectionReason = $"{impliedSpeedKmh:F0} km/h exceeds limit of {MaximumPlausibleSpeedKmh:F0} km/h"
                End If
            End If

            ' A rejected report still refreshes the comment, the TNC number and the emergency
            ' flag. The position, lastHeard and marker stay as they were.
            If shouldRejectPosition Then
                log("Rate limit: Rejected position update for " & callsign & " — " & rejectionReason & ". Old: " & currentStationr.latitude.ToString("F5") & "," & currentStationr.longitude.ToString("F5") & " Rejected: " & latitude.ToString("F5") & "," & longitude.ToString("F5"))
                currentStationr.comment = stationComment
                If tncNumber > 0 Then currentStationr.tncNumber = tncNumber
                Dim emergencyChanged As Boolean = currentStationr.isEmergency <> isEmergency
                currentStationr.isEmergency = isEmergency
                If currentStationr.symbol IsNot Nothing Then
                    currentStationr.symbol.IsEmergency = isEmergency AndAlso My.Settings.alertOnMicEEmergency
                End If
                ' Remove and Add write the modified Report back under the same key, and
                ' ApplyFilterToStation then re-evaluates its visibility.
                stations.Remove(callsign)
                stations.Add(currentStationr, callsign)
                ApplyFilterToStation(currentStationr)
                ' Redraws the map only when the emergency state actually changed, so the marker's
                ' emergency display updates.
                If emergencyChanged Then
                    MapControl1.Invalidate()
                End If
                Exit Sub ' Ignore this update
            End If
        End If

        ' Decide whether this station's icon and tracking are rendered on the
        ' map (subject to the callsign / unproto / comment filters) or merely
        ' tracked in the background. Existing stations that were previously
        ' hidden by the filter are promoted to the map once they pass.
        Dim passesFilter As Boolean = PacketFilterService.PassesFilter(callsign, stationGroup, stationUnprotoPath, stationComment, symbolTable, symbolCode, stationSource, GetRxTncNumber(stationSource))
        ' Local weather echoes are always kept off the map, whatever the filter says.
        If IsLocalWeatherEcho(callsign) Then
            passesFilter = False
        End If


        'Station already exists - get it's current tracking information, then remove the existing station marker and tracking polygon
        If Not newStation Then
            ' The old marker's position becomes the start of the newest track segment drawn below.
            previousPosition = If(currentStationr.symbol IsNot Nothing, currentStationr.symbol.Position, New PointLatLng(currentStationr.latitude, currentStationr.longitude))
            trackingPolygonsStations = currentStationr.trackingPolygons
            stationColor = currentStationr.trackingColor
            ' The old marker and its tracking polygons leave the overlay and their resources are
            ' disposed. The polygons' points are still read later to rebuild the track.
            iconOverlay.Markers.Remove(currentStationr.symbol)
            currentStationr.symbol?.Dispose()
            b_trackButtonPressed = currentStationr.trackEnabled
            tacticalcallsign = currentStationr.tacticalcallsign
            'Preserve the primary TNC number across the remove/re-add cycle
            If tncNumber = 0 Then tncNumber = currentStationr.tncNumber

            If currentStationr.trackingPolygons IsNot Nothing Then
                For Each trackingPolygonStation In currentStationr.trackingPolygons
                    If trackingPolygonStation IsNot Nothing Then
                        trackingPolygonStation.Stroke?.Dispose()
                        iconOverlay.Polygons.Remove(trackingPolygonStation)
                    End If
                Next
            End If

            ' The key has to be removed here so the Add at the end of this method does not fail on
            ' a duplicate callsign.
            stations.Remove(callsign)
        End If

        Try
            ' Centering follows every accepted report, but only for stations that pass the filter,
            ' so hidden stations never move the view.
            If My.Settings.mapCenterOnReports = True Then
                If passesFilter Then
                    'center map on every received position report
                    Try
                        MapControl1.Position = New PointLatLng(latitude, longitude)
                    Catch ex As Exception
                        log("!!Error in mapStation. Could not center map on position report: " & ex.Message & ". Callsign= " & callsign)
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try

        ' Create the new icon on the map
        Try
            Dim newToolTip As String
            ' A station with a tactical callsign shows it on the first tooltip line and the real
            ' callsign on the second.
            If tacticalcallsign <> "" Then
                newToolTip = tacticalcallsign & vbCrLf & callsign
            Else
                newToolTip = callsign
            End If

            marker = New MapIcon(thisPosition, symbolTable, symbolCode, callsign, heading, False)
            marker.ToolTipText = newToolTip
            marker.IsEmergency = isEmergency AndAlso My.Settings.alertOnMicEEmergency
            marker.TooltipStyle = TooltipStyle.Rounded 'tooltips are balloons (TooltipStyle.Triangle) or squared or rounded rectangles
            marker.TooltipCornerRadius = 0.0
            marker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor 'background color of the tooltip rectangle
            ' Opacity settings are percentages, so 80 becomes 0.8.
            marker.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100 'opacity of the tooptip background
            marker.TooltipBorderColor = My.Settings.mapTooltipBorderColor 'color of the tooltip rectangle line
            marker.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100 'opacity of the tooptip border
            marker.TooltipBorderWidth = 1 'width of the tooltip rectangle line
            marker.TooltipTextColor = My.Settings.mapTooltipFontColor 'color of the tooltip font
            marker.ToolTipMode = My.Settings.mapToolTipMode 'tooltip mode
            marker.TooltipLeaderLine = True 'draw a line from the anchor point to the tooltip window
            marker.TooltipLeaderLineWidth = 1 'width of the leaderline
            ' Half the icon size in both directions. A 32-pixel icon anchors the leader line at
            ' (16, 16), the icon's centre.
            marker.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
            marker.ToolTip.Format.LineAlignment = StringAlignment.Center 'text alignment within the tooltip window
            marker.ToolTip.Format.Alignment = StringAlignment.Center 'text alignment within the tooltip window
            ' Each marker gets its own copy of the tooltip font, independent of the shared one
            ' returned by GetTooltipFont.
            marker.TooltipFont = DirectCast(GetTooltipFont().Clone(), Font)
            marker.TooltipMaxWidth = 0 'Sets the maximum width of the tooltip window. If text is longer, it will wrap. If set to zero, the window is only as wide as the text.
            marker.TooltipPaddingH = 3 'Sets amount to pad the edges of the tooltip window in the horizontal direction.
            marker.TooltipPaddingV = 3 'Sets amount to pad the edges of the tooltip window in the vertical direction.

            ' The callsign in Tag identifies station markers, while our own marker is tagged
            ' "mypos".
            marker.Tag = callsign
            iconOverlay.Markers.Add(marker)
        Catch ex As Exception
            log("!!Error in mapStation. Could not create the new station icon : " & ex.Message & ". Callsign= " & callsign)
        End Try

        'create tracking line
        Dim polylinePointCount As Integer = 1 'number of points in the current course
        Dim nextPolyline As Integer = 0 'number of the current polygon line starting at 0
        Dim pointOfPolyline As New List(Of PointLatLng)()
        Try
            ' Tracks are drawn only for existing stations. A new station has no previous position,
            ' so its first report draws nothing.
            If (b_trackButtonPressed Or My.Settings.trackAllStations) And Not newStation Then
                'draw tracking polygon for the selected station
                'add the previous posistion of the tracked station and the new one
                pointOfPolyline.Add(thisPosition)
                ' The newest segment runs from the new position back to the old marker position
                ' and takes slot 0 of the new array.
                pointOfPolyline.Add(previousPosition)
                trackingPolygonsMyPosition(nextPolyline) = New GMapPolygon(pointOfPolyline, callsign & nextPolyline.ToString)
                trackingPolygonsMyPosition(nextPolyline).Stroke = New Pen(Color.FromArgb(My.Settings.mapTrackOpacity, stationColor), My.Settings.mapTrackWidth)
                iconOverlay.Polygons.Add(trackingPolygonsMyPosition(nextPolyline))
                nextPolyline += 1
                'clear the point-of-polyline collection before adding existing polyline points
                pointOfPolyline.Clear()

                ' Each older polygon is copied one slot further along, so the track ages by one
                ' segment per report and the oldest falls off once a limit is reached.
                For Each trackingPolygonStation In trackingPolygonsStations
                    ' A Nothing entry marks the end of the stored track. The array bound caps it
                    ' at 1001 segments.
                    If trackingPolygonStation Is Nothing OrElse nextPolyline >= trackingPolygonsMyPosition.Length Then Exit For
                    For Each polyPoint In trackingPolygonStation.Points
                        pointOfPolyline.Add(polyPoint)
                    Next
                    trackingPolygonsMyPosition(nextPolyline) = New GMapPolygon(pointOfPolyline, callsign & nextPolyline.ToString)
                    trackingPolygonsMyPosition(nextPolyline).Stroke = New Pen(Color.FromArgb(My.Settings.mapTrackOpacity, stationColor), My.Settings.mapTrackWidth)
                    iconOverlay.Polygons.Add(trackingPolygonsMyPosition(nextPolyline))
                    nextPolyline += 1 'increment line counter for the next polyline
                    polylinePointCount += 1 'increment total number of polygon points
                    ' polylinePointCount starts at 1 for the newest segment. With
                    ' mapTrackPointsMax = 3, two older segments are copied and the rest are left
                    ' off the map.
                    If polylinePointCount >= My.Settings.mapTrackPointsMax Then Exit For
                    'clear the point-of-polyline collection before adding another iteration of polyline points to it
                    pointOfPolyline.Clear()
                Next
            End If
        Catch ex As Exception
            log("!!Error in mapStation. Could not create the new tracking polygon: " & ex.Message & ". Callsign= " & callsign)
        End Try

        ' Hide the marker and tracking polygon from the map if station is filtered (below filter will add it back to collection)
        SetStationMarkerVisibility(marker, trackingPolygonsMyPosition, passesFilter)

        'Add the station and all associated information to the updated collection
        Try
            ' The record is rebuilt from scratch with the new marker and track, so nothing from
            ' the removed entry carries over except the values captured earlier.
            currentStationr = Nothing
            currentStationr.callsign = callsign
            currentStationr.symbol = marker
            currentStationr.latitude = latitude
            currentStationr.longitude = longitude
            currentStationr.lastHeard = DateTime.Now
            currentStationr.trackEnabled = b_trackButtonPressed
            currentStationr.trackingColor = stationColor
            currentStationr.trackingPolygons = trackingPolygonsMyPosition
            currentStationr.tacticalcallsign = tacticalcallsign
            currentStationr.group = stationGroup
            currentStationr.unprotoPath = stationUnprotoPath
            currentStationr.comment = stationComment
            currentStationr.source = stationSource
            currentStationr.tncNumber = tncNumber
            currentStationr.isEmergency = isEmergency
            ' Add uses the callsign as key. Both earlier paths removed that key, so it is free
            ' here.
            stations.Add(currentStationr, callsign)
        Catch ex As Exception
            log("!!Error in mapStation. Could not add to the station collection: " & ex.Message & ". Callsign= " & callsign)
        End Try

    End Sub

    ''' <summary>
    ''' Advances the shared counter and picks one of 16 fixed colours. On 16 the counter resets to
    ''' 0, so the next call returns Red again. A counter value outside 1 to 16 matches no case and
    ''' yields the default Color.Empty.
    ''' </summary>
    Public Function nextTrackingColor() As Color
        _colorCounter += 1
        Select Case _colorCounter
            Case 1
                nextTrackingColor = Color.Red
            Case 2
                nextTrackingColor = Color.Blue
            Case 3
                nextTrackingColor = Color.Green
            Case 4
                nextTrackingColor = Color.Purple
            Case 5
                nextTrackingColor = Color.Cyan
            Case 6
                nextTrackingColor = Color.DeepPink
            Case 7
                nextTrackingColor = Color.GreenYellow
            Case 8
                nextTrackingColor = Color.DarkRed
            Case 9
                nextTrackingColor = Color.DarkBlue
            Case 10
                nextTrackingColor = Color.DarkGreen
            Case 11
                nextTrackingColor = Color.DarkMagenta
            Case 12
                nextTrackingColor = Color.BlueViolet
            Case 13
                nextTrackingColor = Color.Crimson
            Case 14
                nextTrackingColor = Color.DeepSkyBlue
            Case 15
                nextTrackingColor = Color.IndianRed
            Case 16
                _colorCounter = 0
                nextTrackingColor = Color.HotPink
        End Select
    End Function

    Private Sub LogMapCenteringDiagnostics(ByVal context As String)
        ' Logs the values that determine the GMap.NET center point at a given
        ' moment, so we can diagnose in the field (different Windows scaling
        ' setups, slow computers, ...) why the map center occasionally drifts
        ' toward the bottom-left instead of the exact center of the map.
        If Not My.Settings.debugOn Then Return
        ' Each probe sits in its own Try, so one failure is written into the message and the
        ' remaining values are still logged.
        Try
            Dim builder As New System.Text.StringBuilder()
            builder.Append("MapDiag [" & context & "]: ")
            builder.Append("MapControl1.Size=" & MapControl1.Width & "x" & MapControl1.Height & ", ")
            builder.Append("Form.Size=" & Me.Size.Width & "x" & Me.Size.Height & ", ")
            builder.Append("Form.ClientSize=" & Me.ClientSize.Width & "x" & Me.ClientSize.Height & ", ")
            builder.Append("Form.WindowState=" & Me.WindowState.ToString() & ", ")

            ' Control.DeviceDpi is available on .NET Framework 4.7+ and reflects
            ' the actual DPI Windows used when the control was created/laid out.
            Try
                ' DPI is read from the control, from a GDI surface and from the current screen.
                ' Comparing the three in one entry shows scaling mismatches.
                builder.Append("Control.DeviceDpi=" & ScreenDpi() & ", ")
            Catch ex As Exception
                builder.Append("Control.DeviceDpi=<error: " & ex.Message & ">, ")
            End Try

            ' Current screen DPI (used when Windows calculates the layout).
            Try
                ' The Graphics object is created only to read its DPI and is disposed at the end
                ' of the Using block.
                Using dpiGraphics = Me.CreateGraphics()
                    builder.Append("GDI.DpiX=" & dpiGraphics.DpiX & ", GDI.DpiY=" & dpiGraphics.DpiY & ", ")
                End Using
            Catch ex As Exception
                builder.Append("GDI.Dpi=<error: " & ex.Message & ">, ")
            End Try

            ' Display scaling at runtime.
            Try
                Dim currentScreen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromControl(Me)
                builder.Append("Screen.Bounds=" & currentScreen.Bounds.ToString() & ", Screen.WorkingArea=" & currentScreen.WorkingArea.ToString() & ", ")
            Catch ex As Exception
                builder.Append("Screen=<error: " & ex.Message & ">, ")
            End Try

            ' GMap.NET state.
            builder.Append("MapControl1.Position=" & MapControl1.Position.Lat.ToString("0.000000") & "," & MapControl1.Position.Lng.ToString("0.000000") & ", ")
            builder.Append("_myLatitude/_myLongitude=" & _myLatitude.ToString("0.000000") & "," & _myLongitude.ToString("0.000000") & ", ")
            builder.Append("Settings.mainWindowSize=" & My.Settings.mainWindowSize.ToString() & ", ")

            ' Read the GMapControl.Core geometry via reflection (no public
            ' accessor in the GMap.NET WinForms version we load).
            Try
                ' Reads a non-public instance field named "Core" from GMapControl. If that field
                ' does not exist, coreField is Nothing and a "reflection returned Nothing" note is
                ' logged instead.
                Dim coreField As FieldInfo = GetType(GMapControl).GetField("Core", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim coreValue As Object = coreField?.GetValue(MapControl1)
                If coreValue IsNot Nothing Then
                    Dim coreType As Type = coreValue.GetType()
                    Dim widthField As FieldInfo = coreType.GetField("Width", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim heightField As FieldInfo = coreType.GetField("Height", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim offsetField As FieldInfo = coreType.GetField("RenderOffset", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim startedField As FieldInfo = coreType.GetField("IsStarted", BindingFlags.Instance Or BindingFlags.NonPublic)
                    ' A missing inner field prints "?" instead of failing the whole entry.
                    builder.Append("Core.Width=" & If(widthField Is Nothing, "?", widthField.GetValue(coreValue).ToString()) & ", ")
                    builder.Append("Core.Height=" & If(heightField Is Nothing, "?", heightField.GetValue(coreValue).ToString()) & ", ")
                    builder.Append("Core.RenderOffset=" & If(offsetField Is Nothing, "?", offsetField.GetValue(coreValue).ToString()) & ", ")
                    builder.Append("Core.IsStarted=" & If(startedField Is Nothing, "?", startedField.GetValue(coreValue).ToString()))
                Else
                    builder.Append("Core=<reflection returned Nothing>")
                End If
            Catch ex As Exception
                builder.Append("Core=<reflection error: " & ex.Message & ">")
            End Try

            ' Everything goes out as a single log entry, so values taken at the same moment stay
            ' together.
            log(builder.ToString())
        Catch ex As Exception
            log("!!Error in LogMapCenteringDiagnostics: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces our own marker with a fresh one at _myLatitude/_myLongitude using _myHeading.
    ''' Removing and disposing the previous one first keeps a single own-position marker on the
    ''' overlay.
    ''' </summary>
    Public Sub mapMyStation()
        'draw my station icon on the map
        Try
            ' Errors from removing or disposing the old marker are swallowed, so the new marker is
            ' still created.
            iconOverlay.Markers.Remove(myMarker)
            myMarker?.Dispose()
            myMarker = Nothing
        Catch ex As Exception
        End Try
        Try
            ' aprsMySymbol holds two characters. The first is passed as the symbol table and the
            ' second as the symbol code, so "AB" gives table "A" and code "B".
            myMarker = New MapIcon(New PointLatLng(_myLatitude, _myLongitude), Mid(My.Settings.aprsMySymbol, 1, 1), Mid(My.Settings.aprsMySymbol, 2, 1), "My position", _myHeading, True)
            myMarker.Tag = "mypos"
            myMarker.TooltipStyle = TooltipStyle.Rounded
            myMarker.TooltipCornerRadius = 0.0
            myMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
            myMarker.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100
            myMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
            myMarker.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100
            myMarker.TooltipBorderWidth = 1
            myMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
            myMarker.TooltipLeaderLine = True
            myMarker.TooltipLeaderLineWidth = 1
            myMarker.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
            myMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
            myMarker.ToolTip.Format.Alignment = StringAlignment.Center
            myMarker.TooltipFont = DirectCast(GetTooltipFont().Clone(), Font)
            myMarker.TooltipMaxWidth = 0
            myMarker.TooltipPaddingH = 3
            myMarker.TooltipPaddingV = 3

            iconOverlay.Markers.Add(myMarker)
            ' The tooltip text is set after the marker is on the overlay. This marker always shows
            ' its tooltip on mouse-over, regardless of the mapToolTipMode setting that station
            ' markers use.
            myMarker.ToolTipText = BuildMyPositionToolTip()
            myMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver
        Catch ex As Exception
            log("!!Error in mapMyStation. Could not create my station icon: " & ex.Message)
        End Try
    End Sub


End Class
