' Manages several parts of the main window: the packet-error branch of the last-heard tree, replay
' of a simulation file, the position-symbol image list, saving and restoring window placement,
' sound playback and the three position-beacon schedules. Simulated lines go through the same
' processSerialDataWorker path as live serial data, so the simulation is refused while a TNC or
' APRS-IS is connected. The beacon schedules live in _beaconSchedules in the fixed order TNC 1,
' TNC 2, APRS-IS. CreateBeaconSchedules must run before the refresh, status and send methods do
' anything useful, because each of them returns early or finds no schedules while the array is
' Nothing. Every beacon trigger (a timer firing, movement or a manual request) ends in
' SendPositionBeaconTo.
Imports System.Text
Imports System.Reflection
Imports System.IO
Imports GMap.NET.MapProviders
Imports GMap.NET

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'For generating windows sounds

    Private Sub updatePacketError(ByVal Callsign As String, ByVal Text As String, ByVal Reason As String)

        ' Each callsign gets a single child node under the "ERR" parent, found through
        ' _treeNodeCache. A repeat error from the same callsign replaces the old node and moves it
        ' to the top instead of adding a second entry.
        Dim node As TreeNode = New TreeNode
        Dim parent As TreeNode
        Dim parentNodeKey As String = "ERR"
        Dim childNodeKey As String = "ERR:" + Callsign
        Dim childNode As New TreeNode
        Dim wasExpanded As Boolean

        ' Looks up the "ERR" parent directly, so that branch must already be registered in
        ' _treeParents before any packet error is reported.
        parent = _treeParents(parentNodeKey)

        Dim cachedNode As TreeNode = Nothing

        ' BeginUpdate stops the tree from repainting while nodes are removed and re-added. The
        ' Finally block makes sure EndUpdate still runs if a step throws, so the tree is never
        ' left frozen.
        LastHeard.TreeView1.BeginUpdate()

        Try
            If _treeNodeCache.TryGetValue(childNodeKey, cachedNode) Then

                ' Keeps the old node's expanded state so that replacing it does not collapse a
                ' branch the user had opened.
                wasExpanded = cachedNode.IsExpanded
                _treeNodeCache.Remove(childNodeKey)
                cachedNode.Remove()
            Else
                wasExpanded = False
                ' The count in the label only goes up for a callsign that is not yet listed. It is
                ' computed before the insert, so Count + 1 already includes the new node. With 3
                ' callsigns listed, a fourth gives "Packet errors (4)", and a repeat from any of
                ' the 3 leaves the label unchanged.
                parent.Text = "Packet errors (" & (parent.Nodes.Count + 1).ToString & ")"
            End If

            node.Name = childNodeKey
            node.Text = Callsign
            node.ImageKey = My.Settings.defaultNodeSymbol
            node.SelectedImageKey = My.Settings.defaultNodeSymbol

            ' Inserting at index 0 keeps the most recent error at the top of the branch.
            parent.Nodes.Insert(0, node)
            _treeNodeCache(childNodeKey) = node

            node.Nodes.Add("Pkt", "Packet: " & Text, My.Settings.defaultNodeSymbol)
            node.Nodes.Add("Err", "Error: " & Reason, My.Settings.defaultNodeSymbol)
            node.Nodes.Add("Tim", "Timestamp: " & DateTime.Now, My.Settings.defaultNodeSymbol)

            If wasExpanded Then
                node.Expand()
            End If
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
    End Sub

    Private Sub LoadSimulationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadSimulationToolStripMenuItem.Click

        Dim lcSimFile As String
        ' Starts with the current mute state so that the Catch block can still restore it
        ' correctly if an error happens before the dialog values are read.
        Dim lcSavedMute As Boolean = _mute
        Dim lcSavedLines As Integer
        Dim simFile As StreamReader = Nothing
        Dim simLine As String = ""
        Dim lcContinue As Boolean
        Dim simLineCounter As Integer = 0

        Dim oLoadSimulationBox As New loadSimulation

        _stopSimulation = False

        ' Simulated lines go into the same processing path as live data, so a connected TNC or
        ' APRS-IS feed would mix real traffic with the replay.
        If IsAnyTncActive Or _APRSISConnected Then
            MsgBox("Disconnect the TNC and/or APRS-IS before running a simulation", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal, "TNC connected")
            Return
        End If

        Try

            If oLoadSimulationBox.ShowDialog = DialogResult.OK Then
                lcSimFile = oLoadSimulationBox.SimulationFilename
                Dim tSimFile As New System.IO.FileInfo(lcSimFile)

                lcSavedMute = _mute
                lcSavedLines = oLoadSimulationBox.SimulationLines
                ' Applies the dialog's mute choice only while the replay runs. The saved value is
                ' put back once the replay ends, after a missing file and in the Catch block.
                _mute = oLoadSimulationBox.SimulationMute

                lcContinue = True

                If tSimFile.Exists Then
                    simFile = IO.File.OpenText(lcSimFile)

                    stopSimulation.Show()
                    stopSimulation.Location = New Drawing.Point(DesktopLocation.X + 80, DesktopLocation.Y + 80)

                    ' Reads one line per pass until the end of the file, until the line limit is
                    ' reached or until the stop window sets _stopSimulation.
                    Do While simFile.Peek <> -1 And lcContinue
                        simLine = simFile.ReadLine
                        simLineCounter += 1
                        'When all lines, or when the number of lines reached
                        If lcSavedLines <> -1 And lcSavedLines = simLineCounter Then
                            lcContinue = False
                        End If
                        ' A stop request lets the line just read finish processing, and the loop
                        ' exits on the next check.
                        If _stopSimulation Then
                            lcContinue = False
                        End If
                        If simLine.Length > 0 Then
                            If simLine(0) <> "#" Then
                                stopSimulation.LineCounterTextBox.Text = simLineCounter.ToString
                                processSerialDataWorker(simLine)
                                ' The delay paces the replay. DoEvents then lets the form handle
                                ' clicks, including the stop button, because the loop runs on the
                                ' UI thread.
                                System.Threading.Thread.Sleep(My.Settings.SimulationDelaymsec)
                                Application.DoEvents()
                            End If
                        End If
                    Loop

                    stopSimulation.Hide()
                    simFile.Close()
                    MsgBox("The Simulation has ended", MsgBoxStyle.Information, "Done")
                Else
                    MsgBox("Simulation file does not exist: " & lcSimFile, MsgBoxStyle.Critical, "File not found")
                End If
                _mute = lcSavedMute
            End If
        Catch ex As Exception
            ' Closes the file and hides the stop window only when the file was actually opened.
            If simFile IsNot Nothing Then
                simFile.Close()
                stopSimulation.Hide()
            End If
            _mute = lcSavedMute
            Log("!!Error in loadSimulationToolStripMenuItem_Click: " + ex.Message + ". Line= " + simLine)
        End Try

    End Sub

    Private Function loadSymbols() As Boolean

        ' Builds one image per character from 33 to 127 (95 images) for each of the three table
        ' characters, so 285 images in all.
        Dim lcTableChars As String = "/\|"
        Dim tableCharCounter As Integer
        Dim imgCounter As Integer
        Dim lcImgKey As String
        Dim lcChar As String

        symbolList.ImageSize = New System.Drawing.Size(24, 24)

        Try

            symbolList.TransparentColor = My.Settings.symbolTransparentColor

            For tableCharCounter = 1 To Len(lcTableChars)
                lcChar = lcTableChars.Substring(tableCharCounter - 1, 1)
                imgCounter = 33
                Do
                    ' The key is the table character's code followed by the symbol character's
                    ' code, each as two hex digits. For example, "/" with 33 gives "2F21", and "\"
                    ' with 127 gives "5C7F".
                    lcImgKey = Asc(lcChar).ToString("X2") & imgCounter.ToString("X2")
                    symbolList.Images.Add(lcImgKey, getIcon(lcChar, Chr(imgCounter), 90))
                    imgCounter += 1
                Loop Until imgCounter > 127
            Next tableCharCounter

            Return True

        Catch ex As Exception
            Log("!!Error in loadCustomSymbols: " + ex.Message)
            MsgBox("Could not load symbols." & vbCrLf & "Error: " & ex.Message, MsgBoxStyle.Critical, "Error while loading symbols")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies each window's location, size and visibility into the settings and saves them once at
    ''' the end. Any error is logged and not raised, so a failure can leave the settings unsaved.
    ''' </summary>
    Private Sub saveWindows()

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
            ' Forms that own their layout save it themselves, but only if they have been created.
            ' Optional forms are also skipped when they are Nothing or already disposed.
            If MessagingForm.IsHandleCreated Then
                MessagingForm.SaveLayoutSettings()
            End If

            If EventsList.IsHandleCreated() Then
                EventsList.SaveWindowPlacement()
            End If
            If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
                _warningListForm.SaveWindowPlacement()
            End If
            If _authorMessagesForm IsNot Nothing AndAlso Not _authorMessagesForm.IsDisposed Then
                _authorMessagesForm.SaveWindowPlacement()
            End If
            If _packetFilterForm IsNot Nothing AndAlso Not _packetFilterForm.IsDisposed Then
                _packetFilterForm.SaveWindowPlacement()
            End If

            My.Settings.Save()

        Catch ex As Exception
            Log("!!Error in saveWindows: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only the zoom level is stored here. The map centre is not saved by this method.
    ''' </summary>
    Private Sub saveMapPosition()

        My.Settings.mapDefaultZoom = MapControl1.Zoom
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Each window follows the same pattern. It is first placed from the saved settings. If
    ''' resetOriginal is set or the window is off screen, the defaults are written back, saved and
    ''' applied, and the window is made visible. Menu checkmarks are then synced to the final
    ''' visibility.
    ''' </summary>
    Private Sub resetWindows(Optional ByVal resetOriginal As Boolean = False)

        Try

            Dim asmb As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim asmbBuildDate As New DateTime(2000, 1, 1)

            'asmb.Revision contains seconds / 2
            'asmb.Build contains days
            asmbBuildDate.AddDays(asmb.Build)
            asmbBuildDate.AddSeconds(asmb.Revision * 2)

            Me.Text = "PinPoint APRS v" & _
                System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString().Substring(0, 3) & " " & _
                "build 261110"

            Me.Location = My.Settings.mainWindowLocation
            Me.Size = My.Settings.mainWindowSize

            ' Checks the main window after it has been placed from the settings, so a window saved
            ' on a monitor that is no longer attached goes back to the default position.
            If resetOriginal Or Not IsOnScreen(Me) Then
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

            LastheardWindowToolStripMenuItem.Checked = LastHeard.Visible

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

            CommMonitorWindowToolStripMenuItem.Checked = CommMonitor.Visible

            GPSData.Visible = My.Settings.gpsdataWindowVisible
            GPSData.Location = My.Settings.gpsdataWindowLocation
            GPSData.Size = My.Settings.gpsdataWindowSize
            Log("GPS Window size: " & GPSData.Size.Width.ToString() & " x " & GPSData.Size.Height.ToString())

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

            GPSWindowToolStripMenuItem.Checked = GPSData.Visible

            ' The messaging form is opened only if it was visible when the settings were saved.
            ' The off-screen check below still runs against it either way.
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

        Catch ex As Exception
            Log("!!Error in resetWindows: " + ex.Message)
        End Try

        ' Logged even when the Try block failed partway, so this line alone does not prove that
        ' every window was restored.
        Log("resetWindows: Reset all windows")

    End Sub

    ''' <summary>
    ''' Does nothing while muted, and any playback error is swallowed so that a missing or bad sound
    ''' file never interrupts the caller. Sync = False passes a different flag value from the
    ''' synchronous branch.
    ''' </summary>
    Public Sub play(ByVal SoundFile As String, Optional ByVal Sync As Boolean = False)

        If Not _mute Then

            Try
                If Not Sync Then
                    PlaySound(SoundFile, 0, &H20000 Or &H1)
                Else
                    PlaySound(SoundFile, 0, SND_FILENAME)
                End If

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs only once: later calls are ignored while the array exists. The array order (TNC 1, TNC
    ''' 2, APRS-IS) matters because RefreshBeaconSchedules matches old and new intervals by index.
    ''' </summary>
    Private Sub CreateBeaconSchedules()

        If _beaconSchedules Is Nothing Then
            _beaconSchedules = New BeaconSchedule() _
            {
                New BeaconSchedule(BeaconDestination.Tnc1),
                New BeaconSchedule(BeaconDestination.Tnc2),
                New BeaconSchedule(BeaconDestination.AprsIs)
            }

            For Each schedule In _beaconSchedules
                AddHandler schedule.BeaconDue, AddressOf BeaconSchedule_BeaconDue
            Next
            LoadBeaconScheduleSettings()
        End If

    End Sub

    ''' <summary>
    ''' Unhooks each schedule's event before disposing it, and then clears the array so that
    ''' CreateBeaconSchedules can build a fresh set.
    ''' </summary>
    Private Sub DisposeBeaconSchedules()

        If _beaconSchedules IsNot Nothing Then
            For Each schedule In _beaconSchedules
                RemoveHandler schedule.BeaconDue, AddressOf BeaconSchedule_BeaconDue
                schedule.Dispose()
            Next
            _beaconSchedules = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Expects _beaconSchedules to be non-Nothing. Its callers only run it after the array has been
    ''' created.
    ''' </summary>
    Private Sub LoadBeaconScheduleSettings()

        For Each schedule In _beaconSchedules
            If schedule.Destination = BeaconDestination.AprsIs Then

                schedule.IsEnabled = TncSettings.AprsIsBeaconEnabled
                schedule.IntervalSeconds = TncSettings.AprsIsBeaconIntervalSeconds
                schedule.DistanceThresholdMiles = TncSettings.AprsIsBeaconDistanceMiles
                schedule.HeadingChangeThresholdDegrees = TncSettings.AprsIsBeaconHeadingChangeDegrees
            Else
                ' The destination's numeric value selects which TNC settings to load.
                Dim TncToLoad As TncSettings = TncSettings.Load(CInt(schedule.Destination))

                ' A TNC schedule is enabled only if the TNC is in use, beaconing is ticked and
                ' GetTransmitUnavailableReason returns an empty reason for the current callsign.
                schedule.IsEnabled = TncToLoad.IsInUse AndAlso TncToLoad.BeaconEnabled _
                    AndAlso TncToLoad.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign) = String.Empty
                schedule.IntervalSeconds = TncToLoad.BeaconIntervalSeconds
                schedule.DistanceThresholdMiles = TncToLoad.BeaconDistanceMiles
                schedule.HeadingChangeThresholdDegrees = TncToLoad.BeaconHeadingChangeDegrees
            End If
        Next

    End Sub

    Public Sub RefreshBeaconSchedules()

        If _beaconSchedules IsNot Nothing Then
            ' Takes a snapshot of the intervals before reloading, so that a changed interval can
            ' be spotted by comparing each schedule with its old value at the same index.
            Dim previousIntervals() As Integer = _beaconSchedules.Select(Function(schedule) schedule.IntervalSeconds).ToArray()
            LoadBeaconScheduleSettings()

            UpdateBeaconStatusLabel()

            ' When beaconing is paused, the settings and label are still updated, but no schedule
            ' is started or stopped.
            If _beaconingEnabled Then
                For i As Integer = 0 To _beaconSchedules.Length - 1
                    Dim schedule As BeaconSchedule = _beaconSchedules(i)

                    If Not schedule.IsEnabled Then
                        schedule.Stop()
                    ElseIf Not schedule.IsRunning OrElse schedule.IntervalSeconds <> previousIntervals(i) Then
                        ' Restarting resets the schedule's timer. Seeding gives a new schedule a
                        ' starting position, so that its movement checks have a reference point.
                        schedule.Start()
                        schedule.SeedLastPositionIfUnset(_myLatitude, _myLongitude, _myHeading)
                    End If
                    'Leave a running schedule undisturbed so its next beacon stays on its regular rhythm.
                Next

                Log("RefreshBeaconSchedules: " & DescribeBeaconSchedules())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty list while beaconing is paused. Otherwise it lists TNC 1 and TNC 2 when
    ''' that TNC would actually transmit, uses the Mic-E format and has its Mic-E status set to
    ''' Emergency.
    ''' </summary>
    Private Function GetEmergencyBeaconTncs() As List(Of TncSettings)

        Dim emergencyTncs As New List(Of TncSettings)

        If Not _beaconingEnabled Then
            Return emergencyTncs
        End If

        For destinationNumber As Integer = 1 To 2
            Dim tncToCheck As TncSettings = TncSettings.Load(destinationNumber)

            If tncToCheck.IsInUse AndAlso tncToCheck.BeaconEnabled _
                AndAlso tncToCheck.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign) = String.Empty Then
                Dim beaconIsAllowed As Boolean = False
                If tncToCheck.GetBeaconFormat(beaconIsAllowed) = BeaconPositionFormat.MicE _
                    AndAlso tncToCheck.MicEStatusSetting = MicEStatus.Emergency Then
                    emergencyTncs.Add(tncToCheck)
                End If
            End If
        Next

        Return emergencyTncs

    End Function

    Friend Sub UpdateBeaconStatusLabel()

        Try

            ' A Mic-E "Emergency" beacon overwrites the normal status icon for recipients with a modern
            ' Mic-E decoder. Leave a permanent reminder while one is still configured to beacon.
            Dim emergencyTncs As List(Of TncSettings) = GetEmergencyBeaconTncs()

            ' The emergency warning takes priority over the other three label states.
            If emergencyTncs.Count > 0 Then
                BeaconStatusLabel.Text = "Beaconing: EMERGENCY"
                BeaconStatusLabel.ForeColor = Color.Red
            Else
                BeaconStatusLabel.ForeColor = SystemColors.ControlText
                Dim enabledDestinationNames() As String = If(_beaconSchedules IsNot Nothing,
                    _beaconSchedules.Where(Function(schedule) schedule.IsEnabled) _
                        .Select(Function(schedule) BeaconDestinationName(schedule.Destination)) _
                        .ToArray(),
                    New String() {})

                ' The label has three states. It lists the enabled destinations when beaconing is
                ' on, shows "Paused" when destinations are enabled but beaconing is off, and shows
                ' "Off" when no destination is enabled.
                If _beaconingEnabled AndAlso enabledDestinationNames.Length > 0 Then
                    BeaconStatusLabel.Text = "Beacon: " & String.Join(", ", enabledDestinationNames)
                    BeaconStatusLabel.ToolTipText = "Position beaconing: " & DescribeBeaconSchedules() & " - click to pause"
                ElseIf enabledDestinationNames.Length > 0 Then
                    BeaconStatusLabel.Text = "Beacon: Paused"
                    BeaconStatusLabel.ToolTipText = "Position beaconing is paused - click to resume"
                Else
                    BeaconStatusLabel.Text = "Beacon: Off"
                    BeaconStatusLabel.ToolTipText = "No position beacons are switched on. Tick ""Send position beacons"" on the TNC 1, TNC 2 or APRS-IS tab in Options."
                End If
            End If

        Catch ex As Exception
            Log("!!UpdateBeaconStatusLabel: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one warning line per emergency TNC. It writes nothing while beaconing is paused,
    ''' because GetEmergencyBeaconTncs then returns an empty list.
    ''' </summary>
    Private Sub WarnAboutSavedEmergencyBeacons()
        For Each emergencyTnc As TncSettings In GetEmergencyBeaconTncs()
            EventsList.Write(emergencyTnc.ShortNameWithLabel & " is set to beacon with the Mic-E status Emergency, which alerts other stations and websites. If this isn't a real emergency, change the Mic-E status in Options > " & emergencyTnc.ShortName & ".", EventSeverity.Warning)
        Next
    End Sub

    Private Shared Function BeaconDestinationName(ByVal destination As BeaconDestination) As String

        If destination = BeaconDestination.AprsIs Then Return "APRS-IS"
        ' Formats with the invariant culture so the label text does not depend on the user's
        ' regional settings.
        Return "TNC " & CInt(destination).ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Lists only running schedules, so a schedule that is enabled but stopped does not appear.
    ''' Expects _beaconSchedules to be non-Nothing.
    ''' </summary>
    Private Function DescribeBeaconSchedules() As String
        Dim runningSchedules() As String = _beaconSchedules.Where(Function(schedule) schedule.IsRunning) _
                    .Select(Function(schedule) BeaconDestinationName(schedule.Destination) & " every " & schedule.IntervalSeconds.ToString(System.Globalization.CultureInfo.InvariantCulture) & " s") _
                    .ToArray()
        If runningSchedules.Length = 0 Then
            Return "no destination enabled"
        End If

        Return String.Join(", ", runningSchedules)
    End Function

    ''' <summary>
    ''' Adds every other running schedule that is due within 10 seconds, so those destinations are
    ''' sent in the same pass. For example, if the APRS-IS timer fires, a TNC 1 schedule with 7 s
    ''' left is added, but a TNC 2 schedule with 30 s left is not. Contains stops a schedule from
    ''' being listed twice.
    ''' </summary>
    Private Function WithSchedulesDueSoon(ByVal dueSchedules As IEnumerable(Of BeaconSchedule)) As List(Of BeaconSchedule)
        Dim due As New List(Of BeaconSchedule)(dueSchedules)

        For Each schedule In _beaconSchedules
            If Not due.Contains(schedule) AndAlso schedule.IsRunning _
                AndAlso schedule.SecondsUntilDue <= 10 Then
                due.Add(schedule)
            End If
        Next

        Return due
    End Function

    Private Sub BeaconSchedule_BeaconDue(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim dueSchedule As BeaconSchedule = TryCast(sender, BeaconSchedule)
            ' Ignores a timer that fires after the schedules were disposed or while beaconing is
            ' paused.
            If dueSchedule Is Nothing OrElse _beaconSchedules Is Nothing OrElse Not _beaconingEnabled Then
                Return
            End If

            Log("sendPositionBeacon: Timer fired for " & BeaconDestinationName(dueSchedule.Destination))
            SendPositionBeaconTo(WithSchedulesDueSoon({dueSchedule}), True)

        Catch ex As Exception
            Log("!!Error in BeaconSchedule_BeaconDue: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends when the current position and heading make a running schedule due, based on its
    ''' distance and heading-change thresholds. Any schedule due soon is then sent in the same pass.
    ''' </summary>
    Private Sub SendSmartBeaconsIfDue()
        If _beaconSchedules Is Nothing Then
            Return
        End If

        Dim dueSchedules As List(Of BeaconSchedule) = _beaconSchedules.Where(Function(schedule) schedule.IsRunning _
            AndAlso schedule.IsDueForPosition(_myLatitude, _myLongitude, _myHeading)).ToList()

        If dueSchedules.Count > 0 Then
            SendPositionBeaconTo(WithSchedulesDueSoon(dueSchedules), True)
        End If
    End Sub

    Public Sub sendPositionBeacon(Optional ByVal manual As Boolean = False)

        If _beaconSchedules Is Nothing Then
            Return
        End If

        ' The manual path selects schedules that are enabled, not just running, and passes False
        ' as the second argument. The automatic path selects only running schedules and passes
        ' True.
        If manual Then
            'The manual button is a "beacon all now" override, including TNCs the automatic
            'Position beaconing switch has left off.
            SendPositionBeaconTo(_beaconSchedules.Where(Function(schedule) schedule.IsEnabled).ToList(), False)
        Else
            SendPositionBeaconTo(_beaconSchedules.Where(Function(schedule) schedule.IsRunning).ToList(), True)
        End If

    End Sub

End Class
