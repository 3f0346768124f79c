Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.ApplicationSettings
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ' Reassembles Yaesu packets before APRS parsing.

#Region "GPS"

#Region "Global Variables"

    ' The Threads

    ' The Serial Ports

    ' Thread Control

    ' Status Flags

#End Region

#Region "Connect GPS"

    Private Function connectGPS() As Boolean
        Try
            '   get the Serial Ports on the computer
            serialPorts = IO.Ports.SerialPort.GetPortNames()

            ' IndexOf also returns -1 when the setting is empty, so an unset port takes this
            ' branch.
            If Array.IndexOf(serialPorts, My.Settings.gpsComport) = -1 Then
                'The comPort in the settings file is not found on the system
                'so exit with messages
                Dim selectText As String = ""
                If My.Settings.gpsComport = "" Then
                    selectText = "selected"
                Else
                    selectText = My.Settings.gpsComport
                End If
                EventsList.Write("GPS serial port " & selectText & " is not a valid serial port on this system. Please select a valid serial port for the GPS in Tools > Options > GPS.", EventSeverity.Error)
                ' Nothing converts to False in a Boolean function.
                Return Nothing
            Else
                _GPSSerialPort.PortName = My.Settings.gpsComport
                _GPSSerialPort.BaudRate = My.Settings.gpsBaudrate
                _GPSSerialPort.DtrEnable = True
                _GPSSerialPort.RtsEnable = True
                ' A setting value not listed in these Select blocks leaves the port's current
                ' value unchanged.
                Select Case My.Settings.gpsParity
                    Case "None"
                        _GPSSerialPort.Parity = IO.Ports.Parity.None
                    Case "Even"
                        _GPSSerialPort.Parity = IO.Ports.Parity.Even
                    Case "Mark"
                        _GPSSerialPort.Parity = IO.Ports.Parity.Mark
                    Case "Odd"
                        _GPSSerialPort.Parity = IO.Ports.Parity.Odd
                    Case "Space"
                        _GPSSerialPort.Parity = IO.Ports.Parity.Space
                End Select
                _GPSSerialPort.DataBits = My.Settings.gpsDatabits
                Select Case My.Settings.gpsStopbits
                    Case 1
                        _GPSSerialPort.StopBits = IO.Ports.StopBits.One
                    Case 2
                        _GPSSerialPort.StopBits = IO.Ports.StopBits.Two
                    Case 0
                        _GPSSerialPort.StopBits = IO.Ports.StopBits.None
                End Select
                Select Case My.Settings.gpsFlowControl
                    Case "XonXoff"
                        _GPSSerialPort.Handshake = IO.Ports.Handshake.XOnXOff
                    Case "None"
                        _GPSSerialPort.Handshake = IO.Ports.Handshake.None
                    Case "Hardware"
                        _GPSSerialPort.Handshake = IO.Ports.Handshake.RequestToSend
                    Case "XonXoff & Hardware"
                        _GPSSerialPort.Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
                End Select
                'Bug in SerialPort Class: If set to true then the BytesToRead returns true with noting to read
                _GPSSerialPort.DiscardNull = False
                ' Set the read/write timeouts
                _GPSSerialPort.ReadTimeout = My.Settings.serialportReadTimeout
                _GPSSerialPort.WriteTimeout = My.Settings.serialportWriteTimeout
                ' Open must run after all settings are applied; the discards below need an open
                ' port.
                _GPSSerialPort.Open()

                ' Clear stale bytes from any previous session so they do not merge with the first
                ' NMEA sentence and cause it to fail the 'exactly one $' check.
                _GPSSerialPort.DiscardInBuffer()
                _GPSSerialPort.DiscardOutBuffer()
            End If
        Catch ex As Exception
            Log("!!Error in connectGPS: A problem occurred while connecting to the GPS: " & ex.Message)
            EventsList.Write("A problem occurred while connecting to the GPS: " & ex.Message, EventSeverity.Error)
            ' Open may have succeeded before a later step threw, so the port is closed here to
            ' keep it from staying locked.
            If _GPSSerialPort.IsOpen Then
                disconnectGPS()
            End If
            Return False
        End Try
        Try
            _GPSreadThread = New Thread(AddressOf gpsRead)
            ' The flag must be True before Start, or the read loop would exit at once.
            _GPScontinue = True
            _GPSreadThread.Start()
        Catch ex As Exception
            Log("!!Error in connectGPS: A problem occurred while creating the read thread: " & ex.Message)
            EventsList.Write("A problem occurred while connecting to the GPS: " & ex.Message, EventSeverity.Error)
            If _GPSSerialPort.IsOpen Then
                disconnectGPS()
            End If
            Return Nothing
        End Try

        Log("ConnectGPS: GPS Connected " & My.Settings.gpsComport & " " & My.Settings.gpsBaudrate.ToString & " " & My.Settings.gpsDatabits.ToString & My.Settings.gpsParity & My.Settings.gpsStopbits.ToString)
        _gpsConnected = True
        GPSStatusLabel.Text = "GPS: On"
        ConnectGPSToolStripMenuItem.Text = "Disconnect GPS"
        Return success
    End Function

