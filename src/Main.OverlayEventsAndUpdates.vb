' Reacts to events from the wildfire and weather-alert overlays, opens detail dialogs when they
' are clicked, follows NEXRAD scan-rate changes, runs a periodic update check and zooms the map
' with the wheel while a marker is being moved. The refresh handlers are raised off the UI thread,
' so they marshal to it before touching state. There they share one flag per overlay with the two
' report methods. The update timer fires on a thread-pool thread, downloads the latest build text,
' then posts the comparison back to the UI thread.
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
        SafeBeginInvoke(Sub()
                            ' The field itself is passed ByRef, so setting it inside the report
                            ' method changes the shared per-overlay flag.
                            ReportOverlayRefreshFailure(_isWildfireRefreshFailureReported, eventText)
                        End Sub)
    End Sub

    Private Sub OnWarningsRefreshFailed(sender As Object, e As WeatherWarnings.WarningErrorEventArgs)
        Dim eventText As String = "Weather Alerts refresh failed: " & e.SourceException.Message
        SafeBeginInvoke(Sub()
                            ReportOverlayRefreshFailure(_isWarningsRefreshFailureReported, eventText)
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
    ''' Only the first failure after a success reaches the Events list; later ones are only logged
    ''' until a successful refresh clears the flag.
    ''' </summary>
    Private Sub ReportOverlayRefreshFailure(ByRef isFailureReported As Boolean, eventText As String)
        If isFailureReported Then
            Log(eventText & " (repeat failure, not shown in Events)")
            Return
        End If

        isFailureReported = True
        ' TrimEnd strips trailing periods so the text gets exactly one before the appended
        ' sentence, e.g. "timed out." becomes "timed out. PinPoint APRS will keep trying
        ' automatically."
        EventsList.Write(eventText.TrimEnd("."c) & ". PinPoint APRS will keep trying automatically.", EventSeverity.Warning)
    End Sub

    ''' <summary>
    ''' Does nothing unless a failure was reported, so routine successful refreshes add no events.
    ''' </summary>
    Private Sub ReportOverlayRefreshRecovered(ByRef isFailureReported As Boolean, overlayName As String)
        If isFailureReported Then
            isFailureReported = False
            EventsList.Write(overlayName & " refresh is working again.", EventSeverity.Info)
        End If
    End Sub

    Private Sub OnWarningClicked(s As Object, e As WeatherWarnings.WarningClickedEventArgs)
        ' With Shift held the click is ignored and no dialog opens.
        If My.Computer.Keyboard.ShiftKeyDown Then Return
        ' Set before the modal dialog. It is cleared through BeginInvoke rather than directly, so
        ' it stays set while messages queued ahead of the clear are processed.
        _suppressNextPolygonClick = True
        ' DateTime.MinValue stands in for the refresh time when the overlay object does not exist.
        Dim refreshTime = If(_warnings IsNot Nothing, _warnings.LastRefresh, DateTime.MinValue)
        Using dlg As New WarningDetailForm(e.Warning, refreshTime)
            dlg.ShowDialog(Me)
        End Using
        BeginInvoke(Sub() _suppressNextPolygonClick = False)
    End Sub

    Private Sub OnFireLabelClicked(s As Object, e As WildfireOverlay.FireLabelClickEventArgs)
        If My.Computer.Keyboard.ShiftKeyDown Then Return
        _suppressNextPolygonClick = True
        Dim refreshTime = If(_wildfire IsNot Nothing, _wildfire.LastRefresh, DateTime.MinValue)
        ' The dialog is given the fire's current aircraft-area state. Its WantsAircraftArea answer
        ' is acted on only after it closes.
        Using dlg As New WildfireDetailForm(e, refreshTime, IsAdsbAreaForFire(e))
            dlg.ShowDialog(Me)
            If dlg.WantsAircraftArea Then ToggleAdsbAreaForFire(e)
        End Using
        BeginInvoke(Sub() _suppressNextPolygonClick = False)
    End Sub

    Private Sub NexRad_ScanRateChanged(sender As Object, e As NexRad.NexRadScanRateEventArgs)
        Dim info = e.ScanInfo
        ' Re-enters itself on the UI thread with the same arguments, because the labels below may
        ' only be touched there.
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
            ' A due time of 0 runs the first check at once. The period of 10,800,000 ms repeats it
            ' every three hours.
            _updateCheckTimer = New Threading.Timer(AddressOf UpdateCheckTimer_Callback, Nothing, 0, 10800000)
        Catch ex As Exception
            Functions.Log("Update check: could not start timer: " & ex.Message)
        End Try
    End Sub
    Private Sub StopPeriodicUpdateCheck()
        Try
            _updateCheckTimer?.Dispose()
            _updateCheckTimer = Nothing
        Catch ex As Exception
            Functions.Log("Update check: shutdown error: " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateCheckTimer_Callback(state As Object)
        ' Exchange sets the flag to 1 and returns its old value, so a tick that finds 1 skips
        ' while another check is running. The setting is read on every tick, so turning it off
        ' stops checks without stopping the timer.
        If My.Settings.checkForUpdatesAtStartup AndAlso Interlocked.Exchange(_isUpdateCheckRunning, 1) <> 1 Then
            Try
                Dim latestBuild As String = DownloadLatestBuild()
                ' An empty reply is ignored. BeginInvoke needs a live window handle, so the form's
                ' state is checked first.
                If latestBuild <> "" AndAlso Not IsDisposed AndAlso IsHandleCreated Then
                    BeginInvoke(New Action(Of String)(AddressOf ShowUpdateCheckResult), latestBuild)
                End If
            Catch ex As Exception
                Functions.Log("Update check failed: " & ex.Message)
            Finally
                Interlocked.Exchange(_isUpdateCheckRunning, 0)
            End Try
        End If
    End Sub

    Private Function DownloadLatestBuild() As String
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(LatestBuildUrl), System.Net.HttpWebRequest)
        ' Timeout limits getting the response, and ReadWriteTimeout limits reading its body.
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
        ' Both builds are compared as invariant-culture numbers, e.g. "1.25" against "1.2" shows
        ' the new-version link. If either fails to parse, the label is left as it was.
        If Not Double.TryParse(latestBuild, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, latestBuildNumber) OrElse
           Not Double.TryParse(BUILD, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, currentBuildNumber) Then
            Functions.Log("Update check: unexpected latest.txt content: " & latestBuild)
            Return
        End If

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
            ' Takes the high word of WParam and sign-extends it. For example, a downward notch
            ' gives &HFF88 (65416), which becomes -120.
            Dim wheelWord As Long = (m.WParam.ToInt64() >> 16) And &HFFFFL
            Dim delta As Integer = CInt(If(wheelWord > &H7FFFL, wheelWord - &H10000L, wheelWord))
            ' Only the sign counts: each message moves one zoom level, clamped to the control's
            ' minimum and maximum.
            If delta > 0 Then
                MapControl1.Zoom = Math.Min(CInt(MapControl1.Zoom) + 1, MapControl1.MaxZoom)
            ElseIf delta < 0 Then
                MapControl1.Zoom = Math.Max(CInt(MapControl1.Zoom) - 1, MapControl1.MinZoom)
            End If
            ' Returning True keeps the map from also handling this wheel message.
            Return True 'Consume the message
        Else
            Return False 'Don't block any messages from passing
        End If
    End Function


End Class
