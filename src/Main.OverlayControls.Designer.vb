Partial Class Main
    Inherits System.Windows.Forms.Form

    Friend WithEvents ShowMessagingFormToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AnsrvrGroupsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowWeatherRadarToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowWeatherWarningsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowWildfireOverlayToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowIssToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowAircraftToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowAircraftListToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel11 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel10 As ToolStripStatusLabel
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents SelectWeatherRadarSiteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Panel2 As Panel
    Friend WithEvents VelocityButton As Button
    Friend WithEvents ReflectivityButton As Button
    Friend WithEvents AnimateRadarButton As Button
    Friend WithEvents AddAPRSObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportKMZFileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportGeoJSONFileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddressSearchToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Timer4 As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStrip4 As ContextMenuStrip
    Friend WithEvents EditAPRSObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveAPRSObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LastBeaconToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BeaconNowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveWaypointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveAPRSObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStripRoute As ContextMenuStrip
    Friend WithEvents DeleteTrackToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStripPolygon As ContextMenuStrip
    Friend WithEvents DeletePolygonToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyLocationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyGridToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveMyAPRSObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BeaconAllMyAPRSObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PacketFilterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FilterSeparatorLabel As ToolStripStatusLabel
    Friend WithEvents FilterStatusLabel As ToolStripStatusLabel
    Friend WithEvents AdsbSeparatorLabel As ToolStripStatusLabel
End Class
