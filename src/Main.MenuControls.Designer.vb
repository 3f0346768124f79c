Partial Class Main
    Inherits System.Windows.Forms.Form

    Friend WithEvents ResetWindowSizesPositionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents LastheardWindowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GPSWindowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CommMonitorWindowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveCurrentWindowSizesPositionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip2 As ContextMenuStrip
    Friend WithEvents ShowTooltipToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveWaypointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CenterMapOnMyPositionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConnectAPRSISToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel7 As ToolStripStatusLabel
    Friend WithEvents APRSISStatusLabel As ToolStripStatusLabel
    Friend WithEvents ContextMenuStrip3 As ContextMenuStrip
    Friend WithEvents AddWaypointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TrackAircraftHereToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DrawAircraftAreaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveMyPositionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MapScaleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowTooltipToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents MarkerLabel As Label
    Friend WithEvents ToolStripStatusLabel9 As ToolStripStatusLabel
    Friend WithEvents ImportMapCacheToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EditWaypointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents serverLinkLabel As ToolStripStatusLabel
    Friend WithEvents CenterMapToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents QRZCallSignLookupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CommentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents APRSFiToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EventsWindowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Timer2 As Timer
    Friend WithEvents AboutCreditsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label4 As Label
    Friend WithEvents GridLabel As Label
    Friend WithEvents SendBulletinToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SendSMSToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SendEmailViaGatewayToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel8 As ToolStripStatusLabel
    Friend WithEvents UpdateStatusLabel As ToolStripStatusLabel
    Friend WithEvents SendMessageF6ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SendWinLinkMessageF7ToolStripMenuItem As ToolStripMenuItem
End Class
