' A user control that edits the settings of one numbered TNC. LoadSettings reads a TncSettings
' record into the controls while _isLoading is set, so the change handlers neither raise events
' nor recompute state during the fill. UpdateControlStates then enables each group of controls
' from the active state and the selected type. ValidateInput checks the form, and SaveSettings
' writes the controls back into the same loaded TncSettings object. The TNC type, the APRS path
' and the callsign passed to SetCallsign decide whether BeaconPanel offers beacons and which
' position formats it shows, and changes are reported to the owner through the three events.
Imports System.Globalization

Public Class TncSettingsPanel

    Public Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The type constants are compared ordinally with the type combo's item text, so they must
    ''' match the items exactly; a mismatch makes a type count as script-using in TypeUsesScripts.
    ''' </summary>
    Private Const SerialKissTypeText As String = "serial KISS mode"
    Private Const NetworkKissTypeText As String = "network KISS mode"
    Private Const LoRaTnc2TypeText As String = "LoRa APRS TNC2"
    Private Const YaesuRxOnlyTypeText As String = "Yaesu FTM-400 (RX only)"
    ''' <summary>
    ''' Stored type names use underscores where the display text has spaces. LoadSettings maps "_"
    ''' to " " to find the combo item and SaveSettings maps it back, e.g. stored "serial_KISS_mode"
    ''' selects "serial KISS mode".
    ''' </summary>
    Private Const StoredTypeSpace As String = "_"
    Private Const DisplayTypeSpace As String = " "
    ''' <summary>
    ''' Shown in the port combo when no port entries were passed in; UpdateControlStates then keeps
    ''' that combo disabled.
    ''' </summary>
    Private Const NoSerialPortsText As String = "N/A"
    ''' <summary>
    ''' The reason texts go to BeaconPanel when beacons cannot be offered; an empty reason means
    ''' beacons are available.
    ''' </summary>
    Private Const ReceiveOnlyReasonText As String = "(this radio can only receive)"
    Private Const TcpipPathReasonText As String = "(not with a TCPIP path)"
    Private Const SsidReasonText As String = "(SSID must be 1-15 for this TNC)"

    ''' <summary>
    ''' Starts at 1, so the panel behaves as the always-active TNC 1 until LoadSettings sets the
    ''' real number.
    ''' </summary>
    Private _tncNumber As Integer = 1

    ''' <summary>
    ''' Stays Nothing until LoadSettings runs; SaveSettings and UpdateBeaconAvailability do nothing
    ''' while it is Nothing.
    ''' </summary>
    Private _settings As TncSettings
    Private _hasSerialPorts As Boolean
    ''' <summary>
    ''' True only while LoadSettings fills the controls; each guarded handler checks it and returns
    ''' at once.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' SetCallsign replaces Nothing with an empty string, so Contains in IsSsidBlockingConnect
    ''' always has a string to work on.
    ''' </summary>
    Private _callsignText As String = String.Empty

    Public Event TncTypeChanged As EventHandler
    Public Event PathChanged As EventHandler
    Public Event BeaconSettingsChanged As EventHandler

    Friend ReadOnly Property TncNumber As Integer
        Get
            Return _tncNumber
        End Get
    End Property

    Friend ReadOnly Property TncLabel As String
        Get
            Return "TNC " & _tncNumber.ToString(CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' TNC 1 is active whatever the checkbox says (LoadSettings hides the box for it); any other
    ''' TNC needs the box ticked.
    ''' </summary>
    Friend ReadOnly Property IsTncActive As Boolean
        Get
            Return (_tncNumber = 1) OrElse EnabledCheckBox.Checked
        End Get
    End Property

    ''' <summary>
    ''' Empty when nothing is selected, so every comparison with a type constant fails and
    ''' TypeUsesScripts returns True.
    ''' </summary>
    Friend ReadOnly Property TncTypeText As String
        Get
            If TypeComboBox.SelectedItem IsNot Nothing Then
                Return TypeComboBox.SelectedItem.ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Friend ReadOnly Property IsNetworkKissSelected As Boolean
        Get
            Return String.Equals(TncTypeText, NetworkKissTypeText, StringComparison.Ordinal)
        End Get
    End Property

    Friend ReadOnly Property IsKissSelected As Boolean
        Get
            Return IsNetworkKissSelected OrElse String.Equals(TncTypeText, SerialKissTypeText, StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' SaveSettings keeps the stored port when this yields an empty string.
    ''' </summary>
    Friend ReadOnly Property SelectedComPortName As String
        Get
            Return Options.GetPortNameFromEntry(ComPortComboBox.SelectedItem)
        End Get
    End Property

    Friend ReadOnly Property NetworkHostText As String
        Get
            Return NetworkHostTextBox.Text.Trim()
        End Get
    End Property

    Friend ReadOnly Property NetworkPortText As String
        Get
            Return NetworkPortTextBox.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Returned raw, unlike the trimmed texts; callers that compare or store it go through
    ''' SanitizePath.
    ''' </summary>
    Friend ReadOnly Property PathText As String
        Get
            Return PathComboBox.Text
        End Get
    End Property

    Friend ReadOnly Property NameText As String
        Get
            Return NameTextBox.Text.Trim()
        End Get
    End Property

    Friend ReadOnly Property IsRfBeaconRequested As Boolean ' does the user want position beacons on this TNC
        Get
            Return IsTncActive AndAlso BeaconPanel.IsBeaconChecked
        End Get
    End Property

    ''' <summary>
    ''' True when the user has picked serial KISS on an active TNC whose loaded settings are not
    ''' serial KISS, i.e. a type change not yet saved; False before LoadSettings.
    ''' </summary>
    Friend ReadOnly Property IsSwitchingToSerialKiss As Boolean
        Get
            Return IsTncActive AndAlso String.Equals(TncTypeText, SerialKissTypeText, StringComparison.Ordinal) AndAlso _settings IsNot Nothing AndAlso Not _settings.IsSerialKiss
        End Get
    End Property

    ''' <summary>
    ''' The record is loaded and _tncNumber set before anything reads TncLabel or IsTncActive.
    ''' UpdateControlStates runs once after the guard is cleared, so the enabling reflects all the
    ''' loaded values together.
    ''' </summary>
    Friend Sub LoadSettings(tncNumber As Integer, serialPortEntries As IEnumerable(Of String))

        _settings = TncSettings.Load(tncNumber)
        _tncNumber = tncNumber
        _isLoading = True

        Try

            EnabledCheckBox.Visible = (tncNumber <> 1)
            EnabledCheckBox.Text = "Enable " & TncLabel
            EnabledCheckBox.Checked = _settings.IsEnabled

            NameTextBox.Text = _settings.Name

            Dim tncTypeText As String = _settings.TncType.Replace(StoredTypeSpace, DisplayTypeSpace)
            ' IndexOf gives -1 when the stored type is not an item, which leaves no selection;
            ' ValidateInput then asks the user to choose a type.
            TypeComboBox.SelectedIndex = TypeComboBox.Items.IndexOf(tncTypeText)
            ConnectAtStartupCheckBox.Checked = _settings.ConnectAtStartup

            ' The list is rebuilt on each load, so calling LoadSettings again does not duplicate
            ' entries.
            ComPortComboBox.Items.Clear()
            If serialPortEntries IsNot Nothing Then
                For Each portEntry As String In serialPortEntries
                    ComPortComboBox.Items.Add(portEntry)
                Next
            End If

            _hasSerialPorts = (ComPortComboBox.Items.Count > 0)
            If _hasSerialPorts Then
                Options.FitDropDownWidthToItems(ComPortComboBox)
                ' The first entry is selected so some port is chosen even when the saved one is
                ' absent, then Options.SelectSavedComPort is given the stored port name.
                ComPortComboBox.SelectedIndex = 0
                Options.SelectSavedComPort(ComPortComboBox, _settings.ComPort)
            Else
                ComPortComboBox.Text = NoSerialPortsText
            End If

            ' Numbers are formatted with the invariant culture to match the item strings, the same
            ' culture TryGetSelectedInteger parses with.
            BaudRateComboBox.SelectedItem = _settings.BaudRate.ToString(CultureInfo.InvariantCulture)
            DataBitsComboBox.SelectedItem = _settings.DataBits.ToString(CultureInfo.InvariantCulture)
            ParityComboBox.SelectedItem = _settings.Parity
            StopBitsComboBox.SelectedItem = _settings.StopBits.ToString(CultureInfo.InvariantCulture)
            FlowControlComboBox.SelectedItem = _settings.FlowControl
            NewlineComboBox.SelectedItem = _settings.NewlineCharacter
            ModemRfSpeedComboBox.SelectedItem = _settings.ModemRfSpeed
            SendStartupScriptCheckBox.Checked = _settings.SendStartupSequence
            SendShutdownScriptCheckBox.Checked = _settings.SendShutdownSequence
            NetworkHostTextBox.Text = _settings.NetworkHost
            NetworkPortTextBox.Text = _settings.NetworkPort
            KissTxPortComboBox.SelectedItem = _settings.KissTxPort.ToString(CultureInfo.InvariantCulture)

            ' Paths are shown in upper case, the same form SanitizePath produces when saving.
            PathComboBox.Text = _settings.Path.ToUpperInvariant()
            DigiEnabledCheckBox.Checked = _settings.DigiEnabled
            DigiPathComboBox.Text = _settings.DigiPath.ToUpperInvariant()

            ' the beacon options of this TNC
            BeaconPanel.CheckBoxText = "Send position beacons on this TNC"
            BeaconPanel.LoadValues(_settings.BeaconEnabled, _settings.BeaconIntervalSeconds, _settings.BeaconDistanceMiles, _settings.BeaconHeadingChangeDegrees)
            BeaconPanel.LoadBeaconContent(_settings.BeaconIncludesAltitude, _settings.BeaconIncludesCourseSpeed)
            BeaconPanel.ShowPositionFormat(True)
            BeaconPanel.ShowSendObjects("Send my APRS objects on this TNC")
            BeaconPanel.LoadSendObjects(_settings.SendObjectsEnabled)
            BeaconPanel.LoadPositionFormat(_settings.BeaconFormatSetting, _settings.MicEStatusSetting)
            UpdatePositionFormatChoices()

        Finally
            _isLoading = False
        End Try

        UpdateControlStates()

    End Sub

    ''' <summary>
    ''' An inactive TNC passes without any check. Otherwise the first failing check sets the message
    ''' and the control to focus and returns False, so the order decides which error the user sees.
    ''' The paths are checked after the same SanitizePath that SaveSettings applies, so a path that
    ''' passes here is the one stored.
    ''' </summary>
    Friend Function ValidateInput(ByRef errorMessage As String, ByRef invalidControl As Control) As Boolean

        errorMessage = String.Empty
        invalidControl = Nothing

        If Not IsTncActive Then
            Return True
        End If

        If TypeComboBox.SelectedItem Is Nothing Then
            ' Only TNC 2 and later get the hint to untick, since TNC 1 has no usable enable box.
            errorMessage = "Please choose the TNC type for " & TncLabel & "." & If(_tncNumber = 1, String.Empty, " Or untick """ & EnabledCheckBox.Text & """ if you don't use a second TNC.")
            invalidControl = TypeComboBox
            Return False
        End If

        'The APRS path and the digipeater alias path: calls separated by commas, e.g. WIDE1-1,WIDE2-1.
        If Not Options.IsValidPathCharacters(SanitizePath(PathComboBox.Text)) Then
            errorMessage = "The APRS path for " & TncLabel & " may only contain letters, numbers, commas, and hyphens." & vbCrLf & "Example: WIDE1-1 or WIDE1-1,WIDE2-1"
            invalidControl = PathComboBox
            Return False
        End If

        If Not Options.IsValidPathCharacters(SanitizePath(DigiPathComboBox.Text)) Then
            errorMessage = "The digipeater alias path for " & TncLabel & " may only contain letters, numbers, commas, and hyphens." & vbCrLf & "Example: WIDE1-1 or WIDE1-1,WIDE2-1"
            invalidControl = DigiPathComboBox
            Return False
        End If

        'The beacon options
        Return BeaconPanel.ValidateInput(TncLabel, errorMessage, invalidControl)

    End Function

    ''' <summary>
    ''' Writes the controls into the loaded TncSettings object. A combo with no selection, a number
    ''' that does not parse, an empty port name or invalid path characters leaves the earlier value
    ''' in place rather than clearing it.
    ''' </summary>
    Friend Sub SaveSettings()

        If _settings Is Nothing Then
            Exit Sub
        End If

        ' IsEnabled is left untouched for TNC 1, which IsTncActive treats as always active.
        If _tncNumber <> 1 Then
            _settings.IsEnabled = EnabledCheckBox.Checked
        End If

        _settings.Name = NameTextBox.Text.Trim()
        If TypeComboBox.SelectedItem IsNot Nothing Then
            ' Spaces go back to underscores, reversing the mapping in LoadSettings.
            _settings.TncType = TncTypeText.Replace(DisplayTypeSpace, StoredTypeSpace)
        End If

        _settings.ConnectAtStartup = ConnectAtStartupCheckBox.Checked

        Dim selectedPortName As String = SelectedComPortName
        If selectedPortName <> String.Empty Then
            _settings.ComPort = selectedPortName
        End If

        Dim parsedInt As Integer

        If TryGetSelectedInteger(BaudRateComboBox, parsedInt) Then
            _settings.BaudRate = parsedInt
        End If

        If TryGetSelectedInteger(DataBitsComboBox, parsedInt) Then
            _settings.DataBits = parsedInt
        End If

        If TryGetSelectedInteger(StopBitsComboBox, parsedInt) Then
            _settings.StopBits = parsedInt
        End If

        If TryGetSelectedInteger(KissTxPortComboBox, parsedInt) Then
            _settings.KissTxPort = parsedInt
        End If

        If ParityComboBox.SelectedItem IsNot Nothing Then
            _settings.Parity = ParityComboBox.SelectedItem.ToString()
        End If

        If FlowControlComboBox.SelectedItem IsNot Nothing Then
            _settings.FlowControl = FlowControlComboBox.SelectedItem.ToString()
        End If

        If NewlineComboBox.SelectedItem IsNot Nothing Then
            _settings.NewlineCharacter = NewlineComboBox.SelectedItem.ToString()
        End If

        If ModemRfSpeedComboBox.SelectedItem IsNot Nothing Then
            _settings.ModemRfSpeed = ModemRfSpeedComboBox.SelectedItem.ToString()
        End If

        ' Types that do not use scripts always save both script flags as False, whatever the
        ' checkboxes show.
        Dim usesScripts As Boolean = TypeUsesScripts(TncTypeText)
        _settings.SendStartupSequence = usesScripts AndAlso SendStartupScriptCheckBox.Checked
        _settings.SendShutdownSequence = usesScripts AndAlso SendShutdownScriptCheckBox.Checked

        _settings.NetworkHost = NetworkHostText
        _settings.NetworkPort = NetworkPortText

        'The sanitized paths are stored only when they contain valid characters.
        Dim pathText As String = SanitizePath(PathComboBox.Text)
        If Options.IsValidPathCharacters(pathText) Then
            _settings.Path = pathText
        End If

        _settings.DigiEnabled = DigiEnabledCheckBox.Checked

        Dim digiPathText As String = SanitizePath(DigiPathComboBox.Text)
        If Options.IsValidPathCharacters(digiPathText) Then
            _settings.DigiPath = digiPathText
        End If

        _settings.BeaconEnabled = BeaconPanel.IsBeaconIntended
        _settings.SendObjectsEnabled = BeaconPanel.IsSendObjectsChecked
        _settings.BeaconIncludesAltitude = BeaconPanel.IncludesAltitude
        _settings.BeaconIncludesCourseSpeed = BeaconPanel.IncludesCourseSpeed
        _settings.BeaconFormatSetting = BeaconPanel.PositionFormatSetting
        _settings.MicEStatusSetting = BeaconPanel.MicEStatusChoice

        Dim intervalSeconds As Integer
        Dim distanceMiles As Integer
        Dim headingChangeDegrees As Integer
        ' The three beacon numbers are saved together, and only when TryGetValues succeeds;
        ' otherwise all three stored values remain.
        If BeaconPanel.TryGetValues(intervalSeconds, distanceMiles, headingChangeDegrees) Then
            _settings.BeaconIntervalSeconds = intervalSeconds
            _settings.BeaconDistanceMiles = distanceMiles
            _settings.BeaconHeadingChangeDegrees = headingChangeDegrees
        End If

    End Sub

    ''' <summary>
    ''' Re-evaluates beacon availability at once, because the SSID rule depends on the callsign.
    ''' </summary>
    Friend Sub SetCallsign(callsignText As String)

        _callsignText = If(callsignText, String.Empty)
        UpdateBeaconAvailability()

    End Sub

    ''' <summary>
    ''' Example: an active TNC with serial KISS enables the serial fields and the KISS TX port but
    ''' disables the newline, script, digipeater and network fields. Network KISS swaps the serial
    ''' fields for host and port. The types that use scripts (any type other than the four named
    ''' ones) get modem speed, scripts and digipeater. The port combo also needs at least one port
    ''' entry.
    ''' </summary>
    Private Sub UpdateControlStates()

        Dim isActive As Boolean = IsTncActive
        Dim selectedTypeText As String = TncTypeText
        Dim isNetworkKiss As Boolean = String.Equals(selectedTypeText, NetworkKissTypeText, StringComparison.Ordinal)
        Dim isKiss As Boolean = isNetworkKiss OrElse String.Equals(selectedTypeText, SerialKissTypeText, StringComparison.Ordinal)
        Dim usesScripts As Boolean = TypeUsesScripts(selectedTypeText)
        Dim showSerialSettings As Boolean = Not isNetworkKiss

        SetEnabled(isActive, NameLabel, NameTextBox, NameHintLabel, TypeLabel, TypeComboBox, ConnectAtStartupCheckBox, PathLabel, PathComboBox)
        SetEnabled(isActive AndAlso showSerialSettings, SerialHeaderLabel, ComPortLabel, BaudRateLabel, BaudRateComboBox, FlowControlLabel, FlowControlComboBox, DataBitsLabel, DataBitsComboBox, StopBitsLabel, StopBitsComboBox, ParityLabel, ParityComboBox)
        SetEnabled(isActive AndAlso showSerialSettings AndAlso _hasSerialPorts, ComPortComboBox)
        SetEnabled(isActive AndAlso showSerialSettings AndAlso Not isKiss, NewlineLabel, NewlineComboBox)
        SetEnabled(isActive AndAlso usesScripts, ModemRfSpeedLabel, ModemRfSpeedComboBox, SendStartupScriptCheckBox, SendShutdownScriptCheckBox, DigiHeaderLabel, DigiEnabledCheckBox, DigiPathLabel, DigiPathComboBox)
        SetEnabled(isActive AndAlso isNetworkKiss, NetworkHeaderLabel, NetworkHostLabel, NetworkHostTextBox, NetworkPortLabel, NetworkPortTextBox)
        SetEnabled(isActive AndAlso isKiss, KissTxPortLabel, KissTxPortComboBox)
        ' Unticking here keeps the checkboxes in line with what SaveSettings stores for types
        ' without scripts.
        If Not usesScripts Then
            SendStartupScriptCheckBox.Checked = False
            SendShutdownScriptCheckBox.Checked = False
        End If

        BeaconPanel.Enabled = isActive
        UpdateBeaconAvailability()
        UpdatePositionFormatChoices()

    End Sub

    ''' <summary>
    ''' Sending objects is switched off for the receive-only type; the format choices depend on
    ''' Mic-E support, on LoRa TNC2 and on receive-only.
    ''' </summary>
    Private Sub UpdatePositionFormatChoices()

        Dim selectedTypeText As String = TncTypeText
        BeaconPanel.SetSendObjectsEnabled(Not String.Equals(selectedTypeText, YaesuRxOnlyTypeText, StringComparison.Ordinal))
        BeaconPanel.UpdatePositionFormatChoices(TncSettings.TypeSupportsMicE(selectedTypeText), String.Equals(selectedTypeText, LoRaTnc2TypeText, StringComparison.Ordinal), String.Equals(selectedTypeText, YaesuRxOnlyTypeText, StringComparison.Ordinal), selectedTypeText)

    End Sub

    ''' <summary>
    ''' Does nothing before LoadSettings, so an early SetCallsign is evaluated later, when
    ''' LoadSettings calls UpdateControlStates.
    ''' </summary>
    Private Sub UpdateBeaconAvailability()

        If _settings Is Nothing Then
            Exit Sub
        End If

        Dim unavailableReason As String = GetBeaconUnavailableReason()
        BeaconPanel.SetBeaconAvailability(unavailableReason = String.Empty, unavailableReason)

    End Sub

    ''' <summary>
    ''' The checks run in order: receive-only first, then the path, then the SSID. E.g. path
    ''' "wide2-1,tcpip" sanitizes to "WIDE2-1,TCPIP" and gets the TCPIP reason even if the SSID is
    ''' also unsupported. Contains is a substring test, so any element containing TCPIP or TCPXX
    ''' matches.
    ''' </summary>
    Private Function GetBeaconUnavailableReason() As String

        'The cases decided by the TNC type and its APRS path
        If String.Equals(TncTypeText, YaesuRxOnlyTypeText, StringComparison.Ordinal) Then
            Return ReceiveOnlyReasonText
        End If

        Dim pathText As String = SanitizePath(PathComboBox.Text)
        If pathText.Contains("TCPIP") OrElse pathText.Contains("TCPXX") Then
            Return TcpipPathReasonText
        End If

        'The case decided by the callsign's SSID
        If IsSsidUnsupported() Then
            Return SsidReasonText
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Unsupported only when Options.ParseCallsign returns False for the stored callsign and
    ''' Options.TncSupportsExtendedSsid returns False for the selected type.
    ''' </summary>
    Private Function IsSsidUnsupported() As Boolean

        Dim callsign As String = String.Empty
        Dim ssid As String = String.Empty

        If Options.ParseCallsign(_callsignText, callsign, ssid, True) Then Return False

        Return Not Options.TncSupportsExtendedSsid(TncTypeText)

    End Function

    Friend ReadOnly Property IsReceiveOnlyType As Boolean ' Is the selected type a receive-only unit?
        Get
            Return String.Equals(TncTypeText, YaesuRxOnlyTypeText, StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' Mirrors GetBeaconUnavailableReason, but returns False for an inactive TNC, for the
    ''' receive-only type and for a TCPIP path. It also returns False when the callsign has no
    ''' hyphen, so a callsign without an SSID never blocks connecting.
    ''' </summary>
    Friend ReadOnly Property IsSsidBlockingConnect As Boolean
        Get
            If Not IsTncActive Then Return False

            If String.Equals(TncTypeText, YaesuRxOnlyTypeText, StringComparison.Ordinal) Then Return False

            Dim pathText As String = SanitizePath(PathComboBox.Text)
            If pathText.Contains("TCPIP") OrElse pathText.Contains("TCPXX") Then Return False

            If Not _callsignText.Contains("-") Then Return False

            Return IsSsidUnsupported()
        End Get
    End Property

    ''' <summary>
    ''' The ParamArray lets each call in UpdateControlStates switch a whole group of controls at
    ''' once.
    ''' </summary>
    Private Shared Sub SetEnabled(isEnabled As Boolean, ParamArray targets() As Control)

        For Each target As Control In targets
            target.Enabled = isEnabled
        Next

    End Sub

    ''' <summary>
    ''' The type uses scripts unless it is one of the four named types, so an empty selection also
    ''' counts as using them.
    ''' </summary>
    Private Shared Function TypeUsesScripts(typeText As String) As Boolean

        Return Not String.Equals(typeText, SerialKissTypeText, StringComparison.Ordinal) AndAlso
            Not String.Equals(typeText, NetworkKissTypeText, StringComparison.Ordinal) AndAlso
            Not String.Equals(typeText, LoRaTnc2TypeText, StringComparison.Ordinal) AndAlso
            Not String.Equals(typeText, YaesuRxOnlyTypeText, StringComparison.Ordinal)

    End Function

    ''' <summary>
    ''' Removes only spaces (other whitespace stays) and upper-cases the text; Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function SanitizePath(pathText As String) As String

        Return If(pathText, String.Empty).Replace(" ", String.Empty).ToUpperInvariant()

    End Function

    ''' <summary>
    ''' False when nothing is selected or the text is not an integer; the invariant culture matches
    ''' the formatting in LoadSettings.
    ''' </summary>
    Private Shared Function TryGetSelectedInteger(source As ComboBox, ByRef value As Integer) As Boolean

        If source.SelectedItem Is Nothing Then Return False
        Return Integer.TryParse(source.SelectedItem.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, value)

    End Function

    ''' <summary>
    ''' Enabling or disabling the TNC changes which controls are usable and whether beacons apply,
    ''' so it updates the states and reports a beacon change.
    ''' </summary>
    Private Sub EnabledCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles EnabledCheckBox.CheckedChanged

        If _isLoading Then
            Exit Sub
        End If

        UpdateControlStates()
        RaiseEvent BeaconSettingsChanged(Me, EventArgs.Empty)

    End Sub

    Private Sub NameTextBox_TextChanged(sender As Object, e As EventArgs) Handles NameTextBox.TextChanged

        If _isLoading Then
            Exit Sub
        End If

        RaiseEvent BeaconSettingsChanged(Me, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' This handler has no _isLoading check, so any SettingsChanged the beacon panel raises while
    ''' LoadSettings fills it is passed on as well.
    ''' </summary>
    Private Sub BeaconPanel_SettingsChanged(sender As Object, e As EventArgs) Handles BeaconPanel.SettingsChanged

        ' relay the beacon panel's change
        RaiseEvent BeaconSettingsChanged(Me, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' A new type changes the control groups, the beacon reasons and the format choices, and the
    ''' owner is told through TncTypeChanged.
    ''' </summary>
    Private Sub TypeComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TypeComboBox.SelectedIndexChanged

        If _isLoading Then
            Exit Sub
        End If

        UpdateControlStates()
        RaiseEvent TncTypeChanged(Me, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' The path only affects the TCPIP beacon rule, so the beacon availability is refreshed here
    ''' without a full UpdateControlStates.
    ''' </summary>
    Private Sub PathComboBox_TextChanged(sender As Object, e As EventArgs) Handles PathComboBox.TextChanged

        If _isLoading Then
            Exit Sub
        End If

        UpdateBeaconAvailability()

        RaiseEvent PathChanged(Me, EventArgs.Empty)

    End Sub

End Class
