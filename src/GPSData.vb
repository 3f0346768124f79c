''' <summary>
''' The GPS dashboard: my position, altitude, speed and course from the latest GPS fix, the time of
''' that fix, and the satellites in view. Main.processGPSSentence feeds it on the UI thread through
''' UpdatePosition and UpdateSatellites.
''' </summary>
Public Class GPSData

    ' The last row of FixListView; UpdatePosition fills the rows above it in order.
    Private Const SatellitesRow As Integer = 6

    Public Sub New()
        InitializeComponent()
        ' "-" until the first fix.
        For Each field As String In {"Latitude", "Longitude", "Altitude", "Speed", "Course", "Last fix", "Satellites in view"}
            FixListView.Items.Add(field).SubItems.Add("-")
        Next
    End Sub

    ''' <summary>
    ''' Shows a new fix. Altitude is in feet and speed in miles per hour, the units of Main's
    ''' _myAltitude and _mySpeed; both are shown in metric units when Main._metric is set.
    ''' </summary>
    Friend Sub UpdatePosition(latitude As Double, longitude As Double, altitudeFeet As Double, speedMph As Double, course As Double)
        Dim values As String() = {
            formatDisplayDegrees(latitude, 0),
            formatDisplayDegrees(longitude, 1),
            If(Main._metric, convertFeetToMeters(altitudeFeet).ToString("0") & " m", altitudeFeet.ToString("0") & " ft"),
            If(Main._metric, convertMilesToKilometers(speedMph).ToString("0") & " km/h", speedMph.ToString("0") & " mph"),
            course.ToString("0") & "°",
            Date.Now.ToString("HH:mm:ss")}
        For i As Integer = 0 To values.Length - 1
            FixListView.Items(i).SubItems(1).Text = values(i)
        Next
    End Sub

    ''' <summary>
    ''' Shows the satellites in view (one complete set of GSV sentences), replacing the last list.
    ''' </summary>
    Friend Sub UpdateSatellites(satellites As IEnumerable(Of SatInfo))
        SatellitesListView.BeginUpdate()
        SatellitesListView.Items.Clear()
        For Each satellite As SatInfo In satellites
            SatellitesListView.Items.Add(New ListViewItem(New String() {satellite.PrnId.ToString(), satellite.Elevation & "°", satellite.Azimuth & "°", satellite.Snr & " dB"}))
        Next
        SatellitesListView.EndUpdate()
        FixListView.Items(SatellitesRow).SubItems(1).Text = SatellitesListView.Items.Count.ToString()
    End Sub

    Private Sub GPSData_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing by the user only hides the window, like the View menu toggle, whose tick follows.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            Main.GPSWindowToolStripMenuItem.Checked = False
        End If
    End Sub

End Class
