Imports System.Configuration
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports PinPointForms = PinPoint.My.MyProject
Imports PinPointSettings = PinPoint.My.MySettings

Namespace PinPoint.Tests
    ''' <summary>
    ''' The main window's own tool windows and services (GPS dashboard, Communications Monitor,
    ''' Events, window layout, About, update check, mute, debug log), each driven through the
    ''' handler or reader that feeds it in the program.
    ''' </summary>
    <Collection("Main window")>
    Public Class WindowsTests
        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        Private Shared Function Run(mainForm As Main, method As String, ParamArray args As Object()) As Object
            Return GetType(Main).GetMethod(method, Flags).Invoke(mainForm, args)
        End Function

        ' Lets the window's message loop run (posted BeginInvoke calls) until the condition holds, at most 10 s.
        Private Shared Sub WaitFor(condition As Func(Of Boolean))
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            While Not condition()
                Assert.True(Date.UtcNow < deadline, "timed out")
                Application.DoEvents()
                Thread.Sleep(20)
            End While
        End Sub

        ' The debug log as functions.Log writes it.
        Private Shared Function DebugLogPath() As String
            Return Path.Combine(DataLocationService.DataFolder, PinPointSettings.Default.debugLog)
        End Function

        Private Shared Function ReadDebugLog() As String
            Using reader As New StreamReader(New FileStream(DebugLogPath(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return reader.ReadToEnd()
            End Using
        End Function

        Private Shared Function AllSettings() As Dictionary(Of String, Object)
            Dim settings As PinPointSettings = PinPointSettings.Default
            Return settings.Properties.Cast(Of SettingsProperty)().ToDictionary(Function(p) p.Name, Function(p) settings(p.Name))
        End Function

        Private Shared Sub RestoreSettings(saved As Dictionary(Of String, Object))
            For Each pair In saved
                PinPointSettings.Default(pair.Key) = pair.Value
            Next
            PinPointSettings.Default.Save()
        End Sub

        ' The GPS reader hands a GGA fix and a two-part GSV set to processGPSSentence, which fills the dashboard.
        <Fact>
        Public Sub GgaAndGsvSentencesFillTheGpsDashboard()
            Dim mainForm As New Main()
            Dim saved As Object() = {Main._myLatitude, Main._myLongitude, Main._myAltitude, Main._mySpeed, Main._myHeading, Main._metric}
            Try
                Main._metric = False
                mainForm.processGPSSentence("$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47")
                mainForm.processGPSSentence("$GPGSV,2,1,08,01,40,083,46,02,17,308,41,12,07,344,39,14,22,228,45*75")
                mainForm.processGPSSentence("$GPGSV,2,2,08,15,31,050,38,17,52,162,44,22,15,112,33,25,66,011,47*7F")

                Dim dashboard As GPSData = PinPointForms.Forms.GPSData
                Dim fix As Dictionary(Of String, String) = dashboard.FixListView.Items.Cast(Of ListViewItem)().ToDictionary(Function(row) row.Text, Function(row) row.SubItems(1).Text)
                Assert.Equal("48° 07' 02.28"" N", fix("Latitude"))
                Assert.Equal("11° 31' 00.00"" E", fix("Longitude"))
                Assert.Equal("1789 ft", fix("Altitude"))
                Assert.NotEqual("-", fix("Last fix"))
                Assert.Equal("8", fix("Satellites in view"))
                Dim first As ListViewItem = dashboard.SatellitesListView.Items(0)
                Assert.Equal({"1", "40°", "83°", "46 dB"}, first.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(cell) cell.Text))
                Assert.Equal("25", dashboard.SatellitesListView.Items(7).Text)
            Finally
                Main._myLatitude = saved(0)
                Main._myLongitude = saved(1)
                Main._myAltitude = saved(2)
                Main._mySpeed = saved(3)
                Main._myHeading = saved(4)
                Main._metric = saved(5)
                mainForm.Dispose()
            End Try
        End Sub

        ' A frame from a network KISS TNC (a loopback listener) and a line from the APRS-IS reader show
        ' in the monitor opened from the View menu; its Clear button empties it.
        <Fact>
        Public Sub TncAndAprsIsLinesShowInTheCommMonitorAndClearEmptiesIt()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Object() = {settings.tncType, settings.networkTNCnode, settings.networkTNCUDPport}
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim mainForm As New Main()
            Dim tnc As TncConnection = Nothing
            Dim radio As TcpClient = Nothing
            Dim monitor As CommMonitor = PinPointForms.Forms.CommMonitor
            Try
                settings.tncType = "network_KISS_mode"
                settings.networkTNCnode = "127.0.0.1"
                settings.networkTNCUDPport = CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
                ' As CreateTncConnections makes it; what it reads is posted to Main's window.
                Dim handle As IntPtr = mainForm.Handle
                tnc = New TncConnection(mainForm, TncSettings.Load(1))
                Assert.True(tnc.Connect())
                Dim accepting As Tasks.Task(Of TcpClient) = listener.AcceptTcpClientAsync()
                Assert.True(accepting.Wait(10000), "the TNC did not connect")
                radio = accepting.Result
                Dim frame As Byte() = Encoding.GetEncoding("ISO-8859-1").GetBytes(functions.ConvertTNC2toKISS("K1RF>APRS,WIDE1-1:>on the air", 0))
                radio.GetStream().Write(frame, 0, frame.Length)
                mainForm.CommMonitorWindowToolStripMenuItem.PerformClick()

                WaitFor(Function() monitor.CommTextBox.Text.Contains("[" & tnc.DisplayName & "] K1RF>APRS,WIDE1-1:>on the air"))
                mainForm.processAPRSISDataWorker("# aprsc 2.1.14 test keepalive", "# aprsc 2.1.14 test keepalive")
                Assert.Contains("[APRS-IS] # aprsc 2.1.14 test keepalive", monitor.CommTextBox.Text)

                monitor.ClearDataButton.PerformClick()
                Assert.Equal("", monitor.CommTextBox.Text)
            Finally
                tnc?.Dispose()
                radio?.Close()
                listener.Stop()
                monitor.Hide()
                settings.tncType = saved(0)
                settings.networkTNCnode = saved(1)
                settings.networkTNCUDPport = saved(2)
                ' TncSettings.Load may have saved the settings (a one-time migration); the file gets the restored ones.
                settings.Save()
                mainForm.Dispose()
            End Try
        End Sub

        ' Two events written while the Events window is hidden show "2 Events" in the status bar;
        ' clicking that label opens the window and the label goes. Runs on a thread of its own, whose
        ' default Main and EventsList are new, as the program's UI thread has them.
        <Fact>
        Public Sub EventsWhileHiddenAreCountedUntilTheWindowOpens()
            Dim uiThreadField As FieldInfo = GetType(EventsList).GetField("_uiThread", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim uiContextField As FieldInfo = GetType(EventsList).GetField("_uiContext", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim saved As Object() = {uiThreadField.GetValue(Nothing), uiContextField.GetValue(Nothing)}
            Try
                StartupTests.RunOnUiThread(
                    Sub()
                        Dim mainForm As Main = PinPointForms.Forms.Main
                        Dim events As EventsList = PinPointForms.Forms.EventsList
                        ' The status-bar indicator, hidden until an event comes, as MapControl1_Load makes it.
                        Dim label As New ToolStripStatusLabel() With {.Visible = False}
                        GetType(Main).GetField("_eventsStatusLabel", Flags).SetValue(mainForm, label)
                        GetType(Main).GetField("_eventsStatusSeparator", Flags).SetValue(mainForm, New ToolStripStatusLabel() With {.Visible = False})

                        EventsList.Write("Network TNC connection lost. Reconnecting automatically...", EventSeverity.Warning)
                        EventsList.Write("Network TNC reconnected successfully.", EventSeverity.Info)
                        Assert.Equal("2 Events", label.Text)
                        Assert.Equal(Color.OrangeRed, label.ForeColor)
                        Assert.True(label.Available)

                        Run(mainForm, "EventsStatusLabel_Click", Nothing, EventArgs.Empty)
                        Assert.True(events.Visible)
                        Assert.Equal("Network TNC reconnected successfully.", events.EventsListView.Items(0).SubItems(2).Text)
                        Assert.False(label.Available)
                        events.Dispose()
                        mainForm.Dispose()
                    End Sub)
            Finally
                uiThreadField.SetValue(Nothing, saved(0))
                uiContextField.SetValue(Nothing, saved(1))
            End Try
        End Sub

        ' View > Save Current Window Sizes / Positions keeps where the windows are; the restore a start
        ' runs (resetWindows) brings them back, and View > Reset puts the defaults back.
        <Fact>
        Public Sub SavedWindowPlacesComeBackAndResetRestoresTheDefaults()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim savedSettings As Dictionary(Of String, Object) = AllSettings()
            Dim windows As Form() = {PinPointForms.Forms.LastHeard, PinPointForms.Forms.CommMonitor, PinPointForms.Forms.GPSData, PinPointForms.Forms.MessagingForm}
            Dim wasVisible As Boolean() = windows.Select(Function(window) window.Visible).ToArray()
            Dim monitor As CommMonitor = PinPointForms.Forms.CommMonitor
            Dim mainForm As New Main()
            Try
                mainForm.Location = New Point(20, 10)
                mainForm.Size = New Size(900, 600)
                monitor.Location = New Point(60, 40)
                monitor.Size = New Size(400, 250)
                mainForm.SaveCurrentWindowSizesPositionsToolStripMenuItem.PerformClick()
                mainForm.Location = New Point(200, 200)
                monitor.Location = New Point(300, 300)
                monitor.Size = New Size(500, 300)

                Run(mainForm, "resetWindows", False)
                Assert.Equal(New Point(20, 10), mainForm.Location)
                Assert.Equal(New Size(900, 600), mainForm.Size)
                Assert.Equal(New Point(60, 40), monitor.Location)
                Assert.Equal(New Size(400, 250), monitor.Size)

                mainForm.ResetWindowSizesPositionsToolStripMenuItem.PerformClick()
                Assert.Equal(settings.mainDefaultWindowLocation, mainForm.Location)
                Assert.Equal(settings.mainDefaultWindowSize, mainForm.Size)
                Assert.Equal(settings.commmonitorDefaultWindowLocation, monitor.Location)
                Assert.Equal(settings.commmonitorDefaultWindowSize, monitor.Size)
                Assert.True(monitor.Visible)
                Assert.Equal(settings.commmonitorDefaultWindowLocation, settings.commmonitorWindowLocation)
            Finally
                For i As Integer = 0 To windows.Length - 1
                    windows(i).Visible = wasVisible(i)
                Next
                RestoreSettings(savedSettings)
                mainForm.Dispose()
            End Try
        End Sub

        ' View > Credits, Copyrights and License shows the program's version.
        <Fact>
        Public Sub AboutShowsTheProgramVersion()
            Dim mainForm As New Main()
            Dim shown As String = Nothing
            Try
                Using answer As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler answer.Tick,
                        Sub()
                            Dim notice As About = Application.OpenForms.OfType(Of About)().FirstOrDefault(Function(form) form.Visible)
                            If notice Is Nothing Then Return
                            answer.Stop()
                            shown = notice.NoticeTextBox.Text
                            notice.Close()
                        End Sub
                    answer.Start()
                    mainForm.AboutCreditsToolStripMenuItem.PerformClick()
                End Using

                Assert.Contains("PinPoint APRS, version " & GetType(Main).Assembly.GetName().Version.ToString(), shown)
            Finally
                mainForm.Dispose()
            End Try
        End Sub

        ' The update address answers with one build number (fixed https host, so its reply is handed to
        ' ShowUpdateCheckResult as the update timer does): a newer one shows "New Version Available!"; a reply
        ' that is no number is logged and leaves the label.
        <Fact>
        Public Sub NewerBuildShowsNewVersionAvailableAndABadReplyIsOnlyLogged()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Boolean() = {settings.debugOn, settings.logEnabled}
            Dim mainForm As New Main()
            Try
                settings.debugOn = True
                settings.logEnabled = True
                Run(mainForm, "ShowUpdateCheckResult", (CLng(Main.BUILD) + 1).ToString())
                Assert.Equal("New Version Available!", mainForm.UpdateStatusLabel.Text)
                Assert.True(mainForm.UpdateStatusLabel.IsLink)

                Run(mainForm, "ShowUpdateCheckResult", "<html>502 Bad Gateway</html>")
                Assert.Equal("New Version Available!", mainForm.UpdateStatusLabel.Text)
                Assert.Contains("Update check: unexpected latest.txt content: <html>502 Bad Gateway</html>", ReadDebugLog())
            Finally
                settings.debugOn = saved(0)
                settings.logEnabled = saved(1)
                mainForm.Dispose()
            End Try
        End Sub

        ' Tools > Mute Sounds turns _mute, its tick and the soundMute setting on, and off again.
        ' play() plays only while _mute is False; under Mono its PlaySound (winmm.dll) can neither play nor
        ' be seen, so the test checks the flag play() reads rather than a sound.
        <Fact>
        Public Sub MuteMenuTogglesTheMuteThatPlayHonours()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Boolean() = {Main._mute, settings.soundMute}
            Dim mainForm As New Main()
            Try
                Main._mute = False
                mainForm.MuteToolStripMenuItem.PerformClick()
                Assert.True(Main._mute)
                Assert.True(mainForm.MuteToolStripMenuItem.Checked)
                Assert.True(settings.soundMute)

                mainForm.MuteToolStripMenuItem.PerformClick()
                Assert.False(Main._mute)
                Assert.False(mainForm.MuteToolStripMenuItem.Checked)
                Assert.False(settings.soundMute)
            Finally
                Main._mute = saved(0)
                settings.soundMute = saved(1)
                mainForm.Dispose()
            End Try
        End Sub

        ' With debugOn, the start's initLogfile writes the debug log with its banner.
        <Fact>
        Public Sub DebugOnWritesTheLogFileWithItsBanner()
            Dim settings As PinPointSettings = PinPointSettings.Default
            Dim saved As Boolean() = {settings.debugOn, settings.logEnabled}
            Dim mainForm As New Main()
            Try
                settings.debugOn = True
                settings.logEnabled = True
                System.IO.File.Delete(DebugLogPath())

                Run(mainForm, "initLogfile")

                Dim log As String = ReadDebugLog()
                Assert.Contains("PinPoint starting...", log)
                Assert.Contains("PinPoint version:       " & GetType(Main).Assembly.GetName().Version.ToString() & " Build: " & Main.BUILD, log)
                Assert.Contains("Call sign:              " & settings.aprsMyCallsign, log)
                Assert.Contains("Computer name:          " & Environment.MachineName, log)
                Assert.Contains("COM ports available", log.Replace("No COM ports available", "COM ports available"))
            Finally
                settings.debugOn = saved(0)
                settings.logEnabled = saved(1)
                mainForm.Dispose()
            End Try
        End Sub

    End Class
End Namespace
