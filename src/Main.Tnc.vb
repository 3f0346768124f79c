Imports System.IO.Ports
Imports System.Net
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Finishes a marker drag. It writes the dropped position back to whatever owns the marker,
    ''' logs it, then clears the move state. With no move in progress it returns at once, so an
    ''' extra call does nothing.
    ''' </summary>
    Private Sub CommitMarkerMove()
        If _movingMarker Is Nothing Then Return

        Dim newPos As PointLatLng = _movingMarker.Position
        ' A marker without a Tag is treated as an empty tag. No prefix then matches, and only the
        ' logging and teardown below run.
        Dim tag As String = If(_movingMarker.Tag?.ToString(), "")

        If tag.StartsWith("objwpt") Then
            ' The object is matched by reference to its map marker, not by name. If no APRSObject
            ' owns this marker, o is Nothing and nothing is saved or beaconed.
            Dim o As APRSObject = objects.FirstOrDefault(Function(o2) o2.symbol Is _movingMarker)

            If o IsNot Nothing Then
                o.latitude = newPos.Lat
                o.longitude = newPos.Lng
                ' The coordinates are updated first so the saved file and the beacon both carry
                ' the new position. The beacon time is stamped after sending.
                SaveAPRSObjects()
                SendObjectBeacon(o)
                o.lastBeacon = DateTime.Now

            End If

        ElseIf tag.StartsWith("gpxwpt", StringComparison.Ordinal) OrElse
           tag.StartsWith("kmzwpt", StringComparison.Ordinal) OrElse
           tag.StartsWith("geojsonwpt", StringComparison.Ordinal) Then
            ' For imported GPX, KMZ and GeoJSON waypoints the marker itself holds the position, so
            ' the map content is only flagged as changed.
            NoteMapContentChanged()
        End If

        functions.Log("CommitMarkerMove: Marker placed at " &
              newPos.Lat.ToString("F6") & ", " & newPos.Lng.ToString("F6"))

        ' The click that dropped the marker would otherwise also reach the normal marker click
        ' handling. This flag tells that handling to skip it once.
        _suppressNextMarkerClick = True
        _isMovingMarker = False
        _movingMarker = Nothing
        ' Removing the form as a message filter stops it from seeing application messages. Both
        ' commit and cancel do this, so neither path leaves the filter installed.
        Application.RemoveMessageFilter(Me)
        MapControl1.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Unlike a commit, a cancel saves nothing, sends no beacon, flags no change and does not
    ''' suppress the next marker click.
    ''' </summary>
    Private Sub CancelMarkerMove()
        If _movingMarker IsNot Nothing Then
            _movingMarker.Position = _movingMarkerOriginalPosition
            ' The redraw makes the marker visibly jump back to where the move started.
            MapControl1.Invalidate()
        End If
        functions.Log("CancelMarkerMove: Move cancelled")
        _isMovingMarker = False
        _movingMarker = Nothing
        Application.RemoveMessageFilter(Me)
        MapControl1.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes a startup banner of program, settings, system, screen and serial port details to the
    ''' debug log. The outer Try swallows every exception, so a failing query never stops startup;
    ''' the log simply ends at the failing line.
    ''' </summary>
    Private Sub initLogfile()
        Try
            Dim wmi As New clsWMI()
            Dim fileInfo As System.IO.FileInfo

            Dim strInBuffer As String = ""
            Dim s As String
            Dim screenCount As Integer = 0

            Try
                ' Delete the logfile if it exists and a new logfile is wanted
                fileInfo = New System.IO.FileInfo(_userPath & My.Settings.debugLog)
                ' The old log is deleted only when the setting asks for a fresh file. The inner
                ' Try keeps a failed delete, such as a locked file, from skipping the banner.
                If My.Settings.logAlwaysStartNewLogfile = True And fileInfo.Exists = True Then
                    Kill(_userPath & My.Settings.debugLog)
                End If
            Catch ex As Exception

            End Try

            functions.Log("PinPoint starting...")
            functions.Log("PinPoint version:       " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " Build: 261206")
            functions.Log("Call sign:              " & My.Settings.aprsMyCallsign)
            functions.Log("APRS path:              " & My.Settings.aprsMyPath)
            functions.Log("Application path:       " & _applicationPath)
            functions.Log("User directory path:    " & _userPath)

            functions.Log("Windows directory:      " & wmi.WindowsDirectory)
            functions.Log("Computer name:          " & wmi.ComputerName)
            functions.Log("Computer manufacturer:  " & wmi.Manufacturer)
            functions.Log("Computer model:         " & wmi.Model)
            functions.Log("OS name:                " & wmi.OsName)
            functions.Log("OS version:             " & wmi.OSVersion)
            functions.Log("System type:            " & wmi.SystemType)
            functions.Log("Total physical memory:  " & wmi.TotalPhysicalMemory)

            ' Records whether the current Windows region uses metric units.
            functions.Log("Metric:                 " & System.Globalization.RegionInfo.CurrentRegion.IsMetric.ToString)

            Dim currentScreen As Screen
            ' Screens are numbered from 1 in Screen.AllScreens order, so two monitors log "Screen
            ' 1" and "Screen 2" lines.
            For Each currentScreen In Screen.AllScreens
                screenCount += 1
                functions.Log("Screen " & screenCount.ToString & " resolution:    " & currentScreen.Bounds.Width.ToString & " x " & currentScreen.Bounds.Height.ToString())
            Next

            ' serialPorts is a field, so this port list stays available to the rest of the class.
            ' Names are joined with a trailing space each, e.g. COM1 and COM3 give "COM1 COM3 ".
            serialPorts = SerialPort.GetPortNames()
            If serialPorts.Count <> 0 Then
                For Each s In serialPorts
                    strInBuffer = strInBuffer & (s) & " "
                Next
                functions.Log("COM ports available:    " & strInBuffer)
            Else
                functions.Log("No COM ports available")
            End If

        Catch ex As Exception
        End Try
    End Sub




    ''' <summary>
    ''' NegativeMode must be set before ApplyMapTileAppearance runs, because that method reads the
    ''' flag back to decide whether to fold the negative into the combined matrix.
    ''' </summary>
    Private Sub mapNightMode(ByVal nightModeOn As Boolean)

        MapControl1.NegativeMode = nightModeOn
        ApplyMapTileAppearance()
    End Sub


    ''' <summary>
    ''' Applies the saturation and fade-out preferences to the map tiles, on top of the
    ''' night-mode colour negative.
    ''' </summary>
    Friend Sub ApplyMapTileAppearance()
        Try
            ' Strength is clamped to 20–100 percent and saturation to 0–100, then scaled to 0..1.
            ' A strength setting of 10 gives 0.2, and a saturation of 150 gives 1.0.
            Dim strength As Single = Math.Min(100, Math.Max(20, My.Settings.mapTileStrengthPercent)) / 100.0F
            Dim saturationFactor As Single = Math.Min(100, Math.Max(0, My.Settings.mapTileSaturationPercent)) / 100.0F
            Dim nightModeOn As Boolean = MapControl1.NegativeMode

            If strength >= 1.0F AndAlso saturationFactor >= 1.0F Then

                ' Full strength and full saturation: nothing to deviate from, so just use the
                ' night-mode negative (or nothing at all when that is off).
                MapControl1.ColorMatrix = If(nightModeOn, ColorMatrixs.Negative, Nothing)
            Else

                ' In night mode the negative is applied before the fade, so the fade targets
                ' black on the negated tiles; otherwise the fade targets white.
                Dim saturationMatrix As ColorMatrix = BuildSaturationMatrix(saturationFactor)
                Dim resultMatrix As ColorMatrix

                If nightModeOn Then
                    ' Arguments run first then second, so night mode greys the colours and then
                    ' negates them. The fade below then blends towards black. Reversing this order
                    ' would negate a different image.
                    resultMatrix = MultiplyColorMatrices(saturationMatrix, ColorMatrixs.Negative)
                Else
                    resultMatrix = saturationMatrix
                End If

                ' Example with strength 0.6: by day the offset is 0.4, so black 0 becomes 0.4 and
                ' white stays 1.0, washing tiles towards white. At night the offset is 0, so every
                ' channel is only scaled by 0.6 and darkens.
                resultMatrix = MultiplyColorMatrices(resultMatrix, BuildFadeMatrix(strength, If(nightModeOn, 0.0F, 1.0F)))
                MapControl1.ColorMatrix = resultMatrix
            End If

            ' The map only repaints its tiles with a new matrix after it is invalidated.
            MapControl1.Invalidate()

        Catch ex As Exception
            ' On an error the matrix assigned earlier stays in effect; the failure is only logged.
            functions.Log("!!Error in ApplyMapTileAppearance: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a saturation colour matrix using linear luminance weights for GDI+ colour
    ''' matrices. A saturation factor of 1.0 keeps colours unchanged and 0.0
    ''' converts the image to greyscale.
    ''' </summary>
    Private Shared Function BuildSaturationMatrix(ByVal saturation As Single) As ColorMatrix
        ' GDI+ multiplies the colour as a row vector, so each row gives one input channel's share
        ' of every output channel. Saturation 0 makes inverse 1, so all three outputs get the same
        ' weighted sum, which is grey. Saturation 1 makes inverse 0 and leaves the identity. The
        ' alpha row is identity, and the zero bottom row adds no offset.
        Dim inverseSaturation As Single = 1.0F - saturation

        Return New ColorMatrix(New Single()() {
            New Single() {inverseSaturation * 0.3086F + saturation, inverseSaturation * 0.3086F, inverseSaturation * 0.3086F, 0.0F, 0.0F},
            New Single() {inverseSaturation * 0.6094F, inverseSaturation * 0.6094F + saturation, inverseSaturation * 0.6094F, 0.0F, 0.0F},
            New Single() {inverseSaturation * 0.082F, inverseSaturation * 0.082F, inverseSaturation * 0.082F + saturation, 0.0F, 0.0F},
            New Single() {0.0F, 0.0F, 0.0F, 1.0F, 0.0F},
            New Single() {0.0F, 0.0F, 0.0F, 0.0F, 1.0F}})
    End Function


    ''' <summary>
    ''' Builds a fade colour matrix that controls tile strength and fade-out.
    ''' The map image colours are multiplied by strength and blended towards the blend level
    ''' (0 = black, 1 = white). At 100% strength there is no fade-out for any blend level.
    ''' </summary>
    Private Shared Function BuildFadeMatrix(ByVal strength As Single, ByVal blendLevel As Single) As ColorMatrix
        ' The bottom row of a GDI+ colour matrix is added to each channel, so output = colour ×
        ' strength + (1 − strength) × blendLevel. With strength 0.5 and blend 1, 0 becomes 0.5 and
        ' 1 stays 1.0. Strength 1 makes the offset 0 for any blend level.
        Dim terrainOffset As Single = (1.0F - strength) * blendLevel

        Return New ColorMatrix(New Single()() {
            New Single() {strength, 0.0F, 0.0F, 0.0F, 0.0F},
            New Single() {0.0F, strength, 0.0F, 0.0F, 0.0F},
            New Single() {0.0F, 0.0F, strength, 0.0F, 0.0F},
            New Single() {0.0F, 0.0F, 0.0F, 1.0F, 0.0F},
            New Single() {terrainOffset, terrainOffset, terrainOffset, 0.0F, 1.0F}})
    End Function


    ''' <summary>
    ''' Multiplies two colour matrices, yielding a matrix that applies 'first' followed by
    ''' 'second'. Used to combine an adjustment with the optional night-mode colour negative.
    ''' </summary>
    Private Shared Function MultiplyColorMatrices(ByVal first As ColorMatrix, ByVal second As ColorMatrix) As ColorMatrix
        ' A plain 5×5 product. Because GDI+ applies matrices to a row vector on the left, v ×
        ' first × second applies first, then second, so the argument order cannot be swapped.
        ' Every element of the new matrix is overwritten below.
        Dim result As New ColorMatrix

        For row = 0 To 4
            For column = 0 To 4
                Dim value As Single = 0

                For index = 0 To 4
                    value += first(row, index) * second(index, column)
                Next

                result(row, column) = value
            Next
        Next

        Return result
    End Function


    ''' <summary>
    ''' Only TNC 1 is checked here; the second TNC has no effect on this property.
    ''' </summary>
    Private ReadOnly Property IsTncConnected() As Boolean
        Get
            Return _tnc1 IsNot Nothing AndAlso _tnc1.IsConnected
        End Get
    End Property


    ''' <summary>
    ''' Any state other than Off counts as active, so a TNC that is connecting or reconnecting also
    ''' counts.
    ''' </summary>
    Private ReadOnly Property IsAnyTncActive() As Boolean
        Get
            Return Tncs.Any(Function(tnc) tnc.State <> TncState.Off)
        End Get
    End Property


    ''' <summary>
    ''' Tells whether the callsign is currently in use,
    ''' i.e. whether any TNC is active or APRS-IS is connected.
    ''' </summary>
    Friend Function IsCallsignInUse() As Boolean
        ' Any one of the three conditions is enough. Both APRS-IS flags are checked alongside the
        ' TNCs.
        Return IsAnyTncActive OrElse _APRSISConnected OrElse _APRSISintentConnected
    End Function


    ''' <summary>
    ''' The TNC connections that exist.
    ''' </summary>
    Private ReadOnly Property Tncs() As IEnumerable(Of TncConnection)
        Get
            ' Missing connections are filtered out so callers can loop without null checks. The
            ' sequence is re-evaluated each time it is enumerated, and it is empty until
            ' CreateTncConnections has run.
            Return {_tnc1, _tnc2}.Where(Function(tnc) tnc IsNot Nothing)
        End Get
    End Property


    ''' <summary>
    ''' Returns the TncConnection for the given TNC number (1 or 2), or Nothing.
    ''' </summary>
    Private Function GetTnc(tncNumber As Integer) As TncConnection
        ' Every other number, including the 0 used when a packet did not arrive over a TNC, gives
        ' Nothing. Callers test for that.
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
    ''' Creates the TncConnection objects for both TNCs, hooks their events and creates the
    ''' TNC menu items and the status label for the second TNC.
    ''' Safe to call again later; existing connections are preserved.
    ''' </summary>
    Private Sub CreateTncConnections()
        ' TNC connections exist already?
        ' If yes, then don't continue
        If _tnc1 IsNot Nothing Then
            ' Both connections are created together below, so checking _tnc1 alone covers both. A
            ' repeat call therefore adds no second set of event handlers, menu items or status
            ' labels.
            Exit Sub
        End If


        Const iTnd1 As Int16 = 1
        Const iTnd2 As Int16 = 2

        ' Both objects are always created, even when the second TNC is not in use. Whether it is
        ' shown is decided later by IsDualTncInUse.
        _tnc1 = New TncConnection(Me, TncSettings.Load(iTnd1))
        _tnc2 = New TncConnection(Me, TncSettings.Load(iTnd2))

        For Each tnc As TncConnection In Tncs
            ' The same handlers serve both TNCs; the sender tells them which connection raised the
            ' event.
            AddHandler tnc.StateChanged, AddressOf Tnc_StateChanged
            AddHandler tnc.PacketReceived, AddressOf Tnc_PacketReceived
            AddHandler tnc.GpsSentenceReceived, AddressOf Tnc_GpsSentenceReceived
        Next

        ' Create the TNC connection menu items used in the drop-down when dual TNC mode is in use.
        _tnc1MenuItem = New ToolStripMenuItem()
        ' These items are created once and kept in fields. UpdateTncMenu only adds them to, or
        ' clears them from, the drop-down.
        _tnc2MenuItem = New ToolStripMenuItem()
        _tncMenuSeparator = New ToolStripSeparator()
        _connectAllTncsMenuItem = New ToolStripMenuItem("Connect all TNCs")
        _disconnectAllTncsMenuItem = New ToolStripMenuItem("Disconnect all TNCs")

        AddHandler _tnc1MenuItem.Click, AddressOf Tnc1MenuItem_Click
        AddHandler _tnc2MenuItem.Click, AddressOf Tnc2MenuItem_Click
        AddHandler _connectAllTncsMenuItem.Click, AddressOf ConnectAllTncsMenuItem_Click
        AddHandler _disconnectAllTncsMenuItem.Click, AddressOf DisconnectAllTncsMenuItem_Click

        ' Create the status label for the additional TNC, placed right after TNC 1's label
        Dim tnc1Index As Integer = StatusStrip1.Items.IndexOf(TNCStatusLabel)
        _tnc2StatusSeparatorLabel = New ToolStripStatusLabel(" | ")
        _tnc2StatusLabel = New ToolStripStatusLabel()
        AddHandler _tnc2StatusLabel.Click, AddressOf Tnc2StatusLabel_Click
        ' Inserting at +1 and then +2 places the separator and then the TNC 2 label directly after
        ' TNC 1's label.
        StatusStrip1.Items.Insert(tnc1Index + 1, _tnc2StatusSeparatorLabel)
        StatusStrip1.Items.Insert(tnc1Index + 2, _tnc2StatusLabel)

        ' Sync up the GUI with the current (persisted) TNC configuration.
        RefreshTncConfiguration()
    End Sub


    ''' <summary>
    ''' Syncs up the GUI (status labels, menu items) with the current
    ''' TNC configuration after settings changes. If the second TNC is no longer
    ''' in use while it is not off, it is disconnected.
    ''' </summary>
    Public Sub RefreshTncConfiguration()
        ' If there is a TNC2 object but it's no longer in use, just set it to disconnect
        If _tnc2 IsNot Nothing AndAlso _tnc2.Settings.IsInUse = False AndAlso _tnc2.State <> TncState.Off Then
            ' Only TNC 2 is disconnected this way; TNC 1 is never disconnected by a settings
            ' refresh.
            functions.Log("RefreshTncConfiguration: TNC 2 is no longer in use, disconnecting it")
            _tnc2.Disconnect()
        End If

        ' Labels and menu are redrawn on every call, whether or not anything changed.
        UpdateTncStatusLabels()
        UpdateTncMenu()
    End Sub


    ''' <summary>
    ''' Keeps the GPS status label and the Connect GPS menu item in sync with the
    ''' GPS passthrough setting. GPS passthrough is on when a TNC provides the GPS
    ''' sentences, and off when the GPS is connected directly.
    ''' </summary>
    Friend Sub UpdateGpsPassthroughStatus()
        Try
            If My.Settings.gpsPassthrough Then
                ' Passthrough takes over the GPS input, so stand down any direct GPS connection
                If _gpsConnected Then disconnectGPS(False)

                Dim sourceLabel As String = String.Empty
                ' The source name is added only with two TNCs. Any setting other than 2 maps to
                ' TNC 1, so an unset or odd value shows TNC 1's name.
                If TncSettings.IsDualTncInUse Then
                    sourceLabel = " (" & TncSettings.Load(If(My.Settings.gpsPassthroughTncNumber = 2, 2, 1)).ShortName & ")"
                End If

                GPSStatusLabel.Text = "GPS: Passthrough" & sourceLabel
                ' With passthrough on, the menu item is disabled, so no direct GPS connection can
                ' be opened next to the TNC feed.
                ConnectGPSToolStripMenuItem.Enabled = False
            Else
                GPSStatusLabel.Text = If(_gpsConnected, "GPS: On", "GPS: Off")
                ConnectGPSToolStripMenuItem.Enabled = True
            End If
        Catch ex As Exception
            functions.Log("!!UpdateGpsPassthroughStatus: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the current GPS sentence command signature for each TNC, keyed by TNC number.
    ''' Used to tell whether GPS passthrough settings changed across adjusted settings.
    ''' </summary>
    Friend Function CaptureTncGpsCommands() As Dictionary(Of Integer, String)
        Dim commands As New Dictionary(Of Integer, String)

        For Each tnc As TncConnection In Tncs
            ' Assigning by key means a repeated TNC number overwrites the earlier entry instead of
            ' throwing.
            commands(tnc.TncNumber) = tnc.Settings.GpsCommandSignature
        Next

        Return commands
    End Function


    ''' <summary>
    ''' Reconnects each connected scripted TNC whose GPS sentence commands changed compared to
    ''' the captured state, so that newly added GPS sentences are requested and removed ones
    ''' are unrequested without requiring a restart.
    ''' </summary>
    Friend Sub ReconnectTncsForGpsChange(ByVal commandsBefore As Dictionary(Of Integer, String))
        ' ToList takes a fixed list of the current connections before any of them is disconnected
        ' or reconnected.
        For Each tnc As TncConnection In Tncs.ToList
            Try
                Dim commandLineBefore As String = Nothing

                ' Only a connected scripted TNC needs a reconnect for fresh commands
                If tnc.State <> TncState.On OrElse
                        tnc.Settings.UsesScripts = False OrElse
                        tnc.Settings.SendStartupSequence = False Then Continue For

                ' A TNC with no captured entry, for example one that did not exist at capture
                ' time, is left alone.
                If commandsBefore.TryGetValue(tnc.TncNumber, commandLineBefore) = False Then Continue For
                ' Identical signature strings mean the GPS commands did not change, so no
                ' reconnect is needed.
                If commandLineBefore = tnc.Settings.GpsCommandSignature Then Continue For

                functions.Log("ReconnectTncsForGpsChange: GPS commands for " & tnc.DisplayName & " changed (" & commandLineBefore & " -> " & tnc.Settings.GpsCommandSignature & "), reconnecting")
                ' Only TNCs that send a startup sequence get this far. The full disconnect and
                ' connect cycle is what makes the changed commands go out again.
                tnc.Disconnect()
                tnc.Connect()
                My.Forms.EventsList.Write(tnc.Settings.ShortNameWithLabel & " was reconnected so its new GPS passthrough settings take effect.", EventSeverity.Info)
            Catch ex As Exception
                ' Each TNC has its own Try, so a failed reconnect on one TNC still lets the other
                ' be checked.
                functions.Log("!!ReconnectTncsForGpsChange: " & tnc.DisplayName & ": " & ex.Message)
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Connects a disconnected TNC (after checking callsign SSID in use), or disconnects a live one.
    ''' </summary>
    Private Sub ToggleTncConnection(tnc As TncConnection)
        ' Used by the menu items, the status label and connect-all, so all of them apply the same
        ' checks.
        If tnc Is Nothing Then Return

        If tnc.State = TncState.Off Then

            ' A connect happens only when checkForDefaults returns False and the TNC is marked in
            ' use. Otherwise clicking a TNC that is off does nothing, with no message.
            If checkForDefaults() = False AndAlso tnc.Settings.IsInUse Then

                ' If the callsign SSID is already in use, tell the user and do not connect
                Dim blockMessage As String = tnc.Settings.GetSsidConnectBlockMessage(My.Settings.aprsMyCallsign)

                ' An empty message means nothing blocks the connection.
                If blockMessage <> String.Empty Then
                    MsgBox(blockMessage, MsgBoxStyle.Exclamation, "TNC Not Connected")
                    Exit Sub
                End If

                tnc.Connect()
            End If
        Else
            ' Any state other than Off, including connecting or reconnecting, leads to a
            ' disconnect.
            tnc.Disconnect()
        End If
    End Sub


    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        ' With several TNCs configured ToolStripMenuItem1 has a drop-down holding a menu item
        ' per TNC instead; clicking it then only opens the drop-down.
        If ToolStripMenuItem1.HasDropDownItems Then Return

        ' Single-TNC mode: the top-level item toggles TNC 1 directly.
        ToggleTncConnection(_tnc1)
    End Sub


    Private Sub Tnc1MenuItem_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc1)
    End Sub


    Private Sub Tnc2MenuItem_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc2)
    End Sub


    Private Sub ConnectAllTncsMenuItem_Click(sender As Object, e As EventArgs)
        ' Connects every TNC that is off, honoring the callsign SSID rules of each one
        For Each tnc As TncConnection In Tncs
            ' Going through ToggleTncConnection applies each TNC's own default and SSID checks. A
            ' blocked TNC shows its message box, and the loop then moves on to the next TNC.
            If tnc.State = TncState.Off Then ToggleTncConnection(tnc)
        Next
    End Sub


    Private Sub DisconnectAllTncsMenuItem_Click(sender As Object, e As EventArgs)
        For Each tnc As TncConnection In Tncs
            ' Disconnecting needs no checks, so Disconnect is called directly on every TNC that is
            ' not off.
            If tnc.State <> TncState.Off Then tnc.Disconnect()
        Next
    End Sub


    Private Sub Tnc2StatusLabel_Click(sender As Object, e As EventArgs)
        ToggleTncConnection(_tnc2)
    End Sub


    ''' <summary>
    ''' Updates the TNC connection menu item(s): a single 'Connect/Disconnect TNC' item,
    ''' or a drop-down with one item per TNC when a second TNC is in use.
    ''' </summary>
    Private Sub UpdateTncMenu()
        ' Before the connections exist there is nothing to show, so the menu is left untouched.
        If _tnc1 Is Nothing Then Return

        If TncSettings.IsDualTncInUse = False Then

            ' Restores the original 'Connect/Disconnect TNC' menu item
            If ToolStripMenuItem1.HasDropDownItems Then
                ' Clearing the drop-down also makes ToolStripMenuItem1_Click toggle TNC 1 again,
                ' since that handler tests HasDropDownItems.
                ToolStripMenuItem1.DropDownItems.Clear()
            End If

            ToolStripMenuItem1.Text = If(_tnc1.State = TncState.Off, "Connect TNC", "Disconnect TNC")
            Return

        End If

        ' Multiple TNCs: show a drop-down holding a menu item per TNC, next to the
        ' connect-all and disconnect-all entries
        If ToolStripMenuItem1.HasDropDownItems = False Then
            ' The items are added only to an empty drop-down, so repeated refreshes never
            ' duplicate them.
            ToolStripMenuItem1.DropDownItems.AddRange({_tnc1MenuItem, _tnc2MenuItem, _tncMenuSeparator, _connectAllTncsMenuItem, _disconnectAllTncsMenuItem})
        End If

        ' In dual mode the parent text stays fixed, and each TNC's own item shows its state.
        ToolStripMenuItem1.Text = "Connect TNC"
        _tnc1MenuItem.Text = TncMenuText(_tnc1)
        _tnc2MenuItem.Text = TncMenuText(_tnc2)
        ' Connect-all is enabled while at least one TNC is off; disconnect-all while at least one
        ' is not off.
        _connectAllTncsMenuItem.Enabled = Tncs.Any(Function(tnc) tnc.State = TncState.Off)
        _disconnectAllTncsMenuItem.Enabled = Tncs.Any(Function(tnc) tnc.State <> TncState.Off)
    End Sub


    Private Shared Function TncMenuText(tnc As TncConnection) As String
        Dim action As String = If(tnc.State = TncState.Off, "Connect ", "Disconnect ")
        Dim endpoint As String = tnc.Settings.Name
        ' Example: a TNC that is off with ShortName "A" and Name "COM3" gives "Connect A (COM3)".
        ' With an empty Name it gives just "Connect A".
        Return action & tnc.Settings.ShortName & If(endpoint = "", "", " (" & endpoint & ")")
    End Function


    ''' <summary>
    ''' Updates the status bar TNC label(s). The first TNC uses the pre-existing TNCStatusLabel.
    ''' An additional TNC label appears only when dual TNC mode is in use.
    ''' </summary>
    Private Sub UpdateTncStatusLabels()
        If _tnc1 Is Nothing Then Return

        UpdateTncStatusLabel(TNCStatusLabel, _tnc1)
        ' TNC 2's label is refreshed even while it is hidden, so it shows current text as soon as
        ' dual mode makes it visible.
        UpdateTncStatusLabel(_tnc2StatusLabel, _tnc2)

        Dim dualTnc As Boolean = TncSettings.IsDualTncInUse
        _tnc2StatusSeparatorLabel.Visible = dualTnc
        _tnc2StatusLabel.Visible = dualTnc
    End Sub


    Private Shared Sub UpdateTncStatusLabel(label As ToolStripStatusLabel, tnc As TncConnection)
        Dim endpoint As String = tnc.Settings.Name
        Dim stateText As String

        ' Off and any other state not listed both fall to "Off".
        Select Case tnc.State
            Case TncState.On : stateText = "On"
            Case TncState.Connecting : stateText = "Connecting…"
            Case TncState.Reconnecting : stateText = "Reconnecting…"
            Case Else : stateText = "Off"
        End Select

        label.Text = tnc.Settings.ShortName & ": " & stateText & If(endpoint = "", "", " (" & endpoint & ")")
        label.ToolTipText = (If(endpoint = "", "", endpoint & " — ")) & tnc.Settings.ConnectionDescription & " - click to connect or disconnect"
    End Sub


    ''' <summary>
    ''' Builds an RF packet (TNC-2 format line) to be sent on the air.
    ''' Format: MYCALLSIGN-SSID>DESTINATION,PATH:INFOFIELD
    ''' </summary>
    ''' <param name="infoField">The information field of the packet (including data type indicator).</param>
    Private Function BuildRfPacket(infoField As String, Optional tncNumber As Integer = 1,
                                   Optional destination As String = Nothing, Optional pathOverride As String = Nothing) As String
        ' A specific TNC controls its own path; otherwise the global path setting is used
        Dim tnc As TncConnection = GetTnc(tncNumber)
        ' A TNC's own path is used as stored. The global path is trimmed and is used only when no
        ' connection exists for the number.
        Dim path As String = If(tnc IsNot Nothing, tnc.Settings.Path, My.Settings.aprsMyPath.Trim)

        ' An override path (used for replies with a stripped path) takes precedence
        If pathOverride IsNot Nothing Then path = pathOverride

        ' Example: callsign MYCALL-9, no destination and path WIDE1-1 give "MYCALL-9>" plus the
        ' version tocall, then ",WIDE1-1:" and the info field. An empty path drops the comma. Only
        ' the info field goes through ToRfByteString; the header does not.
        Return My.Settings.aprsMyCallsign.Replace("Ø", "0") & ">" & If(destination, toCallVersionNumber) &
            If(path = "", "", ",") & path & ":" &
            ToRfByteString(infoField)
    End Function

    ''' <summary>
    ''' Returns the number of UTF-8 bytes an APRS message takes.
    ''' </summary>
    ''' <param name="text">Message text to measure.</param>
    Friend Shared Function GetMessageByteCount(text As String) As Integer
        ' Null and empty text both count as 0 bytes.
        If String.IsNullOrEmpty(text) Then Return 0
        Return Encoding.UTF8.GetByteCount(text)
    End Function

    ''' <summary>
    ''' Trims the message so its UTF-8 byte count respects the APRS maximum. Whole
    ''' characters (including multi-byte emoji) are kept; a partly fitting character is dropped.
    ''' </summary>
    ''' <param name="text">Message text to trim.</param>
    ''' <param name="maximumBytes">Maximum number of bytes the message may take.</param>
    Friend Shared Function TrimToByteLimit(text As String, maximumBytes As Integer) As String
        ' Text that already fits is returned as it is, without being rebuilt.
        If GetMessageByteCount(text) <= maximumBytes Then Return text

        Dim builder As New System.Text.StringBuilder()
        Dim usedBytes As Integer = 0

        ' TextElementEnumerator keeps characters like emoji, which span multiple chars, together
        Dim enumerator As Globalization.TextElementEnumerator = Globalization.StringInfo.GetTextElementEnumerator(text)

        Do While enumerator.MoveNext
            Dim element As String = enumerator.GetTextElement
            Dim elementBytes As Integer = Encoding.UTF8.GetByteCount(element)
            ' The loop stops at the first element that does not fit, so the result is always a
            ' prefix. Example, limit 5 with "abcd😀": after 4 bytes the 4-byte emoji would make 8,
            ' so "abcd" is returned.
            If usedBytes + elementBytes > maximumBytes Then Exit Do
            builder.Append(element)
            usedBytes += elementBytes
        Loop

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Returns the text describing how many bytes are left for an APRS message.
    ''' </summary>
    ''' <param name="text">Message text to measure.</param>
    Friend Shared Function GetBytesLeftText(text As String) As String
        ' The count goes negative once the text is over the limit, e.g. "-3 bytes left". Only
        ' exactly 1 uses the singular.
        Dim bytesLeft As Integer = MaximumMessageBytes - GetMessageByteCount(text)
        Return bytesLeft.ToString(Globalization.CultureInfo.InvariantCulture) &
            If(bytesLeft = 1, " byte left", " bytes left")
    End Function


    ''' <summary>
    ''' Interprets a string of UTF-8 bytes (one byte per char) as UTF-8 and returns the
    ''' resulting Unicode string. Text that already holds Unicode characters or only ASCII
    ''' is returned unchanged, as is text whose bytes are not valid UTF-8.
    ''' </summary>
    ''' <param name="text">String holding UTF-8 encoded bytes.</param>
    Friend Shared Function DecodeUtf8IfValid(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text

        ' Normal Unicode text (or ASCII) does not need decoding
        Dim hasNonAscii As Boolean = False
        For Each ch As Char In text
            ' A char above U+00FF cannot stand for a single byte, so the text must already be
            ' decoded Unicode.
            If ch > ChrW(&HFF) Then Return text ' holds Unicode already
            If ch > Chr(&H7F) Then hasNonAscii = True
        Next

        ' Pure ASCII reads the same either way, so there is nothing to decode.
        If hasNonAscii = False Then Return text

        ' The chars are raw UTF-8 bytes: only decode when they form a valid sequence
        Try
            ' Each char is turned back into one byte and then decoded strictly. For example, the
            ' chars C3 A9 become "é". An invalid sequence raises DecoderFallbackException, which
            ' is caught below.
            Return StrictUtf8.GetString(ByteExactEncoding.GetBytes(text))
        Catch ex As DecoderFallbackException

        End Try

        ' Bytes that are not valid UTF-8, such as a lone E9 from Latin-1 text, come back
        ' unchanged.
        Return text
    End Function


    ''' <summary>
    ''' Converts a Unicode string holding text to the one char per byte form used for RF
    ''' transmission. Text with characters outside ASCII is sent as UTF-8; ASCII
    ''' text is unchanged. No UTF-8 BOM appears in the result.
    ''' </summary>
    ''' <param name="text">Text to encode.</param>
    Friend Shared Function ToRfByteString(text As String) As String
        ' Nothing is turned into an empty string rather than passed through.
        If String.IsNullOrEmpty(text) Then Return If(text, String.Empty)

        For Each ch As Char In text
            ' The first non-ASCII char causes the whole string to be encoded, not just that char.
            ' For example, "é" becomes two chars holding bytes C3 A9, which DecodeUtf8IfValid
            ' turns back into "é".
            If ch > Chr(&H7F) Then
                Return ByteExactEncoding.GetString(Encoding.UTF8.GetBytes(text))
            End If
        Next

        Return text
    End Function


    ''' <summary>
    ''' Transmits a packet (TNC-2 format line) on the air via the given TNC.
    ''' When the packet is not sent, because the TNC isn't connected or its settings don't
    ''' allow transmitting, false is returned. The reason is written to the logfile and, once
    ''' per reason, to the event log.
    ''' </summary>
    ''' <param name="tnc2Line">The packet to transmit, in TNC-2 format.</param>
    ''' <param name="kind">Whether the packet originates from this node or is a gated packet.</param>
    ''' <param name="tncNumber">The TNC to transmit on.</param>
    Private Function TransmitOnRf(tnc2Line As String, kind As TncPacketKind, Optional tncNumber As Integer = 1) As Boolean

        Dim tnc As TncConnection = GetTnc(tncNumber)

        ' The TNC isn't connected; sending should also have been impossible.
        If tnc Is Nothing OrElse tnc.IsConnected = False Then Return False

        ' An empty reason means the settings allow this packet to be sent.
        Dim reason As String = tnc.Settings.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign)

        If reason <> String.Empty Then

            functions.Log("TransmitOnRf: not sent on " & tnc.DisplayName & " " & reason & ": " & tnc2Line)

            ' Add returns False for a pair already seen. The event log therefore gets each TNC and
            ' reason pair once, while the logfile records every blocked packet. The event text
            ' drops the reason's surrounding parentheses.
            Dim reportedKey As String = tncNumber.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & reason

            If _reportedTransmitBlocks.Add(reportedKey) Then
                My.Forms.EventsList.Write(
                    "Nothing is sent on " & tnc.Settings.ShortNameWithLabel & ": " &
                    reason.Trim("("c, ")"c) & ".",
                    EventSeverity.Warning)
            End If

            Return False
        End If

        ' SendPacket's result is passed straight back to the caller.
        Return tnc.SendPacket(tnc2Line, kind)
    End Function


    ''' <summary>
    ''' Returns true if the given TNC number has a live connection.
    ''' </summary>
    Private Function IsTncConnectedFor(tncNumber As Integer) As Boolean
        Dim tnc As TncConnection = GetTnc(tncNumber)
        ' Unlike IsTncConnected, this works for either TNC number; an unknown number counts as not
        ' connected.
        Return tnc IsNot Nothing AndAlso tnc.IsConnected
    End Function

    ''' <summary>
    ''' The TNC number to reply on: the TNC the last received packet arrived on, or 1 when
    ''' the packet did not come in over a TNC.
    ''' </summary>
    Private ReadOnly Property ReplyTncNumber() As Integer
        Get
            ' _currentRxTncNumber is non-zero only while a TNC packet is being processed. At any
            ' other time replies go out on TNC 1.
            Return If(_currentRxTncNumber > 0, _currentRxTncNumber, 1)
        End Get
    End Property


    Private Sub Tnc_StateChanged(sender As Object, e As TncStateChangedEventArgs)
        UpdateTncStatusLabels()
        ' Any state change redraws both the labels and the menu, since either one may show the
        ' state.
        UpdateTncMenu()

        ' Open a 'Received via' section as soon as a TNC connects, when TNC traffic can show up
        If e.State = TncState.On Then ExpandLastHeardRfSection()
    End Sub


    Private Sub Tnc_PacketReceived(sender As Object, e As TncPacketReceivedEventArgs)
        Dim tnc As TncConnection = DirectCast(sender, TncConnection)
        ' The previous value is restored in Finally, so a nested packet restores its caller's TNC
        ' number and the value is reset even when processing throws. Failures are reported rather
        ' than rethrown into the connection that raised the event.
        Dim previousRxTncNumber As Integer = _currentRxTncNumber
        _currentRxTncNumber = tnc.TncNumber
        Try
            processAPRSSentence(e.Packet, dataSource.RF, 0)
        Catch ex As Exception
            ReportPacketProcessingFailure(tnc.DisplayName & " receive", e.Packet, ex)
        Finally
            _currentRxTncNumber = previousRxTncNumber
        End Try
    End Sub


    Private Sub Tnc_GpsSentenceReceived(sender As Object, e As TncGpsSentenceEventArgs)
        ' Passthrough GPS sentences are handed unchanged to processSerialDataWorker.
        processSerialDataWorker(e.Sentence)
    End Sub


    ''' <summary>
    ''' Expands the 'Received via' super node so a freshly connected TNC shows itself.
    ''' </summary>
    Private Sub ExpandLastHeardRfSection()
        Try
            ' All tree levels are searched for the "REP" key and only the first match is expanded.
            ' If the node is missing, nothing happens.
            Dim nodes() As TreeNode = My.Forms.LastHeard.TreeView1.Nodes.Find("REP", True)
            If nodes.Length > 0 Then nodes(0).Expand()
        Catch ex As Exception
            functions.Log("ExpandLastHeardRfSection: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a 'Received via' subnode indicating which TNC a packet was received on,
    ''' for packets from RF. Does nothing when the receiving TNC is unknown.
    ''' </summary>
    Private Sub AddReceivedViaNode(stationNode As TreeNode, source As dataSource)
        ' This reads the number set by Tnc_PacketReceived, so a via node appears only when it is
        ' called during that processing.
        If source = dataSource.RF AndAlso _currentRxTncNumber <> 0 Then
            Dim rxTnc As TncConnection = GetTnc(_currentRxTncNumber)
            ' If no connection exists, the fallback TncDisplayName gives the generic form; for
            ' example, number 3 yields "Received by TNC 3".
            Dim receivedBy As String = If(rxTnc IsNot Nothing, rxTnc.Settings.ShortNameWithLabel, TncDisplayName(_currentRxTncNumber))
            stationNode.Nodes.Add("Via", "Received by " & receivedBy, My.Settings.defaultNodeSymbol)
        End If
    End Sub


    ''' <summary>
    ''' Returns the TNC number a packet was received on for RF packets, 0 otherwise.
    ''' </summary>
    Private Function GetRxTncNumber(source As dataSource) As Integer
        ' Non-RF sources always give 0, whatever TNC number is currently set.
        Return If(source = dataSource.RF, _currentRxTncNumber, 0)
    End Function


    ''' <summary>
    ''' Returns a display name for a TNC number, as used in the 'Received via' subnode.
    ''' </summary>
    Private Function TncDisplayName(tncNumber As Integer) As String
        Dim tnc As TncConnection = GetTnc(tncNumber)
        ' The fallback name is built with the invariant culture, so the number always prints the
        ' same way.
        Return If(tnc IsNot Nothing, tnc.DisplayName, "TNC " & tncNumber.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function
    Private Sub ConnectGPSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConnectGPSToolStripMenuItem.Click
        ' The same menu item toggles the GPS connection: it connects when the GPS is off and
        ' disconnects it otherwise.
        If _gpsConnected = False Then
            connectGPS()
        Else
            disconnectGPS(False)
        End If
    End Sub

End Class
