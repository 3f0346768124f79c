Imports System.IO
Imports System.IO.Ports
Imports Newtonsoft.Json.Linq
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports PinPoint.NexRad
Partial Public Class Options
    Inherits System.Windows.Forms.Form

#Region "Options Load"

    ''' <summary>
    ''' Fills every tab from saved settings in an order that later steps rely on. The TNC panels
    ''' must be loaded and _isTncSettingsLoaded set before UpdateGpsSourceChoices and
    ''' UpdateIGateGrid do any work. _optionsLoaded is set only at the very end, so handlers that
    ''' fire while controls are being filled stay quiet; the map provider key warnings are one
    ''' example.
    ''' </summary>
    Private Sub Options_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.BringToFront()
        ' Only the unit labels change here; the altitude and range values themselves are converted
        ' further down, where their text boxes are filled.
        If Main._metric Then 'Change from feet to meters
            Label47.Text = "m"
            Label90.Text = "km radius from my position"
        End If
        'General Tab
        Me.CallsignTextbox.Text = My.MySettings.Default.aprsMyCallsign.Replace("0", "Ø").ToUpper
        'Gray out that field if it's in use
        UpdateCancelButtonForCallsign()
        ' While any TNC or APRS-IS link is using the call sign, the box is locked. An explanatory
        ' label is created at runtime, aligned with Label1's left edge and placed six pixels below
        ' the text box.
        If Main.IsCallsignInUse Then
            CallsignTextbox.Enabled = False
            Dim callsignNote As New Label() With {
                .AutoSize = True,
                .ForeColor = Drawing.Color.DimGray,
                .Location = New Point(Label1.Left, CallsignTextbox.Bottom + 6),
                .Text = "To change your call sign, first disconnect the TNCs and APRS-IS."
            }
            TabPage1.Controls.Add(callsignNote)
        End If
        Me.CommentTextbox.Text = My.MySettings.Default.aprsMyPositionText
        ' The preview image and the code text come from the same symbolTable and symbolID pair, so
        ' they always agree. For example, table "/" and ID ">" give the text "/>".
        Me.PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        Me.TextBox6.Text = symbolTable & symbolID
        AprsIsBeaconPanel.CheckBoxText = "Send position beacons to APRS-IS"
        ' The shared beacon panel is configured here for APRS-IS: checkbox caption first, then the
        ' enable flag, interval in seconds, distance in miles and heading change in degrees, then
        ' content options and the send-objects choice.
        AprsIsBeaconPanel.LoadValues(
            TncSettings.AprsIsBeaconEnabled,
            TncSettings.AprsIsBeaconIntervalSeconds,
            TncSettings.AprsIsBeaconDistanceMiles,
            TncSettings.AprsIsBeaconHeadingChangeDegrees)
        AprsIsBeaconPanel.LoadBeaconContent(
            TncSettings.AprsIsBeaconIncludesAltitude,
            TncSettings.AprsIsBeaconIncludesCourseSpeed)
        AprsIsBeaconPanel.ShowSendObjects("Send my APRS objects to APRS-IS")
        AprsIsBeaconPanel.LoadSendObjects(TncSettings.AprsIsSendObjects)
        'GPS Tab
        'Com Port
        Dim GPSComPorts As List(Of String) = GetSerialPortEntries()
        ' This same port list is later handed to both TNC panels, so the GPS and TNC drop-downs
        ' offer identical ports.
        ComboBox12.Items.Clear()
        ComboBox12.Items.AddRange(GPSComPorts.ToArray())
        FitDropDownWidthToItems(ComboBox12)
        ' With no serial ports found, the box is disabled and shows "N/A".
        ' UpdateGpsFieldsForSource keeps it disabled later because it also tests the item count.
        If ComboBox12.Items.Count = 0 Then
            ComboBox12.Enabled = False
            ComboBox12.Text = "N/A"
        End If
        ' The GPS source is stored as a passthrough flag plus a TNC number, and the number counts
        ' only when passthrough is on. Passthrough True with number 2 checks the TNC 2 button;
        ' passthrough False with number 2 gives 0 and checks the port button. Any number other
        ' than 1 or 2 also falls to the port. UpdateGpsSourceChoices may still move the choice
        ' back to the port if that TNC turns out to be unavailable.
        Dim savedGpsTncNumber As Integer = If(My.MySettings.Default.gpsPassthrough, My.MySettings.Default.gpsPassthroughTncNumber, 0)
        Select Case savedGpsTncNumber
            Case 1
                GpsTnc1SourceRadioButton.Checked = True
            Case 2
                GpsTnc2SourceRadioButton.Checked = True
            Case Else
                GpsPortSourceRadioButton.Checked = True
        End Select
        'Baud rate
        ComboBox9.SelectedItem = My.MySettings.Default.gpsBaudrate.ToString()
        SelectSavedComPort(ComboBox12, My.MySettings.Default.gpsComport)
        'Flow Control
        ComboBox20.SelectedItem = My.MySettings.Default.gpsFlowControl
        'Connect at startup
        GPSAutoStartCheckbox.Checked = My.MySettings.Default.gpsConnectAtStartup
        'Default position
        LatD.Text = My.MySettings.Default.mapDefaultPositionLatitude.ToString("##0.000000")
        ' Both coordinates are shown with six decimals. For example, -122.25 becomes "-122.250000"
        ' and 45.5 becomes "45.500000".
        LonD.Text = My.MySettings.Default.mapDefaultPositionLongitude.ToString("##0.000000")
        'Default altitude
        Dim altitudeUnit As Double = My.MySettings.Default.mapDefaultPositionAltitude
        ' Altitude is stored in feet and converted only for display in metric mode. The "####0"
        ' format rounds to a whole number, so 1234.6 shows as "1235".
        If Main._metric Then 'Convert from feet to meters
            altitudeUnit = convertFeetToMeters(My.MySettings.Default.mapDefaultPositionAltitude)
        End If
        Altitude.Text = altitudeUnit.ToString("####0")
        'GPS Display Format
        Me.ComboBox16.SelectedIndex = My.MySettings.Default.gpsDisplayFormat
        ' Both panels must be loaded before the flag is raised. Until then UpdateIGateGrid and
        ' UpdateGpsSourceChoices return without reading panel state, so panel events raised while
        ' loading change nothing.
        Tnc1SettingsPanel.LoadSettings(1, GPSComPorts)
        Tnc2SettingsPanel.LoadSettings(2, GPSComPorts)
        _isTncSettingsLoaded = True
        ' Each panel receives the call sign as shown in the box, which is already upper-cased and
        ' has every zero replaced by Ø.
        Tnc1SettingsPanel.SetCallsign(CallsignTextbox.Text)
        Tnc2SettingsPanel.SetCallsign(CallsignTextbox.Text)

        'End TNC settings
        UpdateGpsSourceChoices()

        'Map Tab
        If My.MySettings.Default.mapToolTipMode = 2 Or My.MySettings.Default.mapToolTipMode = 1 Or My.MySettings.Default.mapToolTipMode = 3 Then
            ' Tooltip modes 1, 2 and 3 all select RadioButton4, and mode 0 selects RadioButton3.
            ' Any other stored value leaves both buttons as designed.
            Me.RadioButton4.Checked = True
        ElseIf My.MySettings.Default.mapToolTipMode = 0 Then
            Me.RadioButton3.Checked = True
        End If
        Me.TextBox12.Text = My.MySettings.Default.mapIconSizeInPixels.ToString
        ' ValueMember is set before DataSource so that SelectedValue on the next lines matches a
        ' provider by its Name. The list leaves out hidden providers, so a saved hidden name
        ' matches nothing here. SetMapProvider then replaces that name.
        Me.MapProviderComboBox.ValueMember = "Name"
        ' An array, not a List: Mono reads a List's item properties from its first item's type, so
        ' showing a provider of another type threw and closed the program.
        Me.MapProviderComboBox.DataSource = GMapProviders.List.Where(Function(p) Not HiddenProviders.Contains(p.Name)).ToArray()
        Me.MapProviderComboBox.SelectedValue = My.MySettings.Default.mapProvider
        ' Besides selecting the combo item, SetMapProvider also applies the provider to the main
        ' map, so opening the dialog reapplies the saved provider.
        SetMapProvider(My.MySettings.Default.mapProvider)
        CheckBox18.Checked = My.MySettings.Default.trackAllStations
        ImportReloadCheckBox.Checked = My.MySettings.Default.importReloadAtStart
        ' The colour buttons keep their colour in BackColor, which is what the colour picker
        ' handlers read and write.
        Me.Button2.BackColor = My.MySettings.Default.mapGPXTrackColor
        Me.Button4.BackColor = My.MySettings.Default.mapTooltipFontColor
        Me.ComboBox31.SelectedItem = My.MySettings.Default.mapTooltipFontSize.ToString()
        Me.Button7.BackColor = My.MySettings.Default.mapTooltipBackgroundColor
        Me.Button9.BackColor = My.MySettings.Default.mapTooltipBorderColor
        Me.TextBox23.Text = My.MySettings.Default.mapTooltipOpacity.ToString()
        Me.TextBox5.Text = My.MySettings.Default.mapGPXTrackOpacity.ToString()
        Me.TextBox24.Text = My.MySettings.Default.mapFillInOpacity.ToString()
        Me.myPositionCheckBox.Checked = My.MySettings.Default.mapShowMyPosition
        Me.TextBox7.Text = My.MySettings.Default.mapGPXTrackWidth.ToString()
        Me.CheckBox4.Checked = My.MySettings.Default.mapCenterOnReports
        Me.CheckBox14.Checked = My.MySettings.Default.mapCenterOnMyPosition
        Me.CheckBox5.Checked = My.MySettings.Default.mapDoubleClickZooms
        Me.TextBox9.Text = My.MySettings.Default.mapTrackOpacity.ToString()
        Me.TextBox8.Text = My.MySettings.Default.mapTrackWidth.ToString()
        Me.ComboBox10.SelectedItem = My.MySettings.Default.mapTrackPointsMax.ToString()
        Me.CheckBox11.Checked = My.MySettings.Default.mapShowCrosshair
        Me.CheckBox13.Checked = My.MySettings.Default.mapShiftRequiredForClickOnMap
        Me.CheckBox21.Checked = My.MySettings.Default.mapOnlyShowDirectStations
        StadiaAPIKeyTextbox.Text = My.MySettings.Default.mapStadiaMapsAPIKey
        OpenAipAPIKeyTextbox.Text = My.MySettings.Default.mapOpenAipApiKey
        CartoAPIKeyTextBox.Text = My.MySettings.Default.mapCartoApiKey

        'Map Cache Section, first get the total size of the folder and files and put those into textboxes
        Dim mapCacheDirectory As New DirectoryInfo(Main.MapControl1.CacheLocation)
        ' Only .gmdb files are counted, across all subfolders of the main map's cache location.
        Dim fileslist As FileInfo() = mapCacheDirectory.GetFiles("*.gmdb", SearchOption.AllDirectories) 'GMap caches as .gmdb files
        Dim totalFileSize As Double = 0
        Dim totalfiles As Integer = 0
        For Each file In fileslist
            totalFileSize += file.Length
            totalfiles += 1
        Next
        ' Total bytes are divided by BytesPerMegabyte and written without rounding, so the box can
        ' show a long fraction.
        Me.cacheSizeTextBox.Text = (totalFileSize / BytesPerMegabyte).ToString() 'MB
        'APRS Internet Server
        Me.ComboBox19.Text = My.MySettings.Default.aprsISdefaultServer
        Me.TextBox10.Text = My.MySettings.Default.aprsISiGatePassword
        If Main._metric Then 'Change from miles to kilometers
            ' Range is stored in miles and converted only for display. "##0" rounds to whole
            ' units.
            TextBox15.Text = convertMilesToKilometers(My.MySettings.Default.aprsISrange).ToString("##0")
        Else
            TextBox15.Text = My.MySettings.Default.aprsISrange.ToString("##0")
        End If
        Me.TextBox14.Text = My.MySettings.Default.aprsISUDPport
        TextBox20.Text = My.MySettings.Default.dupeCheckInSeconds.ToString()
        Me.TextBox13.Text = My.MySettings.Default.aprsIScustomFilter
        If My.MySettings.Default.aprsISuseCustomFilter = False Then
            Me.RadioButton6.Checked = True
        Else
            Me.RadioButton7.Checked = True
        End If
        Me.APRSISAutoStartCheckbox.Checked = My.MySettings.Default.aprsISconnectAtStartup

        'iGate Tab
        Me.TxIGateHeardWindowTextBox.Text = My.MySettings.Default.aprsISTxIGateHeardWindowMinutes.ToString()
        Me.TxIGateCourtesyPosTextBox.Text = My.MySettings.Default.aprsISTxIGateCourtesyPosCount.ToString()
        ' The grid loads its own saved settings first. UpdateIGateGrid then overlays the live
        ' state of each TNC; the panels are loaded by now, so that call is not skipped.
        IGateTncGrid.LoadSettings()
        UpdateIGateGrid()

        'Message Tab
        'Automatic Response
        Me.CheckBox31.Checked = My.MySettings.Default.messageAutoAnswerEnabled
        Me.ComboBox17.SelectedItem = My.MySettings.Default.messageAutoAnswer
        Me.TextBox18.Text = My.MySettings.Default.messageAutoAnswerMessage
        Me.CheckBox15.Checked = My.MySettings.Default.keepTopMostWindows
        Me.CheckBox3.Checked = My.MySettings.Default.aprsCleanupEnabled
        Me.TextBox17.Text = My.MySettings.Default.aprsCleanupInMinutes.ToString()

        'Other Tab
        Me.CheckBox9.Checked = My.MySettings.Default.expandTreenodeOnStationClick
        Me.CheckBox16.Checked = My.MySettings.Default.useMetricOverride
        ' The two layout buttons are set as opposites. The auto pop-up box is usable only with the
        ' thread layout, and the group pop-up box only when the answer service is enabled.
        ThreadLayoutRadioButton.Checked = Main.IsThreadLayoutChosen
        SingleMessageLayoutRadioButton.Checked = Not ThreadLayoutRadioButton.Checked
        ThreadAutoPopUpCheckBox.Checked = My.MySettings.Default.messageThreadAutoPopUp
        ThreadAutoPopUpCheckBox.Enabled = ThreadLayoutRadioButton.Checked
        AnsrvrGroupAutoPopUpCheckBox.Checked = My.MySettings.Default.ansrvrGroupAutoPopUp
        AnsrvrEnabledCheckBox.Checked = My.MySettings.Default.ansrvrEnabled
        AnsrvrGroupAutoPopUpCheckBox.Enabled = AnsrvrEnabledCheckBox.Checked
        Me.CheckBox17.Checked = My.MySettings.Default.checkForUpdatesAtStartup
        Me.CheckBox20.Checked = My.MySettings.Default.debugOn
        TextBox22.Text = My.MySettings.Default.toCallOverride
        CheckBox23.Checked = My.MySettings.Default.toCallOverrideEnabled
        MicEEmergencyAlertCheckBox.Checked = My.MySettings.Default.alertOnMicEEmergency
        LoadFolderChoices()

        ' The two weather panels are added in code, not in the designer. Checking Parent makes
        ' sure each is added to the General tab only once. The local panel starts one comment-box
        ' height to the right of the comment box and one box height from the top, then fills the
        ' rest of the tab. For example, with the box's right edge at 300 and a height of 20, it
        ' starts at 320,20 and is (tab width - 320) wide.
        If _localWeatherPanel.Parent Is Nothing Then
            Dim notesLeft As Integer = CommentTextbox.Right + CommentTextbox.Height
            Dim notesTop As Integer = CommentTextbox.Height
            _localWeatherPanel.SetBounds(
                notesLeft, notesTop,
                TabPage1.ClientSize.Width - notesLeft,
                TabPage1.ClientSize.Height - notesTop)
            _localWeatherPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            TabPage1.Controls.Add(_localWeatherPanel)
        End If
        _localWeatherPanel.LoadSettings()
        ' The transmit panel sits 8 pixels left of Label1, but never past 0. Its top is below
        ' TextBox6 by half the comment box height, using integer division. Its width ends 4 pixels
        ' before the local panel, so the local panel must be placed first. BuildWeatherSendContext
        ' supplies what the panel needs when sending.
        If _weatherTransmitPanel.Parent Is Nothing Then
            Dim transmitLeft As Integer = Math.Max(0, Label1.Left - 8)
            Dim transmitTop As Integer = TextBox6.Bottom + CommentTextbox.Height \ 2
            _weatherTransmitPanel.SetBounds(
                transmitLeft, transmitTop,
                _localWeatherPanel.Left - transmitLeft - 4,
                TabPage1.ClientSize.Height - transmitTop)
            _weatherTransmitPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
            _weatherTransmitPanel.ContextProvider = AddressOf BuildWeatherSendContext
            TabPage1.Controls.Add(_weatherTransmitPanel)
        End If
        _weatherTransmitPanel.LoadSettings()

        AdsbPanel.LoadSettings()

        IssPanel.LoadSettings()

        LoadMapAppearance()
        ' Opacities are stored as fractions and shown as percent text, which must exactly match a
        ' list item. For example, 0.5 gives "50%" and 0.35 gives "35%".
        ComboBox21.SelectedItem = (My.MySettings.Default.wxNexRadOpacity * 100).ToString("0") + "%"
        ComboBox22.SelectedItem = My.MySettings.Default.wxNexRadProduct
        ' Any stored source other than "NWS" selects RadioButton9.
        If My.MySettings.Default.wxNexRadSource = "NWS" Then
            RadioButton10.Checked = True
        Else
            RadioButton9.Checked = True
        End If
        ' A stored mode other than these three values leaves all three buttons unchecked.
        Select Case My.MySettings.Default.wxNexRadMode
            Case "CLOSEST"
                RadioButton13.Checked = True
            Case "SINGLE"
                RadioButton11.Checked = True
            Case "CONUS"
                RadioButton12.Checked = True
        End Select
        Dim savedRadarSite As String = My.MySettings.Default.wxNexRadSite
        ' Sites are listed by name. siteIdx follows the position of the item just added, so a
        ' match on the saved ICAO code selects it. The comparison ignores case, so "kabc" matches
        ' "KABC". If nothing matches, no site is selected.
        Dim sortedRadarSites As RadarSiteInfo() = RadarSites.AllSites _
            .OrderBy(Function(s) s.Name) _
            .ToArray()

        Dim siteIdx As Integer = 0
        For Each site As RadarSiteInfo In sortedRadarSites
            ComboBox23.Items.Add(site)
            If TypeOf ComboBox23.Items(siteIdx) Is RadarSiteInfo AndAlso
               String.Equals(site.Icao, savedRadarSite, StringComparison.OrdinalIgnoreCase) Then
                ComboBox23.SelectedIndex = siteIdx
            End If
            siteIdx += 1
        Next
        CheckBox24.Checked = My.MySettings.Default.wxNexRadShowLegend
        ComboBox14.SelectedItem = My.MySettings.Default.wxAnimationFrames.ToString()
        ' A TrackBar throws when assigned a value outside its Minimum to Maximum range, so the
        ' saved interval must lie within the designer's limits.
        TrackBarAnimInterval.Value = My.MySettings.Default.wxAnimationInterval
        Label126.Text = My.MySettings.Default.wxAnimationInterval.ToString() & " ms"

        NexRadAtStartupCheckBox.Checked = My.MySettings.Default.wxNexRadStartAtStartup

        ComboBox25.SelectedItem = (My.MySettings.Default.wxWarningOutlineOpacity * 100).ToString("0") + "%"
        ComboBox26.SelectedItem = My.MySettings.Default.wxWarningOutlineWidth.ToString()
        ComboBox27.SelectedItem = (My.MySettings.Default.wxWarningFillInOpacity * 100).ToString("0") + "%"

        CheckBox32.Checked = My.MySettings.Default.wxWarningShowWarnings
        CheckBox27.Checked = My.MySettings.Default.wxWarningShowWatches
        CheckBox28.Checked = My.MySettings.Default.wxWarningShowAdvisories
        CheckBox29.Checked = My.MySettings.Default.wxWarningShowRedFlag
        CheckBox30.Checked = My.MySettings.Default.wxWarningShowOther
        CheckBox26.Checked = My.MySettings.Default.wxWarningAlertInsideWarning
        CheckBox25.Checked = My.MySettings.Default.wxWarningShowLabels
        CheckBox39.Checked = My.MySettings.Default.wxWarningsShowList
        WeatherAlertsAtStartupCheckBox.Checked = My.MySettings.Default.wxWarningsStartAtStartup

        ComboBox30.SelectedItem = (My.MySettings.Default.fireOutlineOpacity * 100).ToString("0") + "%"
        ComboBox29.SelectedItem = My.MySettings.Default.fireOutlineWidth.ToString()
        ComboBox28.SelectedItem = (My.MySettings.Default.fireFillInOpacity * 100).ToString("0") + "%"

        CheckBox33.Checked = My.MySettings.Default.fireShowWildfires
        CheckBox34.Checked = My.MySettings.Default.fireShowPrescribed
        CheckBox35.Checked = My.MySettings.Default.fireShowLabels
        CheckBox36.Checked = My.MySettings.Default.fireShowActiveFiresOnly
        WildfireAtStartupCheckBox.Checked = My.MySettings.Default.fireStartAtStartup
        ' Raised last, so handlers can tell user changes from the values being loaded above.
        _optionsLoaded = True
    End Sub

#End Region

#Region "Options Save"

    ''' <summary>
    ''' Writes every page back to the settings, the inverse of Options_Load. The pages have been
    ''' checked by then, so the number fields parse. Values are converted back to the stored units
    ''' with the same Main._metric the dialog was loaded with. My.Settings.Save is left to the caller.
    ''' </summary>
    Private Sub SaveOptions()
        'General Tab
        ' The box shows zeros as Ø, so they are turned back into zeros.
        My.MySettings.Default.aprsMyCallsign = CallsignTextbox.Text.Trim().Replace("Ø", "0").ToUpperInvariant()
        My.MySettings.Default.aprsMyPositionText = CommentTextbox.Text
        My.MySettings.Default.aprsMySymbol = symbolTable & symbolID
        My.MySettings.Default.alertOnMicEEmergency = MicEEmergencyAlertCheckBox.Checked
        TncSettings.AprsIsBeaconEnabled = AprsIsBeaconPanel.IsBeaconChecked
        Dim intervalSeconds, distanceMiles, headingChangeDegrees As Integer
        If AprsIsBeaconPanel.TryGetValues(intervalSeconds, distanceMiles, headingChangeDegrees) Then
            TncSettings.AprsIsBeaconIntervalSeconds = intervalSeconds
            TncSettings.AprsIsBeaconDistanceMiles = distanceMiles
            TncSettings.AprsIsBeaconHeadingChangeDegrees = headingChangeDegrees
        End If
        TncSettings.AprsIsBeaconIncludesAltitude = AprsIsBeaconPanel.IncludesAltitude
        TncSettings.AprsIsBeaconIncludesCourseSpeed = AprsIsBeaconPanel.IncludesCourseSpeed
        TncSettings.AprsIsSendObjects = AprsIsBeaconPanel.IsSendObjectsChecked
        _localWeatherPanel.SaveSettings()
        _weatherTransmitPanel.SaveSettings()

        'GPS Tab
        ' Passthrough is on when a usable TNC is the source; its number is kept otherwise.
        Dim gpsTncNumber As Integer = GetSelectedGpsSourceTncNumber()
        My.MySettings.Default.gpsPassthrough = gpsTncNumber > 0
        If gpsTncNumber > 0 Then My.MySettings.Default.gpsPassthroughTncNumber = gpsTncNumber
        If ComboBox9.SelectedItem IsNot Nothing Then My.MySettings.Default.gpsBaudrate = CInt(ComboBox9.SelectedItem)
        Dim gpsPort As String = GetPortNameFromEntry(ComboBox12.SelectedItem)
        If gpsPort <> "" Then My.MySettings.Default.gpsComport = gpsPort
        If ComboBox20.SelectedItem IsNot Nothing Then My.MySettings.Default.gpsFlowControl = ComboBox20.SelectedItem.ToString()
        My.MySettings.Default.gpsConnectAtStartup = GPSAutoStartCheckbox.Checked
        My.MySettings.Default.mapDefaultPositionLatitude = ReadNumber(LatD)
        My.MySettings.Default.mapDefaultPositionLongitude = ReadNumber(LonD)
        ' Altitude is stored in feet; in metric mode the box holds metres.
        My.MySettings.Default.mapDefaultPositionAltitude = If(Main._metric, ReadNumber(Altitude) / convertFeetToMeters(1), ReadNumber(Altitude))
        If ComboBox16.SelectedIndex >= 0 Then My.MySettings.Default.gpsDisplayFormat = ComboBox16.SelectedIndex

        'TNC settings
        Tnc1SettingsPanel.SaveSettings()
        Tnc2SettingsPanel.SaveSettings()

        'Map Tab
        ' Mouse-over (0) or always (2); a stored 1 or 3 stays while "always" is kept.
        If RadioButton3.Checked Then
            My.MySettings.Default.mapToolTipMode = 0
        ElseIf RadioButton4.Checked AndAlso My.MySettings.Default.mapToolTipMode = 0 Then
            My.MySettings.Default.mapToolTipMode = 2
        End If
        My.MySettings.Default.mapIconSizeInPixels = CInt(ReadNumber(TextBox12))
        If MapProviderComboBox.SelectedItem IsNot Nothing Then My.MySettings.Default.mapProvider = MapProviderComboBox.SelectedItem.ToString()
        My.MySettings.Default.trackAllStations = CheckBox18.Checked
        My.MySettings.Default.importReloadAtStart = ImportReloadCheckBox.Checked
        My.MySettings.Default.mapGPXTrackColor = Button2.BackColor
        My.MySettings.Default.mapTooltipFontColor = Button4.BackColor
        If ComboBox31.SelectedItem IsNot Nothing Then My.MySettings.Default.mapTooltipFontSize = CSng(ComboBox31.SelectedItem)
        My.MySettings.Default.mapTooltipBackgroundColor = Button7.BackColor
        My.MySettings.Default.mapTooltipBorderColor = Button9.BackColor
        My.MySettings.Default.mapTooltipOpacity = CInt(ReadNumber(TextBox23))
        My.MySettings.Default.mapGPXTrackOpacity = CInt(ReadNumber(TextBox5))
        My.MySettings.Default.mapFillInOpacity = CInt(ReadNumber(TextBox24)).ToString()
        My.MySettings.Default.mapShowMyPosition = myPositionCheckBox.Checked
        My.MySettings.Default.mapGPXTrackWidth = CInt(ReadNumber(TextBox7))
        My.MySettings.Default.mapCenterOnReports = CheckBox4.Checked
        My.MySettings.Default.mapCenterOnMyPosition = CheckBox14.Checked
        My.MySettings.Default.mapDoubleClickZooms = CheckBox5.Checked
        My.MySettings.Default.mapTrackOpacity = CInt(ReadNumber(TextBox9))
        My.MySettings.Default.mapTrackWidth = CInt(ReadNumber(TextBox8))
        If ComboBox10.SelectedItem IsNot Nothing Then My.MySettings.Default.mapTrackPointsMax = CInt(ComboBox10.SelectedItem)
        My.MySettings.Default.mapShowCrosshair = CheckBox11.Checked
        My.MySettings.Default.mapShiftRequiredForClickOnMap = CheckBox13.Checked
        My.MySettings.Default.mapOnlyShowDirectStations = CheckBox21.Checked
        My.MySettings.Default.mapStadiaMapsAPIKey = StadiaAPIKeyTextbox.Text.Trim()
        My.MySettings.Default.mapOpenAipApiKey = OpenAipAPIKeyTextbox.Text.Trim()
        My.MySettings.Default.mapCartoApiKey = CartoAPIKeyTextBox.Text.Trim()
        SaveMapAppearance()
        SaveFolderChoices()

        'APRS Internet Server
        My.MySettings.Default.aprsISdefaultServer = ComboBox19.Text.Trim()
        My.MySettings.Default.aprsISiGatePassword = TextBox10.Text.Trim()
        ' Range is stored in miles; in metric mode the box holds kilometres.
        Dim range As Double = ReadNumber(TextBox15)
        My.MySettings.Default.aprsISrange = CInt(If(Main._metric, convertKilometersToMiles(range), range))
        My.MySettings.Default.aprsISUDPport = TextBox14.Text.Trim()
        My.MySettings.Default.dupeCheckInSeconds = CLng(ReadNumber(TextBox20))
        My.MySettings.Default.aprsIScustomFilter = TextBox13.Text.Trim()
        My.MySettings.Default.aprsISuseCustomFilter = RadioButton7.Checked
        My.MySettings.Default.aprsISconnectAtStartup = APRSISAutoStartCheckbox.Checked

        'iGate Tab
        My.MySettings.Default.aprsISTxIGateHeardWindowMinutes = CInt(ReadNumber(TxIGateHeardWindowTextBox))
        My.MySettings.Default.aprsISTxIGateCourtesyPosCount = CInt(ReadNumber(TxIGateCourtesyPosTextBox))
        IGateTncGrid.SaveSettings()

        'Message Tab
        My.MySettings.Default.messageAutoAnswerEnabled = CheckBox31.Checked
        If ComboBox17.SelectedItem IsNot Nothing Then My.MySettings.Default.messageAutoAnswer = ComboBox17.SelectedItem.ToString()
        My.MySettings.Default.messageAutoAnswerMessage = TextBox18.Text
        My.MySettings.Default.keepTopMostWindows = CheckBox15.Checked
        My.MySettings.Default.aprsCleanupEnabled = CheckBox3.Checked
        My.MySettings.Default.aprsCleanupInMinutes = CInt(ReadNumber(TextBox17))

        'Other Tab
        My.MySettings.Default.expandTreenodeOnStationClick = CheckBox9.Checked
        My.MySettings.Default.useMetricOverride = CheckBox16.Checked
        My.MySettings.Default.messagingWindowLayout = If(ThreadLayoutRadioButton.Checked, Main.MessagingLayoutThread, Main.MessagingLayoutSingle)
        My.MySettings.Default.messageThreadAutoPopUp = ThreadAutoPopUpCheckBox.Checked
        My.MySettings.Default.ansrvrGroupAutoPopUp = AnsrvrGroupAutoPopUpCheckBox.Checked
        My.MySettings.Default.ansrvrEnabled = AnsrvrEnabledCheckBox.Checked
        My.MySettings.Default.checkForUpdatesAtStartup = CheckBox17.Checked
        My.MySettings.Default.debugOn = CheckBox20.Checked
        My.MySettings.Default.toCallOverride = TextBox22.Text.Trim()
        My.MySettings.Default.toCallOverrideEnabled = CheckBox23.Checked

        AdsbPanel.SaveSettings()
        IssPanel.SaveSettings()

        'Weather Tab
        My.MySettings.Default.wxNexRadOpacity = ReadPercent(ComboBox21, My.MySettings.Default.wxNexRadOpacity)
        If ComboBox22.SelectedItem IsNot Nothing Then My.MySettings.Default.wxNexRadProduct = ComboBox22.SelectedItem.ToString()
        ' Any source other than "NWS" is read as Iowa Mesonet.
        My.MySettings.Default.wxNexRadSource = If(RadioButton10.Checked, "NWS", "Iowa_Mesonet")
        If RadioButton13.Checked Then
            My.MySettings.Default.wxNexRadMode = "CLOSEST"
        ElseIf RadioButton11.Checked Then
            My.MySettings.Default.wxNexRadMode = "SINGLE"
        ElseIf RadioButton12.Checked Then
            My.MySettings.Default.wxNexRadMode = "CONUS"
        End If
        Dim radarSite As RadarSiteInfo = TryCast(ComboBox23.SelectedItem, RadarSiteInfo)
        If radarSite IsNot Nothing Then My.MySettings.Default.wxNexRadSite = radarSite.Icao
        My.MySettings.Default.wxNexRadShowLegend = CheckBox24.Checked
        If ComboBox14.SelectedItem IsNot Nothing Then My.MySettings.Default.wxAnimationFrames = CInt(ComboBox14.SelectedItem)
        My.MySettings.Default.wxAnimationInterval = TrackBarAnimInterval.Value
        My.MySettings.Default.wxNexRadStartAtStartup = NexRadAtStartupCheckBox.Checked

        My.MySettings.Default.wxWarningOutlineOpacity = ReadPercent(ComboBox25, My.MySettings.Default.wxWarningOutlineOpacity)
        If ComboBox26.SelectedItem IsNot Nothing Then My.MySettings.Default.wxWarningOutlineWidth = CSng(ComboBox26.SelectedItem)
        My.MySettings.Default.wxWarningFillInOpacity = ReadPercent(ComboBox27, My.MySettings.Default.wxWarningFillInOpacity)
        My.MySettings.Default.wxWarningShowWarnings = CheckBox32.Checked
        My.MySettings.Default.wxWarningShowWatches = CheckBox27.Checked
        My.MySettings.Default.wxWarningShowAdvisories = CheckBox28.Checked
        My.MySettings.Default.wxWarningShowRedFlag = CheckBox29.Checked
        My.MySettings.Default.wxWarningShowOther = CheckBox30.Checked
        My.MySettings.Default.wxWarningAlertInsideWarning = CheckBox26.Checked
        ' This setting is a String; it holds "True" or "False".
        My.MySettings.Default.wxWarningShowLabels = CheckBox25.Checked.ToString()
        My.MySettings.Default.wxWarningsShowList = CheckBox39.Checked
        My.MySettings.Default.wxWarningsStartAtStartup = WeatherAlertsAtStartupCheckBox.Checked

        My.MySettings.Default.fireOutlineOpacity = ReadPercent(ComboBox30, My.MySettings.Default.fireOutlineOpacity)
        If ComboBox29.SelectedItem IsNot Nothing Then My.MySettings.Default.fireOutlineWidth = CSng(ComboBox29.SelectedItem)
        My.MySettings.Default.fireFillInOpacity = ReadPercent(ComboBox28, My.MySettings.Default.fireFillInOpacity)
        My.MySettings.Default.fireShowWildfires = CheckBox33.Checked
        My.MySettings.Default.fireShowPrescribed = CheckBox34.Checked
        My.MySettings.Default.fireShowLabels = CheckBox35.Checked
        My.MySettings.Default.fireShowActiveFiresOnly = CheckBox36.Checked
        My.MySettings.Default.fireStartAtStartup = WildfireAtStartupCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Reads a number field the way ValidateNumberField accepts it, in the user's own format.
    ''' </summary>
    Private Shared Function ReadNumber(field As TextBox) As Double
        Return Double.Parse(field.Text.Trim(), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Turns an opacity item such as "35%" back into the fraction 0.35. With nothing chosen,
    ''' for example when the stored value matched no item, the stored fraction is kept.
    ''' </summary>
    Private Shared Function ReadPercent(box As ComboBox, storedFraction As Double) As Double
        If box.SelectedItem Is Nothing Then Return storedFraction
        Return CInt(box.SelectedItem.ToString().TrimEnd("%"c)) / 100.0
    End Function

#End Region

    ''' <summary>
    ''' Pushes each TNC's live state into the iGate grid, numbering TNCs 1 and 2 by array position.
    ''' A TNC is marked able to transmit unless its type is receive-only. The grid also receives the
    ''' TNC's name.
    ''' </summary>
    Private Sub UpdateIGateGrid()
        If Not _isTncSettingsLoaded Then Return
        Dim panels As TncSettingsPanel() = {Tnc1SettingsPanel, Tnc2SettingsPanel}
        For tncNumber = 1 To panels.Length
            Dim panel As TncSettingsPanel = panels(tncNumber - 1)
            IGateTncGrid.SetTncState(tncNumber, panel.IsTncActive,
                Not panel.IsReceiveOnlyType, panel.NameText)
        Next
    End Sub

    ''' <summary>
    ''' Asks for confirmation, resets every saved setting and closes with DialogResult.Abort, which
    ''' lets the caller tell a reset apart from OK or Cancel.
    ''' </summary>
    Private Sub OptionsResetButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OptionsResetButton.Click
        If MsgBox("Are you sure? This will reset your entire configuration back to the default when you first installed PinPoint APRS. You will have to reconfigure PinPoint APRS from scratch.", MsgBoxStyle.OkCancel, "Factory Reset") = MsgBoxResult.Ok Then
            'Take all settings down to factory defaults, including the initial settings the first time PinPoint APRS was run
            My.MySettings.Default.firstTimeRun = True
            My.MySettings.Default.Reset()
            MsgBox("All settings have been reset to their default values. PinPoint APRS will now end. Please restart and configure PinPoint APRS.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Restart PinPoint")
            Me.DialogResult = DialogResult.Abort
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' All three source buttons share this handler, so any change of choice greys or enables the
    ''' serial fields.
    ''' </summary>
    Private Sub GpsSource_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles GpsPortSourceRadioButton.CheckedChanged, GpsTnc1SourceRadioButton.CheckedChanged, GpsTnc2SourceRadioButton.CheckedChanged
        UpdateGpsFieldsForSource()
    End Sub

    ''' <summary>
    ''' A TNC counts as the GPS source only when its button is both checked and enabled; TNC 2 also
    ''' needs its panel to be active. Everything else returns 0, meaning the serial port. For
    ''' example, TNC 1 checked but disabled because it uses KISS returns 0.
    ''' </summary>
    Private Function GetSelectedGpsSourceTncNumber() As Integer
        If GpsTnc1SourceRadioButton.Checked AndAlso GpsTnc1SourceRadioButton.Enabled Then Return 1
        If GpsTnc2SourceRadioButton.Checked AndAlso
            GpsTnc2SourceRadioButton.Enabled AndAlso Tnc2SettingsPanel.IsTncActive Then Return 2
        Return 0
    End Function

    ''' <summary>
    ''' Relabels and enables the TNC GPS choices from the panels' current state. With TNC 2
    ''' inactive, TNC 1 is labelled just "TNC" plus any name, such as "TNC (Mobile)"; with both
    ''' active, each uses its own TncLabel. A TNC set to KISS cannot be chosen as the GPS source.
    ''' Any exception is logged instead of being raised.
    ''' </summary>
    Private Sub UpdateGpsSourceChoices()
        If Not _isTncSettingsLoaded Then Return
        Try
            Dim tnc2Active As Boolean = Tnc2SettingsPanel.IsTncActive
            Dim tnc1LabelBase As String = If(tnc2Active, Tnc1SettingsPanel.TncLabel, "TNC")
            GpsTnc1SourceRadioButton.Text = tnc1LabelBase &
                If(Tnc1SettingsPanel.NameText <> String.Empty,
                " (" & Tnc1SettingsPanel.NameText & ")", String.Empty)
            GpsTnc2SourceRadioButton.Text = Tnc2SettingsPanel.TncLabel &
                If(Tnc2SettingsPanel.NameText <> String.Empty,
                " (" & Tnc2SettingsPanel.NameText & ")", String.Empty)
            GpsTnc1SourceRadioButton.Enabled = Not Tnc1SettingsPanel.IsKissSelected
            GpsTnc2SourceRadioButton.Visible = tnc2Active
            GpsTnc2SourceRadioButton.Enabled = tnc2Active AndAlso Not Tnc2SettingsPanel.IsKissSelected
            ' If the checked choice is no longer usable, the serial port is checked instead, so
            ' some source is always selected.
            If GetSelectedGpsSourceTncNumber() = 0 Then GpsPortSourceRadioButton.Checked = True
            UpdateGpsFieldsForSource()
        Catch ex As Exception
            Log("Options.UpdateGpsSourceChoices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When a TNC supplies GPS, the serial port, baud, flow control and auto-connect controls are
    ''' greyed out. The port box also stays disabled when there are no ports.
    ''' </summary>
    Private Sub UpdateGpsFieldsForSource()
        Dim tncGps As Boolean = GetSelectedGpsSourceTncNumber() > 0
        ComboBox9.Enabled = Not tncGps
        ComboBox12.Enabled = Not tncGps AndAlso ComboBox12.Items.Count > 0
        ComboBox20.Enabled = Not tncGps
        GPSAutoStartCheckbox.Enabled = Not tncGps
    End Sub

    ''' <summary>
    ''' A type or beacon change on either panel refreshes both the GPS source choices and the iGate
    ''' grid, since both depend on every TNC's state.
    ''' </summary>
    Private Sub TncPanel_SettingsChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tnc1SettingsPanel.TncTypeChanged, Tnc1SettingsPanel.BeaconSettingsChanged, Tnc2SettingsPanel.TncTypeChanged, Tnc2SettingsPanel.BeaconSettingsChanged
        UpdateGpsSourceChoices()
        UpdateIGateGrid()
    End Sub

    ''' <summary>
    ''' Applies the chosen provider at once. The key warnings appear only after loading has finished
    ''' and only while the matching key box is blank, so opening the dialog with a saved provider
    ''' shows no prompt.
    ''' </summary>
    Private Sub MapProviderComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MapProviderComboBox.SelectedIndexChanged
        If MapProviderComboBox.SelectedItem Is Nothing Then Return
        Dim providerName As String = MapProviderComboBox.SelectedItem.ToString()
        SetMapProvider(providerName)
        If _optionsLoaded AndAlso StamenProviders.Contains(providerName) AndAlso
           String.IsNullOrWhiteSpace(StadiaAPIKeyTextbox.Text) Then
            ShowStadiaKeyWarning()
        End If

        If _optionsLoaded AndAlso providerName = "OpenAIP" AndAlso
           String.IsNullOrWhiteSpace(OpenAipAPIKeyTextbox.Text) Then
            MessageBox.Show("An OpenAIP API key is required to use OpenAIP tiles." & vbCrLf & vbCrLf & _
                "Sign up at: https://www.openaip.net", _
                "OpenAIP API Key Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    ''' <summary>
    ''' A hidden provider name is replaced by "OpenStreetMap" and saved straight away, even if the
    ''' dialog is cancelled later. The name is then looked up in the full provider list and set on
    ''' both the combo box and the main map. A name not found in the list changes nothing.
    ''' </summary>
    Public Sub SetMapProvider(ByVal mapProviderName As String)
        Dim validMapProviderNames As String = mapProviderName
        If HiddenProviders.Contains(mapProviderName) Then
            validMapProviderNames = "OpenStreetMap"
            My.MySettings.Default.mapProvider = validMapProviderNames
            My.MySettings.Default.Save()
        End If
        Try
            For Each m In GMapProviders.List
                If m.Name = validMapProviderNames Then
                    MapProviderComboBox.SelectedItem = m
                    Main.MapControl1.MapProvider = m
                End If
            Next
        Catch ex As Exception ' SO many draw errors in GMap.net, hard to track down, but this seems to address the issue.

        End Try
    End Sub
    ''' <summary>
    ''' Opens the picker already set to the GPX track colour. Only OK stores the new colour on
    ''' Button2; Cancel leaves it unchanged.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        ColorDialog1.Color = Button2.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then
            Button2.BackColor = ColorDialog1.Color
        End If

    End Sub

End Class
