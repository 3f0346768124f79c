Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Owns one TNC connection, serial or network KISS: the send queue and all
''' serial or network I/O.
''' </summary>
''' <remarks>
''' Received data is marshalled to the UI thread of the owner control with
''' Control.BeginInvoke.
''' </remarks>
Friend NotInheritable Class TncConnection
    Implements IDisposable

    Private Const BeaconMinimumGapMs As Integer = 5000
    Private Const MessageMinimumGapMs As Integer = 750
    Private Const DispatchIntervalMs As Integer = 250
    Private Const ConverseModeSettleMs As Integer = 500
    Private Const ThreadJoinTimeoutMs As Integer = 2000
    Private Const StartupSequenceCancelWaitMs As Integer = 3000
    Private Const NetworkConnectDelayMs As Integer = 1000
    Private Const NetworkConnectTimeoutMs As Integer = 10000
    Private Const NetworkReadBufferBytes As Integer = 4096
    Private Const NetworkKeepAliveIdleMs As Integer = 30000
    Private Const NetworkKeepAliveIntervalMs As Integer = 3000
    Private Const MinimumSerialLineLength As Integer = 5
    Private Const MinimumNetworkFrameLength As Integer = 6
    Private Const GpsSentencePrefix As Char = "$"c
    Private Const TncPromptText As String = "cmd:"
    Private Const TinyTrak4ConfigurationMessage As String = "Please power-cycle the TinyTrak4, wait for the blue LED and then immediately click OK to continue. This power-cycle is required to ensure that the TinyTrak4 will go into configuration mode and not send all the configuration commands from the startup file into the air via RF. To be safe, you could turn your radio off. You should see 'Press ESC 3 times to enter TT4 Options Menu' as the last message from TT4. Turn your radio back on when you see that message. If the TT4 is not responding at all, check your settings and ensure 19,200 baud and XonXoff flow control."

    ' KISS frames carry raw binary; Latin-1 maps every byte value to one
    ' character, so text round-trips losslessly.
    Private Shared ReadOnly KissEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")

    Private ReadOnly _owner As Control
    Private ReadOnly _settings As TncSettings
    Private ReadOnly _dispatchTimer As System.Windows.Forms.Timer
    Private ReadOnly _sendQueue As Queue(Of PendingSend) = New Queue(Of PendingSend)()
    Private ReadOnly _yaesuReassembler As YaesuPacketReassembler = New YaesuPacketReassembler()
    ''' <summary>
    ''' MinValue lets the first queued packet go out on the first tick.
    ''' </summary>
    Private _lastSendTime As DateTime = DateTime.MinValue
    Private _state As TncState = TncState.Off

    'the user wants this TNC on; decides whether a dropped network link is
    'repaired automatically
    Private _isIntentConnected As Boolean
    Private _isDisposed As Boolean

    'the transport of the current connection, resolved once per connect
    Private _activeIsNetwork As Boolean
    Private _activeUsesKiss As Boolean
    Private _activeIsTinyTrak4 As Boolean
    Private _activeIsLoRaTnc2 As Boolean
    Private _activeIsYaesu As Boolean

    ' serial connection
    Private _activeComPort As String = String.Empty
    Private _connectedDescription As String
    Private _serialPort As SerialPort
    Private _serialReadThread As Thread
    Private _isSerialReading As Boolean

    ' startup command sequence of this connection
    Private _startupTask As Task
    Private _isStartupCancelled As Boolean

    ' network connection
    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _networkReadThread As Thread
    Private _isNetworkReading As Boolean

    ' connect generation counter; bumped on every connect attempt and disconnect,
    ' so a slow worker that finishes after a newer attempt is ignored
    Private _connectGeneration As Integer
    Private _isReconnectErrorReported As Boolean

    ''' <summary>
    ''' A complete TNC2 packet was received; raised on the UI thread.
    ''' </summary>
    Public Event PacketReceived As EventHandler(Of TncPacketReceivedEventArgs)

    ''' <summary>
    ''' A GPS sentence was received from this connection and passthrough routing
    ''' is enabled. Raised on UI thread.
    ''' </summary>
    Public Event GpsSentenceReceived As EventHandler(Of TncGpsSentenceEventArgs)

    ''' <summary>
    ''' The connection state changed.
    ''' </summary>
    Public Event StateChanged As EventHandler(Of TncStateChangedEventArgs)

    Public Sub New(owner As Control, settings As TncSettings)
        If owner Is Nothing Then Throw New ArgumentNullException("owner")
        If settings Is Nothing Then Throw New ArgumentNullException("settings")
        _owner = owner
        _settings = settings
        ' A Windows Forms timer ticks on the UI thread, so dispatch and its sleeps run there.
        _dispatchTimer = New System.Windows.Forms.Timer() With {.Interval = DispatchIntervalMs}
        AddHandler _dispatchTimer.Tick, AddressOf DispatchTimer_Tick
    End Sub

    Public ReadOnly Property TncNumber As Integer
        Get
            Return _settings.TncNumber
        End Get
    End Property

    Public ReadOnly Property Settings As TncSettings
        Get
            Return _settings
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return _settings.DisplayName
        End Get
    End Property

    Public ReadOnly Property State As TncState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _state = TncState.On
        End Get
    End Property

    ''' <summary>
    ''' True while a live connection uses KISS framing.
    ''' </summary>
    Public ReadOnly Property IsUsingKiss As Boolean
        Get
            Return _activeUsesKiss
        End Get
    End Property

    ''' <summary>
    ''' Starts the transport connection. Returns False if the connection cannot
    ''' open, already runs, or is blocked by the callsign-SSID rule.
    ''' </summary>
    Public Function Connect() As Boolean
        If _isDisposed Then Return False
        ' Reconnecting is not blocked, so a user connect during an outage starts a new attempt
        ' whose generation makes any pending watchdog attempt stale.
        If _state = TncState.On OrElse _state = TncState.Connecting Then Return False

        'the settings may block connecting with the current callsign SSID
        Dim blockMessage As String = _settings.GetSsidConnectBlockMessage(My.Settings.aprsMyCallsign)
        If blockMessage <> String.Empty Then
            Log("TncConnection.Connect: " & blockMessage)
            ReportEvent(blockMessage, EventSeverity.Warning)
            Return False
        End If

        ' The transport is captured once per connect; settings changed while connected take effect
        ' on the next connect.
        CaptureActiveType()
        If _activeIsNetwork Then
            Return StartNetworkConnect(isReconnect:=False)
        End If
        Return ConnectSerial()
    End Function

    ''' <summary>
    ''' Stops the connection and clears the user's intent to be connected.
    ''' Safe to call repeatedly.
    ''' </summary>
    Public Sub Disconnect()
        If _isDisposed Then Return
        _isIntentConnected = False
        _connectGeneration += 1 'invalidate any in-flight connect worker

        If _activeIsNetwork Then
            If _client IsNot Nothing OrElse Volatile.Read(_isNetworkReading) Then
                StopNetwork()
            End If
        ElseIf _serialPort IsNot Nothing Then
            StopSerial(isPortLost:=False)
        End If
        SetState(TncState.Off)
    End Sub

    ''' <summary>
    ''' Queues one outbound TNC2 packet for this TNC. Returns False when it was
    ''' not queued or sent. KISS modes convert the packet to a KISS frame;
    ''' network frames are written at once, serial packets are paced by the
    ''' dispatch timer.
    ''' </summary>
    Public Function SendPacket(tnc2Line As String, kind As TncPacketKind) As Boolean
        If Not IsConnected Then
            Log("TncConnection.SendPacket: " & DisplayName & " is not connected, packet not sent: " & tnc2Line)
            Return False
        End If

        ' A null line, a line without a colon or one starting with a colon is rejected;
        ' "A>B:hello" gives payload "hello".
        Dim colonIndex As Integer = If(tnc2Line, String.Empty).IndexOf(":"c)
        If colonIndex < 1 Then
            Log("!!Error in TncConnection.SendPacket: not a TNC2 packet: " & tnc2Line)
            Return False
        End If

        Dim payload As String = tnc2Line.Substring(colonIndex + 1)
        Dim minimumGapMs As Integer = If(kind = TncPacketKind.Beacon, BeaconMinimumGapMs, MessageMinimumGapMs)

        If _activeUsesKiss Then
            Dim kissFrame As String = Functions.ConvertTNC2toKISS(tnc2Line, _settings.KissTxPort)
            If kissFrame = "" Then
                Log("!!Error in TncConnection.SendPacket: KISS conversion failed, packet not sent: " & tnc2Line)
                Return False
            End If

            If _activeIsNetwork Then
                'network frames are written directly, without pacing
                Return WriteNetworkFrame(kissFrame, tnc2Line)
            End If

            _sendQueue.Enqueue(New PendingSend(SendMode.KissFrame, kissFrame, tnc2Line, minimumGapMs))
        ElseIf _activeIsTinyTrak4 Then
            ' This mode sends only the payload with a trailing CR; the LoRa mode below sends the
            ' whole TNC2 line.
            _sendQueue.Enqueue(New PendingSend(SendMode.DirectText, payload & vbCr, tnc2Line, minimumGapMs))
        ElseIf _activeIsLoRaTnc2 Then
            _sendQueue.Enqueue(New PendingSend(SendMode.DirectText, tnc2Line & vbCr, tnc2Line, minimumGapMs))
        Else
            ' The CR for converse mode is added when the packet is dispatched.
            _sendQueue.Enqueue(New PendingSend(SendMode.ConverseMode, payload, tnc2Line, minimumGapMs))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Called by the watchdog: starts one automatic reconnect attempt for a
    ''' network connection that lost its link and has not been disconnected by
    ''' the user.
    ''' </summary>
    Public Sub WatchdogTick()
        ' Only a network connection the user still wants, and that is waiting in Reconnecting, is
        ' retried; serial connections never reconnect on their own.
        If _isDisposed OrElse Not _activeIsNetwork OrElse Not _isIntentConnected OrElse _state <> TncState.Reconnecting Then Return
        StartNetworkConnect(isReconnect:=True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        ' Disconnect runs before _isDisposed is set because Disconnect returns early once it is.
        If _state <> TncState.Off Then Disconnect()
        _isDisposed = True
        _dispatchTimer.Stop()
        RemoveHandler _dispatchTimer.Tick, AddressOf DispatchTimer_Tick
        _dispatchTimer.Dispose()
    End Sub

    ''' <summary>
    ''' Resolves and remembers the transport of a connection for its lifetime.
    ''' </summary>
    Private Sub CaptureActiveType()
        _activeIsNetwork = _settings.IsNetworkKiss
        _activeUsesKiss = _settings.UsesKiss
        _activeIsTinyTrak4 = _settings.IsTinyTrak4
        _activeIsLoRaTnc2 = _settings.IsLoRaTnc2
        _activeIsYaesu = _settings.IsYaesuRxOnly
    End Sub

    Private Sub SetState(newState As TncState)
        If newState = _state Then Return
        Dim oldState As TncState = _state
        _state = newState
        ' The dispatch timer runs only for serial connections that are On; network frames are
        ' written directly and never queued.
        If newState = TncState.On AndAlso Not _activeIsNetwork Then
            _dispatchTimer.Start()
        ElseIf newState <> TncState.On Then
            _dispatchTimer.Stop()
        End If
        RaiseEvent StateChanged(Me, New TncStateChangedEventArgs(oldState, newState))
    End Sub

    Private Sub ClearSendQueue()
        If _sendQueue.Count > 0 Then
            Log("TncConnection: " & DisplayName & " disconnected, discarded " & _sendQueue.Count.ToString(CultureInfo.InvariantCulture) & " queued packet(s)")
            _sendQueue.Clear()
        End If
    End Sub

