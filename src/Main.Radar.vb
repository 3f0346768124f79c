Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "NexRad Weather Radar events"

    ''' <summary>
    ''' A refresh that drew the newest scan ends a failure streak and updates the status label.
    ''' </summary>
    Private Sub OnNexRadRefreshed(sender As Object, e As NexRad.NexRadRefreshEventArgs)
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshRecovered(_isNexRadRefreshFailureReported, "NexRad Weather Radar")
                            If _nexrad IsNot Nothing Then UpdateNexRadStatusLabel(e.RefreshTimeUtc)
                        End Sub)
    End Sub

    Private Sub OnNexRadRefreshFailed(sender As Object, e As NexRad.NexRadErrorEventArgs)
        Dim eventText As String = "NexRad Weather Radar refresh failed: " & e.SourceException.Message
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshFailure(_isNexRadRefreshFailureReported, eventText)
                        End Sub)
    End Sub

    ''' <summary>
    ''' A missing scan list and a silent radar site are one data outage: only its first report
    ''' goes to Events, until OnNexRadDataRestored.
    ''' </summary>
    Private Sub OnNexRadDataUnavailable(sender As Object, e As NexRad.NexRadDataUnavailableEventArgs)
        Dim eventText As String = "NexRad radar data is unavailable: " & e.Reason
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshFailure(_isNexRadDataOutageReported, eventText)
                        End Sub)
    End Sub

    Private Sub OnRadarOffline(sender As Object, e As NexRad.NexRadOfflineEventArgs)
        Dim eventText As String = "Radar site " & e.SiteIcao & If(e.LastScanUtc = Date.MinValue, " has sent no recent data",
                                                                  " has sent no data since " & FormatLocalDateTime(e.LastScanUtc.ToLocalTime(), False))
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshFailure(_isNexRadDataOutageReported, eventText)
                        End Sub)
    End Sub

    Private Sub OnNexRadDataRestored(sender As Object, e As EventArgs)
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshRecovered(_isNexRadDataOutageReported, "NexRad radar data")
                        End Sub)
    End Sub

    ''' <summary>
    ''' The ▶ button can be used once two scans are loaded; it stays highlighted while the radar
    ''' plays.
    ''' </summary>
    Private Sub OnNexRadCanAnimateChanged(sender As Object, e As EventArgs)
        SafeBeginInvoke(Sub()
                            If _nexrad Is Nothing Then Return
                            AnimateRadarButton.Enabled = _nexrad.CanAnimate
                            AnimateRadarButton.BackColor = If(_nexrad.IsAnimating, Color.LightSkyBlue, SystemColors.Control)
                        End Sub)
    End Sub

    Private Sub AnimateRadarButton_Click(sender As Object, e As EventArgs) Handles AnimateRadarButton.Click
        If _nexrad Is Nothing Then Return
        _nexrad.IsAnimating = Not _nexrad.IsAnimating
        AnimateRadarButton.BackColor = If(_nexrad.IsAnimating, Color.LightSkyBlue, SystemColors.Control)
    End Sub

#End Region

#Region "NexRad status label"

    ''' <summary>
    ''' Status-bar text from the radar's UTC refresh times, e.g. "NexRad: 14:05 (next 14:10)";
    ''' MinValue means no refresh yet, or none due.
    ''' </summary>
    Friend Shared Function FormatNexRadLabel(lastRefresh As Date, nextRefreshDue As Date) As String
        If lastRefresh = Date.MinValue Then Return "NexRad: loading"
        Dim text As String = "NexRad: " & FormatLocalDateTime(lastRefresh.ToLocalTime(), False)
        If nextRefreshDue = Date.MinValue Then Return text
        Return text & " (next " & FormatLocalDateTime(nextRefreshDue.ToLocalTime(), False) & ")"
    End Function

    Private Sub UpdateNexRadStatusLabel(lastRefresh As Date)
        ToolStripStatusLabel11.Text = FormatNexRadLabel(lastRefresh, If(_nexrad Is Nothing, Date.MinValue, _nexrad.NextRefreshDue))
    End Sub

#End Region

End Class
