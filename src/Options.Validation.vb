Imports System.Globalization
Imports System.IO.Ports
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Partial Public Class Options
    Inherits System.Windows.Forms.Form

#Region "Validation"

    ''' <summary>
    ''' Validates a single TNC's connections panel. On failure it shows the problem, jumps to the
    ''' page that holds the setting, and returns False.
    ''' </summary>
    Private Function ValidateTncPanel(panel As TncSettingsPanel, page As TabPage) As Boolean
        ' The panel fills these two values by reference; they keep these defaults when the panel
        ' reports success.
        Dim errorMessage As String = String.Empty
        Dim offendingControl As Control = Nothing

        If panel.ValidateInput(errorMessage, offendingControl) Then
            Return True
        Else
            ' The tab is switched before Focus, because a control on a tab page that is not
            ' selected is hidden and cannot take focus.
            TabControl1.SelectedTab = page
            If offendingControl IsNot Nothing Then
                offendingControl.Focus()
            End If
            ' The caption is built from the panel's own label, so the same method reports for
            ' either TNC.
            MsgBox(errorMessage, MsgBoxStyle.Critical, panel.TncLabel & " Settings")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks that the two TNCs don't share a network address and port or a COM port, because two
    ''' TNCs can't both open the same one.
    ''' </summary>
    Private Function ValidateTncConflicts() As Boolean
        ' A clash needs both TNCs in use, so an inactive TNC ends the check here.
        If Not Tnc1SettingsPanel.IsTncActive OrElse Not Tnc2SettingsPanel.IsTncActive Then
            Return True
        End If

        ' When one TNC uses network KISS and the other a COM port, neither branch runs, because
        ' they cannot share a connection.
        If Tnc1SettingsPanel.IsNetworkKissSelected AndAlso Tnc2SettingsPanel.IsNetworkKissSelected Then
            ' The host comparison ignores case but the port text must match exactly, so
            ' "LOCALHOST" and "localhost" on port "8001" count as the same connection.
            If String.Equals(Tnc1SettingsPanel.NetworkHostText, Tnc2SettingsPanel.NetworkHostText, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(Tnc1SettingsPanel.NetworkPortText, Tnc2SettingsPanel.NetworkPortText, StringComparison.Ordinal) Then
                TabControl1.SelectedTab = TabPage8
                MsgBox("TNC 1 and TNC 2 are set to the same network address and TCP port. Each TNC needs its own address or port.", MsgBoxStyle.Critical, "TNC Settings")
                Return False
            End If
        ElseIf Not Tnc1SettingsPanel.IsNetworkKissSelected AndAlso Not Tnc2SettingsPanel.IsNetworkKissSelected Then
            Dim sharedPort As String = Tnc1SettingsPanel.SelectedComPortName
            ' An empty port name on TNC 1 is skipped, so two TNCs with no port chosen are not
            ' reported as clashing.
            If sharedPort <> "" AndAlso String.Equals(sharedPort, Tnc2SettingsPanel.SelectedComPortName, StringComparison.OrdinalIgnoreCase) Then
                TabControl1.SelectedTab = TabPage8
                MsgBox("TNC 1 and TNC 2 are both set to " & sharedPort & ". A COM port can only be used by one TNC, so please choose a different port for one of them.", MsgBoxStyle.Critical, "TNC Settings")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Warns that the GPS sharing a COM port with a TNC is only valid when that TNC passes GPS data
    ''' on with the position beacon, since each COM port can only be opened by one device. Returns
    ''' False when the user wants to go back and fix it.
    ''' </summary>
    Private Function ConfirmGpsPortConflict() As Boolean
        ' The conflict is allowed when the TNC does the GPS passthrough, so skip the warning then.
        If GetSelectedGpsSourceTncNumber() > 0 Then
            Return True
        End If

        ' The selected entry may carry a Bluetooth label, so only the bare, upper-cased port name
        ' is compared.
        Dim gpsPort As String = GetPortNameFromEntry(ComboBox12.SelectedItem)
        If gpsPort = "" Then
            Return True
        End If

        ' Check both TNCs against the GPS port. A network KISS TNC uses no COM port,
        ' so it is skipped.
        For Each tncPanel In {Tnc1SettingsPanel, Tnc2SettingsPanel}
            ' Port names are compared ignoring case, matching how GetPortNameFromEntry and the
            ' Bluetooth label lookup treat them.
            If tncPanel.IsTncActive AndAlso Not tncPanel.IsNetworkKissSelected AndAlso String.Equals(tncPanel.SelectedComPortName, gpsPort, StringComparison.OrdinalIgnoreCase) Then
                Dim userChoice As MsgBoxResult = MsgBox("The GPS and " & tncPanel.TncLabel & " are both set to " & gpsPort & "." & vbCrLf & vbCrLf &
                    "A COM port can only be used by one device, so whichever connects second will fail. If your TNC passes on GPS data, choose it under ""GPS data comes from"" on the GPS tab instead." & vbCrLf & vbCrLf &
                    "Save anyway?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Critical, MsgBoxStyle), "COM Port Used Twice")
                ' Any answer other than Yes returns to the GPS tab with the GPS port list focused,
                ' so it can be changed.
                If Not userChoice = MsgBoxResult.Yes Then
                    TabControl1.SelectedTab = TabPage3
                    ComboBox12.Focus()
                    Return False
                End If
                ' Once the user accepts one clash the loop stops, so at most one prompt appears
                ' even if both TNCs use the GPS port.
                Exit For
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Warns if both TNCs send beacons. One beacon is usually enough, so both being on is often a
    ''' mistake. If the saved settings already had beacons on both TNCs, that combination is
    ''' assumed deliberate and is allowed.
    ''' </summary>
    Private Function ConfirmBeaconOnBothTncs() As Boolean
        ' The prompt is needed only when the dialog asks for beacons on both TNCs at once.
        If Not (Tnc1SettingsPanel.IsRfBeaconRequested AndAlso Tnc2SettingsPanel.IsRfBeaconRequested) Then
            Return True
        End If

        ' These load the saved settings, not the values in the dialog, so the check compares the
        ' new choice against what was already stored.
        Dim tnc1Settings As TncSettings = TncSettings.Load(1)
        Dim tnc2Settings As TncSettings = TncSettings.Load(2)
        ' When the stored settings already beacon on both TNCs, the user is not asked again on
        ' every save.
        If (tnc1Settings.IsInUse AndAlso tnc1Settings.BeaconEnabled AndAlso tnc2Settings.IsInUse AndAlso tnc2Settings.BeaconEnabled) Then
            Return True
        End If

        Dim userChoice As MsgBoxResult = MsgBox("Are you sure you want to send position beacons on both TNCs?" & vbCrLf & vbCrLf &
            "Every position beacon will be transmitted twice: once on " & Tnc1SettingsPanel.TncLabel & " and once on " & Tnc2SettingsPanel.TncLabel & ".", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "Beacons On Both TNCs")
        If Not userChoice = MsgBoxResult.Yes Then
            TabControl1.SelectedTab = TabPage8
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Warns when the call sign's SSID is one that a TNC can't send with, so that TNC won't connect.
    ''' Their beacon settings are kept. Returns False when the user wants to go back and fix it.
    ''' </summary>
    Private Function ConfirmTncsThatWillNotConnect() As Boolean
        ' The two arrays are parallel: index i is TNC i+1 and the tab page that holds its panel.
        Dim tncPanels() As TncSettingsPanel = {Tnc1SettingsPanel, Tnc2SettingsPanel}
        Dim tncPages() As TabPage = {TabPage2, TabPage8}
        Dim blockedMessages As New List(Of String)
        Dim pageToShow As TabPage = Nothing

        For i As Integer = 0 To tncPanels.Length - 1
            If tncPanels(i).IsSsidBlockingConnect AndAlso
               TncSettings.Load(i + 1).GetSsidConnectBlockMessage(My.Settings.aprsMyCallsign) = String.Empty Then
                ' Each entry is the TNC's label, followed by its name in parentheses when a name
                ' is set.
                blockedMessages.Add(tncPanels(i).TncLabel & If(tncPanels(i).NameText = String.Empty, String.Empty, " (" & tncPanels(i).NameText & ")"))
                ' Only the first blocked TNC's page is kept, so choosing No opens TNC 1's page
                ' when both are blocked.
                If pageToShow Is Nothing Then
                    pageToShow = tncPages(i)
                End If
            End If
        Next

        If blockedMessages.Count = 0 Then
            Return True
        End If

        ' The call sign is shown with any Ø replaced by 0.
        Dim userChoice As MsgBoxResult = MsgBox("With the call sign " & CallsignTextbox.Text.Replace("Ø", "0") & " these TNCs won't connect, because its SSID is not one they can send (1 to 15, or none):" & vbCrLf & vbCrLf &
            String.Join(vbCrLf, blockedMessages) & vbCrLf & vbCrLf &
            "They connect again once the SSID is one they accept, and their beacon settings are kept. Save anyway?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "TNCs That Won't Connect")
        ' Any answer other than Yes opens the page of the first blocked TNC and keeps the dialog
        ' open.
        If Not userChoice = MsgBoxResult.Yes Then
            TabControl1.SelectedTab = pageToShow
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks that the number fields on the Options dialog contain numbers in a valid shape.
    ''' </summary>
    Private Function ValidateNumberFields() As Boolean
        ' Map and track
        If Not ValidateNumberField(LatD, TabPage3, "the default latitude") Then Return False
        ' The checks run in order and stop at the first failure, so only one error box appears,
        ' for the earliest bad field in this list.
        If Not ValidateNumberField(LonD, TabPage3, "the default longitude") Then Return False
        If Not ValidateNumberField(Altitude, TabPage3, "the default altitude") Then Return False
        If Not ValidateNumberField(TextBox12, TabPage4, "the icon size") Then Return False
        If Not ValidateNumberField(TextBox5, TabPage4, "the GPX track opacity") Then Return False
        If Not ValidateNumberField(TextBox24, TabPage4, "the fill-in opacity") Then Return False
        If Not ValidateNumberField(TextBox23, TabPage4, "the tooltip opacity") Then Return False
        If Not ValidateNumberField(TextBox7, TabPage4, "the GPX track width") Then Return False
        If Not ValidateNumberField(TextBox9, TabPage4, "the track opacity") Then Return False
        If Not ValidateNumberField(TextBox8, TabPage4, "the track width") Then Return False

        ' Internet
        If Not ValidateNumberField(TextBox15, TabPage6, "the APRS-IS range", True) Then Return False
        If Not ValidateNumberField(TextBox20, TabPage6, "the packet de-duplication time") Then Return False
        If Not ValidateNumberField(TxIGateHeardWindowTextBox, TabPage6, "the TX-iGate heard window") Then Return False
        If Not ValidateNumberField(TxIGateCourtesyPosTextBox, TabPage6, "the courtesy position count") Then Return False

        ' Cleanup
        If Not ValidateNumberField(TextBox17, TabPage5, "the station cleanup time") Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Confirms that a text field contains a valid number. On failure it shows a specific error
    ''' message, jumps to the page that holds the field, selects the erroneous text, and returns
    ''' False.
    ''' </summary>
    ''' <param name="field">The text box to validate.</param>
    ''' <param name="page">The tab page that contains <paramRef name="field"/>; focus it if validation fails.</param>
    ''' <param name="fieldDescription">The lower-case description of the field, to be inserted into a sentence.</param>
    ''' <param name="isWholeNumber">If True, require a whole number; otherwise, any real number.</param>
    Private Function ValidateNumberField(field As TextBox, page As TabPage, fieldDescription As String, Optional isWholeNumber As Boolean = False) As Boolean
        ' Surrounding spaces are trimmed first; an empty or blank field fails both parses and
        ' counts as invalid.
        Dim text As String = field.Text.Trim()
        Dim isValid As Boolean

        If isWholeNumber Then
            Dim number As Integer
            ' NumberStyles.Integer allows a leading sign and surrounding white space but no group
            ' separators or decimal point, in the current culture's format.
            isValid = Integer.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, number)
        Else
            ' A separate Double local is used here because the whole-number branch declares its
            ' own number.
            Dim number As Double
            ' The number must also fit within the bounds of a 32-bit Integer.
            isValid = Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, number) AndAlso
                Math.Abs(number) <= Integer.MaxValue
        End If

        ' Example: "2,147,483,648" in a culture with a comma group separator parses as 2147483648,
        ' which exceeds Integer.MaxValue and is rejected.
        If isValid Then
            Return True
        Else
            ' The page is selected before Focus and SelectAll so the field is visible and the bad
            ' text is highlighted when the message box closes.
            TabControl1.SelectedTab = page
            field.Focus()
            field.SelectAll()
            MsgBox("Please enter a valid number for " & fieldDescription & ".", MsgBoxStyle.Critical, "Invalid Input")
            Return False
        End If
    End Function

    ''' <summary>
    ''' A real call sign is needed before the dialog can be left, as with Cancel. It may carry an
    ''' SSID of one or two letters or digits, which ParseCallsign checks.
    ''' </summary>
    Private Function ValidateCallsign() As Boolean
        If IsPlaceholderCallsign() OrElse Not ParseCallsign(CallsignTextbox.Text, String.Empty, String.Empty, False) Then
            Return ShowPageProblem(TabPage1, CallsignTextbox, "Please enter your call sign, for example W1AW or W1AW-9.", "Call Sign")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the checks of the panels on the APRS, APRS-IS and ADS-B pages, in page order.
    ''' </summary>
    Private Function ValidatePanels() As Boolean
        ' Each panel fills these two by reference when it finds a problem.
        Dim errorMessage As String = String.Empty
        Dim offendingControl As Control = Nothing

        If Not _localWeatherPanel.ValidateSettings(errorMessage, offendingControl) OrElse
           Not _weatherTransmitPanel.ValidateSettings(errorMessage, offendingControl) Then
            Return ShowPageProblem(TabPage1, offendingControl, errorMessage, "Local Weather Station")
        End If
        If Not AprsIsBeaconPanel.ValidateInput("APRS-IS", errorMessage, offendingControl) Then
            Return ShowPageProblem(TabPage6, offendingControl, errorMessage, "APRS-IS Settings")
        End If
        If Not IGateTncGrid.TryValidate(errorMessage, offendingControl) Then
            Return ShowPageProblem(TabPage6, offendingControl, errorMessage, "iGate Settings")
        End If
        ' An iGate logs in to APRS-IS with the passcode, and without one the server takes nothing
        ' from it.
        Dim passcode As String = TextBox10.Text.Trim()
        If IGateTncGrid.IsAnyIGateTicked AndAlso (passcode = String.Empty OrElse passcode = "-1") Then
            Return ShowPageProblem(TabPage6, TextBox10, "An iGate needs your APRS-IS passcode. Please enter it, or untick the iGate boxes.", "iGate Settings")
        End If
        If Not AdsbPanel.ValidateSettings(errorMessage, offendingControl) Then
            Return ShowPageProblem(TabPage9, offendingControl, errorMessage, "ADS-B Settings")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows a problem found on a page: the page is selected before Focus, because a control on a
    ''' hidden page cannot take focus. Always returns False, for the caller to pass on.
    ''' </summary>
    Private Function ShowPageProblem(page As TabPage, offendingControl As Control, message As String, caption As String) As Boolean
        TabControl1.SelectedTab = page
        If offendingControl IsNot Nothing Then
            offendingControl.Focus()
        End If
        MsgBox(message, MsgBoxStyle.Critical, caption)
        Return False
    End Function

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Checks every page, then saves every page to the settings, applies what can change while
    ''' PinPoint runs and closes with OK. The first problem found keeps the dialog open on its page,
    ''' and nothing is saved then.
    ''' </summary>
    Private Sub OptionsOKButton_Click(sender As Object, e As EventArgs) Handles OptionsOKButton.Click
        ' The checks that only report come first; the ones that ask Yes or No come last, so a
        ' "Save anyway?" is never followed by a plain error.
        If Not ValidateCallsign() Then Return
        If Not ValidateTncPanel(Tnc1SettingsPanel, TabPage2) Then Return
        If Not ValidateTncPanel(Tnc2SettingsPanel, TabPage8) Then Return
        If Not ValidateTncConflicts() Then Return
        If Not ValidateNumberFields() Then Return
        If Not ValidatePanels() Then Return
        If Not ConfirmGpsPortConflict() Then Return
        If Not ConfirmBeaconOnBothTncs() Then Return
        If Not ConfirmTncsThatWillNotConnect() Then Return

        ' The GPS commands and the weather station settings are read before saving, so the
        ' appliers can tell what changed.
        Dim gpsCommandsBefore As Dictionary(Of Integer, String) = Main.CaptureTncGpsCommands()
        Dim weatherSettingsBefore As String = LocalWeatherSettingsPanel.GetSavedSettingsSignature()
        Dim wasEmergencyAlertOn As Boolean = My.Settings.alertOnMicEEmergency
        Dim wasAnsrvrEnabled As Boolean = My.Settings.ansrvrEnabled

        SaveOptions()
        My.Settings.Save()

        Main.RefreshTncConfiguration()
        Main.UpdateGpsPassthroughStatus()
        Main.ReconnectTncsForGpsChange(gpsCommandsBefore)
        Main.RefreshBeaconSchedules()
        If wasEmergencyAlertOn <> My.Settings.alertOnMicEEmergency Then Main.ApplyEmergencyAlertSetting()
        If wasAnsrvrEnabled <> My.Settings.ansrvrEnabled Then Main.ApplyAnsrvrEnabledSetting()
        If weatherSettingsBefore <> LocalWeatherSettingsPanel.GetSavedSettingsSignature() Then Main.ApplyLocalWeatherSettings()
        Main.ApplyAdsbSettings()
        Main.ApplyIssSettings()
        Main.ApplyMapTileAppearance()

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Setting DialogResult before closing makes ShowDialog report Cancel to the caller.
    ''' </summary>
    Private Sub OptionsCancelButton_Click(sender As Object, e As EventArgs) Handles OptionsCancelButton.Click
        ' Set the dialog result, then close.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Options_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape closes the dialog, but only when Cancel is enabled.
        If e.KeyCode = Keys.Escape AndAlso OptionsCancelButton.Enabled Then
            ' Closing a modal form without setting a result also makes ShowDialog report Cancel.
            Me.Close()
        End If
    End Sub

#End Region

#Region "Serial Port Helpers"

    ' Each TNC panel and the GPS combo box show the detected COM ports through this, so they all
    ' describe a Bluetooth port the same way.

    ''' <summary>
    ''' Returns the currently available serial ports in numerical order, with Bluetooth ports
    ''' labelled by the device behind them.
    ''' </summary>
    Private Function GetSerialPortEntries() As List(Of String)
        ' At first this holds only bare port names; the Bluetooth labels are added once the list
        ' has been de-duplicated and sorted.
        Dim entries As New List(Of String)

        ' Enumerate each port name once.
        Try
            For Each portName In SerialPort.GetPortNames()
                ' The name is normalized to upper case, so "com3" and "COM3" map to the same
                ' entry, and names the pattern rejects become empty and are dropped.
                Dim sanitizedPortName As String = GetPortNameFromEntry(portName)
                If sanitizedPortName <> "" AndAlso Not entries.Contains(sanitizedPortName) Then
                    entries.Add(sanitizedPortName)
                End If
            Next
            ' Sorting by number puts COM3 before COM10, where a plain string sort would put COM10
            ' first.
            entries.Sort(AddressOf CompareComPortNumbers)
        Catch ex As Exception
            ' If enumeration fails, the ports gathered before the failure are still labelled and
            ' returned, so the list may be partial or unsorted.
            Log("Options: failed to enumerate serial ports: " & ex.Message)
        End Try

        ' Label Bluetooth ports with their device names.
        Dim bluetoothLabels As Dictionary(Of String, String) = GetBluetoothPortLabels()
        Dim labeledEntries As New List(Of String)
        For Each portName In entries
            Dim bluetoothLabel As String = Nothing
            If bluetoothLabels.TryGetValue(portName, bluetoothLabel) Then
                labeledEntries.Add(portName & ComPortEntrySeparator & bluetoothLabel)
            Else
                labeledEntries.Add(portName)
            End If
        Next

        Return labeledEntries
    End Function

    ''' <summary>
    ''' Extracts the COM port name from a port combo box entry, or returns an empty string.
    ''' </summary>
    Friend Shared Function GetPortNameFromEntry(entry As Object) As String
        ' A combo box with nothing selected passes Nothing here, which yields "" as a "no port"
        ' value that callers test for.
        If entry Is Nothing Then Return ""
        Dim match As Match = ComPortNamePattern.Match(entry.ToString().Trim())
        If match.Success Then
            ' A COM name is upper-cased so comparisons with other names from this method give the
            ' same result regardless of case; a Linux device path (Mono) is case-sensitive and kept.
            Return If(match.Value.StartsWith("/"), match.Value, match.Value.ToUpperInvariant())
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Numerically compares two COM port names.
    ''' </summary>
    Private Shared Function CompareComPortNumbers(firstPortName As String, secondPortName As String) As Integer
        ' Both names come from GetPortNameFromEntry, so the number starts after the first three
        ' characters; a part that fails to parse becomes 0 and sorts first.
        Dim firstPortNumber, secondPortNumber As Long
        Long.TryParse(firstPortName.Substring(3), firstPortNumber)
        Long.TryParse(secondPortName.Substring(3), secondPortNumber)
        ' Example: COM10 against COM3 compares 10 with 3 and returns a positive value, so COM3
        ' sorts first.
        Return firstPortNumber.CompareTo(secondPortNumber)
    End Function

    ''' <summary>
    ''' Given a port name (like "COM3"), loops through all the items in <paramref name="portComboBox"/>
    ''' and selects the first one whose port name matches <paramref name="savedPortName"/>,
    ''' if any. Each TNC panel and the GPS combo box load the same way.
    ''' </summary>
    Friend Shared Sub SelectSavedComPort(portComboBox As ComboBox, savedPortName As String)
        ' The saved name goes through the same extraction as the list items, so a saved value with
        ' or without a Bluetooth label still matches.
        Dim savedPort As String = GetPortNameFromEntry(savedPortName)
        ' If the saved name is empty or matches no item, the combo box's current selection is left
        ' as it is.
        If savedPort <> "" Then
            For Each item In portComboBox.Items
                If GetPortNameFromEntry(item) = savedPort Then
                    portComboBox.SelectedItem = item
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Makes the dropdown wide enough to show the longest entry, falling back to the width of the
    ''' closed combo box when nothing is wider. The text gets measured because Bluetooth labels
    ''' can run long.
    ''' </summary>
    Friend Shared Sub FitDropDownWidthToItems(portComboBox As ComboBox)
        ' Starting from the closed control's width means the dropdown is never narrower than the
        ' combo box itself.
        Dim dropDownWidth As Integer = portComboBox.Width
        For Each item In portComboBox.Items
            ' Example: with a 121-pixel combo box and an item measuring 150 pixels, the width
            ' becomes 174 pixels, so the dropdown widens to 174.
            Dim itemWidth As Integer = TextRenderer.MeasureText(item.ToString(), portComboBox.Font).Width + DropDownWidthPadding
            If itemWidth > dropDownWidth Then
                dropDownWidth = itemWidth
            End If
        Next
        portComboBox.DropDownWidth = dropDownWidth
    End Sub

    ''' <summary>
    ''' Identifies the registered Bluetooth COM ports and gives each a user-visible label that
    ''' describes the associated Bluetooth device, keyed by port name. The label is the device's
    ''' name, or its address if the name cannot be read from the registry.
    ''' </summary>
    Private Function GetBluetoothPortLabels() As Dictionary(Of String, String)
        ' Keys ignore case so GetSerialPortEntries can look up its upper-cased port names
        ' directly.
        Dim bluetoothPortLabels As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            ' The key is opened read-only; when it is absent, Return inside Using still disposes
            ' it and an empty dictionary is returned.
            Using bluetoothDevices As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\BTHENUM")
                If bluetoothDevices Is Nothing Then Return bluetoothPortLabels

                For Each serviceClassKey In bluetoothDevices.GetSubKeyNames()
                    If serviceClassKey.StartsWith(BluetoothSerialPortServiceGuid, StringComparison.OrdinalIgnoreCase) Then
                        Using deviceServiceClass As RegistryKey = bluetoothDevices.OpenSubKey(serviceClassKey)
                            ' A subkey that disappears between listing and opening is skipped
                            ' rather than ending the scan.
                            If deviceServiceClass Is Nothing Then Continue For
                            For Each deviceKey In deviceServiceClass.GetSubKeyNames()
                                ' The port name lives in the "Device Parameters" subkey of each
                                ' device key; devices without it have no COM port.
                                Using deviceParameters As RegistryKey = deviceServiceClass.OpenSubKey(deviceKey & "\Device Parameters")
                                    If deviceParameters Is Nothing Then Continue For

                                    ' The registry value is passed through the same extraction
                                    ' used for list entries, so it is normalized to the upper-case
                                    ' form the port list uses.
                                    Dim portName As String = GetPortNameFromEntry(deviceParameters.GetValue("PortName"))
                                    If portName = "" Then Continue For

                                    Dim addressMatch As Match = BluetoothAddressPattern.Match(deviceKey)
                                    If Not addressMatch.Success Then Continue For

                                    ' Group 1 of the address pattern is the device address taken
                                    ' from the device key's name.
                                    Dim deviceAddress As String = addressMatch.Groups(1).Value
                                    If deviceAddress = BluetoothIncomingAddress Then
                                        ' This port listens for incoming connections and cannot be opened by an application.
                                        bluetoothPortLabels(portName) = "Bluetooth incoming (do not use)"
                                    Else
                                        ' A later registry entry for the same port overwrites an
                                        ' earlier one, so each port keeps a single label.
                                        bluetoothPortLabels(portName) = GetBluetoothDeviceName(deviceAddress) & " (Bluetooth)"
                                    End If
                                End Using
                            Next
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            ' An exception ends the scan, but labels found before it are still returned, so ports
            ' not yet reached simply appear unlabelled.
            Log("Options: failed to read Bluetooth COM port details: " & ex.Message)
        End Try

        Return bluetoothPortLabels
    End Function

    ''' <summary>
    ''' Retrieves the user-visible name of a Bluetooth device from the Windows registry. If the
    ''' name cannot be obtained, returns the Bluetooth address instead.
    ''' </summary>
    Private Function GetBluetoothDeviceName(deviceAddress As String) As String
        Try
            ' The address is lower-cased before it is added to the registry path under the Devices
            ' key.
            Using deviceKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\BTHPORT\Parameters\Devices\" & deviceAddress.ToLowerInvariant())
                ' The Name value is read only when it is stored as a byte array; a missing key or
                ' a value of another type leaves nameBytes as Nothing, and the address is
                ' returned.
                Dim nameBytes As Byte() = If(deviceKey Is Nothing, Nothing, TryCast(deviceKey.GetValue("Name"), Byte()))
                If nameBytes IsNot Nothing Then
                    ' The Name value carries a trailing null.
                    Dim deviceName As String = Encoding.UTF8.GetString(nameBytes).TrimEnd(ControlChars.NullChar).Trim()
                    ' A name that is empty after trimming falls through, so the address is used as
                    ' the label instead.
                    If deviceName <> "" Then Return deviceName
                End If
            End Using
        Catch ex As Exception
            Log("Options: failed to read Bluetooth device name for " & deviceAddress & ": " & ex.Message)
        End Try

        ' The address is returned whenever no usable name was read, including after a logged
        ' exception.
        Return deviceAddress
    End Function

#End Region

End Class
