Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Main))
        MapControl1 = New GMap.NET.WindowsForms.GMapControl()
        MenuStrip1 = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        ImportGPXToolStripMenuItem = New ToolStripMenuItem()
        ImportKMZFileToolStripMenuItem = New ToolStripMenuItem()
        ImportGeoJSONFileToolStripMenuItem = New ToolStripMenuItem()
        ExportTracksWaypointsToolStripMenuItem = New ToolStripMenuItem()
        ImportMapCacheToolStripMenuItem = New ToolStripMenuItem()
        LoadSimulationToolStripMenuItem = New ToolStripMenuItem()
        SaveCurrentMapAsImageToolStripMenuItem = New ToolStripMenuItem()
        ExitToolStripMenuItem = New ToolStripMenuItem()
        ViewToolStripMenuItem = New ToolStripMenuItem()
        ClearTracksWaypointsToolStripMenuItem = New ToolStripMenuItem()
        ClearStationsToolStripMenuItem = New ToolStripMenuItem()
        RemoveMyAPRSObjectsToolStripMenuItem = New ToolStripMenuItem()
        CenterMapOnMyPositionToolStripMenuItem = New ToolStripMenuItem()
        SelectWeatherRadarSiteToolStripMenuItem = New ToolStripMenuItem()
        ShowWeatherRadarToolStripMenuItem = New ToolStripMenuItem()
        ShowWeatherWarningsToolStripMenuItem = New ToolStripMenuItem()
        ShowWildfireOverlayToolStripMenuItem = New ToolStripMenuItem()
        ShowIssToolStripMenuItem = New ToolStripMenuItem()
        AddressSearchToolStripMenuItem = New ToolStripMenuItem()
        PacketFilterToolStripMenuItem = New ToolStripMenuItem()
        ToolsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripMenuItem()
        ConnectAPRSISToolStripMenuItem = New ToolStripMenuItem()
        ConnectGPSToolStripMenuItem = New ToolStripMenuItem()
        ShowAircraftToolStripMenuItem = New ToolStripMenuItem()
        SendBeaconToolStripMenuItem = New ToolStripMenuItem()
        BeaconAllMyAPRSObjectsToolStripMenuItem = New ToolStripMenuItem()
        SendMessageF6ToolStripMenuItem = New ToolStripMenuItem()
        SendBulletinToolStripMenuItem = New ToolStripMenuItem()
        SendSMSToolStripMenuItem = New ToolStripMenuItem()
        SendEmailViaGatewayToolStripMenuItem = New ToolStripMenuItem()
        SendWinLinkMessageF7ToolStripMenuItem = New ToolStripMenuItem()
        MuteToolStripMenuItem = New ToolStripMenuItem()
        OptionsToolStripMenuItem = New ToolStripMenuItem()
        ViewToolStripMenuItem1 = New ToolStripMenuItem()
        LastheardWindowToolStripMenuItem = New ToolStripMenuItem()
        GPSWindowToolStripMenuItem = New ToolStripMenuItem()
        CommMonitorWindowToolStripMenuItem = New ToolStripMenuItem()
        EventsWindowToolStripMenuItem = New ToolStripMenuItem()
        ShowAircraftListToolStripMenuItem = New ToolStripMenuItem()
        ShowMessagingFormToolStripMenuItem = New ToolStripMenuItem()
        AnsrvrGroupsToolStripMenuItem = New ToolStripMenuItem()
        MapScaleToolStripMenuItem = New ToolStripMenuItem()
        SaveCurrentWindowSizesPositionsToolStripMenuItem = New ToolStripMenuItem()
        ResetWindowSizesPositionsToolStripMenuItem = New ToolStripMenuItem()
        AboutCreditsToolStripMenuItem = New ToolStripMenuItem()
        ZoomInButton = New Button()
        ZoomOutButton = New Button()
        Label1 = New Label()
        Label2 = New Label()
        LatLabel = New Label()
        LonLabel = New Label()
        SerialPort1 = New IO.Ports.SerialPort(components)
        StatusStrip1 = New StatusStrip()
        TNCStatusLabel = New ToolStripStatusLabel()
        ToolStripStatusLabel2 = New ToolStripStatusLabel()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        ToolStripStatusLabel3 = New ToolStripStatusLabel()
        ToolStripStatusLabel6 = New ToolStripStatusLabel()
        GPSStatusLabel = New ToolStripStatusLabel()
        ToolStripStatusLabel7 = New ToolStripStatusLabel()
        APRSISStatusLabel = New ToolStripStatusLabel()
        serverLinkLabel = New ToolStripStatusLabel()
        ToolStripStatusLabel9 = New ToolStripStatusLabel()
        BeaconStatusLabel = New ToolStripStatusLabel()
        ToolStripStatusLabel8 = New ToolStripStatusLabel()
        ToolStripStatusLabel11 = New ToolStripStatusLabel()
        AdsbSeparatorLabel = New ToolStripStatusLabel()
        AdsbStatusLabel = New ToolStripStatusLabel()
        IssSeparatorLabel = New ToolStripStatusLabel()
        IssStatusLabel = New ToolStripStatusLabel()
        FilterSeparatorLabel = New ToolStripStatusLabel()
        FilterStatusLabel = New ToolStripStatusLabel()
        MsgSeparatorLabel = New ToolStripStatusLabel()
        MsgStatusLabel = New ToolStripStatusLabel()
        ToolStripStatusLabel10 = New ToolStripStatusLabel()
        UpdateStatusLabel = New ToolStripStatusLabel()
        Panel1 = New Panel()
        Label3 = New Label()
        zoomLabel = New Label()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        CallsignToolStripMenuItem = New ToolStripMenuItem()
        LastheardToolStripMenuItem = New ToolStripMenuItem()
        CommentToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        EnableTrackingToolStripMenuItem = New ToolStripMenuItem()
        TacticalCallToolStripMenuItem = New ToolStripMenuItem()
        SendMessageToolStripMenuItem = New ToolStripMenuItem()
        RemoveToolStripMenuItem = New ToolStripMenuItem()
        ShowTooltipToolStripMenuItem1 = New ToolStripMenuItem()
        CenterMapToolStripMenuItem = New ToolStripMenuItem()
        QRZCallSignLookupToolStripMenuItem = New ToolStripMenuItem()
        APRSFiToolStripMenuItem = New ToolStripMenuItem()
        ContextMenuStrip2 = New ContextMenuStrip(components)
        ShowTooltipToolStripMenuItem = New ToolStripMenuItem()
        EditWaypointToolStripMenuItem = New ToolStripMenuItem()
        MoveWaypointToolStripMenuItem = New ToolStripMenuItem()
        RemoveWaypointToolStripMenuItem = New ToolStripMenuItem()
        ContextMenuStrip3 = New ContextMenuStrip(components)
        MoveMyPositionToolStripMenuItem = New ToolStripMenuItem()
        AddAPRSObjectToolStripMenuItem = New ToolStripMenuItem()
        AddWaypointToolStripMenuItem = New ToolStripMenuItem()
        TrackAircraftHereToolStripMenuItem = New ToolStripMenuItem()
        DrawAircraftAreaToolStripMenuItem = New ToolStripMenuItem()
        CopyLocationToolStripMenuItem = New ToolStripMenuItem()
        CopyGridToolStripMenuItem = New ToolStripMenuItem()
        MarkerLabel = New Label()
        Timer2 = New Timer(components)
        Label4 = New Label()
        GridLabel = New Label()
        Label5 = New Label()
        Label6 = New Label()
        Panel2 = New Panel()
        AnimateRadarButton = New Button()
        VelocityButton = New Button()
        ReflectivityButton = New Button()
        Timer4 = New Timer(components)
        ContextMenuStrip4 = New ContextMenuStrip(components)
        EditAPRSObjectToolStripMenuItem = New ToolStripMenuItem()
        RemoveAPRSObjectToolStripMenuItem = New ToolStripMenuItem()
        MoveAPRSObjectToolStripMenuItem = New ToolStripMenuItem()
        LastBeaconToolStripMenuItem = New ToolStripMenuItem()
        BeaconNowToolStripMenuItem = New ToolStripMenuItem()
        ContextMenuStripRoute = New ContextMenuStrip(components)
        DeleteTrackToolStripMenuItem = New ToolStripMenuItem()
        ContextMenuStripPolygon = New ContextMenuStrip(components)
        DeletePolygonToolStripMenuItem = New ToolStripMenuItem()
        MenuStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        Panel1.SuspendLayout()
        ContextMenuStrip1.SuspendLayout()
        ContextMenuStrip2.SuspendLayout()
        ContextMenuStrip3.SuspendLayout()
        Panel2.SuspendLayout()
        ContextMenuStrip4.SuspendLayout()
        ContextMenuStripRoute.SuspendLayout()
        ContextMenuStripPolygon.SuspendLayout()
        SuspendLayout()
        ' 
        ' MapControl1
        ' 
        MapControl1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        MapControl1.Bearing = 0F
        MapControl1.CanDragMap = True
        MapControl1.EmptyTileColor = Color.Navy
        MapControl1.GrayScaleMode = False
        MapControl1.HelperLineOption = GMap.NET.WindowsForms.HelperLineOptions.DontShowHelperLines
        MapControl1.LevelsKeepInMemory = 5
        MapControl1.Location = New Point(0, 35)
        MapControl1.Margin = New Padding(3, 5, 3, 5)
        MapControl1.MarkersEnabled = True
        MapControl1.MaxZoom = 2
        MapControl1.MinZoom = 2
        MapControl1.MouseWheelZoomEnabled = True
        MapControl1.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionAndCenter
        MapControl1.Name = "MapControl1"
        MapControl1.NegativeMode = False
        MapControl1.PolygonsEnabled = True
        MapControl1.RetryLoadTile = 0
        MapControl1.RoutesEnabled = True
        MapControl1.ScaleMode = GMap.NET.WindowsForms.ScaleModes.Integer
        MapControl1.SelectedAreaFillColor = Color.FromArgb(CByte(33), CByte(65), CByte(105), CByte(225))
        MapControl1.ShowTileGridLines = False
        MapControl1.Size = New Size(1512, 846)
        MapControl1.TabIndex = 0
        MapControl1.Zoom = 0R
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.BackColor = SystemColors.Control
        MenuStrip1.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        MenuStrip1.GripMargin = New Padding(2, 2, 0, 2)
        MenuStrip1.ImageScalingSize = New Size(20, 20)
        MenuStrip1.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, ViewToolStripMenuItem, ToolsToolStripMenuItem, ViewToolStripMenuItem1})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(1512, 28)
        MenuStrip1.TabIndex = 1
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ImportGPXToolStripMenuItem, ImportKMZFileToolStripMenuItem, ImportGeoJSONFileToolStripMenuItem, ExportTracksWaypointsToolStripMenuItem, ImportMapCacheToolStripMenuItem, LoadSimulationToolStripMenuItem, SaveCurrentMapAsImageToolStripMenuItem, ExitToolStripMenuItem})
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(50, 24)
        FileToolStripMenuItem.Text = "File"
        ' 
        ' ImportGPXToolStripMenuItem
        ' 
        ImportGPXToolStripMenuItem.Name = "ImportGPXToolStripMenuItem"
        ImportGPXToolStripMenuItem.Size = New Size(314, 34)
        ImportGPXToolStripMenuItem.Text = "Import GPX File"
        ' 
        ' ImportKMZFileToolStripMenuItem
        ' 
        ImportKMZFileToolStripMenuItem.Name = "ImportKMZFileToolStripMenuItem"
        ImportKMZFileToolStripMenuItem.Size = New Size(314, 34)
        ImportKMZFileToolStripMenuItem.Text = "Import KMZ/KML File"
        ' 
        ' ImportGeoJSONFileToolStripMenuItem
        ' 
        ImportGeoJSONFileToolStripMenuItem.Name = "ImportGeoJSONFileToolStripMenuItem"
        ImportGeoJSONFileToolStripMenuItem.Size = New Size(314, 34)
        ImportGeoJSONFileToolStripMenuItem.Text = "Import GeoJSON File"
        ' 
        ' ExportTracksWaypointsToolStripMenuItem
        ' 
        ExportTracksWaypointsToolStripMenuItem.Name = "ExportTracksWaypointsToolStripMenuItem"
        ExportTracksWaypointsToolStripMenuItem.Size = New Size(314, 34)
        ExportTracksWaypointsToolStripMenuItem.Text = "Export Tracks and Waypoints"
        ' 
        ' ImportMapCacheToolStripMenuItem
        ' 
        ImportMapCacheToolStripMenuItem.Name = "ImportMapCacheToolStripMenuItem"
        ImportMapCacheToolStripMenuItem.Size = New Size(314, 34)
        ImportMapCacheToolStripMenuItem.Text = "Import Map Cache"
        ' 
        ' LoadSimulationToolStripMenuItem
        ' 
        LoadSimulationToolStripMenuItem.Name = "LoadSimulationToolStripMenuItem"
        LoadSimulationToolStripMenuItem.Size = New Size(314, 34)
        LoadSimulationToolStripMenuItem.Text = "Load Simulation"
        ' 
        ' SaveCurrentMapAsImageToolStripMenuItem
        ' 
        SaveCurrentMapAsImageToolStripMenuItem.Name = "SaveCurrentMapAsImageToolStripMenuItem"
        SaveCurrentMapAsImageToolStripMenuItem.Size = New Size(314, 34)
        SaveCurrentMapAsImageToolStripMenuItem.Text = "Save Current Map as Image"
        ' 
        ' ExitToolStripMenuItem
        ' 
        ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        ExitToolStripMenuItem.Size = New Size(314, 34)
        ExitToolStripMenuItem.Text = "Exit"
        ' 
        ' ViewToolStripMenuItem
        ' 
        ViewToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ClearTracksWaypointsToolStripMenuItem, ClearStationsToolStripMenuItem, RemoveMyAPRSObjectsToolStripMenuItem, CenterMapOnMyPositionToolStripMenuItem, SelectWeatherRadarSiteToolStripMenuItem, ShowWeatherRadarToolStripMenuItem, ShowWeatherWarningsToolStripMenuItem, ShowWildfireOverlayToolStripMenuItem, ShowIssToolStripMenuItem, AddressSearchToolStripMenuItem, PacketFilterToolStripMenuItem})
        ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        ViewToolStripMenuItem.Size = New Size(56, 24)
        ViewToolStripMenuItem.Text = "Map"
        ' 
        ' ClearTracksWaypointsToolStripMenuItem
        ' 
        ClearTracksWaypointsToolStripMenuItem.Name = "ClearTracksWaypointsToolStripMenuItem"
        ClearTracksWaypointsToolStripMenuItem.Size = New Size(305, 34)
        ClearTracksWaypointsToolStripMenuItem.Text = "Clear Tracks and Waypoints"
        ' 
        ' ClearStationsToolStripMenuItem
        ' 
        ClearStationsToolStripMenuItem.Name = "ClearStationsToolStripMenuItem"
        ClearStationsToolStripMenuItem.Size = New Size(305, 34)
        ClearStationsToolStripMenuItem.Text = "Clear Stations"
        ' 
        ' RemoveMyAPRSObjectsToolStripMenuItem
        ' 
        RemoveMyAPRSObjectsToolStripMenuItem.Name = "RemoveMyAPRSObjectsToolStripMenuItem"
        RemoveMyAPRSObjectsToolStripMenuItem.Size = New Size(305, 34)
        RemoveMyAPRSObjectsToolStripMenuItem.Text = "Remove My APRS Objects"
        ' 
        ' CenterMapOnMyPositionToolStripMenuItem
        ' 
        CenterMapOnMyPositionToolStripMenuItem.Name = "CenterMapOnMyPositionToolStripMenuItem"
        CenterMapOnMyPositionToolStripMenuItem.Size = New Size(305, 34)
        CenterMapOnMyPositionToolStripMenuItem.Text = "Center Map On My Position"
        ' 
        ' SelectWeatherRadarSiteToolStripMenuItem
        ' 
        SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
        SelectWeatherRadarSiteToolStripMenuItem.Name = "SelectWeatherRadarSiteToolStripMenuItem"
        SelectWeatherRadarSiteToolStripMenuItem.Size = New Size(305, 34)
        SelectWeatherRadarSiteToolStripMenuItem.Text = "Select Weather Radar Site"
        ' 
        ' ShowWeatherRadarToolStripMenuItem
        ' 
        ShowWeatherRadarToolStripMenuItem.Name = "ShowWeatherRadarToolStripMenuItem"
        ShowWeatherRadarToolStripMenuItem.Size = New Size(305, 34)
        ShowWeatherRadarToolStripMenuItem.Text = "NexRad Weather Radar"
        ' 
        ' ShowWeatherWarningsToolStripMenuItem
        ' 
        ShowWeatherWarningsToolStripMenuItem.Name = "ShowWeatherWarningsToolStripMenuItem"
        ShowWeatherWarningsToolStripMenuItem.Size = New Size(305, 34)
        ShowWeatherWarningsToolStripMenuItem.Text = "Weather Alerts"
        ' 
        ' ShowWildfireOverlayToolStripMenuItem
        ' 
        ShowWildfireOverlayToolStripMenuItem.Name = "ShowWildfireOverlayToolStripMenuItem"
        ShowWildfireOverlayToolStripMenuItem.Size = New Size(305, 34)
        ShowWildfireOverlayToolStripMenuItem.Text = "Wildfires"
        ' 
        ' ShowIssToolStripMenuItem
        ' 
        ShowIssToolStripMenuItem.Name = "ShowIssToolStripMenuItem"
        ShowIssToolStripMenuItem.Size = New Size(305, 34)
        ShowIssToolStripMenuItem.Text = "ISS && Satellites"
        ' 
        ' AddressSearchToolStripMenuItem
        ' 
        AddressSearchToolStripMenuItem.Name = "AddressSearchToolStripMenuItem"
        AddressSearchToolStripMenuItem.Size = New Size(305, 34)
        AddressSearchToolStripMenuItem.Text = "Address Search"
        ' 
        ' PacketFilterToolStripMenuItem
        ' 
        PacketFilterToolStripMenuItem.Name = "PacketFilterToolStripMenuItem"
        PacketFilterToolStripMenuItem.Size = New Size(305, 34)
        PacketFilterToolStripMenuItem.Text = "Packet Filter"
        ' 
        ' ToolsToolStripMenuItem
        ' 
        ToolsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ToolStripMenuItem1, ConnectAPRSISToolStripMenuItem, ConnectGPSToolStripMenuItem, ShowAircraftToolStripMenuItem, SendBeaconToolStripMenuItem, BeaconAllMyAPRSObjectsToolStripMenuItem, SendMessageF6ToolStripMenuItem, SendBulletinToolStripMenuItem, SendSMSToolStripMenuItem, SendEmailViaGatewayToolStripMenuItem, SendWinLinkMessageF7ToolStripMenuItem, MuteToolStripMenuItem, OptionsToolStripMenuItem})
        ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        ToolsToolStripMenuItem.Size = New Size(63, 24)
        ToolsToolStripMenuItem.Text = "Tools"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(398, 34)
        ToolStripMenuItem1.Text = "Connect TNC"
        ' 
        ' ConnectAPRSISToolStripMenuItem
        ' 
        ConnectAPRSISToolStripMenuItem.Name = "ConnectAPRSISToolStripMenuItem"
        ConnectAPRSISToolStripMenuItem.Size = New Size(398, 34)
        ConnectAPRSISToolStripMenuItem.Text = "Connect APRS-IS"
        ' 
        ' ConnectGPSToolStripMenuItem
        ' 
        ConnectGPSToolStripMenuItem.Name = "ConnectGPSToolStripMenuItem"
        ConnectGPSToolStripMenuItem.Size = New Size(398, 34)
        ConnectGPSToolStripMenuItem.Text = "Connect GPS"
        ' 
        ' ShowAircraftToolStripMenuItem
        ' 
        ShowAircraftToolStripMenuItem.Name = "ShowAircraftToolStripMenuItem"
        ShowAircraftToolStripMenuItem.Size = New Size(398, 34)
        ShowAircraftToolStripMenuItem.Text = "Connect ADSB"
        ShowAircraftToolStripMenuItem.ToolTipText = "Show aircraft on the map (ADS-B). Choose the data source and filters in Tools > Options > ADS-B."
        ' 
        ' SendBeaconToolStripMenuItem
        ' 
        SendBeaconToolStripMenuItem.Name = "SendBeaconToolStripMenuItem"
        SendBeaconToolStripMenuItem.Size = New Size(398, 34)
        SendBeaconToolStripMenuItem.Text = "Send Position Beacon (F1)"
        ' 
        ' BeaconAllMyAPRSObjectsToolStripMenuItem
        ' 
        BeaconAllMyAPRSObjectsToolStripMenuItem.Name = "BeaconAllMyAPRSObjectsToolStripMenuItem"
        BeaconAllMyAPRSObjectsToolStripMenuItem.Size = New Size(398, 34)
        BeaconAllMyAPRSObjectsToolStripMenuItem.Text = "Beacon All My APRS Objects"
        ' 
        ' SendMessageF6ToolStripMenuItem
        ' 
        SendMessageF6ToolStripMenuItem.Name = "SendMessageF6ToolStripMenuItem"
        SendMessageF6ToolStripMenuItem.Size = New Size(398, 34)
        SendMessageF6ToolStripMenuItem.Text = "Send Message (F6)"
        ' 
        ' SendBulletinToolStripMenuItem
        ' 
        SendBulletinToolStripMenuItem.Name = "SendBulletinToolStripMenuItem"
        SendBulletinToolStripMenuItem.Size = New Size(398, 34)
        SendBulletinToolStripMenuItem.Text = "Send Bulletin (F3)"
        ' 
        ' SendSMSToolStripMenuItem
        ' 
        SendSMSToolStripMenuItem.Name = "SendSMSToolStripMenuItem"
        SendSMSToolStripMenuItem.Size = New Size(398, 34)
        SendSMSToolStripMenuItem.Text = "Send SMS via Gateway (F4)"
        ' 
        ' SendEmailViaGatewayToolStripMenuItem
        ' 
        SendEmailViaGatewayToolStripMenuItem.Name = "SendEmailViaGatewayToolStripMenuItem"
        SendEmailViaGatewayToolStripMenuItem.Size = New Size(398, 34)
        SendEmailViaGatewayToolStripMenuItem.Text = "Send Email via Gateway (F5)"
        ' 
        ' SendWinLinkMessageF7ToolStripMenuItem
        ' 
        SendWinLinkMessageF7ToolStripMenuItem.Name = "SendWinLinkMessageF7ToolStripMenuItem"
        SendWinLinkMessageF7ToolStripMenuItem.Size = New Size(398, 34)
        SendWinLinkMessageF7ToolStripMenuItem.Text = "Send Message via WinLink Gateway (F7)"
        ' 
        ' MuteToolStripMenuItem
        ' 
        MuteToolStripMenuItem.Name = "MuteToolStripMenuItem"
        MuteToolStripMenuItem.Size = New Size(398, 34)
        MuteToolStripMenuItem.Text = "Mute Sounds"
        ' 
        ' OptionsToolStripMenuItem
        ' 
        OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        OptionsToolStripMenuItem.Size = New Size(398, 34)
        OptionsToolStripMenuItem.Text = "Options (F2)"
        ' 
        ' ViewToolStripMenuItem1
        ' 
        ViewToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {LastheardWindowToolStripMenuItem, GPSWindowToolStripMenuItem, CommMonitorWindowToolStripMenuItem, EventsWindowToolStripMenuItem, ShowAircraftListToolStripMenuItem, ShowMessagingFormToolStripMenuItem, AnsrvrGroupsToolStripMenuItem, MapScaleToolStripMenuItem, SaveCurrentWindowSizesPositionsToolStripMenuItem, ResetWindowSizesPositionsToolStripMenuItem, AboutCreditsToolStripMenuItem})
        ViewToolStripMenuItem1.Name = "ViewToolStripMenuItem1"
        ViewToolStripMenuItem1.Size = New Size(59, 24)
        ViewToolStripMenuItem1.Text = "View"
        ' 
        ' LastheardWindowToolStripMenuItem
        ' 
        LastheardWindowToolStripMenuItem.Name = "LastheardWindowToolStripMenuItem"
        LastheardWindowToolStripMenuItem.Size = New Size(380, 34)
        LastheardWindowToolStripMenuItem.Text = "Last Heard"
        ' 
        ' GPSWindowToolStripMenuItem
        ' 
        GPSWindowToolStripMenuItem.Name = "GPSWindowToolStripMenuItem"
        GPSWindowToolStripMenuItem.Size = New Size(380, 34)
        GPSWindowToolStripMenuItem.Text = "GPS Dashboard"
        ' 
        ' CommMonitorWindowToolStripMenuItem
        ' 
        CommMonitorWindowToolStripMenuItem.Name = "CommMonitorWindowToolStripMenuItem"
        CommMonitorWindowToolStripMenuItem.Size = New Size(380, 34)
        CommMonitorWindowToolStripMenuItem.Text = "Communications Monitor"
        ' 
        ' EventsWindowToolStripMenuItem
        ' 
        EventsWindowToolStripMenuItem.Name = "EventsWindowToolStripMenuItem"
        EventsWindowToolStripMenuItem.Size = New Size(380, 34)
        EventsWindowToolStripMenuItem.Text = "Events"
        ' 
        ' ShowAircraftListToolStripMenuItem
        ' 
        ShowAircraftListToolStripMenuItem.Name = "ShowAircraftListToolStripMenuItem"
        ShowAircraftListToolStripMenuItem.Size = New Size(380, 34)
        ShowAircraftListToolStripMenuItem.Text = "Aircraft List"
        ' 
        ' ShowMessagingFormToolStripMenuItem
        ' 
        ShowMessagingFormToolStripMenuItem.Name = "ShowMessagingFormToolStripMenuItem"
        ShowMessagingFormToolStripMenuItem.Size = New Size(380, 34)
        ShowMessagingFormToolStripMenuItem.Text = "Messages (F10)"
        ' 
        ' AnsrvrGroupsToolStripMenuItem
        ' 
        AnsrvrGroupsToolStripMenuItem.Name = "AnsrvrGroupsToolStripMenuItem"
        AnsrvrGroupsToolStripMenuItem.Size = New Size(380, 34)
        AnsrvrGroupsToolStripMenuItem.Text = "ANSRVR Groups"
        ' 
        ' MapScaleToolStripMenuItem
        ' 
        MapScaleToolStripMenuItem.Name = "MapScaleToolStripMenuItem"
        MapScaleToolStripMenuItem.Size = New Size(380, 34)
        MapScaleToolStripMenuItem.Text = "Map Scale"
        ' 
        ' SaveCurrentWindowSizesPositionsToolStripMenuItem
        ' 
        SaveCurrentWindowSizesPositionsToolStripMenuItem.Name = "SaveCurrentWindowSizesPositionsToolStripMenuItem"
        SaveCurrentWindowSizesPositionsToolStripMenuItem.Size = New Size(380, 34)
        SaveCurrentWindowSizesPositionsToolStripMenuItem.Text = "Save Current Window Sizes / Positions"
        ' 
        ' ResetWindowSizesPositionsToolStripMenuItem
        ' 
        ResetWindowSizesPositionsToolStripMenuItem.Name = "ResetWindowSizesPositionsToolStripMenuItem"
        ResetWindowSizesPositionsToolStripMenuItem.Size = New Size(380, 34)
        ResetWindowSizesPositionsToolStripMenuItem.Text = "Reset Window Sizes / Positions"
        ' 
        ' AboutCreditsToolStripMenuItem
        ' 
        AboutCreditsToolStripMenuItem.Name = "AboutCreditsToolStripMenuItem"
        AboutCreditsToolStripMenuItem.Size = New Size(380, 34)
        AboutCreditsToolStripMenuItem.Text = "Credits, Copyrights and License"
        ' 
        ' ZoomInButton
        ' 
        ZoomInButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ZoomInButton.Cursor = Cursors.Hand
        ZoomInButton.FlatStyle = FlatStyle.System
        ZoomInButton.Font = New Font("Microsoft Sans Serif", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ZoomInButton.Location = New Point(6, 6)
        ZoomInButton.Margin = New Padding(3, 5, 3, 5)
        ZoomInButton.Name = "ZoomInButton"
        ZoomInButton.Size = New Size(45, 35)
        ZoomInButton.TabIndex = 2
        ZoomInButton.Text = "+"
        ZoomInButton.UseVisualStyleBackColor = True
        ' 
        ' ZoomOutButton
        ' 
        ZoomOutButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ZoomOutButton.Cursor = Cursors.Hand
        ZoomOutButton.FlatStyle = FlatStyle.System
        ZoomOutButton.Font = New Font("Microsoft Sans Serif", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ZoomOutButton.Location = New Point(6, 43)
        ZoomOutButton.Margin = New Padding(3, 5, 3, 5)
        ZoomOutButton.Name = "ZoomOutButton"
        ZoomOutButton.Size = New Size(45, 35)
        ZoomOutButton.TabIndex = 3
        ZoomOutButton.Text = "-"
        ZoomOutButton.TextAlign = ContentAlignment.BottomCenter
        ZoomOutButton.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label1.Location = New Point(280, 8)
        Label1.Name = "Label1"
        Label1.Size = New Size(RemoveImportMenuNameLength, 20)
        Label1.TabIndex = 5
        Label1.Text = "Lat:"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label2.Location = New Point(484, 8)
        Label2.Name = "Label2"
        Label2.Size = New Size(MinVisibleTitleBarHeight, 20)
        Label2.TabIndex = 6
        Label2.Text = "Lon:"
        ' 
        ' LatLabel
        ' 
        LatLabel.AutoSize = True
        LatLabel.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LatLabel.Location = New Point(322, 8)
        LatLabel.Name = "LatLabel"
        LatLabel.Size = New Size(14, 20)
        LatLabel.TabIndex = 7
        LatLabel.Text = "-"
        ' 
        ' LonLabel
        ' 
        LonLabel.AutoSize = True
        LonLabel.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LonLabel.Location = New Point(530, 8)
        LonLabel.Name = "LonLabel"
        LonLabel.Size = New Size(14, 20)
        LonLabel.TabIndex = 8
        LonLabel.Text = "-"
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(20, 20)
        StatusStrip1.Items.AddRange(New ToolStripItem() {TNCStatusLabel, ToolStripStatusLabel2, ToolStripStatusLabel1, ToolStripStatusLabel3, ToolStripStatusLabel6, GPSStatusLabel, ToolStripStatusLabel7, APRSISStatusLabel, serverLinkLabel, ToolStripStatusLabel9, BeaconStatusLabel, ToolStripStatusLabel8, ToolStripStatusLabel11, AdsbSeparatorLabel, AdsbStatusLabel, IssSeparatorLabel, IssStatusLabel, FilterSeparatorLabel, FilterStatusLabel, MsgSeparatorLabel, MsgStatusLabel, ToolStripStatusLabel10, UpdateStatusLabel})
        StatusStrip1.Location = New Point(0, 850)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Padding = New Padding(3, 0, 21, 0)
        StatusStrip1.Size = New Size(1512, 32)
        StatusStrip1.TabIndex = 9
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' TNCStatusLabel
        ' 
        TNCStatusLabel.Name = "TNCStatusLabel"
        TNCStatusLabel.Size = New Size(80, 25)
        TNCStatusLabel.Text = "TNC: Off"
        ' 
        ' ToolStripStatusLabel2
        ' 
        ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        ToolStripStatusLabel2.Size = New Size(0, 25)
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(0, 25)
        ' 
        ' ToolStripStatusLabel3
        ' 
        ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        ToolStripStatusLabel3.Size = New Size(0, 25)
        ' 
        ' ToolStripStatusLabel6
        ' 
        ToolStripStatusLabel6.Name = "ToolStripStatusLabel6"
        ToolStripStatusLabel6.Size = New Size(26, 25)
        ToolStripStatusLabel6.Text = " | "
        ' 
        ' GPSStatusLabel
        ' 
        GPSStatusLabel.Name = "GPSStatusLabel"
        GPSStatusLabel.Size = New Size(79, 25)
        GPSStatusLabel.Text = "GPS: Off"
        ' 
        ' ToolStripStatusLabel7
        ' 
        ToolStripStatusLabel7.Name = "ToolStripStatusLabel7"
        ToolStripStatusLabel7.Size = New Size(16, 25)
        ToolStripStatusLabel7.Text = "|"
        ' 
        ' APRSISStatusLabel
        ' 
        APRSISStatusLabel.Name = "APRSISStatusLabel"
        APRSISStatusLabel.Size = New Size(112, 25)
        APRSISStatusLabel.Text = "APRS-IS: Off"
        ' 
        ' serverLinkLabel
        ' 
        serverLinkLabel.IsLink = True
        serverLinkLabel.Name = "serverLinkLabel"
        serverLinkLabel.Size = New Size(0, 25)
        ' 
        ' ToolStripStatusLabel9
        ' 
        ToolStripStatusLabel9.Name = "ToolStripStatusLabel9"
        ToolStripStatusLabel9.Size = New Size(26, 25)
        ToolStripStatusLabel9.Text = " | "
        ' 
        ' BeaconStatusLabel
        ' 
        BeaconStatusLabel.Name = "BeaconStatusLabel"
        BeaconStatusLabel.Size = New Size(104, 25)
        BeaconStatusLabel.Text = "Beacon: Off"
        ' 
        ' ToolStripStatusLabel8
        ' 
        ToolStripStatusLabel8.Name = "ToolStripStatusLabel8"
        ToolStripStatusLabel8.Size = New Size(21, 25)
        ToolStripStatusLabel8.Text = "| "
        ' 
        ' ToolStripStatusLabel11
        ' 
        ToolStripStatusLabel11.Name = "ToolStripStatusLabel11"
        ToolStripStatusLabel11.Size = New Size(108, 25)
        ToolStripStatusLabel11.Text = "NexRad: Off"
        ' 
        ' AdsbSeparatorLabel
        ' 
        AdsbSeparatorLabel.Name = "AdsbSeparatorLabel"
        AdsbSeparatorLabel.Size = New Size(26, 25)
        AdsbSeparatorLabel.Text = " | "
        ' 
        ' AdsbStatusLabel
        ' 
        AdsbStatusLabel.Name = "AdsbStatusLabel"
        AdsbStatusLabel.Size = New Size(99, 25)
        AdsbStatusLabel.Text = "ADS-B: Off"
        AdsbStatusLabel.ToolTipText = "ADS-B shows aircraft on the map. Click to connect."
        ' 
        ' IssSeparatorLabel
        ' 
        IssSeparatorLabel.Name = "IssSeparatorLabel"
        IssSeparatorLabel.Size = New Size(26, 25)
        IssSeparatorLabel.Text = " | "
        ' 
        ' IssStatusLabel
        ' 
        IssStatusLabel.Name = "IssStatusLabel"
        IssStatusLabel.Size = New Size(165, 25)
        IssStatusLabel.Text = "ISS && Satellites: Off"
        IssStatusLabel.ToolTipText = "The International Space Station (and any satellites you ticked) are not shown on the map. Click to show them."
        ' 
        ' FilterSeparatorLabel
        ' 
        FilterSeparatorLabel.Name = "FilterSeparatorLabel"
        FilterSeparatorLabel.Size = New Size(26, 25)
        FilterSeparatorLabel.Text = " | "
        ' 
        ' FilterStatusLabel
        ' 
        FilterStatusLabel.Name = "FilterStatusLabel"
        FilterStatusLabel.Size = New Size(85, 25)
        FilterStatusLabel.Text = "Filter: Off"
        FilterStatusLabel.ToolTipText = "Click to open Packet Filter"
        ' 
        ' MsgSeparatorLabel
        ' 
        MsgSeparatorLabel.Name = "MsgSeparatorLabel"
        MsgSeparatorLabel.Size = New Size(26, 25)
        MsgSeparatorLabel.Text = " | "
        MsgSeparatorLabel.Visible = False
        ' 
        ' MsgStatusLabel
        ' 
        MsgStatusLabel.Name = "MsgStatusLabel"
        MsgStatusLabel.Size = New Size(0, 25)
        MsgStatusLabel.ToolTipText = "Click to open Messages"
        MsgStatusLabel.Visible = False
        ' 
        ' ToolStripStatusLabel10
        ' 
        ToolStripStatusLabel10.Name = "ToolStripStatusLabel10"
        ToolStripStatusLabel10.Size = New Size(16, 25)
        ToolStripStatusLabel10.Text = "|"
        ' 
        ' UpdateStatusLabel
        ' 
        UpdateStatusLabel.Name = "UpdateStatusLabel"
        UpdateStatusLabel.Size = New Size(183, 25)
        UpdateStatusLabel.Text = "Checking for Updates"
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(ZoomInButton)
        Panel1.Controls.Add(ZoomOutButton)
        Panel1.Location = New Point(14, 77)
        Panel1.Margin = New Padding(3, 5, 3, 5)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(57, 85)
        Panel1.TabIndex = WeatherSendFailuresBeforeReporting
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label3.Location = New Point(716, 8)
        Label3.Name = "Label3"
        Label3.Size = New Size(54, 20)
        Label3.TabIndex = 11
        Label3.Text = "Zoom:"
        ' 
        ' zoomLabel
        ' 
        zoomLabel.AutoSize = True
        zoomLabel.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        zoomLabel.Location = New Point(776, 8)
        zoomLabel.Name = "zoomLabel"
        zoomLabel.Size = New Size(14, 20)
        zoomLabel.TabIndex = 12
        zoomLabel.Text = "-"
        ' 
        ' ContextMenuStrip1
        ' 
        ContextMenuStrip1.ImageScalingSize = New Size(20, 20)
        ContextMenuStrip1.Items.AddRange(New ToolStripItem() {CallsignToolStripMenuItem, LastheardToolStripMenuItem, CommentToolStripMenuItem, ToolStripSeparator1, EnableTrackingToolStripMenuItem, TacticalCallToolStripMenuItem, SendMessageToolStripMenuItem, RemoveToolStripMenuItem, ShowTooltipToolStripMenuItem1, CenterMapToolStripMenuItem, QRZCallSignLookupToolStripMenuItem, APRSFiToolStripMenuItem})
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStrip1.Size = New Size(283, 428)
        ContextMenuStrip1.Text = "Text"
        ' 
        ' CallsignToolStripMenuItem
        ' 
        CallsignToolStripMenuItem.BackColor = Color.FromArgb(CByte(45), CByte(45), CByte(58))
        CallsignToolStripMenuItem.Font = New Font("Segoe UI", 11.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        CallsignToolStripMenuItem.ForeColor = Color.White
        CallsignToolStripMenuItem.Name = "CallsignToolStripMenuItem"
        CallsignToolStripMenuItem.Size = New Size(282, 38)
        CallsignToolStripMenuItem.Text = "Callsign"
        ' 
        ' LastheardToolStripMenuItem
        ' 
        LastheardToolStripMenuItem.BackColor = Color.FromArgb(CByte(45), CByte(45), CByte(58))
        LastheardToolStripMenuItem.ForeColor = Color.FromArgb(CByte(185), CByte(210), CByte(235))
        LastheardToolStripMenuItem.Name = "LastheardToolStripMenuItem"
        LastheardToolStripMenuItem.Size = New Size(282, 38)
        LastheardToolStripMenuItem.Text = "Lastheard"
        ' 
        ' CommentToolStripMenuItem
        ' 
        CommentToolStripMenuItem.BackColor = Color.FromArgb(CByte(45), CByte(45), CByte(58))
        CommentToolStripMenuItem.Font = New Font("Segoe UI", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        CommentToolStripMenuItem.ForeColor = Color.FromArgb(CByte(160), CByte(185), CByte(210))
        CommentToolStripMenuItem.Name = "CommentToolStripMenuItem"
        CommentToolStripMenuItem.Size = New Size(282, 38)
        CommentToolStripMenuItem.Visible = False
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(279, 6)
        ' 
        ' EnableTrackingToolStripMenuItem
        ' 
        EnableTrackingToolStripMenuItem.CheckOnClick = True
        EnableTrackingToolStripMenuItem.Name = "EnableTrackingToolStripMenuItem"
        EnableTrackingToolStripMenuItem.Size = New Size(282, 38)
        EnableTrackingToolStripMenuItem.Text = "◉  Track Station"
        ' 
        ' TacticalCallToolStripMenuItem
        ' 
        TacticalCallToolStripMenuItem.Name = "TacticalCallToolStripMenuItem"
        TacticalCallToolStripMenuItem.Size = New Size(282, 38)
        TacticalCallToolStripMenuItem.Text = "✎  Tactical Callsign…"
        ' 
        ' SendMessageToolStripMenuItem
        ' 
        SendMessageToolStripMenuItem.Name = "SendMessageToolStripMenuItem"
        SendMessageToolStripMenuItem.Size = New Size(282, 38)
        SendMessageToolStripMenuItem.Text = "✉  Send APRS Message"
        ' 
        ' RemoveToolStripMenuItem
        ' 
        RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        RemoveToolStripMenuItem.Size = New Size(282, 38)
        RemoveToolStripMenuItem.Text = "✕  Remove Station"
        ' 
        ' ShowTooltipToolStripMenuItem1
        ' 
        ShowTooltipToolStripMenuItem1.Name = "ShowTooltipToolStripMenuItem1"
        ShowTooltipToolStripMenuItem1.Size = New Size(282, 38)
        ShowTooltipToolStripMenuItem1.Text = "⊘  Add to Filter"
        ' 
        ' CenterMapToolStripMenuItem
        ' 
        CenterMapToolStripMenuItem.Name = "CenterMapToolStripMenuItem"
        CenterMapToolStripMenuItem.Size = New Size(282, 38)
        CenterMapToolStripMenuItem.Text = "⊕  Center Map Here"
        ' 
        ' QRZCallSignLookupToolStripMenuItem
        ' 
        QRZCallSignLookupToolStripMenuItem.Name = "QRZCallSignLookupToolStripMenuItem"
        QRZCallSignLookupToolStripMenuItem.Size = New Size(282, 38)
        QRZCallSignLookupToolStripMenuItem.Text = "🌐  QRZ Lookup"
        ' 
        ' APRSFiToolStripMenuItem
        ' 
        APRSFiToolStripMenuItem.Name = "APRSFiToolStripMenuItem"
        APRSFiToolStripMenuItem.Size = New Size(282, 38)
        APRSFiToolStripMenuItem.Text = "📡  APRS.fi Lookup"
        ' 
        ' ContextMenuStrip2
        ' 
        ContextMenuStrip2.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip2.Items.AddRange(New ToolStripItem() {ShowTooltipToolStripMenuItem, EditWaypointToolStripMenuItem, MoveWaypointToolStripMenuItem, RemoveWaypointToolStripMenuItem})
        ContextMenuStrip2.Name = "ContextMenuStrip2"
        ContextMenuStrip2.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStrip2.Size = New Size(255, 132)
        ' 
        ' ShowTooltipToolStripMenuItem
        ' 
        ShowTooltipToolStripMenuItem.Name = "ShowTooltipToolStripMenuItem"
        ShowTooltipToolStripMenuItem.Size = New Size(254, 32)
        ShowTooltipToolStripMenuItem.Text = "👁  Toggle Tooltip"
        ' 
        ' EditWaypointToolStripMenuItem
        ' 
        EditWaypointToolStripMenuItem.Name = "EditWaypointToolStripMenuItem"
        EditWaypointToolStripMenuItem.Size = New Size(254, 32)
        EditWaypointToolStripMenuItem.Text = "✎  Edit Waypoint"
        ' 
        ' MoveWaypointToolStripMenuItem
        ' 
        MoveWaypointToolStripMenuItem.Name = "MoveWaypointToolStripMenuItem"
        MoveWaypointToolStripMenuItem.Size = New Size(254, 32)
        MoveWaypointToolStripMenuItem.Text = "⇄  Move Waypoint"
        ' 
        ' RemoveWaypointToolStripMenuItem
        ' 
        RemoveWaypointToolStripMenuItem.Name = "RemoveWaypointToolStripMenuItem"
        RemoveWaypointToolStripMenuItem.Size = New Size(254, 32)
        RemoveWaypointToolStripMenuItem.Text = "✕  Remove Waypoint"
        ' 
        ' ContextMenuStrip3
        ' 
        ContextMenuStrip3.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip3.Items.AddRange(New ToolStripItem() {MoveMyPositionToolStripMenuItem, AddAPRSObjectToolStripMenuItem, AddWaypointToolStripMenuItem, TrackAircraftHereToolStripMenuItem, DrawAircraftAreaToolStripMenuItem, CopyLocationToolStripMenuItem, CopyGridToolStripMenuItem})
        ContextMenuStrip3.Name = "ContextMenuStrip3"
        ContextMenuStrip3.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStrip3.Size = New Size(268, 228)
        ' 
        ' MoveMyPositionToolStripMenuItem
        ' 
        MoveMyPositionToolStripMenuItem.Name = "MoveMyPositionToolStripMenuItem"
        MoveMyPositionToolStripMenuItem.Size = New Size(267, 32)
        MoveMyPositionToolStripMenuItem.Text = "📍  Set As My Position"
        ' 
        ' AddAPRSObjectToolStripMenuItem
        ' 
        AddAPRSObjectToolStripMenuItem.Name = "AddAPRSObjectToolStripMenuItem"
        AddAPRSObjectToolStripMenuItem.Size = New Size(267, 32)
        AddAPRSObjectToolStripMenuItem.Text = "➕  Add APRS Object"
        ' 
        ' AddWaypointToolStripMenuItem
        ' 
        AddWaypointToolStripMenuItem.Name = "AddWaypointToolStripMenuItem"
        AddWaypointToolStripMenuItem.Size = New Size(267, 32)
        AddWaypointToolStripMenuItem.Text = "📌  Add Waypoint"
        ' 
        ' TrackAircraftHereToolStripMenuItem
        ' 
        TrackAircraftHereToolStripMenuItem.Name = "TrackAircraftHereToolStripMenuItem"
        TrackAircraftHereToolStripMenuItem.Size = New Size(267, 32)
        TrackAircraftHereToolStripMenuItem.Text = "✈  Track Aircraft Here"
        ' 
        ' DrawAircraftAreaToolStripMenuItem
        ' 
        DrawAircraftAreaToolStripMenuItem.Name = "DrawAircraftAreaToolStripMenuItem"
        DrawAircraftAreaToolStripMenuItem.Size = New Size(267, 32)
        DrawAircraftAreaToolStripMenuItem.Text = "✈  Draw Aircraft Area"
        ' 
        ' CopyLocationToolStripMenuItem
        ' 
        CopyLocationToolStripMenuItem.Name = "CopyLocationToolStripMenuItem"
        CopyLocationToolStripMenuItem.Size = New Size(267, 32)
        CopyLocationToolStripMenuItem.Text = "⎘  Copy Lat/Lon"
        ' 
        ' CopyGridToolStripMenuItem
        ' 
        CopyGridToolStripMenuItem.Name = "CopyGridToolStripMenuItem"
        CopyGridToolStripMenuItem.Size = New Size(267, 32)
        CopyGridToolStripMenuItem.Text = "⎘  Copy Grid Square"
        ' 
        ' MarkerLabel
        ' 
        MarkerLabel.AutoSize = True
        MarkerLabel.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        MarkerLabel.Location = New Point(825, 8)
        MarkerLabel.Name = "MarkerLabel"
        MarkerLabel.Size = New Size(14, 20)
        MarkerLabel.TabIndex = 13
        MarkerLabel.Text = "-"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label4.Location = New Point(1076, 8)
        Label4.Name = "Label4"
        Label4.Size = New Size(43, 20)
        Label4.TabIndex = 14
        Label4.Text = "Grid:"
        ' 
        ' GridLabel
        ' 
        GridLabel.AutoSize = True
        GridLabel.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        GridLabel.Location = New Point(1125, 8)
        GridLabel.Name = "GridLabel"
        GridLabel.Size = New Size(14, 20)
        GridLabel.TabIndex = AutoAnswerCooldownMinutes
        GridLabel.Text = "-"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(1214, 8)
        Label5.Name = "Label5"
        Label5.Size = New Size(114, 20)
        Label5.TabIndex = 16
        Label5.Text = "NexRad Mode:"
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(1334, 8)
        Label6.Name = "Label6"
        Label6.Size = New Size(14, 20)
        Label6.TabIndex = 17
        Label6.Text = "-"
        ' 
        ' Panel2
        ' 
        Panel2.Controls.Add(AnimateRadarButton)
        Panel2.Controls.Add(VelocityButton)
        Panel2.Controls.Add(ReflectivityButton)
        Panel2.Location = New Point(14, 169)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(57, 122)
        Panel2.TabIndex = 18
        Panel2.Visible = False
        ' 
        ' AnimateRadarButton
        ' 
        AnimateRadarButton.Enabled = False
        AnimateRadarButton.Location = New Point(6, 82)
        AnimateRadarButton.Name = "AnimateRadarButton"
        AnimateRadarButton.Size = New Size(45, 32)
        AnimateRadarButton.TabIndex = 2
        AnimateRadarButton.Text = "▶"
        AnimateRadarButton.UseVisualStyleBackColor = True
        ' 
        ' VelocityButton
        ' 
        VelocityButton.Location = New Point(6, 45)
        VelocityButton.Name = "VelocityButton"
        VelocityButton.Size = New Size(45, 32)
        VelocityButton.TabIndex = 1
        VelocityButton.Text = "V"
        VelocityButton.UseVisualStyleBackColor = True
        ' 
        ' ReflectivityButton
        ' 
        ReflectivityButton.Location = New Point(6, 6)
        ReflectivityButton.Name = "ReflectivityButton"
        ReflectivityButton.Size = New Size(45, 32)
        ReflectivityButton.TabIndex = 0
        ReflectivityButton.Text = "R"
        ReflectivityButton.UseVisualStyleBackColor = True
        ' 
        ' ContextMenuStrip4
        ' 
        ContextMenuStrip4.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip4.Items.AddRange(New ToolStripItem() {EditAPRSObjectToolStripMenuItem, RemoveAPRSObjectToolStripMenuItem, MoveAPRSObjectToolStripMenuItem, LastBeaconToolStripMenuItem, BeaconNowToolStripMenuItem})
        ContextMenuStrip4.Name = "ContextMenuStrip4"
        ContextMenuStrip4.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStrip4.Size = New Size(251, 164)
        ' 
        ' EditAPRSObjectToolStripMenuItem
        ' 
        EditAPRSObjectToolStripMenuItem.Name = "EditAPRSObjectToolStripMenuItem"
        EditAPRSObjectToolStripMenuItem.Size = New Size(250, 32)
        EditAPRSObjectToolStripMenuItem.Text = "✎  Edit Object"
        ' 
        ' RemoveAPRSObjectToolStripMenuItem
        ' 
        RemoveAPRSObjectToolStripMenuItem.Name = "RemoveAPRSObjectToolStripMenuItem"
        RemoveAPRSObjectToolStripMenuItem.Size = New Size(250, 32)
        RemoveAPRSObjectToolStripMenuItem.Text = "✕  Remove Object"
        ' 
        ' MoveAPRSObjectToolStripMenuItem
        ' 
        MoveAPRSObjectToolStripMenuItem.Name = "MoveAPRSObjectToolStripMenuItem"
        MoveAPRSObjectToolStripMenuItem.Size = New Size(250, 32)
        MoveAPRSObjectToolStripMenuItem.Text = "⇄  Move Object"
        ' 
        ' LastBeaconToolStripMenuItem
        ' 
        LastBeaconToolStripMenuItem.BackColor = Color.FromArgb(CByte(45), CByte(45), CByte(58))
        LastBeaconToolStripMenuItem.ForeColor = Color.FromArgb(CByte(185), CByte(210), CByte(235))
        LastBeaconToolStripMenuItem.Name = "LastBeaconToolStripMenuItem"
        LastBeaconToolStripMenuItem.Size = New Size(250, 32)
        LastBeaconToolStripMenuItem.Text = "Last Beacon: Pending"
        ' 
        ' BeaconNowToolStripMenuItem
        ' 
        BeaconNowToolStripMenuItem.Name = "BeaconNowToolStripMenuItem"
        BeaconNowToolStripMenuItem.Size = New Size(250, 32)
        BeaconNowToolStripMenuItem.Text = "📡  Beacon Now"
        ' 
        ' ContextMenuStripRoute
        ' 
        ContextMenuStripRoute.ImageScalingSize = New Size(24, 24)
        ContextMenuStripRoute.Items.AddRange(New ToolStripItem() {DeleteTrackToolStripMenuItem})
        ContextMenuStripRoute.Name = "ContextMenuStripRoute"
        ContextMenuStripRoute.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStripRoute.Size = New Size(204, RemoveImportMenuNameLength)
        ' 
        ' DeleteTrackToolStripMenuItem
        ' 
        DeleteTrackToolStripMenuItem.Name = "DeleteTrackToolStripMenuItem"
        DeleteTrackToolStripMenuItem.Size = New Size(203, 32)
        DeleteTrackToolStripMenuItem.Text = "✕  Delete Track"
        ' 
        ' ContextMenuStripPolygon
        ' 
        ContextMenuStripPolygon.ImageScalingSize = New Size(24, 24)
        ContextMenuStripPolygon.Items.AddRange(New ToolStripItem() {DeletePolygonToolStripMenuItem})
        ContextMenuStripPolygon.Name = "ContextMenuStripPolygon"
        ContextMenuStripPolygon.RenderMode = ToolStripRenderMode.Professional
        ContextMenuStripPolygon.Size = New Size(230, RemoveImportMenuNameLength)
        ' 
        ' DeletePolygonToolStripMenuItem
        ' 
        DeletePolygonToolStripMenuItem.Name = "DeletePolygonToolStripMenuItem"
        DeletePolygonToolStripMenuItem.Size = New Size(229, 32)
        DeletePolygonToolStripMenuItem.Text = "✕  Delete Polygon"
        ' 
        ' Main
        ' 
        AutoScaleDimensions = New SizeF(9F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1512, 882)
        Controls.Add(Panel2)
        Controls.Add(Label6)
        Controls.Add(Label5)
        Controls.Add(GridLabel)
        Controls.Add(Label4)
        Controls.Add(MarkerLabel)
        Controls.Add(zoomLabel)
        Controls.Add(Label3)
        Controls.Add(Panel1)
        Controls.Add(StatusStrip1)
        Controls.Add(LonLabel)
        Controls.Add(LatLabel)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(MapControl1)
        Controls.Add(MenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        KeyPreview = True
        MainMenuStrip = MenuStrip1
        Margin = New Padding(3, 5, 3, 5)
        MinimumSize = New Size(1177, 701)
        Name = "Main"
        StartPosition = FormStartPosition.Manual
        Text = "   "
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        Panel1.ResumeLayout(False)
        ContextMenuStrip1.ResumeLayout(False)
        ContextMenuStrip2.ResumeLayout(False)
        ContextMenuStrip3.ResumeLayout(False)
        Panel2.ResumeLayout(False)
        ContextMenuStrip4.ResumeLayout(False)
        ContextMenuStripRoute.ResumeLayout(False)
        ContextMenuStripPolygon.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
