Partial Class Main
    Inherits System.Windows.Forms.Form

    Friend WithEvents MapControl1 As GMap.NET.WindowsForms.GMapControl
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZoomInButton As Button
    Friend WithEvents ZoomOutButton As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents LatLabel As Label
    Friend WithEvents LonLabel As Label
    Friend WithEvents SerialPort1 As IO.Ports.SerialPort
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TNCStatusLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As ToolStripStatusLabel
    Friend WithEvents LoadSimulationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConnectGPSToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GPSStatusLabel As ToolStripStatusLabel
    Friend WithEvents SaveCurrentMapAsImageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportGPXToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExportTracksWaypointsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearTracksWaypointsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label3 As Label
    Friend WithEvents zoomLabel As Label
    Friend WithEvents SendBeaconToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel6 As ToolStripStatusLabel
    Friend WithEvents BeaconStatusLabel As ToolStripStatusLabel
    Friend WithEvents MuteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearStationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents EnableTrackingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TacticalCallToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CallsignToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LastheardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents SendMessageToolStripMenuItem As ToolStripMenuItem
End Class
