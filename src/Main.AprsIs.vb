Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.Text
Imports System.Net.Mail
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Web.Script.Serialization

Imports System.Environment
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.MapProviders
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Management
Imports System.Xml.Serialization
Imports System.Web
Imports System.Drawing.Printing
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Does nothing while an attempt is already running, because _isAPRSISConnecting stays set
    ''' until CompleteAPRSISConnect runs. The login line is built here on the calling thread, and
    ''' only the network work goes to the worker. A settings value that can't be parsed ends the
    ''' attempt before the flag is set, so a later call can still try again.
    ''' </summary>
    Private Sub ConnectAPRSIS(Optional isReconnect As Boolean = False)
        If Not _isAPRSISConnecting Then
            ' The slashed zero is turned into a digit zero and the callsign is uppercased, so the
            ' server sees the same callsign however it was typed.
            Dim APRSIS_callsign As String = My.MySettings.Default.aprsMyCallsign.Replace("Ø", "0").ToUpper
            ' This passcode is kept unless an iGate password is set; processAPRSISserverResponse
            ' then learns from the server's reply whether the login was verified.
            Dim APRSIS_passcode As String = "-1"
            Dim APRSIS_server As String = My.MySettings.Default.aprsISdefaultServer
            Dim APRSIS_range As String
            Dim APRSIS_port As Integer
            Dim loginString As String = ""

            Try
                ' The range setting is in miles, is parsed with the invariant culture, and is
                ' converted to whole kilometers. For example, 50 miles gives 80.467 km, which is
                ' truncated to "80".
                APRSIS_range = Math.Truncate(convertMilesToKilometers(Convert.ToDouble(My.MySettings.Default.aprsISrange, CultureInfo.InvariantCulture))).ToString
                APRSIS_port = Convert.ToInt32(My.MySettings.Default.aprsISUDPport)
                If My.MySettings.Default.aprsISiGatePassword <> "" Then APRSIS_passcode = My.MySettings.Default.aprsISiGatePassword

                If Not My.MySettings.Default.aprsISuseCustomFilter Then
                    ' Standard login: the version is the first three characters of the assembly
                    ' version string. The filter asks for packets within the range around the
                    ' given latitude and longitude (r/) and around the station's own position
                    ' (m/). Commas are replaced so that cultures with a decimal comma still send a
                    ' valid number.
                    loginString = "user " & APRSIS_callsign & " pass " & APRSIS_passcode & " vers " & "PinPoint APRS" & " " & Me.GetType().Assembly.GetName().Version.ToString.Substring(0, 3) & " " & "filter r/" & _myLatitude.ToString.Replace(",", ".") & "/" & _myLongitude.ToString.Replace(",", ".") & "/" & APRSIS_range & " m/" & APRSIS_range
                Else
                    ' With a custom filter, the user's filter text is appended as it stands, in
                    ' place of the range filter.
                    loginString = "user " & APRSIS_callsign & " pass " & APRSIS_passcode & " vers " & "PinPoint APRS" & " " & Me.GetType().Assembly.GetName().Version.ToString.Substring(0, 3) & " " & My.MySettings.Default.aprsIScustomFilter
                End If

            Catch ex As Exception
                EventsList.Write("A problem occurred while connecting to APRS-IS: " & ex.Message & ". Disconnected from APRS-IS", EventSeverity.Error)
                Log("!!Error in ConnectAPRSIS while preparing the login: " & ex.Message)
                Exit Sub
            End Try

            ' The flag is set only once the login line is ready; both outcomes of the worker clear
            ' it again in CompleteAPRSISConnect.
            _isAPRSISConnecting = True
            APRSISStatusLabel.Text = If(isReconnect, "APRS-IS: Reconnecting…", "APRS-IS: Connecting…")

            ' Run connect on a threadpool thread so the UI never blocks while
            ' TcpClient.ConnectAsync waits for an answer (up to AprsIsConnectTimeoutMs).
            Task.Run(Sub() ConnectAPRSISWorker(APRSIS_server, APRSIS_port, loginString, isReconnect))
        End If
    End Sub

    ''' <summary>
    ''' Runs on a threadpool thread. It opens the TCP connection, sends the login line once, and
    ''' always ends by handing the result to CompleteAPRSISConnect through SafeBeginInvoke: the
    ''' client and stream on success, or Nothing and an error text on failure.
    ''' </summary>
    Private Sub ConnectAPRSISWorker(serverName As String, portNumber As Integer, connectString As String, isReconnect As Boolean)

        Dim client As New TcpClient
        Dim stream As NetworkStream
        Try
            ' Every attempt, first connect or reconnect, waits one second before it dials.
            Thread.Sleep(1000)
            Dim connectTask = client.ConnectAsync(serverName, portNumber)
            ' Observe a fault of the connect task so that it never ends up
            ' as an unobserved task exception.
            connectTask.ContinueWith(
                Sub(finished) ObserveTaskFailure(finished),
                TaskContinuationOptions.OnlyOnFaulted)
            ' The worker blocks for at most AprsIsConnectTimeoutMs. If the connect is still
            ' pending after that, it is treated as a failure through the catch below.
            If Not connectTask.Wait(AprsIsConnectTimeoutMs) Then
                Throw New TimeoutException("No answer from " & serverName & " within " & (AprsIsConnectTimeoutMs \ 1000).ToString(CultureInfo.InvariantCulture) & " seconds")
            End If
            stream = client.GetStream
            If Not stream.CanWrite Then
                Throw New System.IO.IOException("Could not write to APRS-IS network stream")
            End If

            ' The login line is sent as ASCII and ended with CR LF. No reply is awaited here; the
            ' server's "# logresp" line arrives later through the read thread.
            Dim outBytes As Byte() = Encoding.ASCII.GetBytes(connectString & vbCrLf)
            stream.Write(outBytes, 0, outBytes.Length)
            ' Success path: the open client and stream are passed on, and the error text is empty.
            SafeBeginInvoke(Sub() CompleteAPRSISConnect(client, stream, connectString, isReconnect, ""))
        Catch ex As Exception
            ' An AggregateException hides the real cause; unwrap it so the
            ' message in the log and popup isn't a meaningless wrapper.
            Dim errorMessage = If(TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            ' The socket is closed on every failure path, so a half-open client is never handed
            ' on.
            client.Close()
            SafeBeginInvoke(Sub() CompleteAPRSISConnect(Nothing, Nothing, connectString, isReconnect, errorMessage))
        End Try

    End Sub

    ' Observes a ConnectAsync task that only ever faults, so it never becomes an
    ' unobserved task exception. The outcome is decided by the awaited task/timeout.
    Private Shared Sub ObserveTaskFailure(finishedTask As Task)
        ' Reading the Exception property is enough to mark the fault as observed; the value itself
        ' is not used.
        Dim ignored = finishedTask.Exception
    End Sub

    ''' <summary>
    ''' Runs through SafeBeginInvoke after every connect attempt. A client of Nothing means the
    ''' attempt failed. Otherwise this method adopts the client and stream, starts the read thread
    ''' and marks the link as connected. It always clears _isAPRSISConnecting first, so a new
    ''' attempt becomes possible whatever the outcome.
    ''' </summary>
    Private Sub CompleteAPRSISConnect(client As TcpClient, stream As NetworkStream, connectString As String, isReconnect As Boolean, errorMessage As String)

        _isAPRSISConnecting = False

        If client Is Nothing Then
            ' The passcode is masked before the login line goes to the log.
            Log("!!Error in ConnectAPRSIS: " & errorMessage & " Tried to send: " & Regex.Replace(connectString, " pass \S+", " pass *****"))
            ' When the watchdog reconnects repeatedly we still want one full
            ' red popup for the first failure, but not a new popup every attempt.
            If Not isReconnect OrElse Not _isAPRSISConnectErrorReported Then
                ' _APRSISintentConnected tells a dropped session that should be kept alive apart
                ' from a first connect that never succeeded. Only the first case sets
                ' _isAPRSISConnectErrorReported, which silences the popups of the following
                ' reconnect attempts.
                If _APRSISintentConnected Then
                    EventsList.Write("Could not connect to APRS-IS: " & errorMessage & ". " & "PinPoint will keep trying automatically.", EventSeverity.Error)
                    _isAPRSISConnectErrorReported = True
                Else
                    EventsList.Write("A problem occurred while connecting to APRS-IS: " & errorMessage & ". Disconnected from APRS-IS", EventSeverity.Error)
                End If
            End If
            If isReconnect Then Log("WatchdogTimer: APRS-IS reconnect attempt failed, will retry.")
            ' The label shows "Reconnecting…" as long as the link is still meant to be up, so a
            ' failed retry doesn't look like a deliberate disconnect.
            APRSISStatusLabel.Text = If(_APRSISintentConnected, "APRS-IS: Reconnecting…", "APRS-IS: Off")
            Exit Sub
        End If

        ' From here on, APRSISRead, APRSISWrite and DisconnectAPRSIS all work through these two
        ' shared fields.
        APRSISclient = client
        APRSISstream = stream

        CommMonitor.Write(AprsIsCommMonitorPrefix & connectString, CommMonitor.CommType.APRSsend)

        Try
            ' _APRSIScontinue is set before Start, so the loop in APRSISRead sees True on its
            ' first check. If the thread can't be created, DisconnectAPRSIS resets the state that
            ' was just assigned.
            _APRSISreadThread = New Thread(AddressOf APRSISRead)
            _APRSIScontinue = True
            _APRSISreadThread.Start()
        Catch ex As Exception
            EventsList.Write("A problem occurred while connecting to APRS-IS: " & ex.Message & ". Disconnected from APRS-IS", EventSeverity.Error)
            Log("!!Error in ConnectAPRSIS while creating the read thread: " & ex.Message)
            DisconnectAPRSIS()
            Exit Sub
        End Try

        'Get the IP address of the connected server
        _APRSISserverIP = APRSISclient.Client.RemoteEndPoint.ToString
        ' RemoteEndPoint gives "address:port". InStr is 1-based, so Substring(0, position - 1)
        ' keeps only the part before the first colon. serverLinkLabel_Click later builds its link
        ' from this value.
        If _APRSISserverIP.Contains(":") Then _APRSISserverIP = _APRSISserverIP.Substring(0, InStr(_APRSISserverIP, ":") - 1)

        _APRSISConnected = True
        ' Once one connect has succeeded, later failures are reported as automatic retries and not
        ' as a plain disconnect.
        _APRSISintentConnected = True ' Remember that we intended to stay connected
        _aprsisLastReceived = Now
        APRSISStatusLabel.Text = "APRS-IS: On"
        ConnectAPRSISToolStripMenuItem.Text = "Disconnect APRS-IS"
        Log("ConnectAPRSIS: APRS-IS Connected. Sent: " & Regex.Replace(connectString, " pass \S+", " pass *****"))
        ' Clearing the flag lets the next drop show one full error popup again.
        _isAPRSISConnectErrorReported = False
        If isReconnect Then
            Log("WatchdogTimer: APRS-IS reconnected.")
            EventsList.Write("APRS-IS reconnected successfully.", EventSeverity.Info)
        End If

        'Expand the TCP node in Last Heard
        Try
            Dim thisNodeKey As String = "TCP"
            ' Find returns an empty array when no node has this key; the index then throws, and
            ' the empty catch makes a missing node harmless.
            LastHeard.TreeView1.Nodes.Find(thisNodeKey, True)(0).Expand()
        Catch
        End Try

        Exit Sub


    End Sub

    ''' <summary>
    ''' Stops the read loop, waits up to two seconds for the thread to end and aborts it after that,
    ''' then closes the stream and the client. It is called from the read thread through
    ''' BeginInvoke, from write failures and from CompleteAPRSISConnect. The connection state and
    ''' labels are reset even when closing throws, for example when no connection was ever made.
    ''' </summary>
    Private Function DisconnectAPRSIS() As Boolean

        ' Wait no more than 2 seconds to close the connection
        Dim timeout As New TimeSpan(0, 0, 2)

        ' Cleared first so that APRSISRead leaves its loop, and so that an IOException caused by
        ' the close below does not queue a second disconnect.
        _APRSIScontinue = False

        'Disconnect
        Try
            If _APRSISreadThread.IsAlive AndAlso Not _APRSISreadThread.Join(timeout) Then
                _APRSISreadThread.Abort()
            End If
            APRSISstream.Close()
            APRSISclient.Close()
            CommMonitor.Write("[APRS-IS] # disconnected from APRS-IS server " & _APRSISserverName, CommMonitor.CommType.APRSread)
        Catch ex As Exception
            Log("!!Error in DisconnectAPRSIS: " & ex.Message)
        End Try
        _APRSISConnected = False
        ' The iGate login state belongs to this session; a new "# logresp verified" reply is
        ' needed to set it again.
        _iGateLoggedIn = False

        APRSISStatusLabel.Text = "APRS-IS: Off"
        serverLinkLabel.Text = ""
        ConnectAPRSISToolStripMenuItem.Text = "Connect APRS-IS"
        Log("DisconnectAPRSIS: Disconnected")

        Return success

    End Function

    ''' <summary>
    ''' Body of the read thread. It reads up to one buffer of bytes per pass, splits them into lines
    ''' at the terminator byte and queues each non-empty line for processing on the UI thread. It
    ''' sleeps half a second after every pass, with or without data, so a pass handles at most
    ''' readBytes.Length bytes. Bytes left over after a chunk stay in lineBytes until the next chunk
    ''' completes the line.
    ''' </summary>
    Private Sub APRSISRead()

        ' Incoming bytes are collected up to the line terminator. Each line is
        ' decoded as UTF-8 so multibyte comment text arrives correctly, and also
        ' byte-exactly via ByteExactEncoding so the raw bytes can go on as well.
        Dim lineBytes As New List(Of Byte)
        Dim readBytes(AprsIsMaxLineBytes - 1) As Byte
        ' Set after an oversize line was dropped; every byte up to the next terminator is then
        ' ignored, so the tail of that line is never taken for a new packet.
        Dim discardingLine As Boolean = False

        While _APRSIScontinue
            Try
                If APRSISstream.DataAvailable Then
                    Dim receiveByte As Integer = APRSISstream.Read(readBytes, 0, readBytes.Length)
                    For i As Integer = 0 To receiveByte - 1
                        Dim receivedByte As Byte = readBytes(i)
                        If receivedByte = 10 Then
                            ' End of line: decode whatever was buffered
                            Dim rawPacketBytes As Byte() = lineBytes.ToArray()
                            ' The same bytes are decoded twice and carriage returns are removed
                            ' from both. The UTF-8 text is for display and parsing; the byte-exact
                            ' text keeps every original byte for forwarding.
                            Dim rawPacket As String = Encoding.UTF8.GetString(rawPacketBytes).ToString.Replace(vbCr, "")
                            Dim rawPacketAscii As String = ByteExactEncoding.GetString(rawPacketBytes).ToString.Replace(vbCr, "")
                            lineBytes.Clear()
                            If discardingLine Then
                                ' Tail end of an oversize line that was already reported; drop it
                                discardingLine = False
                            ElseIf rawPacket <> "" Then
                                ' Packets go to the UI thread through BeginInvoke, so this loop
                                ' never waits for the parsing.
                                Me.BeginInvoke(Sub() processAPRSISDataWorker(rawPacket, rawPacketAscii))
                            End If
                        ElseIf Not discardingLine Then
                            ' The line buffer is limited to AprsIsMaxLineBytes. Byte number
                            ' AprsIsMaxLineBytes + 1 without a terminator drops the whole line.
                            If lineBytes.Count < AprsIsMaxLineBytes Then
                                lineBytes.Add(receivedByte)
                            Else
                                ' Pathological input: a line without any terminator.
                                ' Drop it instead of buffering without limit.
                                Log("!!Error in APRSISRead: line longer than " & AprsIsMaxLineBytes.ToString & " bytes without a line end, discarded")
                                lineBytes.Clear()
                                discardingLine = True
                            End If
                        End If
                    Next
                End If
            Catch ex As System.IO.IOException
                ' Connection severed underneath us. Don't keep spinning on a
                ' dead stream; the watchdog timer handles reconnects.
                If _APRSIScontinue Then
                    ' A severed stream starts a disconnect only while the read loop is still meant
                    ' to run. After a deliberate DisconnectAPRSIS, _APRSIScontinue is already
                    ' False and nothing is queued.
                    Me.BeginInvoke(Sub() DisconnectAPRSIS())
                End If
                Exit While
            Catch ex As Exception
                ' Other errors are logged, and the loop keeps reading after the usual pause.
                Log("!!Unexpected error in APRSISRead: " & ex.Message)
            End Try
            Thread.Sleep(TimeSpan.FromSeconds(0.5))
        End While

    End Sub

    ''' <summary>
    ''' Sends one line as UTF-8 ended with CR LF, and only while the read loop is active and the
    ''' stream can be written. A failed write tears the connection down through DisconnectAPRSIS.
    ''' </summary>
    Private Sub APRSISWrite(ByVal message As String)

        If _APRSIScontinue And APRSISstream.CanWrite Then

            Try
                Dim outBytes As Byte() = Encoding.UTF8.GetBytes(message & vbCrLf)

                APRSISstream.Write(outBytes, 0, outBytes.Length) ' Send the message
                CommMonitor.Write("[APRS-IS] send>>  " & message, CommMonitor.CommType.APRSsend)
                Log("APRSISWrite: Sent " & message)
            Catch ex As Exception
                Log("!!Error in APRSISWrite. Could not write to network stream: " & ex.Message & " Original message: " & message)
                EventsList.Write("APRS-IS connection was severed. Reconnecting automatically...", EventSeverity.Warning)
                DisconnectAPRSIS()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The bytes are laid out as header, info field, then CR LF. For example, a 20-byte header and
    ''' a 30-byte info field give a 52-byte buffer: the info field starts at offset 20 and CR LF
    ''' starts at offset 50. The header is text built locally, so UTF-8 is used only for it.
    ''' </summary>
    Private Sub APRSISWriteRelay(ByVal header As String, ByVal rfInfoField As String)
        ' Sends a relayed packet to APRS-IS without re-encoding the RF info field.
        ' The original bytes are preserved by encoding the info field with ISO-8859-1
        ' (a charset that maps byte values 0-255 to U+0000-U+00FF code points, making
        ' the encoding lossless: every original byte round-trips to its original value).

        If _APRSIScontinue And APRSISstream.CanWrite Then

            Try
                Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
                Dim infoFieldBytes As Byte() = Encoding.GetEncoding("ISO-8859-1").GetBytes(rfInfoField)

                Dim crlfBytes As Byte() = Encoding.ASCII.GetBytes(vbCrLf)

                ' VB array bounds are inclusive, hence the total length minus one.
                Dim outBytes(headerBytes.Length + infoFieldBytes.Length + crlfBytes.Length - 1) As Byte
                headerBytes.CopyTo(outBytes, 0)
                infoFieldBytes.CopyTo(outBytes, headerBytes.Length)
                crlfBytes.CopyTo(outBytes, headerBytes.Length + infoFieldBytes.Length)

                APRSISstream.Write(outBytes, 0, outBytes.Length)

                CommMonitor.Write("[APRS-IS] send>>  " & header & rfInfoField, CommMonitor.CommType.APRSsend)
                Log("APRSISWriteRelay: Sent " & header & rfInfoField)
            Catch ex As Exception
                Log("!!Error in APRSISWriteRelay. Could not write to network stream: " & ex.Message & " Original message: " & header & rfInfoField)
                EventsList.Write("APRS-IS connection was severed. Reconnecting automatically...", EventSeverity.Warning)
                DisconnectAPRSIS()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Every line from the server goes to the comm monitor. A line that starts with "#" is a server
    ''' comment and goes to processAPRSISserverResponse; any other line is parsed as a packet with
    ''' the APRS-IS source. Any exception is passed to ReportPacketProcessingFailure, so one bad
    ''' line never stops the lines that follow. rawLineByteExact is the same line with one character
    ''' per received byte; it is kept in _currentAprsIsRawLine while the packet is processed, so the
    ''' TX iGate can forward the bytes unchanged.
    ''' </summary>
    Public Sub processAPRSISDataWorker(ByVal message As String, ByVal rawLineByteExact As String)

        Try

            If message.Trim <> "" Then

                ' Every line, keepalives included, shows the watchdog that the link is alive.
                _aprsisLastReceived = Now
                CommMonitor.Write(AprsIsCommMonitorPrefix & message, CommMonitor.CommType.APRSread)

                ' The Trim check above ensures the line has at least one character, so
                ' Substring(0, 1) can't fail here.
                If message.Substring(0, 1) <> "#" Then
                    _currentAprsIsRawLine = rawLineByteExact
                    processAPRSSentence(message, dataSource.APRSIS, 0)
                Else
                    ' Response from the server
                    processAPRSISserverResponse(message)
                End If

            End If

        Catch ex As Exception
            ReportPacketProcessingFailure("processAPRSISDataWorker", message, ex)
        Finally
            _currentAprsIsRawLine = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Only "# logresp" lines are handled; all other server comments are ignored. From the login
    ''' reply it takes the server name for the status bar and decides whether relaying to APRS-IS is
    ''' allowed (_iGateLoggedIn).
    ''' </summary>
    Public Sub processAPRSISserverResponse(ByVal message As String)

        ' With Option Strict Off, the position returned by InStr counts as True whenever it is
        ' nonzero, that is, whenever the text is found.
        If InStr(message, "# logresp") Then
            ' Login response received
            Dim data As String()
            data = Split(message, ",")
            If data.GetUpperBound(0) >= 1 Then
                ' For a reply such as "# logresp CALL verified, server NAME", the part after the
                ' comma is " server NAME". Splitting it on spaces gives "", "server" and "NAME",
                ' so the name is at index 2. Shorter replies fall back to UnknownDeviceText.
                Dim serverData As String() = Split(data(1), " ")
                If serverData.GetUpperBound(0) >= 2 Then
                    _APRSISserverName = serverData(2)
                Else
                    _APRSISserverName = UnknownDeviceText
                End If
            Else
                _APRSISserverName = UnknownDeviceText
            End If

            ' The leading space matters: " verified," doesn't match "unverified,", because there
            ' "verified," follows "un" and not a space.
            If InStr(message, " verified,") Then
                ' Login was successful, check whether we can send messages to APRS-IS from a TNC iGate
                _iGateLoggedIn = True
                Log("processAPRSISserverResponse: Passcode accepted by APRS-IS server " & _APRSISserverName)
            ElseIf InStr(message, " unverified,") Then
                ' Login failed, iGate disabled
                _iGateLoggedIn = False
                ' Report only if any of the transmit gating is enabled to avoid unnecessary messages to the user
                If TncSettings.IsAnyRxGateEnabled OrElse TncSettings.IsAnyTxIGateAllowed Then
                    EventsList.Write("Could not enable iGate function. Your passcode was not accepted by APRS-IS server " & _APRSISserverName & ". You can disable the iGate function in Tools > Options > APRS-IS or update your passcode and try to reconnect.", EventSeverity.Error)
                    Log("processAPRSISserverResponse: Could not enable iGate function. Passcode not accepted by APRS-IS server " & _APRSISserverName)
                End If
            End If

            APRSISStatusLabel.Text = "APRS-IS: On"
            serverLinkLabel.Text = "(" & _APRSISserverName & ")"
            serverLinkLabel.LinkBehavior = LinkBehavior.AlwaysUnderline
        End If

        ' ignore other responses

    End Sub

    ''' <summary>
    ''' Moves the station to the point where the context menu was opened and resets the heading to
    ''' 90. Position and heading are saved before the altitude dialog opens, so they persist even if
    ''' the user cancels it.
    ''' </summary>
    Private Sub MoveMyPositionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveMyPositionToolStripMenuItem.Click

        _myLatitude = _mouseLatitude
        _myLongitude = _mouseLongitude
        _myHeading = 90
        My.Settings.mapDefaultPositionLatitude = _mouseLatitude
        My.Settings.mapDefaultPositionLongitude = _mouseLongitude
        My.Settings.mapDefaultHeading = _myHeading
        My.Settings.Save()
        If My.Settings.mapShowMyPosition Then mapMyStation()

        Try
            ' Ask the user for the altitude at the new position. The current
            ' altitude is suggested as a starting value, the new altitude is
            ' saved so it persists across restarts. A failure here is non-fatal.
            Dim promptedAltitude As Double
            Using prompt As New AltitudeInputForm(_myAltitude, _metric)
                If prompt.ShowDialog(Me) = DialogResult.OK Then
                    ' The dialog returns feet whatever unit it displays, and the value is stored
                    ' in feet. A cancelled dialog keeps the previous altitude.
                    promptedAltitude = prompt.AltitudeFeet
                    _myAltitude = promptedAltitude
                    My.Settings.mapDefaultPositionAltitude = promptedAltitude
                    My.Settings.Save()
                End If
            End Using
        Catch ex As Exception
            Log("MoveMyPositionToolStripMenuItem_Click: altitude prompt failed: " & ex.Message)
        End Try

    End Sub

    Private Sub AddWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddWaypointToolStripMenuItem.Click

        ' The new waypoint is placed at the map point under the mouse when the context menu was
        ' opened, and the dialog opens where that menu was shown.
        waypointEdit.waypointLocation = New GMap.NET.PointLatLng(_mouseLatitude, _mouseLongitude)
        waypointEdit.Location = ContextMenuStrip3.Bounds.Location
        waypointEdit.ShowDialog()
        Log("AddWaypointToolStripMenuItem_Click: Added waypoint")

    End Sub

    Private Sub MapControl1_OnMapDrag() Handles MapControl1.OnMapDrag

        ' Records that the map was moved by the user, and tells an open warning list that the
        ' visible area has changed.
        draggedMap = True
        If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
            _warningListForm.NotifyViewportChanged()
        End If

    End Sub

    Private Sub MapControl1_Resize(sender As Object, e As EventArgs) Handles MapControl1.Resize

        ' A resized window shows another part of the map, so an open warning list is told, as on
        ' a drag or a zoom.
        If _warningListForm IsNot Nothing AndAlso Not _warningListForm.IsDisposed Then
            _warningListForm.NotifyViewportChanged()
        End If

    End Sub

    ' Build the filter key from the status bar text of a marker. When the text
    ' holds " from ", the part after it is used, prefixed with a "*" wildcard.
    Private Function ExtractFilterKey(ByVal markerText As String) As String

        Dim key As String
        If InStr(markerText.ToUpper, " FROM ") Then
            ' InStr is 1-based and " FROM " is six characters long, so Mid starts right after it.
            ' For example, "X from CALL-9" gives "*CALL-9".
            key = "*" & Mid(markerText, InStr(markerText.ToUpper, " FROM ") + 6)
        Else
            key = markerText
        End If

        ' The key is normalised in the same way as the login callsign, so the slashed zero and
        ' case never create a second filter entry for one station.
        Return key.Replace("Ø", "0").ToUpper

    End Function

    Private Sub ShowTooltipToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ShowTooltipToolStripMenuItem1.Click

        ' The key comes from the first item of the marker context menu. Each click flips that
        ' key's membership in the callsign filter, and the stations shown are then checked again
        ' against the filter.
        Dim filterKey As String = ExtractFilterKey(ContextMenuStrip1.Items(0).Text)
        Log("ShowTooltipToolStripMenuItem1_Click: " & ShowTooltipToolStripMenuItem1.Text & " for " & filterKey)

        If PacketFilterService.IsInCallsignFilter(filterKey) Then
            PacketFilterService.RemoveFromCallsignFilter(filterKey)
        Else
            PacketFilterService.AddToCallsignFilter(filterKey)
        End If

        SweepStationsForFilter()
        UpdateFilterStatusLabel()

    End Sub

    Private Sub MapControl1_OnMarkerEnter(ByVal item As GMap.NET.WindowsForms.GMapMarker) Handles MapControl1.OnMarkerEnter

    End Sub

    Private Sub MapControl1_OnMarkerLeave(ByVal item As GMap.NET.WindowsForms.GMapMarker) Handles MapControl1.OnMarkerLeave

    End Sub

    Private Sub MapControl1_OnRouteClick(route As GMapRoute, e As MouseEventArgs) Handles MapControl1.OnRouteClick
        ' Only left clicks that are not on a marker open the route menu. The menu opens 30 pixels
        ' right of and below the click, measured from the form's position.
        If e.Button = MouseButtons.Left AndAlso Not MapControl1.IsMouseOverMarker Then
            _rightClickedRoute = route
            PrepareImportMenuItems(route)
            ' Editing the track style is not available while a track is being
            ' drawn or a marker is being moved.
            If _editTrackStyleMenuItem IsNot Nothing Then
                _editTrackStyleMenuItem.Enabled = Not _isDrawingTrack AndAlso Not _isMovingMarker
            End If
            ContextMenuStripRoute.Show(Location.X + e.Location.X + 30, Location.Y + e.Location.Y + 30)
        End If
    End Sub

    Private Sub MapControl1_OnPolygonClick(polygon As GMap.NET.WindowsForms.GMapPolygon, e As System.Windows.Forms.MouseEventArgs) Handles MapControl1.OnPolygonClick
        ' A one-time flag: it swallows one click and then resets itself.
        If _suppressNextPolygonClick Then
            ' Swallow this one event and reset the flag so the next click works normally.
            _suppressNextPolygonClick = False
            Exit Sub
        End If
        ' Only open the polygon menu when clicking on a route polygon, not on warning polygons or other overlays.
        If e.Button = MouseButtons.Left AndAlso Not MapControl1.IsMouseOverMarker AndAlso routesOverlay.Polygons.Contains(polygon) Then
            _rightClickedPolygon = polygon
            PrepareImportMenuItems(polygon)
            ContextMenuStripPolygon.Show(Location.X + e.Location.X + 30, Location.Y + e.Location.Y + 30)
        End If
    End Sub

    ''' <summary>
    ''' The setting is saved at once, and Invalidate triggers a repaint so that DrawMapScale shows
    ''' or hides the scale straight away.
    ''' </summary>
    Private Sub MapScaleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MapScaleToolStripMenuItem.Click
        ' Toggle the dynamic map scale indicator in the bottom left corner.
        Dim showScale As Boolean = Not My.Settings.mapShowScale
        My.Settings.mapShowScale = showScale
        My.Settings.Save()
        MapScaleToolStripMenuItem.Checked = showScale
        MapControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' Measures the ground distance across a fixed 150-pixel strip, from x 14 to x 164, at mid
    ''' height. It then picks a round distance and scales the bar to it, so the bar width varies
    ''' while its label stays a round number. Errors are logged and only skip the scale; the map
    ''' still paints.
    ''' </summary>
    Private Sub DrawMapScale(sender As Object, e As PaintEventArgs)
        ' Draw a dynamic map scale in kilometers or miles, bottom left corner of the map.
        If Not My.Settings.mapShowScale Then Exit Sub
        Try
            ' Use a horizontal slice through the center of the map so the Mercator
            ' scale variation with latitude is minimal for the small distance measured.
            Dim centerY As Integer = MapControl1.ClientSize.Height \ 2
            Dim leftPoint As PointLatLng = MapControl1.FromLocalToLatLng(14, centerY)
            Dim rightPoint As PointLatLng = MapControl1.FromLocalToLatLng(164, centerY)
            Dim courseDegrees As Double, distanceMiles As Double
            getCourseAndDistance(leftPoint.Lat, leftPoint.Lng, 0, rightPoint.Lat, rightPoint.Lng, 0, courseDegrees, distanceMiles)
            ' A distance of zero or less would lead to a division by zero in the width below, so
            ' nothing is drawn.
            If distanceMiles <= 0 Then Exit Sub
            Dim scaleDistance As Double = If(_metric, convertMilesToKilometers(distanceMiles), distanceMiles)
            Dim unitText As String = If(_metric, "km", "mi")

            ' Pick the largest nice round distance that still fits the maximum bar width.
            Dim niceDistances() As Double = {0.1, 0.2, 0.5, 1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000}
            Dim barDistance As Double = niceDistances(0)
            For Each candidate As Double In niceDistances
                ' The loop keeps the last candidate that is not larger than the measured distance.
                ' If none qualifies, the first entry (0.1) is kept, and the bar can then be wider
                ' than 150 pixels.
                If candidate <= scaleDistance Then barDistance = candidate
            Next
            ' Width = 150 × barDistance / scaleDistance. For example, a bar distance of 20 with 37
            ' units across the strip gives 150 × 20 / 37 ≈ 81 pixels.
            Dim barWidthPixels As Integer = CType(150 * (barDistance / scaleDistance), Integer)
            ' Skip drawing when there is no room to show a meaningful tick-capped bar.
            If barWidthPixels < 5 Then Exit Sub

            Dim g As Graphics = e.Graphics
            ' The bottom edge of the whole map control, whatever area is being repainted.
            Dim bottomY As Integer = MapControl1.ClientSize.Height

            ' Temporarily step outside the map's render transform and clip so the
            ' label and the bar can be drawn on a crisp, unclipped surface.
            Dim savedTransform As Matrix = g.Transform
            Dim savedClip As Region = g.Clip
            Try
                ' With both reset, all coordinates below are plain control pixels.
                g.ResetTransform()
                g.ResetClip()

                ' Label and bar are drawn in white on a translucent dark backdrop.
                Dim barX As Integer = 14
                Dim barY As Integer = bottomY - 20
                Dim labelText As String = FormatScaleDistance(barDistance) & " " & unitText

                Using labelFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                    Dim labelSize As SizeF = g.MeasureString(labelText, labelFont)
                    ' The label is centred over the bar and sits just above the tick marks.
                    Dim labelX As Single = barX + (barWidthPixels - labelSize.Width) / 2.0F
                    Dim labelY As Single = barY - 6 - labelSize.Height - 2.0F

                    ' Subtle dark halo behind the label and bar for readability on any map tile.
                    Dim backdropPadding As Integer = 5
                    ' The backdrop spans the bar width plus padding on each side, and its height
                    ' covers both the label and the ticks.
                    Dim backdropRect As New Rectangle(barX - backdropPadding,
                                                     CInt(labelY) - backdropPadding,
                                                     barWidthPixels + backdropPadding * 2,
                                                     CInt(labelSize.Height) + 6 + backdropPadding * 2 + 4)
                    Using backdropBrush As New SolidBrush(Color.FromArgb(130, 0, 0, 0))
                        g.FillRectangle(backdropBrush, backdropRect)
                    End Using

                    Using outlinePen As New Pen(Color.White, 2),
                          whiteBrush As New SolidBrush(Color.White)
                        ' Distance label above the bar
                        g.DrawString(labelText, labelFont, whiteBrush, labelX, labelY)

                        ' The distance bar with end ticks
                        g.DrawLine(outlinePen, barX, barY - 3, barX + barWidthPixels, barY - 3)
                        g.DrawLine(outlinePen, barX, barY - 6, barX, barY)
                        g.DrawLine(outlinePen, barX + barWidthPixels, barY - 6, barX + barWidthPixels, barY)
                    End Using
                End Using
            Finally
                g.Clip = savedClip
                ' Graphics.Transform and Graphics.Clip return copies, so the saved objects can be
                ' disposed once they have been put back.
                savedClip.Dispose()
                g.Transform = savedTransform
                savedTransform.Dispose()
            End Try
        Catch ex As Exception
            Log("!!Error in DrawMapScale: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves out needless decimals: 20 gives "20", 2 gives "2", 0.5 gives "0.5" and 0.25 gives
    ''' "0.25".
    ''' </summary>
    Private Function FormatScaleDistance(ByVal distance As Double) As String
        If distance >= 10 Then Return CInt(Math.Round(distance)).ToString()
        If distance >= 1 Then Return distance.ToString("0.#")
        Return distance.ToString("0.##")
    End Function

    Private Sub ImportMapCacheToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportMapCacheToolStripMenuItem.Click

        Dim fileDialog = New OpenFileDialog With {
            .CheckPathExists = True,
            .CheckFileExists = False,
            .AddExtension = True,
            .DefaultExt = "gmdb",
            .ValidateNames = True,
            .Filter = "gmdb files (*.gmdb)|*.gmdb",
            .Title = "Open GMDB File",
            .FilterIndex = 1,
            .RestoreDirectory = True
        }
        ' Any failure while importing is logged and reported before the handler ends.
        If fileDialog.ShowDialog() = DialogResult.OK Then
            Log("ImportMapCacheToolStripMenuItem_Click: Import " & fileDialog.FileName)
            Try
                MapControl1.Manager.ImportFromGMDB(fileDialog.FileName)
            Catch ex As Exception
                Log("!!Error in ImportMapCacheToolStripMenuItem_Click: " & ex.Message)
                EventsList.Write("Could not import map cache file " & fileDialog.FileName & ": " & ex.Message, EventSeverity.Error)
                Exit Sub
            End Try
        End If

    End Sub

    Private Sub EditWaypointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditWaypointToolStripMenuItem.Click

        Log("EditWaypointToolStripMenuItem_Click: Edit wapypoint " & contextMenuMarker.ToolTipText)
        ' The dialog is filled with the current text and position of the marker that was
        ' right-clicked.
        waypointEdit.TextBox1.Text = contextMenuMarker.ToolTipText
        waypointEdit.waypointLocation = contextMenuMarker.Position
        waypointEdit.Location = ContextMenuStrip3.Bounds.Location
        waypointEdit.ShowDialog()
        ' Only an OK result removes the old marker; a cancelled edit leaves it on the map.
        If waypointEdit.DialogResult = DialogResult.OK Then
            routesOverlay.Markers.Remove(contextMenuMarker)
            ' Evict the stale lookup entry so the updated name does not clash with
            ' a newly imported item at the old export position.
            GisImportRegistry.ForgetItem(contextMenuMarker)
        End If

    End Sub

    ''' <summary>
    ''' A form counts as visible when a strip of its top edge, at most MinVisibleTitleBarHeight
    ''' high, overlaps the working area of any screen. A form whose title bar is fully off every
    ''' screen returns False.
    ''' </summary>
    Private Function IsOnScreen(ByVal thisForm As Form) As Boolean

        Dim formRectangle As Rectangle
        ' When the form is minimized, its Bounds don't show where it will reappear.
        If thisForm.WindowState = FormWindowState.Minimized Then
            ' Use the restored size for this test when the form is minimized
            formRectangle = thisForm.RestoreBounds
        Else
            formRectangle = thisForm.Bounds
        End If

        Dim titleBarRect As Rectangle = New Rectangle(formRectangle.X, formRectangle.Y, formRectangle.Width, Math.Min(MinVisibleTitleBarHeight, formRectangle.Height))

        For Each thisScreen As Screen In Screen.AllScreens
            If thisScreen.WorkingArea.IntersectsWith(titleBarRect) Then
                Log("IsOnScreen: " + thisForm.Name + " is ON screen")
                Return True
            End If
        Next

        Log("IsOnScreen: " + thisForm.Name + " is OFF screen")
        Return False

    End Function

    Private Sub serverLinkLabel_Click(sender As Object, e As EventArgs) Handles serverLinkLabel.Click
        Log("serverLinkLabel_Click: Open server status link http://" + _APRSISserverIP + ":" + My.Settings.aprsISstatusPort)
        Try
            ' The link is built from the server IP found at connect time and the configured status
            ' port. If it can't be opened, nothing happens.
            Process.Start("http://" & _APRSISserverIP & ":" & My.Settings.aprsISstatusPort)
        Catch ex As Exception
            ' browser failed to start
        End Try
    End Sub

End Class
