' Turns the station's position into APRS beacons and sends APRS text messages and acks, either to
' the APRS-IS network or over RF through a numbered TNC. A beacon pass builds one position
' snapshot, picks a wire format and options per schedule, encodes each distinct combination only
' once, then hands the result to SendBeaconToDestination. Outgoing messages get a fixed layout in
' sendMessage, and ResendMessage plus RetryTimer_Tick share _pendingRetries to resend on a delay
' schedule until the message times out. The same file also holds timer start/stop helpers and a
' map-to-PNG export.
Imports System.Globalization

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter


#Region "message"
#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles
#End Region

#Region "TNC Packet Algorithms"

    ''' <summary>
    ''' Sends one beacon per schedule in the list and marks each schedule as sent. When
    ''' restartTimers is true, the Finally block restarts every schedule's timer. That also happens
    ''' after the early Return for a missing position and after an exception, so a failure never
    ''' leaves beaconing stopped.
    ''' </summary>
    Private Sub SendPositionBeaconTo(schedules As IList(Of BeaconSchedule), restartTimers As Boolean)
        Dim beaconSent As Boolean = False
        Try
            Dim posData = BuildPositionReportData()
            If posData Is Nothing OrElse schedules.Count = 0 Then Return

            ' Encode once per distinct wire format requested (a format may produce
            ' different payloads for APRS-IS vs TNCs).
            Dim encoded As New Dictionary(Of String, EncodedPosition)(StringComparer.Ordinal)

            For Each sched In schedules
                Dim format As BeaconPositionFormat = BeaconPositionFormat.Uncompressed
                Dim micEStatus As MicEStatus = MicEStatus.EnRoute

                ' APRS-IS schedules keep the defaults set just above. Only a TNC destination reads
                ' its own format and Mic-E status, using the enum's integer value as the TNC
                ' number.
                If sched.Destination <> BeaconDestination.AprsIs Then ResolveTncBeaconFormat(CInt(sched.Destination), format, micEStatus)


                ' posData is one shared object that each pass of the loop changes. These flags
                ' must be set before the cache key is built, because the encoded payload depends
                ' on them.
                If sched.Destination = BeaconDestination.AprsIs Then
                    posData.IncludeAltitude = TncSettings.AprsIsBeaconIncludesAltitude
                    posData.IncludeCourseSpeed = TncSettings.AprsIsBeaconIncludesCourseSpeed
                Else
                    Dim tncConfig = TncSettings.Load(CInt(sched.Destination))
                    posData.IncludeAltitude = tncConfig.BeaconIncludesAltitude
                    posData.IncludeCourseSpeed = tncConfig.BeaconIncludesCourseSpeed
                End If

                ' The key covers every input that changes the encoding. For example, format value
                ' 2, status 1, altitude on and course off give "2:1:True:False". Schedules with
                ' equal keys reuse one EncodedPosition instead of encoding again.
                Dim cacheKey = CInt(format).ToString(CultureInfo.InvariantCulture) & ":" & CInt(micEStatus).ToString(CultureInfo.InvariantCulture) & ":" & posData.IncludeAltitude.ToString(CultureInfo.InvariantCulture) & ":" & posData.IncludeCourseSpeed.ToString(CultureInfo.InvariantCulture)
                Dim pos As EncodedPosition = Nothing
                If Not encoded.TryGetValue(cacheKey, pos) Then
                    pos = PositionEncoder.Encode(posData, format, micEStatus)
                    encoded(cacheKey) = pos
                End If

                ' Skip the send when nothing was encoded, but still advance this schedule.
                If pos IsNot Nothing Then
                    functions.Log($"sendPositionBeacon: {format} packet {If(pos.Destination, toCallVersionNumber)}:{pos.InfoField} to {BeaconDestinationName(sched.Destination)}")
                    If SendBeaconToDestination(sched.Destination, pos) Then beaconSent = True
                End If
                ' This runs even when nothing was encoded or the send returned False. The schedule
                ' still records the position and heading it last handled.
                sched.MarkSent(_myLatitude, _myLongitude, _myHeading)
            Next
        Catch ex As Exception
            functions.Log("!!Error in sendPositionBeacon: " & ex.Message)
        Finally
            If restartTimers Then
                For Each sched In schedules
                    sched.Start()
                Next
            End If
        End Try

        ' The sound plays only if at least one destination reported a successful send.
        If My.Settings.soundTXBeaconEnabled And beaconSent Then play(My.Settings.soundTXBeacon, False)
    End Sub


    ''' <summary>
    ''' Returns True only when a packet was handed off. It returns False when the APRS-IS link is
    ''' down, the iGate isn't logged in, or the TNC isn't connected.
    ''' </summary>
    Private Function SendBeaconToDestination(destination As BeaconDestination, position As EncodedPosition) As Boolean
        If destination = BeaconDestination.AprsIs Then
            If Not _APRSISConnected OrElse Not _iGateLoggedIn Then Return False
            ' The line takes the form CALL>DEST,TCPIP*:info. "Ø" is replaced with "0" in the
            ' callsign, and the encoder's destination is used when it gave one, else
            ' toCallVersionNumber.
            APRSISWrite(My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & If(position.Destination, toCallVersionNumber) & ",TCPIP*:" & position.InfoField)
            Return True
        End If
        Dim tncNumber As Integer = CInt(destination)
        If Not IsTncConnectedFor(tncNumber) Then Return False
        Return TransmitOnRf(BuildRfPacket(position.InfoField, tncNumber, position.Destination), TncPacketKind.Beacon, tncNumber)
    End Function


    ''' <summary>
    ''' Both results come back through ByRef. GetBeaconFormat reports through miceUnavailable when
    ''' it had to fall back from Mic-E.
    ''' </summary>
    Private Sub ResolveTncBeaconFormat(tncNumber As Integer, ByRef format As BeaconPositionFormat, ByRef micEStatus As MicEStatus)
        Dim settings = TncSettings.Load(tncNumber)
        Dim miceUnavailable As Boolean = False
        format = settings.GetBeaconFormat(miceUnavailable)
        micEStatus = settings.MicEStatusSetting
        ' HashSet.Add returns True only the first time a number is added. So the fallback warning
        ' is written once per TNC for as long as _reportedMicEUnavailable keeps it.
        If miceUnavailable AndAlso _reportedMicEUnavailable.Add(tncNumber) Then EventsList.Write(settings.ShortNameWithLabel & " can't send Mic-E beacons, so it is sending standard beacons. You can change this in Options > " & settings.ShortName & ".", EventSeverity.Warning)
    End Sub

    Private Function BuildPositionReportData() As PositionReportData
        ' Returns Nothing when either coordinate is exactly zero or the callsign is still the
        ' default, and the caller then sends nothing.
        If _myLatitude = 0 OrElse _myLongitude = 0 OrElse My.Settings.aprsMyCallsign = "NØCALL" Then Return Nothing

        ' The symbol table is the first character and the symbol code is the last. "/>" gives '/'
        ' and '>'. A single "\" gives '\' with the default code '>', and an empty setting gives
        ' '/' and '>'.
        Dim symbol As String = If(My.Settings.aprsMySymbol, String.Empty)
        Return New PositionReportData With {
            .Latitude = _myLatitude,
            .Longitude = _myLongitude,
            .CourseDegrees = _myHeading,
            .SpeedKnots = functions.convertMilesToKnots(_mySpeed),
            .AltitudeFeet = _myAltitude,
            .SymbolTable = If(symbol.Length >= 1, symbol.Chars(0), "/"c),
            .SymbolCode = If(symbol.Length >= 2, symbol.Chars(symbol.Length - 1), ">"c),
            .Comment = If(My.Settings.aprsMyPositionText, String.Empty),
            .IsGpsFixCurrent = _gpsConnected OrElse My.Settings.gpsPassthrough
        }
    End Function


    ''' <summary>
    ''' Settings are reloaded before each schedule is stopped. If the schedule list hasn't been
    ''' built yet, only the flag and label change.
    ''' </summary>
    Public Sub DisableBeaconing()
        _beaconingEnabled = False
        If _beaconSchedules IsNot Nothing Then
            LoadBeaconScheduleSettings()
            For Each sched In _beaconSchedules
                sched.Stop()
            Next
        End If
        UpdateBeaconStatusLabel()
        functions.Log("DisableBeaconing: Disabled beaconing")
    End Sub


    Public Sub EnableBeaconing()
        _beaconingEnabled = True
        ' With no schedule list built yet, only the flag and the status label change.
        If _beaconSchedules Is Nothing Then
            UpdateBeaconStatusLabel()
            Return
        End If
        LoadBeaconScheduleSettings()
        For Each sched In _beaconSchedules
            If sched.IsEnabled Then
                sched.Start()
                ' Seeding gives the schedule a starting position to compare against when none was
                ' recorded yet.
                sched.SeedLastPositionIfUnset(_myLatitude, _myLongitude, _myHeading)
            Else
                sched.Stop()
            End If
        Next
        UpdateBeaconStatusLabel()
        functions.Log("EnableBeaconing: Enabled beaconing: " & DescribeBeaconSchedules())
    End Sub


    ''' <summary>
    ''' Stopping first means repeated calls restart the countdown rather than stacking. Errors from
    ''' stopping are ignored so that the restart still happens.
    ''' </summary>
    Public Sub enableCleanupTimer()
        Try
            Timer2.Stop()
            Timer2.Enabled = False
        Catch ex As Exception
        End Try
        ' 60000 ms is one minute between ticks.
        Timer2.Interval = 60000
        Timer2.Enabled = True
        Timer2.Start()
        functions.Log("Started the cleanup timer")
    End Sub


    Public Sub enableMemoryCleanupTimer()
        Try
            Timer4.Stop()
            Timer4.Enabled = False
        Catch ex As Exception
        End Try
        ' 1,200,000 ms is twenty minutes between ticks.
        Timer4.Interval = 1200000
        Timer4.Enabled = True
        Timer4.Start()
    End Sub

    Public Sub disableCleanupTimer()
        Try
            Timer2.Stop()
            Timer2.Enabled = False
        Catch ex As Exception
            functions.Log("!!Error in disableCleanupTimer: Could not disable the cleanup timer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends nothing if the callsign or message is empty. The addressee is cut or padded to exactly
    ''' nine characters, so "N0ABC" becomes "N0ABC" plus four spaces.
    ''' </summary>
    Public Sub sendMessage(Callsign As String, Message As String, Number As String, source As dataSource, tncNumber As Integer, AutoAnswer As Boolean, ByVal Optional isRetry As Boolean = False)
        If Callsign <> "" And Message <> "" Then

            If Callsign.Length > 9 Then
                Callsign = Callsign.Substring(0, 9)
            End If
            If Callsign.Length < 9 Then
                Callsign = Callsign.PadRight(9, Convert.ToChar(" "))
            End If
            If AutoAnswer = True Then
                ' The "AA:" prefix is added before the length limit is applied, so it counts
                ' toward MaximumMessageBytes.
                Message = "AA:" & Message
            End If
            If Message.Length > MaximumMessageBytes Then
                Message = Message.Substring(0, MaximumMessageBytes)
            End If

            Dim packet As String
            ' Auto-answers and messages without a number get no "{number" suffix. For example,
            ' ":N0ABC    :hi{12" carries number 12, while ":N0ABC    :hi" carries none.
            If AutoAnswer = True Or Number = "" Then
                packet = ":" & Callsign & ":" & Message
            Else
                packet = ":" & Callsign & ":" & Message & "{" & Number
                ' The packet uses the caller's Number. The stored counter only advances and is
                ' saved on first sends, and it wraps back to 1 past MaxMessageNumber, so retries
                ' never use up a number.
                If Not isRetry Then
                    _messageNumber = _messageNumber + 1
                    If _messageNumber > MaxMessageNumber Then _messageNumber = 1
                    My.Settings.messagingMessageCounter = _messageNumber
                    My.Settings.Save()
                End If
            End If

            If source = dataSource.APRSIS Then
                If _APRSISConnected = True And _iGateLoggedIn = True Then
                    APRSISWrite(My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & packet)
                    functions.Log("sendMessage via APRS-IS: " & My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & packet)
                Else
                    EventsList.Write("Could not send message " & packet & ". APRS-IS not connected or logged in with passcode. Please connect to APRS-IS with correct passcode and try again.", EventSeverity.Error)
                End If
            Else
                ' For RF the packet gets no destination of its own, so BuildRfPacket is passed
                ' Nothing.
                If IsTncConnectedFor(tncNumber) Then
                    functions.Log("sendMessage via " & TncDisplayName(tncNumber) & ": " & packet)
                    TransmitOnRf(BuildRfPacket(packet, tncNumber, Nothing), TncPacketKind.Message, tncNumber)
                Else
                    EventsList.Write("Could not send message " & packet & ". " & TncDisplayName(tncNumber) & " is not connected. Please connect it and try again.", EventSeverity.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the timed-out and rejected flags and saves the store before resending, so the Sent
    ''' folder shows the message as pending again.
    ''' </summary>
    Public Sub ResendMessage(msg As AprsMessage)
        msg.IsTimedOut = False
        msg.IsRejected = False
        MessageStore.Save()
        MessagingForm.OnStoreChanged(MessageFolder.Sent)

        ' Re-use the original message's transmit source and TNC port so a failed
        ' message is retried the same way it was originally sent.
        Dim retrySource As dataSource = If(msg.Via = MessageChannel.APRSIS, dataSource.APRSIS, dataSource.TNC)
        ' The entry is registered before the first resend. It replaces any entry with the same
        ' callsign and number and starts the count at zero, with the first wait taken from
        ' RetryDelays(0).
        _pendingRetries(PendingRetryKey(msg.ToCall, msg.MsgNumber)) = New PendingRetry With {
            .ToCall = msg.ToCall,
            .Body = msg.Body,
            .MsgNumber = msg.MsgNumber,
            .Source = retrySource,
            .TncNumber = msg.TncPort,
            .RetryCount = 0,
            .NextRetryAt = DateTime.Now.AddSeconds(RetryDelays(0))
        }

        ' isRetry is True here so the message counter is not advanced for a number that was
        ' already used.
        sendMessage(msg.ToCall, msg.Body, msg.MsgNumber, retrySource, msg.TncPort, False, True)
    End Sub

    Public Sub CancelPendingRetry(msg As AprsMessage)
        _pendingRetries.Remove(PendingRetryKey(msg.ToCall, msg.MsgNumber))
    End Sub

    Private Sub RetryTimer_Tick(sender As Object, e As EventArgs)
        ' The loop walks a snapshot from ToList, because entries are removed from _pendingRetries
        ' while iterating.
        For Each kvp In _pendingRetries.ToList()
            Dim retry = kvp.Value
            If DateTime.Now < retry.NextRetryAt Then Continue For

            ' After five resends, the next due tick drops the entry and marks the message timed
            ' out instead of sending again.
            If retry.RetryCount >= 5 Then
                _pendingRetries.Remove(kvp.Key)
                MessageStore.TimeoutMessage(retry.MsgNumber)
                MessagingForm.OnStoreChanged(MessageFolder.Sent)
            Else
                sendMessage(retry.ToCall, retry.Body, retry.MsgNumber, retry.Source, retry.TncNumber, False, True)
                retry.RetryCount += 1
                ' Each resend bumps the count and waits RetryDelays(count), clamped to the last
                ' element. After the first resend the wait is RetryDelays(1), and if the array is
                ' shorter than the count, the last delay repeats.
                Dim delayIndex = Math.Min(retry.RetryCount, RetryDelays.Length - 1)
                retry.NextRetryAt = DateTime.Now.AddSeconds(RetryDelays(delayIndex))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds an ack with the same nine-character addressee rule as sendMessage. For example, N0ABC
    ''' and number 12 give ":N0ABC    :ack12", which goes to APRS-IS or the given TNC.
    ''' </summary>
    Private Sub sendAck(Callsign As String, msgNumber As String, source As dataSource, tncNumber As Integer)
        If Callsign <> "" Then
            If Callsign.Length > 9 Then
                Callsign = Callsign.Substring(0, 9)
            End If
            If Callsign.Length < 9 Then
                Callsign = Callsign.PadRight(9, Convert.ToChar(" "))
            End If

            Dim packet As String
            packet = ":" & Callsign & ":ack" & msgNumber
            functions.Log("sendAck packet: " & packet)
            If source = dataSource.APRSIS Then
                If _APRSISConnected = True And _iGateLoggedIn = True Then
                    APRSISWrite(My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & packet)
                    functions.Log("sendAck via APRS-IS: " & My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & toCallVersionNumber & ",TCPIP*:" & packet)
                Else
                    EventsList.Write("Could not send ACK message " & packet & ". APRS-IS not connected or logged in with passcode. Please connect to APRS-IS with correct passcode and try again.", EventSeverity.Error)
                End If
            Else
                If IsTncConnectedFor(tncNumber) Then
                    functions.Log("sendAck via " & TncDisplayName(tncNumber) & ": " & packet)
                    TransmitOnRf(BuildRfPacket(packet, tncNumber, Nothing), TncPacketKind.Ack, tncNumber)
                Else
                    EventsList.Write("Could not send ACK message " & packet & ". " & TncDisplayName(tncNumber) & " is not connected. Please connect it and try again.", EventSeverity.Error)
                End If
            End If
        End If
    End Sub

#End Region

    ' AX.25 and TNC-2 spec states a maximum payload of 256 bytes, however some implementations are
    ' limited. Kantronics TNC-2 (KAM XL) users state a practical limit of ~128 characters/bytes,
    ' and APRS-IS enforces a limit of 157 characters in compliance with the APRS specification:
    ' http://www.aprs-is.net/Connecting.aspx
    ' If trying to support both APRS-IS and packet radio then the maximum payload is 67 characters.

#Disable Warning IDE1006 ' Naming Styles

#Enable Warning IDE1006 ' Naming Styles


    ''' <summary>
    ''' Renders the map control into a bitmap of its current size and writes it as PNG to the chosen
    ''' file. Failures from the dialog, drawing or saving are logged rather than shown, and both
    ''' Using blocks dispose their objects either way.
    ''' </summary>
    Private Sub SaveCurrentMapAsImageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCurrentMapAsImageToolStripMenuItem.Click
        Using sfd As New SaveFileDialog()
        sfd.Filter = "PNG (*.png)|*.png"
        sfd.Title = "Save an Image File"

        Try
            If sfd.ShowDialog() = DialogResult.OK Then
                Using bMap As New Bitmap(MapControl1.Width, MapControl1.Height)
                MapControl1.DrawToBitmap(bMap, New System.Drawing.Rectangle(0, 0, bMap.Width, bMap.Height))
                bMap.Save(sfd.FileName, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
        Catch ex As Exception
            functions.Log("!!Error in SaveCurrentMapAsImage: " & ex.Message)
        End Try
        End Using
    End Sub
End Class
