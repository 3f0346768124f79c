Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports Newtonsoft.Json
Imports TncConnection

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter
    ''' <summary>
    ''' Checks the saved port name, applies the saved settings, opens the port, then starts gpsRead
    ''' on its own thread; returns False after logging and showing the error if any step fails.
    ''' </summary>
    Private Function connectGPS() As Boolean
        Try
            serialPorts = SerialPort.GetPortNames()
            ' GetPortNames lists only ports present now, so an empty or stale setting is rejected
            ' here and the port is never opened.
            If Array.IndexOf(serialPorts, My.Settings.gpsComport) = -1 Then
                Dim selected As String
                If My.Settings.gpsComport = "" Then selected = "selected" Else selected = My.Settings.gpsComport
                EventsList.Write("GPS serial port " & selected & " is not a valid serial port on this system. Please select a valid serial port for the GPS in Tools > Options > GPS.", EventSeverity.Error)
                Return False
            End If
            _GPSSerialPort.PortName = My.Settings.gpsComport
            _GPSSerialPort.BaudRate = My.Settings.gpsBaudrate
            _GPSSerialPort.DtrEnable = True
            _GPSSerialPort.RtsEnable = True
            ' A saved value that matches no case leaves the port's current parity as it was; the
            ' stop bits and handshake selects below do the same.
            Select Case My.Settings.gpsParity
                Case "None"
                    _GPSSerialPort.Parity = Parity.None
                Case "Even"
                    _GPSSerialPort.Parity = Parity.Even
                Case "Mark"
                    _GPSSerialPort.Parity = Parity.Mark
                Case "Odd"
                    _GPSSerialPort.Parity = Parity.Odd
                Case "Space"
                    _GPSSerialPort.Parity = Parity.Space
            End Select
            _GPSSerialPort.DataBits = My.Settings.gpsDatabits
            Select Case My.Settings.gpsStopbits
                Case 1
                    _GPSSerialPort.StopBits = StopBits.One
                Case 2
                    _GPSSerialPort.StopBits = StopBits.Two
                Case 0
                    _GPSSerialPort.StopBits = StopBits.One
            End Select
            Select Case My.Settings.gpsFlowControl
                Case "XonXoff"
                    _GPSSerialPort.Handshake = Handshake.XOnXOff
                Case "None"
                    _GPSSerialPort.Handshake = Handshake.None
                Case "Hardware"
                    _GPSSerialPort.Handshake = Handshake.RequestToSend
                Case "XonXoff & Hardware"
                    _GPSSerialPort.Handshake = Handshake.RequestToSendXOnXOff
            End Select
            ' DiscardNull stays at its default, False: Mono's SerialPort throws when it is set.
            ' ReadLine in gpsRead waits at most this long; the TimeoutException lets the loop
            ' check _GPScontinue again.
            _GPSSerialPort.ReadTimeout = My.Settings.serialportReadTimeout
            _GPSSerialPort.WriteTimeout = My.Settings.serialportWriteTimeout
            _GPSSerialPort.Open()
            ' Drops bytes buffered before the open, so the first ReadLine begins on fresh data.
            _GPSSerialPort.DiscardInBuffer()
            _GPSSerialPort.DiscardOutBuffer()
        Catch ex As Exception
            Log("!!Error in connectGPS: A problem occurred while connecting to the GPS: " & ex.Message)
            EventsList.Write("A problem occurred while connecting to the GPS: " & ex.Message, EventSeverity.Error)
            ' The failure may come after Open, so an open port is closed before returning False.
            If _GPSSerialPort.IsOpen Then disconnectGPS()
            Return False
        End Try
        Try
            _GPSreadThread = New Thread(AddressOf gpsRead)
            ' Set before Start so the new thread does not see a stale False and leave its loop at
            ' once.
            _GPScontinue = True
            _GPSreadThread.Start()
        Catch ex As Exception
            Log("!!Error in connectGPS: A problem occurred while creating the read thread: " & ex.Message)
            EventsList.Write("A problem occurred while connecting to the GPS: " & ex.Message, EventSeverity.Error)
            If _GPSSerialPort.IsOpen Then disconnectGPS()
            Return False
        End Try
        Log("ConnectGPS: GPS Connected " & My.Settings.gpsComport & " " & My.Settings.gpsBaudrate.ToString & " " & My.Settings.gpsDatabits.ToString & My.Settings.gpsParity & My.Settings.gpsStopbits.ToString)
        _gpsConnected = True
        GPSStatusLabel.Text = "GPS: On"
        ConnectGPSToolStripMenuItem.Text = "Disconnect GPS"
        Return success
    End Function

    ''' <summary>
    ''' Posts the action to the UI thread without waiting, because the read thread must not touch
    ''' controls. It skips the call once the form is disposed or has no handle, and logs a failure
    ''' that happens during shutdown.
    ''' </summary>
    Private Sub SafeBeginInvoke(ByVal action As System.Action)
        Try
            If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(action)
        Catch ex As Exception
            Log("SafeBeginInvoke: could not marshal to UI thread: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the background thread. It passes each line starting with "$" to processGPSSentence
    ''' on the UI thread and stops when _GPScontinue is cleared or the port is lost.
    ''' </summary>
    Private Sub gpsRead()
        Dim message As String
        While _GPScontinue
            Try
                message = _GPSSerialPort.ReadLine
                ' _GPScontinue is checked again because ReadLine may return after a disconnect has
                ' been requested; that line is dropped.
                If _GPScontinue AndAlso message.Length > 0 AndAlso CStr(message(0)) = "$" Then
                    ' A local copy of the line is captured by the lambda, so the value that runs
                    ' later on the UI thread is tied to this pass.
                    Dim sentence As String = message
                    SafeBeginInvoke(Sub() processGPSSentence(sentence))
                End If
            Catch ex As TimeoutException
            Catch ex As Exception When SerialPortHelpers.IsSerialPortLostException(ex)
                Dim portLostMessage As String = ex.Message
                ' The disconnect runs on the UI thread, and the loop ends right after posting it.
                ' The thread is then already finished, or about to finish, when disconnectGPS
                ' checks it.
                If _GPScontinue Then SafeBeginInvoke(
                        Sub()
                            Log("gpsRead: GPS serial port lost: " & portLostMessage)
                            disconnectGPS(True)
                            ' The variant that asks whether to keep notifying is shown when the
                            ' setting is True or empty.
                            If (My.Settings.disconnectMessage = True) Or (My.Settings.disconnectMessage = vbNullString) Then
                                EventsList.Write("The GPS device has become unavailable, the cable may have been disconnected, or the device may be malfunctioning. The connection to the GPS has been closed." & "||?Would you like to be notified each time a device is disconnected?", EventSeverity.Error, "DeviceDisconnectNotify")
                            Else
                                EventsList.Write("The GPS device has become unavailable, the cable may have been disconnected, or the device may be malfunctioning. The connection to the GPS has been closed.", EventSeverity.Error, "DeviceDisconnect")
                            End If
                        End Sub)
                Exit While
            Catch ex As ThreadAbortException
            Catch ex As Exception
                If _GPScontinue Then Log("!!Unexpected error in gpsRead: " & ex.GetType().Name & ": " & ex.Message)
                ' Pauses 250 ms so that an error which keeps repeating does not spin the loop.
                Thread.Sleep(250)
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Sorts one line of simulated serial input: a single GPS sentence goes to processGPSSentence,
    ''' and anything else is treated as an APRS packet from RF.
    ''' </summary>
    Public Sub processSerialDataWorker(ByVal message As String)
        Dim packet As String = ""
        Try
            ' An empty message makes Substring throw, and the Catch below reports it.
            If message.Substring(0, 1) = ControlChars.Lf Then message = message.Substring(1)
            Select Case message(0).ToString
                Case "$"
                    ' A second "$" means two sentences were run together; such a line is dropped
                    ' instead of parsed.
                    If message.Substring(1).IndexOf("$") = -1 Then
                        CommMonitor.Write(message, CommMonitor.CommType.GPSread)
                        processGPSSentence(message)
                    End If
                Case Else 'Process as regular APRS message
                    packet = message
                    CommMonitor.Write(packet, CommMonitor.CommType.TNCread)
                    If My.Settings.tncType = "Yaesu_FTM-400_(RX_only)" Then
                        Dim assembled As String = Nothing
                        ' Returns without processing while the reassembler still waits for more
                        ' fragments.
                        If Not _simulationYaesuReassembler.TryAssemble(packet, assembled) Then Return
                        packet = assembled
                    End If
                    processAPRSSentence(packet, dataSource.RF, 0)
            End Select
        Catch ex As Exception
            ' In the "$" branch packet stays empty, so the raw message is reported instead.
            ReportPacketProcessingFailure("processSerialDataWorker", If(packet <> "", packet, message), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the exception, then records it against the sender when the packet has a usable header.
    ''' For example, "N0CALL&gt;APRS:..." has "&gt;" at 6 and ":" at 11, which gives the callsign
    ''' "NØCALL".
    ''' </summary>
    Private Sub ReportPacketProcessingFailure(ByVal workerName As String, ByVal packet As String, ByVal ex As Exception)
        Log("!!Error in " & workerName & ": " & ex.GetType().Name & ": " & ex.Message & " Packet: " & packet)
        Try
            Dim headerCloseIndex As Integer = packet.IndexOf(">"c)
            Dim callsignDelimiterIndex As Integer = packet.IndexOf(":"c)
            ' Skips text with no ">" after the first character, or with no ":" after the ">",
            ' because IndexOf returns -1 when it is missing.
            If headerCloseIndex <= 0 OrElse callsignDelimiterIndex < headerCloseIndex Then Return 'looks like a bogus packet, skip
            ' The zero is swapped for Ø in the same way before the callsign is passed to
            ' updatePacketError.
            Dim callsign As String = packet.Substring(0, headerCloseIndex).Replace("0", "Ø").ToUpper
            updatePacketError(callsign, packet, "Exception while processing packet: " & ex.Message)
        Catch loggingEx As Exception
            Log("!!Error in ReportPacketProcessingFailure: " & loggingEx.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the read thread and closes the port, then resets the status label and menu text.
    ''' isPortLost is True when gpsRead calls this after the device has disappeared.
    ''' </summary>
    Public Function disconnectGPS(Optional ByVal isPortLost As Boolean = False) As Boolean
        ' In the port-lost case the read loop may be inside ReadLine -- Join can't stop it.
        Dim gpsReadThreadJoinTimeout As New TimeSpan(0, 0, 2)
        ' Clearing the flag first makes the read loop stop as soon as any blocked call returns.
        If isPortLost Then _GPScontinue = False
        Try
            If _GPSreadThread.IsAlive Then
                _GPScontinue = False
                ' Waits up to two seconds for the loop to see the cleared flag; after that the
                ' thread is aborted, which gpsRead catches without logging.
                If Not _GPSreadThread.Join(gpsReadThreadJoinTimeout) Then _GPSreadThread.Abort()
            End If
            If _GPSSerialPort.IsOpen Then
                ' Port already gone; DiscardInBuffer throws and would block closing the handle.
                If Not isPortLost Then _GPSSerialPort.DiscardInBuffer()
                _GPSSerialPort.Close()
            End If
        Catch ex As Exception
            ' After a device is removed, a failure to close is expected, so it is only logged; in
            ' other cases the user gets a warning.
            If isPortLost Then
                Log("disconnectGPS: closing the lost port failed (expected after device removal): " & ex.Message)
            Else
                EventsList.Write("A problem occurred while shutting down the GPS: " & ex.Message, EventSeverity.Warning)
            End If
        End Try
        ' A port object that could not be closed after the device was lost is replaced, so a later reconnect starts with a fresh one.
        If isPortLost AndAlso _GPSSerialPort.IsOpen Then
            _GPSSerialPort = New SerialPort()
        End If
        Log("disconnectGPS: GPS disconnected")
        _gpsConnected = False
        GPSStatusLabel.Text = "GPS: Off"
        ConnectGPSToolStripMenuItem.Text = "Connect GPS"
        Return success
    End Function
    ''' <summary>
    ''' Turns the two coordinate fields into decimal degrees; the third argument is True for
    ''' latitude and False for longitude. Both outputs are set to 0 unless both conversions succeed,
    ''' so a valid latitude is also cleared when the longitude is bad.
    ''' </summary>
    Private Function TryReadGpsPosition(ByVal latitudeField As String, ByVal latitudeHemisphere As String, ByVal longitudeField As String, ByVal longitudeHemisphere As String, ByRef latitude As Double, ByRef longitude As Double, ByVal sentence As String) As Boolean
        ' Some units report invalid coordinates; such positions are rejected and zeroed.
        If functions.TryConvertToDecimalDegrees(latitudeField, latitudeHemisphere, True, latitude) AndAlso functions.TryConvertToDecimalDegrees(longitudeField, longitudeHemisphere, False, longitude) Then
            Return True
        End If
        latitude = 0
        longitude = 0
        Log("processGPSSentence: ignored a GPS position that is not a valid coordinate: " & sentence.TrimEnd)
        Return False
    End Function

    ' Time of the last GPS fix taken, and the satellites of the GSV sentences read so far.
    Private _lastGpsFixUtc As DateTime = DateTime.MinValue
    Private _gpsSatellites As List(Of SatInfo)

    ''' <summary>
    ''' Reads one NMEA sentence from the GPS or the TNC's GPS passthrough: $xxRMC gives position, speed
    ''' and course, $xxGGA position and altitude, $xxGSV the satellites for the GPS window. A sentence
    ''' with a wrong checksum or without a valid fix changes nothing.
    ''' </summary>
    Public Sub processGPSSentence(ByVal sentence As String)
        Dim text As String = sentence.Trim()
        Dim checksumAt As Integer = text.LastIndexOf("*"c)
        If checksumAt > 0 Then
            Dim checksum As Integer = 0
            For Each character As Char In text.Substring(1, checksumAt - 1)
                checksum = checksum Xor AscW(character)
            Next
            If Not String.Equals(text.Substring(checksumAt + 1), checksum.ToString("X2"), StringComparison.OrdinalIgnoreCase) Then
                Log("processGPSSentence: checksum error, ignored: " & text)
                Return
            End If
            text = text.Substring(0, checksumAt)
        End If
        Dim fields As String() = text.Split(","c)
        If fields(0).Length <> 6 Then Return
        Dim latitude, longitude, value As Double
        Select Case fields(0).Substring(3)
            Case "RMC"
                ' Status "A" is a valid fix, "V" a receiver warning. Speed is in knots.
                If fields.Length < 9 OrElse fields(2) <> "A" OrElse Not TryReadGpsPosition(fields(3), fields(4), fields(5), fields(6), latitude, longitude, sentence) Then Return
                ApplyGpsFix(latitude, longitude, _myAltitude, If(TryParseWeatherNumber(fields(7), value), value * KnotsToMph, 0), If(TryParseWeatherNumber(fields(8), value), value, -1))
            Case "GGA"
                ' Fix quality 0 is no fix. The altitude is in metres.
                If fields.Length < 10 OrElse fields(6) = "" OrElse fields(6) = "0" OrElse Not TryReadGpsPosition(fields(2), fields(3), fields(4), fields(5), latitude, longitude, sentence) Then Return
                ApplyGpsFix(latitude, longitude, If(TryParseWeatherNumber(fields(9), value), value * FeetPerMetre, _myAltitude), -1, -1)
            Case "GSV"
                ' Sentence n of total, then four fields (PRN, elevation, azimuth, SNR) per satellite.
                If fields.Length < 4 Then Return
                If fields(2) = "1" OrElse _gpsSatellites Is Nothing Then _gpsSatellites = New List(Of SatInfo)
                For index As Integer = 4 To fields.Length - 4 Step 4
                    _gpsSatellites.Add(New SatInfo With {.PrnId = CInt(Val(fields(index))), .Elevation = CInt(Val(fields(index + 1))), .Azimuth = CInt(Val(fields(index + 2))), .Snr = CInt(Val(fields(index + 3)))})
                Next
                If fields(2) = fields(1) Then GPSData.UpdateSatellites(_gpsSatellites)
        End Select
    End Sub

    ''' <summary>
    ''' Takes a GPS fix as my position. A fix that would mean moving faster than gpsRateLimitMaxSpeedKmh
    ''' since the last one is a glitch and is dropped. Below gpsMinimumSpeedMilesPerHour I stand still:
    ''' speed 0, heading kept. A move shorter than gpsMinimumDistanceMiles is jitter and leaves the
    ''' position and the map alone. speedMph and course are -1 when the sentence has none.
    ''' </summary>
    Private Sub ApplyGpsFix(latitude As Double, longitude As Double, altitudeFeet As Double, speedMph As Double, course As Double)
        Dim movedKm As Double = ComputeGreatCircleDistanceKm(_myLatitude, _myLongitude, latitude, longitude)
        If _lastGpsFixUtc <> DateTime.MinValue AndAlso movedKm > My.Settings.gpsRateLimitMaxSpeedKmh * (DateTime.UtcNow - _lastGpsFixUtc).TotalHours Then
            Log("processGPSSentence: ignored a GPS position " & movedKm.ToString("F1") & " km away from the last one")
            Return
        End If
        _lastGpsFixUtc = DateTime.UtcNow
        _myAltitude = altitudeFeet
        If speedMph >= 0 Then
            _mySpeed = If(speedMph < My.Settings.gpsMinimumSpeedMilesPerHour, 0, CInt(speedMph))
            If _mySpeed > 0 AndAlso course >= 0 Then _myHeading = course
        End If
        If convertKilometersToMiles(movedKm) >= My.Settings.gpsMinimumDistanceMiles Then
            _myLatitude = latitude
            _myLongitude = longitude
            If My.Settings.mapShowMyPosition Then mapMyStation()
            If My.Settings.mapCenterOnMyPosition Then MapControl1.Position = New PointLatLng(latitude, longitude)
        End If
        GPSData.UpdatePosition(_myLatitude, _myLongitude, _myAltitude, _mySpeed, _myHeading)
        SendSmartBeaconsIfDue()
    End Sub
End Class
