Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Main
    Inherits Form

    ' Each outgoing directed message that awaits an ACK gets a row here. On each retry we
    ' re-send the message with the same ID, bump RetryCount, and push NextRetryAt out by a
    ' stepped backoff.
    ' Safety cap: we limit messages to 67 chars to ensure comfortable compatibility with all radios.

    ' Periodic beacon schedules, one per beacon destination.
    ' TNCs that have already been reported as unable to send Mic-E beacons, so the operator
    ' is told only once per TNC.

    'Global variables to track the states of connections to the radio inputs

    'Keep track of whether beaconing is enabled

    ' Retry delays in seconds; the retry counter ramps up and is pinned at the last slot.

#Region "Position beaconing"

    ''' <summary>
    ''' Manual beacons go to every enabled schedule and leave timers alone; timed beacons go only to
    ''' running schedules and restart their timers afterwards.
    ''' </summary>
    Public Sub sendPositionBeacon(Optional manual As Boolean = False)

        'Send a position beacon.
        'The packet is built from the current location + per-destination settings, then
        'sent to the destination of every selected beacon schedule.

        If _beaconSchedules Is Nothing Then Exit Sub
        If manual Then
            SendPositionBeaconTo(_beaconSchedules.Where(Function(schedule) schedule.IsEnabled).ToList(), False)
        Else
            SendPositionBeaconTo(_beaconSchedules.Where(Function(schedule) schedule.IsRunning).ToList(), True)
        End If
    End Sub

    ''' <summary>
    ''' Builds one position report and reuses it for every schedule, changing only its altitude and
    ''' course/speed flags. The encoded packet is cached by format, Mic-E status and those two
    ''' flags, so schedules with identical settings share a single encoding.
    ''' </summary>
    Private Sub SendPositionBeaconTo(schedules As IList(Of BeaconSchedule), restartTimers As Boolean)
        ' Set only when some transport accepted a packet; it controls the beacon sound at the end.
        Dim anySent As Boolean = False
        Try
            ' A Nothing report (no fix or default callsign) sends nothing, but the Finally block
            ' still restarts timers when asked.
            Dim report = BuildPositionReportData()
            If report IsNot Nothing AndAlso schedules.Count > 0 Then
                Dim encodedPositions As New Dictionary(Of String, EncodedPosition)(StringComparer.Ordinal)
                For Each schedule As BeaconSchedule In schedules
                    ' Defaults used for APRS-IS; ResolveTncBeaconFormat replaces both through
                    ' ByRef for a TNC destination.
                    Dim format As BeaconPositionFormat = BeaconPositionFormat.Uncompressed
                    Dim beaconStatus As MicEStatus = MicEStatus.EnRoute
                    If schedule.Destination <> BeaconDestination.AprsIs Then
                        ResolveTncBeaconFormat(CInt(schedule.Destination), format, beaconStatus)
                    End If
                    If schedule.Destination = BeaconDestination.AprsIs Then
                        ' The shared report object is changed here, so these flags must be set
                        ' before the cache key is built and before encoding.
                        report.IncludeAltitude = TncSettings.AprsIsBeaconIncludesAltitude
                        report.IncludeCourseSpeed = TncSettings.AprsIsBeaconIncludesCourseSpeed
                    Else
                        Dim destinationSettings = TncSettings.Load(CInt(schedule.Destination))
                        report.IncludeAltitude = destinationSettings.BeaconIncludesAltitude
                        report.IncludeCourseSpeed = destinationSettings.BeaconIncludesCourseSpeed
                    End If
                    ' The invariant culture keeps the key text stable; booleans appear as True or
                    ' False, so every combination gets its own key.
                    Dim cacheKey As String = CInt(format).ToString(Globalization.CultureInfo.InvariantCulture) &
                        ":" & CInt(beaconStatus).ToString(Globalization.CultureInfo.InvariantCulture) &
                        ":" & report.IncludeAltitude.ToString(Globalization.CultureInfo.InvariantCulture) &
                        ":" & report.IncludeCourseSpeed.ToString(Globalization.CultureInfo.InvariantCulture)
                    Dim encoded As EncodedPosition = Nothing
                    ' An encoder result of Nothing is cached as well, so that combination is not
                    ' encoded again during this call.
                    If Not encodedPositions.TryGetValue(cacheKey, encoded) Then
                        encoded = PositionEncoder.Encode(report, format, beaconStatus)
                        encodedPositions(cacheKey) = encoded
                    End If
                    If encoded IsNot Nothing Then
                        log("sendPositionBeacon: " & format.ToString() & " packet " & If(encoded.Destination, toCallVersionNumber) & ":" & encoded.InfoField & " to " & BeaconDestinationName(schedule.Destination))
                        ' Returns False when the destination's transport is not connected, and the
                        ' schedule is still marked as sent below.
                        If SendBeaconToDestination(schedule.Destination, encoded) Then anySent = True
                    End If
                    ' Marked whether or not a packet was produced or actually sent, so the next
                    ' movement check restarts from the current fix.
                    schedule.MarkSent(_myLatitude, _myLongitude, _myHeading)
                Next
            End If
        Catch ex As Exception
            ' An exception ends the loop, so later schedules get no packet this round, though the
            ' Finally block still restarts them.
            log("!!Error in sendPositionBeacon: " & ex.Message)
        Finally
            ' Runs even when nothing was sent or an error occurred, so running schedules keep
            ' their periodic cycle.
            If restartTimers Then
                For Each schedule As BeaconSchedule In schedules
                    schedule.Start()
                Next
            End If
        End Try
        If My.Settings.soundTXBeaconEnabled And anySent Then play(My.Settings.soundTXBeacon, False)
    End Sub

    ''' <summary>
    ''' APRS-IS gets a text line with a TCPIP* path; any other destination value is treated as a TNC
    ''' number and goes out over RF through BuildRfPacket. rfPathOverride is passed through
    ''' unchanged.
    ''' </summary>
    Private Function SendBeaconToDestination(destination As BeaconDestination, position As EncodedPosition, Optional rfPathOverride As String = Nothing) As Boolean
        ' Returns true when the beacon was handed to a transport.
        If destination = BeaconDestination.AprsIs Then
            If Not (_APRSISConnected AndAlso _iGateLoggedIn) Then Return False
            ' The slashed zero in the stored callsign becomes a plain 0 before the header is
            ' built.
            Dim aprsIsData As String = My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & If(position.Destination, toCallVersionNumber) & ",TCPIP*:" & position.InfoField
            APRSISWrite(aprsIsData)
            Return True
        End If

        Dim tncNumber As Integer = CInt(destination)
        ' No TNC connection means False, and nothing is queued.
        If Not IsTncConnectedFor(tncNumber) Then Return False
        Return TransmitOnRf(BuildRfPacket(position.InfoField, tncNumber, position.Destination, rfPathOverride), TncPacketKind.Beacon, tncNumber)
    End Function

    ''' <summary>
    ''' Reads the TNC's configured beacon format and Mic-E status. When the settings report that the
    ''' chosen format could not be used, a warning is written once per TNC, because HashSet.Add
    ''' returns False for a TNC number it already holds.
    ''' </summary>
    Private Sub ResolveTncBeaconFormat(tncNumber As Integer, ByRef format As BeaconPositionFormat, ByRef beaconStatus As MicEStatus)
        Dim settings = TncSettings.Load(tncNumber)
        Dim formatWasUnavailable As Boolean = False
        format = settings.GetBeaconFormat(formatWasUnavailable)
        beaconStatus = settings.MicEStatusSetting
        If formatWasUnavailable AndAlso _reportedMicEUnavailable.Add(tncNumber) Then
            EventsList.Write(settings.ShortNameWithLabel & " can't send Mic-E beacons, so it is sending standard beacons. You can change this in Options > " & settings.ShortName & ".", EventSeverity.Warning)
        End If
    End Sub

    Private Function BuildPositionReportData() As PositionReportData
        ' Comparing a Double to Nothing in VB compares it to 0, so an unset latitude or longitude
        ' of 0 returns no report; so does the default callsign.
        If _myLatitude = Nothing OrElse _myLongitude = Nothing OrElse My.Settings.aprsMyCallsign = "NØCALL" Then Return Nothing

        ' The first character is the symbol table and the last is the symbol code: "/>" gives '/'
        ' and '>', "\k" gives '\' and 'k', and an empty string falls back to '/' and '>'.
        Dim symbolText As String = If(My.Settings.aprsMySymbol, String.Empty)
        Return New PositionReportData() With {
            .Latitude = _myLatitude,
            .Longitude = _myLongitude,
            .CourseDegrees = _myHeading,
            .SpeedKnots = convertMilesToKnots(_mySpeed),
            .AltitudeFeet = _myAltitude,
            .SymbolTable = If(symbolText.Length >= 1, symbolText(0), "/"c),
            .SymbolCode = If(symbolText.Length >= 2, symbolText(symbolText.Length - 1), ">"c),
            .Comment = If(My.Settings.aprsMyPositionText, String.Empty),
            .IsGpsFixCurrent = _gpsConnected OrElse My.Settings.gpsPassthrough
        }
    End Function

    ''' <summary>
    ''' Schedule settings are reloaded before every schedule is stopped, and the status label is
    ''' refreshed even when no schedules exist.
    ''' </summary>
    Public Sub DisableBeaconing()

        'Turn off beaconing.
        _beaconingEnabled = False
        If _beaconSchedules IsNot Nothing Then
            LoadBeaconScheduleSettings()
            For Each schedule In _beaconSchedules
                schedule.Stop()
            Next
        End If
        UpdateBeaconStatusLabel()

        log("DisableBeaconing: Disabled beaconing")
    End Sub

    ''' <summary>
    ''' Reloads the settings and then starts only the enabled schedules, stopping the rest. Each
    ''' started schedule is given the current fix through SeedLastPositionIfUnset.
    ''' </summary>
    Public Sub EnableBeaconing()

        'Turn on beaconing
        _beaconingEnabled = True
        ' With no schedules yet, only the flag and the label change.
        If _beaconSchedules Is Nothing Then
            UpdateBeaconStatusLabel()
            Exit Sub
        End If
        LoadBeaconScheduleSettings()
        For Each schedule In _beaconSchedules
            If schedule.IsEnabled Then
                schedule.Start()
                schedule.SeedLastPositionIfUnset(_myLatitude, _myLongitude, _myHeading)
            Else
                schedule.Stop()
            End If
        Next
        UpdateBeaconStatusLabel()

        log("EnableBeaconing: Enabled beaconing: " & DescribeBeaconSchedules(False))


    End Sub

#End Region

#Region "Timer enable"
    ''' <summary>
    ''' Stopping first makes a second call restart the 60-second count from zero; any error while
    ''' stopping is ignored.
    ''' </summary>
    Public Sub enableCleanupTimer()

        'This procedure turns on the cleanup timer and sets its interval.
        Try
            Timer2.Stop()
            Timer2.Enabled = False
        Catch ex As Exception
            'Don't need to do anything or alert the user.
        End Try

        Timer2.Interval = 60000  '60 seconds.

        'Start the timer
        Timer2.Enabled = True
        Timer2.Start()
        log("Started the cleanup timer")
    End Sub

    ''' <summary>
    ''' Same stop-then-start pattern as enableCleanupTimer, with the interval set before the timer
    ''' runs again.
    ''' </summary>
    Public Sub enableMemoryCleanupTimer()

        'This procedure turns on the memory cleanup timer and sets its interval.
        Try
            Timer4.Stop()
            Timer4.Enabled = False
        Catch ex As Exception
        End Try

        ' 1,200,000 ms is 20 minutes.
        Timer4.Interval = 1200000  '20 minutes.

        'Start the timer
        Timer4.Enabled = True
        Timer4.Start()
    End Sub

    ''' <summary>
    ''' Stops only the 60-second cleanup timer and logs any failure rather than raising it.
    ''' </summary>
    Public Sub disableCleanupTimer()

        'This procedure disables the cleanup timers so the program doesn't waste resources when it's not needed.
        Try
            Timer2.Stop()
            Timer2.Enabled = False
        Catch ex As Exception
            log("!!Error in disableCleanupTimer: Could not disable the cleanup timer: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Send message"
    ''' <summary>
    ''' Puts the message back into the retry map at step 0 and replaces any entry with the same key.
    ''' It then sends right away with isRetry True, so the original message number is reused and the
    ''' counter is not advanced.
    ''' </summary>
    Public Sub ResendMessage(msg As AprsMessage)
        ' Called when the operator resends a message whose ACK has not yet arrived. Reset the
        ' timed-out and rejected flags, restart the automatic retry cycle from step 0 for this
        ' (callsign, msgNumber), and send the message again.
        msg.IsTimedOut = False
        msg.IsRejected = False
        MessageStore.Save()
        MessagingForm.OnStoreChanged(MessageFolder.Sent)
        ' Messages whose Via is RF are resent over RF; all others go through APRS-IS.
        Dim source = If(msg.Via = MessageVia.RF, dataSource.RF, dataSource.APRSIS)

        ' Re-enqueue with RetryCount reset to 0 and NextRetryAt = now + RetryDelays(0)
        _pendingRetries(PendingRetryKey(msg.ToCall, msg.MsgNumber)) = New PendingRetry() With {
            .ToCall = msg.ToCall,
            .Body = msg.Body,
            .MsgNumber = msg.MsgNumber,
            .Source = source,
            .TncNumber = msg.TncPort,
            .RetryCount = 0,
            .NextRetryAt = DateTime.Now.AddSeconds(RetryDelays(0))
        }
        sendMessage(msg.ToCall, msg.Body, msg.MsgNumber, source, msg.TncPort, False, True)
    End Sub

    ''' <summary>
    ''' Removing a key that is not in the map is a no-op, so calling this for a message with no
    ''' pending retry does no harm.
    ''' </summary>
    Public Sub CancelPendingRetry(msg As AprsMessage)
        _pendingRetries.Remove(PendingRetryKey(msg.ToCall, msg.MsgNumber))
    End Sub

    ''' <summary>
    ''' Iterates over a snapshot made by ToList so entries can be removed inside the loop. Each due
    ''' entry is resent and its count goes up by one; after five resends, the next due tick drops it
    ''' and marks the message timed out instead.
    ''' </summary>
    Private Sub RetryTimer_Tick(sender As Object, e As EventArgs)
        ' Walk the pending-retry map, retry anything due, and time out any entry that has
        ' already been retried five times without seeing an ACK.

        For Each kvp In _pendingRetries.ToList()
            Dim entry = kvp.Value
            If DateTime.Now < entry.NextRetryAt Then
                Continue For
            End If

            ' A count of 5 means the initial send plus five automatic resends have gone out
            ' without the entry being cancelled.
            If entry.RetryCount >= 5 Then
                _pendingRetries.Remove(kvp.Key)
                ' The timeout is looked up by message number alone.
                MessageStore.TimeoutMessage(entry.MsgNumber)
                MessagingForm.OnStoreChanged(MessageFolder.Sent)
                Continue For
            End If

            ' isRetry True keeps the same number and leaves the counter alone.
            sendMessage(entry.ToCall, entry.Body, entry.MsgNumber, entry.Source, entry.TncNumber, False, True)
            entry.RetryCount += 1
            ' Ramps the delay through RetryDelays() and pins at the last slot once we've run out.
            Dim indexOfDelay As Integer = Math.Min(entry.RetryCount, RetryDelays.Length - 1)
            entry.NextRetryAt = DateTime.Now.AddSeconds(RetryDelays(indexOfDelay))
        Next
    End Sub

    ''' <summary>
    ''' Builds the message text ":ADDRESSEE:text{number" and sends it over APRS-IS or the given TNC.
    ''' The addressee is forced to exactly 9 characters, so "N0CALL" becomes "N0CALL" plus three
    ''' spaces. A connection failure is reported to the events list rather than raised.
    ''' </summary>
    Public Sub sendMessage(Callsign As String, Message As String, Number As String, source As dataSource, tncNumber As Integer, AutoAnswer As Boolean, Optional isRetry As Boolean = False)

        'This sub handles sending APRS messages.
        'It only does the formatting, not the transmitting.

        If Callsign <> "" And Message <> "" Then
            'Callsign is more than 9 characters.
            If Callsign.Length > 9 Then
                'Make it exactly 9 characters
                Callsign = Callsign.Substring(0, 9)
            End If

            'Callsign is less than 9 characters.
            If Callsign.Length < 9 Then
                'Pad the callsign out to 9 characters with spaces
                Callsign = Callsign.PadRight(9, Convert.ToChar(" "))
            End If

            ' The prefix is added before truncation, so it uses 3 of the 67 allowed characters.
            If AutoAnswer Then Message = "AA:" & Message

            'Message is more than max characters.
            If Message.Length > MaximumMessageBytes Then
                'Truncate it to max characters.
                Message = Message.Substring(0, MaximumMessageBytes)
            End If

            ' Automatic replies and empty numbers get no "{number" suffix and never change the
            ' counter.
            Dim msgToSend As String
            If AutoAnswer Or Number = "" Then
                'Don't add a message number if this is an automatic reply.
                msgToSend = ":" & Callsign & ":" & Message
            Else
                ' The number sent here is the caller's; the counter below only moves on for the
                ' next new message.
                msgToSend = ":" & Callsign & ":" & Message & "{" & Number

                ' If we're not retrying a message, increment the message counter
                If Not isRetry Then

                    'Increment the message counter
                    _messageNumber += 1

                    'Wrap around at the max number
                    If _messageNumber > MaxMessageNumber Then _messageNumber = 1

                    'Save the new message number
                    My.Settings.messagingMessageCounter = _messageNumber
                    ' Saved right away so the numbering carries on after a restart.
                    My.Settings.Save()

                End If

            End If

            'Send message via APRS-IS, if connected and logged in.
            If source = dataSource.APRSIS Then
                If _APRSISConnected And _iGateLoggedIn Then
                    APRSISWrite(My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & msgToSend)

                    log("sendMessage via APRS-IS: " & My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & msgToSend)
                Else
                    EventsList.Write("Could not send message " & msgToSend & ". APRS-IS not connected or logged in with passcode. Please connect to APRS-IS with correct passcode and try again.", EventSeverity.Error)
                End If
            Else
                'Send message via specified TNC, if connected
                If IsTncConnectedFor(tncNumber) Then
                    log("sendMessage via " & TncDisplayName(tncNumber) & ": " & msgToSend)
                    ' Passing Nothing for the destination and path lets BuildRfPacket apply its
                    ' own defaults for this TNC.
                    TransmitOnRf(BuildRfPacket(msgToSend, tncNumber, Nothing, Nothing), TncPacketKind.Message, tncNumber)
                Else
                    EventsList.Write("Could not send message " & msgToSend & ". " & TncDisplayName(tncNumber) & " is not connected. Please connect it and try again.", EventSeverity.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same 9-character addressee rule as sendMessage and sends ":ADDRESSEE:ack" plus the
    ''' number. For example, callsign "N0CALL" and number 42 give ":N0CALL   :ack42".
    ''' </summary>
    Private Sub sendAck(Callsign As String, msgNumber As String, source As dataSource, tncNumber As Integer)

        'This sub handles sending APRS message ACKnowledgements.
        'It only does the formatting, not the transmitting.
        If Callsign <> "" Then
            'Callsign is more than 9 characters.
            If Callsign.Length > 9 Then
                'Make it exactly 9 characters
                Callsign = Callsign.Substring(0, 9)
            End If

            'Callsign is less than 9 characters.
            If Callsign.Length < 9 Then
                'Pad the callsign out to 9 characters with spaces
                Callsign = Callsign.PadRight(9, Convert.ToChar(" "))
            End If

            Dim msgToSend = ":" & Callsign & ":ack" & msgNumber
            log("sendAck packet: " & msgToSend)

            ' The ACK goes back over the same kind of link the message arrived on.
            If source = dataSource.APRSIS Then
                If _APRSISConnected And _iGateLoggedIn Then
                    APRSISWrite(My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & msgToSend)

                    log("sendAck via APRS-IS: " & My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & msgToSend)
                Else
                    EventsList.Write("Could not send ACK message " & msgToSend & ". APRS-IS not connected or logged in with passcode. Please connect to APRS-IS with correct passcode and try again.", EventSeverity.Error)
                End If
            Else
                'Send message via specified TNC, if connected
                If IsTncConnectedFor(tncNumber) Then
                    log("sendAck via " & TncDisplayName(tncNumber) & ": " & msgToSend)
                    ' Sent as an Ack packet kind, so the transmit layer can tell it apart from
                    ' messages and beacons.
                    TransmitOnRf(BuildRfPacket(msgToSend, tncNumber, Nothing, Nothing), TncPacketKind.Ack, tncNumber)
                Else
                    EventsList.Write("Could not send ACK message " & msgToSend & ". " & TncDisplayName(tncNumber) & " is not connected. Please connect it and try again.", EventSeverity.Error)
                End If
            End If
        End If

    End Sub
#End Region

#Region "Map image and GPX import"
    ''' <summary>
    ''' Renders the map control at its current size into a bitmap and writes it out as PNG. Any
    ''' failure is logged and not shown to the user.
    ''' </summary>
    Private Sub SaveCurrentMapAsImageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCurrentMapAsImageToolStripMenuItem.Click

        'Save the current map view as a PNG image.
        Dim saveDialog As New SaveFileDialog()
        saveDialog.Filter = "PNG (*.png)|*.png"
        saveDialog.Title = "Save an Image File"
        Try
            If saveDialog.ShowDialog() = DialogResult.OK Then
                Using mapImage As New Bitmap(MapControl1.Width, MapControl1.Height)
                ' DrawToBitmap captures the control as drawn, using the bitmap's full area.
                MapControl1.DrawToBitmap(mapImage, New Rectangle(0, 0, mapImage.Width, mapImage.Height))
                mapImage.Save(saveDialog.FileName, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
        Catch ex As Exception
            log("!!Error in SaveCurrentMapAsImage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Using block disposes the dialog; cancelling exits without importing, and otherwise the
    ''' chosen path is handed to ImportGpxFile.
    ''' </summary>
    Private Sub ImportGPXToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportGPXToolStripMenuItem.Click

        'Let the user pick a GPX file and import it.
        Using openDialog As New OpenFileDialog() With {
            .CheckPathExists = True,
            .CheckFileExists = True,
            .AddExtension = True,
            .DefaultExt = "gpx",
            .ValidateNames = True,
            .Filter = "GPX Files (*.gpx)|*.gpx",
            .Title = "Open GPX File",
            .FilterIndex = 1,
            .RestoreDirectory = True
        }
            If openDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
            ImportGpxFile(openDialog.FileName, False, Nothing)
        End Using
    End Sub
#End Region


End Class
