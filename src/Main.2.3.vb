Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.ToolTips
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.MapProviders
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub OnWildfireRefreshFailed(sender As Object, e As WildfireOverlay.FireErrorEventArgs)
        Dim eventText As String = "Wildfire Overlay refresh failed: " & e.SourceException.Message
        ' The message text is built on the raising thread. The failure flags are read and written
        ' only inside SafeBeginInvoke, so they are touched on the UI thread only.
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshFailure(_isWildfireRefreshFailureReported, eventText)
                        End Sub)
    End Sub

    Private Sub OnWarningsRefreshed(sender As Object, e As WeatherWarnings.WarningRefreshEventArgs)
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshRecovered(_isWarningsRefreshFailureReported, "Weather Alerts")
                        End Sub)
    End Sub

    Private Sub OnWildfireRefreshed(sender As Object, e As WildfireOverlay.FireRefreshEventArgs)
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshRecovered(_isWildfireRefreshFailureReported, "Wildfire Overlay")
                        End Sub)
    End Sub

    ''' <summary>
    ''' Only the first failure in a streak goes to Events. Later ones go only to the log until
    ''' ReportOverlayRefreshRecovered clears the flag. The flag is passed ByRef, so each overlay
    ''' keeps its own streak.
    ''' </summary>
    Private Sub ReportOverlayRefreshFailure(ByRef isFailureReported As Boolean, eventText As String)
        If isFailureReported Then
            Log(eventText & " (repeat failure, not shown in Events)")
            Return
        End If

        isFailureReported = True
        ' The trailing period is trimmed so the appended sentence never yields "..", e.g. "failed:
        ' Timeout." becomes "failed: Timeout. PinPoint APRS will keep trying automatically."
        EventsList.Write(eventText.TrimEnd("."c) & ". PinPoint APRS will keep trying automatically.", EventSeverity.Warning)
    End Sub

    ''' <summary>
    ''' Writes to Events only when a failure was shown, so normal refreshes stay silent.
    ''' </summary>
    Private Sub ReportOverlayRefreshRecovered(ByRef isFailureReported As Boolean, overlayName As String)
        If isFailureReported Then
            isFailureReported = False
            EventsList.Write(overlayName & " refresh is working again.", EventSeverity.Info)
        End If
    End Sub

    Private Sub OnWarningClicked(s As Object, e As WeatherWarnings.WarningClickedEventArgs)
        ' With Shift held, no dialog opens and the polygon click is not suppressed.
        If My.Computer.Keyboard.ShiftKeyDown Then Return
        _suppressNextPolygonClick = True
        Dim refreshTime = If(_warnings IsNot Nothing, _warnings.LastRefresh, DateTime.MinValue)
        Using dlg As New WarningDetailForm(e.Warning, refreshTime)
            dlg.ShowDialog(Me)
        End Using
        ' The flag is cleared through BeginInvoke so that it is still set for any polygon click
        ' that the same input delivers after this handler.
        BeginInvoke(Sub() _suppressNextPolygonClick = False)
    End Sub

    Private Sub OnFireLabelClicked(s As Object, e As WildfireOverlay.FireLabelClickEventArgs)
        If My.Computer.Keyboard.ShiftKeyDown Then Return
        _suppressNextPolygonClick = True
        Dim refreshTime = If(_wildfire IsNot Nothing, _wildfire.LastRefresh, DateTime.MinValue)
        Using dlg As New WildfireDetailForm(e, refreshTime)
            dlg.ShowDialog(Me)
        End Using
        BeginInvoke(Sub() _suppressNextPolygonClick = False)
    End Sub

    Private Sub NexRad_ScanRateChanged(sender As Object, e As NexRad.NexRadScanRateEventArgs)
        Dim info = e.ScanInfo
        ' This re-invokes itself on the UI thread so that the label and the interval are only
        ' changed there.
        If InvokeRequired Then
            BeginInvoke(Sub()
                            NexRad_ScanRateChanged(sender, e)
                        End Sub)
            Return
        End If
        Label6.Text = info.DisplayText
        If _nexrad IsNot Nothing Then UpdateNexRadStatusLabel(_nexrad.LastRefresh)
        'Adaptive alert refresh: when SAILS extensions are detected, run alerts faster
        If InStr(info.DisplayText.ToUpper(), "SAILS") <> 0 Then
            ' Only the stock 5 and 2 minute values are switched. Any other interval the user set
            ' is left alone.
            If _warnings IsNot Nothing AndAlso _warnings.RefreshIntervalMinutes = 5 Then _warnings.RefreshIntervalMinutes = 2
        Else
            If _warnings IsNot Nothing AndAlso _warnings.RefreshIntervalMinutes = 2 Then _warnings.RefreshIntervalMinutes = 5
        End If
    End Sub

    Private Sub ShowLatestVersionLabel()
        UpdateStatusLabel.Text = "Latest Version"
        UpdateStatusLabel.LinkBehavior = LinkBehavior.NeverUnderline
        UpdateStatusLabel.IsLink = False
    End Sub

    Private Sub StartPeriodicUpdateCheck()
        Try
            ' Due time 0 runs the first check at once. The period of 10800000 ms is 3 hours.
            _updateCheckTimer = New Threading.Timer(AddressOf UpdateCheckTimer_Callback, Nothing, 0, 10800000)
        Catch ex As Exception
            Functions.Log("Update check: could not start timer: " & ex.Message)
        End Try
    End Sub
    Private Sub StopPeriodicUpdateCheck()
        Try
            ' Safe to call when the timer was never started, because the field is then Nothing.
            _updateCheckTimer?.Dispose()
            _updateCheckTimer = Nothing
        Catch ex As Exception
            Functions.Log("Update check: shutdown error: " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateCheckTimer_Callback(state As Object)
        ' This runs on a thread-pool thread. Interlocked.Exchange returns the old value, so a tick
        ' that arrives while a check is still running (old value 1) is skipped. The setting is
        ' read on every tick, so turning it off takes effect without a restart.
        If My.Settings.checkForUpdatesAtStartup AndAlso Interlocked.Exchange(_isUpdateCheckRunning, 1) <> 1 Then
            Try
                Dim latestBuild As String = DownloadLatestBuild()
                ' An empty response is ignored and the label stays as it is. The form may be
                ' closing, so its state is checked before marshalling to the UI thread.
                If latestBuild <> "" AndAlso Not IsDisposed AndAlso IsHandleCreated Then
                    BeginInvoke(New Action(Of String)(AddressOf ShowUpdateCheckResult), latestBuild)
                End If
            Catch ex As Exception
                Functions.Log("Update check failed: " & ex.Message)
            Finally
                ' Reached only by the call that set the flag to 1, so a skipped tick never clears
                ' another call's flag.
                Interlocked.Exchange(_isUpdateCheckRunning, 0)
            End Try
        End If
    End Sub

    Private Function DownloadLatestBuild() As String
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(LatestBuildUrl), System.Net.HttpWebRequest)
        ' Timeout limits GetResponse. ReadWriteTimeout limits the stream reads below. Network
        ' errors propagate to UpdateCheckTimer_Callback, which logs them.
        request.Timeout = UpdateCheckTimeoutMs
        request.ReadWriteTimeout = UpdateCheckTimeoutMs
        request.UserAgent = HttpUserAgent
        Using response As System.Net.WebResponse = request.GetResponse()
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd().Trim()
            End Using
        End Using
    End Function

    Private Sub ShowUpdateCheckResult(latestBuild As String)
        Dim latestBuildNumber As Double
        Dim currentBuildNumber As Double
        ' Both values are parsed with the invariant culture, so "2.5" reads the same on every
        ' locale. Content that is not a number is logged and the label is left unchanged.
        If Not Double.TryParse(latestBuild, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, latestBuildNumber) OrElse
           Not Double.TryParse(BUILD, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, currentBuildNumber) Then
            Functions.Log("Update check: unexpected latest.txt content: " & latestBuild)
            Return
        End If

        ' Builds are compared as Doubles, not as version strings: "2.10" parses to 2.1, which is
        ' less than "2.9".
        If latestBuildNumber > currentBuildNumber Then
            UpdateStatusLabel.Text = "New Version Available!"
            UpdateStatusLabel.LinkBehavior = LinkBehavior.AlwaysUnderline
            UpdateStatusLabel.IsLink = True
        Else
            UpdateStatusLabel.Text = "Latest Version"
            UpdateStatusLabel.LinkBehavior = LinkBehavior.NeverUnderline
            UpdateStatusLabel.IsLink = False
        End If
    End Sub

    'Check for wheel change on the map control
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        'WM_MOUSEWHEEL message number is 522
        'High-order 16-bits of WParam is the wheel movement (+/- 120)
        If m.Msg = &H20A AndAlso _isMovingMarker Then
            ' The wheel distance is the high 16 bits of WParam. Only those 16 bits are kept, so
            ' the sign must be restored by hand on the next line.
            Dim wheelWord As Long = (m.WParam.ToInt64() >> 16) And &HFFFFL
            ' Sign-extend the 16-bit value. For example, 0xFF88 (65416) minus 0x10000 gives -120,
            ' one notch toward the user.
            Dim delta As Integer = CInt(If(wheelWord > &H7FFFL, wheelWord - &H10000L, wheelWord))
            If delta > 0 Then
                ' While a marker is being moved, each wheel message changes the zoom by exactly
                ' one level, whatever the delta size, and is clamped to MinZoom/MaxZoom.
                MapControl1.Zoom = Math.Min(CInt(MapControl1.Zoom) + 1, MapControl1.MaxZoom)
            ElseIf delta < 0 Then
                MapControl1.Zoom = Math.Max(CInt(MapControl1.Zoom) - 1, MapControl1.MinZoom)
            End If
            ' Consuming the message keeps the map's own wheel zoom from also acting on the same
            ' notch.
            Return True 'Consume the message
        Else
            Return False 'Don't block any messages from passing
        End If
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.F10 Then
            'F10 doesn't send a KeyDown event through normal channels, so I check for it here.
            OpenMessagingForm()
            Return True
        End If
        ' While a track is drawn, Escape commits the track, which takes precedence over the
        ' marker-move and measure-distance Escape handling below.
        If _isDrawingTrack Then
            Select Case keyData
                Case Keys.Back
                    UndoLastTrackPoint()
                    Return True
                Case Keys.Escape
                    CommitDrawnTrack()
                    Return True
            End Select
        End If
        If _isMovingMarker AndAlso keyData = Keys.Escape Then
            CancelMarkerMove() : Return True
        ElseIf _isMeasuringDistance AndAlso keyData = Keys.Escape Then
            FinishMeasureDistance() : Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Private Sub Options_KeyDown(sender As Object, e As KeyEventArgs)
        ' Held Shift turns off wheel zoom. Main_KeyUp, Main_Deactivate and the map context menu
        ' closing turn it back on.
        If e.KeyCode = Keys.ShiftKey Then MapControl1.MouseWheelZoomEnabled = False
        Select Case e.KeyCode
            Case Keys.F1
                sendPositionBeacon(True)
                Log("SendBeaconToolStripMenuItem_Click: Initiated manual send of position beacon")
            Case Keys.F2
                Dim dialog As New Options
                ' The reminder appears before Options when any device or overlay is active and the
                ' reminder setting is on.
                If ((IsAnyTncActive Or _gpsConnected Or _APRSISConnected Or _nexrad IsNot Nothing Or _warnings IsNot Nothing Or _wildfire IsNot Nothing) And My.Settings.remindConnectedDevices) Then ConnectedWarning.ShowDialog()
                ' Abort from the Options dialog shuts the program down.
                If dialog.ShowDialog() = Windows.Forms.DialogResult.Abort Then EndPinpoint()
            Case Keys.F3
                EditMessage(My.Settings.aprsMyCallsign, "BLN1", "", _messageNumber.ToString, "WRITEBULLETIN", Nothing, Nothing)
            Case Keys.F4
                EditMessage(My.Settings.aprsMyCallsign, "SMS", "@number", _messageNumber.ToString, "WRITE", Nothing, Nothing)
            Case Keys.F5
                EditMessage(My.Settings.aprsMyCallsign, "EMAIL-2", "email@domain", _messageNumber.ToString, "WRITE", Nothing, Nothing)
            Case Keys.F6
                OpenMessageTo(_messageLastCallsign, Nothing)
            Case Keys.F7
                EditMessage(My.Settings.aprsMyCallsign, "WLNK-1", "SP callsign subject", _messageNumber.ToString, "WRITE", Nothing, Nothing)
        End Select
    End Sub

    Private Sub Main_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.ShiftKey Then MapControl1.MouseWheelZoomEnabled = True 'If the shift key is released, re-enable zooming with the mouse wheel over the map
    End Sub

    Private Sub Main_Deactivate(sender As Object, e As EventArgs)
        ' A Shift release in another window never reaches Main_KeyUp, so zoom is restored whenever
        ' the form loses focus.
        MapControl1.MouseWheelZoomEnabled = True
    End Sub

    Private Sub ContextMenuStrip3_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles ContextMenuStrip3.Closed
        'If the map context menu closed then re-enable mouse wheel zooming if the shift key is not currently pressed
        If (Control.ModifierKeys And Keys.Shift) = Keys.None Then MapControl1.MouseWheelZoomEnabled = True
    End Sub

    Private Sub MapControl1_Load(sender As Object, e As EventArgs) Handles MapControl1.Load
        GMap.NET.GMaps.Instance.MemoryCache.Capacity = 100 'Used once program is up and running
        If My.Settings.useMetricOverride Then
            _metric = True
        End If
        ' The override is used only when it is enabled and not blank.
        If My.Settings.toCallOverrideEnabled And My.Settings.toCallOverride.Trim() <> "" Then
            toCallVersionNumber = My.Settings.toCallOverride
        End If
        Me.Hide()
        Splash.Show()
        Splash.Update()
        ' The Contains checks keep a second load from adding duplicate provider entries.
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(OpenAipProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(OpenAipProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(OpenAipTopoProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(OpenAipTopoProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(CartoPositronProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(CartoPositronProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(CartoDarkMatterProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(CartoDarkMatterProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(OpenTopoMapProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(OpenTopoMapProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(CartoVoyagerProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(CartoVoyagerProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(StamenTonerProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(StamenTonerProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(StamenTonerLiteProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(StamenTonerLiteProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(StamenTonerBlackliteProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(StamenTonerBlackliteProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(StamenTerrainProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(StamenTerrainProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(EsriWorldImageryProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(EsriWorldImageryProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(UsgsTopoProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(UsgsTopoProvider.Instance)
        If Not GMap.NET.MapProviders.GMapProviders.List.Contains(UsgsImageryTopoProvider.Instance) Then GMap.NET.MapProviders.GMapProviders.List.Add(UsgsImageryTopoProvider.Instance)
        Splash.BumpBar("First time run check.")
        ' If the first-time check fails, the program ends here, before timers or connections
        ' exist.
        If Not checkFirstTimeRun() Then End
        Splash.BumpBar("Initialize logfile.")
        If My.Settings.debugOn Then initLogfile()
        Splash.BumpBar("Set up map tiles.")
        MapControl1.Manager.Mode = AccessMode.ServerAndCache
        enableMemoryCleanupTimer()
        mapNightMode(My.Settings.mapNightModeOn)
        GMap.NET.MapProviders.GMapProvider.UserAgent = HttpUserAgent
        Splash.BumpBar("Start housekeeping tasks.")
        ' Ø is mapped to 0 before the SSID is cut off, so "CALL-9" gives "CALL".
        Dim callsign As String = My.Settings.aprsMyCallsign.Replace("Ø", "0")
        If callsign.IndexOf("-") <> -1 Then
            _NoSSIDcallsign = callsign.Substring(0, callsign.IndexOf("-"))
        Else
            _NoSSIDcallsign = callsign
        End If
        ' The saved counter is restored only when positive; otherwise the field keeps its default.
        If My.Settings.messagingMessageCounter > 0 Then _messageNumber = My.Settings.messagingMessageCounter
        _retryTimer = New System.Windows.Forms.Timer
        _retryTimer.Interval = 5000
        AddHandler _retryTimer.Tick, AddressOf RetryTimer_Tick
        _retryTimer.Start()
        _watchdogTimer = New System.Windows.Forms.Timer
        _watchdogTimer.Interval = 30000
        AddHandler _watchdogTimer.Tick, AddressOf WatchdogTimer_Tick
        _watchdogTimer.Start()
        enableCleanupTimer()
        Splash.BumpBar("Initialize map.")
        Options.SetMapProvider(My.Settings.mapProvider)
        With MapControl1 : .MinZoom = CInt(My.Settings.mapMinZoom) : .MaxZoom = CInt(My.Settings.mapMaxZoom) : .Zoom = My.Settings.mapDefaultZoom
            .DisableAltForSelection = True : .CanDragMap = True : .MouseWheelZoomEnabled = True : .MouseWheelZoomType = MouseWheelZoomType.MousePositionAndCenter
            .DragButton = MouseButtons.Left : .ShowCenter = My.Settings.mapShowCrosshair : End With
        Splash.BumpBar("Set map defaults.")
        MapControl1.MapScaleInfoEnabled = False 'We do this manually since the GMap control limits the scale at extreme zoom
        AddHandler MapControl1.Paint, AddressOf DrawMapScale 'Manually draw the map scale
        AddHandler MapControl1.Paint, AddressOf DrawMeasureDistanceLabel
        If My.Settings.mapShowScale Then MapScaleToolStripMenuItem.Checked = True
        routesOverlay = New GMapOverlay("routesOverlay")
        MapControl1.Overlays.Add(routesOverlay)
        objectOverlay = New GMapOverlay("objectOverlay")
        MapControl1.Overlays.Add(objectOverlay)
        iconOverlay = New GMapOverlay("iconOverlay")
        MapControl1.Overlays.Add(iconOverlay)
        MapControl1.DisableFocusOnMouseEnter = True
        ' The saved position is used only when both latitude and longitude are nonzero, so a saved
        ' point on the equator or the prime meridian is ignored.
        If Not (My.Settings.mapDefaultPositionLatitude = 0) And Not (My.Settings.mapDefaultPositionLongitude = 0) Then
            MapControl1.Position = New PointLatLng(My.Settings.mapDefaultPositionLatitude, My.Settings.mapDefaultPositionLongitude)
            _myLatitude = My.Settings.mapDefaultPositionLatitude
            _myLongitude = My.Settings.mapDefaultPositionLongitude
            _myAltitude = My.Settings.mapDefaultPositionAltitude
            _myHeading = My.Settings.mapDefaultHeading
            MapControl1.Zoom = My.Settings.mapDefaultZoom
        End If
        If My.Settings.mapShowMyPosition Then mapMyStation()
        zoomLabel.Text = MapControl1.Zoom.ToString()
        Splash.BumpBar("Load APRS symbols.")
        If Not loadSymbols() Then EndPinpoint()
        ' EndUpdate is in Finally so tree redraws resume even if a symbol key fails.
        LastHeard.TreeView1.BeginUpdate()
        Try
            LastHeard.TreeView1.ImageList = symbolList
            LastHeard.TreeView1.ImageKey = My.Settings.lastheardDefaultSymbol
            LastHeard.TreeView1.SelectedImageKey = My.Settings.lastheardDefaultSymbol
            Splash.BumpBar("Initialize LastHeard window.")
            ' Each entry is "node|symbol". Entries with fewer than two parts are skipped, and only
            ' the first matching node gets the symbol.
            For Each entry In Split(My.Settings.lastheardSymbols, ",") 'Individual symbols are separated by a comma
                Dim data() As String = Split(entry, "|")
                If data.Length >= 2 Then
                    Dim search() As TreeNode = LastHeard.TreeView1.Nodes.Find(data(0), True)
                    If search.Length > 0 Then
                        search(0).ImageKey = data(1)
                        search(0).SelectedImageKey = data(1)
                    End If
                End If
            Next
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
        ' Only parents that exist in the tree are cached. A missing key is simply absent from
        ' _treeParents.
        For Each key In New String() {"REP:POS", "TCP:POS", "REP:MSC", "TCP:MSC", "REP:WTR", "TCP:WTR", "ERR"}
            Dim nodes = LastHeard.TreeView1.Nodes.Find(key, True)
            If nodes.Length > 0 Then _treeParents(key) = nodes(0)
        Next
        'Initialize LastHeard subsystem
        _lastHeardFilter = New LastHeardFilterController(LastHeard.TreeView1, _treeParents, _treeNodeCache)
        _eventsStatusSeparator = New ToolStripStatusLabel() With {.Name = "EventsSeparatorLabel", .Text = " | ", .Visible = False}
        _eventsStatusLabel = New ToolStripStatusLabel() With {.Name = "EventsStatusLabel", .Text = "", .ToolTipText = "Click to open Events", .IsLink = False, .Visible = False}
        AddHandler _eventsStatusLabel.Click, AddressOf EventsStatusLabel_Click
        ' Both inserts use the same index, so the separator ends up before the events label, and
        ' both sit just before ToolStripStatusLabel10. Neither is added if that label is not in
        ' the strip.
        Dim eventsInsertIndex = StatusStrip1.Items.IndexOf(ToolStripStatusLabel10)
        If eventsInsertIndex >= 0 Then
            StatusStrip1.Items.Insert(eventsInsertIndex, _eventsStatusLabel)
            StatusStrip1.Items.Insert(eventsInsertIndex, _eventsStatusSeparator)
        End If
        'Reconfigure controls if the GPS is configured and set to passthrough mode (TNC is using it)
        If My.Settings.gpsPassthrough Then UpdateGpsPassthroughStatus()
        Splash.BumpBar("Start TNC, APRS-IS, GPS tasks.")
        CreateTncConnections() 'Establish connections per current settings
        CreateBeaconSchedules() 'Reestablish beacon interval timer schedule per current settings
        ' TNCs are connected before beaconing is enabled below.
        For Each tnc In Tncs 'Connect to TNCs
            If tnc.Settings.IsInUse AndAlso tnc.Settings.ConnectAtStartup Then tnc.Connect()
        Next
        'And immediately follow up on it: start beaconing if required
        If TncSettings.IsAnyBeaconDestinationEnabled Then EnableBeaconing() Else DisableBeaconing()
        WarnAboutSavedEmergencyBeacons()
        ' In passthrough mode the TNC owns the GPS, so it is not opened here.
        If (My.Settings.gpsConnectAtStartup And Not My.Settings.gpsPassthrough) Then connectGPS()
        If My.Settings.aprsISconnectAtStartup Then
            _APRSISintentConnected = True
            ConnectAPRSIS(False)
        End If
        Me.Show()
        MessageStore.Load()
        ' The message store must be loaded before pending messages from a previous session can be
        ' timed out.
        MessageStore.TimeoutPendingOnStartup()
        resetWindows(False) 'Shift intercept forms back to the main form
        'Initialize weather overlays at startup
        StartWeatherOverlaysAtStartup()
        If My.Settings.soundMute Then
            _mute = True
            MuteToolStripMenuItem.Checked = True
        End If
        If My.Settings.firstTimeRun Then
            ' The first-run flag is cleared only once startup has got this far.
            My.Settings.firstTimeRun = False : My.Settings.Save()
        End If
        LoadAPRSObjects()
        PacketFilterService.Load()
        PacketFilterService.LoadPresets()
        UpdateFilterStatusLabel()
        _messageToast = New MessageToastForm()
        AddHandler _messageToast.ToastClicked, AddressOf OnToastClicked
        AddHandler MessagingForm.VisibleChanged, AddressOf OnMessagingFormVisibleChanged
        UpdateMsgStatusLabel()
        Splash.BumpBar("Check for updates.")
        Splash.Close()
        ' The label reads "Latest Version" until the first background check, which starts at once,
        ' reports a newer build.
        ShowLatestVersionLabel()
        StartPeriodicUpdateCheck()
        InitializeStatusBarToolTips()
        InitializeAuthorMessages()
        Dim drawTrackItem As New ToolStripMenuItem("✏  Start Drawing Track")
        AddHandler drawTrackItem.Click, AddressOf StartDrawingTrack_Click
        ContextMenuStrip3.Items.Add(drawTrackItem)
        Dim measureDistanceItem As New ToolStripMenuItem("📏  Measure Distance")
        AddHandler measureDistanceItem.Click, AddressOf MeasureDistance_Click
        ContextMenuStrip3.Items.Add(measureDistanceItem)
    End Sub

    Private Sub PacketFilterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PacketFilterToolStripMenuItem.Click
        ' A single form is reused. A new one is created only after the old one was closed and
        ' disposed. The offset location applies unless RestoreWindowPlacement sets another.
        If _packetFilterForm Is Nothing OrElse _packetFilterForm.IsDisposed Then
            _packetFilterForm = New PacketFilterForm()
            _packetFilterForm.Location = New Point(Me.Location.X + 80, Me.Location.Y + 80)
            _packetFilterForm.RestoreWindowPlacement()
        End If
        _packetFilterForm.Show()
        _packetFilterForm.BringToFront()
    End Sub

    Private Sub FilterStatusLabel_Click(sender As Object, e As EventArgs) Handles FilterStatusLabel.Click
        ' The toggle is saved before every station is re-evaluated against it.
        PacketFilterService.Config.Enabled = Not PacketFilterService.Config.Enabled
        PacketFilterService.Save()
        SweepStationsForFilter()
        UpdateFilterStatusLabel()
    End Sub

    Public Sub SweepStationsForFilter()
        For Each record In stations
            Dim data As Report = CType(record, Report)
            ApplyFilterToStation(data)
        Next
        ' The map is invalidated once after all markers are updated, not once per station.
        MapControl1.Invalidate()
        _lastHeardFilter?.Sweep()
    End Sub

    Private Sub ApplyFilterToStation(data As Report)
        ' Stations without a symbol have no marker to show or hide.
        If data.symbol Is Nothing Then Return
        Dim passes = PacketFilterService.PassesFilter(
            data.callsign, data.group, data.unprotoPath, data.comment,
            data.symbol.SymbolTable, data.symbol.SymbolCode, data.source, data.tncNumber)
        SetStationMarkerVisibility(data.symbol, data.trackingPolygons, passes)
    End Sub

End Class