#End Region

#Region "Serial GPS Processing"
    'Whenever possible, use SafeBeginInvoke instead of BeginInvoke. SafeBeginInvoke uses try/catch in case the ReaderThread
    ' tried to send data to the main thread after the user already closed the form.

    Private Sub SafeBeginInvoke(ByVal action As Action)
        Try
            ' BeginInvoke throws if the handle does not exist yet or the form is disposed, so the
            ' call is skipped in those cases.
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(action)
            End If
        Catch ex As Exception
            Log("SafeBeginInvoke: could not marshal to UI thread: " & ex.Message)
        End Try
    End Sub

    Private Sub gpsRead()
        'input the Serial Port
        Dim line As String = ""
        Do While _GPScontinue
            Try
                line = _GPSSerialPort.ReadLine
                ' An empty line is most likely because the GPS connection is unplugged.
                If _GPScontinue Then
                    ' Only lines starting with "$" are forwarded; anything else read from this
                    ' port is dropped here, so the TNC branch in processSerialDataWorker is never
                    ' reached from this thread.
                    If line.Length > 0 AndAlso line.Chars(0) = "$"c Then
                        Dim l As String = line
                        ' The line is copied into a local so that each queued delegate keeps its
                        ' own sentence rather than the loop variable, which the next ReadLine
                        ' overwrites.
                        SafeBeginInvoke(Sub() processSerialDataWorker(l))
                    End If
                End If
            Catch timeoutException As TimeoutException
                ' Timeouts are expected so we can loop and check the status flags.
            Catch serialError As Exception When SerialPortHelpers.IsSerialPortLostException(serialError)
                ' Expected when the GPS device is unplugged; hand the shutdown to the UI thread
                ' and stop reading.
                Dim errorMessage = serialError.Message
                If _GPScontinue Then
                    SafeBeginInvoke(Sub() handleGpsPortLost(errorMessage))
                End If
                ' The loop stops after a lost port; handleGpsPortLost does the cleanup on the UI
                ' thread.
                Exit Do
            Catch ex As Threading.ThreadAbortException
                ' Expected when the app is shutting down
            Catch ex As Exception
                ' Unexpected error. Sleep to prevent hammering the UI/CPU with errors.
                If _GPScontinue Then
                    Log("!!Unexpected error in gpsRead: " & ex.GetType().Name & ": " & ex.Message)
                End If
                ' The 250 ms pause keeps a repeating error from filling the log in a tight loop.
                Threading.Thread.Sleep(250)
            End Try
        Loop
    End Sub

    Public Sub processSerialDataWorker(ByVal message As String)
        Dim packetTrace = ""
        Try
            'If message begins with linefeed then strip it off
            If message.Substring(0, 1) = Chr(10) Then 'linefeed
                message = message.Substring(1)
            End If

            'Determine source of message (TNC or GPS) based on the first character in the first line.
            Select Case message.Chars(0).ToString
                Case "$"
                    'Just in case 2 consecutive records got read, check that there is only 1 line of text
                    If message.Substring(1).IndexOf("$") = -1 Then
                        CommMonitor.Write(message, CommMonitor.CommType.GPSread)
                        processGPSSentence(message)
                    End If
                Case Else    'it's TNC data
                    packetTrace = message
                    CommMonitor.Write(packetTrace, CommMonitor.CommType.TNCread)

                    If My.Settings.tncType = "Yaesu_FTM-400_(RX_only)" Then
                        Dim assembledPacket As String = Nothing
                        ' False means the packet is still incomplete; nothing is parsed until the
                        ' reassembler returns a whole packet.
                        If Not _simulationYaesuReassembler.TryAssemble(packetTrace, assembledPacket) Then Exit Sub
                        packetTrace = assembledPacket
                    End If

                    processAPRSSentence(packetTrace, dataSource.RF, 0)
            End Select
        Catch ex As Exception
            ' The packet text is logged when there is one; otherwise the raw message is logged.
            ReportPacketProcessingFailure("processSerialDataWorker", If(packetTrace <> "", packetTrace, message), ex)
        End Try
    End Sub

    Private Sub ReportPacketProcessingFailure(ByVal workerName As String, ByVal packet As String, ByVal ex As Exception)
        Log("!!Error in " & workerName & ": " & ex.GetType().Name & ": " & ex.Message & " Packet: " & packet)

        Try
            Dim greaterThanIndex As Integer = packet.IndexOf(">"c)
            Dim colonIndex As Integer = packet.IndexOf(":"c)

            ' A callsign is taken only when ">" is not the first character and a ":" comes after
            ' it. For example, "N0CALL>APRS:!..." gives "NØCALL", because zeros become Ø.
            If ((greaterThanIndex > 0) AndAlso (colonIndex >= greaterThanIndex)) Then
                Dim callSignEncoded = packet.Substring(0, greaterThanIndex)
                Dim callSign = callSignEncoded.Replace("0", "Ø").ToUpper()
                updatePacketError(callSign, packet, "Exception while processing packet: " & ex.Message)
            End If
        Catch loggingException As Exception
            Log("!!Error in ReportPacketProcessingFailure: " & loggingException.Message)
        End Try
    End Sub
