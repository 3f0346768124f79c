' Part of the options dialog: checks that the entered settings can be used, and builds the COM
' port lists shown in its drop-downs. Each check function shows a message, switches to the tab
' concerned and returns False when something stands in the way, and returns True otherwise; the
' "Confirm" ones let the user accept the problem with Yes. The port list comes from the system's
' serial port names, normalized and sorted numerically, then annotated with Bluetooth device names
' read from the registry. GetPortNameFromEntry turns both annotated list entries and plain saved
' names back into a bare port name, which is how saved settings are matched to list items.
Partial Public Class Options
    Inherits System.Windows.Forms.Form

    Private Function ValidateTncConflicts() As Boolean
        ' A conflict is only possible when both TNCs are active; if either is off, nothing else is
        ' checked.
        If Not Tnc1SettingsPanel.IsTncActive OrElse Not Tnc2SettingsPanel.IsTncActive Then Return True

        ' With both on network KISS, host names are compared case-insensitively but ports as exact
        ' text, so for example "localhost"/"8001" and "LOCALHOST"/"8001" clash. One on network and
        ' one on serial can never clash and falls through to True.
        If Tnc1SettingsPanel.IsNetworkKissSelected AndAlso Tnc2SettingsPanel.IsNetworkKissSelected Then
            If String.Equals(Tnc1SettingsPanel.NetworkHostText, Tnc2SettingsPanel.NetworkHostText, StringComparison.OrdinalIgnoreCase) AndAlso _
               String.Equals(Tnc1SettingsPanel.NetworkPortText, Tnc2SettingsPanel.NetworkPortText, StringComparison.Ordinal) Then
                TabControl1.SelectedTab = TabPage8
                MsgBox("TNC 1 and TNC 2 are set to the same network address and TCP port. Each TNC needs its own address or port.",
                       vbOKOnly + vbCritical, "TNC Settings")
                Return False
            End If
            Return True
        End If

        If Not Tnc1SettingsPanel.IsNetworkKissSelected AndAlso Not Tnc2SettingsPanel.IsNetworkKissSelected Then
            Dim tnc1Port As String = Tnc1SettingsPanel.SelectedComPortName
            ' An empty port name means no port was chosen, so two unset TNCs are not reported as
            ' sharing a port.
            If tnc1Port <> "" AndAlso String.Equals(tnc1Port, Tnc2SettingsPanel.SelectedComPortName, StringComparison.OrdinalIgnoreCase) Then
                TabControl1.SelectedTab = TabPage8
                MsgBox("TNC 1 and TNC 2 are both set to " & tnc1Port & ". " &
                       "A COM port can only be used by one TNC, so please choose a different port for one of them.",
                       vbOKOnly + vbCritical, "TNC Settings")
                Return False
            End If
        End If

        Return True
    End Function

    Private Function ConfirmGpsPortConflict() As Boolean
        'A TNC connected directly to the GPS that passes its data on delivers the GPS feed
        'over the GPS port itself, so the GPS and the TNC share that one COM port.
        'No confirmation is needed in that case.
        If GetSelectedGpsSourceTncNumber() > 0 Then Return True

        ' A blank or unrecognized GPS port name cannot clash with anything.
        Dim gpsPortName As String = GetPortNameFromEntry(ComboBox12.SelectedItem)
        If gpsPortName = "" Then Return True

        Dim tncPanels() As TncSettingsPanel = {Tnc1SettingsPanel, Tnc2SettingsPanel}
        For Each tncPanel As TncSettingsPanel In tncPanels
            ' Network KISS TNCs use no COM port, so only active serial TNCs are compared with the
            ' GPS port.
            If tncPanel.IsTncActive AndAlso Not tncPanel.IsNetworkKissSelected AndAlso _
               String.Equals(tncPanel.SelectedComPortName, gpsPortName, StringComparison.OrdinalIgnoreCase) Then

                Dim confirmResponse As MsgBoxResult = MsgBox("The GPS and " & tncPanel.TncLabel & " are both set to " & gpsPortName & "." & vbCrLf & vbCrLf &
                       "A COM port can only be used by one device, so whichever connects second will fail. " &
                       "If your TNC passes on GPS data, choose it under ""GPS data comes from"" on the GPS tab instead." & vbCrLf & vbCrLf &
                       "Save anyway?", vbYesNo + vbQuestion, "COM Port Used Twice")

                If confirmResponse <> vbYes Then
                    TabControl1.SelectedTab = TabPage3
                    ComboBox12.Focus()
                    Return False
                End If
                ' Once the user accepts one clash, the loop stops, so at most one question is
                ' asked.
                Exit For
            End If
        Next
        Return True
    End Function

    Private Function ConfirmBeaconOnBothTncs() As Boolean
        'Sending position beacons on both TNCs is allowed, but makes each beacon go out twice,
        'so ask the user for confirmation.
        If Not Tnc1SettingsPanel.IsRfBeaconRequested OrElse Not Tnc2SettingsPanel.IsRfBeaconRequested Then Return True
        ' Reads the saved settings for both TNCs. If beacons are already enabled on both in-use
        ' TNCs, the user has accepted this before and is not asked again.
        Dim tnc1Settings As TncSettings = TncSettings.Load(1)
        Dim tnc2Settings As TncSettings = TncSettings.Load(2)
        If tnc1Settings.IsInUse AndAlso tnc1Settings.BeaconEnabled AndAlso tnc2Settings.IsInUse AndAlso tnc2Settings.BeaconEnabled Then Return True

        Dim confirmResponse As MsgBoxResult = MsgBox("Are you sure you want to send position beacons on both TNCs?" & vbCrLf & vbCrLf &
               "Every position beacon will be transmitted twice: once on " & Tnc1SettingsPanel.TncLabel & " and once on " & Tnc2SettingsPanel.TncLabel & ".",
               vbYesNo + vbQuestion, "Beacons On Both TNCs")
        If confirmResponse <> vbYes Then
            TabControl1.SelectedTab = TabPage8
            Return False
        End If
        Return True
    End Function

    Private Function ConfirmTncsThatWillNotConnect() As Boolean
        'Finds TNCs whose connection the new call sign's SSID would block, while the saved
        'call sign does not. Those TNCs will stay disconnected until the call sign is changed,
        'so ask for confirmation.
        Dim tncPanels() As TncSettingsPanel = {Tnc1SettingsPanel, Tnc2SettingsPanel}
        ' Lines up with tncPanels by index, so tab page i belongs to TNC i + 1.
        Dim tncTabPages() As TabPage = {TabPage2, TabPage8}
        Dim blockedTncLines As New List(Of String)
        Dim firstBlockedTabPage As TabPage = Nothing
        For i As Integer = 0 To tncPanels.Length - 1
            If Not tncPanels(i).IsSsidBlockingConnect Then
                Continue For
            End If
            ' An empty message for the saved call sign means that call sign does not block this
            ' TNC. Only TNCs that the new call sign newly blocks are listed, so an already blocked
            ' TNC does not trigger the question again.
            If TncSettings.Load(i + 1).GetSsidConnectBlockMessage(My.Settings.aprsMyCallsign) = String.Empty Then
                ' Each line is the TNC label, followed by its name in parentheses when one is set.
                blockedTncLines.Add(tncPanels(i).TncLabel & If(tncPanels(i).NameText <> String.Empty, " (" & tncPanels(i).NameText & ")", String.Empty))
                If firstBlockedTabPage Is Nothing Then
                    firstBlockedTabPage = tncTabPages(i)
                End If
            End If
        Next
        If blockedTncLines.Count = 0 Then Return True

        ' The call sign is shown with any "Ø" replaced by "0". When the list is not empty,
        ' firstBlockedTabPage has been set, so the tab switch on No has a target.
        Dim confirmResponse As MsgBoxResult = MsgBox("With the call sign " & CallsignTextbox.Text.Replace("Ø", "0") & " these TNCs won't connect, " &
            "because its SSID is not one they can send (1 to 15, or none):" & vbCrLf & vbCrLf & String.Join(vbCrLf, blockedTncLines) & vbCrLf & vbCrLf &
            "They connect again once the SSID is one they accept, and their beacon settings are kept. Save anyway?",
            MsgBoxStyle.YesNo + MsgBoxStyle.Question, "TNCs That Won't Connect")
        If confirmResponse <> MsgBoxResult.Yes Then
            TabControl1.SelectedTab = firstBlockedTabPage
            Return False
        End If
        Return True
    End Function

    Private Function ValidateNumberFields() As Boolean
        ' AndAlso stops at the first invalid field, so only that field is reported and focused.
        ' The order here decides which problem the user sees first. Only the APRS-IS range must be
        ' a whole number.
        Return ValidateNumberField(LatD, TabPage3, "the default latitude") AndAlso
               ValidateNumberField(LonD, TabPage3, "the default longitude") AndAlso
               ValidateNumberField(Altitude, TabPage3, "the default altitude") AndAlso
               ValidateNumberField(TextBox12, TabPage4, "the icon size") AndAlso
               ValidateNumberField(TextBox5, TabPage4, "the GPX track opacity") AndAlso
               ValidateNumberField(TextBox24, TabPage4, "the fill-in opacity") AndAlso
               ValidateNumberField(TextBox23, TabPage4, "the tooltip opacity") AndAlso
               ValidateNumberField(TextBox7, TabPage4, "the GPX track width") AndAlso
               ValidateNumberField(TextBox9, TabPage4, "the track opacity") AndAlso
               ValidateNumberField(TextBox8, TabPage4, "the track width") AndAlso
               ValidateNumberField(TextBox15, TabPage6, "the APRS-IS range", True) AndAlso
               ValidateNumberField(TextBox20, TabPage6, "the packet de-duplication time") AndAlso
               ValidateNumberField(TxIGateHeardWindowTextBox, TabPage6, "the TX-iGate heard window") AndAlso
               ValidateNumberField(TxIGateCourtesyPosTextBox, TabPage6, "the courtesy position count") AndAlso
               ValidateNumberField(TextBox17, TabPage5, "the station cleanup time")
    End Function

    Private Function ValidateNumberField(ByVal field As TextBox, ByVal page As TabPage, ByVal fieldDescription As String,
                                         Optional ByVal isWholeNumber As Boolean = False) As Boolean
        ' Surrounding spaces are ignored, but an empty field fails to parse and is rejected like
        ' any other invalid text.
        Dim fieldValue As String = field.Text.Trim()
        Dim isValidNumber As Boolean
        If isWholeNumber Then
            Dim wholeNumber As Integer
            ' NumberStyles.Integer allows only a sign and surrounding white space. "1,000" and
            ' "1.5" fail here, and so does any value beyond the Integer range.
            isValidNumber = Integer.TryParse(fieldValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.CurrentCulture, wholeNumber)
        Else
            'Reject values larger than an Integer can hold
            Dim parsedNumber As Double
            ' Float plus AllowThousands accepts decimals, exponents and group separators in the
            ' current culture. For example, with an English culture "1,500.5" parses to 1500.5,
            ' while "3000000000" parses but fails the Integer.MaxValue limit.
            isValidNumber = Double.TryParse(fieldValue, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, parsedNumber) _
                            AndAlso Math.Abs(parsedNumber) <= Integer.MaxValue
        End If
        If isValidNumber Then Return True

        ' The tab is switched before Focus, because a control on a hidden tab page cannot take
        ' focus.
        TabControl1.SelectedTab = page
        field.Focus()
        field.SelectAll()
        MsgBox("Please enter a valid number for " & fieldDescription & ".", vbOKOnly + vbCritical, "Invalid Input")
        Return False
    End Function

    Private Sub OptionsCancelButton_Click(ByVal sender As Object, e As EventArgs)
        ' Setting DialogResult before Close lets the code that opened the dialog see that it was
        ' cancelled.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    'Escape closes the dialog, but only while the Cancel button is enabled.
    Private Sub Options_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso OptionsCancelButton.Enabled Then
            Close()
        End If
    End Sub

    Private Function GetSerialPortEntries() As List(Of String)
        Dim serialPortEntries As New List(Of String)
        Try
            For Each portName As String In IO.Ports.SerialPort.GetPortNames()
                Dim shortName As String = GetPortNameFromEntry(portName)
                ' Each system name is normalized and deduplicated, and names the pattern does not
                ' recognize are dropped.
                If shortName <> "" AndAlso Not serialPortEntries.Contains(shortName) Then
                    serialPortEntries.Add(shortName)
                End If
            Next portName
            'Numeric order, so e.g. COM10 does not end up between COM1 and COM2
            serialPortEntries.Sort(AddressOf CompareComPortNumbers)
        Catch ex As Exception
            ' If enumeration fails, the error is logged and the list is returned with whatever was
            ' collected before the failure.
            functions.Log("Options: failed to enumerate serial ports: " & ex.Message)
        End Try
        'Annotate Bluetooth connections with the name of the device they use. Only the COM port
        'name is the important part, the annotation is extra information to make picking the
        'right port easier.
        Dim bluetoothPortLabels As Dictionary(Of String, String) = GetBluetoothPortLabels()
        Dim comPortEntries As New List(Of String)
        For Each serialPort As String In serialPortEntries
            Dim bluetoothLabel As String = Nothing
            If bluetoothPortLabels.TryGetValue(serialPort, bluetoothLabel) Then
                ' The Bluetooth label follows the port name after ComPortEntrySeparator.
                ' GetPortNameFromEntry recovers the bare name from such an entry again.
                comPortEntries.Add(serialPort & ComPortEntrySeparator & bluetoothLabel)
            Else
                comPortEntries.Add(serialPort)
            End If
        Next serialPort
        Return comPortEntries
    End Function

    ''' <summary>
    ''' Accepts any object, such as a combo box item, a registry value or a saved string, and
    ''' returns the first match of ComPortNamePattern in upper case, or "" for Nothing or no match.
    ''' </summary>
    Friend Shared Function GetPortNameFromEntry(ByVal entry As Object) As String
        If entry Is Nothing Then Return ""
        Dim match As System.Text.RegularExpressions.Match = ComPortNamePattern.Match(entry.ToString().Trim())
        If match.Success Then Return match.Value.ToUpperInvariant()
        Return ""
    End Function

    ''' <summary>
    ''' Skips the first three characters and compares the rest as numbers. A remainder that does not
    ''' parse counts as 0, so such names sort before numbered ports.
    ''' </summary>
    Private Shared Function CompareComPortNumbers(ByVal firstPortName As String, ByVal secondPortName As String) As Integer
        Dim firstPortNumber As Long
        Long.TryParse(firstPortName.Substring(3), firstPortNumber)
        Dim secondPortNumber As Long
        Long.TryParse(secondPortName.Substring(3), secondPortNumber)
        Return firstPortNumber.CompareTo(secondPortNumber)
    End Function

    ''' <summary>
    ''' Items are compared by their extracted port name, so an annotated entry still matches a plain
    ''' saved name. If nothing matches, the current selection is left unchanged.
    ''' </summary>
    Friend Shared Sub SelectSavedComPort(ByVal portComboBox As ComboBox, ByVal savedPortName As String)
        Dim portName As String = GetPortNameFromEntry(savedPortName)
        If portName = "" Then Return
        For Each listEntry As Object In portComboBox.Items
            If GetPortNameFromEntry(listEntry) = portName Then
                portComboBox.SelectedItem = listEntry
                Return
            End If
        Next
    End Sub

    Friend Shared Sub FitDropDownWidthToItems(ByVal portComboBox As ComboBox)
        ' Starts from the combo box's own width, so the drop-down is never narrower than the box.
        ' It widens to the longest item text plus DropDownWidthPadding.
        Dim requiredWidth As Integer = portComboBox.Width
        For Each listEntry As Object In portComboBox.Items
            Dim itemWidth As Integer = TextRenderer.MeasureText(listEntry.ToString(), portComboBox.Font).Width + DropDownWidthPadding
            If itemWidth > requiredWidth Then requiredWidth = itemWidth
        Next
        portComboBox.DropDownWidth = requiredWidth
    End Sub

    Private Function GetBluetoothPortLabels() As Dictionary(Of String, String)
        ' Keys are compared case-insensitively. When several instances report the same port, the
        ' one read last sets the label.
        Dim portLabels As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using rootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\BTHENUM")
                ' Without this key there are no Bluetooth ports to label, and an empty dictionary
                ' is returned.
                If rootKey Is Nothing Then Return portLabels
                For Each serviceKeyName As String In rootKey.GetSubKeyNames()
                    ' Only service keys whose names start with BluetoothSerialPortServiceGuid are
                    ' examined. Other Bluetooth services are skipped.
                    If Not serviceKeyName.StartsWith(BluetoothSerialPortServiceGuid, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using serviceKey As Microsoft.Win32.RegistryKey = rootKey.OpenSubKey(serviceKeyName)
                        If serviceKey Is Nothing Then Continue For
                        For Each instanceKeyName As String In serviceKey.GetSubKeyNames()
                            Using instanceKey As Microsoft.Win32.RegistryKey = serviceKey.OpenSubKey(instanceKeyName & "\Device Parameters")
                                If instanceKey Is Nothing Then Continue For
                                Dim portName As String = GetPortNameFromEntry(instanceKey.GetValue("PortName"))
                                If portName = "" Then Continue For
                                ' The device address is taken from group 1 of
                                ' BluetoothAddressPattern applied to the instance key name.
                                ' Instances without an address match get no label.
                                Dim deviceAddressMatch As System.Text.RegularExpressions.Match = BluetoothAddressPattern.Match(instanceKeyName)
                                If Not deviceAddressMatch.Success Then Continue For
                                Dim deviceAddress As String = deviceAddressMatch.Groups(1).Value
                                ' Ports with the BluetoothIncomingAddress address are labelled as
                                ' not for use instead of getting a device name.
                                If deviceAddress = BluetoothIncomingAddress Then
                                    portLabels(portName) = "Bluetooth incoming (do not use)"
                                Else
                                    portLabels(portName) = GetBluetoothDeviceName(deviceAddress) & " (Bluetooth)"
                                End If
                            End Using
                        Next instanceKeyName
                    End Using
                Next serviceKeyName
            End Using
        Catch ex As Exception
            ' A failure part-way through keeps the labels already collected. Ports without a label
            ' are simply listed without one.
            functions.Log("Options: failed to read Bluetooth COM port details: " & ex.Message)
        End Try
        Return portLabels
    End Function

    Private Function GetBluetoothDeviceName(ByVal deviceAddress As String) As String
        Try
            ' The address is lowercased to form the device key path. If the key is missing, the ?.
            ' operator gives Nothing and the address is used as the name.
            Using deviceKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\BTHPORT\Parameters\Devices\" & deviceAddress.ToLowerInvariant())
                Dim deviceNameBytes As Byte() = TryCast(deviceKey?.GetValue("Name"), Byte())
                If deviceNameBytes IsNot Nothing Then
                    ' The registry stores the name as UTF-8 bytes. Trailing NUL characters and
                    ' white space are removed, and an empty result falls back to the address.
                    Dim deviceName As String = System.Text.Encoding.UTF8.GetString(deviceNameBytes).TrimEnd(ChrW(0)).Trim()
                    If deviceName <> "" Then Return deviceName
                End If
            End Using
        Catch ex As Exception
            functions.Log("Options: failed to read Bluetooth device name for " & deviceAddress & ": " & ex.Message)
        End Try
        Return deviceAddress
    End Function

End Class
