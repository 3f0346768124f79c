' Loads every option from My.Settings and TncSettings into the Options dialog, and handles its
' interactive controls. Options_Load fills the controls in order: the two TNC panels load first,
' then _isTncSettingsLoaded is set, then the GPS-source and iGate views are derived from the
' panels. The _optionsLoaded flag is set last, so provider warnings stay silent while the form is
' being filled. The symbolTable and symbolID fields are shared by the load code, the arrow buttons
' and the symbol text box, which together pick the station icon.
Imports System.IO
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms


Partial Public Class Options
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each setting is copied into its control here, converting units for display where needed.
    ''' _isTncSettingsLoaded and _optionsLoaded are set only after the controls they guard have been
    ''' filled.
    ''' </summary>
    Private Sub Options_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.BringToFront()

        If Main._metric = True Then
            Label47.Text = "m"
            Label90.Text = "km radius from my position"
        End If

        ' Zeros in the stored call sign are shown as slashed zeros and the text is upper-cased, so
        ' "ab0cd" appears as "ABØCD".
        CallsignTextbox.Text = My.Settings.aprsMyCallsign.Replace("0", "Ø").ToUpper
        UpdateCancelButtonForCallsign()

        ' While a TNC or APRS-IS connection uses the call sign, the box is locked. A grey hint
        ' label is added 6 pixels below it, aligned with Label1.
        If Main.IsCallsignInUse() Then
            CallsignTextbox.Enabled = False
            Dim callsignLockLabel As New Label() With {
                .AutoSize = True,
                .ForeColor = Color.DimGray,
                .Location = New Point(Label1.Left, CallsignTextbox.Bottom + 6),
                .Text = "To change your call sign, first disconnect the TNCs and APRS-IS."
            }
            TabPage1.Controls.Add(callsignLockLabel)
        End If

        CommentTextbox.Text = My.Settings.aprsMyPositionText
        ' The preview uses the current symbolTable and symbolID at size 90. TextBox6 shows the
        ' same pair as two characters, table first.
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
        AprsIsBeaconPanel.CheckBoxText = "Send position beacons to APRS-IS"
        AprsIsBeaconPanel.LoadValues(
            TncSettings.AprsIsBeaconEnabled,
            TncSettings.AprsIsBeaconIntervalSeconds,
            TncSettings.AprsIsBeaconDistanceMiles,
            TncSettings.AprsIsBeaconHeadingChangeDegrees)
        AprsIsBeaconPanel.LoadBeaconContent(TncSettings.AprsIsBeaconIncludesAltitude, TncSettings.AprsIsBeaconIncludesCourseSpeed)
        AprsIsBeaconPanel.ShowSendObjects("Send my APRS objects to APRS-IS")
        AprsIsBeaconPanel.LoadSendObjects(TncSettings.AprsIsSendObjects)

        'Refresh COM instances
        Dim comList As List(Of String) = GetSerialPortEntries()

        'GPS Settings
        ComboBox12.Items.Clear()
        ' When no serial ports are found, the GPS port list is disabled and reads "N/A".
        ' UpdateGpsFieldsForSource keeps it disabled because it also checks Items.Count.
        ComboBox12.Items.AddRange(comList.ToArray)
        FitDropDownWidthToItems(ComboBox12)
        If ComboBox12.Items.Count = 0 Then
            ComboBox12.Enabled = False
            ComboBox12.Text = "N/A"
        End If

        ' If passthrough is off the number is 0, which selects the serial-port source. For
        ' example, passthrough on with TNC number 2 checks the TNC2 button, while a stored 3 falls
        ' to the port button.
        Dim gpsTncNumber = If(My.Settings.gpsPassthrough, My.Settings.gpsPassthroughTncNumber, 0)
        Select Case gpsTncNumber
            Case 1
                GpsTnc1SourceRadioButton.Checked = True
            Case 2
                GpsTnc2SourceRadioButton.Checked = True
            Case Else
                GpsPortSourceRadioButton.Checked = True
        End Select

        ComboBox9.SelectedItem = My.Settings.gpsBaudrate.ToString
        SelectSavedComPort(ComboBox12, My.Settings.gpsComport)
        ComboBox20.SelectedItem = My.Settings.gpsFlowControl
        GPSAutoStartCheckbox.Checked = My.Settings.gpsConnectAtStartup

        ' Coordinates are shown with six decimals, so 45.5 becomes "45.500000".
        LatD.Text = My.Settings.mapDefaultPositionLatitude.ToString("##0.000000")
        LonD.Text = My.Settings.mapDefaultPositionLongitude.ToString("##0.000000")
        If Main._metric Then
            ' Altitude is stored in feet and is converted to whole meters only when metric units
            ' are active.
            Altitude.Text = convertFeetToMeters(My.Settings.mapDefaultPositionAltitude).ToString("####0")
        Else
            Altitude.Text = My.Settings.mapDefaultPositionAltitude.ToString("####0")
        End If
        ComboBox16.SelectedIndex = My.Settings.gpsDisplayFormat

        'TNC Panels
        Tnc1SettingsPanel.LoadSettings(1, comList)
        Tnc2SettingsPanel.LoadSettings(2, comList)
        ' The flag is set only after both panels have loaded. UpdateIGateGrid and
        ' UpdateGpsSourceChoices do nothing before this point, so a panel event raised during
        ' LoadSettings cannot read a half-filled panel.
        _isTncSettingsLoaded = True
        Tnc1SettingsPanel.SetCallsign(CallsignTextbox.Text)
        Tnc2SettingsPanel.SetCallsign(CallsignTextbox.Text)
        ' Now that both panels are known, the GPS source labels and availability are recomputed.
        ' This may move the choice back to the serial port if the saved TNC cannot supply GPS.
        UpdateGpsSourceChoices()

        'Display
        If My.Settings.mapToolTipMode = 2 Or My.Settings.mapToolTipMode = 1 Or My.Settings.mapToolTipMode = 3 Then
            'all or mouseover
            RadioButton4.Checked = True
        ElseIf My.Settings.mapToolTipMode = 0 Then
            'no popups selected
            RadioButton3.Checked = True
        End If

        ' Tooltip modes 1, 2 and 3 all check RadioButton4 and mode 0 checks RadioButton3. Any
        ' other stored value leaves both buttons as they were.
        TextBox12.Text = My.Settings.mapIconSizeInPixels.ToString
        MapProviderComboBox.ValueMember = "Name"
        ' Binding the list by "Name" lets SelectedValue match the saved provider name. Hidden
        ' providers are left out of the list, and SetMapProvider then swaps a saved hidden
        ' provider for OpenStreetMap.
        MapProviderComboBox.DataSource = GMapProviders.List.Where(Function(p) Not HiddenProviders.Contains(p.Name)).ToList()
        MapProviderComboBox.SelectedValue = My.Settings.mapProvider
        SetMapProvider(My.Settings.mapProvider)
        CheckBox18.Checked = My.Settings.trackAllStations
        Button2.BackColor = My.Settings.mapGPXTrackColor
        Button4.BackColor = My.Settings.mapTooltipFontColor
        ComboBox31.SelectedItem = My.Settings.mapTooltipFontSize.ToString
        Button7.BackColor = My.Settings.mapTooltipBackgroundColor
        Button9.BackColor = My.Settings.mapTooltipBorderColor
        TextBox23.Text = My.Settings.mapTooltipOpacity.ToString
        TextBox5.Text = My.Settings.mapGPXTrackOpacity.ToString
        TextBox24.Text = My.Settings.mapFillInOpacity.ToString
        myPositionCheckBox.Checked = My.Settings.mapShowMyPosition
        TextBox7.Text = My.Settings.mapGPXTrackWidth.ToString
        CheckBox4.Checked = My.Settings.mapCenterOnReports
        CheckBox14.Checked = My.Settings.mapCenterOnMyPosition
        CheckBox5.Checked = My.Settings.mapDoubleClickZooms
        TextBox9.Text = My.Settings.mapTrackOpacity.ToString
        TextBox8.Text = My.Settings.mapTrackWidth.ToString
        ComboBox10.SelectedItem = My.Settings.mapTrackPointsMax.ToString
        CheckBox11.Checked = My.Settings.mapShowCrosshair
        CheckBox13.Checked = My.Settings.mapShiftRequiredForClickOnMap
        CheckBox21.Checked = My.Settings.mapOnlyShowDirectStations
        StadiaAPIKeyTextbox.Text = My.Settings.mapStadiaMapsAPIKey
        OpenAipAPIKeyTextbox.Text = My.Settings.mapOpenAipApiKey
        CartoAPIKeyTextBox.Text = My.Settings.mapCartoApiKey

        'Get tile cache information
        Dim di = New DirectoryInfo(Main.MapControl1.CacheLocation)
        ' The cache size is the sum of all .gmdb files under the cache folder, searched
        ' recursively. The count is the number of those files.
        Dim fileList() As FileInfo = di.GetFiles("*.gmdb", SearchOption.AllDirectories)
        Dim size As Double = 0.0, count As Integer = 0
        For Each fi In fileList
            size += fi.Length
            count += 1
        Next
        cacheLocationTextBox.Text = Main.MapControl1.CacheLocation
        dbsTextBox.Text = count.ToString
        ' Bytes are divided by 1,048,576 with no rounding format, so 5,767,168 bytes shows as
        ' "5.5".
        cacheSizeTextBox.Text = CDbl(size / (1024 * 1024)).ToString  'in megabytes

        'APRS-IS
        ComboBox19.Text = My.Settings.aprsISdefaultServer
        TextBox10.Text = My.Settings.aprsISiGatePassword
        If Main._metric Then
            ' Range is stored in miles, shown in kilometers when metric units are active, and
            ' rounded to a whole number by "##0".
            TextBox15.Text = convertMilesToKilometers(My.Settings.aprsISrange).ToString("##0")
        Else
            TextBox15.Text = My.Settings.aprsISrange.ToString("##0")
        End If
        TextBox14.Text = My.Settings.aprsISUDPport
        TextBox20.Text = My.Settings.dupeCheckInSeconds.ToString()
        TextBox13.Text = My.Settings.aprsIScustomFilter
        ' RadioButton6 means the default filter and RadioButton7 means the custom filter in
        ' TextBox13.
        If My.Settings.aprsISuseCustomFilter = False Then
            RadioButton6.Checked = True
        Else
            RadioButton7.Checked = True
        End If
        APRSISAutoStartCheckbox.Checked = My.Settings.aprsISconnectAtStartup

        'APRS-IS iGate
        TxIGateHeardWindowTextBox.Text = My.Settings.aprsISTxIGateHeardWindowMinutes.ToString
        TxIGateCourtesyPosTextBox.Text = My.Settings.aprsISTxIGateCourtesyPosCount.ToString
        IGateTncGrid.LoadSettings()
        UpdateIGateGrid()

        'Messages
        CheckBox31.Checked = My.Settings.messageAutoAnswerEnabled
        ComboBox17.SelectedItem = My.Settings.messageAutoAnswer
        TextBox18.Text = My.Settings.messageAutoAnswerMessage

        'Miscellaneous
        CheckBox15.Checked = My.Settings.keepTopMostWindows
        CheckBox3.Checked = My.Settings.aprsCleanupEnabled
        TextBox17.Text = My.Settings.aprsCleanupInMinutes.ToString
        CheckBox9.Checked = My.Settings.expandTreenodeOnStationClick
        CheckBox16.Checked = My.Settings.useMetricOverride
        ThreadLayoutRadioButton.Checked = Main.IsThreadLayoutChosen
        ' The two layout buttons are set as opposites so exactly one reflects the chosen message
        ' layout.
        SingleMessageLayoutRadioButton.Checked = Not ThreadLayoutRadioButton.Checked
        CheckBox17.Checked = My.Settings.checkForUpdatesAtStartup
        CheckBox20.Checked = My.Settings.debugOn
        TextBox22.Text = My.Settings.toCallOverride
        CheckBox23.Checked = My.Settings.toCallOverrideEnabled
        MicEEmergencyAlertCheckBox.Checked = My.Settings.alertOnMicEEmergency

        'Wx NEXRAD radar
        ComboBox21.SelectedItem = (My.Settings.wxNexRadOpacity * 100).ToString("0") & "%"
        ComboBox22.SelectedItem = My.Settings.wxNexRadProduct
        If My.Settings.wxNexRadSource = "NWS" Then
            RadioButton10.Checked = True
        Else
            RadioButton9.Checked = True
        End If
        ' Only the three known mode strings check a button; any other value leaves the mode
        ' buttons as they were.
        Select Case My.Settings.wxNexRadMode
            Case "CLOSEST"
                RadioButton13.Checked = True
            Case "SINGLE"
                RadioButton11.Checked = True
            Case "CONUS"
                RadioButton12.Checked = True
        End Select
        Dim selectedSite As String = My.Settings.wxNexRadSite
        ' Sites are listed in name order. idx counts the sites added so far and serves as the
        ' index of the item just added, so the site whose Icao matches the saved site, ignoring
        ' case, becomes the selection.
        Dim sortedSites = NexRad.RadarSites.AllSites.OrderBy(Function(s) s.Name).ToArray()
        Dim idx As Integer = 0
        For Each site In sortedSites
            ComboBox23.Items.Add(site)

            If TypeOf ComboBox23.Items(idx) Is NexRad.RadarSiteInfo AndAlso
               String.Equals(site.Icao, selectedSite, StringComparison.OrdinalIgnoreCase) Then
                ComboBox23.SelectedIndex = idx
            End If

            idx += 1
        Next

        CheckBox24.Checked = My.Settings.wxNexRadShowLegend
        ComboBox14.SelectedItem = My.Settings.wxAnimationFrames.ToString
        ' The animation interval is in milliseconds; Label126 echoes it, for example "500 ms".
        TrackBarAnimInterval.Value = My.Settings.wxAnimationInterval
        Label126.Text = My.Settings.wxAnimationInterval.ToString & " ms"
        NexRadAtStartupCheckBox.Checked = My.Settings.wxNexRadStartAtStartup
        'Wx Warning Polygons
        ComboBox25.SelectedItem = (My.Settings.wxWarningOutlineOpacity * 100).ToString("0") & "%"
        ComboBox26.SelectedItem = My.Settings.wxWarningOutlineWidth.ToString
        ComboBox27.SelectedItem = (My.Settings.wxWarningFillInOpacity * 100).ToString("0") & "%"
        CheckBox32.Checked = My.Settings.wxWarningShowWarnings
        CheckBox27.Checked = My.Settings.wxWarningShowWatches
        CheckBox28.Checked = My.Settings.wxWarningShowAdvisories
        CheckBox29.Checked = My.Settings.wxWarningShowRedFlag
        CheckBox30.Checked = My.Settings.wxWarningShowOther
        CheckBox26.Checked = My.Settings.wxWarningAlertInsideWarning
        CheckBox25.Checked = My.Settings.wxWarningShowLabels
        CheckBox39.Checked = My.Settings.wxWarningsShowList
        WeatherAlertsAtStartupCheckBox.Checked = My.Settings.wxWarningsStartAtStartup
        'Wild fire hotspot
        ComboBox30.SelectedItem = (My.Settings.fireOutlineOpacity * 100).ToString("0") & "%"
        ComboBox29.SelectedItem = My.Settings.fireOutlineWidth.ToString
        ComboBox28.SelectedItem = (My.Settings.fireFillInOpacity * 100).ToString("0") & "%"
        CheckBox33.Checked = My.Settings.fireShowWildfires
        CheckBox34.Checked = My.Settings.fireShowPrescribed
        CheckBox35.Checked = My.Settings.fireShowLabels
        CheckBox36.Checked = My.Settings.fireShowActiveFiresOnly
        WildfireAtStartupCheckBox.Checked = My.Settings.fireStartAtStartup
        ' Set last so that list events raised while filling the form do not pop up API key
        ' warnings.
        _optionsLoaded = True
    End Sub

    ''' <summary>
    ''' For TNC 1 and 2, the grid receives whether the TNC is active, whether it can transmit (it is
    ''' not a receive-only type) and its display name. It returns early until both panels are
    ''' loaded.
    ''' </summary>
    Private Sub UpdateIGateGrid()
        If Not _isTncSettingsLoaded Then
            Return
        End If

        Dim tncPanels = {Tnc1SettingsPanel, Tnc2SettingsPanel}
        For i As Integer = 0 To tncPanels.Length - 1
            IGateTncGrid.SetTncState(i + 1, tncPanels(i).IsTncActive, Not tncPanels(i).IsReceiveOnlyType, tncPanels(i).NameText)
        Next
    End Sub

    ''' <summary>
    ''' After confirmation, every setting is reset to its default. The dialog then closes with Abort
    ''' rather than Cancel, so the caller can tell that a reset happened.
    ''' </summary>
    Private Sub OptionsResetButton_Click(sender As Object, e As EventArgs) Handles OptionsResetButton.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure? This will reset your entire configuration back to the default when you first installed PinPoint APRS. You will have to reconfigure PinPoint APRS from scratch.", MsgBoxStyle.OkCancel, "Factory Reset")
        If result = MsgBoxResult.Ok Then
            My.Settings.firstTimeRun = True
            My.Settings.Reset()

            MsgBox("All settings have been reset to their default values. PinPoint APRS will now end. Please restart and configure PinPoint APRS.", vbInformation Or vbOKOnly, "Restart PinPoint")
            DialogResult = DialogResult.Abort
            Close()
        End If
    End Sub

    Private Sub GpsSource_CheckedChanged(sender As Object, e As EventArgs) Handles GpsPortSourceRadioButton.CheckedChanged, GpsTnc1SourceRadioButton.CheckedChanged, GpsTnc2SourceRadioButton.CheckedChanged
        UpdateGpsFieldsForSource()
    End Sub

    ''' <summary>
    ''' A TNC counts as the GPS source only if its button is both checked and enabled, and TNC2 must
    ''' also be active. For example, TNC1 checked while set to KISS is disabled, so the result is 0,
    ''' meaning the serial port.
    ''' </summary>
    Private Function GetSelectedGpsSourceTncNumber() As Integer
        If GpsTnc1SourceRadioButton.Checked AndAlso GpsTnc1SourceRadioButton.Enabled Then
            Return 1
        End If

        If GpsTnc2SourceRadioButton.Checked AndAlso GpsTnc2SourceRadioButton.Enabled AndAlso Tnc2SettingsPanel.IsTncActive Then
            Return 2
        End If

        Return 0
    End Function

    ''' <summary>
    ''' The GPS source buttons are rebuilt from the current TNC panels. While TNC2 is inactive, TNC1
    ''' is labelled just "TNC", and a non-empty name is appended, as in "TNC (Home)". A TNC set to
    ''' KISS cannot be picked as the GPS source, and TNC2's button is hidden when that TNC is
    ''' inactive. If the checked choice is no longer usable, the serial port is selected. Errors are
    ''' written to the log.
    ''' </summary>
    Private Sub UpdateGpsSourceChoices()
        If Not _isTncSettingsLoaded Then
            Return
        End If

        Try
            Dim tnc2Active = Tnc2SettingsPanel.IsTncActive
            Dim tnc1GpsLabel = If(tnc2Active, Tnc1SettingsPanel.TncLabel, "TNC")

            GpsTnc1SourceRadioButton.Text = tnc1GpsLabel & If(Tnc1SettingsPanel.NameText <> String.Empty, " (" & Tnc1SettingsPanel.NameText & ")", String.Empty)
            GpsTnc2SourceRadioButton.Text = Tnc2SettingsPanel.TncLabel & If(Tnc2SettingsPanel.NameText <> String.Empty, " (" & Tnc2SettingsPanel.NameText & ")", String.Empty)

            GpsTnc1SourceRadioButton.Enabled = Not Tnc1SettingsPanel.IsKissSelected
            GpsTnc2SourceRadioButton.Visible = tnc2Active
            GpsTnc2SourceRadioButton.Enabled = tnc2Active AndAlso Not Tnc2SettingsPanel.IsKissSelected

            If GetSelectedGpsSourceTncNumber() = 0 Then
                GpsPortSourceRadioButton.Checked = True
            End If

            UpdateGpsFieldsForSource()
        Catch ex As Exception
            Log("Options.UpdateGpsSourceChoices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The serial GPS fields are disabled whenever a TNC supplies GPS. The port list also stays
    ''' disabled if no ports exist.
    ''' </summary>
    Private Sub UpdateGpsFieldsForSource()
        Dim usingTncGps = GetSelectedGpsSourceTncNumber() > 0

        ComboBox9.Enabled = Not usingTncGps
        ComboBox12.Enabled = Not usingTncGps AndAlso ComboBox12.Items.Count > 0
        ComboBox20.Enabled = Not usingTncGps
        GPSAutoStartCheckbox.Enabled = Not usingTncGps
    End Sub

    ''' <summary>
    ''' A change of TNC type or beacon settings can change both GPS eligibility and iGate transmit
    ''' capability, so both views are refreshed.
    ''' </summary>
    Private Sub TncPanel_SettingsChanged(sender As Object, e As EventArgs) Handles Tnc1SettingsPanel.TncTypeChanged, Tnc1SettingsPanel.BeaconSettingsChanged, Tnc2SettingsPanel.TncTypeChanged, Tnc2SettingsPanel.BeaconSettingsChanged
        UpdateGpsSourceChoices()
        UpdateIGateGrid()
    End Sub

    Private Sub OptionsCancelButton_Click_1(sender As Object, e As EventArgs) Handles OptionsCancelButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' The chosen provider is applied right away. Missing API key warnings appear only after
    ''' loading, when the Stamen set or OpenAIP is picked while its key box is blank.
    ''' </summary>
    Private Sub MapProviderComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MapProviderComboBox.SelectedIndexChanged
        Dim selected As String = MapProviderComboBox.SelectedItem.ToString

        SetMapProvider(selected)

        If _optionsLoaded AndAlso StamenProviders.Contains(selected) AndAlso
           String.IsNullOrWhiteSpace(StadiaAPIKeyTextbox.Text) Then
            ShowStadiaKeyWarning()
        End If

        If _optionsLoaded AndAlso selected = "OpenAIP" AndAlso
           String.IsNullOrWhiteSpace(OpenAipAPIKeyTextbox.Text) Then
            MessageBox.Show("An OpenAIP API key is required to use OpenAIP tiles." & vbCrLf & vbCrLf &
                            "Sign up at: https://www.openaip.net",
                            "OpenAIP API Key Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Any name in HiddenProviders is replaced by OpenStreetMap, and that replacement is saved at
    ''' once. The full provider list is then searched by name, and the match is selected in the
    ''' combo box and set on the main map.
    ''' </summary>
    Sub SetMapProvider(mapProviderName As String)
        Dim selected As String = mapProviderName
        If HiddenProviders.Contains(mapProviderName) Then
            selected = "OpenStreetMap"
            My.Settings.mapProvider = selected
            My.Settings.Save()
        End If
        Try
            For Each z As GMap.NET.MapProviders.GMapProvider In GMap.NET.MapProviders.GMapProviders.List
                If z.Name = selected Then
                    MapProviderComboBox.SelectedItem = z
                    Main.MapControl1.MapProvider = z
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The color dialog opens on Button2's current color, and the chosen color is stored only when
    ''' the dialog returns OK.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ColorDialog1.Color = Button2.BackColor
        If ColorDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Button2.BackColor = ColorDialog1.Color
        End If
    End Sub

    ''' <summary>
    ''' This steps the symbol code down by one. Below 33 it wraps to 127 and swaps the table between
    ''' "/" and "\", so "!" (33) goes to code 127 in the other table. Any other table character is
    ''' left unchanged.
    ''' </summary>
    Private Sub leftIconButton_Click(sender As Object, e As EventArgs) Handles leftIconButton.Click
        Dim c As Integer = Asc(symbolID)
        c = c - 1
        If c < 33 Then
            c = 127
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(c)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    ''' <summary>
    ''' This steps the symbol code up by one. Past 127 it wraps to 33 and swaps the table between
    ''' "/" and "\". Any other table character is left unchanged.
    ''' </summary>
    Private Sub rightIconButton_Click(sender As Object, e As EventArgs) Handles rightIconButton.Click
        Dim c As Integer = Asc(symbolID)
        c = c + 1
        If c > 127 Then
            c = 33
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(c)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    ''' <summary>
    ''' Pressing Enter with exactly two characters takes the first as the table and the second as
    ''' the symbol, and marks the key handled. Any other length leaves the symbol unchanged.
    ''' </summary>
    Private Sub TextBox6_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox6.KeyPress
        If e.KeyChar = (ChrW(Keys.Enter)) And Len(TextBox6.Text) = 2 Then
            e.Handled = True
            symbolTable = TextBox6.Text.Substring(0, 1)
            symbolID = TextBox6.Text.Substring(1, 1)
            PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        End If
    End Sub

End Class
