Imports GMap.NET

''' <summary>
''' The Last Heard window: stations heard on RF ("REP") and on APRS-IS ("TCP"), each section split
''' into positions, other packets and weather, plus the packet errors ("ERR"). Main fills the tree
''' (updatePosition, updatePacketError) through LastHeardFilterController; clicking a station
''' centres the map on it.
''' </summary>
Public Class LastHeard

    Public Sub New()
        InitializeComponent()
        Text = My.Settings.lastheardWindowTitle
    End Sub

    Private Sub TreeView1_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseClick
        ' Only station nodes carry a LastHeardEntryInfo; sections and detail lines do nothing.
        Dim entry As LastHeardEntryInfo = TryCast(e.Node.Tag, LastHeardEntryInfo)
        If entry Is Nothing OrElse Not Main.stations.Contains(entry.Callsign) Then Return
        Dim report As Main.Report = CType(Main.stations(entry.Callsign), Main.Report)
        Main.MapControl1.Position = New PointLatLng(report.latitude, report.longitude)
    End Sub

    Private Sub LastHeard_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing by the user only hides the window: Main keeps references to its tree nodes.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            Main.LastheardWindowToolStripMenuItem.Checked = False
        End If
    End Sub

End Class