#Region "Serial port connection"

    Private Function ConnectSerial() As Boolean
        Dim comPort As String = _settings.ComPort
        ' The port name must exactly match a name the system lists; an empty name shows as
        ' "selected" in the message.
        If Array.IndexOf(SerialPort.GetPortNames(), comPort) = -1 Then
            Dim displayedPort As String = If(comPort = "", "selected", comPort)
            ReportEvent("TNC serial port " & displayedPort & " is not a valid serial port on this system. Please select a valid serial port for the TNC in Tools > Options > TNC " & TncNumber.ToString(CultureInfo.InvariantCulture) & ".", EventSeverity.Error)
            Return False
        End If

        Dim port As New SerialPort()
        Try
            ConfigureSerialPort(port, comPort)
            port.Open()
            ' Drops bytes buffered before this connection so the first line read is fresh.
            port.DiscardInBuffer()
            port.DiscardOutBuffer()
        Catch ex As Exception
            Log("!!Error in ConnectSerialTNC: A problem occurred while connecting to the TNC: " & ex.Message)
            ReportEvent("A problem occurred while connecting to the TNC: " & ex.Message, EventSeverity.Error)
            DisposeSerialPort(port, isPortLost:=False)
            Return False
        End Try
        _serialPort = port
        _activeComPort = comPort

        Try
            ' Set before the thread starts so the loop does not exit on its first check.
            Volatile.Write(_isSerialReading, True)
            _serialReadThread = New Thread(Sub() SerialReadLoop(port)) With {
                .IsBackground = True,
                .Name = DisplayName & " serial read"}
            _serialReadThread.Start()
        Catch ex As Exception
            Log("!!Error in ConnectSerialTNC: A problem occurred while creating the read thread: " & ex.Message)
            ReportEvent("A problem occurred while connecting to the TNC: " & ex.Message, EventSeverity.Error)
            Volatile.Write(_isSerialReading, False)
            _serialReadThread = Nothing
            DisposeSerialPort(port, isPortLost:=False)
            _serialPort = Nothing
            Return False
        End Try

        ' Startup scripts go only to non-KISS TNCs; a KISS TNC is connected as soon as the port is
        ' open.
        If _settings.SendStartupSequence AndAlso Not _activeUsesKiss AndAlso _settings.UsesScripts Then
            Dim commands As List(Of TncCommand)
            Dim portForSequence As SerialPort = port
            If _activeIsTinyTrak4 Then
                ' This modal box blocks the UI thread until OK, after the read thread has started
                ' and before the startup script is loaded.
                MsgBox(TinyTrak4ConfigurationMessage, vbOKOnly, "TinyTrak4 Configuration")
            End If
            Try
                commands = TncCommandFile.Load(TncCommandFile.GetStartupFilePath(_settings), _settings)
            Catch ex As Exception
                Log("!!Error in ConnectSerialTNC: A problem occurred while configuring the TNC: " & ex.Message)
                ReportEvent("A problem occurred while configuring the TNC: " & ex.Message, EventSeverity.Error)
                StopSerial(isPortLost:=False)
                Return False
            End Try
            ' While the script runs the state is Connecting, so SendPacket rejects packets until
            ' CompleteSerialConnect sets On.
            SetState(TncState.Connecting)
            Volatile.Write(_isStartupCancelled, False)
            ' The task gets this connection's port directly, not _serialPort, which a disconnect
            ' sets to Nothing.
            _startupTask = Task.Run(Sub() RunStartupSequence(portForSequence, commands))
            Return True
        End If

        CompleteSerialConnect()
        Return True
    End Function

    Private Sub ConfigureSerialPort(port As SerialPort, portName As String)
        port.PortName = portName
        port.BaudRate = _settings.BaudRate

        'enable the serial cable RTS / DTR signals 
        port.RtsEnable = True
        port.DtrEnable = True

        ' A value not listed here leaves the SerialPort default in place; the same holds for stop
        ' bits and flow control below.
        Select Case _settings.Parity
            Case "None" : port.Parity = Parity.None
            Case "Even" : port.Parity = Parity.Even
            Case "Mark" : port.Parity = Parity.Mark
            Case "Odd" : port.Parity = Parity.Odd
            Case "Space" : port.Parity = Parity.Space
        End Select

        port.DataBits = _settings.DataBits

        Select Case _settings.StopBits
            Case 1 : port.StopBits = StopBits.One
            Case 2 : port.StopBits = StopBits.Two
            Case 0 : port.StopBits = StopBits.One
        End Select

        Select Case _settings.FlowControl
            Case "XonXoff" : port.Handshake = Handshake.XOnXOff
            Case "None" : port.Handshake = Handshake.None
            Case "Hardware" : port.Handshake = Handshake.RequestToSend
            Case "XonXoff & Hardware" : port.Handshake = Handshake.RequestToSendXOnXOff
        End Select

        ' NUL bytes are kept because KISS frames carry binary data.
        ' DiscardNull stays at its default, False: Mono's SerialPort throws when it is set.

        'Limit translation: control characters will be translated       
        'Byte values 0 to 31 are control characters. See this address for more info about ASCII control characters: http://msdn.microsoft.com/en-us/library/e2ak43ws.aspx
        'Byte values 128 to 255 are part of the extended ASCII table: http://www.ascii-code.com/
        'To circumvent this translation, we need to pick a character that is not defined as a control character in the supported communication standard. 
        'In our broken marriage of byte values and characters, we need to pick this broken character whose deformed byte value is the same as the byte value of the control character we want to use as the terminator.
        'For KISS, that control character is FEND whose byte value is 192, 0xc0. "À" is the character whose byte value is 192 in ISO-8859-1 string encodings. 
        'The following code tells .NET to use ISO-8859-1 to translate between the 8 bit bytes and .NET strings that are defined to be in UNICODE which have 16 bits.
        port.Encoding = KissEncoding

        'The serial port compares NewLine after the byte translation, so the
        'terminator must be given as the character it becomes in ISO-8859-1.

        If _activeUsesKiss Then
            ' ReadLine splits on this terminator and drops it, so in KISS mode each returned line
            ' is the content between two FEND bytes, already turned into Latin-1 characters.
            port.NewLine = "À" 'see notes above 
        Else
            Select Case _settings.NewlineCharacter
                Case "LF" : port.NewLine = ControlChars.Lf                      '\n which for telnet is a control character
                Case "CR" : port.NewLine = ControlChars.Cr                      '\r which is a control character
            End Select
        End If

        ' ReadTimeout also sets how often the read loop rechecks its flag, since ReadLine blocks
        ' until a line or the timeout.
        port.ReadTimeout = My.Settings.serialportReadTimeout
        port.WriteTimeout = My.Settings.serialportWriteTimeout
    End Sub

    ''' <summary>
    ''' Sends the startup commands on the port given to the connect call, in
    ''' order, then completes the connection back on the UI thread.
    ''' </summary>
    Private Sub RunStartupSequence(port As SerialPort, commands As List(Of TncCommand))
        Try
            For Each command As TncCommand In commands
                If Volatile.Read(_isStartupCancelled) Then Return
                If command.IsPause Then
                    Thread.Sleep(ConverseModeSettleMs)
                Else
                    WriteSerialText(port, command.Text & vbCr)
                End If
            Next
            PostToUi(AddressOf CompleteStartupSequence)
        Catch ex As Exception
            Dim message As String = ex.Message
            PostToUi(Sub() FailStartupSequence(message))
        End Try
    End Sub

    Private Sub CompleteStartupSequence()
        ' A completion posted after a disconnect or a new cancel finds the state changed or the
        ' flag set and does nothing.
        If _state <> TncState.Connecting OrElse Volatile.Read(_isStartupCancelled) Then Return
        CompleteSerialConnect()
    End Sub

    Private Sub FailStartupSequence(errorMessage As String)
        If _state <> TncState.Connecting OrElse Volatile.Read(_isStartupCancelled) Then Return
        Log("!!Error in ConnectSerialTNC: A problem occurred while configuring the TNC: " & errorMessage)
        ReportEvent("A problem occurred while configuring the TNC: " & errorMessage, EventSeverity.Error)
        StopSerial(isPortLost:=False)
        SetState(TncState.Off)
    End Sub

    Private Sub CompleteSerialConnect()
        Log("ConnectSerialTNC: TNC Connected " & _settings.TncType & " " & _activeComPort & " " & _settings.BaudRate.ToString(CultureInfo.InvariantCulture) & " " & _settings.DataBits.ToString(CultureInfo.InvariantCulture) & _settings.Parity & _settings.StopBits.ToString(CultureInfo.InvariantCulture))
        _connectedDescription = _settings.TncTypeDisplayName & " on " & _activeComPort
        WriteCommMonitor("Connected to " & _connectedDescription & " at " & _settings.BaudRate.ToString(CultureInfo.InvariantCulture) & " baud", CommMonitor.CommType.TNCsend)
        SetState(TncState.On)
    End Sub

    Private Sub SerialReadLoop(port As SerialPort)
        While Volatile.Read(_isSerialReading)
            Try
                Dim data As String = port.ReadLine
                ' GPS sentences from a connection that is not the passthrough source are blanked
                ' here, and the length check below then drops them before they reach the UI
                ' thread.
                If data <> "" AndAlso data(0) = GpsSentencePrefix AndAlso Not _settings.IsGpsPassthroughSource Then
                    data = "" 'not a GPS payload source, drop it quietly
                End If
                ' Lines under 5 characters are never posted, including the blanked GPS lines and
                ' bare newline leftovers.
                If Volatile.Read(_isSerialReading) AndAlso data.Length >= MinimumSerialLineLength Then
                    'remove the TNC prompt text from the data string
                    Do While data.IndexOf(TncPromptText, StringComparison.Ordinal) <> -1
                        data = data.Replace(TncPromptText, "")
                    Loop
                    Dim lineData As String = data
                    PostToUi(Sub() HandleReceivedSerialLine(lineData))
                End If
            Catch ex As TimeoutException
                'TimeOutException occurs when there are no characters to read; nothing to do, just keep looping
            Catch ex As Exception When SerialPortHelpers.IsSerialPortLostException(ex)
                'the link went away under us (Bluetooth drop, cable pull, USB unplug)
                If Volatile.Read(_isSerialReading) Then
                    Dim message As String = ex.Message
                    PostToUi(Sub() HandleSerialPortLost(message))
                End If
                Exit While
            Catch ex As ThreadAbortException
                'the connection is stopping, harmless
            Catch ex As Exception
                If Volatile.Read(_isSerialReading) Then Log("!!Unexpected error in tncRead: " & ex.GetType().Name & ": " & ex.Message)
                ' Waits 250 ms after an unexpected error so a repeating failure does not spin the
                ' thread.
                Thread.Sleep(DispatchIntervalMs)
            End Try
        End While
    End Sub

    Private Sub HandleReceivedSerialLine(line As String)
        If _isDisposed OrElse Not Volatile.Read(_isSerialReading) Then Return
        'strip a leading newline left over from the previous line
        If line.Length > 0 AndAlso line(0) = ControlChars.Lf Then line = line.Substring(1)

        If line.Length = 0 Then Return
        If line(0) = GpsSentencePrefix Then
            'GPS sentences are only passed on when this connection is the
            'designated GPS payload source
            If _settings.IsGpsPassthroughSource Then RaiseEvent GpsSentenceReceived(Me, New TncGpsSentenceEventArgs(line))
            Return
        End If

        Dim packetText As String = If(_activeUsesKiss, Functions.ConvertKISStoTNC2(line), line)
        WriteCommMonitor(packetText, CommMonitor.CommType.TNCread)
        DeliverPacket(packetText)
    End Sub

    Private Sub HandleSerialPortLost(errorMessage As String)
        If _isDisposed OrElse Not Volatile.Read(_isSerialReading) Then Return
        ' A loss notice that arrives after the connection is already Off or Reconnecting is
        ' ignored.
        If _state <> TncState.On AndAlso _state <> TncState.Connecting Then Return

        Log("!!Error in tncRead: Serial port lost: " & errorMessage)
        ReportEvent("TNC serial port " & _activeComPort & " stopped responding (" & errorMessage & "). Disconnected from TNC. Check the cable or Bluetooth connection, then reconnect.", EventSeverity.Error)
        StopSerial(isPortLost:=True)
        SetState(TncState.Off)
    End Sub

    Private Sub StopSerial(isPortLost As Boolean)
        Dim port As SerialPort = _serialPort
        ' Cancelled first so the startup task is stopped, or waited for up to 3 s, before the
        ' shutdown script writes to the same port.
        CancelStartupSequence()
        ' A lost port clears the reading flag at once, so lines and loss notices already posted
        ' are ignored; the shutdown script is also skipped because the port cannot take it.
        If isPortLost Then Volatile.Write(_isSerialReading, False)
        ' The shutdown script runs only after a completed connect (state On), never during
        ' Connecting, and only for non-KISS connections that use scripts.
        If Not isPortLost AndAlso _state = TncState.On AndAlso port IsNot Nothing AndAlso _settings.SendShutdownSequence AndAlso Not _activeUsesKiss AndAlso _settings.UsesScripts Then
            SendShutdownSequence(port)
        End If

        ' The read loop notices this only after its ReadLine returns, at most one ReadTimeout
        ' later; Join then waits up to 2000 ms before aborting.
        Volatile.Write(_isSerialReading, False)
        Dim readThread As Thread = _serialReadThread

        Try
            If readThread IsNot Nothing AndAlso readThread.IsAlive Then
                If Not readThread.Join(ThreadJoinTimeoutMs) Then readThread.Abort()
            End If
            If port IsNot Nothing AndAlso port.IsOpen Then
                If Not isPortLost Then port.DiscardInBuffer() 'lets Close() return quickly
                port.Close()
            End If
        Catch ex As Exception
            If isPortLost Then
                Log("DisconnectSerialTNC: closing the lost port failed (expected after device removal): " & ex.Message)
            Else
                ReportEvent("A problem occurred while shutting down TNC: " & ex.Message, EventSeverity.Warning)
            End If
        End Try

        DisposeSerialPort(port, isPortLost)
        _serialPort = Nothing
        _serialReadThread = Nothing

        ClearSendQueue()
        WriteDisconnectedLine(If(isPortLost, " (the port stopped responding)", String.Empty))
        Log("DisconnectSerialTNC: TNC disconnected")
    End Sub

    Private Sub SendShutdownSequence(port As SerialPort)
        Try
            For Each command As TncCommand In TncCommandFile.Load(TncCommandFile.GetShutdownFilePath(_settings), _settings)
                If command.IsPause Then
                    Thread.Sleep(ConverseModeSettleMs)
                Else
                    WriteSerialText(port, command.Text & vbCr)
                End If
            Next
        Catch ex As Exception
            Log("!!Error in DisconnectSerialTNC: A problem occurred while sending the shutdown sequence: " & ex.Message)
            ReportEvent("A problem occurred while configuring the TNC: " & ex.Message, EventSeverity.Error)
        End Try
    End Sub

    Private Sub CancelStartupSequence()
        Volatile.Write(_isStartupCancelled, True)
        Dim task As Task = _startupTask
        _startupTask = Nothing
        ' The task checks the cancel flag only between commands, so a pause or a blocking write
        ' can delay its exit; the wait is capped at 3000 ms.
        If task Is Nothing OrElse task.IsCompleted Then Return
        Try
            If Not task.Wait(StartupSequenceCancelWaitMs) Then
                Log("TncConnection: startup sequence did not stop within " & StartupSequenceCancelWaitMs.ToString(CultureInfo.InvariantCulture) & " ms")
            End If
        Catch ex As AggregateException
            Log("TncConnection: startup sequence ended with an error: " & ex.GetBaseException().Message)
        End Try
    End Sub

    Private Shared Sub DisposeSerialPort(port As SerialPort, isPortLost As Boolean)
        If port Is Nothing Then Return
        ' A lost port that still reports itself open is left undisposed.
        If isPortLost AndAlso port.IsOpen Then Return
        Try
            port.Dispose()
        Catch ex As Exception
            Log("TncConnection: disposing the serial port failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and sends at most one queued serial packet. Sends in
    ''' converse mode: CONV, the packet, ctrl-C. The 500 ms sleeps settle
    ''' the TNC's mode switching and packet generation.
    ''' </summary>
    Private Sub DispatchTimer_Tick(sender As Object, e As EventArgs)
        If _sendQueue.Count = 0 Then Return

        Dim pending As PendingSend = _sendQueue.Peek()
        ' The gap is measured from the last send of any kind to the gap of the packet at the head.
        ' For example, a beacon queued 1 s after a message was sent waits 4 more seconds, and
        ' anything behind it waits too.
        If (DateTime.Now - _lastSendTime).TotalMilliseconds < pending.MinimumGapMs Then Return

        ' The packet leaves the queue and the send time moves on before the connection is checked,
        ' so a packet dequeued without a port is dropped rather than retried.
        _sendQueue.Dequeue()
        _lastSendTime = DateTime.Now

        Dim port As SerialPort = _serialPort
        If port Is Nothing OrElse Not IsConnected Then Return
        Select Case pending.Mode
            Case SendMode.KissFrame
                WriteSerialKissFrame(port, pending.Wire, pending.DisplayText)
            Case SendMode.DirectText
                Log("SerialBeaconTimer send: " & pending.Wire)
                WriteSerialText(port, pending.Wire)
            Case SendMode.ConverseMode
                Log("SerialBeaconTimer send: " & pending.Wire)
                ' CONV enters converse mode and ctrl-C (character 3) leaves it; with three 500 ms
                ' settles, each converse send holds the UI thread for about 1.5 s.
                WriteSerialText(port, "CONV" & vbCr)
                Thread.Sleep(ConverseModeSettleMs)
                WriteSerialText(port, pending.Wire & vbCr)
                Thread.Sleep(ConverseModeSettleMs)
                WriteSerialText(port, ChrW(3))
                Thread.Sleep(ConverseModeSettleMs)
        End Select
    End Sub

    Private Sub WriteSerialKissFrame(port As SerialPort, kissFrame As String, displayText As String)
        Try
            port.Write(kissFrame)
            RunOnUi(Sub() WriteCommMonitor("KISS TNC send>>  " & displayText, CommMonitor.CommType.TNCsend))
            Log("SendSerialTNC: Sent " & displayText)
        Catch ex As Exception
            Log("!!Error in SendSerialTNC: " & ex.Message)
            ReportEvent("Could not send " & displayText & " to TNC. Error: " & ex.Message, EventSeverity.Error)
        End Try
    End Sub

    Private Sub WriteSerialText(port As SerialPort, text As String)
        Try
            port.Write(text)
            RunOnUi(Sub() WriteCommMonitor("TNC send>>  " & text.Replace(ChrW(3), "(ctrl-C)"), CommMonitor.CommType.TNCsend))
            Log("SendSerialTNC: Sent " & text)
        Catch ex As Exception
            Log("!!Error in SendSerialTNC: " & ex.Message)
            ' On the startup worker thread the error goes back to RunStartupSequence, which reports
            ' it on the UI thread and stops the connection.
            If _owner.InvokeRequired Then Throw
            ReportEvent("Could not send " & text & " to TNC. Error: " & ex.Message, EventSeverity.Error)
        End Try
    End Sub

#End Region

#Region "Network port connection"

    ''' <summary>
    ''' Starts a network KISS connect on a worker thread. An initial connect
    ''' shows Connecting; a watchdog reconnect stays at Reconnecting and reports
    ''' its error once until it succeeds.
    ''' </summary>
    Private Function StartNetworkConnect(isReconnect As Boolean) As Boolean
        Dim networkHost As String = _settings.NetworkHost
        Dim endpoint As String = _settings.NetworkEndpointText
        Dim networkPort As Integer
        ' The port must parse as an invariant-culture integer from 1 to 65535; "0", "" or "70000"
        ' is rejected.
        If Not Integer.TryParse(_settings.NetworkPort, NumberStyles.Integer, CultureInfo.InvariantCulture, networkPort) OrElse networkPort < 1 OrElse networkPort > 65535 Then
            Log("!!Error in ConnectNetworkTNC: invalid port number : Tried to connect to " & endpoint)
            ReportEvent("A problem occurred while connecting to network TNC at " & endpoint & " Error: '" & _settings.NetworkPort & "' is not a valid TCP port number. Disconnected from network TNC.", EventSeverity.Error)
            ' No generation is taken here, so an invalid port never starts a worker.
            SetState(If(_isIntentConnected, TncState.Reconnecting, TncState.Off))
            Return False
        End If

        ' Each attempt gets its own generation number; the worker carries it back so
        ' CompleteNetworkConnect can tell whether this attempt is still the current one.
        _connectGeneration += 1
        Dim generation As Integer = _connectGeneration
        SetState(If(isReconnect, TncState.Reconnecting, TncState.Connecting))

        Task.Run(Sub() ConnectNetworkWorker(generation, networkHost, networkPort, isReconnect))
        Return True
    End Function

    Private Sub ConnectNetworkWorker(generation As Integer, host As String, portNumber As Integer, isReconnect As Boolean)
        Dim client As TcpClient = Nothing
        Try
            ' Every attempt, including watchdog reconnects, waits 1000 ms before connecting, so a
            ' result can take up to 11 s (1000 plus the 10000 ms connect timeout).
            Thread.Sleep(NetworkConnectDelayMs)

            client = New TcpClient()
            WaitForConnect(client.ConnectAsync(host, portNumber))
            If Not client.GetStream().CanWrite Then Throw New IOException("Could not write to network TNC stream. Check Internet connection.")
            EnableKeepAlive(client.Client)
            PostToUi(Sub() CompleteNetworkConnect(generation, client, isReconnect, Nothing))
        Catch ex As Exception
            ' Wait wraps the connect failure in an AggregateException, so the inner message is the
            ' one reported, for example the socket error text for a refused connection.
            Dim message As String = If(TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            CloseQuietly(client)
            PostToUi(Sub() CompleteNetworkConnect(generation, Nothing, isReconnect, message))
        End Try
    End Sub

    ''' <summary>
    ''' Enables TCP keepalive so a network TNC host that drops off without a FIN
    ''' is still detected, bounding detection to about half a minute instead of
    ''' the operating system's default of hours.
    ''' </summary>
    Private Shared Sub EnableKeepAlive(socket As Socket)
        Try
            'struct tcp_keepalive layout for SIO_KEEPALIVE_VALS: on/off, idle ms, interval ms
            Dim keepAliveValues(11) As Byte
            BitConverter.GetBytes(1UI).CopyTo(keepAliveValues, 0)
            BitConverter.GetBytes(CUInt(NetworkKeepAliveIdleMs)).CopyTo(keepAliveValues, 4)
            BitConverter.GetBytes(CUInt(NetworkKeepAliveIntervalMs)).CopyTo(keepAliveValues, 8)
            socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            socket.IOControl(IOControlCode.KeepAliveValues, keepAliveValues, Nothing)
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is NotSupportedException
            Log("Network TNC: could not enable TCP keepalive, a TNC host that drops off without closing the connection may go unnoticed: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub WaitForConnect(connectTask As Task)
        ' If Wait times out, ConnectAsync may still fault later; this continuation reads the
        ' exception so the late failure counts as observed.
        connectTask.ContinueWith(Sub(finished) ObserveTaskException(finished), TaskContinuationOptions.OnlyOnFaulted)
        If Not connectTask.Wait(NetworkConnectTimeoutMs) Then Throw New TimeoutException("No answer within " & (NetworkConnectTimeoutMs \ 1000).ToString(CultureInfo.InvariantCulture) & " seconds")
    End Sub

    Private Shared Sub ObserveTaskException(finishedTask As Task)
        ' Reading Exception is enough to mark the fault as observed.
        Dim unused As AggregateException = finishedTask.Exception
    End Sub

    Private Sub CompleteNetworkConnect(generation As Integer, client As TcpClient, isReconnect As Boolean, errorMessage As String)
        ' Disconnect and every newer attempt bump _connectGeneration, so a worker result carrying
        ' an older number belongs to nobody and its client is closed here rather than stored.
        If generation <> _connectGeneration OrElse _isDisposed Then
            CloseQuietly(client)
            Return
        End If

        Dim endpoint As String = _settings.NetworkEndpointText
        If client Is Nothing Then
            Log("!!Error in ConnectNetworkTNC: " & errorMessage & " : Tried to connect to " & endpoint)
            ' A user-started attempt always reports its error; a reconnect reports only the first
            ' failure of an outage, and later failures are only logged.
            If Not isReconnect OrElse Not _isReconnectErrorReported Then
                ReportEvent("A problem occurred while connecting to network TNC at " & endpoint & " Error: " & errorMessage & ". Disconnected from network TNC.", EventSeverity.Error)
                If isReconnect Then _isReconnectErrorReported = True
            End If
            If isReconnect Then Log("WatchdogTimer: Network TNC reconnect attempt failed, will retry.")
            SetState(If(_isIntentConnected, TncState.Reconnecting, TncState.Off))
            Return
        End If

        Try
            _client = client
            _stream = client.GetStream()
            Dim connectedStream As NetworkStream = _stream
            Volatile.Write(_isNetworkReading, True)
            ' The loop gets this connection's stream, not the field, which StopNetwork sets to
            ' Nothing.
            _networkReadThread = New Thread(Sub() NetworkReadLoop(connectedStream)) With {
                .IsBackground = True,
                .Name = DisplayName & " network read"}
            _networkReadThread.Start()
        Catch ex As Exception
            ReportEvent("A problem occurred while connecting to network TNC: " & ex.Message & ". Disconnected from network TNC.", EventSeverity.Error)
            Log("!!Error in ConnectNetworkTNC while creating the read thread: " & ex.Message)
            StopNetwork()
            SetState(If(_isIntentConnected, TncState.Reconnecting, TncState.Off))
            Return
        End Try

        ' Intent is set only once a network connect succeeds, so a failed first attempt ends at
        ' Off with no watchdog retries, while a link lost later goes to Reconnecting.
        _isIntentConnected = True
        ' Re-arms reporting, so the first failure of the next outage is shown again.
        _isReconnectErrorReported = False
        _connectedDescription = "network TNC at " & endpoint
        WriteCommMonitor("Connected to " & _connectedDescription, CommMonitor.CommType.TNCsend)
        Log("ConnectNetworkTNC: Network TNC " & endpoint & " connected.")
        If isReconnect Then
            Log("WatchdogTimer: Network TNC reconnected.")
            ReportEvent("Network TNC reconnected successfully.", EventSeverity.Info)
        End If
        SetState(TncState.On)
    End Sub

    ''' <summary>
    ''' Runs on its own thread. Reads the network stream and reassembles KISS
    ''' frames until the stream is closed. Hands received frames and a lost
    ''' connection back to the UI thread.
    ''' </summary>
    Private Sub NetworkReadLoop(stream As NetworkStream)
        Dim decoder As New KissFrameDecoder()
        Dim buffer(NetworkReadBufferBytes - 1) As Byte
        While Volatile.Read(_isNetworkReading)
            Try
                Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)
                If bytesRead = 0 Then
                    ' A zero-byte read means the peer closed the connection in an orderly way.
                    If Volatile.Read(_isNetworkReading) Then PostToUi(Sub() HandleNetworkConnectionLost("The network TNC closed the connection."))
                    Exit While
                End If
                Dim discardedOnOverflow As Boolean
                For Each kissFrame As Byte() In decoder.Append(buffer, bytesRead, discardedOnOverflow)
                    ' Frames under 6 bytes are skipped; the rest become Latin-1 strings, one
                    ' character per byte.
                    If kissFrame.Length < MinimumNetworkFrameLength Then Continue For 'too short to hold a packet
                    Dim receivedFrame As String = KissEncoding.GetString(kissFrame)
                    PostToUi(Sub() HandleReceivedNetworkFrame(receivedFrame))
                Next
                If discardedOnOverflow Then
                    Log("networkTNCRead: discarded more than " & NetworkReadBufferBytes.ToString(CultureInfo.InvariantCulture) & " bytes without a KISS frame end (FEND). Is the TNC in KISS mode?")
                End If
            Catch ex As ThreadAbortException
                'the connection is stopping, harmless
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
                If Volatile.Read(_isNetworkReading) Then
                    Dim message As String = ex.Message
                    PostToUi(Sub() HandleNetworkConnectionLost(message))
                End If
                Exit While
            Catch ex As Exception
                If Volatile.Read(_isNetworkReading) Then Log("!!Unexpected error in networkTNCRead: " & ex.Message)
                Thread.Sleep(DispatchIntervalMs)
            End Try
        End While
    End Sub

    Private Sub HandleReceivedNetworkFrame(frameText As String)
        ' Frames posted before a stop arrive after the reading flag is cleared and are dropped
        ' here.
        If _isDisposed OrElse Not Volatile.Read(_isNetworkReading) Then Return
        Dim packetText As String = Functions.ConvertKISStoTNC2(frameText)
        WriteCommMonitor(packetText, CommMonitor.CommType.TNCread)
        DeliverPacket(packetText)
    End Sub

    Private Sub HandleNetworkConnectionLost(errorMessage As String)
        If _isDisposed OrElse Not Volatile.Read(_isNetworkReading) Then Return
        Log("!!Error in networkTNCRead: Connection lost: " & errorMessage)
        ReportEvent("Network TNC connection lost. Reconnecting automatically...", EventSeverity.Warning)
        StopNetwork(isConnectionLost:=True)
        SetState(If(_isIntentConnected, TncState.Reconnecting, TncState.Off))
    End Sub

    Private Function WriteNetworkFrame(kissFrame As String, displayText As String) As Boolean
        Dim stream As NetworkStream = _stream
        ' Writes happen only while the read loop is active, so a stopped or lost connection
        ' returns False without trying.
        If stream Is Nothing OrElse Not Volatile.Read(_isNetworkReading) OrElse Not stream.CanWrite Then Return False
        Try
            Dim frameBytes As Byte() = KissEncoding.GetBytes(kissFrame)
            stream.Write(frameBytes, 0, frameBytes.Length)
            WriteCommMonitor("network TNC send>>  " & displayText, CommMonitor.CommType.TNCsend)
            Log("networkTNCWrite: Sent " & displayText)
            Return True
        Catch ex As Exception
            Log("!!Error in networkTNCWrite. Could not write to network stream: " & ex.Message & " Original message: " & displayText)
            ReportEvent("Network TNC connection was severed. Reconnecting automatically...", EventSeverity.Warning)
            ' A failed write is handled like a lost connection: the link is torn down and the
            ' watchdog retries if the user still wants it.
            StopNetwork(isConnectionLost:=True)
            SetState(If(_isIntentConnected, TncState.Reconnecting, TncState.Off))
            Return False
        End Try
    End Function

    Private Sub StopNetwork(Optional isConnectionLost As Boolean = False)
        ' Cleared first, so the IOException or ObjectDisposedException the read loop gets from the
        ' closing stream is not reported as a lost connection.
        Volatile.Write(_isNetworkReading, False)
        Dim stream As NetworkStream = _stream
        Dim client As TcpClient = _client
        Dim readThread As Thread = _networkReadThread
        ' Fields are cleared before closing, so a second call finds nothing left to close.
        _stream = Nothing
        _client = Nothing
        _networkReadThread = Nothing

        Try
            If stream IsNot Nothing Then stream.Close()
        Catch ex As Exception
            Log("!!Error in DisconnectNetworkTNC: " & ex.Message)
        End Try
        CloseQuietly(client)
        Try
            If readThread IsNot Nothing AndAlso readThread.IsAlive AndAlso Not readThread.Join(ThreadJoinTimeoutMs) Then
                readThread.Abort()
            End If
        Catch ex As Exception
            Log("!!Error in DisconnectNetworkTNC: " & ex.Message)
        End Try

        ClearSendQueue()
        WriteDisconnectedLine(If(isConnectionLost, " (connection lost)", String.Empty))
        Log("DisconnectNetworkTNC: Disconnected")
    End Sub

    Private Sub WriteDisconnectedLine(reasonSuffix As String)
        ' The disconnect line is written once per connection; clearing the description makes a
        ' second stop write nothing.
        If _connectedDescription Is Nothing Then Return
        Dim connectedDescription As String = _connectedDescription
        _connectedDescription = Nothing
        Try
            WriteCommMonitor("Disconnected from " & connectedDescription & reasonSuffix, CommMonitor.CommType.TNCsend)
        Catch ex As Exception
            Log("TncConnection: could not write the disconnect line to the Comm Monitor: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub CloseQuietly(client As TcpClient)
        If client Is Nothing Then Return
        Try
            client.Close()
        Catch ex As Exception
            Log("TncConnection: closing the network connection failed: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Applies the Yaesu RX-only frame reassembly and raises the packet event.
    ''' </summary>
    Private Sub DeliverPacket(packet As String)
        ' Empty text, for example from a failed KISS conversion, is never raised.
        If String.IsNullOrEmpty(packet) Then Return
        If _activeIsYaesu Then
            Dim reassembled As String = Nothing
            If Not _yaesuReassembler.TryAssemble(packet, reassembled) Then Return
            packet = reassembled
        End If
        RaiseEvent PacketReceived(Me, New TncPacketReceivedEventArgs(packet))
    End Sub

    ''' <summary>
    ''' Writes text to the Comm Monitor, prefixed with the TNC name; TNC 2 uses
    ''' its own read and send types.
    ''' </summary>
    Private Sub WriteCommMonitor(text As String, commType As CommMonitor.CommType)
        ' TNC 2 writes with its own read and send types; every other TNC number uses the general
        ' ones.
        If TncNumber = 2 Then
            Select Case commType
                Case CommMonitor.CommType.TNCread
                    commType = CommMonitor.CommType.Tnc2Read
                Case CommMonitor.CommType.TNCsend
                    commType = CommMonitor.CommType.Tnc2Send
            End Select
        End If
        My.Forms.CommMonitor.Write("[" & DisplayName & "] " & text, commType)
    End Sub

    Private Sub ReportEvent(text As String, severity As EventSeverity)
        If TncSettings.IsDualTncInUse Then text = DisplayName & ": " & text
        My.Forms.EventsList.Write(text, severity)
    End Sub

    Private Sub RunOnUi(action As Action)
        ' On the UI thread the action runs at once; from a worker it is posted and runs later.
        If _owner.InvokeRequired Then
            PostToUi(action)
        Else
            action()
        End If
    End Sub

    Private Sub PostToUi(action As Action)
        Try
            ' Once the owner is closed or has no handle, posted work is dropped without running.
            If _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return
            _owner.BeginInvoke(action)
        Catch ex As Exception
            Log("TncConnection: could not marshal to UI thread: " & ex.Message)
        End Try
    End Sub

    Private Enum SendMode
        KissFrame
        DirectText
        ConverseMode
    End Enum

    Private NotInheritable Class PendingSend
        Public ReadOnly Mode As SendMode
        Public ReadOnly Wire As String
        Public ReadOnly DisplayText As String
        Public ReadOnly MinimumGapMs As Integer

        Public Sub New(mode As SendMode, wire As String, displayText As String, minimumGapMs As Integer)
            Me.Mode = mode
            Me.Wire = wire
            Me.DisplayText = displayText
            Me.MinimumGapMs = minimumGapMs
        End Sub
    End Class

    ''' <summary>
    ''' Reassembles Yaesu RX-only TNC2 packets: a header line ending in ':' is
    ''' remembered and joined with the following data line into one packet.
    ''' </summary>
    Friend NotInheritable Class YaesuPacketReassembler
        Private _headerLine As String = String.Empty

        ''' <summary>
        ''' Feed each received line in order. The assembled packet is returned
        ''' through packet when the function returns true; a false return means
        ''' the line was a header line.
        ''' </summary>
        Public Function TryAssemble(line As String, ByRef packet As String) As Boolean
            ' A header line contains " [" and "<UI" and ends with ":"; "A>B [x] <UI>:" keeps
            ' "A>B", and a following "hello" becomes "A>B:hello".
            Dim headerEnd As Integer = line.IndexOf(" [", StringComparison.Ordinal)
            If headerEnd <> -1 AndAlso line.IndexOf("<UI", StringComparison.Ordinal) <> -1 AndAlso line.EndsWith(":", StringComparison.Ordinal) Then
                _headerLine = line.Substring(0, headerEnd)
                packet = Nothing
                Return False
            End If
            ' A data line with no stored header still comes out, as ":" followed by the line; the
            ' header is used only once.
            packet = _headerLine & ":" & line
            _headerLine = String.Empty
            Return True
        End Function
    End Class

End Class
