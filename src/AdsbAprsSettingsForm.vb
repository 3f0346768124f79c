''' <summary>
''' A small dialog for the settings of sending aircraft to APRS. It holds everything in one place:
''' the main switch, the channels to beacon on, the interval and the path. The notice sets out the
''' main cautions.
''' </summary>
Public Class AdsbAprsSettingsForm

    ''' <summary>
    ''' FormMargin is also the left inset inside the "Send on" group box (see PlaceCheckBox), so the
    ''' channel boxes line up with the form's own labels; ContentWidth of 532 plus two margins of 14
    ''' gives the 560-pixel client width.
    ''' </summary>
    Private Const FormMargin As Integer = 14
    Private Const ContentWidth As Integer = 532

    ''' <summary>
    ''' The notice shown when sending aircraft is allowed and the notice has not yet been accepted.
    ''' </summary>
    Public Const NoticeText As String =
        "Sending aircraft to APRS repeats ADS-B positions on amateur radio, under your call sign. Please remember:" & vbCrLf & vbCrLf &
        "  -  You are responsible for everything sent under your call sign, and amateur radio rules apply. Check the rules where you operate." & vbCrLf &
        "  -  Positions come from volunteer receivers and free internet services. They are delayed and incomplete. Never use them for flight safety or to direct aircraft." & vbCrLf &
        "  -  Every aircraft uses channel time. Keep the interval long, especially on LoRa APRS and busy channels." & vbCrLf &
        "  -  If another station beacons the same aircraft, the two overwrite each other and double the traffic. Agree who beacons which aircraft." & vbCrLf &
        "  -  Military aircraft are never sent." & vbCrLf & vbCrLf &
        "Turn on sending aircraft to APRS?"

    ' Whether the notice has been accepted
    Private _isNoticeAccepted As Boolean

    ''' <summary>
    ''' The order of the three calls matters: BuildLayout creates the controls and wires
    ''' OnAllowChanged, LoadSettings fills them in (checking the Allow box fires that handler), and
    ''' UpdateEnabledStates runs last because no CheckedChanged event fires when the stored value is
    ''' False, the box's default. The two connection flags only choose the default TNC checks and
    ''' add the "not connected now" note.
    ''' </summary>
    Public Sub New(isTnc1Connected As Boolean, isTnc2Connected As Boolean)
        Text = "Send aircraft to APRS"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ' 392 pixels high leaves a 10-pixel gap under the buttons, which sit at y 352 and are 30
        ' high.
        ClientSize = New Size(560, 392)

        BuildLayout()
        LoadSettings(isTnc1Connected, isTnc2Connected)
        UpdateEnabledStates()
    End Sub

    Private Sub BuildLayout()
        Controls.Add(New Label With {
            .Text = "Aircraft you choose (Send to APRS in an aircraft's details window or in the Aircraft List) are repeated on APRS as objects under your call sign, up to " & 5 & " at a time, and removed again when you stop.",
            .Location = New Point(FormMargin, 12),
            .Size = New Size(ContentWidth, 44),
            .ForeColor = Color.DimGray
        })

        _allowCheckBox.Text = "Allow sending aircraft to APRS"
        _allowCheckBox.AutoSize = True
        _allowCheckBox.Location = New Point(FormMargin, 62)
        ' The handler is wired before LoadSettings runs, so loading a stored True already greys
        ' the other settings in or out.
        AddHandler _allowCheckBox.CheckedChanged, AddressOf OnAllowChanged
        Controls.Add(_allowCheckBox)

        Dim channelGroup As New GroupBox() With {
            .Text = "Send on",
            .Location = New Point(FormMargin, 92),
            .Size = New Size(ContentWidth, 108)
        }
        Controls.Add(channelGroup)
        ' The TNC boxes get no text here; ConfigureTncCheckBox sets it later from the TNC
        ' settings.
        PlaceCheckBox(channelGroup, _tnc1CheckBox, 24)
        PlaceCheckBox(channelGroup, _tnc2CheckBox, 50)
        _aprsIsCheckBox.Text = "APRS-IS (only while you are logged in as an iGate)"
        PlaceCheckBox(channelGroup, _aprsIsCheckBox, 76)

        Controls.Add(New Label With {
            .Text = "Beacon each aircraft every",
            .AutoSize = True,
            .Location = New Point(FormMargin, 224)
        })
        ' LoadSettings clamps the stored interval into this 1 to 30 range, because assigning a
        ' Value outside Minimum and Maximum makes NumericUpDown throw.
        _intervalUpDown.Minimum = 1D
        _intervalUpDown.Maximum = 30D
        _intervalUpDown.Width = 60
        _intervalUpDown.Location = New Point(174, 220)
        Controls.Add(_intervalUpDown)
        Controls.Add(New Label With {
            .Text = "minutes (1 to " & 30 & ")",
            .AutoSize = True,
            .Location = New Point(242, 224)
        })

        Controls.Add(New Label With {
            .Text = "Path on radio:",
            .AutoSize = True,
            .Location = New Point(FormMargin, 260)
        })
        _pathComboBox.Location = New Point(174, 256)
        _pathComboBox.Width = 220
        ' The combo box keeps its default drop-down style, so any path up to 40 characters can be
        ' typed. Nothing is checked while typing; OnOkClick and SaveSettings pass the text through
        ' TryNormalizePath.
        _pathComboBox.MaxLength = 40
        _pathComboBox.Items.AddRange(New Object() {"WIDE1-1", "WIDE1-1,WIDE2-1", "WIDE1-1,WIDE2-2"})
        Controls.Add(_pathComboBox)
        Controls.Add(New Label With {
            .Text = "Leave empty to send direct, with no digipeaters (recommended), or pick or type a path such as WIDE1-1. Used on TNCs only.",
            .Location = New Point(FormMargin, 286),
            .Size = New Size(ContentWidth, 34),
            .ForeColor = Color.DimGray
        })

        Controls.Add(New Label With {
            .Text = "Positions are delayed and incomplete. Not for flight safety.",
            .Location = New Point(FormMargin, 326),
            .Size = New Size(ContentWidth, 20),
            .ForeColor = Color.DimGray
        })

        _okButton.Text = "OK"
        _okButton.Size = New Size(90, 30)
        _okButton.Location = New Point(358, 352)
        ' The OK button has no DialogResult of its own, so the dialog stays open while OnOkClick
        ' validates. Pressing Enter also runs OnOkClick through AcceptButton, and Cancel or Esc
        ' closes the dialog without saving anything.
        AddHandler _okButton.Click, AddressOf OnOkClick
        Controls.Add(_okButton)

        _cancelButton.Text = "Cancel"
        _cancelButton.Size = New Size(90, 30)
        _cancelButton.Location = New Point(456, 352)
        _cancelButton.DialogResult = DialogResult.Cancel
        Controls.Add(_cancelButton)

        AcceptButton = _okButton
        CancelButton = _cancelButton
    End Sub

    Private Shared Sub PlaceCheckBox(group As GroupBox, box As CheckBox, y As Integer)
        box.AutoSize = False
        box.Location = New Point(FormMargin, y)
        ' AutoSize is off so that long reasons wrap inside a fixed width: 504 is the 532-pixel
        ' group width less a 14-pixel margin on each side.
        box.Size = New Size(504, 22)
        group.Controls.Add(box)
    End Sub

    ''' <summary>
    ''' Reads relay settings and fills in the form.
    ''' </summary>
    Private Sub LoadSettings(isTnc1Connected As Boolean, isTnc2Connected As Boolean)
        Dim relaySettings = AdsbAprsRelaySettings.FromMySettings()
        _allowCheckBox.Checked = relaySettings.IsAllowed
        _isNoticeAccepted = relaySettings.IsNoticeAccepted
        ' The stored interval is clamped into the up-down's range before it is assigned: a stored
        ' 0 becomes 1, 45 becomes 30 and 10 stays 10.
        _intervalUpDown.Value = Math.Min(_intervalUpDown.Maximum, Math.Max(_intervalUpDown.Minimum, CType(relaySettings.IntervalMinutes, Decimal)))
        _pathComboBox.Text = relaySettings.RfPath

        ' Until the channels have been chosen once, each TNC box defaults to whether that TNC is
        ' connected now. After that, the saved choice is used.
        ConfigureTncCheckBox(_tnc1CheckBox, 1, isTnc1Connected, relaySettings.AreChannelsChosen, relaySettings.IsTnc1Selected)
        ConfigureTncCheckBox(_tnc2CheckBox, 2, isTnc2Connected, relaySettings.AreChannelsChosen, relaySettings.IsTnc2Selected)
        ' APRS-IS, unlike the TNCs, has no default based on connection: it stays unchecked until
        ' the channels have been chosen and saved.
        _aprsIsCheckBox.Checked = relaySettings.AreChannelsChosen AndAlso relaySettings.IsAprsIsSelected
    End Sub

    ''' <summary>
    ''' Sets up the TNC checkbox. A TNC that is not in use, or that cannot transmit, cannot be
    '''   beaconed on, so the box is disabled and the reason set out. Otherwise the box is enabled,
    '''   and checked as chosen before or, by default, on the TNCs that are connected.
    ''' </summary>
    Private Shared Sub ConfigureTncCheckBox(box As CheckBox, tncNumber As Integer, isConnected As Boolean, areChannelsChosen As Boolean, isSelected As Boolean)
        Dim tncSetting = TncSettings.Load(tncNumber)
        Dim nameWithLabel As String = tncSetting.ShortNameWithLabel
        Dim cannotTransmit As String = String.Empty
        If Not tncSetting.IsEnabled Then
            cannotTransmit = "(not in use)"
        Else
            ' GetTransmitUnavailableReason is treated as returning an empty string when the TNC
            ' can transmit, and a reason to show otherwise; it is only asked for TNCs that are
            ' enabled.
            cannotTransmit = tncSetting.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign)
        End If
        ' For example, a disabled TNC 2 shows "TNC 2: <name> (not in use)", unchecked and greyed
        ' out. Any earlier choice of that TNC is dropped here, and SaveSettings will write False
        ' for it.
        If cannotTransmit.Length > 0 Then
            box.Text = "TNC " & tncNumber & ": " & nameWithLabel & " " & cannotTransmit
            box.Checked = False
            box.Enabled = False
        Else
            ' A TNC that can transmit but is not connected stays selectable, so it can be chosen
            ' ahead of time.
            box.Text = nameWithLabel & If(isConnected, String.Empty, "  (not connected now)")
            box.Enabled = True
            ' Default: the channel is checked if it is connected.
            box.Checked = If(areChannelsChosen, isSelected, isConnected)
        End If
    End Sub

    Private Sub OnAllowChanged(sender As Object, e As EventArgs)
        UpdateEnabledStates()
    End Sub

    ''' <summary>
    ''' When the "Allow sending aircraft to APRS" box is unchecked, the other settings are greyed out.
    ''' </summary>
    Private Sub UpdateEnabledStates()
        ' Only the Enabled states change here, never the Checked states. Choices made while Allow
        ' is on survive when it is turned off and are still saved.
        Dim isAllowed As Boolean = _allowCheckBox.Checked
        _intervalUpDown.Enabled = isAllowed
        _pathComboBox.Enabled = isAllowed
        _aprsIsCheckBox.Enabled = isAllowed
        ' A TNC may be beaconed on only if it is enabled and in a state to transmit.
        _tnc1CheckBox.Enabled = isAllowed AndAlso IsTncAvailable(1)
        _tnc2CheckBox.Enabled = isAllowed AndAlso IsTncAvailable(2)
    End Sub

    ''' <summary>
    ''' Returns True if the TNC is enabled and in a state to transmit.
    ''' </summary>
    Private Shared Function IsTncAvailable(tncNumber As Integer) As Boolean
        Dim tncSetting = TncSettings.Load(tncNumber)
        Return tncSetting.IsEnabled AndAlso tncSetting.GetTransmitUnavailableReason(My.Settings.aprsMyCallsign).Length = 0
    End Function

    Private Sub OnOkClick(sender As Object, e As EventArgs)
        ' Nothing is checked when sending is not allowed; the dialog simply closes with OK. When
        ' it is allowed, the checks run in order: path, then channels, then the notice. The first
        ' one to fail keeps the dialog open.
        If _allowCheckBox.Checked Then
            ' Make sure that the path is OK
            Dim normalizedPath As String = String.Empty
            Dim pathError As String = Nothing
            ' The normalized path is thrown away here; SaveSettings normalizes the text again when
            ' it stores it.
            If Not AdsbAprsRelaySettings.TryNormalizePath(_pathComboBox.Text, normalizedPath, pathError) Then
                MessageBox.Show(Me, pathError, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                _pathComboBox.Focus()
                Return
            End If
            ' TNC boxes disabled for an unavailable TNC are always unchecked, so they never count
            ' as a channel here.
            If Not _tnc1CheckBox.Checked AndAlso Not _tnc2CheckBox.Checked AndAlso Not _aprsIsCheckBox.Checked Then
                MessageBox.Show(Me, "Please check at least one channel to beacon on, or turn off ""Allow sending aircraft to APRS"".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If Not _isNoticeAccepted Then
                ' Choosing Cancel on the notice leaves the dialog open with the notice still not
                ' accepted. Accepting it is remembered for this dialog and, through SaveSettings,
                ' for later ones.
                If MessageBox.Show(Me, NoticeText, Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then Return
                _isNoticeAccepted = True
            End If
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Records the choices in the settings.
    ''' </summary>
    Public Sub SaveSettings()
        ' The form never calls this itself. OK only closes the dialog, so the settings are written
        ' only when the owner calls SaveSettings afterwards.
        My.Settings.adsbAprsAllowed = _allowCheckBox.Checked
        My.Settings.adsbAprsIntervalMinutes = CInt(_intervalUpDown.Value)
        ' This is set to True on every save, even when no channel is checked. From then on,
        ' LoadSettings uses the saved checks instead of the connection defaults.
        My.Settings.adsbAprsChannelsChosen = True
        My.Settings.adsbAprsSendTnc1 = _tnc1CheckBox.Checked
        My.Settings.adsbAprsSendTnc2 = _tnc2CheckBox.Checked
        My.Settings.adsbAprsSendAprsIs = _aprsIsCheckBox.Checked
        Dim normalizedPath As String = String.Empty
        Dim pathError As String = Nothing
        ' When Allow is off, OK skips the path check, so an invalid path can reach this point. It
        ' is then saved as an empty path, which means sending direct.
        My.Settings.adsbAprsPath = If(AdsbAprsRelaySettings.TryNormalizePath(_pathComboBox.Text, normalizedPath, pathError), normalizedPath, String.Empty)
        My.Settings.adsbAprsNoticeAccepted = _isNoticeAccepted
    End Sub
End Class
