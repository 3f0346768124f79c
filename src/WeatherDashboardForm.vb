Imports PinPoint.functions

''' <summary>The WX Dashboard - a resizable window that shows the local weather as readouts and charts.</summary>
Public Class WeatherDashboardForm

    ''' <summary>
    ''' The default size is scaled by ScaleForDpi before use, so at 144 DPI the window first opens
    ''' at 1350 by 900. The saved placement is only applied afterwards.
    ''' </summary>
    Private Const DefaultWindowWidth As Integer = 900
    Private Const DefaultWindowHeight As Integer = 600
    ''' <summary>
    ''' Also scaled, so at 120 DPI the smallest size the user can drag the window to is 800 by 550.
    ''' </summary>
    Private Const MinimumWindowWidth As Integer = 640
    Private Const MinimumWindowHeight As Integer = 440

    ' The dashboard refreshes every three seconds.
    Private Const RefreshIntervalMilliseconds As Integer = 3000
    ''' <summary>
    ''' This is checked only when the timer ticks, and it is measured from the moment the last load
    ''' finished. A reload therefore happens at the first tick that comes at least 60 seconds after
    ''' that load ended.
    ''' </summary>
    Private Const ReloadSeconds As Integer = 60

    ' The colours of the window.
    Private Shared ReadOnly ClrBack As Color = Color.FromArgb(26, 30, 36)
    Private Shared ReadOnly ClrHeader As Color = Color.FromArgb(45, 62, 80)
    Private Shared ReadOnly ClrText As Color = Color.FromArgb(232, 244, 253)
    Private Shared ReadOnly ClrMuted As Color = Color.FromArgb(122, 154, 181)
    ''' <summary>
    ''' ClrSelected is both the border of every button and the fill of the chosen range button.
    ''' ShowSelectedRange moves each range button between this colour and ClrBack.
    ''' </summary>
    Private Shared ReadOnly ClrSelected As Color = Color.FromArgb(74, 144, 200)
    ''' <summary>
    ''' ClrLive is used only for the Current status. ClrWarning is the default status colour, so it
    ''' covers no snapshot, Stale and every other state except Waiting.
    ''' </summary>
    Private Shared ReadOnly ClrLive As Color = Color.FromArgb(102, 187, 106)
    Private Shared ReadOnly ClrWarning As Color = Color.FromArgb(255, 193, 7)

    ''' <summary>
    ''' This list holds only the four range buttons and not the Clear button, so ShowSelectedRange
    ''' recolours just these.
    ''' </summary>
    Private ReadOnly _rangeButtons As New List(Of Button)
    ''' <summary>
    ''' Both fonts belong to this form and are released in Dispose along with the timer. _textFont
    ''' becomes the form's Font, which child controls inherit unless they set their own.
    ''' </summary>
    Private ReadOnly _titleFont As New Font("Segoe UI", 12, FontStyle.Bold)
    Private ReadOnly _textFont As New Font("Segoe UI", 9)
    ''' <summary>
    ''' This is a Windows Forms timer, so Tick runs on the UI thread and RefreshDashboard can touch
    ''' controls directly. It is started in OnShown and stopped in OnFormClosed.
    ''' </summary>
    Private ReadOnly _refreshTimer As New Timer

    ' The range that is shown, the newest reading in the drawn history, and the time of
    ' the last reload. When a new reading appears the history is reloaded once.
    Private _range As WeatherDashboardRange = WeatherDashboardRange.Day
    ''' <summary>
    ''' Every tick compares this with the shown reading's FileModifiedUtc. With no reading at all,
    ''' both values are MinValue and match.
    ''' </summary>
    Private _loadedReadingUtc As Date = Date.MinValue
    ''' <summary>
    ''' This is set only after a load has finished without error, so the 60 second wait counts from
    ''' the end of that load.
    ''' </summary>
    Private _loadedAtUtc As Date = Date.MinValue
    ''' <summary>
    ''' Only the UI thread reads and writes this flag, because LoadHistory resumes there after its
    ''' Await. The check-and-set therefore cannot race another call.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' This starts True so that the first refresh loads the history. Range changes and clearing set
    ''' it again. If it is set while a load is running, the Finally block in LoadHistory queues one
    ''' more refresh.
    ''' </summary>
    Private _isReloadWanted As Boolean = True

    ' The newest reading in the recorded history, used when there is no live reading.
    ' It arrives with the history load.
    Private _latestRecorded As LocalWeatherReading
    ''' <summary>
    ''' This text is appended to the status on every tick. It is filled only when an All load finds
    ''' partly recorded days, and it is emptied when the range changes.
    ''' </summary>
    Private _partialDaysNote As String = String.Empty

    ''' <summary>
    ''' The order matters here. The saved range is read before BuildLayout creates the buttons and
    ''' before ShowSelectedRange highlights one. The timer is only wired up here and is first
    ''' started in OnShown.
    ''' </summary>
    Public Sub New()

        Text = "WX Dashboard"
        BackColor = ClrBack
        Font = _textFont

        ' Normal application window - sizable and in the taskbar.
        FormBorderStyle = FormBorderStyle.Sizable
        ShowInTaskbar = True
        StartPosition = FormStartPosition.CenterScreen

        ' Sized for the window DPI.
        MinimumSize = New Size(ScaleForDpi(MinimumWindowWidth), ScaleForDpi(MinimumWindowHeight))
        Size = New Size(ScaleForDpi(DefaultWindowWidth), ScaleForDpi(DefaultWindowHeight))

        ' If the main window's icon cannot be taken, the failure is logged and ignored, so the
        ' dashboard still opens.
        Try
            Icon = Main.Icon
        Catch ex As Exception
            Log("WeatherDashboardForm: could not set the window icon: " & ex.Message)
        End Try

        ' This runs after the scaled default size and the centred start are set, so those stay in
        ' force if nothing is restored.
        WindowPlacementHelpers.TryRestoreWindowPlacement(Me,
            My.Settings.wxDashboardWindowLocation, My.Settings.wxDashboardWindowSize)

        Dim savedRange As Integer = My.Settings.wxDashboardRange
        ' The clamp keeps a bad saved value on a real button. For example, -1 becomes 0 (the 24
        ' hours button) and 7 becomes 3 (the All button).
        _range = CType(Math.Max(0, Math.Min(3, savedRange)), WeatherDashboardRange)

        BuildLayout()
        ShowSelectedRange()

        ' Redraw the dashboard every three seconds.
        _refreshTimer.Interval = RefreshIntervalMilliseconds
        ' The lambda ignores Tick's sender and arguments. Ticks begin only when OnShown starts the
        ' timer, after the first refresh has already run.
        AddHandler _refreshTimer.Tick, Sub() RefreshDashboard()

    End Sub

    ' The form is scaled for the DPI by the framework; sizes set by hand are not.
    Private Function ScaleForDpi(value As Integer) As Integer
        ' DeviceDpi is the DPI of the monitor the form is on, and 96 is the 100% baseline, used if
        ' DeviceDpi reports 0. For example, 640 at 144 DPI gives 640 * 144 / 96 = 960.
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    ' The title, the status wording and the range buttons - all at once.
    Private Sub BuildLayout()

        ' Layout is held while the controls are styled and added, and ResumeLayout(True) then lays
        ' them all out in one pass.
        SuspendLayout()

        _titleLabel.AutoSize = True
        _titleLabel.Font = _titleFont
        _titleLabel.ForeColor = ClrText
        ' UseMnemonic is False here and on _statusLabel, so an ampersand in a callsign or in a
        ' problem text is shown as it is and does not become an underlined access key.
        _titleLabel.UseMnemonic = False
        _titleLabel.Margin = New Padding(ScaleForDpi(8), ScaleForDpi(6), ScaleForDpi(16), 0)

        _statusLabel.AutoSize = True
        _statusLabel.ForeColor = ClrMuted
        _statusLabel.UseMnemonic = False
        _statusLabel.Margin = New Padding(0, ScaleForDpi(10), 0, 0)

        ' The title and the status side by side, above the range buttons and the canvas.
        Dim headerPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = ClrHeader,
            .Padding = New Padding(0, 0, 0, ScaleForDpi(4))}
        headerPanel.Controls.Add(_titleLabel)
        headerPanel.Controls.Add(_statusLabel)

        ' The range buttons and, at the far end, the Clear history button.
        Dim rangePanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = ClrBack,
            .Padding = New Padding(ScaleForDpi(5), ScaleForDpi(4), 0, 0)}

        Dim names As String() = {"24 hours", "7 days", "30 days", "All"}
        For i As Integer = 0 To names.Length - 1
            ' The Tag holds the index as a boxed Integer, which CInt unboxes later. That index is
            ' cast straight to WeatherDashboardRange, so this order must match that enum and the 0
            ' to 3 clamp in New.
            Dim rangeButton As New Button With {.Text = names(i), .Tag = i}
            StyleButton(rangeButton)
            AddHandler rangeButton.Click, AddressOf OnRangeClick
            _rangeButtons.Add(rangeButton)
            rangePanel.Controls.Add(rangeButton)
        Next

        _clearButton.Text = "Clear history..."
        StyleButton(_clearButton)
        ' Only the left gap is scaled for DPI, so it becomes 30 at 144 DPI and sets the Clear
        ' button apart from the range buttons. The other margins stay at 3.
        _clearButton.Margin = New Padding(ScaleForDpi(20), 3, 3, 3)
        AddHandler _clearButton.Click, AddressOf OnClearClick
        rangePanel.Controls.Add(_clearButton)

        _canvas.Dock = DockStyle.Fill

        ' The canvas is added first so it takes what is left of the window.
        Controls.Add(_canvas)
        Controls.Add(rangePanel)
        ' Docking is applied from the last added control back. The header panel therefore takes
        ' the very top, the range panel goes under it, and the canvas fills the rest.
        Controls.Add(headerPanel)

        ResumeLayout(True)

    End Sub

    ''' <summary>
    ''' UseVisualStyleBackColor = False lets the BackColor set here, and later by ShowSelectedRange,
    ''' show instead of the system theme.
    ''' </summary>
    Private Sub StyleButton(target As Button)
        target.AutoSize = True
        target.AutoSizeMode = AutoSizeMode.GrowAndShrink
        target.FlatStyle = FlatStyle.Flat
        target.FlatAppearance.BorderColor = ClrSelected
        target.ForeColor = ClrText
        target.BackColor = ClrBack
        target.UseVisualStyleBackColor = False
    End Sub

    Private Sub ShowSelectedRange()
        For Each rangeButton As Button In _rangeButtons
            ' The button whose tag equals the current range gets ClrSelected and all others get
            ' ClrBack, so exactly one button is highlighted after each change.
            rangeButton.BackColor = If(CInt(rangeButton.Tag) = CInt(_range), ClrSelected, ClrBack)
        Next
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' The first refresh runs as soon as the window is visible, so readings appear at once and
        ' not three seconds later on the first tick.
        MyBase.OnShown(e)
        RefreshDashboard()
        _refreshTimer.Start()
    End Sub

    ' The history file is reloaded only when a new reading appears, or once a minute
    ' in case a daily summary completes.
    Private Sub RefreshDashboard()

        ' Any failure is logged and swallowed, and the next tick simply tries again.
        Try
            If IsDisposed Then Exit Sub

            ' The snapshot is Nothing when the station is off, and its Reading can also be
            ' missing. Both cases fall back to the last recorded reading.
            Dim snapshot As LocalWeatherSnapshot = Main.GetLocalWeatherSnapshot()

            ' Without a live reading, the last recorded one still fills the gauges.
            Dim reading As LocalWeatherReading = If(snapshot IsNot Nothing AndAlso snapshot.Reading IsNot Nothing,
                                                    snapshot.Reading, _latestRecorded)

            ShowStatus(snapshot, reading)

            ' The canvas gets the reading, the unit setting and the staleness on every tick, even
            ' when the history is not reloaded. The gauges therefore follow the live reading every
            ' three seconds.
            _canvas.Reading = reading
            _canvas.IsMetric = Main._metric
            ' The canvas counts anything but Current as stale, including no snapshot at all,
            ' Waiting, and a recorded reading used as a fallback.
            _canvas.IsStale = (snapshot Is Nothing OrElse snapshot.State <> LocalWeatherState.Current)
            _canvas.Invalidate()

            ' The reading's file modification time stands for its identity, so a change in this
            ' value means a newer reading has arrived.
            Dim newestUtc As Date = If(reading IsNot Nothing, reading.FileModifiedUtc, Date.MinValue)

            ' Reload the history when a new reading has appeared, when the range was
            ' changed, or when it was asked for.  Otherwise once a minute in case a
            ' daily summary has just completed.
            If _isReloadWanted OrElse newestUtc <> _loadedReadingUtc OrElse
                    (Date.UtcNow - _loadedAtUtc).TotalSeconds >= ReloadSeconds Then
                ' If a load is already running, this call returns without clearing
                ' _isReloadWanted, so that load's Finally block queues another refresh. For
                ' example, after a load at 12:00:00 with an unchanged reading, a tick at 12:00:57
                ' skips the reload and a tick at 12:01:00 does it.
                LoadHistory(newestUtc)
            End If

        Catch ex As Exception
            Log("!!WeatherDashboardForm.RefreshDashboard: " & ex.Message)
        End Try

    End Sub

    Private Sub ShowStatus(snapshot As LocalWeatherSnapshot, reading As LocalWeatherReading)

        ' The title names the station the readings come from.
        Dim source As String = If(My.Settings.wxStationSeparate AndAlso My.Settings.wxStationCallsign <> String.Empty,
                                  My.Settings.wxStationCallsign, My.Settings.aprsMyCallsign)

        ' String.Replace swaps every 0 in the callsign for ChrW(216), not just the first one.
        _titleLabel.Text = source.Replace("0", ChrW(216)) & "  Local Weather"

        ' The "g" format gives the local culture's short date and short time. When there is no
        ' reading the text is empty, and the station-off message then leaves out its Last recorded
        ' part.
        Dim lastTime As String = If(reading Is Nothing, String.Empty, reading.FileModifiedUtc.ToLocalTime().ToString("g"))

        Dim statusText As String
        Dim statusColor As Color = ClrWarning

        If snapshot Is Nothing Then
            statusText = "The weather station is off (Options > APRS)." &
                   If(lastTime <> "", " Last recorded " & lastTime & ".", "")
        ElseIf snapshot.State = LocalWeatherState.Current Then
            statusText = "● Live.  Updated " & lastTime
            statusColor = ClrLive
        ElseIf snapshot.State = LocalWeatherState.Stale Then
            statusText = "OUT OF DATE.  Last reading " & lastTime
        ElseIf snapshot.State = LocalWeatherState.Waiting Then
            statusText = "Waiting for the first reading..."
            statusColor = ClrMuted
        Else
            ' Any other state shows the snapshot's Problem text in the warning colour.
            statusText = "No current reading: " & snapshot.Problem
        End If

        _statusLabel.ForeColor = statusColor
        ' The partial-days note rides on every status text, so it stays visible across ticks until
        ' the range changes or an All load finds no partly recorded days.
        _statusLabel.Text = statusText & _partialDaysNote

    End Sub

    Private Sub OnRangeClick(sender As Object, e As EventArgs)
        ' The button's Tag becomes the range and is saved to settings at once, so New restores it
        ' the next time the window opens.
        _range = CType(CInt(DirectCast(sender, Button).Tag), WeatherDashboardRange)
        My.Settings.wxDashboardRange = CInt(_range)
        ShowSelectedRange()
        _partialDaysNote = String.Empty
        ' The old range's data is dropped before the reload. _isReloadWanted forces that reload
        ' even though no new reading has arrived.
        _canvas.Data = Nothing
        _isReloadWanted = True
        RefreshDashboard()
    End Sub

    ' Clear history asks first - it removes both the recorded readings and the file with
    ' all the daily summaries behind them.
    Private Sub OnClearClick(sender As Object, e As EventArgs)
        Try
            Dim answer As DialogResult = CenteredMessageBox.Show(Me,
                "Delete all recorded weather readings and daily summaries? This cannot be undone.",
                "Clear History", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            ' The box offers only Yes and No, and anything other than Yes leaves the history
            ' untouched.
            If answer <> DialogResult.Yes Then Exit Sub

            LocalWeatherHistory.Clear()
            ' The fallback reading and the chart data are dropped, so nothing from the deleted
            ' history stays on screen. A live reading still appears.
            _latestRecorded = Nothing
            _canvas.Data = Nothing
            _isReloadWanted = True
            RefreshDashboard()
        Catch ex As Exception
            Log("!!WeatherDashboardForm.OnClearClick: " & ex.Message)
            ' A failure here is also shown to the user, unlike the timer paths, which only log it.
            MessageBox.Show(Me, "The history could not be cleared: " & ex.Message,
                            "Clear History", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Friend Sub SaveWindowPlacement()
        ' The bounds of a minimized or maximized window are not the ones to restore, so in those
        ' states the last saved normal placement is kept.
        If WindowState = FormWindowState.Normal Then
            My.Settings.wxDashboardWindowLocation = Location
            My.Settings.wxDashboardWindowSize = Size
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The placement is saved on every closing attempt, even one that a FormClosing handler
        ' then cancels, because this runs before the base call raises the event.
        SaveWindowPlacement()
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' A load already running still completes, and its IsDisposed checks skip the screen work
        ' if the form has gone.
        _refreshTimer.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    ' Reading the log files happens away from the screen thread.
    Private Async Sub LoadHistory(newestUtc As Date)

        If _isLoading Then Exit Sub
        _isLoading = True
        ' This flag is cleared before the load starts, so a range change or a clear made during
        ' the load sets it again and gets a follow-up load.
        _isReloadWanted = False

        Try
            ' The range and the stale minutes are copied on the UI thread before Task.Run. The
            ' background work therefore neither reads My.Settings nor sees a range changed partway
            ' through.
            Dim rangeWanted As WeatherDashboardRange = _range
            Dim staleMinutes As Integer = My.Settings.wxStationStaleMinutes

            ' Read the files and work out the ranges, away from the screen thread.
            Dim latestReading As LocalWeatherReading = Nothing
            Dim data As WeatherDashboardData = Nothing

            Await Task.Run(Sub()
                               Dim nowUtc As Date = Date.UtcNow
                               Dim span As TimeSpan = WeatherDashboardData.GetRangeLength(rangeWanted)
                               ' Readings are loaded from now minus the range length. The last
                               ' item in the list is taken as the newest recorded reading.
                               Dim readings As List(Of LocalWeatherReading) = LocalWeatherHistory.LoadReadings(nowUtc - span)
                               If readings.Count > 0 Then
                                   latestReading = readings(readings.Count - 1)
                               End If
                               ' The All range is built from the daily summaries together with the
                               ' readings. The other ranges are built from readings alone, using
                               ' the stale minutes setting.
                               If rangeWanted = WeatherDashboardRange.All Then
                                   data = WeatherDashboardData.FromDays(LocalWeatherHistory.LoadDays(), readings, nowUtc)
                               Else
                                   data = WeatherDashboardData.FromReadings(rangeWanted, readings, nowUtc, staleMinutes)
                               End If
                           End Sub)

            ' After the Await the code is back on the UI thread, and if the form closed in the
            ' meantime nothing is written to it.
            If IsDisposed Then Exit Sub

            ' This stores the reading time from the refresh that started the load, not the newest
            ' reading loaded. A reading that arrived during the load therefore still differs and
            ' triggers another reload on the next tick.
            _loadedReadingUtc = newestUtc
            _loadedAtUtc = Date.UtcNow

            ' This is replaced even by Nothing when the range holds no readings, so the fallback
            ' reading always comes from the range being shown.
            _latestRecorded = latestReading
            _canvas.Data = data
            _canvas.Invalidate()

            If rangeWanted = WeatherDashboardRange.All AndAlso data.PartialDayCount > 0 Then
                ' For example, a PartialDayCount of 3 gives "   (3 days only partly recorded)",
                ' and a count of 1 gives "1 day".
                _partialDaysNote = "   (" & data.PartialDayCount & If(data.PartialDayCount = 1, " day", " days") & " only partly recorded)"
            Else
                _partialDaysNote = String.Empty
            End If

        Catch ex As Exception
            Log("!!WeatherDashboardForm.LoadHistory: " & ex.Message)
            ' The error message stays until the next tick's ShowStatus rewrites the status, about
            ' three seconds later.
            If Not IsDisposed Then _statusLabel.Text = "The history could not be read: " & ex.Message
        Finally
            _isLoading = False
            ' The refresh is queued, not called directly, so it runs after this method has
            ' returned and _isLoading is already False, and the new load is not turned away.
            If _isReloadWanted AndAlso Not IsDisposed Then BeginInvoke(New Action(AddressOf RefreshDashboard))
        End Try

    End Sub

End Class
