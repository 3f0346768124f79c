Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Web
Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "Declarations"

    ''' <summary>
    ''' Win32 PlaySound flag saying the sound argument is a file name; play also ORs it with &amp;H1
    ''' (SND_ASYNC) when not playing synchronously.
    ''' </summary>
    Private Const SND_FILENAME As Integer = &H20000

#End Region
    ''' <summary>
    ''' Keeps one entry per callsign under the "ERR" root, always moved to the top, with the last
    ''' packet, reason and time as children.
    ''' </summary>
    Private Sub updatePacketError(Callsign As String, Text As String, Reason As String)
        Dim Station As New TreeNode
        Dim stationPacket As New TreeNode
        Dim previousState As Boolean
        Dim nodeName As String = "ERR:" & Callsign
        Dim ErrorsRoot As TreeNode = _treeParents("ERR")
        Dim existingNode As TreeNode = Nothing

        ' BeginUpdate stops the tree from redrawing for each remove and add; the Finally block
        ' makes sure EndUpdate always runs, even if a step throws.
        LastHeard.TreeView1.BeginUpdate()
        Try
            ' A repeat error from the same callsign replaces the old entry but keeps whether the
            ' user had it expanded, so the view does not collapse on every new error.
            If _treeNodeCache.TryGetValue(nodeName, existingNode) Then
                previousState = existingNode.IsExpanded
                _treeNodeCache.Remove(nodeName)
                existingNode.Remove()
            Else
                previousState = False
                ' The count only grows for a callsign not seen before and is worked out before the
                ' insert; with 4 stations listed, a new callsign gives "Packet errors (5)", while
                ' a repeat keeps the old text.
                ErrorsRoot.Text = "Packet errors (" & (ErrorsRoot.Nodes.Count + 1).ToString & ")"
            End If

            Station.Name = nodeName
            Station.Text = Callsign
            Station.ImageKey = My.Settings.defaultNodeSymbol
            Station.SelectedImageKey = My.Settings.defaultNodeSymbol

            ' Inserting at index 0 keeps the most recent error at the top of the list.
            ErrorsRoot.Nodes.Insert(0, Station)
            ' The cache must point at the new node because the old one was removed from the tree.
            _treeNodeCache(nodeName) = Station

            Station.Nodes.Add("Pkt", "Packet: " & Text, My.Settings.defaultNodeSymbol)
            Station.Nodes.Add("Err", "Error: " & Reason, My.Settings.defaultNodeSymbol)
            Station.Nodes.Add("Tim", "Timestamp: " & Date.Now, My.Settings.defaultNodeSymbol)

            If previousState Then
                Station.Expand()
            End If

        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try

    End Sub
    ''' <summary>
    ''' Replays a recorded log line by line through processSerialDataWorker, as if the lines had
    ''' come from a TNC, with a fixed delay between lines.
    ''' </summary>
    Private Sub LoadSimulationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadSimulationToolStripMenuItem.Click
        Dim filename As String
        Dim muteStatus As Boolean
        Dim lines As Integer
        Dim textIn As StreamReader
        Dim LoadSimulationForm As New loadSimulation
        Dim theLine As String = ""
        Dim runSimulation As Boolean
        Dim count As Integer

        count = 0

        _stopSimulation = False
        ' A live TNC or APRS-IS feed would mix real packets with replayed ones, so a run is
        ' refused while either is connected.
        If IsAnyTncActive Or _APRSISConnected = True Then
            MsgBox("Disconnect the TNC and/or APRS-IS before running a simulation", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal, "TNC connected")
            Exit Sub
        End If

        Try
            If LoadSimulationForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                filename = LoadSimulationForm.SimulationFilename
                Dim fileRef As FileInfo = New FileInfo(filename)

                ' The user's mute setting is saved here and restored after the run, so the
                ' dialog's mute choice only lasts for the simulation.
                muteStatus = _mute
                lines = LoadSimulationForm.SimulationLines
                _mute = LoadSimulationForm.SimulationMute
                runSimulation = True

                If fileRef.Exists Then
                    textIn = File.OpenText(filename)
                    stopSimulation.Show()
                    stopSimulation.Location = New System.Drawing.Point(Me.DesktopLocation.X + 80, Me.DesktopLocation.Y + 80)

                    ' Stops at end of file or once runSimulation is cleared; the flag is only
                    ' tested at the top, so the line that cleared it is still processed.
                    Do While textIn.Peek() <> -1 And runSimulation
                        theLine = textIn.ReadLine()
                        count = count + 1

                        If Not lines = -1 And lines = count Then
                            runSimulation = False
                        End If

                        If _stopSimulation Then
                            runSimulation = False
                        End If

                        If theLine.Length > 0 Then
                            ' Lines starting with "#" are comments in the log and are skipped
                            ' without the delay.
                            If Not theLine(0) = "#" Then
                                stopSimulation.LineCounterTextBox.Text = count.ToString
                                processSerialDataWorker(theLine)
                                ' Sleep blocks the UI thread, so DoEvents is called afterwards to
                                ' process pending window messages, such as clicks on the stop
                                ' window, between lines.
                                System.Threading.Thread.Sleep(My.Settings.SimulationDelaymsec)
                                Application.DoEvents()
                            End If
                        End If

                    Loop
                    stopSimulation.Hide()
                    textIn.Close()
                    MsgBox("The Simulation has ended", MsgBoxStyle.Information, "Done")
                Else
                    MsgBox("Simulation file does not exist: " & filename, MsgBoxStyle.Critical, "File not found")
                End If
                _mute = muteStatus
            End If
        Catch ex As Exception
            Log("!!Error in loadSimulationToolStripMenuItem_Click: " & ex.Message & ". Line= " & theLine)

        End Try
    End Sub
    ''' <summary>
    ''' Fills symbolList with 24x24 icons for every printable character in each of the three symbol
    ''' tables "/", "\" and "|".
    ''' </summary>
    Private Function loadSymbols() As Boolean
        Dim i As Integer
        Dim symbolTable As String

        Dim symbolSet As String = "/\|"
        Dim index As String

        symbolList.ImageSize = New Size(24, 24)
        Try
            symbolList.TransparentColor = My.Settings.symbolTransparentColor

            For x As Integer = 1 To Len(symbolSet)
                symbolTable = symbolSet.Substring(x - 1, 1)
                For i = 33 To 127
                    ' The key is the table's character code followed by the symbol's, both as
                    ' two-digit hex; "/" (0x2F) with "!" (33) gives "2F21". That makes 95 icons
                    ' per table and 285 in all.
                    index = Asc(symbolTable).ToString("X2") & i.ToString("X2")
                    symbolList.Images.Add(index, getIcon(symbolTable, Chr(i), 90))
                Next
            Next

            ' True tells the caller every icon was added; on any failure the error is logged, the
            ' user is shown a message, and False is returned.
            Return True

        Catch ex As Exception
            Log("!!Error in loadCustomSymbols: " & ex.Message)
            MsgBox("Could not load symbols." & vbCrLf & "Error: " & ex.Message, MsgBoxStyle.Critical, "Error while loading symbols")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the position, size and visibility of each tool window into My.Settings and persists
    ''' them all with one Save at the end.
    ''' </summary>
    Private Sub saveWindows()
        Dim ansrvrGroupsVisible As Boolean

        Try

            My.Settings.mainWindowLocation = Me.Location
            My.Settings.mainWindowSize = Me.Size

            My.Settings.lastheardWindowLocation = LastHeard.Location
            My.Settings.lastheardWindowSize = LastHeard.Size
            My.Settings.lastheardWindowVisible = LastHeard.Visible

            My.Settings.commmonitorWindowLocation = CommMonitor.Location
            My.Settings.commmonitorWindowSize = CommMonitor.Size
            My.Settings.commmonitorWindowVisible = CommMonitor.Visible

            My.Settings.gpsdataWindowLocation = GPSData.Location
            My.Settings.gpsdataWindowSize = GPSData.Size
            My.Settings.gpsdataWindowVisible = GPSData.Visible

            My.Settings.messagingWindowLocation = MessagingForm.Location
            My.Settings.messagingWindowSize = MessagingForm.Size
            My.Settings.messagingWindowVisible = MessagingForm.Visible
            ' MessagingForm and EventsList only save their own layout once their window handle has
            ' been created.
            If MessagingForm.IsHandleCreated Then MessagingForm.SaveLayoutSettings()

            If EventsList.IsHandleCreated Then EventsList.SaveWindowPlacement()
            ' Optional forms only save their placement if they were opened and not yet disposed.
            If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then _warningListForm.SaveWindowPlacement()
            If _authorMessagesForm IsNot Nothing AndAlso Not _authorMessagesForm.IsDisposed Then _authorMessagesForm.SaveWindowPlacement()
            If _packetFilterForm IsNot Nothing AndAlso Not _packetFilterForm.IsDisposed Then _packetFilterForm.SaveWindowPlacement()
            If _adsbList IsNot Nothing AndAlso Not _adsbList.IsDisposed Then _adsbList.SaveWindowPlacement()
            ' remember whether the ANSRVR groups window is open so it can be restored on next launch
            ansrvrGroupsVisible = _ansrvrGroupsForm IsNot Nothing AndAlso Not _ansrvrGroupsForm.IsDisposed AndAlso _ansrvrGroupsForm.Visible
            If ansrvrGroupsVisible Then _ansrvrGroupsForm.SaveWindowPlacement()
            My.Settings.ansrvrGroupsWindowVisible = ansrvrGroupsVisible

            ' Called before the single Save so the dashboard's placement is persisted with
            ' everything else.
            SaveWeatherDashboardPlacement()

            My.Settings.Save()

        Catch ex As Exception
            ' If a step throws, the values set before it stay in memory but this call does not
            ' save them.
            Log("!!Error in saveWindows: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Only the map zoom is stored; it is saved at once and not as part of saveWindows.
    ''' </summary>
    Private Sub saveMapPosition()
        My.Settings.mapDefaultZoom = MapControl1.Zoom
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Restores each window from My.Settings; with resetOriginal, or when a saved window would be
    ''' off screen, it writes the default placement back, forces the window visible and saves.
    ''' </summary>
    Private Sub resetWindows(Optional resetOriginal As Boolean = False)

        Try
            ' Put the current version into the title bar
            Dim myVersion As Version
            Dim versionDate As Date

            'Find out this application's version number
            myVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version()
            versionDate = New Date(2000, 1, 1)
            versionDate.AddDays(myVersion.Build)
            versionDate.AddSeconds(myVersion.Revision * 2)

            Me.Text = "PinPoint APRS v" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Substring(0, 3) & " build 261206"

            Me.Location = My.Settings.mainWindowLocation
            Me.Size = My.Settings.mainWindowSize

            ' The saved placement is applied first and then tested, so a window saved on a monitor
            ' that is no longer attached falls back to its default position.
            If resetOriginal Or IsOnScreen(Me) = False Then
                My.Settings.mainWindowLocation = My.Settings.mainDefaultWindowLocation
                My.Settings.mainWindowSize = My.Settings.mainDefaultWindowSize
                My.Settings.Save()
                Me.Location = My.Settings.mainWindowLocation
                Me.Size = My.Settings.mainWindowSize
            End If
            Me.Invalidate()

            LastHeard.Visible = My.Settings.lastheardWindowVisible
            LastHeard.Location = My.Settings.lastheardWindowLocation
            LastHeard.Size = My.Settings.lastheardWindowSize

            If Not IsOnScreen(LastHeard) Or resetOriginal Then
                My.Settings.lastheardWindowLocation = My.Settings.lastheardDefaultWindowLocation
                My.Settings.lastheardWindowSize = My.Settings.lastheardDefaultWindowSize
                My.Settings.lastheardWindowVisible = True
                My.Settings.Save()
                LastHeard.Visible = True
                LastHeard.Location = My.Settings.lastheardWindowLocation
                LastHeard.Size = My.Settings.lastheardWindowSize
            End If

            LastHeard.Invalidate()
            ' The View menu tick mirrors visibility after any reset, so it matches the window
            ' actually shown.
            Me.LastheardWindowToolStripMenuItem.Checked = LastHeard.Visible

            CommMonitor.Visible = My.Settings.commmonitorWindowVisible
            CommMonitor.Location = My.Settings.commmonitorWindowLocation
            CommMonitor.Size = My.Settings.commmonitorWindowSize

            If Not IsOnScreen(CommMonitor) Or resetOriginal Then
                My.Settings.commmonitorWindowLocation = My.Settings.commmonitorDefaultWindowLocation
                My.Settings.commmonitorWindowSize = My.Settings.commmonitorDefaultWindowSize
                My.Settings.commmonitorWindowVisible = True
                My.Settings.Save()
                CommMonitor.Visible = True
                CommMonitor.Location = My.Settings.commmonitorWindowLocation
                CommMonitor.Size = My.Settings.commmonitorWindowSize

            End If

            CommMonitor.Invalidate()

            Me.CommMonitorWindowToolStripMenuItem.Checked = CommMonitor.Visible

            GPSData.Visible = My.Settings.gpsdataWindowVisible
            GPSData.Location = My.Settings.gpsdataWindowLocation
            GPSData.Size = My.Settings.gpsdataWindowSize
            Log("GPS Window size: " & GPSData.Size.Width.ToString & " x " & GPSData.Size.Height.ToString)

            If Not IsOnScreen(GPSData) Or resetOriginal Then
                My.Settings.gpsdataWindowLocation = My.Settings.gpsdataDefaultWindowLocation
                My.Settings.gpsdataWindowSize = My.Settings.gpsdataWindowDefaultSize
                My.Settings.gpsdataWindowVisible = True
                My.Settings.Save()
                GPSData.Visible = True
                GPSData.Location = My.Settings.gpsdataWindowLocation
                GPSData.Size = My.Settings.gpsdataWindowSize
            End If

            GPSData.Invalidate()
            Me.GPSWindowToolStripMenuItem.Checked = GPSData.Visible ' update the main menu

            ' The messaging form is only opened when it was visible last time, but the on-screen
            ' check below still runs and can force it open with default placement.
            If My.Settings.messagingWindowVisible Then
                OpenMessagingForm()
            End If

            If Not IsOnScreen(MessagingForm) Or resetOriginal Then
                My.Settings.messagingWindowLocation = My.Settings.messagingDefaultWindowLocation
                My.Settings.messagingWindowSize = My.Settings.messagingDefaultWindowSize
                My.Settings.messagingWindowVisible = True
                My.Settings.Save()
                MessagingForm.Visible = True
                MessagingForm.Location = My.Settings.messagingWindowLocation
                MessagingForm.Size = My.Settings.messagingWindowSize
            End If
            MessagingForm.Invalidate()

            ' restore the ANSRVR groups window if it was open when last closed, too
            If Not resetOriginal AndAlso My.Settings.ansrvrGroupsWindowVisible AndAlso AnsrvrService.IsEnabled Then
                OpenAnsrvrGroupsForm("", False)
            End If

            ' reset the weather dashboard placement too
            If resetOriginal Then
                ResetWeatherDashboardPlacement()
            End If

        Catch ex As Exception
            Log("!!Error in resetWindows: " & ex.Message)
        End Try

        ' Runs after the Try block, so the message is logged even when an error was caught.
        Log("resetWindows: Reset all windows")
    End Sub
    ''' <summary>
    ''' With Sync False the sound plays asynchronously (SND_ASYNC with SND_FILENAME) and the call
    ''' returns at once; with Sync True it blocks until playback ends. Nothing plays while _mute is
    ''' set.
    ''' </summary>
    Public Sub play(SoundFile As String, Optional Sync As Boolean = False)
        If _mute = False Then
            Try
                If Sync = False Then
                    PlaySound(SoundFile, 0, &H1 Or &H20000)
                Else
                    PlaySound(SoundFile, 0, SND_FILENAME)
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub

    ' -------------------------- Position-beacon scheduling (TNC 1/2 and APRS-IS) ------------------------
    Private Sub CreateBeaconSchedules()
        ' Only builds the schedules once; calling again while they exist does nothing, and
        ' DisposeBeaconSchedules must run first to rebuild them.
        If _beaconSchedules Is Nothing Then
            _beaconSchedules = {
                New BeaconSchedule(BeaconDestination.Tnc1),
                New BeaconSchedule(BeaconDestination.Tnc2),
                New BeaconSchedule(BeaconDestination.AprsIs)}
            For Each schedule As BeaconSchedule In _beaconSchedules
                AddHandler schedule.BeaconDue, AddressOf BeaconSchedule_BeaconDue
            Next
            ' Must come after the array is assigned, because LoadBeaconScheduleSettings loops over
            ' _beaconSchedules and would fail on Nothing.
            LoadBeaconScheduleSettings()
        End If
    End Sub

    Private Sub DisposeBeaconSchedules()
        If _beaconSchedules IsNot Nothing Then
            For Each schedule As BeaconSchedule In _beaconSchedules
                ' The handler is detached before Dispose so a disposed schedule cannot still call
                ' back into the form.
                RemoveHandler schedule.BeaconDue, AddressOf BeaconSchedule_BeaconDue
                schedule.Dispose()
            Next
            ' Setting the array to Nothing makes the timer handler, SendSmartBeaconsIfDue and
            ' RefreshBeaconSchedules return early, and allows CreateBeaconSchedules to rebuild.
            _beaconSchedules = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only copies settings onto each schedule; starting and stopping is left to
    ''' RefreshBeaconSchedules.
    ''' </summary>
    Private Sub LoadBeaconScheduleSettings()
        For Each schedule As BeaconSchedule In _beaconSchedules
            If schedule.Destination = BeaconDestination.AprsIs Then
                schedule.IsEnabled = TncSettings.AprsIsBeaconEnabled
                schedule.IntervalSeconds = TncSettings.AprsIsBeaconIntervalSeconds
                schedule.DistanceThresholdMiles = TncSettings.AprsIsBeaconDistanceMiles
                schedule.HeadingChangeThresholdDegrees = TncSettings.AprsIsBeaconHeadingChangeDegrees
            Else
                Dim tnc As TncSettings = TncSettings.Load(schedule.Destination)
                ' A TNC schedule is enabled only if the TNC is in use, beaconing is ticked, and
                ' GetTransmitUnavailableReason returns an empty string for the station callsign.
                schedule.IsEnabled = tnc.IsInUse AndAlso tnc.BeaconEnabled AndAlso tnc.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign) = String.Empty
                schedule.IntervalSeconds = tnc.BeaconIntervalSeconds
                schedule.DistanceThresholdMiles = tnc.BeaconDistanceMiles
                schedule.HeadingChangeThresholdDegrees = tnc.BeaconHeadingChangeDegrees
            End If
        Next
    End Sub

    ''' <summary>Re-reads the per-destination beacon settings (intervals and "beacon enabled" flags).
    ''' A destination whose interval changed is restarted and seeded with the current position.</summary>
    Public Sub RefreshBeaconSchedules()
        If _beaconSchedules Is Nothing Then Return
        ' The intervals are snapshotted before reloading so each schedule can be compared with its
        ' old value by index, which depends on the fixed order of _beaconSchedules.
        Dim previousIntervals As Integer() =
            (From schedule As BeaconSchedule In _beaconSchedules Select schedule.IntervalSeconds).ToArray
        LoadBeaconScheduleSettings()
        UpdateBeaconStatusLabel()
        ' While beaconing is paused the new settings are stored and the label updated, but no
        ' schedule is started or stopped.
        If _beaconingEnabled Then
            For i As Integer = 0 To _beaconSchedules.Length - 1
                Dim schedule As BeaconSchedule = _beaconSchedules(i)
                If Not schedule.IsEnabled Then
                    schedule.Stop()
                ElseIf Not schedule.IsRunning OrElse schedule.IntervalSeconds <> previousIntervals(i) Then
                    schedule.Start()
                    ' Seeding comes after Start and uses the shared own position and heading.
                    schedule.SeedLastPositionIfUnset(_myLatitude, _myLongitude, _myHeading)
                End If
            Next
            Log("RefreshBeaconSchedules: " & DescribeBeaconSchedules())
        End If
    End Sub

    ''' <summary>
    ''' Returns the TNCs that would transmit Mic-E Emergency; the list is always empty while
    ''' beaconing is paused, even if such a TNC is configured.
    ''' </summary>
    Private Function GetEmergencyBeaconTncs() As List(Of TncSettings)
        Dim emergencyTncs As New List(Of TncSettings)
        If Not _beaconingEnabled Then Return emergencyTncs

        ' Only TNCs 1 and 2 are checked; APRS-IS beacons are never reported here.
        For tncIndex As Integer = 1 To 2
            Dim tnc As TncSettings = TncSettings.Load(tncIndex)
            If tnc.IsInUse AndAlso tnc.BeaconEnabled AndAlso tnc.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign) = String.Empty Then
                Dim usesCustomComment As Boolean = False
                ' usesCustomComment is filled in by GetBeaconFormat but not used; only the Mic-E
                ' format with Emergency status counts.
                If tnc.GetBeaconFormat(usesCustomComment) = BeaconPositionFormat.MicE AndAlso tnc.MicEStatusSetting = MicEStatus.Emergency Then
                    emergencyTncs.Add(tnc)
                End If
            End If
        Next
        Return emergencyTncs
    End Function

    ''' <summary>
    ''' Chooses one of four label states: an emergency warning overrides everything, then On,
    ''' Paused, or Off.
    ''' </summary>
    Friend Sub UpdateBeaconStatusLabel()
        Try
            Dim emergencyTncs As List(Of TncSettings) = GetEmergencyBeaconTncs()
            If emergencyTncs.Count > 0 Then
                BeaconStatusLabel.Text = "Beaconing: EMERGENCY"
                BeaconStatusLabel.ForeColor = Color.Red
                ' Returning early keeps the red emergency text from being overwritten by the
                ' normal states below.
                Return
            End If

            BeaconStatusLabel.ForeColor = SystemColors.ControlText
            ' Active destinations are those enabled in settings, not necessarily running; the
            ' array is empty when the schedules do not exist.
            Dim activeDestinations() As String =
                If(_beaconSchedules IsNot Nothing,
                    (From schedule As BeaconSchedule In _beaconSchedules Where schedule.IsEnabled Select BeaconDestinationName(schedule.Destination)).ToArray,
                    New String() {})
            If _beaconingEnabled AndAlso activeDestinations.Length > 0 Then
                ' For example, beaconing on with only APRS-IS enabled shows "Beacon: On
                ' (APRS-IS)", and the tooltip lists the running schedules with their intervals.
                BeaconStatusLabel.Text = "Beacon: On (" & String.Join(", ", activeDestinations) & ")"
                BeaconStatusLabel.ToolTipText = "Position beaconing: " & DescribeBeaconSchedules(True) & " - click to pause"
            ElseIf activeDestinations.Length > 0 Then
                BeaconStatusLabel.Text = "Beacon: Paused (" & String.Join(", ", activeDestinations) & ")"
                BeaconStatusLabel.ToolTipText = "Position beaconing is paused - click to resume"
            Else
                BeaconStatusLabel.Text = "Beacon: Off"
                BeaconStatusLabel.ToolTipText = "No position beacons are switched on. Tick ""Send position beacons"" on the TNC 1, TNC 2 or APRS-IS tab in Options."
            End If
        Catch ex As Exception
            Log("!!UpdateBeaconStatusLabel: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one warning per TNC found by GetEmergencyBeaconTncs, so it reports nothing while
    ''' beaconing is paused.
    ''' </summary>
    Private Sub WarnAboutSavedEmergencyBeacons()
        For Each tnc As TncSettings In GetEmergencyBeaconTncs()
            EventsList.Write(tnc.ShortNameWithLabel & " is set to beacon with the Mic-E status Emergency, which alerts other stations and websites. " &
                "If this isn't a real emergency, change the Mic-E status in Options > " & tnc.ShortName & ".", EventSeverity.Warning)
        Next
    End Sub

    Private Shared Function BeaconDestinationName(ByVal destination As BeaconDestination) As String
        ' APRS-IS has a fixed name; the two TNC destinations are named from their enum's integer
        ' value, formatted with the invariant culture.
        Return If(destination = BeaconDestination.AprsIs, "APRS-IS", "TNC " & CInt(destination).ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Lists only running schedules; _beaconSchedules must not be Nothing here. With none running
    ''' it returns "no destination enabled".
    ''' </summary>
    Private Function DescribeBeaconSchedules(Optional ByVal isReadable As Boolean = False) As String
        ' For example, APRS-IS running every 600 seconds gives "APRS-IS every 10 min".
        Dim runningSchedules() As String = (From schedule As BeaconSchedule In _beaconSchedules
                                            Where schedule.IsRunning
                                            Select $"{BeaconDestinationName(schedule.Destination)} every {FormatBeaconInterval(schedule.IntervalSeconds)}").ToArray
        Return If(runningSchedules.Length = 0, "no destination enabled", String.Join(", ", runningSchedules))
    End Function

    ''' <summary>
    ''' Negative input is clamped to 0. 3725 seconds gives "1 h 2 min 5 s", 3600 gives "1 h", and 0
    ''' gives "0 s", because seconds are added whenever no other part was.
    ''' </summary>
    Private Shared Function FormatBeaconInterval(ByVal totalSeconds As Integer) As String
        Dim value As Integer = Math.Max(0, totalSeconds)
        Dim hours As Integer = value \ 3600
        Dim minutes As Integer = (value Mod 3600) \ 60
        Dim seconds As Integer = value Mod 60
        Dim parts As New List(Of String)
        If hours > 0 Then parts.Add(hours & " h")
        If minutes > 0 Then parts.Add(minutes & " min")
        If seconds > 0 OrElse parts.Count = 0 Then parts.Add(seconds & " s")
        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Adds running schedules that would fire within 10 seconds anyway, so several destinations go
    ''' out in one send instead of several close together.
    ''' </summary>
    Private Function WithSchedulesDueSoon(ByVal dueSchedules As IEnumerable(Of BeaconSchedule)) As List(Of BeaconSchedule)
        ' The input is copied, so the caller's collection is not changed.
        Dim result As New List(Of BeaconSchedule)(dueSchedules)
        For Each schedule As BeaconSchedule In _beaconSchedules
            ' a running schedule due within the next 10 s rides along
            If Not result.Contains(schedule) AndAlso schedule.IsRunning AndAlso schedule.SecondsUntilDue <= 10 Then
                result.Add(schedule)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Timer callback for one schedule; it is ignored when the sender is not a schedule, the
    ''' schedules were disposed, or beaconing is paused.
    ''' </summary>
    Private Sub BeaconSchedule_BeaconDue(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim schedule As BeaconSchedule = TryCast(sender, BeaconSchedule)
            If schedule Is Nothing OrElse _beaconSchedules Is Nothing OrElse Not _beaconingEnabled Then Return
            Log($"sendPositionBeacon: Timer fired for {BeaconDestinationName(schedule.Destination)}")
            ' running schedules due within the next 10 s ride along
            SendPositionBeaconTo(WithSchedulesDueSoon({schedule}), True)
        Catch ex As Exception
            ' Exceptions are logged here so they do not escape from the schedule's event.
            Log("!!Error in BeaconSchedule_BeaconDue: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Movement-based path: each running schedule tests the current shared position and heading
    ''' against its own thresholds, and all schedules that are due share one send.
    ''' </summary>
    Private Sub SendSmartBeaconsIfDue()
        If _beaconSchedules Is Nothing Then Return
        Dim dueSchedules As List(Of BeaconSchedule) =
            (From schedule As BeaconSchedule In _beaconSchedules
             Where schedule.IsRunning AndAlso schedule.IsDueForPosition(_myLatitude, _myLongitude, _myHeading)).ToList
        If dueSchedules.Count > 0 Then
            ' due schedules are sent together with any running schedules due within the next 10 s
            SendPositionBeaconTo(WithSchedulesDueSoon(dueSchedules), True)
        End If
    End Sub
End Class
