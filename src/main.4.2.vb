' Manages the main form's TNCs (up to two), their status-bar labels and menu, the GPS status line,
' startup diagnostic logging and the text encoding used for RF packets. CreateTncConnections
' builds both TncConnection objects once and wires their StateChanged, PacketReceived and
' GpsSentenceReceived events back into this form. Each state change refreshes
' UpdateTncStatusLabels and UpdateTncMenu, so the labels and menu text follow each TNC's State.
' While a received packet is processed, _currentRxTncNumber names the TNC that heard it, which
' ReplyTncNumber, AddReceivedViaNode and GetRxTncNumber read. Outgoing text goes through
' BuildRfPacket, which encodes the info field with ToRfByteString, and is sent by TransmitOnRf,
' which checks each TNC's connection and transmit-block reason.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Ports
Imports System.Text
Imports Newtonsoft.Json
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

#Region "Fields"

#End Region

#Region "Code"

    ''' <summary>
    ''' Writes a startup block of environment details to the debug log, first deleting the old log
    ''' when logAlwaysStartNewLogfile is set. Any exception is caught by the outer Try and
    ''' discarded, so a failure here is not passed on to the caller.
    ''' </summary>
    Private Sub initLogfile()
        Try
            Dim logfile As FileInfo
            Dim clsWMI As New clsWMI()
            ' strOutputFolder accumulates the COM port names, and strOutputFile serves as the loop
            ' variable over those names.
            Dim strOutputFolder As String = ""
            Dim strOutputFile As String
            Dim screenCount As Integer = 0

            Try
                ' The path is _userPath joined directly to the setting, with no separator
                ' inserted. If the deletion fails, the inner Catch lets logging carry on into the
                ' existing file.
                logfile = New FileInfo(_userPath & My.Settings.debugLog)
                If My.Settings.logAlwaysStartNewLogfile And logfile.Exists Then Kill(_userPath & My.Settings.debugLog)
            Catch ex As Exception

            End Try

            ' These lines are written in a fixed order, and the labels are padded so that the
            ' values line up in the log.
            Log("PinPoint starting...")
            Log("PinPoint version:       " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString + " Build: 261110")
            Log("Call sign:              " & My.Settings.aprsMyCallsign)
            Log("APRS path:              " & My.Settings.aprsMyPath)
            Log("Application path:       " & _applicationPath)
            Log("User directory path:    " & _userPath)
            Log("Windows directory:      " & clsWMI.WindowsDirectory)
            Log("Computer name:          " & clsWMI.ComputerName)
            Log("Computer manufacturer:  " & clsWMI.Manufacturer)
            Log("Computer model:         " & clsWMI.Model)
            Log("OS name:                " & clsWMI.OsName)
            Log("OS version:             " & clsWMI.OSVersion)
            Log("System type:            " & clsWMI.SystemType)
            Log("Total physical memory:  " & clsWMI.TotalPhysicalMemory)
            Log("Metric:                 " & RegionInfo.CurrentRegion.IsMetric.ToString)

            ' Screens are numbered from 1 in Screen.AllScreens order, so two monitors give "Screen
            ' 1 …" and "Screen 2 …".
            For Each s As Screen In Screen.AllScreens
                screenCount += 1
                Log("Screen " & screenCount.ToString() & " resolution:    " & s.Bounds.Width.ToString() & " x " & s.Bounds.Height.ToString())
            Next

            'Log available COM ports
            serialPorts = SerialPort.GetPortNames()
            ' Ports COM1 and COM3 give the logged list "COM1 COM3 ", with a trailing space.
            If serialPorts.Count <> 0 Then
                'use available com ports
                For Each strOutputFile In serialPorts
                    strOutputFolder = strOutputFolder & strOutputFile & " "
                Next

                Log("COM ports available:    " & strOutputFolder)
            Else
                Log("No COM ports available")
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setting NegativeMode inverts the map's colours, and passing False restores normal rendering.
    ''' </summary>
    Private Sub mapNightMode(nightModeOn As Boolean)
        MapControl1.NegativeMode = nightModeOn
    End Sub

    ' Only TNC 1's connection state is surfaced here; TNC 2 is managed
    ' independently via the TNC menu.
    Private ReadOnly Property IsTncConnected As Boolean
        Get
            Return _tnc1 IsNot Nothing AndAlso _tnc1.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' True for Connecting and Reconnecting as well as On, since any state other than Off counts as
    ''' active.
    ''' </summary>
    Private ReadOnly Property IsAnyTncActive As Boolean
        Get
            Return Tncs.Any(Function(tnc) tnc.State <> TncState.Off)
        End Get
    End Property

    ''' <summary>
    ''' The callsign counts as in use when any TNC is not Off, when APRS-IS is connected, or when an
    ''' APRS-IS connection is intended.
    ''' </summary>
    Friend Function IsCallsignInUse() As Boolean
        Return IsAnyTncActive OrElse _APRSISConnected OrElse _APRSISintentConnected
    End Function

    ''' <summary>
    ''' The array is rebuilt from the fields on every enumeration, and Nothing entries are dropped.
    ''' Before CreateTncConnections runs, the sequence is therefore empty.
    ''' </summary>
    Private ReadOnly Property Tncs As IEnumerable(Of TncConnection)
        Get
            Return {_tnc1, _tnc2}.Where(Function(tnc) tnc IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Any number other than 1 or 2 returns Nothing, including 0, which means no receiving TNC.
    ''' Callers treat Nothing as not connected or fall back to defaults.
    ''' </summary>
    Private Function GetTnc(tncNumber As Integer) As TncConnection
        Select Case tncNumber
            Case 1
                Return _tnc1
            Case 2
                Return _tnc2
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The _tnc1 Is Nothing guard makes this run once, so repeated calls add no duplicate handlers
    ''' or status labels. Both TNCs are always created, and whether TNC 2 shows depends only on
    ''' IsDualTncInUse.
    ''' </summary>
    Private Sub CreateTncConnections()
        If _tnc1 Is Nothing Then
            _tnc1 = New TncConnection(Me, TncSettings.Load(1))
            _tnc2 = New TncConnection(Me, TncSettings.Load(2))

            For Each connection In Tncs
                AddHandler connection.StateChanged, AddressOf Tnc_StateChanged
                AddHandler connection.PacketReceived, AddressOf Tnc_PacketReceived
                AddHandler connection.GpsSentenceReceived, AddressOf Tnc_GpsSentenceReceived
            Next

            ' Drop-down entries for each TNC, plus "connect all / disconnect all".
            _tnc1MenuItem = New ToolStripMenuItem()
            _tnc2MenuItem = New ToolStripMenuItem()
            _tncMenuSeparator = New ToolStripSeparator()
            _connectAllTncsMenuItem = New ToolStripMenuItem("Connect all TNCs")
            _disconnectAllTncsMenuItem = New ToolStripMenuItem("Disconnect all TNCs")
            AddHandler _tnc1MenuItem.Click, AddressOf Tnc1MenuItem_Click
            AddHandler _tnc2MenuItem.Click, AddressOf Tnc2MenuItem_Click
            AddHandler _connectAllTncsMenuItem.Click, AddressOf ConnectAllTncsMenuItem_Click
            AddHandler _disconnectAllTncsMenuItem.Click, AddressOf DisconnectAllTncsMenuItem_Click

            ' Create the TNC 2 status label, separated from TNC 1 by a space, pipe and space.
            _tnc2StatusSeparatorLabel = New ToolStripStatusLabel(" | ")
            _tnc2StatusLabel = New ToolStripStatusLabel()
            AddHandler _tnc2StatusLabel.Click, AddressOf Tnc2StatusLabel_Click
            ' The TNC 2 separator and label go directly after the TNC 1 label. If TNCStatusLabel
            ' were not in the strip, IndexOf would return -1 and they would land at positions 0
            ' and 1.
            Dim tnc1LabelIndex As Integer = StatusStrip1.Items.IndexOf(TNCStatusLabel)
            StatusStrip1.Items.Insert(tnc1LabelIndex + 1, _tnc2StatusSeparatorLabel)
            StatusStrip1.Items.Insert(tnc1LabelIndex + 2, _tnc2StatusLabel)

            ' Runs last because the status and menu updates use the menu items and labels created
            ' above.
            RefreshTncConfiguration()
        End If
    End Sub

    ''' <summary>
    ''' Call this after the TNC settings change. Only TNC 2 is disconnected here; TNC 1 is left as
    ''' it is.
    ''' </summary>
    Public Sub RefreshTncConfiguration()
        ' Disconnect TNC 2 if it is no longer configured in PinPoint.
        If _tnc2 IsNot Nothing AndAlso
           Not _tnc2.Settings.IsInUse AndAlso
           _tnc2.State <> TncState.Off Then
            Log("RefreshTncConfiguration: TNC 2 is no longer in use, disconnecting it")
            _tnc2.Disconnect()
        End If

        ' The labels and menu are refreshed after any disconnect, so they show the resulting
        ' state.
        UpdateTncStatusLabels()
        UpdateTncMenu()
    End Sub

    ' The GPS is either used for passthrough by one TNC, or connected directly.
    ' The GPS status line shows the mode.
    Friend Sub UpdateGpsPassthroughStatus()
        Try
            If My.Settings.gpsPassthrough Then
                ' PinPoint does not connect directly when passthrough is on.
                If _gpsConnected Then disconnectGPS(False)
                Dim tncSuffix As String = String.Empty
                ' The suffix is added only with two TNCs. A gpsPassthroughTncNumber of 2 selects
                ' TNC 2, and every other value, such as 0 or 3, selects TNC 1.
                If TncSettings.IsDualTncInUse Then
                    tncSuffix = " (" & TncSettings.Load(If(My.Settings.gpsPassthroughTncNumber = 2, 2, 1)).ShortName & ")"
                End If
                GPSStatusLabel.Text = "GPS: Passthrough" & tncSuffix

                ' The direct GPS connection is not available during passthrough.
                ConnectGPSToolStripMenuItem.Enabled = False
            Else
                ' Without passthrough, the label reflects only the direct GPS connection.
                GPSStatusLabel.Text = If(_gpsConnected, "GPS: On", "GPS: Off")
                ConnectGPSToolStripMenuItem.Enabled = True
            End If
        Catch ex As Exception
            Log("!!UpdateGpsPassthroughStatus: " & ex.Message)
        End Try
    End Sub

    ' A connected TNC which sends a startup script is reconnected when its GPS
    ' passthrough commands changed between saving the settings, so the new
    ' commands take effect.
    Friend Function CaptureTncGpsCommands() As Dictionary(Of Integer, String)
        ' Keys are TNC numbers of the TNCs that exist. Capture before saving settings and pass the
        ' result to ReconnectTncsForGpsChange afterwards.
        Dim commands As New Dictionary(Of Integer, String)
        For Each tnc In Tncs
            commands(tnc.TncNumber) = tnc.Settings.GpsCommandSignature
        Next
        Return commands
    End Function

    ''' <summary>
    ''' Tncs.ToList() fixes the set of TNCs before any Disconnect or Connect runs.
    ''' </summary>
    Friend Sub ReconnectTncsForGpsChange(commandsBefore As Dictionary(Of Integer, String))
        For Each tnc In Tncs.ToList()
            ' Each TNC has its own Try, so a failure on one is logged and the other is still
            ' checked.
            Try
                Dim commandBefore As String = Nothing
                ' Only a TNC fully On that uses scripts and sends a startup sequence is
                ' considered. Connecting or Reconnecting TNCs are skipped.
                If tnc.State <> TncState.On OrElse Not tnc.Settings.UsesScripts OrElse
                   Not tnc.Settings.SendStartupSequence Then Continue For
                ' A TNC missing from the snapshot is skipped, as is one whose command signature is
                ' unchanged.
                If Not commandsBefore.TryGetValue(tnc.TncNumber, commandBefore) Then Continue For
                If commandBefore = tnc.Settings.GpsCommandSignature Then Continue For

                Log("ReconnectTncsForGpsChange: GPS commands for " & tnc.DisplayName &
                    " changed (" & commandBefore & " -> " & tnc.Settings.GpsCommandSignature & "), reconnecting")
                tnc.Disconnect()
                tnc.Connect()
                EventsList.Write(tnc.Settings.ShortNameWithLabel &
                                 " was reconnected so its new GPS passthrough settings take effect.",
                                 EventSeverity.Info)
            Catch ex As Exception
                Log("!!ReconnectTncsForGpsChange: " & tnc.DisplayName & ": " & ex.Message)
            End Try
        Next
    End Sub

    ' Connect a TNC which is off, or disconnect one which is on or connecting, using
    ' that TNC's own settings.
    Private Sub ToggleTncConnection(tnc As TncConnection)
        ' A TNC in On, Connecting or Reconnecting takes the Else branch and is disconnected.
        If tnc Is Nothing Then Return

        If tnc.State = TncState.Off Then
            ' Nothing happens, silently, when checkForDefaults returns True or the TNC's settings
            ' are not in use.
            If Not checkForDefaults() AndAlso tnc.Settings.IsInUse Then
                Dim ssidBlockMessage As String
                ' A non-empty message blocks the connection and is shown to the user. An empty
                ' string allows the connection.
                ssidBlockMessage = tnc.Settings.GetSsidConnectBlockMessage(My.Settings.aprsMyCallsign)
                If ssidBlockMessage <> String.Empty Then
                    MsgBox(ssidBlockMessage, vbExclamation, "TNC Not Connected")
                    Return
                End If

                tnc.Connect()
            End If
        Else
            tnc.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' With a drop-down present, a click on the button only opens the menu, and the per-TNC entries
    ''' do the toggling.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        ' When two TNCs are used, the button shows a drop-down with
        ' labelled per-TNC entries, plus buttons to connect or disconnect all of them.
        If ToolStripMenuItem1.HasDropDownItems Then Return
        ToggleTncConnection(_tnc1)
    End Sub

    Private Sub Tnc1MenuItem_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc1)
    End Sub

    Private Sub Tnc2MenuItem_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc2)
    End Sub

    ''' <summary>
    ''' Connecting goes through ToggleTncConnection, so each TNC gets the same checks, and a blocked
    ''' TNC shows its own message box.
    ''' </summary>
    Private Sub ConnectAllTncsMenuItem_Click(sender As Object, e As EventArgs)
        For Each tnc In Tncs
            If tnc.State = TncState.Off Then ToggleTncConnection(tnc)
        Next
    End Sub

    ''' <summary>
    ''' Disconnecting needs no checks, so Disconnect is called directly.
    ''' </summary>
    Private Sub DisconnectAllTncsMenuItem_Click(sender As Object, e As EventArgs)
        For Each tnc In Tncs
            If tnc.State <> TncState.Off Then tnc.Disconnect()
        Next
    End Sub

    Private Sub Tnc2StatusLabel_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc2)
    End Sub

    ' Keeps the TNC menu in sync with the TNCs' current state. When two
    ' TNCs are configured, the button shows a drop-down with labelled, per-TNC
    ' entries, plus buttons to connect or disconnect all of them at once.
    Private Sub UpdateTncMenu()
        ' Before CreateTncConnections has run, there are no menu items to update.
        If _tnc1 Is Nothing Then Return

        ' In single-TNC mode, clearing the drop-down makes the button a direct toggle again,
        ' because ToolStripMenuItem1_Click only acts when there are no drop-down items.
        If Not TncSettings.IsDualTncInUse Then
            If ToolStripMenuItem1.HasDropDownItems Then ToolStripMenuItem1.DropDownItems.Clear()
            ToolStripMenuItem1.Text = If(_tnc1.State = TncState.Off, "Connect TNC", "Disconnect TNC")
            Return
        End If

        ' The entries are added once, and later calls only update their text and Enabled state.
        If Not ToolStripMenuItem1.HasDropDownItems Then
            ToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {
                _tnc1MenuItem, _tnc2MenuItem, _tncMenuSeparator, _connectAllTncsMenuItem, _disconnectAllTncsMenuItem})
        End If

        ' The button itself has a drop-down, so its own text is fixed.
        ToolStripMenuItem1.Text = "Connect TNC"

        ' Each TNC entry's text tells whether it connects or disconnects that TNC.
        _tnc1MenuItem.Text = TncMenuText(_tnc1)
        _tnc2MenuItem.Text = TncMenuText(_tnc2)

        ' With one TNC On and the other Off, both "all" entries are enabled.
        _connectAllTncsMenuItem.Enabled = Tncs.Any(Function(tnc) tnc.State = TncState.Off)
        _disconnectAllTncsMenuItem.Enabled = Tncs.Any(Function(tnc) tnc.State <> TncState.Off)
    End Sub

    ''' <summary>
    ''' Builds the verb, ShortName and optional Name. A TNC that is Off, with ShortName "T2" and
    ''' Name "Base", gives "Connect T2 (Base)", and an empty Name gives "Connect T2".
    ''' </summary>
    Private Shared Function TncMenuText(tnc As TncConnection) As String
        Dim verb As String = If(tnc.State = TncState.Off, "Connect ", "Disconnect ")
        Dim name As String = tnc.Settings.Name
        Return verb & tnc.Settings.ShortName &
            If(name = "", "", " (" & name & ")")
    End Function

    ' Keeps the TNC connection status (status bar) labels in sync.
    Private Sub UpdateTncStatusLabels()
        ' Before creation, the labels have no TNC to describe.
        If _tnc1 Is Nothing Then Return

        UpdateTncStatusLabel(TNCStatusLabel, _tnc1)
        UpdateTncStatusLabel(_tnc2StatusLabel, _tnc2)

        ' The TNC 2 status label and its separator are only shown when
        ' two TNCs are configured.
        Dim dualTncInUse As Boolean = TncSettings.IsDualTncInUse
        ' The TNC 2 label is still updated while hidden, so it is current when dual mode is
        ' switched on.
        _tnc2StatusSeparatorLabel.Visible = dualTncInUse
        _tnc2StatusLabel.Visible = dualTncInUse
    End Sub

    ''' <summary>
    ''' Any state without its own Case, including Off, shows "Off". The tooltip prefixes the Name
    ''' with a dash only when Name is not empty.
    ''' </summary>
    Private Shared Sub UpdateTncStatusLabel(label As ToolStripStatusLabel, tnc As TncConnection)
        Dim statusText As String
        Select Case tnc.State
            Case TncState.On : statusText = "On"
            Case TncState.Connecting : statusText = "Connecting…"
            Case TncState.Reconnecting : statusText = "Reconnecting…"
            Case Else : statusText = "Off"
        End Select

        label.Text = tnc.Settings.ShortNameWithLabel & ": " & statusText
        Dim name As String = tnc.Settings.Name
        label.ToolTipText = If(name = "", "", name & " — ") &
            tnc.Settings.ConnectionDescription & " - click to connect or disconnect"
    End Sub

    ' Builds a TNC-2 packet for a given info field, using the path of the given TNC.
    Private Function BuildRfPacket(infoField As String, Optional tncNumber As Integer = 1, Optional destination As String = Nothing) As String
        Dim connection As TncConnection = GetTnc(tncNumber)
        Dim tncPath As String = If(connection IsNot Nothing, connection.Settings.Path, My.Settings.aprsMyPath.Trim)
        Dim pathSeparator As String = If(tncPath = "", "", ",")
        Return My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & If(destination, toCallVersionNumber) & pathSeparator & tncPath & ":" & ToRfByteString(infoField)
    End Function

    ''' <summary>
    ''' Counts UTF-8 bytes rather than characters, so "é" counts 2. Nothing and "" count 0.
    ''' </summary>
    Friend Shared Function GetMessageByteCount(text As String) As Integer
        If String.IsNullOrEmpty(text) Then Return 0
        Return Encoding.UTF8.GetByteCount(text)
    End Function

    ''' <summary>
    ''' Cuts whole text elements (grapheme clusters), so a multi-byte character is never split, and
    ''' the result may stay below the limit. With a limit of 3, "aé€" keeps "a" (1) and "é" (2); "€"
    ''' (3 more) would exceed the limit, giving "aé".
    ''' </summary>
    Friend Shared Function TrimToByteLimit(text As String, maximumBytes As Integer) As String
        If GetMessageByteCount(text) <= maximumBytes Then Return text

        Dim result As New Text.StringBuilder()
        Dim bytesUsed As Integer = 0
        Dim enumerator = StringInfo.GetTextElementEnumerator(text)
        Do While enumerator.MoveNext()
            Dim textElement As String = enumerator.GetTextElement()
            Dim elementBytes As Integer = Encoding.UTF8.GetByteCount(textElement)
            If bytesUsed + elementBytes > maximumBytes Then Exit Do

            result.Append(textElement)
            bytesUsed += elementBytes
        Loop

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Goes negative when the text is over MaximumMessageBytes, e.g. "-3 bytes left". Exactly one
    ''' remaining byte uses the singular "byte".
    ''' </summary>
    Friend Shared Function GetBytesLeftText(text As String) As String
        Dim bytesLeft As Integer = MaximumMessageBytes - GetMessageByteCount(text)
        Return bytesLeft.ToString(CultureInfo.InvariantCulture) & If(bytesLeft = 1, " byte left", " bytes left")
    End Function

    ''' <summary>
    ''' Undoes the byte-per-character form. Text whose characters all fit in 0–255, with at least
    ''' one above 127, is turned into bytes by ByteExactEncoding and decoded with StrictUtf8.
    ''' </summary>
    Friend Shared Function DecodeUtf8IfValid(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text

        Dim hasMultibyteCandidate As Boolean = False
        For Each character As Char In text
            ' A character above 255 cannot be a single byte, so the text is taken as already
            ' decoded and returned unchanged.
            If AscW(character) > 255 Then Return text
            If AscW(character) > 127 Then hasMultibyteCandidate = True
        Next

        ' Pure ASCII reads the same in UTF-8, so it needs no decoding.
        If Not hasMultibyteCandidate Then Return text

        Try
            Return StrictUtf8.GetString(ByteExactEncoding.GetBytes(text))
        Catch ex As DecoderFallbackException
            Return text
        End Try
    End Function

    ' Finalises a TNC-2 info field for byte-exact transmission. Text with
    ' non-ASCII characters becomes one character per UTF-8 byte.
    Friend Shared Function ToRfByteString(text As String) As String
        ' Nothing becomes an empty string, so callers can always concatenate the result.
        If String.IsNullOrEmpty(text) Then Return If(text, String.Empty)

        For Each character As Char In text
            ' A single character above 127 converts the whole text, not just that character. "é",
            ' for example, becomes two characters.
            If AscW(character) > 127 Then Return ByteExactEncoding.GetString(Encoding.UTF8.GetBytes(text))
        Next

        Return text
    End Function

    ' Sends a TNC-2 packet over a specific TNC connection. A transmit guard blocks
    ' sending per TNC, and each block reason is reported once.

    Private Function TransmitOnRf(tnc2Line As String, kind As TncPacketKind, Optional tncNumber As Integer = 1) As Boolean
        ' Returns False without logging when the TNC does not exist or is not connected.
        Dim connection As TncConnection = GetTnc(tncNumber)
        If connection Is Nothing OrElse Not connection.IsConnected Then Return False

        Dim rfBlockReason As String = connection.Settings.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign)
        If rfBlockReason <> String.Empty Then
            Log("TransmitOnRf: not sent on " & connection.DisplayName & " " & rfBlockReason & ": " & tnc2Line)
            ' The key pairs the TNC number with the reason, such as "2|" & reason, so each
            ' distinct reason is reported once per TNC. Each blocked packet is still logged above.
            Dim blockReportKey As String = tncNumber.ToString(CultureInfo.InvariantCulture) & "|" & rfBlockReason
            If _reportedTransmitBlocks.Add(blockReportKey) Then
                ' Trim removes leading and trailing parentheses from the reason, for the event
                ' text.
                EventsList.Write("Nothing is sent on " & connection.Settings.ShortNameWithLabel & ": " & rfBlockReason.Trim("("c, ")"c) & ".", EventSeverity.Warning)
            End If
            Return False
        End If

        Return connection.SendPacket(tnc2Line, kind)
    End Function

    Private Function IsTncConnectedFor(tncNumber As Integer) As Boolean
        Dim tnc As TncConnection = GetTnc(tncNumber)
        Return tnc IsNot Nothing AndAlso tnc.IsConnected
    End Function

    ''' <summary>
    ''' The TNC that heard the packet being processed, or TNC 1 when no received packet is in
    ''' progress.
    ''' </summary>
    Private ReadOnly Property ReplyTncNumber As Integer
        Get
            Return If(_currentRxTncNumber > 0, _currentRxTncNumber, 1)
        End Get
    End Property

    ' Handles TNC state changes: keeps the UI in sync and expands the last heard
    ' RF section on a successful connection.
    Private Sub Tnc_StateChanged(sender As Object, e As TncStateChangedEventArgs)
        UpdateTncStatusLabels()
        UpdateTncMenu()

        If e.State = TncState.On Then
            ExpandLastHeardRfSection()
        End If
    End Sub

    ' The number of the TNC whose received packet is being processed, 0 otherwise.

    Private Sub Tnc_PacketReceived(sender As Object, e As TncPacketReceivedEventArgs)
        ' Remember the receiving TNC while the packet is processed.
        Dim previousTncNumber As Integer = _currentRxTncNumber
        ' The previous value is restored in Finally rather than reset to 0, so an exception never
        ' leaves it set and a re-entrant call gets the outer value back.
        _currentRxTncNumber = DirectCast(sender, TncConnection).TncNumber
        Try
            processAPRSSentence(e.Packet, dataSource.RF, 0)
        Catch ex As Exception
            ReportPacketProcessingFailure(DirectCast(sender, TncConnection).DisplayName & " receive", e.Packet, ex)
        Finally
            _currentRxTncNumber = previousTncNumber
        End Try
    End Sub

    ' GPS sentences passed through a TNC are processed like those of a directly
    ' connected GPS.
    Private Sub Tnc_GpsSentenceReceived(sender As Object, e As TncGpsSentenceEventArgs)
        ' Takes the same path as sentences from a directly connected GPS.
        processSerialDataWorker(e.Sentence)
    End Sub

    Private Sub ExpandLastHeardRfSection()
        Try
            ' Searches the whole tree for the key "REP" and expands only the first match. No match
            ' does nothing, and an exception is only logged.
            Dim radioHeardNodes() As TreeNode = LastHeard.TreeView1.Nodes.Find("REP", True)

            If radioHeardNodes.Length > 0 Then radioHeardNodes(0).Expand()
        Catch ex As Exception
            Log("ExpandLastHeardRfSection: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a "Via" child only for RF packets handled inside Tnc_PacketReceived, where
    ''' _currentRxTncNumber is non-zero. A missing connection falls back to TncDisplayName.
    ''' </summary>
    Private Sub AddReceivedViaNode(stationNode As TreeNode, source As dataSource)
        If source = dataSource.RF AndAlso _currentRxTncNumber <> 0 Then
            Dim connection As TncConnection = GetTnc(_currentRxTncNumber)
            Dim tncLabel As String = If(connection Is Nothing, TncDisplayName(_currentRxTncNumber), connection.Settings.ShortNameWithLabel)
            stationNode.Nodes.Add("Via", "Received by " & tncLabel, My.Settings.defaultNodeSymbol)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 for non-RF sources, and for RF outside the receive handler.
    ''' </summary>
    Private Function GetRxTncNumber(source As dataSource) As Integer
        Return If(source = dataSource.RF, _currentRxTncNumber, 0)
    End Function

    ''' <summary>
    ''' A number with no connection gives a plain label such as "TNC 3".
    ''' </summary>
    Private Function TncDisplayName(tncNumber As Integer) As String
        Dim connection As TncConnection = GetTnc(tncNumber)
        Return If(connection Is Nothing, "TNC " & tncNumber.ToString(CultureInfo.InvariantCulture), connection.DisplayName)
    End Function

#End Region

    ''' <summary>
    ''' Toggles the direct GPS connection according to _gpsConnected.
    ''' </summary>
    Private Sub ConnectGPSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConnectGPSToolStripMenuItem.Click
        If _gpsConnected = False Then
            connectGPS()
        Else
            disconnectGPS(False)
        End If
    End Sub


End Class