#End Region

#Region "Disconnect GPS"

    Public Function disconnectGPS(Optional isPortLost As Boolean = False) As Boolean
        Dim ts = New TimeSpan(0, 0, 2)

        If isPortLost Then
            ' When the port is lost, the read loop is told to stop before the thread is checked,
            ' because that thread may already have left the loop.
            _GPScontinue = False
        End If

        Try
            'If the ReadLine method is waiting to get a character, then the thread exits with an error message as soon as the Serial port
            'object is closed
            If (_GPSreadThread.IsAlive) Then
                _GPScontinue = False
                ' The reader gets up to 2 seconds to see the cleared flag or hit its read timeout
                ' before it is aborted.
                If Not _GPSreadThread.Join(ts) Then   'Allow time for a normal termination
                    _GPSreadThread.Abort()            'If time expires, abort the thread
                End If
            End If
            If _GPSSerialPort.IsOpen Then
                ' A port that was removed is not flushed, since any call on it may throw.
                If Not isPortLost Then
                    _GPSSerialPort.DiscardInBuffer()
                End If
                _GPSSerialPort.Close()
            End If
        Catch ex As Exception
            If isPortLost Then
                Log("disconnectGPS: closing the lost port failed (expected after device removal): " & ex.Message)
            Else
                EventsList.Write("A problem occurred while shutting down the GPS: " & ex.Message, EventSeverity.Warning)
            End If
        End Try

        ' If Close failed on a removed device, the object is replaced so a later connect does not
        ' reuse a port that is still marked open.
        If isPortLost AndAlso _GPSSerialPort.IsOpen Then
            _GPSSerialPort = New IO.Ports.SerialPort()
        End If

        Log("disconnectGPS: GPS disconnected")
        _gpsConnected = False
        GPSStatusLabel.Text = "GPS: Off"
        ConnectGPSToolStripMenuItem.Text = "Connect GPS"
        Return success
    End Function
#End Region

    Private Function TryReadGpsPosition(ByVal latitudeField As String, ByVal latitudeHemisphere As String, ByVal longitudeField As String, ByVal longitudeHemisphere As String, ByRef latitude As Double, ByRef longitude As Double, ByVal sentence As String) As Boolean
        ' AndAlso skips the longitude when the latitude fails; both outputs are then reset to 0,
        ' so callers must check the return value before using them.
        If TryConvertToDecimalDegrees(latitudeField, latitudeHemisphere, True, latitude) AndAlso TryConvertToDecimalDegrees(longitudeField, longitudeHemisphere, False, longitude) Then
            Return True
        End If

        latitude = 0
        longitude = 0
        Log("processGPSSentence: ignored a GPS position that is not a valid coordinate: " & sentence.TrimEnd())
        Return False
    End Function

#End Region

End Class
