Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class Main

    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Path tokens for the receive direction, kept as a fixed shared list so every packet is
    ''' checked against the same set.
    ''' </summary>
    Private Shared ReadOnly RxIGateExcludedPathTokens As String() = {"TCPIP", "TCPXX", "NOGATE", "RFONLY"}
    Private Shared ReadOnly TxIGateExcludedPathTokens As String() = {"TCPXX", "NOGATE", "RFONLY", "QAX"}
    Private Shared ReadOnly TxIGateTncNumbers As Integer() = {1, 2}

    Public Shared ReadOnly HttpUserAgent As String = "PinPointAPRS v" & Assembly.GetExecutingAssembly().GetName().Version.ToString(2) & " (maptracker.example, contact@maptracker.example)"
    Public Shared toCallVersionNumber As String = "APIN" & Strings.Left(Replace(Assembly.GetExecutingAssembly().GetName().Version.ToString(), ".", ""), 2)

    Private Shared _contextMenuCallsign As String = ""

    ' Weather report row icons, rendered from the Segoe UI Emoji font at runtime. The supplementary-plane
    ' characters (thermometer, droplet, wind face, rain cloud) are each built from their code point.
    Private Shared ReadOnly WeatherIconTemperature As String = Char.ConvertFromUtf32(&H1F321)
    Private Shared ReadOnly WeatherIconHumidity As String = Char.ConvertFromUtf32(&H1F4A7)
    Private Shared ReadOnly WeatherIconBarometer As String = "⏲"
    Private Shared ReadOnly WeatherIconWind As String = Char.ConvertFromUtf32(&H1F4A8)
    Private Shared ReadOnly WeatherIconRain As String = Char.ConvertFromUtf32(&H1F327)
    Private Shared ReadOnly WeatherIconSnow As String = "❄"
    Private Shared ReadOnly WeatherIconHeader As String = "⛅"
    ' Position report row icon, the round map pin from the emoji collection.
    Private Shared ReadOnly PositionIcon As String = Char.ConvertFromUtf32(&H1F4CD)
    ' Comment text rows, the speech-bubble icon at the start of the row.
    Private Shared ReadOnly CommentIcon As String = Char.ConvertFromUtf32(&H1F4AC)
    ' The multi-station link-route line color.
    Private Shared ReadOnly LinkMenuColor As Color = Color.FromArgb(120, 180, 255)
    ' The link emoji, which reads as a link.
    Private Shared ReadOnly LinkIcon As String = Char.ConvertFromUtf32(&H1F517)

    ''' <summary>
    ''' Read once from the current region at startup; the weather text later passes it to Describe,
    ''' so readings are shown in metric or imperial units from this flag.
    ''' </summary>
    Public Shared _metric As Boolean = RegionInfo.CurrentRegion.IsMetric
    Public Shared _GPSSerialPort As New System.IO.Ports.SerialPort
    ' Reads bytes one-to-one, so bytes >= 0x80 survive the round trip.
    Private Shared ReadOnly ByteExactEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")

    Public Shared _GPScontinue As Boolean = False
    Public Shared _APRSIScontinue As Boolean = False
    Public Shared _APRSISserverIP As String = ""
    Public Shared _APRSISserverName As String = ""
    Public Shared _applicationPath As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Ends with a backslash so callers can append a file name directly.
    ''' </summary>
    Public Shared _userPath As String = DataLocationService.DataFolder & "\"

    Public Shared stations As New Collection
    Public Shared objects As New List(Of APRSObject)
    Public Shared recentPackets As New Collection
    Public Shared _gpsConnected As Boolean = False
    Public Shared _APRSISConnected As Boolean = False
    Public Shared _iGateLoggedIn As Boolean = False

    Public Shared _stopSimulation As Boolean = False
    Public Shared _mute As Boolean = False
    Public Shared _myLatitude As Double = 0
    Public Shared _myLongitude As Double = 0
    Public Shared _myAltitude As Double = 0
    Public Shared _myHeading As Double = 0
    Public Shared _mySpeed As Integer = 0
    Public Shared _declinationFactor As Double = 0
    Public Shared draggedMap As Boolean = False
    Public Shared _beaconingEnabled As Boolean = False
    Public Shared success As Object = 1
    Public Shared fail As Object = 0

    Public Shared _messageNumber As Integer = 1
    Public Shared _messageLastCallsign As String = ""

    ' Retry ladder, in seconds, shared by every signed sender.
    Private Shared ReadOnly RetryDelays As Integer() = {30, 60, 120, 240, 240}

    ' A command message carries a message number of up to five characters in curly brackets at the end of its text.
    Private Shared ReadOnly _reMsgNumber As New System.Text.RegularExpressions.Regex("\{([A-Za-z0-9]{1,5})(?:\}([A-Za-z0-9]{1,5})?)?$",
        System.Text.RegularExpressions.RegexOptions.Compiled)

    ' Mic-E data type identifiers, kept as strings.
    Private Shared ReadOnly MicEOldCurrentDataTypeId As String = ChrW(&H1C)
    Private Shared ReadOnly MicEOldDataTypeId As String = ChrW(&H1D)
    ' An APRS ack or reject carrying the message number it answers.
    Private Shared ReadOnly _reAckRej As New System.Text.RegularExpressions.Regex(
        "^(ack|rej)([A-Za-z0-9]{1,5})\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Compiled)

    Public Shared _nexradEnabled As Boolean = False
    Public Shared _weatherwarningsEnabled As Boolean = False
    Public Shared _wildfireoverlayEnabled As Boolean = False
    ''' <summary>
    ''' Writes no byte-order mark and throws on invalid byte sequences instead of silently
    ''' substituting characters, so callers can tell bad UTF-8 from good.
    ''' </summary>
    Private Shared ReadOnly StrictUtf8 As New UTF8Encoding(False, True)
    ' The bulletin, group, and service addressees the display routing treats as broadcasts, never conversations.
    Private Shared ReadOnly _groupBroadcastAddressees As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"QST", "CQ", "ALL", "SKYWRN", "BEACON"}
    ' The fixed NWS advisory addressees.
    Private Shared ReadOnly _nwsFixedLiteralAddressees As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"NWS-WARN", "NWS-WATCH", "NWS-ADVIS"}
    Private Shared ReadOnly GatewayAddressees As String() = {"SMS", "EMAIL", "EMAIL-2", "ANSRVR"}

    ' NWS emergency text is shown in red.
    Private Shared ReadOnly EmergencyTextColor As Color = Color.FromArgb(255, 70, 70)
    ''' <summary>
    ''' Kept as Decimal so range checks on parsed coordinates compare exactly, without binary
    ''' rounding at the edges.
    ''' </summary>
    Private Const MaxLatitudeDegrees As Decimal = 90D
    Private Const MaxLongitudeDegrees As Decimal = 180D
    ''' <summary>
    ''' Compared ordinally, so element names must match in exact case, as GPX names are
    ''' case-sensitive.
    ''' </summary>
    Private Shared ReadOnly GpxDecimalElementNames As New HashSet(Of String)(StringComparer.Ordinal) From {
        "ele", "magvar", "geoidheight", "hdop", "vdop", "pdop", "ageofdgpsdata"
    }
    ''' <summary>
    ''' The values the GPX fix element allows; the ordinal comparer means "3D" is not accepted as
    ''' "3d".
    ''' </summary>
    Private Shared ReadOnly GpxFixValues As New HashSet(Of String)(StringComparer.Ordinal) From {"none", "2d", "3d", "dgps", "pps"}
    Private Shared ReadOnly GpxFragmentRootNames As New HashSet(Of String)(StringComparer.Ordinal) From {"trk", "rte", "wpt"}
    Private Shared ReadOnly GpxPointElementNames As New HashSet(Of String)(StringComparer.Ordinal) From {"wpt", "trkpt", "rtept"}

    ' Track menu and track-edit toolbar icons, rendered from the Segoe UI Emoji font at runtime.
    Private Shared ReadOnly TrackMenuIconSave As String = Char.ConvertFromUtf32(&H1F4BE)
    Private Shared ReadOnly TrackMenuIconRemoveImport As String = Char.ConvertFromUtf32(&H1F5D1)

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Stays empty until the first successful send, then is replaced with the time and the paths
    ''' that accepted the report.
    ''' </summary>
    Friend Property LocalWeatherLastSentText As String = String.Empty
    'Apply the local weather station settings, with the panel reinitialized so every change takes effect.
    Friend Sub ApplyLocalWeatherSettings()
        ' Any exception is logged and shown as a warning instead of escaping to the settings
        ' dialog that called this.
        Try
            'Shut down any current reader, then lay down a new one if the feature is on and a file is named.
            StopLocalWeather()
            ' The marker is only built when none exists, so it is taken down here; otherwise a
            ' changed symbol or position would keep the old marker.
            RemoveLocalWeatherMarker()
            ' Both the feature switch and a non-blank file path are required; with either missing
            ' the reader stays stopped and the marker is cleared below.
            If My.Settings.wxStationEnabled AndAlso My.Settings.wxStationFilePath.Trim() <> String.Empty Then
                _localWeather = New LocalWeatherService(My.Settings.wxStationFilePath.Trim(), My.Settings.wxStationStaleMinutes, My.Settings.wxStationKeepDays)
                ' Handlers are attached before Start, so no event raised by the first poll is
                ' missed.
                AddHandler _localWeather.Changed, AddressOf LocalWeather_Changed
                AddHandler _localWeather.Reported, AddressOf LocalWeather_Reported
                _localWeather.Start()
                ' Also resets the send failure count, so each new reader starts a fresh run of
                ' failures.
                StartWeatherSendTimer()
            End If
            'Always refresh the view so a symbol, callsign, display, size, or routing change shows right away.
            RefreshLocalWeatherOnMap()
            SweepStationsForFilter()
        Catch ex As Exception
            functions.Log("!!ApplyLocalWeatherSettings: " & ex.Message)
            EventsList.Write("The local weather station could not be started: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    'Stop the weather reader and the send timer so the panel can be reinitialized.
    Private Sub StopLocalWeather()
        ' The null-conditional call covers the first apply, when the timer has not been created
        ' yet.
        _weatherSendTimer?.Stop()
        If _localWeather IsNot Nothing Then
            ' Handlers are detached before Dispose so a late event from the old reader cannot
            ' reach the form; clearing the field then makes every other method treat the feature
            ' as off.
            RemoveHandler _localWeather.Changed, AddressOf LocalWeather_Changed
            RemoveHandler _localWeather.Reported, AddressOf LocalWeather_Reported
            _localWeather.Dispose()
            _localWeather = Nothing
        End If
    End Sub

    'The weather poller sends events from a background thread, so each is raised on the UI thread.
    Private Sub LocalWeather_Changed(sender As Object, e As EventArgs)
        SafeBeginInvoke(Sub() RefreshLocalWeatherOnMap())
    End Sub
    Private Sub LocalWeather_Reported(message As String, severity As EventSeverity)
        SafeBeginInvoke(Sub() EventsList.Write(message, severity))
    End Sub

    'Place, refresh, or remove the local weather marker, per the display, size, symbol, and my-position settings.
    Friend Sub RefreshLocalWeatherOnMap()
        Try
            ' All four must hold: a running reader, show-on-map, a separate station, and
            ' coordinates not both zero. Latitude 0 with longitude 0 counts as unset, but 0 with
            ' 10 is shown. A non-separate station has no marker; its readings go in the
            ' my-position tooltip instead.
            Dim show As Boolean = _localWeather IsNot Nothing AndAlso My.Settings.wxStationShowOnMap AndAlso My.Settings.wxStationSeparate AndAlso
                (My.Settings.wxStationLatitude <> 0 OrElse My.Settings.wxStationLongitude <> 0)
            If Not show Then
                RemoveLocalWeatherMarker()
            Else
                'A change of icon size means a new marker, so the old one is taken down and rebuilt.
                If Me._localWeatherMarker IsNot Nothing AndAlso _localWeatherMarker.Size.Width <> My.Settings.mapIconSizeInPixels Then
                    RemoveLocalWeatherMarker()
                End If
                If Me._localWeatherMarker Is Nothing Then
                    ' The overlay is made once and kept for the form's life; removing the marker
                    ' never removes the overlay.
                    If Me._localWeatherOverlay Is Nothing Then
                        _localWeatherOverlay = New GMapOverlay("localWeather")
                        MapControl1.Overlays.Add(Me._localWeatherOverlay)
                    End If
                    ' Position, symbol and icon size are fixed when the marker is built, which is
                    ' why a change to any of them has to go through removal and rebuild.
                    _localWeatherMarker = New LocalWeatherMarker(New PointLatLng(My.Settings.wxStationLatitude, My.Settings.wxStationLongitude), My.Settings.wxStationSymbolOverlay, My.Settings.mapIconSizeInPixels) With {
                        .ToolTipMode = MarkerTooltipMode.OnMouseOver
                    }
                    _localWeatherOverlay.Markers.Add(_localWeatherMarker)
                End If
                ' Re-evaluated on every refresh, so the marker turns stale or current as the
                ' snapshot state changes, with no rebuild needed.
                _localWeatherMarker.IsStale = (_localWeather.Snapshot.State <> LocalWeatherState.Current)
                _localWeatherMarker.ToolTipText = BuildLocalWeatherText(My.Settings.wxStationCallsign)
            End If
            'The my-position marker tip reports the station too when its readings are shared into it.
            If myMarker IsNot Nothing Then myMarker.ToolTipText = BuildMyPositionToolTip()
            ' Forces a repaint so a new, removed or re-tipped marker shows at once.
            MapControl1.Invalidate()
        Catch ex As Exception
            functions.Log("!!RefreshLocalWeatherOnMap: " & ex.Message)
        End Try
    End Sub

    'Take the weather marker off the map and release it.
    Private Sub RemoveLocalWeatherMarker()
        ' The overlay always exists when a marker does, since a marker is only added after its
        ' overlay is created.
        If Me._localWeatherMarker IsNot Nothing Then
            _localWeatherOverlay.Markers.Remove(_localWeatherMarker)
            _localWeatherMarker.Dispose()
            _localWeatherMarker = Nothing
        End If
    End Sub

    'The marker's current readings, with a heading ahead of them: a freshness line, marked out of date
    'when the reading has gone stale, then one line per reading.
    Private Function BuildLocalWeatherText(heading As String) As String
        ' Zeros in the heading are swapped for slashed zeros for display only; "W0ABC" shows as
        ' "WØABC". The send path swaps them back.
        Dim lines As New List(Of String) From {heading.Replace("0", "Ø")}
        ' With the feature off, the text is the heading alone.
        If Me._localWeather Is Nothing Then Return lines(0)
        Dim snapshot As LocalWeatherSnapshot = Me._localWeather.Snapshot
        If snapshot.Reading Is Nothing Then
            ' A blank Problem means the reader simply has not produced its first reading yet.
            lines.Add(If(snapshot.Problem <> String.Empty, "No readings: " & snapshot.Problem, "Waiting for the first reading"))
        Else
            ' The freshness time comes from the weather file's modified time, shown in local time
            ' with the short general format.
            Dim stamp As String = snapshot.Reading.FileModifiedUtc.ToLocalTime().ToString("g")
            If snapshot.State = LocalWeatherState.Current Then
                lines.Add("Weather at " & stamp)
            Else
                lines.Add("OUT OF DATE, last good reading " & stamp)
            End If
            lines.AddRange(snapshot.Reading.Describe(_metric))
        End If
        ' Lines are joined with CR LF, so the same text works in a tooltip and in a message box.
        Return String.Join(ControlChars.CrLf, lines)
    End Function

    'The my-position tooltip: the my-position callsign, then - when the station is shared into the tip - its
    'current readings, the same block the weather marker shows.
    Private Function BuildMyPositionToolTip() As String
        Dim baseTip As String = "My Position" & ControlChars.CrLf & My.Settings.aprsMyCallsign.Replace("0", "Ø")
        ' Readings go in this tip only when the station is shown but not separate; a separate
        ' station shows them on its own marker. So they appear in one place, never both.
        If Me._localWeather Is Nothing OrElse My.Settings.wxStationSeparate OrElse Not My.Settings.wxStationShowOnMap Then Return baseTip
        Return BuildLocalWeatherText(baseTip)
    End Function

    'True when a callsign is the local weather station's while its marker is on the map.
    Private Function IsLocalWeatherEcho(callsign As String) As Boolean
        ' Both callsigns are normalized before comparing, and the check is false whenever the
        ' marker is not on the map.
        Return _localWeatherMarker IsNot Nothing AndAlso BlocklistService.Normalize(callsign) = BlocklistService.Normalize(My.Settings.wxStationCallsign)
    End Function

    Friend Function GetLocalWeatherSnapshot() As LocalWeatherSnapshot
        ' Returns Nothing when the feature is off, so callers must check before reading the
        ' snapshot.
        Return If(Me._localWeather Is Nothing, Nothing, Me._localWeather.Snapshot)
    End Function

    'The WX Dashboard is a movable window reached from its own menu item, like the GPS window; it
    'remembers whether it was open when PinPoint closed.
    Private Sub InitializeWeatherDashboard()
        Try
            'Built in code; the menu item sits just below the GPS Window item under View.
            _weatherDashboardMenuItem = New ToolStripMenuItem("WX Dashboard")
            AddHandler _weatherDashboardMenuItem.Click, AddressOf WeatherDashboardMenuItem_Click
            ' IndexOf gives -1 when the GPS item is missing, and the item is then added at the end
            ' of the menu.
            Dim index = Me.ViewToolStripMenuItem1.DropDownItems.IndexOf(GPSWindowToolStripMenuItem)
            If index >= 0 Then
                Me.ViewToolStripMenuItem1.DropDownItems.Insert(index + 1, _weatherDashboardMenuItem)
            Else
                Me.ViewToolStripMenuItem1.DropDownItems.Add(_weatherDashboardMenuItem)
            End If
            ' Reopens the window when it was open at the end of the last session.
            If My.Settings.wxDashboardWindowVisible Then OpenWeatherDashboard()
        Catch ex As Exception
            functions.Log("!!InitializeWeatherDashboard: " & ex.Message)
            EventsList.Write("The WX Dashboard could not be set up: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    'Open or close the WX Dashboard window; the menu item shows whether it is open.
    Private Sub WeatherDashboardMenuItem_Click(sender As Object, e As EventArgs)
        ' Close raises FormClosed, whose handler clears this reference and unchecks the item; the
        ' IsDisposed test guards a reference left to a disposed window.
        If Me._weatherDashboard IsNot Nothing AndAlso Not Me._weatherDashboard.IsDisposed Then
            Me._weatherDashboard.Close()
        Else
            OpenWeatherDashboard()
        End If
    End Sub

    'Create and show the WX Dashboard window, checking the menu item while it is open.
    Private Sub OpenWeatherDashboard()
        Try
            ' A new window is made on each open; a closed one is never reused.
            Me._weatherDashboard = New WeatherDashboardForm
            ' The handler is attached before Show, so the menu state stays in step with the window
            ' however it closes.
            AddHandler Me._weatherDashboard.FormClosed, AddressOf WeatherDashboard_FormClosed
            Me._weatherDashboard.Show()
            Me._weatherDashboardMenuItem.Checked = True
        Catch ex As Exception
            functions.Log("!!OpenWeatherDashboard: " & ex.Message)
            EventsList.Write("The WX Dashboard could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    'The dashboard is no longer open; uncheck the menu item and, when the operator closed it, remember
    'it as closed for the next session.
    Private Sub WeatherDashboard_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Clearing the reference lets the next click build a new window.
        Me._weatherDashboard = Nothing
        If Me._weatherDashboardMenuItem IsNot Nothing Then Me._weatherDashboardMenuItem.Checked = False
        ' Only a close by the operator clears the setting; other close reasons leave it as it was.
        If e.CloseReason = CloseReason.UserClosing Then My.Settings.wxDashboardWindowVisible = False
    End Sub

    'Remember the window's open/closed state and placement for the next PinPoint session.
    Private Sub SaveWeatherDashboardPlacement()
        ' Counts as open only when the window exists, is not disposed, and is visible; the setting
        ' is then written either way.
        Dim open As Boolean = (Me._weatherDashboard IsNot Nothing AndAlso Not Me._weatherDashboard.IsDisposed AndAlso Me._weatherDashboard.Visible)
        If open Then Me._weatherDashboard.SaveWindowPlacement()
        My.Settings.wxDashboardWindowVisible = open
    End Sub

    'Forget any remembered size or location and center the dashboard on the main window's monitor,
    'so the user can recover it when a monitor change leaves it where it cannot be reached.
    Private Sub ResetWeatherDashboardPlacement()
        ' These values mark no saved placement. They are cleared first, so a window that is not
        ' open now still opens with default placement next time.
        My.Settings.wxDashboardWindowLocation = WindowPlacementHelpers.NotSavedLocation
        My.Settings.wxDashboardWindowSize = Size.Empty
        If Me._weatherDashboard Is Nothing OrElse Me._weatherDashboard.IsDisposed Then Return
        ' Set to Normal first, so the centering below uses the window's normal size, not a
        ' minimized or maximized one.
        Me._weatherDashboard.WindowState = FormWindowState.Normal
        Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Integer division centers the window; with a working area 1920 wide starting at 0 and a
        ' window 400 wide, Left is (1920 - 400) \ 2 = 760.
        Me._weatherDashboard.Location = New Point(area.Left + (area.Width - Me._weatherDashboard.Width) \ 2,
                                                  area.Top + (area.Height - Me._weatherDashboard.Height) \ 2)
    End Sub

    'Pop up the marker's readings: the same freshness line and readings the map tooltip shows, with
    'the out-of-date heading when the station has gone quiet.
    Private Sub ShowLocalWeatherDetails()
        Try
            ' Uses the station callsign as the heading, giving the same text as the marker
            ' tooltip.
            CenteredMessageBox.Show(Me, BuildLocalWeatherText(My.Settings.wxStationCallsign), "Local Weather Station", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Catch ex As Exception
            functions.Log("!!ShowLocalWeatherDetails: " & ex.Message)
        End Try
    End Sub

    'The configured sends run during the local weather station's whole life; the timer checks
    'periodically whether another cycle is due, so a changed interval takes hold without a restart.
    Private Sub StartWeatherSendTimer()
        ' The timer is created and its handler attached only once; later restarts reuse it, so
        ' ticks are never doubled.
        If _weatherSendTimer Is Nothing Then
            _weatherSendTimer = New System.Windows.Forms.Timer With {.Interval = WeatherSendCheckMilliseconds}
            AddHandler _weatherSendTimer.Tick, AddressOf WeatherSendTimer_Tick
        End If
        _weatherSendFailureCount = 0
        _weatherSendTimer.Start()
    End Sub

    'A tick runs the send step on the UI thread and swallows any error, so one bad cycle never stops the timer.
    Private Sub WeatherSendTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' A Windows Forms timer raises Tick on the UI thread, so the send step can touch
            ' settings, controls and the event list directly.
            SendLocalWeatherIfDue()
        Catch ex As Exception
            functions.Log("!!SendLocalWeatherIfDue: " & ex.Message)
        End Try
    End Sub

    'Send the current reading when another cycle is due: only when the send interval has passed since
    'the last send, the reading is current rather than stale, and it is newer than the one already sent.
    'One reading goes out at most once, and only when at least one chosen connection accepts it.
    Private Sub SendLocalWeatherIfDue()
        ' The send switch is checked on every tick, so turning it off stops sending without
        ' stopping the timer.
        If _localWeather Is Nothing OrElse Not My.Settings.wxStationSend Then Return
        Dim snapshot As LocalWeatherSnapshot = Me._localWeather.Snapshot
        Dim reading As LocalWeatherReading = snapshot.Reading
        If snapshot.State <> LocalWeatherState.Current OrElse reading Is Nothing Then Return
        ' An extra age check on the file time, with a floor of 1 minute; a stale setting of 0
        ' still allows a reading up to 1 minute old.
        If (DateTime.UtcNow - reading.FileModifiedUtc).TotalMinutes > Math.Max(1, My.Settings.wxStationStaleMinutes) Then Return
        ' A reading whose file time is not newer than the last one sent has already gone out, so
        ' each reading is sent at most once.
        If reading.FileModifiedUtc <= Me._weatherSentReadingUtc Then Return
        ' The interval has a floor of 5 minutes: a setting of 2 still waits 5. With a setting of
        ' 10 and a last send at 10:00, a tick at 10:07 returns here.
        If (DateTime.UtcNow - Me._weatherSentAtUtc).TotalMinutes < Math.Max(5, My.Settings.wxStationSendMinutes) Then Return
        'A valid callsign is required, as the APRS-IS login and the RF header both need one; the placeholder callsigns are skipped.
        Dim mainCall As String = My.Settings.aprsMyCallsign.Replace("Ø", "0").Trim().ToUpperInvariant()
        If mainCall = String.Empty OrElse mainCall = "N0CALL" OrElse mainCall = "NOCALL" Then Return
        'When the station is its own callsign and not just a comment on my position, the report is a position report from the station.
        Dim isSeparate As Boolean = My.Settings.wxStationSeparate
        Dim fromCall As String = mainCall
        If isSeparate Then
            fromCall = My.Settings.wxStationCallsign.Replace("Ø", "0").Trim().ToUpperInvariant()
            ' A separate station needs its own callsign, different from the main one after
            ' normalizing; if it is blank or the same, nothing is sent.
            If fromCall = String.Empty OrElse BlocklistService.Normalize(fromCall) = BlocklistService.Normalize(mainCall) Then Return
        End If
        ' A separate station sends a position report at its own coordinates; otherwise a report
        ' with no position goes out under the main callsign.
        Dim info As String = If(isSeparate,
            WeatherReportEncoder.BuildPositionReport(reading, My.Settings.wxStationLatitude, My.Settings.wxStationLongitude, My.Settings.wxStationSymbolOverlay, My.Settings.wxStationSendComment),
            WeatherReportEncoder.BuildPositionless(reading, My.Settings.wxStationSendComment))
        'A position report that could not be built leaves nothing to send over any path.
        If isSeparate AndAlso info Is Nothing Then Return
        Dim sentOn As New List(Of String)
        'The APRS-IS is skipped, not failed, when it is not logged in yet.
        If My.Settings.wxStationSendAprsIs AndAlso _APRSISConnected AndAlso _iGateLoggedIn Then
            ' Counted as sent once written, since APRSISWrite returns no result to check.
            APRSISWrite(fromCall & ">" & toCallVersionNumber & ",TCPIP*:" & info)
            sentOn.Add("APRS-IS")
        End If
        If My.Settings.wxStationSendTnc1 AndAlso SendWeatherOnTnc(1, isSeparate, fromCall, info) Then sentOn.Add(TncDisplayName(1))
        ' The second TNC is tried only when dual-TNC use is on, whatever its own send setting
        ' says.
        If My.Settings.wxStationSendTnc2 AndAlso TncSettings.IsDualTncInUse AndAlso SendWeatherOnTnc(2, isSeparate, fromCall, info) Then sentOn.Add(TncDisplayName(2))
        If sentOn.Count = 0 Then
            'Every chosen path was refused; a run of failures means nothing connected accepts it.
            Me._weatherSendFailureCount += 1
            ' The test is for equality, so the warning is written once per run of failures; later
            ' failures keep counting but raise no new warning.
            If Me._weatherSendFailureCount = WeatherSendFailuresBeforeReporting Then
                Me._isWeatherSendProblemReported = True
                EventsList.Write("Your weather report has not been sent: none of the connections chosen for it is connected and able to send.", EventSeverity.Warning)
            End If
            Return
        End If
        ' Time and reading are recorded only after at least one path accepted the report; a fully
        ' refused cycle leaves them alone, so the same reading is tried again next tick.
        Me._weatherSendFailureCount = 0
        Me._weatherSentReadingUtc = reading.FileModifiedUtc
        Me._weatherSentAtUtc = DateTime.UtcNow
        ' The paths are joined with "and", such as "via APRS-IS and TNC 1", depending on the names
        ' TncDisplayName returns.
        Me.LocalWeatherLastSentText = "Last sent " & DateTime.Now.ToString("t") & " via " & String.Join(" and ", sentOn) & "."
        functions.Log("Local weather report sent from " & fromCall & " via " & String.Join(", ", sentOn) & ": " & info)
        'A reading finally going out after a failure run closes the problem the same way.
        If Me._isWeatherSendProblemReported Then
            Me._isWeatherSendProblemReported = False
            EventsList.Write("Your weather report is being sent again.", EventSeverity.Info)
        End If
    End Sub

    'Transmit the weather report on one TNC when it passes the source rules: connected and a permitted
    'setup for the given source callsign.
    Private Function SendWeatherOnTnc(tncNumber As Integer, isSeparate As Boolean, sourceCallsign As String, info As String) As Boolean
        ' A TNC that is not connected is refused at once and counts against sentOn in the caller.
        If Not IsTncConnectedFor(tncNumber) Then Return False
        Dim settings As TncSettings = GetTnc(tncNumber).Settings
        ' Any non-empty reason means this TNC setup may not send for this source callsign; the
        ' refusal is silent here, and the caller only sees False.
        If LocalWeatherSendRules.GetTncReason(isSeparate, settings.UsesKiss, settings.IsLoRaTnc2, settings.IsYaesuRxOnly, TncDisplayName(tncNumber), sourceCallsign) <> String.Empty Then
            Return False
        End If
        Dim packet As String = BuildRfPacket(info, tncNumber, Nothing, Nothing)
        'When the station is separate, the header is re-sourced to the weather station's callsign.
        If isSeparate Then packet = sourceCallsign & packet.Substring(packet.IndexOf(">"c))
        ' Sent as a beacon-kind packet; the result of the transmit decides whether this TNC counts
        ' as a path that accepted the report.
        Return TransmitOnRf(packet, TncPacketKind.Beacon, tncNumber)
    End Function

End Class
