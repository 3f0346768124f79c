Imports PinPoint.LanguageSpecificStrings
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Math
Imports System.Security.Principal
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net.Mail
Imports Newtonsoft
Imports PinPoint.RoadWarrior
Imports PinPoint.WinlinkClient
Imports System.Web.Script.Serialization


Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' Intercept keys for the messaging window and the map drawing tools.
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        ' Respond to specific keys
        If keyData = Keys.F10 Then
            ' F10 is tested before any drawing-mode state, so it opens Messaging even in the
            ' middle of drawing a track or measuring; returning True marks the key as handled so
            ' it never reaches the focused control.
            OpenMessagingForm()
            Return True
        ElseIf _isDrawingTrack Then
            ' While a track is being drawn, Backspace removes the most recent point and Escape
            ' commits the track; any other key drops out of the Select and reaches the base
            ' handler at the end.
            Select Case keyData
                Case Keys.Back
                    UndoLastTrackPoint()
                    Return True
                Case Keys.Escape
                    CommitDrawnTrack()
                    Return True
            End Select
        ElseIf _isMovingMarker AndAlso keyData = Keys.Escape Then
            ' The modes are checked in a fixed order (track drawing, marker move, distance
            ' measuring, ADS-B area drawing), so Escape only acts on the first mode whose flag is
            ' set.
            CancelMarkerMove()
            Return True
        ElseIf _isMeasuringDistance AndAlso keyData = Keys.Escape Then
            FinishMeasureDistance()
            Return True
        ElseIf _isDrawingAdsbArea AndAlso keyData = Keys.Escape Then
            EndAdsbAreaDraw(False)
            Return True
        End If
        ' Keys not consumed above get default processing, so menu shortcuts and the KeyDown
        ' handler below still receive them.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Function-key handler for the form's KeyDown event. Holding Shift turns wheel zoom off; it is
    ''' turned back on by Main_KeyUp, Main_Deactivate or ContextMenuStrip3_Closed, so those handlers
    ''' must stay paired with this one.
    ''' </summary>
    Private Sub Options_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.ShiftKey Then MapControl1.MouseWheelZoomEnabled = False

        Select Case e.KeyCode
            Case Keys.F1
                ' F1 sends a position beacon at once rather than waiting for the beacon schedule,
                ' and logs that it was a manual send.
                sendPositionBeacon(True)
                functions.Log("SendBeaconToolStripMenuItem_Click: Initiated manual send of position beacon")
            Case Keys.F2
                ' F2 follows the same steps as OptionsToolStripMenuItem_Click but does not refresh
                ' the author messages view after the dialog closes.
                Dim optionsForm As New Options
                ' The reminder dialog is shown only when remindConnectedDevices is on and at least
                ' one thing is live: any TNC, GPS, APRS-IS, or a NEXRAD, warnings or wildfire
                ' object.
                If (IsAnyTncActive Or
                        _gpsConnected Or
                        _APRSISConnected Or
                        _nexrad IsNot Nothing Or
                        _warnings IsNot Nothing Or
                        _wildfire IsNot Nothing) And
                        My.Settings.remindConnectedDevices Then
                    ConnectedWarning.ShowDialog()
                End If
                ' Only an Abort result from the Options dialog shuts the program down through
                ' EndPinpoint; any other result leaves it running.
                If optionsForm.ShowDialog = System.Windows.Forms.DialogResult.Abort Then
                    EndPinpoint()
                Else
                End If
                optionsForm.Dispose()
            Case Keys.F3
                ' F3, F4 and F5 open the message editor prefilled with our callsign, an addressee,
                ' placeholder text and the current _messageNumber; F3 uses the WRITEBULLETIN mode
                ' for addressee BLN1, while F4 and F5 use WRITE.
                EditMessage(My.Settings.aprsMyCallsign, "BLN1", "", _messageNumber.ToString, "WRITEBULLETIN", Nothing, Nothing)
            Case Keys.F4
                EditMessage(My.Settings.aprsMyCallsign, "SMS", "@number", _messageNumber.ToString, "WRITE", Nothing, Nothing)
            Case Keys.F5
                EditMessage(My.Settings.aprsMyCallsign, "EMAIL-2", "email@domain", _messageNumber.ToString, "WRITE", Nothing, Nothing)
            Case Keys.F6
                OpenNewMessage()
            Case Keys.F7
                ' F7 opens the WLNK conversation thread when the thread layout is chosen, and
                ' otherwise opens the classic editor addressed to WLNK.
                If IsThreadLayoutChosen Then
                    OpenMessageThread("WLNK")
                Else
                    EditMessage(My.Settings.aprsMyCallsign, "WLNK", "SP callsign subject", _messageNumber.ToString, "WRITE", Nothing, Nothing)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Releasing Shift undoes the wheel-zoom block set in Options_KeyDown.
    ''' </summary>
    Private Sub Main_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.ShiftKey Then MapControl1.MouseWheelZoomEnabled = True
    End Sub
    ''' <summary>
    ''' If the window loses focus while Shift is held, its KeyUp never reaches this form, so wheel
    ''' zoom is restored here to keep it from staying disabled.
    ''' </summary>
    Private Sub Main_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        MapControl1.MouseWheelZoomEnabled = True
    End Sub
    ''' <summary>
    ''' The form can miss the Shift KeyUp while the context menu is open, so on close wheel zoom is
    ''' restored unless Control.ModifierKeys shows Shift is still physically held down.
    ''' </summary>
    Private Sub ContextMenuStrip3_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles ContextMenuStrip3.Closed
        If (Control.ModifierKeys And Keys.Shift) = 0 Then MapControl1.MouseWheelZoomEnabled = True
    End Sub

    ''' <summary>
    ''' Startup sequence run when the map control loads. It hides the form, shows the splash and
    ''' bumps its progress bar at each stage, then shows the form near the end. Order matters:
    ''' providers are registered before SetMapProvider picks one, symbols load before LastHeard
    ''' takes its ImageList, and the message store loads before the unread count is shown.
    ''' </summary>
    Private Sub MapControl1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MapControl1.Load
        ' Apply the tile cache folder to the map control.
        DataLocationService.ApplyTileCacheFolder(MapControl1)
        ' Caps GMap.NET's shared in-memory tile cache for the whole application.
        GMaps.Instance.MemoryCache.Capacity = 100

        ' Some settings are user selectable.
        ' Units of measurement, metric or imperial.
        If My.Settings.useMetricOverride Then
            ' The override can only force metric on; when it is off, _metric keeps whatever value
            ' it already had.
            _metric = True
        End If

        ' Beacon destination override (useful if changes to APRS.FI servers happen in the future).
        If My.Settings.toCallOverrideEnabled And My.Settings.toCallOverride.Trim <> "" Then
            ' The override replaces toCallVersionNumber only when it is enabled and not blank
            ' after trimming.
            toCallVersionNumber = My.Settings.toCallOverride
        End If

        ' The main window stays hidden behind the splash until Me.Show further down.
        Me.Hide()
        Splash.Show()
        Splash.Update()

        ' Add the OpenAIP provider to the list of providers.
        If Not GMapProviders.List.Contains(OpenAipProvider.Instance) Then GMapProviders.List.Add(OpenAipProvider.Instance)
        ' The Contains checks keep a provider instance from being added twice if this handler runs
        ' again; all providers are registered before Options.SetMapProvider runs below.
        If Not GMapProviders.List.Contains(OpenAipTopoProvider.Instance) Then GMapProviders.List.Add(OpenAipTopoProvider.Instance)


        ' --- Free (no token required) base map providers ---
        If Not GMapProviders.List.Contains(CartoPositronProvider.Instance) Then GMapProviders.List.Add(CartoPositronProvider.Instance)
        If Not GMapProviders.List.Contains(CartoDarkMatterProvider.Instance) Then GMapProviders.List.Add(CartoDarkMatterProvider.Instance)
        If Not GMapProviders.List.Contains(OpenTopoMapProvider.Instance) Then GMapProviders.List.Add(OpenTopoMapProvider.Instance)
        If Not GMapProviders.List.Contains(CartoVoyagerProvider.Instance) Then GMapProviders.List.Add(CartoVoyagerProvider.Instance)
        If Not GMapProviders.List.Contains(StamenTonerProvider.Instance) Then GMapProviders.List.Add(StamenTonerProvider.Instance)
        If Not GMapProviders.List.Contains(StamenTonerLiteProvider.Instance) Then GMapProviders.List.Add(StamenTonerLiteProvider.Instance)
        If Not GMapProviders.List.Contains(StamenTonerBlackliteProvider.Instance) Then GMapProviders.List.Add(StamenTonerBlackliteProvider.Instance)
        If Not GMapProviders.List.Contains(StamenTerrainProvider.Instance) Then GMapProviders.List.Add(StamenTerrainProvider.Instance)

        ' --- US-specific base layers (imagery is US-only) ---
        If Not GMapProviders.List.Contains(EsriWorldImageryProvider.Instance) Then GMapProviders.List.Add(EsriWorldImageryProvider.Instance)
        If Not GMapProviders.List.Contains(UsgsTopoProvider.Instance) Then GMapProviders.List.Add(UsgsTopoProvider.Instance)
        If Not GMapProviders.List.Contains(UsgsImageryTopoProvider.Instance) Then GMapProviders.List.Add(UsgsImageryTopoProvider.Instance)

        ' Check if this is the first time running PinPoint.
        Splash.BumpBar("First time run check.")
        ' When checkFirstTimeRun returns False, End stops the process at once, before the log
        ' file, timers or any connection exists.
        If Not checkFirstTimeRun() Then End

        ' Initialize the logfile.
        Splash.BumpBar("Initialize logfile.")
        ' The log file is set up only when debugging is on.
        If My.Settings.debugOn Then initLogfile()

        ' ========================================
        ' Initialize the map, but don't show it.
        ' ========================================
        Splash.BumpBar("Set up map tiles.")

        ' Set the connection to online mode
        MapControl1.Manager.Mode = AccessMode.ServerAndCache

        ' Start the memory cleanup timer.
        enableMemoryCleanupTimer()

        ' Set night mode / day mode.
        mapNightMode(My.Settings.mapNightModeOn)

        ' Identify our program to web application servers like Open Elevation.
        GMapProvider.UserAgent = HttpUserAgent

        ' ========================================
        ' Start the housekeeping tasks.
        ' ========================================

        Splash.BumpBar("Start housekeeping tasks.")

        ' Populate our callsign variants.
        ' Ø = null character, it makes sense when using a small font size.
        Dim tempCallsign As String = My.Settings.aprsMyCallsign.Replace("Ø", "0")
        ' Drops the SSID after the first hyphen, with Ø already mapped to 0; for example "AB1CD-9"
        ' gives "AB1CD", and a callsign with no hyphen is used unchanged.
        If tempCallsign.IndexOf("-") <> -1 Then
            _NoSSIDcallsign = tempCallsign.Substring(0, tempCallsign.IndexOf("-"))
        Else
            _NoSSIDcallsign = tempCallsign
        End If

        ' Load our Winlink message counter.
        If My.Settings.messagingMessageCounter > 0 Then
            ' A saved counter of zero or less leaves _messageNumber at its initial value.
            _messageNumber = My.Settings.messagingMessageCounter
        End If

        ' Re-try Auto connect for items setup as Auto - in case they were off at startup or dropped out
        ' then will retry every 5 sec to connect until all reconnected or user stops. This is PinPoint's own connection (RF, Inet, or GPS)
        ' and Not Inet NWS Alerts (which have own logic)
        _retryTimer = New System.Windows.Forms.Timer()
        ' RetryTimer_Tick runs every 5000 ms for the life of the form.
        _retryTimer.Interval = 5000
        AddHandler _retryTimer.Tick, New EventHandler(AddressOf RetryTimer_Tick)
        _retryTimer.Start()

        ' Start the watchdog timer. This will keep track of when we last sent
        ' a position or weather update. If the timer has expired, then the watchdog
        ' will resend. This will be used for weather telemetry to resend if
        ' we drop our connection to the TNC.
        _watchdogTimer = New System.Windows.Forms.Timer()
        ' The watchdog tick rate comes from WeatherSendCheckMilliseconds; WatchdogTimer_Tick
        ' decides whether a resend is due.
        _watchdogTimer.Interval = WeatherSendCheckMilliseconds
        AddHandler _watchdogTimer.Tick, New EventHandler(AddressOf WatchdogTimer_Tick)
        _watchdogTimer.Start()

        ' Enable the cleanup timer.
        enableCleanupTimer()

        ' ========================================
        ' Set up the map.
        ' ========================================
        Splash.BumpBar("Initialize map.")

        ' Set the map provider. This will also set the DDL input select statement for the
        ' options > Map tab.
        Options.SetMapProvider(My.Settings.mapProvider)

        With MapControl1
            ' Minimum and maximum zoom are set from settings before the default zoom is applied.
            .MinZoom = CInt(My.Settings.mapMinZoom)
            .MaxZoom = CInt(My.Settings.mapMaxZoom)
            .Zoom = My.Settings.mapDefaultZoom
            ' Disable the Alt key as a means of selection, we'll use it for rotation.
            .DisableAltForSelection = True
            ' Enable map dragging.
            .CanDragMap = True
            ' Enable user to zoom MapControl1 by mouse wheel
            .MouseWheelZoomEnabled = True
            ' Set the mouse wheel to zoom the map at the location of the mouse.
            .MouseWheelZoomType = MouseWheelZoomType.MousePositionAndCenter
            ' Dragging uses the left button, and Alt is kept free of selection so it can be used
            ' for rotation.
            .DragButton = System.Windows.Forms.MouseButtons.Left 'set left mouse button for dragging map
            ' The center crosshair follows the saved setting.
            .ShowCenter = My.Settings.mapShowCrosshair
        End With

        ' ========================================
        ' Show the map, set the defaults.
        ' ========================================
        Splash.BumpBar("Set map defaults.")

        ' Show the map scale display level.
        MapControl1.MapScaleInfoEnabled = False
        ' GMap's built-in scale is turned off; instead these three Paint handlers draw the scale,
        ' the measure-distance label and the ADS-B area label on every repaint, in the order they
        ' were added.
        AddHandler MapControl1.Paint, AddressOf DrawMapScale
        AddHandler MapControl1.Paint, AddressOf DrawMeasureDistanceLabel
        AddHandler MapControl1.Paint, AddressOf DrawAdsbAreaLabel

        ' Only sets the menu checkmark to match the saved scale setting.
        If My.Settings.mapShowScale Then MapScaleToolStripMenuItem.Checked = True

        ' Add the route layer.
        routesOverlay = New GMapOverlay("routesOverlay")
        ' Overlays are added in a fixed order (routes, then station symbols, then icons), and
        ' GMap.NET draws them in collection order, so later layers paint over earlier ones.
        MapControl1.Overlays.Add(routesOverlay)

        ' Add the station symbols layer.
        objectOverlay = New GMapOverlay("objectOverlay")
        ' Station markers and their tracking polygons go on this layer; ApplyFilterToStation
        ' toggles their visibility.
        MapControl1.Overlays.Add(objectOverlay)

        ' Add the icons layer.
        iconOverlay = New GMapOverlay("iconOverlay")
        ' Icon layer, added last so it draws on top.
        MapControl1.Overlays.Add(iconOverlay)

        ' Don't focus map on mouse scroll.
        MapControl1.DisableFocusOnMouseEnter = True

        ' If the saved default position is not at Null Island LAT/LONG[0.0, 0.0] then
        ' move the map to the saved default position.
        If (My.Settings.mapDefaultPositionLatitude <> 0 And My.Settings.mapDefaultPositionLongitude <> 0) Then
            ' The map position and our own station's latitude, longitude, altitude and heading all
            ' come from the saved default, so mapMyStation below has a location before any GPS
            ' fix; both coordinates must be nonzero for this to happen.
            MapControl1.Position = New PointLatLng(My.Settings.mapDefaultPositionLatitude, My.Settings.mapDefaultPositionLongitude)
            _myLatitude = My.Settings.mapDefaultPositionLatitude
            _myLongitude = My.Settings.mapDefaultPositionLongitude
            _myAltitude = My.Settings.mapDefaultPositionAltitude
            _myHeading = My.Settings.mapDefaultHeading
            MapControl1.Zoom = My.Settings.mapDefaultZoom
        End If

        ' Show the base station position.
        If My.Settings.mapShowMyPosition Then mapMyStation()

        ' Populate the zoom level.
        zoomLabel.Text = MapControl1.Zoom.ToString

        ' Load the symbol files.
        Splash.BumpBar("Load APRS symbols.")
        ' When loadSymbols reports failure, EndPinpoint is called.
        If Not loadSymbols() Then
            EndPinpoint()
        End If

        ' ========================================
        ' Set up and initialize lastheard window.
        ' ========================================
        LastHeard.TreeView1.BeginUpdate()
        ' BeginUpdate and EndUpdate wrap the edits in Try/Finally, so the tree resumes painting
        ' even if a saved setting throws partway through.
        Try
            LastHeard.TreeView1.ImageList = symbolList
            LastHeard.TreeView1.ImageKey = My.Settings.lastheardDefaultSymbol
            LastHeard.TreeView1.SelectedImageKey = My.Settings.lastheardDefaultSymbol
            Splash.BumpBar("Initialize LastHeard window.")
            ' lastheardSymbols holds comma-separated "nodeKey|imageKey" pairs; for example
            ' "KEY|IMG" gives the first node with key KEY, searched at every level, the image IMG.
            ' Pairs with fewer than two parts and keys with no matching node are skipped.
            For Each Pair As String In Split(My.Settings.lastheardSymbols, ",")
                Dim tempPair As String() = Split(Pair, "|")
                If tempPair.Length >= 2 Then
                    Dim tempNodes As TreeNode() = LastHeard.TreeView1.Nodes.Find(tempPair(0), True)
                    If tempNodes.Length > 0 Then
                        tempNodes(0).ImageKey = tempPair(1)
                        tempNodes(0).SelectedImageKey = tempPair(1)
                    End If
                End If
            Next
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
        ' Caches the fixed parent nodes by key; a key with no node in the tree is simply left out
        ' of _treeParents.
        For Each parentKey In New String() {"REP:POS", "TCP:POS", "REP:MSC", "TCP:MSC", "REP:WTR", "TCP:WTR", "ERR"}
            Dim foundNodes = LastHeard.TreeView1.Nodes.Find(parentKey, True)
            If foundNodes.Length > 0 Then _treeParents(parentKey) = foundNodes(0)
        Next
        ' The controller is given the same _treeParents and _treeNodeCache collections, so it and
        ' this form share one set of node lookups.
        _lastHeardFilter = New LastHeardFilterController(LastHeard.TreeView1, _treeParents, _treeNodeCache)

        ' Build the Events status strip controls (hidden until an event occurs).
        _eventsStatusSeparator = New ToolStripStatusLabel() With {.Name = "EventsSeparatorLabel", .Text = " | ", .Visible = False}
        _eventsStatusLabel = New ToolStripStatusLabel() With {.Name = "EventsStatusLabel", .Text = "", .ToolTipText = "Click to open Events", .IsLink = False, .Visible = False}
        AddHandler _eventsStatusLabel.Click, AddressOf EventsStatusLabel_Click
        ' Both controls are inserted at the anchor's index, the separator last, so the strip reads
        ' separator, events label, ToolStripStatusLabel10; if the anchor is not in the strip,
        ' neither control is added.
        Dim watchdogAnchorIndex = StatusStrip1.Items.IndexOf(ToolStripStatusLabel10)
        If watchdogAnchorIndex >= 0 Then
            StatusStrip1.Items.Insert(watchdogAnchorIndex, _eventsStatusLabel)
            StatusStrip1.Items.Insert(watchdogAnchorIndex, _eventsStatusSeparator)
        End If

        ' Bring the GPS passthrough status to the status bar.
        If My.Settings.gpsPassthrough Then
            ' The passthrough status is shown only when the setting is on; in that case connectGPS
            ' is also skipped below.
            UpdateGpsPassthroughStatus()
        End If

        ' ========================================
        ' Start TNC and APRS-IS.
        ' ========================================
        Splash.BumpBar("Start TNC, APRS-IS, GPS tasks.")

        ' Set up and bring up the TNCs.
        CreateTncConnections()
        ' TNC connections must exist before the beacon schedules are built, and both come before
        ' any TNC marked in use and connect-at-startup is connected.
        CreateBeaconSchedules()

        For Each tnc In Tncs
            If tnc.Settings.IsInUse AndAlso tnc.Settings.ConnectAtStartup Then tnc.Connect()
        Next

        ' Beaconing as a whole follows whether any TNC beacon destination is enabled.
        If TncSettings.IsAnyBeaconDestinationEnabled Then
            EnableBeaconing()
        Else
            DisableBeaconing()
        End If

        ' If there are emergency beacon messages saved from a previous instance of PinPoint
        ' then warn the user.
        WarnAboutSavedEmergencyBeacons()

        ' Connect to GPS, if set in the options.
        If My.Settings.gpsConnectAtStartup And Not My.Settings.gpsPassthrough Then connectGPS()

        ' APRS-IS
        If My.Settings.aprsISconnectAtStartup Then
            ' The intent flag is set before ConnectAPRSIS, so the connection is recorded as wanted
            ' even if this first attempt fails.
            _APRSISintentConnected = True
            ConnectAPRSIS(False)
        End If

        ' ========================================
        ' Bring the program window to the front.
        ' ========================================
        Me.Show()
        ' Report any custom file locations back to the operator.
        DataLocationService.ReportStartupNotes()

        ' Load the messaging block list.
        BlocklistService.Load()

        ' Load saved Winlink-style messages and fail any OpenSends that were in
        ' flight when PinPoint was closed.
        MessageStore.Load()
        ' Runs after Load, so messages still waiting to send when the program last closed are
        ' marked as failed instead of staying in flight.
        MessageStore.TimeoutPendingOnStartup()
        ' Applies the saved ANSRVR setting once the message store is available.
        ApplyAnsrvrEnabledSetting()

        ' Arrange the windows on screen (but don't display them).
        resetWindows(False)

        ' Start any intended weather overlays.
        StartWeatherOverlaysAtStartup()

        ' Start International Space Station tracking if enabled.
        StartIssAtStartup()

        ' Start ADS-B live aircraft tracking if enabled (slide-in panel restores).
        StartAdsbAtStartup()

        ' If the saved mute setting is enabled, then check the menu item to lock in muting.
        If My.Settings.soundMute Then
            ' A saved mute is restored to both the runtime flag and the menu checkmark.
            _mute = True
            MuteToolStripMenuItem.Checked = True
        End If


        ' If this is the first time running this version then clear the flag.
        If My.Settings.firstTimeRun = True Then
            ' The first-run flag is cleared and saved only after the startup steps above have
            ' finished.
            My.Settings.firstTimeRun = False
            My.Settings.Save()
        End If

        ' ========================================
        ' Load APRS objects into the menu.
        LoadAPRSObjects()

        ' Rebuild the Imported Files menus from the saved import history.
        BuildImportedFilesMenus()

        ' Reload the previous imports at startup, deferred until after the form is loaded.
        Me.BeginInvoke(New Action(AddressOf ReloadPreviousImportsAtStartup))

        ' Load the packet filter configuration and persisted preset names, then set up the status-bar indicator.
        PacketFilterService.Load()
        ' Loads the filter configuration and its saved preset names before the status label reads
        ' Config.Enabled.
        PacketFilterService.LoadPresets()
        ' Sets the filter label text, color, tooltip and menu checkmark from the loaded
        ' configuration.
        UpdateFilterStatusLabel()

        ' Now that the UI and data layers are up, surface any problem found
        ' while loading the saved stations / tracking history / past imports.
        ReportSavedDataProblems()

        ' Create the desktop toast for incoming messages. It is suppressed while
        ' the Messaging window is already open.
        _messageToast = New MessageToastForm()
        ' One toast form is created and reused for every incoming message;
        ' MessagingForm.VisibleChanged is hooked so the unread count refreshes whenever that
        ' window opens or closes.
        AddHandler _messageToast.ToastClicked, AddressOf OnToastClicked
        AddHandler MessagingForm.VisibleChanged, AddressOf OnMessagingFormVisibleChanged

        ' Show the initial unread-message count in the status strip (now that the
        ' message store is loaded).
        UpdateMsgStatusLabel()

        ' ========================================
        ' Close the splash screen and show the
        ' latest version.
        ' ========================================
        Splash.BumpBar("Check for updates.")
        ' The splash closes only after all loading steps above; the version label and the periodic
        ' update check follow.
        Splash.Close()
        ShowLatestVersionLabel()

        ' Start the periodic update check so we don't rely on just being able to connect at startup
        StartPeriodicUpdateCheck()

        ' put the tooltip on displayed timers so it explains they actually change colour not disabled
        InitializeStatusBarToolTips()

        ' Initialize the author messages.
        InitializeAuthorMessages()

        ' Add the blocklist admin window to the View menu (just below Messaging).
        AddBlocklistMenuItem()

        ' Apply the local weather settings and set up the weather dashboard.
        ApplyLocalWeatherSettings()
        InitializeWeatherDashboard()

        ' Context menu items for drawing tracks and measuring distance on the map.
        Dim ctxStartTrack As New System.Windows.Forms.ToolStripMenuItem("✏  Start Drawing Track")
        ' These map context menu items are created at runtime and added to the end of
        ' ContextMenuStrip3.
        AddHandler ctxStartTrack.Click, AddressOf StartDrawingTrack_Click
        ContextMenuStrip3.Items.Add(ctxStartTrack)

        ' Measure Distance sets up the measuring mode that Escape ends in ProcessCmdKey.
        Dim ctxMeasure As New System.Windows.Forms.ToolStripMenuItem("📏  Measure Distance")
        AddHandler ctxMeasure.Click, AddressOf MeasureDistance_Click
        ContextMenuStrip3.Items.Add(ctxMeasure)

    End Sub

    ' -- Packet Filter --

    Private Sub PacketFilterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PacketFilterToolStripMenuItem.Click
        ' A single packet filter window is reused; a new one is made only if none exists or the
        ' last was disposed, and it is placed 80 pixels from the main window's corner before
        ' RestoreWindowPlacement applies any saved placement.
        If _packetFilterForm Is Nothing OrElse _packetFilterForm.IsDisposed Then
            _packetFilterForm = New PacketFilterForm()
            _packetFilterForm.Location = New System.Drawing.Point(Me.Location.X + 80, Me.Location.Y + 80)
            _packetFilterForm.RestoreWindowPlacement()
        End If
        ' Show plus BringToFront also surfaces a window that is already open behind others.
        _packetFilterForm.Show()
        _packetFilterForm.BringToFront()
    End Sub

    Private Sub FilterStatusLabel_Click(sender As Object, e As EventArgs) Handles FilterStatusLabel.Click
        ' Flips the filter, saves at once, reapplies it to every station, and updates the label
        ' last so it shows the new state.
        PacketFilterService.Config.Enabled = Not PacketFilterService.Config.Enabled
        PacketFilterService.Save()
        SweepStationsForFilter()
        UpdateFilterStatusLabel()
    End Sub

    ' Sweep all known stations against the current filter and apply or restore marker
    ' visibility for each.  Used when the filter is toggled at runtime.
    Public Sub SweepStationsForFilter()
        ' Every item in stations is treated as a Report; the map is invalidated once after the
        ' loop rather than once per station.
        For Each item As Object In stations
            Dim data As Report = CType(item, Report)
            ApplyFilterToStation(data)
        Next
        ' The Last Heard sweep runs only if the filter controller has been created.
        MapControl1.Invalidate()
        _lastHeardFilter?.Sweep()
    End Sub

    ' Applies or removes the hidden visibility for one station marker based on
    ' the current filter result, including all trackingPolygons segments so track
    ' routes also disappear when filtered.
    Private Sub ApplyFilterToStation(data As Report)
        ' Stations without a map symbol are skipped, so their tracking polygons are left
        ' untouched.
        If data.symbol IsNot Nothing Then
            Dim passes As Boolean = PacketFilterService.PassesFilter(
                data.callsign, data.group, data.unprotoPath, data.comment,
                data.symbol.SymbolTable, data.symbol.SymbolCode, data.source, data.tncNumber)

            ' Echoes of our own local weather are always hidden, whatever PassesFilter returned.
            If IsLocalWeatherEcho(data.callsign) Then passes = False

            ' The symbol and all its track segments get the same visibility, so trails never
            ' remain on the map without their station.
            SetStationMarkerVisibility(data.symbol, data.trackingPolygons, passes)
        End If
    End Sub

    ' Sets the visibility of a station's primary marker and every tracking-polygon
    ' segment together.  This keeps the trails hidden alongside the symbol when a
    ' station is filtered out or isn't suitable.
    Private Shared Sub SetStationMarkerVisibility(symbol As MapIcon,
                                                  trackingPolygons() As GMapPolygon,
                                                  isVisible As Boolean)
        ' Accepts a null symbol, a null polygon array or null entries in it, and skips each of
        ' them.
        If symbol IsNot Nothing Then symbol.IsVisible = isVisible
        If trackingPolygons IsNot Nothing Then
            For Each polygon In trackingPolygons
                If polygon IsNot Nothing Then polygon.IsVisible = isVisible
            Next
        End If
    End Sub

    ' -- Message Store --

    ' Shows the live unread-message count in the status strip (empty when none).
    ' Call after anything changes the inbox read state.
    Public Sub UpdateMsgStatusLabel()
        ' When called from a worker thread, the update is queued to the UI thread with BeginInvoke
        ' and the caller returns without waiting.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf UpdateMsgStatusLabel))
            Return
        End If
        Dim unread As Integer = MessageStore.UnreadCount(MessageFolder.Inbox)
        If unread > 0 Then
            ' For example one unread message gives "1 New Msg" and three give "3 New Msgs".
            MsgStatusLabel.Text = $"{unread} New Msg{If(unread = 1, "", "s")}"
            MsgStatusLabel.ForeColor = Color.OrangeRed
            MsgStatusLabel.Visible = True
            MsgSeparatorLabel.Visible = True
        Else
            MsgStatusLabel.Visible = False
            MsgSeparatorLabel.Visible = False
        End If
    End Sub

    ' Clicking the message status label opens the Messaging window.
    Private Sub MsgStatusLabel_Click(sender As Object, e As EventArgs) Handles MsgStatusLabel.Click
        OpenMessagingForm()
    End Sub

    ' Updates the Events status strip label with the current unread event count and
    ' highest-severity color.  Hidden when there are no unread events.
    Friend Sub UpdateEventsStatusLabel(unreadCount As Integer, worstSeverity As EventSeverity)
        ' The lambda captures both arguments so the queued UI-thread call gets the same values.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() UpdateEventsStatusLabel(unreadCount, worstSeverity)))
            Return
        End If
        ' Returns early if called before the label is created during MapControl1_Load.
        If _eventsStatusLabel Is Nothing Then Return
        If unreadCount = 0 Then
            _eventsStatusLabel.Visible = False
            _eventsStatusSeparator.Visible = False
            Return
        End If
        ' For example 2 unread events whose worst is a warning show "2 Events" in OrangeRed; only
        ' an Error severity turns it Crimson.
        _eventsStatusLabel.Text = $"{unreadCount} Event{If(unreadCount = 1, "", "s")}"
        _eventsStatusLabel.ForeColor = If(worstSeverity = EventSeverity.Error, Color.Crimson, Color.OrangeRed)
        _eventsStatusLabel.Visible = True
        _eventsStatusSeparator.Visible = True
    End Sub

    ' Clicking the Events status label opens the Events List window.
    Private Sub EventsStatusLabel_Click(sender As Object, e As EventArgs)
        ' Show and BringToFront reuse the default EventsList instance rather than creating a new
        ' window.
        EventsList.Show()
        EventsList.BringToFront()
    End Sub

    ' Shows the incoming-message desktop toast (suppressed if the Messaging window
    ' is already open, which means the message is already visible there).
    Private Sub ShowMessageToast(fromCallsign As String, messageText As String, Optional groupName As String = Nothing)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() ShowMessageToast(fromCallsign, messageText, groupName)))
            Return
        End If
        ' Only the most recent toast's callsign and group are kept, so OnToastClicked always jumps
        ' to the latest sender.
        If Not MessagingForm.Visible Then
            _lastToastCallsign = fromCallsign
            _lastToastGroup = groupName
            _messageToast.ShowToast(fromCallsign, messageText, Me)
        End If
    End Sub

    ' Clicking the toast jumps to the conversation that produced it: an ANSRVR group
    ' opens the Groups tab in the Messaging window; a Winlink / direct-chat thread
    ' opens the thread window. Otherwise it just brings the Messaging window up.
    Private Sub OnToastClicked(sender As Object, e As EventArgs)
        ' A group name takes priority; a thread opens only when the thread layout is chosen, the
        ' callsign is non-empty and IsConversationAddressee accepts it.
        If _lastToastGroup IsNot Nothing Then
            OpenAnsrvrGroupsForm(_lastToastGroup, True)
        ElseIf IsThreadLayoutChosen AndAlso _lastToastCallsign <> String.Empty AndAlso
               IsConversationAddressee(_lastToastCallsign) Then
            OpenMessageThread(_lastToastCallsign)
        Else
            OpenMessagingForm()
        End If
    End Sub

    ' Any time the Messaging window opens or closes, refresh the new-message count.
    Private Sub OnMessagingFormVisibleChanged(sender As Object, e As EventArgs)
        ' Covers both opening and closing the Messaging window.
        UpdateMsgStatusLabel()
    End Sub

    ' Brings the Messaging window forward (un-minimizing if needed) and gives it focus.
    Private Sub OpenMessagingForm()
        ' A minimized window is restored first, since Show and BringToFront alone leave it
        ' minimized.
        If MessagingForm.WindowState = FormWindowState.Minimized Then MessagingForm.WindowState = FormWindowState.Normal
        MessagingForm.Show()
        MessagingForm.BringToFront()
        MessagingForm.Activate()
    End Sub

    ' Updates the text, color, and checkmark to reflect the current filter state.
    ' Called at startup and whenever the filter is toggled.
    Public Sub UpdateFilterStatusLabel()
        ' The tooltip says whether the filter also applies to Last Heard, following
        ' Config.ApplyToLastHeard.
        If PacketFilterService.Config.Enabled Then
            FilterStatusLabel.Text = "Filter: On"
            FilterStatusLabel.ForeColor = Color.OrangeRed
            FilterStatusLabel.ToolTipText =
                If(PacketFilterService.Config.ApplyToLastHeard,
                   "Filter is active (map and Last Heard) — click to disable",
                   "Filter is active (map only) — click to disable")
            PacketFilterToolStripMenuItem.Checked = True
        Else
            FilterStatusLabel.Text = "Filter: Off"
            FilterStatusLabel.ForeColor = SystemColors.ControlText
            FilterStatusLabel.ToolTipText = "Filter is off — click to enable"
            PacketFilterToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        ' Same flow as the F2 key, but the author messages view is refreshed after the dialog
        ' closes, whatever the dialog result.
        Dim optionsForm As New Options
        If (IsAnyTncActive Or
                _gpsConnected Or
                _APRSISConnected Or
                _nexrad IsNot Nothing Or
                _warnings IsNot Nothing Or
                _wildfire IsNot Nothing) And
                My.Settings.remindConnectedDevices Then
            ConnectedWarning.ShowDialog()
        End If
        If optionsForm.ShowDialog = System.Windows.Forms.DialogResult.Abort Then
            EndPinpoint()
        Else
        End If
        optionsForm.Dispose()
        ' Refresh the author messages view.
        RefreshAuthorMessagesView()
    End Sub

    ' Adds the "Messaging Block List" entry to the View menu (just below Messaging)
    ' so the blocklist admin window can be launched directly.
    Private Sub AddBlocklistMenuItem()
        ' Any exception is logged and reported to the Events list as a warning, so a failure here
        ' does not interrupt the startup sequence that calls it.
        Try
            Dim item As New ToolStripMenuItem("Messaging Block List")
            AddHandler item.Click, Sub(s, ev) BlocklistActions.ShowBlocklistWindow(Me)
            ' The new item goes just after the Messaging entry; if that entry is not found, it is
            ' appended at the end of the View menu.
            Dim index = ViewToolStripMenuItem1.DropDownItems.IndexOf(ShowMessagingFormToolStripMenuItem)
            If index >= 0 Then
                ViewToolStripMenuItem1.DropDownItems.Insert(index + 1, item)
            Else
                ViewToolStripMenuItem1.DropDownItems.Add(item)
            End If
        Catch ex As Exception
            functions.Log("!!AddBlocklistMenuItem: " & ex.Message)
            EventsList.Write("The Messaging Block List menu item could not be added: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

End Class
