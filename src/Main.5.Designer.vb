Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.MapControl1 = New GMap.NET.WindowsForms.GMapControl()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportGPXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportKMZFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportGeoJSONFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportTracksWaypointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportMapCacheToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadSimulationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveCurrentMapAsImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearTracksWaypointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearStationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveMyAPRSObjectsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CenterMapOnMyPositionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectWeatherRadarSiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowWeatherRadarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowWeatherWarningsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowWildfireOverlayToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddressSearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PacketFilterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConnectAPRSISToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConnectGPSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendBeaconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BeaconAllMyAPRSObjectsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendMessageF6ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendBulletinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendSMSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendEmailViaGatewayToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendWinLinkMessageF7ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MuteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LastheardWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GPSWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommMonitorWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EventsWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowMessagingFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapScaleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveCurrentWindowSizesPositionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResetWindowSizesPositionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutCreditsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomInButton = New System.Windows.Forms.Button()
        Me.ZoomOutButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LatLabel = New System.Windows.Forms.Label()
        Me.LonLabel = New System.Windows.Forms.Label()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TNCStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel6 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GPSStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel7 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.APRSISStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.serverLinkLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel9 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.BeaconStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel8 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel11 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.FilterSeparatorLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.FilterStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MsgSeparatorLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MsgStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel10 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.UpdateStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.zoomLabel = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CallsignToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LastheardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.EnableTrackingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TacticalCallToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendMessageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowTooltipToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CenterMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QRZCallSignLookupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.APRSFiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowTooltipToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditWaypointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveWaypointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveWaypointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MoveMyPositionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddAPRSObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddWaypointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyLocationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyGridToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MarkerLabel = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GridLabel = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.AnimateRadarButton = New System.Windows.Forms.Button()
        Me.VelocityButton = New System.Windows.Forms.Button()
        Me.ReflectivityButton = New System.Windows.Forms.Button()
        Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip4 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditAPRSObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveAPRSObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveAPRSObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LastBeaconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BeaconNowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStripRoute = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DeleteTrackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStripPolygon = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DeletePolygonToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.ContextMenuStrip3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.ContextMenuStrip4.SuspendLayout()
        Me.ContextMenuStripRoute.SuspendLayout()
        Me.ContextMenuStripPolygon.SuspendLayout()
        Me.SuspendLayout()
        '
        'MapControl1
        '
        Me.MapControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.MapControl1.Bearing = 0!
        Me.MapControl1.CanDragMap = True
        Me.MapControl1.EmptyTileColor = System.Drawing.Color.Navy
        Me.MapControl1.GrayScaleMode = False
        Me.MapControl1.HelperLineOption = GMap.NET.WindowsForms.HelperLineOptions.DontShow
        Me.MapControl1.LevelsKeepInMemory = 5
        Me.MapControl1.Location = New System.Drawing.Point(0, 35)
        Me.MapControl1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.MapControl1.MarkersEnabled = True
        Me.MapControl1.MaxZoom = 2
        Me.MapControl1.MinZoom = 2
        Me.MapControl1.MouseWheelZoomEnabled = True
        Me.MapControl1.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionAndCenter
        Me.MapControl1.Name = "MapControl1"
        Me.MapControl1.NegativeMode = False
        Me.MapControl1.PolygonsEnabled = True
        Me.MapControl1.RetryLoadTile = 0
        Me.MapControl1.RoutesEnabled = True
        Me.MapControl1.ScaleMode = GMap.NET.WindowsForms.ScaleModes.Integer
        Me.MapControl1.SelectedAreaFillColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(105, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.MapControl1.ShowTileGridLines = False
        Me.MapControl1.Size = New System.Drawing.Size(1512, 846)
        Me.MapControl1.TabIndex = 0
        Me.MapControl1.Zoom = 0R
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.Control
        Me.MenuStrip1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MenuStrip1.GripMargin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ViewToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.ViewToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1512, 28)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportGPXToolStripMenuItem, Me.ImportKMZFileToolStripMenuItem, Me.ImportGeoJSONFileToolStripMenuItem, Me.ExportTracksWaypointsToolStripMenuItem, Me.ImportMapCacheToolStripMenuItem, Me.LoadSimulationToolStripMenuItem, Me.SaveCurrentMapAsImageToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(50, 24)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ImportGPXToolStripMenuItem
        '
        Me.ImportGPXToolStripMenuItem.Name = "ImportGPXToolStripMenuItem"
        Me.ImportGPXToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ImportGPXToolStripMenuItem.Text = "Import GPX File"
        '
        'ImportKMZFileToolStripMenuItem
        '
        Me.ImportKMZFileToolStripMenuItem.Name = "ImportKMZFileToolStripMenuItem"
        Me.ImportKMZFileToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ImportKMZFileToolStripMenuItem.Text = "Import KMZ/KML File"
        '
        'ImportGeoJSONFileToolStripMenuItem
        '
        Me.ImportGeoJSONFileToolStripMenuItem.Name = "ImportGeoJSONFileToolStripMenuItem"
        Me.ImportGeoJSONFileToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ImportGeoJSONFileToolStripMenuItem.Text = "Import GeoJSON File"
        '
        'ExportTracksWaypointsToolStripMenuItem
        '
        Me.ExportTracksWaypointsToolStripMenuItem.Name = "ExportTracksWaypointsToolStripMenuItem"
        Me.ExportTracksWaypointsToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ExportTracksWaypointsToolStripMenuItem.Text = "Export Tracks and Waypoints"
        '
        'ImportMapCacheToolStripMenuItem
        '
        Me.ImportMapCacheToolStripMenuItem.Name = "ImportMapCacheToolStripMenuItem"
        Me.ImportMapCacheToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ImportMapCacheToolStripMenuItem.Text = "Import Map Cache"
        '
        'LoadSimulationToolStripMenuItem
        '
        Me.LoadSimulationToolStripMenuItem.Name = "LoadSimulationToolStripMenuItem"
        Me.LoadSimulationToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.LoadSimulationToolStripMenuItem.Text = "Load Simulation"
        '
        'SaveCurrentMapAsImageToolStripMenuItem
        '
        Me.SaveCurrentMapAsImageToolStripMenuItem.Name = "SaveCurrentMapAsImageToolStripMenuItem"
        Me.SaveCurrentMapAsImageToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.SaveCurrentMapAsImageToolStripMenuItem.Text = "Save Current Map as Image"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(314, 34)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearTracksWaypointsToolStripMenuItem, Me.ClearStationsToolStripMenuItem, Me.RemoveMyAPRSObjectsToolStripMenuItem, Me.CenterMapOnMyPositionToolStripMenuItem, Me.SelectWeatherRadarSiteToolStripMenuItem, Me.ShowWeatherRadarToolStripMenuItem, Me.ShowWeatherWarningsToolStripMenuItem, Me.ShowWildfireOverlayToolStripMenuItem, Me.AddressSearchToolStripMenuItem, Me.PacketFilterToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(56, 24)
        Me.ViewToolStripMenuItem.Text = "Map"
        '
        'ClearTracksWaypointsToolStripMenuItem
        '
        Me.ClearTracksWaypointsToolStripMenuItem.Name = "ClearTracksWaypointsToolStripMenuItem"
        Me.ClearTracksWaypointsToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.ClearTracksWaypointsToolStripMenuItem.Text = "Clear Tracks and Waypoints"
        '
        'ClearStationsToolStripMenuItem
        '
        Me.ClearStationsToolStripMenuItem.Name = "ClearStationsToolStripMenuItem"
        Me.ClearStationsToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.ClearStationsToolStripMenuItem.Text = "Clear Stations"
        '
        'RemoveMyAPRSObjectsToolStripMenuItem
        '
        Me.RemoveMyAPRSObjectsToolStripMenuItem.Name = "RemoveMyAPRSObjectsToolStripMenuItem"
        Me.RemoveMyAPRSObjectsToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.RemoveMyAPRSObjectsToolStripMenuItem.Text = "Remove My APRS Objects"
        '
        'CenterMapOnMyPositionToolStripMenuItem
        '
        Me.CenterMapOnMyPositionToolStripMenuItem.Name = "CenterMapOnMyPositionToolStripMenuItem"
        Me.CenterMapOnMyPositionToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.CenterMapOnMyPositionToolStripMenuItem.Text = "Center Map On My Position"
        '
        'SelectWeatherRadarSiteToolStripMenuItem
        '
        Me.SelectWeatherRadarSiteToolStripMenuItem.Enabled = False
        Me.SelectWeatherRadarSiteToolStripMenuItem.Name = "SelectWeatherRadarSiteToolStripMenuItem"
        Me.SelectWeatherRadarSiteToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.SelectWeatherRadarSiteToolStripMenuItem.Text = "Select Weather Radar Site"
        '
        'ShowWeatherRadarToolStripMenuItem
        '
        Me.ShowWeatherRadarToolStripMenuItem.Name = "ShowWeatherRadarToolStripMenuItem"
        Me.ShowWeatherRadarToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.ShowWeatherRadarToolStripMenuItem.Text = "NexRad Weather Radar"
        '
        'ShowWeatherWarningsToolStripMenuItem
        '
        Me.ShowWeatherWarningsToolStripMenuItem.Name = "ShowWeatherWarningsToolStripMenuItem"
        Me.ShowWeatherWarningsToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.ShowWeatherWarningsToolStripMenuItem.Text = "Weather Alerts"
        '
        'ShowWildfireOverlayToolStripMenuItem
        '
        Me.ShowWildfireOverlayToolStripMenuItem.Name = "ShowWildfireOverlayToolStripMenuItem"
        Me.ShowWildfireOverlayToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.ShowWildfireOverlayToolStripMenuItem.Text = "Wildfires"
        '
        'AddressSearchToolStripMenuItem
        '
        Me.AddressSearchToolStripMenuItem.Name = "AddressSearchToolStripMenuItem"
        Me.AddressSearchToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.AddressSearchToolStripMenuItem.Text = "Address Search"
        '
        'PacketFilterToolStripMenuItem
        '
        Me.PacketFilterToolStripMenuItem.Name = "PacketFilterToolStripMenuItem"
        Me.PacketFilterToolStripMenuItem.Size = New System.Drawing.Size(305, 34)
        Me.PacketFilterToolStripMenuItem.Text = "Packet Filter"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ConnectAPRSISToolStripMenuItem, Me.ConnectGPSToolStripMenuItem, Me.SendBeaconToolStripMenuItem, Me.BeaconAllMyAPRSObjectsToolStripMenuItem, Me.SendMessageF6ToolStripMenuItem, Me.SendBulletinToolStripMenuItem, Me.SendSMSToolStripMenuItem, Me.SendEmailViaGatewayToolStripMenuItem, Me.SendWinLinkMessageF7ToolStripMenuItem, Me.MuteToolStripMenuItem, Me.OptionsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(63, 24)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(398, 34)
        Me.ToolStripMenuItem1.Text = "Connect TNC"
        '
        'ConnectAPRSISToolStripMenuItem
        '
        Me.ConnectAPRSISToolStripMenuItem.Name = "ConnectAPRSISToolStripMenuItem"
        Me.ConnectAPRSISToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.ConnectAPRSISToolStripMenuItem.Text = "Connect APRS-IS"
        '
        'ConnectGPSToolStripMenuItem
        '
        Me.ConnectGPSToolStripMenuItem.Name = "ConnectGPSToolStripMenuItem"
        Me.ConnectGPSToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.ConnectGPSToolStripMenuItem.Text = "Connect GPS"
        '
        'SendBeaconToolStripMenuItem
        '
        Me.SendBeaconToolStripMenuItem.Name = "SendBeaconToolStripMenuItem"
        Me.SendBeaconToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendBeaconToolStripMenuItem.Text = "Send Position Beacon (F1)"
        '
        'BeaconAllMyAPRSObjectsToolStripMenuItem
        '
        Me.BeaconAllMyAPRSObjectsToolStripMenuItem.Name = "BeaconAllMyAPRSObjectsToolStripMenuItem"
        Me.BeaconAllMyAPRSObjectsToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.BeaconAllMyAPRSObjectsToolStripMenuItem.Text = "Beacon All My APRS Objects"
        '
        'SendMessageF6ToolStripMenuItem
        '
        Me.SendMessageF6ToolStripMenuItem.Name = "SendMessageF6ToolStripMenuItem"
        Me.SendMessageF6ToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendMessageF6ToolStripMenuItem.Text = "Send Message (F6)"
        '
        'SendBulletinToolStripMenuItem
        '
        Me.SendBulletinToolStripMenuItem.Name = "SendBulletinToolStripMenuItem"
        Me.SendBulletinToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendBulletinToolStripMenuItem.Text = "Send Bulletin (F3)"
        '
        'SendSMSToolStripMenuItem
        '
        Me.SendSMSToolStripMenuItem.Name = "SendSMSToolStripMenuItem"
        Me.SendSMSToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendSMSToolStripMenuItem.Text = "Send SMS via Gateway (F4)"
        '
        'SendEmailViaGatewayToolStripMenuItem
        '
        Me.SendEmailViaGatewayToolStripMenuItem.Name = "SendEmailViaGatewayToolStripMenuItem"
        Me.SendEmailViaGatewayToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendEmailViaGatewayToolStripMenuItem.Text = "Send Email via Gateway (F5)"
        '
        'SendWinLinkMessageF7ToolStripMenuItem
        '
        Me.SendWinLinkMessageF7ToolStripMenuItem.Name = "SendWinLinkMessageF7ToolStripMenuItem"
        Me.SendWinLinkMessageF7ToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.SendWinLinkMessageF7ToolStripMenuItem.Text = "Send Message via WinLink Gateway (F7)"
        '
        'MuteToolStripMenuItem
        '
        Me.MuteToolStripMenuItem.Name = "MuteToolStripMenuItem"
        Me.MuteToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.MuteToolStripMenuItem.Text = "Mute Sounds"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(398, 34)
        Me.OptionsToolStripMenuItem.Text = "Options (F2)"
        '
        'ViewToolStripMenuItem1
        '
        Me.ViewToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LastheardWindowToolStripMenuItem, Me.GPSWindowToolStripMenuItem, Me.CommMonitorWindowToolStripMenuItem, Me.EventsWindowToolStripMenuItem, Me.ShowMessagingFormToolStripMenuItem, Me.MapScaleToolStripMenuItem, Me.SaveCurrentWindowSizesPositionsToolStripMenuItem, Me.ResetWindowSizesPositionsToolStripMenuItem, Me.AboutCreditsToolStripMenuItem})
        Me.ViewToolStripMenuItem1.Name = "ViewToolStripMenuItem1"
        Me.ViewToolStripMenuItem1.Size = New System.Drawing.Size(59, 24)
        Me.ViewToolStripMenuItem1.Text = "View"
        '
        'LastheardWindowToolStripMenuItem
        '
        Me.LastheardWindowToolStripMenuItem.Name = "LastheardWindowToolStripMenuItem"
        Me.LastheardWindowToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.LastheardWindowToolStripMenuItem.Text = "Last Heard"
        '
        'GPSWindowToolStripMenuItem
        '
        Me.GPSWindowToolStripMenuItem.Name = "GPSWindowToolStripMenuItem"
        Me.GPSWindowToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.GPSWindowToolStripMenuItem.Text = "GPS Dashboard"
        '
        'CommMonitorWindowToolStripMenuItem
        '
        Me.CommMonitorWindowToolStripMenuItem.Name = "CommMonitorWindowToolStripMenuItem"
        Me.CommMonitorWindowToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.CommMonitorWindowToolStripMenuItem.Text = "Communications Monitor"
        '
        'EventsWindowToolStripMenuItem
        '
        Me.EventsWindowToolStripMenuItem.Name = "EventsWindowToolStripMenuItem"
        Me.EventsWindowToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.EventsWindowToolStripMenuItem.Text = "Events"
        '
        'ShowMessagingFormToolStripMenuItem
        '
        Me.ShowMessagingFormToolStripMenuItem.Name = "ShowMessagingFormToolStripMenuItem"
        Me.ShowMessagingFormToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.ShowMessagingFormToolStripMenuItem.Text = "Messages (F10)"
        '
        'MapScaleToolStripMenuItem
        '
        Me.MapScaleToolStripMenuItem.Name = "MapScaleToolStripMenuItem"
        Me.MapScaleToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.MapScaleToolStripMenuItem.Text = "Map Scale"
        '
        'SaveCurrentWindowSizesPositionsToolStripMenuItem
        '
        Me.SaveCurrentWindowSizesPositionsToolStripMenuItem.Name = "SaveCurrentWindowSizesPositionsToolStripMenuItem"
        Me.SaveCurrentWindowSizesPositionsToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.SaveCurrentWindowSizesPositionsToolStripMenuItem.Text = "Save Current Window Sizes / Positions"
        '
        'ResetWindowSizesPositionsToolStripMenuItem
        '
        Me.ResetWindowSizesPositionsToolStripMenuItem.Name = "ResetWindowSizesPositionsToolStripMenuItem"
        Me.ResetWindowSizesPositionsToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.ResetWindowSizesPositionsToolStripMenuItem.Text = "Reset Window Sizes / Positions"
        '
        'AboutCreditsToolStripMenuItem
        '
        Me.AboutCreditsToolStripMenuItem.Name = "AboutCreditsToolStripMenuItem"
        Me.AboutCreditsToolStripMenuItem.Size = New System.Drawing.Size(380, 34)
        Me.AboutCreditsToolStripMenuItem.Text = "Credits, Copyrights and License"
        '
        'ZoomInButton
        '
        Me.ZoomInButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ZoomInButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ZoomInButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ZoomInButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ZoomInButton.Location = New System.Drawing.Point(6, 6)
        Me.ZoomInButton.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.ZoomInButton.Name = "ZoomInButton"
        Me.ZoomInButton.Size = New System.Drawing.Size(45, 35)
        Me.ZoomInButton.TabIndex = 2
        Me.ZoomInButton.Text = "+"
        Me.ZoomInButton.UseVisualStyleBackColor = True
        '
        'ZoomOutButton
        '
        Me.ZoomOutButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ZoomOutButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ZoomOutButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ZoomOutButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ZoomOutButton.Location = New System.Drawing.Point(6, 43)
        Me.ZoomOutButton.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.ZoomOutButton.Name = "ZoomOutButton"
        Me.ZoomOutButton.Size = New System.Drawing.Size(45, 35)
        Me.ZoomOutButton.TabIndex = 3
        Me.ZoomOutButton.Text = "-"
        Me.ZoomOutButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ZoomOutButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(280, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(36, 20)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Lat:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(484, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(MinVisibleTitleBarHeight, 20)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Lon:"
        '
        'LatLabel
        '
        Me.LatLabel.AutoSize = True
        Me.LatLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LatLabel.Location = New System.Drawing.Point(322, 8)
        Me.LatLabel.Name = "LatLabel"
        Me.LatLabel.Size = New System.Drawing.Size(14, 20)
        Me.LatLabel.TabIndex = 7
        Me.LatLabel.Text = "-"
        '
        'LonLabel
        '
        Me.LonLabel.AutoSize = True
        Me.LonLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LonLabel.Location = New System.Drawing.Point(530, 8)
        Me.LonLabel.Name = "LonLabel"
        Me.LonLabel.Size = New System.Drawing.Size(14, 20)
        Me.LonLabel.TabIndex = 8
        Me.LonLabel.Text = "-"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TNCStatusLabel, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel3, Me.ToolStripStatusLabel6, Me.GPSStatusLabel, Me.ToolStripStatusLabel7, Me.APRSISStatusLabel, Me.serverLinkLabel, Me.ToolStripStatusLabel9, Me.BeaconStatusLabel, Me.ToolStripStatusLabel8, Me.ToolStripStatusLabel11, Me.FilterSeparatorLabel, Me.FilterStatusLabel, Me.MsgSeparatorLabel, Me.MsgStatusLabel, Me.ToolStripStatusLabel10, Me.UpdateStatusLabel})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 850)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(3, 0, 21, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(1512, 32)
        Me.StatusStrip1.TabIndex = 9
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TNCStatusLabel
        '
        Me.TNCStatusLabel.Name = "TNCStatusLabel"
        Me.TNCStatusLabel.Size = New System.Drawing.Size(80, 25)
        Me.TNCStatusLabel.Text = "TNC: Off"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(0, 25)
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 25)
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(0, 25)
        '
        'ToolStripStatusLabel6
        '
        Me.ToolStripStatusLabel6.Name = "ToolStripStatusLabel6"
        Me.ToolStripStatusLabel6.Size = New System.Drawing.Size(26, 25)
        Me.ToolStripStatusLabel6.Text = " | "
        '
        'GPSStatusLabel
        '
        Me.GPSStatusLabel.Name = "GPSStatusLabel"
        Me.GPSStatusLabel.Size = New System.Drawing.Size(79, 25)
        Me.GPSStatusLabel.Text = "GPS: Off"
        '
        'ToolStripStatusLabel7
        '
        Me.ToolStripStatusLabel7.Name = "ToolStripStatusLabel7"
        Me.ToolStripStatusLabel7.Size = New System.Drawing.Size(16, 25)
        Me.ToolStripStatusLabel7.Text = "|"
        '
        'APRSISStatusLabel
        '
        Me.APRSISStatusLabel.Name = "APRSISStatusLabel"
        Me.APRSISStatusLabel.Size = New System.Drawing.Size(112, 25)
        Me.APRSISStatusLabel.Text = "APRS-IS: Off"
        '
        'serverLinkLabel
        '
        Me.serverLinkLabel.IsLink = True
        Me.serverLinkLabel.Name = "serverLinkLabel"
        Me.serverLinkLabel.Size = New System.Drawing.Size(0, 25)
        '
        'ToolStripStatusLabel9
        '
        Me.ToolStripStatusLabel9.Name = "ToolStripStatusLabel9"
        Me.ToolStripStatusLabel9.Size = New System.Drawing.Size(26, 25)
        Me.ToolStripStatusLabel9.Text = " | "
        '
        'BeaconStatusLabel
        '
        Me.BeaconStatusLabel.Name = "BeaconStatusLabel"
        Me.BeaconStatusLabel.Size = New System.Drawing.Size(104, 25)
        Me.BeaconStatusLabel.Text = "Beacon: Off"
        '
        'ToolStripStatusLabel8
        '
        Me.ToolStripStatusLabel8.Name = "ToolStripStatusLabel8"
        Me.ToolStripStatusLabel8.Size = New System.Drawing.Size(21, 25)
        Me.ToolStripStatusLabel8.Text = "| "
        '
        'ToolStripStatusLabel11
        '
        Me.ToolStripStatusLabel11.Name = "ToolStripStatusLabel11"
        Me.ToolStripStatusLabel11.Size = New System.Drawing.Size(108, 25)
        Me.ToolStripStatusLabel11.Text = "NexRad: Off"
        '
        'FilterSeparatorLabel
        '
        Me.FilterSeparatorLabel.Name = "FilterSeparatorLabel"
        Me.FilterSeparatorLabel.Size = New System.Drawing.Size(26, 25)
        Me.FilterSeparatorLabel.Text = " | "
        '
        'FilterStatusLabel
        '
        Me.FilterStatusLabel.Name = "FilterStatusLabel"
        Me.FilterStatusLabel.Size = New System.Drawing.Size(85, 25)
        Me.FilterStatusLabel.Text = "Filter: Off"
        Me.FilterStatusLabel.ToolTipText = "Click to open Packet Filter"
        '
        'MsgSeparatorLabel
        '
        Me.MsgSeparatorLabel.Name = "MsgSeparatorLabel"
        Me.MsgSeparatorLabel.Size = New System.Drawing.Size(26, 25)
        Me.MsgSeparatorLabel.Text = " | "
        Me.MsgSeparatorLabel.Visible = False
        '
        'MsgStatusLabel
        '
        Me.MsgStatusLabel.Name = "MsgStatusLabel"
        Me.MsgStatusLabel.Size = New System.Drawing.Size(0, 25)
        Me.MsgStatusLabel.ToolTipText = "Click to open Messages"
        Me.MsgStatusLabel.Visible = False
        '
        'ToolStripStatusLabel10
        '
        Me.ToolStripStatusLabel10.Name = "ToolStripStatusLabel10"
        Me.ToolStripStatusLabel10.Size = New System.Drawing.Size(16, 25)
        Me.ToolStripStatusLabel10.Text = "|"
        '
        'UpdateStatusLabel
        '
        Me.UpdateStatusLabel.Name = "UpdateStatusLabel"
        Me.UpdateStatusLabel.Size = New System.Drawing.Size(183, 25)
        Me.UpdateStatusLabel.Text = "Checking for Updates"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ZoomInButton)
        Me.Panel1.Controls.Add(Me.ZoomOutButton)
        Me.Panel1.Location = New System.Drawing.Point(14, 77)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(57, 85)
        Me.Panel1.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(716, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(54, 20)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Zoom:"
        '
        'zoomLabel
        '
        Me.zoomLabel.AutoSize = True
        Me.zoomLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.zoomLabel.Location = New System.Drawing.Point(776, 8)
        Me.zoomLabel.Name = "zoomLabel"
        Me.zoomLabel.Size = New System.Drawing.Size(14, 20)
        Me.zoomLabel.TabIndex = 12
        Me.zoomLabel.Text = "-"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CallsignToolStripMenuItem, Me.LastheardToolStripMenuItem, Me.CommentToolStripMenuItem, Me.ToolStripSeparator1, Me.EnableTrackingToolStripMenuItem, Me.TacticalCallToolStripMenuItem, Me.SendMessageToolStripMenuItem, Me.RemoveToolStripMenuItem, Me.ShowTooltipToolStripMenuItem1, Me.CenterMapToolStripMenuItem, Me.QRZCallSignLookupToolStripMenuItem, Me.APRSFiToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(283, 428)
        Me.ContextMenuStrip1.Text = "Text"
        '
        'CallsignToolStripMenuItem
        '
        Me.CallsignToolStripMenuItem.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(58, Byte), Integer))
        Me.CallsignToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CallsignToolStripMenuItem.ForeColor = System.Drawing.Color.White
        Me.CallsignToolStripMenuItem.Name = "CallsignToolStripMenuItem"
        Me.CallsignToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.CallsignToolStripMenuItem.Text = "Callsign"
        '
        'LastheardToolStripMenuItem
        '
        Me.LastheardToolStripMenuItem.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(58, Byte), Integer))
        Me.LastheardToolStripMenuItem.ForeColor = System.Drawing.Color.FromArgb(CType(CType(185, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LastheardToolStripMenuItem.Name = "LastheardToolStripMenuItem"
        Me.LastheardToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.LastheardToolStripMenuItem.Text = "Lastheard"
        '
        'CommentToolStripMenuItem
        '
        Me.CommentToolStripMenuItem.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(58, Byte), Integer))
        Me.CommentToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommentToolStripMenuItem.ForeColor = System.Drawing.Color.FromArgb(CType(CType(160, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.CommentToolStripMenuItem.Name = "CommentToolStripMenuItem"
        Me.CommentToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.CommentToolStripMenuItem.Visible = False
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(279, 6)
        '
        'EnableTrackingToolStripMenuItem
        '
        Me.EnableTrackingToolStripMenuItem.CheckOnClick = True
        Me.EnableTrackingToolStripMenuItem.Name = "EnableTrackingToolStripMenuItem"
        Me.EnableTrackingToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.EnableTrackingToolStripMenuItem.Text = "◉  Track Station"
        '
        'TacticalCallToolStripMenuItem
        '
        Me.TacticalCallToolStripMenuItem.Name = "TacticalCallToolStripMenuItem"
        Me.TacticalCallToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.TacticalCallToolStripMenuItem.Text = "✎  Tactical Callsign…"
        '
        'SendMessageToolStripMenuItem
        '
        Me.SendMessageToolStripMenuItem.Name = "SendMessageToolStripMenuItem"
        Me.SendMessageToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.SendMessageToolStripMenuItem.Text = "✉  Send APRS Message"
        '
        'RemoveToolStripMenuItem
        '
        Me.RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        Me.RemoveToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.RemoveToolStripMenuItem.Text = "✕  Remove Station"
        '
        'ShowTooltipToolStripMenuItem1
        '
        Me.ShowTooltipToolStripMenuItem1.Name = "ShowTooltipToolStripMenuItem1"
        Me.ShowTooltipToolStripMenuItem1.Size = New System.Drawing.Size(282, 38)
        Me.ShowTooltipToolStripMenuItem1.Text = "⊘  Add to Filter"
        '
        'CenterMapToolStripMenuItem
        '
        Me.CenterMapToolStripMenuItem.Name = "CenterMapToolStripMenuItem"
        Me.CenterMapToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.CenterMapToolStripMenuItem.Text = "⊕  Center Map Here"
        '
        'QRZCallSignLookupToolStripMenuItem
        '
        Me.QRZCallSignLookupToolStripMenuItem.Name = "QRZCallSignLookupToolStripMenuItem"
        Me.QRZCallSignLookupToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.QRZCallSignLookupToolStripMenuItem.Text = "🌐  QRZ Lookup"
        '
        'APRSFiToolStripMenuItem
        '
        Me.APRSFiToolStripMenuItem.Name = "APRSFiToolStripMenuItem"
        Me.APRSFiToolStripMenuItem.Size = New System.Drawing.Size(282, 38)
        Me.APRSFiToolStripMenuItem.Text = "📡  APRS.fi Lookup"
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowTooltipToolStripMenuItem, Me.EditWaypointToolStripMenuItem, Me.MoveWaypointToolStripMenuItem, Me.RemoveWaypointToolStripMenuItem})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(255, 132)
        '
        'ShowTooltipToolStripMenuItem
        '
        Me.ShowTooltipToolStripMenuItem.Name = "ShowTooltipToolStripMenuItem"
        Me.ShowTooltipToolStripMenuItem.Size = New System.Drawing.Size(254, 32)
        Me.ShowTooltipToolStripMenuItem.Text = "👁  Toggle Tooltip"
        '
        'EditWaypointToolStripMenuItem
        '
        Me.EditWaypointToolStripMenuItem.Name = "EditWaypointToolStripMenuItem"
        Me.EditWaypointToolStripMenuItem.Size = New System.Drawing.Size(254, 32)
        Me.EditWaypointToolStripMenuItem.Text = "✎  Edit Waypoint"
        '
        'MoveWaypointToolStripMenuItem
        '
        Me.MoveWaypointToolStripMenuItem.Name = "MoveWaypointToolStripMenuItem"
        Me.MoveWaypointToolStripMenuItem.Size = New System.Drawing.Size(254, 32)
        Me.MoveWaypointToolStripMenuItem.Text = "⇄  Move Waypoint"
        '
        'RemoveWaypointToolStripMenuItem
        '
        Me.RemoveWaypointToolStripMenuItem.Name = "RemoveWaypointToolStripMenuItem"
        Me.RemoveWaypointToolStripMenuItem.Size = New System.Drawing.Size(254, 32)
        Me.RemoveWaypointToolStripMenuItem.Text = "✕  Remove Waypoint"
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MoveMyPositionToolStripMenuItem, Me.AddAPRSObjectToolStripMenuItem, Me.AddWaypointToolStripMenuItem, Me.CopyLocationToolStripMenuItem, Me.CopyGridToolStripMenuItem})
        Me.ContextMenuStrip3.Name = "ContextMenuStrip3"
        Me.ContextMenuStrip3.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStrip3.Size = New System.Drawing.Size(268, 164)
        '
        'MoveMyPositionToolStripMenuItem
        '
        Me.MoveMyPositionToolStripMenuItem.Name = "MoveMyPositionToolStripMenuItem"
        Me.MoveMyPositionToolStripMenuItem.Size = New System.Drawing.Size(267, 32)
        Me.MoveMyPositionToolStripMenuItem.Text = "📍  Set As My Position"
        '
        'AddAPRSObjectToolStripMenuItem
        '
        Me.AddAPRSObjectToolStripMenuItem.Name = "AddAPRSObjectToolStripMenuItem"
        Me.AddAPRSObjectToolStripMenuItem.Size = New System.Drawing.Size(267, 32)
        Me.AddAPRSObjectToolStripMenuItem.Text = "➕  Add APRS Object"
        '
        'AddWaypointToolStripMenuItem
        '
        Me.AddWaypointToolStripMenuItem.Name = "AddWaypointToolStripMenuItem"
        Me.AddWaypointToolStripMenuItem.Size = New System.Drawing.Size(267, 32)
        Me.AddWaypointToolStripMenuItem.Text = "📌  Add Waypoint"
        '
        'CopyLocationToolStripMenuItem
        '
        Me.CopyLocationToolStripMenuItem.Name = "CopyLocationToolStripMenuItem"
        Me.CopyLocationToolStripMenuItem.Size = New System.Drawing.Size(267, 32)
        Me.CopyLocationToolStripMenuItem.Text = "⎘  Copy Lat/Lon"
        '
        'CopyGridToolStripMenuItem
        '
        Me.CopyGridToolStripMenuItem.Name = "CopyGridToolStripMenuItem"
        Me.CopyGridToolStripMenuItem.Size = New System.Drawing.Size(267, 32)
        Me.CopyGridToolStripMenuItem.Text = "⎘  Copy Grid Square"
        '
        'MarkerLabel
        '
        Me.MarkerLabel.AutoSize = True
        Me.MarkerLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MarkerLabel.Location = New System.Drawing.Point(825, 8)
        Me.MarkerLabel.Name = "MarkerLabel"
        Me.MarkerLabel.Size = New System.Drawing.Size(14, 20)
        Me.MarkerLabel.TabIndex = 13
        Me.MarkerLabel.Text = "-"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(1076, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(43, 20)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Grid:"
        '
        'GridLabel
        '
        Me.GridLabel.AutoSize = True
        Me.GridLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GridLabel.Location = New System.Drawing.Point(1125, 8)
        Me.GridLabel.Name = "GridLabel"
        Me.GridLabel.Size = New System.Drawing.Size(14, 20)
        Me.GridLabel.TabIndex = AutoAnswerCooldownMinutes
        Me.GridLabel.Text = "-"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(1214, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(114, 20)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "NexRad Mode:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(1334, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(14, 20)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "-"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.AnimateRadarButton)
        Me.Panel2.Controls.Add(Me.VelocityButton)
        Me.Panel2.Controls.Add(Me.ReflectivityButton)
        Me.Panel2.Location = New System.Drawing.Point(14, 169)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(57, 122)
        Me.Panel2.TabIndex = 18
        Me.Panel2.Visible = False
        '
        'AnimateRadarButton
        '
        Me.AnimateRadarButton.Enabled = False
        Me.AnimateRadarButton.Location = New System.Drawing.Point(6, 82)
        Me.AnimateRadarButton.Name = "AnimateRadarButton"
        Me.AnimateRadarButton.Size = New System.Drawing.Size(45, 32)
        Me.AnimateRadarButton.TabIndex = 2
        Me.AnimateRadarButton.Text = "▶"
        Me.AnimateRadarButton.UseVisualStyleBackColor = True
        '
        'VelocityButton
        '
        Me.VelocityButton.Location = New System.Drawing.Point(6, 45)
        Me.VelocityButton.Name = "VelocityButton"
        Me.VelocityButton.Size = New System.Drawing.Size(45, 32)
        Me.VelocityButton.TabIndex = 1
        Me.VelocityButton.Text = "V"
        Me.VelocityButton.UseVisualStyleBackColor = True
        '
        'ReflectivityButton
        '
        Me.ReflectivityButton.Location = New System.Drawing.Point(6, 6)
        Me.ReflectivityButton.Name = "ReflectivityButton"
        Me.ReflectivityButton.Size = New System.Drawing.Size(45, 32)
        Me.ReflectivityButton.TabIndex = 0
        Me.ReflectivityButton.Text = "R"
        Me.ReflectivityButton.UseVisualStyleBackColor = True
        '
        'ContextMenuStrip4
        '
        Me.ContextMenuStrip4.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip4.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditAPRSObjectToolStripMenuItem, Me.RemoveAPRSObjectToolStripMenuItem, Me.MoveAPRSObjectToolStripMenuItem, Me.LastBeaconToolStripMenuItem, Me.BeaconNowToolStripMenuItem})
        Me.ContextMenuStrip4.Name = "ContextMenuStrip4"
        Me.ContextMenuStrip4.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStrip4.Size = New System.Drawing.Size(251, 164)
        '
        'EditAPRSObjectToolStripMenuItem
        '
        Me.EditAPRSObjectToolStripMenuItem.Name = "EditAPRSObjectToolStripMenuItem"
        Me.EditAPRSObjectToolStripMenuItem.Size = New System.Drawing.Size(250, 32)
        Me.EditAPRSObjectToolStripMenuItem.Text = "✎  Edit Object"
        '
        'RemoveAPRSObjectToolStripMenuItem
        '
        Me.RemoveAPRSObjectToolStripMenuItem.Name = "RemoveAPRSObjectToolStripMenuItem"
        Me.RemoveAPRSObjectToolStripMenuItem.Size = New System.Drawing.Size(250, 32)
        Me.RemoveAPRSObjectToolStripMenuItem.Text = "✕  Remove Object"
        '
        'MoveAPRSObjectToolStripMenuItem
        '
        Me.MoveAPRSObjectToolStripMenuItem.Name = "MoveAPRSObjectToolStripMenuItem"
        Me.MoveAPRSObjectToolStripMenuItem.Size = New System.Drawing.Size(250, 32)
        Me.MoveAPRSObjectToolStripMenuItem.Text = "⇄  Move Object"
        '
        'LastBeaconToolStripMenuItem
        '
        Me.LastBeaconToolStripMenuItem.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(58, Byte), Integer))
        Me.LastBeaconToolStripMenuItem.ForeColor = System.Drawing.Color.FromArgb(CType(CType(185, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LastBeaconToolStripMenuItem.Name = "LastBeaconToolStripMenuItem"
        Me.LastBeaconToolStripMenuItem.Size = New System.Drawing.Size(250, 32)
        Me.LastBeaconToolStripMenuItem.Text = "Last Beacon: Pending"
        '
        'BeaconNowToolStripMenuItem
        '
        Me.BeaconNowToolStripMenuItem.Name = "BeaconNowToolStripMenuItem"
        Me.BeaconNowToolStripMenuItem.Size = New System.Drawing.Size(250, 32)
        Me.BeaconNowToolStripMenuItem.Text = "📡  Beacon Now"
        '
        'ContextMenuStripRoute
        '
        Me.ContextMenuStripRoute.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStripRoute.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteTrackToolStripMenuItem})
        Me.ContextMenuStripRoute.Name = "ContextMenuStripRoute"
        Me.ContextMenuStripRoute.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStripRoute.Size = New System.Drawing.Size(204, 36)
        '
        'DeleteTrackToolStripMenuItem
        '
        Me.DeleteTrackToolStripMenuItem.Name = "DeleteTrackToolStripMenuItem"
        Me.DeleteTrackToolStripMenuItem.Size = New System.Drawing.Size(203, 32)
        Me.DeleteTrackToolStripMenuItem.Text = "✕  Delete Track"
        '
        'ContextMenuStripPolygon
        '
        Me.ContextMenuStripPolygon.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStripPolygon.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeletePolygonToolStripMenuItem})
        Me.ContextMenuStripPolygon.Name = "ContextMenuStripPolygon"
        Me.ContextMenuStripPolygon.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ContextMenuStripPolygon.Size = New System.Drawing.Size(230, 36)
        '
        'DeletePolygonToolStripMenuItem
        '
        Me.DeletePolygonToolStripMenuItem.Name = "DeletePolygonToolStripMenuItem"
        Me.DeletePolygonToolStripMenuItem.Size = New System.Drawing.Size(229, 32)
        Me.DeletePolygonToolStripMenuItem.Text = "✕  Delete Polygon"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1512, 882)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.GridLabel)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.MarkerLabel)
        Me.Controls.Add(Me.zoomLabel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.LonLabel)
        Me.Controls.Add(Me.LatLabel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MapControl1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.KeyPreview = true
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.MinimumSize = New System.Drawing.Size(1177, 701)
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "   "
        Me.MenuStrip1.ResumeLayout(false)
        Me.MenuStrip1.PerformLayout
        Me.StatusStrip1.ResumeLayout(false)
        Me.StatusStrip1.PerformLayout
        Me.Panel1.ResumeLayout(false)
        Me.ContextMenuStrip1.ResumeLayout(false)
        Me.ContextMenuStrip2.ResumeLayout(false)
        Me.ContextMenuStrip3.ResumeLayout(false)
        Me.Panel2.ResumeLayout(false)
        Me.ContextMenuStrip4.ResumeLayout(false)
        Me.ContextMenuStripRoute.ResumeLayout(false)
        Me.ContextMenuStripPolygon.ResumeLayout(false)
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

End Class
