''' <summary>
''' The ADS-B settings tab. The choice of source, the update frequency and the colors of the
''' incident area circles are in the left column. The filters (squawk codes, callsign prefixes,
''' aircraft types, operators and a region with ready-made starting points) and the limits are
''' in the right column.
''' </summary>
Public Class AdsbSettingsPanel
	Inherits UserControl

	''' <summary>
	''' Every control is placed at fixed pixel positions; this size applies only until Dock =
	''' Fill in the constructor lets the parent decide the panel's size.
	''' </summary>
	Private Const PanelWidth As Integer = 1243
	Private Const PanelHeight As Integer = 570
	''' <summary>
	''' ColumnGap is also used as the Y position (24) of the first source radio button, so
	''' changing the gap moves that button too.
	''' </summary>
	Private Const ColumnGap As Integer = 24
	''' <summary>
	''' LeftColumnX is also used as the 20-pixel height of the test result label and the
	''' examples label, so changing it resizes those labels as well.
	''' </summary>
	Private Const LeftColumnX As Integer = 20
	Private Const ColumnWidth As Integer = 590
	''' <summary>
	''' The legend checkbox also uses this X value. The startup checkbox alone uses the fixed Y
	''' of 528, near the bottom of the 570-pixel panel.
	''' </summary>
	Private Const StartupCheckBoxX As Integer = 33
	Private Const StartupCheckBoxY As Integer = 528
	Private Const WideNumericWidth As Integer = 105
	''' <summary>
	''' The value equals LeftColumnX + ColumnWidth + ColumnGap: 20 + 590 + 24 = 634.
	''' </summary>
	Private Const RightColumnX As Integer = 634

	''' <summary>
	''' The three source radio buttons sit in the same group box, so checking one unchecks the
	''' others. LoadSettings checks exactly one, and SaveSettings writes each button's state to
	''' its own setting.
	''' </summary>
	Private ReadOnly _adsbLolRadio As New RadioButton()
	Private ReadOnly _adsbFiRadio As New RadioButton()
	Private ReadOnly _localRadio As New RadioButton()
	Private ReadOnly _localUrlTextBox As New TextBox()
	Private ReadOnly _use978CheckBox As New CheckBox()
	Private ReadOnly _testButton As New Button()
	Private ReadOnly _testResultLabel As New Label()
	''' <summary>
	''' Only one of the two refresh boxes is enabled at a time, depending on the source chosen;
	''' both values are always saved.
	''' </summary>
	Private ReadOnly _onlineRefreshUpDown As New NumericUpDown()
	Private ReadOnly _localRefreshUpDown As New NumericUpDown()
	''' <summary>
	''' This checkbox turns on all four include boxes (squawk, callsign, type, operator), not
	''' just the squawk box.
	''' </summary>
	Private ReadOnly _squawkCheckBox As New CheckBox()
	Private ReadOnly _squawkTextBox As New TextBox()
	Private ReadOnly _hideGroundCheckBox As New CheckBox()
	Private ReadOnly _altitudeCheckBox As New CheckBox()
	Private ReadOnly _altitudeUpDown As New NumericUpDown()
	Private ReadOnly _speedCheckBox As New CheckBox()
	Private ReadOnly _speedUpDown As New NumericUpDown()
	Private ReadOnly _maxAircraftUpDown As New NumericUpDown()
	Private ReadOnly _startAtStartupCheckBox As New CheckBox()
	Private ReadOnly _regionComboBox As New ComboBox()
	Private ReadOnly _presetComboBox As New ComboBox()
	Private ReadOnly _loadPresetButton As New Button()
	Private ReadOnly _includeCallsignsTextBox As New TextBox()
	Private ReadOnly _includeTypesTextBox As New TextBox()
	Private ReadOnly _includeOperatorsTextBox As New TextBox()
	Private ReadOnly _areasButton As New Button()
	Private ReadOnly _aprsSettingsButton As New Button()
	Private ReadOnly _emergencyAlertCheckBox As New CheckBox()
	Private ReadOnly _showLegendCheckBox As New CheckBox()
	''' <summary>
	''' The swatch buttons hold the chosen colors in their BackColor; no other field stores
	''' them.
	''' </summary>
	Private ReadOnly _lineColorSwatch As New Button()
	Private ReadOnly _lineOpacityTextBox As New TextBox()
	Private ReadOnly _fillColorSwatch As New Button()
	Private ReadOnly _fillOpacityTextBox As New TextBox()

	''' <summary>
	''' The index of each pack matches the index of its label in _regionComboBox. LoadRegions
	''' replaces the list, and GetSelectedPack relies on that alignment.
	''' </summary>
	Private _packs As New List(Of AdsbRegionPack)
	''' <summary>
	''' This flag is set in OnTestClick and cleared in ShowTestResult, both on the UI thread.
	''' While it is set, the Test button stays disabled.
	''' </summary>
	Private _isTestRunning As Boolean

	Public Sub New()
		Size = New Size(PanelWidth, PanelHeight)
		Dock = DockStyle.Fill
		BuildLayout()
		' No radio button is checked yet at this point, so both refresh boxes, the receiver
		' controls and the filter boxes start disabled until LoadSettings sets the real state.
		UpdateEnabledStates()
	End Sub

	Private Sub BuildLayout()
		' y runs down the left column, and each group adds its height plus a 12-pixel gap. The
		' source group sits at 14, the refresh group at 14 + 196 + 12 = 222, and the color
		' group at 222 + 96 + 12 = 330.
		Dim y As Integer = 14

		' Data source: one of the free services or the own receiver.
		Dim sourceGroup As GroupBox = AddGroup("Where the aircraft information comes from",
			LeftColumnX, y, ColumnWidth, 196)

		_adsbLolRadio.Text = "adsb.lol (free service, no sign-up)"
		_adsbFiRadio.Text = "adsb.fi (free service, no sign-up; also shows operator)"
		_localRadio.Text = "My own receiver (FlightAware PiAware) on my network"
		' Putting the radio buttons inside sourceGroup keeps them apart from the panel's other
		' controls, so they form one group where only one button can be checked.
		PlaceRadioButton(sourceGroup, _adsbLolRadio, 14, ColumnGap)
		PlaceRadioButton(sourceGroup, _adsbFiRadio, 14, 50)
		PlaceRadioButton(sourceGroup, _localRadio, 14, 76)

		sourceGroup.Controls.Add(New Label() With {
			.Text = "Receiver address",
			.AutoSize = True,
			.Location = New Point(38, 112)
			})
		_localUrlTextBox.Location = New Point(175, 108)
		_localUrlTextBox.Width = 280
		sourceGroup.Controls.Add(_localUrlTextBox)
		_testButton.Text = "Test"
		_testButton.Location = New Point(465, 107)
		_testButton.Size = New Size(80, 30)
		AddHandler _testButton.Click, AddressOf OnTestClick
		sourceGroup.Controls.Add(_testButton)

		_use978CheckBox.Text = "Also read the 978 MHz (UAT) feed, if my receiver has one"
		PlaceCheckBox(sourceGroup, _use978CheckBox, 38, 140)

		_testResultLabel.AutoSize = False
		_testResultLabel.Location = New Point(38, 166)
		' The width of 534 leaves the label inside the 590-wide group when it starts at x 38.
		_testResultLabel.Size = New Size(534, LeftColumnX)
		_testResultLabel.ForeColor = Color.DimGray
		sourceGroup.Controls.Add(_testResultLabel)

		' y becomes 14 + 196 + 12 = 222 here.
		y += sourceGroup.Height + 12

		' Update frequency.
		Dim refreshGroup As GroupBox = AddGroup("How often to update",
			LeftColumnX, y, ColumnWidth, 96)
		refreshGroup.Controls.Add(New Label() With {
			.Text = "Free services, every",
			.AutoSize = True,
			.Location = New Point(14, 30)
			})
		' These starting values are placeholders; LoadSettings overwrites them with the stored
		' values, clamped to 30–300.
		ConfigureNumeric(_onlineRefreshUpDown, 30, 300, 60)
		_onlineRefreshUpDown.Location = New Point(210, 26)
		refreshGroup.Controls.Add(_onlineRefreshUpDown)
		refreshGroup.Controls.Add(New Label() With {
			.Text = "seconds (be gentle)",
			.AutoSize = False,
			.Location = New Point(292, 24),
			.Size = New Size(286, 34)
			})

		refreshGroup.Controls.Add(New Label() With {
			.Text = "My own receiver, every",
			.AutoSize = True,
			.Location = New Point(14, 62)
			})
		ConfigureNumeric(_localRefreshUpDown, 1, 60, 2)
		_localRefreshUpDown.Location = New Point(210, 58)
		refreshGroup.Controls.Add(_localRefreshUpDown)
		refreshGroup.Controls.Add(New Label() With {
			.Text = "seconds",
			.AutoSize = True,
			.Location = New Point(292, 62)
			})

		y += refreshGroup.Height + 12

		' Colors of the incident area circles.
		Dim areasGroup As GroupBox = AddGroup("Incident area circle colors",
			LeftColumnX, y, ColumnWidth, 108)
		AddColorRow(areasGroup, "Dashed line", _lineColorSwatch, _lineOpacityTextBox, 24)
		AddColorRow(areasGroup, "Inside (fill)", _fillColorSwatch, _fillOpacityTextBox, 64)
		' y becomes 330 + 108 + 12 = 450, so the legend checkbox and the APRS button sit just
		' below the left column.
		y += areasGroup.Height + 12

		' Legend checkbox, below the left column.
		_showLegendCheckBox.Text = "Show legend"
		PlaceCheckBox(Me, _showLegendCheckBox, StartupCheckBoxX, y)

		' Opens the APRS settings for aircraft.
		_aprsSettingsButton.Text = "Send aircraft to APRS settings"
		' The button starts 6 pixels above y (at 444) so that its 32-pixel height lines up
		' with the checkbox beside it.
		_aprsSettingsButton.Location = New Point(280, y - 6)
		_aprsSettingsButton.Size = New Size(250, 32)
		AddHandler _aprsSettingsButton.Click, AddressOf OnAprsSettingsClick
		Controls.Add(_aprsSettingsButton)

		_startAtStartupCheckBox.Text = "Connect to ADS-B at PinPoint start"
		' This position is fixed and does not follow the y chain, so the checkbox stays at the
		' bottom even if the groups above change height.
		PlaceCheckBox(Me, _startAtStartupCheckBox, StartupCheckBoxX, StartupCheckBoxY)

		' Which aircraft to display.
		Dim rightY As Integer = 14
		Dim filterGroup As GroupBox = AddGroup("Which aircraft to show on the map",
			RightColumnX, rightY, ColumnWidth, 240)
		filterGroup.Controls.Add(New Label() With {
			.Text = "Region",
			.AutoSize = True,
			.Location = New Point(14, 30)
			})
		' DropDownList allows only listed items, which keeps SelectedIndex a valid index into
		' _packs or -1.
		_regionComboBox.DropDownStyle = ComboBoxStyle.DropDownList
		_regionComboBox.Location = New Point(74, 26)
		_regionComboBox.Width = 160
		' The handler also fires when LoadRegions sets SelectedIndex, not only when the user
		' picks a region.
		AddHandler _regionComboBox.SelectedIndexChanged, AddressOf OnRegionChanged
		filterGroup.Controls.Add(_regionComboBox)

		filterGroup.Controls.Add(New Label() With {
			.Text = "Starting point",
			.AutoSize = True,
			.Location = New Point(248, 30)
			})
		_presetComboBox.DropDownStyle = ComboBoxStyle.DropDownList
		_presetComboBox.Location = New Point(352, 26)
		_presetComboBox.Width = 150
		filterGroup.Controls.Add(_presetComboBox)
		_loadPresetButton.Text = "Load"
		_loadPresetButton.Location = New Point(510, 24)
		_loadPresetButton.Size = New Size(70, 30)
		AddHandler _loadPresetButton.Click, AddressOf OnLoadPresetClick
		filterGroup.Controls.Add(_loadPresetButton)

		_squawkCheckBox.Text = "Only show aircraft that match one of these:"
		PlaceCheckBox(filterGroup, _squawkCheckBox, 14, 64)

		' The rule rows are 30 pixels apart, from 94 to 184. The examples label at 214 follows
		' them, inside the 240-pixel group.
		AddRuleRow(filterGroup, "Squawk codes", _squawkTextBox, 94)
		AddRuleRow(filterGroup, "Callsign starts with", _includeCallsignsTextBox, 124)
		AddRuleRow(filterGroup, "Aircraft types", _includeTypesTextBox, 154)
		AddRuleRow(filterGroup, "Operator contains", _includeOperatorsTextBox, 184)

		filterGroup.Controls.Add(New Label() With {
			.Text = "Examples: 1255  |  TANKER  |  CL41, B212  |  CAL FIRE",
			.AutoSize = False,
			.Size = New Size(538, LeftColumnX),
			.ForeColor = Color.DimGray,
			.Location = New Point(38, 214)
			})

		' rightY becomes 14 + 240 + 10 = 264 for the Limits group.
		rightY += filterGroup.Height + 10

		' Limits.
		Dim limitsGroup As GroupBox = AddGroup("Limits",
			RightColumnX, rightY, ColumnWidth, 152)

		_hideGroundCheckBox.Text = "Hide aircraft that are on the ground"
		PlaceCheckBox(limitsGroup, _hideGroundCheckBox, 14, 24)

		_altitudeCheckBox.Text = "Hide aircraft flying higher than"
		PlaceCheckBox(limitsGroup, _altitudeCheckBox, 14, 54)
		' The altitude box allows 0 to 60,000 feet in steps of 500, starting at 12,000; the
		' arrows go 12,000 → 12,500.
		ConfigureNumeric(_altitudeUpDown, 0, 60000, 12000)
		_altitudeUpDown.Increment = 500D
		_altitudeUpDown.Width = WideNumericWidth
		_altitudeUpDown.Location = New Point(267, 52)
		limitsGroup.Controls.Add(_altitudeUpDown)
		limitsGroup.Controls.Add(New Label() With {
			.Text = "feet",
			.AutoSize = True,
			.Location = New Point(380, 56)
			})

		_speedCheckBox.Text = "Hide aircraft flying faster than"
		PlaceCheckBox(limitsGroup, _speedCheckBox, 14, 84)
		ConfigureNumeric(_speedUpDown, 0, 1000, 250)
		_speedUpDown.Increment = 10D
		_speedUpDown.Width = WideNumericWidth
		_speedUpDown.Location = New Point(267, 82)
		limitsGroup.Controls.Add(_speedUpDown)
		limitsGroup.Controls.Add(New Label() With {
			.Text = "knots",
			.AutoSize = True,
			.Location = New Point(380, 86)
			})

		limitsGroup.Controls.Add(New Label() With {
			.Text = "If more than",
			.AutoSize = True,
			.Location = New Point(14, 120)
			})
		ConfigureNumeric(_maxAircraftUpDown, 10, 500, 100)
		_maxAircraftUpDown.Location = New Point(106, 116)
		limitsGroup.Controls.Add(_maxAircraftUpDown)
		limitsGroup.Controls.Add(New Label() With {
			.Text = "aircraft match, ask to narrow filter.",
			.AutoSize = False,
			.Size = New Size(392, 20),
			.Location = New Point(186, 120)
			})

		' rightY becomes 264 + 152 + 12 = 428, where the emergency alert checkbox goes.
		rightY += limitsGroup.Height + 12

		_emergencyAlertCheckBox.Text = "Alert when an aircraft squawks 7500, 7600 or 7700"
		' The x value of 638 indents the checkbox 4 pixels from RightColumnX.
		PlaceCheckBox(Me, _emergencyAlertCheckBox, 638, rightY)
		' The Incident areas button goes 34 pixels lower, at 462.
		rightY += 34

		' Opens the incident areas dialog.
		_areasButton.Text = "Incident areas"
		_areasButton.Location = New Point(RightColumnX, rightY)
		_areasButton.Size = New Size(170, 32)
		AddHandler _areasButton.Click, AddressOf OnAreasClick
		Controls.Add(_areasButton)

		' The x value of 814 is 634 + 170 + 10, which puts the label just right of the
		' 170-wide Incident areas button.
		Controls.Add(New Label() With {
			.Text = "Track aircraft inside circles on the map (for example around a fire) instead of the whole map view.",
			.Location = New Point(814, rightY - 2),
			.Size = New Size(410, 40),
			.ForeColor = Color.DimGray
			})

		' rightY + 46 = 508 places this notice below the Incident areas button and its
		' 40-pixel label.
		Controls.Add(New Label() With {
			.Text = "Coverage is incomplete and can be delayed. Not for flight safety.",
			.Location = New Point(RightColumnX, rightY + 46),
			.Size = New Size(ColumnWidth, 40),
			.ForeColor = Color.DimGray
			})

		' The handlers are attached only after every control exists, because
		' UpdateEnabledStates touches all of them. Only the receiver radio button needs a
		' handler: checking either free service unchecks it, and switching between the two
		' free services changes nothing that UpdateEnabledStates computes.
		AddHandler _localRadio.CheckedChanged, AddressOf OnControlStateChanged
		AddHandler _squawkCheckBox.CheckedChanged, AddressOf OnControlStateChanged
		AddHandler _altitudeCheckBox.CheckedChanged, AddressOf OnControlStateChanged
		AddHandler _speedCheckBox.CheckedChanged, AddressOf OnControlStateChanged
	End Sub

	''' <summary>
	''' The label sits at x 38 and the box at 224 with a width of 354, so the box ends at 578,
	''' inside the 590-wide group.
	''' </summary>
	Private Shared Sub AddRuleRow(group As GroupBox, labelText As String,
		box As TextBox, y As Integer)
		group.Controls.Add(New Label() With {
			.Text = labelText,
			.AutoSize = False,
			.Size = New Size(180, 20),
			.Location = New Point(38, y + 4)
			})
		box.Location = New Point(224, y)
		box.Width = 354
		group.Controls.Add(box)
	End Sub

	''' <summary>
	''' Fills the list of ready-made starting points for the region chosen in the combo box.
	''' </summary>
	Private Sub OnRegionChanged(sender As Object, e As EventArgs)
		FillPresets()
	End Sub

	Private Sub FillPresets()
		' Clearing the items also resets the selection. The first preset is selected again
		' below, so the Load button always has something to load.
		_presetComboBox.Items.Clear()
		Dim pack As AdsbRegionPack = GetSelectedPack()
		If pack IsNot Nothing Then
			For Each preset As AdsbPreset In pack.Presets
				_presetComboBox.Items.Add(preset.Name)
			Next
		End If
		If _presetComboBox.Items.Count > 0 Then
			_presetComboBox.SelectedIndex = 0
		End If
		' When a region has no presets, or no pack is selected, both the preset list and the
		' Load button are disabled.
		_presetComboBox.Enabled = _presetComboBox.Items.Count > 0
		_loadPresetButton.Enabled = _presetComboBox.Items.Count > 0
	End Sub

	''' <summary>
	''' The region pack chosen in the combo box, or Nothing if none is selected.
	''' </summary>
	Private Function GetSelectedPack() As AdsbRegionPack
		Dim index As Integer = _regionComboBox.SelectedIndex
		' SelectedIndex is -1 when nothing is selected. The upper bound check also protects
		' against a mismatch between the combo items and _packs.
		If index < 0 OrElse index >= _packs.Count Then
			Return Nothing
		End If
		Return _packs(index)
	End Function

	Private Sub OnLoadPresetClick(sender As Object, e As EventArgs)
		Dim pack As AdsbRegionPack = GetSelectedPack()
		' SelectedItem is Nothing when the selected region has no presets.
		If pack Is Nothing OrElse _presetComboBox.SelectedItem Is Nothing Then
			Return
		End If
		' The preset is looked up by the name shown in the list. If none is found, the boxes
		' are left as they are.
		Dim preset As AdsbPreset = pack.FindPreset(CStr(_presetComboBox.SelectedItem))
		If preset Is Nothing Then
			Return
		End If
		' Only fills in the boxes; nothing is kept until the settings are saved.
		_squawkTextBox.Text = String.Join(", ", preset.Squawks)
		_includeCallsignsTextBox.Text = String.Join(", ", preset.CallsignPrefixes)
		_includeTypesTextBox.Text = String.Join(", ", preset.AircraftTypes)
		_includeOperatorsTextBox.Text = String.Join(", ", preset.Operators)
		' The filter checkbox turns on when the preset has at least one entry in any list and
		' off when all four lists are empty. Changing it fires OnControlStateChanged, which
		' enables or disables the four boxes.
		_squawkCheckBox.Checked = (preset.Squawks.Count + preset.CallsignPrefixes.Count + preset.AircraftTypes.Count + preset.Operators.Count) > 0
	End Sub

	''' <summary>
	''' Adds one row with a caption, a color swatch, a "Change" button and an opacity box in percent.
	''' </summary>
	Private Sub AddColorRow(group As GroupBox, caption As String,
		swatch As Button, opacityBox As TextBox, y As Integer)
		group.Controls.Add(New Label() With {
			.Text = caption,
			.AutoSize = True,
			.Location = New Point(14, y + 9)
			})
		' The swatch itself is clickable too. It has no Tag, so OnChangeColorClick uses the
		' swatch directly.
		swatch.Location = New Point(130, y)
		swatch.Size = New Size(50, 32)
		swatch.FlatStyle = FlatStyle.Flat
		' The swatch is left out of the tab order, so keyboard users reach the color dialog
		' through the Change button.
		swatch.TabStop = False
		AddHandler swatch.Click, AddressOf OnChangeColorClick
		group.Controls.Add(swatch)
		' The Change button carries its swatch in Tag, which lets one shared handler serve
		' both rows.
		Dim changeButton As New Button() With {
			.Text = "Change",
			.Location = New Point(190, y),
			.Size = New Size(90, 32),
			.Tag = swatch
			}
		AddHandler changeButton.Click, AddressOf OnChangeColorClick
		group.Controls.Add(changeButton)
		group.Controls.Add(New Label() With {
			.Text = "Opacity",
			.AutoSize = True,
			.Location = New Point(310, y + 9)
			})
		opacityBox.Location = New Point(375, y + 5)
		opacityBox.Width = 50
		' Three characters allow "100", but text such as "999" or "abc" still fits, so
		' TryParseOpacity does the real range check.
		opacityBox.MaxLength = 3
		opacityBox.TextAlign = HorizontalAlignment.Right
		group.Controls.Add(opacityBox)
		group.Controls.Add(New Label() With {
			.Text = "%",
			.AutoSize = True,
			.Location = New Point(430, y + 9)
			})
	End Sub

	Private Sub OnChangeColorClick(sender As Object, e As EventArgs)
		Dim button As Button = TryCast(sender, Button)
		' A click on a Change button is redirected to the swatch in its Tag. A click on the
		' swatch itself keeps sender as the button whose color changes.
		If button IsNot Nothing AndAlso button.Tag IsNot Nothing Then
			button = TryCast(button.Tag, Button)
		End If
		If button Is Nothing Then
			Return
		End If
		Using dialog As New ColorDialog()
			' The dialog opens on the swatch's current color. On Cancel the swatch is left
			' unchanged.
			dialog.Color = button.BackColor
			dialog.FullOpen = True
			If dialog.ShowDialog(FindForm()) = DialogResult.OK Then
				button.BackColor = dialog.Color
			End If
		End Using
	End Sub

	Private Shared Function TryParseOpacity(text As String, ByRef percent As Integer) As Boolean
		' The text is trimmed before parsing and the value must be between 0 and 100
		' inclusive. For example, " 45 " gives 45 and True, while "101", "" or "4.5" give
		' False.
		Return Integer.TryParse(text.Trim(), percent) AndAlso percent >= 0 AndAlso percent <= 100
	End Function

	Private Sub OnAreasClick(sender As Object, e As EventArgs)
		My.Forms.Main.ShowAdsbAreasDialog(FindForm(), "")
	End Sub

	Private Sub OnAprsSettingsClick(sender As Object, e As EventArgs)
		My.Forms.Main.ShowAdsbAprsSettingsDialog(FindForm())
	End Sub

	Private Function AddGroup(title As String, x As Integer, y As Integer,
		width As Integer, height As Integer) As GroupBox
		Dim group As New GroupBox() With {
			.Text = title,
			.Location = New Point(x, y),
			.Size = New Size(width, height)
			}
		Controls.Add(group)
		' Every group is added straight to the panel, so its x and y values are panel
		' coordinates.
		Return group
	End Function

	Private Shared Sub PlaceRadioButton(parent As Control, button As RadioButton,
		x As Integer, y As Integer)
		button.AutoSize = True
		button.Location = New Point(x, y)
		parent.Controls.Add(button)
	End Sub

	Private Shared Sub PlaceCheckBox(parent As Control, box As CheckBox,
		x As Integer, y As Integer)
		box.AutoSize = True
		box.Location = New Point(x, y)
		parent.Controls.Add(box)
	End Sub

	''' <summary>
	''' Value is assigned after the bounds because NumericUpDown throws when Value falls outside
	''' Minimum..Maximum.
	''' </summary>
	Private Shared Sub ConfigureNumeric(box As NumericUpDown, minimum As Integer,
		maximum As Integer, value As Integer)
		box.Minimum = minimum
		box.Maximum = maximum
		box.Value = value
		box.Width = 70
	End Sub

	''' <summary>
	''' LoadSettings must run before the panel is shown or saved. Until then no source is
	''' checked and the region list is empty.
	''' </summary>
	Public Sub LoadSettings()
		AdsbRegionPack.EnsureRegionInitialized()

		' The receiver wins over the free services. The second free service is chosen only if
		' its flag is on and the first one's is off. Any other combination, including all
		' three off, falls back to the first free service.
		If My.Settings.adsbUseLocal Then
			_localRadio.Checked = True
		ElseIf My.Settings.adsbUseAdsbFi AndAlso Not My.Settings.adsbUseAdsbLol Then
			_adsbFiRadio.Checked = True
		Else
			_adsbLolRadio.Checked = True
		End If

		_localUrlTextBox.Text = My.Settings.adsbLocalBaseUrl
		_use978CheckBox.Checked = My.Settings.adsbLocalUse978

		' Clamp keeps an out-of-range stored value from throwing. For example, a stored online
		' refresh of 10 seconds is shown as 30.
		_onlineRefreshUpDown.Value = Clamp(My.Settings.adsbOnlineRefreshSeconds, _onlineRefreshUpDown)
		_localRefreshUpDown.Value = Clamp(My.Settings.adsbLocalRefreshSeconds, _localRefreshUpDown)

		_squawkCheckBox.Checked = My.Settings.adsbUseSquawkFilter
		_squawkTextBox.Text = My.Settings.adsbSquawkList
		_includeCallsignsTextBox.Text = My.Settings.adsbIncludeCallsigns
		_includeTypesTextBox.Text = My.Settings.adsbIncludeTypes
		_includeOperatorsTextBox.Text = My.Settings.adsbIncludeOperators
		' Loading the regions only fills the region and preset lists; it does not copy a
		' preset into the filter boxes, so the stored filter text stays as loaded above.
		LoadRegions()

		_hideGroundCheckBox.Checked = My.Settings.adsbHideOnGround

		_altitudeCheckBox.Checked = My.Settings.adsbUseAltitudeLimit
		_altitudeUpDown.Value = Clamp(My.Settings.adsbMaxAltitudeFeet, _altitudeUpDown)

		_speedCheckBox.Checked = My.Settings.adsbUseSpeedLimit
		_speedUpDown.Value = Clamp(My.Settings.adsbMaxSpeedKnots, _speedUpDown)

		_maxAircraftUpDown.Value = Clamp(My.Settings.adsbMaxAircraft, _maxAircraftUpDown)

		_startAtStartupCheckBox.Checked = My.Settings.adsbStartAtStartup

		_emergencyAlertCheckBox.Checked = My.Settings.adsbAlertOnEmergency
		_showLegendCheckBox.Checked = My.Settings.adsbShowLegend

		_lineColorSwatch.BackColor = My.Settings.adsbAreaLineColor
		_lineOpacityTextBox.Text = My.Settings.adsbAreaLineOpacity.ToString()
		_fillColorSwatch.BackColor = My.Settings.adsbAreaFillColor
		_fillOpacityTextBox.Text = My.Settings.adsbAreaFillOpacity.ToString()

		' Any message from an earlier test is cleared each time the settings are reloaded.
		_testResultLabel.Text = String.Empty
		' The checkbox and radio handlers have already fired during loading; this final call
		' makes sure the enabled states match every loaded value.
		UpdateEnabledStates()
	End Sub

	''' <summary>
	''' Fills the combo box with the available region packs and selects the stored region.
	''' </summary>
	Private Sub LoadRegions()
		AdsbRegionPack.EnsureRegionInitialized()
		_packs = AdsbRegionPack.GetAll()
		_regionComboBox.Items.Clear()
		' If the stored region code matches no pack, the first pack is selected. The code is
		' compared without regard to case, and if several packs match, the last one wins.
		Dim selectedIndex As Integer = 0
		For i As Integer = 0 To _packs.Count - 1
			_regionComboBox.Items.Add(_packs(i).Label)
			If String.Equals(_packs(i).Code, My.Settings.adsbRegion,
				StringComparison.OrdinalIgnoreCase) Then
				selectedIndex = i
			End If
		Next
		' Setting SelectedIndex normally fires OnRegionChanged, but FillPresets is also called
		' directly so the preset list matches the region even if the event does not fire.
		_regionComboBox.SelectedIndex = selectedIndex
		FillPresets()
	End Sub

	Private Shared Function Clamp(value As Integer, box As NumericUpDown) As Integer
		' The value is limited to the box's bounds. For the altitude box (0–60,000), 70,000
		' gives 60,000 and -5 gives 0.
		Return Math.Min(CInt(box.Maximum), Math.Max(CInt(box.Minimum), value))
	End Function

	''' <summary>
	''' The checks run in a fixed order and stop at the first failure. They return the user
	''' message and the control the message refers to; on success the message is empty and the
	''' control is Nothing.
	''' </summary>
	Public Function ValidateSettings(ByRef message As String,
		ByRef invalidControl As Control) As Boolean
		message = String.Empty
		invalidControl = Nothing

		' A non-empty squawk box that yields no codes is rejected even when the filter
		' checkbox is off.
		If Not String.IsNullOrWhiteSpace(_squawkTextBox.Text) AndAlso
			AdsbSettings.ParseSquawkCodes(_squawkTextBox.Text).Count = 0 Then
			message = "A squawk code has four digits, each from 0 to 7, for example 1255."
			invalidControl = _squawkTextBox
			Return False
		End If
		' With the filter turned on, at least one of the four boxes must yield an entry;
		' otherwise the filter would have nothing to match.
		If _squawkCheckBox.Checked AndAlso
			AdsbSettings.ParseSquawkCodes(_squawkTextBox.Text).Count = 0 AndAlso
			AdsbSettings.ParseWordList(_includeCallsignsTextBox.Text).Count = 0 AndAlso
			AdsbSettings.ParseWordList(_includeTypesTextBox.Text).Count = 0 AndAlso
			AdsbSettings.ParseWordList(_includeOperatorsTextBox.Text).Count = 0 Then
			message = "Please fill in at least one of the boxes (squawk, callsign, type or operator), " &
				"or turn off ""Only show aircraft that match one of these""."
			invalidControl = _squawkTextBox
			Return False
		End If
		' The receiver address is checked only when the receiver is the chosen source, so a
		' bad address is accepted while a free service is selected.
		If _localRadio.Checked AndAlso
			LocalReceiverSource.NormalizeBaseUrl(_localUrlTextBox.Text).Length = 0 Then
			message = "Please enter the address & port of your receiver, for example http://192.168.1.50:8080/, " &
				"or turn off ""My own receiver""."
			invalidControl = _localUrlTextBox
			Return False
		End If
		' The parsed percent is thrown away here; SaveSettings parses the text again.
		Dim percent As Integer
		If Not TryParseOpacity(_lineOpacityTextBox.Text, percent) Then
			message = "The opacity of the dashed line must be a whole number from 0 to 100."
			invalidControl = _lineOpacityTextBox
			Return False
		End If
		If Not TryParseOpacity(_fillOpacityTextBox.Text, percent) Then
			message = "The opacity of the area fill must be a whole number from 0 to 100."
			invalidControl = _fillOpacityTextBox
			Return False
		End If
		Return True
	End Function

	Public Sub SaveSettings()
		' After LoadSettings exactly one radio button is checked, so exactly one of the three
		' source flags is saved as True.
		My.Settings.adsbUseAdsbLol = _adsbLolRadio.Checked
		My.Settings.adsbUseAdsbFi = _adsbFiRadio.Checked
		My.Settings.adsbUseLocal = _localRadio.Checked
		My.Settings.adsbLocalBaseUrl = _localUrlTextBox.Text.Trim()
		My.Settings.adsbLocalUse978 = _use978CheckBox.Checked

		My.Settings.adsbOnlineRefreshSeconds = CInt(_onlineRefreshUpDown.Value)
		My.Settings.adsbLocalRefreshSeconds = CInt(_localRefreshUpDown.Value)

		My.Settings.adsbUseSquawkFilter = _squawkCheckBox.Checked
		' The lists are stored in parsed form joined with ", ", not as the raw text, so the
		' boxes show this cleaned form the next time the settings are loaded.
		My.Settings.adsbSquawkList = String.Join(", ", AdsbSettings.ParseSquawkCodes(_squawkTextBox.Text))
		My.Settings.adsbIncludeCallsigns = String.Join(", ", AdsbSettings.ParseWordList(_includeCallsignsTextBox.Text))
		My.Settings.adsbIncludeTypes = String.Join(", ", AdsbSettings.ParseWordList(_includeTypesTextBox.Text))
		My.Settings.adsbIncludeOperators = String.Join(", ", AdsbSettings.ParseWordList(_includeOperatorsTextBox.Text))

		Dim pack As AdsbRegionPack = GetSelectedPack()
		' If no region is selected, the stored region code stays as it was.
		If pack IsNot Nothing Then
			My.Settings.adsbRegion = pack.Code
		End If

		My.Settings.adsbHideOnGround = _hideGroundCheckBox.Checked

		My.Settings.adsbUseAltitudeLimit = _altitudeCheckBox.Checked
		My.Settings.adsbMaxAltitudeFeet = CInt(_altitudeUpDown.Value)

		My.Settings.adsbUseSpeedLimit = _speedCheckBox.Checked
		My.Settings.adsbMaxSpeedKnots = CInt(_speedUpDown.Value)

		My.Settings.adsbMaxAircraft = CInt(_maxAircraftUpDown.Value)

		My.Settings.adsbStartAtStartup = _startAtStartupCheckBox.Checked

		My.Settings.adsbAlertOnEmergency = _emergencyAlertCheckBox.Checked
		My.Settings.adsbShowLegend = _showLegendCheckBox.Checked

		My.Settings.adsbAreaLineColor = _lineColorSwatch.BackColor
		Dim percent As Integer
		' An opacity that fails to parse keeps the stored value instead of writing a wrong
		' one; ValidateSettings normally rejects such text first.
		If TryParseOpacity(_lineOpacityTextBox.Text, percent) Then
			My.Settings.adsbAreaLineOpacity = percent
		End If
		My.Settings.adsbAreaFillColor = _fillColorSwatch.BackColor
		If TryParseOpacity(_fillOpacityTextBox.Text, percent) Then
			My.Settings.adsbAreaFillOpacity = percent
		End If
	End Sub

	Private Sub OnControlStateChanged(sender As Object, e As EventArgs)
		UpdateEnabledStates()
	End Sub

	''' <summary>
	''' Disables the controls that do not apply to the current choices.
	''' </summary>
	Private Sub UpdateEnabledStates()
		Dim local As Boolean = _localRadio.Checked
		' The online refresh box is enabled only when a free service is checked, so before
		' LoadSettings both refresh boxes are disabled.
		_onlineRefreshUpDown.Enabled = _adsbLolRadio.Checked OrElse _adsbFiRadio.Checked
		_localRefreshUpDown.Enabled = local
		_localUrlTextBox.Enabled = local
		_use978CheckBox.Enabled = local
		' The Test button also stays disabled while a test runs, so the user cannot start two
		' background fetches at once.
		_testButton.Enabled = local AndAlso Not _isTestRunning

		Dim filterOn As Boolean = _squawkCheckBox.Checked
		_squawkTextBox.Enabled = filterOn
		_includeCallsignsTextBox.Enabled = filterOn
		_includeTypesTextBox.Enabled = filterOn
		_includeOperatorsTextBox.Enabled = filterOn

		_altitudeUpDown.Enabled = _altitudeCheckBox.Checked
		_speedUpDown.Enabled = _speedCheckBox.Checked
	End Sub

	''' <summary>
	''' The "Test" button. Runs a quick fetch from the receiver in the background and shows on the
	''' UI thread what was seen (how many aircraft with a position) or the error text, as long as
	''' the panel still exists.
	''' </summary>
	Private Sub OnTestClick(sender As Object, e As EventArgs)
		' A normalized address of length zero means the entry is unusable. In that case no
		' fetch runs and the running flag is never set.
		Dim baseUrl As String = LocalReceiverSource.NormalizeBaseUrl(_localUrlTextBox.Text)
		If baseUrl.Length = 0 Then
			_testResultLabel.ForeColor = Color.Firebrick
			_testResultLabel.Text = "Enter the receiver's address first."
			Return
		End If
		' The checkbox is read here on the UI thread, because the background work must not
		' touch controls; the lambda uses the captured copy instead.
		Dim wants978 As Boolean = _use978CheckBox.Checked
		_isTestRunning = True
		_testResultLabel.ForeColor = Color.DimGray
		_testResultLabel.Text = "Testing..."
		UpdateEnabledStates()
		' The fetch runs on a thread-pool thread so the settings window stays responsive while
		' it waits for the receiver.
		Threading.ThreadPool.QueueUserWorkItem(Sub(state)
												   Dim message As String
												   Dim ok As Boolean = False
												   Try
													   Dim result As AdsbFetchResult = New LocalReceiverSource(baseUrl, wants978).GetAircraft(New AdsbQuery())
													   ' Aircraft are counted by their Band text. Any
													   ' aircraft whose band is neither "1090" nor "978" is
													   ' counted in neither number.
													   Dim onMain As Integer =
														   result.Aircraft.Where(Function(a) a.Band = "1090").Count()
													   Dim uat As Integer =
														   result.Aircraft.Where(Function(a) a.Band = "978").Count()
													   message = "Connected: " & onMain & " aircraft with a position on 1090 MHz"
													   ' The 978 MHz count is shown only when that feed was
													   ' asked for. For 12 and 3 aircraft the message reads
													   ' "Connected: 12 aircraft with a position on 1090
													   ' MHz, 3 on 978 MHz."
													   If wants978 Then
														   message &= ", " & uat & " on 978 MHz"
													   End If
													   message &= "."
													   If result.Notice.Length > 0 Then
														   message &= " " & result.Notice
													   End If
													   ' Any notice text marks the result as failed, so it
													   ' is shown in red even though the connection worked.
													   ok = result.Notice.Length = 0
												   Catch ex As Exception
													   ' Any exception from creating the source or fetching
													   ' becomes the message, and ok stays False.
													   message = "Could not connect: " & ex.Message
												   End Try
												   Try
													   ' The panel may be closed while the fetch runs. In
													   ' that case the result is dropped, and
													   ' _isTestRunning is left set on the disposed panel.
													   If Not IsDisposed AndAlso IsHandleCreated Then
														   ' BeginInvoke queues ShowTestResult on the UI thread
														   ' without waiting. If the panel is disposed between
														   ' the check and this call, the Catch below logs the
														   ' failure instead of crashing the worker thread.
														   BeginInvoke(Sub() ShowTestResult(message, ok))
													   End If
												   Catch ex As Exception
													   functions.Log("AdsbSettingsPanel: could not show the test result: " & ex.Message)
												   End Try
											   End Sub)
	End Sub

	Private Sub ShowTestResult(message As String, isOk As Boolean)
		' The flag is cleared before UpdateEnabledStates so the Test button is enabled again
		' if the receiver is still the chosen source.
		_isTestRunning = False
		_testResultLabel.ForeColor = If(isOk, Color.SeaGreen, Color.Firebrick)
		_testResultLabel.Text = message
		UpdateEnabledStates()
	End Sub

End Class
